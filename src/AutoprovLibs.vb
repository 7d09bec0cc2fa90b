Namespace AutoprovLibs.ServerLicense
    ''' <summary>
    ''' The server licence object kept in Application("AppVarName_License") and handed to the key search.
    ''' </summary>
    Public Class Lic
    End Class
End Namespace

Namespace AutoprovLibs.v1
    Public Class KeysLicense

#Region ":: DECLARATIONS ::"
        ''' <summary>
        ''' Kept Shared, so that the nested Autoprovisioning reads them. The secret is kept, not used.
        ''' </summary>
        Private Shared pTrialDays As Integer
        Private Shared pSecret, pTbSchemes, pTbLcodes, pTbDl As String
#End Region

        Public Sub New(trialDays As Integer, secret As String, tbSchemes As String, tbLcodes As String, tbDl As String)
            pTrialDays = trialDays
            pSecret = secret
            pTbSchemes = tbSchemes
            pTbLcodes = tbLcodes
            pTbDl = tbDl
        End Sub

        Public Class Autoprovisioning

            Public Class JugglerKey
                Inherits AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes
            End Class

            ''' <summary>
            ''' The keys of the scheme whose ID is LicID or PreviousLicID, or whose key is LicenseKey, or whose
            ''' customer is CuNr. A test key is valid until its CreatedOn plus the trial days.
            ''' </summary>
            Public Function GetPossibleLicenseKeys(SchemeGUID As String, LicID As Integer, PreviousLicID As Integer, LicenseKey As String, CuNr As String, Lic As AutoprovLibs.ServerLicense.Lic) As List(Of JugglerKey)
                Dim r As List(Of JugglerKey) = HelpersAutoprov.DB.GetRows(Of JugglerKey)("SELECT * FROM " & pTbLcodes & " WHERE SchemeGUID=@p0 AND (ID=@p1 OR ID=@p2 OR LicenseKey=@p3 OR CustomerNumber=@p4) ORDER BY ID", SchemeGUID, LicID, PreviousLicID, LicenseKey, CuNr)
                For Each x As JugglerKey In r.FindAll(Function(k) k.IsTestKey)
                    x.ValidUntil = x.CreatedOn.AddDays(pTrialDays)
                Next
                Return r
            End Function
        End Class
    End Class
End Namespace

Namespace AutoprovLibs.v2.Structures.DB
    ''' <summary>
    ''' A row of ninja_keys_license_codes; a ValidUntil in year 1899 means no end date.
    ''' </summary>
    Public Class ninja_keys_license_codes
        Public ID As Integer
        Public GUID, SchemeGUID, LicenseKey, CustomerNumber As String
        Public IsActive, Deleted, IsTestKey As Boolean
        Public CreatedOn, ValidUntil As Date
        Public MaxLicenses As Integer = 1
    End Class

    ''' <summary>
    ''' A row of schemes.
    ''' </summary>
    Public Class schemes
        Public GUID As String
        Public trialDays As Integer
    End Class
End Namespace
