' Sizes the sizeable inlet pipe of each relief valve upward until its inlet pressure drop problem
' clears or no larger size is left. The constructor takes the solver and reads the current case's
' pipe size lists. InletLineSizer switches the case to metric units and resets every limit flag.
' It then starts each sizeable pipe at the smallest size above 25, rates all valves once, and then
' steps each valve's pipe to the next larger size and rerates it. Candidate sizes are matched by
' material when the pipe uses a pipe class, otherwise by schedule. Outcomes are posted to the
' case's error message manager.
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports Flarenet
Imports Flarenet.Common
Imports System.Collections.Generic
Imports System.Math
Imports FnetUtilities
Imports FlarenetFramework.Utilities


Namespace NetworkSolver
Public Class InletPipeDesign
    Private AllPipeSizes As List(Of PipeSizeInfo)
    ''' <summary>
    ''' Only the Values are searched, filtered by material, so the key is not used for lookup here.
    ''' </summary>
    Private PipeClassList As Dictionary(Of KeyValuePair(Of String, Common.en_Material), PipeSizeInfo)
    ''' <summary>
    ''' Set once in the constructor; supplies the engine, the rating run, the gauge setting and
    ''' atmospheric pressure used by InletLineSizer.
    ''' </summary>
    Private currentsolver As Solver

    Private Sub GetAvialablePipeSizes()
        AllPipeSizes = FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes
        PipeClassList = FlarenetApplication.Instance.CurrentCase.PipeSizes.PipeClassList

    End Sub

    ''' <summary>
    ''' The -32767 default means "use the pipe's current internal diameter", so a plain call finds
    ''' the next size strictly larger than the current one.
    ''' </summary>
    Private Sub SetNextSize(ByRef p As InletPipe, Optional ByVal minDia As Double = -32767, Optional ByVal setmode As Boolean = False, Optional ByVal quiet As Boolean = False)
        If minDia = -32767 Then
            minDia = p.InternalDiameter.Value
        End If

        ' Find New Size
        If p.UsePipeClass = en_YesNo.Yes Then
            NearestLargerToClass(p, minDia, setmode, quiet)
        Else
            NearestLargerToSchedule(p, minDia, setmode, quiet)
        End If


    End Sub

    Private Sub NearestLargerToSchedule(ByVal p As InletPipe, ByVal MinIntDiam As Double, ByVal SetMode As Boolean, Optional ByVal Quiet As Boolean = False)
        Dim L As List(Of PipeSizeInfo)
        '~ Get next larger
        If SetMode Then MinIntDiam -= 0.000001
        Dim sched As String = p.Schedule.Trim()
        ' The schedule must match exactly after trimming, and the diameter must be strictly
        ' greater than the bound.
        L = AllPipeSizes.FindAll(Function(s) s IsNot Nothing AndAlso (s.Schedule.Trim.Equals(sched) And s.InternalDiameter.Value > MinIntDiam))
        ' With no larger size the pipe is left unchanged, and LimitReached is what ends the sizing
        ' loop in InletLineSizer.
        If L.Count = 0 Then
            p.LimitReached = True
            Return
        End If

        ' Candidates 52.5 and 62.7 give 52.5; the first entry with that diameter becomes the new
        ' size.
        Dim slctDia As Double = (From s As PipeSizeInfo In L
                                  Select s.InternalDiameter.Value).Min()
        Dim NewSize As PipeSizeInfo = L.Find(Function(s) s.InternalDiameter.Value = slctDia)

        p.UpdateDataFromPipeSizeInfo(NewSize)

    End Sub

    Private Sub NearestLargerToClass(ByVal p As InletPipe, ByVal MinIntDiam As Double, ByVal SetMode As Boolean, Optional ByVal Quiet As Boolean = False)
        Dim L As List(Of PipeSizeInfo)
        '~ Get next larger
        If SetMode Then MinIntDiam -= 0.000001
        Dim matId As Integer = CType(p.Material, Integer)
        ' Materials are compared as integers and the schedule is ignored, so any class size of the
        ' same material can be chosen.
        L = PipeClassList.Values.ToList().FindAll(Function(s) s IsNot Nothing AndAlso (CType(s.Material, Integer) = matId And s.InternalDiameter.Value > MinIntDiam))
        If L.Count = 0 Then
            p.LimitReached = True
            Return
        End If

        Dim slctDia As Double = (From s As PipeSizeInfo In L
                                  Select s.InternalDiameter.Value).Min()
        Dim NewSize As PipeSizeInfo = L.Find(Function(s) s.InternalDiameter.Value = slctDia)

        p.UpdateDataFromPipeSizeInfo(NewSize)

    End Sub

    Private Sub NearestLargerToACommonSchedule(ByVal p As InletPipe, ByVal MinIntDiam As Double, ByVal SetMode As Boolean, ByVal Sched As String, Optional ByVal Quiet As Boolean = False)
        Dim L As List(Of PipeSizeInfo)
        '~ Get next larger
        If SetMode Then MinIntDiam -= 0.000001
        L = AllPipeSizes.FindAll(Function(s) s.Schedule.Trim.Equals(Sched) And s.InternalDiameter.Value > MinIntDiam)
        If L.Count = 0 Then
            p.LimitReached = True
            Return
        End If
        Dim slctDia As Double = (From s As PipeSizeInfo In L
                                  Select s.InternalDiameter.Value).Min()
        Dim NewSize As PipeSizeInfo = L.Find(Function(s) s.InternalDiameter.Value = slctDia)

        p.UpdateDataFromPipeSizeInfo(NewSize)

    End Sub
    Public Sub InletLineSizer(ByVal psvs As List(Of ReliefValve))
        Dim current = FlarenetApplication.Instance.CurrentCase
        Dim previousUnits As Common.en_Units = current.GetCurrentUnit()
        ' Units stay metric for the whole run and are restored in Finally even if sizing throws.
        current.SetCurrentUnit(en_Units.Metric)

        Try
            Dim s As Scenario = FlarenetApplication.Instance.GetCurrentScenario()
            Dim engine As IInletLineSolverEngine = CType(currentsolver.Engine, IInletLineSolverEngine)

            For Each psv As ReliefValve In psvs

                ' Flags left from an earlier run would otherwise stop the while loop below before
                ' any resizing.
                For I As Integer = 0 To psv.InletPipesCount - 1
                    psv.GetInletPipe(I).LimitReached = False
                Next
            Next

            For Each psv As ReliefValve In psvs
                Dim sizeablesegment As InletPipe = psv.GetSizeableInletPipe()
                ' Sizing restarts from the smallest size above 25 instead of from the pipe's
                ' current size.
                InitSizeablePipeDiameter(sizeablesegment)
            Next

            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.Clear()
            ' One rating for all valves gives ProbInletLinePressureDrop results for the reset
            ' starting sizes.
            currentsolver.RunInletLineRating(psvs.Cast(Of SourceBase).ToList())

            For Each psv As ReliefValve In psvs
                Dim pSolverUO As IInletLineSolverOp = CType(psv.solverUO, IInletLineSolverOp)

                ' Each pass moves to the next larger size and rerates only this valve. When no
                ' size is left, the pipe is still rerated once before the loop ends.
                Dim size As InletPipe = psv.GetSizeableInletPipe()
                'While we have a pressure drop problem but we have not exhausted the sizes
                While psv.ProbInletLinePressureDrop() = True And size.LimitReached = False

                    'Increase the size of the inlet pipe
                    SetNextSize(size)



                    'Setup the data

                    pSolverUO.SetInletLineData()

                    'Iterate
                    pSolverUO.RateInletLine()
                End While

                If psv.ProbInletLinePressureDrop() = False Then
                    Dim msg As String = String.Format(Globalization.CultureInfo.InvariantCulture, FnetResources.Resources.Success_Design_Inletline, psv.Name, s.Name)
                    FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New Utilities.ErrorMessage(en_ErrorType.Message, msg, Nothing, ""))
                ElseIf size.LimitReached = True And psv.ProbInletLinePressureDrop() = True Then
                    Dim BP As Double

                    ' Subtracting atmospheric pressure puts MAWP on a gauge basis. For example,
                    ' MAWP 1000, BP 101.325 and drop 40 give 100*40/898.675, about 4.451%.
                    If currentsolver.GaugeInletCheck = True Then
                        BP = currentsolver.AtmosphericPressure.Value
                    Else
                        BP = 0
                    End If
                    Dim Drop As Double = psv.SrcData.NonRecoverablePresDrop

                    Dim Percent As Double = 100 * (Drop) / (psv.MAWP.Value - BP)

                    Dim msg As String = String.Format(Globalization.CultureInfo.InvariantCulture, FnetResources.Resources.Failure_Design_Inletline, psv.Name, s.Name, psv.FormatValue("f3", Percent) & "%")
                    FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New Utilities.ErrorMessage(en_ErrorType.Warning, msg, Nothing, ""))

                End If
            Next

            ' Runs once, after every valve has been sized.
            engine.ClearInletLineSetup()
        Finally
            current.SetCurrentUnit(previousUnits)
        End Try
    End Sub
    ''' <summary>
    ''' Uses 25 as the bound without SetMode, so it picks the smallest size strictly above 25 in the
    ''' pipe's schedule or material, or sets LimitReached if there is none.
    ''' </summary>
    Public Sub InitSizeablePipeDiameter(ByRef sizeableSeg As InletPipe)


        Dim minDiameter As Double = 25

        '~ --------------------------------------------------------------------------
        '~ TO INITIALIZE segment's diameter  
        SetNextSize(sizeableSeg, minDiameter)


    End Sub
    Sub New()


        ' The solver is fetched before the size lists are read from the current case.
        currentsolver = FlarenetApplication.Instance.GetSolver()


        '~ GET LIST OF ALL AVAILABLE PIPE CLASSES AND PIPE SIZES

        GetAvialablePipeSizes()
    End Sub

End Class
End Namespace
