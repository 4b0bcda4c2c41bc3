' Models a pressure relief valve as a flow source in the network, holding its rating data (MAWP,
' valve type, orifice code and area, valve count) as unit-aware sim vars. UpdateValues derives the
' relieving pressure, the maximum allowable back pressure and the rated flow in that order,
' skipping each step the user has specified. Each step converts stored values to metric, calls the
' Sizing routines and writes the result back into the shared SrcData. The rest of the class
' validates paired inputs, describes the calculation settings, builds report rows, and maps the
' valve, its source data and its inlet pipe sections to and from XML definitions.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports System.Globalization
Imports FlarenetFramework.Common
Imports FnetResources
Imports Fnet = FnetUtilities
Imports AspenTech.EquipmentAnalysis.WPF.Documents.Excel
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

<Serializable()> _
Public Class ReliefValve
    Inherits SourceBase

#Region "Properties"

    ''' <summary>
    ''' Maximum allowable working pressure. It feeds the relieving-pressure and MABP calculations
    ''' and the coupled check against SrcData.InletPressure.
    ''' </summary>
    Public ReadOnly Property MAWP() As DoubleSimVar
        Get
            Return (m_MAWP)
        End Get
    End Property
    Dim m_MAWP As DoubleSimVar

    Public ReadOnly Property MechPres() As DoubleSimVar
        Get
            Return (m_MechPres)
        End Get
    End Property
    Dim m_MechPres As DoubleSimVar

    ''' <summary>
    ''' Enum-typed wrapper over the m_ValveType sim var. UpdateMABP passes it straight to
    ''' Sizing.UpdateMabp.
    ''' </summary>
    Public Property ValveType() As en_ValveType
        Get
            Return (m_ValveType.Value)
        End Get
        Set(ByVal Value As en_ValveType)
            m_ValveType.Value = Value
        End Set
    End Property
    Dim m_ValveType As EnumSimVar(Of en_ValveType)

    ''' <summary>
    ''' Setting the orifice code does not recompute ValveArea; only OrificeAreaFromCode writes the
    ''' area.
    ''' </summary>
    Public Property OrificeType() As en_OrificeCode
        Get
            Return (m_OrificeType.Value)
        End Get
        Set(ByVal Value As en_OrificeCode)
            m_OrificeType.Value = Value
        End Set
    End Property
    Dim m_OrificeType As EnumSimVar(Of en_OrificeCode)

    Public ReadOnly Property ValveArea() As DoubleSimVar
        Get
            Return (m_ValveArea)
        End Get
    End Property
    Dim m_ValveArea As DoubleSimVar

    ''' <summary>
    ''' Number of valves. It goes to both the relieving-pressure and MABP correlations together with
    ''' the contingency.
    ''' </summary>
    Public ReadOnly Property ValveCount() As IntegerSimVar
        Get
            Return (m_ValveCount)
        End Get
    End Property
    Dim m_ValveCount As IntegerSimVar

    Public Property IsenTropicFlash() As en_YesNo
        Get
            Return (m_IsenTropicFlash.Value)
        End Get
        Set(ByVal Value As en_YesNo)
            m_IsenTropicFlash.Value = Value
        End Set
    End Property
    Dim m_IsenTropicFlash As EnumSimVar(Of en_YesNo)

    ''' <summary>
    ''' Builds a one-block summary whose items are separated by " : " and broken into lines with
    ''' vbNewLine. It mixes this valve's own sim vars with scenario-level source settings.
    ''' </summary>
    Public Overrides ReadOnly Property DescribeCalculations() As String
        Get

            Dim Msg As String = Nothing
            Msg &= "MAWP = " & m_MAWP.ToStringWithUnit
            Msg &= " : " & "Flange Diameter = " & m_FlangeDiameter.ToStringWithUnit
            Msg &= " : " & "Number Of Valves = " & m_ValveCount.ToString
            Msg &= " : " & "Orifice Area Per Valve = " & m_ValveArea.ToStringWithUnit
            Msg &= vbNewLine
            Msg &= "Valve Type = " & m_ValveType.ToString
            ' Source settings are looked up by UID in the current case's current scenario, so the
            ' text reflects whichever scenario is active.
            Dim scenarioData As SourceData = FlarenetApplication.Instance.CurrentCase.CurrentScenario.GetSourceData(UID)
            Msg &= " : Fittings Loss Method = " & EnumToString(scenarioData.FittingLossMethod)

            ''Add Two phase correction,wague method,Compressible Transition,Isothermal pressure drop

            If scenarioData.FittingLossMethod > 0 Then
                Msg &= " : Two Phase Correction  = " & EnumToString(scenarioData.TwoPhaseCorrection)
                Msg &= vbNewLine
                Msg &= "Incompressible Calculation = " & EnumToString(scenarioData.SwageMethod)
                Msg &= " : Compressible Transition = " & scenarioData.CompressibleTransition.ToStringWithUnit
                Msg &= " : Isothermal Pressure Drop = " & EnumToString(scenarioData.IsothermalPressureDrop)
            End If
            Return (Msg)

        End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Builds a named valve with defaults: MAWP 1000 internal units, balanced type, one valve and
    ''' orifice code D with its area. It relies on the sim vars already existing once Me.New
    ''' returns.
    ''' </summary>
    Public Sub New(ByVal valveName As String)

        Me.New()

        Me.Name = valveName

        ' setup initial values...
        Me.MAWP.InternalValue = 1000.0
        m_ValveType.CopyValue(en_ValveType.Balanced, Common.en_Units.Metric)
        Me.ValveCount.InternalValue = 1
        m_OrificeType.CopyValue(en_OrificeCode.api_D, Common.en_Units.Metric)
        ' OrificeAreaFromCode writes the looked-up area into m_ValveArea and returns that same sim
        ' var; its value is then copied back in as metric.
        Me.ValveArea.CopyValue(Me.OrificeAreaFromCode(en_OrificeCode.api_D.ToString).Value, Common.en_Units.Metric)

    End Sub

#End Region

#Region "Initialize Properties"

    ''' <summary>
    ''' Registers every sim var under the same string key as its property name; only the
    ''' double-valued ones carry a unit category (pressure or small area). MechPres passes an extra
    ''' True flag that the others omit.
    ''' </summary>
    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()
        m_MAWP = CType(Me.CreateSimVar(Of Double)("MAWP", -32767.0, Common.en_UnitEnum.Pressure), DoubleSimVar)
        m_MechPres = CType(Me.CreateSimVar(Of Double)("MechPres", -32767.0, Common.en_UnitEnum.Pressure, True), DoubleSimVar)
        m_ValveType = CType(Me.CreateSimVar(Of en_ValveType)("ValveType", -32767.0), EnumSimVar(Of en_ValveType))
        m_OrificeType = CType(Me.CreateSimVar(Of en_OrificeCode)("OrificeType", -32767.0), EnumSimVar(Of en_OrificeCode))
        m_ValveArea = CType(Me.CreateSimVar(Of Double)("ValveArea", -32767.0, Common.en_UnitEnum.SmallArea), DoubleSimVar)
        m_ValveCount = CType(Me.CreateSimVar(Of Integer)("ValveCount", -32767.0), IntegerSimVar)
        m_IsenTropicFlash = CType(Me.CreateSimVar(Of en_YesNo)("IsenTropicFlash", -32767.0), EnumSimVar(Of en_YesNo))
    End Sub

#End Region

#Region "Calculate Properties"

    ''' <summary>
    ''' Normalises the code (trim, upper case) before the correlation lookup, so " api_d " and
    ''' "API_D" resolve alike. It overwrites m_ValveArea as a side effect and returns that sim var,
    ''' not a copy.
    ''' </summary>
    Public Function OrificeAreaFromCode(ByVal code As String) As DoubleSimVar
        m_ValveArea.InternalValue = SizingCorrelation.Correlation.OrificeAreaFromCode(code.Trim.ToUpper)
        Return (m_ValveArea)
    End Function

#End Region

#Region " UpdateEstimated Properties & Calculate Sizing "

    ''' <summary>
    ''' The order matters: relieving pressure is written into SrcData.InletPressure before MABP and
    ''' rated flow are computed, and UpdatePsvRatedFlow receives the whole valve.
    ''' </summary>
    Public Overrides Sub UpdateValues()

        MyBase.UpdateValues()

        ' relieving pressure...
        UpdateRelievingPressure()

        ' update allowable pressure...
        UpdateMABP()

        '... rated flow
        UpdateRatedFlow()

    End Sub

#End Region

#Region "Relief Pressure, MABP, Rated Flow and Valve Sizing"

    ''' <summary>
    ''' Runs only when the user has not fixed the relieving pressure. A user-entered InletPressure
    ''' is therefore never overwritten.
    ''' </summary>
    Public Sub UpdateRelievingPressure()

        If (Not Me.SrcData.UserSpecifiedRelievingPressure) Then

            ' relieving pressure...
            Dim systemValve As Integer = Me.ValveCount.Value
            Dim systemContingency As Integer = Me.SrcData.Contingency

            'MAWP = Maximum Allowable Working Pressure
            Dim relievingPressure As Double = _
              Sizing.UpdatePsvReliefPressure(UnitConversion.GetValueInSpecifiedUnit(Common.en_Units.Metric, Me.MAWP.InternalValue, Common.en_UnitEnum.Pressure), _
               systemValve, systemContingency)

            ' The metric result is converted back to internal units and stored as the source's
            ' inlet pressure. This is the same value the coupled MAWP check compares against.
            Me.SrcData.InletPressure.InternalValue = UnitConversion.SetValueInSpecifiedUnit(Common.en_Units.Metric, relievingPressure, Common.en_UnitEnum.Pressure)
        End If

    End Sub

    ''' <summary>
    ''' Update Mabp
    ''' </summary>
    Public Sub UpdateMABP()

        ' Skipped entirely when the user has specified MABP, leaving SrcData.PresAllow untouched.
        If (Not Me.SrcData.UserSpecifiedMABP) Then

            Dim currentCase As FlarenetCase = FlarenetApplication.Instance.CurrentCase

            currentCase.GetCurrentUnit()
            ' Relieving temperature is taken from the source's outlet temperature, and barometric
            ' pressure from the solver's atmospheric pressure. Both are converted to metric like
            ' MAWP.
            Dim relievingTemperature As Double = UnitConversion.GetValueInSpecifiedUnit(Common.en_Units.Metric, Me.SrcData.OutletTemperature.InternalValue, Common.en_UnitEnum.Temperature)
            Dim maxWorkingPres As Double = UnitConversion.GetValueInSpecifiedUnit(Common.en_Units.Metric, Me.MAWP.InternalValue, Common.en_UnitEnum.Pressure)
            Dim barometricPressure As Double = UnitConversion.GetValueInSpecifiedUnit(Common.en_Units.Metric, FlarenetApplication.Instance.GetSolver.AtmosphericPressure.InternalValue, Common.en_UnitEnum.Pressure)


            ' Defaults for when no pipe is attached at the start point: carbon steel, zero
            ' diameter and thickness, and phyDataAvailable False so the correlation knows the
            ' geometry is absent.
            Dim material As Common.en_Material = Common.en_Material.CarbonSteel
            Dim valveKind As Common.en_ValveType = Me.ValveType
            Dim systemContingency As Integer = Me.SrcData.Contingency
            Dim systemValve As Integer = ValveCount.Value

            Dim diam As Double = 0.0
            Dim thick As Double = 0.0

            Dim phyDataAvailable As Boolean = False

            ' The object at the start connection is cast to Pipe; when one exists its material,
            ' internal diameter and wall thickness (in metric small-length units) replace the
            ' defaults.
            Dim pipe As Pipe = CType(GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint), Pipe)
            If (Not pipe Is Nothing) Then
                material = pipe.Material
                diam = UnitConversion.GetValueInSpecifiedUnit(Common.en_Units.Metric, pipe.InternalDiameter.InternalValue, Common.en_UnitEnum.SmallLength)
                thick = UnitConversion.GetValueInSpecifiedUnit(Common.en_Units.Metric, pipe.WallThickness.InternalValue, Common.en_UnitEnum.SmallLength)
                phyDataAvailable = True
            End If

            Dim maBackPres As Double = Sizing.UpdateMabp(valveKind, maxWorkingPres, systemContingency, systemValve, phyDataAvailable, material, diam, thick, relievingTemperature, barometricPressure)

            ' The metric MABP is converted back to internal units and stored as the source's
            ' allowable pressure.
            SrcData.PresAllow.InternalValue = UnitConversion.SetValueInSpecifiedUnit(Common.en_Units.Metric, maBackPres, Common.en_UnitEnum.Pressure)

        End If

    End Sub

    ''' <summary>
    ''' Update rated flow
    ''' </summary>
    Public Sub UpdateRatedFlow()

        ' When the user has not specified rated flow, Sizing.UpdatePsvRatedFlow computes it from
        ' this valve. The two Boolean flags are passed as True and False.
        If (Not Me.SrcData.UserSpecifiedRatedFlow) Then

            Sizing.UpdatePsvRatedFlow(Me, True, False)

        End If

    End Sub

#End Region

#Region " Result Report"

    ''' <summary>
    ''' Builds one result-report row for this node. Pressure, allowable pressure, temperature and
    ''' mass flow come from SrcData, while molar flow, vapour Mach number, noise and vapour rho-v²
    ''' come from the downstream pipe's results. The caller must supply a non-null next pipe.
    ''' </summary>
    Public Overrides Function SetNodeInfoToColumnInfoAccordingNextNode(ByVal i As Integer, ByVal nextpipe As Pipe) As ColumnInfo

        Dim m_RowInfo As New ColumnInfo

        m_RowInfo.m_Step = i
        m_RowInfo.m_Name = Me.Name
        m_RowInfo.m_Pressure = Me.SrcData.PresCalc.Value
        m_RowInfo.m_AllowablePres = Me.SrcData.PresAllow.Value
        m_RowInfo.m_Temperature = Me.SrcData.TempCalc.Value

        ' Only carbon steel uses carbon-steel temperature limits; every other pipe material is
        ' reported against the stainless-steel limits.
        If nextpipe.Material = en_Material.CarbonSteel Then
            m_RowInfo.m_MaxTemp = FlarenetApplication.Instance.GetSolver.MaxTemp(en_Material.CarbonSteel).Value
            m_RowInfo.m_MinTemp = FlarenetApplication.Instance.GetSolver.MinTemp(en_Material.CarbonSteel).Value
        Else
            m_RowInfo.m_MaxTemp = FlarenetApplication.Instance.GetSolver.MaxTemp(en_Material.StainlessSteel).Value
            m_RowInfo.m_MinTemp = FlarenetApplication.Instance.GetSolver.MinTemp(en_Material.StainlessSteel).Value
        End If

        m_RowInfo.m_MassFlow = Me.SrcData.MassFlow.Value
        m_RowInfo.m_MolarFlow = nextpipe.ResObj.MolarFlow.Value
        m_RowInfo.m_MachNo = nextpipe.ResObj.MachNo(en_Phase.Vapour).Value
        m_RowInfo.m_Noise = nextpipe.ResObj.Noise.Value
        m_RowInfo.m_RhoV2 = nextpipe.ResObj.RhoV2(en_Phase.Vapour).Value


        Return m_RowInfo
    End Function
#End Region


#Region " Validation "

    ''' <summary>
    ''' Delegates entirely to the source data's violation flag.
    ''' </summary>
    Public Overrides Function Violation() As Boolean
        Return Me.SrcData.Violation
    End Function

#End Region

#Region " Validate Coupled Properties Within Unit Operation "

    ''' <summary>
    ''' Shared across all instances. It is filled on first request by
    ''' PropertyDisplayNameDictionaryOne.
    ''' </summary>
    Private Shared m_PropertyDisplayNameDictionaryOne As New Dictionary(Of String, String)

    Public Overloads Shared Function PropertyDisplayNameDictionaryOne() As Dictionary(Of String, String)

        ' Recreated if null and filled only while empty, so the display names are added once. A
        ' second call returns the same dictionary without duplicate-key errors.
        If m_PropertyDisplayNameDictionaryOne Is Nothing Then m_PropertyDisplayNameDictionaryOne = New Dictionary(Of String, String)
        If m_PropertyDisplayNameDictionaryOne.Count = 0 Then

            m_PropertyDisplayNameDictionaryOne.Add("MAWP", FnetResources.ResourcesProperty.Property_MAWP)
            m_PropertyDisplayNameDictionaryOne.Add("MechPres", FnetResources.ResourcesProperty.Property_MechPres)
            m_PropertyDisplayNameDictionaryOne.Add("ValveArea", FnetResources.ResourcesProperty.Property_ValveArea)

            m_PropertyDisplayNameDictionaryOne.Add("FlangeDiameter", FnetResources.ResourcesProperty.Property_FlangeDiameter)
            m_PropertyDisplayNameDictionaryOne.Add("ElevationChange", FnetResources.ResourcesProperty.Property_ElevationChange)
            m_PropertyDisplayNameDictionaryOne.Add("Length", FnetResources.ResourcesProperty.Property_Length)
            m_PropertyDisplayNameDictionaryOne.Add("InternalDiameter", FnetResources.ResourcesProperty.Property_InternalDiameter)
            m_PropertyDisplayNameDictionaryOne.Add("Roughness", FnetResources.ResourcesProperty.Property_Roughness)
            m_PropertyDisplayNameDictionaryOne.Add("KMultiply", FnetResources.ResourcesProperty.Property_KMultiply)
            m_PropertyDisplayNameDictionaryOne.Add("KOffset", FnetResources.ResourcesProperty.Property_KOffset)
            m_PropertyDisplayNameDictionaryOne.Add("Thickness", FnetResources.ResourcesProperty.Property_Thickness)

        End If

        Return m_PropertyDisplayNameDictionaryOne

    End Function


    ''' <summary>
    ''' Built lazily once per instance. Each key maps to exactly two property paths, and Validate
    ''' relies on that order: index 0 pairs with values(0) and index 1 with values(1).
    ''' </summary>
    Public Overrides ReadOnly Property CoupledProperties() As System.Collections.Generic.IDictionary(Of String, String())
        Get

            If (m_CoupledProperties Is Nothing) Then
                m_CoupledProperties = New Dictionary(Of String, String())

                m_CoupledProperties.Add(ReliefPressureMABP, New String() {"MAWP", "SrcData.InletPressure"})
                m_CoupledProperties.Add(LengthCoupledPropertiesKey, New String() {"Length", "ElevationChange"})
                m_CoupledProperties.Add(FlowCouplePropertiesKey, New String() {"SrcData.MassFlow", "SrcData.RatedFlow"})

            End If
            Return (m_CoupledProperties)

        End Get

    End Property

    ''' <summary>
    ''' For the three coupled keys, each value is first checked on its own by the base class. The
    ''' cross-check runs only when both individual checks passed, and a failure sets the same
    ''' message on both entries. Other keys go straight to the base validation.
    ''' </summary>
    Public Overrides Function Validate(ByVal key As String, ByVal values() As Object, Optional ByVal isProperty As Integer = 0) As String()

        Select Case key

            Case ReliefPressureMABP

                Dim validationResult() As String = New String(1) {}
                For i As Integer = 0 To 1
                    validationResult(i) = MyBase.Validate(Me.CoupledProperties(ReliefPressureMABP)(i), values(i), isProperty)
                Next i
                ' Proceeds only when no entry holds a non-empty message, so parsing below never
                ' sees a value the base check rejected.
                If Not validationResult.Count(Function(r As String) Not String.IsNullOrEmpty(r)) > 0 Then
                    ' Values arrive as text and are parsed with NumberStyles.Any in the current
                    ' culture, so group separators and currency symbols are accepted in the UI's
                    ' format.
                    Dim MAWP As Double = Double.Parse(CStr(values(0)), NumberStyles.Any, CultureInfo.CurrentCulture)
                    Dim relevingPressure As Double = Double.Parse(CStr(values(1)), NumberStyles.Any, CultureInfo.CurrentCulture)
                    ' Relieving pressure must be at least MAWP. For example, MAWP 10 and relieving
                    ' 9 flags both fields; equal values pass.
                    If relevingPressure < MAWP Then
                        validationResult(0) = ResourcesMessage.Message_MAWP_Violation
                        validationResult(1) = validationResult(0)
                    End If
                End If
                Return validationResult

            Case LengthCoupledPropertiesKey

                Dim validationResult() As String = New String(1) {}
                For i As Integer = 0 To 1
                    validationResult(i) = MyBase.Validate(Me.CoupledProperties(LengthCoupledPropertiesKey)(i), values(i), isProperty)
                Next i
                If Not validationResult.Count(Function(r As String) Not String.IsNullOrEmpty(r)) > 0 Then
                    Dim length As Double = Double.Parse(CStr(values(0)), NumberStyles.Any, CultureInfo.CurrentCulture)
                    Dim elevationChange As Double = Double.Parse(CStr(values(1)), NumberStyles.Any, CultureInfo.CurrentCulture)
                    ' The absolute elevation change may not exceed the length. For example, length
                    ' 5 with elevation -7 fails because 7 > 5, while -5 passes.
                    If Math.Abs(elevationChange) > length Then
                        validationResult(0) = ResourcesMessage.Message_ElevationChange_Violation
                        validationResult(1) = validationResult(0)
                    End If
                End If

                Return validationResult

            Case FlowCouplePropertiesKey

                Dim validationResult() As String = New String(1) {}
                For i As Integer = 0 To 1
                    validationResult(i) = MyBase.Validate(Me.CoupledProperties(FlowCouplePropertiesKey)(i), values(i), isProperty)
                Next i
                If Not validationResult.Count(Function(r As String) Not String.IsNullOrEmpty(r)) > 0 Then
                    Dim massFlow As Double = Double.Parse(CStr(values(0)), NumberStyles.Any, CultureInfo.CurrentCulture)
                    Dim ratedFlow As Double = Double.Parse(CStr(values(1)), NumberStyles.Any, CultureInfo.CurrentCulture)
                    ' Mass flow above rated flow is a violation only when the current solver's
                    ' RatedFlowTailPipe option is on. The magnitude of mass flow is used, so -12
                    ' against rated 10 fails.
                    If (Math.Abs(massFlow) > ratedFlow And FlarenetApplication.Instance.CurrentCase.GetCurrentSolver.RatedFlowTailPipe) Then
                        validationResult(0) = ResourcesMessage.Message_RatedFlow_Violation
                        validationResult(1) = validationResult(0)
                    End If
                End If
                Return validationResult

            Case Else

                Return (MyBase.Validate(key, values, isProperty))

        End Select

    End Function

#End Region

#Region " Clone "

    ''' <summary>
    ''' The named constructor seeds default values, and CopyFrom then overwrites them with this
    ''' instance's state.
    ''' </summary>
    Public Overrides Function Clone() As Object

        Dim valve As New ReliefValve(Me.Name)
        valve.CopyFrom(Me)
        Return (valve)

    End Function

#End Region

#Region "Serialisation / De-serialisation "

    ''' <summary>
    ''' The deseserialization constructor.
    ''' </summary>
    ''' <param name="info">SerializationInfo</param>
    ''' <param name="context">StreamingContext</param>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' No fields beyond those handled by the base class are read here.
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Serialization function.
    ''' </summary>
    ''' <param name="info">SerializationInfo - The SerializationInfo.</param>
    ''' <param name="context">StreamingContext - The StreamingContext.</param>
    ''' <remarks>Add the fields of the classs to be serialized into the SerializationInfo.</remarks>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Nothing valve-specific is written; the base class serialises all state.
        MyBase.GetObjectData(info, context)
    End Sub

#End Region

#Region "Get / Set Xml File"

    ''' <summary>
    ''' Extends the generic definition with the upstream connection entries, a source-data section
    ''' and an inlet-pipe section. The layout depends on the first letter of defType: "x" gets blank
    ''' offset entries, "e" gets numbered offsets, and any other type gets typed entries.
    ''' </summary>
    Public Shared Function GetDefinitionXML(ByVal root As XElement, ByVal operation As String, ByVal operationValue As String, ByVal defType As String) As XElement

        Dim defNode As XElement = UnitOperationBase.GetDefinitionXML(root, operation, operationValue, defType, GetType(ReliefValve))

        If defType.StartsWith("x") Then
            defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, ""))
            defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, ""))
        ElseIf defType.StartsWith("e") Then
            ' For "e" definitions, new entries take the next free offset. If the highest existing
            ' Offset is 40, the upstream connection gets 41 and the connection-at entry gets 42.
            Dim nextoffset As Integer = defNode.Descendants().Where(Function(el) Not el.@Offset = Nothing).Select(Function(el) el).Max(Function(p) Integer.Parse(p.@Offset)) + 1
            defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, nextoffset.ToString))
            nextoffset = nextoffset + 1
            defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, nextoffset.ToString))
        Else
            defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, GetType(String), ""))
            defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, GetType(Integer), ""))
        End If

        ' source data section...
        Dim defSourceData As XElement = Nothing
        If defType.StartsWith("e") Then
            ' The source-data section is positioned from the highest offset now present, which
            ' includes the two connection entries just added.
            Dim sourceDataOffset As Integer = defNode.Descendants().Where(Function(el) Not el.@Offset = Nothing).Select(Function(el) el).Max(Function(p) Integer.Parse(p.@Offset))
            defSourceData = SourceData.GetSourceDefinitionXML(operation, operationValue, defType, Common.en_YesNo.Yes.ToString, "", sourceDataOffset)
        ElseIf defType.StartsWith("x") Then
            defSourceData = SourceData.GetSourceDefinitionXML(operation, operationValue, defType, Common.en_YesNo.Yes.ToString, "ReliefValve", -1)
        Else
            defSourceData = SourceData.GetSourceDefinitionXML(operation, operationValue, defType, Common.en_YesNo.Yes.ToString, "", -1)
        End If
        defNode.Add(defSourceData)

        Dim defInletPipe As XElement = Nothing
        If defType.StartsWith("e") Then
            Dim inletPipeOffset As Integer = 0
            ' Scans all descendants for the largest Offset. Offsets of the form "57+3" count by
            ' the part before the plus, giving 57, and elements without an Offset are ignored.
            For Each inletPipeOS As XElement In defNode.Descendants()
                Dim offset As String = CStr(inletPipeOS.Attribute("Offset"))
                Dim off As Integer
                If Not String.IsNullOrEmpty(offset) Then
                    If offset.Contains("+") Then
                        off = Integer.Parse(offset.Split(CChar("+"))(0))
                    Else
                        off = Integer.Parse(offset)
                    End If
                End If
                If off > inletPipeOffset Then
                    inletPipeOffset = off
                End If

            Next
            defInletPipe = InletPipe.GetInletPipeDefinitionXML(operation, operationValue, defType, "ReliefValve", inletPipeOffset)
        Else
            defInletPipe = InletPipe.GetInletPipeDefinitionXML(operation, operationValue, defType, "ReliefValve", -1)
        End If
        defNode.Add(defInletPipe)

        Return (defNode)

    End Function

    ''' <summary>
    ''' Writes the base data first, then the source data, then each inlet pipe section. It returns
    ''' early with what it has whenever a section's definition is missing or marked non-exportable.
    ''' </summary>
    Public Overrides Function GetXMLData(ByVal root As System.Xml.Linq.XElement, ByVal defNode As XElement, ByVal defType As String, ByVal ParamArray args() As Object) As XElement

        Dim dataNode As XElement = MyBase.GetXMLData(root, defNode, defType)
        Dim defSourceData As XElement = defNode.<SourceData>.FirstOrDefault
        If defSourceData Is Nothing Then
            Return dataNode
        End If
        If Not CanExport(defSourceData) Then
            Return dataNode
        End If

        dataNode = Me.SrcData.GetXMLData(dataNode, defSourceData, defType)

        Try
            Dim defInletPipe As XElement = defNode.<InletPipe>.FirstOrDefault
            If defInletPipe Is Nothing Then
                Return dataNode
            Else
                If Not CanExport(defInletPipe) Then
                    Return dataNode
                End If
                ' The port count passed to each inlet section is the number of composition
                ' fractions, or 0 when there is no source data or no composition.
                Dim portnum As Integer = 0
                If Not Me.SrcData Is Nothing Then
                    If Not Me.SrcData.Composition Is Nothing Then
                        portnum = Me.SrcData.Composition.FractionArray.Count
                    End If
                End If
                Dim i As Integer = 0
                ' Sections are numbered from 1 in list order and all receive the same count of
                ' definition child elements.
                For Each inletSection As InletPipe In m_InletPipes
                    i += 1
                    dataNode = inletSection.GetXMLData(dataNode, defInletPipe, defType, i, defInletPipe.Elements.Count, portnum, Nothing)
                Next


            End If

        Catch ex As Exception
            Throw
        End Try

        Return dataNode

    End Function

    ''' <summary>
    ''' Inlet pipes are read only when the definition has an importable, contained InletPipe
    ''' section. The existing inlet pipes are cleared only if grouped data nodes were found;
    ''' otherwise the current list is kept as is.
    ''' </summary>
    Public Overrides Sub SetXMLData(ByVal dataNode As XElement, ByVal defNode As XElement, ByVal defType As String, ByVal ParamArray args() As Object)

        MyBase.SetXMLData(dataNode, defNode, defType)

        Dim defInletPipe As XElement = defNode.<InletPipe>.FirstOrDefault
        If Not defInletPipe Is Nothing Then

            If Not CanImport(defInletPipe) Then
                Return
            End If
            Dim containedInletNodeName As String = String.Empty
            Dim inletSection As InletPipe = Nothing
            Dim dataInletNodes As List(Of XElement) = Nothing

            If IsContained(defInletPipe) Then
                dataInletNodes = Me.GetContainedInletNodes(defInletPipe, dataNode, defType)
            End If

            If Not dataInletNodes Is Nothing Then

                m_InletPipes.Clear()

                ' Each grouped node becomes a fresh, unnamed InletPipe that reads its own values
                ' from that node.
                For Each dataInletNode As XElement In dataInletNodes
                    inletSection = New InletPipe(String.Empty)
                    inletSection.SetXMLData(dataInletNode, defInletPipe, defType)
                    m_InletPipes.Add(inletSection)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Splits a flat run of sibling elements into one new element per inlet segment, named after
    ''' the definition node. A segment starts at each element identifying a SegmentName, and
    ''' elements before the first such marker belong to no group. It returns Nothing when no marker
    ''' is found.
    ''' </summary>
    Public Function GetContainedInletNodes(ByVal defContained As XElement, ByVal dataContainer As XElement, ByVal defType As String) As List(Of XElement)

        Dim Results As List(Of XElement) = Nothing
        Dim containedInletNodeName As String = String.Empty
        Dim dataInletNode As XElement = Nothing

        Dim item As XElement = CType(dataContainer.FirstNode, XElement)
        Do
            ' The step to NextNode comes before any test, so scanning starts from the second
            ' child. The loop stops after handling the container's last node.
            item = CType(item.NextNode, XElement)
            If defType.StartsWith("e") Then
                Dim i As String = item.Attribute("Name").Value.ToString
                ' In "e" data the segment marker is found in the element's Name attribute; in
                ' other types it is in the element name itself.
                If item.Attribute("Name").Value.ToString.Contains("SegmentName") Then
                    containedInletNodeName = item.Attribute("Value").Value
                    If Results Is Nothing Then
                        Results = New List(Of XElement)
                    End If
                    dataInletNode = New XElement(defContained.Name)
                    Results.Add(dataInletNode)
                End If

                If Not dataInletNode Is Nothing Then
                    ' XContainer.Add copies an element that already has a parent, so the original
                    ' stays in the container and NextNode keeps walking the original siblings.
                    dataInletNode.Add(item)
                End If
            Else
                If item.Name.ToString.Contains("SegmentName") Then
                    containedInletNodeName = item.Attribute("Value").Value
                    If Results Is Nothing Then
                        Results = New List(Of XElement)
                    End If
                    dataInletNode = New XElement(defContained.Name)
                    Results.Add(dataInletNode)
                End If

                If Not dataInletNode Is Nothing Then
                    ' Before copying, each grouped element gets a Name attribute equal to its
                    ' element name with every digit removed. For example, "Length2" becomes
                    ' "Length", so numbered fields from different segments share one name.
                    item.SetAttributeValue("Name", Regex.Replace(item.Name.ToString, "[0-9]", String.Empty))
                    dataInletNode.Add(item)
                End If
            End If
        Loop Until item.Equals(dataContainer.LastNode)
        Return Results
    End Function

#End Region

End Class
