' Writes the application's data to an XML file by overriding hooks of Export. Save builds the data
' under the invariant culture. Unless Clear is set, it then reloads the existing file and merges
' that file's blocks into the new document before saving. Element-writing overrides tag elements
' with an ItemTag attribute, and the fraction, curve and curve-point overrides give child elements
' an offset key that joins the property name to parent names.
Imports System.Globalization
Imports System.Xml
Imports System.Reflection
Imports System.Xml.Linq

Public Class ExportXML
    Inherits Export

    Public Overrides Sub Save(bWizard As Boolean, ByVal version As String)
        ' The caller's culture is kept so it can be put back after both failure and success, and
        ' the invariant culture keeps numbers and dates written during the export independent of
        ' regional settings.
        Dim oldCI As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture

        Try
            Try
                ' The new data is built first, so when Clear is unset the existing file is only
                ' loaded once the new document is already in memory.
                GetDataXML(bWizard)
                If Not Clear Then
                    ' The blocks already in the file stay, ahead of the new ones.
                    GetInitialiseDataXML()
                    mDataDocument.Root.AddFirst(XElement.Parse(mDataRoot.OuterXml).Elements())
                End If
                mDataDocument.Save(FileName)
            Catch ex1 As UnauthorizedAccessException
                Throw New UnauthorizedAccessException("Access to path " & FileName & " is denied")
            End Try
        Catch ex As System.Exception
            System.Threading.Thread.CurrentThread.CurrentCulture = oldCI
            Throw New Exception(ex.Message)
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = oldCI
    End Sub
    Public Overrides Sub HandleContainedChildNode(SourceNode As XElement, newNode As XElement)
        ' After the base behaviour, the source's ItemTag attribute is copied so the new element
        ' keeps the same tag.
        MyBase.HandleContainedChildNode(SourceNode, newNode)
        Dim strItemTag As String=XmlUtility.GetAttributeValue(SourceNode, Common.en_Attribute.ItemTag.ToString())
        XmlUtility.SetAttributeValue(newNode, Common.en_Attribute.ItemTag.ToString(), strItemTag)

    End Sub

    Protected Overrides Function GetNodes(defNode As XmlNode) As XmlElement
        Dim node As XmlElement = Nothing
        ' The element is named after the definition node's ItemTag attribute and hung under
        ' whatever parent GetParentNodes returns for that definition.
        node = mDataDoc.CreateElement(GetItemTagAttribute(defNode))
        GetParentNodes(defNode).AppendChild(node)
        Return node
    End Function

    Protected Overrides Sub WriteChildElementAttributes(strName As String, node As XmlElement, Optional type As Type = Nothing, Optional p As PropertyInfo = Nothing)
        MyBase.WriteChildElementAttributes(strName, node, type)

        SetOffsetAttribute(node, strName)
    End Sub

    Protected Overrides Sub HandleFractionProperty(comp As Composition, defFourthLevelNode As XmlNode, node As XmlElement)
        Dim strCurrNodeName As String = String.Empty
        Dim strName As String = String.Empty
        Dim iIndex As Integer = 0
        ' There is one child per component, walked in composition order, so comp must hold at
        ' least as many entries as there are components. Names carry a 1-based index: with three
        ' components and a definition named Frac, the children are Frac1, Frac2 and Frac3.
        For iIndex = 0 To FlarenetApplication.Instance.GetComponents().Count - 1
            strName = FlarenetApplication.Instance.GetComponents()(iIndex).Name.Trim
            strCurrNodeName = defFourthLevelNode.Name & (iIndex + 1).ToString
            CreatFractionNode(defFourthLevelNode, node, GetCorrectString(comp(iIndex).ToString), strCurrNodeName, strName)
        Next
    End Sub

    Protected Overrides Sub HandleCurveProperty(node As XmlElement, defFourthLevelNode As XmlNode, aCurve As DpCurve)
        Dim strOffset As String = GetOffsetAttribute(defFourthLevelNode)
        ParseOffset(strOffset)

        ' Without an offset on the definition node nothing is written, and otherwise the value at
        ' index 0 is appended at that offset.
        If Not String.IsNullOrEmpty(strOffset) Then
            CreatAndAppendChildToFather(defFourthLevelNode, node, GetCorrectString(aCurve.GetPropertyValue(defFourthLevelNode.Name, 0)), strOffset)
        End If
    End Sub

    Protected Overrides Sub HandleCurvePtProperty(node As XmlElement, defFourthLevelNode As XmlNode, aCurvePt As DpCurvePt)
        Dim strOffset As String = GetOffsetAttribute(defFourthLevelNode)
        ParseOffset(strOffset)

        If Not String.IsNullOrEmpty(strOffset) Then
            If defFourthLevelNode.Name.Equals("CurveDataPointNo") Then
                ' The point number comes from a running counter incremented before use, so a
                ' counter at 0 writes 1 for the first point.
                m_IndexCurvePt += 1
                CreatAndAppendChildToFather(defFourthLevelNode, node, m_IndexCurvePt.ToString(), strOffset)
            Else
                CreatAndAppendChildToFather(defFourthLevelNode, node, GetCorrectString(aCurvePt.GetPropertyValue(defFourthLevelNode.Name, 0)), strOffset)
            End If
        End If
    End Sub

    Protected Overrides Sub WriteFractionChildElements(strName As String, fathernode As XmlElement, type As Type, Optional p As PropertyInfo = Nothing)
        Dim xmlnode As XmlElement = AppendNewNode(fathernode, strName)

        MyBase.WriteChildElementAttributes(strName, xmlnode, type)
        ' Fraction offsets join property and parent with "?", so property A under parent B gives
        ' "A?B".
        SetOffsetAttribute(xmlnode, strName & "?" & fathernode.Name)
    End Sub

    Protected Overrides Sub WriteCurveChildElements(strName As String, fathernode As XmlElement, type As Type, Optional p As PropertyInfo = Nothing)
        Dim xmlnode As XmlElement = AppendNewNode(fathernode, strName)
        MyBase.WriteChildElementAttributes(strName, xmlnode, type)
        ' Curve offsets use "%", so A under B gives "A%B".
        SetOffsetAttribute(xmlnode, strName & "%" & fathernode.Name)
    End Sub

    Protected Overrides Sub WriteCurvePtChildElements(strName As String, fathernode As XmlElement, type As Type, Optional p As PropertyInfo = Nothing)
        ' Only these two properties get their own element, with the offset built from grandparent
        ' and parent: A under B, whose parent is C, gives "A%C_%B". Other point properties go
        ' through WriteChildElements with no offset set here.
        If strName.Equals("MassFlow") Or strName.Equals("PresDrop") Then
            Dim xmlnode As XmlElement = AppendNewNode(fathernode, strName)
            MyBase.WriteChildElementAttributes(strName, xmlnode, type)
            SetOffsetAttribute(xmlnode, strName & "%" & fathernode.ParentNode.Name & "_%" & fathernode.Name)
        Else
            WriteChildElements(strName, fathernode, type, p)
        End If

    End Sub
    Protected Overrides Sub WriteElementAttributes(node As XmlElement, strObjectName As String, strItemTag As String, strContained As String)
        MyBase.WriteElementAttributes(node, strObjectName, strItemTag, strContained)
        SetItemTagAttribute(node, strItemTag)
    End Sub
    Protected Overrides Sub WriteLoopingElements(pi() As System.Reflection.PropertyInfo, oldp As System.Reflection.PropertyInfo, node As System.Xml.XmlElement, bContained As Boolean)
        For Each p As System.Reflection.PropertyInfo In pi
            ' Properties marked with ExcludedAttribute are left out of the export.
            If Not System.Attribute.IsDefined(p, GetType(ExcludedAttribute)) Then
                WriteElements(p, oldp, node)
            End If
        Next
    End Sub

    Protected Overrides Sub WriteFatherElementAttributes(xmlnode As Xml.XmlElement, node As KeyValuePair(Of String, Type))
        MyBase.WriteFatherElementAttributes(xmlnode, node)
        SetItemTagAttribute(xmlnode, node.Value.Name)
    End Sub

    Protected Overrides Sub WritePFDLayoutElementAttributes(xmlchildnode As Xml.XmlElement)
        MyBase.WritePFDLayoutElementAttributes(xmlchildnode)
        SetItemTagAttribute(xmlchildnode, "PFDItem")
    End Sub

    Protected Overrides Sub GetInitialiseDataXML()
        mDataDoc = New XmlDocument()
        If Me.Clear Then
            MyBase.GetInitialiseDataXML()
        Else
            ' The loaded root must already have a Created attribute, or the lookup yields Nothing
            ' and the assignment throws. The short date uses the current culture, which is the
            ' invariant one when this is reached through Save.
            mDataDoc.Load(FileName)
            mDataRoot = mDataDoc.DocumentElement
            mDataRoot.Attributes("Created").Value = DateTime.Today.ToShortDateString()
        End If
    End Sub

    Private Sub CreatFractionNode(defFourthLevelNode As XmlNode, node As XmlElement, value As String, strNodeName As String, strName As String)
        Dim child As XmlElement = mDataDoc.CreateElement(strNodeName)

        ' Name and value are stored as attributes, and placement under node follows the definition
        ' through AppendChildToFather.
        SetNameAttribute(child, strName)
        SetValueAttribute(child, value)

        AppendChildToFather(child, node, defFourthLevelNode)
    End Sub


End Class
