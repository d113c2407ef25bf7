''' <summary>
''' The annotation editor's texts: the title through x:Static, the others through bindings.
''' </summary>
Public Class Localization

    ''' <summary>
    ''' Shared so XAML can reach it through x:Static without an instance. It is read once, when the
    ''' class is first used, in the UI culture current at that moment.
    ''' </summary>
    Public Shared ReadOnly Property AnnotationEditor_Title As String = GetString(NameOf(AnnotationEditor_Title))

    ''' <summary>
    ''' Instance properties for bindings, read when each instance is created. NameOf makes each
    ''' property's name its resource key, so renaming a property changes the key it looks up. A key
    ''' missing from the resources reads as Nothing.
    ''' </summary>
    Public ReadOnly Property AnnotationEditor_ButtonFont As String = GetString(NameOf(AnnotationEditor_ButtonFont))
    Public ReadOnly Property AnnotationEditor_ButtonOK As String = GetString(NameOf(AnnotationEditor_ButtonOK))
    Public ReadOnly Property AnnotationEditor_ButtonCancel As String = GetString(NameOf(AnnotationEditor_ButtonCancel))
    ''' <summary>
    ''' The Content texts label the alignment choices, one for each en_Alignement value except
    ''' Center.
    ''' </summary>
    Public ReadOnly Property Content_Top As String = GetString(NameOf(Content_Top))
    Public ReadOnly Property Content_TopRight As String = GetString(NameOf(Content_TopRight))
    Public ReadOnly Property Content_Right As String = GetString(NameOf(Content_Right))
    Public ReadOnly Property Content_BottomRight As String = GetString(NameOf(Content_BottomRight))
    Public ReadOnly Property Content_Bottom As String = GetString(NameOf(Content_Bottom))
    Public ReadOnly Property Content_BottomLeft As String = GetString(NameOf(Content_BottomLeft))
    Public ReadOnly Property Content_Left As String = GetString(NameOf(Content_Left))
    Public ReadOnly Property Content_TopLeft As String = GetString(NameOf(Content_TopLeft))

End Class
