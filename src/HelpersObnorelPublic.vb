Namespace HelpersObnorelPublic
    Public Module Scripts
        ''' <summary>
        ''' Adds a script file to the page's head.
        ''' </summary>
        Public Sub RegisterFileHeader(page As UI.Page, url As String, resolveUrl As Boolean)
            Dim xScript As New UI.HtmlControls.HtmlGenericControl("script")
            xScript.Attributes("src") = If(resolveUrl, page.ResolveUrl(url), url)
            page.Header.Controls.Add(xScript)
        End Sub
    End Module

    Public Module Styles
        ''' <summary>
        ''' Adds a style sheet to the page's head.
        ''' </summary>
        Public Sub RegisterStyleFile(page As UI.Page, url As String, resolveUrl As Boolean)
            Dim xLink As New UI.HtmlControls.HtmlLink
            xLink.Href = If(resolveUrl, page.ResolveUrl(url), url)
            xLink.Attributes("rel") = "stylesheet"
            page.Header.Controls.Add(xLink)
        End Sub
    End Module

    Public Module jQuery
        ''' <summary>
        ''' The $.ajax POST to url (~ resolved) with the data members formData, answered as JSON. The
        ''' scripts onSuccess, onError and onComplete see data, xhr and enable_xhr.
        ''' </summary>
        Public Function jQueryAjax(url As String, timeoutSeconds As Integer, formData As String, onSuccess As String, onError As String, onComplete As String) As StringBuilder
            Dim sb As New StringBuilder
            If url.StartsWith("~/") Then url = VirtualPathUtility.ToAbsolute("~/") & url.Substring(2)
            sb.AppendLine("$.ajax({")
            sb.AppendFormat("    url: '{0}', type: 'POST', dataType: 'json', timeout: {1},", url, timeoutSeconds * 1000).AppendLine()
            sb.AppendFormat("    data: {{ {0} }},", formData).AppendLine()
            sb.AppendLine("    success: function(data) {").AppendLine(onSuccess).AppendLine("    },")
            sb.AppendLine("    error: function(xhr, textStatus, errorThrown) { var enable_xhr = true;").AppendLine(onError).AppendLine("    },")
            sb.AppendLine("    complete: function() {").AppendLine(onComplete).AppendLine("    }")
            sb.AppendLine("});")
            Return sb
        End Function
    End Module
End Namespace
