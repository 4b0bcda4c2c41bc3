' Imports stream data from an Aspen Dynamics simulation and takes its component data from a
' separate Aspen Plus properties file. ReadData first opens the properties file through an Aspen
' Plus archive to read components. It then opens the dynamics document and builds labels for its
' stored snapshots and results. The caller chooses one through SnapShotIndex, and ReadSnapshot
' loads that entry into the simulation, walks the flowsheet and its hierarchy blocks to collect
' material streams, and fills the table. ExtractData then merges the component lists and passes
' the streams and source data to the framework.
Imports System.Runtime.InteropServices

Public Class ImportAspenDynamics
    Inherits ImportAspenPlusBase
    ''' <summary>
    ''' Kept between calls, so LaunchAspenDynamcis starts the application only once; Clear quits it
    ''' and sets this field back to Nothing.
    ''' </summary>
    Private adApp As AspenDynamicsLibrary.AspenDynamics
    ''' <summary>
    ''' Set by ReadData; ReadSnapshot reads its Results and FlowSheet, so ReadData must succeed
    ''' before any snapshot is read.
    ''' </summary>
    Private adSimulation As Object

    ''' <summary>
    ''' ASPEN Dynamics Properties file name
    ''' </summary>
    Private m_PropertiesFileName As String
    ''' <summary>
    ''' Position in m_SnapShotList. Values below the snapshot count pick a snapshot; higher values
    ''' pick a result, offset by that count.
    ''' </summary>
    Private m_SnapShotIndex As Integer
    ''' <summary>
    ''' Holds snapshot labels ("S:") followed by result labels ("R:"), the order that ReadSnapshot's
    ''' index mapping expects.
    ''' </summary>
    Private m_SnapShotList As List(Of String)


    ''' <summary>
    ''' Builds table 0 whatever index is passed.
    ''' </summary>
    Public Overrides Function ConstructTable(Optional ByVal index As Integer = 0) As DataTable
        Return MyBase.ConstructTable(0)
    End Function

    Public Overrides Function ExtractData() As Boolean

        ' Both file names must be set before any merging is attempted.
        If String.IsNullOrEmpty(ModelFileName) OrElse String.IsNullOrEmpty(m_PropertiesFileName) Then Return False
        If MergeAspenCompList() = False Then
            Return False
        End If

        ' Puts component names and their FnetIndex values in order, keyed by positions 0 to
        ' m_Ncomp-1 of m_CompDictionary.
        Dim tmpCompList As New List(Of String)
        Dim tmpCompFnetIndexList As New Dictionary(Of Integer, Integer)
        For i As Integer = 0 To m_Ncomp - 1
            tmpCompList.Add(m_CompDictionary.Item(i).IdName)
            tmpCompFnetIndexList.Add(i, m_CompDictionary.Item(i).FnetIndex)
        Next
        Dim bRet As Boolean = TansferDataToFramework(m_Nstrm, m_StreamsDictionary, m_SrcNameDataDictionary, tmpCompList, tmpCompFnetIndexList)
        Return bRet
    End Function

    Public Overrides Function ReadData() As Boolean


        RaiseProgressEvent(FnetResources.Resources.ImportAspenDynamics_LoadingProperties)
        If (ModelFileName = Nothing Or PropertiesFileName = Nothing) Then Return False

        ' The returned node is the tree's "Data" element, which ReadCompData reads the components
        ' from.
        Dim node As Aspentech.AspenPlus.Happ.IHNode = LaunchAspenPlus(FnetResources.Resources.ImportAspenDynamics_UnableToLoadAspenPropertiesFile, FnetResources.Resources.ImportAspenDynamics_LoadingPropertiesFile)

        ' Extract Data
        RaiseProgressEvent(FnetResources.Resources.ImportAspenPlus_ReadingComponents)
        ReadCompData(node)
        node = Nothing

        ' read dynamics file
        Dim adResults As Object = LaunchAspenDynamcis()
        ' Only the snapshot labels are read here; stream values come later, from ReadSnapshot.
        Me.PopulateSnapshotList(adResults)
        Return True


    End Function

    Protected Overrides Function LaunchAspenPlus(ByVal strUnload As String, ByVal strLoading As String) As Aspentech.AspenPlus.Happ.IHNode
        ' read properties file

        ' Start Aspen Plus for properties file 
        Dim aspenHapp As Aspentech.AspenPlus.Happ.IHapp = Nothing
        Try
            ' An archive is created only when no application is held, so repeated calls reuse the
            ' one already loaded.
            If aspenApp Is Nothing Then
                aspenHapp = DirectCast(CreateObject("Apwn.Archive"), Aspentech.AspenPlus.Happ.IHapp)
                aspenHapp.InitFromFile2(m_PropertiesFileName)
                aspenApp = aspenHapp.Application
            End If
        Catch COMEx As COMException

            ' After a COM failure the partly opened archive is released and aspenApp is cleared,
            ' so the check below throws with the caller's strUnload message.
            aspenApp = Nothing
            If aspenHapp IsNot Nothing Then ReleaseArchive(aspenHapp)

        End Try
        If aspenApp Is Nothing Then
            Throw New Exceptions.ApplicationException(strUnload)
        End If
        RaiseProgressEvent(strLoading)
        Dim node As Aspentech.AspenPlus.Happ.IHNode
        ' Import from component tree
        node = aspenApp.Tree.Elements("Data")
        aspenApp.Visible = False
        Return node
    End Function


    Private Function LaunchAspenDynamcis() As Object

        ' Launch Aspen Dynamics
        If adApp Is Nothing Then
            adApp = DirectCast(CreateObject("AD Application"), AspenDynamicsLibrary.AspenDynamics)
        End If
        If adApp Is Nothing Then
            Throw New Exceptions.ApplicationException(FnetResources.Resources.ImportAspenDynamics_UnableToRunAspenDynamics)
        End If
        RaiseProgressEvent(FnetResources.Resources.ImportAspenDynamics_LoadingDynamicsFile)
        ' The document is opened through the IAspenModeler interface of the shared application,
        ' and the window is then hidden.
        adSimulation = DirectCast(adApp, AspenDynamicsLibrary.IAspenModeler).OpenDocument(ModelFileName)
        DirectCast(adApp, AspenDynamicsLibrary.IAspenModeler).Visible = False
        If adSimulation Is Nothing Then
            Throw New Exceptions.ApplicationException(FnetResources.Resources.ImportAspenDynamics_UnableToLoadDynamicsFile)
        End If
        RaiseProgressEvent(FnetResources.Resources.ImportAspenDynamics_LoadingSnapshots)
        Return adSimulation.Results
    End Function



    Public Overrides Sub ChangeSourceAndType(ByVal strSource As String, ByVal iType As Integer, ByVal i As Integer)
        ChangeSourceAndType(strSource, iType, i, m_SrcNameDataDictionary)
    End Sub
    Public Overrides Function IsUniqueSource(ByVal strSource As String) As Boolean
        Return IsUniqueSource(strSource, m_SrcNameDataDictionary)
    End Function

    Public Property PropertiesFileName() As String
        Get
            Return m_PropertiesFileName
        End Get
        Set(ByVal value As String)
            m_PropertiesFileName = value
        End Set
    End Property

    Private Sub PopulateSnapshotList(ByVal adResults As Object)
        Dim Results As String
        Dim ResultsCurrent As Object
        Dim ResultsIndex As Object

        If adResults Is Nothing Then Return
        ' Refreshed before counting, so the list reflects the snapshots and results stored at this
        ' point.
        Call adResults.Refresh()
        m_SnapShotList = New List(Of String)
        For ResultsIndex = 0 To adResults.SnapshotCount - 1
            ResultsCurrent = adResults.GetSnapshot(ResultsIndex)
            ' For example, a snapshot described as "Initial" at time 1.5 gives "S: Initial
            ' (T:1.500)", because the format keeps three decimals.
            Results = "S: " & ResultsCurrent.Description & " (T:" & Format(ResultsCurrent.SimulationTime, "##0.000") & ")"
            m_SnapShotList.Add(Results)
        Next


        For ResultsIndex = 0 To adResults.ResultCount - 1
            ResultsCurrent = adResults.GetResult(ResultsIndex)
            Results = "R: " & ResultsCurrent.Description & " (T:" & Format(ResultsCurrent.SimulationTime, "##0.000") & ")"
            m_SnapShotList.Add(Results)
        Next

    End Sub

    Public Property SnapShotIndex() As Integer
        Get
            Return m_SnapShotIndex
        End Get
        Set(ByVal value As Integer)
            m_SnapShotIndex = value
        End Set
    End Property

    Public Property SnapShotList() As List(Of String)
        Get
            Return m_SnapShotList
        End Get
        Set(ByVal value As List(Of String))
            m_SnapShotList = value
        End Set
    End Property

    ' Description: Read individual stream values from ASPEN Dynamics
    Public Function ReadSnapshot() As Boolean
        Dim nstrm As Int64
        Dim snapShot As Object

        RaiseProgressEvent(FnetResources.Resources.ImportAspenDynamics_ReadingSourceData)
        Dim index As Integer = m_SnapShotIndex
        Dim ResultsCount As Integer = adSimulation.Results.SnapshotCount
        ' With 3 snapshots, index 2 picks snapshot 2. Index 4 fails the snapshot range (5 > 3), so
        ' it becomes 4 - 3 = 1 and picks the second result.
        If (index + 1 > ResultsCount) Then
            index = index - ResultsCount
            snapShot = adSimulation.Results.GetResult(index)
        Else
            snapShot = adSimulation.Results.GetSnapshot(index)
        End If

        If (snapShot IsNot Nothing) Then
            ' Loads the chosen values into the live simulation before the flowsheet is read, so
            ' the streams reflect that snapshot or result.
            adSimulation.Results.CopyValues(snapShot, True, True, True, True, True, True, "", "~")
        Else
            Return False
        End If

        ' Streams are rebuilt from scratch on each call; ReadFlowsheet uses m_Nstrm as the next
        ' key, so it must start at 0.
        m_StreamsDictionary = New Dictionary(Of Integer, ImportSource)
        ' Initialise counter for total streams
        m_Nstrm = 0
        Dim sheet As Object = adSimulation.FlowSheet
        ReadFlowsheet(sheet, "Main")


        sheet = Nothing
        snapShot = Nothing

        ' Creation des listes contenant les attributs du tableau
        RaiseProgressEvent(FnetResources.Resources.ImportAspenDynamics_FormattingTables)
        m_Nstrm = m_StreamsDictionary.Count
        ' Replaces any earlier source names. Each stream gets an entry with an empty name and
        ' stream type, under the same key as in m_StreamsDictionary.
        m_SrcNameDataDictionary = New Dictionary(Of Integer, ImportSourcesBase.SrcTextData)
        For nstrm = 0 To m_Nstrm - 1
            Dim textData As New ImportSourcesBase.SrcTextData
            textData.SourceName = String.Empty
            textData.sType = ImportSourcesBase.sourceType.stream
            m_SrcNameDataDictionary.Add(CInt(nstrm), textData)
        Next
        PopulateTable()

        Return True

    End Function

    Protected Overrides Sub PopulateTable()
        PopulateTable(m_SrcNameDataDictionary, m_StreamsDictionary)
    End Sub

    Private Sub ReadFlowsheet(ByVal sheet As Object, ByVal sheetName As String)
        ' Any failing COM call only skips to the next statement, so one unreadable stream or block
        ' does not stop the walk.
        On Error Resume Next
        Dim tmpblocks As Object = sheet.Streams
        Dim stream As Object
        Dim importSource As ImportSource
        Dim blocks As Object
        Dim block As Object
        Dim objName As String

        ' Only material streams that load successfully are added and counted, which keeps the keys
        ' contiguous from 0.
        For Each stream In tmpblocks
            If stream.TypeName = "MaterialStream" Then
                importSource = New ImportSource()
                If importSource.LoadAspenDynamicsStream(stream, sheetName) Then
                    m_StreamsDictionary.Add(m_Nstrm, importSource)
                    m_Nstrm += 1
                End If
            End If
        Next
        tmpblocks = Nothing
        blocks = sheet.Blocks

        For Each block In blocks
            ' Blocks whose type name starts with "AM_HTYPE" in any letter case are walked
            ' recursively, with the path extended, for example "Main" to "Main.B1" to
            ' "Main.B1.B2".
            If StrComp(Left(block.TypeName, 8), "AM_HTYPE", vbTextCompare) = 0 Then
                objName = sheetName & "." & block.Name
                ReadFlowsheet(block, objName)
            End If
        Next block
        blocks = Nothing
        block = Nothing
        importSource = Nothing
    End Sub

    ''' <summary>
    ''' Always tags the file as "ASPENDYNAMICS"; the strType argument is not used.
    ''' </summary>
    Public Overrides Sub CreateXML(ByVal strFileName As String, ByVal strType As String)
        CreateXML(strFileName, "ASPENDYNAMICS", "Streams", m_SrcNameDataDictionary, m_StreamsDictionary)
    End Sub

    ''' <summary>
    ''' Reads the XML back into the same source and stream dictionaries that CreateXML writes from.
    ''' </summary>
    Public Overrides Function AnalyzeXML(ByVal strFileName As String) As Boolean
        Return AnalyzeXML(strFileName, "Streams", m_SrcNameDataDictionary, m_StreamsDictionary)
    End Function


    ''' <summary>
    ''' Quits Aspen Dynamics after the base cleanup, so the next ReadData starts a fresh instance
    ''' and reopens the document.
    ''' </summary>
    Public Overrides Sub Clear()

        MyBase.Clear()
        If adApp IsNot Nothing Then
            DirectCast(adApp, AspenDynamicsLibrary.IAspenModeler).Quit()
            adApp = Nothing
        End If
    End Sub

End Class
