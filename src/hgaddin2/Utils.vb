Imports System.IO
Imports Microsoft.Win32

Namespace hgaddin2
''' <summary>
''' The help editor, the output folder and the HTML Help project files.
''' </summary>
Public NotInheritable Class Utils
    ''' <summary>The registry key and value where the help editor's installation records its program file.</summary>
    Private Const HelpEditorKey As String = "HKEY_CURRENT_USER\Software\Help Generator\HelpEditor"
    Private Const HelpEditorValue As String = "Path"

    ''' <summary>The help editor's program file; empty when it is not installed.</summary>
    Public Shared Function HelpEditorPath() As String
        Return CStr(Registry.GetValue(HelpEditorKey, HelpEditorValue, ""))
    End Function

    Public Shared Sub OpenHelpEditor(ByVal hhp As String)
        Process.Start(HelpEditorPath(), """" & hhp & """")
    End Sub

    ''' <summary>Shows the folder in the file manager: Explorer on Windows, xdg-open elsewhere.</summary>
    Public Shared Sub OpenFolder(ByVal folder As String)
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Process.Start(folder)
        Else
            Process.Start("xdg-open", """" & folder & """")
        End If
    End Sub

    ''' <summary>
    ''' The value of "key=" in the [OPTIONS] section of a help project file (key case-insensitive),
    ''' as a full path resolved against the project's folder; "" when absent.
    ''' </summary>
    Public Shared Function GetValueFromHHP(ByVal hhp As String, ByVal key As String) As String
        Dim inOptions As Boolean = False
        For Each rawLine In File.ReadAllLines(hhp)
            Dim line = rawLine.Trim()
            If line.StartsWith("[") Then
                inOptions = String.Equals(line, "[OPTIONS]", StringComparison.OrdinalIgnoreCase)
            ElseIf inOptions AndAlso line.Contains("=") Then
                Dim pos = line.IndexOf("="c)
                Dim value = line.Substring(pos + 1).Trim()
                If String.Equals(line.Substring(0, pos).Trim(), key, StringComparison.OrdinalIgnoreCase) AndAlso value.Length > 0 Then
                    Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(hhp)), value))
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>Writes an empty HTML Help index (sitemap) file.</summary>
    Public Shared Sub CreateIndexFile(ByVal path As String)
        File.WriteAllText(path,
            "<!DOCTYPE HTML PUBLIC ""-//IETF//DTD HTML//EN"">" & vbCrLf &
            "<HTML>" & vbCrLf & "<HEAD>" & vbCrLf &
            "<meta name=""GENERATOR"" content=""" & AppSettings.AppProduct & """>" & vbCrLf &
            "<!-- Sitemap 1.0 -->" & vbCrLf & "</HEAD><BODY>" & vbCrLf &
            "<OBJECT type=""text/site properties"">" & vbCrLf & "</OBJECT>" & vbCrLf &
            "<UL>" & vbCrLf & "</UL>" & vbCrLf & "</BODY></HTML>" & vbCrLf)
    End Sub
End Class
End Namespace
