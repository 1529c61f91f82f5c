Imports System.IO
Imports System.Xml
Imports System.Drawing
Imports System.Text
Imports System.Text.RegularExpressions

Namespace hgutils
Public NotInheritable Class Utils

    ''' <summary>
    ''' The path of file relative to folder, e.g. "sub\Form1.htm" (with the system's separator).
    ''' </summary>
    Public Shared Function GetRelativePath(ByVal file As String, ByVal folder As String) As String
        Dim folderUri As New Uri(Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar)
        Dim relative = folderUri.MakeRelativeUri(New Uri(Path.GetFullPath(file)))
        Return Uri.UnescapeDataString(relative.ToString()).Replace("/"c, Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' The full file name of a relative href such as "..\Forms\Form1.frm" seen from folder.
    ''' </summary>
    Public Shared Function FullFilenameFromHref(ByVal href As String, ByVal folder As String) As String
        href = href.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
        Return Path.GetFullPath(Path.Combine(folder, href))
    End Function

    ''' <summary>
    ''' Removes the access key marks of a caption: "&amp;File" gives "File", "&amp;&amp;" gives "&amp;".
    ''' </summary>
    Public Shared Function ReplaceSingleAmpersand(ByVal text As String) As String
        Return Regex.Replace(text, "&(&?)", "$1")
    End Function

    Public Shared Function ReplaceAllNonAlphaNumericCharacters(ByVal stringToCleanUp As String) As String
        Return Regex.Replace(stringToCleanUp, "[^a-zA-Z0-9]", String.Empty)
    End Function

    ''' <summary>
    ''' "FirstName" gives "First Name", "OKButton" gives "OK Button".
    ''' </summary>
    Public Shared Function SplitCamelCase(ByVal text As String) As String
        Return Regex.Replace(text, "(?<=[a-z0-9])(?=[A-Z])|(?<=[A-Z])(?=[A-Z][a-z])", " ")
    End Function

    Public Shared Function GetXmlAttributeValue(ByVal xmlAtt As XmlAttribute) As String
        If xmlAtt Is Nothing Then Return String.Empty
        Return xmlAtt.Value
    End Function
End Class

Public NotInheritable Class ProcessSpecialChars
    ''' <summary>
    ''' Characters beyond ASCII become numeric references: "Café" gives "Caf&amp;#233;".
    ''' </summary>
    Public Shared Function ReplaceSpecialChars(ByVal text As String) As String
        If text Is Nothing Then Return String.Empty
        Dim sb As New StringBuilder
        For Each c As Char In text
            If AscW(c) > 127 Then
                sb.Append("&#" & AscW(c) & ";")
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function
End Class

Public Module VB6Compatible
    Public Function Screen_TwipsPerPixelX() As Single
        Using g = Graphics.FromHwnd(IntPtr.Zero)
            Return 1440 / g.DpiX
        End Using
    End Function

    Public Function Screen_TwipsPerPixelY() As Single
        Using g = Graphics.FromHwnd(IntPtr.Zero)
            Return 1440 / g.DpiY
        End Using
    End Function
End Module

Public Module GlobalDefsAndVars
    Public Enum ScaleModeConstants
        vbUser = 0
        vbTwips = 1
        vbPoints = 2
        vbPixels = 3
        vbCharacters = 4
        vbInches = 5
        vbMillimeters = 6
        vbCentimeters = 7
    End Enum
End Module

''' <summary>
''' The non-client sizes of a window (title, border, menu bar) in pixels.
''' </summary>
Public Class CNonClientMetrics
    Private _captionHeight As Integer
    Private _smallCaptionHeight As Integer
    Public Property BorderWidth As Integer
    Public Property HeightMenus As Integer

    Public Sub SearchMetrics()
        _captionHeight = SystemInformation.CaptionHeight
        _smallCaptionHeight = SystemInformation.ToolWindowCaptionHeight
        BorderWidth = SystemInformation.BorderMultiplierFactor
        HeightMenus = SystemInformation.MenuHeight
    End Sub

    ''' <summary>
    ''' The title height for a VB6 BorderStyle: none for 0 (or less), a tool window's small
    ''' title for 4 and 5, the normal one otherwise.
    ''' </summary>
    Public Function GetFormNCM(ByVal borderStyle As Integer) As Integer
        Select Case borderStyle
            Case Is <= 0
                Return 0
            Case 4, 5
                Return _smallCaptionHeight
            Case Else
                Return _captionHeight
        End Select
    End Function
End Class
End Namespace
