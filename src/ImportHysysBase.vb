' Imports component properties from a HYSYS simulation through late-bound COM calls and registers
' them as application components. LaunchHysys attaches to or starts HYSYS, finds or opens the case
' named by ModelFileName, and records whether it opened that case itself. Subclass code then walks
' the case's packages, calling PopulateComponents to fill m_CompDictionary and PopulatePackage to
' record each package's component range. ExtractCompData matches every imported component to the
' application's component list and creates the missing ones. Clear closes the case only if
' LaunchHysys opened it, and quits HYSYS once no cases remain open.
Imports System.IO
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Windows.Forms
Imports Microsoft.Win32

Public MustInherit Class ImportHysysBase
    Inherits ImportSourcesBase

    ''' <summary>
    ''' Used as the key in PopulatePackage, so the caller must give each package a different value
    ''' before calling it, because Dictionary.Add throws on a duplicate key.
    ''' </summary>
    Protected m_Npack As Integer       'number of hysys packages
    ''' <summary>
    ''' Keyed by package number; Lower and Upper are one-based inclusive positions in the imported
    ''' component sequence.
    ''' </summary>
    Protected m_PackageDictionary As Dictionary(Of Integer, Package)
    ''' <summary>
    ''' Late-bound COM objects; a non-Nothing hysApp is what HasSourceObject reports and what Clear
    ''' acts on.
    ''' </summary>
    Protected hysApp As Object = Nothing
    Protected simCase As Object = Nothing
    Private m_ComponentDataIndex As Integer
    ''' <summary>
    ''' Set by LaunchHysys and read by Clear, so a case the user already had open is never closed by
    ''' this class.
    ''' </summary>
    Private m_CaseOpenedHere As Boolean = False

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' A value of 1 makes ExtractCompData take properties from the native database for recognised
    ''' components instead of the imported values.
    ''' </summary>
    Public Overridable Property ComponentDataIndex As Integer
        Get
            Return m_ComponentDataIndex
        End Get
        Set(value As Integer)
            m_ComponentDataIndex = value
        End Set
    End Property

    Public Overrides Function ConstructTable(Optional index As Integer = 0) As DataTable
        ' Columns are cleared before the base rebuilds them, so repeated calls do not duplicate
        ' columns; the base call gets no index, so only the caption below depends on it.
        m_BindingTable.Columns.Clear()
        MyBase.ConstructTable()
        If index = 1 Then
            m_BindingTable.Columns("Stream").Caption = "Dynamic Depressuring" & vbCrLf & "Utilities"
        End If
        Return m_BindingTable
    End Function

    Public Overrides Function HasSourceObject() As Boolean
        Return Not hysApp Is Nothing
    End Function

    Protected Overridable Sub PopulateSrcTextDataDictionary()
    End Sub

    ''' <summary>
    ''' Must be called after m_Ncomp includes this package's components. Example: the first package
    ''' holds 4 components, so oldComp is 0 and m_Ncomp is 4, giving Lower 1 and Upper 4 while the
    ''' components sit at keys 0 to 3.
    ''' </summary>
    Protected Sub PopulatePackage(ByVal oldComp As Integer, ByVal strPackageName As String)

        ' This method fills m_PackageDictionary entries for package m_Npack

        Dim newPackageInfo As New Package
        newPackageInfo.Lower = oldComp + 1
        newPackageInfo.Upper = m_Ncomp
        newPackageInfo.PackName = strPackageName
        m_PackageDictionary.Add(m_Npack, newPackageInfo)

    End Sub

    ''' <summary>
    ''' Stores packNcomp components at keys oldComp to oldComp+packNcomp-1. A component whose reads
    ''' fail is still added, with ApropComp set, and Dictionary.Add throws if a key is already
    ''' taken.
    ''' </summary>
    Protected Sub PopulateComponents(ByVal packNcomp As Integer, ByVal oldComp As Integer, ByVal Package As Object)
        Dim compIndex As Long
        Dim hysComp As Object
        Dim unitString As String = String.Empty
        Dim icIDArray As Object
        Dim compClass As Long
        For i As Integer = 0 To packNcomp - 1
            compIndex = oldComp + i
            hysComp = Package.Components(i)   'get current component of package
            RaiseProgressEvent(hysComp.Name)
            Dim cprop As New CompTextData()
            cprop.ApropComp = False

            ' Each property is set to -32767 before its read, so if the read throws, that sentinel
            ' stays and the catch skips every later property.
            Try
                'Name
                cprop.Name = hysComp.Name
                ' A missing or empty name is forced into an exception, so the catch below flags
                ' the component.
                If hysComp.Name IsNot Nothing AndAlso Not String.IsNullOrEmpty(hysComp.Name) Then
                    cprop.Name = hysComp.Name
                Else
                    Throw New Exceptions.ApplicationException(FnetResources.Resources.ImportHysys_UnsupportedComponentClass)
                End If
                'C.ID
                cprop.Id = GetNativeCompIdByName(hysComp.Name)
                'Mw
                cprop.MolWt = -32767.0
                cprop.MolWt = hysComp.MolecularWeightValue
                'SpGr 
                cprop.StdDensity = -32767.0
                unitString = XmlUtility.GetUnitString("Density")
                cprop.StdDensity = hysComp.StdLiquidDensity.GetValue(unitString)
                'Nbp
                cprop.Nbp = -32767.0
                unitString = XmlUtility.GetUnitString("AbsoluteTemperature")
                cprop.Nbp = hysComp.NormalBoilingPoint.GetValue(unitString)
                ' Example: Nbp 400 and StdDensity 800 give (400*1.8)^0.333333 / 0.8, about 8.96 /
                ' 0.8, which is about 11.2.
                cprop.WatsonK = (cprop.Nbp * 1.8) ^ 0.333333 / (cprop.StdDensity / 1000.0)
                'Pc
                unitString = XmlUtility.GetUnitString("Pressure")
                cprop.Pc = hysComp.CriticalPressure.GetValue(unitString)
                'Tc
                unitString = XmlUtility.GetUnitString("AbsoluteTemperature")
                cprop.Tc = hysComp.CriticalTemperature.GetValue(unitString)
                'Vc
                unitString = XmlUtility.GetUnitString("MolarVolume")
                cprop.Vc = hysComp.CriticalVolume.GetValue(unitString)
                unitString = XmlUtility.GetUnitString("MolarVolume")

                cprop.Vchar = hysComp.COSTALDVolume.GetValue(unitString)
                'omega & OmegaSRK
                cprop.Omega = hysComp.AcentricityValue
                cprop.OmegaSRK = hysComp.COSTALDAcentricityValue

                'Poly3 & Poly5 Coeffs
                icIDArray = hysComp.IdealHCoeffsValue

                'make sure that all values are initialised
                cprop.Ha = -32767.0
                cprop.Hb = -32767.0
                cprop.Hc = -32767.0
                cprop.Hd = -32767.0
                cprop.He = -32767.0
                cprop.Hf = -32767.0

                'check data validity and copy to cprop
                If icIDArray(0) <> -32767.0 Then
                    ' Each valid coefficient is multiplied by MolWt, for example 2.0 with MolWt 16
                    ' gives 32; an array shorter than six entries throws and flags the component.
                    cprop.Ha = icIDArray(0) * cprop.MolWt
                End If
                If icIDArray(1) <> -32767.0 Then
                    cprop.Hb = icIDArray(1) * cprop.MolWt
                End If
                If icIDArray(2) <> -32767.0 Then
                    cprop.Hc = icIDArray(2) * cprop.MolWt
                End If
                If icIDArray(3) <> -32767.0 Then
                    cprop.Hd = icIDArray(3) * cprop.MolWt
                End If
                If icIDArray(4) <> -32767.0 Then
                    cprop.He = icIDArray(4) * cprop.MolWt
                End If
                If icIDArray(5) <> -32767.0 Then
                    cprop.Hf = icIDArray(5) * cprop.MolWt
                End If
                'S
                cprop.S = 1.0

                'ViscThetaAValue, ViscThetaBValue
                cprop.ViscA = hysComp.ViscThetaAValue
                cprop.ViscB = hysComp.ViscThetaBValue

                'HeatOfCombustion - Gross value
                unitString = XmlUtility.GetUnitString("MoleEnthalpy")
                cprop.HeatOfCombustion = hysComp.HeatOfCombustion.GetValue(unitString)

                'Hypothetical
                cprop.Hypothetical = If(cprop.Name.Trim().LastOrDefault() = "*", True, False)

                compClass = hysComp.Class

                cprop.Type = Common.en_FluidType.HC    'for temp purposes, to avoid NULL problems

            Catch ex As Exception
                ' ApropComp tells ExtractCompData to take data from the database or from
                ' estimation instead of copying this buffer.
                cprop.ApropComp = True
            End Try
            If (Not cprop.ApropComp) Then
                'determine hydrocarbon type from component Class
                cprop.Type = GetComponentTypeFromComponentClass(CInt(compClass))
            End If


            m_CompDictionary.Add(compIndex, cprop)
        Next
    End Sub

    ''' <summary>
    ''' Cases are tested top to bottom and the first match wins. Examples: 415 fails the earlier
    ''' tests and hits "&lt; 420" (Alcohol), 470 hits "&lt; 490" (Misc), 495 hits "&lt; 500"
    ''' (Halogen), and 500 falls through to Misc.
    ''' </summary>
    Private Function GetComponentTypeFromComponentClass(ByVal compClass As Integer) As Common.en_FluidType
        Select Case (compClass)
            Case Is < 200
                Return Common.en_FluidType.Misc
            Case Is < 300
                Return Common.en_FluidType.HC
            Case Is < 410
                Return Common.en_FluidType.Misc
            Case Is < 420
                Return Common.en_FluidType.Alcohol
            Case 420
                Return Common.en_FluidType.Phenol
            Case 430
                Return Common.en_FluidType.Ketone
            Case 440
                Return Common.en_FluidType.Aldehyde
            Case 450
                Return Common.en_FluidType.Carbacid
            Case 460
                Return Common.en_FluidType.Ester
            Case Is < 490
                Return Common.en_FluidType.Misc
            Case Is < 500
                Return Common.en_FluidType.Halogen
            Case 501
                Return Common.en_FluidType.Amine
            Case 504
                Return Common.en_FluidType.Nitrile
            Case Else
                Return Common.en_FluidType.Misc
        End Select
    End Function

    ''' <summary>
    ''' Does nothing when ModelFileName is empty. For each imported component i, key i in
    ''' cindexDictionary receives the index of the matching application component, and both
    ''' collections are created if Nothing, which the caller sees through ByRef. Existing keys in
    ''' cindexDictionary make Add throw, and cNamesList is appended to, not cleared.
    ''' </summary>
    Protected Sub ExtractCompData(ByRef cNamesList As List(Of String), ByRef cindexDictionary As Dictionary(Of Integer, Integer))
        Dim newCompIndex As Long
        Dim compIndex As Long
        Dim newComp As Component
        Dim nComps As Long
        Dim candComp As String = String.Empty
        Dim id As Integer
        If Not String.IsNullOrEmpty(Me.ModelFileName) Then
            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.Clear()
            ' Refreshed at the end of each creation, so a later imported name can match a
            ' component created earlier in the same loop.
            nComps = FlarenetApplication.Instance.GetComponents().Count
            If (m_Ncomp > 0) Then

                If (cindexDictionary Is Nothing) Then
                    cindexDictionary = New Dictionary(Of Integer, Integer)
                End If

                'check database
                For i As Long = 0 To m_Ncomp - 1

                    'initialise as missing comp
                    cindexDictionary.Add(CInt(i), -32767)
                    'look for component in the database
                    candComp = m_CompDictionary(CInt((i))).Name.Trim.ToLower
                    ' Names are compared trimmed and lower-cased, so "Methane " matches "methane".
                    For j As Long = 0 To nComps - 1
                        If (FlarenetApplication.Instance.GetComponents()(CInt((j))).Name.Trim.ToLower = candComp) Then
                            cindexDictionary(CInt((i))) = CInt(j)
                            Exit For
                        End If
                    Next
                    If (cindexDictionary(CInt((i))) = -32767) Then
                        'component not found in the database, add comp to the database

                        id = GetNativeCompIdByName(m_CompDictionary(CInt((i))).Name.Trim)
                        ' An id of -1 means the name is not in the native database; the event is
                        ' raised before the component is built.
                        Dim unrecognised As Boolean = (id = -1)
                        If unrecognised Then RaiseUnrecognizedPureComponentEvent(m_CompDictionary(CInt((i))).Name.Trim, unrecognised)
                        newComp = New Component()

                        ' Recognised components take database data when ComponentDataIndex is 1.
                        ' Otherwise a flagged component takes database data with a warning if it
                        ' is recognised, is estimated from MolWt, Nbp and StdDensity if there is
                        ' enough data, and else throws. An unflagged component is copied from the
                        ' imported buffer.
                        If Me.ComponentDataIndex = 1 And id <> -1 Then
                            SetComponentDataFromDatabase(id, m_CompDictionary(CInt((i))).Name, newComp)
                        Else


                            If (m_CompDictionary(CInt((i))).ApropComp) Then
                                If (id <> -1) Then
                                    Dim comp = m_CompDictionary(CInt((i))).Name
                                    Dim message As String = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.ImportHysys_ApropComp_NativeProp, m_CompDictionary(CInt((i))).Name)
                                    Dim newMessage As New ErrorMessage(en_ErrorType.Warning, message, Nothing, "")
                                    FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(newMessage)
                                    SetComponentDataFromDatabase(id, m_CompDictionary(CInt((i))).Name, newComp)
                                Else
                                    If (m_CompDictionary(CInt((i))).EnoughDataForHypoEstimation) Then
                                        Dim comp = m_CompDictionary(CInt((i))).Name
                                        MessageBox.Show(String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.ImportHysys_ApropComp_Estimated, m_CompDictionary(CInt((i))).Name))
                                        newComp.Hypo = True

                                        newComp.MolWt = m_CompDictionary(CInt((i))).MolWt
                                        newComp.NBP.Value = m_CompDictionary(CInt((i))).Nbp
                                        newComp.StdDensity.Value = m_CompDictionary(CInt((i))).StdDensity

                                        newComp.EstimateUnknown()
                                    Else 'Case #1
                                        ' The exception leaves ExtractCompData, and components
                                        ' created in earlier iterations stay in the application.
                                        Throw New Exception("Not enough component data")
                                    End If
                                End If
                            Else
                                SetComponentDataFromBuffer(m_CompDictionary(CInt((i))), newComp)
                            End If
                        End If

                        newComp.FixHypoIDandName()
                        FlarenetApplication.Instance.CreateNewComponent(newComp)

                        ' The new component is taken to be appended at the end, so its index is
                        ' Count - 1.
                        cindexDictionary(CInt((i))) = FlarenetApplication.Instance.GetComponents().Count - 1
                        'update number of comps - added comp #1
                        nComps = FlarenetApplication.Instance.GetComponents().Count
                    End If
                Next
            End If
            If (cNamesList Is Nothing) Then
                cNamesList = New List(Of String)
            End If
            ' Names are added in import order, so position i here lines up with key i in
            ' cindexDictionary.
            For i As Long = 0 To m_Ncomp - 1
                cNamesList.Add(m_CompDictionary(CInt((i))).Name.Trim)
            Next
        End If
    End Sub

    'check if hysys is already running
    Protected Function LaunchHysys() As Object
        ' Reuses hysApp if it is already set, so a second call goes to the same HYSYS instance.
        ' Returns Nothing if the licence check reports an error, and throws if no case could be
        ' loaded, so callers must handle both outcomes.
        Dim simCases As Object = Nothing
        Dim aCase As Object
        Dim hysAppType As Type
        Dim fileAlreadyOpen As Boolean = False
        Try
            If (hysApp Is Nothing) Then

                hysApp = CreateObject(GetHysysProgId())
            End If

        Catch e As System.Runtime.InteropServices.COMException
            ' The original COM error detail is replaced by the resource message.
            Throw New System.Runtime.InteropServices.COMException(FnetResources.Resources.ImportHysys_UnableToLoadHysysCOMError)
        End Try

        If (hysApp IsNot Nothing) Then
            'SSLM check
            Try
                ' Any exception while reading these licence properties is ignored and the launch
                ' continues.
                Dim keyInfo As String = hysApp.AppFailedKeyInfo
                Dim keyError As String = hysApp.AppFailedKeyError
                If (Not String.IsNullOrEmpty(keyError)) Then
                    Initialisation.InitApplication.ShowSLMErrorMessage(keyInfo, keyError)
                    Return Nothing
                End If
            Catch ex As Exception

            End Try
        End If



        If (hysApp IsNot Nothing) Then
            RaiseProgressEvent(FnetResources.Resources.ConnectedToHYSYS)
            simCases = hysApp.SimulationCases
            If (simCases IsNot Nothing) Then
                'see if case already open  - we need to compare the full file name
                For Each aCase In simCases
                    ' The comparison ignores case, so paths that differ only in letter case count
                    ' as the same file.
                    If String.Compare(aCase.FullName, Me.ModelFileName, True) = 0 Then
                        'this is the file we need, stop here
                        simCase = aCase
                        fileAlreadyOpen = True
                        Exit For
                    End If
                Next
                ' Recorded before Open, so Clear knows whether this case belongs to the import.
                m_CaseOpenedHere = Not fileAlreadyOpen
                If (fileAlreadyOpen = False) Then
                    simCase = simCases.Open(Me.ModelFileName)
                End If
            End If
        End If
        If (simCase Is Nothing) Then
            Throw New Exceptions.ApplicationException(FnetResources.Resources.UnableLoadCase)
        Else
            RaiseProgressEvent(FnetResources.Resources.LoadedCase)
            Return simCase
        End If
    End Function

    ''' <summary>
    ''' Uses the versioned ProgID when its key exists under HKEY_CLASSES_ROOT, and otherwise the
    ''' version-independent ProgID, which COM resolves to whichever version registered it; Using
    ''' disposes the opened key.
    ''' </summary>
    Protected Function GetHysysProgId() As String
        Dim res As String

        Dim progID1 As String = "HYSYS.Application.V12.0"
        Dim progID2 As String = "HYSYS.Application"
        Using classRoot As RegistryKey = Registry.ClassesRoot.OpenSubKey(progID1)
            If (classRoot Is Nothing) Then
                res = progID2
            Else
                res = progID1
            End If
        End Using

        Return res
    End Function

    Public Overrides Sub Clear()
        ' TypeOf Nothing Is Object is False, so nothing runs when no application is attached.
        If TypeOf Me.hysApp Is Object Then
            If (Me.simCase IsNot Nothing) Then
                ' The case is only closed when LaunchHysys opened it.
                If m_CaseOpenedHere Then
                    Me.simCase.Close(False)
                End If
                Me.simCase = Nothing
                m_CaseOpenedHere = False
            End If
            ' HYSYS is quit only when it has no open cases, so cases the user has open keep it
            ' running, and hysApp is then kept for the next LaunchHysys.
            If (Me.hysApp.SimulationCases.Count = 0) Then
                Me.hysApp.Quit()
                Me.hysApp = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Lower and Upper are filled by PopulatePackage as one-based inclusive bounds.
    ''' </summary>
    Protected Structure Package
        Public Lower As Integer
        Public Upper As Integer
        Public PackName As String
    End Structure

End Class
