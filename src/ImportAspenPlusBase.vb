' Loads a simulator model file through the Aspen Plus COM interface and turns its component list
' into components the host application can use. LaunchAspenPlus opens the model once, keeps the
' application object in aspenApp and returns the tree's Data node. ReadCompData walks that node's
' component specifications and petroleum characterization results into m_CompDictionary and
' m_Ncomp. MergeAspenCompList then matches each entry against the existing component list and a
' property table, creating components where it can and reporting the rest. The calls must run in
' that order, since each reads what the previous one stored, and Clear closes the application so
' the next launch opens the file again.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Aspentech.AspenPlus.Happ
Imports FnetResources

Public Class ImportAspenPlusBase
    Inherits ImportSourcesBase

    ''' <summary>
    ''' Because result is ByRef, a handler can pass a Boolean answer back to the code that raises
    ''' the event.
    ''' </summary>
    Public Event UnrecognizedAspenPureComponent(ByVal compName As String, ByRef result As Boolean)

    'Aspen programming constants
    Protected Const HAP_RECORDTYPE As Integer = 1

    ''' <summary>
    ''' True once LaunchAspenPlus has stored an application object, and until Clear drops it.
    ''' </summary>
    Public Overrides Function HasSourceObject() As Boolean
        Return Not aspenApp Is Nothing
    End Function

    ''' <summary>
    ''' Does nothing in this class; because it is Overridable, a derived class can supply the
    ''' behaviour.
    ''' </summary>
    Protected Overridable Sub PopulateSrcTextDataDictionary()

    End Sub

    'Variables for the Aspen Plus Simulator interface
    Protected aspenApp As IHapp

    ''' <summary>
    ''' Closes and releases an archive whose file failed to load, so that no server is left running.
    ''' </summary>
    Protected Shared Sub ReleaseArchive(ByVal archive As IHapp)
        Try
            ' Close can itself fail on an archive that did not load; the COMException is swallowed
            ' so that the COM reference below is still released.
            archive.Close()
        Catch closeEx As COMException
        End Try
        Marshal.ReleaseComObject(archive)
    End Sub

    ''' <summary>
    ''' Opens ModelFileName in a new archive server only when no application is held yet, so
    ''' repeated calls reuse the same one. A COMException while creating or loading releases the
    ''' archive, leaves aspenApp Nothing and becomes an ApplicationException carrying strUnload;
    ''' other exception types are not caught here and reach the caller. On success strLoading is
    ''' raised as progress, the application is hidden, and the tree's Data node is returned for
    ''' ReadCompData.
    ''' </summary>
    Protected Overridable Function LaunchAspenPlus(ByVal strUnload As String, ByVal strLoading As String) As IHNode

        Dim aspenArchive As IHapp = Nothing

        Try
            If aspenApp Is Nothing Then
                aspenArchive = CreateObject("Apwn.Archive")
                'Load from file
                aspenArchive.InitFromFile2(ModelFileName)
                ' aspenApp is assigned only after InitFromFile2 returns, so a load that throws
                ' never leaves an application stored.
                aspenApp = aspenArchive.Application
            End If
        Catch ex As COMException
            If Not aspenArchive Is Nothing Then ReleaseArchive(aspenArchive)
            aspenApp = Nothing
        End Try

        ' This check also covers the reuse path: when an application is already held, only the
        ' progress message is raised.
        If aspenApp Is Nothing Then
            Throw New Exceptions.ApplicationException(strUnload)
        Else
            RaiseProgressEvent(strLoading)
        End If

        Dim blockSheet As IHNode = aspenApp.Tree.Elements("Data")

        'Just set the Aspen application to invisible
        aspenApp.Visible = False

        'Return block node
        Return blockSheet
    End Function

    'Read Aspen Components 
    Protected Sub ReadCompData(ByVal sheet As Object)
        'Need to read in the number of components first to set the sizes of the Components struct
        On Error Resume Next
        ' Because of On Error Resume Next above, a failing COM read, cast or dictionary lookup
        ' anywhere in this method continues at the following statement instead of raising to the
        ' caller.
        Dim natoCompNo As Long = 0
        Dim naspTotCompNo As Long = 0
        Dim naspPureCompNo As Long = 0
        Dim Comp_mode As String
        Dim Component, HyCompName, ComponInd, compdbnames As Object
        Dim bIsThereHypoComp As Boolean
        Dim mAsCompNa As Dictionary(Of Integer, CompTextData)
        Dim mAtCompNa As Dictionary(Of Integer, CompTextData)
        Dim mHyCompNa As Dictionary(Of Integer, CompTextData)
        Dim Itempo As Long
        Dim temp_ind As Long

        ' Component types, database names and CAS numbers all come from the Components,
        ' Specifications, Input node of the sheet passed in.
        Dim compsheet As Object = sheet.Elements("Components").Elements("Specifications").Elements("Input")
        Dim comptypeheet As Object = compsheet.Elements("TYPE").Elements

        Dim comp As Object
        ' The first pass only counts. CONV is conventional; PSEUDO, BLEND and ASSAY only flag that
        ' characterization results must be read; any other value counts as a pure component.
        ' Example: TYPE values CONV, CONV, ASSAY and one other value give natoCompNo 2,
        ' naspPureCompNo 1 and the flag set.
        For Each comp In comptypeheet
            Comp_mode = comp.Value
            If Comp_mode = "CONV" Then
                natoCompNo += 1
            ElseIf Comp_mode = "PSEUDO" Then
                bIsThereHypoComp = True
            ElseIf Comp_mode = "BLEND" Then
                bIsThereHypoComp = True
            ElseIf Comp_mode = "ASSAY" Then
                bIsThereHypoComp = True
            Else
                naspPureCompNo += 1
            End If
        Next comp

        If natoCompNo > 0 Then
            mAtCompNa = New Dictionary(Of Integer, CompTextData)
            compdbnames = compsheet.Elements("DBNAME").Elements
            Dim casnNames As Object = compsheet.Elements("CASN").Elements
            Itempo = 0
            temp_ind = 0
            ' DBNAME and CASN are read at the same position temp_ind as the TYPE entry, so the
            ' three lists must share order and length. Itempo counts only CONV entries, so the
            ' keys run from 0 to natoCompNo-1 without gaps.
            For Each comp In comptypeheet
                If comp.Value = "CONV" Then
                    Component = compdbnames.Item(temp_ind)
                    Dim casn As Object = casnNames.Item(temp_ind)
                    Dim atCompData As New CompTextData
                    atCompData.IdName = Component.Name
                    atCompData.DbName = Component.Value
                    atCompData.CASN = casn.Value
                    ' Type 1 marks a conventional component, which MergeAspenCompList looks up by
                    ' database name and then by CAS number.
                    atCompData.Type = 1
                    mAtCompNa.Add(Itempo, atCompData)
                    Itempo += 1
                End If
                temp_ind += 1
            Next comp


            Component = Nothing
            compdbnames = Nothing

        End If

        If naspPureCompNo > 0 Then
            mHyCompNa = New Dictionary(Of Integer, CompTextData)
            Itempo = 0
            For Each comp In comptypeheet
                Comp_mode = comp.Value
                ' This excludes the same four modes as the first pass, so it adds exactly
                ' naspPureCompNo entries. Only the element's Name is kept, and type 4 entries can
                ' later be matched only by an existing component of that name.
                If Not ((Comp_mode = "CONV") Or (Comp_mode = "ASSAY") Or (Comp_mode = "PSEUDO") Or (Comp_mode = "BLEND")) Then
                    Dim hyComp As New CompTextData
                    hyComp.IdName = comp.Name
                    mHyCompNa.Add(Itempo, hyComp)
                    mHyCompNa(Itempo).Type = 4
                    Itempo += 1
                End If
            Next comp
        End If

        comptypeheet = Nothing
        compsheet = Nothing
        compdbnames = Nothing

        ' The PSEUDO, BLEND and ASSAY entries themselves are not copied. Instead, every name in
        ' the characterization output's COMP_NAMES list becomes a type 3 component, so
        ' naspTotCompNo can differ from the number of those entries.
        If bIsThereHypoComp Then
            Dim compsheet2 As Object = sheet.Elements("Components").Elements("PetroCharacterization").Elements("Results").Elements("Output")

            HyCompName = compsheet2.Elements("COMP_NAMES").Elements
            naspTotCompNo = HyCompName.Count

            If naspTotCompNo > 0 Then
                mAsCompNa = New Dictionary(Of Integer, CompTextData)
                Itempo = 0
                For Each comp In HyCompName
                    Dim hyComp As New CompTextData
                    hyComp.IdName = comp.Value
                    hyComp.Type = 3
                    mAsCompNa.Add(Itempo, hyComp)
                    Itempo += 1
                Next comp
                ' Each property list below is applied by position to the entry created from the
                ' same COMP_NAMES index, so all of them rely on COMP_NAMES ordering.
                Itempo = 0
                ComponInd = compsheet2.Elements("VAL1").Elements
                For Each comp In ComponInd
                    mAsCompNa(Itempo).Nbp = comp.ValueForUnit(22, 1)
                    Itempo += 1
                Next comp
                Itempo = 0
                ComponInd = compsheet2.Elements("MW").Elements
                For Each comp In ComponInd
                    mAsCompNa(Itempo).MolWt = comp.Value
                    Itempo += 1
                Next comp
                Itempo = 0
                ComponInd = compsheet2.Elements("API").Elements
                For Each comp In ComponInd
                    ' Worked example: an API value of 31.5 gives 141217 / 163, about 866.36.
                    mAsCompNa(Itempo).StdDensity = 141217 / (comp.Value + 131.5)
                    Itempo += 1
                Next comp
                Itempo = 0
                ComponInd = compsheet2.Elements("TCMX").Elements
                For Each comp In ComponInd
                    mAsCompNa(Itempo).Tc = comp.ValueForUnit(22, 1)
                    Itempo += 1
                Next comp
                Itempo = 0
                ComponInd = compsheet2.Elements("PCMX").Elements
                For Each comp In ComponInd
                    mAsCompNa(Itempo).pc = comp.ValueForUnit(20, 5)
                    Itempo += 1
                Next comp
            End If

            compsheet2 = Nothing
            HyCompName = Nothing
        End If

        '   set the property and constants in Fnet core
        m_Ncomp = CInt(natoCompNo + naspPureCompNo + naspTotCompNo)
        ' The combined dictionary is keyed 0 to m_Ncomp-1, with conventional entries first, then
        ' pure, then petroleum. With the example counts and a five-name COMP_NAMES list, m_Ncomp
        ' is 8: keys 0-1 are CONV, 2 is pure and 3-7 are petroleum. MergeAspenCompList indexes
        ' these contiguous keys directly.
        m_CompDictionary = New Dictionary(Of Integer, CompTextData)
        Dim ctpo As Long = 0

        ' When a count is zero the loop body never runs, so the temporary dictionary left Nothing
        ' for that group is never read.
        For Itempo = 0 To natoCompNo - 1
            Dim fnetComp As New CompTextData
            fnetComp.IdName = mAtCompNa(Itempo).IdName
            fnetComp.DbName = mAtCompNa(Itempo).DbName
            fnetComp.CASN = mAtCompNa(Itempo).CASN
            fnetComp.Type = mAtCompNa(Itempo).Type
            m_CompDictionary.Add(ctpo, fnetComp)
            ctpo += 1
        Next Itempo

        For Itempo = 0 To naspPureCompNo - 1
            Dim fnetComp As New CompTextData
            fnetComp.IdName = mHyCompNa(Itempo).IdName
            fnetComp.Type = mHyCompNa(Itempo).Type
            m_CompDictionary.Add(ctpo, fnetComp)
            ctpo += 1
        Next Itempo

        For Itempo = 0 To naspTotCompNo - 1
            Dim fnetComp As New CompTextData
            fnetComp.IdName = mAsCompNa(Itempo).IdName
            fnetComp.Nbp = mAsCompNa(Itempo).Nbp
            fnetComp.StdDensity = mAsCompNa(Itempo).StdDensity
            fnetComp.MolWt = mAsCompNa(Itempo).MolWt
            fnetComp.Tc = mAsCompNa(Itempo).Tc
            fnetComp.pc = mAsCompNa(Itempo).pc
            fnetComp.Type = mAsCompNa(Itempo).Type
            ' Only the petroleum group carries property values and the Hypothetical flag into the
            ' final entries; the other groups copy names, identifiers and type only.
            fnetComp.Hypothetical = True
            m_CompDictionary.Add(ctpo, fnetComp)
            ctpo += 1
        Next Itempo
    End Sub

    ''' <summary>
    ''' Runs three passes over m_CompDictionary. The first renames conventional entries to the
    ''' table's componentName when the property table knows them. The second finds or creates a
    ''' matching application component for each entry. The third reports the entries left without
    ''' one. Returns True only when no entry is left at FnetIndex -1, and also when m_Ncomp is zero.
    ''' </summary>
    Protected Function MergeAspenCompList() As Boolean
        Dim i As Long
        Dim CompName As String
        Dim fCompName As String
        Dim allFound As Boolean = True
        Dim wComp As Component
        Dim Added As Boolean
        Dim ok As Boolean
        Dim hypoAdded As Boolean = False
        Dim rows() As DataRow

        ' The property table is read once here and used both to rename conventional components and
        ' to fill in type 5 components.
        Dim aPropertiesDataTable As DataTable = DataServices.ComponentDataService.GetPropertyValueTableForImport()

        'if aspen list has Pure components, try to find if those are also present in fnet comp list or db.

        If m_Ncomp > 0 Then
            For i = 0 To m_Ncomp - 1

                'Confirm comp is available in purecompdata table.

                rows = Nothing

                ' FnetName starts as the model's own name. The later name match and the
                ' unknown-component message both use it, so it is set before any type test.
                m_CompDictionary.Item(CInt(i)).FnetName = m_CompDictionary.Item(CInt(i)).IdName

                If m_CompDictionary.Item(CInt(i)).Type = 1 Then
                    Dim strName As String

                    ' Lookup order: aspen_name by DbName, falling back to IdName when DbName is
                    ' Nothing, then the CAS number if the name gave no rows. Single quotes in the
                    ' name are doubled so the DataTable.Select filter stays a valid string
                    ' literal.
                    strName = m_CompDictionary.Item(CInt(i)).DbName
                    If strName Is Nothing Then
                        strName = m_CompDictionary.Item(CInt(i)).IdName
                    End If
                    If Not (strName Is Nothing) Then
                        rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "aspen_name='{0}'", strName.Trim().Replace("'", "''")))
                    End If

                    If rows Is Nothing OrElse rows.Count <= 0 Then

                        strName = m_CompDictionary.Item(CInt(i)).CASN

                        If Not (strName Is Nothing) Then
                            rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "CAS='{0}'", strName.Trim()))
                        End If
                    End If

                    If Not rows Is Nothing AndAlso rows.Count > 0 Then
                        ' Component is available in purecompdata table

                        ' Set the new component name so that it matches with component in db.

                        m_CompDictionary.Item(CInt(i)).FnetName = CType(rows(0).Item("componentName"), String)
                        ' Type 5 sends the entry to the branch that builds a full component from
                        ' the property table, if the application has no component under the new
                        ' name.
                        m_CompDictionary.Item(CInt(i)).Type = 5

                    End If

                End If

            Next i
        End If

        If m_Ncomp > 0 Then
            For i = 0 To m_Ncomp - 1
                If Not m_CompDictionary.Item(CInt(i)).FnetName Is Nothing Then

                    ' Names are compared trimmed and upper-cased, so the match ignores case and
                    ' surrounding spaces; the first matching component wins.
                    CompName = m_CompDictionary.Item(CInt(i)).FnetName.Trim().ToUpper()

                    ' -1 means no component yet, and the third pass reports any entry still at -1
                    ' as unknown.
                    m_CompDictionary.Item(CInt(i)).FnetIndex = -1

                    For fnetIndex As Long = 0 To FlarenetApplication.Instance.GetComponents().Count - 1

                        fCompName = FlarenetApplication.Instance.GetComponents().Item(CInt(fnetIndex)).Name.Trim().ToUpper()

                        If CompName = fCompName Then
                            m_CompDictionary.Item(CInt(i)).FnetIndex = fnetIndex
                            Exit For
                        End If
                    Next

                    If m_CompDictionary.Item(CInt(i)).FnetIndex = -1 Then

                        wComp = New Component
                        Added = False
                        ok = True

                        ' Types 1 and 4 only set a name and add nothing, so an unmatched entry of
                        ' either type stays at -1. Types 2 and 3 are added only when
                        ' EstimateUnknown returns True, and type 5 is always added from the table
                        ' rows.
                        Select Case m_CompDictionary.Item(CInt(i)).Type

                            Case 1  'Conventional aspen component

                                wComp.Name = m_CompDictionary.Item(CInt(i)).FnetName
                                ok = False

                            Case 2
                                'Hypothetical component
                                'Not a typical at this time, backup only

                                wComp.Name = m_CompDictionary.Item(CInt(i)).FnetName
                                wComp.MolWt = m_CompDictionary.Item(CInt(i)).MolWt
                                wComp.StdDensity.Value = m_CompDictionary.Item(CInt(i)).StdDensity
                                wComp.NBP.Value = m_CompDictionary.Item(CInt(i)).Nbp

                                ok = False
                                If wComp.EstimateUnknown Then
                                    Added = True
                                    hypoAdded = True
                                    FlarenetApplication.Instance.CreateNewComponent(wComp)
                                End If

                            Case 3                      ' Hypothetical petro comp with VLE data

                                wComp.Name = m_CompDictionary.Item(CInt(i)).FnetName
                                wComp.MolWt = m_CompDictionary.Item(CInt(i)).MolWt
                                wComp.StdDensity.Value = m_CompDictionary.Item(CInt(i)).StdDensity
                                wComp.NBP.Value = m_CompDictionary.Item(CInt(i)).Nbp
                                wComp.Tc.Value = m_CompDictionary.Item(CInt(i)).Tc
                                wComp.Pc.Value = m_CompDictionary.Item(CInt(i)).pc
                                wComp.Hypo = True
                                ok = False
                                If wComp.EstimateUnknown Then
                                    Added = True
                                    hypoAdded = True
                                    FlarenetApplication.Instance.CreateNewComponent(wComp)
                                End If

                            Case 4
                                ' Hypothetical pure comp without VLE data

                                wComp.Name = m_CompDictionary.Item(CInt(i)).FnetName
                                ok = False

                            Case 5

                                ' Aspen pure component found in pure component data table, not yet in the component list

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'",
                                   m_CompDictionary.Item(CInt(i)).FnetName, "Molwt"))

                                ' Every property read in this branch must have at least one
                                ' row for the component. An empty result makes rows(0) throw,
                                ' and this function has no error handler, so the whole merge
                                ' stops. CASN is set here only when the model gives one.
                                wComp.UniqueID = CType(rows(0).Item("id"), Long)
                                If Not m_CompDictionary.Item(CInt(i)).CASN Is Nothing Then wComp.CASN = m_CompDictionary.Item(CInt(i)).CASN.Trim()

                                wComp.Name = m_CompDictionary.Item(CInt(i)).FnetName.Trim()

                                ' create pure component

                                wComp.MolWt = CType(rows(0).Item("value"), Double)

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "StdDensity"))
                                wComp.StdDensity.Value = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "Nbp"))
                                wComp.NBP.Value = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "Watson"))
                                wComp.WatsonK = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "pc"))
                                wComp.Pc.Value = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "Tc"))
                                wComp.Tc.Value = CDbl(rows(0).Item("value"))
                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "Vc"))
                                wComp.Vc.Value = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "Vchar"))
                                wComp.Vchar.Value = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "Acentric"))
                                wComp.Omega = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "sOmega"))
                                wComp.OmegaSRK = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "HiA"))
                                wComp.Ha.Value = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "HiB"))
                                wComp.Hb.Value = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "HiC"))
                                wComp.Hc.Value = CDbl(rows(0).Item("value"))
                                ' Parameter group for heat capacity temperature curve
                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "HiD"))
                                wComp.Hd.Value = CDbl(rows(0).Item("value"))
                                ' Parameter group for heat capacity temperature curve
                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "HiE"))
                                wComp.He.Value = CDbl(rows(0).Item("value"))
                                ' Parameter group for heat capacity temperature curve
                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "HiF"))
                                wComp.Hf.Value = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "Scoef"))

                                wComp.S = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "ViscA"))
                                wComp.ViscA = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "ViscB"))
                                wComp.ViscB = CDbl(rows(0).Item("value"))

                                rows = aPropertiesDataTable.Select(String.Format(CultureInfo.InvariantCulture, "componentName='{0}' and propertyName='{1}'", m_CompDictionary.Item(CInt(i)).FnetName, "HeatOfCombustion"))

                                wComp.HeatOfCombustion = CDbl(rows(0).Item("value"))
                                ' The fluid type is read from the Type column of the
                                ' HeatOfCombustion row and parsed case-insensitively. A value that
                                ' matches no en_FluidType name makes Enum.Parse throw.
                                wComp.Type = CType([Enum].Parse(GetType(Common.en_FluidType), CStr(rows(0).Item("Type")), True), Common.en_FluidType)

                                Added = True
                                wComp.FixHypoIDandName()

                                FlarenetApplication.Instance.CreateNewComponent(wComp)

                        End Select

                        If Added Then
                            ' The new component is taken to be the last one in the list, so its
                            ' index is Count - 1.
                            m_CompDictionary.Item(CInt(i)).FnetIndex = FlarenetApplication.Instance.GetComponents().Count - 1
                        End If

                    End If

                End If
            Next i
        End If

        Dim complist = String.Empty

        If m_Ncomp > 0 Then
            For i = 0 To m_Ncomp - 1
                If m_CompDictionary.Item(CInt(i)).FnetIndex = -1 Then
                    ' Builds a comma-separated list. For unmatched names A and B the result is "A,
                    ' B", which fills the resource message's placeholder.
                    complist = complist + IIf(String.IsNullOrEmpty(complist), String.Empty, ", ") + m_CompDictionary.Item(CInt(i)).FnetName
                    allFound = False
                End If
            Next

            If Not allFound Then
                Dim errmsg As String = String.Format(CultureInfo.InvariantCulture, ResourcesMessage.Message_Import_SourceUnknownComp_Error, complist)
                Dim error_ As New ErrorMessage(en_ErrorType.Error, errmsg, Nothing, "")

                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(error_)

            End If

            ' hypoAdded is set only when a case 2 or case 3 component was created.
            If allFound And hypoAdded Then
                Dim Hygerror_ As New ErrorMessage(en_ErrorType.Message, ResourcesMessage.Message_Import_SourceHypoComp_Message, Nothing, "")
                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(Hygerror_)
            End If

        End If
        wComp = Nothing
        ' False tells the caller that some entry was unmatched, although components matched or
        ' created in this call stay in the application.
        Return allFound ' success
    End Function

    Public Overrides Sub Clear()

        ' Dropping aspenApp makes HasSourceObject return False and lets the next LaunchAspenPlus
        ' open the model file again.
        If Not aspenApp Is Nothing Then
            aspenApp.Close()
            aspenApp = Nothing
        End If

    End Sub
End Class
