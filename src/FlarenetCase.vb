Imports FnetResources
Imports AspenTech.EquipmentAnalysis.Models.Performancedb
Imports SizingCorrelation

'' Summary:
''   presentation interface to interact btw UI and core objects
<Serializable()>
Partial Public Class FlarenetCase
    Implements Runtime.Serialization.ISerializable, Runtime.Serialization.IDeserializationCallback


#Region "Members"

Public UnitOpManager As UnitOperationManager
Public CompManager As ComponentManager
Public ScenManager As ScenarioManager
Public ErrorMessageManager As New ErrorMessageManager

    Private m_IsDynamicMode As Boolean

    Private m_HoldMode As Boolean
    <NonSerialized()>
    Public CaseFileName As String = Nothing

    Public Messages As Message = New Message()

    Public AnnoManager As AnnotationManager

    Public listOpeningForms As List(Of String)
    Public ActiveTab As String
    Public Zooming As List(Of Single)

    Public PipeSizes As PipeSizeList

    Public Preferences As Preference
    Public DocumentationDescriptions As Documentation

    Private m_CurrentSolver As Solver
    ''' <summary>
    ''' Returned for pipe segments without a result; created on first use and reused.
    ''' </summary>
    Private m_EmptyResult As Result

#End Region

#Region "Operational Functions"



#Region "Property Accessor Functions"
    Public Property CurrentScenario() As Scenario
        Get
            Return ScenManager.CurrentScenario
        End Get
        Set(ByVal value As Scenario)
            ' Reassigning the same scenario instance does nothing.
            If Not ScenManager.CurrentScenario Is value Then
                ScenManager.CurrentScenario = value
            End If
        End Set
    End Property

    Public Property CurrentSolver() As Solver
        Get
            Return m_CurrentSolver
        End Get
        Set(ByVal value As Solver)
            ' Nothing is rejected; CloseCase clears m_CurrentSolver directly instead.
            If value Is Nothing Then
                Throw New NotSupportedException("Should call CloseCase method instead.")
            End If
            m_CurrentSolver = value
            ' Lets solver variable changes mark the case or its scenarios dirty.
            AddHandler (m_CurrentSolver).PropertyChanged, AddressOf Solver_PropertyChanged
        End Set
    End Property

    Default ReadOnly Property EmptyResult(ByVal scenName As String, _
                                   ByVal segName As String) _
                                   As Result
        Get
            ' One shared Result is reused for every call, and each call overwrites its names.
            ' A reference kept from an earlier call changes too, so callers must not hold it.
            If m_EmptyResult Is Nothing Then
                m_EmptyResult = New Result(String.Empty, String.Empty)
            End If
            m_EmptyResult.ScenarioName = scenName
            m_EmptyResult.SegmentName = segName

            Return m_EmptyResult
        End Get
    End Property

    Public Property IsDynamicMode() As Boolean
        Get
            Return m_IsDynamicMode
        End Get
        Set(ByVal value As Boolean)
            m_IsDynamicMode = value
        End Set
    End Property

    Public Property HoldMode() As Boolean
        Get
            Return m_HoldMode
        End Get
        Set(ByVal value As Boolean)
            m_HoldMode = value
        End Set
    End Property


#End Region

#Region "Forms synchronization "

    Public Event CurrentScenarioChanged()

    Public Sub SubmitCurrentScenarioChanges(ByVal sender As Object)
        RaiseEvent CurrentScenarioChanged()
    End Sub

#End Region

    Public Sub CloseCase()
        Me.UnitOpManager.Clear()
        ' Components are kept per property source, so both lists are cleared.
        Me.CompManager.Clear(Common.en_PropertySource.AspenProperties)
        Me.CompManager.Clear(Common.en_PropertySource.Native)
        Me.ScenManager.Clear()
        Me.ErrorMessageManager.Clear()

        If (Not Me.CurrentSolver Is Nothing) Then
            Me.CurrentSolver.ClearEngine()
            ' The handler is detached before the solver reference is dropped.
            RemoveHandler (Me.CurrentSolver).PropertyChanged, AddressOf Solver_PropertyChanged
        End If

        Me.m_CurrentSolver = Nothing
        Me.CurrentScenario = Nothing
        Me.CaseFileName = Nothing

        ' clear preference
        Me.Preferences = Nothing
        ' Restores the global unit dimension from saved settings, only when a "Units" setting
        ' exists.
        If (Not FnetResources.Properties.Settings.Default.Properties("Units") Is Nothing) Then
            XmlUtility.CurrentUnitDimenstion = CType(FnetResources.Properties.Settings.Default("Units"), Common.en_Units)
        End If


    End Sub

    Public Function IsNewCase() As Boolean
        ' An empty file name also counts as a new case.
        Return String.IsNullOrEmpty(Me.CaseFileName)

    End Function

    Public Function GetUnitOperationByUID(ByVal id As Guid) As UnitOperationBase
        Return Me.UnitOpManager.GetUnitOperationByUID(id)
    End Function

    Public Function GetUnitOperations(Of T As UnitOperationBase)() As IEnumerable(Of T)
        Dim uos As List(Of UnitOperationBase) = Me.GetUnitOps()
        ' Lazy query over the live list; it is filtered again each time it is enumerated.
        Dim result As IEnumerable(Of T) = uos.Where(Function(uo As UnitOperationBase) TypeOf uo Is T).Cast(Of T)()

        Return result
    End Function

    Public Function GetUnitOps() As List(Of UnitOperationBase)
        Return Me.UnitOpManager.UnitOpertionObjects
    End Function

    Public Function GetComponents() As List(Of Component)
        ' Returns only the components of the current PropertySource.
        Return Me.CompManager.Components(PropertySource)
    End Function

    Public Function GetBIP() As BIP
        Return Me.CompManager.BIP
    End Function

    Public Function GetScenarios() As IList(Of Scenario)
        Return Me.ScenManager.Scenarios
    End Function

    Public Function GetCurrentSolver() As Solver
        Return Me.CurrentSolver
    End Function

    Public Function GetAnnotations() As AnnotationManager
        Return Me.AnnoManager
    End Function

    Public Function GetCurrentUnit() As Common.en_Units
        Return m_CurrentUnit
    End Function

    Public Sub SetCurrentUnit(ByVal aUnit As Common.en_Units)
        m_CurrentUnit = aUnit
        ' Also updates the global XmlUtility unit dimension.
        XmlUtility.CurrentUnitDimenstion = m_CurrentUnit
    End Sub

    Public Sub UpdateRatedFlowForAllSourcesAllScenarios(ByVal Diagnostics As Boolean, Optional ByVal Must As Boolean = True)
        '' this function also handle diagnostics when switch from steady state to dynamic mode
        Dim Report As Sizing.UONameDelegate = Nothing
        ' Report stays Nothing when Diagnostics is False.
        If Diagnostics Then
            ' Without a UI context the report runs on the calling thread. Otherwise it is
            ' posted through uiContext to the UI thread.
            If Me.m_CurrentSolver.uiContext Is Nothing Then
                Report = Sub(uoName As String) Me.m_CurrentSolver.Update(New List(Of String) From {DiagnosticsLevel.Infrastructure, FnetResources.Resources.Status_Edit, uoName, String.Empty, String.Empty, String.Empty})
            Else
                Report = Sub(uoName As String) Me.m_CurrentSolver.uiContext.Post(AddressOf m_CurrentSolver.Update, New List(Of String) From {DiagnosticsLevel.Infrastructure, FnetResources.Resources.Status_Edit, uoName, String.Empty, String.Empty, String.Empty})
            End If
        End If
        '' this function is called from Sizing Dialog and will work on all scenarios. So ignore silentMode option
        Sizing.RateAllReliefValvesForAllScenarios(Must, Report)
    End Sub
    Public Sub UpdateSrcOutTempForAllSourcesAllScenarios()
        'Updates source outlet temperature for all scenarios after molecular weight update
        Me.ScenManager.DisableDirty()
        For Each uo As SourceBase In Me.GetUnitOps.OfType(Of SourceBase)()
            UpdateSourceOutTemp(uo)
        Next
        Me.ScenManager.EnableDirty()
        ' In SolveScenario enthalpy mode every scenario is marked dirty explicitly once the
        ' copy is finished.
        If (Me.CurrentSolver.Enthalpy = EnthalpyCalculationMode.SolveScenario) Then
            For Each s In Me.GetScenarios()
                s.Dirty = True
            Next
        End If
    End Sub

    Private Sub UpdateSourceOutTemp(ByVal uo As SourceBase)
        For Each s In Me.GetScenarios()
            Dim SD As SourceData = s.GetSourceData(uo.UID)
            Dim P As Pipe = CType(uo.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint), Pipe)
            If Not (P Is Nothing) Then
                ' Uses index 0, the pipe's start result, when the source connects at the pipe
                ' start; otherwise index 1, the end.
                Dim i As Integer = If(P.GetPositionByConnectionObject(uo) = ConnectionPosition.AtStartPoint, 0, 1)
                Dim R As Result = s.GetResult(P.UID)
                If Not (R Is Nothing) Then
                    ' A result of -32767 is skipped, so the stored outlet temperature is kept.
                    If R.Temperature(i).Value <> -32767 Then
                        SD.OutletTemperature.Value = R.Temperature(i).Value
                    End If
                End If
            End If
        Next
    End Sub

    Public Sub ProcessUpdateDialogResults()

        ' These flags are set through the public properties and are not saved with the case.
        If (Me.m_UpdateAPIRatingCode) Then
            'Update rating code
            Call Sizing.RefreshAllRatingMethods(Me.m_UpdateAPILiquidMethod)
        End If

        If (Me.m_RecalculateSources) Then
            'Recalculate sources
            Me.ScenManager.DisableDirty()
            ' Called with diagnostics off and Must False. Dirty tracking is disabled around
            ' it, so recalculation does not dirty scenarios.
            Me.UpdateRatedFlowForAllSourcesAllScenarios(False, False)
            Me.ScenManager.EnableDirty()
        End If

        If (Me.m_UpdateComponentDB) Then
            'Update ComponentDB
            Me.ScenManager.DisableDirty()
            ' Dirty tracking is disabled so replacing the component database does not dirty
            ' scenarios.
            Me.Preferences.DatabaseComponents = FnetResources.ResourceHelper.ComponentDatabase
            Me.ScenManager.EnableDirty()
        End If

    End Sub

#End Region

#Region "Data"

    Private m_CurrentUnit As Common.en_Units

    <NonSerialized()>
    Private m_IsDirty As Boolean
    Private m_PropertySource As Common.en_PropertySource
    Public Property IsDirty() As Boolean
        Get
            Return m_IsDirty
        End Get
        Set(ByVal value As Boolean)
            m_IsDirty = value
        End Set
    End Property

    Public Property PropertySource() As Common.en_PropertySource
        Get
            Return m_PropertySource
        End Get
        Set(ByVal value As Common.en_PropertySource)
            m_PropertySource = value
        End Set
    End Property

    Private m_WorkspaceXaml As String
    Public Property WorkspaceXaml() As String
        Get
            Return m_WorkspaceXaml
        End Get
        Set(ByVal value As String)
            m_WorkspaceXaml = value
        End Set
    End Property

    Private m_OldVersion As FlareSystemVersion
    Public Property OldVersion() As FlareSystemVersion
        Get
            Return m_OldVersion
        End Get
        Set(ByVal value As FlareSystemVersion)
            m_OldVersion = value
        End Set
    End Property

    <NonSerialized()>
    Private m_AskUpdateAPIRatingCode As Boolean

    Public Property AskUpdateAPIRatingCode() As Boolean
        Get
            Return m_AskUpdateAPIRatingCode
        End Get
        Set(ByVal value As Boolean)
            m_AskUpdateAPIRatingCode = value
        End Set
    End Property

    Public ReadOnly Property AskRecalculateSources() As Boolean
        Get
            ' Same condition as AskRecalculateNetwork: an old case that has at least one
            ' source.
            Return CaseFileUtility.IsOldCase(Me) AndAlso Me.GetUnitOperations(Of SourceBase).Count() > 0
        End Get
    End Property

    Public ReadOnly Property AskUpdateComponentDB() As Boolean
        Get
            Return Not Preferences.DBSupportForHeatOfCombustion
        End Get
    End Property

    Public ReadOnly Property AskRecalculateNetwork() As Boolean
        Get
            Return CaseFileUtility.IsOldCase(Me) AndAlso Me.GetUnitOperations(Of SourceBase).Count() > 0
        End Get
    End Property

    <NonSerialized()>
    Private m_UpdateAPIRatingCode As Boolean = False

    Public Property UpdateAPIRatingCode() As Boolean
        Get
            Return m_UpdateAPIRatingCode
        End Get
        Set(ByVal Value As Boolean)
            Me.m_UpdateAPIRatingCode = Value
        End Set
    End Property

    <NonSerialized()>
    Private m_UpdateAPILiquidMethod As Boolean = False

    Public Property UpdateAPILiquidMethod() As Boolean
        Get
            Return m_UpdateAPILiquidMethod
        End Get
        Set(ByVal Value As Boolean)
            Me.m_UpdateAPILiquidMethod = Value
        End Set
    End Property

    <NonSerialized()>
    Private m_RecalculateSources As Boolean = False

    Public Property RecalculateSources() As Boolean
        Get
            Return m_RecalculateSources
        End Get
        Set(ByVal Value As Boolean)
            Me.m_RecalculateSources = Value
        End Set
    End Property

    <NonSerialized()>
    Private m_UpdateComponentDB As Boolean = False

    Public Property UpdateComponentDB() As Boolean
        Get
            Return m_UpdateComponentDB
        End Get
        Set(ByVal Value As Boolean)
            Me.m_UpdateComponentDB = Value
        End Set
    End Property

    <NonSerialized()>
    Private m_RecalculateNetwork As Boolean = False

    Public Property RecalculateNetwork() As Boolean
        Get
            Return m_RecalculateNetwork
        End Get
        Set(ByVal Value As Boolean)
            Me.m_RecalculateNetwork = Value
        End Set
    End Property

    Public ReadOnly Property ShowUpdatePrompt() As Boolean
        Get
            ' OrElse stops at the first True, so later checks do not run once a prompt is
            ' needed.
            Return AskUpdateAPIRatingCode OrElse AskRecalculateSources OrElse AskRecalculateNetwork OrElse AskUpdateComponentDB
        End Get
    End Property

#End Region

    Public Sub New(Optional ByVal createSolver As Boolean = True)
        Me.PropertySource = Common.en_PropertySource.Native
        Me.UnitOpManager = New UnitOperationManager()
        Me.CompManager = New ComponentManager()
        Me.ScenManager = New ScenarioManager()
        Me.Preferences = New Preference()
        Me.DocumentationDescriptions = New Documentation()
        Me.AnnoManager = New AnnotationManager()
        Me.Messages = New Message()
        If createSolver Then
            ' With createSolver False, CurrentSolver stays Nothing until a solver is assigned.
            Me.CurrentSolver = objFactory.CreateSolver(Nothing)
        End If

        ' A new case counts as unsaved until it is written.
        m_IsDirty = True
    End Sub
#Region "serialization operations"

    Private Sub Solver_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' The changed property name selects the solver variable. Case dirtiness and scenario
        ' dirtiness are decided separately by its flags. PropertyByName is named because the
        ' solver's own default property is MinTemp.
        Dim p As SimVarBase = m_CurrentSolver.PropertyByName(e.PropertyName)
        If (p.ShouldDirtyCase) Then
            IsDirty = True
        End If
        If (p.ShouldDirtyScenario) Then
            ScenManager.SetDirtyStatus(True)
        End If
    End Sub

    Public Sub LoadPipeSizes()
        Dim oldUnits As Common.en_Units = Me.GetCurrentUnit()
        ' PipeSizeList is built while the Metric unit dimension is active; the caller's unit
        ' is restored afterwards.
        Me.SetCurrentUnit(Common.en_Units.Metric)
        Me.PipeSizes = New PipeSizeList()
        Me.SetCurrentUnit(oldUnits)
    End Sub

    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
        ByVal context As System.Runtime.Serialization.StreamingContext) _
        Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("propertysource", Me.PropertySource)
        info.AddValue("descriptions", Me.DocumentationDescriptions)
        info.AddValue("preferences", Me.Preferences)
        info.AddValue("components", Me.CompManager)
        info.AddValue("annotations", Me.AnnoManager)
        info.AddValue("pipesizes", Me.PipeSizes)
        info.AddValue("unitoperations", Me.UnitOpManager)
        info.AddValue("currentsolver", Me.CurrentSolver)
        info.AddValue("scenarios", Me.ScenManager)
        info.AddValue("zooming", Me.Zooming)
        info.AddValue("openingforms", Me.listOpeningForms)
        info.AddValue("activetab", Me.ActiveTab)
        info.AddValue("workspaceXaml", Me.WorkspaceXaml)
        info.AddValue("messages", Messages)
        ' Always stamps the running build's version, never OldVersion, so a resaved old case
        ' is read back as current.
        info.AddValue("version", New FlareSystemVersion) ''this line must be last line in GetObjectData()
    End Sub

    ''' <summary>
    ''' Members are read in two passes because the enumeration order of SerializationInfo is not
    ''' fixed, and "version" must be known before "pipesizes" is handled. Fields not set here
    ''' keep their defaults, so a loaded case starts with IsDirty False and CaseFileName
    ''' Nothing.
    ''' </summary>
    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
        ByVal context As System.Runtime.Serialization.StreamingContext)

        Dim ver As FlareSystemVersion = Nothing

        ' Deserializes the other class members
        Dim en As System.Runtime.Serialization.SerializationInfoEnumerator = info.GetEnumerator()
        en.Reset()
        While en.MoveNext()
            If en.Name = "version" Then
                ver = CType(en.Value, FlareSystemVersion)
            End If
        End While
        ' A case from a newer major version is refused. Returning here leaves every member
        ' except ErrorMessageManager and Messages as Nothing, so callers must not use the
        ' object as a normal case.
        If (CaseFileUtility.CaseInNewerVersion(ver, New FlareSystemVersion())) Then
            MessageBox.Show(Resources.Case_Saved_In_Newer_Version)
            Return
        End If

        en.Reset()
        While en.MoveNext()
            Select Case (en.Name)
                Case "propertysource"
                    Me.PropertySource = CType(en.Value, Common.en_PropertySource)
                Case "unitoperations"
                    Me.UnitOpManager = DirectCast(en.Value, UnitOperationManager)
                Case "components"
                    BackgroundWorkerMessageTransmitter.SendMessage(New String() {Resources.Status_Loading, "Components"})
                    Me.CompManager = DirectCast(en.Value, ComponentManager)
                Case "scenarios"
                    Me.ScenManager = DirectCast(en.Value, ScenarioManager)
                Case "annotations"
                    BackgroundWorkerMessageTransmitter.SendMessage(New String() {Resources.Status_Loading, "Annotations"})
                    Me.AnnoManager = DirectCast(en.Value, AnnotationManager)
                Case "currentsolver"
                    BackgroundWorkerMessageTransmitter.SendMessage(New String() {Resources.Status_Loading, "Engine"})
                    ' Assigned through the property so Solver_PropertyChanged is attached to
                    ' the loaded solver.
                    Me.CurrentSolver = DirectCast(en.Value, Solver)
                Case "preferences"
                    BackgroundWorkerMessageTransmitter.SendMessage(New String() {Resources.Status_Loading, "Preferences"})
                    Me.Preferences = DirectCast(en.Value, Preference)

                    ' Sets the global XmlUtility unit dimension during load, before other
                    ' members that may read it are processed.
                    Me.SetCurrentUnit(Me.Preferences.Units)


                Case "openingforms"
                    Me.listOpeningForms = DirectCast(en.Value, List(Of String))
                Case "activetab"
                    Me.ActiveTab = CType(en.Value, String)
                Case "zooming"
                    Me.Zooming = CType(en.Value, List(Of Single))
                Case "workspaceXaml"
                    Me.WorkspaceXaml = CType(en.Value, String)
                Case "descriptions"
                    BackgroundWorkerMessageTransmitter.SendMessage(New String() {Resources.Status_Loading, "Documentation"})
                    Me.DocumentationDescriptions = DirectCast(en.Value, Documentation)
                Case "pipesizes"
                    BackgroundWorkerMessageTransmitter.SendMessage(New String() {Resources.Status_Loading, "Pipe Class"})
                    Me.PipeSizes = DirectCast(en.Value, PipeSizeList)
                    ' ver is Nothing when the stream had no "version" entry; only then are the
                    ' stored sizes rebuilt from the Metric pipe list.
                    If ver Is Nothing Then
                        'In case of invalid version or 3.7.0 version, pipe sizes need to be reloaded to exclude sizes not contained in METRICpipering.xml 
                        LoadPipeSizes()
                    End If
                Case "messages"
                    BackgroundWorkerMessageTransmitter.SendMessage(New String() {Resources.Status_Loading, "Messages"})
                    Me.Messages = DirectCast(en.Value, Message)
                Case "version"
                    Me.m_OldVersion = DirectCast(en.Value, FlareSystemVersion)
            End Select
        End While
    End Sub

#End Region

    Public Sub OnDeserialization(ByVal sender As Object) _
    Implements Runtime.Serialization.IDeserializationCallback.OnDeserialization

        ' m_CurrentUnit is not written by GetObjectData, so it is taken from the loaded
        ' preferences.
        Me.m_CurrentUnit = Me.Preferences.Units

    End Sub
    ''' <summary>
    '''The order of serialization doesn't seem to be constant, so the model option fix-ups
    '''are invoked through a public member method once the unit operations are available.
    '''</summary>
    ''' <remarks></remarks>
    Public Sub FixupInconsistentModelOptions()
        ' VLE method fix-ups run before pressure drop fix-ups.
        FixUpInconsistentVLEMEthod(True)
        FixUpInconsistentPresDropMEthod()
    End Sub
    Friend Sub FixUpInconsistentVLEMEthod(onrecall As Boolean)
        ' Acts on the unit operations reached through FlarenetApplication.Instance, not on Me.
        For Each p As Pipe In FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe)()
            p.FixUpInconsistentVLEMEthod(onrecall)
        Next
        ''Hydrocarbon/Water vapor Kvle should be handled the same way as liquid Kvle
        'Added to handle JT pipe model
        For Each uo As SourceBase In FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)
            uo.FixUpInconsistentVLEMEthod(onrecall)
        Next
    End Sub

    Friend Sub FixUpInconsistentPresDropMEthod()
        ' Like FixUpInconsistentVLEMEthod, this uses FlarenetApplication.Instance rather than
        ' Me.
        For Each p As Pipe In FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe)()
            p.FixupInconsistentPresDropMEthod()
        Next
    End Sub
End Class

<Serializable()>
Public Class FlareSystemVersion
    Private m_Version1 As Integer 'Major revision
    Private m_Version2 As Integer 'Minor Revision
    Private m_Version3 As Integer
    Private m_Version4 As Integer
    Private Const mHeader As String = "AFSAVERSION"

    Public Sub New()
        ' Yields major 38, minor 0, then 0 and 380 in the two remaining fields.
        Dim Ver() As String = "38.0.0.380".Split(CChar("."))
        m_Version1 = Integer.Parse(Ver(0))
        m_Version2 = Integer.Parse(Ver(1))
        m_Version3 = Integer.Parse(Ver(2))
        m_Version4 = Integer.Parse(Ver(3))
    End Sub
    Public Sub New(ByVal assemblyversion As String)
        ' The string needs at least four dot-separated integers. Fewer parts throw
        ' IndexOutOfRangeException, and non-numeric parts throw FormatException.
        Dim ver() As String = assemblyversion.Split(CChar("."))
        m_Version1 = Integer.Parse(ver(0))
        m_Version2 = Integer.Parse(ver(1))
        m_Version3 = Integer.Parse(ver(2))
        m_Version4 = Integer.Parse(ver(3))
    End Sub
    Friend Sub New(ByVal MajorRevision As Integer)
        m_Version1 = MajorRevision
        m_Version2 = 0
        m_Version3 = 0
        m_Version4 = 0
    End Sub

    Public Shared Operator >(ByVal ver1 As FlareSystemVersion, ByVal ver2 As FlareSystemVersion) As Boolean
        If ver1.m_Version1 <= ver2.m_Version1 Then
            Return False
        Else
            Return True
        End If
    End Operator
    ''' <summary>
    ''' Same major-only rule as operator &gt;.
    ''' </summary>
    Public Shared Operator <(ByVal ver1 As FlareSystemVersion, ByVal ver2 As FlareSystemVersion) As Boolean
        If ver1.m_Version1 >= ver2.m_Version1 Then
            Return False
        Else
            Return True
        End If
    End Operator

    Public Sub ReadFromFile(ByVal fs As IO.FileStream)
        ' The reader is not disposed, so fs stays open and positioned just after the version
        ' block.
        Dim br As New IO.BinaryReader(fs)
        ' Layout matches WriteToFile: the header characters, then four Int32 values in order.
        ' With the default UTF-8 encoding that is 11 + 4 * 4 = 27 bytes. The header text is
        ' read and not compared.
        Dim header As String = New String(br.ReadChars(mHeader.Length))
        m_Version1 = br.ReadInt32
        m_Version2 = br.ReadInt32
        m_Version3 = br.ReadInt32
        m_Version4 = br.ReadInt32
    End Sub

    Public Sub WriteToFile(ByVal fs As IO.FileStream)
        ' Not disposed, so fs stays open for the caller to keep writing.
        Dim bw As New IO.BinaryWriter(fs)

        bw.Write(mHeader.ToCharArray())
        bw.Write(m_Version1)
        bw.Write(m_Version2)
        bw.Write(m_Version3)
        bw.Write(m_Version4)

    End Sub


End Class
