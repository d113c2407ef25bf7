<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainWindow
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileMenu = New System.Windows.Forms.ToolStripMenuItem("&File")
        Me.SaveImageItem = New System.Windows.Forms.ToolStripMenuItem("Save Image...")
        Me.CopyImageItem = New System.Windows.Forms.ToolStripMenuItem("Copy Image")
        Me.CopyAllItem = New System.Windows.Forms.ToolStripMenuItem("All") With {.Tag = 0}
        Me.CopySelectionItem = New System.Windows.Forms.ToolStripMenuItem("Selection") With {.Tag = 1}
        Me.CopyVisibleItem = New System.Windows.Forms.ToolStripMenuItem("Visible Area") With {.Tag = 2}
        Me.CopyTiledItem = New System.Windows.Forms.ToolStripMenuItem("Tiled") With {.Tag = 3}
        Me.PrintPreviewItem = New System.Windows.Forms.ToolStripMenuItem("Print Preview")
        Me.PrintAllItem = New System.Windows.Forms.ToolStripMenuItem("All") With {.Tag = 0}
        Me.PrintSelectionItem = New System.Windows.Forms.ToolStripMenuItem("Selection") With {.Tag = 1}
        Me.PrintVisibleItem = New System.Windows.Forms.ToolStripMenuItem("Visible Area") With {.Tag = 2}
        Me.PrintTiledItem = New System.Windows.Forms.ToolStripMenuItem("Tiled") With {.Tag = 3}
        Me.ExitItem = New System.Windows.Forms.ToolStripMenuItem("E&xit")
        Me.EditMenu = New System.Windows.Forms.ToolStripMenuItem("&Edit")
        Me.AddAnnotationItem = New System.Windows.Forms.ToolStripMenuItem("Add Annotation...")
        Me.LocateObjectItem = New System.Windows.Forms.ToolStripMenuItem("Locate Object...")
        Me.ImportSourceItem = New System.Windows.Forms.ToolStripMenuItem("Import Source...")
        Me.RemoveSourceItem = New System.Windows.Forms.ToolStripMenuItem("Remove Imported Source")
        Me.PreferencesItem = New System.Windows.Forms.ToolStripMenuItem("Preferences...")
        Me.DocumentationItem = New System.Windows.Forms.ToolStripMenuItem("Documentation...")
        Me.ViewMenu = New System.Windows.Forms.ToolStripMenuItem("&View")
        Me.ZoomInItem = New System.Windows.Forms.ToolStripMenuItem("Zoom In")
        Me.ZoomOutItem = New System.Windows.Forms.ToolStripMenuItem("Zoom Out")
        Me.Zoom100Item = New System.Windows.Forms.ToolStripMenuItem("100%")
        Me.ZoomAllItem = New System.Windows.Forms.ToolStripMenuItem("Zoom All")
        Me.DragZoomItem = New System.Windows.Forms.ToolStripMenuItem("Drag Zoom")
        Me.PanItem = New System.Windows.Forms.ToolStripMenuItem("Pan")
        Me.GridItem = New System.Windows.Forms.ToolStripMenuItem("Grid")
        Me.CoarserItem = New System.Windows.Forms.ToolStripMenuItem("Coarser Grid")
        Me.FinerItem = New System.Windows.Forms.ToolStripMenuItem("Finer Grid")
        Me.SnapItem = New System.Windows.Forms.ToolStripMenuItem("Snap to Grid")
        Me.OrthogonalItem = New System.Windows.Forms.ToolStripMenuItem("Orthogonal Links")
        Me.ConnectItem = New System.Windows.Forms.ToolStripMenuItem("Connect Mode")
        Me.LabelCombo = New System.Windows.Forms.ToolStripComboBox()
        Me.Toolbox = New System.Windows.Forms.ToolStrip()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ZoomLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.PFDMainForm1 = New PFD.PFDMainForm()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.FileMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SaveImageItem, Me.CopyImageItem, Me.PrintPreviewItem, Me.ExitItem})
        Me.CopyImageItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyAllItem, Me.CopySelectionItem, Me.CopyVisibleItem, Me.CopyTiledItem})
        Me.PrintPreviewItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PrintAllItem, Me.PrintSelectionItem, Me.PrintVisibleItem, Me.PrintTiledItem})
        Me.EditMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddAnnotationItem, Me.LocateObjectItem, Me.ImportSourceItem, Me.RemoveSourceItem, Me.PreferencesItem, Me.DocumentationItem})
        Me.ViewMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ZoomInItem, Me.ZoomOutItem, Me.Zoom100Item, Me.ZoomAllItem, Me.DragZoomItem, Me.PanItem, Me.GridItem, Me.CoarserItem, Me.FinerItem, Me.SnapItem, Me.OrthogonalItem, Me.ConnectItem})
        Me.LabelCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.LabelCombo.Size = New System.Drawing.Size(200, 23)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileMenu, Me.EditMenu, Me.ViewMenu, Me.LabelCombo})
        '
        'Toolbox
        '
        Me.Toolbox.Dock = System.Windows.Forms.DockStyle.Left
        Me.Toolbox.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.VerticalStackWithOverflow
        '
        'StatusStrip1
        '
        Me.ZoomLabel.Text = "Ready"
        Me.StatusStrip1.Items.Add(Me.ZoomLabel)
        '
        'PFDMainForm1
        '
        Me.PFDMainForm1.Dock = System.Windows.Forms.DockStyle.Fill
        '
        'MainWindow
        '
        Me.ClientSize = New System.Drawing.Size(1000, 700)
        Me.Controls.Add(Me.PFDMainForm1)
        Me.Controls.Add(Me.Toolbox)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Text = "Flowsheet"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileMenu, SaveImageItem, CopyImageItem, CopyAllItem, CopySelectionItem, CopyVisibleItem, CopyTiledItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PrintPreviewItem, PrintAllItem, PrintSelectionItem, PrintVisibleItem, PrintTiledItem, ExitItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditMenu, AddAnnotationItem, LocateObjectItem, ImportSourceItem, RemoveSourceItem, PreferencesItem, DocumentationItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewMenu, ZoomInItem, ZoomOutItem, Zoom100Item, ZoomAllItem, DragZoomItem, PanItem, GridItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CoarserItem, FinerItem, SnapItem, OrthogonalItem, ConnectItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LabelCombo As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents Toolbox As System.Windows.Forms.ToolStrip
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ZoomLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents PFDMainForm1 As PFD.PFDMainForm

End Class
