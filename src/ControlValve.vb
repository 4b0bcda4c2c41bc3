' A control valve node in the flow network, built on SourceBase. It summarises its calculation
' settings as text and recomputes the maximum allowable back pressure from its source data and the
' pipe at its start point. It also fills result-table rows, checks that length and elevation
' change are consistent, and reads and writes XML definitions and data. GetDefinitionXML numbers
' the offsets for its own fields, the source data and the inlet pipe in sequence. SetXMLData uses
' GetContainedInletNodes to rebuild the inlet pipe list from the imported data.
Imports System.Text.RegularExpressions
Imports FnetResources

<Serializable()> _
Public Class ControlValve
    Inherits SourceBase

    ''' <summary>
    ''' Created empty by the shared constructor and filled on first use by
    ''' PropertyDisplayNameDictionaryOne.
    ''' </summary>
    Private Shared m_PropertyDisplayNameDictionaryOne As System.Collections.Generic.Dictionary(Of String, String)

#Region "Constructor"

    Shared Sub New()
        m_PropertyDisplayNameDictionaryOne = New System.Collections.Generic.Dictionary(Of String, String)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal controlValveName As String)
        Me.New()
        Me.Name = controlValveName
    End Sub

#End Region

#Region "Override methods"

    Public Overrides ReadOnly Property DescribeCalculations() As String
        Get
            ' str starts as Nothing, so the first concatenation yields only the right-hand text.
            Dim str As String = Nothing
            If Math.Abs(FlangeDiameter.Value - -32767.0) > Double.Epsilon Then
                str = str & "Flange Diameter = " & m_FlangeDiameter.ToStringWithUnit() & vbCrLf
            End If
            Dim scenarioSource As SourceData = FlarenetApplication.Instance.CurrentCase.CurrentScenario.GetSourceData(UID)
            str = str & "Fittings Loss Method = " & Common.EnumToString(scenarioSource.FittingLossMethod)
            ' Only a nonzero loss method adds the second line. With method 0 the text ends after
            ' the method name, with no trailing line break.
            If scenarioSource.FittingLossMethod > 0 Then
                str = str & " : Two Phase Correction  = " & Common.EnumToString(scenarioSource.TwoPhaseCorrection)
                str &= vbCrLf
                str = str & "Incompressible Calculation = " & Common.EnumToString(scenarioSource.SwageMethod)
                str = str & " : Compressible Transition = " & scenarioSource.CompressibleTransition.ToStringWithUnit()
                str = str & " : Isothermal Pressure Drop = " & Common.EnumToString(scenarioSource.IsothermalPressureDrop)
            End If
            Return str
        End Get
    End Property

    ''' <summary>
    ''' Update MABP
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub UpdateValues()
        MyBase.UpdateValues()
        ' A user-entered MABP is kept as is. Otherwise it is recalculated after every base update.
        If Not SrcData.UserSpecifiedMABP Then
            UpdateMABP()
        End If
    End Sub

    ''' <summary>
    ''' Update mabp.
    ''' </summary>
    Public Sub UpdateMABP()
        ' Every input is converted to metric before Sizing.UpdateMabp, and the result is converted
        ' back to internal units at the end. The sizing routine therefore works in one fixed unit
        ' system, whatever units the user chose.
        Dim tembck As Double
        tembck = UnitConversion.GetValueInSpecifiedUnit(Common.en_Units.Metric, SrcData.OutletTemperature.InternalValue, Common.en_UnitEnum.Temperature)

        Dim inletPressure As Double
        inletPressure = UnitConversion.GetValueInSpecifiedUnit(Common.en_Units.Metric, SrcData.InletPressure.InternalValue, Common.en_UnitEnum.Pressure)

        Dim patmcb As Double
        patmcb = UnitConversion.GetValueInSpecifiedUnit(Common.en_Units.Metric, FlarenetApplication.Instance.GetSolver().AtmosphericPressure.InternalValue, Common.en_UnitEnum.Pressure)

        ' These defaults reach the sizing call unchanged when no pipe is connected at the start
        ' point: carbon steel, zero diameter, zero thickness and hasInletPipe False.
        Dim materialEnum As Common.en_Material = Common.en_Material.CarbonSteel

        Dim inletdiabck As Double = 0.0
        Dim inletthkbck As Double = 0.0
        Dim hasInletPipe As Boolean = False

        Dim pipe As Pipe
        ' CType cast, not TryCast, so a start-point connection that is not a Pipe raises
        ' InvalidCastException rather than falling back to the defaults.
        pipe = CType(Me.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint), Pipe)
        If Not pipe Is Nothing Then
            materialEnum = pipe.Material
            inletdiabck = UnitConversion.GetValueInSpecifiedUnit(Common.en_Units.Metric, pipe.InternalDiameter.InternalValue, Common.en_UnitEnum.SmallLength)
            inletthkbck = UnitConversion.GetValueInSpecifiedUnit(Common.en_Units.Metric, pipe.WallThickness.InternalValue, Common.en_UnitEnum.SmallLength)
            hasInletPipe = True
        End If

        Dim pressureAllowed As Double
        pressureAllowed = Sizing.UpdateMabp(3, inletPressure, SrcData.Contingency, 1, hasInletPipe, materialEnum, inletdiabck, inletthkbck, tembck, patmcb)
        SrcData.PresAllow.InternalValue = UnitConversion.SetValueInSpecifiedUnit(Common.en_Units.Metric, pressureAllowed, Common.en_UnitEnum.Pressure)

    End Sub

    ''' <summary>
    ''' Builds one result-table row for step i. Pressure, temperature and mass flow come from this
    ''' valve's source data. Molar flow, Mach number, noise and rho-v-squared come from the results
    ''' of nextpipe, so nextpipe must not be Nothing.
    ''' </summary>
    Public Overrides Function SetNodeInfoToColumnInfoAccordingNextNode(ByVal i As Integer, ByVal nextpipe As Pipe) As ColumnInfo
        Dim node As ColumnInfo
        node = New ColumnInfo

        node.m_Step = i
        node.m_Name = Me.Name
        node.m_Pressure = Me.SrcData.PresCalc.Value
        node.m_AllowablePres = Me.SrcData.PresAllow.Value
        node.m_Temperature = Me.SrcData.TempCalc.Value
        ' The temperature limits are chosen by the next pipe's material. Carbon steel reads index
        ' 0 of the solver's MaxTemp and MinTemp arrays, and every other material reads index 1.
        If nextpipe.Material = Common.en_Material.CarbonSteel Then
            node.m_MaxTemp = FlarenetApplication.Instance.GetSolver().MaxTemp(0).Value
            node.m_MinTemp = FlarenetApplication.Instance.GetSolver().MinTemp(0).Value
        Else
            node.m_MaxTemp = FlarenetApplication.Instance.GetSolver().MaxTemp(1).Value
            node.m_MinTemp = FlarenetApplication.Instance.GetSolver().MinTemp(1).Value
        End If
        node.m_MassFlow = Me.SrcData.MassFlow.Value
        node.m_MolarFlow = nextpipe.ResObj.MolarFlow.Value
        ' Only the first entry of the MachNo and RhoV2 result arrays is used.
        node.m_MachNo = nextpipe.ResObj.MachNo(0).Value
        node.m_Noise = nextpipe.ResObj.Noise.Value
        node.m_RhoV2 = nextpipe.ResObj.RhoV2(0).Value

        Return node
    End Function

    ''' <summary>
    ''' Determines if there has been a user initiated input error.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Violation() As Boolean
        Return SrcData.Violation()
    End Function

#End Region

#Region "Validate"

    ''' <summary>
    ''' The map is filled only while it is empty, so repeated calls never hit a duplicate key in
    ''' Add. If it is recreated because it was Nothing, it is refilled in the same call.
    ''' </summary>
    Public Shared Function PropertyDisplayNameDictionaryOne() As System.Collections.Generic.Dictionary(Of String, String)
        If m_PropertyDisplayNameDictionaryOne Is Nothing Then
            m_PropertyDisplayNameDictionaryOne = New System.Collections.Generic.Dictionary(Of String, String)
        End If
        If m_PropertyDisplayNameDictionaryOne.Count = 0 Then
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


    Public Overrides ReadOnly Property CoupledProperties() As System.Collections.Generic.IDictionary(Of String, String())
        Get
            ' Created on first access. The single entry lists Length before ElevationChange, and
            ' Validate depends on that order: index 0 is the length and index 1 is the elevation
            ' change.
            If m_CoupledProperties Is Nothing Then
                m_CoupledProperties = New Dictionary(Of String, String())

                ' properties contain physical length and elevation change
                m_CoupledProperties.Add(LengthCoupledPropertiesKey, New String() {"Length", "ElevationChange"})
            End If
            Return m_CoupledProperties
        End Get
    End Property

    ''' <summary>
    ''' For the length coupling key, values must hold the length at index 0 and the elevation change
    ''' at index 1. Every other key goes to the base validation.
    ''' </summary>
    Public Overrides Function Validate(ByVal key As String, ByVal values As Object(), Optional ByVal isProperty As Integer = 0) As String()
        Select Case key
            Case LengthCoupledPropertiesKey
                Dim errors As String() = New String(1) {}
                ' Each value is first validated on its own. Any single-field error is returned at
                ' once, before the combined check, so the parsing below only ever sees values that
                ' passed.
                For i As Integer = 0 To 1
                    errors(i) = Me.Validate(Me.CoupledProperties(LengthCoupledPropertiesKey)(i), values(i), isProperty)
                Next
                If errors.Count(Function(r) Not String.IsNullOrEmpty(r)) > 0 Then
                    Validate = errors
                    Exit Function
                End If

                Dim tem As Double
                ' Both values are parsed with the current culture, matching how the user entered
                ' them.
                tem = Double.Parse(CStr(values(0)), System.Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture)
                ' The elevation change may not exceed the pipe length in magnitude. Example:
                ' length 10 and elevation -12 gives |−12| = 12 > 10, so both fields get the same
                ' message. Elevation 10 with length 10 passes.
                If Math.Abs(Double.Parse(CStr(values(1)), System.Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture)) > tem Then
                    errors(0) = FnetResources.ResourcesMessage.Message_ElevationChange_Violation
                    errors(1) = errors(0)
                End If

                Validate = errors
            Case Else
                Validate = MyBase.Validate(key, values, isProperty)
        End Select
    End Function
#End Region

#Region "Clone"

    ''' <summary>
    ''' deep copy
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Clone() As Object
        ' The name goes through the constructor, and CopyFrom supplies the rest of the state from
        ' this instance.
        Dim clonedCV As New ControlValve(Me.Name)
        clonedCV.CopyFrom(Me)
        Return clonedCV
    End Function
#End Region

#Region "ISerializable"
    ''' <summary>
    ''' Adds no fields of its own, so deserialisation and GetObjectData both defer entirely to
    ''' SourceBase.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub
#End Region

#Region "Xml Definition/data"
    Public Shared Overloads Function GetDefinitionXML(ByVal root As XElement, ByVal operation As String, ByVal operationValue As String, ByVal defType As String) As XElement
        Dim xndef As XElement = UnitOperationBase.GetDefinitionXML(root, operation, operationValue, defType, GetType(ControlValve))
        ' The defType prefix picks the layout. "x" adds the two upstream connection fields with
        ' empty values, and "e" gives them numeric offsets. Any other prefix declares them with
        ' types String and Int32.
        If defType.StartsWith("x") Then
            xndef.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, ""))
            xndef.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, ""))
        ElseIf defType.StartsWith("e") Then
            Dim idx As Integer = (From el In xndef.Descendants() Where el.@Offset <> Nothing Select el).Max(Function(p) Integer.Parse(p.@Offset)) + 1
            xndef.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, idx.ToString()))
            idx += 1
            xndef.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, idx.ToString()))
        Else
            xndef.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, GetType(System.String), ""))
            xndef.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, GetType(System.Int32), ""))
        End If

        'Add source data definition
        Dim xnsrcdef As XElement
        If defType.StartsWith("e") Then
            Dim srcal As Integer
            ' Taken after the two connection fields were added, so in the example above srcal is 9
            ' and the source data definition continues from there.
            srcal = (From el0 In xndef.Descendants() Where el0.@Offset <> Nothing Select el0).Max(Function(el) Integer.Parse(el.@Offset))
            xnsrcdef = SourceData.GetSourceDefinitionXML(operation, operationValue, defType, Common.en_YesNo.Yes.ToString(), "", srcal)
        ElseIf defType.StartsWith("x") Then
            xnsrcdef = SourceData.GetSourceDefinitionXML(operation, operationValue, defType, Common.en_YesNo.Yes.ToString(), "ControlValve", -1)
        Else
            xnsrcdef = SourceData.GetSourceDefinitionXML(operation, operationValue, defType, Common.en_YesNo.Yes.ToString(), "", -1)
        End If
        xndef.Add(xnsrcdef)
        Dim xnInlet As XElement = Nothing
        If defType.StartsWith("e") Then
            Dim i As Integer = 0
            Dim mx As Integer = 0
            ' The scan covers all descendants, including the source data just added. An offset of
            ' the form "n+m" counts only n. An element without an Offset leaves i at its previous
            ' value, which cannot raise mx. The highest value found becomes the starting offset
            ' for the inlet pipe definition.
            For Each el In xndef.Descendants
                Dim attValue As String = CStr(el.Attribute("Offset"))
                If Not String.IsNullOrEmpty(attValue) Then
                    If attValue.Contains("+") Then
                        i = Integer.Parse(attValue.Split("+"c).ElementAt(0))
                    Else
                        i = Integer.Parse(attValue)
                    End If
                End If
                If i > mx Then
                    mx = i
                End If
            Next
            xnInlet = InletPipe.GetInletPipeDefinitionXML(operation, operationValue, defType, "ControlValve", mx)
        Else
            xnInlet = InletPipe.GetInletPipeDefinitionXML(operation, operationValue, defType, "ControlValve", -1)
        End If

        xndef.Add(xnInlet)

        Return xndef
    End Function
    Public Overrides Function GetXMLData(ByVal root As XElement, ByVal defNode As XElement, ByVal defType As String, ByVal ParamArray args() As Object) As XElement
        ' Base data is written first. Both early returns hand back that base result unchanged when
        ' the SourceData or InletPipe definition is missing or not exportable.
        Dim xn As XElement = MyBase.GetXMLData(root, defNode, defType)
        Dim xndef As XElement
        xndef = defNode.Elements(XName.Get("SourceData")).FirstOrDefault()
        If xndef Is Nothing Then
            Return xn
        End If
        If CanExport(xndef) = False Then
            Return xn
        End If
        'Get ControlValve data
        xn = SrcData.GetXMLData(xn, xndef, defType)
        'Get InletPipe data
        Try

            xndef = defNode.Elements(XName.Get("InletPipe")).FirstOrDefault()
            If xndef Is Nothing Then
                Return xn
            End If
            If CanExport(xndef) = False Then
                Return xn
            End If
            ' The component count is 0 when there is no composition. It is passed to each inlet
            ' pipe along with its 1-based position and the number of fields in the inlet pipe
            ' definition.
            Dim ncp As Integer = 0
            If Not SrcData Is Nothing _
             AndAlso Not SrcData.Composition Is Nothing Then
                ncp = SrcData.Composition.FractionArray.Count
            End If
            Dim i As Integer = 0
            For Each p As InletPipe In Me.m_InletPipes
                i += 1
                xn = p.GetXMLData(xn, xndef, defType, i, xndef.Elements.Count, ncp, Nothing)

            Next
        Catch ex As System.Exception
            Throw
        End Try

        Return xn
    End Function

    Public Overrides Sub SetXMLData(ByVal dataNode As XElement, ByVal defNode As XElement, ByVal defType As String, ByVal ParamArray args() As Object)
        Dim xndef As XElement
        MyBase.SetXMLData(dataNode, defNode, defType)

        ' First() throws if the definition has no InletPipe element, so the definition must always
        ' contain one.
        xndef = defNode.Elements(XName.Get("InletPipe")).First()
        If CanImport(xndef) = False Then
            Return
        End If
        Dim strname As String = String.Empty
        Dim p As InletPipe = Nothing
        Dim xls As List(Of XElement) = Nothing
        If IsContained(xndef) Then
            xls = GetContainedInletNodes(xndef, dataNode, defType)
        End If
        ' The inlet pipe list is replaced only when the data holds at least one segment. Otherwise
        ' the existing pipes stay as they were.
        If (Not xls Is Nothing) Then
            Me.m_InletPipes.Clear()
            For Each xnSplit As XElement In xls

                p = New InletPipe(String.Empty)
                p.SetXMLData(xnSplit, xndef, defType)
                Me.m_InletPipes.Add(p)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Splits the flat children of dataContainer into one group per inlet pipe. A new group starts
    ''' at each element marked as a segment name. For "e" data the marker is in the Name attribute,
    ''' and for other data it is in the element name. Each group is wrapped in an element named
    ''' after defContained. The result is Nothing when no marker is found.
    ''' </summary>
    Public Function GetContainedInletNodes(ByVal defContained As XElement, ByVal dataContainer As XElement, ByVal defType As String) As List(Of XElement)
        Dim xls As List(Of XElement) = Nothing
        Dim strname As String = String.Empty
        Dim xnSplitDef As XElement = Nothing
        ' The first child is skipped, because the loop advances before looking at a node.
        ' dataContainer needs at least two child nodes, all of them elements, or the cast or
        ' attribute access fails.
        Dim el As XElement = CType(dataContainer.FirstNode, XElement)
        Do
            el = CType(el.NextNode, XElement)
            If defType.StartsWith("e") Then
                Dim ss As String = el.Attribute("Name").Value.ToString()
                If el.Attribute("Name").Value.ToString().Contains("SegmentName") Then
                    strname = el.Attribute("Value").Value
                    If xls Is Nothing Then
                        xls = New List(Of XElement)
                    End If
                    xnSplitDef = New XElement(defContained.Name)
                    xls.Add(xnSplitDef)
                End If

                ' Elements that appear before the first segment marker belong to no group and are
                ' dropped.
                If Not xnSplitDef Is Nothing Then
                    xnSplitDef.Add(el)
                End If
            Else
                If el.Name.ToString().Contains("SegmentName") Then
                    strname = el.Attribute("Value").Value
                    If xls Is Nothing Then
                        xls = New List(Of XElement)
                    End If
                    xnSplitDef = New XElement(defContained.Name)
                    xls.Add(xnSplitDef)
                End If

                If Not xnSplitDef Is Nothing Then
                    ' remove numbers from the element name
                    el.SetAttributeValue("Name", Regex.Replace(el.Name.ToString(), "[0-9]", String.Empty))
                    xnSplitDef.Add(el)
                End If

            End If
        Loop While Not el.Equals(dataContainer.LastNode)
        Return xls
    End Function

#End Region

End Class
