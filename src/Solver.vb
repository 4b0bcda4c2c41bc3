' Holds the calculation options of a pipe-network case as registered SimVars and drives the solver
' engine through rating, Design-based sizing, inlet-line and dynamic runs. Most property setters
' store a value straight into its SimVar or drop values outside an accepted set. A few setters
' have side effects: VLE, Enthalpy, SolverEngine and AIVScreeningSelection recalculate sources,
' call into the case, swap the engine or drop a cached screen. SensibleToStart and SanityCheck
' inspect the application's unit operations, scenarios and components and report what blocks or
' weakens a calculation. The rating and sizing runs set m_IsRunning, solve, and in Finally tidy
' the engine, post the done status through uiContext when one exists and clear the flag; Abort
' sets bAbort so their handlers can tell a stop from a failure.
Imports System.Threading
Imports FlarenetFramework.SolverEngine
Imports FlarenetFramework.DequeIO
Imports BelneLia.CoSimulation
Imports FlarenetSSUnitOp
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.VisualBasic.CompilerServices
Imports FlarenetDynamicSolver
Imports FlarenetFramework.NetworkSolver
Imports FlarenetFramework.NetworkSolver.Sizing
Imports FlarenetFramework.SolverEngine.InletLine
Imports FlarenetFramework.SolverEngine.Sizing
<Serializable()> _
Partial Public Class Solver
    Inherits BaseObject

#Region "Members"
    ''' <summary>
    ''' Posts status updates and scenario changes to the thread that created the solver. It is
    ''' Nothing when the solver was created on a thread without a synchronization context; the
    ''' callers then run the update directly.
    ''' </summary>
    Public uiContext As SynchronizationContext = System.Threading.SynchronizationContext.Current

    ''' <summary>
    ''' Set True at the start of each run method and cleared in their Finally blocks, by Abort, and
    ''' by StopDynamics when the stop succeeds. ResetDynamics returns at once while it is True, and
    ''' IsRunning exposes it to callers.
    ''' </summary>
    Private m_IsRunning As Boolean
    ''' <summary>
    ''' Reset to False when a run starts and set by Abort. The handlers of the rating, sizing and
    ''' ResetDynamics runs read it to treat an exception as a user stop, restoring state quietly
    ''' instead of logging a solver failure.
    ''' </summary>
    Private bAbort As Boolean
    ''' <summary>
    ''' The run methods in this class write only hasError here, and only from their exception
    ''' handlers. Any other value comes in through the SimulationStatus setter.
    ''' </summary>
    Private m_SimulationStatus As Common.en_EngineStatus
    ''' <summary>
    ''' Engine used by every run, by DataEcho and by ClearEngine, so it has to be set, through
    ''' Engine or CheckSolverEngine, before any of them is called. Dynamic and inlet-line runs cast
    ''' it to their extra interfaces and report an unsupported-engine error when the cast fails.
    ''' </summary>
    Private m_Engine As ISolverEngine
    ''' <summary>
    ''' Created in New and restored by the serialization constructor; if neither happened, Dynamic
    ''' builds one on first use. GetObjectData writes it under the key DynamicSolver.
    ''' </summary>
    Private m_DynSolver As DynamicSolver
    ''' <summary>
    ''' Cache behind AIVScreen. It is built on first read from the selection and limits in force at
    ''' that moment. It stays until ResetAIVScreen or a changed AIVScreeningSelection sets it back
    ''' to Nothing.
    ''' </summary>
    Private m_AIVScreen As IAIVScreen
    ''' <summary>
    ''' Curve handed to the CurveUser screen and serialized separately under CustomAIVCurve. VB runs
    ''' field initializers in both constructors after the base call, so a stored case without that
    ''' entry still gets an empty curve rather than Nothing.
    ''' </summary>
    Private m_CustomAIVCurve As New AIVCurve()
    ''' <summary>
    ''' Current scenario remembered by RunRatingForSelectedScenarios so it can be made current again
    ''' after the loop or after an abort. ResetDynamics and RunInletLineRating declare locals with
    ''' the same name and leave this field alone.
    ''' </summary>
    Private defaultScenario As Scenario

    ''' <summary>
    ''' Each of these SimVars is created and registered by name in InitializeSimVars, and several
    ''' get different starting values in New. Properties either return the SimVar itself, for
    ''' measured values with units, or unwrap and store its Value.
    ''' </summary>
    Private m_AmbientTemperature As DoubleSimVar
    Private m_AtmosphericPressure As DoubleSimVar
    Private m_CheckChoke As BooleanSimVar
    Private m_Choke As IntegerSimVar
    Private m_HeatTransfer As BooleanSimVar
    Private m_ExternalRadiation As BooleanSimVar
    Private m_CalculationMode As EnumSimVar(Of Common.en_CalculationMode)
    Private m_RatedFlow As BooleanSimVar
    Private m_RatedFlowNodes As BooleanSimVar
    Private m_RatedFlowTailPipe As BooleanSimVar
    Private m_WindSpeed As DoubleSimVar
    Private m_UseKineticEnergy As BooleanSimVar
    Private m_IgnoreSepKineticEnergy As BooleanSimVar
    Private m_KineticEnergyBasis As EnumSimVar(Of Common.en_KineticEnergyBasis)
    Private m_IgnoreKEforVelInit As EnumSimVar(Of Common.en_YesNo)
    Private m_CalcIgnoredSources As BooleanSimVar
    Private m_MabpForInactiveValves As BooleanSimVar
    Private m_IgnoreSourceSizeChangeWhenSizing As BooleanSimVar
    Private m_MaximumSystemVelocity As DoubleSimVar
    ''' <summary>
    ''' Scope used throughout: AllScenarios, SelectedScenarios (the scenarios with CalculateMe set)
    ''' or, in the remaining branches, the current scenario. SanityCheck checks over this scope, and
    ''' SetScenariosDirtyStatusAfterSolved clears Dirty over it.
    ''' </summary>
    Private m_AllScenarios As EnumSimVar(Of Common.en_CalculateScenarios)
    Private m_VLE As EnumSimVar(Of Solver.en_OptionsVLE)
    Private m_Enthalpy As EnumSimVar(Of Solver.en_OptionsEnthalpy)
    Private m_VleSourceOutletTemp As EnumSimVar(Of Solver.en_OutletTempVLE)
    Private m_EnthalpySourceOutletTemp As EnumSimVar(Of Solver.en_OutletTempEnthalpy)
    Private m_Horizontal As EnumSimVar(Of Solver.en_OptionsHorizontalPres)
    Private m_Inclined As EnumSimVar(Of Solver.en_OptionsInclinedPres)
    Private m_Vertical As EnumSimVar(Of Solver.en_OptionsVerticalPres)
    Private m_Elements As IntegerSimVar
    Private m_FrictionFactor As EnumSimVar(Of Solver.en_OptionsFFactor)
    Private m_HoldUpCorrForBBPresDrop As EnumSimVar(Of Solver.en_OptionsBBLiquidHoldup)
    Private m_UsePipeRoughnessForFitting As EnumSimVar(Of Common.en_YesNo)
    Private m_RoughnessForFitting As DoubleSimVar
    Private m_NonflashingLiquidMethod As EnumSimVar(Of Common.en_PSVRatingMethod)
    Private m_FlashingLiquidMethod As EnumSimVar(Of Common.en_PSVRatingMethod)
    Private m_TwoPhaseMethod As EnumSimVar(Of Common.en_PSVRatingMethod)
    Private m_SteamMethod As EnumSimVar(Of Common.en_PSVRatingMethod)
    Private m_SteamLimitTemperature As DoubleSimVar
    Private m_VaporMethod As EnumSimVar(Of Common.en_PSVRatingMethod)
    Private m_VaporZLowerLimit As DoubleSimVar
    Private m_VaporZUpperLimit As DoubleSimVar
    Private m_WarnMachForSizing As BooleanSimVar
    Private m_WarnVelocityForSizing As BooleanSimVar
    Private m_WarnRhoV2ForSizing As BooleanSimVar
    Private m_WarnNoiseForSizing As BooleanSimVar
    Private m_WarnIceFormForSizing As BooleanSimVar
    Private m_WarnBPForSizing As BooleanSimVar
    Private m_WarnChokeForSizing As BooleanSimVar
    Private m_WarnSlugForSizing As BooleanSimVar
    Private m_WarnTempForSizing As BooleanSimVar
    Private m_WarnPressureBasis As EnumSimVar(Of Common.en_KBasis)
    Private m_WarnPhysPropFailure As BooleanSimVar
    Private m_WarnHeatBalanceFailure As BooleanSimVar
    Private m_WarnChokePresFailure As BooleanSimVar
    Private m_WarnPresDropFailure As BooleanSimVar
    Private m_WarnLiqWithVapMethodFailure As BooleanSimVar
    Private m_WarnCorrRangeFailure As BooleanSimVar
    Private m_WarnInitWhileSizing As BooleanSimVar
    Private m_WarnSizeChangeWhileSizing As BooleanSimVar
    Private m_WarnLimitReachedWhileSizing As BooleanSimVar
    Private m_PresTolProperties As DoubleSimVar
    Private m_PresTolUnitOp As DoubleSimVar
    Private m_PresTolLoop As DoubleSimVar
    Private m_MassTolLoop As DoubleSimVar
    Private m_IterationsProperties As IntegerSimVar
    Private m_IterationsLoop As IntegerSimVar
    Private m_IterationsInitVel As IntegerSimVar
    Private m_DamperProperties As DoubleSimVar
    Private m_DamperLoop As DoubleSimVar
    Private m_LoopMethod As EnumSimVar(Of Common.en_LoopMethod)
    Private m_LoopAnalyser As EnumSimVar(Of Common.en_LoopAnalyser)
    Private m_EchoLoops As BooleanSimVar
    Private m_KeepBad As BooleanSimVar
    Private m_UpdateEstimates As EnumSimVar(Of Common.en_UpdateEstimates)
    ' Registered as "IgnoreZeroLengthPipes".
    Private m_ZeroLengthPipes As EnumSimVar(Of Solver.en_ZeroLengthPipes)
    Private m_InitalPressure As DoubleSimVar
    Private m_LengthMultiplier As DoubleSimVar
    Private m_InitPhaseMethodForSizing As EnumSimVar(Of Common.en_PhaseMethod)
    Private m_CarbonMinTemp As DoubleSimVar
    Private m_CarbonMaxTemp As DoubleSimVar
    Private m_StainlessMinTemp As DoubleSimVar
    Private m_StainlessMaxTemp As DoubleSimVar
    Private m_InletFlowCheck As DoubleSimVar
    Private m_GaugeInletCheck As BooleanSimVar
    ''' <summary>
    ''' Integer flag read as a Boolean through IgnoreInletAsBool, where only 0 is False. Its
    ''' registered default is 1.
    ''' </summary>
    Private m_IgnoreInlet As IntegerSimVar
    ''' <summary>
    ''' OnDeserialization sets these two back to False and "40" on every load, so values stored with
    ''' a case do not survive loading.
    ''' </summary>
    Private m_DesignOption As BooleanSimVar
    Private m_DesignSchedule As StringSimVar
    ' Registered as "SolverEngine".
    Private m_SolverEngineOption As EnumSimVar(Of Common.en_SolverOption)
    'aiv
    Private m_DoAIVScreening As BooleanSimVar
    ''' <summary>
    ''' Changing it through AIVScreeningSelection drops the cached screen. AIVFixedLimit,
    ''' PublishedAIVCurve and the custom curve are read only when the screen is next built, so
    ''' changing them alone leaves the cached screen as it was.
    ''' </summary>
    Private m_AIVScreeningSelection As EnumSimVar(Of Common.en_AIVScreeningSelection)
    Private m_AIVFixedLimit As DoubleSimVar
    Private m_PublishedAIVCurve As EnumSimVar(Of Common.en_AIVPublishedCurve)
    Private m_AIVMixedPhaseOption As EnumSimVar(Of Common.en_AIVMixedPhaseOption)
    Private m_AIVVaporFractionOption As EnumSimVar(Of Common.en_AIVVaporFractionOption)
    Private m_AIVVaporFractionLimit As DoubleSimVar
    Private m_AIVFlowBasis As EnumSimVar(Of Common.en_AIVFlowBasis)
#End Region

#Region "Option Enums"
    ''' <summary>
    ''' VLE method of the case. The values are the engine codes, the same numbers as
    ''' Common.en_VLEMethod without ModelDefault, so a source's method casts to this enum.
    ''' </summary>
    Public Enum en_OptionsVLE
        CompressibleGas = 0
        PengRobinson = 1
        SoaveRedlichKwong = 2
        VaporPressure = 3
    End Enum

    ''' <summary>
    ''' Enthalpy method of the case. IdealGas, PengRobinson and SoaveRedlichKwong keep the numbers
    ''' of Common.en_EnthalpyMethod (3 is LeeKesler there and is left free here), and
    ''' Use_ModelDefault is its ModelDefault (-1). The property-package mapping translates the
    ''' values to its own codes.
    ''' </summary>
    Public Enum en_OptionsEnthalpy
        Use_ModelDefault = -1
        IdealGas = 0
        PengRobinson = 1
        SoaveRedlichKwong = 2
        CompressibleGas = 4
        Leung = 5
        IsentropicFlash = 6
    End Enum

    ''' <summary>
    ''' Method used for the source outlet temperature. Old cases without the setting read 1.
    ''' </summary>
    Public Enum en_OutletTempVLE
        PengRobinson = 1
    End Enum

    ''' <summary>
    ''' Enthalpy method used for the source outlet temperature. Old cases without the setting read
    ''' 1.
    ''' </summary>
    Public Enum en_OutletTempEnthalpy
        PengRobinson = 1
    End Enum

    ''' <summary>
    ''' Pressure-drop methods. The values are those of Common.en_HorizontalPressureMethod, so a
    ''' unit operation's -1 (use the solver setting) is replaced by the solver value unchanged.
    ''' </summary>
    Public Enum en_OptionsHorizontalPres
        IsothermalGas = 0
        AdiabaticGas = 1
        BeggsAndBrill = 2
        Dukler = 3
        ''' <summary>
        ''' The number 4 is not used here; of the three pressure-drop enums, only the vertical one
        ''' has a member with that value.
        ''' </summary>
        LockhartMartinelli = 5
        BeggsAndBrill_NoAcc = 6
        BeggsAndBrill_Homog = 7
        DuklerAGAHead = 8
    End Enum

    ''' <summary>
    ''' Same members and numbers as the horizontal enum, plus Orkisewski = 4, which only this list
    ''' has.
    ''' </summary>
    Public Enum en_OptionsVerticalPres
        IsothermalGas = 0
        AdiabaticGas = 1
        BeggsAndBrill = 2
        Dukler = 3
        Orkisewski = 4
        LockhartMartinelli = 5
        BeggsAndBrill_NoAcc = 6
        BeggsAndBrill_Homog = 7
        DuklerAGAHead = 8
    End Enum

    ''' <summary>
    ''' Same members and numbers as en_OptionsHorizontalPres, so the three orientations can be
    ''' handled with one set of codes apart from the vertical extra.
    ''' </summary>
    Public Enum en_OptionsInclinedPres
        IsothermalGas = 0
        AdiabaticGas = 1
        BeggsAndBrill = 2
        Dukler = 3
        LockhartMartinelli = 5
        BeggsAndBrill_NoAcc = 6
        BeggsAndBrill_Homog = 7
        DuklerAGAHead = 8
    End Enum

    ''' <summary>
    ''' Values as Common.en_FrictionFactor.
    ''' </summary>
    Public Enum en_OptionsFFactor
        Round = 0
        Chen = 1
    End Enum

    ''' <summary>
    ''' Values as Common.en_BBLiquidHoldup.
    ''' </summary>
    Public Enum en_OptionsBBLiquidHoldup
        Original = 0
        Payne = 1
    End Enum

    ''' <summary>
    ''' Passed to the engine as its IgnoreZeroLengthPipe flag; 0 keeps zero-length pipes in the
    ''' network.
    ''' </summary>
    Public Enum en_ZeroLengthPipes
        IncludeInNetwork = 0
    End Enum
#End Region

    ''' <summary>
    ''' Shared, so one handler list serves every Solver instance and subscribers stay attached
    ''' whichever solver raises it. UpdateDynamicData raises it with no arguments, leaving handlers
    ''' to read the data themselves.
    ''' </summary>
    Public Shared Event DynamicDataUpdated()

    ''' <summary>
    ''' Measured values are returned as the DoubleSimVar itself so callers can use its unit handling
    ''' and InternalValue. Plain flags and enums further on are unwrapped to Value instead.
    ''' </summary>
    Public ReadOnly Property AtmosphericPressure() As DoubleSimVar
        Get
            Return m_AtmosphericPressure
        End Get
    End Property

    Public ReadOnly Property AmbientTemperature() As DoubleSimVar
        Get
            Return m_AmbientTemperature
        End Get
    End Property

    Public Property CheckChoke() As Boolean
        Get
            Return m_CheckChoke.Value
        End Get
        Set(ByVal Value As Boolean)
            m_CheckChoke.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Registered with -32767.0 as its default. DataEcho leaves it out when listing the options.
    ''' </summary>
    Public Property Choke() As Integer
        Get
            Return m_Choke.Value
        End Get
        Set(ByVal Value As Integer)
            m_Choke.Value = Value
        End Set
    End Property

    Public Property HeatTransfer() As Boolean
        Get
            Return m_HeatTransfer.Value
        End Get
        Set(ByVal Value As Boolean)
            m_HeatTransfer.Value = Value
        End Set
    End Property

    Public Property ExternalRadiation() As Boolean
        Get
            Return m_ExternalRadiation.Value
        End Get
        Set(ByVal Value As Boolean)
            m_ExternalRadiation.Value = Value
        End Set
    End Property

    Public Property CalculationMode() As Common.en_CalculationMode
        Get
            Return m_CalculationMode.Value
        End Get
        Set(ByVal Value As Common.en_CalculationMode)
            m_CalculationMode.Value = Value
        End Set
    End Property

    Public Property RatedFlow() As Boolean
        Get
            Return m_RatedFlow.Value
        End Get
        Set(ByVal Value As Boolean)
            m_RatedFlow.Value = Value
        End Set
    End Property

    Public Property RatedFlowNodes() As Boolean
        Get
            Return m_RatedFlowNodes.Value
        End Get
        Set(ByVal Value As Boolean)
            m_RatedFlowNodes.Value = Value
        End Set
    End Property

    Public Property RatedFlowTailPipe() As Boolean
        Get
            Return m_RatedFlowTailPipe.Value
        End Get
        Set(ByVal Value As Boolean)
            m_RatedFlowTailPipe.Value = Value
        End Set
    End Property

    Public ReadOnly Property WindSpeed() As DoubleSimVar
        Get
            Return m_WindSpeed
        End Get
    End Property

    Public Property UseKineticEnergy() As Boolean
        Get
            Return m_UseKineticEnergy.Value
        End Get
        Set(ByVal Value As Boolean)
            m_UseKineticEnergy.Value = Value
        End Set
    End Property

    Public Property IgnoreSepKineticEnergy() As Boolean
        Get
            Return m_IgnoreSepKineticEnergy.Value
        End Get
        Set(ByVal Value As Boolean)
            m_IgnoreSepKineticEnergy.Value = Value
        End Set
    End Property


    Public Property KineticEnergyBasis() As Common.en_KineticEnergyBasis
        Get
            Return m_KineticEnergyBasis.Value
        End Get
        Set(ByVal Value As Common.en_KineticEnergyBasis)
            m_KineticEnergyBasis.Value = Value
        End Set
    End Property

    Public Property IgnoreKEforVelInit() As Common.en_YesNo
        Get
            Return m_IgnoreKEforVelInit.Value
        End Get
        Set(ByVal Value As Common.en_YesNo)
            m_IgnoreKEforVelInit.Value = Value
        End Set
    End Property

    Public Property CalcIgnoredSources() As Boolean
        Get
            Return m_CalcIgnoredSources.Value
        End Get
        Set(value As Boolean)
            m_CalcIgnoredSources.Value = value
        End Set
    End Property

    Public Property MabpForInactiveValves() As Boolean
        Get
            Return m_MabpForInactiveValves.Value
        End Get
        Set(value As Boolean)
            m_MabpForInactiveValves.Value = value
        End Set
    End Property

    Public Property IgnoreSourceSizeChangeWhenSizing() As Boolean
        Get
            Return m_IgnoreSourceSizeChangeWhenSizing.Value
        End Get
        Set(value As Boolean)
            m_IgnoreSourceSizeChangeWhenSizing.Value = value
        End Set
    End Property

    Public ReadOnly Property MaximumSystemVelocity() As DoubleSimVar
        Get
            Return m_MaximumSystemVelocity
        End Get
    End Property

    Public Property AllScenarios() As Common.en_CalculateScenarios
        Get
            Return m_AllScenarios.Value
        End Get
        Set(ByVal Value As Common.en_CalculateScenarios)
            m_AllScenarios.Value = Value
        End Set
    End Property

    Public Property VLE() As Solver.en_OptionsVLE
        Get
            Return m_VLE.Value
        End Get
        Set(ByVal Value As Solver.en_OptionsVLE)

            ' Assigning the current method returns at once, so it neither resets Enthalpy nor
            ' recalculates any source.
            If m_VLE.Value <> Value Then
                m_VLE.Value = Value
                'If vle is gas model and Enthalpy is not thermodynamic model then set Enthalpy to ideal gas.
                If (Value = en_OptionsVLE.CompressibleGas) And (Me.Enthalpy <> en_OptionsEnthalpy.IdealGas) Then
                    Me.Enthalpy = en_OptionsEnthalpy.IdealGas
                End If
                ' Every source of every scenario in the case is recalculated, so the setter needs
                ' a current case and its cost grows with scenarios times sources. Example: 4
                ' scenarios with 25 sources each give 100 Calculate calls.
                For Each scen As Scenario In FlarenetApplication.Instance.CurrentCase.GetScenarios()
                    For Each SourceData As SourceData In scen.SourceData
                        SourceData.Calculate(True, True, False)
                    Next
                Next
            End If
        End Set
    End Property

    Public Property Enthalpy() As Solver.en_OptionsEnthalpy
        Get
            Return m_Enthalpy.Value
        End Get
        Set(value As Solver.en_OptionsEnthalpy)
            ' An unchanged value returns without side effects, and a change calls the case's
            ' FixUpInconsistentVLEMEthod with False. FlashingLiquidMethod and TwoPhaseMethod
            ' accept HEM only while Enthalpy is not IdealGas, and changing Enthalpy later does not
            ' revisit them.
            If m_Enthalpy.Value <> value Then
                m_Enthalpy.Value = value
                FlarenetApplication.Instance.CurrentCase.FixUpInconsistentVLEMEthod(False)
            End If
        End Set
    End Property

    Public Property VleSourceOutletTemp() As en_OutletTempVLE
        Get
            Return m_VleSourceOutletTemp.Value
        End Get
        Set(value As Solver.en_OutletTempVLE)
            m_VleSourceOutletTemp.Value = value
        End Set
    End Property

    Public Property EnthalpySourceOutletTemp() As en_OutletTempEnthalpy
        Get
            Return m_EnthalpySourceOutletTemp.Value
        End Get
        Set(value As Solver.en_OutletTempEnthalpy)
            m_EnthalpySourceOutletTemp.Value = value
        End Set
    End Property

    Public Property Horizontal() As Solver.en_OptionsHorizontalPres
        Get
            Return m_Horizontal.Value
        End Get
        Set(ByVal Value As Solver.en_OptionsHorizontalPres)
            m_Horizontal.Value = Value
        End Set
    End Property

    Public Property Inclined() As Solver.en_OptionsInclinedPres
        Get
            Return m_Inclined.Value
        End Get
        Set(ByVal Value As Solver.en_OptionsInclinedPres)
            m_Inclined.Value = Value
        End Set
    End Property

    Public Property Vertical() As Solver.en_OptionsVerticalPres
        Get
            Return m_Vertical.Value
        End Get
        Set(ByVal Value As Solver.en_OptionsVerticalPres)
            m_Vertical.Value = Value
        End Set
    End Property

    Public Property Elements() As Integer
        Get
            Return m_Elements.Value
        End Get
        Set(ByVal Value As Integer)
            m_Elements.Value = Value
        End Set
    End Property

    Public Property FrictionFactor() As Solver.en_OptionsFFactor
        Get
            Return m_FrictionFactor.Value
        End Get
        Set(ByVal Value As Solver.en_OptionsFFactor)
            m_FrictionFactor.Value = Value
        End Set
    End Property

    Public Property HoldUpCorrForBBPresDrop() As Solver.en_OptionsBBLiquidHoldup
        Get
            Return m_HoldUpCorrForBBPresDrop.Value
        End Get
        Set(ByVal Value As Solver.en_OptionsBBLiquidHoldup)
            m_HoldUpCorrForBBPresDrop.Value = Value
        End Set
    End Property

    Public Property UsePipeRoughnessForFitting() As Common.en_YesNo
        Get
            Return m_UsePipeRoughnessForFitting.Value
        End Get
        Set(ByVal Value As Common.en_YesNo)
            m_UsePipeRoughnessForFitting.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the SimVar object rather than its value, so a reference fetched earlier
    ''' keeps pointing at the old object. InitalPressure below behaves the same way.
    ''' </summary>
    Public Property RoughnessForFitting() As DoubleSimVar
        Get
            Return m_RoughnessForFitting
        End Get
        Set(ByVal Value As DoubleSimVar)
            m_RoughnessForFitting = Value
        End Set
    End Property

    Public Property NonflashingLiquidMethod() As Common.en_PSVRatingMethod
        Get
            Return m_NonflashingLiquidMethod.Value
        End Get
        Set(ByVal Value As Common.en_PSVRatingMethod)
            ' Values outside the three accepted ones are dropped without error, keeping the
            ' previous method. The accepted set is the one DefaultLiquidMethods returns.
            If Value = Common.en_PSVRatingMethod.APILiquidCertified OrElse Value = Common.en_PSVRatingMethod.APILiquidNonCertified OrElse Value = Common.en_PSVRatingMethod.HEM Then
                m_NonflashingLiquidMethod.Value = Value
            End If
        End Set
    End Property

    Public Property FlashingLiquidMethod() As Common.en_PSVRatingMethod
        Get
            Return m_FlashingLiquidMethod.Value
        End Get
        Set(ByVal Value As Common.en_PSVRatingMethod)
            ' APIOmega is always stored, and HEM only while Enthalpy is not IdealGas; any other
            ' value is ignored. Example: with Enthalpy IdealGas, assigning HEM leaves the previous
            ' method in place.
            If Value = Common.en_PSVRatingMethod.APIOmega Then m_FlashingLiquidMethod.Value = Value : Exit Property
            If Value = Common.en_PSVRatingMethod.HEM AndAlso Me.Enthalpy <> en_OptionsEnthalpy.IdealGas Then m_FlashingLiquidMethod.Value = Value
        End Set
    End Property

    Public Property TwoPhaseMethod() As Common.en_PSVRatingMethod
        Get
            Return m_TwoPhaseMethod.Value
        End Get
        Set(ByVal Value As Common.en_PSVRatingMethod)
            ' Same filter as FlashingLiquidMethod: APIOmega always, HEM only with a non-IdealGas
            ' Enthalpy, everything else dropped.
            If Value = Common.en_PSVRatingMethod.APIOmega Then m_TwoPhaseMethod.Value = Value : Exit Property
            If Value = Common.en_PSVRatingMethod.HEM AndAlso Me.Enthalpy <> en_OptionsEnthalpy.IdealGas Then m_TwoPhaseMethod.Value = Value
        End Set
    End Property

    Public Property SteamMethod() As Common.en_PSVRatingMethod
        Get
            Return m_SteamMethod.Value
        End Get
        Set(ByVal Value As Common.en_PSVRatingMethod)
            ' Accepts the three members listed in DefaultSteamMethods and silently ignores any
            ' other value.
            If Value = Common.en_PSVRatingMethod.APISteam OrElse Value = Common.en_PSVRatingMethod.APIVapor OrElse Value = Common.en_PSVRatingMethod.HEM Then
                m_SteamMethod.Value = Value
            End If
        End Set
    End Property

    Public ReadOnly Property SteamLimitTemperature() As DoubleSimVar
        Get
            Return m_SteamLimitTemperature
        End Get
    End Property

    Public Property VaporMethod() As Common.en_PSVRatingMethod
        Get
            Return m_VaporMethod.Value
        End Get
        Set(ByVal Value As Common.en_PSVRatingMethod)
            ' Accepts only the two members listed in DefaultVaporMethods; other values leave the
            ' stored method unchanged.
            If Value = Common.en_PSVRatingMethod.APIVapor OrElse Value = Common.en_PSVRatingMethod.HEM Then
                m_VaporMethod.Value = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Registered with 0.8 as default, and the upper limit below with 1.1.
    ''' </summary>
    Public ReadOnly Property VaporZLowerLimit() As DoubleSimVar
        Get
            Return m_VaporZLowerLimit
        End Get
    End Property

    Public ReadOnly Property VaporZUpperLimit() As DoubleSimVar
        Get
            Return m_VaporZUpperLimit
        End Get
    End Property

    Public Property WarnMachForSizing() As Boolean
        Get
            Return m_WarnMachForSizing.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnMachForSizing.Value = Value
        End Set
    End Property

    Public Property WarnVelocityForSizing() As Boolean
        Get
            Return m_WarnVelocityForSizing.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnVelocityForSizing.Value = Value
        End Set
    End Property

    Public Property WarnRhoV2ForSizing() As Boolean
        Get
            Return m_WarnRhoV2ForSizing.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnRhoV2ForSizing.Value = Value
        End Set
    End Property

    Public Property WarnNoiseForSizing() As Boolean
        Get
            Return m_WarnNoiseForSizing.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnNoiseForSizing.Value = Value
        End Set
    End Property

    Public Property WarnIceFormForSizing() As Boolean
        Get
            Return m_WarnIceFormForSizing.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnIceFormForSizing.Value = Value
        End Set
    End Property

    Public Property WarnBPForSizing() As Boolean
        Get
            Return m_WarnBPForSizing.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnBPForSizing.Value = Value
        End Set
    End Property

    Public Property WarnChokeForSizing() As Boolean
        Get
            Return m_WarnChokeForSizing.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnChokeForSizing.Value = Value
        End Set
    End Property

    Public Property WarnSlugForSizing() As Boolean
        Get
            Return m_WarnSlugForSizing.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnSlugForSizing.Value = Value
        End Set
    End Property

    Public Property WarnTempForSizing() As Boolean
        Get
            Return m_WarnTempForSizing.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnTempForSizing.Value = Value
        End Set
    End Property

    Public Property WarnPressureBasis() As Common.en_KBasis
        Get
            Return m_WarnPressureBasis.Value
        End Get
        Set(ByVal Value As Common.en_KBasis)
            m_WarnPressureBasis.Value = Value
        End Set
    End Property

    Public Property WarnPhysPropFailure() As Boolean
        Get
            Return m_WarnPhysPropFailure.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnPhysPropFailure.Value = Value
        End Set
    End Property

    Public Property WarnHeatBalanceFailure() As Boolean
        Get
            Return m_WarnHeatBalanceFailure.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnHeatBalanceFailure.Value = Value
        End Set
    End Property

    Public Property WarnChokePresFailure() As Boolean
        Get
            Return m_WarnChokePresFailure.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnChokePresFailure.Value = Value
        End Set
    End Property

    Public Property WarnPresDropFailure() As Boolean
        Get
            Return m_WarnPresDropFailure.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnPresDropFailure.Value = Value
        End Set
    End Property

    Public Property WarnLiqWithVapMethodFailure() As Boolean
        Get
            Return m_WarnLiqWithVapMethodFailure.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnLiqWithVapMethodFailure.Value = Value
        End Set
    End Property

    Public Property WarnCorrRangeFailure() As Boolean
        Get
            Return m_WarnCorrRangeFailure.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnCorrRangeFailure.Value = Value
        End Set
    End Property

    Public Property WarnInitWhileSizing() As Boolean
        Get
            Return m_WarnInitWhileSizing.Value
        End Get
        Set(ByVal Value As Boolean)
            m_WarnInitWhileSizing.Value = Value
        End Set
    End Property

    Public Property WarnSizeChangeWhileSizing() As Boolean
        Get
            Return m_WarnSizeChangeWhileSizing.Value
        End Get
        Set(value As Boolean)
            m_WarnSizeChangeWhileSizing.Value = value
        End Set
    End Property

    Public Property WarnLimitReachedWhileSizing() As Boolean
        Get
            Return m_WarnLimitReachedWhileSizing.Value
        End Get
        Set(value As Boolean)
            m_WarnLimitReachedWhileSizing.Value = value
        End Set
    End Property

    Public Property SolverEngine() As Common.en_SolverOption
        Get
            Return m_SolverEngineOption.Value
        End Get
        Set(value As Common.en_SolverOption)
            ' There is no equality test, so every assignment, even of the current option, runs
            ' CheckSolverEngine. With the Fnet option, that resets the property source to Native
            ' and logs a warning each time.
            m_SolverEngineOption.Value = value
            Me.CheckSolverEngine()
        End Set
    End Property

    Public Property PresTolProperties() As Double
        Get
            Return m_PresTolProperties.Value
        End Get
        Set(ByVal Value As Double)
            m_PresTolProperties.Value = Value
        End Set
    End Property

    Public Property PresTolUnitOp() As Double
        Get
            Return m_PresTolUnitOp.Value
        End Get
        Set(ByVal Value As Double)
            m_PresTolUnitOp.Value = Value
        End Set
    End Property

    Public Property PresTolLoop() As Double
        Get
            Return m_PresTolLoop.Value
        End Get
        Set(ByVal Value As Double)
            m_PresTolLoop.Value = Value
        End Set
    End Property

    Public Property MassTolLoop() As Double
        Get
            Return m_MassTolLoop.Value
        End Get
        Set(ByVal Value As Double)
            m_MassTolLoop.Value = Value
        End Set
    End Property

    Public Property IterationsProperties() As Integer
        Get
            Return m_IterationsProperties.Value
        End Get
        Set(ByVal Value As Integer)
            m_IterationsProperties.Value = Value
        End Set
    End Property

    Public Property IterationsLoop() As Integer
        Get
            Return m_IterationsLoop.Value
        End Get
        Set(ByVal Value As Integer)
            m_IterationsLoop.Value = Value
        End Set
    End Property

    Public Property IterationsInitVel() As Integer
        Get
            Return m_IterationsInitVel.Value
        End Get
        Set(ByVal Value As Integer)
            m_IterationsInitVel.Value = Value
        End Set
    End Property

    Public Property DamperProperties() As Double
        Get
            Return m_DamperProperties.Value
        End Get
        Set(ByVal Value As Double)
            m_DamperProperties.Value = Value
        End Set
    End Property

    Public Property DamperLoop() As Double
        Get
            Return m_DamperLoop.Value
        End Get
        Set(ByVal Value As Double)
            m_DamperLoop.Value = Value
        End Set
    End Property

    Public Property LoopMethod() As Common.en_LoopMethod
        Get
            Return m_LoopMethod.Value
        End Get
        Set(ByVal Value As Common.en_LoopMethod)
            m_LoopMethod.Value = Value
        End Set
    End Property

    Public Property LoopAnalyser() As Common.en_LoopAnalyser
        Get
            Return m_LoopAnalyser.Value
        End Get
        Set(ByVal Value As Common.en_LoopAnalyser)
            m_LoopAnalyser.Value = Value
        End Set
    End Property

    Public Property EchoLoops() As Boolean
        Get
            Return m_EchoLoops.Value
        End Get
        Set(ByVal Value As Boolean)
            m_EchoLoops.Value = Value
        End Set
    End Property

    Public Property KeepBad() As Boolean
        Get
            Return m_KeepBad.Value
        End Get
        Set(ByVal Value As Boolean)
            m_KeepBad.Value = Value
        End Set
    End Property

    Public Property UpdateEstimates() As Common.en_UpdateEstimates
        Get
            Return m_UpdateEstimates.Value
        End Get
        Set(ByVal Value As Common.en_UpdateEstimates)
            m_UpdateEstimates.Value = Value
        End Set
    End Property

    Public Property ZeroLengthPipes() As Solver.en_ZeroLengthPipes
        Get
            Return m_ZeroLengthPipes.Value
        End Get
        Set(ByVal Value As Solver.en_ZeroLengthPipes)
            m_ZeroLengthPipes.Value = Value
        End Set
    End Property

    Public Property InitalPressure() As DoubleSimVar
        Get
            Return m_InitalPressure
        End Get
        Set(value As DoubleSimVar)
            m_InitalPressure = value
        End Set
    End Property

    Public Property LengthMultiplier() As Double
        Get
            Return m_LengthMultiplier.Value
        End Get
        Set(value As Double)
            m_LengthMultiplier.Value = value
        End Set
    End Property

    Public Property InitPhaseMethodForSizing() As Common.en_PhaseMethod
        Get
            Return m_InitPhaseMethodForSizing.Value
        End Get
        Set(value As Common.en_PhaseMethod)
            m_InitPhaseMethodForSizing.Value = value
        End Set
    End Property

    Public Property CarbonMinTemp() As Double
        Get
            Return m_CarbonMinTemp.Value
        End Get
        Set(ByVal Value As Double)
            m_CarbonMinTemp.Value = Value
        End Set
    End Property

    Public Property CarbonMaxTemp() As Double
        Get
            Return m_CarbonMaxTemp.Value
        End Get
        Set(ByVal Value As Double)
            m_CarbonMaxTemp.Value = Value
        End Set
    End Property

    Public Property StainlessMinTemp() As Double
        Get
            Return m_StainlessMinTemp.Value
        End Get
        Set(ByVal Value As Double)
            m_StainlessMinTemp.Value = Value
        End Set
    End Property

    Public Property StainlessMaxTemp() As Double
        Get
            Return m_StainlessMaxTemp.Value
        End Get
        Set(ByVal Value As Double)
            m_StainlessMaxTemp.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Index 0 selects the carbon SimVar and 1 the stainless one; any other index throws
    ''' ArgumentOutOfRangeException in both getter and setter. As the Default property, solver(1)
    ''' returns StainlessMinTemp's SimVar. The setter swaps the SimVar object, so CarbonMinTemp and
    ''' StainlessMinTemp then read the new object.
    ''' </summary>
    <OneDimensionArrayWithTwo()> _
    Default Public Property MinTemp(ByVal index As Integer) As DoubleSimVar
        Get
            Select Case index
                Case 0
                    Return m_CarbonMinTemp
                Case 1
                    Return m_StainlessMinTemp
                Case Else
                    Throw New System.ArgumentOutOfRangeException()
            End Select
        End Get
        Set(value As DoubleSimVar)
            Select Case index
                Case 0
                    m_CarbonMinTemp = value
                Case 1
                    m_StainlessMinTemp = value
                Case Else
                    Throw New System.ArgumentOutOfRangeException()
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Same index rule as MinTemp: 0 is carbon, 1 is stainless, anything else throws. It is not the
    ''' Default property, so it has to be called by name.
    ''' </summary>
    <OneDimensionArrayWithTwo()> _
    Public Property MaxTemp(ByVal index As Integer) As DoubleSimVar
        Get
            Select Case index
                Case 0
                    Return m_CarbonMaxTemp
                Case 1
                    Return m_StainlessMaxTemp
                Case Else
                    Throw New System.ArgumentOutOfRangeException()
            End Select
        End Get
        Set(value As DoubleSimVar)
            Select Case index
                Case 0
                    m_CarbonMaxTemp = value
                Case 1
                    m_StainlessMaxTemp = value
                Case Else
                    Throw New System.ArgumentOutOfRangeException()
            End Select
        End Set
    End Property

    Public Property InletFlowCheck() As Double
        Get
            Return m_InletFlowCheck.Value
        End Get
        Set(ByVal Value As Double)
            m_InletFlowCheck.Value = Value
        End Set
    End Property

    Public Property GaugeInletCheck() As Boolean
        Get
            Return m_GaugeInletCheck.Value
        End Get
        Set(ByVal Value As Boolean)
            m_GaugeInletCheck.Value = Value
        End Set
    End Property

    Public Property IgnoreInlet() As Integer
        Get
            Return m_IgnoreInlet.Value
        End Get
        Set(ByVal Value As Integer)
            m_IgnoreInlet.Value = Value
        End Set
    End Property

    Public Property DesignOption() As Boolean
        Get
            Return m_DesignOption.Value
        End Get
        Set(ByVal Value As Boolean)
            m_DesignOption.Value = Value
        End Set
    End Property

    Public Property DesignSchedule() As String
        Get
            Return m_DesignSchedule.Value
        End Get
        Set(ByVal Value As String)
            m_DesignSchedule.Value = Value
        End Set
    End Property

    Public Property DoAIVScreening() As Boolean
        Get
            Return m_DoAIVScreening.Value
        End Get
        Set(ByVal Value As Boolean)
            m_DoAIVScreening.Value = Value
        End Set
    End Property

    Public Property AIVScreeningSelection() As Common.en_AIVScreeningSelection
        Get
            Return m_AIVScreeningSelection.Value
        End Get
        Set(ByVal Value As Common.en_AIVScreeningSelection)
            ' The cache is dropped only on a real change, before the new value is stored. The next
            ' AIVScreen read then builds the screen that matches the new selection.
            If Value <> m_AIVScreeningSelection.Value Then
                m_AIVScreen = Nothing
            End If
            m_AIVScreeningSelection.Value = Value
        End Set
    End Property

    Public Property AIVFixedLimit() As Double
        Get
            Return m_AIVFixedLimit.Value
        End Get
        Set(ByVal Value As Double)
            m_AIVFixedLimit.Value = Value
        End Set
    End Property

    Public ReadOnly Property CustomAIVCurve() As AIVCurve
        Get
            Return m_CustomAIVCurve
        End Get
    End Property

    Public Property PublishedAIVCurve() As Common.en_AIVPublishedCurve
        Get
            Return m_PublishedAIVCurve.Value
        End Get
        Set(ByVal Value As Common.en_AIVPublishedCurve)
            m_PublishedAIVCurve.Value = Value
        End Set
    End Property

    Public Property AIVMixedPhaseOption() As Common.en_AIVMixedPhaseOption
        Get
            Return m_AIVMixedPhaseOption.Value
        End Get
        Set(ByVal Value As Common.en_AIVMixedPhaseOption)
            m_AIVMixedPhaseOption.Value = Value
        End Set
    End Property

    Public Property AIVVaporFractionOption() As Common.en_AIVVaporFractionOption
        Get
            Return m_AIVVaporFractionOption.Value
        End Get
        Set(ByVal Value As Common.en_AIVVaporFractionOption)
            m_AIVVaporFractionOption.Value = Value
        End Set
    End Property

    Public ReadOnly Property AIVVaporFractionLimit() As DoubleSimVar
        Get
            Return m_AIVVaporFractionLimit
        End Get
    End Property

    Public Property AIVFlowBasis() As Common.en_AIVFlowBasis
        Get
            Return m_AIVFlowBasis.Value
        End Get
        Set(ByVal Value As Common.en_AIVFlowBasis)
            m_AIVFlowBasis.Value = Value
        End Set
    End Property

    Public ReadOnly Property AIVScreen() As IAIVScreen
        Get
            ' Built lazily and cached. FixedUser copies AIVFixedLimit's value at build time: if
            ' the limit was 155 when the screen was built and is then set to 160, the cached
            ' screen keeps 155 until ResetAIVScreen. Any published curve other than the one
            ' handled, like any unknown selection, throws InvalidOperationException; the cache
            ' then stays Nothing, so the next read tries again.
            If m_AIVScreen Is Nothing Then
                Select Case m_AIVScreeningSelection.Value
                    Case Common.en_AIVScreeningSelection.FixedAPI
                        m_AIVScreen = FixedAIVScreen.MakeAPIFixed()
                    Case Common.en_AIVScreeningSelection.FixedUser
                        m_AIVScreen = New FixedAIVScreen() With {.SoundPowerLevelLimit = m_AIVFixedLimit.Value}
                    Case Common.en_AIVScreeningSelection.EnergyInstitute
                        m_AIVScreen = New EnergyInstituteAIVScreen()
                    Case Common.en_AIVScreeningSelection.CurvePublished
                        Select Case m_PublishedAIVCurve.Value
                            Case Common.en_AIVPublishedCurve.CarucciMueller
                                m_AIVScreen = CurveAIVScreen.MakeCarucciMuellerCurve()
                            Case Else
                                Throw New System.InvalidOperationException()
                        End Select
                    Case Common.en_AIVScreeningSelection.CurveUser
                        ' MakeCustomCurve receives the solver's own curve object. After the curve
                        ' is edited, ResetAIVScreen makes sure the next read builds a new screen
                        ' from it.
                        m_AIVScreen = CurveAIVScreen.MakeCustomCurve(m_CustomAIVCurve)
                    Case Else
                        Throw New System.InvalidOperationException()
                End Select
            End If
            Return m_AIVScreen
        End Get
    End Property

    ''' <summary>
    ''' Forces the next AIVScreen read to rebuild from the current settings. Changing the limit, the
    ''' published curve or the custom curve does not clear the cache on its own, so this call is
    ''' needed after such a change.
    ''' </summary>
    Public Sub ResetAIVScreen()
        m_AIVScreen = Nothing
    End Sub

    ''' <summary>
    ''' Plain setter: it neither terminates the previous engine nor checks the new one against
    ''' SolverEngine; CheckSolverEngine does both.
    ''' </summary>
    Public Property Engine() As ISolverEngine
        Get
            Return m_Engine
        End Get
        Set(value As ISolverEngine)
            m_Engine = value
        End Set
    End Property

    <Excluded()> _
    Public ReadOnly Property Dynamic() As DynamicSolver
        Get
            ' New already creates a dynamic solver, so this branch covers a solver restored
            ' without a readable DynamicSolver entry.
            If m_DynSolver Is Nothing Then
                m_DynSolver = New DynamicSolver()
            End If
            Return m_DynSolver
        End Get
    End Property

    Public Property SimulationStatus() As Common.en_EngineStatus
        Get
            Return m_SimulationStatus
        End Get
        Set(value As Common.en_EngineStatus)
            m_SimulationStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the property source already matches or the switch succeeded. Returns False
    ''' when the engine does not support Aspen Properties or when any exception occurs. Exceptions
    ''' other than InvalidCastException are logged, and the previous property source is restored.
    ''' </summary>
    Public Function SwitchPropertySystem(ByVal propsource As Common.en_PropertySource) As Boolean
        Dim Flarenet As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        Dim bFail As Boolean = False
        Dim prevSource As Common.en_PropertySource
        Try
            prevSource = Flarenet.PropertySource
            ' Requesting the source already in use skips all work and returns True.
            If Flarenet.PropertySource <> propsource Then 'property system is changed
                If propsource = Common.en_PropertySource.AspenProperties Then
                    ' The cast comes before the source is assigned. When the engine lacks
                    ' IDynamicSolverEngine, the InvalidCastException handler therefore has no
                    ' source change to undo.
                    If (CType((Me.Engine), IDynamicSolverEngine)).SupportsAspenProperties() Then
                        Flarenet.PropertySource = propsource
                        'Regenerating the PropertyPackage
                        Flarenet.CompManager.RegeneratePPkg()
                        ' bFail holds the result, with True meaning the switch took place.
                        bFail = True
                    Else
                        ' Refused: the case keeps its source, a warning is logged, and the
                        ' function returns False.
                        Me.AddMessage(1, "Solver", FnetResources.Resources.Warn_UnSupported_PropertySource)
                        bFail = False
                    End If
                Else
                    Flarenet.PropertySource = propsource
                    'Regenerating the PropertyPackage
                    Flarenet.CompManager.RegeneratePPkg()
                    bFail = True
                End If
                ' Runs whenever the requested source differed from the current one, including the
                ' refused case, so the scenarios are marked dirty whether or not the source was
                ' switched.
                Flarenet.ScenManager.SetDirtyStatus(True) 'Just to make sure property system is changed 
            Else
                bFail = True
            End If
            Return bFail
        Catch ex As InvalidCastException

            ' Unsupported engine: the error is logged, and the status bar is reset with the
            ' six-entry edit-status list, posted to the UI thread when a context exists.
            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error, FnetResources.Resources.Dynamics_UnsupportedEngine, ex))
            Dim values As New List(Of String)(New String() {CStr(0), FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty})
            If uiContext Is Nothing Then
                Me.Update(values)
            Else
                uiContext.Post(AddressOf Update, values)
            End If

            Return False
        Catch ex As Exception
            ' Any other failure, for example from RegeneratePPkg after the new source was
            ' assigned, puts the previous source back and logs the exception's message.
            If Flarenet IsNot Nothing Then
                If Flarenet.PropertySource <> prevSource Then Flarenet.PropertySource = prevSource
                Flarenet.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error, ex.Message, ex))
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs structural checks in a fixed order and stops at the first failure, returning False with
    ''' that check's resource message in msg. On True, msg is left as the caller passed it. Example:
    ''' a case with components and pipes but no unit operation other than Pipe fails with NoNodes
    ''' before sources or the tip are examined.
    ''' </summary>
    Public Function SensibleToStart(ByRef msg As String, Optional ByVal scenarios As IList(Of Scenario) = Nothing) As Boolean
        'here we verify that there is something to calculate
        If FlarenetApplication.Instance.GetComponents.Count = 0 Then
            Msg = FnetResources.ResourcesMessage.Message_UnableToStart_NoComponents
            Return False
        End If

        ' OfType counts Pipe and any derived type. The node test below and the tip and valve loops
        ' compare exact runtime types, so a derived pipe type counts as a node there.
        If FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe).Count = 0 Then
            Msg = FnetResources.ResourcesMessage.Message_UnableToStart_NoPipes
            Return False
        End If

        If FlarenetApplication.Instance.GetUnitOps.Where(Function(uo) (Not uo.GetType.Equals(GetType(Pipe)))).Count = 0 Then
            Msg = FnetResources.ResourcesMessage.Message_UnableToStart_NoNodes
            Return False
        End If

        ' With no list given, the scenarios that have DoMe set are used. A list passed by the
        ' caller is taken as it is, without the DoMe filter.
        If scenarios Is Nothing Then
            scenarios = FlarenetApplication.Instance.GetScenarios().Where(Function(scen) scen.DoMe()).ToList()
        End If

        ' One scenario with an active source is enough, even if all the others have none.
        If scenarios.Where(Function(scen) Not scen.HasNoActiveSources()).Count = 0 Then
            Msg = FnetResources.ResourcesMessage.Message_UnableToStart_NoSources
            Return False
        End If

        ' Passes if any FlareTip is fully connected; a tip that is only partly connected does not
        ' count.
        Dim bCheckTip As Boolean = True
        For Each objFlareTip As UnitOperationBase In FlarenetApplication.Instance.GetUnitOps().Where(Function(uo) uo.GetType.Equals(GetType(FlareTip)))
            If objFlareTip.IsFullConnected Then bCheckTip = False
        Next

        If bCheckTip Then
            Msg = FnetResources.ResourcesMessage.Message_UnableToStart_NoConnectionTip
            Return False
        End If

        ' A fully connected ControlValve satisfies this check. The relief valves are scanned only
        ' when no control valve qualified, and one fully connected ReliefValve is then enough.
        Dim bCheckControlvalve As Boolean = True
        For Each objControlValve As UnitOperationBase In FlarenetApplication.Instance.GetUnitOps().Where(Function(uo) uo.GetType.Equals(GetType(ControlValve)))
            If objControlValve.IsFullConnected Then bCheckControlvalve = False
        Next
        If bCheckControlvalve Then

            For Each objReliefValve As UnitOperationBase In FlarenetApplication.Instance.GetUnitOps().Where(Function(uo) uo.GetType.Equals(GetType(ReliefValve)))
                If objReliefValve.IsFullConnected Then bCheckControlvalve = False
            Next

        End If


        If bCheckControlvalve Then
            Msg = FnetResources.ResourcesMessage.Message_UnableToStart_NoConnectedSources
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Collects every problem found into ModelProblems instead of stopping at the first one. It
    ''' returns True only when the list is empty at the end, and that count includes any entries the
    ''' caller had already added.
    ''' </summary>
    Public Function SanityCheck(ByRef ModelProblems As List(Of ModelProblem)) As Boolean

        ' With On Error Resume Next, an exception inside one check continues at the next
        ' statement, so the remaining checks still run even when one of them fails partway.
        On Error Resume Next

        ' Ends True only if at least one component exists and every component has Hypo set.
        ' Example: three Hypo components raise the problem, while an empty component list clears
        ' the flag just below.
        Dim bAllHypo As Boolean = True

        For Each Comp As Component In FlarenetApplication.Instance.GetComponents
            If Not Comp.Hypo Then bAllHypo = False : Exit For
        Next

        If FlarenetApplication.Instance.GetComponents.Count = 0 Then bAllHypo = False

        If bAllHypo Then
            Dim objModelProblem As ModelProblem
            objModelProblem = New ModelProblem
            objModelProblem.Area = "Model"
            objModelProblem.Description = FnetResources.Resources.ModelCheck_AllHypoComponents
            ModelProblems.Add(objModelProblem)
        End If

        ' With no scenarios at all, only this problem is added and the per-scenario source checks
        ' in the Else branch are skipped.
        If FlarenetApplication.Instance.GetScenarios.Count = 0 Then
            Dim objModelProblem As ModelProblem
            objModelProblem = New ModelProblem
            objModelProblem.Area = "Model"
            objModelProblem.Description = FnetResources.Resources.ModelCheck_NoScenariosAvailable
            ModelProblems.Add(objModelProblem)
        Else
            'Get No of Scenarios that will be calculated
            If AllScenarios = Common.en_CalculateScenarios.SelectedScenarios Then
                Dim count As Integer = 0
                For Each Scen As Scenario In FlarenetApplication.Instance.GetScenarios
                    If Scen.CalculateMe Then
                        count = count + 1
                    End If
                Next
                If count = 0 Then
                    Dim objModelProblem As ModelProblem
                    objModelProblem = New ModelProblem
                    objModelProblem.Area = "Model"
                    objModelProblem.Description = FnetResources.Resources.ModelCheck_NoScenariosSelected
                    ModelProblems.Add(objModelProblem)
                End If
            End If

            ' These branches follow the scope rule used across SanityCheck: every scenario, only
            ' the CalculateMe scenarios, or otherwise the current scenario alone.
            If AllScenarios = Common.en_CalculateScenarios.AllScenarios Then
                For Each Scen As Scenario In FlarenetApplication.Instance.GetScenarios
                    If Scen.HasNoActiveSources Then
                        Dim objModelProblem As ModelProblem
                        objModelProblem = New ModelProblem
                        objModelProblem.Area = "Model"
                        objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_NoSourcesInScenario, Scen.Name.Trim())
                        ModelProblems.Add(objModelProblem)
                    End If
                Next
            ElseIf AllScenarios = Common.en_CalculateScenarios.SelectedScenarios Then
                For Each Scen As Scenario In FlarenetApplication.Instance.GetScenarios
                    If Scen.CalculateMe Then
                        If Scen.HasNoActiveSources Then
                            Dim objModelProblem As ModelProblem
                            objModelProblem = New ModelProblem
                            objModelProblem.Area = "Model"
                            objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_NoSourcesInScenario, Scen.Name.Trim())
                            ModelProblems.Add(objModelProblem)
                        End If
                    End If
                Next
            Else
                If FlarenetApplication.Instance.GetCurrentScenario.HasNoActiveSources Then
                    Dim objModelProblem As ModelProblem
                    objModelProblem = New ModelProblem
                    objModelProblem.Area = "Model"
                    objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_NoSourcesInScenario, FlarenetApplication.Instance.GetCurrentScenario.Name.Trim())
                    ModelProblems.Add(objModelProblem)
                End If
            End If
        End If

        ' Compares each relief valve's rated flow with its mass flow in every scenario in scope.
        ' Only ReliefValve sources are examined, and entries whose rated flow is -32767 are
        ' skipped.
        If RatedFlowTailPipe Then 'Cycling thrugh all scenarios and source extrem operating points (Max Rated rate)

            If AllScenarios = Common.en_CalculateScenarios.AllScenarios Then
                For Each objScenario As Scenario In FlarenetApplication.Instance.GetScenarios  'Checking all scenarios
                    For Each objReliefValve As ReliefValve In FlarenetApplication.Instance.GetUnitOps().OfType(Of ReliefValve)().ToList()  'Checking for toal no of Relief Valves in flarenet GUI  
                        Dim objsource As SourceData = objScenario.GetSourceData(objReliefValve.UID)
                        With objsource
                            If .RatedFlow.Value <> -32767 AndAlso .MassFlow.Value <> -32767 Then
                                ' Both flows are rounded through their display format before
                                ' comparing, so differences below the shown precision are ignored.
                                ' Example: with format 0.0, rated 100.04 and mass 100.02 both
                                ' become 100.0 and nothing is raised, while rated 99.9 against
                                ' mass 100.0 is reported.
                                Dim Ratedflow As Double = Double.Parse(String.Format("{0:" & .RatedFlow.ValueFormat & "}", .RatedFlow.Value)) 'Compare to master value of user
                                Dim Actualflow As Double = Double.Parse(String.Format("{0:" & .MassFlow.ValueFormat & "}", .MassFlow.Value))  'Compare to master value of user
                                ' An active source and an ignored source get different messages.
                                ' Both name the source in Area and the scenario in the
                                ' description.
                                If Ratedflow < Actualflow And .Ignored = False Then 'Checking for rated flow less than actual flow rate in the source and BUO's ignore status
                                    Dim objModelProblem As ModelProblem
                                    objModelProblem = New ModelProblem
                                    objModelProblem.Area = .SourceName.Trim()
                                    objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_ActiveSourceInvalidRatedFlow, objScenario.Name.Trim())
                                    ModelProblems.Add(objModelProblem)
                                ElseIf Ratedflow < Actualflow And .Ignored = True Then
                                    Dim objModelProblem As ModelProblem
                                    objModelProblem = New ModelProblem
                                    objModelProblem.Area = .SourceName.Trim()
                                    objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_IgnoredSourceInvalidRatedFlow, objScenario.Name.Trim())
                                    ModelProblems.Add(objModelProblem)
                                End If
                            End If
                        End With
                    Next
                Next
            ElseIf AllScenarios = Common.en_CalculateScenarios.SelectedScenarios Then
                ' Selected mode repeats the all-scenarios check, limited to scenarios with
                ' CalculateMe set.
                For Each objScenario As Scenario In FlarenetApplication.Instance.GetScenarios
                    If objScenario.CalculateMe Then
                        For Each objReliefValve As ReliefValve In FlarenetApplication.Instance.GetUnitOps().OfType(Of ReliefValve)().ToList()
                            Dim objsource As SourceData = objScenario.GetSourceData(objReliefValve.UID)
                            With objsource
                                If .RatedFlow.Value <> -32767 AndAlso .MassFlow.Value <> -32767 Then
                                    Dim Ratedflow As Double = Double.Parse(String.Format("{0:" & .RatedFlow.ValueFormat & "}", .RatedFlow.Value))
                                    Dim Actualflow As Double = Double.Parse(String.Format("{0:" & .MassFlow.ValueFormat & "}", .MassFlow.Value))
                                    If Ratedflow < Actualflow And .Ignored = False Then
                                        Dim objModelProblem As ModelProblem
                                        objModelProblem = New ModelProblem
                                        objModelProblem.Area = .SourceName.Trim()
                                        objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_ActiveSourceInvalidRatedFlow, objScenario.Name.Trim())
                                        ModelProblems.Add(objModelProblem)
                                    ElseIf Ratedflow < Actualflow And .Ignored = True Then
                                        Dim objModelProblem As ModelProblem
                                        objModelProblem = New ModelProblem
                                        objModelProblem.Area = .SourceName.Trim()
                                        objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_IgnoredSourceInvalidRatedFlow, objScenario.Name.Trim())
                                        ModelProblems.Add(objModelProblem)
                                    End If
                                End If
                            End With
                        Next
                    End If
                Next
            Else
                ' Any other mode checks only the current scenario's relief-valve sources.
                For Each objReliefValve As ReliefValve In FlarenetApplication.Instance.GetUnitOps().OfType(Of ReliefValve)().ToList()
                    Dim objsource As SourceData = FlarenetApplication.Instance.GetCurrentScenario.GetSourceData(objReliefValve.UID)
                    With objsource
                        If .RatedFlow.Value <> -32767 Then
                            Dim Ratedflow As Double = Double.Parse(String.Format("{0:" & .RatedFlow.ValueFormat & "}", .RatedFlow.Value))
                            Dim Actualflow As Double = Double.Parse(String.Format("{0:" & .MassFlow.ValueFormat & "}", .MassFlow.Value))
                            If Ratedflow < Actualflow And .Ignored = False Then
                                Dim objModelProblem As ModelProblem
                                objModelProblem = New ModelProblem
                                objModelProblem.Area = .SourceName.Trim()
                                objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_ActiveSourceInvalidRatedFlow, FlarenetApplication.Instance.GetCurrentScenario.Name.Trim())
                                ModelProblems.Add(objModelProblem)
                            ElseIf Ratedflow < Actualflow And .Ignored = True Then
                                Dim objModelProblem As ModelProblem
                                objModelProblem = New ModelProblem
                                objModelProblem.Area = .SourceName.Trim()
                                objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_IgnoredSourceInvalidRatedFlow, FlarenetApplication.Instance.GetCurrentScenario.Name.Trim())
                                ModelProblems.Add(objModelProblem)
                            End If
                        End If
                    End With
                Next
            End If
        End If
        ' Control and relief valves are left out of the ignored-object report. Other ignored
        ' objects are reported as an ignored pipe or an ignored node, decided by exact type.
        For Each objUnitOpertion As UnitOperationBase In FlarenetApplication.Instance.GetUnitOps  'checking application for ignored pipes,Nodes,Control Valves and pressure relief valves
            If objUnitOpertion.GetType.Equals(GetType(ControlValve)) = True Or objUnitOpertion.GetType.Equals(GetType(ReliefValve)) = True Then
                Continue For
            End If
            If objUnitOpertion.GetType().Equals(GetType(Pipe)) Then
                If objUnitOpertion.Ignore = True Then
                    Dim objModelProblem As ModelProblem
                    objModelProblem = New ModelProblem
                    objModelProblem.Area = objUnitOpertion.Name
                    objModelProblem.Description = FnetResources.Resources.ModelCheck_IgnoredPipe
                    ModelProblems.Add(objModelProblem)
                End If
            ElseIf objUnitOpertion.Ignore = True Then
                Dim objModelProblem As ModelProblem
                objModelProblem = New ModelProblem
                objModelProblem.Area = objUnitOpertion.Name
                objModelProblem.Description = FnetResources.Resources.ModelCheck_IgnoredNode
                ModelProblems.Add(objModelProblem)
            End If

        Next
        For Each objPipe As Pipe In FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe)() 'Checking for Pipe Length
            ' Length must be positive, and the elevation change may not be larger than the length
            ' in size. Example: length 10 with elevation -12 is reported, while -10 is not,
            ' because the test is strictly greater.
            If objPipe.Length.Value <= 0 Then
                Dim objModelProblem As ModelProblem
                objModelProblem = New ModelProblem
                objModelProblem.Area = objPipe.Name
                objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_InvalidPipeLength, objPipe.FormatValue("Length", objPipe.Length))
                ModelProblems.Add(objModelProblem)

            End If
            If Math.Abs(objPipe.ElevationChange.Value) > Math.Abs(objPipe.Length.Value) Then 'Checking for Absolute value of elevation change in Pipes.
                Dim objModelProblem As ModelProblem
                objModelProblem = New ModelProblem
                objModelProblem.Area = objPipe.Name
                objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_InvalidPipeElevation, objPipe.FormatValue("ElevationChange", objPipe.ElevationChange))
                ModelProblems.Add(objModelProblem)
            End If

        Next
        For Each objPipe As Pipe In FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe)() 'checking for maximum connection count in pipe

            ' A pipe with fewer connections than its MaxConnectionCount is reported as
            ' incompletely connected. The next loop applies the same rule to every object whose
            ' exact type is not Pipe.
            If objPipe.ConnectedCount < objPipe.MaxConnectionCount Then
                Dim objModelProblem As ModelProblem
                objModelProblem = New ModelProblem
                objModelProblem.Area = objPipe.Name
                objModelProblem.Description = FnetResources.Resources.ModelCheck_IncompletePipeConnectivity
                ModelProblems.Add(objModelProblem)
            End If

        Next

        For Each objNode As UnitOperationBase In FlarenetApplication.Instance.GetUnitOps()
            If Not objNode.GetType.Equals(GetType(Pipe)) Then
                If objNode.ConnectedCount < objNode.MaxConnectionCount Then
                    Dim objModelProblem As ModelProblem
                    objModelProblem = New ModelProblem
                    objModelProblem.Area = objNode.Name
                    objModelProblem.Description = FnetResources.Resources.ModelCheck_IncompleteNodeConnectivity
                    ModelProblems.Add(objModelProblem)
                End If
            End If
        Next
        For Each objPipe As Pipe In FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe)()
            ' Zero or negative internal diameters are reported, with the value formatted for
            ' display.
            If objPipe.InternalDiameter.Value <= 0 Then
                Dim objModelProblem As ModelProblem
                objModelProblem = New ModelProblem
                objModelProblem.Area = objPipe.Name
                objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_InvalidPipeDiameter, objPipe.FormatValue("InternalDiameter", objPipe.InternalDiameter))
                ModelProblems.Add(objModelProblem)
            End If
        Next
        ' An orifice is reported once if any connected pipe has a smaller internal diameter than
        ' the orifice; pairs where either diameter is -32767 are skipped. Example: a pipe of 0.10
        ' next to an orifice of 0.12 flags the orifice.
        For Each objOrifice As OrificePlate In FlarenetApplication.Instance.GetUnitOps().OfType(Of OrificePlate)() 'Orifice connectivity to Pipe Checking
            Dim bOrificePlate As Boolean = True

            For Each objConnectionPosition As ConnectionPosition In objOrifice.GetAllConnectionPositions()
                Dim objPipe As Pipe = objOrifice.GetConnectionObjectByPosition(objConnectionPosition)
                If objPipe IsNot Nothing Then
                    Dim dblPipeDiameter As Double = objPipe.InternalDiameter.Value
                    Dim dblOrificeDiameter As Double = objOrifice.Diameter.Value
                    If Not dblPipeDiameter = -32767 And Not dblOrificeDiameter = -32767 Then
                        If dblPipeDiameter < dblOrificeDiameter Then 'If pipe diameter is less than orifice diameter
                            bOrificePlate = False
                        End If
                    End If
                End If
            Next

            If Not bOrificePlate Then
                Dim objModelProblem As ModelProblem
                objModelProblem = New ModelProblem
                objModelProblem.Area = objOrifice.Name
                objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_InvalidOrificeDiameter)
                ModelProblems.Add(objModelProblem)
            End If

        Next
        'Now get all scenarios
        If AllScenarios = Common.en_CalculateScenarios.AllScenarios Or AllScenarios = Common.en_CalculateScenarios.SelectedScenarios Then

            ' A source whose PresAllow is above its InletPressure is reported once for each
            ' scenario in scope that contains it.
            For Each scen As Scenario In FlarenetApplication.Instance.GetScenarios
                If AllScenarios = Common.en_CalculateScenarios.AllScenarios Or scen.CalculateMe Then
                    For Each Sdata As SourceData In scen.SourceData 'Check number of Sources
                        With Sdata
                            If .PresAllow.Value > .InletPressure.Value Then
                                Dim objModelProblem As ModelProblem
                                objModelProblem = New ModelProblem
                                objModelProblem.Area = .SourceName.Trim()
                                objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_MABPExceedsRelief, scen.Name.Trim())
                                ModelProblems.Add(objModelProblem)
                            End If
                        End With
                    Next

                End If
            Next
        Else
            ' Outside the all and selected modes, only the current scenario's sources are checked.
            For Each Sdata As SourceData In FlarenetApplication.Instance.GetCurrentScenario.SourceData
                With Sdata
                    If .PresAllow.Value > .InletPressure.Value Then
                        Dim objModelProblem As ModelProblem
                        objModelProblem = New ModelProblem
                        objModelProblem.Area = .SourceName.Trim()
                        objModelProblem.Description = String.Format(FnetResources.Resources.ModelCheck_MABPExceedsRelief, FlarenetApplication.Instance.GetCurrentScenario.Name.Trim())
                        ModelProblems.Add(objModelProblem)
                    End If
                End With
            Next
        End If
        'HTX Checking
        Dim bHeatTransfer As Boolean = FlarenetApplication.Instance.GetSolver.HeatTransfer
        ' The global flag is read from the application's solver rather than Me. Pipes set to Yes
        ' while it is off, or No while it is on, are reported; other HeatTransferEnabled values
        ' raise nothing.
        For Each objPipe As Pipe In FlarenetApplication.Instance.GetUnitOps.OfType(Of Pipe)()
            If Not bHeatTransfer And objPipe.HeatTransferEnabled = Common.en_YesNo.Yes Then
                Dim objModelProblem As ModelProblem
                objModelProblem = New ModelProblem
                objModelProblem.Area = objPipe.Name.Trim()
                objModelProblem.Description = String.Format(FnetResources.Resources.HTXInconsistency_LocallyEnabled, objPipe.Name)
                ModelProblems.Add(objModelProblem)
            End If

            If bHeatTransfer And objPipe.HeatTransferEnabled = Common.en_YesNo.No Then
                Dim objModelProblem As ModelProblem
                objModelProblem = New ModelProblem
                objModelProblem.Area = objPipe.Name.Trim()
                objModelProblem.Description = String.Format(FnetResources.Resources.HTXInconsistency_LocallyDisabled, objPipe.Name)
                ModelProblems.Add(objModelProblem)
            End If
        Next

        ' Every component in the case's not-recommended list adds a problem named after the
        ' component.
        For Each Component As Component In FlarenetApplication.Instance.CurrentCase.CompManager.NotRecommendedComponentList

            Dim objModelProblem As ModelProblem
            objModelProblem = New ModelProblem
            objModelProblem.Area = Component.Name.Trim()
            objModelProblem.Description = String.Format(FnetResources.Resources.Not_Recommended_Component, Component.Name)
            ModelProblems.Add(objModelProblem)
        Next
        If ModelProblems.Count = 0 Then
            SanityCheck = True
        Else
            SanityCheck = False
        End If
    End Function

    ''' <summary>
    ''' Logs the not-recommended components and the heat-transfer mismatch that SanityCheck reports,
    ''' so they reach the message lists before a solve. Each component is written to the error
    ''' manager as a warning and passed to AddMessage as well. The heat-transfer mismatch produces a
    ''' single message however many pipes disagree.
    ''' </summary>
    Public Sub MustFlagWarningsBeforeSolving()
        For Each objComponent As Component In FlarenetApplication.Instance.CurrentCase.CompManager.NotRecommendedComponentList()
            Dim msg As String = String.Format(FnetResources.Resources.Not_Recommended_Component, objComponent.Name)
            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Warning, msg, Nothing))
            AddMessage(1, "Solver", msg)
        Next

        Dim bInconsistent As Boolean = False
        Dim bHeatTransfer As Boolean = FlarenetApplication.Instance.GetSolver().HeatTransfer
        For Each objPipe As Pipe In FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe)()
            If Not bHeatTransfer And objPipe.HeatTransferEnabled = Common.en_YesNo.Yes Then
                bInconsistent = True
            End If
            If bHeatTransfer And objPipe.HeatTransferEnabled = Common.en_YesNo.No Then
                bInconsistent = True
            End If
        Next

        If bInconsistent Then
            AddMessage(1, "Solver", FnetResources.Resources.InconsistentHTXOptions)
        End If
    End Sub

    ''' <summary>
    ''' Sets the defaults of a newly created solver, overriding several registered defaults; for
    ''' example, the sizing warning flags are registered False but start True here. The SimVars
    ''' written here have to exist once MyBase.New returns. A solver read through the serialization
    ''' constructor does not run these assignments.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_AtmosphericPressure.InternalValue = 101.325
        m_AmbientTemperature.InternalValue = 15.0
        m_WindSpeed.InternalValue = 10.0
        m_MaximumSystemVelocity.InternalValue = 500.0
        m_KineticEnergyBasis.Value = Common.en_KineticEnergyBasis.InletPipeVelocity
        m_CalculationMode.Value = Common.en_CalculationMode.Rating
        m_IgnoreSourceSizeChangeWhenSizing.Value = True
        m_VLE.Value = Solver.en_OptionsVLE.CompressibleGas
        ' VLE and Enthalpy are written to the fields directly. That keeps the cross-updates in
        ' their setters, which need a current case, from running during construction.
        m_Enthalpy.Value = Solver.en_OptionsEnthalpy.IdealGas
        m_VleSourceOutletTemp.Value = Solver.en_OutletTempVLE.PengRobinson
        m_EnthalpySourceOutletTemp.Value = Solver.en_OutletTempEnthalpy.PengRobinson
        m_Inclined.Value = Solver.en_OptionsInclinedPres.BeggsAndBrill_Homog
        m_Horizontal.Value = Solver.en_OptionsHorizontalPres.BeggsAndBrill_Homog
        m_Vertical.Value = Solver.en_OptionsVerticalPres.BeggsAndBrill_Homog
        m_Elements.Value = 10
        m_FrictionFactor.Value = Solver.en_OptionsFFactor.Chen
        m_UsePipeRoughnessForFitting.Value = Common.en_YesNo.Yes
        m_RoughnessForFitting.InternalValue = 0.00004572
        m_WarnMachForSizing.Value = True
        m_WarnVelocityForSizing.Value = True
        m_WarnRhoV2ForSizing.Value = True
        m_WarnNoiseForSizing.Value = True
        m_WarnIceFormForSizing.Value = True
        m_WarnBPForSizing.Value = True
        m_WarnChokeForSizing.Value = True
        m_WarnSlugForSizing.Value = True
        m_WarnTempForSizing.Value = True
        m_CarbonMinTemp.InternalValue = -29.0
        m_CarbonMaxTemp.InternalValue = 400.0
        m_StainlessMinTemp.InternalValue = -69.0
        m_StainlessMaxTemp.InternalValue = 500.0
        m_WarnPressureBasis.Value = Common.en_KBasis.StaticPressure
        m_WarnPhysPropFailure.Value = True
        m_WarnHeatBalanceFailure.Value = True
        m_WarnChokePresFailure.Value = True
        m_WarnPresDropFailure.Value = True
        m_WarnLiqWithVapMethodFailure.Value = True
        m_WarnCorrRangeFailure.Value = True
        m_WarnInitWhileSizing.Value = True
        m_WarnSizeChangeWhileSizing.Value = True
        m_WarnLimitReachedWhileSizing.Value = True
        m_PresTolProperties.Value = 0.0001
        m_PresTolUnitOp.Value = 0.001
        m_PresTolLoop.Value = 0.01
        m_MassTolLoop.Value = 1.0
        m_IterationsProperties.Value = 25
        m_IterationsLoop.Value = 500
        m_DamperProperties.Value = 1.0
        m_DamperLoop.Value = 1.0
        m_InitalPressure.InternalValue = 101.325
        m_LengthMultiplier.Value = 1.0
        ' Created here so Dynamic normally returns an existing instance; the lazy branch in
        ' Dynamic covers the remaining cases.
        m_DynSolver = New DynamicSolver()
    End Sub

    ''' <summary>
    ''' Creates the option SimVars, each with its registered name, a default and, for measured
    ''' values, a unit kind. MyBase runs first so the base SimVars exist before these. New then
    ''' overwrites many of these defaults for a freshly created solver.
    ''' </summary>
    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()
        m_AmbientTemperature = Me.CreateSimVar(Of Double)("AmbientTemperature", -32767.0, Common.en_UnitEnum.Temperature)
        m_AtmosphericPressure = Me.CreateSimVar(Of Double)("AtmosphericPressure", -32767.0, Common.en_UnitEnum.Pressure)
        m_CheckChoke = Me.CreateSimVar(Of Boolean)("CheckChoke", True)
        m_Choke = Me.CreateSimVar(Of Integer)("Choke", -32767.0)
        m_HeatTransfer = Me.CreateSimVar(Of Boolean)("HeatTransfer", False)
        m_ExternalRadiation = Me.CreateSimVar(Of Boolean)("ExternalRadiation", False)
        m_CalculationMode = Me.CreateSimVar(Of Common.en_CalculationMode)("CalculationMode", -32767.0)
        m_RatedFlow = Me.CreateSimVar(Of Boolean)("RatedFlow", False)
        m_RatedFlowNodes = Me.CreateSimVar(Of Boolean)("RatedFlowNodes", False)
        m_RatedFlowTailPipe = Me.CreateSimVar(Of Boolean)("RatedFlowTailPipe", False)
        m_WindSpeed = Me.CreateSimVar(Of Double)("WindSpeed", -32767.0, Common.en_UnitEnum.Velocity)
        m_UseKineticEnergy = Me.CreateSimVar(Of Boolean)("UseKineticEnergy", True)
        m_IgnoreSepKineticEnergy = Me.CreateSimVar(Of Boolean)("IgnoreSepKineticEnergy", False)
        m_KineticEnergyBasis = Me.CreateSimVar(Of Common.en_KineticEnergyBasis)("KineticEnergyBasis", -32767.0)
        m_IgnoreKEforVelInit = Me.CreateSimVar(Of Common.en_YesNo)("IgnoreKEforVelInit", Common.en_YesNo.No)
        m_CalcIgnoredSources = Me.CreateSimVar(Of Boolean)("CalcIgnoredSources", False)
        m_MabpForInactiveValves = Me.CreateSimVar(Of Boolean)("MabpForInactiveValves", False)
        m_IgnoreSourceSizeChangeWhenSizing = Me.CreateSimVar(Of Boolean)("IgnoreSourceSizeChangeWhenSizing", False)
        m_MaximumSystemVelocity = Me.CreateSimVar(Of Double)("MaximumSystemVelocity", -32767.0, Common.en_UnitEnum.Velocity)
        m_AllScenarios = Me.CreateSimVar(Of Common.en_CalculateScenarios)(New FlagPackage(True, True, True, True, False), "AllScenarios", Common.en_CalculateScenarios.AllScenarios)
        m_VLE = Me.CreateSimVar(Of Solver.en_OptionsVLE)("VLE", -32767.0)
        m_Enthalpy = Me.CreateSimVar(Of Solver.en_OptionsEnthalpy)("Enthalpy", -32767.0)
        m_VleSourceOutletTemp = Me.CreateSimVar(Of en_OutletTempVLE)("VleSourceOutletTemp", -32767.0)
        m_EnthalpySourceOutletTemp = Me.CreateSimVar(Of en_OutletTempEnthalpy)("EnthalpySourceOutletTemp", -32767.0)
        m_Horizontal = Me.CreateSimVar(Of Solver.en_OptionsHorizontalPres)("Horizontal", -32767.0)
        m_Inclined = Me.CreateSimVar(Of Solver.en_OptionsInclinedPres)("Inclined", -32767.0)
        m_Vertical = Me.CreateSimVar(Of Solver.en_OptionsVerticalPres)("Vertical", -32767.0)
        m_Elements = Me.CreateSimVar(Of Integer)("Elements", -32767.0)
        m_FrictionFactor = Me.CreateSimVar(Of Solver.en_OptionsFFactor)("FrictionFactor", -32767.0)
        m_HoldUpCorrForBBPresDrop = Me.CreateSimVar(Of Solver.en_OptionsBBLiquidHoldup)("HoldUpCorrForBBPresDrop", Solver.en_OptionsBBLiquidHoldup.Payne, -32767.0)
        m_UsePipeRoughnessForFitting = Me.CreateSimVar(Of Common.en_YesNo)("UsePipeRoughnessForFitting", -32767.0)
        m_RoughnessForFitting = Me.CreateSimVar(Of Double)("RoughnessForFitting", -32767.0, Common.en_UnitEnum.SmallLength)
        m_NonflashingLiquidMethod = Me.CreateSimVar(Of Common.en_PSVRatingMethod)("NonflashingLiquidMethod", Common.en_PSVRatingMethod.APILiquidCertified)
        m_FlashingLiquidMethod = Me.CreateSimVar(Of Common.en_PSVRatingMethod)("FlashingLiquidMethod", Common.en_PSVRatingMethod.HEM)
        m_TwoPhaseMethod = Me.CreateSimVar(Of Common.en_PSVRatingMethod)("TwoPhaseMethod", Common.en_PSVRatingMethod.HEM)
        m_SteamMethod = Me.CreateSimVar(Of Common.en_PSVRatingMethod)("SteamMethod", Common.en_PSVRatingMethod.APISteam)
        m_SteamLimitTemperature = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, True), "SteamLimitTemperature", 650.0#, Common.en_UnitEnum.Temperature)
        m_VaporMethod = Me.CreateSimVar(Of Common.en_PSVRatingMethod)("VaporMethod", Common.en_PSVRatingMethod.APIVapor)
        m_VaporZLowerLimit = Me.CreateSimVar(Of Double)("VaporZLowerLimit", 0.8)
        m_VaporZUpperLimit = Me.CreateSimVar(Of Double)("VaporZUpperLimit", 1.1)
        m_WarnMachForSizing = Me.CreateSimVar(Of Boolean)("WarnMachForSizing", False)
        m_WarnVelocityForSizing = Me.CreateSimVar(Of Boolean)("WarnVelocityForSizing", False)
        m_WarnRhoV2ForSizing = Me.CreateSimVar(Of Boolean)("WarnRhoV2ForSizing", False)
        m_WarnNoiseForSizing = Me.CreateSimVar(Of Boolean)("WarnNoiseForSizing", False)
        m_WarnIceFormForSizing = Me.CreateSimVar(Of Boolean)("WarnIceFormForSizing", False)
        m_WarnBPForSizing = Me.CreateSimVar(Of Boolean)("WarnBPForSizing", False)
        m_WarnChokeForSizing = Me.CreateSimVar(Of Boolean)("WarnChokeForSizing", False)
        m_WarnSlugForSizing = Me.CreateSimVar(Of Boolean)("WarnSlugForSizing", False)
        m_WarnTempForSizing = Me.CreateSimVar(Of Boolean)("WarnTempForSizing", False)
        m_WarnPressureBasis = Me.CreateSimVar(Of Common.en_KBasis)("WarnPressureBasis", -32767.0)
        m_WarnPhysPropFailure = Me.CreateSimVar(Of Boolean)("WarnPhysPropFailure", False)
        m_WarnHeatBalanceFailure = Me.CreateSimVar(Of Boolean)("WarnHeatBalanceFailure", False)
        m_WarnChokePresFailure = Me.CreateSimVar(Of Boolean)("WarnChokePresFailure", False)
        m_WarnPresDropFailure = Me.CreateSimVar(Of Boolean)("WarnPresDropFailure", False)
        m_WarnLiqWithVapMethodFailure = Me.CreateSimVar(Of Boolean)("WarnLiqWithVapMethodFailure", False)
        m_WarnCorrRangeFailure = Me.CreateSimVar(Of Boolean)("WarnCorrRangeFailure", False)
        m_WarnInitWhileSizing = Me.CreateSimVar(Of Boolean)("WarnInitWhileSizing", False)
        m_WarnSizeChangeWhileSizing = Me.CreateSimVar(Of Boolean)("WarnSizeChangeWhileSizing", False)
        m_WarnLimitReachedWhileSizing = Me.CreateSimVar(Of Boolean)("WarnLimitReachedWhileSizing", False)
        m_PresTolProperties = Me.CreateSimVar(Of Double)("PresTolProperties", -32767.0)
        m_PresTolUnitOp = Me.CreateSimVar(Of Double)("PresTolUnitOp", -32767.0)
        m_PresTolLoop = Me.CreateSimVar(Of Double)("PresTolLoop", -32767.0)
        m_MassTolLoop = Me.CreateSimVar(Of Double)("MassTolLoop", -32767.0)
        m_IterationsProperties = Me.CreateSimVar(Of Integer)("IterationsProperties", -32767.0)
        m_IterationsLoop = Me.CreateSimVar(Of Integer)("IterationsLoop", -32767.0)
        m_IterationsInitVel = Me.CreateSimVar(Of Integer)("IterationsInitVel", 10)
        m_DamperProperties = Me.CreateSimVar(Of Double)("DamperProperties", -32767.0)
        m_DamperLoop = Me.CreateSimVar(Of Double)("DamperLoop", -32767.0)
        m_LoopMethod = Me.CreateSimVar(Of Common.en_LoopMethod)("LoopMethod", -32767.0)
        m_LoopAnalyser = Me.CreateSimVar(Of Common.en_LoopAnalyser)("LoopAnalyser", -32767.0)
        m_EchoLoops = Me.CreateSimVar(Of Boolean)("EchoLoops", False)
        m_KeepBad = Me.CreateSimVar(Of Boolean)("KeepBad", False)
        m_UpdateEstimates = Me.CreateSimVar(Of Common.en_UpdateEstimates)("UpdateEstimates", -32767.0)
        m_ZeroLengthPipes = Me.CreateSimVar(Of Solver.en_ZeroLengthPipes)("IgnoreZeroLengthPipes", Solver.en_ZeroLengthPipes.IncludeInNetwork, -32767.0)
        m_InitalPressure = Me.CreateSimVar(Of Double)("InitalPressure", -32767.0, Common.en_UnitEnum.Pressure)
        m_LengthMultiplier = Me.CreateSimVar(Of Double)("LengthMultiplier", -32767.0)
        m_InitPhaseMethodForSizing = Me.CreateSimVar(Of Common.en_PhaseMethod)("InitPhaseMethodForSizing", -32767.0)
        m_CarbonMinTemp = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "Temperature"), "CarbonMinTemp", -32767.0, Common.en_UnitEnum.Temperature)
        m_CarbonMaxTemp = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "Temperature"), "CarbonMaxTemp", -32767.0, Common.en_UnitEnum.Temperature)
        m_StainlessMinTemp = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "Temperature"), "StainlessMinTemp", -32767.0, Common.en_UnitEnum.Temperature)
        m_StainlessMaxTemp = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "Temperature"), "StainlessMaxTemp", -32767.0, Common.en_UnitEnum.Temperature)
        m_InletFlowCheck = Me.CreateSimVar(Of Double)("InletFlowCheck", -32767.0)
        m_GaugeInletCheck = Me.CreateSimVar(Of Boolean)("GaugeInletCheck", -32767.0)
        ' A default of 1 makes IgnoreInletAsBool return True until the value is set to 0.
        m_IgnoreInlet = Me.CreateSimVar(Of Integer)("IgnoreInlet", 1)
        m_DesignOption = Me.CreateSimVar(Of Boolean)("DesignOption", False)
        ' Defaults to "40", the same value OnDeserialization sets on every load.
        m_DesignSchedule = Me.CreateSimVar(Of String)("DesignSchedule", "40")
        m_SolverEngineOption = Me.CreateSimVar(Of Common.en_SolverOption)("SolverEngine", Common.en_SolverOption.Fnet)
        'aiv
        m_DoAIVScreening = Me.CreateSimVar(Of Boolean)("DoAIVScreening", False)
        ' The default selection is FixedAPI, so a new solver builds the preset fixed screen on the
        ' first AIVScreen read.
        m_AIVScreeningSelection = Me.CreateSimVar(Of Common.en_AIVScreeningSelection)("AIVScreeningSelection", Common.en_AIVScreeningSelection.FixedAPI)
        m_AIVFixedLimit = Me.CreateSimVar(Of Double)("AIVFixedLimit", 155.0#, Common.en_UnitEnum.Noise)
        m_PublishedAIVCurve = Me.CreateSimVar(Of Common.en_AIVPublishedCurve)("PublishedAIVCurve", Common.en_AIVPublishedCurve.CarucciMueller)
        m_AIVMixedPhaseOption = Me.CreateSimVar(Of Common.en_AIVMixedPhaseOption)("AIVMixedPhaseOption", Common.en_AIVMixedPhaseOption.VaporPhaseOnly)
        m_AIVVaporFractionOption = Me.CreateSimVar(Of Common.en_AIVVaporFractionOption)("AIVVaporFractionOption", Common.en_AIVVaporFractionOption.MassFraction)
        m_AIVVaporFractionLimit = Me.CreateSimVar(Of Double)("AIVVaporFractionLimit", 0.95, Common.en_UnitEnum.Percentage)
        m_AIVFlowBasis = Me.CreateSimVar(Of Common.en_AIVFlowBasis)("AIVFlowBasis", Common.en_AIVFlowBasis.RatedFlow)
    End Sub

    ''' <summary>
    ''' Forwards a status list to the status-bar edit event. Its one-parameter shape lets it act as
    ''' the callback for uiContext.Post, which passes the state object back as the argument. Callers
    ''' in this class send six entries: "0", the edit-status text and four empty strings.
    ''' </summary>
    Public Sub Update(ByVal values As List(Of String))
        ChangeStatusBar.RaiseEditStatusEvent(values)
    End Sub

    ''' <summary>
    ''' Records each message twice: once as an ErrorMessage whose type is MsgType cast to
    ''' en_ErrorType, so numeric types must match that enum, and once as a categorized line in the
    ''' case's Messages. The Messages write is locked because runs call this while their status
    ''' updates are posted to another thread. The lock protects only against writers that lock the
    ''' same object.
    ''' </summary>
    Public Sub AddMessage(ByRef MsgType As Short, ByRef MsgCategory As String, ByRef Msg As String)
        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(CType(MsgType, en_ErrorType), Msg, Nothing, MsgCategory))

        SyncLock FlarenetApplication.Instance.CurrentCase.Messages
            FlarenetApplication.Instance.CurrentCase.Messages.AddMessage(MsgCategory, Msg)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Lists each SimVar in SimVars except Choke as "name = value" in the DataEcho category, with
    ''' doubles shown in their unit, then adds the engine name. The rating, sizing and debottleneck
    ''' runs call it before solving.
    ''' </summary>
    Public Sub DataEcho()

        For Each sim As SimVarBase In Me.SimVars

            Dim strValue As String = If(TypeOf sim Is DoubleSimVar, CType(sim, DoubleSimVar).ToStringWithUnit(), sim.ToString())

            If sim.PropertyName = "Choke" Then
                'Solvers choke with object from scenarios choke
                Continue For
            End If
            AddMessage(Common.en_MsgType.Information, "DataEcho", sim.LocalizedPropertyName + " = " + strValue)
        Next   

        ' Needs m_Engine set. A Nothing engine throws here, and inside a run that exception
        ' reaches the run's handler as a solver failure.
        AddMessage(Common.en_MsgType.Information, "DataEcho", "Engine = " & m_Engine.Name)


    End Sub

    ''' <summary>
    ''' Raises the shared event on the calling thread. It is not posted through uiContext, so
    ''' handlers that touch the UI must marshal for themselves.
    ''' </summary>
    Public Sub UpdateDynamicData()
        RaiseEvent DynamicDataUpdated()
    End Sub

    ''' <summary>
    ''' Each of these properties builds a new list on every read, so a caller may change the result
    ''' freely. Each list holds the values the matching setter accepts; for flashing and two-phase,
    ''' those setters further tie HEM to the Enthalpy option.
    ''' </summary>
    Public ReadOnly Property DefaultLiquidMethods As List(Of Common.en_PSVRatingMethod)
        Get
            Return New List(Of Common.en_PSVRatingMethod) From {Common.en_PSVRatingMethod.APILiquidCertified, Common.en_PSVRatingMethod.APILiquidNonCertified, Common.en_PSVRatingMethod.HEM}
        End Get
    End Property

    Public ReadOnly Property DefaultFlashingMethods As List(Of Common.en_PSVRatingMethod)
        Get
            Return New List(Of Common.en_PSVRatingMethod) From {Common.en_PSVRatingMethod.APIOmega, Common.en_PSVRatingMethod.HEM}
        End Get
    End Property

    Public ReadOnly Property DefaultSteamMethods As List(Of Common.en_PSVRatingMethod)
        Get
            Return New List(Of Common.en_PSVRatingMethod) From {Common.en_PSVRatingMethod.APISteam, Common.en_PSVRatingMethod.APIVapor, Common.en_PSVRatingMethod.HEM}
        End Get
    End Property

    Public ReadOnly Property DefaultVaporMethods As List(Of Common.en_PSVRatingMethod)
        Get
            Return New List(Of Common.en_PSVRatingMethod) From {Common.en_PSVRatingMethod.APIVapor, Common.en_PSVRatingMethod.HEM}
        End Get
    End Property

    ''' <summary>
    ''' Shuts the engine down but keeps the reference, so Engine is not Nothing afterwards. With no
    ''' engine set, the call raises NullReferenceException.
    ''' </summary>
    Public Sub ClearEngine()
        Engine.TerminateEngine()
    End Sub

    ''' <summary>
    ''' Reads and writes the same field as uiContext. Setting it to Nothing makes the run methods
    ''' call status and scenario updates directly on the thread doing the run.
    ''' </summary>
    <Excluded()> _
    Public Property SynchronizationContext() As SynchronizationContext
        Get
            Return uiContext
        End Get
        Set(value As SynchronizationContext)
            uiContext = value
        End Set
    End Property

    ''' <summary>
    ''' Passes every scenario of the case. The DoMe and active-source filter inside
    ''' RunRatingForSelectedScenarios decides which ones are solved.
    ''' </summary>
    Public Sub RunRating()
        RunRatingForSelectedScenarios(FlarenetApplication.Instance.GetScenarios().ToList())
    End Sub

    ''' <summary>
    ''' Solves rating for each listed scenario that has DoMe set and an active source, one after
    ''' another: it makes the scenario current and calls SolveRating. Afterwards the remembered
    ''' scenario is current again, and Dirty is cleared over the AllScenarios scope, which may
    ''' differ from the list given. Example: with three listed scenarios, one of which has no active
    ''' sources, SolveRating runs twice.
    ''' </summary>
    Public Sub RunRatingForSelectedScenarios(scenarios As List(Of Scenario))
        m_IsRunning = True
        ' Remembered so an abort can put the display unit back.
        Dim initialUnit As Common.en_Units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit
        Try
            bAbort = False
            defaultScenario = FlarenetApplication.Instance.GetCurrentScenario
            ' The full model data is pushed once before the loop, not again for each scenario.
            Engine.PushFullData()
            Me.DataEcho()

            For Each Scen As Scenario In scenarios
                If Scen.DoMe And Not Scen.HasNoActiveSources Then
                    Dim msg As String
                    'Setting the current scenario
                    FlarenetApplication.Instance.CurrentCase.CurrentScenario = Scen
                    ' Post queues the update on the context's thread and returns at once, so the
                    ' view may refresh after SolveRating has started. Without a context, the
                    ' update runs here synchronously.
                    If uiContext Is Nothing Then
                        FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges(Me)
                    Else
                        uiContext.Post(AddressOf FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges, Me)
                    End If
                    msg = FnetResources.Resources.Print_Scenario & Scen.Name.Trim
                    AddMessage(Common.en_MsgType.Information, "Solver", msg)
                    FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddTraceMessage(msg)

                    Me.Engine.SolveRating()

                    ' When the ViewPhaseProperties preference is 0, RemovePhase is called on every
                    ' result of the scenario just solved.
                    If FlarenetApplication.Instance.GetPreferences().ViewPhaseProperties = 0 Then
                        For Each res As Result In Scen.Results
                            res.RemovePhase()
                        Next
                    End If

                End If
            Next

            ' On success the starting scenario is made current again and submitted the same way as
            ' inside the loop.
            FlarenetApplication.Instance.CurrentCase.CurrentScenario = defaultScenario
            If uiContext Is Nothing Then
                FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges(Me)
            Else
                uiContext.Post(AddressOf FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges, Me)
            End If

            SetScenariosDirtyStatusAfterSolved(False)

        Catch ex As Exception
            ' An abort, signalled by bAbort, restores the display unit and the starting scenario
            ' without logging. Any other exception is logged as Solver Failure and the status bar
            ' is reset to the edit state.
            m_SimulationStatus = Common.en_EngineStatus.hasError
            If bAbort Then
                If FlarenetApplication.Instance.CurrentCase.GetCurrentUnit <> initialUnit Then
                    FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(initialUnit)
                End If

                FlarenetApplication.Instance.CurrentCase.CurrentScenario = defaultScenario
                If uiContext Is Nothing Then
                    FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges(Me)
                Else
                    uiContext.Post(AddressOf FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges, Me)
                End If

            Else
                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error, "Solver Failure", ex))
                If uiContext Is Nothing Then
                    Update(New List(Of String)(New String() {CStr(0), FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty}))
                Else
                    uiContext.Post(AddressOf Update, New List(Of String)(New String() {CStr(0), FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty}))
                End If
            End If
        Finally
            ' Runs on every outcome: sizing errors are synced into the error list, the engine
            ' tidies up, the done status is raised, and the running flag is cleared last.
            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.SyncWithSizingErrors()
            Me.Engine.TidyUpAfterSolve()
            If uiContext Is Nothing Then
                ChangeStatusBar.RaiseDoneStatusEvent()
            Else
                uiContext.Post(Sub() ChangeStatusBar.RaiseDoneStatusEvent(), Nothing)
            End If
            m_IsRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' Echoes the options, then sizes the network through a Design built with False; this method
    ''' itself neither pushes data nor loops over scenarios. Error handling and cleanup follow
    ''' RunRatingForSelectedScenarios, except that an abort restores only the display unit, since no
    ''' scenario was switched here.
    ''' </summary>
    Public Sub RunDesign()
        m_IsRunning = True
        Dim initialUnit As Common.en_Units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit
        Try
            bAbort = False
            Me.DataEcho()
            Dim dsign As New FlarenetFramework.NetworkSolver.Design(False)
            dsign.Sizer()
            SetScenariosDirtyStatusAfterSolved(False)
        Catch ex As Exception
            m_SimulationStatus = Common.en_EngineStatus.hasError
            If bAbort Then
                If FlarenetApplication.Instance.CurrentCase.GetCurrentUnit <> initialUnit Then
                    FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(initialUnit)
                End If
            Else
                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error, "Solver Failure", ex))
                If uiContext Is Nothing Then
                    FlarenetApplication.Instance.GetSolver.Update(New List(Of String)(New String() {CStr(0), FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty}))
                Else
                    uiContext.Post(AddressOf FlarenetApplication.Instance.GetSolver.Update, New List(Of String)(New String() {CStr(0), FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty}))
                End If
                Thread.Sleep(10)
            End If
        Finally
            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.SyncWithSizingErrors()
            Me.Engine.TidyUpAfterSolve()
            If uiContext Is Nothing Then
                ChangeStatusBar.RaiseDoneStatusEvent()
            Else

                uiContext.Post(Sub() ChangeStatusBar.RaiseDoneStatusEvent(), Nothing)
            End If
            m_IsRunning = False
            Thread.Sleep(10)
        End Try
    End Sub

    ''' <summary>
    ''' Same as RunDesign except that the Design is built with True; a change to either method
    ''' usually needs the same change in the other.
    ''' </summary>
    Public Sub RunDeBottleneck()
        m_IsRunning = True
        Dim initialUnit As Common.en_Units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit
        Try
            bAbort = False
            Me.DataEcho()
            Dim dsign As New FlarenetFramework.NetworkSolver.Design(True)
            dsign.Sizer()
            SetScenariosDirtyStatusAfterSolved(False)
        Catch ex As Exception
            m_SimulationStatus = Common.en_EngineStatus.hasError
            If bAbort Then
                If FlarenetApplication.Instance.CurrentCase.GetCurrentUnit <> initialUnit Then
                    FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(initialUnit)
                End If
            Else
                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error, "Solver Failure", ex))
                If uiContext Is Nothing Then
                    FlarenetApplication.Instance.GetSolver.Update(New List(Of String)(New String() {CStr(0), FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty}))
                Else
                    uiContext.Post(AddressOf FlarenetApplication.Instance.GetSolver.Update, New List(Of String)(New String() {CStr(0), FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty}))
                End If

                Thread.Sleep(10)
            End If
        Finally
            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.SyncWithSizingErrors()
            Me.Engine.TidyUpAfterSolve()
            If uiContext Is Nothing Then
                ChangeStatusBar.RaiseDoneStatusEvent()
            Else
                uiContext.Post(Sub() ChangeStatusBar.RaiseDoneStatusEvent(), Nothing)
            End If
            m_IsRunning = False
            Thread.Sleep(10)
        End Try
    End Sub

    ''' <summary>
    ''' Dynamic run on the current scenario: clears the case messages, casts the engine to
    ''' IDynamicSolverEngine and runs it, logging the scenario line after the run returns. An engine
    ''' without that interface gives the unsupported-engine error and leaves SimulationStatus alone,
    ''' while any other exception sets hasError. No TidyUpAfterSolve follows.
    ''' </summary>
    Public Sub RunDynamics()
        m_IsRunning = True

        Try
            bAbort = False
            FlarenetApplication.Instance.CurrentCase.Messages.ClearMessages()

            ' Taken before the run, so the logged name is the scenario that was current when the
            ' run started.
            Dim cur As Scenario = FlarenetApplication.Instance.GetCurrentScenario
            CType(Engine, IDynamicSolverEngine).RunDynamic()

            Dim msg As String = FnetResources.Resources.Print_Scenario & cur.Name.Trim

            AddMessage(Common.en_MsgType.Information, "Solver", msg)
            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddTraceMessage(msg)

        Catch ex As InvalidCastException
            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error, FnetResources.Resources.Dynamics_UnsupportedEngine, ex))
            Dim values As New List(Of String)(New String() {CStr(0), FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty})
            If uiContext Is Nothing Then
                Me.Update(values)
            Else
                uiContext.Post(AddressOf Update, values)
            End If
        Catch ex As Exception
            m_SimulationStatus = Common.en_EngineStatus.hasError
            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error, "Solver Failure", ex))
            If uiContext Is Nothing Then
                Update(New List(Of String)(New String() {CStr(0), FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty}))
            Else
                uiContext.Post(AddressOf Update, New List(Of String)(New String() {CStr(0), FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty}))
            End If
        Finally

            If uiContext Is Nothing Then
                ChangeStatusBar.RaiseDoneStatusEvent()
            Else
                uiContext.Post(Sub() ChangeStatusBar.RaiseDoneStatusEvent(), Nothing)
            End If
            m_IsRunning = False

        End Try
    End Sub

    ''' <summary>
    ''' Rates the inlet lines of the given sources in three engine steps, in this order: setup data,
    ''' then segment data for these sources, then the solve. An engine without
    ''' IInletLineSolverEngine yields the not-supported error, and any other exception yields the
    ''' failure error. Unlike the other runs, it raises no status-bar event.
    ''' </summary>
    Public Sub RunInletLineRating(sources As List(Of SourceBase))
        Dim initialUnit As Common.en_Units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit
        Dim defaultScenario As Scenario = FlarenetApplication.Instance.GetCurrentScenario
        Dim errorManager As ErrorMessageManager = FlarenetApplication.Instance.CurrentCase.ErrorMessageManager
        Try
            m_IsRunning = True
            Dim engineInletLine As IInletLineSolverEngine = CType(Engine, IInletLineSolverEngine)
            'Push the system setups
            engineInletLine.PushInletLineSetupData()
            'Push the inlet line segment data to the solver
            engineInletLine.PushInletLineSegmentData(sources)
            'Solve Inner Network Rating for Selected Sources
            engineInletLine.SolveInletLineRating(sources)
        Catch ex As InvalidCastException
            errorManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error, FnetResources.Resources.InletLineRatingNotSupported, ex))
        Catch ex As Exception
            errorManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error, FnetResources.Resources.InletLineRatingFailure, ex))
        Finally
            ' The display unit is set back unconditionally, on success and failure alike.
            FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(initialUnit)
            m_IsRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' Every exception is swallowed, including a failed cast, so the caller gets no error.
    ''' m_IsRunning is cleared only when StopDynamic returned normally.
    ''' </summary>
    Public Sub StopDynamics()
        Try
            CType(Engine, IDynamicSolverEngine).StopDynamic()
            m_IsRunning = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Empties every data logger's time array and variable histories, then reruns the rating solve
    ''' for the current scenario; it does nothing while a run is in progress. The data is pushed,
    ''' the scenario is submitted before and after the solve, and Dirty is cleared over the
    ''' AllScenarios scope.
    ''' </summary>
    Public Sub ResetDynamics()
        If m_IsRunning = True Then
            Return
        End If
        For Each logger As DataLoggerObject In FlarenetApplication.Instance.GetSolver.Dynamic.ListDataLoggerObjects
            logger.TimeArray.Clear()
            For Each history As VariableHistory In logger.VariableHistoryList
                history.Histrory.Clear()
            Next
        Next

        m_IsRunning = True

        Dim defaultScenario As Scenario
        Try
            bAbort = False
            ' Replaces the context held until now with the calling thread's. Calling from a thread
            ' without one sets uiContext to Nothing, and later updates from every run then execute
            ' directly.
            uiContext = System.Threading.SynchronizationContext.Current
            defaultScenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
            Engine.PushFullData()

            If uiContext Is Nothing Then
                FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges(Me)
            Else
                uiContext.Post(AddressOf FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges, Me)
            End If

            Dim msg As String = FnetResources.Resources.Print_Scenario & defaultScenario.Name.Trim
            AddMessage(Common.en_MsgType.Information, "Solver", msg)
            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddTraceMessage(msg)

            Me.Engine.SolveRating()

            If FlarenetApplication.Instance.GetPreferences().ViewPhaseProperties = 0 Then
                For Each res As Result In defaultScenario.Results
                    res.RemovePhase()
                Next
            End If

            If uiContext Is Nothing Then
                FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges(Me)
            Else
                uiContext.Post(AddressOf FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges, Me)
            End If
            SetScenariosDirtyStatusAfterSolved(False)

        Catch ex As Exception
            m_SimulationStatus = Common.en_EngineStatus.hasError
            ' An abort only resubmits the scenario. Unlike the rating run, there is nothing else
            ' to restore, because the current scenario was never switched.
            If bAbort Then
                If uiContext Is Nothing Then
                    FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges(Me)
                Else
                    uiContext.Post(AddressOf FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges, Me)
                End If
            Else

                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Error, "Solver Failure", ex))
                If uiContext Is Nothing Then
                    Update(New List(Of String)(New String() {CStr(0), FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty}))
                Else
                    uiContext.Post(AddressOf Update, New List(Of String)(New String() {CStr(0), FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty}))
                End If
            End If
        Finally

            Me.Engine.TidyUpAfterSolve()
            If uiContext Is Nothing Then
                ChangeStatusBar.RaiseDoneStatusEvent()
            Else
                uiContext.Post(Sub() ChangeStatusBar.RaiseDoneStatusEvent(), Nothing)
            End If
            m_IsRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' Applies bDirty over the AllScenarios scope: through the scenario manager for all, to the
    ''' current scenario only, or to each CalculateMe scenario. Callers in this class pass False
    ''' after a run completes without exception. Any other enum value leaves every scenario
    ''' untouched.
    ''' </summary>
    Private Sub SetScenariosDirtyStatusAfterSolved(bDirty As Boolean)
        If AllScenarios = Common.en_CalculateScenarios.AllScenarios Then

            FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(bDirty)

        ElseIf AllScenarios = Common.en_CalculateScenarios.CurrentScenario Then
            FlarenetApplication.Instance.CurrentCase.CurrentScenario.Dirty = bDirty

        ElseIf AllScenarios = Common.en_CalculateScenarios.SelectedScenarios Then

            For Each Scen As Scenario In FlarenetApplication.Instance.GetScenarios()
                If Scen.CalculateMe Then

                    Scen.Dirty = bDirty

                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets bAbort before asking the engine to stop. When the stop surfaces as an exception inside
    ''' a run, the run's handler sees the flag and takes the quiet path; a run that returns normally
    ''' afterwards follows the success path. m_IsRunning is cleared at once, before the run's own
    ''' Finally has executed.
    ''' </summary>
    Public Sub Abort()
        Me.bAbort = True
        Me.Engine.Abort()
        m_IsRunning = False
    End Sub

    <Excluded()> _
    Public ReadOnly Property IsRunning() As Boolean
        Get
            Return Me.m_IsRunning
        End Get
    End Property

    ''' <summary>
    ''' Makes Engine match SolverEngine. For the option paired with HydraSolverEngine and for Fnet,
    ''' an engine of another type, or no engine, is terminated if present and replaced through
    ''' objFactory.CreateSolver. Each unit operation then has its engine-side object rebuilt through
    ''' CreateSolverUOAfterDeserializing. Any other option is taken as already correct.
    ''' </summary>
    Public Sub CheckSolverEngine()
        Dim bCorrectEngine As Boolean = True

        If Me.SolverEngine = Common.en_SolverOption.HYSYS Then
            bCorrectEngine = TypeOf (Me.Engine) Is HydraSolverEngine

        ElseIf Me.SolverEngine = Common.en_SolverOption.Fnet Then
            bCorrectEngine = TypeOf (Me.Engine) Is FnetSolverEngine
        End If


        ' Example: SolverEngine Fnet with a HydraSolverEngine in place terminates that engine,
        ' builds a new one and rebuilds all unit operations. With Engine Nothing, the termination
        ' step is skipped but the rest still runs.
        If Not bCorrectEngine Then
            If Not Me.Engine Is Nothing Then
                Engine.TerminateEngine()
            End If

            'Calling Factory class to create Solver Engine
            objFactory.CreateSolver(Me)

            For Each uo As UnitOperationBase In FlarenetApplication.Instance.CurrentCase.UnitOpManager.UnitOpertionObjects()
                objFactory.CreateSolverUOAfterDeserializing(uo)
            Next
        End If

        ' Runs on every call with the Fnet option, even when no engine was replaced: the property
        ' source is forced to Native and the unsupported-source warning is logged each time.
        If Me.SolverEngine = Common.en_SolverOption.Fnet Then
            FlarenetApplication.Instance.CurrentCase.PropertySource = Common.en_PropertySource.Native
            Me.AddMessage(1, "Solver", FnetResources.Resources.Warn_UnSupported_PropertySource)
        End If
    End Sub

    ''' <summary>
    ''' Completes loading: keeps a context already present, otherwise takes the current thread's. It
    ''' also sets DesignOption and DesignSchedule back to False and "40", so the values stored with
    ''' the case are not kept.
    ''' </summary>
    Public Overrides Sub OnDeserialization(sender As Object)
        MyBase.OnDeserialization(sender)
        If uiContext Is Nothing Then
            uiContext = System.Threading.SynchronizationContext.Current
        End If
        m_DesignOption.Value = False
        m_DesignSchedule.Value = "40"

    End Sub

#Region "Serialize and Deserialize"

    ''' <summary>
    ''' Reads the two extra entries written by GetObjectData. A SerializationException, for example
    ''' from a stored case without DynamicSolver, is swallowed, and the CustomAIVCurve read after it
    ''' is then skipped as well. The curve keeps the empty instance from its field initializer, and
    ''' Dynamic creates a dynamic solver on first use if none was read.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            m_DynSolver = CType(info.GetValue("DynamicSolver", GetType(DynamicSolver)), DynamicSolver)
            m_CustomAIVCurve = CType(info.GetValue("CustomAIVCurve", GetType(AIVCurve)), AIVCurve)
        Catch ex As System.Runtime.Serialization.SerializationException
        End Try

    End Sub

    ''' <summary>
    ''' Writes the same two keys the serialization constructor reads. Renaming either key on one
    ''' side only makes loading fall back as that constructor describes.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("DynamicSolver", m_DynSolver, GetType(DynamicSolver))
        info.AddValue("CustomAIVCurve", m_CustomAIVCurve, GetType(AIVCurve))
    End Sub

    ''' <summary>
    ''' Shared, so the definition can be fetched without an instance. All the work is done by
    ''' BaseObject.GetDefinitionXML for the Solver type.
    ''' </summary>
    Public Shared Function GetDefinitionXML(ByVal root As XElement, ByVal operation As String, ByVal operationValue As String, ByVal defType As String) As XElement
        Return BaseObject.GetDefinitionXML(root, operation, operationValue, defType, GetType(Solver), -1)
    End Function

#End Region

#Region "Extract Data To Xml"

    ''' <summary>
    ''' Creates the parent data element first, then returns what the base builds for the same root,
    ''' definition node and type.
    ''' </summary>
    Public Overrides Function GetXMLData(root As XElement, defNode As XElement, defType As String, ParamArray args() As Object) As System.Xml.Linq.XElement
        MyBase.CreateParentDataElement(root, defNode, defType)
        Return MyBase.GetXMLData(root, defNode, defType)
    End Function

#End Region

    ''' <summary>
    ''' Only 0 counts as False; any other value, including the default 1 or a negative one, returns
    ''' True. Example: IgnoreInlet = 2 gives True.
    ''' </summary>
    Public Function IgnoreInletAsBool() As Boolean

        If m_IgnoreInlet.Value = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

End Class
