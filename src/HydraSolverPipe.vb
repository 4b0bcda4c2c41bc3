
''' <summary>
''' Translates one Pipe from the network model into the hydraulics Framework's PipeSegment and turns
''' the engine's answers back into the pipe's Result. Setup pushes static data into the engine: port
''' diameters, connections to neighbouring unit operations, per-point wall and insulation layers,
''' section geometry, duty or outlet temperature, and the pressure-drop, friction and head methods
''' chosen by orientation. During iterations, SetDynamicData seeds the engine's port and point
''' streams from the pipe's DetailedResult, while GetDynamicResults and GetResultData read ports,
''' solver results and heat transfer back into Result. All methods share refUO, read as a Pipe, and
''' EngineUnitOp, and results are dropped whenever the solver has excluded the segment.
''' </summary>
Public Class HydraSolverPipe
	Inherits HydraSolverUnitop

	''' <summary>
	'''  Constructor
	''' </summary>
	''' <param name="refOp">stream</param>
	''' <remarks></remarks>

	Public Sub New(ByRef refOp As UnitOperationBase)
		' Construction is left to the base; every method here reads refUO as a Pipe, and that
		' conversion fails at run time if it holds another unit operation type.
		MyBase.New(refOp)
	End Sub

#Region "Methods"

#Region "Public"

	''' <summary>
	''' Sets the ports data
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub SetPorts()
		' Every port gets the same value, the pipe's internal diameter, so inlet and outlet always
		' match the bore; with no ports the loop does nothing.
		Dim thisPipe As Pipe = refUO
		For counter As Integer = 0 To EngineUnitOp.PortCollection.Count - 1
			EngineUnitOp.PortCollection.Item(counter).Diameter.Value = thisPipe.InternalDiameter.Value
		Next
	End Sub


#End Region

#Region "Protected"
	''' <summary>
	''' Sets the static data from FLARENET table into the Aspen Framework
	''' </summary>
	''' <remarks>
	''' Sets only data that are local (unit operation)
	''' </remarks>
	Protected Overrides Sub SetFrameworkOpData()

		Dim thisPipe As Pipe
		Dim pipe As AspenTech.Hydraulics.Framework.IPipeSegment
		Dim pipeSegement As AspenTech.Hydraulics.Framework.PipeSegment
		Dim engPointValue As AspenTech.Hydraulics.Framework.IPointValue

		thisPipe = refUO
		pipeSegement = EngineUnitOp
		' Points sit at element boundaries, so N elements store N + 1 points: 10 elements give 11
		' stored points, which are then configured one per entry of PointValues.
		pipeSegement.NumberOfPointsStored = thisPipe.GetElements + 1

		For Each engPointValue In EngineUnitOp.PointValues

			' An existing insulation is cleared with ClearAll rather than replaced, and a missing
			' one is created first so the assignments below always have an object.
			If engPointValue.Insulation Is Nothing Then engPointValue.CreateInsulation() Else engPointValue.Insulation.ClearAll()

			engPointValue.Insulation.InternalDiameter.Value = thisPipe.InternalDiameter.Value
			engPointValue.Insulation.ExternalTemperature.Value = thisPipe.GetAmbientTemperature
			engPointValue.Insulation.ExternalMedia.ExternalTemperature = thisPipe.Temperature.Value
			engPointValue.Insulation.ExternalMedia.WhatExternalMedia = 0
			engPointValue.Insulation.Emissivity.Value = thisPipe.Emissivity.Value
			engPointValue.Insulation.IncludeRadiation = thisPipe.GetExternalRadiation

			' The pipe wall takes the metal wall thickness and conductivity, and both its
			' temperatures get -32767, the value the code elsewhere treats as not set.
			Dim pipeWall As AspenTech.Hydraulics.Framework.IInsulationLayer = engPointValue.Insulation.PipeWall
			With pipeWall
				.Thickness.Value = thisPipe.WallThickness.Value
				.Conductivity.Value = thisPipe.ThermalConductivity.Value
				.InternalTemperature.Value = -32767
				.ExternalTemperature.Value = -32767
			End With

			' When only one layer is left after clearing, one outer layer is added, so the
			' outermost index below points at that added layer and not at the wall.
			If engPointValue.Insulation.NLayers < 2 Then engPointValue.Insulation.AddOuter() 'recheck insulation layers just in case

			' The outermost layer, at NLayers - 1, carries the insulation thickness and
			' conductivity; with two layers that is index 1.
			Dim insulation As AspenTech.Hydraulics.Framework.IInsulationLayer = engPointValue.Insulation.InsulationLayers(engPointValue.Insulation.NLayers - 1)

			With insulation
				.Thickness.Value = thisPipe.Thickness.Value
				.Conductivity.Value = thisPipe.InsulationThermalConductivity.Value
			End With

			' The outer media must implement IExternalFluid, or this CType throws
			' InvalidCastException; only its velocity is set, from the pipe's external medium
			' velocity.
			CType(engPointValue.Insulation.ExternalMedia.OuterMedia, AspenTech.Hydraulics.Framework.IExternalFluid).Velocity = thisPipe.GetExtMediumVelocity()

		Next


		'-------------------------------------------------------------------------------
		' section properties
		'-------------------------------------------------------------------------------
		pipe = EngineUnitOp
		' Section geometry is copied as is, with Height taking the elevation change and both
		' origin values zeroed for every segment.
		pipe.Length.Value = thisPipe.Length.Value
		pipe.InternalDiameter.Value = thisPipe.InternalDiameter.Value
		pipe.Roughness.Value = thisPipe.Roughness.Value

		pipe.Height.Value = thisPipe.ElevationChange.Value
		pipe.Originheight.Value = 0
		pipe.OriginLength.Value = 0

		'duty
		pipe.HeatTransferOnOff = thisPipe.GetHeatTransferEnabled

		' Exactly one of outlet temperature and duty is specified and the other gets -32767: a
		' positive outlet temperature spec wins, while a spec of zero or below, including -32767,
		' falls back to duty. Duty is sign-flipped on the way in and GetResultData flips the
		' engine's duty again on the way out, so a model duty of 500 goes in as -500 and comes
		' back as 500 when the engine keeps it.
		If thisPipe.OutletTemperatureSpecification.Value > 0 Then
			pipe.OutletTemperature.Value = thisPipe.OutletTemperatureSpecification.Value
			pipe.Duty.Value = -32767
		Else
			pipe.Duty.Value = -thisPipe.Duty.Value
			pipe.OutletTemperature.Value = -32767
		End If

		pipe.FittingCoeffA.Value = thisPipe.FittingsLossOffset.Value
		pipe.FittingCoeffB.Value = thisPipe.FittingsLossMultiply.Value
		pipe.FittingRougness.Value = thisPipe.RoughnessForFitting.Value



		' An empty multiplier means no scaling, so 1.0 is used; any other value is passed through
		' unchanged.
		If Common.IsEmpty(thisPipe.LengthMultiplier.Value) Then
			pipe.LengthMultiplier.Value = 1.0
		Else
			pipe.LengthMultiplier.Value = thisPipe.LengthMultiplier.Value
		End If

		' ModelDefault leaves PropertyPackage as Nothing; other methods take the package the
		' active property system returns for that VLEMethod, and that system must implement
		' IPPkgForHydraSolver for the conversion to succeed.
		If thisPipe.VLEMethod = Common.en_VLEMethod.ModelDefault Then
			pipeSegement.PropertyPackage = Nothing
		Else
			'set proper property package
			Dim propertyPackage As IPPkgForHydraSolver = FlarenetApplication.Instance.CurrentCase.CompManager.ActivePropSystem
			pipeSegement.PropertyPackage = propertyPackage.HydraSolverPropPkg(thisPipe.VLEMethod)
		End If

	End Sub

	''' <summary>
	''' Sets the static data from FLARENET table into the Aspen Framework
	''' </summary>
	''' <remarks>
	''' Sets only data that are calculation method dependend
	''' </remarks>
	Protected Overrides Sub SetSolverOpData()

		Dim thisPipe As Pipe = refUO
		Dim pipe As AspenTech.Hydraulics.Framework.PipeSegment = EngineUnitOp

		' The base runs first, so whatever it writes to the same solver items is overwritten by
		' the choices below.
		MyBase.SetSolverOpData()
		' Only a PipeSegmentSS solver unit op takes these settings; for any other solver unit op
		' nothing beyond the base call happens.
		If TypeOf pipe.SolverUnitOp Is AspenTech.Hydraulics.SSNetworkSolver.PipeSegmentSS Then

			'flow pattern
			Dim solverData As AspenTech.Hydraulics.Data.IEnumProperty
			' Item 0 receives the pressure-drop method, item 1 the friction factor method and item
			' 3 the head term; item 2 is not touched here.
			solverData = pipe.SolverUnitOp.UnitOpSolverData.GetItem(0)


			'pipe flow pattern set up
			Select Case thisPipe.Orientation()

				' Horizontal, inclined and vertical pipes map their method enums to the same
				' solver choices, and ModelDefault defers to the application's solver setting for
				' that orientation. An unmatched method leaves item 0 unchanged, and an
				' orientation outside these three leaves all pattern settings as they were.
				Case FlarenetFramework.Pipe.en_Orientation.Horizontal

					Dim Hmethod As Integer
					' For example, a pipe on ModelDefault while the solver's Horizontal equals
					' en_HorizontalPressureMethod.Beggs ends up with Horizontal_Beggs_Brill.
					If thisPipe.HorizontalPipes = Common.en_HorizontalPressureMethod.ModelDefault Then
						Hmethod = FlarenetApplication.Instance.GetSolver().Horizontal
					Else
						Hmethod = thisPipe.HorizontalPipes
					End If

					Select Case Hmethod
						Case Common.en_HorizontalPressureMethod.Lockhart
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Horizontal_Lockhart_Martinelli
						Case Common.en_HorizontalPressureMethod.Beggs
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Horizontal_Beggs_Brill
						Case Common.en_HorizontalPressureMethod.Homogeneous
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Homogeneous_Assumption
						' Both AGA variants use the homogeneous method and differ only in
						' AccelerationMethod, Ignore for constant and Include for variable
						' velocity; other cases leave AccelerationMethod and UseAGAHead as they
						' were.
						Case Common.en_HorizontalPressureMethod.ConstantvelocityAGA
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Homogeneous_Assumption
							CType(pipe.SolverUnitOp, AspenTech.Hydraulics.SSNetworkSolver.PipeSegmentSS).AccelerationMethod = AspenTech.Hydraulics.SSNetworkSolver.AccelerationMethod.Ignore
						Case Common.en_HorizontalPressureMethod.VariablevelocityAGA
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Homogeneous_Assumption
							CType(pipe.SolverUnitOp, AspenTech.Hydraulics.SSNetworkSolver.PipeSegmentSS).AccelerationMethod = AspenTech.Hydraulics.SSNetworkSolver.AccelerationMethod.Include
						Case Common.en_HorizontalPressureMethod.APICrane
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Single_Phase
						Case Common.en_HorizontalPressureMethod.GregoryFrictionandStaticHead
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Stratified
						' APIExcel uses the stratified method like the Gregory case but also
						' switches on UseAGAHead.
						Case Common.en_HorizontalPressureMethod.APIExcel
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Stratified
							CType(pipe.SolverUnitOp, AspenTech.Hydraulics.SSNetworkSolver.PipeSegmentSS).UseAGAHead = True
					End Select

				Case FlarenetFramework.Pipe.en_Orientation.Inclined
					Dim Imethod As Integer
					If thisPipe.InclinedPipes = Common.en_InclinedPressureMethod.ModelDefault Then
						Imethod = FlarenetApplication.Instance.GetSolver().Inclined
					Else
						Imethod = thisPipe.InclinedPipes
					End If

					Select Case Imethod
						Case Common.en_InclinedPressureMethod.Lockhart
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Horizontal_Lockhart_Martinelli
						Case Common.en_InclinedPressureMethod.Beggs
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Horizontal_Beggs_Brill
						Case Common.en_InclinedPressureMethod.Homogeneous
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Homogeneous_Assumption
						Case Common.en_InclinedPressureMethod.ConstantvelocityAGA
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Homogeneous_Assumption
							CType(pipe.SolverUnitOp, AspenTech.Hydraulics.SSNetworkSolver.PipeSegmentSS).AccelerationMethod = AspenTech.Hydraulics.SSNetworkSolver.AccelerationMethod.Ignore
						Case Common.en_InclinedPressureMethod.VariablevelocityAGA
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Homogeneous_Assumption
							CType(pipe.SolverUnitOp, AspenTech.Hydraulics.SSNetworkSolver.PipeSegmentSS).AccelerationMethod = AspenTech.Hydraulics.SSNetworkSolver.AccelerationMethod.Include
						Case Common.en_InclinedPressureMethod.APICrane
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Single_Phase
						Case Common.en_InclinedPressureMethod.GregoryFrictionandStaticHead
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Stratified
						Case Common.en_InclinedPressureMethod.APIExcel
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Stratified
							CType(pipe.SolverUnitOp, AspenTech.Hydraulics.SSNetworkSolver.PipeSegmentSS).UseAGAHead = True
					End Select

				Case FlarenetFramework.Pipe.en_Orientation.Vertical

					Dim Vmethod As Integer
					If thisPipe.VerticalPipes = Common.en_VerticalPressureMethod.ModelDefault Then
						Vmethod = FlarenetApplication.Instance.GetSolver().Vertical
					Else
						Vmethod = thisPipe.VerticalPipes
					End If

					Select Case Vmethod
						Case Common.en_VerticalPressureMethod.Lockhart
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Horizontal_Lockhart_Martinelli
						Case Common.en_VerticalPressureMethod.Beggs
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Horizontal_Beggs_Brill
						Case Common.en_VerticalPressureMethod.Homogeneous
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Homogeneous_Assumption
						Case Common.en_VerticalPressureMethod.ConstantvelocityAGA
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Homogeneous_Assumption
							CType(pipe.SolverUnitOp, AspenTech.Hydraulics.SSNetworkSolver.PipeSegmentSS).AccelerationMethod = AspenTech.Hydraulics.SSNetworkSolver.AccelerationMethod.Ignore
						Case Common.en_VerticalPressureMethod.VariablevelocityAGA
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Homogeneous_Assumption
							CType(pipe.SolverUnitOp, AspenTech.Hydraulics.SSNetworkSolver.PipeSegmentSS).AccelerationMethod = AspenTech.Hydraulics.SSNetworkSolver.AccelerationMethod.Include
						Case Common.en_VerticalPressureMethod.APICrane
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Single_Phase
						Case Common.en_VerticalPressureMethod.GregoryFrictionandStaticHead
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Stratified
						Case Common.en_VerticalPressureMethod.APIExcel
							solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Stratified
							CType(pipe.SolverUnitOp, AspenTech.Hydraulics.SSNetworkSolver.PipeSegmentSS).UseAGAHead = True
						' This case is reached only when Vmethod equals 4 and no earlier case
						' matched; the method then depends on the elevation change,
						' Vertical_Annular for a rise above 0.0 and Stratified for zero or a drop.
						Case 4
							If thisPipe.ElevationChange.Value > 0.0 Then
								solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Vertical_Annular
							Else
								solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.PressureDropMethods.Stratified
							End If
					End Select

			End Select

			'friction
			solverData = pipe.SolverUnitOp.UnitOpSolverData.GetItem(1)

			' ModelDefault and Chen both give Chen, Round gives Hsiao, and any other value leaves
			' item 1 unchanged.
			Select Case thisPipe.FrictionFactorMethod
				Case Common.en_FrictionFactor.ModelDefault, Common.en_FrictionFactor.Chen
					solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.FrictionFactorMethods.Chen
				Case Common.en_FrictionFactor.Round
					solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.FrictionFactorMethods.Hsiao
			End Select

			'acceleration term
			solverData = pipe.SolverUnitOp.UnitOpSolverData.GetItem(3)
			' Item 3 follows StaticHeadContribution one to one; an unmatched value leaves it
			' unchanged.
			Select Case thisPipe.StaticHeadContribution
				Case Common.en_HeadTerm.Include
					solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.VelocityPressureChangeMethod.Include
				Case Common.en_HeadTerm.IgnoreDownhillRecovery
					solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.VelocityPressureChangeMethod.IgnoreDownhillRecovery
				Case Common.en_HeadTerm.Ignore
					solverData.Value = AspenTech.Hydraulics.SSNetworkSolver.VelocityPressureChangeMethod.Ignore
			End Select
		End If

	End Sub

	''' <summary>
	''' Sets data which will be changed at each iteration (at each network iteration) into the Aspen Framework, e.g. flow, pressure
	''' </summary>
	''' <remarks>
	''' Uses FlarenetOperation Object from the Operation Units list.
	''' </remarks>

	Public Overrides Sub SetDynamicData()

		Dim pipeCurrent As Pipe
		Dim detResObj As DetailedResult

		pipeCurrent = refUO
		' CheckPointValues runs before the early exit, so it is called on every iteration,
		' including the first one without results.
		CheckPointValues()

		detResObj = pipeCurrent.DetailedResObj

		' at least at start of iterations no result exists
		If detResObj Is Nothing Then Exit Sub

		'pipe.Inlet.HydraulicFlowStream
		Dim hydraulicStream As AspenTech.Hydraulics.Framework.IHydraulicFlowStream = EngineUnitOp.PortCollection.Item(Common.en_SegmentEnd.InletEnd).HydraulicFlowStream
		' The first point result seeds the inlet port stream and the last one the outlet port
		' stream.
		detResObj.PointResults.First.CopyPointToHydraulicFlowStream(hydraulicStream)

		'pipe.Outlet.HydraulicFlowStream
		hydraulicStream = EngineUnitOp.PortCollection.Item(Common.en_SegmentEnd.OutletEnd).HydraulicFlowStream
		detResObj.PointResults.Last.CopyPointToHydraulicFlowStream(hydraulicStream)

		'include insulation values
		Dim engIns As AspenTech.Hydraulics.Framework.IInsulation
		' Point results are matched to engine points by position, so PointResults must have at
		' least as many entries as PointValues; insulation values are copied only for points that
		' have an insulation object.
		Dim counter As Integer = 0
		For Each engPointValue As AspenTech.Hydraulics.Framework.IPointValue In EngineUnitOp.PointValues
			hydraulicStream = engPointValue.FlowStream
			detResObj.PointResults(counter).CopyPointToHydraulicFlowStream(hydraulicStream)

			engIns = engPointValue.Insulation
			If Not engIns Is Nothing Then
				detResObj.PointResults(counter).CopyPointToInsulation(engIns)
			End If

			counter += 1
		Next

	End Sub

	''' <summary>
	''' Gets result data as they are being produced by an IterationAction object
	''' </summary>
	Public Overrides Sub GetDynamicResults()

		' results and detailed results object (or create if none exist)
		Dim thisScenario As Scenario = FlarenetApplication.Instance.GetCurrentScenario()
		Dim pipe As Pipe = refUO
		'check if unit op has been excluded by the solver (needed for integrity only)
		If EngineUnitOp.ExcludedBySolver Then
			' since this is called from the iteration action, if the simulation is running,  we do not want to delete the
			' latest simulation results
			thisScenario.DeleteResultWithoutEstimates(pipe.UID)
			thisScenario.RemoveDetailedResult(pipe.UID)
			Exit Sub
		Else
			' A missing DetailedResult is created for this scenario and pipe and registered
			' through UpdateDetailedResult, and the local reference then points at that new object
			' for the copies below.
			Dim detResObj As DetailedResult = pipe.DetailedResObj
			If detResObj Is Nothing Then
				detResObj = New DetailedResult(thisScenario.Name, pipe.Name)
				thisScenario.UpdateDetailedResult(pipe.UID, detResObj)
			End If

			'create results and get detailed results
			GetDetailedResult()

			'pipe.Inlet.HydraulicFlowStream
			Dim hydraulicStream As AspenTech.Hydraulics.Framework.IHydraulicFlowStream = EngineUnitOp.PortCollection.Item(Common.en_SegmentEnd.InletEnd).HydraulicFlowStream
			' GetDetailedResult has already run when the ports are overwritten from the first and
			' last point results, and GetResultData runs last, so the Result is built from ports
			' that already carry those point values.
			detResObj.PointResults.First.CopyPointToHydraulicFlowStream(hydraulicStream)

			'pipe.Outlet.HydraulicFlowStream
			hydraulicStream = EngineUnitOp.PortCollection.Item(Common.en_SegmentEnd.OutletEnd).HydraulicFlowStream
			detResObj.PointResults.Last.CopyPointToHydraulicFlowStream(hydraulicStream)

			'create results
			GetResultData()
		End If

	End Sub

#End Region

#Region "Private"

	''' <summary>
	''' Gets Solver Operation results
	''' </summary>
	''' <remarks>
	''' </remarks>
	Protected Sub GetSolverOpResults()

		Dim res As Result
		Dim pipeSegement As AspenTech.Hydraulics.Framework.PipeSegment
		Dim pipeSS As AspenTech.Hydraulics.SSNetworkSolver.PipeSegmentSS

		'get the SStorage
		res = CType(refUO, Pipe).ResObj

		'unit op level framework object
		pipeSegement = EngineUnitOp

		'is the solver ss
		pipeSS = TryCast(pipeSegement.SolverUnitOp, AspenTech.Hydraulics.SSNetworkSolver.PipeSegmentSS)
		' Solver results are read only from a PipeSegmentSS; otherwise rated flow, pressure drops
		' and factors in the Result are not touched. Rated flow scales the MassFlow already in the
		' Result, so GetResultData must set MassFlow before calling here: 100 with a ratio of 1.2
		' gives 120.
		If pipeSS IsNot Nothing Then

			'RatedFlow
			res.RatedFlow.Value = res.MassFlow.Value * pipeSS.RatedFlowRatio

			' Items 0 to 2, the friction, elevation and acceleration pressure drops, are read
			' without a Nothing check, unlike items 3 to 5.
			Dim rRes As AspenTech.Hydraulics.Data.IRealProperty

			'dp fiction
			rRes = pipeSegement.SolverUnitOp.UnitOpSolverResults.GetItem(0)
			res.dp_F.Value = rRes.Value

			'dp elevation 
			rRes = pipeSegement.SolverUnitOp.UnitOpSolverResults.GetItem(1)
			res.dp_E.Value = rRes.Value

			'dp fluid acceleration 
			rRes = pipeSegement.SolverUnitOp.UnitOpSolverResults.GetItem(2)
			res.dp_A.Value = rRes.Value

			'equivalent length 
			rRes = pipeSegement.SolverUnitOp.UnitOpSolverResults.GetItem(3)
			If rRes IsNot Nothing Then res.Equivlength.Value = rRes.Value

			'FrictionFactor 
			rRes = pipeSegement.SolverUnitOp.UnitOpSolverResults.GetItem(4)
			' The solver's friction factor is multiplied by 4.0 before storing, so 0.005 becomes
			' 0.02.
			If rRes IsNot Nothing Then res.FrictionFactor = rRes.Value * 4.0

			'Reynolds 
			rRes = pipeSegement.SolverUnitOp.UnitOpSolverResults.GetItem(5)
			If rRes IsNot Nothing Then res.Reynolds.Value = rRes.Value

		End If

	End Sub

	''' <summary>
	''' Collect results and fills the result object.
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Overrides Sub GetResultData()

		Dim thisPipe As Pipe
		Dim thisScenario As Scenario
		Dim pipeActiveResult As Result
		Dim pipeSegement As AspenTech.Hydraulics.Framework.PipeSegment
		Dim facilityPorts(1) As AspenTech.Hydraulics.Framework.IPort

		thisScenario = FlarenetApplication.Instance.GetCurrentScenario()
		thisPipe = refUO

		' Area keeps -32767 when the diameter carries that value, and every velocity below is
		' skipped while it does.
		Dim area As Double = -32767
		If thisPipe.InternalDiameter.Value <> -32767 Then
			area = Common.Area(thisPipe.InternalDiameter.Value)
		End If

		Dim segment As Common.en_SegmentEnd
		Dim phtype As Common.en_Phase
		Dim flowPhase As AspenTech.Hydraulics.PropertyUtilities.IPhase

		' Only ports 0 and 1 are read, the positions cast to en_SegmentEnd below as inlet and
		' outlet, so the segment must have at least two ports.
		For counter As Integer = 0 To 1
			facilityPorts(counter) = EngineUnitOp.PortCollection.Item(counter)
		Next


		'check if unit op has been excluded by the solver (needed for integrity only)
		If EngineUnitOp.ExcludedBySolver Then
			thisScenario.DeleteResultWithoutEstimates(thisPipe.UID)
			thisScenario.RemoveDetailedResult(thisPipe.UID)
			Exit Sub
		Else
			' A missing Result is created and registered before ResObj is read, so that ResObj has
			' a Result to return.
			If Not thisPipe.HasResult() Then
				thisScenario.UpdateResult(thisPipe.UID, New Result(FlarenetApplication.Instance.GetCurrentScenario().Name, thisPipe.Name))
			End If
		End If

		pipeActiveResult = thisPipe.ResObj

		' =====================================================================
		' - mass flow , moleflow and molorweight
		' =====================================================================

		pipeActiveResult.MolWt.Value = CType(facilityPorts(0).HydraulicFlowStream, AspenTech.Hydraulics.PropertyUtilities.IFlowStream).GetPhaseByID(0).MolecularWeight.Value
		pipeActiveResult.MassFlow.Value = CType(facilityPorts(0).HydraulicFlowStream, AspenTech.Hydraulics.PropertyUtilities.IFlowStream).MassFlowrate.Value
		' Mass flow and molecular weight come from phase 0 of the inlet stream, and molar flow is
		' their ratio, for example 3600 / 18 = 200. GetSolverOpResults, called next, reads
		' MassFlow, so it must stay after this assignment.
		pipeActiveResult.MolarFlow.Value = pipeActiveResult.MassFlow.Value / pipeActiveResult.MolWt.Value

		'get solver results
		GetSolverOpResults()

		pipeSegement = EngineUnitOp

		For counter As Int32 = 0 To 1

			' The loop index doubles as the segment end, 0 for inlet and 1 for outlet, and selects
			' the matching port, Result slot and Phase row.
			segment = CType(counter, Common.en_SegmentEnd)
			pipeActiveResult.FlowRegime(counter) = CType(facilityPorts(counter).HydraulicFlowStream, AspenTech.Hydraulics.PropertyUtilities.IFlowStream).FlowRegime


			'fixed properties
			flowPhase = CType(facilityPorts(counter).HydraulicFlowStream, AspenTech.Hydraulics.PropertyUtilities.IFlowStream).GetPhaseByID(0)

			pipeActiveResult.Temperature(counter).Value = flowPhase.Temperature.Value

			pipeActiveResult.PresStatic(counter).Value = flowPhase.Pressure.Value

			pipeActiveResult.Density(counter).Value = flowPhase.Density.Value

			' Enthalpy is scaled by molecular weight for the stored value, while Energy scales the
			' same enthalpy by the mass flow.
			pipeActiveResult.Enthalpy(counter).Value = flowPhase.Enthalpy.Value * flowPhase.MolecularWeight.Value

			pipeActiveResult.Energy(counter).Value = flowPhase.Enthalpy.Value * pipeActiveResult.MassFlow.Value

			pipeActiveResult.SonicVelocity(counter).Value = flowPhase.SonicVelocity.Value

			' calculated not rated variables
			pipeActiveResult.VelocityNonRated(counter).Value = -32767
			' Together with the velocity reset above, every derived value is first set to -32767,
			' so a calculation skipped below leaves that value rather than one from an earlier
			' call.
			pipeActiveResult.RhoV2NonRated(counter).Value = -32767
			pipeActiveResult.PresTotalNonRated(counter).Value = -32767
			pipeActiveResult.MachNoNonRated(counter).Value = -32767

			' calculated rated variables
			pipeActiveResult.VelocityRated(counter).Value = -32767
			pipeActiveResult.RhoV2Rated(counter).Value = -32767
			pipeActiveResult.PresTotalRated(counter).Value = -32767
			pipeActiveResult.MachNoRated(counter).Value = -32767


			' check for non-numeric values first
			If (pipeActiveResult.MassFlow.Value <> -32767) And
				(area <> -32767) Then

				' Velocity is mass flow over density over area, and the rated one also multiplies
				' by RatedFlowRatio: 10 / 5 / 0.1 = 20, and with a ratio of 1.5 the rated velocity
				' is 30. RhoV2 is then 5 × 400 = 2000, total pressure adds half of it to the
				' static pressure, and Mach number is 20 / 400 = 0.05 for a sonic velocity of 400;
				' each step runs only when its inputs are not -32767.
				If pipeActiveResult.Density(counter).Value <> -32767 Then

					pipeActiveResult.VelocityNonRated(counter).Value = pipeActiveResult.MassFlow.Value / pipeActiveResult.Density(counter).Value / area

					pipeActiveResult.VelocityRated(counter).Value = thisPipe.RatedFlowRatio * pipeActiveResult.MassFlow.Value / pipeActiveResult.Density(counter).Value / area

					pipeActiveResult.RhoV2NonRated(counter).Value = pipeActiveResult.Density(counter).Value * pipeActiveResult.VelocityNonRated(counter).Value ^ 2

					pipeActiveResult.RhoV2Rated(counter).Value = pipeActiveResult.Density(counter).Value * pipeActiveResult.VelocityRated(counter).Value ^ 2

					If (pipeActiveResult.PresStatic(counter).Value <> -32767) Then

						pipeActiveResult.PresTotalNonRated(counter).Value = pipeActiveResult.PresStatic(counter).Value + 0.5 * pipeActiveResult.RhoV2NonRated(counter).Value

						pipeActiveResult.PresTotalRated(counter).Value = pipeActiveResult.PresStatic(counter).Value + 0.5 * pipeActiveResult.RhoV2Rated(counter).Value

					End If

					If pipeActiveResult.SonicVelocity(counter).Value <> -32767 Then

						pipeActiveResult.MachNoNonRated(counter).Value = pipeActiveResult.VelocityNonRated(counter).Value / pipeActiveResult.SonicVelocity(counter).Value

						pipeActiveResult.MachNoRated(counter).Value = pipeActiveResult.VelocityRated(counter).Value / pipeActiveResult.SonicVelocity(counter).Value

					End If

				End If

			End If

			' Five Phase slots are kept per end, but only slot 0 (requested by casting 1 to
			' PhaseType), slot 1 (water) and slot 4 (hydrocarbon) are read from the stream; slots
			' 2 and 3 get Nothing, so their Phase objects are created if missing but their
			' properties are left as they were.
			For phcounter As Int32 = 0 To 4

				Select Case phcounter

					'Vapor phase
					Case 0
						flowPhase = CType(facilityPorts(counter).HydraulicFlowStream, AspenTech.Hydraulics.PropertyUtilities.IFlowStream).GetPhaseByType(CType(1, AspenTech.Hydraulics.PropertyUtilities.PhaseType))

						'Aqua phase
					Case 1
						flowPhase = CType(facilityPorts(counter).HydraulicFlowStream, AspenTech.Hydraulics.PropertyUtilities.IFlowStream).GetPhaseByType(AspenTech.Hydraulics.PropertyUtilities.PhaseType.Water)

						'Liquid phase, but in Aspen Hydraulics this is a mix of hydrocarbons and aqua
						'OrganicLiquid phase
					Case 4
						flowPhase = CType(facilityPorts(counter).HydraulicFlowStream, AspenTech.Hydraulics.PropertyUtilities.IFlowStream).GetPhaseByType(AspenTech.Hydraulics.PropertyUtilities.PhaseType.Hydrocarbon)

					Case Else
						flowPhase = Nothing

				End Select

				phtype = CType(phcounter, Common.en_Phase)

				If pipeActiveResult.Phase(counter, phcounter) Is Nothing Then
					pipeActiveResult.Phase(counter, phcounter) = New Phase(pipeActiveResult.ScenarioName, pipeActiveResult.SegmentName, segment, phtype)
				End If

				If Not flowPhase Is Nothing Then

					pipeActiveResult.Phase(counter, phcounter).Density.Value = flowPhase.Density.Value

					' Enthalpy, entropy and heat capacity are each multiplied by the phase
					' molecular weight before storing, the same scaling used for the mixture
					' enthalpy above.
					pipeActiveResult.Phase(counter, phcounter).Enthalpy.Value = flowPhase.Enthalpy.Value * flowPhase.MolecularWeight.Value ' *1000 in SI

					pipeActiveResult.Phase(counter, phcounter).Entropy.Value = flowPhase.Entropy.Value * flowPhase.MolecularWeight.Value

					pipeActiveResult.Phase(counter, phcounter).HeatCap.Value = flowPhase.Cp.Value * flowPhase.MolecularWeight.Value

					pipeActiveResult.Phase(counter, phcounter).Molwt = flowPhase.MolecularWeight.Value

					pipeActiveResult.Phase(counter, phcounter).SurfTen.Value = flowPhase.SurfaceTension.Value

					pipeActiveResult.Phase(counter, phcounter).ThermCond.Value = flowPhase.Conductivity.Value

					pipeActiveResult.Phase(counter, phcounter).Fraction = flowPhase.MassFraction.Value

					pipeActiveResult.Phase(counter, phcounter).Viscosity.Value = flowPhase.Viscosity.Value

					pipeActiveResult.Phase(counter, phcounter).Zfactor = -32767

					'fill the composition fractions
					If pipeActiveResult.Phase(counter, phcounter).Composition Is Nothing Then
						pipeActiveResult.Phase(counter, phcounter).Composition = New Composition(pipeActiveResult.ScenarioName, String.Empty)
					End If
					' The number of fractions copied comes from the Result's own Composition array
					' length, not from the stream, so the stream must supply at least that many
					' component mole fractions.
					Dim count As Integer = pipeActiveResult.Phase(counter, phcounter).Composition.FractionArray.Length
					pipeActiveResult.Phase(counter, phcounter).Composition.Basis.Value = Common.en_Basis.MoleFractions
					For pointer As Integer = 0 To count - 1
						pipeActiveResult.Phase(counter, phcounter).Composition.Item(pointer) = CType(flowPhase.ComponentMoleFractions(pointer), AspenTech.Hydraulics.PropertyUtilities.IRealValue).Value
					Next

				End If

			Next

			'velocities of phases
			pipeActiveResult.VelVapNonRated(counter).Value = -32767
			pipeActiveResult.VelLiqNonRated(counter).Value = -32767
			pipeActiveResult.VelVapRated(counter).Value = -32767
			pipeActiveResult.VelLiqRated(counter).Value = -32767

			' Phase velocities use slot 0 for vapor and slot 4 for liquid: mass flow times phase
			' fraction over phase density over area, so 10 × 0.3 / 2 / 0.1 = 15. Both operands of
			' And are always evaluated, which works here because every Phase slot was created in
			' the loop above.
			If pipeActiveResult.MassFlow.Value <> -32767 And area <> -32767 Then

				If pipeActiveResult.Phase(counter, 0).Fraction <> -32767 And
						pipeActiveResult.Phase(counter, 0).Density.Value <> -32767 Then

					pipeActiveResult.VelVapNonRated(counter).Value = pipeActiveResult.MassFlow.Value * pipeActiveResult.Phase(counter, 0).Fraction / pipeActiveResult.Phase(counter, 0).Density.Value / area
					pipeActiveResult.VelVapRated(counter).Value = thisPipe.RatedFlowRatio * pipeActiveResult.MassFlow.Value * pipeActiveResult.Phase(counter, 0).Fraction / pipeActiveResult.Phase(counter, 0).Density.Value / area

				End If

				If pipeActiveResult.Phase(counter, 4).Fraction <> -32767 And
						pipeActiveResult.Phase(counter, 4).Density.Value <> -32767 Then

					pipeActiveResult.VelLiqNonRated(counter).Value = pipeActiveResult.MassFlow.Value * pipeActiveResult.Phase(counter, 4).Fraction / pipeActiveResult.Phase(counter, 4).Density.Value / area
					pipeActiveResult.VelLiqRated(counter).Value = thisPipe.RatedFlowRatio * pipeActiveResult.MassFlow.Value * pipeActiveResult.Phase(counter, 4).Fraction / pipeActiveResult.Phase(counter, 4).Density.Value / area
				End If
			End If

		Next

		'get heat transfer results
		If thisPipe.GetHeatTransferEnabled() Then
			' Heat transfer averages are gathered only when heat transfer is enabled, but Duty
			' below is copied on every call.
			HTCResults(pipeActiveResult)
		End If

		' The engine's duty is sign-flipped back, undoing the flip applied in SetFrameworkOpData.
		pipeActiveResult.Duty.Value = -pipeSegement.Duty.Value

		' A DetailedResult is created only when the scenario collects detailed results, while
		' GetDetailedResult is called either way.
		If thisScenario.CollectDetailedResults Then
			If thisPipe.DetailedResObj Is Nothing Then
				thisScenario.UpdateDetailedResult(thisPipe.UID, New DetailedResult(thisScenario.Name, thisPipe.Name))
			End If
		End If

		'get Detailed results
		GetDetailedResult()

	End Sub

	''' <summary>
	''' sets connectivity information
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Overrides Sub SetConnectivity()

		' Nothing is connected until the engine unit op exists.
		If EngineUnitOp IsNot Nothing Then

			For counter As Integer = 0 To EngineUnitOp.PortCollection.Count - 1
				' Connection positions are 1-based while ports are 0-based, hence counter + 1:
				' port 0 asks for position 1.
				Dim connObj As UnitOperationBase = refUO.GetConnectionObjectByPosition(CType(counter + 1, ConnectionPosition))

				If connObj IsNot Nothing Then
					' The neighbour's solverUO must be a HydraSolverUnitop, since its EngineUnitOp
					' is the one joined to this segment.
					Dim engOp As HydraSolverUnitop = CType(connObj.solverUO, HydraSolverUnitop)
					Dim Index As Integer
					' Index picks the end of the neighbour to join: relief and control valves
					' always use 1, a flare tip always 0, and any other object the 0-based
					' position at which it holds this pipe, so position 2 gives 1. The checks
					' compare exact types, so a subclass of these types falls to the last branch.
					If connObj.GetType().Equals(GetType(ReliefValve)) Then
						Index = 1
					ElseIf connObj.GetType().Equals(GetType(ControlValve)) Then
						Index = 1
					ElseIf connObj.GetType().Equals(GetType(FlareTip)) Then
						Index = 0
					Else
						Index = connObj.GetPositionByConnectionObject(refUO) - 1
					End If

					EngineUnitOp.ConnectUnitOp(counter, engOp.EngineUnitOp, Index)
				End If
			Next

		End If

	End Sub

	''' <summary>
	''' Heat transfer results
	''' </summary>
	''' <param name="res">result object</param>
	''' <remarks>
	''' </remarks>
	Private Sub HTCResults(ByRef res As Result)

		' gather results from point values
		Dim engIns As AspenTech.Hydraulics.Framework.IInsulation

		' Each point's difference between inner wall temperature and phase 0 stream temperature,
		' times ac, is a weight: HtcInternal is the weighted mean of ac and HtcConvExternal the
		' weighted mean of ExternalHT. Wall and external temperatures are plain means, and if the
		' weights sum to zero the Double divisions give NaN or infinity.
		Dim sumHE As Double = 0
		Dim sumH As Double = 0
		Dim sumAc As Double = 0
		Dim sumT As Double = 0
		Dim sumText As Double = 0

		Dim pipe As Pipe
		pipe = refUO

		Dim numEl As Integer = pipe.GetElements

		' Only the first GetElements points are visited, one fewer than the GetElements + 1 points
		' stored, and each point's outermost layer supplies its external temperature.
		For index As Integer = 0 To numEl - 1
			engIns = EngineUnitOp.PointValues.ElementAt(index).Insulation

			Dim h As Double = engIns.ExternalHT
			Dim ac As Double = -32767


			Dim t As Double = CType(engIns.InternalFlowStream, AspenTech.Hydraulics.PropertyUtilities.IFlowStream).GetPhaseByID(0).Temperature.Value
			Dim tWall As Double = engIns.PipeWall.InternalTemperature.Value
			Dim flux As Double = ac * (tWall - t)

			sumHE += flux * h
			sumH += flux * ac
			sumAc += flux
			sumT += tWall

			Dim numLayers As Integer = engIns.NLayers
			sumText += engIns.InsulationLayers.Item(numLayers - 1).ExternalTemperature.Value
		Next

		res.HtcInternal.Value = sumH / sumAc
		res.HtcConvExternal.Value = sumHE / sumAc
		res.WallTemperature.Value = sumT / CType(numEl, Double)
		res.ExtTemperature.Value = sumText / CType(numEl, Double)

		' overall
		Dim t1 As Double
		Dim t2 As Double
		Dim t3 As Double
		Dim t4 As Double

		' The overall coefficient adds four resistances and refers them to the internal diameter:
		' outer convection on the insulated diameter, inner convection on the bore, and
		' logarithmic conduction through wall and insulation. For a 0.2 bore and 0.01 wall, dext
		' is 0.22 and the wall term is ln(1.1) over the wall conductivity; 0.05 of insulation then
		' gives ln(1 + 0.1 / 0.22) over the insulation conductivity.
		t1 = 1 / (res.HtcConvExternal.Value * (pipe.InternalDiameter.Value + 2 * pipe.WallThickness.Value + 2 * pipe.Thickness.Value))
		t2 = 1 / (res.HtcInternal.Value * pipe.InternalDiameter.Value)
		Dim dext As Double = pipe.InternalDiameter.Value + 2 * pipe.WallThickness.Value
		t3 = Math.Log(dext / pipe.InternalDiameter.Value) / pipe.ThermalConductivity.Value
		t4 = Math.Log(1 + 2 * (pipe.Thickness.Value / dext)) / pipe.InsulationThermalConductivity.Value


		res.HtcOverall.Value = 1 / ((t1 + t4 + t3 + t2) * pipe.InternalDiameter.Value)
	End Sub

	''' <summary>
	''' input data validity
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Overrides Function ValidInputData() As Boolean

		' The result starts True and every check runs, any single failure turning it False without
		' skipping later checks.
		ValidInputData = True
		Dim thisPipe As Pipe = refUO

		' Number of Elements
		If thisPipe.GetElements <= 0 Then
			ValidInputData = False
		End If

		' Temperatures from -273.15 to 3000.0 inclusive pass; zero length, roughness and
		' thicknesses are allowed, but diameter and element count must be above zero.
		If thisPipe.Temperature.InternalValue < -273.15 Or thisPipe.Temperature.InternalValue > 3000.0 Then
			ValidInputData = False
		End If

		If thisPipe.WallThickness.InternalValue < 0 Then
			ValidInputData = False
		End If

		If thisPipe.Thickness.InternalValue < 0 Then
			ValidInputData = False
		End If

		If thisPipe.Length.InternalValue < 0 Then
			ValidInputData = False
		End If

		If thisPipe.InternalDiameter.InternalValue <= 0 Then
			ValidInputData = False
		End If

		If thisPipe.Roughness.InternalValue < 0 Then
			ValidInputData = False
		End If


	End Function

#End Region

#End Region

End Class
