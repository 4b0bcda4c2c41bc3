Namespace NetworkSolver

    ''' <summary>
    ''' Relief valve rating helpers: relieving pressure, maximum allowable back pressure (MABP)
    ''' and rated flow of the sources. Pressures and temperatures are metric.
    ''' </summary>
    Public Module Sizing

        ''' <summary>
        ''' Receives the name of the unit operation being rated, for progress reports.
        ''' </summary>
        Public Delegate Sub UONameDelegate(ByVal uoName As String)

        ''' <summary>
        ''' Relieving pressure from MAWP with the API 521 accumulation: 21% for fire, 16% for
        ''' more than one valve, else 10% of the gauge MAWP.
        ''' </summary>
        ''' <param name="mawp">Maximum allowable working pressure, metric (absolute).</param>
        ''' <param name="valveCount">Number of valves relieving the system.</param>
        ''' <param name="contingency">Common.en_Contingency of the source.</param>
        Public Function UpdatePsvReliefPressure(ByVal mawp As Double, ByVal valveCount As Integer, ByVal contingency As Integer) As Double
            If Common.IsEmpty(mawp) Then Return Common.Empty
            Dim patm As Double = UnitConversion.GetValueInSpecifiedUnit(Common.en_Units.Metric, FlarenetApplication.Instance.GetSolver().AtmosphericPressure.InternalValue, Common.en_UnitEnum.Pressure)
            Dim accumulation As Double
            If contingency = Common.en_Contingency.Fire Then
                accumulation = 0.21
            ElseIf valveCount > 1 Then
                accumulation = 0.16
            Else
                accumulation = 0.1
            End If
            Return mawp + accumulation * (mawp - patm)
        End Function

        ''' <summary>
        ''' Maximum allowable back pressure of a valve (absolute, metric: bar, C, mm). The valve
        ''' gives the limit as a share of the set pressure (maxWorkingPres) above atmospheric:
        ''' a conventional valve takes its accumulation (10%, 16% for several valves, 21% for
        ''' fire), a balanced-bellows valve the back pressure up to which API 520 keeps Kb at 1
        ''' (30%, 38%, 50% for those accumulations); a pilot valve, and a control valve
        ''' (valveKind 3), keep their capacity while the flow stays critical, so their limit is
        ''' the critical pressure ratio 0.528 (k = 1.4) of the relieving or inlet pressure. With an
        ''' outlet pipe the limit is at most the pipe's pressure rating by ASME B31.3:
        ''' P = 2 S t / (Do - 2 Y t), Y = 0.4, S the allowable stress of the material at the
        ''' temperature.
        ''' </summary>
        Public Function UpdateMabp(ByVal valveKind As Common.en_ValveType, ByVal maxWorkingPres As Double, ByVal contingency As Integer, ByVal valveCount As Integer, ByVal hasInletPipe As Boolean, ByVal material As Common.en_Material, ByVal diam As Double, ByVal thick As Double, ByVal temperature As Double, ByVal patm As Double) As Double
            If Common.IsEmpty(maxWorkingPres) Then Return Common.Empty
            Dim mabp As Double
            Select Case CInt(valveKind)
                Case Common.en_ValveType.Conventional
                    mabp = patm + If(contingency = Common.en_Contingency.Fire, 0.21, If(valveCount > 1, 0.16, 0.1)) * (maxWorkingPres - patm)
                Case Common.en_ValveType.Balanced
                    mabp = patm + If(contingency = Common.en_Contingency.Fire, 0.5, If(valveCount > 1, 0.38, 0.3)) * (maxWorkingPres - patm)
                Case Common.en_ValveType.Pilot
                    mabp = CRITICAL_RATIO * UpdatePsvReliefPressure(maxWorkingPres, valveCount, contingency)
                Case Else
                    mabp = CRITICAL_RATIO * maxWorkingPres
            End Select
            If hasInletPipe AndAlso diam > 0 AndAlso thick > 0 Then
                ' Allowable stress in MPa against temperature in C (ASME B31.3 Table A-1, A106 B
                ' and A312 TP304), interpolated; 1 MPa = 10 bar.
                Dim tab As Double(,) = If(material = Common.en_Material.StainlessSteel,
                    New Double(,) {{38, 138}, {100, 115}, {200, 101}, {300, 90}, {400, 82}},
                    New Double(,) {{38, 138}, {200, 138}, {300, 132}, {400, 121}})
                Dim t As Double = If(Common.IsEmpty(temperature), tab(0, 0), temperature)
                Dim s As Double = tab(tab.GetUpperBound(0), 1)
                For i As Integer = 0 To tab.GetUpperBound(0)
                    If t <= tab(i, 0) Then
                        s = If(i = 0, tab(0, 1), tab(i - 1, 1) + (tab(i, 1) - tab(i - 1, 1)) * (t - tab(i - 1, 0)) / (tab(i, 0) - tab(i - 1, 0)))
                        Exit For
                    End If
                Next
                Dim outside As Double = diam + 2 * thick
                mabp = Math.Min(mabp, patm + 10.0 * 2 * s * thick / (outside - 2 * 0.4 * thick))
            End If
            Return mabp
        End Function

        ''' <summary>
        ''' Critical pressure ratio of an ideal gas with k = 1.4.
        ''' </summary>
        Private Const CRITICAL_RATIO As Double = 0.528

        ''' <summary>
        ''' The source data of the valve in the current scenario, or in every scenario.
        ''' </summary>
        Private Function ScenarioData(ByVal rv As SourceBase, ByVal allScenarios As Boolean) As List(Of SourceData)
            Dim list As New List(Of SourceData)
            If allScenarios Then
                For Each s As Scenario In FlarenetApplication.Instance.GetScenarios()
                    If s.GetSourceData(rv.UID) IsNot Nothing Then list.Add(s.GetSourceData(rv.UID))
                Next
            ElseIf rv.SrcData IsNot Nothing Then
                list.Add(rv.SrcData)
            End If
            Return list
        End Function

        ''' <summary>
        ''' Updates the MABP of the relief valve in the current scenario, or in all scenarios,
        ''' from its MAWP, type, count, the scenario's contingency and outlet temperature and the
        ''' pipe at its outlet. A user-specified MABP is kept.
        ''' </summary>
        Public Sub UpdatePsvMabp(ByVal rv As ReliefValve, ByVal allScenarios As Boolean, ByVal quiet As Boolean)
            For Each sd As SourceData In ScenarioData(rv, allScenarios)
                If Not sd.UserSpecifiedMABP Then PsvMabp(rv, sd)
            Next
        End Sub

        ''' <summary>
        ''' Sets the MABP of the relief valve in one scenario's source data.
        ''' </summary>
        Private Sub PsvMabp(ByVal rv As ReliefValve, ByVal sd As SourceData)
            Dim patm As Double = FlarenetApplication.Instance.GetSolver().AtmosphericPressure.GetValue(Common.en_Units.Metric)
            Dim pipe As Pipe = TryCast(rv.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint), Pipe)
            Dim mawp As Double = rv.MAWP.GetValue(Common.en_Units.Metric)
            Dim temperature As Double = sd.OutletTemperature.GetValue(Common.en_Units.Metric)
            If pipe Is Nothing Then
                sd.PresAllow.SetValue(Common.en_Units.Metric, UpdateMabp(rv.ValveType, mawp, sd.Contingency, rv.ValveCount.Value, False, Common.en_Material.CarbonSteel, 0, 0, temperature, patm))
            Else
                sd.PresAllow.SetValue(Common.en_Units.Metric, UpdateMabp(rv.ValveType, mawp, sd.Contingency, rv.ValveCount.Value, True, pipe.Material, pipe.InternalDiameter.GetValue(Common.en_Units.Metric), pipe.WallThickness.GetValue(Common.en_Units.Metric), temperature, patm))
            End If
        End Sub

        ''' <summary>
        ''' Updates the rated flow of the relief valve in the current scenario, or in all
        ''' scenarios, from its orifice area times the valve count and the scenario's relieving
        ''' conditions (API 520). A user-specified rated flow is kept, and so is the old value
        ''' when the conditions are incomplete.
        ''' </summary>
        Public Sub UpdatePsvRatedFlow(ByVal rv As ReliefValve, ByVal allScenarios As Boolean, ByVal quiet As Boolean)
            For Each sd As SourceData In ScenarioData(rv, allScenarios)
                If sd.UserSpecifiedRatedFlow Then Continue For
                Dim w As Double = RatedFlow(rv, sd)
                If Not Common.IsEmpty(w) Then sd.RatedFlow.SetValue(Common.en_Units.Metric, w)
            Next
        End Sub

        ''' <summary>
        ''' Rated mass flow (kg/h) of API 520 Part I (SI form), or Empty.
        ''' Vapour (critical flow): W = A C Kd P1 Kb Kc sqrt(M / (T Z)), A in mm2, P1 in kPa abs,
        ''' T in K, C = 0.03948 sqrt(k (2/(k+1))^((k+1)/(k-1))), or 0.0239 when k is unknown, and
        ''' Z = 1 when unknown. Steam: W = A P1 Kd Kb Kc Kn / 190.5 (Napier). Liquid:
        ''' Q (L/min) = A Kd Kw Kc sqrt(dP / G) / 11.78. Kc is 0.9 behind a rupture disk.
        ''' </summary>
        Private Function RatedFlow(ByVal rv As ReliefValve, ByVal sd As SourceData) As Double
            ' The orifice area is held in m2 (SizingCorrelation's unit); here in mm2 for all valves.
            Dim area As Double = rv.ValveArea.InternalValue * 1000000.0 * Math.Max(rv.ValveCount.Value, 1)
            Dim p1 As Double = sd.InletPressure.GetValue(Common.en_Units.Metric) * 100.0
            If area <= 0 OrElse p1 <= 0 Then Return Common.Empty
            Dim kc As Double = If(sd.RuptureDisk, 0.9, 1.0)
            Dim kb As Double = If(sd.Kb > 0, sd.Kb, 1.0)
            Dim method As Common.en_PSVRatingMethod = sd.RatingMethod
            If method = Common.en_PSVRatingMethod.APILiquidCertified OrElse method = Common.en_PSVRatingMethod.APILiquidNonCertified OrElse
               (method <= 0 AndAlso sd.RatingPhase = Common.en_PSVPhase.NonflashingLiquid) Then
                Dim rho As Double = LiquidDensity(sd.Composition)
                Dim p2 As Double = If(sd.BackPressure.GetValue(Common.en_Units.Metric) > 0, sd.BackPressure.GetValue(Common.en_Units.Metric), FlarenetApplication.Instance.GetSolver().AtmosphericPressure.GetValue(Common.en_Units.Metric)) * 100.0
                If rho <= 0 OrElse p1 <= p2 Then Return Common.Empty
                Dim q As Double = area * If(sd.LiquidCd > 0, sd.LiquidCd, 0.65) * kb * kc * Math.Sqrt((p1 - p2) / (rho / 1000.0)) / 11.78
                Return q * 0.06 * rho
            End If
            Dim kd As Double = If(sd.VaporCd > 0, sd.VaporCd, 0.975)
            If method = Common.en_PSVRatingMethod.APISteam OrElse (method <= 0 AndAlso sd.RatingPhase = Common.en_PSVPhase.Steam) Then
                Dim kn As Double = If(p1 <= 10339, 1.0, (0.02764 * p1 - 1000) / (0.03324 * p1 - 1061))
                Return area * p1 * kd * kb * kc * kn / 190.5
            End If
            ' The scenario's source data is flashed at its relieving pressure first: k, Z and the
            ' inlet temperature come from that flash, whichever scenario is current.
            sd.Calculate(True, True, False)
            Dim t As Double = If(sd.InletTempSpec = Common.en_TemperatureSpec.Actual, sd.InletTemp.GetValue(Common.en_Units.Metric), sd.Tempincalc.GetValue(Common.en_Units.Metric))
            Dim m As Double = If(sd.VapourMolWt.Value > 0, sd.VapourMolWt.Value, sd.MolWt)
            If Common.IsEmpty(t) OrElse m <= 0 Then Return Common.Empty
            Dim k As Double = sd.CpCvRatio.Value
            Dim c As Double = If(k > 1, 0.03948 * Math.Sqrt(k * (2 / (k + 1)) ^ ((k + 1) / (k - 1))), 0.0239)
            Dim z As Double = If(sd.Compressibility.Value > 0, sd.Compressibility.Value, 1.0)
            Return area * c * kd * p1 * kb * kc * Math.Sqrt(m / ((t + 273.15) * z))
        End Function

        ''' <summary>
        ''' Liquid density (kg/m3) of a composition from the standard densities of its components,
        ''' 1 / sum(w / rho), or Empty.
        ''' </summary>
        Private Function LiquidDensity(ByVal comp As Composition) As Double
            Dim comps As List(Of Component) = FlarenetApplication.Instance.CurrentCase.GetComponents.ToList()
            Dim mass As Double = 0, volume As Double = 0
            For i As Integer = 0 To comps.Count - 1
                Dim x As Double = comp(i)
                If x <= 0 Then Continue For
                Dim w As Double = If(comp.Basis.Value = Common.en_Basis.MassFractions, x, x * comps(i).MolWt)
                If comps(i).StdDensity.InternalValue <= 0 Then Return Common.Empty
                mass += w : volume += w / comps(i).StdDensity.InternalValue
            Next
            Return If(volume > 0, mass / volume, Common.Empty)
        End Function

        ''' <summary>
        ''' Rates every relief valve of the case in every scenario: relieving pressure, MABP and
        ''' rated flow, keeping user-specified values; report receives each valve's name when it
        ''' is not Nothing. Unless must is set, scenarios in which the valve is ignored are left.
        ''' </summary>
        Public Sub RateAllReliefValvesForAllScenarios(ByVal must As Boolean, ByVal report As UONameDelegate)
            For Each rv As ReliefValve In FlarenetApplication.Instance.GetUnitOps().OfType(Of ReliefValve)()
                If report IsNot Nothing Then report(rv.Name)
                For Each sd As SourceData In ScenarioData(rv, True)
                    If sd.Ignored AndAlso Not must Then Continue For
                    If Not sd.UserSpecifiedRelievingPressure Then
                        sd.InletPressure.SetValue(Common.en_Units.Metric, UpdatePsvReliefPressure(rv.MAWP.GetValue(Common.en_Units.Metric), rv.ValveCount.Value, sd.Contingency))
                    End If
                    If Not sd.UserSpecifiedMABP Then PsvMabp(rv, sd)
                    Dim w As Double = If(sd.UserSpecifiedRatedFlow, Common.Empty, RatedFlow(rv, sd))
                    If Not Common.IsEmpty(w) Then sd.RatedFlow.SetValue(Common.en_Units.Metric, w)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Refreshes the API rating methods of the sources whose data came from an older rating
        ''' code: the code becomes API 2014 and a source without a method takes the solver's
        ''' default for its phase; updateLiquidMethod also gives liquid sources the solver's
        ''' non-flashing liquid method.
        ''' </summary>
        Public Sub RefreshAllRatingMethods(ByVal updateLiquidMethod As Boolean)
            Dim solver As Solver = FlarenetApplication.Instance.GetSolver()
            For Each src As SourceBase In FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)()
                For Each sd As SourceData In ScenarioData(src, True)
                    If Not sd.NeedsRatingMethodFixup Then Continue For
                    sd.RatingCode = Common.en_PSVRatingCode.API_2014
                    Dim liquid As Boolean = sd.RatingPhase = Common.en_PSVPhase.NonflashingLiquid
                    If sd.RatingMethod <= 0 OrElse (liquid AndAlso updateLiquidMethod) Then
                        Select Case sd.RatingPhase
                            Case Common.en_PSVPhase.NonflashingLiquid : sd.RatingMethod = solver.NonflashingLiquidMethod
                            Case Common.en_PSVPhase.FlashingLiquid : sd.RatingMethod = solver.FlashingLiquidMethod
                            Case Common.en_PSVPhase.TwoPhase : sd.RatingMethod = solver.TwoPhaseMethod
                            Case Common.en_PSVPhase.Steam : sd.RatingMethod = solver.SteamMethod
                            Case Else : sd.RatingMethod = solver.VaporMethod
                        End Select
                    End If
                    sd.NeedsRatingMethodFixup = False
                Next
            Next
        End Sub

        ''' <summary>
        ''' Rates every separator of the case that has rating switched on, from the results of
        ''' the scenario: settling velocity, droplet size and the separation and overfill checks.
        ''' The vapour and liquid entering come from the phase results of the inlet pipes at their
        ''' separator end; droplets settle at the terminal velocity of API 521 (drag coefficient
        ''' of a sphere by Clift and Gauvin). A horizontal drum first fills for its hold-up time
        ''' from its initial liquid level; the vapour then crosses the space above that level
        ''' along the inlet-to-outlet length while a droplet falls through its height. A vertical
        ''' drum separates the droplets that fall faster than the vapour rises.
        ''' </summary>
        Public Sub RateAllSeparatorsForAScenario(ByVal scen As Scenario)
            If scen Is Nothing Then Exit Sub
            For Each uo As UnitOperationBase In FlarenetApplication.Instance.GetUnitOps()
                Dim sd As SeparatorData = scen.GetSeparatorData(uo.UID)
                If sd Is Nothing Then Continue For
                Dim hsep As HorizontalSeparator = TryCast(uo, HorizontalSeparator)
                Dim vsep As VerticalSeparator = TryCast(uo, VerticalSeparator)
                If (hsep IsNot Nothing AndAlso hsep.RateSeparator) Then
                    RateSeparator(scen, sd, hsep, hsep.InletPipeList(), hsep.Diameter, hsep.RatingMaxDropletDiameterRequired, hsep.Vsettling)
                ElseIf (vsep IsNot Nothing AndAlso vsep.RateSeparator) Then
                    RateSeparator(scen, sd, vsep, vsep.InletPipeList(), vsep.Diameter, vsep.RatingMaxDropletDiameterRequired, vsep.Vsettling)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Rates one separator into sd and its settling velocity. SI units inside: m, m/s, kg/m3,
        ''' Pa.s, kg/s.
        ''' </summary>
        Private Sub RateSeparator(ByVal scen As Scenario, ByVal sd As SeparatorData, ByVal sep As UnitOperationBase, ByVal inlets As List(Of Pipe), ByVal diameter As DoubleSimVar, ByVal requiredDrop As DoubleSimVar, ByVal vsettling As DoubleSimVar)
            sd.RatingMaxDropletDiameterRated.Value = Common.Empty
            sd.MinSepPathLength.Value = Common.Empty
            sd.RatingHoldupLiquidLevel.Value = Common.Empty
            sd.ProbSeparation = False
            sd.ProbOverfill = False

            ' Vapour and liquid entering, from the phase results at each inlet pipe's separator end.
            Dim wv As Double = 0, wl As Double = 0, vapVol As Double = 0, liqVol As Double = 0, muSum As Double = 0, muMass As Double = 0
            For Each p As Pipe In inlets
                Dim r As Result = scen.GetResult(p.UID)
                If r Is Nothing Then Continue For
                Dim iEnd As Integer = If(p.GetPositionByConnectionObject(sep) = ConnectionPosition.AtEndPoint, 1, 0)
                Dim molarFlow As Double = Math.Abs(r.MolarFlow.GetValue(Common.en_Units.Metric)) / 3600.0
                For Each ph As Common.en_Phase In {Common.en_Phase.Vapour, Common.en_Phase.MixedLiquid}
                    Dim phase As Phase = r.Phase(iEnd, ph)
                    If phase Is Nothing OrElse phase.Fraction <= 0 OrElse phase.Molwt <= 0 Then Continue For
                    Dim rho As Double = phase.Density.GetValue(Common.en_Units.Metric)
                    If rho <= 0 Then Continue For
                    Dim w As Double = molarFlow * phase.Fraction * phase.Molwt
                    If ph = Common.en_Phase.Vapour Then
                        wv += w : vapVol += w / rho
                        Dim mu As Double = phase.Viscosity.GetValue(Common.en_Units.Metric)
                        If mu > 0 Then muSum += w * mu / 1000.0 : muMass += w
                    Else
                        wl += w : liqVol += w / rho
                    End If
                Next
            Next
            ' Without vapour phase results the body density and velocity of the solve are used.
            Dim rhoV As Double = If(vapVol > 0, wv / vapVol, sd.DenBody.GetValue(Common.en_Units.Metric))
            Dim rhoL As Double = If(liqVol > 0, wl / liqVol, Common.Empty)
            Dim muV As Double = If(muMass > 0, muSum / muMass, Common.Empty)
            Dim diam As Double = diameter.GetValue(Common.en_Units.Metric) / 1000.0
            If diam <= 0 OrElse rhoV <= 0 Then Exit Sub
            Dim dReq As Double = requiredDrop.GetValue(Common.en_Units.Metric) / 1000.0

            Dim hsep As HorizontalSeparator = TryCast(sep, HorizontalSeparator)
            Dim settle As Double ' settling velocity a droplet needs to be separated
            Dim fallHeight As Double = 0, vapVelocity As Double = 0, pathLength As Double = 0
            If hsep Is Nothing Then
                ' Vertical: the vapour rises through the whole body.
                settle = If(vapVol > 0, vapVol / Common.Area(diam), sd.VelBody.GetValue(Common.en_Units.Metric))
            Else
                ' Horizontal: the liquid level after the hold-up time, from the initial level, with
                ' the liquid entering less the pump-out.
                Dim bodyLength As Double = hsep.Length.GetValue(Common.en_Units.Metric) / 1000.0
                pathLength = hsep.InletToOutletLength.GetValue(Common.en_Units.Metric) / 1000.0
                If pathLength <= 0 Then pathLength = bodyLength
                If bodyLength <= 0 Then bodyLength = pathLength
                If bodyLength <= 0 Then Exit Sub
                Dim level As Double = Math.Max(hsep.InitialLiquidLevel.GetValue(Common.en_Units.Metric) / 1000.0, 0)
                Dim holdTime As Double = Math.Max(hsep.RatingHoldupTime.GetValue(Common.en_Units.Metric) * 60.0, 0)
                Dim pumpOut As Double = Math.Max(hsep.PumpoutRate.GetValue(Common.en_Units.Metric) / 3600.0, 0)
                Dim volume As Double = bodyLength * SegmentArea(diam, level) + holdTime * (liqVol - pumpOut)
                level = LevelFromArea(diam, Math.Max(volume, 0) / bodyLength)
                sd.RatingHoldupLiquidLevel.SetValue(Common.en_Units.Metric, level * 1000.0)
                ' The level may not rise above 95% of the diameter (the rule of the liquid level).
                sd.ProbOverfill = level > 0.95 * diam
                Dim vapArea As Double = Common.Area(diam) - SegmentArea(diam, level)
                fallHeight = diam - level
                If vapArea <= 0 OrElse fallHeight <= 0 Then
                    sd.ProbSeparation = True
                    Exit Sub
                End If
                Dim paths As Integer = Math.Max(hsep.NumFlowPaths.Value, 1)
                Dim vapFlow As Double = If(vapVol > 0, vapVol, sd.VelBody.GetValue(Common.en_Units.Metric) * Common.Area(diam))
                vapVelocity = vapFlow / paths / vapArea
                settle = fallHeight * vapVelocity / pathLength
            End If

            ' Droplets need a liquid density; without liquid there is nothing to separate.
            If rhoL <= rhoV OrElse settle <= 0 Then Exit Sub
            Dim dRated As Double = DropletForVelocity(settle, rhoL, rhoV, muV)
            sd.RatingMaxDropletDiameterRated.SetValue(Common.en_Units.Metric, dRated * 1000.0)
            If dReq > 0 Then
                Dim uReq As Double = TerminalVelocity(dReq, rhoL, rhoV, muV)
                vsettling.SetValue(Common.en_Units.Metric, uReq)
                If hsep Is Nothing Then
                    ' Vertical: the smallest diameter that separates the required droplet.
                    sd.MinSepPathLength.SetValue(Common.en_Units.Metric, Math.Sqrt(4.0 * settle * Common.Area(diam) / (Math.PI * uReq)) * 1000.0)
                Else
                    sd.MinSepPathLength.SetValue(Common.en_Units.Metric, vapVelocity * fallHeight / uReq * 1000.0)
                End If
                sd.ProbSeparation = dRated > dReq
            End If
        End Sub

        ''' <summary>
        ''' Terminal velocity (m/s) of a droplet of diameter d (m), API 521:
        ''' Uc = 1.15 sqrt(g d (rhoL - rhoV) / (rhoV C)), with C from the Reynolds number by the
        ''' Clift-Gauvin relation; without a viscosity the Newton value C = 0.44 is used.
        ''' </summary>
        Private Function TerminalVelocity(ByVal d As Double, ByVal rhoL As Double, ByVal rhoV As Double, ByVal mu As Double) As Double
            Dim c As Double = 0.44
            Dim u As Double = 0
            For i As Integer = 1 To 100
                u = 1.15 * Math.Sqrt(9.80665 * d * (rhoL - rhoV) / (rhoV * c))
                If mu <= 0 Then Exit For
                Dim re As Double = Math.Max(rhoV * u * d / mu, 0.000001)
                Dim cNew As Double = 24.0 / re * (1 + 0.15 * re ^ 0.687) + 0.42 / (1 + 42500.0 * re ^ -1.16)
                If Math.Abs(cNew - c) < 0.000001 * c Then Exit For
                c = 0.5 * (c + cNew)
            Next
            Return u
        End Function

        ''' <summary>
        ''' The droplet diameter (m) whose terminal velocity is u (m/s), by bisection on a log
        ''' scale between 0.1 micron and 100 mm.
        ''' </summary>
        Private Function DropletForVelocity(ByVal u As Double, ByVal rhoL As Double, ByVal rhoV As Double, ByVal mu As Double) As Double
            Dim lo As Double = 0.0000001, hi As Double = 0.1
            For i As Integer = 1 To 60
                Dim mid As Double = Math.Sqrt(lo * hi)
                If TerminalVelocity(mid, rhoL, rhoV, mu) < u Then lo = mid Else hi = mid
            Next
            Return Math.Sqrt(lo * hi)
        End Function

        ''' <summary>
        ''' Area of the circular segment below level h in a circle of diameter d.
        ''' </summary>
        Private Function SegmentArea(ByVal d As Double, ByVal h As Double) As Double
            If h <= 0 Then Return 0
            If h >= d Then Return Common.Area(d)
            Dim r As Double = d / 2.0
            Dim theta As Double = 2.0 * Math.Acos((r - h) / r)
            Return r * r * (theta - Math.Sin(theta)) / 2.0
        End Function

        ''' <summary>
        ''' The level whose segment area in a circle of diameter d is area (bisection).
        ''' </summary>
        Private Function LevelFromArea(ByVal d As Double, ByVal area As Double) As Double
            If area >= Common.Area(d) Then Return d
            If area <= 0 Then Return 0
            Dim lo As Double = 0, hi As Double = d
            For i As Integer = 1 To 60
                Dim mid As Double = (lo + hi) / 2.0
                If SegmentArea(d, mid) < area Then lo = mid Else hi = mid
            Next
            Return (lo + hi) / 2.0
        End Function

    End Module

End Namespace
