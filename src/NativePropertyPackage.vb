' Holds the case's component list and binary interaction parameters (BIP). It keeps every
' composition in the case the same size as that list and turns the components into property
' packages for two solver engines. AddComponent and RemoveComponent pass each change on to
' scenario source data, result phases and separator no-vapour compositions, so those stay
' index-aligned with m_Components and the BIP matrix. RegeneratePropPackages builds and caches a
' package and initial stream for each supported VLE option while m_Valid is False.
' SetComponents(App) instead loads the components and flattened PR/SRK kij arrays into the Fnet
' engine. Serialization stores only the components and BIP, and OnDeserialization then reattaches
' change handlers and resets the estimate methods.
Option Explicit On

Imports System.Globalization
Imports System.Runtime.Serialization
Imports FnetResources

<Serializable()> Public Class NativePropertyPackage
    Inherits PropertyPackage
    Implements ISerializable, IDeserializationCallback, IPPkgForHydraSolver, IPPkgForFnetSolver, IOnDemandHydraSolverPPkgFactory

#Region "Class Variables"

    ''' <summary>
    ''' A component's position in this list is the index used for BIP rows and columns and for every
    ''' composition entry. AddComponent and RemoveComponent keep those aligned, so changes made any
    ''' other way leave them out of step.
    ''' </summary>
    Private m_Components As List(Of Component) = New List(Of Component)
    ''' <summary>
    ''' Grows and shrinks with the component list through AppendKIJs and DeleteKIJs; it is created
    ''' by the public constructor or restored by the serialization constructor.
    ''' </summary>
    Private m_BIP As BIP

    'Mapped parameters
    Private m_PcMethod As Common.en_PcEstimate = Common.en_PcEstimate.PceCavett
    ''' <summary>
    ''' These defaults are not written by GetObjectData, and OnDeserialization sets the same three
    ''' values again, so a loaded case always starts with Cavett, Cavett and Pitzer.
    ''' </summary>
    Private m_TcMethod As Common.en_TcEstimate = Common.en_TcEstimate.TceCavett
    Private m_VcMethod As Common.en_VcEstimate = Common.en_VcEstimate.VcePitzer
#End Region

#Region "Class Properties"
    Public Property PcMethod() As Common.en_PcEstimate
        Get
            Return m_PcMethod
        End Get
        Set(ByVal value As Common.en_PcEstimate)
            m_PcMethod = value
        End Set
    End Property
    Public Property TcMethod() As Common.en_TcEstimate
        Get
            Return m_TcMethod
        End Get
        Set(ByVal value As Common.en_TcEstimate)
            m_TcMethod = value
        End Set
    End Property
    Public Property VcMethod() As Common.en_VcEstimate
        Get
            Return m_VcMethod
        End Get
        Set(ByVal value As Common.en_VcEstimate)
            m_VcMethod = value
        End Set
    End Property


    ''' <summary>
    ''' The setter swaps the list as is: it attaches no change handlers and does not resize the BIP
    ''' or any composition.
    ''' </summary>
    Public Property Components() As System.Collections.Generic.List(Of Component)
        Get
            Return m_Components
        End Get
        Set(ByVal value As System.Collections.Generic.List(Of Component))
            m_Components = value
        End Set
    End Property

    Public Property BIP() As BIP
        Get
            Return m_BIP
        End Get
        Set(ByVal value As BIP)
            m_BIP = value
        End Set
    End Property
#End Region

#Region "Class Methods"
    ''' <summary>
    ''' Attaches the BIP change handler here; the serialization constructor does not, so
    ''' OnDeserialization has to do it after loading.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
        BIP = New BIP
        AddHandler DirectCast(BIP, BaseObject).PropertyChanged, AddressOf BIPPropertyChanged
    End Sub


    'At this moment we always append the BIP vales while we create native component.
    Public Sub AddComponent(ByVal comp As Component)
        ' A Nothing argument is ignored. The component is appended at the end, and AppendKIJs and
        ' every Composition.AddComponent call take no index. The new slot is therefore added in
        ' step everywhere, e.g. with 3 components the new one gets index 3 in the list, the BIP
        ' and each composition.
        If comp IsNot Nothing Then
            m_Components.Add(comp)
            Me.BIP.AppendKIJs()

            Dim scen As Scenario
            For Each scen In FlarenetApplication.Instance.GetScenarios()
                For Each Data As SourceData In scen.SourceData
                    Data.Composition.AddComponent()
                Next
                'crude fix for CR227G- not adding components to Result objects.
                If FlarenetApplication.Instance.GetPreferences.ViewPhaseProperties Then
                    For Each res As Result In scen.Results

                        ' PhaseID 0 to 1 and PhaseLabel 0 to 4 cover the result phase slots. Empty
                        ' slots are skipped, and result phases are only resized while the
                        ' ViewPhaseProperties preference is on.
                        For PhaseID = 0 To 1 'gas and vapor only for result
                            For PhaseLabel = 0 To 4
                                If Not res.Phase(PhaseID, PhaseLabel) Is Nothing Then
                                    res.Phase(PhaseID, PhaseLabel).Composition.AddComponent()
                                End If
                            Next
                        Next
                    Next
                End If
            Next



            ' Type equality is exact, so only objects whose runtime type is HorizontalSeparator or
            ' VerticalSeparator get their no-vapour composition extended.
            For Each op In FlarenetApplication.Instance.GetUnitOps
                'Add HorizontalSeparator

                If op.GetType.Equals(GetType(HorizontalSeparator)) Then
                    Dim sep = DirectCast(op, HorizontalSeparator)
                    sep.NoVaporComposition.AddComponent()
                ElseIf op.GetType.Equals(GetType(VerticalSeparator)) Then
                    Dim sep = DirectCast(op, VerticalSeparator)
                    sep.NoVaporComposition.AddComponent()
                End If
            Next


            ' Lets edits to the component mark the case or scenario dirty through
            ' ComponentPropertyChanged.
            AddHandler DirectCast(comp, BaseObject).PropertyChanged, AddressOf ComponentPropertyChanged
        End If
    End Sub

    'remove the BIP values while we delete native component
    Public Sub RemoveComponent(ByVal comp As Component)
        ' A Nothing argument, or a component not found in the list by reference, is ignored. The
        ' one index found here is passed to DeleteKIJs and to every DeleteComponent call below, so
        ' the BIP and all compositions lose the same slot.
        If comp IsNot Nothing Then
            Dim IndexDeletedComp As Integer = 0
            ' The index is found by reference in m_Components.
            IndexDeletedComp = m_Components.IndexOf(comp)
            If IndexDeletedComp < 0 Then
                Exit Sub
            End If
            Me.BIP.DeleteKIJs(IndexDeletedComp)

            'Remove composition
            'Flare-578 - When mol wt of data is over written by 0 then flash was not aptimizing properly
            '- Store mol wt of data before deleting component
            Dim dataMolWt = New ArrayList
            ' Records every source's mixture mol wt in scenario-then-source order. The loop below
            ' walks the same order with iData, so both loops must enumerate identically for each
            ' stored value to be paired with its own source.
            For Each scn In FlarenetApplication.Instance.GetScenarios
                For Each data As SourceData In scn.SourceData
                    dataMolWt.Add(data.MolWt)
                Next
            Next

            'Remove compnent
            m_Components.RemoveAt(IndexDeletedComp)

            Dim iData As Integer
            iData = 0
            For Each Scen In FlarenetApplication.Instance.GetScenarios

                For Each Data As SourceData In Scen.SourceData

                    'Store mol wt of data before deleting component
                    Dim oldDataMolWt = CDbl(dataMolWt(iData))
                    Data.Composition.DeleteComponent(IndexDeletedComp)
                    ' Only sources whose mol wt changed when the slot was dropped are handled. On
                    ' a MolecularWeight basis the composition is refit to the old value, and a
                    ' trace is logged if the fit misses; other bases only log that the composition
                    ' changed. For example, a source at 44.0 that falls to 30.0 is refit to 44.0.
                    If Not Data.Composition.MolWt = oldDataMolWt Then
                        Dim errMessage As String

                        If Data.Composition.Basis.Value = Common.en_Basis.MolecularWeight Then
                            If Data.Composition.CompositionFromMolWt(oldDataMolWt, Data.Composition.FluidType, True, True) <> oldDataMolWt Then
                                Dim messsageMolWtFail As String() = {Data.SourceName, Scen.Name.Trim}
                                errMessage = String.Format(CultureInfo.InvariantCulture, ResourcesMessage.Message_Composition_MolWtFail, messsageMolWtFail)
                                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddTraceMessage(errMessage)
                            End If
                        Else
                            Dim messageCompChanged As String() = {Data.SourceName, Scen.Name.Trim}
                            errMessage = String.Format(CultureInfo.InvariantCulture, ResourcesMessage.Message_Composition_CompChanged, messageCompChanged)
                            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddTraceMessage(errMessage)
                        End If

                        ' The affected source is reflashed only when the AutoFlashSources
                        ' preference is set; otherwise it keeps its refit composition unflashed.
                        If FlarenetApplication.Instance.GetPreferences.AutoFlashSources Then
                            Data.Calculate(True, True, False)
                        End If
                    End If

                    iData = iData + 1
                Next

                'crude fix for CR227G- not adding components to Result objects.
                If FlarenetApplication.Instance.GetPreferences.ViewPhaseProperties Then
                    For Each res As Result In Scen.Results

                        ' Uses the same phase slot ranges as AddComponent and also skips phases
                        ' without a composition.
                        For PhaseID = 0 To 1 'gas and vapor only for result.
                            For PhaseLabel = 0 To 4
                                If Not res.Phase(PhaseID, PhaseLabel) Is Nothing Then
                                    If Not res.Phase(PhaseID, PhaseLabel).Composition Is Nothing Then
                                        res.Phase(PhaseID, PhaseLabel).Composition.DeleteComponent(IndexDeletedComp)
                                    End If

                                End If
                            Next
                        Next
                    Next
                End If
            Next

            ' The separators drop the same index as the sources, which keeps their no-vapour
            ' compositions aligned with the shrunk component list.
            For Each op In FlarenetApplication.Instance.GetUnitOps
                'remove HorizontalSeparator
                If op.GetType.Equals(GetType(HorizontalSeparator)) Then
                    Dim sep = DirectCast(op, HorizontalSeparator)
                    sep.NoVaporComposition.DeleteComponent(IndexDeletedComp)
                ElseIf op.GetType.Equals(GetType(VerticalSeparator)) Then
                    Dim sep = DirectCast(op, VerticalSeparator)
                    sep.NoVaporComposition.DeleteComponent(IndexDeletedComp)
                End If
            Next

            ' Detaches the handler that AddComponent or OnDeserialization attached, so the removed
            ' component no longer dirties the case.
            RemoveHandler DirectCast(comp, BaseObject).PropertyChanged, AddressOf ComponentPropertyChanged

        End If


    End Sub

    ''' <summary>
    ''' Merges each component in combinedComps into selectedComp in every source and separator
    ''' no-vapour composition, then deletes the merged components. indexBasis chooses the basis for
    ''' the merge: 0 molecular weight, 1 mole fractions, 2 mass fractions, as the private overload
    ''' reads it.
    ''' </summary>
    Public Sub CombineComponents(selectedComp As Component, combinedComps As IList(Of Component), indexBasis As Integer)
        ' The index comes from the application's component list, the same list the private
        ' overload uses to find each combined component's index.
        Dim indexSelectedComp = FlarenetApplication.Instance.GetComponents().IndexOf(selectedComp)

        Dim mapBasis As New Dictionary(Of SourceData, Double)

        'iterate through all compositions in the case
        For Each Scen In FlarenetApplication.Instance.CurrentCase.GetScenarios
            For Each sData In Scen.SourceData
                'Combine the selected components in the composition of source
                CombineComponents(indexSelectedComp, combinedComps, indexBasis, sData.Composition)
            Next
        Next

        For Each horzSep In FlarenetApplication.Instance.CurrentCase.GetUnitOperations(Of HorizontalSeparator)
            CombineComponents(indexSelectedComp, combinedComps, indexBasis, horzSep.NoVaporComposition)
        Next

        For Each vertSep In FlarenetApplication.Instance.CurrentCase.GetUnitOperations(Of VerticalSeparator)
            CombineComponents(indexSelectedComp, combinedComps, indexBasis, vertSep.NoVaporComposition)
        Next


        ' Records mol wt after merging but before removal, only for sources on a MolecularWeight
        ' basis. This lets the loop after the removals refit those sources to their merged mol wt,
        ' whatever RemoveComponent changed.
        For Each scen In FlarenetApplication.Instance.CurrentCase.GetScenarios
            For Each sData In scen.SourceData
                If sData.Composition.Basis.Value = Common.en_Basis.MolecularWeight Then
                    mapBasis.Add(sData, sData.Composition.MolWt)
                End If
            Next
        Next

        'Delete the combined components from the component list
        For Each comp As Component In combinedComps
            ' RemoveComponent looks each component up by reference, so the index shift after each
            ' removal does not affect the later ones.
            RemoveComponent(comp)
        Next

        'Change the basis back if it is by molWt
        For Each scen In FlarenetApplication.Instance.CurrentCase.GetScenarios
            For Each sData In scen.SourceData
                If sData.Composition.Basis.Value = Common.en_Basis.MolecularWeight And mapBasis.ContainsKey(sData) Then
                    ' Refits with the third argument False, unlike the refit inside
                    ' RemoveComponent, which passes True.
                    sData.Composition.CompositionFromMolWt(mapBasis(sData), sData.Composition.FluidType, False, True)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' For indexBasis 0, compositions already on a MolecularWeight basis are left unmerged. For 1
    ''' or 2, a composition on the other fraction basis is switched once to the requested basis,
    ''' merged, and switched back at the end; compositions on any other basis are not merged.
    ''' Example: indexBasis 1 on a MassFractions composition sets MoleFractions, merges every
    ''' combined component, then restores MassFractions.
    ''' </summary>
    Private Sub CombineComponents(selectCompIndex As Integer, combinedComps As IList(Of Component), indexBasis As Integer, targetCompostion As Composition)
        Dim comps As IList(Of Component) = FlarenetApplication.Instance.GetComponents

        ' Ensures the basis is switched only once across all combined components, and tells the
        ' block at the end that the original basis must be restored.
        Dim massBasisInterrupted = False
        For Each combinedComp As Component In combinedComps

            'convert the combined component composition to the basis of selected component
            If indexBasis = 0 Then  'index for molWt basis

                If targetCompostion.Basis.Value <> Common.en_Basis.MolecularWeight Then
                    ' The combined component's index is still valid here because the public
                    ' overload removes components only after every merge is done.
                    targetCompostion.CombineComponents(selectCompIndex, comps.IndexOf(combinedComp))
                End If

            ElseIf indexBasis = 1 Then  'index for Molfraction Basis

                If targetCompostion.Basis.Value = Common.en_Basis.MassFractions Then
                    If massBasisInterrupted = False Then
                        massBasisInterrupted = True
                        targetCompostion.Basis.Value = Common.en_Basis.MoleFractions
                    End If

                    targetCompostion.CombineComponents(selectCompIndex, comps.IndexOf(combinedComp))

                ElseIf targetCompostion.Basis.Value = Common.en_Basis.MoleFractions Then
                    targetCompostion.CombineComponents(selectCompIndex, comps.IndexOf(combinedComp))
                End If

            ElseIf indexBasis = 2 Then  'index for MassFraction Basis

                If targetCompostion.Basis.Value = Common.en_Basis.MoleFractions Then
                    If massBasisInterrupted = False Then
                        massBasisInterrupted = True
                        targetCompostion.Basis.Value = Common.en_Basis.MassFractions
                    End If
                    targetCompostion.CombineComponents(selectCompIndex, comps.IndexOf(combinedComp))

                ElseIf targetCompostion.Basis.Value = Common.en_Basis.MassFractions Then
                    targetCompostion.CombineComponents(selectCompIndex, comps.IndexOf(combinedComp))
                End If
            End If
        Next

        ' Restores the opposite fraction basis, which must have been the original one since the
        ' switch only happens from that basis.
        If massBasisInterrupted = True Then
            If indexBasis = 1 Then
                targetCompostion.Basis.Value = Common.en_Basis.MassFractions
            ElseIf indexBasis = 2 Then
                targetCompostion.Basis.Value = Common.en_Basis.MoleFractions
            End If
        End If
    End Sub

    ''' <summary>
    ''' Detaches each component's handler before emptying the list. The BIP and the compositions are
    ''' not resized here.
    ''' </summary>
    Public Sub Clear()
        For Each cmp In m_Components
            RemoveHandler DirectCast(cmp, BaseObject).PropertyChanged, AddressOf ComponentPropertyChanged
        Next
        m_Components.Clear()
    End Sub

    ''' <summary>
    ''' Returns Nothing for an empty list. Otherwise it returns the component with the smallest
    ''' MolWt, with ties keeping the earlier one, e.g. weights 16, 2, 2 give the first 2.
    ''' </summary>
    Public Function FindLightestComp() As Component
        Dim lightestComp As Component

        If Components.Count = 0 Then
            lightestComp = Nothing
            Exit Function
        End If

        With Components
            lightestComp = .Item(0)
            Dim q As Integer
            For q = 0 To .Count - 1
                If CDbl(.Item(q).MolWt) < CDbl(lightestComp.MolWt) Then lightestComp = .Item(q)
            Next
        End With
        FindLightestComp = lightestComp
    End Function

    ''' <summary>
    ''' Gives one flag per component in the application list, set by an exact, case-sensitive name
    ''' match against six gas names. An empty list gives a zero-length array because ReDim is called
    ''' with an upper bound of -1.
    ''' </summary>
    Public Function IncondensibleGases() As Boolean()

        Dim comp As String
        ' With Resume Next, a failing statement is skipped and the loop carries on, so a flag may
        ' stay at its default False.
        On Error Resume Next
        Dim i As Integer
        Dim gases() As Boolean
        Dim compList = FlarenetApplication.Instance.GetComponents
        ReDim gases(compList.Count - 1)
        For i = 0 To compList.Count - 1
            comp = compList(i).Name
            If comp = "Oxygen" Then
                gases(i) = True
            ElseIf comp = "Nitrogen" Then
                gases(i) = True
            ElseIf comp = "Hydrogen" Then
                gases(i) = True
            ElseIf comp = "Carbon Dioxide" Then
                gases(i) = True
            ElseIf comp = "Carbon Monoxide" Then
                gases(i) = True
            ElseIf comp = "Hydrogen Sulphide" Then
                gases(i) = True
            Else
                gases(i) = False
            End If
        Next
        Return gases

    End Function
    ''' <summary>
    ''' Collects components of eight fluid families in list order. Components of any other type are
    ''' not included, and an empty list gives an empty result.
    ''' </summary>
    Public Overrides Function NotRecommendedComponentList() As List(Of Component)
        Dim comps As List(Of Component) = Me.Components
        Dim notRecommendedComp As New List(Of Component)

        For Each comp As Component In comps
            If comp.Type = Common.en_FluidType.Alcohol Then
                notRecommendedComp.Add(comp)
            ElseIf comp.Type = Common.en_FluidType.Carbacid Then
                notRecommendedComp.Add(comp)
            ElseIf comp.Type = Common.en_FluidType.Ketone Then
                notRecommendedComp.Add(comp)
            ElseIf comp.Type = Common.en_FluidType.Aldehyde Then
                notRecommendedComp.Add(comp)
            ElseIf comp.Type = Common.en_FluidType.Ester Then
                notRecommendedComp.Add(comp)
            ElseIf comp.Type = Common.en_FluidType.Amine Then
                notRecommendedComp.Add(comp)
            ElseIf comp.Type = Common.en_FluidType.Nitrile Then
                notRecommendedComp.Add(comp)
            ElseIf comp.Type = Common.en_FluidType.Phenol Then
                notRecommendedComp.Add(comp)
            End If
        Next

        Return notRecommendedComp

    End Function

    ''' <summary>
    ''' Empty components are gathered first and removed afterwards, because RemoveComponent changes
    ''' Components and cannot run while it is being enumerated. A component counts as empty when its
    ''' name is blank or its MolWt or UniqueID equals the -32767 marker.
    ''' </summary>
    Public Sub RecallFixUp()
        'Fix any duplicate components waiting to be loaded from the database
        Dim emptyComponents As New List(Of Component)
        Dim case_ As FlarenetCase = FlarenetApplication.Instance.CurrentCase

        'Remove any empty component
        For Each com As Component In Components
            If com.Name.Trim = String.Empty Or com.MolWt = -32767 Or com.UniqueID = -32767 Then
                emptyComponents.Add(com)
            End If
        Next
        For Each com As Component In emptyComponents
            case_.ErrorMessageManager.AddTraceMessage("Removing Empty Component")
            RemoveComponent(com)
        Next
        emptyComponents.Clear()

        'execute the remaining code with dirty flag suppressed

        Dim suppressDirtyFlag As Boolean = case_.ScenManager.SuppressDirtyFlag
        ' The caller's previous SuppressDirtyFlag value is restored afterwards, rather than False,
        ' so nesting inside another suppressed section keeps it suppressed.
        case_.ScenManager.SuppressDirtyFlag = True

        For Each com As Component In Components
            com.FixHypoIDandName()
        Next

        case_.ScenManager.SuppressDirtyFlag = suppressDirtyFlag

        'Ensure there are no more duplicate components
        Dim Index As Integer = 0
        ' The name comparison is trimmed and case-insensitive, and renamed entries stop matching.
        ' For three components named A, A, A: the first becomes A_Duplicate_1, the second still
        ' matches the third and becomes A_Duplicate_2, and the third then has no match and keeps
        ' A.
        For Each com As Component In Components
            Dim cmpName As String = com.Name
            If Components.Exists(Function(c As Component) c.Name.Trim.ToUpper.Equals(cmpName.Trim.ToUpper) And Not (c Is com)) Then
                Index += 1
                com.Name = cmpName.Trim & "_Duplicate_" & Index.ToString
                com.Hypo = True
                case_.ErrorMessageManager.AddTraceMessage("Set the Duplicate Component to Hypothetical")
            End If
        Next
    End Sub
#End Region


#Region "IPPkgForHydraSolver Implementation"

    ''' <summary>
    ''' Maps VLE and enthalpy options to the engine's integer codes, e.g. PengRobinson VLE gives 1
    ''' and Leung enthalpy gives 1. Types and values that are not listed return -32767. For -1 the
    ''' current solver setting is taken as is, and the Select replaces it only when a case matches.
    ''' </summary>
    Private Function MapEnumDataToEngine(ByVal t As Type, ByVal value As Integer) As Integer
        Dim result As Integer = -32767

        'If the requested value is not set use the current value
        If t.Equals(GetType(Common.en_VLEMethod)) Or t.Equals(GetType(Solver.en_OptionsVLE)) Then
            If value = -1 Then result = FlarenetApplication.Instance.CurrentCase.CurrentSolver.VLE
            Select Case value
                'Do the mapping
                Case Solver.en_OptionsVLE.CompressibleGas
                    result = 0
                Case Solver.en_OptionsVLE.PengRobinson
                    result = 1
                Case Solver.en_OptionsVLE.SoaveRedlichKwong
                    result = 2
                Case Solver.en_OptionsVLE.VaporPressure
                    result = 3
            End Select

        ElseIf t.Equals(GetType(Common.en_EnthalpyMethod)) Or t.Equals(GetType(Solver.en_OptionsEnthalpy)) Then
            If value = -1 Then result = FlarenetApplication.Instance.CurrentCase.CurrentSolver.Enthalpy
            Select Case value
                'Do the mapping
                Case Solver.en_OptionsEnthalpy.CompressibleGas
                    result = 0
                Case Solver.en_OptionsEnthalpy.Leung
                    result = 1
                Case Solver.en_OptionsEnthalpy.PengRobinson
                    result = 2
                Case Solver.en_OptionsEnthalpy.SoaveRedlichKwong
                    result = 3
            End Select
        End If

        Return result
    End Function

    ''' <summary>
    ''' Creates a package only when the ByRef variable is Nothing, so the caller's variable receives
    ''' it. If creation fails, a message box is shown and pPkg stays Nothing, which makes SetPPkg
    ''' throw.
    ''' </summary>
    Private Sub CreatePPkg(ByRef pPkg As BelneLia.Hydraulics.PropertyUtilities.IPhysicalPropertyPackage)
        Dim ex As Exception
        Try
            If pPkg Is Nothing Then
                pPkg = New BelneLia.Hydraulics.PropertyUtilities.AHPPPWithFlarenet
            End If
        Catch ex
            MsgBox("Can't create fnet property package")
        End Try
    End Sub

    ''' <summary>
    ''' Builds component objects from the case's property-source components and loads them into
    ''' phase 0 of the stream, creating the stream when it is Nothing.
    ''' </summary>
    Private Sub SetComponents(ByRef strm As BelneLia.Hydraulics.PropertyUtilities.IFlowStream)
        Dim case_ As FlarenetCase
        case_ = FlarenetApplication.Instance.CurrentCase

        Dim cmp_props As BelneLia.Hydraulics.PropertyUtilities.IComponent
        Dim comps As New List(Of BelneLia.Hydraulics.PropertyUtilities.IComponent)
        Dim phase As BelneLia.Hydraulics.PropertyUtilities.IPhase
        If strm Is Nothing Then
            strm = New BelneLia.Hydraulics.PropertyUtilities.FlowStream
        End If

        ' The package takes the component data in Hydraulics units whatever the caller's unit set
        ' (RegeneratePPkg runs in the user's units).
        Dim oldUnit As Common.en_Units = case_.GetCurrentUnit()
        case_.SetCurrentUnit(Common.en_Units.Hydraulics)

        'Add an id for each component
        For Each cmp In case_.CompManager.Components(case_.PropertySource)
            cmp_props = New BelneLia.Hydraulics.PropertyUtilities.Component
            cmp_props.ID = cmp.UniqueID
            cmp_props.IsHypothetical = True
            cmp_props.ComponentType = cmp.Type

            cmp_props.Name = cmp.Name

            cmp_props.MolecularWeight.Value = cmp.MolWt
            cmp_props.LiquidDensity.Value = cmp.StdDensity.Value
            cmp_props.NormalBoilingPoint.Value = cmp.NBP.Value
            cmp_props.CriticalPressure.Value = cmp.Pc.Value
            cmp_props.CriticalTemperature.Value = cmp.Tc.Value
            cmp_props.CriticalVolume.Value = cmp.Vc.Value
            cmp_props.HeatOfFormation.Value = cmp.HeatOfCombustion
            cmp_props.Acentricity.Value = cmp.Omega
            cmp_props.VapourEnthalpyCoeff(0).Value = cmp.Ha.Value
            cmp_props.VapourEnthalpyCoeff(1).Value = cmp.Hb.Value
            cmp_props.VapourEnthalpyCoeff(2).Value = cmp.Hc.Value
            cmp_props.VapourEnthalpyCoeff(3).Value = cmp.Hd.Value
            cmp_props.VapourEnthalpyCoeff(4).Value = cmp.He.Value
            cmp_props.VapourEnthalpyCoeff(5).Value = cmp.Hf.Value
            cmp_props.VapourEnthalpyCoeff(6).Value = 1.0
            cmp_props.ViscosityThetaA.Value = cmp.ViscA
            cmp_props.ViscosityThetaB.Value = cmp.ViscB
            cmp_props.CostaldVolume.Value = cmp.Vchar.Value
            cmp_props.CostaldAcentricity.Value = cmp.OmegaSRK


            comps.Add(cmp_props)
        Next
        case_.SetCurrentUnit(oldUnit)


        'Create the phases
        If Not strm Is Nothing Then

            'Add the phases
            phase = strm.GetPhaseByID(0)
            ' Clears phase 0 first so that reusing a stream replaces its components instead of
            ' appending a second set.
            If phase.NumberOfCompounds > 0 Then
                phase.RemoveAllComponents()
            End If
            For Each phaseComp In comps
                phase.AddComponent(phaseComp)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Resets strm to Nothing so SetComponents always builds a new stream. The order of steps is
    ''' components into the stream, then method codes, then liquid combination, then Initialize.
    ''' Initialize receives the PR and SRK BIP matrices for every VLE option.
    ''' </summary>
    Private Sub SetPPkg(ByRef strm As BelneLia.Hydraulics.PropertyUtilities.IFlowStream, _
                        ByRef propPkg As BelneLia.Hydraulics.PropertyUtilities.IPhysicalPropertyPackage, _
                        vleMeth As Solver.en_OptionsVLE, _
                        enthMeth As Solver.en_OptionsEnthalpy)

        strm = Nothing
        If Not propPkg Is Nothing Then
            Dim fnetPPkg As BelneLia.Hydraulics.PropertyUtilities.IPPPWithFlarenet = DirectCast(propPkg, BelneLia.Hydraulics.PropertyUtilities.IPPPWithFlarenet)

            SetComponents(strm)

            'We should be allowed to change the property package mid-stream while creating an initial stream
            fnetPPkg.PropertyPackage = MapEnumDataToEngine(vleMeth.GetType, vleMeth)
            fnetPPkg.EnthalpyMethod = MapEnumDataToEngine(enthMeth.GetType, enthMeth)

            DirectCast(propPkg, BelneLia.Hydraulics.PropertyUtilities.IAHPhysicalPropertyPackageBase).LiquidPhaseCombination = CType(2, BelneLia.Hydraulics.PropertyUtilities.CombinationMethodForLiquidPhases)

            Dim nComp As Integer = FlarenetApplication.Instance.GetComponents.Count

            Dim caseBip As BIP = FlarenetApplication.Instance.CurrentCase.GetBIP()
            'Assume the user selected PR or SRK
            fnetPPkg.Initialize(strm, caseBip(Solver.en_OptionsVLE.PengRobinson), caseBip(Solver.en_OptionsVLE.SoaveRedlichKwong))

        Else
            Throw New Exception("Fnet Package has not been created")
        End If

    End Sub

    ''' <summary>
    ''' Both caches are keyed by VLE enum name and are filled together by RegeneratePropPackages, so
    ''' a key present in one is present in the other.
    ''' </summary>
    Private m_HydraSolverPropPkgs As New Dictionary(Of String, BelneLia.Hydraulics.PropertyUtilities.IPhysicalPropertyPackage)
    Private m_CompInitStrms As New Dictionary(Of String, BelneLia.Hydraulics.PropertyUtilities.IFlowStream)
    ''' <summary>
    ''' Rebuilds the caches if needed. An unsupported option adds a solver message and falls back to
    ''' the PengRobinson package, e.g. a request outside the four supported options returns the PR
    ''' package.
    ''' </summary>
    Public Function HydraSolverPropPkg(vle As Solver.en_OptionsVLE) As BelneLia.Hydraulics.PropertyUtilities.IPhysicalPropertyPackage Implements IPPkgForHydraSolver.HydraSolverPropPkg
        RegeneratePropPackages()

        Dim vleName = System.Enum.GetName(GetType(Solver.en_OptionsVLE), vle)
        If Not m_HydraSolverPropPkgs.ContainsKey(vleName) Then
            Dim s = FlarenetApplication.Instance.GetSolver
            Dim msg = String.Format(CultureInfo.InvariantCulture, FnetResources.Resources.UnSupportedApropPPkg, _
                                    System.Enum.GetName(GetType(Solver.en_OptionsVLE), vle), _
                                    System.Enum.GetName(GetType(Solver.en_OptionsVLE), Solver.en_OptionsVLE.PengRobinson))
            s.AddMessage(1, "", msg)
            vle = Solver.en_OptionsVLE.PengRobinson
        End If

        Return m_HydraSolverPropPkgs.Item(System.Enum.GetName(GetType(Solver.en_OptionsVLE), vle))
    End Function

    ''' <summary>
    ''' Uses the same fallback to PengRobinson as HydraSolverPropPkg but adds no solver message.
    ''' </summary>
    Public Function CompInitStream(vle As Solver.en_OptionsVLE) As BelneLia.Hydraulics.PropertyUtilities.IFlowStream Implements IPPkgForHydraSolver.CompInitStream
        RegeneratePropPackages()
        If Not m_CompInitStrms.ContainsKey(System.Enum.GetName(GetType(Solver.en_OptionsVLE), vle)) Then
            vle = Solver.en_OptionsVLE.PengRobinson
        End If
        Return m_CompInitStrms.Item(System.Enum.GetName(GetType(Solver.en_OptionsVLE), vle))
    End Function

    ''' <summary>
    ''' Only these four options get cached packages; any other value returns False and is skipped by
    ''' RegeneratePropPackages.
    ''' </summary>
    Public Function SupportedVLE(vle As Solver.en_OptionsVLE) As Boolean
        Select Case vle
            Case Solver.en_OptionsVLE.CompressibleGas
                Return True
            Case Solver.en_OptionsVLE.PengRobinson
                Return True
            Case Solver.en_OptionsVLE.SoaveRedlichKwong
                Return True
            Case Solver.en_OptionsVLE.VaporPressure
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds only while m_Valid is False and then sets it True, so later calls reuse the cache
    ''' until m_Valid is cleared. Each supported option gets a fresh package and stream, all built
    ''' with the current solver's enthalpy method.
    ''' </summary>
    Public Sub RegeneratePropPackages() Implements IPPkgForHydraSolver.RegeneratePropPackages
        If m_Valid = False Then
            Dim s = FlarenetApplication.Instance.GetSolver

            m_HydraSolverPropPkgs.Clear()
            m_CompInitStrms.Clear()
            For Each vle In System.Enum.GetNames(GetType(Solver.en_OptionsVLE))
                If SupportedVLE(System.Enum.Parse(GetType(Solver.en_OptionsVLE), vle)) Then
                    Dim pPkg As BelneLia.Hydraulics.PropertyUtilities.IPhysicalPropertyPackage = Nothing
                    Dim strm As BelneLia.Hydraulics.PropertyUtilities.IFlowStream = Nothing
                    CreatePPkg(pPkg)
                    SetPPkg(strm, pPkg, System.Enum.Parse(GetType(Solver.en_OptionsVLE), vle), s.Enthalpy)
                    m_HydraSolverPropPkgs.Add(vle, pPkg)
                    m_CompInitStrms.Add(vle, strm)
                End If
            Next
            m_Valid = True
        End If
    End Sub
#End Region

#Region "Implements IPPkgForFnetSolver"
    ''' <summary>
    ''' Rebuilds the engine's component set from the native components, then loads the PR and SRK
    ''' kijs for the property-source components.
    ''' </summary>
    Public Sub SetComponents(ByRef App As FnetEngine.Application) Implements IPPkgForFnetSolver.SetComponents

        Dim case_ As FlarenetCase
        case_ = FlarenetApplication.Instance.CurrentCase

        Dim engine = DirectCast(FlarenetApplication.Instance.GetSolver.Engine, FnetSolverEngine)

        'Clear all components
        engine.FnetApp.Components.DeleteAll()

        Dim fnetCmp As FnetEngine.FNetActXComponentInputData

        'Add an id for each component
        For Each cmp In case_.CompManager.Components(Common.en_PropertySource.Native) 'Use native components for now... we'll deal with saved simulation data later

            ' The component is added first and then fetched back by name so its physical data can
            ' be set through SetInputData.
            engine.FnetApp.Components.Add(cmp.UniqueID, cmp.Name, cmp.Hypo)

            'Get the native component to set its attributes
            Dim nativeCmp = engine.FnetApp.Components.Item(cmp.Name)

            fnetCmp = New FnetEngine.FNetActXComponentInputData
            fnetCmp.Type = cmp.Type.ToString


            fnetCmp.MolWt = cmp.MolWt
            fnetCmp.StdDensity = cmp.StdDensity.Value
            fnetCmp.Nbp = cmp.NBP.Value
            fnetCmp.pcrit = cmp.Pc.Value
            fnetCmp.Tcrit = cmp.Tc.Value
            fnetCmp.Vcrit = cmp.Vc.Value
            fnetCmp.Vchar = cmp.Vchar.Value
            fnetCmp.Ha = cmp.Ha.Value
            fnetCmp.Hb = cmp.Hb.Value
            fnetCmp.Hc = cmp.Hc.Value
            fnetCmp.Hd = cmp.Hd.Value
            fnetCmp.He = cmp.He.Value
            fnetCmp.Hf = cmp.Hf.Value
            fnetCmp.S = cmp.S
            fnetCmp.Omega = cmp.Omega
            fnetCmp.OmegaSrk = cmp.OmegaSRK
            fnetCmp.WatsonK = cmp.WatsonK
            fnetCmp.ViscA = cmp.ViscA
            fnetCmp.ViscB = cmp.ViscB

            nativeCmp.SetInputData(fnetCmp)
        Next


        'Set the components in this stream to the native ones
        'Set all the BIP's for all components in each property package
        Dim comps = case_.CompManager.Components(case_.PropertySource)
        Dim nComp = comps.Count

        ' The kij arrays are flattened row by row, so entry (i, j) sits at i*nComp + j; with nComp
        ' = 3, (1, 2) is at 5. With nComp = 0 the arrays are empty.
        Dim BIP_PengRobinson((nComp * nComp) - 1) As Double
        Dim BIP_RKSoave((nComp * nComp) - 1) As Double
        Dim index As Integer = 0
        For i = 0 To nComp - 1
            For j = 0 To nComp - 1
                BIP_PengRobinson(index) = case_.GetBIP()(Solver.en_OptionsVLE.PengRobinson)(i, j)
                BIP_RKSoave(index) = case_.GetBIP()(Solver.en_OptionsVLE.SoaveRedlichKwong)(i, j)
                index = index + 1
            Next
        Next

        'Enumerate components and set the ID, BasisCode and kijs
        '1 denotes PR and 2 denotes SRK in FNet
        engine.FnetApp.Components.AllocKij(nComp)
        engine.FnetApp.Components.SetKijs(1, nComp, BIP_PengRobinson)
        engine.FnetApp.Components.SetKijs(2, nComp, BIP_RKSoave)
    End Sub

    ''' <summary>
    ''' Returns a new, uncached package and stream for any VLE and enthalpy pair. The pair is not
    ''' checked against SupportedVLE.
    ''' </summary>
    Public Sub GetNewPPkgAndInitStrm(ByRef ppkg As BelneLia.Hydraulics.PropertyUtilities.IPhysicalPropertyPackage, ByRef strm As BelneLia.Hydraulics.PropertyUtilities.IFlowStream, ByVal vle As Solver.en_OptionsVLE, ByVal enth As Solver.en_OptionsEnthalpy) Implements IOnDemandHydraSolverPPkgFactory.GetNewPPkgAndInitStrm
        ppkg = Nothing
        strm = Nothing

        CreatePPkg(ppkg)
        SetPPkg(strm, ppkg, vle, enth)
    End Sub

#End Region

#Region "ISerializable Implementation"
    ''' <summary>
    ''' Runs after the whole object graph is loaded. It attaches the BIP and component handlers that
    ''' the serialization constructor skips, and resets the three estimate methods because they are
    ''' not stored.
    ''' </summary>
    Public Sub OnDeserialization(ByVal sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization
        AddHandler DirectCast(BIP, BaseObject).PropertyChanged, AddressOf BIPPropertyChanged
        For Each cmp In m_Components
            AddHandler DirectCast(cmp, BaseObject).PropertyChanged, AddressOf ComponentPropertyChanged
        Next
        'And the mapped parameters
        m_PcMethod = Common.en_PcEstimate.PceCavett
        m_TcMethod = Common.en_TcEstimate.TceCavett
        m_VcMethod = Common.en_VcEstimate.VcePitzer
    End Sub

    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' The keys "MyComponents" and "BIP" must match those read in the serialization
        ' constructor.
        info.AddValue("MyComponents", m_Components, GetType(List(Of Component)))
        info.AddValue("BIP", BIP, GetType(BIP))
    End Sub

    ' The special constructor is used to deserialize values. 
    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Reads back only the two values GetObjectData writes; the handlers are attached later in
        ' OnDeserialization.
        m_Components = info.GetValue("MyComponents", GetType(List(Of Component)))
        BIP = info.GetValue("BIP", GetType(BIP))
    End Sub

    Private Sub BIPPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim changedBip As BIP = DirectCast(sender, BIP)
    End Sub

    ''' <summary>
    ''' Looks up the changed variable through the component's indexer by property name. The case and
    ''' the scenarios are dirtied independently, each only when a case exists and the variable's
    ''' flag asks for it.
    ''' </summary>
    Private Sub ComponentPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim Changedsimvar As SimVarBase
        Dim comp As Component = DirectCast(sender, Component)
        Changedsimvar = comp(e.PropertyName)

        If FlarenetApplication.Instance.IsCaseExists AndAlso Changedsimvar.ShouldDirtyCase Then
            FlarenetApplication.Instance.CurrentCase.IsDirty = True
        End If

        If FlarenetApplication.Instance.IsCaseExists AndAlso Changedsimvar.ShouldDirtyScenario Then
            FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
        End If
    End Sub
#End Region
End Class
