' Keeps one source's inputs and results for one scenario as named SimVars, flashes its composition
' through a physical property package, checks the results against solver and scenario limits, and
' carries the data through serialization, copying and XML. The constructor body expects the
' SimVars that InitializeSimVars creates to exist already, and RecallFixUp migrates loaded data
' afterwards. CalculateEx fills the flash results, callers store the calculated pressures,
' densities and velocities, AnalyseResults turns those into problem flags and messages, and
' ClearResults resets them. Missing values are -32767, which the derived properties return when an
' input is absent. The owned Composition shares the source and scenario names.
Imports System.Runtime.Serialization
Imports System.Globalization
Imports System.Linq
Imports System.Xml.Linq
Imports AspenTech.Hydraulics.PropertyUtilities
Imports FnetResources
<Serializable()>
Public Class SourceData
    Inherits BaseObject
    ''' <summary>
    ''' Setting the scenario name also writes it into the owned Composition, keeping the two
    ''' aligned; SetXMLData finds non-contained composition data by matching both SourceName and
    ''' ScenarioName, so the names on this object and its composition must agree.
    ''' </summary>
    Public Property ScenarioName() As String
        Get
            Return m_ScenarioName.Value
        End Get
        Set(ByVal value As String)
            m_ScenarioName.Value = value
            m_Composition.ScenarioName = value
        End Set
    End Property
    ''' <summary>
    ''' As with ScenarioName, every new source name is mirrored into the Composition.
    ''' </summary>
    Public Property SourceName() As String
        Get
            Return m_SourceName.Value
        End Get
        Set(ByVal value As String)
            m_SourceName.Value = value
            m_Composition.SourceName = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only SimVar properties like this one hand out the SimVar itself, so callers change its
    ''' Value or InternalValue in place; MolarFlow, Energy and VolFlowincalc all read
    ''' MassFlow.Value.
    ''' </summary>
    Public ReadOnly Property MassFlow() As DoubleSimVar
        Get
            Return m_MassFlow
        End Get
    End Property
    ''' <summary>
    ''' Ignored feeds AnalyseResults: it can suppress the MABP message, it clears the inlet
    ''' pressure-drop flag when the solver's IgnoreInletAsBool is set, and it skips the temperature
    ''' check.
    ''' </summary>
    Public Property Ignored() As Boolean
        Get
            Return m_Ignored.Value
        End Get
        Set(ByVal Value As Boolean)
            m_Ignored.Value = Value
        End Set
    End Property
    ''' <summary>
    ''' PresAllow is the limit the MABP check in AnalyseResults compares the back pressure against;
    ''' the constructor gives it an internal value of 500.
    ''' </summary>
    Public ReadOnly Property PresAllow() As DoubleSimVar
        Get
            Return m_PresAllow
        End Get
    End Property
    ''' <summary>
    ''' When the solver's enthalpy option is IsentropicFlash, CalculateEx flashes at this
    ''' temperature instead of the one derived from a subcool or superheat specification.
    ''' </summary>
    Public ReadOnly Property OutletTemperature() As DoubleSimVar
        Get
            Return m_OutletTemperature
        End Get
    End Property

    ''' <summary>
    ''' InletTemp holds an absolute temperature when InletTempSpec is Actual and an offset from a
    ''' saturation temperature otherwise; OnPropertyChanged swaps its unit type between Temperature
    ''' and DeltaTemperature to match.
    ''' </summary>
    Public ReadOnly Property InletTemp() As DoubleSimVar
        Get
            Return m_InletTemp
        End Get
    End Property
    Public Property InletTempSpec() As Common.en_TemperatureSpec
        Get
            Return m_InletTempSpec.Value
        End Get
        Set(ByVal Value As Common.en_TemperatureSpec)
            m_InletTempSpec.Value = Value
        End Set
    End Property
    Public ReadOnly Property InletPressure() As DoubleSimVar
        Get
            Return m_InletPressure
        End Get
    End Property
    Friend Property LockMABP() As Boolean
        Get
            Return m_LockMABP.Value
        End Get
        Set(ByVal Value As Boolean)
            m_LockMABP.Value = Value
        End Set
    End Property
    ''' <summary>
    ''' UserSpecifiedMABP stores nothing of its own; it reads and writes the negation of LockMABP,
    ''' so setting it True clears the lock, and a new source (LockMABP False) reports True.
    ''' </summary>
    <ExcludedAttribute()>
    Public Property UserSpecifiedMABP() As Boolean
        Get
            Return Not m_LockMABP.Value
        End Get
        Set(ByVal Value As Boolean)
            m_LockMABP.Value = Not Value
        End Set
    End Property
    ''' <summary>
    ''' ModelDefault means the solver's VLE option is used; any other value is cast directly to
    ''' Solver.en_OptionsVLE in CreatePPkgStream and CalculateEx, so both enumerations must keep
    ''' matching numeric values.
    ''' </summary>
    Public Property VLEMethod() As Common.en_VLEMethod
        Get
            Return m_VLEMethod.Value
        End Get
        Set(ByVal Value As Common.en_VLEMethod)
            m_VLEMethod.Value = Value
        End Set
    End Property
    Public Property FittingLossMethod() As Common.en_FittingLossMethod
        Get
            Return m_FittingLossMethod.Value
        End Get
        Set(ByVal Value As Common.en_FittingLossMethod)
            m_FittingLossMethod.Value = Value
        End Set
    End Property
    Public Property IsothermalPressureDrop() As Common.en_YesNo
        Get
            Return m_IsothermalPressureDrop.Value
        End Get
        Set(ByVal Value As Common.en_YesNo)
            m_IsothermalPressureDrop.Value = Value
        End Set
    End Property
    Public Property TwoPhaseCorrection() As Common.en_YesNo
        Get
            Return m_TwoPhaseCorrection.Value
        End Get
        Set(ByVal Value As Common.en_YesNo)
            m_TwoPhaseCorrection.Value = Value
        End Set
    End Property
    Public Property SwageMethod() As Common.en_SwageMethod
        Get
            Return m_SwageMethod.Value
        End Get
        Set(ByVal Value As Common.en_SwageMethod)
            m_SwageMethod.Value = Value
        End Set
    End Property
    Public ReadOnly Property CompressibleTransition() As DoubleSimVar
        Get
            Return m_CompressibleTransition
        End Get
    End Property
    Public ReadOnly Property VapourFraction() As DoubleSimVar
        Get
            Return m_VapourFraction
        End Get
    End Property
    Public ReadOnly Property VapourMolWt() As DoubleSimVar
        Get
            Return m_VapourMolWt
        End Get
    End Property
    Public Property IsentropicEfficiency() As Double
        Get
            Return m_IsentropicEfficiency.Value
        End Get
        Set(ByVal Value As Double)
            m_IsentropicEfficiency.Value = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept for loaded data: RecallFixUp translates any value other than Obsolete into RatingCode
    ''' (plus RatingMethod for HEM) and then resets this to Obsolete, which is also the constructor
    ''' default.
    ''' </summary>
    Public Property SizingMethod() As Common.en_SizeMethod
        Get
            Return m_SizingMethod.Value
        End Get
        Set(ByVal Value As Common.en_SizeMethod)
            m_SizingMethod.Value = Value
        End Set
    End Property
    Public Property RatingCode() As Common.en_PSVRatingCode
        Get
            Return m_RatingCode.Value
        End Get
        Set(ByVal Value As Common.en_PSVRatingCode)
            m_RatingCode.Value = Value
        End Set
    End Property
    Public Property RatingPhase() As Common.en_PSVPhase
        Get
            Return m_RatingPhase.Value
        End Get
        Set(ByVal Value As Common.en_PSVPhase)
            m_RatingPhase.Value = Value
        End Set
    End Property
    Public Property RatingMethod() As Common.en_PSVRatingMethod
        Get
            Return m_RatingMethod.Value
        End Get
        Set(ByVal Value As Common.en_PSVRatingMethod)
            m_RatingMethod.Value = Value
        End Set
    End Property
    Public ReadOnly Property BackPressure() As DoubleSimVar
        Get
            Return m_BackPressure
        End Get
    End Property
    Public Property MultiPhaseCd() As Double
        Get
            Return m_MultiPhaseCd.Value
        End Get
        Set(ByVal Value As Double)
            m_MultiPhaseCd.Value = Value
        End Set
    End Property
    Public Property LiquidCd() As Double
        Get
            Return m_LiquidCd.Value
        End Get
        Set(ByVal Value As Double)
            m_LiquidCd.Value = Value
        End Set
    End Property
    Public Property VaporCd() As Double
        Get
            Return m_VaporCd.Value
        End Get
        Set(ByVal Value As Double)
            m_VaporCd.Value = Value
        End Set
    End Property
    Public Property Kb() As Double
        Get
            Return m_Kb.Value
        End Get
        Set(ByVal Value As Double)
            m_Kb.Value = Value
        End Set
    End Property
    Public Property RuptureDisk() As Boolean
        Get
            Return m_RuptureDisk.Value
        End Get
        Set(ByVal Value As Boolean)
            m_RuptureDisk.Value = Value
        End Set
    End Property
    ''' <summary>
    ''' PresCalc is the calculated pressure shown as the static outlet value by Pressure(1) and
    ''' StaticBackPressure, subtracted in StaticPresDropForSummary, and used by the MABP check;
    ''' ClearResults resets it to the sentinel.
    ''' </summary>
    Public ReadOnly Property PresCalc() As DoubleSimVar
        Get
            Return m_PresCalc
        End Get
    End Property
    Public ReadOnly Property DenCalc() As DoubleSimVar
        Get
            Return m_DenCalc
        End Get
    End Property
    Public ReadOnly Property VelCalcNonRated() As DoubleSimVar
        Get
            Return m_VelCalcNonRated
        End Get
    End Property
    Public ReadOnly Property VelCalcRated() As DoubleSimVar
        Get
            Return m_VelCalcRated
        End Get
    End Property
    ''' <summary>
    ''' Picks the rated or non-rated velocity SimVar by the ShowRatedProperties preference on every
    ''' read, so PresTotalCalc, MachNo and RhoV2Calc change with that preference, while MachNoUsed,
    ''' RhoV2CalcUsed and the velocity check in AnalyseResults always use the rated value.
    ''' </summary>
    Public ReadOnly Property VelCalc() As DoubleSimVar
        Get
            If FlarenetApplication.Instance.GetPreferences.ShowRatedProperties = Common.en_DefaultNo.Yes Then
                Return m_VelCalcRated
            End If
            Return m_VelCalcNonRated
        End Get
    End Property
    Public Property IsRestrictedLift() As Boolean
        Get
            Return m_IsRestrictedLift.Value
        End Get
        Set(ByVal Value As Boolean)
            m_IsRestrictedLift.Value = Value
        End Set
    End Property
    Public ReadOnly Property RestrictedLiftFrac() As DoubleSimVar
        Get
            Return m_RestrictedLiftFrac
        End Get
    End Property
    Public Property IsChoked() As Boolean
        Get
            Return m_IsChoked.Value
        End Get
        Set(ByVal Value As Boolean)
            m_IsChoked.Value = Value
        End Set
    End Property
    Public Property TempCalc() As DoubleSimVar
        Get
            Return m_TempCalc
        End Get
        Set(ByVal value As DoubleSimVar)
            m_TempCalc = value
        End Set
    End Property
    Public Property SPLCalc() As DoubleSimVar
        Get
            Return m_SPLCalc
        End Get
        Set(ByVal value As DoubleSimVar)
            m_SPLCalc = value
        End Set
    End Property
    Public Property ChokeMethod() As Integer
        Get
            Return m_ChokeMethod.Value
        End Get
        Set(ByVal Value As Integer)
            m_ChokeMethod.Value = Value
        End Set
    End Property
    Public ReadOnly Property Energy() As DoubleSimVar
        Get
            Return m_Energy
        End Get
    End Property
    Public ReadOnly Property Enthalpy() As DoubleSimVar
        Get
            Return m_Enthalpy
        End Get
    End Property
    Public ReadOnly Property Entropy() As DoubleSimVar
        Get
            Return m_Entropy
        End Get
    End Property
    ''' <summary>
    ''' CalculateEx writes the quality from phase property slot 1, storing 0 instead of the
    ''' sentinel, and RecallFixUp turns a loaded -32767 into 0.
    ''' </summary>
    Public Property Quality() As Double
        Get
            Return m_Quality.Value
        End Get
        Set(ByVal Value As Double)
            m_Quality.Value = Value
        End Set
    End Property
    Public ReadOnly Property Tempincalc() As DoubleSimVar
        Get
            Return m_Tempincalc
        End Get
    End Property
    <ExcludedAttribute()> _
    Public ReadOnly Property VolFlowincalc() As Double
        Get
            ' Starts at the sentinel and is replaced only when mass flow and inlet density are
            ' both set; for example 3600 over a density of 12 gives 300, in whatever display units
            ' those two Values carry.
            Dim result As Double = -32767
            If Not Common.IsEmpty(MassFlow.Value) And Not Common.IsEmpty(InletDensity.Value) Then
                result = MassFlow.Value / InletDensity.Value
            End If
            Return result
        End Get
    End Property
    Public ReadOnly Property SonicCalc() As DoubleSimVar
        Get
            Return m_SonicCalc
        End Get
    End Property
    Public Property NonRecoverablePresDrop() As Double
        Get
            Return m_NonRecoverablePresDrop.Value
        End Get
        Set(ByVal Value As Double)
            m_NonRecoverablePresDrop.Value = Value
        End Set
    End Property
    Public ReadOnly Property InletVelocityNonRated() As DoubleSimVar
        Get
            Return m_InletVelocityNonRated
        End Get
    End Property
    Public ReadOnly Property InletVelocityRated() As DoubleSimVar
        Get
            Return m_InletVelocityRated
        End Get
    End Property
    ''' <summary>
    ''' Same rated/non-rated switch as VelCalc; InletPresTotalCalc reads its velocity through this
    ''' property.
    ''' </summary>
    Public ReadOnly Property InletVelocity() As DoubleSimVar
        Get
            If FlarenetApplication.Instance.GetPreferences.ShowRatedProperties = Common.en_DefaultNo.Yes Then
                Return m_InletVelocityRated
            End If
            Return m_InletVelocityNonRated
        End Get
    End Property
    ''' <summary>
    ''' CalculateEx writes the inlet density twice, first from the stream's bulk phase and then from
    ''' the bulk phase properties; VolFlowincalc and InletPresTotalCalc read it.
    ''' </summary>
    Public Property InletDensity() As DoubleSimVar
        Get
            Return m_InletDensity
        End Get
        Set(ByVal value As DoubleSimVar)
            m_InletDensity = value
        End Set
    End Property
    Public Property StaticPresDrop() As Double
        Get
            Return m_StaticPresDrop.Value
        End Get
        Set(ByVal Value As Double)
            m_StaticPresDrop.Value = Value
        End Set
    End Property

    Public Property TotalPresDrop() As Double
        Get
            Return m_TotalPresDrop.Value
        End Get
        Set(ByVal Value As Double)
            m_TotalPresDrop.Value = Value
        End Set
    End Property
    ''' <summary>
    ''' AnalyseResults sets this overall flag alongside most of the specific flags and on its own
    ''' for the mechanical back pressure check; Violation reads only the specific flags, never this
    ''' one.
    ''' </summary>
    Public Property HasProblem() As Boolean
        Get
            Return m_HasProblem.Value
        End Get
        Set(ByVal value As Boolean)
            m_HasProblem.Value = value
        End Set
    End Property
    Public Property HeaderVapourFraction() As Double
        Get
            Return m_HeaderVapourFraction.Value
        End Get
        Set(ByVal Value As Double)
            m_HeaderVapourFraction.Value = Value
        End Set
    End Property
    Public Property HeaderVapourMolWt() As Double
        Get
            Return m_HeaderVapourMolWt.Value
        End Get
        Set(ByVal Value As Double)
            m_HeaderVapourMolWt.Value = Value
        End Set
    End Property
    Public Property HasProblemDp() As Boolean
        Get
            Return m_HasProblemDp.Value
        End Get
        Set(ByVal value As Boolean)
            m_HasProblemDp.Value = value
        End Set
    End Property
    Public Property HasProblemVel() As Boolean
        Get
            Return m_HasProblemVel.Value
        End Get
        Set(ByVal value As Boolean)
            m_HasProblemVel.Value = value
        End Set
    End Property
    Public Property HasProblemMach() As Boolean
        Get
            Return m_HasProblemMach.Value
        End Get
        Set(ByVal value As Boolean)
            m_HasProblemMach.Value = value
        End Set
    End Property
    Public Property HasProblemChoke() As Boolean
        Get
            Return m_HasProblemChoke.Value
        End Get
        Set(ByVal value As Boolean)
            m_HasProblemChoke.Value = value
        End Set
    End Property
    Public Property HasProblemRhoV2() As Boolean
        Get
            Return m_HasProblemRhoV2.Value
        End Get
        Set(ByVal value As Boolean)
            m_HasProblemRhoV2.Value = value
        End Set
    End Property
    Public Property HasProblemPres() As Boolean
        Get
            Return m_HasProblemPres.Value
        End Get
        Set(ByVal value As Boolean)
            m_HasProblemPres.Value = value
        End Set
    End Property
    Public Property HasProblemTemp() As Boolean
        Get
            Return m_HasProblemTemp.Value
        End Get
        Set(ByVal value As Boolean)
            m_HasProblemTemp.Value = value
        End Set
    End Property
    ''' <summary>
    ''' AnalyseResults uses VfCalc to choose velocity limits: above 0 brings in the vapour limit and
    ''' below 1 the liquid limit, so a value between them is tested against both.
    ''' </summary>
    Public Property VfCalc() As Double
        Get
            Return m_VfCalc.Value
        End Get
        Set(ByVal Value As Double)
            m_VfCalc.Value = Value
        End Set
    End Property
    Public Property StagnationEnthalpy() As Double
        Get
            Return m_StagnationEnthalpy.Value
        End Get
        Set(ByVal Value As Double)
            m_StagnationEnthalpy.Value = Value
        End Set
    End Property
    Public Property StagnationEnthalpyCalc() As Double
        Get
            Return m_StagnationEnthalpyCalc.Value
        End Get
        Set(ByVal Value As Double)
            m_StagnationEnthalpyCalc.Value = Value
        End Set
    End Property
    Public Property FlowPathCount() As Integer
        Get
            Return m_FlowPathCount.Value
        End Get
        Set(ByVal Value As Integer)
            m_FlowPathCount.Value = Value
        End Set
    End Property
    Public Property FlowPathName() As String
        Get
            Return m_FlowPathName.Value
        End Get
        Set(ByVal Value As String)
            m_FlowPathName.Value = Value
        End Set
    End Property
    Public Property FlowPathType() As Integer
        Get
            Return m_FlowPathType.Value
        End Get
        Set(ByVal Value As Integer)
            m_FlowPathType.Value = Value
        End Set
    End Property
    ''' <summary>
    ''' Only for source RestrictedLift valves
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property RatedFlow() As DoubleSimVar
        Get
            Return m_RatedFlow
        End Get
    End Property
    Public Property Contingency() As Common.en_Contingency
        Get
            Return m_Contingency.Value
        End Get
        Set(ByVal Value As Common.en_Contingency)
            m_Contingency.Value = Value
        End Set
    End Property
    ''' <summary>
    ''' Friend lock flag; its public view is the inverted UserSpecifiedRatedFlow below.
    ''' </summary>
    Friend Property LockRatedFlow() As Boolean
        Get
            Return m_LockRatedFlow.Value
        End Get
        Set(ByVal Value As Boolean)
            m_LockRatedFlow.Value = Value
        End Set
    End Property
    ''' <summary>
    ''' Inverse of LockRatedFlow over the same stored flag, the same pattern as UserSpecifiedMABP.
    ''' </summary>
    <ExcludedAttribute()>
    Public Property UserSpecifiedRatedFlow() As Boolean
        Get
            Return Not m_LockRatedFlow.Value
        End Get
        Set(ByVal Value As Boolean)
            m_LockRatedFlow.Value = Not Value
        End Set
    End Property
    Friend Property LockRelievingPressure() As Boolean
        Get
            Return m_LockRelievingPressure.Value
        End Get
        Set(ByVal Value As Boolean)
            m_LockRelievingPressure.Value = Value
        End Set
    End Property
    ''' <summary>
    ''' Inverse of LockRelievingPressure, so setting it True clears the lock.
    ''' </summary>
    <ExcludedAttribute()>
    Public Property UserSpecifiedRelievingPressure() As Boolean
        Get
            Return Not m_LockRelievingPressure.Value
        End Get
        Set(ByVal Value As Boolean)
            m_LockRelievingPressure.Value = Not Value
        End Set
    End Property
    ''' <summary>
    ''' CalculateEx fills CpCvRatio and Compressibility only when the vapour phase has a vs value
    ''' and writes the sentinel otherwise; OnDeserialization rebuilds both SimVars.
    ''' </summary>
    Public ReadOnly Property CpCvRatio() As DoubleSimVar
        Get
            Return m_CpCvRatio
        End Get
    End Property
    Public ReadOnly Property Compressibility() As DoubleSimVar
        Get
            Return m_Compressibility
        End Get
    End Property
    ' calculated property - inlet pressure as read from prprops discarding static pressure component of Bernoulli's equation
    Public ReadOnly Property InletPresTotalCalc() As Double
        Get
            ' Returns the sentinel when inlet density or inlet velocity is missing; inlet pressure
            ' itself is not tested.
            If m_InletDensity.Value = -32767 Or InletVelocity.Value = -32767 Then
                Return -32767
            Else
                ' Adds 0.0005·ρ·v² to the static inlet pressure in internal units and then
                ' converts to the current unit set; an internal density of 2 and velocity of 100
                ' add 0.0005 × 2 × 10000 = 10.
                Return UnitConversion.GetValueFromInternalToCurrent(m_InletPressure.InternalValue + 0.0005 * m_InletDensity.InternalValue * (InletVelocity.InternalValue ^ 2),
                                                                               Common.en_UnitEnum.Pressure, Common.en_Units.Metric)
            End If
        End Get
    End Property
    ''' <summary>
    ''' this is the total pressure
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property PresTotalCalc() As Double
        Get
            ' A missing outlet pressure is tested first, then density or velocity; any missing
            ' input yields the sentinel.
            If m_PresCalc.Value = -32767 Then
                Return -32767
            ElseIf m_DenCalc.Value = -32767 Or VelCalc.Value = -32767 Then
                Return -32767
            Else
                ' Same velocity-head sum as InletPresTotalCalc on the calculated outlet values:
                ' internal pressure 150, density 3 and velocity 40 give 150 + 0.0005 × 3 × 1600 =
                ' 152.4 before unit conversion.
                Return UnitConversion.GetValueFromInternalToCurrent(m_PresCalc.InternalValue + 0.0005 * m_DenCalc.InternalValue * (VelCalc.InternalValue ^ 2),
                                                           Common.en_UnitEnum.Pressure, Common.en_Units.Metric)
            End If
        End Get
    End Property
    Public ReadOnly Property MachNo() As Double
        Get
            ' Velocity and sonic speed must both be positive, which also excludes the negative
            ' sentinel; 120 over 300 gives 0.4.
            If m_SonicCalc.Value > 0 And VelCalc.Value > 0 Then
                Return VelCalc.Value / m_SonicCalc.Value
            Else
                Return -32767
            End If
        End Get
    End Property
    ''' <summary>
    ''' Only used for header pipe sections - backpropagate rated velocities
    ''' </summary>
    ''' <value></value>
    <ExcludedAttribute()>
    Public ReadOnly Property MachNoUsed() As Double
        Get
            ' Same ratio as MachNo but always with the rated velocity, independent of the display
            ' preference; AnalyseResults uses it for the Mach and choke checks.
            If m_SonicCalc.Value > 0 And VelCalcRated.Value > 0 Then
                Return VelCalcRated.Value / m_SonicCalc.Value
            Else
                Return -32767
            End If
        End Get
    End Property
    Public ReadOnly Property RhoV2Calc() As Double
        Get
            ' Displayed density times the square of VelCalc, e.g. 2 × 50² = 5000; it uses Value
            ' rather than InternalValue, so the result follows the display units.
            If m_DenCalc.Value = -32767 Or VelCalc.Value = -32767 Then
                Return -32767
            Else
                Return m_DenCalc.Value * VelCalc.Value ^ 2
            End If
        End Get
    End Property
    ''' <summary>
    ''' only used for header pipe sections - conservative
    ''' </summary>
    ''' <value></value>
    <ExcludedAttribute()>
    Public ReadOnly Property RhoV2CalcUsed() As Double
        Get
            ' Rated-velocity counterpart of RhoV2Calc, read by the rho-v² check in AnalyseResults.
            If m_DenCalc.Value = -32767 Or VelCalcRated.Value = -32767 Then
                Return -32767
            Else
                Return m_DenCalc.Value * VelCalcRated.Value ^ 2
            End If
        End Get
    End Property
    Public ReadOnly Property MolarFlow() As Double
        Get
            ' AndAlso keeps the division from running unless mass flow and molecular weight are
            ' both positive; 1000 over 20 gives 50, and anything else yields the sentinel.
            If m_MassFlow.Value > 0 AndAlso m_Composition.MolWt > 0 Then
                Return m_MassFlow.Value / m_Composition.MolWt
            Else
                Return -32767
            End If
        End Get
    End Property
    Public ReadOnly Property MolWt() As Double
        Get
            ' Any non-positive molecular weight, such as a blank composition, maps to the
            ' sentinel, which CalculateEx uses to skip the flash.
            If m_Composition.MolWt > 0 Then
                Return m_Composition.MolWt
            Else
                Return -32767
            End If
        End Get
    End Property
    ''' <summary>
    ''' Passes PresCalc through unchanged, sentinel included.
    ''' </summary>
    Public ReadOnly Property StaticBackPressure() As Double
        Get
            Return m_PresCalc.Value
        End Get
    End Property
    Public ReadOnly Property StaticPresDropForSummary() As Double
        Get
            ' Only the outlet pressure is tested for the sentinel; an inlet of 1000 and outlet of
            ' 850 give 150.
            If m_PresCalc.Value <> -32767 Then
                Return m_InletPressure.Value - m_PresCalc.Value
            Else
                Return -32767
            End If
        End Get
    End Property
    Public ReadOnly Property TotalPresDropForSummary() As Double
        Get
            ' Each total is computed once into a local and the difference is reported only when
            ' both exist, e.g. 152.4 inlet less 140 outlet gives 12.4.
            Dim InletPressureTotalCalc As Double = InletPresTotalCalc()
            Dim PressureTotalCalc As Double = PresTotalCalc()
            If Not InletPressureTotalCalc = -32767 And Not PressureTotalCalc = -32767 Then
                Return InletPressureTotalCalc - PressureTotalCalc
            Else
                Return -32767
            End If
        End Get
    End Property
    '<summary>
    'Get the pressure that we want to display
    '</summary>
    <ExcludedAttribute()>
    Default Public ReadOnly Property Pressure(ByVal index As Integer) As Double
        Get
            ' Index 0 selects the inlet pressure and 1 the outlet pressure, each total or static
            ' according to the ShowTotalPressure preference; as the Default property it is reached
            ' as source(0) or source(1), and any other index throws ArgumentOutOfRangeException.
            Select Case index
                Case 0 'ResultDisplayColumn.TotalInletPressure
                    If FlarenetApplication.Instance.GetPreferences.ShowTotalPressure = Common.en_DefaultNo.Yes Then
                        Return InletPresTotalCalc()
                    Else
                        Return InletPressure.Value
                    End If
                Case 1 'ResultDisplayColumn.TotalOutletPressure
                    If FlarenetApplication.Instance.GetPreferences.ShowTotalPressure = Common.en_DefaultNo.Yes Then
                        Return PresTotalCalc()
                    Else
                        Return PresCalc.Value
                    End If
                Case Else
                    Throw New ArgumentOutOfRangeException()
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Hands out the owned instance; CopyFrom copies into it rather than replacing it.
    ''' </summary>
    Public ReadOnly Property Composition() As Composition
        Get
            Return m_Composition
        End Get
    End Property
    ''' <summary>
    ''' RecallFixUp sets this when it migrates a legacy sizing method.
    ''' </summary>
    Public Property NeedsRatingMethodFixup() As Boolean
        Get
            Return m_NeedsRatingMethodFixup.Value
        End Get
        Set(ByVal value As Boolean)
            m_NeedsRatingMethodFixup.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Create a source in a given scenario
    ''' </summary>
    ''' <param name="strScenarioName">The name of the scenario are we in</param>
    ''' <param name="strSourceName">The name of this source</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal strScenarioName As String, ByVal strSourceName As String)
        'a Scenario is created automatically for each case, then a default source, therefore strScenarioName should always exist when creating new source
        m_ScenarioName.CopyValue(strScenarioName, Common.en_Units.Metric)
        ' The names go into the SimVars through CopyValue, while the Composition created at the
        ' end receives the same two names.
        m_SourceName.CopyValue(strSourceName, Common.en_Units.Metric)

        ' Numeric defaults are written as InternalValue, so they are in internal units whatever
        ' the current unit set is; they replace the -32767 defaults from InitializeSimVars, while
        ' RatingMethod, for instance, keeps its sentinel.
        m_MassFlow.InternalValue = 0
        m_RatedFlow.InternalValue = 0
        m_PresAllow.InternalValue = 500
        m_InletPressure.InternalValue = 1000

        m_InletTemp.InternalValue = 25
        m_InletTempSpec.CopyValue(Common.en_TemperatureSpec.Actual, Common.en_Units.Metric)
        m_OutletTemperature.InternalValue = 25

        ' Default discharge coefficients; RecallFixUp fills in the same 0.975 when loaded data has
        ' no vapour Cd.
        m_MultiPhaseCd.InternalValue = 0.85
        m_LiquidCd.InternalValue = 0.65
        m_VaporCd.InternalValue = 0.975

        m_LockMABP.CopyValue(False, Common.en_Units.Metric)
        m_LockRatedFlow.CopyValue(False, Common.en_Units.Metric)
        m_LockRelievingPressure.CopyValue(False, Common.en_Units.Metric)

        m_VLEMethod.CopyValue(Common.en_VLEMethod.ModelDefault, Common.en_Units.Metric)
        m_FittingLossMethod.CopyValue(Common.en_FittingLossMethod.Calculated, Common.en_Units.Metric)

        ' Starting with Obsolete means RecallFixUp's migration never fires for a source created
        ' here; rating data lives in RatingCode, defaulting to API_2014.
        m_SizingMethod.CopyValue(Common.en_SizeMethod.Obsolete, Common.en_Units.Metric)
        m_RatingCode.CopyValue(Common.en_PSVRatingCode.API_2014, Common.en_Units.Metric)
        m_RatingPhase.CopyValue(Common.en_PSVPhase.Unknown, Common.en_Units.Metric)
        m_SwageMethod.CopyValue(Common.en_SwageMethod.InCompressible_Crane, Common.en_Units.Metric)
        m_TwoPhaseCorrection.CopyValue(Common.en_YesNo.Yes, Common.en_Units.Metric)
        m_CompressibleTransition.InternalValue = 0.1
        m_IsentropicEfficiency.InternalValue = 0.5

        ' make the blank composition
        m_Composition = New Composition(strScenarioName, strSourceName)

    End Sub
    Protected Overrides Sub InitializeSimVars()
        ' Base SimVars are created first; each SimVar here is registered under the property name
        ' it backs, which CopyFrom uses to find the same-named SimVar on another source and the
        ' display-name dictionary uses as its key.
        MyBase.InitializeSimVars()

        m_ScenarioName = Me.CreateSimVar(Of String)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "ScenarioName", String.Empty)
        m_SourceName = Me.CreateSimVar(Of String)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "SourceName", String.Empty)
        m_MassFlow = Me.CreateSimVar(Of Double)("MassFlow", -32767.0, Common.en_UnitEnum.MassFlow, False)
        m_Ignored = Me.CreateSimVar(Of Boolean)("Ignored", True)
        m_PresAllow = Me.CreateSimVar(Of Double)("PresAllow", -32767.0, Common.en_UnitEnum.Pressure)
        m_OutletTemperature = Me.CreateSimVar(Of Double)("OutletTemperature", -32767.0, Common.en_UnitEnum.Temperature)
        m_InletTempSpec = Me.CreateSimVar(Of Common.en_TemperatureSpec)("InletTempSpec", -32767.0)
        m_InletTemp = Me.CreateSimVar(Of Double)("InletTemp", -32767.0, Common.en_UnitEnum.Temperature)
        m_InletPressure = Me.CreateSimVar(Of Double)("InletPressure", -32767.0, Common.en_UnitEnum.Pressure)
        m_LockMABP = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "LockMABP", False)
        m_VLEMethod = Me.CreateSimVar(Of Common.en_VLEMethod)("VLEMethod", -32767.0)
        m_FittingLossMethod = Me.CreateSimVar(Of Common.en_FittingLossMethod)("FittingLossMethod", -32767.0)
        m_IsothermalPressureDrop = Me.CreateSimVar(Of Common.en_YesNo)("IsothermalPressureDrop", -32767.0)
        m_TwoPhaseCorrection = Me.CreateSimVar(Of Common.en_YesNo)("TwoPhaseCorrection", -32767.0)
        m_SwageMethod = Me.CreateSimVar(Of Common.en_SwageMethod)("SwageMethod", -32767.0)
        m_CompressibleTransition = Me.CreateSimVar(Of Double)("CompressibleTransition", 0.0, Common.en_UnitEnum.Percentage)
        m_VapourFraction = Me.CreateSimVar(Of Double)("VapourFraction", -32767.0, Common.en_UnitEnum.NotSpecified, True)
        m_VapourMolWt = Me.CreateSimVar(Of Double)("VapourMolWt", -32767.0, Common.en_UnitEnum.NotSpecified, True)
        m_IsentropicEfficiency = Me.CreateSimVar(Of Double)("IsentropicEfficiency", -32767.0)
        ' SizingMethod defaults to Obsolete rather than the sentinel, so a source whose sizing
        ' method was never set is left alone by RecallFixUp.
        m_SizingMethod = Me.CreateSimVar(Of Common.en_SizeMethod)("SizingMethod", Common.en_SizeMethod.Obsolete)
        m_RatingCode = Me.CreateSimVar(Of Common.en_PSVRatingCode)("RatingCode", -32767.0)
        m_RatingPhase = Me.CreateSimVar(Of Common.en_PSVPhase)("RatingPhase", -32767.0)
        m_RatingMethod = Me.CreateSimVar(Of Common.en_PSVRatingMethod)("RatingMethod", -32767.0)
        m_BackPressure = Me.CreateSimVar(Of Double)("BackPressure", -32767.0, Common.en_UnitEnum.Pressure, True)
        m_MultiPhaseCd = Me.CreateSimVar(Of Double)("MultiPhaseCd", -32767.0)
        m_LiquidCd = Me.CreateSimVar(Of Double)("LiquidCd", -32767.0)
        m_VaporCd = Me.CreateSimVar(Of Double)("VaporCd", -32767.0)
        m_Kb = Me.CreateSimVar(Of Double)("Kb", -32767.0, Common.en_UnitEnum.NotSpecified, True)
        m_RuptureDisk = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "RuptureDisk", False)
        m_PresCalc = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "PresCalc", -32767.0, Common.en_UnitEnum.Pressure)
        m_DenCalc = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "DenCalc", -32767.0, Common.en_UnitEnum.Density)
        ' The rated and non-rated velocity SimVars share the Group "VelCalc", the name of the
        ' property that switches between them; the inlet velocity pair below does the same with
        ' "InletVelocity".
        m_VelCalcNonRated = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:="VelCalc"), "VelCalcNonRated", -32767.0,
                                                           Common.en_UnitEnum.Velocity)
        m_VelCalcRated = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:="VelCalc"), "VelCalcRated",
                                               -32767.0, Common.en_UnitEnum.Velocity)
        m_IsRestrictedLift = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "IsRestrictedLift", False)
        m_RestrictedLiftFrac = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "RestrictedLiftFrac", -32767.0)
        m_IsChoked = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "IsChoked", True)
        m_TempCalc = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "TempCalc", -32767.0, Common.en_UnitEnum.Temperature)
        m_SPLCalc = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "SPLCalc", -32767.0, Common.en_UnitEnum.NotSpecified)
        m_ChokeMethod = Me.CreateSimVar(Of Integer)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "ChokeMethod",
            -32767.0)
        m_Energy = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "Energy", -32767.0, Common.en_UnitEnum.Energy)
        m_Enthalpy = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "Enthalpy", -32767.0,
                                                      Common.en_UnitEnum.MoleEnthalpy)
        m_Entropy = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "Entropy", -32767.0, Common.en_UnitEnum.Entropy)
        m_Quality = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "Quality", -32767.0)
        m_Tempincalc = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "Tempincalc", -32767.0, Common.en_UnitEnum.Temperature)
        m_SonicCalc = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "SonicCalc", -32767.0, Common.en_UnitEnum.Velocity)
        m_NonRecoverablePresDrop = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "NonRecoverablePresDrop",
                                                                -32767.0, Common.en_UnitEnum.DeltaPressure)
        m_InletVelocityNonRated = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:="InletVelocity"), "InletVelocityNonRated",
                                                                -32767.0, Common.en_UnitEnum.Velocity)
        m_InletVelocityRated = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:="InletVelocity"), "InletVelocityRated",
                                                                 -32767.0, Common.en_UnitEnum.Velocity)
        m_InletDensity = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "InletDensity", -32767.0, Common.en_UnitEnum.Density)
        m_StaticPresDrop = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "StaticPresDrop", -32767.0, Common.en_UnitEnum.DeltaPressure)
        m_TotalPresDrop = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "TotalPresDrop", -32767.0, Common.en_UnitEnum.DeltaPressure)
        m_HasProblem = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "HasProblem", False)
        m_HeaderVapourFraction = Me.CreateSimVar(Of Double)("HeaderVapourFraction", -32767.0)
        m_HeaderVapourMolWt = Me.CreateSimVar(Of Double)("HeaderVapourMolWt", -32767.0)
        m_HasProblemDp = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "HasProblemDp", False)
        m_HasProblemVel = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "HasProblemVel", False)
        m_HasProblemMach = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "HasProblemMach", False)
        m_HasProblemChoke = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "HasProblemChoke", False)
        m_HasProblemRhoV2 = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "HasProblemRhoV2", False)
        m_HasProblemPres = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "HasProblemPres", False)
        m_HasProblemTemp = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "HasProblemTemp", False)
        m_VfCalc = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "VfCalc", -32767.0)
        m_StagnationEnthalpy = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "StagnationEnthalpy", -32767.0)
        m_StagnationEnthalpyCalc = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "StagnationEnthalpyCalc",
                                                                  -32767.0)
        m_FlowPathCount = Me.CreateSimVar(Of Integer)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "FlowPathCount", -32767.0)
        m_FlowPathName = Me.CreateSimVar(Of String)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "FlowPathName", String.Empty)
        m_FlowPathType = Me.CreateSimVar(Of Integer)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "FlowPathType", -32767.0)
        m_RatedFlow = Me.CreateSimVar(Of Double)("RatedFlow", -32767.0, Common.en_UnitEnum.MassFlow)
        m_Contingency = Me.CreateSimVar(Of Common.en_Contingency)("Contingency", -32767.0)
        m_LockRatedFlow = Me.CreateSimVar(Of Boolean)("LockRatedFlow", False)
        m_LockRelievingPressure = Me.CreateSimVar(Of Boolean)("LockRelievingPressure", False)
        m_CpCvRatio = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "CpCvRatio", -32767.0, Common.en_UnitEnum.NotSpecified, True)
        m_Compressibility = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "Compressibility", -32767.0, Common.en_UnitEnum.NotSpecified, True)
        m_NeedsRatingMethodFixup = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "NeedsRatingMethodFixup", False)
    End Sub
    Public Overrides Sub OnDeserialization(ByVal sender As Object)
        MyBase.OnDeserialization(sender)

        ' Recreate the phase array and the result SimVars after deserialisation.
        m_Phases = New IPhase(4) {}
        ' The current values of five SimVars are captured before rebuilding them, so the recreated
        ' SimVars carry the flag package, unit type and name given here while keeping the stored
        ' numbers.
        Dim myCpCvRatio As Double = CpCvRatio.InternalValue
        Dim myCompressibility As Double = Compressibility.InternalValue
        Dim myNonRecoverablePresDrop As Double = m_NonRecoverablePresDrop.InternalValue
        Dim myStaticPresDrop As Double = m_StaticPresDrop.InternalValue
        Dim myTotalPresDrop As Double = m_TotalPresDrop.InternalValue

        m_CpCvRatio = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "CpCvRatio", myCpCvRatio, Common.en_UnitEnum.NotSpecified, True)
        m_Compressibility = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "Compressibility", myCompressibility, Common.en_UnitEnum.NotSpecified, True)
        m_NonRecoverablePresDrop = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "NonRecoverablePresDrop", myNonRecoverablePresDrop, Common.en_UnitEnum.DeltaPressure)
        m_StaticPresDrop = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "StaticPresDrop", myStaticPresDrop, Common.en_UnitEnum.DeltaPressure)
        m_TotalPresDrop = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, CopyProtected:=False, Group:=""), "TotalPresDrop", myTotalPresDrop, Common.en_UnitEnum.DeltaPressure)
    End Sub
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        ' Writes the base data and then the Composition under the key "Composition"; the
        ' serialization constructor reads the same key, so the two must match.
        info.AddValue("Composition", m_Composition, GetType(Composition))
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Restores the base data first, then the Composition that GetObjectData wrote.
        MyBase.New(info, context)
        m_Composition = CType(info.GetValue("Composition", GetType(Composition)), Composition)
    End Sub
    Friend Overrides Sub RecallFixUp()
        MyBase.RecallFixUp()
        ' The composition is fixed up before this object's own migrations below.
        m_Composition.RecallFixUp()
        ' moved here to allow the cCompare to capture initialised data
        If m_Quality.Value = -32767 Then
            m_Quality.Value = 0
        End If
        ' Move Sizing Method / Rating Code data to the right DOF
        If m_SizingMethod.Value <> Common.en_SizeMethod.Obsolete Then
            ' Legacy values map API_1976, API_1993 and API_2000 to the rating code of the same
            ' name, and HEM to API_2014 with the HEM rating method; any other non-Obsolete value
            ' changes no rating data but is still reset below.
            Select Case m_SizingMethod.Value
                Case Common.en_SizeMethod.API_1976
                    m_RatingCode.Value = Common.en_PSVRatingCode.API_1976
                Case Common.en_SizeMethod.API_1993
                    m_RatingCode.Value = Common.en_PSVRatingCode.API_1993
                Case Common.en_SizeMethod.API_2000
                    m_RatingCode.Value = Common.en_PSVRatingCode.API_2000
                Case Common.en_SizeMethod.HEM
                    m_RatingCode.Value = Common.en_PSVRatingCode.API_2014
                    m_RatingMethod.Value = Common.en_PSVRatingMethod.HEM
            End Select
            ' Clearing the sizing method makes this migration run once per source, and the two
            ' flags record for later code and for the current case that data was moved; a source
            ' loaded with API_1993 ends with RatingCode API_1993, SizingMethod Obsolete and both
            ' flags True.
            m_SizingMethod.Value = Common.en_SizeMethod.Obsolete
            m_NeedsRatingMethodFixup.Value = True
            FlarenetApplication.Instance.CurrentCase.AskUpdateAPIRatingCode = True
        End If
        ' Move VaporCd to the correct DOF
        If m_VaporCd.Value = -32767 Then
            ' Same value as the constructor default, so loaded sources without a vapour Cd match
            ' new ones.
            m_VaporCd.Value = 0.975
        End If
    End Sub
    Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)
        MyBase.OnPropertyChanged(propertyName)
        ' Ensure enumeration unit dependencies are correctly set
        If propertyName = "InletTempSpec" Then
            Dim dTemp As Double
            ' The displayed value is saved before the unit type changes and assigned back
            ' afterwards, so the number the user sees is kept and stored under the new unit type.
            dTemp = m_InletTemp.Value
            Select Case m_InletTempSpec.Value
                Case Common.en_TemperatureSpec.Actual
                    ' Actual is an absolute temperature; every other specification, such as
                    ' Subcool or Superheat, is a difference from a saturation temperature, hence
                    ' DeltaTemperature.
                    m_InletTemp.ResetUnitTypeForSourceInletTemperature(Common.en_UnitEnum.Temperature)
                Case Else
                    m_InletTemp.ResetUnitTypeForSourceInletTemperature(Common.en_UnitEnum.DeltaTemperature)
            End Select
            m_InletTemp.Value = dTemp
        End If
    End Sub
    ''' <summary>
    ''' Carry out checks on results for source 
    ''' </summary>
    ''' <param name="uo">Unit operation we are analysing</param>
    Public Sub AnalyseResults(ByVal uo As UnitOperationBase)
        ' Limits come from the current case's scenario and solver; when the unit operation has no
        ' pipe at its start connection nothing is checked and no flag is reset.
        Dim ourCase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        Dim strWarning As String
        Dim ourScenario As Scenario = ourCase.CurrentScenario
        Dim ourSolver As Solver = ourCase.CurrentSolver
        Dim bTailPipe As Common.en_YesNo = Common.en_YesNo.No
        Dim UpStreamPipe As Pipe = CType(uo.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint), Pipe)

        If UpStreamPipe IsNot Nothing Then
            ' The upstream pipe's tailpipe flag decides whether header or tail limits apply in the
            ' velocity, Mach and rho-v² checks below.
            bTailPipe = UpStreamPipe.Tailpipe
            'Initialise
            HasProblem = False
            HasProblemChoke = False
            HasProblemDp = False
            HasProblemMach = False
            HasProblemPres = False
            HasProblemRhoV2 = False
            HasProblemTemp = False
            HasProblemVel = False
            ' for source data we only do checks which are meaningful
            ' i.e. we don't carry out check if mass flow = 0
            Dim bIgnoreInactive = True
            ' bIgnoreInactive stays True unless the source has zero flow or is Ignored while the
            ' solver's MabpForInactiveValves option is off, and it gates only the MABP problem and
            ' message.
            If (MassFlow.Value = 0 Or Ignored) And Not ourSolver.MabpForInactiveValves Then
                bIgnoreInactive = False
            End If

            'check if inlet line pressure drops are greater than the user defined flag (failed when the stream is ignored)
            Dim ourPressure As Double
            'Source data are always actual values.
            If (ourSolver.WarnPressureBasis = Common.en_KBasis.StaticPressure) Then
                ourPressure = PresCalc.Value
            Else
                ourPressure = PresTotalCalc()
            End If
            Dim inletGaugePressure As Double
            ' Exact type comparison: only ReliefValve itself, not a derived type, gets the inlet
            ' pressure-drop check and the mechanical pressure check.
            If uo.GetType().Equals(GetType(ReliefValve)) Then
                If ourSolver.GaugeInletCheck Then
                    ' With GaugeInletCheck the atmospheric pressure is subtracted from MAWP before
                    ' the percentage is applied.
                    inletGaugePressure = ourSolver.AtmosphericPressure.Value
                Else
                    inletGaugePressure = 0
                End If
                If ourSolver.InletFlowCheck <> -32767 Then
                    ' Flagged when the non-recoverable inlet drop exceeds InletFlowCheck percent
                    ' of (MAWP − gauge offset): with InletFlowCheck 3, MAWP 1000 and no offset the
                    ' limit is 30, so a drop of 35 is flagged; a sentinel InletFlowCheck skips the
                    ' test and leaves the flag False from the reset above.
                    If NonRecoverablePresDrop > 0.01 * ourSolver.InletFlowCheck * (CType(uo, ReliefValve).MAWP.Value - inletGaugePressure) Then
                        HasProblemDp = True
                    Else
                        HasProblemDp = False
                    End If
                End If
                ' Ignored sources lose this flag when the solver's IgnoreInletAsBool option is
                ' set, which also suppresses the message below.
                If ourSolver.IgnoreInletAsBool() = True AndAlso Ignored = True Then
                    HasProblemDp = False
                End If
            Else
                ' No Inlet pressure for non-sized devices
                HasProblemDp = False
            End If
            If (HasProblemDp = True) Then
                ' The message percentage is drop ÷ (MAWP − offset) × 100, 3.5 for the example
                ' above, formatted with the composition fraction format and the current culture's
                ' percent sign; this path sets HasProblemDp but not HasProblem.
                strWarning = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Warn_InletPipePressure_Source, SourceName,
                                           (NonRecoverablePresDrop / (CType(uo, ReliefValve).MAWP.Value - inletGaugePressure) * 100).ToString(XmlUtility.GetFormat("Composition", "Fraction"), CultureInfo.CurrentCulture) & CultureInfo.CurrentCulture.NumberFormat.PercentSymbol, ScenarioName.Trim())
                'Increment the number of messages
                ourSolver.AddMessage(1, "Problem", strWarning)
            End If
            If ourSolver.WarnBPForSizing = True Then
                ' HasProblemPres is set whenever the pressure exceeds PresAllow, even for an
                ' inactive source, so Violation reports it; the overall flag and message
                ' additionally need bIgnoreInactive.
                If (ourPressure > PresAllow.Value) Then
                    HasProblemPres = True
                End If
                If HasProblemPres = True And bIgnoreInactive Then
                    HasProblem = True
                    strWarning = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Warn_MABP_Source,
                                               SourceName,
                                               CStr(FormatValue("BackPressure", ourPressure)),
                                               CStr(FormatValue("PresAllow", PresAllow) & PresAllow.Unit), ScenarioName.Trim())

                    'Increment the number of messages
                    ourSolver.AddMessage(1, "Problem", strWarning)
                End If
            End If
            'Mechanical Pressure check
            If uo.GetType().Equals(GetType(ReliefValve)) Then
                ' Fires only when MechPres is set and exceeded; it raises HasProblem and a message
                ' but no specific flag, so Violation does not see it.
                If ourPressure > CType(uo, ReliefValve).MechPres.Value _
                    And CType(uo, ReliefValve).MechPres.Value <> -32767 Then
                    HasProblem = True
                    strWarning = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Warn_MechBP_ReliefValve,
                                               SourceName,
                                               CStr(FormatValue("BackPressure", ourPressure)),
                                               CStr(uo.FormatValue("MechPres", CType(uo, ReliefValve).MechPres) & CType(uo, ReliefValve).MechPres.Unit), ScenarioName.Trim())

                    'Increment the number of messages
                    ourSolver.AddMessage(1, "Problem", strWarning)
                End If
            End If
            ' the temperature check
            If ourSolver.WarnTempForSizing = True Then
                ' Skipped for ignored sources and a missing temperature; the lower bound is what
                ' the solver's default indexer returns for the upstream pipe's material, the upper
                ' bound MaxTemp for that material.
                If Not Ignored And Not TempCalc.Value = -32767 And
                    (TempCalc.Value < ourSolver(CInt(UpStreamPipe.Material)).Value Or
                    TempCalc.Value > ourSolver.MaxTemp(CInt(UpStreamPipe.Material)).Value) Then
                    HasProblemTemp = True
                End If
                If HasProblemTemp Then
                    HasProblem = True
                    strWarning = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Warn_Temperature_Source, SourceName, CStr(FormatValue("TempCalc", TempCalc) &
                    TempCalc.Unit), ScenarioName.Trim())
                    'Increment the number of messages
                    ourSolver.AddMessage(1, "Temperature", strWarning)
                End If
            End If
            ' the velocity check
            If ourSolver.WarnVelocityForSizing = True Then
                ' Header vapour limit for non-tailpipes, tail vapour limit for tailpipes; a
                ' sentinel limit disables that comparison, and the rated velocity is used whatever
                ' the display preference.
                If VelCalcRated.Value > ourScenario.HeadVapVel.Value And
                    Not ourScenario.HeadVapVel.Value = -32767 And VfCalc > 0 And bTailPipe = Common.en_YesNo.No Then
                    HasProblemVel = True
                ElseIf VelCalcRated.Value > ourScenario.TailVapVel.Value And
                    Not ourScenario.TailVapVel.Value = -32767 And VfCalc > 0 And bTailPipe = Common.en_YesNo.Yes Then
                    HasProblemVel = True
                End If
                ' Liquid limits apply independently of the vapour ones, so a two-phase source with
                ' VfCalc 0.5 is tested against both and either can set the flag.
                If VelCalcRated.Value > ourScenario.HeadLiqVel.Value And
                    Not ourScenario.HeadLiqVel.Value = -32767 And VfCalc < 1 And bTailPipe = Common.en_YesNo.No Then
                    HasProblemVel = True
                ElseIf VelCalcRated.Value > ourScenario.TailLiqVel.Value And
                    Not ourScenario.TailLiqVel.Value = -32767 And VfCalc < 1 And bTailPipe = Common.en_YesNo.Yes Then
                    HasProblemVel = True
                End If
                If HasProblemVel Then
                    HasProblem = True

                    strWarning = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Warn_Velocity_Source, SourceName, CStr(FormatValue("VelCalc", VelCalcRated) &
                    VelCalcRated.Unit), ScenarioName.Trim())
                    'Increment the number of messages
                    ourSolver.AddMessage(1, "Velocity", strWarning)
                End If
            End If
            'the mach number check
            If ourSolver.WarnMachForSizing = True Then
                ' MachNoUsed is the sentinel when velocity or sonic speed is missing, so a
                ' positive limit is not exceeded then.
                If MachNoUsed > ourScenario.HeadMach And Not ourScenario.HeadMach = -32767 And bTailPipe = Common.en_YesNo.No Then
                    HasProblemMach = True
                ElseIf MachNoUsed > ourScenario.TailMach And Not ourScenario.TailMach = -32767 And bTailPipe = Common.en_YesNo.Yes Then
                    HasProblemMach = True
                End If
                If HasProblemMach Then
                    HasProblem = True
                    strWarning = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Warn_MachNo_Source, SourceName, CStr(FormatValue("MachNo", MachNoUsed)), ScenarioName.Trim())

                    'Increment the number of messages
                    ourSolver.AddMessage(1, "MachNumber", strWarning)
                End If
            End If
            'The choke check
            If ourSolver.WarnChokeForSizing = True Then
                ' A rated Mach number above 0.999 counts as choked; IsChoked is not read here.
                If MachNoUsed > 0.999 Then
                    HasProblemChoke = True
                End If
                If HasProblemChoke Then
                    HasProblem = True
                    strWarning = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Warn_ChokedFlow_Source,
                                               SourceName, ScenarioName.Trim())
                    'Increment the number of messages
                    ourSolver.AddMessage(1, "ChokedFlow", strWarning)
                End If
            End If
            'the rho v2 check
            If (ourSolver.WarnRhoV2ForSizing = True) Then
                ' Header or tail rho-v² limit chosen by the tailpipe flag, as with velocity; the
                ' message appends the HeadRv2 unit in both cases.
                If (RhoV2CalcUsed > ourScenario.HeadRv2.Value) And
                        Not (ourScenario.HeadRv2.Value = -32767) And (bTailPipe = Common.en_YesNo.No) Then
                    HasProblemRhoV2 = True

                ElseIf (RhoV2CalcUsed > ourScenario.TailRv2.Value) And
                    Not (ourScenario.TailRv2.Value = -32767) And (bTailPipe = Common.en_YesNo.Yes) Then
                    HasProblemRhoV2 = True
                End If

                If HasProblemRhoV2 Then
                    HasProblem = True
                    strWarning = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.Warn_RhoV2_Source, SourceName,
                                                CStr(FormatValue("RhoV2Calc", RhoV2CalcUsed) & ourScenario.HeadRv2.Unit),
                                                  ScenarioName.Trim())

                    'Increment the number of messages
                    ourSolver.AddMessage(1, "RhoV2", strWarning)
                End If
            End If
        End If

    End Sub
    Public Function ProbInletLinePressureDrop(ByVal uo As UnitOperationBase) As Boolean
        ' Repeats the inlet pressure-drop test from AnalyseResults without changing any flag or
        ' posting a message; it reads GetSolver rather than the current case's solver and falls
        ' back to 3 percent when InletFlowCheck is unset, so MAWP 1000 with no gauge offset gives
        ' a limit of 30.
        Dim sln As Solver = FlarenetApplication.Instance.GetSolver()
        Dim bProblem = False
        Dim totalDeltaPressureOverInletRatio As Double = CDbl(IIf(sln.InletFlowCheck = -32767, 3.0, sln.InletFlowCheck))
        ' Any unit operation other than exactly ReliefValve returns False.
        If uo.GetType().Equals(GetType(ReliefValve)) Then
            Dim inletGaugePressure As Double
            inletGaugePressure = If(sln.GaugeInletCheck(), sln.AtmosphericPressure.Value, 0)
            If NonRecoverablePresDrop > 0.01 * totalDeltaPressureOverInletRatio * (CType(uo, ReliefValve).MAWP.Value - inletGaugePressure) Then
                bProblem = True
            End If
        End If
        Return bProblem
    End Function
    Public Sub ClearResults()
        ' Resets the calculated pressure, velocities, sonic speed, density, temperature and vapour
        ' fraction to the sentinel and lowers every problem flag; inputs and the values
        ' CalculateEx writes, such as enthalpy, inlet density and quality, are left unchanged.
        m_PresCalc.Value = -32767
        m_VelCalcNonRated.Value = -32767
        m_VelCalcRated.Value = -32767
        m_SonicCalc.Value = -32767
        m_DenCalc.Value = -32767
        m_TempCalc.Value = -32767
        m_VfCalc.Value = -32767
        HasProblem() = False
        HasProblemChoke() = False
        HasProblemDp() = False
        HasProblemMach() = False
        HasProblemPres() = False
        HasProblemRhoV2() = False
        HasProblemTemp() = False
        HasProblemVel() = False
    End Sub
    Public Function Violation() As Boolean
        With Me
            ' True when any of the seven specific flags is set; HasProblem itself is not
            ' consulted, and when none is set the function ends without a Return, yielding the
            ' Boolean default False.
            If .HasProblemDp OrElse .HasProblemChoke OrElse .HasProblemMach _
            OrElse .HasProblemPres OrElse .HasProblemRhoV2 OrElse .HasProblemTemp OrElse .HasProblemVel Then
                Return True
            End If
        End With
    End Function

#Region "Friend and private data"
    ''' <summary>
    ''' The unit operations from this source to the flare tip, in flow order, keyed by UID; set by
    ''' the topology analysis and read by the design.
    ''' </summary>
    Public FlowPath As Dictionary(Of Guid, UnitOperationBase)
    ' simvars representing fields in the SOUR database
#Region "SimVar declarations"
    ''' <summary>
    ''' These fields are assigned in InitializeSimVars; OnDeserialization replaces five of them, and
    ''' the TempCalc, SPLCalc and InletDensity setters replace theirs with the SimVar passed in.
    ''' </summary>
    Dim m_ScenarioName As StringSimVar
    Dim m_SourceName As StringSimVar
    Dim m_MassFlow As DoubleSimVar
    Dim m_Ignored As BooleanSimVar
    Dim m_PresAllow As DoubleSimVar
    Dim m_OutletTemperature As DoubleSimVar
    Dim m_InletTemp As DoubleSimVar
    Dim m_InletTempSpec As EnumSimVar(Of Common.en_TemperatureSpec)
    Dim m_InletPressure As DoubleSimVar
    Dim m_LockMABP As BooleanSimVar
    Dim m_VLEMethod As EnumSimVar(Of Common.en_VLEMethod)
    Dim m_FittingLossMethod As EnumSimVar(Of Common.en_FittingLossMethod)
    Dim m_IsothermalPressureDrop As EnumSimVar(Of Common.en_YesNo)
    Dim m_TwoPhaseCorrection As EnumSimVar(Of Common.en_YesNo)
    Dim m_SwageMethod As EnumSimVar(Of Common.en_SwageMethod)
    ''' <summary>
    ''' WorkAllow is a public field built directly with New and a pressure unit type rather than
    ''' through CreateSimVar.
    ''' </summary>
    Public WorkAllow As New DoubleSimVar(Common.en_UnitEnum.Pressure, False, Nothing)
    Dim m_CompressibleTransition As DoubleSimVar
    Dim m_VapourFraction As DoubleSimVar
    Dim m_VapourMolWt As DoubleSimVar
    Dim m_IsentropicEfficiency As DoubleSimVar
    Dim m_SizingMethod As EnumSimVar(Of Common.en_SizeMethod)
    Dim m_RatingCode As EnumSimVar(Of Common.en_PSVRatingCode)
    Dim m_RatingPhase As EnumSimVar(Of Common.en_PSVPhase)
    Dim m_RatingMethod As EnumSimVar(Of Common.en_PSVRatingMethod)
    Dim m_BackPressure As DoubleSimVar
    Dim m_MultiPhaseCd As DoubleSimVar
    Dim m_LiquidCd As DoubleSimVar
    Dim m_VaporCd As DoubleSimVar
    Dim m_Kb As DoubleSimVar
    Dim m_RuptureDisk As BooleanSimVar
    Dim m_PresCalc As DoubleSimVar
    Dim m_DenCalc As DoubleSimVar
    Dim m_VelCalcNonRated As DoubleSimVar
    Dim m_VelCalcRated As DoubleSimVar
    Dim m_TempCalc As DoubleSimVar
    Dim m_IsRestrictedLift As BooleanSimVar
    Dim m_RestrictedLiftFrac As DoubleSimVar
    Dim m_IsChoked As BooleanSimVar
    Dim m_SPLCalc As DoubleSimVar
    Dim m_ChokeMethod As IntegerSimVar
    Dim m_Energy As DoubleSimVar
    Dim m_Enthalpy As DoubleSimVar
    Dim m_Entropy As DoubleSimVar
    Dim m_Quality As DoubleSimVar
    Dim m_Tempincalc As DoubleSimVar
    Dim m_SonicCalc As DoubleSimVar
    Dim m_NonRecoverablePresDrop As DoubleSimVar
    Dim m_InletVelocityNonRated As DoubleSimVar
    Dim m_InletVelocityRated As DoubleSimVar
    Dim m_InletDensity As DoubleSimVar
    Dim m_StaticPresDrop As DoubleSimVar
    Dim m_TotalPresDrop As DoubleSimVar
    Dim m_HasProblem As BooleanSimVar
    Dim m_HeaderVapourFraction As DoubleSimVar
    Dim m_HeaderVapourMolWt As DoubleSimVar
    Dim m_HasProblemDp As BooleanSimVar
    Dim m_HasProblemVel As BooleanSimVar
    Dim m_HasProblemMach As BooleanSimVar
    Dim m_HasProblemChoke As BooleanSimVar
    Dim m_HasProblemRhoV2 As BooleanSimVar
    Dim m_HasProblemPres As BooleanSimVar
    Dim m_HasProblemTemp As BooleanSimVar
    Dim m_VfCalc As DoubleSimVar
    Dim m_StagnationEnthalpy As DoubleSimVar
    Dim m_StagnationEnthalpyCalc As DoubleSimVar
    Dim m_FlowPathCount As IntegerSimVar
    Dim m_FlowPathName As StringSimVar
    Dim m_FlowPathType As IntegerSimVar
    Dim m_RatedFlow As DoubleSimVar
    Dim m_Contingency As EnumSimVar(Of Common.en_Contingency)
    Dim m_LockRatedFlow As BooleanSimVar
    Dim m_LockRelievingPressure As BooleanSimVar
    Dim m_CpCvRatio As DoubleSimVar
    Dim m_Compressibility As DoubleSimVar
    ' records if the source is subcooled
    Dim m_IsSubcooled As Boolean
    Dim m_NeedsRatingMethodFixup As BooleanSimVar

#End Region
#Region "Phases and PhaseProps"
    ' Phase objects created for this stream
    Private m_Phases(4) As IPhase
    ' phase properties of the source
    Private m_PhaseProps(4) As PhaseProp
#End Region
    ''' <summary>
    ''' the data composition either connected to this source or just a collection of compositions for all sources
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_Composition As Composition
#End Region
    ''' <summary>
    ''' True when a source is subcooled
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property IsSubcooled() As Boolean
        Get
            ' Written only by CalculateEx, which clears it before a subcool or superheat flash and
            ' when auto-flash is skipped; as a plain field rather than a SimVar it is not copied
            ' by CopyFrom.
            Return m_IsSubcooled
        End Get
        Set(ByVal value As Boolean)
            m_IsSubcooled = value
        End Set
    End Property
    ''' <summary>
    ''' This is an array of available Phases
    ''' </summary>
    ''' <param name="index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property Phases(ByVal index As Integer) As IPhase
        Get
            ' Slots 0 to 4 hold phases only after CalculateEx ran with KeepPhases True and until
            ' ReleasePhases clears them; an index outside 0 to 4 throws.
            Return m_Phases(index)
        End Get
    End Property
    ''' <summary>
    ''' This is an array of available PhaseProperties
    ''' </summary>
    ''' <param name="index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property PhaseProps(ByVal index As Integer) As PhaseProp
        Get
            ' Replaced by each CalculateEx that reaches the property read; CalculateEx itself
            ' reads slot 1 for quality and the bulk and vapour slots for enthalpy, entropy,
            ' density, cp and vs.
            Return m_PhaseProps(index)
        End Get
    End Property
    ''' <summary>
    ''' This function is used to create property package and Stream outside of the solver.
    ''' </summary>
    ''' <param name="propPkg"></param>
    ''' <param name="stream"></param>
    ''' <remarks></remarks>
    Public Sub CreatePPkgStream(ByRef propPkg As IPhysicalPropertyPackage,
                                ByRef stream As IFlowStream)
        ' Use default for the VLE and Enthalpy methods.  Note that VLE methods
        ' equate directly to the PPkg names.
        Dim VLE As Solver.en_OptionsVLE = FlarenetApplication.Instance.CurrentCase.CurrentSolver.VLE
        ' The solver's VLE and enthalpy options are the defaults, with the source's own VLEMethod
        ' overriding VLE; the arguments are ByRef, so the caller receives the package and stream
        ' as left after initialisation and can pass them to CalculateEx with InitFlag False,
        ' terminating them itself afterwards.
        Dim Enthalpy As Solver.en_OptionsEnthalpy = FlarenetApplication.Instance.CurrentCase.CurrentSolver.Enthalpy

        ' If a method has been named for this source write it into the VLE object
        If VLEMethod <> Common.en_VLEMethod.ModelDefault Then
            VLE = CType(VLEMethod, Solver.en_OptionsVLE)
        End If

        ' Initialse the property package for use
        PPkgUtil.PropertyPackageInitialise(propPkg, stream, VLE, Enthalpy)

        ' Put the main flowstream composition into the stream
        PPkgUtil.SetOverallPhaseComposition(Composition, stream)
    End Sub
    ''' <summary>
    ''' Calculate source data properties generate enthalpy and other 
    ''' </summary>
    ''' <param name="InitFlag"></param>
    ''' <param name="Force"></param>
    ''' <remarks></remarks>
    Public Sub Calculate(Optional ByVal InitFlag As Boolean = True, Optional ByVal Force As Boolean = True, Optional ByVal KeepPhases As Boolean = False)
        ' Passes no package or stream, so it needs InitFlag True for CalculateEx to have anything
        ' to flash with; callers holding an initialised pair call CalculateEx directly.
        CalculateEx(InitFlag, Force, KeepPhases)
    End Sub
    Public Sub CalculateEx(Optional ByVal InitFlag As Boolean = True, Optional ByVal Force As Boolean = True, Optional ByVal KeepPhases As Boolean = False,
                           Optional ByVal propPkg As IPhysicalPropertyPackage = Nothing,
                           Optional ByVal strm As IFlowStream = Nothing)
        ' Flashes the source at its inlet conditions and stores density, enthalpy, entropy,
        ' energy, quality, Cp/Cv and compressibility; with InitFlag True it initialises and later
        ' terminates the package itself, and with InitFlag False it uses the caller's initialised
        ' propPkg and strm and leaves them open.
        Dim superheat As Double
        Dim sourceTemperature As Double
        Dim InletTempActual As Double = -32767
        Dim m_KelvinConstant As Double = -273.15
        ' When auto-flash is off and the call is not forced, the flash results are cleared and
        ' nothing is computed; inlet density, Cp/Cv and compressibility keep their old values.
        If FlarenetApplication.Instance.GetPreferences().AutoFlashSources <> Common.en_YesNo.Yes And Not Force Then
            Me.Enthalpy.Value = -32767
            Me.Entropy.Value = -32767
            Me.Energy.Value = -32767
            Me.Quality = -32767
            Me.Tempincalc.Value = -32767
            Me.IsSubcooled = False
            Exit Sub
        End If
        ' A blank composition exits here with the flash results cleared, but unlike the branch
        ' above IsSubcooled keeps its previous value.
        Dim MolWt As Double = Me.MolWt
        ' MUST have a composition, else the flash can't work
        If MolWt = -32767 Then
            Me.Enthalpy.Value = -32767
            Me.Entropy.Value = -32767
            Me.Energy.Value = -32767
            Me.Quality = -32767
            Me.Tempincalc.Value = -32767
            Exit Sub
        End If

        ' Switch to hydraulic units and save old for when we leave
        Dim ourCase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        ' Every Value read or written from here on is in hydraulic units; the previous unit set is
        ' restored on the normal path and in the catch block, and the earlier exits return before
        ' the switch, so they need no restore.
        Dim oldUnit As Common.en_Units = ourCase.GetCurrentUnit()
        ourCase.SetCurrentUnit(Common.en_Units.Hydraulics)

        ' Use default for the VLE and Enthalpy methods.  Note that VLE methods
        ' equate directly to the PPkg names.
        Dim VLE As Solver.en_OptionsVLE = FlarenetApplication.Instance.CurrentCase.CurrentSolver.VLE
        Dim Enthalpy As Solver.en_OptionsEnthalpy = FlarenetApplication.Instance.CurrentCase.CurrentSolver.Enthalpy

        ' If a method has been named for this source write it into the VLE object
        If Me.VLEMethod <> Common.en_VLEMethod.ModelDefault Then
            VLE = CType(Me.VLEMethod, Solver.en_OptionsVLE)
        End If

        Try
            If (InitFlag) Then
                ' Initialse the property package for use
                PPkgUtil.PropertyPackageInitialise(propPkg, strm, VLE, Enthalpy)
            End If

            ' Put the main flowstream composition into the stream
            PPkgUtil.SetOverallPhaseComposition(Me.Composition, strm)

            ' With the CompressibleGas VLE option subcool and superheat specifications are ignored
            ' and the given temperature is flashed and recorded directly as Tempincalc.
            If Me.InletTempSpec = Common.en_TemperatureSpec.Actual Or VLE = Solver.en_OptionsVLE.CompressibleGas Then
                ' do an actual TP flash
                propPkg.FlashStream(strm, FlashType.TP, Me.InletPressure.Value, Me.InletTemp.Value)
                Me.Tempincalc.Value = Me.InletTemp.Value
            Else
                ' check if we are subcooled before flash to correct specified temperature with phase temperature.
                'Initialise
                Me.IsSubcooled = False
                ' Get the vapour pressure
                propPkg.FlashStream(strm, FlashType.VapourFrac_P, Me.InletPressure.Value, 0)
                ' A vapour-fraction-0 flash at the inlet pressure gives the bubble-point
                ' temperature, kept in sourceTemperature for the subcooling test below.
                sourceTemperature = strm.GetPhaseByID(Phs.BULK).Temperature.Value
                ' do a PVF flash
                If InletTempSpec = Common.en_TemperatureSpec.Subcool Then
                    ' Subcool flashes again at vapour fraction 0 and Superheat at 1, giving the
                    ' saturation temperature the offset is measured from.
                    superheat = 0
                ElseIf InletTempSpec = Common.en_TemperatureSpec.Superheat Then
                    superheat = 1
                End If
                propPkg.FlashStream(strm, FlashType.VapourFrac_P, Me.InletPressure.Value, superheat)
                InletTempActual = strm.GetPhaseByID(Phs.BULK).Temperature.Value
                If InletTempActual = -32767 Then
                    Me.Tempincalc.Value = -32767
                Else
                    If Me.InletTempSpec = Common.en_TemperatureSpec.Subcool Then
                        ' Subcooling subtracts the specified difference and superheat adds it: a
                        ' bubble point of 80 with 10 of subcooling gives 70, and a dew point of 95
                        ' with 5 of superheat gives 100.
                        Me.Tempincalc.Value = InletTempActual - Me.InletTemp.InternalValue
                    ElseIf Me.InletTempSpec = Common.en_TemperatureSpec.Superheat Then
                        Me.Tempincalc.Value = InletTempActual + Me.InletTemp.InternalValue
                    End If
                    ' The TP flash is skipped when the computed temperature is within 1e-6 of
                    ' zero, leaving the stream at the saturation flash state.
                    If Math.Abs(Me.Tempincalc.Value) > 0.000001 Then
                        ' With the IsentropicFlash enthalpy option the TP flash uses
                        ' OutletTemperature instead of the computed temperature, and that
                        ' temperature is also what the subcooling test compares against.
                        If FlarenetApplication.Instance.GetSolver().Enthalpy = Solver.en_OptionsEnthalpy.IsentropicFlash Then
                            InletTempActual = Me.OutletTemperature.Value
                        Else
                            InletTempActual = Me.Tempincalc.Value
                        End If
                        ' perform the calculated TP flash
                        propPkg.FlashStream(strm, FlashType.TP, Me.InletPressure.Value, InletTempActual)
                    End If
                    ' Subcooled when the bubble point is at or above the temperature actually
                    ' flashed: 80 against 70 sets it, 80 against 100 does not.
                    If sourceTemperature >= InletTempActual Then
                        Me.IsSubcooled = True
                    End If
                End If
            End If

            ' Get the source density required for the VOLUMETRIC FLOW rate of the source.
            Me.InletDensity.Value = strm.GetPhaseByID(Phs.BULK).Density.Value

            ' m_PhaseProps is replaced by this flash's readings, and the values below come from
            ' its bulk, vapour and slot 1 entries.
            m_PhaseProps = PPkgUtil.GetPhaseProps(strm, propPkg)

            ' note we actually add phases from the stream
            If KeepPhases Then
                ' Phase objects are fetched only with KeepPhases True; otherwise m_Phases keeps
                ' what it held before until ReleasePhases clears it.
                For n As Integer = 0 To 4
                    m_Phases(n) = PPkgUtil.GetPhase(CType(n, Phs), strm, propPkg)
                Next n

            End If

            ' Get the quality for the source data only (constant)
            Me.Quality = If(m_PhaseProps(1).frac = -32767, 0, m_PhaseProps(1).frac)
            ' The source enthalpy is only quoted as a single enthalpy value - if non-zero the source 
            ' is multiphase
            Me.Enthalpy.InternalValue = m_PhaseProps(PhaseIndex.PHASE_BULK).h
            ' write the modified values back to the source for the solver values to read
            ' Note these are SOURCE phase property readings not x-section
            Me.Entropy.InternalValue = m_PhaseProps(PhaseIndex.PHASE_BULK).s
            ' The bulk molar enthalpy times mass flow over molecular weight, i.e. times molar
            ' flow: h 2000, mass flow 1000 and MolWt 20 give 2000 × 50 = 100000.
            Me.Energy.InternalValue = m_PhaseProps(PhaseIndex.PHASE_BULK).h * Me.MassFlow.Value / MolWt
            'Write the modified values back to the source for the solver values to read
            Me.InletDensity.InternalValue = m_PhaseProps(PhaseIndex.PHASE_BULK).rho
            ' Cp/Cv uses Cv = Cp − R with R = 8.314, so a vapour cp of 35 gives 35 ÷ 26.686 ≈
            ' 1.31; compressibility is P·vs ÷ (R·T), with Tempincalc converted to kelvin by
            ' subtracting the −273.15 constant.
            If Not Common.IsEmpty(m_PhaseProps(PhaseIndex.PHASE_VAP).vs) Then
                Me.CpCvRatio.Value = m_PhaseProps(PhaseIndex.PHASE_VAP).cp / (m_PhaseProps(PhaseIndex.PHASE_VAP).cp - 8.314)
                Me.Compressibility.InternalValue = (Me.InletPressure.InternalValue * m_PhaseProps(PhaseIndex.PHASE_VAP).vs / (8.314 * (Me.Tempincalc.InternalValue - m_KelvinConstant)))
            Else
                Me.CpCvRatio.InternalValue = -32767
                Me.Compressibility.InternalValue = -32767
            End If
            ' Only a package this call initialised is terminated; a caller-supplied one stays
            ' usable.
            If InitFlag Then
                PPkgUtil.PropertyPackageTerminate(propPkg, strm)
            End If
        Catch ex As Exception
            ourCase.SetCurrentUnit(oldUnit)
            ' The unit set is restored first. The exception is then rethrown with the same message
            ' and the original as its inner exception. When InitFlag is True the package and
            ' stream initialised here are terminated on this path as well.
            If InitFlag AndAlso propPkg IsNot Nothing Then
                PPkgUtil.PropertyPackageTerminate(propPkg, strm)
            End If
            Throw New Exception(ex.Message, ex)
        End Try

        ourCase.SetCurrentUnit(oldUnit)
    End Sub

    Public Sub ReleasePhases()
        ' Clears the five phase slots filled by CalculateEx with KeepPhases True; the PhaseProps
        ' readings are kept.
        For n As Integer = 0 To 4
            m_Phases(n) = Nothing
        Next
    End Sub
    ' same as GetInletTempForInletPressureDropEstimate except in hyd units
    Public Sub SourceTempForOutletEstimate(ByRef Temp As Double, ByRef Enthalpy As Double, ByRef ppkg As IPhysicalPropertyPackage, ByRef strm As IFlowStream)
        ' Flashes the caller's already initialised package and stream and returns the inlet
        ' temperature and bulk enthalpy through the ByRef arguments, both -32767 when any flash
        ' leaves the bulk temperature at the sentinel; it changes no state on this object,
        ' switches no units and does not test for subcooling.
        Dim msgManager As ErrorMessageManager = FlarenetApplication.Instance.CurrentCase.ErrorMessageManager
        Temp = -32767
        Enthalpy = -32767
        Dim superheat As Double
        Dim InletTempActual As Double
        ' For an Actual specification the returned temperature is InletTemp itself once the TP
        ' flash succeeds.
        If Me.InletTempSpec = Common.en_TemperatureSpec.Actual Then
            ' do an actual TP flash
            ppkg.FlashStream(strm, FlashType.TP, Me.InletPressure.Value, Me.InletTemp.Value)
            If strm.GetPhaseByID(Phs.BULK).Temperature.Value = -32767 Then
                Temp = -32767
                Enthalpy = -32767
                Exit Sub
            End If
            InletTempActual = Me.InletTemp.Value
        Else
            ' do a PVF flash
            If InletTempSpec = Common.en_TemperatureSpec.Subcool Then
                superheat = 0
            ElseIf InletTempSpec = Common.en_TemperatureSpec.Superheat Then
                superheat = 1
            End If
            ' Vapour fraction 0 for Subcool and 1 for Superheat gives the saturation temperature
            ' the offset is applied to; any other specification leaves superheat at 0.
            ppkg.FlashStream(strm, FlashType.VapourFrac_P, Me.InletPressure.Value, superheat)
            ' Get the calculated source temperature

            If strm.GetPhaseByID(Phs.BULK).Temperature.Value = -32767 Then
                Temp = -32767
                Enthalpy = -32767
                Exit Sub
            End If
            If Me.InletTempSpec = Common.en_TemperatureSpec.Subcool Then
                ' A saturation temperature of 80 with a subcooling of 10 gives 70, which is then
                ' TP-flashed and read back from the stream.
                InletTempActual = strm.GetPhaseByID(Phs.BULK).Temperature.Value - Me.InletTemp.InternalValue
            ElseIf Me.InletTempSpec = Common.en_TemperatureSpec.Superheat Then
                InletTempActual = strm.GetPhaseByID(Phs.BULK).Temperature.Value + Me.InletTemp.InternalValue
            End If
            ' When the shifted temperature is within 1e-6 of zero no TP flash runs, and that value
            ' is returned with the enthalpy of the saturation flash.
            If Math.Abs(InletTempActual) > 0.000001 Then
                ppkg.FlashStream(strm, FlashType.TP, Me.InletPressure.Value, InletTempActual)
                If strm.GetPhaseByID(Phs.BULK).Temperature.Value = -32767 Then
                    Temp = -32767
                    Enthalpy = -32767
                    Exit Sub
                End If
                InletTempActual = strm.GetPhaseByID(Phs.BULK).Temperature.Value
            End If
        End If
        Temp = InletTempActual

        ' Get the source enthalpy (should be in mass based units of kJ/kg)
        Enthalpy = strm.GetPhaseByID(Phs.BULK).Enthalpy.Value
    End Sub

#Region "Properties for creating dictionaries to get display name via Property name"
    Private Shared m_PropertyDisplayNameDictionaryOne As New System.Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Returns the same shared instance on every call, so a caller that modifies it changes it for
    ''' all sources.
    ''' </summary>
    Public Shared Function PropertyDisplayNameDictionaryOne() As System.Collections.Generic.Dictionary(Of String, String)
        If m_PropertyDisplayNameDictionaryOne Is Nothing Then
            m_PropertyDisplayNameDictionaryOne = New System.Collections.Generic.Dictionary(Of String, String)
        End If
        ' Filled on the first call that finds it empty; Dictionary.Add throws on a repeated key,
        ' so each name may appear only once.
        If m_PropertyDisplayNameDictionaryOne.Count = 0 Then
            m_PropertyDisplayNameDictionaryOne.Add("InletPressure", ResourcesProperty.Property_InletPressure)
            m_PropertyDisplayNameDictionaryOne.Add("InletTemp", ResourcesProperty.Property_InletTemp)
            m_PropertyDisplayNameDictionaryOne.Add("OutletTemperature", ResourcesProperty.Property_OutletTemperature)
            m_PropertyDisplayNameDictionaryOne.Add("MassFlow", ResourcesProperty.Property_MassFlow)
            m_PropertyDisplayNameDictionaryOne.Add("RatedFlow", ResourcesProperty.Property_RatedFlow)
            m_PropertyDisplayNameDictionaryOne.Add("PresCalc", ResourcesProperty.Property_PresCalc)
            m_PropertyDisplayNameDictionaryOne.Add("Ignored", ResourcesProperty.Property_Ignored)
            m_PropertyDisplayNameDictionaryOne.Add("PresAllow", ResourcesProperty.Property_PresAllow)
            m_PropertyDisplayNameDictionaryOne.Add("DenCalc", ResourcesProperty.Property_DenCalc)
            ' VelCalc here and InletVelocity below are keyed by the switching property names
            ' rather than by their rated and non-rated SimVars.
            m_PropertyDisplayNameDictionaryOne.Add("VelCalc", ResourcesProperty.Property_VelCalc)
            m_PropertyDisplayNameDictionaryOne.Add("TempCalc", ResourcesProperty.Property_TempCalc)
            m_PropertyDisplayNameDictionaryOne.Add("LockMABP", ResourcesProperty.Property_LockMABP)
            m_PropertyDisplayNameDictionaryOne.Add("CpCvRatio", ResourcesProperty.Property_CpCvRatio)
            m_PropertyDisplayNameDictionaryOne.Add("Compressibility", ResourcesProperty.Property_Compressibility)
            m_PropertyDisplayNameDictionaryOne.Add("CompressibleTransition", ResourcesProperty.Property_CompressibleTransition)
            m_PropertyDisplayNameDictionaryOne.Add("VapourFraction", ResourcesProperty.Property_VapourFraction)
            ' VapourMolWt reuses the MolWt display text, which also labels MolWt further down.
            m_PropertyDisplayNameDictionaryOne.Add("VapourMolWt", ResourcesProperty.Property_MolWt)
            m_PropertyDisplayNameDictionaryOne.Add("IsentropicEfficiency", ResourcesProperty.Property_IsentropicEfficiency)
            m_PropertyDisplayNameDictionaryOne.Add("BackPressure", ResourcesProperty.Property_BackPressure)
            m_PropertyDisplayNameDictionaryOne.Add("MultiPhaseCd", ResourcesProperty.Property_MultiPhaseCd)
            m_PropertyDisplayNameDictionaryOne.Add("LiquidCd", ResourcesProperty.Property_LiquidCd)
            m_PropertyDisplayNameDictionaryOne.Add("Kb", ResourcesProperty.Property_Kb)
            m_PropertyDisplayNameDictionaryOne.Add("RuptureDisk", ResourcesProperty.Property_RuptureDisk)
            m_PropertyDisplayNameDictionaryOne.Add("ChokeMethod", ResourcesProperty.Property_ChokeMethod)
            m_PropertyDisplayNameDictionaryOne.Add("Energy", ResourcesProperty.Property_Energy)
            m_PropertyDisplayNameDictionaryOne.Add("Enthalpy", ResourcesProperty.Property_Enthalpy)
            m_PropertyDisplayNameDictionaryOne.Add("Entropy", ResourcesProperty.Property_Entropy)
            m_PropertyDisplayNameDictionaryOne.Add("Quality", ResourcesProperty.Property_Quality)
            m_PropertyDisplayNameDictionaryOne.Add("Tempincalc", ResourcesProperty.Property_Tempincalc)
            m_PropertyDisplayNameDictionaryOne.Add("SonicCalc", ResourcesProperty.Property_SonicCalc)
            m_PropertyDisplayNameDictionaryOne.Add("NonRecoverablePresDrop", ResourcesProperty.Property_NonRecoverablePresDrop)
            m_PropertyDisplayNameDictionaryOne.Add("InletVelocity", ResourcesProperty.Property_InletVelocity)
            m_PropertyDisplayNameDictionaryOne.Add("InletDensity", ResourcesProperty.Property_InletDensity)
            ' StaticPresDrop is labelled with the piping pressure drop text.
            m_PropertyDisplayNameDictionaryOne.Add("StaticPresDrop", ResourcesProperty.Property_PipingPresDrop)
            m_PropertyDisplayNameDictionaryOne.Add("TotalPresDrop", ResourcesProperty.Property_TotalPresDrop)
            m_PropertyDisplayNameDictionaryOne.Add("HasProblem", ResourcesProperty.Property_HasProblem)
            m_PropertyDisplayNameDictionaryOne.Add("HeaderVapourFraction", ResourcesProperty.Property_HeaderVapourFraction)
            m_PropertyDisplayNameDictionaryOne.Add("HeaderVapourMolWt", ResourcesProperty.Property_HeaderVapourMolWt)
            m_PropertyDisplayNameDictionaryOne.Add("HasProblemDp", ResourcesProperty.Property_HasProblemDp)
            m_PropertyDisplayNameDictionaryOne.Add("VfCalc", ResourcesProperty.Property_VfCalc)

            m_PropertyDisplayNameDictionaryOne.Add("HasProblemVel", ResourcesProperty.Property_HasProblemVel)
            m_PropertyDisplayNameDictionaryOne.Add("HasProblemMach", ResourcesProperty.Property_HasProblemMach)
            m_PropertyDisplayNameDictionaryOne.Add("HasProblemChoke", ResourcesProperty.Property_HasProblemChoke)
            m_PropertyDisplayNameDictionaryOne.Add("HasProblemRhoV2", ResourcesProperty.Property_HasProblemRhoV2)
            m_PropertyDisplayNameDictionaryOne.Add("HasProblemPres", ResourcesProperty.Property_HasProblemPres)
            m_PropertyDisplayNameDictionaryOne.Add("HasProblemTemp", ResourcesProperty.Property_HasProblemTemp)
            m_PropertyDisplayNameDictionaryOne.Add("StagnationEnthalpy", ResourcesProperty.Property_StagnationEnthalpy)
            m_PropertyDisplayNameDictionaryOne.Add("StagnationEnthalpyCalc", ResourcesProperty.Property_StagnationEnthalpyCalc)
            m_PropertyDisplayNameDictionaryOne.Add("FlowPathCount", ResourcesProperty.Property_FlowPathCount)
            m_PropertyDisplayNameDictionaryOne.Add("FlowPathType", ResourcesProperty.Property_FlowPathType)
            m_PropertyDisplayNameDictionaryOne.Add("SizeMethod", ResourcesProperty.Property_SizeMethod)


            m_PropertyDisplayNameDictionaryOne.Add("LockRatedFlow", ResourcesProperty.Property_LockRatedFlow)
            m_PropertyDisplayNameDictionaryOne.Add("LockRelievingPressure", ResourcesProperty.Property_LockRelievingPressure)
            m_PropertyDisplayNameDictionaryOne.Add("InletPresTotalCalc", ResourcesProperty.Property_InletPresTotalCalc)
            m_PropertyDisplayNameDictionaryOne.Add("PresTotalCalc", ResourcesProperty.Property_PresTotalCalc)
            m_PropertyDisplayNameDictionaryOne.Add("MachNo", ResourcesProperty.Property_MachNo)
            m_PropertyDisplayNameDictionaryOne.Add("RhoV2Calc", ResourcesProperty.Property_RhoV2Calc)
            m_PropertyDisplayNameDictionaryOne.Add("MolarFlow", ResourcesProperty.Property_MolarFlow)
            m_PropertyDisplayNameDictionaryOne.Add("MolWt", ResourcesProperty.Property_MolWt)
            m_PropertyDisplayNameDictionaryOne.Add("StaticPresDropForSummary", ResourcesProperty.Property_StaticPresDropForSummary)
            m_PropertyDisplayNameDictionaryOne.Add("TotalPresDropForSummary", ResourcesProperty.Property_TotalPresDropForSummary)
            m_PropertyDisplayNameDictionaryOne.Add("SPLCalc", ResourcesProperty.Property_SPL)
        End If
        Return m_PropertyDisplayNameDictionaryOne
    End Function
#End Region
#Region "Copy and Clone"
    Public Overrides Function CopyFrom(ByVal bo As BaseObject) As Boolean
        ' Returns False without changes unless the argument is a SourceData; otherwise each SimVar
        ' takes the internal value of the same-named SimVar on the other object, while FlowPath,
        ' the phase arrays and IsSubcooled, which are not SimVars, stay as they were.
        Dim s As SourceData = TryCast(bo, SourceData)
        If s Is Nothing Then
            Return False
        Else
            For Each sv In SimVars
                ' copy these values back in SI units
                sv.CopyValue(s.Item(sv.PropertyName).InternalValueAsObject, Common.en_Units.SI)
            Next
            ' one HAS to explicity do composition
            Composition.CopyFrom(s.Composition)
            Return True
        End If
    End Function
    Public Overrides Function Clone() As Object
        ' The constructor supplies the names and a blank Composition, and CopyFrom then overwrites
        ' every SimVar and the composition contents, so constructor defaults do not survive.
        Dim myClonedObject As SourceData = New SourceData(Me.ScenarioName, Me.SourceName)
        myClonedObject.CopyFrom(Me)
        Return myClonedObject
    End Function
#End Region

#Region "XML read/write routines"
    ''' <summary>
    ''' GetSourceDefinitionXML
    ''' </summary>
    ''' <param name="operation">Import or Export</param>
    ''' <param name="operationValue">if the operation is IMPORT the Value is 0 if not it is a string for the scenario to export</param>
    ''' <param name="defType">Excel file for Linear or Excel file for Expanded</param>
    ''' <param name="containedVal">No for normal data Yes for contained data</param>
    Public Shared Function GetSourceDefinitionXML(ByVal [operation] As String, ByVal operationValue As String, ByVal defType As String, ByVal containedVal As String, Optional parentName As String = "", Optional index As Integer = -1) As XElement
        ' Builds the source definition element and nests a Composition definition inside it; the
        ' first letter of defType picks the branch: "x" passes parentName and an extra flag to the
        ' parent elements, "e" numbers the source definition and starts the composition after it,
        ' and anything else uses plain parent elements.
        Dim SourceDefinition As XElement = Nothing
        Dim CompositionDefinition As XElement = Nothing

        If defType.StartsWith("x") Then
            SourceDefinition = GetDefinitionXML(CType(XmlUtility.CreateParentXElement(NameOf(SourceData), [operation], operationValue, parentName, containedVal, True, ""), XElement), [operation], operationValue, defType, GetType(SourceData), -1)
            CompositionDefinition = FlarenetFramework.Composition.GetCompositionDefinitionXML(CType(XmlUtility.CreateParentXElement(NameOf(Composition), [operation], operationValue, parentName, Common.en_YesNo.Yes.ToString(), True, ""), XElement), [operation], operationValue, defType, -1)
        ElseIf defType.StartsWith("e") Then
            ' An index of -1 is treated as 0, so the source definition is given 1.
            If index.Equals(-1) Then index = 0
            SourceDefinition = GetDefinitionXML(CType(XmlUtility.CreateParentXElement(NameOf(SourceData), [operation], operationValue, containedVal, True, ""), XElement), [operation], operationValue, defType, GetType(SourceData), index + 1)
            ' The largest Offset attribute among the source definition's descendants, say 40,
            ' becomes the composition definition's starting index; Max over an empty set throws,
            ' so at least one Offset must be present.
            Dim maxFractionIndex = Aggregate p In SourceDefinition.Descendants() Where p.@Offset <> Nothing Select p Into Max(Integer.Parse(p.@Offset))
            CompositionDefinition = FlarenetFramework.Composition.GetCompositionDefinitionXML(CType(XmlUtility.CreateParentXElement(NameOf(Composition), [operation], operationValue, Common.en_YesNo.Yes.ToString(), True, ""), XElement), [operation], operationValue, defType, maxFractionIndex)
        Else
            SourceDefinition = GetDefinitionXML(CType(XmlUtility.CreateParentXElement(NameOf(SourceData), [operation], operationValue, containedVal, ""), XElement), [operation], operationValue, defType, GetType(SourceData), -1)
            CompositionDefinition = FlarenetFramework.Composition.GetCompositionDefinitionXML(CType(XmlUtility.CreateParentXElement(NameOf(Composition), [operation], operationValue, Common.en_YesNo.Yes.ToString(), ""), XElement), [operation], operationValue, defType, -1)
        End If
        SourceDefinition.Add(CompositionDefinition)
        Return SourceDefinition
    End Function
    Public Overrides Function GetXMLData(ByVal root As XElement, ByVal defNode As XElement, ByVal defType As String, ParamArray args() As Object) As XElement
        ' params carries this source to Composition.GetXMLData as its argument.
        Dim params(0) As Object
        params(0) = Me
        Dim bHasComposition As Boolean = False
        ' The composition is written only when the definition has a Composition child that
        ' CanExport accepts.
        Dim compositionDefinition As XElement = defNode.<Composition>.FirstOrDefault()
        If compositionDefinition IsNot Nothing Then
            bHasComposition = CanExport(compositionDefinition)
        End If
        ' Contained: the base values and then the composition are written into the given root.
        If IsContained(defNode) Then
            root = MyBase.GetXMLData(root, defNode, defType)
            If Not bHasComposition Then
                Return root
            Else
                root = Me.Composition.GetXMLData(root, compositionDefinition, defType, params)
            End If
        Else
            ' Not contained: data goes into a SourceData element directly under the document root,
            ' created on first use and shared by all sources; the composition is written into this
            ' source's own data element, and root is returned unchanged, so root must belong to a
            ' document.
            Dim parent As XElement = root.Document.Root.<SourceData>.FirstOrDefault()
            If parent Is Nothing Then
                parent = XmlUtility.CreateParentDataElement(NameOf(SourceData), Nothing)
                root.Document.Root.Add(parent)
            End If
            Dim dataElement As XElement = Nothing
            MyBase.CreateParentDataElement(dataElement, defNode, defType)
            dataElement = MyBase.GetXMLData(dataElement, defNode, defType)
            parent.Add(dataElement)
            If bHasComposition Then
                dataElement = Me.Composition.GetXMLData(dataElement, compositionDefinition, defType, params)
            End If
        End If
        Return root
    End Function
    Public Overrides Sub SetXMLData(ByVal dataNode As XElement, ByVal defNode As XElement, ByVal defType As String, ParamArray args() As Object)
        ' Base values are read first, so SourceName and ScenarioName are already set when the
        ' non-contained lookup below matches on them.
        MyBase.SetXMLData(dataNode, defNode, defType)
        Dim compositionDefinition As XElement = defNode.<Composition>.FirstOrDefault()
        If compositionDefinition IsNot Nothing AndAlso CanImport(compositionDefinition) Then
            Dim index As Integer = 0
            Dim compositionData As XElement
            ' Contained composition data is cut out of this source's own data node; for "excel"
            ' RetrieveContainedComposition also sets index to the first fraction column, which is
            ' passed on to Composition.SetXMLData.
            If IsContained(compositionDefinition) Then
                compositionData = RetrieveContainedComposition(compositionDefinition, dataNode, defType, index)
            Else
                ' A document without a top-level Composition element leaves the composition
                ' unchanged; otherwise the child whose SourceName and ScenarioName match this
                ' source is used.
                Dim parent As XElement = dataNode.Document.Root.Element(NameOf(Composition))
                If parent Is Nothing Then Exit Sub
                compositionData = parent.Elements.ToList().Find(Function(obj As XElement) obj.Element("SourceName").Value.Equals(SourceName) And obj.Element("ScenarioName").Value.Equals(ScenarioName))
            End If
            Me.Composition.SetXMLData(compositionData, compositionDefinition, defType, index)
        End If
    End Sub
    Public Function RetrieveContainedComposition(ByVal defContained As XElement, ByVal containerData As XElement,
                                                 ByVal defType As String, ByRef fractionIndex As Integer) As XElement
        ' Both branches work on a clone of the container data, so the caller's node is never
        ' altered.
        If defType = "excel" Then
            Dim compositionElement = New XElement(defContained.Name)
            Dim compositionCopy = XElementExtension.GetXElement(XElementExtension.GetXMLNode(containerData).Clone())
            ' Index is the leading number of the Fraction definition's Offset, the first column
            ' holding composition data.
            Dim Index = Common.GetLeadingIndex(defContained.Element("Fraction").Attribute("Offset").Value.ToString())
            For Each elem In compositionCopy.Elements.ToList()
                ' Element names are a four-character prefix followed by a column number; an
                ' element for column 12 is kept when Index is 10.
                Dim st As String = elem.Name.ToString().Substring(4)
                If CInt(st) >= Index Then
                    ' remove DOF caption, not possible to rename the composition in the edit dialog.
                    If elem.Attribute("Name") IsNot Nothing AndAlso elem.Attribute("Name").Value = "SegmentName" Then
                        Return compositionElement
                    Else
                        compositionElement.Add(elem)
                    End If
                End If
                ' Columns named by an Offset in the definition are added as well, even when they
                ' come before Index.
                If defContained.Elements().ToList().Exists(Function(el) el.Attribute("Offset").Value.ToString().Equals(st)) Then
                    compositionElement.Add(elem)
                End If
            Next
            fractionIndex = Index
            Return compositionElement
        End If
        ' Other formats: elements absent from the definition are removed through SetElementValue
        ' with Nothing, except names starting with Fraction, and the remaining elements are moved
        ' under a new element named like the definition.
        Dim containedComposition = XElementExtension.GetXElement(XElementExtension.GetXMLNode(containerData).Clone())
        For Each element In containedComposition.Elements().ToList()
            Dim name As String = element.Name.ToString()
            If Not defContained.Elements().ToList().Exists(Function(el) el.Name.ToString().Equals(name)) Then
                If Not name.StartsWith("Fraction") Then
                    containedComposition.SetElementValue(element.Name, Nothing)
                End If
            End If
        Next
        Dim newDataNode = New XElement(defContained.Name)
        For Each element In containedComposition.Elements()
            newDataNode.Add(element)
        Next
        Return newDataNode
    End Function
#End Region
End Class
