Imports System.IO
Imports System.IO.Compression
Imports Xunit
Imports FlarenetFramework

''' <summary>
''' Relief valves and their scenario loads imported from a simulator's safety analysis. The
''' safety-analysis database (case.mdb beside the case file) and the simulator case are written by the
''' test in the plain forms their stand-ins read (see stubs/EquipmentAnalysis and the simulator stubs).
''' </summary>
Public Class PsvImportTests

#Region "Helpers"

    ''' <summary>
    ''' V-100 protected by PSV A (a K orifice, balanced, with inlet and outlet pipes) and PSV B (5 cm2,
    ''' not a standard size); scenarios Fire (the sizing case, with its own fractions), Blocked Outlet
    ''' and Power Failure (fractions from the reference stream). B relieves half of A.
    ''' </summary>
    Private Shared Function SafetyDb() As String
        Dim scen As Func(Of String, String, Integer, String, String) = Function(name, type, i, x) String.Format(
            "<Scenario name='{0}' type='{1}' method='API_520' reliefPressure='{2} bar' reliefTemperature='{3} C' moleFractions='{4}'>" &
            "<Load device='A' key='{5}' massFlow='{6} kg/h' backpressure='1.5 bar' selectedCapacity='25000 kg/h' backpressureLimit='3 bar' Kd='0.975' Kw='0.9'/>" &
            "<Load device='B' key='{5}' massFlow='{7} kg/h'/></Scenario>", name, type, 11 + i, 100 + 50 * i, x, 301 + i, 10000 * i, 5000 * i)
        Return "<SafetyAnalysis><Requirement name='V-100' key='101' sizingScenario='Fire'>" &
            "<PSV tag='A' setPressure='10 bar' type='1' orificeArea='11.858 cm2'><InletPipe length='2 m' roughness='0.05 mm'/><OutletPipe length='5 m'/></PSV>" &
            "<PSV tag='B' setPressure='10.5 bar' orificeArea='5 cm2'/><Device tag='RD' setPressure='12 bar'/>" &
            scen("Fire", "FireOnWettedArea", 1, "0.8 0.2") & scen("Blocked Outlet", "3", 2, "") & scen("Power Failure", "4", 3, "") &
            "</Requirement></SafetyAnalysis>"
    End Function

    ''' <summary>
    ''' A HYSYS compound file (case.hsc, case.mdb) whose safety analysis names refStream as the
    ''' reference stream of every scenario of V-100.
    ''' </summary>
    Private Shared Function HysysCompound(ByVal refStream As String) As String
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Dim zip As String = Path.Combine(dir, "case.hscz")
        Using z = ZipFile.Open(zip, ZipArchiveMode.Create)
            Using w As New StreamWriter(z.CreateEntry("case.hsc").Open())
                w.Write("<HysysCase><Flowsheet name='Main'>" & SourceImportTests.HysysPackage &
                        "<MaterialStream name='S1' ComponentMolarFraction='0.9 0.1'/></Flowsheet><SafetyAnalysisManager><PSV name='V-100' DatabaseKey='101'>" &
                        String.Join("", {301, 302, 303}.Select(Function(k) String.Format("<EmergencyScenario name='E{0}' DatabaseKey='{0}' ReferenceStream='{1}'/>", k, refStream))) &
                        "</PSV></SafetyAnalysisManager></HysysCase>")
            End Using
            Using w As New StreamWriter(z.CreateEntry("case.mdb").Open())
                w.Write(SafetyDb())
            End Using
        End Using
        Return zip
    End Function

    Private Shared Function ReadHysys(ByVal file As String, ByVal added As List(Of String)) As ImportHysysPSV
        Interop.Hysys.Application.GrantLicenceForNextStart()
        Dim imp As New ImportHysysPSV(Sub(n) added.Add(n)) With {.ModelFileName = file}
        imp.ConstructTable()
        Assert.True(imp.ReadData())
        Return imp
    End Function

    ''' <summary>
    ''' A valve's source data in a scenario: mass flow (kg/h), inlet pressure (bar), inlet temperature
    ''' (C) and the Methane fraction.
    ''' </summary>
    Private Shared Sub AssertLoad(ByVal scen As Scenario, ByVal valve As String, ByVal m As Double, ByVal p As Double, ByVal t As Double, ByVal x As Double)
        Dim app = FlarenetApplication.Instance
        Dim d = scen.SourceData.Single(Function(s) s.SourceName = valve)
        Assert.Equal({m, p, t}, {d.MassFlow.Value, d.InletPressure.Value, d.InletTemp.Value})
        Assert.Equal(x, d.Composition(app.GetComponents().FindIndex(Function(c) c.Name = "Methane")), 6)
    End Sub

#End Region

    <Fact>
    Public Sub HysysSafetyAnalysisImportsReliefValvesAndScenarioLoads()
        Dim app = StartWithNewCase()
        Dim fire = app.GetCurrentScenario()
        Dim blocked = app.CreateNewScenario()
        Dim file = HysysCompound("S1")
        Dim added As New List(Of String)
        Dim imp = ReadHysys(file, added)
        ' Only the PSVs are offered, named after their requirement and tag; the sizing case gives the area.
        Assert.Equal({"V-100 A", "V-100 B"}, imp.PSVMaps.Select(Function(p) p.SimulatorPSVName))
        Assert.Equal(11.858, imp.GetPSVMap("V-100 A").SizingCaseValveArea, 6)
        ' The binding table shows a device mapped to nothing with its orifice area, no flare source
        ' and no contingency.
        Dim table = imp.ConstructTable()
        imp.UpdateBinding(fire.Name)
        Assert.Equal({"V-100 B", "", "5", "", "", "", ""}, table.Rows(1).ItemArray)
        For Each psv In {"A", "B"}
            imp.SetPSVMap("V-100 " & psv, "Fire", "PSV-" & psv, fire.Name)
            imp.SetPSVMap("V-100 " & psv, "Blocked Outlet", "PSV-" & psv, blocked.Name)
        Next
        Assert.True(imp.ExtractData())
        Dim a = app.GetUnitOps().OfType(Of ReliefValve)().Single(Function(v) v.Name = "PSV-A")
        Dim b = app.GetUnitOps().OfType(Of ReliefValve)().Single(Function(v) v.Name = "PSV-B")
        Assert.Equal({10.0, 10.5}, {a.MAWP.Value, b.MAWP.Value})
        Assert.Equal({Common.en_OrificeCode.api_K, Common.en_OrificeCode.NotDefined}, {a.OrificeType, b.OrificeType})
        Assert.Equal(1.838 * 0.00064516, a.ValveArea.InternalValue, 9)
        Assert.Equal(0.0005, b.ValveArea.InternalValue, 9)
        Assert.Equal(Common.en_ValveType.Balanced, a.ValveType)
        Assert.Equal(2.0, a.Length.Value)
        ' Fire takes its own fractions, Blocked Outlet those of its reference stream.
        AssertLoad(fire, "PSV-A", 10000, 12, 150, 0.8)
        AssertLoad(fire, "PSV-B", 5000, 12, 150, 0.8)
        AssertLoad(blocked, "PSV-A", 20000, 13, 200, 0.9)
        AssertLoad(blocked, "PSV-B", 10000, 13, 200, 0.9)
        Dim fa = fire.SourceData.Single(Function(s) s.SourceName = "PSV-A")
        Assert.Equal({Common.en_Contingency.Fire, Common.en_Contingency.Operating}, {fa.Contingency, blocked.SourceData.Single(Function(s) s.SourceName = "PSV-A").Contingency})
        Assert.Equal({25000, 1.5, 3, 0.9}, {fa.RatedFlow.Value, fa.BackPressure.Value, fa.PresAllow.Value, fa.Kb})

        ' The mapping is saved and loaded into a new import of the same file.
        Dim mapFile = Path.GetTempFileName()
        Assert.Equal(XMLStatus.Success, imp.SaveXML(mapFile))
        imp.Clear()
        imp.ClearTemporaryFiles()
        Dim again = ReadHysys(file, added)
        Assert.Equal(XMLStatus.Success, again.LoadXML(mapFile))
        Assert.Equal({fire.Name, blocked.Name, fire.Name, blocked.Name}, added)
        Assert.Equal("PSV-B", again.GetPSVMap("V-100 B").FntPsvName)
        Assert.True(again.GetPSVMap("V-100 B").GetPSVScenarioMap("Blocked Outlet").HasFntScenarioMapping(blocked.Name))

        table = again.ConstructTable()
        again.UpdateBinding(blocked.Name)
        Assert.Equal({"V-100 A", "PSV-A", "11.858", "Blocked Outlet"}, table.Rows(0).ItemArray.Take(4))
        again.Clear()
        again.ClearTemporaryFiles()
    End Sub

    ''' <summary>
    ''' Aspen Plus keeps the reference stream of a scenario on its PSVScenario sheet; Fire and Power
    ''' Failure have one, and Power Failure takes its fractions from it. The case is a plain .apw with
    ''' the safety analysis beside it.
    ''' </summary>
    <Fact>
    Public Sub AspenPlusSafetyAnalysisImportsReliefValves()
        Dim app = StartWithNewCase()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        File.WriteAllText(Path.Combine(dir, "case.mdb"), SafetyDb())
        File.WriteAllText(Path.Combine(dir, "case.apw"), "<Tree><Data>" & String.Format(SourceImportTests.AspenComponents, "METHANE", "74-82-8") &
            "<Streams>" & SourceImportTests.AspenStream("S1", "1", "1 bar", "1", 0.5) & SourceImportTests.AspenStream("S2", "1", "1 bar", "1", 0.6) & "</Streams>" &
            "<PSVScenario><node name='Fire'><Input><OVRIDESTREAM value='0'/><STREAMID value='S1'/></Input></node>" &
            "<node name='Power Failure'><Input><OVRIDESTREAM value='1'/><REFSTREAMID value='S2'/></Input></node></PSVScenario><Blocks/></Data></Tree>")
        Dim imp As New ImportAspenPlusPSV(Sub(n) Return) With {.ModelFileName = Path.Combine(dir, "case.apw")}
        imp.ConstructTable()
        Assert.True(imp.ReadData())
        Dim warning = String.Format(FnetResources.ResourcesMessage.Message_Inconsistent_SafetyData_Aplus, "V-100 A", "Blocked Outlet")
        Assert.Contains(app.CurrentCase.ErrorMessageManager.ErrorMessages, Function(m) m.Description = warning)
        Dim power = app.CreateNewScenario()
        imp.SetPSVMap("V-100 A", "Fire", "PSV-A", app.GetCurrentScenario().Name)
        imp.SetPSVMap("V-100 A", "Power Failure", "PSV-A", power.Name)
        Assert.True(imp.ExtractData())
        AssertLoad(app.GetCurrentScenario(), "PSV-A", 10000, 12, 150, 0.8)
        Dim pf = power.SourceData.Single(Function(s) s.SourceName = "PSV-A")
        Assert.Equal({0.6, 0.4}, pf.Composition.FractionArray.Select(Function(f) Math.Round(f, 6)))
        Assert.Equal(10.0, app.GetUnitOps().OfType(Of ReliefValve)().Single().MAWP.Value)
    End Sub

    <Fact>
    Public Sub PsvImportErrorPaths()
        Dim app = StartWithNewCase()
        ' Without a HYSYS licence nothing is read; with no maps SaveXML writes nothing.
        Dim file = HysysCompound("Missing")
        Dim imp As New ImportHysysPSV(Sub(n) Return) With {.ModelFileName = file}
        Assert.False(imp.ReadData())
        Dim mapFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Assert.Equal(XMLStatus.NoData, imp.SaveXML(mapFile))
        Assert.False(IO.File.Exists(mapFile))
        ' A reference stream that cannot be read is reported for the device and scenario.
        Dim added As New List(Of String)
        imp = ReadHysys(file, added)
        Dim warning = String.Format(FnetResources.ResourcesMessage.Message_Inconsistent_SafetyData_Hysys, "V-100 B", "Power Failure")
        Assert.Contains(app.CurrentCase.ErrorMessageManager.ErrorMessages, Function(m) m.Description = warning)
        ' A saved mapping's unknown device and contingency are skipped; a flare source named like a
        ' pipe becomes a new valve beside it, which ClearMyAddedFntPSVs removes again.
        Dim pipe = app.CreateNewUnitOperationObject(Nothing, GetType(Pipe))
        IO.File.WriteAllText(mapFile, String.Format("<Flarenet_PsvImport_Set><PSVs><PSV Name='V-999' Source='PSV-9'/><PSV Name='V-100 A' Source='{0}'>" &
            "<Scenario HysContingency='Nope' FntScenario='{1}'/></PSV></PSVs></Flarenet_PsvImport_Set>", pipe.Name, app.GetCurrentScenario().Name))
        Assert.Equal(XMLStatus.Success, imp.LoadXML(mapFile))
        Assert.Empty(added)
        Assert.Equal({pipe.Name & " Existing Pipe"}, app.GetUnitOps().OfType(Of ReliefValve)().Select(Function(v) v.Name))
        imp.ClearMyAddedFntPSVs()
        Assert.Empty(app.GetUnitOps().OfType(Of ReliefValve)())
        imp.Clear()
        imp.ClearTemporaryFiles()
    End Sub

End Class
