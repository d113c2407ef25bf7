' Stand-in for the commercial report component named by these namespaces: sections of images,
' published as a PDF with PDFsharp.
Imports System.Drawing.Imaging
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Namespace Infragistics.Documents.Reports.Graphics

    ''' <summary>
    ''' Added to a section, the image is also the placed image.
    ''' </summary>
    Public Class Image
        Implements Report.IImage

        Friend ReadOnly Source As System.Drawing.Image

        Public Sub New(image As System.Drawing.Image)
            Source = image
        End Sub

        Friend Property Width As Report.FixedWidth Implements Report.IImage.Width

        Friend ReadOnly Property Margins As New Report.Margins Implements Report.IImage.Margins

    End Class

End Namespace

Namespace Infragistics.Documents.Reports.Report.Section

    Public Interface ISection
        Property PageOrientation As PageOrientation
        Function AddImage(image As Graphics.Image) As IImage
    End Interface

End Namespace

Namespace Infragistics.Documents.Reports.Report

    Public Enum PageOrientation
        Portrait
        Landscape
    End Enum

    Public Enum FileFormat
        PDF
    End Enum

    ''' <summary>
    ''' A width in points.
    ''' </summary>
    Public Class FixedWidth

        Public ReadOnly Value As Single

        Public Sub New(value As Single)
            Me.Value = value
        End Sub

    End Class

    Public Class Margins
        Public Property Top As Single
    End Class

    Public Interface IImage
        Property Width As FixedWidth
        ReadOnly Property Margins As Margins
    End Interface

    Public Class Report

        Private ReadOnly m_Sections As New List(Of ReportSection)

        Public Function AddSection() As Section.ISection
            Dim newSection As New ReportSection()
            m_Sections.Add(newSection)
            Return newSection
        End Function

        ''' <summary>
        ''' A page per section in its orientation. Its images are centred one below the other, each
        ''' at its width below its top margin, with its aspect kept.
        ''' </summary>
        Public Sub Publish(fileName As String, format As FileFormat)
            Using document As New PdfDocument()
                For Each sect In m_Sections
                    Dim page = document.AddPage()
                    page.Orientation = If(sect.PageOrientation = PageOrientation.Landscape, PdfSharp.PageOrientation.Landscape, PdfSharp.PageOrientation.Portrait)
                    Using gfx = XGraphics.FromPdfPage(page)
                        Dim top As Double = 0
                        For Each item In sect.Images
                            Dim source = item.Source
                            Dim height = item.Width.Value * source.Height / source.Width
                            top += item.Margins.Top
                            gfx.DrawImage(XImage.FromStream(ToPng(source)), (page.Width.Point - item.Width.Value) / 2, top, item.Width.Value, height)
                            top += height
                        Next
                    End Using
                Next
                document.Save(fileName)
            End Using
        End Sub

        ''' <summary>
        ''' The image (a metafile in the program) drawn on white, as a PNG stream.
        ''' </summary>
        Private Shared Function ToPng(source As System.Drawing.Image) As Stream
            Dim stream As New MemoryStream()
            Using bitmap As New Bitmap(source.Width, source.Height), g = System.Drawing.Graphics.FromImage(bitmap)
                g.Clear(Color.White)
                g.DrawImage(source, 0, 0, source.Width, source.Height)
                bitmap.Save(stream, ImageFormat.Png)
            End Using
            stream.Position = 0
            Return stream
        End Function

    End Class

    Friend Class ReportSection
        Implements Section.ISection

        Friend ReadOnly Images As New List(Of Graphics.Image)

        Public Property PageOrientation As PageOrientation Implements Section.ISection.PageOrientation

        Public Function AddImage(image As Graphics.Image) As IImage Implements Section.ISection.AddImage
            Images.Add(image)
            Return image
        End Function

    End Class

End Namespace
