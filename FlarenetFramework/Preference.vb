''' <summary>
''' The case's preferences. The label font defaults to the platform's sans-serif family, which
''' exists on Windows and under Mono alike.
''' </summary>
Public Class Preference
    Friend Shared ReadOnly DefaultFontName As String = FontFamily.GenericSansSerif.Name

    Public Property PfdFontName As String = DefaultFontName
    Public Property PfdFontSize As Single = 8
    Public Property PfdFontStyle As FontStyle = FontStyle.Regular
    Public Property PfdFontColor As Color = Color.Black
    Public Property Units As Common.en_Units = Common.en_Units.SI
    ''' <summary>
    ''' Non-zero shows wire-frame icons.
    ''' </summary>
    Public Property WireIcons As Integer
    ''' <summary>
    ''' Opens the unit's editor when it is dropped on the diagram.
    ''' </summary>
    Public Property EditOnAdd As Boolean
    Public Property ConfirmDeleteUnitOperations As Boolean = True
    Public Property PrintHeader As Boolean = True
    Public Property PrintFooter As Boolean = True
End Class

''' <summary>
''' A note drawn on the diagram.
''' </summary>
Public Class Annotation
    Public Property Name As String = String.Empty
    Public Property Text As String = String.Empty
    Public Property Location As PointF
    Public Property Alignment As Common.en_Alignement = Common.en_Alignement.Left
    Public Property PfdFontName As String = Preference.DefaultFontName
    Public Property PfdFontSize As Single = 10
    Public Property PfdFontStyle As FontStyle = FontStyle.Regular
    Public Property PfdColor As Color = Color.Black

    ''' <summary>
    ''' The text drawn on the diagram.
    ''' </summary>
    Public Function PfdText() As String
        Return Text
    End Function

    Public Function Clone() As Annotation
        Return DirectCast(MemberwiseClone(), Annotation)
    End Function

    Public Sub CopyFrom(other As Annotation)
        Name = other.Name
        Text = other.Text
        Location = other.Location
        Alignment = other.Alignment
        PfdFontName = other.PfdFontName
        PfdFontSize = other.PfdFontSize
        PfdFontStyle = other.PfdFontStyle
        PfdColor = other.PfdColor
    End Sub
End Class
