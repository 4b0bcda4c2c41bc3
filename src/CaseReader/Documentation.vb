' Reads preference, pipe-class and documentation records from a versioned binary case file and
' copies the preference and documentation values onto framework objects. Each ReadObject consumes
' its record field by field in a fixed order, so callers must call them in stream order and each
' must read exactly as many bytes as the record holds. The transfer methods run after reading and
' match private field names to framework property names by reflection, using two-column tables of
' names.
Imports System.Reflection
Namespace CaseReader
''' <summary>
''' Holds preference values decoded from the file, then pushes them onto a framework Preference
''' through TransferData, which only gives meaningful values after ReadObject has run.
''' </summary>
Public Class Preferences
    ''' <summary>
    ''' Record version read first, which decides which fields the rest of ReadObject expects and in
    ''' what order.
    ''' </summary>
    Private mVersion As Integer

    Private mStatusbar As Integer
    Private mToolbar As Integer
    ''' <summary>
    ''' Public and absent from the mapping table, so SetObject does not copy it; callers read it
    ''' directly.
    ''' </summary>
    Public Units As Integer
    Private mBackup As Integer
    Private mBackupTime As Integer
    Private mEditOnAdd As Integer
    Private mFileCompression As Integer
    Private mDefaultComposition As Integer
    Private mDefaultMaterial As Integer
    Private mDefaultUseClass As Integer
    Private mDefaultTee As Integer
    Private mDefaultCsRoughness As Double
    Private mDefaultSsRoughness As Double
    ''' <summary>
    ''' Scratch target for every fixed-width string read, including fields that are read only to
    ''' advance the stream and then overwritten.
    ''' </summary>
    Private mTempDir As String
    Private mWorkDir As String
    Private mDatabaseComponents As String
    Private mDatabaseSchedules As String
    Private mDatabaseFittings As String
    Private mImportDefAccess As String
    Private mImportDefExcel As String
    Private mImportDefXML As String
    Private mExportDefAccess As String
    Private mExportDefExcel As String
    Private mExportDefXML As String
    Private mShowTotalPressure As Integer
    Private mViewPhaseProperties As Integer
    Private mShowRatedProperties As Integer
    Private mSaveDatabaseDirs As Long
    Private mSaveReports As Long
    Private mSaveXml As Long
    Private mAutoFlashSources As Integer
    Private mPfdScale As Double
    Private mProfileViewType As Integer
    Private mEditBackGround As Long
    Private mEditForeGround As Long
    Private mWoodForTrees As Long
    Private mTraceBuffer As Long
	Private mWireIcons As Long
	Private mPrintHeader As Long
	Private mPrintFooter As Long
	Private mPrintMargin As Double
	Private mPfdTileScale As Double

	Private mPfdFontName As String
	Private mPfdFontSize As Single

	Private mUseSigFigs As Long
	Private mSigFigs As Long

	Private mExpandProperties As Long

	Private mFixedRatedIssue As Long

    ''' <summary>
    ''' Each row pairs a private field of this class with a property on the framework Preference; 36
    ''' rows, so the array holds 72 elements. The field name in column one must match a declared
    ''' field exactly.
    ''' </summary>
    Private mMappingWithFrameworkPreference(,) As String = {{"mStatusbar", "Statusbar"}, {"mToolbar", "Toolbar"}, {"mBackup", "Backup"},
                                                    {"mBackupTime", "BackupTime"}, {"mEditOnAdd", "EditOnAdd"}, {"mFileCompression", "FileCompression"},
                                                    {"mDefaultComposition", "DefaultComposition"}, {"mDefaultMaterial", "DefaultMaterial"},
                                                    {"mDefaultUseClass", "DefaultUseClass"}, {"mDefaultTee", "DefaultTee"},
                                                    {"mDefaultCsRoughness", "DefaultCsRoughness"}, {"mDefaultSsRoughness", "DefaultSsRoughness"},
                                                    {"mShowTotalPressure", "ShowTotalPressure"}, {"mViewPhaseProperties", "ViewPhaseProperties"}, {"mShowRatedProperties", "ShowRatedProperties"},
                                                    {"mSaveDatabaseDirs", "SaveDatabaseDirs"}, {"mSaveReports", "SaveReports"}, {"mSaveXml", "SaveXml"},
                                                    {"mAutoFlashSources", "AutoFlashSources"}, {"mPfdScale", "PfdScale"}, {"mProfileViewType", "ProfileViewType"},
                                                    {"mEditBackGround", "EditBackGround"}, {"mEditForeGround", "EditForeGround"},
                                                    {"mWoodForTrees", "WoodForTrees"}, {"mTraceBuffer", "TraceBuffer"}, {"mWireIcons", "WireIcons"},
                                                    {"mPrintHeader", "PrintHeader"}, {"mPrintFooter", "PrintFooter"}, {"mPrintMargin", "PrintMargin"},
													{"mPfdTileScale", "PrintTiledScale"}, {"mPfdFontName", "PfdFontName"}, {"mPfdFontSize", "PfdFontSize"},
													{"mUseSigFigs", "UsingSignficantFigure"}, {"mSigFigs", "SignficantFigure"}, {"mExpandProperties", "ExpandProperties"},
                                                    {"mFixedRatedIssue", "FixedRatedIssue"}}

    ''' <summary>
    ''' Decodes one preference record; any version outside 1 to 19 reads only the version value and
    ''' leaves every other field unchanged.
    ''' </summary>
    Public Function ReadObject(br As VB6BinaryReader) As Boolean
        mVersion = br.ReadLong()
        ' Versions 1 to 8 and 9 to 19 have different layouts, and within each range later versions
        ' append fields, each guarded by a minimum-version check.
        Select Case mVersion
            Case 1 To 8
                mStatusbar = br.ReadInteger()
                mToolbar = br.ReadInteger()
                Units = br.ReadInteger()
                mBackup = br.ReadInteger()
                mBackupTime = br.ReadInteger()
				mEditOnAdd = br.ReadInteger()
                mFileCompression = br.ReadInteger()
                mDefaultComposition = br.ReadInteger()
                mDefaultMaterial = br.ReadInteger()
                mDefaultUseClass = br.ReadInteger()
                mDefaultTee = br.ReadInteger()
                mDefaultCsRoughness = br.ReadDouble()
                mDefaultSsRoughness = br.ReadDouble()
                ' In the 1 to 8 layout this 255-character field is read but never trimmed into a
                ' named field; the path fields of this class are never set by this branch.
                mTempDir = br.ReadChars(255)

                ' Fields added in later versions are given a default first and overwritten only
                ' when present, e.g. version 3 reads ShowTotalPressure and ViewPhaseProperties but
                ' keeps ProfileViewType at 0.
                mShowTotalPressure = 0
                If mVersion >= 2 Then mShowTotalPressure = br.ReadInteger()

                mViewPhaseProperties = 1
                If mVersion >= 3 Then mViewPhaseProperties = br.ReadInteger()

                ' Three more 255-character fields consumed only to keep the stream position
                ' aligned.
                mTempDir = br.ReadChars(255)
                mTempDir = br.ReadChars(255)
                mTempDir = br.ReadChars(255)

                mSaveDatabaseDirs = 0
                mSaveReports = 0
                mSaveXml = 0

                mTempDir = br.ReadChars(255)
                ' One plus fifteen fields are skipped here before AutoFlashSources can be read.
                For idx As Integer = 1 To 15
                    mTempDir = br.ReadChars(255)
                Next

                mAutoFlashSources = br.ReadInteger()
                mPfdScale = br.ReadDouble()

                mProfileViewType = 0
                If mVersion >= 4 Then mProfileViewType = br.ReadInteger()

                mEditBackGround = 0
                mEditForeGround = 0
                If mVersion >= 5 Then
                    mEditBackGround = br.ReadLong()
                    mEditForeGround = br.ReadLong()
                End If

                mWoodForTrees = 0
                If mVersion >= 6 Then mWoodForTrees = br.ReadLong()

                mWireIcons = 0
                If mVersion >= 7 Then mWireIcons = br.ReadLong()

                ' Version 8 records carry eight more 255-character fields, again consumed and
                ' discarded.
                If mVersion >= 8 Then
                    mTempDir = br.ReadChars(255)
                    mTempDir = br.ReadChars(255)
                    mTempDir = br.ReadChars(255)
                    mTempDir = br.ReadChars(255)
                    mTempDir = br.ReadChars(255)
                    mTempDir = br.ReadChars(255)
                    mTempDir = br.ReadChars(255)
                    mTempDir = br.ReadChars(255)
                End If

                ' Older records store no chart font, so a fixed font name and size are supplied.
                mPfdFontName = "Arial"
                mPfdFontSize = 8

            ' Versions 9 to 19 store the save flags before the optional path blocks, and those
            ' flags decide whether the blocks exist in the stream.
            Case 9 To 19 
                mStatusbar = br.ReadInteger()
                mToolbar = br.ReadInteger()
                Units = br.ReadInteger()
                mBackup = br.ReadInteger()
                mBackupTime = br.ReadInteger()
				mEditOnAdd = br.ReadInteger()
                mFileCompression = br.ReadInteger()
                mDefaultComposition = br.ReadInteger()
                mDefaultMaterial = br.ReadInteger()
                mDefaultUseClass = br.ReadInteger()
                mDefaultTee = br.ReadInteger()
                mDefaultCsRoughness = br.ReadDouble()
                mDefaultSsRoughness = br.ReadDouble()
                mTempDir = br.ReadChars(255)
                mShowTotalPressure = br.ReadInteger()
                mViewPhaseProperties = br.ReadInteger()

                ' Defaults of 1 mean a record too old to hold a flag is treated as containing the
                ' matching block, e.g. version 12 has no SaveReports or SaveXml values, so both
                ' blocks below are read.
                mShowRatedProperties = 1
				If mVersion >= 16 Then mShowRatedProperties = br.ReadInteger()
                mSaveDatabaseDirs = 1
                If mVersion >= 11 Then mSaveDatabaseDirs = br.ReadLong()
                mSaveReports = 1
                If mVersion >= 15 Then mSaveReports = br.ReadLong()
                mSaveXml = 1
                If mVersion >= 15 Then mSaveXml = br.ReadLong()
                ' The three database paths are present only when the flag read or defaulted above
                ' is exactly 1; any other value skips all three reads.
                If mSaveDatabaseDirs = 1 Then
                    mTempDir = br.ReadChars(255)
                    mDatabaseComponents = mTempDir.Trim
                    mTempDir = br.ReadChars(255)
                    mDatabaseSchedules = mTempDir.Trim
                    mTempDir = br.ReadChars(255)
                    mDatabaseFittings = mTempDir.Trim
                End If
                ' The working directory field is read whatever the flags are.
                mTempDir = br.ReadChars(255)
                mWorkDir = mTempDir.Trim
                ' The report block is fifteen 255-character fields, all discarded.
                If mSaveReports = 1 Then
                    mTempDir = br.ReadChars(255)
                    mTempDir = br.ReadChars(255)
                    mTempDir = br.ReadChars(255)
                    For idx As Integer = 1 To 12
                        mTempDir = br.ReadChars(255)
                    Next
                End If
                mAutoFlashSources = br.ReadInteger()
				mPfdScale = br.ReadDouble()
                mProfileViewType = br.ReadInteger()
                mEditBackGround = br.ReadLong()
                mEditForeGround = br.ReadLong()

                mWoodForTrees = br.ReadLong()
                ' Fields introduced at different versions interleave here; for version 12
                ' TraceBuffer, PrintHeader and PrintFooter are read but PrintMargin and
                ' PfdTileScale stay unread.
                If mVersion >= 10 Then mTraceBuffer = br.ReadLong()
                mWireIcons = br.ReadLong()
                If mVersion >= 12 Then
                    mPrintHeader = br.ReadLong()
                    mPrintFooter = br.ReadLong()
                End If
                ' The margin (version 14) is stored before the tile scale (version 13), so these
                ' two checks must stay in this order even though the versions are not ascending.
                If mVersion >= 14 Then mPrintMargin = br.ReadDouble()
                If mVersion >= 13 Then mPfdTileScale = br.ReadDouble()
                ' Eight fields are read in this block; only the first, third, fifth and seventh
                ' are kept as import and export definitions.
                If mSaveXml = 1 Then
                    mTempDir = br.ReadChars(255)
                    mImportDefAccess = mTempDir.Trim
                    mTempDir = br.ReadChars(255)
                    mTempDir = br.ReadChars(255)
                    mImportDefExcel = mTempDir.Trim
                    mTempDir = br.ReadChars(255)
                    mTempDir = br.ReadChars(255)
                    mImportDefXML = mTempDir.Trim
                    mTempDir = br.ReadChars(255)
                    mTempDir = br.ReadChars(255)
                    mExportDefAccess = mTempDir.Trim
                    mTempDir = br.ReadChars(255)
                End If
				' Font name and size sit between the two import/export blocks, so the second block
				' must be read after them.
				mTempDir = br.ReadChars(255)
				mPfdFontName = mTempDir.Trim

				mPfdFontSize = br.ReadSingle()
				' Four more fields, of which the first and third become the Excel and XML export
				' definitions.
				If mSaveXml = 1 Then
					mTempDir = br.ReadChars(255)
					mExportDefExcel = mTempDir.Trim
					mTempDir = br.ReadChars(255)
					mTempDir = br.ReadChars(255)
					mExportDefXML = mTempDir.Trim
					mTempDir = br.ReadChars(255)
				End If
				If mVersion >= 17 Then
					mUseSigFigs = br.ReadLong()
					mSigFigs = br.ReadLong()
				End If

				If mVersion >= 18 Then
					mExpandProperties = br.ReadLong()
				End If

                If mVersion >= 19 Then
                    mFixedRatedIssue = br.ReadLong()
                End If
        End Select
    End Function

    Public ReadOnly Property ViewPhaseProperties() As Integer
		Get
			Return mViewPhaseProperties
		End Get
	End Property

    Private Function SetObject(preference As Preference) As Boolean
        ' Length counts every cell of the two-dimensional table, so halving it gives the row
        ' count; 72 cells give indices 0 to 35.
        For i As Integer = 0 To mMappingWithFrameworkPreference.Length / 2 - 1
            ' A field missing from the class makes GetField return Nothing and the following
            ' GetValue call fail, so the table must be edited whenever a mapped field is renamed.
            Dim fi As FieldInfo = Me.GetType().GetField(CStr(mMappingWithFrameworkPreference(i, 0)), BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim prop As PropertyInfo = preference.GetType().GetProperty(CStr(mMappingWithFrameworkPreference(i, 1)))
            Utility.SetObject(preference, fi.GetValue(Me), prop)
        Next

        'Apply defaults 
        preference.DefaultCsThermalConductivity.InternalValue = 51.91
		preference.DefaultSsThermalConductivity.InternalValue = 16.29
    End Function
    ''' <summary>
    ''' Copies the mapped fields, then sets the display label from the caller's index, which the
    ''' file does not supply.
    ''' </summary>
    Public Sub TransferData(pre As Preference, labelIndex As Integer)
        SetObject(pre)
        pre.DisplayLabel = labelIndex
    End Sub
End Class

''' <summary>
''' Consumes a pipe-class record: a version, then two count-prefixed lists of entries.
''' </summary>
Public Class PipeClass
    Private mVersion As Integer
    Private mCount As Integer
    Private mEntry As PipeClassEntry

    Public Function ReadObject(br As VB6BinaryReader) As Boolean
        mVersion = br.ReadLong()
        ' Each of the two passes reads its own count, so an empty list is a count of 0 and its
        ' inner loop does not run.
        For i As Integer = 0 To 1
            mCount = br.ReadLong()
            mEntry = New PipeClassEntry()
            For j As Integer = 1 To mCount
                ' Every entry goes through the same mEntry instance, so each read overwrites the
                ' previous entry's values.
                mEntry.ReadObject(br)
            Next
        Next
    End Function
End Class

''' <summary>
''' One pipe-class entry: a version followed by two 20-character text fields.
''' </summary>
Public Class PipeClassEntry
    Private mVersion As Integer
    Private mNominal As String
    Private mSchedule As String

    Public Function ReadObject(br As VB6BinaryReader) As Boolean
        mVersion = br.ReadLong()
        ' The fixed-width characters become a string with trailing whitespace removed.
        mNominal = New String(br.ReadChars(20)).TrimEnd()
        mSchedule = New String(br.ReadChars(20)).TrimEnd()
    End Function
End Class

''' <summary>
''' Reads the job documentation record and builds a framework Documentation object from it through a
''' name table like the one in Preferences.
''' </summary>
Public Class Documentation
    Private mVersion As Integer
    Private mUser As String
    Private mJobNo As String
    Private mProject As String
    Private mDescription As String

    Private mMappingWithFrameworkDocumentation(,) As String = {{"mUser", "UserName"}, {"mJobNo", "JobCode"}, {"mProject", "Project"},
                                                    {"mDescription", "Description"}}
    Public Function ReadObject(br As VB6BinaryReader) As Boolean
        mVersion = br.ReadLong()
        ' Field widths are 40, 20, 40 and 255 characters, read in this order; changing one width
        ' shifts every later field.
        mUser = New String(br.ReadChars(40)).TrimEnd()
		mJobNo = New String(br.ReadChars(20)).TrimEnd
		mProject = New String(br.ReadChars(40)).TrimEnd
		mDescription = New String(br.ReadChars(255)).TrimEnd
    End Function

    Private Function SetObject(documentation As FlarenetFramework.Documentation) As Boolean
        ' Four rows give eight cells, so the loop visits indices 0 to 3.
        For i As Integer = 0 To mMappingWithFrameworkDocumentation.Length / 2 - 1
            Dim fi As FieldInfo = Me.GetType().GetField(CStr(mMappingWithFrameworkDocumentation(i, 0)), BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim prop As PropertyInfo = documentation.GetType().GetProperty(CStr(mMappingWithFrameworkDocumentation(i, 1)))
            Utility.SetObject(documentation, fi.GetValue(Me), prop)
        Next

    End Function

    ''' <summary>
    ''' Returns a new framework object filled from the values ReadObject stored, so ReadObject must
    ''' be called first.
    ''' </summary>
    Public Function GetFrameworkObject() As FlarenetFramework.Documentation
        Dim documentation As New FlarenetFramework.Documentation()
        SetObject(documentation)
        Return documentation
    End Function

End Class
End Namespace
