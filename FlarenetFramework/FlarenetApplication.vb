''' <summary>
''' The application object: one per program, made on first use with an empty case.
''' </summary>
Public Class FlarenetApplication
    Private Shared m_Instance As FlarenetApplication

    ''' <summary>
    ''' Raised for a unit that was added to the case, and for changes submitted on a unit.
    ''' </summary>
    Public Event NodeAdded(sender As Object, unit As UnitOperationBase)
    Public Event NodeChangesSubmitted(sender As Object, unit As UnitOperationBase)
    Public Event NodeRemoved(sender As Object, unit As UnitOperationBase)

    Public Shared ReadOnly Property Instance As FlarenetApplication
        Get
            If m_Instance Is Nothing Then m_Instance = New FlarenetApplication()
            Return m_Instance
        End Get
    End Property

    Public Property CurrentCase As New FlarenetCase()

    ''' <summary>
    ''' The texts of the print header.
    ''' </summary>
    Public ReadOnly Property DocumentationDescriptions As New DocumentationDescriptions()

    Public Function GetUnitOps() As IList(Of UnitOperationBase)
        Return CurrentCase.GetUnitOps()
    End Function

    Public Function GetScenarios() As List(Of Scenario)
        Return CurrentCase.Scenarios
    End Function

    Public Function GetCurrentScenario() As Scenario
        Return CurrentCase.CurrentScenario
    End Function

    Public Function GetPreferences() As Preference
        Return CurrentCase.Preferences
    End Function

    ''' <summary>
    ''' Adds a new unit of the given type to the case, named after its type with the first free
    ''' number ("Pipe 1", "Pipe 2", ...). A source gets its own data in every scenario.
    ''' raiseNodeAdded raises NodeAdded; setDirty marks the case changed.
    ''' </summary>
    Public Function CreateNewUnitOperationObject(sender As Object, type As Type, raiseNodeAdded As Boolean, setDirty As Boolean) As UnitOperationBase
        Dim unit = DirectCast(Activator.CreateInstance(type), UnitOperationBase)
        If TypeOf unit Is SourceBase Then
            For Each sc In GetScenarios()
                sc.UpdateSourceData(unit.UID, New SourceData())
            Next
        End If
        Dim units = GetUnitOps()
        Dim number = 1
        While units.Any(Function(u) u.Name = type.Name & " " & number)
            number += 1
        End While
        unit.Name = type.Name & " " & number
        units.Add(unit)

        If raiseNodeAdded Then RaiseEvent NodeAdded(sender, unit)
        If setDirty Then CurrentCase.ScenManager.SetDirtyStatus(True)
        Return unit
    End Function

    ''' <summary>
    ''' Removes the unit and every connection to it. raiseNodeRemoved raises NodeRemoved; setDirty
    ''' marks the case changed.
    ''' </summary>
    Public Sub RemoveUnitOperationObject(sender As Object, unit As UnitOperationBase, raiseNodeRemoved As Boolean, setDirty As Boolean)
        CurrentCase.UnitOpManager.RemoveUnitOperationObject(unit)
        If raiseNodeRemoved Then RaiseEvent NodeRemoved(sender, unit)
        If setDirty Then CurrentCase.ScenManager.SetDirtyStatus(True)
    End Sub

    Public Sub SubmitNodeChanges(sender As Object, unit As UnitOperationBase)
        RaiseEvent NodeChangesSubmitted(sender, unit)
        CurrentCase.ScenManager.SetDirtyStatus(True)
    End Sub

    Public Sub RaiseNodeAddedEvent(sender As Object, unit As UnitOperationBase)
        RaiseEvent NodeAdded(sender, unit)
        CurrentCase.ScenManager.SetDirtyStatus(True)
    End Sub
End Class

Public Class DocumentationDescriptions
    Public Property UserName As String = String.Empty
    Public Property JobCode As String = String.Empty
    Public Property Project As String = String.Empty
    Public Property Description As String = String.Empty
    Public Property Label As String = String.Empty
End Class
