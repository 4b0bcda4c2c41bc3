Imports System.IO
Imports System.ComponentModel
Imports Aspentech.Engineering.Infrastructure

Imports System.Windows.Forms
Imports System.Drawing
Imports AspenTech.DataAcquisition
Imports AspenTech.CCS.Fnet.Utilities.ComponentMapping
Imports System.Xml
Imports System.Reflection
Imports System.Xml.Linq
Imports System.Collections.Generic


Imports Aspentech.Engineering.Infrastructure.Help

''' ---------------------------------------------------------------------------------------------
''' <summary>
''' This class will be responsible for populating the Framework from a Microsoft Excel
''' file of a pre-defined template, or from an xml file of a pre-defined template. 
''' </summary>
''' <remarks></remarks>
''' ---------------------------------------------------------------------------------------------
Public MustInherit Class Import
    Inherits ExportImportBase
    Private mDicStream As Dictionary(Of String, Dictionary(Of ConnectionPosition, String)) = New Dictionary(Of String, Dictionary(Of ConnectionPosition, String))()
    Private mStream As System.IO.FileStream
    Private mWriter As System.IO.StreamWriter

    Private m_AsNew As Boolean
    Private mSkippedInCompleteData As Boolean = False

#Region "main objects of import"

    Protected Sub New()

    End Sub

    Protected MustOverride Function NodeNameEqualOffset(ByVal strNodeName As String, ByVal strOffset As String) As Boolean
    Protected MustOverride Function GetChildNodes(ByVal defxmlNode As XmlNode) As XmlNodeList
    Protected MustOverride Function GetGrandChildNode(ByVal defxmlnode As XmlNode) As XmlNode
    Protected MustOverride Function GetGrandChildNodes(ByVal defxmlnode As XmlNode) As XmlNodeList
    ' Push the data from the xmldata file into the framework
    Public MustOverride Sub LoadDataToFramework(ByVal bWizard As Boolean)
    ' private function to return the types of all top tier items
    Public MustOverride Function GetItemNames() As List(Of String)

    ''' <summary>
    ''' Reads the curves of uo when the curve data are contained in childNode.
    ''' </summary>
    Protected MustOverride Sub HandleCurveContained(ByVal childNode As XmlNode, ByVal defCurveNode As XmlNode, ByVal uo As UnitOperationBase, ByVal pointsContained As Boolean)

    ''' <summary>
    ''' Reads the curves of uo when the curve data are not contained in the item node.
    ''' </summary>
    Protected MustOverride Sub HandleCurveNotContained(ByVal defCurveNode As XmlNode, ByVal uo As UnitOperationBase, ByVal pointsContained As Boolean)

    ''' <summary>
    ''' Fittings read for the current pipe.
    ''' </summary>
    Protected mListFitting As List(Of Fitting)

    ''' ---------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Provides a flag to specify if the tags are important or export.
    ''' </summary>
    ''' <remarks>
    ''' This Flag controls the functional behaviour of the framework when the xmldata has been
    ''' imported into the framework. Export flag is used when framework data has to be exported
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property strExportOrImport() As String
        Get
            Return "Import"
        End Get
    End Property
    Public Property AsNew() As Boolean
        Get
            Return m_AsNew
        End Get
        Set(ByVal value As Boolean)
            m_AsNew = value
        End Set
    End Property

    Public ReadOnly Property SkippedInCompleteData() As Boolean
        Get
            Return mSkippedInCompleteData
        End Get
    End Property

    Protected Overridable Sub GetDataAsXMLDocument()
    End Sub
#End Region

#Region "Default Implementation of defxml"

    ''' ---------------------------------------------------------------------------------------------
    ''' <summary>
    '''  Function to create the template for importing the xmldata
    ''' </summary>
    ''' <param name="bWizard">Flag to decide how many elements should go to the defxml file</param>
    ''' <remarks>
    ''' The main get defxml function declared in the base class. This implementation just calls
    ''' the implementations in the derived classes. The derived class is expected to return an 
    ''' xelement object. The code after calls sets the mDefDocument xml document.
    ''' Since these functions use Xelements as far as possible, it is important that we call
    ''' the .Net functions for XElement rather than our own functions for XmlNode.
    ''' 
    ''' This method is a default implementation of GetDefXml. This will collect the definitions
    ''' of all nodes defined in the Dictionary and place them under the main parents.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------------------
    Public Overrides Sub GetDefXML(ByVal bWizard As Boolean)

        Dim element As XElement
        Dim ParentNode As XElement
        ' The def document is replaced on each call.
        mDefDocument = New XDocument(New XDeclaration("1.0", "utf-8", "yes"))
        ' the main element should be the Flarenet Import element
        ParentNode = New XElement(CType("FlarenetImport", XName), _
                                    New XAttribute(CType("LastModified", XName), DateTime.Today.ToShortDateString), _
                                    New XAttribute(CType("FlarenetVersion", XName), Version), _
                                    New XAttribute(CType("FileType", XName), FileType.ToString()))

        ' Converstion to determine what type of data element to use for data specific parents in the navigation
        For Each item As KeyValuePair(Of String, Type) In GetAllNodeTypes(bWizard)

            Dim DataElement As XElement = Nothing
            ' For any other FileType, DataElement stays Nothing and is passed to GetDefinitionXML
            ' as Nothing.
            Select Case FileType
                Case en_FileType.xml
                    DataElement = CType(XmlUtility.CreateParentXElement(item.Key.Trim, _
                                                                        Common.en_Attribute.Import.ToString, _
                                                                        ExportOrImport, _
                                                                        item.Value.Name, _
                                                                        Common.en_YesNo.No.ToString, _
                                                                        True, _
                                                                        ""), XElement)
                Case en_FileType.excel
                    DataElement = CType(XmlUtility.CreateParentXElement(item.Key.Trim(), _
                                                                        Common.en_Attribute.Import.ToString, _
                                                                        ExportOrImport, _
                                                                        Common.en_YesNo.No.ToString, _
                                                                        True, _
                                                                        ""), XElement)
                Case en_FileType.access
                    DataElement = CType(XmlUtility.CreateParentXElement(item.Key.Trim(), _
                                                                        Common.en_Attribute.Import.ToString, _
                                                                        ExportOrImport, _
                                                                        Common.en_YesNo.No.ToString, _
                                                                        ""), XElement)

            End Select
            ' A type without a public static GetDefinitionXML gets no def element, so its data
            ' block is never imported.
            Dim mi As MethodInfo = item.Value.GetMethod("GetDefinitionXML", BindingFlags.Static Or BindingFlags.Public)
            If (mi Is Nothing = False) Then
                element = CType(mi.Invoke(Nothing, New Object() {DataElement, Common.en_Attribute.Import.ToString, _
                    ExportOrImport, FileType.ToString}), XElement)
                ParentNode.Add(element)
            End If

        Next

        mDefDocument.Add(ParentNode)

    End Sub

    Protected Overrides Function GetAllNodeTypes(ByVal bWizard As Boolean) As Dictionary(Of String, Type)
        ' This dictionary needs to be updated each time a Node is added to the defXml
        ' It simply maps the node name to the type
        If (mDictionaryType Is Nothing) Then

            ' The dictionary is built only on the first call and cached, so bWizard has an effect
            ' only then; later calls return the same entries whatever flag they pass.
            mDictionaryType = New Dictionary(Of String, Type)
            If (bWizard = False) Then
                mDictionaryType.Add("Preferences", GetType(Preference))
                mDictionaryType.Add("Documentation", GetType(Documentation))
            End If
            ' GetDefXML adds one def element per entry and TransferData walks them in document
            ' order. HandleBIPs reads the current component names, so Components comes before
            ' BIPs.
            mDictionaryType.Add("Components", GetType(Component))
            mDictionaryType.Add("BIPs", GetType(BIP))
            mDictionaryType.Add("Connectors", GetType(Connector))
            mDictionaryType.Add("ControlValves", GetType(ControlValve))
            mDictionaryType.Add("FlowBleeds", GetType(FlowBleed))
            mDictionaryType.Add("HorizontalSeparators", GetType(HorizontalSeparator))
            mDictionaryType.Add("OrificePlates", GetType(OrificePlate))
            mDictionaryType.Add("Pipes", GetType(Pipe))
            mDictionaryType.Add("ReliefValves", GetType(ReliefValve))
            mDictionaryType.Add("Tees", GetType(Tee))
            mDictionaryType.Add("FlareTips", GetType(FlareTip))
            mDictionaryType.Add("VerticalSeparators", GetType(VerticalSeparator))
            mDictionaryType.Add("Solvers", GetType(Solver))
            mDictionaryType.Add("Scenarios", GetType(Scenario))
        End If

        Return mDictionaryType
    End Function
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Sets the basic attributes of the child elements in the def file.
    ''' </summary>
    ''' <param name="strName"></param>
    ''' <param name="node"></param>
    ''' <param name="type"></param>
    ''' <param name="p"></param>
    ''' <remarks>
    ''' This functions sets the attributes such as "Import" or "export".
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------------------
    Protected Overrides Sub WriteChildElementAttributes(ByVal strName As String, ByVal node As XmlElement, Optional ByVal type As Type = Nothing, Optional ByVal p As System.Reflection.PropertyInfo = Nothing)

        ' Import info
        SetImportAttribute(node, Me.ExportOrImport)

    End Sub

    Protected Overrides Sub WriteElementAttributes(ByVal node As System.Xml.XmlElement, ByVal strObjectName As String, ByVal strItemTag As String, ByVal strContained As String)

        ' object name used to find the parent node
        SetObjectNameAttribute(node, strObjectName)

        ' import or export
        SetImportAttribute(node, Me.ExportOrImport)

        ' xecontained
        SetContainedAttribute(node, strContained)

    End Sub

    Protected Overrides Sub WriteFatherElementAttributes(ByVal xmlnode As System.Xml.XmlElement, ByVal node As System.Collections.Generic.KeyValuePair(Of String, System.Type))

        ' object name used to find the parent node
        SetObjectNameAttribute(xmlnode, node.Key)

        ' import or export
        SetImportAttribute(xmlnode, Me.ExportOrImport)

        ' xecontained
        SetContainedAttribute(xmlnode, Common.en_YesNo.No.ToString)

    End Sub

    Protected Overrides Sub WritePFDLayoutElementAttributes(ByVal xmlnode As System.Xml.XmlElement)

        ' object name used to find the parent node
        SetObjectNameAttribute(xmlnode, "PFDLayout")

        ' import or export
        SetImportAttribute(xmlnode, Me.ExportOrImport)

        ' xecontained
        SetContainedAttribute(xmlnode, Common.en_YesNo.No.ToString)

    End Sub
#End Region


    Public Function GetNodeThroughPath(ByVal strPath As String) As XmlNode

        Dim node As XmlNode

        ' The path is relative to the Flarenet_Data root element. Only the first match is
        ' returned, and Nothing is returned when nothing matches.
        node = Me.mDataDoc.SelectSingleNode("Flarenet_Data" & "/" & strPath)

        Return node

    End Function

    Protected Sub LoadXMLDataToFramework(ByVal bWizard As Boolean, Optional ByVal defType As String = "xml")


        Try
        ' Open the binary file if logging is turned on
        If Me.LogImport AndAlso Not String.IsNullOrEmpty(LogFileName) Then
            CreateBinaryFile()
        End If

        If (Me.AsNew) Then
            ' A new case is created before anything is read, so all lookups by name during the
            ' import search only the new case.
            FlarenetApplication.Instance().CreateNewCase(True)
        End If

        ' Units are set before TransferData, so a Preferences block read during the transfer is
        ' applied after this.
        FlarenetApplication.Instance.CurrentCase.Preferences.Units = Common.en_Units.Metric

        ' Load the items in the framework here
        TransferData(bWizard, defType)

        ' Connections can only be resolved once every unit operation from every block exists,
        ' because a stream may name an operation that appears later in the file; so this runs
        ' after TransferData.
        PopulateConnectionDictionary()

        ' Once and all, fix so that every case will have at least
        ' a current scenario with a minimum number of input data.
        SetCurrentScenario()

        ' The case is marked dirty after every import, whether or not any item was read.
        FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)

        Finally
        'log end of import
        CloseBinaryFileObject()
        End Try


    End Sub
    Protected Function GetNodesThroughPath(ByVal strPath As String) As XmlNodeList

        Dim nodeList As XmlNodeList

        nodeList = mDataDoc.SelectNodes("Flarenet_Data/" & strPath)

        Return nodeList

    End Function

    Private Sub CreateBinaryFile()
        ' Create the binary file and objects for writing to it
        mStream = New System.IO.FileStream(LogFileName, FileMode.Create)
        mWriter = New System.IO.StreamWriter(mStream)

        mWriter.WriteLine("Aspen Flare System Analyzer Import Log File ")
        mWriter.WriteLine("Created - " + DateTime.Today.ToShortDateString())

    End Sub

    Private Sub AddInfoToBinaryFile(ByVal strInfo As String, Optional ByVal bAddNullRow As Boolean = False)
        'lets check this binary writer is created or not
        If Not mWriter Is Nothing Then
            ' Add an empty row if requested and then write the contents
            If bAddNullRow Then
                mWriter.WriteLine()
            End If
            mWriter.WriteLine(strInfo)
        End If

    End Sub

    Private Sub CloseBinaryFileObject()
        If (Not mWriter Is Nothing) AndAlso (Not mStream Is Nothing) Then
            ' The writer is closed first so that its buffered lines reach the stream before the
            ' stream closes.
            mWriter.Close()
            mStream.Close()
            mWriter = Nothing
            mStream = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Start importing data from the defined data source
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub TransferData(ByVal bWizard As Boolean, Optional ByVal defType As String = "xml")

        Dim dataNode As XElement = Nothing
        Dim offset As String = String.Empty

        ' This code loops through all the child nodes of the defxml doc and sets the data to the framework for unit operations.
        For Each defNode As XElement In mDefDocument.Root.Elements()

            dataNode = GetCorrespondingDataElement(defNode)

            ' Since we need one to one mapping of def and data element, check if def node exists for corresponding data nade
            If dataNode IsNot Nothing Then
                If Me.IsExportOrImport(defNode) Then
                    ' The def node name must be a key of the cached dictionary, or the indexer
                    ' throws.
                    Select Case GetAllNodeTypes(bWizard)(defNode.Name.ToString.Trim).FullName
                        Case GetType(Preference).FullName
                            HandlePreferences(defNode, dataNode, defType)
                        Case GetType(Documentation).FullName
                            HandleDocumentation(defNode, dataNode, defType)
                        Case GetType(Component).FullName
                            HandleComponent(defNode, dataNode, defType)
                        Case GetType(Scenario).FullName
                            HandleScenario(defNode, dataNode, defType)
                        Case GetType(Solver).FullName
                            HandleCurrentSolver(defNode, dataNode, defType)
                        Case GetType(BIP).FullName
                            HandleBIPs(defNode, dataNode, defType)
                        Case Else
                            HandleUnitOperation(defNode, dataNode, defType, bWizard)
                    End Select
                End If
            End If
        Next

    End Sub


#Region ""
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary>
    ''' This function reads the unit operation objects from the xmldata node and pushes this data
    ''' into the framework.
    ''' </summary>
    ''' <param name="defRootNode"></param>
    ''' <param name="dataRootNode"></param>
    ''' <param name="defType"></param>
    ''' <param name="bWizard"></param>
    ''' <remarks>
    ''' This is the core function that actually imports data into the framework. All objects
    ''' are treated in the same way.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------------------
    Private Sub HandleUnitOperation(ByVal defRootNode As XElement, ByVal dataRootNode As XElement, ByVal defType As String, ByVal bWizard As Boolean)
        Dim strItem As String = String.Empty
        Dim uo As UnitOperationBase = Nothing
        Dim theType As Type

        AddInfoToBinaryFile("Reading " + defRootNode.Name.ToString(), True)
        RaiseProgressEvent(defRootNode.Name.ToString())

        FlarenetApplication.Instance.CurrentCase.GetUnitOps()

        theType = Assembly.GetExecutingAssembly().GetType(GetAllNodeTypes(bWizard)(defRootNode.Name.ToString()).FullName)

        For Each el As XElement In dataRootNode.Elements()

            strItem = XmlUtility.RetrieveValueFromDataNode(defRootNode, el, defType, "Name")

            ' Check to see if this item exists in the framework. This could be because of a preceding code that reads a UO
            ' and looks for connected UOs. For example, this could be done for pipes connected between separators, where the
            ' code reads the junction objects connected with the pipes. If we did not do the match here, many tags would get
            ' appended.
            ' If it does not exist, then create a new one

            If (String.IsNullOrEmpty(strItem)) Then
                ' Items without a Name are skipped. This flag is only ever set to True, so
                ' afterwards it tells whether any item in any block lacked a name.
                mSkippedInCompleteData = True
            Else
                ' Names are trimmed and compared case-insensitively, so an item that already
                ' exists is updated instead of duplicated. SingleOrDefault throws if more than one
                ' existing unit operation matches.
                uo = FlarenetApplication.Instance.CurrentCase.GetUnitOps.SingleOrDefault(Function(u) (String.Compare(u.Name.Trim, strItem.Trim, True) = 0))
                If uo Is Nothing Then
                    uo = FlarenetApplication.Instance.CurrentCase.UnitOpManager.CreateNewUnitOperationObject(theType, strItem)
                End If

                uo.SetXMLData(el, defRootNode, defType)

                ' we may need to read the stream info from different unit operations. This needs to be used to create
                ' all the junction objects and form the graph.
                If Not mDicStream.ContainsKey(uo.Name) Then
                    mDicStream.Add(uo.Name, uo.SetConnectionInfoData(defRootNode, el, defType))
                End If

                AddInfoToBinaryFile("Reading new item - " + uo.Name, False)
                RaiseItemEvent(uo.Name)
            End If
        Next
    End Sub
#End Region


#Region "Hooking Events for Progress Bar"

    Private Function GetCorrespondingDataElement(ByVal defNode As XElement) As XElement
        Dim rootNode As XElement = XElementExtension.GetXElement(Me.mDataDoc.DocumentElement)
        Dim strNodeName As String = XmlUtility.GetAttributeValue(defNode, Common.en_Attribute.ObjectName.ToString()).Trim()
        ' Blocks are matched on the def node's ObjectName attribute, trimmed and case-insensitive;
        ' if several data elements match, the first one wins.
        Return rootNode.Elements().Where(Function(el) (String.Compare(strNodeName, el.Name.ToString.Trim(), True)) = 0).FirstOrDefault
    End Function

    Private Sub HandlePreferences(ByVal defEl As XElement, ByVal dataRootNode As XElement, ByVal defType As String)
        AddInfoToBinaryFile("Reading Preferences", True)
        RaiseProgressEvent("Preferences")
        ' Only the first child node of the block is read. It must be an element, because CType of
        ' a text or comment node to XElement throws.
        FlarenetApplication.Instance.CurrentCase.Preferences.SetXMLData(CType(dataRootNode.FirstNode, XElement), defEl, defType)
        AddInfoToBinaryFile("Successfully read Preferences", False)
        RaiseItemEvent("Preferences")
    End Sub

#Region "Documentation"
    Private Sub HandleDocumentation(ByVal defEl As XElement, ByVal dataRootNdoe As XElement, ByVal defType As String)
        AddInfoToBinaryFile("Reading Documentation", True)
        RaiseProgressEvent("Documentation")
        FlarenetApplication.Instance.CurrentCase.DocumentationDescriptions.SetXMLData(CType(dataRootNdoe.FirstNode, XElement), defEl, defType)
        AddInfoToBinaryFile("Successfully read Documentation", False)
        RaiseItemEvent("Documentation")
    End Sub
#End Region

    Private Sub HandleComponent(ByVal defRootNode As XElement, ByVal dataRootNode As XElement, ByVal defType As String)
        Dim strItem As String = String.Empty
        Dim hypoComp As Component = Nothing

        AddInfoToBinaryFile("Reading " + defRootNode.Name.ToString, True)
        RaiseProgressEvent(defRootNode.Name.ToString)

        With FlarenetApplication.Instance.CurrentCase

            .CompManager.ClearImportCompMapping()

            For Each el As XElement In dataRootNode.Elements()
                strItem = XmlUtility.RetrieveValueFromDataNode(defRootNode, el, defType, "Name")

                If (String.IsNullOrEmpty(strItem)) Then
                    mSkippedInCompleteData = True
                Else
                    ' Check to see if this component has already been added.
                    hypoComp = .GetComponents.SingleOrDefault(Function(c) (String.Compare(c.Name.Trim, strItem.Trim, True) = 0))

                    If hypoComp Is Nothing Then
                        ' Create a new component and add it to the component container.
                        hypoComp = New Component()

                        ' The new component is added to the manager before its data is set, and
                        ' FixHypoIDandName runs only after SetXMLData has filled it.
                        .CompManager.AddComponent(FlarenetApplication.Instance.CurrentCase.PropertySource, hypoComp)
                        hypoComp.SetXMLData(el, defRootNode, defType)
                        hypoComp.FixHypoIDandName()
                    Else
                        ' The KIJ entries at this component's index are deleted before its data is
                        ' re-read, and AppendKIJs is called afterwards.
                        Dim index As Integer = .GetComponents.FindIndex(Function(c) (c.Name.Trim.ToUpper().Equals(hypoComp.Name.Trim.ToUpper())))
                        .CompManager.BIP.DeleteKIJs(index)
                        hypoComp.SetXMLData(el, defRootNode, defType)
                        hypoComp.FixHypoIDandName()
                        .CompManager.BIP.AppendKIJs()
                    End If

                    ' The mapping is recorded for both new and updated components; it was cleared
                    ' once at the start of the block.
                    .CompManager.AddImportCompMapping(hypoComp)
                    AddInfoToBinaryFile("Created new component - " + hypoComp.Name, False)
                    RaiseItemEvent(hypoComp.Name)
                End If
            Next

        End With
    End Sub

    Private Sub HandleBIPs(ByVal defRootNode As XElement, ByVal dataRootNode As XElement, ByVal defType As String)
        AddInfoToBinaryFile("Reading " + defRootNode.Name.ToString, True)
        RaiseProgressEvent(defRootNode.Name.ToString)

        Dim objBIP As BIP = FlarenetApplication.Instance.CurrentCase.GetBIP
        ' The KIJs are initialised before any BIP element is read. The trimmed component names, in
        ' current order, are handed to every SetXMLData call.
        objBIP.InitKIJs()
        Dim listCompName As New List(Of String)
        For Each aComp As Component In FlarenetApplication.Instance.GetComponents()
            listCompName.Add(aComp.Name.Trim())
        Next
        Dim param(0) As Object
        param(0) = listCompName
        For Each el As XElement In dataRootNode.Elements()
            objBIP.SetXMLData(el, defRootNode, defType, param)
        Next

        RaiseProgressEvent(defRootNode.Name.ToString)
        AddInfoToBinaryFile("Successfully read Binary Interaction Parameters", False)

    End Sub

    Private Sub HandleScenario(ByVal defRootNode As XElement, ByVal dataRootNode As XElement, ByVal defType As String)
        Dim strItem As String = String.Empty
        Dim objScenario As Scenario = Nothing

        Dim element As String = String.Empty
        element = defRootNode.Name.ToString
        AddInfoToBinaryFile("Reading " + element, True)
        RaiseProgressEvent(element)

        For Each el As XElement In dataRootNode.Elements()
            strItem = XmlUtility.RetrieveValueFromDataNode(defRootNode, el, defType, "Name")
            If (String.IsNullOrEmpty(strItem)) Then
                mSkippedInCompleteData = True
            Else
                objScenario = FlarenetApplication.Instance.CurrentCase.GetScenarios.SingleOrDefault(Function(s) (String.Compare(s.Name.Trim, strItem.Trim, True) = 0))

                If objScenario Is Nothing Then
                    objScenario = FlarenetApplication.Instance.CurrentCase.ScenManager.CreateScenario(strItem, False)
                    FlarenetApplication.Instance.CurrentCase.ScenManager.AddScenario(objScenario)
                End If

                objScenario.SetXMLData(el, defRootNode, defType)
                AddInfoToBinaryFile("Reading new item - " + objScenario.Name, False)
                RaiseItemEvent(objScenario.Name)
            End If
        Next

    End Sub
#Region "Solver Options - Import"
    Private Sub HandleCurrentSolver(ByVal defEl As XElement, ByVal dataRootNode As XElement, ByVal defType As String)
        AddInfoToBinaryFile("Reading Solver Options", True)
        RaiseProgressEvent("Solver Options")
        FlarenetApplication.Instance.CurrentCase.GetCurrentSolver.SetXMLData(CType(dataRootNode.FirstNode, XElement), defEl, defType)
        AddInfoToBinaryFile("Successfully read Solver Options", False)
        RaiseItemEvent("Solver Options")
    End Sub

#End Region

    'Directly used pipes connected with components rather than junction objects.
    Private Sub PopulateConnectionDictionary()
        Dim uo As UnitOperationBase = Nothing
        Dim downStreamUO As UnitOperationBase = Nothing
        Dim value As String = String.Empty

        Dim list As List(Of UnitOperationBase) = FlarenetApplication.Instance.CurrentCase.GetUnitOps
        ' Write the info in the mdicstream in the various connector objects
        Dim element As KeyValuePair(Of String, Dictionary(Of ConnectionPosition, String))
        If mDicStream.Count <> 0 Then
            For Each element In mDicStream
                ' This match is exact and case-sensitive, unlike the trimmed, case-insensitive
                ' match used when the items were read, so the key must equal uo.Name as stored.
                uo = list.Find(Function(obj) (obj.Name = element.Key))

                If uo IsNot Nothing Then
                    ' the format of the value should be <position><,><UO>. First
                    ' get the connector object from the node

                    ' Loop through the entire dictionary to get both data items
                    For Each key As ConnectionPosition In element.Value.Keys
                        value = element.Value(key)

                        ' Get the connector object from the node information
                        downStreamUO = list.Find(Function(obj) (obj.Name = value.Split(","c)(1)))       'find method returns the first object who has the same name

                        If downStreamUO IsNot Nothing Then
                            ' The stored value has the form "<position>,<UO name>". For example,
                            ' "2,P-101" links this key to P-101 at ConnectionPosition 2. Every
                            ' value must contain a comma and start with an integer, or Split(1) or
                            ' Integer.Parse throws.
                            Dim indexOfDownStreamObj As Integer = Integer.Parse(value.Split(","c)(0))
                            ' The existing links at both ends are removed first, so that importing
                            ' into a case that already holds these operations replaces their
                            ' connections rather than adding to them.
                            uo.RemoveConnectionAt(key)
                            downStreamUO.RemoveConnectionAt(CType(indexOfDownStreamObj, ConnectionPosition))
                            uo.AddConnection(key, New ConnectionInfo(CType(indexOfDownStreamObj, ConnectionPosition), downStreamUO))
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    Private Sub SetCurrentScenario()
        ' Make sure the case has at least one scenario
        If FlarenetApplication.Instance.CurrentCase.ScenManager.Scenarios.Count = 0 Then
            ' Created with no name when the case has no scenario, so there is always at least one.
            Dim newScenario As Scenario = FlarenetApplication.Instance.CurrentCase.ScenManager.CreateScenario(Nothing, False)
            FlarenetApplication.Instance.CurrentCase.ScenManager.AddScenario(newScenario)
        End If

        ' Make sure a current scenario is set
        If FlarenetApplication.Instance.CurrentCase.CurrentScenario Is Nothing Then
            ' When no current scenario is set, the first scenario in the list is used.
            FlarenetApplication.Instance.CurrentCase.CurrentScenario = FlarenetApplication.Instance.CurrentCase.GetScenarios()(0)
        End If
    End Sub

    Private Function GetUnitOperationObject(ByVal atype As Type, ByVal strName As String) As UnitOperationBase
        If atype.Equals(GetType(Pipe)) Then
            ' A Pipe starts a new fitting list, which HandleFitting then fills and copies into
            ' that pipe.
            mListFitting = New List(Of Fitting)
        End If

        Return objFactory.CreateUO(atype, strName)
    End Function

#Region ""

    ''' ---------------------------------------------------------------------------------------------
    ''' <summary>
    ''' This function returns a string corresponding to the child node of the defxml file. In the
    ''' data file, for sure there are children data nodes. But they are given in the defxml as
    ''' attribute of the parent node. They are data specific categories.
    ''' </summary>
    ''' <param name="defFatherNode"></param>
    ''' <param name="ChildNode"></param>
    ''' <param name="strNameID"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Only valid for EXCEL implementations
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------------------
    Private Function GetNameID(ByVal defFatherNode As XmlNode, ByVal ChildNode As XmlNode, ByVal strNameID As String) As String
        Dim strOffset As String = String.Empty
        ' First, go through the defxml and try to find the offset value (which will be the same as the name)
        For Each defNode As XmlNode In defFatherNode
            If defNode.Name.Equals(strNameID) Then
                strOffset = GetOffsetAttribute(defNode)
                Exit For
            End If
        Next
        ' Now use the offset values to get the data items from the grand child node values. Since
        ' the framework code calls the ObjectName of the object name and does the correspondence
        ' match, we will just return the grand child node in this function

        If (String.IsNullOrEmpty(strOffset) = False) Then
            For Each dataChildNode As XmlNode In ChildNode.ChildNodes
                If Me.NodeNameEqualOffset(dataChildNode.Name, strOffset) Then
                    strOffset = GetValueAttribute(dataChildNode)
                End If
            Next
        End If

        Return strOffset
    End Function
#End Region

    Private Sub AddUOToList(ByVal uo As UnitOperationBase, ByVal strUpstream As String, ByVal strDownstream As String, ByVal strBranchstream As String)
        Dim dic As New Dictionary(Of ConnectionPosition, String)
        If Not String.IsNullOrEmpty(strUpstream) Then
            dic.Add(ConnectionPosition.AtStartPoint, strUpstream)
        End If
        If Not String.IsNullOrEmpty(strDownstream) Then
            dic.Add(ConnectionPosition.AtEndPoint, strDownstream)
        End If
        If Not String.IsNullOrEmpty(strBranchstream) Then
            dic.Add(ConnectionPosition.AtBranch, strBranchstream)
        End If

        ' As with imported items, only the first connection set for a unit operation name is kept.
        ' Empty stream strings are not stored.
        If Not mDicStream.ContainsKey(uo.Name) Then
            mDicStream.Add(uo.Name, dic)
        End If
    End Sub

    Private Sub HandlePFDLayout(ByVal defChildNode As XmlNode, ByVal defGrandsonNode As XmlNode, ByVal ChildNode As XmlNode, ByVal uo As UnitOperationBase)

        ' In the contained form, the offset attributes of the def node name data children of this
        ' item directly, and only the first match is applied.
        If Me.IsContained(defChildNode) Then
            ' if contained by Unit object, the offset attributes in the defnode can be data values

            For Each dataNode As XmlNode In ChildNode

                ' This will check all the offset attributes (GetOffsetAttribute(defGrandsonNode) with the value of the whole node (dataNode.Name)
                If Me.NodeNameEqualOffset(dataNode.Name, GetOffsetAttribute(defGrandsonNode)) Then

                    ' If equal, then fill the parameters into the unit operation object
                    TransferPFDLayoutToObject(defGrandsonNode, GetAttribute(dataNode, Common.en_Attribute.Value.ToString), uo)
                    Exit For
                End If
            Next
        Else
            ' Now, check to see if it is a list box of items, for example TON units in the parent node must
            ' exist in the list box. The name will be the value, and then have to go and check for which
            ' TON unit in the list box has the requisite values
            If defGrandsonNode.Name.Equals("ItemName") Then
                ' There can be more than 1 such child node, for example in Pipes, there can be many
                ' extremities. The offset attribute can only match with one of those values

                Dim dataNodeList As XmlNodeList = Me.GetGrandChildNodes(defGrandsonNode)

                For Each dataNode As XmlNode In dataNodeList

                    ' Check if the Value of the data node is equal to the name of the unit operation object
                    If GetValueAttribute(dataNode).Equals(uo.Name) Then

                        ' then the parent data node must have the same offset values
                        ' Go through all the grandchildren of the father data node
                        For Each ChildNodeDataGrandSon As XmlNode In dataNode.ParentNode.ChildNodes

                            ' Now the child node of the data node must have an offset value equal to
                            ' either the value or the name of the firstchild node (Extremity0, for example)
                            For Each defGrandsonNode In defGrandsonNode.ParentNode.ChildNodes
                                If NodeNameEqualOffset(ChildNodeDataGrandSon.Name, GetOffsetAttribute(defGrandsonNode)) Then
                                    TransferPFDLayoutToObject(defGrandsonNode, GetValueAttribute(ChildNodeDataGrandSon), uo)
                                    Exit For     ' Out of 2nd inner loop
                                End If
                            Next
                        Next
                    End If
                Next
            End If
        End If

    End Sub

    Private Sub HandleFitting(ByVal defChildNode As XmlNode, ByVal defGrandsonNode As XmlNode, ByVal ChildNode As XmlNode, ByVal uo As UnitOperationBase)
        Dim fit As Fitting
        Dim strFNumber As String
        If Me.IsContained(defChildNode) Then

            fit = Nothing
            strFNumber = GetNameID(defChildNode, ChildNode, "ItemName")

            For Each dataNode As XmlNode In ChildNode
                GetValueAttribute(dataNode)

                ' A data child whose name equals the fitting's name ID starts a new Fitting. The
                ' loop then stops at the first child matching this property's offset, so each call
                ' imports one property into the latest fitting.
                If dataNode.Name.Equals(strFNumber) Then
                    fit = New Fitting
                    mListFitting.Add(fit)
                End If

                If (Not fit Is Nothing AndAlso dataNode.Name.Equals(GetOffsetAttribute(defGrandsonNode))) Then
                    fit.ImportProperty(defGrandsonNode.Name, GetValueAttribute(dataNode))
                    Exit For
                End If
            Next
        Else
            ' Get the list box of items
            If defGrandsonNode.Name.Equals("ItemName") Then

                Dim dataNodeList As XmlNodeList = Me.GetGrandChildNodes(defGrandsonNode)

                For Each dataNode As XmlNode In dataNodeList

                    ' Check if the Value of the data node is equal to the name of the unit operation object
                    If GetValueAttribute(dataNode).Equals(uo.Name) Then

                        ' then the parent data node must have the same offset values
                        ' Go through all the grandchildren of the father data node
                        Dim fit2 As New Fitting
                        For Each ChildNodeDataGrandSon As XmlNode In dataNode.ParentNode.ChildNodes
                            ' each fitting object in the list box will be checked with the defnode,
                            ' the attributes may be the same for all objects and it will create a fitting
                            ' object for each
                            fit2.ImportProperty(defGrandsonNode.Name, GetValueAttribute(ChildNodeDataGrandSon))
                        Next
                        mListFitting.Add(fit2)
                    End If
                Next
            End If
        End If

        ' mListFitting keeps growing until GetUnitOperationObject replaces it. Every fitting
        ' collected so far is written to the pipe by index, from 0 to Count - 1, so uo must be a
        ' Pipe.
        If Not (mListFitting Is Nothing OrElse mListFitting.Count <= 0) Then
            Dim pipeObj As Pipe = CType(uo, Pipe)
            Dim i As Integer

            For i = 0 To mListFitting.Count - 1
                pipeObj.Fittings(i) = mListFitting(i)
            Next
        End If
    End Sub

    Private Sub TransferPFDLayoutToObject(ByVal node As XmlNode, ByVal strValue As String, ByVal uo As UnitOperationBase)
        ' Both ExtendedProperties entries are read as PointF and written back below, so a call
        ' that sets only X keeps the stored Y, and the label position is kept as well.
        Dim pointPosition As PointF = CType(uo.ExtendedProperties("Position"), PointF)
        Dim pointLabelPosition As PointF = CType(uo.ExtendedProperties("LabelPosition"), PointF)
        If node.Name.Equals("XPosition") Then
            ' The string is converted with the Visual Basic conversion rules, which use the
            ' current culture.
            pointPosition.X = CType(strValue, Single)
        ElseIf node.Name.Equals("YPosition") Then
            pointPosition.Y = CType(strValue, Single)
        ElseIf node.Name.Equals("LabelXPosition") Then
            pointLabelPosition.X = CType(strValue, Single)
        ElseIf node.Name.Equals("LabelYPosition") Then
            pointLabelPosition.Y = CType(strValue, Single)
        ElseIf node.Name.Equals("RotationFlipType") Then
            ' RotationFlipType is stored as an integer in the data and kept as a RotateFlipType
            ' value.
            uo.ExtendedProperties(node.Name) = CType(CType(strValue, Integer), RotateFlipType)
        End If
        ' PointF is a structure, so the X/Y changes above were made to local copies; both points
        ' must be written back on every call or the new coordinate is lost.
        uo.ExtendedProperties("Position") = pointPosition
        uo.ExtendedProperties("LabelPosition") = pointLabelPosition
    End Sub

    Private Function GetParentNodes(ByVal defxmlnode As XmlNode) As XmlElement
        Dim strNamePath As String = Me.GetObjectNameAttribute(defxmlnode)

        Dim node As XmlElement = Me.GetNodeThroughPath(strNamePath)

        Return node
    End Function

#End Region

End Class
