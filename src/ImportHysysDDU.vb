' Imports dynamic depressuring and blowdown utility objects from a HYSYS case and exposes them
' through the base class's binding table, XML export and analysis, and framework transfer.
' ReadData launches HYSYS and recreates the package, component and utility dictionaries. It then
' walks the flowsheet tree to register fluid packages and their components, collects the utilities
' under sequential integer keys, and builds a parallel dictionary of blank source names under the
' same keys. The other overrides work on these two dictionaries.
Imports FnetResources
Imports FnetUtilities
Imports PropertyUtilities
Public Class ImportHysysDDU
    Inherits ImportHysysBase
    ''' <summary>
    ''' Number of loaded utilities. PopulateHysyDDUs uses it as the next free key, and
    ''' PopulateSrcTextDataDictionary later resets it to the dictionary count.
    ''' </summary>
    Private m_NDU As Integer
    ''' <summary>
    ''' Editable source name and type for each utility, keyed like m_DUsDictionary; it is Nothing
    ''' when no utility was loaded.
    ''' </summary>
    Private m_DUNameDictionary As Dictionary(Of Integer, ImportSourcesBase.SrcTextData)
    Private m_DUsDictionary As Dictionary(Of Integer, ImportSource)
    Public Sub New()
    End Sub
    Public Overrides Function ConstructTable(Optional index As Integer = 0) As DataTable
        ' Columns are cleared first so that the base rebuild starts from an empty column set on
        ' every call.
        m_BindingTable.Columns.Clear()
        MyBase.ConstructTable()
        If index = 1 Then m_BindingTable.Columns("Stream").Caption = ResourcesXaml.Header_op_DDU
        Return m_BindingTable
    End Function
    Public Overrides Function HasSourceBufferData() As Boolean
        ' The name dictionary is Nothing when nothing was loaded, so this is True only after at
        ' least one utility was read.
        If m_DUNameDictionary IsNot Nothing AndAlso m_DUNameDictionary.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overrides Function ExtractData() As Boolean
        Dim CompList As New List(Of String)
        Dim idList As New Dictionary(Of Integer, Integer)
        ' Fills the component list and id map that are passed along with the utilities.
        ExtractCompData(CompList, idList)
        Return TansferDataToFramework(m_NDU, m_DUsDictionary, m_DUNameDictionary, CompList, idList)
    End Function
    Public Overrides Function ReadData() As Boolean
        Dim sheet As Object = Nothing
        m_PackageDictionary = New Dictionary(Of Integer, Package)
        m_CompDictionary = New Dictionary(Of Integer, ImportSourcesBase.CompTextData)
        m_DUsDictionary = New Dictionary(Of Integer, ImportSource)
        RaiseProgressEvent(Resources.ImportHysys_LoadingHysysCase)
        sheet = LaunchHysys()
        If sheet Is Nothing Then Return False
        ' The counters are reset so that package, component and utility keys restart at 0 on every
        ' read.
        m_NDU = 0
        m_Ncomp = 0
        m_Npack = 0
        ReadFlowsheet(sheet.Flowsheet, "Main")
        PopulateHysyDDUs(sheet)
        ' This must run after PopulateHysyDDUs so that every loaded utility gets a matching name
        ' entry.
        PopulateSrcTextDataDictionary()
        PopulateTable()
        Return True
    End Function
    Public Overrides Sub ChangeSourceAndType(strSource As String, iType As Integer, i As Integer)
        ChangeSourceAndType(strSource, iType, i, m_DUNameDictionary)
    End Sub
    Public Overrides Function IsUniqueSource(ByVal strSource As String) As Boolean
        Return IsUniqueSource(strSource, m_DUNameDictionary)
    End Function
    Protected Overrides Sub PopulateSrcTextDataDictionary()
        ' For example, with three utilities loaded this creates keys 0, 1 and 2, each with an
        ' empty SourceName and sType 0.
        m_NDU = m_DUsDictionary.Count
        If m_NDU > 0 Then
            m_DUNameDictionary = New Dictionary(Of Integer, ImportSourcesBase.SrcTextData)
            For n As Integer = 0 To m_DUsDictionary.Count - 1
                Dim objTmp As New ImportSourcesBase.SrcTextData
                objTmp.SourceName = String.Empty
                objTmp.sType = 0
                m_DUNameDictionary.Add(n, objTmp)
            Next
        Else
            m_DUNameDictionary = Nothing
        End If
    End Sub
    Private Sub ReadFlowsheet(ByVal sheet As Object, ByVal sheetName As String)
        Dim iPackID As Long
        Dim pack As Object, FoundPack As Integer, ip As Long, p As Object

        RaiseProgressEvent(Resources.Reading & sheet.name)

        'FLR-947 nov 2010 fix bug that if a package is defined on more than one flowsheet ==> then "Property package is not in the list".
        If 1 = 1 Then
            'Check the package on flowsheet level
            pack = sheet.FluidPackage
            ' Packages are matched by name, so a package that several flowsheets share is
            ' registered only once.
            FoundPack = -1
            For ip = 0 To m_Npack - 1
                If m_PackageDictionary(ip).PackName = pack.Name Then
                    FoundPack = ip
                    Exit For
                End If
            Next
            If FoundPack < 0 Then
                'new pack found ==> update package info
                Dim iPackComp = CLng(pack.Components.Count)
                ' Component ids are laid out consecutively per package: a first package with 5
                ' components starts at 0, and the next one starts at 5.
                iPackID = m_Ncomp
                m_Ncomp += iPackComp
                'Populate Package
                PopulatePackage(iPackID, pack.name)
                m_Npack = m_Npack + 1
                'Populate Comps
                PopulateComponents(iPackComp, iPackID, pack)
            End If
        End If

        'Now process the sub flowsheets
        For Each p In sheet.Flowsheets
            ' Recursion builds a dotted path such as "Main.Sub1" for nested flowsheets.
            ReadFlowsheet(p, sheetName & "." & p.Name)
        Next
    End Sub
    Protected Overrides Sub PopulateTable()
        PopulateTable(m_DUNameDictionary, m_DUsDictionary)
    End Sub
    Public Overrides Sub CreateXML(strFileName As String, strType As String)
        CreateXML(strFileName, "HYSYS", "DDU", m_DUNameDictionary, m_DUsDictionary)
    End Sub
    Public Overrides Function AnalyzeXML(strFileName As String) As Boolean
        Return AnalyzeXML(strFileName, "DDU", m_DUNameDictionary, m_DUsDictionary)
    End Function
    Protected Sub PopulateHysyDDUs(ByVal simCase As Object)
        Dim ds As ImportSource
        For Each obj As Object In simCase.UtilityObjects
            ' Only these two TypeName values are imported. If a load fails, no key is used, so
            ' keys stay contiguous from 0.
            If obj.TypeName = "dynamicsdepressuring" Then
                ds = New ImportSource()
                If ds.LoadHysysDDU(obj) Then
                    m_DUsDictionary.Add(m_NDU, ds)
                    m_NDU += 1
                End If
            End If

            If obj.TypeName = "blowdownutility" Then
                ds = New ImportSource()
                If ds.LoadHysysBlowDownUtil(obj) Then
                    m_DUsDictionary.Add(m_NDU, ds)
                    m_NDU += 1
                End If
            End If
        Next
    End Sub
End Class
