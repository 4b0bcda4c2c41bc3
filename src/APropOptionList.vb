''' <summary>
''' Holds the property method display names offered for one industry type.
''' </summary>
Public Class OptionMapEntry

    Private m_TypeName As String
    Private m_Number As Integer
    Private m_Options() As String

    ''' <summary>
    ''' entryNumber sets the array's upper bound, not its length. ReDim gives indexes 0 to
    ''' entryNumber, so "OIL-GAS" with 6 has seven slots, six filled and the last left Nothing.
    ''' </summary>
    Public Sub New(ByVal typeName As String, ByVal entryNumber As Integer)
        m_TypeName = typeName
        m_Number = entryNumber
        Dim size As Integer = entryNumber
        ' entryNumber must be at least the highest index the matching Case writes. GASPROC writes
        ' up to 15, so any value below 15 throws IndexOutOfRangeException.
        ReDim m_Options(size)

        ' These names are matched by plain string equality against the display names in
        ' APropOptionList, so spellings such as "Steam-Table" and "HYSYS Peng Robinson" must agree
        ' exactly.
        Select Case typeName

            Case "OIL-GAS"
                m_Options(0) = "PR-BM"
                m_Options(1) = "RKS-BM"
                m_Options(2) = "PC-SAFT"
                m_Options(3) = "HYSYS Peng Robinson"
                m_Options(4) = "HYSYS SRK"
                m_Options(5) = "HYSYS Glycol Pkg"

            Case "REFINERY"
                m_Options(0) = "BK10"
                m_Options(1) = "Chao Seader"
                m_Options(2) = "Grayson"
                m_Options(3) = "Peng-Robinson"
                m_Options(4) = "RK-Soave"

            Case "GASPROC"
                m_Options(0) = "GERG2008"
                m_Options(1) = "PR-BM"
                m_Options(2) = "RKS-BM"
                m_Options(3) = "RKSWS"
                m_Options(4) = "PRMHV2"
                m_Options(5) = "RKSMHV2"
                m_Options(6) = "PSRK"
                m_Options(7) = "SR-Polar"
                m_Options(8) = "Electrolyte NRTL"
                m_Options(9) = "Peng-Robinson"
                m_Options(10) = "RK-Soave"
                m_Options(11) = "PC-SAFT"
                m_Options(12) = "RefProp"
                m_Options(13) = "HYSYS Peng Robinson"
                m_Options(14) = "HYSYS SRK"
                m_Options(15) = "HYSYS Glycol Pkg"

            Case "PETCHEM"
                m_Options(0) = "Chao Seader"
                m_Options(1) = "Grayson"
                m_Options(2) = "Peng-Robinson"
                m_Options(3) = "RK-Soave"
                m_Options(4) = "Wilson"
                m_Options(5) = "NRTL"
                m_Options(6) = "UNIQUAC"
                m_Options(7) = "RefProp"

            Case "CHEMICAL"
                m_Options(0) = "Wilson"
                m_Options(1) = "NRTL"
                m_Options(2) = "UNIQUAC"
                m_Options(3) = "Wilson-LR"
                m_Options(4) = "Wilson-GLR"
                m_Options(5) = "Wilson-HOC"
                m_Options(6) = "NRTL-HOC"
                m_Options(7) = "UNIQUAC-HOC"
                m_Options(8) = "Wilson-RK"
                m_Options(9) = "NRTL-RK"
                m_Options(10) = "UNIQUAC-RK"
                m_Options(11) = "Wilson-2"
                m_Options(12) = "NRTL-2"
                m_Options(13) = "UNIQUAC-2"
                m_Options(14) = "Peng-Robinson"
                m_Options(15) = "RK-Soave"
                m_Options(16) = "Wilson-HF"
                m_Options(17) = "Electrolyte NRTL"
                m_Options(18) = "ENRTL-HF"
                m_Options(19) = "UNIFAC"
                m_Options(20) = "UNIFAC-DMD"
                m_Options(21) = "UNIFAC-LBY"
                m_Options(22) = "PC-SAFT"
                m_Options(23) = "NRTL-SAC"
                m_Options(24) = "RefProp"

            Case "COALPROC"
                m_Options(0) = "Solids"
                m_Options(1) = "PR-BM"
                m_Options(2) = "RKS-BM"

            Case "POWER"
                m_Options(0) = "IAPWS-95"
                m_Options(1) = "PR-BM"
                m_Options(2) = "RKS-BM"
                m_Options(3) = "Steam NBS"
                m_Options(4) = "Steam-Table"

            Case "SYNFUEL"
                m_Options(0) = "PR-BM"
                m_Options(1) = "RKS-BM"
                m_Options(2) = "BWR-LS"

            Case "ENVIRON"
                m_Options(0) = "Wilson"
                m_Options(1) = "NRTL"
                m_Options(2) = "UNIQUAC"
                m_Options(3) = "PRWS"
                m_Options(4) = "RKSWS"
                m_Options(5) = "PRMHV2"
                m_Options(6) = "RKSMHV2"
                m_Options(7) = "PSRK"
                m_Options(8) = "SR-Polar"
                m_Options(9) = "Electrolyte NRTL"

            Case "WATER"
                m_Options(0) = "IAPWS-95"
                m_Options(1) = "Steam-Table"
                m_Options(2) = "Steam NBS"

            Case "METAL"
                m_Options(0) = "Solids"
                m_Options(1) = "Electrolyte NRTL"

            Case "HF-ACID"
                m_Options(0) = "ENRTL-HF"
                m_Options(1) = "Wilson-HF"

            Case "COMMON"
                m_Options(0) = "BK10"
                m_Options(1) = "Chao Seader"
                m_Options(2) = "Electrolyte NRTL"
                m_Options(3) = "IAPWS-95"
                m_Options(4) = "Ideal"
                m_Options(5) = "NRTL"
                m_Options(6) = "Peng-Robinson"
                m_Options(7) = "PSRK"
                m_Options(8) = "RefProp"
                m_Options(9) = "Solids"
                m_Options(10) = "SRK"
                m_Options(11) = "Steam NBS"
                m_Options(12) = "UNIFAC"
                m_Options(13) = "Wilson"
                m_Options(14) = "Wilson-GLR"
                m_Options(15) = "UNIQUAC"
                m_Options(16) = "PC-SAFT"
                m_Options(17) = "NRTL-SAC"

            Case "HYSYS"
                m_Options(0) = "HYSYS Peng Robinson"
                m_Options(1) = "HYSYS SRK"
                m_Options(2) = "HYSYS Glycol Pkg"

            ' "ALL" and any unlisted type name fall through here, leaving every slot Nothing.
            Case Else

        End Select
    End Sub

End Class

Public Class APropOptionList
    ' To provide a list of valid options for APROP specification items
    ' Some of the option strings differ from those used by the APROP DLL
    ' Used in user interface and report generator error messages
    Private m_Types(16) As HOption
    ''' <summary>
    ''' The first argument of each entry does not follow its array position. Lookups below index by
    ''' array position, so reordering this list changes what an index returns.
    ''' </summary>
    Private m_Options(75) As HOption
    Private m_FreeWaterOptions(5) As HOption

    ''' <summary>
    ''' Uses the same slot numbers as m_Types, so a type index also selects its map entry.
    ''' </summary>
    Private m_OptionMap(16) As OptionMapEntry

    ' Constructor
    Public Sub New()
        ' The lists are rebuilt for every instance; none of these fields are Shared.
        Initialize()
    End Sub

    ' Initialize the allowed option lists
    Private Sub Initialize()
        ' Types
        m_Types(0) = New HOption(0, "ALL", "")
        ' The first argument equals the array position.
        m_Types(1) = New HOption(1, "OIL-GAS", "Oil and Gas")
        m_Types(2) = New HOption(2, "REFINERY", "Refinery")
        m_Types(3) = New HOption(3, "GASPROC", "Gas Processing")
        m_Types(4) = New HOption(4, "PETCHEM", "Petrochemicals")
        m_Types(5) = New HOption(5, "CHEMICAL", "Chemicals")
        m_Types(6) = New HOption(6, "COALPROC", "Coal Processing")
        m_Types(7) = New HOption(7, "POWER", "Power Generation")
        m_Types(8) = New HOption(8, "SYNFUEL", "Synthetic Fuel")
        m_Types(9) = New HOption(9, "ENVIRON", "Environmental")
        m_Types(10) = New HOption(10, "WATER", "Water and Steam")
        m_Types(11) = New HOption(11, "METAL", "Metallurgical")
        ' Slots 12 and 13 are never assigned and stay Nothing, so those indexes must not reach the
        ' lookups below.
        m_Types(14) = New HOption(14, "HF-ACID", "Hydrofluoric acid (HF)")
        m_Types(15) = New HOption(15, "COMMON", "Commonly used property methods")
        m_Types(16) = New HOption(16, "HYSYS", "HYSYS Thermo")

        ' Property Methods
        m_Options(0) = New HOption(22, "Amines", "AMINES")
        m_Options(1) = New HOption(23, "APISour", "APISOUR")
        m_Options(2) = New HOption(46, "B-Pitzer", "B-PITZER")
        m_Options(3) = New HOption(33, "BK10", "BK10")
        m_Options(4) = New HOption(50, "BWR-LS", "BWR-LS")
        m_Options(5) = New HOption(117, "BWRS", "BWRS")
        ' The display name and the engine string differ in places, e.g. "Chao Seader" against
        ' "CHAO-SEA", and "RKS-BM" against "RKS-BM_PPSTOPTN_P". GetOptionAlias converts between
        ' them.
        m_Options(6) = New HOption(1, "Chao Seader", "CHAO-SEA")
        m_Options(7) = New HOption(137, "COSMOSAC", "COSMOSAC")
        m_Options(8) = New HOption(39, "Electrolyte NRTL", "ELECNRTL")
        m_Options(9) = New HOption(40, "ENRTL-HF", "ENRTL-HF")
        m_Options(10) = New HOption(114, "ENRTL-HG", "ENRTL-HG")
        m_Options(11) = New HOption(127, "FACT", "FACT")
        m_Options(12) = New HOption(147, "GERG2008", "GERG2008")
        m_Options(13) = New HOption(2, "Grayson", "GRAYSON")
        m_Options(14) = New HOption(118, "Grayson2", "GRAYSON2")
        m_Options(15) = New HOption(139, "Hansen", "HANSEN")
        m_Options(16) = New HOption(148, "HYSYS Glycol Pkg", "HYSGLYCO")
        m_Options(17) = New HOption(149, "HYSYS Peng Robinson", "HYSPR")
        m_Options(18) = New HOption(151, "HYSYS SRK", "HYSSRK")
        m_Options(19) = New HOption(146, "IAPWS-95", "IAPWS-95")
        m_Options(20) = New HOption(0, "Ideal", "IDEAL")
        m_Options(21) = New HOption(5, "LK-PLOCK", "LK-PLOCK")
        m_Options(22) = New HOption(119, "MXBonnel", "MXBONNEL")
        m_Options(23) = New HOption(9, "NRTL", "NRTL")
        m_Options(24) = New HOption(10, "NRTL-2", "NRTL-2")
        m_Options(25) = New HOption(12, "NRTL-HOC", "NRTL-HOC")
        m_Options(26) = New HOption(25, "NRTL-NTH", "NRTL-NTH")
        m_Options(27) = New HOption(11, "NRTL-RK", "NRTL-RK")
        m_Options(28) = New HOption(144, "NRTL-SAC", "NRTL-SAC")
        m_Options(29) = New HOption(63, "OLI", "OLI")
        m_Options(30) = New HOption(141, "PC-SAFT", "PC-SAFT")
        m_Options(31) = New HOption(4, "Peng-Robinson", "PENG-ROB")
        m_Options(32) = New HOption(115, "PITZ-HG", "PITZ-HG")
        m_Options(33) = New HOption(45, "Pitzer", "PITZER")
        m_Options(34) = New HOption(47, "PR-BM", "PR-BM")
        m_Options(35) = New HOption(37, "PRMHV2", "PRMHV2")
        m_Options(36) = New HOption(38, "PRWS", "PRWS")
        m_Options(37) = New HOption(36, "PSRK", "PSRK")
        m_Options(38) = New HOption(143, "RefProp", "REFPROP")
        m_Options(39) = New HOption(44, "RK-Aspen", "RK-ASPEN")
        m_Options(40) = New HOption(3, "RK-Soave", "RK-SOAVE")
        m_Options(41) = New HOption(48, "RKS-BM", "RKS-BM_PPSTOPTN_P")
        m_Options(42) = New HOption(34, "RKSMHV2", "RKSMHV2")
        m_Options(43) = New HOption(35, "RKSWS", "RKSWS")
        m_Options(44) = New HOption(49, "Solids", "SOLIDS")
        m_Options(45) = New HOption(20, "SR-Polar", "SR-POLAR")
        m_Options(46) = New HOption(122, "SRK", "SRK")
        m_Options(47) = New HOption(135, "SRK-ML", "SRK-ML")
        m_Options(48) = New HOption(128, "SRK KD", "SRKKD")
        m_Options(49) = New HOption(21, "Steam-Table", "STEAM-TA")
        m_Options(50) = New HOption(43, "Steam NBS", "STEAMNBS")
        m_Options(51) = New HOption(123, "Steam NBS2", "STMNBS2")
        m_Options(52) = New HOption(41, "UNIFAC-DMD", "UNIF-DMD")
        m_Options(53) = New HOption(19, "UNIFAC-HOC", "UNIF-HOC")
        m_Options(54) = New HOption(42, "UNIFAC-LBY", "UNIF-LBY")
        m_Options(55) = New HOption(18, "UNIFAC-LL", "UNIF-LL")
        m_Options(56) = New HOption(17, "UNIFAC", "UNIFAC")
        m_Options(57) = New HOption(14, "UNIQUAC-2", "UNIQ-2")
        m_Options(58) = New HOption(16, "UNIQUAC-HOC", "UNIQ-HOC")
        m_Options(59) = New HOption(26, "UNIQUAC-NTH", "UNIQ-NTH")
        m_Options(60) = New HOption(15, "UNIQUAC-RK", "UNIQ-RK")
        m_Options(61) = New HOption(13, "UNIQUAC", "UNIQUAC")
        m_Options(62) = New HOption(32, "Van Laar-2", "VANL-2")
        m_Options(63) = New HOption(29, "Van Laar-HOC", "VANL-HOC")
        m_Options(64) = New HOption(30, "Van Laar-NTH", "VANL-NTH")
        m_Options(65) = New HOption(28, "Van Laar-RK", "VANL-RK")
        m_Options(66) = New HOption(27, "Van Laar", "VANLAAR")
        m_Options(67) = New HOption(31, "Wilson-2", "WILS-2")
        m_Options(68) = New HOption(62, "Wilson-GLR", "WILS-GLR")
        m_Options(69) = New HOption(51, "Wilson-HF", "WILS-HF")
        m_Options(70) = New HOption(8, "Wilson-HOC", "WILS-HOC")
        m_Options(71) = New HOption(61, "Wilson-LR", "WILS-LR")
        m_Options(72) = New HOption(24, "Wilson-NTH", "WILS-NTH")
        m_Options(73) = New HOption(7, "Wilson-RK", "WILS-RK")
        m_Options(74) = New HOption(116, "Wilson-VOL", "WILS-VOL")
        m_Options(75) = New HOption(6, "Wilson", "WILSON")

        ' Free-water options
        m_FreeWaterOptions(0) = New HOption(0, "IAPWS-95", "IAPWS-95_PPSTOPTN_P")
        ' The first argument matches the array position, as with the types.
        m_FreeWaterOptions(1) = New HOption(1, "IDEAL", "IDEAL_PPSTOPTN_P")
        m_FreeWaterOptions(2) = New HOption(2, "STEAM-TA", "STEAM-TA_PPSTOPTN_P")
        m_FreeWaterOptions(3) = New HOption(3, "STEAMNBS", "STEAMNBS_PPSTOPTN_P")
        m_FreeWaterOptions(4) = New HOption(4, "STMNBS2", "STMNBS2_PPSTOPTN_P")
        m_FreeWaterOptions(5) = New HOption(5, "SYSOP0", "SYSOP0_PPSTOPTN_P")

        'create the map of the types to the options
        m_OptionMap(0) = New OptionMapEntry("ALL", 0)
        ' Each count must be at least the highest index that OptionMapEntry writes for that type.
        ' CHEMICAL writes 0 to 24, so 25 leaves one spare slot. Slots 12 and 13 stay unset, as in
        ' m_Types.
        m_OptionMap(1) = New OptionMapEntry("OIL-GAS", 6)
        m_OptionMap(2) = New OptionMapEntry("REFINERY", 5)
        m_OptionMap(3) = New OptionMapEntry("GASPROC", 16)
        m_OptionMap(4) = New OptionMapEntry("PETCHEM", 8)
        m_OptionMap(5) = New OptionMapEntry("CHEMICAL", 25)
        m_OptionMap(6) = New OptionMapEntry("COALPROC", 3)
        m_OptionMap(7) = New OptionMapEntry("POWER", 5)
        m_OptionMap(8) = New OptionMapEntry("SYNFUEL", 3)
        m_OptionMap(9) = New OptionMapEntry("ENVIRON", 10)
        m_OptionMap(10) = New OptionMapEntry("WATER", 3)
        m_OptionMap(11) = New OptionMapEntry("METAL", 2)
        m_OptionMap(14) = New OptionMapEntry("HF-ACID", 2)
        m_OptionMap(15) = New OptionMapEntry("COMMON", 18)
        m_OptionMap(16) = New OptionMapEntry("HYSYS", 3)
    End Sub

    ' Get the name of the property option for a selected type. Only for general types.
    Public Function GetOptionTypeName( _
                ByVal typeIndex As Integer) _
                As String

        ' Accepts 1 to 15 only. 0 ("ALL"), 16 ("HYSYS") and anything out of range return an empty
        ' string. 12 and 13 pass this test, but their slots are Nothing.
        If typeIndex > 0 And typeIndex < 16 Then
            Return m_Types(typeIndex).Name
        Else
            Return ""
        End If

    End Function
    ' Get the name of the property option for a selected type. Only for general types.
    Public Function GetOptionName( _
                ByVal typeIndex As Integer, _
                ByVal optionIndex As Integer) _
                As String
        ' typeIndex only gates the lookup. The name comes from the full m_Options list by
        ' position, not from that type's map entry. Positions 0 to 75 pass, from "Amines" at 0
        ' to "Wilson" at 75.
        If (typeIndex > 0 And typeIndex < 16) _
                AndAlso (optionIndex >= 0 And optionIndex <= 75) Then

            Return m_Options(optionIndex).Name
        Else
            Return ""
        End If
    End Function

    ' Get the name of the property option for a selected type. Only for general types.
    Public Function GetFreeWaterOptionName( _
                ByVal optionIndex As Integer) _
                As String
        ' Positions 0 to 5 pass, from "IAPWS-95" at 0 to "SYSOP0" at 5.
        If optionIndex >= 0 And optionIndex <= 5 Then
            Return m_FreeWaterOptions(optionIndex).Name
        Else
            Return ""
        End If
    End Function

    ' get the equivalent of the convert or apropName that is passed as the propMethodName
    Public Function GetOptionAlias(ByVal propMethodName As String, ByVal isApropName As Boolean)
        ' This is a linear scan over all 76 entries, and the bound of 75 must follow the size of
        ' m_Options. The first match wins, and no match returns an empty string.
        Dim count As Integer = 0
        While (count <= 75)
            ' With isApropName False the input is a display name and the engine string is
            ' returned, e.g. "Chao Seader" gives "CHAO-SEA". With True the direction is reversed.
            If m_Options(count).Name = propMethodName And Not isApropName Then
                Return m_Options(count).Prompt
            End If

            If m_Options(count).Prompt = propMethodName And isApropName Then
                Return m_Options(count).Name
            End If
            count += 1
        End While

        Return ""
    End Function

End Class
