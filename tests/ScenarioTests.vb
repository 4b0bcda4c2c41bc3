Imports Xunit
Imports FlarenetFramework

''' <summary>
''' Scenarios, single-source scenarios, scenario conditions and source loads.
''' </summary>
Public Class ScenarioTests

    <Fact>
    Public Sub CreateCopyRenameSelectAndDeleteScenarios()
        Dim app = StartWithNewCase()
        Dim n = BuildTestNetwork(app)
        Dim first = app.GetCurrentScenario()
        first.Pressure.Value = 150
        first.GetSourceData(n.Valve1.UID).MassFlow.Value = 1000
        ' The new scenario gets the generated name Scenario1, is not made current, and has source
        ' data for both valves.
        Dim s = app.CreateNewScenario()
        Assert.Equal("Scenario1", s.Name)
        Assert.Same(first, app.GetCurrentScenario())
        Assert.Equal(2, s.SourceData.Count)
        Assert.NotNull(s.GetScenarioInputs(n.Header.UID))
        ' Validate returns an empty string for an accepted name. The default scenario's name is
        ' rejected whatever its letter case.
        Assert.Equal("", s.Validate("Name", "Fire case"))
        Assert.NotEqual("", s.Validate("Name", "default SCENARIO"))
        s.Name = "Fire case"
        ' Renaming the scenario also renames the ScenarioName held by its source data.
        Assert.Equal("Fire case", s.GetSourceData(n.Valve1.UID).ScenarioName)
        ' CopyFrom takes the conditions and loads of the first scenario but keeps the copy's own
        ' name.
        s.CopyFrom(first, False)
        Assert.Equal(150.0, s.Pressure.Value)
        Assert.Equal(1000.0, s.GetSourceData(n.Valve1.UID).MassFlow.Value)
        Assert.Equal("Fire case", s.Name)
        app.CurrentCase.CurrentScenario = s
        Assert.Same(s, app.GetCurrentScenario())
        ' Lookup by name ignores letter case.
        Assert.Same(s, app.CurrentCase.ScenManager.GetScenarioByName("FIRE CASE"))
        ' A scenario returned by CreateScenario but never added to the case is refused as current
        ' with an ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() app.CurrentCase.CurrentScenario = app.CurrentCase.ScenManager.CreateScenario("Other"))
        ' A name already in use is replaced by the next generated one. Scenario1 is free again
        ' because s was renamed.
        Assert.Equal("Scenario1", app.CurrentCase.ScenManager.CreateScenario("Fire case").Name)
        ' Removing the current scenario makes the remaining scenario current.
        app.RemoveScenario(s)
        Assert.Same(first, app.GetCurrentScenario())
        Assert.Equal({first}, app.GetScenarios())
    End Sub

    <Fact>
    Public Sub OneScenarioPerSource()
        Dim app = StartWithNewCase()
        Dim n = BuildTestNetwork(app)
        n.Valve1.Name = "PSV-1"
        n.Valve2.Name = "PSV-2"
        app.GetCurrentScenario().GetSourceData(n.Valve2.UID).Ignored = True
        ' Only sources that no existing scenario already has alone get a new scenario, named after
        ' the valve with " Only".
        app.CreateAllPossibleSingleSourceScenarios()
        ' the default scenario already has PSV-1 alone, so only PSV-2 gets one
        Assert.Equal({"Default Scenario", "PSV-2 Only"}, app.GetScenarios().Select(Function(x) x.Name))
        Dim only2 = app.GetScenarios()(1)
        Assert.True(only2.GetSourceData(n.Valve1.UID).Ignored)
        Assert.False(only2.GetSourceData(n.Valve2.UID).Ignored)
        ' A second call finds both single-source scenarios present and adds nothing.
        app.CreateAllPossibleSingleSourceScenarios()
        Assert.Equal(2, app.GetScenarios().Count)
    End Sub

    <Fact>
    Public Sub ScenarioConditionsAndSourceLoads()
        Dim app = StartWithNewCase()
        Dim n = BuildTestNetwork(app)
        Dim s = app.GetCurrentScenario()
        ' Dirty flags are cleared first, so the Dirty checks below come only from the edits made
        ' after this point.
        app.CurrentCase.ScenManager.SetDirtyStatus(False)
        s.Pressure.Value = 101.3
        s.HeadMach = 0.6
        Assert.True(s.Dirty)
        ' TailMach stays at 0.5 when HeadMach changes, so the head and tail Mach limits are set
        ' separately.
        Assert.Equal(0.5, s.TailMach)
        Dim sd1 = s.GetSourceData(n.Valve1.UID)
        Dim sd2 = s.GetSourceData(n.Valve2.UID)
        ' Before any load is entered, the scenario reports that no source is active.
        Assert.True(s.HasNoActiveSources())
        s.Dirty = False
        sd1.MassFlow.Value = 50000
        sd1.InletPressure.Value = 1000
        Assert.True(s.Dirty)
        Assert.False(s.HasNoActiveSources())
        sd2.MassFlow.Value = 0
        ' IgnoreZeroFlowSources returns True when it ignored something. Here only the zero-flow
        ' source is ignored, while the 50000 kg/h source stays active.
        Assert.True(s.IgnoreZeroFlowSources())
        Assert.True(sd2.Ignored)
        Assert.False(sd1.Ignored)
        app.GetSolver().RatedFlowTailPipe = True
        ' With rated-flow tail pipe sizing on, the flow pair 60000 and 50000 fails validation, and
        ' the first message is the rated-flow violation.
        Assert.Equal(FnetResources.ResourcesMessage.Message_RatedFlow_Violation, n.Valve1.Validate(BaseObject.FlowCouplePropertiesKey, {"60000", "50000"})(0))
        ' RestoreZeroFlowSources returns True when it un-ignored a zero-flow source.
        Assert.True(s.RestoreZeroFlowSources())
        Assert.False(sd2.Ignored)
        sd1.Ignored = True
        Assert.True(s.HasNoActiveSources())
        app.GetSolver().AllScenarios = Common.en_CalculateScenarios.CurrentScenario
        ' With only the current scenario selected for calculation, DoMe is True for the current
        ' scenario and False for a newly created one.
        Assert.True(s.DoMe())
        Assert.False(app.CreateNewScenario().DoMe())
    End Sub
End Class
