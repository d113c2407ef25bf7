<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PFDMainForm
    Inherits System.Windows.Forms.UserControl

    <System.Diagnostics.DebuggerNonUserCode()> Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.StatusBar1 = New System.Windows.Forms.StatusBar()
        Me.AddFlow1 = New Lassalle.Flow.AddFlow()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RotateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Rotate90ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Rotate180ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Rotate270ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FlipXToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FlipYToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LocateObjectMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InboxControlStyler1 = New Infragistics.Win.AppStyling.Runtime.InboxControlStyler(Me.components)
        Me.UltraPrintPreviewDialog1 = New Infragistics.Win.Printing.UltraPrintPreviewDialog(Me.components)
        Me.UltraPrintDocument1 = New Infragistics.Win.Printing.UltraPrintDocument(Me.components)
        Me.SelectAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.InboxControlStyler1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'StatusBar1
        '
        Me.StatusBar1.Location = New System.Drawing.Point(0, 477)
        Me.StatusBar1.Name = "StatusBar1"
        Me.StatusBar1.Size = New System.Drawing.Size(761, 27)
        Me.InboxControlStyler1.SetStyleSettings(Me.StatusBar1, New Infragistics.Win.AppStyling.Runtime.InboxControlStyleSettings("", Infragistics.Win.DefaultableBoolean.[Default]))
        Me.StatusBar1.TabIndex = 2
        Me.StatusBar1.Text = "Ready"
        Me.StatusBar1.Visible = False
        '
        'AddFlow1
        '
        Me.AddFlow1.AllowDrop = True
        Me.AddFlow1.AutoScroll = True
        Me.AddFlow1.AutoScrollMinSize = New System.Drawing.Size(160, 140)
        Me.AddFlow1.AutoSize = True
        Me.AddFlow1.BackColor = System.Drawing.Color.White
        Me.AddFlow1.CanChangeDst = False
        Me.AddFlow1.CanChangeOrg = False
        Me.AddFlow1.CanDrawNode = False
        Me.AddFlow1.CanMultiLink = False
        Me.AddFlow1.CanReflexLink = False
        Me.AddFlow1.CanSizeNode = False
        Me.AddFlow1.CanStretchLink = False
        Me.AddFlow1.CanUndoRedo = False
        Me.AddFlow1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.AddFlow1.DefNodeProp.XSizeable = False
        Me.AddFlow1.DefNodeProp.YSizeable = False
        Me.AddFlow1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AddFlow1.LinkCreationMode = Lassalle.Flow.LinkCreationMode.ManualSingleClick
        Me.AddFlow1.LinkHandleSize = Lassalle.Flow.HandleSize.Huge
        Me.AddFlow1.Location = New System.Drawing.Point(0, 0)
        Me.AddFlow1.Name = "AddFlow1"
        Me.AddFlow1.ScrollbarsDisplayMode = Lassalle.Flow.ScrollbarsDisplayMode.None
        Me.AddFlow1.Size = New System.Drawing.Size(761, 477)
        Me.AddFlow1.TabIndex = 3
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SelectAllToolStripMenuItem, Me.CutToolStripMenuItem, Me.CopyToolStripMenuItem, Me.PasteToolStripMenuItem, Me.DeleteToolStripMenuItem, Me.RotateToolStripMenuItem, Me.LocateObjectMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(153, 180)
        Me.InboxControlStyler1.SetStyleSettings(Me.ContextMenuStrip1, New Infragistics.Win.AppStyling.Runtime.InboxControlStyleSettings("", Infragistics.Win.DefaultableBoolean.[Default]))
        '
        'CutToolStripMenuItem
        '
        Me.CutToolStripMenuItem.Name = "CutToolStripMenuItem"
        Me.CutToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.CutToolStripMenuItem.Text = "Cut"
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.CopyToolStripMenuItem.Text = "Copy"
        '
        'PasteToolStripMenuItem
        '
        Me.PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        Me.PasteToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.PasteToolStripMenuItem.Text = "Paste"
        '
        'DeleteToolStripMenuItem
        '
        Me.DeleteToolStripMenuItem.Name = "DeleteToolStripMenuItem"
        Me.DeleteToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.DeleteToolStripMenuItem.Text = "Delete"
        '
        'RotateToolStripMenuItem
        '
        Me.RotateToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Rotate90ToolStripMenuItem, Me.Rotate180ToolStripMenuItem, Me.Rotate270ToolStripMenuItem, Me.FlipXToolStripMenuItem, Me.FlipYToolStripMenuItem})
        Me.RotateToolStripMenuItem.Name = "RotateToolStripMenuItem"
        Me.RotateToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.RotateToolStripMenuItem.Text = "Rotate"
        '
        'Rotate90ToolStripMenuItem
        '
        Me.Rotate90ToolStripMenuItem.Name = "Rotate90ToolStripMenuItem"
        Me.Rotate90ToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.Rotate90ToolStripMenuItem.Text = "Rotate 90"
        '
        'Rotate180ToolStripMenuItem
        '
        Me.Rotate180ToolStripMenuItem.Name = "Rotate180ToolStripMenuItem"
        Me.Rotate180ToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.Rotate180ToolStripMenuItem.Text = "Rotate 180"
        '
        'Rotate270ToolStripMenuItem
        '
        Me.Rotate270ToolStripMenuItem.Name = "Rotate270ToolStripMenuItem"
        Me.Rotate270ToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.Rotate270ToolStripMenuItem.Text = "Rotate 270"
        '
        'FlipXToolStripMenuItem
        '
        Me.FlipXToolStripMenuItem.Name = "FlipXToolStripMenuItem"
        Me.FlipXToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.FlipXToolStripMenuItem.Text = "Flip Horizontal"
        '
        'FlipYToolStripMenuItem
        '
        Me.FlipYToolStripMenuItem.Name = "FlipYToolStripMenuItem"
        Me.FlipYToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.FlipYToolStripMenuItem.Text = "Flip Vertical"
        '
        'LocateObjectMenuItem
        '
        Me.LocateObjectMenuItem.Name = "LocateObjectMenuItem"
        Me.LocateObjectMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.LocateObjectMenuItem.Text = "Locate Object"
        '
        'UltraPrintPreviewDialog1
        '
        Me.UltraPrintPreviewDialog1.Name = "UltraPrintPreviewDialog1"
        '
        'SelectAllToolStripMenuItem
        '
        Me.SelectAllToolStripMenuItem.Name = "SelectAllToolStripMenuItem"
        Me.SelectAllToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.SelectAllToolStripMenuItem.Text = "Select All"
        '
        'PFDMainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.AddFlow1)
        Me.Controls.Add(Me.StatusBar1)
        Me.Name = "PFDMainForm"
        Me.Size = New System.Drawing.Size(761, 504)
        Me.InboxControlStyler1.SetStyleSettings(Me, New Infragistics.Win.AppStyling.Runtime.InboxControlStyleSettings("", Infragistics.Win.DefaultableBoolean.[Default]))
        Me.ContextMenuStrip1.ResumeLayout(False)
        CType(Me.InboxControlStyler1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents StatusBar1 As System.Windows.Forms.StatusBar
    Friend WithEvents AddFlow1 As Lassalle.Flow.AddFlow
    Friend WithEvents InboxControlStyler1 As Infragistics.Win.AppStyling.Runtime.InboxControlStyler
    Friend WithEvents UltraPrintPreviewDialog1 As Infragistics.Win.Printing.UltraPrintPreviewDialog
    Friend WithEvents UltraPrintDocument1 As Infragistics.Win.Printing.UltraPrintDocument
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RotateToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Rotate90ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Rotate180ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Rotate270ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FlipXToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FlipYToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LocateObjectMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelectAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
