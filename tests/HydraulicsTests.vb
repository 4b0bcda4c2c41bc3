Imports Xunit
Imports FlarenetFramework

''' <summary>
''' Calculation jobs with the Hydraulics engine: choosing it, rating with it and running dynamics.
''' </summary>
Public Class HydraulicsTests

    ''' <summary>
    ''' A new case with methane and propane and the test network (as the rating tests build it):
    ''' 150 mm valve pipes of 50 m, a 250 mm header of 100 m, a K = 2 tip; both valves relieve
    ''' 20000 kg/h of methane at 40 C from 20 bar.
    ''' </summary>
    Private Shared Function Build(ByRef n As TestNetwork) As FlarenetApplication
        Dim app = StartWithNewCase()
        app.CurrentCase.SetCurrentUnit(Common.en_Units.Metric)
        app.CreateNewComponent(New Component(1, 16.043, "Methane", "74-82-8", "HC", 0, 35.7, 0, 0, 0, 0, 111.7, 0.011, 0.011, 45.99, 1, 300, 190.56, 0.099, 0.099, -32767, -32767, 19.5, 802600))
        app.CreateNewComponent(New Component(4, 44.097, "Propane", "74-98-6", "HC", 0, 73.6, 0, 0, 0, 0, 231.1, 0.152, 0.152, 42.48, 1, 507, 369.83, 0.2, 0.2, -32767, -32767, 12.4, 2043100))
        n = BuildTestNetwork(app)
        For Each p In {n.Pipe1, n.Pipe2, n.Header}
            p.Length.Value = If(p Is n.Header, 100, 50)
            p.InternalDiameter.Value = If(p Is n.Header, 254.46, 154.08)
            p.Temperature.Value = 15
        Next
        n.Tip.Diameter.Value = 254.46
        n.Tip.FittingLossCoefficient = 2
        For Each v In {n.Valve1, n.Valve2}
            With v.SrcData
                .MassFlow.Value = 20000
                .InletTemp.Value = 40
                .InletPressure.Value = 20
                .Composition.Basis.Value = Common.en_Basis.MoleFractions
                .Composition(0) = 1.0
                .Composition(1) = 0.0
            End With
        Next
        Return app
    End Function

    Private Shared Function Errors(ByVal app As FlarenetApplication) As String
        app.CurrentCase.ErrorMessageManager.SyncWithSizingErrors()
        Return String.Join(" | ", app.CurrentCase.ErrorMessageManager.ErrorMessages.Where(Function(m) m.ErrorType = en_ErrorType.Error).Select(Function(m) m.Description & If(m.Exception Is Nothing, "", ": " & m.Exception.ToString())))
    End Function

    <Fact>
    Public Sub HydraulicsEngineRatesTheNetworkLikeTheFnetEngine()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        app.GetSolver().RunRating()
        Dim fnet As Double = n.Valve1.SrcData.PresCalc.Value
        app.SolverOption = Common.en_SolverOption.HYDRACALC
        app.GetSolver().CheckSolverEngine()
        Assert.IsType(Of HydraSolverEngine)(app.GetSolver().Engine)
        app.GetSolver().RunRating()
        Dim r As Result = n.Header.ResObj
        Assert.InRange(n.Valve1.SrcData.PresCalc.Value / fnet, 0.8, 1.25)
        Assert.True(r.PresStatic(0).Value > r.PresStatic(1).Value AndAlso r.PresStatic(1).Value > app.GetSolver().AtmosphericPressure.Value, Errors(app))
        Assert.Equal(40000, r.MassFlow.Value, 3)
        Assert.InRange(r.FrictionFactor, 0.005, 0.05)
        Assert.True(r.Reynolds.Value > 100000.0 AndAlso r.dp_F.Value > 0 AndAlso r.Equivlength.Value >= 100)
        Assert.InRange(r.VelVapNonRated(0).Value / r.Velocity(0).Value, 0.99, 1.01)
        app.CreateNewCase()
        Assert.IsType(Of ReliefValve)(app.CreateNewUnitOperationObject(Nothing, GetType(ReliefValve)))
    End Sub

    ''' <summary>
    ''' Dynamics with the Hydraulics engine on valve 1 - pipe - separator - header - tip, from a
    ''' rating with detailed results: the valve doubles its flow at 0 s; the separator fills, so
    ''' the header flow (its outflow) rises towards the new inflow step by step; a stop ends the
    ''' run after one more step and a reset solves the starting state again.
    ''' </summary>
    <Fact>
    Public Sub DynamicRunFillsTheSeparatorAfterAFlowStepStopsAndResets()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        Dim sep = CType(app.CreateNewUnitOperationObject(Nothing, GetType(HorizontalSeparator)), HorizontalSeparator)
        sep.Diameter.Value = 1500
        n.Pipe1.AddConnection(ConnectionPosition.AtEndPoint, New ConnectionInfo(ConnectionPosition.AtStartPoint, sep))
        n.Header.AddConnection(ConnectionPosition.AtStartPoint, New ConnectionInfo(ConnectionPosition.AtEndPoint, sep))
        n.Valve2.SrcData.MassFlow.Value = 0
        app.SolverOption = Common.en_SolverOption.HYDRACALC
        app.GetSolver().CheckSolverEngine()
        Dim dyn = app.GetSolver().Dynamic
        dyn.CompositionalTracking = Common.en_YesNo.Yes
        app.GetCurrentScenario().CollectDetailedResults = True
        app.GetSolver().RunRating()
        With n.Valve1.DynamicBoundary
            .ValveOpenTime.Value = 0
            .Curve.Points(0).Value.Value = 40000
        End With
        dyn.Integrator.StepSize.InternalValue = 1
        dyn.Integrator.DisplayInterval.InternalValue = 1
        dyn.Integrator.EndTime.InternalValue = 5
        Dim outflow As New List(Of Double)
        Dim onStep As Solver.DynamicDataUpdatedEventHandler = Sub()
                                                                  outflow.Add(n.Header.ResObj.MassFlow.Value)
                                                                  If outflow.Count = 3 Then app.GetSolver().StopDynamics()
                                                              End Sub
        AddHandler Solver.DynamicDataUpdated, onStep
        Try
            app.GetSolver().RunDynamics()
        Finally
            RemoveHandler Solver.DynamicDataUpdated, onStep
        End Try
        ' A stop lets one more step run: four display steps of the five.
        Assert.True(outflow.Count = 4 AndAlso dyn.Integrator.CurrentTime.InternalValue = 4, Errors(app) & String.Join(";", outflow))
        Assert.Equal(40000, n.Pipe1.ResObj.MassFlow.Value, 3)
        Assert.Equal(20000, outflow(0), 0)
        For k As Integer = 1 To 3
            Assert.True(outflow(k) > outflow(k - 1) AndAlso outflow(k) < 40000, String.Join(";", outflow))
        Next
        app.GetSolver().ResetDynamics()
        Assert.Equal(20000, n.Header.ResObj.MassFlow.Value, 3)
    End Sub

    ''' <summary>
    ''' Dynamics with a relieving vessel (tank boundary) on valve 1: the vessel blows down through
    ''' its resistance valve, so its pressure falls step by step and the valve's flow with it.
    ''' </summary>
    <Fact>
    Public Sub DynamicRunBlowsDownATankSource()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        app.SolverOption = Common.en_SolverOption.HYDRACALC
        app.GetSolver().CheckSolverEngine()
        Dim dyn = app.GetSolver().Dynamic
        dyn.PVT.MinimumPressure.InternalValue = 50
        dyn.PVT.MaximumPressure.InternalValue = 40000
        dyn.PVT.CompositionSource = Common.en_PVTTableCompositionSource.CopyFromTank
        dyn.PVT.AssociatedSourceName = n.Valve1.Name

        app.GetCurrentScenario().CollectDetailedResults = True
        app.GetSolver().RunRating()
        With n.Valve1.DynamicBoundary
            .BoundaryType = Common.en_DynamicBoundaryType.Tank
            .ValveOpenTime.Value = 0
            .DynTank.Height.Value = 5
            .DynTank.Diameter.Value = 2
            .DynTank.VesselPressure.Value = 20
            .DynTank.VesselTemperature.Value = 40
            CType(.ValveModel, SimpleResistanceValveModel).Resistance.Value = 30000
            CType(.ValveModel, SimpleResistanceValveModel).ValveOpenFraction.Value = 100
        End With
        dyn.Integrator.StepSize.InternalValue = 1
        dyn.Integrator.DisplayInterval.InternalValue = 1
        dyn.Integrator.EndTime.InternalValue = 4
        Dim p As New List(Of Double), flow As New List(Of Double)
        Dim onStep As Solver.DynamicDataUpdatedEventHandler = Sub()
                                                                  p.Add(n.Valve1.DynamicBoundary.CurrentPressure.Value)
                                                                  flow.Add(n.Pipe1.ResObj.MassFlow.Value)
                                                              End Sub
        AddHandler Solver.DynamicDataUpdated, onStep
        Try
            app.GetSolver().RunDynamics()
        Finally
            RemoveHandler Solver.DynamicDataUpdated, onStep
        End Try
        Assert.True(p.Count = 4, Errors(app))
        For k As Integer = 1 To 3
            Assert.True(p(k) < p(k - 1) AndAlso flow(k) > 0, String.Join(";", p) & " | " & String.Join(";", flow))
        Next
        ' The back pressure settles in the first step; from then on the flow falls with the vessel.
        Assert.True(flow(3) < flow(2) AndAlso flow(2) < flow(1), String.Join(";", flow))
        ' Bounds of 50 and 40000 kPa spread the property table's pressures as the fixed grid does.
        Assert.Equal({100000.0, 37500000.0, 40000000.0}, {1, 38, 39}.Select(Function(k) Math.Round(dyn.PVT.Pressures(k))))
        ' The table takes the tank's methane, all vapour at the vessel's pressure and temperature.
        Dim tankLiquid = String.Format(Globalization.CultureInfo.InvariantCulture, FnetResources.Resources.Dynamics_PVTForTank, n.Valve1.Name)
        Assert.DoesNotContain(app.CurrentCase.ErrorMessageManager.ErrorMessages, Function(m) m.Description = tankLiquid)
    End Sub

    ''' <summary>
    ''' The checks the Hydraulics jobs rest on: a pipe without its ambient temperature stops the
    ''' rating with "Invalid Input Data"; dynamics from a rating without detailed results is refused
    ''' (Dynamics_InvalidScenario) and the clock does not move.
    ''' </summary>
    <Fact>
    Public Sub HydraulicsEngineRefusesAPipeWithoutTemperatureAndDynamicsWithoutDetailedResults()
        Dim n As TestNetwork = Nothing
        Dim app = Build(n)
        app.SolverOption = Common.en_SolverOption.HYDRACALC
        app.GetSolver().CheckSolverEngine()
        n.Pipe1.Temperature.Value = -32767
        app.GetSolver().RunRating()
        Assert.Contains("Pipe1 - Invalid Input Data", Errors(app))
        Assert.Equal(-32767, n.Valve1.SrcData.PresCalc.Value)
        n.Pipe1.Temperature.Value = 15
        app.GetSolver().RunRating()
        n.Valve1.DynamicBoundary.ValveOpenTime.Value = 0
        app.GetSolver().Dynamic.Integrator.EndTime.InternalValue = 2
        app.GetSolver().RunDynamics()
        Assert.Contains(FnetResources.Resources.Dynamics_InvalidScenario, Errors(app))
        Assert.Equal(0, app.GetSolver().Dynamic.Integrator.CurrentTime.InternalValue)
    End Sub

End Class
