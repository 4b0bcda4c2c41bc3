' Shared helpers and enumerations for the hydraulic model. Unset doubles are marked with the
' sentinel Empty (-32767), and IsEmpty, IsRealNumber and CompareValue are built on that sentinel
' and on a fixed 1e-8 tolerance. Excel detection first calls Determine32or64OS, then either reads
' the 64-bit registry view natively through Utility.Get64BitRegistryKey or walks the registry with
' the managed API; VersionOfExcel probes COM ProgIDs instead. The enum helpers map member names to
' resource strings keyed "Enum_" plus the name, and parse enums from text, so member names act as
' external keys. CurrentNodeLocation and CurrentNodeName hold state shared by all callers in the
' application domain.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports AspenTech.Hydraulics.Framework
Imports System.ComponentModel
Imports System.Management
Imports System.Reflection
Imports FnetUtilities
Imports FnetResources.ResourceHelper
Imports Microsoft.Win32

Public Class Common


   ''' <summary>
   ''' Sentinel for an unset double. It is tested with IsEmpty, and DOUBLE_NOT_DEFINED and
   ''' NullDoubleValue below alias it, so changing it changes every one of them.
   ''' </summary>
   Public Const Empty As Double = -32767.0
   ''' <summary>
   ''' -255.0F is a Single literal; -255 converts to Double exactly, so the constant is exactly
   ''' -255.0.
   ''' </summary>
   Public Const AIV_Zero As Double = -255.0F '@ added 15 Feb 2010
   ''' <summary>
   ''' Two double values need it compare difference less than 1e-8
   ''' </summary>
   ''' <remarks></remarks>
   Public Const DoubleDiffTolerance As Double = 0.00000001

   ''' <summary>
   ''' Native entry in FnCalc32.dll; re is passed by reference so the native code can write results
   ''' back.
   ''' </summary>
   <DllImport("FnCalc32.dll", EntryPoint:="Mandhane")> _
   Public Shared Function Mandhane(ByVal Vp As Double, ByVal li As Double, ByRef re As Double) As Integer
   End Function

   ''' <summary>
   ''' Double.Epsilon is the smallest positive double, so the difference falls below it only when it
   ''' is zero; in practice this is an exact match against -32767.0, and -32766.9999 is not empty.
   ''' </summary>
   Public Shared Function IsEmpty(ByVal value As Double) As Boolean
      Return Math.Abs(value - Empty) < Double.Epsilon
   End Function

   ''' <summary>
   ''' A value counts as real only if it passes all three checks: NaN, either infinity and the Empty
   ''' sentinel all give False.
   ''' </summary>
   Public Shared Function IsRealNumber(ByVal value As Double) As Boolean
      If Double.IsNaN(value) Then Return False
      If Double.IsInfinity(value) Then Return False
      If Common.IsEmpty(value) Then Return False

      Return True
   End Function

   ''' <summary>
   ''' Uses an absolute tolerance, not a relative one: 1.0 and 1.000000005 give 0, while 1.0 and
   ''' 1.00000002 give -1 through Double.CompareTo. Around large magnitudes such as 1e9, only
   ''' exactly equal values return 0.
   ''' </summary>
   Public Shared Function CompareValue(ByVal a As Double, ByVal b As Double) As Integer
      If Math.Abs(a - b) < DoubleDiffTolerance Then
         Return 0
      End If

      Return a.CompareTo(b)
   End Function

   ''' <summary>
   ''' True when an Excel InstallRoot exists for the version string, for example "16.0". Any
   ''' exception, including a failed WMI query in Determine32or64OS, ends in False.
   ''' </summary>
   Public Shared Function IsInstallExcelByVersion(ByVal strVersion As String) As Boolean
      Try
         ' On a 64-bit processor, both the native key and the Wow6432Node key are read through the
         ' native registry call, so a 32-bit process can still see either install.
         If Determine32or64OS() = "64" Then
            Dim regeditKey As String = "HKEY_LOCAL_MACHINE"
            Dim subKey1 As String = "SOFTWARE\Microsoft\Office\" & strVersion & "\Excel\InstallRoot"
            Dim subKey2 As String = "SOFTWARE\Wow6432Node\Microsoft\Office\" & strVersion & "\Excel\InstallRoot"
            Dim keyName1 As String = "Path"

            Dim result1 As String
            Dim result2 As String
            result1 = Utility.Get64BitRegistryKey(regeditKey, subKey1, keyName1)
            result2 = Utility.Get64BitRegistryKey(regeditKey, subKey2, keyName1)
            ' Get64BitRegistryKey returns Nothing only when it throws. A failed query leaves its
            ' space-filled buffer, which trims to "", so the second test is the one that usually
            ' decides; either non-empty Path gives True.
            If IsNothing(result2) And IsNothing(result1) Then
               Return False
            Else
               If String.IsNullOrEmpty(result1) AndAlso String.IsNullOrEmpty(result2) Then
                  Return False
               Else
                  Return True
               End If
            End If
         Else
            ' Each OpenSubKey returns Nothing for a missing key, so a missing intermediate key
            ' makes the next call throw and the Catch returns False; only a missing InstallRoot
            ' itself reaches the False here.
            If Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("Microsoft").OpenSubKey("Office").OpenSubKey(strVersion).OpenSubKey("Excel").OpenSubKey("InstallRoot") Is Nothing Then
               Return False
            Else
               Return True
            End If
         End If
      Catch exception As Exception
         ' Registry access errors and null dereferences from the chain above all end here as "not
         ' installed".
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Returns the WMI AddressWidth of the processor as text, such as "64" or "32"; callers compare
   ''' it with "64". When the query yields no rows, the result stays Nothing.
   ''' </summary>
   Public Shared Function Determine32or64OS() As String
      Dim OSConnection As New ConnectionOptions
      Dim OSScope As New ManagementScope("\\localhost", OSConnection)
      Dim OSQuery As New ObjectQuery("select AddressWidth from Win32_Processor")
      Dim OSSearcher As New ManagementObjectSearcher(OSScope, OSQuery)
      Dim OSMOC As ManagementObjectCollection = OSSearcher.Get()
      Dim sOSVer As String = Nothing
      ' With several Win32_Processor rows, each one overwrites sOSVer, so the last row's width is
      ' returned.
      For Each mo As ManagementObject In OSMOC
         sOSVer = mo("AddressWidth").ToString()
      Next
      Return sOSVer
   End Function

   ''' <summary>
   ''' Backed by a Shared field, so one location is seen by all code in the application domain until
   ''' the next assignment.
   ''' </summary>
   Public Shared Property CurrentNodeLocation As System.Drawing.PointF
      Get
         Return Common.m_CurrentNodeLocation
      End Get
      Set(ByVal value As System.Drawing.PointF)
         Common.m_CurrentNodeLocation = value
      End Set
   End Property
   Private Shared m_CurrentNodeLocation As System.Drawing.PointF
   Public Shared Property CurrentNodeName As String
      Get
         Return Common.m_CurrentNodeName
      End Get
      Set(ByVal value As String)
         Common.m_CurrentNodeName = value
      End Set
   End Property
   Private Shared m_CurrentNodeName As String


   ''' <summary>
   ''' Native wrappers for reading the 64-bit registry view from any process bitness;
   ''' Get64BitRegistryKey calls them in a fixed order.
   ''' </summary>
   Public Class Utility
      ''' <summary>
      ''' Must be paired with Wow64RevertWow64FsRedirection on the same thread, passing back the
      ''' pointer it fills.
      ''' </summary>
      <DllImport("Kernel32.dll", EntryPoint:="Wow64DisableWow64FsRedirection", CharSet:=CharSet.Auto, SetLastError:=True)>
      Public Shared Function Wow64DisableWow64FsRedirection(ByRef intPtr As IntPtr) As Boolean
      End Function

      <DllImport("Kernel32.dll", EntryPoint:="Wow64RevertWow64FsRedirection", CharSet:=CharSet.Auto, SetLastError:=True)>
      Public Shared Function Wow64RevertWow64FsRedirection(ByVal intPtr As IntPtr) As Boolean
      End Function

      <DllImport("Advapi32.dll", EntryPoint:="RegOpenKeyEx", CharSet:=CharSet.Auto, SetLastError:=True)>
      Public Shared Function RegOpenKeyEx(ByVal regeditKey As UIntPtr, ByVal subKey As String, ByVal options As UInt32, ByVal samDesired As Int32, ByRef intResult As IntPtr) As UInteger
      End Function

      <DllImport("Advapi32.dll", EntryPoint:="RegDisableReflectionKey", CharSet:=CharSet.Auto, SetLastError:=True)>
      Public Shared Function RegDisableReflectionKey(ByVal intPtr As IntPtr) As Int64
      End Function

      <DllImport("Advapi32.dll", EntryPoint:="RegEnableReflectionKey", CharSet:=CharSet.Auto, SetLastError:=True)>
      Public Shared Function RegEnableReflectionKey(ByVal regintPtreditKey As IntPtr) As Int64
      End Function
      <DllImport("Advapi32.dll", EntryPoint:="RegQueryValueEx", CharSet:=CharSet.Auto, SetLastError:=True)>
      Private Shared Function RegQueryValueEx(
     ByVal regeditKey As IntPtr,
     ByVal subKey As String,
     ByVal reserved As Int32,
     ByRef lpType As UInt32,
     ByVal lpData As StringBuilder,
     ByRef lpcbData As UInt32) As Int32
      End Function

      ''' <summary>
      ''' &amp;H80000002 is the predefined Win32 handle for HKEY_LOCAL_MACHINE, so every lookup in
      ''' Get64BitRegistryKey starts from that hive.
      ''' </summary>
      Private Shared HKEY_LOCAL_MACHINE As UIntPtr = CType(&H80000002UI, UIntPtr)
      ''' <summary>
      ''' Reads the string value keyName under HKEY_LOCAL_MACHINE\subKeyName in the 64-bit view. The
      ''' result is trimmed, so a missing key or value yields "" rather than Nothing; Nothing comes
      ''' back only if an exception is thrown.
      ''' </summary>
      Public Shared Function Get64BitRegistryKey(ByVal parentKeyName As String,
                                          ByVal subKeyName As String, ByVal keyName As String) As String
         Dim KEY_READ As Int32 = &H1
         Dim KEY_WOW64_64KEY As Int32 = &H100
         ' &H1 Or &H100 gives &H101; the &H100 bit asks the registry for the 64-bit view even from
         ' a 32-bit process.
         Dim entireKey As Int32 = KEY_READ Or KEY_WOW64_64KEY
         Dim value As String
         Try
            Dim regeditKey As UIntPtr = HKEY_LOCAL_MACHINE
            Dim result As IntPtr = IntPtr.Zero

            ' The buffer starts as 1024 spaces; when RegQueryValueEx writes nothing, Trim below
            ' turns it into an empty string.
            Dim regValue As New System.Text.StringBuilder("".PadLeft(1024))
            Dim regValueSize As UInt32 = CType(1024, UInt32)

            Dim type As UInt32 = 0
            Dim ptr As IntPtr

            ' The key is opened, queried and released only when redirection could be disabled;
            ' otherwise the buffer stays blank. The return codes of the registry calls are not
            ' checked.
            If Wow64DisableWow64FsRedirection(ptr) Then
               RegOpenKeyEx(regeditKey, subKeyName, 0, entireKey, result)
               RegDisableReflectionKey(result)
               RegQueryValueEx(result, keyName, 0, type, regValue, regValueSize)
               RegEnableReflectionKey(result)
            End If
            ' Runs whether or not the disable succeeded, restoring the thread's file system
            ' redirection.
            Wow64RevertWow64FsRedirection(ptr)
            value = regValue.ToString().Trim()
         Catch ex As System.Exception
            value = Nothing
         End Try

         Return value
      End Function
   End Class

   ''' <summary>
   ''' Probes registered COM ProgIDs from the newest listed version down, so when several are
   ''' installed the newest wins. It returns 0 when none is registered, and it does not read the
   ''' registry keys used by IsInstallExcelByVersion.
   ''' </summary>
   Public Shared Function VersionOfExcel() As Integer
      If Type.GetTypeFromProgID("Excel.Application.16") IsNot Nothing Then
         Return 2016
      ElseIf Type.GetTypeFromProgID("Excel.Application.15") IsNot Nothing Then
         Return 2013
      ElseIf Type.GetTypeFromProgID("Excel.Application.14") IsNot Nothing Then
         Return 2010
      ElseIf Type.GetTypeFromProgID("Excel.Application.12") IsNot Nothing Then
         Return 2007
      ElseIf Type.GetTypeFromProgID("Excel.Application.11") IsNot Nothing Then
         Return 2003
      Else
         Return 0
      End If
   End Function

   ''' <summary>
   ''' Returns the first FlarenetTempExcel&lt;n&gt;&lt;extension&gt; path in the user temp folder
   ''' that does not exist yet, trying n from 1 to 4999. It returns String.Empty when all of them
   ''' exist. The file itself is not created here.
   ''' </summary>
   Public Shared Function GetTempFileName(ByVal extension As String) As System.String
      Dim i As Integer = 1       ' Set up counter variable.
      Do While i <= 4999
         Dim temp_file_path As String = Path.GetTempPath + "FlarenetTempExcel" + i.ToString + extension

         If Not File.Exists(temp_file_path) Then
            GetTempFileName = temp_file_path
            Exit Function
         End If

         i = i + 1
      Loop
      GetTempFileName = String.Empty
   End Function

   ''' <summary>
   ''' Area of a circle from its diameter: d = 2 gives π·4/4 = π.
   ''' </summary>
   Public Shared Function Area(ByVal d As Double) As Double
      Return Math.PI * Math.Pow(d, 2.0#) / 4.0#
   End Function
   ''' <summary>
   ''' Adds the kinetic term u²/2 to the vapour-phase enthalpy, where u is mass flow divided by
   ''' vapour density and then by area. For example, mass flow 10, density 5 and area 0.5 give u =
   ''' 4, which adds 8. A zero density or area gives infinity.
   ''' </summary>
   Public Shared Function StagEnth(ByRef hyStrm As HydraulicFlowStream, ByVal area As Double) As Double
      Dim lstot As Double = hyStrm.GetPhaseByID(HydraLib.PhaseID.V).Enthalpy.Value
      Dim rhotot As Double = hyStrm.MassFlowrate.Value / hyStrm.GetPhaseByID(HydraLib.PhaseID.V).Density.Value
      Dim utot As Double = rhotot / area
      Return lstot + 0.5 * Math.Pow(utot, 2.0#)
   End Function


   ''' <summary>
   ''' False maps to 0 and True maps to 1, matching the numeric form the other VB6 helpers read
   ''' back.
   ''' </summary>
   Public Shared Function VB6BoolToInt(ByRef val As Boolean) As Int16 'changed from Integer to Int16 because of error in .net
      Return If(val = False, 0, 1)
   End Function
   ''' <summary>
   ''' Any non-zero value, including -1, reads as True.
   ''' </summary>
   Public Shared Function VB6IntToBool(ByVal val As Int16) As Boolean
      Return IIf(val = 0, False, True)
   End Function
   ''' <summary>
   ''' Only the exact, case-sensitive strings "0" and "False" give False, so "false", "" and "no"
   ''' all give True; a null string throws.
   ''' </summary>
   Public Shared Function VB6StringToBool(ByVal val As String) As Boolean
      Return IIf(val.Equals("0") OrElse val.Equals("False"), False, True)
   End Function

   ''' <summary>
   ''' For a non-enum, the value is returned through late-bound conversion to String. For an enum,
   ''' the resource "Enum_&lt;name&gt;" is used when it is non-empty, and otherwise the bare member
   ''' name.
   ''' </summary>
   Public Shared Function EnumToString(ByVal enumValue As Object) As String
      If (Not enumValue.GetType.IsEnum) Then
         Return enumValue
      Else
         ' For aliased values such as en_SolverOption.Hydra and HYSYS (both 0), GetName returns
         ' one of the names, so the resource key depends on which one it returns.
         Dim strValue As String = System.Enum.GetName(enumValue.GetType, enumValue)
         Dim strTemp As String = FnetResources.ResourceHelper.GetString("Enum_" & strValue)

         If Not String.IsNullOrEmpty(strTemp) Then
            Return strTemp
         End If

         Return strValue
      End If
   End Function

   ''' <summary>
   ''' Tries an exact match first and then a name-prefix match. It returns True and sets result on
   ''' success; on failure, or when TEnum is not an enum, it returns False and leaves result
   ''' unchanged.
   ''' </summary>
   Public Shared Function ConvertStringToEnum(Of TEnum)(ByVal strvalue As String, ByRef result As TEnum) As Boolean
      Dim validBool As Boolean = False

      If (GetType(TEnum).IsEnum) Then
         Dim index As Object = strvalue.Trim()
         Dim intIndex As Integer
         ' Numeric text is turned into the enum's underlying type so that IsDefined checks it as
         ' an underlying value rather than as a name.
         If Integer.TryParse(index, intIndex) Then
            index = Convert.ChangeType(intIndex, System.Enum.GetUnderlyingType(GetType(TEnum)))
         End If

         ' For name text, IsDefined is case-sensitive even though Parse ignores case, so "yes"
         ' fails here for en_YesNo and falls through to the prefix search, which is also
         ' case-sensitive.
         If System.Enum.IsDefined(GetType(TEnum), index) Then
            result = CType(System.Enum.Parse(GetType(TEnum), index, True), TEnum)
            validBool = True
         Else
            ' Walks the values in ascending order and takes the first whose name starts with the
            ' text. For en_HorizontalPressureMethod, "Be" matches BeggsAndBrill (2) before Beggs
            ' (11). Empty input matches the first value, because IndexOf("") is 0, and an
            ' undefined number such as "7" for en_YesNo matches nothing.
            For Each values In System.Enum.GetValues(GetType(TEnum))
               If CType(values, TEnum).ToString.IndexOf(strvalue.Trim) = 0 Then
                  result = values
                  validBool = True
                  Exit For
               End If
            Next
         End If
      End If

      Return validBool
   End Function


   ''' <summary>
   ''' Description and value pair produced by GetEnumItems for binding in editors.
   ''' </summary>
   Public Class EnumItem
      Public Property Description As String
      Public Property Value As Object
   End Class

   ''' <summary>
   ''' Takes two inputs that may hold the Empty sentinel and returns a code, with the holdup value
   ''' in Slug. It returns 0 when both inputs are empty or out of range, 1 when one input is zero or
   ''' empty, and otherwise 2 to 7 (or 0) from the largest native root.
   ''' </summary>
   Public Shared Function MandhaneFlowMap(ByVal Vapour As Double, ByVal Liquid As Double, ByRef Slug As Double) As Long
      ' *--------------------------------------------------------------------------------*
      '                                                                Date Written: 3/4/03
      '  Name: MandhaneFlowMap                     Source Language:              Visual Basic 6
      '                              Version:                                                      1.3
      '
      '  Abstract: Evaluates Liquid Fraction from Mandhane Flow Map (figures 2-9A and 2-9B of Crane TP-410)
      '
      '  Input Parameters:
      '
      '  Return Values:
      '
      '  Input/Output Parameters:
      '
      '  Error Conditions: The following error is only possible if the programmer passes in an
      '                    invalid parameter. ie. not initialized or valid value loaded.
      '     434 - VB 6 RPC server error
      '
      ' *---------------------------------------------------------------------------------*
      Dim Vp As Double
      Dim li As Double
      Dim re(0 To 5) As Double
      Dim xx As Long, yy As Long, i As Integer
      Dim tempSlug As Double
      Dim inchtoft As Double = 0.3048
      Dim tempRe As Double

      ' Both empty is tested first, so the single-empty branches below only see cases where at
      ' least one input is set.
      If Common.IsEmpty(Vapour) And Common.IsEmpty(Liquid) Then
         Slug = 0.0#
         MandhaneFlowMap = 0
      ElseIf ((Vapour = 0.0#) Or (Liquid <> 0.0# And Common.IsEmpty(Vapour))) Then
         Slug = 0.0#
         MandhaneFlowMap = 1
      ElseIf ((Liquid = 0.0#) Or (Vapour <> 0.0# And Common.IsEmpty(Liquid))) Then
         Slug = 0.0#
         MandhaneFlowMap = 1
      Else

         ' Dividing by 0.3048, the metre-to-foot factor, rescales both inputs before the fixed
         ' range checks.
         Vp = Vapour / inchtoft
         li = Liquid / inchtoft


         ' Values outside 0.1 to 500 (vapour) or 0.01 to 20 (liquid) after scaling give code 0 and
         ' no call to the native routine.
         If Vp < 0.1 Or Vp > 500 Then
            Slug = 0.0#
            MandhaneFlowMap = 0
         ElseIf li < 0.01 Or li > 20 Then
            Slug = 0.0#
            MandhaneFlowMap = 0
         Else
            ' *-- compute all hold ups
            xx = 0
            'CALL Mandhane
            xx = FnCalc32.Mandhane(Vp, li, re)

            ' *-- Find most likely solution from roots
            i = 0
            ' Because tempRe starts at 0 and the test is strict, only positive roots count; if
            ' none is positive, i stays 0.
            tempRe = 0.0#
            ' Keeps the first index of the largest root and offsets it by 2. For example, re =
            ' {0.1, 0.6, 0.3, 0, 0, 0} peaks at yy = 1, so the code is 3.
            For yy = 0 To 5
               If re(yy) > tempRe Then
                  i = yy + 2
                  tempRe = re(yy)
               End If
            Next

            ' *-- Get Slug Holdup
            tempSlug = re(2)
            ' Slug always takes the third root, re(2), whichever root won the search; in the
            ' example above it is 0.3.
            Slug = tempSlug
            MandhaneFlowMap = i
            Exit Function
         End If

      End If
   End Function


   ''' <summary>
   ''' Builds one EnumItem per public enum field in the order GetFields returns them. It throws for
   ''' a non-enum type. Aliases such as HYDRACALC and HYSYS appear as separate items with the same
   ''' value.
   ''' </summary>
   Public Shared Function GetEnumItems(ByVal enumType As Type) As System.Collections.Generic.IList(Of EnumItem)
      If Not enumType.IsEnum Then
         Throw New Exception("Type must be an Enum.")
      End If
      Dim list As New List(Of EnumItem)()
      Dim fields = enumType.GetFields()
      ' Excludes special-name fields such as value__, the hidden field that holds an enum's
      ' underlying value.
      For Each fi As FieldInfo In fields.Where(Function(f) Not f.IsSpecialName)
         'Exclude the NotShownInEditor enum
         If fi.GetCustomAttributes(GetType(NotShownInEditorAttribute), False).GetLength(0) > 0 Then
            Continue For
         End If

         Dim ei As New EnumItem()

         ' Unlike EnumToString, there is no fallback to the member name, so a missing resource
         ' leaves whatever GetString returns.
         ei.Description = FnetResources.ResourceHelper.GetString("Enum_" & fi.Name)
         ei.Value = fi.GetValue(Nothing)
         list.Add(ei)
      Next
      Return list
   End Function

   ''' <summary>
   ''' Converts value from the current case's unit set to specunit for the given quantity.
   ''' NotSpecified skips conversion, and the current case must exist for any other type.
   ''' </summary>
   Public Shared Function GetValueInUnit(ByVal value As Double, ByVal type As en_UnitEnum, ByVal specunit As en_Units) As System.Double
      If type = en_UnitEnum.NotSpecified Then
         Return value
      End If

      Return UnitConversion.ConvertValueBetweenTwoUnitSets(value, type, FlarenetApplication.Instance.CurrentCase.GetCurrentUnit(), specunit)
   End Function


   ''' <summary>
   ''' First number in the string, for example "Pipe12_3" gives 12. A string without digits yields
   ''' an empty list, and indexing it throws ArgumentOutOfRangeException.
   ''' </summary>
   Public Shared Function GetLeadingIndex(ByVal str As String) As Integer
      Return Common.GetContainedIndices(str)(0)
   End Function
   ''' <summary>
   ''' Note: If there are multiple number string, it will combine them, 
   ''' but you need to ensure index separated by something else except number.
   ''' </summary>
   ''' <param name="str">content string</param>
   ''' <returns>list of index</returns>
   ''' <remarks></remarks>
   Public Shared Function GetContainedIndices(ByVal str As String) As List(Of Integer)
      Dim indices As New List(Of Integer)
      Dim strNumber As String = String.Empty

      ' Any non-digit ends a run, so "a12b3" gives {12, 3} and "x-5" gives {5}; sign characters
      ' are never part of a number. An empty string gives an empty list.
      Dim chars() As Char = str.ToCharArray
      For Each character As Char In chars
         If IsNumeric(character) Then
            strNumber &= character.ToString
         Else
            If Not String.IsNullOrEmpty(strNumber) Then
               Try
                  ' A run too long for Integer makes CInt throw OverflowException; Finally still
                  ' clears the run, but the exception leaves the method.
                  Dim index As Integer = CInt(strNumber)
                  indices.Add(index)
               Finally
                  strNumber = String.Empty
               End Try
            End If
         End If
      Next
      ' Digits at the end of the string make the last index.
      If Not String.IsNullOrEmpty(strNumber) Then indices.Add(CInt(strNumber))

      Return indices
   End Function
   ''' <summary>
   ''' Enum member names serve as resource keys ("Enum_" plus the name) and as text accepted by
   ''' ConvertStringToEnum, so renaming a member in any enum here changes both its display text and
   ''' parsing.
   ''' </summary>
   Public Enum en_Count
      One = 1
      Two = 2
   End Enum

   Public Enum en_YesNo
      No = 0
      Yes = 1
   End Enum

   Public Enum en_NodeOperator
      Add = 0
      Delete = 1
      Update = 2
   End Enum

   Public Enum en_Contingency
      Operating = 0
      Fire = 1
   End Enum

   Public Enum en_EngineStatus
      hasNoError = 0
      hasError = 1
   End Enum

   Public Enum en_VelConstraintOption
      Mixture = 0
      Phase_Superficial_Velocity = 1
   End Enum

   Public Enum en_CalculateScenarios
      CurrentScenario = 0
      AllScenarios = 1
      SelectedScenarios = 2
   End Enum

   Public Enum en_CalculationMode
      Rating = 0
      Design = 1
      Debottleneck = 2
   End Enum

   Public Enum en_FlowRegime
      Unknown = 0
      SinglePhase = 1
      Dispersed = 2
      Bubble = 3
      Slug = 4
      Stratified = 5
      Wave = 6
      Annular = 7
      Segregated = 8
      Distributed = 9
      Intermittent = 10
      Transition = 11
      Mist = 12
   End Enum

   ''' <summary>
   ''' The three aliases share 0, so a stored 0 cannot tell which name was written, and EnumToString
   ''' picks one of them.
   ''' </summary>
   Public Enum en_SolverOption
      Hydra = 0
      Fnet = 1
      ''' <summary>The hydraulics engine, same value as Hydra.</summary>
      HYDRACALC = 0
      ''' <summary>The hydraulics engine as Solver.CheckSolverEngine names it, same value as Hydra.</summary>
      HYSYS = 0
   End Enum

   Public Enum en_PhaseMethod
      MultiPhase = 0
      Vapor = 1
   End Enum

   Public Enum en_TemperatureSpec
      [Actual] = 0
      [Superheat] = 1
      [Subcool] = 2
   End Enum

   Public Enum en_Basis
      MolecularWeight = 0
      MoleFractions = 1
      MassFractions = 2
   End Enum

   Public Enum en_PropertySource
      Native = 0
      AspenProperties = 1
      Fixed = 2
      Live = 3
   End Enum

   Public Enum en_PcEstimate
      PceApi = 0
      PceCavett = 1
      PceLeeKelser = 2
   End Enum

   Public Enum en_VcEstimate
      VcePitzer = 0
   End Enum

   Public Enum en_TcEstimate
      TceApi = 0
      TceCavett = 1
   End Enum

   Public Enum en_LoopMethod
      NewtonRaphson = 0
      Broyden = 1
      ForceConvergent = 2
      ConjugateGradientMinimisation = 3
      Quasi_NewtonMinimisation = 4
      OneStep = 5
   End Enum

   Public Enum en_LoopAnalyser
      Convergent = 0
      Simultaneous = 1
   End Enum

   Public Enum en_VLEMethod
      ModelDefault = -1
      CompressibleGas = 0
      PengRobinson = 1
      SoaveRedlichKwong = 2
      VaporPressure = 3
      ''' <summary>A source setting left by an earlier release; OpenFile turns it into ModelDefault.</summary>
      Use_ModelDefault = -2
   End Enum

   Public Enum en_EnthalpyMethod
      ModelDefault = -1
      IdealGas = 0
      PengRobinson = 1
      SoaveRedlichKwong = 2
      LeeKesler = 3
   End Enum


   Public Enum en_FittingLossMethod
      EqualStaticPressure = 0
      Calculated = 1
      Fixed = 2
   End Enum

   ''' <summary>
   ''' The three pressure-method enums share numbering, so a value names the same method in each.
   ''' Value 4 exists only in the vertical enum as Orkisewski.
   ''' </summary>
   Public Enum en_HorizontalPressureMethod
      ModelDefault = -1
      IsothermalGas = 0
      AdiabaticGas = 1
      BeggsAndBrill = 2
      Dukler = 3
      LockhartMartinelli = 5
      BeggsAndBrill_NoAcc = 6
      BeggsAndBrill_Homog = 7
      DuklerAGAHead = 8
      APICrane = 9
      APIExcel = 10
      Beggs = 11
      ConstantvelocityAGA = 12
      GregoryFrictionandStaticHead = 13
      Homogeneous = 14
      Lockhart = 15
      VariablevelocityAGA = 16
   End Enum

   Public Enum en_VerticalPressureMethod
      ModelDefault = -1
      IsothermalGas = 0
      AdiabaticGas = 1
      BeggsAndBrill = 2
      Dukler = 3
      Orkisewski = 4
      LockhartMartinelli = 5
      BeggsAndBrill_NoAcc = 6
      BeggsAndBrill_Homog = 7
      DuklerAGAHead = 8
      APICrane = 9
      APIExcel = 10
      Beggs = 11
      ConstantvelocityAGA = 12
      GregoryFrictionandStaticHead = 13
      Homogeneous = 14
      Lockhart = 15
      VariablevelocityAGA = 16
   End Enum

   Public Enum en_InclinedPressureMethod
      ModelDefault = -1
      IsothermalGas = 0
      AdiabaticGas = 1
      BeggsAndBrill = 2
      Dukler = 3
      LockhartMartinelli = 5
      BeggsAndBrill_NoAcc = 6
      BeggsAndBrill_Homog = 7
      DuklerAGAHead = 8
      APICrane = 9
      APIExcel = 10
      Beggs = 11
      ConstantvelocityAGA = 12
      GregoryFrictionandStaticHead = 13
      Homogeneous = 14
      Lockhart = 15
      VariablevelocityAGA = 16
   End Enum

   Public Enum en_FrictionFactor
      ModelDefault = -1
      Round = 0
      Chen = 1
   End Enum

   Public Enum en_OrificeKMethod
      Ignored = 0
      ThinOrifice = 1
      ContractionExpansion = 2
      ''' <summary>Same value as Ignored: methods ordered after it list the two-phase settings.</summary>
      SharpOrfice = 0
   End Enum

   Public Enum en_OrificeCode
      NotDefined = 0
      api_1B = 1
      api_2B = 2
      api_3B = 3
      api_4B = 4
      api_D = 5
      api_E = 6
      api_F = 7
      api_G = 8
      api_H = 9
      api_J = 10
      api_K = 11
      api_L = 12
      api_M = 13
      api_N = 14
      api_P = 15
      api_Q = 16
      api_R = 17
      api_T = 18
      ''' <summary>User specified orifice.</summary>
      ORF_USD = 19
      OrificeCodeUnknown = -1
   End Enum

   Public Enum en_TeeKMethod
      EqualStaticPressure = 0
      Simple = 1
      Miller = 2
      Miller_AreaRatioLimited = 3
      EqualTotalPressure = 4
      Gardel = 5
      ''' <summary>Same value as EqualStaticPressure: methods ordered after it list the two-phase settings.</summary>
      Constant = 0
   End Enum

   Public Enum en_TeePin
      Run = 0
      Tail = 1
      Branch = 2
      Auto = 3
   End Enum

   Public Enum en_TeeType
      Degree30 = 0
      Degree45 = 1
      Degree60 = 2
      Degree90 = 3
   End Enum

   Public Enum en_TeeOrientation
      Horizontal_BranchOnTop = 0
      Horizontal_BranchOnSide = 1
      Horizontal_BranchOnBottom = 2
      Vertical_BranchAngledUp = 3
      Vertical_BranchAngledDown = 4
   End Enum

   Public Enum en_KineticEnergyBasis
      InletPipeVelocity = 0
      ZeroVelocity = 1
   End Enum

   Public Enum en_KBasis
      TotalPressure = 0
      StaticPressure = 1
      DynamicPressure = 2
   End Enum

   Public Enum en_MillerExtrapolation
      None = 0
      Miller_AreaRatioSquared = 1
      Gardel = 2
   End Enum

   Public Enum en_UpdateEstimates
      DoNotUpdate = 0
      UpdateIfConverged = 1
      AlwaysUpdate = 2
   End Enum

   Public Enum en_FluidType
      HC = 0
      Misc = 1
      Amine = 2
      Alcohol = 3
      Ketone = 4
      Aldehyde = 5
      Ester = 6
      Carbacid = 7
      Halogen = 8
      Nitrile = 9
      Phenol = 10
      Ether = 11
   End Enum

   ''' <summary>
   ''' Unspecified is still a valid value; it is only hidden from the lists GetEnumItems builds.
   ''' </summary>
   Public Enum en_PSVRatingCode
      <NotShownInEditorAttribute()> [Unspecified] = 0
      API_1976 = 1
      API_1993 = 2
      API_2000 = 3
      API_2014 = 4
   End Enum

   Public Enum en_SizeMethod
      <NotShownInEditorAttribute()> [Obsolete] = -1
      API_1976 = 0
      API_1993 = 1
      API_2000 = 2
      HEM = 3
   End Enum

   Public Enum en_PSVRatingMethod
      <NotShownInEditorAttribute()> Unsupported = -1
      <NotShownInEditorAttribute()> [Unspecified] = 0
      APILiquidNonCertified = 1
      APILiquidCertified = 2
      APIOmega = 3
      APIVapor = 4
      APISteam = 5
      HEM = 6
   End Enum

   Public Enum en_PSVPhase
      Unknown = 0
      NonflashingLiquid = 1
      FlashingLiquid = 2
      TwoPhase = 3
      Steam = 4
      Vapor = 5
   End Enum

   ''' <summary>
   ''' Stored as Byte, so the values must stay within 0 to 255.
   ''' </summary>
   Public Enum en_Phase As Byte
      Feed = 0
      Vapour = 1
      HCLiquid = 2
      Water = 3
      MixedLiquid = 4
      ' Ice is the water phase below 0 C: Result's phase grid has the slots 0 to 4 only.
      Ice = 3
   End Enum

   Public Enum en_ChokePressure
      Simple = 0
      HEM = 1
   End Enum

   Public Enum en_SwageMethod
      Compressible = 0
      InCompressible_Crane = 1
      Transition = 2
      Incompressible_HTFS = 3
      BalanceTotalPressure = 4
   End Enum

   Public Enum en_SwageKMethodForSeparator
      EqualStaticPressure = 0
      Calculated_IgnoreVenaContracta = 1
      Calculated = 2
   End Enum

   Public Enum en_SwageArea
      FullBodyArea = 0
      PartialBodyAreaOnFlow = 1
   End Enum

   Public Enum en_ExternalMedium
      Air = 0
      SeaWater = 1
   End Enum

   Public Enum en_DisplayLabelType As Byte
      None = 0
      Energy = 1
      Length = 2
      MachNo = 3
      MassFlow = 4
      MolWt = 5
      MolarFlow = 6
      Noise = 7
      NomDiameter = 8
      Pressure = 9
      RhoV2 = 10
      Temperature = 11
      VapourFraction = 12
      Velocity = 13
      VelocityLiq = 14
      VelocityVap = 15
      PresMassFlow = 16
      PresTemp = 17
      PresMachNumber = 18
      LengthDiameter = 19
      MABP = 20
      MassRatedFlow = 21
      StagnationEnergy = 22
      MassFlowUsed = 23
      AllowableBackpressure = 24
      SoundPowerLevel = 25
   End Enum

   ''' <summary>
   ''' Byte-backed quantity kinds passed to GetValueInUnit, where NotSpecified (0) means no
   ''' conversion.
   ''' </summary>
   Public Enum en_UnitEnum As Byte
      NotSpecified = 0
      Angle = 1
      Length = 2
      Mass = 3
      Time = 4
      Temperature = 5
      DeltaTemperature = 6
      SmallLength = 7
      MassFlow = 8
      VolumeFlow = 9
      Pressure = 10
      DeltaPressure = 11
      Density = 12
      MolarDensity = 13
      Velocity = 14
      Energy = 15
      Enthalpy = 16
      MoleEnthalpy = 17
      MassEnthalpy = 18
      Conductivity = 19
      Entropy = 20
      HeatCapacity = 21
      Area = 22
      Volume = 23
      Noise = 24
      HTC = 25
      MolarFlow = 26
      HTRate = 27
      SmallArea = 28
      AbsoluteTemperature = 29
      RVS = 30
      ActualLiquidFlow = 31
      Viscosity = 32
      SurfaceTension = 33
      TCOND = 34
      MolarVolume = 35
      Hb = 36
      Hc = 37
      Hd = 38
      He = 39
      Hf = 40
      FittingsLossMultiply = 41
      Percentage = 42
      Resistance = 43
      APIFireEquationConstant = 44
      LargerTime = 45
   End Enum

   ''' <summary>
   ''' This should be equal to AspenTech.EquipmentAnalysis.PSVControlResources.DynamicsUnitsType
   ''' </summary>
   ''' 
   Public Enum en_Units
      ''' <summary>
      ''' This is not supported and this flag never should never be used
      ''' </summary>
      ''' <remarks></remarks>  
      <NotShownInEditorAttribute> SI = -1
      ''' <summary>
      ''' Fnet supports only Metric unit for internal calculation 
      ''' </summary>
      ''' <remarks></remarks>
      Metric = 0
      ''' <summary>
      ''' User can input british unit and metric unit to fnet, this British unit will converted to metric unit immediately
      ''' </summary>
      ''' <remarks></remarks>
      British = 1
      ''' <summary>
      ''' This is not supported and this flag never should never be used
      ''' </summary>
      ''' <remarks></remarks>
      <NotShownInEditorAttribute()> Hydraulics = 2
      ''' <summary>
      ''' metric/gauge unit can not be input from user, but output can be. 
      ''' </summary>
      ''' <remarks></remarks>
      Metric_g = 3
      ''' <summary>
      ''' british/gauge unit can not be input from user, but output can be. 
      ''' </summary>
      ''' <remarks></remarks>
      British_g = 4

   End Enum

   Public Enum en_ValveType
      Balanced = 0
      Conventional = 1
      Pilot = 2
   End Enum

   ''' <summary>
   ''' There is no member with value 3; FrozenSplit is 4.
   ''' </summary>
   Public Enum en_DynamicChokeFlow
      Off = 0
      Frozen = 1
      Equilibrium = 2
      FrozenSplit = 4
   End Enum

   Public Enum en_DynamicValveModel
      SimpleResistance = 0
      Supersonic = 1
      Subsonic = 2
   End Enum

   ''' <summary>
   ''' Values start at 3 with no members below, so 0 is not a defined value here.
   ''' </summary>
   Public Enum en_DynamicInitMethod
      ColdStart = 3
      SteadyState = 4
   End Enum

   ''' <summary>
   ''' Without explicit values, TurnOff is 0 and TurnOn is 1.
   ''' </summary>
   Public Enum en_DynamicOffOn
      TurnOff
      TurnOn
   End Enum

   Public Enum en_DynamicCompositionModel
      AdvectionOnly = 1
      EquilibriumRelaxation = 2
   End Enum

   Public Enum en_DynTankOpMode
      Adiabatic = 0
      FireDuty = 1
      FireAPI521 = 2
      FireStephanBoltzmann = 3
   End Enum

   Public Enum en_DynTankDetailedUOption
      FixedU = 0
      UpdateU = 1
   End Enum

   Public Enum en_DynamicPhaseChange
      Inhibited = 0
      Convective = 1
      Transient = 2
      ConvectiveandTransient = 3
   End Enum

   Public Enum en_DynamicLiquidModel
      Discrete = 0
      Homogeneous = 1
   End Enum

   Public Enum en_DynamicHeatTransfer
      Combined = 0
      DiscretePhase = 1
      NoInterfacial = 2
      Off = 3
   End Enum

   ''' <summary>
   ''' None, Simple and Detailed take 0, 1 and 2 implicitly, so Adiabatic = 3 continues the
   ''' sequence.
   ''' </summary>
   Public Enum en_DynTankHeatLoss
      None
      Simple
      Detailed
      Adiabatic = 3
   End Enum

   ''' <summary>
   ''' Form-loss variants use negative values, so the sign of a value separates them from the plain
   ''' wall-friction models.
   ''' </summary>
   Public Enum en_DynamicWallFriction
      Constant = 0
      SmoothPipe = 1
      RoughPipe = 2
      AnnularFlowRoughPipe = 3

      FormLossSmoothPipe = -1
      FormLossRoughPipe = -2
      AnnularFlowandFormLoss = -3
   End Enum

   Public Enum en_ScreeningResult
      ''' <summary>Pipe.Violation passes a screened pipe by this name: the same value as ScreeningOk.</summary>
      NotTested = 0
      ScreeningOk = 0
      ScreeningConcern = 1
      ScreeningConcernHighLOF = 2
      ScreeningConcernMediumLOF = 3
      ScreeningConcernNoPtOfFailure = 4
      ScreeningOutOfRange = 5
   End Enum

   Public Enum en_AIVScreeningSelection
      FixedAPI = 0
      FixedUser = 1
      EnergyInstitute = 2
      CurvePublished = 3
      CurveUser = 4
   End Enum

   Public Enum en_AIVPublishedCurve
      CarucciMueller = 0
   End Enum

   Public Enum en_AIVFlowBasis
      RatedFlow = 0
      RequiredFlow = 1
   End Enum

   Public Enum en_AIVVaporFractionOption
      MassFraction = 0
      MoleFraction = 1
      VolumeFraction = 2
   End Enum

   Public Enum en_AIVMixedPhaseOption
      IgnoreAll = 0          ' Default
      IgnoreByVaporFraction = 1
      VaporPhaseOnly = 2
   End Enum

   Public Enum en_DynamicBoundaryType
      MassFlow
      Pressure
      Tank
   End Enum

   Public Enum en_ScreenParent
      PhysicalProperties
      PressureFlowSummary
      Compositions
   End Enum

   Public Enum en_HeadTerm
      Include
      IgnoreDownhillRecovery
      Ignore
   End Enum

   Public Enum en_BBLiquidHoldup
      ModelDefault = -1
      Original = 0
      Payne = 1
   End Enum

   Public Enum en_Alignement
      Left = 0
      Center = 1
      Right = 2
   End Enum

   Public Enum en_PVTTableCompositionSource
      Valve = 0
      UserSpecify = 1
      CopyFromTank = 2
   End Enum

   ''' <summary>
   ''' Value reads the XML attribute named exactly like the member, for example ItemTag reads
   ''' attribute "ItemTag", so renaming a member changes the XML it matches.
   ''' </summary>
   Public Enum en_Attribute
      Offset
      Contained
      ObjectName
      ItemTag
      DataBy
      PerItem
      StartAt
      Value
      Import
      Export
      Type
      Length
      Name
   End Enum

   Public Enum en_SegmentEnd As Byte
      Upstream
      Downstream
      Inside
      ''' <summary>Engine port names of the pipe ends, same values as Upstream and Downstream.</summary>
      InletEnd = 0
      OutletEnd = 1
   End Enum

   Public Enum en_Material
      <FnetUtilities.DisplayStringAttribute(ResourceKey:="CarbonSteel")>
      CarbonSteel = 0
      <FnetUtilities.DisplayStringAttribute(ResourceKey:="StainlessSteel")>
      StainlessSteel = 1
   End Enum


#Region " Values and enums of the old FnetUtilities "
   ''' <summary>
   ''' Marks a double that is not defined; same as Empty.
   ''' </summary>
   Public Const DOUBLE_NOT_DEFINED As Double = Empty
   ''' <summary>
   ''' Marks a null double; same as Empty.
   ''' </summary>
   Public Const NullDoubleValue As Double = Empty
   ''' <summary>
   ''' Separator between the data name and the repeat expression in curve offsets, as in "MolWt%Curves".
   ''' </summary>
   Public Const DELIMITER As String = "%"

   ''' <summary>
   ''' Value of the attribute of node named after attr, or an empty string when node or the
   ''' attribute is missing.
   ''' </summary>
   Public Shared Function Value(ByVal node As System.Xml.Linq.XElement, ByVal attr As en_Attribute) As String
      ' A missing node and a missing attribute both give String.Empty, which cannot be told apart
      ' from an attribute that is present but empty.
      If node Is Nothing Then Return String.Empty
      Dim attribute As System.Xml.Linq.XAttribute = node.Attribute(attr.ToString())
      If attribute Is Nothing Then Return String.Empty
      Return attribute.Value
   End Function

   Public Enum en_MsgType
      [Error] = 0
      Warning = 1
      Information = 2
   End Enum

   Public Enum en_PrefDefinition
      No = 0
      Yes = 1
   End Enum

   Public Enum en_ShowTotalPressure
      No = 0
      Yes = 1
   End Enum

   ''' <summary>
   ''' Compared with Scenario.OptionVelConstr: Maximum (the mixture velocity against both limits) is
   ''' en_VelConstraintOption.Mixture, Average (the phase velocities) Phase_Superficial_Velocity.
   ''' </summary>
   Public Enum en_VelOption
      Maximum = 0
      Average = 1
   End Enum

   Public Enum en_DefaultNo
      No = 0
      Yes = 1
   End Enum

   ''' <summary>
   ''' There is no member with value 0; -1 marks an unknown basis.
   ''' </summary>
   Public Enum en_CompBasis
      CompbasisUnknown = -1
      CompbasisMoleFlow = 1
      CompbasisMassFlow = 2
   End Enum

   ''' <summary>
   ''' Type attribute written on export definition elements.
   ''' </summary>
   Public Enum en_AttributeType
      ''' <summary>
      ''' Bracketed names let keyword names such as Integer be members; ToString gives them without
      ''' brackets.
      ''' </summary>
      Text
      [Integer]
      [Long]
      [Double]
      [Boolean]
   End Enum
#End Region

End Class
