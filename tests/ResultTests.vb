Imports System.Data
Imports Xunit
Imports FlarenetFramework

''' <summary>
''' After a rating: results and violation flags per item, the report tables, and the messages of
''' the run.
''' </summary>
Public Class ResultTests

    ''' <summary>
    ''' M is the Metric unit set, which every SetCurrentUnit and SetValue call in this class uses
    ''' unless a test switches the case to British afterwards.
    ''' </summary>
    Private Const M As Common.en_Units = Common.en_Units.Metric

    ''' <summary>
    ''' Rates the test network with a knock-out drum between the header and the tip: methane,
    ''' 20000 kg/h from each valve at 40 C; Pipe1 150 mm, Pipe2 300 mm, header 250 mm, drum
    ''' outlet pipe 300 mm. Head limits: Mach 0.3 and vapour velocity 50 m/s.
    ''' </summary>
    Private Shared Function Rate(ByRef n As TestNetwork, ByRef sep As HorizontalSeparator) As FlarenetApplication
        ' The unit set is chosen before the component is created and before any value is written.
        ' As a result, the plain .Value assignments below are taken as metric. For example, the
        ' length of 50 written here is read back later as 50 / 0.3048, about 164.04, once the case
        ' is in British units.
        Dim app = StartWithNewCase()
        app.CurrentCase.SetCurrentUnit(M)
        ' With one component in the case, composition index 0 is methane, so setting it to 1.0
        ' below makes each source pure.
        app.CreateNewComponent(New Component(1, 16.043, "Methane", "74-82-8", "HC", 0, 35.7, 0, 0, 0, 0, 111.7, 0.011, 0.011, 45.99, 1, 300, 190.56, 0.099, 0.099, -32767, -32767, 19.5, 802600))
        ' n and sep are ByRef so the calling test gets the network's pipes, valves and drum back
        ' alongside the application.
        n = BuildTestNetwork(app)
        sep = CType(app.CreateNewUnitOperationObject(Nothing, GetType(HorizontalSeparator)), HorizontalSeparator)
        Dim outlet = CType(app.CreateNewUnitOperationObject(Nothing, GetType(Pipe)), Pipe)
        ' The header's end connection is removed before the drum is attached. The header therefore
        ' feeds the drum instead of the tip, and the new outlet pipe runs from the drum's outlet
        ' to the tip.
        n.Header.RemoveConnectionAt(ConnectionPosition.AtEndPoint)
        n.Header.AddConnection(ConnectionPosition.AtEndPoint, New ConnectionInfo(ConnectionPosition.AtStartPoint, sep))
        outlet.AddConnection(ConnectionPosition.AtStartPoint, New ConnectionInfo(ConnectionPosition.AtEndPoint, sep))
        outlet.AddConnection(ConnectionPosition.AtEndPoint, New ConnectionInfo(ConnectionPosition.AtStartPoint, n.Tip))
        ' With RateSeparator on, the first test expects the drum's separator data to carry a
        ' non-empty rating holdup liquid level.
        sep.RateSeparator = True
        ' The drum dimensions pass the unit set explicitly through SetValue, while the pipe and
        ' source values below rely on the case's current unit set.
        sep.Diameter.SetValue(M, 2000) : sep.Length.SetValue(M, 6000) : sep.InletToOutletLength.SetValue(M, 5000)
        ' The loop covers four pipes: the two branches, the header and the drum outlet, which is
        ' the count the pipe tables are checked against later.
        For Each p In {n.Pipe1, n.Pipe2, n.Header, outlet}
            p.Length.Value = 50
            ' The nested If picks 150 for Pipe1, 250 for the header and 300 for everything else,
            ' which here is Pipe2 and the drum outlet.
            p.InternalDiameter.Value = If(p Is n.Pipe1, 150, If(p Is n.Header, 250, 300))
        Next
        For Each v In {n.Valve1, n.Valve2}
            ' Both valves get the same load, so differences between Pipe1 and Pipe2 come only from
            ' their diameters.
            v.SrcData.MassFlow.Value = 20000 : v.SrcData.InletTemp.Value = 40 : v.SrcData.InletPressure.Value = 20
            v.SrcData.Composition(0) = 1.0
        Next
        ' The vapour velocity limit of 50 is one of the two limits that Pipe1 must exceed and
        ' Pipe2 must stay under in the first test.
        app.GetCurrentScenario().HeadVapVel.Value = 50
        app.GetCurrentScenario().CollectDetailedResults = True
        app.GetPreferences().ViewPhaseProperties = 1
        ' Results are read as soon as RunRating returns, so every caller of Rate relies on the
        ' rating being finished by then.
        app.GetSolver().RunRating()
        Return app
    End Function

    <Fact>
    Public Sub RatingGivesResultsPerItemAndFlagsOnlyThePipeOverItsLimits()
        Dim n As TestNetwork = Nothing, sep As HorizontalSeparator = Nothing
        Dim app = Rate(n, sep)
        Dim sc = app.GetCurrentScenario()
        ' Every pipe in the case is checked, including the drum outlet pipe created in Rate, so
        ' each of the four must carry flow.
        For Each p In app.GetUnitOps().OfType(Of Pipe)()
            Assert.True(sc.GetResult(p.UID).MassFlow.Value > 0, p.Name)
        Next
        For Each v In {n.Valve1, n.Valve2}
            ' PresCalc is the calculated pressure at each source, and it must be positive for both
            ' valves after the rating.
            Assert.True(sc.GetSourceData(v.UID).PresCalc.Value > 0)
        Next
        Dim sd = sc.GetSeparatorData(sep.UID)
        Assert.True(sd.PresBody.Value > 0 AndAlso Not Common.IsEmpty(sd.RatingHoldupLiquidLevel.Value))
        ' Both branches carry 20000 kg/h, but Pipe1 is 150 mm against Pipe2's 300 mm. Pipe1's flow
        ' area is therefore a quarter of Pipe2's, and its velocity is roughly four times higher,
        ' which is why only Pipe1 crosses the limits.
        Dim over = sc.GetResult(n.Pipe1.UID), under = sc.GetResult(n.Pipe2.UID)
        ' Only index 1 of the over-limit pipe is checked against Mach 0.3 and 50 m/s, while both
        ' indices 0 and 1 of the other pipe must stay unflagged.
        Assert.True(over.MachNo(1).Value > 0.3 AndAlso over.Velocity(1).Value > 50)
        ' Each raised flag on the result must also show up as a violation on the pipe object
        ' itself.
        Assert.True(over.ProbMachNo(1) AndAlso over.ProbVelVap(1) AndAlso n.Pipe1.Violation())
        Assert.False(under.ProbMachNo(0) OrElse under.ProbMachNo(1) OrElse under.ProbVelVap(0) OrElse under.ProbVelVap(1))
        ' With pure methane, Pipe2's regime at index 0 is the single-phase text.
        Assert.Equal(Common.EnumToString(Common.en_FlowRegime.SinglePhase), under.FlowRegime(0))
        ' Worst cases over the scenarios: a second one doubles Valve1's load.
        Dim s2 = app.CreateNewScenario()
        ' Every field of Valve1's load is written in the new scenario, so the test does not depend
        ' on what CreateNewScenario copies.
        With s2.GetSourceData(n.Valve1.UID)
            .Ignored = False : .MassFlow.Value = 40000 : .InletTemp.Value = 40 : .InletPressure.Value = 20 : .Composition(0) = 1.0
        End With
        ' Valve2 is ignored in the second scenario, so its worst mass flow can only come from the
        ' first scenario.
        s2.GetSourceData(n.Valve2.UID).Ignored = True
        app.GetSolver().RunRating()
        Dim worst As Double, worstScen As String = Nothing
        ' The WorstCase methods return the value and the scenario name through ByRef arguments and
        ' look across all rated scenarios.
        n.Valve1.WorstCaseStaticBackPressure(worst, worstScen)
        Assert.Equal(s2.Name, worstScen)
        ' Doubling Valve1's load raises its back pressure, so the worst value must be exactly the
        ' second scenario's PresCalc.
        Assert.Equal(s2.GetSourceData(n.Valve1.UID).PresCalc.Value, worst)
        n.Valve2.WorstCaseMassFlow(worst, worstScen)
        Assert.Equal(sc.Name, worstScen)
        ' A changed load makes the results out of date: they are emptied with their flags and
        ' messages.
        Assert.False(sc.Dirty)
        ' Writing to the valve's own SrcData edits the current scenario's load, which is what
        ' marks that scenario dirty.
        n.Valve1.SrcData.MassFlow.Value = 30000
        Assert.True(sc.Dirty AndAlso app.CurrentCase.ScenManager.HasDirtyScenario)
        ' over still references the result object read before the change. Because its MassFlow is
        ' now empty, the results are cleared in place rather than swapped for a new object.
        Assert.True(Common.IsEmpty(over.MassFlow.Value) AndAlso Not n.Pipe1.Violation())
        Assert.Empty(app.CurrentCase.Messages.Problem)
    End Sub

    <Fact>
    Public Sub EveryReportTableHasOneRowPerItemInTheCurrentUnits()
        Dim n As TestNetwork = Nothing, sep As HorizontalSeparator = Nothing
        Dim app = Rate(n, sep)
        ' The switch to British happens after the rating, so every table below reports the metric
        ' results converted to British units.
        app.CurrentCase.SetCurrentUnit(Common.en_Units.British)
        ' The elbow is the only fitting in the case and gives the single row expected from the
        ' fitting table.
        n.Pipe1.Fittings.Add(New Fitting(n.Pipe1, "Elbow"))
        ' Points along a pipe come from the hydraulics engine only: two are filled by hand.
        For k = 0 To 1
            ' Each hand-made point fills all five FlowPhase slots, 0 to 4. Each slot is tagged
            ' with the current scenario's name and the header's name.
            Dim pr As New PointResult()
            For j = 0 To 4
                pr.FlowPhase(j) = New FlowPhaseData(app.GetCurrentScenario().Name, n.Header.Name)
            Next
            n.Header.DetailedResObj.PointResults.Add(pr)
        Next
        Dim rd As New RetrieveData()
        ' rows accepts either form that RetrieveData returns: a DataSet is counted by its first
        ' table, and anything else is cast to a DataTable.
        Dim rows = Function(o As Object) If(TypeOf o Is DataSet, DirectCast(o, DataSet).Tables(0), DirectCast(o, DataTable)).Rows.Count
        ' 1 component, 1 scenario, 4 pipes, 2 sources, 5 nodes (valves, tee, drum, tip), 1 drum,
        ' 1 fitting, 2 points of 3 states.
        For Each c In {New With {.N = 1, .T = CObj(rd.GetComponentDataTable())}, New With {.N = 1, .T = CObj(rd.GetNullableViewScenarioDataTable())},
                       New With {.N = 1, .T = CObj(rd.GetScenarioDataTable())}, New With {.N = 4, .T = rd.GetNullablePipeDataTable()},
                       New With {.N = 5, .T = CObj(rd.GetNullableNodeDataTable())}, New With {.N = 2, .T = CObj(rd.GetNullableSourceDataTable())},
                       New With {.N = 2, .T = CObj(rd.GetSourceDataForAllScenarios())}, New With {.N = 2, .T = CObj(rd.GetSourceSummaryTable())},
                       New With {.N = 2, .T = CObj(rd.GetNullableDynamicSourceDataTable())}, New With {.N = 39, .T = CObj(rd.GetScenarioSummaryTable(n.Valve1.Name))},
                       New With {.N = 4, .T = CObj(rd.GetFormatedResultDataTable())}, New With {.N = 4, .T = CObj(rd.GetResultDataForAllScenarios())},
                       New With {.N = 20, .T = CObj(rd.GetNullablePhysicalPropertiesDataTable())}, New With {.N = 20, .T = CObj(rd.GetPhysicalPropertiesDataForAllScenarios())},
                       New With {.N = 4, .T = CObj(rd.GetMoleFractionsDataForAllScenarios())}, New With {.N = 4, .T = CObj(rd.GetMassFractionsDataTable())},
                       New With {.N = 1, .T = CObj(rd.GetResultDataforKODrums())}, New With {.N = 1, .T = CObj(rd.GetFittingDataTable())},
                       New With {.N = 6, .T = CObj(rd.GetDetailedResultTable(n.Header))}, New With {.N = 6, .T = CObj(rd.GetDetailedPropertiesDataTable(n.Header))},
                       New With {.N = 6, .T = CObj(rd.GetDetailedCompositions(False, n.Header))}}
            ' Each pair holds the expected count and the table. The cross-scenario tables still
            ' count one row per item because the case has only one scenario.
            Assert.Equal(c.N, rows(c.T))
        Next
        ' The summary table is turned into a label-to-value map from its first two columns.
        ' ToDictionary would throw if two rows shared a label.
        Dim summary = rd.GetScenarioSummaryTable(n.Valve1.Name).Rows.Cast(Of DataRow)().ToDictionary(Function(r) CStr(r(0)), Function(r) CStr(r(1)))
        Assert.NotEmpty(summary("Volume Flow"))
        Assert.NotEmpty(summary("Tailpipe Pressure Drop"))
        ' Row 1 of the physical properties table carries a fraction of 1.0, as expected for a
        ' single pure component.
        Assert.Equal(1.0, CDbl(rd.GetPhysicalPropertiesDataTable().Rows(1)("Fraction In")))
        Assert.Equal(1.0, CDbl(rd.GetMoleFractionsDataTable().Rows(0)("Methane")))
        Dim t = rd.GetResultDataTable()
        Assert.Equal(4, t.Rows.Count)
        ' The check allows for conversion: 50 m / 0.3048 gives 164.04 ft, compared to two decimal
        ' places.
        Assert.Equal(50 / 0.3048, CDbl(t.Rows(0)("Length")), 2)
        ' The formatted table joins the regimes at indices 0 and 1 with a slash, and both are
        ' single phase for methane vapour.
        Assert.Equal(Common.EnumToString(Common.en_FlowRegime.SinglePhase) & "/" & Common.EnumToString(Common.en_FlowRegime.SinglePhase), t.Rows(0)("Flow Regime"))
        ' The problem list is non-empty here because of Pipe1's limit warnings, which the next
        ' test checks in detail.
        Assert.True(rd.GetMessageDataSet().Tables("Messages:Problem").Rows.Count > 0)
        ' Database browse tables: one row per database row, property values matched by ids.
        Dim sched = DataServices.PipeDataService.GetScheduleTable(), fit = DataServices.FittingsDataService.GetFittingTable()
        Assert.True(sched.Tables(1).Rows.Count > 0 AndAlso fit.Rows.Count > 0)
        ' Tables(1) of the schedule set is the one whose row count must survive the conversion
        ' into a browse table.
        Assert.Equal(sched.Tables(1).Rows.Count, rd.GetDbScheduleDataSet(sched).Tables(1).Rows.Count)
        Assert.Equal(fit.Rows.Count, rd.GetDbFittingDataTable(fit).Rows.Count)
        Dim comps = DataServices.ComponentDataService.GetComponentTable(), props As New DataTable, values As New DataTable
        ' props maps the property name MolWt to id 7, and values links the first database
        ' component, through property id 7, to 16.043.
        props.Columns.Add("name") : props.Columns.Add("id", GetType(Integer)) : props.Rows.Add("MolWt", 7)
        values.Columns.Add("component_id", GetType(Integer)) : values.Columns.Add("property_id", GetType(Integer)) : values.Columns.Add("value", GetType(Double))
        values.Rows.Add(comps.Rows(0)("id"), 7, 16.043)
        Dim db = rd.GetDbComponentDataTable(comps, props, values)
        Assert.Equal(comps.Rows.Count, db.Rows.Count)
        ' The assertion reads MolWt from comps, not from the returned table. The call therefore
        ' adds the matched property values as columns to the component table it is given.
        Assert.Equal(16.043, CDbl(comps.Rows(0)("MolWt")))
    End Sub

    <Fact>
    Public Sub RunMessagesReachTheErrorLogTheCategoryListsAndTheTrace()
        Dim n As TestNetwork = Nothing, sep As HorizontalSeparator = Nothing
        Dim app = Rate(n, sep)
        Dim log = app.CurrentCase.ErrorMessageManager, msgs = app.CurrentCase.Messages
        ' Mach warnings are picked out by their resource category rather than by their text.
        Dim mach = log.ErrorMessages().Where(Function(m) m.Category = FnetResources.Resources.Category_MachNumber).ToList()
        ' The name is matched with a leading space and a trailing colon so that a pipe whose name
        ' merely starts with another pipe's name does not match.
        Assert.Contains(mach, Function(m) m.ErrorType = en_ErrorType.Warning AndAlso m.Description.Contains(" " & n.Pipe1.Name & ":"))
        Assert.DoesNotContain(mach, Function(m) m.Description.Contains(" " & n.Pipe2.Name & ":"))
        ' Each Mach warning in the error log must also appear word for word in the case's Problem
        ' list.
        Assert.All(mach, Sub(m) Assert.Contains(m.Description, msgs.Problem))
        Assert.Contains(msgs.Basis, Function(m) m.StartsWith("Engine = "))
        Assert.Contains(log.TraceMessages(), Function(m) m.Contains(app.GetCurrentScenario().Name))
        ' A Nothing message and a category no list takes are dropped.
        Dim count = log.ErrorMessages().Count
        ' A Nothing message must be ignored without throwing and without changing the error count.
        log.AddErrorMessage(Nothing)
        ' The category "Warning" is not one of the five lists (Problem, Basis, Solver, Sizer,
        ' Loop), so the message must land in none of them.
        msgs.AddMessage("Warning", "dropped")
        Assert.Equal(count, log.ErrorMessages().Count)
        Assert.DoesNotContain("dropped", msgs.Problem.Concat(msgs.Basis).Concat(msgs.Solver).Concat(msgs.Sizer).Concat(msgs.Loop))
    End Sub

    <Fact>
    Public Sub TwoPhasePipesGetTheirFlowRegimeFromTheMap()
        Dim app = StartWithNewCase()
        app.CurrentCase.SetCurrentUnit(M)
        ' Component index 0 is methane and index 1 is n-decane, which is the order the
        ' compositions below are written in.
        app.CreateNewComponent(New Component(1, 16.043, "Methane", "74-82-8", "HC", 0, 35.7, 0, 0, 0, 0, 111.7, 0.011, 0.011, 45.99, 1, 300, 190.56, 0.099, 0.099, -32767, -32767, 19.5, 802600))
        app.CreateNewComponent(New Component(15, 142.285, "n-Decane", "124-18-5", "HC", 0, 230, 0, 0, 0, 0, 447.3, 0.489, 0.489, 21.1, 1, 734, 617.7, 0.603, 0.579, 558.61, 277.8, 12.2, 6294000))
        Dim n = BuildTestNetwork(app)
        For Each p In {n.Pipe1, n.Pipe2, n.Header}
            ' Pipe1 is 150 mm, while Pipe2 and the header are 300 mm.
            p.Length.Value = 50 : p.InternalDiameter.Value = If(p Is n.Pipe1, 150, 300)
        Next
        ' Decane is mostly liquid at the header pressure: Valve1 sends 20000 kg/h with 30 mol %
        ' decane into 150 mm, Valve2 2000 kg/h with 20 mol % into 300 mm.
        For Each v In {New With {.V = n.Valve1, .W = 20000, .C1 = 0.7}, New With {.V = n.Valve2, .W = 2000, .C1 = 0.8}}
            With v.V.SrcData
                .MassFlow.Value = v.W : .InletTemp.Value = 40 : .InletPressure.Value = 20
                ' The basis is set to mole fractions before the fractions are written, so 0.7 and
                ' 0.3 are read as mole fractions.
                .Composition.Basis.Value = Common.en_Basis.MoleFractions : .Composition(0) = v.C1 : .Composition(1) = 1 - v.C1
            End With
        Next
        app.GetSolver().RunRating()
        Dim r1 = app.GetCurrentScenario().GetResult(n.Pipe1.UID), r2 = app.GetCurrentScenario().GetResult(n.Pipe2.UID)
        For Each r In {r1, r2}
            ' Both branches must be two-phase at index 0, with a vapour fraction between 0.6 and
            ' 0.9.
            Assert.InRange(r.VapourFraction(0).Value, 0.6, 0.9)
            Assert.True(r.VelLiqNonRated(0).Value > 0 AndAlso r.VelVapNonRated(0).Value > r.VelLiqNonRated(0).Value)
        Next
        ' Fast vapour over little liquid is annular; the slow branch is separated (stratified or wave).
        Assert.Equal(Common.EnumToString(Common.en_FlowRegime.Annular), r1.FlowRegime(1))
        ' The slow branch may be either separated regime, so the test accepts the text of either
        ' one.
        Assert.Contains(r2.FlowRegime(1), {Common.en_FlowRegime.Stratified, Common.en_FlowRegime.Wave}.Select(Function(f) Common.EnumToString(f)))
    End Sub

End Class
