' Models a vessel that empties through a dynamic valve, advancing it by one solver step on each
' call. Inputs, geometry and the state carried from step to step live in sim vars created in
' InitializeSimVars; only the initial composition is a plain field. DoTankModeling copies these
' values into a fresh TankModel.TankHoldup, lets the holdup configure the vessel, gets a mass flow
' from the valve, runs the balance over the step, and writes the results back to the sim vars and
' to the source's dynamic boundary. The holdup is rebuilt on every call, so those write-backs are
' the only thing that carries the state into the next step. CalculateOutletTemperature is a
' separate helper that reshapes a tank stream before handing it to the valve model.
Imports BelneLia.Hydraulics.PropertyUtilities

''' <summary>
''' Marked serializable, and paired with the protected serialization constructor further down.
''' </summary>
<System.Serializable()> _
Public Class DynamicTankModel : Inherits BaseObject

    #Region "Public Properties"

    ''' <summary>
    ''' Vessel height, default 1.5. DoTankModeling passes it to the holdup on every step, and it is
    ''' also the upper bound in the early-exit liquid-height test.
    ''' </summary>
    Public ReadOnly Property Height As DoubleSimVar
        Get
            Return Me.m_Height
        End Get
    End Property

    ''' <summary>
    ''' Vessel diameter, default 1.0. Passed on every step together with Height as the holdup's
    ''' geometry.
    ''' </summary>
    Public ReadOnly Property Diameter As DoubleSimVar
        Get
            Return Me.m_Diameter
        End Get
    End Property

    ''' <summary>
    ''' Output only. DoTankModeling overwrites it from the holdup after each balance, so any value
    ''' set here is replaced; it holds -32767 until the first step completes.
    ''' </summary>
    Public ReadOnly Property Volume As DoubleSimVar
        Get
            Return Me.m_Volume
        End Get
    End Property

    ''' <summary>
    ''' Filled from the holdup after each balance, in the same way as Volume and TotalArea.
    ''' </summary>
    Public ReadOnly Property Area As DoubleSimVar
        Get
            Return Me.m_Area
        End Get
    End Property

    Public ReadOnly Property TotalArea As DoubleSimVar
        Get
            Return Me.m_TotalArea
        End Get
    End Property

    ''' <summary>
    ''' Initial liquid height. If it is left at -32767, the first step tells the holdup the height
    ''' is unspecified. In either case the holdup's InitLiqHeight is written back here at time zero,
    ''' so from then on this holds the height the run started from.
    ''' </summary>
    Public ReadOnly Property InitLighHeight As DoubleSimVar
        Get
            Return Me.m_InitLiqHeight
        End Get
    End Property

    ''' <summary>
    ''' Starts at 0. It is written from the holdup after each balance and fed back into the holdup
    ''' on the next step with time above zero.
    ''' </summary>
    Public ReadOnly Property LiqHeight As DoubleSimVar
        Get
            Return Me.m_LiqHeight
        End Get
    End Property

    Public WriteOnly Property InitLiqVolume As DoubleSimVar
        Set(ByVal value As DoubleSimVar)
            Me.m_InitLiqVolume = value
        End Set
    End Property

    ''' <summary>
    ''' Round-tripped between steps, together with VapVolume: reported after each balance and handed
    ''' back on the next step.
    ''' </summary>
    Public ReadOnly Property LiqVolume As DoubleSimVar
        Get
            Return Me.m_LiqVolume
        End Get
    End Property

    Public ReadOnly Property IsInitLiqHeightSpecified As BooleanSimVar
        Get
            Return Me.m_IsInitLiqHeightSpecified
        End Get
    End Property

    Public ReadOnly Property VapVolume As DoubleSimVar
        Get
            Return m_VapVolume
        End Get
    End Property

    ''' <summary>
    ''' Snapshot of the source's composition, taken on the time-zero step. Later steps work from the
    ''' boundary's composition, not from this snapshot.
    ''' </summary>
    Public ReadOnly Property InitialComposition() As Composition
        Get
            Return m_InitialComposition
        End Get
    End Property

    ''' <summary>
    ''' DoTankModeling reads it only when HeatLoss is Simple. A value other than -32767 is passed to
    ''' the holdup; otherwise the holdup keeps its own value. After the balance the holdup's value
    ''' is written back, so the marker is replaced by the U that was actually used.
    ''' </summary>
    Public ReadOnly Property OverallU As DoubleSimVar
        Get
            Return Me.m_OverallU
        End Get
    End Property

    ''' <summary>
    ''' Ambient temperature, default 25. It is passed on every step whatever the heat-loss mode, and
    ''' set again in the radiation fire branch.
    ''' </summary>
    Public ReadOnly Property AmbTemp As DoubleSimVar
        Get
            Return Me.m_AmbTemp
        End Get
    End Property

    ''' <summary>
    ''' Starts at -32767, so in Detailed mode the holdup's own metal thickness is used. That value
    ''' is then reported back here after the first detailed step.
    ''' </summary>
    Public ReadOnly Property MetalThk As DoubleSimVar
        Get
            Return Me.m_MetalThk
        End Get
    End Property
    ''' <summary>
    ''' Default 0.03. Unlike the other material inputs, only the marker is skipped; a thickness of
    ''' zero is passed to the holdup.
    ''' </summary>
    Public ReadOnly Property InsulationThk As DoubleSimVar
        Get
            Return Me.m_InsulationThk
        End Get
    End Property

    ''' <summary>
    ''' Default 45. Like the other metal and insulation properties below, it is passed in Detailed
    ''' mode only when it is neither -32767 nor zero, and it is replaced by the holdup's value after
    ''' every detailed step.
    ''' </summary>
    Public ReadOnly Property MetalConductivity As DoubleSimVar
        Get
            Return Me.m_MetalConductivity
        End Get
    End Property
    Public ReadOnly Property InsulationConductivity As DoubleSimVar
        Get
            Return Me.m_InsulationConductivity
        End Get
    End Property

    Public ReadOnly Property MetalSpecificHeat As DoubleSimVar
        Get
            Return Me.m_MetalSpecificHeat
        End Get
    End Property
    Public ReadOnly Property InsulationSpecificHeat As DoubleSimVar
        Get
            Return Me.m_InsulationSpecificHeat
        End Get
    End Property

    Public ReadOnly Property MetalDensity As DoubleSimVar
        Get
            Return Me.m_MetalDensity
        End Get
    End Property
    Public ReadOnly Property InsulationDensity As DoubleSimVar
        Get
            Return Me.m_InsulationDensity
        End Get
    End Property

    ''' <summary>
    ''' State rather than input. These three temperatures start at -32767, are reported after each
    ''' balance, and are handed back to the holdup on the next step with time above zero.
    ''' </summary>
    Public ReadOnly Property InnerTemperature As DoubleSimVar
        Get
            Return Me.m_InnerTemperature
        End Get
    End Property

    Public ReadOnly Property OuterTemperature As DoubleSimVar
        Get
            Return Me.m_OuterTemperature
        End Get
    End Property

    Public ReadOnly Property MiddleTemperature As DoubleSimVar
        Get
            Return Me.m_MiddleTemperature
        End Get
    End Property

    ''' <summary>
    ''' Default 200. In Detailed mode it is passed when it is neither the marker nor zero. It is
    ''' then overwritten with the holdup's value, so after a step it reads back whatever the holdup
    ''' ended with.
    ''' </summary>
    Public ReadOnly Property InsideVapU As DoubleSimVar
        Get
            Return m_InsideVapU
        End Get
    End Property

    Public ReadOnly Property InsideLiqU As DoubleSimVar
        Get
            Return m_InsideLiqU
        End Get
    End Property

    Public ReadOnly Property OutsideU As DoubleSimVar
        Get
            Return m_OutsideU
        End Get
    End Property

    Public ReadOnly Property VapLiqU As DoubleSimVar
        Get
            Return m_VapLiqU
        End Get
    End Property

    ''' <summary>
    ''' The four C and m pairs reach the holdup only in Detailed mode with AutoSelectCm off. They
    ''' are passed without the marker or zero guard that the U values get, and DoTankModeling never
    ''' writes them back.
    ''' </summary>
    Public ReadOnly Property VapWallC As DoubleSimVar
        Get
            Return m_VapWallC
        End Get
    End Property

    Public ReadOnly Property VapWallm As DoubleSimVar
        Get
            Return m_VapWallm
        End Get
    End Property

    Public ReadOnly Property LiqWallC As DoubleSimVar
        Get
            Return m_LiqWallC
        End Get
    End Property

    Public ReadOnly Property LiqWallm As DoubleSimVar
        Get
            Return m_LiqWallm
        End Get
    End Property

    Public ReadOnly Property VapLiqC As DoubleSimVar
        Get
            Return m_VapLiqC
        End Get
    End Property

    Public ReadOnly Property VapLiqm As DoubleSimVar
        Get
            Return m_VapLiqm
        End Get
    End Property

    Public ReadOnly Property AirWallC As DoubleSimVar
        Get
            Return m_AirWallC
        End Get
    End Property

    Public ReadOnly Property AirWallm As DoubleSimVar
        Get
            Return m_AirWallm
        End Get
    End Property
    ''' <summary>
    ''' When True, the holdup is told to choose the C and m values itself, and none of the stored
    ''' pairs is passed.
    ''' </summary>
    Public ReadOnly Property AutoSelectCm As BooleanSimVar
        Get
            Return Me.m_AutoSelectCm
        End Get
    End Property

    ''' <summary>
    ''' In FireDuty mode, each of C1 to C5 that is not -32767 is passed, and all five are reported
    ''' back. In FireAPI521 mode this field is not read, but it receives the holdup's C1, which
    ''' comes from HeatFluxC1API scaled by 1000.
    ''' </summary>
    Public ReadOnly Property HeatFluxC1 As DoubleSimVar
        Get
            Return Me.m_HeatFluxC1
        End Get
    End Property

    ''' <summary>
    ''' Read only in FireAPI521 mode, where it is multiplied by 1000 before it reaches the holdup:
    ''' the default 43.1924 arrives as 43192.4. DoTankModeling never writes it back.
    ''' </summary>
    Public ReadOnly Property HeatFluxC1API As DoubleSimVar
        Get
            Return Me.m_HeatFluxC1API
        End Get
    End Property

    ''' <summary>
    ''' In FireAPI521 mode the holdup gets a fixed 0.82 for C2 and 0 for C4 and C5, whatever is
    ''' stored here; only C1 and C3 are reported back.
    ''' </summary>
    Public ReadOnly Property HeatFluxC2 As DoubleSimVar
        Get
            Return Me.m_HeatFluxC2
        End Get
    End Property

    Public ReadOnly Property HeatFluxC3 As DoubleSimVar
        Get
            Return Me.m_HeatFluxC3
        End Get
    End Property

    Public ReadOnly Property HeatFluxC4 As DoubleSimVar
        Get
            Return Me.m_HeatFluxC4
        End Get
    End Property

    Public ReadOnly Property HeatFluxC5 As DoubleSimVar
        Get
            Return Me.m_HeatFluxC5
        End Get
    End Property

    Public ReadOnly Property InitWettedArea As DoubleSimVar
        Get
            Return Me.m_InitWettedArea
        End Get
    End Property

    ''' <summary>
    ''' Read only in the radiation fire branch, which covers any OpMode other than Adiabatic,
    ''' FireDuty and FireAPI521. After such a step both emissivities are reported back; the flame
    ''' temperature is not.
    ''' </summary>
    Public ReadOnly Property FlameEmissivity As DoubleSimVar
        Get
            Return Me.m_FlameEmissivity
        End Get
    End Property

    Public ReadOnly Property VesselEmissivity As DoubleSimVar
        Get
            Return Me.m_VesselEmissivity
        End Get
    End Property

    Public ReadOnly Property FlameTemperature As DoubleSimVar
        Get
            Return Me.m_FlameTemperature
        End Get
    End Property

    ''' <summary>
    ''' Starting pressure. DoTankModeling reads it only on the time-zero step, to seed the source
    ''' boundary. After that the running pressure lives on the boundary, so stepping leaves this
    ''' value unchanged.
    ''' </summary>
    Public ReadOnly Property VesselPressure As DoubleSimVar
        Get
            Return Me.m_VesselPressure
        End Get
    End Property

    ''' <summary>
    ''' Starting temperature. Like VesselPressure, it is read only at time zero to seed the
    ''' boundary.
    ''' </summary>
    Public ReadOnly Property VesselTemperature As DoubleSimVar
        Get
            Return Me.m_VesselTemperature
        End Get
    End Property

    Public ReadOnly Property VesselDensity As DoubleSimVar
        Get
            Return Me.m_VesselDensity
        End Get
    End Property

    ''' <summary>
    ''' The phase inventories (mass, moles, density and molecular weight per phase, plus the totals)
    ''' are reported after every balance and fed back on the next step. Values set before time zero
    ''' are never read.
    ''' </summary>
    Public ReadOnly Property VapMass As DoubleSimVar
        Get
            Return Me.m_VapMass
        End Get
    End Property

    Public ReadOnly Property LiqMass As DoubleSimVar
        Get
            Return Me.m_LiqMass
        End Get
    End Property

    ''' <summary>
    ''' The holdup's DeltaVapLiq, round-tripped between steps like the inventories.
    ''' </summary>
    Public ReadOnly Property DeltaVapLiq As DoubleSimVar
        Get
            Return m_DeltaVapLiq
        End Get
    End Property

    Public ReadOnly Property VapMoles As DoubleSimVar
        Get
            Return Me.m_VapMoles
        End Get
    End Property

    Public ReadOnly Property LiqMoles As DoubleSimVar
        Get
            Return Me.m_LiqMoles
        End Get
    End Property

    Public ReadOnly Property VapRho As DoubleSimVar
        Get
            Return Me.m_VapRho
        End Get
    End Property

    Public ReadOnly Property LiqRho As DoubleSimVar
        Get
            Return Me.m_LiqRho
        End Get
    End Property

    Public ReadOnly Property VapMW As DoubleSimVar
        Get
            Return Me.m_VapMW
        End Get
    End Property

    Public ReadOnly Property LiqMW As DoubleSimVar
        Get
            Return Me.m_LiqMW
        End Get
    End Property

    Public ReadOnly Property TotalMass As DoubleSimVar
        Get
            Return Me.m_TotalMass
        End Get
    End Property

    Public ReadOnly Property TotalMoles As DoubleSimVar
        Get
            Return Me.m_TotalMoles
        End Get
    End Property

    ''' <summary>
    ''' Stored as an enum sim var. The default is None, which DoTankModeling treats the same as
    ''' Detailed.
    ''' </summary>
    Public Property HeatLoss As Common.en_DynTankHeatLoss
        Get
            Return Me.m_HeatLoss.Value
        End Get
        Set(ByVal value As Common.en_DynTankHeatLoss)
            Me.m_HeatLoss.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Consulted only in Detailed mode. UpdateU, the default, maps to the holdup's UpdateU; any
    ''' other value maps to InputU.
    ''' </summary>
    Public Property UOption As Common.en_DynTankDetailedUOption
        Get
            Return Me.m_UOption.Value
        End Get
        Set(ByVal value As Common.en_DynTankDetailedUOption)
            Me.m_UOption.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Adiabatic by default. Any value other than Adiabatic, FireDuty and FireAPI521 falls through
    ''' to the radiation model.
    ''' </summary>
    Public Property OpMode As Common.en_DynTankOpMode
        Get
            Return Me.m_OpMode.Value
        End Get
        Set(ByVal value As Common.en_DynTankOpMode)
            Me.m_OpMode.Value = value
        End Set
    End Property


    #End Region

    #Region "Public Methods"

    ''' <summary>
    ''' Creates each sim var with its default after the base class's own are created. The value
    ''' -32767 recurs as the marker DoTankModeling tests for "not given", so an actual input must
    ''' not equal it exactly. A new sim var has to be created here before any method reads its
    ''' Value.
    ''' </summary>
    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()
        ' The enum sim vars pass an empty final flag argument, whereas the numeric ones repeat
        ' their name there.
        Me.m_HeatLoss = Me.CreateSimVar(Of Common.en_DynTankHeatLoss)(New FlagPackage(True, True, True, True, False, ""), "HeatLoss", Common.en_DynTankHeatLoss.None)
        Me.m_UOption = Me.CreateSimVar(Of Common.en_DynTankDetailedUOption)(New FlagPackage(True, True, True, True, False, ""), "UOption", Common.en_DynTankDetailedUOption.UpdateU)
        Me.m_OpMode = Me.CreateSimVar(Of Common.en_DynTankOpMode)(New FlagPackage(True, True, True, True, False, ""), "OpMode", Common.en_DynTankOpMode.Adiabatic)
        ' Geometry defaults: 1.5 high and 1.0 across, in Length units.
        Me.m_Height = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "Height"), "Height", 1.5, Common.en_UnitEnum.Length)
        Me.m_Diameter = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "Diameter"), "Diameter", 1.0, Common.en_UnitEnum.Length)
        ' Registered under the name InitLighHeight with the -32767 marker, so unless it is set the
        ' first step runs the unspecified-height branch.
        Me.m_InitLiqHeight = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "InitLighHeight"), "InitLighHeight", -32767.0, Common.en_UnitEnum.Length)
        Me.m_IsInitLiqHeightSpecified = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False, "IsLiqHeightSpecified"), "IsLiqHeightSpecified", False)
        ' The -32767 default means that in Simple mode the holdup supplies the overall U until one
        ' is entered.
        Me.m_OverallU = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "OverallU"), "OverallU", -32767.0, Common.en_UnitEnum.HTC)
        Me.m_AmbTemp = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "AmbTemp"), "AmbTemp", 25, Common.en_UnitEnum.Temperature)
        ' Metal thickness starts at the marker, while insulation thickness on the next line starts
        ' at a real 0.03 in SmallLength units.
        Me.m_MetalThk = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "MetalThk"), "MetalThk", -32767.0, Common.en_UnitEnum.SmallLength)
        Me.m_InsulationThk = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "InsulationThk"), "InsulationThk", 0.03, Common.en_UnitEnum.SmallLength)
        Me.m_MetalConductivity = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "MetalConductivity"), "MetalConductivity", 45, Common.en_UnitEnum.Conductivity)
        Me.m_InsulationConductivity = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "InsulationConductivity"), "InsulationConductivity", 0.15, Common.en_UnitEnum.Conductivity)
        Me.m_MetalSpecificHeat = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "MetalSpecificHeat"), "MetalSpecificHeat", 0.473, Common.en_UnitEnum.HeatCapacity)
        Me.m_InsulationSpecificHeat = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "InsulationSpecificHeat"), "InsulationSpecificHeat", 0.82, Common.en_UnitEnum.HeatCapacity)
        Me.m_MetalDensity = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "MetalDensity"), "MetalDensity", 7801, Common.en_UnitEnum.Density)
        Me.m_InsulationDensity = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "InsulationDensity"), "InsulationDensity", 520, Common.en_UnitEnum.Density)
        ' Default U values are 200 inside for each phase, 10 outside and 5 at the vapour-liquid
        ' interface. All pass the detailed-mode guard, so the holdup receives them unless they are
        ' cleared.
        Me.m_InsideVapU = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "InsideVapU"), "InsideVapU", 200, Common.en_UnitEnum.HTC)
        Me.m_InsideLiqU = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "InsideLiqU"), "InsideLiqU", 200, Common.en_UnitEnum.HTC)
        Me.m_OutsideU = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "OutsideU"), "OutsideU", 10, Common.en_UnitEnum.HTC)
        Me.m_VapLiqU = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "VapLiqU"), "VapLiqU", 5, Common.en_UnitEnum.HTC)
        ' The correlation constants, heat-flux coefficients and emissivities from here on use a
        ' different flag pattern (fourth flag False, fifth True) from the other sim vars.
        Me.m_VapWallC = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "VapWallC"), "VapWallC", 0.775, Common.en_UnitEnum.NotSpecified)
        Me.m_LiqWallC = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "LiqWallC"), "LiqWallC", 0.775, Common.en_UnitEnum.NotSpecified)
        Me.m_VapLiqC = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "VapLiqC"), "VapLiqC", 0.54, Common.en_UnitEnum.NotSpecified)
        Me.m_AirWallC = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "AirWallC"), "AirWallC", 1.42, Common.en_UnitEnum.NotSpecified)
        Me.m_VapWallm = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "VapWallm"), "VapWallm", 0.21, Common.en_UnitEnum.NotSpecified)
        Me.m_LiqWallm = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "LiqWallm"), "LiqWallm", 0.21, Common.en_UnitEnum.NotSpecified)
        Me.m_VapLiqm = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "VapLiqm"), "VapLiqm", 0.25, Common.en_UnitEnum.NotSpecified)
        Me.m_AirWallm = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "AirWallm"), "AirWallm", 0.25, Common.en_UnitEnum.NotSpecified)
        Me.m_AutoSelectCm = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False, "AutoSelectCm"), "AutoSelectCm", False)
        ' HeatFluxC1API is the only fire input with a real default. C1 to C5 and both emissivities
        ' start at the marker, so FireDuty and radiation runs use the holdup's values until inputs
        ' are given.
        Me.m_HeatFluxC1API = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "HeatFluxC1API"), "HeatFluxC1API", 43.1924, Common.en_UnitEnum.APIFireEquationConstant)
        Me.m_HeatFluxC1 = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "HeatFluxC1"), "HeatFluxC1", -32767.0, Common.en_UnitEnum.NotSpecified)
        Me.m_HeatFluxC2 = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "HeatFluxC2"), "HeatFluxC2", -32767.0, Common.en_UnitEnum.NotSpecified)
        Me.m_HeatFluxC3 = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "HeatFluxC3"), "HeatFluxC3", -32767.0, Common.en_UnitEnum.NotSpecified)
        Me.m_HeatFluxC4 = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "HeatFluxC4"), "HeatFluxC4", -32767.0, Common.en_UnitEnum.NotSpecified)
        Me.m_HeatFluxC5 = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "HeatFluxC5"), "HeatFluxC5", -32767.0, Common.en_UnitEnum.NotSpecified)
        Me.m_FlameEmissivity = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "FlameEmissivity"), "FlameEmissivity", -32767.0, Common.en_UnitEnum.NotSpecified)
        Me.m_VesselEmissivity = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, False, True, "VesselEmissivity"), "VesselEmissivity", -32767.0, Common.en_UnitEnum.NotSpecified)
        ' DoTankModeling copies VesselPressure and VesselTemperature to the boundary without
        ' testing for the marker, so both need real values before the first step.
        Me.m_FlameTemperature = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "FlameTemperature"), "FlameTemperature", -32767.0, Common.en_UnitEnum.Temperature)
        Me.m_VesselPressure = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "VesselPressure"), "VesselPressure", -32767.0, Common.en_UnitEnum.Pressure)
        Me.m_VesselTemperature = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "VesselTemperature"), "VesselTemperature", -32767.0, Common.en_UnitEnum.Temperature)
        ' The reported outputs from here on start at the marker and are filled after the first
        ' balance.
        Me.m_Volume = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "VesselVolume"), "VesselVolume", -32767.0, Common.en_UnitEnum.Volume)
        Me.m_Area = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "VesselArea"), "VesselArea", -32767.0, Common.en_UnitEnum.Area)
        Me.m_TotalArea = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "VesselTotalArea"), "VesselTotalArea", -32767.0, Common.en_UnitEnum.Area)
        ' Liquid height is the one output that starts at 0 rather than at the marker.
        Me.m_LiqHeight = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "LiquidHeight"), "LiquidHeight", 0.0, Common.en_UnitEnum.Length)
        Me.m_LiqVolume = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "LiquidVolume"), "LiquidVolume", -32767.0, Common.en_UnitEnum.Volume)
        Me.m_VapVolume = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "VaporVolume"), "VaporVolume", -32767.0, Common.en_UnitEnum.Volume)
        Me.m_InnerTemperature = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "InnerTemperature"), "InnerTemperature", -32767.0, Common.en_UnitEnum.Temperature)
        Me.m_MiddleTemperature = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "MiddleTemperature"), "MiddleTemperature", -32767.0, Common.en_UnitEnum.Temperature)
        Me.m_OuterTemperature = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "OuterTemperature"), "OuterTemperature", -32767.0, Common.en_UnitEnum.Temperature)
        Me.m_VesselDensity = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "VesselDensity"), "VesselDensity", -32767.0, Common.en_UnitEnum.Density)
        ' Inventory values that the balance reports and the next step reads back.
        Me.m_TotalMass = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "TotalMass"), "TotalMass", -32767.0, Common.en_UnitEnum.Mass)
        Me.m_TotalMoles = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "TotalMoles"), "TotalMoles", -32767.0, Common.en_UnitEnum.NotSpecified)
        Me.m_VapMass = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "VaporMass"), "VaporMass", -32767.0, Common.en_UnitEnum.Mass)
        Me.m_VapMoles = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "VaporMoles"), "VaporMoles", -32767.0, Common.en_UnitEnum.NotSpecified)
        Me.m_VapRho = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "VaporDensity"), "VaporDensity", -32767.0, Common.en_UnitEnum.Density)
        Me.m_VapMW = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "VaporMolecularWeight"), "VaporMolecularWeight", -32767.0, Common.en_UnitEnum.NotSpecified)
        Me.m_LiqMass = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "LiquidMass"), "LiquidMass", -32767.0, Common.en_UnitEnum.Mass)
        Me.m_LiqMoles = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "LiquidMoles"), "LiquidMoles", -32767.0, Common.en_UnitEnum.NotSpecified)
        Me.m_LiqRho = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "LiquidDensity"), "LiquidDensity", -32767.0, Common.en_UnitEnum.Density)
        Me.m_LiqMW = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "LiquidMolecularWeight"), "LiquidMolecularWeight", -32767.0, Common.en_UnitEnum.NotSpecified)
        Me.m_DeltaVapLiq = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "DeltaVapLiqMass"), "DeltaVapLiqMass", -32767.0, Common.en_UnitEnum.Mass)


    End Sub

    ''' <summary>
    ''' Flashes the stream at the pressure and temperature of its phase 0. If a vapour phase
    ''' results, phase 0's mole fractions are overwritten with the vapour's, so the valve model
    ''' computes the outlet temperature for vapour leaving the tank. The caller's stream is modified
    ''' in place, and outletP goes straight to the valve model.
    ''' </summary>
    Public Function CalculateOutletTemperature(ByVal tankStream As IFlowStream, ByVal myPPP As IPhysicalPropertyPackage, ByVal outletP As Double, ByVal valveModel As DynamicValveModel) As Double

        ' Read before the flash so that the flash runs at the tank's current conditions.
        Dim vessP As Double = tankStream.GetPhaseByID(0).Pressure.Value
        Dim vessT As Double = tankStream.GetPhaseByID(0).Temperature.Value

        myPPP.FlashStream(tankStream, FlashType.TPFlash, vessP, vessT)
        Dim liqH As Double = tankStream.GetPhaseByID(0).Enthalpy.Value
        ' If no vapour phase is found, phase 0 goes to the valve model with its flashed
        ' composition unchanged.
        Dim vapPhase As BelneLia.Hydraulics.PropertyUtilities.IPhase = tankStream.GetPhaseByType(BelneLia.Hydraulics.PropertyUtilities.PhaseType.Vapour)
        If Not vapPhase Is Nothing Then
            Dim vapH As Double = vapPhase.Enthalpy.Value

            Dim mixedPhase As BelneLia.Hydraulics.PropertyUtilities.IPhase = tankStream.GetPhaseByID(0)
            'set liquid phase mole fractions to vapour phase mole fractions
            For i As Integer = 0 To mixedPhase.NumberOfCompounds - 1
                ' The copy is by index, so phase 0 and the vapour phase must list the same
                ' compounds in the same order.
                mixedPhase.ComponentMoleFractions(i).Value = vapPhase.ComponentMoleFractions(i).Value
            Next
            mixedPhase.ComponentMoleFractions.Normalise()
            'don't finish - simply use vapourh to calc T, it is not thermal equilibrium
        End If
        ' The valve model receives the reshaped stream. Its result is returned unchanged.
        Return valveModel.CalculateOutletTemperature(tankStream, myPPP, outletP)
    End Function

    ''' <summary>
    ''' Advances the tank by one step and returns the mass flow used for it. A currentTime of
    ''' exactly 0 marks the first step: it seeds the boundary, resolves the initial liquid height
    ''' and snapshots the composition. Any positive time restores the holdup from the values written
    ''' back by the previous call. A negative time takes neither branch.
    ''' </summary>
    Public Function DoTankModeling(ByVal srcValve As SourceBase, ByVal valve As DynamicValveModel, ByVal currentTime As Double) As Double

        '***********************tank model********************
        Dim myCase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        ' Saves the caller's unit set and selects Hydraulics for the step. Both return paths
        ' restore the saved set, so any new exit must do the same.
        Dim sysUnit As Common.en_Units = myCase.GetCurrentUnit()
        myCase.SetCurrentUnit(Common.en_Units.Hydraulics)

        ' A new holdup is created on every call; nothing survives inside it between steps.
        Dim vesselHoldup As New TankModel.TankHoldup

        'pressure should be updated to input
        If currentTime = 0 Then
            ' Seeds the boundary. From here on, the boundary rather than VesselPressure and
            ' VesselTemperature holds the running conditions.
            srcValve.DynamicBoundary.CurrentPressure.Value = Me.m_VesselPressure.Value
            srcValve.DynamicBoundary.CurrentTemperature.Value = Me.m_VesselTemperature.Value
        End If

        vesselHoldup.CurrentTime = currentTime
        vesselHoldup.VesselHeight = Me.m_Height.Value
        vesselHoldup.VesselDiameter = Me.m_Diameter.Value
        ' These come from the boundary, which the previous step updated.
        vesselHoldup.VesselPressure = srcValve.DynamicBoundary.CurrentPressure.Value
        vesselHoldup.VesselTemperature = srcValve.DynamicBoundary.CurrentTemperature.Value

        'If initial vessel liquid height is specified, it will be used as initial condition to make
        '    mass balance. Otherwise, VesselP, VesselT, VesselDensity are used as initial condition
        If currentTime = 0 Then
            ' An exact comparison with the marker. Any other value, zero included, is treated as a
            ' specified initial height.
            If Me.m_InitLiqHeight.Value = -32767 Then
                vesselHoldup.IsInitLiqHeightSpecified = False
            Else
                vesselHoldup.IsInitLiqHeightSpecified = True
                vesselHoldup.InitLiqHeight = Me.m_InitLiqHeight.Value
            End If
        End If

        'Start from the 2nd time step, Vapour volume, Vapour Mass, Vapour Density, Liquid volume,
        '   Liquid mass, and Liquid density are calculated in the model
        If currentTime > 0 Then
            ' Restores the state reported at the end of the previous call. The write-back section
            ' below must set every value read here, or continuity between steps is lost.
            vesselHoldup.InnerTemperature = Me.m_InnerTemperature.Value
            vesselHoldup.MiddleTemperature = Me.m_MiddleTemperature.Value
            vesselHoldup.OuterTemperature = Me.m_OuterTemperature.Value

            vesselHoldup.VesselTotalMass = Me.m_TotalMass.Value
            vesselHoldup.VesselTotalMoles = Me.m_TotalMoles.Value
            vesselHoldup.VesselVapMass = Me.m_VapMass.Value
            vesselHoldup.VesselLiqMass = Me.m_LiqMass.Value
            vesselHoldup.VesselVapMoles = Me.m_VapMoles.Value
            vesselHoldup.VesselLiqMoles = Me.m_LiqMoles.Value
            vesselHoldup.VesselVapRho = Me.m_VapRho.Value
            vesselHoldup.VesselLiqRho = Me.m_LiqRho.Value
            vesselHoldup.VesselVapMW = Me.m_VapMW.Value
            vesselHoldup.VesselLiqMW = Me.m_LiqMW.Value

            vesselHoldup.InitLiqHeight = Me.m_InitLiqHeight.Value 'for check only
            vesselHoldup.LiqHeight = Me.m_LiqHeight.Value
            vesselHoldup.VapVol = Me.m_VapVolume.Value
            vesselHoldup.LiqVol = Me.m_LiqVolume.Value
            vesselHoldup.DeltaVapLiq = Me.m_DeltaVapLiq.Value

        End If

        Dim tankHLType As New TankModel.HLCalcuationType
        Dim tankOpMode As New TankModel.OperatingMode
        Dim iutype As New TankModel.DetailedUType

        Dim valveSimp As New SimpleResistanceValveModel

        ' None, and any value not listed, falls into the Else branch and selects the detailed
        ' calculation.
        If Me.HeatLoss = Common.en_DynTankHeatLoss.Adiabatic Then
            tankHLType = TankModel.HLCalcuationType.Adiabatic
        ElseIf Me.HeatLoss = Common.en_DynTankHeatLoss.Simple Then
            tankHLType = TankModel.HLCalcuationType.simple
        Else
            tankHLType = TankModel.HLCalcuationType.detailed
        End If

        'Tank- Specify the ambient temperature, which is used for all heat loss calculation.
        vesselHoldup.AmbientTemperature = Me.m_AmbTemp.Value

        'Tank- If Heat Loss option is simple, how to input overall U.
        'There are two input options, one is "Update U", which requires to input vessel wall mterial data to
        'calculate overall U; the other is to input Overall U directly.
        'If "Update U" option is selected, users need to input vessel wall metal thickness, heat capacity, and density,
        'and isulation thickness, heat capacity, and density. Here, the unit of Specific heat is kj/kg-K and 
        'the unit of Density is g/cm3 or 1000 kg/m3
        If Me.HeatLoss = Common.en_DynTankHeatLoss.Simple Then
            ' The marker means "not given": the holdup keeps its own overall U, which the
            ' write-back later stores here.
            If Me.m_OverallU.Value <> -32767 Then
                vesselHoldup.OverallU = Me.m_OverallU.Value
            End If
        End If

        'Tank- If Heat Loss option is detailed, users need to specify how to calculate heat transfer coefficients.
        'There are two options, one is  "Update U", the other is "Input U".
        'If "Update U" option is selected, users need to specify tank wall materials (metal and insulation). The heat 
        'tranfer model will update values of inside Vapour, Inside liquid and vapour-liquid interface heat transfer 
        'coefficients, Uov,LV and Uil,V based on the model. Users need to specify the values of outside U, Uo, if it 
        'is known. Otherwise, the model will use the default value, 10 kcal/h-m2-K or 11.63 j/s-m2-K. Users can 
        'manually modify the value after calculation is converged.

        'If "Input U" option is used, users need to manually input initial values of Inside Vapor, Iside liquid and 
        'vapor-liquid interface heat transfer coefficients, UiV, UiL, and Uv,l. 
        'For changes of heat loss options, there are the following underlying logics: 
        '   -- When from Adiabatic to Simple: default value of Overall U (10 kcal/h-m2-K) is used. User can modify its value. 
        '      Or the value before becoming Adiabatic can be reused if it is available.
        '      We cache the value when it is changed from Simple to Adiabatic.
        '   -- When from Adiabatic to Detailed: overrided the updated/reported values of materials, heat transfer coefficients.
        '      The default values are used if user does not define new values.
        '   -- When from Simple to Detailed: add properties of materials; Values of materials properties before become Simple can be reused.
        '      In this operation, user defined values may be overrided. We cache values of materials properties when it is changed 
        '      from Detailed to Simple.
        '   -- When from Detailed to Simple: Values of materials properties before become Simple is cached. Adjust the Overall U based
        '      on Update U option.
        'After Calculation:
        '   -- The current values are reported and used for dynamic calculation

        If Me.HeatLoss = Common.en_DynTankHeatLoss.Detailed Then

            ' Each input is passed only when it is neither the marker nor zero. A zero therefore
            ' behaves like "not given": the holdup's value is used and is later reported in its
            ' place.
            If (Me.m_MetalThk.Value <> -32767) And (Me.m_MetalThk.Value <> 0) Then vesselHoldup.MetalThk = Me.m_MetalThk.Value
            If (Me.m_MetalConductivity.Value <> -32767) And (Me.m_MetalConductivity.Value <> 0) Then vesselHoldup.MetalConductivity = Me.m_MetalConductivity.Value
            If (Me.m_MetalSpecificHeat.Value <> -32767) And (Me.m_MetalSpecificHeat.Value <> 0) Then vesselHoldup.MetalCp = Me.m_MetalSpecificHeat.Value
            If (Me.m_MetalDensity.Value <> -32767) And (Me.m_MetalDensity.Value <> 0) Then vesselHoldup.MetalDensity = Me.m_MetalDensity.Value

            ' For insulation thickness only the marker is skipped; zero is passed through.
            If Me.m_InsulationThk.Value <> -32767 Then vesselHoldup.InsulationThk = Me.m_InsulationThk.Value
            If (Me.m_InsulationConductivity.Value <> -32767) And (Me.m_InsulationConductivity.Value <> 0) Then vesselHoldup.InsulationConductivity = Me.m_InsulationConductivity.Value
            If (Me.m_InsulationSpecificHeat.Value <> -32767) And (Me.m_InsulationSpecificHeat.Value <> 0) Then vesselHoldup.InsulationCp = Me.m_InsulationSpecificHeat.Value
            If (Me.m_InsulationDensity.Value <> -32767) And (Me.m_InsulationDensity.Value <> 0) Then vesselHoldup.InsulationDensity = Me.m_InsulationDensity.Value

            If (Me.m_InsideVapU.Value <> -32767) And (Me.m_InsideVapU.Value <> 0) Then vesselHoldup.InsideVapU = Me.m_InsideVapU.Value
            If (Me.m_InsideLiqU.Value <> -32767) And (Me.m_InsideLiqU.Value <> 0) Then vesselHoldup.InsideLiqU = Me.m_InsideLiqU.Value
            If (Me.m_OutsideU.Value <> -32767) And (Me.m_OutsideU.Value <> 0) Then vesselHoldup.OutsideU = Me.m_OutsideU.Value
            If (Me.m_VapLiqU.Value <> -32767) And (Me.m_VapLiqU.Value <> 0) Then vesselHoldup.VaptoLiqU = Me.m_VapLiqU.Value

            If Me.UOption = Common.en_DynTankDetailedUOption.UpdateU Then
                iutype = TankModel.DetailedUType.UpdateU
            Else
                iutype = TankModel.DetailedUType.InputU
            End If
            ' With auto-selection on, none of the stored C and m pairs reaches the holdup.
            If Me.m_AutoSelectCm.Value Then
                vesselHoldup.AutoSelectCm = True
            Else
                vesselHoldup.AutoSelectCm = False

                ' Passed exactly as stored, with no marker or zero check.
                vesselHoldup.VapourWallC = Me.m_VapWallC.Value
                vesselHoldup.VapourWallm = Me.m_VapWallm.Value

                vesselHoldup.LiquidWallC = Me.m_LiqWallC.Value
                vesselHoldup.LiquidWallm = Me.m_LiqWallm.Value
                vesselHoldup.AirC = Me.m_AirWallC.Value
                vesselHoldup.Airm = Me.m_AirWallm.Value
                vesselHoldup.VapourLiquidC = Me.m_VapLiqC.Value
                vesselHoldup.VapourLiquidm = Me.m_VapLiqm.Value
            End If

        End If

        'operation mode
        If Me.OpMode = Common.en_DynTankOpMode.Adiabatic Then
            tankOpMode = TankModel.OperatingMode.Adiabatic
        Else
            If Me.OpMode = Common.en_DynTankOpMode.FireDuty Then
                tankOpMode = TankModel.OperatingMode.FireDuty

                ' Each coefficient left at -32767 is skipped and the holdup's own value stands.
                ' All five are reported back afterwards.
                If Me.m_HeatFluxC1.Value <> -32767 Then vesselHoldup.HeatFluxC1 = Me.m_HeatFluxC1.Value
                If Me.m_HeatFluxC2.Value <> -32767 Then vesselHoldup.HeatFluxC2 = Me.m_HeatFluxC2.Value
                If Me.m_HeatFluxC3.Value <> -32767 Then vesselHoldup.HeatFluxC3 = Me.m_HeatFluxC3.Value
                If Me.m_HeatFluxC4.Value <> -32767 Then vesselHoldup.HeatFluxC4 = Me.m_HeatFluxC4.Value
                If Me.m_HeatFluxC5.Value <> -32767 Then vesselHoldup.HeatFluxC5 = Me.m_HeatFluxC5.Value

            Else
                If Me.OpMode = Common.en_DynTankOpMode.FireAPI521 Then
                    tankOpMode = TankModel.OperatingMode.FireAPI

                    ' Scaled by 1000 on the way in, so the default 43.1924 becomes 43192.4. C2, C4
                    ' and C5 are fixed below, whatever is stored in their sim vars.
                    If Me.m_HeatFluxC1API.Value <> -32767 Then vesselHoldup.HeatFluxC1 = Me.m_HeatFluxC1API.Value * 1000
                    vesselHoldup.HeatFluxC2 = 0.82
                    If Me.m_HeatFluxC3.Value <> -32767 Then vesselHoldup.HeatFluxC3 = Me.m_HeatFluxC3.Value

                    vesselHoldup.HeatFluxC4 = 0.0
                    vesselHoldup.HeatFluxC5 = 0.0
                Else
                    'Tank- If Fire- StephanBoltzmann method is used, two additional input are used, which are flame emissivity
                    'and vessel wall emissivity
                    tankOpMode = TankModel.OperatingMode.FireStephanBoltzmann
                    If Me.m_FlameEmissivity.Value <> -32767 Then vesselHoldup.FlameEmissivity = Me.m_FlameEmissivity.Value
                    If Me.m_VesselEmissivity.Value <> -32767 Then vesselHoldup.VesselEmissivity = Me.m_VesselEmissivity.Value
                    If Me.m_FlameTemperature.Value <> -32767 Then vesselHoldup.FlameTemperature = Me.m_FlameTemperature.Value
                    ' Sets the same ambient temperature that was already passed before the
                    ' heat-loss block.
                    vesselHoldup.AmbientTemperature = Me.m_AmbTemp.Value
                End If

            End If

        End If

        'Tank - Specify the initial composition
        If currentTime = 0 Then
            'Normally, the unit in SI, default SI
            Me.m_InitialComposition = New Composition()
            ' Time zero only. The source composition is copied into the snapshot and then into the
            ' boundary, which from then on carries the changing composition.
            Me.m_InitialComposition.CopyFrom(CType(srcValve.SrcData.Composition, BaseObject))

            'copy to tank stream
            srcValve.DynamicBoundary.CurrentComposition.CopyFrom(CType(Me.m_InitialComposition, BaseObject))

        End If

        'Create a valve input stream based on composition
        Dim pPkg As BelneLia.Hydraulics.PropertyUtilities.IPhysicalPropertyPackage = Nothing
        Dim tempStream As BelneLia.Hydraulics.PropertyUtilities.IFlowStream = Nothing
        ' Fills pPkg and tempStream from the source data. Both are rebuilt on every call.
        srcValve.SrcData.CreatePPkgStream(pPkg, tempStream)

        'Set the initial phase composition
        PPkgUtil.SetOverallPhaseComposition(srcValve.DynamicBoundary.CurrentComposition, tempStream)

        'Set Pressure and temperature, changed from calculation, not updatable

        Dim valvePres As Double = srcValve.SrcData.PresCalc.Value
        ' The boundary values left by the previous step; the temperature therefore lags by one
        ' step.
        Dim tankT As Double = srcValve.DynamicBoundary.CurrentTemperature.Value 'lag
        Dim tankPres As Double = srcValve.DynamicBoundary.CurrentPressure.Value
        ' The solver's integration step, which is the interval the balance integrates over.
        Dim stepsize As Double = FlarenetApplication.Instance.GetSolver().Dynamic.Integrator.StepSize.Value
        Dim EndTime As Double = FlarenetApplication.Instance.GetSolver().Dynamic.Integrator.EndTime.Value

        ' Phase 0 of the new stream takes the tank's conditions before ConfigureVessel reads it.
        tempStream.GetPhaseByID(0).Temperature.Value = tankT
        tempStream.GetPhaseByID(0).Pressure.Value = tankPres

        ' Runs before the test below, which reads LiqHeight and VesselHeight from the holdup.
        vesselHoldup.ConfigureVessel(tempStream, pPkg)

        'Do tank modeling
        Dim outFR As Double = 0.0
        ' Returns zero flow, with no balance and no write-back, when the stream has one phase, the
        ' phase with ID 1 has type code 4, and the liquid height is below the vessel height. The
        ' sim vars and the boundary are left as they were, so the next step starts from the same
        ' state.
        If tempStream.NumberOfPhases = 1 And tempStream.GetPhaseByID(1).PhaseType = 4 And vesselHoldup.LiqHeight < vesselHoldup.VesselHeight Then
            outFR = 0.0
            myCase.SetCurrentUnit(sysUnit)
            Return outFR
        End If

        Dim valveInStream As IFlowStream = Nothing
        ' The holdup builds the valve's inlet stream from the tank stream.
        valveInStream = vesselHoldup.SetValveInput(tempStream, pPkg)

        'Calculate Valve mass flow rate, note different valve model may different
        Dim startPipe As Pipe = TryCast(srcValve.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint), Pipe)
        ' If no pipe is connected at the start point, the marker -32767 is passed as the diameter.
        Dim pipeID As Double = If(startPipe Is Nothing, -32767.0, startPipe.InternalDiameter.Value)

        ' The valve model computes the mass flow from the lagged tank temperature and pressure and
        ' the source's calculated pressure.
        outFR = valve.CalculateMassflow(valveInStream, pPkg, tankT, tankPres, valvePres, pipeID)

        ' Integrates over stepsize with the flow held at outFR. The heat-loss, U and
        ' operating-mode selections are applied here.
        vesselHoldup.DoBalance(tempStream, pPkg, valveInStream, stepsize, outFR, tankHLType, iutype, tankOpMode)

        'report the value

        Me.m_Volume.Value = vesselHoldup.VesselVolume
        Me.m_Area.Value = vesselHoldup.VesselArea
        Me.m_TotalArea.Value = vesselHoldup.VesselTotalArea

        ' The boundary keeps the running pressure and temperature for the next call.
        srcValve.DynamicBoundary.CurrentPressure.Value = vesselHoldup.VesselPressure
        srcValve.DynamicBoundary.CurrentTemperature.Value = vesselHoldup.VesselTemperature
        Me.m_TotalMass.Value = vesselHoldup.VesselTotalMass
        Me.m_TotalMoles.Value = vesselHoldup.VesselTotalMoles
        Me.m_VapMass.Value = vesselHoldup.VesselVapMass
        Me.m_LiqMass.Value = vesselHoldup.VesselLiqMass
        Me.m_VapMoles.Value = vesselHoldup.VesselVapMoles
        Me.m_LiqMoles.Value = vesselHoldup.VesselLiqMoles
        Me.m_VapRho.Value = vesselHoldup.VesselVapRho
        Me.m_LiqRho.Value = vesselHoldup.VesselLiqRho
        Me.m_VapMW.Value = vesselHoldup.VesselVapMW
        Me.m_LiqMW.Value = vesselHoldup.VesselLiqMW

        Me.m_DeltaVapLiq.Value = vesselHoldup.DeltaVapLiq

        Dim tPhase As BelneLia.Hydraulics.PropertyUtilities.IPhase = tempStream.GetPhaseByID(0)
        ' The basis is set to mole fractions before the per-compound values are written.
        srcValve.DynamicBoundary.CurrentComposition.Basis.Value = Common.en_Basis.MoleFractions

        For i As Integer = 0 To tPhase.NumberOfCompounds - 1

            ' The composition carried to the next step is phase 0's mole fractions after the
            ' balance.
            srcValve.DynamicBoundary.CurrentComposition(i) = tPhase.ComponentMoleFractions(i).Value

        Next

        ' Written only at time zero, so the initial height resolved on the first step is what
        ' later steps pass back.
        If currentTime = 0 Then Me.m_InitLiqHeight.Value = vesselHoldup.InitLiqHeight
        Me.m_LiqHeight.Value = vesselHoldup.LiqHeight
        Me.m_LiqVolume.Value = vesselHoldup.LiqVol
        Me.m_VapVolume.Value = vesselHoldup.VapVol

        Me.m_InnerTemperature.Value = vesselHoldup.InnerTemperature
        Me.m_OuterTemperature.Value = vesselHoldup.OuterTemperature
        Me.m_MiddleTemperature.Value = vesselHoldup.MiddleTemperature

        ' Reports the U values and material properties the holdup used, replacing the inputs,
        ' including any that were skipped as zero or marker.
        If Me.HeatLoss = Common.en_DynTankHeatLoss.Detailed Then
            Me.m_InsideLiqU.Value = vesselHoldup.InsideLiqU
            Me.m_InsideVapU.Value = vesselHoldup.InsideVapU
            Me.m_OutsideU.Value = vesselHoldup.OutsideU
            Me.m_VapLiqU.Value = vesselHoldup.VaptoLiqU
            Me.m_MetalThk.Value = vesselHoldup.MetalThk
            Me.m_MetalConductivity.Value = vesselHoldup.MetalConductivity
            Me.m_MetalDensity.Value = vesselHoldup.MetalDensity
            Me.m_MetalSpecificHeat.Value = vesselHoldup.MetalCp
            Me.m_InsulationThk.Value = vesselHoldup.InsulationThk
            Me.m_InsulationDensity.Value = vesselHoldup.InsulationDensity
            Me.m_InsulationConductivity.Value = vesselHoldup.InsulationConductivity
            Me.m_InsulationSpecificHeat.Value = vesselHoldup.InsulationCp
        End If

        ' In Simple mode the overall U the holdup used replaces the input, including the marker.
        If Me.HeatLoss = Common.en_DynTankHeatLoss.Simple Then
            Me.m_OverallU.Value = vesselHoldup.OverallU
        End If

        ' FireDuty reports all five coefficients. FireAPI521 reports only C1 (the scaled value)
        ' and C3, leaving HeatFluxC1API as entered. The radiation mode reports the emissivities
        ' but not the flame temperature.
        If Me.OpMode = Common.en_DynTankOpMode.FireDuty Then
            Me.m_HeatFluxC1.Value = vesselHoldup.HeatFluxC1
            Me.m_HeatFluxC2.Value = vesselHoldup.HeatFluxC2
            Me.m_HeatFluxC3.Value = vesselHoldup.HeatFluxC3
            Me.m_HeatFluxC4.Value = vesselHoldup.HeatFluxC4
            Me.m_HeatFluxC5.Value = vesselHoldup.HeatFluxC5
        End If
        If Me.OpMode = Common.en_DynTankOpMode.FireAPI521 Then

            Me.m_HeatFluxC1.Value = vesselHoldup.HeatFluxC1
            Me.m_HeatFluxC3.Value = vesselHoldup.HeatFluxC3
        End If
        If Me.OpMode = Common.en_DynTankOpMode.FireStephanBoltzmann Then
            Me.m_FlameEmissivity.Value = vesselHoldup.FlameEmissivity
            Me.m_VesselEmissivity.Value = vesselHoldup.VesselEmissivity
        End If

        'finally, reset the unit
        myCase.SetCurrentUnit(sysUnit)

        Return outFR
    End Function

    ''' <summary>
    ''' Builds a new instance through the public constructor and fills it with CopyFrom, so the copy
    ''' holds exactly what CopyFrom transfers.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim retVal As New DynamicTankModel()
        retVal.CopyFrom(Me)
        Return retVal
    End Function

    ''' <summary>
    ''' Copies each sim var of this object from the source's entry with the same PropertyName, in SI
    ''' units.
    ''' </summary>
    Public Overrides Function CopyFrom(bo As BaseObject) As Boolean

        Dim retVal As Boolean = True
        For Each spv As SimVarBase In Me.SimVars
            ' bo must resolve every PropertyName this object has, including the enum and Boolean
            ' sim vars.
            spv.CopyValue(bo(spv.PropertyName).InternalValueAsObject, Common.en_Units.SI)
        Next
        ' Always True; the return value carries no status.
        Return retVal
    End Function

    #End Region

    #Region "Constructors"

    ''' <summary>
    ''' Serialization constructor; it defers entirely to BaseObject.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New()
        MyBase.new()
    End Sub

    #End Region

    Private m_HeatLoss As EnumSimVar(Of Common.en_DynTankHeatLoss)
    Private m_UOption As EnumSimVar(Of Common.en_DynTankDetailedUOption)
    Private m_OpMode As EnumSimVar(Of Common.en_DynTankOpMode)
    Private m_Height As DoubleSimVar
    Private m_Diameter As DoubleSimVar
    ''' <summary>
    ''' Holds the input before the first step and the resolved starting height after it.
    ''' </summary>
    Private m_InitLiqHeight As DoubleSimVar
    Private m_IsInitLiqHeightSpecified As BooleanSimVar
    Private m_OverallU As DoubleSimVar
    Private m_AmbTemp As DoubleSimVar

    Private m_MetalThk As DoubleSimVar
    Private m_InsulationThk As DoubleSimVar
    Private m_MetalConductivity As DoubleSimVar
    Private m_InsulationConductivity As DoubleSimVar
    Private m_MetalSpecificHeat As DoubleSimVar
    Private m_InsulationSpecificHeat As DoubleSimVar
    Private m_MetalDensity As DoubleSimVar
    Private m_InsulationDensity As DoubleSimVar
    Private m_InsideVapU As DoubleSimVar
    Private m_InsideLiqU As DoubleSimVar
    Private m_OutsideU As DoubleSimVar
    Private m_VapLiqU As DoubleSimVar
    Private m_VapWallC As DoubleSimVar
    Private m_VapWallm As DoubleSimVar
    Private m_LiqWallC As DoubleSimVar
    Private m_LiqWallm As DoubleSimVar
    Private m_VapLiqC As DoubleSimVar
    Private m_VapLiqm As DoubleSimVar
    Private m_AirWallC As DoubleSimVar
    Private m_AirWallm As DoubleSimVar
    Private m_AutoSelectCm As BooleanSimVar
    Private m_HeatFluxC1API As DoubleSimVar
    Private m_HeatFluxC1 As DoubleSimVar
    Private m_HeatFluxC2 As DoubleSimVar
    Private m_HeatFluxC3 As DoubleSimVar
    Private m_HeatFluxC4 As DoubleSimVar
    Private m_HeatFluxC5 As DoubleSimVar
    Private m_InitWettedArea As DoubleSimVar
    Private m_FlameEmissivity As DoubleSimVar
    Private m_VesselEmissivity As DoubleSimVar
    Private m_FlameTemperature As DoubleSimVar
    ''' <summary>
    ''' Read by DoTankModeling only on the time-zero step.
    ''' </summary>
    Private m_VesselPressure As DoubleSimVar
    Private m_VesselTemperature As DoubleSimVar
    Private m_Volume As DoubleSimVar
    Private m_Area As DoubleSimVar
    Private m_TotalArea As DoubleSimVar
    ''' <summary>
    ''' This group up to DeltaVapLiq forms the state that DoTankModeling writes after each balance
    ''' and reads back on the next step.
    ''' </summary>
    Private m_LiqHeight As DoubleSimVar
    Private m_LiqVolume As DoubleSimVar
    Private m_VapVolume As DoubleSimVar
    Private m_InnerTemperature As DoubleSimVar
    Private m_MiddleTemperature As DoubleSimVar
    Private m_OuterTemperature As DoubleSimVar
    Private m_VesselDensity As DoubleSimVar
    Private m_TotalMass As DoubleSimVar
    Private m_TotalMoles As DoubleSimVar
    Private m_VapMass As DoubleSimVar
    Private m_VapMoles As DoubleSimVar
    Private m_VapRho As DoubleSimVar
    Private m_VapMW As DoubleSimVar
    Private m_LiqMass As DoubleSimVar
    Private m_LiqMoles As DoubleSimVar
    Private m_LiqRho As DoubleSimVar
    Private m_LiqMW As DoubleSimVar
    Private m_DeltaVapLiq As DoubleSimVar

    Private m_InitLiqVolume As DoubleSimVar
    ''' <summary>
    ''' A plain field, not a sim var, assigned only on the time-zero step.
    ''' </summary>
    Private m_InitialComposition As Composition

End Class
