Imports Xunit
Imports FlarenetFramework
Imports FlarenetFramework.Common

''' <summary>
''' Preferences, unit sets, database connections, the per-user configuration
''' files, the application configuration and the import/export definitions.
''' </summary>
Public Class PreferenceTests

    <Fact>
    Public Sub PreferencesAreSavedAndReadBackAndGoToNewObjects()
        Dim app = StartWithNewCase()
        Dim p = app.GetPreferences()
        p.AutoFlashSources = 0
        p.DefaultMaterial = en_Material.StainlessSteel
        p.DefaultComposition = en_Basis.MassFractions
        ' SaveSettings writes to the application settings; Finally resets them so values from this
        ' test do not stay behind.
        p.SaveSettings()
        Try
            Dim readBack As New Preference()
            ' A fresh Preference loads the values just saved.
            readBack.LoadSettings()
            Assert.Equal(0, readBack.AutoFlashSources)
            Assert.Equal(en_Material.StainlessSteel, readBack.DefaultMaterial)
            ' A pipe created after the change takes stainless steel and its default roughness.
            Dim pipe = CType(app.CreateNewUnitOperationObject(Nothing, GetType(Pipe)), Pipe)
            Assert.Equal(en_Material.StainlessSteel, pipe.Material)
            Assert.Equal(p.DefaultSsRoughness.InternalValue, pipe.Roughness.InternalValue)
            ' Rebuilding the default value dictionary picks up the mass-fraction basis set above.
            DefaultValue.GetDefaultValueDictionary()
            Assert.Equal("MassFractions", DefaultValue.DefaultValueDictionary("Composition")("Basis"))
        Finally
            FnetResources.Properties.Settings.Default.Reset()
        End Try
    End Sub

    <Fact>
    Public Sub APipeLengthEnteredInOneUnitSetReadsRightInTheOther()
        Dim app = StartWithNewCase()
        Dim pipe = CType(app.CreateNewUnitOperationObject(Nothing, GetType(Pipe)), Pipe)
        app.GetPreferences().Units = en_Units.British
        ' The length is entered while British units are active, so it is 100 ft; read in Metric it
        ' becomes 30.48 m (100 × 0.3048).
        pipe.Length.Value = 100.0
        Assert.Equal("ft", XmlUtility.GetUnitString("Length"))
        app.GetPreferences().Units = en_Units.Metric
        Assert.Equal(30.48, pipe.Length.Value, 6)
        ' Gauge sets measure from the solver's atmospheric pressure; -32767 is never converted.
        Assert.Equal(1.0, UnitConversion.ConvertValueBetweenTwoUnitSets(2.01325, en_UnitEnum.Pressure, en_Units.Metric, en_Units.Metric_g), 6)
        Assert.Equal(-32767.0, UnitConversion.ConvertValueBetweenTwoUnitSets(-32767.0, en_UnitEnum.Temperature, en_Units.Metric, en_Units.British))
    End Sub

    <Fact>
    Public Sub DatabasesAreConnectedFromTheConfiguration()
        Dim app = StartWithNewCase()
        app.GetPreferences().DatabaseFittings = "/no/such/fittings.mdb"
        ' The connection still points to the shipped fittings database, compared by full path, not
        ' to the missing path set in the preferences.
        Dim source = DAL.Core.Utility.API.GetConnection(XmlUtility.FITTINGDATABASE).DataSource
        Assert.Equal(IO.Path.GetFullPath(FnetResources.ResourceHelper.FittingsDatabase), IO.Path.GetFullPath(source))
        ' An unknown database name throws InvalidDataException.
        Assert.Throws(Of IO.InvalidDataException)(Sub() XmlUtility.AddDatabaseConnection("NoSuchDB"))
    End Sub

    <Fact>
    Public Sub FormatsLabelsQatListAndPrintOptionsAreSavedAndReadBack()
        Dim app = StartWithNewCase()
        Dim p = app.GetPreferences()
        XmlUtility.GetPropertyLimit("Tee", "ThetaAsReal") ' as a grid does before formats are edited
        p.FormatDictionary("Tee")("ThetaAsReal") = "0.000"
        Try
        ' UpdateFormatFile writes the edited formats to the variable format file, which is checked
        ' by reading the XML back.
        app.UpdateFormatFile()
        Dim formats = XDocument.Load(FnetResources.ResourceHelper.VariableFormatPath)
        Assert.Contains(formats.Descendants("Variable"), Function(v) v.Element("DataKey").Value = "ThetaAsReal" AndAlso v.Element("Format").Value = "0.000")
        ' As in a new session where nothing has read the limits yet: the edit is saved all the same.
        GetType(XmlUtility).GetField("PropertyLimitsDictionary", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        p.FormatDictionary("Composition")("Fraction") = "0.000000"
        app.UpdateFormatFile()
        Assert.Equal("0.000000", XmlUtility.GetFormatInfo("Composition", "Fraction"))
        Assert.Contains(XDocument.Load(FnetResources.ResourceHelper.VariableFormatPath).Descendants("Variable"), Function(v) v.Element("DataKey").Value = "Fraction" AndAlso v.Element("Format").Value = "0.000000")

        p.CustomerLabelList.Add(New CustomerLabel With {.LabelName = "Mine", .LabelUnitList = New ObjectModel.ObservableCollection(Of String)({"Pressure"})})
        app.UpdateLabelConfigFile()
        ' Setting the list to Nothing makes the next read reload it from the label file, where the
        ' label was saved unlocked.
        p.CustomerLabelList = Nothing
        Assert.Contains(p.CustomerLabelList, Function(l) l.LabelName = "Mine" AndAlso l.LabelUnitList(0) = "Pressure" AndAlso Not l.Locked)

        app.UpdateQATConfigFile(New List(Of String) From {"Pressure", "Mach No"})
        Assert.Equal(New List(Of String) From {"Pressure", "Mach No"}, app.GetQATList())
        ' With the print configuration file deleted, GetPrintOptions returns Nothing until options
        ' are saved again.
        IO.File.Delete(FnetResources.ResourceHelper.PrintConfigPath)
        Assert.Null(app.GetPrintOptions())
        app.UpdatePrintOptions(New List(Of String) From {"Header"})
        Assert.Equal(New List(Of String) From {"Header"}, app.GetPrintOptions())
        Finally
            ' The formats are restored and the written files deleted so the shared configuration
            ' returns to its starting state.
            p.FormatDictionary("Tee")("ThetaAsReal") = "0.0"
            p.FormatDictionary("Composition")("Fraction") = "0.0000"
            For Each f In {FnetResources.ResourceHelper.VariableFormatPath, FnetResources.ResourceHelper.LabelConfigPath}
                IO.File.Delete(f)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub UICultureIsTakenOnlyOnTheFirstRun()
        StartWithNewCase()
        XmlUtility.SetAppConfigurationValue("IsFirstRun", "True")
        Try
            ' With IsFirstRun True, the first call sets de-DE, and the second call still returns
            ' de-DE instead of fr-FR.
            Assert.Equal("de-DE", XmlUtility.SetUICulture("de-DE"))
            Assert.Equal("de-DE", XmlUtility.SetUICulture("fr-FR"))
        Finally
            ' The culture and first-run flag are put back for later runs.
            XmlUtility.SetAppConfigurationValue("UICulture", "en-US")
            XmlUtility.SetAppConfigurationValue("IsFirstRun", "True")
        End Try
    End Sub

    <Fact>
    Public Sub AnExportDefinitionIsCreated()
        Dim app = StartWithNewCase()
        Dim e As New ExportXML With {.FileType = ExportImportBase.en_FileType.xml, .Version = "38", .ExportOrImport = "Yes"}
        ' The definition built by GetDefXML(True) has a Pipes section and no Preferences section.
        e.GetDefXML(True)
        Dim root = e.DefDocument.Root
        Assert.Equal("FlarenetExport", root.Name.LocalName)
        Assert.NotNull(root.Element("Pipes"))
        Assert.Null(root.Element("Preferences"))
        ' An empty definition path falls back to the shipped default definition.
        app.GetPreferences().ExportDefXML = ""
        e.GetDefXML(app.GetPreferences().ExportDefXML)
        Assert.Equal("FlarenetExport", e.DefDocument.Root.Name.LocalName)
    End Sub

    <Fact>
    Public Sub ReportTablesTakeTheirColumnsAndRowTitlesFromTheReportFormat()
        Dim app = StartWithNewCase()
        Dim n = BuildTestNetwork(app)
        Dim rd As New RetrieveData()
        Dim nodes = rd.GetNodeDataTable()
        ' The test network gives four rows in the node table, one of them the tee.
        Assert.Equal(4, nodes.Rows.Count)
        Assert.Contains(nodes.Rows.Cast(Of DataRow), Function(r) r("Type").ToString() = FnetResources.Resources.Type_Tee)
        ' The summary for a valve has more than 30 rows, and each row has a title in its first
        ' column.
        Dim summary = rd.GetScenarioSummaryTable(n.Valve1.Name)
        Assert.True(summary.Rows.Count > 30, summary.Rows.Count.ToString())
        Assert.DoesNotContain(summary.Rows.Cast(Of DataRow), Function(r) String.IsNullOrEmpty(r(0).ToString()))
    End Sub

End Class
