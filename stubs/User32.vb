' Stand-in for the window functions of Windows' user32.dll, which can't be had here: they are
' answered for the WinForms windows of this process (Control.FromHandle).
Imports System.Drawing

Namespace hgutils
Public NotInheritable Class User32
    Private Const GW_HWNDNEXT As Integer = 2
    Private Const GW_CHILD As Integer = 5

    ''' <summary>
    ''' The open top-level form whose caption is windowName (class name not looked at).
    ''' </summary>
    Public Shared Function FindWindow(ByVal className As String, ByVal windowName As String) As IntPtr
        For Each f As Form In Application.OpenForms
            If f.TopLevel AndAlso String.Compare(f.Text, windowName, True) = 0 Then Return f.Handle
        Next
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' GW_CHILD: the first child control; GW_HWNDNEXT: the next control of the same parent.
    ''' </summary>
    Public Shared Function GetWindow(ByVal hWnd As IntPtr, ByVal uCmd As Integer) As IntPtr
        Dim c = Control.FromHandle(hWnd)
        If c Is Nothing Then Return IntPtr.Zero
        If uCmd = GW_CHILD AndAlso c.Controls.Count > 0 Then Return c.Controls(0).Handle
        If uCmd = GW_HWNDNEXT AndAlso c.Parent IsNot Nothing Then
            Dim i = c.Parent.Controls.IndexOf(c) + 1
            If i < c.Parent.Controls.Count Then Return c.Parent.Controls(i).Handle
        End If
        Return IntPtr.Zero
    End Function

    Public Shared Function GetWindowTextLength(ByVal hWnd As IntPtr) As Integer
        Dim c = Control.FromHandle(hWnd)
        If c Is Nothing Then Return 0
        Return c.Text.Length
    End Function

    ''' <summary>
    ''' Puts at most maxCount - 1 characters of the text and a null character into buffer.
    ''' </summary>
    Public Shared Function GetWindowText(ByVal hWnd As IntPtr, ByRef buffer As String, ByVal maxCount As Integer) As Integer
        Dim c = Control.FromHandle(hWnd)
        If c Is Nothing OrElse maxCount < 1 Then Return 0
        Dim text = Left(c.Text, maxCount - 1)
        buffer = text & Chr(0)
        Return text.Length
    End Function

    ''' <summary>
    ''' The window's rectangle on the screen.
    ''' </summary>
    Public Shared Function GetWindowRectangle(ByVal hWnd As IntPtr) As Rectangle
        Dim c = Control.FromHandle(hWnd)
        If c Is Nothing Then Return Rectangle.Empty
        If c.Parent Is Nothing Then Return c.Bounds
        Return c.Parent.RectangleToScreen(c.Bounds)
    End Function

    ''' <summary>
    ''' The client area: 0, 0, width, height; a form's menu bar is not part of it.
    ''' </summary>
    Public Shared Function GetClientRectangle(ByVal hWnd As IntPtr) As Rectangle
        Dim c = Control.FromHandle(hWnd)
        If c Is Nothing Then Return Rectangle.Empty
        Return New Rectangle(0, 0, c.ClientSize.Width, c.ClientSize.Height - MenuBarHeight(c))
    End Function

    ''' <summary>
    ''' Turns point from the window's client coordinates into screen coordinates.
    ''' </summary>
    Public Shared Function ClientToScreen(ByVal hWnd As IntPtr, ByRef point As Point) As Boolean
        Dim c = Control.FromHandle(hWnd)
        If c Is Nothing Then Return False
        point = c.PointToScreen(point + New Size(0, MenuBarHeight(c)))
        Return True
    End Function

    ' Windows' menu bar lies outside the client area; here it is a form's MainMenuStrip.
    Private Shared Function MenuBarHeight(ByVal c As Control) As Integer
        Dim f = TryCast(c, Form)
        If f Is Nothing OrElse f.MainMenuStrip Is Nothing Then Return 0
        Return f.MainMenuStrip.Height
    End Function
End Class
End Namespace
