' Models a flow source unit that feeds a network through one outlet at its start point, with up to
' three inlet pipe segments ahead of it. The first inlet pipe backs the single-pipe geometry
' properties (length, diameter, roughness, K values), and the inlet pressure drop is computed from
' it. Per-scenario data is not held here: SrcData looks it up in the current scenario by UID on
' every access, and the worst-case helpers scan every scenario. The pipe list, its names, the
' snapshot used for undo-style restore and the dynamic boundary condition are serialized with the
' unit and copied between units.
Imports BelneLia.Hydraulics.Data
Imports BelneLia.Hydraulics.Framework
Imports BelneLia.Hydraulics.InterfacesForSteadyStateUnitOp
Imports BelneLia.Hydraulics.PropertyUtilities
Imports BelneLia.Hydraulics.SSNetworkSolver

<Serializable()>
Public MustInherit Class SourceBase
    Inherits UnitOperationBase

    ''' <summary>
    ''' Ordered inlet pipes, one to SupportedPipes() of them; position decides each pipe's "Segment
    ''' n" name, and element 0 backs all the single-pipe properties below, so the list must never be
    ''' left empty.
    ''' </summary>
    Protected m_InletPipes As New List(Of InletPipe)
    ''' <summary>
    ''' Snapshot filled by CloneInletPipes and read back by CopyClonedInletPipes; it holds its own
    ''' clones, so edits to the live pipes do not reach it.
    ''' </summary>
    Private m_clonePipes As New List(Of InletPipe)
    ''' <summary>
    ''' Holds the "Segment n" names not yet taken by a pipe; UpdatePipeNames rebuilds it after every
    ''' change to the list.
    ''' </summary>
    Private m_availablePipeNames As New List(Of String)
    ''' <summary>
    ''' Created on first read of DynamicBoundary, so it stays Nothing until then or after loading
    ''' data that lacks it.
    ''' </summary>
    Private m_DynamicBoundary As DynamicSourceBoundaryCondition
    ''' <summary>
    ''' Created in InitializeSimVars, so CustomAIVAttenuation can only be used once sim vars have
    ''' been set up.
    ''' </summary>
    Private m_CustomAIVAttenuation As DoubleSimVar

#Region "Inlet Pipes"

    ''' <summary>
    ''' Upper limit on inlet pipes; it also fixes how many "Segment n" names InitAvailablePipeNames
    ''' produces.
    ''' </summary>
    Public Shared Function SupportedPipes() As Integer
        Return 3
    End Function

    ''' <summary>
    ''' Appends by default or inserts at the given index, then renumbers every pipe. Example: pipes
    ''' A, B plus X inserted at 0 gives X = Segment 1, A = Segment 2, B = Segment 3. A fourth pipe
    ''' throws before the list changes.
    ''' </summary>
    Public Sub AddInletPipe(ByRef inletpipe As InletPipe, Optional ByVal index As Integer = -1)
        If m_InletPipes.Count < SupportedPipes() Then
            If index = -1 Then
                m_InletPipes.Add(inletpipe)
            Else
                m_InletPipes.Insert(index, inletpipe)
            End If
        Else
            Throw New NotSupportedException("More than three inlet pipes are not supported")
        End If
        UpdatePipeNames()
    End Sub

    ''' <summary>
    ''' The last remaining pipe cannot be removed, because the geometry properties read element 0. A
    ''' pipe that is not in the list leaves the list unchanged, but the names are still refreshed.
    ''' </summary>
    Public Sub DeleteInletPipe(ByRef inletpipe As InletPipe)
        If m_InletPipes.Count > 1 Then
            m_InletPipes.Remove(inletpipe)
        Else
            Throw New NotSupportedException("Atleast one inlet pipe is required")
        End If
        UpdatePipeNames()
    End Sub

    Public ReadOnly Property AvailablePipeNames() As List(Of String)
        Get
            Return m_availablePipeNames
        End Get
    End Property

    ''' <summary>
    ''' Resets the available names to the full set "Segment 1" to "Segment 3", before any are marked
    ''' as taken.
    ''' </summary>
    Private Sub InitAvailablePipeNames()
        m_availablePipeNames.Clear()
        For i As Integer = 1 To SupportedPipes()
            m_availablePipeNames.Add("Segment " & i.ToString())
        Next
    End Sub

    ''' <summary>
    ''' Renames pipes by position, then strips those names from the available list. Example: two
    ''' pipes become Segment 1 and Segment 2, and AvailablePipeNames is left with only Segment 3.
    ''' </summary>
    Private Sub UpdatePipeNames()
        InitAvailablePipeNames()
        For i As Integer = 0 To m_InletPipes.Count - 1
            m_InletPipes(i).Name = m_availablePipeNames(i)
        Next
        For Each ip As InletPipe In m_InletPipes
            m_availablePipeNames.Remove(ip.Name)
        Next
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the current pipes so CopyClonedInletPipes can restore them later.
    ''' </summary>
    Public Sub CloneInletPipes()
        m_clonePipes.Clear()
        For i As Integer = 0 To InletPipesCount() - 1
            m_clonePipes.Add(CType(GetInletPipe(i).Clone(), InletPipe))
        Next
    End Sub

    ''' <summary>
    ''' Restores the snapshot by cloning it again, so the snapshot can be restored more than once.
    ''' CloneInletPipes must have run first; with an empty snapshot the live list is left empty.
    ''' </summary>
    Public Sub CopyClonedInletPipes()
        m_InletPipes.Clear()
        For Each ip As InletPipe In m_clonePipes
            m_InletPipes.Add(CType(ip.Clone(), InletPipe))
        Next
        UpdatePipeNames()
    End Sub

    Public Function GetInletPipe(ByVal index As Integer) As InletPipe
        Return m_InletPipes(index)
    End Function

    Public Function IndexOfInletPipe(ByRef inletpipe As InletPipe) As Integer
        Return m_InletPipes.IndexOf(inletpipe)
    End Function

    Public Function InletPipesCount() As Integer
        Return m_InletPipes.Count
    End Function

    ''' <summary>
    ''' Clears the flag on every pipe and sets it only on the pipe at index. An index outside the
    ''' list leaves no pipe sizeable, and GetSizeableInletPipe then throws.
    ''' </summary>
    Public Sub SetSizeableInletPipe(ByVal index As Integer)
        For i As Integer = 0 To m_InletPipes.Count - 1
            m_InletPipes(i).Sizeable = en_YesNo.No
            If i = index Then
                m_InletPipes(i).Sizeable = en_YesNo.Yes
            End If
        Next
    End Sub

    ''' <summary>
    ''' Requires exactly one pipe flagged sizeable: more than one, or none, raises an exception
    ''' instead of picking one.
    ''' </summary>
    Public Function GetSizeableInletPipe() As InletPipe
        If m_InletPipes.FindAll(Function(ip) ip.Sizeable = en_YesNo.Yes).Count > 1 Then
            Throw New Exception("Only One Inlet Pipe can be sizeable")
        End If
        Dim sizeablePipe As InletPipe = m_InletPipes.Find(Function(ip) ip.Sizeable = en_YesNo.Yes)
        If sizeablePipe Is Nothing Then
            Throw New Exception("No inlet pipe can be sizeable. Cannot do inlet pipe sizing")
        End If
        Return sizeablePipe
    End Function

    ''' <summary>
    ''' Recalculates the current scenario's source data with the same flags CalculateInletPresDrop
    ''' uses.
    ''' </summary>
    Public Overridable Sub UpdateValues()
        SrcData.Calculate(True, True, False)
    End Sub

#End Region

#Region "Constructor"

    ' -----------------------------------------------------------------------
    ' <summary>
    '     Initializes a new instance of the SourceBase class.
    ' </summary>
    ' -----------------------------------------------------------------------
    Public Sub New()
        'Initially add one inlet pipe
        InitAvailablePipeNames()
        ' AddInletPipe below renames the pipe by position anyway, so the first pipe of a new unit
        ' is always Segment 1 and is the sizeable one.
        Dim inP As InletPipe = New InletPipe("", True)
        inP.Sizeable = en_YesNo.Yes
        inP.Name = "Segment 1"
        AddInletPipe(inP)
    End Sub

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Initializes the sim vars for source units. The default implementation hides the Ignore sim var in the Windows user interface.
    ''' </summary>
    Protected Overrides Sub InitializeSimVars()
        ' Base sim vars must exist before Ignore can be found. Single throws unless exactly one
        ' sim var is named Ignore.
        MyBase.InitializeSimVars()
        Dim ignoreSimVar As SimVarBase = SimVars.Single(Function(sv) sv.PropertyName = "Ignore")
        ' The change handler is detached before removal, so the removed sim var no longer raises
        ' value-changed calls on this unit; Ignore is stored on the scenario data instead (see the
        ' Ignore property).
        RemoveHandler ignoreSimVar.PropertyChanged, AddressOf SimVarValueChanged
        SimVars.Remove(ignoreSimVar)
        ' Flange diameter starts at -32767; GetFlangeDiameter tests for that exact value to fall
        ' back to the connected pipe's diameter.
        m_FlangeDiameter = CType(CreateSimVar(Of Double)("FlangeDiameter", -32767.0, en_UnitEnum.SmallLength, True), DoubleSimVar)
        m_CustomAIVAttenuation = CType(CreateSimVar(Of Double)("CustomAttenuation", -32767.0, en_UnitEnum.Noise), DoubleSimVar)
    End Sub

    ''' <summary>
    ''' The unit has a single connection, so every position reports the outlet name.
    ''' </summary>
    Public Overrides Function GetConnectionPositionName(position As ConnectionPosition) As String
        Return FnetResources.Resources.Outlet
    End Function
#End Region

#Region "Methods"
    Public Overrides Sub AnalyseResults()
        SrcData.AnalyseResults(Me)
    End Sub

    Public Function ProbInletLinePressureDrop() As Boolean
        Return SrcData.ProbInletLinePressureDrop(Me)
    End Function

#End Region

#Region "Relief Valve Inlet Pipe Pressure Drop "
    ''' <summary>
    ''' Builds a standalone 5-cell pipe segment from the first inlet pipe's geometry, flashes the
    ''' source fluid into it and runs the segment solver. It returns the sum of the solver's first
    ''' three result items, or -32767 when inputs are missing, the length is not positive or the
    ''' solve throws. When InitFlag is True, this call owns the property package and terminates it
    ''' on every return path.
    ''' </summary>
    Public Function CalculateInletPresDrop(ByVal InitFlag As Boolean, ByVal Valve As Object) As DoubleSimVar
        ' no need to simulate if the length is 0
        Dim PP As PhaseProp()
        Dim RetValue As DoubleSimVar
        Dim PPkgObj As IPhysicalPropertyPackage = Nothing
        Dim FStream As IFlowStream = Nothing
        Dim _en_VLEMODEL As Solver.en_OptionsVLE
        Dim _en_ENTHALPYMODEL As Solver.en_OptionsEnthalpy

        RetValue = New DoubleSimVar(en_UnitEnum.Pressure, False, Nothing)
        ReDim PP(4)

        'Initialise Propery Package to get inlet line phase compositons
        If InitFlag = True Then
            ' Case-level VLE and enthalpy models are the defaults; only the VLE model can be
            ' overridden per source, and only when the source does not ask for the model default.
            _en_VLEMODEL = FlarenetApplication.Instance.CurrentCase.CurrentSolver.VLE
            _en_ENTHALPYMODEL = FlarenetApplication.Instance.CurrentCase.CurrentSolver.Enthalpy
            'Added for Source level options for VLE and Enthalpy method
            If SrcData.VLEMethod <> en_VLEMethod.ModelDefault Then
                _en_VLEMODEL = CType(SrcData.VLEMethod, Solver.en_OptionsVLE)
            End If
            ' The steps after this rely on this call supplying PPkgObj and FStream.
            PPkgUtil.PropertyPackageInitialise(PPkgObj, FStream, _en_VLEMODEL, _en_ENTHALPYMODEL)
        End If
        'set proportional composition in FStream
        PPkgUtil.SetOverallPhaseComposition(SrcData.Composition, FStream)

        'With Initialising flag as true for scenario. Result may  not be affected as the following
        'call is a simple linear interpolation
        'Find Temperature Initialise with Temperaure and Pressure
        SrcData.Calculate(True, True, False)
        ' The stream takes the source's mass flow and the calculated temperature on phase 0, which
        ' is the temperature later used for the flash.
        FStream.MassFlowrate.Value = SrcData.MassFlow.Value
        FStream.GetPhaseByID(0).Temperature.Value = SrcData.TempCalc.Value
        Dim valvenew As New BelneLia.Hydraulics.Framework.ReliefValve()
        valvenew.InletPipeCells = 5
        valvenew.InletPipeDiameter.Value = Me.InternalDiameter.Value  'units are taken from property called from calculate
        valvenew.InletPipeElevationChange.Value = Me.ElevationChange.Value
        valvenew.InletPipeLength.Value = Me.Length.Value
        valvenew.InletPipeRoughness.Value = Me.Roughness.Value
        valvenew.ReliefPressure.Value = SrcData.InletPressure.Value
        Dim valveSS As New ReliefValveSS
        valveSS.InitialiseUnitOp(valvenew)
        'Find Pressure Drop
        Dim liquidTemperature As Double
        Dim Pressure As Double
        liquidTemperature = FStream.GetPhaseByID(0).Temperature.Value
        Pressure = SrcData.InletPressure.Value
        ' Either input at -32767 ends the calculation with -32767, after releasing the package if
        ' this call created it.
        If (liquidTemperature = -32767 Or Pressure = -32767) Then
            RetValue.Value = -32767
            If InitFlag Then
                PPkgUtil.PropertyPackageTerminate(PPkgObj, FStream)
            End If
            Return RetValue
        Else
            ' The reflash runs on a clone, so FStream keeps the values set above. The clone is
            ' flashed at the source inlet pressure and temperature.
            Dim FStream2 As IFlowStream = CType(CType(FStream, ICloneable).Clone(), IFlowStream)
            PPkgObj.ReflashStreamWithSameComposition(FStream2, FlashType.NormalFlash, Pressure, liquidTemperature)
            Dim NoOfCells As Integer = 5
            'The only difference between PressureDrop and liquidPresssureDrop is number of cells in sizing mode only in InitialiseForSizing.
            'Using the non sizing code here so that the object wouldn't require the sizing information(Perhaps the user may also not set this).
            Dim TubeID As Double = InternalDiameter.Value
            Dim TubeLength As Double = Length.Value
            Dim TubeEpsilon As Double = Roughness.Value

            Dim elevChange As Double = ElevationChange.Value
            ' A zero or negative length cannot form a segment, so it returns -32767 in the same
            ' way as missing inputs.
            If TubeLength <= 0 Then
                RetValue.Value = -32767
                If InitFlag Then
                    PPkgUtil.PropertyPackageTerminate(PPkgObj, FStream)
                End If
                Return RetValue
            End If

            Dim TubeData As PipeSegment
            ' Diameter, roughness, elevation and length come from the first inlet pipe only; any
            ' other segments in m_InletPipes are not part of this calculation.
            TubeData = New PipeSegment(NoOfCells, TubeLength, elevChange, TubeID, TubeEpsilon, liquidTemperature)

            Dim InletStream As HydraulicFlowStream
            InletStream = New HydraulicFlowStream()
            ' Port 0 is the segment inlet and port 1 the outlet; the outlet stream starts with the
            ' inlet stream's mass flow.
            Dim iPortInStream As Integer = 0 ' Zero based
            'IHydraulicFlowStream
            TubeData.PortCollection.Item(iPortInStream).HydraulicFlowStream = CType(InletStream, IHydraulicFlowStream)

            Dim OutletStream As HydraulicFlowStream
            OutletStream = New HydraulicFlowStream()
            OutletStream.MassFlowrate.Value = InletStream.MassFlowrate.Value
            Dim iPortOutStream As Integer = 1
            'IHydraulicFlowStream
            TubeData.PortCollection.Item(iPortOutStream).HydraulicFlowStream = CType(OutletStream, IHydraulicFlowStream)
            TubeData.NumberOfPointsStored = NoOfCells
            ' Each of the 5 stored points gets its own flow stream created from the inlet stream
            ' before the solver runs.
            For i As Integer = 0 To NoOfCells - 1
                TubeData.PointValues(i).CreateFlowStream(InletStream)
            Next
            TubeData.PropertyPackage = PPkgObj
            Dim solver_Renamed As New PipeSegmentSS()
            TubeData.SolverUnitOp = CType(solver_Renamed, UnitOpSolver)
            Dim MySolver As Solver = FlarenetApplication.Instance.GetSolver()
            Dim solverdata_Renamed As IEnumProperty
            ' Item 0 of the solver data selects the pressure drop correlation; the numeric codes
            ' written below are named by their trailing comments.
            solverdata_Renamed = CType(solver_Renamed.UnitOpSolverData.GetItem(0), IEnumProperty)

            ' The case's correlation table is chosen by pipe orientation. Example: length 10 and
            ' elevation -10 is vertical, elevation 0 is horizontal, and elevation 3 is inclined.
            ' Options not matched in a table leave the solver's own default.
            If System.Math.Abs(TubeLength) = System.Math.Abs(elevChange) Then
                Select Case MySolver.Vertical
                    Case Solver.en_OptionsVerticalPres.IsothermalGas
                        solverdata_Renamed.Value = 13 'PSVDryPipeWithHeatTransfer;
                    Case Solver.en_OptionsVerticalPres.AdiabaticGas
                        solverdata_Renamed.Value = 14 'PSVDryPipe
                    Case Solver.en_OptionsVerticalPres.BeggsAndBrill
                        solverdata_Renamed.Value = 11 'BeggsAndBrill;
                    Case Solver.en_OptionsVerticalPres.BeggsAndBrill_Homog
                        solverdata_Renamed.Value = 11 'BeggsAndBrill;
                        solver_Renamed.AccelerationMethod = PipeSegmentSS.en_AccelerationMethod.Homogeneous
                    Case Solver.en_OptionsVerticalPres.BeggsAndBrill_NoAcc
                        solverdata_Renamed.Value = 11 'BeggsAndBrill;
                        solver_Renamed.AccelerationMethod = PipeSegmentSS.en_AccelerationMethod.NoAcceleration
                    Case Solver.en_OptionsVerticalPres.LockhartMartinelli
                        solverdata_Renamed.Value = 9 'LockhartMartinelli;
                    Case Solver.en_OptionsVerticalPres.Dukler
                        solverdata_Renamed.Value = 5 'Dukler;
                    Case Solver.en_OptionsVerticalPres.DuklerAGAHead
                        solverdata_Renamed.Value = 5 'Dukler;
                        solver_Renamed.UseAGAHead = True
                    Case Solver.en_OptionsVerticalPres.Orkisewski
                        ' In the vertical table, Orkiszewski is applied only to upward flow
                        ' (positive elevation change); downward vertical pipes use Dukler.
                        If elevChange > 0 Then
                            solverdata_Renamed.Value = 10 ' Orkiszewski
                        Else
                            solverdata_Renamed.Value = 5 'Dukler;
                        End If
                End Select
            Else
                If System.Math.Abs(elevChange) = 0 Then
                    Select Case MySolver.Horizontal
                        Case Solver.en_OptionsHorizontalPres.IsothermalGas
                            solverdata_Renamed.Value = 13 'PSVDryPipeWithHeatTransfer;
                        Case Solver.en_OptionsHorizontalPres.AdiabaticGas
                            solverdata_Renamed.Value = 14 'PSVDryPipe
                        Case Solver.en_OptionsHorizontalPres.BeggsAndBrill
                            solverdata_Renamed.Value = 11 'BeggsAndBrill;
                        Case Solver.en_OptionsHorizontalPres.BeggsAndBrill_Homog
                            solverdata_Renamed.Value = 11 'BeggsAndBrill;
                            solver_Renamed.AccelerationMethod = PipeSegmentSS.en_AccelerationMethod.Homogeneous
                        Case Solver.en_OptionsHorizontalPres.BeggsAndBrill_NoAcc
                            solverdata_Renamed.Value = 11 'BeggsAndBrill;
                            solver_Renamed.AccelerationMethod = PipeSegmentSS.en_AccelerationMethod.NoAcceleration
                        Case Solver.en_OptionsHorizontalPres.LockhartMartinelli
                            solverdata_Renamed.Value = 9 'LockhartMartinelli;
                        Case Solver.en_OptionsHorizontalPres.Dukler
                            solverdata_Renamed.Value = 5 'Dukler;
                        Case Solver.en_OptionsHorizontalPres.DuklerAGAHead
                            solverdata_Renamed.Value = 5 'Dukler;
                            solver_Renamed.UseAGAHead = True
                    End Select
                Else
                    Select Case MySolver.Inclined
                        Case Solver.en_OptionsInclinedPres.IsothermalGas
                            solverdata_Renamed.Value = 13 'PSVDryPipeWithHeatTransfer;
                        Case Solver.en_OptionsInclinedPres.AdiabaticGas
                            solverdata_Renamed.Value = 14 'PSVDryPipe
                        Case Solver.en_OptionsInclinedPres.BeggsAndBrill
                            solverdata_Renamed.Value = 11 'BeggsAndBrill;
                        Case Solver.en_OptionsInclinedPres.BeggsAndBrill_Homog
                            solverdata_Renamed.Value = 11 'BeggsAndBrill;
                            solver_Renamed.AccelerationMethod = PipeSegmentSS.en_AccelerationMethod.Homogeneous
                        Case Solver.en_OptionsInclinedPres.BeggsAndBrill_NoAcc
                            solverdata_Renamed.Value = 11 'BeggsAndBrill;
                            solver_Renamed.AccelerationMethod = PipeSegmentSS.en_AccelerationMethod.NoAcceleration
                        Case Solver.en_OptionsInclinedPres.LockhartMartinelli
                            solverdata_Renamed.Value = 9 'LockhartMartinelli;
                        Case Solver.en_OptionsInclinedPres.Dukler
                            solverdata_Renamed.Value = 5 'Dukler;
                        Case Solver.en_OptionsInclinedPres.DuklerAGAHead
                            solverdata_Renamed.Value = 5 'Dukler;
                            solver_Renamed.UseAGAHead = True
                    End Select
                End If
            End If

            ' Item 1 of the solver data selects the friction factor: Chen, or an unset value of
            ' -1, maps to 0, and Round maps to 2. Any other option leaves the default.
            solverdata_Renamed = CType(solver_Renamed.UnitOpSolverData.GetItem(1), IEnumProperty)
            Select Case MySolver.FrictionFactor
                Case Solver.en_OptionsFFactor.Chen, CType(-1, Solver.en_OptionsFFactor)
                    solverdata_Renamed.Value = 0
                Case Solver.en_OptionsFFactor.Round
                    solverdata_Renamed.Value = 2
            End Select

            Dim ChokeRep As ChokeReport
            'Solution accuracy is to be increased to 0.0001 bar from initial value of 0.001  
            'for finding an accurate estimate of combined pressure drop (jt_:1-JMUN7F)
            solver_Renamed.SetRequiredAccuracy(0.0001)
            ' A solve that throws returns the -32767 marker, not the partial results.
            Dim solved As Boolean = False
            ' Exceptions from the solve are caught and discarded; solved stays False, so the
            ' Finally block sets the result to -32767.
            Try
                Call solver_Renamed.OutletPressureCalc(ChokeRep)
                solved = True
            Catch ex As Exception

            Finally
                ' The three result items are added together, skipping any that are Nothing.
                ' Example: 0.20 + 0.05 + 0.01 gives 0.26 in the solver's pressure units.
                Dim CombDP As IRealProperty
                CombDP = CType(solver_Renamed.UnitOpSolverResults.GetItem(0), IRealProperty)
                Dim PresDrop As Double = -32767
                CombDP = CType(solver_Renamed.UnitOpSolverResults.GetItem(0), IRealProperty)
                If Not CombDP Is Nothing Then
                    PresDrop = CombDP.Value
                End If
                CombDP = CType(solver_Renamed.UnitOpSolverResults.GetItem(1), IRealProperty)
                If Not CombDP Is Nothing Then
                    PresDrop = PresDrop + CombDP.Value
                End If
                CombDP = CType(solver_Renamed.UnitOpSolverResults.GetItem(2), IRealProperty)
                If Not CombDP Is Nothing Then
                    PresDrop = PresDrop + CombDP.Value
                End If
                RetValue.Value = If(solved, PresDrop, -32767)
            End Try
            ' Runs only when the solve path finished; the early returns above release the package
            ' themselves.
            If InitFlag Then
                PPkgUtil.PropertyPackageTerminate(PPkgObj, FStream)
            End If

            Return RetValue
        End If
    End Function


#End Region

#Region "Supported Plugin Checkings"

    ''' <summary>
    ''' Only the start point accepts a connection, which matches MaxConnectionCount of 1 below.
    ''' </summary>
    Protected Overrides Function IsPositionExists(position As ConnectionPosition) As Boolean
        Return position = ConnectionPosition.AtStartPoint
    End Function
    Public Overrides ReadOnly Property MaxConnectionCount As Integer
        Get
            Return 1
        End Get
    End Property
#End Region

#Region " Dynamic Calculations"
    ''' <summary>
    ''' Delegates to the boundary condition, which is created on demand by DynamicBoundary; results
    ''' come back through the ByRef arguments.
    ''' </summary>
    Public Sub GetDynamicBoundaryConditions(ByRef massFlow As Double, ByRef outletTemp As Double, ByRef outletComp As Composition, ByVal currentTime As Double)
        DynamicBoundary.CalculateBoundaryConditions(massFlow, outletTemp, outletComp, currentTime, Me)
    End Sub
#End Region
#Region "Source Properties"
    ''' <summary>
    ''' Stored per scenario on the source data rather than on the unit. With no current source data,
    ''' the getter falls through and returns the Boolean default False, and the setter does nothing.
    ''' </summary>
    <Excluded()> Public Overrides Property Ignore() As Boolean
        Get
            If SrcData IsNot Nothing Then
                Return SrcData.Ignored
            End If
        End Get
        Set(ByVal value As Boolean)
            If SrcData IsNot Nothing Then
                SrcData.Ignored = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' This and the geometry properties below all read or write inlet pipe 0 only.
    ''' </summary>
    Public Property KMultiply() As Double
        Get
            Return m_InletPipes(0).KMultiply.Value
        End Get
        Set(ByVal value As Double)
            m_InletPipes(0).KMultiply.Value = value
        End Set
    End Property

    Public Property KOffset() As Double
        Get
            Return m_InletPipes(0).KOffset.Value
        End Get
        Set(ByVal value As Double)
            m_InletPipes(0).KOffset.Value = value
        End Set
    End Property

    Protected m_FlangeDiameter As DoubleSimVar

    Public ReadOnly Property FlangeDiameter() As DoubleSimVar
        Get
            Return m_FlangeDiameter
        End Get
    End Property

    Public ReadOnly Property ElevationChange() As DoubleSimVar
        Get
            Return m_InletPipes(0).ElevationChange
        End Get
    End Property

    Public ReadOnly Property Length() As DoubleSimVar
        Get
            Return m_InletPipes(0).Length
        End Get
    End Property

    Public ReadOnly Property InternalDiameter() As DoubleSimVar
        Get
            Return m_InletPipes(0).InternalDiameter
        End Get
    End Property

    ''' <summary>
    ''' The value is trimmed before storing; a Nothing value throws from Trim.
    ''' </summary>
    Public Property Schedule() As String
        Get
            Return m_InletPipes(0).Schedule
        End Get
        Set(ByVal value As String)
            m_InletPipes(0).Schedule = value.Trim()
        End Set
    End Property

    Public Property NominalDiameter() As String
        Get
            Return m_InletPipes(0).NominalDiameter
        End Get
        Set(ByVal value As String)
            m_InletPipes(0).NominalDiameter = value.Trim()
        End Set
    End Property

    Public ReadOnly Property Roughness() As DoubleSimVar
        Get
            Return m_InletPipes(0).Roughness
        End Get
    End Property

    Public Property Material() As en_Material
        Get
            Return m_InletPipes(0).Material
        End Get
        Set(ByVal value As en_Material)
            m_InletPipes(0).Material = value
        End Set
    End Property

    Public Property Thickness() As Double
        Get
            Return m_InletPipes(0).Thickness.Value
        End Get
        Set(ByVal value As Double)
            m_InletPipes(0).Thickness.Value = value
        End Set
    End Property

    Public Property UsePipeClass() As en_YesNo
        Get
            Return m_InletPipes(0).UsePipeClass
        End Get
        Set(ByVal value As en_YesNo)
            m_InletPipes(0).UsePipeClass = value
        End Set
    End Property

    ''' <summary>
    ''' Looked up in the current scenario by UID on each access, so it follows scenario switches.
    ''' Returns Nothing when there is no current scenario or that scenario has no data for this
    ''' unit.
    ''' </summary>
    Public ReadOnly Property SrcData() As SourceData
        Get
            If FlarenetApplication.Instance.CurrentCase.CurrentScenario IsNot Nothing AndAlso FlarenetApplication.Instance.CurrentCase.CurrentScenario.GetSourceData(UID) IsNot Nothing Then
                Return FlarenetApplication.Instance.CurrentCase.CurrentScenario.GetSourceData(UID)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Lazily creates the boundary condition, so reads never return Nothing; it may still be set to
    ''' Nothing explicitly.
    ''' </summary>
    <Excluded()> Public Property DynamicBoundary() As DynamicSourceBoundaryCondition
        Get
            If m_DynamicBoundary Is Nothing Then
                m_DynamicBoundary = New DynamicSourceBoundaryCondition()
            End If
            Return m_DynamicBoundary
        End Get
        Set(ByVal value As DynamicSourceBoundaryCondition)
            m_DynamicBoundary = value
        End Set
    End Property

    ''' <summary>
    ''' Rated flow replaces mass flow only when this object's exact runtime type is ReliefValve and
    ''' the solver's RatedFlowTailPipe option is on. Subclasses of ReliefValve do not match the type
    ''' test.
    ''' </summary>
    <Excluded()> Public ReadOnly Property MassFlowUsed() As DoubleSimVar
        Get
            If SrcData Is Nothing Then
                Return Nothing
            ElseIf Me.GetType().Equals(GetType(ReliefValve)) AndAlso FlarenetApplication.Instance.GetSolver().RatedFlowTailPipe Then
                Return SrcData.RatedFlow
            Else
                Return SrcData.MassFlow
            End If
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the connected pipe's internal diameter only while the flange value is still
    ''' -32767. Example: flange -32767 and a pipe with 0.1 gives 0.1; with no connected pipe it
    ''' returns -32767. The CType throws if the start connection is not a Pipe.
    ''' </summary>
    Friend ReadOnly Property GetFlangeDiameter() As Double
        Get
            Dim connectedPipe As Pipe = CType(GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint), Pipe)
            If connectedPipe IsNot Nothing AndAlso m_FlangeDiameter.Value = -32767 Then
                Return connectedPipe.InternalDiameter.Value
            Else
                Return m_FlangeDiameter.Value
            End If
        End Get
    End Property

    Public Property CustomAIVAttenuation() As Double
        Get
            Return m_CustomAIVAttenuation.Value
        End Get
        Set(ByVal value As Double)
            m_CustomAIVAttenuation.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Scans scenarios that are not dirty for the highest calculated pressure. The first eligible
    ''' scenario seeds the result, and ties keep the earlier scenario. Example: 2.1, 3.4, 3.4
    ''' reports 3.4 from the second. If all scenarios are dirty, it returns -32767 with an empty
    ''' name.
    ''' </summary>
    Public Sub WorstCaseStaticBackPressure(ByRef worstStaticBackPr As Double, ByRef worstStaticBackPrScen As String)
        Dim st As SourceData
        worstStaticBackPr = -32767
        worstStaticBackPrScen = String.Empty
        For Each sc As Scenario In FlarenetApplication.Instance.GetScenarios()
            If sc.Dirty = False Then
                st = sc.GetSourceData(UID)

                If (worstStaticBackPr = -32767) Or (worstStaticBackPr < st.PresCalc.Value) Then
                    worstStaticBackPr = st.PresCalc.Value
                    worstStaticBackPrScen = sc.Name
                End If
            End If
        Next sc
    End Sub

    ''' <summary>
    ''' Unlike the back pressure scan, dirty scenarios are included here; it reports the largest
    ''' mass flow and its scenario name, with ties keeping the earlier one.
    ''' </summary>
    Public Sub WorstCaseMassFlow(ByRef worstMassFlow As Double, ByRef worstMassFlowScen As String)
        Dim st As SourceData
        worstMassFlow = -32767
        worstMassFlowScen = String.Empty
        For Each sc As Scenario In FlarenetApplication.Instance.GetScenarios()
            st = sc.GetSourceData(UID)

            If (worstMassFlow = -32767) Or (worstMassFlow < st.MassFlow.Value) Then
                worstMassFlow = st.MassFlow.Value
                worstMassFlowScen = sc.Name
            End If
        Next sc
    End Sub

    ''' <summary>
    ''' Same scan as WorstCaseMassFlow, applied to rated flow, with dirty scenarios included.
    ''' </summary>
    Public Sub WorstCaseRatedFlow(ByRef worstRatedFlow As Double, ByRef worstRatedFlowScen As String)
        Dim st As SourceData
        worstRatedFlow = -32767
        worstRatedFlowScen = String.Empty
        For Each sc As Scenario In FlarenetApplication.Instance.GetScenarios()
            st = sc.GetSourceData(UID)

            If (worstRatedFlow = -32767) Or (worstRatedFlow < st.RatedFlow.Value) Then
                worstRatedFlow = st.RatedFlow.Value

                worstRatedFlowScen = sc.Name
            End If
        Next sc
    End Sub
#End Region

#Region "SERIALISATION"
    ''' <summary>
    ''' Initializes a new instance of the SourceBase class using serialisation (Used for deep copying)
    ''' </summary>
    ''' <param name="info">Holds the serialized object data about the class</param>
    ''' <param name="context">Holds the (destination) </param>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Field initializers run after MyBase.New, so m_InletPipes is already an empty list if the
        ' InletPipes entry is missing. A missing DynamicBoundaryCondition entry leaves the field
        ' Nothing until DynamicBoundary creates one.
        MyBase.New(info, context)
        Try
            m_DynamicBoundary = CType(info.GetValue("DynamicBoundaryCondition", GetType(DynamicSourceBoundaryCondition)), DynamicSourceBoundaryCondition)
        Catch ex As System.Runtime.Serialization.SerializationException

        End Try
        Try
            ' Names are rebuilt from list order, so stored pipe names do not need to match their
            ' positions.
            m_InletPipes = CType(info.GetValue("InletPipes", GetType(List(Of InletPipe))), List(Of InletPipe))
            UpdatePipeNames()
        Catch ex As Exception
            'Backward compatibility
            Dim inP As InletPipe = New InletPipe("", False)
            inP.Sizeable = en_YesNo.Yes
            inP.Name = "Segment 1"
            AddInletPipe(inP)
            m_availablePipeNames.Remove("Segment 1")
            Dim entries As System.Runtime.Serialization.SerializationInfoEnumerator = info.GetEnumerator()
            While entries.MoveNext()
                Select Case entries.Name
                    Case "KMultiply"
                        inP.KMultiply.CopyValue(entries.Value, en_Units.SI)
                    Case "KOffset"
                        inP.KOffset.CopyValue(entries.Value, en_Units.SI)
                    Case "ElevationChange"
                        inP.ElevationChange.CopyValue(entries.Value, en_Units.SI)
                    Case "Length"
                        inP.Length.CopyValue(entries.Value, en_Units.SI)
                    Case "InternalDiameter"
                        inP.InternalDiameter.CopyValue(entries.Value, en_Units.SI)
                    Case "Schedule"
                        inP.Schedule = CType(entries.Value, String)
                    Case "NominalDiameter"
                        inP.NominalDiameter = CType(entries.Value, String)
                    Case "Roughness"
                        inP.Roughness.CopyValue(entries.Value, en_Units.SI)
                    Case "Material"
                        inP.Material = CType(entries.Value, en_Material)
                    Case "Thickness"
                        inP.Thickness.CopyValue(entries.Value, en_Units.SI)
                    Case "UsePipeClass"
                        inP.UsePipeClass = CType(entries.Value, en_YesNo)
                End Select
            End While
        End Try


    End Sub

    ''' <summary>
    ''' Populates a SerializationInfo with the data needed to serialize the SourceBase (Used for deep copying)
    ''' </summary>
    ''' <param name="info">The SerializationInfo to populate with data.</param>
    ''' <param name="context">The destination</param>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
    ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        ' These two keys are exactly the ones the serialization constructor reads back.
        info.AddValue("DynamicBoundaryCondition", m_DynamicBoundary, GetType(DynamicSourceBoundaryCondition))
        info.AddValue("InletPipes", m_InletPipes, GetType(List(Of InletPipe)))
    End Sub


#End Region

#Region "Shallow Copy"
    ''' <summary>
    ''' Rejects Nothing or a non-source object by returning False without changing anything. Each
    ''' source pipe is cloned, so the two units never share pipe objects, and AddInletPipe renames
    ''' the copies and enforces the three-pipe limit.
    ''' </summary>
    Public Overrides Function CopyFrom(bo As BaseObject, withName As Boolean) As Boolean
        If bo Is Nothing OrElse (TypeOf bo Is SourceBase) = False Then
            Return False
        Else
            MyBase.CopyFrom(bo, withName)

            Dim src As SourceBase
            src = CType(bo, SourceBase)
            'copy inlet pipes
            m_InletPipes.Clear()
            For i As Integer = 0 To src.InletPipesCount - 1
                Dim cpipe As InletPipe = CType(src.GetInletPipe(i).Clone(), InletPipe)
                AddInletPipe(cpipe)
            Next
            Return True
        End If
    End Function
#End Region




#Region "VLE Consistency"
    ''' <summary>
    ''' Acts only when the case enthalpy model is not Use_ModelDefault. Each scenario whose source
    ''' VLE method is Use_ModelDefault is switched to ModelDefault and recalculated, and one
    ''' compatibility message is posted per fixed scenario.
    ''' </summary>
    Friend Sub FixUpInconsistentVLEMEthod(ByVal onrecall As Boolean)
        'fix up inconsistent VLE Enthalpy and VLE Method
        'Mismatch can occur in rare event if VLE Enthalpy model is changed in earlier release when dynamic props is available
        'most likely using a older backup file where dynamic props is not available.
        If FlarenetApplication.Instance.GetSolver.Enthalpy <> Solver.en_OptionsEnthalpy.Use_ModelDefault Then
            Dim sd As SourceData
            For Each sc As Scenario In FlarenetApplication.Instance.GetScenarios()
                sd = sc.GetSourceData(UID)
                If sd.VLEMethod = en_VLEMethod.Use_ModelDefault Then
                    sd.VLEMethod = en_VLEMethod.ModelDefault
                    sd.Calculate(True, True, False) 'recalculate as dependant simvar may be reset to novalue
                    ' The recall and update messages replace each other by key, so only the one
                    ' matching the current call kind remains.
                    If onrecall Then
                        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.RemoveCompatibilityErrorMessages("VLE_Enthalpy_Update")
                        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddCompatibilityErrorMessages("VLE_Enthalpy", FnetResources.ResourcesMessage.Message_Inconsistent_VLE_Enthalpy_Selection)
                    Else
                        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.RemoveCompatibilityErrorMessages("VLE_Enthalpy")
                        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddCompatibilityErrorMessages("VLE_Enthalpy_Update", FnetResources.ResourcesMessage.Message_Update_Inconsistent_VLE_Enthalpy_Selection)
                    End If
                End If
            Next
        End If
    End Sub

#End Region
End Class
