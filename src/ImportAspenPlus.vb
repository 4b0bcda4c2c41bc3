' Imports Aspen Plus case data as source records, either process streams or pressure-relief
' blocks, chosen by StreamsOrPRBIndex (0 for streams, any other value for relief blocks). ReadData
' launches the case and reads components. It then walks the "Main" flowsheet and every nested
' hierarchy block, filling both the stream and relief-block dictionaries, and builds the name and
' display tables for the mode current at that time. ExtractData later merges the component list,
' converts relief-block fractions to a mole basis and passes the selected set to the base-class
' transfer. Each mode-dependent override reads the same index, so the index should be set before
' ReadData.
Option Explicit On

Imports AspenTech.CompositeDoc
Imports AspenTech.CompositeDoc.CompositeDocument
Imports System
Imports System.IO
Imports System.Collections.Generic

Public Class ImportAspenPlus
Inherits ImportAspenPlusBase

    ''' <summary>
    ''' Number of relief blocks read. While ReadFlowsheet runs it is also the next key for
    ''' PRBsDictionary, and it is reset to the dictionary count when the name table is built.
    ''' </summary>
    Private NPRB As Integer
    ''' <summary>
    ''' Display name and source type for each relief block, keyed 0 to NPRB-1; set to Nothing when
    ''' no relief blocks were read.
    ''' </summary>
    Private PrbNameDictionary As Dictionary(Of Integer, ImportSourcesBase.SrcTextData)
    ''' <summary>
    ''' Relief blocks loaded from the flowsheet, keyed by read order starting at 0, across all
    ''' nested sub-flowsheets.
    ''' </summary>
    Private PRBsDictionary As Dictionary(Of Integer, ImportSource)

    Private m_StreamsOrPRBIndex As Integer
    ''' <summary>
    ''' 0 selects the stream dictionaries in every mode-dependent override below; any other value
    ''' selects the relief-block dictionaries.
    ''' </summary>
    Public Property StreamsOrPRBIndex() As Integer
        Get
            Return m_StreamsOrPRBIndex
        End Get
        Set(ByVal value As Integer)
            m_StreamsOrPRBIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Columns are cleared first so both branches start empty. Index 0 uses the base layout; any
    ''' other index builds the relief-block layout, whose numeric headers embed the current unit on
    ''' a second line, e.g. "Mass Flow", a line break, then the unit in brackets.
    ''' </summary>
    Public Overrides Function ConstructTable(Optional ByVal index As Integer = 0) As DataTable
        Dim unitStr As String = String.Empty
        m_BindingTable.Columns.Clear()

        If index = 0 Then
            MyBase.ConstructTable(0)
        Else
            'reconstruct the whole table
            m_BindingTable.Columns.Add("PR Block", GetType(System.String))
            m_BindingTable.Columns.Add("Source", GetType(System.String))
            m_BindingTable.Columns.Add("Source Type", GetType(System.String))
            unitStr = XmlUtility.GetUnitString("MassFlow")
            m_BindingTable.Columns.Add("Mass Flow" & vbCrLf & "(" & unitStr & ")", GetType(System.Double))
            unitStr = XmlUtility.GetUnitString("Pressure")
            m_BindingTable.Columns.Add("Pressure" & vbCrLf & "(" & unitStr & ")", GetType(System.Double))
            unitStr = XmlUtility.GetUnitString("Temperature")
            m_BindingTable.Columns.Add("Temperature" & vbCrLf & "(" & unitStr & ")", GetType(System.Double))
            unitStr = XmlUtility.GetUnitString("SmallArea")
            m_BindingTable.Columns.Add("Orifice Area" & vbCrLf & "(" & unitStr & ")", GetType(System.Double))
        End If

        Return Me.m_BindingTable
    End Function

    ''' <summary>
    ''' Exit Function returns False, the Boolean default, when no model file is named or the
    ''' component merge fails.
    ''' </summary>
    Public Overrides Function ExtractData() As Boolean
        If String.IsNullOrEmpty(ModelFileName) Then
            Exit Function
        End If

        If MergeAspenCompList() = False Then
            Exit Function
        End If

        ' Builds two lookups from the merged components, the names in position order and each
        ' position mapped to its FnetIndex, and passes both to the transfer.
        Dim listCompName As New List(Of String)
        Dim listAspenIndex As New Dictionary(Of Integer, Integer)
        For i As Integer = 0 To m_Ncomp - 1
            listCompName.Add(m_CompDictionary(i).IdName)
            listAspenIndex.Add(i, m_CompDictionary(i).FnetIndex)
        Next

        Dim bExtract As Boolean = False
        If m_StreamsOrPRBIndex = 0 Then
            bExtract = TansferDataToFramework(m_Nstrm, m_StreamsDictionary, m_SrcNameDataDictionary, listCompName, listAspenIndex)
        Else
            ' Relief-block fractions are rewritten on a mole basis in place before transfer;
            ' stream data is passed as read.
            ConvertPRBFracs()
            bExtract = TansferDataToFramework(NPRB, PRBsDictionary, PrbNameDictionary, listCompName, listAspenIndex)
        End If

        Return bExtract
    End Function

    Private Sub ConvertPRBFracs()
        ' Under On Error Resume Next a failing statement is skipped and the loops carry on, so one
        ' bad component or block does not stop the rest.
        On Error Resume Next

        'convert mole fractions from mass or volume fraction data
        For Each src As ImportSource In PRBsDictionary.Values
            If src.FracBasis <> "MOLE" Then
                Dim dictIndexNum As New Dictionary(Of Integer, Double)

                Dim numericTot As Double = 0.0
                Dim molWt As Double = 0.0
                Dim density As Double = 0.0

                Dim idx As Long
                Dim iName As Long
                Dim compName As String
                For idx = 0 To src.NumComp - 1
                    compName = src.CompNames(CInt(idx))
                    density = 0.0
                    molWt = 0.0

                    'determine component density
                    For iName = 0 To m_Ncomp - 1
                        ' Components are matched by IdName and the first match supplies standard
                        ' density and molecular weight; an unmatched name leaves both at 0.
                        If compName = m_CompDictionary(CInt(iName)).IdName Then
                            density = FlarenetApplication.Instance.GetComponents(m_CompDictionary(CInt(iName)).FnetIndex).StdDensity.Value
                            molWt = FlarenetApplication.Instance.GetComponents(m_CompDictionary(CInt(iName)).FnetIndex).MolWt

                            Exit For
                        End If
                    Next

                    'determine mole fractions
                    If density > 0 And molWt > 0 Then
                        If src.FracBasis = "MASS" Then
                            dictIndexNum.Add(CInt(idx), src.Fracs(CInt(idx)) / molWt)
                        Else
                            dictIndexNum.Add(CInt(idx), src.Fracs(CInt(idx)) * density / molWt)
                        End If

                        numericTot += dictIndexNum(CInt(idx))
                    Else
                        dictIndexNum.Add(CInt(idx), 0.0)
                    End If
                Next

                'ok, got species numbers and total, so determine suitably normalised mole fracs and replace
                If numericTot > 0 Then
                    For idx = 0 To src.NumComp - 1
                        dictIndexNum(CInt(idx)) = dictIndexNum(CInt(idx)) / numericTot
                        src.Fracs(CInt(idx)) = dictIndexNum(CInt(idx))
                    Next idx
                    ' The basis switches to MOLE only when the total is positive; otherwise the
                    ' fractions and basis stay unchanged, and the block is tried again on the next
                    ' call.
                    src.FracBasis = "MOLE"
                End If
            End If
        Next
    End Sub

    Public Overrides Function ReadData() As Boolean

        RaiseProgressEvent(FnetResources.Resources.ImportAspenPlus_LoadingAspenPlusCase)

        ' The returned node is the root that ReadFlowsheet walks; the progress messages frame each
        ' stage of the load.
        Dim appNode As Aspentech.AspenPlus.Happ.IHNode = Me.LaunchAspenPlus(FnetResources.Resources.ImportAspenPlus_UnableToLoadAspenPlusCase, FnetResources.Resources.ImportAspenPlus_LoadedAspenPlusCase)

        RaiseProgressEvent(FnetResources.Resources.ImportAspenPlus_ReadingComponents)
        ReadCompData(appNode)

        'determine streams
        RaiseProgressEvent(FnetResources.Resources.ImportAspenPlus_ReadingSourceData)

        m_StreamsDictionary = New Dictionary(Of Integer, ImportSource)
        PRBsDictionary = New Dictionary(Of Integer, ImportSource)

        ' Both counters serve as dictionary keys across the recursive ReadFlowsheet calls, so they
        ' must be zero before the top-level call.
        m_Nstrm = 0
        NPRB = 0
        Me.ReadFlowsheet(appNode, "Main")

        appNode = Nothing

        RaiseProgressEvent(FnetResources.Resources.ImportAspenPlus_FormattingTables)
        ' The name dictionary must exist before PopulateTable, which reads it alongside the
        ' matching source dictionary.
        Me.PopulateSrcTextDataDictionary()
        Me.PopulateTable()

        ' Always reports True once the steps above have run.
        Return True
    End Function

    Public Overrides Function HasSourceObject() As Boolean
        ' True while an Aspen Plus application object is held; Clear releases it, so this turns
        ' False afterwards.
        If Me.aspenApp Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Overrides Sub ChangeSourceAndType(ByVal strSource As String, ByVal iType As Integer, ByVal i As Integer)
        If m_StreamsOrPRBIndex = 0 Then
            ChangeSourceAndType(strSource, iType, i, Me.m_SrcNameDataDictionary)
        Else
            ChangeSourceAndType(strSource, iType, i, Me.PrbNameDictionary)
        End If
    End Sub

    Public Overrides Function IsUniqueSource(ByVal strSource As String) As Boolean
        If m_StreamsOrPRBIndex = 0 Then
            Return IsUniqueSource(strSource, Me.m_SrcNameDataDictionary)
        End If
        Return IsUniqueSource(strSource, Me.PrbNameDictionary)
    End Function

    ''' <summary>
    ''' Rebuilds the name table for the current mode, with a blank name for each source. Streams are
    ''' all typed as stream, and the stream count is refreshed from its dictionary.
    ''' </summary>
    Protected Overrides Sub PopulateSrcTextDataDictionary()
        Dim iSrc As Integer
        If m_StreamsOrPRBIndex = 0 Then
            m_Nstrm = m_StreamsDictionary.Count
            m_SrcNameDataDictionary = New Dictionary(Of Integer, ImportSourcesBase.SrcTextData)

            For iSrc = 0 To m_StreamsDictionary.Count - 1
                Dim srcTextData As New ImportSourcesBase.SrcTextData
                srcTextData.SourceName = String.Empty
                srcTextData.sType = ImportSourcesBase.sourceType.stream
                m_SrcNameDataDictionary.Add(iSrc, srcTextData)
            Next
        Else
            NPRB = PRBsDictionary.Count
            ' With no relief blocks, the name table is cleared.
            If NPRB > 0 Then
                PrbNameDictionary = New Dictionary(Of Integer, ImportSourcesBase.SrcTextData)
                iSrc = 0
                For Each src As ImportSource In PRBsDictionary.Values
                    Dim srcTextData As New ImportSourcesBase.SrcTextData
                    srcTextData.SourceName = String.Empty
                    ' Only "PSV" and "PSV-PSD" relief blocks are typed as psv; every other type is
                    ' treated as a stream.
                    If src.SourceType = "PSV" Or src.SourceType = "PSV-PSD" Then
                        srcTextData.sType = ImportSourcesBase.sourceType.psv
                    Else
                        srcTextData.sType = ImportSourcesBase.sourceType.stream
                    End If

                    PrbNameDictionary.Add(iSrc, srcTextData)
                    iSrc = iSrc + 1
                Next
            Else
                PrbNameDictionary = Nothing
            End If
        End If
    End Sub

    Protected Overrides Sub PopulateTable()
        If m_StreamsOrPRBIndex = 0 Then
            Me.PopulateTable(Me.m_SrcNameDataDictionary, Me.m_StreamsDictionary)
        Else
            Me.PopulateTable(PrbNameDictionary, PRBsDictionary)
        End If
    End Sub

    ''' <summary>
    ''' Recursive walk of one flowsheet node. Streams and relief blocks that load are added under
    ''' the running counters, then hierarchy blocks are entered with a dotted name path. On Error
    ''' Resume Next lets a missing element be skipped instead of ending the walk.
    ''' </summary>
    Private Sub ReadFlowsheet(ByVal sheet As Object, ByVal sheetName As String)
        On Error Resume Next
        Dim Streams As Object
        Dim src As ImportSource
        Dim PRB As ImportSource
        Dim singleBlock As Object
        Dim nextElement As Object

        ' Nothing below runs when the node has no "Streams" element, so that node's relief blocks
        ' and sub-flowsheets are not read either.
        If sheet.Elements("Streams") Is Nothing = False Then
            Streams = sheet.Elements("Streams").Elements
            If Streams Is Nothing = False Then
                Dim singleStream As Object
                For Each singleStream In Streams
                    src = New ImportSource
                    If src.LoadAspenStream(singleStream, sheetName) Then
                        m_StreamsDictionary.Add(m_Nstrm, src)
                        m_Nstrm += 1
                    End If
                Next singleStream
            End If

            ' If any element in this chain is missing, the error is skipped and prbs keeps its
            ' initial Nothing, so relief-block reading is passed over.
            Dim prbs As Object = sheet.Elements("Flowsheeting Options").Elements("Pres-Relief").Elements
            If prbs Is Nothing = False Then
                Dim singlePrb As Object
                For Each singlePrb In prbs
                    PRB = New ImportSource
                    If PRB.LoadAspenPRB(singlePrb, sheetName) Then
                        PRBsDictionary.Add(NPRB, PRB)
                        NPRB += 1
                    End If
                Next singlePrb
            End If

            Dim theBlocks As Object = sheet.Elements("Blocks").Elements
            Dim hierarchyString As String
            For Each singleBlock In theBlocks
                ' A block whose attribute number 6, trimmed, reads "Hierarchy" is a sub-flowsheet.
                ' Its "Data" element is read with a dotted path, e.g. "Main.B1", and deeper levels
                ' extend it further.
                If singleBlock.AttributeValue(CType(6, Aspentech.AspenPlus.Happ.HAPAttributeNumber)).Trim() = "Hierarchy" Then
                    hierarchyString = CStr(sheetName & "." & singleBlock.Name)
                    nextElement = singleBlock.Elements("Data")
                    Me.ReadFlowsheet(nextElement, hierarchyString)
                End If
            Next singleBlock
        End If

        Streams = Nothing
        singleBlock = Nothing
        nextElement = Nothing
        src = Nothing
        PRB = Nothing
    End Sub

    Public Overrides Sub CreateXML(ByVal strFileName As String, ByVal strType As String)
        If m_StreamsOrPRBIndex = 0 Then
            ' Both modes write under the "ASPENPLUS" tag, with the section named "Streams" or
            ' "PRBs" so AnalyzeXML can find it again.
            Me.CreateXML(strFileName, "ASPENPLUS", "Streams", Me.m_SrcNameDataDictionary, Me.m_StreamsDictionary)
        Else
            Me.CreateXML(strFileName, "ASPENPLUS", "PRBs", Me.PrbNameDictionary, Me.PRBsDictionary)
        End If
    End Sub

    Public Overrides Function AnalyzeXML(ByVal strFileName As String) As Boolean
        If m_StreamsOrPRBIndex = 0 Then
            ' Reads back the section that CreateXML wrote for the same mode into the matching name
            ' and source dictionaries.
            Return Me.AnalyzeXML(strFileName, "Streams", Me.m_SrcNameDataDictionary, Me.m_StreamsDictionary)
        End If
        Return Me.AnalyzeXML(strFileName, "PRBs", Me.PrbNameDictionary, Me.PRBsDictionary)
    End Function

    Public Overrides Sub Clear()
        ' Closes the running Aspen Plus application and drops the reference; does nothing when
        ' none is held.
        If Me.aspenApp Is Nothing = False Then
            Me.aspenApp.Close(Type.Missing)
            Me.aspenApp = Nothing
        End If
    End Sub

End Class
