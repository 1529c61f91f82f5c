' Helpers for help generation. They decide which control types to leave out, turn component names
' into file-system-friendly file names that don't collide, parse strings leniently into integers
' and booleans, undo double-escaped XML entities and find IDE windows by caption through User32.
' ComponentFileName builds on NormalizeText and the output folders in AppSettings. GetWindowHwnd
' combines a recursive child-window search with a FindWindow fallback.
Option Explicit On

Imports System.Xml
Imports System.IO

Namespace hgvb6
Module HelpGenUtils

    ' Determines whether the specified control type should be ignored
    ' in the help file.
    Public Function IsIgnoredControlType(ByVal vstrCtlTypeName As String) As Boolean
        Dim blnIgnore As Boolean = False
        ' Matching is exact and case-sensitive, which is why both "ToolBar" and "Toolbar" are
        ' listed; any other name, including Nothing, returns False.
        Select Case vstrCtlTypeName
            Case "Data", "HScrollBar", "Timer", "VScrollBar", "ImageList", _
                "DataGrid", "Splitter", "ToolBar", "Toolbar", "StatusBar", "MenuStrip"
                blnIgnore = True
        End Select
        Return blnIgnore
    End Function


    Friend Sub myDoevents()
        ' DoEvents can let other code change the cursor, so the current one is saved and restored,
        ' which keeps a wait cursor visible during long work.
        Dim loC As System.Windows.Forms.Cursor = System.Windows.Forms.Cursor.Current
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Cursor.Current = loC
    End Sub

    Public Function MakeIndexValue(ByVal vstr As String) As String
        ' Strings of up to 32 characters are returned unchanged; a 40-character string becomes its
        ' first 32 characters plus "...", 35 characters in all.
        If vstr.Length <= 32 Then Return vstr
        Return Left(vstr, 32) + "..."
    End Function




    Friend Function NormalizeText(ByVal inputText As String) As String
        ' Unidecoder runs first, so the character filter below sees its output rather than the raw
        ' text.
        inputText = BinaryAnalysis.UnidecodeSharp.Unidecoder.Unidecode(inputText)
        inputText = inputText.Trim()
        ' Spaces become underscores, and underscore is passed below as an allowed character so
        ' they survive. Every other non-alphanumeric character is removed, not replaced, so " My
        ' Form-1 " becomes "My_Form1".
        inputText = inputText.Replace(" ", "_")
        inputText = ReplaceAllNonAlphaNumericCharacters(inputText, "_")
        Return inputText
    End Function

    Private Function ReplaceAllNonAlphaNumericCharacters(ByVal stringToCleanUp As String) As String
        Dim validationRegEx As New System.Text.RegularExpressions.Regex("[^a-zA-Z0-9]")
        Return validationRegEx.Replace(stringToCleanUp, String.Empty)
    End Function

    Private Function ReplaceAllNonAlphaNumericCharacters(ByVal stringToCleanUp As String, ByVal acceptableNonAlphaNumericCharacters As String) As String
        ' The accepted characters are inserted into a regex character class as given, so they must
        ' not include characters with special meaning there, such as "]" or "^".
        Dim validationRegEx As New System.Text.RegularExpressions.Regex("[^a-zA-Z0-9" + acceptableNonAlphaNumericCharacters + "]")
        Return validationRegEx.Replace(stringToCleanUp, String.Empty)
    End Function


    ' Checks to see if the vValue is Nothing
    ' If it is, then it returns the vValueToSetIfNothing parameter
    Friend Function CustomNZ(ByVal vValue As Object, _
            Optional ByVal vValueToSetIfNothing As Object = "") As Object

        ' Only Nothing is replaced; an empty string, zero or DBNull is returned as is.
        If vValue Is Nothing Then
            Return vValueToSetIfNothing
        End If
        Return vValue
    End Function

    ' Checks to see the XmlAttribute object passed to it is null;
    ' if not it returns it's value (meaning it exists), otherwise it returns String.Empty
    ' This centralizes the null check because almost every time we request an attribute in
    ' code, we have to check to see if its value exists before proceeding.
    Friend Function GetXmlAttributeValue(ByVal xmlAtt As XmlAttribute) As String

        If xmlAtt Is Nothing Then Return String.Empty
        ' The parsed value is decoded once more as HTML, so an attribute whose text is "&lt;b&gt;"
        ' returns "<b>".
        Return Web.HttpUtility.HtmlDecode(xmlAtt.Value)

    End Function

    Friend Function HostIsWindowsVista() As Boolean
        ' True for major version 6 and above on the NT platform; "And" evaluates both sides, which
        ' does no harm here.
        Return ((Environment.OSVersion.Platform = PlatformID.Win32NT) And (Environment.OSVersion.Version.Major > 5))
    End Function

    Friend Function ComponentFileName(item As SupportedProjectItem) As String
        ' returns a file name that is not yet used by an xml, html or picture file
        ' of any other component
        Dim result As String
        ' The base name comes from the component's file name without extension, normalized, so
        ' "frmMain.frm" starts as "frmMain".
        result = NormalizeText(Path.GetFileNameWithoutExtension(item.FileName))

        Dim xmlFileName As String
        Dim htmlFileName As String
        Dim pictureFileName As String

        Dim count As Integer = 0
        xmlFileName = Path.Combine(AppSettings.XmlFolder, result & ".xml")
        htmlFileName = Path.Combine(AppSettings.RootFolder, result & ".htm")
        pictureFileName = Path.Combine(AppSettings.PictureFolder, result & ".png")

        ' A name is taken only when none of its XML, HTML and PNG files exist. If frmMain.htm
        ' exists, frmMain_1 is tried next, then frmMain_2, and so on. Nothing is created here, so
        ' two calls before any file is written return the same name.
        While (File.Exists(xmlFileName) Or File.Exists(htmlFileName) Or File.Exists(pictureFileName))
            count += 1
            xmlFileName = Path.Combine(AppSettings.XmlFolder, result & "_" & count & ".xml")
            htmlFileName = Path.Combine(AppSettings.RootFolder, result & "_" & count & ".htm")
            pictureFileName = Path.Combine(AppSettings.PictureFolder, result & "_" & count & ".png")
        End While

        If count = 0 Then
            Return result
        Else
            Return result & "_" & count
        End If
    End Function

    ' Used to generate the file name for the current component
    Friend Function GetComponentFileName(ByVal vstrObjName As String, Optional ByVal vstrCtlName As String = "", Optional ByVal vstrPredefinedFileName As String = "") As String
        Dim strFilename As String
        strFilename = vstrObjName
        ' The control name wins over the predefined name, which wins over the object name:
        ' ("Form1", "", "Main") gives "Main", and ("Form1", "cmdOK", "Main") gives "cmdOK".
        If Len(vstrPredefinedFileName) > 0 Then strFilename = vstrPredefinedFileName
        If Len(vstrCtlName) > 0 Then strFilename = vstrCtlName
        strFilename = NormalizeText(strFilename)

        Return strFilename
    End Function

    Friend Function IsInteger(ByVal value As String) As Boolean
        If String.IsNullOrEmpty(value) Then Return False
        Dim number As Integer
        ' TryParse also fails on values outside the Integer range, such as "99999999999".
        Return Integer.TryParse(value, number)
    End Function

    Friend Function ToInteger(ByVal value As String) As Integer
        If IsInteger(value) = True Then
            Return Integer.Parse(value)
        Else
            ' Invalid, empty and out-of-range input all give 0, which cannot be told apart from a
            ' real "0".
            Return 0
        End If
    End Function

    Friend Function IsBoolean(ByVal value As String) As Boolean
        If String.IsNullOrEmpty(value) Then Return False
        Dim boolValue As Boolean
        ' Boolean.TryParse accepts "True" and "False" in any case and with surrounding white
        ' space; "1" and "yes" don't count as booleans here.
        Return Boolean.TryParse(value, boolValue)
    End Function

    Friend Function ToBoolean(ByVal value As String) As Boolean
        If IsBoolean(value) = True Then
            Return Boolean.Parse(value)
        Else
            ' Anything that is not a recognized boolean string gives False.
            Return False
        End If
    End Function

    Friend Function GetWindowHwnd(ByVal HWNDVBIDE As Integer, ByVal CaptionToFind As String) As Integer
        ' The IDE window's descendants are searched first. When the match has a child window, that
        ' first child is returned instead of the match itself.
        Dim HwndDialog As IntPtr = EnumerateBetweenChildWindows(HWNDVBIDE, CaptionToFind)
        If HwndDialog <> IntPtr.Zero Then
            Dim HwndTreeDialog As IntPtr = getFirstChild(HwndDialog)
            If HwndTreeDialog <> IntPtr.Zero Then
                HwndDialog = HwndTreeDialog
            End If
        End If


        If HwndDialog = IntPtr.Zero Then
            ' Fallback for a top-level window of class "thunderform" with exactly this caption.
            HwndDialog = User32.FindWindow("thunderform", CaptionToFind)
        End If
        Return HwndDialog
    End Function
    Private Function getFirstChild(ByVal WndFather As Integer) As IntPtr
        getFirstChild = User32.GetWindow(WndFather, 5)
    End Function
    ''' <summary>
    ''' The search is depth-first: each child's caption is compared, then that child's own
    ''' descendants are searched, before moving to the next sibling. The first match ends the
    ''' search, Zero means nothing was found, and the comparison ignores case.
    ''' </summary>
    Private Function EnumerateBetweenChildWindows(ByVal WndFather As IntPtr, ByVal ToFind As String) As IntPtr
        Dim hWndChild As IntPtr = IntPtr.Zero
        Dim hWndChildsub As IntPtr = IntPtr.Zero
        hWndChild = User32.GetWindow(WndFather, 5)        '5(GW_CHILD)
        EnumerateBetweenChildWindows = IntPtr.Zero
        While hWndChild <> IntPtr.Zero
            Dim iLen As Integer
            Dim sCaption As String
            iLen = User32.GetWindowTextLength(hWndChild)
            ' The length is increased by one because the size passed to GetWindowText includes
            ' room for the terminating null.
            iLen += 1
            sCaption = New String(Chr(0), 1024)
            User32.GetWindowText(hWndChild, sCaption, iLen)
            ' The buffer starts as all nulls, so everything from the first null on is cut off,
            ' leaving only the caption text.
            If InStr(sCaption, Chr(0)) Then
                sCaption = Left(sCaption, InStr(sCaption, Chr(0)) - 1)
            End If

            If UCase(sCaption) = UCase(ToFind) Then
                EnumerateBetweenChildWindows = hWndChild
                Exit Function
            End If
            hWndChildsub = EnumerateBetweenChildWindows(hWndChild, ToFind)
            If hWndChildsub <> IntPtr.Zero Then
                EnumerateBetweenChildWindows = hWndChildsub
                Exit Function
            End If

            hWndChild = User32.GetWindow(hWndChild, 2)    '2(GW_HWNDNEXT)

        End While
    End Function

    ''' <summary>
    ''' Undoes one extra level of escaping. "&amp;amp;amp;" and "&amp;amp;#38;" are handled before
    ''' the general "&amp;amp;#" rule, so "&amp;amp;#169;" becomes "&amp;#169;" and "&amp;amp;lt;"
    ''' becomes "&amp;lt;". Other "&amp;amp;" sequences are left as they are.
    ''' </summary>
    Friend Function CorrectXml(ByVal xml As String) As String
        xml = xml.Replace("&amp;gt;", "&gt;")
        xml = xml.Replace("&amp;lt;", "&lt;")
        xml = xml.Replace("&amp;quot;", "&quot;")
        xml = xml.Replace("&amp;amp;", "&amp;")
        xml = xml.Replace("&amp;#38;", "&amp;")
        xml = xml.Replace("&amp;#", "&#")
        Return xml
    End Function

    Public Function UseMnemonic(ctl As Object) As Boolean
        Dim ret As Boolean = False
        Try
            ' For a VBControl, the properties are read from its ControlObject rather than from the
            ' VBControl itself.
            If TypeOf ctl Is VBIDE.VBControl Then
                ctl = ctl.ControlObject
            End If

            ' The property is read by reflection, so any control type that exposes a public
            ' UseMnemonic property works. If the property is missing or the read fails, the result
            ' stays False.
            ret = CBool(ctl.[GetType]().InvokeMember("UseMnemonic", System.Reflection.BindingFlags.[GetProperty], Nothing, ctl, Nothing))

        Catch ex As Exception
        End Try
        Return ret

    End Function

End Module
End Namespace
