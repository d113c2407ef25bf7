''' <summary>
''' Captures what a control draws.
''' </summary>
Public NotInheritable Class ScreenCapturer

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Draws the top-left width by height pixels of the control behind the handle into a bitmap,
    ''' so the visible area is captured as it is drawn, zoom and scroll included, and nothing that
    ''' covers it on the screen (an open menu) is.
    ''' </summary>
    Public Shared Function Capture(ByVal handle As IntPtr, ByVal width As Integer, ByVal height As Integer) As Image
        Dim capturedImage As New Bitmap(width, height)
        Control.FromHandle(handle).DrawToBitmap(capturedImage, New Rectangle(0, 0, width, height))
        Return capturedImage
    End Function

End Class
