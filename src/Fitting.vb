' Models a fitting on a pipe: a name, an integer ID and two K values held as simulation variables,
' plus the owning pipe. The variables are created in InitializeSimVars and read or written through
' the properties. Clone builds a fitting on another pipe and then copies the values across with
' CopyFrom. Serialisation stores the pipe reference alongside the base data. The Excel section
' builds a definition for the requested format, then writes each property to cells with GetXMLData
' or reads them back with SetXMLData.
#Region "Imports"

Imports System.Runtime.Serialization
Imports AspenTech.Hydraulics.Framework
Imports Common
Imports DAL.Core
#End Region

<Serializable> _
Public Class Fitting
    Inherits BaseObject

#Region " Declarations "

    'Fitting on link pipe
    Private m_Pipe As AbstractPipe

    Private m_ItemName As StringSimVar

    Private m_ID As IntegerSimVar
    Private m_KOffset As DoubleSimVar
    Private m_KMultipler As DoubleSimVar

    ''' <summary>
    ''' Shared by all fittings and filled lazily by PropertyDisplayNameDictionaryOne.
    ''' </summary>
    Private Shared m_PropertyDisplayNameDictionaryOne As New Dictionary(Of String, String)

#End Region

#Region "Properties"

    Public ReadOnly Property PipeName() As String
        Get
            ' Reading this needs a pipe to have been supplied.
            Return m_Pipe.PipeName
        End Get
    End Property

    Public ReadOnly Property ItemName() As String
        Get
            Return m_ItemName.Value
        End Get
    End Property

    Public Property ID() As Integer
        Get
            Return m_ID.Value
        End Get
        Set(ByVal value As Integer)
            m_ID.Value = value
        End Set
    End Property

    Public Property KOffset() As Double
        Get
            Return m_KOffset.Value
        End Get
        Set(ByVal value As Double)
            m_KOffset.Value = value
        End Set
    End Property

    Public Property KMultipler() As Double
        Get
            Return m_KMultipler.Value
        End Get
        Set(ByVal value As Double)
            m_KMultipler.Value = value
        End Set
    End Property

#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal pipe As AbstractPipe, ByVal fittingName As String)
        ' Runs the parameterless constructor before the pipe and name are stored.
        MyClass.New()
        m_Pipe = pipe
        m_ItemName.Value = fittingName
    End Sub

    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()
        m_ItemName = CreateSimVar(Of String)("ItemName", String.Empty)
        ' All three numeric variables start at -32767.0, and ID receives the value converted to
        ' Integer.
        m_ID = CreateSimVar(Of Integer)("ID", -32767.0)
        m_KOffset = CreateSimVar(Of Double)("KOffset", -32767.0)
        m_KMultipler = CreateSimVar(Of Double)("KMultipler", -32767.0)

    End Sub

    Public Overrides Function ToString() As String
        Return m_ItemName.Value
    End Function

    ''' <summary>
    ''' TryCast yields Nothing for any non-Fitting argument, so that case returns False and leaves
    ''' this object unchanged. The pipe is never copied, so a copy keeps its own pipe.
    ''' </summary>
    Public Overrides Function CopyFrom(ByVal bo As BaseObject) As Boolean

        Dim fitt As Fitting = TryCast(bo, Fitting)
        If fitt Is Nothing Then
            Return False
        Else
            Me.ID = fitt.ID
            ' The name is written through the field because the ItemName property is read-only.
            m_ItemName.Value = fitt.ItemName
            Me.KMultipler = fitt.KMultipler
            Me.KOffset = fitt.KOffset
            Return True
        End If
    End Function

    Public Overloads Function Clone(ByVal p As AbstractPipe) As Object
        ' The constructor attaches the new fitting to p, and CopyFrom then brings over ID, name
        ' and both K values.
        Dim newFitting As New Fitting(p, Me.ItemName)
        newFitting.CopyFrom(Me)
        Return newFitting
    End Function

#Region "ImportExport"

    Public Shared Function PropertyDisplayNameDictionaryOne() As Dictionary(Of String, String)
        If m_PropertyDisplayNameDictionaryOne Is Nothing Then
            m_PropertyDisplayNameDictionaryOne = New Dictionary(Of String, String)
        End If

        ' The entries are added only while the dictionary is empty, so repeated calls return the
        ' same populated instance. The keys match the simulation variable names.
        If m_PropertyDisplayNameDictionaryOne.Count = 0 Then
            ' Add fitting type properties to Mapping Dictionary One
            m_PropertyDisplayNameDictionaryOne.Add("KOffset", FnetResources.ResourcesProperty.Property_KOffset)
            m_PropertyDisplayNameDictionaryOne.Add("KMultipler", FnetResources.ResourcesProperty.Property_KMultipler)
        End If
        Return m_PropertyDisplayNameDictionaryOne
    End Function

#End Region

#Region " Serialisation "

    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        ' The key "Pipe" must match the one read back by the deserialising constructor.
        info.AddValue("Pipe", m_Pipe, GetType(AbstractPipe))
    End Sub 'GetObjectData

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        m_Pipe = DirectCast(info.GetValue("Pipe", GetType(AbstractPipe)), AbstractPipe)
    End Sub 'New

    Friend Overrides Sub RecallFixUp()
        MyBase.RecallFixUp()
    End Sub 'RecallFixUp

#End Region

#Region "Excel Import Export"

    Public Shared Function GetFittingDefinitionXML(ByVal operation As String, ByVal operationValue As String, ByVal defType As String, Optional ByVal index As Integer = -1) As XElement

        Dim definationXml As System.Xml.Linq.XElement = Nothing

        ' The first letter of defType picks the format: "x", "e" or any other. Only the "e" branch
        ' passes an index, shifted by one, so the default of -1 becomes 0.
        If defType.StartsWith("x") Then
            definationXml = GetDefinitionXML(XmlUtility.CreateParentXElement("Fitting", operation, operationValue, "Pipe", en_YesNo.Yes.ToString, True, "Pipes"), operation, operationValue, defType, GetType(Fitting))
        ElseIf defType.StartsWith("e") Then
            definationXml = GetDefinitionXML(XmlUtility.CreateParentXElement("Fitting", operation, operationValue, en_YesNo.Yes.ToString, True, "Pipes"), operation, operationValue, defType, GetType(Fitting), index + 1)
        Else
            definationXml = GetDefinitionXML(XmlUtility.CreateParentXElement("Fitting", operation, operationValue, en_YesNo.Yes.ToString, "Pipes"), operation, operationValue, defType, GetType(Fitting))
        End If

        Return definationXml

    End Function

    Public Overrides Function GetXMLData(ByVal root As XElement, ByVal defNode As XElement, ByVal defType As String, ByVal ParamArray args() As Object) As XElement
        Dim valueData As System.Xml.Linq.XElement = root
        ' Callers must pass the cell index first and the element size second.
        Dim cellIndex As Integer = CInt(args(0))
        Dim elementSize As Integer = CInt(args(1))
        Dim name As String = String.Empty
        Dim address As String = String.Empty
        Dim value As String = String.Empty
        For Each d As XElement In defNode.Elements
            ' A node is skipped only when its Export attribute equals "No", ignoring case. A
            ' missing or other value still exports.
            If String.Compare(XmlUtility.GetAttributeValue(d, en_Attribute.Export.ToString), en_YesNo.No.ToString, True) <> 0 Then
                name = d.Name.ToString
                Dim tName As String = d.Attribute("Offset").Value.ToString
                ' The Offset attribute must contain "+", and only the text before it is used as
                ' the base address.
                tName = tName.Substring(0, tName.IndexOf("+"))
                value = ExportProperty(name)
                If defType.StartsWith("x") Then
                    address = tName
                    valueData.Add(XmlUtility.CreateChildDataElement(address, value))
                ElseIf defType.StartsWith("e") Then
                    ' For example, an offset of "5+..." with cellIndex 3 and elementSize 4 gives 5
                    ' + 2*4 = 13, so the address is "Cell13".
                    address = "Cell" & CStr(Integer.Parse(tName) + (cellIndex - 1) * elementSize)
                    valueData.Add(XmlUtility.CreateChildDataElement(address, value, name))
                Else
                    ' For example, an offset of "B+..." with cellIndex 3 gives the address "B3".
                    address = tName & CStr(cellIndex)
                    valueData.Add(XmlUtility.CreateChildDataElement(address, value, XmlUtility.GetAttributeValue(d, "Type"), XmlUtility.GetAttributeValue(d, "Length")))
                End If
            End If
        Next

        Return valueData
    End Function

    Public Overrides Sub SetXMLData(ByVal dataNode As XElement, ByVal defNode As XElement, ByVal defType As String, ByVal ParamArray args() As Object)
        Dim rowValue As String = String.Empty

        For Each node As XElement In defNode.Elements
            ' Only nodes whose Import attribute equals "Yes", ignoring case and surrounding
            ' spaces, are read.
            If IIf(String.Compare(XmlUtility.GetAttributeValue(node, "Import").Trim, en_YesNo.Yes.ToString.Trim, True) = 0, True, False) Then
                If defType.StartsWith("e") Then
                    ' The "e" format finds the data element whose Name attribute equals the
                    ' definition node's name. Such an element must exist, because its Value
                    ' attribute is read directly.
                    rowValue = dataNode.Elements.Where(Function(data) data.Attribute("Name").Value.ToString = node.Name.ToString).Select(Function(data) data).FirstOrDefault.Attribute("Value").Value.ToString
                    ImportProperty(node.Name.ToString(), rowValue)
                Else
                    Dim rowIndex As String
                    rowIndex = node.Attribute("Offset").Value
                    ' The other formats match a data element's Name attribute against the part of
                    ' the Offset before "+", mirroring the addresses GetXMLData writes for "x".
                    rowValue = dataNode.Elements.Where(Function(data) data.Attribute("Name").Value.ToString = rowIndex.Substring(0, rowIndex.IndexOf("+"))).Select(Function(data) data).FirstOrDefault.Attribute("Value").Value.ToString
                    ImportProperty(node.Name.ToString(), rowValue)
                End If

            End If

        Next
    End Sub

#End Region

End Class
