' Stand-in for FnetEngine (the Flarenet steady-state flare-header solver): the network topology
' analysis, the rating solve (flows from the sources to the tip, pressures marched upstream from
' the tip outlet) and the stand-alone inlet-line rating. Tree networks only (a loop is reported
' as an error). A pipe whose fluid is part liquid at either end is taken as homogeneous
' two-phase flow, every other pressure drop as single-phase gas flow; heat transfer is not
' modelled. The flow calculation itself is in FlowCalculation.vb.
' A source's outlet temperature comes from an isenthalpic expansion of its relieving state to
' its back pressure (the march is repeated until these settle), and with AIV on each source
' sends its sound power level (API 521) down the pipes.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic

Namespace FnetEngine

#Region "Units"

    ''' <summary>
    ''' The Metric unit set values cross the boundary in, and their SI equivalents: pressure bar
    ''' (absolute), temperature C (critical temperatures K), mass flow kg/h, molar flow kgmole/h,
    ''' diameters and roughness mm, lengths m, density kg/m3, velocity m/s.
    ''' </summary>
    Friend Module FntUnits
        Friend Const Empty As Double = -32767

        Friend Function PaFrom(ByVal p As Double) As Double
            Return p * 100000.0
        End Function

        Friend Function ToPressure(ByVal pa As Double) As Double
            Return pa / 100000.0
        End Function

        Friend Function KFrom(ByVal t As Double) As Double
            Return t + 273.15
        End Function

        Friend Function ToTemperature(ByVal k As Double) As Double
            Return k - 273.15
        End Function

        Friend Function KgsFrom(ByVal m As Double) As Double
            Return m / 3600.0
        End Function

        Friend Function ToMassFlow(ByVal kgs As Double) As Double
            Return kgs * 3600.0
        End Function

        Friend Function ToMolarFlow(ByVal kmols As Double) As Double
            Return kmols * 3600.0
        End Function

        Friend Function MFromMm(ByVal d As Double) As Double
            Return d / 1000.0
        End Function

        Friend Function IsSet(ByVal v As Double) As Boolean
            Return v <> Empty AndAlso Not Double.IsNaN(v)
        End Function
    End Module

#End Region

#Region "Stream"

    ''' <summary>
    ''' The flow carried by a pipe: component molar flows (kmol/s), a part known only by its mol
    ''' wt, mass and rated mass flow (kg/s) and the heat-capacity sums that give the mixed
    ''' temperature.
    ''' </summary>
    Friend NotInheritable Class FntStream
        Friend Moles As Double()
        Friend PseudoMoles As Double
        Friend PseudoMass As Double
        Friend Mass As Double
        Friend Rated As Double
        Friend MCp As Double
        Friend MCpT As Double
        ''' <summary>Sound power of the sources upstream, 10^(PWL/10) with PWL in dB.</summary>
        Friend Power As Double

        Friend Sub New(ByVal nComp As Integer)
            ReDim Moles(nComp - 1)
        End Sub

        Friend Sub Add(ByVal other As FntStream, ByVal scale As Double)
            For i As Integer = 0 To Moles.Length - 1
                Moles(i) += other.Moles(i) * scale
            Next
            PseudoMoles += other.PseudoMoles * scale
            PseudoMass += other.PseudoMass * scale
            Mass += other.Mass * scale
            Rated += other.Rated * scale
            MCp += other.MCp * scale
            MCpT += other.MCpT * scale
            ' Sound powers add where flows meet; a bleed's offtake takes none of it.
            Power += other.Power
        End Sub

        ''' <summary>Mixed temperature, K.</summary>
        Friend ReadOnly Property Temperature As Double
            Get
                Return MCpT / MCp
            End Get
        End Property

        Friend ReadOnly Property MolarFlow As Double
            Get
                Dim n As Double = PseudoMoles
                For Each x As Double In Moles
                    n += x
                Next
                Return n
            End Get
        End Property
    End Class

#End Region

#Region "Topology"

    ''' <summary>
    ''' The network as seen from the flare tip(s): every reachable pipe, oriented towards its tip,
    ''' in order from the tip upstream.
    ''' </summary>
    Friend NotInheritable Class FntTopology
        ''' <summary>Pipes in breadth-first order from the tip(s): downstream pipes first.</summary>
        Friend ReadOnly Pipes As New List(Of FntPipe)
        ''' <summary>The end of each pipe that points towards its tip (0 or 1).</summary>
        Friend ReadOnly DownEnd As New Dictionary(Of FntPipe, Integer)
        ''' <summary>The port of each reached node that leads towards its tip.</summary>
        Friend ReadOnly OutPort As New Dictionary(Of FntNode, Integer)
        Friend ReadOnly Tips As New List(Of FntTip)
        ''' <summary>The pipe that closes a loop, or Nothing for a tree.</summary>
        Friend LoopPipe As FntPipe

        Friend Shared Function Analyse(ByVal app As Application) As FntTopology
            Dim topo As New FntTopology
            For Each op As FntUnitOp In app.Tips.Items
                Dim tip As FntTip = DirectCast(op, FntTip)
                If tip.InputData.Ignored <> 0 OrElse Not tip.Ports.ContainsKey(0) Then Continue For
                topo.Tips.Add(tip)
                topo.OutPort(tip) = -1
                Dim queue As New Queue(Of FntNode)
                queue.Enqueue(tip)
                Do While queue.Count > 0
                    Dim node As FntNode = queue.Dequeue()
                    For Each kv As KeyValuePair(Of Integer, FntLink) In node.Ports
                        If kv.Key = topo.OutPort(node) Then Continue For
                        Dim pipe As FntPipe = kv.Value.Pipe
                        If topo.DownEnd.ContainsKey(pipe) OrElse pipe.InputData.Ignored <> 0 Then Continue For
                        topo.DownEnd(pipe) = kv.Value.PipeEnd
                        topo.Pipes.Add(pipe)
                        Dim upLink As FntLink = pipe.Ends(1 - kv.Value.PipeEnd)
                        If upLink Is Nothing OrElse IsIgnored(upLink.Node) Then Continue For
                        If topo.OutPort.ContainsKey(upLink.Node) Then
                            If topo.LoopPipe Is Nothing Then topo.LoopPipe = pipe
                            Continue For
                        End If
                        topo.OutPort(upLink.Node) = upLink.Port
                        queue.Enqueue(upLink.Node)
                    Next
                Loop
            Next
            Return topo
        End Function

        ''' <summary>
        ''' The node at the upstream end of a reached pipe, or Nothing.
        ''' </summary>
        Friend Function UpNode(ByVal pipe As FntPipe) As FntNode
            Dim link As FntLink = pipe.Ends(1 - DownEnd(pipe))
            If link Is Nothing OrElse Not OutPort.ContainsKey(link.Node) Then Return Nothing
            If OutPort(link.Node) <> link.Port Then Return Nothing
            Return link.Node
        End Function

        ''' <summary>
        ''' The pipes that flow into a node (every reached pipe on a port other than its outlet).
        ''' </summary>
        Friend Function InletPipes(ByVal node As FntNode) As List(Of FntLink)
            Dim list As New List(Of FntLink)
            For Each kv As KeyValuePair(Of Integer, FntLink) In node.Ports
                If kv.Key = OutPort(node) Then Continue For
                If DownEnd.ContainsKey(kv.Value.Pipe) AndAlso DownEnd(kv.Value.Pipe) = kv.Value.PipeEnd Then list.Add(kv.Value)
            Next
            Return list
        End Function

        Private Shared Function IsIgnored(ByVal node As FntNode) As Boolean
            If TypeOf node Is FntTee Then Return DirectCast(node, FntTee).InputData.Ignored <> 0
            If TypeOf node Is FntConnector Then Return DirectCast(node, FntConnector).InputData.Ignored <> 0
            If TypeOf node Is FntOrificePlate Then Return DirectCast(node, FntOrificePlate).InputData.Ignored <> 0
            If TypeOf node Is FntBleed Then Return DirectCast(node, FntBleed).InputData.Ignored <> 0
            If TypeOf node Is FntHorizontalSeparator Then Return DirectCast(node, FntHorizontalSeparator).InputData.Ignored <> 0
            If TypeOf node Is FntVerticalSeparator Then Return DirectCast(node, FntVerticalSeparator).InputData.Ignored <> 0
            Return False
        End Function
    End Class

#End Region

#Region "Solver: topology, solve and inlet lines"

    Partial Public Class FntSolver
        Private m_Topology As FntTopology

        ''' <summary>
        ''' Analyses the network built from the Connect calls: orientation towards the tip, the
        ''' order of the pressure march and any loop.
        ''' </summary>
        Public Sub RefreshTopologyAnalysis()
            m_Topology = FntTopology.Analyse(m_App)
            Trace(String.Format("Topology: {0} tip(s), {1} pipe(s) reached{2}", m_Topology.Tips.Count, m_Topology.Pipes.Count,
                                If(m_Topology.LoopPipe Is Nothing, "", ", loop closed by " & m_Topology.LoopPipe.Name)))
        End Sub

        ''' <summary>
        ''' Computes flows, pressures and states of every element from the pushed input records
        ''' and fills their results.
        ''' </summary>
        Private Sub Solve()
            If m_Topology Is Nothing Then RefreshTopologyAnalysis()
            Status(0, "Fnet: rating")
            If m_App.Callback IsNot Nothing Then Status(2, m_App.Callback.GetFrameworkCurrentScenarioName())
            If m_Topology.Tips.Count = 0 Then
                Fail("No connected flare tip: nothing to solve.")
                Exit Sub
            End If
            If m_Topology.LoopPipe IsNot Nothing Then
                Fail("The network is looped (pipe " & m_Topology.LoopPipe.Name & " closes a loop); this engine solves tree networks only.")
                Exit Sub
            End If
            Dim net As New FntNetworkSolve(m_App, Me, m_Topology)
            net.Run()
            Status(0, "Fnet: solved")
        End Sub

        ''' <summary>
        ''' Rates the inlet line of one source on its own, from its pushed data, and fills its
        ''' InletLine result.
        ''' </summary>
        Friend Sub RateInletLine(ByVal source As FntSource)
            Dim net As New FntNetworkSolve(m_App, Me, Nothing)
            net.RateInletLine(source)
        End Sub

        ''' <summary>
        ''' Throws when Halt has been asked for; the framework then treats the failure as an abort.
        ''' </summary>
        Friend Sub CheckHalt()
            If HaltRequested Then Throw New OperationCanceledException("The calculation was halted.")
        End Sub

        Friend Sub Message(ByVal msgType As Short, ByVal category As String, ByVal text As String)
            If m_App.Callback IsNot Nothing Then m_App.Callback.MessageUpdate(msgType, category, text)
        End Sub

        Friend Sub Trace(ByVal text As String)
            If m_App.Callback IsNot Nothing Then m_App.Callback.TraceUpdate(text)
        End Sub

        ''' <summary>
        ''' Status text on a panel 0 to 3; panel 1 carries the per-item progress the framework passes on.
        ''' </summary>
        Friend Sub Status(ByVal panel As Short, ByVal text As String)
            If m_App.Callback IsNot Nothing Then m_App.Callback.StatusUpdate(panel, text)
        End Sub

        Private Sub Fail(ByVal text As String)
            m_EngineStatus = 1
            Message(0, "Solver", text)
        End Sub
    End Class

#End Region

#Region "Network solve"

    ''' <summary>
    ''' One rating solve of a tree network.
    ''' </summary>
    Friend NotInheritable Class FntNetworkSolve
        Private ReadOnly m_App As Application
        Private ReadOnly m_Solver As FntSolver
        Private ReadOnly m_Topo As FntTopology
        Private ReadOnly m_Data As FNetActXSolverInputData
        Private ReadOnly m_MolWt As Double()
        Private ReadOnly m_Tc As Double()
        Private ReadOnly m_Pc As Double()
        Private ReadOnly m_Omega As Double()
        Private ReadOnly m_H As Double(,)
        Private ReadOnly m_StdDensity As Double()
        Private ReadOnly m_ViscA As Double()
        Private ReadOnly m_ViscB As Double()
        Private ReadOnly m_Streams As New Dictionary(Of FntPipe, FntStream)
        ''' <summary>Static pressure (Pa) at the downstream end of each pipe.</summary>
        Private ReadOnly m_PDown As New Dictionary(Of FntPipe, Double)
        ''' <summary>Static pressure (Pa) at the upstream end of each pipe.</summary>
        Private ReadOnly m_PUp As New Dictionary(Of FntPipe, Double)
        ''' <summary>Outlet temperature (K) and sound power (as FntStream.Power) of each source from the latest march.</summary>
        Private ReadOnly m_SourceT As New Dictionary(Of FntSource, Double)
        Private ReadOnly m_SourcePower As New Dictionary(Of FntSource, Double)
        ''' <summary>True while a march only settles the source outlet states: no messages, chokes or source results.</summary>
        Private m_Quiet As Boolean

        Friend Sub New(ByVal app As Application, ByVal solver As FntSolver, ByVal topo As FntTopology)
            m_App = app
            m_Solver = solver
            m_Topo = topo
            m_Data = solver.InputData
            Dim comps As List(Of FntComponent) = app.Components.Items
            Dim n As Integer = comps.Count
            ReDim m_MolWt(n - 1), m_Tc(n - 1), m_Pc(n - 1), m_Omega(n - 1), m_H(n - 1, 5), m_StdDensity(n - 1), m_ViscA(n - 1), m_ViscB(n - 1)
            For i As Integer = 0 To n - 1
                Dim d As FNetActXComponentInputData = comps(i).InputData
                m_MolWt(i) = d.MolWt
                m_Tc(i) = If(IsSet(d.Tcrit), d.Tcrit, Empty)
                m_Pc(i) = If(IsSet(d.pcrit), PaFrom(d.pcrit), Empty)
                m_Omega(i) = d.Omega
                m_StdDensity(i) = d.StdDensity
                m_ViscA(i) = d.ViscA
                m_ViscB(i) = d.ViscB
                Dim h As Double() = {d.Ha, d.Hb, d.Hc, d.Hd, d.He, d.Hf}
                For k As Integer = 0 To 5
                    m_H(i, k) = h(k)
                Next
            Next
        End Sub

#Region "Fluids"
        Private Function Fluid(ByVal s As FntStream) As FntFluid
            Dim pseudoMw As Double = If(s.PseudoMoles > 0, s.PseudoMass / s.PseudoMoles, 0)
            Return New FntFluid(m_MolWt, m_Tc, m_Pc, m_Omega, m_H, s.Moles, s.PseudoMoles, pseudoMw)
        End Function

        Private Function TwoPhase(ByVal s As FntStream) As FntTwoPhaseFluid
            Dim pseudoMw As Double = If(s.PseudoMoles > 0, s.PseudoMass / s.PseudoMoles, 0)
            Return New FntTwoPhaseFluid(m_MolWt, m_Tc, m_Pc, m_Omega, m_H, m_StdDensity, m_ViscA, m_ViscB, s.Moles, s.PseudoMoles, pseudoMw)
        End Function

        ''' <summary>
        ''' The stream a source sends for mass flow massFlow and rated flow rated (kg/s) at t (K):
        ''' its composition from CompBasis/CompValues (0 mol wt and 1 mole fractions both hold mole
        ''' fractions; 2 mass fractions or mass flows), else its mol wt only.
        ''' </summary>
        Private Function SourceStream(ByVal src As FNetActXSourceInputData, ByVal massFlow As Double, ByVal rated As Double, ByVal t As Double) As FntStream
            Dim n As Integer = m_MolWt.Length
            Dim s As New FntStream(n)
            Dim y(n - 1) As Double
            Dim total As Double = 0
            If src.CompValues IsNot Nothing AndAlso src.CompValues.Length = n Then
                For i As Integer = 0 To n - 1
                    Dim v As Double = If(IsSet(src.CompValues(i)), Math.Max(src.CompValues(i), 0), 0)
                    y(i) = If(src.CompBasis = 0 OrElse src.CompBasis = 1, v, v / m_MolWt(i))
                    total += y(i)
                Next
            End If
            If total > 0 Then
                Dim mw As Double = 0
                For i As Integer = 0 To n - 1
                    y(i) /= total
                    mw += y(i) * m_MolWt(i)
                Next
                For i As Integer = 0 To n - 1
                    s.Moles(i) = y(i) * massFlow / mw
                Next
            ElseIf IsSet(src.HdrVapMolWt) AndAlso src.HdrVapMolWt > 0 Then
                s.PseudoMoles = massFlow / src.HdrVapMolWt
                s.PseudoMass = massFlow
            Else
                Throw New InvalidOperationException("A source has neither a composition nor a mol wt.")
            End If
            s.Mass = massFlow
            s.Rated = rated
            Dim cp As Double = Fluid(s).CpMolar(t) / Fluid(s).MolWt
            s.MCp = massFlow * cp
            s.MCpT = s.MCp * t
            Return s
        End Function

        ''' <summary>
        ''' The first estimate (K) of a source's outlet temperature: the one sent, else its inlet
        ''' temperature. UpdateSources then works it out.
        ''' </summary>
        Private Shared Function SourceOutletTemperature(ByVal src As FNetActXSourceInputData) As Double
            If IsSet(src.OutTemperatureSpec) Then Return KFrom(src.OutTemperatureSpec)
            If IsSet(src.TemperatureSpec) Then Return KFrom(src.TemperatureSpec)
            Throw New InvalidOperationException("A source has no temperature.")
        End Function

        Private Function IsActive(ByVal src As FntSource) As Boolean
            Dim d As FNetActXSourceInputData = src.SourceData
            Return (d.Ignored = 0 OrElse m_Data.CalcIgnoredSources <> 0) AndAlso IsSet(d.MassFlow) AndAlso d.MassFlow > 0
        End Function
#End Region

#Region "Run"
        ''' <summary>
        ''' Solves the network. A source's outlet temperature depends on the back pressure it
        ''' discharges against: the march is repeated quietly until the source outlet states
        ''' settle, then made once more in full.
        ''' </summary>
        Friend Sub Run()
            m_Quiet = True
            For pass As Integer = 1 To 10
                March()
                If Not UpdateSources() Then Exit For
            Next
            m_Quiet = False
            March()
        End Sub

        ''' <summary>
        ''' One march: flows from the sources, pressures from the tips upstream, then (unless
        ''' quiet) the source results.
        ''' </summary>
        Private Sub March()
            ' Flows: upstream pipes first.
            For i As Integer = m_Topo.Pipes.Count - 1 To 0 Step -1
                m_Solver.CheckHalt()
                Dim pipe As FntPipe = m_Topo.Pipes(i)
                Dim up As FntNode = m_Topo.UpNode(pipe)
                If up IsNot Nothing Then m_Streams(pipe) = NodeOutflow(up)
            Next
            ' Pressures: from each tip upstream.
            Dim pOut As Double = PaFrom(If(IsSet(m_Solver.ScenarioBackPres), m_Solver.ScenarioBackPres, m_Data.AtmosphericPressure))
            For Each tip As FntTip In m_Topo.Tips
                Dim link As FntLink = tip.Ports(0)
                If Not m_Topo.DownEnd.ContainsKey(link.Pipe) Then Continue For
                m_PDown(link.Pipe) = pOut + TipLoss(tip, link.Pipe, pOut)
                If Not m_Quiet Then m_Solver.Trace(String.Format("Tip {0}: outlet {1:G6} bar, inlet {2:G6} bar", tip.Name, ToPressure(pOut), ToPressure(m_PDown(link.Pipe))))
            Next
            Dim count As Integer = 0
            For Each pipe As FntPipe In m_Topo.Pipes
                m_Solver.CheckHalt()
                count += 1
                m_Solver.Status(1, String.Format("Pipe {0} of {1}", count, m_Topo.Pipes.Count))
                If Not m_PDown.ContainsKey(pipe) Then Continue For
                SolvePipe(pipe)
                Dim up As FntNode = m_Topo.UpNode(pipe)
                If up IsNot Nothing Then SolveNode(up, pipe)
            Next
            If m_Quiet Then Exit Sub
            For Each op As FntUnitOp In m_App.ReliefValves.Items
                SourceResult(DirectCast(op, FntSource))
            Next
            For Each op As FntUnitOp In m_App.ControlValves.Items
                SourceResult(DirectCast(op, FntSource))
            Next
        End Sub

        ''' <summary>
        ''' Each active source's outlet state at the back pressure of the latest march: its outlet
        ''' temperature by an isenthalpic expansion from its inlet temperature (an actual one only)
        ''' and relieving pressure and, with AIV on, its sound power level by the correlation of
        ''' API 521 (Carucci-Mueller) PWL = 10 log10[(dP/P1)^3.6 W^2 (T/MW)^1.2] + 126.1, W the
        ''' rated or the required flow (AIVFlowBasis) in kg/s, T the inlet temperature in K. True
        ''' when an outlet temperature moved by more than 0.01 K.
        ''' </summary>
        Private Function UpdateSources() As Boolean
            Dim moved As Boolean = False
            For Each op As FntUnitOp In m_App.ReliefValves.Items.Concat(m_App.ControlValves.Items)
                Dim src As FntSource = DirectCast(op, FntSource)
                Dim d As FNetActXSourceInputData = src.SourceData
                Dim link As FntLink = Nothing, s As FntStream = Nothing
                If Not IsActive(src) OrElse Not IsSet(d.ReliefPressure) OrElse Not IsSet(d.TemperatureSpec) OrElse d.TemperatureSpecType <> 0 Then Continue For
                If Not src.Ports.TryGetValue(0, link) OrElse Not m_PUp.ContainsKey(link.Pipe) OrElse m_Topo.UpNode(link.Pipe) IsNot src Then Continue For
                If Not m_Streams.TryGetValue(link.Pipe, s) OrElse s Is Nothing Then Continue For
                Dim p1 As Double = PaFrom(d.ReliefPressure), t1 As Double = KFrom(d.TemperatureSpec), p2 As Double = m_PUp(link.Pipe)
                Dim fl As FntFluid = Fluid(s)
                m_SourceT(src) = fl.IsenthalpicTemperature(p1, t1, p2, s.Temperature)
                If Math.Abs(m_SourceT(src) - s.Temperature) > 0.01 Then moved = True
                Dim w As Double = If(m_Data.AIVFlowBasis = 0, s.Rated, s.Mass)
                If m_Data.EnableAIVCalculation AndAlso p1 > p2 AndAlso w > 0 Then
                    m_SourcePower(src) = 10 ^ 12.61 * ((p1 - p2) / p1) ^ 3.6 * w * w * (t1 / fl.MolWt) ^ 1.2
                End If
            Next
            Return moved
        End Function

        ''' <summary>
        ''' What leaves a node through its outlet: an active source's flow, or the sum of the
        ''' inlet pipes less a bleed's offtake. Nothing when no flow arrives.
        ''' </summary>
        Private Function NodeOutflow(ByVal node As FntNode) As FntStream
            If TypeOf node Is FntSource Then
                Dim src As FntSource = DirectCast(node, FntSource)
                If Not IsActive(src) Then Return Nothing
                Dim d As FNetActXSourceInputData = src.SourceData
                Dim rated As Double = If(IsSet(d.RatedMassFlow) AndAlso d.RatedMassFlow > 0, d.RatedMassFlow, d.MassFlow)
                Dim t As Double
                If Not m_SourceT.TryGetValue(src, t) Then t = SourceOutletTemperature(d)
                Dim s As FntStream = SourceStream(d, KgsFrom(d.MassFlow), KgsFrom(rated), t)
                m_SourcePower.TryGetValue(src, s.Power)
                Return s
            End If
            Dim sum As FntStream = Nothing
            For Each link As FntLink In m_Topo.InletPipes(node)
                Dim s As FntStream = Nothing
                If m_Streams.TryGetValue(link.Pipe, s) AndAlso s IsNot Nothing Then
                    If sum Is Nothing Then sum = New FntStream(m_MolWt.Length)
                    sum.Add(s, 1.0)
                End If
            Next
            If sum IsNot Nothing AndAlso TypeOf node Is FntBleed Then
                Dim b As FNetActXBleedInputData = DirectCast(node, FntBleed).InputData
                Dim flow As Double = ToMassFlow(sum.Mass)
                Dim off As Double = If(IsSet(b.OfftakeMultiplier), b.OfftakeMultiplier, 0) * flow + If(IsSet(b.OfftakeOffset), b.OfftakeOffset, 0)
                If IsSet(b.OfftakeMaximum) Then off = Math.Min(off, b.OfftakeMaximum)
                If IsSet(b.OfftakeMinimum) Then off = Math.Max(off, b.OfftakeMinimum)
                off = Math.Min(Math.Max(off, 0), flow)
                Dim left As New FntStream(m_MolWt.Length)
                left.Add(sum, (flow - off) / flow)
                sum = If(left.Mass > 0, left, Nothing)
            End If
            Return sum
        End Function
#End Region

#Region "Pipes"
        Private Function Geometry(ByVal d As FNetActXPipeInputData) As FntPipeGeometry
            Dim geo As FntPipeGeometry
            geo.Diameter = MFromMm(d.InternalDiameter)
            If geo.Diameter <= 0 Then Throw New InvalidOperationException("Pipe " & d.Name & " has no internal diameter.")
            Dim mult As Double = If(IsSet(d.LengthMultiplier) AndAlso d.LengthMultiplier > 0, d.LengthMultiplier,
                                    If(IsSet(m_Data.LengthMultiplier) AndAlso m_Data.LengthMultiplier > 0, m_Data.LengthMultiplier, 1.0))
            geo.Length = Math.Max(0, If(IsSet(d.Length), d.Length, 0)) * mult
            geo.Roughness = If(IsSet(d.Roughness), MFromMm(d.Roughness), 0.0000457)
            geo.Elevation = If(IsSet(d.Elevation), d.Elevation, 0)
            geo.FittingOffset = If(IsSet(d.FittingLossConstant), d.FittingLossConstant, 0)
            geo.FittingMultiplier = If(IsSet(d.FittingLossMultiply), d.FittingLossMultiply, 0)
            geo.FrictionMethod = If(d.FrictionFactor = 0 OrElse d.FrictionFactor = 1, d.FrictionFactor, m_Data.FrictionFactorMethod)
            geo.Segments = If(d.Elements > 0, d.Elements, If(m_Data.Elements > 0, m_Data.Elements, 1))
            Return geo
        End Function

        ''' <summary>
        ''' Uses rated flow for the pressure drop of a tail pipe when the option is on.
        ''' </summary>
        Private Function UsesRated(ByVal pipe As FntPipe) As Boolean
            Return m_Data.UseRatedFlow <> 0 AndAlso pipe.InputData.IsTailpipe = 1
        End Function

        Private Sub SolvePipe(ByVal pipe As FntPipe)
            Dim pDown As Double = m_PDown(pipe)
            Dim s As FntStream = Nothing
            m_Streams.TryGetValue(pipe, s)
            If s Is Nothing Then
                ' No flow: equal pressure, no result.
                m_PUp(pipe) = pDown
                Exit Sub
            End If
            Dim d As FNetActXPipeInputData = pipe.InputData
            Dim geo As FntPipeGeometry = Geometry(d)
            Dim fl As FntFluid = Fluid(s)
            Dim tIn As Double = s.Temperature
            Dim tOut As Double = If(IsSet(d.OutletTemperature), KFrom(d.OutletTemperature), tIn)
            Dim flow As Double = If(UsesRated(pipe), s.Rated, s.Mass)
            Dim r As FntPipeFlowResult = FntFlowCalculation.InletPressure(fl, flow, (tIn + tOut) / 2, geo, pDown)
            ' Liquid at either end: the homogeneous two-phase calculation instead.
            Dim tp As FntTwoPhaseFluid = TwoPhase(s)
            If tp.Split(r.InletPressure, tIn).VapourFraction < 1 OrElse tp.Split(r.OutletPressure, tOut).VapourFraction < 1 Then
                r = FntFlowCalculation.InletPressure(tp, flow, (tIn + tOut) / 2, geo, pDown)
            Else
                tp = Nothing
            End If
            m_PDown(pipe) = r.OutletPressure
            m_PUp(pipe) = r.InletPressure
            If r.Choked AndAlso Not m_Quiet Then
                Dim downLink As FntLink = pipe.Ends(m_Topo.DownEnd(pipe))
                Dim st As FntGasState = fl.State(r.OutletPressure, tOut)
                Dim ch As ChokeResult
                ch.ChokeUnitOp = pipe.Name
                ch.Inlet = pipe.Name
                ch.Outlet = downLink.Node.Name
                ch.ChokeDia = d.InternalDiameter
                ch.ChokePressure = ToPressure(r.OutletPressure)
                ch.ChokeTemp = ToTemperature(tOut)
                ch.ChokeDensity = If(tp Is Nothing, st.Density, tp.Split(r.OutletPressure, tOut).Density)
                ch.ChokeVelocity = flow / ch.ChokeDensity / (Math.PI * geo.Diameter ^ 2 / 4)
                m_Solver.AddChoke(ch)
                If m_Data.CheckChokedFlow <> 0 Then m_Solver.Message(1, "Choke", "Flow is choked at the outlet of pipe " & pipe.Name & ".")
            End If
            FillPipeResult(pipe, s, fl, geo, r, tIn, tOut, tp)
            If Not m_Quiet Then m_Solver.Trace(String.Format("Pipe {0}: {1:G6} kg/h, inlet {2:G6} bar, outlet {3:G6} bar", pipe.Name, ToMassFlow(s.Mass),
                                         ToPressure(r.InletPressure), ToPressure(r.OutletPressure)))
        End Sub

        Private Sub FillPipeResult(ByVal pipe As FntPipe, ByVal s As FntStream, ByVal fl As FntFluid, ByVal geo As FntPipeGeometry,
                                   ByVal r As FntPipeFlowResult, ByVal tIn As Double, ByVal tOut As Double, ByVal tp As FntTwoPhaseFluid)
            Dim downEnd As Integer = m_Topo.DownEnd(pipe)
            Dim sign As Double = If(downEnd = 1, 1.0, -1.0)
            Dim area As Double = Math.PI * geo.Diameter ^ 2 / 4
            Dim usedFlow As Double = If(UsesRated(pipe), s.Rated, s.Mass)
            Dim res As tPipeResult = tPipeResult.CreateEmpty()
            Dim des As tPipeResultForDesign = tPipeResultForDesign.CreateEmpty()
            res.MolWtOverAll = fl.MolWt
            res.MolarFlow = sign * ToMolarFlow(s.MolarFlow)
            res.MassFlow = sign * ToMassFlow(s.Mass)
            res.RatedFlow = sign * ToMassFlow(s.Rated)
            res.dpF = ToPressure(r.Friction)
            res.dpE = ToPressure(r.Elevation)
            res.dpA = ToPressure(r.Acceleration)
            res.PresFittings = ToPressure(r.Fittings)
            res.FrictionFactor = r.FrictionFactor
            res.Reynolds = r.Reynolds * s.Mass / Math.Max(usedFlow, 1.0E-30)
            res.ReynoldsUsed = r.Reynolds
            res.EquivLength = r.EquivalentLength
            res.Duty = 0
            Dim phases As New List(Of tPhaseResult)
            For e As Integer = 0 To 1
                Dim isDown As Boolean = (e = downEnd)
                Dim p As Double = If(isDown, r.OutletPressure, r.InletPressure)
                Dim t As Double = If(isDown, tOut, tIn)
                Dim st As FntGasState = fl.State(p, t)
                Dim sp As FntPhaseSplit = Nothing
                If tp IsNot Nothing Then sp = tp.Split(p, t)
                Dim twoPh As Boolean = tp IsNot Nothing AndAlso sp.VapourFraction < 1
                Dim rho As Double = If(twoPh, sp.Density, st.Density)
                Dim sonic As Double = If(twoPh, sp.SonicVelocity, st.SonicVelocity)
                Dim v As Double = s.Mass / rho / area
                Dim vUsed As Double = usedFlow / rho / area
                Dim er As tPipeEndResult = tPipeEndResult.CreateEmpty()
                ' The homogeneous model gives no regime: the framework takes it from its flow map.
                er.FlowRegime = If(twoPh, 0, 1)
                er.Temperature = ToTemperature(t)
                er.PresStatic = ToPressure(p)
                er.DensityOverAll = rho
                er.EnthalpyOverAll = If(twoPh, Empty, st.Enthalpy)
                er.Velocity = v
                er.VelocityUsed = vUsed
                er.PresTotal = ToPressure(p + 0.5 * rho * v * v)
                er.PresTotalUsed = ToPressure(p + 0.5 * rho * vUsed * vUsed)
                ' An all-liquid end (no sonic velocity) has Mach 0.
                er.MachNo = If(sonic > 0, v / sonic, 0)
                er.MachNoUsed = If(sonic > 0, vUsed / sonic, 0)
                er.RhoV2 = rho * v * v
                er.RhoV2Used = rho * vUsed * vUsed
                er.VapourFraction = If(twoPh, sp.VapourFraction, 1.0)
                If s.Power > 0 Then er.SPL = 10 * Math.Log10(s.Power)
                res.EndResults(e) = er
                des.EndResults(e) = er
                ' Phase slots: 0 overall, 1 vapour, 2 liquid, 3 aqueous, 4 all liquid.
                Dim frac As Double() = {1.0, 1.0, 0, 0, 0}
                Dim dens As Double() = {rho, st.Density, Empty, Empty, Empty}
                Dim mw As Double() = {fl.MolWt, fl.MolWt, Empty, Empty, Empty}
                Dim comp As Object() = {fl.MoleFractions.Clone(), fl.MoleFractions.Clone(), Empty, Empty, Empty}
                Dim gas As FntGasState() = {st, st}
                If twoPh Then
                    Dim vf As Double = sp.VapourFraction
                    frac(1) = vf : frac(2) = 1 - vf : frac(4) = 1 - vf
                    dens(1) = If(vf > 0, sp.Vapour.Density, Empty)
                    mw(1) = If(vf > 0, sp.VapourFluid.MolWt, Empty)
                    comp(1) = If(vf > 0, CObj(sp.VapourFluid.MoleFractions.Clone()), CObj(Empty))
                    gas(1) = sp.Vapour
                    For Each j As Integer In {2, 4}
                        dens(j) = sp.LiquidDensity : mw(j) = sp.LiquidMolWt : comp(j) = sp.LiquidMoleFractions.Clone()
                    Next
                End If
                For j As Short = 0 To 4
                    pipe.PhaseFraction(e, j) = frac(j)
                    pipe.PhaseDensity(e, j) = dens(j)
                    pipe.PhaseMolWt(e, j) = mw(j)
                    pipe.PhaseComp(e, j) = comp(j)
                    If dens(j) = Empty Then Continue For
                    ' Gas phases carry their gas state; the mixture and liquid only what is known.
                    Dim isGas As Boolean = j = 1 OrElse Not twoPh AndAlso j = 0
                    Dim ph As tPhaseResult
                    ph.i = CShort(e)
                    ph.j = j
                    ph.density = dens(j)
                    ph.Enthalpy = If(isGas, gas(j).Enthalpy, Empty)
                    ph.Entropy = Empty
                    ph.HeatCap = If(isGas, gas(j).HeatCapacity / 1000.0, Empty)
                    ph.SurfTen = Empty
                    ph.ThermCond = Empty
                    ph.Viscosity = 1000.0 * If(isGas, gas(j).Viscosity, If(j = 0, sp.Viscosity, sp.LiquidViscosity))
                    ph.MolWt = mw(j)
                    ph.Fraction = frac(j)
                    ph.Zfactor = If(isGas, gas(j).Z, If(j = 0, Empty, p * mw(j) / (dens(j) * FntFluid.R * t)))
                    phases.Add(ph)
                Next
            Next
            res.PhaseResults = phases.ToArray()
            des.MolWtOverAll = res.MolWtOverAll
            des.MolarFlow = res.MolarFlow
            des.MassFlow = res.MassFlow
            des.RatedFlow = res.RatedFlow
            des.dpF = res.dpF
            des.dpE = res.dpE
            des.dpA = res.dpA
            des.FrictionFactor = res.FrictionFactor
            des.EquivLength = res.EquivLength
            des.PresFittings = res.PresFittings
            pipe.Result = res
            pipe.ResultForDesign = des
            pipe.TipTemp = ToTemperature(tOut)
            pipe.HasResultData = True
        End Sub
#End Region

#Region "Nodes"
        ''' <summary>
        ''' State and velocity at the end of a pipe that touches a node, at pressure p (Pa).
        ''' </summary>
        Private Function EndVelocity(ByVal pipe As FntPipe, ByVal s As FntStream, ByVal rho As Double) As Double
            Dim d As Double = MFromMm(pipe.InputData.InternalDiameter)
            If s Is Nothing OrElse d <= 0 Then Return 0
            Dim flow As Double = If(m_Data.UseRatedFlowForNodes <> 0, s.Rated, s.Mass)
            Return flow / rho / (Math.PI * d * d / 4)
        End Function

        ''' <summary>
        ''' Sets the downstream-end pressure of every pipe that flows into node, from the static
        ''' pressure pOut at the node's outlet pipe and the node's loss (never below pOut).
        ''' </summary>
        Private Sub SolveNode(ByVal node As FntNode, ByVal outPipe As FntPipe)
            Dim pOut As Double = m_PUp(outPipe)
            Dim sOut As FntStream = Nothing
            m_Streams.TryGetValue(outPipe, sOut)
            For Each link As FntLink In m_Topo.InletPipes(node)
                Dim sIn As FntStream = Nothing
                m_Streams.TryGetValue(link.Pipe, sIn)
                Dim dp As Double = 0
                If sIn IsNot Nothing AndAlso sOut IsNot Nothing Then
                    Dim st As FntGasState = Fluid(sOut).State(pOut, sOut.Temperature)
                    Dim vIn As Double = EndVelocity(link.Pipe, sIn, st.Density)
                    Dim vOut As Double = EndVelocity(outPipe, sOut, st.Density)
                    dp = NodeLoss(node, link, st, vIn, vOut, outPipe)
                End If
                If TypeOf node Is FntBleed Then
                    Dim b As FNetActXBleedInputData = DirectCast(node, FntBleed).InputData
                    If IsSet(b.BleedPressureDrop) Then dp += PaFrom(b.BleedPressureDrop)
                End If
                ' A velocity-head recovery is not credited: the inlet is at least at the outlet pressure.
                m_PDown(link.Pipe) = pOut + Math.Max(0, dp)
            Next
            If TypeOf node Is FntHorizontalSeparator OrElse TypeOf node Is FntVerticalSeparator Then SeparatorResult(node, outPipe, pOut, sOut)
        End Sub

        ''' <summary>
        ''' Static pressure drop (Pa) from one inlet of a node to its outlet.
        ''' </summary>
        Private Function NodeLoss(ByVal node As FntNode, ByVal link As FntLink, ByVal st As FntGasState,
                                  ByVal vIn As Double, ByVal vOut As Double, ByVal outPipe As FntPipe) As Double
            Dim rho As Double = st.Density
            Dim dIn As Double = MFromMm(link.Pipe.InputData.InternalDiameter)
            Dim dOut As Double = MFromMm(outPipe.InputData.InternalDiameter)
            If TypeOf node Is FntTee Then
                Dim tee As FntTee = DirectCast(node, FntTee)
                Dim d As FNetActXTeeInputData = tee.InputData
                Select Case d.LossMethod
                    Case 0
                        Return 0
                    Case 4
                        Return FittingStaticDrop(rho, 0, 0, vIn, vOut)
                    Case Else
                        ' Combining tee: the branch loses the velocity head of its momentum
                        ' component across the run, K = 1 - cos(angle) on the combined flow.
                        Dim angles As Double() = {30, 45, 60, 90}
                        Dim k As Double = 0
                        If link.Port = 2 Then k = 1 - Math.Cos(angles(Math.Max(0, Math.Min(3, d.Angle))) * Math.PI / 180)
                        tee.SuspectMillerKValue = k
                        Return FittingStaticDrop(rho, k, vOut, vIn, vOut)
                End Select
            ElseIf TypeOf node Is FntConnector Then
                Dim d As FNetActXConnectorInputData = DirectCast(node, FntConnector).InputData
                If d.LossMethod = 0 OrElse dIn <= 0 OrElse dOut <= 0 Then Return 0
                Return SwageDrop(rho, dIn, dOut, vIn, vOut, If(IsSet(d.Angle), d.Angle, Math.PI))
            ElseIf TypeOf node Is FntOrificePlate Then
                Dim d As FNetActXOrificeInputData = DirectCast(node, FntOrificePlate).InputData
                Dim bore As Double = MFromMm(d.Diameter)
                If d.LossMethod = 0 OrElse bore <= 0 OrElse dIn <= 0 Then Return 0
                Dim vBore As Double = vIn * (dIn / bore) ^ 2
                Dim k As Double
                If d.LossMethod = 1 Then
                    ' Thin sharp-edged orifice, Cd 0.61, K on the bore velocity head.
                    Dim beta As Double = bore / dIn
                    Const cd As Double = 0.61
                    k = (Math.Sqrt(1 - beta ^ 4 * (1 - cd * cd)) / cd - beta * beta) ^ 2
                Else
                    ' Sudden contraction into the bore then sudden expansion out of it.
                    k = 0.5 * (1 - (bore / dIn) ^ 2) + (1 - (bore / Math.Max(dOut, bore)) ^ 2) ^ 2
                End If
                Return FittingStaticDrop(rho, k, vBore, vIn, vOut)
            ElseIf TypeOf node Is FntHorizontalSeparator OrElse TypeOf node Is FntVerticalSeparator Then
                Dim method As Integer, body As Double
                If TypeOf node Is FntHorizontalSeparator Then
                    method = DirectCast(node, FntHorizontalSeparator).InputData.LossMethod
                    body = MFromMm(DirectCast(node, FntHorizontalSeparator).InputData.Diameter)
                Else
                    method = DirectCast(node, FntVerticalSeparator).InputData.LossMethod
                    body = MFromMm(DirectCast(node, FntVerticalSeparator).InputData.Diameter)
                End If
                If method = 0 OrElse body <= 0 Then Return 0
                ' Expansion into the body, then contraction into the outlet pipe.
                Return SwageDrop(rho, dIn, body, vIn, vIn * (dIn / body) ^ 2, Math.PI) +
                       SwageDrop(rho, body, dOut, vOut * (dOut / body) ^ 2, vOut, Math.PI)
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Static drop over a swage from diameter d1 to d2 (m): sudden contraction K = 0.5(1-b2) on
        ''' the small-end velocity head, sudden expansion K = (1-b2)^2 on the small-end velocity
        ''' head, both reduced for a gradual cone (angle in radians, Crane), plus the velocity
        ''' head change.
        ''' </summary>
        Private Shared Function SwageDrop(ByVal rho As Double, ByVal d1 As Double, ByVal d2 As Double, ByVal v1 As Double, ByVal v2 As Double, ByVal angle As Double) As Double
            Dim b2 As Double = (Math.Min(d1, d2) / Math.Max(d1, d2)) ^ 2
            Dim half As Double = Math.Sin(Math.Min(angle, Math.PI) / 2)
            Dim k As Double
            If d2 < d1 Then
                k = 0.5 * (1 - b2) * If(angle < Math.PI / 4, 1.6 * half, Math.Sqrt(half))
                Return FittingStaticDrop(rho, k, v2, v1, v2)
            End If
            k = (1 - b2) ^ 2 * If(angle < Math.PI / 4, 2.6 * half, 1.0)
            Return FittingStaticDrop(rho, k, v1, v1, v2)
        End Function

        ''' <summary>
        ''' Pressure drop (Pa) over the flare tip to its outlet pressure pOut: from the dP curves
        ''' (interpolated in flow and mol wt) when they are used, else K on the tip velocity head.
        ''' </summary>
        Private Function TipLoss(ByVal tip As FntTip, ByVal pipe As FntPipe, ByVal pOut As Double) As Double
            Dim s As FntStream = Nothing
            If Not m_Streams.TryGetValue(pipe, s) OrElse s Is Nothing Then Return 0
            Dim d As FNetActXTipInputData = tip.InputData
            Dim fl As FntFluid = Fluid(s)
            If d.UseCurves <> 0 AndAlso tip.Curves.Count > 0 Then
                Return PaFrom(CurveDrop(tip, ToMassFlow(s.Mass), fl.MolWt))
            End If
            Dim st As FntGasState = fl.State(pOut, s.Temperature)
            Dim dTip As Double = MFromMm(If(IsSet(d.Diameter) AndAlso d.Diameter > 0, d.Diameter, pipe.InputData.InternalDiameter))
            Dim vTip As Double = s.Mass / st.Density / (Math.PI * dTip * dTip / 4)
            Dim k As Double = If(IsSet(d.LossCoefficient), d.LossCoefficient, 0)
            Dim dp As Double = k * 0.5 * st.Density * vTip * vTip
            If d.CoefficientBasis = 0 Then
                ' Total pressure basis: the inlet pipe's velocity head counts towards the loss.
                Dim vIn As Double = EndVelocity(pipe, s, st.Density)
                dp = Math.Max(0, dp - 0.5 * st.Density * vIn * vIn)
            End If
            Return dp
        End Function

        Private Shared Function CurveDrop(ByVal tip As FntTip, ByVal flow As Double, ByVal mw As Double) As Double
            Dim curves As List(Of FntTipCurve) = tip.Curves
            Dim lo As Integer = 0
            Do While lo < curves.Count - 2 AndAlso curves(lo + 1).MolWt <= mw
                lo += 1
            Loop
            Dim a As Double = PointDrop(curves(lo), flow)
            If curves.Count = 1 Then Return a
            Dim c2 As FntTipCurve = curves(lo + 1)
            Dim b As Double = PointDrop(c2, flow)
            If c2.MolWt = curves(lo).MolWt Then Return a
            Dim w As Double = (mw - curves(lo).MolWt) / (c2.MolWt - curves(lo).MolWt)
            Return a + (b - a) * Math.Max(0, Math.Min(1, w))
        End Function

        Private Shared Function PointDrop(ByVal curve As FntTipCurve, ByVal flow As Double) As Double
            Dim pts As List(Of FntTipCurvePoint) = curve.Points
            If pts.Count = 0 Then Return 0
            If pts.Count = 1 Then Return pts(0).PressureDrop * (flow / pts(0).MassFlow) ^ 2
            Dim i As Integer = 0
            Do While i < pts.Count - 2 AndAlso pts(i + 1).MassFlow <= flow
                i += 1
            Loop
            Dim f As Double = (flow - pts(i).MassFlow) / (pts(i + 1).MassFlow - pts(i).MassFlow)
            Return pts(i).PressureDrop + (pts(i + 1).PressureDrop - pts(i).PressureDrop) * f
        End Function

        Private Sub SeparatorResult(ByVal node As FntNode, ByVal outPipe As FntPipe, ByVal pOut As Double, ByVal s As FntStream)
            If s Is Nothing Then Exit Sub
            Dim st As FntGasState = Fluid(s).State(pOut, s.Temperature)
            Dim area As Double
            If TypeOf node Is FntHorizontalSeparator Then
                Dim d As FNetActXHorSepInputData = DirectCast(node, FntHorizontalSeparator).InputData
                Dim r As Double = MFromMm(d.Diameter) / 2
                Dim h As Double = If(IsSet(d.LiquidLevel), Math.Max(0, Math.Min(2 * r, MFromMm(d.LiquidLevel))), 0)
                ' Vapour space: the circle less the liquid segment of height h.
                Dim theta As Double = 2 * Math.Acos((r - h) / r)
                area = Math.PI * r * r - 0.5 * r * r * (theta - Math.Sin(theta))
            Else
                Dim d As FNetActXVertSepInputData = DirectCast(node, FntVerticalSeparator).InputData
                area = Math.PI * MFromMm(d.Diameter) ^ 2 / 4
            End If
            Dim v As Double = If(area > 0, s.Mass / st.Density / area, Empty)
            If TypeOf node Is FntHorizontalSeparator Then
                Dim res As tHsepResult = tHsepResult.CreateEmpty()
                res.BodyPressure = ToPressure(pOut)
                res.BodyTemperature = ToTemperature(s.Temperature)
                res.BodyDensity = st.Density
                res.BodyVelocity = v
                DirectCast(node, FntHorizontalSeparator).Result = res
            Else
                Dim res As tVsepResult = tVsepResult.CreateEmpty()
                res.BodyPressure = ToPressure(pOut)
                res.BodyTemperature = ToTemperature(s.Temperature)
                res.BodyDensity = st.Density
                res.BodyVelocity = v
                DirectCast(node, FntVerticalSeparator).Result = res
            End If
        End Sub
#End Region

#Region "Sources and inlet lines"
        ''' <summary>
        ''' A source's outlet result: the built-up back pressure at its outlet pipe end and the
        ''' outlet-flange state, plus its inlet line.
        ''' </summary>
        Private Sub SourceResult(ByVal src As FntSource)
            Dim link As FntLink = Nothing
            If Not src.Ports.TryGetValue(0, link) OrElse Not m_PUp.ContainsKey(link.Pipe) Then Exit Sub
            If m_Topo.UpNode(link.Pipe) IsNot src Then Exit Sub
            Dim res As tPsvResult = tPsvResult.CreateEmpty()
            Dim p As Double = m_PUp(link.Pipe)
            res.PresStaticOutLet = ToPressure(p)
            Dim s As FntStream = Nothing
            If IsActive(src) AndAlso m_Streams.TryGetValue(link.Pipe, s) AndAlso s IsNot Nothing Then
                Dim fl As FntFluid = Fluid(s)
                Dim st As FntGasState = fl.State(p, s.Temperature)
                Dim flange As Double = If(TypeOf src Is FntReliefValve, DirectCast(src, FntReliefValve).ValveData.FlangeDiameter, DirectCast(src, FntControlValve).ValveData.FlangeDiameter)
                If Not (IsSet(flange) AndAlso flange > 0) Then flange = link.Pipe.InputData.InternalDiameter
                Dim area As Double = Math.PI * MFromMm(flange) ^ 2 / 4
                res.VelocityOutlet = s.Mass / st.Density / area
                res.VelocityUsedOutlet = If(m_Data.UseRatedFlow <> 0, s.Rated, s.Mass) / st.Density / area
                res.SonicVelocityOutlet = st.SonicVelocity
                res.DensityOutlet = st.Density
                res.TempOutLet = ToTemperature(s.Temperature)
                res.VaporFraction = TwoPhase(s).Split(p, s.Temperature).VapourFraction
                If s.Power > 0 Then res.SPL = 10 * Math.Log10(s.Power)
                Dim inlet As FntInletLineState = RateInletLine(src)
                res.StaticInletPipePresDrop = src.InletLine.StaticInletPipePresDrop
                res.TotalInletPipePresDrop = src.InletLine.TotalInletPipePresDrop
                res.NonRecoverPresDrop = src.InletLine.NonRecoverPresDrop
                res.DensityInlet = inlet.Density
                res.VelocityInlet = inlet.Velocity
                res.VelocityUsedInlet = inlet.VelocityUsed
            End If
            If TypeOf src Is FntReliefValve Then
                DirectCast(src, FntReliefValve).Result = res
            Else
                Dim v As tVlvResult = tVlvResult.CreateEmpty()
                v.PresStaticOutLet = res.PresStaticOutLet
                v.VelocityOutlet = res.VelocityOutlet
                v.VelocityUsedOutlet = res.VelocityUsedOutlet
                v.SonicVelocityOutlet = res.SonicVelocityOutlet
                v.DensityOutlet = res.DensityOutlet
                v.TempOutLet = res.TempOutLet
                v.StaticInletPipePresDrop = res.StaticInletPipePresDrop
                v.TotalInletPipePresDrop = res.TotalInletPipePresDrop
                v.NonRecoverPresDrop = res.NonRecoverPresDrop
                v.DensityInlet = res.DensityInlet
                v.VelocityInlet = res.VelocityInlet
                v.VelocityUsedInlet = res.VelocityUsedInlet
                v.VaporFraction = res.VaporFraction
                v.SPL = res.SPL
                DirectCast(src, FntControlValve).Result = v
            End If
        End Sub

        ''' <summary>
        ''' Rates a source's inlet line: from the relieving pressure at the upstream end through
        ''' every inlet segment to the valve inlet, with the rated flow when the inlet option asks
        ''' for it. Fills src.InletLine (static, total and non-recoverable drops).
        ''' </summary>
        Friend Function RateInletLine(ByVal src As FntSource) As FntInletLineState
            Dim d As FNetActXSourceInputData = src.SourceData
            Dim pipes As FnetActXInletPipeData() = If(TypeOf src Is FntReliefValve, DirectCast(src, FntReliefValve).ValveData.InletPipes, DirectCast(src, FntControlValve).ValveData.InletPipes)
            Dim state As FntInletLineState
            state.Density = Empty : state.Velocity = Empty : state.VelocityUsed = Empty
            src.InletLine = tInletLineDp.CreateEmpty()
            If Not IsSet(d.MassFlow) OrElse d.MassFlow <= 0 OrElse Not IsSet(d.ReliefPressure) OrElse Not IsSet(d.TemperatureSpec) Then Return state
            Dim rated As Double = If(IsSet(d.RatedMassFlow) AndAlso d.RatedMassFlow > 0, d.RatedMassFlow, d.MassFlow)
            Dim flow As Double = KgsFrom(If(m_Data.UseRatedFlowForInlet <> 0, rated, d.MassFlow))
            Dim t As Double = KFrom(d.TemperatureSpec)
            Dim fl As FntFluid = Fluid(SourceStream(d, flow, flow, t))
            Dim p0 As Double = PaFrom(d.ReliefPressure)
            Dim p As Double = p0
            Dim nonRecover As Double = 0
            Dim lastArea As Double = 0
            Dim choked As Boolean = False
            If pipes IsNot Nothing Then
                For Each ip As FnetActXInletPipeData In pipes
                    Dim geo As FntPipeGeometry
                    geo.Diameter = MFromMm(ip.PipeIntDiameter)
                    If geo.Diameter <= 0 Then Continue For
                    geo.Length = If(IsSet(ip.PipeLength), Math.Max(0, ip.PipeLength), 0)
                    geo.Roughness = If(IsSet(ip.PipeRoughness), MFromMm(ip.PipeRoughness), 0.0000457)
                    geo.Elevation = If(IsSet(ip.PipeElevation), ip.PipeElevation, 0)
                    geo.FittingOffset = If(IsSet(ip.PipeFittingLossOff), ip.PipeFittingLossOff, 0)
                    geo.FittingMultiplier = If(IsSet(ip.PipeFittingLossMult), ip.PipeFittingLossMult, 0)
                    geo.FrictionMethod = m_Data.FrictionFactorMethod
                    geo.Segments = Math.Max(1, m_Data.Elements)
                    Dim r As FntPipeFlowResult = FntFlowCalculation.OutletPressure(fl, flow, t, geo, p)
                    nonRecover += r.Friction + r.Fittings
                    p = r.OutletPressure
                    lastArea = Math.PI * geo.Diameter ^ 2 / 4
                    If r.Choked Then
                        ' The line cannot pass the flow: the whole relieving pressure is lost.
                        m_Solver.Message(1, "Inlet line", "Flow is choked in the inlet line of " & src.Name & ".")
                        choked = True
                        Exit For
                    End If
                Next
            End If
            Dim st As FntGasState = fl.State(p, t)
            state.Density = st.Density
            Dim v As Double = 0
            If lastArea > 0 Then
                v = KgsFrom(d.MassFlow) / st.Density / lastArea
                state.Velocity = v
                state.VelocityUsed = KgsFrom(rated) / st.Density / lastArea
                v = flow / st.Density / lastArea
            End If
            Dim res As tInletLineDp
            res.StaticInletPipePresDrop = ToPressure(If(choked, p0, p0 - p))
            res.TotalInletPipePresDrop = ToPressure(If(choked, p0, p0 - p - 0.5 * st.Density * v * v))
            res.NonRecoverPresDrop = ToPressure(If(choked, p0, nonRecover))
            src.InletLine = res
            m_Solver.Trace(String.Format("Inlet line {0}: static drop {1:G6} bar, non-recoverable {2:G6} bar", src.Name, res.StaticInletPipePresDrop, res.NonRecoverPresDrop))
            Return state
        End Function
#End Region
    End Class

    ''' <summary>
    ''' State at the valve end of an inlet line (density kg/m3, velocities m/s).
    ''' </summary>
    Friend Structure FntInletLineState
        Friend Density As Double
        Friend Velocity As Double
        Friend VelocityUsed As Double
    End Structure

#End Region

End Namespace
