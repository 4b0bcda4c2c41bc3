Option Explicit On
Imports System.Xml
Imports System.Xml.XPath
Imports DataServices

Public Class ImportAccess
    Inherits Import
    'for accessing the Access Database
    Public mDataSet As DataSet
    Private m_Cat As ADOX.Catalog
    Private m_Conn As ADODB.Connection
    Private m_DBSchemaElement As XElement = Nothing

    Public Overrides Sub LoadDataToFramework(ByVal bWizard As Boolean)
        Dim itemList As List(Of String) = GetItemNames
        mDataSet = ExportImportAccess.GetDataSetFromAccess(FileName, itemList)

        ' First, convert the data to an XML document which will contain the
        ' data to import and additional information (contained in the Offset Attribute for each node)
        ' to import the data from the XML document to the framework.
        ' ------------------------------------------------------------------
        GetDataAsXMLDocument()
        LoadXMLDataToFramework(bWizard, "acess")
        ' The connection exists only if the 64-bit schema path ran. Any connection still held is
        ' closed once the data has been loaded into the model.
        If Me.m_Conn IsNot Nothing Then
            m_Conn.Close()
            m_Conn = Nothing
        End If
    End Sub

#Region "new code with ADOX catalog collection"
    Public Overrides Function GetItemNames() As List(Of String)
        Dim lstItems As New List(Of String)
        ' The schema is read from the file once and cached. Later calls reuse it.
        If m_DBSchemaElement Is Nothing Then
            LoadDBSchema(FileName)
        End If
        For Each element As XElement In m_DBSchemaElement.Elements
            Dim attributeValue = element.Attribute("Name").Value
            ' These tables are excluded from the list, so their rows are never read from the
            ' database.
            If String.Compare(attributeValue, "Results", True) = 0 Then Continue For
            If String.Compare(attributeValue, "Phase", True) = 0 Then Continue For
            If String.Compare(attributeValue, "CompResults", True) = 0 Then Continue For
            lstItems.Add(attributeValue)
        Next
        Return lstItems
    End Function
    Private Sub LoadDBSchema(ByVal strDatabaseFile As String)
        ' The 32-bit path reads the schema through a COM object created by ProgID. The 64-bit path
        ' opens the database directly through ADOX.
        If Not XmlUtility.Is64bitDataAccess Then
            LoadDBSchema32(strDatabaseFile)
        Else
            LoadDBSchema64(strDatabaseFile)
        End If
    End Sub
    Private Sub LoadDBSchema32(ByVal strDatabaseFile As String)
        Dim strXML As String
        Try
            ' The Finally block is empty, so any failure creating or calling the COM object
            ' propagates to the caller.
            Dim prog As Object = CreateObject(Access32ProgID())
            strXML = CStr(prog.GetDBSchema(strDatabaseFile))
        Finally
        End Try
        m_DBSchemaElement = XElement.Parse(strXML)
    End Sub
    Private Sub LoadDBSchema64(ByVal strDatabaseFile As String)
        Try
            m_DBSchemaElement = XElement.Parse(GetDBSchema(strDatabaseFile))
        Finally
            If m_Conn IsNot Nothing Then m_Conn.Close()
            m_Conn = Nothing
            m_Cat = Nothing
        End Try
    End Sub
    Public Function GetDBSchema(strDataBaseFile) As String
        Dim lstItems As New List(Of String)
        Dim cat As ADOX.Catalog = GetCatalog(strDataBaseFile)

        Dim dbSchema As New XElement("DBSchema", New XAttribute("DatabaseName", strDataBaseFile))
        For Each Tab As ADOX.Table In cat.Tables
            Dim element As XElement = Nothing
            Dim colElement As XElement = Nothing
            ' The comparison is case-insensitive. Only ADOX entries of type "TABLE" are listed, so
            ' system tables and views are left out.
            If String.Compare(Tab.Type, "table", True) = 0 Then
                element = New XElement("Table", New XAttribute("Name", Tab.Name), New XAttribute("Type", "UserTable"))
                For Each Col As ADOX.Column In Tab.Columns
                    colElement = New XElement("Column", New XAttribute("Name", Col.Name))
                    If colElement IsNot Nothing Then
                        element.Add(colElement)
                    End If
                Next
            End If
            If element IsNot Nothing Then
                dbSchema.Add(element)
            End If
        Next
        Return dbSchema.ToString
    End Function

    Protected Overrides Function NodeNameEqualOffset(ByVal strNodeName As String, ByVal strOffset As String) As Boolean
        ' Offsets are matched after trimming surrounding spaces, and the match is case-sensitive.
        Return strNodeName.Trim.Equals(strOffset.Trim)
    End Function
    Protected Overrides Function GetChildNodes(ByVal defxmlNode As System.Xml.XmlNode) As System.Xml.XmlNodeList
        ' Rows of a table are found by the path "<object name>/Row" in the data document.
        Dim xPath As String = GetObjectNameAttribute(CType(defxmlNode, XmlElement)) + "/Row"
        Return GetNodesThroughPath(xPath)
    End Function
    Protected Overrides Function GetGrandChildNode(ByVal defxmlnode As System.Xml.XmlNode) As System.Xml.XmlNode
        'Get the offset of the parent node first ,then get the offset of child node and changed to "/"
        'then form the path
        Dim xPath As String = GetObjectNameAttribute(CType(defxmlnode.ParentNode, XmlElement)) + "/Row/" + GetOffsetAttribute(CType(defxmlnode, XmlElement))
        Return GetNodeThroughPath(xPath)
    End Function
    Protected Overrides Function GetGrandChildNodes(ByVal defxmlnode As System.Xml.XmlNode) As System.Xml.XmlNodeList
        'Get the offset of the parent node first ,then get the offset of child node and changed to "/"
        'then form the path
        Dim xPath As String = GetObjectNameAttribute(CType(defxmlnode.ParentNode, XmlElement)) + "/Row/" + GetOffsetAttribute(CType(defxmlnode, XmlElement))
        Return GetNodesThroughPath(xPath)
    End Function

    Protected Overrides Sub GetDataAsXMLDocument()
        Dim NewNode As XmlElement
        Dim RowNode As XmlElement
        'get the root of the empty lookalike XML data doc
        Dim Root As XmlElement = CreateDocument()

        'go thru the dataset and create the XML nodes and child nodes
        '  and the attribute values for export to the Framework
        '------------------------------------------------------------
        If Me.mDataSet Is Nothing Then Return
        If mDataSet.Tables.Count = 0 Then Return
        For Each t As DataTable In mDataSet.Tables
            ' Tables with no matching definition node are dropped from the data document. Results
            ' always maps to nothing.
            If GetCorrectDefNode(t.TableName) Is Nothing Then
                Continue For
            End If
            NewNode = mDataDoc.CreateElement(t.TableName)
            Root.AppendChild(NewNode)
            For Each Row As DataRow In t.Rows
                RowNode = mDataDoc.CreateElement("Row")

                NewNode.AppendChild(RowNode)
                For i As Integer = 0 To t.Columns.Count - 1
                    Dim iNode As XmlElement = (mDataDoc.CreateElement(t.Columns(i).ColumnName))
                    RowNode.AppendChild(iNode)

                    ' For Curves and Points, null cells get no element at all, so later lookups by
                    ' offset find nothing and leave the default values. In other tables
                    ' DBNull.ToString writes an empty value.
                    If NewNode.Name.Equals("Curves") Or NewNode.Name.Equals("Points") Then
                        If Row(i) Is DBNull.Value Then
                            RowNode.RemoveChild(iNode)
                        Else
                            SetValueAttribute(iNode, Row(i).ToString)
                        End If
                    Else
                        SetValueAttribute(iNode, Row(i).ToString)
                    End If

                Next
            Next
        Next
    End Sub
#End Region

#Region "Create Schema Function used in export"
    Protected Overloads Overrides Sub WriteFractionChildElements(ByVal strName As String, ByVal fathernode As System.Xml.XmlElement, ByVal type As System.Type, Optional ByVal p As Reflection.PropertyInfo = Nothing)
        Dim subNode As XmlElement
        subNode = AppendNewNode(fathernode, strName)
        'Set Appropriate Attributes For Child Element
        '------------------------------------------------
        MyBase.WriteChildElementAttributes(strName, subNode, type)
        ' "?" separates the fraction name from its parent table name in the offset.
        SetOffsetAttribute(subNode, strName + "?" + fathernode.Name)

        'adds any length attribute necessary for the type of this child
        SetTypeAndLengthAttributes(type, subNode)
    End Sub
    Protected Overloads Overrides Sub WriteCurveChildElements(ByVal strName As String, ByVal fathernode As System.Xml.XmlElement, ByVal type As System.Type, Optional ByVal p As Reflection.PropertyInfo = Nothing)
        Dim subNode As XmlElement
        subNode = AppendNewNode(fathernode, strName)
        'Set Appropriate Attributes For Child Element
        '------------------------------------------------
        MyBase.WriteChildElementAttributes(strName, subNode, type)
        ' "%" separates the curve property name from its parent table name. The import side splits
        ' on this character.
        SetOffsetAttribute(subNode, strName + "%" + fathernode.Name)

        'adds any length attribute necessary for the type of this child
        SetTypeAndLengthAttributes(type, subNode)
    End Sub

    Protected Overloads Overrides Sub WriteCurvePtChildElements(ByVal strName As String, ByVal fathernode As System.Xml.XmlElement, ByVal type As System.Type, Optional ByVal p As Reflection.PropertyInfo = Nothing)
        ' Only MassFlow and PresDrop get the nested point offset. Any other point property is
        ' written as an ordinary child element.
        If strName.Equals("MassFlow") Or strName.Equals("PresDrop") Then
            Dim subNode As XmlElement
            subNode = AppendNewNode(fathernode, strName)
            'Set Appropriate Attributes For Child Element
            '------------------------------------------------
            MyBase.WriteChildElementAttributes(strName, subNode, type)
            ' Point offsets carry both ancestors. For example, "MassFlow" under "Points" under
            ' "Curves" becomes "MassFlow%Curves_%Points".
            SetOffsetAttribute(subNode, strName + "%" + fathernode.ParentNode.Name + "_%" + fathernode.Name)

            'adds any length attribute necessary for the type of this child
            SetTypeAndLengthAttributes(type, subNode)
        Else
            WriteChildElements(strName, fathernode, type, p)
        End If
    End Sub
    Protected Overloads Overrides Sub WriteChildElementAttributes(ByVal strName As String, ByVal node As System.Xml.XmlElement, Optional ByVal type As System.Type = Nothing, Optional ByVal p As Reflection.PropertyInfo = Nothing)
        MyBase.WriteChildElementAttributes(strName, node)
        ' For plain child elements, the offset is the element name itself.
        SetOffsetAttribute(node, strName)
    End Sub

#Region "common funtions for Export/Import"
    Protected Overrides Sub WriteLoopingElements(ByVal pi() As Reflection.PropertyInfo, ByVal oldp As Reflection.PropertyInfo, ByVal node As System.Xml.XmlElement, ByVal bContained As Boolean)
        For Each p As Reflection.PropertyInfo In pi
            ' Properties marked Excluded are not written.
            If Attribute.IsDefined(p, GetType(ExcludedAttribute)) Then Continue For
            WriteElements(p, oldp, node)
        Next
    End Sub

#End Region
#End Region

#Region "Validate Data Structure Function used in import"

#Region "Used by ValidateCurve subroutine"
    '---------------------------------------------------------------------------
    'In import in case of c_CurveContained is true (schema nests 
    'CurvePtHelper node directly under the Curve node within which it occurs.)
    'Indeed the very existence of the CurvePoint node under the XML node for
    'Curve Imply that c_CurveContained is true
    'Sub Arguments
    'ChildNode - The data node of the flare tip
    'defCurveNode - The Curve node from the schema
    'uo - The flare tip whose Curves collection is rebuilt
    'Note that unlike the Export function the PopulateCurvePt functions are driven from
    'the defCurvePoint node.  The subroutine iterates through the dataddoc to 
    'find the matching node in the dataddoc....
    Protected Overrides Sub HandleCurveContained(ChildNode As XmlNode, ByVal defCurveNode As System.Xml.XmlNode, ByVal uo As UnitOperationBase, ByVal pointsContained As Boolean)
        Dim tip As FlareTip = CType(uo, FlareTip)
        Dim strCurveName As String = String.Empty
        Dim value As String = String.Empty
        ' JDw is declared outside the curve loop and passed ByRef. If a row has no CurveNumPoints
        ' column, the next curve reuses the previous count. A count of zero gives a curve with no
        ' points.
        Dim JDw As Integer = XmlUtility.c_ZeroInt
        Dim strOffset As String = String.Empty


        'CLEAR THE CURVES COLLECTION
        tip.Curves.Clear()

        '2.get the CurvePt element 
        Dim defCurvePtNode As XmlNode = GetCurvePtNode(defCurveNode)


        'iterate through the desired DataDoc branch....
        'go to the XELEMENT of defDoc and find the correct node to get the offset
        strOffset = FindOffsetFromNodeName("TipName", defCurveNode)
        ' The TipName offset must contain "%". Only the part before it is kept as the prefix
        ' shared by every curve column in the row. Without a "%", IndexOf returns -1 and Substring
        ' throws.
        strOffset = strOffset.Substring(0, strOffset.IndexOf("%"))
        For Each p As XmlNode In ChildNode

            '3. GET Name of Curve and Assign Value of Prop to Curve Name
            '---------------------------------------------------------------
            If p.Name.StartsWith(strOffset) Then
                value = GetValueAttribute(CType(p, System.Xml.XmlElement))

                'all curvenames are TipName followed by the curve number
                'trimstart trims any leading n characters passed in array...
                strCurveName = p.Name.TrimStart(strOffset.ToCharArray)
                ' Columns whose remainder is not numeric are skipped, such as the TipName column
                ' itself. Only numbered columns start a curve.
                If IsNumeric(strCurveName) Then
                    Dim cv As DpCurve = New DpCurve(tip)
                    ' Each curve starts with an empty Points collection, whatever the constructor
                    ' put there. This way only imported points remain.
                    cv.Points.Clear()
                    ' The curve number comes from the column name, not from a running count. Both
                    ' indexes must be set before the ParseOffset calls made for this curve.
                    Me.m_IndexCurve = CInt(strCurveName)
                    Me.m_IndexCurvePt = 0

                    '5. get the total # of points for the curve
                    '-------------------------------------------
                    SetMolWtCurveNumPointsToCurve(ChildNode, defCurveNode, JDw, cv)

                    '6.get the Points under this Curve and update them
                    '-------------------------------------------------
                    If pointsContained Then
                        PopulateCurvePtContained(ChildNode, defCurvePtNode, JDw, cv)
                    Else
                        PopulateCurvePtNotContained(defCurveNode, JDw, cv)
                    End If

                    '7. add it to the tip's collection
                    tip.Curves.Add(cv)

                End If

            End If

        Next
    End Sub
    'In import in case of c_CurveContained is false (schema nests 
    'CurvePtHelper node indirectly under the Curve node within which it occurs.)
    'Note that unlike the Export Function the Populate functions are driven from
    'the defCurvePt node not from the configured node....
    'Sub Arguments
    'defCurveNode - The Curve node from the schema
    'uo - The flare tip on which to add the Curves

    Protected Overrides Sub HandleCurveNotContained(ByVal defCurveNode As System.Xml.XmlNode, ByVal uo As UnitOperationBase, ByVal pointsContained As Boolean)
        Dim tip As FlareTip = CType(uo, FlareTip)

        Dim strCurveName As String = String.Empty
        'make sure the XML data doc contains similar data or nothing to update 
        Dim JDw As Integer = XmlUtility.c_ZeroInt
        Dim xmlNodeDefChildlist As XmlNodeList
        Dim strCurveOffset As String = String.Empty

        '1.get the CurvePtHelper element 
        Dim defCurvePtNode As XmlNode = GetCurvePtNode(defCurveNode)


        'HERE I HAVE ALREADY FOUND THE FATHER NODE AS THE CURVE
        'get all the child nodes that need to be checked
        xmlNodeDefChildlist = GetChildNodes(defCurveNode)

        For Each xmlNode As XmlNode In xmlNodeDefChildlist
            'A Few Children at children nodes... Row is one of them....
            '----------------------------------------------------
            If xmlNode.HasChildNodes Then
                strCurveOffset = FindOffsetFromNodeName("TipName", defCurveNode)

                ' The curve index is not reset in this method, so it keeps counting from whatever
                ' value it held before. Each row with child nodes advances it by one.
                Me.m_IndexCurve += 1
                Me.m_IndexCurvePt = 0
                '4. Select the Curve node to be modified
                '-----------------------------------------
                ParseOffset(strCurveOffset)

                If Not String.IsNullOrEmpty(strCurveOffset) Then
                    For Each Curvenode As XmlNode In xmlNode.ChildNodes
                        If Curvenode.Name.Equals(strCurveOffset) Then

                            'create the new Curve
                            Dim value As String = GetValueAttribute(CType(Curvenode, System.Xml.XmlElement))
                            Dim cv As DpCurve = New DpCurve(tip)

                            cv.Points.Clear()

                            '5. get the total # of points for the curve
                            '-------------------------------------------
                            SetMolWtCurveNumPointsToCurve(xmlNode, defCurveNode, JDw, cv)


                            '6.get the Points under this Curve and update them
                            '-------------------------------------------------
                            If pointsContained Then
                                PopulateCurvePtContained(xmlNode, defCurvePtNode, JDw, cv)
                            Else
                                PopulateCurvePtNotContained(defCurveNode, JDw, cv)
                            End If


                            '7. add it to the tip's collection
                            tip.Curves.Add(cv)

                            'break out of the inner loop...
                            Exit For
                        End If

                    Next
                End If
            End If
        Next
    End Sub
    Private Function GetCurvePtNode(ByVal defCurveNode As XmlNode) As XmlNode
        ' The first child that has its own children is taken as the point definition. This returns
        ' Nothing when the curve definition has none.
        For Each oDefChildNode As XmlNode In defCurveNode
            If oDefChildNode.HasChildNodes Then
                Return oDefChildNode
            End If
        Next
        Return Nothing
    End Function
    Private Function FindOffsetFromNodeName(ByVal strNodeName As String, ByVal defFatherNode As XmlNode) As String
        For Each oDefChildNode As XmlNode In defFatherNode
            ' Node names are compared case-insensitively. An empty result tells callers that the
            ' column is absent, and they skip it.
            If String.Compare(strNodeName, oDefChildNode.Name, True) = 0 Then
                Return GetOffsetAttribute(CType(oDefChildNode, System.Xml.XmlElement))
            End If
        Next
        Return String.Empty
    End Function
    Private Sub PopulateCurvePtContained(ByVal childNode As XmlNode, ByVal defCurvePtNode As System.Xml.XmlNode, ByVal iCurveNumPoints As Integer, ByRef curve As DpCurve)

        Dim strOffset As String = String.Empty

        ' One point is built for each index from 1 to the count. The index must be set before each
        ' ParseOffset call.
        For iCurvePtIndex As Integer = 1 To iCurveNumPoints

            Dim cvPt As New DpCurvePt(curve)

            strOffset = FindOffsetFromNodeName("MassFlow", defCurvePtNode)
            m_indexCurvePt = iCurvePtIndex

            ParseOffset(strOffset)
            If Not String.IsNullOrEmpty(strOffset) Then
                SetMassFlowAndPresDropToCurvePt(childNode, strOffset, cvPt.MassFlow.Value)
            End If

            strOffset = FindOffsetFromNodeName("PresDrop", defCurvePtNode)
            m_indexCurvePt = iCurvePtIndex
            ParseOffset(strOffset)

            If Not String.IsNullOrEmpty(strOffset) Then
                SetMassFlowAndPresDropToCurvePt(childNode, strOffset, cvPt.PresDrop.Value)
            End If
            'add the new curve point to the Points collection of the Curve
            curve.Points.Add(cvPt)
        Next
    End Sub
    Private Sub SetMassFlowAndPresDropToCurvePt(ByVal ChildNode As XmlNode, ByVal strOffset As String, ByRef value As Double)
        For Each p As XmlNode In ChildNode
            If p.Name.Equals(strOffset) Then
                ' Value is passed ByRef, so the parsed number lands on the curve point. If no node
                ' matches, the value stays unchanged. CDbl throws on an empty or non-numeric
                ' value.
                value = CDbl(GetValueAttribute(CType(p, System.Xml.XmlElement)))
                Exit For
            End If
        Next
    End Sub
    Private Sub PopulateCurvePtNotContained(ByVal defChildNode As System.Xml.XmlNode, ByVal iCurveNumPoints As Integer, ByRef curve As DpCurve)
        Dim ValuedataDoc As String = String.Empty
        Dim strOffset As String = String.Empty
        Dim defChildNodeList As XmlNodeList
        For Each oDefChildNode As XmlNode In defChildNode.ChildNodes
            If oDefChildNode.HasChildNodes Then
                defChildNodeList = GetChildNodes(oDefChildNode)
                For Each ChildNode As XmlNode In defChildNodeList
                    ' For every row of the points table, the loop runs once for each point index.
                    ' Each pass adds at most one point.
                    For iCurvePtIndex As Integer = 1 To iCurveNumPoints
                        'GET Attribute Values for the Child Node...get the value 
                        '-----------------------------------------------------------
                        m_indexCurvePt = iCurvePtIndex
                        strOffset = FindOffsetFromNodeName("MolWt", oDefChildNode)
                        ParseOffset(strOffset)
                        For Each child As XmlNode In ChildNode
                            If child.Name.Equals(strOffset) Then
                                ValuedataDoc = GetValueAttribute(CType(child, System.Xml.XmlElement))

                                ' Only rows whose MolWt exactly equals the curve's MolWt add
                                ' points. The comparison is an exact Double compare, so values
                                ' that differ only by rounding never match. CDbl throws if the
                                ' cell is empty.
                                If Not curve.MolWt = CDbl(ValuedataDoc) Then
                                    Exit For
                                End If
                                Dim cvPt As New DpCurvePt(curve)
                                strOffset = FindOffsetFromNodeName("MassFlow", oDefChildNode)
                                ParseOffset(strOffset)
                                If Not String.IsNullOrEmpty(strOffset) Then
                                    SetMassFlowAndPresDropToCurvePt(ChildNode, strOffset, cvPt.MassFlow.Value)
                                End If

                                strOffset = FindOffsetFromNodeName("PresDrop", oDefChildNode)
                                ParseOffset(strOffset)
                                If Not String.IsNullOrEmpty(strOffset) Then
                                    SetMassFlowAndPresDropToCurvePt(ChildNode, strOffset, cvPt.PresDrop.Value)
                                End If
                                'add the new curve point to the Points collection of the Curve
                                curve.Points.Add(cvPt)
                                Exit For
                            End If
                        Next
                    Next
                Next
            End If
        Next
    End Sub
    Private Sub SetMolWtCurveNumPointsToCurve(ByVal ChildNode As XmlNode, ByVal defCurveNode As XmlNode, ByRef iCurveNumPoints As Integer, ByRef curve As DpCurve)
        'get val directly from ChildNode values
        Dim strOffset As String = String.Empty
        Dim value As String = String.Empty

        'get the MolWt of the curve from XMLdoc
        '-----------------------------------------
        strOffset = FindOffsetFromNodeName("MolWt", defCurveNode)
        ParseOffset(strOffset)
        If Not String.IsNullOrEmpty(strOffset) Then
            For Each p As XmlNode In ChildNode
                If p.Name.Equals(strOffset) Then
                    value = GetValueAttribute(CType(p, System.Xml.XmlElement))
                    '***POPULATE CURVE MOLWT
                    '------------------------
                    curve.MolWt = CDbl(value)
                    Exit For
                End If
            Next
        End If

        'get the CurveNumPoints from XMLdoc
        '------------------------------------
        strOffset = FindOffsetFromNodeName("CurveNumPoints", defCurveNode)
        ParseOffset(strOffset)
        If Not String.IsNullOrEmpty(strOffset) Then
            For Each p As XmlNode In ChildNode
                If p.Name.Equals(strOffset) Then
                    ' CInt throws if the stored count is empty or not a whole number.
                    iCurveNumPoints = CInt(GetValueAttribute(CType(p, System.Xml.XmlElement)))
                    Exit For
                End If
            Next
        End If


    End Sub

#End Region

#Region "Common functions for import /export"

#End Region
#End Region

#Region "functions"

#Region "new functions"

    Public Function GetItemList(ByVal strFileName As String, ByVal strTableName As String) As List(Of String)
        Dim lstItems As New List(Of String)
        Dim bOtherFile As Boolean = Not String.Equals(strFileName, FileName, StringComparison.OrdinalIgnoreCase)
        Dim cachedSchema As XElement = m_DBSchemaElement
        If m_DBSchemaElement Is Nothing OrElse bOtherFile Then
            LoadDBSchema(strFileName)
        End If
        Dim schemaElement As XElement = m_DBSchemaElement
        If bOtherFile Then
            m_DBSchemaElement = cachedSchema
        End If

        For Each dbElement As XElement In schemaElement.Elements
            If String.Compare(dbElement.Attribute("Name").Value, strTableName, True) = 0 Then
                For Each colElement As XElement In dbElement.Elements
                    lstItems.Add(colElement.Attribute("Name").Value)
                Next
            End If
        Next
        Return lstItems
    End Function
#End Region

#Region "ADOX"
    Private Function GetCatalog(ByVal strFileName As String) As ADOX.Catalog
        ' The connection and catalog are opened once and cached. Later calls return the same
        ' catalog even when given a different file name.
        If m_Cat Is Nothing Then
            m_Conn = New ADODB.Connection
            m_Cat = New ADOX.Catalog

            m_Conn.Provider = "MSDASQL"
            m_Conn.Open("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + strFileName, "", "", -1)
            m_Cat.ActiveConnection = m_Conn
        End If
        Return m_Cat
    End Function

#End Region

#Region "XML"
    Private Function CreateDocument() As XmlElement
        Dim xmlStrTemplate As String
        ' Every call replaces the data document with a new empty one whose root is Flarenet_Data.
        xmlStrTemplate = "<?xml version='1.0' encoding='UTF-8'?><Flarenet_Data ></Flarenet_Data>"
        mDataDoc = New XmlDocument
        ' Loading the string
        mDataDoc.LoadXml(xmlStrTemplate)
        Return mDataDoc.DocumentElement
    End Function
    Private Function GetCorrectDefNode(ByVal strNodeName As String) As System.Xml.XmlNode

        Dim rf As String = strNodeName
        Dim corXElement As XElement = Nothing
        If String.Compare(rf, "PFDLayout", True) = 0 Then
            corXElement = mDefDocument.Root.XPathSelectElement("/FlarenetImport/Connectors/PFDLayout")
        ElseIf String.Compare(rf, "SourceData", True) = 0 Then
            corXElement = mDefDocument.Root.XPathSelectElement("/FlarenetImport/Scenarios/SourceData")
        ElseIf String.Compare(rf, "Composition", True) = 0 Then
            ' Composition is nested under SourceData in the definition document, not at top level.
            corXElement = mDefDocument.Root.XPathSelectElement("/FlarenetImport/Scenarios/SourceData/Composition")
            'has change the Access DB,Fitting may be store in Pipes
        ElseIf String.Compare(rf, "Fitting", True) = 0 Then
            corXElement = mDefDocument.Root.XPathSelectElement("/FlarenetImport/Pipes/Fitting")
        ElseIf String.Compare(rf, "Curves", True) = 0 Then
            corXElement = mDefDocument.Root.XPathSelectElement("/FlarenetImport/FlareTips/Curves")
        ElseIf String.Compare(rf, "Points", True) = 0 Then
            corXElement = mDefDocument.Root.XPathSelectElement("/FlarenetImport/FlareTips/Curves/Points")
        ElseIf String.Compare(rf, "Results", True) = 0 Then
            Return Nothing
        ElseIf String.Compare(rf, "ScenarioInputData", True) = 0 Then
            corXElement = mDefDocument.Root.XPathSelectElement("/FlarenetImport/Scenarios/ScenarioInputData")
        Else
            ' Any other table name is matched case-insensitively against top-level definition
            ' elements, and the first match is used.
            corXElement = (From el In mDefDocument.Root.Elements Where (String.Compare(el.Name.ToString, rf, True) = 0)).FirstOrDefault
        End If

        If corXElement IsNot Nothing Then
            Return XElementExtension.GetXMLNode(corXElement)
        Else
            Return Nothing
        End If
    End Function
    Private Sub SetTypeAndLengthAttributes(ByVal type As System.Type, ByVal node As XmlElement)
        ' Strings are exported as Text with length 50. Numeric, Boolean and enum types get length
        ' 0, and enums are stored as Long. Any other type gets neither attribute.
        If type.Equals(GetType(String)) Then
            SetTypeAttribute(node, "Text")
            SetLengthAttribute(node, "50")
        ElseIf type.Equals(GetType(Double)) OrElse type.Equals(GetType(DoubleSimVar)) Then
            SetTypeAttribute(node, "Double")
            SetLengthAttribute(node, "0")
        ElseIf type.Equals(GetType(Boolean)) Then
            SetTypeAttribute(node, "Boolean")
            SetLengthAttribute(node, "0")
        ElseIf type.Equals(GetType(Long)) Then
            SetTypeAttribute(node, "Long")
            SetLengthAttribute(node, "0")
        ElseIf type.Equals(GetType(Integer)) Then
            SetTypeAttribute(node, "Integer")
            SetLengthAttribute(node, "0")
        ElseIf type.BaseType.Equals(GetType(System.Enum)) Then
            SetTypeAttribute(node, "Long")
            SetLengthAttribute(node, "0")
        End If
    End Sub

#End Region

#End Region


End Class
