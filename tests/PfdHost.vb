Imports System.Reflection

''' <summary>
''' Hosts a PFDMainForm in a shown form, as the start does, on a new case that the test fills
''' before the flowsheet loads. With asStart the form is the start's MainWindow, which answers
''' the flowsheet's events with its editors.
''' </summary>
Public NotInheritable Class PfdHost
    Implements IDisposable

    Public ReadOnly Window As Form
    Public ReadOnly Pfd As PFDMainForm

    Public Sub New(Optional fill As Action = Nothing, Optional asStart As Boolean = False)
        FlarenetApplication.Instance.CurrentCase = New FlarenetCase()
        If fill IsNot Nothing Then fill()
        If asStart Then
            Window = New MainWindow()
            Pfd = Start.PFDMainForm1
        Else
            Window = New Form With {.ClientSize = New Size(800, 600)}
            Pfd = New PFDMainForm With {.Dock = DockStyle.Fill}
            Window.Controls.Add(Pfd)
        End If
        Window.Show()
        Application.DoEvents()
    End Sub

    Public ReadOnly Property Start As MainWindow
        Get
            Return CType(Window, MainWindow)
        End Get
    End Property

    Public ReadOnly Property Flow As AddFlow
        Get
            Return Pfd.AddFlow1
        End Get
    End Property

    Public ReadOnly Property Manager As PFDManager
        Get
            Return Pfd.m_PFDManager
        End Get
    End Property

    ''' <summary>
    ''' A host whose case holds a relief valve at (100, 100) feeding the inlet of a pipe at
    ''' (300, 100), and what else the action adds.
    ''' </summary>
    Public Shared Function ValveOnPipe(Optional more As Action = Nothing) As PfdHost
        Return New PfdHost(Sub()
                            NewUnit(Of ReliefValve)(100, 100).AddConnection(ConnectionPosition.Left, New ConnectionInfo(ConnectionPosition.Left, NewUnit(Of Pipe)(300, 100)))
                            If more IsNot Nothing Then more()
                        End Sub)
    End Function

    Public Shared Function First(Of T As UnitOperationBase)() As T
        Return FlarenetApplication.Instance.GetUnitOps().OfType(Of T)().First()
    End Function

    ''' <summary>
    ''' A new unit of the type in the current case, stored at the given position.
    ''' </summary>
    Public Shared Function NewUnit(Of T As UnitOperationBase)(x As Single, y As Single) As T
        Dim uo = CType(FlarenetApplication.Instance.CreateNewUnitOperationObject(Nothing, GetType(T), False, False), T)
        uo.ExtendedProperties("Position") = New PointF(x, y)
        Return uo
    End Function

    Public Function NodeOf(tag As Object) As Node
        Return Flow.Nodes.Cast(Of Node)().FirstOrDefault(Function(n) n.Tag Is tag)
    End Function

    Public Function Pin(uo As UnitOperationBase, pos As ConnectionPosition) As Node
        Return Manager.FindPin(NodeOf(uo), pos)
    End Function

    ''' <summary>
    ''' The client point at the centre of a node.
    ''' </summary>
    Public Function CentreOf(n As Node) As Point
        Return New Point(CInt((n.Location.X + n.Size.Width / 2) * Flow.Zoom.X) - Flow.ScrollPosition.X, CInt((n.Location.Y + n.Size.Height / 2) * Flow.Zoom.Y) - Flow.ScrollPosition.Y)
    End Function

    ''' <summary>
    ''' Calls a non-public method of the flowsheet control, as its event would.
    ''' </summary>
    Public Function Handler(name As String, ParamArray args As Object()) As Object
        Return GetType(PFDMainForm).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Pfd, args)
    End Function

    ''' <summary>
    ''' Raises a control event through its protected On... method, as Windows Forms does.
    ''' </summary>
    Public Shared Sub Raise(target As Control, name As String, e As EventArgs)
        GetType(Control).GetMethod("On" & name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {e})
    End Sub

    Public Sub Click(n As Node)
        Drag(CentreOf(n), CentreOf(n))
        Raise(Flow, "MouseClick", Mouse(CentreOf(n)))
    End Sub

    Public Sub Drag(from As Point, [to] As Point)
        Raise(Flow, "MouseDown", Mouse(from))
        Raise(Flow, "MouseMove", Mouse(New Point((from.X + [to].X) \ 2, (from.Y + [to].Y) \ 2)))
        Raise(Flow, "MouseMove", Mouse([to]))
        Raise(Flow, "MouseUp", Mouse([to]))
    End Sub

    Public Shared Function Mouse(p As Point) As MouseEventArgs
        Return New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0)
    End Function

    ''' <summary>
    ''' Runs the action and answers each modal dialog it opens with the given result. Returns the
    ''' number of dialogs answered.
    ''' </summary>
    Public Shared Function Answer(result As DialogResult, action As Action) As Integer
        Return Answer(Sub(dialog) dialog.DialogResult = result, action)
    End Function

    Public Shared Function Answer(reply As Action(Of Form), action As Action) As Integer
        Dim count As Integer = 0
        Using timer As New Timer With {.Interval = 300}
            AddHandler timer.Tick, Sub()
                                       For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(w) w.Modal).ToList()
                                           count += 1
                                           reply(f)
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return count
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Close()
        Window.Dispose()
    End Sub

End Class
