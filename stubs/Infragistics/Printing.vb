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
                ' The print button is the bar's first item: a ToolStrip on Windows, a ToolBar under Mono.
                For Each bar As Control In dialog.Controls
                    If TypeOf bar Is ToolStrip Then CType(bar, ToolStrip).Items(0).Visible = PrintDialogButtonVisible
                    If TypeOf bar Is ToolBar Then CType(bar, ToolBar).Buttons(0).Visible = PrintDialogButtonVisible
                Next
                Return dialog.ShowDialog()
            End Using
        End Function

    End Class

End Namespace
