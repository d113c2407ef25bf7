' Stand-in for the commercial print document and print preview components named by this
' namespace: the framework's PrintDocument and PrintPreviewDialog.
Imports System.ComponentModel
Imports System.Drawing.Printing

Namespace Infragistics.Win.Printing

    Public Class UltraPrintDocument
        Inherits PrintDocument

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        ''' <summary>
        ''' Mono's page bounds and preview pages ignore Landscape: there the paper is turned instead.
        ''' </summary>
        Protected Overrides Sub OnQueryPageSettings(e As QueryPageSettingsEventArgs)
            If e.PageSettings.Landscape AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then
                Dim paper = e.PageSettings.PaperSize
                e.PageSettings.PaperSize = New PaperSize(paper.PaperName, paper.Height, paper.Width)
                e.PageSettings.Landscape = False
            End If
            MyBase.OnQueryPageSettings(e)
        End Sub

        ''' <summary>
        ''' On a printer page libgdiplus places text too far right and down, and drops text laid out
        ''' in a small rectangle (the footer). So under Mono a printed page is drawn as the preview
        ''' draws it, on a picture three times as fine, and the picture is printed.
        ''' </summary>
        Protected Overrides Sub OnPrintPage(e As PrintPageEventArgs)
            If PrintController.IsPreview OrElse Type.GetType("Mono.Runtime") Is Nothing Then
                MyBase.OnPrintPage(e)
                Return
            End If
            Using page As New Bitmap(e.PageBounds.Width * 3, e.PageBounds.Height * 3), g = Graphics.FromImage(page)
                g.Clear(Color.White)
                g.ScaleTransform(3, 3)
                Dim drawn As New PrintPageEventArgs(g, e.MarginBounds, e.PageBounds, e.PageSettings)
                MyBase.OnPrintPage(drawn)
                e.HasMorePages = drawn.HasMorePages
                e.Graphics.DrawImage(page, e.PageBounds)
            End Using
        End Sub

    End Class

    Public Class UltraPrintPreviewDialog
        Inherits Component

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Property Name As String

        Public Property Document As PrintDocument

        Public Property PrintDialogButtonVisible As Boolean = True

        Public Function ShowDialog() As DialogResult
            Using dialog As New PrintPreviewDialog()
                ' Mono's preview draws into the controller it finds on the document, which the last
                ' preview left there.
                Document.PrintController = New StandardPrintController()
                dialog.Document = Document
                ' The print button is the bar's first item: a ToolStrip on Windows, a ToolBar under
                ' Mono, where the button prints nothing. There it prints through PrintWithDialog, and
                ' its cleared Tag keeps Mono's own handler away.
                For Each bar As Control In dialog.Controls
                    If TypeOf bar Is ToolStrip Then CType(bar, ToolStrip).Items(0).Visible = PrintDialogButtonVisible
                    If TypeOf bar Is ToolBar Then
                        Dim print = CType(bar, ToolBar).Buttons(0)
                        print.Visible = PrintDialogButtonVisible
                        print.Tag = Nothing
                        AddHandler CType(bar, ToolBar).ButtonClick, Sub(s, e) If e.Button Is print Then PrintWithDialog()
                    End If
                Next
                Return dialog.ShowDialog()
            End Using
        End Function

        ''' <summary>
        ''' Asks for the printer, and on OK prints the document there.
        ''' </summary>
        Private Sub PrintWithDialog()
            Using ask As New PrintDialog() With {.Document = Document}
                If ask.ShowDialog() <> DialogResult.OK Then Return
            End Using
            Document.PrintController = New StandardPrintController()
            Document.Print()
        End Sub

    End Class

End Namespace
