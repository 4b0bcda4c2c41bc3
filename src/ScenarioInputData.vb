' Holds the per-scenario inputs for one segment: a scenario name, a segment name and five numeric
' inputs, namely Estimate, CannotTear, MaxStep, MaxFlow and MinFlow. The numeric inputs are sim
' vars whose defaults are -32767, or 0 for CannotTear, and hasPipeEstimates reports whether any of
' them was changed from that. The shared GetInputDataDefinitionXML builds the XML definition for
' the type. GetXMLData writes an instance either into a given container or under one shared
' ScenarioInputData element at the document root. The two names travel through serialisation and
' CopyFrom alongside the sim var values.
Imports FnetResources
Imports System.Xml.Linq

<Serializable()> _
Public Class ScenarioInputData
    Inherits BaseObject

    Private m_ScenarioName As String
    Public Property ScenarioName() As String
        Get
            Return m_ScenarioName
        End Get
        Set(ByVal value As String)
            m_ScenarioName = value
        End Set
    End Property

    Private m_SegmentName As String
    Public Property SegmentName() As String
        Get
            Return m_SegmentName
        End Get
        Set(ByVal value As String)
            m_SegmentName = value
        End Set
    End Property

    ''' <summary>
    ''' hasPipeEstimates counts any nonzero value here as set.
    ''' </summary>
    Private m_CannotTear As IntegerSimVar
    Public Property CannotTear() As Integer
        Get
            Return m_CannotTear.Value
        End Get
        Set(ByVal value As Integer)
            m_CannotTear.Value = value
        End Set
    End Property

    Private m_Estimate As DoubleSimVar
    Public ReadOnly Property Estimate() As DoubleSimVar
        Get
            Return m_Estimate
        End Get
    End Property

    Private m_MaxStep As DoubleSimVar
    Public ReadOnly Property MaxStep() As DoubleSimVar
        Get
            Return m_MaxStep
        End Get
    End Property

    Private m_MaxFlow As DoubleSimVar
    Public ReadOnly Property MaxFlow() As DoubleSimVar
        Get
            Return m_MaxFlow
        End Get
    End Property

    Private m_MinFlow As DoubleSimVar
    Public ReadOnly Property MinFlow() As DoubleSimVar
        Get
            Return m_MinFlow
        End Get
    End Property

    ''' <summary>
    ''' Only the two names are set here, and the numeric inputs keep their defaults.
    ''' </summary>
    Public Sub New(ByVal strScenarioName As String, ByVal strSegmentName As String)
        ScenarioName = strScenarioName
        SegmentName = strSegmentName

    End Sub

    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()

        ' Initialise variables

        m_Estimate = CreateSimVar(Of Double)("Estimate", -32767.0, Common.en_UnitEnum.MolarFlow)
        m_CannotTear = CreateSimVar(Of Integer)("CannotTear", 0)
        m_MaxStep = CreateSimVar(Of Double)("MaxStep", -32767.0, Common.en_UnitEnum.MolarFlow)
        m_MaxFlow = CreateSimVar(Of Double)("MaxFlow", -32767.0, Common.en_UnitEnum.MolarFlow)
        m_MinFlow = CreateSimVar(Of Double)("MinFlow", -32767.0, Common.en_UnitEnum.MolarFlow)

    End Sub

#Region "Serialisation"

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        ' The name keys are lowercase and must match the ones written in GetObjectData.
        m_ScenarioName = CStr(info.GetValue("scenarioname", GetType(String)))
        m_SegmentName = CStr(info.GetValue("segmentname", GetType(String)))
    End Sub

    ''' <summary>
    ''' Implement methods needed for serialisation
    ''' </summary>
    ''' <param name="info">The SerializationInfo to serialise to or from</param>
    ''' <param name="context">The StreamingContext used by the formatter to set the context of the serialisation operation</param>
    ''' <remarks></remarks>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("scenarioname", m_ScenarioName, GetType(String))
        info.AddValue("segmentname", m_SegmentName, GetType(String))
    End Sub

#End Region

    Public Overrides Function CopyFrom(ByVal bo As BaseObject) As Boolean
        ' CType returns Nothing for a Nothing argument, which the check turns into False; an
        ' argument of another type throws InvalidCastException instead.
        Dim inData As ScenarioInputData = CType(bo, ScenarioInputData)

        If inData Is Nothing Then
            Return False
        End If

        Me.m_ScenarioName = inData.ScenarioName
        Me.m_SegmentName = inData.SegmentName
        ' Each value is looked up on bo by property name and copied in SI units.
        For Each simVar As SimVarBase In SimVars
            simVar.CopyValue(bo(simVar.PropertyName).InternalValueAsObject, Common.en_Units.SI)
        Next
        Return True

    End Function
    Public Function hasPipeEstimates() As Boolean
        ' Returns True as soon as any one of the five inputs differs from its default, and Or
        ' evaluates every operand. With only MaxFlow set to 50 the result is True; with everything
        ' at its default it is False.
        Return Not (m_Estimate.Value = -32767.0) Or m_CannotTear.Value <> 0 Or Not (m_MaxFlow.Value = -32767.0) _
            Or Not (m_MinFlow.Value = -32767.0) Or Not (m_MaxStep.Value = -32767.0)
    End Function

    Public Shared Function GetInputDataDefinitionXML(ByVal operation As String, ByVal operationValue As String, _
                                           ByVal defType As String, Optional ByVal parentName As String = "") As XElement

        Dim defNode As XElement = Nothing
        ' Branches on the first character of defType, case-sensitively. "x" also passes
        ' parentName, "e" leaves it out, and anything else uses the shortest CreateParentXElement
        ' call, so parentName is only used for "x". A Nothing defType throws
        ' NullReferenceException.
        If defType.StartsWith("x") Then
            defNode = BaseObject.GetDefinitionXML( _
                XmlUtility.CreateParentXElement( _
                    "ScenarioInputData", operation, operationValue, _
                    parentName, Common.en_YesNo.No.ToString, True, ""), operation, operationValue, defType, GetType(ScenarioInputData), -1)
        ElseIf defType.StartsWith("e") Then
            defNode = BaseObject.GetDefinitionXML( _
                XmlUtility.CreateParentXElement( _
                    "ScenarioInputData", operation, operationValue, _
                    Common.en_YesNo.No.ToString, True, ""), operation, operationValue, defType, GetType(ScenarioInputData), -1)
        Else
            defNode = BaseObject.GetDefinitionXML( _
                XmlUtility.CreateParentXElement( _
                    "ScenarioInputData", operation, operationValue, _
                    Common.en_YesNo.No.ToString, ""), operation, operationValue, defType, GetType(ScenarioInputData), -1)

        End If


        Return defNode



    End Function

    Public Overrides Function GetXMLData(ByVal root As XElement, ByVal defNode As XElement, ByVal defType As String, ByVal ParamArray args() As Object) As XElement
        'Part A: general container element for framework
        If IsContained(defNode) Then
            root = MyBase.GetXMLData(root, defNode, defType)
        Else
            ' Otherwise every instance shares one ScenarioInputData element, with no namespace,
            ' under the document root, created on first use. root must belong to a document, or
            ' this line throws.
            Dim scenariodata As XElement = root.Document.Root.Elements(XName.Get("ScenarioInputData", "")).FirstOrDefault
            If scenariodata Is Nothing Then
                scenariodata = XmlUtility.CreateParentDataElement("ScenarioInputData", Nothing)
                root.Document.Root.Add(scenariodata)
            End If

            'Part B: general container element for scenario
            Dim ParentElement As XElement = Nothing
            ' ParentElement starts as Nothing and is built by CreateParentDataElement, filled by
            ' the base GetXMLData and then added to the shared element. The root passed in is what
            ' gets returned.
            MyBase.CreateParentDataElement(ParentElement, defNode, defType)

            ParentElement = MyBase.GetXMLData(ParentElement, defNode, defType)
            scenariodata.Add(ParentElement)

        End If

        Return root
    End Function

End Class
