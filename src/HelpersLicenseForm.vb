Namespace HelpersLicenseForm
    ''' <summary>
    ''' The window of the softphone that opened the page (query parameter Window, by name or number).
    ''' </summary>
    Public Enum ParentWindow
        WPF_Dialog_Browser = 1
        QT_PhoneWindow = 2
    End Enum

    ''' <summary>
    ''' The licence pages' query parameters, each under its own name, and the scheme of SchemeGUID.
    ''' </summary>
    Public Class RequestUrlParams
        Public SessionID, SchemeGUID, LicenseKey, CuNr As String
        Public LicID, PreviousLicID, LangCode As Integer
        Public Window As ParentWindow
        Public scheme As AutoprovLibs.v2.Structures.DB.schemes

        Public Sub New(request As HttpRequest, defaultLangCode As Integer)
            Dim q As Specialized.NameValueCollection = request.QueryString
            SessionID = q("SessionID") & ""
            SchemeGUID = q("SchemeGUID") & ""
            LicenseKey = q("LicenseKey") & ""
            CuNr = q("CuNr") & ""
            LicID = Val(q("LicID"))
            PreviousLicID = Val(q("PreviousLicID"))
            LangCode = If(q("LangCode") > "", Val(q("LangCode")), defaultLangCode)
            If q("Window") > "" Then Window = [Enum].Parse(GetType(ParentWindow), q("Window"))
            scheme = If(HelpersAutoprov.DB.GetRows(Of AutoprovLibs.v2.Structures.DB.schemes)("SELECT * FROM " & HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.tbSchemes) & " WHERE GUID=@p0", SchemeGUID).FirstOrDefault(), New AutoprovLibs.v2.Structures.DB.schemes)
        End Sub
    End Class
End Namespace
