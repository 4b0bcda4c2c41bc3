' Defines a flow-network pipe. Its geometry, material, heat-transfer and pressure-drop settings
' are held as SimVar objects created in InitializeSimVars and exposed through thin properties,
' while each scenario's results sit in a Result object reached through ResObj on the current case.
' Settings left unset fall back to solver-wide values through helpers such as GetElements,
' GetAmbientTemperature, PhysicalLength and GetMaxMetalTemp. After a solve,
' CalculateSecondaryVariables adds noise and slug figures to the result, and AnalyseResults,
' Violation, Warning and CheckVelocityViolations read the result's problem flags. The pipe owns a
' list of fittings that is cloned, serialized and exported or imported as XML alongside the base
' class data, and GetDefinitionXML appends fitting and connection definitions after the base
' definition.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml.Linq
Imports FlarenetFramework.Common
Imports System.Collections
Imports FnetResources

<Serializable()> _
Partial Public Class Pipe
  Inherits UnitOperationBase
  Implements AbstractPipe

  ''' <summary>
  ''' Orientation of the pipe, from its elevation change and length; picks the pressure-drop
  ''' method (horizontal, inclined or vertical) used for it.
  ''' </summary>
  Public Enum en_Orientation
    Horizontal = 0
    Inclined = 1
    Vertical = 2
  End Enum

  <NonSerialized()>
  Public SourceProbs As Integer = 0  '0-200
  ''' <summary>
  ''' MaxPres and MinIntDiam are created by field initializers rather than in InitializeSimVars, and
  ''' both start at the -32767.0 marker with pressure and small-length units.
  ''' </summary>
  Public MaxPres As DoubleSimVar = CreateSimVar(Of Double)("MaxPres", -32767.0, Common.en_UnitEnum.Pressure)
  Public MinIntDiam As DoubleSimVar = CreateSimVar(Of Double)("MinIntDiam", -32767.0, Common.en_UnitEnum.SmallLength)

  Public m_LimitReached As BooleanSimVar
  Public Property LimitReached As Boolean
    Get
      Return m_LimitReached.Value
    End Get
    Set(ByVal value As Boolean)
      m_LimitReached.Value = value
    End Set
  End Property

#Region "Code start"

  Public CorFac As Double = 0

#End Region

#Region "Analyse results"

  ''' <summary>
  ''' Analyses the results, and sets the probability flags, and alerts.
  ''' </summary>
  ''' <remarks>
  ''' Analyses the results, and sets the probability flags, and alerts.
  ''' </remarks>
  Public Overrides Sub AnalyseResults()
    ' 1. If problem dont have result then dont analyze it.
    If Not HasResult() Then
      Exit Sub
    End If

    ' HasResult has just confirmed that the current scenario lists this pipe's UID, so ResObj
    ' resolves to the scenario's stored result here and not to the case lookup fallback.
    Call ResObj.AnalyseResults(Me)
  End Sub

  ''' <summary>
  ''' Counts velocity-type problem categories, not problem ends: each inlet/outlet pair adds at most
  ''' one. For example, ProbMachNo(1) and ProbRhoV2(0) both set with nothing else gives 2. The
  ''' maximum is 5. Choked flow, temperature, slug and AIV flags are not counted here, although
  ''' Violation does check them.
  ''' </summary>
  Public Function CheckVelocityViolations() As Long
    Dim violations = 0
    With ResObj
      If .ProbMachNo(0) Or .ProbMachNo(1) Then violations = violations + 1
      If .ProbNoise Then violations = violations + 1
      If .ProbRhoV2(0) Or .ProbRhoV2(1) Then violations = violations + 1
      If .ProbVelVap(0) Or .ProbVelVap(1) Then violations = violations + 1
      If .ProbVelLiq(0) Or .ProbVelLiq(1) Then violations = violations + 1
    End With
    Return violations
  End Function

#End Region 'Analyse results

#Region "Pipe Size Sync"
  ''' <summary>
  ''' Copies a chosen size record onto this pipe. Diameter and thickness are copied through .Value,
  ''' unlike the constructor, which uses InternalValue. The NonSerialized flag below is then set, so
  ''' it does not survive serialization.
  ''' </summary>
  Public Sub UpdateDataFromPipeSizeInfo(ByVal s As PipeSizeInfo)

    'set Pipe physical properites
    NominalDiameter = s.Nominal
    Schedule = s.Schedule
    InternalDiameter.Value = s.InternalDiameter.Value
    WallThickness.Value = s.Thickness.Value


    Material = s.Material

    ' Declared as Object, so readers of this flag compare it against a boxed Boolean.
    PipeSizeUpdatedForSizingFlag = True

  End Sub
#End Region

#Region "Pipe Size Update for Sizing"
  'Create a flag to ensre that Pipe size is updated only once after sizing calculation.
  ' (Sizing Bug# 252)
  <NonSerialized()>
  Public PipeSizeUpdatedForSizingFlag As Object = False
#End Region 'Pipe Size Update for Sizing

#Region "Properties"
  Public m_Tailpipe As EnumSimVar(Of Common.en_YesNo)
  ''' <summary>
  ''' Read by MassFlowUsed together with the solver's RatedFlowTailPipe setting to choose between
  ''' rated and plain mass flow.
  ''' </summary>
  Public Property Tailpipe() As Common.en_YesNo  'Modified property type for En_YesNo Implementation in Flarenet
    Get
      Return m_Tailpipe.Value
    End Get
    Set(ByVal value As Common.en_YesNo)
      m_Tailpipe.Value = value
    End Set
  End Property

  Public m_Sizeable As EnumSimVar(Of Common.en_YesNo)
  ''' <summary>
  ''' New(pipeName) forces this to Yes, so every pipe built through that constructor starts
  ''' sizeable.
  ''' </summary>
  Public Property Sizeable() As Common.en_YesNo 'Modified property type for En_YesNo Implementation in Flarenet
    Get
      Return m_Sizeable.Value
    End Get
    Set(ByVal value As Common.en_YesNo)
      m_Sizeable.Value = value
    End Set
  End Property

  ''' <summary>
  ''' Sizeable as it was before a sizing run; the design run sets Sizeable back from it at the end.
  ''' </summary>
  <NonSerialized()>
  Public SizeableBuffer As Common.en_YesNo

  Public m_UsePipeClass As EnumSimVar(Of Common.en_YesNo)
  Public Property UsePipeClass() As Common.en_YesNo
    Get
      Return m_UsePipeClass.Value
    End Get
    Set(ByVal value As Common.en_YesNo)
      m_UsePipeClass.Value = value
    End Set
  End Property

  Public m_WallThickness As DoubleSimVar
  ''' <summary>
  ''' Read-only properties such as this one hand out the SimVar itself, so callers change the stored
  ''' value through .Value or .InternalValue instead of replacing the object.
  ''' </summary>
  Public ReadOnly Property WallThickness() As DoubleSimVar
    Get
      Return m_WallThickness
    End Get
  End Property

  Public m_InternalDiameter As DoubleSimVar
  Public ReadOnly Property InternalDiameter() As DoubleSimVar
    Get
      Return m_InternalDiameter
    End Get
  End Property

  Public m_Schedule As StringSimVar
  Public Property Schedule() As String
    Get
      Return m_Schedule.Value
    End Get
    Set(ByVal value As String)
      m_Schedule.Value = value
    End Set
  End Property

  Public m_NominalDiameter As StringSimVar
  Public Property NominalDiameter() As String
    Get
      Return m_NominalDiameter.Value
    End Get
    Set(ByVal value As String)
      ' The value is trimmed before storing, so leading or trailing blanks never reach the stored
      ' nominal size.
      m_NominalDiameter.Value = value.Trim()
    End Set
  End Property

  Public m_ThermalConductivity As DoubleSimVar
  Public ReadOnly Property ThermalConductivity() As DoubleSimVar
    Get
      Return m_ThermalConductivity
    End Get
  End Property

  Public m_Roughness As DoubleSimVar
  Public ReadOnly Property Roughness() As DoubleSimVar
    Get
      Return m_Roughness
    End Get
  End Property

  Public m_Material As EnumSimVar(Of Common.en_Material)
  Public Property Material() As Common.en_Material
    Get
      Return m_Material.Value
    End Get
    Set(ByVal value As Common.en_Material)
      m_Material.Value = value
    End Set
  End Property

  Public m_ElevationChange As DoubleSimVar
  Public ReadOnly Property ElevationChange() As DoubleSimVar
    Get
      Return m_ElevationChange
    End Get
  End Property

  Public m_Length As DoubleSimVar
  Public ReadOnly Property Length() As DoubleSimVar
    Get
      Return m_Length
    End Get
  End Property

  Public m_FittingsLossMultiply As DoubleSimVar
  Public ReadOnly Property FittingsLossMultiply() As DoubleSimVar
    Get
      Return m_FittingsLossMultiply
    End Get
  End Property

  Public m_FittingsLossOffset As DoubleSimVar
  Public ReadOnly Property FittingsLossOffset() As DoubleSimVar
    Get
      Return m_FittingsLossOffset
    End Get
  End Property

  Public m_LengthMultiplier As DoubleSimVar
  Public ReadOnly Property LengthMultiplier() As DoubleSimVar
    Get
      Return m_LengthMultiplier
    End Get
  End Property

  Public m_MultipleElementCalculation As EnumSimVar(Of Common.en_YesNo)
  Public Property MultipleElementCalculation() As Common.en_YesNo
    Get
      Return m_MultipleElementCalculation.Value
    End Get
    Set(ByVal value As Common.en_YesNo)
      m_MultipleElementCalculation.Value = value
    End Set
  End Property

  Public m_Emissivity As DoubleSimVar
  Public ReadOnly Property Emissivity() As DoubleSimVar
    Get
      Return m_Emissivity
    End Get
  End Property

  Public m_ExternalRadiativeHTC As EnumSimVar(Of Common.en_YesNo)
  Public Property ExternalRadiativeHTC() As Common.en_YesNo
    Get
      Return m_ExternalRadiativeHTC.Value
    End Get
    Set(ByVal value As Common.en_YesNo)
      m_ExternalRadiativeHTC.Value = value
    End Set
  End Property

  Public m_HeatTransferEnabled As EnumSimVar(Of Common.en_YesNo)
  Public Property HeatTransferEnabled() As Common.en_YesNo
    Get
      Return m_HeatTransferEnabled.Value
    End Get
    Set(ByVal value As Common.en_YesNo)
      ' Any value other than Yes is stored as No. This keeps the stored flag to the two values
      ' that GetHeatTransferEnabled and FixUpInconsistentPresDropMEthod test.
      If value = en_YesNo.Yes Then
        m_HeatTransferEnabled.Value = Common.en_YesNo.Yes
      Else
        m_HeatTransferEnabled.Value = Common.en_YesNo.No
      End If
    End Set
  End Property

  Public m_WindVelocity As DoubleSimVar
  Public ReadOnly Property WindVelocity() As DoubleSimVar
    Get
      Return m_WindVelocity
    End Get
  End Property

  Public m_Temperature As DoubleSimVar
  Public ReadOnly Property Temperature() As DoubleSimVar
    Get
      Return m_Temperature
    End Get
  End Property

  Private m_InsulationThermalConductivity As DoubleSimVar
  ''' <summary>
  ''' Unlike the read-only SimVar properties, this setter replaces the whole SimVar object, so any
  ''' reference held elsewhere to the previous object stops tracking this pipe.
  ''' </summary>
  Public Property InsulationThermalConductivity() As DoubleSimVar
    Get
      Return m_InsulationThermalConductivity
    End Get
    Set(ByVal value As DoubleSimVar)
      m_InsulationThermalConductivity = value
    End Set
  End Property

  Public m_Thickness As DoubleSimVar
  Public ReadOnly Property Thickness() As DoubleSimVar
    Get
      Return m_Thickness
    End Get
  End Property

  Public m_InsulationName As StringSimVar
  Public Property InsulationName() As String
    Get
      Return m_InsulationName.Value
    End Get
    Set(ByVal value As String)
      m_InsulationName.Value = value
    End Set
  End Property


  Public m_Duty As DoubleSimVar
  ''' <summary>
  ''' Duty and OutletTemperatureSpecification form the HeatDuty coupled pair in CoupledProperties,
  ''' and Validate requires exactly one of them to be given. The setter swaps the SimVar object, as
  ''' InsulationThermalConductivity does.
  ''' </summary>
  Public Property Duty() As DoubleSimVar
    Get
      Return m_Duty
    End Get
    Set(ByVal value As DoubleSimVar)
      m_Duty = value
    End Set
  End Property

  Public m_OutletTemperatureSpecification As DoubleSimVar
  Public Property OutletTemperatureSpecification() As DoubleSimVar
    Get
      Return m_OutletTemperatureSpecification
    End Get
    Set(ByVal value As DoubleSimVar)
      m_OutletTemperatureSpecification = value
    End Set
  End Property

  Public m_DampingFactor As DoubleSimVar
  Public ReadOnly Property DampingFactor() As DoubleSimVar
    Get
      Return m_DampingFactor
    End Get
  End Property


  Public m_VLEMethod As EnumSimVar(Of Common.en_VLEMethod)

  Public Property VLEMethod() As Common.en_VLEMethod
    Get
      Return m_VLEMethod.Value
    End Get
    Set(ByVal value As Common.en_VLEMethod)
      m_VLEMethod.Value = value
    End Set
  End Property

  Public m_StaticHeadContribution As EnumSimVar(Of Common.en_HeadTerm)
  Public Property StaticHeadContribution() As Common.en_HeadTerm
    Get
      Return m_StaticHeadContribution.Value
    End Get
    Set(ByVal value As Common.en_HeadTerm)
      m_StaticHeadContribution.Value = value
    End Set
  End Property

  Public m_FrictionFactorMethod As EnumSimVar(Of Common.en_FrictionFactor)
  Public Property FrictionFactorMethod() As Common.en_FrictionFactor
    Get
      Return m_FrictionFactorMethod.Value
    End Get
    Set(ByVal value As Common.en_FrictionFactor)
      m_FrictionFactorMethod.Value = value
    End Set
  End Property

  Public m_HoldUpCorrForBBPresDrop As EnumSimVar(Of Common.en_BBLiquidHoldup)
  Public Property HoldUpCorrForBBPresDrop() As Common.en_BBLiquidHoldup
    Get
      Return m_HoldUpCorrForBBPresDrop.Value
    End Get
    Set(ByVal value As Common.en_BBLiquidHoldup)
      m_HoldUpCorrForBBPresDrop.Value = value
    End Set
  End Property


  Public m_Elements As IntegerSimVar
  Public ReadOnly Property Elements() As IntegerSimVar
    Get
      Return m_Elements
    End Get
  End Property


  Public m_VerticalPipes As EnumSimVar(Of Common.en_VerticalPressureMethod)
  Public Property VerticalPipes() As Common.en_VerticalPressureMethod
    Get
      Return m_VerticalPipes.Value
    End Get
    Set(ByVal value As Common.en_VerticalPressureMethod)
      m_VerticalPipes.Value = value
    End Set
  End Property

  Public m_InclinedPipes As EnumSimVar(Of Common.en_InclinedPressureMethod)
  Public Property InclinedPipes() As Common.en_InclinedPressureMethod
    Get
      Return m_InclinedPipes.Value
    End Get
    Set(ByVal value As Common.en_InclinedPressureMethod)
      m_InclinedPipes.Value = value
    End Set
  End Property

  Public m_HorizontalPipes As EnumSimVar(Of Common.en_HorizontalPressureMethod)
  Public Property HorizontalPipes() As Common.en_HorizontalPressureMethod
    Get
      Return m_HorizontalPipes.Value
    End Get
    Set(ByVal value As Common.en_HorizontalPressureMethod)
      m_HorizontalPipes.Value = value
    End Set
  End Property

  ''' <summary>
  ''' Owned list of the pipe's fittings. CopyFrom and RecallFixUp rebuild it from clones made with
  ''' this pipe as their parent, and serialization and XML import/export carry it separately from
  ''' the SimVars.
  ''' </summary>
  Private m_Fittings As New List(Of Fitting)

  Public Overloads Property Fittings(ByVal index As Integer) As Fitting
    Get
      ' An index outside 0 to Count-1 returns Nothing instead of throwing. For example, index 3 on
      ' a pipe with three fittings gives Nothing.
      If ((index >= 0) AndAlso (index < m_Fittings.Count)) Then
        Return m_Fittings.Item(index)
      Else
        Return Nothing
      End If
    End Get
    Set(ByVal value As Fitting)
      ' An out-of-range index on set is ignored without error, so the list never grows through
      ' this indexer.
      If (((index >= 0) _
                  And (index < m_Fittings.Count))) Then
        m_Fittings.Item(index) = value
      End If
    End Set
  End Property

  <Excluded()>
  Public Overloads ReadOnly Property Fittings() As List(Of Fitting)
    Get
      Return m_Fittings
    End Get
  End Property

  <Excluded()>
  Public ReadOnly Property ResObj() As Result
    Get
      ' Prefers the result that the current scenario stores under this pipe's UID. Otherwise it
      ' returns Nothing when there is no scenario, or looks the result up on the current case by
      ' scenario name and pipe name.
      Dim currentScenario As Scenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
      If ((Not (currentScenario) Is Nothing) _
                  AndAlso currentScenario.ResultIDs.Contains(Me.UID)) Then
        Return currentScenario.GetResult(Me.UID)
      Else
        If currentScenario Is Nothing Then Return Nothing
        Return FlarenetApplication.Instance.CurrentCase(currentScenario.Name, Me.Name)
      End If
    End Get
  End Property

  <Excluded()>
  Public ReadOnly Property ScenarioInputs() As ScenarioInputData
    Get
      ' With no stored inputs for this UID, a fresh ScenarioInputData is built on each call, using
      ' an empty scenario name when no scenario is current. Changes to that object are therefore
      ' not kept by the scenario.
      Dim currentScenario As Scenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
      If ((Not (currentScenario) Is Nothing) _
                  AndAlso currentScenario.ScenarioInputIDs.Contains(Me.UID)) Then
        Return currentScenario.GetScenarioInputs(Me.UID)
      Else
        Return New ScenarioInputData(If(currentScenario Is Nothing, String.Empty, currentScenario.Name), Me.Name)
      End If
    End Get
  End Property

  Public m_ExternalMedium As EnumSimVar(Of Common.en_ExternalMedium)
  Public Property ExternalMedium() As Common.en_ExternalMedium
    Get
      Return m_ExternalMedium.Value
    End Get
    Set(ByVal value As Common.en_ExternalMedium)
      m_ExternalMedium.Value = value
    End Set
  End Property

  Public ReadOnly Property RoughnessForFitting() As DoubleSimVar
    Get
      ' The solver decides which roughness fittings use: this pipe's own roughness when
      ' UsePipeRoughnessForFitting is Yes, otherwise the solver-wide fitting roughness.
      If (FlarenetApplication.Instance.GetSolver().UsePipeRoughnessForFitting = Common.en_YesNo.Yes) Then
        Return m_Roughness
      Else
        Return FlarenetApplication.Instance.GetSolver().RoughnessForFitting
      End If

    End Get
  End Property

  Public m_Klocked As BooleanSimVar
  Public Property Klocked() As Boolean
    Get
      Return m_Klocked.Value
    End Get
    Set(ByVal value As Boolean)
      m_Klocked.Value = value
    End Set
  End Property

  Public m_Kusing As IntegerSimVar
  Public Property Kusing() As Integer
    Get
      Return m_Kusing.Value
    End Get
    Set(ByVal value As Integer)
      m_Kusing.Value = value
    End Set
  End Property

  Public m_CalcStatus As IntegerSimVar
  Public Property CalcStatus() As Integer
    Get
      Return m_CalcStatus.Value
    End Get
    Set(ByVal value As Integer)
      m_CalcStatus.Value = value
    End Set
  End Property

  Public ReadOnly Property FittingCount() As Integer
    Get
      Return m_Fittings.Count
    End Get
  End Property

  Public ReadOnly Property PhysicalLength() As Double
    Get
      Dim lengthMult As Double
      ' The effective length is Length times a multiplier. The multiplier is the pipe's own unless
      ' it holds the -32767.0 marker, in which case the solver's is used. Example: Length 100 with
      ' the marker and a solver multiplier of 1.2 gives 120.
      Dim pipeLength = Length.Value

      If (LengthMultiplier.Value <> -32767.0) Then
        lengthMult = LengthMultiplier.Value
      Else
        lengthMult = FlarenetApplication.Instance.GetSolver().LengthMultiplier
      End If

      Return pipeLength * lengthMult
    End Get
  End Property

  '  ...It's read only currently !
  <Excluded()>
  Public ReadOnly Property MassFlowUsed() As DoubleSimVar
    Get
      ' Tailpipe is combined with the solver's RatedFlowTailPipe setting through And. When the
      ' combination is true, the result's rated flow is reported, otherwise the plain mass flow.
      If (Tailpipe And FlarenetApplication.Instance.GetSolver().RatedFlowTailPipe) Then
        Return ResObj.RatedFlow
      Else
        Return ResObj.MassFlow
      End If

    End Get
  End Property

  Public m_HasAIVFailurePoints As BooleanSimVar
  Public Property HasAIVFailurePoints() As Boolean
    Get
      Return m_HasAIVFailurePoints.Value
    End Get
    Set(ByVal value As Boolean)
      m_HasAIVFailurePoints.Value = value
    End Set
  End Property

  Public m_HasAIVBranchConnection As BooleanSimVar
  Public Property HasAIVBranchConnection() As Boolean
    Get
      Return m_HasAIVBranchConnection.Value
    End Get
    Set(ByVal value As Boolean)
      m_HasAIVBranchConnection.Value = value
    End Set
  End Property

  Public m_AIVBranchNominalDiameter As StringSimVar
  Public Property AIVBranchNominalDiameter() As String
    Get
      Return m_AIVBranchNominalDiameter.Value
    End Get
    Set(ByVal value As String)
      m_AIVBranchNominalDiameter.Value = value.Trim()
    End Set
  End Property

  Public m_AIVBranchDiameter As DoubleSimVar
  Public ReadOnly Property AIVBranchDiameter() As DoubleSimVar
    Get
      Return m_AIVBranchDiameter
    End Get
  End Property

  Public m_HasAIVSmallBoreConnection As BooleanSimVar
  Public Property HasAIVSmallBoreConnection() As Boolean
    Get
      Return m_HasAIVSmallBoreConnection.Value
    End Get
    Set(ByVal value As Boolean)
      m_HasAIVSmallBoreConnection.Value = value
    End Set
  End Property

  Public m_HasAIVWeldOLet As BooleanSimVar
  Public Property HasAIVWeldOLet() As Boolean
    Get
      Return m_HasAIVWeldOLet.Value
    End Get
    Set(ByVal value As Boolean)
      m_HasAIVWeldOLet.Value = value
    End Set
  End Property

  Public m_HasAIVDuplexMatl As BooleanSimVar
  Public Property HasAIVDuplexMatl() As Boolean
    Get
      Return m_HasAIVDuplexMatl.Value
    End Get
    Set(ByVal value As Boolean)
      m_HasAIVDuplexMatl.Value = value
    End Set
  End Property

  Public m_OverrideStdAttenuation As BooleanSimVar
  Public Property OverrideStdAttenuation() As Boolean
    Get
      Return m_OverrideStdAttenuation.Value
    End Get
    Set(ByVal value As Boolean)
      m_OverrideStdAttenuation.Value = value
    End Set
  End Property

  Public m_CustomAIVAttenuation As DoubleSimVar
  Public Property CustomAIVAttenuation() As Double
    Get
      ' While OverrideStdAttenuation is off, the getter reports the -32767.0 marker even if a
      ' custom value is stored. The stored value is kept and reappears when the override is
      ' switched back on.
      If (OverrideStdAttenuation) Then
        Return m_CustomAIVAttenuation.Value
      Else
        Return -32767.0
      End If
    End Get
    Set(ByVal value As Double)
      m_CustomAIVAttenuation.Value = value
    End Set
  End Property

  Public m_MaxMetalTemperature As DoubleSimVar
  Public ReadOnly Property MaxMetalTemperature() As DoubleSimVar
    Get
      Return m_MaxMetalTemperature
    End Get
  End Property

  Public m_MinMetalTemperature As DoubleSimVar
  Public ReadOnly Property MinMetalTemperature() As DoubleSimVar
    Get
      Return m_MinMetalTemperature
    End Get
  End Property
#End Region

#Region " Constructors and Destructors "
  ''' <summary>
  ''' Adds nothing of its own. New(pipeName) relies on the SimVar fields already existing when it
  ''' assigns through them.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Builds a new pipe from user preferences and the current case's pipe-size tables, so an open
  ''' case with preferences must be available.
  ''' </summary>
  Public Sub New(ByVal pipeName As String)
    Me.New() 'Called default constructor
    Name = pipeName
    Tailpipe = en_YesNo.No
    Ignore = False
    Dim localPreference As Preference = FlarenetApplication.Instance.GetPreferences()
    Material = localPreference.DefaultMaterial
    ' Carbon steel takes the carbon-steel defaults. Every other material takes the stainless
    ' defaults for roughness and thermal conductivity.
    If (Material = en_Material.CarbonSteel) Then
      m_Roughness.InternalValue = localPreference.DefaultCsRoughness.InternalValue
      ThermalConductivity.InternalValue = localPreference.DefaultCsThermalConductivity.InternalValue
    Else
      Roughness.InternalValue = localPreference.DefaultSsRoughness.InternalValue
      ThermalConductivity.InternalValue = localPreference.DefaultSsThermalConductivity.InternalValue
    End If

    ' Length and elevation change both start at 0, which Orientation classifies as horizontal and
    ' CalculateNoise treats as no noise.
    m_Length.InternalValue = 0.0
    m_ElevationChange.InternalValue = 0.0

    m_Sizeable.CopyValue(CObj(en_YesNo.Yes), en_Units.Metric) 'Patch for Sizeable taking number from XMLDefinition

    ' A DefaultUseClass of 0 picks the size from the full size table. Any other value turns
    ' UsePipeClass on and picks from the pipe class list instead.
    If FlarenetApplication.Instance.GetPreferences().DefaultUseClass = 0 Then

      UsePipeClass = en_YesNo.No
      Dim PipeSizes = FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.FindAll(Function(p As PipeSizeInfo) p IsNot Nothing AndAlso p.Material = Material)

      ' For carbon steel the preferred size is nominal "12 inch", schedule "40". For any other
      ' material it is "12 inch", schedule "40S".
      Dim defaultPipeSize = PipeSizes.Find(Function(p As PipeSizeInfo) p.Nominal = "12 inch" And p.Schedule = If(Material = en_Material.CarbonSteel, "40", "40S"))

      ' If the preferred size is absent, the first table entry of the same material is used.
      If defaultPipeSize Is Nothing Then
        defaultPipeSize = FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.Find(Function(p As PipeSizeInfo) p IsNot Nothing AndAlso p.Material = Material)
      End If

      ' When no entry of the material exists at all, diameter, thickness, nominal and schedule
      ' keep their SimVar defaults.
      If Not defaultPipeSize Is Nothing Then
        Me.NominalDiameter = defaultPipeSize.Nominal
        Me.Schedule = defaultPipeSize.Schedule
        Me.InternalDiameter.InternalValue = defaultPipeSize.InternalDiameter.InternalValue
        Me.WallThickness.InternalValue = defaultPipeSize.Thickness.InternalValue
      End If
    Else
      UsePipeClass = en_YesNo.Yes
      Dim mylist = FlarenetApplication.Instance.CurrentCase.PipeSizes.PipeClassList.Values
      ' The first class entry of the material is taken after sorting on the Nominal text. The
      ' order is textual, so "10 inch" sorts before "2 inch".
      Dim result = (From p In mylist
                    Where (p IsNot Nothing) AndAlso (p.Material = Material)).OrderBy(Function(p) p.Nominal).FirstOrDefault()

      If Not (result Is Nothing) Then
        NominalDiameter = result.Nominal
        Schedule = result.Schedule
        InternalDiameter.InternalValue = result.InternalDiameter.InternalValue
        WallThickness.InternalValue = result.Thickness.InternalValue
      End If
    End If


    ' The -32767.0 marker stored here makes PhysicalLength use the solver's length multiplier
    ' until a pipe-specific one is entered.
    m_LengthMultiplier.CopyValue(-32767.0, en_Units.Metric) 'Patch to ensure value of LengthMultiplier

    m_FittingsLossMultiply.InternalValue = 0.0
    m_FittingsLossOffset.InternalValue = 0.0

    ' Heat transfer and external radiation start off, so GetHeatTransferEnabled and
    ' GetExternalRadiation return False for a new pipe whatever the solver settings are.
    m_HeatTransferEnabled.CopyValue(False, en_Units.Metric)
    m_ExternalRadiativeHTC.CopyValue(False, en_Units.Metric)  'Patch for ExternalRadiativeHTC taking value from XMLDefinition
    m_Emissivity.InternalValue = 1.0

    m_InsulationName.CopyValue("Glass Fibre", en_Units.Metric) 'Patch for InsulationName taking value from XMLDefinition

    ' Insulation starts with zero thickness, and zero duty is set alongside it.
    m_InsulationThermalConductivity.InternalValue = 0.04
    m_Thickness.InternalValue = 0.0
    m_Duty.InternalValue = 0.0
    m_VLEMethod.CopyValue(en_VLEMethod.ModelDefault, en_Units.Metric) 'Patch for VLEMethod taking value from XMLDefinition

    ' All three orientation methods start at ModelDefault, so ShouldDisableHTX judges a new pipe
    ' only by the solver's options.
    m_HorizontalPipes.CopyValue(en_HorizontalPressureMethod.ModelDefault, en_Units.Metric)
    m_InclinedPipes.CopyValue(en_InclinedPressureMethod.ModelDefault, en_Units.Metric)
    m_VerticalPipes.CopyValue(en_VerticalPressureMethod.ModelDefault, en_Units.Metric)

    m_Elements.CopyValue(-32767.0, en_Units.Metric) 'Patch to ensure value of Elements

    m_FrictionFactorMethod.CopyValue(en_FrictionFactor.ModelDefault, en_Units.Metric) 'Patch for FrictionFactorMethod taking value from XMLDefinition

  End Sub
#End Region

#Region "Create Variables"

  ''' <summary>
  ''' Creates every SimVar that the properties wrap. Each gets a name, a starting value (mostly the
  ''' -32767.0 marker) and, for numbers, a unit category. The base variables are created first by
  ''' the MyBase call.
  ''' </summary>
  Protected Overrides Sub InitializeSimVars()
    MyBase.InitializeSimVars()

    m_Tailpipe = CreateSimVar(Of Common.en_YesNo)("Tailpipe", -32767.0)
    m_Sizeable = CreateSimVar(Of Common.en_YesNo)("Sizeable", -32767.0)
    m_UsePipeClass = CreateSimVar(Of Common.en_YesNo)("UsePipeClass", -32767.0)
    m_WallThickness = CreateSimVar(Of Double)("WallThickness", -32767.0, Common.en_UnitEnum.SmallLength)
    m_InternalDiameter = CreateSimVar(Of Double)("InternalDiameter", -32767.0, Common.en_UnitEnum.SmallLength)
    m_Schedule = CreateSimVar(Of String)("Schedule", String.Empty)
    m_NominalDiameter = CreateSimVar(Of String)("NominalDiameter", String.Empty)
    m_ThermalConductivity = CreateSimVar(Of Double)("ThermalConductivity", -32767.0, Common.en_UnitEnum.Conductivity)
    m_Roughness = CreateSimVar(Of Double)("Roughness", -32767.0, Common.en_UnitEnum.SmallLength)
    m_Material = CreateSimVar(Of Common.en_Material)("Material", -32767.0)
    m_ElevationChange = CreateSimVar(Of Double)("ElevationChange", -32767.0, Common.en_UnitEnum.Length)
    m_Length = CreateSimVar(Of Double)("Length", -32767.0, Common.en_UnitEnum.Length)
    m_FittingsLossMultiply = CreateSimVar(Of Double)("FittingsLossMultiply", -32767.0, Common.en_UnitEnum.NotSpecified)
    m_FittingsLossOffset = CreateSimVar(Of Double)("FittingsLossOffset", -32767.0, Common.en_UnitEnum.NotSpecified)
    m_LengthMultiplier = CreateSimVar(Of Double)("LengthMultiplier", -32767.0, Common.en_UnitEnum.NotSpecified, True)
    m_MultipleElementCalculation = CreateSimVar(Of Common.en_YesNo)("MultipleElementCalculation", -32767.0)
    m_Emissivity = CreateSimVar(Of Double)("Emissivity", -32767.0, Common.en_UnitEnum.NotSpecified)
    m_ExternalRadiativeHTC = CreateSimVar(Of Common.en_YesNo)("ExternalRadiativeHTC", -32767.0)
    m_HeatTransferEnabled = CreateSimVar(Of Common.en_YesNo)("HeatTransferEnabled", -32767.0)
    m_WindVelocity = CreateSimVar(Of Double)("WindVelocity", -32767.0, Common.en_UnitEnum.Velocity, True)
    m_Temperature = CreateSimVar(Of Double)("Temperature", -32767.0, Common.en_UnitEnum.Temperature, True)
    m_InsulationThermalConductivity = CreateSimVar(Of Double)("InsulationThermalConductivity", -32767.0, Common.en_UnitEnum.Conductivity)
    m_Thickness = CreateSimVar(Of Double)("Thickness", -32767.0, Common.en_UnitEnum.SmallLength)
    ' Variables created with a FlagPackage pass explicit flags to CreateSimVar. The meaning of
    ' those flags is left to that method.
    m_InsulationName = CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, ""), "InsulationName", String.Empty)
    m_Duty = CreateSimVar(Of Double)("Duty", -32767.0, Common.en_UnitEnum.Enthalpy)
    m_OutletTemperatureSpecification = CreateSimVar(Of Double)("OutletTemperatureSpecification", -32767.0, Common.en_UnitEnum.Temperature)
    m_DampingFactor = CreateSimVar(Of Double)("DampingFactor", -32767.0, Common.en_UnitEnum.NotSpecified, True)
    m_VLEMethod = CreateSimVar(Of Common.en_VLEMethod)("VLEMethod", -32767.0)
    m_StaticHeadContribution = CreateSimVar(Of Common.en_HeadTerm)("StaticHeadContribution", -32767.0)
    m_FrictionFactorMethod = CreateSimVar(Of Common.en_FrictionFactor)("FrictionFactorMethod", -32767.0)
    ' This call passes ModelDefault as well as the marker, unlike the other enum variables, which
    ' pass only the marker.
    m_HoldUpCorrForBBPresDrop = CreateSimVar(Of Common.en_BBLiquidHoldup)("HoldUpCorrForBBPresDrop", en_BBLiquidHoldup.ModelDefault, -32767.0)
    m_Elements = CreateSimVar(Of Integer)("Elements", -32767.0, True)
    m_VerticalPipes = CreateSimVar(Of Common.en_VerticalPressureMethod)("VerticalPipes", -32767.0)
    m_InclinedPipes = CreateSimVar(Of Common.en_InclinedPressureMethod)("InclinedPipes", -32767.0)
    m_HorizontalPipes = CreateSimVar(Of Common.en_HorizontalPressureMethod)("HorizontalPipes", -32767.0)
    m_ExternalMedium = CreateSimVar(Of Common.en_ExternalMedium)(New FlagPackage(True, True, True, True, False, ""), "ExternalMedium", -32767.0)
    m_Klocked = CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False, ""), "Klocked", False)
    m_Kusing = CreateSimVar(Of Integer)(New FlagPackage(True, True, True, True, False, ""), "Kusing", -32767.0)
    m_CalcStatus = CreateSimVar(Of Integer)(New FlagPackage(True, True, True, True, False, ""), "CalcStatus", -32767.0)
    m_LimitReached = CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False, ""), "LimitReached", False)
    m_HasAIVFailurePoints = CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False, ""), "HasAIVFailurePoints", True)
    m_HasAIVBranchConnection = CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False, ""), "HasAIVBranchConnection", False)
    m_AIVBranchNominalDiameter = CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, ""), "AIVBranchNominalDiameter", String.Empty)
    m_AIVBranchDiameter = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "AIVBranchDiameter", -32767.0)
    m_HasAIVSmallBoreConnection = CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False, ""), "HasAIVSmallBoreConnection", False)
    m_HasAIVWeldOLet = CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False, ""), "HasAIVWeldOLet", False)
    m_HasAIVDuplexMatl = CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False, ""), "HasAIVDuplexMatl", False)
    m_MaxMetalTemperature = CreateSimVar(Of Double)("MaxMetalTemperature", -32767.0, Common.en_UnitEnum.Temperature)
    m_MinMetalTemperature = CreateSimVar(Of Double)("MinMetalTemperature", -32767.0, Common.en_UnitEnum.Temperature)
    ' These two are registered under names that differ from their property names:
    ' HasCustomAttenuation and CustomAttenuation. Anything that looks them up by SimVar name must
    ' use those strings.
    m_OverrideStdAttenuation = CreateSimVar(Of Boolean)("HasCustomAttenuation", False)
    m_CustomAIVAttenuation = CreateSimVar(Of Double)("CustomAttenuation", -32767.0, Common.en_UnitEnum.Noise)
  End Sub

#End Region

#Region "Connection"
  ''' <summary>
  ''' Names the two ends: start point is upstream, end point is downstream. Any other position gets
  ''' an empty string.
  ''' </summary>
  Public Overrides Function GetConnectionPositionName(ByVal position As ConnectionPosition) As String
    If position = ConnectionPosition.AtEndPoint Then
      Return Resources.Downstream
    ElseIf position = ConnectionPosition.AtStartPoint Then
      Return Resources.Upstream
    End If

    Return ""
  End Function

  Public Overrides ReadOnly Property MaxConnectionCount() As Integer
    Get
      Return 2
    End Get
  End Property

  ''' <summary>
  ''' Only the start and end points exist for a pipe, which matches the connection count of 2 above.
  ''' </summary>
  Protected Overrides Function IsPositionExists(ByVal position As ConnectionPosition) As Boolean
    If position = ConnectionPosition.AtStartPoint OrElse _
        position = ConnectionPosition.AtEndPoint Then
      Return True
    End If

    Return False
  End Function

#End Region

  ''' <summary>
  ''' Classifies the pipe by elevation change against length. Examples: zero elevation is
  ''' horizontal; elevation 5 on length 10 is inclined; elevation 10 or -12 on length 10 is
  ''' vertical.
  ''' </summary>
  Friend Function Orientation() As en_Orientation
    If ElevationChange.Value = 0.0 Then
      Return en_Orientation.Horizontal
    Else
      ' The absolute value is used, so rising and falling pipes classify alike. An elevation equal
      ' to the length falls through to Vertical.
      If (Math.Abs(ElevationChange.Value) > 0.0 And Math.Abs(ElevationChange.Value) < Length.Value) Then
        Return en_Orientation.Inclined
      Else
        Return en_Orientation.Vertical
      End If
    End If
  End Function

  ''' <summary>
  ''' The pipe's own element count wins unless it is empty, in which case the solver's count is
  ''' used.
  ''' </summary>
  Friend Function GetElements() As Integer
    If (IsEmpty(Elements.Value)) Then
      Return FlarenetApplication.Instance.GetSolver().Elements
    Else
      Return Elements.Value
    End If
  End Function

  ''' <summary>
  ''' Ambient temperature and wind speed follow the same pattern: the pipe's value, or the solver's
  ''' when the pipe holds the -32767.0 marker.
  ''' </summary>
  Friend Function GetAmbientTemperature() As Double
    If (Temperature.Value = -32767.0) Then
      Return FlarenetApplication.Instance.GetSolver().AmbientTemperature.Value
    Else
      Return Temperature.Value
    End If
  End Function

  Friend Function GetExtMediumVelocity() As Double
    If (WindVelocity.Value = -32767.0) Then
      Return FlarenetApplication.Instance.GetSolver().WindSpeed.Value
    Else
      Return WindVelocity.Value
    End If
  End Function


  ''' <summary>
  ''' True only when both the solver-wide HeatTransfer switch and this pipe's own flag are on.
  ''' Either one being off disables heat transfer for the pipe.
  ''' </summary>
  Friend Function GetHeatTransferEnabled() As Boolean
    If (FlarenetApplication.Instance.GetSolver().HeatTransfer) _
            And (HeatTransferEnabled = en_YesNo.Yes) Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' External radiation follows the same two-switch rule: solver ExternalRadiation and the pipe's
  ''' ExternalRadiativeHTC must both be on.
  ''' </summary>
  Friend Function GetExternalRadiation() As Boolean
    If (FlarenetApplication.Instance.GetSolver().ExternalRadiation) _
            And (ExternalRadiativeHTC = en_YesNo.Yes) Then
      Return True
    Else
      Return False
    End If
  End Function

#Region "Noise"

  ''' <summary>
  ''' Estimates a noise level from the result's Mach numbers, pressures, velocities and pressure
  ''' drop, and writes it to ResObj.Noise. Inputs are scaled by c_Feet and c_PsiaToStdAtm before
  ''' use.
  ''' </summary>
  Private Sub CalculateNoise()
    Dim c_Feet As Double = 3.2808
    Dim c_PsiaToStdAtm As Double = 14.5037626
    Dim PipeInsideDia As Double
    Dim pipeInsideArea As Double
    Dim k As Double
    Dim Pr As Double
    Dim M0 As Double
    Dim velocity As Double
    Dim dP As Double
    Dim pipeLength As Double
    Dim powerLevel As Double
    Dim D0 As Double
    Dim Lambda As Double
    Dim Dt As Double
    Dim Pow As Double
    Dim x As Double
    Dim noise As Double

    ' A zero length, zero equivalent length, or a zero or marker pressure drop each set noise to 0
    ' and stop. This keeps later steps from dividing by zero or taking logs of zero.
    If (Length.Value = 0.0) Then
      ResObj.Noise.Value = 0.0
      Exit Sub
    End If
    If (ResObj.Equivlength.Value = 0.0) Then
      ResObj.Noise.Value = 0.0
      Exit Sub
    End If
    If (ResObj.dP = 0.0) Then
      ResObj.Noise.Value = 0.0
      Exit Sub
    ElseIf (ResObj.dP = -32767.0) Then
      ResObj.Noise.Value = 0.0
      Exit Sub
    End If

    ' M0 is the mean of the inlet and outlet non-rated Mach numbers.
    M0 = 0.5 * (ResObj.MachNoNonRated(0).Value + ResObj.MachNoNonRated(1).Value)
    ' The larger end pressure is always divided by the smaller, so Pr is at least 1. For example,
    ' 300 and 200 give 1.5 whichever end is upstream.
    If (ResObj.PresProp(0).Value > ResObj.PresProp(1).Value) Then
      Pr = ResObj.PresProp(0).Value / ResObj.PresProp(1).Value
    Else
      Pr = ResObj.PresProp(1).Value / ResObj.PresProp(0).Value
    End If
    ' exp(4.9986 ln M0 - 9.5388) equals M0 raised to 4.9986, times exp(-9.5388). The factor
    ' therefore grows steeply with the mean Mach number.
    k = Pr * Math.Exp(4.9986 * Math.Log(M0) - 9.5388)

    velocity = 0.5 * (ResObj.VelocityNonRated(0).Value + ResObj.VelocityNonRated(1).Value) * c_Feet
    pipeLength = (ResObj.Equivlength.Value) * c_Feet
    ' The sign of the pressure drop is dropped, so flow direction does not change the result.
    dP = Math.Abs(ResObj.dP * c_PsiaToStdAtm * 144.0)
    ' InternalDiameter is taken as millimetres here. It is scaled to metres and then by c_Feet
    ' before the flow area is formed.
    PipeInsideDia = InternalDiameter.Value * 0.001 '  mm to m
    PipeInsideDia *= c_Feet

    pipeInsideArea = Math.PI * 0.25 * PipeInsideDia * PipeInsideDia

    ' The power term is proportional to pressure drop per unit equivalent length, times flow area,
    ' times mean velocity.
    powerLevel = (1.36 * (dP / pipeLength) * pipeInsideArea * velocity) 'Assume acoustic decay rate for SI units
    D0 = 0.486 * WallThickness.Value * c_Feet

    ' Lambda is subtracted from the level below. It is computed only for positive D0 and floored
    ' at 0. For example, D0*Dt = 1000 gives 17*3 - 36 = 15, while D0*Dt = 100 gives -2, which
    ' becomes 0.
    If D0 > 0.0 Then
      Dt = 0.5 * velocity / PipeInsideDia
      Lambda = 17.0 * Math.Log10(D0 * Dt) - 36.0
    Else
      Lambda = 0.0
    End If

    If Lambda < 0.0 Then
      Lambda = 0.0
    End If

    x = Length.Value * c_Feet
    ' The level is 10 log10 of a product that scales with k, the power term and the physical
    ' length x. Negative results are clamped to 0, so the stored noise is never below zero.
    Pow = 10.0 * Math.Log10(1.0e13 * k * powerLevel * x / (4.0 * Math.PI * c_Feet * c_Feet)) - Lambda
    If Pow < 0.0 Then
      Pow = 0.0
    End If
    noise = Pow

    ResObj.Noise.Value = noise
  End Sub

  Private Sub CalculateSlug()
    ResObj.CalculateSlug()
  End Sub

  ''' <summary>
  ''' Runs only when the current scenario holds a result for this pipe. Noise is always recomputed;
  ''' the slug check on the result runs only when the solver's WarnSlugForSizing is set.
  ''' </summary>
  Friend Sub CalculateSecondaryVariables()
    If Not HasResult() Then
      Exit Sub
    End If
    Call CalculateNoise()
    If FlarenetApplication.Instance.CurrentCase.CurrentSolver.WarnSlugForSizing Then
      Call CalculateSlug()
    End If
  End Sub
#End Region 'Noise

  ''' <summary>
  ''' True as soon as any listed problem flag on the result is set, checked end by end for inlet (0)
  ''' and outlet (1). The order of the checks does not affect the answer, only which test returns
  ''' first.
  ''' </summary>
  Public Overrides Function Violation() As Boolean
    With ResObj
      If .ProbChoked(0) OrElse .ProbChoked(1) OrElse .ProbMachNo(0) OrElse .ProbMachNo(1) Then
        Return True
      ElseIf .ProbTemp(0) OrElse .ProbTemp(1) Then
        Return True
      ElseIf .ProbNoise Then
        Return True
      ElseIf .ProbRhoV2(0) OrElse .ProbRhoV2(1) Then
        Return True
      ElseIf .ProbVelVap(0) OrElse .ProbVelVap(1) Then
        Return True
      ElseIf .ProbVelLiq(0) OrElse .ProbVelLiq(1) Then
        Return True
      ElseIf .ProbSlugs Then
        Return True
      ' Any AIV screening outcome other than NotTested or ScreeningConcernNoPtOfFailure counts as
      ' a violation. ScreeningConcernNoPtOfFailure is reported by Warning instead.
      ElseIf .ProbAIV <> en_ScreeningResult.NotTested AndAlso .ProbAIV <> en_ScreeningResult.ScreeningConcernNoPtOfFailure Then
        Return True
      ElseIf .ProbSourcePres Then
        Return True
      End If
    End With
    Return False
  End Function

  Public Overrides Function Warning() As Boolean
    ' An AIV concern without a point of failure is always a warning here. Otherwise the base class
    ' decides.
    If ResObj.ProbAIV = en_ScreeningResult.ScreeningConcernNoPtOfFailure Then
      Return True
    Else
      Return MyBase.Warning()
    End If
  End Function

  ''' <summary>
  ''' Same test as the first branch of ResObj: a scenario is current and lists this pipe's UID among
  ''' its results.
  ''' </summary>
  Public Function HasResult() As Boolean
    Dim currentScenario As Scenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
    If ((Not (currentScenario) Is Nothing) _
                AndAlso currentScenario.ResultIDs.Contains(Me.UID)) Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' The pipe's own metal temperature limit wins. When it holds the -32767.0 marker, the solver's
  ''' limit for the pipe's material is used. The minimum follows the same rule.
  ''' </summary>
  Public Function GetMaxMetalTemp() As Double
    If (m_MaxMetalTemperature.Value <> -32767.0) Then
      Return m_MaxMetalTemperature.Value
    Else
      Return FlarenetApplication.Instance.GetSolver().MaxTemp(Material).Value
    End If
  End Function

  Public Function GetMinMetalTemp() As Double
    If (m_MinMetalTemperature.Value <> -32767.0) Then
      Return m_MinMetalTemperature.Value
    Else
      Return FlarenetApplication.Instance.GetSolver().MinTemp(Material).Value
    End If
  End Function

#Region "Properties Panel"

  ''' <summary>
  ''' Shared by all pipes, and filled on first use by PropertyDisplayNameDictionaryOne.
  ''' </summary>
  Private Shared m_PropertyDisplayNameDictionaryOne As New Dictionary(Of String, String)

  Public Shared Function PropertyDisplayNameDictionaryOne() As Dictionary(Of String, String)
    If m_PropertyDisplayNameDictionaryOne Is Nothing Then
      m_PropertyDisplayNameDictionaryOne = New Dictionary(Of String, String)()
    End If

    ' Entries are added only while the dictionary is empty, so later calls return the same filled
    ' instance without adding duplicate keys.
    If m_PropertyDisplayNameDictionaryOne.Count = 0 Then
      m_PropertyDisplayNameDictionaryOne.Add("Length", ResourcesProperty.Property_Length)
      m_PropertyDisplayNameDictionaryOne.Add("ElevationChange", ResourcesProperty.Property_ElevationChange)
      m_PropertyDisplayNameDictionaryOne.Add("Roughness", ResourcesProperty.Property_Roughness)
      m_PropertyDisplayNameDictionaryOne.Add("ThermalConductivity", ResourcesProperty.Property_ThermCond)
      m_PropertyDisplayNameDictionaryOne.Add("InternalDiameter", ResourcesProperty.Property_InternalDiameter)
      m_PropertyDisplayNameDictionaryOne.Add("WallThickness", ResourcesProperty.Property_WallThickness)

      m_PropertyDisplayNameDictionaryOne.Add("LengthMultiplier", ResourcesProperty.Property_LengthMultiplier)
      m_PropertyDisplayNameDictionaryOne.Add("FittingsLossMultiply", ResourcesProperty.Property_FittingsLossMultiply)
      m_PropertyDisplayNameDictionaryOne.Add("FittingsLossOffset", ResourcesProperty.Property_FittingsLossOffset)

      m_PropertyDisplayNameDictionaryOne.Add("Temperature", ResourcesProperty.Property_Temperature)
      m_PropertyDisplayNameDictionaryOne.Add("WindVelocity", ResourcesProperty.Property_WindVelocity)
      m_PropertyDisplayNameDictionaryOne.Add("Thickness", ResourcesProperty.Property_Thickness)
      m_PropertyDisplayNameDictionaryOne.Add("InsulationThermalConductivity", ResourcesProperty.Property_InsulationThermalConductivity)
      m_PropertyDisplayNameDictionaryOne.Add("OutletTemperatureSpecification", ResourcesProperty.Property_OutletTemperatureSpecification)
      m_PropertyDisplayNameDictionaryOne.Add("Duty", ResourcesProperty.Property_Duty)

      m_PropertyDisplayNameDictionaryOne.Add("Elements", ResourcesProperty.Property_Elements)

      m_PropertyDisplayNameDictionaryOne.Add("MaxMetalTemp", ResourcesProperty.Property_PipeMaxMetalTemp)
      m_PropertyDisplayNameDictionaryOne.Add("MinMetalTemp", ResourcesProperty.Property_PipeMinMetalTemp)
    End If
    Return m_PropertyDisplayNameDictionaryOne
  End Function

  ''' <summary>
  ''' Built once on first read. Each key maps to two property names whose order fixes the
  ''' values(0)/values(1) positions that Validate expects: Length before ElevationChange, Duty
  ''' before OutletTemperatureSpecification.
  ''' </summary>
  Public Overrides ReadOnly Property CoupledProperties As IDictionary(Of String, String())
    Get
      If m_CoupledProperties Is Nothing Then
        m_CoupledProperties = New Dictionary(Of String, String())()
        m_CoupledProperties.Add(LengthCoupledPropertiesKey, New String() {"Length", "ElevationChange"})
        m_CoupledProperties.Add(HeatDutyCoupledPropertiesKey, New String() {"Duty", "OutletTemperatureSpecification"})
      End If
      Return m_CoupledProperties
    End Get
  End Property

  Public Overrides Function Validate(ByVal name As String, ByVal value As Object, Optional ByVal isProperty As Int32 = 0) As String
    Dim msg As String = MyBase.Validate(name, value, isProperty)
    Return msg
  End Function

  ''' <summary>
  ''' Set through SetEditIsMutipleStatus before coupled validation. While it is True, a "*" value is
  ''' read as "unchanged on this pipe".
  ''' </summary>
  Private m_IsMultipleStatus As Boolean = False

  Public Sub SetEditIsMutipleStatus(ByVal ismutiple As Boolean)
    m_IsMultipleStatus = ismutiple
  End Sub

  ''' <summary>
  ''' Validates a coupled pair. values may be rewritten in place when a "*" is replaced by this
  ''' pipe's current value, and the result always holds two message slots matching the pair order.
  ''' </summary>
  Public Overrides Function Validate(ByVal key As String, ByVal values() As Object, Optional ByVal isProperty As Int32 = 0) As String()
    Select Case key
      Case LengthCoupledPropertiesKey
        Dim msg As String() = New String(1) {}

        ' In multi-edit mode a single "*" is replaced with this pipe's stored value, so the pair
        ' rule is still checked against what the pipe would end up with. Two "*" values mean
        ' nothing changes, and two empty messages return at once.
        If m_IsMultipleStatus And ((values(0) = "*") Or (values(1) = "*")) Then
          If (values(0) = "*") And values(1) <> "*" Then
            values(0) = Length.Value
          ElseIf values(0) <> "*" And (values(1) = "*") Then
            values(1) = ElevationChange.Value
          ElseIf (values(0) = "*") And (values(1) = "*") Then
            msg(0) = String.Empty
            msg(1) = String.Empty
            Return msg
          End If
        End If

        ' Each value is first checked on its own through the single-value overload. The pair rule
        ' is skipped if either value fails, so the parse below only sees values that passed.
        For i As Integer = 0 To 2 - 1
          msg(i) = Validate(CoupledProperties(LengthCoupledPropertiesKey)(i), values(i), isProperty)
        Next

        If msg.Count(Function(r As String) Not String.IsNullOrEmpty(r)) > 0 Then
          Return msg
        End If

        ' Both values are parsed with the current culture, the same culture CStr used when a
        ' stored Double was substituted for "*".
        Dim calculatedLength As Double = Double.Parse(CStr(values(0)), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture)
        Dim calculatedElevationChange As Double = Double.Parse(CStr(values(1)), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture)
        ' Elevation may equal the length but not exceed it. For example, length 10 with elevation
        ' -10 passes, while -12 puts the same message in both slots.
        If (Math.Abs(calculatedElevationChange) > calculatedLength) Then
          msg(0) = "Absolute Elevation change cannot be larger than the pipe length."
          msg(1) = msg(0)
        End If

        Return msg
      Case HeatDutyCoupledPropertiesKey
        Dim msg As String() = New String(1) {}
        If m_IsMultipleStatus And ((values(0) = "*") Or (values(1) = "*")) Then
          If (values(0) = "*") And values(1) <> "*" Then
            values(0) = Duty.Value
          ElseIf values(0) <> "*" And (values(1) = "*") Then
            values(1) = OutletTemperatureSpecification.Value
          ElseIf (values(0) = "*") And (values(1) = "*") Then
            msg(0) = String.Empty
            msg(1) = String.Empty
            Return msg
          End If
        End If

        ' Exactly one of duty and outlet temperature must be given. Both empty or both filled put
        ' the same message in both slots. Otherwise only the filled one is validated and the other
        ' slot stays Nothing.
        If (String.IsNullOrEmpty(CStr(values(0))) And String.IsNullOrEmpty(CStr(values(1)))) Then
          msg(0) = Resources.EitherOutTempOrDutySpecified
          msg(1) = msg(0)
        ElseIf (Not String.IsNullOrEmpty(CStr(values(0))) And Not String.IsNullOrEmpty(CStr(values(1)))) Then
          msg(0) = Resources.BothOutTempAndDutySpecified
          msg(1) = msg(0)
        Else
          If (String.IsNullOrEmpty(CStr(values(0))) And Not String.IsNullOrEmpty(CStr(values(1)))) Then
            msg(1) = Validate(CoupledProperties(HeatDutyCoupledPropertiesKey)(1), values(1), isProperty)
          Else
            msg(0) = Validate(CoupledProperties(HeatDutyCoupledPropertiesKey)(0), values(0), isProperty)
          End If
        End If

        Return msg
      Case Else
        Return MyBase.Validate(key, values, isProperty)
    End Select
  End Function

#End Region

#Region " Copy Functions "
  ''' <summary>
  ''' Refuses Nothing or non-pipe sources by returning False before anything is copied. Otherwise
  ''' the base copies the common data, then this pipe's fittings are replaced.
  ''' </summary>
  Public Overrides Function CopyFrom(ByVal bo As BaseObject, ByVal withName As Boolean) As Boolean
    If (bo Is Nothing) OrElse (Not (TypeOf bo Is Pipe)) Then
      Return False
    End If

    Call MyBase.CopyFrom(bo, withName)

    Dim p As Pipe = CType(bo, Pipe)
    ' The list is cleared first, so the target keeps none of its own fittings. Each source fitting
    ' is cloned with this pipe as the owner instead of being shared between the two pipes.
    m_Fittings.Clear()
    For Each f As Fitting In p.m_Fittings
      Dim nf As Fitting = CType(f.Clone(Me), Fitting)
      m_Fittings.Add(nf)
    Next

    Return True
  End Function

  ''' <summary>
  ''' The copy is first built by New(pipeName), which applies preference and size-table defaults.
  ''' CopyFrom then overwrites them, so an open case is needed even for cloning.
  ''' </summary>
  Public Overrides Function Clone() As Object
    Dim bo As New Pipe(Me.Name)
    bo.CopyFrom(Me)
    Return bo
  End Function

#Region " Serialization "

  ''' <summary>
  ''' The fittings list is written under the key "Fittings" after the base data. The deserialization
  ''' constructor below reads the same key back.
  ''' </summary>
  Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    MyBase.GetObjectData(info, context)
    info.AddValue("Fittings", m_Fittings, GetType(List(Of Fitting)))
  End Sub

  Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    MyBase.New(info, context)
    m_Fittings = CType(info.GetValue("Fittings", GetType(List(Of Fitting))), List(Of Fitting))
  End Sub

  ''' <summary>
  ''' After loading, each fitting is cloned again with this pipe as the owner. The fittings are
  ''' copied to a temporary list first because m_Fittings is cleared before the clones are added.
  ''' </summary>
  Friend Overrides Sub RecallFixUp()
    MyBase.RecallFixUp()

    Dim tempFittingList As New List(Of Fitting)
    For Each pf As Fitting In m_Fittings
      tempFittingList.Add(pf)
    Next
    m_Fittings.Clear()
    For Each fi As Fitting In tempFittingList
      m_Fittings.Add(CType(fi.Clone(Me), Fitting))
    Next
  End Sub
#End Region 'Serialisation

#End Region

#Region "Definition"

  ''' <summary>
  ''' Builds the Pipe definition node. It takes the base definition for this type, appends the
  ''' fitting definition, then appends four connection properties whose form depends on the first
  ''' letter of defType.
  ''' </summary>
  Public Shared Shadows Function GetDefinitionXML(ByVal root As XElement, ByVal operation As String, ByVal operationValue As String, ByVal defType As String) As XElement
    Dim defNode As XElement = UnitOperationBase.GetDefinitionXML(root, operation, operationValue, defType, GetType(Pipe))

    ' For "e" definitions the fitting entries continue after the highest existing Offset
    ' attribute. Other definition types pass -1.
    If (defType.StartsWith("e")) Then
      Dim maxOffset As Integer =
          (From el In defNode.Descendants()
           Where el.@Offset <> Nothing
           Select el).Max(Function(p) Integer.Parse(p.@Offset))
      defNode.Add(Fitting.GetFittingDefinitionXML(operation, operationValue, defType, maxOffset))
    Else
      defNode.Add(Fitting.GetFittingDefinitionXML(operation, operationValue, defType, -1))
    End If

    ' "x" definitions get the four connection elements with empty values, while "e" definitions
    ' get numbered offsets. Any other type gets typed elements: String for the connection names
    ' and Integer for the connection positions.
    If (defType.StartsWith("x")) Then
      defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, ""))
      defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, ""))
      defNode.Add(XmlUtility.CreateChildXElement(DownstreamConnectionPropertyName, operation, operationValue, ""))
      defNode.Add(XmlUtility.CreateChildXElement(DownstreamConnectionAtPropertyName, operation, operationValue, ""))

    ElseIf (defType.StartsWith("e")) Then

      Dim offset As Integer

      ' The maximum is recomputed after the fitting definition was added, so the connection
      ' offsets come after any offsets the fittings used.
      offset =
          (From el In defNode.Descendants()
           Where el.@Offset <> Nothing
           Select el).Max(Function(p) Integer.Parse(p.@Offset))

      ' The four connections take the next four consecutive offsets. If the highest offset is 57,
      ' they get 58, 59, 60 and 61.
      offset = offset + 1

      defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, offset.ToString()))
      offset = offset + 1
      defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, offset.ToString()))
      offset = offset + 1
      defNode.Add(XmlUtility.CreateChildXElement(DownstreamConnectionPropertyName, operation, operationValue, offset.ToString()))
      offset = offset + 1
      defNode.Add(XmlUtility.CreateChildXElement(DownstreamConnectionAtPropertyName, operation, operationValue, offset.ToString()))

    Else
      defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, GetType(String), ""))
      defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, GetType(Integer), ""))
      defNode.Add(XmlUtility.CreateChildXElement(DownstreamConnectionPropertyName, operation, operationValue, GetType(String), ""))
      defNode.Add(XmlUtility.CreateChildXElement(DownstreamConnectionAtPropertyName, operation, operationValue, GetType(Integer), ""))

    End If

    Return defNode
  End Function

  ''' <summary>
  ''' Writes the base data, then appends each fitting through the fitting's own GetXMLData,
  ''' reassigning resultNode so each call builds on the previous output.
  ''' </summary>
  Public Overrides Function GetXMLData(ByVal root As XElement, ByVal defNode As XElement, ByVal defType As String, ParamArray args() As Object) As XElement
    Dim resultNode As XElement = MyBase.GetXMLData(root, defNode, defType)

    Try
      ' First throws when the definition has no Fitting element. The empty Catch below then
      ' returns whatever resultNode held when the exception occurred.
      Dim fittingDefinition As XElement = defNode.Elements(XName.Get("Fitting")).First()
      If (Not CanExport(fittingDefinition)) Then
        Return resultNode
      End If

      Dim ioffset As Integer = 0
      For Each f As Fitting In Fittings
        ioffset += 1
        ' Each fitting receives its 1-based position and the number of fields in the fitting
        ' definition.
        resultNode = f.GetXMLData(resultNode, fittingDefinition, defType, ioffset, fittingDefinition.Elements().Count(), Nothing)
      Next
    Catch ex As Exception
    End Try

    Return resultNode
  End Function

  ''' <summary>
  ''' Reads the base data, then imports fittings either from nodes held within this pipe's data or
  ''' from a separate root-level Fitting container. The container entries are matched to this pipe
  ''' by its Name.
  ''' </summary>
  Public Overrides Sub SetXMLData(ByVal dataNode As XElement, ByVal defNode As XElement, ByVal defType As String, ParamArray args() As Object)

    MyBase.SetXMLData(dataNode, defNode, defType)

    Dim fittingDefinition As XElement = defNode.Elements(XName.Get("Fitting")).First()
    If (Not CanImport(fittingDefinition)) Then
      Return
    End If
    Dim fittingContainer As String = String.Empty

    Dim newFitting As Fitting = Nothing

    Dim fittingNodes As List(Of XElement) = Nothing
    Dim FittingDataContainerNode As XElement = Nothing

    ' Contained fittings are regrouped by GetContainedPipeFittingNodes. Separate ones are looked
    ' up under the document root's Fitting element, and the import stops if that element is
    ' absent.
    If IsContained(fittingDefinition) Then
      fittingNodes = GetContainedPipeFittingNodes(fittingDefinition, dataNode, defType)
    Else
      If (FittingDataContainerNode Is Nothing) Then
        FittingDataContainerNode = dataNode.Document.Root.Element(XName.Get("Fitting"))
      End If
      If (FittingDataContainerNode Is Nothing) Then
        Return
      End If
      ' Only entries whose PipeName equals this pipe's current Name are taken, so the name must be
      ' set before fittings are imported.
      fittingNodes = XmlUtility.RetrieveElementsFromDataTree("PipeName", Me.Name, FittingDataContainerNode)
    End If


    ' New fittings are appended without clearing m_Fittings. Importing into a pipe that already
    ' has fittings adds to them.
    If (Not fittingNodes Is Nothing) Then
      For Each fn As XElement In fittingNodes
        newFitting = New Fitting(Me, String.Empty)
        newFitting.SetXMLData(fn, fittingDefinition, defType)
        Me.m_Fittings.Add(newFitting)
      Next
    End If

  End Sub

  ''' <summary>
  ''' Walks the sibling nodes of dataContainer and groups them into one container element per
  ''' fitting. Each node whose name (or Name attribute, for "e" types) contains "PipeName" starts a
  ''' new group. Returns Nothing when no such node is found.
  ''' </summary>
  Public Function GetContainedPipeFittingNodes(ByVal defContained As XElement, ByVal dataContainer As XElement, ByVal defType As String) As List(Of XElement)
    Dim pipeFittingNodes As List(Of XElement) = Nothing
    Dim currPipeName As String = String.Empty
    Dim containerNode As XElement = Nothing


    Dim dataNode As XElement = dataContainer.FirstNode
    Do

      ' "e" data keeps the property name in a Name attribute, while other types use the element
      ' name itself. That is why the two branches test different things.
      If (defType.StartsWith("e")) Then
        Dim pName As String = dataNode.Attribute(XName.Get("Name")).Value.ToString()
        If (dataNode.Attribute(XName.Get("Name")).Value.ToString().Contains("PipeName")) Then
          currPipeName = dataNode.Attribute(XName.Get("Value")).Value
          If (pipeFittingNodes Is Nothing) Then
            pipeFittingNodes = New List(Of XElement)
          End If
          ' A new container starts at each PipeName node, and every following node goes into it
          ' until the next PipeName node.
          containerNode = New XElement(defContained.Name)
          pipeFittingNodes.Add(containerNode)
        End If

        ' Nodes before the first PipeName node are skipped, because no container exists yet to
        ' receive them.
        If (Not containerNode Is Nothing) Then
          ' XElement.Add copies a node that already has a parent, so the source tree keeps its
          ' nodes and NextNode still walks the original siblings.
          containerNode.Add(dataNode)
        End If

      Else
        If (dataNode.Name.ToString().Contains("PipeName")) 'Check if Node Name contains PipeName
          currPipeName = dataNode.Attribute(XName.Get("Value")).Value
          If (pipeFittingNodes Is Nothing) Then
            pipeFittingNodes = New List(Of XElement)
          End If
          containerNode = New XElement(defContained.Name)
          pipeFittingNodes.Add(containerNode)
        End If

        If (Not containerNode Is Nothing) Then
          ' Digits are stripped from the element name and written back as a Name attribute on the
          ' source node. For example, an element named Type3 gets Name="Type".
          dataNode.SetAttributeValue(XName.Get("Name"), System.Text.RegularExpressions.Regex.Replace(dataNode.Name.ToString(), "[0-9]", String.Empty))
          containerNode.Add(dataNode)
        End If
      End If


      ' Moving by NextNode keeps the walk on the original sibling chain, since the Add calls leave
      ' the source nodes in place.
      dataNode = dataNode.NextNode
    Loop While (Not dataNode Is Nothing)


    Return pipeFittingNodes
  End Function

  ''' <summary>
  ''' Exposes Name under the AbstractPipe interface as an Object.
  ''' </summary>
  Public ReadOnly Property PipeName() As Object Implements AbstractPipe.PipeName
    Get
      Return Name
    End Get
  End Property

#End Region

#Region "Configuration Wizards"

  ''' <summary>
  ''' Acts only when the solver uses enthalpy and this pipe asks for CompressibleGas. The method is
  ''' reset to ModelDefault and one compatibility message is posted.
  ''' </summary>
  Friend Sub FixUpInconsistentVLEMEthod(ByVal onrecall As Boolean)
    If FlarenetApplication.Instance.GetSolver().Enthalpy And (Me.VLEMethod = en_VLEMethod.CompressibleGas) Then
      Me.VLEMethod = en_VLEMethod.ModelDefault
      ' The two message keys are mutually exclusive: during recall "VLE_Enthalpy" replaces
      ' "VLE_Enthalpy_Update", otherwise the reverse. Only one of the pair remains in the manager.
      If onrecall Then
        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.RemoveCompatibilityErrorMessages("VLE_Enthalpy_Update")
        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddCompatibilityErrorMessages("VLE_Enthalpy", ResourcesMessage.Message_Inconsistent_VLE_Enthalpy_Selection)

      Else
        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.RemoveCompatibilityErrorMessages("VLE_Enthalpy")
        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddCompatibilityErrorMessages("VLE_Enthalpy_Update", ResourcesMessage.Message_Update_Inconsistent_VLE_Enthalpy_Selection)

      End If
    End If
  End Sub

  ''' <summary>
  ''' Turns heat transfer off when the chosen pressure-drop methods are gas-only ones and records a
  ''' compatibility message. A pipe that already has heat transfer off is left untouched.
  ''' </summary>
  Friend Sub FixUpInconsistentPresDropMEthod()
    If (Me.ShouldDisableHTX()) AndAlso (Me.HeatTransferEnabled = en_YesNo.Yes) Then
      Me.HeatTransferEnabled = en_YesNo.No
      FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddCompatibilityErrorMessages("PresDrop_HTX", ResourcesMessage.Message_Inconsistent_PresDrop_HTX_Selection)
    End If
  End Sub

  ''' <summary>
  ''' True when any orientation uses AdiabaticGas or IsothermalGas, whether set on the pipe or
  ''' inherited through ModelDefault from the solver's options.
  ''' </summary>
  Public Function ShouldDisableHTX() As Boolean
    Dim currentSolver As Solver = FlarenetApplication.Instance.GetSolver()

    If (HorizontalPipes = en_HorizontalPressureMethod.AdiabaticGas) Or (HorizontalPipes = en_HorizontalPressureMethod.IsothermalGas) Then
      Return True
    ElseIf (HorizontalPipes = en_HorizontalPressureMethod.ModelDefault) AndAlso (((currentSolver.Horizontal = Solver.en_OptionsHorizontalPres.AdiabaticGas)) Or (currentSolver.Horizontal = Solver.en_OptionsHorizontalPres.IsothermalGas)) Then
      Return True
    ElseIf (VerticalPipes = en_VerticalPressureMethod.AdiabaticGas) Or (VerticalPipes = en_VerticalPressureMethod.IsothermalGas) Then
      Return True
    ElseIf (VerticalPipes = en_VerticalPressureMethod.ModelDefault) AndAlso (((currentSolver.Vertical = Solver.en_OptionsVerticalPres.AdiabaticGas)) Or (currentSolver.Vertical = Solver.en_OptionsVerticalPres.IsothermalGas)) Then
      Return True
    ElseIf (InclinedPipes = en_InclinedPressureMethod.AdiabaticGas) Or (InclinedPipes = en_InclinedPressureMethod.IsothermalGas) Then
      Return True
    ElseIf (InclinedPipes = en_InclinedPressureMethod.ModelDefault) AndAlso (((currentSolver.Vertical = Solver.en_OptionsVerticalPres.AdiabaticGas)) Or (currentSolver.Vertical = Solver.en_OptionsVerticalPres.IsothermalGas)) Then
      ' An inclined pipe left at ModelDefault is judged by the solver's Vertical option, the only
      ' solver setting this branch reads.
      Return True
    Else
      Return False
    End If
  End Function


  ''' <summary>
  ''' Applies the same rules as the parameterless overload to the given method choices instead of
  ''' the pipe's stored ones. Its return type is not declared, so callers receive the Boolean as
  ''' Object.
  ''' </summary>
  Public Function ShouldDisableHTX(ByVal horizontalMethod As en_HorizontalPressureMethod, ByVal verticalMethod As en_VerticalPressureMethod, ByVal inclinedMethod As en_InclinedPressureMethod)
    Dim currentSolver As Solver = FlarenetApplication.Instance.GetSolver()

    If (horizontalMethod = en_HorizontalPressureMethod.AdiabaticGas) Or (horizontalMethod = en_HorizontalPressureMethod.IsothermalGas) Then
      Return True
    ElseIf (horizontalMethod = en_HorizontalPressureMethod.ModelDefault) AndAlso (((currentSolver.Horizontal = Solver.en_OptionsHorizontalPres.AdiabaticGas)) Or (currentSolver.Horizontal = Solver.en_OptionsHorizontalPres.IsothermalGas)) Then
      Return True
    ElseIf (verticalMethod = en_VerticalPressureMethod.AdiabaticGas) Or (verticalMethod = en_VerticalPressureMethod.IsothermalGas) Then
      Return True
    ElseIf (verticalMethod = en_VerticalPressureMethod.ModelDefault) AndAlso (((currentSolver.Vertical = Solver.en_OptionsVerticalPres.AdiabaticGas)) Or (currentSolver.Vertical = Solver.en_OptionsVerticalPres.IsothermalGas)) Then
      Return True
    ElseIf (inclinedMethod = en_InclinedPressureMethod.AdiabaticGas) Or (inclinedMethod = en_InclinedPressureMethod.IsothermalGas) Then
      Return True
    ElseIf (inclinedMethod = en_InclinedPressureMethod.ModelDefault) AndAlso (((currentSolver.Vertical = Solver.en_OptionsVerticalPres.AdiabaticGas)) Or (currentSolver.Vertical = Solver.en_OptionsVerticalPres.IsothermalGas)) Then
      Return True
    Else
      Return False
    End If
  End Function
#End Region 'Configuration Wizards

End Class
