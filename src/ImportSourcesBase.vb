Imports System.Xml
Imports System.Globalization
Imports System.Windows.Forms
Imports FnetResources

''' <summary>
''' Base for source importers. Derived classes fill the stream and source-name buffers under keys
''' 0..n-1, and the same key pairs a stream with its linked source name and type.
''' </summary>
Public MustInherit Class ImportSourcesBase

#Region "private class attributes for source import from text and clipboard"
    Protected Class SrcTextData
        Public SourceName As String
        Public sType As Integer
    End Class

    ''' <summary>
    ''' Kind of source a row is linked to, kept in SrcTextData.sType: a stream becomes a control valve
    ''' (0), a PSV a relief valve (1).
    ''' </summary>
    Public Enum sourceType
        stream = 0
        psv = 1
    End Enum

    Protected Class CompTextData
        Public IdName As String
        Public DbName As String
        Public CASN As String
        Public Type As Integer      'fluid type
        Public Nbp As Double
        Public MolWt As Double
        Public StdDensity As Double
        Public Tc As Double
        Public pc As Double
        Public Vc As Double
        Public FnetIndex As Integer
        Public FnetName As String
        Public Id As Integer
        Public Name As String
        Public WatsonK As Double 'K Watson
        Public Vchar As Double 'Vchar
        Public Omega As Double 'Accentric factor
        Public OmegaSRK As Double    'SRK Acentric factor
        Public Ha As Double
        Public Hb As Double
        Public Hc As Double
        Public Hd As Double
        Public He As Double
        Public Hf As Double
        Public S As Double  ' Entropy 
        Public ViscA As Double  ' Liquid viscosity A parameters   
        Public ViscB As Double  ' Liquid viscosity B parameters
        Public HeatOfCombustion As Double   ' Heat of combustion
        Public Hypothetical As Boolean           '26/10/10
        Public ApropComp As Boolean '04/05/11 Given that by this point, UniSim component data pointers are bound to APROP, consistency between FN and US 
        '                            instance data is guaranteed.  Therefore we now have a way of identifying which components APROP treats
        '                            as native, even though FN may not.

        'check if has sufficient parameters for hypocomponent estimation
        Public ReadOnly Property EnoughDataForHypoEstimation As Boolean
            Get
                ' Any one of molecular weight, boiling point or standard density is enough. MolWt
                ' and StdDensity must also be positive, while Nbp only has to differ from -32767;
                ' for example MolWt = 0, Nbp = -32767 and StdDensity = 800 gives True.
                If MolWt <> -32767 AndAlso MolWt > 0 Then
                    Return True
                ElseIf Nbp <> -32767 Then
                    Return True
                ElseIf StdDensity <> -32767 AndAlso StdDensity > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
    End Class

#End Region

#Region "abstract properties used by all derived sources import classes"

    Protected m_BindingTable As New DataTable
    Protected m_CompDictionary As Dictionary(Of Integer, CompTextData)
    Protected m_Nstrm As Integer
    Protected m_Ncomp As Integer
    Protected m_SrcNameDataDictionary As Dictionary(Of Integer, SrcTextData)
    Protected m_StreamsDictionary As Dictionary(Of Integer, ImportSource)
    Protected m_ModelFileName As String
    Private m_LocationIndex As Integer
    ''' <summary>
    ''' Starts as an empty list. While it stays empty, existing valves are not updated during a
    ''' transfer.
    ''' </summary>
    Private m_ScenarioSelected As New List(Of Scenario)

    ''' <summary>
    ''' Event Handle for updating the progress bar
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Event ProgressEvent(ByVal value As String)

    ''' <summary>
    ''' add/remove unit operation to/from PFD
    ''' </summary>
    ''' <param name="type">the type of unit operation</param>
    ''' <param name="valveName">the name of unit operation</param>
    ''' <remarks></remarks>
    Public Event AddUOToPFD(ByVal type As Integer, ByVal valveName As String)

    Public Event DeleteUOFromPFD(ByVal uo As UnitOperationBase)
    ''' <summary>
    ''' Event Handle for updating the datagrid binded to a source buffer 
    ''' </summary>
    ''' <remarks></remarks>
    Public Event UpdateStatus()

    ''' <summary>
    ''' Event Handle to inform that a pure component in the import that is not recognised by the PPF 
    ''' </summary>
    ''' <param name="compName">the name of component</param>
    ''' <param name="result">the result represented by mutually exclusive User data input Or the Add Hypo comp from Hysys</param>
    ''' <remarks></remarks>
    Public Event UnrecognizedPureComponent(ByVal compName As String, ByRef result As Boolean)

#End Region

    Private dtComponent As DataTable
    ''' <summary>
    ''' Columns are added on every call, and DataTable rejects a duplicate column name, so call this
    ''' once per instance. PopulateTable fills the columns by position, so their order must stay as
    ''' it is. Unit labels are read once here and do not follow later unit changes.
    ''' </summary>
    Public Overridable Function ConstructTable(Optional ByVal index As Integer = 0) As DataTable
        Dim massFlowUnit As String
        m_BindingTable.Columns.Add(ResourcesXaml.Header_op_stream, GetType(String))
        m_BindingTable.Columns.Add(ResourcesXaml.Header_op_source, GetType(String))
        m_BindingTable.Columns.Add(ResourcesXaml.Header_op_sourcetype, GetType(String))
        massFlowUnit = XmlUtility.GetUnitString("MassFlow")
        m_BindingTable.Columns.Add(ResourcesXaml.Header_op_massflow + vbCrLf + "(" + massFlowUnit + ")", GetType(String))

        Dim pressureUnit As String
        pressureUnit = XmlUtility.GetUnitString("Pressure")
        m_BindingTable.Columns.Add(ResourcesXaml.Header_op_pressure + vbCrLf + "(" + pressureUnit + ")", GetType(String))

        Dim temperatureUnit As String
        temperatureUnit = XmlUtility.GetUnitString("Temperature")
        m_BindingTable.Columns.Add(ResourcesXaml.Header_op_temperature + vbCrLf + "(" + temperatureUnit + ")", GetType(String))
        Return m_BindingTable

    End Function

    ''' <summary>
    ''' Indicates if a source buffer has been created.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function HasSourceBufferData() As Boolean

        ' True only when the buffer exists and holds at least one entry.
        If (Not m_SrcNameDataDictionary Is Nothing) AndAlso (m_SrcNameDataDictionary.Count > 0) Then
            Return True
        Else
            Return False
        End If

    End Function

    Protected Overridable Sub PopulateTable()
    End Sub

    ''' <summary>
    ''' The table is cleared first, so null or empty buffers leave an empty grid. Both dictionaries
    ''' must hold every key from 0 to dicStreams.Count - 1.
    ''' </summary>
    Protected Sub PopulateTable(ByVal dicSrcName As Dictionary(Of Integer, SrcTextData), ByVal dicStreams As Dictionary(Of Integer, ImportSource))

        m_BindingTable.Clear()

        If dicSrcName Is Nothing OrElse dicStreams Is Nothing OrElse dicSrcName.Count = 0 OrElse dicStreams.Count = 0 Then Return
        Dim newRow As DataRow
        For i As Integer = 0 To dicStreams.Count - 1
            newRow = m_BindingTable.NewRow
            Dim massFlow As Double = dicStreams(i).MassFlow
            Dim pressure As Double = dicStreams(i).Pressure
            Dim temperature As Double = dicStreams(i).Temperature
            ' Buffered values are metric and are converted to the case unit set for display only.
            Dim currenttUnit As Common.en_Units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit
            If Not Common.IsEmpty(dicStreams(i).MassFlow) Then
                massFlow = UnitConversion.ConvertValueBetweenTwoUnitSets(dicStreams(i).MassFlow, Common.en_UnitEnum.MassFlow, Common.en_Units.Metric, currenttUnit)
            End If
            If Not Common.IsEmpty(dicStreams(i).Pressure) Then
                pressure = UnitConversion.ConvertValueBetweenTwoUnitSets(dicStreams(i).Pressure, Common.en_UnitEnum.Pressure, Common.en_Units.Metric, currenttUnit)
            End If
            If Not Common.IsEmpty(dicStreams(i).Temperature) Then
                temperature = UnitConversion.ConvertValueBetweenTwoUnitSets(dicStreams(i).Temperature, Common.en_UnitEnum.Temperature, Common.en_Units.Metric, currenttUnit)
            End If
            newRow(0) = dicStreams(i).FullName.ToString.Trim()
            newRow(1) = dicSrcName(i).SourceName.Trim
            newRow(2) = dicSrcName(i).sType
            ' Flow shows 3 decimals, pressure 5 and temperature 2, in the current culture. For
            ' example, 1234.5 shows as "1234.500", or "1234,500" under a comma-decimal culture.
            newRow(3) = IIf(Common.IsEmpty(massFlow), DBNull.Value, massFlow.ToString("f3", CultureInfo.CurrentCulture))
            newRow(4) = IIf(Common.IsEmpty(pressure), DBNull.Value, pressure.ToString("f5", CultureInfo.CurrentCulture))
            newRow(5) = IIf(Common.IsEmpty(temperature), DBNull.Value, temperature.ToString("f2", CultureInfo.CurrentCulture))
            m_BindingTable.Rows.Add(newRow)
        Next
    End Sub

    ''' <summary>
    ''' extract specified data from the opened model into buffers
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function ExtractData() As Boolean
    End Function

    Public Overridable Function ReadData() As Boolean
    End Function

    ''' <summary>
    ''' Indicates if a source object has been created
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function HasSourceObject() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Occurs Only when linking a model to sources
    ''' </summary>
    ''' <param name="strSource"></param>
    ''' <param name="iType"></param>
    ''' <param name="i"></param>
    ''' <remarks></remarks>
    Public Overridable Sub ChangeSourceAndType(ByVal strSource As String, ByVal iType As Integer, ByVal i As Integer)
    End Sub

    ''' <summary>
    ''' Key i must already exist in dic, or the indexer throws.
    ''' </summary>
    Protected Sub ChangeSourceAndType(ByVal strSource As String, ByVal iType As Integer, ByVal i As Integer, ByVal dic As Dictionary(Of Integer, SrcTextData))
        dic(i).SourceName = strSource
        dic(i).sType = iType
    End Sub

    Public Overridable Function IsUniqueSource(ByVal strSource As String) As Boolean
    End Function

    ''' <summary>
    ''' This comparison is case-sensitive, unlike the name matches in AnalyzeXML and
    ''' TansferDataToFramework. A null or empty name always counts as unique, so many rows may have
    ''' no source.
    ''' </summary>
    Protected Function IsUniqueSource(ByVal strSource As String, ByVal dic As Dictionary(Of Integer, SrcTextData)) As Boolean

        If Not String.IsNullOrEmpty(strSource) Then
            For Each val As SrcTextData In dic.Values
                If String.Compare(val.SourceName, strSource) = 0 Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    Public Overridable Sub CreateXML(ByVal strFileName As String, ByVal strType As String)
    End Sub

    ''' <summary>
    ''' Create XML file from a buffer for exporting purposes
    ''' </summary>
    ''' <param name="strFileName"></param>
    ''' <param name="strType"></param>
    ''' <param name="sourceName"></param>
    ''' <param name="dicSrcName"></param>
    ''' <param name="dicStreams"></param>
    ''' <remarks></remarks>
    Protected Sub CreateXML(ByVal strFileName As String, ByVal strType As String, ByVal sourceName As String, ByVal dicSrcName As Dictionary(Of Integer, SrcTextData), ByVal dicStreams As Dictionary(Of Integer, ImportSource))
        Dim xmlDoc As XmlDocument
        Dim eleSource As XmlElement
        Dim eleStream As XmlElement
        Dim strItem As String
        strItem = String.Empty

        ' With an empty buffer, a message is shown and no file is written.
        If dicSrcName Is Nothing OrElse dicSrcName.Count = 0 Then
            MessageBox.Show("Nothing to Save")
            Exit Sub
        End If
        'Put together a basic exported XML string.
        Dim strDoc As String = _
            String.Format(CultureInfo.InvariantCulture, "<?xml version='1.0' encoding='UTF-8'?><Flarenet_Import_Set Created='{0}' Import_Source='{1}'></Flarenet_Import_Set>", _
                DateTime.Today.ToShortDateString(), strType)

        xmlDoc = New XmlDocument()
        xmlDoc.LoadXml(strDoc)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement

        ' The group element and each stream element share the name sourceName, under which
        ' AnalyzeXML reads the links back.
        eleSource = xmlDoc.CreateElement(sourceName)
        xmlRoot.AppendChild(eleSource)

        ' Rows without a source are not written. On reload they are cleared, because AnalyzeXML
        ' blanks every stream missing from the file.
        For i As Integer = 0 To dicSrcName.Count - 1
            strItem = dicSrcName(i).SourceName.Trim()
            If String.IsNullOrEmpty(strItem) = False Then
                eleStream = xmlDoc.CreateElement(sourceName)
                eleStream.SetAttribute("Name", dicStreams(i).FullName)
                eleStream.SetAttribute("Source", strItem)
                eleStream.SetAttribute("Type", CStr(dicSrcName(i).sType))
                eleSource.AppendChild(eleStream)
            End If
        Next

        xmlDoc.Save(strFileName)

    End Sub

    ''' <summary>
    ''' Check the XML, Extract relevant information into the Source Data Buffer 
    ''' </summary>
    ''' <param name="strFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function AnalyzeXML(ByVal strFileName As String) As Boolean
    End Function

    ''' <summary>
    ''' Down load the data from the XML file to Our Source Data Buffer, for Import later
    ''' </summary>
    ''' <param name="strFileName"></param>
    ''' <param name="sourceName"></param>
    ''' <param name="dicSrcName"></param>
    ''' <param name="dicStreams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function AnalyzeXML(ByVal strFileName As String, ByVal sourceName As String, ByVal dicSrcName As Dictionary(Of Integer, SrcTextData), ByVal dicStreams As Dictionary(Of Integer, ImportSource)) As Boolean
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(strFileName) 'load XML doc
        Dim root As XmlElement = xmlDoc.DocumentElement 'root

        ' Only the first child of the root is read. If the root matches but that child is not
        ' named sourceName, the buffer is left as it is and True is still returned.
        If String.Compare(root.Name, "Flarenet_Import_Set", True) = 0 And root.HasChildNodes Then
            Dim sourceNode As XmlElement = CType(root.ChildNodes(0), XmlElement)
            If String.Compare(sourceNode.Name, sourceName, True) = 0 And sourceNode.HasChildNodes Then

                Dim nEle As Integer = dicStreams.Count - 1
                For i As Integer = 0 To nEle
                    Dim Found As Boolean = False
                    For Each EachSrcNode As XmlElement In sourceNode
                        ' Streams are matched by full name, ignoring case. The first matching
                        ' element wins.
                        If String.Compare(dicStreams(i).FullName, EachSrcNode.GetAttribute("Name"), True) = 0 Then
                            dicSrcName(i).SourceName = EachSrcNode.GetAttribute("Source")
                            ' Val reads the leading number, so a non-numeric "Type" gives 0.
                            dicSrcName(i).sType = CInt(Val(EachSrcNode.GetAttribute("Type")))
                            Found = True
                            Exit For
                        End If
                    Next
                    If Not Found Then
                        dicSrcName(i).SourceName = String.Empty
                        ' Nothing assigned to an Integer gives 0.
                        dicSrcName(i).sType = Nothing
                    End If
                Next
            End If

            ' This calls the overridable PopulateTable, whose base version does nothing, so
            ' derived classes must override it to refresh the grid.
            PopulateTable()
            Return True
        Else
            Return False
        End If
    End Function

    Public Overridable Sub Clear()
    End Sub

    ''' <summary>
    ''' get the names and types of existing source from PFD
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function GetAllSourceNames() As Dictionary(Of String, Integer)
        ' Control valves map to 0 and relief valves to 1. A name used by two valves makes
        ' Dictionary.Add throw.
        Dim dicNames As New Dictionary(Of String, Integer)
        For Each valve As ControlValve In FlarenetApplication.Instance.GetUnitOps().OfType(Of ControlValve)()
            dicNames.Add(valve.Name, 0)
        Next
        For Each valve As ReliefValve In FlarenetApplication.Instance.GetUnitOps().OfType(Of ReliefValve)()
            dicNames.Add(valve.Name, 1)
        Next
        Return dicNames
    End Function

    ''' <summary>
    ''' Transfer the imported data from buffer to framework
    ''' </summary>
    ''' <param name="NstrmOrPRB">number of streams or pressure relief device</param>
    ''' <param name="ImportSourceDictionary"></param>
    ''' <param name="SrcTextDataDictionary"></param>
    ''' <param name="cNamesList"></param>
    ''' <param name="cindexDictionary"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function TansferDataToFramework(ByVal NstrmOrPRB As Integer, ByVal ImportSourceDictionary As Dictionary(Of Integer, ImportSource), ByVal SrcTextDataDictionary As Dictionary(Of Integer, SrcTextData), ByVal cNamesList As List(Of String), ByVal cindexDictionary As Dictionary(Of Integer, Integer)) As Boolean

        ' Boolean used to identify valve
        Dim srcExists As Boolean = False
        Dim pipExists As Boolean = False
        Dim tempSrcName As String = String.Empty
        Dim newSource As ImportSource
        Dim selectedImported As Boolean = False
        Dim importedSourceCount As Integer
        Dim vuo As UnitOperationBase = Nothing

        '(1) save current scenario (2) Save current Case settings and then 
        '(3)Re-address the values on the selected scenario that relate to the imported source parameters

        'Get a Reference to the current case
        Dim localCase As FlarenetCase = FlarenetApplication.Instance.CurrentCase

        'Get the case unit system, save it and set the case unit system as metric
        Dim CurrentUnit As Common.en_Units = localCase.GetCurrentUnit()
        ' Values are written to the framework in metric, so the case unit is switched for the
        ' whole transfer. The saved unit is put back on both the normal and the catch path, so any
        ' new exit from the Try must restore it too.
        localCase.SetCurrentUnit(Common.en_Units.Metric)
        Try

            For i As Integer = 0 To NstrmOrPRB - 1
                srcExists = False
                pipExists = False
                tempSrcName = SrcTextDataDictionary(i).SourceName
                If Not String.IsNullOrEmpty(tempSrcName) Then

                    ' The loop does not exit early, so the last non-pipe unit op whose name
                    ' matches (case-insensitively) wins. tempSrcName takes that op's own spelling.
                    For Each op As UnitOperationBase In FlarenetApplication.Instance.GetUnitOps()
                        If op.GetType().Equals(GetType(Pipe)) = False And String.Compare(op.Name, tempSrcName, True) = 0 Then
                            vuo = op
                            tempSrcName = op.Name
                            srcExists = True
                        End If
                    Next

                    ' This compares against the buffered name, not tempSrcName. A pipe match is
                    ' tested first below, so a pipe wins over a node or valve of the same name.
                    For Each p As Pipe In FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe)
                        If String.Compare(p.Name, SrcTextDataDictionary(i).SourceName, True) = 0 Then
                            tempSrcName = p.Name
                            pipExists = True
                            'Do not exit the loop.  Values in the pfd  must be addressed by last linkage
                        End If
                    Next

                    newSource = ImportSourceDictionary(i)

                    ' Each source's PFD add and delete requests are passed on through this class's
                    ' own events.
                    AddHandler newSource.AddUOToPFD, AddressOf AddUOToPFDImportHysys
                    AddHandler newSource.DeleteUOFromPFD, AddressOf DeleteUOFromPFDImported

                    ' No unit op has this name, so a new source is created under the imported
                    ' name.
                    If srcExists = False And pipExists = False Then
                        ' Source not exist on flareNet - can be either HYSYS or PROVISION
                        If newSource.AddSource(tempSrcName, SrcTextDataDictionary(i).sType, cNamesList, cindexDictionary, LocationIndex) = True Then
                            selectedImported = True
                        End If

                    Else
                        If pipExists = True Then
                            'Source Name exists on flarenet as an existing pipe
                            tempSrcName += " - Existing Pipe"
                            If newSource.AddSource(tempSrcName, SrcTextDataDictionary(i).sType, cNamesList, cindexDictionary, LocationIndex) = True Then
                                selectedImported = True
                            End If

                        Else
                            'Source Name exists on flarenet as an existing source valve
                            If srcExists = True AndAlso (Not vuo.GetType().Equals(GetType(ControlValve)) AndAlso Not vuo.GetType().Equals(GetType(ReliefValve))) Then

                                tempSrcName += " - Existing Node"
                                If newSource.AddSource(tempSrcName, SrcTextDataDictionary(i).sType, cNamesList, cindexDictionary, LocationIndex) = True Then
                                    selectedImported = True
                                End If

                            Else

                                ' An existing valve is updated once for each selected scenario by
                                ' making it current in turn. The scenario that was current before
                                ' is restored afterwards. With an empty ScenarioSelected, nothing
                                ' is updated for this valve.
                                Dim tmpScenario As Scenario
                                'Get the current Scenario
                                tmpScenario = FlarenetApplication.Instance.GetCurrentScenario
                                For Each s As Scenario In ScenarioSelected
                                    FlarenetApplication.Instance.CurrentCase.CurrentScenario = s

                                    If newSource.UpdateSource(vuo, cNamesList, cindexDictionary, LocationIndex) = True Then
                                        selectedImported = True
                                    End If
                                Next
                                FlarenetApplication.Instance.CurrentCase.CurrentScenario = tmpScenario
                            End If

                        End If
                    End If

                    'Increment the counter for the number of imported sources
                    importedSourceCount += 1

                End If
            Next

            ' The scenarios are marked dirty even when no source reported success, as long as no
            ' exception occurred.
            FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)

            ' The summary message is added only when at least one source reported success.
            If selectedImported = True Then
                Dim msg As New ErrorMessage(en_ErrorType.Message, importedSourceCount.ToString & " sources imported from " & ModelFileName, Nothing, "")
                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(msg)
            End If

        Catch Ex As Exception
            localCase.SetCurrentUnit(CurrentUnit)
            ' The new exception keeps the original message and carries the original as its inner
            ' exception.
            Throw New Exception(Ex.Message, Ex)
        End Try

        localCase.SetCurrentUnit(CurrentUnit)

        Return selectedImported

    End Function

    Private Sub AddUOToPFDImportHysys(ByVal type As Integer, ByVal valveName As String)
        RaiseEvent AddUOToPFD(type, valveName)
    End Sub

    Private Sub DeleteUOFromPFDImported(uo As UnitOperationBase)
        RaiseEvent DeleteUOFromPFD(uo)
    End Sub

    ''' <summary>
    ''' Get the native component ID from its name
    ''' </summary>
    ''' <param name="Cname">component full name</param>
    ''' <returns>native component ID</returns>
    ''' <remarks></remarks>
    Protected Function GetNativeCompIdByName(ByVal Cname As String) As Integer
        ' The component table is loaded on first use and kept for later lookups.
        If dtComponent Is Nothing Then
            dtComponent = DataServices.ComponentDataService.GetComponentTable()
        End If
        ' Quotes are doubled to escape them in the Select filter, and null is treated as empty.
        ' For example, a name containing x'y becomes name='x''y'.
        Dim rows() As DataRow = dtComponent.Select(String.Format("name='{0}'", If(Cname, String.Empty).Replace("'", "''")))
        ' Exactly one match is required. No match or several matches return -1.
        If rows.Count = 1 Then
            Return CInt(rows(0)("id"))
        Else
            Return -1
        End If

    End Function


    ''' <summary>
    ''' Type and Hypo are not set here, unlike SetComponentDataFromBuffer.
    ''' </summary>
    Protected Sub SetComponentDataFromDatabase(ByVal Id As Integer, ByVal name As String, ByRef Comp As Component)
        Dim result As DataServices.nativePropertyStructure = DataServices.nativePropertyBank.PropValuesById(Id)
        Comp.Name = name
        Comp.UniqueID = Id

        With result
            Comp.MolWt = .Molwt
            Comp.StdDensity.Value = .StdDensity
            Comp.NBP.Value = .NBP
            Comp.WatsonK = .Watson
            Comp.Pc.Value = .Pc
            Comp.Tc.Value = .Tc
            Comp.Vc.Value = .Vc
            Comp.Vchar.Value = .Vchar
            Comp.Omega = .Omega
            Comp.OmegaSRK = .OmegaSRK

            Comp.Ha.Value = .HiA
            Comp.Hb.Value = .HiB
            Comp.Hc.Value = .HiC
            Comp.Hd.Value = .HiD
            Comp.He.Value = .HiE
            Comp.Hf.Value = .HiF
            Comp.S = .Scoef
            Comp.ViscA = .ViscA
            Comp.ViscB = .ViscB
            Comp.HeatOfCombustion = .HeatOfCombustion

        End With

    End Sub

    Protected Sub SetComponentDataFromBuffer(ByVal buffer As CompTextData, ByRef Comp As Component)
        Comp.UniqueID = buffer.Id
        ' buffer.Name must not be Nothing, since Trim is called on it.
        Comp.Name = buffer.Name.Trim
        Comp.MolWt = buffer.MolWt
        Comp.StdDensity.Value = buffer.StdDensity
        Comp.NBP.Value = buffer.Nbp
        Comp.WatsonK = buffer.WatsonK
        Comp.Pc.Value = buffer.pc
        Comp.Tc.Value = buffer.Tc
        Comp.Vc.Value = buffer.Vc
        Comp.Vchar.Value = buffer.Vchar
        Comp.Omega = buffer.Omega
        Comp.OmegaSRK = buffer.OmegaSRK
        Comp.Ha.Value = buffer.Ha
        Comp.Hb.Value = buffer.Hb
        Comp.Hc.Value = buffer.Hc
        Comp.Hd.Value = buffer.Hd
        Comp.He.Value = buffer.He
        Comp.Hf.Value = buffer.Hf
        Comp.S = buffer.S
        Comp.ViscA = buffer.ViscA
        Comp.ViscB = buffer.ViscB
        Comp.Type = CType(buffer.Type, Common.en_FluidType)
        Comp.Hypo = buffer.Hypothetical
        Comp.HeatOfCombustion = buffer.HeatOfCombustion
    End Sub

    ''' <summary>
    ''' Name of the model file the sources are imported from
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Property ModelFileName As String
        Get
            Return m_ModelFileName
        End Get
        Set(value As String)
            m_ModelFileName = value
        End Set
    End Property

    Public Property LocationIndex As Integer
        Get
            Return m_LocationIndex
        End Get
        Set(value As Integer)
            m_LocationIndex = value
        End Set
    End Property

    Public Property ScenarioSelected As List(Of Scenario)
        Get
            Return m_ScenarioSelected
        End Get
        Set(value As List(Of Scenario))
            m_ScenarioSelected = value
        End Set
    End Property

    Protected Sub RaiseProgressEvent(ByVal value As String)
        RaiseEvent ProgressEvent(value)
    End Sub

    Public Sub RaiseUpdateStatusEvent()
        RaiseEvent UpdateStatus()
    End Sub

    Protected Sub RaiseUnrecognizedPureComponentEvent(ByVal compName As String, ByRef result As Boolean)
        RaiseEvent UnrecognizedPureComponent(compName, result)
    End Sub

End Class
