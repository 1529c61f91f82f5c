Namespace HtmlHelpContentTree
''' <summary>
''' One entry of an HTML Help index (.hhk): the keyword, the page it points to and the entries
''' nested under it.
''' </summary>
Public Class IndexItem
    Public Property Keyword As String = String.Empty
    Public Property Local As String = String.Empty
    Public Property SubItems As New List(Of IndexItem)
End Class
End Namespace
