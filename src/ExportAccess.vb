' Exports the application's data to a Microsoft Access database file. Save switches the thread to
' the invariant culture and calls GetDataAccessFromXML, which builds the export XML through
' GetDataXML. From that XML it derives a table and column layout twice, once into mDataSet and
' once into an XElement description, and creates the database file from the description. It then
' copies the row values into mDataSet, and ExportImportAccess.PopulateTablesInAccess writes them
' into the file. The overridden element writers tag each exported XML element with Offset, Type
' and Length attributes, and the layout step reads those attributes back.
Imports System.Data.OleDb
Imports System.Activator
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports DataServices
Imports FlarenetApplication.Commodity
Imports Common
Imports FlarenetFramework.XmlUtility
Imports ADODB
Imports ADOX
Imports Common.EntryPoint

Public Class ExportAccess
	Inherits Export

	Private mDataSet As DataSet = Nothing
	Private mDataTable As DataTable = Nothing

	Public Sub New()
	End Sub

    ''' <summary>
    ''' As in the XML export, values are written under the invariant culture, the one the import
    ''' reads them in.
    ''' </summary>
    Public Overrides Sub Save(bWizard As Boolean, version As String)
        ' The current culture is saved here and restored in Finally, so the caller's thread
        ' culture comes back even when the export throws.
        Dim oldCI As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture
        Try
            GetDataAccessFromXML(bWizard)
            ' mDataSet is only filled by GetDataAccessFromXML, so it must run first.
            ExportImportAccess.PopulateTablesInAccess(mDataSet, FileName)
        Catch ex As UnauthorizedAccessException
            ' Only access-denied errors are rethrown with the file path in the message; any other
            ' exception passes through unchanged.
            Throw New UnauthorizedAccessException("Access to path " & FileName & " is denied")
        Finally
            System.Threading.Thread.CurrentThread.CurrentCulture = oldCI
        End Try
    End Sub

    ''' <summary>
    ''' Each call adds a new "Row" element under the node that GetParentNodes returns, so every
    ''' exported record becomes one Row child of its table element.
    ''' </summary>
    Protected Overrides Function GetNodes(defNode As XmlNode) As XmlElement
		Dim RowTag As XmlElement = Nothing

		RowTag = mDataDoc.CreateElement("Row")
		GetParentNodes(defNode).AppendChild(RowTag)

		Return RowTag
	End Function

	Protected Overrides Sub AppendChildToFather(ChildNode As XmlElement, FatherNode As XmlElement, defNode As XmlNode)
		' Type and Length are copied from the definition node onto the data node;
		' CreateAccessDataSet later reads them from the first occurrence of each column name.
		ChildNode.SetAttribute(en_Attribute.Type.ToString, GetTypeAttribute(CType(defNode, XmlElement)))
		ChildNode.SetAttribute(en_Attribute.Length.ToString, GetLengthAttribute(CType(defNode, XmlElement)))
		Call MyBase.AppendChildToFather(ChildNode, FatherNode, defNode)
	End Sub

	''' <summary>
	''' The offset is the property name. Properties marked OneDimensionArrayWithTwoAttribute are
	''' always Text of length 50, whatever their CLR type; all others are mapped by
	''' SetTypeAndLengthAttributes.
	''' </summary>
	Protected Overrides Sub WriteChildElementAttributes(strName As String, node As System.Xml.XmlElement, Optional type As Type = Nothing, Optional p As PropertyInfo = Nothing)
		MyBase.WriteChildElementAttributes(strName, node, type)
		SetOffsetAttribute(node, strName)
		If (p IsNot Nothing) AndAlso (System.Attribute.IsDefined(p, GetType(OneDimensionArrayWithTwoAttribute))) Then
			SetTypeAttribute(node, "Text")
			SetLengthAttribute(node, "50")
		Else
			SetTypeAndLengthAttributes(type, node)
		End If
	End Sub

	''' <summary>
	''' Adds one child per application component, named after the definition node plus a 1-based
	''' index. For a node "MoleFraction" and three components this gives MoleFraction1,
	''' MoleFraction2 and MoleFraction3, each holding the trimmed component name and comp.Item at
	''' the same index, so comp needs at least as many items as there are components.
	''' </summary>
	Protected Overrides Sub HandleFractionProperty(comp As Composition, defFourthLevelNode As XmlNode, node As XmlElement)
		Dim strValue As String = String.Empty
		Dim strSubFractionNode As String = String.Empty

		For idx As Integer = 0 To FlarenetApplication.Instance.GetComponents.Count - 1
			strValue = FlarenetApplication.Instance.GetComponents()(idx).Name.Trim
			strSubFractionNode = defFourthLevelNode.Name & (idx + 1).ToString
			CreatFractionNode(defFourthLevelNode, node, GetCorrectString(comp.Item(idx).ToString), strSubFractionNode, strValue)
		Next
	End Sub

	Protected Overrides Sub HandleCurveProperty(node As XmlElement, defFourthLevelNode As XmlNode, aCurve As DpCurve)
		Dim strOffset As String = GetOffsetAttribute(CType(defFourthLevelNode, XmlElement))
		ParseOffset(strOffset)
		' Nothing is written for this property when the offset string is empty.
		If Not String.IsNullOrEmpty(strOffset) Then
			CreatAndAppendChildToFather(defFourthLevelNode, node, GetCorrectString(aCurve.GetPropertyValue(defFourthLevelNode.Name, 0)), strOffset)
		End If
	End Sub

	Protected Overrides Sub HandleCurvePtProperty(node As XmlElement, defFourthLevelNode As XmlNode, aCurvePt As DpCurvePt)
		Dim strOffset As String = GetOffsetAttribute(CType(defFourthLevelNode, XmlElement))
		ParseOffset(strOffset)

		If Not String.IsNullOrEmpty(strOffset) Then
			' CurveDataPointNo is not read from the point: m_IndexCurvePt is incremented and
			' written, so successive points get successive numbers.
			If defFourthLevelNode.Name.Equals("CurveDataPointNo") Then
				m_IndexCurvePt += 1
				CreatAndAppendChildToFather(defFourthLevelNode, node, m_IndexCurvePt.ToString, strOffset)
			Else
				CreatAndAppendChildToFather(defFourthLevelNode, node, GetCorrectString(aCurvePt.GetPropertyValue(defFourthLevelNode.Name, 0)), strOffset)
			End If
		End If
	End Sub

	Protected Overrides Sub WriteFractionChildElements(strName As String, fathernode As System.Xml.XmlElement, type As System.Type, Optional p As PropertyInfo = Nothing)
		Dim ChildNode As XmlElement = AppendNewNode(fathernode, strName)
		Call MyBase.WriteChildElementAttributes(strName, ChildNode, type)  ' Write normal attributes
		SetOffsetAttribute(ChildNode, strName + "?" + fathernode.Name)  ' add the offset by "?" for fraction child nodes, so that handle fraction in this way: "MolecularMass[0]?MoleFraction"
		SetTypeAndLengthAttributes(type, ChildNode)  ' Write special attributes for Access database
	End Sub

	Protected Overrides Sub WriteCurveChildElements(strName As String, fathernode As System.Xml.XmlElement, type As System.Type, Optional p As PropertyInfo = Nothing)
		Dim ChildNode As XmlElement = AppendNewNode(fathernode, strName)
		Call MyBase.WriteChildElementAttributes(strName, ChildNode, type)  ' Write normal attributes
		SetOffsetAttribute(ChildNode, strName + "%" + fathernode.Name)  ' add the offset by "%" for curve child nodes, so that handle curve in this way: "Curve%UserCurveNo"
		SetTypeAndLengthAttributes(type, ChildNode)  ' Write special attributes for Access database

	End Sub

	Protected Overrides Sub WriteCurvePtChildElements(strName As String, fathernode As System.Xml.XmlElement, type As System.Type, Optional p As PropertyInfo = Nothing)
		' Only MassFlow and PresDrop get the two-level offset, built from the grandparent and
		' parent names. For example, under a parent "Pt" inside "Curve", MassFlow gets the offset
		' "MassFlow%Curve_%Pt".
		If strName.Equals("MassFlow") Or strName.Equals("PresDrop") Then
			Dim ChildNode As XmlElement = AppendNewNode(fathernode, strName)
			MyBase.WriteChildElementAttributes(strName, ChildNode, type) ' Write normal attributes			
			SetOffsetAttribute(ChildNode, strName + "%" & fathernode.ParentNode.Name & "_%" & fathernode.Name) 'add the offset by "%" for curve child nodes, so that handle curve in this way: "Curve%UserCurveNo"
			SetTypeAndLengthAttributes(type, ChildNode) ' Write special attributes for Access database   
		Else
			' Every other curve-point property goes through the generic child writer.
			WriteChildElements(strName, fathernode, type, p)
		End If

	End Sub

	Protected Overrides Sub WriteLoopingElements(pi() As PropertyInfo, oldp As PropertyInfo, node As XmlElement, bContained As Boolean)
		For Each p In pi
			' Properties marked ExcludedAttribute produce no element at all.
			If Not Attribute.IsDefined(p, GetType(ExcludedAttribute)) Then
				WriteElements(p, oldp, node)
			End If
		Next
	End Sub


	Public Sub GetDataAccessFromXML(bWizard As Boolean)
        ' The order matters: GetDataXML fills mDataDocument, the layout is built from it, and only
        ' then can rows be added to the tables.
        GetDataXML(bWizard) 'First we need to get the xml from output database and wizard
        CreateAccessFileAndDataSet()
        TransferDataFromXMLToDataSet()

    End Sub

    Private Sub CreateAccessFileAndDataSet()
		' GetCatalog reads these two attributes back on the 64-bit path, and the whole element is
		' handed to the automation object on the 32-bit path.
		Dim DataSetElement As XElement = New XElement("DataSetStructure", New XAttribute("DatabaseName", Filename), _
														   New XAttribute("ClearDatabase", Clear.ToString))


		CreateAccessDataSet(DataSetElement)
		If Is64bitDataAccess() Then
			CreateAccessDatabase64(DataSetElement)
		Else
			CreateAccessDatabase32(DataSetElement)
		End If

	End Sub

	''' <summary>
	''' Every root child that has children becomes a table. Its columns are the union of the child
	''' names across all of its rows, and the first occurrence of a name decides the column's type.
	''' A name whose first Value equals NoAttributes (case-insensitive) is recorded in NameLists
	''' anyway, so later rows with real values never add that column.
	''' </summary>
	Private Sub CreateAccessDataSet(ByRef DataSetElement As XElement)
		Dim strValue As String = String.Empty

		Dim strTypeValue As String = String.Empty
		Dim strTagValue As String = String.Empty
		Dim strLengthValue As String = String.Empty
		mDataSet = New DataSet

		For Each node As XElement In mDataDocument.Root.Elements

			If node.HasElements Then

				Dim NameLists As New List(Of String)
				' mDataTable is replaced for each table, so after the loop it refers to the last
				' table created.
				mDataTable = New DataTable(node.Name.ToString)
				Dim rowTagEle As XElement = New XElement("Table", New XAttribute("Name", node.Name.ToString))

				mDataSet.Tables.Add(mDataTable)

				For Each subnode As XElement In node.Elements
					For Each child As XElement In subnode.Elements
						If Not NameLists.Contains(child.Name.ToString) Then

							NameLists.Add(child.Name.ToString)

							' Only the attribtues which values not equal "None" will be created into the datable
							strValue = GetAttributeValue(child, en_Attribute.Value.ToString)

							If Not (String.Compare(strValue, NoAttributes, True) = 0) Then

								strTypeValue = GetAttributeValue(child, en_Attribute.Type.ToString)
								strLengthValue = GetAttributeValue(child, en_Attribute.Length.ToString)

								' Create datatable which is as the databat has been created in the wizard
								strTagValue = child.Name.ToString
								Dim columnEle As XElement = New XElement(strTagValue, New XAttribute("Type", strTypeValue), _
																		New XAttribute("Length", strLengthValue))

								' Boolean columns are typed String in the DataSet. A type string
								' outside these five cases still goes into the XML description but
								' adds no DataTable column.
								Select Case strTypeValue
									Case "Text"
										mDataTable.Columns.Add(strTagValue, GetType(System.String))
									Case "Double"
										mDataTable.Columns.Add(strTagValue, GetType(System.Double))
									Case "Boolean"
										mDataTable.Columns.Add(strTagValue, GetType(System.String))
									Case "Long"
										mDataTable.Columns.Add(strTagValue, GetType(System.Int64))
									Case "Integer"
										mDataTable.Columns.Add(strTagValue, GetType(System.Int32))
								End Select

								rowTagEle.Add(columnEle)

							End If

						End If
					Next
				Next

				DataSetElement.Add(rowTagEle)

			End If

		Next

	End Sub

	Private Sub CreateAccessDatabase64(DSElement As XElement)

		Dim cat As ADOX.Catalog = Nothing
		cat = GetCatalog(DSElement)


		' Each Table element becomes an ADOX table. Text and Boolean become adVarWChar with the
		' recorded length (50 from SetTypeAndLengthAttributes); Long and Integer both become
		' adInteger; every column is nullable.
		For Each tableEle In DSElement.Elements
			Dim newTable = New Table
			newTable.ParentCatalog = cat
			newTable.Name = tableEle.Attribute("Name").Value
			Dim name As String = String.Empty
			Dim type As String = String.Empty
			Dim length As String = String.Empty

			For Each columnEle In tableEle.Elements
				name = columnEle.Name.ToString
				type = columnEle.Attribute("Type").Value
				length = columnEle.Attribute("Length").Value

				Select Case type

					Case "Text"
						newTable.Columns.Append(name, ADOX.DataTypeEnum.adVarWChar, length)
						newTable.Columns(name).Attributes = ADOX.ColumnAttributesEnum.adColNullable
					Case "Double"
						newTable.Columns.Append(name, ADOX.DataTypeEnum.adDouble, length)
						newTable.Columns(name).Attributes = ADOX.ColumnAttributesEnum.adColNullable ' 2 means data could be NULL value
					Case "Boolean"
						newTable.Columns.Append(name, ADOX.DataTypeEnum.adVarWChar, length)
						newTable.Columns(name).Attributes = ADOX.ColumnAttributesEnum.adColNullable
					Case "Long"
						newTable.Columns.Append(name, ADOX.DataTypeEnum.adInteger, length)
						newTable.Columns(name).Attributes = ADOX.ColumnAttributesEnum.adColNullable
					Case "Integer"
						newTable.Columns.Append(name, ADOX.DataTypeEnum.adInteger, length)
						newTable.Columns(name).Attributes = ADOX.ColumnAttributesEnum.adColNullable
				End Select

			Next
			cat.Tables.Append(newTable)
		Next
		' Both GetCatalog paths leave the catalog connected, and the connection is closed here
		' before PopulateTablesInAccess opens the file again.
		If cat.ActiveConnection IsNot Nothing Then
			CType(cat.ActiveConnection, ADODB.Connection).Close()
		End If

	End Sub

	Private Sub CreateAccessDatabase32(DSElement As XElement)


		Try
			' The COM object receives the same table and column description as the 64-bit path,
			' serialized as a string.
			Dim automation As Object = CreateObject(Access32ProgID)

			automation.CreateAccessDataBase(DSElement.ToString)
		Finally
		End Try
	End Sub

	Private Function GetCatalog(DSElement As XElement) As Catalog

		Dim databaseName As String = DSElement.Attribute("DatabaseName").Value
		' Clear.ToString gives "True" or "False", so the lower-cased comparison maps them to 1 or
		' 0.
		Dim ClearDatabase As Integer = If(DSElement.Attribute("ClearDatabase").Value.ToLower.Equals("true") = True, 1, 0)

		Dim connectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & databaseName & ";"
		Dim cat = New ADOX.Catalog

		' Clearing deletes any existing file, then creates a new one. Create sits in Finally, so
		' it is still attempted if the delete throws, and that exception is raised afterwards.
		If ClearDatabase Then
			Try
				If File.Exists(databaseName) Then
					File.Delete(databaseName)
				End If
			Finally
				cat.Create(connectionString)
			End Try
		Else

			' Without clearing, the existing file is opened and its connection is attached to the
			' catalog, so new tables are appended to it.
			Dim con = New ADODB.Connection
			con.Provider = "MSDASQL"
			con.Open(connectionString)
			cat.ActiveConnection = con
			con = Nothing
		End If

		Return cat
	End Function

	''' <summary>
	''' Table names are compared case-insensitively; when nothing matches, the function falls
	''' through and returns the default False.
	''' </summary>
	Private Function HasDuplicatedTableName(cat As Catalog, node As XmlNode) As Boolean
		For Each t As ADOX.Table In cat.Tables
			If String.Compare(t.Name, node.Name, True) = 0 Then
				Return True
			End If
		Next

	End Function


	''' <summary>
	''' Each Row element becomes one DataRow in the table of the same name. An empty value is
	''' skipped for Double, Int64 and Int32 columns, leaving DBNull, but kept as an empty string for
	''' text columns. For example, Value="" gives DBNull in a Double column and "" in a Text column.
	''' </summary>
	Private Sub TransferDataFromXMLToDataSet()
		Dim newRow As DataRow
		Dim dt As DataTable = Nothing

		Dim val As String = String.Empty
		Dim valTagName As String = String.Empty

		For Each tableEle As XElement In mDataDocument.Root.Elements
			If tableEle.HasElements Then
				dt = mDataSet.Tables(tableEle.Name.ToString)
				If dt IsNot Nothing Then

					For Each rowEle As XElement In tableEle.Elements
						newRow = dt.NewRow

						For Each columnEle As XElement In rowEle.Elements
							val = GetAttributeValue(columnEle, en_Attribute.Value.ToString)
							valTagName = columnEle.Name.ToString
							Dim column As DataColumn = dt.Columns(valTagName)
							' The column is Nothing for names that were left out of the layout,
							' and their values are dropped.
							If column IsNot Nothing AndAlso (Not String.IsNullOrEmpty(val) OrElse Not (column.DataType.Equals(GetType(System.Double)) OrElse column.DataType.Equals(GetType(System.Int64)) OrElse column.DataType.Equals(GetType(System.Int32)))) Then
								If column.DataType.Equals(GetType(System.Boolean)) Then
									' A Boolean column would take the value as a VB6 integer,
									' converted via CShort and VB6IntToBool.
									newRow.Item(valTagName) = VB6IntToBool(CShort(val))
								Else
									newRow.Item(valTagName) = val
								End If
							End If
						Next
						' Rows are added even when none of their values matched a column.
						dt.Rows.Add(newRow)
					Next
				End If
			End If
		Next

	End Sub

	''' <summary>
	''' Maps CLR types and their SimVar wrappers to Access type names. Text gets length 50 and every
	''' other type gets 0. Enums, and generics with a single enum argument such as ValueUnit(Of T),
	''' map to Long. Any other type gets no Type or Length attribute.
	''' </summary>
	Private Sub SetTypeAndLengthAttributes(type As Type, node As System.Xml.XmlElement)
		If type.Equals(GetType(System.String)) OrElse type Is GetType(StringSimVar) Then
			SetTypeAttribute(node, "Text")
			SetLengthAttribute(node, "50")
		ElseIf type.Equals(GetType(System.Double)) OrElse type Is GetType(DoubleSimVar) Then
			SetTypeAttribute(node, "Double")
			SetLengthAttribute(node, "0")
		ElseIf type.Equals(GetType(System.Boolean)) OrElse type Is GetType(BooleanSimVar) Then
			SetTypeAttribute(node, "Boolean")
			SetLengthAttribute(node, "0")
		ElseIf type.Equals(GetType(System.Int64)) Then
			SetTypeAttribute(node, "Long")
			SetLengthAttribute(node, "0")
		ElseIf type.Equals(GetType(System.Int32)) OrElse type Is GetType(IntegerSimVar) Then
			SetTypeAttribute(node, "Integer")
			SetLengthAttribute(node, "0")
		ElseIf type.BaseType.Equals(GetType(System.Enum)) Then ' also check the enum type
			SetTypeAttribute(node, "Long")
			SetLengthAttribute(node, "0")
		ElseIf type.IsGenericType AndAlso type.GetGenericArguments.Length = 1 AndAlso type.GetGenericArguments()(0).BaseType.Equals(GetType(System.Enum)) Then
			' for generic type, such as ValueUnit(Of T), for Value - get T from ValueUnit, then find the base type
			' WaveLength, is handled as SharedTypeVariable
			SetTypeAttribute(node, "Long")
			SetLengthAttribute(node, "0")
		End If
	End Sub

	Private Sub CreatFractionNode(defFourthLevelNode As System.Xml.XmlNode, node As System.Xml.XmlElement, value As String, nodeName As String, strName As String)

		' Name holds the component's name and Value holds its fraction; AppendChildToFather then
		' adds Type and Length from the definition node.
		Dim componentNode As XmlElement = mDataDoc.CreateElement(nodeName)
		SetNameAttribute(componentNode, strName)
		SetValueAttribute(componentNode, value)
		AppendChildToFather(componentNode, node, defFourthLevelNode)

	End Sub
End Class
