''' <summary>
''' Runs against the site and the MariaDB that run.sh started; each test makes its own scheme.
''' </summary>
Public Class LicenseTests

#Region ":: HELPERS ::"
    ''' <summary>
    ''' The site's port comes from the PORT variable, else 8080.
    ''' </summary>
    Private Shared ReadOnly pSite As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080")
    ''' <summary>
    ''' The connection string is taken from the first add element of src/Web.config. That file is
    ''' found four folders above the test binaries.
    ''' </summary>
    Private Shared ReadOnly pConnectionString As String = XDocument.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/Web.config")).Descendants("add").First().@connectionString

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the statement returns no rows. It
    ''' serves both the inserts and the counts.
    ''' </summary>
    Private Shared Function Sql(text As String, ParamArray values() As Object) As Object
        Using xConn As New MySqlConnector.MySqlConnection(pConnectionString)
            xConn.Open()
            Dim xCmd As New MySqlConnector.MySqlCommand(text, xConn)
            For i As Integer = 0 To values.Length - 1
                xCmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return xCmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' A fresh GUID per scheme keeps each test's keys apart from the other tests' rows.
    ''' </summary>
    Private Shared Function NewScheme(trialDays As Integer) As String
        Dim r As String = Guid.NewGuid().ToString()
        Sql("INSERT INTO schemes (GUID, trialDays) VALUES (@p0, @p1)", r, trialDays)
        Return r
    End Function

    ''' <summary>
    ''' Adds the key KEY-cuNr (TRIAL-cuNr for a test key) and gives its GUID.
    ''' </summary>
    Private Shared Function AddKey(scheme As String, cuNr As String, Optional isTestKey As Boolean = False, Optional validUntil As Date = #12/30/1899#, Optional isActive As Boolean = True, Optional deleted As Boolean = False) As String
        Dim r As String = Guid.NewGuid().ToString()
        ' The default ValidUntil has year 1899, which means no end date for a full key. The
        ' license key is the customer number prefixed with KEY- or TRIAL-.
        Sql("INSERT INTO ninja_keys_license_codes (GUID, SchemeGUID, LicenseKey, CustomerNumber, IsTestKey, ValidUntil, IsActive, Deleted) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", r, scheme, If(isTestKey, "TRIAL-", "KEY-") & cuNr, cuNr, isTestKey, validUntil, isActive, deleted)
        Return r
    End Function

    ''' <summary>
    ''' The page and the handler get the same query string, so they resolve the same scheme and
    ''' customer.
    ''' </summary>
    Private Shared Function Query(scheme As String, cuNr As String, session As String) As String
        Return "?SessionID=" & session & "&SchemeGUID=" & scheme & "&CuNr=" & cuNr
    End Function

    Private Shared Function GetPage(scheme As String, cuNr As String) As String
        ' The session is fixed at s1 because these tests only read the page.
        Return New WebClient().DownloadString(pSite & "/licensing/cisco-v3-mia/license.aspx" & Query(scheme, cuNr, "s1"))
    End Function

    Private Shared Function Register(scheme As String, cuNr As String, session As String, guid As String) As Dictionary(Of String, Object)
        ' form_data always names KEY-cuNr as the license key. A test key, whose key is TRIAL-cuNr,
        ' therefore never matches in the handler.
        Dim xForm As New Specialized.NameValueCollection From {{"form_data", "{""CustomerNumber"":""" & cuNr & """,""LicenseKey"":""KEY-" & cuNr & """,""LicenseKeyGUID"":""" & guid & """}"}}
        Dim xAnswer As Byte() = New WebClient().UploadValues(pSite & "/licensing/handlers/license_register_phone.ashx" & Query(scheme, cuNr, session), xForm)
        ' The answer is JSON, so ResponseStatus arrives as a number boxed in Object.
        Return New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(Text.Encoding.UTF8.GetString(xAnswer))
    End Function

    Private Shared Function Phones(guid As String) As Long
        ' COUNT(*) comes back as a 64-bit integer, which is why the assertions compare with 1L.
        Return Sql("SELECT COUNT(*) FROM ninja_keys_dl WHERE LicenseKeyGUID=@p0", guid)
    End Function
#End Region

#Region ":: LICENCE PAGE ::"
    <Fact>
    Public Sub FullKeyPage_ShowsKeyAndWiresButtons()
        Dim s As String = NewScheme(0)
        Dim g As String = AddKey(s, "1001")
        Dim c As New WebClient
        Dim html As String = c.DownloadString(pSite & "/licensing/cisco-v3-mia/license.aspx" & Query(s, "1001", "phone-1"))

        ' A valid key is reported in the melvarex_provisioning response header.
        Assert.Equal("valid", c.ResponseHeaders("melvarex_provisioning"))
        Assert.Contains(">KEY-1001//1001</div>", html)
        Assert.Contains("data-customer-number=""1001"" data-license-key=""KEY-1001"" data-license-key-guid=""" & g & """", html)
        ' The hidden session field must be filled, and must not be the query's SessionID.
        Dim xSession As String = Regex.Match(html, "name=""hid_SoftphoneSession"" value=""([^""]*)""").Groups(1).Value
        Assert.NotEqual("", xSession)
        Assert.NotEqual("phone-1", xSession)
        ' A full key shows no trial countdown.
        Assert.DoesNotContain("div_trialCountdown", html)
        Assert.Matches("(?s)<head>.*<script src=""/js/jquery.js""></script>.*/assets/styles.css"" rel=""stylesheet"" />.*</head>", html)
        ' The ajax url is the handler's path resolved from ~ plus the page's own query string.
        Assert.Contains("url: '/licensing/handlers/license_register_phone.ashx" & Query(s, "1001", "phone-1") & "'", html)
        ' The close button calls the softphone's terminate.
        Assert.Matches("\$\('#btn_terminateApplication'\)\.click\(function\(e\)\{\s*e\.preventDefault\(\);\s*window\.setTimeout\(function\(\) \{ ak__qtChannel__jsTerminatePhone\(\) \}", html)
    End Sub

    <Fact>
    Public Sub KeyChoice_SkipsUnusableKeys_TrialWinsOverFull()
        Dim s As String = NewScheme(0)
        ' Each of these three customers has a key that breaks one rule: expired, inactive or
        ' deleted.
        AddKey(s, "2001", validUntil:=Today.AddDays(-1))
        AddKey(s, "2002", isActive:=False)
        AddKey(s, "2003", deleted:=True)
        For Each cuNr As String In {"2001", "2002", "2003"}
            ' No usable key: the page throws.
            Dim ex As WebException = Assert.Throws(Of WebException)(Function() GetPage(s, cuNr))
            ' The page's unhandled exception reaches the client as HTTP 500.
            Assert.Equal(HttpStatusCode.InternalServerError, CType(ex.Response, HttpWebResponse).StatusCode)
        Next

        ' Customer 2004 has a full key valid until tomorrow and a test key, and the page shows the
        ' test key.
        AddKey(s, "2004", validUntil:=Today.AddDays(1))
        AddKey(s, "2004", isTestKey:=True)
        Assert.Contains(">TRIAL-2004//2004</div>", GetPage(s, "2004"))
    End Sub

    <Fact>
    Public Sub TrialKeyPage_CountsDownToTrialEnd_NeverBelow7Days()
        ' Each pair is the scheme's trial days and the expected countdown length. 3 is raised to
        ' 7, and 14 is kept.
        For Each xDays As Integer() In {New Integer() {3, 7}, New Integer() {14, 14}}
            Dim s As String = NewScheme(xDays(0))
            AddKey(s, "3001", isTestKey:=True)
            Dim html As String = GetPage(s, "3001")
            Assert.Contains("_fn_ak_countdown.init($('#div_trialCountdown'), 'div_ak_countdown div_ak_countdown_S', 35, 'Days', 'Hours', 'Minutes', 'Seconds');", html)
            ' set_date begins with the end date as year, month, day.
            Assert.Contains("_fn_ak_countdown.set_date(" & Today.AddDays(xDays(1)).ToString("yyyy, MM, dd, "), html)
            Assert.Contains("_fn_ak_countdown.start();", html)
        Next
    End Sub
#End Region

#Region ":: ACTIVATION ::"
    <Fact>
    Public Sub Activation_RegistersThePhone()
        Dim s As String = NewScheme(0)
        Dim g As String = AddKey(s, "4001")
        Dim r As Dictionary(Of String, Object) = Register(s, "4001", "phone-1", g)
        ' A status above 9000 means the phone is registered.
        Assert.True(r("ResponseStatus") > 9000)
        Assert.Equal("KEY-4001", r("LicenseKey"))
        Assert.Equal(1L, Phones(g))
    End Sub

    <Fact>
    Public Sub Activation_SamePhoneOnce_NoFreeLicence_WrongKey()
        Dim s As String = NewScheme(0)
        Dim g As String = AddKey(s, "5001")
        ' A second registration by the same phone is answered as registered and adds no row.
        Register(s, "5001", "phone-1", g)
        Assert.True(Register(s, "5001", "phone-1", g)("ResponseStatus") > 9000)
        Assert.Equal(1L, Phones(g))

        ' While phone-1 holds the key, phone-2 gets 3061 and no row, so this key allows a single
        ' phone.
        Dim xFull As Dictionary(Of String, Object) = Register(s, "5001", "phone-2", g)
        Assert.Equal(3061, xFull("ResponseStatus"))
        Assert.NotEqual("", xFull("Error"))
        Assert.Equal(1L, Phones(g))

        ' An unknown GUID matches no key, so the answer keeps status 0 with an error.
        Dim xWrong As Dictionary(Of String, Object) = Register(s, "5001", "phone-1", Guid.NewGuid().ToString())
        Assert.True(xWrong("ResponseStatus") <= 9000)
        Assert.NotEqual("", xWrong("Error"))
    End Sub
#End Region
End Class
