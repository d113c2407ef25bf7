' Keeps an AddFlow diagram in step with the application's unit operations and annotations. Each
' unit becomes an icon node with a name label and coloured connection pins as child nodes, and
' links between pins mirror the units' connection dictionaries. DrawDiagram is the full-redraw
' entry point: it loads the image list, draws pipes, then the other units with their links, then
' annotations. Positions, label positions and per-pin offsets are stored in each unit's
' ExtendedProperties and read back for pin placement and copy/paste. Zoom is saved on the current
' case, and result values are formatted into label and tooltip text.
Imports FlarenetFramework
Imports Lassalle.Flow
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Microsoft.Practices.Composite.Events
Imports System.Runtime.CompilerServices

''' <summary>
''' Wraps an AddFlow control handed in by the caller rather than drawing itself; PropertyChanged is
''' raised with the name "ZoomFactor" whenever the zoom is changed through this class.
''' </summary>
Public Class PFDManager
  Inherits Control
  Implements INotifyPropertyChanged


  ''' <summary>
  ''' Raised by the ZoomFactor setter, ZoomAll and GoBackToLastStatus, in each case with
  ''' "ZoomFactor" as the property name.
  ''' </summary>
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Pins are 5x5 when nodes can be moved and 10x10 otherwise; pin placement subtracts 2.5, half
  ''' the normal width, to centre a normal pin on its computed point.
  ''' </summary>
  Private ReadOnly normalPinSize As New SizeF(5, 5)
  Private ReadOnly bigPinSize As New SizeF(10, 10)

  ''' <summary>
  ''' Holds the Object for drawing.
  ''' </summary>
  ''' <remarks></remarks>
  Public AddFlow1 As Lassalle.Flow.AddFlow
  ''' <summary>
  ''' Holds the X value for scrolling
  ''' </summary>
  ''' <remarks></remarks>
  Private _Scroll_X As Integer = 0

  ''' <summary>
  ''' Cached copies of AddFlow1.ScrollPosition, refreshed only by ScrollChanged, which runs on the
  ''' Scroll event and on every SaveCurrentStatus.
  ''' </summary>
  Public ReadOnly Property Scroll_X() As Integer
    Get
      Return Me._Scroll_X
    End Get
  End Property

  Private _Scroll_Y As Integer = 0

  Public ReadOnly Property Scroll_Y() As Integer
    Get
      Return Me._Scroll_Y
    End Get
  End Property
  ''' <summary>
  ''' Random generator for node positions.
  ''' </summary>
  ''' <remarks></remarks>
  Private rnd As New Random

  ''' <summary>
  ''' Maps image keys to image indexes.
  ''' </summary>
  ''' <remarks></remarks>
  Private imageDictionary As New Dictionary(Of String, Integer)

  ''' <summary>
  ''' Constructor to initialize AddFlow.
  ''' </summary>
  ''' <param name="af">Instance of the Addflow class.</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal af As Lassalle.Flow.AddFlow)
    ' AddFlow1 must be assigned before the Scroll handler is attached and before
    ' GoBackToLastStatus, which writes the saved zoom into it.
    Me.AddFlow1 = af
    ' Keep the scroll position up to date
    AddHandler AddFlow1.Scroll, AddressOf ScrollChanged

    ' These lists only grow as nodes are drawn; ShowBigPins walks PinNodes, and DeleteAnnotation
    ' is the one place here that removes an entry (from AnnotationNodes).
    m_PipeNodes = New List(Of Lassalle.Flow.Node)
    m_UnitOperationNodes = New List(Of Lassalle.Flow.Node)
    m_LabelNodes = New List(Of Lassalle.Flow.Node)
    m_PinNodes = New List(Of Lassalle.Flow.Node)
    m_AnnotationNodes = New List(Of Lassalle.Flow.Node)

    'used for getting label with unit
    m_unitArray = New String() {"None", "Energy Flow", "Length", "Mach Number", "Mass flow", _
                                "Mol.Wt.", "Molar Flow", "Noise", "Nominal Diameter", "Pressure", _
                                "Rho V2", "Temperature", "Vapour Fraction", "Velocity", "Velocity(Liq)", _
                                "Velocity(Vap)", "Pres./MassFlow", "Pres./Temp", "Pres./Mach Number", "Length./Nom.Diameter", _
                                "MABP Approach", "Mass Flow/Rated Flow", "Stagnation Energy", "Mass Flow Used", "MABP", FnetResources.Resources.Enum_SoundPowerLevel}

    ' The unit array built just above is indexed by position in GetTextLabelWithUnit,
    ' GetUnitStringByLabelName and RefreshTextForUnitOperationByLabel, so its order must not
    ' change; restoring the saved zoom last makes the first ZoomFactor notification reflect it.
    GoBackToLastStatus()
  End Sub

  ''' <summary>
  ''' Sets various properties for AddFlow.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub CustomizeAddFlow()
    ' These defaults give nodes a transparent border and fill, so only the icon image and text
    ' show, and links are plain solid 2-pixel lines with no arrow heads or jumps.
    AddFlow1.Grid.Style = GridStyle.None
    AddFlow1.DefNodeProp.Shape.Style = ShapeStyle.Rectangle
    AddFlow1.DefNodeProp.DrawColor = Color.Transparent
    AddFlow1.DefNodeProp.Alignment = Alignment.CenterBOTTOM
    AddFlow1.DefNodeProp.TextColor = Color.Black
    AddFlow1.DefNodeProp.FillColor = Color.Transparent
    AddFlow1.DefNodeProp.HighlightChildren = False
    AddFlow1.DefNodeProp.LabelEdit = False

    AddFlow1.DefLinkProp.ArrowDst.Style = ArrowStyle.None
    AddFlow1.DefLinkProp.DrawColor = Color.Black
    AddFlow1.DefLinkProp.Line.DoubleLine = False
    AddFlow1.DefLinkProp.DrawWidth = 2
    AddFlow1.DefLinkProp.AdjustDst = False
    AddFlow1.DefLinkProp.AdjustOrg = False
    AddFlow1.DefLinkProp.Jump = Jump.None
    AddFlow1.DefLinkProp.DashStyle = Drawing.Drawing2D.DashStyle.Solid

    ' MouseAction.All lets the user select, move and link items; scroll bars appear only when
    ' content overflows, a state ZoomAll temporarily overrides.
    AddFlow1.MouseAction = MouseAction.All
    AddFlow1.ScrollbarsDisplayMode = ScrollbarsDisplayMode.WhenNecessary
  End Sub

  Public Sub DrawDiagram()
    ' BeginUpdate and EndUpdate bracket the whole rebuild so the control repaints once at the end.
    AddFlow1.BeginUpdate()

    ' The image list must be rebuilt before any node is drawn, because DrawUnitOperation assigns
    ' image indexes taken from imageDictionary.
    LoadImages()

    'draw pipes first
    For Each pipeOp In FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe)()
      ' Pipes are drawn first and are not connected here; ConnectNode on each non-pipe unit then
      ' finds the already drawn pipe nodes and links to their pins.
      DrawUnitOperation(pipeOp)
    Next

    ' Draw unit operations which are not pipe
    For Each uo In FlarenetApplication.Instance.GetUnitOps()
      ' An exact type comparison, so only objects whose runtime type is Pipe itself are skipped
      ' here.
      If Not uo.GetType().Equals(GetType(Pipe)) Then
        Dim newNode As Node = DrawUnitOperation(uo)
        ' Links are built from the non-pipe side; ConnectNode does nothing if the unit has no top
        ' node.
        ConnectNode(newNode)
      End If
    Next

    ' Annotations come last; DrawAnnotation with one argument reads each annotation's stored
    ' location.
    For Each annotationItem In FlarenetApplication.Instance.CurrentCase.AnnoManager.Annotations
      DrawAnnotation(annotationItem)
    Next

    AddFlow1.EndUpdate()
  End Sub

  ''' <summary>
  ''' Draws a unit operation node at random co-ordinates on screen.
  ''' </summary>
  ''' <param name="operation">The unit operation for which a node has to be drawn.</param>
  ''' <remarks></remarks>
  Private m_YValue As Single
  Private m_XValue As Single
  ''' <summary>
  ''' Grid cursor for DrawUnitOperation with isInitialize False: column index 0 to 9 and row index,
  ''' both reset by ResetValuesOnXYAxis together with the m_XValue and m_YValue origin.
  ''' </summary>
  Private m_CurrentSingleNodeVerticalIndex As Integer = 0
  Private m_CurrentSingleNodeHorizontalIndex As Integer = 0
  ''' <summary>
  ''' With isInitialize True the stored "Position" is reused, or a random point inside the parent is
  ''' chosen; with False the next slot of a 10-column grid starting at the origin from
  ''' ResetValuesOnXYAxis is used. Either way the node is drawn by the overload taking a location.
  ''' </summary>
  Public Function DrawUnitOperation(ByVal operation As FlarenetFramework.UnitOperationBase, Optional ByVal isInitialize As Boolean = True) As Lassalle.Flow.Node
    Dim clientLocation As PointF = PointF.Empty
    If (isInitialize) Then
      clientLocation = Me.GetUnitOperationPosition(operation)
      ' GetUnitOperationPosition returns PointF.Empty both when no position is stored and when the
      ' stored point is exactly (0,0), so a unit saved at the origin is also given a random spot.
      If clientLocation = PointF.Empty Then
        'use random position
        clientLocation = New PointF(rnd.Next(AddFlow1.Parent.Width), rnd.Next(AddFlow1.Parent.Height)) 'With PFD
      End If
    Else
      ' Slots are 100 units apart; for example the 13th call after a reset uses column 2 of row 1,
      ' giving (200 + m_XValue, 100 + m_YValue).
      clientLocation = New PointF((m_CurrentSingleNodeHorizontalIndex * 100) + m_XValue, (m_CurrentSingleNodeVerticalIndex * 100) + m_YValue)
      m_CurrentSingleNodeHorizontalIndex += 1

      ' After column 9 the column wraps to 0 and the row advances, so each row holds 10 nodes.
      If (m_CurrentSingleNodeHorizontalIndex = 10) Then
        m_CurrentSingleNodeHorizontalIndex = 0
        m_CurrentSingleNodeVerticalIndex += 1
      End If
    End If

    Return DrawUnitOperation(operation, clientLocation)
  End Function

  Public Sub ResetValuesOnXYAxis()
    ' The row starts one third of the way down the visible area; AutoScrollPosition is negative
    ' when scrolled, so subtracting it adds the scroll offset. Example: height 600 scrolled down
    ' 300 gives 200 + 300 = 500.
    Dim centerYValue As Integer = CInt(AddFlow1.Bounds.Size.Height * 1 / 3.0 - AddFlow1.AutoScrollPosition.Y)
    Dim lowerYValue = centerYValue - 20
    ' Clamping keeps the lower bound of the random range from going below 0.
    If (lowerYValue < 0) Then lowerYValue = 0
    Dim upperYValue = centerYValue + 20
    ' Random.Next excludes the upper bound, so with centre 500 the row origin is a whole number
    ' from 480 to 519.
    m_YValue = rnd.Next(lowerYValue, upperYValue)
    ' Column 0 starts 100 units right of the left edge of the visible area, again corrected for
    ' horizontal scrolling.
    m_XValue = 100 - AddFlow1.AutoScrollPosition.X
    m_CurrentSingleNodeHorizontalIndex = 0
    m_CurrentSingleNodeVerticalIndex = 0
  End Sub

  ''' <summary>
  ''' Draws the appropriate icon on screen for the given operation at the given location.
  ''' </summary>
  ''' <param name="operation">The unit operation for which a node has to be drawn.</param>
  ''' <param name="clientLocation">The client co-ordinates where the node has to be drawn.</param>
  ''' <remarks></remarks>
  Public Function DrawUnitOperation(ByVal operation As FlarenetFramework.UnitOperationBase, ByVal clientLocation As PointF) As Lassalle.Flow.Node
    ' A null unit draws nothing and returns Nothing; callers such as PasteObjects then add that
    ' Nothing to their own lists.
    If operation Is Nothing Then Return Nothing

    ' The handler refreshes the icon image when the unit's Ignore flag or a source's
    ' SrcData.Ignored changes; DeleteNodeForUnitOperation removes it again.
    AddHandler operation.PropertyChanged, AddressOf UnitOperationPropertyChanged

    'set component position here
    operation.ExtendedProperties("Position") = clientLocation

    'Create icon node and label node
    Dim iconNode = AddFlow1.Nodes.Add(clientLocation, New SizeF(60, 60))
    ' The icon node is tagged with the unit itself; IsTopNode, FindNode and every later lookup
    ' depend on that tag.
    iconNode.Tag = operation
    Dim rotationFlip As RotateFlipType = PFDMainForm.GetRotationFlipType(operation)
    ' GetImageIndex also writes each connection position's relative pin offset into
    ' ExtendedProperties, which GetPinLocationAfterRotateAndFlip reads below, so it must run
    ' before the pins are created.
    iconNode.ImageIndex = GetImageIndex(operation, rotationFlip)
    ' NodeToImage resizes the 60x60 node to the chosen image, and the pins computed below use that
    ' resized Size.
    iconNode.AutoSize = Lassalle.Flow.AutoSize.NodeToImage

    iconNode.Tooltip = operation.Name

    ' Icons and labels are selectable only when nodes may be moved, while pins use the opposite
    ' setting further down.
    iconNode.Selectable = AddFlow1.CanMoveNode

    'change the label node location
    Dim labelPosObj = operation.ExtendedProperties("LabelPosition")
    Dim labelPosition As PointF
    If labelPosObj IsNot Nothing Then
      labelPosition = DirectCast(labelPosObj, PointF)
    Else
      ' With no saved label position the label sits at the icon's right edge, 15 units above its
      ' bottom. Example: icon at (100,100) sized 60x60 gives (160,145); the Y is clamped at 0.
      labelPosition = New PointF(iconNode.Location.X + iconNode.Size.Width, Math.Max(iconNode.Location.Y + iconNode.Size.Height - 15, 0))
    End If
    ' The position is saved before the sign correction below, so a negative saved value stays
    ' negative in ExtendedProperties and is only drawn mirrored to positive.
    operation.ExtendedProperties("LabelPosition") = labelPosition

    ' Negative coordinates are replaced by their absolute value so the label is not placed off the
    ' top or left edge.
    If labelPosition.X < 0 Then
      labelPosition.X = Math.Abs(labelPosition.X)
    End If

    If labelPosition.Y < 0 Then
      labelPosition.Y = Math.Abs(labelPosition.Y)
    End If

    Dim labelNode = New Lassalle.Flow.Node(labelPosition.X, labelPosition.Y, 80, 20, operation.Name)

    ' The string tag "NodeName" is what IsLabelNode and FindLabel use to tell the label apart from
    ' pins.
    labelNode.Tag = "NodeName"
    labelNode.LabelEdit = False
    labelNode.Shape.Style = ShapeStyle.Rectangle
    labelNode.DrawColor = Color.Transparent

    Dim pref As Preference = FlarenetApplication.Instance.GetPreferences
    ' The label font and colour come from the application preferences;
    ' UpdateNodeFontForUnitOperation reapplies them later from a given Preference.
    labelNode.Font = New Drawing.Font(pref.PfdFontName, CSng(pref.PfdFontSize), pref.PfdFontStyle)

    labelNode.TextColor = pref.PfdFontColor
    labelNode.Alignment = Alignment.LeftJustifyTOP

    labelNode.FillColor = Color.Transparent
    labelNode.Logical = False
    labelNode.Selectable = AddFlow1.CanMoveNode
    labelNode.AutoSize = Lassalle.Flow.AutoSize.NodeToText
    labelNode.AttachmentStyle = AttachmentStyle.Allowed
    labelNode.OutLinkable = False
    labelNode.InLinkable = False
    labelNode.XSizeable = False
    labelNode.YSizeable = False

    ' Parenting the label to the icon makes it one of the icon's Children, which FindLabel
    ' searches, and makes IsTopNode false for the label.
    m_LabelNodes.Add(labelNode)

    AddFlow1.Nodes.Add(labelNode)
    labelNode.Parent = iconNode

    'change label back color when violation or warning
    Me.ControlColorOfLabel(operation, labelNode)

    'connect child nodes
    'insert child pin nodes (ConnectionPosition)
    Dim connectionPositions = operation.GetAllConnectionPositions()
    ' One pin per connection position the unit reports, whether or not anything is connected there
    ' yet.
    For Each pos In connectionPositions
      ' The pin location depends on the icon's current location and size, the unit's rotation/flip
      ' and the relative offset stored by GetImageIndex.
      Dim pinNode = AddFlow1.Nodes.Add(Me.GetPinLocationAfterRotateAndFlip(iconNode, pos), If(AddFlow1.CanMoveNode, normalPinSize, bigPinSize))
      m_PinNodes.Add(pinNode)
      pinNode.Tooltip = operation.GetConnectionPositionName(pos)
      ' Tagging with the ConnectionPosition value is what IsPinNode checks and what FindPin and
      ' DeleteLink read back.
      pinNode.Tag = pos
      pinNode.Shape.Style = ShapeStyle.Ellipse
      pinNode.XMoveable = False
      pinNode.YMoveable = False
      pinNode.XSizeable = False
      pinNode.YSizeable = False
      pinNode.Transparent = False

      pinNode.Logical = False
      ' Pins are fixed to their icon, neither movable nor resizable, and are selectable only when
      ' nodes themselves cannot be moved.
      pinNode.Selectable = Not AddFlow1.CanMoveNode  'not PipeNode
      pinNode.Dock = DockStyle.None

      pinNode.AttachmentStyle = AttachmentStyle.Allowed

      ' Right pins are blue, ChildRight pins magenta and all others red, except on control and
      ' relief valves, whose pins are all blue.
      Dim pinColor As Color = Color.Red
      If pos = ConnectionPosition.Right Then
        pinColor = Color.Blue
      ElseIf pos = ConnectionPosition.ChildRight Then
        pinColor = Color.Magenta
      End If

      'Control Valve and Relief valve, always set the Out pin with Blue color.
      If (operation.GetType().Equals(GetType(ControlValve)) OrElse operation.GetType().Equals(GetType(ReliefValve))) Then
        pinColor = Color.Blue
      End If

      pinNode.DrawColor = pinColor
      pinNode.FillColor = pinColor
      pinNode.Parent = iconNode
    Next

    ' TypeOf also matches types derived from Pipe, so they go into the pipe list too.
    If TypeOf operation Is Pipe Then
      m_PipeNodes.Add(iconNode)
    Else
      m_UnitOperationNodes.Add(iconNode)
    End If

    Return iconNode
  End Function

  Public Sub DrawAnnotation(ByVal annotation As Annotation)
    ' Passing True makes the annotation use its stored Location, falling back to a random point.
    DrawAnnotation(annotation, True)
  End Sub

  Public Sub DrawAnnotation(ByVal annotation As Annotation, isRead As Boolean)
    ' The annotation's Name is overwritten from Common.CurrentNodeName on every draw through this
    ' overload.
    annotation.Name = Common.CurrentNodeName
    Dim clientLocation As PointF = PointF.Empty
    If (isRead) Then
      clientLocation = annotation.Location
      ' As with unit operations, a stored location of exactly (0,0) is treated as not set and
      ' replaced by a random point within the parent.
      If clientLocation = PointF.Empty Then
        clientLocation = New PointF(rnd.Next(AddFlow1.Parent.Width), rnd.Next(AddFlow1.Parent.Height)) 'With PFD
      End If
    Else
      ' With isRead False the location comes from Common.CurrentNodeLocation; the grid counters
      ' are advanced just as DrawUnitOperation does, though they do not affect this location.
      clientLocation = Common.CurrentNodeLocation
      m_CurrentSingleNodeHorizontalIndex += 1

      If (m_CurrentSingleNodeHorizontalIndex = 10) Then
        m_CurrentSingleNodeHorizontalIndex = 0
        m_CurrentSingleNodeVerticalIndex += 1
      End If
    End If

    ' The chosen location is written back to annotation.Location by the overload taking a point.
    DrawAnnotation(annotation, clientLocation)
  End Sub

  Public Sub DrawAnnotation(ByVal annotation As Annotation, ByVal clientLocation As PointF)
    Dim annotationNode As Node = Nothing
    ' Storing the location on the annotation keeps the model and the drawn node at the same point.
    annotation.Location = clientLocation

    ' The node starts 80x20 but NodeToText then sizes it to the annotation's text.
    annotationNode = New Lassalle.Flow.Node(clientLocation.X, clientLocation.Y, 80, 20, annotation.PfdText())
    annotationNode.Tag = annotation
    annotationNode.Font = New Drawing.Font(annotation.PfdFontName, annotation.PfdFontSize, annotation.PfdFontStyle)
    annotationNode.TextColor = annotation.PfdColor
    ' Only the three enum values shown map to an alignment; any other value leaves the node's
    ' alignment as created.
    Select Case annotation.Alignment
      Case Common.en_Alignement.Center
        annotationNode.Alignment = Alignment.CenterTOP
      Case Common.en_Alignement.Left
        annotationNode.Alignment = Alignment.LeftJustifyTOP
      Case Common.en_Alignement.Right
        annotationNode.Alignment = Alignment.RightJustifyTOP
    End Select
    annotationNode.Shape.Style = ShapeStyle.Rectangle
    annotationNode.DrawColor = Color.Transparent
    annotationNode.FillColor = Color.Transparent
    annotationNode.Logical = False
    annotationNode.Selectable = AddFlow1.CanMoveNode
    annotationNode.AutoSize = Lassalle.Flow.AutoSize.NodeToText
    annotationNode.AttachmentStyle = AttachmentStyle.Allowed
    annotationNode.OutLinkable = False
    annotationNode.InLinkable = False
    annotationNode.XSizeable = False
    annotationNode.YSizeable = False
    annotationNode.LabelEdit = False


    ' Annotation nodes have no parent and are tagged with the Annotation, which is what
    ' IsAnnotation tests.
    m_AnnotationNodes.Add(annotationNode)
    AddFlow1.Nodes.Add(annotationNode)

  End Sub

  Public Sub UpdateAnnotation(ByVal annotation As Annotation)
    Dim clientLocation As PointF = annotation.Location
    ' The location worked out here is not applied to the node; only font, colour, text and
    ' alignment are refreshed.
    If clientLocation = PointF.Empty Then
      clientLocation = New PointF(rnd.Next(AddFlow1.Parent.Width), rnd.Next(AddFlow1.Parent.Height)) 'With PFD
    End If


    ' FindNode matches on Tag, so an annotation that was never drawn is silently skipped.
    Dim annotationNode As Node = FindNode(annotation)

    If annotationNode IsNot Nothing Then
      annotationNode.Font = New Drawing.Font(annotation.PfdFontName, annotation.PfdFontSize, annotation.PfdFontStyle)
      annotationNode.TextColor = annotation.PfdColor
      annotationNode.Text = annotation.PfdText()
      Select Case annotation.Alignment
        Case Common.en_Alignement.Center
          annotationNode.Alignment = Alignment.CenterTOP
        Case Common.en_Alignement.Left
          annotationNode.Alignment = Alignment.LeftJustifyTOP
        Case Common.en_Alignement.Right
          annotationNode.Alignment = Alignment.RightJustifyTOP
      End Select
    End If

  End Sub

  ''' <summary>
  ''' Returns Nothing unless parentNode is a top node; a pin matches when its boxed
  ''' ConnectionPosition tag equals the requested position.
  ''' </summary>
  Public Function FindPin(ByVal parentNode As Node, ByVal position As ConnectionPosition) As Node
    If IsTopNode(parentNode) Then
      For Each n As Node In parentNode.Children
        If n.Tag IsNot Nothing AndAlso n.Tag.Equals(position) Then
          Return n
        End If
      Next
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Returns the first child tagged "NodeName", or Nothing for a null or non-top node.
  ''' </summary>
  Public Function FindLabel(ByVal parentNode As Node) As Node
    If IsTopNode(parentNode) Then
      For Each n As Node In parentNode.Children
        If IsLabelNode(n) Then
          Return n
        End If
      Next
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Resets the label text and the tooltip to the plain name, dropping any result lines, then
  ''' rebuilds the links.
  ''' A unit with no node is passed through harmlessly because FindLabel and ConnectNode both
  ''' check IsTopNode.
  ''' </summary>
  Public Sub UpdateNodeForUnitOperation(ByVal operation As UnitOperationBase, ByVal eventAggregator As IEventAggregator)
    If operation Is Nothing Then
      Exit Sub
    End If

    Dim iconNode = FindNode(operation)
    Dim labelNode = FindLabel(iconNode)
    If labelNode IsNot Nothing Then
      labelNode.Text = operation.Name
      iconNode.Tooltip = operation.Name

      Me.ControlColorOfLabel(operation, labelNode)
    End If

    ' Rebuilds every pin link of the unit from its current connection dictionary.
    ConnectNode(iconNode)
  End Sub

  Public Sub DeleteNodeForUnitOperation(ByVal operation As UnitOperationBase)
    If operation Is Nothing Then
      Exit Sub
    End If
    ' Detaching the handler stops a removed unit from reaching back into the diagram through
    ' UnitOperationPropertyChanged.
    RemoveHandler operation.PropertyChanged, AddressOf UnitOperationPropertyChanged

    Dim iconNode = FindNode(operation)
    If iconNode IsNot Nothing Then
      iconNode.Remove()
    End If
  End Sub

  Public Sub DeleteNode(ByVal oNode As Node)
    ' The unit object is removed from the application before its node is removed; the node's Tag
    ' must be a UnitOperationBase or the casts fail.
    FlarenetApplication.Instance.RemoveUnitOperationObject(Me, DirectCast(oNode.Tag, UnitOperationBase), False, False)
    DeleteNodeForUnitOperation(DirectCast(oNode.Tag, UnitOperationBase))
  End Sub

  Public Sub DeleteLink(ByVal oLink As Lassalle.Flow.Link)
    ' Links are created from a unit's own pin by ConnectNode, so Org is a pin whose Parent is the
    ' icon tagged with that unit.
    Dim oNode = oLink.Org
    If oNode IsNot Nothing Then
      Dim uo = TryCast(TryCast(oNode.Parent, Node).Tag, UnitOperationBase)
      ' The pin's tag is a ConnectionPosition; its numeric value identifies which of the unit's
      ' connections to drop.
      Dim pos = CType(oNode.Tag, Integer)
      ' Only the origin unit's side of the connection is removed here, then the scenario is marked
      ' as changed.
      uo.RemoveConnectionAt(pos)
      FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
    End If
    oLink.Remove()
  End Sub

  Public Sub DeleteAnnotation(ByVal oNode As Node)
    ' The annotation is removed from its manager, the diagram and AnnotationNodes, so all three
    ' stay in step.
    FlarenetApplication.Instance.CurrentCase.AnnoManager.RemoveAnnotation(DirectCast(oNode.Tag, Annotation))
    oNode.Remove()
    AnnotationNodes.Remove(oNode)
  End Sub


  ''' <summary>
  ''' Update node if the annotation position is moved to other scenario and object image is changed in a scenario.
  ''' </summary>
  ''' <param name="oNode">Node</param>
  ''' <remarks>Due to PR-22879.</remarks>
  Public Sub UpdateNodeShape(ByVal oNode As Node)
    ' Safe to call with Nothing; otherwise the node must be a top node tagged with a unit
    ' operation.
    If oNode Is Nothing Then
      Exit Sub
    End If
    ' Unlike drawing, this reuses the pin offsets already stored in ExtendedProperties rather than
    ' recomputing them with GetImageIndex.
    Dim uo = DirectCast(oNode.Tag, UnitOperationBase)

    'update Image
    UpdateNodeImage(oNode, uo)

    'update pin's location
    Dim connectionPositions As List(Of ConnectionPosition) = uo.GetAllConnectionPositions()
    ' Each pin is moved to match the icon's current rotation/flip; FindPin must find a pin for
    ' every position the unit reports.
    For Each pos In connectionPositions
      Dim pinNode As Node = Me.FindPin(oNode, pos)
      pinNode.Location = GetPinLocationAfterRotateAndFlip(oNode, pos)
    Next

    'update link(line)
    Me.ConnectNode(oNode)
  End Sub

  ''' <summary>
  ''' To update node image.
  ''' </summary>
  ''' <param name="oNode">Node</param>
  ''' <param name="uo">Unit Operation base</param>
  ''' <remarks>Due to PR-22879.</remarks>
  Private Sub UpdateNodeImage(ByVal oNode As Node, ByVal uo As UnitOperationBase)
    'First get the rotation and flipping information for the unit operation
    Dim rotationFlip As RotateFlipType = PFDMainForm.GetRotationFlipType(uo)
    'Then convert it to an image index
    oNode.ImageIndex = GetImageIndexForUnitOperation(uo, rotationFlip)
  End Sub

  ''' <summary>
  ''' fromPoint must be in screen coordinates, because pin locations are converted with
  ''' PointToScreen before measuring.
  ''' </summary>
  Public Function FindNearestAvailablePinNode(ByVal oNode As Node, ByVal fromPoint As Point) As Node
    ' A free pin is returned as is; a connected pin redirects the search to its icon, so a free
    ' sibling pin is picked instead.
    If IsPinNode(oNode) Then
      If Not IsPinNodeConnected(oNode) Then
        Return oNode
      End If

      Return FindNearestAvailablePinNode(oNode.Parent, fromPoint)
    End If

    ' For an icon, every free child pin is measured and the closest wins; labels fail IsPinNode
    ' and are skipped.
    If IsTopNode(oNode) Then
      Dim shortestDistance As Double = Double.MaxValue
      Dim nearestAvailablePinNode As Node = Nothing
      ' Loop through children but don't search the labels
      For Each childNode As Node In oNode.Children
        ' Free means the pin has no links at all, as tested by IsPinNodeConnected.
        If IsPinNode(childNode) AndAlso Not IsPinNodeConnected(childNode) Then
          ' We have a pin node...
          Dim pinNodeLocation As Point = AddFlow1.Parent.PointToScreen(New Point(CInt(childNode.Location.X), CInt(childNode.Location.Y)))

          ' Pythagoras
          Dim distance As Double = Math.Sqrt(Math.Pow(fromPoint.X - pinNodeLocation.X, 2) + Math.Pow(fromPoint.Y - pinNodeLocation.Y, 2))
          ' Strictly smaller, so among equally distant pins the first one in Children is kept.
          If distance < shortestDistance Then
            shortestDistance = distance
            nearestAvailablePinNode = childNode
          End If
        End If
      Next

      ' Nothing when every pin of the icon already has a link.
      Return nearestAvailablePinNode
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' A top node has no parent and is tagged with a unit operation, which excludes labels, pins and
  ''' annotations.
  ''' </summary>
  Public Shared Function IsTopNode(ByVal oNode As Node) As Boolean
    Return ((oNode IsNot Nothing) AndAlso (oNode.Parent Is Nothing) AndAlso (TypeOf oNode.Tag Is UnitOperationBase))
  End Function

  '''<summary>
  ''' Determines if the given node is the name label of a unit operation.
  ''' </summary>
  ''' <param name="oNode">The node to be tested.</param>
  ''' <returns>true if the node is the name label of a unit operation, otherwise false.</returns>
  ''' <remarks></remarks>
  Public Shared Function IsLabelNode(ByVal oNode As Node) As Boolean
    ' A label is a node tagged with the string "NodeName" whose parent is tagged with a unit
    ' operation.
    Return ((oNode IsNot Nothing) AndAlso (oNode.Tag IsNot Nothing) AndAlso (oNode.Tag.Equals("NodeName"))) AndAlso TypeOf oNode.Parent.Tag Is UnitOperationBase
  End Function

  Public Shared Function IsAnnotation(ByVal oNode As Node) As Boolean
    ' Annotations are parentless nodes tagged with an Annotation.
    Return ((oNode IsNot Nothing) AndAlso (oNode.Parent Is Nothing) AndAlso (TypeOf oNode.Tag Is Annotation))
  End Function

  Public Shared Function IsPinNode(ByVal oNode As Node) As Boolean
    ' A pin needs a parent and a tag whose exact runtime type is ConnectionPosition.
    Return ((oNode IsNot Nothing) AndAlso (oNode.Parent IsNot Nothing) AndAlso (oNode.Tag IsNot Nothing) AndAlso (oNode.Tag.GetType().Equals(GetType(ConnectionPosition))))
  End Function

  Public Shared Function GetTopNode(ByVal oNode As Node) As Node
    ' IIf evaluates both branches, so oNode.Parent is read even for a top node; for a label or pin
    ' this returns the owning icon.
    Return CType(IIf(IsTopNode(oNode), oNode, oNode.Parent), Node)
  End Function


  ''' <summary>
  ''' The X zoom stands for the whole zoom, although ZoomAll can leave X and Y slightly different.
  ''' </summary>
  Public Property ZoomFactor() As Double
    Get
      Return AddFlow1.Zoom.X
    End Get
    Set(ByVal value As Double)
      ' A value equal to the current zoom is ignored, so no event is raised and nothing is saved.
      If (Math.Abs(value - Me.ZoomFactor) <= Double.Epsilon) Then
        Exit Property
      End If

      ' Values are clamped into the range PFDMainForm.ZoomMinimum to ZoomMaximum before being
      ' applied.
      If value > PFDMainForm.ZoomMaximum Then
        value = PFDMainForm.ZoomMaximum
      End If
      If value < PFDMainForm.ZoomMinimum Then
        value = PFDMainForm.ZoomMinimum
      End If

      ' The setter always applies the same factor to X and Y.
      AddFlow1.Zoom = New Lassalle.Flow.Zoom(CSng(value), CSng(value))

      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ZoomFactor"))

      ' Every effective zoom change is written to the current case so GoBackToLastStatus can
      ' restore it.
      SaveCurrentStatus()
    End Set
  End Property

  ''' <summary>
  ''' Zooms in or out by a fixed factor.
  ''' </summary>
  ''' <param name="isZoomOut">if true Then zoom out else zoom in</param>
  ''' <remarks></remarks>
  Public Sub Zoom(ByVal isZoomOut As Boolean)
    ' Each step multiplies the current zoom: from 1.0, zooming out gives 0.8 and zooming in gives
    ' 1.2, then 1.44, until clamped.
    If isZoomOut Then
      Me.Zoom(0.8)
    Else
      Me.Zoom(1.2)
    End If

  End Sub

  ''' <summary>
  ''' Zooms in by the given factor.
  ''' </summary>
  ''' <param name="factor">The factor by which the zoom value needs to be increased.</param>
  ''' <remarks></remarks>
  Public Sub Zoom(ByVal factor As Double)
    ' Relative zoom goes through ZoomTo and the ZoomFactor setter, so the clamping and saving
    ' apply.
    Me.ZoomTo(Me.ZoomFactor * factor)
  End Sub

  ''' <summary>
  ''' Zooms to the given factor.
  ''' </summary>
  ''' <param name="factor">The new zoom value.</param>
  ''' <remarks></remarks>
  Public Sub ZoomTo(ByVal factor As Double)
    ' Absolute zoom; the setter clamps and persists it.
    Me.ZoomFactor = factor
  End Sub
  ''' <summary>
  ''' Starts at 1 and is raised to 2 by the first ZoomAll that finds a node with text, so that block
  ''' runs at most once per manager.
  ''' </summary>
  Dim count As Integer = 1
  ''' <summary>
  ''' Fits the diagram to the view by stepping the zoom 1% at a time and using scroll-bar visibility
  ''' as the test of whether content overflows; an empty diagram is left untouched.
  ''' </summary>
  Public Sub ZoomAll()
    If AddFlow1.Nodes.Count <> 0 Then
      For Each flowNode As Node In AddFlow1.Nodes
        ' On the first run only, the first node with text has its DrawWidth set to 100 and
        ' straight back, leaving the stored value as it was.
        If (count = 1) Then
          If (flowNode.Text IsNot Nothing) Then
            Dim drawWidth As Integer = flowNode.DrawWidth
            flowNode.DrawWidth = 100
            flowNode.DrawWidth = drawWidth
            count += 1
            Exit For
          End If
        End If
      Next

      ' Scroll-bar mode is switched for the search and restored to WhenNecessary at the end.
      AddFlow1.ScrollbarsDisplayMode = ScrollbarsDisplayMode.Always
      If (AddFlow1.HorizontalScroll.Visible OrElse AddFlow1.VerticalScroll.Visible) Then
        ' ----------------------------------------------
        ' DIMINISH zoom
        ' ----------------------------------------------
        While (AddFlow1.HorizontalScroll.Visible OrElse AddFlow1.VerticalScroll.Visible)
          ' Shrinks by 1% per pass until neither scroll bar is visible; from zoom 1.0 two passes
          ' give about 0.98.
          AddFlow1.Zoom = New Lassalle.Flow.Zoom(AddFlow1.Zoom.X * 0.99, AddFlow1.Zoom.Y * 0.99)
        End While
      Else
        Dim flag = False
        If (Not AddFlow1.HorizontalScroll.Visible AndAlso Not AddFlow1.VerticalScroll.Visible) Then
          ' Trial step: grow by 1% and undo it if a scroll bar appears; the flag then prevents the
          ' growth loop below.
          AddFlow1.Zoom = New Lassalle.Flow.Zoom(AddFlow1.Zoom.X * 1.01, AddFlow1.Zoom.Y * 1.01)
          If AddFlow1.HorizontalScroll.Visible Then
            AddFlow1.Zoom = New Lassalle.Flow.Zoom(AddFlow1.Zoom.X / 1.01, AddFlow1.Zoom.Y / 1.01)
            flag = True
          End If

          If AddFlow1.VerticalScroll.Visible Then
            AddFlow1.Zoom = New Lassalle.Flow.Zoom(AddFlow1.Zoom.X / 1.01, AddFlow1.Zoom.Y / 1.01)
            flag = True
          End If
        End If

        ' ----------------------------------------------
        ' AUGMENT zoom
        ' ----------------------------------------------
        If (Not flag) Then
          ' Grows by 1% per pass until a scroll bar appears, so the loop ends as soon as content
          ' overflows on either axis.
          While (Not AddFlow1.HorizontalScroll.Visible AndAlso Not AddFlow1.VerticalScroll.Visible)
            AddFlow1.Zoom = New Lassalle.Flow.Zoom(AddFlow1.Zoom.X * 1.01, AddFlow1.Zoom.Y * 1.01)
          End While

          'Horizontal Scroll bar
          If (AddFlow1.HorizontalScroll.Visible) Then
            ' Backs off only the axis whose scroll bar appeared, which can leave the X and Y zoom
            ' unequal.
            AddFlow1.Zoom = New Lassalle.Flow.Zoom(AddFlow1.Zoom.X / 1.01, AddFlow1.Zoom.Y)
          End If

          'Vertical Scroll bar
          If (AddFlow1.VerticalScroll.Visible) Then
            AddFlow1.Zoom = New Lassalle.Flow.Zoom(AddFlow1.Zoom.X, AddFlow1.Zoom.Y / 1.01)
          End If
        End If
      End If

      ' Afterwards listeners are told about the new zoom and it is saved, as the ZoomFactor setter
      ' does.
      AddFlow1.ScrollbarsDisplayMode = ScrollbarsDisplayMode.WhenNecessary

      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ZoomFactor"))
      SaveCurrentStatus()
    End If
  End Sub

  ''' <summary>
  ''' Attached to AddFlow1.Scroll in the constructor and also called from SaveCurrentStatus.
  ''' </summary>
  Public Sub ScrollChanged()
    Me._Scroll_X = Me.AddFlow1.ScrollPosition.X
    Me._Scroll_Y = Me.AddFlow1.ScrollPosition.Y
  End Sub

  ''' <summary>
  ''' Holds the nodes collection
  ''' </summary>
  ''' <remarks></remarks>
  Private m_PipeNodes As IList(Of Node)
  Private m_UnitOperationNodes As IList(Of Node)
  Private m_LabelNodes As IList(Of Node)

  Private m_PinNodes As IList(Of Node)
  Private m_AnnotationNodes As IList(Of Node)

  Friend ReadOnly Property PipeNodes() As IList(Of Node)
    Get
      Return m_PipeNodes
    End Get
  End Property

  Friend ReadOnly Property UnitOperationNodes() As IList(Of Node)
    Get
      Return m_UnitOperationNodes
    End Get
  End Property

  Friend ReadOnly Property LabelNodes() As IList(Of Node)
    Get
      Return m_LabelNodes
    End Get
  End Property

  Friend ReadOnly Property PinNodes() As IList(Of Node)
    Get
      Return m_PinNodes
    End Get
  End Property

  Friend ReadOnly Property AnnotationNodes() As IList(Of Node)
    Get
      Return m_AnnotationNodes
    End Get
  End Property

  ''' <summary>
  ''' Resizes every pin recorded in PinNodes; pins of deleted nodes may still be in that list.
  ''' </summary>
  Friend WriteOnly Property ShowBigPins() As Boolean
    Set(ByVal value As Boolean)
      ' IIf returns Object, hence the cast back to SizeF.
      Dim pinSize = CType(IIf(value, bigPinSize, normalPinSize), SizeF)
      For Each pin As Node In Me.PinNodes
        pin.Size = pinSize
      Next
    End Set
  End Property

  ''' <summary>
  ''' Stores exactly two values, X then Y, which GoBackToLastStatus reads back by index.
  ''' </summary>
  Private Sub SaveCurrentStatus()
    Dim zoomScale As List(Of Single) = New List(Of Single)()
    zoomScale.Add(AddFlow1.Zoom.X)
    zoomScale.Add(AddFlow1.Zoom.Y)

    Me.ScrollChanged()
    ' The scroll cache is refreshed as part of saving, though only the zoom is stored on the case.
    FlarenetApplication.Instance.CurrentCase.Zooming = zoomScale
  End Sub

  'Back to last status
  Private Sub GoBackToLastStatus()
    ' Without a current case or saved zoom nothing is restored and the control keeps its existing
    ' zoom.
    If FlarenetApplication.Instance.CurrentCase IsNot Nothing Then
      If FlarenetApplication.Instance.CurrentCase.Zooming IsNot Nothing Then
        ' Assumes Zooming holds at least two entries, as SaveCurrentStatus writes.
        AddFlow1.Zoom = New Lassalle.Flow.Zoom(FlarenetApplication.Instance.CurrentCase.Zooming(0), FlarenetApplication.Instance.CurrentCase.Zooming(1))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ZoomFactor"))
      End If

    End If
  End Sub


  ''' <summary>
  ''' Change all links in the diagram to the given line style
  ''' </summary>
  ''' <param name="ls"></param>
  ''' <remarks></remarks>
  Public Sub ChangeLinkStyles(ByVal ls As Lassalle.Flow.LineStyle)
    ' Only links are changed; nodes in Items are skipped by the TryCast.
    For Each oItem As Lassalle.Flow.Item In AddFlow1.Items
      Dim oLink As Lassalle.Flow.Link = TryCast(oItem, Lassalle.Flow.Link)

      If oLink IsNot Nothing Then
        oLink.Line.Style = ls
        ' Switching to straight lines discards any intermediate bend points of the link.
        If ls = LineStyle.StraightLine Then
          oLink.Points.Clear()
        End If
      End If
    Next
    ' Also sets the default so links created afterwards use the same style.
    AddFlow1.DefLinkProp.Line.Style = ls
  End Sub

  ''' <summary>
  ''' Holds the Array of unit
  ''' </summary>
  ''' <remarks></remarks>
  Friend m_unitArray() As String

  ''' <summary>
  ''' Appends the preferred unit in parentheses to a variable name taken from m_unitArray. Example:
  ''' if GetUnitString returns "kPa" for "Pressure", the result is "Pressure(kPa)". Entries 0, 16 to
  ''' 19 and 21, and any unknown text, come back unchanged.
  ''' </summary>
  Public Function GetTextLabelWithUnit(ByVal text As String) As String
    Dim labelText As String = text
    Dim unit As Common.en_Units = FlarenetApplication.Instance.GetPreferences.Units
    Dim unitStr As String = String.Empty

    'get strings for unit
    Select Case text
      ' Matching is against the text of each array entry, so the array order set in the
      ' constructor decides which unit applies.
      Case m_unitArray(1)
        'Energy Flow
        unitStr = XmlUtility.GetUnitString(unit, "Energy")

      Case m_unitArray(2)
        'Length
        unitStr = XmlUtility.GetUnitString(unit, "Length")

      Case m_unitArray(3)
        'Mach Number
        unitStr = XmlUtility.GetUnitString(unit, "MachNo")

      Case m_unitArray(4)
        'Mass flow
        unitStr = XmlUtility.GetUnitString(unit, "MassFlow")

      Case m_unitArray(5)
        'Mol.Wt.
        unitStr = XmlUtility.GetUnitString(unit, "MolWt")

      Case m_unitArray(6)
        'Molar Flow
        unitStr = XmlUtility.GetUnitString(unit, "MolarFlow")

      Case m_unitArray(7)
        'Noise
        unitStr = XmlUtility.GetUnitString(unit, "Noise")

      Case m_unitArray(8)
        'Nominal Diameter
        unitStr = XmlUtility.GetUnitString(unit, "NomDiameter")

      Case m_unitArray(9)
        'Pressure
        unitStr = XmlUtility.GetUnitString(unit, "Pressure")

      Case m_unitArray(10)
        'Rho V2
        unitStr = XmlUtility.GetUnitString(unit, "RVS")

      Case m_unitArray(11)
        'Temperature
        unitStr = XmlUtility.GetUnitString(unit, "Temperature")

      Case m_unitArray(12)
        'Vapour Fraction
        unitStr = XmlUtility.GetUnitString(unit, "VapourFraction")

      Case m_unitArray(13)
        'Velocity
        unitStr = XmlUtility.GetUnitString(unit, "Velocity")

      Case m_unitArray(14)
        'Velocity(Liq)
        unitStr = XmlUtility.GetUnitString(unit, "Velocity")

      Case m_unitArray(15)
        'Velocity(Vap)
        unitStr = XmlUtility.GetUnitString(unit, "Velocity")

      ' For MABP Approach the suffix is the current culture's percent symbol rather than a
      ' configured unit.
      Case m_unitArray(20)
        'MABP Approach
        unitStr = Globalization.CultureInfo.CurrentCulture.NumberFormat.PercentSymbol

      Case m_unitArray(22)
        'Stagnation Energy
        unitStr = XmlUtility.GetUnitString(unit, "Energy")

      Case m_unitArray(23)
        'Mass Flow Used
        unitStr = XmlUtility.GetUnitString(unit, "MassFlow")

      Case m_unitArray(24)
        'MABP
        unitStr = XmlUtility.GetUnitString(unit, "Pressure")

      Case m_unitArray(25)
        'Sound Power Level
        unitStr = XmlUtility.GetUnitString(unit, "Noise")
    End Select

    ' No parentheses are added when no unit string is found.
    If Not String.IsNullOrEmpty(unitStr) Then
      labelText = labelText & "(" & unitStr & ")"
    End If

    Return labelText
  End Function

  ''' <summary>
  ''' Same mapping as GetTextLabelWithUnit but returns just the unit string, or an empty string when
  ''' the text matches nothing.
  ''' </summary>
  Public Function GetUnitStringByLabelName(ByVal text As String) As String
    Dim unit As Common.en_Units = FlarenetApplication.Instance.GetPreferences.Units
    Dim unitStr As String = String.Empty

    Select Case text
      Case m_unitArray(1)
        unitStr = XmlUtility.GetUnitString(unit, "Energy")

      Case m_unitArray(2)
        unitStr = XmlUtility.GetUnitString(unit, "Length")

      Case m_unitArray(3)
        unitStr = XmlUtility.GetUnitString(unit, "MachNo")

      Case m_unitArray(4)
        unitStr = XmlUtility.GetUnitString(unit, "MassFlow")

      Case m_unitArray(5)
        unitStr = XmlUtility.GetUnitString(unit, "MolWt")

      Case m_unitArray(6)
        unitStr = XmlUtility.GetUnitString(unit, "MolarFlow")

      Case m_unitArray(7)
        unitStr = XmlUtility.GetUnitString(unit, "Noise")

      Case m_unitArray(8)
        unitStr = XmlUtility.GetUnitString(unit, "NomDiameter")

      Case m_unitArray(9)
        unitStr = XmlUtility.GetUnitString(unit, "Pressure")

      Case m_unitArray(10)
        unitStr = XmlUtility.GetUnitString(unit, "RVS")

      Case m_unitArray(11)
        unitStr = XmlUtility.GetUnitString(unit, "Temperature")

      Case m_unitArray(12)
        unitStr = XmlUtility.GetUnitString(unit, "VapourFraction")

      Case m_unitArray(13)
        unitStr = XmlUtility.GetUnitString(unit, "Velocity")

      Case m_unitArray(14)
        unitStr = XmlUtility.GetUnitString(unit, "Velocity")

      Case m_unitArray(15)
        unitStr = XmlUtility.GetUnitString(unit, "Velocity")

      Case m_unitArray(20)
        unitStr = Globalization.CultureInfo.CurrentCulture.NumberFormat.PercentSymbol

      Case m_unitArray(22)
        unitStr = XmlUtility.GetUnitString(unit, "Energy")

      Case m_unitArray(23)
        unitStr = XmlUtility.GetUnitString(unit, "MassFlow")

      Case m_unitArray(24)
        unitStr = XmlUtility.GetUnitString(unit, "Pressure")

      Case m_unitArray(25)
        unitStr = XmlUtility.GetUnitString(unit, "Noise")
    End Select

    Return unitStr
  End Function

  ''' <summary>
  ''' Based on the PFD options for units selection, make sure that label text for all objects in the diagram is updated accordingly
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub RefreshTextForUnitOperationWithoutLabel()
    ' Clears result lines from separators, tees, orifice plates and flare tips by passing Nothing
    ' for both text parts, leaving the name in label and tooltip.
    If FlarenetApplication.Instance.CurrentCase IsNot Nothing Then

      For Each fs In FlarenetApplication.Instance.GetUnitOps().OfType(Of HorizontalSeparator)()
        Me.UpdateNodeTextForUnitOperation(fs, Nothing, Nothing)
      Next

      For Each fs In FlarenetApplication.Instance.GetUnitOps().OfType(Of VerticalSeparator)()
        Me.UpdateNodeTextForUnitOperation(fs, Nothing, Nothing)
      Next

      For Each fs In FlarenetApplication.Instance.GetUnitOps().OfType(Of Tee)()
        Me.UpdateNodeTextForUnitOperation(fs, Nothing, Nothing)
      Next

      For Each fs In FlarenetApplication.Instance.GetUnitOps().OfType(Of OrificePlate)()
        Me.UpdateNodeTextForUnitOperation(fs, Nothing, Nothing)
      Next

      For Each fs In FlarenetApplication.Instance.GetUnitOps().OfType(Of FlareTip)()
        Me.UpdateNodeTextForUnitOperation(fs, Nothing, Nothing)
      Next

    End If
  End Sub

  ''' <summary>
  ''' For each pipe and each source, builds two multi-line texts: the selected variable names and
  ''' their formatted values, one line per selected name, then passes both to
  ''' UpdateNodeTextForUnitOperation. Names are compared with m_unitArray ignoring case.
  ''' </summary>
  Public Sub RefreshTextForUnitOperationByLabel(ByVal units As ObservableCollection(Of String))
    If FlarenetApplication.Instance.CurrentCase IsNot Nothing Then
      Dim unit As Common.en_Units = FlarenetApplication.Instance.GetPreferences.Units
      ' A value that cannot be produced, or a name matching no entry, shows as "n/a".
      Dim emptyData As String = "n/a"
      Dim strData As String = String.Empty
      Dim selectedVariable As String = String.Empty

      For Each pipeOp In FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe)()
        Dim formatStr = String.Empty
        strData = String.Empty
        selectedVariable = String.Empty
        ' Example for units Pressure then Length: selectedVariable becomes "Pressure" CRLF
        ' "Length" and strData the pressure pair CRLF the length; combined entries such as
        ' Pres./Temp add two value lines for one name.
        For Each unitText In units
          ' A line break goes before every value after the first, so strData has no leading or
          ' trailing break.
          If Not String.IsNullOrEmpty(strData) Then
            strData &= vbCrLf
          End If

          If String.IsNullOrEmpty(selectedVariable) Then
            selectedVariable = unitText
          Else
            selectedVariable = selectedVariable & vbCrLf & unitText
          End If

          formatStr = String.Empty
          ' None produces an empty value, which is then shown as "n/a".
          If String.Compare(unitText, m_unitArray(0), True) = 0 Then
            formatStr = String.Empty

          ElseIf String.Compare(unitText, m_unitArray(1), True) = 0 Then
            'Energy Flow
            formatStr = FormatFraction(pipeOp.ResObj.Energy(0).GetValue(unit), pipeOp.ResObj.Energy(1).GetValue(unit), "Result", "Energy")

          ElseIf String.Compare(unitText, m_unitArray(2), True) = 0 Then
            'Length
            formatStr = FormatFraction(pipeOp.Length.GetValue(unit), "Pipe", "Length")

          ElseIf String.Compare(unitText, m_unitArray(3), True) = 0 Then
            'Mach Number
            formatStr = FormatFraction(pipeOp.ResObj.MachNo(0).GetValue(unit), pipeOp.ResObj.MachNo(1).GetValue(unit), "Result", "MachNo")

          ElseIf String.Compare(unitText, m_unitArray(4), True) = 0 Then
            'Mass flow
            formatStr = FormatFraction(pipeOp.ResObj.MassFlow.GetValue(unit), "SourceData", "MassFlow")

          ElseIf String.Compare(unitText, m_unitArray(5), True) = 0 Then
            'Mol.Wt.
            formatStr = FormatFraction(pipeOp.ResObj.MolWt.GetValue(unit), "Result", "MolWt")

          ElseIf String.Compare(unitText, m_unitArray(6), True) = 0 Then
            'Molar Flow
            formatStr = FormatFraction(pipeOp.ResObj.MolarFlow.GetValue(unit), "Result", "MolarFlow")

          ElseIf String.Compare(unitText, m_unitArray(7), True) = 0 Then
            'Noise
            formatStr = FormatFraction(pipeOp.ResObj.Noise.GetValue(unit), "Result", "Noise")

          ElseIf String.Compare(unitText, m_unitArray(8), True) = 0 Then
            'Nominal Diameter
            formatStr = pipeOp.NominalDiameter

          ElseIf String.Compare(unitText, m_unitArray(9), True) = 0 Then
            'Pressure
            formatStr = FormatFraction(pipeOp.ResObj.Pressure(0).GetValue(unit), pipeOp.ResObj.Pressure(1).GetValue(unit), "Result", "PresProp")

          ElseIf String.Compare(unitText, m_unitArray(10), True) = 0 Then
            'Rho V2
            formatStr = FormatFraction(pipeOp.ResObj.RhoV2(0).GetValue(unit), pipeOp.ResObj.RhoV2(1).GetValue(unit), "Result", "RhoV2")

          ElseIf String.Compare(unitText, m_unitArray(11), True) = 0 Then
            'Temperature
            formatStr = FormatFraction(pipeOp.ResObj.Temperature(0).GetValue(unit), pipeOp.ResObj.Temperature(1).GetValue(unit), "Result", "Temperature")

          ElseIf String.Compare(unitText, m_unitArray(12), True) = 0 Then
            'Vapour Fraction
            formatStr = FormatFraction(pipeOp.ResObj.VapourFraction(0).GetValue(unit), pipeOp.ResObj.VapourFraction(1).GetValue(unit), "Result", "VapourFraction")

          ElseIf String.Compare(unitText, m_unitArray(13), True) = 0 Then
            'Velocity
            formatStr = FormatFraction(pipeOp.ResObj.Velocity(0).GetValue(unit), pipeOp.ResObj.Velocity(1).GetValue(unit), "Result", "Velocity")

          ElseIf String.Compare(unitText, m_unitArray(14), True) = 0 Then
            'Velocity(Liq)
            formatStr = FormatFraction(pipeOp.ResObj.VelLiq(0).GetValue(unit), pipeOp.ResObj.VelLiq(1).GetValue(unit), "Result", "VelLiq")

          ElseIf String.Compare(unitText, m_unitArray(15), True) = 0 Then
            'Velocity(Vap)
            formatStr = FormatFraction(pipeOp.ResObj.VelVap(0).GetValue(unit), pipeOp.ResObj.VelVap(1).GetValue(unit), "Result", "VelVap")

          ElseIf String.Compare(unitText, m_unitArray(16), True) = 0 Then
            'Pres / Mass Flow
            formatStr = FormatFraction(pipeOp.ResObj.Pressure(0).GetValue(unit), pipeOp.ResObj.Pressure(1).GetValue(unit), "Result", "PresProp") & vbCrLf &
              FormatFraction(pipeOp.ResObj.MassFlow.GetValue(unit), "Result", "MassFlow")

          ElseIf String.Compare(unitText, m_unitArray(17), True) = 0 Then
            'Pres / Temp
            formatStr = FormatFraction(pipeOp.ResObj.Pressure(0).GetValue(unit), pipeOp.ResObj.Pressure(1).GetValue(unit), "Result", "PresProp") & vbCrLf &
              FormatFraction(pipeOp.ResObj.Temperature(0).GetValue(unit), pipeOp.ResObj.Temperature(1).GetValue(unit), "Result", "Temperature")

          ElseIf String.Compare(unitText, m_unitArray(18), True) = 0 Then
            'Pres / Mach No.
            formatStr = FormatFraction(pipeOp.ResObj.Pressure(0).GetValue(unit), pipeOp.ResObj.Pressure(1).GetValue(unit), "Result", "PresProp") & vbCrLf &
              FormatFraction(pipeOp.ResObj.MachNo(0).GetValue(unit), pipeOp.ResObj.MachNo(1).GetValue(unit), "Result", "MachNo")

          ElseIf String.Compare(unitText, m_unitArray(19), True) = 0 Then
            'Length / Nominal Diameter ratio
            formatStr = FormatFraction(pipeOp.Length.GetValue(unit), "Pipe", "Length") & vbCrLf & pipeOp.NominalDiameter

          ElseIf String.Compare(unitText, m_unitArray(20), True) = 0 Then
            'MABP Approach
            formatStr = String.Empty

          ElseIf String.Compare(unitText, m_unitArray(21), True) = 0 Then
            'Mass Flow / Rated Flow
            formatStr = FormatFraction(pipeOp.ResObj.MassFlow.GetValue(unit), pipeOp.ResObj.RatedFlow.GetValue(unit), "Result", "MassFlow")

          ElseIf String.Compare(unitText, m_unitArray(22), True) = 0 Then
            'Stagnation Energy
            formatStr = FormatFraction(GetValue(pipeOp.ResObj.EnthalpyEnergy(0), Common.en_UnitEnum.EnergyPerUnitTime, unit), GetValue(pipeOp.ResObj.EnthalpyEnergy(1), Common.en_UnitEnum.EnergyPerUnitTime, unit), "Result", "EnthalpyEnergy")

          ElseIf String.Compare(unitText, m_unitArray(23), True) = 0 Then
            'Mass Flow Used
            formatStr = FormatFraction(pipeOp.MassFlowUsed.GetValue(unit), "Result", "MassFlow")

          ElseIf String.Compare(unitText, m_unitArray(24), True) = 0 Then
            'MABP
            ' Not valid for pipe units
            formatStr = String.Empty

          ElseIf String.Compare(unitText, m_unitArray(25), True) = 0 Then
            'Sound Power Level
            formatStr = FormatFraction(pipeOp.ResObj.SPL(0).GetValue(unit), pipeOp.ResObj.SPL(1).GetValue(unit), "Result", "SoundPowerLevel")

          End If

          ' Empty results, including entries that do not apply to pipes such as MABP, become
          ' "n/a".
          If String.IsNullOrEmpty(formatStr) Then
            strData = strData & emptyData
          Else
            strData &= formatStr
          End If
        Next

        ' The pipe's tooltip gets name, variable names and values; its label gets name and values.
        Me.UpdateNodeTextForUnitOperation(pipeOp, selectedVariable, strData)
      Next

      ' Sources use their own SrcData, which holds single values where pipes have pairs, so
      ' several entries format one value or repeat it.
      For Each su In FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)()
        Dim formatStr = String.Empty
        strData = String.Empty
        selectedVariable = String.Empty
        For Each unitText In units
          If Not String.IsNullOrEmpty(strData) Then
            strData &= vbCrLf
          End If

          If String.IsNullOrEmpty(selectedVariable) Then
            selectedVariable = unitText
          Else
            selectedVariable = selectedVariable & vbCrLf & unitText
          End If

          formatStr = String.Empty
          If String.Compare(unitText, m_unitArray(0), True) = 0 Then
            formatStr = String.Empty

          ElseIf String.Compare(unitText, m_unitArray(1), True) = 0 Then
            'Energy Flow
            Dim energy As Double = su.SrcData.Energy.GetValue(unit)
            ' Energy is passed as both halves of the pair, so a known value appears twice as "a /
            ' a".
            formatStr = FormatFraction(energy, energy, "SourceData", "Energy")

          ElseIf String.Compare(unitText, m_unitArray(2), True) = 0 Then
            'Length
            ' Not valid for source operations
            formatStr = String.Empty

          ElseIf String.Compare(unitText, m_unitArray(3), True) = 0 Then
            'Mach Number
            If (su.GetConnectionInfoByPosition(ConnectionPosition.Left) IsNot Nothing) Then
              ' The Mach number is shown only when the source has a Left connection; otherwise it
              ' stays empty and shows as "n/a".
              formatStr = FormatFraction(GetValue(su.SrcData.MachNo, Common.en_UnitEnum.None, unit), "Result", "MachNo")
            End If

          ElseIf String.Compare(unitText, m_unitArray(4), True) = 0 Then
            'Mass flow
            formatStr = FormatFraction(su.SrcData.MassFlow.GetValue(unit), "SourceData", "MassFlow")

          ElseIf String.Compare(unitText, m_unitArray(5), True) = 0 Then
            'Mol.Wt.
            Dim molWt As Double
            ' A source with no connections shows 0 rather than "n/a"; otherwise the value comes
            ' from the pipe on the first connected connection.
            If (su.GetAllConnectedConnections().Count = 0) Then
              molWt = 0
            Else
              molWt = DirectCast(su.GetAllConnectedConnections()(0).ParentUnitOperation, Pipe).ResObj.MolWt.GetValue(unit)
            End If
            formatStr = FormatFraction(molWt, "Result", "MolWt")

          ElseIf String.Compare(unitText, m_unitArray(6), True) = 0 Then
            'Molar Flow
            Dim molarFlow As Double
            If (su.GetAllConnectedConnections().Count = 0) Then
              molarFlow = 0
            Else
              molarFlow = DirectCast(su.GetAllConnectedConnections()(0).ParentUnitOperation, Pipe).ResObj.MolarFlow.GetValue(unit)
            End If
            formatStr = FormatFraction(molarFlow, "Result", "MolarFlow")

          ElseIf String.Compare(unitText, m_unitArray(7), True) = 0 Then
            'Noise
            ' Not valid for source operations
            formatStr = String.Empty

          ElseIf String.Compare(unitText, m_unitArray(8), True) = 0 Then
            'Nominal Diameter
            ' Not valid for source operations
            formatStr = String.Empty

          ElseIf String.Compare(unitText, m_unitArray(9), True) = 0 Then
            'Pressure
            formatStr = FormatFraction(GetValue(su.SrcData.Pressure(0), Common.en_UnitEnum.pressure, unit), "SourceData", "InletPressure") & " / " &
              FormatFraction(GetValue(su.SrcData.Pressure(1), Common.en_UnitEnum.pressure, unit), "SourceData", "PresCalc")

          ElseIf String.Compare(unitText, m_unitArray(10), True) = 0 Then
            'Rho V2
            ' Not valid for source operations
            formatStr = String.Empty

          ElseIf String.Compare(unitText, m_unitArray(11), True) = 0 Then
            'Temperature
            formatStr = FormatFraction(su.SrcData.Tempincalc.GetValue(unit), su.SrcData.TempCalc.GetValue(unit), "SourceData", "TempCalc")

          ElseIf String.Compare(unitText, m_unitArray(12), True) = 0 Then
            'Vapour Fraction
            formatStr = FormatFraction(su.SrcData.VfCalc, "SourceData", "VfCalc")

          ElseIf String.Compare(unitText, m_unitArray(13), True) = 0 Then
            'Velocity
            formatStr = FormatFraction(su.SrcData.InletVelocity.GetValue(unit), su.SrcData.VelCalc.GetValue(unit), "SourceData", "VelCalc")

          ElseIf String.Compare(unitText, m_unitArray(14), True) = 0 Then
            'Velocity(Liq)
            ' Not valid for source operations
            formatStr = String.Empty

          ElseIf String.Compare(unitText, m_unitArray(15), True) = 0 Then
            'Velocity(Vap)
            ' Not valid for source operations
            formatStr = String.Empty

          ElseIf String.Compare(unitText, m_unitArray(16), True) = 0 Then
            'Pres / Mass Flow
            formatStr = FormatFraction(GetValue(su.SrcData.Pressure(0), Common.en_UnitEnum.pressure, unit), GetValue(su.SrcData.Pressure(1), Common.en_UnitEnum.pressure, unit), "SourceData", "PresCalc") &
              vbCrLf & FormatFraction(su.SrcData.MassFlow.GetValue(unit), "SourceData", "MassFlow")

          ElseIf String.Compare(unitText, m_unitArray(17), True) = 0 Then
            'Pres / Temp
            formatStr = FormatFraction(GetValue(su.SrcData.Pressure(0), Common.en_UnitEnum.pressure, unit), GetValue(su.SrcData.Pressure(1), Common.en_UnitEnum.pressure, unit), "SourceData", "InletPressure") &
              vbCrLf & FormatFraction(su.SrcData.Tempincalc.GetValue(unit), su.SrcData.TempCalc.GetValue(unit), "SourceData", "Tempincalc")

          ElseIf String.Compare(unitText, m_unitArray(18), True) = 0 Then
            'Pres / Mach No.
            formatStr = FormatFraction(GetValue(su.SrcData.Pressure(0), Common.en_UnitEnum.pressure, unit), GetValue(su.SrcData.Pressure(1), Common.en_UnitEnum.pressure, unit), "Result", "PresProp") &
              vbCrLf & FormatFraction(GetValue(su.SrcData.MachNo, Common.en_UnitEnum.None, unit), "Result", "MachNo")

          ElseIf String.Compare(unitText, m_unitArray(19), True) = 0 Then
            'Length / Nominal Diameter ratio
            ' Not valid for source operations
            formatStr = String.Empty

          ElseIf String.Compare(unitText, m_unitArray(20), True) = 0 Then
            'MABP Approach
            Dim ma = DoubleSimVar.Unknown
            ' The MABP approach is the calculated pressure above atmospheric as a percentage of
            ' the allowed pressure above atmospheric. Example: calculated 150, atmospheric 100,
            ' allowed 200 gives (50 / 100) x 100 = 50.
            If ((su.SrcData.PresCalc.GetValue(unit) <> DoubleSimVar.Unknown)) Then
              Dim patm = FlarenetApplication.Instance.CurrentCase.CurrentSolver.AtmosphericPressure.GetValue(unit)
              ma = ((su.SrcData.PresCalc.GetValue(unit) - patm) / (su.SrcData.PresAllow.GetValue(unit) - patm)) * 100.0
            End If
            ' When the calculated pressure is Unknown, ma stays Unknown and FormatFraction prints
            ' "n/a".
            formatStr = FormatFraction(ma, "SourceData", "PresAllow")

          ElseIf String.Compare(unitText, m_unitArray(21), True) = 0 Then
            'Mass Flow / Rated Flow
            ' Not valid for source operations
            formatStr = String.Empty

          ElseIf String.Compare(unitText, m_unitArray(22), True) = 0 Then
            'Stagnation Energy
            formatStr = FormatFraction(su.SrcData.Energy.GetValue(unit), su.SrcData.Energy.GetValue(unit), "SourceData", "Energy")

          ElseIf String.Compare(unitText, m_unitArray(23), True) = 0 Then
            'Mass Flow Used
            formatStr = FormatFraction(su.MassFlowUsed.GetValue(unit), "SourceData", "MassFlow")

          ElseIf String.Compare(unitText, m_unitArray(24), True) = 0 Then
            'MABP
            formatStr = FormatFraction(su.SrcData.PresAllow.GetValue(unit), "SourceData", "PresAllow")

          ElseIf String.Compare(unitText, m_unitArray(25), True) = 0 Then
            'Sound Power Level
            formatStr = FormatFraction(su.SrcData.SPLCalc.GetValue(unit), "Result", "SoundPowerLevel")

          End If

          If String.IsNullOrEmpty(formatStr) Then
            strData = strData & emptyData
          Else
            strData &= formatStr
          End If
        Next
        ' Sources get the same label and tooltip treatment as pipes.
        Me.UpdateNodeTextForUnitOperation(su, selectedVariable, strData)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Converts a plain Double to the given unit system; used where SrcData or ResObj values are raw
  ''' doubles rather than objects with their own GetValue.
  ''' </summary>
  Public Function GetValue(ByVal value As Double, ByVal type As Common.en_UnitEnum, ByVal specunit As Common.en_Units) As Double
    Return Common.GetValueInUnit(value, type, specunit)
  End Function

  ''' <summary>
  ''' For each unit the label text is reset to the name first, then the preference font and colour
  ''' are applied.
  ''' </summary>
  Public Sub RefreshPFDFromPreferences(ByVal prefer As Preference)
    For Each uo In FlarenetApplication.Instance.GetUnitOps()
      UpdateNodeForUnitOperation(uo, Nothing)
      UpdateNodeFontForUnitOperation(uo, prefer)
    Next
  End Sub


  Private m_CopyObjects As IList(Of UnitOperationBase)
  Private m_CopySrcDataLookup As ILookup(Of Guid, KeyValuePair(Of Guid, SourceData))
  Private m_CopyConnectionInfo As Dictionary(Of UnitOperationBase, Dictionary(Of ConnectionPosition, ConnectionInfo))

  ''' <summary>
  ''' Only selected top nodes are copied; labels, pins and annotations in the selection are ignored.
  ''' Returns False and leaves nothing to paste when no unit is selected.
  ''' </summary>
  Public Function CopyObjects() As Boolean
    m_CopyObjects = New List(Of UnitOperationBase)()


    For Each iconNode In AddFlow1.SelectedItems.OfType(Of Node)().Where(AddressOf IsTopNode)
      m_CopyObjects.Add(DirectCast(iconNode.Tag, UnitOperationBase))
    Next

    If m_CopyObjects.Count <= 0 Then
      Return False
    End If

    ' Save source data for unit ops that are connected to each other
    Dim scenarios = FlarenetApplication.Instance.GetScenarios()
    ' Gathers, across all scenarios, every source-data entry whose id equals the UID of a copied
    ' unit, keeping the scenario's UID with it.
    Dim srcData = (From sc In scenarios
                   From id In sc.SourceDataIDs
                   Select New With {.Key = id, .UID = sc.UID, .Value = sc.GetSourceData(id)}).
      Where(Function(p) m_CopyObjects.Any(Function(q) q.UID = p.Key))
    ' Values are cloned at copy time, so later edits to the originals do not change what is
    ' pasted; the lookup is keyed by unit UID and yields (scenario UID, SourceData) pairs.
    m_CopySrcDataLookup = (From p In srcData
                           Select New With {.Key = p.Key, .UID = p.UID, .Value = p.Value.Clone()}).
      ToLookup(Function(p) p.Key, Function(p) New KeyValuePair(Of Guid, SourceData)(p.UID, DirectCast(p.Value, SourceData)))

    ' Save PFD connection info
    SetConnectionInfo(m_CopyObjects)
    ' Connection dictionaries are snapshotted now, so paste rewires the units as they were
    ' connected when copied.
    Return True
  End Function

  ''' <summary>
  ''' True only after a CopyObjects call that found at least one selected unit.
  ''' </summary>
  Public ReadOnly Property CanPasteObjects() As Boolean
    Get
      Return m_CopyObjects IsNot Nothing AndAlso m_CopyObjects.Count > 0
    End Get
  End Property
  ''' <summary>
  ''' Requires CopyObjects to have run first, since m_CopyObjects is Nothing until then.
  ''' </summary>
  Public Sub PasteObjects(ByVal cursorPosition As Point)
    If m_CopyObjects.Count <= 0 Then
      Exit Sub
    End If

    Dim positionPoint As PointF
    Dim drawnObjects = New List(Of Node)
    Dim uo As UnitOperationBase = Nothing
    Dim transferUOs As Dictionary(Of UnitOperationBase, UnitOperationBase) = New Dictionary(Of UnitOperationBase, UnitOperationBase)()
    ' Positions for all copies are worked out up front so their relative layout is kept around the
    ' cursor.
    Dim osPosition = Me.GetUOPositions(m_CopyObjects, cursorPosition)

    For Each copyUo In m_CopyObjects
      ' A fresh unit of the same runtime type is created for each copied one and then filled with
      ' CopyFrom.
      uo = FlarenetApplication.Instance.CreateNewUnitOperationObject(Me, copyUo.GetType(), False, True)
      Dim bNameExists As Boolean

      ' CopyFrom receives True only when no existing unit has that name.
      bNameExists = NameExists(copyUo.Name)
      ' Every copied object has an entry, because GetUOPositions builds one per item of the same
      ' list.
      positionPoint = osPosition(copyUo)

      uo.CopyFrom(copyUo, Not (bNameExists))

      ' Save the new source data if the object is a source
      If Me.m_CopySrcDataLookup IsNot Nothing Then
        ' Each grouping holds the cloned source data of one copied unit, one pair per scenario
        ' that had it.
        Dim srcData = Me.m_CopySrcDataLookup.FirstOrDefault(Function(p) p.Key = copyUo.UID)
        If srcData IsNot Nothing Then
          Dim scenarios = FlarenetApplication.Instance.GetScenarios()
          For Each keyVal In srcData
            Dim targetScenario = scenarios.FirstOrDefault(Function(P) P.UID = keyVal.Key)

            If targetScenario IsNot Nothing Then
              ' A second clone per paste means repeated pastes of the same copy never share a
              ' SourceData instance; it is stored under the new unit's UID and name.
              Dim newSrcData As SourceData = DirectCast(keyVal.Value.Clone(), SourceData)
              newSrcData.SourceName = uo.Name
              targetScenario.UpdateSourceData(uo.UID, newSrcData)
            End If
          Next
        End If
      End If

      ' set the position of the label node
      uo.ExtendedProperties("LabelPosition") = New PointF(positionPoint.X, Math.Abs(positionPoint.Y - 10))

      ' Maps each original to its copy; TransferConnectionInfoFromOldToNew uses it to point copied
      ' connections at the new units.
      transferUOs.Add(copyUo, uo)

      'if this Unit Operation is a pipe, just call DrawUnitOperation() method
      If TypeOf uo Is Pipe Then
        ' Pipes are drawn but not linked here; links are built from the non-pipe side afterwards,
        ' as in DrawDiagram.
        DrawUnitOperation(uo, positionPoint)
        Continue For
      End If

      ' The label position set just above is 10 units higher than the icon, with Abs keeping Y
      ' non-negative.
      Dim newNode = DrawUnitOperation(uo, positionPoint)
      drawnObjects.Add(newNode)


    Next

    ' Connections must be transferred before ConnectNode runs, or the new units would have nothing
    ' to link.
    Me.TransferConnectionInfoFromOldToNew(transferUOs, m_CopyObjects)

    ' Linking waits until every copy is drawn, so FindNode can find both ends of each connection.
    For Each newNode In drawnObjects
      ConnectNode(newNode)
    Next

  End Sub

  ''' <summary>
  ''' Checks whether a unit operation with the given name already exists.
  ''' </summary>
  ''' <param name="oldName">Name.</param>
  ''' <returns>True if a unit operation already has the name.</returns>
  ''' <remarks></remarks>
  Private Function NameExists(ByVal oldName As String) As Boolean

    ' Any existing unit with exactly this name counts, so a copy of a unit that still exists is
    ' not given the original name by CopyFrom.
    For Each uo In FlarenetApplication.Instance.GetUnitOps()
      If oldName = uo.Name Then
        Return True
      End If
    Next
    Return False
  End Function
  ''' <summary>
  ''' The first copied unit lands at the cursor in diagram coordinates and each other unit keeps its
  ''' old offset from the first; the whole set is then shifted so no coordinate is negative.
  ''' </summary>
  Private Function GetUOPositions(ByVal copyObjects As List(Of UnitOperationBase), ByVal cursorPosition As Point) As Dictionary(Of UnitOperationBase, PointF)
    Dim isFirstPasteData As Boolean = True
    Dim firstOldPosition As PointF
    Dim currentPosition As PointF
    Dim firstNewPosition As PointF = Nothing
    Dim differenceX As Single = 0.0F
    Dim differenceY As Single = 0.0F
    Dim leftChange As Single = 0.0F
    Dim topChange As Single = 0.0F
    Dim firstUO As UnitOperationBase = Nothing
    Dim currentUO As UnitOperationBase = Nothing
    Dim UOPositions As New Dictionary(Of UnitOperationBase, PointF)
    Dim resultDict As New Dictionary(Of UnitOperationBase, PointF)

    'first calculate the Y , X difference from orginial uo position and the new uo position 
    For Each copyUo In copyObjects
      currentUO = copyUo
      If isFirstPasteData Then
        ' Screen-to-diagram conversion: remove the scroll offset, then divide by zoom. Example:
        ' cursor (200,100), AutoScrollPosition (-50,0), zoom 2 gives (125,50).
        differenceX = (cursorPosition.X - AddFlow1.AutoScrollPosition.X) / AddFlow1.Zoom.X
        differenceY = (cursorPosition.Y - AddFlow1.AutoScrollPosition.Y) / AddFlow1.Zoom.Y
        firstUO = currentUO
        firstNewPosition = New PointF(differenceX, differenceY)
        isFirstPasteData = False
      Else
        ' Offsets are taken from the stored "Position" of each original unit.
        currentPosition = CType(currentUO.ExtendedProperties("Position"), PointF)
        firstOldPosition = CType(firstUO.ExtendedProperties("Position"), PointF)

        differenceX = currentPosition.X - firstOldPosition.X + firstNewPosition.X
        differenceY = currentPosition.Y - firstOldPosition.Y + firstNewPosition.Y

        ' Tracks the most negative X and Y seen. Example: first copy at (10,10) from old
        ' (300,300), another old at (100,320) gives (-190,30), so leftChange becomes 190.
        If differenceX < 0 AndAlso Math.Abs(differenceX) > leftChange Then
          leftChange = Math.Abs(differenceX)
        End If

        If differenceY < 0 AndAlso Math.Abs(differenceY) > topChange Then
          topChange = Math.Abs(differenceY)
        End If
      End If

      UOPositions.Add(currentUO, New PointF(differenceX, differenceY))
    Next

    'if there are negative x,y, we need to translate the points to make sure no negative x,y value in our points
    For Each uoPosition As KeyValuePair(Of UnitOperationBase, PointF) In UOPositions
      ' Every point is shifted by the same amounts, so in the example the first unit moves to
      ' (200,10) and the other to (0,30).
      Dim newPoint As PointF = New PointF(uoPosition.Value.X + leftChange, uoPosition.Value.Y + topChange)
      resultDict.Add(uoPosition.Key, newPoint)
    Next

    Return resultDict
  End Function

  ''' <summary>
  ''' Records, per copied unit, whichever of its Left, Right and ChildRight connections exist; other
  ''' positions are not copied.
  ''' </summary>
  Public Sub SetConnectionInfo(ByVal copyObjects As List(Of UnitOperationBase))
    Dim conInfo As ConnectionInfo = Nothing
    Dim positionDict As Dictionary(Of ConnectionPosition, ConnectionInfo) = Nothing
    m_CopyConnectionInfo = New Dictionary(Of UnitOperationBase, Dictionary(Of ConnectionPosition, ConnectionInfo))()

    For Each oldUo In copyObjects
      positionDict = New Dictionary(Of ConnectionPosition, ConnectionInfo)()
      ' Checking each key keeps positionDict free of absent positions; a unit with none gets an
      ' empty dictionary.
      If oldUo.ConnectionDictionary.ContainsKey(ConnectionPosition.Left) Then
        conInfo = oldUo.ConnectionDictionary(ConnectionPosition.Left)
        positionDict.Add(ConnectionPosition.Left, conInfo)
      End If

      If oldUo.ConnectionDictionary.ContainsKey(ConnectionPosition.Right) Then
        conInfo = oldUo.ConnectionDictionary(ConnectionPosition.Right)
        positionDict.Add(ConnectionPosition.Right, conInfo)
      End If

      If oldUo.ConnectionDictionary.ContainsKey(ConnectionPosition.ChildRight) Then
        conInfo = oldUo.ConnectionDictionary(ConnectionPosition.ChildRight)
        positionDict.Add(ConnectionPosition.ChildRight, conInfo)
      End If

      ' Replaces any snapshot from an earlier copy, since the dictionary is created anew each
      ' call.
      m_CopyConnectionInfo.Add(oldUo, positionDict)
    Next
  End Sub

  ''' <summary>
  ''' Copies property values from one object to another by reflection, public and non-public alike,
  ''' skipping ExtendedProperties (only the rotation/flip entry is carried over), names when bFind
  ''' is set, scenario and source names, and Ignore on valves.
  ''' </summary>
  Private Sub TransferValuesFromOldToNew(ByVal oldUnitOperation As BaseObject, ByVal newUnitOperation As BaseObject, Optional ByVal bFind As Boolean = False)
    Dim properties As Reflection.PropertyInfo() = oldUnitOperation.GetType().GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
    For Each pi As Reflection.PropertyInfo In properties
      ' Only the "RotationFlipType" entry of ExtendedProperties is carried across, so positions
      ' and pin offsets are not copied.
      If (pi.Name.Equals("ExtendedProperties")) Then
        DirectCast(newUnitOperation, UnitOperationBase).ExtendedProperties("RotationFlipType") = DirectCast(oldUnitOperation, UnitOperationBase).ExtendedProperties("RotationFlipType")
        Continue For
      End If

      ' With bFind True the target keeps its own Name.
      If (bFind = True AndAlso pi.Name.Equals("Name")) Then
        Continue For
      End If

      If (pi.Name.Equals("ScenarioName") OrElse pi.Name.Equals("SourceName")) Then
        Continue For
      End If

      ' Control and relief valves keep their own Ignore setting.
      If (newUnitOperation.GetType().Equals(GetType(ControlValve)) OrElse newUnitOperation.GetType().Equals(GetType(ReliefValve))) Then
        If (pi.Name.Equals("Ignore")) Then
          Continue For
        End If
      End If

      ' Writable value types and strings are copied directly; DoubleSimVar properties have their
      ' inner Value copied instead of being replaced.
      If ((pi.CanWrite) AndAlso (pi.PropertyType.IsValueType Or pi.PropertyType.Equals(GetType(String)))) Then
        TransferValuesFromOldToNew(oldUnitOperation, newUnitOperation, pi)
      ElseIf ((pi.PropertyType.IsClass)) Then
        If newUnitOperation.GetType().Equals(GetType(Pipe)) AndAlso pi.ReflectedType.Name.GetType().Equals(GetType(Fitting)) Then
          Dim newPipe As Pipe = TryCast(newUnitOperation, Pipe)
          Dim oldPipe As Pipe = TryCast(oldUnitOperation, Pipe)
          For fittingIndex As Integer = 0 To oldPipe.Fittings.Count - 1
            For Each fittingProperty As Reflection.PropertyInfo In oldPipe.Fittings(fittingIndex).GetType().GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
              If ((fittingProperty.PropertyType.IsValueType Or fittingProperty.PropertyType.Equals(GetType(String)))) Then
                TransferValuesFromOldToNew(oldPipe.Fittings(fittingIndex), newPipe.Fittings(fittingIndex), fittingProperty)
              End If
            Next
          Next
        ElseIf pi.PropertyType.Equals(GetType(DoubleSimVar)) Then
          TransferValuesFromOldToNew(oldUnitOperation, newUnitOperation, pi)
        End If
      End If
    Next
  End Sub
  ''' <summary>
  ''' Copies one property from oldObject to newObject, converting to the property's type.
  ''' </summary>
  Private Sub TransferValuesFromOldToNew(ByVal oldObject As Object, ByVal newObject As Object, ByVal pi As Reflection.PropertyInfo)
    Dim value As Object = pi.GetValue(oldObject, Nothing)
    If pi IsNot Nothing Then
      If value IsNot Nothing Then
        ' Enums are rebuilt from the raw value with Enum.ToObject so the stored value has the
        ' property's enum type.
        If pi.PropertyType.IsEnum Then
          pi.SetValue(newObject, System.Enum.ToObject(pi.PropertyType, value), Nothing)
        ElseIf pi.PropertyType.Equals(GetType(DoubleSimVar)) Then
          ' The target's existing DoubleSimVar is kept and only its Value is set, so the object
          ' the new unit owns is not replaced.
          DirectCast(pi.GetValue(newObject, Nothing), DoubleSimVar).Value = value.value
        Else
          ' Other values go through Convert.ChangeType to the declared property type before being
          ' set.
          pi.SetValue(newObject, Convert.ChangeType(value, pi.PropertyType), Nothing)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Rebuilds the new units' connection dictionaries from the snapshot, keeping only connections
  ''' whose other end was also copied; links to units outside the selection are dropped.
  ''' </summary>
  Private Sub TransferConnectionInfoFromOldToNew(ByVal newUOsList As Dictionary(Of UnitOperationBase, UnitOperationBase), ByVal copyObjects As List(Of UnitOperationBase))
    Dim conInfo As ConnectionInfo = Nothing
    Dim newConInfo As ConnectionInfo = Nothing
    Dim newUo As UnitOperationBase = Nothing
    Dim connectionDict As Dictionary(Of ConnectionPosition, ConnectionInfo) = Nothing
    For Each oldUo As KeyValuePair(Of UnitOperationBase, UnitOperationBase) In newUOsList
      newUo = oldUo.Value
      ' Every key in newUOsList was copied, so a snapshot entry exists for it.
      connectionDict = m_CopyConnectionInfo(oldUo.Key)
      If (connectionDict.ContainsKey(ConnectionPosition.Left)) Then
        conInfo = connectionDict(ConnectionPosition.Left)

        ' The new ConnectionInfo keeps the original connection position but points at the copy of
        ' the connected unit.
        If newUOsList.ContainsKey(conInfo.ParentUnitOperation) Then
          newConInfo = New ConnectionInfo(conInfo.Position, newUOsList(conInfo.ParentUnitOperation))
          If copyObjects.Contains(conInfo.ParentUnitOperation) Then
            newUo.ConnectionDictionary.Add(ConnectionPosition.Left, newConInfo)
          End If
        End If

      End If

      If (connectionDict.ContainsKey(ConnectionPosition.Right)) Then
        conInfo = connectionDict(ConnectionPosition.Right)

        If newUOsList.ContainsKey(conInfo.ParentUnitOperation) Then
          newConInfo = New ConnectionInfo(conInfo.Position, newUOsList(conInfo.ParentUnitOperation))
          If copyObjects.Contains(conInfo.ParentUnitOperation) Then
            newUo.ConnectionDictionary.Add(ConnectionPosition.Right, newConInfo)
          End If
        End If
      End If

      If (connectionDict.ContainsKey(ConnectionPosition.ChildRight)) Then
        conInfo = connectionDict(ConnectionPosition.ChildRight)
        If newUOsList.ContainsKey(conInfo.ParentUnitOperation) Then
          newConInfo = New ConnectionInfo(conInfo.Position, newUOsList(conInfo.ParentUnitOperation))
          If copyObjects.Contains(conInfo.ParentUnitOperation) Then
            newUo.ConnectionDictionary.Add(ConnectionPosition.ChildRight, newConInfo)
          End If
        End If
      End If
    Next
  End Sub

  ''' <summary>
  '''Handles control change of label text color when its violation or warning changes
  ''' </summary>
  ''' <param name="operation"></param>
  ''' <param name="labelNode"></param>
  ''' <remarks></remarks>
  Private Sub ControlColorOfLabel(ByVal operation As UnitOperationBase, ByVal labelNode As Node)
    ' Despite handling the label, what changes is its icon's image, reselected from the unit's
    ' rotation/flip, Ignore flag and the wire-icon preference.
    Dim iconNode = GetTopNode(labelNode)
    iconNode.ImageIndex = Me.GetImageIndexForUnitOperation(operation, PFDMainForm.GetRotationFlipType(operation))
  End Sub

  ''' <summary>
  ''' DoubleSimVar.Unknown prints as "n/a"; otherwise the value is formatted with the given .NET
  ''' format string in the current culture, or with default formatting when none is given.
  ''' </summary>
  Private Shared Function FormatFraction(ByVal value As Double, Optional ByVal format As String = "") As String
    Dim formatStr As String
    Dim invalidString As String = "n/a"

    ' Unknown is compared by exact equality, so only that sentinel value maps to "n/a".
    If value = DoubleSimVar.Unknown Then
      formatStr = invalidString
    ElseIf String.IsNullOrEmpty(format) Then
      formatStr = value.ToString(Globalization.CultureInfo.CurrentCulture)
    Else
      formatStr = value.ToString(format, Globalization.CultureInfo.CurrentCulture)
    End If

    Return formatStr
  End Function
  ''' <summary>
  ''' The format string comes from XmlUtility.GetFormat for the given type and property names.
  ''' </summary>
  Private Shared Function FormatFraction(ByVal value As Double, ByVal typeName As String, ByVal propertyName As String) As String
    Return FormatFraction(value, XmlUtility.GetFormat(typeName, propertyName))
  End Function

  ''' <summary>
  ''' Formats a pair as "a / b"; an Unknown half becomes "n/a" and both Unknown give a single "n/a".
  ''' </summary>
  Private Shared Function FormatFraction(ByVal numerator As Double, ByVal denominator As Double, Optional ByVal format As String = "") As String
    Dim formatStr As String
    Dim invalidString As String = "n/a"
    Dim pattern As String
    If String.IsNullOrEmpty(format) Then
      pattern = "{0} / {1}"
    Else
      ' Replace turns the template into e.g. "{0:F2} / {1:F2}" for format F2, since only the inner
      ' "{0}" markers match.
      pattern = "{0:{0}} / {1:{0}}".Replace("{0}", format)
    End If

    ' The "n/a" string ignores the numeric format because strings are not formatted, so one
    ' Unknown half gives e.g. "n/a / 12.30".
    If numerator = DoubleSimVar.Unknown AndAlso denominator <> DoubleSimVar.Unknown Then
      formatStr = String.Format(Globalization.CultureInfo.CurrentCulture, pattern, invalidString, denominator)
    ElseIf numerator <> DoubleSimVar.Unknown AndAlso denominator = DoubleSimVar.Unknown Then
      formatStr = String.Format(Globalization.CultureInfo.CurrentCulture, pattern, numerator, invalidString)
    ElseIf numerator = DoubleSimVar.Unknown AndAlso denominator = DoubleSimVar.Unknown Then
      ' Both Unknown collapse to a single "n/a" rather than "n/a / n/a".
      formatStr = invalidString
    Else
      formatStr = String.Format(Globalization.CultureInfo.CurrentCulture, pattern, numerator, denominator)
    End If

    Return formatStr
  End Function
  ''' <summary>
  ''' Looks up the pair's format with XmlUtility.GetFormat and formats both halves with it.
  ''' </summary>
  Private Shared Function FormatFraction(ByVal numerator As Double, ByVal denominator As Double, ByVal typeName As String, ByVal propertyName As String) As String
    Return FormatFraction(numerator, denominator, XmlUtility.GetFormat(typeName, propertyName))
  End Function


  ''' <summary>
  ''' Any link, incoming or outgoing, counts as connected.
  ''' </summary>
  Private Function IsPinNodeConnected(ByVal pin As Node) As Boolean
    Return (pin.Links.Count > 0)
  End Function

  ''' <summary>
  ''' Rebuilds the image list and imageDictionary together so indexes match; keys are the type name,
  ''' a rotation 0 to 7 and an optional "_Ignored" or "_WireFrame" suffix, for example
  ''' "Tee3_Ignored".
  ''' </summary>
  Private Sub LoadImages()
    ' Both are cleared first so a repeated DrawDiagram starts from an empty list; the blank image
    ' is added first and so takes index 0.
    imageDictionary.Clear()
    AddFlow1.Images.Clear()

    ' Add a blank image
    imageDictionary.Add(String.Empty, AddFlow1.Images.Add(FnetResources.ResourcePFDImages.Blank))

    'Bag ID 56
    'FYI: The is an easier way to load the images and you only have to add them to the project once.

    'Add normal and rotated versions of each image
    For Each typeName As String In UnitOperationBase.UnitOperationTypeNames
      ' r runs through the eight RotateFlipType values 0 to 7, the same numbers
      ' GetImageIndexForUnitOperation uses when building a key.
      For r As Integer = 0 To 7
        ' Every variant starts from the resource whose name ends in "0" and is rotated or flipped
        ' here.
        Dim nodeImage As Image = CType(FnetResources.ResourcePFDImages.ResourceManager.GetObject(typeName & "0"), Image)
        nodeImage.RotateFlip(CType(r, RotateFlipType))
        Dim imageIndex = AddFlow1.Images.Add(nodeImage)
        ' InvariantCulture keeps the numeric part of the key free of culture formatting.
        imageDictionary.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "{0}{1}", typeName, r), imageIndex)
      Next r
      For r As Integer = 0 To 7
        ' The ignored variant of each type is rotated the same eight ways.
        Dim nodeImage As Image = CType(FnetResources.ResourcePFDImages.ResourceManager.GetObject(typeName & "_Ignored"), Image)
        nodeImage.RotateFlip(CType(r, RotateFlipType))
        Dim imageIndex = AddFlow1.Images.Add(nodeImage)
        imageDictionary.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "{0}{1}_Ignored", typeName, r), imageIndex)
      Next r
      'Bag ID 119
      'The wire frame images was added when make the acceptance tests.
      For r As Integer = 0 To 7
        ' The wire-frame variant likewise gets eight entries.
        Dim nodeImage As Image = CType(FnetResources.ResourcePFDImages.ResourceManager.GetObject(typeName & "0_WireFrame"), Image)
        nodeImage.RotateFlip(CType(r, RotateFlipType))
        Dim imageIndex = AddFlow1.Images.Add(nodeImage)
        imageDictionary.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "{0}{1}_WireFrame", typeName, r), imageIndex)
      Next r
    Next typeName

  End Sub

  ''' <summary>
  ''' Returns PointF.Empty when no "Position" has been stored, which callers treat as not placed.
  ''' </summary>
  Private Function GetUnitOperationPosition(ByVal operation As UnitOperationBase) As PointF
    Dim locationObj = operation.ExtendedProperties("Position")
    Dim operationLocation As PointF
    If locationObj IsNot Nothing Then
      operationLocation = DirectCast(locationObj, PointF)
    Else
      operationLocation = PointF.Empty
    End If

    Return operationLocation
  End Function
  ''' <summary>
  ''' Gets the location of the pin node after rotating and flipping the parent node.
  ''' </summary>
  ''' <param name="topNode">The parent node of the pin node.</param>
  ''' <param name="pos">ConnectionPosition of the pin node.</param>
  ''' <returns>The node location.</returns>
  ''' <remarks>Due to PR-22879.</remarks>
  Private Function GetPinLocationAfterRotateAndFlip(ByVal topNode As Node, ByVal pos As ConnectionPosition) As PointF

    ' Each ConnectionPosition's relative offset (fractions of width and height) is read from
    ' ExtendedProperties, as written by GetImageIndex; a missing entry means (0,0), the top-left
    ' corner.
    Dim uo = DirectCast(topNode.Tag, UnitOperationBase)
    Dim locationObj = uo.ExtendedProperties(pos)
    Dim iconPinPos As PointF = If(locationObj Is Nothing, New PointF(), DirectCast(locationObj, PointF))

    'calculates the original position of the pin based on the current top node's location and size
    Dim originalPinLocation As New PointF(topNode.Location.X + topNode.Size.Width * iconPinPos.X, topNode.Location.Y + topNode.Size.Height * iconPinPos.Y)

    'calculates the center position of the top node
    Dim originalCenterLocation As New PointF(CSng(topNode.Location.X + 0.5 * topNode.Size.Width), CSng(topNode.Location.Y + 0.5 * topNode.Size.Height))

    ' Each case rotates or mirrors the unrotated pin point about the icon centre, then subtracts
    ' 2.5 so a normal 5x5 pin is centred on it.
    Dim pinRelocation As PointF

    ' The eight cases below cover all distinct RotateFlipType values, so every setting is matched.
    Dim rotationFlip = PFDMainForm.GetRotationFlipType(uo)

    ' Get the width and height of the original Node
    Dim w As Single = topNode.Size.Width
    Dim h As Single = topNode.Size.Height
    Dim X As Single = topNode.Location.X
    Dim Y As Single = topNode.Location.Y

    ' We will use rotationFlip information to update the position of pin node (Bag 56 circle 3)
    Select Case rotationFlip
      Case RotateFlipType.RotateNoneFlipNone 'No Rotation -0- degrees
        ' Example: icon at (100,100) sized 60x60, offset (0.1,0.5), so the pin point is (106,130),
        ' the centre (130,130) and the pin lands at (103.5,127.5).
        pinRelocation = New PointF(originalPinLocation.X - 2.5, originalPinLocation.Y - 2.5)
      Case RotateFlipType.Rotate90FlipNone 'Rotate 90 degrees
        ' Turning 90 degrees, the same pin moves to (130+130-130, 106+130-130) = (130,106), placed
        ' at (127.5,103.5), the top centre.
        pinRelocation = New PointF(originalCenterLocation.X + originalCenterLocation.Y - originalPinLocation.Y - 2.5, originalPinLocation.X + originalCenterLocation.Y - originalCenterLocation.X - 2.5)
      Case RotateFlipType.Rotate180FlipNone 'Rotate 180 degrees
        ' Point reflection through the centre: (260-106, 260-130) = (154,130), placed at
        ' (151.5,127.5).
        pinRelocation = New PointF(originalCenterLocation.X * 2 - originalPinLocation.X - 2.5, originalCenterLocation.Y * 2 - originalPinLocation.Y - 2.5)
      Case RotateFlipType.Rotate270FlipNone 'Rotate 270 degrees
        pinRelocation = New PointF(originalCenterLocation.X - originalCenterLocation.Y + originalPinLocation.Y - 2.5, originalCenterLocation.Y + originalCenterLocation.X - originalPinLocation.X - 2.5)
      Case RotateFlipType.RotateNoneFlipX 'FlipX 0 degrees
        ' Mirrors X across the icon's vertical centre line: 2x100+60-106 = 154.
        pinRelocation = New PointF(2 * X + w - originalPinLocation.X - 2.5, originalPinLocation.Y - 2.5)
      Case RotateFlipType.Rotate90FlipX 'FlipX 90 degrees
        pinRelocation = New PointF(originalCenterLocation.X + originalPinLocation.Y - originalCenterLocation.Y - 2.5, originalCenterLocation.Y - originalCenterLocation.X + originalPinLocation.X - 2.5)
      Case RotateFlipType.Rotate180FlipX 'FlipX 180 degrees
        pinRelocation = New PointF(originalPinLocation.X - 2.5, 2 * Y + h - originalPinLocation.Y - 2.5)
      Case RotateFlipType.Rotate270FlipX 'FlipX 270 degrees
        pinRelocation = New PointF(originalCenterLocation.X + originalCenterLocation.Y - originalPinLocation.Y - 2.5, originalCenterLocation.X + originalCenterLocation.Y - originalPinLocation.X - 2.5)
    End Select

    Return pinRelocation

  End Function

  ''' <summary>
  ''' Linear search of all nodes for one whose Tag equals the given object; returns the first match
  ''' or Nothing.
  ''' </summary>
  Private Function FindNode(ByVal tag As Object) As Node
    For Each oNode As Node In AddFlow1.Nodes
      If (oNode.Tag IsNot Nothing) AndAlso (oNode.Tag.Equals(tag)) Then
        Return oNode
      End If
    Next

    Return Nothing
  End Function

  ''' <summary>
  ''' Gets the abbreviation for the given operation.
  ''' </summary>
  ''' <param name="operation">The operation for which the abbreviation is needed.</param>
  ''' <returns>The abbreviation.</returns>
  ''' <remarks></remarks>
  Private Function GetUnitOperationAbbreviation(ByVal operation As UnitOperationBase) As String
    ' Maps exact runtime types to short names and returns an empty string for any other type,
    ' derived types included.
    If (operation.GetType().Equals(GetType(Pipe))) Then
      Return "pipe"
    ElseIf (operation.GetType().Equals(GetType(Connector))) Then
      Return "connector"
    ElseIf (operation.GetType().Equals(GetType(Tee))) Then
      Return "Tee"
    ElseIf (operation.GetType().Equals(GetType(ControlValve))) Then
      Return "valve"
    ElseIf (operation.GetType().Equals(GetType(ReliefValve))) Then
      Return "reliefvalve"
    ElseIf (operation.GetType().Equals(GetType(OrificePlate))) Then
      Return "orifice"
    ElseIf (operation.GetType().Equals(GetType(FlowBleed))) Then
      Return "bleed"
    ElseIf (operation.GetType().Equals(GetType(FlareTip))) Then
      Return "tip"
    ElseIf (operation.GetType().Equals(GetType(HorizontalSeparator))) Then
      Return "hsep"
    ElseIf (operation.GetType().Equals(GetType(VerticalSeparator))) Then
      Return "vsep"
    Else
      Return ""
    End If

  End Function

  ''' <summary>
  ''' Builds a dictionary key from the runtime type name and rotation number, adding "_WireFrame"
  ''' when wire icons are on, or else "_Ignored" when the unit is ignored. Example: an ignored Tee
  ''' at Rotate90FlipNone with wire icons off gives "Tee1_Ignored".
  ''' </summary>
  Private Function GetImageIndexForUnitOperation(ByVal unitOperation As UnitOperationBase, Optional ByVal rotationFlip As RotateFlipType = RotateFlipType.RotateNoneFlipNone) As Integer
    Dim isIgnore = unitOperation.Ignore
    Dim isWireIcons As Boolean = (FlarenetApplication.Instance.GetPreferences.WireIcons <> 0)
    Dim fileName = unitOperation.GetType().Name & CInt(rotationFlip).ToString(Globalization.CultureInfo.InvariantCulture)
    If (isWireIcons = True) Then
      fileName &= "_WireFrame"
    End If
    ' Wire-frame icons take precedence, so an ignored unit shows no ignored image while wire icons
    ' are on.
    If (isIgnore And Not isWireIcons) Then
      fileName &= "_Ignored"
    End If

    ' Always returns a default image
    Dim imageIndex As Integer = 0
    ' A missing key leaves imageIndex at 0, which is the blank image added first by LoadImages.
    imageDictionary.TryGetValue(fileName, imageIndex)

    Return imageIndex
  End Function

  ''' <summary>
  ''' Stores a relative pin offset for each connection position the unit reports, then returns the
  ''' icon's image index; the offsets are fractions of icon width and height read later by
  ''' GetPinLocationAfterRotateAndFlip.
  ''' </summary>
  Private Function GetImageIndex(ByVal operation As UnitOperationBase, Optional ByVal rotationFlip As RotateFlipType = RotateFlipType.RotateNoneFlipNone) As Integer
    Dim iconPinPos As PointF = PointF.Empty
    Dim connectionPositions As List(Of ConnectionPosition) = operation.GetAllConnectionPositions()

    ' Types without an entry for a position get PointF.Empty, placing that pin at the icon's
    ' top-left corner.
    For Each pos In connectionPositions
      If pos = ConnectionPosition.Left Then
        iconPinPos = PointF.Empty
        If (operation.GetType().Equals(GetType(Pipe))) Then
          iconPinPos = New PointF(0.1, 0.5)
        ElseIf (operation.GetType().Equals(GetType(Tee))) Then
          iconPinPos = New PointF(0.1, 0.5)
        ElseIf (operation.GetType().Equals(GetType(VerticalSeparator))) Then
          iconPinPos = New PointF(0.17, 0.5)
        ElseIf (operation.GetType().Equals(GetType(FlowBleed))) Then
          iconPinPos = New PointF(0.1, 0.5)
        ElseIf (operation.GetType().Equals(GetType(OrificePlate))) Then
          iconPinPos = New PointF(0.1, 0.5)
        ElseIf (operation.GetType().Equals(GetType(Connector))) Then
          iconPinPos = New PointF(0.25, 0.5)
        ElseIf (operation.GetType().Equals(GetType(FlareTip))) Then
          iconPinPos = New PointF(0.5, 0.9)
        ElseIf (operation.GetType().Equals(GetType(ReliefValve)) OrElse operation.GetType().Equals(GetType(ControlValve))) Then
          ' Both valve types put their Left pin at three quarters of the width, and have no Right
          ' entry.
          iconPinPos = New PointF(0.75, 0.5)
        ElseIf (operation.GetType().Equals(GetType(HorizontalSeparator))) Then
          iconPinPos = New PointF(0.27, 0.22)
        End If
        ' ExtendedProperties is keyed here by the ConnectionPosition value itself, not by a
        ' string.
        operation.ExtendedProperties(pos) = iconPinPos

      ElseIf (pos = ConnectionPosition.Right) Then
        iconPinPos = PointF.Empty
        If (operation.GetType().Equals(GetType(Pipe))) Then
          iconPinPos = New PointF(0.9, 0.5)
        ElseIf (operation.GetType().Equals(GetType(Tee))) Then
          iconPinPos = New PointF(0.9, 0.5)
        ElseIf (operation.GetType().Equals(GetType(VerticalSeparator))) Then
          ' The vertical separator's Right pin sits near the top centre, (0.52,0.08).
          iconPinPos = New PointF(0.52, 0.08)
        ElseIf (operation.GetType().Equals(GetType(FlowBleed))) Then
          iconPinPos = New PointF(0.9, 0.5)
        ElseIf (operation.GetType().Equals(GetType(OrificePlate))) Then
          iconPinPos = New PointF(0.9, 0.5)
        ElseIf (operation.GetType().Equals(GetType(Connector))) Then
          iconPinPos = New PointF(0.75, 0.5)
        ElseIf (operation.GetType().Equals(GetType(HorizontalSeparator))) Then
          iconPinPos = New PointF(0.71, 0.22)
        End If
        operation.ExtendedProperties(pos) = iconPinPos

      ElseIf (pos = ConnectionPosition.ChildRight) Then
        iconPinPos = PointF.Empty
        ' Only Tee and HorizontalSeparator have a ChildRight offset.
        If (operation.GetType().Equals(GetType(Tee))) Then
          iconPinPos = New PointF(0.5, 0.9)
        ElseIf (operation.GetType().Equals(GetType(HorizontalSeparator))) Then
          iconPinPos = New PointF(0.5, 0.22)
        End If
        operation.ExtendedProperties(pos) = iconPinPos
      End If
    Next

    Return GetImageIndexForUnitOperation(operation, rotationFlip)
  End Function

  ''' <summary>
  ''' Sets the icon tooltip to name, variable names and values, and the label to name and values,
  ''' then colours the label by violation or warning state; Nothing for both texts leaves just the
  ''' name.
  ''' </summary>
  Private Sub UpdateNodeTextForUnitOperation(ByVal operation As UnitOperationBase, selectedVariable As String, ByVal strData As String)
    If operation Is Nothing Then
      Exit Sub
    End If

    Dim iconNodeText = operation.Name
    Dim labelNodeText = operation.Name

    Dim iconNode = FindNode(operation)

    ' Ignored control and relief valves show only their name
    If (TypeOf operation Is ControlValve OrElse TypeOf operation Is ReliefValve) AndAlso FlarenetApplication.Instance.CurrentCase.CurrentScenario.GetSourceData(operation.UID).Ignored = True Then
      ' do nothing
    Else
      ' Variable names go into the tooltip only; the label shows the values without their names.
      If (Not String.IsNullOrEmpty(selectedVariable)) Then
        iconNodeText = iconNodeText & vbCrLf & selectedVariable
      End If
      If (Not String.IsNullOrEmpty(strData)) Then

        iconNodeText = iconNodeText & vbCrLf & strData
        labelNodeText = labelNodeText & vbCrLf & strData
      End If
    End If

    ' Units without a drawn node are skipped, so only the name-building work is wasted.
    If iconNode IsNot Nothing Then
      iconNode.Tooltip = iconNodeText

      Dim labelNode = FindLabel(iconNode)
      If labelNode IsNot Nothing Then
        labelNode.Text = labelNodeText
        labelNode.Alignment = Alignment.LeftJustifyTOP
        ' color
        If operation.Violation() Then
          ' Violation wins over warning: red, then orange, else the case's preference colour.
          labelNode.TextColor = Color.Red
        ElseIf operation.Warning() Then
          labelNode.TextColor = Color.Orange
        Else
          labelNode.TextColor = FlarenetApplication.Instance.CurrentCase.Preferences.PfdFontColor
        End If
        'change back color of label ,this may different from the parent node since it may be moved independently
        Me.ControlColorOfLabel(operation, labelNode)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Reapplies the preference font and colour to the label only; units without a drawn node are
  ''' skipped.
  ''' </summary>
  Private Sub UpdateNodeFontForUnitOperation(ByVal operation As UnitOperationBase, ByVal prefer As Preference)
    If operation Is Nothing Then
      Exit Sub
    End If

    Dim iconNode = FindNode(operation)
    Dim labelNode = FindLabel(iconNode)
    If labelNode IsNot Nothing Then
      labelNode.Font = New Drawing.Font(prefer.PfdFontName, CSng(prefer.PfdFontSize), prefer.PfdFontStyle)
      labelNode.TextColor = prefer.PfdFontColor
    End If
  End Sub

  ''' <summary>
  ''' Removes all links on the unit's pins and recreates one link per connection with a drawn pin at
  ''' both ends, so calling it repeatedly never leaves duplicate links.
  ''' </summary>
  Private Sub ConnectNode(ByVal oNode As Node)
    If IsTopNode(oNode) Then
      ' Clear out the pre-calculated links
      For Each n As Node In oNode.Children
        ' Clearing covers every link on the pin, including ones made while connecting other units.
        If IsPinNode(n) Then
          n.Links.Clear()
        End If
      Next

      Dim uo = TryCast(oNode.Tag, UnitOperationBase)

      ' Each entry names the connected unit and the position at which that unit is connected; null
      ' entries are skipped.
      Dim connectionList = uo.GetAllConnectedConnections()
      For Each c In connectionList
        ' This can occur for units created from output files
        If c Is Nothing Then
          Continue For
        End If

        ' Connections to units with no drawn node, such as pipes not yet drawn, are skipped.
        Dim connectedTopNode = FindNode(c.ParentUnitOperation)
        If connectedTopNode IsNot Nothing Then
          ' NOTE: We search for the pin node of the connected unit op using the same position
          ' Normally the pin node would be connected with a different position,
          ' but unit ops like the connector and others are self-connecting
          Dim otherPinNode = FindPin(connectedTopNode, c.Position)

          Dim otherUo = TryCast(connectedTopNode.Tag, UnitOperationBase)
          ' This unit's own side of the connection is found by asking which of its positions holds
          ' the other unit.
          Dim myPosition = uo.GetPositionByConnectionObject(otherUo)

          Dim myPinNode = FindPin(oNode, myPosition)

          ' A link is added only when both pins exist, running from this unit's pin to the other
          ' unit's pin.
          If (otherPinNode IsNot Nothing) AndAlso (myPinNode IsNot Nothing) Then
            myPinNode.Links.Add(otherPinNode)
          End If
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' True for labels and pins, which have a parent icon, and false for icons and annotations.
  ''' </summary>
  Private Function IsChildNode(ByVal oNode As Node) As Boolean
    Return ((oNode IsNot Nothing) AndAlso (oNode.Parent IsNot Nothing))
  End Function

#Region "Out of the maximum value"

  ''' <summary>
  ''' Returns True when any value strictly exceeds matchedTail (for a connected control or relief
  ''' valve) or matchedHead (for a connected flare tip).
  ''' </summary>
  Private Function CheckOutofMaximumValue(ByVal p As Pipe, ByVal values As List(Of Double), ByVal matchedTail As Double, ByVal matchedHead As Double) As Boolean
    Dim connectList As List(Of ConnectionInfo) = p.GetAllConnectedConnections()
    For Each con As ConnectionInfo In connectList
      ' Connections are checked in order, and other unit types are ignored.
      If (con.ParentUnitOperation.GetType().Equals(GetType(ControlValve)) OrElse con.ParentUnitOperation.GetType().Equals(GetType(ReliefValve))) Then
        ' An Unknown limit ends the whole check with False, without looking at later connections.
        If (matchedTail = DoubleSimVar.Unknown) Then
          Return False
        End If

        For Each item In values
          If (item > matchedTail) Then
            Return True
          End If
        Next

      ElseIf (con.ParentUnitOperation.GetType().Equals(GetType(FlareTip))) Then
        ' The flare-tip branch likewise gives up on an Unknown head value.
        If (matchedHead = DoubleSimVar.Unknown) Then
          Return False
        End If

        For Each item In values
          If (item > matchedHead) Then
            Return True
          End If
        Next

      End If
    Next
    Return False
  End Function

#End Region

#Region "handleUOPropertyChanged"

  ''' <summary>
  ''' Event handler for the UO property changed event.
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Private Sub UnitOperationPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
    ' Senders that are not unit operations are ignored.
    Dim uo = TryCast(sender, UnitOperationBase)

    If (uo Is Nothing) Then
      Return
    End If

    ' Only the Ignore flag, and a source's SrcData.Ignored, trigger a change, and only the icon
    ' image is reselected.
    If (e.PropertyName = "Ignore") Then
      UpdateNodeImage(FindNode(uo), uo)
    ElseIf (TypeOf uo Is SourceBase AndAlso e.PropertyName = "SrcData.Ignored") Then
      ' Bag 56 circle 3, update the node's image when the user uncheck the "Ignore" option of the Source Data in UI
      UpdateNodeImage(FindNode(uo), uo)
    End If
  End Sub

#End Region

End Class
