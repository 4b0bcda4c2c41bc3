Imports Xunit
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports FlarenetFramework.NetworkSolver

''' <summary>
''' Relief valve re-rating, outlet temperatures back to the sources, separator rating and AIV
''' screening, and the parts of the rating that use them. Values in the Metric set.
''' </summary>
Public Class ReliefValveTests

    Private Const M As en_Units = en_Units.Metric

    ''' <summary>
    ''' Valve 1 with orifice J, MAWP 10 bar, gas of mol weight 20 at 25 C, its relieving
    ''' pressure, MABP and rated flow calculated (not user-specified).
    ''' </summary>
    Private Shared Function ValveJ(ByVal app As FlarenetApplication) As TestNetwork
        Dim n = BuildTestNetwork(app)
        n.Valve1.OrificeType = en_OrificeCode.api_J
        n.Valve1.OrificeAreaFromCode(en_OrificeCode.api_J.ToString())
        n.Valve1.MAWP.SetValue(M, 10)
        For Each s In app.GetScenarios()
            Dim sd = s.GetSourceData(n.Valve1.UID)
            sd.VapourMolWt.Value = 20
            sd.UserSpecifiedRelievingPressure = False : sd.UserSpecifiedMABP = False : sd.UserSpecifiedRatedFlow = False
        Next
        Return n
    End Function

    <Fact>
    Public Sub ReRatingFollowsTheSetPressure()
        Dim app = StartWithNewCase()
        Dim v = ValveJ(app).Valve1
        v.UpdateValues()
        ' API 520: 10% accumulation; balanced valve MABP 30% of set; W = A C Kd P1 sqrt(M/T) with
        ' C = 0.0239 (k unknown), A = 1.287 in2.
        Assert.Equal(10.8987, v.SrcData.InletPressure.GetValue(M), 3)
        Assert.Equal(3.7093, v.SrcData.PresAllow.GetValue(M), 3)
        Assert.Equal(5461.6, v.SrcData.RatedFlow.GetValue(M), 0)
        v.MAWP.SetValue(M, 20)
        v.UpdateValues()
        Assert.Equal(21.8987, v.SrcData.InletPressure.GetValue(M), 3)
        Assert.Equal(6.7093, v.SrcData.PresAllow.GetValue(M), 3)
        Assert.Equal(10974.0, v.SrcData.RatedFlow.GetValue(M), 0)
    End Sub

    <Fact>
    Public Sub AllScenariosAreReRatedAndUserValuesKept()
        Dim app = StartWithNewCase()
        Dim scen2 = app.CreateNewScenario()
        Dim v = ValveJ(app).Valve1
        Dim sd1 = app.GetScenarios()(0).GetSourceData(v.UID), sd2 = scen2.GetSourceData(v.UID)
        sd1.UserSpecifiedRatedFlow = True
        sd1.RatedFlow.SetValue(M, 123)
        sd2.Contingency = en_Contingency.Fire
        v.ValveType = en_ValveType.Conventional
        app.CurrentCase.UpdateRatedFlowForAllSourcesAllScenarios(True)
        Assert.Equal(123, sd1.RatedFlow.GetValue(M), 6)
        Assert.Equal(1.9120, sd1.PresAllow.GetValue(M), 3)
        ' Fire: 21% accumulation, and the conventional valve's MABP with it.
        Assert.Equal(11.8872, sd2.InletPressure.GetValue(M), 3)
        Assert.Equal(2.9005, sd2.PresAllow.GetValue(M), 3)
        Assert.Equal(5461.6 * 11.8872 / 10.8987, sd2.RatedFlow.GetValue(M), 0)
        ' A control valve keeps its flow while it stays critical: MABP = 0.528 x inlet pressure.
        Dim cv = CType(app.CreateNewUnitOperationObject(Nothing, GetType(ControlValve)), ControlValve)
        cv.SrcData.UserSpecifiedMABP = False
        cv.SrcData.InletPressure.SetValue(M, 20)
        cv.UpdateValues()
        Assert.Equal(10.56, cv.SrcData.PresAllow.GetValue(M), 6)
    End Sub

    <Fact>
    Public Sub OldCaseReviewRefreshesRatingMethodAndReRates()
        Dim app = StartWithNewCase()
        Dim v = ValveJ(app).Valve1
        Dim sd = v.SrcData
        sd.NeedsRatingMethodFixup = True
        sd.RatingCode = en_PSVRatingCode.API_1993
        sd.RatingPhase = en_PSVPhase.Steam
        app.CurrentCase.UpdateAPIRatingCode = True
        app.CurrentCase.RecalculateSources = True
        app.CurrentCase.ProcessUpdateDialogResults()
        Assert.Equal(en_PSVRatingCode.API_2014, sd.RatingCode)
        Assert.Equal(en_PSVRatingMethod.APISteam, sd.RatingMethod)
        Assert.False(sd.NeedsRatingMethodFixup)
        ' Napier: W = A P1 Kd / 190.5.
        Assert.Equal(1.287 * 645.16 * 1089.87 * 0.975 / 190.5, sd.RatedFlow.GetValue(M), 0)
    End Sub

    <Fact>
    Public Sub OutletTemperaturesOfARatedCaseReachTheSources()
        Dim app = StartWithNewCase()
        app.CreateNewComponent(New Component(1, 16.04, "Methane", "1", -161.5, 4599, -82.6, 0.0986, 0.011, 0.011, 0.0986))
        Dim n = BuildTestNetwork(app)
        For Each p In {n.Pipe1, n.Pipe2, n.Header}
            p.Length.SetValue(M, 50)
            p.InternalDiameter.SetValue(M, 200)
        Next
        For Each v In {n.Valve1, n.Valve2}
            v.SrcData.Composition(0) = 1.0
            v.SrcData.MassFlow.SetValue(M, 10000)
            v.SrcData.InletTemp.SetValue(M, If(v Is n.Valve1, 40, 60))
        Next
        app.GetSolver().RunRating()
        Dim s = app.GetCurrentScenario()
        Dim t1 = s.GetResult(n.Pipe1.UID).Temperature(0).GetValue(M)
        Assert.InRange(t1, 0, 90)
        ' Each valve's pipe starts at its valve's outlet temperature, worked out from the relieving
        ' state (not the 25 C estimate); the header after the tee lies between the two.
        Dim t2 = s.GetResult(n.Pipe2.UID).Temperature(0).GetValue(M), tHeader = s.GetResult(n.Header.UID).Temperature(0).GetValue(M)
        Assert.InRange(t1, 37, 40.01)
        Assert.InRange(t2, 57, 60.01)
        Assert.InRange(tHeader, t1 + 1, t2 - 1)
        ' A temperature not calculated (-32767) leaves the source as it was.
        s.GetResult(n.Pipe2.UID).Temperature(0).InternalValue = Empty
        ' Stale source temperatures, set without clearing the results.
        app.CurrentCase.ScenManager.DisableDirty()
        n.Valve1.SrcData.OutletTemperature.SetValue(M, 99)
        n.Valve2.SrcData.OutletTemperature.SetValue(M, 99)
        app.CurrentCase.ScenManager.EnableDirty()
        app.CurrentCase.UpdateSrcOutTempForAllSourcesAllScenarios()
        Assert.Equal(t1, n.Valve1.SrcData.OutletTemperature.GetValue(M), 6)
        Assert.Equal(99, n.Valve2.SrcData.OutletTemperature.GetValue(M), 6)
    End Sub

    <Fact>
    Public Sub ReRatingANonCurrentScenarioFlashesItsSourceData()
        Dim app = StartWithNewCase()
        app.CreateNewComponent(New Component(1, 16.043, "Methane", "74-82-8", "HC", 0, 35.7, 0, 0, 0, 0, 111.7, 0.011, 0.011, 45.99, 1, 300, 190.56, 0.099, 0.099, -32767, -32767, 19.5, 802600))
        Dim scen2 = app.CreateNewScenario()
        Dim v = ValveJ(app).Valve1
        Dim sd2 = scen2.GetSourceData(v.UID)
        For Each s In app.GetScenarios()
            s.GetSourceData(v.UID).Composition(0) = 1.0
        Next
        sd2.Contingency = en_Contingency.Fire
        app.CurrentCase.UpdateRatedFlowForAllSourcesAllScenarios(True)
        ' The fire scenario is not current: its own flash at 11.89 bar gives k of methane, not
        ' the C = 0.0239 of k unknown, so it rates as it does once it is current.
        Assert.InRange(sd2.CpCvRatio.Value, 1.2, 1.35)
        Dim w2 As Double = sd2.RatedFlow.GetValue(M)
        app.CurrentCase.CurrentScenario = scen2
        v.UpdateValues()
        Assert.Equal(w2, sd2.RatedFlow.GetValue(M), 1)
    End Sub

    ''' <summary>
    ''' A pipe into the separator with results: 360 kgmole/h, 90% vapour (mol weight 20,
    ''' 5 kg/m3, 0.01 cP), 10% liquid (100, 700 kg/m3).
    ''' </summary>
    Private Shared Sub FeedInto(ByVal app As FlarenetApplication, ByVal sep As UnitOperationBase)
        Dim p = CType(app.CreateNewUnitOperationObject(Nothing, GetType(Pipe)), Pipe)
        p.AddConnection(ConnectionPosition.AtEndPoint, New ConnectionInfo(ConnectionPosition.AtStartPoint, sep))
        Dim s = app.GetCurrentScenario()
        Dim r = s.CreateResult(p)
        s.UpdateResult(p.UID, r)
        r.MassFlow.SetValue(M, 10080)
        r.MolarFlow.SetValue(M, 360)
        For Each ph In {New With {.Id = en_Phase.Vapour, .F = 0.9, .Mw = 20.0, .Rho = 5.0}, New With {.Id = en_Phase.MixedLiquid, .F = 0.1, .Mw = 100.0, .Rho = 700.0}}
            Dim phase As New Phase(s.Name, p.Name, 1, ph.Id)
            phase.Fraction = ph.F : phase.Molwt = ph.Mw
            phase.Density.SetValue(M, ph.Rho)
            phase.Viscosity.SetValue(M, 0.01)
            r.Phase(1, ph.Id) = phase
        Next
    End Sub

    <Fact>
    Public Sub SeparatorsAreRatedFromTheScenarioResults()
        Dim app = StartWithNewCase()
        Dim sep = CType(app.CreateNewUnitOperationObject(Nothing, GetType(HorizontalSeparator)), HorizontalSeparator)
        Dim vsep = CType(app.CreateNewUnitOperationObject(Nothing, GetType(VerticalSeparator)), VerticalSeparator)
        FeedInto(app, sep)
        FeedInto(app, vsep)
        sep.RateSeparator = True
        sep.Diameter.SetValue(M, 2000)
        sep.Length.SetValue(M, 6000)
        sep.InletToOutletLength.SetValue(M, 5000)
        sep.RatingMaxDropletDiameterRequired.SetValue(M, 0.15)
        vsep.RateSeparator = True
        vsep.Diameter.SetValue(M, 2000)
        vsep.RatingMaxDropletDiameterRequired.SetValue(M, 0.15)
        Dim s = app.GetCurrentScenario()
        Dim sd = s.GetSeparatorData(sep.UID), vd = s.GetSeparatorData(vsep.UID)
        Sizing.RateAllSeparatorsForAScenario(s)
        ' Horizontal: 30 min of liquid fills to 388 mm; the vapour above carries droplets below
        ' about 36 microns (34 by Stokes) past 5 m.
        Assert.Equal(388.2, sd.RatingHoldupLiquidLevel.GetValue(M), 0)
        Assert.InRange(sd.RatingMaxDropletDiameterRated.GetValue(M), 0.034, 0.038)
        Assert.False(sd.ProbSeparation)
        Assert.False(sd.ProbOverfill)
        Assert.True(sd.MinSepPathLength.GetValue(M) < 5000)
        ' Vertical: vapour rising at 0.115 m/s carries droplets below 65 microns; 150 microns
        ' settle at 0.35 m/s, which a diameter of 1145 mm would give.
        Assert.InRange(vd.RatingMaxDropletDiameterRated.GetValue(M), 0.063, 0.066)
        Assert.Equal(1145, vd.MinSepPathLength.GetValue(M), 0)
        Assert.Equal(0.35, vsep.Vsettling.GetValue(M), 2)
        Assert.False(vd.ProbSeparation)
        sep.RatingMaxDropletDiameterRequired.SetValue(M, 0.02)
        vsep.RatingMaxDropletDiameterRequired.SetValue(M, 0.05)
        Sizing.RateAllSeparatorsForAScenario(s)
        Assert.True(sd.ProbSeparation)
        Assert.True(vd.ProbSeparation)
        Assert.True(sd.MinSepPathLength.GetValue(M) > 5000)
        ' Four hours of hold-up fill the drum.
        sep.RatingHoldupTime.SetValue(M, 240)
        Sizing.RateAllSeparatorsForAScenario(s)
        Assert.True(sd.ProbOverfill)
        Assert.True(sep.Violation())
    End Sub

    <Fact>
    Public Sub AIVScreenFlagsAPipeOverItsLimitOnly()
        Dim app = StartWithNewCase()
        Dim n = BuildTestNetwork(app)
        Dim s = app.GetCurrentScenario()
        app.GetSolver().DoAIVScreening = True
        app.GetSolver().AIVScreeningSelection = en_AIVScreeningSelection.FixedAPI
        n.Pipe1.HasAIVFailurePoints = True
        For Each pair In {New With {.P = n.Pipe1, .Spl = 160.0}, New With {.P = n.Pipe2, .Spl = 150.0}}
            Dim r = s.CreateResult(pair.P)
            s.UpdateResult(pair.P.UID, r)
            r.SPL(0).SetValue(M, pair.Spl)
            r.AnalyseResults(pair.P)
        Next
        Assert.Equal(en_ScreeningResult.ScreeningConcern, s.GetResult(n.Pipe1.UID).ProbAIV)
        Assert.Equal(en_ScreeningResult.ScreeningOk, s.GetResult(n.Pipe2.UID).ProbAIV)
    End Sub

    <Fact>
    Public Sub AIVCurveAndLikelihoodOfFailureRules()
        Dim app = StartWithNewCase()
        Dim solver = app.GetSolver()
        Dim allowed As Double, x As Double, name As String = Nothing
        ' Carucci-Mueller: external D/t 52 allows 167.1 dB; D/t beyond the curve is out of range.
        solver.AIVScreeningSelection = en_AIVScreeningSelection.CurvePublished
        Assert.Equal(en_ScreeningResult.ScreeningOk, solver.AIVScreen.ScreenPipe(500, 10, 167, True, False, False, allowed, x, name))
        Assert.Equal(167.1, allowed, 6)
        Assert.Equal(en_ScreeningResult.ScreeningConcern, solver.AIVScreen.ScreenPipe(500, 10, 168, True, False, False, allowed, x, name))
        Assert.Equal(en_ScreeningResult.ScreeningOutOfRange, solver.AIVScreen.ScreenPipe(500, 1, 150, True, False, False, allowed, x, name))
        ' Energy Institute: D/t 52 gives the limit 167.1 dB; a weldolet is medium from 4.4 dB
        ' above it and high from 15.6 dB, a contoured fitting lasts ten times longer.
        solver.AIVScreeningSelection = en_AIVScreeningSelection.EnergyInstitute
        Assert.Equal(en_ScreeningResult.ScreeningOk, solver.AIVScreen.ScreenPipe(500, 10, 171, True, True, False, allowed, x, name))
        Assert.Equal(171.55, allowed, 2)
        Assert.Equal(en_ScreeningResult.ScreeningConcernMediumLOF, solver.AIVScreen.ScreenPipe(500, 10, 172, True, True, False, allowed, x, name))
        Assert.Equal(en_ScreeningResult.ScreeningConcernHighLOF, solver.AIVScreen.ScreenPipe(500, 10, 183, True, True, False, allowed, x, name))
        Assert.Equal(en_ScreeningResult.ScreeningOk, solver.AIVScreen.ScreenPipe(500, 10, 172, True, False, False, allowed, x, name))
        Assert.Equal(en_ScreeningResult.ScreeningConcernNoPtOfFailure, solver.AIVScreen.ScreenPipe(500, 10, 183, False, True, False, allowed, x, name))
    End Sub

End Class
