' Stores the simulated state at one point along a pipe: a flow regime string, three wall and
' insulation temperatures, and five FlowPhaseData slots. The slots are indexed 0 to 4 as Liquid,
' LiquidWhenGasFlow, Vapor, VaporWhenLiquidFlow and Solid, and the stream transfers use only slots
' 0, 1 and 4. CopyHydraulicFlowStreamToPoint and CopyPointToHydraulicFlowStream move phase
' properties, composition and flow values between a point and an IHydraulicFlowStream. The
' insulation pair does the same for the temperatures. The indexer calls PopulateFlowPhase before
' each access so the list exists before it is indexed.
Option Explicit On

Imports BelneLia.Hydraulics.Framework
Imports BelneLia.Hydraulics.PropertyUtilities
Imports FnetEngine

<Serializable()> _
Public Class PointResult
    Inherits BaseObject 'Used to store results at a Point in the Pipe

#Region "Variables and Properties"
    'Non Linked sim variables
    Private m_FlowRegime As StringSimVar
    Public Property FlowRegime() As String
        Get
            Return m_FlowRegime.Value
        End Get
        Set(value As String)
            'In Version 6.11, the string value of the enum FlowRegime Changed
            ' This code will translate the old string value to the new one if needed
            Dim objflowregime As en_FlowRegime
            ' When the incoming text converts to an en_FlowRegime value, the EnumToString form of
            ' that value is stored instead. Text that does not convert is stored unchanged.
            If ConvertStringToEnum(value, objflowregime) = True Then
                value = EnumToString(objflowregime)
            End If
            m_FlowRegime.Value = value
        End Set
    End Property

    'This variables are added for bubble loop pipe
    Private m_WallTemperature As DoubleSimVar
    Public ReadOnly Property WallTemperature As DoubleSimVar
        Get
            Return m_WallTemperature
        End Get
    End Property
    Private m_InsulationInnerTemp As DoubleSimVar
    Public ReadOnly Property InsulationInnerTemp As DoubleSimVar
        Get
            Return m_InsulationInnerTemp
        End Get
    End Property
    Private m_InsulationOuterTemp As DoubleSimVar
    Public ReadOnly Property InsulationOuterTemp As DoubleSimVar
        Get
            Return m_InsulationOuterTemp
        End Get
    End Property

    Private m_FlowPhases As List(Of FlowPhaseData)
    ''' <summary>
    ''' An index outside the list's range throws from the List indexer; a list built by
    ''' PopulateFlowPhase has exactly five slots. Entries may be Nothing, so check them before
    ''' dereferencing.
    ''' </summary>
    Default Public Property FlowPhase(ByVal index1 As Int32) As FlowPhaseData
        Get
            PopulateFlowPhase()
            Return m_FlowPhases(index1)
        End Get
        Set(ByVal Value As FlowPhaseData)
            PopulateFlowPhase()
            m_FlowPhases(index1) = Value
        End Set
    End Property
    ''' <summary>
    ''' Adds five Nothing slots only when the list is missing or empty. A non-empty list, such as
    ''' one restored by deserialization, is left as it is, whatever its length.
    ''' </summary>
    Private Sub PopulateFlowPhase()
        If m_FlowPhases Is Nothing Then
            m_FlowPhases = New List(Of FlowPhaseData)(5)
        End If
        If m_FlowPhases.Count = 0 Then
            For i As Int32 = 0 To 4
                m_FlowPhases.Add(Nothing)
            Next
        End If
    End Sub

#End Region

#Region "Methods"
    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()
        m_FlowRegime = CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, "FlowRegime"), "FlowRegime", String.Empty)
        ' The temperatures start at -32767.0, the same value ClearResults writes back. The regime
        ' starts empty, whereas ClearResults sets it to the Unknown name.
        m_WallTemperature = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "WallTemperature", -32767.0, en_UnitEnum.Temperature)
        m_InsulationInnerTemp = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "InsulationInnerTemp", -32767.0, en_UnitEnum.Temperature)
        m_InsulationOuterTemp = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "InsulationOuterTemp", -32767.0, en_UnitEnum.Temperature)
    End Sub
    ''' <summary>
    ''' This Will clear the results of the point
    ''' </summary>
    Public Sub ClearResults()
        ' The list is dropped rather than emptied, so the next FlowPhase access rebuilds five
        ' Nothing slots.
        m_FlowPhases = Nothing
        ' This assigns through the property, not the field, so the setter's regime text conversion
        ' runs.
        FlowRegime = en_FlowRegime.Unknown.ToString
        m_WallTemperature.Value = -32767.0
        m_InsulationInnerTemp.Value = -32767.0
        m_InsulationOuterTemp.Value = -32767.0
    End Sub
    ''' <summary>
    ''' Copies only the flow phases. Each non-Nothing source slot becomes a new FlowPhaseData built
    ''' from that slot's scenario and segment names. A slot that is Nothing in the source leaves
    ''' this point's slot unchanged. Reading pr.FlowPhase also pads the source list to five slots if
    ''' it was missing or empty.
    ''' </summary>
    Public Overrides Function CopyFrom(ByVal bo As BaseObject) As Boolean
        Dim pr As PointResult = TryCast(bo, PointResult)
        If pr Is Nothing Then Return False

        PopulateFlowPhase()

        For index As Int32 = 0 To 4
            Dim fpd As FlowPhaseData = pr.FlowPhase(index)
            If fpd Is Nothing Then Continue For

            Dim fp As New FlowPhaseData(fpd.ScenarioName, fpd.SegmentName)
            fp.CopyFrom(fpd)
            m_FlowPhases(index) = fp
        Next
        Return True
    End Function

    ''' <summary>
    ''' Every slot gets a FlowPhaseData if it lacks one, built from the given names. Slots 2 and 3
    ''' stay empty because no stream phase is looked up for them. Slots 0, 1 and 4 are filled only
    ''' when the stream has a phase of the matching type.
    ''' </summary>
    Public Sub CopyHydraulicFlowStreamToPoint(ByVal hyFlowStream As IHydraulicFlowStream, ByVal strScenarioName As String, ByVal strSegmentName As String)
        Dim tphase As IPhase
        'Copy the value of Flow Regime to result

        Me.FlowRegime = CType(hyFlowStream, IFlowStream).FlowRegime
        For index As Int32 = 0 To 4 'Liquid, LiquidWhenGasFlow, Vapor, VaporWhenLiquidFlow, Solid
            Select Case index
                Case 0  'Liquid
                    tphase = CType(hyFlowStream, IFlowStream).GetPhaseByType(PhaseType.Liquid)
                Case 1 'LiquidWhenGas
                    tphase = CType(hyFlowStream, IFlowStream).GetPhaseByType(PhaseType.LiquidWhenGasFlow)
                Case 4
                    tphase = CType(hyFlowStream, IFlowStream).GetPhaseByType(PhaseType.Solid)
                Case Else
                    tphase = Nothing
            End Select
            If Me.FlowPhase(index) Is Nothing Then
                Me.FlowPhase(index) = New FlowPhaseData(strScenarioName, strSegmentName)
            End If
            If tphase IsNot Nothing Then
                Me.FlowPhase(index).PhaseProperties.Density.Value = tphase.Density.Value
                Me.FlowPhase(index).PhaseProperties.Enthalpy.Value = tphase.Enthalpy.Value
                Me.FlowPhase(index).PhaseProperties.Entropy.Value = tphase.Entropy.Value
                Me.FlowPhase(index).PhaseProperties.HeatCap.Value = tphase.Cp.Value
                Me.FlowPhase(index).PhaseProperties.Molwt = tphase.MolecularWeight.Value
                Me.FlowPhase(index).PhaseProperties.SurfTen.Value = tphase.SurfaceTension.Value
                Me.FlowPhase(index).PhaseProperties.ThermCond.Value = tphase.Conductivity.Value
                Me.FlowPhase(index).PhaseProperties.Fraction = tphase.MassFraction.Value
                Me.FlowPhase(index).PhaseProperties.Viscosity.Value = tphase.Viscosity.Value
                ' Zfactor is not read from the stream; this method always writes -32767.0.
                Me.FlowPhase(index).PhaseProperties.Zfactor = -32767.0

                ' The composition is created on first use. The component count comes from this
                ' point's FractionArray, so the stream phase must expose at least that many
                ' ComponentMoleFractions.
                If Me.FlowPhase(index).PhaseProperties.Composition Is Nothing Then
                    Me.FlowPhase(index).PhaseProperties.Composition = New Composition(strScenarioName, String.Empty)
                End If
                Dim ccount As Int32 = Me.FlowPhase(index).PhaseProperties.Composition.FractionArray.Length
                Me.FlowPhase(index).PhaseProperties.Composition.Basis.Value = en_Basis.MoleFractions
                For i As Int32 = 0 To (ccount - 1)
                    Me.FlowPhase(index).PhaseProperties.Composition(i) = CType(tphase.ComponentMoleFractions(i), IRealValue).Value
                Next
                Dim hydPhase As IHydraulicPhase = DirectCast(tphase, IHydraulicPhase)
                Me.FlowPhase(index).Pressure.Value = hydPhase.Pressure.Value
                Me.FlowPhase(index).Temperature.Value = hydPhase.Temperature.Value
                Me.FlowPhase(index).Holdup.Value = hydPhase.PerCentAreaOccupied.Value
                ' The phase's own mass flow is used unless it equals -32767.0. Otherwise it is
                ' derived from the phase fraction times the stream total, so a fraction of 0.25
                ' with a stream rate of 40 gives 10.
                If hydPhase.MassFlowRate.Value <> -32767.0 Then
                    Me.FlowPhase(index).MassFlow.Value = hydPhase.MassFlowRate.Value
                Else
                    Me.FlowPhase(index).MassFlow.Value = tphase.MassFraction.Value * CType(hyFlowStream, IFlowStream).MassFlowrate.Value
                End If
                Me.FlowPhase(index).Velocity.Value = hydPhase.Velocity.Value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Slots 1 to 4 are read for their fractions without Nothing checks, and slot 0 is read at the
    ''' end, so all five slots must already hold FlowPhaseData.
    ''' </summary>
    Public Sub CopyPointToHydraulicFlowStream(ByRef hyFlowStream As IHydraulicFlowStream)
        Dim tphase As IPhase
        ' First determine the number of phases for the stream - Fraction > 0+
        Dim numPhases As Int32 = 0
        ' Counts slots 1 to 4 whose fraction is above zero; slot 0 is not counted. If only slots 1
        ' and 4 are above zero, this gives 2.
        For index As Int32 = 1 To 4
            If Me.FlowPhase(index).PhaseProperties.Fraction > 0 Then numPhases += 1
        Next
        'Copy the phases from the point to the hydraulicStream
        If CType(hyFlowStream, IFlowStream).NumberOfPhases <> numPhases Then CType(hyFlowStream, IFlowStream).NumberOfPhases = numPhases

        ' The clone is taken before phase 0 is retyped as Liquid. It then serves as the template
        ' placed into the LiquidWhenGasFlow and Solid positions.
        Dim tPhase1 As IPhase = CType(CType(hyFlowStream, IFlowStream).GetPhaseByID(0), ICloneable).Clone()
        CType(hyFlowStream, IFlowStream).GetPhaseByID(0).PhaseType = PhaseType.Liquid

        ' Special phases take consecutive IDs after 0. When LiquidWhenGasFlow is present it takes
        ' ID 1 and Solid moves to ID 2; otherwise Solid takes ID 1. A position that already has
        ' the right type is kept as is.
        Dim phaseIndex As Int32 = 1
        'This is a special phase and needs to be added to the hydraulicFlowstream
        If Me.FlowPhase(1).PhaseProperties.Fraction > 0 Then
            If CType(hyFlowStream, IFlowStream).GetPhaseByID(phaseIndex).PhaseType <> PhaseType.LiquidWhenGasFlow Then
                CType(hyFlowStream, IFlowStream).SetPhaseValueByID(phaseIndex, tPhase1)
                CType(hyFlowStream, IFlowStream).GetPhaseByID(phaseIndex).PhaseType = PhaseType.LiquidWhenGasFlow
            End If
            phaseIndex += 1
        End If
        If Me.FlowPhase(4).PhaseProperties.Fraction > 0 Then
            If CType(hyFlowStream, IFlowStream).GetPhaseByID(phaseIndex).PhaseType <> PhaseType.Solid Then
                CType(hyFlowStream, IFlowStream).SetPhaseValueByID(phaseIndex, tPhase1)
                CType(hyFlowStream, IFlowStream).GetPhaseByID(phaseIndex).PhaseType = PhaseType.Solid
            End If
        End If

        'Copy the value of Flow Regime to the stream
        CType(hyFlowStream, IFlowStream).FlowRegime = Me.FlowRegime

        ' Values are matched by phase type rather than by ID, so the positions chosen above do not
        ' matter. Slots 2 and 3 are never written to the stream.
        For index As Int32 = 0 To 4 'Liquid, LiquidWhenGas, Vapor, VaporWhenLiquidFlow, Solid
            Select Case index
                Case 0  'Liquid
                    tphase = CType(hyFlowStream, IFlowStream).GetPhaseByType(PhaseType.Liquid)
                Case 1 'LiquidWhenGas
                    tphase = CType(hyFlowStream, IFlowStream).GetPhaseByType(PhaseType.LiquidWhenGasFlow)
                Case 4
                    tphase = CType(hyFlowStream, IFlowStream).GetPhaseByType(PhaseType.Solid)
                Case Else
                    tphase = Nothing
            End Select
            If tphase IsNot Nothing Then
                tphase.Density.Value = Me.FlowPhase(index).PhaseProperties.Density.Value
                tphase.Enthalpy.Value = Me.FlowPhase(index).PhaseProperties.Enthalpy.Value
                tphase.Entropy.Value = Me.FlowPhase(index).PhaseProperties.Entropy.Value
                tphase.Cp.Value = Me.FlowPhase(index).PhaseProperties.HeatCap.Value
                tphase.MolecularWeight.Value = Me.FlowPhase(index).PhaseProperties.Molwt
                tphase.SurfaceTension.Value = Me.FlowPhase(index).PhaseProperties.SurfTen.Value
                tphase.Conductivity.Value = Me.FlowPhase(index).PhaseProperties.ThermCond.Value
                tphase.MassFraction.Value = Me.FlowPhase(index).PhaseProperties.Fraction
                tphase.Viscosity.Value = Me.FlowPhase(index).PhaseProperties.Viscosity.Value
                ' No composition is created here, so each written slot needs one. The Basis is set
                ' on the point's composition, not on the stream's.
                Dim ccount As Int32 = Me.FlowPhase(index).PhaseProperties.Composition.FractionArray.Length
                Me.FlowPhase(index).PhaseProperties.Composition.Basis.Value = en_Basis.MoleFractions
                For i As Int32 = 0 To (ccount - 1)
                    CType(tphase.ComponentMoleFractions(i), IRealValue).Value = Me.FlowPhase(index).PhaseProperties.Composition(i)
                Next
                Dim hydPhase As IHydraulicPhase = DirectCast(tphase, IHydraulicPhase)
                hydPhase.Pressure.Value = Me.FlowPhase(index).Pressure.Value
                hydPhase.Temperature.Value = Me.FlowPhase(index).Temperature.Value
                hydPhase.MassFlowRate.Value = Me.FlowPhase(index).MassFlow.Value
                hydPhase.PerCentAreaOccupied.Value = Me.FlowPhase(index).Holdup.Value
                hydPhase.Velocity.Value = Me.FlowPhase(index).Velocity.Value

            End If
        Next

        ' The stream total comes from slot 0's mass flow alone.
        CType(hyFlowStream, IFlowStream).MassFlowrate.Value = Me.FlowPhase(0).MassFlow.Value

    End Sub

    ''' <summary>
    ''' Maps the pipe wall inner surface to WallTemperature, the wall outer surface to
    ''' InsulationInnerTemp, and the last layer's outer face to InsulationOuterTemp. With three
    ''' layers that last layer is InsulationLayers(2). At least one layer is needed, because NLayers
    ''' - 1 is used as an index.
    ''' </summary>
    Public Sub CopyInsulationToPoint(ByVal hyInsulation As IInsulation)

        m_WallTemperature.Value = hyInsulation.PipeWall.InternalTemperature.Value
        m_InsulationInnerTemp.Value = hyInsulation.PipeWall.ExternalTemperature.Value
        Dim nLayer As Int32 = hyInsulation.NLayers
        m_InsulationOuterTemp.Value = hyInsulation.InsulationLayers(nLayer - 1).ExternalTemperature.Value
    End Sub

    ''' <summary>
    ''' This is the reverse of CopyInsulationToPoint with the same last-layer index, and
    ''' intermediate layers are not touched.
    ''' </summary>
    Public Sub CopyPointToInsulation(ByRef hyInsulation As IInsulation)

        hyInsulation.PipeWall.InternalTemperature.Value = m_WallTemperature.Value
        hyInsulation.PipeWall.ExternalTemperature.Value = m_InsulationInnerTemp.Value
        Dim nLayer As Int32 = hyInsulation.NLayers
        hyInsulation.InsulationLayers(nLayer - 1).ExternalTemperature.Value = m_InsulationOuterTemp.Value
    End Sub


#End Region

#Region "Construction"
    Public Sub New()
        'Used For Serialization
    End Sub
    Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

        ' Beyond the base data, only the phase list is restored, under the key GetObjectData
        ' writes. A Nothing list is rebuilt on first indexer access.
        m_FlowPhases = CType(info.GetValue("FlowPhases", GetType(List(Of FlowPhaseData))), List(Of FlowPhaseData))

    End Sub

    ''' <summary>
    ''' Serializes this instance for the passed in info and context.
    ''' </summary>
    ''' <param name="info">The info.</param>
    ''' <param name="context">The context.</param>
    Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)

        info.AddValue("FlowPhases", m_FlowPhases, GetType(List(Of FlowPhaseData)))

    End Sub
#End Region
End Class
