' Stores one mass-flow and pressure-drop pair on a DpCurve, and moves it in and out of XML and
' binary serialization. The point holds only its two values and a reference to its curve, and it
' reads tip name and molecular weight through that curve. GetPointDefinitionXML builds the
' per-point field definitions in one of three shapes chosen by the defType prefix ("x", "e" or
' anything else). SetXMLData uses the same prefix to decide how to find each field's value among
' the data elements. Clone relies on CopyFrom to carry the two values into the new point.
Imports System.Runtime.Serialization
Imports System.Xml.Linq
Imports FnetResources.ResourcesProperty
Imports PU = PropertyUtilities.PropertyUtilities
Imports FlarenetFramework.Common
<Serializable()> Public Class DpCurvePt
    Inherits BaseObject

    ''' <summary>
    ''' The owning curve: TipName and MolWt read through it, so both throw if it is Nothing. It is
    ''' written to and read back from serialization data under the key "Curve".
    ''' </summary>
    Private m_Curve As DpCurve

    ''' <summary>
    ''' The sim var object is exposed read-only, so callers change its Value or InternalValue rather
    ''' than replacing it.
    ''' </summary>
    Private m_MassFlow As DoubleSimVar

    Private m_PresDrop As DoubleSimVar

    <ExcludedAttribute()> Public ReadOnly Property TipName() As String
        Get
            Return m_Curve.TipName
        End Get
    End Property

    Public ReadOnly Property MolWt() As Double
        Get
            Return m_Curve.MolWt
        End Get
    End Property

    Public ReadOnly Property MassFlow() As DoubleSimVar
        Get
            Return m_MassFlow
        End Get
    End Property

    Public ReadOnly Property PresDrop() As DoubleSimVar
        Get
            Return m_PresDrop
        End Get
    End Property

    ''' <summary>
    ''' MassFlow and PresDrop are set to zero here, replacing the -32767 passed to CreateSimVar.
    ''' This works because both sim vars already exist once MyBase.New returns, and
    ''' InitializeSimVars is the only place in this class that assigns them.
    ''' </summary>
    Public Sub New(curve As DpCurve)
        MyBase.New()
        m_Curve = curve
        MassFlow.Value = 0
        PresDrop.Value = 0
    End Sub

    ''' <summary>
    ''' Registers the two sim vars with the base object under the names "MassFlow" and "PresDrop",
    ''' which are also the element names used in the XML definitions below.
    ''' </summary>
    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()
        m_MassFlow = CreateSimVar(Of Double)("MassFlow", -32767, en_UnitEnum.MassFlow)
        m_PresDrop = CreateSimVar(Of Double)("PresDrop", -32767, en_UnitEnum.DeltaPressure)
    End Sub


    ''' <summary>
    ''' Copies only the InternalValue of both sim vars, and the curve reference is not touched. When
    ''' bo is not a DpCurvePt it returns False and changes nothing.
    ''' </summary>
    Public Overrides Function CopyFrom(bo As BaseObject) As Boolean

        Dim p As DpCurvePt = TryCast(bo, DpCurvePt)
        If p Is Nothing Then Return False

        MassFlow.InternalValue = p.MassFlow.InternalValue
        PresDrop.InternalValue = p.PresDrop.InternalValue
        Return True

    End Function

    ''' <summary>
    ''' The new point is built on this point's curve, and CopyFrom then overwrites the zeros that
    ''' the constructor set.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim newPtitem As DpCurvePt = New DpCurvePt(m_Curve)
        newPtitem.CopyFrom(Me)
        Return newPtitem

    End Function

    ''' <summary>
    ''' Shared by every DpCurvePt and filled on the first call that finds it empty.
    ''' </summary>
    Private Shared m_PropertyDisplayNameDictionaryOne As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Maps property names to resource display strings. If a caller clears the returned dictionary,
    ''' the next call refills it with the same three entries.
    ''' </summary>
    Public Shared Function PropertyDisplayNameDictionaryOne() As Generic.Dictionary(Of String, String)
        If m_PropertyDisplayNameDictionaryOne Is Nothing Then m_PropertyDisplayNameDictionaryOne = New Generic.Dictionary(Of String, String)
        If m_PropertyDisplayNameDictionaryOne.Count = 0 Then
            m_PropertyDisplayNameDictionaryOne.Add("MolWt", Property_MolWt)
            m_PropertyDisplayNameDictionaryOne.Add("MassFlow", Property_MassFlow)
            m_PropertyDisplayNameDictionaryOne.Add("PresDrop", Property_PresDrop)

        End If

        Return m_PropertyDisplayNameDictionaryOne
    End Function


#Region " Serialization "


    ''' <summary>
    ''' Base data is written first and the curve after it under "Curve". The deserializing
    ''' constructor below reads that same key, so the two must change together.
    ''' </summary>
    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("Curve", m_Curve, GetType(DpCurve))
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
        m_Curve = DirectCast(info.GetValue("Curve", GetType(DpCurve)), DpCurve)
    End Sub

#End Region

#Region "XML definitions"

    ''' <summary>
    ''' Builds a "Points" definition with four child fields. The "x" shape uses the parent overload
    ''' that names "DpCurve" and gives offsets such as "MassFlow%Curves_%Points". The "e" shape
    ''' builds numeric offsets from index, and any other prefix adds children typed as Integer or
    ''' Double.
    ''' </summary>
    Public Shared Function GetPointDefinitionXML(operation As String, operationValue As String, defType As String, Optional index As Integer = -1) As XElement
        Dim definition As XElement = Nothing
        Dim includeText As String = String.Empty
        Dim gridRange As String = "%Curves_%Points"
        If defType.StartsWith("x") Then 'total expanded with row loop definitions
            definition = CType(XmlUtility.CreateParentXElement("Points", operation, operationValue, "DpCurve", en_YesNo.Yes.ToString, True, "Curves"), XElement)
            definition.Add(XmlUtility.CreateChildXElement("CurveDataPointNo", operation, operationValue, ""))
            definition.Add(XmlUtility.CreateChildXElement("MolWt", operation, operationValue, ""))
            includeText = "MassFlow" & gridRange
            definition.Add(XmlUtility.CreateChildXElement("MassFlow", operation, operationValue, includeText))
            includeText = "PresDrop" & gridRange
            definition.Add(XmlUtility.CreateChildXElement("PresDrop", operation, operationValue, includeText))
        ElseIf defType.StartsWith("e") Then 'expanded gridset definition with custom index
            definition = CType(XmlUtility.CreateParentXElement("Points", operation, operationValue, en_YesNo.Yes.ToString, True, "Curves"), XElement)
            ' Worked example: with the default index of -1, MassFlow gets
            ' "0+%Curves*20-20+%Points*2-2" and PresDrop gets "1+%Curves*20-20+%Points*2-2". With
            ' index 102 they start with "103" and "104" instead.
            gridRange = "+%Curves*20-20+%Points*2-2"
            includeText = "101" & gridRange
            definition.Add(XmlUtility.CreateChildXElement("CurveDataPointNo", operation, operationValue, includeText))
            includeText = "102" & gridRange
            definition.Add(XmlUtility.CreateChildXElement("MolWt", operation, operationValue, includeText))
            includeText = (index + 1).ToString & gridRange
            definition.Add(XmlUtility.CreateChildXElement("MassFlow", operation, operationValue, includeText))
            includeText = (index + 2).ToString & gridRange
            definition.Add(XmlUtility.CreateChildXElement("PresDrop", operation, operationValue, includeText))
        Else 'grid set operation root level
            definition = CType(XmlUtility.CreateParentXElement("Points", operation, operationValue, en_YesNo.Yes.ToString, "Curves"), XElement)
            definition.Add(XmlUtility.CreateChildXElement("CurveDataPointNo", operation, operationValue, GetType(Integer), ""))
            definition.Add(XmlUtility.CreateChildXElement("MolWt", operation, operationValue, GetType(Double), ""))
            includeText = "MassFlow" & gridRange
            definition.Add(XmlUtility.CreateChildXElement("MassFlow", operation, operationValue, GetType(Double), includeText))
            includeText = "PresDrop" & gridRange
            definition.Add(XmlUtility.CreateChildXElement("PresDrop", operation, operationValue, GetType(Double), includeText))
        End If
        Return definition
    End Function

    ''' <summary>
    ''' Passes curveIndex and pointIndex to the base GetXMLData as a two-element args array (para(1)
    ''' has an upper bound of 1), and returns whatever element it returns.
    ''' </summary>
    Public Function GetCurvePointsXMLData(root As XElement, defNode As XElement, defType As String, curveIndex As Integer, pointIndex As Integer) As XElement
        Dim para(1) As Object
        para(0) = curveIndex
        para(1) = pointIndex
        root = MyBase.GetXMLData(root, defNode, defType, para)
        Return root
    End Function

    ''' <summary>
    ''' Finds each definition child's value among dataNode's elements by their Name attribute and
    ''' hands it to ImportProperty. Only children whose Import attribute equals "Yes", trimmed and
    ''' ignoring case, are read.
    ''' </summary>
    Public Overrides Sub SetXMLData(dataNode As XElement, defNode As XElement, defType As String, ParamArray args() As Object)
        Dim valueText As String = String.Empty

        For Each childNode As XElement In defNode.Elements
            ' A child with nested elements ends the whole sub, so definition children after it are
            ' not imported.
            If childNode.HasElements Then Return
            If IIf(String.Compare(XmlUtility.GetAttributeValue(childNode, "Import").Trim, en_YesNo.Yes.ToString.Trim, True) = 0, True, False) Then
                If defType.StartsWith("e") Then 'row filtering
                    Dim pointRows0 = From data As XElement In dataNode.Elements Where data.Attribute("Name").Value.ToString = childNode.Name.ToString
                    Dim pointRows1 = From data As XElement In dataNode.Elements Where data.Attribute("Name").Value.ToString = childNode.Name.ToString
                    ' The first data element whose Name equals the definition child's element name
                    ' supplies the value. If none matches, FirstOrDefault gives Nothing and the
                    ' attribute access throws, and nothing here catches it.
                    valueText = pointRows1.FirstOrDefault.Attribute("Value").Value.ToString
                    'Depending upon type of import read the value and set to the target CS data 
                    ImportProperty(childNode.Name.ToString, valueText)
                ElseIf defType.StartsWith("x") Then
                    ' In the "x" shape the Offset is cut at its first "%", so an Offset of
                    ' "MassFlow%Curves_%Points" is matched as "MassFlow".
                    Dim propertyOffsetText = childNode.Attribute("Offset").Value
                    Try
                        Dim pointrows2 = From data As XElement In dataNode.Elements Where data.Attribute("Name").Value.ToString = propertyOffsetText.Substring(0, propertyOffsetText.IndexOf("%"))
                        valueText = pointrows2.FirstOrDefault.Attribute("Value").Value.ToString
                    Catch ex As Exception
                        ' Reached when the Offset has no "%" (Substring with length -1 throws) or
                        ' when no element matches the cut name. The whole Offset is then matched,
                        ' and a failure at this point propagates to the caller.
                        Dim pointrows3 = From data As XElement In dataNode.Elements Where data.Attribute("Name").Value.ToString = propertyOffsetText
                        valueText = pointrows3.FirstOrDefault.Attribute("Value").Value.ToString
                    End Try
                    'Depending upon type of import read the value and set to the target CS data 
                    ImportProperty(childNode.Name.ToString, valueText)
                Else
                    Dim propertyOffsetText = childNode.Attribute("Offset").Value
                    ' In the default shape, a child whose Offset holds no "%" is skipped without
                    ' importing anything.
                    If propertyOffsetText.IndexOf("%") >= 0 Then
                        Dim pointRows4 = From data As XElement In dataNode.Elements Where data.Attribute("Name").Value.ToString = propertyOffsetText.Substring(0, propertyOffsetText.IndexOf("%"))
                        valueText = pointRows4.FirstOrDefault.Attribute("Value").Value.ToString
                        'Depending upon type of import read the value and set to the target CS data 
                        ImportProperty(childNode.Name.ToString, valueText)
                    End If
                End If
            End If
        Next
    End Sub

#End Region


End Class
