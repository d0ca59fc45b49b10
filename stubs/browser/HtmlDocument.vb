' Stand-in for the WebBrowser's HtmlDocument (see WebBrowser.vb): the page's elements, read
' from its HTML with their forms, the options of each SELECT and each TEXTAREA's text.

Namespace Global.System.Windows.Forms

    Public Class HtmlDocument
        Friend ReadOnly Browser As WebBrowser
        Friend ReadOnly Text As String
        Friend ReadOnly Elements As New List(Of HtmlElement)
        Friend Focused As HtmlElement
        ''' <summary>
        ''' Read-only here, unlike the library's HtmlDocument.Encoding, which can also be set; it
        ''' holds the charset name that the page was decoded with.
        ''' </summary>
        Public ReadOnly Property Encoding As String

        Friend Sub New(browser As WebBrowser, page As Byte(), charset As String)
            Me.Browser = browser
            Encoding = charset
            Text = Global.System.Text.Encoding.GetEncoding(charset).GetString(page)
            Dim form As HtmlElement = Nothing
            Dim list As HtmlElement = Nothing
            For Each tag As Match In Regex.Matches(Text, "<(/?)(\w+)((?:""[^""]*""|'[^']*'|[^'"">])*)>")
                Dim name = tag.Groups(2).Value.ToUpperInvariant()
                If tag.Groups(1).Value = "/" Then
                    If name = "FORM" Then form = Nothing
                    If name = "SELECT" Then list = Nothing
                    Continue For
                End If
                Dim element As New HtmlElement(Me, name, form)
                For Each attribute As Match In Regex.Matches(tag.Groups(3).Value, "([\w-]+)(?:\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+)))?")
                    element.Attributes(attribute.Groups(1).Value) = WebUtility.HtmlDecode(attribute.Groups(2).Value & attribute.Groups(3).Value & attribute.Groups(4).Value)
                Next
                Dim after = Text.Substring(tag.Index + tag.Length)
                Select Case name
                    Case "FORM"
                        form = element
                    Case "SELECT"
                        list = element
                    Case "OPTION"
                        list?.Options.Add(element)
                        If Not element.Attributes.ContainsKey("value") Then element.Attributes("value") = WebUtility.HtmlDecode(after.Split("<"c)(0).Trim())
                    Case "TEXTAREA"
                        element.Attributes("value") = WebUtility.HtmlDecode(after.Substring(0, after.IndexOf("</textarea", StringComparison.OrdinalIgnoreCase)))
                End Select
                Elements.Add(element)
            Next
        End Sub

        Public ReadOnly Property All As HtmlElementCollection
            Get
                Return New HtmlElementCollection(Elements)
            End Get
        End Property

        Public ReadOnly Property Forms As HtmlElementCollection
            Get
                Return GetElementsByTagName("FORM")
            End Get
        End Property

        Public Function GetElementsByTagName(tagName As String) As HtmlElementCollection
            Return New HtmlElementCollection(Elements.FindAll(Function(element) element.TagName = tagName.ToUpperInvariant()))
        End Function
    End Class

End Namespace
