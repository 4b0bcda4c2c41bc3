' Drives a hydraulics network from the current case. It builds a Network with steady-state and
' dynamic solver definitions, pushes unit operation data, ports and flow streams into it, then
' either runs the steady solver for rating or design runs or steps the dynamic solver through
' time, and pulls results back into the case's unit operations. Each push and pull switches the
' case to hydraulics units and restores the saved unit on both the normal and the exception path.
' Steady runs go PushData or PushDataForDesign, then InitiateSolve, then PullData or
' PullDataForDesign, and TerminateRun then clears the per-run solver and init stream.
' m_CompInitStream must be set before SetPortFlowStream runs, because port streams are seeded from
' its components.
Option Strict Off
Option Explicit On

Imports System.Linq
Imports AspenTech.Hydraulics
Imports AspenTech.Hydraulics.Framework

Partial Public Class HydraSolverEngine
    Inherits SolverEngine
    Implements IDynamicSolverEngine

    ''' <summary>
    ''' Holds the solver definitions, engine unit ops and connections. It is created once in
    ''' CreateSolver and reused across runs; TidyUpAfterSolve removes its connections and
    ''' TerminateEngine removes its unit ops.
    ''' </summary>
    Private m_Network As Network
    ''' <summary>
    ''' Solver of the current run: steady solver 0 in InitiateSolve, dynamic solver 0 in RunDynamic.
    ''' TerminateRun clears it after steady runs, so Abort between those runs finds nothing to stop.
    ''' </summary>
    Private m_Solver As Framework.ISolver

    ''' <summary>
    ''' Component template for new port flow streams. It comes from the active property system in
    ''' PushData and in the compositional branch of SetDynamicSolverThermo, and from the table
    ''' package's stream basis otherwise.
    ''' </summary>
    Private m_CompInitStream As PropertyUtilities.IFlowStream
    ''' <summary>
    ''' Stop request read once per dynamic step. RunDynamic resets it to False at its start, so a
    ''' request made before a run begins is discarded.
    ''' </summary>
    Private m_StopDynamics As Boolean


    ''' <summary>
    ''' Builds the network and its solver definitions at once, so HydraulicsNetWork is non-null when
    ''' construction returns, even if solver setup reported an error.
    ''' </summary>
    Public Sub New(ByRef frameworksolver As Solver)
        MyBase.New(frameworksolver)
        Dim currentcase As FlarenetCase = FlarenetApplication.Instance.CurrentCase


        CreateSolver()


    End Sub

    Public ReadOnly Property HydraulicsNetWork() As Network
        Get
            Return m_Network
        End Get
    End Property

    Private Sub CreateSolver()


        m_Network = New Network()

        ' The steady-state definition is set before the dynamic one; m_Network already exists
        ' before this block, so a failure here never leaves it Nothing.
        Try

            SetSteadyStateSolver()
            SetDynamicSolver()

        Catch ex As Exception
            ' Any exception from either setup step is shown in a message box and swallowed,
            ' leaving the network in whatever state setup reached.
            MsgBox(ex.Message)
            Return


        End Try


    End Sub

    Private Sub SetSteadyStateSolver()
        ' The test reads as "is not Nothing"; only then is the network pointed at the steady-state
        ' solver definition.
        If m_Network Is Nothing = False Then
            m_Network.XMLFile = "SSNetworkSolver.xml"
        End If
    End Sub
    Private Sub SetDynamicSolver()

        If m_Network Is Nothing = False Then

            ' Compositional tracking selects the composition solver definition; with no dynamic
            ' settings, or tracking off, the plain dynamic definition is used.
            Dim DynSolver = FlarenetApplication.Instance.GetSolver().Dynamic
            Dim DynFile As String = "DynamicSolver.xml"
            If Not DynSolver Is Nothing Then
                If DynSolver.CompositionalTracking = en_YesNo.Yes Then DynFile = "CompositionSolver.xml"
            End If
            Dim dyncol As ISolverCollectionClass = m_Network.DynamicSolverCollection
            ' With no dynamic solver held yet, the chosen definition is assigned unconditionally.
            If dyncol.Count = 0 Then
                m_Network.XMLFile = DynFile
            Else

                ' If dynamic solver 0 came from a different definition, the definition is
                ' reassigned, and when more than one dynamic solver is then held, the one at index
                ' 0 is removed; RunDynamic restores and reads index 0 afterwards.
                If dyncol.ReturnXMLFile(0) <> DynFile Then
                    m_Network.XMLFile = DynFile
                    If dyncol.Count > 1 Then
                        m_Network.RemoveSolver("Dynamic", 0)
                    End If
                End If

            End If

        End If
        Return

    End Sub

    ''' <summary>
    ''' Messages of the hydraulics solver go to the case's messages as the Fnet engine's do; the
    ''' message types share the en_ErrorType codes.
    ''' </summary>
    Private Sub MessageUpdate(ByVal type As SolverMessageTypeEnum, ByVal category As String, ByVal msg As String)
        ' Also called directly by IsDynamicsReady and RunDynamic to report problems found outside
        ' the solver.
        refSolver.AddMessage(CShort(type), category, msg)
    End Sub

    ''' <summary>
    ''' Invoked by the steady solver through TraceUpdateHandler and directly by IsDynamicsReady;
    ''' text goes to the current case's trace log, not to the solver messages.
    ''' </summary>
    Private Sub TraceUpdate(ByVal Msg As String)

        Dim currentcase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        currentcase.ErrorMessageManager.AddTraceMessage(Msg)
        Return

    End Sub
    ''' <summary>
    ''' Status callback of the steady solver, wired in PushData; it turns inner and outer loop
    ''' progress into the six-entry list that refSolver.Update reads.
    ''' </summary>
    Private Sub StatusUpdate(ByVal status As AspenTech.Hydraulics.SSNetworkSolver.ISteadyStateSolverStatus)


        Dim Iterations As Integer = status.InnerLoopIteration
        Dim InnerLoopPressureError As Double = status.InnerLoopPressureError
        Dim InnerLoopEnergyError As Double = status.InnerLoopEnergyError
        Dim UnitOpName As String = status.CurrentUnitOp
        Dim OuterLoopIteration As Integer = status.OuterLoopIteration
        Dim OuterLoopError As Double = status.OuterLoopError
        Dim MaxInnerLoopUnitOp As String = status.MaxInnerErrorUnitOp
        Dim msg As New List(Of String)


        msg.Add(Level.Full)
        msg.Add(FnetResources.Resources.Status_Solving)
        ' In VB, comparing a string to Nothing with = is also true for an empty string, so both
        ' cases yield String.Empty here.
        msg.Add(IIf(UnitOpName = Nothing, String.Empty, UnitOpName))
        Dim strIter As String = ""
        ' e.g. 3 inner iterations, a formatted pressure error of 0.02 and worst unit op P1 give "3
        ' : 0.02 / P1"; the error and unit op parts are dropped whenever the formatting or the
        ' name yields an empty string.
        If Not IsEmpty(Iterations) Then
            strIter = Iterations.ToString()
            Dim p As String = refSolver.FormatValue("PresTolUnitOp", InnerLoopPressureError)
            If Not String.IsNullOrEmpty(p) Then strIter += " : " & p
            If Not String.IsNullOrEmpty(MaxInnerLoopUnitOp) Then strIter += " / " + MaxInnerLoopUnitOp

        End If

        msg.Add(strIter)
        Dim Iterations2 As String = ""
        ' Outer loop text follows the same pattern with the loop tolerance format, e.g. "2 : 0.5",
        ' but never names a unit op.
        If Not IsEmpty(OuterLoopIteration) Then
            Iterations2 = OuterLoopIteration.ToString()
            Dim p As String = refSolver.FormatValue("PresTolLoop", OuterLoopError)
            If Not String.IsNullOrEmpty(p) Then Iterations2 += " : " & p

        End If

        msg.Add(Iterations2)
        msg.Add("")

        ' Posting through the UI synchronization context queues the update and returns without
        ' waiting. refSolver.Update receives the list in this order: level, status text, unit op,
        ' inner iterations, outer iterations, blank.
        ' Without a UI context (no user interface) the update runs on this thread, as the
        ' solver's own status updates do.
        If refSolver.uiContext Is Nothing Then
            refSolver.Update(msg)
        Else
            refSolver.uiContext.Post(AddressOf refSolver.Update, msg)
        End If


    End Sub

    ''' <summary>
    ''' Copies the case's steady solver settings into the solver's indexed specific properties. Each
    ''' index is looked up and written only when the item exists, so a solver with fewer items
    ''' simply skips those settings. The ByRef argument is never reassigned.
    ''' </summary>
    Protected Sub SetSSSolverEngineData(ByRef ssSolver As ISolver)

        Dim iProp As AspenTech.Hydraulics.Data.IIntegerProperty
        Dim rProp As AspenTech.Hydraulics.Data.IRealProperty
        Dim enProp As AspenTech.Hydraulics.Data.IEnumProperty
        Dim bProp As AspenTech.Hydraulics.Data.IBooleanProperty

        If Not ssSolver Is Nothing Then

            Dim solverdata As AspenTech.Hydraulics.Data.Properties = ssSolver.SolverSpecificProperties

            'item(0) = Maximum number of inner iterations         

            iProp = solverdata.GetItem(0)
            If Not iProp Is Nothing Then
                iProp.Value = refSolver.IterationsProperties
            End If

            'item(1) = Inner pressure tolerance(Pa)                  

            rProp = solverdata.GetItem(1)

            If Not rProp Is Nothing Then
                ' e.g. a PresTolUnitOp of 5 is written as 0.05.
                rProp.Value = refSolver.PresTolUnitOp / 100
            End If

            'item(2) = Inner damping factor                                  

            rProp = solverdata.GetItem(2)

            If Not rProp Is Nothing Then
                rProp.Value = refSolver.DamperProperties
            End If

            'item(3) = Maximum number of outer iterations         

            iProp = solverdata.GetItem(3)

            If Not iProp Is Nothing Then
                iProp.Value = refSolver.IterationsLoop
            End If

            'item(4) = Outer pressure tolerance (Pa)                      

            rProp = solverdata.GetItem(4)

            If Not rProp Is Nothing Then
                ' e.g. a PresTolLoop of 2 is written as 2 / 100 * 100000 = 2000.
                rProp.Value = refSolver.PresTolLoop / 100 * 100000
            End If

            'item(5) = Maximum pressure allowed(Pa)                               

            rProp = solverdata.GetItem(5)

            If Not rProp Is Nothing Then
                ' Fixed at 100 / 1000000 = 0.0001, independent of the case settings.
                rProp.Value = 100 / 1000000
            End If

            'item(6) = Ignore Source Relief Pressure Integer               

            rProp = solverdata.GetItem(6)

            If Not rProp Is Nothing Then
                ' Always 1; no case setting is consulted for this item.
                rProp.Value = 1
            End If

            'item(7) = Kinetic energy term    

            enProp = solverdata.GetItem(7)

            If Not enProp Is Nothing Then

                ' Mapping: kinetic energy on with separators ignored gives 1, on and not ignored
                ' gives 0, and off gives 2.
                If refSolver.UseKineticEnergy = True Then
                    If refSolver.IgnoreSepKineticEnergy = True Then enProp.Value = 1 Else enProp.Value = 0

                Else
                    enProp.Value = 2
                End If

            End If

            'item(8) = Check for Sonic flow 

            bProp = solverdata.GetItem(8)

            If Not bProp Is Nothing Then
                bProp.Value = refSolver.CheckChoke
            End If

            'item(9) = Solver relaxation factor

            rProp = solverdata.GetItem(9)

            If Not rProp Is Nothing Then
                rProp.Value = 1.0
            End If

            ' The cast throws when solver 0 is of another type; the exception then reaches the
            ' handler in PushData, which rethrows it.
            Dim HydraNetworkSolver = CType(ssSolver, AspenTech.Hydraulics.SSNetworkSolver.SSNetworkSolver)

            HydraNetworkSolver.NonlinearSolver = AspenTech.Hydraulics.SSNetworkSolver.NonLinearSolverMethod.NewtonRaphson

        End If


    End Sub


    ''' <summary>
    ''' Builds the whole steady network for a run. Order matters here: the init stream must exist
    ''' before port streams are seeded, engine unit ops must exist before connectivity and ports are
    ''' set, and rated flow ratios are reset before SetOpData runs.
    ''' </summary>
    Protected Overrides Sub PushData()

        Dim currentcase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        Dim caseunit As Common.en_Units = currentcase.GetCurrentUnit()
        ' The saved unit is restored after the Try and in the Catch, so every exit leaves the case
        ' in its own unit.
        currentcase.SetCurrentUnit(en_Units.Hydraulics)

        Dim ssSolver As ISolver
        Dim s As SolverStatusHandler
        Dim t As TraceUpdateHandler
        Dim m As MessageUpdateHandler


        Try

            CType(currentcase.CompManager.ActivePropSystem, IPPkgForHydraSolver).HydraSolverPropPkg(refSolver.VLE)
            'Get FlowStream so that In-Built Sources properties can be updated with current PropertyPackage composition
            m_CompInitStream = (CType(currentcase.CompManager.ActivePropSystem, IPPkgForHydraSolver)).CompInitStream(refSolver.VLE)

            '*********************************Hydraulic solver*********************************

            m_Network.RestoreSolver("SteadyState", 0)

            ' Steady solver 0, restored just above, receives the three callbacks, which route
            ' status to the UI, trace text to the case trace and messages to the case messages.
            ssSolver = m_Network.SteadySolverCollection.ReturnSolver(0)

            s = New SolverStatusHandler(AddressOf Me.StatusUpdate)
            ssSolver.SolverStatusUpdate = s

            t = New TraceUpdateHandler(AddressOf Me.TraceUpdate)
            ssSolver.TraceUpdate = t


            m = New MessageUpdateHandler(AddressOf Me.MessageUpdate)
            ssSolver.MessageUpdate = m


            ' Settings are applied after the callbacks are wired and before any engine unit op is
            ' created.
            SetSSSolverEngineData(ssSolver)
            Dim UnitOp As HydraSolverUnitop
            For Each uo In currentcase.UnitOpManager.UnitOpertionObjects()
                UnitOp = uo.solverUO
                ' CreateUnitOp runs only for unit ops with no engine counterpart and a non-empty
                ' type, so engine unit ops from earlier runs are reused.
                If UnitOp.EngineUnitOp Is Nothing Then
                    If UnitOp.UOType <> "" Then

                        m_Network.CreateUnitOp(UnitOp.UOType, UnitOp.EngineUnitOp)
                    End If

                End If
            Next


            ' Connectivity is set for pipes only, once all engine unit ops exist.
            For Each currentPipe In currentcase.UnitOpManager.UnitOpertionObjects.OfType(Of Pipe)
                currentPipe.solverUO.SetConnectivity()
            Next

            'The Third Task: Calling the SetOpData method for all the Unit Operations

            'Set Flow Streams

            For Each currentOp In currentcase.UnitOpManager.UnitOpertionObjects()
                Dim hydraUnitOp As HydraSolverUnitop = currentOp.solverUO
                ' Each port of each engine unit op goes through SetPortFlowStream, which seeds
                ' only ports still lacking a hydraulic stream.
                For lngCounter As Integer = 0 To hydraUnitOp.EngineUnitOp.PortCollection.Count - 1
                    Dim hyP As Framework.IPort = hydraUnitOp.EngineUnitOp.PortCollection.Item(lngCounter)
                    SetPortFlowStream(hyP)
                Next

            Next

            'Flow Ratio
            SetUORatedFlowRatio()

            'Set Op Data
            For Each currentuo In currentcase.UnitOpManager.UnitOpertionObjects

                ' SetOpData runs after rated flow ratios and port streams are in place.
                currentuo.solverUO.SetOpData()

            Next


            For Each uo In currentcase.UnitOpManager.UnitOpertionObjects()
                ' Ports of non-boundary ops are set in a full pass before those of boundary ops.
                If Not uo.isBoundary Then CType(uo.solverUO, HydraSolverUnitop).SetPorts()

            Next

            For Each uo In currentcase.UnitOpManager.UnitOpertionObjects()
                If uo.isBoundary Then CType(uo.solverUO, HydraSolverUnitop).SetPorts()

            Next
            '*******************************End of Hydraulic Solver Setup***************************

        Catch ex As Exception
            currentcase.SetCurrentUnit(caseunit)
            ' The wrapper keeps the same message and holds the original as InnerException;
            ' SolveRating, SolveDesign and RunDynamic walk InnerException to the innermost one
            ' when logging.
            Throw New Exception(ex.Message, ex)

        End Try

        currentcase.SetCurrentUnit(caseunit)

    End Sub

    ''' <summary>
    ''' Before each rating solve, refreshes only source unit ops, running SetOpData then SetPorts on
    ''' each; other unit ops keep what the network already holds.
    ''' </summary>
    Public Overrides Sub PushScenarioSpecificData()

        Dim currentcase As FlarenetCase = FlarenetApplication.Instance.CurrentCase

        Dim caseunit As Common.en_Units = currentcase.GetCurrentUnit()

        currentcase.SetCurrentUnit(en_Units.Hydraulics)


        Try
            Dim UnitOp As HydraSolverUnitop
            For Each UO In FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)
                UO.solverUO.SetOpData()
                UnitOp = UO.solverUO
                UnitOp.SetPorts()
            Next

        Catch ex As Exception
            currentcase.SetCurrentUnit(caseunit)
            Throw New Exception(ex.Message, ex)

        End Try

        currentcase.SetCurrentUnit(caseunit)
        Return


    End Sub

    ''' <summary>
    ''' Builds one port estimate per pipe whose scenario estimate is not -32767: the sign picks the
    ''' pipe's port and the mass flow is the estimate times a fixed 25.
    ''' </summary>
    Public Function GetScenarioEstimates() As ArrayList
        Dim cEstimates As New ArrayList() 'New CEstimates with estimates of scenario

        Dim currentcase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        Dim caseunit As Common.en_Units = currentcase.GetCurrentUnit()

        currentcase.SetCurrentUnit(en_Units.Hydraulics)


        Try
            Dim TravelTimeEstimate As Double = 25
            For Each Source In FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe)
                If Not Source.ScenarioInputs.Estimate.Value = -32767 Then
                    ' CType throws if the pipe's engine unit op is not a PipeSegment; the Catch
                    ' restores the unit and rethrows.
                    Dim PipeSeg As PipeSegment = CType(CType(Source.solverUO, HydraSolverPipe).EngineUnitOp, PipeSegment)
                    ' e.g. an estimate of 4 uses port 0 with mass flow 100, -2 uses port 1 with
                    ' mass flow -50, and 0 also uses port 1, with mass flow 0.
                    Dim SourceSide As Integer = If(Source.ScenarioInputs.Estimate.Value > 0, 0, 1)
                    Dim estimatePort As Port = PipeSeg.PortCollection.Item(SourceSide)
                    Dim cPortEstimate As New CPortEstimate(estimatePort)
                    cPortEstimate.MassFlow = Source.ScenarioInputs.Estimate.Value * TravelTimeEstimate
                    cEstimates.Add(cPortEstimate)
                End If

            Next

        Catch ex As Exception
            currentcase.SetCurrentUnit(caseunit)
            Throw New Exception(ex.Message, ex)

        End Try

        currentcase.SetCurrentUnit(caseunit)


        Return cEstimates

    End Function

    Protected Overrides Sub RefreshScenariotopology()
        ' Adds nothing to the base refresh.
        MyBase.RefreshScenariotopology()

    End Sub

    ''' <summary>
    ''' Resets every RatedFlowRatio to 1, then derives one ratio per relief valve and applies it to
    ''' the valve, its tail pipe and the object at the pipe's far position, depending on three
    ''' solver switches.
    ''' </summary>
    Private Sub SetUORatedFlowRatio()

        Dim currentcase As FlarenetCase = FlarenetApplication.Instance.CurrentCase

        'Set all UnitOP ratedFlowRatio to 1
        'Only modify those non-default values from PSV to avoid unnecessary instantable code generation waste time.

        'default value = 1
        For Each currentuo In currentcase.UnitOpManager.UnitOpertionObjects
            currentuo.RatedFlowRatio = 1
        Next

        For Each currentReliefValve In currentcase.UnitOpManager.UnitOpertionObjects.OfType(Of ReliefValve)
            Dim rV_Rated As Double = currentReliefValve.SrcData.RatedFlow.Value
            Dim rV_Mass As Double = currentReliefValve.SrcData.MassFlow.Value
            Dim ratio As Double = 1
            ' e.g. RatedFlow 120 and MassFlow 100 give 1.2. If either equals -32767, or MassFlow
            ' is 0, the ratio stays 1.
            If ((Not rV_Rated = -32767) And (Not rV_Mass = -32767) And (Not rV_Mass = 0)) Then ratio = rV_Rated / rV_Mass


            'default value = 1
            If currentcase.GetCurrentSolver().RatedFlow Then
                ' With RatedFlow off the valve keeps 1, while its tail pipe and node can still
                ' take the ratio below.
                currentReliefValve.RatedFlowRatio = ratio
            End If

            If currentcase.GetCurrentSolver().RatedFlowTailPipe Then

                ' The pipe at the valve's start point is the source pipe; its own Tailpipe flag
                ' decides whether it takes the ratio.
                Dim sourcePipe As Pipe = currentReliefValve.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint)

                If sourcePipe.Tailpipe = en_YesNo.Yes Then
                    sourcePipe.RatedFlowRatio = ratio
                End If

                ' RatedFlowNodes is checked only inside the RatedFlowTailPipe branch, so nodes get
                ' no ratio while tail pipe ratios are off.
                If currentcase.GetCurrentSolver().RatedFlowNodes Then
                    ' 3 minus the valve's position on the pipe picks the target position, e.g. 1
                    ' gives 2 and 2 gives 1; the object there takes the ratio whether or not the
                    ' pipe's Tailpipe flag is set.
                    Dim targetPosition As Integer = 3 - (CType(sourcePipe.GetPositionByConnectionObject(currentReliefValve), Int32))

                    Dim targetVessel As UnitOperationBase = sourcePipe.GetConnectionObjectByPosition(targetPosition)
                    targetVessel.RatedFlowRatio = ratio

                    'here not to deal with inlet nodes because no influence to source pipe, tail pipe, and target relief valve through inlet nodes
                    'here not to deal with Boundaries. If we need boundary from Unit Ops' pos/neg sign, we already have the sign.                  

                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Reads results from every unit op in hydraulics units, restores the case unit, and only then
    ''' calls AnalyseResults, so analysis runs in the case's own unit.
    ''' </summary>
    Protected Overrides Sub PullData()
        Dim currentcase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        Dim caseunit As Common.en_Units = currentcase.GetCurrentUnit()
        currentcase.SetCurrentUnit(en_Units.Hydraulics)

        Try
            For Each currentOp In currentcase.UnitOpManager.UnitOpertionObjects()
                currentOp.solverUO.GetResultData()
            Next


        Catch ex As Exception
            currentcase.SetCurrentUnit(caseunit)
            Throw New Exception(ex.Message, ex)
        End Try

        currentcase.SetCurrentUnit(caseunit)


        AnalyseResults()

    End Sub

    Protected Overrides Sub TidyUpAfterSolve()
        ' Removes all network connections after a solve; engine unit ops stay until
        ' TerminateEngine.
        m_Network.DeleteAllConnections()
    End Sub

    ''' <summary>
    ''' Steady solve for one run: takes solver 0, rebuilds the component list, sets its thermo from
    ''' the active property system and seeds it with GetScenarioEstimates before validating.
    ''' </summary>
    Private Sub InitiateSolve()
        Dim strXMLError As String = ""


        ' Kept in m_Solver so that Abort can signal this solver while Solve is running.
        m_Solver = m_Network.SteadySolverCollection.ReturnSolver(0)

        m_Network.InitialiseComponentList()
        m_Solver.Thermo = CType(FlarenetApplication.Instance.CurrentCase.CompManager.ActivePropSystem, IPPkgForHydraSolver).HydraSolverPropPkg(refSolver.VLE)
        'first to initialise the estimates of the solver with the port estimates with travel times:

        CType(m_Solver, AspenTech.Hydraulics.SSNetworkSolver.SSNetworkSolver).Initialise(GetScenarioEstimates)

        ' Solve runs only when both checks pass. Otherwise an exception carrying the error text
        ' is raised here, so the callers do not go on to pull results.
        If m_Solver.IsValid(strXMLError) Then
            If m_Solver.IsSolvable(strXMLError) Then
                m_Network.Solve()
            Else
                Throw New Exception(strXMLError)
            End If
        Else
            Throw New Exception(strXMLError)
        End If


    End Sub

    ''' <summary>
    ''' Runs from the Finally of both steady solve paths, on success and failure alike; with
    ''' m_Solver cleared, a later Abort finds no solver.
    ''' </summary>
    Protected Overrides Sub TerminateRun()


        m_CompInitStream = Nothing

        m_Solver = Nothing

    End Sub

    ''' <summary>
    ''' Deletes each case unit op's engine counterpart by ID, so every unit op must still have an
    ''' engine unit op when this runs.
    ''' </summary>
    Protected Overrides Sub TerminateEngine()

        For Each currentOp In FlarenetApplication.Instance.CurrentCase.UnitOpManager.UnitOpertionObjects()
            m_Network.DeleteUnitOpWithID(CType(currentOp.solverUO, HydraSolverUnitop).EngineUnitOp.ID)
        Next

    End Sub

    ''' <summary>
    ''' Rating run: restores steady solver 0, refreshes source data, solves, and pulls results.
    ''' </summary>
    Friend Overrides Sub SolveRating()


        Try
            m_Network.RestoreSolver("SteadyState", 0)

            PushScenarioSpecificData()

            InitiateSolve()

            PullData()
        Catch ex As Exception

            ' Exceptions from the push and pull methods arrive wrapped, so the chain is walked to
            ' the innermost one, whose message goes to the error log.
            Dim e2 As Exception = ex

            While Not e2.InnerException Is Nothing
                e2 = e2.InnerException
            End While

            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error, e2.Message, e2, ""))
            ' The rethrow uses a fixed message and keeps the whole original chain as its inner
            ' exception.
            Throw New Exception("Solver Failure", ex)


        Finally
            TerminateRun()
        End Try


    End Sub

    ''' <summary>
    ''' Design run: pushes resized pipes and source flange diameters and solves, then pulls full
    ''' results on the last run of a scenario or design-only results otherwise.
    ''' </summary>
    Friend Overrides Sub SolveDesign(ByVal LastRunInAScenario As Boolean)


        Try
            m_Network.RestoreSolver("SteadyState", 0)

            PushDataForDesign(LastRunInAScenario)

            InitiateSolve()

            If LastRunInAScenario Then

                PullData()
            Else
                PullDataForDesign()
            End If

        Catch ex As Exception
            Dim e2 As Exception = ex

            While Not e2.InnerException Is Nothing
                e2 = e2.InnerException
            End While

            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error, e2.Message, e2, ""))
            Throw New Exception("Solver Failure", ex)


        Finally
            TerminateRun()
        End Try


    End Sub

    ''' <summary>
    ''' Chooses by the runtime type of m_Solver, checking the steady interface first. A steady
    ''' solver is told to abort at once; a dynamic one is stopped through the flag that RunDynamic
    ''' reads after each step. With no current solver nothing happens.
    ''' </summary>
    Public Overrides Sub Abort()
        Dim StdySolver As AspenTech.Hydraulics.SSNetworkSolver.ISSNetworkSolver
        Dim dynSolver As ISolverDynamic
        StdySolver = TryCast(m_Solver, AspenTech.Hydraulics.SSNetworkSolver.ISSNetworkSolver)
        dynSolver = TryCast(m_Solver, ISolverDynamic)

        If StdySolver IsNot Nothing Then
            StdySolver.NotifyAbort()
        ElseIf dynSolver IsNot Nothing Then
            m_StopDynamics = True

        End If

    End Sub

    ''' <summary>
    ''' Copies the case's dynamic settings into the dynamic solver's indexed properties. Each item
    ''' is null-checked, and cold-start and compositional items are written only when those modes
    ''' are on.
    ''' </summary>
    Protected Sub SetDynSolverEngineData(ByRef dynSolver As ISolverDynamic)

        Dim enProp As AspenTech.Hydraulics.Data.IEnumProperty
        Dim iProp As AspenTech.Hydraulics.Data.IIntegerProperty
        Dim rProp As AspenTech.Hydraulics.Data.IRealProperty

        If Not dynSolver Is Nothing Then
            Dim solverdata As AspenTech.Hydraulics.Data.Properties = dynSolver.SolverSpecificProperties

            'item(4) =  Outer pressure tolerance (Pa)           

            rProp = solverdata.GetItem(4)

            If Not rProp Is Nothing Then
                rProp.Value = refSolver.Dynamic.OuterLoopTolerance.Value
            End If

            ' Item 5 takes the outer loop iteration limit.
            iProp = solverdata.GetItem(5)

            If Not iProp Is Nothing Then
                iProp.Value = refSolver.Dynamic.OuterLoopIterations.Value
            End If

            'item(6) =  Friction factor ratio             

            rProp = solverdata.GetItem(6)

            If Not rProp Is Nothing Then
                rProp.Value = refSolver.Dynamic.FrictionFactorRatio.Value
            End If

            'item(7) =  Under relaxation factor              

            rProp = solverdata.GetItem(7)

            If Not rProp Is Nothing Then
                rProp.Value = refSolver.Dynamic.RelaxationFactor.Value
            End If

            'item(8) =  Maximum liquid holdup Value (%)         

            rProp = solverdata.GetItem(8)

            If Not rProp Is Nothing Then
                rProp.Value = refSolver.Dynamic.MaximumLiquidHoldup.Value
            End If

            'item(10) =  Adjust Pressure Drop for Kinetic Energy Integer Enumeration        

            enProp = solverdata.GetItem(10)

            If Not enProp Is Nothing Then
                ' Item 10 is always set to 1, whatever the case settings.
                enProp.Value = 1
            End If

            'item(13) =  Choked Flow Integer Enumeration           

            enProp = solverdata.GetItem(13)

            If Not enProp Is Nothing Then
                enProp.Value = refSolver.Dynamic.ChokeFlow
            End If

            'item(14) =  Phase Change Integer Enumeration          
            enProp = solverdata.GetItem(14)

            If Not enProp Is Nothing Then
                ' With compositional tracking on, phase change is forced to No; otherwise the
                ' case's PhaseChange setting is used.
                If refSolver.Dynamic.CompositionalTracking = en_YesNo.No Then
                    enProp.Value = refSolver.Dynamic.PhaseChange
                Else
                    enProp.Value = en_YesNo.No
                End If

            End If

            'item(15) =  Wall Friction Integer Enumeration              

            enProp = solverdata.GetItem(15)

            If Not enProp Is Nothing Then
                enProp.Value = refSolver.Dynamic.WallFriction
            End If

            ' item(16) =  Minimum time step (s)
            rProp = solverdata.GetItem(16)

            If Not rProp Is Nothing Then
                rProp.Value = refSolver.Dynamic.Integrator.MinimumStepSize.Value
            End If

            ' item(25) =  Dynamic initialisation method Integer (0: 'Steady State', 1: 'Cold Start') 

            enProp = solverdata.GetItem(25)

            If Not enProp Is Nothing Then
                enProp.Value = refSolver.Dynamic.DynamicInitialization
            End If

            'item(27) =  Barometric pressure (Pa)
            If refSolver.Dynamic.DynamicInitialization = en_DynamicInitMethod.ColdStart Then
                ' Cold-start pressure and temperature are written only for cold start; any other
                ' initialisation leaves items 27 and 28 as the solver has them.
                rProp = solverdata.GetItem(27)

                If Not rProp Is Nothing Then
                    rProp.Value = refSolver.Dynamic.ColdStartPressure.Value
                End If


                ' item(28) =  Temperature (K)
                rProp = solverdata.GetItem(28)

                If Not rProp Is Nothing Then
                    rProp.Value = refSolver.Dynamic.ColdStartTemperature.Value
                End If

                If refSolver.Dynamic.CompositionalTracking = en_YesNo.Yes Then

                    Dim ssp As AspenTech.Hydraulics.Composition.ICompositionSolver
                    ' TryCast yields Nothing for a solver without composition support, which skips
                    ' the cold-start fractions without error.
                    ssp = TryCast(dynSolver, AspenTech.Hydraulics.Composition.ICompositionSolver)
                    If Not ssp Is Nothing Then
                        Dim startcomp = refSolver.Dynamic.ColdStartComposition
                        Dim n As Integer = startcomp.FractionArray.Length

                        ' The basis is switched to mole fractions so the indexer returns mole
                        ' fractions for ColdStartMoleFraction, then put back so the stored
                        ' composition keeps its original basis.
                        Dim origbasis As Common.en_Basis = startcomp.Basis.Value
                        startcomp.Basis.Value = en_Basis.MoleFractions
                        For i = 0 To n - 1
                            ssp.ColdStartMoleFraction(i, startcomp(i))
                        Next
                        startcomp.Basis.Value = origbasis
                    End If
                End If
            End If

            'item(30) =  Compositional Model Integer Enumeration
            If refSolver.Dynamic.CompositionalTracking = en_YesNo.Yes Then
                ' The compositional model and the three tracking criteria are sent only under
                ' compositional tracking.
                enProp = solverdata.GetItem(30)

                If Not enProp Is Nothing Then
                    enProp.Value = refSolver.Dynamic.CompositionalModel
                End If

                ' item(32) =  Compositional Tracking Temperature °F
                rProp = solverdata.GetItem(32)

                If Not rProp Is Nothing Then
                    rProp.Value = refSolver.Dynamic.CompositionalTemperatureCriteria.Value
                End If

                'item ( 33 ) =  Compositional Tracking Pressure bar
                rProp = solverdata.GetItem(33)

                If Not rProp Is Nothing Then
                    rProp.Value = refSolver.Dynamic.CompositionalPressureCriteria.Value
                End If

                ' item(34) =  Compositional Tracking Composition % (mole or mass)
                rProp = solverdata.GetItem(34)

                If Not rProp Is Nothing Then
                    rProp.Value = refSolver.Dynamic.CompositionalCompositionCriteria.Value
                End If

            End If

        End If


    End Sub

    ''' <summary>
    ''' Both capability queries return True unconditionally.
    ''' </summary>
    Public Function SupportsDynamics() As Boolean Implements IDynamicSolverEngine.SupportsDynamics
        Return True

    End Function

    Public Function SupportsAspenProperties() As Boolean Implements IDynamicSolverEngine.SupportsAspenProperties
        Return True

    End Function

    ''' <summary>
    ''' Runs both checks even after the first fails, so a scenario can report both errors; each one
    ''' goes to the solver messages and to the trace.
    ''' </summary>
    Private Function IsDynamicsReady() As Boolean
        Dim ret As Boolean = True
        Dim valid = FlarenetApplication.Instance.GetCurrentScenario().IsReadyForDynamics
        If Not valid Then
            MessageUpdate(SolverMessageTypeEnum.Error, "Solver", FnetResources.Resources.Dynamics_InvalidScenario)
            TraceUpdate(FnetResources.Resources.Dynamics_InvalidScenario)
            ret = False
        End If

        Dim hasactivesources = FlarenetApplication.Instance.GetCurrentScenario().HasActiveDynamicSources
        If Not hasactivesources Then
            MessageUpdate(SolverMessageTypeEnum.Error, "Solver", FnetResources.Resources.Dynamics_NoActiveSources)
            TraceUpdate(FnetResources.Resources.Dynamics_NoActiveSources)
            ret = False
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Sets the dynamic solver's thermo and the init stream together, so ports seeded afterwards
    ''' carry the components of the package the solver uses.
    ''' </summary>
    Private Sub SetDynamicSolverThermo()
        If refSolver.Dynamic.CompositionalTracking = en_YesNo.No Then
            ' Without tracking, a table-interpolating package built from the PVT settings is used,
            ' and its stream basis becomes the init stream before the table is generated.
            Dim ImpPpp As AspenTech.Hydraulics.PropertyUtilities.ImpIPPPWithTableInterpolator = CType(refSolver.Dynamic.PVT.CreateHydraulicsTable(), AspenTech.Hydraulics.PropertyUtilities.ImpIPPPWithTableInterpolator)
            m_CompInitStream = ImpPpp.StreamBasis
            ImpPpp.GenerateTable(3)
            ImpPpp.WriteADMtable(1)
            m_Solver.Thermo = ImpPpp
        Else
            Dim Currentcase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
            Dim aspenPpp As PropertyUtilities.IPhysicalPropertyPackage
            aspenPpp = (CType(Currentcase.CompManager.ActivePropSystem, IPPkgForHydraSolver)).HydraSolverPropPkg(refSolver.VLE)
            m_CompInitStream = (CType(Currentcase.CompManager.ActivePropSystem, IPPkgForHydraSolver)).CompInitStream(refSolver.VLE)
            m_Solver.Thermo = aspenPpp
        End If


    End Sub
    ''' <summary>
    ''' Runs a dynamic simulation. It checks readiness, loads dynamic solver 0, and pushes thermo,
    ''' connectivity, streams and unit op data. It then steps from CurrentTime to EndTime, one
    ''' StepSize per solve, and publishes results at display intervals and at the end.
    ''' </summary>
    Public Sub RunDynamic() Implements IDynamicSolverEngine.RunDynamic

        Dim currentCase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        Dim CaseUnit As Common.en_Units = currentCase.GetCurrentUnit

        Dim dynSolver As DynamicSolver = FlarenetApplication.Instance.GetSolver.Dynamic


        'This should not be necessary because we are checking for active sources, and if there are no active sources then
        'there should be no dynamic solve options, however some Aspen properties UI start the dynamic simulation without
        'enabling the solve dynamics option
        If (Not IsDynamicsReady()) Then
            ' Returns before the unit is switched, so there is nothing to restore here.
            Return

        End If
        currentCase.SetCurrentUnit(en_Units.Hydraulics)
        Try

            m_StopDynamics = False

            With refSolver.Dynamic
                Dim dynIntegrator As Integrator = .Integrator

                '***FIRST*** Create the Solver, set it on the network
                SetDynamicSolver()

                '***SECOND*** Get Thermo, connectivities and Unit Ops .

                m_Network.RestoreSolver("Dynamic", 0)
                ' m_Solver now refers to the dynamic solver, so Abort takes the flag path during
                ' this run.
                m_Solver = m_Network.DynamicSolverCollection.ReturnSolver(0)

                ' Must come before SetPortFlowStream below, which reads m_CompInitStream.
                SetDynamicSolverThermo()

                For Each currentPipe In currentCase.UnitOpManager.UnitOpertionObjects.OfType(Of Pipe)
                    currentPipe.solverUO.SetConnectivity()
                Next


                'Set Flow streams

                For Each currentOp In currentCase.UnitOpManager.UnitOpertionObjects()
                    Dim hydraUnitOp As HydraSolverUnitop = currentOp.solverUO
                    For lngCounter As Integer = 0 To hydraUnitOp.EngineUnitOp.PortCollection.Count - 1
                        Dim hyP As Framework.IPort = hydraUnitOp.EngineUnitOp.PortCollection.Item(lngCounter)
                        SetPortFlowStream(hyP)
                    Next
                Next


                For Each currentOp In currentCase.UnitOpManager.UnitOpertionObjects()
                    ' For each op, SetOpData, SetPorts and SetDynamicData run in that order one op
                    ' at a time, unlike the separate passes in PushData.
                    currentOp.solverUO.SetOpData()
                    'get current op properity to set.
                    Dim hydraUnitOp As HydraSolverUnitop = currentOp.solverUO
                    hydraUnitOp.SetPorts()

                    currentOp.solverUO.SetDynamicData()
                Next


                '*** Set PropertyPackage to null on unit ops that in FNet are in Aspen ***

                For Each currentOp In currentCase.UnitOpManager.UnitOpertionObjects()
                    CType(currentOp.solverUO, HydraSolverUnitop).EngineUnitOp.PropertyPackage = Nothing

                Next

                Dim dynamicSolverBase As AspenTech.Hydraulics.Framework.ISolverDynamic = CType(m_Solver, AspenTech.Hydraulics.Framework.ISolverDynamic)
                Dim hydraDynamicSolver As AspenTech.Hydraulics.Dynamic.IDynamicSolver = CType(m_Solver, AspenTech.Hydraulics.Dynamic.IDynamicSolver)

                If hydraDynamicSolver IsNot Nothing Then
                    hydraDynamicSolver.NetworkIdentifier = NetworkIdentifier.DynamicSolver
                End If
                ' Engine data is set after all unit op data and just before stepping.
                SetDynSolverEngineData(dynamicSolverBase)


                'do dynamics
                Dim strXMLError As String = ""

                Dim ET As Double = dynIntegrator.EndTime.Value
                Dim CT As Double = dynIntegrator.CurrentTime.Value
                Dim StepSize As Double = dynIntegrator.StepSize.Value 'sec
                Dim DispInt As Double = dynIntegrator.DisplayInterval.Value
                Dim priorUsedTimeStep As Double = dynIntegrator.UsedTimeStep.Value
                ' Solver-specific result 0 is seeded with the last used time step and read back
                ' into UsedTimeStep after each step, which carries the used step across runs.
                Dim ssr As AspenTech.Hydraulics.Data.IRealProperty = m_Solver.SolverSpecificResults.GetItem(0)
                ssr.Value = priorUsedTimeStep

                Dim DataReady As Boolean = False
                Dim Solving As Boolean = True
                Dim isInitialised As Boolean = False

                Dim firstLoop As Boolean = False

                ' A positive CurrentTime marks a resumed run: the solver is flagged as
                ' initialised, and the first step is not marked NO_DISPLAY.
                If CT > 0 Then
                    isInitialised = True
                    firstLoop = True

                End If



                While Solving
                    dynamicSolverBase.IsInitialised = isInitialised
                    ' Boundary conditions use the integrator time before it advances, i.e. the
                    ' start of the step; with CT 0 and StepSize 1, boundaries are set for 0 and
                    ' the solve reaches 1.
                    SetDynamicBoundaryConditions(dynIntegrator.CurrentTime.Value)

                    CT += StepSize
                    ' The remainder is taken in Decimal rather than Double; e.g. StepSize 0.5 and
                    ' DisplayInterval 2 mark CT 2, 4 and so on as display points, as well as any
                    ' CT equal to EndTime.
                    If CDec(CT) Mod CDec(DispInt) = 0 Or CT = ET Then
                        DataReady = True
                        strXMLError = ""
                    Else
                        DataReady = False
                        ' Non-display steps pass NO_DISPLAY into IsSolvable, except on the first
                        ' step of a resumed run.
                        If Not firstLoop Then
                            strXMLError = "NO_DISPLAY"
                        Else
                            strXMLError = ""

                        End If
                    End If

                    dynIntegrator.CurrentTime.Value = CT

                    ' The string passed in here is what gets reported if the check fails.
                    If m_Solver.IsSolvable(strXMLError) Then
                        ' The solver's EndTime is given StepSize, not the overall end time, before
                        ' every Solve.
                        hydraDynamicSolver.EndTime = StepSize
                        m_Network.Solve()
                        ssr = m_Solver.SolverSpecificResults.GetItem(0)
                        dynIntegrator.UsedTimeStep.Value = ssr.Value

                        '***SIXTH*** Analyse Results           
                        If DataReady Then
                            For Each currentOp In currentCase.UnitOpManager.UnitOpertionObjects()
                                currentOp.solverUO.GetDynamicResults()

                            Next

                            ' Loggers and the UI update run in the case's own unit; hydraulics
                            ' units are switched back on before the next step.
                            currentCase.SetCurrentUnit(CaseUnit)

                            For Each Logger In dynSolver.ListDataLoggerObjects
                                Logger.UpdateData(CT)
                            Next


                            refSolver.UpdateDynamicData()


                            currentCase.SetCurrentUnit(en_Units.Hydraulics)

                        End If
                        isInitialised = True
                        firstLoop = False

                        ' Stepping continues while CT is below ET.
                        If Not IsEmpty(ET) Then
                            Solving = CT < ET

                        End If

                        ' A stop request moves ET one step ahead, so one more step runs and its
                        ' results are published because CT then equals ET; e.g. a stop at CT 10
                        ' with StepSize 1 ends after CT 11.
                        If Solving And m_StopDynamics Then
                            ET = CT + StepSize
                        End If
                    Else
                        ' A failed solvability check ends the loop without an exception, so
                        ' RunDynamic returns normally after reporting the text.
                        Solving = False

                        MessageUpdate(SolverMessageTypeEnum.Error, "Solver", strXMLError)

                    End If
                End While

            End With
        Catch ex As Exception
            ' The unit is restored first; then the innermost exception is logged, and a new one
            ' with a fixed message wraps the original.
            currentCase.SetCurrentUnit(CaseUnit)


            Dim currentException As Exception = ex

            While Not currentException.InnerException Is Nothing
                currentException = currentException.InnerException

            End While

            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error, currentException.Message, currentException, ""))

            Throw New Exception("Dynamic Solver Failure", ex)


        End Try


        currentCase.SetCurrentUnit(CaseUnit)


    End Sub

    Public Sub StopDynamic() Implements IDynamicSolverEngine.StopDynamic
        ' Only sets the flag; RunDynamic reacts after the current step completes.
        m_StopDynamics = True
        Return
    End Sub

    Protected Sub SetDynamicBoundaryConditions(ByVal currentTime As Double)
        Dim currentCase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        ' Applies time-dependent boundary conditions to boundary unit ops only; non-boundary ops
        ' are left untouched.
        For Each currentOp In currentCase.UnitOpManager.UnitOpertionObjects

            If currentOp.isBoundary Then
                CType(currentOp.solverUO, HydraSolverUnitop).SetDynamicBoundaryCondition(currentTime)
            End If

        Next
    End Sub
    Public Overrides Function Name() As String

        Return FnetResources.Resources.Caption_SolverEngine_Hydraulics

    End Function

    Public Sub SetPortFlowStream(ByRef hyport As Framework.IPort)
        ' Ports already holding a hydraulic stream are left as they are. Otherwise a new stream is
        ' attached, and every component of the init stream's hydraulic fluid phase is added to the
        ' port's flow stream, so m_CompInitStream must be set first.
        If hyport.HydraulicFlowStream Is Nothing Then

            hyport.HydraulicFlowStream = New HydraulicFlowStream()
            Dim component As PropertyUtilities.IComponent

            For lCounter As Integer = 0 To m_CompInitStream.GetPhaseByID(PropertyUtilities.PhaseID.Hydraulic_Fluid).NumberOfCompounds - 1
                component = m_CompInitStream.GetPhaseByID(PropertyUtilities.PhaseID.Hydraulic_Fluid).GetComponent(lCounter)
                hyport.FlowStream.GetPhaseByID(PropertyUtilities.PhaseID.Hydraulic_Fluid).AddComponent(component)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Exposes the current component template; it is Nothing after TerminateRun.
    ''' </summary>
    Public ReadOnly Property InitStream As AspenTech.Hydraulics.PropertyUtilities.IFlowStream
        Get
            Return m_CompInitStream
        End Get
    End Property


    ''' <summary>
    ''' Before a design solve, pushes pipe sizes changed by sizing and sets the source flange
    ''' diameters.
    ''' </summary>
    Protected Overrides Sub PushDataForDesign(ByVal LastRunInAScenario As Boolean)

        Dim currentcase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        Dim caseunit As Common.en_Units = currentcase.GetCurrentUnit()
        currentcase.SetCurrentUnit(en_Units.Hydraulics)


        Try
            ' Only pipes flagged as resized are touched; the flag is cleared once diameter and
            ' wall thickness are copied, so each resize is pushed once.
            Dim PipesWhichNeedSizeUpdate = currentcase.GetUnitOps().OfType(Of Pipe).ToList().FindAll(Function(p) p.PipeSizeUpdatedForSizingFlag = True).ToList()

            For Each currentPipe In PipesWhichNeedSizeUpdate

                Dim segment As Framework.IPipeSegment = CType(currentPipe.solverUO, HydraSolverUnitop).EngineUnitOp
                Dim inportcoll As Framework.IPortCollection = CType(segment, Framework.IUnitOp).PortCollection

                segment.InternalDiameter.Value = currentPipe.InternalDiameter.Value

                ' Wall thickness goes to the insulation pipe wall of every point value of the
                ' segment.
                For Each x As AspenTech.Hydraulics.Framework.IPointValue In CType(currentPipe.solverUO, HydraSolverUnitop).EngineUnitOp.PointValues
                    x.Insulation.PipeWall.Thickness.Value = currentPipe.WallThickness.Value

                Next
                currentPipe.PipeSizeUpdatedForSizingFlag = False

                ' Every port of the segment also takes the new internal diameter.
                For lngCounter As Integer = 0 To inportcoll.Count - 1

                    inportcoll.Item(lngCounter).Diameter.Value = currentPipe.InternalDiameter.Value

                Next


            Next

            ' On a non-final run with IgnoreSourceSizeChangeWhenSizing on, each source's flange
            ' follows its connected pipe's current internal diameter; otherwise the source's own
            ' flange diameter is used. Sources without a start-point pipe are skipped in both
            ' branches.
            If LastRunInAScenario = False And currentcase.CurrentSolver.IgnoreSourceSizeChangeWhenSizing Then

                For Each currentSource In currentcase.GetUnitOps().OfType(Of SourceBase)
                    Dim engineSource As Framework.ISource = CType(currentSource.solverUO, HydraSolverUnitop).EngineUnitOp
                    Dim connectedPipeToSource As Pipe = CType(currentSource.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint), Pipe)
                    If Not connectedPipeToSource Is Nothing Then
                        engineSource.FlangeDiameter.Value = connectedPipeToSource.InternalDiameter.Value

                    End If
                Next
            Else
                For Each currentSource In currentcase.GetUnitOps().OfType(Of SourceBase)
                    Dim engineSource As Framework.ISource = CType(currentSource.solverUO, HydraSolverUnitop).EngineUnitOp
                    Dim connectedPipeToSource As Pipe = CType(currentSource.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint), Pipe)
                    If Not connectedPipeToSource Is Nothing Then
                        engineSource.FlangeDiameter.Value = currentSource.GetFlangeDiameter

                    End If

                Next
            End If


        Catch ex As Exception
            currentcase.SetCurrentUnit(caseunit)
            Throw New Exception(ex.Message, ex)


        End Try

        currentcase.SetCurrentUnit(caseunit)
        Return

    End Sub

    ''' <summary>
    ''' Reads design-only results from every unit op, restores the case unit, then runs
    ''' AnalyseResultsForDesign in that unit.
    ''' </summary>
    Protected Overrides Sub PullDataForDesign()

        Dim currentcase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        Dim caseunit As Common.en_Units = currentcase.GetCurrentUnit()
        currentcase.SetCurrentUnit(en_Units.Hydraulics)


        Try
            For Each currentOp In FlarenetApplication.Instance.GetUnitOps()
                currentOp.solverUO.GetResultDataForDesign()
            Next


        Catch ex As Exception
            currentcase.SetCurrentUnit(caseunit)
            Throw New Exception(ex.Message, ex)
        End Try

        currentcase.SetCurrentUnit(caseunit)


        AnalyseResultsForDesign()

    End Sub

End Class
