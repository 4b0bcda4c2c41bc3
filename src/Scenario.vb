' Holds one scenario's settings together with its child records for each unit operation: source
' data, pipe input data, results, detailed results, separator data and choke results. Every child
' set except the choke results, which sit in a list, is a dictionary keyed by the unit operation's
' UID. Children are stored with the Add methods and hooked with the matching Register method.
' Their PropertyChanged handlers mark the current case or this scenario dirty, and setting Dirty
' to True clears every result. The child sets follow the application's unit operations at
' construction, when CollectDetailedResults changes, and in RecallFixUp after loading. The class
' saves itself through GetObjectData and the serialization constructor, and it moves data to and
' from XML with GetXMLData and SetXMLData.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Fnetutilities.Common
Imports FnetResources
Imports FlarenetFramework.XmlUtility
Imports FlarenetConstants

<Serializable()> Public Class Scenario
    Inherits Fnetutilities.BaseObject

#Region "Members"

#Region "SimVars"
    ''' <summary>
    ''' Each setting is a SimVar created in InitializeSimVars. Some properties below unwrap the
    ''' value, while others hand out the SimVar itself so callers can reach its InternalValue.
    ''' </summary>
    Private m_Name As SimVars.StringSimVar
    Private m_OptionVelConstr As SimVars.EnumSimVar(Of en_VelConstraintOption)
    Private m_Done As SimVars.BooleanSimVar
    Private m_HeadMach As SimVars.DoubleSimVar
    Private m_HeadVapVel As SimVars.DoubleSimVar
    Private m_HeadLiqVel As SimVars.DoubleSimVar
    Private m_HeadRv2 As SimVars.DoubleSimVar
    Private m_HeadNoise As SimVars.DoubleSimVar
    Private m_TailMach As SimVars.DoubleSimVar
    Private m_TailVapVel As SimVars.DoubleSimVar
    Private m_TailLiqVel As SimVars.DoubleSimVar
    Private m_TailRv2 As SimVars.DoubleSimVar
    Private m_TailNoise As SimVars.DoubleSimVar
    Private m_Pressure As SimVars.DoubleSimVar
    Private m_CalculateMe As SimVars.BooleanSimVar
    Private m_AmbTemp As SimVars.DoubleSimVar
    Private m_CollectDetailedResults As SimVars.BooleanSimVar
#End Region

    ''' <summary>
    ''' Stays unassigned until UID is first read or the serialization constructor restores it.
    ''' GetObjectData writes the field exactly as it is.
    ''' </summary>
    Private m_UniqueID As System.Guid
    ''' <summary>
    ''' Raised only through RaiseScenarioChangedEvent. Marked NonSerialized so that subscribers are
    ''' not saved with the scenario.
    ''' </summary>
    <NonSerialized()> Public Event ScenarioChangedEvent()
    ''' <summary>
    ''' Keyed by the UID of the source unit operation. GetObjectData writes the entries in
    ''' enumeration order, and the serialization constructor adds them back in that order.
    ''' </summary>
    Private m_SourceData As Dictionary(Of System.Guid, SourceData) = New Dictionary(Of System.Guid, SourceData)  ' Sourcedata should be in order they where created 
    ''' <summary>
    ''' Uses the same ids as m_InputData. This lets CleanupResultData and
    ''' DeleteResultWithoutEstimates look up the pipe's input data with a result's key.
    ''' </summary>
    Private m_ResultData As Dictionary(Of System.Guid, Result) = New Dictionary(Of System.Guid, Result)  ' ResultData should be in order they where created 
    ''' <summary>
    ''' Holds entries only for pipes, and only while CollectDetailedResults is on or when the
    ''' constructor is asked for them.
    ''' </summary>
    Private m_DetailResultData As Dictionary(Of System.Guid, DetailedResult) = New Dictionary(Of System.Guid, DetailedResult)
    ''' <summary>
    ''' Holds one ScenarioInputData per pipe UID. Both Estimates and InputData expose these same
    ''' objects.
    ''' </summary>
    Private m_InputData As Dictionary(Of System.Guid, ScenarioInputData) = New Dictionary(Of System.Guid, ScenarioInputData)
    ''' <summary>
    ''' Keyed by the UID of each horizontal or vertical separator.
    ''' </summary>
    Private m_SeparatorData As Dictionary(Of System.Guid, SeparatorData) = New Dictionary(Of System.Guid, SeparatorData)
    ''' <summary>
    ''' Choke results have no key. UpdateInternalChokeResultData finds them by unit op, inlet and
    ''' outlet names, and ClearResults empties the list.
    ''' </summary>
    Private m_InternalChokeResultData As List(Of ChokeResultData) = New List(Of ChokeResultData)
    ''' <summary>
    ''' Starts as True, so a new scenario counts as having no valid results until something sets
    ''' Dirty to False.
    ''' </summary>
    Private m_Dirty As Boolean = True
    <NonSerialized()> Private m_IsReady As Boolean  ' No need to save that
    <NonSerialized()> Private m_Update As Boolean = False
#End Region


    ''' <summary>
    ''' Creates child records for every unit operation that is currently in the application. Pipes
    ''' get input data, plus detailed results when requested. Sources get source data, and
    ''' horizontal or vertical separators get separator data. The entries added here are not hooked
    ''' with the Register methods. No Result entries are created here, because m_ResultData is
    ''' filled only by UpdateResult and by deserialization.
    ''' </summary>
    Public Sub New(Optional addSourceAndResult As Boolean = True, Optional addDetailedResult As Boolean = False)
        ' Replaces some -32767 defaults from InitializeSimVars. The Mach limits become 0.3 at the
        ' head and 0.5 at the tail, noise becomes 100 at both ends, and the velocity constraint
        ' becomes Mixture. Pressure and ambient temperature are set to -32767 again, this time
        ' through Value.
        m_HeadMach.InternalValue = 0.3
        m_HeadNoise.InternalValue = 100.0
        m_TailMach.InternalValue = 0.5
        m_TailNoise.InternalValue = 100.0
        m_OptionVelConstr.Value = en_VelConstraintOption.Mixture
        m_Pressure.Value = -32767
        m_AmbTemp.Value = -32767

        If addSourceAndResult Then
            For Each uo As UnitOperationBase In FlarenetApplication.Instance.GetUnitOps()
                If TypeOf uo Is Pipe Then
                    AddScenarioInputs(uo.UID, CreateScenarioInputs(uo))
                    ' CollectDetailedResults still holds its initial False at this point, so
                    ' detailed results come only from addDetailedResult.
                    If (Me.CollectDetailedResults = True) OrElse (addDetailedResult = True) Then
                        Me.AddDetailedResult(uo.UID, CreateDetailedResult(uo))
                    End If
                ElseIf TypeOf uo Is SourceBase Then
                    AddSourceData(uo.UID, CreateSourceData(uo))
                ElseIf TypeOf uo Is HorizontalSeparator OrElse TypeOf uo Is VerticalSeparator Then
                    AddSeparatorData(uo.UID, CreateSeparatorData(uo))
                End If
            Next
        End If
    End Sub

#Region "Properties"

    ''' <summary>
    ''' A different name is pushed into the ScenarioName of every child record except the choke
    ''' results, and then the change notification is raised. Assigning the current name does
    ''' nothing.
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_Name.Value
        End Get
        Set(ByVal Value As String)
            If m_Name.Value <> Value Then
                m_Name.Value = Value

                For Each sd As SourceData In m_SourceData.Values
                    sd.ScenarioName = Value
                Next

                For Each r As Result In m_ResultData.Values
                    r.ScenarioName = Value
                Next

                For Each d As DetailedResult In m_DetailResultData.Values
                    d.ScenarioName = Value
                Next

                For Each i As ScenarioInputData In m_InputData.Values
                    i.ScenarioName = Value
                Next

                For Each sp As SeparatorData In m_SeparatorData.Values
                    sp.ScenarioName = Value
                Next

                OnPropertyChanged("Name")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only a change of value has any effect, and nothing happens at all while the scenario
    ''' manager's SuppressDirtyFlag is set. Turning the flag on outside hold mode clears every
    ''' result, the case messages and the status bar, and marks the case dirty. Turning it on in
    ''' hold mode, or turning it off, only stores the value. CopyFrom writes m_Dirty directly and so
    ''' skips all of this.
    ''' </summary>
    <Excluded()> Public Property Dirty() As Boolean
        Get
            Return m_Dirty
        End Get
        Set(ByVal Value As Boolean)
            If FlarenetApplication.Instance.CurrentCase.ScenManager.SuppressDirtyFlag Then Exit Property
            If m_Dirty <> Value Then
                m_Dirty = Value

                If Value Then
                    If FlarenetApplication.Instance.CurrentCase.HoldMode = False Then
                        ' Besides clearing each child's results, this also removes every choke
                        ' result entry.
                        ClearResults()
                        'Remove all messages corresponding to sourcedata as per case 609629, 509738, 642461, 693346
                        FlarenetApplication.Instance.CurrentCase.Messages.ClearMessages()
                        ' Update StatusBar
                        ChangeStatusBar.RaiseInitialStatusEvent()
                        FlarenetApplication.Instance.CurrentCase.IsDirty = True
                    End If
                End If
            End If
        End Set
    End Property

    Public Property OptionVelConstr() As en_VelConstraintOption
        Get
            Return m_OptionVelConstr.Value
        End Get
        Set(ByVal Value As en_VelConstraintOption)
            m_OptionVelConstr.Value = Value
        End Set
    End Property

    Public Property Done() As Boolean
        Get
            Return m_Done.Value
        End Get
        Set(ByVal Value As Boolean)
            m_Done.Value = Value
        End Set
    End Property

#Region "Head"

    Public Property HeadMach() As Double
        Get
            Return m_HeadMach.Value
        End Get
        Set(ByVal Value As Double)
            m_HeadMach.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' The velocity, Rv2 and noise limits are returned as SimVars, not as numbers. CopyFrom reads
    ''' their InternalValue through these getters.
    ''' </summary>
    Public ReadOnly Property HeadVapVel() As SimVars.DoubleSimVar
        Get
            Return m_HeadVapVel
        End Get
    End Property

    Public ReadOnly Property HeadLiqVel() As SimVars.DoubleSimVar
        Get
            Return m_HeadLiqVel
        End Get
    End Property

    Public ReadOnly Property HeadRv2() As SimVars.DoubleSimVar
        Get
            Return m_HeadRv2
        End Get
    End Property

    Public ReadOnly Property HeadNoise() As SimVars.DoubleSimVar
        Get
            Return m_HeadNoise
        End Get
    End Property

#End Region

#Region "Tail"
    Public Property TailMach() As Double
        Get
            Return m_TailMach.Value
        End Get
        Set(ByVal Value As Double)
            m_TailMach.Value = Value
        End Set
    End Property

    Public ReadOnly Property TailVapVel() As SimVars.DoubleSimVar
        Get
            Return m_TailVapVel
        End Get
    End Property

    Public ReadOnly Property TailLiqVel() As SimVars.DoubleSimVar
        Get
            Return m_TailLiqVel
        End Get
    End Property

    Public ReadOnly Property TailRv2() As SimVars.DoubleSimVar
        Get
            Return m_TailRv2
        End Get
    End Property

    Public ReadOnly Property TailNoise() As SimVars.DoubleSimVar
        Get
            Return m_TailNoise
        End Get
    End Property

#End Region

    Public ReadOnly Property Pressure() As SimVars.DoubleSimVar
        Get
            Return m_Pressure
        End Get
    End Property

    ''' <summary>
    ''' DoMe reads this flag when the solver runs only the selected scenarios.
    ''' </summary>
    Public Property CalculateMe() As Boolean
        Get
            Return m_CalculateMe.Value
        End Get
        Set(value As Boolean)
            m_CalculateMe.Value = value
        End Set
    End Property

    Public ReadOnly Property AmbientTemperature() As SimVars.DoubleSimVar
        Get
            Return m_AmbTemp
        End Get
    End Property

    ''' <summary>
    ''' Toggling this rebuilds the detailed result set for every pipe in the application. Turning it
    ''' on adds a fresh DetailedResult per pipe, and turning it off removes each one and unhooks its
    ''' handler. Dictionary.Add throws when a pipe already has an entry, so turning it on expects no
    ''' detailed results to be present. The early exit means that writing the current value changes
    ''' nothing.
    ''' </summary>
    Public Property CollectDetailedResults() As Boolean
        Get
            Return m_CollectDetailedResults.Value
        End Get
        Set(ByVal value As Boolean)
            If m_CollectDetailedResults.Value = value Then Exit Property

            ' Update SimVar
            m_CollectDetailedResults.Value = value

            ' Update Dictionary based on SimVar
            For Each uo As UnitOperationBase In FlarenetApplication.Instance.GetUnitOps()
                If TypeOf uo Is Pipe Then
                    If m_CollectDetailedResults.Value Then
                        AddDetailedResult(uo.UID, CreateDetailedResult(uo))
                    Else
                        RemoveDetailedResult(uo.UID)
                    End If
                End If
            Next
        End Set
    End Property

#Region "Non-serialized properties"
    ''' <summary>
    ''' Creates the id on the first read when none has been assigned yet, and keeps it after that.
    ''' </summary>
    <Excluded()> Public ReadOnly Property UID() As System.Guid
        Get
            If m_UniqueID = Guid.Empty Then
                m_UniqueID = Guid.NewGuid()
            End If
            Return m_UniqueID
        End Get
    End Property

    <Excluded()> Public Property IsReady() As Boolean
        Get
            Return m_IsReady
        End Get
        Set(ByVal value As Boolean)
            m_IsReady = value
        End Set
    End Property

    <Excluded()> Public Property Update() As Boolean
        Get
            Return m_Update
        End Get
        Set(ByVal value As Boolean)
            m_Update = value
        End Set
    End Property

    ''' <summary>
    ''' True only when the scenario is not dirty and detailed results are being collected. For
    ''' example, a clean scenario with CollectDetailedResults off still returns False.
    ''' </summary>
    <Excluded()> Public ReadOnly Property IsReadyForDynamics() As Boolean
        Get
            Dim readyToRun As Boolean = True

            ' Simulation cannot be ready if the scenario is dirty.
            If Me.Dirty Then
                readyToRun = False
            ElseIf Not Me.CollectDetailedResults Then
                readyToRun = False
            End If

            Return readyToRun
        End Get
    End Property

    ''' <summary>
    ''' Also requires an active dynamic source. VB And evaluates both properties even when the first
    ''' one is False.
    ''' </summary>
    <Excluded()> Public ReadOnly Property CanStartDynamics() As Boolean
        Get
            Return IsReadyForDynamics And HasActiveDynamicSources
        End Get
    End Property

    ''' <summary>
    ''' For each source data that is not ignored, finds the first SourceBase unit op whose Name
    ''' equals the data's SourceName. The result is True as soon as one such match has an active
    ''' DynamicBoundary. A later unit op with the same name is not checked. Source data without a
    ''' matching unit op counts as inactive, and a scenario with no source data returns False.
    ''' </summary>
    <Excluded()> Public ReadOnly Property HasActiveDynamicSources() As Boolean
        Get
            Dim bHasActiveSources As Boolean = False
            For Each sd As SourceData In Me.SourceData
                If Not sd.Ignored Then
                    For Each src As SourceBase In FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)
                        If src.Name = sd.SourceName Then
                            If src.DynamicBoundary.IsActive Then
                                bHasActiveSources = True
                                Exit For
                            Else
                                ' Stops at the first name match, whether or not its boundary is
                                ' active.
                                Exit For
                            End If
                        End If
                    Next
                End If
                If bHasActiveSources Then Exit For
            Next

            Return bHasActiveSources
        End Get
    End Property

#Region "IDs"
    ''' <summary>
    ''' These id lists are fresh copies, so callers can iterate them while the dictionaries change,
    ''' as RecallFixUp does.
    ''' </summary>
    <Excluded()> Public ReadOnly Property SourceDataIDs() As IList(Of Guid)
        Get
            Return m_SourceData.Keys.ToList
        End Get
    End Property
    <Excluded()> Public ReadOnly Property ResultIDs() As IList(Of Guid)
        Get
            Return m_ResultData.Keys.ToList
        End Get
    End Property
    <Excluded()> Public ReadOnly Property DetailedResultIDs() As IList(Of Guid)
        Get
            Return m_DetailResultData.Keys.ToList
        End Get
    End Property
    <Excluded()> Public ReadOnly Property ScenarioInputIDs() As IList(Of Guid)
        Get
            Return m_InputData.Keys.ToList
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The lists are copies, but the child objects inside them are the live ones, so changes to
    ''' those objects reach the scenario.
    ''' </summary>
    Public ReadOnly Property SourceData() As IList(Of SourceData)
        Get
            Return m_SourceData.Values.ToList
        End Get
    End Property

    ''' <summary>
    ''' Returns the same objects as InputData.
    ''' </summary>
    Public ReadOnly Property Estimates() As IList(Of ScenarioInputData)
        Get
            Return m_InputData.Values.ToList()
        End Get
    End Property

    <Excluded()> Public ReadOnly Property Results() As IList(Of Result)
        Get
            Return m_ResultData.Values.ToList
        End Get
    End Property

    <Excluded()> Public ReadOnly Property DetailedResults() As IList(Of DetailedResult)
        Get
            Return m_DetailResultData.Values.ToList
        End Get
    End Property

    Public ReadOnly Property InputData() As IList(Of ScenarioInputData)
        Get
            Return m_InputData.Values.ToList
        End Get
    End Property

    Public ReadOnly Property SeparatorData() As IList(Of SeparatorData)
        Get
            Return m_SeparatorData.Values.ToList
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other collections, this returns the live list itself. Changes made by a caller
    ''' alter the scenario directly and bypass the Register and Remove methods.
    ''' </summary>
    Public ReadOnly Property InternalChokeResultData() As IList(Of ChokeResultData)
        Get
            Return m_InternalChokeResultData
        End Get
    End Property
#End Region
#End Region

#Region "Public methods"

    ''' <summary>
    ''' Each Get method returns Nothing for an unknown id. CopyFrom passes that Nothing on to the
    ''' child's CopyFrom.
    ''' </summary>
    Public Function GetSourceData(ByVal id As Guid) As SourceData
        If m_SourceData.Keys.Contains(id) Then
            Return m_SourceData.Item(id)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetResult(ByVal id As Guid) As Result
        If m_ResultData.Keys.Contains(id) Then
            Return m_ResultData.Item(id)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetDetailedResult(ByVal id As Guid) As DetailedResult
        If m_DetailResultData.Keys.Contains(id) Then
            Return m_DetailResultData.Item(id)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetScenarioInputs(ByVal id As Guid) As ScenarioInputData
        If m_InputData.Keys.Contains(id) Then
            Return m_InputData.Item(id)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetSeparatorData(ByVal id As Guid) As SeparatorData
        If m_SeparatorData.ContainsKey(id) Then
            Return m_SeparatorData.Item(id)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Resolves id to a unit operation, then returns every choke result whose UnitOpName equals
    ''' that unit op's name. The id itself is never compared with the choke data.
    ''' </summary>
    Public Function GetInternalChokeResultData(id As Guid) As List(Of ChokeResultData)
        Dim chokeOp As UnitOperationBase = FlarenetApplication.Instance.GetUnitOps().Find(Function(op) op.UID = id)
        Return m_InternalChokeResultData.FindAll(Function(chk) (Not chk Is Nothing) And chk.UnitOpName.Equals(chokeOp.Name))
    End Function

    ''' <summary>
    ''' Replaces or inserts an entry. An existing entry is unhooked and removed, and then the new
    ''' object is added and hooked. Passing the stored object again under its own key therefore
    ''' leaves its handler count unchanged. Returns True only when an entry was replaced.
    ''' </summary>
    Public Function UpdateSourceData(ByVal id As Guid, ByVal sourceData As SourceData) As Boolean
        Dim Retval As Boolean

        If m_SourceData.Keys.Contains(id) Then
            RemoveSourceData(id)
            Retval = True
        End If

        AddSourceData(id, sourceData)
        RegisterSourceData(sourceData)

        Return Retval

    End Function

    ''' <summary>
    ''' Follows the same pattern but returns nothing. Passing Nothing removes the old result and
    ''' stores nothing, because AddResult and RegisterResultData both skip Nothing.
    ''' </summary>
    Public Sub UpdateResult(ByVal id As Guid, ByVal resultData As Result)

        If m_ResultData.Keys.Contains(id) Then
            RemoveResult(id)
        End If

        AddResult(id, resultData)
        RegisterResultData(resultData)
    End Sub

    ''' <summary>
    ''' Follows the replace-or-insert pattern. Unlike AddDetailedResult on its own, this also hooks
    ''' the handler.
    ''' </summary>
    Public Function UpdateDetailedResult(ByVal id As Guid, ByVal resultData As DetailedResult) As Boolean
        Dim Retval As Boolean

        If m_DetailResultData.Keys.Contains(id) Then
            RemoveDetailedResult(id)
            Retval = True
        End If
        AddDetailedResult(id, resultData)
        RegisterDetailedResultData(resultData)

        Return Retval
    End Function

    Public Function UpdateScenarioInputs(ByVal id As Guid, ByVal estimates As ScenarioInputData) As Boolean
        Dim Retval As Boolean

        If m_InputData.Keys.Contains(id) Then
            RemoveScenarioInputs(id)
            Retval = True
        End If

        AddScenarioInputs(id, estimates)
        RegisterScenarioInputs(estimates)

        Return Retval
    End Function

    ''' <summary>
    ''' Used by RecallFixUp for every separator, so an existing record is unhooked and then hooked
    ''' again.
    ''' </summary>
    Public Function UpdateSeparatorData(ByVal id As Guid, ByVal separatorData As SeparatorData) As Boolean
        Dim Retval As Boolean

        If m_SeparatorData.Keys.Contains(id) Then
            RemoveSeparatorData(id)
            Retval = True
        End If

        AddSeparatorData(id, separatorData)
        RegisterSeparatorData(separatorData)

        Return Retval
    End Function

    ''' <summary>
    ''' A choke result is identified by its unit op, inlet and outlet names taken together. If
    ''' several stored entries match, only the last one found is replaced. The new object is
    ''' appended at the end of the list, so a replacement moves the entry to the end.
    ''' </summary>
    Public Function UpdateInternalChokeResultData(chokeresData As ChokeResultData) As Boolean
        Dim Retval As Boolean
        Dim oldChokeData As ChokeResultData = Nothing
        For Each op As ChokeResultData In m_InternalChokeResultData
            If op.UnitOpName.Equals(chokeresData.UnitOpName) AndAlso
               op.InletOpName.Equals(chokeresData.InletOpName) AndAlso
               op.OutletOpName.Equals(chokeresData.OutletOpName) Then
                oldChokeData = op
            End If
        Next

        If Not oldChokeData Is Nothing Then
            RemoveInternalChokeResultData(oldChokeData)
        End If
        AddInternalChokeResultData(chokeresData)
        RegisterInternalChokeResultData(chokeresData)

        Return Retval
    End Function

    ''' <summary>
    ''' ContainsValue uses the type's equality, while Single matches by reference. Single throws if
    ''' the same instance is stored under two keys. When the object is absent, the method returns
    ''' Nothing, which is the default Guid.
    ''' </summary>
    Public Function GetSourceDataId(ByVal sourceData As SourceData) As Guid
        If Not m_SourceData.ContainsValue(sourceData) Then
            Return Nothing
        End If
        Return m_SourceData.Single(Function(pair) pair.Value Is sourceData).Key
    End Function

    Public Function GetResultId(ByVal result As Result) As Guid
        If Not m_ResultData.ContainsValue(result) Then
            Return Nothing
        End If
        Return m_ResultData.Single(Function(pair) pair.Value Is result).Key
    End Function

    Public Function GetDetailedResultId(ByVal result As DetailedResult) As Guid
        If Not m_DetailResultData.ContainsValue(result) Then
            Return Nothing
        End If
        Return m_DetailResultData.Single(Function(pair) pair.Value Is result).Key
    End Function

    Public Function GetScenarioInputsId(ByVal estimate As ScenarioInputData) As Guid
        If Not m_InputData.ContainsValue(estimate) Then
            Return Nothing
        End If
        Return m_InputData.Single(Function(p) p.Value Is estimate).Key
    End Function

    ''' <summary>
    ''' The Create methods only build a child stamped with the current scenario Name and the unit
    ''' operation's name. Storing and hooking that child is left to Add and Register, or to an
    ''' Update method.
    ''' </summary>
    Public Function CreateSourceData(ByVal uo As UnitOperationBase) As SourceData
        Dim sd As SourceData = New SourceData(Name, uo.Name)
        Return sd
    End Function

    Public Function CreateResult(ByVal uo As UnitOperationBase) As Result
        Dim r As Result = New Result(Name, uo.Name)
        Return r
    End Function

    Public Function CreateDetailedResult(ByVal uo As UnitOperationBase) As DetailedResult
        Dim r As DetailedResult = New DetailedResult(Name, uo.Name)
        Return r
    End Function

    Public Function CreateScenarioInputs(ByVal uo As UnitOperationBase) As ScenarioInputData
        Dim e As ScenarioInputData = New ScenarioInputData(Name, uo.Name)
        Return e
    End Function

    Public Function CreateSeparatorData(ByVal uo As UnitOperationBase) As SeparatorData
        Dim sep As SeparatorData = New SeparatorData(Name, uo.Name)
        Return sep
    End Function

    ''' <summary>
    ''' Dictionary.Add throws on a key that is already present, and none of the Add methods hook
    ''' PropertyChanged. The Update methods replace and hook an entry in one step.
    ''' </summary>
    Public Sub AddSourceData(ByVal id As Guid, ByVal sourceData As SourceData)
        m_SourceData.Add(id, sourceData)
    End Sub

    ''' <summary>
    ''' A Nothing result is ignored without any error.
    ''' </summary>
    Private Sub AddResult(ByVal id As Guid, ByVal resultData As Result)

        If resultData IsNot Nothing Then
            m_ResultData.Add(id, resultData)
        End If
    End Sub

    Public Sub AddDetailedResult(ByVal id As Guid, ByVal resultData As DetailedResult)
        m_DetailResultData.Add(id, resultData)
    End Sub

    Public Sub AddScenarioInputs(ByVal id As Guid, ByVal estimate As ScenarioInputData)
        m_InputData.Add(id, estimate)
    End Sub

    Public Sub AddSeparatorData(ByVal id As Guid, ByVal separatorData As SeparatorData)
        m_SeparatorData.Add(id, separatorData)
    End Sub

    ''' <summary>
    ''' The list accepts duplicates. Only UpdateInternalChokeResultData checks for an existing match
    ''' first.
    ''' </summary>
    Public Sub AddInternalChokeResultData(ByVal chokeresData As ChokeResultData)
        m_InternalChokeResultData.Add(chokeresData)
    End Sub

    ''' <summary>
    ''' Each Register call adds one more handler, so registering the same object twice makes its
    ''' changes handled twice. Each Remove method takes one handler off.
    ''' </summary>
    Public Sub RegisterSourceData(ByVal sourceData As SourceData)
        AddHandler sourceData.PropertyChanged, AddressOf SourceDataPropertyChanged
    End Sub

    Public Sub RegisterResultData(ByVal result As Result)
        If result Is Nothing Then
            Exit Sub
        End If
        AddHandler result.PropertyChanged, AddressOf ResultPropertyChanged
    End Sub

    Public Sub RegisterDetailedResultData(ByVal result As DetailedResult)
        AddHandler result.PropertyChanged, AddressOf DetailedResultPropertyChanged
    End Sub

    Public Sub RegisterScenarioInputs(ByVal estimate As ScenarioInputData)
        AddHandler estimate.PropertyChanged, AddressOf ScenarioInputsPropertyChanged
    End Sub

    Public Sub RegisterSeparatorData(ByVal separatorData As SeparatorData)
        AddHandler separatorData.PropertyChanged, AddressOf SeparatorPropertyChanged
    End Sub

    Public Sub RegisterInternalChokeResultData(ByVal chokeresData As ChokeResultData)
        AddHandler chokeresData.PropertyChanged, AddressOf InternalChokeResultDataPropertyChanged
    End Sub

    ''' <summary>
    ''' Each Remove method unhooks the handler before dropping the entry, and returns False without
    ''' any change when the key is unknown.
    ''' </summary>
    Public Function RemoveSourceData(ByVal uid As Guid) As Boolean
        If Not m_SourceData.ContainsKey(uid) Then
            Return False
        End If

        RemoveHandler m_SourceData(uid).PropertyChanged, AddressOf SourceDataPropertyChanged
        m_SourceData.Remove(uid)
        Return True
    End Function

    Public Function RemoveResult(ByVal uid As Guid) As Boolean
        If Not m_ResultData.ContainsKey(uid) Then
            Return False
        End If

        RemoveHandler m_ResultData(uid).PropertyChanged, AddressOf ResultPropertyChanged
        m_ResultData.Remove(uid)
        Return True
    End Function

    ''' <summary>
    ''' Drops a result only when both the result and the input data exist under uid and the input
    ''' data has no pipe estimates.
    ''' </summary>
    Public Sub DeleteResultWithoutEstimates(ByVal uid As Guid)
        If m_ResultData.ContainsKey(uid) AndAlso
           m_InputData.ContainsKey(uid) AndAlso
           Not m_InputData(uid).hasPipeEstimates Then
            RemoveResult(uid)
        End If
    End Sub

    ''' <summary>
    ''' Walks a copy of the result pairs, so entries can be removed during the loop. A result is
    ''' dropped when its MassFlow still equals -32767 and input data under the same id has no pipe
    ''' estimates. Results with no input data under their id are kept. This runs after loading and
    ''' before results are written in GetObjectData.
    ''' </summary>
    Public Sub CleanupResultData()
        For Each r In m_ResultData.ToList
            Dim res As Result = r.Value
            Dim id As Guid = r.Key
            Dim scendata As ScenarioInputData = GetScenarioInputs(id)

            If res.MassFlow.Value = -32767 AndAlso
                (scendata IsNot Nothing) AndAlso
                Not scendata.hasPipeEstimates Then
                RemoveHandler res.PropertyChanged, AddressOf ResultPropertyChanged
                m_ResultData.Remove(r.Key)
            End If
        Next
    End Sub

    Public Function RemoveDetailedResult(ByVal uid As Guid) As Boolean
        If Not m_DetailResultData.ContainsKey(uid) Then
            Return False
        End If

        RemoveHandler m_DetailResultData(uid).PropertyChanged, AddressOf DetailedResultPropertyChanged
        m_DetailResultData.Remove(uid)
        Return True
    End Function

    Public Function RemoveScenarioInputs(ByVal uid As Guid) As Boolean
        If Not m_InputData.ContainsKey(uid) Then
            Return False
        End If

        RemoveHandler m_InputData(uid).PropertyChanged, AddressOf ScenarioInputsPropertyChanged

        m_InputData.Remove(uid)
        Return True
    End Function

    Public Function RemoveSeparatorData(ByVal uid As Guid) As Boolean
        If Not m_SeparatorData.ContainsKey(uid) Then
            Return False
        End If

        RemoveHandler m_SeparatorData(uid).PropertyChanged, AddressOf SeparatorPropertyChanged
        m_SeparatorData.Remove(uid)
        Return True
    End Function

    ''' <summary>
    ''' IndexOf and Remove use the type's equality, and Remove takes out only the first equal entry.
    ''' </summary>
    Public Function RemoveInternalChokeResultData(ByRef chokeres As ChokeResultData) As Boolean
        If m_InternalChokeResultData.IndexOf(chokeres) = -1 Then
            Return False
        End If

        RemoveHandler chokeres.PropertyChanged, AddressOf InternalChokeResultDataPropertyChanged
        m_InternalChokeResultData.Remove(chokeres)
        Return True
    End Function

    ''' <summary>
    ''' Reads the solver's AllScenarios setting. In CurrentScenario mode the answer is True only
    ''' when this is the application's current scenario. In AllScenarios mode it is always True, and
    ''' in SelectedScenarios mode it is True when CalculateMe is set. Any other case gives False.
    ''' The first test uses And, so the current scenario is fetched even when the mode differs.
    ''' </summary>
    Public Function DoMe() As Boolean
        If (FlarenetApplication.Instance.GetSolver.AllScenarios = en_CalculateScenarios.CurrentScenario) And (FlarenetApplication.Instance.GetCurrentScenario.UID = Me.UID) Then
            ' Calculate if messed about with by GUI
            Return True
        ElseIf FlarenetApplication.Instance.GetSolver.AllScenarios = en_CalculateScenarios.AllScenarios Then
            ' Calculate if CalcAllScenarios
            Return True
        ElseIf (FlarenetApplication.Instance.GetSolver.AllScenarios = en_CalculateScenarios.SelectedScenarios) And (CalculateMe) Then
            ' Calculate if is wanted by user
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True when every source data is ignored or has a MassFlow.Value of 0 or less, and also when
    ''' there is no source data. For example, one source that is not ignored and has a flow of 2.5
    ''' returns False at once.
    ''' </summary>
    Public Function HasNoActiveSources() As Boolean
        For Each sd As SourceData In SourceData
            If (Not sd.Ignored) And (sd.MassFlow.Value > 0) Then Return False
        Next
        Return True
    End Function

#End Region


#Region "Overridden Methods/Properties"

    ''' <summary>
    ''' Creates every SimVar with its name and default. Most defaults are -32767. Done, CalculateMe
    ''' and CollectDetailedResults start as False, and Name takes the resource default name. The
    ''' velocity, Rv2, noise, pressure and temperature SimVars also carry a unit type. The public
    ''' constructor replaces several of these defaults.
    ''' </summary>
    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()
        m_Name = Me.CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, ""), "Name", FnetResources.Resources.Default_Scenario_Name)
        m_OptionVelConstr = Me.CreateSimVar(Of en_VelConstraintOption)("OptionVelConstr", -32767.0)
        m_Done = Me.CreateSimVar(Of Boolean)("Done", False)
        m_HeadMach = Me.CreateSimVar(Of Double)("HeadMach", -32767.0)
        m_HeadVapVel = Me.CreateSimVar(Of Double)("HeadVapVel",
                                                  -32767.0,
                                                  en_UnitEnum.Velocity,
                                                  True)
        m_HeadLiqVel = Me.CreateSimVar(Of Double)("HeadLiqVel",
                                                  -32767.0,
                                                  en_UnitEnum.Velocity,
                                                  True)
        m_HeadRv2 = Me.CreateSimVar(Of Double)("HeadRv2",
                                               -32767.0,
                                               en_UnitEnum.RVS,
                                               True)
        m_HeadNoise = Me.CreateSimVar(Of Double)("HeadNoise",
                                                 -32767.0,
                                                 en_UnitEnum.Noise,
                                                 True)
        m_TailMach = Me.CreateSimVar(Of Double)("TailMach", -32767.0)
        m_TailVapVel = Me.CreateSimVar(Of Double)("TailVapVel",
                                                  -32767.0,
                                                  en_UnitEnum.Velocity,
                                                  True)
        m_TailLiqVel = Me.CreateSimVar(Of Double)("TailLiqVel",
                                                  -32767.0,
                                                  en_UnitEnum.Velocity,
                                                  True)
        m_TailRv2 = Me.CreateSimVar(Of Double)("TailRv2",
                                               -32767.0,
                                               en_UnitEnum.RVS,
                                               True)
        m_TailNoise = Me.CreateSimVar(Of Double)("TailNoise",
                                                 -32767.0,
                                                 en_UnitEnum.Noise,
                                                 True)
        m_Pressure = Me.CreateSimVar(Of Double)("Pressure",
                                                -32767.0,
                                                en_UnitEnum.Pressure,
                                                True)
        m_AmbTemp = Me.CreateSimVar(Of Double)("AmbientTemperature",
                                                -32767.0,
                                                en_UnitEnum.Temperature,
                                                True)
        m_CalculateMe = Me.CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False, ""), "CalculateMe", False)
        m_CollectDetailedResults = Me.CreateSimVar(Of Boolean)("CollectDetailedResults", False)
    End Sub

    ''' <summary>
    ''' Asks every source, result, detailed result and separator entry to clear its own results, and
    ''' then removes every choke result.
    ''' </summary>
    Public Sub ClearResults()
        For Each sd As SourceData In SourceData
            sd.ClearResults()
        Next

        For Each r As Result In Results
            r.ClearResults()
        Next

        For Each d As DetailedResult In DetailedResults
            d.ClearResults()
        Next

        For Each sp As SeparatorData In SeparatorData
            sp.ClearResults()
        Next

        ' The choke entries are first copied to a separate list, because removing items from the
        ' live list inside its own For Each would throw.
        Dim indicesToRemove As List(Of ChokeResultData) = New List(Of ChokeResultData)
        For Each chres As ChokeResultData In InternalChokeResultData
            indicesToRemove.Add(chres)
        Next
        For Each index As ChokeResultData In indicesToRemove
            RemoveInternalChokeResultData(index)
        Next

    End Sub

    ''' <summary>
    ''' Marks every source whose MassFlow.InternalValue is below 0.000001 as ignored. This includes
    ''' negative values and sources that are already ignored. Returns True if any source qualified.
    ''' </summary>
    Public Function IgnoreZeroFlowSources() As Boolean
        Dim ignoredSomeSource As Boolean
        For Each sd As SourceData In SourceData
            If sd.MassFlow.InternalValue < 0.000001 Then
                sd.Ignored = True
                ignoredSomeSource = True
            End If
        Next
        Return ignoredSomeSource
    End Function

    ''' <summary>
    ''' Undoes only exact zeros. For example, a source at 0.0000005 is ignored by
    ''' IgnoreZeroFlowSources and stays ignored after this call. Returns True if any source was
    ''' restored.
    ''' </summary>
    Public Function RestoreZeroFlowSources() As Boolean
        Dim RestoredSomeSource As Boolean
        For Each sd As SourceData In SourceData
            If sd.Ignored And (sd.MassFlow.InternalValue = 0) Then
                sd.Ignored = False
                RestoredSomeSource = True
            End If
        Next
        Return RestoredSomeSource
    End Function

    ''' <summary>
    ''' Add all necessary scenario input data for all pipes that do not already have an input data
    ''' </summary>
    Public Sub CreateScenarioInputForPipes()
        ' UpdateScenarioInputs also hooks each new record. SetXMLData calls this method before
        ' importing input data, so every pipe has a target.
        For Each p As Pipe In FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe)
            ' Check for each pipe in the case if it already has an input
            If Not m_InputData.ContainsKey(p.UID) Then
                UpdateScenarioInputs(p.UID, CreateScenarioInputs(p))
            End If
        Next

    End Sub

    Public Overrides Function ToString() As String
        Return m_Name.Value
    End Function

#End Region ' Overridden Methods/Properties

#Region "Property Display Properties"

    ''' <summary>
    ''' Shared by all scenarios. Its keys match the SimVar names given in InitializeSimVars.
    ''' </summary>
    Shared m_PropertyDisplayNameDictionaryOne As New Dictionary(Of String, String)

    Public Shared Function PropertyDisplayNameDictionaryOne() As Dictionary(Of String, String)

        If m_PropertyDisplayNameDictionaryOne Is Nothing Then
            m_PropertyDisplayNameDictionaryOne = New Dictionary(Of String, String)
        End If

        ' The dictionary is filled only while it is empty, so later calls return the same instance
        ' without adding the keys again, which Add would reject.
        If m_PropertyDisplayNameDictionaryOne.Count = 0 Then
            ' Fill the dictionaries with names and display names
            m_PropertyDisplayNameDictionaryOne.Add("Pressure", ResourcesProperty.Property_Pressure)

            m_PropertyDisplayNameDictionaryOne.Add("HeadMach", ResourcesProperty.Property_HeadMach)
            m_PropertyDisplayNameDictionaryOne.Add("HeadVapVel", ResourcesProperty.Property_HeadVapVel)
            m_PropertyDisplayNameDictionaryOne.Add("HeadLiqVel", ResourcesProperty.Property_HeadLiqVel)
            m_PropertyDisplayNameDictionaryOne.Add("HeadRv2", ResourcesProperty.Property_HeadRv2)
            m_PropertyDisplayNameDictionaryOne.Add("HeadNoise", ResourcesProperty.Property_HeadNoise)

            m_PropertyDisplayNameDictionaryOne.Add("TailMach", ResourcesProperty.Property_TailMach)
            m_PropertyDisplayNameDictionaryOne.Add("TailVapVel", ResourcesProperty.Property_TailVapVel)
            m_PropertyDisplayNameDictionaryOne.Add("TailLiqVel", ResourcesProperty.Property_TailLiqVel)
            m_PropertyDisplayNameDictionaryOne.Add("TailRv2", ResourcesProperty.Property_TailRv2)
            m_PropertyDisplayNameDictionaryOne.Add("TailNoise", ResourcesProperty.Property_TailNoise)

            m_PropertyDisplayNameDictionaryOne.Add("AmbientTemperature", ResourcesProperty.Property_AmbientTemperature)
        End If

        Return m_PropertyDisplayNameDictionaryOne
    End Function

#End Region ' Property Display Properties

#Region "Event Handlers"

    ''' <summary>
    ''' The name Composition.FractionArray is handled before any lookup and always dirties the
    ''' scenario. For any other name, the changed SimVar's ShouldDirtyCase and ShouldDirtyScenario
    ''' flags decide what happens. Dirtying the scenario clears its results through the Dirty
    ''' setter.
    ''' </summary>
    Private Sub SourceDataPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim theSourceData As SourceData = CType(sender, SourceData)
        If e.PropertyName = "Composition.FractionArray" Then
            Me.Dirty = True
        Else
            Dim swVar As SimVars.SimVarBase = theSourceData.PropertyByName(e.PropertyName)
            If swVar.ShouldDirtyCase Then FlarenetApplication.Instance.CurrentCase.IsDirty = True
            If swVar.ShouldDirtyScenario Then Me.Dirty = True
        End If
    End Sub

    ''' <summary>
    ''' Result, detailed result, separator and choke changes can mark only the case dirty, never the
    ''' scenario. Writing results therefore never triggers ClearResults through Dirty.
    ''' </summary>
    Private Sub ResultPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim theResultSV As SimVars.SimVarBase = CType(sender, Result).PropertyByName(e.PropertyName)
        If theResultSV.ShouldDirtyCase Then FlarenetApplication.Instance.CurrentCase.IsDirty = True
    End Sub

    Private Sub DetailedResultPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim theResultSV As SimVars.SimVarBase = CType(sender, DetailedResult)(e.PropertyName)
        If theResultSV.ShouldDirtyCase Then FlarenetApplication.Instance.CurrentCase.IsDirty = True
    End Sub

    ''' <summary>
    ''' Input data changes can dirty the case, the scenario or both, which works the same way as for
    ''' source data.
    ''' </summary>
    Private Sub ScenarioInputsPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim swVar As SimVars.SimVarBase = CType(sender, ScenarioInputData)(e.PropertyName)
        If swVar.ShouldDirtyCase Then FlarenetApplication.Instance.CurrentCase.IsDirty = True
        If swVar.ShouldDirtyScenario Then Me.Dirty = True
    End Sub

    Private Sub SeparatorPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim theSimVar As SimVars.SimVarBase = CType(sender, SeparatorData)(e.PropertyName)
        If theSimVar.ShouldDirtyCase Then FlarenetApplication.Instance.CurrentCase.IsDirty = True
    End Sub

    Private Sub InternalChokeResultDataPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim theResultSV As SimVars.SimVarBase = CType(sender, ChokeResultData)(e.PropertyName)
        If theResultSV.ShouldDirtyCase Then FlarenetApplication.Instance.CurrentCase.IsDirty = True
    End Sub

#End Region ' Event Handlers

#Region "Send Events"

    Public Sub RaiseScenarioChangedEvent()
        RaiseEvent ScenarioChangedEvent()
    End Sub

#End Region ' Send Events

#Region "CopyFrom"
    ''' <summary>
    ''' Copies the settings through InternalValue and copies m_Dirty directly, so neither the Dirty
    ''' setter nor the CollectDetailedResults setter runs. No results are cleared or rebuilt. Name,
    ''' separator data and choke results are not copied. Children are copied for each key that this
    ''' scenario holds, and where the other scenario lacks that key the child's CopyFrom receives
    ''' Nothing.
    ''' </summary>
    Public Overrides Function CopyFrom(ByVal bo As Fnetutilities.BaseObject) As Boolean
        Dim sc As Scenario = TryCast(bo, Scenario)
        If sc Is Nothing Then Return False

        ' SimVars
        Me.m_CalculateMe.InternalValue = sc.m_CalculateMe.InternalValue
        Me.m_CollectDetailedResults.InternalValue = sc.m_CollectDetailedResults.InternalValue

        ' Misc members
        Me.m_Dirty = sc.Dirty
        Me.m_Done.InternalValue = sc.m_Done.InternalValue

        Me.m_HeadLiqVel.InternalValue = sc.HeadLiqVel.InternalValue
        Me.m_HeadMach.InternalValue = sc.m_HeadMach.InternalValue
        Me.m_HeadNoise.InternalValue = sc.HeadNoise.InternalValue
        Me.m_HeadRv2.InternalValue = sc.HeadRv2.InternalValue
        Me.m_HeadVapVel.InternalValue = sc.HeadVapVel.InternalValue
        Me.m_OptionVelConstr.InternalValue = sc.m_OptionVelConstr.InternalValue
        Me.m_Pressure.InternalValue = sc.Pressure.InternalValue
        Me.m_AmbTemp.InternalValue = sc.AmbientTemperature.InternalValue

        Me.m_TailLiqVel.InternalValue = sc.TailLiqVel.InternalValue
        Me.m_TailMach.InternalValue = sc.m_TailMach.InternalValue
        Me.m_TailNoise.InternalValue = sc.TailNoise.InternalValue
        Me.m_TailRv2.InternalValue = sc.TailRv2.InternalValue
        Me.m_TailVapVel.InternalValue = sc.TailVapVel.InternalValue

        ' Child classes
        ' SourceDatas
        For Each kvp As KeyValuePair(Of System.Guid, SourceData) In m_SourceData
            kvp.Value.CopyFrom(sc.GetSourceData(kvp.Key))
        Next
        ' Results
        For Each kvp As KeyValuePair(Of System.Guid, Result) In m_ResultData
            kvp.Value.CopyFrom(sc.GetResult(kvp.Key))
        Next

        ' Detailed Result
        For Each kvp As KeyValuePair(Of System.Guid, DetailedResult) In m_DetailResultData
            kvp.Value.CopyFrom(sc.GetDetailedResult(kvp.Key))
        Next

        ' Input data
        For Each kvp As KeyValuePair(Of System.Guid, ScenarioInputData) In m_InputData
            kvp.Value.CopyFrom(sc.GetScenarioInputs(kvp.Key))
        Next
        Return True
    End Function

    ''' <summary>
    ''' Differs from the override in three ways. CollectDetailedResults goes through the property,
    ''' so the detailed result set here is rebuilt to match before any result is copied. Dirty,
    ''' results and detailed results are copied only when bWithResult is True. Separator data is
    ''' always copied. Dirty is written to the field directly, so its setter's effects do not run.
    ''' </summary>
    Public Overloads Function CopyFrom(ByVal bo As Fnetutilities.BaseObject, ByVal bWithResult As Boolean) As Boolean
        Dim sc As Scenario = TryCast(bo, Scenario)
        If sc Is Nothing Then Return False

        ' SimVars
        Me.m_CalculateMe.InternalValue = sc.m_CalculateMe.InternalValue
        ' Runs before the copy loops, so the detailed result keys already exist when bWithResult
        ' copies them.
        Me.CollectDetailedResults = sc.m_CollectDetailedResults.InternalValue

        ' Misc members
        Me.m_Done.InternalValue = sc.m_Done.InternalValue

        Me.m_HeadLiqVel.InternalValue = sc.HeadLiqVel.InternalValue
        Me.m_HeadMach.InternalValue = sc.m_HeadMach.InternalValue
        Me.m_HeadNoise.InternalValue = sc.HeadNoise.InternalValue
        Me.m_HeadRv2.InternalValue = sc.HeadRv2.InternalValue
        Me.m_HeadVapVel.InternalValue = sc.HeadVapVel.InternalValue
        Me.m_OptionVelConstr.InternalValue = sc.m_OptionVelConstr.InternalValue
        Me.m_Pressure.InternalValue = sc.Pressure.InternalValue
        Me.m_AmbTemp.InternalValue = sc.AmbientTemperature.InternalValue

        Me.m_TailLiqVel.InternalValue = sc.TailLiqVel.InternalValue
        Me.m_TailMach.InternalValue = sc.m_TailMach.InternalValue
        Me.m_TailNoise.InternalValue = sc.TailNoise.InternalValue
        Me.m_TailRv2.InternalValue = sc.TailRv2.InternalValue
        Me.m_TailVapVel.InternalValue = sc.TailVapVel.InternalValue

        ' Child classes
        ' SourceDatas
        For Each kvp As KeyValuePair(Of System.Guid, SourceData) In m_SourceData
            kvp.Value.CopyFrom(sc.GetSourceData(kvp.Key))
        Next
        ' Input data
        For Each kvp As KeyValuePair(Of System.Guid, ScenarioInputData) In m_InputData
            kvp.Value.CopyFrom(sc.GetScenarioInputs(kvp.Key))
        Next

        If bWithResult Then

            ' Misc members
            Me.m_Dirty = sc.Dirty
            ' Results
            For Each kvp As KeyValuePair(Of System.Guid, Result) In m_ResultData
                kvp.Value.CopyFrom(sc.GetResult(kvp.Key))
            Next

            ' Detailed Result
            For Each kvp As KeyValuePair(Of System.Guid, DetailedResult) In m_DetailResultData
                kvp.Value.CopyFrom(sc.GetDetailedResult(kvp.Key))
            Next
        End If

        ' SeparatorDatas
        For Each kvp As KeyValuePair(Of System.Guid, SeparatorData) In m_SeparatorData
            kvp.Value.CopyFrom(sc.GetSeparatorData(kvp.Key))
        Next

        Return True
    End Function

#End Region ' CopyFrom

    ''' <summary>
    ''' The property name "Name" is matched without regard to case and goes to nameValidationRule.
    ''' Every other name goes to the base class.
    ''' </summary>
    Public Overrides Function Validate(ByVal name As String, ByVal value As Object, Optional ByVal isProperty As Integer = 0) As String
        If String.Compare(name, "Name", True) = 0 Then
            Return nameValidationRule.Validate(value)
        End If
        Return MyBase.Validate(name, value, isProperty)
    End Function

#Region "Serialization Methods"

    Protected Overrides Sub ShowLoadingProgress(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.ShowLoadingProgress(info, context)
        ' Sends the loading status text, the type name and this scenario's name as a single
        ' message.
        BackgroundWorkerMessageTransmitter.SendMessage(New String() {FnetResources.Resources.Status_Loading, NameOf(Scenario), Name})
    End Sub

    ''' <summary>
    ''' Runs after all objects in the object graph have been deserialized.
    ''' </summary>
    ''' <remarks>
    ''' Events are reregistered here because they are not serializable.
    ''' </remarks>
    Public Overrides Sub OnDeserialization(ByVal sender As Object)
        ' Register events for SourceData objects.
        For Each sd As SourceData In m_SourceData.Values
            RegisterSourceData(sd)
        Next

        ' Register events for InputData objects.
        For Each i As ScenarioInputData In m_InputData.Values
            RegisterScenarioInputs(i)
        Next

        ' Register events for Result objects.
        For Each r As Result In m_ResultData.Values
            RegisterResultData(r)
        Next

        ' Register events for SeparatorData objects.
        For Each sp As SeparatorData In m_SeparatorData.Values
            RegisterSeparatorData(sp)
        Next

        ' Runs after the results are hooked, so every result it drops is also unhooked.
        CleanupResultData()
    End Sub

    ''' <summary>
    ''' Populates the SerializationInfo object with the data required to serialize this object.
    ''' </summary>
    ''' <remarks>
    ''' This method is required by the ISerializable interface.
    ''' </remarks>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Serialize the base class data.
        MyBase.GetObjectData(info, context)

        ' Serialize the members for this class.
        info.AddValue("UID", m_UniqueID, GetType(System.Guid))
        info.AddValue("Dirty", m_Dirty, GetType(Boolean))

        ' Each collection is written as a count followed by index-numbered key and value entries.
        ' For example, two sources give CountSourceData=2, GUIDSrc0, SRC0, GUIDSrc1 and SRC1. A
        ' Dictionary's key and value collections enumerate in the same order, so ElementAt(i) on
        ' both yields one pair.
        info.AddValue("CountSourceData", m_SourceData.Count, GetType(Integer))
        For i As Integer = 0 To m_SourceData.Count - 1
            info.AddValue(String.Format("GUIDSrc{0}", i.ToString()), m_SourceData.Keys.ElementAt(i), GetType(System.Guid))
            info.AddValue(String.Format("SRC{0}", i.ToString()), m_SourceData.Values.ElementAt(i), GetType(SourceData))
        Next

        'DO when writing
        CleanupResultData()
        ' CleanupResultData runs before the count is taken, so the written count matches the
        ' entries written. The dropped results are also removed from the live scenario.
        info.AddValue("CountResult", m_ResultData.Count, GetType(Integer))
        For i As Integer = 0 To m_ResultData.Count - 1
            info.AddValue(String.Format("GUIDRes{0}", i.ToString()), m_ResultData.Keys.ElementAt(i), GetType(System.Guid))
            info.AddValue(String.Format("RES{0}", i.ToString()), m_ResultData.Values.ElementAt(i), GetType(Result))
        Next

        info.AddValue("CountDetailedResult", m_DetailResultData.Count, GetType(Integer))
        For i As Integer = 0 To m_DetailResultData.Count - 1
            info.AddValue(String.Format("GUIDDet{0}", i.ToString()), m_DetailResultData.Keys.ElementAt(i), GetType(System.Guid))
            info.AddValue(String.Format("DET{0}", i.ToString()), m_DetailResultData.Values.ElementAt(i), GetType(DetailedResult))
        Next

        info.AddValue("CountScenarioEstimates", m_InputData.Count, GetType(Integer))
        For i As Integer = 0 To m_InputData.Count - 1
            info.AddValue(String.Format("GUIDEST{0}", i.ToString()), m_InputData.Keys.ElementAt(i), GetType(System.Guid))
            info.AddValue(String.Format("EST{0}", i.ToString()), m_InputData.Values.ElementAt(i), GetType(ScenarioInputData))
        Next

        info.AddValue("CountSeparatorData", m_SeparatorData.Count, GetType(Integer))
        For i As Integer = 0 To m_SeparatorData.Count - 1
            info.AddValue(String.Format("GUIDSep{0}", i.ToString()), m_SeparatorData.ElementAt(i).Key, GetType(System.Guid))
            info.AddValue(String.Format("SEP{0}", i.ToString()), m_SeparatorData.ElementAt(i).Value, GetType(SeparatorData))
        Next

        ' Choke results have no key, so each index holds only the value.
        info.AddValue("CountInternalChokeResultData", m_InternalChokeResultData.Count, GetType(Integer))
        For i As Integer = 0 To m_InternalChokeResultData.Count - 1
            info.AddValue(String.Format("CHK{0}", i.ToString()), m_InternalChokeResultData.ElementAt(i), GetType(ChokeResultData))
        Next
    End Sub

    ''' <summary>
    ''' Constructor is used during deserialization to restore the state of the object.
    ''' </summary>
    ''' <remarks>
    ''' This method is required by the ISerializable interface.
    ''' </remarks>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Let base class deserialize first.
        MyBase.New(info, context)

        ' Walks every stored entry by name. A whole dictionary or list stored under SourceData,
        ' ResultData, SeparatorData or InternalChokeResultData replaces the field. The Count
        ' entries drive the reading of the index-numbered pairs written by GetObjectData into the
        ' initialized collections. The index entries themselves match no case and are skipped.
        Dim id As System.Guid
        For Each member As SerializationEntry In info

            Dim k As Integer = 0
            Select Case member.Name
                Case "UID"
                    m_UniqueID = CType(info.GetValue("UID", GetType(System.Guid)), System.Guid)
                Case "Dirty"
                    m_Dirty = CBool(info.GetValue("Dirty", GetType(Boolean)))
                Case "SourceData"
                    m_SourceData = CType(info.GetValue("SourceData", GetType(Dictionary(Of System.Guid, SourceData))), Dictionary(Of System.Guid, SourceData))
                Case "ResultData"
                    m_ResultData = CType(info.GetValue("ResultData", GetType(Dictionary(Of System.Guid, Result))), Dictionary(Of System.Guid, Result))
                Case "SeparatorData"
                    m_SeparatorData = CType(info.GetValue("SeparatorData", GetType(Dictionary(Of System.Guid, SeparatorData))), Dictionary(Of System.Guid, SeparatorData))
                Case "InternalChokeResultData"
                    m_InternalChokeResultData = CType(info.GetValue("InternalChokeResultData", GetType(List(Of ChokeResultData))), List(Of ChokeResultData))

                Case "CountSourceData"
                    Dim counter As Integer = CInt(info.GetValue("CountSourceData", GetType(Integer)))
                    Dim s As SourceData = Nothing
                    For k = 0 To counter - 1
                        id = CType(info.GetValue(String.Format("GUIDSrc{0}", k.ToString()), GetType(System.Guid)), System.Guid)
                        s = CType(info.GetValue(String.Format("SRC{0}", k.ToString()), GetType(SourceData)), SourceData)
                        m_SourceData.Add(id, s)
                    Next

                Case "CountResult"
                    Dim counter As Integer = CInt(info.GetValue("CountResult", GetType(Integer)))
                    Dim r As Result = Nothing
                    For k = 0 To counter - 1
                        id = CType(info.GetValue(String.Format("GUIDRes{0}", k.ToString()), GetType(System.Guid)), System.Guid)
                        r = CType(info.GetValue(String.Format("RES{0}", k.ToString()), GetType(Result)), Result)
                        m_ResultData.Add(id, r)
                    Next

                Case "CountDetailedResult"
                    Dim counter As Integer = CInt(info.GetValue("CountDetailedResult", GetType(Integer)))
                    Dim d As DetailedResult = Nothing
                    For k = 0 To counter - 1
                        id = CType(info.GetValue(String.Format("GUIDDet{0}", k.ToString()), GetType(System.Guid)), System.Guid)
                        d = CType(info.GetValue(String.Format("DET{0}", k.ToString()), GetType(DetailedResult)), DetailedResult)
                        m_DetailResultData.Add(id, d)
                    Next

                Case "CountScenarioEstimates"
                    Dim counter As Integer = CInt(info.GetValue("CountScenarioEstimates", GetType(Integer)))
                    Dim i As ScenarioInputData = Nothing
                    For k = 0 To counter - 1
                        id = CType(info.GetValue(String.Format("GUIDEST{0}", k.ToString()), GetType(System.Guid)), System.Guid)
                        i = CType(info.GetValue(String.Format("EST{0}", k.ToString()), GetType(ScenarioInputData)), ScenarioInputData)
                        m_InputData.Add(id, i)
                    Next

                Case "CountSeparatorData"
                    Dim counter As Integer = CInt(info.GetValue("CountSeparatorData", GetType(Integer)))
                    Dim s As SeparatorData = Nothing
                    For k = 0 To counter - 1
                        id = CType(info.GetValue(String.Format("GUIDSep{0}", k.ToString()), GetType(System.Guid)), System.Guid)
                        s = CType(info.GetValue(String.Format("SEP{0}", k.ToString()), GetType(SeparatorData)), SeparatorData)
                        m_SeparatorData.Add(id, s)
                    Next

                Case "CountInternalChokeResultData"
                    Dim counter As Integer = CInt(info.GetValue("CountInternalChokeResultData", GetType(Integer)))
                    Dim r As ChokeResultData = Nothing
                    For k = 0 To counter - 1
                        r = CType(info.GetValue(String.Format("CHK{0}", k.ToString()), GetType(ChokeResultData)), ChokeResultData)
                        m_InternalChokeResultData.Add(r)
                    Next
            End Select
        Next

        ' When no input data was loaded, each result's estimate fields are moved into new input
        ' data under the same id.
        If m_InputData.Count = 0 Then
            TransferResultEstimateDataToNewClass()
        End If

    End Sub


    ''' <summary>
    ''' Is called when the case has been saved and re-opened (this is before createPointers)
    ''' Verifies that names of sources are correct and source data gets added and removed if sources are added or deleted
    ''' </summary>
    ''' <remarks></remarks>
    Friend Overrides Sub RecallFixUp()
        ' Runs the base fix-up first.
        MyBase.RecallFixUp()
        Dim _FlarenetCase As FlarenetCase = FlarenetApplication.Instance.CurrentCase

        ' enumerate through all saved sd files, deleting the unfound ones.  Note this includes the well known link damping source
        Dim containsWKSource As Boolean

        ' SourceDataIDs is a copy, so removing unmatched entries inside this loop is allowed. Each
        ' kept entry's SourceName is refreshed from the source unit op that has the same UID.
        For Each sourceId As Guid In SourceDataIDs
            containsWKSource = False
            For Each src As SourceBase In _FlarenetCase.GetUnitOps().OfType(Of SourceBase)
                If src.UID = sourceId Then
                    containsWKSource = True
                    GetSourceData(sourceId).SourceName = src.Name
                End If
            Next

            If containsWKSource = False Then
                RemoveSourceData(sourceId)
            End If
        Next

        ' now add possibly missing SD records
        Dim wkSdata As SourceData
        ' Every source then passes through UpdateSourceData. A missing source gets a new record,
        ' and an existing one is removed and added back under the same key, which unhooks its
        ' handler and hooks it again.
        For Each src As SourceBase In _FlarenetCase.GetUnitOps().OfType(Of SourceBase)
            wkSdata = GetSourceData(src.UID)
            If wkSdata Is Nothing Then
                wkSdata = CreateSourceData(src)
            End If
            UpdateSourceData(src.UID, wkSdata)
        Next

        ' make sure scenario name is set correctly in source data class
        'Since scenarioName is a backward reference - we are not saving it (backward reference is implemented via cross-referencing function)
        'We need to reset scenarioName to current Scenario every time a scenario is recalled from a case. 
        For Each sd As SourceData In m_SourceData.Values.ToList
            ' Only source and result records get their ScenarioName reset here. Each source's
            ' RecallFixUp runs after its name has been set.
            sd.ScenarioName = Name
            sd.RecallFixUp()
        Next
        For Each r As Result In m_ResultData.Values.ToList
            r.ScenarioName = Name
        Next

        ' enumerate through all saved separator data files, adding in the missing ones
        Dim wkSeparatorData As SeparatorData
        ' Records are added for new horizontal and vertical separators. Records for separators
        ' that no longer exist are kept.
        For Each _Object As HorizontalSeparator In _FlarenetCase.GetUnitOps().OfType(Of HorizontalSeparator)
            wkSeparatorData = GetSeparatorData(_Object.UID)
            If wkSeparatorData Is Nothing Then
                wkSeparatorData = CreateSeparatorData(_Object)
            End If
            UpdateSeparatorData(_Object.UID, wkSeparatorData)
        Next
        For Each _Object As VerticalSeparator In _FlarenetCase.GetUnitOps().OfType(Of VerticalSeparator)
            wkSeparatorData = GetSeparatorData(_Object.UID)
            If wkSeparatorData Is Nothing Then
                wkSeparatorData = CreateSeparatorData(_Object)
            End If
            UpdateSeparatorData(_Object.UID, wkSeparatorData)
        Next

        ' For cases older than FlareSystemVersion(34), each input record whose key matches a pipe
        ' UID takes that pipe's name as its SegmentName.
        If CaseFileUtility.CaseInOlderVersion(_FlarenetCase.OldVersion, New FlareSystemVersion(34)) Then
            Dim pipes = FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe).ToDictionary(Function(p) p.UID)
            For Each pair In m_InputData.Keys
                If pipes.ContainsKey(pair) AndAlso GetScenarioInputs(pair) IsNot Nothing Then
                    GetScenarioInputs(pair).SegmentName = pipes.Item(pair).Name
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Transfers old Result which contained Estimate, ... to the new ScenarioInput class
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub TransferResultEstimateDataToNewClass()

        ' Called from the serialization constructor when no input data was stored. Each result's
        ' Estimate, CannotTear, MaxStep, MinFlow and MaxFlow go into a new ScenarioInputData,
        ' which takes the result's scenario and segment names and its dictionary key.
        ' UpdateScenarioInputs also hooks the new record.
        For Each kvp As KeyValuePair(Of System.Guid, Result) In m_ResultData
            Dim id As System.Guid = kvp.Key
            Dim res As Result = kvp.Value

            Dim InputData As New ScenarioInputData(res.ScenarioName, res.SegmentName)
            InputData.Estimate.InternalValue = res.Estimate.InternalValue
            InputData.CannotTear = res.CannotTear
            InputData.MaxStep.InternalValue = res.MaxStep.InternalValue
            InputData.MinFlow.InternalValue = res.MinFlow.InternalValue
            InputData.MaxFlow.InternalValue = res.MaxFlow.InternalValue
            UpdateScenarioInputs(id, InputData)
        Next
    End Sub
#End Region

#Region "GetDefinitionXML/GetXMLData/SetXMLData"

    Public Shared Function GetDefinitionXML(ByVal root As XElement,
                                            ByVal operation As String,
                                            ByVal operationValue As String,
                                            ByVal defType As String) As XElement
        ' Builds the base definition for Scenario, then appends the SourceData and
        ' ScenarioInputData definitions to it.
        Dim res As XElement = Fnetutilities.BaseObject.GetDefinitionXML(root, operation, operationValue, defType, GetType(Scenario), -1)

        Dim element As XElement = Nothing
        ' A defType starting with "x" gives the child definitions the names Source and InputData.
        ' Any other defType passes an empty name.
        If defType.StartsWith("x") Then
            element = FlarenetFramework.SourceData.GetSourceDefinitionXML(operation, operationValue, defType, en_YesNo.No.ToString, "Source", -1)
        Else
            element = FlarenetFramework.SourceData.GetSourceDefinitionXML(operation, operationValue, defType, en_YesNo.No.ToString, "", -1)
        End If
        res.Add(element)

        Dim estElement As XElement = Nothing
        If defType.StartsWith("x") Then
            estElement = ScenarioInputData.GetInputDataDefinitionXML(operation, operationValue, defType, "InputData")
        Else
            estElement = ScenarioInputData.GetInputDataDefinitionXML(operation, operationValue, defType, "")
        End If
        res.Add(estElement)

        Return res
    End Function

    Public Overrides Function GetXMLData(ByVal root As XElement,
                                         ByVal defNode As XElement,
                                         ByVal defType As String,
                                         ByVal ParamArray args() As Object) As XElement
        ' Writes the parent element and the base data, then one block per source data and one per
        ' input data. Each block is written only when its definition node exists and CanExport
        ' allows it.
        Dim data = root
        CreateParentDataElement(data, defNode, defType)
        data = MyBase.GetXMLData(data, defNode, defType)

        Dim souceDataDef = defNode.Elements(XName.Get(NameOf(SourceData), "")).FirstOrDefault
        ' These early returns happen one after another, so a missing or non-exportable source
        ' definition also skips the input data.
        If souceDataDef Is Nothing Then Return data
        If Not CanExport(souceDataDef) Then Return data
        For Each sD In SourceData
            data = sD.GetXMLData(data, souceDataDef, defType)
        Next

        Dim estDataDef = defNode.Elements(XName.Get(NameOf(ScenarioInputData), "")).FirstOrDefault
        If estDataDef Is Nothing Then Return data
        If Not CanExport(estDataDef) Then Return data
        For Each est In InputData
            data = est.GetXMLData(data, estDataDef, defType)
        Next


        Return data
    End Function

    Public Overrides Sub SetXMLData(ByVal dataNode As XElement,
                                    ByVal defNode As XElement,
                                    ByVal defType As String,
                                    ByVal ParamArray args() As Object)

        ' Reads the base data, then the source data, then the input data. As in GetXMLData,
        ' returning early at the source step also skips the input data.
        MyBase.SetXMLData(dataNode, defNode, defType)

        Dim souceDataDef = defNode.Elements(XName.Get(NameOf(SourceData), "")).FirstOrDefault
        If souceDataDef Is Nothing OrElse Not CanImport(souceDataDef) Then
            Return
        End If

        Dim containedSourceDataNodes As List(Of XElement)
        ' With a contained definition, the child data sits inside dataNode as a flat run of
        ' elements, which GetContainedSourceDataNodes cuts into one element per source. Otherwise
        ' the children are read from the SourceData element under the document root. Only those
        ' whose Cell1 value (for excel) or ScenarioName value equals this scenario's Name are
        ' kept.
        If IsContained(souceDataDef) Then
            containedSourceDataNodes = GetContainedSourceDataNodes(souceDataDef, dataNode)
        Else
            Dim sdData = dataNode.Document.Root.Element(NameOf(SourceData))
            If sdData Is Nothing Then
                Return
            End If
            If defType = "excel" Then
                containedSourceDataNodes = RetrieveElementsFromDataTree("Cell1", Name, sdData).Distinct.ToList
            Else
                containedSourceDataNodes = RetrieveElementsFromDataTree("ScenarioName", Name, sdData).Distinct.ToList
            End If
        End If

        If containedSourceDataNodes Is Nothing Then
            Return
        End If

        For Each childNode In containedSourceDataNodes

            Dim findSource As Guid = Nothing
            ' Each node is matched to a unit op by its source name. An unknown name adds a warning
            ' and is skipped, and a unit op without source data in this scenario is skipped
            ' without a message.
            Dim SourceName = RetrieveValueFromDataNode(souceDataDef, childNode, defType, NameOf(FlarenetFramework.SourceData.SourceName))

            ' Now find the UnitOp by the name that is in <Elem>
            Dim uo = FlarenetApplication.Instance.GetUnitOps().Find(Function(obj) obj.Name = SourceName)
            If uo Is Nothing Then
                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Warning, String.Format(ResourcesMessage.Message_Import_UnitOp_NoFind, SourceName), Nothing, ""))
                Continue For
            Else
                findSource = uo.UID
            End If

            If Not m_SourceData.ContainsKey(findSource) Then
                Continue For
            End If
            Dim sd = m_SourceData(findSource)
            ' Nodes built by GetContainedSourceDataNodes belong to no document. They are attached
            ' under dataNode for the child's SetXMLData call and detached again afterwards. Nodes
            ' already in a document are used where they are.
            If childNode.Document Is Nothing Then
                dataNode.Add(childNode)
                sd.SetXMLData(childNode, souceDataDef, defType)
                childNode.Remove()
            Else
                sd.SetXMLData(childNode, souceDataDef, defType)
            End If
        Next

        Dim estDataDef = defNode.Elements(XName.Get(NameOf(ScenarioInputData), "")).FirstOrDefault
        If estDataDef Is Nothing OrElse Not CanImport(estDataDef) Then
            Return
        End If

        Dim containedEstDataNodes As List(Of XElement)
        If IsContained(estDataDef) Then
            containedEstDataNodes = GetContainedScenInputNodes(estDataDef, dataNode)
        Else
            Dim estData = dataNode.Document.Root.Element(NameOf(ScenarioInputData))
            If estData Is Nothing Then
                Return
            End If
            If defType = "excel" Then
                containedEstDataNodes = RetrieveElementsFromDataTree("Cell1", Name, estData).Distinct.ToList
            Else
                containedEstDataNodes = RetrieveElementsFromDataTree("ScenarioName", Name, estData).Distinct.ToList
            End If
        End If

        If containedEstDataNodes Is Nothing Then
            Return
        End If

        ' Makes sure every pipe has input data first, so the lookup below finds a record for each
        ' pipe named in the data.
        CreateScenarioInputForPipes()
        For Each childNode In containedEstDataNodes

            Dim SegmentName = RetrieveValueFromDataNode(estDataDef, childNode, defType, NameOf(ScenarioInputData.SegmentName))

            ' Now find the UnitOp by the name that is in <Elem>
            Dim uo = FlarenetApplication.Instance.GetUnitOps().Find(Function(obj) obj.Name = SegmentName)
            ' Unlike an unknown source, an unknown segment is skipped without a warning.
            If uo Is Nothing OrElse Not m_InputData.ContainsKey(uo.UID) Then

                Continue For
            End If

            Dim estD = m_InputData(uo.UID)
            If childNode.Document Is Nothing Then
                dataNode.Add(childNode)
                estD.SetXMLData(childNode, estDataDef, defType)
                childNode.Remove()
            Else
                estD.SetXMLData(childNode, estDataDef, defType)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Splits the flat children of dataContainer into groups. A new element named like defContained
    ''' starts each time a SourceName appears with a value different from the previous group's. For
    ''' example, ScenarioName, SourceName=S1, X, ScenarioName, SourceName=S2, Y gives two groups:
    ''' {ScenarioName, S1, X} and {ScenarioName, S2, Y}. Returns Nothing when no SourceName is
    ''' found.
    ''' </summary>
    Public Function GetContainedSourceDataNodes(ByVal defContained As XElement, ByVal dataContainer As XElement) As List(Of XElement)
        Dim dataNodeList As List(Of XElement) = Nothing
        Dim prevData As String = String.Empty
        Dim currentSourceDataNode As XElement = Nothing
        Dim currData As XElement = DirectCast(dataContainer.FirstNode, XElement)
        Do
            ' The loop advances before it tests, so the first child is taken only as the
            ' ScenarioName before a SourceName. The method expects element children, at least two
            ' of them, and stops at the last node.
            currData = DirectCast(currData.NextNode, XElement)
            'For every new Source add a SourceData node (each SourceDataNode belongs to one Source)
            If currData.Name.ToString().Equals("SourceName") AndAlso Not currData.Attribute("Value").Value.Equals(prevData) Then
                prevData = currData.Attribute("Value").Value
                If dataNodeList Is Nothing Then
                    dataNodeList = New List(Of XElement)
                End If
                'Add new source data node to the list
                currentSourceDataNode = New XElement(defContained.Name)
                dataNodeList.Add(currentSourceDataNode)
            End If
            'Add all the elements until a new source data node begins
            If Not currentSourceDataNode Is Nothing Then
                Dim prevElement As XElement = DirectCast(currData.PreviousNode, XElement)
                Dim nextElement As XElement = DirectCast(currData.NextNode, XElement)
                'Take care of the Scenario
                If Not prevElement Is Nothing AndAlso prevElement.Name.ToString().Equals("ScenarioName") Then
                    ' In LINQ to XML, adding an element that already has a parent stores a copy.
                    ' dataContainer is left intact, and the groups hold detached copies.
                    currentSourceDataNode.Add(currData.PreviousNode)
                    currentSourceDataNode.Add(currData)
                    'Take care of Source Name: we have to check the next element
                ElseIf Not nextElement Is Nothing AndAlso nextElement.Name.ToString().Equals("SourceName") Then
                    'If the Source names are same then add this currentData
                    If nextElement.Attribute("Value").Value.Equals(prevData) Then
                        currentSourceDataNode.Add(currData)
                    End If
                Else
                    currentSourceDataNode.Add(currData)
                End If
            End If

        Loop Until currData.Equals(dataContainer.LastNode)
        Return dataNodeList
    End Function

    ''' <summary>
    ''' Uses the same grouping as GetContainedSourceDataNodes, but starts a new group at each change
    ''' of SegmentName value, so it produces one ScenarioInputData element per segment.
    ''' </summary>
    Public Function GetContainedScenInputNodes(ByVal defContained As XElement, ByVal dataContainer As XElement) As List(Of XElement)
        Dim dataNodeList As List(Of XElement) = Nothing
        Dim prevData As String = String.Empty
        Dim currentSourceDataNode As XElement = Nothing
        Dim currData As XElement = DirectCast(dataContainer.FirstNode, XElement)
        Do
            currData = DirectCast(currData.NextNode, XElement)
            'For every new Segment add a ScenarioInputData node (each node belongs to one Segment)
            If currData.Name.ToString().Equals("SegmentName") AndAlso Not currData.Attribute("Value").Value.Equals(prevData) Then
                prevData = currData.Attribute("Value").Value
                If dataNodeList Is Nothing Then
                    dataNodeList = New List(Of XElement)
                End If
                'Add new input data node to the list
                currentSourceDataNode = New XElement(defContained.Name)
                dataNodeList.Add(currentSourceDataNode)
            End If
            'Add all the elements until a new input data node begins
            If Not currentSourceDataNode Is Nothing Then
                Dim prevElement As XElement = DirectCast(currData.PreviousNode, XElement)
                Dim nextElement As XElement = DirectCast(currData.NextNode, XElement)
                'Take care of the Scenario
                If Not prevElement Is Nothing AndAlso prevElement.Name.ToString().Equals("ScenarioName") Then
                    currentSourceDataNode.Add(currData.PreviousNode)
                    currentSourceDataNode.Add(currData)
                    'Take care of Segment Name: we have to check the next element
                ElseIf Not nextElement Is Nothing AndAlso nextElement.Name.ToString().Equals("SegmentName") Then
                    'If the Segment names are same then add this currentData
                    If nextElement.Attribute("Value").Value.Equals(prevData) Then
                        currentSourceDataNode.Add(currData)
                    End If
                Else
                    currentSourceDataNode.Add(currData)
                End If
            End If

        Loop Until currData.Equals(dataContainer.LastNode)
        Return dataNodeList
    End Function

#End Region


End Class
