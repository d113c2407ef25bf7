Imports System.Drawing.Printing
Imports PFD

''' <summary>
''' One test a job of the flowsheet (../shared/JOBS.md), through PFDMainForm hosted as the start
''' hosts it.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Snapshots the unit list before the drop so the new unit can be found as the set difference
    ''' afterwards. Returns Nothing when the drop leaves no unit behind, as J02 expects when the
    ''' editor refuses it. SingleOrDefault throws if one drop adds more than one unit.
    ''' </summary>
    Private Shared Function Dropped(host As PfdHost, unitType As Type) As UnitOperationBase
        Dim before = FlarenetApplication.Instance.GetUnitOps().ToList()
        Dim data As New DataObject(New DragItem(unitType, New Bitmap(1, 1)))
        ' The event's X and Y are zero. J02 sets Cursor.Position before dropping and expects the
        ' node at that spot, so the tests do not rely on these coordinates for the drop point.
        host.Handler("AddFlow1_DragDrop", host.Flow, New DragEventArgs(data, 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move))
        Return FlarenetApplication.Instance.GetUnitOps().Except(before).SingleOrDefault()
    End Function

    <Fact>
    Public Sub J01_OpenDrawsPipesUnitsLinksLabelsPinsAndAnnotations()
        ' Adding the annotation inside the setup lambda means it is already in the case when the
        ' view first draws, so opening must draw it along with the units.
        Dim note As New Annotation With {.Text = "Note", .Location = New PointF(50, 50)}
        Using host = PfdHost.ValveOnPipe(Sub() FlarenetApplication.Instance.CurrentCase.AnnoManager.AddAnnotation(note))
            Dim pipe = PfdHost.First(Of Pipe)(), valve = PfdHost.First(Of ReliefValve)()
            Assert.Equal(New PointF(300, 100), host.NodeOf(pipe).Location)
            Assert.Equal(pipe.Name, host.Manager.FindLabel(host.NodeOf(pipe)).Text)
            ' Pin colours distinguish the ends: the pipe's left pin is red, while its right pin
            ' and the valve's left pin are blue.
            Assert.Equal(Color.Red, host.Pin(pipe, ConnectionPosition.Left).FillColor)
            Assert.Equal(Color.Blue, host.Pin(pipe, ConnectionPosition.Right).FillColor)
            Assert.Equal(Color.Blue, host.Pin(valve, ConnectionPosition.Left).FillColor)
            ' The valve's left pin carries exactly one link, and that link's destination must be
            ' the pipe's left pin itself, not just a pin at the same place.
            Dim link = host.Pin(valve, ConnectionPosition.Left).Links.Single()
            Assert.Same(host.Pin(pipe, ConnectionPosition.Left), link.Dst)
            Assert.Equal("Note", host.NodeOf(note).Text)
            ' The resource key is used as it stands; the menu item's text must come from that
            ' resource.
            Assert.Equal(FnetResources.Resources.Context_LoacteObject, host.Pfd.LocateObjectMenuItem.Text)
        End Using
    End Sub

    ''' <summary>
    ''' The setup adds a second scenario named "Other", so a dropped source has data in two
    ''' scenarios.
    ''' </summary>
    <Fact>
    Public Sub J02_DropAddsUnitAtDropPointAndIgnoresNewSourceElsewhere()
        Using host As New PfdHost(Sub() FlarenetApplication.Instance.GetScenarios().Add(New Scenario("Other")))
            ' At zoom 2, a distance on screen is twice the distance in diagram coordinates, which
            ' is why the expected location below is halved.
            host.Pfd.ZoomTo(2)
            Cursor.Position = host.Pfd.PointToScreen(New Point(300, 200))
            ' The drag cursor is made once for each dragged icon, not at each feedback.
            Dim dragCursors As New List(Of Cursor)
            ' Two distinct bitmaps stand for two separate drags. Each gets one DragOver followed
            ' by two GiveFeedback events, giving four cursor samples in all.
            For Each icon In {New Bitmap(8, 8), New Bitmap(8, 8)}
                host.Handler("AddFlow1_DragOver", host.Flow, New DragEventArgs(New DataObject(New DragItem(GetType(Tee), icon)), 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move))
                For i = 1 To 2
                    PfdHost.Raise(host.Flow, "GiveFeedback", New GiveFeedbackEventArgs(DragDropEffects.Move, False))
                    dragCursors.Add(Cursor.Current)
                Next
            Next
            ' Four samples but only two distinct cursors: one per icon, reused across that icon's
            ' feedback events.
            Assert.Equal(2, dragCursors.Distinct().Count())
            ' Samples 0 and 1 both come from the first icon's two feedbacks, so they must be the
            ' very same Cursor object.
            Assert.Same(dragCursors(0), dragCursors(1))
            Dim tee = Dropped(host, GetType(Tee))
            Assert.IsType(Of Tee)(tee)
            ' Worked through with cursor (300,200) at zoom 2: (300-31)/2 = 134.5 and (200-31)/2 =
            ' 84.5. CInt rounds halves to even, giving the expected point (134,84).
            Assert.Equal(New PointF(CInt((300 - 31) / 2), CInt((200 - 31) / 2)), host.NodeOf(tee).Location)
            ' A source dropped while two scenarios exist is checked in both of them.
            Dim source = Dropped(host, GetType(SourceBase))
            Dim scenarios = FlarenetApplication.Instance.GetScenarios()
            ' The scenario present from the start keeps the new source active, and the "Other"
            ' scenario added in setup marks it Ignored.
            Assert.False(scenarios(0).GetSourceData(source.UID).Ignored)
            Assert.True(scenarios(1).GetSourceData(source.UID).Ignored)
        End Using
    End Sub

    <Fact>
    Public Sub J02_DropWithEditOnAddKeepsOrRemovesUnitAsTheEditorAnswers()
        ' EditOnAdd is switched on during setup, so every drop raises UnitOperationDraggedIn
        ' before the unit is kept.
        Using host As New PfdHost(Sub() FlarenetApplication.Instance.GetPreferences().EditOnAdd = True)
            Dim keep As Boolean = False
            ' The handler writes its ByRef result from the captured keep flag, letting one handler
            ' both refuse and accept drops as the flag changes.
            AddHandler host.Pfd.UnitOperationDraggedIn, Sub(nodes As List(Of UnitOperationBase), ByRef result As Boolean) result = keep
            ' With keep False, the refused drop leaves neither a unit nor a node behind.
            Assert.Null(Dropped(host, GetType(FlareTip)))
            Assert.Empty(host.Flow.Nodes.Cast(Of Node)())
            keep = True
            Dim tip = Dropped(host, GetType(FlareTip))
            Assert.NotNull(host.NodeOf(tip))
            ' An accepted drop marks the scenario manager dirty.
            Assert.True(FlarenetApplication.Instance.CurrentCase.ScenManager.IsDirty)
        End Using
    End Sub

    ''' <summary>
    ''' Drags in connect mode from the first unit's node to the second's, as the user does.
    ''' </summary>
    Private Shared Sub Connect(host As PfdHost, fromUnit As UnitOperationBase, toUnit As UnitOperationBase)
        ' Connect mode is set again before every drag, so each call stands alone whatever mode the
        ' previous step left behind.
        host.Pfd.ArrangeConnect(False)
        ' The drag runs from centre to centre of the two units' nodes, so the pins the connection
        ' uses are whatever the view picks, not ones named by the test.
        host.Drag(host.CentreOf(host.NodeOf(fromUnit)), host.CentreOf(host.NodeOf(toUnit)))
    End Sub

    <Fact>
    Public Sub J03_ConnectJoinsPipeAndUnitAndInsertsPipeOrConnectorBetweenLikes()
        ' The units are declared outside the setup lambda so the lambda can assign them and the
        ' test body can use them afterwards.
        Dim pipe1 As Pipe = Nothing, pipe2 As Pipe = Nothing, valve As ControlValve = Nothing, bleed As FlowBleed = Nothing, tip As FlareTip = Nothing
        Using host As New PfdHost(Sub()
                                   pipe1 = PfdHost.NewUnit(Of Pipe)(100, 100)
                                   pipe2 = PfdHost.NewUnit(Of Pipe)(300, 100)
                                   valve = PfdHost.NewUnit(Of ControlValve)(100, 300)
                                   bleed = PfdHost.NewUnit(Of FlowBleed)(100, 500)
                                   tip = PfdHost.NewUnit(Of FlareTip)(300, 500)
                               End Sub)
            ' A valve connected to a pipe joins the two directly, with no unit inserted between
            ' them.
            Connect(host, valve, pipe1)
            Assert.True(valve.IsConnectedWith(pipe1))
            ' Moving from one pin straight onto another leaves only the second highlighted.
            Dim pins = {host.Pin(pipe1, ConnectionPosition.Left), host.Pin(pipe1, ConnectionPosition.Right)}
            ' The mouse moves from the centre of pipe1's left pin straight onto its right pin,
            ' with no move over empty canvas in between.
            For Each pin In pins
                PfdHost.Raise(host.Flow, "MouseMove", PfdHost.Mouse(host.CentreOf(pin)))
            Next
            Assert.Equal({False, True}, pins.Select(Function(pin) pin.Selected))
            ' The connection made earlier is recorded on both sides, so pipe1 also reports the
            ' valve.
            Assert.True(pipe1.IsConnectedWith(valve))

            ' Connecting two pipes inserts a Connector, and it must be the only one in the case.
            Connect(host, pipe1, pipe2)
            Dim connector = FlarenetApplication.Instance.GetUnitOps().OfType(Of Connector)().Single()
            Assert.True(connector.IsConnectedWith(pipe1) AndAlso connector.IsConnectedWith(pipe2))
            ' The connector lands halfway between the pipes: (100+300)/2 = 200 on X, with Y 100
            ' shared by both.
            Assert.Equal(New PointF(200, 100), host.NodeOf(connector).Location)

            ' Two non-pipe units, a bleed and a tip, get a new pipe inserted between them.
            Connect(host, bleed, tip)
            ' The inserted pipe is the one that is neither pipe1 nor pipe2.
            Dim newPipe = FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe)().Single(Function(p) p IsNot pipe1 AndAlso p IsNot pipe2)
            Assert.True(newPipe.IsConnectedWith(tip) AndAlso tip.IsConnectedWith(newPipe) AndAlso bleed.IsConnectedWith(newPipe))
            ' Exactly two child nodes of the new pipe carry links, one towards the bleed and one
            ' towards the tip.
            Assert.Equal(2, host.NodeOf(newPipe).Children.Where(Function(n) n.Links.Count > 0).Count())
        End Using
    End Sub

    <Fact>
    Public Sub J04_MovedUnitLabelAndAnnotationKeepTheirPositionsAndArrowKeysNudge()
        ' The note is placed well away from the pipe at (100,100), so dragging one cannot pick up
        ' the other.
        Dim pipe As Pipe = Nothing, note As New Annotation With {.Text = "Note", .Location = New PointF(400, 400)}
        Using host As New PfdHost(Sub()
                                   pipe = PfdHost.NewUnit(Of Pipe)(100, 100)
                                   FlarenetApplication.Instance.CurrentCase.AnnoManager.AddAnnotation(note)
                               End Sub)
            Dim start = host.CentreOf(host.NodeOf(pipe))
            host.Drag(start, start + New Size(50, 20))
            ' Dragging by (50,20) from (100,100) stores (150,120) as the unit's "Position"
            ' extended property.
            Assert.Equal(New PointF(150, 120), pipe.ExtendedProperties("Position"))
            ' The label moves with its unit, and its new location is written back to
            ' "LabelPosition".
            Assert.Equal(host.Manager.FindLabel(host.NodeOf(pipe)).Location, pipe.ExtendedProperties("LabelPosition"))
            Dim label = host.Manager.FindLabel(host.NodeOf(pipe))
            ' The click selects the label first, so the next drag begins on a selected label.
            host.Click(label)
            host.Drag(host.CentreOf(label), host.CentreOf(label) + New Size(0, 30))
            ' Moving the label by itself also updates "LabelPosition".
            Assert.Equal(label.Location, pipe.ExtendedProperties("LabelPosition"))
            Dim noteStart = host.CentreOf(host.NodeOf(note))
            host.Drag(noteStart, noteStart + New Size(-10, -10))
            ' The annotation's model Location follows its node: (400,400) moved by (-10,-10) gives
            ' (390,390).
            Assert.Equal(New PointF(390, 390), note.Location)

            host.Flow.SelectedItem = host.NodeOf(pipe)
            ' The Right arrow on a selected unit nudges it one unit along X, so 150 becomes 151
            ' while Y stays at 120.
            host.Handler("AddFlow1_PreviewKeyDown", host.Flow, New PreviewKeyDownEventArgs(Keys.Right))
            Assert.Equal(New PointF(151, 120), pipe.ExtendedProperties("Position"))
        End Using
    End Sub

    <Fact>
    Public Sub J05_SingleClickReportsAnnotationAndNodeLocationAndSelectAllSelectsNodes()
        Dim pipe As Pipe = Nothing, note As New Annotation With {.Text = "Note", .Location = New PointF(400, 400)}
        Using host As New PfdHost(Sub()
                                   pipe = PfdHost.NewUnit(Of Pipe)(100, 50)
                                   FlarenetApplication.Instance.CurrentCase.AnnoManager.AddAnnotation(note)
                               End Sub)
            Dim clicked As New List(Of Annotation)
            ' Only the annotation argument is recorded; a click on anything other than an
            ' annotation reports Nothing.
            AddHandler host.Pfd.PFDSingleClick, Sub(ann, isOnAnn) clicked.Add(ann)
            host.Click(host.NodeOf(note))
            host.Click(host.NodeOf(pipe))
            ' The note click reports the note, and the pipe click reports Nothing.
            Assert.Equal({note, Nothing}, clicked)
            ' After the pipe click, the shared CurrentNodeLocation holds (100,120), not the
            ' (100,50) the pipe was created at.
            Assert.Equal(New PointF(100, 120), Common.CurrentNodeLocation)
            host.Pfd.SelectAllToolStripMenuItem.PerformClick()
            ' Select All selects every node in the flow, so the two counts match.
            Assert.Equal(host.Flow.Nodes.Count, host.Flow.SelectedItems.Count)
        End Using
    End Sub

    <Fact>
    Public Sub J06_PasteMakesNewConnectedUnitsWithSourceDataAndUniqueNamesAndCutRemoves()
        ' The setup gives the valve a mass flow of 12, so copies can be checked for carried-over
        ' source data.
        Using host = PfdHost.ValveOnPipe(Sub() PfdHost.First(Of ReliefValve)().SrcData.MassFlow.Value = 12)
            Dim pipe = PfdHost.First(Of Pipe)(), valve = PfdHost.First(Of ReliefValve)()
            ' Setting SelectedItem replaces the selection with the pipe. Setting the valve's
            ' Selected afterwards adds to it, so both are copied together.
            host.Flow.SelectedItem = host.NodeOf(pipe)
            host.NodeOf(valve).Selected = True
            Assert.True(host.Pfd.CopyObjects())
            ' Pasting twice at different points makes two independent copies of the pipe-and-valve
            ' pair.
            Assert.True(host.Pfd.PasteObjects(New Point(10, 10)))
            Assert.True(host.Pfd.PasteObjects(New Point(10, 300)))
            Dim valves = FlarenetApplication.Instance.GetUnitOps().OfType(Of ReliefValve)().ToList()
            ' Three valves with three distinct names: each paste renames its copy.
            Assert.Equal(3, valves.Select(Function(v) v.Name).Distinct().Count())
            ' Skip(1) assumes the original valve comes first in the unit list and the copies after
            ' it.
            For Each copy In valves.Skip(1)
                ' Each copy is joined to exactly one connection, whose owner must be a newly made
                ' pipe rather than the original one.
                Dim copiedPipe = copy.GetAllConnectedConnections().Single().ParentUnitOperation
                Assert.IsType(Of Pipe)(copiedPipe)
                Assert.NotSame(pipe, copiedPipe)
                Assert.Equal(12, copy.SrcData.MassFlow.Value)
                ' The copied value matches, but the source data object is a separate instance, so
                ' editing a copy cannot change the original.
                Assert.NotSame(valve.SrcData, copy.SrcData)
                Assert.Single(host.Pin(copy, ConnectionPosition.Left).Links)
            Next

            host.Flow.SelectedItem = host.NodeOf(valve)
            ' Cut removes the original valve from both the case and the view.
            host.Pfd.CutToolStripMenuItem.PerformClick()
            Assert.DoesNotContain(valve, FlarenetApplication.Instance.GetUnitOps())
            Assert.Null(host.NodeOf(valve))
            ' Pasting after the cut makes a valve with the cut valve's mass flow. Last() is taken
            ' as the newest unit.
            Assert.True(host.Pfd.PasteObjects(New Point(10, 500)))
            Assert.Equal(12, FlarenetApplication.Instance.GetUnitOps().OfType(Of ReliefValve)().Last().SrcData.MassFlow.Value)
        End Using
    End Sub

    <Fact>
    Public Sub J07_DeleteRemovesUnitsLinksAndAnnotationsAfterConfirmation()
        Dim note As New Annotation With {.Text = "Note", .Location = New PointF(400, 400)}
        Using host = PfdHost.ValveOnPipe(Sub() FlarenetApplication.Instance.CurrentCase.AnnoManager.AddAnnotation(note))
            Dim pipe = PfdHost.First(Of Pipe)(), valve = PfdHost.First(Of ReliefValve)()
            Dim link = host.Pin(valve, ConnectionPosition.Left).Links.Single()
            ' Selecting the link alone means only the connection is deleted, not the units at
            ' either end.
            host.Flow.SelectedItem = link
            host.Pfd.DeleteToolStripMenuItem.PerformClick()
            ' Deleting a link clears the connection on both units and removes the link from the
            ' pipe's pin.
            Assert.False(valve.IsConnectedWith(pipe) OrElse pipe.IsConnectedWith(valve))
            Assert.Empty(host.Pin(pipe, ConnectionPosition.Left).Links)

            host.Flow.SelectedItem = host.NodeOf(pipe)
            ' The pipe and the note are selected together, so one confirmation covers both.
            host.NodeOf(note).Selected = True
            ' One confirmation is expected. Answering No leaves the pipe in place, as the next
            ' line checks.
            Assert.Equal(1, PfdHost.Answer(DialogResult.No, Sub() host.Handler("AddFlow1_KeyUp", host.Flow, New KeyEventArgs(Keys.Delete))))
            Assert.Contains(pipe, FlarenetApplication.Instance.GetUnitOps())
            ' The same key answered Yes removes the pipe from the case, the annotation from the
            ' annotation manager, and both of their nodes.
            Assert.Equal(1, PfdHost.Answer(DialogResult.Yes, Sub() host.Handler("AddFlow1_KeyUp", host.Flow, New KeyEventArgs(Keys.Delete))))
            Assert.DoesNotContain(pipe, FlarenetApplication.Instance.GetUnitOps())
            Assert.Empty(FlarenetApplication.Instance.CurrentCase.AnnoManager.Annotations)
            Assert.Null(host.NodeOf(pipe))
            Assert.Null(host.NodeOf(note))

            ' DeleteObjects with nothing left selected still shows one dialog, answered OK.
            Assert.Equal(1, PfdHost.Answer(DialogResult.OK, Sub() host.Pfd.DeleteObjects()))
        End Using
    End Sub

    <Fact>
    Public Sub J08_RotateAndFlipStoreTheTypeMovePinsAndLinksFollow()
        Using host = PfdHost.ValveOnPipe()
            Dim pipe = PfdHost.First(Of Pipe)(), valve = PfdHost.First(Of ReliefValve)()
            host.Flow.SelectedItem = host.NodeOf(pipe)
            ' The same pin object is kept across the rotations and flips, so its Location shows
            ' where the pin moves.
            Dim inlet = host.Pin(pipe, ConnectionPosition.Left)
            Dim before = inlet.Location
            Dim icon = host.NodeOf(pipe).ImageIndex
            host.Pfd.Rotate90ToolStripMenuItem.PerformClick()
            ' Rotating swaps the node's icon for a different image index.
            Assert.NotEqual(icon, host.NodeOf(pipe).ImageIndex)
            ' The rotation is stored on the unit and read back through GetRotationFlipType.
            Assert.Equal(RotateFlipType.Rotate90FlipNone, PFDMainForm.GetRotationFlipType(pipe))
            Assert.NotEqual(before, inlet.Location)
            ' The link survives the move and still joins this pin to the valve's left pin.
            Assert.Same(inlet.Links.Single(), host.Pin(valve, ConnectionPosition.Left).Links.Single())
            host.Pfd.FlipXToolStripMenuItem.PerformClick()
            ' Flipping X after a 90-degree rotation gives Rotate90FlipX.
            Assert.Equal(RotateFlipType.Rotate90FlipX, PFDMainForm.GetRotationFlipType(pipe))
            host.Pfd.Rotate270ToolStripMenuItem.PerformClick()
            host.Pfd.FlipYToolStripMenuItem.PerformClick()
            ' Rotating 270 and flipping Y after Rotate90FlipX brings the unit back to no rotation
            ' or flip, and the inlet pin returns to its original location.
            Assert.Equal(RotateFlipType.RotateNoneFlipNone, PFDMainForm.GetRotationFlipType(pipe))
            Assert.Equal(before, inlet.Location)
        End Using
    End Sub

    <Fact>
    Public Sub J09_DoubleClickOpensEditorForOneUnitOrSeveralOfOneTypeButNotValves()
        Dim units As New List(Of UnitOperationBase)
        Using host As New PfdHost(Sub()
                                   units.Add(PfdHost.NewUnit(Of Pipe)(100, 100))
                                   units.Add(PfdHost.NewUnit(Of Pipe)(300, 100))
                                   units.Add(PfdHost.NewUnit(Of ControlValve)(100, 300))
                                   units.Add(PfdHost.NewUnit(Of ControlValve)(300, 300))
                                   ' Two annotations sit at X 100 and X 300, both at Y 500, for
                                   ' the two-note selection below.
                                   For Each x In {100, 300}
                                       FlarenetApplication.Instance.CurrentCase.AnnoManager.AddAnnotation(New Annotation With {.Text = "Note", .Location = New PointF(x, 500)})
                                   Next
                               End Sub)
            Dim opened As New List(Of List(Of UnitOperationBase))
            AddHandler host.Pfd.PFDDoubleClick, Sub(nodes) opened.Add(nodes)
            ' The selections are one pipe, two pipes, two control valves, and a pipe with a valve.
            ' Only the first two open the editor.
            For Each selection In {({0}), ({0, 1}), ({2, 3}), ({0, 2})}
                ' Clearing SelectedItem before each case stops selections from carrying over from
                ' the case before.
                host.Flow.SelectedItem = Nothing
                For Each i In selection
                    host.NodeOf(units(i)).Selected = True
                Next
                PfdHost.Raise(host.Flow, "DoubleClick", EventArgs.Empty)
            Next
            ' Two notes or two unit labels open nothing.
            For Each nodes In {host.Manager.AnnotationNodes, host.Manager.LabelNodes}
                host.Flow.SelectedItem = Nothing
                nodes(0).Selected = True
                nodes(1).Selected = True
                PfdHost.Raise(host.Flow, "DoubleClick", EventArgs.Empty)
            Next
            ' Only the two pipe selections reached PFDDoubleClick; valves, mixed types, notes and
            ' labels raised nothing.
            Assert.Equal(2, opened.Count)
            Assert.Equal({units(0)}, opened(0))
            Assert.Equal({units(0), units(1)}, opened(1))
            ' A click and a Shift+click choose the two pipes (Shift held as Mono's X11 keyboard holds it).
            Dim swf = GetType(Control).Assembly, flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static
            ' Reflection reaches Mono's X11 keyboard state table, indexed by virtual key code, so
            ' Shift can look held without a real keyboard.
            Dim keyState = CType(swf.GetType("System.Windows.Forms.X11Keyboard").GetField("key_state_table", flags).GetValue(swf.GetType("System.Windows.Forms.XplatUIX11").GetField("Keyboard", flags).GetValue(Nothing)), Byte())
            host.Flow.SelectedItem = Nothing
            host.Click(host.NodeOf(units(0)))
            ' Setting the high bit in the ShiftKey entry marks Shift as down for the second click,
            ' which then adds to the selection.
            keyState(Keys.ShiftKey) = &H80
            host.Click(host.NodeOf(units(1)))
            ' Shift is released straight after the click, so later input does not see it held.
            keyState(Keys.ShiftKey) = 0
            PfdHost.Raise(host.Flow, "DoubleClick", EventArgs.Empty)
            Assert.Equal({units(0), units(1)}, opened.Last())
        End Using
    End Sub

    <Fact>
    Public Sub J10_ZoomIsReportedStoredInTheCaseAndRestoredByANewView()
        ' True hosts the form as the start window, and the pipe at (700,500) makes the diagram
        ' larger than the view.
        Using host As New PfdHost(Sub() PfdHost.NewUnit(Of Pipe)(700, 500), True)
            Dim reported As New List(Of Double)
            AddHandler host.Pfd.PFDZoomFactorChanged, Sub(z) reported.Add(z)
            ' Ctrl+Add zooms one step from 1 to 1.2 and reports it exactly once.
            host.Handler("AddFlow1_KeyDown", host.Flow, New KeyEventArgs(Keys.Control Or Keys.Add))
            Assert.Equal(1.2F, CSng(reported.Single()))
            ' The case stores the zoom as an X and Y pair.
            Assert.Equal({1.2F, 1.2F}, FlarenetApplication.Instance.CurrentCase.Zooming)
            ' A fresh PFDManager reads its zoom from the case, not from its own AddFlow.
            Assert.Equal(1.2F, CSng(New PFDManager(New AddFlow()).ZoomFactor))
            Using restored As New MainWindow()
                ' A new MainWindow shows the stored zoom, formatted as a percentage in the current
                ' culture.
                Assert.Equal(String.Format("Zoom {0:P0}", 1.2F), restored.ZoomLabel.Text)
            End Using

            host.Pfd.ZoomAllClick()
            ' Zoom All fits the whole diagram, so neither scroll bar shows and the zoom drops
            ' below 1.2.
            Assert.False(host.Flow.HorizontalScroll.Visible OrElse host.Flow.VerticalScroll.Visible)
            Assert.True(host.Flow.Zoom.X < 1.2)

            Dim fitted = host.Flow.Zoom.X
            ' Drag zoom is a one-shot mode: checked before the drag and unchecked after one
            ' rectangle.
            host.Start.DragZoomItem.PerformClick()
            Assert.True(host.Start.DragZoomItem.Checked)
            host.Drag(New Point(0, 0), New Point(100, 75))
            Assert.False(host.Start.DragZoomItem.Checked)
            ' The zoom a drag produces is reported, and the reported value matches the flow's
            ' zoom.
            Assert.Equal(CSng(reported.Last()), host.Flow.Zoom.X)
            Assert.True(host.Flow.Zoom.X > fitted)
            For Each corner In {10, 20} ' two small rectangles zoom no further than the largest zoom
                host.Pfd.DragZoomClick()
                host.Drag(New Point(corner, corner), New Point(corner + 20, corner + 20))
            Next
            ' Because of the clamp, two small rectangles in a row end at ZoomMaximum, compared to
            ' three decimals.
            Assert.Equal(CSng(PFDMainForm.ZoomMaximum), host.Flow.Zoom.X, 3)
        End Using
    End Sub

    <Fact>
    Public Sub J11_PanScrollsOnEmptyCanvasAndAClickOnOneItemLeavesPanMode()
        Dim pipe As Pipe = Nothing
        Using host As New PfdHost(Sub() pipe = PfdHost.NewUnit(Of Pipe)(700, 500), True)
            ' At zoom 3 the diagram is large enough to scroll both ways.
            host.Pfd.ZoomTo(3)
            host.Start.PanItem.PerformClick()
            ' Dragging 100 left and 50 up on empty canvas scrolls by (100,50), so the content
            ' follows the pointer.
            host.Drag(New Point(300, 300), New Point(200, 250))
            Assert.Equal(New Point(100, 50), host.Flow.ScrollPosition)
            Dim panModes As New List(Of Boolean)
            ' The handler is attached after panning starts, so only the exit from pan mode is
            ' recorded.
            AddHandler host.Pfd.PanModeChanged, Sub(p) panModes.Add(p)
            ' Pressing on a node while panning leaves pan mode once, raising PanModeChanged with
            ' False.
            PfdHost.Raise(host.Flow, "MouseDown", PfdHost.Mouse(host.CentreOf(host.NodeOf(pipe))))
            Assert.Equal({False}, panModes)
            Assert.False(host.Start.PanItem.Checked OrElse host.Flow.MouseAction = MouseAction.Pan)
            ' Drag zoom can be chosen straight after leaving pan, and it sets the flow's mouse
            ' action to Zoom.
            host.Start.DragZoomItem.PerformClick()
            Assert.Equal(MouseAction.Zoom, host.Flow.MouseAction)
        End Using
    End Sub

    <Fact>
    Public Sub J12_GridTogglesCoarsensRefinesAndSnapsMoves()
        Dim pipe As Pipe = Nothing
        Using host As New PfdHost(Sub() pipe = PfdHost.NewUnit(Of Pipe)(100, 100))
            ' The first toggle returns False even though the grid is now drawn; the second toggle
            ' returns True.
            Assert.False(host.Pfd.ToggleGridDisplay())
            Assert.True(host.Flow.Grid.Draw)
            Assert.True(host.Pfd.ToggleGridDisplay())
            ' One Coarser step reaches the coarsest grid, 64 wide. A further step returns False.
            Assert.True(host.Pfd.Coarser())
            Assert.False(host.Pfd.Coarser())
            Assert.Equal(64, host.Flow.Grid.Size.Width)
            ' Three Finer steps succeed from the coarsest size, and the fourth returns False.
            Assert.True(host.Pfd.Finer())
            Assert.True(host.Pfd.Finer())
            Assert.True(host.Pfd.Finer())
            Assert.False(host.Pfd.Finer())
            ' Snap returns False here, yet the move below lands on snapped coordinates.
            Assert.False(host.Pfd.Snap())
            Dim start = host.CentreOf(host.NodeOf(pipe))
            host.Drag(start, start + New Size(7, 9))
            ' With snapping on, the (7,9) drag from (100,100) stores (108,108) instead of
            ' (107,109).
            Assert.Equal(New PointF(108, 108), pipe.ExtendedProperties("Position"))
        End Using
    End Sub

    <Fact>
    Public Sub J13_RouteOrthogonalChangesEveryLinkAndLaterLinksThenBack()
        Using host = PfdHost.ValveOnPipe()
            Dim valve = PfdHost.First(Of ReliefValve)()
            ' RouteOrthogonal returns True when it switches links to OrthogonalEx.
            Assert.True(host.Pfd.RouteOrthogonal())
            Assert.Equal(LineStyle.OrthogonalEx, host.Pin(valve, ConnectionPosition.Left).Links.Single().Line.Style)
            host.Flow.SelectedItem = host.NodeOf(valve)
            ' Rotating the valve redraws its link, and the link keeps the orthogonal style.
            host.Pfd.Rotate180ToolStripMenuItem.PerformClick()
            Assert.Equal(LineStyle.OrthogonalEx, host.Pin(valve, ConnectionPosition.Left).Links.Single().Line.Style)
            ' The second call switches back, returns False, and sets links to Straight.
            Assert.False(host.Pfd.RouteOrthogonal())
            Assert.Equal(LineStyle.Straight, host.Pin(valve, ConnectionPosition.Left).Links.Single().Line.Style)
        End Using
    End Sub

    <Fact>
    Public Sub J14_SaveImageWritesTheDiagramAsALandscapePdf()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "pfd-save-image.pdf")
        ' The old file is deleted first, so the read below only sees what this save wrote.
        IO.File.Delete(file)
        Using host As New PfdHost(Sub() PfdHost.NewUnit(Of Pipe)(100, 100))
            PfdHost.Answer(Sub(dialog)
                            ' Only combo boxes of exactly type ComboBox are kept, leaving out
                            ' subclasses. That leaves the file-type box, whose text starts with
                            ' "Enhanced", and the file-name box.
                            Dim boxes = dialog.Controls.OfType(Of ComboBox)().Where(Function(c) c.GetType() Is GetType(ComboBox)).ToList()
                            Dim fileType = boxes.Single(Function(c) c.Text.StartsWith("Enhanced"))
                            boxes.Single(Function(c) c IsNot fileType).Text = file
                            ' Index 1 picks the second file type, which the assertions below read
                            ' as a PDF.
                            fileType.SelectedIndex = 1
                            dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Save").PerformClick()
                        End Sub, Sub() host.Pfd.SaveImage())
            Dim pdf = IO.File.ReadAllText(file)
            Assert.StartsWith("%PDF", pdf)
            ' A media box 842 wide and 595 high is wider than it is tall, which makes the page
            ' landscape.
            Assert.Contains("/MediaBox[0 0 842 595]", pdf)
            ' Saving leaves the view's zoom at 1.
            Assert.Equal(1, host.Flow.Zoom.X)
        End Using
    End Sub

    <Fact>
    Public Sub J15_CopyImagePutsVisibleAreaOrFullExtentOnTheClipboardAndWarnsWithoutSelection()
        Using host As New PfdHost(Sub() PfdHost.NewUnit(Of Pipe)(100, 100))
            ' Clearing first ensures ContainsImage below reflects these copies and nothing left
            ' from before.
            Clipboard.Clear()
            ' A metafile cannot be read back from Mono's clipboard: libgdiplus cannot serialize it.
            host.Pfd.CopyImage(3)
            host.Pfd.CopyImage(2)
            Assert.True(Clipboard.ContainsImage())
            ' Mono's clipboard gives no image back: the visible area it was given is the diagram
            ' alone, not what covers it on the screen.
            Using cover As New Form With {.BackColor = Color.Red, .FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual, .Location = host.Flow.PointToScreen(Point.Empty), .Size = New Size(100, 100)}
                cover.Show()
                ' DoEvents lets the cover form paint before the capture.
                Application.DoEvents()
                ' The capture of the flow's handle shows the flow's background colour at (50,50),
                ' not the red form covering it.
                Assert.Equal(host.Flow.BackColor.ToArgb(), CType(ScreenCapturer.Capture(host.Flow.Handle, 100, 100), Bitmap).GetPixel(50, 50).ToArgb())
            End Using
            ' With nothing selected, CopyImage(1) shows one warning, answered OK.
            Assert.Equal(1, PfdHost.Answer(DialogResult.OK, Sub() host.Pfd.CopyImage(1)))
        End Using
    End Sub

    <Fact>
    Public Sub J16_PrintPreviewShowsTheDiagramOnALandscapePage()
        Using host As New PfdHost(Sub() PfdHost.NewUnit(Of Pipe)(100, 100))
            Dim pages As Integer = 0
            ' Counts every page rendered, whether for preview or for print.
            AddHandler host.Pfd.UltraPrintDocument1.PrintPage, Sub(s, e) pages += 1
            ' The preview is cancelled, but it must have rendered at least one landscape page.
            PfdHost.Answer(DialogResult.Cancel, Sub() host.Pfd.PrintPreview(0, "Pressure", "bar"))
            Assert.True(host.Pfd.UltraPrintDocument1.DefaultPageSettings.Landscape)
            Assert.True(pages > 0)
            ' A second preview shows its page, and its Print button prints on the printer chosen.
            Dim printed = 0, pressed = False, white = False
            ' The second handler counts only pages sent to a real printer, by skipping those
            ' rendered while the controller is in preview.
            AddHandler host.Pfd.UltraPrintDocument1.PrintPage, Sub(s, e) If Not host.Pfd.UltraPrintDocument1.PrintController.IsPreview Then printed += 1
            PfdHost.Answer(Sub(f)
                               ' Any other form, or the preview once its button has been pressed,
                               ' is closed with OK. The pressed flag ensures Print is pressed
                               ' once.
                               If TypeOf f IsNot PrintPreviewDialog OrElse pressed Then f.DialogResult = DialogResult.OK : Return
                               ' The click point is 5 pixels inside the first toolbar button,
                               ' whose press is expected to print.
                               Dim view = CType(f, PrintPreviewDialog).PrintPreviewControl, bar = f.Controls.OfType(Of ToolBar)().First(), at = bar.Buttons(0).Rectangle.Location + New Size(5, 5)
                               Using shot As New Bitmap(view.Width, view.Height)
                                   view.DrawToBitmap(shot, view.ClientRectangle)
                                   ' Each index i in the pixel range maps to x = i Mod width and y
                                   ' = i \ width. Any white pixel shows the page was drawn.
                                   white = Enumerable.Range(0, view.Width * view.Height).Any(Function(i) shot.GetPixel(i Mod view.Width, i \ view.Width).ToArgb() = Color.White.ToArgb())
                               End Using
                               pressed = True
                               ' BeginInvoke defers the press until after the callback returns,
                               ' while the preview dialog is running.
                               f.BeginInvoke(Sub()
                                                 PfdHost.Raise(bar, "MouseDown", PfdHost.Mouse(at))
                                                 PfdHost.Raise(bar, "MouseUp", PfdHost.Mouse(at))
                                             End Sub)
                           End Sub, Sub() host.Pfd.PrintPreview(0, "Pressure", "bar"))
            Assert.True(white)
            ' Exactly one page reaches the printer.
            Assert.Equal(1, printed)
        End Using
    End Sub

    <Fact>
    Public Sub J17_LabelsShowChosenVariableInPreferredUnitsAndNaWhereUnknown()
        Dim pipe As Pipe = Nothing
        Using host As New PfdHost(Sub()
                                   pipe = PfdHost.NewUnit(Of Pipe)(100, 100)
                                   ' The setup gives the pipe a pressure result of 250000, so the
                                   ' label has a known value to show.
                                   pipe.ResObj.Pressure(0).Value = 250000
                               End Sub, True)
            Dim unitText = XmlUtility.GetUnitString(FlarenetApplication.Instance.GetPreferences().Units, "Pressure")
            ' The label heading is the variable name followed by the preferred unit string in
            ' parentheses.
            Assert.Equal("Pressure(" & unitText & ")", host.Pfd.GetTextLabelWithUnit("Pressure"))
            Assert.Equal(unitText, host.Pfd.GetUnitStringByLabelName("Pressure"))
            ' The combo index is the position of "Pressure" in m_unitArray, so the combo and the
            ' array must stay in the same order.
            host.Start.LabelCombo.SelectedIndex = Array.IndexOf(host.Manager.m_unitArray, "Pressure")
            Dim shown = pipe.ResObj.Pressure(0).GetValue(FlarenetApplication.Instance.GetPreferences().Units).ToString(XmlUtility.GetFormat("Result", "PresProp"))
            ' The label shows the name, a line break, and the value converted to preferred units
            ' with the "Result"/"PresProp" format, then " / n/a" for the second value, which is
            ' unknown.
            Assert.Equal(pipe.Name & vbCrLf & shown & " / n/a", host.Manager.FindLabel(host.NodeOf(pipe)).Text)
            ' The tooltip also shows the variable name on a line between the unit's name and the
            ' values.
            Assert.Equal(pipe.Name & vbCrLf & "Pressure" & vbCrLf & shown & " / n/a", host.NodeOf(pipe).Tooltip)
            ' Index 0 drops the variable, so the label and tooltip go back to the name alone.
            host.Start.LabelCombo.SelectedIndex = 0
            Assert.Equal(pipe.Name, host.Manager.FindLabel(host.NodeOf(pipe)).Text)
            Assert.Equal(pipe.Name, host.NodeOf(pipe).Tooltip)
        End Using
    End Sub

    <Fact>
    Public Sub J18_PreferencesApplyLabelFontColourAndWireFrameIcons()
        Dim pipe As Pipe = Nothing
        Using host As New PfdHost(Sub() pipe = PfdHost.NewUnit(Of Pipe)(100, 100))
            Dim plainIcon = host.NodeOf(pipe).ImageIndex
            Dim prefs = FlarenetApplication.Instance.GetPreferences()
            prefs.PfdFontSize = 14
            prefs.PfdFontColor = Color.Green
            prefs.WireIcons = 1
            ' Changed preferences take effect only when passed to RefreshPFDFromPreferences.
            host.Pfd.RefreshPFDFromPreferences(prefs)
            Dim label = host.Manager.FindLabel(host.NodeOf(pipe))
            Assert.Equal(14, label.Font.Size)
            Assert.Equal(Color.Green, label.TextColor)
            ' Wire-frame icons switch the node to an image index that differs from the plain one
            ' and is not zero.
            Assert.NotEqual(plainIcon, host.NodeOf(pipe).ImageIndex)
            Assert.NotEqual(0, host.NodeOf(pipe).ImageIndex)
        End Using
    End Sub

    <Fact>
    Public Sub J19_LocateObjectIsGivenTheLiveListOfUnits()
        Using host As New PfdHost()
            ' The list is taken before the drop, so finding the pipe in it afterwards shows it is
            ' the case's live list, not a snapshot.
            Dim list = FlarenetApplication.Instance.CurrentCase.GetUnitOps()
            Dim pipe = Dropped(host, GetType(Pipe))
            Assert.Contains(pipe, list)
        End Using
    End Sub

    <Fact>
    Public Sub J20_AnnotationIsDrawnEditedSelectedAndDeleted()
        Using host As New PfdHost()
            Dim note As New Annotation With {.Text = "First", .Alignment = Common.en_Alignement.Right}
            ' DrawAnnotation places the node at the shared CurrentNodeLocation, so that location
            ' is set before drawing.
            Common.CurrentNodeLocation = New PointF(200, 150)
            FlarenetApplication.Instance.CurrentCase.AnnoManager.AddAnnotation(note)
            host.Manager.DrawAnnotation(note, False)
            Dim node = host.NodeOf(note)
            Assert.Equal(New PointF(200, 150), node.Location)
            ' Right alignment maps to the node's RightJustifyTOP.
            Assert.Equal(Alignment.RightJustifyTOP, node.Alignment)
            note.Text = "Second"
            host.Manager.UpdateAnnotation(note)
            ' UpdateAnnotation refreshes the node's text from PfdText() after the note's text
            ' changes.
            Assert.Equal(note.PfdText(), node.Text)
            host.Click(node)
            ' Clicking the note's node makes it the form's SelectedAnnotation, which DeleteObjects
            ' then removes from the case and the view.
            Assert.Same(note, host.Pfd.SelectedAnnotation)
            host.Pfd.DeleteObjects()
            Assert.Empty(FlarenetApplication.Instance.CurrentCase.AnnoManager.Annotations)
            Assert.Null(host.NodeOf(note))
        End Using
        ' In an English culture the editor parses the shown alignment as a member name.
        For Each name In [Enum].GetNames(GetType(Common.en_Alignement)).Skip(1)
            Assert.Equal(name, FnetResources.ResourceHelper.GetString("Content_" & name))
        Next
    End Sub

    <Fact>
    Public Sub J21_ViewFollowsRenamesRemovalsPlacementAndIgnore()
        Dim valve As ControlValve = Nothing
        Using host As New PfdHost(Sub() valve = PfdHost.NewUnit(Of ControlValve)(100, 100))
            valve.Name = "PSV-7"
            ' Nothing is passed for the event aggregator. After a rename, this call updates both
            ' the label and the tooltip.
            host.Pfd.UpdateNodeForUnitOperation(valve, Nothing)
            Assert.Equal("PSV-7", host.Manager.FindLabel(host.NodeOf(valve)).Text)
            Assert.Equal("PSV-7", host.NodeOf(valve).Tooltip)
            Dim icon = host.NodeOf(valve).ImageIndex
            ' Setting Ignore alone changes the node's icon, with no update call in between.
            valve.Ignore = True
            Assert.NotEqual(icon, host.NodeOf(valve).ImageIndex)
            host.Pfd.DeleteNodeForUnitOperation(valve)
            Assert.Null(host.NodeOf(valve))
            ' After the reset, units drawn are placed in a row, and their own creation coordinates
            ' are not used.
            host.Pfd.ResetValuesOnXYAxis()
            Dim node = host.Pfd.DrawUnitOperation(valve, False)
            Assert.Equal(100, node.Location.X)
            ' The next unit drawn lands 100 further along X than the first, at 200, even though
            ' the Tee was created at (0,0).
            Assert.Equal(100, host.Pfd.DrawUnitOperation(PfdHost.NewUnit(Of Tee)(0, 0), False).Location.X - 100)
        End Using
    End Sub

    <Fact>
    Public Sub J22_ImportedSourcesAreNamedPlacedInARowAndRemoved()
        Using host As New PfdHost(asStart:=True)
            PfdHost.Answer(Sub(dialog)
                            ' The import dialog takes the names as one comma-separated line.
                            dialog.Controls.OfType(Of TextBox)().Single().Text = "PSV-101, PSV-102"
                            dialog.AcceptButton.PerformClick()
                        End Sub, Sub() host.Start.ImportSourceItem.PerformClick())
            Dim sources = FlarenetApplication.Instance.GetUnitOps().ToList()
            Assert.Equal({"PSV-101", "PSV-102"}, sources.Select(Function(source) source.Name))
            ' The imported sources are named in the order given and placed in a row at X 100 and
            ' 200.
            Assert.Equal({100.0F, 200.0F}, sources.Select(Function(source) host.NodeOf(source).Location.X))
            ' Removing an imported source deletes both the unit and its node, and leaves the other
            ' source.
            host.Pfd.DeleteSourceFromImportSource(sources(0))
            Assert.Equal({sources(1)}, FlarenetApplication.Instance.GetUnitOps())
            Assert.Null(host.NodeOf(sources(0)))
        End Using
    End Sub

    <Fact>
    Public Sub J23_ContextMenuFollowsSelectionAndSolver()
        Dim pipe As Pipe = Nothing
        Using host As New PfdHost(Sub() pipe = PfdHost.NewUnit(Of Pipe)(100, 100))
            ' Raising the Opening handler directly recomputes which items are enabled for the
            ' current selection and solver state.
            Dim opening = Sub() host.Handler("ContextMenuStrip1_Opening", host.Pfd.ContextMenuStrip1, New ComponentModel.CancelEventArgs())
            opening()
            ' With nothing selected, Cut is disabled.
            Assert.False(host.Pfd.CutToolStripMenuItem.Enabled)
            host.Flow.SelectedItem = host.NodeOf(pipe)
            opening()
            Assert.True(host.Pfd.CutToolStripMenuItem.Enabled AndAlso host.Pfd.DeleteToolStripMenuItem.Enabled AndAlso host.Pfd.RotateToolStripMenuItem.Enabled)
            ' Paste stays disabled while nothing has been copied.
            Assert.False(host.Pfd.PasteToolStripMenuItem.Enabled)
            ' While the solver runs, Copy and Delete are disabled even with a unit selected.
            FlarenetApplication.Instance.CurrentCase.CurrentSolver.IsRunning = True
            opening()
            Assert.False(host.Pfd.CopyToolStripMenuItem.Enabled OrElse host.Pfd.DeleteToolStripMenuItem.Enabled)
        End Using
    End Sub

End Class
