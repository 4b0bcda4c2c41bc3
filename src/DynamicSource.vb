' Produces, at each simulation time, the mass flow, outlet temperature and outlet composition that
' a dynamic source feeds into the network. DynamicSourceBoundaryCondition stays inert until its
' valve open time and then branches on its boundary type: a mass-flow curve, a pressure curve
' passed through the valve model, or the tank model. DynamicSourceCurve maps time since opening to
' a value, taking exact points, holding the end values outside its range and interpolating
' linearly between neighbours. DynamicSourceCurvePoints stores both a pressure and a mass flow and
' exposes one of them by type. Clone and CopyFrom build deep copies, and the serialization keys
' written must match those read back.
Imports AspenTech.Hydraulics.PropertyUtilities

<Serializable()> Public Class DynamicSourceBoundaryCondition
    Inherits BaseObject
    ''' <summary>
    ''' Time at which the source starts flowing; the curve is evaluated at currentTime minus this
    ''' value, not at absolute time.
    ''' </summary>
    Private m_ValveOpenTime As DoubleSimVar
    Private m_MassFlowRate As DoubleSimVar
    Private m_CurrentPressure As DoubleSimVar
    Private m_CurrentTemperature As DoubleSimVar
    ''' <summary>
    ''' Can be Nothing after deserialization when no "Composition" entry exists, which is why the
    ''' property getter recreates it on demand.
    ''' </summary>
    Private m_CurrentComposition As Composition
    Private m_Curve As DynamicSourceCurve
    ''' <summary>
    ''' Replaced by a clone in CopyFrom and by the stored instance on deserialization, so this
    ''' default only survives on freshly constructed objects.
    ''' </summary>
    Private m_ValveModel As DynamicValveModel = New SimpleResistanceValveModel
    Private m_DynTank As New DynamicTankModel
    ''' <summary>
    ''' Selects which branch CalculateBoundaryConditions takes.
    ''' </summary>
    Private m_BoundaryType As EnumSimVar(Of Common.en_DynamicBoundaryType)

    Public ReadOnly Property Curve() As DynamicSourceCurve
        Get
            Return m_Curve
        End Get
    End Property

    Public ReadOnly Property ValveOpenTime() As DoubleSimVar
        Get
            Return m_ValveOpenTime
        End Get
    End Property

    Public ReadOnly Property MassFlowRate() As DoubleSimVar
        Get
            Return m_MassFlowRate
        End Get
    End Property

    Public ReadOnly Property CurrentPressure() As DoubleSimVar
        Get
            Return m_CurrentPressure
        End Get
    End Property

    Public ReadOnly Property CurrentTemperature() As DoubleSimVar
        Get
            Return m_CurrentTemperature
        End Get
    End Property

    Public ReadOnly Property CurrentComposition() As Composition
        Get
            ' Lazily creates an empty composition so callers such as CalculateBoundaryConditions
            ' and CopyFrom never receive Nothing.
            If m_CurrentComposition Is Nothing Then
                m_CurrentComposition = New Composition()
            End If
            Return m_CurrentComposition
        End Get
    End Property

    Public ReadOnly Property ValveModel() As DynamicValveModel
        Get
            Return m_ValveModel
        End Get
    End Property

    Public ReadOnly Property DynTank() As DynamicTankModel
        Get
            Return m_DynTank
        End Get
    End Property

    Public Property BoundaryType() As Common.en_DynamicBoundaryType
        Get
            Return m_BoundaryType.Value
        End Get
        Set(value As Common.en_DynamicBoundaryType)
            m_BoundaryType.Value = value
        End Set
    End Property

    <Excluded()>
    Public ReadOnly Property IsActive() As Boolean
        Get
            ' Any negative open time counts as inactive, including -32767.0, the number passed to
            ' CreateSimVar for it.
            Return ValveOpenTime.Value >= 0
        End Get
    End Property

    Public Sub New()
        ' The curve takes the boundary type current at construction, and the BoundaryType setter
        ' does not call ChangeType, so a later type change leaves the curve and its points on
        ' their original type.
        m_Curve = New DynamicSourceCurve(BoundaryType)
        m_CurrentComposition = New Composition
    End Sub

    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()

        ' All four doubles are created with the same flags and the same -32767.0 number; only
        ' ValveOpenTime is then allowed to be empty.
        m_ValveOpenTime = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "ValveOpenTime"), "ValveOpenTime", -32767.0, Common.en_UnitEnum.Time)
        m_MassFlowRate = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "MassFlowRate"), "MassFlowRate", -32767.0, Common.en_UnitEnum.MassFlow)
        m_CurrentPressure = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "CurrentPressure"), "CurrentPressure", -32767.0, Common.en_UnitEnum.Pressure)
        m_CurrentTemperature = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "CurrentTemperature"), "CurrentTemperature", -32767.0, Common.en_UnitEnum.Temperature)
        m_BoundaryType = CreateSimVar(Of Common.en_DynamicBoundaryType)(New FlagPackage(True, True, True, True, False, ""), "BoundaryType", Common.en_DynamicBoundaryType.MassFlow)
        m_ValveOpenTime.AllowEmpty = True
    End Sub

    ''' <summary>
    ''' massFlow and outletTemp are returned through ByRef, while outletComp must already exist
    ''' because it is filled in place; the Current* and MassFlowRate sim vars are also updated as
    ''' the reported state of the source.
    ''' </summary>
    Public Sub CalculateBoundaryConditions(ByRef massFlow As Double, ByRef outletTemp As Double, ByRef outletComp As Composition, ByVal currentTime As Double, ByVal srcValve As SourceBase)
        ' Before opening, with the open time still at -32767.0, or with the source ignored, the
        ' source delivers zero flow and reports its inlet conditions; e.g. open time 10 and
        ' currentTime 5 end here.
        If ValveOpenTime.Value = -32767.0 Or currentTime < ValveOpenTime.InternalValue Or srcValve.Ignore Then
            MassFlowRate.Value = 0
            CurrentPressure.Value = srcValve.SrcData.InletPressure.Value
            CurrentTemperature.Value = srcValve.SrcData.InletTemp.Value
            CurrentComposition.CopyFrom(srcValve.SrcData.Composition)
            massFlow = 0
            outletTemp = srcValve.SrcData.TempCalc.Value
            outletComp.CopyFrom(CurrentComposition)
            Exit Sub
        End If
        ' Time measured from opening, in internal units on both sides; e.g. currentTime 25 and
        ' open time 10 give 15 as the curve's input.
        Dim rampUpTime As Double = currentTime - ValveOpenTime.InternalValue

        If BoundaryType = Common.en_DynamicBoundaryType.MassFlow Then
            ' The curve holds internal values; the flow goes on in the current (engine) units.
            MassFlowRate.InternalValue = Curve.GetCurveValue(rampUpTime)
            massFlow = MassFlowRate.Value
            outletTemp = srcValve.SrcData.TempCalc.Value
            outletComp.CopyFrom(srcValve.SrcData.Composition)
            CurrentPressure.Value = srcValve.SrcData.InletPressure.Value
            CurrentTemperature.Value = srcValve.SrcData.InletTemp.Value
            CurrentComposition.CopyFrom(srcValve.SrcData.Composition)
        Else
            ' The property package and stream are filled by CreatePPkgStream and shared by the
            ' pressure and tank branches.
            Dim pkg As IPhysicalPropertyPackage = Nothing
            Dim stream As IFlowStream = Nothing
            srcValve.SrcData.CreatePPkgStream(pkg, stream)
            ' The calculated pressure at the source is used as the back pressure the valve
            ' discharges against.
            Dim backPressure As Double = srcValve.SrcData.PresCalc.Value

            ' When BoundaryType is neither Pressure nor Tank here, no output is assigned and the
            ' package and stream go unused.
            If BoundaryType = Common.en_DynamicBoundaryType.Pressure Then
                ' The curve gives the upstream pressure, while temperature and composition still
                ' come from the inlet data.
                CurrentPressure.InternalValue = Curve.GetCurveValue(rampUpTime)
                CurrentTemperature.Value = srcValve.SrcData.InletTemp.Value
                CurrentComposition.CopyFrom(srcValve.SrcData.Composition)
                ' Flow follows from upstream temperature and pressure against the back pressure;
                ' Value (current units) is passed, matching how the curve result was stored
                ' through InternalValue.
                massFlow = ValveModel.CalculateMassflow(srcValve, m_CurrentTemperature.Value, m_CurrentPressure.Value, backPressure)
                ' The stream's first phase must carry the upstream state before
                ' CalculateOutletTemperature runs, since the outlet temperature is computed from
                ' that stream.
                stream.GetPhaseByID(0).Pressure.Value = CurrentPressure.Value
                stream.GetPhaseByID(0).Temperature.Value = CurrentTemperature.Value
                PPkgUtil.SetOverallPhaseComposition(CurrentComposition, stream)
                outletTemp = ValveModel.CalculateOutletTemperature(stream, pkg, backPressure)
                outletComp.CopyFrom(srcValve.SrcData.Composition)
                MassFlowRate.Value = massFlow
            ElseIf BoundaryType = Common.en_DynamicBoundaryType.Tank Then
                ' The tank model returns the flow for this ramp-up time; the Current* values are
                ' not reassigned in this branch, so the stream below receives whatever they held
                ' before this call.
                massFlow = DynTank.DoTankModeling(srcValve, ValveModel, rampUpTime)
                stream.GetPhaseByID(0).Pressure.Value = CurrentPressure.Value
                stream.GetPhaseByID(0).Temperature.Value = CurrentTemperature.Value
                PPkgUtil.SetOverallPhaseComposition(CurrentComposition, stream)
                outletTemp = DynTank.CalculateOutletTemperature(stream, pkg, backPressure, ValveModel)
                ' When a gas phase exists, the outlet composition becomes its mole fractions;
                ' otherwise the current composition is passed through unchanged.
                Dim gasPhase As IPhase = stream.GetPhaseByType(PhaseType.Gas)
                If Not gasPhase Is Nothing Then
                    ' The basis is switched first so the values written below are taken as mole
                    ' fractions.
                    outletComp.Basis.Value = Common.en_Basis.MoleFractions
                    ' Relies on outletComp indexing compounds in the same order as the gas phase.
                    For compInd As Integer = 0 To gasPhase.NumberOfCompounds - 1
                        outletComp(compInd) = DirectCast(gasPhase.ComponentMoleFractions(compInd), IRealValue).Value
                    Next
                Else
                    outletComp.CopyFrom(CurrentComposition)
                End If
                MassFlowRate.Value = massFlow
            End If
        End If
    End Sub

    Public Overrides Function Clone() As Object

        ' Builds a fresh instance and delegates to CopyFrom, so the clone owns its own curve,
        ' valve model, tank model and composition.
        Dim newBC As DynamicSourceBoundaryCondition = New DynamicSourceBoundaryCondition
        newBC.CopyFrom(Me)
        Return newBC

    End Function

    Public Overloads Overrides Function CopyFrom(bo As BaseObject) As Boolean

        ' Each sim var is copied by property name as an SI internal value, so the copy does not
        ' depend on either object's display units; bo must expose every property name this object
        ' has.
        For Each sv In Me.SimVars
            sv.CopyValue(bo(sv.PropertyName).InternalValueAsObject, Common.en_Units.SI)
        Next

        ' A bo of another type fails this cast after the sim vars have already been copied.
        Dim desBc As DynamicSourceBoundaryCondition = CType(bo, DynamicSourceBoundaryCondition)
        ' Cloning rather than sharing references keeps edits to the copy's curve or models from
        ' reaching the source object.
        m_Curve = CType(desBc.m_Curve.Clone, DynamicSourceCurve)
        m_ValveModel = CType(desBc.m_ValveModel.Clone, DynamicValveModel)
        m_DynTank = CType(desBc.m_DynTank.Clone, DynamicTankModel)
        ' Going through the source's property means a source with no composition yields a clone of
        ' a new empty one.
        m_CurrentComposition = CType(desBc.CurrentComposition.Clone, Composition)
        Return True

    End Function

#Region "Serialization"

    ''' <summary>When implemented by a class, populates a <see cref="T:System.Runtime.Serialization.SerializationInfo" /> with the data needed to serialize the target object.</summary>
    ''' <exception cref="T:System.Security.SecurityException">The caller does not have the required permission.</exception>
    ''' <param name="info">The <see cref="T:System.Runtime.Serialization.SerializationInfo" /> to populate with data. </param>
    ''' <param name="context">The destination (see <see cref="T:System.Runtime.Serialization.StreamingContext" />) for this serialization.</param>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        MyBase.GetObjectData(info, context)
        ' These keys must match those read in the deserialization constructor.
        info.AddValue("DynamicValveModel", m_ValveModel, GetType(DynamicValveModel))
        info.AddValue("DynamicTankModel", m_DynTank, GetType(DynamicTankModel))
        info.AddValue("Curve", m_Curve, GetType(DynamicSourceCurve))
        info.AddValue("Composition", m_CurrentComposition, GetType(Composition))

    End Sub

    ''' <summary>The special constructor is used to deserialize values.</summary>
    ''' <param name="info">The <see cref="T:System.Runtime.Serialization.SerializationInfo" /> to populate with data. </param>
    ''' <param name="context">The destination (see <see cref="T:System.Runtime.Serialization.StreamingContext" />) for this serialization.</param>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        MyBase.New(info, context)

        ' The valve model and curve entries are required, so a missing key raises an exception out
        ' of the constructor.
        m_ValveModel = DirectCast(info.GetValue("DynamicValveModel", GetType(DynamicValveModel)), DynamicValveModel)
        ' The tank entry may be missing; the exception is swallowed and m_DynTank keeps the new
        ' instance from its field initializer.
        Try
            m_DynTank = DirectCast(info.GetValue("DynamicTankModel", GetType(DynamicTankModel)), DynamicTankModel)
        Catch ex As Runtime.Serialization.SerializationException
        End Try

        m_Curve = DirectCast(info.GetValue("Curve", GetType(DynamicSourceCurve)), DynamicSourceCurve)
        ' A missing composition leaves the field Nothing, and the CurrentComposition getter then
        ' supplies an empty one.
        Try
            m_CurrentComposition = DirectCast(info.GetValue("Composition", GetType(Composition)), Composition)
        Catch ex As Runtime.Serialization.SerializationException
        End Try

    End Sub

#End Region

End Class

<Serializable()> Public Class DynamicSourceCurve
    Inherits BaseObject
    ''' <summary>
    ''' Only recorded and copied here; GetCurveValue reads point values through each point's own
    ''' type.
    ''' </summary>
    Private m_Type As Common.en_DynamicBoundaryType
    ''' <summary>
    ''' Exposed as IList through Points, so callers may add and remove points directly.
    ''' </summary>
    Private m_Points As New ObjectModel.ObservableCollection(Of DynamicSourceCurvePoints)

    Public ReadOnly Property Points() As IList(Of DynamicSourceCurvePoints)
        Get
            Return m_Points
        End Get
    End Property

    Public Sub New(ByVal type As Common.en_DynamicBoundaryType)
        m_Type = type
        ' Seeds one point at time 0 with value 0; a curve with one point returns that value for
        ' every time, through either an exact match or the end-value hold.
        m_Points.Add(New DynamicSourceCurvePoints(type))
    End Sub

    ''' <summary>
    ''' Changes only the curve's own type; the existing points keep theirs.
    ''' </summary>
    Public Sub ChangeType(ByVal newType As Common.en_DynamicBoundaryType)
        m_Type = newType
    End Sub

    ''' <summary>
    ''' Returns the curve value at indVarVal in internal units, with points compared through
    ''' Common.CompareValue.
    ''' </summary>
    Public Function GetCurveValue(ByVal indVarVal As Double) As Double
        ' If several points share a time, the first in collection order wins.
        Dim p = From point In Points.OfType(Of DynamicSourceCurvePoints)() Where Common.CompareValue(indVarVal, point.Time.InternalValue) = 0
        Dim targetPoint As DynamicSourceCurvePoints = p.FirstOrDefault
        Dim targetValue As Double = 0.0
        If targetPoint Is Nothing Then

            Dim maxTime As Double = Points.OfType(Of DynamicSourceCurvePoints)().Max(Function(s As DynamicSourceCurvePoints) s.Time.InternalValue)
            Dim minTime As Double = Points.OfType(Of DynamicSourceCurvePoints)().Min(Function(s As DynamicSourceCurvePoints) s.Time.InternalValue)

            ' Beyond the last point the last value is held, and before the first point the first
            ' value is held, so there is no extrapolation; e.g. points (0,0) and (10,100) give 100
            ' at time 12.
            If Common.CompareValue(indVarVal, maxTime) > 0 Then
                targetValue = Points.OfType(Of DynamicSourceCurvePoints)().Where(Function(buff) Common.CompareValue(buff.Time.InternalValue, maxTime) = 0).Select(Function(p1 As DynamicSourceCurvePoints) p1.Value.InternalValue).FirstOrDefault()
            ElseIf Common.CompareValue(indVarVal, minTime) < 0 Then
                targetValue = Points.OfType(Of DynamicSourceCurvePoints)().Where(Function(buff) Common.CompareValue(buff.Time.InternalValue, minTime) = 0).Select(Function(p1 As DynamicSourceCurvePoints) p1.Value.InternalValue).FirstOrDefault()
            Else
                ' For an interior time the bracketing points are the largest time below and the
                ' smallest time above indVarVal; at time 4 with the points above these are (0,0)
                ' and (10,100).
                Dim pointRange = From point In Points.OfType(Of DynamicSourceCurvePoints)() Where Common.CompareValue(point.Time.InternalValue, indVarVal) < 0
                Dim minPointVal As Double = pointRange.Max(Function(s As DynamicSourceCurvePoints) s.Time.InternalValue)
                Dim maxPoint = From point In Points.OfType(Of DynamicSourceCurvePoints)() Where Common.CompareValue(point.Time.InternalValue, indVarVal) > 0
                Dim maxPointVal As Double = maxPoint.Min(Function(s As DynamicSourceCurvePoints) s.Time.InternalValue)

                Dim p1 As DynamicSourceCurvePoints = (From point In Points.OfType(Of DynamicSourceCurvePoints)() Where Common.CompareValue(minPointVal, point.Time.InternalValue) = 0).FirstOrDefault
                Dim p2 As DynamicSourceCurvePoints = (From point In Points.OfType(Of DynamicSourceCurvePoints)() Where Common.CompareValue(maxPointVal, point.Time.InternalValue) = 0).FirstOrDefault
                Return LinearInterpolation(p1, p2, indVarVal)
            End If
        Else
            Return targetPoint.Value.InternalValue
        End If
        Return targetValue
    End Function

    Private Function LinearInterpolation(ByVal p1 As DynamicSourceCurvePoints, ByVal p2 As DynamicSourceCurvePoints, ByVal targetTime As Double) As Double
        ' Slope between the bracketing points; for (0,0) and (10,100) it is 100/10 = 10.
        Dim m As Double = (p2.Value.InternalValue - p1.Value.InternalValue) / (p2.Time.InternalValue - p1.Time.InternalValue)
        ' Equivalent to p1.Value + m*(targetTime - p1.Time); with the slope above, time 4 gives 0
        ' - 0 + 40 = 40.
        Return p1.Value.InternalValue - (m * p1.Time.InternalValue) + (m * targetTime)
    End Function

    Public Overloads Overrides Function CopyFrom(bo As BaseObject) As Boolean
        Dim desCur As DynamicSourceCurve = CType(bo, DynamicSourceCurve)
        m_Type = desCur.m_Type
        ' Clears first so any seed point from the constructor is dropped, then clones each point
        ' so the two curves share no points.
        m_Points.Clear()
        For Each point As DynamicSourceCurvePoints In desCur.Points
            Points.Add(CType(point.Clone, DynamicSourceCurvePoints))
        Next
        Return True
    End Function

    Public Overrides Function Clone() As Object

        ' The seed point added by this constructor is removed again by CopyFrom.
        Dim newCur As DynamicSourceCurve = New DynamicSourceCurve(m_Type)
        newCur.CopyFrom(Me)
        Return newCur

    End Function

#Region "Serialization"

    ''' <summary>When implemented by a class, populates a <see cref="T:System.Runtime.Serialization.SerializationInfo" /> with the data needed to serialize the target object.</summary>
    ''' <exception cref="T:System.Security.SecurityException">The caller does not have the required permission.</exception>
    ''' <param name="info">The <see cref="T:System.Runtime.Serialization.SerializationInfo" /> to populate with data. </param>
    ''' <param name="context">The destination (see <see cref="T:System.Runtime.Serialization.StreamingContext" />) for this serialization.</param>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        MyBase.GetObjectData(info, context)

        info.AddValue("CurveType", m_Type, GetType(Common.en_DynamicBoundaryType))
        ' The whole point collection is stored as one entry and restored as one object in the
        ' deserialization constructor.
        info.AddValue("Points", m_Points, GetType(ObjectModel.ObservableCollection(Of DynamicSourceCurvePoints)))

    End Sub

    ''' <summary>The special constructor is used to deserialize values.</summary>
    ''' <param name="info">The <see cref="T:System.Runtime.Serialization.SerializationInfo" /> to populate with data. </param>
    ''' <param name="context">The destination (see <see cref="T:System.Runtime.Serialization.StreamingContext" />) for this serialization.</param>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        MyBase.New(info, context)

        m_Type = CType(info.GetValue("CurveType", GetType(Common.en_DynamicBoundaryType)), Common.en_DynamicBoundaryType)
        ' Replaces the empty collection created by the field initializer.
        m_Points = DirectCast(info.GetValue("Points", GetType(ObjectModel.ObservableCollection(Of DynamicSourceCurvePoints))), ObjectModel.ObservableCollection(Of DynamicSourceCurvePoints))

    End Sub

#End Region

End Class

<Serializable()> Public Class DynamicSourceCurvePoints
    Inherits BaseObject
    Private m_Time As DoubleSimVar
    Private m_Pressure As DoubleSimVar
    Private m_Massflow As DoubleSimVar
    Private m_Type As Common.en_DynamicBoundaryType

    Public ReadOnly Property Time() As DoubleSimVar
        Get
            Return m_Time
        End Get
    End Property

    ''' <summary>
    ''' Pressure and Tank types both read the pressure sim var; both values are kept, so changing
    ''' type switches which one is exposed without losing the other.
    ''' </summary>
    Public ReadOnly Property Value() As DoubleSimVar
        Get
            If m_Type = Common.en_DynamicBoundaryType.MassFlow Then
                Return m_Massflow
            Else
                Return m_Pressure
            End If
        End Get
    End Property

    Public Sub New(ByVal type As Common.en_DynamicBoundaryType)
        m_Type = type
        ' New points start at time 0 with both stored values 0.
        m_Time.Value = 0
        m_Massflow.Value = 0
        m_Pressure.Value = 0
    End Sub

    ''' <summary>
    ''' Changes which stored value Value returns; neither stored value is modified.
    ''' </summary>
    Public Sub ChangeType(ByVal newType As Common.en_DynamicBoundaryType)
        m_Type = newType
    End Sub

    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()

        ' Time, pressure and mass flow each carry their own unit kind, so conversions between
        ' internal and current units follow that kind.
        m_Time = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "Time"), "Time", -32767.0, Common.en_UnitEnum.Time)
        m_Pressure = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "Pressure"), "Pressure", -32767.0, Common.en_UnitEnum.Pressure)
        m_Massflow = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "MassFlow"), "MassFlow", -32767.0, Common.en_UnitEnum.MassFlow)
    End Sub

    Public Overloads Overrides Function CopyFrom(bo As BaseObject) As Boolean

        ' Copies time, pressure and mass flow by property name as SI internal values, so both
        ' stored values carry over whatever the type.
        For Each sv In Me.SimVars
            sv.CopyValue(bo(sv.PropertyName).InternalValueAsObject, Common.en_Units.SI)
        Next

        Dim desCur As DynamicSourceCurvePoints = CType(bo, DynamicSourceCurvePoints)
        ' The type is copied after the values so the copy exposes the same stored value through
        ' Value.
        m_Type = desCur.m_Type
        Return True

    End Function

    Public Overrides Function Clone() As Object

        ' Constructed with the same type, then overwritten by CopyFrom.
        Dim newCur As DynamicSourceCurvePoints = New DynamicSourceCurvePoints(m_Type)
        newCur.CopyFrom(Me)
        Return newCur

    End Function

#Region "Serialization"

    ''' <summary>The special constructor is used to deserialize values.</summary>
    ''' <param name="info">The <see cref="T:System.Runtime.Serialization.SerializationInfo" /> to populate with data. </param>
    ''' <param name="context">The destination (see <see cref="T:System.Runtime.Serialization.StreamingContext" />) for this serialization.</param>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        MyBase.New(info, context)

        ' Reads the "DataType" key written by GetObjectData below.
        m_Type = CType(info.GetValue("DataType", GetType(Common.en_DynamicBoundaryType)), Common.en_DynamicBoundaryType)

    End Sub

    ''' <summary>When implemented by a class, populates a <see cref="T:System.Runtime.Serialization.SerializationInfo" /> with the data needed to serialize the target object.</summary>
    ''' <exception cref="T:System.Security.SecurityException">The caller does not have the required permission.</exception>
    ''' <param name="info">The <see cref="T:System.Runtime.Serialization.SerializationInfo" /> to populate with data. </param>
    ''' <param name="context">The destination (see <see cref="T:System.Runtime.Serialization.StreamingContext" />) for this serialization.</param>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        MyBase.GetObjectData(info, context)
        info.AddValue("DataType", m_Type, GetType(Common.en_DynamicBoundaryType))

    End Sub

#End Region

End Class
