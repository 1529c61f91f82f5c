Imports System.Drawing

Namespace hgutils
''' <summary>
''' Pictures of windows taken from the screen, so the window must be showing when they are taken.
''' </summary>
Public NotInheritable Class ScreenshotHelper

    Public Shared Function CaptureWindowByHwnd(ByVal hwnd As Integer, ByVal clientOnly As Boolean) As Image
        Return CaptureScreen(WindowArea(hwnd, clientOnly))
    End Function

    ''' <summary>
    ''' The part at left, top (pixels) of width by height of the window, or of its client area.
    ''' </summary>
    Public Shared Function CaptureWindow(ByVal hwnd As Integer, ByVal clientArea As Boolean, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer) As Image
        Dim area = WindowArea(hwnd, clientArea)
        Return CaptureScreen(New Rectangle(area.Left + left, area.Top + top, width, height))
    End Function

    ' The screen rectangle of the window or of its client area.
    Private Shared Function WindowArea(ByVal hwnd As Integer, ByVal clientArea As Boolean) As Rectangle
        If Not clientArea Then Return User32.GetWindowRectangle(hwnd)
        Dim origin = Point.Empty
        User32.ClientToScreen(hwnd, origin)
        Return New Rectangle(origin, User32.GetClientRectangle(hwnd).Size)
    End Function

    Private Shared Function CaptureScreen(ByVal area As Rectangle) As Image
        Dim bmp As New Bitmap(area.Width, area.Height)
        Using g = Graphics.FromImage(bmp)
            g.CopyFromScreen(area.Location, Point.Empty, area.Size)
        End Using
        Return bmp
    End Function
End Class
End Namespace
