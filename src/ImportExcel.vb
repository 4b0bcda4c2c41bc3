' Reads an Excel workbook into an intermediate XML document and passes it to
' LoadXMLDataToFramework. The Write* overrides give each definition node they write an Offset.
' GetItemNames loads the workbook into mDataExcel. LoadDataToFramework then builds a Flarenet_Data
' document: one element per mapped sheet, one DataBy element per data row or column, and Cell
' elements carrying the cell Value and the header Name. Cell positions come from definition Offset
' attributes, either plain 1-based numbers or expressions with +?Composition, %Curves and %Points
' parts that expand by component, curve and point counts read earlier. Those counts live in shared
' fields filled while cells are read, so definition child order decides whether a count exists
' before it is used.
Imports System.Xml
Imports Infragistics.Documents
Imports System.IO
Imports Infragistics.Documents.Excel
Imports System.Xml.XPath
Imports System.Reflection
Imports FlarenetFramework.XElementExtension
Public Class ImportExcel
    Inherits Import
    ''' <summary>
    ''' Set only by GetDataExcelFromFileName; GetDataAsXMLDocument reads it without loading, so
    ''' GetItemNames (which loads FileName) must have run first.
    ''' </summary>
    Private mDataExcel As Workbook
    ''' <summary>
    ''' Per-level offset counters for the Write* overrides; IncreaseIndex* pre-increments, so after
    ''' ResetIndex the first offset at a level is 1, matching the 1-based positions
    ''' CreateOneDocumentNode turns into zero-based cell indexes.
    ''' </summary>
    Private mIndexFatherLevel As Integer = 0
    Private mIndexChildLevel As Integer = 0
    Private mIndexGrandChildLevel As Integer = 0
    ''' <summary>
    ''' Selects which counter the Write* overrides advance; moved by
    ''' MoveToNextLevel/MoveToPreviousLevel and pinned by the father and PFDLayout attribute
    ''' writers.
    ''' </summary>
    Private mActiveNodeLevel As NodeLevel
    Private Enum NodeLevel
        FatherLevel = 0
        ChildLevel
        GrandChildLevel
    End Enum
    ''' <summary>
    ''' Sheet being read; CreateOneDocumentNode and the point-count lookups read cells from it, so
    ''' it must be set before any Create* call.
    ''' </summary>
    Private mCurrentWorksheet As Worksheet
    ''' <summary>
    ''' Holds the last NumCurves cell value read, from any row of any sheet; it sets how many
    ''' 20-cell curve blocks are expanded and how many curves HandleCurveContained builds.
    ''' </summary>
    Private mNumCurves As Integer = 0
    ''' <summary>
    ''' Incremented once per Components row and never reset here, so it counts every Components row
    ''' read; it sizes +?Composition expansions and shifts the inlet-pipe start column.
    ''' </summary>
    Private mNumComps As Integer = 0
    ''' <summary>
    ''' Last FittingCount cell read; the number of fitting blocks each row expands.
    ''' </summary>
    Private mNumFittings As Integer = 0
    ''' <summary>
    ''' Number of child definitions under Fitting, i.e. cells per fitting block.
    ''' </summary>
    Private mFittingPropertyCount As Integer = 0
    ''' <summary>
    ''' Maps 1-based curve index to the point count read from its CurveNumPoints cell. Only the
    ''' first value per index is kept, so later rows with other counts reuse it; an index with no
    ''' entry makes the lookups throw KeyNotFoundException.
    ''' </summary>
    Private mIndexCurveToNumCurvePtDic As New Dictionary(Of Integer, Integer)
    Private mDataRoot As XmlElement
    ''' <summary>
    ''' Curve and point positions that CreateCurveDocumentNodes uses for %Curves/%Points cells;
    ''' reset per FlareTips row and advanced in CreateCurveDocumentsNodes.
    ''' </summary>
    Private mCurrentCurveIndex As Integer = 0
    Private mCurrentCurvePtIndex As Integer = 0
    Public Overrides Sub LoadDataToFramework(ByVal bWizard As Boolean)
        LoadExcelDataToFramework(bWizard)
    End Sub

    ''' <summary>
    ''' Lists importable sheet names, skipping Results, Phase and CompResults case-insensitively.
    ''' Loading the workbook here also sets mDataExcel for the later import.
    ''' </summary>
    Public Overrides Function GetItemNames() As List(Of String)
        Dim itemNames As New List(Of String)
        Dim excelWorkBook As Workbook = GetDataExcelFromFileName(FileName)
        For Each sheet As Worksheet In excelWorkBook.Worksheets
            If String.Compare(sheet.Name, "Results", True) = 0 OrElse String.Compare(sheet.Name, "Phase", True) = 0 OrElse _
            String.Compare(sheet.Name, "CompResults", True) = 0 Then
                Continue For
            End If
            itemNames.Add(sheet.Name)
        Next
        Return itemNames
    End Function
    ''' <summary>
    ''' After the base copy, carries DataBy, PerItem and StartAt over so the new node keeps the
    ''' layout settings HandleDataByRowOrColumn reads.
    ''' </summary>
    Public Overrides Sub HandleContainedChildNode(ByVal SourceNode As XElement, ByVal newNode As XElement)
        MyBase.HandleContainedChildNode(SourceNode, newNode)
        Dim strDataBy As String = String.Empty
        Dim strPerItem As String = String.Empty
        Dim strStartAt As String = String.Empty
        strDataBy = XmlUtility.GetAttributeValue(SourceNode, Common.en_Attribute.DataBy.ToString())
        strPerItem = XmlUtility.GetAttributeValue(SourceNode, Common.en_Attribute.PerItem.ToString())
        strStartAt = XmlUtility.GetAttributeValue(SourceNode, Common.en_Attribute.StartAt.ToString())
        XmlUtility.SetAttributeValue(newNode, Common.en_Attribute.DataBy.ToString(), strDataBy)
        XmlUtility.SetAttributeValue(newNode, Common.en_Attribute.PerItem.ToString(), strPerItem)
        XmlUtility.SetAttributeValue(newNode, Common.en_Attribute.StartAt.ToString(), strStartAt)
    End Sub
    Protected Overrides Function NodeNameEqualOffset(ByVal strNodeName As String, ByVal strOffset As String) As Boolean
        ' Data cells are elements named Cell plus the offset, e.g. offset 7 matches Cell7; the
        ' comparison is case-sensitive.
        Return strNodeName.Equals("Cell" + strOffset)
    End Function
    Protected Overrides Function GetChildNodes(ByVal defxmlNode As XmlNode) As XmlNodeList
        ' Builds ObjectName/DataBy, e.g. Pipes/Row, matching the sheet element and the per-item
        ' elements GetDataAsXMLDocument creates, so every row of that sheet is returned.
        Dim strPath As String = GetObjectNameAttribute(defxmlNode) + "/" + GetDataByAttribute(defxmlNode)
        Return GetNodesThroughPath(strPath)
    End Function
    Protected Overrides Function GetGrandChildNode(ByVal defxmlnode As XmlNode) As XmlNode
        ' Uses the parent's object and DataBy plus this node's offset, e.g. Pipes/Row/Cell4, to
        ' reach one cell of a row.
        Dim strPath As String = GetObjectNameAttribute(defxmlnode.ParentNode) + "/" + GetDataByAttribute(defxmlnode.ParentNode) + "/Cell" + GetOffsetAttribute(defxmlnode)
        Return GetNodeThroughPath(strPath)
    End Function
    Protected Overrides Function GetGrandChildNodes(ByVal defxmlnode As XmlNode) As XmlNodeList
        ' Same path as GetGrandChildNode, but returns that cell from every row.
        Dim strPath As String = GetObjectNameAttribute(defxmlnode.ParentNode) + "/" + GetDataByAttribute(defxmlnode.ParentNode) + "/Cell" + GetOffsetAttribute(defxmlnode)
        Return GetNodesThroughPath(strPath)
    End Function
    ''' <summary>
    ''' Rebuilds the data document from mDataExcel. Each worksheet with a definition node becomes an
    ''' element named after the sheet; sheets without one, such as Results, are skipped. A sheet
    ''' name that is not a valid XML name makes CreateElement throw.
    ''' </summary>
    Protected Overrides Sub GetDataAsXMLDocument()
        Dim strDataBy As String = String.Empty
        Dim strOffset As String = String.Empty
        Dim fatherNode As XmlElement = Nothing
        Dim defNode As XmlNode = Nothing
        Dim bFirst As Boolean = True
        Dim indexA As Integer = 0
        mDataRoot = CreateDocument()
        For Each sheet As Worksheet In mDataExcel.Worksheets
            mCurrentWorksheet = sheet
            defNode = GetCorrectDefNode(sheet.Name)
            If defNode Is Nothing Then Continue For
            strDataBy = GetDataByAttribute(defNode)
            ' Curve numbering and the start position restart for each sheet.
            m_IndexCurve = 0
            bFirst = True
            fatherNode = mDataDoc.CreateElement(sheet.Name)
            mDataRoot.AppendChild(fatherNode)
            ' The loop counter is not used for positions: HandleDataByRowOrColumn advances indexA
            ' from StartAt by PerItem, and the loop only fixes how many items are read (Rows.Count
            ' - 1, skipping the first row). A DataBy other than row or column leaves the sheet
            ' element empty.
            If String.Compare(strDataBy, "row", True) = 0 Then
                For index As Integer = 2 To sheet.Rows.Count
                    HandleDataByRowOrColumn(defNode, fatherNode, bFirst, indexA)
                Next

            ElseIf String.Compare(strDataBy, "column", True) = 0 Then
                ' Column layout reads one item per column after the first; its position is again
                ' indexA.
                For index As Integer = 2 To sheet.Columns.Count
                    HandleDataByRowOrColumn(defNode, fatherNode, bFirst, indexA)
                Next

            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes a plain child definition whose Offset is the next number from the active level's
    ''' counter, e.g. the third child at ChildLevel gets 3.
    ''' </summary>
    Protected Overrides Sub WriteChildElementAttributes(ByVal strName As String, ByVal node As System.Xml.XmlElement, Optional ByVal type As System.Type = Nothing, Optional ByVal p As System.Reflection.PropertyInfo = Nothing)
        MyBase.WriteChildElementAttributes(strName, node)
        Dim index As Integer
        If mActiveNodeLevel = NodeLevel.FatherLevel Then
            index = IncreaseIndexFatherLevel()
        ElseIf mActiveNodeLevel = NodeLevel.ChildLevel Then
            index = IncreaseIndexChildLevel()
        ElseIf mActiveNodeLevel = NodeLevel.GrandChildLevel Then
            index = IncreaseIndexGrandChildLevel()
        End If
        SetOffsetAttribute(node, index.ToString())

    End Sub
    ''' <summary>
    ''' Fraction children get Offset n+?Father, e.g. 5+?Composition, which CreateDocumentNodes
    ''' expands into mNumComps consecutive cells starting at 5.
    ''' </summary>
    Protected Overrides Sub WriteFractionChildElements(ByVal strName As String, ByVal fathernode As XmlElement, ByVal type As Type, Optional ByVal p As PropertyInfo = Nothing)
        Dim node As XmlElement = AppendNewNode(fathernode, strName)
        MyBase.WriteChildElementAttributes(strName, node, type)
        Dim index As Integer
        If mActiveNodeLevel = NodeLevel.FatherLevel Then
            index = IncreaseIndexFatherLevel()
        ElseIf mActiveNodeLevel = NodeLevel.ChildLevel Then
            index = IncreaseIndexChildLevel()
        ElseIf mActiveNodeLevel = NodeLevel.GrandChildLevel Then
            index = IncreaseIndexGrandChildLevel()
        End If
        SetOffsetAttribute(node, index.ToString() + "+?" + fathernode.Name)
    End Sub
    ''' <summary>
    ''' Curve children get Offset n+%Father*20-20, matching the n + (curve - 1) * 20 that the
    ''' Create* methods compute. TipName is always 100 and advances no counter.
    ''' </summary>
    Protected Overrides Sub WriteCurveChildElements(ByVal strName As String, ByVal fathernode As XmlElement, ByVal type As Type, Optional ByVal p As System.Reflection.PropertyInfo = Nothing)
        Dim node As XmlElement = AppendNewNode(fathernode, strName)
        MyBase.WriteChildElementAttributes(strName, node, type)
        Dim index As Integer
        If String.Compare(strName, "TipName", True) = 0 Then
            index = 100
        ElseIf mActiveNodeLevel = NodeLevel.FatherLevel Then
            index = IncreaseIndexFatherLevel()
        ElseIf mActiveNodeLevel = NodeLevel.ChildLevel Then
            index = IncreaseIndexChildLevel()
        ElseIf mActiveNodeLevel = NodeLevel.GrandChildLevel Then
            index = IncreaseIndexGrandChildLevel()
        End If
        SetOffsetAttribute(node, index & "+%" & fathernode.Name & "*20-20")
    End Sub

    ''' <summary>
    ''' Point children combine curve and point terms, n + (curve - 1) * 20 + (point - 1) * 2; e.g. n
    ''' = 6, curve 2, point 3 gives 6 + 20 + 4 = 30. CurveDataPointNo and MolWt are fixed at 101 and
    ''' 102 without advancing a counter.
    ''' </summary>
    Protected Overrides Sub WriteCurvePtChildElements(ByVal strName As String, ByVal fathernode As XmlElement, ByVal type As Type, Optional ByVal p As System.Reflection.PropertyInfo = Nothing)
        Dim node As XmlElement = AppendNewNode(fathernode, strName)
        MyBase.WriteChildElementAttributes(strName, node, type)
        Dim index As Integer
        If String.Compare(strName, "CurveDataPointNo", True) = 0 Then
            index = 101
        ElseIf String.Compare(strName, "MolWt", True) = 0 Then
            index = 102
        ElseIf mActiveNodeLevel = NodeLevel.FatherLevel Then
            index = IncreaseIndexFatherLevel()
        ElseIf mActiveNodeLevel = NodeLevel.ChildLevel Then
            index = IncreaseIndexChildLevel()
        ElseIf mActiveNodeLevel = NodeLevel.GrandChildLevel Then
            index = IncreaseIndexGrandChildLevel()
        End If
        SetOffsetAttribute(node, index & "+%" & fathernode.ParentNode.Name & "*20-20" & "+%" & fathernode.Name & "*2-2")
    End Sub

    ''' <summary>
    ''' Every element also gets the default sheet layout from SetSpecialAttributes.
    ''' </summary>
    Protected Overrides Sub WriteElementAttributes(ByVal node As XmlElement, ByVal strObjectName As String, ByVal strItemTag As String, ByVal strContained As String)
        MyBase.WriteElementAttributes(node, strObjectName, strItemTag, strContained)
        SetSpecialAttributes(node)
    End Sub
    ''' <summary>
    ''' Base writes first, then the level returns to FatherLevel for the following siblings.
    ''' </summary>
    Protected Overrides Sub WritePFDLayoutChildElements(ByVal fathernode As System.Xml.XmlElement)
        MyBase.WritePFDLayoutChildElements(fathernode)
        mActiveNodeLevel = NodeLevel.FatherLevel
    End Sub
    ''' <summary>
    ''' The level is set before the base call so connection children number at FatherLevel.
    ''' </summary>
    Protected Overrides Sub WriteConnectionInfor(ByVal fathernode As XmlElement, ByVal type As Type)
        mActiveNodeLevel = NodeLevel.FatherLevel
        MyBase.WriteConnectionInfor(fathernode, type)
    End Sub
    ''' <summary>
    ''' Non-contained properties go one level deeper and number with that level's counter; contained
    ''' ones stay on the current level and continue its numbering. Properties marked Excluded are
    ''' skipped and take no offset.
    ''' </summary>
    Protected Overrides Sub WriteLoopingElements(ByVal pi() As PropertyInfo, ByVal oldp As PropertyInfo, ByVal node As XmlElement, ByVal bContained As Boolean)
        MoveToNextLevel(bContained)
        For Each p As PropertyInfo In pi
            If Attribute.IsDefined(p, GetType(ExcludedAttribute)) Then
                Continue For
            End If
            WriteElements(p, oldp, node)
        Next
        MoveToPreviousLevel(bContained)
    End Sub
    ''' <summary>
    ''' A new top-level element restarts all three counters, so its first child gets offset 1.
    ''' </summary>
    Protected Overrides Sub WriteFatherElementAttributes(ByVal xmlnode As XmlElement, ByVal node As KeyValuePair(Of String, Type))
        MyBase.WriteFatherElementAttributes(xmlnode, node)
        SetSpecialAttributes(xmlnode)
        mActiveNodeLevel = NodeLevel.FatherLevel
        ResetIndex()
    End Sub
    ''' <summary>
    ''' Resets only the child and grandchild counters, so PFDLayout children number from 1 while the
    ''' father counter keeps its value.
    ''' </summary>
    Protected Overrides Sub WritePFDLayoutElementAttributes(ByVal xmlchildnode As XmlElement)
        MyBase.WritePFDLayoutElementAttributes(xmlchildnode)
        SetSpecialAttributes(xmlchildnode)
        mActiveNodeLevel = NodeLevel.ChildLevel
        ResetIndex()
    End Sub

    ''' <summary>
    ''' Builds curves from one tip row: for curves 1..mNumCurves it finds the TipName cell, then
    ''' reads MolWt and the points from the same row. uo must be a FlareTip for the conversion to
    ''' succeed.
    ''' </summary>
    Protected Overrides Sub HandleCurveContained(ByVal childNode As System.Xml.XmlNode, ByVal defCurveNode As System.Xml.XmlNode, ByVal uo As UnitOperationBase, ByVal pointsContained As Boolean)
        Dim flareTip As FlareTip = uo
        Dim strValue As String = String.Empty
        Dim NodeName As String = String.Empty
        Dim strOffset As String = String.Empty
        Dim defCurvePtNode As XmlNode
        flareTip.Curves.Clear() 'Reset the flareTip curves collection before adding curves from the data to avoid duplication
        defCurvePtNode = GetCurvePtNode(defCurveNode)
        ' A curve is created only when the row holds its TipName cell; other curve indexes are
        ' passed over.
        For IndexCurve As Integer = 1 To mNumCurves
            strOffset = FindOffsetFromNodeName("TipName", defCurveNode)
            ' m_IndexCurve is set before ParseOffset, as with the other ParseOffset calls here,
            ' and selects the point count used below.
            m_IndexCurve = IndexCurve
            ParseOffset(strOffset)
            If Not String.IsNullOrEmpty(strOffset) Then
                NodeName = "Cell" + strOffset
                For Each node As XmlNode In childNode
                    If String.Compare(node.Name, NodeName, True) = 0 Then
                        strValue = GetValueAttribute(node)
                        Dim Curve As New DpCurve(flareTip)
                        Curve.Points.Clear()
                        strOffset = FindOffsetFromNodeName("MolWt", defCurveNode)
                        ParseOffset(strOffset)
                        If Not String.IsNullOrEmpty(strOffset) Then SetValueThroughOffset(childNode, strOffset, Curve.MolWt)
                        If pointsContained Then '//Use Curve Node for contained curve and points
                            PopulateCurvePtContained(childNode, defCurvePtNode, IndexCurve, Curve)
                        Else '//Use check node for contained curve
                            ' Needs an entry for this curve index in mIndexCurveToNumCurvePtDic.
                            PopulateCurvePtNotContained(defCurveNode, defCurvePtNode, mIndexCurveToNumCurvePtDic(m_IndexCurve), Curve)
                        End If
                        flareTip.Curves.Add(Curve)
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds curves from separate curve rows: each row element with cells becomes one curve if it
    ''' holds the TipName cell. m_IndexCurve continues from its current value rather than
    ''' restarting, and curves are appended to those already on flareTip.
    ''' </summary>
    Protected Overrides Sub HandleCurveNotContained(ByVal defCurveNode As System.Xml.XmlNode, ByVal uo As UnitOperationBase, ByVal pointsContained As Boolean)
        Dim flareTip As FlareTip = uo
        Dim strValue As String = String.Empty
        ' numPt is not reset per row, so a row without a CurveNumPoints cell reuses the previous
        ' row's count.
        Dim numPt As Integer = 0
        Dim childNodes As XmlNodeList
        Dim NodeName As String = String.Empty
        Dim strOffset As String = String.Empty
        Dim defCurvePtNode As XmlNode
        defCurvePtNode = GetCurvePtNode(defCurveNode)
        childNodes = GetChildNodes(defCurveNode)
        For Each checkNode As XmlNode In childNodes
            If Not checkNode.HasChildNodes Then
                Continue For
            End If
            strOffset = FindOffsetFromNodeName("TipName", defCurveNode)
            m_IndexCurve += 1
            m_IndexCurvePt = 0
            ParseOffset(strOffset)
            If String.IsNullOrEmpty(strOffset) Then Continue For
            NodeName = "Cell" + strOffset
            For Each node As XmlNode In checkNode.ChildNodes
                If String.Compare(node.Name, NodeName, True) <> 0 Then
                    Continue For
                End If
                strValue = GetValueAttribute(node)
                Dim Curve As New DpCurve(flareTip)
                Curve.Points.Clear()
                SetMolWtCurveNumPointsToCurve(checkNode, defCurveNode, numPt, Curve)
                ' The curve is added before its points; they are filled into the same object
                ' afterwards.
                flareTip.Curves.Add(Curve)
                If pointsContained Then
                    PopulateCurvePtContained(checkNode, defCurvePtNode, m_IndexCurve, Curve)
                    Exit For
                Else '//Use check node for contained curve
                    PopulateCurvePtNotContained(defCurveNode, defCurvePtNode, numPt, Curve)
                    Exit For
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' For PFDLayout, SourceData and Composition, the attribute is set on every same-named node
    ''' found by the private overload; any other node is changed directly. Note the private overload
    ''' takes value, name and node name in a different order.
    ''' </summary>
    Public Sub ChangeAttributeValue(ByVal defNode As XmlNode, ByVal strAttributeValue As String, ByVal strAttributeName As String)
        If String.Compare(defNode.Name, "PFDLayout", True) = 0 OrElse _
           String.Compare(defNode.Name, "SourceData", True) = 0 OrElse _
           String.Compare(defNode.Name, "Composition", True) = 0 Then
            ChangeAttributeValue(strAttributeValue, strAttributeName, defNode.Name)
        Else
            SetAttribute(defNode, strAttributeName, strAttributeValue)
        End If
    End Sub
    Private Function GetDataExcelFromFileName(ByVal strDataFileName As String) As Workbook
        ' FileShare.ReadWrite lets the file be read while another process has it open for writing;
        ' the stream is closed once Load returns.
        Using s As Stream = File.Open(strDataFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            mDataExcel = Workbook.Load(s)
        End Using
        Return mDataExcel
    End Function
    Private Sub LoadExcelDataToFramework(ByVal bWizard As Boolean)
        ' The data document must exist before the base loader runs; the excel tag is passed with
        ' it.
        GetDataAsXMLDocument()
        LoadXMLDataToFramework(bWizard, "excel")
    End Sub
    Private Function CreateDocument() As XmlElement
        ' Replaces mDataDoc, so each import starts from an empty Flarenet_Data root.
        Dim xml As String = "<?xml version='1.0' encoding='UTF-8'?><Flarenet_Data ></Flarenet_Data>"
        mDataDoc = New XmlDocument()
        mDataDoc.LoadXml(xml)
        Return mDataDoc.DocumentElement
    End Function
    ''' <summary>
    ''' Adds one DataBy element for the next item and computes its 1-based position indexA: StartAt
    ''' on the first call for a sheet, then plus PerItem. Example: StartAt 2, PerItem 1 gives 2, 3,
    ''' 4. StartAt and PerItem must be numeric text, or the implicit conversions throw.
    ''' </summary>
    Private Sub HandleDataByRowOrColumn(ByVal defFatherNode As XmlNode, ByVal fatherNode As XmlNode, ByRef bFirst As Boolean, ByRef indexA As Integer)
        Dim strDataBy As String = GetDataByAttribute(defFatherNode)
        Dim strPerItem As String = GetPerItemAttribute(defFatherNode)
        Dim strStartAt As String = GetStartAtAttribute(defFatherNode)
        Dim mainNewNode As XmlElement = mDataDoc.CreateElement(strDataBy)
        fatherNode.AppendChild(mainNewNode)
        SetStartAtAttribute(mainNewNode, strStartAt)
        SetPerItemAttribute(mainNewNode, strPerItem)
        If bFirst Then
            indexA = strStartAt
            bFirst = False
        Else
            indexA += CInt(strPerItem)
        End If
        ' Curves and Points rows advance m_IndexCurve; FlareTips rows restart curve and point
        ' numbering so each tip row's curves count from 1.
        If defFatherNode.Name.Equals("Curves") Then
            m_IndexCurve += 1
            CreateCurveDocumentsNodes(defFatherNode, mainNewNode, indexA, strDataBy)
        ElseIf defFatherNode.Name.Equals("Points") Then
            m_IndexCurve += 1
            CreateCurveDocumentsNodes(defFatherNode, mainNewNode, indexA, strDataBy)
        ElseIf defFatherNode.Name.Equals("FlareTips") Then
            mCurrentCurveIndex = 0
            mCurrentCurvePtIndex = 0
            CreateCurveDocumentsNodes(defFatherNode, mainNewNode, indexA, strDataBy)
        Else
            ' Components rows are counted so Composition offsets expand to one cell per component.
            If defFatherNode.Name.Equals("Components") Then
                mNumComps += 1
                CreateDocumentNodes(defFatherNode, mainNewNode, indexA, strDataBy)
                Return
            End If
            CreateDocumentNodes(defFatherNode, mainNewNode, indexA, strDataBy)
        End If
    End Sub
    ''' <summary>
    ''' Walks the curve definitions for one item: leaves give one cell, the contained Curves node is
    ''' repeated mNumCurves times, and a contained point node inside it repeats by the count
    ''' recorded for that curve. mNumCurves must already hold a NumCurves value read earlier.
    ''' </summary>
    Private Sub CreateCurveDocumentsNodes(ByVal defFatherNode As XmlNode, ByVal fatherNode As XmlNode, ByVal indexA As Integer, ByVal strDataBy As String)
        Dim indexB As Integer = 0
        Dim strIndexB As String = String.Empty
        For Each defChildNode As XmlNode In defFatherNode.ChildNodes
            If Not defChildNode.HasChildNodes Then
                strIndexB = GetOffsetAttribute(defChildNode)
                If String.Compare(strDataBy, "row", True) = 0 Then
                    CreateCurveDocumentNodes(fatherNode, strIndexB, indexA, strDataBy, defChildNode)
                Else
                    CreateCurveDocumentNodes(fatherNode, strIndexB, indexA, strDataBy, defChildNode)
                End If

            ElseIf IsContained(defChildNode) Then
                If defChildNode.Name = "Curves" Then
                    ' The CurveNumPoints leaf must precede the point node in the definition, since
                    ' reading its cell in this same curve pass adds the dictionary entry looked up
                    ' below.
                    For iCurve As Integer = 1 To mNumCurves
                        mCurrentCurveIndex += 1
                        mCurrentCurvePtIndex = 0
                        For Each childNode As XmlNode In defChildNode
                            'check if the row/column does not have child nodes
                            If Not childNode.HasChildNodes Then
                                strIndexB = GetOffsetAttribute(childNode)
                                CreateCurveDocumentNodes(fatherNode, strIndexB, indexA, strDataBy, childNode)
                            ElseIf IsContained(childNode) Then
                                For iCurvePt As Integer = 1 To mIndexCurveToNumCurvePtDic(mCurrentCurveIndex)
                                    mCurrentCurvePtIndex += 1
                                    For Each grandChildNode As XmlNode In childNode
                                        If Not grandChildNode.HasChildNodes Then
                                            strIndexB = GetOffsetAttribute(grandChildNode)
                                            ' Point offsets carry %Points, so the branch that
                                            ' reads defNode.Name is not reached and Nothing is
                                            ' accepted.
                                            CreateCurveDocumentNodes(fatherNode, strIndexB, indexA, strDataBy, Nothing)
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Next
                Else
                    ' Other contained nodes are read once, without curve repetition.
                    For Each childNode As XmlNode In defChildNode
                        If Not childNode.HasChildNodes Then
                            strIndexB = GetOffsetAttribute(childNode)
                            CreateCurveDocumentNodes(fatherNode, strIndexB, indexA, strDataBy, childNode)

                        ElseIf IsContained(childNode) Then
                            For Each grandChildNode As XmlNode In childNode
                                If Not grandChildNode.HasChildNodes Then
                                    strIndexB = GetOffsetAttribute(grandChildNode)
                                    CreateCurveDocumentNodes(fatherNode, strIndexB, indexA, strDataBy, Nothing)
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Turns one offset into cells. Numeric offsets give a single cell, swapped for column layout;
    ''' %Curves offsets always use row layout, e.g. base 4 for curve 3 gives 4 + 40 = 44, and
    ''' %Points adds (point - 1) * 2. Offsets of any other form create nothing here.
    ''' </summary>
    Private Sub CreateCurveDocumentNodes(ByVal fatherNode As XmlElement, ByVal strIndexB As String, ByVal indexA As Integer, ByVal strDataBy As String, Optional ByVal defNode As XmlNode = Nothing)
        Dim indexB As Integer = 0
        If IsNumeric(strIndexB) Then 'non-Curves property
            indexB = strIndexB
            If String.Compare(strDataBy, "row", True) = 0 Then
                CreateOneDocumentNode(fatherNode, "Cell" & indexB, indexA, indexB, defNode)
            Else
                CreateOneDocumentNode(fatherNode, "Cell" & indexB, indexB, indexA, defNode)
            End If
        ElseIf strIndexB.Contains("%Curves") Then
            Dim baseOffset As Integer = strIndexB.Substring(0, strIndexB.IndexOf("+"))
            If strIndexB.Contains("%Points") Then
                indexB = baseOffset + (mCurrentCurveIndex - 1) * 20 + (mCurrentCurvePtIndex - 1) * 2
                CreateOneDocumentNode(fatherNode, "Cell" & indexB, indexA, indexB, Nothing)
            Else
                '//retrieve the num curve points from the sheet data
                indexB = baseOffset + (mCurrentCurveIndex - 1) * 20
                CreateOneDocumentNode(fatherNode, "Cell" & indexB, indexA, indexB, Nothing)
                ' Records the curve's point count from the cell just read; only the first value
                ' per curve index is kept.
                If String.Compare(defNode.Name, "CurveNumPoints", True) = 0 AndAlso Not mIndexCurveToNumCurvePtDic.ContainsKey(mCurrentCurveIndex) Then
                    mIndexCurveToNumCurvePtDic.Add(mCurrentCurveIndex, CInt(mCurrentWorksheet.Rows(indexA - 1).Cells(indexB - 1).Value))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Walks an ordinary definition for one item. Leaf offsets must be numeric since they are
    ''' converted to Integer. Contained Fitting nodes repeat once per fitting, InletPipe nodes first
    ''' scan the header for pipe blocks, and nested leaves go through the string-offset overload.
    ''' </summary>
    Private Sub CreateDocumentNodes(ByVal defFatherNode As XmlNode, ByVal fatherNode As XmlNode, ByVal indexA As Integer, ByVal strDataBy As String)
        Dim indexB As Integer = 0
        Dim strIndexB As String = String.Empty

        For Each defChildNode As XmlNode In defFatherNode.ChildNodes
            If Not defChildNode.HasChildNodes Then
                indexB = GetOffsetAttribute(defChildNode)
                If String.Compare(strDataBy, "row", True) = 0 Then
                    CreateOneDocumentNode(fatherNode, "Cell" & indexB, indexA, indexB, defChildNode)
                Else
                    CreateOneDocumentNode(fatherNode, "Cell" & indexB, indexB, indexA, defChildNode)
                End If
            ElseIf IsContained(defChildNode) Then
                If defChildNode.Name.Equals("Fitting") Then
                    ' mNumFittings comes from the FittingCount cell, so that cell must be read
                    ' earlier in the same walk.
                    mFittingPropertyCount = defChildNode.ChildNodes.Count
                    For index As Integer = 0 To mNumFittings - 1
                        CreateDocumentNodes(fatherNode, index, indexA, strDataBy, defChildNode)
                    Next
                    Continue For
                End If
                ' After the pipe scan, InletPipe children are also handled by offset below, like
                ' any contained node.
                If defChildNode.Name.Equals("InletPipe") Then
                    CreateInletPipeNode(defChildNode, strIndexB, indexA, fatherNode)
                End If
                For Each childNode As XmlNode In defChildNode
                    If Not childNode.HasChildNodes Then
                        strIndexB = GetAttribute(childNode, Common.en_Attribute.Offset.ToString)
                        CreateDocumentNodes(fatherNode, strIndexB, indexA, strDataBy, childNode)
                    ElseIf IsContained(childNode) Then
                        For Each grandChildNode As XmlNode In childNode
                            If Not grandChildNode.HasChildNodes Then
                                strIndexB = GetOffsetAttribute(grandChildNode)
                                CreateDocumentNodes(fatherNode, strIndexB, indexA, strDataBy, grandChildNode)
                            End If
                        Next
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Keeps the children whose Import attribute is Yes, case-insensitive, in definition order;
    ''' that order fixes their column order inside each pipe block.
    ''' </summary>
    Private Function ImportedInletPipeAttributes(ByVal defNode As XmlNode) As Object
        Dim attributeList = New List(Of XmlNode)
        For Each childNode As XmlNode In defNode
            If String.Compare(XmlUtility.GetAttributeValue(childNode.GetXElement(), Common.en_Attribute.Import.ToString().Trim()), Common.en_YesNo.Yes.ToString().Trim(), True) = 0 Then
                attributeList.Add(childNode)
            End If
        Next
        Return attributeList
    End Function
    ''' <summary>
    ''' True when pipe block numInletPipes has every header in place: the first-row cell at
    ''' zero-based column start + attribute + block * count - 1 must equal the definition node name.
    ''' Example: start 22, 3 attributes, block 1 checks columns 24 to 26. Empty or absent cells end
    ''' the scan through the catch.
    ''' </summary>
    Private Function TryInletPipeAttributesCanBeImported(ByVal rowStart As Integer, attributeList As List(Of XmlNode), numInletPipes As Integer)
        For attributeIndex As Integer = 0 To attributeList.Count - 1
            Dim columnNumber As Integer = rowStart + attributeIndex + numInletPipes * attributeList.Count - 1
            Try
                If Not mCurrentWorksheet.Rows(0).Cells(columnNumber).Value.ToString().Equals(attributeList.ElementAt(attributeIndex).Name) Then Return False
            Catch ex As Exception
                Return False
            End Try
        Next
        Return True
    End Function
    ''' <summary>
    ''' Writes every accepted block for this item. Node names use the zero-based column while indexB
    ''' + 1 is passed as the 1-based position CreateOneDocumentNode expects; e.g. start 22, first
    ''' attribute of block 0 gives Cell21 read from the 22nd column.
    ''' </summary>
    Private Sub CreateInletPipeAttributes(attributeList As List(Of XmlNode), start As Integer, fatherNode As XmlNode, indexA As Integer, numInletPipes As Integer)
        Dim indexB As Integer = 0
        For pipeIndex As Integer = 0 To numInletPipes - 1
            For attributeIndex As Integer = 0 To attributeList.Count - 1
                indexB = start + attributeIndex + pipeIndex * attributeList.Count - 1
                CreateOneDocumentNode(fatherNode, "Cell" & indexB, indexA, indexB + 1, attributeList.ElementAt(attributeIndex))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Inlet pipe columns begin after the composition columns: the first child's offset base plus
    ''' mNumComps - 1, e.g. base 20 and 3 components gives 22. That offset must contain a + or
    ''' Substring throws. Blocks are counted while headers match, capped at SupportedPipes; only the
    ''' header row is checked, so every row gets the same count.
    ''' </summary>
    Private Sub CreateInletPipeNode(ByVal defNode As XmlNode, ByVal strIndexB As String, ByVal indexA As Integer, ByVal fatherNode As XmlNode)
        Dim attributeList = CType(ImportedInletPipeAttributes(defNode), List(Of XmlNode))
        Dim strFirstOffset As String = GetAttribute(defNode.FirstChild, Common.en_Attribute.Offset.ToString)
        Dim InletPipeStart As Integer = Convert.ToInt64(strFirstOffset.Substring(0, strFirstOffset.IndexOf("+"))) + mNumComps - 1
        Dim numInletPipe As Integer = 0
        Dim maxNumPipes As Integer = SourceBase.SupportedPipes()
        While numInletPipe < maxNumPipes
            If Not TryInletPipeAttributesCanBeImported(InletPipeStart, attributeList, numInletPipe) Then
                Exit While
            End If
            numInletPipe += 1
        End While
        CreateInletPipeAttributes(attributeList, InletPipeStart, fatherNode, indexA, numInletPipe)
    End Sub
    ''' <summary>
    ''' Expands one string offset into cells for the current item; a Nothing defNode yields nothing.
    ''' For Fitting, strIndexB holds the fitting index and cells are base + property + fitting *
    ''' count, e.g. base 10, 4 properties, fitting 2 gives Cell18 to Cell21.
    ''' </summary>
    Private Sub CreateDocumentNodes(ByVal fatherNode As XmlElement, ByVal strIndexB As String, ByVal indexA As Integer, ByVal strDataBy As String, Optional ByVal defNode As XmlNode = Nothing)
        Dim indexB As Integer = 0
        If IsNothing(defNode) Then Return
        If defNode.Name.Equals("Fitting") Then
            Dim fittingIndex As Integer = CInt(strIndexB)
            strIndexB = GetAttribute(defNode.FirstChild, Common.en_Attribute.Offset.ToString)
            For pIndex As Integer = 0 To mFittingPropertyCount - 1
                indexB = strIndexB.Substring(0, strIndexB.IndexOf("+"))
                Dim newIndexB As Integer = indexB + pIndex + fittingIndex * mFittingPropertyCount
                CreateOneDocumentNode(fatherNode, "Cell" & newIndexB.ToString(), indexA, newIndexB.ToString(), Nothing)
            Next
        Else
            If IsNumeric(strIndexB) Then
                indexB = strIndexB
                If String.Compare(strDataBy, "row", True) = 0 Then
                    CreateOneDocumentNode(fatherNode, "Cell" & indexB, indexA, indexB, defNode)
                Else
                    CreateOneDocumentNode(fatherNode, "Cell" & indexB, indexB, indexA, defNode)
                End If
            ElseIf strIndexB.Contains("+?Composition") Then
                indexB = strIndexB.Substring(0, strIndexB.IndexOf("+"))
                If String.Compare(strDataBy, "row", True) = 0 Then
                    For iIndex As Integer = 0 To mNumComps - 1
                        CreateOneDocumentNode(fatherNode, "Cell" & (indexB + iIndex).ToString, indexA, (indexB + iIndex).ToString, Nothing)
                    Next
                Else
                    For iIndex As Integer = 0 To mNumComps - 1
                        CreateOneDocumentNode(fatherNode, "Cell" & (indexB + iIndex).ToString, (indexB + iIndex).ToString, indexA, Nothing)
                    Next
                End If
            ElseIf strIndexB.Contains("%Curves") Then
                Dim baseOffset As Integer = strIndexB.Substring(0, strIndexB.IndexOf("+"))
                If Not strIndexB.Contains("%Points") Then
                    ' Curve cells always use row layout; each curve's CurveNumPoints cell fills
                    ' the dictionary the point branch reads.
                    For index As Integer = 1 To mNumCurves
                        indexB = baseOffset + (index - 1) * 20
                        CreateOneDocumentNode(fatherNode, "Cell" & indexB, indexA, indexB, Nothing)
                        If String.Compare(defNode.Name, "CurveNumPoints", True) = 0 AndAlso Not mIndexCurveToNumCurvePtDic.ContainsKey(index) Then
                            mIndexCurveToNumCurvePtDic.Add(index, CInt(mCurrentWorksheet.Rows(indexA - 1).Cells(indexB - 1).Value))
                        End If
                    Next
                Else
                    ' Requires an entry for every curve 1..mNumCurves, so CurveNumPoints must be
                    ' processed before points.
                    For curveIndex As Integer = 1 To mNumCurves
                        For ptIndex As Integer = 1 To mIndexCurveToNumCurvePtDic(curveIndex)
                            indexB = baseOffset + (curveIndex - 1) * 20 + (ptIndex - 1) * 2
                            CreateOneDocumentNode(fatherNode, "Cell" & indexB, indexA, indexB, Nothing)
                        Next
                    Next
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Appends a Cell element, then fills Value from the cell at 1-based (indexA, indexB) and Name
    ''' from the first row of the same column; empty cells give empty strings. Exceptions are
    ''' swallowed after the element is appended, so a bad position such as indexB 0 leaves an
    ''' element without attributes.
    ''' </summary>
    Private Sub CreateOneDocumentNode(ByVal fatherNode As XmlElement, ByVal strChildNodeName As String, ByVal indexA As Integer, ByVal indexB As Integer, Optional ByVal defNode As XmlNode = Nothing)
        Try
            Dim sValue As String = String.Empty
            Dim sName As String = String.Empty
            Dim childNode As XmlElement
            childNode = CType(mDataDoc.CreateElement(strChildNodeName), System.Xml.XmlElement)
            fatherNode.AppendChild(childNode)
            If (mCurrentWorksheet.Rows(indexA - 1).Cells(indexB - 1).Value) Is Nothing Then
                sValue = ""
            Else
                sValue = mCurrentWorksheet.Rows(indexA - 1).Cells(indexB - 1).Value.ToString()
            End If
            If (mCurrentWorksheet.Rows(0).Cells(indexB - 1).Value) Is Nothing Then
                sName = ""
            Else
                sName = mCurrentWorksheet.Rows(0).Cells(indexB - 1).Value.ToString()
            End If
            childNode.SetAttribute("Value", sValue)
            childNode.SetAttribute("Name", sName)
            ' NumCurves and FittingCount cells also set the shared counts; an empty value makes
            ' CInt throw, which the catch swallows, leaving the old count.
            If defNode IsNot Nothing Then
                If String.Compare(defNode.Name, "NumCurves", True) = 0 Then
                    mNumCurves = CInt(sValue)
                End If
                If String.Compare(defNode.Name, "FittingCount", True) = 0 Then
                    mNumFittings = CInt(sValue)
                End If
            End If
        Catch ex As Exception
            Dim strEx As String = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Maps a sheet name to its definition node: a few names use fixed paths, Results has none, and
    ''' any other name takes the first root child whose name matches case-insensitively. Nothing
    ''' makes the caller skip the sheet.
    ''' </summary>
    Private Function GetCorrectDefNode(ByVal strNodeName As String) As XmlNode
        Dim node As XElement = Nothing
        If String.Compare(strNodeName, "PFDLayout", True) = 0 Then
            node = mDefDocument.Root.XPathSelectElement("/FlarenetImport/Connectors/PFDLayout")
        ElseIf String.Compare(strNodeName, "SourceData", True) = 0 Then
            node = mDefDocument.Root.XPathSelectElement("/FlarenetImport/Scenarios/SourceData")
        ElseIf String.Compare(strNodeName, "Fitting", True) = 0 Then
            node = mDefDocument.Root.XPathSelectElement("/FlarenetImport/Pipes/Fitting")
        ElseIf String.Compare(strNodeName, "Curves", True) = 0 Then
            node = mDefDocument.Root.XPathSelectElement("/FlarenetImport/FlareTips/Curves")
        ElseIf String.Compare(strNodeName, "Points", True) = 0 Then
            node = mDefDocument.Root.XPathSelectElement("/FlarenetImport/FlareTips/Curves/Points")
        ElseIf String.Compare(strNodeName, "Results", True) = 0 Then
            Return Nothing 'No need to get defNode for Results sheet
        Else
            If String.Compare(strNodeName, "ScenarioInputData", True) = 0 Then
                node = mDefDocument.Root.XPathSelectElement("/FlarenetImport/Scenarios/ScenarioInputData")
            Else
                node = mDefDocument.Root.Elements().Where(Function(el As XElement) String.Compare(el.Name.ToString(), strNodeName, True) = 0).FirstOrDefault()
            End If
        End If
        If Not node Is Nothing Then Return node.GetXMLNode
        Return Nothing
    End Function
    ''' <summary>
    ''' Contained properties stay on the current level. Levels stop at GrandChildLevel, so deeper
    ''' non-contained nesting shares the grandchild counter.
    ''' </summary>
    Private Sub MoveToNextLevel(ByVal bContained As Boolean)
        If bContained Then Return
        If mActiveNodeLevel = NodeLevel.FatherLevel Then
            mActiveNodeLevel = NodeLevel.ChildLevel
        ElseIf mActiveNodeLevel = NodeLevel.ChildLevel Then
            mActiveNodeLevel = NodeLevel.GrandChildLevel
        End If
    End Sub
    ''' <summary>
    ''' Mirrors MoveToNextLevel, with FatherLevel as the floor.
    ''' </summary>
    Private Sub MoveToPreviousLevel(ByVal bContained As Boolean)
        If bContained Then Return
        If mActiveNodeLevel = NodeLevel.ChildLevel Then
            mActiveNodeLevel = NodeLevel.FatherLevel
        ElseIf mActiveNodeLevel = NodeLevel.GrandChildLevel Then
            mActiveNodeLevel = NodeLevel.ChildLevel
        End If
    End Sub
    ''' <summary>
    ''' Clears the active level's counter and every deeper one; shallower counters keep their
    ''' values.
    ''' </summary>
    Private Sub ResetIndex()
        If mActiveNodeLevel = NodeLevel.FatherLevel Then
            mIndexFatherLevel = 0
            mIndexChildLevel = 0
            mIndexGrandChildLevel = 0
        ElseIf mActiveNodeLevel = NodeLevel.ChildLevel Then
            mIndexChildLevel = 0
            mIndexGrandChildLevel = 0
        ElseIf mActiveNodeLevel = NodeLevel.GrandChildLevel Then
            mIndexGrandChildLevel = 0
        End If
    End Sub
    ''' <summary>
    ''' Adds plus and returns the new value, so the first call after a reset returns 1; the other
    ''' two levels work the same way.
    ''' </summary>
    Private Function IncreaseIndexFatherLevel(Optional ByVal plus As Integer = 1)
        mIndexFatherLevel += plus
        Return mIndexFatherLevel
    End Function
    Private Function IncreaseIndexChildLevel(Optional ByVal plus As Integer = 1)
        mIndexChildLevel += plus
        Return mIndexChildLevel
    End Function
    Private Function IncreaseIndexGrandChildLevel(Optional ByVal plus As Integer = 1) As Integer
        mIndexGrandChildLevel += plus
        Return mIndexGrandChildLevel
    End Function
    ''' <summary>
    ''' Walks the children of the definition document's second child node and sets the attribute on
    ''' each one's first child named strNodeName.
    ''' </summary>
    Private Sub ChangeAttributeValue(ByVal strAttributeValue As String, ByVal strAttributeName As String, ByVal strNodeName As String)
        Dim defNode As XmlNode = Nothing
        For Each defChildNode As XmlNode In mDefDoc.ChildNodes(1).ChildNodes
            defNode = defChildNode.SelectSingleNode(strNodeName)
            If defNode Is Nothing Then Continue For
            SetAttribute(defNode, strAttributeName, strAttributeValue)
        Next
    End Sub
    ''' <summary>
    ''' Default layout for written definitions: one item per row, data from row 2, with row 1
    ''' holding the header names CreateOneDocumentNode reads as Name.
    ''' </summary>
    Private Sub SetSpecialAttributes(ByVal node As XmlElement)
        SetDataByAttribute(node, "Row")
        SetPerItemAttribute(node, "1")
        SetStartAtAttribute(node, "2")
    End Sub
    ''' <summary>
    ''' Adds one point per index 1..n, n being the count recorded for indexCurve, reading MassFlow
    ''' and PresDrop from the same row. The ByRef arguments are properties, so VB copies the read
    ''' value back after each call; an unmapped field leaves its default.
    ''' </summary>
    Private Sub PopulateCurvePtContained(ByVal childNode As XmlNode, ByVal defCurvePtNode As XmlNode, ByVal indexCurve As Integer, ByRef curve As DpCurve)
        Dim strOffset As String = String.Empty
        For IndexCurvePt As Integer = 1 To mIndexCurveToNumCurvePtDic(indexCurve)
            Dim CurvePt As New DpCurvePt(curve)
            ' m_IndexCurvePt changes per point while m_IndexCurve keeps the caller's value.
            m_IndexCurvePt = IndexCurvePt
            strOffset = FindOffsetFromNodeName("MassFlow", defCurvePtNode)
            ParseOffset(strOffset)
            If Not String.IsNullOrEmpty(strOffset) Then
                SetValueThroughOffset(childNode, strOffset, CurvePt.MassFlow.Value)
            End If
            strOffset = FindOffsetFromNodeName("PresDrop", defCurvePtNode)
            ParseOffset(strOffset)
            If Not String.IsNullOrEmpty(strOffset) Then
                SetValueThroughOffset(childNode, strOffset, CurvePt.PresDrop.Value)
            End If
            curve.Points.Add(CurvePt)
        Next
    End Sub
    ''' <summary>
    ''' Returns the first child that has children of its own, used as the point definition; Nothing
    ''' when every child is a leaf.
    ''' </summary>
    Private Function GetCurvePtNode(ByVal defCurveNode As XmlNode) As XmlNode
        For Each checkCurvePtNode As XmlNode In defCurveNode
            If checkCurvePtNode.HasChildNodes Then Return checkCurvePtNode
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' First child matching the name case-insensitively; an empty string when none, which callers
    ''' treat as an unmapped field.
    ''' </summary>
    Private Function FindOffsetFromNodeName(ByVal strNodeName As String, ByVal defFatherNode As XmlNode) As String
        For Each checkNode As XmlNode In defFatherNode
            If String.Compare(strNodeName, checkNode.Name, True) = 0 Then
                Return GetOffsetAttribute(checkNode)
            End If
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' Links points held on separate rows to a curve by MolWt. For each nested definition with
    ''' children it reads that node's data rows and, for every point index 1..iCurveNumPoints,
    ''' compares the row's MolWt cell with curve.MolWt by exact Double equality. A row adds a point
    ''' on each point index whose MolWt cell matches, so one row can add several points. An empty
    ''' MolWt value makes CDbl throw.
    ''' </summary>
    Private Sub PopulateCurvePtNotContained(ByVal defChildNode As XmlNode, ByVal defCurvePtNode As XmlNode, ByVal iCurveNumPoints As Integer, ByRef curve As DpCurve)
        Dim checkNodes As XmlNodeList
        Dim strOffset As String = String.Empty
        Dim NodeName As String = String.Empty
        Dim strValue As String = String.Empty
        For Each node As XmlNode In defChildNode.ChildNodes
            If Not node.HasChildNodes Then Continue For
            checkNodes = GetChildNodes(node)
            For Each checkNode As XmlNode In checkNodes
                For checkIndexCurvePt As Integer = 1 To iCurveNumPoints
                    m_IndexCurvePt = checkIndexCurvePt
                    strOffset = FindOffsetFromNodeName("MolWt", defCurvePtNode)
                    ParseOffset(strOffset)
                    NodeName = "Cell" + strOffset
                    For Each grandChildNode As XmlNode In checkNode
                        If String.Compare(grandChildNode.Name, NodeName, True) = 0 Then
                            strValue = GetValueAttribute(grandChildNode)
                            ' Exit For only leaves the cell scan; the next point index tries the
                            ' same row again.
                            If curve.MolWt <> CDbl(strValue) Then
                                Exit For
                            End If
                            Dim CurvePt As New DpCurvePt(curve)
                            strOffset = FindOffsetFromNodeName("MassFlow", defCurvePtNode)
                            ParseOffset(strOffset)
                            If Not String.IsNullOrEmpty(strOffset) Then
                                SetValueThroughOffset(checkNode, strOffset, CurvePt.MassFlow.Value)
                            End If
                            strOffset = FindOffsetFromNodeName("PresDrop", defCurvePtNode)
                            ParseOffset(strOffset)
                            If Not String.IsNullOrEmpty(strOffset) Then
                                SetValueThroughOffset(checkNode, strOffset, CurvePt.PresDrop.Value)
                            End If
                            curve.Points.Add(CurvePt)
                            Exit For 'no need to check other curvePts because the CurvePt is matched with the curve
                        End If
                    Next
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Reads MolWt and the point count from one curve row; a field without an offset leaves its
    ''' value unchanged. iCurveNumPoints goes to a Double ByRef parameter, so VB converts it back to
    ''' Integer on return.
    ''' </summary>
    Private Sub SetMolWtCurveNumPointsToCurve(ByVal curveNode As XmlNode, ByVal defCurveNode As XmlNode, ByRef iCurveNumPoints As Integer, ByRef curve As DpCurve)
        Dim strOffset As String = String.Empty
        'for MolWt
        strOffset = FindOffsetFromNodeName("MolWt", defCurveNode)
        ParseOffset(strOffset)
        If Not String.IsNullOrEmpty(strOffset) Then
            SetValueThroughOffset(curveNode, strOffset, curve.MolWt)
        End If
        'for CurveNumPoints
        strOffset = FindOffsetFromNodeName("CurveNumPoints", defCurveNode)
        ParseOffset(strOffset)
        If Not String.IsNullOrEmpty(strOffset) Then
            SetValueThroughOffset(curveNode, strOffset, iCurveNumPoints)
        End If
    End Sub

    ''' <summary>
    ''' Reads the first cell named Cell plus the offset (case-sensitive) as an Integer; with no
    ''' match the count is unchanged.
    ''' </summary>
    Private Sub SetCurveNumPointsToCurve(ByVal ChildNode As XmlNode, ByVal strOffset As String, ByRef iCurveNumPoints As Integer)
        Dim strValue As String = String.Empty
        For Each node As XmlNode In ChildNode
            Dim NodeName As String = "Cell" + strOffset
            If node.Name.Equals(NodeName) Then
                strValue = GetValueAttribute(node)
                iCurveNumPoints = CInt(strValue)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Assigns the first cell named Cell plus the offset as a Double; the name test is
    ''' case-sensitive, unlike the String.Compare lookups above, and no match leaves value
    ''' unchanged. Non-numeric text makes CDbl throw.
    ''' </summary>
    Private Sub SetValueThroughOffset(ByVal ChildNode As XmlNode, ByVal strOffset As String, ByRef value As Double)
        Dim strValue As String = String.Empty
        For Each node As XmlNode In ChildNode
            Dim NodeName As String = "Cell" + strOffset
            If node.Name.Equals(NodeName) Then
                strValue = GetValueAttribute(node)
                value = CDbl(strValue)
                Exit For
            End If
        Next
    End Sub

End Class
