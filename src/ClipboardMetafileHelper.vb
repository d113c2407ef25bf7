''' <summary>
''' Puts exported diagrams on the clipboard.
''' </summary>
Public NotInheritable Class ClipboardMetafileHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Places the metafile on the clipboard in the enhanced metafile format through the WinForms
    ''' clipboard. The window handle names the clipboard's owner and is not needed there.
    ''' </summary>
    Public Shared Sub PutEnhMetafileOnClipboard(ByVal hWnd As IntPtr, ByVal mf As Imaging.Metafile)
        Clipboard.SetData(DataFormats.EnhancedMetafile, mf)
    End Sub

End Class
