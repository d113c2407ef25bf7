''' <summary>
''' A flare network case. A new case has one scenario, default preferences, no units and no
''' annotations.
''' </summary>
Public Class FlarenetCase
    Public Sub New()
        UnitOpManager = New UnitOperationManager(Me)
        CurrentScenario = New Scenario("Scenario 1")
        Scenarios.Add(CurrentScenario)
    End Sub

    Public Property Scenarios As New List(Of Scenario)
    Public Property CurrentScenario As Scenario
    Public Property Preferences As New Preference()
    Public Property CurrentSolver As New Solver()
    Public ReadOnly Property AnnoManager As New AnnotationManager()
    Public ReadOnly Property ScenManager As New ScenarioManager()
    Public ReadOnly Property UnitOpManager As UnitOperationManager
    Public Property DynamicMode As Boolean
    Public Property CaseFileName As String = String.Empty

    ''' <summary>
    ''' The diagram's zoom as [X, Y]; Nothing until one is saved.
    ''' </summary>
    Public Property Zooming As List(Of Single)

    Public Function GetUnitOps() As IList(Of UnitOperationBase)
        Return UnitOpManager.UnitOperations
    End Function

    Public Function IsDynamicMode() As Boolean
        Return DynamicMode
    End Function
End Class

Public Class Solver
    Public Property IsRunning As Boolean
    Public Property AtmosphericPressure As New DoubleSimVar(Common.en_UnitEnum.pressure, 101325)
End Class

Public Class ScenarioManager
    ''' <summary>
    ''' True when the case has changes not yet saved.
    ''' </summary>
    Public Property IsDirty As Boolean

    Public Sub SetDirtyStatus(dirty As Boolean)
        IsDirty = dirty
    End Sub
End Class

Public Class AnnotationManager
    Public ReadOnly Property Annotations As New List(Of Annotation)

    Public Sub AddAnnotation(annotation As Annotation)
        Annotations.Add(annotation)
    End Sub

    Public Sub RemoveAnnotation(annotation As Annotation)
        Annotations.Remove(annotation)
    End Sub
End Class

Public Class UnitOperationManager
    Private ReadOnly m_Case As FlarenetCase

    Public Sub New(flarenetCase As FlarenetCase)
        m_Case = flarenetCase
    End Sub

    Public ReadOnly Property UnitOperations As IList(Of UnitOperationBase) = New List(Of UnitOperationBase)

    ''' <summary>
    ''' Removes the unit, its connections at both ends and its source data in every scenario.
    ''' </summary>
    Public Sub RemoveUnitOperationObject(unit As UnitOperationBase)
        UnitOperations.Remove(unit)
        For Each uo In UnitOperations
            For Each pos In uo.ConnectionDictionary.Where(Function(p) p.Value.ParentUnitOperation Is unit).Select(Function(p) p.Key).ToList()
                uo.ConnectionDictionary.Remove(pos)
            Next
        Next
        unit.ConnectionDictionary.Clear()
        For Each sc In m_Case.Scenarios
            sc.m_SourceData.Remove(unit.UID)
        Next
    End Sub
End Class
