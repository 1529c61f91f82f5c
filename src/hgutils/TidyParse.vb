Imports HtmlAgilityPack

Namespace hgutils
Public NotInheritable Class TidyParse

    ''' <summary>
    ''' Makes html a whole document: the doctype, then html holding a head with a title and a body
    ''' with the rest of the text. docType is a whole declaration or the part after "&lt;!DOCTYPE ",
    ''' "html" when empty. useXhtml writes empty elements closed and the XHTML namespace.
    ''' </summary>
    Public Shared Sub Parse(ByRef html As String, ByVal options As Object, ByVal docType As String, ByVal useXhtml As Boolean)
        Dim doc As New HtmlDocument
        doc.LoadHtml(html)
        Dim root = doc.DocumentNode

        For Each node In root.ChildNodes.ToList()
            If node.NodeType = HtmlNodeType.Comment AndAlso node.OuterHtml.StartsWith("<!DOCTYPE", StringComparison.OrdinalIgnoreCase) Then node.Remove()
        Next

        Dim htmlNode = root.SelectSingleNode("//html")
        If htmlNode Is Nothing Then
            htmlNode = doc.CreateElement("html")
            MoveChildren(root, htmlNode, Nothing)
            root.AppendChild(htmlNode)
        End If
        Dim head = htmlNode.SelectSingleNode("//head")
        If htmlNode.SelectSingleNode("//body") Is Nothing Then
            Dim body = doc.CreateElement("body")
            MoveChildren(htmlNode, body, head)
            htmlNode.AppendChild(body)
        End If
        If head Is Nothing Then
            head = htmlNode.PrependChild(doc.CreateElement("head"))
        End If
        If head.SelectSingleNode("title") Is Nothing Then
            head.PrependChild(doc.CreateElement("title"))
        End If

        If useXhtml Then
            htmlNode.SetAttributeValue("xmlns", "http://www.w3.org/1999/xhtml")
            doc.OptionWriteEmptyNodes = True
        End If
        If String.IsNullOrEmpty(docType) Then docType = "html"
        If Not docType.StartsWith("<") Then docType = "<!DOCTYPE " & docType & ">"
        root.PrependChild(HtmlNode.CreateNode(docType))

        html = root.OuterHtml
    End Sub

    Private Shared Sub MoveChildren(ByVal source As HtmlNode, ByVal target As HtmlNode, ByVal except As HtmlNode)
        For Each node In source.ChildNodes.ToList()
            If node IsNot except Then
                node.Remove()
                target.AppendChild(node)
            End If
        Next
    End Sub
End Class
End Namespace
