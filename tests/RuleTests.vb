Imports System.Collections.ObjectModel
Imports System.Drawing.Printing
Imports System.Reflection
Imports PFD

''' <summary>
''' The rules the jobs rest on, through the flowsheet's own code.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub RotateFlipType_FourTurnsAndTwoFlipsReturnTheStartAndVerticalIsHalfTurnThenHorizontal()
        ' GetValues yields sixteen RotateFlipType names for only eight distinct values, since for
        ' example Rotate180FlipXY equals RotateNoneFlipNone. Distinct keeps each of the eight
        ' states once.
        For Each start In [Enum].GetValues(GetType(RotateFlipType)).Cast(Of RotateFlipType)().Distinct()
            Dim turned = start
            For i = 1 To 4
                turned = RotateFlipTypeExtension.RotateClockwise(turned)
                ' No fewer than four clockwise turns may return to the start state.
                If i < 4 Then Assert.NotEqual(start, turned)
            Next
            Assert.Equal(start, turned)
            Assert.Equal(start, RotateFlipTypeExtension.FlipHorizontal(RotateFlipTypeExtension.FlipHorizontal(start)))
            Assert.Equal(start, RotateFlipTypeExtension.FlipVertical(RotateFlipTypeExtension.FlipVertical(start)))
            ' Two clockwise turns followed by a horizontal flip must equal a vertical flip, which
            ' ties the two flip functions together.
            Assert.Equal(RotateFlipTypeExtension.FlipHorizontal(RotateFlipTypeExtension.RotateClockwise(RotateFlipTypeExtension.RotateClockwise(start))), RotateFlipTypeExtension.FlipVertical(start))
        Next
    End Sub

    ''' <summary>
    ''' Every state puts the pin where turning the icon clockwise about its centre, then mirroring
    ''' it left to right, takes the unturned pin.
    ''' </summary>
    <Fact>
    Public Sub PinsSitWhereTheTurnedAndMirroredIconPutsThem()
        Dim separator As HorizontalSeparator = Nothing
        Using host As New PfdHost(Sub() separator = PfdHost.NewUnit(Of HorizontalSeparator)(100, 200))
            Dim node = host.NodeOf(separator)
            Dim pin = host.Pin(separator, ConnectionPosition.Left)
            ' The node is taken as 60 square at its stored position (100, 200), so its centre is
            ' (130, 230).
            Dim centre As New PointF(130, 230)
            For state = 0 To 7
                separator.ExtendedProperties("RotationFlipType") = CType(state, RotateFlipType)
                ' The shape is rebuilt after each state change so that the pins are placed for
                ' that state.
                host.Manager.UpdateNodeShape(node)
                ' The unturned Left pin lies 27 percent across and 22 percent down the box.
                ' Relative to the centre that is (16.2 - 30, 13.2 - 30) = (-13.8, -16.8).
                Dim p As New PointF(100 + 60 * 0.27F - centre.X, 200 + 60 * 0.22F - centre.Y)
                For turn = 1 To state Mod 4
                    ' With y growing downward, mapping (x, y) to (-y, x) is a quarter turn
                    ' clockwise. For state 1 the point becomes (16.8, -13.8), so the pin is
                    ' expected near (146.8, 216.2).
                    p = New PointF(-p.Y, p.X)
                Next
                ' States 4 to 7 are the FlipX members, so the turned point is then mirrored; state
                ' 4 gives (13.8, -16.8).
                If state >= 4 Then p.X = -p.X
                ' Location is the pin's top-left corner, so it must sit 2.5 up and left of the
                ' expected point, to within 0.01.
                Assert.InRange(pin.Location.X, centre.X + p.X - 2.51, centre.X + p.X - 2.49)
                Assert.InRange(pin.Location.Y, centre.Y + p.Y - 2.51, centre.Y + p.Y - 2.49)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub LabelsShowNaForUnknownValuesAndSourcesWithoutTheirConnection()
        Dim pipe As Pipe = Nothing, valve As ReliefValve = Nothing
        Using host As New PfdHost(Sub()
                                   pipe = PfdHost.NewUnit(Of Pipe)(100, 100)
                                   valve = PfdHost.NewUnit(Of ReliefValve)(300, 100)
                                   pipe.ResObj.MachNo(1).Value = 0.5
                               End Sub)
            ' Each label gets the unit's name, then one line per entry of this list, in order.
            host.Pfd.RefreshTextForUnitOperationByLabel(New ObservableCollection(Of String)({"None", "Temperature", "Mach Number", "Mol.Wt."}))
            ' The pipe's Mach line lists both ends. Index 0 was never set and shows n/a, while
            ' index 1 shows 0.5 to three decimals.
            Assert.Equal(pipe.Name & vbCrLf & "n/a" & vbCrLf & "n/a" & vbCrLf & "n/a / 0.500" & vbCrLf & "n/a", host.Manager.FindLabel(host.NodeOf(pipe)).Text)
            ' The unconnected valve shows n/a for the first three entries, yet its molecular
            ' weight reads zero to two decimals.
            Assert.Equal(valve.Name & vbCrLf & "n/a" & vbCrLf & "n/a" & vbCrLf & "n/a" & vbCrLf & 0.ToString("F2"), host.Manager.FindLabel(host.NodeOf(valve)).Text)
        End Using
    End Sub

    <Fact>
    Public Sub LabelColourFollowsViolationAndWarning()
        Dim pipe As Pipe = Nothing
        Using host As New PfdHost(Sub() pipe = PfdHost.NewUnit(Of Pipe)(100, 100))
            Dim label = host.Manager.FindLabel(host.NodeOf(pipe))
            Dim colours As New List(Of Color)
            ' Mach 0.2, 0.8 and 1.2 are read back after each refresh, expecting the preferences'
            ' font colour, then orange, then red.
            For Each mach In {0.2, 0.8, 1.2}
                pipe.ResObj.MachNo(1).Value = mach
                host.Pfd.RefreshTextForUnitOperationByLabel(New ObservableCollection(Of String)({"Mach Number"}))
                colours.Add(label.TextColor)
            Next
            Assert.Equal({FlarenetApplication.Instance.GetPreferences().PfdFontColor, Color.Orange, Color.Red}, colours)
        End Using
    End Sub

    <Fact>
    Public Sub PasteKeepsOffsetsFromTheFirstUnitAndShiftsTheSetOffNegativePositions()
        Dim first As Pipe = Nothing, second As FlareTip = Nothing
        Using host As New PfdHost(Sub()
                                   first = PfdHost.NewUnit(Of Pipe)(100, 100)
                                   second = PfdHost.NewUnit(Of FlareTip)(20, 50)
                               End Sub)
            ' SelectedItem makes the pipe the first selected unit, and the tip joins the selection
            ' after it.
            host.Flow.SelectedItem = host.NodeOf(first)
            host.NodeOf(second).Selected = True
            host.Pfd.CopyObjects()
            ' The tip sits (-80, -50) from the pipe. Pasting the pipe at (10, 10) would put the
            ' tip at (-70, -40), so the whole set shifts by (70, 40): the pipe lands at (80, 50)
            ' and the tip at (0, 0).
            host.Pfd.PasteObjects(New Point(10, 10))
            Dim pasted = FlarenetApplication.Instance.GetUnitOps().Skip(2).ToList()
            Assert.Equal(New PointF(80, 50), pasted(0).ExtendedProperties("Position"))
            Assert.Equal(New PointF(0, 0), pasted(1).ExtendedProperties("Position"))
        End Using
    End Sub

    ''' <summary>
    ''' Prints the tiles of an image through PrintPage, as the preview does, and counts the image's
    ''' pixels on each page.
    ''' </summary>
    Private Shared Function TilesPrinted(host As PfdHost, image As Bitmap) As List(Of Integer)
        Dim field = Sub(name As String, value As Object) GetType(PFDMainForm).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(host.Pfd, value)
        Using g = Graphics.FromImage(image)
            ' The whole image is lime, so counting lime pixels on a page measures how much of the
            ' image landed there.
            g.Clear(Color.Lime)
        End Using
        field("m_ImageToPrint", image)
        field("m_PrintAllTiled", True)
        ' The image, the tiling flag and the row and column counters are set directly, as the
        ' preview would set them before printing.
        field("m_Row", 1)
        field("m_Column", 0)
        Dim pages As New List(Of Integer)
        Dim e As PrintPageEventArgs
        Do
            Using page As New Bitmap(1100, 850), g = Graphics.FromImage(page)
                ' A 1100 by 850 page with margins of 100 leaves 900 by 650 for the slice, in
                ' hundredths of an inch, as for letter landscape.
                e = New PrintPageEventArgs(g, New Rectangle(100, 100, 900, 650), New Rectangle(0, 0, 1100, 850), New PageSettings())
                host.Handler("UltraPrintDocument1_PrintPage", host.Pfd.UltraPrintDocument1, e)
                Dim data = page.LockBits(New Rectangle(Point.Empty, page.Size), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
                Dim pixels(page.Width * page.Height - 1) As Integer
                Runtime.InteropServices.Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
                page.UnlockBits(data)
                pages.Add(pixels.Count(Function(p) p = Color.Lime.ToArgb()))
            End Using
        Loop While e.HasMorePages AndAlso pages.Count < 100
        Return pages
    End Function

    ''' <summary>
    ''' On a letter landscape page the slices are 900 by 515: 2 by 2 pages, or 1 by 4.
    ''' </summary>
    <Fact>
    Public Sub TiledPrintingCutsTheImageIntoRowsAndColumnsOfSlicesEachOnAPage()
        Using host As New PfdHost()
            For Each image In {New Bitmap(1500, 900), New Bitmap(785, 1600)}
                Dim pages = TilesPrinted(host, image)
                ' With slices of 900 by 515, a 1500 by 900 image needs 2 columns by 2 rows and a
                ' 785 by 1600 image needs 1 column by 4 rows, so each prints on 4 pages.
                Assert.Equal(4, pages.Count)
                Assert.DoesNotContain(0, pages)
                ' No page is empty and the lime counts add up to the image's area, so each pixel
                ' is printed once.
                Assert.Equal(image.Width * image.Height, pages.Sum())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ZoomStaysWithinItsBounds()
        Using host As New PfdHost()
            host.Pfd.ZoomTo(10)
            ' A zoom of 10 is held at the upper bound of 4, and Zooming(False) at that bound
            ' leaves it there.
            Assert.Equal(4, host.Flow.Zoom.X)
            host.Pfd.Zooming(False)
            Assert.Equal(4, host.Flow.Zoom.X)
            host.Pfd.ZoomTo(0.001)
            ' Below the lower bound the zoom is held at 0.01.
            Assert.Equal(0.01F, host.Flow.Zoom.X)
        End Using
    End Sub

    <Fact>
    Public Sub ArrowKeyMoveBelowZeroIsRefusedForTheWholeSelection()
        Dim edge As Pipe = Nothing, inner As Pipe = Nothing
        Using host As New PfdHost(Sub()
                                   edge = PfdHost.NewUnit(Of Pipe)(0, 100)
                                   inner = PfdHost.NewUnit(Of Pipe)(200, 100)
                               End Sub)
            host.Flow.SelectedItem = host.NodeOf(edge)
            host.NodeOf(inner).Selected = True
            ' Left would move the pipe at x 0 to -1, so no selected node moves, including the one
            ' at x 200.
            host.Handler("AddFlow1_PreviewKeyDown", host.Flow, New PreviewKeyDownEventArgs(Keys.Left))
            Assert.Equal(New PointF(0, 100), host.NodeOf(edge).Location)
            Assert.Equal(New PointF(200, 100), host.NodeOf(inner).Location)
            host.Handler("AddFlow1_PreviewKeyDown", host.Flow, New PreviewKeyDownEventArgs(Keys.Up))
            ' Up moves the selection by one, and the unit's stored Position follows its node.
            Assert.Equal(New PointF(200, 99), inner.ExtendedProperties("Position"))
        End Using
    End Sub

    <Fact>
    Public Sub DynamicModeRefusesDropDeleteAndCopyWithAMessage()
        Dim pipe As Pipe = Nothing
        Using host As New PfdHost(Sub()
                                   pipe = PfdHost.NewUnit(Of Pipe)(100, 100)
                                   FlarenetApplication.Instance.CurrentCase.DynamicMode = True
                               End Sub)
            ' Dropping a Tee, deleting the selected pipe and copying each open exactly one modal
            ' message, answered OK.
            Dim data As New DataObject(New DragItem(GetType(Tee), Nothing))
            Assert.Equal(1, PfdHost.Answer(DialogResult.OK, Sub() host.Handler("AddFlow1_DragDrop", host.Flow, New DragEventArgs(data, 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move))))
            host.Flow.SelectedItem = host.NodeOf(pipe)
            Assert.Equal(1, PfdHost.Answer(DialogResult.OK, Sub() host.Handler("AddFlow1_KeyUp", host.Flow, New KeyEventArgs(Keys.Delete))))
            Assert.Equal(1, PfdHost.Answer(DialogResult.OK, Sub() Assert.False(host.Pfd.CopyObjects())))
            ' None of the three refused actions changed the case: no tee was added and the pipe is
            ' still there.
            Assert.Equal({pipe}, FlarenetApplication.Instance.GetUnitOps())
        End Using
    End Sub

    <Fact>
    Public Sub ALinkBetweenUnitsAlreadyConnectedIsRefused()
        Using host = PfdHost.ValveOnPipe()
            Dim pipe = PfdHost.First(Of Pipe)(), valve = PfdHost.First(Of ReliefValve)()
            host.Pfd.ArrangeConnect(False)
            ' The valve already feeds the pipe's Left end, so dragging from the pipe to the valve
            ' must add neither a unit nor a second link. The pipe's Right pin stays empty and its
            ' Left pin keeps its one link.
            host.Drag(host.CentreOf(host.NodeOf(pipe)), host.CentreOf(host.NodeOf(valve)))
            Assert.Equal(2, FlarenetApplication.Instance.GetUnitOps().Count)
            Assert.Empty(host.Pin(pipe, ConnectionPosition.Right).Links)
            Assert.Single(host.Pin(pipe, ConnectionPosition.Left).Links)
        End Using
    End Sub

End Class
