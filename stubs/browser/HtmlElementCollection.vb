' Stand-in for the WebBrowser's HtmlElementCollection (see WebBrowser.vb): elements by
' position, or by name or id.

Namespace Global.System.Windows.Forms

    ''' <summary>
    ''' Unlike the real HtmlElementCollection, which implements ICollection and IEnumerable so that
    ''' For Each can walk it, this stub has no enumerator, so its elements can be reached only
    ''' through Count and the two indexers.
    ''' </summary>
    Public Class HtmlElementCollection
        Private ReadOnly elements As List(Of HtmlElement)

        Friend Sub New(elements As List(Of HtmlElement))
            Me.elements = elements
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return elements.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As HtmlElement
            Get
                Return elements(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(elementId As String) As HtmlElement
            Get
                Return elements.Find(Function(element) element.GetAttribute("id") = elementId OrElse element.GetAttribute("name") = elementId)
            End Get
        End Property

        Public Function GetElementsByName(name As String) As HtmlElementCollection
            Return New HtmlElementCollection(elements.FindAll(Function(element) element.GetAttribute("name") = name))
        End Function
    End Class

End Namespace
