' Imports pressure relief device data from a simulator case and maps each simulator device and
' scenario to a device and scenario in the host application. A packed .apwz case can be expanded
' into a temporary folder first. ReadData launches the case and reads the components, the safety
' case and the PSV database. It then reads the per-scenario compositions and walks the flowsheet,
' including nested hierarchy blocks. ExtractData then merges the component list and extracts the
' PSV data. Mapping state and relief data live in a PSVDataProvider that most members forward to,
' and SaveXML and LoadXML save and restore that mapping as XML.
Option Explicit On
Imports System.IO
Imports AspenTech.CompositeDoc
Imports FnetUtilities
Imports Aspentech.AspenPlus.Happ
Imports PropertyInterfaces
Imports System.Collections.ObjectModel
Imports AspenTech.EquipmentAnalysis.Models
Imports FnetEngine
Imports AspenTech.EquipmentAnalysis.Models.Utility
Imports System.Windows
Imports System.Xml.Linq
Imports Xceed.Compression

Public Class ImportAspenPlusPSV
   Inherits ImportAspenPlusBase
   Implements IImportPSV

   ''' <summary>
   ''' Assigned only in the constructor and shared by every forwarding member; holds the PSV maps,
   ''' relief scenarios and devices, and the host-side mapping.
   ''' </summary>
   Private m_PSVDataProvider As PSVDataProvider
   ''' <summary>
   ''' Receives the path of the expanded working file for an .apwz case; reset to empty each time
   ''' ModelFileName is set.
   ''' </summary>
   Private m_ExpandedFileName As String = String.Empty
   ''' <summary>
   ''' Called by LoadXML with each host scenario name read from the file, before that name is added
   ''' to a scenario map.
   ''' </summary>
   Public AddImportSetScenDelegate As AddImportSetScenario


   Public ReadOnly Property PSVMaps As List(Of SimulatorFntPSVMap) Implements IImportPSV.PSVMaps
      Get
         ' This is the provider's own list, not a copy; ReadData clears it.
         Return m_PSVDataProvider.PSVMaps
      End Get
   End Property

   Public Sub New(ByRef addScenAction As AddImportSetScenario)
      m_PSVDataProvider = New PSVDataProvider
      AddImportSetScenDelegate = addScenAction
   End Sub

   ''' <summary>
   ''' The getter returns the expanded path only when the stored name ends in ".apwz" (a
   ''' case-sensitive comparison) and expansion produced a path; otherwise it returns the name as
   ''' set.
   ''' </summary>
   Public Overrides Property ModelFileName() As String Implements IImportPSV.ModelFileName
      Get
         If Path.GetExtension(Me.m_ModelFileName).Equals(".apwz") And Not String.IsNullOrEmpty(m_ExpandedFileName) Then
            Return m_ExpandedFileName
         Else
            Return Me.m_ModelFileName
         End If
      End Get
      Set(ByVal Value As String)
         m_ModelFileName = Value
         m_ExpandedFileName = String.Empty
         If Path.GetExtension(Value).Equals(".apwz") Then
            Dim fullPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "PSVImport")
            ' m_ExpandedFileName is passed to receive the expanded path; if it stays empty, the
            ' getter falls back to the original .apwz name.
            SimulatorCompoundFileProcessor.OpenCompoundFile(Value, m_ExpandedFileName, fullPath)
         End If
      End Set
   End Property

   ''' <summary>
   ''' Rebuilds the columns on every call, and index is ignored. Every column is string-typed, and
   ''' each quantity header shows the current unit on a second line, e.g. mass flow header, CRLF,
   ''' then the unit in brackets. No rows are added here.
   ''' </summary>
   Overrides Function ConstructTable(Optional ByVal index As Integer = 0) As DataTable
      m_BindingTable.Columns.Clear()
      Dim sUnit As String = String.Empty
      m_BindingTable.Columns.Add(FnetResources.ResourcesXaml.Header_SimulatorDevice, GetType(String))
      m_BindingTable.Columns.Add(FnetResources.ResourcesXaml.Header_FlareSource, GetType(String))
      sUnit = XmlUtility.GetUnitString("SmallArea")
      m_BindingTable.Columns.Add(FnetResources.ResourcesXaml.Header_SizingCaseSelectedOrifice & vbCrLf & "(" & sUnit & ")", GetType(String))
      m_BindingTable.Columns.Add(FnetResources.ResourcesXaml.Header_SimulatorContingency, GetType(String))
      sUnit = XmlUtility.GetUnitString("MassFlow")
      m_BindingTable.Columns.Add(FnetResources.ResourcesXaml.Header_op_massflow & vbCrLf & "(" & sUnit & ")", GetType(String))
      sUnit = XmlUtility.GetUnitString("Pressure")
      m_BindingTable.Columns.Add(FnetResources.ResourcesXaml.Header_op_pressure & vbCrLf & "(" & sUnit & ")", GetType(String))
      sUnit = XmlUtility.GetUnitString("Temperature")
      m_BindingTable.Columns.Add(FnetResources.ResourcesXaml.Header_op_temperature & vbCrLf & "(" & sUnit & ")", GetType(String))

      Return m_BindingTable
   End Function
   Public Overrides Function HasSourceBufferData() As Boolean
      Return m_PSVDataProvider.HasSourceBufferData()
   End Function

   ''' <summary>
   ''' Always reports 0, and assigned values are discarded.
   ''' </summary>
   Public Property ComponentDataIndex As Integer
      Get
         Return 0
      End Get
      Set(value As Integer)
         'do nothing for now
      End Set
   End Property

   Public Overrides Function ExtractData() As Boolean Implements IImportPSV.ExtractData
      Dim success As Boolean
      ' The current unit set is saved so the Finally block can restore it even if merging or
      ' extraction throws.
      Dim currentUnit = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit()
      FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(Common.en_Units.Metric)
      Try
      ' If the component merge fails, nothing is extracted and success stays False.
      If MergeAspenCompList() Then
         Dim csn As List(Of String)
         Dim nxCsn As Dictionary(Of Integer, Integer)
         csn = New List(Of String)
         nxCsn = New Dictionary(Of Integer, Integer)
         'Load component names
         For i = 0 To m_Ncomp - 1
            csn.Add(m_CompDictionary(i).IdName)
            nxCsn.Add(i, m_CompDictionary(i).FnetIndex)
         Next

         ' Runs while the case is set to metric units.
         m_PSVDataProvider.ExtractDataFromPSVDatabase()
         success = True
      End If
      Finally
         FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(currentUnit)
      End Try

      Return success
   End Function

   Public Function GetMyFlarenetPsv(fntPsvName As String) As ReliefValve
      Return m_PSVDataProvider.GetMyFlarenetPsv(fntPsvName)
   End Function

   ''' <summary>
   ''' Order matters. Compositions need both the component dictionary from ReadCompData and the PSV
   ''' maps from the provider. The safety case is loaded from ModelFileName, so an .apwz case uses
   ''' its expanded path. Exceptions propagate; otherwise the result is always True.
   ''' </summary>
   Public Overrides Function ReadData() As Boolean

      ' load into background the Aspen Plus case that user selected
      ' we will use much of the ExtractData() in ImportSources as it has already processed much of what we need
      m_PSVDataProvider.PSVMaps.Clear()

      'pull together composition from source and PSV stream (this may be different for PSV streams)

      RaiseProgressEvent(FnetResources.Resources.ImportAspenPlus_LoadingAspenPlusCase)
      Dim sheet As IHNode = LaunchAspenPlus(FnetResources.Resources.ImportAspenPlus_UnableToLoadAspenPlusCase, FnetResources.Resources.ImportAspenPlus_LoadedAspenPlusCase)

      RaiseProgressEvent(FnetResources.Resources.ImportAspenPlus_ReadingComponents)
      ReadCompData(sheet)

      RaiseProgressEvent(FnetResources.Resources.ImportAspenPlus_ReadingSourceData)
      m_PSVDataProvider.LoadSafetyCase(Me.ModelFileName)
      m_PSVDataProvider.ReadPsvDbData()
      ' Must follow ReadCompData and ReadPsvDbData because it reads m_CompDictionary and the
      ' provider's PSVMaps.
      ReadPsvComposition(sheet)

      ' Reset before the recursive walk so stream keys start again at 0.
      m_StreamsDictionary = New Dictionary(Of Integer, ImportSource)()
      m_Nstrm = 0
      ReadFlowsheet(sheet, "Main")

      'a copy for Text list based on binding data
      PopulateSrcTextDataDictionary()

      sheet = Nothing
      Return True
   End Function

   ''' <summary>
   ''' First builds a lookup from simulator component ID to host component name, then fills a
   ''' composition for each mapped scenario. Single quotes are doubled so names such as "N'X" stay
   ''' valid in the DataTable filter. Example: a component with a databank name but no matching row
   ''' is retried by CAS number; if that also fails, its own ID is used as the host name.
   ''' </summary>
   Private Sub ReadPsvComposition(sheet As Object)
      Dim dtComponents = DataServices.ComponentDataService.GetPropertyValueTableForImport()
      'Match Aspen Components ComponentID to Flarenet component NAME
      Dim fntCompList = New Dictionary(Of String, String)()
      If m_CompDictionary.Count > 0 Then
         For Each c As CompTextData In m_CompDictionary.Values.ToList()
            Dim aspenCompId = c.IdName
            Dim fntCompName = String.Empty
            Dim dtRowResultArray() As DataRow = Nothing

            If Not c.DbName Is Nothing Then
               dtRowResultArray = dtComponents.Select(String.Format(System.Globalization.CultureInfo.InvariantCulture, "aspen_name='{0}'", c.DbName.Trim().Replace("'", "''")))
            End If

            ' The CAS search only runs when the name search ran and returned nothing. A component
            ' with no databank name skips CAS and keeps its ID.
            If Not dtRowResultArray Is Nothing AndAlso dtRowResultArray.Count() <= 0 AndAlso Not c.CASN Is Nothing Then
               dtRowResultArray = dtComponents.Select(String.Format(System.Globalization.CultureInfo.InvariantCulture, "CAS='{0}'", c.CASN.Trim().Replace("'", "''")))
            End If

            If Not dtRowResultArray Is Nothing AndAlso dtRowResultArray.Count() > 0 Then
               fntCompName = CStr(dtRowResultArray(0)("componentName"))
            Else
               fntCompName = c.IdName
            End If

            ' Dictionary.Add throws if two components share the same trimmed ID.
            fntCompList.Add(aspenCompId.Trim(), fntCompName.Trim())
         Next
      End If

      'Reading the PSV composition from each individual scenario
      For Each im As SimulatorFntPSVMap In m_PSVDataProvider.PSVMaps
         ' The composition starts from the relief load fluid for the scenario's device
         ' configuration. When that load has no mole fractions and the scenario is not
         ' multi-stream, it is filled from the simulator stream instead.
         For Each isc As SimulatorFntPSVScenarioMap In im.ScenarioMaps
            Dim psvComposition = New PsvComposition()

            Dim sc = DirectCast(m_PSVDataProvider.ReliefScenarioByKey(isc.SimulatorScenarioRow), AspenTech.EquipmentAnalysis.Models.ReliefScenario)
            Dim psv = DirectCast(m_PSVDataProvider.ReliefDeviceByKey(im.SimulatorPSVKey), AspenTech.EquipmentAnalysis.Models.ReliefDevice)
            Dim aspenRecordComponents = sc.ReliefDescription.ReliefLoads(sc.ReliefDeviceConfiguration).Fluid.MoleFractions.Values

            Dim aspenFromStream As Object = Nothing
            Try
               ' Any failure while locating the stream or reading fractions is turned into a
               ' warning naming the device and scenario. The loop then continues with the next
               ' scenario, and this one gets no composition.
               aspenFromStream = GetMyPsvStrm(isc.SimulatorScenarioName, sheet)

               If aspenRecordComponents.Count() = 0 Then
                  If sc.ReliefDescription.EmergencyType.Value <> AspenTech.EquipmentAnalysis.Infrastructure.EmergScenarioType.MultiStream Then
                     psvComposition.TryGetMoleFractionFromAplusStrm(aspenFromStream, aspenRecordComponents)
                  End If
               End If
            Catch ex As Exception
               aspenFromStream = Nothing
               Dim vArray(2) As String
               vArray(0) = im.SimulatorPSVName
               vArray(1) = isc.SimulatorScenarioName

               Dim vMsg As String = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                  FnetResources.ResourcesMessage.Message_Inconsistent_SafetyData_Aplus, vArray)
               Dim nErr As ErrorMessage = New ErrorMessage(en_ErrorType.Warning, vMsg, Nothing, "")

               ' The warning is dropped when there is no current case.
               If FlarenetApplication.Instance.CurrentCase IsNot Nothing Then
                  FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(nErr)
               End If

            End Try

            ' Composition is replaced only when a stream was found and LoadAspenReferenceStream
            ' reports success; otherwise isc keeps its previous value.
            If Not aspenFromStream Is Nothing Then
               If (psvComposition.LoadAspenReferenceStream(aspenFromStream, im.SimulatorPSVName, fntCompList, aspenRecordComponents)) Then
                  isc.Composition = psvComposition
               End If
            End If

         Next
      Next
   End Sub

   ''' <summary>
   ''' Recursive walk that adds every stream that loads to m_StreamsDictionary, then descends into
   ''' hierarchy blocks with the sheet name extended, e.g. "Main" to "Main.B1" to "Main.B1.B2". On
   ''' Error Resume Next makes any failing late-bound call fall through to the next statement
   ''' instead of aborting the walk.
   ''' </summary>
   Private Sub ReadFlowsheet(ByVal sheet As Object, ByVal sheetName As String)
      On Error Resume Next

      'get the stream information to use throughout the rest of
      Dim streams As Object
      Dim isource As ImportSource
      Dim obj As Object
      Dim data As Object

      If sheet.Elements("Streams") IsNot Nothing Then
         streams = sheet.Elements("Streams").Elements()
         If Not streams Is Nothing Then
            Dim fntSheetName As String

            For Each obj In streams
               isource = New ImportSource

               ' The counter advances only on a successful load, so keys stay contiguous from 0.
               If isource.LoadAspenStream(obj, sheetName) Then
                  m_StreamsDictionary.Add(m_Nstrm, isource)
                  m_Nstrm += 1
               End If

            Next

            streams = sheet.Elements("Blocks").Elements()
            For Each obj In streams
               ' Only blocks whose attribute value reads "Hierarchy" have their own Data sheet to
               ' recurse into.
               If obj.AttributeValue(CType(6, Aspentech.AspenPlus.Happ.HAPAttributeNumber)).Trim() = "Hierarchy" Then
                  fntSheetName = sheetName & "." & obj.Name
                  data = obj.Elements("Data")
                  ReadFlowsheet(data, fntSheetName)
               End If
            Next
         End If
      End If

      streams = Nothing
      obj = Nothing
      data = Nothing
      isource = Nothing

   End Sub

   Public Overrides Sub Clear() Implements IImportPSV.Clear
      MyBase.Clear()
      m_PSVDataProvider.Clear()
   End Sub

   Public Sub ClearTemporaryFiles() Implements IImportPSV.ClearTemporaryFiles
      SimulatorCompoundFileProcessor.DelTempCompoundDir()
   End Sub

   Public Sub ClearMyAddedFntPSVs() Implements IImportPSV.ClearMyAddedFntPSVs
      m_PSVDataProvider.ClearMyAddedFntPSVs()
   End Sub

   ''' <summary>
   ''' Finds the sheet that owns the scenario, which may be nested, then returns the stream named by
   ''' the scenario input from that same sheet. Returns Nothing when no stream ID is found. If no
   ''' sheet owns the scenario, the next call throws, and ReadPsvComposition reports that as a
   ''' warning.
   ''' </summary>
   Private Function GetMyPsvStrm(ByVal scenName As String, ByVal sheet As Object) As Object
      Dim iStrm As Object = Nothing

      Dim DataSheet = GetMyDataSheet(scenName.Trim, sheet)
      Dim scenarioSheet = DataSheet.Elements("PSVScenario").Elements(scenName.Trim)
      Dim STRMID_Buffer As String = String.Empty
      If Not scenarioSheet Is Nothing Then
         Dim Overridestream = scenarioSheet.Elements("Input").Elements("OVRIDESTREAM")
         If Not Overridestream Is Nothing Then
            Dim STRMID_Element As Object
            ' e.g. OVRIDESTREAM 0 selects STREAMID, and any other number selects REFSTREAMID; a
            ' non-numeric value makes CInt throw.
            If CInt(Overridestream.Value) = 0 Then
               STRMID_Element = scenarioSheet.Elements("Input").Elements("STREAMID")
            Else
               STRMID_Element = scenarioSheet.Elements("Input").Elements("REFSTREAMID")
            End If
            If Not STRMID_Element Is Nothing Then STRMID_Buffer = STRMID_Element.Value
         End If
      End If
      If Not String.IsNullOrEmpty(STRMID_Buffer) Then
         iStrm = DataSheet.Elements("Streams").Elements(STRMID_Buffer.Trim())
      End If

      Return iStrm
   End Function

   ''' <summary>
   ''' Treats the given sheet as the owner when looking up the scenario succeeds. Only a thrown
   ''' lookup triggers the depth-first search through hierarchy blocks, where the first nested match
   ''' wins. Returns Nothing when no sheet matches.
   ''' </summary>
   Private Function GetMyDataSheet(scenName As String, sheet As Object) As Object
      Dim iStrm As Object = Nothing
      Try
         If sheet.Elements("PSVScenario").Elements(scenName.Trim()) IsNot Nothing Then
            iStrm = sheet
         End If
      Catch ex As Exception
         For Each blockNode In sheet.Elements("Blocks").Elements()
            If (Not blockNode.AttributeValue(CType(6, Aspentech.AspenPlus.Happ.HAPAttributeNumber)).Trim().Equals("Hierarchy")) Then Continue For
            Dim blockData As Object = blockNode.Elements("Data")
            Dim subSheet As Object = GetMyDataSheet(scenName, blockData)
            If Not subSheet Is Nothing Then
               iStrm = subSheet
               Exit For
            End If
         Next
      End Try

      Return iStrm
   End Function
   ''' <summary>
   ''' Writes only devices that have a host mapping. Each scenario map gets one Scenario element per
   ''' application scenario it is mapped to. The simulator scenario goes in the HysContingency
   ''' attribute, which LoadXML reads back. Returns NoData when there are no maps and Failure on any
   ''' exception.
   ''' </summary>
   Public Function SaveXML(ByVal strFileName As String) As XMLStatus Implements IImportPSV.SaveXML
      Try
         If m_PSVDataProvider.PSVMaps.Count <= 0 Then Return XMLStatus.NoData
         Dim xDoc As XDocument = New XDocument(New XDeclaration("1.0", "utf-8", "yes"))
         'XML root
         Dim xRoot As XElement = New XElement("Flarenet_PsvImport_Set",
                                              New Object() {New XAttribute("Created", Date.Today.ToShortDateString()),
                                                New XAttribute("Flarenet_PsvImport_Simulator", "Aspen Plus")})
         xDoc.Add(xRoot)
         '0. PSVs part
         Dim xPsvs As XElement = New XElement("PSVs")
         xRoot.Add(xPsvs)

         'loop all PSV items showing the binding
         For Each mp As SimulatorFntPSVMap In m_PSVDataProvider.PSVMaps
            If mp.HasFntPSVMapping Then
               Dim xPsv As XElement = New XElement("PSV")
               xPsvs.Add(xPsv)
               xPsv.SetAttributeValue("Name", mp.SimulatorPSVName)
               xPsv.SetAttributeValue("Source", mp.FntPsvName)
               'scenario items
               For Each scmp As SimulatorFntPSVScenarioMap In mp.ScenarioMaps
                  For Each s In FlarenetApplication.Instance.GetScenarios()
                     If scmp.HasFntScenarioMapping(s.Name) Then
                        Dim xScenr As XElement = New XElement("Scenario")
                        xPsv.Add(xScenr)
                        xScenr.SetAttributeValue("HysContingency", scmp.SimulatorScenarioName)
                        xScenr.SetAttributeValue("FntScenario", s.Name)
                     End If
                  Next
               Next
            End If
         Next

         'save doc
         Dim stream As New FileStream(strFileName, FileMode.Create, System.IO.FileAccess.Write, FileShare.None)
         Using sw As New StreamWriter(stream, System.Text.Encoding.UTF8)
            xDoc.Save(sw)
         End Using
         stream.Close()
         Return XMLStatus.Success
      Catch ex As Exception
         Return XMLStatus.Failure
      End Try

   End Function

   ''' <summary>
   ''' Host mappings are cleared as soon as the file parses, so a file without the expected root
   ''' still clears them before returning NoData. Entries naming a simulator PSV or scenario absent
   ''' from the current maps are skipped. A missing PSVs element or attribute throws and returns
   ''' Failure, keeping the mappings applied up to that point.
   ''' </summary>
   Public Function LoadXML(ByVal strFileName As String) As XMLStatus Implements IImportPSV.LoadXML
      Try
         Dim xRoot As XElement = XDocument.Load(System.IO.Path.GetFullPath(strFileName)).Element("Flarenet_PsvImport_Set")
         ClearFntMapping()
         If Not xRoot Is Nothing Then

            'do the bindings to source names
            Dim xPsvs As XElement = xRoot.Element("PSVs")
            If xPsvs.Elements().Count <= 0 Then
               Return XMLStatus.NoData
            End If

            For Each pv As XElement In xPsvs.Elements()
               If Not pv Is Nothing Then
                  Dim PsvName As String = pv.Attribute("Name").Value()
                  Dim FntPsvName As String = pv.Attribute("Source").Value()
                  Dim sMap As SimulatorFntPSVMap = GetPSVMap(PsvName)
                  If Not sMap Is Nothing Then
                     ' Makes sure the host PSV exists before the map refers to it by name.
                     AddPSVIfRequired(FntPsvName)
                     sMap.FntPsvName = FntPsvName
                     For Each sc As XElement In pv.Elements()
                        If Not sc Is Nothing Then
                           Dim aspenScenName As String = sc.Attribute("HysContingency").Value()
                           Dim fntScenName As String = sc.Attribute("FntScenario").Value()
                           Dim scMap As SimulatorFntPSVScenarioMap = sMap.GetPSVScenarioMap(aspenScenName)

                           If Not scMap Is Nothing Then
                              ' The delegate runs before the scenario name is added to the map.
                              AddImportSetScenDelegate(fntScenName)
                              scMap.AddFntScenarioName(fntScenName)
                           End If
                        End If
                     Next
                  End If
               End If
            Next
         Else
            Return XMLStatus.NoData
         End If

         Return XMLStatus.Success
      Catch ex As Exception
         Return XMLStatus.Failure
      End Try
   End Function

   Public Sub AddPSVIfRequired(FntPsvName As String, Optional ByRef Psv As ReliefValve = Nothing)
      m_PSVDataProvider.AddPSVIfRequired(FntPsvName, Psv)
   End Sub

   Public Overrides Sub ChangeSourceAndType(strSource As String, iType As Integer, i As Integer)
      'Do nothing here. No need for Aspen Plus into single scenario
   End Sub

   Public Overrides Function IsUniqueSource(strSource As String) As Boolean

   End Function

   ''' <summary>
   ''' Keys are the trimmed names of all relief valves in the application; two valves with the same
   ''' trimmed name make Add throw.
   ''' </summary>
   Public Overrides Function GetAllSourceNames() As Dictionary(Of String, Integer) Implements IImportPSV.GetAllSourceNames
      Dim nameList As New Dictionary(Of String, Integer)()
      For Each item As ReliefValve In FlarenetApplication.Instance().GetUnitOps().OfType(Of ReliefValve)()
         'Value of nameList is a dummy here just because nameList needs to keep a similar signature as other child class
         nameList.Add(item.Name.Trim(), 1)
      Next

      Return nameList
   End Function

   Protected Overrides Sub PopulateTable()

      'Do nothing here. The population of fntPsv row was already performed inside ReadData

   End Sub


   Public Sub UpdateBinding(fntScenName As String) Implements IImportPSV.UpdateBinding
      ' Passes the table built by ConstructTable to the provider together with the chosen host
      ' scenario.
      m_PSVDataProvider.UpdateBinding(fntScenName, m_BindingTable)
   End Sub

   Public Function HasFntMapping() As Boolean
      Return m_PSVDataProvider.HasFntMapping
   End Function

   Public Sub ClearFntMapping()
      m_PSVDataProvider.ClearFntMapping()
   End Sub

   Public Function GetPSVMap(simPsvName As String) As SimulatorFntPSVMap Implements IImportPSV.GetPSVMap
      Return m_PSVDataProvider.GetPSVMap(simPsvName)
   End Function

   Public Sub SetPSVMap(simPsvName As String, simScenName As String, fntPsvName As String, fntScenName As String) Implements IImportPSV.SetPSVMap
      m_PSVDataProvider.SetPSVMap(simPsvName, simScenName, fntPsvName, fntScenName)
   End Sub


   ''' <summary>
   ''' Looks up a map by the simulator device key rather than its name; visible only within this
   ''' assembly.
   ''' </summary>
   Friend Function GetPSVMapByKey(simPsvKey As Guid) As SimulatorFntPSVMap
      Return m_PSVDataProvider.GetPSVMapByKey(simPsvKey)
   End Function

   Public Property ScenarioMappingRuleList() As ObservableCollection(Of IScenarioMappingRule) Implements IImportPSV.ScenarioMappingRuleList
      Get
         Return m_PSVDataProvider.ScenarioMappingRuleList
      End Get
      Set(ByVal Value As System.Collections.ObjectModel.ObservableCollection(Of IScenarioMappingRule))
         m_PSVDataProvider.ScenarioMappingRuleList = Value
      End Set
   End Property

   Public Sub SetAutoScenarioMaps(simPsvName As String, simScenName As String, fntScenName As String) Implements IImportPSV.SetAutoScenarioMaps
      ' Forwards the automatic scenario pairing for one device and scenario to the provider.
      m_PSVDataProvider.SetAutoScenarioMaps(simPsvName, simScenName, fntScenName)
   End Sub

End Class
