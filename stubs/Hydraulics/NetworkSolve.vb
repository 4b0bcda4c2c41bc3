' Stand-in for the network solve of AspenTech.Hydraulics (Network.Solve): the steady-state solve of a
' tree network (flows from the sources, pressures from the flare-tip outlet upstream) and one dynamic
' step (the same solve at the step's boundary conditions, with the gas held up in each separator
' body carried from step to step by its mass balance). Pipes use the FnetEngine stand-in's flow
' calculation (FnetEngine.FntFlowCalculation, isothermal compressible flow, Darcy-Weisbach with
' Chen or Round friction); stream properties come from the solver's property package.
' SI units (Pa, K, kg/s, m) as the Hydraulics unit set gives them.
' In steady state a source's outlet temperature comes from an isenthalpic expansion of its
' relieving state to its back pressure, repeated until it settles.

Imports System.Collections.Generic
Imports AspenTech.Hydraulics.Data
Imports AspenTech.Hydraulics.PropertyUtilities
Imports AspenTech.Hydraulics.SSNetworkSolver
Imports FnetEngine

Namespace Global.AspenTech.Hydraulics.Framework

    ''' <summary>Component flows of a stream (kmol/s) with its mass flow and heat capacity flow.</summary>
    Friend Class HydMix
        Public Moles As Double()
        Public Mass As Double
        Public MCp As Double
        Public MCpT As Double
        Public Sub New(ByVal n As Integer)
            ReDim Moles(n - 1)
        End Sub
        Public Sub Add(ByVal o As HydMix, ByVal scale As Double)
            For i As Integer = 0 To Moles.Length - 1
                Moles(i) += o.Moles(i) * scale
            Next
            Mass += o.Mass * scale
            MCp += o.MCp * scale
            MCpT += o.MCpT * scale
        End Sub
        Public ReadOnly Property Temperature As Double
            Get
                Return MCpT / MCp
            End Get
        End Property
        Public Function Fractions() As Double()
            Dim t As Double = 0
            For Each m As Double In Moles
                t += m
            Next
            Dim y(Moles.Length - 1) As Double
            For i As Integer = 0 To y.Length - 1
                y(i) = Moles(i) / t
            Next
            Return y
        End Function
    End Class

    ''' <summary>Status of the last steady solve, handed to the status callback.</summary>
    Friend Class HydStatus
        Implements ISteadyStateSolverStatus
        Public Iteration As Integer
        Public UnitOp As String = String.Empty
        Public ReadOnly Property InnerLoopIteration As Integer Implements ISteadyStateSolverStatus.InnerLoopIteration
            Get
                Return Iteration
            End Get
        End Property
        Public ReadOnly Property InnerLoopPressureError As Double Implements ISteadyStateSolverStatus.InnerLoopPressureError
            Get
                Return 0
            End Get
        End Property
        Public ReadOnly Property InnerLoopEnergyError As Double Implements ISteadyStateSolverStatus.InnerLoopEnergyError
            Get
                Return 0
            End Get
        End Property
        Public ReadOnly Property CurrentUnitOp As String Implements ISteadyStateSolverStatus.CurrentUnitOp
            Get
                Return UnitOp
            End Get
        End Property
        Public ReadOnly Property OuterLoopIteration As Integer Implements ISteadyStateSolverStatus.OuterLoopIteration
            Get
                Return Iteration
            End Get
        End Property
        Public ReadOnly Property OuterLoopError As Double Implements ISteadyStateSolverStatus.OuterLoopError
            Get
                Return 0
            End Get
        End Property
        Public ReadOnly Property MaxInnerErrorUnitOp As String Implements ISteadyStateSolverStatus.MaxInnerErrorUnitOp
            Get
                Return UnitOp
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One solve of the network: the connected unit ops seen from the flare tips, the flow leaving
    ''' each one, the pressures at its ports and the port, point and result values.
    ''' </summary>
    Friend Class HydNetworkSolve
#Region "Members"
        Private Const Empty As Double = -32767
        Private ReadOnly m_Net As Network
        Private ReadOnly m_Solver As SolverBase
        Private ReadOnly m_Mw As Double(), m_Tc As Double(), m_Pc As Double(), m_W As Double(), m_H As Double(,)
        ''' <summary>Port (toward the tip) through which each reached unit op sends its flow.</summary>
        Private ReadOnly m_Out As New Dictionary(Of UnitOp, Integer)
        ''' <summary>Reached unit ops, downstream first.</summary>
        Private ReadOnly m_Order As New List(Of UnitOp)
        Private ReadOnly m_Flow As New Dictionary(Of UnitOp, HydMix)
        Private ReadOnly m_P As New Dictionary(Of IPort, Double)
        ''' <summary>Separator outflows fixed by a dynamic step (Nothing in steady state).</summary>
        Private ReadOnly m_SepOut As Dictionary(Of Separator, HydMix)
        ''' <summary>True when the solve fills the streams (False for a pressure-only trial).</summary>
        Private m_Fill As Boolean
        ''' <summary>Outlet temperature (K) of each source at the back pressure of the latest march (steady state).</summary>
        Private ReadOnly m_SourceT As New Dictionary(Of SourceUnitOp, Double)
#End Region

        Friend Sub New(ByVal net As Network, ByVal solver As SolverBase, ByVal sepOut As Dictionary(Of Separator, HydMix))
            m_Net = net
            m_Solver = solver
            m_SepOut = sepOut
            Dim n As Integer = net.Components.Count
            ReDim m_Mw(n - 1), m_Tc(n - 1), m_Pc(n - 1), m_W(n - 1), m_H(n - 1, 5)
            For i As Integer = 0 To n - 1
                Dim c As IComponent = net.Components(i)
                m_Mw(i) = c.MolecularWeight.Value
                m_Tc(i) = c.CriticalTemperature.Value
                m_Pc(i) = c.CriticalPressure.Value
                m_W(i) = c.Acentricity.Value
                For k As Integer = 0 To 5
                    ' J/kgmole here, kJ/kmol in the flow calculation.
                    Dim h As Double = c.VapourEnthalpyCoeff(k).Value
                    m_H(i, k) = If(h = Empty, Empty, h / 1000.0)
                Next
            Next
        End Sub

#Region "Fluid"
        Friend Function Fluid(ByVal s As HydMix) As FntFluid
            Return New FntFluid(m_Mw, m_Tc, m_Pc, m_W, m_H, s.Moles)
        End Function

        ''' <summary>A stream of mass flow m (kg/s) at t (K) of mole fractions y.</summary>
        Friend Function MakeMix(ByVal y As Double(), ByVal m As Double, ByVal t As Double) As HydMix
            Dim s As New HydMix(m_Mw.Length)
            Dim mw As Double = 0
            For i As Integer = 0 To y.Length - 1
                mw += y(i) * m_Mw(i)
            Next
            For i As Integer = 0 To y.Length - 1
                s.Moles(i) = y(i) * m / mw
            Next
            s.Mass = m
            SetTemperature(s, t)
            Return s
        End Function

        Friend Sub SetTemperature(ByVal s As HydMix, ByVal t As Double)
            Dim fl As FntFluid = Fluid(s)
            s.MCp = s.Mass * fl.CpMolar(t) / fl.MolWt
            s.MCpT = s.MCp * t
        End Sub

        Private Shared Function Fractions(ByVal ph As IPhase) As Double()
            Dim y(ph.NumberOfCompounds - 1) As Double
            Dim t As Double = 0
            For i As Integer = 0 To y.Length - 1
                y(i) = Math.Max(0, ph.ComponentMoleFractions(i).Value)
                t += y(i)
            Next
            For i As Integer = 0 To y.Length - 1
                y(i) /= t
            Next
            Return y
        End Function

        Private Shared Function IsSet(ByVal v As Double) As Boolean
            Return v <> Empty AndAlso Not Double.IsNaN(v)
        End Function
#End Region

#Region "Topology and flows"
        ''' <summary>Finds the unit ops joined to each flare tip and their outlet ports.</summary>
        Private Sub Analyse()
            Dim queue As New Queue(Of UnitOp)
            For Each uo As IUnitOp In m_Net.UnitOps
                CType(uo, UnitOp).ExcludedBySolver = True
                If TypeOf uo Is FlareTipUnitOp AndAlso Not uo.Ignore Then
                    m_Out(CType(uo, UnitOp)) = 1
                    queue.Enqueue(CType(uo, UnitOp))
                End If
            Next
            While queue.Count > 0
                Dim u As UnitOp = queue.Dequeue()
                u.ExcludedBySolver = False
                m_Order.Add(u)
                For q As Integer = 0 To u.PortCollection.Count - 1
                    If q = m_Out(u) Then Continue For
                    Dim p As Port = CType(u.PortCollection(q), Port)
                    Dim nb As UnitOp = TryCast(p.ConnectedUnitOp, UnitOp)
                    If nb Is Nothing OrElse nb.Ignore OrElse m_Out.ContainsKey(nb) Then Continue For
                    m_Out(nb) = p.ConnectedPort
                    queue.Enqueue(nb)
                Next
            End While
        End Sub

        ''' <summary>The unit ops whose outlet joins an inlet port of u, with that port.</summary>
        Private Function Upstream(ByVal u As UnitOp) As List(Of KeyValuePair(Of Integer, UnitOp))
            Dim res As New List(Of KeyValuePair(Of Integer, UnitOp))
            For q As Integer = 0 To u.PortCollection.Count - 1
                If q = m_Out(u) Then Continue For
                Dim p As Port = CType(u.PortCollection(q), Port)
                Dim nb As UnitOp = TryCast(p.ConnectedUnitOp, UnitOp)
                If nb IsNot Nothing AndAlso m_Out.ContainsKey(nb) AndAlso m_Out(nb) = p.ConnectedPort Then
                    res.Add(New KeyValuePair(Of Integer, UnitOp)(q, nb))
                End If
            Next
            Return res
        End Function

        ''' <summary>The flow each unit op sends on, upstream first.</summary>
        Private Sub Flows()
            For i As Integer = m_Order.Count - 1 To 0 Step -1
                Dim u As UnitOp = m_Order(i)
                Dim s As HydMix = Nothing
                If TypeOf u Is SourceUnitOp Then
                    Dim inlet As IFlowStream = u.PortCollection(ValvePort.Inlet).FlowStream
                    Dim m As Double = inlet.MassFlowrate.Value
                    If IsSet(m) AndAlso m > 0 Then
                        Dim src As SourceUnitOp = CType(u, SourceUnitOp)
                        ' A dynamic step is fed at the valve's outlet temperature. In steady state the
                        ' outlet temperature sent is only the first estimate (SourceTemperatures).
                        Dim t As Double = inlet.GetPhaseByID(0).Temperature.Value
                        If m_SepOut Is Nothing AndAlso Not m_SourceT.TryGetValue(src, t) Then
                            t = If(IsSet(src.OutletTemperature.Value) AndAlso src.OutletTemperature.Value > 0, src.OutletTemperature.Value, inlet.GetPhaseByID(0).Temperature.Value)
                        End If
                        s = MakeMix(Fractions(inlet.GetPhaseByID(0)), m, t)
                    End If
                ElseIf TypeOf u Is Separator AndAlso m_SepOut IsNot Nothing AndAlso m_SepOut.ContainsKey(CType(u, Separator)) Then
                    s = m_SepOut(CType(u, Separator))
                Else
                    For Each kv As KeyValuePair(Of Integer, UnitOp) In Upstream(u)
                        Dim f As HydMix = Nothing
                        If m_Flow.TryGetValue(kv.Value, f) AndAlso f IsNot Nothing Then
                            If s Is Nothing Then s = New HydMix(m_Mw.Length)
                            s.Add(f, 1.0)
                        End If
                    Next
                    If s IsNot Nothing AndAlso TypeOf u Is Bleed Then
                        Dim b As Bleed = CType(u, Bleed)
                        Dim off As Double = Val0(b.OfftakeMultiplier.Value) * s.Mass + Val0(b.OfftakeOffset.Value)
                        If IsSet(b.OfftakeMaximum.Value) Then off = Math.Min(off, b.OfftakeMaximum.Value)
                        If IsSet(b.OfftakeMinimum.Value) Then off = Math.Max(off, b.OfftakeMinimum.Value)
                        off = Math.Min(Math.Max(off, 0), s.Mass)
                        Dim left As New HydMix(m_Mw.Length)
                        left.Add(s, (s.Mass - off) / s.Mass)
                        s = If(left.Mass > 0, left, Nothing)
                    End If
                    If s IsNot Nothing AndAlso TypeOf u Is PipeSegment Then
                        Dim tOut As Double = CType(u, PipeSegment).OutletTemperature.Value
                        If IsSet(tOut) AndAlso tOut > 0 Then SetTemperature(s, tOut)
                    End If
                End If
                m_Flow(u) = s
            Next
        End Sub

        Private Shared Function Val0(ByVal v As Double) As Double
            Return If(IsSet(v), v, 0)
        End Function

        ''' <summary>
        ''' Steady state: each source's outlet temperature by an isenthalpic expansion from its
        ''' relieving pressure and inlet temperature to the back pressure of the latest march.
        ''' True when one moved by more than 0.01 K.
        ''' </summary>
        Private Function SourceTemperatures() As Boolean
            Dim moved As Boolean = False
            If m_SepOut IsNot Nothing Then Return False
            For Each u As UnitOp In m_Order
                Dim src As SourceUnitOp = TryCast(u, SourceUnitOp)
                If src Is Nothing OrElse m_Flow(u) Is Nothing OrElse Not IsSet(src.ReliefPressure.Value) Then Continue For
                Dim inlet As IPort = u.PortCollection(ValvePort.Inlet)
                m_SourceT(src) = Fluid(m_Flow(u)).IsenthalpicTemperature(src.ReliefPressure.Value, inlet.FlowStream.GetPhaseByID(0).Temperature.Value, m_P(inlet), m_Flow(u).Temperature)
                If Math.Abs(m_SourceT(src) - m_Flow(u).Temperature) > 0.01 Then moved = True
            Next
            Return moved
        End Function
#End Region

#Region "Pressures"
        Private Function Geometry(ByVal pipe As PipeSegment, ByVal forward As Boolean) As FntPipeGeometry
            Dim geo As FntPipeGeometry
            geo.Diameter = pipe.InternalDiameter.Value
            Dim mult As Double = If(IsSet(pipe.LengthMultiplier.Value) AndAlso pipe.LengthMultiplier.Value > 0, pipe.LengthMultiplier.Value, 1.0)
            geo.Length = Math.Max(0, Val0(pipe.Length.Value)) * mult
            geo.Roughness = If(IsSet(pipe.Roughness.Value), pipe.Roughness.Value, 0.0000457)
            geo.Elevation = Val0(pipe.Height.Value) * If(forward, 1, -1)
            geo.FittingOffset = Val0(pipe.FittingCoeffA.Value)
            geo.FittingMultiplier = Val0(pipe.FittingCoeffB.Value)
            Dim method As IEnumProperty = TryCast(pipe.SolverUnitOp.UnitOpSolverData.GetItem(1), IEnumProperty)
            ' Chen is the flow calculation's method 1, Hsiao (Round) its method 0.
            geo.FrictionMethod = If(method IsNot Nothing AndAlso method.Value = FrictionFactorMethods.Hsiao, 0, 1)
            geo.Segments = Math.Max(1, pipe.NumberOfPointsStored - 1)
            Return geo
        End Function

        Private Function Velocity(ByVal m As Double, ByVal rho As Double, ByVal d As Double) As Double
            If Not IsSet(d) OrElse d <= 0 Then Return 0
            Return m / rho / (Math.PI * d * d / 4)
        End Function

        ''' <summary>Static pressure drop (Pa) from inlet port q of a node to its outlet.</summary>
        Private Function NodeLoss(ByVal u As UnitOp, ByVal q As Integer, ByVal pOut As Double) As Double
            Dim s As HydMix = m_Flow(u)
            If s Is Nothing Then Return 0
            Dim rho As Double = Fluid(s).State(pOut, s.Temperature).Density
            Dim dIn As Double = u.PortCollection(q).Diameter.Value
            Dim dOut As Double = u.PortCollection(m_Out(u)).Diameter.Value
            Dim vOut As Double = Velocity(s.Mass, rho, dOut)
            Dim mIn As Double = s.Mass
            For Each kv As KeyValuePair(Of Integer, UnitOp) In Upstream(u)
                If kv.Key = q AndAlso m_Flow(kv.Value) IsNot Nothing Then mIn = m_Flow(kv.Value).Mass
            Next
            Dim vIn As Double = Velocity(mIn, rho, dIn)
            Dim data As Data.Properties = u.SolverUnitOp.UnitOpSolverData
            If TypeOf u Is T_Junction Then
                ' Combining tee: the branch loses the velocity head of its momentum across the run.
                Dim k As Double = 0
                If q = 2 Then k = 1 - Math.Cos(Val0(CType(u, T_Junction).SideArmAngleToMain.Value) * Math.PI / 180)
                Dim method As IEnumProperty = TryCast(data.GetItem(0), IEnumProperty)
                If method IsNot Nothing AndAlso method.Value = 0 Then Return 0
                Return FittingStaticDrop(rho, k, vOut, vIn, vOut)
            ElseIf TypeOf u Is Swage Then
                Dim method As IEnumProperty = TryCast(data.GetItem(0), IEnumProperty)
                If method IsNot Nothing AndAlso method.Value = 19 Then Return 0
                Return ChangeOfArea(rho, dIn, dOut, vIn, vOut)
            ElseIf TypeOf u Is Orifice Then
                Dim bore As Double = CType(u, Orifice).ThroatDiameter.Value
                Dim method As IEnumProperty = TryCast(data.GetItem(0), IEnumProperty)
                If Not IsSet(bore) OrElse bore <= 0 OrElse (method IsNot Nothing AndAlso method.Value = 19) Then Return 0
                Dim vBore As Double = Velocity(s.Mass, rho, bore)
                Dim beta As Double = bore / dIn
                ' Thin sharp-edged orifice (Cd 0.61), K on the bore velocity head.
                Const cd As Double = 0.61
                Dim k As Double = (Math.Sqrt(1 - beta ^ 4 * (1 - cd * cd)) / cd - beta * beta) ^ 2
                Return FittingStaticDrop(rho, k, vBore, vIn, vOut)
            ElseIf TypeOf u Is Separator Then
                Dim body As Double = CType(u, Separator).Diameter.Value
                If Not IsSet(body) OrElse body <= 0 Then Return 0
                Dim vBody As Double = Velocity(s.Mass, rho, body)
                Return ChangeOfArea(rho, dIn, body, vIn, vBody) + ChangeOfArea(rho, body, dOut, vBody, vOut)
            ElseIf TypeOf u Is Bleed Then
                Return Val0(CType(u, Bleed).PressureDrop.Value)
            End If
            Return 0
        End Function

        ''' <summary>Sudden contraction (K 0.5(1-b2) on the small end) or expansion (K (1-b2)^2).</summary>
        Private Shared Function ChangeOfArea(ByVal rho As Double, ByVal d1 As Double, ByVal d2 As Double, ByVal v1 As Double, ByVal v2 As Double) As Double
            If Not IsSet(d1) OrElse Not IsSet(d2) OrElse d1 <= 0 OrElse d2 <= 0 Then Return 0
            Dim b2 As Double = (Math.Min(d1, d2) / Math.Max(d1, d2)) ^ 2
            If d2 < d1 Then Return FittingStaticDrop(rho, 0.5 * (1 - b2), v2, v1, v2)
            Return FittingStaticDrop(rho, (1 - b2) ^ 2, v1, v1, v2)
        End Function

        ''' <summary>Pressure drop (Pa) over a flare tip to its outlet pressure pOut.</summary>
        Private Function TipLoss(ByVal tip As FlareTipUnitOp, ByVal pOut As Double) As Double
            Dim s As HydMix = m_Flow(tip)
            If s Is Nothing Then Return 0
            Dim fl As FntFluid = Fluid(s)
            Dim opt As IEnumProperty = TryCast(tip.SolverUnitOp.UnitOpSolverData.GetItem(0), IEnumProperty)
            If opt IsNot Nothing AndAlso opt.Value = 15 AndAlso tip.PressureDropCurves.Count > 0 Then Return CurveDrop(tip.PressureDropCurves, s.Mass, fl.MolWt)
            Dim kProp As IRealProperty = TryCast(tip.SolverUnitOp.UnitOpSolverData.GetItem(1), IRealProperty)
            Dim k As Double = If(kProp IsNot Nothing, Val0(kProp.Value), 0)
            Dim rho As Double = fl.State(pOut, s.Temperature).Density
            Dim vTip As Double = Velocity(s.Mass, rho, If(IsSet(tip.Diameter.Value), tip.Diameter.Value, tip.PortCollection(0).Diameter.Value))
            Dim dp As Double = k * 0.5 * rho * vTip * vTip
            If opt IsNot Nothing AndAlso opt.Value = 17 Then
                ' Dynamic (total) pressure basis: the inlet velocity head counts towards the loss.
                Dim vIn As Double = Velocity(s.Mass, rho, tip.PortCollection(0).Diameter.Value)
                dp = Math.Max(0, dp - 0.5 * rho * vIn * vIn)
            End If
            Return dp
        End Function

        ''' <summary>Curve pressure drop: linear in flow on each curve, then in mol wt between curves.</summary>
        Private Shared Function CurveDrop(ByVal curves As IPressureDropCurveCollection, ByVal flow As Double, ByVal mw As Double) As Double
            Dim lo As Integer = 0
            Do While lo < curves.Count - 2 AndAlso curves(lo + 1).MolecularWeight <= mw
                lo += 1
            Loop
            Dim a As Double = PointDrop(curves(lo), flow)
            If curves.Count = 1 Then Return a
            Dim b As Double = PointDrop(curves(lo + 1), flow)
            Dim w As Double = (mw - curves(lo).MolecularWeight) / (curves(lo + 1).MolecularWeight - curves(lo).MolecularWeight)
            Return a + (b - a) * Math.Max(0, Math.Min(1, w))
        End Function

        Private Shared Function PointDrop(ByVal c As PressureDropCurve, ByVal flow As Double) As Double
            If c.MassFlows.Count = 0 Then Return 0
            If c.MassFlows.Count = 1 Then Return c.PressureDrops(0) * (flow / c.MassFlows(0)) ^ 2
            Dim i As Integer = 0
            Do While i < c.MassFlows.Count - 2 AndAlso c.MassFlows(i + 1) <= flow
                i += 1
            Loop
            Return c.PressureDrops(i) + (c.PressureDrops(i + 1) - c.PressureDrops(i)) * (flow - c.MassFlows(i)) / (c.MassFlows(i + 1) - c.MassFlows(i))
        End Function

        ''' <summary>Pressures from each tip outlet upstream; fills the pipe results.</summary>
        Private Sub Pressures()
            For Each u As UnitOp In m_Order
                Dim outPort As IPort = u.PortCollection(m_Out(u))
                Dim pOut As Double
                If TypeOf u Is FlareTipUnitOp Then
                    pOut = outPort.FlowStream.GetPhaseByID(0).Pressure.Value
                Else
                    Dim p As Port = CType(outPort, Port)
                    pOut = m_P(p.ConnectedUnitOp.PortCollection(p.ConnectedPort))
                End If
                m_P(outPort) = pOut
                If TypeOf u Is FlareTipUnitOp Then
                    m_P(u.PortCollection(0)) = pOut + TipLoss(CType(u, FlareTipUnitOp), pOut)
                ElseIf TypeOf u Is PipeSegment Then
                    SolvePipe(CType(u, PipeSegment), pOut)
                ElseIf TypeOf u Is SourceUnitOp Then
                    ' The back pressure at the valve outlet is the source's calculated pressure.
                    m_P(u.PortCollection(ValvePort.Inlet)) = pOut
                Else
                    For q As Integer = 0 To u.PortCollection.Count - 1
                        If q <> m_Out(u) Then m_P(u.PortCollection(q)) = pOut + Math.Max(0, NodeLoss(u, q, pOut))
                    Next
                End If
            Next
        End Sub

        Private Sub SolvePipe(ByVal pipe As PipeSegment, ByVal pOut As Double)
            Dim outIdx As Integer = m_Out(pipe)
            Dim inPort As IPort = pipe.PortCollection(1 - outIdx)
            Dim res As Data.Properties = pipe.SolverUnitOp.UnitOpSolverResults
            Dim s As HydMix = m_Flow(pipe)
            If s Is Nothing Then
                m_P(inPort) = pOut
                For i As Integer = 0 To 5
                    CType(res.GetItem(i), IRealProperty).Value = 0
                Next
                Exit Sub
            End If
            Dim geo As FntPipeGeometry = Geometry(pipe, outIdx = 1)
            Dim fl As FntFluid = Fluid(s)
            Dim ss As SSUnitOp = TryCast(pipe.SolverUnitOp, SSUnitOp)
            Dim flow As Double = s.Mass * If(ss IsNot Nothing AndAlso ss.RatedFlowRatio > 0, ss.RatedFlowRatio, 1.0)
            Dim r As FntPipeFlowResult = FntFlowCalculation.InletPressure(fl, flow, s.Temperature, geo, pOut)
            m_P(inPort) = r.InletPressure
            m_P(pipe.PortCollection(outIdx)) = r.OutletPressure
            CType(res.GetItem(0), IRealProperty).Value = r.Friction + r.Fittings
            CType(res.GetItem(1), IRealProperty).Value = r.Elevation
            CType(res.GetItem(2), IRealProperty).Value = r.Acceleration
            CType(res.GetItem(3), IRealProperty).Value = r.EquivalentLength
            ' Fanning friction factor (a quarter of the Darcy factor).
            CType(res.GetItem(4), IRealProperty).Value = r.FrictionFactor / 4
            CType(res.GetItem(5), IRealProperty).Value = r.Reynolds
            If Not m_Fill Then Exit Sub
            If r.Choked Then Message(SolverMessageTypeEnum.Warning, "Flow is choked at the outlet of pipe " & pipe.Name & ".")
            If Not IsSet(pipe.Duty.Value) OrElse IsSet(pipe.OutletTemperature.Value) Then pipe.Duty.Value = 0
            Trace(String.Format("Pipe {0}: {1:G6} kg/s, inlet {2:G6} Pa, outlet {3:G6} Pa", pipe.Name, s.Mass, r.InletPressure, r.OutletPressure))
            ' Stored points: the pressure at each cell boundary from the outlet upstream.
            Dim n As Integer = pipe.PointValues.Count
            For k As Integer = 0 To n - 1
                Dim pv As IPointValue = pipe.PointValues(k)
                If pv.FlowStream Is Nothing Then pv.CreateFlowStream(CType(inPort.HydraulicFlowStream, HydraulicFlowStream))
                ' Fraction of the pipe that lies downstream of the point.
                Dim rest As Double = If(n > 1, If(outIdx = 1, (n - 1 - k) / (n - 1), k / (n - 1)), 0)
                Dim p As Double = r.OutletPressure
                If rest > 0 Then
                    Dim part As FntPipeGeometry = geo
                    part.Length = geo.Length * rest
                    part.Elevation = geo.Elevation * rest
                    part.FittingOffset = geo.FittingOffset * rest
                    part.FittingMultiplier = geo.FittingMultiplier * rest
                    part.Segments = Math.Max(1, CInt(Math.Round(geo.Segments * rest)))
                    p = FntFlowCalculation.InletPressure(fl, flow, s.Temperature, part, r.OutletPressure).InletPressure
                End If
                FillStream(pv.FlowStream, pipe, s, p, If(outIdx = 1, 1, -1) * s.Mass, True)
                If pv.Insulation IsNot Nothing Then
                    pv.Insulation.InternalFlowStream = pv.FlowStream
                    pv.Insulation.PipeWall.InternalTemperature.Value = s.Temperature
                End If
            Next
        End Sub
#End Region

#Region "Streams"
        ''' <summary>Phase 0 of a stream at p and the flow's temperature and composition, then flashed.</summary>
        Private Sub FillStream(ByVal stream As IFlowStream, ByVal u As UnitOp, ByVal s As HydMix, ByVal p As Double, ByVal signedFlow As Double, Optional ByVal isPoint As Boolean = False)
            Dim ph As IPhase = stream.GetPhaseByID(0)
            ph.PhaseType = PhaseType.Fluid
            Dim y As Double() = s.Fractions()
            For i As Integer = 0 To Math.Min(y.Length, ph.NumberOfCompounds) - 1
                ph.ComponentMoleFractions(i).Value = y(i)
            Next
            Dim t As Double = s.Temperature
            Dim pkg As IPhysicalPropertyPackage = If(u.PropertyPackage, m_Solver.Thermo)
            Dim flashed As Boolean = False
            If pkg IsNot Nothing AndAlso ph.NumberOfCompounds = y.Length Then
                Try
                    pkg.FlashStream(stream, FlashType.TP, p, t)
                    flashed = True
                Catch ex As Exception
                    Message(SolverMessageTypeEnum.Warning, "Property calculation failed at " & u.Name & ": " & ex.Message)
                End Try
            End If
            ph = stream.GetPhaseByID(0)
            If Not flashed Then
                Dim st As FntGasState = Fluid(s).State(p, t)
                ph.Density.Value = st.Density
                ph.MolecularWeight.Value = st.MolWt
                ph.SonicVelocity.Value = st.SonicVelocity
                ph.Viscosity.Value = st.Viscosity
                ph.Cp.Value = st.HeatCapacity
                ph.Enthalpy.Value = If(IsSet(st.Enthalpy), st.Enthalpy * 1000, Empty)
            End If
            ph.Pressure.Value = p
            ph.Temperature.Value = t
            stream.MassFlowrate.Value = signedFlow
            stream.FlowRegime = If(stream.NumberOfPhases > 1, "2", "1")
            ' Hydraulic values of the phases: pressure, temperature and mass flow.
            For id As Integer = 0 To stream.NumberOfPhases
                Dim hp As IHydraulicPhase = TryCast(stream.GetPhaseByID(id), IHydraulicPhase)
                If hp Is Nothing Then Continue For
                hp.Pressure.Value = p
                If Not IsSet(hp.Temperature.Value) Then hp.Temperature.Value = t
                hp.MassFlowRate.Value = signedFlow * If(id = 0 OrElse Not IsSet(hp.MassFraction.Value), 1.0, hp.MassFraction.Value)
            Next
            ' A stored point carries the whole flow as its first hydraulic phase.
            If isPoint Then stream.GetPhaseByID(0).PhaseType = PhaseType.Liquid
        End Sub

        ''' <summary>Port, separator body and source values of the solved network.</summary>
        Private Sub FillPorts()
            For Each u As UnitOp In m_Order
                Dim s As HydMix = m_Flow(u)
                If s Is Nothing Then Continue For
                For q As Integer = 0 To u.PortCollection.Count - 1
                    Dim port As IPort = u.PortCollection(q)
                    If port.HydraulicFlowStream Is Nothing OrElse Not m_P.ContainsKey(port) Then Continue For
                    If TypeOf u Is FlareTipUnitOp AndAlso q = 1 Then Continue For
                    Dim flow As Double = s.Mass
                    If TypeOf u Is PipeSegment Then flow = If(m_Out(u) = 1, s.Mass, -s.Mass)
                    For Each kv As KeyValuePair(Of Integer, UnitOp) In Upstream(u)
                        If kv.Key = q AndAlso Not TypeOf u Is PipeSegment Then flow = If(m_Flow(kv.Value) Is Nothing, 0, m_Flow(kv.Value).Mass)
                    Next
                    FillStream(port.FlowStream, u, s, m_P(port), flow)
                Next
                If TypeOf u Is FlareTipUnitOp Then
                    ' The outlet leaves at the boundary pressure with the tip's flow.
                    Dim outS As IFlowStream = u.PortCollection(1).FlowStream
                    FillStream(outS, u, s, m_P(u.PortCollection(1)), s.Mass)
                ElseIf TypeOf u Is Separator Then
                    Dim sep As Separator = CType(u, Separator)
                    sep.EnsureBodyStream(u.PortCollection(m_Out(u)).FlowStream)
                    FillStream(sep.BodyStream, u, s, m_P(u.PortCollection(m_Out(u))), s.Mass)
                End If
                If u.PointValues.Count > 0 AndAlso Not TypeOf u Is PipeSegment Then
                    ' Points of the other unit ops follow their ports.
                    For k As Integer = 0 To Math.Min(u.PointValues.Count, u.PortCollection.Count) - 1
                        Dim pv As IPointValue = u.PointValues(k)
                        Dim port As IPort = u.PortCollection(k)
                        If port.HydraulicFlowStream Is Nothing Then Continue For
                        If pv.FlowStream Is Nothing Then pv.CreateFlowStream(CType(port.HydraulicFlowStream, HydraulicFlowStream))
                        FillStream(pv.FlowStream, u, s, port.FlowStream.GetPhaseByID(0).Pressure.Value, port.FlowStream.MassFlowrate.Value, True)
                    Next
                End If
            Next
        End Sub
#End Region

#Region "Run"
        ''' <summary>Solves the network in steady state at the pushed boundary conditions.</summary>
        Friend Sub Run()
            Analyse()
            ' The source outlet temperatures depend on the back pressures: flows and pressures
            ' are repeated without filling until they settle.
            For pass As Integer = 1 To 10
                Flows()
                Pressures()
                If Not SourceTemperatures() Then Exit For
            Next
            m_Fill = True
            Flows()
            Pressures()
            FillPorts()
            If m_Solver.SolverStatusUpdate IsNot Nothing Then m_Solver.SolverStatusUpdate.Invoke(New HydStatus With {.Iteration = 1})
        End Sub

        ''' <summary>Flows and pressures only (a trial of a dynamic step).</summary>
        Friend Sub SolvePressures()
            Analyse()
            Flows()
            Pressures()
        End Sub

        ''' <summary>The flow arriving at separator sep (Nothing when none arrives).</summary>
        Friend Function Inflow(ByVal sep As Separator) As HydMix
            Dim s As HydMix = Nothing
            If Not m_Out.ContainsKey(sep) Then Return Nothing
            For Each kv As KeyValuePair(Of Integer, UnitOp) In Upstream(sep)
                If m_Flow(kv.Value) IsNot Nothing Then
                    If s Is Nothing Then s = New HydMix(m_Mw.Length)
                    s.Add(m_Flow(kv.Value), 1.0)
                End If
            Next
            Return s
        End Function

        ''' <summary>The pressure the network downstream needs at the separator's outlet.</summary>
        Friend Function OutletPressure(ByVal sep As Separator) As Double
            If Not m_Out.ContainsKey(sep) Then Return Empty
            Return m_P(sep.PortCollection(m_Out(sep)))
        End Function

        Private Sub Message(ByVal type As SolverMessageTypeEnum, ByVal text As String)
            If m_Solver.MessageUpdate IsNot Nothing Then m_Solver.MessageUpdate.Invoke(type, "Solver", text)
        End Sub

        Private Sub Trace(ByVal text As String)
            If m_Solver.TraceUpdate IsNot Nothing Then m_Solver.TraceUpdate.Invoke(text)
        End Sub
#End Region
    End Class

End Namespace
