''' <summary>
''' Defines the unit types a flare network case holds: pipes with fittings and inlet/outlet results,
''' sources whose data lives per scenario, and units that differ from the base only in their pins.
''' Each type overrides what it needs of the base: pins, pin names, copying, or limit checks.
''' Violation and Warning read calculated values, so they stay false while those values are unknown.
''' A source looks its data up through the application's current scenario on every access. Switching
''' scenario therefore changes what SrcData, Ignore and the limit checks see without touching the
''' unit itself.
''' </summary>
Public Class Pipe
    Inherits UnitOperationBase

    Public Property Length As New DoubleSimVar(Common.en_UnitEnum.Length)
    Public Property NominalDiameter As String = String.Empty
    Public Property Fittings As New List(Of Fitting)
    Public Property ResObj As New PipeResult()

    ''' <summary>
    ''' Copies Length's value into this pipe's own DoubleSimVar instead of sharing the object, and
    ''' clones each fitting so later edits on either pipe stay apart. ResObj is not copied. The
    ''' DirectCast throws when other is not a Pipe.
    ''' </summary>
    Public Overrides Sub CopyFrom(other As UnitOperationBase, takeName As Boolean)
        MyBase.CopyFrom(other, takeName)
        Dim otherPipe = DirectCast(other, Pipe)
        Length.Value = otherPipe.Length.Value
        NominalDiameter = otherPipe.NominalDiameter
        Fittings = otherPipe.Fittings.Select(Function(f) f.Clone()).ToList()
    End Sub

    ''' <summary>
    ''' Sonic flow (Mach 1) at either end is a violation, Mach 0.7 a warning.
    ''' </summary>
    Public Overrides Function Violation() As Boolean
        ' An unknown end (-32767) is skipped, so a pipe without results never violates. For
        ' example, MachNo {0.75, Unknown} gives a warning but no violation.
        Return ResObj.MachNo.Any(Function(m) m.IsKnown AndAlso m.Value >= 1)
    End Function

    Public Overrides Function Warning() As Boolean
        ' Every violation is also a warning, since any value ≥ 1 is ≥ 0.7.
        Return ResObj.MachNo.Any(Function(m) m.IsKnown AndAlso m.Value >= 0.7)
    End Function
End Class

Public Class Fitting
    Public Property Description As String = String.Empty
    Public Property LossCoefficient As Double

    ''' <summary>
    ''' A shallow copy is enough here because both fields are a string and a Double.
    ''' </summary>
    Friend Function Clone() As Fitting
        Return DirectCast(MemberwiseClone(), Fitting)
    End Function
End Class

''' <summary>
''' A pipe's calculated results; arrays hold the inlet (0) and outlet (1) values. All unknown
''' (-32767) until set.
''' </summary>
<TypeConverter(GetType(ExpandableObjectConverter))>
Public Class PipeResult
    Public Property Energy As DoubleSimVar() = Ends(Common.en_UnitEnum.EnergyPerUnitTime)
    Public Property MachNo As DoubleSimVar() = Ends(Common.en_UnitEnum.None)
    Public Property Pressure As DoubleSimVar() = Ends(Common.en_UnitEnum.pressure)
    Public Property RhoV2 As DoubleSimVar() = Ends(Common.en_UnitEnum.RhoV2)
    Public Property Temperature As DoubleSimVar() = Ends(Common.en_UnitEnum.Temperature)
    Public Property VapourFraction As DoubleSimVar() = Ends(Common.en_UnitEnum.None)
    Public Property Velocity As DoubleSimVar() = Ends(Common.en_UnitEnum.Velocity)
    Public Property VelLiq As DoubleSimVar() = Ends(Common.en_UnitEnum.Velocity)
    Public Property VelVap As DoubleSimVar() = Ends(Common.en_UnitEnum.Velocity)
    Public Property SPL As DoubleSimVar() = Ends(Common.en_UnitEnum.Noise)
    ''' <summary>
    ''' These are plain doubles rather than DoubleSimVar, so they carry no quantity and get no unit
    ''' conversion.
    ''' </summary>
    Public Property EnthalpyEnergy As Double() = {DoubleSimVar.Unknown, DoubleSimVar.Unknown}
    Public Property MassFlow As New DoubleSimVar(Common.en_UnitEnum.MassFlow)
    Public Property MolWt As New DoubleSimVar(Common.en_UnitEnum.MolWt)
    Public Property MolarFlow As New DoubleSimVar(Common.en_UnitEnum.MolarFlow)
    Public Property Noise As New DoubleSimVar(Common.en_UnitEnum.Noise)
    Public Property RatedFlow As New DoubleSimVar(Common.en_UnitEnum.MassFlow)

    ''' <summary>
    ''' Each call makes two separate objects, so inlet and outlet, and every PipeResult, hold their
    ''' own values.
    ''' </summary>
    Private Shared Function Ends(quantity As Common.en_UnitEnum) As DoubleSimVar()
        Return {New DoubleSimVar(quantity), New DoubleSimVar(quantity)}
    End Function
End Class

''' <summary>
''' A source of flow into the network. Its data lives in each scenario; SrcData is the current
''' scenario's, and Ignore follows its Ignored flag. A source with no data in the current scenario
''' (a cut one) reads as not ignored, and setting its Ignore then changes nothing.
''' </summary>
Public Class SourceBase
    Inherits UnitOperationBase

    Public ReadOnly Property SrcData As SourceData
        Get
            ' Looked up on every read; returns Nothing when the current scenario holds no entry
            ' for this source's UID.
            Return FlarenetApplication.Instance.GetCurrentScenario().GetSourceData(UID)
        End Get
    End Property

    Public Overrides Property Ignore As Boolean
        Get
            Return SrcData IsNot Nothing AndAlso SrcData.Ignored
        End Get
        Set(value As Boolean)
            ' Raises no "Ignore" change itself. SourceData.Ignored reports "SrcData.Ignored" to
            ' the source instead, and only when the flag actually changes.
            If SrcData IsNot Nothing Then SrcData.Ignored = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps SourceName in every scenario's data equal to the name.
    ''' </summary>
    Public Overrides Property Name As String
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            MyBase.Name = value
            ' Scenarios without data for this UID are skipped, so renaming never creates data.
            For Each scenarioData In FlarenetApplication.Instance.GetScenarios().Select(Function(sc) sc.GetSourceData(UID)).Where(Function(d) d IsNot Nothing)
                scenarioData.SourceName = value
            Next
        End Set
    End Property

    Public Overrides Function GetAllConnectionPositions() As List(Of ConnectionPosition)
        Return New List(Of ConnectionPosition) From {ConnectionPosition.Left}
    End Function

    Public Overrides Function GetConnectionPositionName(position As ConnectionPosition) As String
        ' A source has only the Left pin, so every position is named Outlet.
        Return "Outlet"
    End Function

    ''' <summary>
    ''' A calculated back pressure above the allowable one is a violation; one within 10 % of it
    ''' (measured from atmospheric pressure) a warning.
    ''' </summary>
    Public Overrides Function Violation() As Boolean
        ' Both values must be known. Like Warning, this reads SrcData directly and expects the
        ' source to have data in the current scenario.
        Return SrcData.PresCalc.IsKnown AndAlso SrcData.PresAllow.IsKnown AndAlso SrcData.PresCalc.Value > SrcData.PresAllow.Value
    End Function

    Public Overrides Function Warning() As Boolean
        Dim patm = FlarenetApplication.Instance.CurrentCase.CurrentSolver.AtmosphericPressure.Value
        ' Compared as gauge pressures. With patm 101325 and PresAllow 301325, the threshold is 0.9
        ' × 200000 = 180000 above atmosphere. So PresCalc ≥ 281325 warns, and above 301325 it also
        ' violates.
        Return SrcData.PresCalc.IsKnown AndAlso SrcData.PresAllow.IsKnown AndAlso SrcData.PresCalc.Value - patm >= 0.9 * (SrcData.PresAllow.Value - patm)
    End Function
End Class

Public Class ControlValve
    Inherits SourceBase
End Class

Public Class ReliefValve
    Inherits SourceBase
End Class

Public Class Connector
    Inherits UnitOperationBase
End Class

Public Class OrificePlate
    Inherits UnitOperationBase
End Class

Public Class FlowBleed
    Inherits UnitOperationBase
End Class

Public Class VerticalSeparator
    Inherits UnitOperationBase
End Class

Public Class Tee
    Inherits UnitOperationBase

    Public Overrides Function GetAllConnectionPositions() As List(Of ConnectionPosition)
        ' The third pin, ChildRight, keeps the base name Branch.
        Return New List(Of ConnectionPosition) From {ConnectionPosition.Left, ConnectionPosition.Right, ConnectionPosition.ChildRight}
    End Function
End Class

Public Class HorizontalSeparator
    Inherits UnitOperationBase

    Public Overrides Function GetAllConnectionPositions() As List(Of ConnectionPosition)
        Return New List(Of ConnectionPosition) From {ConnectionPosition.Left, ConnectionPosition.Right, ConnectionPosition.ChildRight}
    End Function

    Public Overrides Function GetConnectionPositionName(position As ConnectionPosition) As String
        ' Left and Right keep the base names Inlet and Outlet.
        Return If(position = ConnectionPosition.ChildRight, "Inlet 2", MyBase.GetConnectionPositionName(position))
    End Function
End Class

Public Class FlareTip
    Inherits UnitOperationBase

    Public Overrides Function GetAllConnectionPositions() As List(Of ConnectionPosition)
        ' Only an inlet; its single pin keeps the base name Inlet.
        Return New List(Of ConnectionPosition) From {ConnectionPosition.Left}
    End Function
End Class
