' Stand-in for Internet Explorer's WebBrowser control, whose engine does not run under Mono.
' Compiled into both programs only where $(OS) is not Windows_NT, so that the designers'
' System.Windows.Forms.WebBrowser binds to it; a Windows build keeps the real control.
' It fetches each page over HTTP, raises DocumentCompleted afterwards on the UI thread, and
' shows the address and the page's text. The setting MBOK_SITE (base address of the stand-in
' site) points https://www.mbok.jp/ at this machine for it and for WebClient; without it,
' nothing loads.

Namespace Global.System.Windows.Forms

    Public Class WebBrowser
        Inherits Control

        Private Const SiteAddress As String = "https://www.mbok.jp/"
        Private Shared ReadOnly siteBase As String = Environment.GetEnvironmentVariable("MBOK_SITE")

        Public Event DocumentCompleted As WebBrowserDocumentCompletedEventHandler
        Public Property ScriptErrorsSuppressed As Boolean
        Public ReadOnly Property Document As HtmlDocument
        Private page As Byte() = {}
        Private pageUrl As Uri
        Private WithEvents completion As New Timer With {.Interval = 50}

        Shared Sub New()
            If siteBase <> "" Then WebRequest.RegisterPrefix(SiteAddress, New SiteRequests)
        End Sub

        Public Property Url As Uri
            Get
                Return pageUrl
            End Get
            Set(value As Uri)
                Navigate(value.ToString())
            End Set
        End Property

        Public ReadOnly Property DocumentStream As IO.Stream
            Get
                Return New IO.MemoryStream(page)
            End Get
        End Property

        Public Sub Navigate(urlString As String)
            Load(New Uri(urlString), Nothing, Nothing)
        End Sub

        ' Fetches a page (a POST where body is given) and makes it the current document; only
        ' the newest page gets its DocumentCompleted.
        Friend Sub Load(address As Uri, body As Byte(), contentType As String)
            completion.Stop()
            If siteBase = "" Then Return
            Dim request = WebRequest.Create(address)
            If body IsNot Nothing Then
                request.Method = "POST"
                request.ContentType = contentType
                Using stream = request.GetRequestStream()
                    stream.Write(body, 0, body.Length)
                End Using
            End If
            Dim response As WebResponse
            Try
                response = request.GetResponse()
            Catch ex As WebException When ex.Response IsNot Nothing
                response = ex.Response
            End Try
            Dim charset = Regex.Match(response.ContentType, "charset=([\w-]+)").Groups(1).Value
            Dim buffer As New IO.MemoryStream
            Using response
                response.GetResponseStream().CopyTo(buffer)
            End Using
            page = buffer.ToArray()
            pageUrl = address
            _Document = New HtmlDocument(Me, page, If(charset = "", "utf-8", charset))
            Invalidate()
            completion.Start()
        End Sub

        Private Sub completion_Tick(sender As Object, e As EventArgs) Handles completion.Tick
            completion.Stop()
            RaiseEvent DocumentCompleted(Me, New WebBrowserDocumentCompletedEventArgs(pageUrl))
        End Sub

        ' Keys reach the focused field: Ctrl+V pastes the clipboard's text, Enter submits its form.
        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            Dim focused = Document?.Focused
            If focused Is Nothing Then Return
            If e.KeyChar = ChrW(22) Then focused.SetAttribute("value", focused.GetAttribute("value") & Clipboard.GetText())
            If e.KeyChar = vbCr Then focused.Submit(Nothing)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If Document Is Nothing Then Return
            Dim text = Regex.Replace(Regex.Replace(Document.Text, "<title>[^<]*</title>|<[^>]*>", " "), "[ \t\r\n]+", " ")
            TextRenderer.DrawText(e.Graphics, pageUrl.ToString() & vbCrLf & vbCrLf & WebUtility.HtmlDecode(text),
                                  Font, New Drawing.Rectangle(8, 8, Width - 140, Height - 16), ForeColor, TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix)
        End Sub

        ' Sends the requests for the site's address to the stand-in site named by MBOK_SITE.
        Private Class SiteRequests
            Implements IWebRequestCreate

            Public Function Create(uri As Uri) As WebRequest Implements IWebRequestCreate.Create
                Return WebRequest.CreateDefault(New Uri(New Uri(siteBase), uri.PathAndQuery))
            End Function
        End Class
    End Class

End Namespace
