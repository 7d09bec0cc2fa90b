Namespace AutoprovConsts
    Public Enum dbTables
        tbSchemes
        tbNinjaKeysLcodes
        tbNinjaKeysDl
    End Enum
End Namespace

Namespace HelpersAutoprov
    Public Module DB
        ''' <summary>
        ''' The table's name in the database of the connection string "autoprov" (Web.config).
        ''' </summary>
        Public Function GetTableName(table As AutoprovConsts.dbTables) As String
            Return {"schemes", "ninja_keys_license_codes", "ninja_keys_dl"}(table)
        End Function

        ''' <summary>
        ''' Runs sql with the values as @p0, @p1, ... and gives what it returns.
        ''' </summary>
        Public Function GetDataTable(sql As String, ParamArray values() As Object) As DataTable
            Dim r As New DataTable
            Using xConn As New MySqlConnector.MySqlConnection(Configuration.ConfigurationManager.ConnectionStrings("autoprov").ConnectionString)
                Dim xCmd As New MySqlConnector.MySqlCommand(sql, xConn)
                For i As Integer = 0 To values.Length - 1
                    xCmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Call New MySqlConnector.MySqlDataAdapter(xCmd).Fill(r)
            End Using
            Return r
        End Function

        ''' <summary>
        ''' As GetDataTable, each row put into the public fields of a T that bear the column's name.
        ''' </summary>
        Public Function GetRows(Of T As New)(sql As String, ParamArray values() As Object) As List(Of T)
            Dim r As New List(Of T)
            Dim xTable As DataTable = GetDataTable(sql, values)
            For Each xRow As DataRow In xTable.Rows
                Dim x As New T
                For Each xCol As DataColumn In xTable.Columns
                    Dim f As Reflection.FieldInfo = GetType(T).GetField(xCol.ColumnName)
                    If f IsNot Nothing AndAlso Not IsDBNull(xRow(xCol)) Then f.SetValue(x, Convert.ChangeType(xRow(xCol), f.FieldType))
                Next
                r.Add(x)
            Next
            Return r
        End Function
    End Module

    Public Module Log
        ''' <summary>
        ''' Appends a dated line to ~/App_Data/log.txt.
        ''' </summary>
        Public Sub WriteLog(source As String, text As String)
            Dim xPath As String = Hosting.HostingEnvironment.MapPath("~/App_Data/log.txt")
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(xPath))
            IO.File.AppendAllText(xPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}: {2}{3}", Now, source, text, Environment.NewLine))
        End Sub
    End Module

    Public Module HelpersNinjaTools
        ''' <summary>
        ''' AES of text with a key derived from key (SHA-256); the random IV goes first. Base64.
        ''' </summary>
        Public Function EncryptString(text As String, key As String) As String
            Using xAes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
                xAes.Key = Security.Cryptography.SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(key))
                Dim xData As Byte() = Encoding.UTF8.GetBytes(text)
                Return Convert.ToBase64String(xAes.IV.Concat(xAes.CreateEncryptor().TransformFinalBlock(xData, 0, xData.Length)).ToArray())
            End Using
        End Function
    End Module
End Namespace

Namespace HelpersAutoprov.Helpers
    Public Module Resources
        ''' <summary>
        ''' The labels (Resources/labels.resx, or the named resource) in the culture LCID, else defaultLCID.
        ''' </summary>
        Public Function GetResourceManager(defaultLCID As Integer, LCID As Integer, name As String) As System.Resources.ResourceManager
            Try
                Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(LCID)
            Catch ex As ArgumentException
                Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(defaultLCID)
            End Try
            Return New System.Resources.ResourceManager(If(name > "", name, "labels"), GetType(Resources).Assembly)
        End Function

        ''' <summary>
        ''' Reads the label key into value; a required label that is missing throws.
        ''' </summary>
        Public Sub SetString(rm As System.Resources.ResourceManager, htmlEncode As Boolean, required As Boolean, key As String, ByRef value As String)
            value = rm.GetString(key)
            If value Is Nothing And required Then Throw New System.Resources.MissingManifestResourceException(key)
            If htmlEncode Then value = HttpUtility.HtmlEncode(value)
        End Sub
    End Module
End Namespace
