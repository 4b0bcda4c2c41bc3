' Builds an Excel workbook from the export's XML data. While the base Export class walks the
' definition tree, these overrides track whether writing is at father, child or grandchild depth.
' They number each written field with a counter for that depth, store the number as an Offset
' attribute, and stamp DataBy/PerItem/StartAt layout attributes on grouping nodes. Save creates or
' loads the workbook, picks the .xls or .xlsx format, and calls GetDataExcelFromXML, which builds
' the data XML and turns each top-level element into a worksheet. The level and counters are
' instance fields shared by all overrides, so calls must follow tree order.
Imports System.Xml
Imports Infragistics.Documents.Excel
Imports System.IO
Imports System.Reflection

Public Class ExportExcel
    Inherits Export

    ''' <summary>
    ''' Running field counters, one per depth; ResetIndex clears the current depth and every deeper
    ''' one when a new father or child element starts.
    ''' </summary>
    Private mIndexFatherLevel As Integer = 0
    Private mIndexChildLevel As Integer = 0
    Private mIndexGrandChildLevel As Integer = 0
    ''' <summary>
    ''' Depth whose counter the next written field uses; set by the father/PFD-layout/connection
    ''' overrides and moved by WriteLoopingElements.
    ''' </summary>
    Private mActiveNodeLevel As NodeLevel
    Private mWorkbook As Infragistics.Documents.Excel.Workbook


#Region "Public"

    ''' <summary>
    ''' When Clear is false, FileName must already exist, because the workbook is loaded from it and
    ''' its existing sheets are kept. The checks are suffix tests, and ".xlsx" does not end with
    ''' ".xls", so at most one branch runs; a version matching neither suffix saves nothing.
    ''' </summary>
    Public Overrides Sub Save(bWizard As Boolean, version As String)
        Try
            If Clear Then
                mWorkbook = New Workbook
            Else

                ' FileShare.ReadWrite lets the file be read even if another process holds it open
                ' for writing.
                Using stream As Stream = File.Open(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    mWorkbook = Workbook.Load(stream, False)
                End Using


            End If

            If version.EndsWith(".xls") Then

                mWorkbook.SetCurrentFormat(WorkbookFormat.Excel97To2003)
                GetDataExcelFromXML(bWizard)
                mWorkbook.Save(FileName, Nothing)
            End If
            If version.EndsWith(".xlsx") Then

                mWorkbook.SetCurrentFormat(WorkbookFormat.Excel2007)
                GetDataExcelFromXML(bWizard)
                mWorkbook.Save(FileName, Nothing)
            End If
        Catch ex As UnauthorizedAccessException
            ' Only access-denied errors are rewrapped with the path; all other exceptions
            ' propagate unchanged.
            Throw New UnauthorizedAccessException("Access to path " & FileName & " is denied")
        End Try


    End Sub

    ''' <summary>
    ''' Copies the three layout attributes that PopulateWorkbook reads onto the new node, so
    ''' contained copies are laid out like their source.
    ''' </summary>
    Public Overrides Sub HandleContainedChildNode(SourceNode As XElement, newNode As XElement)

        MyBase.HandleContainedChildNode(SourceNode, newNode)
        Dim strDataBy As String = String.Empty
        Dim strPerItem As String = String.Empty
        Dim strStartAt As String = String.Empty
        strDataBy = XmlUtility.GetAttributeValue(SourceNode, Common.en_Attribute.DataBy.ToString)
        strPerItem = XmlUtility.GetAttributeValue(SourceNode, Common.en_Attribute.PerItem.ToString)
        strStartAt = XmlUtility.GetAttributeValue(SourceNode, Common.en_Attribute.StartAt.ToString)

        XmlUtility.SetAttributeValue(newNode, Common.en_Attribute.DataBy.ToString, strDataBy)
        XmlUtility.SetAttributeValue(newNode, Common.en_Attribute.PerItem.ToString, strPerItem)
        XmlUtility.SetAttributeValue(newNode, Common.en_Attribute.StartAt.ToString, strStartAt)

    End Sub

#End Region

#Region "Protected"

    Protected Overrides Function GetNodes(defNode As XmlNode) As XmlElement
        Dim node As XmlElement = Nothing
        ' The element is named after the definition's DataBy value, so PopulateWorkbook's
        ' case-insensitive "row"/"column" test later picks the fill direction from it.
        node = mDataDoc.CreateElement(GetDataByAttribute(defNode))
        SetStartAtAttribute(node, GetStartAtAttribute(defNode))
        SetPerItemAttribute(node, GetPerItemAttribute(defNode))
        GetParentNodes(defNode).AppendChild(node)

        Return node
    End Function

    Protected Overrides Sub AppendChildToFather(ChildNode As XmlElement, FatherNode As XmlElement, defNode As XmlNode)
        ' Stamps the definition node's name as ObjectName before the base append.
        ' PopulateCellByRow writes that name into the header cell.
        ChildNode.SetAttribute(Common.en_Attribute.ObjectName.ToString, defNode.Name)
        MyBase.AppendChildToFather(ChildNode, FatherNode, defNode)
    End Sub

    Protected Overrides Sub WriteChildElementAttributes(strName As String, node As XmlElement,
                                            Optional type As Type = Nothing,
                                            Optional p As PropertyInfo = Nothing)

        ' The PropertyInfo is not passed to the base call.
        MyBase.WriteChildElementAttributes(strName, node, type, Nothing)
        Dim index As Integer
        ' Each field at the current depth gets the next counter value, so siblings are numbered 1,
        ' 2, 3 and so on, and the number becomes the node's Offset.
        If mActiveNodeLevel = NodeLevel.FatherLevel Then
            index = IncreaseIndexFatherLevel(1)
        ElseIf mActiveNodeLevel = NodeLevel.ChildLevel Then
            index = IncreaseIndexChildLevel(1)
        ElseIf mActiveNodeLevel = NodeLevel.GrandChildLevel Then
            index = IncreaseIndexGrandChildLevel(1)
        End If
        SetOffsetAttribute(node, index.ToString)

    End Sub


    ''' <summary>
    ''' Reads the number before "+" in an Offset built by WriteFractionChildElements (for example
    ''' "3+?Composition" gives 3). It then writes one cell per component, Cell3, Cell4 and so on.
    ''' </summary>
    Protected Overrides Sub HandleFractionProperty(comp As Composition, defFourthLevelNode As XmlNode, node As XmlElement)
        Dim strOffset = GetOffsetAttribute(defFourthLevelNode)
        ' Substring up to the first "+" is converted to Integer implicitly, so the Offset must
        ' start with digits followed by "+".
        Dim intStart As Integer = strOffset.Substring(0, strOffset.IndexOf("+"))

        For i = 0 To FlarenetApplication.Instance.GetComponents.Count - 1

            Dim strLastNode = mDataDoc.CreateElement("Cell" & (intStart + i).ToString)
            SetValueAttribute(strLastNode, GetCorrectString(comp(i).ToString))
            SetObjectNameAttribute(strLastNode, "Fraction" & FlarenetApplication.Instance.GetComponents(i).Name.Trim)
            ' Calls the base AppendChildToFather directly, skipping this class's override, so the
            ' "Fraction" + component name set just above is not replaced by the definition node's
            ' name.
            MyBase.AppendChildToFather(strLastNode, node, defFourthLevelNode)
        Next

    End Sub

    Protected Overrides Sub HandleCurveProperty(node As XmlElement, defFourthLevelNode As XmlNode, aCurve As DpCurve)
        Dim strOffset = GetOffsetAttribute(defFourthLevelNode)

        ' WriteCurveChildElements embeds its father node's name after "+%". Here a cell is written
        ' only when the name of this definition node's parent appears in the Offset.
        If strOffset.Contains(defFourthLevelNode.ParentNode.Name) Then
            ParseOffset(strOffset)
            ' Writing is skipped when strOffset is empty after ParseOffset.
            If (Not String.IsNullOrEmpty(strOffset)) Then
                CreatAndAppendChildToFather(defFourthLevelNode, node, GetCorrectString(aCurve.GetPropertyValue(defFourthLevelNode.Name, Nothing)), strOffset.ToString)
            End If

        End If
    End Sub

    Protected Overrides Sub HandleCurvePtProperty(node As XmlElement, defFourthLevelNode As XmlNode, aCurvePt As DpCurvePt)
        Dim strOffset = GetOffsetAttribute(defFourthLevelNode)
        ' A curve point Offset carries both the curve name and the point name, so both ancestor
        ' names must appear in it.
        If strOffset.Contains(defFourthLevelNode.ParentNode.Name) AndAlso strOffset.Contains(defFourthLevelNode.ParentNode.ParentNode.Name) Then
            Dim intStart As Integer = strOffset.Substring(0, strOffset.IndexOf("+"))

            If defFourthLevelNode.Name.Equals("CurveDataPointNo") Then
                ' The point number written is this running counter, not a property value.
                m_IndexCurvePt += 1
                ParseOffset(strOffset)
                If (Not String.IsNullOrEmpty(strOffset)) Then
                    CreatAndAppendChildToFather(defFourthLevelNode, node, m_IndexCurvePt.ToString, strOffset)
                End If
            Else
                ParseOffset(strOffset)
                If (Not String.IsNullOrEmpty(strOffset)) Then
                    CreatAndAppendChildToFather(defFourthLevelNode, node, GetCorrectString(aCurvePt.GetPropertyValue(defFourthLevelNode.Name, Nothing)), strOffset)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Offset takes the form "index+?fathername"; HandleFractionProperty later takes the index
    ''' as the first fraction cell number.
    ''' </summary>
    Protected Overrides Sub WriteFractionChildElements(strName As String, fathernode As XmlElement, type As Type, Optional p As PropertyInfo = Nothing)

        Dim xmlchildnode As XmlElement = AppendNewNode(fathernode, strName)
        MyBase.WriteChildElementAttributes(strName, xmlchildnode, type, Nothing)
        Dim index As Integer
        If mActiveNodeLevel = NodeLevel.FatherLevel Then
            index = IncreaseIndexFatherLevel(1)
        ElseIf mActiveNodeLevel = NodeLevel.ChildLevel Then
            index = IncreaseIndexChildLevel(1)
        ElseIf mActiveNodeLevel = NodeLevel.GrandChildLevel Then
            index = IncreaseIndexGrandChildLevel(1)
        End If
        SetOffsetAttribute(xmlchildnode, index.ToString & "+?" & fathernode.Name)


    End Sub

    Protected Overrides Sub WriteElementAttributes(node As XmlElement, strObjectName As String, strItemTag As String, strContained As String)
        MyBase.WriteElementAttributes(node, strObjectName, strItemTag, strContained)
        ' Every element written here gets DataBy "Row", PerItem "1" and StartAt "2" by default.
        SetSpecialAttributes(node)
        Return

    End Sub

    Protected Overrides Sub WritePFDLayoutChildElements(fathernode As XmlElement)

        MyBase.WritePFDLayoutChildElements(fathernode)
        ' Depth is reset to father after the base writes the layout children, so later siblings
        ' count on the father counter again.
        mActiveNodeLevel = NodeLevel.FatherLevel
        Return

    End Sub

    Protected Overrides Sub WriteCurveChildElements(strName As String, fathernode As XmlElement, type As Type, Optional p As PropertyInfo = Nothing)

        Dim xmlchildnode As XmlElement = AppendNewNode(fathernode, strName)

        Dim Offset As String = String.Empty


        MyBase.WriteChildElementAttributes(strName, xmlchildnode, type, Nothing)
        Dim index As Integer
        ' TipName always gets the fixed index 100 and does not advance any counter.
        If String.Compare(strName, "TipName", True) = 0 Then
            index = 100
        Else
            If mActiveNodeLevel = NodeLevel.FatherLevel Then
                index = IncreaseIndexFatherLevel(1)
            ElseIf mActiveNodeLevel = NodeLevel.ChildLevel Then
                index = IncreaseIndexChildLevel(1)
            ElseIf mActiveNodeLevel = NodeLevel.GrandChildLevel Then
                index = IncreaseIndexGrandChildLevel(1)
            End If
        End If


        ' The Offset is built as text: for index 4 and father node "Curve1" it reads
        ' "4+%Curve1*20-20", and ParseOffset later reads it.
        SetOffsetAttribute(xmlchildnode, index & "+%" & fathernode.Name & "*20-20")

    End Sub

    Protected Overrides Sub WriteCurvePtChildElements(strName As String, fathernode As XmlElement, type As Type, Optional p As PropertyInfo = Nothing)

        Dim xmlchildnode As XmlElement = AppendNewNode(fathernode, strName)
        MyBase.WriteChildElementAttributes(strName, xmlchildnode, type, Nothing)

        Dim index As Integer
        ' CurveDataPointNo and MolWt get fixed indices 101 and 102 and leave the counters
        ' unchanged.
        If String.Compare(strName, "CurveDataPointNo", True) = 0 Then

            index = 101

        ElseIf String.Compare(strName, "MolWt", True) = 0 Then

            index = 102

        Else

            If mActiveNodeLevel = NodeLevel.FatherLevel Then
                index = IncreaseIndexFatherLevel(1)
            ElseIf mActiveNodeLevel = NodeLevel.ChildLevel Then
                index = IncreaseIndexChildLevel(1)
            ElseIf mActiveNodeLevel = NodeLevel.GrandChildLevel Then
                index = IncreaseIndexGrandChildLevel(1)
            End If
        End If

        ' The Offset carries the curve (grandparent) name with factor 20 and the point (parent)
        ' name with factor 2, for example "5+%Curve1*20-20+%Pt3*2-2".
        SetOffsetAttribute(xmlchildnode, index & "+%" & fathernode.ParentNode.Name & "*20-20" & "+%" & fathernode.Name & "*2-2")
    End Sub

    Protected Overrides Sub WriteConnectionInfor(fathernode As XmlElement, type As Type)

        ' Connection info is always counted at father depth, whatever depth the previous write
        ' left.
        mActiveNodeLevel = NodeLevel.FatherLevel
        MyBase.WriteConnectionInfor(fathernode, type)
        Return

    End Sub

    ''' <summary>
    ''' Write the child property of father properties into document
    ''' </summary>
    ''' <param name="pi">children of father property</param>
    ''' <remarks></remarks>
    Protected Overrides Sub WriteLoopingElements(pi() As PropertyInfo, oldp As PropertyInfo, node As XmlElement, bContained As Boolean)
        ' Contained properties (bContained True) stay at the caller's depth and share its counter;
        ' otherwise the children are written one depth lower and the depth is restored afterwards.
        ' Properties marked Excluded are skipped.
        If pi.Count > 0 Then
            MoveToNextLevel(bContained)
            For Each p In pi
                If Not Attribute.IsDefined(p, GetType(ExcludedAttribute)) Then
                    WriteElements(p, oldp, node)
                End If
            Next
            MoveToPreviousLevel(bContained)
        End If

    End Sub

    ''' <summary>
    ''' Customized fathernode
    ''' </summary>
    Protected Overrides Sub WriteFatherElementAttributes(xmlnode As XmlElement, node As KeyValuePair(Of String, Type))
        MyBase.WriteFatherElementAttributes(xmlnode, node)
        SetSpecialAttributes(xmlnode)
        ' A new father element restarts numbering at all three depths.
        mActiveNodeLevel = NodeLevel.FatherLevel
        ResetIndex()
    End Sub

    ''' <summary>
    ''' Customize childnode
    ''' </summary>

    Protected Overrides Sub WritePFDLayoutElementAttributes(xmlchildnode As XmlElement)
        MyBase.WritePFDLayoutElementAttributes(xmlchildnode)
        SetSpecialAttributes(xmlchildnode)
        ' A PFD layout element counts at child depth; resetting there clears only the child and
        ' grandchild counters.
        mActiveNodeLevel = NodeLevel.ChildLevel
        ResetIndex()
    End Sub
#End Region

#Region "Private"


    Private Enum NodeLevel
        FatherLevel
        ChildLevel
        GrandChildLevel
    End Enum

    ''' <summary>
    ''' Order matters: the data XML must be built before PopulateWorkbook reads mDataDocument.
    ''' </summary>
    Public Sub GetDataExcelFromXML(bWizard As Boolean)
        GetDataXML(bWizard)
        PopulateWorkbook()
    End Sub

    ''' <summary>
    ''' For PFDLayout, SourceData and Composition (case-insensitive), the attribute is changed on
    ''' every matching node in the definition document, not only on defNode.
    ''' </summary>
    Public Sub ChangeAttributeValue(defNode As XmlNode, enumAttribute As Common.en_Attribute, strAttributeValue As String)
        If String.Compare(defNode.Name, "PFDLayout", True) = 0 OrElse
            String.Compare(defNode.Name, "SourceData", True) = 0 OrElse
            String.Compare(defNode.Name, "Composition", True) = 0 Then
            ChangeAttributeValue(defNode.Name, enumAttribute.ToString, strAttributeValue)
        Else
            SetAttribute(defNode, enumAttribute.ToString, strAttributeValue)
        End If
    End Sub


    ''' <summary>
    ''' Each top-level element becomes a sheet named after it, and only if no sheet of that name
    ''' exists; sheets already in a loaded workbook are left unchanged. Row 0 of each sheet holds
    ''' field names and data starts at StartAt - 1.
    ''' </summary>
    Private Sub PopulateWorkbook()

        Dim ws As Worksheet
        Dim bIsNewSheet As Boolean = False
        Dim indexA As Integer = 0
        Dim strStartAt As String = String.Empty
        Dim strPerItem As String = String.Empty

        ' With no data at all, a single "Sheet1" is added only when the workbook has no sheets, so
        ' the saved workbook still contains one.
        If mDataDocument.Root.Elements.Count > 0 Then

            For Each node As XElement In mDataDocument.Root.Elements
                If mWorkbook.Worksheets.Exists(node.Name.ToString) = False Then
                    ws = mWorkbook.Worksheets.Add(node.Name.ToString)
                    bIsNewSheet = True
                    indexA = 0

                    If node.HasElements Then

                        For Each childNode As XElement In node.Elements

                            strStartAt = XmlUtility.GetAttributeValue(childNode, Common.en_Attribute.StartAt.ToString)
                            strPerItem = XmlUtility.GetAttributeValue(childNode, Common.en_Attribute.PerItem.ToString)


                            ' The first child uses StartAt and later children add PerItem. With
                            ' the defaults "2" and "1", children fill zero-based rows 1, 2, 3 and
                            ' so on. CInt needs both attributes to hold integer text.
                            If bIsNewSheet Then
                                indexA = CInt(strStartAt) - 1
                                bIsNewSheet = False
                            Else
                                indexA = indexA + CInt(strPerItem)
                            End If
                            If (String.Compare(childNode.Name.ToString, "row", True) = 0) Then

                                PopulateCellByRow(childNode.GetXMLNode(), indexA, ws)
                            ElseIf (String.Compare((childNode.Name.ToString), "column", True) = 0) Then
                                PopulateCellByColumn(childNode.GetXMLNode(), indexA, ws)
                            End If

                            ' Widths are set again after each child, so any column that child
                            ' created also gets width 5000.
                            For iCount = 0 To ws.Columns.Count - 1
                                ws.Columns(iCount).Width = 5000
                            Next

                        Next
                    End If
                End If

            Next
        Else
            If mWorkbook.Worksheets.Count = 0 Then
                mWorkbook.Worksheets.Add("Sheet1")
            End If

        End If

    End Sub
    ''' <summary>
    ''' Cell elements are named "Cell" followed by a 1-based number; Substring(4) drops "Cell", so
    ''' "Cell3" goes to zero-based column 2. The name goes to header row 0 and the value to row
    ''' indexA.
    ''' </summary>
    Private Sub PopulateCellByRow(childNode As XmlNode, indexA As Integer,
                                  worksheet As Worksheet)

        Dim iCnt As Integer = 0
        Dim strValue As String = String.Empty
        Dim strName As String = String.Empty
        For Each childRow As XmlElement In childNode.ChildNodes
            iCnt = Integer.Parse(childRow.Name.Substring(4)) - 1
            strValue = GetValueAttribute(childRow)
            strName = GetObjectNameAttribute(childRow)
            worksheet.Rows(0).Cells(iCnt).Value = strName

            ' Numeric text is stored as Double so Excel treats it as a number; anything else is
            ' stored as a string.
            If IsNumeric(strValue) Then
                worksheet.Rows(indexA).Cells(iCnt).Value = CDbl(strValue)
            Else
                worksheet.Rows(indexA).Cells(iCnt).Value = strValue
            End If

        Next
    End Sub


    ''' <summary>
    ''' Same as PopulateCellByRow with rows and columns swapped: the name goes to column 0 of row
    ''' n-1 for "Celln", and the value goes to column indexA.
    ''' </summary>
    Private Sub PopulateCellByColumn(childNode As XmlNode, indexA As Integer,
                                  worksheet As Worksheet)

        Dim iCnt As Integer = 0
        Dim strValue As String = String.Empty
        Dim strName As String = String.Empty
        For Each childRow As XmlElement In childNode.ChildNodes
            iCnt = Integer.Parse(childRow.Name.Substring(4)) - 1
            strValue = GetValueAttribute(childRow)
            strName = GetObjectNameAttribute(childRow)
            worksheet.Rows(iCnt).Cells(0).Value = strName

            If IsNumeric(strValue) Then
                worksheet.Rows(iCnt).Cells(indexA).Value = CDbl(strValue)
            Else
                worksheet.Rows(iCnt).Cells(indexA).Value = strValue
            End If

        Next
    End Sub

    ''' <summary>
    ''' Depth stops at grandchild; nesting deeper keeps using the grandchild counter.
    ''' </summary>
    Private Sub MoveToNextLevel(bContained As Boolean)
        If bContained = False Then

            If mActiveNodeLevel = NodeLevel.FatherLevel Then
                mActiveNodeLevel = NodeLevel.ChildLevel
            ElseIf mActiveNodeLevel = NodeLevel.ChildLevel Then
                mActiveNodeLevel = NodeLevel.GrandChildLevel
            End If

        End If
    End Sub


    Private Sub MoveToPreviousLevel(bContained As Boolean)
        If bContained = False Then
            If mActiveNodeLevel = NodeLevel.ChildLevel Then
                mActiveNodeLevel = NodeLevel.FatherLevel
            ElseIf mActiveNodeLevel = NodeLevel.GrandChildLevel Then
                mActiveNodeLevel = NodeLevel.ChildLevel
            End If
        End If

    End Sub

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
    ''' These return the counter after adding plus, so the first field after a reset gets 1.
    ''' </summary>
    Private Function IncreaseIndexFatherLevel(Optional plus As Integer = 1) As Object

        mIndexFatherLevel += plus
        Return mIndexFatherLevel
    End Function
    Private Function IncreaseIndexChildLevel(Optional plus As Integer = 1) As Object

        mIndexChildLevel += plus
        Return mIndexChildLevel
    End Function
    Private Function IncreaseIndexGrandChildLevel(Optional plus As Integer = 1) As Integer
        mIndexGrandChildLevel += plus
        Return mIndexGrandChildLevel
    End Function


    ''' <summary>
    ''' Searches only the children of the definition document's second top-level node, and sets the
    ''' attribute on every one that has a direct child named strNodeName.
    ''' </summary>
    Private Sub ChangeAttributeValue(strNodeName As String, strAttributeName As String, strAttributeValue As String)
        Dim xmlChildNode As XmlNode = Nothing

        For Each pdxc As XmlNode In mDefDoc.ChildNodes.Item(1).ChildNodes

            xmlChildNode = pdxc.SelectSingleNode(strNodeName)

            If xmlChildNode IsNot Nothing Then
                SetAttribute(xmlChildNode, strAttributeName, strAttributeValue)
            End If

        Next
    End Sub


    Private Sub SetSpecialAttributes(node As XmlElement)

        SetDataByAttribute(node, "Row")
        SetPerItemAttribute(node, "1")
        SetStartAtAttribute(node, "2")

    End Sub

#End Region
End Class
