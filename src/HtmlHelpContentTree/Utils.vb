Imports System.IO
Imports System.Text
Imports System.Web

Namespace HtmlHelpContentTree
Public Class Utils
    Private Const DefaultHeader As String = "<!DOCTYPE HTML PUBLIC ""-//IETF//DTD HTML//EN"">" & vbCrLf & _
        "<HTML><HEAD><!-- Sitemap 1.0 --></HEAD><BODY>" & vbCrLf

    ''' <summary>
    ''' Makes an index entry for keyword pointing to htmlFile, relative to rootFolder. Returns
    ''' Nothing for an empty keyword, or when list already holds that keyword for that page. With
    ''' addToList the new item is also added to list.
    ''' </summary>
    Public Shared Function CreateIndexItem(ByVal keyword As String, ByVal htmlFile As String, ByVal rootFolder As String, ByVal list As List(Of IndexItem), ByVal addToList As Boolean) As IndexItem
        If keyword Is Nothing OrElse keyword.Trim().Length = 0 Then Return Nothing
        keyword = keyword.Trim()
        Dim local As String = hgutils.Utils.GetRelativePath(htmlFile, rootFolder)

        If list.Exists(Function(i) String.Equals(i.Keyword, keyword, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(i.Local, local, StringComparison.OrdinalIgnoreCase)) Then
            Return Nothing
        End If

        Dim item As New IndexItem With {.Keyword = keyword, .Local = local}
        If addToList Then list.Add(item)
        Return item
    End Function

    ''' <summary>
    ''' Writes the sitemap: level (the header ParseHHK gave back, or a plain one when empty), the
    ''' nested lists of items, then the end of body and document.
    ''' </summary>
    Public Shared Sub WriteIndexFile(ByVal file As String, ByVal list As List(Of IndexItem), ByVal level As String)
        Dim sb As New StringBuilder(If(String.IsNullOrEmpty(level), DefaultHeader, level))
        WriteList(sb, list, 0)
        sb.Append("</BODY></HTML>" & vbCrLf)
        IO.File.WriteAllText(file, sb.ToString(), Encoding.Default)
    End Sub

    Private Shared Sub WriteList(ByVal sb As StringBuilder, ByVal list As List(Of IndexItem), ByVal depth As Integer)
        Dim indent As New String(ControlChars.Tab, depth)
        sb.Append(indent & "<UL>" & vbCrLf)
        For Each item In list
            sb.Append(indent & vbTab & "<LI> <OBJECT type=""text/sitemap"">" & vbCrLf)
            sb.Append(indent & vbTab & vbTab & "<param name=""Name"" value=""" & Encode(item.Keyword) & """>" & vbCrLf)
            sb.Append(indent & vbTab & vbTab & "<param name=""Local"" value=""" & Encode(item.Local) & """>" & vbCrLf)
            sb.Append(indent & vbTab & vbTab & "</OBJECT>" & vbCrLf)
            If item.SubItems IsNot Nothing AndAlso item.SubItems.Count > 0 Then WriteList(sb, item.SubItems, depth + 1)
        Next
        sb.Append(indent & "</UL>" & vbCrLf)
    End Sub

    ' Markup characters become entities and characters beyond ASCII become &#N;.
    Private Shared Function Encode(ByVal value As String) As String
        Return hgutils.ProcessSpecialChars.ReplaceSpecialChars(HttpUtility.HtmlEncode(value))
    End Function
End Class
End Namespace
