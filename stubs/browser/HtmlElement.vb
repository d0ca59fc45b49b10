' Stand-in for the WebBrowser's HtmlElement (see WebBrowser.vb). DomElement is the element
' itself: a form gives its fields by name, a field takes Checked, selectedIndex and fireEvent.
' A click on a submit input posts its form (every form of the stand-in site says
' method=post); a click on a file input opens the file chooser and keeps the file it returns.

Namespace Global.System.Windows.Forms

    Public Class HtmlElement
        ''' <summary>
        ''' Document, like TagName below, is a Friend field here, while the library's HtmlElement
        ''' makes Document and TagName public read-only properties.
        ''' </summary>
        Friend ReadOnly Document As HtmlDocument
        Friend ReadOnly Form As HtmlElement
        Friend ReadOnly Attributes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Options As New List(Of HtmlElement)
        Friend ReadOnly TagName As String

        Friend Sub New(document As HtmlDocument, tagName As String, form As HtmlElement)
            Me.Document = document
            Me.TagName = tagName
            Me.Form = form
        End Sub

        Public Function GetAttribute(attributeName As String) As String
            If TagName = "SELECT" AndAlso attributeName.ToLowerInvariant() = "value" Then
                Return If(SelectedIndex < 0, "", Options(SelectedIndex).GetAttribute("value"))
            End If
            Dim value As String = Nothing
            Attributes.TryGetValue(attributeName, value)
            Return If(value, "")
        End Function

        Public Sub SetAttribute(attributeName As String, value As String)
            If TagName = "SELECT" AndAlso attributeName.ToLowerInvariant() = "value" Then
                SelectedIndex = Options.FindIndex(Function(item) item.GetAttribute("value") = value)
            Else
                Attributes(attributeName) = value
            End If
        End Sub

        ''' <summary>
        ''' Write-only here, unlike the library's InnerText, which can also be read; setting it
        ''' stores the text as the value attribute instead of replacing the element's content.
        ''' </summary>
        Public WriteOnly Property InnerText As String
            Set(value As String)
                Attributes("value") = value
            End Set
        End Property

        Public Sub Focus()
            Document.Focused = Me
            Document.Browser.Focus()
        End Sub

        Public ReadOnly Property DomElement As Object
            Get
                Return Me
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As HtmlElement
            Get
                Return Document.Elements.Find(Function(element) element.Form Is Me AndAlso element.GetAttribute("name") = name)
            End Get
        End Property

        Public Property Checked As Boolean
            Get
                Return Attributes.ContainsKey("checked")
            End Get
            Set(value As Boolean)
                If value Then Attributes("checked") = "" Else Attributes.Remove("checked")
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Dim index = Options.FindIndex(Function(item) item.Attributes.ContainsKey("selected"))
                Return If(index < 0 AndAlso Options.Count > 0, 0, index)
            End Get
            Set(value As Integer)
                For i = 0 To Options.Count - 1
                    If i = value Then Options(i).Attributes("selected") = "" Else Options(i).Attributes.Remove("selected")
                Next
            End Set
        End Property

        ' The stand-in site's pages have no scripts, so an event has nothing to run.
        Public Sub FireEvent(eventName As String)
        End Sub

        ''' <summary>
        ''' methodName is ignored, unlike the library, which calls the DOM method of that name; only
        ''' the element's input type decides what happens, any other element does nothing, and
        ''' Nothing is always returned.
        ''' </summary>
        Public Function InvokeMember(methodName As String) As Object
            Select Case InputType()
                Case "submit"
                    Submit(Me)
                Case "file"
                    Using chooser As New OpenFileDialog
                        If chooser.ShowDialog() = DialogResult.OK Then Attributes("value") = chooser.FileName
                    End Using
            End Select
            Return Nothing
        End Function

        Private Function InputType() As String
            Return GetAttribute("type").ToLowerInvariant()
        End Function

        ' Posts this field's form as a browser does, multipart with the chosen files where the
        ' form has a file input.
        Friend Sub Submit(button As HtmlElement)
            Dim encoding = Text.Encoding.GetEncoding(Document.Encoding)
            Dim fields = Document.Elements.FindAll(Function(field) field.Form Is Form AndAlso field.IsSent(button))
            Dim body As New IO.MemoryStream
            Dim contentType = "application/x-www-form-urlencoded"
            If fields.Exists(Function(field) field.InputType() = "file") Then
                Dim boundary = "----stand-in" & Guid.NewGuid().ToString("N")
                contentType = "multipart/form-data; boundary=" & boundary
                For Each field In fields
                    Dim value = field.SentValue()
                    Dim head = "--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & field.GetAttribute("name") & """"
                    Dim content = encoding.GetBytes(value)
                    If field.InputType() = "file" Then
                        head &= "; filename=""" & IO.Path.GetFileName(value) & """" & vbCrLf & "Content-Type: application/octet-stream"
                        content = If(value = "", {}, IO.File.ReadAllBytes(value))
                    End If
                    For Each part In {encoding.GetBytes(head & vbCrLf & vbCrLf), content, encoding.GetBytes(vbCrLf)}
                        body.Write(part, 0, part.Length)
                    Next
                Next
                Dim tail = encoding.GetBytes("--" & boundary & "--" & vbCrLf)
                body.Write(tail, 0, tail.Length)
            Else
                Dim query = Text.Encoding.ASCII.GetBytes(String.Join("&", fields.Select(Function(field) Escape(field.GetAttribute("name"), encoding) & "=" & Escape(field.SentValue(), encoding))))
                body.Write(query, 0, query.Length)
            End If
            Document.Browser.Load(New Uri(Document.Browser.Url, Form.GetAttribute("action")), body.ToArray(), contentType)
        End Sub

        ' A submission carries the named fields, ticked boxes and chosen options, and of the
        ' buttons only the one pressed.
        Private Function IsSent(button As HtmlElement) As Boolean
            If GetAttribute("name") = "" Then Return False
            Select Case If(TagName = "INPUT", InputType(), TagName)
                Case "submit"
                    Return Me Is button
                Case "checkbox", "radio"
                    Return Checked
                Case "SELECT"
                    Return SelectedIndex >= 0
                Case Else
                    Return TagName = "INPUT" OrElse TagName = "TEXTAREA"
            End Select
        End Function

        Private Function SentValue() As String
            Dim value = GetAttribute("value")
            Return If(Checked AndAlso value = "", "on", value)
        End Function

        Private Shared Function Escape(value As String, encoding As Text.Encoding) As String
            Return String.Concat(encoding.GetBytes(value).Select(Function(b) "%" & b.ToString("X2")))
        End Function
    End Class

End Namespace
