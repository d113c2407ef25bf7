' Edits one annotation's text, alignment, font and colour through a clone, so the original changes
' only when OK is pressed. The font button changes the clone and refreshes the editor preview. OK
' copies the editor values into the clone, then either registers the clone with the current case
' and draws it, or copies it into the original and asks the PFD manager to update it. Alignment
' appears in the combo as the enum name in English cultures and as a localized resource string
' otherwise.
Imports System.Globalization
Imports FlarenetFramework

''' <summary>
''' Interaction logic for AnnotationEditor.xaml
''' </summary>
Partial Public Class AnnotationEditor
#Region " members "
    Dim m_PFDManager As PFDManager
    Dim m_Annotation As Annotation 'Reference to the original annotation
    Dim m_TempAnnotation As Annotation 'Copy of original annotation. We will use this copy for displaying. This is to prevent messing up with he original annotation because the operation doesn't always need changes.
    Dim m_IsNew As Boolean
	''' <summary>
	''' Lower-cased English name of the current culture, for example "english (united states)"; only
	''' its "english" prefix is tested, to choose between raw enum names and localized strings in
	''' the alignment combo.
	''' </summary>
	Private m_cultureEnglishName As String = System.Globalization.CultureInfo.CurrentCulture.EnglishName.Trim().ToLower()

#End Region

    Public Sub New(PFDManager As PFDManager, annotation As Annotation, isNew As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_PFDManager = PFDManager
        m_Annotation = annotation
        m_IsNew = isNew
        ' Every later edit goes to this clone; the original changes only through CopyFrom on OK,
        ' so Cancel discards edits without touching it.
        m_TempAnnotation = CType(annotation.Clone(), Annotation)

        ApplyWysiwyg()

        'Load text and alignment into Ultraeditors
        Me.UltraTextEditorText.Text = m_Annotation.Text
		If m_cultureEnglishName.StartsWith("english") Then
			Me.UltraComboEditorAlignment.Text = m_TempAnnotation.Alignment.ToString()
		Else
			Me.UltraComboEditorAlignment.Text = GetStringForNonEnglishCulture(m_TempAnnotation.Alignment)
		End If
    End Sub

    Private Sub ApplyWysiwyg()
        UltraTextEditorText.FontFamily = New System.Windows.Media.FontFamily(m_TempAnnotation.PfdFontName)

        ' The font size is stored in points and WPF sizes are in 1/96-inch units, so a 12 pt font
        ' becomes 12 / 72 * 96 = 16.
        UltraTextEditorText.FontSize = (m_TempAnnotation.PfdFontSize / 72) * 96
        If (m_TempAnnotation.PfdFontStyle And System.Drawing.FontStyle.Bold) <> 0 Then
            UltraTextEditorText.FontWeight = System.Windows.FontWeights.Bold
        End If

        If (m_TempAnnotation.PfdFontStyle And System.Drawing.FontStyle.Italic) <> 0 Then
            UltraTextEditorText.FontStyle = System.Windows.FontStyles.Italic
        End If
        UltraTextEditorText.Foreground = New System.Windows.Media.SolidColorBrush(
            System.Windows.Media.Color.FromArgb(m_TempAnnotation.PfdColor.A, m_TempAnnotation.PfdColor.R, m_TempAnnotation.PfdColor.G, m_TempAnnotation.PfdColor.B))
    End Sub

    Private Sub UltraButtonFont_Click(sender As Object, e As EventArgs) Handles UltraButtonFont.Click
        Dim fontdlg As New System.Windows.Forms.FontDialog With {
            .ShowColor = True
        }

        fontdlg.Font = New System.Drawing.Font(m_TempAnnotation.PfdFontName, m_TempAnnotation.PfdFontSize, m_TempAnnotation.PfdFontStyle) 'display current font for this line
        fontdlg.Color = m_TempAnnotation.PfdColor 'display current color
        ' Only an OK result copies the chosen font and colour into the clone and refreshes the
        ' preview; cancelling the font dialog leaves everything as it was.
        If fontdlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            m_TempAnnotation.PfdFontName = fontdlg.Font.Name 'set font name
            m_TempAnnotation.PfdFontStyle = fontdlg.Font.Style 'set font style (bold, italic, ...)
            m_TempAnnotation.PfdFontSize = fontdlg.Font.Size ' set font size
            m_TempAnnotation.PfdColor = fontdlg.Color 'set line color

            ApplyWysiwyg()
        End If
    End Sub

    Private Sub UltraButtonOK_Click(sender As Object, e As EventArgs) Handles UltraButtonOK.Click
        m_TempAnnotation.Text = Me.UltraTextEditorText.Text
		If m_cultureEnglishName.StartsWith("english") Then
			' Enum.Parse throws if the combo text is not exactly a member name of the alignment
			' enum.
			m_TempAnnotation.Alignment = CType([Enum].Parse(GetType(Common.en_Alignement), Me.UltraComboEditorAlignment.Text), Common.en_Alignement)
		Else
			m_TempAnnotation.Alignment = GetEnumForNonEnglishCulture(Me.UltraComboEditorAlignment.Text)
		End If

        ' A new annotation is the clone itself, so the annotation passed to the constructor is not
        ' stored. An existing one keeps its identity and only receives the clone's values.
        If m_IsNew Then
            FlarenetApplication.Instance.CurrentCase.AnnoManager.AddAnnotation(m_TempAnnotation)
            Me.m_PFDManager.DrawAnnotation(m_TempAnnotation, False)
        Else
            m_Annotation.CopyFrom(m_TempAnnotation)
            Me.m_PFDManager.UpdateAnnotation(m_Annotation)
        End If

        Close()
    End Sub

    Private Sub UltraButtonCancel_Click(sender As Object, e As EventArgs) Handles UltraButtonCancel.Click
        Close()
    End Sub

	Private Function GetStringForNonEnglishCulture(align As FlarenetFramework.Common.en_Alignement) As String
		Dim key = "Content_" + align.ToString()
		Return FnetResources.ResourceHelper.GetString(key)
	End Function

	''' <summary>
	''' Reverse of GetStringForNonEnglishCulture: compares each member's "Content_" resource string
	''' with the combo text, ignoring case, and returns the first match; with no match the enum's
	''' zero value is returned.
	''' </summary>
	Private Function GetEnumForNonEnglishCulture(uiString As String) As FlarenetFramework.Common.en_Alignement
		Dim result As FlarenetFramework.Common.en_Alignement = Nothing
		For Each name As String In [Enum].GetNames(GetType(FlarenetFramework.Common.en_Alignement))
			If String.Compare(FnetResources.ResourceHelper.GetString("Content_" & name), uiString, True) = 0 Then
				result = CType([Enum].Parse(GetType(Common.en_Alignement), name), Common.en_Alignement)
				Exit For
			End If
		Next
		Return result
	End Function

End Class
