Imports System.IO
Imports FnetResources
Imports Xceed.Zip

Friend Class BinaryCaseReader
    Implements ICaseReader

    Private Const ZippedBinaryContentFileName As String = "FnetCase.fnwxz"
    Private Const ZippedBinaryHeaderFileName As String = "FnetCaseHeader.fnwxh"

    ' Reads fnetCase from a zipped binary file
    Public Function OpenFile(ByVal filePath As String) As FlarenetCase Implements ICaseReader.OpenFile
        Dim currentCase As FlarenetCase
        ' Get a temporary folder path in user's App Data
        Dim tmpFolderPath As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)

        ' Send Message
        BackgroundWorkerMessageTransmitter.SendMessage(Resources.Status_Unpacking)

        ' Unpack case file into temporary folder
        IO.Directory.CreateDirectory(tmpFolderPath)

        ' If unpacking failed
        Try
            QuickZip.Unzip(filePath, tmpFolderPath, "*")
        Catch ex As Exception
            ' Signify unpacking failure then delete temporary directory
            MessageBox.Show(Resources.Failure_Open)
            IO.Directory.Delete(tmpFolderPath, True)
            Return Nothing
        End Try

        currentCase = Nothing
        Dim caseSoftwareVersion As FlareSystemVersion = Nothing
        Dim headerFilePath As String = Path.Combine(tmpFolderPath, ZippedBinaryHeaderFileName)
        If (File.Exists(headerFilePath)) Then
            caseSoftwareVersion = New FlareSystemVersion
            Try
                Using hdrStream As New FileStream(headerFilePath, FileMode.Open, FileAccess.Read)
                    caseSoftwareVersion.ReadFromFile(hdrStream)
                End Using
            Catch
                IO.Directory.Delete(tmpFolderPath, True)
                Throw
            End Try
        End If
        'Case Version checking
        If (CaseFileUtility.CaseInNewerVersion(caseSoftwareVersion, New FlareSystemVersion())) Then
            MessageBox.Show(Resources.Case_Saved_In_Newer_Version)
            IO.Directory.Delete(tmpFolderPath, True)
            Return Nothing
        End If

        Try
            ' Open the case file stream
            Dim caseFilePath As String = Path.Combine(tmpFolderPath, ZippedBinaryContentFileName)

            Using s As New FileStream(caseFilePath, FileMode.Open, FileAccess.Read)
                ' Create a formatter
                Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                formatter.Binder = New CaseTypeBinder()

                ' Read in the case using the formatter above
                currentCase = TryCast(formatter.Deserialize(s), FlarenetCase)

            End Using
        Catch ex As Exception
            MessageBox.Show(Resources.Failure_Open)
            IO.Directory.Delete(tmpFolderPath, True)
            Return Nothing
        End Try


        If currentCase Is Nothing Then
            IO.Directory.Delete(tmpFolderPath, True)
            Return Nothing
        Else
            If caseSoftwareVersion IsNot Nothing Then
                currentCase.OldVersion = caseSoftwareVersion
            End If
            FlarenetApplication.Instance.CurrentCase = currentCase

            'Recall Fixup
            Me.RecallFixUp(currentCase)
            objFactory.CreateSolverEngineAfterDeserializing(currentCase.CurrentSolver)

            For Each uo In currentCase.UnitOpManager.UnitOpertionObjects
                objFactory.CreateSolverUOAfterDeserializing(uo)
            Next
            GetTheDefFilesPath(currentCase)
            IO.Directory.Delete(tmpFolderPath, True)

            Return currentCase
        End If
    End Function

    Public Sub RecallFixUp(ByRef fnetcase As FlarenetCase) Implements ICaseReader.RecallFixUp
        Dim suppressDirtyFlag As Boolean = fnetcase.ScenManager.SuppressDirtyFlag
        fnetcase.ScenManager.SuppressDirtyFlag = True
        fnetcase.Preferences.RecallFixUp()
        For Each comp In fnetcase.GetComponents()
            comp.RecallFixUp()
        Next

        fnetcase.UnitOpManager.RecallFixUp()

        For Each uo In fnetcase.GetUnitOps()
            uo.RecallFixUp()
        Next

        For Each sc In fnetcase.GetScenarios()
            sc.RecallFixUp()
        Next

        fnetcase.ScenManager.SuppressDirtyFlag = suppressDirtyFlag

    End Sub

    Private Sub GetTheDefFilesPath(theCase As FlarenetCase)
        '' To handle for the users data if the path is directed to somewhere else or inexistant
        '' Export def File paths
        If Not File.Exists(theCase.Preferences.ExportDefAccess) Then
            theCase.Preferences.ExportDefAccess = ResourceHelper.DefaultDefinitionFileForAccessExport
        End If

        If Not File.Exists(theCase.Preferences.ExportDefExcel) Then
            theCase.Preferences.ExportDefExcel = ResourceHelper.DefaultDefinitionFileForExcelExport
        End If

        If Not File.Exists(theCase.Preferences.ExportDefXML) Then
            theCase.Preferences.ExportDefXML = ResourceHelper.DefaultDefinitionFileForXMLExport
        End If

        '' Import def file paths
        If Not File.Exists(theCase.Preferences.ImportDefAccess) Then
            theCase.Preferences.ImportDefAccess = ResourceHelper.DefaultDefinitionFileForAccessImport
        End If

        If Not File.Exists(theCase.Preferences.ImportDefExcel) Then
            theCase.Preferences.ImportDefExcel = ResourceHelper.DefaultDefinitionFileForExcelImport
        End If

        If Not File.Exists(theCase.Preferences.ImportDefXML) Then
            theCase.Preferences.ImportDefXML = ResourceHelper.DefaultDefinitionFileForXMLImport
        End If

    End Sub

    ''' <summary>
    ''' Lets the formatter build only the types a saved case is made of: the framework's own types,
    ''' enums, primitives, the generic collections that hold them, and the strings, identifiers,
    ''' points and type names the case writes. Any other type in the file stops the read, so a file
    ''' from elsewhere cannot have other code run while it is read.
    ''' </summary>
    Private Class CaseTypeBinder
        Inherits Runtime.Serialization.SerializationBinder

        Private Shared ReadOnly CaseValueTypes As Type() = {GetType(String), GetType(Guid), GetType(Drawing.Point), GetType(Drawing.PointF),
                                                            Type.GetType("System.UnitySerializationHolder")}

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            Dim t As Type = Type.GetType(typeName & ", " & assemblyName, False)
            If t Is Nothing OrElse Not IsCaseType(t) Then Throw New Runtime.Serialization.SerializationException(typeName)
            Return t
        End Function

        Private Shared Function IsCaseType(ByVal t As Type) As Boolean
            If t.IsArray Then Return IsCaseType(t.GetElementType())
            If t.IsGenericType AndAlso Not t.GetGenericArguments().All(AddressOf IsCaseType) Then Return False
            Return t.IsEnum OrElse t.IsPrimitive OrElse t.Assembly Is GetType(FlarenetCase).Assembly OrElse CaseValueTypes.Contains(t) OrElse
                (t.IsGenericType AndAlso (t.Namespace = "System.Collections.Generic" OrElse t.Namespace = "System.Collections.ObjectModel"))
        End Function
    End Class
End Class
