Imports System.Xml
Imports System.Xml.Xsl
Imports System.Xml.XPath
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections.ObjectModel
Imports BelneLia.Fnet.PropertyUtilities
Imports System.IO
Imports FnetResources

''' <summary>
''' Loads the application's XML resource and configuration files and exposes what they hold:
''' unit-conversion tables for each unit system, variable display formats and numeric limits, report
''' column layouts, customer labels, print and quick-access lists, and appSettings entries. Each
''' source file is read lazily into a shared navigator or document on first use, and parsed results
''' are cached in shared dictionaries or tables, so later calls are served from memory. The Update
''' methods rebuild a whole file from in-memory values instead of editing it, and the readers depend
''' on the element order those methods write. The shared constructor fills all five unit
''' dictionaries and picks the current one from saved settings before any member is used. Further
''' groups build database connection strings from appSettings templates, evaluate simple arithmetic
''' and %-placeholder strings, and create and query LINQ to XML elements used by data import and
''' export.
''' </summary>
Public Class XmlUtility
    ''' <summary>
    ''' File names passed to ResourceHelper.GetXmlFilePath for the resources that
    ''' EnsureUnitConversion and EnsureReportFormat load once and keep for the life of the process.
    ''' </summary>
    Private Const UNITCONVERSION As String = "UnitConversion.xml"
    Private Const DEFAULTVARIABLEFORMAT As String = "DefaultVariableFormat.xml"
    Private Const REPORTFORMAT As String = "ReportFormat.xml"
    ''' <summary>
    ''' Zero as the starting point count when a curve is imported.
    ''' </summary>
    Public Const c_ZeroInt As Integer = 0

    ''' <summary>
    ''' Default database file names, without extension, that GetDatabaseInfo and
    ''' Test64BitDBConnectivity put in place of the {databasefile} placeholder when no preference
    ''' path points at an existing file.
    ''' </summary>
    Private Const COMP_DB_DEFAULT = "components"
    Private Const FITTING_DB_DEFAULT = "fittings"
    Private Const SCHEDULE_DB_DEFAULT = "pipe_schedule"

    ''' <summary>
    ''' appSettings keys naming each database entry. AvialableDatabaseConnections lists these four,
    ''' and GetDatabaseInfo and GetDatabaseFile compare against the same literal text, so a changed
    ''' value here also needs matching changes in those comparisons.
    ''' </summary>
    Public Shared COMPONENTDATABASE As String = "Components"
    Public Shared FITTINGDATABASE As String = "FittingDB"
    Public Shared SCHEDULEDATABASE As String = "PipeScheduleDB"
    Public Shared EXPORTACCESSDATABASE As String = "ExportAccessDB"

    ''' <summary>
    ''' Empty default for the optional string parameters below; optional parameter defaults in VB
    ''' must be constants.
    ''' </summary>
    Public Const emptystring = ""
    ''' <summary>
    ''' Sentinel that GetAttributeValue returns when an attribute is absent, so callers can tell a
    ''' missing attribute from an empty one.
    ''' </summary>
    Public Const NoAttributes As String = "NoAttributes"
    ''' <summary>
    ''' Attribute names treated as connection data; IsConnectionProperty does an exact,
    ''' case-sensitive match against this array.
    ''' </summary>
    Private Shared ConnectionInfo As String() = New String() {"UpstreamConnection", "UpstreamConnectionAt", "DownstreamConnection", "DownstreamConnectionAt", "BranchstreamConnection", "BranchstreamConnectionAt"}

#Region "Tank Model"
    ''' <summary>
    ''' Refers to one of the five per-system dictionaries below, not a copy, so GetUnitString and
    ''' GetFactorAndOffsetStringFromCurrentUnit read whichever system was selected last. Each
    ''' dictionary maps a unit type name to its display unit, factor and offset and is filled once
    ''' by the shared constructor.
    ''' </summary>
    Private Shared CurrentUnitsDictionary As Dictionary(Of String, StructUnitConversion)
    Private Shared m_CurrentUnitDimenstion As Common.en_Units
    Private Shared MetricUnitsDictionary As New Dictionary(Of String, StructUnitConversion)()
    Private Shared BritishUnitsDictionary As New Dictionary(Of String, StructUnitConversion)()
    Private Shared HydraulicUnitsDictionary As New Dictionary(Of String, StructUnitConversion)()
    Private Shared MetricGaugeUnitsDictionary As New Dictionary(Of String, StructUnitConversion)()
    Private Shared BritishGaugeUnitsDictionary As New Dictionary(Of String, StructUnitConversion)()

    ''' <summary>
    ''' property CurrentUnit dimension
    ''' </summary>
    ''' <value>en_Units value</value>
    ''' <returns>en_Units value</returns>
    Public Shared Property CurrentUnitDimenstion() As Common.en_Units
        Get
            Return m_CurrentUnitDimenstion
        End Get
        Set(ByVal value As Common.en_Units)
            ' Assigning the same value does nothing, which is why the shared constructor also sets
            ' CurrentUnitsDictionary directly: a saved setting equal to the field's starting value
            ' never reaches this branch. A value outside the five handled members updates the
            ' field but keeps the previously selected dictionary.
            If (value <> m_CurrentUnitDimenstion) Then
                m_CurrentUnitDimenstion = value
                If (value = Common.en_Units.Metric) Then
                    CurrentUnitsDictionary = MetricUnitsDictionary
                ElseIf (value = Common.en_Units.British) Then
                    CurrentUnitsDictionary = BritishUnitsDictionary
                ElseIf (value = Common.en_Units.Hydraulics) Then
                    CurrentUnitsDictionary = HydraulicUnitsDictionary

                ElseIf (value = Common.en_Units.Metric_g) Then
                    CurrentUnitsDictionary = MetricGaugeUnitsDictionary
                ElseIf (value = Common.en_Units.British_g) Then
                    CurrentUnitsDictionary = BritishGaugeUnitsDictionary
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps a unit system to its dictionary without touching the current selection; any value other
    ''' than the four named ones, Hydraulics included, falls through to the hydraulic dictionary.
    ''' </summary>
    Private Shared Function GetUnitDictionary(ByVal unit As [Common].en_Units) As Dictionary(Of String, StructUnitConversion)
        Dim dictionary As Dictionary(Of String, StructUnitConversion)
        If (unit = Common.en_Units.Metric) Then
            dictionary = MetricUnitsDictionary
        ElseIf (unit = Common.en_Units.British) Then
            dictionary = BritishUnitsDictionary
        ElseIf unit = Common.en_Units.Metric_g Then
            dictionary = MetricGaugeUnitsDictionary
        ElseIf unit = Common.en_Units.British_g Then
            dictionary = BritishGaugeUnitsDictionary
        Else
            dictionary = HydraulicUnitsDictionary
        End If
        Return dictionary
    End Function

    'Load XPath Document UnitConversion.xml
    Private Shared DocumentUnitNavigator As XPathNavigator
    ''' <summary>
    ''' Loads the unit conversion file only once; PopulateDictionary reads DocumentUnitNavigator
    ''' directly and depends on this having run, which the shared constructor makes sure of.
    ''' </summary>
    Private Shared Sub EnsureUnitConversion()
        If (DocumentUnitNavigator Is Nothing) Then
            Dim str As String = ResourceHelper.GetXmlFilePath(UNITCONVERSION)
            Dim doc As New XPathDocument(str)
            DocumentUnitNavigator = doc.CreateNavigator
        End If
    End Sub

    'Load XPath Document ReportFormat.xml
    Private Shared DocumentReportNavigator As XPathNavigator
    ''' <summary>
    ''' Lazy load of the report layout used by both ReadFormat overloads; the navigator is kept for
    ''' the process lifetime, so changes to the file on disk after the first load are not seen.
    ''' </summary>
    Private Shared Sub EnsureReportFormat()
        If (DocumentReportNavigator Is Nothing) Then
            Dim str As String = ResourceHelper.GetXmlFilePath(REPORTFORMAT)
            Dim doc As New XPathDocument(str)
            DocumentReportNavigator = doc.CreateNavigator
        End If
    End Sub

    Private Shared FormatNavigator As XPathNavigator
    ''' <summary>
    ''' If the user's variable format file is missing, the embedded default text is written there
    ''' first, so the XPathDocument always has a file to read. Load errors are not caught here,
    ''' unlike in EnsureLabelConfig.
    ''' </summary>
    Private Shared Sub EnsureVariableFormat()
        If (FormatNavigator Is Nothing) Then
            Dim variableFormatPath As String = ResourceHelper.VariableFormatPath
            'Load default variable format template
            If Not File.Exists(variableFormatPath) Then
                WriteDefaultData(variableFormatPath, FnetResources.Resources.DefaultVariableFormat)
            End If
            Dim doc As New XPathDocument(variableFormatPath)
            FormatNavigator = doc.CreateNavigator
        End If
    End Sub

    Private Shared LabelNavigator As XPathNavigator
    ''' <summary>
    ''' Unlike the other Ensure methods, this one reads the file on every call, so
    ''' GetSavedCustomerLabel sees whatever UpdateLabelConfigFile saved last. A failed default write
    ''' or a parse error leaves LabelNavigator as Nothing, and callers treat that as no labels
    ''' available instead of getting an exception.
    ''' </summary>
    Private Shared Sub EnsureLabelConfig()
        Dim labelConfigPath As String = ResourceHelper.LabelConfigPath
        'Load default label config template
        If Not File.Exists(labelConfigPath) Then
            If Not WriteDefaultData(labelConfigPath, FnetResources.Resources.DefaultLabelConfig) Then
                LabelNavigator = Nothing
                Exit Sub
            End If
        End If
        Try
            Dim doc As New XPathDocument(labelConfigPath)
            LabelNavigator = doc.CreateNavigator
        Catch ex As Exception
            LabelNavigator = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Creates the target folder, writes the whole text and returns True; any I/O exception is
    ''' swallowed and reported as False so the caller can fall back.
    ''' </summary>
    Private Shared Function WriteDefaultData(ByVal filepath As String, ByVal defaultData As String) As Boolean
        Try
            Dim fileFolder As String = Path.GetDirectoryName(filepath)
            If Not Directory.Exists(filepath) Then
                Directory.CreateDirectory(fileFolder)
            End If

            File.WriteAllText(filepath, defaultData)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the InnerText of each child of the PrintOptions root in document order, as
    ''' UpdatePrintOption writes them. Nothing means the file is absent or not well-formed XML; an
    ''' existing root with no children gives an empty list.
    ''' </summary>
    Friend Shared Function GetPrintOptions() As List(Of String)
        Dim itemList As New List(Of String)
        Dim configPath As String = ResourceHelper.PrintConfigPath
        'Check if the file has been created
        If Not File.Exists(configPath) Then
            Return Nothing
        End If
        Dim doc As New XmlDocument()
        Try
            doc.Load(configPath)
        Catch ex As Exception
            Return Nothing
        End Try
        Dim returnedList As XmlNodeList = doc.SelectSingleNode("PrintOptions").ChildNodes
        If returnedList Is Nothing Then
            Return Nothing
        End If

        For Each tempNode As XmlNode In returnedList
            itemList.Add(tempNode.InnerText)
        Next
        Return itemList
    End Function
    ''' <summary>
    ''' Rebuilds the label collection from the config file on every call. Each Label's children must
    ''' come in the order Name, Content, Locked, as UpdateLabelConfigFile writes them, because they
    ''' are read by sibling position and not by name.
    ''' </summary>
    Friend Shared Function GetSavedCustomerLabel() As ObservableCollection(Of CustomerLabel)
        Dim labelName As String = String.Empty
        Dim labelList As New ObservableCollection(Of CustomerLabel)()
        EnsureLabelConfig()
        If LabelNavigator Is Nothing Then
            Return Nothing
        End If
        ' No Label element gives an empty collection, which is different from the Nothing returned
        ' when the config could not be loaded at all.
        Dim itemNavigator As XPathNavigator = LabelNavigator.SelectSingleNode("LabelList/Label")
        If itemNavigator Is Nothing Then
            Return labelList
        End If

        ' The navigator steps into each Label, reads its children by moving across siblings, and
        ' climbs back to the Label before the loop test's MoveToNext moves to the next Label;
        ' without MoveToParent the test would step through the children instead.
        Do
            Dim thisLabel As New CustomerLabel()
            itemNavigator.MoveToFirstChild()
            labelName = itemNavigator.Value
            thisLabel.LabelName = labelName
            Dim unitList As New ObservableCollection(Of String)
            itemNavigator.MoveToNext()
            Dim tempValue As String = itemNavigator.Value
            If Not String.IsNullOrEmpty(tempValue) Then
                ' Content holds units joined with semicolons; duplicates are dropped and the
                ' first-seen order is kept, so "kPa;bar;kPa" gives kPa, bar.
                Dim tempArray As String() = tempValue.Split(";")
                For Each unit As String In tempArray
                    If Not unitList.Contains(unit) Then
                        unitList.Add(unit)
                    End If
                Next
            End If
            thisLabel.LabelUnitList = unitList
            itemNavigator.MoveToNext()
            Dim lockedValue As String = itemNavigator.Value
            ' Only the exact text Yes locks a label; No, yes or any other text leaves Locked at
            ' its default.
            If Not String.IsNullOrEmpty(lockedValue) AndAlso lockedValue.Equals("Yes") Then
                thisLabel.Locked = True
            End If

            labelList.Add(thisLabel)
            itemNavigator.MoveToParent()
        Loop While (itemNavigator.MoveToNext())
        Return labelList
    End Function

    ''' <summary>
    ''' Same shape as GetPrintOptions for the QATList root written by UpdateQATConfigFile, except
    ''' that a malformed file throws from Load instead of returning Nothing.
    ''' </summary>
    Friend Shared Function GetQATList() As List(Of String)
        Dim itemList As New List(Of String)
        Dim configPath As String = ResourceHelper.QATConfigPath
        'Check if the file has been created
        If Not File.Exists(configPath) Then
            Return Nothing
        End If
        Dim doc As New XmlDocument()
        doc.Load(configPath)
        Dim returnedList As XmlNodeList = doc.SelectSingleNode("QATList").ChildNodes
        If returnedList Is Nothing Then
            Return Nothing
        End If

        For Each tempNode As XmlNode In returnedList
            itemList.Add(tempNode.InnerText)
        Next
        Return itemList
    End Function

    ''' <summary>
    ''' Cache mapping type name to (data key to format string). GetFormatDictionary or
    ''' PopulateFormatAndLimitsDictionary builds it, and GetFormat and GetFormatInfo share it
    ''' afterwards.
    ''' </summary>
    Private Shared FormatDictionary As Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Builds the cache only on the first call; later calls return the same instance, so changes a
    ''' caller makes to the returned dictionary are seen by every other caller. A type name repeated
    ''' in the file makes Add throw.
    ''' </summary>
    Friend Shared Function GetFormatDictionary() As Dictionary(Of String, Dictionary(Of String, String))
        Dim objName As String = String.Empty
        Dim objKey As String = String.Empty
        Dim objFormat As String = String.Empty

        If FormatDictionary Is Nothing Then
            EnsureVariableFormat()
            ' In each Object node the first child is the type name, and every following sibling is
            ' a variable whose first two children are its data key and format.
            Dim itemNavigator As XPathNavigator = FormatNavigator.SelectSingleNode("Format/Object")

            FormatDictionary = New Dictionary(Of String, Dictionary(Of String, String))
            Do
                Dim dic As New Dictionary(Of String, String)
                itemNavigator.MoveToFirstChild()
                objName = itemNavigator.Value
                FormatDictionary.Add(objName, dic)
                While (itemNavigator.MoveToNext())
                    itemNavigator.MoveToFirstChild()
                    objKey = itemNavigator.Value
                    itemNavigator.MoveToNext()
                    objFormat = itemNavigator.Value
                    ' The first format given for a data key wins; later duplicates in the same
                    ' Object are ignored.
                    If Not dic.ContainsKey(objKey) Then
                        dic.Add(objKey, objFormat)
                    End If
                    itemNavigator.MoveToParent()
                End While
                ' Returns from the variable to the Object node so that the loop's MoveToNext moves
                ' on to the next Object.
                itemNavigator.MoveToParent()
            Loop While (itemNavigator.MoveToNext)
        End If

        Return FormatDictionary
    End Function

    ''' <summary>
    ''' Maps type name to (data key to limit struct). Only PopulateFormatAndLimitsDictionary fills
    ''' it, and only for variables whose node carries the four limit children after the format.
    ''' </summary>
    Private Shared PropertyLimitsDictionary As Dictionary(Of String, Dictionary(Of String, StructVarTypes))
    ''' <summary>
    ''' Re-reads the whole variable format file and rebuilds the limits cache from scratch on every
    ''' call. Format entries are added only for types missing from FormatDictionary, so a type
    ''' already cached keeps its earlier formats. Limit nodes must follow Format in the order
    ''' HighLimit, IncludeHighLimit, LowLimit, IncludeLowLimit, matching what
    ''' UpdateVariableFormatFile writes.
    ''' </summary>
    Friend Shared Sub PopulateFormatAndLimitsDictionary()
        Dim objName As String = String.Empty
        Dim objKey As String = String.Empty
        Dim objFormat As String = String.Empty
        Dim HighLimit As String = String.Empty
        Dim IncludeHighLimit As String = String.Empty
        Dim LowLimit As String = String.Empty
        Dim IncludeLowLimit As String = String.Empty

        EnsureVariableFormat()
        Dim itemNavigator As XPathNavigator = FormatNavigator.SelectSingleNode("Format/Object")

        If FormatDictionary Is Nothing Then FormatDictionary = New Dictionary(Of String, Dictionary(Of String, String))
        PropertyLimitsDictionary = New Dictionary(Of String, Dictionary(Of String, StructVarTypes))
        Do
            Dim dic As New Dictionary(Of String, String)
            Dim limitDict As New Dictionary(Of String, StructVarTypes)
            itemNavigator.MoveToFirstChild()
            objName = itemNavigator.Value
            If Not FormatDictionary.ContainsKey(objName) Then FormatDictionary.Add(objName, dic)
            ' Add throws if a type name appears twice in the file, so type names there must be
            ' unique.
            PropertyLimitsDictionary.Add(objName, limitDict)
            While (itemNavigator.MoveToNext())
                itemNavigator.MoveToFirstChild()
                objKey = itemNavigator.Value
                itemNavigator.MoveToNext()
                objFormat = itemNavigator.Value
                If Not dic.ContainsKey(objKey) Then
                    dic.Add(objKey, objFormat)
                End If
                'Read Limits, no limits if there is no further node
                If itemNavigator.MoveToNext() Then
                    HighLimit = itemNavigator.Value
                    ' An empty limit is stored as -32767; the implicit conversion turns it into
                    ' the string "-32767", which Double.Parse below accepts. An empty include flag
                    ' likewise becomes "0", which CBool reads as False.
                    If String.IsNullOrEmpty(HighLimit) Then
                        HighLimit = -32767.0
                    End If
                    itemNavigator.MoveToNext()
                    IncludeHighLimit = itemNavigator.Value
                    If String.IsNullOrEmpty(IncludeHighLimit) Then
                        IncludeHighLimit = 0
                    End If
                    itemNavigator.MoveToNext()
                    LowLimit = itemNavigator.Value
                    If String.IsNullOrEmpty(LowLimit) Then
                        LowLimit = -32767.0
                    End If
                    itemNavigator.MoveToNext()
                    IncludeLowLimit = itemNavigator.Value
                    If String.IsNullOrEmpty(IncludeLowLimit) Then
                        IncludeLowLimit = 0
                    End If
                    If Not limitDict.ContainsKey(objKey) Then
                        Dim varLimits As StructVarTypes
                        With varLimits
                            ' Limits are parsed with the invariant culture, so the file must use a
                            ' dot decimal separator, for example "12.5".
                            .HighLimit = Double.Parse(HighLimit, System.Globalization.CultureInfo.InvariantCulture)
                            ' CBool accepts True or False as written by UpdateVariableFormatFile,
                            ' and also numeric text such as "0" or "1"; any other text throws.
                            .IncludeHighLimit = CBool(IncludeHighLimit)
                            .LowLimit = Double.Parse(LowLimit, System.Globalization.CultureInfo.InvariantCulture)
                            .IncludeLowLimit = CBool(IncludeLowLimit)
                        End With
                        limitDict.Add(objKey, varLimits)
                    End If
                End If
                itemNavigator.MoveToParent()
            End While
            itemNavigator.MoveToParent()
        Loop While (itemNavigator.MoveToNext)
    End Sub

    ''' <summary>
    ''' Builds the caches lazily on first use, then returns the limits for a type and data key, or
    ''' an empty Nullable (HasValue False) when either name is unknown, so callers must check
    ''' HasValue before reading the value.
    ''' </summary>
    Public Shared Function GetPropertyLimit(ByVal strType As String, _
                                        ByVal strDataKey As String) As StructVarTypes?
        If PropertyLimitsDictionary Is Nothing Then PopulateFormatAndLimitsDictionary()
        If PropertyLimitsDictionary.ContainsKey(strType) AndAlso PropertyLimitsDictionary(strType).ContainsKey(strDataKey) Then
            Dim t = PropertyLimitsDictionary(strType)(strDataKey)
            Return New Nullable(Of StructVarTypes)(t)
        Else : Return New Nullable(Of StructVarTypes)
        End If
    End Function

    Public Shared Function GetFormatInfo(ByVal strType As String, _
                                         ByVal strDataKey As String) As String
        ' The check is on FormatDictionary, so if GetFormatDictionary has already built it, this
        ' call does not fill the limits cache.
        If FormatDictionary Is Nothing Then PopulateFormatAndLimitsDictionary()
        If FormatDictionary.ContainsKey(strType) AndAlso FormatDictionary(strType).ContainsKey(strDataKey) Then
            Return FormatDictionary(strType)(strDataKey)
        Else : Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Finds the UnitSystem whose Name child equals the requested system name by a linear scan,
    ''' then reads each following sibling entry as four children in order: type name, display unit,
    ''' factor and offset. Factor and offset are parsed with the invariant culture, and the first
    ''' entry for a type name wins.
    ''' </summary>
    Private Shared Sub PopulateDictionary(ByVal strCurrentUnit As String, ByVal dicUnits As Dictionary(Of String, StructUnitConversion))
        Dim objName As String = String.Empty
        Dim objUnit As String = String.Empty
        Dim objFactor As String = String.Empty
        Dim objOffset As String = String.Empty

        Dim itemNavigator As XPathNavigator = DocumentUnitNavigator.SelectSingleNode("UnitConversion/UnitSystem")
        Dim b As Boolean = False
        Do
            If (itemNavigator.SelectSingleNode("Name").Value.Equals(strCurrentUnit)) Then
                b = True
            End If
        Loop While Not (b) AndAlso (itemNavigator.MoveToNext)
        ' MoveToFirstChild lands on the Name element, so the While loop's first MoveToNext steps
        ' onto the first conversion entry and Name is never read as one.
        itemNavigator.MoveToFirstChild()
        While (itemNavigator.MoveToNext())
            itemNavigator.MoveToFirstChild()
            objName = itemNavigator.Value
            itemNavigator.MoveToNext()
            objUnit = itemNavigator.Value
            itemNavigator.MoveToNext()
            objFactor = itemNavigator.Value
            itemNavigator.MoveToNext()
            objOffset = itemNavigator.Value
            If Not dicUnits.ContainsKey(objName) Then
                Dim structUnitConvert As New StructUnitConversion
                With structUnitConvert
                    .Unit = objUnit
                    .Factor = Double.Parse(objFactor, System.Globalization.CultureInfo.InvariantCulture)
                    .Offset = Double.Parse(objOffset, System.Globalization.CultureInfo.InvariantCulture)
                End With
                dicUnits.Add(objName, structUnitConvert)
            End If
            itemNavigator.MoveToParent()

        End While
    End Sub

    ''' <summary>
    ''' Looks up the display unit in the currently selected system; an unknown unit type returns
    ''' String.Empty.
    ''' </summary>
    Public Shared Function GetUnitString(ByVal unitType As String) As String
        Dim unitName As String = String.Empty
        If CurrentUnitsDictionary.ContainsKey(unitType) Then
            unitName = CurrentUnitsDictionary(unitType).Unit
        End If
        Return unitName
    End Function

    Public Shared Function GetUnitString(ByVal unitset As Common.en_Units, ByVal unitType As String) As String
        Dim unitName As String = String.Empty
        Dim dictionary As Dictionary(Of String, StructUnitConversion) = GetUnitDictionary(unitset)
        If (dictionary.ContainsKey(unitType)) Then
            unitName = dictionary(unitType).Unit
        End If
        Return unitName
    End Function

    ''' <summary>
    ''' Factor and offset are left untouched when the type is unknown, so callers must set them
    ''' before calling.
    ''' </summary>
    Public Shared Sub GetFactorAndOffsetStringFromCurrentUnit(ByVal unitType As String, ByRef factor As Double, ByRef offset As Double)
        If CurrentUnitsDictionary.ContainsKey(unitType) Then
            Dim unitconversionStruct As StructUnitConversion = CurrentUnitsDictionary(unitType)
            factor = unitconversionStruct.Factor
            offset = unitconversionStruct.Offset
        End If
    End Sub

    ''' <summary>
    ''' Same lookup against an explicitly given unit system through GetUnitDictionary, without
    ''' changing the current selection.
    ''' </summary>
    Friend Shared Sub GetFactorAndOffsetStringInSpecifiedUnit(ByVal unitset As Common.en_Units, ByVal unitType As String, ByRef factor As Double, ByRef offset As Double)
        Dim unitDictionary As Dictionary(Of String, StructUnitConversion) = GetUnitDictionary(unitset)
        If (unitDictionary.ContainsKey(unitType)) Then
            Dim unitconversionStruct As StructUnitConversion = unitDictionary(unitType)
            factor = unitconversionStruct.Factor
            offset = unitconversionStruct.Offset
        End If
    End Sub

    ''' <summary>
    ''' Shared flag that makes ReadFormat read the font node only once per process; after the first
    ''' call, the ByRef font and row height arguments are left as the caller passed them.
    ''' </summary>
    Private Shared IsFontInfoGot As Boolean = False

    ''' <summary>
    ''' Builds an empty DataTable whose columns describe a report for one object type. The table is
    ''' named after the localized heading found under "ReportHead_" plus the object name, or after
    ''' the object name itself if there is none, so each table in a data set gets a distinct name.
    ''' Every column is typed String and carries its layout in ExtendedProperties.
    ''' </summary>
    Public Shared Function ReadFormat(ByVal objectName As String,
                                      ByVal VerticalCellLeeway As Single,
                                      ByRef DefaultPrintingFont As Font,
                                      ByRef DefaultRowHeight As Integer) As DataTable
        EnsureReportFormat()

        'Create the pagetitle to set the table name to ensure unique dataset
        Dim pageTitle As String = ResourceHelper.GetString("ReportHead_" & objectName)
        If String.IsNullOrEmpty(pageTitle) Then
            pageTitle = objectName
        End If
        Dim dataTable As New DataTable(pageTitle)

        'Get the iterator
        Dim itemNavigator As XPathNavigator = DocumentReportNavigator.SelectSingleNode("ReportFormat/ReportObject")

        If Not IsFontInfoGot Then
            Dim fontNavigator As XPathNavigator = DocumentReportNavigator.SelectSingleNode("ReportFormat/Font")
            fontNavigator.MoveToFirstChild()
            Dim fontName As String = fontNavigator.Value
            fontNavigator.MoveToNext()
            Dim fontSize As Integer = fontNavigator.Value
            DefaultPrintingFont = New Font(fontName, fontSize, FontStyle.Regular, GraphicsUnit.Point)
            ' The row height is the font's point size times 0.72 plus the leeway, rounded when
            ' assigned to Integer: size 10 with leeway 2 gives 7.2 + 2 = 9.2, stored as 9. The
            ' size text above is converted implicitly to Integer, so the node must hold a whole
            ' number.
            DefaultRowHeight = DefaultPrintingFont.Size * 0.72 + VerticalCellLeeway
            IsFontInfoGot = True
        End If

        ' Linear search for the ReportObject whose Type child matches exactly; if none matches,
        ' the table comes back with no columns.
        Dim flag As Boolean = False
        Do
            If itemNavigator.SelectSingleNode("Type").Value.Equals(objectName) Then flag = True
        Loop While Not flag AndAlso itemNavigator.MoveToNext()

        If flag Then
            Dim columnNavigator As XPathNavigator = itemNavigator.SelectSingleNode("ReportColumn")
            Dim columnName As String 'lookupString in English
            Dim dataType As String
            Dim dataKey As String
            Dim columnWidth As String
            Dim columnAlignment As Integer
            Dim repeatHeader As Boolean
            Dim tempValue As String
            Dim unitType As String
            Dim expVersion As Integer

            'Find the Report object node and get the report columns
            Do
                columnNavigator.MoveToFirstChild()
                columnName = columnNavigator.Value
                columnNavigator.MoveToNext()
                dataType = columnNavigator.Value
                columnNavigator.MoveToNext()
                dataKey = columnNavigator.Value
                columnNavigator.MoveToNext()
                columnWidth = columnNavigator.Value
                columnNavigator.MoveToNext()
                columnAlignment = columnNavigator.Value
                columnNavigator.MoveToNext()
                tempValue = columnNavigator.Value.Trim
                repeatHeader = False
                ' Only the text "1", after trimming, marks a repeating header column; "true" or
                ' "yes" does not.
                If tempValue = "1" Then repeatHeader = True
                columnNavigator.MoveToNext()
                unitType = columnNavigator.Value
                columnNavigator.MoveToNext()
                expVersion = columnNavigator.Value
                ' Columns with an empty name are read but not added; Columns.Add throws if a name
                ' repeats.
                If Not String.IsNullOrEmpty(columnName) Then
                    'hardcoded with string type currently
                    Dim dataColumn As DataColumn = dataTable.Columns.Add(columnName, GetType(String))
                    'Add extended column info here
                    dataColumn.ExtendedProperties("DataType") = dataType
                    dataColumn.ExtendedProperties("DataKey") = dataKey
                    dataColumn.ExtendedProperties("ColumnWidth") = columnWidth
                    dataColumn.ExtendedProperties("Alignment") = columnAlignment
                    dataColumn.ExtendedProperties("Repeat") = repeatHeader
                    dataColumn.ExtendedProperties("UnitType") = unitType
                    dataColumn.ExtendedProperties("ColumnType") = expVersion
                End If
                ' Climbs back to the ReportColumn so the loop's MoveToNext moves on to the next
                ' column sibling.
                columnNavigator.MoveToParent()
            Loop While columnNavigator.MoveToNext()
        End If
        Return dataTable
    End Function

    ''' <summary>
    ''' Reads through GetFormatDictionary, so the first call triggers the load; an unknown type or
    ''' key returns String.Empty.
    ''' </summary>
    Public Shared Function GetFormat(ByVal typeName As String,
                                         ByVal dataKey As String) As String
        If GetFormatDictionary.ContainsKey(typeName) Then
            Dim subDic As Dictionary(Of String, String) = GetFormatDictionary()(typeName)
            If subDic.ContainsKey(dataKey) Then
                Return subDic(dataKey)
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Single-entry cache holding the table for the last object name requested, compared
    ''' case-insensitively; a different name rebuilds it, so alternating between two names reloads
    ''' each time. Callers get the cached instance itself.
    ''' </summary>
    Private Shared PropertyTable As DataTable
    ''' <summary>
    ''' Builds a property table for one object type from only the data key and unit type of each
    ''' report column. The column is named after the text following the last dot of the key, so key
    ''' "Pipe.Length" gives column "Length", while the full key is kept in the DataKey extended
    ''' property; a later key ending in the same name is skipped.
    ''' </summary>
    Public Shared Function ReadFormat(ByVal objectName As String) As DataTable
        If (PropertyTable Is Nothing OrElse String.Compare(PropertyTable.TableName, objectName, True) <> 0) Then
            EnsureReportFormat()
            PropertyTable = New DataTable(objectName)
            'Get the iterator
            Dim itemNavigator As XPathNavigator = DocumentReportNavigator.SelectSingleNode("ReportFormat/ReportObject")
            Dim flag As Boolean = False
            Do
                If (itemNavigator.SelectSingleNode("Type").Value.Equals(objectName)) Then
                    flag = True
                End If
            Loop While (Not flag) AndAlso itemNavigator.MoveToNext()
            If flag Then
                Dim columnNavigator As XPathNavigator = itemNavigator.SelectSingleNode("ReportColumn")
                Dim columnName As String 'lookupString in English
                Dim dataKey As String
                Dim unitType As String
                'Find the Report object node and get the report columns
                Do
                    columnNavigator.MoveToFirstChild()
                    ' These two moves skip the name and data type to land on the data key, the
                    ' third child; the four moves further down skip width, alignment and repeat
                    ' flag to reach the unit type, the seventh child.
                    columnNavigator.MoveToNext()
                    columnNavigator.MoveToNext()
                    Dim strColumnName As String = columnNavigator.Value
                    columnName = strColumnName
                    ' The test is true unless the key starts with a dot; a key with no dot gives
                    ' LastIndexOf -1, so Substring(0) keeps the whole key.
                    If columnName.IndexOf(".") <> 0 Then
                        'the display name will be the string after the last "."
                        columnName = strColumnName.Substring(columnName.LastIndexOf(".") + 1)
                    End If
                    columnNavigator.MoveToNext()
                    columnNavigator.MoveToNext()
                    columnNavigator.MoveToNext()
                    columnNavigator.MoveToNext()
                    unitType = columnNavigator.Value
                    If Not String.IsNullOrEmpty(strColumnName) Then
                        If Not PropertyTable.Columns.Contains(columnName) Then
                            Dim dataColumn As DataColumn = PropertyTable.Columns.Add(columnName, GetType(String))
                            'Add extended column info here
                            dataColumn.ExtendedProperties("DataKey") = strColumnName
                            dataColumn.ExtendedProperties("UnitType") = unitType
                        End If
                    End If
                    columnNavigator.MoveToParent()
                Loop While columnNavigator.MoveToNext()

            End If
        End If

        Return PropertyTable
    End Function

    ''' <summary>
    ''' Update the print options in the xml config file
    ''' </summary>
    Public Shared Sub UpdatePrintOption(ByVal options As List(Of String))
        'newDoc is the new XmlDocument.
        Dim doc As New XmlDocument()
        ' Replaces the file wholesale: a fresh document with one PrintItem per option, in list
        ' order, is written over whatever was there, and GetPrintOptions reads it back child by
        ' child.
        Dim configPath As String = ResourceHelper.PrintConfigPath
        ' Check if the file has been created
        If Not File.Exists(configPath) Then
            File.Create(configPath).Close()
        End If
        Dim xmlString As String = "<?xml version='1.0' encoding='UTF-8'?>" & _
        "<PrintOptions></PrintOptions>"
        doc.LoadXml(xmlString)
        ' Get the PrintOptions node, and set it as root element
        Dim rootNode As XmlElement = doc.DocumentElement

        Dim tempElement As XmlElement
        ' Add all the print options as unified sub nodes
        For Each tempOption As String In options
            tempElement = doc.CreateElement("PrintItem")
            tempElement.InnerText = tempOption
            rootNode.AppendChild(tempElement)
        Next
        'Save the newly created file.
        Try
            doc.Save(configPath)
        Catch ex As Exception
            ' If saving fails and leaves the file at zero length, as with the placeholder created
            ' above, it is deleted so later loads do not meet an empty file; the exception is then
            ' rethrown unchanged to the caller.
            If File.Exists(configPath) AndAlso New FileInfo(configPath).Length = 0 Then File.Delete(configPath)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Save the customer labels to the label configuration file
    ''' </summary>
    Public Shared Sub UpdateLabelConfigFile(ByVal pre As Preference)
        'newDoc is the new XmlDocument.
        Dim doc As New XmlDocument()
        ' Replaces the whole label file with one Label per customer label, each holding children
        ' in the order Name, Content, Locked that GetSavedCustomerLabel reads by position.
        Dim configPath As String = ResourceHelper.LabelConfigPath
        Dim configFile As FileInfo = New FileInfo(configPath)
        configFile.Directory.Create() ' If the directory already exists, this method does nothing.

        ' Check if the file has been created
        If Not File.Exists(configPath) Then
            File.Create(configPath).Close()
        End If

        Dim xmlString As String = "<?xml version='1.0' encoding='UTF-8'?>" & _
        "<LabelList></LabelList>"

        doc.LoadXml(xmlString)
        ' Get the LabelList node, and set it as root element
        Dim rootNode As XmlElement = doc.DocumentElement

        Dim labelElement As XmlElement
        Dim nameElement As XmlElement
        Dim contentElement As XmlElement
        Dim unitElement As XmlElement
        ' Add all customer labels as unified sub nodes
        For Each labelItem As CustomerLabel In pre.CustomerLabelList
            labelElement = doc.CreateElement("Label")
            rootNode.AppendChild(labelElement)
            nameElement = doc.CreateElement("Name")
            nameElement.InnerText = labelItem.LabelName
            labelElement.AppendChild(nameElement)

            ' Units are joined with semicolons, so kPa and bar give "kPa;bar"; a unit name that
            ' itself contains a semicolon would come back as two units on reload.
            Dim strUnitContent As String = String.Empty
            For Each unit As String In labelItem.LabelUnitList
                If String.IsNullOrEmpty(strUnitContent) Then
                    strUnitContent = strUnitContent & unit
                Else
                    strUnitContent = strUnitContent & ";" & unit
                End If
            Next
            contentElement = doc.CreateElement("Content")
            contentElement.InnerText = strUnitContent
            labelElement.AppendChild(contentElement)
            unitElement = doc.CreateElement("Locked")
            ' Written as Yes or No because the reader recognises only the exact text Yes.
            unitElement.InnerText = IIf(labelItem.Locked = True, "Yes", "No")
            labelElement.AppendChild(unitElement)
        Next

        Try
            'Save the newly created file.
            doc.Save(configPath)
        Catch ex As Exception
            If File.Exists(configPath) AndAlso New FileInfo(configPath).Length = 0 Then File.Delete(configPath)
            Throw
        End Try

    End Sub

    Public Shared Sub UpdateQATConfigFile(ByVal QATList As List(Of String))
        'newDoc is the new XmlDocument.
        Dim doc As New XmlDocument()
        ' Same replace-the-whole-file pattern as UpdatePrintOption, with QATItem children under
        ' QATList, and with the folder created first.
        Dim configPath As String = ResourceHelper.QATConfigPath
        Dim configFile As FileInfo = New FileInfo(configPath)
        configFile.Directory.Create() ' If the directory already exists, this method does nothing.
        ' Check if the file has been created
        If Not File.Exists(configPath) Then
            File.Create(configPath).Close()
        End If
        Dim xmlString As String = "<?xml version='1.0' encoding='UTF-8'?>" &
        "<QATList></QATList>"
        doc.LoadXml(xmlString)
        ' Get the QATList node, and set it as root element
        Dim rootNode As XmlElement = doc.DocumentElement

        Dim tempElement As XmlElement
        ' Add all the QAT items as unified sub nodes
        For Each tempOption As String In QATList
            tempElement = doc.CreateElement("QATItem")
            tempElement.InnerText = tempOption
            rootNode.AppendChild(tempElement)
        Next
        'Save the newly created file.
        Try
            doc.Save(configPath)
        Catch ex As Exception
            If File.Exists(configPath) AndAlso New FileInfo(configPath).Length = 0 Then File.Delete(configPath)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the variable format file from the formats held by the preference object. Limits do
    ''' not come from the preference; they are copied from PropertyLimitsDictionary, which is loaded
    ''' from the current file if needed, so existing limits carry over when formats are edited.
    ''' Unlike the other update methods, a failed save here is not caught.
    ''' </summary>
    Public Shared Sub UpdateVariableFormatFile(ByVal pre As Preference)
        'newDoc is the new XmlDocument.
        Dim doc As New XmlDocument()
        Dim configPath As String = ResourceHelper.VariableFormatPath

        Dim xmlString As String = "<?xml version='1.0' encoding='UTF-8'?>" & _
        "<Format></Format>"
        doc.LoadXml(xmlString)
        ' Get the Format node, and set it as root element
        Dim rootNode As XmlElement = doc.DocumentElement

        Dim formatElement As XmlElement
        Dim typeElement As XmlElement
        Dim varElement As XmlElement
        Dim keyElement As XmlElement
        Dim formatTemp As XmlElement
        ' Add all variable formats as unified sub nodes
        For Each key As String In pre.FormatDictionary.Keys
            ' Each type is written as an Object with its Type child first, followed by one
            ' Variable per key holding DataKey, Format and, when known, the four limit elements;
            ' both readers depend on this order.
            formatElement = doc.CreateElement("Object")
            rootNode.AppendChild(formatElement)
            typeElement = doc.CreateElement("Type")
            typeElement.InnerText = key
            formatElement.AppendChild(typeElement)
            Dim varTypeDictionary As Dictionary(Of String, StructVarTypes) = Nothing
            If PropertyLimitsDictionary Is Nothing Then PopulateFormatAndLimitsDictionary()
            If PropertyLimitsDictionary.Keys.Contains(key) Then
                varTypeDictionary = PropertyLimitsDictionary.Item(key)
            End If
            For Each pair As KeyValuePair(Of String, String) In pre.FormatDictionary(key)
                varElement = doc.CreateElement("Variable")
                formatElement.AppendChild(varElement)

                keyElement = doc.CreateElement("DataKey")
                keyElement.InnerText = pair.Key.ToString(System.Globalization.CultureInfo.InvariantCulture)
                varElement.AppendChild(keyElement)
                formatTemp = doc.CreateElement("Format")
                formatTemp.InnerText = pair.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)
                varElement.AppendChild(formatTemp)
                ' Variables without stored limits get only DataKey and Format, which
                ' PopulateFormatAndLimitsDictionary reads as no limits. The flags are written as
                ' True or False, which CBool reads back.
                If varTypeDictionary IsNot Nothing AndAlso varTypeDictionary.Keys.Contains(pair.Key) Then
                    formatTemp = doc.CreateElement("HighLimit")
                    formatTemp.InnerText = varTypeDictionary.Item(pair.Key).HighLimit.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    varElement.AppendChild(formatTemp)
                    formatTemp = doc.CreateElement("IncludeHighLimit")
                    formatTemp.InnerText = varTypeDictionary.Item(pair.Key).IncludeHighLimit.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    varElement.AppendChild(formatTemp)
                    formatTemp = doc.CreateElement("LowLimit")
                    formatTemp.InnerText = varTypeDictionary.Item(pair.Key).LowLimit.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    varElement.AppendChild(formatTemp)
                    formatTemp = doc.CreateElement("IncludeLowLimit")
                    formatTemp.InnerText = varTypeDictionary.Item(pair.Key).IncludeLowLimit.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    varElement.AppendChild(formatTemp)
                End If
            Next
        Next

        'Save the newly created file.
        doc.Save(configPath)
    End Sub

#End Region

#Region "App.Configuration"


    '/// <value>The variable that holds our XML document.</value>
    Private Shared InitialConfigDoc As XmlDocument

    ''' <summary>
    ''' Updates or adds an add element in the cached config document, then saves the whole document
    ''' to the config path on every call. The "//add" expression matches the first add element with
    ''' that key anywhere in the document, not only under appSettings.
    ''' </summary>
    Public Shared Sub SetAppConfigurationValue(ByVal [key] As String, ByVal value As String)
        GetAppConfigurationDoc()
        Dim root As XmlNode = InitialConfigDoc.SelectSingleNode("//appSettings")
        Dim element As XmlElement
        element = DirectCast(root.SelectSingleNode("//add[@key='" & [key] & "']"), XmlElement)
        If element IsNot Nothing Then
            'element has been appended before;
            'to change it's value, use the command below
            element.SetAttribute("value", value)
        Else
            'if element doesn't exists, the following code will create a new element
            Dim addElement As XmlElement = InitialConfigDoc.CreateElement("add")
            addElement.SetAttribute("key", key)
            ' create the new element's value
            addElement.SetAttribute("value", value)
            ' attach the new element
            root.AppendChild(addElement)
        End If
        InitialConfigDoc.Save(ResourceHelper.ConfigPath)
    End Sub

    ''' <summary>
    ''' Returns the value attribute of the matching add element, or String.Empty when the key is
    ''' absent; an element that has no value attribute also gives an empty string, because
    ''' GetAttribute returns empty for a missing attribute.
    ''' </summary>
    Public Shared Function GetAppConfigurationValue(ByVal [key] As String) As String
        Dim element As XmlElement
        element = GetAppConfigurationElement([key])
        If element IsNot Nothing Then
            Return element.GetAttribute("value")
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Loads the config document on first use. The returned element belongs to the cached document,
    ''' so changing it changes what later calls see, although only SetAppConfigurationValue writes
    ''' to disk.
    ''' </summary>
    Public Shared Function GetAppConfigurationElement(ByVal [key] As String) As XmlElement
        GetAppConfigurationDoc()
        Dim root As XmlNode = InitialConfigDoc.SelectSingleNode("//appSettings")
        Return DirectCast(root.SelectSingleNode("//add[@key='" & [key] & "']"), XmlElement)
    End Function

    ''' <summary>
    ''' The config file is read once per process; changes made to it on disk afterwards are not
    ''' picked up.
    ''' </summary>
    Private Shared Sub GetAppConfigurationDoc()
        If InitialConfigDoc Is Nothing Then
            InitialConfigDoc = New XmlDocument()
            InitialConfigDoc.Load(ResourceHelper.ConfigPath)
        End If
    End Sub

    ''' <summary>
    ''' On the first run, the given culture is stored (only if it differs, ignoring case) and
    ''' IsFirstRun is set to False; on later runs the stored culture is returned and the argument is
    ''' ignored. A first call with "de-DE" stores and returns "de-DE", and a later call with "fr-FR"
    ''' still returns "de-DE". IsFirstRun counts as set when it reads "True" in any letter case.
    ''' </summary>
    Public Shared Function SetUICulture(ByVal currentCulture As String) As String
        Dim strPrevious As String = GetAppConfigurationValue("UICulture")
        If String.Compare(GetAppConfigurationValue("IsFirstRun"), "True", True) = 0 Then
            If String.Compare(strPrevious, currentCulture, True) <> 0 Then
                SetAppConfigurationValue("UICulture", currentCulture)
            End If
            SetAppConfigurationValue("IsFirstRun", "False")
        Else
            currentCulture = strPrevious
        End If
        Return currentCulture
    End Function

    ''' <summary>
    ''' Removes each of the four listed connections through CloseDatabaseConnection.
    ''' </summary>
    Public Shared Sub CloseAllDatabaseConnections()
        ' close database connections
        For Each act As String In AvialableDatabaseConnections()
            CloseDatabaseConnection(act)
        Next
    End Sub

    ''' <summary>
    ''' Tries to open the components database through OLE DB using the appSettings template, with
    ''' the placeholders filled from the default Data folder and file name, not from the preference
    ''' path. Any exception while opening gives False, and the connection is closed and disposed
    ''' whenever it was created.
    ''' </summary>
    Public Shared Function Test64BitDBConnectivity() As Boolean
        'test connection string
        Dim dir As String = System.IO.Path.Combine(ResourceHelper.DataFileFolder, "Data")
        Dim dbname As String = COMP_DB_DEFAULT ' "components"
        Dim strconn As String = String.Empty
        Dim dbentry As XmlElement = Nothing
        dbentry = GetAppConfigurationElement(COMPONENTDATABASE)
        If dbentry IsNot Nothing Then
            strconn = dbentry.GetAttribute("connectionString")
            strconn = strconn.Replace("{rootDirectory}", dir)
            strconn = strconn.Replace("{databasefile}", dbname)
        End If

        Dim sqlConn As IDbConnection = Nothing
        Dim ISSuccess As Boolean = True
        'Open db connection
        Try
            sqlConn = New System.Data.OleDb.OleDbConnection(strconn)
            sqlConn.Open()
        Catch ex As Exception
            ISSuccess = False
        Finally
            If sqlConn IsNot Nothing Then
                sqlConn.Close()
                sqlConn.Dispose()
            End If
        End Try
        Return ISSuccess
    End Function

    ''' <summary>
    ''' This API forces the DAL going to 32bit DataAccessing.
    ''' </summary>
    Public Shared Sub SwitchTo32BitDataAccess()
        DAL.Core.Utility.SwitchTo32BitDataAccess()
    End Sub

    ''' <summary>
    ''' Check if currently active in 64 or 32
    ''' </summary>
    Public Shared Function Is64bitDataAccess() As Boolean
        Return DAL.Core.Utility.Is64bitDataAccess()
    End Function

    ''' <summary>
    ''' Registers each of the four named databases; an entry missing from appSettings is skipped
    ''' without error.
    ''' </summary>
    Public Shared Sub AddAllDatabaseConnections()
        For Each act As String In AvialableDatabaseConnections()
            AddDatabaseConnection(act)
        Next
    End Sub

    ''' <summary>
    ''' The name check trims and ignores case, but the appSettings lookup below matches the key
    ''' exactly, so the name should be passed in the same case as the config key. Removal goes by
    ''' entry name, and only when that entry exists in appSettings.
    ''' </summary>
    Public Shared Sub CloseDatabaseConnection(ByVal dbEntry As String)
        Dim avail As List(Of String) = AvialableDatabaseConnections()
        If Not avail.Exists(Function(dbKey As String) dbKey.Trim.ToUpper.Equals(dbEntry.Trim.ToUpper)) Then
            Throw New InvalidDataException("The requested database do not exist")
        End If
        Dim dir As String = String.Empty
        Dim dbfile As String = String.Empty
        Dim configElement As XmlElement = Nothing
        Dim providerName As String = String.Empty
        Dim strPrevconnStr As String = String.Empty
        Dim strconn As String = String.Empty
        configElement = GetAppConfigurationElement(dbEntry)
        If configElement IsNot Nothing Then
            providerName = configElement.GetAttribute("providerName")
            GetDatabaseInfo(dbEntry, dir, dbfile)
            strconn = configElement.GetAttribute("connectionString")
            'replace the rootDirectory
            strconn = strconn.Replace("{rootDirectory}", dir)
            'replace the databasefile
            strconn = strconn.Replace("{databasefile}", dbfile)
            DAL.Core.Utility.API.RemoveConnection(dbEntry)
        End If
    End Sub

    ''' <summary>
    ''' Fills {rootDirectory} and {databasefile} in the configured connection string from
    ''' GetDatabaseInfo, then registers a provider chosen by providerName, ignoring case:
    ''' System.Data.OleDb gives the DAL.Access provider and System.Data.SqlClient the DAL.SQLServer
    ''' one. Any other provider name registers nothing.
    ''' </summary>
    Public Shared Sub AddDatabaseConnection(ByVal dbEntry As String)
        Dim avail As List(Of String) = AvialableDatabaseConnections()
        If Not avail.Exists(Function(dbKey As String) dbKey.Trim.ToUpper.Equals(dbEntry.Trim.ToUpper)) Then
            Throw New InvalidDataException("The requested database do not exist")
        End If
        Dim dir As String = String.Empty
        Dim dbfile As String = String.Empty
        Dim configElement As XmlElement = Nothing
        Dim providerName As String = String.Empty
        Dim strPrevconnStr As String = String.Empty
        Dim strconn As String = String.Empty
        configElement = GetAppConfigurationElement(dbEntry)
        If configElement IsNot Nothing Then
            providerName = configElement.GetAttribute("providerName")
            GetDatabaseInfo(dbEntry, dir, dbfile)
            strconn = configElement.GetAttribute("connectionString")
            'replace the rootDirectory
            strconn = strconn.Replace("{rootDirectory}", dir)
            'replace the databasefile
            strconn = strconn.Replace("{databasefile}", dbfile)
            If String.Compare(providerName, "System.Data.OleDb", True) = 0 Then
                'If the database type is Access database
                DAL.Core.Utility.API.AddConnection(dbEntry, New DAL.Access.DBProvider(strconn), False)
            ElseIf String.Compare(providerName, "System.Data.SqlClient", True) = 0 Then
                'If the datbase type is SQL server database
                DAL.Core.Utility.API.AddConnection(dbEntry, New DAL.SQLServer.DBProvider(strconn), False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Built fresh on each call, so callers may change the returned list; its order is the order in
    ''' which connections are added and closed.
    ''' </summary>
    Public Shared Function AvialableDatabaseConnections() As List(Of String)
        Dim listdb As New List(Of String)
        listdb.Add(COMPONENTDATABASE)
        listdb.Add(FITTINGDATABASE)
        listdb.Add(SCHEDULEDATABASE)
        listdb.Add(EXPORTACCESSDATABASE)
        Return listdb
    End Function

    ''' <summary>
    ''' Resolves the folder and file name, without extension, for a database entry from the path in
    ''' the application preferences, but only if that file exists; otherwise it falls back to the
    ''' Data folder under the data file folder and the default file name. ExportAccessDB has neither
    ''' a preference nor a default here, so it always gets the Data folder and an empty file name.
    ''' Entry names are compared case-sensitively.
    ''' </summary>
    Public Shared Sub GetDatabaseInfo(ByVal dbtype As String, ByRef dbroot As String, ByRef dbfile As String)
        Dim strFullPath As String = String.Empty
        If dbtype.Equals("Components") Then
            strFullPath = FlarenetApplication.Instance.GetPreferences().DatabaseComponents
        ElseIf dbtype.Equals("FittingDB") Then
            strFullPath = FlarenetApplication.Instance.GetPreferences().DatabaseFittings
        ElseIf dbtype.Equals("PipeScheduleDB") Then
            strFullPath = FlarenetApplication.Instance.GetPreferences().DatabaseSchedules
        End If

        dbroot = String.Empty
        dbfile = String.Empty
        If Not String.IsNullOrEmpty(strFullPath) AndAlso File.Exists(strFullPath) Then
            'Update the path
            dbroot = System.IO.Path.GetDirectoryName(strFullPath)
            dbfile = System.IO.Path.GetFileNameWithoutExtension(strFullPath)
        End If
        ' Or evaluates both sides; if either part is missing, the fallback replaces both values.
        If String.IsNullOrEmpty(dbroot) Or String.IsNullOrEmpty(dbfile) Then
            dbroot = System.IO.Path.Combine(ResourceHelper.DataFileFolder, "Data")
            If dbtype.Equals("Components") Then
                dbfile = COMP_DB_DEFAULT ' "components"
            ElseIf dbtype.Equals("FittingDB") Then
                dbfile = FITTING_DB_DEFAULT ' "fittings"
            ElseIf dbtype.Equals("PipeScheduleDB") Then
                dbfile = SCHEDULE_DB_DEFAULT ' "pipe_schedule"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a folder, not a file path: the preference file's directory when that file exists,
    ''' otherwise the default Data folder.
    ''' </summary>
    Public Shared Function GetDatabaseFile(ByVal dbtype As String) As String
        Dim strFullPath As String = String.Empty
        Dim strDir As String = String.Empty

        If dbtype.Equals("Components") Then
            strFullPath = FlarenetApplication.Instance.GetPreferences().DatabaseComponents
        ElseIf dbtype.Equals("FittingDB") Then
            strFullPath = FlarenetApplication.Instance.GetPreferences().DatabaseFittings
        ElseIf dbtype.Equals("PipeScheduleDB") Then
            strFullPath = FlarenetApplication.Instance.GetPreferences().DatabaseSchedules
        End If

        strDir = String.Empty
        If Not String.IsNullOrEmpty(strFullPath) AndAlso File.Exists(strFullPath) Then
            'Update the path
            strDir = System.IO.Path.GetDirectoryName(strFullPath)
        End If
        If String.IsNullOrEmpty(strDir) Then
            strDir = System.IO.Path.Combine(ResourceHelper.DataFileFolder, "Data")
        End If

        Return strDir
    End Function

#End Region

#Region "Data Exchange"
    ''' <summary>
    ''' Comapre two node's name
    ''' </summary>
    ''' <param name="defType">linked to special processing for simulation cell parameters</param>
    Private Shared Function NodeNameEqualOffset(ByVal name1 As String, ByVal name2 As String, ByVal defType As String) As Boolean
        'Special processing since variable names of simdata and citems can have different variable names
        'one prepends "Cell" to item name where its parameter needs to be distinguished from a point selection
        If defType.StartsWith("e") Then
            ' For export definitions (defType starting with a lowercase "e"), the data element
            ' name must be the definition's offset prefixed with "Cell", so offset "Flow" matches
            ' data element "CellFlow"; any other defType needs an exact, case-sensitive match.
            Return name1.Equals("Cell" & name2)
            'otherwise compare the values are equal
        Else : Return name1.Equals(name2)
        End If
    End Function
    ''' <summary>
    ''' Check whether the strConnection is connection information.
    ''' </summary>
    Public Shared Function IsConnectionProperty(ByVal name As String) As Boolean
        ' Exact, case-sensitive match against the six upstream, downstream and branch connection
        ' names.
        If ConnectionInfo.Contains(name) Then
            Return True
        End If
        Return False
    End Function
#End Region


#Region " XPath Functions "
    '---Replace the variable %<str> in value to string by index
    Public Shared Function ParseCurveOffset(ByVal value As String, ByVal index As Integer) As String
        ' Removes all whitespace, then replaces the first %-placeholder (a % followed by any
        ' letters) with the index; a string without % comes back with only its whitespace removed.
        ' "Row %i + 1" with index 4 gives "Row4+1", and any later placeholders stay as they are.
        Dim ofsstr As String = String.Empty
        'first remove all empty space
        ofsstr = Regex.Replace(value, "\s", "")
        'first main-item cell index is used while second non-main-item cell index is used
        If ofsstr.IndexOf("%").Equals(-1) Then Return ofsstr
        Dim result As String = ofsstr
        Dim r As Regex = New Regex("%[a-zA-Z]*")
        If r.Match(result).Success Then
            result = ReplaceString(r, index.ToString(), result)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Removes whitespace, then replaces the first %-placeholder with cindex and the next remaining
    ''' one with pindex. Each pass replaces one match, so the order in the string decides which
    ''' index goes where: "%c*10+%p" with pindex 2 and cindex 5 gives "5*10+2". A third placeholder
    ''' is left as it is.
    ''' </summary>
    Public Shared Function ParsePointOffset(ByVal value As String, ByVal pindex As Integer, ByVal cindex As Integer) As String
        Dim ofsstr As String = String.Empty
        'first remove all empty space
        ofsstr = Regex.Replace(value, "\s", "")
        'first main-item cell index is used while second non-main-item cell index is used
        If ofsstr.IndexOf("%").Equals(-1) Then Return ofsstr
        Dim result As String = ofsstr
        Dim r As Regex = Nothing
        For i As Integer = 0 To 1
            r = New Regex("%[a-zA-Z]*")
            If r.Match(result).Success Then
                If i.Equals(0) Then result = ReplaceString(r, cindex.ToString(), result) _
                Else result = ReplaceString(r, pindex.ToString(), result)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' The count argument limits the replacement to the leftmost match.
    ''' </summary>
    Private Shared Function ReplaceString(ByVal rgx As Regex, ByVal replacement As String, ByVal input As String) As String
        Return rgx.Replace(input, replacement, 1)
    End Function

    ''' <summary>
    ''' XMLDoMaths - do rudimentary maths on string input
    '''  Works on +-/* within same precedence
    '''  (eg works for 1+2-0.5+9, but not for 1+2*3-0.5 )
    ''' </summary>
    Public Shared Function XMLDoMaths(ByVal inpstr As String) As String
        ' Evaluates an expression made of numbers and * / + - by repeatedly asking XMLGetSymbol
        ' for the next operator, reading the number on each side, and splicing the result back
        ' into the string until no operator remains. Since * and / are found first, "4+2*3"
        ' becomes "4+6" and then "10", and "1+2-0.5" becomes "3-0.5" and then "2.5". Any character
        ' other than digits, a dot or the four operators, and any exception, gives an empty
        ' string.
        Dim symp As Integer
        Dim sym As Integer
        Dim num1 As Double
        Dim num2 As Double
        Dim temp1 As String
        Dim temp2 As String
        Dim startPos As Integer
        Dim endPos As Integer
        Dim ch As Integer

        Try
            symp = XMLGetSymbol(inpstr, sym)
            While (Not (symp = 0))
                temp1 = Nothing
                If (symp > 1) Then
                    ' Walks left from the operator, collecting digits and dots in reverse, and
                    ' stops at another operator. A minus is taken as part of the number only at
                    ' the start of the string or right after another operator, so "-2*3" reads -2.
                    ' StrReverse restores the order before Val.
                    For startPos = symp - 1 To 1 Step -1
                        ch = Asc(Mid(inpstr, startPos, 1))
                        If (ch = 46 Or (ch >= 48 And ch <= 57)) Then ' digit or period
                            temp1 = temp1 + Chr(ch)
                        ElseIf (ch = 45) Then 'unary negative
                            If (startPos > 1) Then          'also check prev char is not symbol
                                Dim tempch As Integer = Asc(Mid(inpstr, startPos - 1, 1))
                                If (tempch = 42 Or tempch = 43 Or tempch = 45 Or tempch = 47) Then '*,+,-,/
                                    temp1 = temp1 + Chr(ch)
                                Else
                                    Exit For
                                End If
                            Else
                                temp1 = temp1 + Chr(ch)
                            End If
                        ElseIf ((ch = 42 Or ch = 43 Or ch = 47)) Then ' *,+,/
                            Exit For
                        Else
                            XMLDoMaths = ""
                            Exit Function
                        End If
                    Next
                    ' After the loop, startPos is one left of the operand's first character (0
                    ' when the scan reached the start), so adding 1 gives the 1-based start of the
                    ' left operand used in the splice below.
                    startPos = startPos + 1
                    num1 = Val(StrReverse(temp1))
                Else
                    num1 = 0
                End If
                temp1 = Nothing
                If (symp < Len(inpstr)) Then
                    ' Walks right, collecting the operand. A minus directly after the operator is
                    ' a sign, as in "2*-3", and any later operator ends the operand, with endPos
                    ' set back to the operand's last character; if the scan runs off the end,
                    ' endPos is one past the string length.
                    For endPos = symp + 1 To Len(inpstr)
                        ch = Asc(Mid(inpstr, endPos, 1))
                        If (ch = 46 Or (ch >= 48 And ch <= 57)) Then 'digit or period
                            temp1 = temp1 + Chr(ch)
                        ElseIf (ch = 42 Or (ch = 43) Or (ch = 45) Or (ch = 47)) Then ' *,+,-,/
                            If ((ch = 45) And endPos = symp + 1) Then
                                temp1 = temp1 + Chr(ch)
                            Else
                                endPos = endPos - 1
                                Exit For
                            End If
                        Else : XMLDoMaths = ""
                            Exit Function
                        End If
                    Next
                    num2 = Val(temp1)
                Else : num2 = 0
                End If
                ' Operand order matters for - and /: the left number num1 comes first, so "6/3"
                ' gives 2 and "8-2" gives 6. The result is formatted with the invariant culture so
                ' Val can read it again on the next pass.
                Select Case sym
                    Case 42 : num2 = num2 * num1
                    Case 43 : num2 = num2 + num1
                    Case 45 : num2 = num1 - num2
                    Case 47 : num2 = num1 / num2
                End Select
                ' a bit of formatting
                temp2 = num2.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' Substring is zero-based and Mid one-based, so this keeps everything before the
                ' left operand and after the right one; Mid returns an empty string when endPos +
                ' 1 is past the end.
                inpstr = inpstr.Substring(0, startPos - 1) & temp2 & Mid(inpstr, endPos + 1)
                symp = XMLGetSymbol(inpstr, sym)
            End While
            XMLDoMaths = inpstr
        Catch ex As Exception
            XMLDoMaths = ""
        End Try

    End Function


    ''' <summary>
    ''' Returns the 1-based position of the first * or /, otherwise of the first + or -, so
    ''' operators of the same rank are applied left to right: "8-2-1" gives "6-1" and then "5". The
    ''' scan starts at the second character so a leading minus is never taken as an operator; that
    ''' makes a result such as "-6" final, and 0 means nothing is left to evaluate.
    ''' </summary>
    Private Shared Function XMLGetSymbol(ByVal inpstr As String, ByRef sym As Integer) As Integer
        Dim x As Integer
        Dim Ch As Integer
        ' Find first * or /. If one, use it...
        For x = 2 To Len(inpstr)
            Ch = Asc(Mid(inpstr, x, 1))
            If (Ch = 42 Or Ch = 47) Then ' * or /
                sym = Ch
                XMLGetSymbol = x
                Exit Function
            End If
        Next
        ' None found... ok then get first +,-
        For x = 2 To Len(inpstr)
            Ch = Asc(Mid(inpstr, x, 1))
            If (Ch = 43 Or Ch = 45) Then '+ or -
                sym = Ch
                XMLGetSymbol = x
                Exit Function
            End If
        Next
        XMLGetSymbol = 0
    End Function
#End Region

    ''' <summary>
    ''' Runs before any shared member is used: loads the unit file, fills all five dictionaries,
    ''' then applies the saved Units setting. The explicit selection afterwards is needed because
    ''' the property setter ignores a value equal to the current field, so a saved value equal to
    ''' the enum's default, or no saved setting at all, would otherwise leave CurrentUnitsDictionary
    ''' as Nothing.
    ''' </summary>
    Shared Sub New()
        EnsureUnitConversion()
        PopulateDictionary(Common.en_Units.Metric.ToString(), MetricUnitsDictionary)
        PopulateDictionary(Common.en_Units.British.ToString(), BritishUnitsDictionary)
        PopulateDictionary(Common.en_Units.Hydraulics.ToString(), HydraulicUnitsDictionary)
        PopulateDictionary(Common.en_Units.Metric_g.ToString(), MetricGaugeUnitsDictionary)
        PopulateDictionary(Common.en_Units.British_g.ToString(), BritishGaugeUnitsDictionary)
        ' The cast runs only when a Units setting is defined; otherwise the field keeps its
        ' starting value and only the selection below applies.
        If FnetResources.Properties.Settings.Default.Properties("Units") IsNot Nothing Then
            CurrentUnitDimenstion = CType(FnetResources.Properties.Settings.Default("Units"), Common.en_Units)
        End If
        If CurrentUnitDimenstion = Common.en_Units.Metric Then
            CurrentUnitsDictionary = MetricUnitsDictionary
        ElseIf CurrentUnitDimenstion = Common.en_Units.British Then
            CurrentUnitsDictionary = BritishUnitsDictionary
        ElseIf CurrentUnitDimenstion = Common.en_Units.Hydraulics Then
            CurrentUnitsDictionary = HydraulicUnitsDictionary
        ElseIf CurrentUnitDimenstion = Common.en_Units.British_g Then
            CurrentUnitsDictionary = BritishGaugeUnitsDictionary
        ElseIf CurrentUnitDimenstion = Common.en_Units.Metric_g Then
            CurrentUnitsDictionary = MetricGaugeUnitsDictionary
        End If
    End Sub

    ''' <summary>
    ''' Decodes the stored AccessPassword value from Base64 using the system's default code page and
    ''' compares it case-sensitively with the given text. A stored value that is not valid Base64
    ''' makes FromBase64String throw.
    ''' </summary>
    Public Shared Function VerifyPassword(ByVal password As String) As Boolean
        Dim strTempValue As String = GetAppConfigurationValue("AccessPassword")
        Dim strBasePassword As String = System.Text.Encoding.Default.GetString(System.Convert.FromBase64String(strTempValue))
        If (String.Compare(strBasePassword, password, False) = 0) Then
            Return True
        End If
        Return False
    End Function

#Region "XElement Related"
    ''' <summary>
    ''' Creates a definition element named strname with the export attribute and an Offset
    ''' attribute. The offset defaults to the element's own name, so name "Flow" with no offset
    ''' gives Offset="Flow", which RetrieveValueFromDataNode later matches against data element
    ''' names.
    ''' </summary>
    Public Shared Function CreateChildXElement(ByVal strname As String, ByVal exportattr As String, ByVal exportattrVal As String, Optional ByVal offsetVal As String = emptystring) As XElement
        Return New XElement(strname, New XAttribute(exportattr, exportattrVal),
                                  New XAttribute(Common.en_Attribute.Offset.ToString, IIf(String.IsNullOrEmpty(offsetVal), strname, offsetVal)))
    End Function

    ''' <summary>
    ''' Adds Type and Length attributes based on the property's type: strings and StringSimVar get
    ''' Text with length 50, while Double, Boolean, Integer and their SimVar types, Long, enums, and
    ''' single-argument generics of an enum such as a nullable enum get length 0, with enums stored
    ''' as Long. Any other type gets neither attribute.
    ''' </summary>
    Public Shared Function CreateChildXElement(ByVal strname As String, ByVal exportattr As String, ByVal exportattrVal As String,
                                               ByVal pType As Type, Optional ByVal offsetVal As String = emptystring)
        Dim childElement As XElement = CreateChildXElement(strname, exportattr, exportattrVal, offsetVal)
        If pType.Equals(GetType(String)) OrElse pType Is GetType(StringSimVar) Then
            childElement.SetAttributeValue(Common.en_Attribute.Type.ToString, Common.en_AttributeType.Text.ToString)
            childElement.SetAttributeValue(Common.en_Attribute.Length.ToString, "50")
        ElseIf pType.Equals(GetType(Double)) OrElse pType Is GetType(DoubleSimVar) Then
            childElement.SetAttributeValue(Common.en_Attribute.Type.ToString, Common.en_AttributeType.Double.ToString)
            childElement.SetAttributeValue(Common.en_Attribute.Length.ToString, "0")
        ElseIf pType.Equals(GetType(Boolean)) OrElse pType Is GetType(BooleanSimVar) Then
            childElement.SetAttributeValue(Common.en_Attribute.Type.ToString, Common.en_AttributeType.Boolean.ToString)
            childElement.SetAttributeValue(Common.en_Attribute.Length.ToString, "0")
        ElseIf pType.Equals(GetType(Long)) Then
            childElement.SetAttributeValue(Common.en_Attribute.Type.ToString, Common.en_AttributeType.Long.ToString)
            childElement.SetAttributeValue(Common.en_Attribute.Length.ToString, "0")
        ElseIf pType.Equals(GetType(Integer)) OrElse pType Is GetType(IntegerSimVar) Then
            childElement.SetAttributeValue(Common.en_Attribute.Type.ToString, Common.en_AttributeType.Integer.ToString)
            childElement.SetAttributeValue(Common.en_Attribute.Length.ToString, "0")
        ElseIf pType.BaseType.Equals(GetType([Enum])) Then
            childElement.SetAttributeValue(Common.en_Attribute.Type.ToString, Common.en_AttributeType.Long.ToString)
            childElement.SetAttributeValue(Common.en_Attribute.Length.ToString, "0")
        ElseIf pType.IsGenericType AndAlso pType.GetGenericArguments.Length = 1 AndAlso
                pType.GetGenericArguments.First.BaseType.Equals(GetType([Enum])) Then
            childElement.SetAttributeValue(Common.en_Attribute.Type.ToString, Common.en_AttributeType.Long.ToString)
            childElement.SetAttributeValue(Common.en_Attribute.Length.ToString, "0")
        End If
        Return childElement
    End Function

    Public Shared Function CreateParentXElement(ByVal strname As String, ByVal exportattr As String, ByVal exportattrVal As String,
                                                ByVal tagVal As String, ByVal containedVal As String, ByVal flag As Boolean,
                                                Optional ByVal objectnameVal As String = emptystring)
        ' The ObjectName attribute falls back to the element name when none is given; only this
        ' overload adds ItemTag.
        Dim objectnameTobeSetted As String = IIf(String.IsNullOrEmpty(objectnameVal), strname, objectnameVal)
        Return New XElement(strname, New XAttribute(Common.en_Attribute.ObjectName.ToString, objectnameTobeSetted),
                              New XAttribute(exportattr, exportattrVal),
                              New XAttribute(Common.en_Attribute.Contained.ToString, containedVal),
                              New XAttribute(Common.en_Attribute.ItemTag.ToString, tagVal))
    End Function

    Public Shared Function CreateParentXElement(ByVal strname As String, ByVal exportattr As String, ByVal exportattrVal As String,
                                                ByVal containedVal As String, Optional ByVal objectnameVal As String = emptystring)
        Dim objectnameTobeSetted As String = IIf(String.IsNullOrEmpty(objectnameVal), strname, objectnameVal)
        Return New XElement(strname, New XAttribute(Common.en_Attribute.ObjectName.ToString, objectnameTobeSetted),
                              New XAttribute(exportattr, exportattrVal),
                              New XAttribute(Common.en_Attribute.Contained.ToString, containedVal))
    End Function

    Public Shared Function CreateParentXElement(ByVal strname As String, ByVal exportattr As String, ByVal exportattrVal As String,
                                           ByVal containedVal As String,
                                           ByVal flag As Boolean,
                                           Optional ByVal objectnameVal As String = emptystring)
        ' Variant for row-based data: besides the shared attributes it sets DataBy to Row, PerItem
        ' to 1 and StartAt to 2.
        Dim objectnameTobeSetted As String = IIf(String.IsNullOrEmpty(objectnameVal), strname, objectnameVal)
        Return New XElement(strname,
                            New XAttribute(Common.en_Attribute.ObjectName.ToString, objectnameTobeSetted),
                            New XAttribute(exportattr, exportattrVal),
                            New XAttribute(Common.en_Attribute.Contained.ToString, containedVal),
                            New XAttribute(Common.en_Attribute.DataBy.ToString, "Row"),
                            New XAttribute(Common.en_Attribute.PerItem.ToString, "1"),
                            New XAttribute(Common.en_Attribute.StartAt.ToString, "2"))
    End Function

    ''' <summary>
    ''' Returns the NoAttributes sentinel instead of Nothing, so a missing attribute compares as
    ''' that text, for example in RetrieveElementsFromDataTree.
    ''' </summary>
    Public Shared Function GetAttributeValue(ByVal element As XElement, ByVal name As String) As String
        If element.Attribute(name) Is Nothing Then Return NoAttributes
        Return element.Attribute(name).Value
    End Function

    Public Shared Sub SetAttributeValue(ByVal element As XElement, ByVal name As String, ByVal value As String)
        ' Only overwrites an existing attribute; unlike XElement.SetAttributeValue alone, a
        ' missing attribute is not created.
        If element.Attribute(name) IsNot Nothing Then element.SetAttributeValue(name, value)
    End Sub

    'for the export test file
    Public Shared Function CreateChildDataElement(ByVal name As String, ByVal value As String) As XElement
        Return New XElement(name, New XAttribute(Common.en_Attribute.Value.ToString, value))
    End Function

    Public Shared Function CreateChildDataElement(ByVal name As String, ByVal value As String, ByVal objectName As String) As XElement
        Return New XElement(name, New XAttribute(Common.en_Attribute.Value.ToString, value),
                            New XAttribute(Common.en_Attribute.ObjectName.ToString, objectName))
    End Function

    ''' <summary>
    ''' Data element carrying a value plus Type and Length text under the same attribute names the
    ''' definition elements use.
    ''' </summary>
    Public Shared Function CreateChildDataElement(ByVal name As String, ByVal value As String, ByVal ptype As String, ByVal length As String) As XElement
        Return New XElement(name, New XAttribute(Common.en_Attribute.Value.ToString, value),
                            New XAttribute(Common.en_Attribute.Type.ToString, ptype),
                            New XAttribute(Common.en_Attribute.Length.ToString, length))
    End Function

    ' The function can work as follows
    ' 1. If originalnode is Nothing, then it will create the array node with only tag name
    ' 2. If the originalnode is not Nothing, then it will rename the node name to be the passed name paramter and return it.
    Public Shared Function CreateParentDataElement(ByVal name As String, Optional originalnode As XElement = Nothing) As XElement
        ' With a node given, that same node is renamed and returned, so the caller's element
        ' changes in place and is not copied.
        If originalnode Is Nothing Then Return New XElement(name)
        originalnode.Name = name
        Return originalnode
    End Function

    Public Shared Function CreateParentDataElement(ByVal name As String, ByVal attr1Val As String, ByVal attr2Val As String,
                                                   Optional originalnode As XElement = Nothing) As XElement
        ' Without a node, builds a new element with StartAt and PerItem; with one, renames it and
        ' overwrites or adds both attributes on that same node.
        If originalnode Is Nothing Then
            Return New XElement(name, New XAttribute(Common.en_Attribute.StartAt.ToString, attr1Val),
                            New XAttribute(Common.en_Attribute.PerItem.ToString, attr2Val))
        End If
        originalnode.Name = name
        originalnode.SetAttributeValue(Common.en_Attribute.StartAt.ToString, attr1Val)
        originalnode.SetAttributeValue(Common.en_Attribute.PerItem.ToString, attr2Val)
        Return originalnode
    End Function

    ''' <summary>
    ''' Fraction data elements carry a Name attribute next to the Value, unlike the child data
    ''' elements.
    ''' </summary>
    Public Shared Function CreateFractionDataElement(ByVal elementname As String, ByVal value As String, ByVal nameVal As String) As XElement
        Return New XElement(elementname, New XAttribute(Common.en_Attribute.Name.ToString, nameVal),
                                         New XAttribute(Common.en_Attribute.Value.ToString, value))
    End Function

    Public Shared Function CreateFractionDataElement(ByVal elementname As String, ByVal value As String, ByVal nameVal As String, ByVal ptype As String, ByVal length As String) As XElement
        Return New XElement(elementname, New XAttribute(Common.en_Attribute.Name.ToString, nameVal),
                                         New XAttribute(Common.en_Attribute.Value.ToString, value),
                                         New XAttribute(Common.en_Attribute.Type.ToString, ptype),
                            New XAttribute(Common.en_Attribute.Length.ToString, length))
    End Function

    ''' <summary>
    ''' Return the correct value for data Node
    ''' </summary>
    ''' <param name="defNode">definition xml node</param>
    ''' <param name="dataNode">data xml node</param>
    ''' <param name="defType">definition type, t - template or e - export file</param>
    ''' <param name="attrName">only used for template xml, NOT export</param>
    Public Shared Function RetrieveValueFromDataNode(ByVal defNode As XElement, ByVal dataNode As XElement, ByVal defType As String, Optional ByVal attrName As String = emptystring) As String
        'Only template XML contain attrName attribute
        Dim definitionNode As XElement = Nothing
        ' With an attribute name (template files), the definition child is found by a trimmed,
        ' case-insensitive name match, and a missing one returns empty; without it (export files),
        ' defNode itself is the definition.
        If Not String.IsNullOrEmpty(attrName) Then
            'first find the correct node in definition file ( ie not export file where node names are the offset names)
            'remove the whitespace at the beginning and end in case of mismatch
            definitionNode = (From el In defNode.Elements
                                       Where String.Compare(el.Name.ToString.Trim, attrName.Trim, True) = 0).FirstOrDefault

            If definitionNode Is Nothing Then Return emptystring
        Else : definitionNode = defNode
        End If

        'Next find the correct corresponding value in the data file by the goven offset name for the value in the definition XML file
        'due to difference in defTypes ( if "e" special processing for cell values)
        Dim ValueNode As XElement = (From el In dataNode.Elements
                                    Where NodeNameEqualOffset(el.Name.ToString.Trim, Common.Value(definitionNode, Common.en_Attribute.Offset).Trim, defType)
                                    Select el).FirstOrDefault

        ' The data element is the first child whose trimmed name matches the definition's Offset
        ' through NodeNameEqualOffset, so for export definitions offset "Flow" finds data element
        ' "CellFlow". No match gives String.Empty; otherwise its Value attribute is returned
        ' through Common.Value.
        If ValueNode Is Nothing Then Return String.Empty
        Return Common.Value(ValueNode, Common.en_Attribute.Value)
    End Function

    ''' <summary>
    ''' Return a list of child nodes for the passed node tags with defined attributes in data tree
    ''' </summary>
    Public Shared Function RetrieveElementsFromDataTree(ByVal attrname As String, ByVal attrvalue As String, ByVal dataTree As XElement) As List(Of XElement)
        Dim retlist As List(Of XElement) = New List(Of XElement)
        ' With an empty value, returns every descendant whose tag matches, ignoring case.
        ' Otherwise it returns the parents of matching descendants whose Value attribute equals
        ' the value, ignoring case, and a parent with two matching children appears twice.
        If String.IsNullOrEmpty(attrvalue) Then
            'In the case where only the Tag is given, take all occurances of the tag
            retlist = (From dec In dataTree.Descendants()
                        Where String.Compare(dec.Name.ToString, attrname, True) = 0).ToList()
        Else ' strvalue is Not empty
            retlist = (From dec In dataTree.Descendants()
                           Where String.Compare(dec.Name.ToString, attrname, True) = 0 AndAlso
                                 String.Compare(GetAttributeValue(dec, Common.en_Attribute.Value.ToString), attrvalue, True) = 0
                           Select dec.Parent).ToList()
        End If

        Return retlist
    End Function

    Public Shared Function RetrieveContainedElementsFromDataNode(ByVal defContained As XElement, ByVal containerData As XElement) As List(Of XElement)
        ' Keeps only the container children whose names appear in defContained, then splits them
        ' into rows: each child named like defContained's first child starts a new row element
        ' named after defContained, and the children after it are added to that row. Children
        ' before the first row start are dropped.
        Dim retList As List(Of XElement) = Nothing
        'Clone the node so that we always don't affect the original containerData ( as this could contain intereting information used 
        'by other loops )
        Dim datacontainer As XElement = containerData.GetXMLNode().Clone().GetXElement()
        'go through each datacontainer child and remove entries if not in defcontained ie we only want what is in the defs
        For Each datanode In datacontainer.Elements.ToList
            ' SetElementValue with Nothing removes the first child with that name; since the loop
            ' visits every child once, every child with an unwanted name is removed.
            If defContained.Elements.ToList.Exists(Function(el) el.Name.ToString.Equals(datanode.Name.ToString)) Then
            Else : datacontainer.SetElementValue(datanode.Name, Nothing)
            End If
        Next
        'Now the datacontainer has only entries contained in defcontained
        'Loop though the new datacontainer children
        Dim defContainedData As XElement = Nothing
        ' defContained must have at least one child element, because its first child's name marks
        ' where each row starts.
        For Each datachild As XElement In datacontainer.Elements.ToList
            If datachild.Name.ToString.Equals(defContained.Elements().ElementAt(0).Name.ToString) Then
                defContainedData = New XElement(defContained.Name)
                If retList Is Nothing Then retList = New List(Of XElement)
                retList.Add(defContainedData)
            End If
            If defContainedData IsNot Nothing Then defContainedData.Add(datachild)
        Next
        ' We check that if any row's elements is not matched the definition contains element count
        ' the row is deleted as it is not possibly the data Row
        If retList IsNot Nothing Then
            ' Rows whose child count differs from the definition's are discarded, walking
            ' backwards so removals don't skip entries. With definition A, B and data A, B, A, the
            ' rows are [A, B] and [A], and the second is removed. Nothing is returned when no row
            ' was started at all.
            For i As Integer = retList.Count - 1 To 0 Step -1
                Dim rowElements As XElement = retList(i)
                If rowElements.Elements.Count <> defContained.Elements.Count Then
                    retList.Remove(rowElements)
                End If
            Next
        End If
        Return retList
    End Function
#End Region

End Class
