Imports System.IO
Imports System.Timers
Imports FnetEngine
Imports FnetUtilities.FnetMath
Imports FlarenetFramework.CaseReader
Imports System.Xml.Linq
Imports Xceed.FileSystem
Imports Xceed.Zip
Imports Xceed.Compression

''' <summary>
''' Single application object. Only Initialize creates it, callers reach it through Instance, and it
''' holds at most one open case at a time.
''' </summary>
Public NotInheritable Class FlarenetApplication

	''' <summary>
	''' Shared, so Initialize can call Init(0) on it before any instance exists.
	''' </summary>
	Public Shared InitApp As Initialisation.IInitApplication = New Initialisation.InitApplication
	Public Event NodeAdded(ByVal sender As Object, ByVal node As UnitOperationBase)
	Public Event NodeDeleted(ByVal sender As Object, ByVal node As UnitOperationBase)
	Public Event NodeUpdated(ByVal sender As Object, ByVal nodes As List(Of UnitOperationBase))
	Public Event InitialAndShowPFD()

	Public CurrentCase As FlarenetCase = Nothing

	''' <summary>
	''' Nothing until Initialize succeeds, and Nothing again after Terminate.
	''' </summary>
	Public Shared ReadOnly Property Instance() As FlarenetApplication
		Get
			Return m_Instance
		End Get
	End Property

	Public ReadOnly Property DocumentationDescriptions() As Documentation
		Get
			' Needs an open case; with none, reading through CurrentCase throws
			' NullReferenceException.
			Return CurrentCase.DocumentationDescriptions
		End Get
	End Property

	Public Sub SubmitNodeChanges(ByVal sender As Object, ByVal node As UnitOperationBase)
		' A single node is wrapped in a list so NodeUpdated keeps one signature for single and
		' batch updates.
		Dim nodes As New List(Of UnitOperationBase)
		nodes.Add(node)
		RaiseEvent NodeUpdated(sender, nodes)
	End Sub

	Public Sub SubmitShowPFD()
		RaiseEvent InitialAndShowPFD()
	End Sub
	''' <summary>
	''' Creates a new case.  This will erase the current case.
	''' </summary>
    Public Sub CreateNewCase(Optional ByVal skipScenarioCreation As Boolean = False)
        ' Warning!!! Garbage collected 
        CurrentCase = New FlarenetCase(True)
        ' CurrentCase must be assigned first, because CreateNewScenario reads the scenarios from
        ' it. Passing skipScenarioCreation leaves the case with no scenario and no current
        ' scenario.
        If Not skipScenarioCreation Then
            CreateNewScenario()
        End If

        ' We load the preferences without applying the HOME preferences.


		CurrentCase.Preferences.LoadSettings()


		' Preferences are loaded before this line because the unit system is taken from them.
		CurrentCase.SetCurrentUnit(CurrentCase.Preferences.Units)
		CurrentCase.LoadPipeSizes()
		' A new case has no file yet, so it starts out as unsaved.
		CurrentCase.IsDirty = True

		CreateBackupTimer()
	End Sub
	''' <summary>
	''' Opens an Aspen Flare System Analyzer file (fnwx file).
	''' <param name="filePath">Full path of the file to be opened.</param>
	''' </summary>
	Public Sub OpenFile(ByVal filePath As String)
        ' Warning!!! Garbage collected 
		Instance.CloseFile()

		Dim fileReader As ICaseReader

		' The previous case is already closed here, so Unknown, CompressedBinary and CompressedXml
		' throw NotSupportedException and leave no case open.
		Select Case CaseFileUtility.GetFileFormat(filePath)
			Case FileFormatOption.Old
                fileReader = New FlarenetFramework.CaseReader.OldCaseReader
            Case FileFormatOption.Binary
                fileReader = New BinaryCaseReader
			Case FileFormatOption.Xml
                fileReader = New XmlCaseReader
			Case Else
				Throw New NotSupportedException()

		End Select

		' A reader may return Nothing; then no case is open and no backup timer is created.
		Instance.CurrentCase = fileReader.OpenFile(filePath)
		If Not Instance.CurrentCase Is Nothing Then
			CurrentCase.CaseFileName = filePath
			CurrentCase.IsDirty = False
			CurrentCase.FixupInconsistentModelOptions()
			CreateBackupTimer()
		End If

	End Sub

	Private m_BackupTimer As Timers.Timer
	Public Sub CreateBackupTimer()
		' And evaluates every operand, which works without a case because GetPreferences then
		' returns the default preferences. No timer is made when BackupTime holds -32767 or Backup
		' is anything but 1.
		If IsCaseExists And GetPreferences().BackupTime.Value <> -32767 And GetPreferences().Backup = 1 Then
			' BackupTime is in minutes: 5 gives 5 * 60000 = 300000 ms. A zero or negative value
			' makes the Timer constructor throw ArgumentException.
			m_BackupTimer = New Timers.Timer(GetPreferences().BackupTime.Value * 60000)
			m_BackupTimer.AutoReset = True
			m_BackupTimer.Enabled = True

			' No SynchronizingObject is set, so Elapsed runs BackupNow on a thread pool thread,
			' not the UI thread.
			AddHandler m_BackupTimer.Elapsed, AddressOf BackupNow
		End If
	End Sub

	Public Sub CloseBackupTimer()
		If Not m_BackupTimer Is Nothing Then
            RemoveHandler m_BackupTimer.Elapsed, AddressOf BackupNow
            m_BackupTimer.Stop()
            m_BackupTimer.Dispose()
            m_BackupTimer = Nothing
        End If
	End Sub

	''' <summary>
	''' Rebuilds the timer so a changed BackupTime or Backup setting takes effect.
	''' </summary>
	Public Sub RefreshBackupTimer()
		CloseBackupTimer()
		CreateBackupTimer()
	End Sub

    Private Shared m_Instance As FlarenetApplication
	''' <summary>
	''' Creates an old XML file
    ''' </summary>
    ''' <param name="fileName">Full path of the file.</param>
	Public Sub CreateOldXML(ByVal fileName As String)
        ' Warning!!! Garbage collected 
        If IsCaseExists Then

            ' Does nothing when no case is open.
            Dim xmlExporter As New CaseReader.OldXMLExporter()
            xmlExporter.ExportXML(fileName)
        End If

    End Sub
	''' <summary>
	''' Saves the current case to an Aspen Flare System Analyzer file (.FNwx file).
    ''' </summary>
    ''' <param name="filePath">Full path of the file.</param>
	Public Sub SaveToFile(ByVal filePath As String)
        Dim filewriter As ICaseWriter

        ' Only Binary and Xml can be written. Old and compressed formats throw here, before the
        ' Try, so the exception reaches the caller.
        Select Case CaseFileUtility.GetFileFormat(filePath)
            Case FileFormatOption.Binary
                filewriter = New BinaryCaseWriter

            Case FileFormatOption.Xml
                filewriter = New XmlCaseWriter

            Case Else
                Throw New NotSupportedException()

        End Select

		' Write errors are shown and swallowed. CaseFileName and IsDirty then stay unchanged, so
		' the case still counts as unsaved.
		Try
			filewriter.SaveFile(CurrentCase, filePath)
		Catch ex As Exception
			MessageBox.Show(ex.Message, "Aspen Flare System Analyzer V12", MessageBoxButtons.OK, MessageBoxIcon.Error)
			Exit Sub
		End Try

		CurrentCase.CaseFileName = filePath
		CurrentCase.IsDirty = False
	End Sub
	''' <summary>
	''' Backups the current case to a Binary file (.fnwx file). The backup file will be create in the same folder as the current file being worked on.
	''' File name will be bkup_xxxx.fnwx.  
	''' </summary>
	Public Sub BackupNow(ByVal source As Object, ByVal e As ElapsedEventArgs)
        ' Warning!!! Garbage collected 
        If IsCaseExists Then
            Dim path As String
            Dim fileName As String
            Dim caseFullPath As String

            ' The folder is the directory part of WorkDir; when that is null or empty, the user's
            ' temp folder is used instead.
            path = Io.Path.GetDirectoryName(GetPreferences.WorkDir)
            If String.IsNullOrEmpty(path) Then
                path = Io.Path.GetTempPath()
            End If

            caseFullPath = CurrentCase.CaseFileName

            ' Example: a case at C:\Cases\Plant.fnw is backed up as bkup_Plant.fnwx; an unsaved
            ' case is backed up as bkup_case1.fnwx.
            If String.IsNullOrEmpty(caseFullPath) Then
                fileName = "case1.fnwx"
            Else
                fileName = Io.Path.GetFileNameWithoutExtension(caseFullPath) & ".fnwx"
            End If

            fileName = Io.Path.Combine(path, "bkup_" & fileName)
            Dim filewriter As New BinaryCaseWriter
            ' Backups are always binary, whatever format the case was opened from, and they change
            ' neither CaseFileName nor IsDirty.
            filewriter.SaveFile(CurrentCase, fileName)

        End If

    End Sub

	''' <summary>
	''' Closes the current case.  A dispose function will be call when closing.
	''' </summary>
	Public Sub CloseFile()
        ' Warning!!! Garbage collected 
        If Not CurrentCase Is Nothing Then
            ' The case is closed before its reference is dropped. The timer is closed too, so no
            ' backup fires for a case that is gone.
            CurrentCase.CloseCase()
            CloseBackupTimer()


			CurrentCase = Nothing
			' Forces a full collection so the memory held by the closed case is reclaimed now, not
			' at the next collection.
			GC.Collect()
		End If
	End Sub


	Public Function GetPreferences() As Preference
		Dim pref As Preference

		' With no case open, the lazily loaded default preferences are returned.
		If IsCaseExists() Then
			pref = CurrentCase.Preferences
		Else
			pref = DefaultPreferences
		End If

		Return pref

	End Function

	''' <summary>
	'''  A methods that sets the current units to metric.  
	''' 
	''' </summary>
	''' <remarks>
	''' This is often needed in the solving process.
	''' Make sure to call SetCurrentUnitToDefault to return the current units back to the  unit system
	''' that was last selected before this call was made.</remarks>
	Public Sub SetCurrentUnitsToMetric()
		CurrentCase.SetCurrentUnit(Common.en_Units.Metric)
	End Sub

	''' <summary>
	''' Sets the current case units back to those that were set in the preferences.
	'''  
	''' </summary>
	''' <remarks> SetCurrentUnitsToMetric causes the variables to be changed to metric units.
	''' In some cases, after Solving a case, return all the variables back to the unit 
	''' system that was last selected. This function causes all variables that are of the  
	''' type Scalar Variant (ScalarVariantType - defined in FnetUtilities) to be changed 
	''' back to the system of the user. </remarks>
	Public Sub SetCurrentUnitsToBack()
		CurrentCase.SetCurrentUnit(CurrentCase.Preferences.Units)

	End Sub

	''' <summary>
	''' Updates the format file from the preference.
	''' </summary>
	Public Sub UpdateFormatFile()
		XmlUtility.UpdateVariableFormatFile(CurrentCase.Preferences)
	End Sub

	''' <summary>
	''' Updates the label config file from the preference
	''' </summary>
	Public Sub UpdateLabelConfigFile()
		XmlUtility.UpdateLabelConfigFile(CurrentCase.Preferences)
	End Sub

	''' <summary>
	''' Updates the Quick Access Result List (QAT) from the GUI.
    ''' </summary>
    ''' <param name="QATList">New QAT List</param>
	Public Sub UpdateQATConfigFile(ByVal QATList As List(Of String))
		XmlUtility.UpdateQATConfigFile(QATList)
	End Sub

	''' <summary>
	''' Gets the current Quick Access Result List.
	''' </summary>
	''' <returns>Current QATList</returns>
	Public Function GetQATList() As List(Of String)
		Return XmlUtility.GetQATList()
	End Function

	''' <summary>
	''' Gets the print options list.
	''' </summary>
	''' <returns>Print options list</returns>
	Public Function GetPrintOptions() As List(Of String)
		Return XmlUtility.GetPrintOptions()
	End Function

	''' <summary>
	''' Updates the print options.
	''' </summary>
	''' <param name="options">New values for the print options.</param>
	Public Sub UpdatePrintOptions(ByVal options As List(Of String))
		XmlUtility.UpdatePrintOption(options)
	End Sub

	''' <summary>
	''' Gets the documentation file. The documentation file is a text file that describes all
	''' variables names.
	''' </summary>
	Public Function GetDocumentationDescriptions() As Documentation
		Return DocumentationDescriptions
	End Function

	''' <summary>
	''' Gets the known type that is used for serialization.
	''' </summary>
	Public Function GetKnownTypeList() As List(Of Type)
		' A new list is built on every call, so a caller can change it without affecting others.
		Return New List(Of Type)() From {
			GetType(FlarenetFramework.Connector),
			GetType(ControlValve),
			GetType(FlareTip),
			GetType(FlowBleed),
			GetType(HorizontalSeparator),
			GetType(OrificePlate),
			GetType(Pipe),
			GetType(ReliefValve),
			GetType(Tee),
			GetType(VerticalSeparator),
			GetType(ConnectionPosition),
			GetType(Drawing.PointF),
			GetType(Preference),
			GetType(Documentation),
			GetType(UnitOperationManager),
			GetType(ComponentManager),
			GetType(ScenarioManager),
			GetType(AnnotationManager),
			GetType(Scenario),
			GetType(Solver),
			GetType(Result),
			GetType(FlarenetCase),
			GetType(List(Of String))
		}

	End Function

	''' <summary>
	''' Creates a new Unit Operation.
	''' </summary>
	''' <param name="sender">Is needed to avoid recursive calls.  Simply pass (me)</param>
	''' <param name="nodeType">The type of Unit operation to be created.</param>
	''' <returns>A reference to the Unit Operation</returns>
	Public Function CreateNewUnitOperationObject(ByVal sender As Object, ByVal nodeType As Type, Optional ByVal isRaiseEvent As Boolean = True, Optional ByVal isSetDirty As Boolean = True) As UnitOperationBase
		' Needs an open case; nodeType selects the unit operation class the manager creates.
		Dim uo As UnitOperationBase = CurrentCase.UnitOpManager.CreateNewUnitOperationObject(nodeType, Nothing)

		If isSetDirty Then

			' This marks the scenarios dirty; it does not set the case IsDirty flag.
			CurrentCase.ScenManager.SetDirtyStatus(True)
		End If

		If isRaiseEvent Then
			RaiseEvent NodeAdded(sender, uo)
		End If

		Return uo
	End Function

	Public Sub RaiseNodeAddedEvent(ByVal sender As Object, ByVal operation As UnitOperationBase)
		RaiseEvent NodeAdded(sender, operation)
	End Sub
	''' <summary>
	''' Removes a Unit Operation from the current case.
	''' </summary>
    ''' <param name="sender">Is needed to avoid recursive calls.  Simply pass (me)</param>
    ''' <param name="uo">Unit Operation to be removed</param>
	Public Sub RemoveUnitOperationObject(ByVal sender As Object, ByVal uo As UnitOperationBase, Optional ByVal suppressSetDirty As Boolean = False, Optional ByVal suppressRaiseNodeDeleted As Boolean = False)


		' The dirty flag and the event happen only when the manager reports a removal, so an
		' unknown operation changes nothing.
		If CurrentCase.UnitOpManager.RemoveUnitOperationObject(uo) Then
			If suppressSetDirty Then
				' Do nothing
			Else
				CurrentCase.ScenManager.SetDirtyStatus(True)
			End If

			If suppressRaiseNodeDeleted Then
				' Do nothing
			Else
				RaiseEvent NodeDeleted(sender, uo)
			End If
		End If
	End Sub
	''' <summary>
	''' Gets a list of all Unit Operations in the current case.
	''' </summary>
	''' <returns>A list of the unit operations.</returns>
	Public Function GetUnitOps() As List(Of UnitOperationBase)
		Return CurrentCase.UnitOpManager.UnitOpertionObjects()
	End Function
	''' <summary>
	''' Creates a new component.
	''' </summary>
	''' <param name="comp">Component to be added.</param>
	''' <remarks> The scenario is the current scenario</remarks>
	Public Sub CreateNewComponent(ByVal comp As Component)
		' Components are kept per PropertySource, so components added under one source are not
		' listed under another.
		CurrentCase.CompManager.AddComponent(CurrentCase.PropertySource, comp)
	End Sub

	''' <summary>
	''' Removes a component.
	''' </summary>
	''' <remarks> The scenario is the current scenario</remarks>
	Public Sub RemoveComponent(ByVal comp As Component)
		CurrentCase.CompManager.Components(CurrentCase.PropertySource).Remove(comp)
	End Sub

	''' <summary>
	''' Gets a list of all components.
	''' </summary>
	''' <returns>A list  of all components for the current scenario.</returns>
	Public Function GetComponents() As List(Of Component)
		Return CurrentCase.CompManager.Components(CurrentCase.PropertySource)
	End Function

	''' <summary>
	''' Clears all components.
	''' </summary>
	Public Sub ClearComponents()
		CurrentCase.CompManager.Clear(CurrentCase.PropertySource)
	End Sub

	''' <summary>
	''' Creates a new scenario.
	''' </summary>
	Public Function CreateNewScenario() As Scenario

		Dim scen As Scenario
		' The first scenario is named Default Scenario and becomes current.
		If GetScenarios().Count = 0 Then
			scen = CurrentCase.ScenManager.CreateScenario("Default Scenario", False)
			CurrentCase.ScenManager.AddScenario(scen)
			CurrentCase.CurrentScenario = scen
		Else
			' Passing Nothing as the name leaves the naming to the manager; the current scenario
			' stays as it was.
			scen = CurrentCase.ScenManager.CreateScenario(Nothing, False)
			CurrentCase.ScenManager.AddScenario(scen)
		End If

		Return scen

	End Function


	Public Sub CreateAllPossibleSingleSourceScenarios(Optional ByVal currentscenario As Boolean = False)

		' Example: with sources A and B, and one scenario where only A is active, only a "B Only"
		' scenario is created.
		For Each uo As SourceBase In Instance.GetUnitOps().OfType(Of SourceBase)()
			If Not HasAddSingleSourceScenario(uo) Then
				CreateNewSingleSourceScenario(uo)
			End If
		Next

	End Sub

	Private Function HasAddSingleSourceScenario(ByVal uo As UnitOperationBase) As Boolean

		For Each scen As Scenario In CurrentCase.ScenManager.Scenarios
			' A scenario counts only if this source is active in it and every other source in it
			' is ignored.
			If Not scen.GetSourceData(uo.UID).Ignored Then
				Dim srcList As New List(Of SourceData)
				srcList.Add(scen.GetSourceData(uo.UID))
				' Except drops this source's own entry, so what remains is the other sources.
				If scen.SourceData.Except(srcList).Where(Function(src) Not src.Ignored).Count = 0 Then
					Return True
				Else
					HasAddSingleSourceScenario = False
				End If
			End If
		Next

	End Function

	Private Sub CreateNewSingleSourceScenario(ByVal uo As UnitOperationBase)

		' Example: a source named PSV-1 gives a scenario named "PSV-1 Only".
		Dim name As String = uo.Name & " Only"
		Dim scen As Scenario
		scen = CurrentCase.ScenManager.CreateScenario(name, False)
		' Needs a current scenario. The copy is taken first so the ignore flags set below apply on
		' top of it.
		scen.CopyFrom(CurrentCase.CurrentScenario, False)
		For Each srcData In scen.SourceData
			srcData.ScenarioName = scen.Name
			srcData.Ignored = True
		Next
		' After every source is ignored, only this one is switched back on.
		scen.GetSourceData(uo.UID).Ignored = False
		CurrentCase.ScenManager.AddScenario(scen)

	End Sub
	''' <summary>
	'''  Removes a scenario.
	''' </summary>
	Public Sub RemoveScenario(ByVal scen As Scenario)
		CurrentCase.ScenManager.RemoveScenario(scen)
	End Sub

	''' <summary>
	''' Gets a list of all scenario.
	''' </summary>
	''' <returns>A list of all scenario.</returns>
	Public Function GetScenarios() As IList(Of Scenario)
		Return CurrentCase.ScenManager.Scenarios
	End Function
	''' <summary>
	''' Gets the current scenario.  The current scenario is the one being dealt with at the moment.
	''' </summary>
	''' <returns>Current scenario</returns>
	Public Function GetCurrentScenario() As Scenario
		Return CurrentCase.CurrentScenario
	End Function

	''' <summary>
	''' Tests if a case exists
	''' </summary>
	''' <returns>Returns True if a case exists</returns>
	Public ReadOnly Property IsCaseExists() As Boolean
		Get
			Return Not Me.CurrentCase Is Nothing
		End Get
	End Property

	''' <summary>
	''' Tests if the case was fresh new case.
	''' </summary>
	Public ReadOnly Property IsNewCase() As Boolean
		Get
			Return String.IsNullOrEmpty(CurrentCase.CaseFileName)
		End Get
	End Property

	''' <summary>
	''' Get the case fullpath
	''' </summary>
	''' <returns>The case full file path name.</returns>
	Public ReadOnly Property GetCaseName As String
		Get
			Return CurrentCase.CaseFileName
		End Get
	End Property

	Private m_SolverOption As Common.en_SolverOption

	''' <summary>
	''' Gets the solver
	''' </summary>
	''' <returns>The solver for the current scenario.</returns>
	Public Function GetSolver() As Solver
		If Not (CurrentCase Is Nothing) Then
			Return CurrentCase.CurrentSolver
		Else
			Return Nothing
		End If

	End Function

	Public Property SolverOption() As Common.en_SolverOption
		Get
			' Reports Fnet when no case or solver exists.
			Dim v As Common.en_SolverOption = Common.en_SolverOption.Fnet
			If GetSolver() IsNot Nothing Then
				v = GetSolver.SolverEngine
			End If
			Return v
		End Get
		Set(value As Common.en_SolverOption)
			' Without a solver the value is only kept in the field.
			m_SolverOption = value
			If GetSolver() IsNot Nothing Then
				GetSolver.SolverEngine = value
			End If
		End Set
	End Property

	Private _defaultPreferences As Preference
	Public ReadOnly Property DefaultPreferences As Preference
		Get
			' Loaded once, on first use, then reused.
			If _defaultPreferences Is Nothing Then
				_defaultPreferences = New Preference
				_defaultPreferences.LoadSettings()
			End If
			Return _defaultPreferences
		End Get
	End Property

	Public Shared Function Initialize() As Boolean

		' Returns False when already initialized or when Init fails, and creates no instance in
		' either case.
		If m_Instance IsNot Nothing Then Return False
		If Not InitApp.Init(0) Then Return False


		m_Instance = New FlarenetApplication

		Return True
	End Function

	Public Shared Function Terminate(Optional ByVal ForceQuit As Boolean = True) As Boolean
		' InitApp.Terminate runs through Close before the instance is cleared.
		Close()

		m_Instance = Nothing

		Return True
	End Function

	''' <summary>
	''' Closes the client server connection and any other clean up needs
	''' </summary>
	Public Shared Function Close() As Boolean

		InitApp.Terminate()

		Return True
	End Function

	''' <summary>
	''' Private, so only Initialize can create the instance.
	''' </summary>
	Private Sub New()
		' The keys are set once, when the single instance is created, before any case read or
		' write reaches the Xceed libraries.
		Xceed.Compression.Licenser.LicenseKey = "YOUR-XCEED-LICENSE-KEY"
		Xceed.FileSystem.Licenser.LicenseKey = "YOUR-XCEED-LICENSE-KEY"
		Xceed.Zip.Licenser.LicenseKey = "YOUR-XCEED-LICENSE-KEY"
	End Sub

End Class
