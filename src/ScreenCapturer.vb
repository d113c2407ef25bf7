''' <summary>
''' Captures what a window shows on the screen.
''' </summary>
Public NotInheritable Class ScreenCapturer

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Copies the top-left width by height pixels of the control behind the handle from the
    ''' screen, so the visible area is captured as it is drawn, zoom and scroll included.
    ''' </summary>
    Public Shared Function Capture(ByVal handle As IntPtr, ByVal width As Integer, ByVal height As Integer) As Image
        Dim origin As Point = Control.FromHandle(handle).PointToScreen(Point.Empty)
        Dim capturedImage As New Bitmap(width, height)
        Using g As Graphics = Graphics.FromImage(capturedImage)
            g.CopyFromScreen(origin, Point.Empty, New Size(width, height))
        End Using
        Return capturedImage
    End Function

End Class
