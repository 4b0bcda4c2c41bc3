Imports System.IO
Imports System.Xml.Linq
Imports Xunit
Imports FlarenetFramework

Public Class ExportImportTests

    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ExportImportTests")

    ''' <summary>
    ''' A case with the test network, a second inlet pipe on valve 1, a flare-tip curve, two
    ''' components, two scenarios with their own loads and a result set by hand.
    ''' </summary>
    Private Shared Function NewFilledCase() As FlarenetApplication
        Directory.CreateDirectory(Folder)
        Dim app = StartWithNewCase()
        Dim n = BuildTestNetwork(app)
        n.Header.Length.Value = 42.5
        n.Header.ExtendedProperties.Item(UnitOperationBase.PositionPropertyName) = New Drawing.PointF(10.5, 20.25)
        n.Valve1.AddInletPipe(New InletPipe())
        n.Valve1.GetInletPipe(1).Length.Value = 3.5
        For Each name In {"Methane", "Ethane"}
            app.CreateNewComponent(New Component With {.Name = name, .MolWt = If(name = "Methane", 16.04, 30.07)})
        Next
        app.GetCurrentScenario().GetSourceData(n.Valve1.UID).MassFlow.Value = 1000
        Dim curve = n.Tip.Curves(0)
        curve.MolWt = 20
        curve.Points.Clear()
        For Each pt In {({5000.0, 0.1}), ({20000.0, 0.8})}
            Dim p As New DpCurvePt(curve)
            p.MassFlow.Value = pt(0)
            p.PresDrop.Value = pt(1)
            curve.Points.Add(p)
        Next
        Dim second = app.CreateNewScenario()
        second.Name = "Second"
        Dim sd = second.GetSourceData(n.Valve1.UID)
        sd.MassFlow.Value = 2500
        sd.Composition.Basis.Value = Common.en_Basis.MoleFractions
        sd.Composition(0) = 0.7
        sd.Composition(1) = 0.3
        Dim res As New Result(second.Name, n.Header.Name)
        res.MassFlow.Value = 7.25
        res.Temperature(1).Value = 55
        second.UpdateResult(n.Header.UID, res)
        Return app
    End Function

    ''' <summary>
    ''' Exports the current case with the definition file; the file's extension picks XML (.xml),
    ''' Access (.mdb) or Excel (the extension is the version argument).
    ''' </summary>
    Private Shared Sub ExportCase(ByVal file As String, ByVal defFile As String)
        Dim ext = Path.GetExtension(file)
        Dim e As Export = If(ext = ".xml", New ExportXML(), If(ext = ".mdb", CType(New ExportAccess(), Export), New ExportExcel()))
        e.FileType = If(ext = ".xml", ExportImportBase.en_FileType.xml, If(ext = ".mdb", ExportImportBase.en_FileType.access, ExportImportBase.en_FileType.excel))
        e.FileName = file
        e.Clear = True
        e.GetDefXML(defFile)
        e.Save(False, ext)
    End Sub

    ''' <summary>
    ''' Imports the file into a new case as a caller does: definition, item names, then the load.
    ''' </summary>
    Private Shared Function ImportCase(ByVal file As String, ByVal defFile As String) As Import
        Dim ext = Path.GetExtension(file)
        Dim i As Import = If(ext = ".xml", New ImportXML(), If(ext = ".mdb", CType(New ImportAccess(), Import), New ImportExcel()))
        i.FileType = If(ext = ".xml", ExportImportBase.en_FileType.xml, If(ext = ".mdb", ExportImportBase.en_FileType.access, ExportImportBase.en_FileType.excel))
        i.FileName = file
        i.AsNew = True
        i.GetDefXML(defFile)
        Assert.DoesNotContain("Results", i.GetItemNames())
        i.LoadDataToFramework(False)
        Return i
    End Function

    Private Shared Function Defs(ByVal app As FlarenetApplication, ByVal ext As String) As String()
        Dim p = app.GetPreferences()
        If ext = ".xml" Then Return {p.ExportDefXML, p.ImportDefXML}
        If ext = ".mdb" Then Return {p.ExportDefAccess, p.ImportDefAccess}
        Return {p.ExportDefExcel, p.ImportDefExcel}
    End Function

    ''' <summary>
    ''' The case exported with the shipped definition imports back into a new case
    ''' with the same items and values.
    ''' </summary>
    <Theory>
    <InlineData(".xml")>
    <InlineData(".xls")>
    <InlineData(".xlsx")>
    <InlineData(".mdb")>
    Public Sub ExportedCaseImportsBackIntoANewCase(ByVal ext As String)
        Dim app = NewFilledCase()
        Dim file = Path.Combine(Folder, "plant" & ext)
        Dim valveName = app.GetUnitOps().OfType(Of ReliefValve)().First().Name
        ' Exported where the decimal separator is a comma.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ExportCase(file, Defs(app, ext)(0))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Dim imp = ImportCase(file, Defs(app, ext)(1))
        Assert.False(imp.SkippedInCompleteData)
        Assert.Equal(7, app.GetUnitOps().Count)
        Dim header = CType(app.CurrentCase.UnitOpManager.GetUnitOperationByName("Pipe3"), Pipe)
        Assert.Equal(42.5, header.Length.Value, 6)
        Assert.Equal(New Drawing.PointF(10.5, 20.25), header.ExtendedProperties.Item(UnitOperationBase.PositionPropertyName))
        Assert.IsType(Of Tee)(header.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint))
        Dim tip = Assert.IsType(Of FlareTip)(header.GetConnectionObjectByPosition(ConnectionPosition.AtEndPoint))
        Assert.Equal(20.0, tip.Curves.Single().MolWt, 6)
        Assert.Equal({5000.0, 20000.0}, tip.Curves(0).Points.Select(Function(p) Math.Round(p.MassFlow.Value, 6)))
        Assert.Equal({0.1, 0.8}, tip.Curves(0).Points.Select(Function(p) Math.Round(p.PresDrop.Value, 6)))
        Assert.Equal({"Methane", "Ethane"}, app.GetComponents().Select(Function(c) c.Name))
        Assert.Equal(30.07, app.GetComponents()(1).MolWt, 6)
        Assert.Equal({"Default Scenario", "Second"}, app.GetScenarios().Select(Function(s) s.Name))
        Dim valve1 = app.CurrentCase.UnitOpManager.GetUnitOperationByName(valveName)
        ' The XML definitions do not mark inlet pipes as contained, so an XML import keeps one.
        If ext <> ".xml" Then Assert.Equal(3.5, CType(valve1, ReliefValve).GetInletPipe(1).Length.Value, 6)
        Assert.Equal(1000.0, app.GetScenarios()(0).GetSourceData(valve1.UID).MassFlow.Value, 6)
        Dim sd = app.GetScenarios()(1).GetSourceData(valve1.UID)
        Assert.Equal(2500.0, sd.MassFlow.Value, 6)
        Assert.Equal({0.7, 0.3}, sd.Composition.FractionArray.Select(Function(f) Math.Round(f, 6)))
    End Sub

    ''' <summary>
    ''' The Access export and import of a 32-bit process go through the 32-bit helper server.
    ''' </summary>
    <Fact>
    Public Sub AccessThroughThe32BitHelperImportsBack()
        XmlUtility.SwitchTo32BitDataAccess()
        Try
            ExportedCaseImportsBackIntoANewCase(".mdb")
        Finally
            GetType(DAL.Core.Utility).GetField("m_Force32Bit", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, False)
        End Try
    End Sub

    ''' <summary>
    ''' A definition made by GetDefXML and named in the preferences drives an export of the
    ''' network and its results, two-ended results as an upstream and a downstream value.
    ''' </summary>
    <Fact>
    Public Sub DefinitionMadeByGetDefXMLDrivesAnExport()
        Dim app = NewFilledCase()
        Dim defFile = Path.Combine(Folder, "my.def.xml")
        Dim file = Path.Combine(Folder, "mine.xml")
        Dim d As New ExportXML With {.FileType = ExportImportBase.en_FileType.xml, .Version = "38", .ExportOrImport = "Yes"}
        d.GetDefXML(True)
        d.DefDocument.Save(defFile)
        app.GetPreferences().ExportDefXML = defFile
        ExportCase(file, app.GetPreferences().ExportDefXML)
        Dim data = XDocument.Load(file).Root
        Assert.Equal("42.5", data.Element("Pipes").Elements().Single(Function(p) p.Element("Name").@Value = "Pipe3").Element("Length").@Value)
        Dim result = data.Element("Results").Element("Result")
        Assert.Equal("7.25", result.Element("MassFlow").@Value)
        Assert.Equal("55", result.Element("DownstreamTemperature").@Value)
    End Sub

    ''' <summary>
    ''' Definitions made by GetDefXML(False) export the Preferences and Documentation blocks,
    ''' which import back; an XML export with Clear = False adds its blocks to those in the file.
    ''' </summary>
    <Fact>
    Public Sub PreferencesExportAndImportBackAndAnXMLExportAppends()
        Dim app = NewFilledCase()
        Dim file = Path.Combine(Folder, "prefs.xml")
        Dim d As New ExportXML With {.FileType = ExportImportBase.en_FileType.xml, .Version = "38", .ExportOrImport = "Yes"}
        Dim di As New ImportXML With {.FileType = ExportImportBase.en_FileType.xml, .Version = "38", .ExportOrImport = "Yes"}
        d.GetDefXML(False)
        di.GetDefXML(False)
        d.DefDocument.Save(Path.Combine(Folder, "prefs.def.xml"))
        di.DefDocument.Save(Path.Combine(Folder, "prefs.idef.xml"))
        app.GetPreferences().DisplayLabel = Common.en_DisplayLabelType.MachNo
        app.GetDocumentationDescriptions().JobCode = "J-19"
        ExportCase(file, Path.Combine(Folder, "prefs.def.xml"))
        app.GetPreferences().DisplayLabel = Common.en_DisplayLabelType.None
        ImportCase(file, Path.Combine(Folder, "prefs.idef.xml"))
        Assert.Equal(Common.en_DisplayLabelType.MachNo, app.GetPreferences().DisplayLabel)
        Assert.Equal("J-19", app.GetDocumentationDescriptions().JobCode)
        Dim e As New ExportXML With {.FileType = ExportImportBase.en_FileType.xml, .FileName = file, .Clear = False}
        e.GetDefXML(Defs(app, ".xml")(0))
        e.Save(False, ".xml")
        Dim root = XDocument.Load(file).Root
        Assert.Single(root.Elements("Preferences"))
        Assert.Equal(2, root.Elements("Pipes").Count())
    End Sub

    ''' <summary>
    ''' An Excel export whose version is neither ".xls" nor ".xlsx" writes nothing; an import whose
    ''' definition names a sheet or table the file does not have skips that block and reads the rest.
    ''' </summary>
    <Theory>
    <InlineData(".xlsx")>
    <InlineData(".mdb")>
    Public Sub MissingSheetOrTableIsSkipped(ByVal ext As String)
        Dim app = NewFilledCase()
        Dim file = Path.Combine(Folder, "part" & ext)
        If ext = ".xlsx" Then
            Dim csv = Path.Combine(Folder, "plant.csv")
            If System.IO.File.Exists(csv) Then System.IO.File.Delete(csv)
            ExportCase(csv, Defs(app, ext)(0))
            Assert.False(System.IO.File.Exists(csv))
        End If
        ExportCase(file, Defs(app, ext)(0))
        Dim def = XDocument.Load(Defs(app, ext)(1))
        def.Root.Element("Pipes").@ObjectName = "NoSuchSheet"
        Dim defFile = Path.Combine(Folder, "nosheet" & ext & ".def.xml")
        def.Save(defFile)
        ImportCase(file, defFile)
        Assert.Empty(app.GetUnitOps().OfType(Of Pipe)())
        Assert.Equal(4, app.GetUnitOps().Count)
        Assert.Equal(2, app.GetComponents().Count)
        Assert.Equal(2, app.GetScenarios().Count)
    End Sub

End Class
