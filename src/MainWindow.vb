Imports System.Collections.ObjectModel
Imports FlarenetFramework

''' <summary>
''' The main window: hosts the flowsheet, gives it the toolbox and the view commands, and answers
''' its events.
''' </summary>
Public Class MainWindow

    ''' <summary>
    ''' The toolbox button order. Each type's Name is both the button text and, with "0" appended,
    ''' the key of its image resource.
    ''' </summary>
    Private ReadOnly m_ToolboxTypes As Type() = {GetType(Pipe), GetType(Connector), GetType(Tee), GetType(ControlValve), GetType(ReliefValve), GetType(OrificePlate), GetType(FlowBleed), GetType(FlareTip), GetType(HorizontalSeparator), GetType(VerticalSeparator), GetType(SourceBase)}

    ''' <summary>
    ''' The variable shown on the labels, one of PFDManager's names; "None" shows names only.
    ''' </summary>
    Private m_LabelVariable As String = "None"

    ''' <summary>
    ''' The zoom label is filled once here, with the manager's current factor, because that factor
    ''' was reported before the Handles clause was attached.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' The manager reports a restored zoom before this handler is attached.
        PFDMainForm1_PFDZoomFactorChanged(PFDMainForm1.m_PFDManager.ZoomFactor)
        ' Each button carries its unit type in Tag, which ToolboxButton_MouseDown reads back to
        ' build the DragItem.
        For Each unitType In m_ToolboxTypes
            Dim button As New ToolStripButton(unitType.Name, ToolboxImage(unitType)) With {.Tag = unitType}
            ' Handled on MouseDown, not Click, so the DragItem reaches the flowsheet while the
            ' button is still pressed.
            AddHandler button.MouseDown, AddressOf ToolboxButton_MouseDown
            Toolbox.Items.Add(button)
        Next
    End Sub

    Private Shared Function ToolboxImage(ByVal unitType As Type) As Bitmap
        ' For Pipe the key is "Pipe0". A key with no resource gives Nothing, and CType passes that
        ' Nothing on as the image.
        Return CType(FnetResources.ResourcePFDImages.ResourceManager.GetObject(unitType.Name & "0"), Bitmap)
    End Function

    Private Sub ToolboxButton_MouseDown(sender As Object, e As MouseEventArgs)
        Dim unitType As Type = CType(CType(sender, ToolStripItem).Tag, Type)
        ' The same image as the button is handed over with the type, so the dragged item looks
        ' like the toolbox entry.
        PFDMainForm1.OnButtonToolboxMouseDown(New DragItem(unitType, ToolboxImage(unitType)))
    End Sub

    ''' <summary>
    ''' The plainest editor: a property grid on the objects, with OK, and Cancel where the caller
    ''' undoes the edit. The grid changes the objects as the user edits. True on OK.
    ''' </summary>
    Private Function ShowPropertyDialog(ByVal title As String, ByVal objects As Object(), Optional ByVal canCancel As Boolean = False) As Boolean
        ' Using disposes the form and its controls once ShowDialog returns, whichever button
        ' closed it.
        Using dialog As New Form With {.Text = title, .Size = New Size(400, 500), .StartPosition = FormStartPosition.CenterParent}
            Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            ' The Fill grid comes first in the collection, so the bottom-docked buttons are laid
            ' out before it and the grid takes the space left. A Cancel button added later docks
            ' below OK.
            dialog.Controls.AddRange({New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObjects = objects}, okButton})
            dialog.AcceptButton = okButton
            ' Without Cancel, closing the window by its frame still yields DialogResult.Cancel, so
            ' the function returns False then too.
            If canCancel Then
                Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
                dialog.Controls.Add(cancelButton)
                dialog.CancelButton = cancelButton
            End If
            Return dialog.ShowDialog(Me) = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' The nodes are edited together in one grid, titled by the first node's type, so the list must
    ''' not be empty. The Boolean result is OK versus Cancel.
    ''' </summary>
    Private Function ShowUnitEditor(ByVal nodes As List(Of UnitOperationBase), Optional ByVal canCancel As Boolean = False) As Boolean
        Dim result As Boolean = ShowPropertyDialog(nodes(0).GetType().Name, nodes.ToArray(), canCancel)
        ' Every node is redrawn and the labels refreshed even after Cancel, because the grid has
        ' already changed the objects.
        For Each uo In nodes
            PFDMainForm1.UpdateNodeForUnitOperation(uo, Nothing)
        Next
        RefreshLabels()
        Return result
    End Function

    ''' <summary>
    ''' A double-click edit has no Cancel, so its result is not needed.
    ''' </summary>
    Private Sub PFDMainForm1_PFDDoubleClick(nodes As List(Of UnitOperationBase)) Handles PFDMainForm1.PFDDoubleClick
        ShowUnitEditor(nodes)
    End Sub

    Private Sub PFDMainForm1_UnitOperationDraggedIn(nodes As List(Of UnitOperationBase), ByRef result As Boolean) Handles PFDMainForm1.UnitOperationDraggedIn
        ' The flowsheet reads result after raising the event. False, from Cancel, lets it undo the
        ' drop.
        result = ShowUnitEditor(nodes, True)
    End Sub

    Private Sub PFDMainForm1_PFDZoomFactorChanged(newZoomFactor As Double) Handles PFDMainForm1.PFDZoomFactorChanged
        ' P0 shows the factor as a whole percentage, with the current culture's percent format:
        ' 1.5 shows as 150.
        ZoomLabel.Text = String.Format("Zoom {0:P0}", newZoomFactor)
        ' The check follows the control's mouse action, not the menu's own toggle.
        DragZoomItem.Checked = PFDMainForm1.AddFlow1.MouseAction = Lassalle.Flow.MouseAction.Zoom
    End Sub

    Private Sub PFDMainForm1_PanModeChanged(panMode As Boolean) Handles PFDMainForm1.PanModeChanged
        PanItem.Checked = panMode
        ' A click that leaves pan mode leaves the control panning; an armed drag zoom stays.
        If Not panMode AndAlso PFDMainForm1.AddFlow1.MouseAction = Lassalle.Flow.MouseAction.Pan Then PFDMainForm1.PanModeClick(False)
    End Sub

    ''' <summary>
    ''' Lists every variable the flowsheet knows, each with its unit, and shows the current choice
    ''' again.
    ''' </summary>
    Private Sub PFDMainForm1_DisplayLabelTypeChanged() Handles PFDMainForm1.DisplayLabelTypeChanged
        ' The list is rebuilt in m_unitArray's order, so a combo index is also an index into that
        ' array.
        LabelCombo.Items.Clear()
        For Each variableName As String In PFDMainForm1.m_PFDManager.m_unitArray
            LabelCombo.Items.Add(PFDMainForm1.GetTextLabelWithUnit(variableName))
        Next
        ' A variable that is not in the array gives -1 and clears the selection. A found one
        ' raises SelectedIndexChanged and refreshes the labels.
        LabelCombo.SelectedIndex = Array.IndexOf(PFDMainForm1.m_PFDManager.m_unitArray, m_LabelVariable)
    End Sub

    Private Sub LabelCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LabelCombo.SelectedIndexChanged
        ' -1 comes from a cleared list or from a variable that was not found.
        If LabelCombo.SelectedIndex >= 0 Then
            m_LabelVariable = PFDMainForm1.m_PFDManager.m_unitArray(LabelCombo.SelectedIndex)
            RefreshLabels()
        End If
    End Sub

    Private Sub RefreshLabels()
        ' The first entry of the array stands for no variable. The labels get an empty variable
        ' list and are then redrawn without a variable.
        If m_LabelVariable = PFDMainForm1.m_PFDManager.m_unitArray(0) Then
            PFDMainForm1.RefreshTextForUnitOperationByLabel(New ObservableCollection(Of String)())
            PFDMainForm1.RefreshTextForUnitOperationWithoutLabel()
        Else
            PFDMainForm1.RefreshTextForUnitOperationByLabel(New ObservableCollection(Of String)({m_LabelVariable}))
        End If
    End Sub

    Private Sub SaveImageItem_Click(sender As Object, e As EventArgs) Handles SaveImageItem.Click
        PFDMainForm1.SaveImage()
    End Sub

    Private Sub CopyImage_Click(sender As Object, e As EventArgs) Handles CopyAllItem.Click, CopySelectionItem.Click, CopyVisibleItem.Click, CopyTiledItem.Click
        ' One handler serves all four copy items: each item's Tag holds the mode number passed on.
        PFDMainForm1.CopyImage(CInt(CType(sender, ToolStripItem).Tag))
    End Sub

    Private Sub PrintPreview_Click(sender As Object, e As EventArgs) Handles PrintAllItem.Click, PrintSelectionItem.Click, PrintVisibleItem.Click, PrintTiledItem.Click
        ' The preview is given the current label variable and its unit, so the printout labels
        ' match the screen.
        PFDMainForm1.PrintPreview(CInt(CType(sender, ToolStripItem).Tag), m_LabelVariable, PFDMainForm1.GetUnitStringByLabelName(m_LabelVariable))
    End Sub

    Private Sub ExitItem_Click(sender As Object, e As EventArgs) Handles ExitItem.Click
        Close()
    End Sub

    ''' <summary>
    ''' The annotation editor and the locate dialog are WPF windows: they need Windows.
    ''' </summary>
    Private Sub AddAnnotationItem_Click(sender As Object, e As EventArgs) Handles AddAnnotationItem.Click
        ' The True flag goes with a newly created Annotation.
        PFDMainForm1.ShowAnnotationForm(New Annotation(), True)
    End Sub

    Private Sub LocateObjectItem_Click(sender As Object, e As EventArgs) Handles LocateObjectItem.Click
        PFDMainForm1.PopupLocateObjectDialog()
    End Sub

    Private Sub ImportSourceItem_Click(sender As Object, e As EventArgs) Handles ImportSourceItem.Click
        ' InputBox returns "" on Cancel, so Cancel and empty input both skip the import.
        Dim sourceNames As String = InputBox("Source names, separated by commas:", ImportSourceItem.Text)
        If sourceNames <> "" Then
            ' The reset runs once for the whole batch, before the first source is added.
            PFDMainForm1.ResetValuesOnXYAxis()
            ' Each name is trimmed: "PSV-1, PSV-2" adds "PSV-1" and "PSV-2", each as a ReliefValve
            ' with its toolbox image.
            For Each sourceName In sourceNames.Split(","c)
                PFDMainForm1.AddSourceFromImportSource(sourceName.Trim(), New DragItem(GetType(ReliefValve), ToolboxImage(GetType(ReliefValve))))
            Next
        End If
    End Sub

    Private Sub RemoveSourceItem_Click(sender As Object, e As EventArgs) Handles RemoveSourceItem.Click
        ' TryCast gives Nothing when a link is selected. The unit operation to delete is taken
        ' from the node's Tag.
        Dim selectedNode As Lassalle.Flow.Node = TryCast(PFDMainForm1.AddFlow1.SelectedItem, Lassalle.Flow.Node)
        If PFDManager.IsTopNode(selectedNode) Then
            PFDMainForm1.DeleteSourceFromImportSource(CType(selectedNode.Tag, UnitOperationBase))
        End If
    End Sub

    Private Sub PreferencesItem_Click(sender As Object, e As EventArgs) Handles PreferencesItem.Click
        ' The grid edits the preferences object in place. The dialog has no Cancel, so its result
        ' is ignored before the preferences are applied.
        ShowPropertyDialog(PreferencesItem.Text, {FlarenetApplication.Instance.GetPreferences()})
        PFDMainForm1.RefreshPFDFromPreferences(FlarenetApplication.Instance.GetPreferences())
        ' The label list is rebuilt, since each entry carries its unit text.
        PFDMainForm1_DisplayLabelTypeChanged()
    End Sub

    Private Sub DocumentationItem_Click(sender As Object, e As EventArgs) Handles DocumentationItem.Click
        ShowPropertyDialog(DocumentationItem.Text, {FlarenetApplication.Instance.DocumentationDescriptions})
    End Sub

    Private Sub ZoomInItem_Click(sender As Object, e As EventArgs) Handles ZoomInItem.Click
        ' False zooms in and True zooms out.
        PFDMainForm1.Zooming(False)
    End Sub

    Private Sub ZoomOutItem_Click(sender As Object, e As EventArgs) Handles ZoomOutItem.Click
        PFDMainForm1.Zooming(True)
    End Sub

    Private Sub Zoom100Item_Click(sender As Object, e As EventArgs) Handles Zoom100Item.Click
        ' A factor of 1 is the 100 percent view.
        PFDMainForm1.ZoomTo(1)
    End Sub

    Private Sub ZoomAllItem_Click(sender As Object, e As EventArgs) Handles ZoomAllItem.Click
        PFDMainForm1.ZoomAllClick()
    End Sub

    Private Sub DragZoomItem_Click(sender As Object, e As EventArgs) Handles DragZoomItem.Click
        PFDMainForm1.DragZoomClick()
        ' The check is read back from the control, because DragZoomClick may arm or disarm the
        ' drag zoom.
        DragZoomItem.Checked = PFDMainForm1.AddFlow1.MouseAction = Lassalle.Flow.MouseAction.Zoom
    End Sub

    Private Sub PanItem_Click(sender As Object, e As EventArgs) Handles PanItem.Click
        ' Pan is toggled here from the check. Turning it on clears the drag-zoom check, and
        ' PanModeClick gets the new state.
        PanItem.Checked = Not PanItem.Checked
        If PanItem.Checked Then DragZoomItem.Checked = False
        PFDMainForm1.PanModeClick(PanItem.Checked)
    End Sub

    Private Sub GridItem_Click(sender As Object, e As EventArgs) Handles GridItem.Click
        ' The check is the negation of what ToggleGridDisplay returns.
        GridItem.Checked = Not PFDMainForm1.ToggleGridDisplay()
    End Sub

    Private Sub CoarserItem_Click(sender As Object, e As EventArgs) Handles CoarserItem.Click
        ' Coarser returns whether a further coarser step remains. After one coarser step a finer
        ' one is always possible again, and FinerItem mirrors this.
        CoarserItem.Enabled = PFDMainForm1.Coarser()
        FinerItem.Enabled = True
    End Sub

    Private Sub FinerItem_Click(sender As Object, e As EventArgs) Handles FinerItem.Click
        FinerItem.Enabled = PFDMainForm1.Finer()
        CoarserItem.Enabled = True
    End Sub

    Private Sub SnapItem_Click(sender As Object, e As EventArgs) Handles SnapItem.Click
        ' As with the grid, the check is the negation of Snap's return value.
        SnapItem.Checked = Not PFDMainForm1.Snap()
    End Sub

    Private Sub OrthogonalItem_Click(sender As Object, e As EventArgs) Handles OrthogonalItem.Click
        ' Here the check takes the returned state directly, unlike the grid and snap items.
        OrthogonalItem.Checked = PFDMainForm1.RouteOrthogonal()
    End Sub

    Private Sub ConnectItem_Click(sender As Object, e As EventArgs) Handles ConnectItem.Click
        ' The connect check likewise follows ArrangeConnect's returned state.
        ConnectItem.Checked = PFDMainForm1.ArrangeConnect()
    End Sub

End Class
