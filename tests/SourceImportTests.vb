Imports System.IO
Imports Xunit
Imports FlarenetFramework

''' <summary>
''' Relief sources imported from a text file, HYSYS streams and depressuring utilities, Aspen Plus
''' streams and relief blocks, and an Aspen Dynamics snapshot. Each simulator file is written by the test
''' in the plain form its stand-in reads (see the stub files).
''' </summary>
Public Class SourceImportTests

#Region "Helpers"

    Private Shared Function WriteFile(ByVal ext As String, ByVal text As String) As String
        ' Each file gets a random name in the temp folder so that tests never share a file. The
        ' file is not deleted afterwards.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ext)
        File.WriteAllText(path, text)
        Return path
    End Function

    ''' <summary>
    ''' Runs an import as the import dialog does: read, link rows 0 and 1 to PSV-1 and PSV-2 as relief
    ''' valves, extract into the current scenario, release the file or program.
    ''' </summary>
    Private Shared Function Import(ByVal imp As ImportSourcesBase) As Boolean
        ' Aspen Plus builds its table from StreamsOrPRBIndex (0 for streams and 1 for relief
        ' blocks in these tests), while every other importer uses table 0.
        imp.ConstructTable(If(TypeOf imp Is ImportAspenPlus, DirectCast(imp, ImportAspenPlus).StreamsOrPRBIndex, 0))
        ' A failed read returns before any link is made, so nothing is extracted.
        If Not imp.ReadData() Then Return False
        ' For Aspen Dynamics, ReadSnapshot must follow ReadData so that the chosen snapshot's
        ' values replace the flowsheet's.
        If TypeOf imp Is ImportAspenDynamics Then Assert.True(DirectCast(imp, ImportAspenDynamics).ReadSnapshot())
        ' Rows 0 and 1 are S1 and S2, or the equivalent first and second item, in every source
        ' format used here.
        imp.ChangeSourceAndType("PSV-1", ImportSourcesBase.sourceType.psv, 0)
        imp.ChangeSourceAndType("PSV-2", ImportSourcesBase.sourceType.psv, 1)
        imp.ScenarioSelected = New List(Of Scenario) From {FlarenetApplication.Instance.GetCurrentScenario()}
        ' Finally makes sure Clear releases the file or program even when ExtractData throws.
        Try
            Return imp.ExtractData()
        Finally
            imp.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Checks a valve's source data (kg/h, bar, C in the Metric case) and its mole fractions by
    ''' component name.
    ''' </summary>
    Private Shared Sub AssertValve(ByVal name As String, ByVal massFlow As Double, ByVal pressure As Double, ByVal temperature As Double, ByVal ParamArray fracs() As Object)
        Dim app = FlarenetApplication.Instance
        ' Single throws if no relief valve, or more than one, has the name.
        Dim d As SourceData = app.GetUnitOps().OfType(Of ReliefValve)().Single(Function(v) v.Name = name).SrcData
        ' Flow and temperature are compared to 3 decimals and pressure to 4.
        Assert.Equal(massFlow, d.MassFlow.Value, 3)
        Assert.Equal(pressure, d.InletPressure.Value, 4)
        Assert.Equal(temperature, d.InletTemp.Value, 3)
        ' fracs holds pairs of component name and fraction, hence the step of 2. For example,
        ' "Methane", 0.9, "Ethane", 0.1 checks two fractions.
        For i As Integer = 0 To fracs.Length - 1 Step 2
            Dim c As Integer = app.GetComponents().FindIndex(Function(x) x.Name = CStr(fracs(i)))
            Assert.Equal(CDbl(fracs(i + 1)), d.Composition(c), 5)
        Next
    End Sub

    ''' <summary>
    ''' Imports twice (the second time with the second file, into the valves the first made) and checks
    ''' the valves after each import.
    ''' </summary>
    Private Shared Sub ImportTwice(ByVal make As Func(Of Integer, ImportSourcesBase), ByVal c1 As String, ByVal c2 As String)
        ' Each run starts from a fresh case, so the first import has to create both valves.
        StartWithNewCase()
        Assert.True(Import(make(0)))
        ' The first file's S1 (1000 kg/h, 5 bar, 50 C, 0.9 and 0.1) becomes PSV-1, and S2 (2000,
        ' 10, 80, 0.5 and 0.5) becomes PSV-2.
        AssertValve("PSV-1", 1000, 5, 50, c1, 0.9, c2, 0.1)
        AssertValve("PSV-2", 2000, 10, 80, c1, 0.5, c2, 0.5)
        ' The second import's return value is not checked. Instead, the valve count staying at 2
        ' shows that existing valves were updated rather than duplicated.
        Import(make(1))
        Assert.Equal(2, FlarenetApplication.Instance.GetUnitOps().OfType(Of ReliefValve)().Count())
        AssertValve("PSV-1", 1500, 6, 60, c1, 0.7, c2, 0.3)
    End Sub

#End Region

#Region "Text"

    Private Shared Function TextCase(ByVal s1 As String, Optional ByVal comp1 As String = "Methane") As String
        ' The template c is one component record. {0} is the name, {1} the molecular weight and
        ' {2} the value that follows the acentric factors.
        Dim c As String = "-" & vbLf & "{0}" & vbLf & "{1}" & vbLf & "190.6" & vbLf & "46" & vbLf & "0" & vbLf & "2" & vbLf & "0" & vbLf & "0" & vbLf & "0" & vbLf & "0" & vbLf &
            "0.011" & vbLf & "0.099" & vbLf & "{2}" & vbLf & "300" & vbLf & "19.5" & vbLf & "0" & vbLf & "0" & vbLf & "0.099" & vbLf & "0.008" & vbLf & "HC" & vbLf
        ' The file holds two component records and then two stream records. Each stream record is
        ' read as name, mass flow, temperature, pressure and one fraction per component, so S2 is
        ' 2000 kg/h, 80 C and 10 bar.
        Return WriteFile(".txt", "1" & vbLf & "2" & vbLf & String.Format(c, comp1, "16.04", "-161.5") & String.Format(c, "Ethane", "30.07", "-88.6") &
                         "2" & vbLf & s1 & vbLf & "S2" & vbLf & "2000" & vbLf & "80" & vbLf & "10" & vbLf & "0.5" & vbLf & "0.5" & vbLf)
    End Function

    <Fact>
    Public Sub TextImportCreatesThenUpdatesReliefValves()
        ' The two files differ only in S1's values, which is what PSV-1 is checked against after
        ' the second import.
        Dim files = {TextCase("S1" & vbLf & "1000" & vbLf & "50" & vbLf & "5" & vbLf & "0.9" & vbLf & "0.1"),
                     TextCase("S1" & vbLf & "1500" & vbLf & "60" & vbLf & "6" & vbLf & "0.7" & vbLf & "0.3")}
        ImportTwice(Function(i) New ImportText With {.ModelFileName = files(i)}, "Methane", "Ethane")
    End Sub

    <Fact>
    Public Sub TextImportErrorPaths()
        StartWithNewCase()
        ' A truncated file is an unsupported format.
        Dim imp As New ImportText With {.ModelFileName = WriteFile(".txt", "1" & vbLf & "2" & vbLf & "-" & vbLf)}
        ' ReadData throws for the truncated file, and the exception message is the
        ' unsupported-format resource text.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() imp.ReadData())
        Assert.Equal(FnetResources.Resources.ImportText_UnsupportedDataFormat, ex.Message)
        imp.Clear()
        ' A component name the database does not know is reported; a link to a pipe's name makes a
        ' new valve beside the pipe.
        Dim pipe = FlarenetApplication.Instance.CreateNewUnitOperationObject(Nothing, GetType(Pipe))
        imp = New ImportText With {.ModelFileName = TextCase("S1" & vbLf & "1000" & vbLf & "50" & vbLf & "5" & vbLf & "0.9" & vbLf & "0.1", "Unobtainium")}
        Dim unknown As New List(Of String)
        ' The handler only records each unknown name and leaves the ByRef result untouched.
        AddHandler imp.UnrecognizedPureComponent, Sub(n As String, ByRef r As Boolean) unknown.Add(n)
        imp.ConstructTable()
        imp.ReadData()
        ' Linking row 0 to the pipe's name creates a relief valve named after the pipe with " -
        ' Existing Pipe" appended.
        imp.ChangeSourceAndType(pipe.Name, 1, 0)
        imp.ExtractData()
        imp.Clear()
        Assert.Equal({"Unobtainium"}, unknown)
        Assert.Single(FlarenetApplication.Instance.GetUnitOps().OfType(Of ReliefValve)(), Function(v) v.Name = pipe.Name & " - Existing Pipe")
    End Sub

#End Region

#Region "HYSYS"

    ''' <summary>
    ''' The fluid package defines both components with values carrying their own units. Every HYSYS
    ''' case below includes it, and its 16.04 molecular weight is the one checked after the import.
    ''' </summary>
    Friend Const HysysPackage As String =
        "<FluidPackage name='Basis-1'>" &
        "<Component name='Methane' MolecularWeight='16.04' StdLiquidDensity='300 kg/m3' NormalBoilingPoint='111.7 K' CriticalPressure='4600 kPa' CriticalTemperature='190.6 K' CriticalVolume='0.099 m3/kgmole' COSTALDVolume='0.099 m3/kgmole' Acentricity='0.011' COSTALDAcentricity='0.008' IdealHCoeffs='0 2 0 0 0 0' ViscThetaA='0' ViscThetaB='0' HeatOfCombustion='802600 kJ/kgmole' Class='201'/>" &
        "<Component name='Ethane' MolecularWeight='30.07' StdLiquidDensity='356 kg/m3' NormalBoilingPoint='184.6 K' CriticalPressure='4880 kPa' CriticalTemperature='305.3 K' CriticalVolume='0.146 m3/kgmole' COSTALDVolume='0.146 m3/kgmole' Acentricity='0.099' COSTALDAcentricity='0.1' IdealHCoeffs='0 1.7 0 0 0 0' ViscThetaA='0' ViscThetaB='0' HeatOfCombustion='1428800 kJ/kgmole' Class='202'/>" &
        "</FluidPackage>"

    ''' <summary>
    ''' A HYSYS case with stream S1 on the main flowsheet and S2 on a sub-flowsheet.
    ''' </summary>
    Private Shared Function HysysCase(ByVal s1 As String) As String
        ' S1's attributes are spliced in by each test. S2 sits in the sub-flowsheet TPL1 with the
        ' fixed values that PSV-2 is checked against.
        Return WriteFile(".hsc", "<HysysCase><Flowsheet name='Main'>" & HysysPackage &
            "<MaterialStream name='S1' " & s1 & "/>" &
            "<Flowsheet name='TPL1'><MaterialStream name='S2' MassFlow='2000 kg/h' Pressure='10 bar' Temperature='80 C' ComponentMolarFraction='0.5 0.5'/></Flowsheet>" &
            "</Flowsheet></HysysCase>")
    End Function

    <Fact>
    Public Sub HysysStreamImportIsRefusedWithoutLicence()
        StartWithNewCase()
        ' No licence is granted before this start, so ReadData fails and nothing is buffered.
        Dim imp As New ImportHysysStrm With {.ModelFileName = HysysCase("MassFlow='1000 kg/h'")}
        imp.ConstructTable()
        Assert.False(imp.ReadData())
        Assert.False(imp.HasSourceBufferData())
    End Sub

    <Fact>
    Public Sub HysysStreamImportCreatesThenUpdatesReliefValves()
        ' The first file gives 500 kPa and the second 6 bar. AssertValve expects 5 and 6 bar, so
        ' both unit forms must be converted.
        Dim files = {HysysCase("MassFlow='1000 kg/h' Pressure='500 kPa' Temperature='50 C' ComponentMolarFraction='0.9 0.1'"),
                     HysysCase("MassFlow='1500 kg/h' Pressure='6 bar' Temperature='60 C' ComponentMolarFraction='0.7 0.3'")}
        ImportTwice(Function(i)
                        ' The licence is granted inside make, just before each importer is built,
                        ' so each of the two imports has its own grant.
                        Interop.Hysys.Application.GrantLicenceForNextStart()
                        Return New ImportHysysStrm With {.ModelFileName = files(i)}
                    End Function, "Methane", "Ethane")
        ' The case's components carry the data HYSYS gave, not the database's (16.043).
        Assert.Equal(16.04, FlarenetApplication.Instance.GetComponents().Single(Function(c) c.Name = "Methane").MolWt, 6)
    End Sub

    <Fact>
    Public Sub HysysDepressuringImportCreatesThenUpdatesReliefValves()
        ' Peak values of the utilities come in HYSYS's internal units: C, kPa, kg/s (1000 and 1500 kg/h).
        Dim files = {"0.277777777778", "0.416666666667"}.Select(Function(m, i) WriteFile(".hsc", "<HysysCase><Flowsheet name='Main'>" & HysysPackage & "</Flowsheet>" &
            String.Format("<Utility type='dynamicsdepressuring' name='DDU-1' VapPeakInfoName='t;T;P;x;m;Methane;Ethane' VapPeakInfoValue='0 {0} {1} 0 {2} {3}'/>",
                          {"50", "60"}(i), {"500", "600"}(i), m, {"0.9 0.1", "0.7 0.3"}(i)) &
            "<Utility type='blowdownutility' name='BD-1' TargetComponent='Methane;Ethane' MassFlow='2000 kg/h' Pressure='10 bar' Temperature='80 C' ExtraData='0.5 0.5'/>" &
            "</HysysCase>")).ToArray()
        ImportTwice(Function(i)
                        Interop.Hysys.Application.GrantLicenceForNextStart()
                        Return New ImportHysysDDU With {.ModelFileName = files(i)}
                    End Function, "Methane", "Ethane")
        ' Utilities with an empty peak temperature or two equipment entries are skipped, and the
        ' case keeps its own unit set.
        FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(Common.en_Units.British)
        Interop.Hysys.Application.GrantLicenceForNextStart()
        ' The first utility's peak temperature and the blowdown's two semicolon-separated entries
        ' make the importer skip both.
        Dim imp As New ImportHysysDDU With {.ModelFileName = WriteFile(".hsc", "<HysysCase><Flowsheet name='Main'>" & HysysPackage & "</Flowsheet>" &
            "<Utility type='dynamicsdepressuring' name='DDU-1' VapPeakInfoName='t;T;P;x;m;Methane;Ethane' VapPeakInfoValue='0 -32767 500 0 0.3 0.9 0.1'/>" &
            "<Utility type='blowdownutility' name='BD-1' TargetComponent='Methane;Ethane' MassFlow='2000 kg/h;3000 kg/h' Pressure='10 bar;11 bar' Temperature='80 C;90 C' ExtraData='0.5 0.5'/></HysysCase>")}
        imp.ConstructTable(0)
        imp.ReadData()
        imp.Clear()
        ' Reading in British units must leave the case in British units afterwards.
        Assert.Equal(Common.en_Units.British, FlarenetApplication.Instance.CurrentCase.GetCurrentUnit())
    End Sub

#End Region

#Region "Aspen Plus and Aspen Dynamics"

    ''' <summary>
    ''' {0} is the database name and {1} the CAS number of CH4, which the unknown-component test
    ''' replaces. C2H6 is fixed as ethane.
    ''' </summary>
    Friend Const AspenComponents As String =
        "<Components><Specifications><Input>" &
        "<TYPE><CH4 value='CONV'/><C2H6 value='CONV'/></TYPE>" &
        "<DBNAME><CH4 value='{0}'/><C2H6 value='ETHANE'/></DBNAME>" &
        "<CASN><CH4 value='{1}'/><C2H6 value='74-84-0'/></CASN>" &
        "</Input></Specifications></Components>"

    ''' <summary>
    ''' InvariantCulture keeps a dot as the decimal mark. The component flows are 100*x1 and
    ''' 100*(1-x1) kmol/h out of 100 kmol/h, so x1 = 0.9 gives flows of 90 and 10, which are mole
    ''' fractions 0.9 and 0.1.
    ''' </summary>
    Friend Shared Function AspenStream(ByVal name As String, ByVal m As String, ByVal p As String, ByVal t As String, ByVal x1 As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture,
            "<{0}><Output><TEMP_OUT><MIXED value='{3} C'/></TEMP_OUT><PRES_OUT><MIXED value='{2}'/></PRES_OUT>" &
            "<MASSFLMX><MIXED value='{1} kg/hr'/></MASSFLMX><MOLEFLMX><MIXED value='100 kmol/hr'/></MOLEFLMX>" &
            "<MOLEFLOW><MIXED><CH4 value='{4} kmol/hr'/><C2H6 value='{5} kmol/hr'/></MIXED></MOLEFLOW></Output></{0}>",
            name, m, p, t, 100 * x1, 100 * (1 - x1))
    End Function

    ''' <summary>
    ''' An Aspen Plus case: S1 on the main flowsheet, S2 inside hierarchy block H1.
    ''' </summary>
    Private Shared Function AspenCase(ByVal s1 As String, Optional ByVal ch4 As String = "METHANE", Optional ByVal cas As String = "74-82-8") As String
        ' S2 sits inside the hierarchy block H1 at 1000 kPa, which is checked as 10 bar.
        Return WriteFile(".apw", "<Tree><Data>" & String.Format(AspenComponents, ch4, cas) & "<Streams>" & s1 & "</Streams>" &
            "<Blocks><node name='H1' recordtype='Hierarchy'><Data><Streams>" & AspenStream("S2", "2000", "1000 kPa", "80", 0.5) &
            "</Streams><Blocks/></Data></node></Blocks></Data></Tree>")
    End Function

    <Fact>
    Public Sub AspenPlusStreamImportCreatesThenUpdatesReliefValves()
        Dim files = {AspenCase(AspenStream("S1", "1000", "5 bar", "50", 0.9)), AspenCase(AspenStream("S1", "1500", "6 bar", "60", 0.7))}
        ImportTwice(Function(i) New ImportAspenPlus With {.ModelFileName = files(i)}, "Methane", "Ethane")
    End Sub

    ''' <summary>
    ''' Relief blocks: PRB1 a PSV rated at flow spec, its composition from its inlet stream S1; PRB2 a
    ''' disk whose state is taken at its peak vent flow (the second of three points).
    ''' </summary>
    Private Shared Function AspenPrbCase(ByVal m As String, ByVal p As String, ByVal t As String, ByVal x1 As Double) As String
        ' pts writes a three-point series with 1 at the outer points and 2000 kg/h, 80 C or 10 bar
        ' at point 2. The peak vent flow is therefore point 2, giving PSV-2 2000 kg/h, 10 bar and
        ' 80 C.
        Dim pts As Func(Of String, String, String) = Function(tag, unit) String.Format("<{0}><n name='1' value='1 {1}'/><n name='2' value='{2} {1}'/><n name='3' value='1 {1}'/></{0}>",
                                                                                        tag, unit, If(unit = "C", "80", If(unit = "bar", "10", "2000")))
        ' S1 has flow, pressure and temperature all at 1. Only its composition is used, because
        ' PRB1 takes its state from its own B_TEMP4, B_PRES4 and MAX_MASSFLOW outputs.
        Return WriteFile(".apw", "<Tree><Data>" & String.Format(AspenComponents, "METHANE", "74-82-8") &
            "<Streams>" & AspenStream("S1", "1", "1 bar", "1", x1) & "</Streams><Flowsheeting_Options name='Flowsheeting Options'><Pres-Relief>" &
            "<PRB1><Input><SCENARIO value='FLOW-SPEC'/><DEVICE value='PSV-PSD'/><PSV_THROAT value='50 mm'/><PSV_OUT_DIAM value='150 mm'/><PSV_IN_DIAM value='100 mm'/>" &
            "<STRM_COMP value='STREAM'/><STREAM value='S1'/></Input><Output><B_TEMP4><n value='" & t & " C'/></B_TEMP4><B_PRES4><n value='" & p & "'/></B_PRES4>" &
            "<MAX_MOLEFLOW value='40 kmol/hr'/><MAX_MASSFLOW value='" & m & " kg/hr'/></Output></PRB1>" &
            "<PRB2><Input><SCENARIO value='FIRE'/><DEVICE value='PSD'/><PSD_DIAM value='200 mm'/></Input><Output>" & pts("VENT_FLOW", "kg/hr") & pts("B_TEMP2", "C") & pts("B_PRES2", "bar") &
            "<MOLEFRAC_VLY><n name='1'/><n name='2'><CH4 value='0.5'/><C2H6 value='0.5'/></n><n name='3'/></MOLEFRAC_VLY></Output></PRB2>" &
            "</Pres-Relief></Flowsheeting_Options><Blocks/></Data></Tree>")
    End Function

    <Fact>
    Public Sub AspenPlusReliefBlockImportCreatesThenUpdatesReliefValves()
        ' The second file gives 600 kPa, which must arrive as PSV-1's 6 bar.
        Dim files = {AspenPrbCase("1000", "5 bar", "50", 0.9), AspenPrbCase("1500", "600 kPa", "60", 0.7)}
        ImportTwice(Function(i) New ImportAspenPlus With {.ModelFileName = files(i), .StreamsOrPRBIndex = 1}, "Methane", "Ethane")
        Dim psv = FlarenetApplication.Instance.GetUnitOps().OfType(Of ReliefValve)().Single(Function(v) v.Name = "PSV-1")
        ' The 100 mm inlet diameter becomes the valve's internal diameter, and the 150 mm outlet
        ' becomes its flange diameter.
        Assert.Equal(100, psv.InternalDiameter.Value, 6)
        Assert.Equal(150, psv.FlangeDiameter.Value, 6)
        ' The 50 mm throat gives pi*5^2/4 cm2.
        Assert.Equal(Math.PI * 25 / 4, psv.ValveArea.Value, 6)
    End Sub

    ''' <summary>
    ''' The link sets of text streams, HYSYS depressuring utilities and Aspen Plus relief blocks
    ''' are saved and loaded back into their own buffers; the second row (S2, BD-1, PRB2) is linked.
    ''' </summary>
    <Theory>
    <InlineData("Text")>
    <InlineData("DDU")>
    <InlineData("PRBs")>
    Public Sub ImportLinksAreSavedAndLoaded(ByVal kind As String)
        StartWithNewCase()
        ' The template makes blowdown utilities BD-0 and BD-1 with identical loads, so linked row
        ' 1 is BD-1.
        Dim bd = "<Utility type='blowdownutility' name='BD-{0}' TargetComponent='Methane;Ethane' MassFlow='2000 kg/h' Pressure='10 bar' Temperature='80 C' ExtraData='0.5 0.5'/>"
        Dim f = If(kind = "Text", TextCase("S1" & vbLf & "1000" & vbLf & "50" & vbLf & "5" & vbLf & "0.9" & vbLf & "0.1"),
                If(kind = "PRBs", AspenPrbCase("1000", "5 bar", "50", 0.9), WriteFile(".hsc", "<HysysCase><Flowsheet name='Main'>" & HysysPackage & "</Flowsheet>" & String.Format(bd, 0) & String.Format(bd, 1) & "</HysysCase>")))
        ' An empty file is created to receive the links that CreateXML writes.
        Dim links = WriteFile(".xml", "")
        Dim make As Func(Of ImportSourcesBase) = Function()
                                                     If kind = "Text" Then Return New ImportText With {.ModelFileName = f}
                                                     If kind = "PRBs" Then Return New ImportAspenPlus With {.ModelFileName = f, .StreamsOrPRBIndex = 1}
                                                     Interop.Hysys.Application.GrantLicenceForNextStart()
                                                     Return New ImportHysysDDU With {.ModelFileName = f}
                                                 End Function
        Dim a = make()
        a.ConstructTable()
        a.ReadData()
        ' Row 1 is linked rather than row 0, so PSV-1 must end up with the second row's values of
        ' 2000 kg/h, 10 bar and 80 C.
        a.ChangeSourceAndType("PSV-1", 1, 1)
        a.CreateXML(links, kind)
        a.Clear()
        Dim b = make()
        b.ConstructTable()
        b.ReadData()
        ' A fresh importer reloads the saved link. IsUniqueSource then returns False for PSV-1
        ' because the name is already linked to a row.
        Assert.True(b.AnalyzeXML(links))
        Assert.False(b.IsUniqueSource("PSV-1"))
        b.ExtractData()
        b.Clear()
        AssertValve("PSV-1", 2000, 10, 80, "Methane", 0.5, "Ethane", 0.5)
    End Sub

    <Fact>
    Public Sub AspenPlusUnknownComponentStopsTheImport()
        StartWithNewCase()
        ' Both the database name and the CAS number of CH4 are unknown, so the component cannot be
        ' matched.
        Dim imp As New ImportAspenPlus With {.ModelFileName = AspenCase(AspenStream("S1", "1000", "5 bar", "50", 0.9), "UNOBTAINIUM", "0-00-0")}
        ' The failed import creates no valves and logs an error naming the Aspen component id CH4.
        Assert.False(Import(imp))
        Assert.Empty(FlarenetApplication.Instance.GetUnitOps().OfType(Of ReliefValve)())
        Assert.Contains(FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.ErrorMessages, Function(m) m.Description.Contains("CH4"))
    End Sub

    <Fact>
    Public Sub AspenDynamicsSnapshotImportCreatesThenUpdatesReliefValves()
        ' The properties file carries only the component section that the snapshot import needs.
        Dim props = WriteFile(".aprbkp", "<Tree><Data>" & String.Format(AspenComponents, "METHANE", "74-82-8") & "</Data></Tree>")
        ' stream writes a snapshot entry for a stream path with fractions x and 1-x. Hierarchy
        ' streams are addressed as block.stream, as in H1.S2.
        Dim stream As Func(Of String, String, String, String, Double, String) =
            Function(path, m, p, t, x) String.Format(Globalization.CultureInfo.InvariantCulture,
                "<Stream path='{0}' fm='{1} kg/hr' p='{2}' t='{3} C'><Zn comp='CH4' value='{4}'/><Zn comp='C2H6' value='{5}'/></Stream>", path, m, p, t, x, 1 - x)
        ' The flowsheet holds other values until the chosen snapshot (index 1, the second) is copied in.
        Dim files = {0.9, 0.7}.Select(Function(x, i) WriteFile(".dynf", "<Simulation><FlowSheet>" &
            "<Stream name='S1' type='MaterialStream' fm='1 kg/hr' p='1 bar' t='1 C'><Zn comp='CH4' value='1'/><Zn comp='C2H6' value='0'/></Stream>" &
            "<Block name='H1' type='AM_HTYPE_Hierarchy'><Stream name='S2' type='MaterialStream' fm='1 kg/hr' p='1 bar' t='1 C'/></Block></FlowSheet>" &
            "<Snapshot description='Start' time='0'/>" &
            "<Snapshot description='Peak' time='12.5'>" & stream("S1", {"1000", "1500"}(i), {"5 bar", "600 kPa"}(i), {"50", "60"}(i), x) &
            stream("H1.S2", "2000", "10 bar", "80", 0.5) & "</Snapshot></Simulation>")).ToArray()
        ' SnapShotIndex 1 selects the Peak snapshot, whose S1 and H1.S2 values are the ones
        ' checked.
        ImportTwice(Function(i) New ImportAspenDynamics With {.ModelFileName = files(i), .PropertiesFileName = props, .SnapShotIndex = 1}, "Methane", "Ethane")
        ' Without its properties file the import reads and extracts nothing.
        Dim noProps As New ImportAspenDynamics With {.ModelFileName = files(0)}
        ' Without a properties file both ReadData and ExtractData return False.
        Assert.False(noProps.ReadData())
        Assert.False(noProps.ExtractData())
    End Sub

#End Region

End Class
