Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

Namespace HtmlHelpContentTree
''' <summary>
''' Reads an HTML Help sitemap index (.hhk). Each OBJECT of type text/sitemap becomes an
''' IndexItem, and a UL after it holds that item's sub-items.
''' </summary>
Public Class HHKParser
    ''' <summary>
    ''' Returns the items of the first list. level receives the text before that list (doctype,
    ''' head and site properties), or the text before &lt;/BODY&gt; when the file has no list, so
    ''' that Utils.WriteIndexFile can write it back unchanged.
    ''' </summary>
    Public Shared Function ParseHHK(ByVal file As String, ByRef level As String) As List(Of IndexItem)
        Dim text As String = IO.File.ReadAllText(file, Encoding.Default)
        Dim result As New List(Of IndexItem)
        Dim start As Integer = text.IndexOf("<UL", StringComparison.OrdinalIgnoreCase)

        If start < 0 Then
            start = text.IndexOf("</BODY", StringComparison.OrdinalIgnoreCase)
            level = If(start < 0, text, text.Substring(0, start))
            Return result
        End If
        level = text.Substring(0, start)

        Dim parents As New Stack(Of List(Of IndexItem))
        Dim current As List(Of IndexItem) = Nothing
        Dim last As IndexItem = Nothing

        For Each m As Match In Regex.Matches(text.Substring(start), "<(/?)UL\b[^>]*>|<OBJECT\b[^>]*>(.*?)</OBJECT>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Value.StartsWith("<OBJECT", StringComparison.OrdinalIgnoreCase) Then
                Dim item As New IndexItem
                ' The first Name is the keyword and the first Local its page.
                For Each p As Match In Regex.Matches(m.Groups(2).Value, "<param\s+name\s*=\s*""([^""]*)""\s+value\s*=\s*""([^""]*)""", RegexOptions.IgnoreCase)
                    Dim value = HttpUtility.HtmlDecode(p.Groups(2).Value)
                    If p.Groups(1).Value.Equals("Name", StringComparison.OrdinalIgnoreCase) AndAlso item.Keyword.Length = 0 Then item.Keyword = value
                    If p.Groups(1).Value.Equals("Local", StringComparison.OrdinalIgnoreCase) AndAlso item.Local.Length = 0 Then item.Local = value
                Next
                If current Is Nothing Then current = result
                current.Add(item)
                last = item
            ElseIf m.Groups(1).Value = "/" Then
                ' The end of the first list ends the index.
                If parents.Count = 0 Then Exit For
                current = parents.Pop()
            ElseIf current Is Nothing Then
                current = result
            Else
                parents.Push(current)
                If last IsNot Nothing Then current = last.SubItems
            End If
        Next

        Return result
    End Function
End Class
End Namespace
