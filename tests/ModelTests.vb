''' <summary>
''' The model rules the flowsheet rests on.
''' </summary>
Public Class ModelTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts on a fresh, empty case and
    ''' never sees units from another test.
    ''' </summary>
    Public Sub New()
        FlarenetApplication.Instance.CurrentCase = New FlarenetCase()
    End Sub

    <Fact>
    Public Sub AConnectionIsKeptAndRemovedAtBothEnds()
        Dim pipe = PfdHost.NewUnit(Of Pipe)(0, 0), tee = PfdHost.NewUnit(Of Tee)(0, 0), tip = PfdHost.NewUnit(Of FlareTip)(0, 0)
        ' The link is added from the pipe's side only. The asserts check that the tee holds the
        ' mirror entry, whose Position is the pipe's Right end and whose parent is the pipe.
        pipe.AddConnection(ConnectionPosition.Right, New ConnectionInfo(ConnectionPosition.ChildRight, tee))
        Assert.Equal(ConnectionPosition.Right, tee.GetConnectionInfoByPosition(ConnectionPosition.ChildRight).Position)
        Assert.Same(pipe, tee.GetConnectionInfoByPosition(ConnectionPosition.ChildRight).ParentUnitOperation)
        Assert.Equal(ConnectionPosition.ChildRight, tee.GetPositionByConnectionObject(pipe))
        ' Removing the link at the tee's end must also clear the pipe's entry, so neither side
        ' still reports the other.
        tee.RemoveConnectionAt(ConnectionPosition.ChildRight)
        Assert.False(pipe.IsConnectedWith(tee) OrElse tee.IsConnectedWith(pipe))

        tip.AddConnection(ConnectionPosition.Left, New ConnectionInfo(ConnectionPosition.Right, pipe))
        ' Removing the tip from the case must also drop the link that the pipe keeps to it.
        FlarenetApplication.Instance.RemoveUnitOperationObject(Nothing, tip, False, False)
        Assert.Empty(pipe.GetAllConnectedConnections())
        Assert.DoesNotContain(tip, FlarenetApplication.Instance.GetUnitOps())
    End Sub

    <Fact>
    Public Sub NewUnitsGetUniqueNamesAndSourcesGetDataInEveryScenario()
        ' A second scenario means the loop below compares two source data objects per valve, not
        ' one.
        FlarenetApplication.Instance.GetScenarios().Add(New Scenario("Other"))
        Dim names = Enumerable.Range(1, 3).Select(Function(i) FlarenetApplication.Instance.CreateNewUnitOperationObject(Nothing, GetType(ReliefValve), False, False)).ToList()
        Assert.Equal(3, names.Select(Function(u) u.Name).Distinct().Count())
        For Each valve In names
            Dim data = FlarenetApplication.Instance.GetScenarios().Select(Function(sc) sc.GetSourceData(valve.UID)).ToList()
            Assert.DoesNotContain(Nothing, data)
            ' Each scenario keeps its own source data object for the valve rather than one shared
            ' instance.
            Assert.NotSame(data(0), data(1))
        Next
    End Sub

    <Fact>
    Public Sub EachUnitSetConvertsAsItsUnitTextSaysAndUnknownStaysUnknown()
        Dim atmosphere As New Dictionary(Of String, Double) From {{"kPa", 101.325}, {"bar", 1.01325}, {"psia", 14.6959}}
        Dim boiling As New Dictionary(Of String, Double) From {{"C", 100}, {"F", 212}}
        For Each unitSet In [Enum].GetValues(GetType(Common.en_Units)).Cast(Of Common.en_Units)()
            ' 101325 Pa is one standard atmosphere and 373.15 K is 100 C. Each set's unit text
            ' picks the expected figure, checked to three decimals, and a unit text missing from
            ' the dictionaries fails the lookup.
            Assert.Equal(atmosphere(XmlUtility.GetUnitString(unitSet, "Pressure")), New DoubleSimVar(Common.en_UnitEnum.pressure, 101325).GetValue(unitSet), 3)
            Assert.Equal(boiling(XmlUtility.GetUnitString(unitSet, "Temperature")), Common.GetValueInUnit(373.15, Common.en_UnitEnum.Temperature, unitSet), 3)
            ' A variable made without a value reads back as Unknown in every unit set.
            Assert.Equal(DoubleSimVar.Unknown, New DoubleSimVar(Common.en_UnitEnum.Temperature).GetValue(unitSet))
        Next
    End Sub

    <Fact>
    Public Sub FormatsComeFromTheDataFile()
        Assert.Equal("F2", XmlUtility.GetFormat("Result", "PresProp"))
        Assert.Equal("F4", XmlUtility.GetFormat("SourceData", "VfCalc"))
        Assert.Equal("", XmlUtility.GetFormat("Pipe", "NoSuchProperty"))
    End Sub

    <Fact>
    Public Sub ViolationAndWarningFollowTheSourcePressures()
        Dim valve = PfdHost.NewUnit(Of ReliefValve)(0, 0)
        ' A new valve with default pressures raises neither flag.
        Assert.False(valve.Violation() OrElse valve.Warning())
        valve.SrcData.PresAllow.Value = 201325
        ' A calculated 151325 Pa against an allowed 201325 Pa, about 75 percent, raises neither
        ' flag.
        valve.SrcData.PresCalc.Value = 151325
        Assert.False(valve.Violation() OrElse valve.Warning())
        ' 195000 Pa stays below the allowed 201325 Pa but, at about 97 percent, is close enough to
        ' warn. 210000 Pa exceeds it and is a violation.
        valve.SrcData.PresCalc.Value = 195000
        Assert.False(valve.Violation())
        Assert.True(valve.Warning())
        valve.SrcData.PresCalc.Value = 210000
        Assert.True(valve.Violation())
    End Sub

End Class
