''' <summary>
''' Registers the phone (the query's SessionID) on the key that form_data names, and answers JSON:
''' ResponseStatus above 9000 when registered, else an Error (3061 when the key has no free licence).
''' </summary>
Public Class licensing_handlers_license_register_phone
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' The default language code is 1033. The constructor also loads the scheme of SchemeGUID.
        ' If no scheme matches, an empty one with trialDays 0 is used.
        Dim xRequest As New HelpersLicenseForm.RequestUrlParams(context.Request, 1033)
        Dim xForm As Dictionary(Of String, String) = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, String))(context.Request.Form("form_data"))
        Dim r As New Dictionary(Of String, Object) From {{"ResponseStatus", 0}, {"Error", ""}}
        Dim dbtable_ninja_keys_dl As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.tbNinjaKeysDl)
        ' The trial length is floored at 7 days: a scheme with 3 trial days gives 7, and one with
        ' 14 gives 14. The constructor stores these values in Shared fields, which
        ' GetPossibleLicenseKeys reads, so it has to run before the next line.
        Dim AviBaseLicense As New AutoprovLibs.v1.KeysLicense(Math.Max(xRequest.scheme.trialDays, 7), "YOUR_LICENSE_SECRET", HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.tbSchemes), HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.tbNinjaKeysLcodes), dbtable_ninja_keys_dl)
        Dim xPossibleKeys As List(Of AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey) = New AutoprovLibs.v1.KeysLicense.Autoprovisioning().GetPossibleLicenseKeys(xRequest.SchemeGUID, xRequest.LicID, xRequest.PreviousLicID, xRequest.LicenseKey, xRequest.CuNr, CType(context.Application("AppVarName_License"), AutoprovLibs.ServerLicense.Lic))
        ' The key must match all three form values, be active and not deleted. It must also either
        ' end after today, or be a full key with a ValidUntil in year 1899, which means no end
        ' date. Test keys never pass on 1899, because their ValidUntil was set to CreatedOn plus
        ' the trial days. If form_data lacks one of the three members, the dictionary lookup
        ' throws.
        Dim xKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = xPossibleKeys.Find(Function(x) x.GUID = xForm("LicenseKeyGUID") And x.LicenseKey = xForm("LicenseKey") And x.CustomerNumber = xForm("CustomerNumber") And x.IsActive And Not x.Deleted And (x.ValidUntil > Today Or (x.ValidUntil.Year = 1899 And Not x.IsTestKey)))

        If xKey Is Nothing Then
            r("Error") = "No valid license key"
        Else
            ' These are the SessionIDs already registered on the chosen key.
            Dim xPhones As List(Of String) = HelpersAutoprov.DB.GetDataTable("SELECT SessionID FROM " & dbtable_ninja_keys_dl & " WHERE LicenseKeyGUID=@p0", xKey.GUID).Rows.Cast(Of DataRow).Select(Function(x) x(0).ToString).ToList
            If xPhones.Contains(xRequest.SessionID) Then
                ' Already registered on this key: answered as registered, with no new row.
            ElseIf xPhones.Count >= xKey.MaxLicenses Then
                ' Example: with MaxLicenses 1 and another phone already listed, the count is 1,
                ' and 1 >= 1, so the phone is refused.
                r("ResponseStatus") = 3061
                r("Error") = "All licenses of this key are in use"
            Else
                HelpersAutoprov.DB.GetDataTable("INSERT INTO " & dbtable_ninja_keys_dl & " (LicenseKeyGUID, SessionID, CreatedOn) VALUES (@p0, @p1, NOW())", xKey.GUID, xRequest.SessionID)
            End If
            ' 3061 is the only status set before this point. Both the already-registered branch
            ' and the new-row branch end here as registered.
            If r("ResponseStatus") <> 3061 Then
                r("ResponseStatus") = 9001
                r("LicenseKey") = xKey.LicenseKey
                If context.Request.UrlReferrer IsNot Nothing Then
                    ' UriReplaced is the referring URL with its LicenseKey query parameter set to
                    ' the key. The other parameters are kept.
                    Dim xUri As New UriBuilder(context.Request.UrlReferrer)
                    Dim xQuery As Specialized.NameValueCollection = HttpUtility.ParseQueryString(xUri.Query)
                    xQuery("LicenseKey") = xKey.LicenseKey
                    xUri.Query = xQuery.ToString()
                    r("UriReplaced") = xUri.Uri.ToString()
                End If
            End If
        End If
        ' Every path answers with this JSON, including the no-key case, whose ResponseStatus stays
        ' 0.
        context.Response.ContentType = "application/json"
        context.Response.Write(New JavaScriptSerializer().Serialize(r))
    End Sub
End Class
