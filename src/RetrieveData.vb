' Builds System.Data tables and data sets from the loaded case (components, scenarios, pipes,
' nodes, sources, fittings, results, compositions, messages and database rows) so they can be
' shown, exported or printed. Most builders start from ReadFormat, which asks XmlUtility for a
' preformatted table whose columns carry ExtendedProperties such as DataType, DataKey and
' UnitType. The builder then walks the case objects and chooses each cell by those keys, or by
' fixed column position. Cell values pass through ProcessCellValue, which turns enums, booleans,
' doubles and the value -32767 into display text. Many tables also store a "Comps", "Scens" or
' "UOs" dictionary from row index to the source object. The "Nullable" variants then turn
' empty-string cells into Nothing.
Imports Belnelia.ExportUtils

''' <summary>
''' Holds no case data of its own: each builder reads the application instance at call time, so two
''' calls can return different tables if the case or scenario changed in between.
''' </summary>
Public Class RetrieveData


    Public DocumentNavigator As Xml.XPath.XPathNavigator
    ''' <summary>
    ''' Passed to XmlUtility.ReadFormat with every format request; it stays Nothing unless a caller
    ''' assigns a font.
    ''' </summary>
    Public DefaultPrintingFont As Drawing.Font
    ''' <summary>
    ''' Passed unchanged to XmlUtility.ReadFormat along with the font and row height, so a change
    ''' affects every table built afterwards.
    ''' </summary>
    Public VerticalCellLeeway As Single = 10
    ''' <summary>
    ''' Default row height handed to XmlUtility.ReadFormat; zero until a caller sets it.
    ''' </summary>
    Public DefaultRowHeight As Integer = 0

    ''' <summary>
    ''' Produces one row per component, in the order GetComponents returns them. Only columns whose
    ''' DataType is "Property" (any casing) are read from the component; every other column is set
    ''' to an empty string rather than left as DBNull. Row n is keyed as n in the "Comps"
    ''' dictionary, so a caller can map a selected row back to its Component object.
    ''' </summary>
    Public Function GetComponentDataTable() As DataTable
        Dim table As DataTable = ReadFormat("Component")
        Dim tabCompDictionary As Dictionary(Of Integer, Component) = New Dictionary(Of Integer, Component)
        Dim Id As Integer = 0

        For Each comp As Component In FlarenetApplication.Instance.GetComponents()
            Dim row As DataRow = table.NewRow

            For Each col As DataColumn In table.Columns
                Dim datatype As String = CStr(col.ExtendedProperties("DataType"))
                Dim datakey As String = CStr(col.ExtendedProperties("DataKey"))
                ' Starting from String.Empty means non-property columns hold empty text, which the
                ' Nullable variant later recognises and replaces.
                Dim cellvalue As Object = String.Empty

                If String.Compare(datatype, "Property", True) = 0 Then
                    ' A DataKey of "id" in any casing is upper-cased before the lookup, so "Id" or
                    ' "id" from the format reaches GetPropertyValue as "ID"; other keys pass
                    ' through as written.
                    If String.Compare(datakey, "id", True) = 0 Then datakey = datakey.ToUpper()
                    cellvalue = ProcessCellValue(comp.GetPropertyValue(datakey))
                End If

                row(col.Ordinal) = cellvalue
            Next

            ' Id counts rows added so far, so key n matches table.Rows(n) only as long as rows are
            ' not later removed or reordered.
            tabCompDictionary.Add(Id, comp)
            table.Rows.Add(row)
            Id = Id + 1
        Next
        table.ExtendedProperties("Comps") = tabCompDictionary
        Return table
    End Function

    ''' <summary>
    ''' Returns the GetComponentDataTable result with every cell that equals String.Empty set to
    ''' Nothing. Equals is called on the cell value, so a cell holding DBNull or a non-string value
    ''' is left as it is.
    ''' </summary>
    Public Function GetNullableComponentDataTable() As DataTable
        Dim table As DataTable = GetComponentDataTable()

        For Each Row As DataRow In table.Rows
            For Each Column As DataColumn In table.Columns
                If Row(Column).Equals(String.Empty) Then Row(Column) = Nothing
            Next
        Next
        Return table

    End Function


    ''' <summary>
    ''' Same pattern as the component table, but over the application's scenarios and with the
    ''' row-to-Scenario dictionary stored under "Scens"; the "id" upper-casing is not applied here.
    ''' </summary>
    Public Function GetScenarioDataTable() As DataTable
        Dim table As DataTable = ReadFormat("Scenario")
        Dim tabScenarioDictionary As Dictionary(Of Integer, Scenario) = New Dictionary(Of Integer, Scenario)
        Dim Id As Integer = 0
        For Each scen As Scenario In FlarenetApplication.Instance.GetScenarios
            Dim row As DataRow = table.NewRow

            For Each col As DataColumn In table.Columns
                Dim datatype As String = CStr(col.ExtendedProperties("DataType"))
                Dim datakey As String = CStr(col.ExtendedProperties("DataKey"))
                Dim cellvalue As Object = String.Empty

                If String.Compare(datatype, "Property", True) = 0 Then
                    cellvalue = ProcessCellValue(scen.GetPropertyValue(datakey))
                End If

                row(col.Ordinal) = cellvalue
            Next

            tabScenarioDictionary.Add(Id, scen)
            table.Rows.Add(row)
            Id = Id + 1
        Next
        table.ExtendedProperties("Scens") = tabScenarioDictionary
        Return table
    End Function

    ''' <summary>
    ''' Builds the same intermediate table as GetScenarioDataTable and then copies it into a new
    ''' table with extra columns. The new column order is: the first format column, a Calculate
    ''' check column, the active source count, two flow columns per FlareTip, the remaining format
    ''' columns, and finally one Boolean column per source. The three helper calls must run in this
    ''' order. InsertColumnsToTable creates the columns and copies the rows,
    ''' PopulateTableWithOtherData fills rows that must already exist, and PopulateTableWithSources
    ''' appends its columns last so they end up on the right.
    ''' </summary>
    Public Function GetViewScenarioDataTable() As DataTable
        Dim table As DataTable = ReadFormat("Scenario")
        Dim tabScenarioDictionary As Dictionary(Of Integer, Scenario) = New Dictionary(Of Integer, Scenario)
        Dim Id As Integer = 0

        For Each scen As Scenario In FlarenetApplication.Instance.GetScenarios
            Dim row As DataRow = table.NewRow

            For Each col As DataColumn In table.Columns
                Dim datatype As String = CStr(col.ExtendedProperties("DataType"))
                Dim datakey As String = CStr(col.ExtendedProperties("DataKey"))
                Dim cellvalue As Object = String.Empty

                If String.Compare(datatype, "Property", True) = 0 Then
                    cellvalue = ProcessCellValue(scen.GetPropertyValue(datakey))
                End If

                row(col.Ordinal) = cellvalue
            Next

            tabScenarioDictionary.Add(Id, scen)
            table.Rows.Add(row)
            Id = Id + 1
        Next
        table.ExtendedProperties("Scens") = tabScenarioDictionary

        ' newTable does not come from ReadFormat, so its columns only have the extended properties
        ' that TransferColumnInfo or InsertColumnsToTable give them.
        Dim newTable As DataTable = New DataTable

        InsertColumnsToTable(newTable, table)
        PopulateTableWithOtherData(newTable, table)
        PopulateTableWithSources(newTable, table)

        Return newTable
    End Function

    ''' <summary>
    ''' Applies the empty-string-to-Nothing pass to the view table. The Calculate, count and source
    ''' cells hold Boolean, Int32 or DBNull values that never equal String.Empty, so only text cells
    ''' are affected.
    ''' </summary>
    Public Function GetNullableViewScenarioDataTable() As DataTable
        Dim table As DataTable = GetViewScenarioDataTable()
        For Each Row As DataRow In table.Rows
            For Each Column As DataColumn In table.Columns
                If Row(Column).Equals(String.Empty) Then Row(Column) = Nothing
            Next
        Next
        Return table
    End Function

    ''' <summary>
    ''' Lays out newTable's columns around the format columns of table and then copies its rows.
    ''' With format columns A, B, C and two flare tips T1 and T2, the result is A, Calculate,
    ''' NumberofActiveSources, T1 mass flow, T1 volume flow, T2 mass flow, T2 volume flow, B, C. The
    ''' "Scens" dictionary is shared, so newTable row i still maps to the same Scenario as row i of
    ''' table.
    ''' </summary>
    Private Sub InsertColumnsToTable(ByVal newTable As DataTable, ByVal table As DataTable)
        Dim ColumnName As String = String.Empty

        ' Create column with the nb of active source
        ' Every other item in orginal table needs to be 
        ' translated to the new table
        newTable.ExtendedProperties("Scens") = table.ExtendedProperties("Scens")
        ' Column 0 is transferred before anything is inserted so it stays first; the loop further
        ' down copies the rest starting from column 1.
        TransferColumnInfo(0, newTable, table)

        ' Typed Boolean, with a DataKey naming the Scenario property it mirrors;
        ' PopulateTableWithOtherData fills it from Scenario.CalculateMe using the same resource
        ' text as the lookup name.
        Dim BoolColumn As DataColumn = newTable.Columns.Add(FnetResources.Resources.Calculate, GetType(Boolean))
        BoolColumn.ExtendedProperties("DataKey") = "CalculateMe"

        ' Int32 column named by the NumberofActiveSources resource text;
        ' PopulateTableWithOtherData finds it again by that exact text, so the name and the lookup
        ' must stay in step.
        newTable.Columns.Add(FnetResources.Resources.NumberofActiveSources, GetType(System.Int32))

        ' Two String columns per FlareTip, named by formatting the TotalFlowrate and VolumeFlow
        ' resource patterns with the tip name under the invariant culture.
        ' PopulateTableWithOtherData rebuilds these names the same way to find the columns. If two
        ' tips format to the same name, the second Add raises a duplicate column name exception.
        For Each s As FlareTip In FlarenetApplication.Instance.GetUnitOps.OfType(Of FlareTip)()
            ColumnName = String.Format(Globalization.CultureInfo.InvariantCulture, FnetResources.Resources.TotalFlowrate, s.Name)
            Dim flowcol As DataColumn = newTable.Columns.Add(ColumnName, GetType(System.String))
            ' UnitType tags each flow column with its quantity kind, as TransferColumnInfo does
            ' for the copied format columns.
            flowcol.ExtendedProperties("UnitType") = "MassFlow"

            ColumnName = String.Format(Globalization.CultureInfo.InvariantCulture, FnetResources.Resources.VolumeFlow, s.Name)
            Dim VolFlowCol As DataColumn = newTable.Columns.Add(ColumnName, GetType(System.String))
            VolFlowCol.ExtendedProperties("UnitType") = "VolumeFlow"
        Next


        For i As Integer = 1 To table.Columns.Count - 1 Step 1
            TransferColumnInfo(i, newTable, table)
        Next

        ' Rows are copied only after all columns exist. The flow and Calculate cells start as
        ' DBNull and are filled by PopulateTableWithOtherData.
        TransferRowInfo(newTable, table)
    End Sub


    ''' <summary>
    ''' Appends a column with the same name as column i of table but with the default String type.
    ''' Only UnitType, DataKey and ColumnType are copied, so other extended properties such as
    ''' DataType are not carried into newTable.
    ''' </summary>
    Private Sub TransferColumnInfo(ByVal i As Integer, ByVal newTable As DataTable, ByVal table As DataTable)
        Dim column As DataColumn = newTable.Columns.Add(table.Columns(i).ColumnName)
        column.ExtendedProperties("UnitType") = table.Columns(i).ExtendedProperties("UnitType")
        column.ExtendedProperties("DataKey") = table.Columns(i).ExtendedProperties("DataKey")
        column.ExtendedProperties("ColumnType") = table.Columns(i).ExtendedProperties("ColumnType")
    End Sub

    ''' <summary>
    ''' Copies cells by column name rather than by ordinal because the inserted columns shift
    ''' ordinals in newTable. For example, column 1 of table lands at ordinal 3 + 2 × the number of
    ''' flare tips, so with two tips it becomes ordinal 7. Values are stored in the String-typed
    ''' copies as text.
    ''' </summary>
    Private Sub TransferRowInfo(ByVal newTable As DataTable, ByVal table As DataTable)
        Dim row As DataRow = Nothing
        Dim ColumnName As String = String.Empty
        Dim TableColumnIndex As String = String.Empty
        For i As Integer = 0 To table.Rows.Count - 1 Step 1
            row = newTable.NewRow
            For j As Integer = 0 To table.Columns.Count - 1 Step 1
                ColumnName = table.Columns(j).ColumnName
                row(ColumnName) = table.Rows(i).Item(j)
            Next
            newTable.Rows.Add(row)
        Next
    End Sub

    ''' <summary>
    ''' Fills the Calculate cell, the active source count and the flare tip flow cells for each
    ''' scenario row. Row i is matched to its Scenario through key i of the "Scens" dictionary,
    ''' which relies on TransferRowInfo having kept the original row order. NbOfActiveSource counts
    ''' the SourceData entries whose Ignored flag is False; for example, three sources with one
    ''' ignored give 2.
    ''' </summary>
    Private Sub PopulateTableWithOtherData(ByVal newTable As DataTable, ByVal table As DataTable)
        Dim NbOfRows As Integer = table.Rows.Count
        Dim NbOfActiveSource As Integer
        Dim totalflowcol As String = String.Empty

        For i As Integer = 0 To NbOfRows - 1 Step 1
            ' "Scens" is read back as Object, so the (i) index is resolved late-bound against the
            ' dictionary's Item property and returns the Scenario stored for that row.
            Dim currentScenario As Scenario = newTable.ExtendedProperties("Scens")(i)
            Dim Sources As List(Of SourceData) = currentScenario.SourceData
            For Each sourcedata As SourceData In Sources
                If Not sourcedata.Ignored Then
                    NbOfActiveSource = NbOfActiveSource + 1
                End If
            Next

            newTable.Rows(i)(FnetResources.Resources.NumberofActiveSources) = NbOfActiveSource
            newTable.Rows(i)(FnetResources.Resources.Calculate) = currentScenario.CalculateMe
            'Check also the calc row option.
            For Each s As FlareTip In FlarenetApplication.Instance.GetUnitOps.OfType(Of FlareTip)()
                ' Tips without any connection are skipped, and their flow cells stay DBNull. For a
                ' connected tip, the unit at its AtStartPoint connection is cast to Pipe, and the
                ' first Result of this scenario whose SegmentName equals that pipe's name supplies
                ' both values.
                If s.ConnectionDictionary.Count <> 0 Then
                    For Each res As Result In currentScenario.Results
                        Dim pipe As Pipe = CType(s.ConnectionDictionary(ConnectionPosition.AtStartPoint).ParentUnitOperation, Pipe)
                        If res.SegmentName = pipe.Name Then
                            totalflowcol = String.Format(Globalization.CultureInfo.InvariantCulture, FnetResources.Resources.TotalFlowrate, s.Name)
                            newTable.Rows(i)(totalflowcol) = ProcessCellValue(res.MassFlow.Value)
                            totalflowcol = String.Format(Globalization.CultureInfo.InvariantCulture, FnetResources.Resources.VolumeFlow, s.Name)
                            ' Phase(1, 1) supplies the density. When it is Nothing the search
                            ' stops, so the mass flow already written stays and the volume flow
                            ' cell remains DBNull.
                            Dim phase As Phase = res.Phase(1, 1)
                            If phase Is Nothing Then
                                Exit For
                            End If
                            ' Volume flow is mass flow divided by that phase's density, formatted
                            ' by ProcessCellValue with the default "n3". For example, 12.5 / 2.5
                            ' gives 5, shown as "5.000" under an English culture.
                            newTable.Rows(i)(totalflowcol) = ProcessCellValue(res.MassFlow.Value / phase.Density.Value)
                            Exit For
                        End If
                    Next
                End If
            Next


            ' Reset here so the count does not carry over into the next scenario's row.
            NbOfActiveSource = 0
        Next
    End Sub


    ''' <summary>
    ''' Adds one Boolean column per source and sets each scenario row's cell to that source's
    ''' Ignored flag, so True means the source is ignored. Column names come only from the first
    ''' scenario's SourceData, so later scenarios must use source names that scenario 0 also lists,
    ''' or the row assignment finds no column.
    ''' </summary>
    Private Sub PopulateTableWithSources(ByVal newTable As DataTable, ByVal table As DataTable)
        ' For the header
        Dim NbOfRows As Integer = table.Rows.Count
        ' With no rows, no source columns are added and the "Scens" lookup at key 0 is never
        ' attempted.
        If newTable.Rows.Count > 0 Then
            Dim FirstScenario As Scenario = newTable.ExtendedProperties("Scens")(0)
            Dim Sources As List(Of SourceData) = FirstScenario.SourceData
            For Each sourcedata As SourceData In Sources

                Dim BooleanColumn As DataColumn = newTable.Columns.Add(sourcedata.SourceName, GetType(Boolean))
                ' DataKey "Source" tags these columns, so a consumer can tell them apart from the
                ' Calculate column, which has a Boolean type too.
                BooleanColumn.ExtendedProperties("DataKey") = "Source"
            Next

            For i As Integer = 0 To NbOfRows - 1 Step 1
                Dim scen As Scenario = newTable.ExtendedProperties("Scens")(i)

                For Each source As SourceData In scen.SourceData
                    newTable.Rows(i)(source.SourceName) = source.Ignored
                Next
            Next

        End If


    End Sub


    ''' <summary>
    ''' Lists fittings grouped by pipe. Each pipe with at least one fitting yields one row per
    ''' fitting, in the pipe's Fittings order. Only the first row of a group carries the pipe's
    ''' Property columns and its upstream and downstream names; later rows leave those cells empty
    ''' and show only the fitting's ItemName under the "list" key. For example, a pipe with three
    ''' fittings produces three rows, with the pipe data on the first. No row-to-object dictionary
    ''' is stored for this table.
    ''' </summary>
    Public Function GetFittingDataTable() As DataTable
        Dim table As DataTable = ReadFormat("Fittings")

        For Each pipe As Pipe In FlarenetApplication.Instance.GetUnitOps.OfType(Of Pipe)()
            If pipe.Fittings.Count > 0 Then
                ' usn and dsn are the ToString text of the units connected at the pipe's start and
                ' end, or empty when that end has no connection.
                Dim usn As String = ""
                If pipe.ConnectionDictionary.ContainsKey(ConnectionPosition.AtStartPoint) Then
                    usn = pipe.ConnectionDictionary(ConnectionPosition.AtStartPoint).ParentUnitOperation.ToString()
                End If
                Dim dsn As String = ""
                If pipe.ConnectionDictionary.ContainsKey(ConnectionPosition.AtEndPoint) Then
                    dsn = pipe.ConnectionDictionary(ConnectionPosition.AtEndPoint).ParentUnitOperation.ToString()
                End If

                ' index counts fittings within the current pipe and restarts at 0 for each pipe,
                ' which is what limits the pipe data to the group's first row.
                Dim index As Integer = 0

                For Each fitting As Fitting In pipe.Fittings
                    Dim row As DataRow = table.NewRow

                    For Each col As DataColumn In table.Columns
                        Dim datatype As String = CStr(col.ExtendedProperties("DataType"))
                        Dim datakey As String = CStr(col.ExtendedProperties("DataKey"))
                        ' cellvalue is a String here, so pipe property values are converted to
                        ' text directly rather than through ProcessCellValue formatting.
                        Dim cellvalue As String = String.Empty

                        If String.Compare(datatype, "Property", True) = 0 Then
                            If index = 0 Then
                                cellvalue = pipe.GetPropertyValue(datakey)
                            End If
                        ElseIf String.Compare(datakey, "usn", True) = 0 Then
                            If index = 0 Then
                                cellvalue = usn
                            End If
                        ElseIf String.Compare(datakey, "dsn", True) = 0 Then
                            If index = 0 Then
                                cellvalue = dsn
                            End If
                        ElseIf String.Compare(datakey, "list", True) = 0 Then
                            cellvalue = fitting.ItemName
                        End If

                        row(col.Ordinal) = cellvalue
                    Next
                    index = index + 1
                    table.Rows.Add(row)
                Next
            End If
        Next

        Return table
    End Function

    ''' <summary>
    ''' Pivots database property values onto the component table and then maps the result into the
    ''' "DbComponent" format. componentTable is changed in place: one String column is appended per
    ''' row of propertyTable, named by its "name" field and tagged with its "id" as "property_id".
    ''' Each new cell is filled from the single propertyValueTable row that matches both ids.
    ''' Finally, only format columns whose DataType is "Field" are filled, by reading componentTable
    ''' through DataKey and formatting with XmlUtility.GetFormat.
    ''' </summary>
    Public Function GetDbComponentDataTable(ByVal componentTable As DataTable, ByVal propertyTable As DataTable, ByVal propertyValueTable As DataTable) As DataTable
        Dim table As DataTable = ReadFormat("DbComponent")
        'One property per column
        Dim componentColCount As Integer = componentTable.Columns.Count

        For Each prow As DataRow In propertyTable.Rows
            ' Property names become column names, so two property rows with the same name raise a
            ' duplicate column name exception on the second Add.
            componentTable.Columns.Add(prow("name").ToString(), GetType(String)).ExtendedProperties("property_id") = prow("id")
        Next

        For Each pcol As DataColumn In componentTable.Columns
            If pcol.Ordinal < componentColCount Then Continue For
            Dim property_id As Integer = pcol.ExtendedProperties("property_id")
            For Each crow As DataRow In componentTable.Rows
                Dim value As Object = String.Empty
                Dim component_id As Integer = crow("id")
                ' The filter is built with the invariant culture so the ids appear as plain
                ' integers, for example "component_id=4 and property_id=12". Exactly one match
                ' supplies its "value"; zero or several matches leave the cell as an empty string.
                Dim selectValues As DataRow() = propertyValueTable.Select(String.Format(Globalization.CultureInfo.InvariantCulture, "component_id={0} and property_id={1}", component_id, property_id))
                If selectValues.Length = 1 Then
                    value = selectValues(0)("value")
                End If
                crow(pcol.Ordinal) = value
            Next

        Next

        For Each colrow As DataRow In componentTable.Rows
            Dim row As DataRow = table.NewRow
            For Each col As DataColumn In table.Columns
                Dim dataType As String = col.ExtendedProperties("DataType")
                Dim dataKey As String = col.ExtendedProperties("DataKey")
                Dim cellValue As Object = String.Empty
                ' Field columns read componentTable by DataKey, so each such DataKey must name an
                ' existing column there, and that includes the property columns added above.
                If String.Compare(dataType, "Field", True) = 0 Then
                    cellValue = ProcessCellValue(colrow(dataKey), XmlUtility.GetFormat("DbComponent", dataKey))
                End If
                row(col.Ordinal) = cellValue
            Next
            table.Rows.Add(row)
        Next

        Return table
    End Function

    ''' <summary>
    ''' Maps each row of dbTable to one row of the "DbFitting" format. Field columns copy the
    ''' dbTable column named by DataKey through ProcessCellValue with that key's format, and other
    ''' columns stay empty. cellValue is a String, so the processed value is converted to text.
    ''' </summary>
    Public Function GetDbFittingDataTable(ByVal dbTable As DataTable) As DataTable
        Dim table As DataTable = ReadFormat("DbFitting")

        For Each colrow As DataRow In dbTable.Rows
            Dim row As DataRow = table.NewRow
            For Each col As DataColumn In table.Columns
                Dim dataType As String = col.ExtendedProperties("DataType")
                Dim dataKey As String = col.ExtendedProperties("DataKey")
                Dim cellValue As String = String.Empty
                If String.Compare(dataType, "Field", True) = 0 Then
                    cellValue = ProcessCellValue(colrow(dataKey), XmlUtility.GetFormat("DbFitting", dataKey))
                End If
                row(col.Ordinal) = cellValue
            Next
            table.Rows.Add(row)
        Next

        Return table
    End Function

    ''' <summary>
    ''' Expects dbSet to hold at least two tables. Table 0 fills the carbon steel table and table 1
    ''' the stainless steel table, both shaped by the "DbSchedule" format and filled with the same
    ''' Field and DataKey rule. Clone copies the schema, including the column extended properties
    ''' that the second loop reads, but no rows. The two tables are returned in a new DataSet,
    ''' carbon steel first.
    ''' </summary>
    Public Function GetDbScheduleDataSet(ByVal dbSet As DataSet) As DataSet
        Dim table As DataTable = ReadFormat("DbSchedule")
        table.TableName = "Schedule Database For Carbon Steel"
        Dim tableSS As DataTable = table.Clone
        tableSS.TableName = "Schedule Database For Stainless Steel"

        'Carbon Dataset
        For Each colrow As DataRow In dbSet.Tables(0).Rows
            Dim row As DataRow = table.NewRow
            For Each col As DataColumn In table.Columns
                Dim dataType As String = col.ExtendedProperties("DataType")
                Dim dataKey As String = col.ExtendedProperties("DataKey")
                Dim cellValue As Object = String.Empty
                If String.Compare(dataType, "Field", True) = 0 Then
                    cellValue = ProcessCellValue(colrow(dataKey), XmlUtility.GetFormat("DbSchedule", dataKey))
                End If
                row(col.Ordinal) = cellValue
            Next
            table.Rows.Add(row)
        Next

        'Stainless Dataset
        For Each colrow As DataRow In dbSet.Tables(1).Rows
            Dim row As DataRow = tableSS.NewRow
            For Each col As DataColumn In tableSS.Columns
                Dim dataType As String = col.ExtendedProperties("DataType")
                Dim dataKey As String = col.ExtendedProperties("DataKey")
                Dim cellValue As Object = String.Empty
                If String.Compare(dataType, "Field", True) = 0 Then
                    cellValue = ProcessCellValue(colrow(dataKey), XmlUtility.GetFormat("DbSchedule", dataKey))
                End If
                row(col.Ordinal) = cellValue
            Next
            tableSS.Rows.Add(row)
        Next

        ' Both tables were created in this method and belong to no other DataSet, which a
        ' DataTable must not when it is added to one.
        Dim dbScheduleSet As New DataSet()
        dbScheduleSet.Tables.Add(table)
        dbScheduleSet.Tables.Add(tableSS)
        Return dbScheduleSet
    End Function

    ''' <summary>
    ''' Creates one table per public property of the current case's Messages object. Each table
    ''' lists that property's strings with a 1-based sequence number in column 0 and the text in
    ''' column 1, and is named "Messages:" plus the property name. The reading happens under a
    ''' SyncLock on the Messages object, so other code that locks the same object cannot run its
    ''' locked section while the export reads it.
    ''' </summary>
    Public Function GetMessageDataSet() As DataSet
        Dim table As DataTable = ReadFormat("Message")

        Dim dataSet As New DataSet()
        SyncLock FlarenetApplication.Instance.CurrentCase.Messages
            Dim msg As Message = FlarenetApplication.Instance.CurrentCase.Messages
            Dim msgType As Type = msg.GetType()

            For Each pi As System.Reflection.PropertyInfo In msgType.GetProperties
                ' Cloning the format gives each message table its own columns and rows, because
                ' one DataTable cannot be added to the DataSet twice.
                Dim newTable = table.Clone()
                newTable.TableName = "Messages:" + pi.Name
                ' Every public property of the runtime type is read and converted to List(Of
                ' String), so each one must hold such a list for the conversion to succeed.
                Dim msgList As List(Of String) = pi.GetValue(msg, Nothing)
                Dim i As Integer = 0
                For Each message As String In msgList
                    ' Incremented before use, so numbering starts at 1 and restarts for each
                    ' property's table.
                    i += 1
                    Dim row As DataRow = newTable.NewRow
                    row(0) = i
                    row(1) = message
                    newTable.Rows.Add(row)
                Next

                dataSet.Tables.Add(newTable)
            Next
        End SyncLock

        Return dataSet
    End Function

    ''' <summary>
    ''' Produces five rows per pipe of the current case for states F, V, L, W and M, in that order,
    ''' with the pipe name only on the F row. Pipes whose result mass flow equals -32767 are
    ''' skipped. From column 2 onward the row holds Phase properties found by reflection: one block
    ''' for phase type 0 starting at column 2 and one for phase type 1 starting at column 12. The
    ''' table is named after the current scenario.
    ''' </summary>
    Public Function GetPhysicalPropertiesDataTable() As DataTable

        Dim table As DataTable = ReadFormat("Properties")
        table.TableName = FlarenetApplication.Instance.CurrentCase.CurrentScenario.Name & "_" & table.TableName
        ' The five labels line up with the second index of res.Phase: row i gets label states(i)
        ' and reads res.Phase(phaseType, i).
        Dim states(4) As String
        states(0) = "F"
        states(1) = "V"
        states(2) = "L"
        states(3) = "W"
        states(4) = "M"
        ' First the pipe properties
        For Each pipe As Pipe In FlarenetApplication.Instance.CurrentCase.GetUnitOps.OfType(Of Pipe)()
            Dim res As Result = pipe.ResObj
            If res.MassFlow.Value <> -32767 Then
                ' One row for each of the 5 states 
                For i As Integer = 0 To 4 Step 1
                    Dim row As DataRow = table.NewRow
                    ' First the pipe first
                    If i = 0 Then
                        row(0) = pipe.Name
                    Else
                        row(0) = ""
                    End If
                    row(1) = states(i)

                    ' index restarts at 2 for each phase type, and 10 × phaseType shifts type 1
                    ' ten columns to the right. For example, the third kept property lands in
                    ' column 4 for type 0 and column 14 for type 1, so the format needs ten
                    ' columns per block.
                    For phaseType As Integer = 0 To 1 Step 1
                        Dim index As Integer = 2
                        ' Now, the physical properties
                        For Each pi As System.Reflection.PropertyInfo In GetType(Phase).GetProperties()
                            If String.Compare(pi.Name, "ScenarioName", True) <> 0 AndAlso
                                String.Compare(pi.Name, "SegmentName", True) <> 0 AndAlso
                                String.Compare(pi.Name, "Composition", True) <> 0 AndAlso
                                String.Compare(pi.Name, "CoupledProperties", True) <> 0 AndAlso
                                String.Compare(pi.Name, "PropertyByName", True) <> 0 AndAlso
                                String.Compare(pi.Name, "SimVars", True) <> 0 AndAlso
                                String.Compare(pi.Name, "ExportTag", True) <> 0 AndAlso
                                String.Compare(pi.Name, "SegmentEnd", True) <> 0 AndAlso
                                String.Compare(pi.Name, "Phase", True) <> 0 Then
                                ' A missing phase leaves its cells as NewRow created them, while
                                ' index still moves on to keep later properties aligned.
                                If res.Phase(phaseType, i) IsNot Nothing Then
                                    row(index + 10 * phaseType) = ProcessCellValue(res.Phase(phaseType, i).GetPropertyValue(pi.Name))
                                End If
                                index = index + 1
                            End If
                        Next
                    Next
                    table.Rows.Add(row)
                Next
            End If

        Next
        Return table
    End Function


    ''' <summary>
    ''' Runs the same empty-string-to-Nothing pass over the current-scenario physical properties
    ''' table, so blank cells, including the non-F pipe name cells, become Nothing.
    ''' </summary>
    Public Function GetNullablePhysicalPropertiesDataTable() As DataTable
        Dim table As DataTable = GetPhysicalPropertiesDataTable()
        For Each Row As DataRow In table.Rows
            For Each Column As DataColumn In table.Columns
                If Row(Column).Equals(String.Empty) Then Row(Column) = Nothing
            Next
        Next
        Return table
    End Function

    ''' <summary>
    ''' Uses the same five-row layout as GetPhysicalPropertiesDataTable, but builds one table per
    ''' scenario from that scenario's Results instead of each pipe's ResObj. Each table is named
    ''' "&lt;scenario&gt;_&lt;format name&gt;". Each result's SegmentName is resolved through the
    ''' current case's UnitOpManager, and only results that resolve to a Pipe produce rows.
    ''' </summary>
    Public Function GetPhysicalPropertiesDataForAllScenarios() As DataSet
        Dim ds As New DataSet
        Dim table As DataTable = ReadFormat("Properties")
        Dim states(4) As String
        states(0) = "F"
        states(1) = "V"
        states(2) = "L"
        states(3) = "W"
        states(4) = "M"

        For Each scen As Scenario In FlarenetApplication.Instance.GetScenarios
            ' Each scenario gets its own clone of the format, so the scenario tables share column
            ' layout but not rows.
            Dim table2 = table.Clone
            table2.TableName = scen.Name & "_" & table.TableName
            ' First the pipe properties
            For Each res As Result In scen.Results
                ' GetType.Equals(GetType(Pipe)) matches the exact Pipe type only, whereas
                ' OfType(Of Pipe), used by the current-scenario builders, also accepts derived
                ' types.
                If FlarenetApplication.Instance.CurrentCase.UnitOpManager.GetUnitOperationByName(res.SegmentName).GetType.Equals(GetType(Pipe)) Then
                    Dim pipe As Pipe = FlarenetApplication.Instance.CurrentCase.UnitOpManager.GetUnitOperationByName(res.SegmentName)
                    If res.MassFlow.Value <> -32767 Then
                        ' One row for each of the 5 states 
                        For i As Integer = 0 To 4 Step 1
                            Dim row As DataRow = table2.NewRow
                            ' First the pipe first
                            If i = 0 Then
                                row(0) = pipe.Name
                            Else
                                row(0) = ""
                            End If
                            row(1) = states(i)

                            For phaseType As Integer = 0 To 1 Step 1
                                Dim index As Integer = 2
                                ' Now, the physical properties
                                For Each pi As System.Reflection.PropertyInfo In GetType(Phase).GetProperties()
                                    If String.Compare(pi.Name, "ScenarioName", True) <> 0 AndAlso
                                    String.Compare(pi.Name, "SegmentName", True) <> 0 AndAlso
                                    String.Compare(pi.Name, "Composition", True) <> 0 AndAlso
                                    String.Compare(pi.Name, "CoupledProperties", True) <> 0 AndAlso
                                    String.Compare(pi.Name, "PropertyByName", True) <> 0 AndAlso
                                    String.Compare(pi.Name, "SimVars", True) <> 0 AndAlso
                                    String.Compare(pi.Name, "ExportTag", True) <> 0 AndAlso
                                    String.Compare(pi.Name, "SegmentEnd", True) <> 0 AndAlso
                                    String.Compare(pi.Name, "Phase", True) <> 0 Then
                                        If res.Phase(phaseType, i) IsNot Nothing Then
                                            row(index + 10 * phaseType) = ProcessCellValue(res.Phase(phaseType, i).GetPropertyValue(pi.Name))
                                        End If
                                        index = index + 1
                                    End If
                                Next
                            Next
                            table2.Rows.Add(row)
                        Next
                    End If
                End If
            Next
            ds.Tables.Add(table2)
        Next

        Return ds
    End Function

    ''' <summary>
    ''' Produces one row per pipe result in the current scenario: the pipe name, the molecular
    ''' weight, then one mole fraction per component. Component columns are appended in
    ''' GetComponents order and filled by position, so column 2 + k holds composition item k; with
    ''' components A, B and C, column 4 shows C. Pipes whose mass flow equals -32767 are left out.
    ''' </summary>
    Public Function GetMoleFractionsDataTable() As DataTable
        Dim table As DataTable = ReadFormat("MoleFractions")
        table.TableName = FlarenetApplication.Instance.CurrentCase.CurrentScenario.Name & "_" & table.TableName

        Dim ComponentsList As List(Of Component) = FlarenetApplication.Instance.CurrentCase.GetComponents()
        For Each comp As Component In ComponentsList
            ' Names are trimmed, so two components whose names differ only in surrounding spaces
            ' would collide as duplicate column names.
            Dim Column As DataColumn = table.Columns.Add(comp.Name.Trim, GetType(String))
            Column.ExtendedProperties("ColumnWidth") = 22
            Column.ExtendedProperties("Alignment") = 2
            Column.ExtendedProperties("Repeat") = 0
            Column.ExtendedProperties("DataKey") = "Fraction"
            Column.ExtendedProperties("UnitType") = String.Empty
            Column.ExtendedProperties("ColumnType") = 2
        Next

        ' First the pipe properties
        For Each pipe As Pipe In FlarenetApplication.Instance.CurrentCase.GetUnitOps.OfType(Of Pipe)()
            Dim res As Result = pipe.ResObj
            If res.MassFlow.Value <> -32767 Then
                Dim row As DataRow = table.NewRow
                row(0) = pipe.Name
                row(1) = ProcessCellValue(res.GetPropertyValue("MolWt"))

                ' Only phase (0, 0) supplies the composition; when it is Nothing the fraction
                ' cells stay empty but the row is still added with its name and molecular weight.
                If res.Phase(0, 0) IsNot Nothing Then
                    Dim comp As Composition = res.Phase(0, 0).Composition
                    ' The basis is set to mole fractions before the indexed values are read below,
                    ' so the mass fraction builders use the same code with only this assignment
                    ' changed.
                    comp.Basis.Value = Common.en_Basis.MoleFractions
                    Dim format As String = XmlUtility.GetFormat("Composition", "Fraction")
                    For i As Integer = 2 To table.Columns.Count - 1 Step 1
                        row(i) = ProcessCellValue(comp(i - 2), format)
                    Next
                End If
                table.Rows.Add(row)
            End If

        Next

        Return table
    End Function

    ''' <summary>
    ''' Per-scenario version of GetMoleFractionsDataTable. Each scenario's clone gets its own
    ''' component columns, because the columns are added after cloning. Rows come from that
    ''' scenario's Results, keeping only exact Pipe types whose mass flow is not -32767.
    ''' </summary>
    Public Function GetMoleFractionsDataForAllScenarios() As DataSet
        Dim ds As New DataSet()
        Dim table As DataTable = ReadFormat("MoleFractions")
        For Each scen As Scenario In FlarenetApplication.Instance.GetScenarios
            Dim table2 = table.Clone
            table2.TableName = scen.Name & "_" & table.TableName
            ' Components come from the current case for every scenario, so all scenario tables
            ' have the same component columns.
            Dim ComponentsList As List(Of Component) = FlarenetApplication.Instance.CurrentCase.GetComponents()
            For Each comp As Component In ComponentsList
                Dim Column As DataColumn = table2.Columns.Add(comp.Name.Trim, GetType(String))
                Column.ExtendedProperties("ColumnWidth") = 22
                Column.ExtendedProperties("Alignment") = 2
                Column.ExtendedProperties("Repeat") = 0
                Column.ExtendedProperties("DataKey") = "Fraction"
                Column.ExtendedProperties("UnitType") = String.Empty
                Column.ExtendedProperties("ColumnType") = 2
            Next

            For Each res As Result In scen.Results
                If FlarenetApplication.Instance.CurrentCase.UnitOpManager.GetUnitOperationByName(res.SegmentName).GetType.Equals(GetType(Pipe)) Then
                    Dim pipe As Pipe = FlarenetApplication.Instance.CurrentCase.UnitOpManager.GetUnitOperationByName(res.SegmentName)
                    If res.MassFlow.Value <> -32767 Then
                        Dim row As DataRow = table2.NewRow
                        row(0) = pipe.Name
                        row(1) = ProcessCellValue(res.GetPropertyValue("MolWt"))

                        If res.Phase(0, 0) IsNot Nothing Then
                            Dim comp As Composition = res.Phase(0, 0).Composition
                            comp.Basis.Value = Common.en_Basis.MoleFractions
                            Dim format As String = XmlUtility.GetFormat("Composition", "Fraction")
                            For i As Integer = 2 To table2.Columns.Count - 1 Step 1
                                row(i) = ProcessCellValue(comp(i - 2), format)
                            Next
                        End If
                        table2.Rows.Add(row)
                    End If
                End If
            Next
            ds.Tables.Add(table2)
        Next

        Return ds
    End Function

    ''' <summary>
    ''' Same layout and rules as GetMoleFractionsDataTable, but the composition basis is set to mass
    ''' fractions before the values are read.
    ''' </summary>
    Public Function GetMassFractionsDataTable() As DataTable
        Dim table As DataTable = ReadFormat("MassFractions")
        table.TableName = FlarenetApplication.Instance.CurrentCase.CurrentScenario.Name & "_" & table.TableName

        Dim ComponentsList As List(Of Component) = FlarenetApplication.Instance.CurrentCase.GetComponents()
        For Each comp As Component In ComponentsList
            Dim Column As DataColumn = table.Columns.Add(comp.Name.Trim, GetType(String))
            Column.ExtendedProperties("ColumnWidth") = 22
            Column.ExtendedProperties("Alignment") = 2
            Column.ExtendedProperties("Repeat") = 0
            Column.ExtendedProperties("DataKey") = "Fraction"
            Column.ExtendedProperties("UnitType") = String.Empty
            Column.ExtendedProperties("ColumnType") = 2
        Next

        ' First the pipe properties
        For Each pipe As Pipe In FlarenetApplication.Instance.CurrentCase.GetUnitOps.OfType(Of Pipe)()
            Dim res As Result = pipe.ResObj
            If res.MassFlow.Value <> -32767 Then
                Dim row As DataRow = table.NewRow
                row(0) = pipe.Name
                row(1) = ProcessCellValue(res.GetPropertyValue("MolWt"))

                If res.Phase(0, 0) IsNot Nothing Then
                    Dim comp As Composition = res.Phase(0, 0).Composition
                    comp.Basis.Value = Common.en_Basis.MassFractions
                    Dim format As String = XmlUtility.GetFormat("Composition", "Fraction")
                    For i As Integer = 2 To table.Columns.Count - 1 Step 1
                        row(i) = ProcessCellValue(comp(i - 2), format)
                    Next
                End If
                table.Rows.Add(row)
            End If

        Next

        Return table
    End Function

    ''' <summary>
    ''' Per-scenario version of GetMassFractionsDataTable, with the same exact-Pipe and -32767
    ''' filtering as the other all-scenario builders.
    ''' </summary>
    Public Function GetMassFractionsDataForAllScenarios() As DataSet
        Dim ds As New DataSet()
        Dim table As DataTable = ReadFormat("MassFractions")
        For Each scen As Scenario In FlarenetApplication.Instance.GetScenarios
            Dim table2 = table.Clone
            table2.TableName = scen.Name & "_" & table.TableName
            Dim ComponentsList As List(Of Component) = FlarenetApplication.Instance.CurrentCase.GetComponents()
            For Each comp As Component In ComponentsList
                Dim Column As DataColumn = table2.Columns.Add(comp.Name.Trim, GetType(String))
                Column.ExtendedProperties("ColumnWidth") = 22
                Column.ExtendedProperties("Alignment") = 2
                Column.ExtendedProperties("Repeat") = 0
                Column.ExtendedProperties("DataKey") = "Fraction"
                Column.ExtendedProperties("UnitType") = String.Empty
                Column.ExtendedProperties("ColumnType") = 2
            Next

            For Each res As Result In scen.Results
                If FlarenetApplication.Instance.CurrentCase.UnitOpManager.GetUnitOperationByName(res.SegmentName).GetType.Equals(GetType(Pipe)) Then
                    Dim pipe As Pipe = FlarenetApplication.Instance.CurrentCase.UnitOpManager.GetUnitOperationByName(res.SegmentName)
                    If res.MassFlow.Value <> -32767 Then
                        Dim row As DataRow = table2.NewRow
                        row(0) = pipe.Name
                        row(1) = ProcessCellValue(res.GetPropertyValue("MolWt"))

                        If res.Phase(0, 0) IsNot Nothing Then
                            Dim comp As Composition = res.Phase(0, 0).Composition
                            comp.Basis.Value = Common.en_Basis.MassFractions
                            Dim format As String = XmlUtility.GetFormat("Composition", "Fraction")
                            For i As Integer = 2 To table2.Columns.Count - 1 Step 1
                                row(i) = ProcessCellValue(comp(i - 2), format)
                            Next
                        End If
                        table2.Rows.Add(row)
                    End If
                End If
            Next
            ds.Tables.Add(table2)
        Next

        Return ds
    End Function


    ''' <summary>
    ''' Produces one row per unit operation that is not exactly a Pipe, with the row's "UOs" key
    ''' equal to its position. The connections column lists up to three lines of the form
    ''' "&lt;position name&gt;: &lt;neighbour&gt;", for the start, branch and end connections in
    ''' that order. Multi-line cell values are rebuilt line by line over three passes, and
    ''' SetRowHeightCount records a height of three lines on every row.
    ''' </summary>
    Public Function GetNodeDataTable() As DataTable
        Dim table As DataTable = ReadFormat("Node")
        Dim tabNodeDictionary As Dictionary(Of Integer, UnitOperationBase) = New Dictionary(Of Integer, UnitOperationBase)
        Dim Id As Integer = 0

        For Each unitop As UnitOperationBase In FlarenetApplication.Instance.GetUnitOps
            If Not unitop.GetType.Equals(GetType(Pipe)) Then
                Dim usn As String = ""
                If unitop.ConnectionDictionary.ContainsKey(ConnectionPosition.AtStartPoint) Then
                    usn = unitop.ConnectionDictionary(ConnectionPosition.AtStartPoint).ParentUnitOperation.ToString()
                End If
                Dim dsn As String = ""
                If unitop.ConnectionDictionary.ContainsKey(ConnectionPosition.AtEndPoint) Then
                    dsn = unitop.ConnectionDictionary(ConnectionPosition.AtEndPoint).ParentUnitOperation.ToString()
                End If
                Dim bsn As Object = ""
                If unitop.ConnectionDictionary.ContainsKey(ConnectionPosition.AtBranch) Then
                    bsn = unitop.ConnectionDictionary(ConnectionPosition.AtBranch).ParentUnitOperation.ToString()
                End If
                ' The start and branch lines end with vbNewLine (CR LF) and the end line does not.
                ' For example, with start neighbour P1, end neighbour P2 and no branch, the text
                ' is the start label and ": P1", CR LF, then the end label and ": P2".
                Dim positions As String = ""

                If Not String.IsNullOrEmpty(usn) Then
                    positions = positions + unitop.GetConnectionPositionName(ConnectionPosition.AtStartPoint) + ": " + usn + vbNewLine
                End If

                If Not String.IsNullOrEmpty(bsn) Then
                    positions += unitop.GetConnectionPositionName(ConnectionPosition.AtBranch) + ": " + bsn + vbNewLine
                End If

                If Not String.IsNullOrEmpty(dsn) Then
                    positions = positions + unitop.GetConnectionPositionName(ConnectionPosition.AtEndPoint) + ": " + dsn
                End If

                Dim row As DataRow = table.NewRow

                ' Three passes, one per possible text line. Pass i takes line i of each multi-line
                ' value, while single-line values are written only on pass 0, so lines beyond the
                ' third are dropped.
                For i As Integer = 0 To 2 Step 1
                    SetRowHeightCount(row, 3)
                    For Each col As DataColumn In table.Columns
                        Dim datatype As String = CStr(col.ExtendedProperties("DataType"))
                        Dim datakey As String = CStr(col.ExtendedProperties("DataKey"))
                        Dim cellvalue As String = String.Empty
                        Dim ReplaceValue As Object

                        If String.Compare(datatype, "Property", True) = 0 Then
                            cellvalue = ProcessCellValue(unitop.GetPropertyValue(datakey))
                        ElseIf String.Compare(datakey, "type", True) = 0 Then
                            ' The type column shows a localized name looked up as "Type_" plus the
                            ' runtime class name.
                            cellvalue = FnetResources.ResourceHelper.GetString("Type_" + unitop.GetType().Name)
                        ElseIf String.Compare(datakey, "connections", True) = 0 Then
                            cellvalue = positions
                        End If

                        ReplaceValue = String.Empty
                        If cellvalue.Contains(vbCrLf) Then
                            ' Splitting on CR alone leaves an LF at the start of each later piece,
                            ' and Trim removes both characters; for example, "a" CR LF "b" yields
                            ' "a" and "b".
                            Dim ColVals As String() = cellvalue.Split(ControlChars.Cr)
                            If i < ColVals.Count Then
                                ReplaceValue = ColVals(i).Trim(ControlChars.Cr, ControlChars.Lf)
                            End If
                        ElseIf i = 0 Then
                            ReplaceValue = cellvalue
                        End If

                        ' Blank pieces are skipped. Each kept piece goes into an empty cell or is
                        ' appended after Environment.NewLine, so the cell ends up holding the
                        ' non-blank lines joined by newlines. A new row's DBNull cell has empty
                        ' ToString text, so it counts as empty.
                        If Not (ReplaceValue.ToString().Trim().Equals("")) Then
                            If (row(col.Ordinal).ToString().Trim().Equals("")) Then
                                row(col.Ordinal) = ReplaceValue
                            Else
                                ' The row item is an Object, so += is resolved late-bound as
                                ' string concatenation here.
                                row(col.Ordinal) += Environment.NewLine + ReplaceValue
                            End If
                        End If

                    Next
                Next i

                table.Rows.Add(row)
                tabNodeDictionary.Add(Id, unitop)
                Id = Id + 1
            End If
        Next

        table.ExtendedProperties("UOs") = tabNodeDictionary
        Return table


    End Function

    ''' <summary>
    ''' Runs the empty-string-to-Nothing pass over the node table. The three-pass rebuild only
    ''' writes non-blank text, so the cells left blank are still DBNull and Equals does not match
    ''' them.
    ''' </summary>
    Public Function GetNullableNodeDataTable() As DataTable
        Dim table As DataTable = GetNodeDataTable()

        For Each Row As DataRow In table.Rows
            For Each Column As DataColumn In table.Columns
                If Row(Column).Equals(String.Empty) Then Row(Column) = Nothing
            Next
        Next

        Return table
    End Function

    ''' <summary>
    ''' Produces one table per scenario, with one row for each SourceData entry of that scenario.
    ''' Columns 0 to 38 are filled by position, so the "Source" format must keep that order, and
    ''' columns from 39 on hold the component fractions in GetComponents order. A source whose unit
    ''' operation is exactly a ControlValve gets empty text in the relief-valve columns 10 and 13 to
    ''' 17. Any other unit operation is treated as a ReliefValve.
    ''' </summary>
    Public Function GetSourceDataForAllScenarios() As DataSet
        Dim ds As New DataSet
        Dim table As DataTable = ReadFormat("Source")
        'We add the compositions to the columns

        Dim ComponentsList As List(Of Component) = FlarenetApplication.Instance.CurrentCase.GetComponents()
        ' Component columns are added to the format before cloning, so every scenario table
        ' inherits them.
        For Each comp As Component In ComponentsList
            Dim Column As DataColumn = table.Columns.Add(comp.Name.Trim, GetType(String))
            Column.ExtendedProperties("ColumnWidth") = 22
            Column.ExtendedProperties("Alignment") = 2
            Column.ExtendedProperties("UnitType") = String.Empty
        Next

        Dim format = XmlUtility.GetFormat("Composition", "Fraction")
        For Each scen As Scenario In FlarenetApplication.Instance.GetScenarios
            Dim table2 = table.Clone
            table2.TableName = scen.Name & "_" & table.TableName
            For Each source As SourceData In scen.SourceData
                ' The unit is resolved by name in the current case. Flow, pressure and composition
                ' cells come from this scenario's SourceData, while geometry such as length and
                ' diameter comes from the unit itself and is therefore the same in every scenario
                ' table.
                Dim currentUnitOp As UnitOperationBase = FlarenetApplication.Instance.CurrentCase.UnitOpManager.GetUnitOperationByName(source.SourceName)
                Dim usn As Object = ""
                If currentUnitOp.ConnectionDictionary.ContainsKey(ConnectionPosition.AtStartPoint) Then
                    usn = currentUnitOp.ConnectionDictionary(ConnectionPosition.AtStartPoint).ParentUnitOperation.ToString()
                End If
                If currentUnitOp.GetType.Equals(GetType(SinglePhaseSource.ControlValve)) Then
                    Dim unitop As SinglePhaseSource.ControlValve = currentUnitOp
                    Dim row As DataRow = table2.NewRow
                    row(0) = unitop.Name
                    row(1) = unitop.Location
                    row(2) = usn
                    row(3) = FnetResources.ResourceHelper.GetString("Type_" + unitop.GetType().Name)
                    row(4) = TranslateBooleanToYesNo(source.Ignored)
                    row(5) = ProcessCellValue(source.InletPressure)

                    Dim TemperatureSuffix As String
                    ' A string might be added to the temperature to add + or - to the temperature
                    ' depending whether the spec imposed is superheat or subcool.
                    TemperatureSuffix = String.Empty
                    ' The temperature is written as its raw value plus " (+)" for a superheat spec
                    ' or " (-)" for a subcool spec; for example, 15 with superheat becomes "15
                    ' (+)". It bypasses ProcessCellValue, so no number format is applied.
                    Select Case source.InletTempSpec()
                        Case Common.en_TemperatureSpec.Superheat
                            TemperatureSuffix = " (+)"
                        Case Common.en_TemperatureSpec.Subcool
                            TemperatureSuffix = " (-)"
                    End Select

                    row(6) = String.Format("{0}{1}", source.InletTemp.Value, TemperatureSuffix)
                    row(7) = ProcessCellValue(source.PresAllow)
                    row(8) = ProcessCellValue(source.OutletTemperature)
                    row(9) = ProcessCellValue(source.MassFlow)
                    row(10) = ""
                    row(11) = ProcessCellValue(source.VolFlowincalc)
                    row(12) = ProcessCellValue(unitop.FlangeDiameter)
                    row(13) = ""
                    row(14) = ""
                    row(15) = ""
                    row(16) = ""
                    row(17) = ""
                    row(18) = ProcessCellValue(source.FittingLossMethod)
                    row(19) = ProcessCellValue(unitop.Length)
                    row(20) = ProcessCellValue(unitop.ElevationChange)
                    row(21) = ProcessCellValue(unitop.Material)
                    row(22) = ProcessCellValue(unitop.Roughness)
                    row(23) = ProcessCellValue(unitop.NominalDiameter)
                    row(24) = ProcessCellValue(unitop.Schedule)
                    row(25) = ProcessCellValue(unitop.InternalDiameter)
                    row(26) = ProcessCellValue(unitop.UsePipeClass)
                    row(27) = ProcessCellValue(unitop.KOffset)
                    row(28) = ProcessCellValue(unitop.KMultiply)

                    ' Column 29 shows the static or total pressure drop, according to the
                    ' ShowTotalPressure preference. It is read from the unit's own SrcData rather
                    ' than this scenario's SourceData.
                    If FlarenetApplication.Instance.GetPreferences().ShowTotalPressure = PressureDropMode.Static Then
                        row(29) = ProcessCellValue(unitop.SrcData.StaticPresDrop)
                    Else
                        row(29) = ProcessCellValue(unitop.SrcData.TotalPresDrop)

                    End If

                    row(30) = ProcessCellValue(source.VLEMethod)
                    row(31) = ProcessCellValue(source.Tempincalc)
                    row(32) = ProcessCellValue(source.Quality)
                    row(33) = ProcessCellValue(source.Enthalpy)
                    row(34) = ProcessCellValue(source.Entropy)
                    row(35) = ProcessCellValue(source.Energy)
                    row(36) = ProcessCellValue(source.Composition.Basis)
                    row(37) = ProcessCellValue(source.Composition.MolWt)
                    row(38) = ProcessCellValue(source.SPLCalc)

                    ' Component k goes to column 39 + k; for example, the second component lands
                    ' in column 40.
                    For i As Integer = 39 To table2.Columns.Count - 1 Step 1
                        row(i) = ProcessCellValue(source.Composition(i - 39), format)
                    Next

                    table2.Rows.Add(row)
                Else

                    ' Every non-ControlValve source is cast to ReliefValve, so any other source
                    ' type would fail this conversion.
                    Dim unitop As SinglePhaseSource.ReliefValve = currentUnitOp
                    Dim row As DataRow = table2.NewRow
                    row(0) = unitop.Name
                    row(1) = unitop.Location
                    row(2) = usn
                    row(3) = FnetResources.ResourceHelper.GetString("Type_" + unitop.GetType().Name)
                    row(4) = TranslateBooleanToYesNo(source.Ignored)
                    row(5) = ProcessCellValue(source.InletPressure)

                    Dim TemperatureSuffix As String
                    ' A string might be added to the temperature to add + or - to the temperature
                    ' depending whether the spec imposed is superheat or subcool.
                    TemperatureSuffix = String.Empty
                    Select Case source.InletTempSpec()
                        Case Common.en_TemperatureSpec.Superheat
                            TemperatureSuffix = " (+)"
                        Case Common.en_TemperatureSpec.Subcool
                            TemperatureSuffix = " (-)"
                    End Select

                    row(6) = String.Format("{0}{1}", source.InletTemp.Value, TemperatureSuffix)
                    row(7) = ProcessCellValue(source.PresAllow)
                    row(8) = ProcessCellValue(source.OutletTemperature)
                    row(9) = ProcessCellValue(source.MassFlow)
                    row(10) = ProcessCellValue(source.RatedFlow)
                    row(11) = ProcessCellValue(source.VolFlowincalc)
                    row(12) = ProcessCellValue(unitop.FlangeDiameter)
                    row(13) = unitop.ValveCount
                    row(14) = unitop.ValveType
                    row(15) = ProcessCellValue(unitop.ValveArea)
                    row(16) = ProcessCellValue(unitop.OrificeType)
                    row(17) = ProcessCellValue(unitop.MechPres.Value)
                    row(18) = ProcessCellValue(source.FittingLossMethod)
                    row(19) = ProcessCellValue(unitop.Length)
                    row(20) = ProcessCellValue(unitop.ElevationChange)
                    row(21) = ProcessCellValue(unitop.Material)
                    row(22) = ProcessCellValue(unitop.Roughness)
                    row(23) = ProcessCellValue(unitop.NominalDiameter)
                    row(24) = ProcessCellValue(unitop.Schedule)
                    row(25) = ProcessCellValue(unitop.InternalDiameter)
                    row(26) = ProcessCellValue(unitop.UsePipeClass)
                    row(27) = ProcessCellValue(unitop.KOffset)
                    row(28) = ProcessCellValue(unitop.KMultiply)

                    If FlarenetApplication.Instance.GetPreferences().ShowTotalPressure = PressureDropMode.Static Then
                        row(29) = ProcessCellValue(unitop.SrcData.StaticPresDrop)
                    Else
                        row(29) = ProcessCellValue(unitop.SrcData.TotalPresDrop)
                    End If
                    row(30) = ProcessCellValue(source.VLEMethod)
                    row(31) = ProcessCellValue(source.Tempincalc)
                    row(32) = ProcessCellValue(source.Quality)
                    row(33) = ProcessCellValue(source.Enthalpy)
                    row(34) = ProcessCellValue(source.Entropy)
                    row(35) = ProcessCellValue(source.Energy)
                    row(36) = ProcessCellValue(source.Composition.Basis)
                    row(37) = ProcessCellValue(source.Composition.MolWt)
                    row(38) = ProcessCellValue(source.SPLCalc)

                    For i As Integer = 39 To table2.Columns.Count - 1 Step 1
                        row(i) = ProcessCellValue(source.Composition(i - 39), format)
                    Next

                    table2.Rows.Add(row)
                End If

            Next
            ds.Tables.Add(table2)
        Next

        Return ds
    End Function

    ''' <summary>
    ''' Returns the names of all sources of the current scenario.
    ''' </summary>
    Public Function GetAllSourceNames() As List(Of String)
        Dim SourcenNames As New List(Of String)

        For Each s As SourceData In FlarenetApplication.Instance.CurrentCase.CurrentScenario.SourceData
            If (Not String.IsNullOrEmpty(s.SourceName)) Then SourcenNames.Add(s.SourceName)
        Next

        Return SourcenNames
    End Function

    ''' <summary>
    ''' Builds a summary table for one source, with one column per scenario.
    ''' </summary>
    Public Function GetScenarioSummaryTable(ByVal SourceName As String) As DataTable
        ' The table we send back
        Dim scenarioTable As DataTable
        Dim table As DataTable = ReadFormat("Source")

        ' Row labels are the "Column_" plus format column name resource strings, in format column
        ' order. The fixed rows below take them through a running index, so the order of those
        ' rows must match the Source format's column order.
        Dim FullRows As List(Of String) = New List(Of String)

        For Each columns As Object In table.Columns
            FullRows.Add(FnetResources.ResourceHelper.GetString("Column_" + columns.ColumnName))
        Next

        Dim ScenarioTabInITS1Excel As DataTable = New DataTable("ScenarioSummary_" & SourceName)
        Dim scens As IList(Of Scenario) = FlarenetApplication.Instance.GetScenarios()
        Dim comps As List(Of Component) = FlarenetApplication.Instance.GetComponents()

        ' Column 0 holds the row labels and column j + 1 holds scenario j, in GetScenarios order.
        ' Scenario names are trimmed and become column names, so they must be distinct.
        Dim scenCol As DataColumn = ScenarioTabInITS1Excel.Columns.Add("Scenario")
        scenCol.ExtendedProperties("ColumnWidth") = 30
        scenCol.ExtendedProperties("Alignment") = 2
        scenCol.ExtendedProperties("UnitType") = String.Empty

        'all the scenrios
        For Each s As Scenario In scens
            Dim column As DataColumn = ScenarioTabInITS1Excel.Columns.Add(s.Name.Trim, GetType(String))
            column.ExtendedProperties("ColumnWidth") = 30
            column.ExtendedProperties("Alignment") = 2
            column.ExtendedProperties("UnitType") = String.Empty
        Next

        Dim SelectedUnitOp As SourceBase
        Dim SelectedSegment As Pipe
        Dim SourceDataList As List(Of SourceData)

        ' An empty or Nothing name returns the bare Source format table, with no rows and none of
        ' the scenario columns built above.
        If String.IsNullOrEmpty(SourceName) Then
            scenarioTable = table
        Else
            ' Takes the first unit operation whose trimmed name equals the trimmed SourceName. The
            ' variable is typed SourceBase, so the match must be a source.
            SelectedUnitOp = FlarenetApplication.Instance.GetUnitOps.Where(Function(s) s.Name.Trim.Equals(SourceName.Trim)).FirstOrDefault()
            SelectedSegment = Nothing

            If SelectedUnitOp.ConnectionDictionary.ContainsKey(ConnectionPosition.AtStartPoint) Then
                SelectedSegment = DirectCast(SelectedUnitOp.ConnectionDictionary(ConnectionPosition.AtStartPoint).ParentUnitOperation, Pipe)
            End If

            SourceDataList = New List(Of SourceData)

            ' SourceDataList(j) is this unit's SourceData in scenario j, looked up by UID, so it
            ' lines up with scenario column j + 1.
            For i As Integer = 0 To scens.Count - 1
                SourceDataList.Add(scens(i).GetSourceData(SelectedUnitOp.UID))
            Next

            Dim row As DataRow = ScenarioTabInITS1Excel.NewRow
            ' index starts at 0 by default and advances by one per fixed row, keeping each label
            ' in step with the format column it names.
            Dim index As Integer
            row(0) = FullRows(index)
            index = index + 1 'Name

            ' The name, location, connected segment and type do not depend on the scenario, so the
            ' same value is repeated in every scenario column.
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = SourceName
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'LOCATION
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = SelectedUnitOp.Location
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Segment usn
            For j As Integer = 0 To scens.Count - 1 Step 1
                If (SelectedSegment IsNot Nothing) Then
                    row(j + 1) = SelectedSegment.Name
                Else
                    row(j + 1) = String.Empty
                End If
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)


            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'TYPE
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = FnetResources.ResourceHelper.GetString("Type_" + SelectedUnitOp.GetType().Name)
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'IGNORED
            For j As Integer = 0 To scens.Count - 1 Step 1
                ' The Ignored value is read through GetPropertyValue, converted with CBool, and
                ' shown as the localized Yes or No text.
                row(j + 1) = TranslateBooleanToYesNo(CBool(SourceDataList(j).GetPropertyValue("Ignored")))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'InletPressure
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("InletPressure"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'InletTemp
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("InletTemp"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Presallow
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("PresAllow"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'OutletTemperature
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("OutletTemperature"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'massFlow
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("MassFlow"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Rated Flow
            For j As Integer = 0 To scens.Count - 1 Step 1
                ' For a ControlValve the rated flow and valve rows hold empty text, matching the
                ' empty columns that unit type gets in the per-source tables.
                If (SelectedUnitOp.GetType.Equals(GetType(SinglePhaseSource.ControlValve))) Then
                    row(j + 1) = String.Empty
                Else
                    row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("RatedFlow"))
                End If
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Flow
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("VolFlowincalc"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Flange
            For j As Integer = 0 To scens.Count - 1 Step 1
                ' Unit properties such as flange diameter come from the unit itself, so they
                ' repeat unchanged across the scenario columns.
                row(j + 1) = ProcessCellValue(SelectedUnitOp.GetPropertyValue("FlangeDiameter"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'ValveCount
            For j As Integer = 0 To scens.Count - 1 Step 1
                If (SelectedUnitOp.GetType.Equals(GetType(SinglePhaseSource.ControlValve))) Then
                    row(j + 1) = String.Empty
                Else
                    row(j + 1) = DirectCast(SelectedUnitOp, SinglePhaseSource.ReliefValve).GetPropertyValue("ValveCount")
                End If
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Valvetype
            For j As Integer = 0 To scens.Count - 1 Step 1
                If (SelectedUnitOp.GetType.Equals(GetType(SinglePhaseSource.ControlValve))) Then
                    row(j + 1) = String.Empty
                Else
                    row(j + 1) = DirectCast(SelectedUnitOp, SinglePhaseSource.ReliefValve).GetPropertyValue("ValveType")
                End If
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Valvearea
            For j As Integer = 0 To scens.Count - 1 Step 1
                If (SelectedUnitOp.GetType.Equals(GetType(SinglePhaseSource.ControlValve))) Then
                    row(j + 1) = String.Empty
                Else
                    row(j + 1) = ProcessCellValue(DirectCast(SelectedUnitOp, SinglePhaseSource.ReliefValve).GetPropertyValue("ValveArea"))
                End If
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'orificetype
            For j As Integer = 0 To scens.Count - 1 Step 1
                If (SelectedUnitOp.GetType.Equals(GetType(SinglePhaseSource.ControlValve))) Then
                    row(j + 1) = String.Empty
                Else
                    row(j + 1) = ProcessCellValue(DirectCast(SelectedUnitOp, SinglePhaseSource.ReliefValve).GetPropertyValue("OrificeType"))
                End If
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'MECHPRES
            For j As Integer = 0 To scens.Count - 1 Step 1
                If (SelectedUnitOp.GetType.Equals(GetType(SinglePhaseSource.ControlValve))) Then
                    row(j + 1) = String.Empty
                Else
                    ' Mechanical pressure is read as the property's Value and formatted with
                    ' ProcessCellValue's default "n3".
                    row(j + 1) = ProcessCellValue(DirectCast(SelectedUnitOp, SinglePhaseSource.ReliefValve).MechPres.Value)
                End If
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            ' Loss method
            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'FittingLossMethod
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("FittingLossMethod"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'LENGTH
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SelectedUnitOp.GetPropertyValue("Length"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'ElevationChange
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SelectedUnitOp.GetPropertyValue("ElevationChange"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)


            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'MATERIAL
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SelectedUnitOp.GetPropertyValue("Material"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'ROUGHNESS
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SelectedUnitOp.GetPropertyValue("Roughness"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'NOMINALDIAMETER
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SelectedUnitOp.GetPropertyValue("NominalDiameter"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'SCHEDULE
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SelectedUnitOp.GetPropertyValue("Schedule"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'INTERNALDIAMETER
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SelectedUnitOp.GetPropertyValue("InternalDiameter"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'UsePipeClass
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SelectedUnitOp.GetPropertyValue("UsePipeClass"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Koffset
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SelectedUnitOp.GetPropertyValue("KOffset"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'KMultiply
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SelectedUnitOp.GetPropertyValue("KMultiply"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            ' This row holds each scenario's static or total pressure drop, chosen per call by the
            ' ShowTotalPressure preference.
            row(0) = FullRows(index)
            index = index + 1 'mechPress
            For j As Integer = 0 To scens.Count - 1 Step 1
                If FlarenetApplication.Instance.GetPreferences().ShowTotalPressure = PressureDropMode.Static Then
                    row(j + 1) = ProcessCellValue(SourceDataList(j).StaticPresDrop)
                Else
                    row(j + 1) = ProcessCellValue(SourceDataList(j).TotalPresDrop)
                End If

            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'VLEMETHOD
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("VLEMethod"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Tempincalc
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("Tempincalc"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Quality
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("Quality"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Enthalpy
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("Enthalpy"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Entropy
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("Entropy"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Energy
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("Energy"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'Basis
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("Basis"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            row = ScenarioTabInITS1Excel.NewRow
            row(0) = FullRows(index)
            index = index + 1 'MolWt
            For j As Integer = 0 To scens.Count - 1 Step 1
                row(j + 1) = ProcessCellValue(SourceDataList(j).GetPropertyValue("MolWt"))
            Next
            ScenarioTabInITS1Excel.Rows.Add(row)

            ' Component rows are labelled with the component name instead of a resource label.
            ' Fractions are passed without a format string, so a Double fraction is shown with the
            ' default "n3".
            For i As Integer = 0 To comps.Count - 1 Step 1
                row = ScenarioTabInITS1Excel.NewRow
                row(0) = comps.Item(i).Name
                index = index + 1
                For j As Integer = 0 To scens.Count - 1 Step 1
                    row(j + 1) = ProcessCellValue(SourceDataList(j).Composition.Item(i))
                Next
                ScenarioTabInITS1Excel.Rows.Add(row)
            Next

            scenarioTable = ScenarioTabInITS1Excel
        End If

        Return scenarioTable


    End Function

    ''' <summary>
    ''' Current-scenario version of the source table, built from each source unit's own SrcData.
    ''' When operation is given, only that unit is considered. Only exact ControlValve and
    ''' ReliefValve types produce rows, in unit operation order, and "UOs" maps each row index to
    ''' its unit. The positional column layout matches GetSourceDataForAllScenarios, including
    ''' component fractions from column 39.
    ''' </summary>
    Public Function GetSourceDataTable(Optional operation As UnitOperationBase = Nothing) As DataTable
        Dim table As DataTable = ReadFormat("Source")
        table.TableName = FlarenetApplication.Instance.CurrentCase.CurrentScenario.Name & "_" & table.TableName
        Dim tabSourceDictionary As Dictionary(Of Integer, UnitOperationBase) = New Dictionary(Of Integer, UnitOperationBase)
        Dim Id As Integer = 0

        'We add the compositions to the columns
        Dim ComponentsList As List(Of Component) = FlarenetApplication.Instance.CurrentCase.GetComponents()
        For Each comp As Component In ComponentsList
            Dim Column As DataColumn = table.Columns.Add(comp.Name.Trim, GetType(String))
            Column.ExtendedProperties("ColumnWidth") = 22
            Column.ExtendedProperties("Alignment") = 2
            Column.ExtendedProperties("Repeat") = 0
            Column.ExtendedProperties("UnitType") = String.Empty
        Next

        Dim format = XmlUtility.GetFormat("Composition", "Fraction")
        Dim FlarenetSourceList As List(Of UnitOperationBase)
        ' An operation of any other type yields a table that has the format and component columns
        ' but no rows.
        If (operation Is Nothing) Then
            FlarenetSourceList = FlarenetApplication.Instance.GetUnitOps
        Else
            FlarenetSourceList = New List(Of UnitOperationBase)
            FlarenetSourceList.Add(operation)
        End If

        For Each currentUnitOp As UnitOperationBase In FlarenetSourceList
            If currentUnitOp.GetType.Equals(GetType(SinglePhaseSource.ControlValve)) Then
                Dim unitop As SinglePhaseSource.ControlValve = currentUnitOp
                Dim usn As Object = ""
                If unitop.ConnectionDictionary.ContainsKey(ConnectionPosition.AtStartPoint) Then
                    usn = unitop.ConnectionDictionary(ConnectionPosition.AtStartPoint).ParentUnitOperation.ToString()
                End If
                Dim row As DataRow = table.NewRow
                row(0) = unitop.Name
                row(1) = unitop.Location
                row(2) = usn
                row(3) = FnetResources.ResourceHelper.GetString("Type_" + unitop.GetType().Name)
                ' The ignored flag here comes from the unit's Ignore property, whereas the
                ' per-scenario builder reads each scenario's SourceData.Ignored.
                row(4) = TranslateBooleanToYesNo(unitop.Ignore)
                row(5) = ProcessCellValue(unitop.SrcData.InletPressure)

                Dim TemperatureSuffix As String
                ' A string might be added to the temperature to add + or - to the temperature
                ' depending whether the spec imposed is superheat or subcool.
                TemperatureSuffix = String.Empty
                Select Case unitop.SrcData.InletTempSpec()
                    Case Common.en_TemperatureSpec.Superheat
                        TemperatureSuffix = " (+)"
                    Case Common.en_TemperatureSpec.Subcool
                        TemperatureSuffix = " (-)"
                End Select

                ' Same suffix rule as the per-scenario table: superheat adds " (+)" and subcool
                ' adds " (-)" to the unformatted inlet temperature.
                row(6) = String.Format("{0}{1}", unitop.SrcData.InletTemp.Value, TemperatureSuffix)
                row(7) = ProcessCellValue(unitop.SrcData.PresAllow)
                row(8) = ProcessCellValue(unitop.SrcData.OutletTemperature)
                row(9) = ProcessCellValue(unitop.SrcData.MassFlow)
                row(10) = ""
                row(11) = ProcessCellValue(unitop.SrcData.VolFlowincalc)
                row(12) = ProcessCellValue(unitop.FlangeDiameter)
                row(13) = ""
                row(14) = ""
                row(15) = ""
                row(16) = ""
                row(17) = ""
                row(18) = ProcessCellValue(unitop.SrcData.FittingLossMethod)
                row(19) = ProcessCellValue(unitop.Length)
                row(20) = ProcessCellValue(unitop.ElevationChange)
                row(21) = ProcessCellValue(unitop.Material)
                row(22) = ProcessCellValue(unitop.Roughness)
                row(23) = ProcessCellValue(unitop.NominalDiameter)
                row(24) = ProcessCellValue(unitop.Schedule)
                row(25) = ProcessCellValue(unitop.InternalDiameter)
                row(26) = ProcessCellValue(unitop.UsePipeClass)
                row(27) = ProcessCellValue(unitop.KOffset)
                row(28) = ProcessCellValue(unitop.KMultiply)

                If FlarenetApplication.Instance.GetPreferences().ShowTotalPressure = PressureDropMode.Static Then
                    row(29) = ProcessCellValue(unitop.SrcData.StaticPresDrop)
                Else
                    row(29) = ProcessCellValue(unitop.SrcData.TotalPresDrop)
                End If

                row(30) = ProcessCellValue(unitop.SrcData.VLEMethod)
                row(31) = ProcessCellValue(unitop.SrcData.Tempincalc)
                row(32) = ProcessCellValue(unitop.SrcData.Quality)
                row(33) = ProcessCellValue(unitop.SrcData.Enthalpy)
                row(34) = ProcessCellValue(unitop.SrcData.Entropy)
                row(35) = ProcessCellValue(unitop.SrcData.Energy)
                row(36) = ProcessCellValue(unitop.SrcData.Composition.Basis)
                row(37) = ProcessCellValue(unitop.SrcData.Composition.MolWt)
                row(38) = ProcessCellValue(unitop.SrcData.SPLCalc)

                ' Component k of the unit's SrcData composition goes to column 39 + k, formatted
                ' with the Composition Fraction format.
                For i As Integer = 39 To table.Columns.Count - 1 Step 1
                    row(i) = ProcessCellValue(unitop.SrcData.Composition(i - 39), format)
                Next

                tabSourceDictionary.Add(Id, unitop)
                table.Rows.Add(row)
                Id = Id + 1

            ElseIf currentUnitOp.GetType.Equals(GetType(SinglePhaseSource.ReliefValve)) Then
                Dim unitop As SinglePhaseSource.ReliefValve = currentUnitOp
                Dim usn As Object = ""
                If unitop.ConnectionDictionary.ContainsKey(ConnectionPosition.AtStartPoint) Then
                    usn = unitop.ConnectionDictionary(ConnectionPosition.AtStartPoint).ParentUnitOperation.ToString()
                End If
                Dim row As DataRow = table.NewRow
                row(0) = unitop.Name
                row(1) = unitop.Location
                row(2) = usn
                row(3) = FnetResources.ResourceHelper.GetString("Type_" + unitop.GetType().Name)
                row(4) = TranslateBooleanToYesNo(unitop.Ignore)
                row(5) = ProcessCellValue(unitop.SrcData.InletPressure)

                Dim TemperatureSuffix As String
                ' A string might be added to the temperature to add + or - to the temperature
                ' depending whether the spec imposed is superheat or subcool.
                TemperatureSuffix = String.Empty
                Select Case unitop.SrcData.InletTempSpec()
                    Case Common.en_TemperatureSpec.Superheat
                        TemperatureSuffix = " (+)"
                    Case Common.en_TemperatureSpec.Subcool
                        TemperatureSuffix = " (-)"
                End Select

                row(6) = String.Format("{0}{1}", unitop.SrcData.InletTemp.Value, TemperatureSuffix)
                row(7) = ProcessCellValue(unitop.SrcData.PresAllow)
                row(8) = ProcessCellValue(unitop.SrcData.OutletTemperature)
                row(9) = ProcessCellValue(unitop.SrcData.MassFlow)
                row(10) = ProcessCellValue(unitop.SrcData.RatedFlow)
                row(11) = ProcessCellValue(unitop.SrcData.VolFlowincalc)
                row(12) = ProcessCellValue(unitop.FlangeDiameter)
                row(13) = unitop.ValveCount
                row(14) = unitop.ValveType
                row(15) = ProcessCellValue(unitop.ValveArea)
                row(16) = ProcessCellValue(unitop.OrificeType)
                ' MechPres is passed whole here; ProcessCellValue unwraps it when it is a
                ' DoubleSimVar before formatting.
                row(17) = ProcessCellValue(unitop.MechPres)
                row(18) = ProcessCellValue(unitop.SrcData.FittingLossMethod)
                row(19) = ProcessCellValue(unitop.Length)
                row(20) = ProcessCellValue(unitop.ElevationChange)
                row(21) = ProcessCellValue(unitop.Material)
                row(22) = ProcessCellValue(unitop.Roughness)
                row(23) = ProcessCellValue(unitop.NominalDiameter)
                row(24) = ProcessCellValue(unitop.Schedule)
                row(25) = ProcessCellValue(unitop.InternalDiameter)
                row(26) = ProcessCellValue(unitop.UsePipeClass)
                row(27) = ProcessCellValue(unitop.KOffset)
                row(28) = ProcessCellValue(unitop.KMultiply)

                If FlarenetApplication.Instance.GetPreferences().ShowTotalPressure = PressureDropMode.Static Then
                    row(29) = ProcessCellValue(unitop.SrcData.StaticPresDrop)
                Else
                    row(29) = ProcessCellValue(unitop.SrcData.TotalPresDrop)
                End If
                row(30) = ProcessCellValue(unitop.SrcData.VLEMethod)
                row(31) = ProcessCellValue(unitop.SrcData.Tempincalc)
                row(32) = ProcessCellValue(unitop.SrcData.Quality)
                row(33) = ProcessCellValue(unitop.SrcData.Enthalpy)
                row(34) = ProcessCellValue(unitop.SrcData.Entropy)
                row(35) = ProcessCellValue(unitop.SrcData.Energy)
                row(36) = ProcessCellValue(unitop.SrcData.Composition.Basis)
                row(37) = ProcessCellValue(unitop.SrcData.Composition.MolWt)
                row(38) = ProcessCellValue(unitop.SrcData.SPLCalc)

                For i As Integer = 39 To table.Columns.Count - 1 Step 1
                    row(i) = ProcessCellValue(unitop.SrcData.Composition(i - 39), format)
                Next

                tabSourceDictionary.Add(Id, unitop)
                table.Rows.Add(row)
                Id = Id + 1

            End If
        Next
        table.ExtendedProperties("UOs") = tabSourceDictionary
        Return table
    End Function

    ''' <summary>
    ''' Runs the empty-string-to-Nothing pass over the current-scenario source table, so blank
    ''' relief-valve columns and other empty cells become Nothing.
    ''' </summary>
    Public Function GetNullableSourceDataTable() As DataTable
        Dim table As DataTable = GetSourceDataTable()

        For Each Row As DataRow In table.Rows
            For Each Column As DataColumn In table.Columns
                If Row(Column).Equals(String.Empty) Then Row(Column) = Nothing
            Next
        Next

        Return table

    End Function

    ''' <summary>
    ''' Produces one row per pipe of the current case whose result mass flow is not -32767. Each
    ''' cell is chosen by its column's DataType. PipeProperty reads the pipe, Property reads the
    ''' result, Property1 and Property2 read the result at index 1 or 2, and FittingProperty
    ''' computes the fittings length. Every value then passes through ProcessCellValue, and "UOs"
    ''' maps each row index to its pipe.
    ''' </summary>
    Public Function GetResultDataTable() As DataTable
        Dim table As DataTable = ReadFormat("Result")
        ' The two energy flow columns are removed before the rename loop;
        ' DataColumnCollection.Remove throws if the format lacks either name.
        table.Columns.Remove("energyflowup")
        table.Columns.Remove("energyflowdown")


        If FlarenetApplication.Instance.GetPreferences().ShowTotalPressure = PressureDropMode.Total Then
            For Each C As DataColumn In table.Columns
                ' Column names act as format patterns, so a {0} placeholder becomes "total" or
                ' "static"; for example, "Pressure ({0})" becomes "Pressure (total)", while a name
                ' without a placeholder is left unchanged.
                C.ColumnName = String.Format(C.ColumnName, "total")
            Next
        Else
            For Each C As DataColumn In table.Columns
                C.ColumnName = String.Format(C.ColumnName, "static")
            Next
        End If

        table.TableName = FlarenetApplication.Instance.CurrentCase.CurrentScenario.Name & "_" & table.TableName
        Dim tabCaseDictionary As Dictionary(Of Integer, UnitOperationBase) = New Dictionary(Of Integer, UnitOperationBase)
        Dim Id As Integer = 0

        For Each pipe As Pipe In FlarenetApplication.Instance.CurrentCase.GetUnitOps.OfType(Of Pipe)()
            Dim res As Result = pipe.ResObj
            If res.MassFlow.Value <> -32767 Then
                Dim row As DataRow = table.NewRow

                For Each col As DataColumn In table.Columns
                    Dim datatype As String = CStr(col.ExtendedProperties("DataType"))
                    Dim datakey As String = CStr(col.ExtendedProperties("DataKey"))
                    Dim cellvalue As Object = String.Empty
                    If String.Compare(datatype, "PipeProperty", True) = 0 Then
                        cellvalue = pipe.GetPropertyValue(datakey)
                    ElseIf String.Compare(datatype, "Property", True) = 0 Then
                        If String.Compare(datakey, "FlowRegime", True) = 0 Then
                            ' FlowRegime joins the values at indexes 1 and 2 as "a/b".
                            cellvalue = String.Format("{0}/{1}", res.GetPropertyValue(datakey, 1), res.GetPropertyValue(datakey, 2))

                            ' When both halves are empty, the joined text is just "/" and is
                            ' blanked; if only one half is empty the text still shows, for example
                            ' "a/".
                            If (cellvalue = "/") Then
                                cellvalue = String.Empty
                            End If
                        Else
                            cellvalue = res.GetPropertyValue(datakey)
                        End If
                    ElseIf String.Compare(datatype, "Property1", True) = 0 Then
                        cellvalue = res.GetPropertyValue(datakey, 1)
                    ElseIf String.Compare(datatype, "Property2", True) = 0 Then
                        cellvalue = res.GetPropertyValue(datakey, 2)
                    ElseIf String.Compare(datatype, "FittingProperty", True) = 0 Then
                        If (String.Compare(datakey, "FittingsLength", True) = 0) Then
                            ' A pipe LengthMultiplier of -32767 falls back to the solver's
                            ' LengthMultiplier. Fittings length is the equivalent length minus the
                            ' pipe length times that multiplier; for example, 120 − 100 × 1.1
                            ' gives 10.
                            Dim LengthMultiplier As Double = IIf(pipe.LengthMultiplier.Value = -32767, FlarenetApplication.Instance.GetSolver.LengthMultiplier, pipe.LengthMultiplier.Value)
                            Dim ft As Double = res.Equivlength.Value - pipe.Length.Value * LengthMultiplier
                            ' IIf evaluates both branches, so ToString runs even when the result
                            ' is blanked. The formatted text then passes through ProcessCellValue
                            ' unchanged, because no format string is given there.
                            cellvalue = IIf(Common.IsEmpty(ft), String.Empty, ft.ToString(XmlUtility.GetFormat(res.GetType.Name, "FittingsLength")))
                        End If
                    End If

                    row(col.Ordinal) = ProcessCellValue(cellvalue)
                Next
                tabCaseDictionary.Add(Id, pipe)
                table.Rows.Add(row)
                Id = Id + 1
            End If
        Next

        table.ExtendedProperties("UOs") = tabCaseDictionary
        Return table
    End Function

    ''' <summary>
    ''' Lists the point results along one pipe. Each point gets three rows, for states 0, 1 and 4,
    ''' labelled F, V and L; states 2 and 3 are skipped. Only the F row carries the 1-based point
    ''' number, the distance, the flow regime and the wall and insulation temperatures. The distance
    ''' for point i is i × length / (Count − 1); for example, a 100-long pipe with 5 points gives 0,
    ''' 25, 50, 75 and 100. At the end every empty-string cell becomes Nothing.
    ''' </summary>
    Public Function GetDetailedResultTable(ByVal currentPipe As Pipe) As DataTable
        Dim table As DataTable = ReadFormat("DetailedResult")

        If FlarenetApplication.Instance.GetPreferences().ShowTotalPressure = PressureDropMode.Total Then
            ' Only columns whose DataKey is "Pressure" are renamed, and every column needs a
            ' DataKey because ToString is called on it inside the filter.
            For Each C As DataColumn In table.Columns.OfType(Of DataColumn)().Where(Function(p) String.Compare(p.ExtendedProperties("DataKey").ToString(), "Pressure", True) = 0)
                C.ColumnName = String.Format(C.ColumnName, "total")
            Next
        Else
            For Each C As DataColumn In table.Columns.OfType(Of DataColumn)().Where(Function(p) String.Compare(p.ExtendedProperties("DataKey").ToString(), "Pressure", True) = 0)
                C.ColumnName = String.Format(C.ColumnName, "static")
            Next
        End If

        table.TableName = FlarenetApplication.Instance.CurrentCase.CurrentScenario.Name & "_" & table.TableName

        ' With no pipe, the table is returned with its renamed format columns and no rows.
        If currentPipe IsNot Nothing Then
            Dim PipeLength As Double = currentPipe.Length.Value
            Dim firstResult As PointResult = Nothing
            Dim Count As Integer = currentPipe.DetailedResObj.PointResults.Count

            Dim IncrementDx As Double = PipeLength / (Count - 1)
            For i = 0 To Count - 1 Step 1
                firstResult = currentPipe.DetailedResObj.PointResults(i)

                For State = 0 To 4 Step 1
                    If State = 2 OrElse State = 3 Then
                        Continue For
                    End If
                    Dim row As DataRow = table.NewRow

                    If State = 0 Then
                        row(0) = (i + 1).ToString()
                        row(1) = (i * IncrementDx).ToString(XmlUtility.GetFormat(firstResult.GetType.Name, "PipeDistance"), System.Globalization.CultureInfo.CurrentCulture)
                        row(2) = firstResult.FlowRegime
                    Else
                        row(0) = String.Empty
                        row(1) = String.Empty
                        row(2) = String.Empty
                    End If

                    Select Case State
                        Case 0
                            row(3) = "F"
                        Case 1
                            row(3) = "V"
                        Case 4
                            row(3) = "L"
                    End Select

                    ' firstResult(State) selects the flow phase for that state through
                    ' PointResult's default indexer, and each value is shown with its own
                    ' ToString.
                    row(4) = firstResult(State).Pressure.ToString()
                    row(5) = firstResult(State).Temperature.ToString()
                    row(6) = firstResult(State).Velocity.ToString()
                    row(7) = firstResult(State).MassFlow.ToString()
                    row(8) = firstResult(State).Holdup.ToString()
                    If State = 0 Then
                        row(9) = firstResult.WallTemperature.ToString()
                        row(10) = firstResult.InsulationInnerTemp.ToString()
                        row(11) = firstResult.InsulationOuterTemp.ToString()
                    Else
                        row(9) = String.Empty
                        row(10) = String.Empty
                        row(11) = String.Empty
                    End If

                    table.Rows.Add(row)
                Next
            Next
        End If

        For Each row As DataRow In table.Rows
            For Each column As DataColumn In table.Columns
                If row(column).Equals(String.Empty) Then row(column) = Nothing
            Next
        Next

        Return table
    End Function

    ''' <summary>
    ''' Uses the same point and state rows as GetDetailedResultTable, with the point number and
    ''' distance only on F rows. From column 3 on, each row holds the Phase properties found by
    ''' reflection, read from that state's PhaseProperties. The same property names are excluded as
    ''' in the physical properties tables, so columns stay aligned.
    ''' </summary>
    Public Function GetDetailedPropertiesDataTable(ByVal currentPipe As Pipe) As DataTable
        Dim table As DataTable = ReadFormat("DetailedProperties")
        table.TableName = FlarenetApplication.Instance.CurrentCase.CurrentScenario.Name & "_" & table.TableName

        If currentPipe IsNot Nothing Then
            Dim firstResult As PointResult = Nothing
            Dim Count As Integer = currentPipe.DetailedResObj.PointResults.Count

            Dim IncrementDx As Double = currentPipe.Length.Value / (Count - 1)
            For i = 0 To Count - 1 Step 1
                firstResult = currentPipe.DetailedResObj.PointResults(i)

                For State = 0 To 4 Step 1
                    If State = 2 OrElse State = 3 Then
                        Continue For
                    End If
                    Dim row As DataRow = table.NewRow

                    If State = 0 Then
                        row(0) = (i + 1).ToString()
                        row(1) = (i * IncrementDx).ToString(XmlUtility.GetFormat(firstResult.GetType.Name, "PipeDistance"), System.Globalization.CultureInfo.CurrentCulture)
                    Else
                        row(0) = String.Empty
                        row(1) = String.Empty
                    End If

                    Select Case State
                        Case 0
                            row(2) = "F"
                        Case 1
                            row(2) = "V"
                        Case 4
                            row(2) = "L"
                    End Select

                    ' index starts at 3 because columns 0 to 2 hold the point number, the distance
                    ' and the state label.
                    Dim index As Integer = 3
                    ' Now, the physical properties
                    For Each pi As System.Reflection.PropertyInfo In GetType(Phase).GetProperties()
                        If String.Compare(pi.Name, "ScenarioName", True) <> 0 AndAlso
                                String.Compare(pi.Name, "SegmentName", True) <> 0 AndAlso
                                String.Compare(pi.Name, "Composition", True) <> 0 AndAlso
                                String.Compare(pi.Name, "CoupledProperties", True) <> 0 AndAlso
                                String.Compare(pi.Name, "PropertyByName", True) <> 0 AndAlso
                                String.Compare(pi.Name, "SimVars", True) <> 0 AndAlso
                                String.Compare(pi.Name, "ExportTag", True) <> 0 AndAlso
                                String.Compare(pi.Name, "SegmentEnd", True) <> 0 AndAlso
                                String.Compare(pi.Name, "Phase", True) <> 0 Then

                            row(index) = ProcessCellValue(firstResult(State).PhaseProperties.GetPropertyValue(pi.Name))
                            index = index + 1
                        End If
                    Next

                    table.Rows.Add(row)
                Next
            Next
        End If

        For Each row As DataRow In table.Rows
            For Each column As DataColumn In table.Columns
                If row(column).Equals(String.Empty) Then row(column) = Nothing
            Next
        Next
        Return table

    End Function

    ''' <summary>
    ''' bmassfraction selects both the format ("DetailedMassFractions" or "DetailedMoleFractions")
    ''' and the composition basis set before reading. Rows follow the F, V, L pattern per point, and
    ''' component k goes to column 3 + k in GetComponents order.
    ''' </summary>
    Public Function GetDetailedCompositions(ByVal bmassfraction As Boolean, ByVal currentPipe As Pipe) As DataTable
        Dim table As DataTable = Nothing
        If bmassfraction Then
            table = ReadFormat("DetailedMassFractions")
        Else
            table = ReadFormat("DetailedMoleFractions")
        End If

        table.TableName = FlarenetApplication.Instance.CurrentCase.CurrentScenario.Name & "_" & table.TableName

        'We add the compositions to the columns
        Dim ComponentsList As List(Of Component) = FlarenetApplication.Instance.CurrentCase.GetComponents()
        For Each comp As Component In ComponentsList
            Dim Column As DataColumn = table.Columns.Add(comp.Name.Trim, GetType(String))
            Column.ExtendedProperties("ColumnWidth") = 22
            Column.ExtendedProperties("Alignment") = 2
            Column.ExtendedProperties("Repeat") = 0
            Column.ExtendedProperties("DataKey") = "Fraction"
            Column.ExtendedProperties("UnitType") = String.Empty
            Column.ExtendedProperties("ColumnType") = 2
        Next

        If currentPipe IsNot Nothing Then
            Dim firstResult As PointResult = Nothing
            Dim Count As Integer = currentPipe.DetailedResObj.PointResults.Count
            Dim IncrementDx As Double = currentPipe.Length.Value / (Count - 1)
            For i = 0 To Count - 1 Step 1
                firstResult = currentPipe.DetailedResObj.PointResults(i)

                For State = 0 To 4 Step 1
                    Dim row As DataRow = table.NewRow
                    If State = 2 OrElse State = 3 Then
                        Continue For
                    End If

                    If State = 0 Then
                        row(0) = (i + 1).ToString()
                        row(1) = (i * IncrementDx).ToString(XmlUtility.GetFormat(firstResult.GetType.Name, "PipeDistance"), System.Globalization.CultureInfo.CurrentCulture)
                    Else
                        row(0) = String.Empty
                        row(1) = String.Empty
                    End If

                    Select Case State
                        Case 0
                            row(2) = "F"
                        Case 1
                            row(2) = "V"
                        Case 4
                            row(2) = "L"
                    End Select

                    ' The composition comes from FlowPhase(State).PhaseProperties, and its basis
                    ' is set on that object just before the values are read.
                    Dim comp As Composition = firstResult.FlowPhase(State).PhaseProperties.Composition
                    If bmassfraction = True Then
                        comp.Basis.Value = Common.en_Basis.MassFractions
                    Else
                        comp.Basis.Value = Common.en_Basis.MoleFractions
                    End If

                    Dim format = XmlUtility.GetFormat("Composition", "Fraction")
                    For j = 3 To table.Columns.Count - 1 Step 1
                        row(j) = ProcessCellValue(comp(j - 3), format)
                    Next

                    table.Rows.Add(row)
                Next

            Next
        End If

        For Each row As DataRow In table.Rows
            For Each column As DataColumn In table.Columns
                If row(column).Equals(String.Empty) Then row(column) = Nothing
            Next
        Next
        Return table
    End Function


    ''' <summary>
    ''' Uses the same row selection and "UOs" mapping as GetResultDataTable, but fills the cells by
    ''' fixed position from typed Result properties, each shown with its own ToString or a named
    ''' format from XmlUtility. The Result format must therefore keep these 41 columns, 0 to 40, in
    ''' this order after the two removals.
    ''' </summary>
    Public Function GetFormatedResultDataTable() As DataTable
        Dim table As DataTable = ReadFormat("Result")
        table.Columns.Remove("energyflowup")
        table.Columns.Remove("energyflowdown")


        If FlarenetApplication.Instance.GetPreferences().ShowTotalPressure = PressureDropMode.Total Then
            For Each C As DataColumn In table.Columns
                C.ColumnName = String.Format(C.ColumnName, "total")
            Next
        Else
            For Each C As DataColumn In table.Columns
                C.ColumnName = String.Format(C.ColumnName, "static")
            Next
        End If

        table.TableName = FlarenetApplication.Instance.CurrentCase.CurrentScenario.Name & "_" & table.TableName
        Dim tabCaseDictionary As Dictionary(Of Integer, UnitOperationBase) = New Dictionary(Of Integer, UnitOperationBase)
        Dim Id As Integer = 0

        For Each pipe As Pipe In FlarenetApplication.Instance.CurrentCase.GetUnitOps.OfType(Of Pipe)()
            Dim res As Result = pipe.ResObj
            If res.MassFlow.Value <> -32767 Then
                Dim row As DataRow = table.NewRow
                row(0) = pipe.Name
                row(1) = pipe.InternalDiameter.ToString()
                row(2) = res.Equivlength.ToString()
                ' The same fittings length rule as GetResultDataTable: a pipe multiplier of -32767
                ' falls back to the solver value, and the length is equivalent length minus length
                ' times multiplier.
                Dim LengthMultiplier As Double = IIf(pipe.LengthMultiplier.Value = -32767, FlarenetApplication.Instance.GetSolver.LengthMultiplier, pipe.LengthMultiplier.Value)
                Dim ft As Double = res.Equivlength.Value - pipe.Length.Value * LengthMultiplier
                If Common.IsEmpty(ft) Then
                    row(3) = String.Empty
                Else
                    row(3) = ft.ToString(XmlUtility.GetFormat(res.GetType.Name, "FittingsLength"), System.Globalization.CultureInfo.CurrentCulture)
                End If
                row(4) = pipe.Length.ToString()
                row(5) = res.MassFlow.ToString()
                row(6) = res.MolarFlow.ToString()
                row(7) = res.RatedFlow.ToString()
                row(8) = res.PresDrop.ToString(XmlUtility.GetFormat(res.GetType.Name, "PresDrop"), System.Globalization.CultureInfo.CurrentCulture)
                row(9) = res.Noise.ToString()
                row(10) = res.SourcePres.ToString()
                ' Index 0 fills columns 11 to 18 and index 1 fills the parallel block at columns
                ' 19 to 26, property for property.
                row(11) = res.Pressure(0).ToString()
                row(12) = res.Temperature(0).ToString()
                row(13) = res.Velocity(0).ToString()
                row(14) = res.MachNo(0).ToString()
                row(15) = res.RhoV2(0).ToString()
                row(16) = res.EnthalpyEnergy(0).ToString(XmlUtility.GetFormat(res.GetType.Name, "EnthalpyEnergy"), System.Globalization.CultureInfo.CurrentCulture)
                row(17) = res.VolFlow(0).ToString(XmlUtility.GetFormat(res.GetType.Name, "VolFlow"), System.Globalization.CultureInfo.CurrentCulture)
                row(18) = res.SPL(0).ToString()
                row(19) = res.Pressure(1).ToString()
                row(20) = res.Temperature(1).ToString()
                row(21) = res.Velocity(1).ToString()
                row(22) = res.MachNo(1).ToString()
                row(23) = res.RhoV2(1).ToString()
                row(24) = res.EnthalpyEnergy(1).ToString(XmlUtility.GetFormat(res.GetType.Name, "EnthalpyEnergy"), System.Globalization.CultureInfo.CurrentCulture)
                row(25) = res.VolFlow(1).ToString(XmlUtility.GetFormat(res.GetType.Name, "VolFlow"), System.Globalization.CultureInfo.CurrentCulture)
                row(26) = res.SPL(1).ToString()
                ' The flow regime shows "a/b" only when both halves are non-empty; otherwise the
                ' cell is empty, unlike GetResultDataTable, which keeps a single half.
                row(27) = IIf(String.IsNullOrEmpty(res.FlowRegime(0)) OrElse String.IsNullOrEmpty(res.FlowRegime(1)), String.Empty, String.Format("{0}/{1}", res.FlowRegime(0), res.FlowRegime(1)))
                row(28) = res.dp_F.ToString()
                row(29) = res.dp_A.ToString()
                row(30) = res.dp_E.ToString()
                row(31) = res.Dp_Fittings.ToString()
                row(32) = res.FrictionFactor.ToString(XmlUtility.GetFormat(res.GetType.Name, "FrictionFactor"), System.Globalization.CultureInfo.CurrentCulture)
                row(33) = res.Reynolds.ToString()
                row(34) = res.Duty.ToString()
                row(35) = res.HtcOverall.ToString()
                row(36) = res.HtcConvExternal.ToString()
                row(37) = res.HtcRadExt.ToString()
                row(38) = res.HtcInternal.ToString()
                row(39) = res.WallTemperature.ToString()
                row(40) = res.ExtTemperature.ToString()

                tabCaseDictionary.Add(Id, pipe)
                table.Rows.Add(row)
                Id = Id + 1
            End If
        Next

        table.ExtendedProperties("UOs") = tabCaseDictionary
        Return table
    End Function

    ''' <summary>
    ''' Adds one row per HorizontalSeparator, then one per VerticalSeparator, from each separator's
    ''' ResObj. Cells a type does not supply are set to empty text, and the vertical type puts
    ''' MinSepPathLength in column 7 instead of 6. AddRowToKODrumsTable then fills the connection
    ''' columns 9 to 14 and appends the row.
    ''' </summary>
    Public Function GetResultDataforKODrums() As DataTable
        Dim table As New DataTable
        table = ReadFormat("KODrumsSummary")
        Dim tabCaseDictionary As Dictionary(Of Integer, UnitOperationBase) = New Dictionary(Of Integer, UnitOperationBase)

        For Each unitop As HorizontalSeparator In FlarenetApplication.Instance.CurrentCase.GetUnitOps.OfType(Of HorizontalSeparator)()
            Dim row As DataRow = table.NewRow
            row(0) = unitop.ResObj.SeparatorName
            row(1) = "Horizontal"
            row(2) = ProcessCellValue(unitop.ResObj.ScenarioName)
            row(3) = ProcessCellValue(unitop.ResObj.ProbSeparation)
            row(4) = ProcessCellValue(unitop.ResObj.ProbOverfill)
            row(5) = ProcessCellValue(unitop.ResObj.RatingMaxDropletDiameterRated)
            row(6) = ProcessCellValue(unitop.ResObj.MinSepPathLength)
            row(7) = ProcessCellValue("") ' Value not in SS
            row(8) = ProcessCellValue(unitop.ResObj.RatingHoldupLiquidLevel)
            ' AddRowToKODrumsTable returns the same table it is given, so this reassignment keeps
            ' table pointing at the object the rows are added to.
            table = AddRowToKODrumsTable(unitop, table, row)
        Next

        For Each unitop As VerticalSeparator In FlarenetApplication.Instance.CurrentCase.GetUnitOps.OfType(Of VerticalSeparator)()
            Dim row As DataRow = table.NewRow
            row(0) = ProcessCellValue(unitop.ResObj.SeparatorName)
            row(1) = ProcessCellValue("Vertical")
            row(2) = ProcessCellValue(unitop.ResObj.ScenarioName)
            row(3) = ProcessCellValue(unitop.ResObj.ProbSeparation)
            row(4) = ProcessCellValue("") 'ProbOverfill: Value not in SS
            row(5) = ProcessCellValue(unitop.ResObj.RatingMaxDropletDiameterRated)
            row(6) = ProcessCellValue("") ' Value not in SS
            row(7) = ProcessCellValue(unitop.ResObj.MinSepPathLength)
            row(8) = ProcessCellValue("") 'Level: Value not in SS
            table = AddRowToKODrumsTable(unitop, table, row)
        Next
        Return table
    End Function

    ''' <summary>
    ''' Fills the neighbour columns of newrow, appends it to table and returns table. When p has at
    ''' least one connected connection, the start, branch and end connections each fill a mass flow
    ''' and pressure pair: columns 9 and 10, 11 and 12, and 13 and 14. Pressure comes from the
    ''' neighbour's PresProp at the connection's Position minus one, so Position 2 reads
    ''' PresProp(1). Each connected neighbour is cast to Pipe, so every connection must lead to a
    ''' pipe.
    ''' </summary>
    Public Function AddRowToKODrumsTable(ByVal p As UnitOperationBase, ByVal table As DataTable, ByVal newrow As DataRow) As DataTable
        Dim AllConnections As List(Of ConnectionInfo) = p.GetAllConnectedConnections()
        If (AllConnections IsNot Nothing AndAlso AllConnections.Count > 0) Then
            Dim uc As ConnectionInfo = Nothing, dc As ConnectionInfo = Nothing, bc As ConnectionInfo = Nothing
            If p.ConnectionDictionary.ContainsKey(ConnectionPosition.AtStartPoint) Then uc = p.ConnectionDictionary(ConnectionPosition.AtStartPoint)
            If p.ConnectionDictionary.ContainsKey(ConnectionPosition.AtEndPoint) Then dc = p.ConnectionDictionary(ConnectionPosition.AtEndPoint)
            If p.ConnectionDictionary.ContainsKey(ConnectionPosition.AtBranch) Then bc = p.ConnectionDictionary(ConnectionPosition.AtBranch)
            Dim SingleConection As ConnectionInfo = If(uc, dc)
            If SingleConection Is Nothing Then
                SingleConection = bc
            End If

            Dim currentPipe = DirectCast(SingleConection.ParentUnitOperation, Pipe)
            Dim currentresult = currentPipe.ResObj
            Dim usnRes As Result, bsnRes As Result, dsnRes As Result
            If uc IsNot Nothing Then
                usnRes = DirectCast(uc.ParentUnitOperation, Pipe).ResObj
                ' An empty format string lets ProcessCellValue fall back to "n3" for the Double
                ' value.
                newrow(9) = ProcessCellValue(usnRes.MassFlow.Value, "")
                newrow(10) = ProcessCellValue(usnRes.PresProp(uc.Position - 1).Value, "")
            End If
            If bc IsNot Nothing Then
                bsnRes = DirectCast(bc.ParentUnitOperation, Pipe).ResObj
                newrow(11) = ProcessCellValue(bsnRes.MassFlow.Value, "")
                newrow(12) = ProcessCellValue(bsnRes.PresProp(bc.Position - 1).Value, "")
            End If
            If dc IsNot Nothing Then
                dsnRes = DirectCast(dc.ParentUnitOperation, Pipe).ResObj
                newrow(13) = ProcessCellValue(dsnRes.MassFlow.Value, "")
                newrow(14) = ProcessCellValue(dsnRes.PresProp(dc.Position - 1).Value, "")
            End If
        End If
        table.Rows.Add(newrow)
        Return table
    End Function


    ''' <summary>
    ''' Applies the same column-by-DataType logic as GetResultDataTable, but builds one table per
    ''' scenario from that scenario's Results. Only results whose segment resolves to exactly a Pipe
    ''' get a row, and no mass flow check is applied. Table names are "&lt;scenario&gt;_&lt;format
    ''' name&gt;".
    ''' </summary>
    Public Function GetResultDataForAllScenarios() As DataSet
        Dim ds As New DataSet
        ' Each scenario table gets its own "UOs" dictionary, and its keys start again at 0 so
        ' they match that table's row indexes.
        Dim tabCaseDictionary As Dictionary(Of Integer, UnitOperationBase) = New Dictionary(Of Integer, UnitOperationBase)
        Dim table = ReadFormat("Result")
        Dim Id As Integer = 0
        table.Columns.Remove("energyflowup")
        table.Columns.Remove("energyflowdown")

        If FlarenetApplication.Instance.GetPreferences().ShowTotalPressure = PressureDropMode.Total Then
            For Each C As DataColumn In table.Columns
                C.ColumnName = String.Format(C.ColumnName, "total")
            Next
        Else
            For Each C As DataColumn In table.Columns
                C.ColumnName = String.Format(C.ColumnName, "static")
            Next
        End If

        For Each scen As Scenario In FlarenetApplication.Instance.GetScenarios

            ' Columns are renamed once before cloning, so every scenario table has the same
            ' "total" or "static" headers.
            Dim table2 = table.Clone
            table2.TableName = scen.Name & "_" & table.TableName
            tabCaseDictionary = New Dictionary(Of Integer, UnitOperationBase)
            Id = 0
            For Each res As Result In scen.Results
                If FlarenetApplication.Instance.CurrentCase.UnitOpManager.GetUnitOperationByName(res.SegmentName).GetType.Equals(GetType(Pipe)) Then
                    Dim pipe As Pipe = FlarenetApplication.Instance.CurrentCase.UnitOpManager.GetUnitOperationByName(res.SegmentName)
                    Dim row As DataRow = table2.NewRow

                    For Each col As DataColumn In table2.Columns
                        Dim datatype As String = CStr(col.ExtendedProperties("DataType"))
                        Dim datakey As String = CStr(col.ExtendedProperties("DataKey"))
                        Dim cellvalue As Object = String.Empty

                        If String.Compare(datatype, "PipeProperty", True) = 0 Then
                            cellvalue = pipe.GetPropertyValue(datakey)
                        ElseIf String.Compare(datatype, "Property", True) = 0 Then
                            If String.Compare(datakey, "FlowRegime", True) = 0 Then
                                cellvalue = String.Format("{0}/{1}", res.GetPropertyValue(datakey, 1), res.GetPropertyValue(datakey, 2))

                                If (cellvalue = "/") Then
                                    cellvalue = String.Empty
                                End If
                            Else
                                cellvalue = res.GetPropertyValue(datakey)
                            End If
                        ElseIf String.Compare(datatype, "Property1", True) = 0 Then
                            cellvalue = res.GetPropertyValue(datakey, 1)
                        ElseIf String.Compare(datatype, "Property2", True) = 0 Then
                            cellvalue = res.GetPropertyValue(datakey, 2)
                        ElseIf String.Compare(datatype, "FittingProperty", True) = 0 Then
                            If (String.Compare(datakey, "FittingsLength", True) = 0) Then
                                Dim LengthMultiplier As Double = IIf(pipe.LengthMultiplier.Value = -32767, FlarenetApplication.Instance.GetSolver.LengthMultiplier, pipe.LengthMultiplier.Value)
                                Dim ft As Double = res.Equivlength.Value - pipe.Length.Value * LengthMultiplier
                                cellvalue = IIf(Common.IsEmpty(ft), String.Empty, ft.ToString(XmlUtility.GetFormat(res.GetType.Name, "FittingsLength")))
                            End If
                        End If

                        row(col.Ordinal) = ProcessCellValue(cellvalue)
                    Next
                    tabCaseDictionary.Add(Id, pipe)
                    Id = Id + 1
                    table2.Rows.Add(row)
                End If
            Next
            table2.ExtendedProperties("UOs") = tabCaseDictionary
            ds.Tables.Add(table2)
        Next

        Return ds
    End Function

    ''' <summary>
    ''' Produces one row per pipe, including derived types through OfType. Property columns pass
    ''' through ProcessCellValue, the usn and dsn keys show the connected units' text, and other
    ''' columns are empty. "UOs" maps each row index to its pipe.
    ''' </summary>
    Public Function GetPipeDataTable() As DataTable
        Dim table As DataTable = ReadFormat("Pipe")
        Dim tabpipeDictionary As Dictionary(Of Integer, UnitOperationBase) = New Dictionary(Of Integer, UnitOperationBase)
        Dim Id As Integer = 0

        For Each pipe As Pipe In FlarenetApplication.Instance.GetUnitOps.OfType(Of Pipe)()
            Dim usn As String = ""
            If pipe.ConnectionDictionary.ContainsKey(ConnectionPosition.AtStartPoint) Then
                usn = pipe.ConnectionDictionary(ConnectionPosition.AtStartPoint).ParentUnitOperation.ToString()
            End If
            Dim dsn As String = ""
            If pipe.ConnectionDictionary.ContainsKey(ConnectionPosition.AtEndPoint) Then
                dsn = pipe.ConnectionDictionary(ConnectionPosition.AtEndPoint).ParentUnitOperation.ToString()
            End If
            Dim row As DataRow = table.NewRow

            For Each col As DataColumn In table.Columns
                Dim datatype As String = CStr(col.ExtendedProperties("DataType"))
                Dim datakey As String = CStr(col.ExtendedProperties("DataKey"))
                Dim cellvalue As Object = String.Empty

                If String.Compare(datatype, "Property", True) = 0 Then
                    cellvalue = ProcessCellValue(pipe.GetPropertyValue(datakey))
                ElseIf String.Compare(datakey, "usn", True) = 0 Then
                    cellvalue = usn
                ElseIf String.Compare(datakey, "dsn", True) = 0 Then
                    cellvalue = dsn
                End If

                row(col.Ordinal) = cellvalue
            Next
            tabpipeDictionary.Add(Id, pipe)
            table.Rows.Add(row)
            Id = Id + 1
        Next
        table.ExtendedProperties("UOs") = tabpipeDictionary
        Return table

    End Function

    ''' <summary>
    ''' Builds the pipe table directly instead of post-processing GetPipeDataTable, blanking each
    ''' cell as it is written. It is declared without As, so callers receive it as Object.
    ''' </summary>
    Public Function GetNullablePipeDataTable()
        Dim table As DataTable = ReadFormat("Pipe")
        Dim tabpipeDictionary As Dictionary(Of Integer, UnitOperationBase) = New Dictionary(Of Integer, UnitOperationBase)
        Dim Id As Integer = 0

        For Each pipe As Pipe In FlarenetApplication.Instance.GetUnitOps.OfType(Of Pipe)()
            Dim usn As String = ""
            If pipe.ConnectionDictionary.ContainsKey(ConnectionPosition.AtStartPoint) Then
                usn = pipe.ConnectionDictionary(ConnectionPosition.AtStartPoint).ParentUnitOperation.ToString()
            End If
            Dim dsn As String = ""
            If pipe.ConnectionDictionary.ContainsKey(ConnectionPosition.AtEndPoint) Then
                dsn = pipe.ConnectionDictionary(ConnectionPosition.AtEndPoint).ParentUnitOperation.ToString()
            End If
            Dim row As DataRow = table.NewRow

            For Each col As DataColumn In table.Columns
                Dim datatype As String = CStr(col.ExtendedProperties("DataType"))
                Dim datakey As String = CStr(col.ExtendedProperties("DataKey"))
                Dim cellvalue As Object = String.Empty

                If String.Compare(datatype, "Property", True) = 0 Then
                    cellvalue = ProcessCellValue(pipe.GetPropertyValue(datakey))
                ElseIf String.Compare(datakey, "usn", True) = 0 Then
                    cellvalue = usn
                ElseIf String.Compare(datakey, "dsn", True) = 0 Then
                    cellvalue = dsn
                End If

                ' IsNullOrEmpty converts the Object value to String late-bound, so empty text
                ' becomes Nothing and any other value is stored unchanged.
                cellvalue = IIf(String.IsNullOrEmpty(cellvalue), Nothing, cellvalue)
                row(col.Ordinal) = cellvalue
            Next
            tabpipeDictionary.Add(Id, pipe)
            table.Rows.Add(row)
            Id = Id + 1
        Next
        table.ExtendedProperties("UOs") = tabpipeDictionary
        Return table

    End Function

    ''' <summary>
    ''' Converts a raw value to the text a cell shows, in this order. Nothing becomes empty text; an
    ''' enum goes through Common.EnumToString; a DoubleSimVar is unwrapped to its Value. A Double
    ''' equal to -32767 becomes empty, and any other Double is formatted with formatString, or "n3"
    ''' when none is given, in the current culture. A Boolean becomes the Yes or No resource, and
    ''' text "-32767" becomes empty. Other values that parse as Double are reformatted only when a
    ''' format is given. For example, 1234.5678 gives "1,234.568" under an English culture.
    ''' </summary>
    Private Shared Function ProcessCellValue(cellValue As Object, Optional ByVal formatString As String = "") As Object
        If cellValue Is Nothing Then
            Return String.Empty
        End If

        If cellValue.GetType().IsEnum() Then
            Return Common.EnumToString(cellValue)
        End If

        If cellValue.GetType().IsArray Then
            Dim len As Integer = cellValue.Length
            For i As Integer = 0 To len - 1 Step 1
            Next
        Else
            If (cellValue.GetType.Equals(GetType(DoubleSimVar))) Then
                cellValue = DirectCast(cellValue, DoubleSimVar).Value
            End If
        End If

        If cellValue.GetType.UnderlyingSystemType.Equals(GetType(Double)) Then
            cellValue = CDbl(cellValue)
            ' Comparing within Double.Epsilon amounts to exact equality at this magnitude, so only
            ' -32767 itself is blanked; for example, -32767.001 is still formatted.
            If Math.Abs(-32767 - CDbl(cellValue)) < Double.Epsilon Then
                cellValue = String.Empty
            Else
                If String.IsNullOrEmpty(formatString) Then formatString = "n3"
                cellValue = CDbl(cellValue).ToString(formatString, System.Globalization.CultureInfo.CurrentCulture)
            End If
        Else
            If cellValue.GetType.UnderlyingSystemType.Equals(GetType(Boolean)) Then
                cellValue = TranslateBooleanToYesNo(CBool(cellValue))
            ElseIf cellValue.ToString().Equals("-32767") Then
                cellValue = String.Empty
            Else
                Dim numValue As Double
                ' Strings already formatted upstream pass through unchanged when no format is
                ' given; with a format, the string "0.5" and format "0.00" give "0.50" under the
                ' current culture's parsing.
                If (Not String.IsNullOrEmpty(formatString) AndAlso Double.TryParse(CStr(cellValue), numValue)) Then
                    cellValue = numValue.ToString(formatString, System.Globalization.CultureInfo.CurrentCulture)
                End If
            End If
        End If

        Return cellValue
    End Function

    ''' <summary>
    ''' Returns the localized Yes or No resource string, so the text follows the UI culture rather
    ''' than True or False.
    ''' </summary>
    Private Shared Function TranslateBooleanToYesNo(ByVal val As Boolean) As String
        If val = True Then
            Return FnetResources.Resources.Yes
        Else
            Return FnetResources.Resources.No
        End If
    End Function

    ''' <summary>
    ''' Every format request goes through here so the three layout fields are applied the same way
    ''' to each table.
    ''' </summary>
    Private Function ReadFormat(ByVal objectName As String) As DataTable
        Return XmlUtility.ReadFormat(objectName, VerticalCellLeeway, DefaultPrintingFont, DefaultRowHeight)
    End Function

    ''' <summary>
    ''' Stores a line count in the row's RowError text, which GetRowHeightCount reads back. Setting
    ''' a non-empty RowError also makes the row's HasErrors True.
    ''' </summary>
    Private Sub SetRowHeightCount(ByVal row As DataRow, ByVal height As Integer)
        Dim m_height As Integer = height
        row.RowError = m_height
    End Sub

    ''' <summary>
    ''' Rows without an error report one line, and the node table's rows report 3. The RowError text
    ''' must be numeric for CInt to succeed.
    ''' </summary>
    Public Function GetRowHeightCount(ByVal row As DataRow) As Integer
        If row.HasErrors Then
            Return CInt(row.RowError)
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Built without a format file: seven fixed columns named by resource strings, plus one per
    ''' component, each tagged with the PropertyName path used to read it. There is one row per
    ''' SourceBase unit, including derived types, with values formatted by the dynamic model entries
    ''' from XmlUtility.GetFormat. "UOs" maps each row index to its source.
    ''' </summary>
    Public Function GetDynamicSourceDataTable() As DataTable
        ' Prepare the data table to contain the required data
        Dim resultTable As New DataTable
        Dim NbOfComponents = FlarenetApplication.Instance.GetComponents.Count

        resultTable.Columns.Add(FnetResources.Resources.Column_name)
        resultTable.Columns.Add(FnetResources.Resources.Column_vlv_time)
        resultTable.Columns.Add(FnetResources.Resources.Column_boundary_type)
        resultTable.Columns.Add(FnetResources.Resources.Column_mass_rate)
        resultTable.Columns.Add(FnetResources.Resources.Column_is_choked)
        resultTable.Columns.Add(FnetResources.Resources.Column_curr_pres)
        resultTable.Columns.Add(FnetResources.Resources.Column_curr_temp)

        resultTable.Columns(0).ExtendedProperties.Add("PropertyName", "Name")
        resultTable.Columns(1).ExtendedProperties.Add("PropertyName", "DynamicBoundary.ValveOpenTime")
        resultTable.Columns(1).ExtendedProperties.Add("UnitType", "Time")
        resultTable.Columns(2).ExtendedProperties.Add("PropertyName", "DynamicBoundary.BoundaryType")
        resultTable.Columns(3).ExtendedProperties.Add("PropertyName", "DynamicBoundary.MassFlowRate")
        resultTable.Columns(3).ExtendedProperties.Add("UnitType", "MassFlow")
        resultTable.Columns(4).ExtendedProperties.Add("PropertyName", "DynamicBoundary.ValveModel.IsChoked")
        resultTable.Columns(5).ExtendedProperties.Add("PropertyName", "DynamicBoundary.CurrentPressure")
        resultTable.Columns(5).ExtendedProperties.Add("UnitType", "Pressure")
        resultTable.Columns(6).ExtendedProperties.Add("PropertyName", "DynamicBoundary.CurrentTemperature")
        resultTable.Columns(6).ExtendedProperties.Add("UnitType", "Temperature")


        ' Component columns start at ordinal 7, so component i sits at i + 7; the first component
        ' is column 7.
        For i As Integer = 0 To NbOfComponents - 1 Step 1
            Dim CompName As String = FlarenetApplication.Instance.GetComponents.Item(i).Name.Trim
            resultTable.Columns.Add(CompName)
            resultTable.Columns(i + 7).ExtendedProperties.Add("PropertyName", "DynamicBoundary.CurrentComposition")
        Next

        Dim tabCaseDictionary As Dictionary(Of Integer, UnitOperationBase) = New Dictionary(Of Integer, UnitOperationBase)
        Dim Id As Integer = 0
        Dim sources As List(Of SourceBase) = FlarenetApplication.Instance.GetUnitOps.OfType(Of SourceBase)().ToList()

        For Each source As SourceBase In sources
            Dim Row As DataRow = resultTable.NewRow
            Row(0) = ProcessCellValue(source.GetPropertyValue("Name"))
            Row(1) = ProcessCellValue(source.GetPropertyValue("DynamicBoundary.ValveOpenTime"), XmlUtility.GetFormat("DynamicSourceBoundaryCondition", "ValveOpenTime"))
            Row(2) = ProcessCellValue(source.GetPropertyValue("DynamicBoundary.BoundaryType"))
            Row(3) = ProcessCellValue(source.GetPropertyValue("DynamicBoundary.MassFlowRate"), XmlUtility.GetFormat("DynamicValveModel", "MassFlowRate"))
            Row(4) = ProcessCellValue(source.GetPropertyValue("DynamicBoundary.ValveModel.IsChoked"))
            Row(5) = ProcessCellValue(source.GetPropertyValue("DynamicBoundary.CurrentPressure"), XmlUtility.GetFormat("DynamicTankModel", "CurrentPressure"))
            Row(6) = ProcessCellValue(source.GetPropertyValue("DynamicBoundary.CurrentTemperature"), XmlUtility.GetFormat("DynamicTankModel", "CurrentTemperature"))
            For i As Integer = 0 To NbOfComponents - 1 Step 1
                ' CurrentComposition is indexed by the same i as the component columns, so it must
                ' list components in GetComponents order.
                Dim Composition = source.DynamicBoundary.CurrentComposition(i)
                Row(i + 7) = ProcessCellValue(Composition, XmlUtility.GetFormat("Composition", "Fraction"))
            Next
            tabCaseDictionary.Add(Id, source)
            resultTable.Rows.Add(Row)
            Id = Id + 1
        Next
        resultTable.ExtendedProperties("UOs") = tabCaseDictionary
        Return resultTable
    End Function

    ''' <summary>
    ''' Runs the empty-string-to-Nothing pass over the dynamic source table, so values
    ''' ProcessCellValue blanked, such as -32767, become Nothing.
    ''' </summary>
    Public Function GetNullableDynamicSourceDataTable() As DataTable
        Dim table As DataTable = GetDynamicSourceDataTable()

        For Each Row As DataRow In table.Rows
            For Each Column As DataColumn In table.Columns
                If Row(Column).Equals(String.Empty) Then Row(Column) = Nothing
            Next
        Next

        Return table
    End Function

    ''' <summary>
    ''' Produces one row per source unit: the name from the current scenario's SourceData, then
    ''' three worst-case pairs (static back pressure, mass flow and rated flow), each followed by
    ''' the scenario name that the unit's WorstCase call reports for it. Values pass through
    ''' ProcessCellValue, so the Doubles use "n3".
    ''' </summary>
    Public Function GetSourceSummaryTable() As DataTable
        Dim resultTable = New DataTable
        resultTable = ReadFormat("SourceSummary")


        For Each unitOp As SourceBase In FlarenetApplication.Instance.GetUnitOps.OfType(Of SourceBase)()
            Dim Row As DataRow = resultTable.NewRow
            ' The name is taken from the current scenario's SourceData for the unit's UID, not
            ' from the unit itself.
            Dim SourceData As SourceData = FlarenetApplication.Instance.CurrentCase.CurrentScenario.GetSourceData(unitOp.UID)
            Row(0) = SourceData.SourceName

            Dim _backpressure As Double
            Dim scenario As String = String.Empty
            unitOp.WorstCaseStaticBackPressure(_backpressure, scenario)
            Row(1) = ProcessCellValue(_backpressure)
            Row(2) = ProcessCellValue(scenario)

            Dim _maxmassflow As Double
            Dim maxflowscenario As String = String.Empty
            unitOp.WorstCaseMassFlow(_maxmassflow, maxflowscenario)
            Row(3) = ProcessCellValue(_maxmassflow)
            Row(4) = ProcessCellValue(maxflowscenario)

            Dim _orificeflow As Double
            Dim orificeflowscenario As String = String.Empty
            unitOp.WorstCaseRatedFlow(_orificeflow, orificeflowscenario)
            Row(5) = ProcessCellValue(_orificeflow)
            Row(6) = ProcessCellValue(orificeflowscenario)

            resultTable.Rows.Add(Row)
        Next

        Return resultTable
    End Function




End Class
