' Stand-in for AspenTech.Hydraulics.PropertyUtilities (also spelled BelneLia.Hydraulics.PropertyUtilities,
' PhysProp): streams, phases, components, value holders and physical-property packages.
' Value holders, streams, phases and components are real; the native package flashes through
' NativeThermo; the PVT table interpolator answers from a table the native package flashes
' (TableInterpolator.vb). Aspen Properties (a host program) is not here: its package hands each flash
' on to the native thermodynamics (NativeThermo) with the stream's components and the VLE method it
' is given (Peng-Robinson or SRK), enthalpy by the same equation of state and no kij.

Imports System.Collections
Imports System.Collections.Generic

Namespace Global.AspenTech.Hydraulics.PropertyUtilities

#Region "Enumerations"
    ''' <summary>Phase kinds. Vapour (= Vapor = Gas) is 1; 4 is the (hydrocarbon) liquid.</summary>
    Public Enum PhaseType
        Fluid = 0
        Vapour = 1
        Vapor = 1
        Gas = 1
        Aqueous = 2
        Water = 2
        Solid = 3
        Liquid = 4
        Hydrocarbon = 4
        LiquidWhenGasFlow = 5
    End Enum

    ''' <summary>Phase ids of a stream: 0 is the overall (feed / hydraulic fluid) phase.</summary>
    Public Enum PhaseID
        Hydraulic_Fluid = 0
        LV = 0
        V = 0
    End Enum

    ''' <summary>Index into the 5 phase-property slots (bulk 0, vapour 1).</summary>
    Public Enum PhaseIndex
        PHASE_BULK = 0
        PHASE_VAP = 1
    End Enum

    ''' <summary>Phase ids of a flow stream (older spelling); vap is the overall phase 0.</summary>
    Public Enum en_FlowStream_Phases
        vap = 0
    End Enum

    ''' <summary>Flash specifications. The first flash argument is always the pressure.</summary>
    Public Enum FlashType
        TP = 0
        PT = 1
        TPFlash = 2
        Ph = 3
        HP = 4
        VapourFrac_P = 5
        NormalFlash = 6
    End Enum

    ''' <summary>How liquid phases are combined (2 is used by the framework).</summary>
    Public Enum CombinationMethodForLiquidPhases
        None = 0
        Separate = 1
        Combined = 2
    End Enum

    ''' <summary>Optional package base of the table interpolator.</summary>
    Public Enum IPPPOptionalPackageBaseEnum
        Ppphydratable = 0
    End Enum

    ''' <summary>Interpolation options of the table interpolator.</summary>
    Public Enum InterpolatorOptions
        Closest = 0
    End Enum

    ''' <summary>Table axis property.</summary>
    Public Enum PropertyType
        Pressure = 0
        Temperature = 1
    End Enum
#End Region

#Region "Value holders"
    ''' <summary>A real value holder; -32767 means empty.</summary>
    Public Interface IRealValue
        Property Value As Double
    End Interface

    ''' <summary>A real value holder; starts empty (-32767).</summary>
    <Serializable()>
    Public Class RealValue
        Implements IRealValue
        Private m_Value As Double = -32767
        Public Sub New()
        End Sub
        Public Sub New(ByVal value As Double)
            m_Value = value
        End Sub
        Public Property Value As Double Implements IRealValue.Value
            Get
                Return m_Value
            End Get
            Set(value As Double)
                m_Value = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Component mole fractions of a phase: one value per component, indexable and enumerable.
    ''' </summary>
    <Serializable()>
    Public Class RealValueCollection
        Implements IEnumerable(Of IRealValue)
        Private m_Items As New List(Of IRealValue)

        Default Public ReadOnly Property Item(ByVal index As Integer) As IRealValue
            Get
                Return m_Items(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        ''' <summary>Scales the values so they sum to one (empty values count as 0).</summary>
        Public Sub Normalise()
            Dim total As Double = 0
            For Each v As IRealValue In m_Items
                If v.Value <> -32767 AndAlso Not Double.IsNaN(v.Value) Then total += v.Value
            Next
            If total <= 0 Then Exit Sub
            For Each v As IRealValue In m_Items
                If v.Value <> -32767 AndAlso Not Double.IsNaN(v.Value) Then v.Value = v.Value / total Else v.Value = 0
            Next
        End Sub

        Friend Sub Add(ByVal value As Double)
            m_Items.Add(New RealValue(value))
        End Sub
        Friend Sub Clear()
            m_Items.Clear()
        End Sub
        Friend Function Copy() As RealValueCollection
            Dim c As New RealValueCollection()
            For Each v As IRealValue In m_Items
                c.Add(v.Value)
            Next
            Return c
        End Function

        Public Function GetEnumerator() As IEnumerator(Of IRealValue) Implements IEnumerable(Of IRealValue).GetEnumerator
            Return m_Items.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Items.GetEnumerator()
        End Function
    End Class
#End Region

#Region "Components"
    ''' <summary>A pure component as the property package sees it.</summary>
    Public Interface IComponent
        Property ID As Integer
        Property IsHypothetical As Boolean
        Property ComponentType As Integer
        Property Name As String
        ReadOnly Property MolecularWeight As IRealValue
        ReadOnly Property LiquidDensity As IRealValue
        ReadOnly Property NormalBoilingPoint As IRealValue
        ReadOnly Property CriticalPressure As IRealValue
        ReadOnly Property CriticalTemperature As IRealValue
        ReadOnly Property CriticalVolume As IRealValue
        ReadOnly Property HeatOfFormation As IRealValue
        ReadOnly Property Acentricity As IRealValue
        ReadOnly Property ViscosityThetaA As IRealValue
        ReadOnly Property ViscosityThetaB As IRealValue
        ReadOnly Property CostaldVolume As IRealValue
        ReadOnly Property CostaldAcentricity As IRealValue
        ''' <summary>Ideal-gas enthalpy coefficients, index 0 to 6.</summary>
        ReadOnly Property VapourEnthalpyCoeff(ByVal index As Integer) As IRealValue
    End Interface

    ''' <summary>A pure component (property holder).</summary>
    <Serializable()>
    Public Class Component
        Implements IComponent
#Region "Members"
        Private m_ID As Integer
        Private m_IsHypothetical As Boolean
        Private m_ComponentType As Integer
        Private m_Name As String = String.Empty
        Private m_MolecularWeight As New RealValue()
        Private m_LiquidDensity As New RealValue()
        Private m_NormalBoilingPoint As New RealValue()
        Private m_CriticalPressure As New RealValue()
        Private m_CriticalTemperature As New RealValue()
        Private m_CriticalVolume As New RealValue()
        Private m_HeatOfFormation As New RealValue()
        Private m_Acentricity As New RealValue()
        Private m_ViscosityThetaA As New RealValue()
        Private m_ViscosityThetaB As New RealValue()
        Private m_CostaldVolume As New RealValue()
        Private m_CostaldAcentricity As New RealValue()
        Private m_VapourEnthalpyCoeff As IRealValue() = {New RealValue(), New RealValue(), New RealValue(), New RealValue(), New RealValue(), New RealValue(), New RealValue()}
#End Region

        Public Sub New()
        End Sub

#Region "Properties"
        Public Property ID As Integer Implements IComponent.ID
            Get
                Return m_ID
            End Get
            Set(value As Integer)
                m_ID = value
            End Set
        End Property
        Public Property IsHypothetical As Boolean Implements IComponent.IsHypothetical
            Get
                Return m_IsHypothetical
            End Get
            Set(value As Boolean)
                m_IsHypothetical = value
            End Set
        End Property
        Public Property ComponentType As Integer Implements IComponent.ComponentType
            Get
                Return m_ComponentType
            End Get
            Set(value As Integer)
                m_ComponentType = value
            End Set
        End Property
        Public Property Name As String Implements IComponent.Name
            Get
                Return m_Name
            End Get
            Set(value As String)
                m_Name = value
            End Set
        End Property
        Public ReadOnly Property MolecularWeight As IRealValue Implements IComponent.MolecularWeight
            Get
                Return m_MolecularWeight
            End Get
        End Property
        Public ReadOnly Property LiquidDensity As IRealValue Implements IComponent.LiquidDensity
            Get
                Return m_LiquidDensity
            End Get
        End Property
        Public ReadOnly Property NormalBoilingPoint As IRealValue Implements IComponent.NormalBoilingPoint
            Get
                Return m_NormalBoilingPoint
            End Get
        End Property
        Public ReadOnly Property CriticalPressure As IRealValue Implements IComponent.CriticalPressure
            Get
                Return m_CriticalPressure
            End Get
        End Property
        Public ReadOnly Property CriticalTemperature As IRealValue Implements IComponent.CriticalTemperature
            Get
                Return m_CriticalTemperature
            End Get
        End Property
        Public ReadOnly Property CriticalVolume As IRealValue Implements IComponent.CriticalVolume
            Get
                Return m_CriticalVolume
            End Get
        End Property
        Public ReadOnly Property HeatOfFormation As IRealValue Implements IComponent.HeatOfFormation
            Get
                Return m_HeatOfFormation
            End Get
        End Property
        Public ReadOnly Property Acentricity As IRealValue Implements IComponent.Acentricity
            Get
                Return m_Acentricity
            End Get
        End Property
        Public ReadOnly Property ViscosityThetaA As IRealValue Implements IComponent.ViscosityThetaA
            Get
                Return m_ViscosityThetaA
            End Get
        End Property
        Public ReadOnly Property ViscosityThetaB As IRealValue Implements IComponent.ViscosityThetaB
            Get
                Return m_ViscosityThetaB
            End Get
        End Property
        Public ReadOnly Property CostaldVolume As IRealValue Implements IComponent.CostaldVolume
            Get
                Return m_CostaldVolume
            End Get
        End Property
        Public ReadOnly Property CostaldAcentricity As IRealValue Implements IComponent.CostaldAcentricity
            Get
                Return m_CostaldAcentricity
            End Get
        End Property
        Public ReadOnly Property VapourEnthalpyCoeff(ByVal index As Integer) As IRealValue Implements IComponent.VapourEnthalpyCoeff
            Get
                Return m_VapourEnthalpyCoeff(index)
            End Get
        End Property
#End Region
    End Class
#End Region

#Region "Phases"
    ''' <summary>One phase of a stream: its properties (per mass for H, S, Cp) and composition.</summary>
    Public Interface IPhase
        Property PhaseType As PhaseType
        ReadOnly Property Temperature As IRealValue
        ReadOnly Property Pressure As IRealValue
        ReadOnly Property Density As IRealValue
        ReadOnly Property Enthalpy As IRealValue
        ReadOnly Property Entropy As IRealValue
        ReadOnly Property Cp As IRealValue
        ReadOnly Property Cv As IRealValue
        ReadOnly Property MolecularWeight As IRealValue
        ReadOnly Property Viscosity As IRealValue
        ReadOnly Property SonicVelocity As IRealValue
        ReadOnly Property SurfaceTension As IRealValue
        ReadOnly Property Conductivity As IRealValue
        ReadOnly Property MassFraction As IRealValue
        ''' <summary>Phase mole fraction (quality).</summary>
        ReadOnly Property MolarFraction As IRealValue
        ReadOnly Property MolarVapourFraction As IRealValue
        ReadOnly Property ComponentMoleFractions As RealValueCollection
        ReadOnly Property NumberOfCompounds As Integer
        Function GetComponent(ByVal index As Integer) As IComponent
        Sub AddComponent(ByVal component As IComponent)
        Sub RemoveAllComponents()
    End Interface

    ''' <summary>A phase as held in a stream (all property values start empty).</summary>
    <Serializable()>
    Public Class Phase
        Implements IPhase, ICloneable, Framework.IHydraulicPhase
#Region "Members"
        Private m_PhaseType As PhaseType = PhaseType.Fluid
        Private m_Temperature As New RealValue()
        Private m_Pressure As New RealValue()
        Private m_Density As New RealValue()
        Private m_Enthalpy As New RealValue()
        Private m_Entropy As New RealValue()
        Private m_Cp As New RealValue()
        Private m_Cv As New RealValue()
        Private m_MolecularWeight As New RealValue()
        Private m_Viscosity As New RealValue()
        Private m_SonicVelocity As New RealValue()
        Private m_SurfaceTension As New RealValue()
        Private m_Conductivity As New RealValue()
        Private m_MassFraction As New RealValue()
        Private m_MolarFraction As New RealValue()
        Private m_MolarVapourFraction As New RealValue()
        Private m_MassFlowRate As New RealValue()
        Private m_PerCentAreaOccupied As New RealValue()
        Private m_Velocity As New RealValue()
        Private m_Components As New List(Of IComponent)
        Private m_ComponentMoleFractions As New RealValueCollection()
#End Region

#Region "Construction"
        Public Sub New()
        End Sub

        ''' <summary>Copy constructor: same components, composition and property values.</summary>
        Public Sub New(ByVal source As IPhase)
            If source Is Nothing Then Exit Sub
            m_PhaseType = source.PhaseType
            For i As Integer = 0 To source.NumberOfCompounds - 1
                m_Components.Add(source.GetComponent(i))
            Next
            m_ComponentMoleFractions = source.ComponentMoleFractions.Copy()
            m_Temperature.Value = source.Temperature.Value
            m_Pressure.Value = source.Pressure.Value
            m_Density.Value = source.Density.Value
            m_Enthalpy.Value = source.Enthalpy.Value
            m_Entropy.Value = source.Entropy.Value
            m_Cp.Value = source.Cp.Value
            m_Cv.Value = source.Cv.Value
            m_MolecularWeight.Value = source.MolecularWeight.Value
            m_Viscosity.Value = source.Viscosity.Value
            m_SonicVelocity.Value = source.SonicVelocity.Value
            m_SurfaceTension.Value = source.SurfaceTension.Value
            m_Conductivity.Value = source.Conductivity.Value
            m_MassFraction.Value = source.MassFraction.Value
            m_MolarFraction.Value = source.MolarFraction.Value
            m_MolarVapourFraction.Value = source.MolarVapourFraction.Value
            Dim hp As Framework.IHydraulicPhase = TryCast(source, Framework.IHydraulicPhase)
            If hp IsNot Nothing Then
                m_MassFlowRate.Value = hp.MassFlowRate.Value
                m_PerCentAreaOccupied.Value = hp.PerCentAreaOccupied.Value
                m_Velocity.Value = hp.Velocity.Value
            End If
        End Sub
#End Region

#Region "Properties"
        Public Property PhaseType As PhaseType Implements IPhase.PhaseType
            Get
                Return m_PhaseType
            End Get
            Set(value As PhaseType)
                m_PhaseType = value
            End Set
        End Property
        Public ReadOnly Property Temperature As IRealValue Implements IPhase.Temperature
            Get
                Return m_Temperature
            End Get
        End Property
        Public ReadOnly Property Pressure As IRealValue Implements IPhase.Pressure
            Get
                Return m_Pressure
            End Get
        End Property
        Public ReadOnly Property Density As IRealValue Implements IPhase.Density
            Get
                Return m_Density
            End Get
        End Property
        Public ReadOnly Property Enthalpy As IRealValue Implements IPhase.Enthalpy
            Get
                Return m_Enthalpy
            End Get
        End Property
        Public ReadOnly Property Entropy As IRealValue Implements IPhase.Entropy
            Get
                Return m_Entropy
            End Get
        End Property
        Public ReadOnly Property Cp As IRealValue Implements IPhase.Cp
            Get
                Return m_Cp
            End Get
        End Property
        Public ReadOnly Property Cv As IRealValue Implements IPhase.Cv
            Get
                Return m_Cv
            End Get
        End Property
        Public ReadOnly Property MolecularWeight As IRealValue Implements IPhase.MolecularWeight
            Get
                Return m_MolecularWeight
            End Get
        End Property
        Public ReadOnly Property Viscosity As IRealValue Implements IPhase.Viscosity
            Get
                Return m_Viscosity
            End Get
        End Property
        Public ReadOnly Property SonicVelocity As IRealValue Implements IPhase.SonicVelocity
            Get
                Return m_SonicVelocity
            End Get
        End Property
        Public ReadOnly Property SurfaceTension As IRealValue Implements IPhase.SurfaceTension
            Get
                Return m_SurfaceTension
            End Get
        End Property
        Public ReadOnly Property Conductivity As IRealValue Implements IPhase.Conductivity
            Get
                Return m_Conductivity
            End Get
        End Property
        Public ReadOnly Property MassFraction As IRealValue Implements IPhase.MassFraction
            Get
                Return m_MassFraction
            End Get
        End Property
        Public ReadOnly Property MolarFraction As IRealValue Implements IPhase.MolarFraction
            Get
                Return m_MolarFraction
            End Get
        End Property
        Public ReadOnly Property MolarVapourFraction As IRealValue Implements IPhase.MolarVapourFraction
            Get
                Return m_MolarVapourFraction
            End Get
        End Property
        Public ReadOnly Property MassFlowRate As IRealValue Implements Framework.IHydraulicPhase.MassFlowRate
            Get
                Return m_MassFlowRate
            End Get
        End Property
        Public ReadOnly Property PerCentAreaOccupied As IRealValue Implements Framework.IHydraulicPhase.PerCentAreaOccupied
            Get
                Return m_PerCentAreaOccupied
            End Get
        End Property
        Public ReadOnly Property Velocity As IRealValue Implements Framework.IHydraulicPhase.Velocity
            Get
                Return m_Velocity
            End Get
        End Property
        Public ReadOnly Property ComponentMoleFractions As RealValueCollection Implements IPhase.ComponentMoleFractions
            Get
                Return m_ComponentMoleFractions
            End Get
        End Property
        Public ReadOnly Property NumberOfCompounds As Integer Implements IPhase.NumberOfCompounds
            Get
                Return m_Components.Count
            End Get
        End Property
#End Region

#Region "Methods"
        Public Function GetComponent(ByVal index As Integer) As IComponent Implements IPhase.GetComponent
            Return m_Components(index)
        End Function

        ''' <summary>Adds a component with an empty (0) mole fraction.</summary>
        Public Sub AddComponent(ByVal component As IComponent) Implements IPhase.AddComponent
            m_Components.Add(component)
            m_ComponentMoleFractions.Add(0.0)
        End Sub

        Public Sub RemoveAllComponents() Implements IPhase.RemoveAllComponents
            m_Components.Clear()
            m_ComponentMoleFractions.Clear()
        End Sub

        ''' <summary>A copy sharing the component objects.</summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return New Phase(Me)
        End Function
#End Region
    End Class
#End Region

#Region "Streams"
    ''' <summary>
    ''' A material stream: phase 0 is the overall phase, phases 1..NumberOfPhases the present phases.
    ''' </summary>
    Public Interface IFlowStream
        ''' <summary>The phase with that id (0 = overall), or Nothing.</summary>
        Function GetPhaseByID(ByVal id As Integer) As IPhase
        ''' <summary>The first phase of that type, or Nothing when the phase is absent.</summary>
        Function GetPhaseByType(ByVal type As PhaseType) As IPhase
        Sub SetPhaseValueByID(ByVal id As Integer, ByVal phase As IPhase)
        ReadOnly Property MassFlowrate As IRealValue
        ''' <summary>Flow regime as text (name or number).</summary>
        Property FlowRegime As String
        ''' <summary>Number of phases besides the overall phase 0.</summary>
        Property NumberOfPhases As Integer
    End Interface

    ''' <summary>A material stream with an overall phase 0.</summary>
    <Serializable()>
    Public Class FlowStream
        Implements IFlowStream, ICloneable
#Region "Members"
        Protected m_Phases As New List(Of IPhase)
        Private m_MassFlowrate As New RealValue()
        Private m_FlowRegime As String = String.Empty
#End Region

        Public Sub New()
            m_Phases.Add(New Phase())
        End Sub

#Region "Properties"
        Public ReadOnly Property MassFlowrate As IRealValue Implements IFlowStream.MassFlowrate
            Get
                Return m_MassFlowrate
            End Get
        End Property
        Public Property FlowRegime As String Implements IFlowStream.FlowRegime
            Get
                Return m_FlowRegime
            End Get
            Set(value As String)
                m_FlowRegime = value
            End Set
        End Property
        ''' <summary>
        ''' Setting it adds phases (copies of the overall phase) or removes the last ones.
        ''' </summary>
        Public Property NumberOfPhases As Integer Implements IFlowStream.NumberOfPhases
            Get
                Return m_Phases.Count - 1
            End Get
            Set(value As Integer)
                If value < 0 Then value = 0
                While m_Phases.Count - 1 > value
                    m_Phases.RemoveAt(m_Phases.Count - 1)
                End While
                While m_Phases.Count - 1 < value
                    m_Phases.Add(New Phase(m_Phases(0)))
                End While
            End Set
        End Property
#End Region

#Region "Methods"
        Public Function GetPhaseByID(ByVal id As Integer) As IPhase Implements IFlowStream.GetPhaseByID
            If id < 0 OrElse id >= m_Phases.Count Then Return Nothing
            Return m_Phases(id)
        End Function

        Public Function GetPhaseByType(ByVal type As PhaseType) As IPhase Implements IFlowStream.GetPhaseByType
            For Each ph As IPhase In m_Phases
                If ph.PhaseType = type Then Return ph
            Next
            Return Nothing
        End Function

        ''' <summary>Puts a copy of phase at id (extends the stream when id is the next id).</summary>
        Public Sub SetPhaseValueByID(ByVal id As Integer, ByVal phase As IPhase) Implements IFlowStream.SetPhaseValueByID
            Dim copy As IPhase = New Phase(phase)
            If id < m_Phases.Count Then
                m_Phases(id) = copy
            ElseIf id = m_Phases.Count Then
                m_Phases.Add(copy)
            Else
                Throw New ArgumentOutOfRangeException("id")
            End If
        End Sub

        ''' <summary>A deep copy (phases copied, component objects shared).</summary>
        Public Overridable Function Clone() As Object Implements ICloneable.Clone
            Dim c As FlowStream = CType(Me.MemberwiseClone(), FlowStream)
            c.CopyFrom(Me)
            Return c
        End Function

        Protected Sub CopyFrom(ByVal source As FlowStream)
            m_Phases = New List(Of IPhase)
            For Each ph As IPhase In source.m_Phases
                m_Phases.Add(New Phase(ph))
            Next
            m_MassFlowrate = New RealValue(source.m_MassFlowrate.Value)
            m_FlowRegime = source.m_FlowRegime
        End Sub
#End Region
    End Class
#End Region

#Region "Property packages"
    ''' <summary>The flash service.</summary>
    Public Interface IPhysicalPropertyPackage
        ''' <summary>Flashes the stream in place; a is the pressure, b is T, H or the vapour fraction.</summary>
        Sub FlashStream(ByVal stream As IFlowStream, ByVal type As FlashType, ByVal a As Double, ByVal b As Double)
        ''' <summary>Flashes again keeping the composition.</summary>
        Sub ReflashStreamWithSameComposition(ByVal stream As IFlowStream, ByVal type As FlashType, ByVal a As Double, ByVal b As Double)
    End Interface

    ''' <summary>Settings common to the packages.</summary>
    Public Interface IAHPhysicalPropertyPackageBase
        Inherits IPhysicalPropertyPackage
        Property LiquidPhaseCombination As CombinationMethodForLiquidPhases
    End Interface

    ''' <summary>The native (Flarenet correlation) package settings.</summary>
    Public Interface IPPPWithFlarenet
        Inherits IPhysicalPropertyPackage
        ''' <summary>VLE method code: 0 compressible gas, 1 PR, 2 SRK, 3 vapour pressure.</summary>
        Property PropertyPackage As Integer
        ''' <summary>Enthalpy method code: 0 compressible gas, 1 Leung, 2 PR, 3 SRK.</summary>
        Property EnthalpyMethod As Integer
        ''' <summary>Sets the components (from the stream) and the PR / SRK kij matrices.</summary>
        Sub Initialize(ByVal stream As IFlowStream, ByVal kijPR As Double(,), ByVal kijSRK As Double(,))
    End Interface

    ''' <summary>Base of the property packages.</summary>
    Public MustInherit Class AHPhysicalPropertyPackageBase
        Implements IAHPhysicalPropertyPackageBase

        Private m_LiquidPhaseCombination As CombinationMethodForLiquidPhases = CombinationMethodForLiquidPhases.Combined

        Public Property LiquidPhaseCombination As CombinationMethodForLiquidPhases Implements IAHPhysicalPropertyPackageBase.LiquidPhaseCombination
            Get
                Return m_LiquidPhaseCombination
            End Get
            Set(value As CombinationMethodForLiquidPhases)
                m_LiquidPhaseCombination = value
            End Set
        End Property

        Public Overridable Sub FlashStream(ByVal stream As IFlowStream, ByVal type As FlashType, ByVal a As Double, ByVal b As Double) Implements IPhysicalPropertyPackage.FlashStream
            Throw New NotImplementedException("PropertyUtilities flash (" & type.ToString() & ") is not written yet.")
        End Sub

        Public Overridable Sub ReflashStreamWithSameComposition(ByVal stream As IFlowStream, ByVal type As FlashType, ByVal a As Double, ByVal b As Double) Implements IPhysicalPropertyPackage.ReflashStreamWithSameComposition
            FlashStream(stream, type, a, b)
        End Sub

        ''' <summary>
        ''' Combines phases (Nothing entries skipped) into result: mole fractions and MW weighted by
        ''' phase mole fraction, mass-specific values by mass fraction, volume by mass / density.
        ''' </summary>
        Public Sub CombinePhases(ByVal phases As IPhase(), ByVal result As Phase)
            Dim present As New List(Of IPhase)
            For Each ph As IPhase In phases
                If ph IsNot Nothing Then present.Add(ph)
            Next
            If present.Count = 0 OrElse result Is Nothing Then Exit Sub
            If present.Count = 1 Then
                CopyValues(present(0), result)
                Exit Sub
            End If
            Dim molTot As Double = 0, massTot As Double = 0, volTot As Double = 0
            For Each ph As IPhase In present
                molTot += Val0(ph.MolarFraction.Value)
                massTot += Val0(ph.MassFraction.Value)
                If Val0(ph.Density.Value) > 0 Then volTot += Val0(ph.MassFraction.Value) / ph.Density.Value
            Next
            Dim nc As Integer = result.NumberOfCompounds
            For i As Integer = 0 To nc - 1
                Dim x As Double = 0
                For Each ph As IPhase In present
                    If i < ph.NumberOfCompounds AndAlso molTot > 0 Then x += Val0(ph.MolarFraction.Value) / molTot * Val0(ph.ComponentMoleFractions(i).Value)
                Next
                result.ComponentMoleFractions(i).Value = x
            Next
            result.MolarFraction.Value = molTot
            result.MassFraction.Value = massTot
            result.Density.Value = If(volTot > 0, massTot / volTot, -32767)
            result.MolecularWeight.Value = Weighted(present, Function(p) p.MolecularWeight.Value, Function(p) p.MolarFraction.Value)
            result.Enthalpy.Value = Weighted(present, Function(p) p.Enthalpy.Value, Function(p) p.MassFraction.Value)
            result.Entropy.Value = Weighted(present, Function(p) p.Entropy.Value, Function(p) p.MassFraction.Value)
            result.Cp.Value = Weighted(present, Function(p) p.Cp.Value, Function(p) p.MassFraction.Value)
            result.Cv.Value = Weighted(present, Function(p) p.Cv.Value, Function(p) p.MassFraction.Value)
            result.Viscosity.Value = Weighted(present, Function(p) p.Viscosity.Value, Function(p) p.MassFraction.Value)
            result.Temperature.Value = present(0).Temperature.Value
            result.Pressure.Value = present(0).Pressure.Value
        End Sub

        Private Shared Function Val0(ByVal v As Double) As Double
            If v = -32767 OrElse Double.IsNaN(v) Then Return 0
            Return v
        End Function

        Private Shared Function Weighted(ByVal phases As List(Of IPhase), ByVal prop As Func(Of IPhase, Double), ByVal weight As Func(Of IPhase, Double)) As Double
            Dim sw As Double = 0, s As Double = 0
            For Each ph As IPhase In phases
                Dim v As Double = prop(ph)
                Dim w As Double = Val0(weight(ph))
                If v = -32767 OrElse Double.IsNaN(v) Then Return -32767
                s += v * w
                sw += w
            Next
            If sw <= 0 Then Return -32767
            Return s / sw
        End Function

        Private Shared Sub CopyValues(ByVal src As IPhase, ByVal dst As Phase)
            For i As Integer = 0 To Math.Min(src.NumberOfCompounds, dst.NumberOfCompounds) - 1
                dst.ComponentMoleFractions(i).Value = src.ComponentMoleFractions(i).Value
            Next
            dst.MolarFraction.Value = src.MolarFraction.Value
            dst.MassFraction.Value = src.MassFraction.Value
            dst.Density.Value = src.Density.Value
            dst.MolecularWeight.Value = src.MolecularWeight.Value
            dst.Enthalpy.Value = src.Enthalpy.Value
            dst.Entropy.Value = src.Entropy.Value
            dst.Cp.Value = src.Cp.Value
            dst.Cv.Value = src.Cv.Value
            dst.Viscosity.Value = src.Viscosity.Value
            dst.Temperature.Value = src.Temperature.Value
            dst.Pressure.Value = src.Pressure.Value
        End Sub
    End Class

    ''' <summary>The native (Flarenet correlation) property package.</summary>
    Public Class AHPPPWithFlarenet
        Inherits AHPhysicalPropertyPackageBase
        Implements IPPPWithFlarenet

        Private m_PropertyPackage As Integer
        Private m_EnthalpyMethod As Integer
        Private m_Stream As IFlowStream
        Private m_KijPR As Double(,)
        Private m_KijSRK As Double(,)

        Public Sub New()
        End Sub

        Public Property PropertyPackage As Integer Implements IPPPWithFlarenet.PropertyPackage
            Get
                Return m_PropertyPackage
            End Get
            Set(value As Integer)
                m_PropertyPackage = value
            End Set
        End Property

        Public Property EnthalpyMethod As Integer Implements IPPPWithFlarenet.EnthalpyMethod
            Get
                Return m_EnthalpyMethod
            End Get
            Set(value As Integer)
                m_EnthalpyMethod = value
            End Set
        End Property

        ''' <summary>
        ''' Takes the package's initial stream, a single vapour phase holding the components, and the
        ''' kij matrices.
        ''' </summary>
        Public Sub Initialize(ByVal stream As IFlowStream, ByVal kijPR As Double(,), ByVal kijSRK As Double(,)) Implements IPPPWithFlarenet.Initialize
            stream.GetPhaseByID(0).PhaseType = PhaseType.Vapour
            m_Stream = stream
            m_KijPR = kijPR
            m_KijSRK = kijSRK
        End Sub

        ''' <summary>
        ''' Flashes the stream from the components and composition of its phase 0 by the VLE and
        ''' enthalpy methods of the package (see NativeThermo); the SRK kij serve the SRK method,
        ''' the PR kij every other.
        ''' </summary>
        Public Overrides Sub FlashStream(ByVal stream As IFlowStream, ByVal type As FlashType, ByVal a As Double, ByVal b As Double)
            Dim kij As Double(,) = If(m_PropertyPackage = NativeThermo.VLE_SRK, m_KijSRK, m_KijPR)
            Dim thermo As New NativeThermo(stream.GetPhaseByID(0), m_PropertyPackage, m_EnthalpyMethod, kij)
            thermo.FlashStream(stream, type, a, b)
        End Sub
    End Class

    ''' <summary>
    ''' The Aspen Properties package. Aspen Properties itself is not here: a flash is handed on to
    ''' NativeThermo with the components of the stream's phase 0 and the VLE method of the package;
    ''' the enthalpy follows the same equation of state, and no kij are given (all zero).
    ''' </summary>
    Public Class AHPPPWithAspenProperties
        Inherits AHPhysicalPropertyPackageBase

        Private m_PropertyPackage As Integer = NativeThermo.VLE_PR

        Public Sub New()
        End Sub

        ''' <summary>VLE method code: 1 Peng-Robinson, 2 SRK.</summary>
        Public Property PropertyPackage As Integer
            Get
                Return m_PropertyPackage
            End Get
            Set(value As Integer)
                m_PropertyPackage = value
            End Set
        End Property

        Public Overrides Sub FlashStream(ByVal stream As IFlowStream, ByVal type As FlashType, ByVal a As Double, ByVal b As Double)
            ' Enthalpy method -1: NativeThermo takes the equation of state of the VLE method.
            Dim thermo As New NativeThermo(stream.GetPhaseByID(0), m_PropertyPackage, -1, Nothing)
            thermo.FlashStream(stream, type, a, b)
        End Sub
    End Class

    ''' <summary>A property package that interpolates in a P-T table.</summary>
    Public Interface IPPPWithTableInterpolator
        Inherits IPhysicalPropertyPackage
        Property PackageBase As IPPPOptionalPackageBaseEnum
        Property InternalPropPackage As IPhysicalPropertyPackage
        Property Mode As Boolean
        ReadOnly Property StreamBasis As IFlowStream
    End Interface

    ''' <summary>The P-T table interpolator package: flashes are answered from its table.</summary>
    Public Class ImpIPPPWithTableInterpolator
        Inherits AHPhysicalPropertyPackageBase
        Implements IPPPWithTableInterpolator

        Private m_PackageBase As IPPPOptionalPackageBaseEnum
        Private m_InternalPropPackage As IPhysicalPropertyPackage
        Private m_Mode As Boolean
        Private m_StreamBasis As IFlowStream
        Private m_Option As InterpolatorOptions
        Private m_Axis1 As PropertyType
        Private m_Axis1Values As Double()
        Private m_Axis1Ref As Double
        Private m_Axis2 As PropertyType
        Private m_Axis2Values As Double()
        Private m_Axis2Ref As Double

        Public Sub New()
        End Sub

        Public Property PackageBase As IPPPOptionalPackageBaseEnum Implements IPPPWithTableInterpolator.PackageBase
            Get
                Return m_PackageBase
            End Get
            Set(value As IPPPOptionalPackageBaseEnum)
                m_PackageBase = value
            End Set
        End Property
        Public Property InternalPropPackage As IPhysicalPropertyPackage Implements IPPPWithTableInterpolator.InternalPropPackage
            Get
                Return m_InternalPropPackage
            End Get
            Set(value As IPhysicalPropertyPackage)
                m_InternalPropPackage = value
            End Set
        End Property
        Public Property Mode As Boolean Implements IPPPWithTableInterpolator.Mode
            Get
                Return m_Mode
            End Get
            Set(value As Boolean)
                m_Mode = value
            End Set
        End Property
        Public ReadOnly Property StreamBasis As IFlowStream Implements IPPPWithTableInterpolator.StreamBasis
            Get
                Return m_StreamBasis
            End Get
        End Property

        ''' <summary>Sets the table axes and the basis stream.</summary>
        Public Sub Initialise(ByVal id As Integer, ByVal options As InterpolatorOptions,
                              ByVal axis1 As PropertyType, ByVal axis1Values As Double(), ByVal axis1Ref As Double,
                              ByVal axis2 As PropertyType, ByVal axis2Values As Double(), ByVal axis2Ref As Double,
                              ByVal basis As IFlowStream)
            m_Option = options
            m_Axis1 = axis1
            m_Axis1Values = axis1Values
            m_Axis1Ref = axis1Ref
            m_Axis2 = axis2
            m_Axis2Values = axis2Values
            m_Axis2Ref = axis2Ref
            m_StreamBasis = basis
        End Sub

        Private m_Table As PvtTableData

        ''' <summary>
        ''' Builds the table: the internal package flashes the basis stream over the two axes
        ''' (see PvtTableData in TableInterpolator.vb).
        ''' </summary>
        Public Sub GenerateTable(ByVal level As Integer)
            m_Table = New PvtTableData(m_InternalPropPackage, m_StreamBasis, m_Axis1Values, m_Axis2Values)
        End Sub

        ''' <summary>
        ''' Writing the table out for Aspen Dynamics has no reader here; the table stays in memory.
        ''' </summary>
        Public Sub WriteADMtable(ByVal level As Integer)
        End Sub

        ''' <summary>
        ''' Flashes are answered from the table.
        ''' </summary>
        Public Overrides Sub FlashStream(ByVal stream As IFlowStream, ByVal type As FlashType, ByVal a As Double, ByVal b As Double)
            m_Table.Flash(stream, type, a, b)
        End Sub
    End Class
#End Region

End Namespace
