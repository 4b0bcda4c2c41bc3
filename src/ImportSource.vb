''' <summary>
''' One relief source imported from an outside result, filled by one of the Load methods below;
''' each method sets its own SourceType tag. CompNames and Fracs share zero-based integer keys,
''' so key i in both refers to the same component.
''' </summary>
Public Class ImportSource

    Public Event AddUOToPFD(ByVal sType As Integer, ByVal valveName As String)
    Event DeleteUOFromPFD(ByVal uo As UnitOperationBase)

    Private m_CompNames As Dictionary(Of Integer, String)
    Private m_Fracs As Dictionary(Of Integer, Double)
    Private m_SrcName As String
    Private m_SheetName As String
    Private m_Ncomp As Integer
    Private m_Pressure As Double
    Private m_Temperature As Double
    Private m_MoleFlow As Double
    Private m_MassFlow As Double
    Private m_InletDiameter As Double
    Private m_ExitDiameter As Double
    Private m_ThroatArea As Double
    Private m_SourceType As String
    Private m_FracBasis As String

    Public Property CompNames As Dictionary(Of Integer, String)
        Get
            Return m_CompNames
        End Get
        Set(ByVal value As Dictionary(Of Integer, String))
            m_CompNames = value
        End Set
    End Property
    Public Property Fracs As Dictionary(Of Integer, Double)
        Get
            Return m_Fracs
        End Get
        Set(ByVal value As Dictionary(Of Integer, Double))
            m_Fracs = value
        End Set
    End Property
    Public Property SourceName As String
        Get
            Return m_SrcName
        End Get
        Set(ByVal value As String)
            m_SrcName = value
        End Set
    End Property
    ''' <summary>
    ''' Prefixing the flow sheet keeps sources with the same name on different sheets apart,
    ''' e.g. sheet "A.B" and source "V1" give "A.B.V1"; with no sheet the bare source name is
    ''' returned.
    ''' </summary>
    Public ReadOnly Property FullName As String
        Get
            ' change ADF to FullName in Load Sources dialog - function modified to enable recognition of
            ' duplicated flow sources across separate flow sheets
            Dim fn As String
            If String.IsNullOrEmpty(m_SheetName) Then
                fn = m_SrcName
            Else
                fn = m_SheetName & "." & m_SrcName
            End If
            Return fn
        End Get
    End Property
    Public Property FlowSheet As String
        Get
            Return m_SheetName
        End Get
        Set(ByVal value As String)
            m_SheetName = value
        End Set
    End Property
    Public Property NumComp As Integer
        Get
            Return m_Ncomp
        End Get
        Set(ByVal value As Integer)
            m_Ncomp = value
        End Set
    End Property
    Public Property Pressure As Double
        Get
            Return m_Pressure
        End Get
        Set(ByVal value As Double)
            m_Pressure = value
        End Set
    End Property
    Public Property Temperature As Double
        Get
            Return m_Temperature
        End Get
        Set(ByVal value As Double)
            m_Temperature = value
        End Set
    End Property
    Public Property MoleFlow As Double
        Get
            Return m_MoleFlow
        End Get
        Set(ByVal value As Double)
            m_MoleFlow = value
        End Set
    End Property
    Public Property MassFlow As Double
        Get
            Return m_MassFlow
        End Get
        Set(ByVal value As Double)
            m_MassFlow = value
        End Set
    End Property
    Public Property InletDiameter As Double
        Get
            Return m_InletDiameter
        End Get
        Set(ByVal value As Double)
            m_InletDiameter = value
        End Set
    End Property
    Public Property ExitDiameter As Double
        Get
            Return m_ExitDiameter
        End Get
        Set(ByVal value As Double)
            m_ExitDiameter = value
        End Set
    End Property
    Public Property ThroatArea As Double
        Get
            Return m_ThroatArea
        End Get
        Set(ByVal value As Double)
            m_ThroatArea = value
        End Set
    End Property
    Public Property SourceType As String
        Get
            Return m_SourceType
        End Get
        Set(ByVal value As String)
            m_SourceType = value
        End Set
    End Property
    Public Property FracBasis As String
        Get
            Return m_FracBasis
        End Get
        Set(ByVal value As String)
            m_FracBasis = value
        End Set
    End Property

    ' function modified to enable recognition of duplicated flow sources across separate flow sheets
    Public Function LoadAspenPRB(ByVal Node As Object, ByVal sheet As String) As Boolean
        Dim Result As Boolean
        Dim PSNode As Object
        Dim CompHead As Object
        Dim Comp As Object
        Dim Strm As Object
        Dim TempStrmName As String
        Dim flag As Boolean

        Try

            m_SrcName = Node.Name
            m_SheetName = sheet
            PSNode = Node.Elements("Input").Elements("SCENARIO")
            ' FLOW-SPEC and VALVE-RATING take state and flows from the fixed output entries
            ' below; any other scenario falls through to the peak-vent search further down.
            If PSNode.Value = "FLOW-SPEC" Or PSNode.Value = "VALVE-RATING" Then
                flag = True
            Else
                flag = False
            End If
            PSNode = Node.Elements("Input").Elements("DEVICE")
            m_SourceType = PSNode.Value
            ' Only the PSV device types carry throat, inlet and outlet diameters; a PSD gives
            ' only an exit diameter, and any unlisted device type leaves all diameters
            ' untouched.
            If m_SourceType = "PSV" Or m_SourceType = "PSV-PSD" Then
                PSNode = Node.Elements("Input").Elements("PSV_THROAT")
                m_ThroatArea = PSNode.ValueForUnit(17, 7)
                ' PSV_THROAT is read as a diameter in mm and turned into a circular area in cm2,
                ' pi*d^2/4/100, e.g. d = 80 gives about 50.27.
                m_ThroatArea = Math.PI * (m_ThroatArea ^ 2) / 4.0 / 100.0
                PSNode = Node.Elements("Input").Elements("PSV_OUT_DIAM")
                m_ExitDiameter = PSNode.ValueForUnit(17, 7)
                PSNode = Node.Elements("Input").Elements("PSV_IN_DIAM")
                m_InletDiameter = PSNode.ValueForUnit(17, 7)
            ElseIf m_SourceType = "PSD" Then
                PSNode = Node.Elements("Input").Elements("PSD_DIAM")
                m_ExitDiameter = PSNode.ValueForUnit(17, 7)
            ElseIf m_SourceType = "PIPE" Then
                ' A pipe takes the first TA_ACTUAL_DI entry when there is one; otherwise
                ' IN_ACTUAL_DI is used, taking entry "2" when there are two and entry "1" when
                ' there is one. With none, the exit diameter is left as it was.
                CompHead = Node.Elements("Input").Elements("TA_ACTUAL_DI").Elements()
                If CompHead.Count > 0 Then
                    PSNode = CompHead.Item("1")
                    m_ExitDiameter = PSNode.ValueForUnit(17, 7)
                Else
                    CompHead = Node.Elements("Input").Elements("IN_ACTUAL_DI").Elements()
                    If CompHead.Count = 2 Then
                        PSNode = CompHead.Item("2")
                        m_ExitDiameter = PSNode.ValueForUnit(17, 7)
                    ElseIf CompHead.Count = 1 Then
                        PSNode = CompHead.Item("1")
                        m_ExitDiameter = PSNode.ValueForUnit(17, 7)
                    End If
                End If
            ElseIf m_SourceType = "ERV" Then
                ' ERV sources are rejected before any state or composition is read.
                Return False
            End If

            ' compositions regardless of PIPE, PSV, PSD need to be determined for two possible cases:
            ' 1) the user enters compositions manually
            ' 2) PRB is to be calculated using the "Calculate" command - in this case the user has already specified
            '    "CALCULATE" in the HYSYS Build Input Summary form (Mass Flow, Pressure, Temperature and MW must also be specified)
            '    and the Calculate button will redirect to a HYSYS Stream object and re-run the case.
            '    The source spec basis of composition is taken from HYSYS which can be MOLar, MASs or VOLume (but only mole and mass can be used in this version of FLARENET)
            '    and the corresponding OUTPUT/DEVICE/outlet stream properties are extracted.
            ' Note that in this case flow fractions dictionary is taken from the internal output from HYSYS, because at the time of this calculation
            ' the internal flow fractions in Flarenet on the screen form have not been updated to the latest state.

            If flag Then
                PSNode = Node.Elements("Output").Elements("B_TEMP4").Elements(0)
                Me.Temperature = PSNode.ValueForUnit(22, 4)

                If IsEmpty(Me.Temperature) Then
                    Return False
                End If
                PSNode = Node.Elements("Output").Elements("B_PRES4").Elements(0)
                Me.Pressure = PSNode.ValueForUnit(20, 5)

                If IsEmpty(Me.Pressure) Then
                    Return False
                End If
                PSNode = Node.Elements("Output").Elements("MAX_MOLEFLOW")
                Me.MoleFlow = PSNode.ValueForUnit(11, 3)
                If IsEmpty(Me.MoleFlow) Then Return False

                PSNode = Node.Elements("Output").Elements("MAX_MASSFLOW")
                Me.MassFlow = PSNode.ValueForUnit(10, 3)
                If IsEmpty(Me.MassFlow) Then Return False

                PSNode = Node.Elements("Input").Elements("STRM_COMP")
                ' With CALCULATE the fractions are copied as stored, in whatever basis
                ' STRM_BASIS names, with no division by a total flow.
                If PSNode.Value = "CALCULATE" Then
                    PSNode = Node.Elements("Input").Elements("STRM_BASIS")
                    m_FracBasis = PSNode.Value
                    CompHead = Node.Elements("Input").Elements("FLOW_FRAC").Elements()
                    Me.NumComp = CompHead.Count
                    Me.CompNames = New Dictionary(Of Integer, String)
                    Me.Fracs = New Dictionary(Of Integer, Double)
                    Dim Alpha As Long = 0
                    For Each Comp In CompHead
                        Me.CompNames.Add(Alpha, Comp.Name)
                        Me.Fracs.Add(Alpha, Comp.value)
                        Alpha = Alpha + 1
                    Next
                    Return True

                Else
                    ' Otherwise the composition comes from the upstream stream named in
                    ' STREAM. If FindStream finds nothing, the next line throws, and the Catch
                    ' turns that into a False result.
                    PSNode = Node.Elements("Input").Elements("STREAM")
                    TempStrmName = PSNode.Value
                    Strm = FindStream(Node, m_SheetName, TempStrmName)
                    PSNode = Strm.Elements("Output").Elements("MOLEFLMX").Elements("MIXED")
                    ' Each fraction is component mole flow over this total, e.g. component
                    ' flows 2 and 6 with a total of 8 give 0.25 and 0.75.
                    Dim TotalFlow As Double = PSNode.ValueForUnit(11, 3)

                    CompHead = Strm.Elements("Output").Elements("MOLEFLOW").Elements("MIXED").Elements()
                    Me.NumComp = CompHead.Count
                    Me.CompNames = New Dictionary(Of Integer, String)
                    Me.Fracs = New Dictionary(Of Integer, Double)
                    Dim Alpha As Long = 0
                    m_FracBasis = "MOLE"
                    For Each Comp In CompHead
                        Me.CompNames.Add(Alpha, Comp.Name)
                        ' When the total is zero or less, names are still recorded but Fracs
                        ' stays empty, so the two dictionaries differ in count.
                        If TotalFlow > 0 Then
                            Me.Fracs.Add(Alpha, Comp.ValueForUnit(11, 3) / TotalFlow)
                        End If
                        Alpha = Alpha + 1
                    Next
                    Return True
                End If
            End If
            ' user requires blowdown to be calculated via a dependent upstream source => "else"
            Dim idx As Long
            idx = 0
            Dim k As Long
            k = 0
            Dim MassFlow As Double
            MassFlow = 0
            ' Finds the zero-based position of the largest VENT_FLOW entry, e.g. flows 5, 9, 9
            ' give idx 1. Ties keep the first entry. If no entry is above zero, idx stays 0
            ' and the mass flow stays 0.
            CompHead = Node.Elements("Output").Elements("VENT_FLOW").Elements()
            For Each Comp In CompHead
                k = k + 1
                If Comp.ValueForUnit(9, 3) > MassFlow Then
                    idx = k - 1
                    MassFlow = Comp.ValueForUnit(9, 3)
                End If
            Next
            Me.MassFlow = MassFlow
            If IsEmpty(Me.MassFlow) Then
                Return False
            End If
            ' Temperature, pressure and composition are all read at idx, so they describe the
            ' same instant as the peak vent flow.
            PSNode = Node.Elements("Output").Elements("B_TEMP2").Elements(idx)
            Me.Temperature = PSNode.ValueForUnit(22, 4)
            If IsEmpty(Me.Temperature) Then
                Return False
            End If

            PSNode = Node.Elements("Output").Elements("B_PRES2").Elements(idx)
            Me.Pressure = PSNode.ValueForUnit(20, 5)
            If IsEmpty(Me.Pressure) Then
                Return False
            End If

            CompHead = Node.Elements("Output").Elements("MOLEFRAC_VLY").Elements(idx).Elements()
            Me.NumComp = CompHead.Count
            Me.CompNames = New Dictionary(Of Integer, String)
            Me.Fracs = New Dictionary(Of Integer, Double)
            Dim Alpha1 As Long = 0
            m_FracBasis = "MOLE"
            For Each Comp In CompHead
                Me.CompNames.Add(Alpha1, Comp.name)
                ' m_MassFlow is the peak found above, so a zero peak leaves Fracs empty while
                ' names are still added.
                If m_MassFlow > 0 Then
                    Me.Fracs.Add(Alpha1, Comp.value)
                End If
                Alpha1 = Alpha1 + 1
            Next
            Return True
        Catch ex As Exception
            ' Any failure while reading the tree, such as a missing element, makes the whole
            ' load return False. Fields set before the failure keep their new values.
            Result = False
        Finally
            ' Releases the COM object references on every exit path, including the early
            ' Returns.
            CompHead = Nothing
            Comp = Nothing
            Strm = Nothing
        End Try
        Return Result
    End Function
    ' search through upstream nodes on which dependent upon for the matching upstream stream - single sweep from bottom of stack downwards
    Private Function FindStream(ByVal Node As Object, ByVal shtName As String, ByVal strmName As String) As Object

        Dim Comp As Object
        Dim DataHead As Object
        Dim blk As Object
        Dim Data As Object
        Data = Node.Parent.Tree.Elements("Data")
        Dim tempName As String
        Dim tempName1 As String
        tempName = shtName
        Do While InStr(tempName, ".") > 0
            tempName = Right(tempName, Len(tempName) - InStr(tempName, "."))
            If InStr(tempName, ".") > 0 Then
                tempName1 = Left(tempName, InStr(tempName, ".") - 1)
            Else
                tempName1 = tempName
            End If
            DataHead = Data.Elements("Blocks").Elements()
            For Each blk In DataHead
                If blk.Name = tempName1 Then
                    Data = blk.Elements("Data")
                    Exit For
                End If
            Next
        Loop
        DataHead = Data.Elements("Streams").Elements()
        For Each Comp In DataHead
            If Comp.Name = strmName Then
                Return Comp
            End If
        Next
        Return Nothing

    End Function
    ' the case of aspen stream to aspen stream
    Public Function LoadAspenStream(ByVal Node As Object, ByVal sheet As String) As Boolean
        Dim Result As Boolean
        Dim PSNode As Object
        Dim Comp As Object
        Dim CompHead As Object
        Try
            m_SrcName = Node.Name
            m_SheetName = sheet
            m_SourceType = "APSTRM"
            PSNode = Node.Elements("Output").Elements("TEMP_OUT").Elements("MIXED")
            Me.Temperature = PSNode.ValueForUnit(22, 4)
            If IsEmpty(Me.Temperature) Then Return False

            PSNode = Node.Elements("Output").Elements("PRES_OUT").Elements("MIXED")
            Me.Pressure = PSNode.ValueForUnit(20, 5)
            If IsEmpty(Me.Pressure) Then Return False

            PSNode = Node.Elements("Output").Elements("MASSFLMX").Elements("MIXED")
            Me.MassFlow = PSNode.ValueForUnit(10, 3)
            If IsEmpty(Me.MassFlow) Then Return False

            PSNode = Node.Elements("Output").Elements("MOLEFLMX").Elements("MIXED")
            Me.MoleFlow = PSNode.ValueForUnit(11, 3)
            If IsEmpty(Me.MoleFlow) Then Return False

            CompHead = Node.Elements("Output").Elements("MOLEFLOW").Elements("MIXED").Elements()
            m_FracBasis = "MOLE"
            Me.NumComp = CompHead.Count
            Me.CompNames = New Dictionary(Of Integer, String)
            Me.Fracs = New Dictionary(Of Integer, Double)
            Dim Alpha As Long = 0
            For Each Comp In CompHead
                Me.CompNames.Add(Alpha, Comp.Name)
                If Me.MoleFlow > 0 Then
                    Me.Fracs.Add(Alpha, Comp.ValueForUnit(11, 3) / Me.MoleFlow)
                End If
                Alpha = Alpha + 1
            Next
            CompHead = Nothing
            Comp = Nothing
            Return True
        Catch ex As Exception
            Result = False
        Finally
            CompHead = Nothing
            Comp = Nothing
        End Try
        Return Result
    End Function
    ' the case of hysys stream to aspen stream
    Public Function LoadHysysStream(ByVal strm As Object, ByVal sheet As String) As Boolean
        Dim Comp As Object
        Dim load As Boolean

        Try
            m_SrcName = strm.Name
            m_SheetName = sheet
            m_SourceType = "HYSTRM"
            Me.MassFlow = strm.MassFlow.GetValue("kg/h")
            If IsEmpty(Me.MassFlow) Then Return False
            Me.Pressure = strm.Pressure.GetValue("bar")
            If IsEmpty(Me.Pressure) Then Return False
            Me.Temperature = strm.Temperature.GetValue("C")
            If IsEmpty(Me.Temperature) Then Return False
            ' FracBasis is set here to the fluid package name, not to "MOLE".
            m_FracBasis = strm.FluidPackage.Name
            Me.NumComp = strm.FluidPackage.Components.Count
            Me.Fracs = New Dictionary(Of Integer, Double)
            Me.CompNames = New Dictionary(Of Integer, String)
            Dim Alpha As Long = 0
            For Each Comp In strm.FluidPackage.Components
                Me.CompNames.Add(Alpha, Comp.Name)
                Alpha = Alpha + 1
            Next

            Dim flos As Object
            flos = strm.ComponentMolarFractionValue

            ' Assigning through the indexer adds each key. This assumes
            ' ComponentMolarFractionValue holds at least NumComp entries, in the same order as
            ' the components.
            For Alpha = 0 To Me.NumComp - 1
                Me.Fracs(Alpha) = flos(Alpha)
            Next

            Return True
        Catch ex As Exception
            load = False
        End Try

    End Function
    ' the case of hysys DDU to aspen stream
    Public Function LoadHysysDDU(ByVal aUtility As Object) As Boolean

        Dim retVal As Boolean

        Dim sessionManager As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        Dim currentUnit As en_Units = sessionManager.GetCurrentUnit()
        ' The case is switched to Metric so the internal-to-current conversions below return
        ' metric values. The caller's unit set is restored in the Finally, whichever way the Try ends.
        sessionManager.SetCurrentUnit(en_Units.Metric)
        Try
            m_SrcName = aUtility.name
            m_SourceType = "HYDDU"
            Dim outValues As Double() = aUtility.VapPeakInfoValue.Values
            Dim infoName As String() = aUtility.VapPeakInfoName.Values
            m_Temperature = UnitConversion.GetValueFromInternalToCurrent(outValues(1),
                en_UnitEnum.Temperature, en_Units.Metric)
            If IsEmpty(m_Temperature) Then Return False
            m_Pressure = UnitConversion.GetValueFromInternalToCurrent(outValues(2),
                en_UnitEnum.Pressure, en_Units.Metric)
            If IsEmpty(m_Pressure) Then Return False
            m_MassFlow = UnitConversion.GetValueFromInternalToCurrent(outValues(4),
                en_UnitEnum.MassFlow, en_Units.Metric)
            If IsEmpty(m_MassFlow) Then Return False
            m_Ncomp = outValues.Count - 5
            m_CompNames = New Dictionary(Of Integer, String)
            For i As Integer = 0 To m_Ncomp - 1
                m_CompNames.Add(i, infoName(i + 5))
            Next
            m_FracBasis = "MOLE"
            m_Fracs = New Dictionary(Of Integer, Double)
            For i As Integer = 0 To m_Ncomp - 1
                m_Fracs.Add(i, outValues(i + 5))
            Next
        Catch ex As Exception
            retVal = False
            Return retVal
        Finally
            sessionManager.SetCurrentUnit(currentUnit)
        End Try
        retVal = True
        Return retVal

    End Function
    ' the case of hysys blowdown utility to aspen stream
    Public Function LoadHysysBlowDownUtil(ByVal aUtility As Object) As Boolean

        Dim retVal As Boolean

        Dim sessionManager As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        Dim currentUnit As en_Units = sessionManager.GetCurrentUnit()
        sessionManager.SetCurrentUnit(en_Units.Metric)
        Try
            m_SrcName = aUtility.name
            m_SourceType = "HYBLODN"
            Dim bdOp As Interop.Hysys.BackDoor = DirectCast(aUtility, Interop.Hysys.BackDoor)
            Dim infoName As String() = CType(bdOp.BackDoorTextVariable("BlowdownOp.500:TargetComponent.600.[]").Variable, Interop.Hysys.TextFlexVariable).Values
            Dim massFlowValues As Double() = CType(bdOp.BackDoorRealVariable("BlowdownOp.500/BloEquipment.602.[]:MassFlow.652").Variable, Interop.Hysys.RealFlexVariable).Values
            If massFlowValues.Count <> 1 Then Return False
            m_MassFlow = UnitConversion.GetValueFromInternalToCurrent(massFlowValues(0),
                                                                      en_UnitEnum.MassFlow, en_Units.Metric)
            If IsEmpty(m_MassFlow) Then Return False
            Dim Pressure As Double() = CType(bdOp.BackDoorRealVariable("BlowdownOp.500/BloEquipment.602.[]:Pressure.653").Variable, Interop.Hysys.RealFlexVariable).Values
            If Pressure.Count <> 1 Then Return False
            m_Pressure = UnitConversion.GetValueFromInternalToCurrent(Pressure(0),
                                                                      en_UnitEnum.Pressure, en_Units.Metric)
            If IsEmpty(m_Pressure) Then Return False
            Dim Temperature As Double() = CType(bdOp.BackDoorRealVariable("BlowdownOp.500/BloEquipment.602.[]:Temperature.653").Variable, Interop.Hysys.RealFlexVariable).Values
            If Temperature.Count <> 1 Then Return False
            m_Temperature = UnitConversion.GetValueFromInternalToCurrent(Temperature(0),
                                                                         en_UnitEnum.Temperature, en_Units.Metric)
            If IsEmpty(m_Temperature) Then Return False
            Dim ExtraData As Double(,) = CType(bdOp.BackDoorRealVariable("BlowdownOp.500/BloEquipment.602.[]:ExtraData.651.[]").Variable, Interop.Hysys.RealFlexVariable).Values
            ' ExtraData must have exactly one column. Its rows are the component fractions,
            ' named by the same row index from TargetComponent, so TargetComponent needs at
            ' least as many entries as ExtraData has rows.
            If ExtraData.GetLength(1) <> 1 Then Return False
            m_Ncomp = ExtraData.GetLength(0)
            m_CompNames = New Dictionary(Of Integer, String)
            For i As Integer = 0 To m_Ncomp - 1
                m_CompNames.Add(i, infoName(i))
            Next
            m_FracBasis = "MOLE"
            m_Fracs = New Dictionary(Of Integer, Double)
            For i As Integer = 0 To m_Ncomp - 1
                m_Fracs.Add(i, ExtraData(i, 0))
            Next
        Catch ex As Exception
            retVal = False
            Return retVal
        Finally
            sessionManager.SetCurrentUnit(currentUnit)
        End Try
        retVal = True
        Return retVal

    End Function
    ' In this function FracBasis is determined
    Public Function LoadAspenDynamicsStream(ByVal strm As Object, ByVal sheet As String) As Boolean
        Dim Load As Boolean
        Dim Comp As Object
        Dim Vars As Object
        Dim vName As String
        Dim vidx As Long
        Try
            m_SrcName = strm.Name
            m_SheetName = sheet
            m_SourceType = "ADSTRM"
            Me.MassFlow = strm.fm.Value("kg/hr")
            If IsEmpty(Me.MassFlow) Then Return False
            Me.Pressure = strm.p.Value("bar")
            If IsEmpty(Me.Pressure) Then Return False
            Me.Temperature = strm.t.Value("C")
            If IsEmpty(Me.Temperature) Then Return False
            Vars = strm.FindMatchingVariables("Zn(*)")
            m_FracBasis = "MOLE"
            Me.NumComp = Vars.Count
            If Me.NumComp = 0 Then Return False
            Me.Fracs = New Dictionary(Of Integer, Double)
            Me.CompNames = New Dictionary(Of Integer, String)
            Dim Alpha As Long = 0
            For Each Comp In Vars
                vName = Comp.Name
                ' Takes the text between the last "(" and the closing characters, dropping one
                ' character after "(" and two at the end. For example, Zn("CH4") gives CH4.
                vidx = InStrRev(vName, "(", -1, CompareMethod.Text)
                vName = Right(vName, Len(vName) - vidx - 1)
                Me.CompNames.Add(Alpha, Left(vName, Len(vName) - 2))
                Me.Fracs.Add(Alpha, Comp.Value)
                Alpha = Alpha + 1
            Next
            Return True
        Catch ex As Exception
            Load = False
        End Try
    End Function

    ''' <summary>
    ''' Comparisons ignore case.
    ''' </summary>
    Public Function IsPRB() As Boolean
        If StrComp(m_SourceType, "PSV", CompareMethod.Text) = 0 Then
            Return True
        ElseIf StrComp(m_SourceType, "PSV-PSD", CompareMethod.Text) = 0 Then
            Return True
        ElseIf StrComp(m_SourceType, "PSD", CompareMethod.Text) = 0 Then
            Return True
        ElseIf StrComp(m_SourceType, "PIPE", CompareMethod.Text) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function IsBlowDown() As Boolean
        If StrComp(m_SourceType, "HYBLODN", CompareMethod.Text) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub UpdateSourcePRB(ByVal srcOb As Object)
        If srcOb.GetType().Equals(GetType(ControlValve)) Then
            DirectCast(srcOb, ControlValve).InternalDiameter.Value = ExitDiameter
        ElseIf srcOb.GetType().Equals(GetType(ReliefValve)) Then
            With DirectCast(srcOb, ReliefValve)
                .FlangeDiameter.Value = ExitDiameter
                .ValveArea.Value = ThroatArea
                .InternalDiameter.Value = InletDiameter
            End With
        End If
    End Sub
    ''' <summary>
    ''' Only ReliefValve objects are checked; any other object returns at once with no warnings.
    ''' </summary>
    Public Function CheckPsv(ByVal srcOb As Object) As Boolean
        Dim bAdjustMassFlow As Boolean
        bAdjustMassFlow = False
        ' CheckPsv validations
        'Make sure that relieving pressure > pressure to atm, and if needed, update the mabp and the rated flow.
        On Error Resume Next
        If srcOb.GetType().Equals(GetType(ReliefValve)) Then
            Dim srcData As SourceData = DirectCast(srcOb.SrcData, SourceData)
            Dim gaugeRelievingPressure As Double = srcData.InletPressure.Value - FlarenetApplication.Instance.GetSolver().AtmosphericPressure.Value
            ' Both sides are made gauge by subtracting the solver's atmospheric pressure. A
            ' warning is raised when the relieving pressure is below MAWP or more than 21%
            ' above it; for example, a gauge MAWP of 10 accepts 10 to 12.1.
            If (gaugeRelievingPressure < (srcOb.MAWP.Value - FlarenetApplication.Instance.GetSolver().AtmosphericPressure.Value)) Or (gaugeRelievingPressure > 1.21 * (srcOb.MAWP.Value - FlarenetApplication.Instance.GetSolver().AtmosphericPressure.Value)) Then
                Dim valveName As String = srcData.SourceName.Trim()
                Dim desc As String = String.Format(Globalization.CultureInfo.InvariantCulture, FnetResources.Resources.Warn_Inconsistent_Relieving_Pressure_MAWP, valveName)
                Dim errMsg As New ErrorMessage(en_ErrorType.Warning, desc, Nothing, "")
                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(errMsg)
            End If
            ' These two calls run before the rated-flow and allowable-pressure checks below,
            ' so any values they write are the ones compared.
            Sizing.UpdatePsvMabp(DirectCast(srcOb, ReliefValve), False, False)
            Sizing.UpdatePsvRatedFlow(DirectCast(srcOb, ReliefValve), False, False)
            If srcData.MassFlow.Value > srcData.RatedFlow.Value Then
                Dim valveName As String = srcData.SourceName.Trim()
                Dim desc As String = String.Format(Globalization.CultureInfo.InvariantCulture, FnetResources.Resources.Warn_Inconsistent_Massflow_Ratedflow, valveName)
                Dim errMsg As New ErrorMessage(en_ErrorType.Warning, desc, Nothing, "")
                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(errMsg)
            End If
            If srcData.InletPressure.Value < srcData.PresAllow.Value Then
                Dim valveName As String = srcData.SourceName.Trim()
                Dim desc As String = String.Format(Globalization.CultureInfo.InvariantCulture, FnetResources.Resources.Warn_Inconsistent_Relieving_Pressure_MABP, valveName)
                Dim errMsg As New ErrorMessage(en_ErrorType.Warning, desc, Nothing, "")
                FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(errMsg)
            End If
        End If
        Return bAdjustMassFlow
    End Function

    ''' <summary>
    ''' Creates a new source named srcName in the current case, a relief valve when sType is 1 and a
    ''' control valve otherwise, and writes the imported data into its source data in every scenario
    ''' (a new valve has no data of its own to keep). The PFD is told through AddUOToPFD. Values are
    ''' written as they are buffered, in metric, so the case must be in the metric unit set.
    ''' </summary>
    ''' <param name="srcName">name of the new valve</param>
    ''' <param name="sType">0 = control valve, 1 = relief valve</param>
    ''' <param name="cNamesList">names of the imported components, in import order</param>
    ''' <param name="cindexDictionary">position in cNamesList to index of the case component</param>
    ''' <param name="locationIndex">0 = the imported temperature is upstream of the valve, otherwise downstream</param>
    ''' <returns>True when the valve was created</returns>
    Public Function AddSource(ByVal srcName As String, ByVal sType As Integer, ByVal cNamesList As List(Of String), ByVal cindexDictionary As Dictionary(Of Integer, Integer), ByVal locationIndex As Integer) As Boolean
        Dim uoType As Type = GetType(ControlValve)
        If sType = 1 Then uoType = GetType(ReliefValve)
        ' NodeAdded is not raised here; the PFD is told below, once the valve has its name.
        Dim uo As UnitOperationBase = FlarenetApplication.Instance.CreateNewUnitOperationObject(Me, uoType, False)
        If uo Is Nothing Then Return False
        uo.Name = srcName
        RaiseEvent AddUOToPFD(sType, uo.Name)

        If IsPRB() Then UpdateSourcePRB(uo)
        For Each s As Scenario In FlarenetApplication.Instance.GetScenarios()
            SetSourceData(s.GetSourceData(uo.UID), cNamesList, cindexDictionary, locationIndex)
        Next
        ' Checked against the current scenario, whose data are the same as every other one here.
        CheckPsv(uo)
        Return True
    End Function

    ''' <summary>
    ''' Writes the imported data into the source data of an existing control or relief valve in the
    ''' current scenario only; the caller makes each selected scenario current in turn.
    ''' </summary>
    ''' <param name="srcOb">the existing ControlValve or ReliefValve</param>
    ''' <returns>False when the valve has no source data in the current scenario</returns>
    Public Function UpdateSource(ByVal srcOb As UnitOperationBase, ByVal cNamesList As List(Of String), ByVal cindexDictionary As Dictionary(Of Integer, Integer), ByVal locationIndex As Integer) As Boolean
        Dim srcData As SourceData = DirectCast(srcOb, SourceBase).SrcData
        If srcData Is Nothing Then Return False

        If IsPRB() Then UpdateSourcePRB(srcOb)
        SetSourceData(srcData, cNamesList, cindexDictionary, locationIndex)
        CheckPsv(srcOb)
        Return True
    End Function

    ''' <summary>
    ''' Mass flow and pressure go to MassFlow and InletPressure; the temperature goes to InletTemp
    ''' (actual) when locationIndex is 0, else to OutletTemperature. Empty (-32767) values are not
    ''' written. Each fraction is added to the case component it maps to: by name through cNamesList
    ''' when the source has component names, else by position (text import), then through
    ''' cindexDictionary; case components not in the source get 0. The basis is mass fractions when
    ''' FracBasis is "MASS", otherwise mole fractions.
    ''' </summary>
    Private Sub SetSourceData(ByVal srcData As SourceData, ByVal cNamesList As List(Of String), ByVal cindexDictionary As Dictionary(Of Integer, Integer), ByVal locationIndex As Integer)
        If srcData Is Nothing Then Exit Sub

        If Not IsEmpty(m_MassFlow) Then srcData.MassFlow.Value = m_MassFlow
        If Not IsEmpty(m_Pressure) Then srcData.InletPressure.Value = m_Pressure
        If Not IsEmpty(m_Temperature) Then
            If locationIndex = 0 Then
                srcData.InletTemp.Value = m_Temperature
                srcData.InletTempSpec = en_TemperatureSpec.Actual
            Else
                srcData.OutletTemperature.Value = m_Temperature
            End If
        End If

        If m_Fracs Is Nothing OrElse m_Fracs.Count = 0 Then Exit Sub
        Dim comp As Composition = srcData.Composition
        If StrComp(m_FracBasis, "MASS", CompareMethod.Text) = 0 Then
            comp.Basis.Value = en_Basis.MassFractions
        Else
            comp.Basis.Value = en_Basis.MoleFractions
        End If
        For i As Integer = 0 To comp.FractionArray.Length - 1
            comp(i) = 0.0
        Next
        For Each k As Integer In m_Fracs.Keys
            Dim j As Integer = k
            If m_CompNames IsNot Nothing AndAlso m_CompNames.ContainsKey(k) Then
                Dim compName As String = m_CompNames(k).Trim()
                j = cNamesList.FindIndex(Function(n) String.Compare(n.Trim(), compName, True) = 0)
            End If
            If j >= 0 AndAlso cindexDictionary.ContainsKey(j) Then
                Dim f As Integer = cindexDictionary(j)
                If f >= 0 AndAlso f < comp.FractionArray.Length Then
                    comp(f) += m_Fracs(k)
                End If
            End If
        Next
    End Sub
End Class
