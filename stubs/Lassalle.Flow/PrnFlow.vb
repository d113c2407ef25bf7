' Stand-in for the print helper of the commercial diagram control, written from its one caller
' in src/ (see README).
Namespace Lassalle.PrnFlow

    ''' <summary>
    ''' The print helper of the diagram control. PrintPreview only constructs it.
    ''' </summary>
    Public Class PrnFlow
    End Class

End Namespace
