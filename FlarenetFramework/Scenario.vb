''' <summary>
''' A scenario holds one SourceData per source, keyed by the source's UID.
''' </summary>
Public Class Scenario
    Friend ReadOnly m_SourceData As New Dictionary(Of Guid, SourceData)

    Public Sub New(name As String)
        Me.Name = name
    End Sub

    Public ReadOnly Property UID As Guid = Guid.NewGuid()
    Public Property Name As String

    Public ReadOnly Property SourceDataIDs As IEnumerable(Of Guid)
        Get
            Return m_SourceData.Keys
        End Get
    End Property

    ''' <summary>
    ''' Nothing when this scenario holds no data for the UID.
    ''' </summary>
    Public Function GetSourceData(uid As Guid) As SourceData
        Dim data As SourceData = Nothing
        m_SourceData.TryGetValue(uid, data)
        Return data
    End Function

    Public Sub UpdateSourceData(uid As Guid, data As SourceData)
        m_SourceData(uid) = data
    End Sub
End Class

''' <summary>
''' A source's data in one scenario: the user's inputs (mass flow, inlet pressure and temperature,
''' allowable back pressure) and the calculated values, all unknown (-32767) until set.
''' </summary>
<TypeConverter(GetType(ExpandableObjectConverter))>
Public Class SourceData
    Private m_Ignored As Boolean

    Public Property SourceName As String = String.Empty
    Public Property Energy As New DoubleSimVar(Common.en_UnitEnum.EnergyPerUnitTime)
    Public Property MassFlow As New DoubleSimVar(Common.en_UnitEnum.MassFlow)
    Public Property InletPressure As New DoubleSimVar(Common.en_UnitEnum.pressure)
    Public Property Tempincalc As New DoubleSimVar(Common.en_UnitEnum.Temperature)
    Public Property TempCalc As New DoubleSimVar(Common.en_UnitEnum.Temperature)
    Public Property InletVelocity As New DoubleSimVar(Common.en_UnitEnum.Velocity)
    Public Property VelCalc As New DoubleSimVar(Common.en_UnitEnum.Velocity)
    Public Property PresCalc As New DoubleSimVar(Common.en_UnitEnum.pressure)
    Public Property PresAllow As New DoubleSimVar(Common.en_UnitEnum.pressure)
    Public Property SPLCalc As New DoubleSimVar(Common.en_UnitEnum.Noise)
    Public Property MachNo As Double = DoubleSimVar.Unknown
    Public Property VfCalc As Double = DoubleSimVar.Unknown

    ''' <summary>
    ''' The inlet (0) and calculated (1) pressures in Pa, read from InletPressure and PresCalc.
    ''' </summary>
    Public ReadOnly Property Pressure As Double()
        Get
            Return {InletPressure.Value, PresCalc.Value}
        End Get
    End Property

    ''' <summary>
    ''' A change is reported to the source whose current data this is, as "SrcData.Ignored".
    ''' </summary>
    Public Property Ignored As Boolean
        Get
            Return m_Ignored
        End Get
        Set(value As Boolean)
            If value = m_Ignored Then Return
            m_Ignored = value
            For Each src In FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)().Where(Function(s) s.SrcData Is Me).ToList()
                src.OnPropertyChanged("SrcData.Ignored")
            Next
        End Set
    End Property

    ''' <summary>
    ''' A deep copy: the clone shares no value with this data.
    ''' </summary>
    Public Function Clone() As SourceData
        Dim copy = DirectCast(MemberwiseClone(), SourceData)
        For Each f In GetType(SourceData).GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Where(Function(fi) fi.FieldType Is GetType(DoubleSimVar))
            f.SetValue(copy, DirectCast(f.GetValue(Me), DoubleSimVar).Clone())
        Next
        Return copy
    End Function
End Class
