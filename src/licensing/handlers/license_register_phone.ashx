<%@ WebHandler Language="VB" Class="licensing_handlers_license_register_phone" %>
