' Sizes the sizeable pipes of a pipe network fed by relief and control valves, over every active
' scenario. Each pipe first gets a starting diameter built from source flanges, connected pipes
' and a correction factor. Pipes are then enlarged one library size at a time until velocity
' limits and each valve's allowable back pressure are met, or until no larger size exists. Sizer
' drives the whole process and keeps switching the current scenario through CurrScenario; its
' setter reloads the sequences and pushes scenario data, so each SolveDesign call works on the
' scenario last assigned. Every size change goes through SetNextSize. The constructor must run
' first, since it loads the data and topology analysis that everything else reads.
Option Explicit On
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq

Imports FlarenetFramework.Common
Imports FlarenetFramework.DynamicFlowCalc
Imports FlarenetFramework.NetworkSolver

Namespace NetworkSolver

    Partial Public Class Design

#Region "Work Variables"

        ''' <summary>
        ''' Set by the constructor; when True, Sizer skips Init_PipeSizes and starts from the sizes
        ''' the pipes already have.
        ''' </summary>
        Private m_Debottleneck As Boolean
        Private errormanager As ErrorMessageManager
        Private messages As Message
        ''' <summary>
        ''' Built and analysed for all scenarios in the constructor; Sizer uses it for the loop
        ''' check, and the CurrScenario setter uses it for the sequences.
        ''' </summary>
        Private analyzer As TopologyAnalysis 'Define an Analyzer for the Network 
        Protected bAbort As Boolean
        ' Taken from the current case in the constructor.
        Private currentsolver As Solver
        ''' <summary>
        ''' All unit operations of the case, read once in the constructor; OfType filters and exact
        ''' GetType comparisons pick pipes, sources and valves out of it.
        ''' </summary>
        Private allunitops As List(Of UnitOperationBase)
        ''' <summary>
        ''' Every loop over these acts only on scenarios with DoMe set and at least one active
        ''' source.
        ''' </summary>
        Private allscenarios As List(Of Scenario)
        ''' <summary>
        ''' Size library searched by schedule in NearestLargerToSchedule and
        ''' NearestLargerToACommonSchedule.
        ''' </summary>
        Private AllPipeSizes As List(Of PipeSizeInfo)
        ''' <summary>
        ''' Only the values of this dictionary are searched, filtered by material, in
        ''' NearestLargerToClass.
        ''' </summary>
        Private PipeClassList As Dictionary(Of KeyValuePair(Of String, Common.en_Material), PipeSizeInfo)
        ' Sequences of the current scenario, set through CurrScenario.
        Private balanceseq As List(Of UnitOperationBase)
        ''' <summary>
        ''' The pressure sequence drives the velocity sizing pass, while balanceseq drives
        ''' Init_PipeSizes and the velocity count. Both are replaced whenever CurrScenario is set
        ''' with engine data.
        ''' </summary>
        Private presseq As List(Of UnitOperationBase)

#End Region
#Region "GetUOValuesString"
        ''' <summary>
        ''' Builds one "property : unit name = value" line per unit operation, reading element 0 of
        ''' the named property; an empty list gives an empty result.
        ''' </summary>
        Private Function GetUOValues(ByVal pName As String, ByVal list As List(Of UnitOperationBase)) As List(Of String)
            Dim values As New List(Of String)

            For Each u As UnitOperationBase In list
                values.Add(pName & " : " & u.Name & " = " & u.GetPropertyValue(pName, 0).ToString)
            Next

            Return values
        End Function

        ''' <summary>
        ''' Same as GetUOValues, for a list of pipes.
        ''' </summary>
        Private Function GetPipeValues(ByVal pName As String, ByVal list As List(Of Pipe)) As List(Of String)
            Dim values As New List(Of String)

            For Each p As Pipe In list
                values.Add(pName & " : " & p.Name & " = " & p.GetPropertyValue(pName, 0).ToString)
            Next

            Return values
        End Function
#End Region
#Region "Sizer"
        ''' <summary>
        ''' Runs the full design. It rejects looped networks and sets start sizes, then repeats an
        ''' outer pass until the total velocity violation count stops changing. Each pass enlarges
        ''' pipes with velocity violations and makes sure no pipe along a source path is followed by
        ''' one of smaller outside diameter. Then, scenario by scenario, it grows one pipe at a time
        ''' on the worst back-pressured valve path until no valve needs more.
        ''' </summary>
        Public Sub Sizer()


            Dim THP, TP As Pipe
            Dim SrcObj As SourceBase
            Dim OverPressureerCount As Long
            Dim SizeThisPipe As Boolean
            Dim ErrorMsg As String
            Dim ItCnt As Long
            Dim PrevVV As Double
            Dim VVCount As Long
            Dim i As Long
            Dim PPressure As Double
            Dim ThePipe As Pipe
            Dim originalscenario As Scenario
            ' Unit set active on entry. It is restored on the loop-error exit, in the Catch and
            ' after the Try, so sizing never leaves the case switched to metric.
            Dim internalUnitsCache As Common.en_Units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit()

            Dim UBP As Double

            Dim currentsourceBackPressure As Double

            ' All values read and written below are in metric units while sizing runs.
            FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(Common.en_Units.Metric)

            Try

                'Check for Loops 
                For Each scen As Scenario In allscenarios
                    ' A loop in any active scenario makes design impossible: the solver is flagged
                    ' with an error and the method returns before any pipe has been changed.
                    If scen.DoMe And (Not scen.HasNoActiveSources) Then
                        'While we are here, set the error flag
                        If analyzer.isLooped(scen) Then
                            currentsolver.SimulationStatus = en_EngineStatus.hasError
                            errormanager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error,
                                                                          FnetResources.Resources.Cannot_Design, Nothing, ""))
                            FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(internalUnitsCache)
                            Exit Sub
                        End If
                    End If
                Next

                ' Every source starts as sizable again. The back-pressure pass clears CanSize for
                ' a source whose allowable pressure cannot be met, which removes that source from
                ' later selection.
                For Each src As SourceBase In allunitops.OfType(Of SourceBase)
                    src.CanSize = True
                Next

                ' This set the Buffer for Size Mode for all Pipes
                For Each PPipe As Pipe In allunitops.OfType(Of Pipe)
                    ' Sizeable is saved because the size lookups set it to No when no start size
                    ' exists; it is restored from this buffer after the outer loop. Clearing
                    ' LimitReached lets every pipe grow again.
                    PPipe.SizeableBuffer = PPipe.Sizeable
                    PPipe.LimitReached = False
                Next
                
                ' Store away for recovery at end
                originalscenario = CurrScenario

                ' Set Init Sizes the First time we get in here.
                If Not m_Debottleneck Then Init_PipeSizes()

                'Sizes The Pipes Based on Velocity.
                'Sets a working shadow diameter based on the velocity

                Dim PrevVersions As Long
                ' VVCount starts at -1 so the first pass always runs. The outer loop stops when a
                ' pass ends with the same violation count as the pass before, or, through the
                ' check at the top, when a pass ends with none. Example: counts -1, 4, 4 stop
                ' after the second pass; counts -1, 0 start a second pass only to exit at its top.
                VVCount = -1
                Dim VersionsIndex As Long = 1
                Dim LastScenario As SourceBase

                Do

                    If VVCount = 0 Then Exit Do

                    PrevVersions = VVCount


                    ' Have to solve all scenarios in order 
                    ' to see if all pipes can be sized
                    For Each scen As Scenario In allscenarios
                        ' Velocity pass: each active scenario is solved, then each sizeable pipe
                        ' not yet at its limit is stepped up one size at a time, re-solving after
                        ' each step, until it shows no velocity violation or the size table runs
                        ' out.
                        If scen.DoMe And (Not scen.HasNoActiveSources) Then
                            CurrScenario = scen
                            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddTraceMessage(CurrScenario.Name)
                            ' Only the velocity count at the end of each outer pass solves with
                            ' True; every other solve here passes False.
                            currentsolver.Engine.SolveDesign(False)

                            ' Pipes are taken in the current scenario's pressure sequence, and the
                            ' scenario is re-solved after every step, so later pipes are checked
                            ' against the enlarged earlier ones.
                            For Each Pip As Pipe In presseq.OfType(Of Pipe)
                                If Pip.Sizeable = en_YesNo.Yes And Not Pip.LimitReached Then
                                    ItCnt = 0
                                    Do
                                        ItCnt += 1
                                        If Pip.CheckVelocityViolations() > 0 Then
                                            SizeThisPipe = True
                                            SetNextSize(Pip)
                                            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddTraceMessage(CurrScenario.Name)
                                            currentsolver.Engine.SolveDesign(False)
                                        Else
                                            SizeThisPipe = False
                                        End If
                                        ' SetNextSize sets LimitReached when no larger size
                                        ' exists, which ends this pipe's loop even if it still
                                        ' violates.
                                        If Pip.LimitReached Then SizeThisPipe = False
                                    Loop While SizeThisPipe
                                End If
                            Next

                        End If
                    Next

                    ' Make sure to size the next pipe in the pipeline down.
                    For Each opp As UnitOperationBase In allunitops
                        ' Only types whose direct base type is SourceBase pass this exact
                        ' comparison; deeper subclasses are not taken here.
                        If opp.GetType().BaseType.Equals(GetType(SourceBase)) Then
                            If Not opp.Ignore Then
                                ' The flow path is read in dictionary enumeration order as the
                                ' order along the path, and the element two positions on is
                                ' treated as the next pipe.
                                Dim FlowPath As Dictionary(Of Guid, UnitOperationBase) = DirectCast(opp, SourceBase).SrcData.FlowPath

                                Dim Nodes As Integer = FlowPath.Values.ToList.Count
                                Dim ii As Long, sizedown As UnitOperationBase, nextnextUnitOp As UnitOperationBase


                                ' For each position ii, the element at ii is compared with the one
                                ' at ii + 2 when both are pipes. Pairs that would run past the end
                                ' of the path are skipped.
                                For ii = 1 To Nodes - 1
                                    sizedown = If(ii < Nodes, FlowPath.Values.ToList.Item(CType(ii, Integer)), Nothing)

                                    nextnextUnitOp = If(ii + 2 < Nodes, FlowPath.Values.ToList.Item(CType((ii + 2), Integer)), Nothing)

                                    If nextnextUnitOp IsNot Nothing Then
                                        If (sizedown IsNot Nothing AndAlso sizedown.GetType().Equals(GetType(Pipe))) And
                                           (nextnextUnitOp IsNot Nothing AndAlso nextnextUnitOp.GetType().Equals(GetType(Pipe))) Then
                                            Dim dPipe As Pipe = DirectCast(sizedown, Pipe)
                                            Dim nextdPipe As Pipe = DirectCast(nextnextUnitOp, Pipe)

                                            If nextdPipe.CanCalc And nextdPipe.Sizeable = en_YesNo.Yes And Not nextdPipe.LimitReached Then
                                                ' Outside diameter is the internal diameter plus two
                                                ' wall thicknesses. Example: a pipe of ID 250 and
                                                ' wall 9 (outside 268) followed by one of outside
                                                ' 220 makes the later pipe take the smallest size
                                                ' with ID above 249.999, so a pipe is not followed
                                                ' by a narrower one.
                                                If (dPipe.InternalDiameter.Value + (2.0 * dPipe.WallThickness.Value)) > (nextdPipe.InternalDiameter.Value + (2.0 * nextdPipe.WallThickness.Value)) Then
                                                    SetNextSize(nextdPipe, (dPipe.InternalDiameter.Value - 0.001))
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If

                    Next

                    ' Back-pressure pass. For each active scenario the loop below re-solves, finds
                    ' the valve whose allowable back pressure is most exceeded and enlarges one
                    ' pipe on its path per iteration, until no valve qualifies.
                    For Each scen As Scenario In allscenarios
                        If scen.DoMe And (Not scen.HasNoActiveSources) Then
                            CurrScenario = scen
                            ItCnt = 0

                            Do
                                ItCnt += 1
                                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddTraceMessage(CurrScenario.Name)
                                currentsolver.Engine.SolveDesign(False)
                                OverPressureerCount = 0
                                ' SourceProbs is recounted from zero after every solve, because
                                ' each enlargement changes the pressures.
                                For Each Pipeitem As Pipe In allunitops.OfType(Of Pipe)
                                    Pipeitem.SourceProbs = 0
                                Next

                                ' First we compute the Allowed Pressures for the Sources 
                                ' This is implemented in the Design MAbp proc as the worstcase
                                For Each Child As UnitOperationBase In allunitops  ' GET RELIEF VALVES ONLY
                                    ' Only exact ReliefValve and ControlValve types count as
                                    ' valves here. The WorkAllow set below becomes the pressure
                                    ' limit each valve's path is checked against.
                                    If (Child.GetType.Equals(GetType(ReliefValve)) Or Child.GetType.Equals(GetType(ControlValve))) Then
                                        ' for Valves, this Allowable pressure is the backpressure minus the valve Dp
                                        ' For All Other we do not include the Valve DP

                                        Dim RelValve As SourceBase = DirectCast(Child, SourceBase)
                                        Dim FlowPath As Dictionary(Of Guid, UnitOperationBase) = RelValve.SrcData.FlowPath

                                        ' Inactive valve, meaning no mass flow or ignored. With
                                        ' MabpForInactiveValves it keeps PresAllow, capped by a
                                        ' lower MechPres. Otherwise a relief valve is limited only
                                        ' by its MechPres. A control valve, or a relief valve
                                        ' whose MechPres is -32767, gets 1E10, so it never drives
                                        ' sizing.
                                        If (RelValve.SrcData.MassFlow.Value = 0.0 Or RelValve.SrcData.Ignored = True) Then
                                            If currentsolver.MabpForInactiveValves = True Then
                                                RelValve.SrcData.WorkAllow.Value = RelValve.SrcData.PresAllow.Value
                                                If Child.GetType.Equals(GetType(ReliefValve)) AndAlso DirectCast(RelValve, ReliefValve).MechPres.Value <
                                                    RelValve.SrcData.WorkAllow.Value Then
                                                    If Not DirectCast(RelValve, ReliefValve).MechPres.Value = -32767 Then
                                                        RelValve.SrcData.WorkAllow.Value = DirectCast(RelValve, ReliefValve).MechPres.Value
                                                    End If
                                                End If
                                            Else
                                                If RelValve.GetType.Equals(GetType(ReliefValve)) Then
                                                    If Not DirectCast(RelValve, ReliefValve).MechPres.Value = -32767 Then
                                                        RelValve.SrcData.WorkAllow.Value = DirectCast(RelValve, ReliefValve).MechPres.Value
                                                    Else
                                                        RelValve.SrcData.WorkAllow.Value = 10000000000.0 ' No Cap so infinite MABP
                                                    End If
                                                Else
                                                    RelValve.SrcData.WorkAllow.Value = 10000000000.0 ' No Cap so infinite MABP
                                                End If
                                            End If
                                        Else
                                            ' Active valve: PresAllow, lowered to MechPres for a
                                            ' relief valve whose MechPres is lower and not -32767.
                                            ' Example: PresAllow 5 with MechPres 3.5 gives 3.5.
                                            RelValve.SrcData.WorkAllow.Value = RelValve.SrcData.PresAllow.Value

                                            If RelValve.GetType.Equals(GetType(ReliefValve)) Then
                                                ' NOW TAKE LOWER OF MECHPRES AND PRESALLOW
                                                If DirectCast(RelValve, ReliefValve).MechPres.Value <
                                                    RelValve.SrcData.WorkAllow.Value Then
                                                    If Not DirectCast(RelValve, ReliefValve).MechPres.Value = -32767 Then
                                                        RelValve.SrcData.WorkAllow.Value =
                                                            DirectCast(RelValve, ReliefValve).MechPres.Value
                                                    End If
                                                End If
                                            Else
                                                RelValve.SrcData.WorkAllow.Value = RelValve.SrcData.PresAllow.Value
                                            End If
                                        End If

                                        ' WorkallowP now holds the smallest of Prwork, MechPres and Prallow

                                        ' Now move down the pipe string from the Relief Valve
                                        ' Find the Lowest pressure Limited Pipe and calc its allowed 
                                        ' pressure and set the work allowed pressure to this value
                                        ' This effectively work out the largest pressure limit 
                                        ' If all are too big then you are in an error mode where you cant meet the 
                                        ' allowed pressure. The code will then flag this error by keeping the
                                        ':: ValveMaxP at -1, the lowest valid value is 0 for pressures.

                                        If RelValve.CanCalc And RelValve.CanSize Then
                                            ' Each calculable sizeable pipe on this valve's path
                                            ' whose pressure at end index 1 - BalEnd is above the
                                            ' valve's WorkAllow counts one more valve it cannot
                                            ' serve. OverPressureerCount keeps the highest count
                                            ' of any pipe in this solve.
                                            For Each fp As KeyValuePair(Of Guid, UnitOperationBase) In FlowPath
                                                If fp.Value.GetType.Equals(GetType(Pipe)) Then
                                                    ThePipe = DirectCast(fp.Value, Pipe)

                                                    ' Only size Pipes that have flow in them 
                                                    If ThePipe.CanCalc And ThePipe.Sizeable = en_YesNo.Yes Then
                                                        ' Set Offending Pipe Allowed Pressure
                                                        PPressure = PipePressureForSizing(ThePipe, 1 - ThePipe.BalEnd)
                                                        If PPressure > RelValve.SrcData.WorkAllow.Value Then
                                                            ' Set Count for this Pipe Of No of RelValves that cant be fed by it
                                                            ThePipe.SourceProbs += 1
                                                            If ThePipe.SourceProbs > OverPressureerCount Then OverPressureerCount = ThePipe.SourceProbs
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                Next

                                ' We have now setup a value for all pipes representing the number of relief devices that 
                                ' are not satsified. Find the worst case Relief device and size that one first.

                                LastScenario = Nothing
                                ' Selection starts at zero, so only a valve whose calculated
                                ' pressure is above its WorkAllow can be picked.
                                currentsourceBackPressure = 0.0

                                For Each Child As UnitOperationBase In allunitops
                                    If (Child.GetType.Equals(GetType(ReliefValve)) Or Child.GetType.Equals(GetType(ControlValve))) Then

                                        SrcObj = DirectCast(Child, SourceBase)
                                        Dim FlowPath As Dictionary(Of Guid, UnitOperationBase) = SrcObj.SrcData.FlowPath

                                        ' A sizable valve is a candidate if its path holds a pipe
                                        ' with the highest SourceProbs. Of those, the valve with
                                        ' the largest excess UBP (calculated source pressure minus
                                        ' WorkAllow) wins. Example: excesses 0.4 and 1.1 pick the
                                        ' 1.1 valve. When no pipe is over pressure, every such
                                        ' pipe has count 0 and matches, so the excess alone
                                        ' decides.
                                        If SrcObj.CanSize Then
                                            UBP = SourcePressureForSizing(SrcObj.SrcData) - SrcObj.SrcData.WorkAllow.Value
                                            For Each fp As KeyValuePair(Of Guid, UnitOperationBase) In FlowPath

                                                If fp.Value.GetType.Equals(GetType(Pipe)) Then
                                                    ThePipe = DirectCast(fp.Value, Pipe)
                                                    If ThePipe.CanCalc And ThePipe.Sizeable = en_YesNo.Yes Then
                                                        If ThePipe.SourceProbs = OverPressureerCount Then
                                                            'all pipe that are worst in over pressure
                                                            If UBP > currentsourceBackPressure Then

                                                                currentsourceBackPressure = UBP
                                                                LastScenario = DirectCast(Child, SourceBase)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                Next

                                ' No source left to size
                                If LastScenario Is Nothing Then
                                    ' No valve still exceeds its allowable pressure in this
                                    ' scenario, so the next scenario is taken.
                                    Exit Do
                                End If

                                ' THP becomes the first pipe along the chosen valve's path that
                                ' can still grow and whose pressure at its BalEnd end is below the
                                ' valve's WorkAllow. Its position, HIndex, is where the search for
                                ' the pipe to enlarge begins.
                                THP = Nothing

                                Dim HFlowPath As Dictionary(Of Guid, UnitOperationBase) = LastScenario.SrcData.FlowPath
                                Dim HIndex As Integer

                                Dim HeadPIndex As Integer

                                For c = 0 To HFlowPath.Values.ToList.Count - 1
                                    If HFlowPath.Values.ToList.Item(CType(c, Integer)).GetType.Equals(GetType(Pipe)) Then
                                        ThePipe = DirectCast(HFlowPath.Values.ToList.Item(CType(c, Integer)), Pipe)
                                        ' Only size Pipes that have flow in them 
                                        If ThePipe.CanCalc And ThePipe.Sizeable = en_YesNo.Yes And Not ThePipe.LimitReached Then
                                            If PipePressureForSizing(ThePipe, ThePipe.BalEnd) < LastScenario.SrcData.WorkAllow.Value Then
                                                THP = ThePipe
                                                HIndex = CType(c, Integer)
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next

                                ' No such pipe: the valve is reported and its CanSize cleared.
                                ' This drops it from the selection and the over-pressure counts,
                                ' so the loop moves on to other valves rather than choosing it
                                ' again.
                                If THP Is Nothing Then
                                    ErrorMsg = "Unable To Meet Allowable Back Pressure For '" & LastScenario.Name & "' In Scenario '" & CurrScenario.Name & "'"
                                    errormanager.AddErrorMessage(New ErrorMessage(en_ErrorType.Message, ErrorMsg, Nothing, ""))
                                    LastScenario.CanSize = False
                                End If

                                If LastScenario.CanSize Then

                                    ' Picks TP, the pipe from HIndex onward with the largest
                                    ' pressure drop. A shadow copy then checks whether TP's next
                                    ' size would be wider outside than the pipe two positions on.
                                    ' ResizeMeasurement repeats the pick after such a pipe is
                                    ' marked at its limit.
                                    Dim ResizeMeasurement As Boolean
                                    Do
                                        ResizeMeasurement = False
                                        PrevVV = 0
                                        Dim PipeDelP2 As Double

                                        TP = Nothing
                                        HFlowPath = LastScenario.SrcData.FlowPath

                                        For c = HIndex To HFlowPath.Values.ToList.Count - 1
                                            If HFlowPath.Values.ToList.Item(CType(c, Integer)).GetType.Equals(GetType(Pipe)) Then

                                                ThePipe = DirectCast(HFlowPath.Values.ToList.Item(CType(c, Integer)), Pipe)

                                                If ThePipe IsNot Nothing Then

                                                    If (Not ThePipe.LimitReached) And ThePipe.Sizeable = en_YesNo.Yes Then

                                                        PipeDelP2 = ThePipe.ResObj.dP
                                                        ' A pipe whose end at position 2 - BalEnd connects
                                                        ' to a control or relief valve has its drop weighted
                                                        ' tenfold. Example: a drop of 0.3 at a valve and 2.0
                                                        ' elsewhere compare as 3.0 against 2.0, so the valve
                                                        ' pipe is chosen.
                                                        If ThePipe.GetConnectionObjectByPosition(CType(2 - ThePipe.BalEnd, ConnectionPosition)).GetType.Equals(GetType(ControlValve)) Or
                                                            ThePipe.GetConnectionObjectByPosition(CType(2 - ThePipe.BalEnd, ConnectionPosition)).GetType.Equals(GetType(ReliefValve)) Then
                                                            PipeDelP2 *= 10.0
                                                        End If

                                                        ' Strictly greater than a start of 0, so a pipe with
                                                        ' zero drop is never picked, and on a tie the
                                                        ' earlier pipe stays.
                                                        If PipeDelP2 > PrevVV Then

                                                            PrevVV = PipeDelP2
                                                            TP = ThePipe
                                                            HeadPIndex = CType(c, Integer)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next

                                        ' No candidate pipe: the valve is reported and dropped
                                        ' from sizing, and the inner loop ends without enlarging
                                        ' anything.
                                        If TP Is Nothing Then
                                            ErrorMsg = "Unable To Meet Allowable Back Pressure For '" & LastScenario.Name & "' In Scenario '" & CurrScenario.Name & "'"
                                            errormanager.AddErrorMessage(New ErrorMessage(en_ErrorType.Message, ErrorMsg, Nothing, ""))
                                            LastScenario.CanSize = False
                                            Exit Do
                                        End If

                                        ' Check next pipe to see if it is smaller --- Line Below is the important bit which makes a shadow pipe
                                        Dim ShadowPipe As New Pipe
                                        Dim BIGGer As Boolean
                                        ' The shadow pipe takes TP's size and is stepped up
                                        ' quietly, so TP itself is unchanged while its next size
                                        ' is tested.
                                        Do
                                            BIGGer = False
                                            CopySize(TP, ShadowPipe)
                                            ' Passing -32767 makes SetNextSize start from the
                                            ' shadow's own diameter, and quiet suppresses messages
                                            ' for this trial step.
                                            SetNextSize(ShadowPipe, -32767, False, True)

                                            ' set next pipe exists 
                                            Dim TPDia1 As Double = (ShadowPipe.InternalDiameter.Value + (2.0 * ShadowPipe.WallThickness.Value))
                                            Dim NextPipe As Pipe = Nothing

                                            HFlowPath = LastScenario.SrcData.FlowPath
                                            ' The element two positions past TP is taken as the
                                            ' next pipe when the path is long enough.
                                            If HeadPIndex + 2 < HFlowPath.Values.ToList.Count Then
                                                NextPipe = DirectCast(HFlowPath.Values.ToList.Item(CType(HeadPIndex + 2, Integer)), Pipe)
                                            End If
                                            If NextPipe IsNot Nothing Then

                                                Dim TPDia2 As Double = (NextPipe.InternalDiameter.Value + (2.0 * NextPipe.WallThickness.Value))

                                                ' If TP's next size would be wider outside than the
                                                ' following pipe, two cases apply. When that pipe
                                                ' cannot grow (not sizeable, or at its limit), TP is
                                                ' marked at its limit and the pick is redone from
                                                ' the remaining pipes. When it can grow, sizing
                                                ' moves on to it and the same check repeats further
                                                ' down the path.
                                                If TPDia1 > TPDia2 And
                                                    NextPipe.Sizeable = en_YesNo.No Then
                                                    ResizeMeasurement = True
                                                    TP.LimitReached = True

                                                ElseIf TPDia1 > TPDia2 And
                                                    NextPipe.LimitReached = True Then
                                                    ResizeMeasurement = True
                                                    TP.LimitReached = True
                                                ElseIf TPDia1 > TPDia2 Then
                                                    TP = NextPipe
                                                    HeadPIndex = HeadPIndex + 2
                                                    BIGGer = True

                                                End If
                                            End If

                                        Loop While BIGGer
                                        ShadowPipe = Nothing

                                    Loop While ResizeMeasurement

                                    'Select the next size up
                                    If TP IsNot Nothing Then
                                        ' One size step on the chosen pipe; the surrounding loop
                                        ' then re-solves the scenario and repeats the whole
                                        ' selection.
                                        SetNextSize(TP)
                                    End If

                                    'Loop Back Do it all again

                                End If
                            Loop


                            'Loop Back Do it all again

                            ' For All Scanarios (Next RV)
                        End If

                    Next

                    ' Velocity count: every active scenario is solved with SolveDesign(True), and
                    ' the violations of all pipes in its balance sequence are summed. The total
                    ' decides whether the outer loop repeats.
                    VVCount = 0

                    ' Now do the velocity check for all scenarios
                    For Each scen As Scenario In allscenarios

                        If scen.DoMe And (Not scen.HasNoActiveSources) Then

                            CurrScenario = scen
                        
                            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddTraceMessage(CurrScenario.Name)
                            currentsolver.Engine.SolveDesign(True)

                            For i = 0 To balanceseq.Count - 1
                                If balanceseq(CInt(i)).GetType.Equals(GetType(Pipe)) Then
                                    TP = DirectCast(balanceseq(CInt(i)), Pipe)
                                    VVCount += TP.CheckVelocityViolations
                                End If
                            Next

                        End If
                    Next

                    errormanager.AddErrorMessage(New ErrorMessage(en_ErrorType.Message, " Velocity Violations In Outer Sizing Loop", Nothing, ""))
                    VersionsIndex += 1
                Loop While Not PrevVersions = VVCount

                'Restore the Buffer for Size Mode for all Pipes
                For Each PPipe As Pipe In allunitops.OfType(Of Pipe)
                    ' Undoes the Sizeable changes the size lookups may have made when no start
                    ' size was found.
                    PPipe.Sizeable = PPipe.SizeableBuffer
                Next

                'Dirty Flag should be false - Every result and configuration is stored !!
                For Each scen As Scenario In allscenarios
                    If scen.DoMe And (Not scen.HasNoActiveSources) Then
                        ' Results of every designed scenario are marked as not dirty, as they
                        ' stand after sizing.
                        scen.Dirty = False
                    End If
                Next

                ' Reset The Unit OPERATION Local Variables

                THP = Nothing
                TP = Nothing
                ThePipe = Nothing
                ' Restores the scenario active on entry without reloading sequences or pushing
                ' scenario data to the engine.
                CurrScenario(False) = originalscenario

            Catch exc As Exception
                FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(internalUnitsCache)
                ' The unit set is restored before rethrowing; the new exception keeps the message
                ' and carries the original as its inner exception.
                Throw New Exception(exc.Message, exc)
            End Try
            FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(internalUnitsCache)

        End Sub
#End Region
#Region "SetNextSize"

        ''' <summary>
        ''' Steps pipe p to the smallest library size whose internal diameter is above minDia, or
        ''' above its current diameter when minDia is left at -32767. With the solver's DesignOption
        ''' set, the solver's DesignSchedule is searched; otherwise the pipe class list if the pipe
        ''' uses classes, else the pipe's own schedule. setmode marks initial sizing and quiet
        ''' suppresses messages. The case's sizing errors and warnings are cleared only when the
        ''' internal diameter actually changed.
        ''' </summary>
        Private Sub SetNextSize(ByRef p As Pipe, Optional ByVal minDia As Double = -32767, Optional ByVal setmode As Boolean = False, Optional ByVal quiet As Boolean = False)
            Dim sizeDidChange As Boolean = False
            Dim originalSize As Double = p.InternalDiameter.Value

            If minDia = -32767 Then
                minDia = p.InternalDiameter.Value
            End If

            If currentsolver.DesignOption = True Then
                NearestLargerToACommonSchedule(p, minDia, setmode, currentsolver.DesignSchedule, quiet)
            Else

                If p.UsePipeClass = en_YesNo.Yes Then
                    NearestLargerToClass(p, minDia, setmode, quiet)
                Else
                    NearestLargerToSchedule(p, minDia, setmode, quiet)
                End If
            End If

            Dim newsize As Double = p.InternalDiameter.Value

            If originalSize <> newsize Then
                sizeDidChange = True
            End If

            If sizeDidChange Then
                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.ClearSizingErrorsAndWarnings()
            End If
        End Sub
#End Region

#Region "Copy Size"

        ''' <summary>
        ''' Copies nominal size, schedule, internal diameter, wall thickness and material. That is
        ''' enough for SetNextSize to find fromPipe's next size on a separate pipe.
        ''' </summary>
        Private Sub CopySize(fromPipe As Pipe, ByRef toPipe As Pipe)
            toPipe.NominalDiameter =
                fromPipe.NominalDiameter
            toPipe.Schedule = fromPipe.Schedule
            toPipe.InternalDiameter.Value =
                fromPipe.InternalDiameter.Value
            toPipe.WallThickness.Value =
                fromPipe.WallThickness.Value
            toPipe.Material = fromPipe.Material
        End Sub

#End Region

#Region "PipePressureForSizing"

        ''' <summary>
        ''' Pressure at end index PipEnd of the pipe's result arrays. It uses the static or total
        ''' basis chosen by the solver's WarnPressureBasis, the same basis SourcePressureForSizing
        ''' uses, so the two can be compared.
        ''' </summary>
        Private Function PipePressureForSizing(ByRef Pip As Pipe, PipEnd As Long) As Double

            If currentsolver.WarnPressureBasis = en_KBasis.StaticPressure Then
                PipePressureForSizing = Pip.ResObj.PresStatic(CInt(PipEnd)).Value
            Else
                PipePressureForSizing = Pip.ResObj.PresTotal(CInt(PipEnd)).Value
            End If
            Return PipePressureForSizing
        End Function

#End Region

#Region "SourcePressureForSizing"

        ''' <summary>
        ''' Calculated source pressure on the same basis as PipePressureForSizing, for comparison
        ''' with WorkAllow.
        ''' </summary>
        Private Function SourcePressureForSizing(ByRef sd As SourceData) As Double

            If currentsolver.WarnPressureBasis = en_KBasis.StaticPressure Then
                SourcePressureForSizing = sd.PresCalc.Value
            Else

                SourcePressureForSizing = sd.PresTotalCalc
            End If
            Return SourcePressureForSizing
        End Function

#End Region

#Region "Init_PipeSizes"
        ''' <summary>
        ''' Gives each sizeable pipe a starting size. A minimum internal diameter is built from
        ''' source flanges, connected pipes and a correction factor taken from each active
        ''' scenario's solution, and the pipe is set to the smallest library size above it. It also
        ''' sets each pipe's MaxPres from the valves along the flow paths, and restores the current
        ''' scenario at the end.
        ''' </summary>
        Private Sub Init_PipeSizes()

            Dim Pipe1 As Pipe


            Dim TPF As Double
            Dim Velocity, MachNo As Double
            Dim minDens, vel, FBT As Double
            ' The solver is fetched again here rather than taken from currentsolver.
            Dim Solver As Solver = FlarenetApplication.Instance.GetSolver
            Dim scacheinner As Scenario

            'Clear Out any MinInt Diams Brought in from the Case Setup 
            For Each T As Pipe In allunitops.OfType(Of Pipe)
                ' Resets the values the loops below adjust. MaxPres is only lowered along valve
                ' paths. CorFac and MinIntDiam are only raised, so the largest value over all
                ' scenarios is kept.
                T.MaxPres.Value = 1.0E+20
                T.CorFac = 0.0
                T.MinIntDiam.Value = 0.0
            Next

            scacheinner = CurrScenario

            'MODEL RHS FOR REALS USING SCENARIO.FlowcONTROLTOP TO CONSIDER ALL THE PIPES
            Dim templerefinedtoppipes As New List(Of Pipe)


            For Each tScen As Scenario In allscenarios
                If tScen.DoMe And (Not tScen.HasNoActiveSources) Then
                    CurrScenario = tScen



                    ' Traverse all the Pipes 
                    Dim TPN As Integer = 0
                    ' TPN counts positions in the balance sequence, so the connected-pipe search
                    ' below looks only at pipes up to and including the current one.
                    For Each FL As UnitOperationBase In balanceseq
                        TPN += 1
                        If FL.GetType.Equals(GetType(Pipe)) Then
                            Dim tPipe As Pipe = DirectCast(FL, Pipe)

                            ' Each pipe is collected once across all scenarios, compared by UID;
                            ' this list is what gets resized at the end.
                            If Not templerefinedtoppipes.Exists(Function(p) p.UID = tPipe.UID) Then
                                templerefinedtoppipes.Add(tPipe)
                            End If

                            If tPipe.Sizeable = en_YesNo.Yes Then

                                ' Set Up Up and Downstream P
                                ' and set a minimum pipe diameter for the Sizeable Pipes
                                ' They are usually large Diamters because they are not balanced
                                ' always use these on the ends of runs, these will be 
                                ' large if the pipe is not balanced otherwise they will be standard sizes
                                If tPipe.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint).GetType.IsSubclassOf(GetType(SourceBase)) Then
                                    Dim _s = DirectCast(tPipe.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint), SourceBase)
                                    ' A pipe starting at a source, checked first, or ending at one
                                    ' gets that source's flange diameter as its minimum, or 50.0
                                    ' when the flange diameter is -32767.
                                    If _s.FlangeDiameter.Value <> -32767 Then
                                        tPipe.MinIntDiam.Value = _s.FlangeDiameter.Value
                                    Else
                                        tPipe.MinIntDiam.Value = 50.0
                                    End If

                                ElseIf tPipe.GetConnectionObjectByPosition(ConnectionPosition.AtEndPoint).GetType.IsSubclassOf(GetType(SourceBase)) Then
                                    Dim _s = DirectCast(tPipe.GetConnectionObjectByPosition(ConnectionPosition.AtEndPoint), SourceBase)
                                    If _s.FlangeDiameter.Value <> -32767 Then
                                        tPipe.MinIntDiam.Value = _s.FlangeDiameter.Value
                                    Else
                                        tPipe.MinIntDiam.Value = 50.0
                                    End If
                                Else

                                    ' Just skip over all items that arent pipes '
                                    For i As Integer = 0 To TPN - 1
                                        ' Otherwise the pipe takes the largest minimum of any pipe
                                        ' earlier in this balance sequence that IsConnected links
                                        ' to it.
                                        If balanceseq(i).GetType.Equals(GetType(Pipe)) Then
                                            Pipe1 = DirectCast(balanceseq(i), Pipe)
                                            If IsConnected(tPipe, Pipe1) Then
                                                ' run from 0 to TPN - 1 because of pipe flow direction it is possible for a pipe to be attached
                                                ' to a higher balnace sequence without the 2 pipes actually being connected
                                                ' The first connected one will provide the minimum diameter from its sources,
                                                ' although there can be a situation when one pipe is connected to 2 pipes
                                                ' if that sidewise connected pipe has a larger diameter than the current just need to
                                                ' find it, so keep searching from 0 to TPN - 1
                                                If Pipe1.MinIntDiam.Value > tPipe.MinIntDiam.Value Then tPipe.MinIntDiam.Value = Pipe1.MinIntDiam.Value
                                            End If
                                        End If
                                    Next
                                End If
                            Else
                                ' for any non sizeable Pipes, just make the minimum to be greater than the current pipe to
                                ' enforce current pipe size - trapping bottlenecks
                                tPipe.MinIntDiam.Value = tPipe.InternalDiameter.Value

                            End If

                        End If
                    Next
                End If
            Next

            ' Second pass per scenario: carry allowable pressure into MaxPres, solve, and derive
            ' each pipe's CorFac from the solution.
            For Each tScen1 As Scenario In allscenarios
                If tScen1.DoMe And (Not tScen1.HasNoActiveSources) Then
                    CurrScenario = tScen1

                    For Each src As UnitOperationBase In allunitops

                        If (src.GetType.Equals(GetType(ReliefValve)) Or
                            src.GetType.Equals(GetType(ControlValve))) Then
                            Dim RelValve As SourceBase = DirectCast(src, SourceBase)
                            ' A path of one element has no pipe after the valve and is skipped.
                            If RelValve.SrcData.FlowPath.Count > 1 Then
                                ' The pipe at the valve's start point is set to the valve's
                                ' PresAllow. Each pipe from position 2 on then takes the lower of
                                ' its own MaxPres and that of the element two positions before it.
                                ' Example: start pipe at 3 and the next pipe still at 1E20 leave
                                ' the next pipe at 3.
                                DirectCast(RelValve.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint), Pipe).MaxPres.Value =
                                    RelValve.SrcData.PresAllow.Value
                                For pcnt = 2 To RelValve.SrcData.FlowPath.Count - 1
                                    If RelValve.SrcData.FlowPath.ToList.Item(CType(pcnt, Integer)).Value.GetType.Equals(GetType(Pipe)) Then
                                        Dim pp As Pipe = DirectCast(RelValve.SrcData.FlowPath.ToList.Item(CType(pcnt, Integer)).Value, Pipe)
                                        Dim ppnext As Pipe = DirectCast(RelValve.SrcData.FlowPath.ToList.Item(CType(pcnt - 2, Integer)).Value, Pipe)
                                        If ppnext.MaxPres.Value < pp.MaxPres.Value Then pp.MaxPres.Value = ppnext.MaxPres.Value
                                    End If
                                Next
                            End If
                        End If
                    Next

                    FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddTraceMessage(CurrScenario.Name)
                    Solver.Engine.SolveDesign(False)

                    For Each Pip As Pipe In allunitops.OfType(Of Pipe)
                        ' FBT is the scenario's TailMach for tail pipes and HeadMach for the
                        ' others, or 1.0 when that value is -32767.
                        If Pip.Tailpipe = en_YesNo.Yes And Not tScen1.TailMach = -32767 Then
                            FBT = tScen1.TailMach
                        ElseIf Pip.Tailpipe = en_YesNo.No And Not tScen1.HeadMach = -32767 Then
                            FBT = tScen1.HeadMach
                        Else
                            FBT = 1.0
                        End If
                        ' Pipes with a molar flow of -32767, or that are not calculable or not
                        ' sizeable, keep their CorFac unchanged.
                        If Not Pip.ResObj.MolarFlow.Value = -32767 Then
                            If Pip.CanCalc And Pip.Sizeable = en_YesNo.Yes Then

                                ' Velocity takes the larger of the two end MachNo results, and
                                ' MachNo the smaller of the two end PresProp results.
                                Velocity = Math.Max(Pip.ResObj.MachNo(0).Value, Pip.ResObj.MachNo(1).Value)
                                MachNo = Math.Min(Pip.ResObj.PresProp(0).Value, Pip.ResObj.PresProp(1).Value)

                                ' Multiphase start sizing with a PresProp value uses TPF = 0.5 *
                                ' sqrt(Velocity * MachNo / (FBT * MaxPres)). Example: 0.8 and 2
                                ' with FBT 1 and MaxPres 0.4 give 0.5 * sqrt(4) = 1.0.
                                If Solver.InitPhaseMethodForSizing = en_PhaseMethod.MultiPhase And Not MachNo = -32767 Then
                                    ' Converted to the newer Version and allows for density calculations
                                    TPF = 0.5 * Math.Sqrt(Velocity * MachNo / (FBT * Pip.MaxPres.Value))
                                    If TPF > Pip.CorFac Then Pip.CorFac = TPF
                                Else
                                    ' Otherwise TPF = sqrt(|mass flow| / area / minDens / 350 /
                                    ' FBT), with minDens formed from MaxPres and molecular weight.
                                    ' Mass flow and diameter are read as internal values here.
                                    vel = 350.0
                                    minDens = Pip.MaxPres.Value * Pip.ResObj.MolWt.Value / 288.0 / 0.08314
                                    TPF = Math.Sqrt(Math.Abs(Pip.ResObj.MassFlow.InternalValue) / Area(Pip.InternalDiameter.InternalValue) / minDens / vel / FBT)
                                    If TPF > Pip.CorFac Then Pip.CorFac = TPF
                                End If
                            End If
                        End If
                    Next

                    ' Clears this scenario's results once its correction factors have been taken.
                    tScen1.ClearResults()
                End If
            Next
            Dim ts As Double
            ' Set the MinIntDiam for Sizeable Pipes using Corfacs set above and their diamters
            For Each T1 As Pipe In templerefinedtoppipes
                If T1.Sizeable = en_YesNo.Yes Then
                    ' Example: ID 200 with CorFac 1.3 gives 260, which replaces a flange-based
                    ' minimum of 150. A CorFac below 1 can leave the existing minimum in place.
                    ts = T1.InternalDiameter.Value * T1.CorFac
                    If ts > T1.MinIntDiam.Value Then
                        T1.MinIntDiam.Value = ts
                    End If
                End If
            Next

            ' SET THE ACTUAL PIPE DIAMETER BASED ON THE MinIntDiam.Value 
            ' THE NEED AWARE OF THE MATERIAL TO CONVERT FROM INTERNAL DIA TO NB
            For Each T1 As Pipe In templerefinedtoppipes
                If T1.Sizeable = en_YesNo.Yes Then
                    ' A nominal diameter of "-" means no library size, so the internal diameter is
                    ' set to the minimum directly. Otherwise SetNextSize in set mode picks the
                    ' smallest size from 1E-6 below the minimum upward, or clears Sizeable when
                    ' none exists.
                    If Trim(T1.NominalDiameter) = "-" Then
                        T1.InternalDiameter.Value = T1.MinIntDiam.Value
                    Else
                        SetNextSize(T1, T1.MinIntDiam.Value, True)
                    End If
                End If
            Next
            ' Restored through the setter, so the sequences and engine data match the scenario
            ' active on entry.
            CurrScenario = scacheinner

        End Sub
#End Region

#Region "NearestLargerToACommonSchedule"
        ''' <summary>
        ''' Searches the whole size library in schedule Sched for the smallest internal diameter
        ''' above MinIntDiam, and applies that entry through the solver's uiContext.Send. Example:
        ''' minimum 100 with entries 97.2, 102.3 and 128.2 picks 102.3. In SetMode the minimum is
        ''' lowered by 1E-6, so an entry of exactly 100 also qualifies. With no entry the pipe is
        ''' marked at its limit and, in SetMode, made non-sizeable.
        ''' </summary>
        Private Sub NearestLargerToACommonSchedule(p As Pipe, MinIntDiam As Double, SetMode As Boolean, Sched As String, Optional Quiet As Boolean = False)

            If SetMode Then
                MinIntDiam -= 0.000001
            End If

            Dim Material = p.Material
            Dim msg As String
            Dim LimitReached As Boolean = False

            Dim validPipes = AllPipeSizes.FindAll(Function(s) s.Schedule.Trim.Equals(Sched) And
                                                  s.InternalDiameter.Value > MinIntDiam)


            If validPipes.Count = 0 Then 'Error Condition
                LimitReached = True
                p.LimitReached = True
                If (SetMode = True) Then
                    p.Sizeable = en_YesNo.No
                    If Not Quiet Then
                        msg = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Design_Schedule_Not_Found, p.Name)
                        messages.AddMessage("Sizer", msg)
                    End If
                End If
            Else
                Dim size As Double = validPipes.Min(Function(s) s.InternalDiameter.Value)

                'get the pipe size from ac library with the same internal diameter than the smallest internal diameter
                Dim foundedpipe As PipeSizeInfo = validPipes.Find(Function(s) s.InternalDiameter.Value = size)

                Me.currentsolver.uiContext.Send(Sub(state) p.UpdateDataFromPipeSizeInfo(DirectCast(state, PipeSizeInfo)), foundedpipe)
            End If


            ' Set mode reports the initial size; otherwise the change is reported with the current
            ' scenario name. Each message depends on its own solver warning flag and on Quiet, and
            ' these run even when no size was found.
            If SetMode Then
                If currentsolver.WarnInitWhileSizing AndAlso Not Quiet Then
                    msg = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Design_Pipe_Size_Initial,
                                        p.Name, p.NominalDiameter, p.Schedule)
                    messages.AddMessage("Sizer", msg)
                End If
            Else
                If currentsolver.WarnSizeChangeWhileSizing AndAlso Not Quiet Then
                    msg = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Design_Pipe_Size_Change, p.Name,
                        p.NominalDiameter, p.Schedule, CurrScenario.Name)
                    messages.AddMessage("Sizer", msg)
                End If
            End If

            If LimitReached And (currentsolver.WarnLimitReachedWhileSizing AndAlso Not Quiet) Then
                msg = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Design_Pipe_Limit_Reached, p.Name)
                messages.AddMessage("Sizer", msg)
            End If

        End Sub
#End Region
#Region "NearestLargerToSchedule"
        ''' <summary>
        ''' Same search and messages as NearestLargerToACommonSchedule, but it uses the pipe's own
        ''' trimmed schedule in place of a common one and skips null library entries.
        ''' </summary>
        Private Sub NearestLargerToSchedule(p As Pipe, MinIntDiam As Double, SetMode As Boolean, Optional Quiet As Boolean = False)
            If (SetMode = True) Then
                MinIntDiam = MinIntDiam - 0.000001
            End If

            Dim Material = p.Material
            Dim msg As String
            Dim LimitReached As Boolean = False
            Dim pipeSchedule As String = p.Schedule.Trim

            Dim validPipes = AllPipeSizes.FindAll(Function(s) (s IsNot Nothing) _
                                                            AndAlso (s.Schedule.Trim.Equals(pipeSchedule) _
                                                            And s.InternalDiameter.Value > MinIntDiam))

            If validPipes.Count = 0 Then 'Error Condition
                LimitReached = True
                p.LimitReached = True
                If (SetMode = True) Then
                    p.Sizeable = en_YesNo.No
                    If Not Quiet Then
                        msg = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Design_Schedule_Not_Found, p.Name)
                        messages.AddMessage("Sizer", msg)
                    End If
                End If
            Else
                Dim size As Double = validPipes.Min(Function(s) s.InternalDiameter.Value)

                'get the pipe size from ac library with the same internal diameter than the smallest internal diameter
                Dim foundedpipe As PipeSizeInfo = validPipes.Find(Function(s) s.InternalDiameter.Value = size)

                Me.currentsolver.uiContext.Send(Sub(state) p.UpdateDataFromPipeSizeInfo(DirectCast(state, PipeSizeInfo)), foundedpipe)
            End If

            If SetMode Then
                If currentsolver.WarnInitWhileSizing AndAlso Not Quiet Then
                    msg = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Design_Pipe_Size_Initial,
                                        p.Name, p.NominalDiameter, p.Schedule)
                    messages.AddMessage("Sizer", msg)
                End If
            Else
                If currentsolver.WarnSizeChangeWhileSizing AndAlso Not Quiet Then
                    msg = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Design_Pipe_Size_Change, p.Name,
                        p.NominalDiameter, p.Schedule, CurrScenario.Name)
                    messages.AddMessage("Sizer", msg)
                End If
            End If

            If LimitReached And (currentsolver.WarnLimitReachedWhileSizing AndAlso Not Quiet) Then
                msg = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Design_Pipe_Limit_Reached, p.Name)
                messages.AddMessage("Sizer", msg)
            End If

        End Sub
#End Region
#Region "NearestLargerToClass"
        ''' <summary>
        ''' Same search and messages over the pipe class list values. Entries are matched by
        ''' material only, so a size from any schedule in the class may be chosen.
        ''' </summary>
        Private Sub NearestLargerToClass(p As Pipe, MinIntDiam As Double, SetMode As Boolean, Optional Quiet As Boolean = False)
            Dim msg As String

            If SetMode = True Then
                MinIntDiam = MinIntDiam - 0.000001
            End If

            Dim pipematerial As Integer = CInt(p.Material)

            Dim validPipes = PipeClassList.Values.ToList.FindAll(Function(s) (s IsNot Nothing) AndAlso
                                                                 (CInt(s.Material) = pipematerial And
                                                                 s.InternalDiameter.Value > MinIntDiam))

            Dim LimitReached As Boolean = False
            If validPipes.Count = 0 Then 'Error Condition
                LimitReached = True
                p.LimitReached = True
                If SetMode = True Then
                    p.Sizeable = en_YesNo.No
                    If Not Quiet Then
                        msg = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Design_Schedule_Not_Found, p.Name)
                        messages.AddMessage("Sizer", msg)
                    End If
                End If
            Else
                Dim size As Double = validPipes.Min(Function(s) s.InternalDiameter.Value)

                'get the pipe size from ac library with the same internal diameter than the smallest internal diameter
                Dim foundedpipe As PipeSizeInfo = validPipes.Find(Function(s) s.InternalDiameter.Value = size)

                Me.currentsolver.uiContext.Send(Sub(state) p.UpdateDataFromPipeSizeInfo(DirectCast(state, PipeSizeInfo)), foundedpipe)
            End If

            If SetMode Then
                If currentsolver.WarnInitWhileSizing AndAlso Not Quiet Then
                    msg = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Design_Pipe_Size_Initial,
                                        p.Name, p.NominalDiameter, p.Schedule)
                    messages.AddMessage("Sizer", msg)
                End If
            Else
                If currentsolver.WarnSizeChangeWhileSizing AndAlso Not Quiet Then
                    msg = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Design_Pipe_Size_Change, p.Name,
                        p.NominalDiameter, p.Schedule, CurrScenario.Name)
                    messages.AddMessage("Sizer", msg)
                End If
            End If

            If LimitReached And (currentsolver.WarnLimitReachedWhileSizing AndAlso Not Quiet) Then
                msg = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Design_Pipe_Limit_Reached, p.Name)
                messages.AddMessage("Sizer", msg)
            End If

        End Sub
#End Region
#Region "IsConnected"

        ''' <summary>
        ''' True when the two pipes share a connection object at any pair of ends. When that shared
        ''' object has three connections, the pipes count as connected only if some source's flow
        ''' path holds both. Example: two inlet branches from different sources joining at a
        ''' three-way junction are not connected to each other, while each is connected to the
        ''' outlet pipe on both paths.
        ''' </summary>
        Private Function IsConnected(Obj1 As Pipe, Obj2 As Pipe) As Boolean
            Dim L As UnitOperationBase = Nothing

            IsConnected = False


            If Obj1.GetConnectionObjectByPosition(ConnectionPosition.AtEndPoint) Is Obj2.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint) Then
                IsConnected = True
                L = Obj1.GetConnectionObjectByPosition(ConnectionPosition.AtEndPoint)
            ElseIf Obj1.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint) Is Obj2.GetConnectionObjectByPosition(ConnectionPosition.AtEndPoint) Then
                IsConnected = True
                L = Obj1.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint)
            ElseIf Obj1.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint) Is Obj2.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint) Then
                IsConnected = True
                L = Obj1.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint)
            ElseIf Obj1.GetConnectionObjectByPosition(ConnectionPosition.AtEndPoint) Is Obj2.GetConnectionObjectByPosition(ConnectionPosition.AtEndPoint) Then
                IsConnected = True
                L = Obj1.GetConnectionObjectByPosition(ConnectionPosition.AtEndPoint)
            End If

            If IsConnected AndAlso L IsNot Nothing Then
                If L.ConnectedCount = 3 Then 'This is a split lets work out if the from pipe is >=  or > than teep
                    IsConnected = False
                    For Each ss As SourceBase In allunitops.OfType(Of SourceBase)
                        If ss.SrcData.FlowPath.Values.ToList.Exists(Function(obj) obj.UID = Obj1.UID) AndAlso
                            ss.SrcData.FlowPath.Values.ToList.Exists(Function(obj) obj.UID = Obj2.UID) Then
                            IsConnected = True
                            Exit For
                        End If
                    Next
                End If
            End If

            Return IsConnected
        End Function
#End Region

        ''' <summary>
        ''' Loads what the sizer works on: unit operations, scenarios, solver, message managers and
        ''' pipe size tables. It then runs the topology analysis for all scenarios and finally
        ''' pushes the full data set to the engine.
        ''' </summary>
        Public Sub New(ByVal debottleneck As Boolean)
            allunitops = FlarenetApplication.Instance.GetUnitOps()
            allscenarios = FlarenetApplication.Instance.GetScenarios().ToList()
            currentsolver = FlarenetApplication.Instance.GetSolver()
            errormanager = FlarenetApplication.Instance.CurrentCase.ErrorMessageManager
            messages = FlarenetApplication.Instance.CurrentCase.Messages
            bAbort = False
            m_Debottleneck = debottleneck
            GetAvialablePipeSizes()

            analyzer = New TopologyAnalysis()
            analyzer.AnalyzeNetworkForAllScenarios()

            currentsolver.Engine.PushFullData()
        End Sub

        ''' <summary>
        ''' The size library and class list are read from the case's pipe size tables at
        ''' construction only.
        ''' </summary>
        Private Sub GetAvialablePipeSizes()
            AllPipeSizes = FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes
            PipeClassList = FlarenetApplication.Instance.CurrentCase.PipeSizes.PipeClassList
        End Sub

        ''' <summary>
        ''' Reading gives the case's current scenario. Setting makes the value current and posts the
        ''' case's change submission to the UI context without waiting. Unless setenginedata is
        ''' False, it also reloads the balance and pressure sequences and pushes that scenario's
        ''' data and topology to the engine, which each SolveDesign relies on.
        ''' </summary>
        Private Property CurrScenario(Optional ByVal setenginedata As Boolean = True) As Scenario
            Get
                Return FlarenetApplication.Instance.CurrentCase.CurrentScenario
            End Get
            Set(value As Scenario)
                FlarenetApplication.Instance.CurrentCase.CurrentScenario = value
                currentsolver.uiContext.Post(AddressOf FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges, Me)
                If setenginedata Then
                    balanceseq = analyzer.BalanceSequence(value)
                    presseq = analyzer.PressureSequence(value)
                    currentsolver.Engine.PushScenarioSpecificData()
                    currentsolver.Engine.RefreshScenarioTopology()
                End If
            End Set
        End Property

    End Class

End Namespace
