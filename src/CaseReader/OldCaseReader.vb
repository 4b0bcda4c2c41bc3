' Loads a case saved in the older binary format into a new FlarenetCase. OpenFile first tries
' strict UTF-8 decoding and, if any byte cannot be decoded, repeats the whole load with strict
' windows-1252; any other failure shows a message and returns Nothing. OpenFile2 reads a fixed
' header, then reads the data block either straight from the file or from a compressed archive
' copied into memory, and finally calls RecallFixUp to relink objects and clear dirty flags.
' ReadDataBlock must read the sections in the exact order they were written, because each one
' starts where the previous one stopped.
Imports System.IO
Imports System.Text
Imports Xceed.FileSystem
Imports Xceed.Zip
Imports FlarenetFramework.FileHeader

Namespace CaseReader
    Friend Class OldCaseReader
        Implements ICaseReader

        Public Function OpenFile(filePath As String) As FlarenetCase Implements ICaseReader.OpenFile
            Using fileStream As FileStream = File.OpenRead(filePath)
                Try
                    ' Exception fallbacks make an invalid byte raise DecoderFallbackException
                    ' instead of being silently replaced, which is what lets the Catch below
                    ' detect a file that is not UTF-8.
                    Dim enc As Encoding = Encoding.GetEncoding(65001, New EncoderExceptionFallback(), New DecoderExceptionFallback())
                    Return OpenFile2(filePath, enc)
                Catch ex As System.Text.DecoderFallbackException
                    'try again using the windows-1252 code page
                    Dim enc As Encoding = Encoding.GetEncoding(1252, New EncoderExceptionFallback(), New DecoderExceptionFallback())
                    ' A decode failure during this second attempt is not handled by the sibling
                    ' Catch below, so it propagates to the caller.
                    Return OpenFile2(filePath, enc)
                Catch ex As Exception
                    ' Callers must check for Nothing, because every other failure ends here after
                    ' the localized message is shown.
                    fileStream.Close()
                    System.Windows.Forms.MessageBox.Show(FnetResources.Resources.Failure_Open)
                    Return Nothing
                End Try
            End Using
        End Function

        Public Function OpenFile2(filePath As String, Optional codepage As Encoding = Nothing) As FlarenetCase
            Using fileStream As FileStream = File.OpenRead(filePath)
                Dim br As New VB6BinaryReader(fileStream, codepage)

                Try
                    Dim header As New FileHeader
                    Dim newCase As New FlarenetCase(False)
                    ' The case becomes the application's current case before any section is read,
                    ' which is why both Catch blocks below call CloseFile.
                    FlarenetApplication.Instance.CurrentCase = newCase

                    newCase.LoadPipeSizes()
                    newCase.Preferences.LoadSettings()

                    ' Reads an 8-char key, a 4-char version, an Int32 build number and an Int16
                    ' compression flag, leaving the stream positioned at the data block.
                    ReadHeader(br, header)

                    'Load default unit metric for loading old file
                    newCase.Preferences.Units = Common.en_Units.Metric
                    ' Metric is set before reading so that old values load in metric units; the
                    ' unit stored in the file is applied only at the end of ReadDataBlock.
                    newCase.SetCurrentUnit(Common.en_Units.Metric)

                    If header.CompressionFlag Then
                        BackgroundWorkerMessageTransmitter.SendMessage(FnetResources.Resources.Status_Unpacking)

                        Dim zipFile As AbstractFile = New MemoryFile("ram", "fnetzip.zip")

                        Dim zipStream As Stream = zipFile.CreateWrite()

                        Dim posWrite As Integer = 0
                        Dim bufWrite(32768) As Byte
                        ' Copies the rest of the file after the header into the in-memory archive.
                        ' The VB array holds 32769 bytes, so a 70,000-byte remainder arrives as
                        ' 32769, 32769 and 4462 bytes, then Read returns 0.
                        posWrite = fileStream.Read(bufWrite, 0, bufWrite.Length)

                        While posWrite > 0
                            zipStream.Write(bufWrite, 0, posWrite)
                            posWrite = fileStream.Read(bufWrite, 0, bufWrite.Length)
                        End While

                        ' The write stream must be closed before the same memory file is opened as
                        ' a zip archive.
                        zipStream.Close()

                        ' The archive must hold an entry named fnxyy.tmp, and this reader is
                        ' given the codepage used for br.
                        Dim reader As Stream = Nothing
                        Try
                            reader = New ZippedFile(zipFile, "fnxyy.tmp").OpenRead()
                            Using inzip As New VB6BinaryReader(reader, codepage)
                                ReadDataBlock(inzip, newCase)
                            End Using
                        Finally
                            If reader IsNot Nothing Then reader.Close()
                            ' The in-memory archive is deleted whether or not reading succeeded.
                            zipFile.Delete()
                        End Try
                    Else
                        ReadDataBlock(br, newCase)
                    End If

                    br.Close()

                    ' Runs only after every section has been read, because it relinks references
                    ' between objects created by different sections.
                    RecallFixUp(newCase)

                    Return newCase
                Catch ex As DecoderFallbackException
                    ' Rethrowing with Throw keeps the exception type, so OpenFile can catch it and
                    ' retry with windows-1252.
                    FlarenetApplication.Instance.CloseFile()
                    br.Close()
                    Throw
                Catch ex As Exception
                    FlarenetApplication.Instance.CloseFile()
                    br.Close()
                    Throw
                End Try
            End Using
        End Function

        Public Sub RecallFixUp(ByRef fnetCase As FlarenetCase) Implements ICaseReader.RecallFixUp
            'SPR#1894 set dirty flag to false after loading old case
            Dim suppressFlagSaveState = fnetCase.ScenManager.SuppressDirtyFlag
            ' Dirty tracking is suppressed while objects are relinked so that the fixups do not
            ' mark the freshly loaded case as changed.
            fnetCase.ScenManager.SuppressDirtyFlag = True
            fnetCase.IsDirty = False
            fnetCase.Preferences.RecallFixUp()

            'loop through unitops, and relink all pointers
            For Each uop As UnitOperationBase In fnetCase.GetUnitOps()
                uop.RecallFixUp()
            Next

            For Each scen As FlarenetFramework.Scenario In fnetCase.ScenManager.Scenarios
                scen.RecallFixUp()
            Next

            ' Suppression is lifted before each scenario's Dirty flag is cleared; the caller's
            ' saved setting is then restored.
            fnetCase.ScenManager.SuppressDirtyFlag = False
            For Each scen As FlarenetFramework.Scenario In fnetCase.ScenManager.Scenarios
                scen.Dirty = False
            Next

            fnetCase.ScenManager.SuppressDirtyFlag = suppressFlagSaveState
        End Sub

        Private Function ReadHeader(ByVal br As VB6BinaryReader, ByRef header As FileHeader) As Boolean
            header.FredKey = New String(br.ReadChars(8))
            header.FileVersion = New String(br.ReadChars(4))
            header.FileBuildNo = br.ReadInt32
            ' Any nonzero value is treated as true by the If in OpenFile2 and selects the
            ' compressed path.
            header.CompressionFlag = br.ReadInt16

            Return True
        End Function

        Private Sub ReadDataBlock(ByVal br As BinaryReader, ByRef fnetCase As FlarenetCase)
            BackgroundWorkerMessageTransmitter.SendMessage(FnetResources.Resources.Status_Loading, "PFD") 'NON-NLS
            Dim pfdData As New PFD
            Dim newLabelType As Integer = -1
            pfdData.ReadObject(br)
            pfdData.SetDataInFramework(fnetCase.AnnoManager)
            ' The label type read from the PFD is handed to the preferences transfer just below.
            newLabelType = pfdData.LabelTypeIndex            '8/27/04

            BackgroundWorkerMessageTransmitter.SendMessage(FnetResources.Resources.Status_Loading, "Preferences") 'NON-NLS
            Dim prefs As New Preferences
            prefs.ReadObject(br)
            prefs.TransferData(fnetCase.Preferences, newLabelType)  '3/8/05

            BackgroundWorkerMessageTransmitter.SendMessage(FnetResources.Resources.Status_Loading, "Pipe Class") 'NON-NLS
            Dim pipcls As New PipeClass
            ' Reading this section advances the stream so that the following sections start at the
            ' right position.
            pipcls.ReadObject(br)

            BackgroundWorkerMessageTransmitter.SendMessage(FnetResources.Resources.Status_Loading, "Documentation") 'NON-NLS
            Dim Doc As New Documentation
            Doc.ReadObject(br)
            fnetCase.DocumentationDescriptions = Doc.GetFrameworkObject()

            BackgroundWorkerMessageTransmitter.SendMessage(FnetResources.Resources.Status_Loading, "Engine") 'NON-NLS
            Dim eng As New Solver
            eng.ReadObject(br)
            fnetCase.CurrentSolver = eng.GetFrameworkObject()       '12/30/05

            Dim oldComponents As New Components
            oldComponents.ReadObject(br)
            ' Set before components are added, because AddComponent takes the property source as
            ' an argument.
            fnetCase.PropertySource = Common.en_PropertySource.Native '13-July-2018
            ' April 2005 E084 move b4 move pipes into nodes
            For Each comp As Component In oldComponents.comps
                fnetCase.CompManager.AddComponent(fnetCase.PropertySource, comp.GetFrameworkObject())
            Next

            oldComponents.SetDataInFramework(fnetCase.CompManager)

            Dim pips As New Pipes
            pips.ReadObject(br)
            For Each oldPipe As Pipe In pips.gn
                fnetCase.UnitOpManager.AddOldUnitOperationObject(oldPipe.GetFrameworkObject())
            Next

            Dim nds As New Nodes
            ' The node reader needs the component count read above, so components must always
            ' precede nodes.
            nds.ReadObject(br, oldComponents.NumberOfComponents)
            For Each nd In nds.go
                fnetCase.UnitOpManager.AddOldUnitOperationObject(nd.GetFrameworkObject())
            Next

            ' Runs after both pipes and nodes have been added to the case, since it looks both of
            ' them up by name.
            ReLink(fnetCase, pips, nds)

            Dim oldScenarios As New Scenarios

            ' The stored current index and scenario count come first, followed by that many
            ' scenario records.
            oldScenarios.ReadCurrentIndexAndCount(br)
            For n As Integer = 1 To oldScenarios.Count
                Dim scen As FlarenetFramework.Scenario = oldScenarios.ReadNextScenario(br, prefs.ViewPhaseProperties).GetFrameworkObject(fnetCase)
                fnetCase.ScenManager.AddScenario(scen)
            Next

            fnetCase.ScenManager.CurrentScenario = fnetCase.ScenManager.Scenarios(oldScenarios.CurrentScenario)

            BackgroundWorkerMessageTransmitter.SendMessage(FnetResources.Resources.Status_Loading, "Messages") 'NON-NLS
            Dim oldMessages As New Messages
            oldMessages.ReadObject(br)
            fnetCase.Messages = oldMessages.GetFrameworkObject()

            BackgroundWorkerMessageTransmitter.SendMessage(FnetResources.Resources.Status_Finalizing)
            fnetCase.CompManager.RecallFixUp(fnetCase.PropertySource)
            ' The current unit is set from Preferences.Units before that property is overwritten
            ' with the unit stored in the file.
            fnetCase.SetCurrentUnit(fnetCase.Preferences.Units)
            fnetCase.Preferences.Units = CType(prefs.Units, Common.en_Units)
        End Sub

        ''' <summary>
        ''' Rebuilds each pipe's connections from the names stored in the old records. The loops use
        ''' 0-based slots and AddConnection uses 1-based slots. For example, if pipe slot 0 names a
        ''' node whose slot 2 names the pipe, the result is AddConnection(1, ConnectionInfo(3,
        ''' node)).
        ''' </summary>
        Private Sub ReLink(ByVal fnetCase As FlarenetCase, ByRef pips As Pipes, ByRef nds As Nodes)

            For Each uop As FlarenetFramework.Pipe In fnetCase.GetUnitOps().OfType(Of FlarenetFramework.Pipe)()
                ' flr1 is typed Object, so ConName and Name are resolved by late binding at run
                ' time.
                Dim flr1 As Object = pips.gn.Find(Function(obj As Object) obj.Name = uop.Name)
                For i As Integer = 0 To uop.MaxConnectionCount - 1
                    Dim pnt1 As String = CStr(flr1.ConName(i))
                    If Not String.IsNullOrEmpty(pnt1) Then
                        Dim flr2 = fnetCase.GetUnitOps.Find(Function(obj) obj.Name = pnt1)
                        Dim pnt2 As String = flr2.Name
                        Dim flr3 = nds.go.Find(Function(obj) ((obj IsNot Nothing) AndAlso (obj.Name = pnt2)))
                        ' -32767 marks that no slot on the node names this pipe; in that case no
                        ' connection is added.
                        Dim port As Integer = -32767
                        For loop2 As Integer = 0 To flr2.MaxConnectionCount - 1
                            ' The loop does not stop at the first match, so if several node slots
                            ' name the pipe, the last one wins.
                            If flr3.ConName(loop2) = flr1.Name Then port = loop2
                        Next

                        If port <> -32767 Then
                            uop.AddConnection(i + 1, New ConnectionInfo(port + 1, flr2))
                        End If
                    End If
                Next
            Next
        End Sub
    End Class
End Namespace
