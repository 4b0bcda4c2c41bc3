' Keeps two square, symmetric matrices of pair coefficients, one for the PengRobinson option and
' one for SoaveRedlichKwong, indexed in the same order as the application's component list. Each
' pair value comes from a fixed rule table (GetKijHardWired), an estimate from component
' properties (EstimateKij), or both. Whole-matrix rebuilds, single-pair updates and resizing when
' a component is added at the end or removed keep both matrices in step with the list. Binary
' serialization and XML import/export move the matrices in and out. Every sizing routine reads the
' live component count, so it must run at the right moment relative to the list change.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class BIP
    Inherits BaseObject

    Public Sub New()
        MyBase.New()

        'AUTO EST
        m_AutoEstimateBIP.Value = True
    End Sub
    ''' <summary>
    ''' Builds the wrapper behind AutoEstimateBIP with a default of True; the field is
    ''' NonSerialized, so this is its only source after construction.
    ''' </summary>
    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()
        'AUTO EST
        m_AutoEstimateBIP = CreateSimVar(Of Boolean)(NameOf(AutoEstimateBIP), True)
    End Sub

    <NonSerialized()> _
    Private m_AutoEstimateBIP As BooleanSimVar
    ''' <summary>
    ''' When True, Estimate and AppendKIJs run EstimateKij; AppendKIJs then skips the rule table.
    ''' </summary>
    Public Property AutoEstimateBIP As Boolean
        Get
            Return m_AutoEstimateBIP.Value
        End Get
        Set(value As Boolean)
            m_AutoEstimateBIP.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Square nc×nc, symmetric, zero diagonal; row/column k matches component k in the application
    ''' list.
    ''' </summary>
    Private m_KijPR(,) As Double
    Public Property KijPR As Double(,)
        Get
            Return Me.m_KijPR
        End Get
        Set(ByVal value As Double(,))
            Me.m_KijPR = value
        End Set
    End Property

    Private m_KijSRK(,) As Double
    Public Property KijSRK As Double(,)
        Get
            Return Me.m_KijSRK
        End Get
        Set(ByVal value As Double(,))
            Me.m_KijSRK = value
        End Set
    End Property

    ''' <summary>
    ''' Only the two matrices are written; the auto-estimate flag is not part of the serialized
    ''' data.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("KijPR", Me.KijPR)
        info.AddValue("KijSRK", Me.KijSRK)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        Me.m_KijPR = info.GetValue("KijPR", GetType(Double(,)))
        Me.m_KijSRK = info.GetValue("KijSRK", GetType(Double(,)))
    End Sub

    ''' <summary>
    ''' Rebuilds both matrices from scratch, visiting only pairs with j &lt; i because Estimate
    ''' writes both (i,j) and (j,i). With 3 components the pairs are (1,0), (2,0), (2,1). With no
    ''' components, nothing is touched.
    ''' </summary>
    Public Sub ReCalculateKIJs()
        Dim nc As Integer
        nc = FlarenetApplication.Instance.GetComponents.Count
        If nc > 0 Then
            InitKIJs()
            Dim i, j As Integer
            For i = 0 To nc - 1
                For j = 0 To i - 1
                    Estimate(i, j)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' ReDim without Preserve drops all earlier values, so every entry starts at zero; the diagonal
    ''' loop only restates that.
    ''' </summary>
    Public Sub InitKIJs()
        Dim nc As Integer
        nc = FlarenetApplication.Instance.GetComponents.Count
        If nc > 0 Then
            ReDim Me.m_KijPR(nc - 1, nc - 1), Me.m_KijSRK(nc - 1, nc - 1)
            Dim i As Integer
            For i = 0 To nc - 1
                Me.m_KijPR(i, i) = 0
                Me.m_KijSRK(i, i) = 0
            Next
        End If
    End Sub

    ''' <summary>
    ''' Works out one pair for both options. The rule table runs first, and then EstimateKij, if
    ''' enabled, may overwrite its value. Where EstimateKij assigns nothing, the table value (0 if
    ''' no rule matched) stays. Indices must be valid for the component list and the current
    ''' matrices.
    ''' </summary>
    Public Sub Estimate(ByVal i As Integer, ByVal j As Integer)
        Dim c As List(Of Component)
        c = FlarenetApplication.Instance.GetComponents()

        Dim Kij As Double

        Dim pp As Integer
        pp = 1
        ' The -32767 seed is replaced at once, because GetKijHardWired starts by setting its
        ' output to 0.
        Kij = -32767
        Dim bo As Boolean
        bo = GetKijHardWired(pp, c(i), c(j), Kij)
        If m_AutoEstimateBIP.Value Then
            EstimateKij(pp, c(i), c(j), Kij)
        End If
        ' Both mirror cells get the same value, which keeps the matrix symmetric; IsEmpty decides
        ' whether 0 is stored instead.
        m_KijPR(i, j) = If(Not Common.IsEmpty(Kij), Kij, 0)
        m_KijPR(j, i) = If(Not Common.IsEmpty(Kij), Kij, 0)

        pp = 2
        Kij = -32767
        bo = GetKijHardWired(pp, c(i), c(j), Kij)
        If m_AutoEstimateBIP.Value Then
            EstimateKij(pp, c(i), c(j), Kij)
        End If
        m_KijSRK(i, j) = If(Not Common.IsEmpty(Kij), Kij, 0)
        m_KijSRK(j, i) = If(Not Common.IsEmpty(Kij), Kij, 0)
    End Sub

    ''' <summary>
    ''' Same as Estimate, except EstimateKij always runs whatever the AutoEstimateBIP setting is.
    ''' </summary>
    Public Sub EstimateForHCButton(ByVal i As Integer, ByVal j As Integer)
        Dim c As List(Of Component)
        c = FlarenetApplication.Instance.GetComponents

        Dim Kij As Double

        Dim pp As Integer
        pp = 1
        Kij = -32767
        Dim bo As Boolean
        bo = GetKijHardWired(pp, c(i), c(j), Kij)
        EstimateKij(pp, c(i), c(j), Kij)
        m_KijPR(i, j) = If(Not Common.IsEmpty(Kij), Kij, 0)
        m_KijPR(j, i) = If(Not Common.IsEmpty(Kij), Kij, 0)

        pp = 2
        Kij = -32767
        bo = GetKijHardWired(pp, c(i), c(j), Kij)
        EstimateKij(pp, c(i), c(j), Kij)
        m_KijSRK(i, j) = If(Not Common.IsEmpty(Kij), Kij, 0)
        m_KijSRK(j, i) = If(Not Common.IsEmpty(Kij), Kij, 0)
    End Sub

    ''' <summary>
    ''' Visits the lower triangle only; ZeroHC clears both mirror cells of each pair.
    ''' </summary>
    Public Sub ZeroHCKIJs()
        Dim nc As Integer
        nc = FlarenetApplication.Instance.GetComponents.Count
        ReDim Preserve Me.m_KijPR(nc - 1, nc - 1), Me.m_KijSRK(nc - 1, nc - 1)
        Dim i, j As Integer
        For i = 0 To nc - 1
            For j = 0 To i - 1
                ZeroHC(i, j)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Clears the pair in both matrices only when both components are of HC type; every other pair
    ''' keeps its value.
    ''' </summary>
    Public Sub ZeroHC(ByVal i As Integer, ByVal j As Integer)
        Dim c As List(Of Component)
        c = FlarenetApplication.Instance.GetComponents

        If c(i).Type = Common.en_FluidType.HC And c(j).Type = Common.en_FluidType.HC Then
            m_KijPR(i, j) = 0
            m_KijPR(j, i) = 0
            m_KijSRK(i, j) = 0
            m_KijSRK(j, i) = 0
        End If
    End Sub


    ''' <summary>
    ''' Grows both matrices by one row and one column for a component just added at the end of the
    ''' list. The matrices must still be (nc-1)×(nc-1) on entry, or it throws. Example: with nc = 4,
    ''' the old 3×3 values are copied to indices 0..2, then row and column 3 are filled for i =
    ''' 0..3, including the new diagonal cell.
    ''' </summary>
    Public Sub AppendKIJs()
        Dim c As List(Of Component)
        c = FlarenetApplication.Instance.GetComponents
        Dim nc As Integer
        nc = c.Count
        Dim Kij As Double
        Dim copyKijPR(nc - 1, nc - 1) As Double
        Dim copyKijSRK(nc - 1, nc - 1) As Double
        ' The size check is skipped when nc is 1.
        If nc > 1 Then
            If Me.m_KijPR.GetLength(0) <> nc - 1 Then
                Throw New Exception("Wrong Kij Size")
            End If
            If Me.m_KijSRK.GetLength(0) <> nc - 1 Then
                Throw New Exception("Wrong Kij Size")
            End If
        End If
        Dim i, j As Integer
        For i = 0 To nc - 2
            For j = 0 To nc - 2
                copyKijPR(i, j) = m_KijPR(i, j)
                copyKijSRK(i, j) = m_KijSRK(i, j)
            Next
        Next
        ' The reallocation clears all cells, which is why the old values were staged in the copies
        ' first.
        ReDim Me.m_KijPR(nc - 1, nc - 1), Me.m_KijSRK(nc - 1, nc - 1)

        For i = 0 To nc - 2
            For j = 0 To nc - 2
                Me.m_KijPR(i, j) = copyKijPR(i, j)
                Me.m_KijSRK(i, j) = copyKijSRK(i, j)
            Next
        Next
        For i = 0 To nc - 1
            Kij = -32767
            Dim bo As Boolean
            Dim pp As Integer
            pp = 1
            ' Unlike Estimate, this is either/or: with auto-estimation on, the rule table is not
            ' consulted. The -32767 seed then survives whenever EstimateKij assigns nothing.
            If m_AutoEstimateBIP.Value Then
                EstimateKij(pp, c(i), c(nc - 1), Kij)
            Else
                bo = GetKijHardWired(pp, c(i), c(nc - 1), Kij)
            End If

            m_KijPR(i, nc - 1) = If(Not Common.IsEmpty(Kij), Kij, 0)
            m_KijPR(nc - 1, i) = If(Not Common.IsEmpty(Kij), Kij, 0)

            Kij = -32767
            pp = 2
            If m_AutoEstimateBIP.Value Then
                EstimateKij(pp, c(i), c(nc - 1), Kij)
            Else
                bo = GetKijHardWired(pp, c(i), c(nc - 1), Kij)
            End If

            m_KijSRK(i, nc - 1) = If(Not Common.IsEmpty(Kij), Kij, 0)
            m_KijSRK(nc - 1, i) = If(Not Common.IsEmpty(Kij), Kij, 0)
        Next
    End Sub

    ''' <summary>
    ''' Removes row and column idx from both matrices. The size check needs the matrices to still be
    ''' nc×nc with nc read from the list, so this must run while the removed component is still
    ''' counted. Cells past idx shift down one place. Example: nc = 4, idx = 1: old (3,2) goes to
    ''' (2,1), (0,3) to (0,2), (2,0) to (1,0).
    ''' </summary>
    Public Sub DeleteKIJs(ByVal idx As Integer)
        Dim nc As Integer
        nc = FlarenetApplication.Instance.GetComponents.Count

        Dim CopyKijPR(nc - 2, nc - 2) As Double, copyKijSRK(nc - 2, nc - 2) As Double
        Dim i, j As Integer
        If Me.m_KijPR.GetLength(0) <> nc Then Throw New Exception("Wrong Kij Size")
        If Me.m_KijSRK.GetLength(0) <> nc Then Throw New Exception("Wrong Kij Size")

        ' With idx not below nc, nothing is copied and both matrices come back as all-zero
        ' (nc-1)×(nc-1).
        If idx < nc Then
            For i = 0 To nc - 1
                If i > idx Then
                    For j = 0 To nc - 1
                        If j > idx Then
                            CopyKijPR(i - 1, j - 1) = Me.m_KijPR(i, j)
                            copyKijSRK(i - 1, j - 1) = Me.m_KijSRK(i, j)
                        ElseIf j < idx Then
                            CopyKijPR(i - 1, j) = Me.m_KijPR(i, j)
                            copyKijSRK(i - 1, j) = Me.m_KijSRK(i, j)
                        End If
                    Next
                ElseIf i < idx Then
                    For j = 0 To nc - 1
                        If j > idx Then
                            CopyKijPR(i, j - 1) = Me.m_KijPR(i, j)
                            copyKijSRK(i, j - 1) = Me.m_KijSRK(i, j)
                        ElseIf j < idx Then
                            CopyKijPR(i, j) = Me.m_KijPR(i, j)
                            copyKijSRK(i, j) = Me.m_KijSRK(i, j)
                        End If
                    Next
                End If
            Next
        End If

        ReDim Me.m_KijPR(nc - 2, nc - 2), Me.m_KijSRK(nc - 2, nc - 2)

        For i = 0 To nc - 2
            For j = 0 To nc - 2
                Me.m_KijPR(i, j) = CopyKijPR(i, j)
                Me.m_KijSRK(i, j) = copyKijSRK(i, j)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Default property that returns the stored array itself, not a copy, so writes through it (as
    ''' in SetXMLData) change this object's matrices. Any other VLE option yields Nothing.
    ''' </summary>
    Default Public ReadOnly Property getKij(ByVal VLE As Solver.en_OptionsVLE) As Double(,)
        Get
            Select Case VLE
                Case Solver.en_OptionsVLE.PengRobinson
                    Return Me.m_KijPR
                Case Solver.en_OptionsVLE.SoaveRedlichKwong
                    Return Me.m_KijSRK
            End Select
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Correlation from one component's ID plus the other component's density and boiling point.
    ''' Example: bp = 300, liqden = 700 gives t = 540, k = 204120, api ≈ 70.64; for the final branch
    ''' the result is 0.059 + 0.00919 − 0.00386 − 0.00865 ≈ 0.0557. IDs 361 and 54 use their own
    ''' coefficient sets.
    ''' </summary>
    Public Function skij(ByVal id As Integer, ByVal liqden As Double, ByVal bp As Double) As Double
        Dim t, api, k As Double
        t = bp * 1.8
        k = t * t * liqden / 1000
        api = 141500 / liqden - 131.5
        If id = 361 Then
            Return 0.021 + 0.000000106 * k - 0.000000000000105 * k * k
        ElseIf id = 54 Then
            Return 0.0883 - 0.0000000206 * k - 0.00000000000004 * k * k + 2.252 / (1 + api * api)
        Else
            Return 0.059 + 0.000000045 * k - 0.0000000000000927 * k * k - 43.18 / (1 + api * api)
        End If
    End Function

    ''' <summary>
    ''' Rule table checked in both orders of the pair, starting from 0. The rules are not exclusive,
    ''' and the last match wins. For example, a pair of ID 53 and an HC-type component with ID 1
    ''' first gets 0.101 at the HC rule, and the later ID-1 rule replaces it with 0.1. Reordering
    ''' these blocks changes results. pp is not read, so both options get the same table value; the
    ''' result is always True.
    ''' </summary>
    Private Function GetKijHardWired(ByVal pp As Integer, ByVal c1 As Component, ByVal c2 As Component, ByRef val As Double) As Boolean
        Dim c1Id, c2Id As Integer
        Dim c1T, c2T As Common.en_FluidType

        val = 0
        c1Id = c1.UniqueID
        c2Id = c2.UniqueID
        c1T = c1.Type
        c2T = c2.Type

        If c1Id = 61 AndAlso c2T = Common.en_FluidType.HC OrElse c2Id = 61 AndAlso c1T = Common.en_FluidType.HC Then
            ' Any pair where either ID is 2 or lower gets 0.5, otherwise 0.48.
            If c1Id <= 2 OrElse c2Id <= 2 Then
                val = 0.5
            Else
                val = 0.48
            End If
        End If
        If c1Id = 758 AndAlso c2T = Common.en_FluidType.HC OrElse c2Id = 758 AndAlso c1T = Common.en_FluidType.HC Then
            val = 0.32
        End If
        If c1Id = 61 AndAlso c2Id = 53 OrElse c2Id = 61 AndAlso c1Id = 53 Then
            val = 0.0445
        End If
        If c1Id = 61 AndAlso c2Id = 59 OrElse c2Id = 61 AndAlso c1Id = 59 Then
            val = -0.4348
        End If
        If c1Id = 59 AndAlso c2Id = 53 OrElse c2Id = 59 AndAlso c1Id = 53 Then
            val = -0.02
        End If
        If c1Id = 53 AndAlso c2T = Common.en_FluidType.HC OrElse c2Id = 53 AndAlso c1T = Common.en_FluidType.HC Then
            val = 0.101
        End If
        If c1Id = 53 AndAlso c2Id = 1 OrElse c2Id = 53 AndAlso c1Id = 1 Then
            val = 0.1
        End If
        If c1Id = 53 AndAlso c2Id = 2 OrElse c2Id = 53 AndAlso c1Id = 2 Then
            val = 0.1298
        End If
        If c1Id = 53 AndAlso c2Id = 3 OrElse c2Id = 53 AndAlso c1Id = 3 Then
            val = 0.135
        End If
        If c1Id = 53 AndAlso c2Id = 4 OrElse c2Id = 53 AndAlso c1Id = 4 Then
            val = 0.1298
        End If
        If c1Id = 53 AndAlso c2Id = 5 OrElse c2Id = 53 AndAlso c1Id = 5 Then
            val = 0.1298
        End If
        If c1Id = 53 AndAlso c2Id = 6 OrElse c2Id = 53 AndAlso c1Id = 6 Then
            val = 0.125
        End If
        If c1Id = 53 AndAlso c2Id = 7 OrElse c2Id = 53 AndAlso c1Id = 7 Then
            val = 0.125
        End If
        If c1Id = 53 AndAlso c2Id = 8 OrElse c2Id = 53 AndAlso c1Id = 8 Then
            val = 0.125
        End If
        If c1Id = 54 AndAlso c2Id = 1 OrElse c2Id = 54 AndAlso c1Id = 1 Then
            val = 0.085
        End If
        If c1Id = 54 AndAlso c2T = Common.en_FluidType.HC OrElse c2Id = 54 AndAlso c1T = Common.en_FluidType.HC Then
            val = 0.08
        End If
        If c1Id = 54 AndAlso c2Id = 53 OrElse c2Id = 54 AndAlso c1Id = 53 Then
            val = 0.1
        End If
        If c1Id = 54 AndAlso c2Id = 61 OrElse c2Id = 54 AndAlso c1Id = 61 Then
            val = 0.0819
        End If
        If c1Id = 54 AndAlso c2Id = 59 OrElse c2Id = 54 AndAlso c1Id = 59 Then
            val = 0.1676
        End If
        If c1Id = 59 AndAlso c2T = Common.en_FluidType.HC OrElse c2Id = 59 AndAlso c1T = Common.en_FluidType.HC Then
            val = 0.1
        End If
        If c1Id = 59 AndAlso c2Id = 1 OrElse c2Id = 59 AndAlso c1Id = 1 Then
            val = 0.036
        End If
        If c1Id = 59 AndAlso c2Id = 2 OrElse c2Id = 59 AndAlso c1Id = 2 Then
            val = 0.05
        End If
        If c1Id = 59 AndAlso c2Id = 3 OrElse c2Id = 59 AndAlso c1Id = 3 Then
            val = 0.08
        End If
        If c1Id = 59 AndAlso c2Id = 4 OrElse c2Id = 59 AndAlso c1Id = 4 Then
            val = 0.09
        End If
        If c1Id = 59 AndAlso c2Id = 5 OrElse c2Id = 59 AndAlso c1Id = 5 Then
            val = 0.095
        End If
        Return True
    End Function

#Region "estimate kij"

    ''' <summary>
    ''' Returns the estimate through kij and checks cases in a fixed order: same ID gives 0, then HC
    ''' with ID 61, then HC with the IDs handled by skij, then HC with HC, then fixed pairs. Pairs
    ''' outside all cases leave kij as passed in. The return value is always -1.
    ''' </summary>
    Private Function EstimateKij(ByVal prpack As Integer, ByVal c1 As Component, ByVal c2 As Component, ByRef kij As Double) As Integer
        If (c1.UniqueID <> c2.UniqueID) Then
            If (((c1.Type = Common.en_FluidType.HC) AndAlso (c2.UniqueID = 61)) OrElse ((c2.Type = Common.en_FluidType.HC) AndAlso (c1.UniqueID = 61))) Then
                ' Unlike the rule table, only IDs exactly 1 or 2 get 0.5 here.
                If ((c1.UniqueID = 1) OrElse (c2.UniqueID = 1) OrElse (c1.UniqueID = 2) OrElse (c2.UniqueID = 2)) Then
                    kij = 0.5
                Else
                    kij = 0.48
                End If
            ElseIf (((c1.Type = Common.en_FluidType.HC) AndAlso (c2.UniqueID = 54)) OrElse ((c2.Type = Common.en_FluidType.HC) AndAlso (c1.UniqueID = 54)) OrElse ((c1.Type = Common.en_FluidType.HC) AndAlso (c2.UniqueID = 735)) OrElse ((c2.Type = Common.en_FluidType.HC) AndAlso (c1.UniqueID = 735)) OrElse ((c1.Type = Common.en_FluidType.HC) AndAlso (c2.UniqueID = 736)) OrElse ((c2.Type = Common.en_FluidType.HC) AndAlso (c1.UniqueID = 736)) OrElse ((c1.Type = Common.en_FluidType.HC) AndAlso (c2.UniqueID = 761)) OrElse ((c2.Type = Common.en_FluidType.HC) AndAlso (c1.UniqueID = 761))) Then
                'the method below is based on the boiling point and density of fluids: the other
                'component's ID with the hydrocarbon's density and boiling point
                If c1.Type = Common.en_FluidType.HC AndAlso c2.Type <> Common.en_FluidType.HC Then
                    kij = skij(CInt(c2.UniqueID), c1.StdDensity.InternalValue, c1.NBP.InternalValue)
                Else
                    kij = skij(CInt(c1.UniqueID), c2.StdDensity.InternalValue, c2.NBP.InternalValue)
                End If
            ElseIf (((c1.Type = Common.en_FluidType.HC) AndAlso (c2.Type = Common.en_FluidType.HC))) Then
                'the method below is for HC pairs
                Dim num As Double = (2 * Math.Pow((c1.Vc.InternalValue * c2.Vc.InternalValue), 0.16667))
                Dim denom As Double = (Math.Pow(c1.Vc.InternalValue, 0.333) + Math.Pow(c2.Vc.InternalValue, 0.333))
                kij = (1 - (num / denom))
            Else
                ' The same pair takes 0.0445 for prpack 1 and 0.0392 for prpack 2; any other
                ' prpack falls through to the later checks.
                If (((c1.UniqueID = 53) OrElse (c2.UniqueID = 53)) AndAlso ((c1.UniqueID = 61) OrElse (c2.UniqueID = 61))) Then
                    If ((prpack = 1)) Then
                        kij = 0.0445
                        Return -1
                    End If
                End If

                If (((c1.UniqueID = 53) OrElse (c2.UniqueID = 53)) AndAlso ((c1.UniqueID = 61) OrElse (c2.UniqueID = 61))) Then
                    If ((prpack = 2)) Then
                        kij = 0.0392
                        Return -1
                    End If
                End If

                If (((c1.UniqueID = 130) OrElse (c2.UniqueID = 130)) AndAlso ((c1.UniqueID = 61) OrElse (c2.UniqueID = 61))) Then
                    kij = -0.1
                    Return -1
                End If

                If (((c1.UniqueID = 131) OrElse (c2.UniqueID = 131)) AndAlso ((c1.UniqueID = 61) OrElse (c2.UniqueID = 61))) Then
                    kij = 0.25
                    Return -1
                End If

                If (((c1.UniqueID = 132) OrElse (c2.UniqueID = 132)) AndAlso ((c1.UniqueID = 61) OrElse (c2.UniqueID = 61))) Then
                    kij = -0.5531
                    Return -1
                End If

                ' No early return here; a prpack other than 1 or 2 leaves kij unchanged.
                If (((c1.UniqueID = 50) OrElse (c2.UniqueID = 50)) AndAlso ((c1.UniqueID = 61) OrElse (c2.UniqueID = 61))) Then
                    If ((prpack = 1)) Then
                        kij = -0.18
                    ElseIf ((prpack = 2)) Then
                        kij = -0.09
                    End If
                End If
            End If
        Else
            kij = 0
        End If
        Return -1
    End Function

#End Region


#Region "XML Support"

    ''' <summary>
    ''' Adds the five definition children for one pair record. The "e" layout tags them "1" to "5",
    ''' the values CreateBIPPropertyElement's "e" branch matches to emit Cell1 to Cell5. Layouts
    ''' other than "x" or "e" declare each child as a String. The root passed in is returned after
    ''' the additions.
    ''' </summary>
    Public Shared Function GetDefinitionXML(ByVal root As XElement, ByVal operation As String, ByVal operationValue As String, ByVal defType As String) As XElement
        Dim definition As String = String.Empty
        Dim parent As XElement = root
        If (defType.StartsWith("x")) Then
            parent.Add(XmlUtility.CreateChildXElement("PropPkg", operation, operationValue, ""))
            parent.Add(XmlUtility.CreateChildXElement("Comp1", operation, operationValue, ""))
            parent.Add(XmlUtility.CreateChildXElement("Comp2", operation, operationValue, ""))
            parent.Add(XmlUtility.CreateChildXElement("Kij12", operation, operationValue, ""))
            parent.Add(XmlUtility.CreateChildXElement("Kij21", operation, operationValue, ""))
        ElseIf (defType.StartsWith("e")) Then
            parent.Add(XmlUtility.CreateChildXElement("PropPkg", operation, operationValue, "1"))
            parent.Add(XmlUtility.CreateChildXElement("Comp1", operation, operationValue, "2"))
            parent.Add(XmlUtility.CreateChildXElement("Comp2", operation, operationValue, "3"))
            parent.Add(XmlUtility.CreateChildXElement("Kij12", operation, operationValue, "4"))
            parent.Add(XmlUtility.CreateChildXElement("Kij21", operation, operationValue, "5"))
        Else
            parent.Add(XmlUtility.CreateChildXElement("PropPkg", operation, operationValue, GetType(String), ""))
            parent.Add(XmlUtility.CreateChildXElement("Comp1", operation, operationValue, GetType(String), ""))
            parent.Add(XmlUtility.CreateChildXElement("Comp2", operation, operationValue, GetType(String), ""))
            parent.Add(XmlUtility.CreateChildXElement("Kij12", operation, operationValue, GetType(String), ""))
            parent.Add(XmlUtility.CreateChildXElement("Kij21", operation, operationValue, GetType(String), ""))
        End If
        Return parent
    End Function

    ''' <summary>
    ''' args must hold the option number (1 or 2), the row index, the column index and the component
    ''' name list, in that order. Any other option number leaves kij Nothing.
    ''' </summary>
    Public Overrides Function GetXMLData(root As XElement, defNode As XElement, defType As String, ParamArray args() As Object) As XElement
        MyBase.CreateParentDataElement(root, defNode, defType)
        Dim prpack As Integer = Integer.Parse(args(0))
        Dim nc As Integer = Integer.Parse(args(1))
        Dim count As Integer = Integer.Parse(args(2))
        Dim comps As List(Of String) = CType(args(3), List(Of String))
        Dim kij(,) As Double = Nothing
        If (prpack = 1) Then
            kij = Me.getKij(Solver.en_OptionsVLE.PengRobinson)
        ElseIf (prpack = 2) Then
            kij = Me.getKij(Solver.en_OptionsVLE.SoaveRedlichKwong)
        End If

        ' One element per definition child, in definition order; the check is made against
        ' defNode, so it yields the same answer for every child.
        For Each childNode As XElement In defNode.Elements
            'We need to check export behavior whether the property is an auxiliary object which could be composed of multiple properties
            If (Me.CanExport(defNode)) Then
                root.Add(CreateBIPPropertyElement(defType, childNode, prpack, nc, count, comps, kij))
            End If
        Next
        Return root
    End Function

    ''' <summary>
    ''' i is the option number, m the row and n the column. Kij12 reads kij(m, n) and Kij21 reads
    ''' kij(n, m); Comp1 and Comp2 are the names at m and n. Titles that match no case yield
    ''' Nothing.
    ''' </summary>
    Private Function CreateBIPPropertyElement(ByVal defType As String, defNode As XElement, i As Integer, m As Integer, n As Integer, ByVal comps As List(Of String), kij(,) As Double) As Object
        Dim elementTitle As String = XmlUtility.GetAttributeValue(defNode, Common.en_Attribute.Offset.ToString())
        Dim childElement As Object
        If (defType.StartsWith("x")) Then
            Select Case elementTitle
                Case "PropPkg"
                    childElement = XmlUtility.CreateChildDataElement(elementTitle, i.ToString())
                Case "Comp1"
                    childElement = XmlUtility.CreateChildDataElement(elementTitle, comps(m))
                Case "Comp2"
                    childElement = XmlUtility.CreateChildDataElement(elementTitle, comps(n))
                Case "Kij12"
                    childElement = XmlUtility.CreateChildDataElement(elementTitle, kij(m, n).ToString())
                Case "Kij21"
                    childElement = XmlUtility.CreateChildDataElement(elementTitle, kij(n, m).ToString())
                Case Else
                    childElement = Nothing
            End Select
        ElseIf (defType.StartsWith("e")) Then
            Select Case elementTitle
                Case "1"
                    childElement = XmlUtility.CreateChildDataElement("Cell" + elementTitle, i.ToString(), XmlUtility.GetAttributeValue(defNode, Common.en_Attribute.ObjectName.ToString()))
                Case "2"
                    childElement = XmlUtility.CreateChildDataElement("Cell" + elementTitle, comps(m), XmlUtility.GetAttributeValue(defNode, Common.en_Attribute.ObjectName.ToString()))
                Case "3"
                    childElement = XmlUtility.CreateChildDataElement("Cell" + elementTitle, comps(n), XmlUtility.GetAttributeValue(defNode, Common.en_Attribute.ObjectName.ToString()))
                Case "4"
                    childElement = XmlUtility.CreateChildDataElement("Cell" + elementTitle, kij(m, n).ToString(), XmlUtility.GetAttributeValue(defNode, Common.en_Attribute.ObjectName.ToString()))
                Case "5"
                    childElement = XmlUtility.CreateChildDataElement("Cell" + elementTitle, kij(n, m).ToString(), XmlUtility.GetAttributeValue(defNode, Common.en_Attribute.ObjectName.ToString()))
                Case Else
                    childElement = Nothing
            End Select
        Else
            Select Case elementTitle
                Case "PropPkg"
                    childElement = XmlUtility.CreateChildDataElement(elementTitle, i.ToString(), XmlUtility.GetAttributeValue(defNode, "Type"), XmlUtility.GetAttributeValue(defNode, "Length"))
                Case "Comp1"
                    childElement = XmlUtility.CreateChildDataElement(elementTitle, comps(m), XmlUtility.GetAttributeValue(defNode, "Type"), XmlUtility.GetAttributeValue(defNode, "Length"))
                Case "Comp2"
                    childElement = XmlUtility.CreateChildDataElement(elementTitle, comps(n), XmlUtility.GetAttributeValue(defNode, "Type"), XmlUtility.GetAttributeValue(defNode, "Length"))
                Case "Kij12"
                    childElement = XmlUtility.CreateChildDataElement(elementTitle, kij(m, n).ToString(), XmlUtility.GetAttributeValue(defNode, "Type"), XmlUtility.GetAttributeValue(defNode, "Length"))
                Case "Kij21"
                    childElement = XmlUtility.CreateChildDataElement(elementTitle, kij(n, m).ToString(), XmlUtility.GetAttributeValue(defNode, "Type"), XmlUtility.GetAttributeValue(defNode, "Length"))
                Case Else
                    childElement = Nothing
            End Select
        End If
        Return childElement
    End Function

    ''' <summary>
    ''' Writes into the current case's matrices, not necessarily this object's. Children are read in
    ''' definition order, so PropPkg, Comp1 and Comp2 must come before Kij12 and Kij21, or the
    ''' matrix is still Nothing or the indices are stale.
    ''' </summary>
    Public Overrides Sub SetXMLData(dataNode As XElement, defNode As XElement, defType As String, ParamArray args() As Object)
        Dim comps As List(Of String) = CType(args(0), List(Of String))
        Dim kij(,) As Double = Nothing

        Dim comp1 As Integer
        Dim comp2 As Integer
        For Each childNode As XElement In defNode.Elements
            'We need to check import behavior whether the property is an auxiliary object which could be composed of multiple properties
            If (Me.CanImport(defNode)) Then
                Dim currentVal As String = XmlUtility.RetrieveValueFromDataNode(childNode, dataNode, defType, "")
                Select Case childNode.Name.ToString()
                    Case "PropPkg"
                        If (String.Compare(currentVal, "1") = 0) Then
                            kij = FlarenetApplication.Instance.CurrentCase.GetBIP.getKij(Solver.en_OptionsVLE.PengRobinson)
                        ElseIf (String.Compare(currentVal, "2") = 0) Then
                            kij = FlarenetApplication.Instance.CurrentCase.GetBIP.getKij(Solver.en_OptionsVLE.SoaveRedlichKwong)
                        End If
                        Continue For
                    Case "Comp1"
                        ' IndexOf returns -1 for a name not in the list, which then becomes the
                        ' matrix index used below.
                        comp1 = comps.IndexOf(currentVal)
                        Continue For
                    Case "Comp2"
                        comp2 = comps.IndexOf(currentVal)
                        Continue For
                    Case "Kij12"
                        ' CDbl converts using the current culture's number format.
                        kij(comp1, comp2) = CDbl(currentVal)
                        Continue For
                    Case "Kij21"
                        kij(comp2, comp1) = CDbl(currentVal)
                        Continue For
                End Select
            End If
        Next
    End Sub
#End Region

End Class
