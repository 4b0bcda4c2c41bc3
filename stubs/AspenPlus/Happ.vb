' Stand-in for the Aspen Plus automation server (host program, not rebuilt) and its library
' Aspentech.AspenPlus.Happ: the early-bound types the Aspen Plus and Aspen Dynamics importers name
' (IHapp, IHNode, IHNodeCol, HAPAttributeNumber) and the server class that carries the ProgId
' "Apwn.Archive". InitFromFile2 reads the data tree from the file it is given, a plain XML form of the
' Aspen Plus tree: every element is a node, named by its "name" attribute or else by its tag; "value"
' holds the node's value ("number [unit]" or text) and "recordtype" its record type, e.g.
'
'   <Tree><Data>
'     <Components><Specifications><Input>
'       <TYPE><CH4 value="CONV"/></TYPE> <DBNAME><CH4 value="METHANE"/></DBNAME> <CASN><CH4 value="74-82-8"/></CASN>
'     </Input></Specifications></Components>
'     <Streams><S1><Output>
'       <TEMP_OUT><MIXED value="50 C"/></TEMP_OUT> <PRES_OUT><MIXED value="5 bar"/></PRES_OUT>
'       <MASSFLMX><MIXED value="1000 kg/hr"/></MASSFLMX> <MOLEFLMX><MIXED value="50 kmol/hr"/></MOLEFLMX>
'       <MOLEFLOW><MIXED><CH4 value="45 kmol/hr"/></MIXED></MOLEFLOW>
'     </Output></S1></Streams>
'     <Blocks><node name="H1" recordtype="Hierarchy"><Data>...</Data></node></Blocks>
'   </Data></Tree>
'
' ValueForUnit(row, column) gives the value in the unit of that cell of the stand-in's unit table:
' (22,1) K, (22,4) C, (20,5) bar, (10,3) kg/hr, (9,3) kg/hr, (11,3) kmol/hr, (17,7) mm; any other cell
' gives the value as the file holds it. AttributeValue answers the record type for attribute number 6.
Imports System.Runtime.InteropServices

Namespace Aspentech.AspenPlus.Happ

    ''' <summary>
    ''' Attribute numbers passed to a node's AttributeValue. The importers compare attribute 6
    ''' with "Hierarchy" to find hierarchy blocks.
    ''' </summary>
    Public Enum HAPAttributeNumber
        Attribute6 = 6
    End Enum

    ''' <summary>
    ''' An Aspen Plus application or archive.
    ''' </summary>
    Public Interface IHapp

        ''' <summary>
        ''' Loads the case or properties file.
        ''' </summary>
        Sub InitFromFile2(ByVal path As String)

        ''' <summary>
        ''' The application that holds the loaded file.
        ''' </summary>
        ReadOnly Property Application As IHapp

        ''' <summary>
        ''' The root node of the data tree.
        ''' </summary>
        ReadOnly Property Tree As IHNode

        Property Visible As Boolean

        Sub Close(Optional ByVal reserved As Object = Nothing)

    End Interface

    ''' <summary>
    ''' A node of the Aspen Plus data tree.
    ''' </summary>
    Public Interface IHNode

        ''' <summary>
        ''' The child nodes; Elements("name") gives a child by name or position.
        ''' </summary>
        ReadOnly Property Elements As IHNodeCol

    End Interface

    ''' <summary>
    ''' The child nodes of a node.
    ''' </summary>
    Public Interface IHNodeCol

        ''' <summary>
        ''' A child by name or 0-based position; throws when there is none.
        ''' </summary>
        Default ReadOnly Property Item(ByVal loc As Object) As IHNode

    End Interface

    ''' <summary>
    ''' A node of the tree read from the file.
    ''' </summary>
    Public Class HNode
        Implements IHNode

        Private ReadOnly m_El As XElement
        Private ReadOnly m_Parent As HNode
        Private ReadOnly m_Elements As HNodeCol

        Private Shared ReadOnly s_Cells As New Dictionary(Of String, String) From {
            {"22,1", "K"}, {"22,4", "C"}, {"20,5", "bar"}, {"10,3", "kg/hr"}, {"9,3", "kg/hr"}, {"11,3", "kmol/hr"}, {"17,7", "mm"}}

        Friend Sub New(ByVal el As XElement, ByVal parent As HNode)
            m_El = el
            m_Parent = parent
            m_Elements = New HNodeCol(el.Elements().Select(Function(c) New HNode(c, Me)).ToList())
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return If(CStr(m_El.Attribute("name")), m_El.Name.LocalName)
            End Get
        End Property

        Public ReadOnly Property Elements As IHNodeCol Implements IHNode.Elements
            Get
                Return m_Elements
            End Get
        End Property

        Public ReadOnly Property Parent As HNode
            Get
                Return m_Parent
            End Get
        End Property

        ''' <summary>
        ''' The root of the tree this node belongs to.
        ''' </summary>
        Public ReadOnly Property Tree As HNode
            Get
                Return If(m_Parent Is Nothing, Me, m_Parent.Tree)
            End Get
        End Property

        ''' <summary>
        ''' The value: a Double when the text is a number (its unit dropped), else the text; Nothing
        ''' when the node has none.
        ''' </summary>
        Public ReadOnly Property Value As Object
            Get
                Dim t As String = CStr(m_El.Attribute("value"))
                Dim unit As String = Nothing
                If t Is Nothing Then Return Nothing
                Try
                    Return StandInUnits.ParseQuantity(t, unit)
                Catch ex As FormatException
                    Return t
                End Try
            End Get
        End Property

        Public Function ValueForUnit(ByVal row As Integer, ByVal column As Integer) As Double
            Dim cell As String = Nothing
            s_Cells.TryGetValue(row & "," & column, cell)
            Return StandInUnits.ValueIn(CStr(m_El.Attribute("value")), cell)
        End Function

        Public Function AttributeValue(ByVal attributeNumber As Integer) As Object
            If attributeNumber = 6 Then Return If(CStr(m_El.Attribute("recordtype")), String.Empty)
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' The child nodes of a node: Count, Item(name or 0-based position) and For Each.
    ''' </summary>
    Public Class HNodeCol
        Implements IHNodeCol, IEnumerable

        Private ReadOnly m_Items As List(Of HNode)

        Friend Sub New(ByVal items As List(Of HNode))
            m_Items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal loc As Object) As IHNode Implements IHNodeCol.Item
            Get
                If TypeOf loc Is String Then
                    Dim n As HNode = m_Items.FirstOrDefault(Function(x) x.Name = CStr(loc))
                    If n Is Nothing Then Throw New ArgumentException("No element named " & CStr(loc))
                    Return n
                End If
                Return m_Items(CInt(loc))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Items.GetEnumerator()
        End Function

    End Class

    ''' <summary>
    ''' The Aspen Plus archive server, found by CreateObject("Apwn.Archive").
    ''' </summary>
    <ProgId("Apwn.Archive")>
    Public Class ApwnArchive
        Implements IHapp

        Private m_Tree As HNode

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Loads the case or properties file (the XML form above).
        ''' </summary>
        Public Sub InitFromFile2(ByVal path As String) Implements IHapp.InitFromFile2
            m_Tree = New HNode(XDocument.Load(path).Root, Nothing)
        End Sub

        Public ReadOnly Property Application As IHapp Implements IHapp.Application
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Tree As IHNode Implements IHapp.Tree
            Get
                Return m_Tree
            End Get
        End Property

        Public Property Visible As Boolean Implements IHapp.Visible

        Public Sub Close(Optional ByVal reserved As Object = Nothing) Implements IHapp.Close
            m_Tree = Nothing
        End Sub

    End Class

End Namespace
