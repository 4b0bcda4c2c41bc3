' Holds the inputs and result checks for a flare tip with a single inlet, whose pressure drop
' setup is either a diameter and fitting-loss settings or user curves (each DpCurve has a
' molecular weight and mass-flow points). Settings live in sim vars created in InitializeSimVars
' and are reached through typed properties. Results are looked up per scenario by UID through
' ResObj and HasResult, and AnalyseResults, Violation and Warning then turn them into warnings and
' flags. Net heating value and its status come from the composition at the end of the inlet pipe
' that meets the tip. Curves are carried separately from the base data through copying, cloning,
' binary serialization and XML export/import, where GetContainedCurveNode regroups flat curve and
' point rows before DpCurve and DpCurvePt parse them.
Imports System.Reflection
Imports InterfacesForSteadyStateUnitOp

<Serializable()>
Public Class FlareTip
    Inherits UnitOperationBase

#Region "Fields And Properties"
    ''' <summary>
    ''' Names under which a curve's molecular weight, a curve point and a point's flow or
    ''' pressure drop are validated and exported. In an Access import each curve point starts at the
    ''' column whose name holds CurvePointMassFlowPresDropName (MassFlow1_1, PresDrop1_1, ...).
    ''' </summary>
    Public Const CurveMolWtPropertyName As String = "CurveMolWt"
    Public Const CurvePointPropertyName As String = "CurvePoint"
    Public Const CurvePointMassFlowPresDropName As String = "MassFlow"
    ''' <summary>
    ''' Starts at -32767.0. While it holds that value, GetBodyDiameter uses the inlet pipe's
    ''' internal diameter instead and DescribeCalculations leaves out its diameter block.
    ''' </summary>
    Private m_Diameter As DoubleSimVar
    Private m_CompressibleTransition As DoubleSimVar
    Private m_Method As EnumSimVar(Of Common.en_SwageMethod)
    Private m_TwoPhaseCorrection As EnumSimVar(Of Common.en_YesNo)
    Private m_IsothermalPressureDrop As EnumSimVar(Of Common.en_YesNo)
    Private m_FittingLossCoefficient As DoubleSimVar
    Private m_FittingLossCoefficientBasis As EnumSimVar(Of Common.en_KBasis)
    Private m_UseCurves As BooleanSimVar
    ''' <summary>
    ''' Typed Object, so calls made through it, such as Count in NumCurves, are late-bound. The
    ''' Curves setter and the deserialization constructor can replace it. The parameterless
    ''' constructor leaves it empty, while the named constructor adds one curve.
    ''' </summary>
    Private m_Curves As Object = New ObjectModel.ObservableCollection(Of DpCurve)
    Private m_FlowExtrapolation As BooleanSimVar
    Private m_MolWtExtrapolation As BooleanSimVar
    Private m_PressureCorrection As BooleanSimVar
    Private m_RefTemp As DoubleSimVar
    Private m_Sizeable As StringSimVar
    Private m_UsePipeClass As StringSimVar
    Private m_WallThickness As StringSimVar
    Private m_InternalDiameter As StringSimVar
    Private m_Schedule As StringSimVar
    Private m_NominalDiameter As StringSimVar
    Private m_ThermalConductivity As StringSimVar
    Private m_Roughness As StringSimVar
    Private m_Material As StringSimVar
    Private m_ChokeMethod As IntegerSimVar


    ''' <summary>
    ''' Returns the sim var itself rather than its value. Because its type is DoubleSimVar, the
    ''' one-argument CopyFrom still transfers it even though there is no setter.
    ''' </summary>
    Public ReadOnly Property Diameter() As DoubleSimVar
        Get
            Return m_Diameter
        End Get
    End Property

    Public Property CompressibleTransition() As Double
        Get
            Return m_CompressibleTransition.Value
        End Get
        Set(ByVal value As Double)
            m_CompressibleTransition.Value = value
        End Set
    End Property

    Public Property Method() As Common.en_SwageMethod
        Get
            Return m_Method.Value
        End Get
        Set(value As Common.en_SwageMethod)
            m_Method.Value = value
        End Set
    End Property

    Public Property TwoPhaseCorrection() As Common.en_YesNo
        Get
            Return m_TwoPhaseCorrection.Value
        End Get
        Set(ByVal value As Common.en_YesNo)
            m_TwoPhaseCorrection.Value = value
        End Set
    End Property

    Public Property IsothermalPressureDrop() As Common.en_YesNo
        Get
            Return m_IsothermalPressureDrop.Value
        End Get
        Set(ByVal value As Common.en_YesNo)
            m_IsothermalPressureDrop.Value = value
        End Set
    End Property

    Public Property FittingLossCoefficient() As Double
        Get
            Return m_FittingLossCoefficient.Value
        End Get
        Set(ByVal value As Double)
            m_FittingLossCoefficient.Value = value
        End Set
    End Property

    Public Property FittingLossCoefficientBasis() As Common.en_KBasis
        Get
            Return m_FittingLossCoefficientBasis.Value
        End Get
        Set(ByVal value As Common.en_KBasis)
            m_FittingLossCoefficientBasis.Value = value
        End Set
    End Property

    Public Property UseCurves() As Boolean
        Get
            Return m_UseCurves.Value
        End Get
        Set(ByVal value As Boolean)
            m_UseCurves.Value = value
        End Set
    End Property

    Public ReadOnly Property NumCurves() As Integer
        Get
            Return m_Curves.Count
        End Get
    End Property

    ''' <summary>
    ''' Hands out the live collection, so Add and Clear made through this property change the tip's
    ''' own curves. The setter stores whatever list it is given.
    ''' </summary>
    Public Property Curves() As IList(Of DpCurve)
        Get
            Return m_Curves
        End Get
        Set(ByVal value As IList(Of DpCurve))
            m_Curves = value
        End Set
    End Property

    Public Property FlowExtrapolation() As Boolean
        Get
            Return m_FlowExtrapolation.Value
        End Get
        Set(ByVal value As Boolean)
            m_FlowExtrapolation.Value = value
        End Set
    End Property

    Public Property MolWtExtrapolation() As Boolean
        Get
            Return m_MolWtExtrapolation.Value
        End Get
        Set(value As Boolean)
            m_MolWtExtrapolation.Value = value
        End Set
    End Property

    Public Property PressureCorrection() As Boolean
        Get
            Return m_PressureCorrection.Value
        End Get
        Set(ByVal value As Boolean)
            m_PressureCorrection.Value = value
        End Set
    End Property

    Public ReadOnly Property RefTemp() As DoubleSimVar
        Get
            Return m_RefTemp
        End Get
    End Property

    Public Property Sizeable() As String
        Get
            Return m_Sizeable.Value
        End Get
        Set(value As String)
            m_Sizeable.Value = value
        End Set
    End Property

    Public Property UsePipeClass() As String
        Get
            Return m_UsePipeClass.Value
        End Get
        Set(ByVal value As String)
            m_UsePipeClass.Value = value
        End Set
    End Property

    Public Property WallThickness() As String
        Get
            Return m_WallThickness.Value
        End Get
        Set(ByVal value As String)
            m_WallThickness.Value = value
        End Set
    End Property

    Public Property InternalDiameter() As String
        Get
            Return m_InternalDiameter.Value
        End Get
        Set(ByVal value As String)
            m_InternalDiameter.Value = value
        End Set
    End Property

    Public Property Schedule() As String
        Get
            Return m_Schedule.Value
        End Get
        Set(ByVal value As String)
            m_Schedule.Value = value
        End Set
    End Property

    Public Property NominalDiameter() As String
        Get
            Return m_NominalDiameter.Value
        End Get
        Set(value As String)
            m_NominalDiameter.Value = value
        End Set
    End Property

    Public Property ThermalConductivity() As String
        Get
            Return m_ThermalConductivity.Value
        End Get
        Set(value As String)
            m_ThermalConductivity.Value = value
        End Set
    End Property

    Public Property Roughness() As String
        Get
            Return m_Roughness.Value
        End Get
        Set(ByVal value As String)
            m_Roughness.Value = value
        End Set
    End Property

    Public Property Material() As String
        Get
            Return m_Material.Value
        End Get
        Set(value As String)
            m_Material.Value = value
        End Set
    End Property

    <Excluded()>
    Public ReadOnly Property ResObj As Result
        Get
            ' Prefers the result the current scenario holds under this UID. Otherwise, when a
            ' scenario is current, it falls back to the case lookup by scenario name and unit
            ' name. It returns Nothing when there is no current scenario.
            Dim scene = FlarenetApplication.Instance.CurrentCase.CurrentScenario
            If scene IsNot Nothing Then
                If scene.ResultIDs.Contains(UID) Then
                    Return scene.GetResult(UID)
                End If
            End If
            If scene Is Nothing Then Return Nothing
            Return FlarenetApplication.Instance.CurrentCase(scene.Name, Name)
        End Get
    End Property

    Public Property ChokeMethod() As Integer
        Get
            Return m_ChokeMethod.Value
        End Get
        Set(value As Integer)
            m_ChokeMethod.Value = value
        End Set
    End Property

    Public Overrides ReadOnly Property DescribeCalculations() As String
        Get
            ' Starts as Nothing, which VB string concatenation with &= treats as an empty string,
            ' so the first append needs no special case.
            Dim des As String = Nothing
            If UseCurves Then
                des &= "User Pressure Drop Curve Used"
            Else
                des &= "Fittings Loss = " & m_FittingLossCoefficient.ToString
                If FittingLossCoefficientBasis = Common.en_KBasis.TotalPressure Then
                    des &= " (Total)"
                Else
                    des &= " (Static)"
                End If
                des &= " : Isothermal Presssure Drop = " & m_IsothermalPressureDrop.ToString
            End If

            des &= vbCrLf

            ' The second and third lines only appear once a diameter has been entered. With the
            ' -32767.0 default, the text ends after the first line break. The n3 format gives
            ' three decimals, so 0.5 is written as 0.500.
            If Diameter.Value <> -32767.0 Then
                Dim numericFormat As String = "n3"
                des &= "Diameter = "
                des &= Diameter.Value.ToString(numericFormat)
                des &= " : Two Phase Correction  = " & m_TwoPhaseCorrection.ToString
                des &= vbCrLf
                des &= "Incompressible Calculation = " & m_Method.ToString
                des &= " : Compressible Transition = " & m_CompressibleTransition.ToStringWithUnit
                des &= " : Isothermal Pressure Drop = " & m_IsothermalPressureDrop.ToString
            End If
            Return des
        End Get
    End Property

    ''' <summary>
    ''' Returns the tip's own diameter unless it still holds -32767.0 and an inlet pipe is
    ''' connected. In that case the pipe's internal diameter is used. With no pipe connected, the
    ''' -32767.0 is returned as it is.
    ''' </summary>
    Friend ReadOnly Property GetBodyDiameter As Double
        Get
            Dim p0 As Pipe = GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint)
            If p0 IsNot Nothing AndAlso m_Diameter.Value = -32767.0 Then Return p0.InternalDiameter.Value
            Return m_Diameter.Value
        End Get
    End Property

    ''' <summary>
    ''' Together with IsPositionExists and GetConnectionPositionName, this limits the tip to one
    ''' connection, at the start point, shown under the inlet name.
    ''' </summary>
    Public Overrides ReadOnly Property MaxConnectionCount As Integer
        Get
            Return 1
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Runs only in curve mode and only when the current scenario holds a result for this UID. Flow
    ''' bounds are checked curve by curve until one curve flags the flow; after that, later curves
    ''' only add their molecular weights. Each warning is raised only when its extrapolation option
    ''' is off, so at most two warnings are added per call.
    ''' </summary>
    Public Overrides Sub AnalyseResults()
        ' Or does not short-circuit, so HasResult is evaluated even when UseCurves is False.
        If UseCurves = False Or HasResult() = False Then Exit Sub
        ' HasResult has already confirmed that the scenario lists this UID, so both ResObj reads
        ' take the scenario branch rather than the case lookup.
        Dim mFlow As Double = ResObj.MassFlow.Value
        Dim mWt As Double = ResObj.MolWt.Value
        Dim mWts As New List(Of Double)
        Dim mFlows As New List(Of Double)
        Dim flowExtrapolationMsg As String = String.Empty
        Dim mWtsExtrapolationMsg As String = String.Empty
        For Each crv As DpCurve In Curves
            mWts.Add(crv.MolWt)
            If flowExtrapolationMsg = String.Empty Then
                mFlows.Clear()
                For Each pt As DpCurvePt In crv.Points
                    mFlows.Add(pt.MassFlow.Value)
                Next
                ' Only the first and last points are compared, so points must be in ascending
                ' mass-flow order. For example, points at 1000, 5000 and 20000 warn for a flow of
                ' 25000 but not for 3000. A curve with no points is skipped.
                If mFlows.Count > 0 AndAlso (mFlows.First > mFlow Or mFlows.Last < mFlow) Then
                    flowExtrapolationMsg = String.Format("Flare Tip: '{0}' fluid flow is outside the bounds of the supplied curves, 'Flow Extrapolation' is not checked, the pressure drop is calculated using the corresponding bounding flow.", Name)
                End If
            End If
        Next
        ' The bounds are the first and last curves in list order, so curves must be sorted by
        ' molecular weight. The check is skipped when there are no curves.
        If mWts.Count > 0 AndAlso (mWts.First > mWt Or mWts.Last < mWt) Then
            mWtsExtrapolationMsg = String.Format("Flare Tip '{0}' fluid molecular weight is outside the bounds of the supplied curves, 'Mol.Wt. Extrapolation' is not checked, the pressure drop is calculated using the corresponding bounding molecular weight.", Name)
        End If
        If String.IsNullOrEmpty(flowExtrapolationMsg) = False And FlowExtrapolation = False Then
            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Warning, flowExtrapolationMsg, Nothing, ""))
        End If
        If String.IsNullOrEmpty(mWtsExtrapolationMsg) = False And MolWtExtrapolation = False Then
            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Warning, mWtsExtrapolationMsg, Nothing, ""))
        End If
    End Sub

#Region "Constructors and Initializas"

    ''' <summary>
    ''' Leaves Curves as the empty collection from the field initializer and sets none of the
    ''' defaults that the named constructor applies.
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Gives a new named tip a fitting loss coefficient of 1 on a total pressure basis, with curve
    ''' mode and both extrapolations off and one default curve. The coefficient is written through
    ''' InternalValue rather than the Value property.
    ''' </summary>
    Sub New(tipName As String)
        Me.New()
        Me.Name = tipName
        m_FittingLossCoefficient.InternalValue = 1.0
        FittingLossCoefficientBasis = Common.en_KBasis.TotalPressure
        IsothermalPressureDrop = Common.en_YesNo.No
        ' The sim var's own default is False, so tips built by name start with pressure correction
        ' on, unlike that default.
        PressureCorrection = True
        FlowExtrapolation = False
        MolWtExtrapolation = False
        UseCurves = False
        Curves.Add(New DpCurve(Me))
    End Sub

    ''' <summary>
    ''' Creates each sim var under the name used for lookup and export, after the base class has
    ''' created its own. Double, enum and integer sim vars start at -32767.0, Booleans at False and
    ''' strings at String.Empty.
    ''' </summary>
    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()

        Me.m_Diameter = Me.CreateSimVar(Of Double)("Diameter", -32767.0, Common.en_UnitEnum.SmallLength, True)
        Me.m_CompressibleTransition = Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "CompressibleTransition", -32767.0, Common.en_UnitEnum.Percentage)

        Me.m_Method = Me.CreateSimVar(Of Common.en_SwageMethod)(New FlagPackage(True, True, True, True, False, ""), "Method", -32767.0)

        Me.m_TwoPhaseCorrection = Me.CreateSimVar(Of Common.en_YesNo)(New FlagPackage(True, True, True, True, False, ""), "TwoPhaseCorrection", -32767.0)

        Me.m_IsothermalPressureDrop = Me.CreateSimVar(Of Common.en_YesNo)("IsothermalPressureDrop", -32767.0)
        Me.m_FittingLossCoefficient = Me.CreateSimVar(Of Double)("FittingLossCoefficient", -32767.0, Common.en_UnitEnum.NotSpecified)
        Me.m_FittingLossCoefficientBasis = Me.CreateSimVar(Of Common.en_KBasis)("FittingLossCoefficientBasis", -32767.0)
        Me.m_UseCurves = Me.CreateSimVar(Of Boolean)("UseCurves", False)
        Me.m_FlowExtrapolation = Me.CreateSimVar(Of Boolean)("FlowExtrapolation", False)
        Me.m_MolWtExtrapolation = Me.CreateSimVar(Of Boolean)("MolWtExtrapolation", False)
        Me.m_PressureCorrection = Me.CreateSimVar(Of Boolean)("PressureCorrection", False)
        Me.m_RefTemp = Me.CreateSimVar(Of Double)("RefTemp", -32767.0, Common.en_UnitEnum.Temperature, True)

        Me.m_Sizeable = Me.CreateSimVar(Of String)("Sizeable", String.Empty)
        Me.m_UsePipeClass = Me.CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, ""), "UsePipeClass", String.Empty)
        Me.m_WallThickness = Me.CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, ""), "WallThickness", String.Empty)
        Me.m_InternalDiameter = Me.CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, ""), "InternalDiameter", String.Empty)

        Me.m_Schedule = Me.CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, ""), "Schedule", String.Empty)
        Me.m_NominalDiameter = Me.CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, ""), "NominalDiameter", String.Empty)
        Me.m_ThermalConductivity = Me.CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, ""), "ThermalConductivity", String.Empty)
        Me.m_Roughness = Me.CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, ""), "Roughness", String.Empty)
        Me.m_Material = Me.CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, ""), "Material", String.Empty)
        Me.m_ChokeMethod = Me.CreateSimVar(Of Integer)(New FlagPackage(True, True, True, True, False, ""), "ChokeMethod ", -32767.0)

    End Sub

#End Region

    ''' <summary>
    ''' Returns the inlet name for any position asked, since IsPositionExists accepts only the start
    ''' point.
    ''' </summary>
    Public Overrides Function GetConnectionPositionName(position As ConnectionPosition) As String
        Return FnetResources.Resources.Inlet
    End Function

    Protected Overrides Function IsPositionExists(position As ConnectionPosition) As Boolean
        Return position = ConnectionPosition.AtStartPoint
    End Function

    ''' <summary>
    ''' Builds a profile row for this tip from the results of the pipe that ends at it. Pressure,
    ''' temperature, Mach number and RhoV2 are read at result index 1, the index NetHeatingValue
    ''' uses when the tip is not at the pipe's start. Flows and noise are single values. Temperature
    ''' limits come from the solver: carbon steel limits when the pipe is carbon, and stainless
    ''' limits for any other material.
    ''' </summary>
    Public Overrides Function SetNodeInfoToColumnInfoAccordingLastNode(ByVal i As Integer, ByVal lastpipe As Pipe) As ColumnInfo
        Dim info As New ColumnInfo
        info.m_Step = i
        info.m_Name = Me.Name
        info.m_Pressure = lastpipe.ResObj.PresStatic(1).Value
        info.m_Temperature = lastpipe.ResObj.Temperature(1).Value
        If lastpipe.Material = MaterialType.Carbon Then
            info.m_MaxTemp = FlarenetApplication.Instance.GetSolver.MaxTemp(MaterialType.Carbon).Value
            info.m_MinTemp = FlarenetApplication.Instance.GetSolver.MinTemp(MaterialType.Carbon).Value
        Else
            info.m_MaxTemp = FlarenetApplication.Instance.GetSolver.MaxTemp(MaterialType.Stainless).Value
            info.m_MinTemp = FlarenetApplication.Instance.GetSolver.MinTemp(MaterialType.Stainless).Value
        End If
        info.m_MassFlow = lastpipe.ResObj.MassFlow.Value
        info.m_MolarFlow = lastpipe.ResObj.MolarFlow.Value
        info.m_MachNo = lastpipe.ResObj.MachNo(1).Value
        info.m_Noise = lastpipe.ResObj.Noise.Value
        info.m_RhoV2 = lastpipe.ResObj.RhoV2(1).Value
        Return info
    End Function

#Region "Copy Procedures"
    ''' <summary>
    ''' Copies by reflection over every public and non-public instance property of the runtime type.
    ''' Curves is deep-copied by cloning each DpCurve. Writable value-type and String properties,
    ''' including the enum and Boolean ones, and every DoubleSimVar property, writable or not, go
    ''' through TransferValuesFromOldToNew. Read-only values such as NumCurves and class-typed
    ''' properties such as ResObj are skipped. Returns False without changing anything when bo is
    ''' not a FlareTip.
    ''' </summary>
    Public Overrides Function CopyFrom(bo As BaseObject) As Boolean
        Dim m As FlareTip = TryCast(bo, FlareTip)
        If m Is Nothing Then
            Return False
        End If


        Dim propertyInfos As PropertyInfo() = Me.GetType().GetProperties(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)

        For Each pi As PropertyInfo In propertyInfos

            If pi.Name.Equals("Curves") Then
                Me.Curves.Clear()
                For Each crv As DpCurve In m.Curves
                    Me.Curves.Add(CType(crv.Clone, DpCurve))
                Next
            ElseIf pi.CanWrite = True AndAlso ((pi.PropertyType.IsValueType = True) Or pi.PropertyType.Equals(GetType(String))) Then
                TransferValuesFromOldToNew(m, pi)
            ElseIf pi.PropertyType.IsClass = True AndAlso pi.PropertyType.Equals(GetType(DoubleSimVar)) Then
                TransferValuesFromOldToNew(m, pi)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Unlike the one-argument overload, this leaves all property copying to the base and only adds
    ''' the deep copy of the curves afterward. Returns False for Nothing or for any object that is
    ''' not a FlareTip.
    ''' </summary>
    Public Overrides Function CopyFrom(bo As BaseObject, withName As Boolean) As Boolean
        If bo Is Nothing OrElse (TypeOf bo Is FlareTip) = False Then
            Return False
        Else
            MyBase.CopyFrom(bo, withName)
            Dim m As FlareTip = CType(bo, FlareTip)
            Me.Curves.Clear()
            For Each crv As DpCurve In m.Curves
                Me.Curves.Add(CType(crv.Clone, DpCurve))
            Next
            Return True
        End If
    End Function
#End Region

#Region "Results Analysis Void"
    ''' <summary>
    ''' True only when a scenario is current and lists this UID among its results. The case-level
    ''' fallback that ResObj uses is not considered.
    ''' </summary>
    Public Function HasResult() As Boolean
        Dim scene = FlarenetApplication.Instance.CurrentCase.CurrentScenario
        If scene IsNot Nothing Then
            If scene.ResultIDs.Contains(UID) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns -32767.0 at the first check that fails: heat-of-combustion support off, no inlet
    ''' pipe, no pipe result, no phase-0 result, or no composition. GetNHVCalcStatus runs the same
    ''' checks in the same order to report which one failed, so the two must change together.
    ''' </summary>
    Public ReadOnly Property NetHeatingValue As Double
        Get
            If FlarenetApplication.Instance.GetPreferences.DBSupportForHeatOfCombustion = False Then
                Return -32767.0
            End If
            Dim inletPipe As Pipe = Me.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint)
            If inletPipe Is Nothing Then
                Return -32767.0
            End If
            If inletPipe.ResObj Is Nothing Then
                Return -32767.0
            End If
            ' A pipe's results hold two ends. Index 0 is read when this tip sits at the pipe's
            ' start point, and 1 otherwise, so a pipe running into the tip is read at its end.
            ' Phase index 0 supplies the composition.
            Dim pipeResultPosition As Integer = If(inletPipe.GetPositionByConnectionObject(Me) = ConnectionPosition.AtStartPoint, 0, 1)
            If inletPipe.ResObj.Phase(pipeResultPosition, 0) Is Nothing Then
                Return -32767.0
            End If
            Dim composition As Composition = inletPipe.ResObj.Phase(pipeResultPosition, 0).Composition
            If composition Is Nothing Then
                Return -32767.0
            End If
            Return composition.GetNetHeatingValue()
        End Get
    End Property

    ''' <summary>
    ''' Maps each failing check of NetHeatingValue to a status. Missing database support gives
    ''' NoDatabaseSupport, a missing pipe or pipe result gives Dirty, and a missing phase or
    ''' composition gives NoCompostionResult. Success means NetHeatingValue will reach
    ''' GetNetHeatingValue.
    ''' </summary>
    Public Function GetNHVCalcStatus() As NHVCalcStatus
        If FlarenetApplication.Instance.GetPreferences.DBSupportForHeatOfCombustion = False Then
            Return NHVCalcStatus.NoDatabaseSupport
        End If
        Dim inletPipe As Pipe = Me.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint)
        If inletPipe Is Nothing Then
            Return NHVCalcStatus.Dirty
        End If
        If inletPipe.ResObj Is Nothing Then
            Return NHVCalcStatus.Dirty
        End If
        Dim pipeResultPosition As Integer = If(inletPipe.GetPositionByConnectionObject(Me) = ConnectionPosition.AtStartPoint, 0, 1)
        If inletPipe.ResObj.Phase(pipeResultPosition, 0) Is Nothing Then
            Return NHVCalcStatus.NoCompostionResult
        End If
        If inletPipe.ResObj.Phase(pipeResultPosition, 0).Composition Is Nothing Then
            Return NHVCalcStatus.NoCompostionResult
        End If
        Return NHVCalcStatus.Success
    End Function

#End Region

#Region "Display Property Names"
    ''' <summary>
    ''' Fills the shared dictionary whenever it is empty and returns the same instance to every
    ''' caller, so all tips share its four sim-var-name to display-name entries. Anything a caller
    ''' adds stays there.
    ''' </summary>
    Public Shared Function PropertyDisplayNameDictionaryOne() As Dictionary(Of String, String)
        If m_PropertyDisplayNameDictionaryOne Is Nothing Then m_PropertyDisplayNameDictionaryOne = New Dictionary(Of String, String)
        If m_PropertyDisplayNameDictionaryOne.Count = 0 Then
            m_PropertyDisplayNameDictionaryOne.Add("Diameter", FnetResources.ResourcesProperty.Property_Diameter)
            m_PropertyDisplayNameDictionaryOne.Add("CompressibleTransition", FnetResources.ResourcesProperty.Property_CompressibleTransition)
            m_PropertyDisplayNameDictionaryOne.Add("FittingLossCoefficient", FnetResources.ResourcesProperty.Property_FittingLossCoefficient)
            m_PropertyDisplayNameDictionaryOne.Add("RefTemp", FnetResources.ResourcesProperty.Property_RefTemp)
        End If
        Return m_PropertyDisplayNameDictionaryOne
    End Function

    ''' <summary>
    ''' Shared by all tips and created here, so the Nothing check above only matters if the field is
    ''' later set to Nothing.
    ''' </summary>
    Private Shared m_PropertyDisplayNameDictionaryOne As New Dictionary(Of String, String)
#End Region

#Region "Validate & Clone"
    ''' <summary>
    ''' Checks curve edits by property name before falling back to the base. A curve molecular
    ''' weight below 2 returns "MolWt", so 1.5 fails and 2 passes. A negative mass flow or pressure
    ''' drop returns the message. Passing values return String.Empty. A curve point value must be a
    ''' DpCurvePt, or CType throws.
    ''' </summary>
    Public Overrides Function Validate(name As String, value As Object, Optional isProperty As Integer = 0) As String
        Select Case name
            Case CurveMolWtPropertyName
                If CDbl(value) < 2 Then
                    Return "MolWt"
                End If
            Case CurvePointMassFlowPresDropName
                If CDbl(value) < 0 Then
                    Return "MassFlow/PresDrop should be be nonnegative."
                End If
            Case CurvePointPropertyName
                Dim cpt As DpCurvePt = CType(value, DpCurvePt)

            Case Else
                Return MyBase.Validate(name, value, isProperty)
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' The named constructor adds a default curve, but CopyFrom clears Curves before cloning the
    ''' source's curves, so the copy ends up with exactly the source's curves.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim fTip As New FlareTip(Me.Name)
        fTip.CopyFrom(Me)
        Return fTip
    End Function

#End Region

#Region "Serialization"
    ''' <summary>
    ''' Curves are written outside the base data under the "Curves" key. The deserialization
    ''' constructor reads them back under the same key and type, so the two must change together.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("Curves", m_Curves, GetType(ObjectModel.ObservableCollection(Of DpCurve)))
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        m_Curves = info.GetValue("Curves", GetType(ObjectModel.ObservableCollection(Of DpCurve)))
    End Sub

#End Region

#Region "XML Export Import"
    ''' <summary>
    ''' Extends the base definition with the upstream connection, its connection position and the
    ''' curve definition. Types starting with "x" add these without offsets. Types starting with "e"
    ''' place them after the highest existing Offset. Any other type adds children typed String and
    ''' Integer.
    ''' </summary>
    Public Shared Shadows Function GetDefinitionXML(root As XElement, operation As String, operationValue As String, defType As String) As XElement
        Dim defElement As XElement = UnitOperationBase.GetDefinitionXML(root, operation, operationValue, defType, GetType(FlareTip))
        If defType.StartsWith("x") Then

            defElement.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, ""))

            defElement.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, ""))

            defElement.Add(DpCurve.GetCurveDefinitionXML(operation, operationValue, defType, -1))

        ElseIf defType.StartsWith("e") Then
            ' In VB, comparing an attribute value with Nothing also treats an empty string as
            ' missing, so only elements with a non-empty Offset are kept.
            Dim listElements = defElement.Descendants().Where(Function(el As XElement) el.@Offset <> Nothing).Select(Function(el As XElement)
                                                                                                                       Return el
                                                                                                                   End Function)
            ' With a highest Offset of 12, the upstream connection gets 13 and its position gets
            ' 14. The curve definition is also passed 14, not 15, as its starting offset.
            Dim offset As Integer = listElements.Max(Function(p As XElement) Integer.Parse(p.@Offset))
            offset += 1

            defElement.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, offset.ToString))
            offset += 1

            defElement.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, offset.ToString))

            defElement.Add(DpCurve.GetCurveDefinitionXML(operation, operationValue, defType, offset))
        Else
            defElement.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, GetType(String), "") _
            )

            defElement.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, GetType(Integer), "") _
            )

            defElement.Add(DpCurve.GetCurveDefinitionXML(operation, operationValue, defType, -1))
        End If

        Return defElement
    End Function

    ''' <summary>
    ''' Adds curve rows only when the definition has a Curves node that CanExport accepts. Each
    ''' curve writes its own rows through GetCurvesXMLData with a 1-based index, and each call takes
    ''' and returns the accumulated element.
    ''' </summary>
    Public Overrides Function GetXMLData(root As XElement, defNode As XElement, defType As String, ParamArray args() As Object) As XElement
        Dim xel As XElement = MyBase.GetXMLData(root, defNode, defType)
        Dim curvesAndPointsNode = defNode.Elements("Curves").FirstOrDefault()


        If curvesAndPointsNode Is Nothing = True Then Return xel

        If CanExport(curvesAndPointsNode) = False Then Return xel
        For i As Integer = 0 To Me.Curves.Count - 1
            xel = Me.Curves(i).GetCurvesXMLData(xel, curvesAndPointsNode, defType, i + 1)
        Next
        Return xel
    End Function

    ''' <summary>
    ''' Reads the base data first, then the curves. Existing curves are replaced only when
    ''' GetContainedCurveNode finds at least one tip-name group, so data without curve rows leaves
    ''' the current curves untouched. Points are rebuilt from level-1 groups only when the Points
    ''' definition exists, is importable and is marked as contained; otherwise each new curve keeps
    ''' whatever points its constructor gave it.
    ''' </summary>
    Public Overrides Sub SetXMLData(dataNode As XElement, defNode As XElement, defType As String, ParamArray args() As Object)
        MyBase.SetXMLData(dataNode, defNode, defType)
        Dim curvesAndPointsNode = defNode.Elements("Curves").FirstOrDefault()
        If curvesAndPointsNode Is Nothing = True OrElse CanImport(curvesAndPointsNode) = False Then Exit Sub

        Dim containers As List(Of XElement) = Nothing
        containers = GetContainedCurveNode(curvesAndPointsNode, dataNode, defType, 0)
        If containers IsNot Nothing Then
            Me.Curves.Clear()
            For Each inputCurve As XElement In containers
                Dim curve As New DpCurve(Me)
                curve.SetXMLData(inputCurve, curvesAndPointsNode, defType)
                ' Added to the collection before its points are read. The same object is then
                ' filled in place, so the order does not lose points.
                Me.m_Curves.Add(curve)

                Dim pointsNode = curvesAndPointsNode.Elements("Points").FirstOrDefault
                If pointsNode IsNot Nothing AndAlso CanImport(pointsNode) Then
                    Dim pointsContainer As List(Of XElement) = Nothing
                    If IsContained(pointsNode) Then
                        pointsContainer = GetContainedCurveNode(pointsNode, inputCurve, defType, 1)
                    End If
                    If pointsContainer IsNot Nothing Then
                        curve.Points.Clear()
                        For Each pointData As XElement In pointsContainer
                            Dim p As New DpCurvePt(curve)
                            p.SetXMLData(pointData, pointsNode, defType)
                            curve.Points.Add(p)

                        Next
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Regroups a flat run of sibling elements into new elements named after defContained. args(0)
    ''' gives the level: at 0 a group starts at each tip-name element, at 1 at each point marker.
    ''' Elements before the first marker are dropped. Every element from one marker up to the next
    ''' joins that marker's group. Returns Nothing when no marker is found.
    ''' </summary>
    Public Function GetContainedCurveNode(defContained As XElement, dataContainer As XElement, defType As String, ParamArray args() As Object) As List(Of XElement)

        'return all XElement that equal with defContained
        Dim result As List(Of XElement) = Nothing
        Dim stata As String = String.Empty
        Dim containedParent As XElement = Nothing
        ' The loop advances before it reads, so the first child of dataContainer is never
        ' examined. Iteration stops after the last child has been handled.
        Dim el = CType(dataContainer.FirstNode, XElement)

        Dim level As Integer = CInt(args(0))
        Do
            el = CType(el.NextNode, XElement)
            ' "e" data carries the field name in a Name attribute, while "x" and other types are
            ' matched on the element name itself.
            If defType.StartsWith("e") Then
                Dim attributeName = el.Attribute("Name").Value.ToString

                If el.Attribute("Name").Value.ToString.Contains("TipName") AndAlso level = 0 Then
                    stata = el.Attribute("Value").Value
                    If result Is Nothing Then
                        result = New List(Of XElement)
                    End If
                    containedParent = New XElement(defContained.Name)
                    result.Add(containedParent)
                End If

                If el.Attribute("Name").Value.ToString.Contains("CurveDataPointNo") AndAlso level = 1 Then
                    stata = el.Attribute("Value").Value
                    If result Is Nothing Then
                        result = New List(Of XElement)
                    End If
                    containedParent = New XElement(defContained.Name)
                    result.Add(containedParent)
                End If

                If containedParent IsNot Nothing Then
                    ' In LINQ to XML, adding an element that already has a parent adds a copy. So
                    ' el stays in dataContainer, and NextNode keeps walking the original sequence.
                    containedParent.Add(el)
                End If
            ElseIf defType.StartsWith("x") Then
                If el.Name.ToString.Contains("TipName") AndAlso level = 0 Then
                    stata = el.Attribute("Value").Value
                    If result Is Nothing Then
                        result = New List(Of XElement)
                    End If
                    containedParent = New XElement(defContained.Name)
                    result.Add(containedParent)
                End If

                If el.Name.ToString.Contains("CurveDataPointNo") AndAlso level = 1 Then
                    stata = el.Attribute("Value").Value
                    If result Is Nothing Then
                        result = New List(Of XElement)
                    End If
                    containedParent = New XElement(defContained.Name)
                    result.Add(containedParent)
                End If


                If containedParent IsNot Nothing Then
                    ' The Name attribute is set on the original element before it is copied, with
                    ' digits and underscores removed. For example, MassFlow1_1 becomes MassFlow,
                    ' so the grouped fields carry plain names without curve and point suffixes.
                    el.SetAttributeValue("Name", System.Text.RegularExpressions.Regex.Replace(el.Name.ToString, "[0-9_]", String.Empty))
                    containedParent.Add(el)
                End If
            Else
                If el.Name.ToString.Contains("TipName") AndAlso level = 0 Then
                    stata = el.Attribute("Value").Value
                    If result Is Nothing Then
                        result = New List(Of XElement)
                    End If
                    containedParent = New XElement(defContained.Name)
                    result.Add(containedParent)
                End If

                ' Each MassFlow column opens a new point group here, so the PresDrop column that
                ' follows it joins the same point.
                If el.Name.ToString.Contains(CurvePointMassFlowPresDropName) AndAlso level = 1 Then
                    stata = el.Attribute("Value").Value
                    If result Is Nothing Then
                        result = New List(Of XElement)
                    End If
                    containedParent = New XElement(defContained.Name)
                    result.Add(containedParent)
                End If

                If containedParent IsNot Nothing Then
                    el.SetAttributeValue("Name", System.Text.RegularExpressions.Regex.Replace(el.Name.ToString, "[0-9_]", String.Empty))
                    containedParent.Add(el)
                End If
            End If

        Loop Until el.Equals(dataContainer.LastNode)
        Return result
    End Function

#End Region

#Region "Violation"
    ''' <summary>
    ''' Any internal choke result counts as a violation, whatever the base checks would say.
    ''' </summary>
    Public Overrides Function Violation() As Boolean

        If Me.InternalChokeResObjs.Count > 0 Then
            Return True
        End If
        Return MyBase.Violation()
    End Function

    ''' <summary>
    ''' Returns True for Success and for NoCompostionResult. Only NoDatabaseSupport and Dirty defer
    ''' to the base. GetNHVCalcStatus can run twice, once for each branch test.
    ''' </summary>
    Public Overrides Function Warning() As Boolean
        If GetNHVCalcStatus() = NHVCalcStatus.Success Then
            Return True
        ElseIf GetNHVCalcStatus() = NHVCalcStatus.NoCompostionResult Then
            Return True
        Else
            Return MyBase.Warning()
        End If
    End Function

#End Region
End Class
