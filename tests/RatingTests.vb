Imports Xunit
Imports FlarenetFramework

''' <summary>
''' Calculation jobs with the Fnet engine: options, model check, rating, design, debottlenecking,
''' inlet lines, abort and topology analysis, on the shared test network.
''' </summary>
Public Class RatingTests

    ''' <summary>
    ''' A new case with methane and propane and the test network: 150 mm valve pipes of 50 m, a
    ''' 250 mm header of 100 m, a K = 2 tip; both valves relieve 20000 kg/h at
    ''' 40 C from 20 bar, valve 1 methane, valve 2 half methane, half propane (mole fractions).
    ''' </summary>
    Private Shared Function Build(ByRef n As TestNetwork) As FlarenetApplication
        Dim app = StartWithNewCase()
        ' Metric is set before any value is written, so every number below is taken as mm, m,
        ' kg/h, C or bar.
        app.CurrentCase.SetCurrentUnit(Common.en_Units.Metric)
        app.CreateNewComponent(New Component(1, 16.043, "Methane", "74-82-8", "HC", 0, 35.7, 0, 0, 0, 0, 111.7, 0.011, 0.011, 45.99, 1, 300, 190.56, 0.099, 0.099, -32767, -32767, 19.5, 802600))
        app.CreateNewComponent(New Component(4, 44.097, "Propane", "74-98-6", "HC", 0, 73.6, 0, 0, 0, 0, 231.1, 0.152, 0.152, 42.48, 1, 507, 369.83, 0.2, 0.2, -32767, -32767, 12.4, 2043100))
        ' The components are created first so that the network's sources have two composition
        ' slots; slot 0 is methane and slot 1 is propane, in creation order.
        n = BuildTestNetwork(app)
        ' The header is picked out by reference, so one loop gives it 100 m and 254.46 mm while
        ' both valve pipes get 50 m and 154.08 mm.
        For Each p In {n.Pipe1, n.Pipe2, n.Header}
            p.Length.Value = If(p Is n.Header, 100, 50)
            p.InternalDiameter.Value = If(p Is n.Header, 254.46, 154.08)
        Next
        n.Tip.Diameter.Value = 254.46
        n.Tip.FittingLossCoefficient = 2
        For Each v In {n.Valve1, n.Valve2}
            With v.SrcData
                .MassFlow.Value = 20000
                .InletTemp.Value = 40
                .InletPressure.Value = 20
                .Composition.Basis.Value = Common.en_Basis.MoleFractions
                ' Valve 1 gets pure methane (1, 0) and valve 2 an equimolar mix (0.5, 0.5).
                .Composition(0) = If(v Is n.Valve1, 1.0, 0.5)
                .Composition(1) = If(v Is n.Valve1, 0.0, 0.5)
            End With
        Next
        Return app
    End Function

    ''' <summary>
    ''' Every error and warning of the case, for assertion messages.
    ''' </summary>
    Private Shared Function Errors(ByVal app As FlarenetApplication) As String
        ' Sizing errors are synced into the manager first; otherwise they would be missing from
        ' the text.
        app.CurrentCase.ErrorMessageManager.SyncWithSizingErrors()
        ' Entries of type Message are dropped. An attached exception is appended, so a failed
        ' assertion shows its stack trace.
        Return String.Join(" | ", app.CurrentCase.ErrorMessageManager.ErrorMessages.Where(Function(m) m.ErrorType <> en_ErrorType.Message).Select(Function(m) m.Description & If(m.Exception Is Nothing, "", ": " & m.Exception.ToString())))
    End Function

    <Fact>
    Public Sub RatingGivesBackPressuresThatRiseWithFlowAndFallTowardsTheTip()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        ' The queue is concurrent because the status event may be raised on another thread while
        ' the solver runs.
        Dim seen As New Concurrent.ConcurrentQueue(Of List(Of String))
        Dim status As ChangeStatusBar.GoEditStatusEventHandler = Sub(v) seen.Enqueue(v)
        AddHandler ChangeStatusBar.GoEditStatus, status
        Try
            app.GetSolver().RunRating()
            ' The test waits up to 5 s for a status whose fourth field reports the last of the
            ' three pipes, which shows progress was reported down to the final pipe.
            Assert.True(Threading.SpinWait.SpinUntil(Function() seen.Any(Function(v) v(3) = "Pipe 3 of 3"), 5000))
        Finally
            RemoveHandler ChangeStatusBar.GoEditStatus, status
        End Try
        Dim p1 As Double = n.Valve1.SrcData.PresCalc.Value
        ' The valve's back pressure must exceed the outlet pressure of its own pipe, since flow
        ' loses pressure along the pipe.
        Assert.True(app.GetSolver().SimulationStatus = Common.en_EngineStatus.hasNoError AndAlso p1 > n.Pipe1.ResObj.PresProp(1).Value, Errors(app))
        ' Pipe 2 carries only valve 2's 50/50 mix: (16.043 + 44.097) / 2 = 30.07.
        Assert.Equal(30.07, n.Pipe2.ResObj.MolWt.Value, 2)
        ' The header joins pure methane with the mix, so its mol weight must lie strictly between
        ' the two streams.
        Assert.True(n.Header.ResObj.MolWt.Value > 16.043 AndAlso n.Header.ResObj.MolWt.Value < 30.07)
        Assert.True(n.Header.ResObj.PresProp(0).Value > n.Header.ResObj.PresProp(1).Value)
        Assert.True(n.Header.ResObj.PresProp(1).Value > app.GetSolver().AtmosphericPressure.Value)
        n.Valve1.SrcData.MassFlow.Value = 40000
        app.GetSolver().RunRatingForSelectedScenarios(app.GetScenarios().ToList())
        Assert.True(n.Valve1.SrcData.PresCalc.Value > p1)
        ' After the rerun the header carries 40000 + 20000 = 60000 kg/h.
        Assert.Equal(60000, n.Header.ResObj.MassFlow.Value, 3)
    End Sub

    <Fact>
    Public Sub AIVScreeningFlagsThePipeOfALoudValveFromTheEngineLevel()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        app.GetSolver().DoAIVScreening = True
        app.GetSolver().AIVScreeningSelection = Common.en_AIVScreeningSelection.FixedAPI
        n.Pipe1.HasAIVFailurePoints = True
        n.Valve1.SrcData.MassFlow.Value = 50000
        n.Valve1.SrcData.InletPressure.Value = 40
        n.Valve2.SrcData.MassFlow.Value = 5000
        n.Valve2.SrcData.InletPressure.Value = 10
        app.GetSolver().RunRating()
        ' API 521: PWL = 10 log10[(dP/P1)^3.6 W^2 (T/MW)^1.2] + 126.1 at valve 1's back pressure,
        ' over the fixed 155 dB limit; valve 2's small drop and flow stay under it.
        Dim ratio As Double = 1 - n.Valve1.SrcData.PresCalc.Value / 40
        ' The terms are 313.15 K (40 C), 50000 / 3600 ≈ 13.89 kg/s and methane's mol weight. The
        ' ratio is the drop across valve 1 over its 40 bar inlet.
        Dim pwl As Double = 10 * Math.Log10(ratio ^ 3.6 * (50000 / 3600.0) ^ 2 * (313.15 / 16.043) ^ 1.2) + 126.1
        Assert.Equal(pwl, n.Pipe1.ResObj.SPL(0).Value, 3)
        Assert.True(pwl > 155, Errors(app))
        ' Valve 2 relieves 5000 kg/h from 10 bar, so its pipe gets a level that is computed but
        ' stays below the limit.
        Assert.InRange(n.Pipe2.ResObj.SPL(0).Value, 100, 155)
        Assert.Equal(Common.en_ScreeningResult.ScreeningConcern, n.Pipe1.ResObj.ProbAIV)
        Assert.Equal(Common.en_ScreeningResult.ScreeningOk, n.Pipe2.ResObj.ProbAIV)
    End Sub

    <Fact>
    Public Sub DesignEnlargesAPipeTooSmallForTheMachLimit()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        ' A 52.5 mm bore is too narrow for 20000 kg/h. Sizeable = Yes lets design replace it.
        n.Pipe1.InternalDiameter.Value = 52.5
        n.Pipe1.NominalDiameter = "2 inch"
        n.Pipe1.Sizeable = Common.en_YesNo.Yes
        app.GetSolver().RunRating()
        ' Both pipe ends are checked, since Mach can peak at either one.
        Dim mach As Double = Math.Max(n.Pipe1.ResObj.MachNo(0).Value, n.Pipe1.ResObj.MachNo(1).Value)
        Assert.True(mach > app.GetCurrentScenario().HeadMach, Errors(app))
        app.GetSolver().RunDesign()
        Assert.True(n.Pipe1.InternalDiameter.Value > 52.5, Errors(app))
        Assert.True(Math.Max(n.Pipe1.ResObj.MachNo(0).Value, n.Pipe1.ResObj.MachNo(1).Value) <= app.GetCurrentScenario().HeadMach, Errors(app))
    End Sub

    <Fact>
    Public Sub AnEngineFailureIsLoggedAsASolverFailureNotThrown()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        ' A zero header bore forces the engine to fail. The test expects a status and logged
        ' messages, not an exception.
        n.Header.InternalDiameter.Value = 0
        app.GetSolver().RunRating()
        Assert.Equal(Common.en_EngineStatus.hasError, app.GetSolver().SimulationStatus)
        Dim errs As String = Errors(app)
        Assert.Contains(n.Header.Name & " has no internal diameter", errs)
        Assert.Contains("Solver Failure", errs)
    End Sub

    <Fact>
    Public Sub TipOutletIsTheAtmosphericOptionUnlessTheScenarioSetsABackPressure()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        ' With no scenario back pressure, the tip discharges to this 2 bar, so the tip inlet sits
        ' just above it.
        app.GetSolver().AtmosphericPressure.Value = 2
        app.GetSolver().RunRating()
        Dim tipIn As Double = n.Header.ResObj.PresProp(1).Value
        Assert.True(tipIn > 2 AndAlso tipIn < 3, Errors(app))
        ' A scenario pressure of 5 bar replaces the atmospheric value as the tip outlet. The whole
        ' profile shifts up, and the valve stays above the header inlet.
        app.GetCurrentScenario().Pressure.Value = 5
        app.GetSolver().RunRating()
        Assert.True(n.Header.ResObj.PresProp(1).Value > 5)
        Assert.True(n.Valve1.SrcData.PresCalc.Value > n.Header.ResObj.PresProp(0).Value)
    End Sub

    <Fact>
    Public Sub ModelCheckFindsAScenarioWithoutActiveSources()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        Dim msg As String = Nothing
        ' The built network passes the start check. With zero flow from both valves it must fail
        ' with the no-sources message.
        Assert.True(app.GetSolver().SensibleToStart(msg))
        n.Valve1.SrcData.MassFlow.Value = 0
        n.Valve2.SrcData.MassFlow.Value = 0
        Assert.False(app.GetSolver().SensibleToStart(msg))
        Assert.Equal(FnetResources.ResourcesMessage.Message_UnableToStart_NoSources, msg)
        Dim problems As New List(Of ModelProblem)
        app.GetSolver().SanityCheck(problems)
        Assert.NotEmpty(problems)
        app.GetSolver().RunRating()
        ' The rating is refused, so the valve pressure keeps -32767, the value the results use for
        ' not calculated.
        Assert.Equal(-32767, n.Valve1.SrcData.PresCalc.Value)
    End Sub

    <Fact>
    Public Sub DebottleneckEnlargesOnlyTheSizeablePipeThatViolates()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        n.Pipe1.InternalDiameter.Value = 52.5
        n.Pipe1.NominalDiameter = "2 inch"
        For Each p In {n.Pipe1, n.Pipe2, n.Header}
            ' Only the header is fixed. Debottlenecking may enlarge pipe 1, and the header must
            ' keep exactly 254.46 mm.
            p.Sizeable = If(p Is n.Header, Common.en_YesNo.No, Common.en_YesNo.Yes)
        Next
        app.GetSolver().RunDeBottleneck()
        Assert.True(n.Pipe1.InternalDiameter.Value > 52.5, Errors(app))
        Assert.Equal(254.46, n.Header.InternalDiameter.Value, 2)
    End Sub

    ''' <summary>
    ''' Valve 1's inlet line made 10 m of 2 inch pipe, sizeable.
    ''' </summary>
    Private Shared Function NarrowInletLine(ByVal n As TestNetwork) As InletPipe
        Dim ip As InletPipe = n.Valve1.GetInletPipe(0)
        ip.NominalDiameter = "2 inch"
        ip.InternalDiameter.Value = 52.5
        ip.Length.Value = 10
        ' Segment 0 is marked as the segment sizing may change.
        n.Valve1.SetSizeableInletPipe(0)
        Return ip
    End Function

    <Fact>
    Public Sub InletLineRatingFlagsANarrowInletLine()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        NarrowInletLine(n)
        ' Only valve 1's inlet line is rated.
        app.GetSolver().RunInletLineRating(New List(Of SourceBase) From {n.Valve1})
        Dim drop As Double = n.Valve1.SrcData.NonRecoverablePresDrop
        ' The static drop must be at least the non-recoverable part, which must be positive.
        Assert.True(drop > 0 AndAlso n.Valve1.SrcData.StaticPresDrop >= drop, Errors(app))
        Assert.True(n.Valve1.SrcData.ProbInletLinePressureDrop(n.Valve1))
        ' Halving the flow to 10000 kg/h must lower the non-recoverable loss.
        n.Valve1.SrcData.MassFlow.Value = 10000
        app.GetSolver().RunInletLineRating(New List(Of SourceBase) From {n.Valve1})
        Assert.True(n.Valve1.SrcData.NonRecoverablePresDrop < drop)
    End Sub

    <Fact>
    Public Sub InletLineSizingEnlargesTheSizeableSegmentUntilTheLossIsAllowed()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        Dim ip = NarrowInletLine(n)
        ' The sizer is called on a fresh InletPipeDesign, outside the solver's jobs, for valve 1
        ' only.
        Call New NetworkSolver.InletPipeDesign().InletLineSizer(New List(Of ReliefValve) From {n.Valve1})
        Assert.True(ip.InternalDiameter.Value > 52.5, Errors(app))
        Assert.False(n.Valve1.SrcData.ProbInletLinePressureDrop(n.Valve1))
    End Sub

    <Fact>
    Public Sub AbortDuringARatingStopsWithoutASolverFailure()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        Dim handler As ErrorMessageManager.MessageUpdatedEventHandler =
            Sub()
                ' The abort is issued mid-run: only while the solver is running and once a trace
                ' message starting with "Topology" has appeared.
                If app.GetSolver().IsRunning AndAlso app.CurrentCase.ErrorMessageManager.TraceMessages().Any(Function(t) t.StartsWith("Topology")) Then app.GetSolver().Abort()
            End Sub
        AddHandler ErrorMessageManager.MessageUpdated, handler
        Try
            app.GetSolver().RunRating()
        Finally
            RemoveHandler ErrorMessageManager.MessageUpdated, handler
        End Try
        ' An aborted run ends with hasError. Results stay at -32767, and no "Solver Failure" entry
        ' is logged, unlike the failure in the zero-diameter test.
        Assert.Equal(Common.en_EngineStatus.hasError, app.GetSolver().SimulationStatus)
        Assert.Equal(-32767, n.Valve1.SrcData.PresCalc.Value)
        Assert.DoesNotContain(app.CurrentCase.ErrorMessageManager.ErrorMessages, Function(m) m.Description = "Solver Failure")
    End Sub

    <Fact>
    Public Sub TopologyAnalysisOrdersTheTreeFromTheSourcesToTheTip()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        ' The analysis is built directly and run for every scenario before the current scenario is
        ' queried.
        Dim t As New NetworkSolver.TopologyAnalysis()
        t.AnalyzeNetworkForAllScenarios()
        Dim s = app.GetCurrentScenario()
        Assert.False(t.isLooped(s))
        Dim seq = t.BalanceSequence(s)
        ' In the balance sequence, a source pipe must come before the header, and the header
        ' before the tip.
        Assert.True(seq.IndexOf(n.Pipe1) < seq.IndexOf(n.Header) AndAlso seq.IndexOf(n.Header) < seq.IndexOf(n.Tip))
    End Sub

End Class
