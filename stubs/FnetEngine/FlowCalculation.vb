' Stand-in for FnetEngine (the Flarenet steady-state flare-header solver): the gas properties and
' the single-pipe flow calculation every engine element uses. Public so that the hydraulics
' stand-in uses the same calculation. Everything here works in SI units (Pa, K, kg/s, m).
' Public relations only: Kay's rule, the Pitzer/Tsonopoulos second virial coefficient, the
' Lee-Gonzalez-Eakin gas viscosity, the Round and Chen friction factors and the isothermal
' compressible-flow (Darcy-Weisbach) pipe equation. Two-phase: Wilson K-values with Rachford-Rice,
' liquid volumes from the standard densities (Rackett where none is given), liquid viscosity
' log10(mu[cP]) = ViscA (1/T - 1/ViscB), and the homogeneous (no-slip) pipe flow model.
' A valve's isenthalpic expansion uses the residual enthalpy of the same virial equation.
Option Strict Off
Option Explicit On

Namespace FnetEngine

#Region "Fluid"

    ''' <summary>
    ''' A gas mixture of known pure components: mixture mol wt, pseudo-critical point, acentric
    ''' factor and ideal-gas heat capacity. A part of the flow known only by its mol wt (a
    ''' "MW only" source) is carried as one extra pseudo component that is taken as ideal gas.
    ''' </summary>
    Public Class FntFluid
        ''' <summary>Gas constant, J/(kmol K).</summary>
        Public Const R As Double = 8314.462618
        ''' <summary>Heat capacity ratio taken where no heat capacity data is known.</summary>
        Public Const DefaultGamma As Double = 1.3

        Private m_MolWt As Double
        Private m_Tpc As Double
        Private m_Ppc As Double
        Private m_Omega As Double
        ''' <summary>Mole fraction of the part with critical data (the rest is ideal gas).</summary>
        Private m_RealFraction As Double
        ''' <summary>Molar ideal-gas enthalpy coefficients, H = a + bT + cT^2 + ... kJ/kmol.</summary>
        Private ReadOnly m_H(5) As Double
        Private m_HasEnthalpy As Boolean
        Private m_MoleFractions As Double()

        ''' <summary>
        ''' Builds a mixture. molWt, tc (K), pc (Pa), omega and h(i, 0..5) (ideal-gas enthalpy
        ''' coefficients, kJ/kmol with T in K) describe each component; moles are the component
        ''' mole amounts (any scale). pseudoMoles/pseudoMolWt add a part known only by its mol wt.
        ''' A component value of -32767 or less than zero counts as unknown.
        ''' </summary>
        Public Sub New(ByVal molWt As Double(), ByVal tc As Double(), ByVal pc As Double(), ByVal omega As Double(),
                       ByVal h As Double(,), ByVal moles As Double(), Optional ByVal pseudoMoles As Double = 0, Optional ByVal pseudoMolWt As Double = 0)
            Dim total As Double = pseudoMoles
            For i As Integer = 0 To moles.Length - 1
                total += Math.Max(moles(i), 0)
            Next
            If total <= 0 Then Throw New ArgumentException("The fluid has no amount.")
            ReDim m_MoleFractions(moles.Length - 1)
            Dim mass As Double = pseudoMoles * pseudoMolWt
            Dim critical As Double = 0
            Dim enthalpyKnown As Double = 0
            For i As Integer = 0 To moles.Length - 1
                Dim y As Double = Math.Max(moles(i), 0) / total
                m_MoleFractions(i) = y
                If y = 0 Then Continue For
                mass += y * total * molWt(i)
                If tc(i) > 0 AndAlso pc(i) > 0 Then
                    critical += y
                    m_Tpc += y * tc(i)
                    m_Ppc += y * pc(i)
                    m_Omega += y * If(omega(i) = -32767, 0, omega(i))
                End If
                If h IsNot Nothing AndAlso h(i, 1) <> -32767 Then
                    enthalpyKnown += y
                    For k As Integer = 0 To 5
                        If h(i, k) <> -32767 Then m_H(k) += y * h(i, k)
                    Next
                End If
            Next
            m_MolWt = mass / total
            m_RealFraction = critical
            If critical > 0 Then
                m_Tpc /= critical
                m_Ppc /= critical
                m_Omega /= critical
            End If
            ' The heat capacity is used only when it is known for nearly the whole mixture.
            If enthalpyKnown > 0.999 Then m_HasEnthalpy = True
        End Sub

        Public ReadOnly Property MolWt As Double
            Get
                Return m_MolWt
            End Get
        End Property

        ''' <summary>Mole fractions of the pure components (the pseudo part excluded).</summary>
        Public ReadOnly Property MoleFractions As Double()
            Get
                Return m_MoleFractions
            End Get
        End Property

        ''' <summary>
        ''' Compressibility factor from the truncated virial equation with the Pitzer/Tsonopoulos
        ''' second virial coefficient: Z = 1 + (B0 + w B1) Pr/Tr, kept at 0.3 or more.
        ''' </summary>
        Public Function Z(ByVal p As Double, ByVal t As Double) As Double
            If m_RealFraction <= 0 OrElse m_Tpc <= 0 Then Return 1.0
            Dim tr As Double = t / m_Tpc
            Dim pr As Double = p / m_Ppc
            Dim b0 As Double = 0.083 - 0.422 / Math.Pow(tr, 1.6)
            Dim b1 As Double = 0.139 - 0.172 / Math.Pow(tr, 4.2)
            Return Math.Max(0.3, 1.0 + m_RealFraction * (b0 + m_Omega * b1) * pr / tr)
        End Function

        ''' <summary>
        ''' Residual molar enthalpy (real less ideal gas), J/kmol, of the same virial equation:
        ''' R Tc Pr (B0 - Tr dB0/dTr + w (B1 - Tr dB1/dTr)).
        ''' </summary>
        Public Function ResidualEnthalpy(ByVal p As Double, ByVal t As Double) As Double
            If m_RealFraction <= 0 OrElse m_Tpc <= 0 Then Return 0
            Dim tr As Double = t / m_Tpc
            Dim b0 As Double = 0.083 - 1.097 / Math.Pow(tr, 1.6)
            Dim b1 As Double = 0.139 - 0.894 / Math.Pow(tr, 4.2)
            Return m_RealFraction * R * m_Tpc * p / m_Ppc * (b0 + m_Omega * b1)
        End Function

        ''' <summary>
        ''' Temperature (K) after an isenthalpic expansion (a valve) from p1 (Pa) and t1 (K) to p2,
        ''' by successive substitution from the estimate tStart: the ideal-gas enthalpy change
        ''' (heat capacity at the mean temperature) balances the change of residual enthalpy.
        ''' </summary>
        Public Function IsenthalpicTemperature(ByVal p1 As Double, ByVal t1 As Double, ByVal p2 As Double, ByVal tStart As Double) As Double
            Dim h1 As Double = ResidualEnthalpy(p1, t1)
            Dim t As Double = If(tStart > 0, tStart, t1)
            For it As Integer = 1 To 100
                Dim tNext As Double = t1 + (h1 - ResidualEnthalpy(p2, t)) / CpMolar((t1 + t) / 2)
                If Math.Abs(tNext - t) < 0.0001 Then Return tNext
                t = tNext
            Next
            Return t
        End Function

        ''' <summary>
        ''' Ideal-gas molar heat capacity, J/(kmol K).
        ''' </summary>
        Public Function CpMolar(ByVal t As Double) As Double
            Dim cp As Double = 0
            If m_HasEnthalpy Then
                cp = 1000.0 * (m_H(1) + 2 * m_H(2) * t + 3 * m_H(3) * t ^ 2 + 4 * m_H(4) * t ^ 3 + 5 * m_H(5) * t ^ 4)
            End If
            ' Without (or with unusable) data the default heat capacity ratio applies.
            If cp <= R * 1.01 Then cp = R * DefaultGamma / (DefaultGamma - 1)
            Return cp
        End Function

        ''' <summary>
        ''' Ideal-gas mass enthalpy, kJ/kg, or -32767 when the coefficients are not known.
        ''' </summary>
        Public Function Enthalpy(ByVal t As Double) As Double
            If Not m_HasEnthalpy Then Return -32767
            Return (m_H(0) + m_H(1) * t + m_H(2) * t ^ 2 + m_H(3) * t ^ 3 + m_H(4) * t ^ 4 + m_H(5) * t ^ 5) / m_MolWt
        End Function

        ''' <summary>
        ''' The gas state at p (Pa) and t (K).
        ''' </summary>
        Public Function State(ByVal p As Double, ByVal t As Double) As FntGasState
            Dim s As FntGasState
            s.Pressure = p
            s.Temperature = t
            s.MolWt = m_MolWt
            s.Z = Z(p, t)
            s.Density = p * m_MolWt / (s.Z * R * t)
            Dim cp As Double = CpMolar(t)
            s.Gamma = cp / (cp - R)
            s.HeatCapacity = cp / m_MolWt
            s.SonicVelocity = Math.Sqrt(s.Gamma * s.Z * R * t / m_MolWt)
            s.Viscosity = GasViscosity(s.Density, t, m_MolWt)
            s.Enthalpy = Enthalpy(t)
            Return s
        End Function

        ''' <summary>
        ''' Lee-Gonzalez-Eakin gas viscosity, Pa s, from density (kg/m3), t (K) and mol wt.
        ''' </summary>
        Public Shared Function GasViscosity(ByVal density As Double, ByVal t As Double, ByVal molWt As Double) As Double
            Dim tR As Double = t * 1.8
            Dim k As Double = (9.4 + 0.02 * molWt) * Math.Pow(tR, 1.5) / (209.0 + 19.0 * molWt + tR)
            Dim x As Double = 3.5 + 986.0 / tR + 0.01 * molWt
            Dim y As Double = 2.4 - 0.2 * x
            Return 0.0001 * k * Math.Exp(x * Math.Pow(density / 1000.0, y)) * 0.001
        End Function
    End Class

    ''' <summary>
    ''' Gas state at one point (SI units; viscosity in Pa s, enthalpy kJ/kg, heat capacity
    ''' J/(kg K)).
    ''' </summary>
    Public Structure FntGasState
        Public Pressure As Double
        Public Temperature As Double
        Public MolWt As Double
        Public Z As Double
        Public Density As Double
        Public Gamma As Double
        Public HeatCapacity As Double
        Public SonicVelocity As Double
        Public Viscosity As Double
        Public Enthalpy As Double
    End Structure

    ''' <summary>
    ''' A mixture split into vapour and liquid at one pressure and temperature, and the
    ''' homogeneous (no-slip) mixture of both. SI units, viscosity in Pa s.
    ''' </summary>
    Public Structure FntPhaseSplit
        ''' <summary>Molar vapour fraction.</summary>
        Public VapourFraction As Double
        ''' <summary>Mass vapour fraction (quality).</summary>
        Public Quality As Double
        ''' <summary>The vapour (its state is meaningful when VapourFraction is above 0).</summary>
        Public VapourFluid As FntFluid
        Public Vapour As FntGasState
        Public LiquidMoleFractions As Double()
        Public LiquidMolWt As Double
        Public LiquidDensity As Double
        Public LiquidViscosity As Double
        ''' <summary>Homogeneous density, viscosity and (frozen, isothermal) sonic velocity.</summary>
        Public Density As Double
        Public Viscosity As Double
        Public SonicVelocity As Double
    End Structure

    ''' <summary>
    ''' A mixture that may be part liquid: the gas mixture of FntFluid plus the standard density
    ''' and liquid viscosity data of each component. The pseudo part (mol wt only) stays vapour.
    ''' </summary>
    Public Class FntTwoPhaseFluid
        ''' <summary>K-value given to a part with no critical data: it stays in the vapour.</summary>
        Private Const Light As Double = 10000000000.0
        Private ReadOnly m_MolWt, m_Tc, m_Pc, m_Omega, m_StdDensity, m_ViscA, m_ViscB, m_Z As Double()
        Private ReadOnly m_H As Double(,)
        Private ReadOnly m_PseudoZ, m_PseudoMolWt As Double
        Private ReadOnly m_Overall As FntFluid

        ''' <summary>
        ''' As FntFluid, with stdDensity (kg/m3) and viscA/viscB of each component (-32767 or not
        ''' above zero when unknown).
        ''' </summary>
        Public Sub New(ByVal molWt As Double(), ByVal tc As Double(), ByVal pc As Double(), ByVal omega As Double(), ByVal h As Double(,),
                       ByVal stdDensity As Double(), ByVal viscA As Double(), ByVal viscB As Double(), ByVal moles As Double(),
                       Optional ByVal pseudoMoles As Double = 0, Optional ByVal pseudoMolWt As Double = 0)
            m_Overall = New FntFluid(molWt, tc, pc, omega, h, moles, pseudoMoles, pseudoMolWt)
            m_MolWt = molWt : m_Tc = tc : m_Pc = pc : m_Omega = omega : m_H = h
            m_StdDensity = stdDensity : m_ViscA = viscA : m_ViscB = viscB
            m_Z = m_Overall.MoleFractions
            Dim sum As Double = 0
            For Each z As Double In m_Z
                sum += z
            Next
            m_PseudoZ = 1 - sum
            m_PseudoMolWt = pseudoMolWt
        End Sub


        ''' <summary>
        ''' The phase split at p (Pa) and t (K): Wilson K-values, Rachford-Rice by bisection.
        ''' </summary>
        Public Function Split(ByVal p As Double, ByVal t As Double) As FntPhaseSplit
            Dim n As Integer = m_Z.Length
            Dim k(n - 1) As Double
            Dim sumZK As Double = m_PseudoZ * Light, sumZoverK As Double = 0
            For i As Integer = 0 To n - 1
                k(i) = If(m_Tc(i) > 0 AndAlso m_Pc(i) > 0, m_Pc(i) / p * Math.Exp(5.373 * (1 + If(m_Omega(i) = -32767, 0, m_Omega(i))) * (1 - m_Tc(i) / t)), Light)
                sumZK += m_Z(i) * k(i)
                sumZoverK += m_Z(i) / k(i)
            Next
            Dim v As Double = 1.0
            If sumZK <= 1 Then
                v = 0
            ElseIf sumZoverK > 1 Then
                Dim lo As Double = 0, hi As Double = 1
                For it As Integer = 1 To 100
                    v = (lo + hi) / 2
                    Dim f As Double = m_PseudoZ / v
                    For i As Integer = 0 To n - 1
                        f += m_Z(i) * (k(i) - 1) / (1 + v * (k(i) - 1))
                    Next
                    If f > 0 Then lo = v Else hi = v
                    If hi - lo < 0.000000000001 Then Exit For
                Next
            End If
            Dim sp As FntPhaseSplit
            sp.VapourFraction = v
            Dim x(n - 1) As Double, y(n - 1) As Double
            Dim liqMass As Double = 0, liqVolume As Double = 0, lnMu As Double = 0, muKnown As Double = 0
            For i As Integer = 0 To n - 1
                x(i) = m_Z(i) / (1 + v * (k(i) - 1))
                y(i) = If(v >= 1, m_Z(i), k(i) * x(i))
                If v >= 1 OrElse x(i) <= 0 Then Continue For
                liqMass += x(i) * m_MolWt(i)
                liqVolume += x(i) * m_MolWt(i) / LiquidDensity(i, t)
                If m_ViscA(i) <> -32767 AndAlso m_ViscB(i) > 0 Then
                    lnMu += x(i) * Math.Log(10 ^ (m_ViscA(i) * (1 / t - 1 / m_ViscB(i))) * 0.001)
                    muKnown += x(i)
                End If
            Next
            Dim mv As Double = 0
            If v > 0 Then
                sp.VapourFluid = New FntFluid(m_MolWt, m_Tc, m_Pc, m_Omega, m_H, y, m_PseudoZ, m_PseudoMolWt)
                sp.Vapour = sp.VapourFluid.State(p, t)
                mv = sp.VapourFluid.MolWt
            End If
            If v < 1 Then
                sp.LiquidMoleFractions = x
                sp.LiquidMolWt = liqMass
                sp.LiquidDensity = liqMass / liqVolume
                ' Without viscosity data, the gas correlation at the liquid density.
                sp.LiquidViscosity = If(muKnown > 0.999, Math.Exp(lnMu), FntFluid.GasViscosity(sp.LiquidDensity, t, liqMass))
            End If
            sp.Quality = v * mv / (v * mv + (1 - v) * liqMass)
            Dim vol As Double = 0, fluidity As Double = 0
            If v > 0 Then vol += sp.Quality / sp.Vapour.Density : fluidity += sp.Quality / sp.Vapour.Viscosity
            If v < 1 Then vol += (1 - sp.Quality) / sp.LiquidDensity : fluidity += (1 - sp.Quality) / sp.LiquidViscosity
            sp.Density = 1 / vol
            sp.Viscosity = 1 / fluidity
            ' Only the vapour is compressible: -dv/dp = x Z R T / (M p^2), c = p / (rho sqrt(x Z R T / M)).
            sp.SonicVelocity = If(v > 0, p / (sp.Density * Math.Sqrt(sp.Quality * sp.Vapour.Z * FntFluid.R * t / mv)), -32767)
            Return sp
        End Function

        ''' <summary>
        ''' Liquid density of component i at t (K): its standard density, else Rackett's saturated
        ''' liquid with Z_RA = 0.29056 - 0.08775 w.
        ''' </summary>
        Private Function LiquidDensity(ByVal i As Integer, ByVal t As Double) As Double
            If m_StdDensity(i) > 0 Then Return m_StdDensity(i)
            Dim tr As Double = Math.Min(t / m_Tc(i), 0.99)
            Dim zra As Double = 0.29056 - 0.08775 * If(m_Omega(i) = -32767, 0, m_Omega(i))
            Return m_MolWt(i) * m_Pc(i) / (FntFluid.R * m_Tc(i) * Math.Pow(zra, 1 + Math.Pow(1 - tr, 2.0 / 7.0)))
        End Function
    End Class

#End Region

#Region "Pipe flow"

    ''' <summary>
    ''' Geometry and loss data of one pipe (or inlet-line segment), SI units.
    ''' </summary>
    Public Structure FntPipeGeometry
        ''' <summary>Internal diameter, m.</summary>
        Public Diameter As Double
        ''' <summary>Length, m (already multiplied by any length multiplier).</summary>
        Public Length As Double
        ''' <summary>Absolute roughness, m.</summary>
        Public Roughness As Double
        ''' <summary>Rise of the outlet over the inlet, m.</summary>
        Public Elevation As Double
        ''' <summary>Fittings loss K = FittingOffset + FittingMultiplier * f.</summary>
        Public FittingOffset As Double
        Public FittingMultiplier As Double
        ''' <summary>Friction factor method: 0 Round, 1 Chen.</summary>
        Public FrictionMethod As Integer
        ''' <summary>Number of calculation segments (1 or more).</summary>
        Public Segments As Integer
    End Structure

    ''' <summary>
    ''' Result of the flow calculation over one pipe: both end pressures (Pa) and the pressure
    ''' drop split into friction, fittings, elevation and acceleration (Pa, positive = loss in
    ''' the flow direction).
    ''' </summary>
    Public Structure FntPipeFlowResult
        Public InletPressure As Double
        Public OutletPressure As Double
        Public Friction As Double
        Public Fittings As Double
        Public Elevation As Double
        Public Acceleration As Double
        Public FrictionFactor As Double
        Public Reynolds As Double
        ''' <summary>Equivalent length including fittings, m.</summary>
        Public EquivalentLength As Double
        ''' <summary>True when the flow reaches sonic velocity at the outlet.</summary>
        Public Choked As Boolean
    End Structure

    ''' <summary>
    ''' The single-pipe compressible flow calculation (isothermal gas, Darcy-Weisbach friction,
    ''' fittings K, elevation and acceleration). Used by the network solve, the inlet-line rating
    ''' and the hydraulics stand-in.
    ''' </summary>
    Public Module FntFlowCalculation

        Public Const Gravity As Double = 9.80665

        ''' <summary>
        ''' Darcy friction factor. Laminar (Re below 2000) 64/Re; turbulent by Round (method 0) or
        ''' Chen (method 1).
        ''' </summary>
        Public Function FrictionFactor(ByVal re As Double, ByVal relRoughness As Double, ByVal method As Integer) As Double
            re = Math.Abs(re)
            If re < 1 Then Return 64.0
            If re < 2000 Then Return 64.0 / re
            Dim inv As Double
            If method = 1 Then
                Dim a As Double = Math.Pow(relRoughness, 1.1098) / 2.8257 + 5.8506 / Math.Pow(re, 0.8981)
                inv = -2.0 * Math.Log10(relRoughness / 3.7065 - 5.0452 / re * Math.Log10(a))
            Else
                inv = 1.8 * Math.Log10(re / (0.135 * re * relRoughness + 6.5))
            End If
            Return 1.0 / (inv * inv)
        End Function

        ''' <summary>
        ''' Upstream pressure of a pipe from its outlet pressure pOut (Pa), mass flow (kg/s) and
        ''' temperature t (K), marching upstream segment by segment. When pOut is below the
        ''' pressure at which the outlet would be sonic, the outlet is choked at that pressure.
        ''' </summary>
        Public Function InletPressure(ByVal fluid As FntFluid, ByVal massFlow As Double, ByVal t As Double,
                                      ByVal geo As FntPipeGeometry, ByVal pOut As Double) As FntPipeFlowResult
            Return March(fluid, massFlow, t, geo, pOut, False)
        End Function

        ''' <summary>
        ''' Outlet pressure of a pipe from its inlet pressure pIn (Pa), marching downstream. When
        ''' the pipe cannot pass the flow, the outlet is choked at the sonic pressure.
        ''' </summary>
        Public Function OutletPressure(ByVal fluid As FntFluid, ByVal massFlow As Double, ByVal t As Double,
                                       ByVal geo As FntPipeGeometry, ByVal pIn As Double) As FntPipeFlowResult
            Return March(fluid, massFlow, t, geo, pIn, True)
        End Function

        Private Function March(ByVal fluid As FntFluid, ByVal massFlow As Double, ByVal t As Double,
                               ByVal geo As FntPipeGeometry, ByVal pKnown As Double, ByVal downstream As Boolean) As FntPipeFlowResult
            Dim res As FntPipeFlowResult
            Dim n As Integer = Math.Max(1, geo.Segments)
            Dim area As Double = Math.PI * geo.Diameter ^ 2 / 4
            Dim g As Double = Math.Abs(massFlow) / area
            Dim p As Double = pKnown
            Dim st As FntGasState = fluid.State(p, t)
            res.Reynolds = g * geo.Diameter / st.Viscosity
            res.FrictionFactor = FrictionFactor(res.Reynolds, geo.Roughness / geo.Diameter, geo.FrictionMethod)
            Dim k As Double = Math.Max(0, geo.FittingOffset + geo.FittingMultiplier * res.FrictionFactor)
            res.EquivalentLength = geo.Length + k * geo.Diameter / res.FrictionFactor
            Dim fl As Double = res.FrictionFactor * geo.Length / geo.Diameter / n
            Dim kSeg As Double = k / n
            For seg As Integer = 1 To n
                ' Isothermal gas: P1^2 - P2^2 = C (fL/D + K + 2 ln(P1/P2)), C = G^2 Z R T / M.
                Dim c As Double = g * g * st.Z * FntFluid.R * t / fluid.MolWt
                Dim sonic As Double = Math.Sqrt(c)
                Dim p1 As Double, p2 As Double
                If downstream Then
                    p1 = p
                    p2 = SolveOutlet(p1, c, fl + kSeg)
                    If p2 <= sonic * 1.000001 Then res.Choked = True
                Else
                    p2 = p
                    If p2 < sonic Then p2 = sonic : res.Choked = True
                    If seg = 1 Then pKnown = p2
                    p1 = SolveInlet(p2, c, fl + kSeg)
                End If
                Dim acc As Double = c * (1 / p2 - 1 / p1)
                Dim lossFK As Double = (p1 - p2) - acc
                res.Acceleration += acc
                res.Friction += lossFK * fl / (fl + kSeg + 1.0E-30)
                res.Fittings += lossFK * kSeg / (fl + kSeg + 1.0E-30)
                Dim rhoAvg As Double = fluid.State((p1 + p2) / 2, t).Density
                Dim elev As Double = rhoAvg * Gravity * geo.Elevation / n
                res.Elevation += elev
                If downstream Then
                    p = p2 - elev
                Else
                    p = p1 + elev
                End If
                st = fluid.State(Math.Max(p, 1.0), t)
            Next
            If downstream Then
                res.InletPressure = pKnown
                res.OutletPressure = p
            Else
                res.InletPressure = p
                res.OutletPressure = pKnown
            End If
            Return res
        End Function

        ''' <summary>
        ''' Inlet pressure P1 of the isothermal equation for a given outlet P2 (at or above the
        ''' sonic pressure sqrt(C)); the residual rises with P1 there, so bisection is safe.
        ''' </summary>
        Private Function SolveInlet(ByVal p2 As Double, ByVal c As Double, ByVal resistance As Double) As Double
            Dim lo As Double = p2
            Dim hi As Double = Math.Sqrt(p2 * p2 + c * resistance) * 2 + 1
            Do While Residual(hi, p2, c, resistance) < 0
                hi *= 2
            Loop
            For it As Integer = 1 To 200
                Dim mid As Double = (lo + hi) / 2
                If Residual(mid, p2, c, resistance) < 0 Then lo = mid Else hi = mid
                If hi - lo < 0.000000001 * hi Then Exit For
            Next
            Return (lo + hi) / 2
        End Function

        ''' <summary>
        ''' Outlet pressure P2 for a given inlet P1; sqrt(C) (the sonic outlet) when the pipe
        ''' cannot pass the flow subsonically.
        ''' </summary>
        Private Function SolveOutlet(ByVal p1 As Double, ByVal c As Double, ByVal resistance As Double) As Double
            Dim sonic As Double = Math.Sqrt(c)
            If p1 <= sonic OrElse Residual(p1, sonic, c, resistance) <= 0 Then Return Math.Min(p1, sonic)
            Dim lo As Double = sonic, hi As Double = p1
            For it As Integer = 1 To 200
                Dim mid As Double = (lo + hi) / 2
                ' The residual falls as P2 rises towards P1.
                If Residual(p1, mid, c, resistance) > 0 Then lo = mid Else hi = mid
                If hi - lo < 0.000000001 * hi Then Exit For
            Next
            Return (lo + hi) / 2
        End Function

        Private Function Residual(ByVal p1 As Double, ByVal p2 As Double, ByVal c As Double, ByVal resistance As Double) As Double
            Return p1 * p1 - p2 * p2 - c * (resistance + 2 * Math.Log(p1 / p2))
        End Function

        ''' <summary>
        ''' Upstream pressure of a pipe carrying a vapour-liquid mixture, homogeneous model: the
        ''' no-slip mixture density in the friction, fittings, acceleration and elevation terms,
        ''' the phases in equilibrium at each pressure. Choked at the homogeneous sonic pressure.
        ''' </summary>
        Public Function InletPressure(ByVal fluid As FntTwoPhaseFluid, ByVal massFlow As Double, ByVal t As Double,
                                      ByVal geo As FntPipeGeometry, ByVal pOut As Double) As FntPipeFlowResult
            Return MarchHomogeneous(fluid, massFlow, t, geo, pOut, False)
        End Function


        Private Function MarchHomogeneous(ByVal fluid As FntTwoPhaseFluid, ByVal massFlow As Double, ByVal t As Double,
                                          ByVal geo As FntPipeGeometry, ByVal pKnown As Double, ByVal downstream As Boolean) As FntPipeFlowResult
            Dim res As FntPipeFlowResult
            Dim n As Integer = Math.Max(1, geo.Segments)
            Dim g As Double = Math.Abs(massFlow) / (Math.PI * geo.Diameter ^ 2 / 4)
            Dim sp As FntPhaseSplit = fluid.Split(pKnown, t)
            res.Reynolds = g * geo.Diameter / sp.Viscosity
            res.FrictionFactor = FrictionFactor(res.Reynolds, geo.Roughness / geo.Diameter, geo.FrictionMethod)
            Dim k As Double = Math.Max(0, geo.FittingOffset + geo.FittingMultiplier * res.FrictionFactor)
            res.EquivalentLength = geo.Length + k * geo.Diameter / res.FrictionFactor
            Dim resistance As Double = (res.FrictionFactor * geo.Length / geo.Diameter + k) / n
            Dim p As Double = pKnown
            For seg As Integer = 1 To n
                ' Pressure at which g is the critical mass flux of the mixture.
                Dim sonic As Double = If(sp.VapourFraction > 0, g * Math.Sqrt(sp.Quality * sp.Vapour.Z * FntFluid.R * t / sp.VapourFluid.MolWt), 0)
                Dim vKnown As Double = 1 / sp.Density
                Dim p1 As Double, p2 As Double, lo As Double, hi As Double
                If downstream Then
                    p1 = p
                    lo = Math.Max(sonic, 1.0) : hi = p1
                    If HomResidual(fluid, g, t, resistance, p1, vKnown, lo, False) <= 0 Then hi = lo : res.Choked = True
                Else
                    p2 = Math.Max(p, sonic)
                    If p2 > p Then res.Choked = True
                    If seg = 1 Then pKnown = p2
                    vKnown = 1 / fluid.Split(p2, t).Density
                    lo = p2 : hi = 2 * p2 + 1
                    Do While HomResidual(fluid, g, t, resistance, p2, vKnown, hi, True) < 0
                        hi *= 2
                    Loop
                End If
                For it As Integer = 1 To 100
                    If hi - lo < 0.000000001 * hi Then Exit For
                    Dim mid As Double = (lo + hi) / 2
                    ' The residual rises with the inlet pressure and falls as the outlet rises.
                    If (HomResidual(fluid, g, t, resistance, If(downstream, p1, p2), vKnown, mid, Not downstream) > 0) = downstream Then lo = mid Else hi = mid
                Next
                If downstream Then p2 = (lo + hi) / 2 Else p1 = (lo + hi) / 2
                Dim v1 As Double = 1 / fluid.Split(p1, t).Density, v2 As Double = 1 / fluid.Split(p2, t).Density
                Dim acc As Double = g * g * (v2 - v1)
                res.Acceleration += acc
                res.Friction += ((p1 - p2) - acc) * res.FrictionFactor * geo.Length / geo.Diameter / n / (resistance + 1.0E-30)
                res.Fittings += ((p1 - p2) - acc) * k / n / (resistance + 1.0E-30)
                Dim elev As Double = 2 / (v1 + v2) * Gravity * geo.Elevation / n
                res.Elevation += elev
                p = If(downstream, p2 - elev, p1 + elev)
                sp = fluid.Split(Math.Max(p, 1.0), t)
            Next
            res.InletPressure = If(downstream, pKnown, p)
            res.OutletPressure = If(downstream, p, pKnown)
            Return res
        End Function

        ''' <summary>
        ''' p1 - p2 less the friction, fittings and acceleration loss of one segment between them,
        ''' one end known (pressure pKnown, mixture specific volume vKnown) and the other at
        ''' pOther; upstreamUnknown says which end pOther is.
        ''' </summary>
        Private Function HomResidual(ByVal fluid As FntTwoPhaseFluid, ByVal g As Double, ByVal t As Double, ByVal resistance As Double,
                                     ByVal pKnown As Double, ByVal vKnown As Double, ByVal pOther As Double, ByVal upstreamUnknown As Boolean) As Double
            Dim vOther As Double = 1 / fluid.Split(pOther, t).Density
            Dim p1 As Double = If(upstreamUnknown, pOther, pKnown), p2 As Double = If(upstreamUnknown, pKnown, pOther)
            Dim v1 As Double = If(upstreamUnknown, vOther, vKnown), v2 As Double = If(upstreamUnknown, vKnown, vOther)
            Return p1 - p2 - g * g * (resistance * (v1 + v2) / 4 + v2 - v1)
        End Function

        ''' <summary>
        ''' Static pressure change over a fitting of loss coefficient k between an inlet of
        ''' velocity vIn and an outlet of velocity vOut (m/s), density rho: the loss k on the
        ''' velocity head of vRef plus the velocity head change (Bernoulli). Positive = the inlet
        ''' static pressure is higher.
        ''' </summary>
        Public Function FittingStaticDrop(ByVal rho As Double, ByVal k As Double, ByVal vRef As Double, ByVal vIn As Double, ByVal vOut As Double) As Double
            Return k * 0.5 * rho * vRef * vRef + 0.5 * rho * (vOut * vOut - vIn * vIn)
        End Function

    End Module

#End Region

End Namespace
