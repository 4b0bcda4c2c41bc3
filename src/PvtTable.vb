' Describes a pressure-temperature property table for a fluid. It holds the pressure and
' temperature bounds, the VLE and enthalpy methods, a basis composition and, optionally, a source
' whose tank conditions set the composition. CreateHydraulicsTable takes a property package from
' the current case for the chosen VLE method and fills the 40-point pressure and temperature grids
' through SetTablePTData. It then builds a stream from the composition, may replace that
' composition with the flashed liquid of a tank source, and initialises the interpolating table on
' the grids. The bounds decide whether each grid uses fixed points or is spread between the
' bounds, and CopyFrom, Clone and the serialisation members carry the settings between instances.
Imports Fnet
Imports FnetResources
Imports System.Globalization
Imports fnetengine
Imports AspenTech.Hydraulics.PropertyUtilities
Imports AspenTech.Hydraulics.Framework

<Serializable()> _
Public Class PVTTable
    Inherits BaseObject

#Region "Member Variables"
    ''' <summary>
    ''' SetTablePTData compares the stored bounds with exactly these values to choose the fixed
    ''' grids, and SetDefaultTableBounds writes them back.
    ''' </summary>
    Friend Const DEFAULT_MAXP As Double = 1.0E+24
    Friend Const DEFAULT_MINP As Double = 1.0E-24
    Friend Const DEFAULT_MAXT As Double = 9999.9
    Friend Const DEFAULT_MINT As Double = -272.0
    ''' <summary>
    ''' Sets the number of grid points on each axis. Both arrays are sized from it, and each spread
    ''' grid takes NUMPTS - 1 = 39 steps.
    ''' </summary>
    Friend Const NUMPTS As Integer = 40
#End Region

#Region "Object Iports"

    ''' <summary>
    ''' SetTablePTData fills this array in Pa each time CreateHydraulicsTable runs. The property
    ''' returns the array itself, so callers see its current entries and can change them.
    ''' </summary>
    Private m_PressurePts As Double() = New Double(NUMPTS - 1) {}
    <Excluded()> _
    Public ReadOnly Property Pressures() As Double()
        Get
            Return m_PressurePts
        End Get
    End Property

    Private m_MinPressure As DoubleSimVar
    Public ReadOnly Property MinimumPressure() As DoubleSimVar
        Get
            Return m_MinPressure
        End Get
    End Property

    Private m_MaxPressure As DoubleSimVar
    Public ReadOnly Property MaximumPressure() As DoubleSimVar
        Get
            Return m_MaxPressure
        End Get
    End Property

    ''' <summary>
    ''' SetTablePTData fills this array in K. Like Pressures, the property returns the array itself.
    ''' </summary>
    Private m_TemperaturePts As Double() = New Double(NUMPTS - 1) {}
    <Excluded()> _
    Public ReadOnly Property Temperatures() As Double()
        Get
            Return m_TemperaturePts
        End Get
    End Property

    Private m_MinTemperature As DoubleSimVar
    Public ReadOnly Property MinimumTemperature() As DoubleSimVar
        Get
            Return m_MinTemperature
        End Get
    End Property

    Private m_MaxTemperature As DoubleSimVar
    Public ReadOnly Property MaximumTemperature() As DoubleSimVar
        Get
            Return m_MaxTemperature
        End Get
    End Property

    Private m_VLEMethod As EnumSimVar(Of Solver.en_OptionsVLE)
    Public Property VLEMethod() As Solver.en_OptionsVLE
        Get
            Return m_VLEMethod.Value
        End Get
        Set(ByVal value As Solver.en_OptionsVLE)
            m_VLEMethod.Value = value
        End Set
    End Property

    Private m_EnthalpyMethod As EnumSimVar(Of Solver.en_OptionsEnthalpy)
    Public Property EnthalpyMethod() As Solver.en_OptionsEnthalpy
        Get
            Return m_EnthalpyMethod.Value
        End Get
        Set(ByVal value As Solver.en_OptionsEnthalpy)
            m_EnthalpyMethod.Value = value
        End Set
    End Property

    ''' <summary>
    ''' CreateHydraulicsTable loads the mole fractions of this composition into the table stream.
    ''' The setter swaps the reference, while CopyFrom copies values into the existing object.
    ''' </summary>
    Private m_Composition As Composition
    Public Property BasisComposition() As Composition
        Get
            Return m_Composition
        End Get
        Set(ByVal value As Composition)
            m_Composition = value
        End Set
    End Property

    ''' <summary>
    ''' Decides whether CreateHydraulicsTable uses BasisComposition as entered or tries to take it
    ''' from the tank of the source named in AssociatedSourceName.
    ''' </summary>
    Private m_CompositionSource As EnumSimVar(Of Common.en_PVTTableCompositionSource)
    <Excluded()> _
    Public Property CompositionSource() As Common.en_PVTTableCompositionSource
        Get
            Return m_CompositionSource.Value
        End Get
        Set(ByVal value As Common.en_PVTTableCompositionSource)
            m_CompositionSource.Value = value
        End Set
    End Property

    ''' <summary>
    ''' CreateHydraulicsTable looks up the source with this name, case-insensitively, only when
    ''' CompositionSource is CopyFromTank.
    ''' </summary>
    Private m_SourceName As String
    <Excluded()> _
    Public Property AssociatedSourceName() As String
        Get
            Return m_SourceName
        End Get
        Set(ByVal value As String)
            m_SourceName = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' This runs after MyBase.New and writes straight to m_VLEMethod and m_EnthalpyMethod, so it
    ''' relies on those sim vars already existing by then.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' Initialise variables

        m_Composition = New Composition

        m_VLEMethod.Value = Solver.en_OptionsVLE.PengRobinson
        m_EnthalpyMethod.Value = Solver.en_OptionsEnthalpy.PengRobinson
    End Sub

    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()

        ' The bounds start at the default constants, so a new table uses the fixed grids until a
        ' bound is changed.
        m_MinPressure = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "MinimumPressure"), "MinimumPressure", DEFAULT_MINP, Common.en_UnitEnum.Pressure)

        m_MaxPressure = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "MaximumPressure"), "MaximumPressure", DEFAULT_MAXP, Common.en_UnitEnum.Pressure)

        m_MinTemperature = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "MinimumTemperature"), "MinimumTemperature", DEFAULT_MINT, Common.en_UnitEnum.Temperature)

        m_MaxTemperature = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "MaximumTemperature"), "MaximumTemperature", DEFAULT_MAXT, Common.en_UnitEnum.Temperature)

        m_VLEMethod = CreateSimVar(Of Solver.en_OptionsVLE)(New FlagPackage(True, True, True, True, False, ""), "VLEMethod", Solver.en_OptionsVLE.PengRobinson)

        m_EnthalpyMethod = CreateSimVar(Of Solver.en_OptionsEnthalpy)(New FlagPackage(True, True, True, True, False, ""), "EnthalpyMethod", Solver.en_OptionsEnthalpy.PengRobinson)

        m_CompositionSource = CreateSimVar(Of Common.en_PVTTableCompositionSource)(New FlagPackage(True, True, True, True, False, ""), "CompositionSource", Common.en_PVTTableCompositionSource.UserSpecify)

    End Sub

    ''' <summary>
    ''' Writes the exact constants back into all four bounds, which sends SetTablePTData back to the
    ''' fixed grids.
    ''' </summary>
    Public Sub SetDefaultTableBounds()
        m_MinPressure.InternalValue = DEFAULT_MINP
        m_MaxPressure.InternalValue = DEFAULT_MAXP
        m_MinTemperature.InternalValue = DEFAULT_MINT
        m_MaxTemperature.InternalValue = DEFAULT_MAXT
    End Sub

    ''' <summary>
    ''' Fills the two grids from the four bounds. Pressure and temperature are decided separately,
    ''' so one axis can use fixed points while the other is spread.
    ''' </summary>
    Private Sub SetTablePTData()

        ' Set the PT data for the table. If the bounds are the default values
        ' then use the fixed points, otherwise spread the points between the bounds
        If (m_MinPressure.InternalValue = DEFAULT_MINP And m_MaxPressure.InternalValue = DEFAULT_MAXP) Then
            ' <=== new spacing/layout of P, T points stable release 2007.2 ===>
            ' For presure (kPa):  50, 100, 200, 300, 400, 500, 600, 700, 800, 900, 1000, 1250, 1500
            ' ,1750, 2000, 2250, 2500, 2750, 3000, 3250, 3500, 3750, 4000, 5000, 6000, 7000, 
            ' 8500, 10000, 12500, 15000, 17500, 20000, 22500, 25000, 27500, 30000, 32500, 35000, 
            ' 37500, 40000
            Me.Pressures(0) = 50000
            Me.Pressures(1) = 100000
            Me.Pressures(2) = 200000
            Me.Pressures(3) = 300000
            Me.Pressures(4) = 400000
            Me.Pressures(5) = 500000
            Me.Pressures(6) = 600000
            Me.Pressures(7) = 700000
            Me.Pressures(8) = 800000
            Me.Pressures(9) = 900000
            Me.Pressures(10) = 1000000
            Me.Pressures(11) = 1250000
            Me.Pressures(12) = 1500000
            Me.Pressures(13) = 1750000
            Me.Pressures(14) = 2000000
            Me.Pressures(15) = 2250000
            Me.Pressures(16) = 2500000
            Me.Pressures(17) = 2750000
            Me.Pressures(18) = 3000000
            Me.Pressures(19) = 3250000
            Me.Pressures(20) = 3500000
            Me.Pressures(21) = 3750000
            Me.Pressures(22) = 4000000
            Me.Pressures(23) = 5000000
            Me.Pressures(24) = 6000000
            Me.Pressures(25) = 7000000
            Me.Pressures(26) = 8500000
            Me.Pressures(27) = 10000000
            Me.Pressures(28) = 12500000
            Me.Pressures(29) = 15000000
            Me.Pressures(30) = 17500000
            Me.Pressures(31) = 20000000
            Me.Pressures(32) = 22500000
            Me.Pressures(33) = 25000000
            Me.Pressures(34) = 27500000
            Me.Pressures(35) = 30000000
            Me.Pressures(36) = 32500000
            Me.Pressures(37) = 35000000
            Me.Pressures(38) = 37500000
            Me.Pressures(39) = 40000000

        Else
            ' Both pressure bounds must equal their defaults for the fixed grid. If only one
            ' differs, the spread grid runs between the stored bounds, default one included.
            ' PPoints gives how many of the 39 steps fall in each segment: 1, 9, 12, 3, 2, 12 and
            ' none.
            Dim PPoints() As Integer = {1, 9, 12, 3, 2, 12, 0}
            ' Each factor weights the steps in its segment, in the same ratios as the steps of the
            ' fixed grid. The total weight is 1 + 18 + 60 + 60 + 60 + 600 = 799, so the last
            ' point lands on MaxPress.
            Dim IncrFact() As Double = {1.0#, 2.0#, 5.0#, 20.0#, 30.0#, 50.0#, 0.0}

            ' The bounds are scaled by 1000 before use, which puts the spread grid on the same Pa
            ' scale as the fixed points.
            Dim MinPress As Double = m_MinPressure.InternalValue * 1000.0
            Dim MaxPress As Double = m_MaxPressure.InternalValue * 1000.0

            Dim NcumPoints(7) As Integer
            Dim SumP As Integer = 0
            For loop2 As Integer = 0 To 7 - 1
                SumP += PPoints(loop2)
            Next
            ' NcumPoints holds the last step index of each segment. With SumP = 39 every division
            ' is exact, and the running totals are 1, 10, 22, 25, 27, 39, 39.
            NcumPoints(0) = CInt(PPoints(0) * (PVTTable.NUMPTS - 1) / SumP)
            Dim SumDeltaP As Double = PPoints(0) * IncrFact(0)
            For loop2 As Integer = 1 To 7 - 1
                NcumPoints(loop2) = CInt(NcumPoints(loop2 - 1) + PPoints(loop2) * (PVTTable.NUMPTS - 1) / SumP)
                SumDeltaP = SumDeltaP + PPoints(loop2) * IncrFact(loop2)
            Next
            ' Dividing by 39 here and again in the loop cancels out, which leaves the total weight
            ' as the divisor of the span.
            SumDeltaP = SumDeltaP / SumP

            Me.Pressures(0) = MinPress
            For loop1 As Integer = 1 To PVTTable.NUMPTS - 1
                ' The unit step works out to (MaxPress - MinPress) / 799. For bounds of 100 and
                ' 10100 it is 1e7 / 799, about 12516 Pa, so the first step adds about 12516 and
                ' the next nine add about 25031 each.
                Dim AveragedP As Double = (MaxPress - MinPress) / SumDeltaP / (PVTTable.NUMPTS - 1)
                ' Each step takes the factor of the first segment whose end is at or past it. Step
                ' 1 takes 1, steps 2 to 10 take 2, 11 to 22 take 5, 23 to 25 take 20, 26 and 27
                ' take 30, and 28 to 39 take 50. The Else branch with factor 0 is not reached
                ' while NcumPoints(5) is 39.
                If loop1 <= NcumPoints(0) Then
                    AveragedP = IncrFact(0) * AveragedP
                ElseIf loop1 <= NcumPoints(1) Then
                    AveragedP = IncrFact(1) * AveragedP
                ElseIf loop1 <= NcumPoints(2) Then
                    AveragedP = IncrFact(2) * AveragedP
                ElseIf loop1 <= NcumPoints(3) Then
                    AveragedP = IncrFact(3) * AveragedP
                ElseIf loop1 <= NcumPoints(4) Then
                    AveragedP = IncrFact(4) * AveragedP
                ElseIf loop1 <= NcumPoints(5) Then
                    AveragedP = IncrFact(5) * AveragedP
                Else
                    AveragedP = IncrFact(6) * AveragedP
                End If
                ' Each point builds on the one before. Equal bounds give every point MinPress, and
                ' a maximum below the minimum gives a falling grid.
                Me.Pressures(loop1) = Me.Pressures(loop1 - 1) + AveragedP
            Next
        End If

        ' The same rule applies as for pressure: both temperature bounds must equal their defaults
        ' for the fixed points, which are in K.
        If (m_MinTemperature.InternalValue = DEFAULT_MINT And m_MaxTemperature.InternalValue = DEFAULT_MAXT) Then
            ' For Temperature: -100,  -75,  -50,  -25,  -10,    0,    5,   10,   15,   20,   25, 30, 
            '                    40,   45,   50,   55,   60,   65,   70,   75,   80,   85,   90, 95,
            '                   100,  110,  120,  130,  140,  150,  160,  170,  180,  200,  225, 250,
            '                   275, 300, 350, 400
            ' <=== new spacing/layout of P, T points stable release 2007.2 ===>
            Me.Temperatures(0) = 173.15
            Me.Temperatures(1) = 198.15
            Me.Temperatures(2) = 223.15
            Me.Temperatures(3) = 248.15
            Me.Temperatures(4) = 263.15
            Me.Temperatures(5) = 273.15
            Me.Temperatures(6) = 278.15
            Me.Temperatures(7) = 283.15
            Me.Temperatures(8) = 288.15
            Me.Temperatures(9) = 293.15
            Me.Temperatures(10) = 298.15
            Me.Temperatures(11) = 303.15

            Me.Temperatures(12) = 313.15
            Me.Temperatures(13) = 318.15
            Me.Temperatures(14) = 323.15
            Me.Temperatures(15) = 328.15
            Me.Temperatures(16) = 333.15
            Me.Temperatures(17) = 338.15
            Me.Temperatures(18) = 343.15
            Me.Temperatures(19) = 348.15
            Me.Temperatures(20) = 353.15
            Me.Temperatures(21) = 358.15
            Me.Temperatures(22) = 363.15
            Me.Temperatures(23) = 368.15
            Me.Temperatures(24) = 373.15
            Me.Temperatures(25) = 383.15
            Me.Temperatures(26) = 393.15
            Me.Temperatures(27) = 403.15
            Me.Temperatures(28) = 413.15
            Me.Temperatures(29) = 423.15
            Me.Temperatures(30) = 433.15
            Me.Temperatures(31) = 443.15
            Me.Temperatures(32) = 453.15
            Me.Temperatures(33) = 473.15
            Me.Temperatures(34) = 498.15
            Me.Temperatures(35) = 523.15

            Me.Temperatures(36) = 548.15
            Me.Temperatures(37) = 573.15
            Me.Temperatures(38) = 623.15
            Me.Temperatures(39) = 673.15
        Else
            ' The temperature spread is symmetric, with coarse steps at both ends and 20 unit
            ' steps in the middle. The step counts 1, 3, 5, 20, 5, 3, 2 sum to 39, and their
            ' weights 10, 5, 2, 1, 2, 5, 10 give a total of 10+15+10+20+10+15+20 = 100, so the
            ' last point lands on MaxTemp.
            Dim TPoints() As Integer = {1, 3, 5, 20, 5, 3, 2}
            Dim IncrFact() As Double = {10.0#, 5.0#, 2.0#, 1.0#, 2.0#, 5.0#, 10.0#}

            ' Adding 273.15 moves the stored bounds into K, so they are read as Celsius values.
            Dim MinTemp As Double = m_MinTemperature.InternalValue + 273.15
            Dim MaxTemp As Double = m_MaxTemperature.InternalValue + 273.15

            Dim NcumPoints(7) As Integer
            Dim SumT As Integer = 0
            For loop2 As Integer = 0 To 7 - 1
                SumT += TPoints(loop2)
            Next
            ' The running step totals here are 1, 4, 9, 29, 34, 37, 39, so the Else branch covers
            ' steps 38 and 39 with factor 10.
            NcumPoints(0) = CInt(TPoints(0) * (PVTTable.NUMPTS - 1) / SumT)
            Dim SumDeltaT As Double = TPoints(0) * IncrFact(0)
            For loop2 As Integer = 1 To 7 - 1
                NcumPoints(loop2) = CInt(NcumPoints(loop2 - 1) + TPoints(loop2) * (PVTTable.NUMPTS - 1) / SumT)
                SumDeltaT += TPoints(loop2) * IncrFact(loop2)
            Next
            SumDeltaT /= SumT
            Temperatures(0) = MinTemp
            For loop1 As Integer = 1 To PVTTable.NUMPTS - 1
                ' The unit step works out to (MaxTemp - MinTemp) / 100. For bounds of 0 and 100 it
                ' is 1 K. The grid runs 273.15, 283.15, then 5 K steps to 298.15, 2 K steps to
                ' 308.15, 1 K steps to 328.15, 2 K steps to 338.15, 5 K steps to 353.15 and 10 K
                ' steps to 373.15.
                Dim AveragedT As Double = (MaxTemp - MinTemp) / SumDeltaT / (PVTTable.NUMPTS - 1)
                If (loop1 <= NcumPoints(0)) Then
                    AveragedT = IncrFact(0) * AveragedT
                ElseIf (loop1 <= NcumPoints(1)) Then
                    AveragedT = IncrFact(1) * AveragedT
                ElseIf (loop1 <= NcumPoints(2)) Then
                    AveragedT = IncrFact(2) * AveragedT
                ElseIf (loop1 <= NcumPoints(3)) Then
                    AveragedT = IncrFact(3) * AveragedT
                ElseIf (loop1 <= NcumPoints(4)) Then
                    AveragedT = IncrFact(4) * AveragedT
                ElseIf (loop1 <= NcumPoints(5)) Then
                    AveragedT = IncrFact(5) * AveragedT
                Else
                    AveragedT = IncrFact(6) * AveragedT
                End If
                Temperatures(loop1) = Temperatures(loop1 - 1) + AveragedT
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the interpolating property table. SetTablePTData must run before Initialise reads
    ''' Pressures and Temperatures, and the stream composition must be final before the stream is
    ''' handed to Initialise.
    ''' </summary>
    Public Function CreateHydraulicsTable() As AspenTech.Hydraulics.PropertyUtilities.IPPPWithTableInterpolator

        Dim hydraTable As ImpIPPPWithTableInterpolator = New ImpIPPPWithTableInterpolator
        Dim hydraStream As IFlowStream = Nothing

        'Set Composition required for the HydraSolver
        hydraTable.PackageBase = IPPPOptionalPackageBaseEnum.Ppphydratable

        Dim hydraPropertyPkg As IPhysicalPropertyPackage = Nothing

        Dim srcPropType As Common.en_PropertySource
        'Set PropertyPackage according to PropertySource
        srcPropType = FlarenetApplication.Instance.CurrentCase.PropertySource
        ' CType throws if the case's active property system does not implement
        ' IPPkgForHydraSolver. Only the VLE method picks the package, and EnthalpyMethod is not
        ' passed here.
        Dim propSystem As IPPkgForHydraSolver = CType(FlarenetApplication.Instance.CurrentCase.CompManager.ActivePropSystem, IPPkgForHydraSolver)
        hydraPropertyPkg = propSystem.HydraSolverPropPkg(m_VLEMethod.Value) 'Command the selected VLE and Enthalpy

        hydraTable.InternalPropPackage = hydraPropertyPkg


        'Set pressure and temperature values in the table.
        SetTablePTData()

        'Set the properties of the table stream
        Dim nc As Integer = m_Composition.FractionArray.Length 'Composition data is set or read in the basis given by the composition data
        hydraStream = propSystem.CompInitStream(m_VLEMethod.Value)
        Dim vaporPhase As IPhase = hydraStream.GetPhaseByType(PhaseType.Vapor)
        ' The basis is switched to mole fractions before the loop, so the values read by index are
        ' read with that basis set. This also changes the basis of the stored composition itself.
        m_Composition.Basis.Value = Common.en_Basis.MoleFractions
        For i = 0 To nc - 1 'Number of components
            vaporPhase.ComponentMoleFractions(i).Value = m_Composition(i)
        Next

        ' With CopyFromTank, a tank source is flashed at its vessel pressure and temperature. If a
        ' liquid phase appears, its composition replaces the one loaded above; otherwise the
        ' entered composition stays.
        If CompositionSource = Common.en_PVTTableCompositionSource.CopyFromTank Then
            ' Names match case-insensitively. A missing match leaves armSource as Nothing, and
            ' the composition is then used as entered.
            Dim armSource As SourceBase = (From p In FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)()
                Where String.Compare(p.Name, Me.AssociatedSourceName, True) = 0).FirstOrDefault

            If armSource IsNot Nothing AndAlso armSource.DynamicBoundary.BoundaryType = Common.en_DynamicBoundaryType.Tank Then
                Dim pressure As Double = armSource.DynamicBoundary.DynTank.VesselPressure.Value
                Dim temperature As Double = armSource.DynamicBoundary.DynTank.VesselTemperature.Value
                ' The flash uses the package chosen above, on the same stream that is later passed
                ' to the table.
                hydraPropertyPkg.FlashStream(hydraStream, FlashType.TP, pressure, temperature)

                Dim liquidPhase As IPhase = hydraStream.GetPhaseByType(PhaseType.Liquid)

                If liquidPhase IsNot Nothing Then
                    ' The liquid mole fractions are copied one component at a time into the phase
                    ' with ID 0 and then normalised.
                    Dim vaporPhase1 As IPhase = hydraStream.GetPhaseByID(0)

                    For compIndex As Integer = 0 To vaporPhase1.NumberOfCompounds - 1
                        vaporPhase1.ComponentMoleFractions(compIndex).Value = liquidPhase.ComponentMoleFractions(compIndex).Value
                    Next
                    vaporPhase1.ComponentMoleFractions.Normalise()

                    ' The trace message names the source and goes to both the case's error message
                    ' manager and the current solver, only when the liquid composition was used.
                    Dim errMsg As String = String.Format(CultureInfo.InvariantCulture, Resources.Dynamics_PVTForTank, Me.AssociatedSourceName)

                    FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddTraceMessage(errMsg)
                    FlarenetApplication.Instance.CurrentCase.CurrentSolver.AddMessage(en_MessageType.Trace, "Solver", errMsg)
                End If
            End If
        End If

        ' Initialise receives the grid arrays filled above together with the prepared stream.
        hydraTable.Initialise(-1, _
                InterpolatorOptions.Closest, _
                PropertyType.Pressure, _
                Me.Pressures, _
                500000, _
                PropertyType.Temperature, _
                Me.Temperatures, _
                20, _
                hydraStream)

        hydraTable.Mode = False

        Return hydraTable

    End Function

#Region "Others"

    ''' <summary>
    ''' Copies the sim var values by property name in SI units first, then the members that are not
    ''' sim vars. VLEMethod and CompositionSource are set once more after the loop. CType throws
    ''' InvalidCastException when bo is not a PVTTable.
    ''' </summary>
    Public Overrides Function CopyFrom(ByVal bo As BaseObject) As Boolean

        ' Copy the SimValues
        For Each simVar As SimVarBase In SimVars
            simVar.CopyValue(bo(simVar.PropertyName).InternalValueAsObject, Common.en_Units.SI)
        Next


        Dim inData As PVTTable = CType(bo, PVTTable)

        ' The composition object held here is kept, and the source's values are copied into it.
        BasisComposition.CopyFrom(inData.BasisComposition)
        AssociatedSourceName = inData.AssociatedSourceName
        Me.VLEMethod = inData.VLEMethod
        Me.CompositionSource = inData.CompositionSource
        Return True

    End Function
#End Region
#Region "CloneMethod"

    Public Overrides Function Clone() As Object
        ' The clone gets its own Composition from the constructor, which CopyFrom then fills with
        ' this table's values.
        Dim clonedObject As New PVTTable
        clonedObject.CopyFrom(Me)
        Return clonedObject
    End Function
#End Region
#Region "Serialisation"

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        ' These keys must match the ones written in GetObjectData. Everything else comes from the
        ' base constructor.
        Me.m_SourceName = CStr(info.GetValue("SourceName", GetType(String)))
        Me.m_Composition = CType(info.GetValue("Composition", GetType(Composition)), Composition)
    End Sub

    ''' <summary>
    ''' Implement methods needed for serialisation
    ''' </summary>
    ''' <param name="info">The SerializationInfo to serialise to or from</param>
    ''' <param name="context">The StreamingContext used by the formatter to set the context of the serialisation operation</param>
    ''' <remarks></remarks>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        ' Only the source name and the composition are added beyond what the base writes.
        info.AddValue("SourceName", Me.m_SourceName, GetType(String))
        info.AddValue("Composition", Me.m_Composition, GetType(Composition))
    End Sub

#End Region
End Class
