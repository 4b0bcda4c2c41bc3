' Stand-in for FnetEngine (the Flarenet steady-state flare-header solver): the input records the
' framework fills and pushes into the engine. Written from the framework's calls in src/ only.
' They are Structures: several callers Dim them without New and then fill them in a With block.
' Values are in the case's Metric unit set; -32767 means "empty".
Option Strict Off
Option Explicit On

Namespace FnetEngine

#Region "Global data"

    ''' <summary>
    ''' Case-wide solver options (IPreferences is separate). Sent by FntSolver.SetInputData.
    ''' Flags are VB6-style Short 0/1 unless noted.
    ''' </summary>
    Public Structure FNetActXSolverInputData
        Public AmbientTemperature As Double
        ''' <summary>Tip outlet pressure when the scenario back pressure is -32767.</summary>
        Public AtmosphericPressure As Double
        Public WindSpeed As Double
        Public EnableHeatTransfer As Short
        Public RadiativeExternal As Short
        Public MaxSystemVelocity As Double
        Public UseKineticEnergy As Short
        Public IgnoreSepKineticEnergy As Short
        ''' <summary>0 InletPipeVelocity, 1 ZeroVelocity.</summary>
        Public KineticEnergyBasis As Integer
        Public CalculationMode As Integer
        Public FunctionalMode As Integer
        Public CalcIgnoredSources As Short
        Public MABPForInactiveValves As Short
        Public CheckChokedFlow As Short
        Public UseRatedFlow As Short
        Public UseRatedFlowForNodes As Short
        Public UseRatedFlowForInlet As Short
        ''' <summary>0 Total, 1 Static.</summary>
        Public WarnPressureBasis As Integer
        Public VLEMeth As Integer
        Public EnthalpyMethod As Integer
        Public VLESourceOutletTemp As Integer
        Public EnthalpySourceOutletTemp As Integer
        Public HorizontalCalcMethod As Integer
        Public InclinedCalcMethod As Integer
        Public VerticalCalcMethod As Integer
        Public Elements As Integer
        Public FrictionFactorMethod As Integer
        Public PayneCorrForBB As Integer
        Public WarnPresDropFailure As Short
        Public WarnHeatBalanceFailure As Short
        Public WarnPhysPropFailure As Short
        Public PressureTolProperty As Double
        Public PressureTolUnitOp As Double
        Public PressureTolLoop As Double
        Public LoopMassTolerance As Double
        Public PropIterationLimit As Integer
        Public LoopIterationLimit As Integer
        Public DamperProps As Double
        Public DamperLoops As Double
        Public LoopMethod As Integer
        Public StructuralAnalyser As Integer
        Public EchoLoops As Short
        Public KeepBad As Short
        Public UpdateEstimates As Integer
        Public IgnoreZeroLengthPipe As Integer
        Public InitialPressure As Double
        Public LengthMultiplier As Double
        Public IgnoreKEforVelInit As Integer
        Public IterationsInitVel As Integer
        Public EnableAIVCalculation As Boolean
        Public IsEnergyInstituteAIV As Boolean
        Public AIVMixedPhaseSourceOption As Integer
        Public AIVVaporFractionOption As Integer
        ''' <summary>Sent as the framework's internal value, not the Metric value.</summary>
        Public AIVVaporFractionLimit As Double
        Public AIVFlowBasis As Integer
    End Structure

    ''' <summary>
    ''' Preferences sent through IPreferences.SetInputData.
    ''' </summary>
    Public Structure FNetActXPrefInputData
        ''' <summary>0 carbon steel, 1 stainless steel.</summary>
        Public DefaultMaterial As Integer
        Public DefaultSsRoughness As Double
        Public DefaultCsRoughness As Double
        Public ShowTotalPressure As Integer
        Public ViewPhaseProperties As Short
        Public AutoFlashSources As Integer
        Public BadMillerK As Double
        Public MillerMode As Integer
    End Structure

    ''' <summary>
    ''' One pure component, sent through the component item's SetInputData.
    ''' </summary>
    Public Structure FNetActXComponentInputData
        ''' <summary>The framework's fluid type name ("HC", "Misc", ...).</summary>
        Public Type As String
        Public MolWt As Double
        Public StdDensity As Double
        Public Nbp As Double
        Public pcrit As Double
        Public Tcrit As Double
        Public Vcrit As Double
        Public Vchar As Double
        ''' <summary>Ideal-gas enthalpy coefficients Ha..Hf.</summary>
        Public Ha As Double
        Public Hb As Double
        Public Hc As Double
        Public Hd As Double
        Public He As Double
        Public Hf As Double
        Public S As Double
        Public Omega As Double
        Public OmegaSrk As Double
        Public WatsonK As Double
        Public ViscA As Double
        Public ViscB As Double
    End Structure

#End Region

#Region "Unit operation data"

    ''' <summary>
    ''' Pipe input, sent by IPipe.SetInputData. Diameters in mm, lengths in m.
    ''' </summary>
    Public Structure FNetActXPipeInputData
        Public Name As String
        Public Location As String
        Public Ignored As Short
        Public IsTailpipe As Integer
        Public Length As Double
        Public Elevation As Double
        Public Material As Integer
        Public Roughness As Double
        Public ThermalConductivity As Double
        Public NominalDiameter As String
        Public Schedule As String
        Public InternalDiameter As Double
        Public WallThickness As Double
        Public CustomAIVAttenuation As Double
        Public LengthMultiplier As Double
        Public FittingRoughness As Double
        Public FittingLossConstant As Double
        Public FittingLossMultiply As Double
        Public ExternalMedium As Integer
        Public AmbientTemperature As Double
        Public ExternalMediumVelocity As Double
        Public HeatTransferEnabled As Integer
        Public ExtRadiativeHTC As Integer
        Public Emissivity As Double
        Public ElementsForQ As Integer
        Public InsulationDescription As String
        Public InsulationThickness As Double
        Public InsulationThermCond As Double
        ''' <summary>Outlet temperature specification, -32767 = none.</summary>
        Public OutletTemperature As Double
        Public ExternalDuty As Double
        Public VLEMethodForPipe As Integer
        Public Horizontal As Integer
        Public Inclined As Integer
        Public Vertical As Integer
        Public Elements As Integer
        Public FrictionFactor As Integer
        Public PayneCorrForBB As Integer
        Public StaticHeadContribution As Integer
        Public DampingFactor As Double
        Public CannotTear As Integer
        Public Estimate As Double
        Public MaxStep As Double
        Public MaxFlow As Double
        Public MinFlow As Double
    End Structure

    ''' <summary>
    ''' Tee input. Angle is a code (0 = 30°, 1 = 45°, 2 = 60°, 3 = 90°), not an angle.
    ''' </summary>
    Public Structure FNetActXTeeInputData
        Public Name As String
        Public Location As String
        Public Ignored As Short
        Public Angle As Integer
        Public Body As Integer
        Public LossMethod As Integer
        Public MillerChartExtrapolate As Integer
        Public ConnectorIfIncomplete As Integer
        Public CustomAIVAttenuation As Double
        Public IsothermalPressureDrop As Integer
        Public SwageTwoPhase As Integer
        Public SwageMethod As Integer
        Public SwageCompTransition As Double
        Public SwageBodyDimension As Integer
    End Structure

    ''' <summary>
    ''' Connector (swage) input. Angle is in radians, or -32767.
    ''' </summary>
    Public Structure FNetActXConnectorInputData
        Public Name As String
        Public Location As String
        Public Ignored As Short
        Public Angle As Double
        Public Length As Double
        Public CustomAIVAttenuation As Double
        Public LossMethod As Integer
        Public Isothermal As Integer
        Public TwoPhase As Integer
        Public SwageMethod As Integer
        Public CompressibleTransition As Double
    End Structure

    ''' <summary>
    ''' Orifice plate input.
    ''' </summary>
    Public Structure FNetActXOrificeInputData
        Public Name As String
        Public Location As String
        Public Ignored As Short
        Public Diameter As Double
        Public UpstreamDiameterRatio As Double
        Public DownstreamDiameterRatio As Double
        Public CustomAIVAttenuation As Double
        Public LossMethod As Integer
        Public Isothermal As Integer
        Public SwageTwoPhase As Integer
        Public SwageMethod As Integer
        Public SwageCompressibleTrans As Double
    End Structure

    ''' <summary>
    ''' Flow bleed input: the offtake is Multiplier·flow + Offset, limited to Minimum..Maximum.
    ''' </summary>
    Public Structure FNetActXBleedInputData
        Public Name As String
        Public Location As String
        Public Ignored As Short
        Public OfftakeMultiplier As Double
        Public OfftakeOffset As Double
        Public OfftakeMaximum As Double
        Public OfftakeMinimum As Double
        Public BleedPressureDrop As Double
        Public CustomAIVAttenuation As Double
    End Structure

    ''' <summary>
    ''' Horizontal separator input.
    ''' </summary>
    Public Structure FNetActXHorSepInputData
        Public Name As String
        Public Location As String
        Public Ignored As Short
        Public Diameter As Double
        Public LiquidLevel As Double
        Public LossMethod As Integer
        Public Isothermal As Integer
        Public SwageTwoPhase As Integer
        Public SwageMethod As Integer
        Public SwageCompressibleTransition As Double
        Public BodyDimension As Integer
        Public NoVapCompBasis As Integer
        Public NoVapCompValues As Double()
    End Structure

    ''' <summary>
    ''' Vertical separator input.
    ''' </summary>
    Public Structure FNetActXVertSepInputData
        Public Name As String
        Public Location As String
        Public Ignored As Short
        Public Diameter As Double
        Public LossMethod As Integer
        Public Isothermal As Integer
        Public SwageTwoPhase As Integer
        Public SwageMethod As Integer
        Public SwageCompressibleTransition As Double
        Public NoVapCompBasis As Integer
        Public NoVapCompValues As Double()
    End Structure

    ''' <summary>
    ''' Flare tip input; the dP curves follow through ITip.
    ''' </summary>
    Public Structure FNetActXTipInputData
        Public Name As String
        Public Location As String
        Public Ignored As Short
        Public Diameter As Double
        Public UseCurves As Short
        Public LossCoefficient As Double
        ''' <summary>0 total pressure, 1 static pressure.</summary>
        Public CoefficientBasis As Integer
        Public Isothermal As Integer
        Public ReferenceTemp As Double
        Public ExtrapolatePressureCorrect As Short
        Public ExtrapolateMolWt As Short
        Public ExtrapolateFlow As Short
    End Structure

#End Region

#Region "Source data"

    ''' <summary>
    ''' One inlet-line segment of a valve, upstream to valve.
    ''' </summary>
    Public Structure FnetActXInletPipeData
        Public PipeElevation As Double
        Public PipeIntDiameter As Double
        Public PipeFittingLossMult As Double
        Public PipeFittingLossOff As Double
        Public PipeLength As Double
        Public PipeMaterial As Integer
        Public PipeNominalDiameter As String
        Public PipeSchedule As String
        Public PipeRoughness As Double
    End Structure

    ''' <summary>
    ''' Relief valve data, first argument of IReliefValve.SetInputData.
    ''' </summary>
    Public Structure FNetActXReliefVlvInputData
        Public Name As String
        Public Location As String
        Public FlangeDiameter As Double
        Public MAWP As Double
        Public MechanicalPressure As Double
        ''' <summary>API orifice letter ("D", "1B"), or "".</summary>
        Public Orifice As String
        Public ValveCount As Integer
        Public ValveType As Integer
        Public CustomAIVAttenuation As Double
        Public InletPipesCount As Integer
        Public InletPipes As FnetActXInletPipeData()
        Public UseIsenTropic As Integer
    End Structure

    ''' <summary>
    ''' Control valve data, first argument of IControlValve.SetInputData.
    ''' </summary>
    Public Structure FNetActXControlVlvInputData
        Public Name As String
        Public Location As String
        Public FlangeDiameter As Double
        Public CustomAIVAttenuation As Double
        Public InletPipesCount As Integer
        Public InletPipes As FnetActXInletPipeData()
    End Structure

    ''' <summary>
    ''' Source (scenario) data of a relief or control valve, second argument of its SetInputData.
    ''' CompValues has one entry per component, in the order the components were added.
    ''' </summary>
    Public Structure FNetActXSourceInputData
        Public Ignored As Short
        ''' <summary>0 molecular weight only, 1 mole fractions, 2 mass fractions.</summary>
        Public CompBasis As Integer
        Public CompValues As Double()
        Public Contingency As Integer
        Public HemCd As Double
        Public HemCdLiq As Double
        Public Kb As Double
        Public VLEMeth As Integer
        Public LossMethod As Integer
        Public IsothermalPressDrop As Integer
        Public TwoPhaseCorrection As Integer
        Public SwageMethod As Integer
        Public CompressibleTransition As Double
        Public MABP As Double
        Public MassFlow As Double
        ''' <summary>Starting estimate of the outlet temperature the engine works out; -32767 = none.</summary>
        Public OutTemperatureSpec As Double
        Public RatedMassFlow As Double
        ''' <summary>Pressure at the upstream end of the inlet line.</summary>
        Public ReliefPressure As Double
        Public SizingBackPressure As Double
        Public SizingMethod As Integer
        Public TemperatureSpec As Double
        Public TemperatureSpecType As Integer
        Public RuptureDisk As Boolean
        Public HdrVapFraction As Double
        Public HdrVapMolWt As Double
        Public IsenTropicEfficiency As Double
        Public IsChoked As Boolean
    End Structure

#End Region

End Namespace
