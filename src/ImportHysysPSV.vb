' Imports a simulator case's pressure-safety-valve data and lets the caller map each simulator
' valve and its contingencies to relief valves and scenarios in the current case. Most members
' hand straight off to a single PSVDataProvider, which holds the valve maps and the
' safety-analysis data. ReadData has to run first: it starts the simulator, loads the safety data
' and reads the fluid packages, and it attaches reference-stream compositions to each scenario
' map. ExtractData then pulls compound and database data with the case switched to Metric. SaveXML
' and LoadXML store the user's mappings in a small XML file and restore them.
Imports AspenTech.EquipmentAnalysis.Models
Imports FlarenetApplication
Imports FnetResources
Imports Common

Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq


Imports System.Collections.ObjectModel
Public Class ImportHysysPSV
    Inherits ImportHysysBase
    Implements IImportPSV

#Region "Member variables"

    ''' <summary>
    ''' Shared by nearly every member below, so the valve maps built by ReadData are the same ones
    ''' that SaveXML, LoadXML and the mapping methods read and change.
    ''' </summary>
    Dim m_PSVDataProvider As PSVDataProvider
    ''' <summary>
    ''' If the real filename is a hscz file then this holds the path to 
    ''' the expanded file
    ''' </summary>
    ''' <remarks></remarks>
    Private m_ExpandedFileName As String = String.Empty

    ''' <summary>
    ''' LoadXML calls this once for each scenario mapping it restores, before it adds that scenario
    ''' name to the scenario map.
    ''' </summary>
    Public AddImportSetScenDelegate As FlarenetFramework.AddImportSetScenario
#End Region

#Region "Constructor and Destructor"
    ''' <summary>
    ''' The delegate is stored as given and is not checked for Nothing, so LoadXML will fail on its
    ''' first restored scenario if none was supplied.
    ''' </summary>
    Public Sub New(ByRef addScenAction As AddImportSetScenario)
        MyBase.New()
        m_PSVDataProvider = New PSVDataProvider()
        AddImportSetScenDelegate = addScenAction
    End Sub
#End Region


#Region "Public Properties"


    Public ReadOnly Property PSVMaps() As List(Of SimulatorFntPSVMap) Implements IImportPSV.PSVMaps
        Get
            Return m_PSVDataProvider.PSVMaps
        End Get

    End Property

    ''' <summary>
    ''' If a hscz file then the filename is an expanded file name.  Actual filename
    ''' is saved in m_ModelFilename
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property ModelFileName() As String Implements IImportPSV.ModelFileName

        Get

            If String.IsNullOrEmpty(m_ModelFileName) Then
                Return String.Empty

            Else

                ' The extension test is case-sensitive, so ".HSCZ" is not treated as a compound
                ' file. The expanded path is returned only if expansion left one in
                ' m_ExpandedFileName. Otherwise the original name comes back.
                If (Path.GetExtension(m_ModelFileName).Equals(".hscz")) And Not String.IsNullOrEmpty(m_ExpandedFileName) Then
                    Return m_ExpandedFileName
                Else
                    Return m_ModelFileName
                End If
            End If

        End Get


        Set(ByVal value As String)

            ' A null or empty value is ignored, so the previous name and the previous expanded
            ' path both stay in place.
            If Not String.IsNullOrEmpty(value) Then

                m_ModelFileName = value
                ' The old expanded path is cleared first, so a new non-compound file can never
                ' resolve to an earlier expansion.
                m_ExpandedFileName = String.Empty

                If (Path.GetExtension(value).Equals(".hscz")) Then
                    ' The compound file is unpacked under a "PSVImport" folder in the user's temp
                    ' directory. ClearTemporaryFiles asks the same processor to delete its temp
                    ' compound directory.
                    Dim tempDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "PSVImport")
                    SimulatorCompoundFileProcessor.OpenCompoundFile(value, m_ExpandedFileName, tempDir)
                End If
            End If

        End Set

    End Property

#End Region

#Region " Binding Table related Functions"
    ''' <summary>
    ''' construct binding table
    ''' </summary>
    ''' <param name="index"></param>
    ''' <remarks></remarks>
    Public Overrides Function ConstructTable(Optional ByVal index As Integer = 0) As DataTable

        ' Only the columns are rebuilt, and the index argument is not used. The result is seven
        ' string columns. Four of them show a unit label from XmlUtility on a second header line
        ' in parentheses: orifice area, mass flow, pressure and temperature.
        m_BindingTable.Columns.Clear()

        Dim unitLabel As String = String.Empty

        m_BindingTable.Columns.Add(ResourcesXaml.Header_SimulatorDevice, GetType(String))
        m_BindingTable.Columns.Add(ResourcesXaml.Header_FlareSource, GetType(String))
        unitLabel = XmlUtility.GetUnitString("SmallArea")
        m_BindingTable.Columns.Add(ResourcesXaml.Header_SizingCaseSelectedOrifice + ControlChars.NewLine + "(" & unitLabel & ")", GetType(String))
        m_BindingTable.Columns.Add(ResourcesXaml.Header_SimulatorContingency, GetType(String))

        unitLabel = XmlUtility.GetUnitString("MassFlow")
        m_BindingTable.Columns.Add(ResourcesXaml.Header_op_massflow + ControlChars.NewLine + "(" & unitLabel & ")", GetType(String))
        unitLabel = XmlUtility.GetUnitString("Pressure")
        m_BindingTable.Columns.Add(ResourcesXaml.Header_op_pressure + ControlChars.NewLine + "(" & unitLabel & ")", GetType(String))
        unitLabel = XmlUtility.GetUnitString("Temperature")
        m_BindingTable.Columns.Add(ResourcesXaml.Header_op_temperature + ControlChars.NewLine + "(" & unitLabel & ")", GetType(String))

        Return m_BindingTable

    End Function



    Public Overrides Function HasSourceBufferData() As Boolean

        Return m_PSVDataProvider.HasSourceBufferData

    End Function

#End Region

#Region " Find source PSV from Hysys database"

    Public Overrides Property ComponentDataIndex() As Integer
        Get
            Return MyBase.ComponentDataIndex
        End Get
        Set(ByVal value As Integer)
            MyBase.ComponentDataIndex = value

        End Set
    End Property

    Public Overrides Function ExtractData() As Boolean Implements IImportPSV.ExtractData

        ' extract the comps for the components (used in the stream compositions).
        Dim compList As New List(Of String)
        ' Both collections start empty and are filled by ExtractCompData. They are not used after
        ' that call.
        Dim compIndxList As New Dictionary(Of Integer, Integer)
        ' The case's unit set is saved and switched to Metric so extraction reads metric
        ' values. It is put back when extraction ends, whether or not it succeeds.
        Dim getCurrentUnits As Common.en_Units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit()
        ' The unit switch happens before the Try, so the Finally always restores the unit captured
        ' here. Any exception still reaches the caller, and the method returns True only when
        ' nothing was thrown.
        FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(Common.en_Units.Metric)

        Try
            '' Extract Compound data
            ExtractCompData(compList, compIndxList)

            m_PSVDataProvider.ExtractDataFromPSVDatabase()
        Finally
            FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(getCurrentUnits)
        End Try
        Return True
    End Function

#End Region

#Region "Read Hysys data"

    ''' <summary>
    ''' Read data from hysys and try to get the mapped PSV
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMyFlarenetPsv(ByVal fntPsvName As String) As ReliefValve

        Return m_PSVDataProvider.GetMyFlarenetPsv(fntPsvName)

    End Function

    ''' <summary>
    ''' read data from hysys on demand
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ReadData() As Boolean

        ' The maps are emptied before anything else, so a failed launch leaves no maps from an
        ' earlier read.
        m_PSVDataProvider.PSVMaps.Clear()

        RaiseProgressEvent(FnetResources.Resources.ImportHysys_LoadingHysysCase)
        m_PackageDictionary = New Dictionary(Of Integer, Package)
        m_CompDictionary = New Dictionary(Of Integer, CompTextData)
        m_StreamsDictionary = New Dictionary(Of Integer, ImportSource)

        ' False is returned only when no simulator case could be obtained. Failures after this
        ' point are not turned into a False result.
        simCase = LaunchHysys()
        If simCase Is Nothing Then
            Return False
        End If

        ' The safety case is loaded from ModelFileName, so for a compound file this is the
        ' expanded path. ReadPsvComposition runs after ReadPsvDbData because it walks the PSVMaps
        ' and looks up keys in the provider's data.
        m_PSVDataProvider.LoadSafetyCase(Me.ModelFileName)
        m_PSVDataProvider.ReadPsvDbData()

        ReadPsvComposition()

        ' The counters are reset before the recursive walk, because ReadFlowsheet uses m_Npack and
        ' m_Ncomp as running totals to place each new package and its components.
        m_Nstrm = 0
        m_Ncomp = 0
        m_Npack = 0

        ReadFlowsheet(simCase.Flowsheet, "Main")

        PopulateSrcTextDataDictionary()

        Return True
    End Function

    ''' <summary>
    ''' read ref composition data from Hysys
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReadPsvComposition()
        ' find reference composition
        For Each fntPsvMap As SimulatorFntPSVMap In m_PSVDataProvider.PSVMaps

            ' Each scenario map gets a composition only when the simulator reference stream is
            ' found and loads without error. Otherwise its Composition is left as it was.
            For Each scenMap As SimulatorFntPSVScenarioMap In fntPsvMap.ScenarioMaps

                Dim psvComp As New PsvComposition()
                Dim hysysHbaComp As Object = Nothing
                Dim protectionRequirement As PressureProtectionRequirement = m_PSVDataProvider.PressureProctectionReqByKey(fntPsvMap.SimulatorPRDSystemID)
                Dim reliefScen As AspenTech.EquipmentAnalysis.Models.ReliefScenario = m_PSVDataProvider.ReliefScenarioByKey(scenMap.SimulatorScenarioRow)
                Dim relDevice As AspenTech.EquipmentAnalysis.Models.ReliefDevice = m_PSVDataProvider.ReliefDeviceByKey(fntPsvMap.SimulatorPSVKey)

                ' Mole fractions come from the relief load for the scenario's device
                ' configuration. The two legacy keys tie the database records to the valve and
                ' contingency keys in the live simulator case.
                Dim moleFracs() As Double = reliefScen.ReliefDescription.ReliefLoads(reliefScen.ReliefDeviceConfiguration).Fluid.MoleFractions.Values
                Dim psvKey As Integer = protectionRequirement.LegacyKey
                Dim contingencyKey As Integer = reliefScen.PrdConstraints(relDevice).LegacyKey

                Try
                    hysysHbaComp = GetMyPsvStrm(psvKey, contingencyKey)
                    ' When the database holds no mole fractions, they are taken from the reference
                    ' stream instead, unless the emergency type value is 14.
                    If moleFracs.Count() = 0 Then
                        If reliefScen.ReliefDescription.EmergencyType.Value <> 14 Then
                            psvComp.TryGetMoleFractionFromHysysStrm(hysysHbaComp, moleFracs)
                        End If
                    End If
                Catch ex As Exception
                    hysysHbaComp = Nothing
                    Dim msgParameters() As String = {fntPsvMap.SimulatorPSVName, scenMap.SimulatorScenarioName, Nothing}
                    Dim msgText As String = String.Format(CultureInfo.InvariantCulture, ResourcesMessage.Message_Inconsistent_SafetyData_Hysys, msgParameters)
                    Dim msgDisp As New ErrorMessage(en_ErrorType.Warning, msgText, Nothing, "")
                    If Not FlarenetApplication.Instance.CurrentCase Is Nothing Then
                        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(msgDisp)
                    End If
                End Try

                If Not hysysHbaComp Is Nothing Then
                    If psvComp.LoadHysysReferenceStream(hysysHbaComp, fntPsvMap.SimulatorPSVName, moleFracs) Then
                        scenMap.Composition = psvComp

                    End If
                End If
            Next

        Next
    End Sub

    ''' <summary>
    ''' Walks a flowsheet and its sub-flowsheets depth first. Each fluid package is registered once
    ''' by name, found by a linear search of the packages already added. sheetName is used only to
    ''' build the dotted names passed to children, such as "Main.Sub1".
    ''' </summary>
    Private Sub ReadFlowsheet(ByVal [sheet] As Object, ByVal sheetName As String)

        RaiseProgressEvent(FnetResources.Resources.Reading & sheet.name)

        Dim [sNo] As Long
        Dim [cNo] As Long, [nc] As Long
        Dim [fluid] As Object = [sheet].FluidPackage, [unit] As Object
        Dim [fluid_i] As Integer = -1

        For sNo = 0 To m_Npack - 1
            If m_PackageDictionary(sNo).PackName = [fluid].Name Then

                [fluid_i] = sNo
                Exit For
            End If
        Next


        ' A new package is given the next free block of component indices. For example, a first
        ' package with 5 components starts at 0 and m_Ncomp becomes 5. A second, different package
        ' with 3 components then starts at 5 and m_Ncomp becomes 8. A sub-flowsheet using a
        ' package name already seen adds nothing.
        If [fluid_i] < 0 Then
            nc = [fluid].Components.Count
            [cNo] = m_Ncomp
            m_Ncomp = m_Ncomp + nc
            PopulatePackage([cNo], [fluid].name)
            m_Npack = m_Npack + 1
            PopulateComponents(nc, [cNo], [fluid])

        End If

        For Each unit In [sheet].Flowsheets
            ReadFlowsheet(unit, sheetName & "." & unit.Name)
        Next

    End Sub
#End Region

#Region " Clean up resource"
    Public Overrides Sub Clear() Implements IImportPSV.Clear
        MyBase.Clear()
        m_PSVDataProvider.Clear()

    End Sub

    Public Sub ClearTemporaryFiles() Implements IImportPSV.ClearTemporaryFiles

        SimulatorCompoundFileProcessor.DelTempCompoundDir()

    End Sub
#End Region


#Region "Additional Function required by IImport"

    Public Sub ClearMyAddedFntPSVs() Implements IImportPSV.ClearMyAddedFntPSVs

        m_PSVDataProvider.ClearMyAddedFntPSVs()

    End Sub

    ''' <summary>
    '''  Finds out the reference stream for the inputted PR Key and Contingency. 
    '''  Key of a PSV.
    '''  legacykey of the contingency
    '''  This function is also used to find whether a PSV exists in the current Hysys case corresponding 
    '''  to an FNT PSV.
    ''' </summary>
    ''' <param name="psvkey"></param>
    ''' <param name="scenkey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetMyPsvStrm(ByVal psvkey As Integer, ByVal scenkey As Integer) As Object
        Dim hysysHbaComp As Object = Nothing
        Dim nsp As Integer = 0
        Dim ns As Integer = 0
        Dim i As Integer, j As Integer

        If simCase Is Nothing Then
            Return Nothing
        End If
        'Check in Hysys for safetyanalysismanager

        Dim safetyanalysismanager As Object = simCase.SafetyAnalysisManager

        If Not safetyanalysismanager Is Nothing Then
            nsp = safetyanalysismanager.NumberOfPSVsValue
            For i = 0 To nsp - 1
                Dim psv As Object = safetyanalysismanager.PSVs.Item(i)
                If CInt(psv.DatabaseKeyValue) = psvkey Then
                    ns = psv.NumberOfScenariosValue
                    For j = 0 To ns - 1
                        Dim psvscen As Object = psv.EmergencyScenarios.Item(j)
                        If CInt(psvscen.DatabaseKeyValue) = scenkey Then
                            hysysHbaComp = psvscen.ReferenceStream
                        End If
                    Next
                End If
            Next
        End If


        Return hysysHbaComp

    End Function


    ''' <summary>
    ''' Only for Hysys simulator.When save the simulator compound file, saves the export
    ''' information also.
    ''' </summary>
    ''' <param name="strFileName"></param>
    ''' <remarks></remarks>
    Public Function SaveXML(ByVal strFileName As String) As XMLStatus Implements IImportPSV.SaveXML

        Try
            ' With no valve maps at all, nothing is written and NoData is returned.
            If m_PSVDataProvider.PSVMaps.Count <= 0 Then
                Return XMLStatus.NoData
            End If
            Dim doc As XDocument = New XDocument(New XDeclaration("1.0", "utf-8", "yes"))
            ' The file has a root element carrying the creation date (current-culture short date)
            ' and a simulator tag. Under it is a PSVs element holding one PSV element with Name
            ' and Source attributes per mapped valve. Each PSV element holds one Scenario element
            ' for each pair of contingency and case scenario that is mapped.
            Dim unitOpMap As XElement = _
                New XElement("Flarenet_PsvImport_Set", _
                New XAttribute("Created", Date.Today.ToShortDateString), _
                New XAttribute("Flarenet_PsvImport_Simulator", "Hysys"))
            doc.Add(unitOpMap)

            Dim unitOps As XElement = New XElement("PSVs")
            unitOpMap.Add(unitOps)

            For Each currPsv As SimulatorFntPSVMap In m_PSVDataProvider.PSVMaps
                ' Valves without a mapping are left out, so a file can hold zero PSV elements and
                ' still return Success.
                If currPsv.HasFntPSVMapping Then
                    Dim unitOp As XElement = New XElement("PSV")
                    unitOps.Add(unitOp)
                    unitOp.SetAttributeValue("Name", currPsv.SimulatorPSVName)
                    unitOp.SetAttributeValue("Source", currPsv.FntPsvName)

                    For Each currScen As SimulatorFntPSVScenarioMap In currPsv.ScenarioMaps

                        For Each psvScenario As Scenario In FlarenetApplication.Instance.GetScenarios
                            If currScen.HasFntScenarioMapping(psvScenario.Name) Then
                                Dim scen As XElement = New XElement("Scenario")
                                unitOp.Add(scen)
                                scen.SetAttributeValue("HysContingency", currScen.SimulatorScenarioName)
                                scen.SetAttributeValue("FntScenario", psvScenario.Name)
                            End If
                        Next
                    Next
                End If
            Next
            Dim fsFile As System.IO.FileStream
            ' FileMode.Create replaces any existing file. Any exception from building or writing
            ' falls through to the Failure result.
            fsFile = New System.IO.FileStream(strFileName, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None)
            Using writer = New StreamWriter(fsFile, System.Text.Encoding.UTF8)
                doc.Save(writer)
            End Using
            fsFile.Close()

            Return XMLStatus.Success
        Catch ex As Exception


        End Try

        Return XMLStatus.Failure

    End Function

    Public Function LoadXML(ByVal strFileName As String) As XMLStatus Implements IImportPSV.LoadXML

        Try
            Dim document As XDocument = XDocument.Load(System.IO.Path.GetFullPath(strFileName))
            Dim doc As XElement = document.Element("Flarenet_PsvImport_Set")
            ' Existing mappings are cleared before the file is checked, so a file with no usable
            ' content still leaves the case with no mappings.
            ClearFntMapping()

            If Not doc Is Nothing Then
                Dim psvs As XElement = doc.Element("PSVs")
                ' A root without a PSVs element makes this line throw, and the method returns
                ' Failure. An empty PSVs element returns NoData.
                If psvs.Elements.Count <= 0 Then
                    Return XMLStatus.NoData
                End If
                For Each currPSV As XElement In psvs.Elements

                    If Not currPSV Is Nothing Then
                        Dim simPsvName As String = currPSV.Attribute("Name").Value
                        Dim fntPsvName As String = currPSV.Attribute("Source").Value

                        ' Entries whose valve name is not in the current maps are skipped quietly.
                        ' A missing Name, Source, HysContingency or FntScenario attribute throws
                        ' and gives Failure, and entries already restored stay in place.
                        Dim currfInputPsvMap = GetPSVMap(simPsvName)
                        If Not currfInputPsvMap Is Nothing Then
                            'load FNT PSV
                            AddPSVIfRequired(fntPsvName)
                            currfInputPsvMap.FntPsvName = fntPsvName

                            For Each currScen As XElement In currPSV.Elements

                                If Not currScen Is Nothing Then
                                    Dim simplntScenName As String = currScen.Attribute("HysContingency").Value
                                    Dim fntScenName As String = currScen.Attribute("FntScenario").Value
                                    Dim currplysysfntscenmap As SimulatorFntPSVScenarioMap = currfInputPsvMap.GetPSVScenarioMap(simplntScenName)
                                    If Not currplysysfntscenmap Is Nothing Then
                                        ' The scenario is passed to the owner's delegate before it
                                        ' is added to the map. Contingency names not found on the
                                        ' valve are skipped.
                                        AddImportSetScenDelegate.Invoke(fntScenName)
                                        currplysysfntscenmap.AddFntScenarioName(fntScenName)
                                    End If

                                End If
                            Next

                        End If
                    End If
                Next

                Return XMLStatus.Success

            End If

            Return XMLStatus.NoData

        Catch ex As Exception

        End Try

        Return XMLStatus.Failure

    End Function

    Public Sub AddPSVIfRequired(ByVal fntPsvName As String, Optional ByRef Psv As ReliefValve = Nothing)

        m_PSVDataProvider.AddPSVIfRequired(fntPsvName, Psv)

    End Sub

#End Region

#Region " Overriding methods of ImportHysysBase"

    ''' <summary>
    ''' change the source name of the PSV
    ''' </summary>
    ''' <param name="strSource"></param>
    ''' <param name="iType"></param>
    ''' <param name="i"></param>
    ''' <remarks></remarks>
    Public Overrides Sub ChangeSourceAndType(ByVal strSource As String, ByVal iType As Integer, _
        ByVal i As Integer)

    End Sub
    ''' <summary>
    ''' check whether the source name is existed
    ''' </summary>
    ''' <param name="strSource"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function IsUniqueSource(ByVal strSource As String) As Boolean

    End Function

    ''' <summary>
    ''' Collects the trimmed names of every relief valve unit operation in the application, each
    ''' with the value 1. Two valves whose trimmed names match make Dictionary.Add throw.
    ''' </summary>
    Public Overrides Function GetAllSourceNames() As Generic.Dictionary(Of String, Integer) Implements IImportPSV.GetAllSourceNames


        Dim rvDic As New Dictionary(Of String, Integer)
        For Each rv As ReliefValve In FlarenetApplication.Instance.GetUnitOps.OfType(Of ReliefValve)
            rvDic.Add(rv.Name.Trim(), 1)
        Next
        Return rvDic

    End Function

    ''' <summary>
    ''' populate binding table by processing the data extracted
    ''' by the ExtractData function.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub PopulateTable()

    End Sub

#End Region

#Region " public interface methods implemented for command classes"

    Public Sub UpdateBinding(ByVal fntScenName As String) Implements IImportPSV.UpdateBinding

        ' The provider updates the binding table built by ConstructTable for the given case
        ' scenario name.
        m_PSVDataProvider.UpdateBinding(fntScenName, m_BindingTable)

    End Sub

    Public Function HasFntMapping() As Boolean

        Return m_PSVDataProvider.HasFntMapping

    End Function

    Public Sub ClearFntMapping()

        m_PSVDataProvider.ClearFntMapping()

    End Sub

    Public Function GetPSVMap(ByVal simPsvName As String) As SimulatorFntPSVMap Implements IImportPSV.GetPSVMap

        Return m_PSVDataProvider.GetPSVMap(simPsvName)

    End Function

    Public Sub SetPSVMap(ByVal simPsvName As String, ByVal simScenName As String, ByVal fntPsvName As String, ByVal fntScenName As String) Implements IImportPSV.SetPSVMap

        m_PSVDataProvider.SetPSVMap(simPsvName, simScenName, fntPsvName, fntScenName)

    End Sub

    Friend Function GetPSVMapByKey(ByVal simPsvKey As Guid) As SimulatorFntPSVMap

        Return m_PSVDataProvider.GetPSVMapByKey(simPsvKey)

    End Function

    Public Property ScenarioMappingRuleList() As ObservableCollection(Of IScenarioMappingRule) Implements IImportPSV.ScenarioMappingRuleList
        Get
            Return m_PSVDataProvider.ScenarioMappingRuleList
        End Get
        Set(ByVal value As ObservableCollection(Of IScenarioMappingRule))
            m_PSVDataProvider.ScenarioMappingRuleList = value
        End Set
    End Property

    Public Sub SetAutoScenarioMaps(ByVal simPsvName As String, ByVal simScenName As String, ByVal fntScenName As String) Implements IImportPSV.SetAutoScenarioMaps
        m_PSVDataProvider.SetAutoScenarioMaps(simPsvName, simScenName, fntScenName)
    End Sub

#End Region


End Class
