Public MustInherit Class BaseObject
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class

''' <summary>
''' The pins of a unit: Left is the inlet (a source's only pin, its outlet), Right the outlet and
''' ChildRight a tee's branch or a horizontal separator's second inlet.
''' </summary>
Public Enum ConnectionPosition
    Left
    Right
    ChildRight
End Enum

''' <summary>
''' One end of a connection as seen from a unit: the other unit and the pin it uses there.
''' </summary>
Public Class ConnectionInfo
    Public Sub New(position As ConnectionPosition, parentUnitOperation As UnitOperationBase)
        Me.Position = position
        Me.ParentUnitOperation = parentUnitOperation
    End Sub

    Public ReadOnly Property Position As ConnectionPosition
    Public ReadOnly Property ParentUnitOperation As UnitOperationBase
End Class

''' <summary>
''' Values keyed by any object; a missing key reads as Nothing, and assigning adds or replaces.
''' </summary>
Public Class PropertyBag
    Inherits Dictionary(Of Object, Object)

    Default Public Shadows Property Item(key As Object) As Object
        Get
            Dim value As Object = Nothing
            TryGetValue(key, value)
            Return value
        End Get
        Set(value As Object)
            MyBase.Item(key) = value
        End Set
    End Property
End Class

Public MustInherit Class UnitOperationBase
    Inherits BaseObject

    ''' <summary>
    ''' The class names of every unit type, which are also the names of their images.
    ''' </summary>
    Public Shared ReadOnly Property UnitOperationTypeNames As String() = {"Pipe", "Connector", "Tee", "ControlValve", "ReliefValve", "OrificePlate", "FlowBleed", "FlareTip", "HorizontalSeparator", "VerticalSeparator", "SourceBase"}

    Private m_Name As String = String.Empty
    Private m_Ignore As Boolean

    Public ReadOnly Property UID As Guid = Guid.NewGuid()
    Public ReadOnly Property ExtendedProperties As New PropertyBag()
    Public ReadOnly Property ConnectionDictionary As New Dictionary(Of ConnectionPosition, ConnectionInfo)
    Public Property MassFlowUsed As New DoubleSimVar(Common.en_UnitEnum.MassFlow)

    Public Overridable Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
            OnPropertyChanged("Name")
        End Set
    End Property

    Public Overridable Property Ignore As Boolean
        Get
            Return m_Ignore
        End Get
        Set(value As Boolean)
            If value = m_Ignore Then Return
            m_Ignore = value
            OnPropertyChanged("Ignore")
        End Set
    End Property

    ''' <summary>
    ''' Takes the other unit's inputs and rotation, and its name when takeName is set. UID and
    ''' connections stay this unit's own.
    ''' </summary>
    Public Overridable Sub CopyFrom(other As UnitOperationBase, takeName As Boolean)
        If takeName Then Name = other.Name
        Ignore = other.Ignore
        ExtendedProperties("RotationFlipType") = other.ExtendedProperties("RotationFlipType")
    End Sub

    ''' <summary>
    ''' Violation and Warning judge the unit's own values; a unit type without limits has neither.
    ''' </summary>
    Public Overridable Function Violation() As Boolean
        Return False
    End Function

    Public Overridable Function Warning() As Boolean
        Return False
    End Function

    Public Overridable Function GetAllConnectionPositions() As List(Of ConnectionPosition)
        Return New List(Of ConnectionPosition) From {ConnectionPosition.Left, ConnectionPosition.Right}
    End Function

    Public Overridable Function GetConnectionPositionName(position As ConnectionPosition) As String
        Select Case position
            Case ConnectionPosition.Left
                Return "Inlet"
            Case ConnectionPosition.Right
                Return "Outlet"
            Case Else
                Return "Branch"
        End Select
    End Function

    ''' <summary>
    ''' Records the connection at both ends, dropping whatever either pin held before.
    ''' </summary>
    Public Sub AddConnection(myPosition As ConnectionPosition, info As ConnectionInfo)
        RemoveConnectionAt(myPosition)
        info.ParentUnitOperation.RemoveConnectionAt(info.Position)
        ConnectionDictionary(myPosition) = info
        info.ParentUnitOperation.ConnectionDictionary(info.Position) = New ConnectionInfo(myPosition, Me)
    End Sub

    ''' <summary>
    ''' Clears the connection at this pin on both ends.
    ''' </summary>
    Public Sub RemoveConnectionAt(position As ConnectionPosition)
        Dim info = GetConnectionInfoByPosition(position)
        If info Is Nothing Then Return
        ConnectionDictionary.Remove(position)
        Dim back = info.ParentUnitOperation.GetConnectionInfoByPosition(info.Position)
        If back IsNot Nothing AndAlso back.ParentUnitOperation Is Me Then info.ParentUnitOperation.ConnectionDictionary.Remove(info.Position)
    End Sub

    Public Function IsConnectedWith(other As UnitOperationBase) As Boolean
        Return ConnectionDictionary.Values.Any(Function(c) c.ParentUnitOperation Is other)
    End Function

    ''' <summary>
    ''' The connections in pin order: Left, Right, ChildRight.
    ''' </summary>
    Public Function GetAllConnectedConnections() As List(Of ConnectionInfo)
        Return ConnectionDictionary.OrderBy(Function(p) p.Key).Select(Function(p) p.Value).ToList()
    End Function

    Public Function GetConnectionInfoByPosition(position As ConnectionPosition) As ConnectionInfo
        Dim info As ConnectionInfo = Nothing
        ConnectionDictionary.TryGetValue(position, info)
        Return info
    End Function

    ''' <summary>
    ''' The first of this unit's pins that is connected to the other unit.
    ''' </summary>
    Public Function GetPositionByConnectionObject(other As UnitOperationBase) As ConnectionPosition
        Return ConnectionDictionary.OrderBy(Function(p) p.Key).First(Function(p) p.Value.ParentUnitOperation Is other).Key
    End Function
End Class
