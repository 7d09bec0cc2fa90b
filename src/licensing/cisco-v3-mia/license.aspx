<%@ Page AutoEventWireup="false" Inherits="licensing_cisco_v3_mia_license" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>License</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:HiddenField ID="hid_SoftphoneSession" runat="server" />
        <div class="container py-3">
            <h5>License</h5>
            <div id="div_licInfo" runat="server" class="mb-3"></div>
            <div id="div_trialCountdown_wrapper" runat="server" class="mb-3">
                <div id="div_trialCountdown" runat="server"></div>
            </div>
            <section id="git_section_preloader" runat="server" class="git_section_preloader mb-3">
                <i class="fa-solid fa-spinner fa-spin"></i> <span id="preloader_text" runat="server"></span>
            </section>
            <div id="git_check" runat="server" class="git_check mb-3">
                <div id="div_check_wrapper" runat="server" class="div_check_wrapper"><span id="span_check" runat="server" class="span_check"></span></div>
            </div>
            <asp:Button ID="btn_continue" runat="server" Text="Continue" CssClass="btn btn-primary" />
            <asp:Button ID="btn_terminateApplication" runat="server" Text="Close" CssClass="btn btn-secondary" />
        </div>
    </form>
</body>
</html>
