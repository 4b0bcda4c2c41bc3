Imports FnetResources
Imports FnetUtilities.FlarenetExtensions

''' <summary>
''' Holds one fraction per component, in the same order as the component list. The meaning of each
''' fraction depends on Basis, and -32767 marks an unknown fraction.
''' </summary>
<Serializable()> _
Public Class Composition
  Inherits BaseObject

  Dim m_ScenarioName As String
  Dim m_SourceName As String
  Dim m_FluidType As EnumSimVar(Of Common.en_FluidType)
  Dim m_Basis As EnumSimVar(Of Common.en_Basis)
  Dim m_Fractions() As Double
  Dim m_FractionCount As Long

  ''' <summary>
  ''' This is the basis in effect before the latest change. While it is Nothing, basis changes
  ''' convert nothing.
  ''' </summary>
  Dim m_OldBasis As Nullable(Of Common.en_Basis)

  Public Sub New()
    ' The first component starts at 1.0 so a new composition sums to one. With no components the
    ' array is empty.
    m_FractionCount = FlarenetApplication.Instance.GetComponents.Count
    ReDim m_Fractions(m_FractionCount - 1)
    For Dx As Long = 0 To m_FractionCount - 1L
      If Dx = 0 Then
        Fraction(Dx) = 1.0
      Else
        Fraction(Dx) = 0.0
      End If
    Next
    Basis.Value = FlarenetApplication.Instance.GetPreferences.DefaultComposition
    ' m_OldBasis is still empty when the default basis is applied above, so the starting fractions
    ' are not converted.
    m_OldBasis = Basis.Value
  End Sub
  ''' <summary>
  ''' Initializes a new instance of the <see cref="Composition" /> class.
  ''' </summary>
  ''' <param name="strScenarioName">Current flowsheet case name.</param>
  ''' <param name="strSourceName">Current vessel name.</param>
  Public Sub New(strScenarioName As String, strSourceName As String)
    Me.New()
    Me.ScenarioName = strScenarioName
    Me.SourceName = strSourceName
  End Sub

  ''' <summary>
  ''' scenario name
  ''' </summary>
  ''' <remarks></remarks>
  Public Property ScenarioName As String
    Get
      Return m_ScenarioName
    End Get
    Set(ByVal value As String)
      m_ScenarioName = value
    End Set
  End Property

  ''' <summary>
  ''' source or source element name
  ''' </summary>
  ''' <remarks></remarks>
  Public Property SourceName As String
    Get
      Return m_SourceName
    End Get
    Set(ByVal value As String)
      m_SourceName = value
    End Set
  End Property

  ''' <summary>
  ''' list of SimVars
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overrides Sub InitializeSimVars()
    MyBase.InitializeSimVars()

    m_FluidType = CreateSimVar(Of Common.en_FluidType)("FluidType", -32767.0)

    m_Basis = CreateSimVar(Of Common.en_Basis)(New FlagPackage(True, True, True, True, False, ""), "Basis", -32767.0)
  End Sub

  ''' <summary>
  ''' Fluid Type -- Only needed for the purpose of checking duplicate entries
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property FluidType As Common.en_FluidType
    Get
      Return m_FluidType.Value
    End Get
    Set(ByVal value As Common.en_FluidType)
      m_FluidType.Value = value
    End Set
  End Property

  ''' <summary>
  ''' Basis -- Determines what the fraction values represent.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property Basis As EnumSimVar(Of Common.en_Basis)
    Get
      Return m_Basis
    End Get
  End Property

  ''' <summary>
  ''' Calculates the molecular weight of this compositon.
  ''' </summary>
  ''' <value>
  ''' Undefined if there are no fractions or any fraction is undefined,
  ''' otherwise molecular weight.
  ''' </value>
  ''' <remarks>
  ''' Molecular weight is defined as
  ''' <code>1/( fraction[i]/molWt[i]
  ''' </code>
  ''' </remarks>
  Public ReadOnly Property MolWt As Double
    Get
      If m_FractionCount = 0L Then
        Return -32767
      End If

      For Ix As Long = 0 To m_FractionCount - 1L
        If Fraction(Ix) = -32767 Then
          Return -32767
        End If
      Next

      Dim Denominator As Double = 0.0
      Dim Dx As Long = 0L
      ' Fractions are indexed in step with the current case's component list, so the array must be
      ' at least that long. Worked example with molecular weights 16 and 44 and fractions 0.5 and
      ' 0.5: on a mole basis the result is 30. On a mass basis it is 1 / (0.5/16 + 0.5/44) =
      ' 23.47.
      For Each comp As Component In FlarenetApplication.Instance.CurrentCase.GetComponents
        If Me.Basis.Value = Common.en_Basis.MoleFractions Or Me.Basis.Value = Common.en_Basis.MolecularWeight Then
          Denominator += Fraction(Dx)
        Else
          Denominator += Fraction(Dx) / comp.MolWt
        End If
        Dx += 1L
      Next

      If Denominator = 0.0 Then
        Return -32767
      End If

      Dim Numerator As Double = 0.0
      Dx = 0L
      For Each comp As Component In FlarenetApplication.Instance.CurrentCase.GetComponents
        If Me.Basis.Value = Common.en_Basis.MoleFractions Or Me.Basis.Value = Common.en_Basis.MolecularWeight Then
          Numerator += Fraction(Dx) * comp.MolWt
        Else
          Numerator += Fraction(Dx)
        End If
        Dx += 1L
      Next
      Numerator /= Denominator
      Return Numerator

    End Get
  End Property

  ''' <summary>
  ''' Fraction -- actual fraction values
  ''' </summary>
  ''' <param name="Index">Fraction Index</param>
  ''' <value>fraction value to set</value>
  ''' <returns>value at index</returns>
  ''' <remarks>value must be between 0 and 1</remarks>
  Default Public Property Fraction(Index As Long) As Double
    Get
      Return m_Fractions(Index)
    End Get
    Set(ByVal value As Double)
      ' The change event fires only when the value actually differs.
      If (m_Fractions(Index) <> value) Then
        m_Fractions(Index) = value
        OnPropertyChanged("FractionArray")
      End If
    End Set
  End Property

  ''' <summary>
  ''' The fraction at an index, as the hydraulics adaptors and the Access export read and write it.
  ''' </summary>
  <Excluded()>
  Public Overloads Property Item(ByVal index As Long) As Double
    Get
      Return Fraction(index)
    End Get
    Set(ByVal value As Double)
      Fraction(index) = value
    End Set
  End Property

  ''' <summary>
  ''' FractionArray
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>for internal use only - not serialized</remarks>
  <Excluded()> _
  Public ReadOnly Property FractionArray As Double()
    Get
      ' This returns the live array. Writes through it skip the FractionArray change event.
      Return m_Fractions
    End Get
  End Property


  ''' <summary>
  ''' Validate:  override to differentiate between Enum and double Fraction property.
  ''' </summary>
  ''' <param name="Name">proprty name</param>
  ''' <param name="Value">property value</param>
  ''' <param name="IsProperty">IsProperty is used to differentiate developer generated
  ''' from user generated input.  Developer generated errors are not checked
  ''' for sign; user generated errors are to be compared by sign.
  ''' </param>
  ''' <returns>Error Message</returns>
  ''' <remarks></remarks>
  Public Overrides Function Validate(Name As String, ByVal Value As Object, Optional IsProperty As Integer = 0) As String
    Dim Message As String
    Select Case Name
      Case "Fraction"
        If IsNumeric(Value) Then
          If CDbl(Value) < 0 Then
            'Makes sure that the entered value is positive.
            Message = "Specified value is out of range."
          Else
            Message = String.Empty
          End If
        Else
          'In the case when value is not numeric
          Message = "Please specify a numeric value."
        End If
      Case Else
        Message = MyBase.Validate(Name, Value, IsProperty)
    End Select
    Return Message
  End Function

  ''' <summary>
  ''' SegmentName
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>for programatic use -- not serialized</remarks>
  <Excluded()> _
  Public ReadOnly Property SegmentName As String
    Get
      Return SourceName
    End Get
  End Property

  ''' <summary>
  ''' Converts from the mole fraction basis to the mass fraction basis.
  ''' </summary>
  ''' <remarks>
  ''' This function is called in response to the Basis property changed
  ''' event being fired.  To perform the conversion, this function uses the
  ''' current Fractions and the molecular weights of the components contained
  ''' in the current document from the current network manager.
  ''' </remarks>
  Public Sub ConvertToMassFractions()
    Dim Denominator As Double = 0.0
    Dim Index As Long = 0L
    Dim componentList As List(Of Component) = FlarenetApplication.Instance.CurrentCase.GetComponents()
    ' Find Denominator an conversion factor
    For Each ac As Component In componentList
      If Fraction(Index) <> -32767 Then
        Denominator += Fraction(Index) * ac.MolWt
      End If
      Index += 1L
    Next
    ' Convert each component
    If Not Denominator = 0.0 Then
      Index = 0L
      For Each ac As Component In componentList
        If Fraction(Index) <> -32767 Then
          Fraction(Index) = Fraction(Index) * ac.MolWt / Denominator
        End If
        Index += 1L
      Next
    End If
  End Sub

  ''' <summary>
  ''' Converts fractions from mass bases to mole basis.
  ''' </summary>
  ''' <remarks>
  ''' This function is called in response to the Basis property changed
  ''' event being fired.  To perform the conversion, this function uses the
  ''' current fractions and the molecular weights of the components contained
  ''' in the current document from the currnet network manager.
  ''' </remarks>
  Public Sub ConvertToMoleFractions()
    Dim Denominator As Double = 0.0
    Dim componentList As List(Of Component) = FlarenetApplication.Instance.CurrentCase.GetComponents()
    ' Unknown entries are skipped, and a zero denominator leaves the fractions unchanged. For mass
    ' fractions 0.5 and 0.5 with molecular weights 16 and 44, the result is 0.733 and 0.267.
    For Dx As Integer = 0 To componentList.Count - 1
      If Fraction(Dx) <> -32767 Then
        Denominator += Fraction(Dx) / componentList(Dx).MolWt
      End If
    Next

    If Not Denominator = 0.0 Then
      For Ix As Integer = 0 To componentList.Count - 1
        If Fraction(Ix) <> -32767 Then
          Fraction(Ix) = Fraction(Ix) / componentList(Ix).MolWt / Denominator
        End If
      Next
    End If

  End Sub

  ''' <summary>
  ''' Sets the fractions so that the composition matches the given molecular weight.
  ''' </summary>
  ''' <param name="molwt">Molecular weight</param>
  ''' <param name="ItemType">Item Type</param>
  ''' <param name="Warn">Warning flag</param>
  ''' <param name="ReturnExtreme">Defult as true. Return extreme values if molwt is out of range</param>
  ''' <returns>Molecular weight of the resulting composition</returns>
  ''' 
  Public Function CompositionFromMolWt(molwt As Double, ItemType As Common.en_FluidType, Warn As Boolean, Optional ReturnExtreme As Boolean = True) As Double

    Dim Ix As Long
    Dim idxLargest As Long, idxSmallest As Long
    Dim LargestMWt As Double = 0.0, SmallestMWt As Double = 1.0E+20, MolWtDiff As Double
    Dim Tolerance As Double = 0.00001

    ' With no components the fractions are left untouched and -32767 is returned.
    If FlarenetApplication.Instance.CurrentCase.GetComponents.Count = 0 Then
      CompositionFromMolWt = -32767
      Exit Function
    End If

    Clear()
    If FlarenetApplication.Instance.CurrentCase.GetComponents.Count = 1 Then
      CompositionFromMolWt = FlarenetApplication.Instance.CurrentCase.GetComponents(0).MolWt
      Fraction(0) = 1.0
      Exit Function
    End If

    ' find largest/smallest in System
    For Ix = 0 To FlarenetApplication.Instance.CurrentCase.GetComponents.Count - 1L
      With FlarenetApplication.Instance.CurrentCase.GetComponents(Ix)
        If LargestMWt < .MolWt Then
          LargestMWt = .MolWt
          idxLargest = Ix
        End If
        If SmallestMWt > .MolWt Then
          SmallestMWt = .MolWt
          idxSmallest = Ix
        End If
      End With
    Next


    ' Fractions are set to the pure heaviest or lightest component whatever ReturnExtreme is.
    ' ReturnExtreme only changes the returned value.
    If molwt > LargestMWt + Tolerance Then
      If ReturnExtreme Then
        CompositionFromMolWt = LargestMWt
      Else
        CompositionFromMolWt = -32767
      End If
      Clear() : Fraction(idxLargest) = 1.0 : ZeroUnknown()
      Exit Function
    ElseIf molwt < SmallestMWt - Tolerance Then
      If ReturnExtreme Then
        CompositionFromMolWt = SmallestMWt
      Else
        CompositionFromMolWt = -32767
      End If
      Clear() : Fraction(idxSmallest) = 1.0 : ZeroUnknown()
      Exit Function
    End If
    ' Reset Max Mwt and Min Mwt
    LargestMWt = 1.0E+20 : Dim LargestMWtDiff As Double = 1.0E+20
    SmallestMWt = 1.0E+20 : Dim SmallestMWtDiff As Double = 1.0E+20
    Dim idxSmallestMWt_LowerLimit As Long = -32767, idxLargestMWt_LowerLimit As Long = -32767
    Dim idxSmallestMWt_UpperLimit As Long = -32767, idxLargestMWt_UpperLimit As Long = -32767
    For Ix = 0 To FlarenetApplication.Instance.CurrentCase.GetComponents.Count - 1L
      With FlarenetApplication.Instance.CurrentCase.GetComponents(Ix)
        MolWtDiff = .MolWt - molwt
        If MolWtDiff >= -Tolerance And MolWtDiff <= LargestMWt Then
          idxLargestMWt_LowerLimit = Ix
          LargestMWt = .MolWt - molwt
        End If
        If MolWtDiff >= -Tolerance And MolWtDiff <= LargestMWtDiff And .Type = ItemType Then
          idxLargestMWt_UpperLimit = Ix
          LargestMWtDiff = .MolWt - molwt
        End If
        If MolWtDiff <= Tolerance And Math.Abs(MolWtDiff) <= SmallestMWt Then
          idxSmallestMWt_LowerLimit = Ix
          SmallestMWt = Math.Abs(MolWtDiff)
        End If
        If MolWtDiff <= Tolerance And Math.Abs(MolWtDiff) <= SmallestMWtDiff And .Type = ItemType Then
          idxSmallestMWt_UpperLimit = Ix
          SmallestMWtDiff = Math.Abs(MolWtDiff)
        End If
      End With
    Next

    ' The ItemType pair is used only when both sides were found. Otherwise any type is used. The
    ' range check above guarantees that both LowerLimit indices are set.
    If Not idxSmallestMWt_UpperLimit = -32767 And Not idxLargestMWt_UpperLimit = -32767 Then
      idxSmallest = idxSmallestMWt_UpperLimit
      idxLargest = idxLargestMWt_UpperLimit
    Else
      idxSmallest = idxSmallestMWt_LowerLimit
      idxLargest = idxLargestMWt_LowerLimit
    End If

    ' Only the chosen components get values. Every other entry must read 0 rather than the -32767
    ' unknown marker left by Clear.
    ZeroUnknown()
    ' This happens when one component matches the target within Tolerance, so that component is
    ' used alone.
    If idxSmallest = idxLargest Then
      Fraction(idxSmallest) = 1.0
    Else
      ' Lever rule between the two bracketing components. For a target of 30 with components of 16
      ' and 44: (30 - 44) / (16 - 44) = 0.5 of the light one and 0.5 of the heavy one on a mole
      ' basis.
      Dim fractSmallest As Double = (molwt - FlarenetApplication.Instance.CurrentCase.GetComponents(idxLargest).MolWt) / (FlarenetApplication.Instance.CurrentCase.GetComponents(idxSmallest).MolWt - FlarenetApplication.Instance.CurrentCase.GetComponents(idxLargest).MolWt)
      Dim fractLargest As Double = (1.0 - fractSmallest)
      If Basis.Value = Common.en_Basis.MoleFractions Then
        Fraction(idxSmallest) = fractSmallest
        Fraction(idxLargest) = fractLargest
      Else
        ' This is the light component's mass fraction. In the example above it is 0.5 * 16 / 30 =
        ' 0.267.
        Fraction(idxSmallest) = fractSmallest * FlarenetApplication.Instance.CurrentCase.GetComponents(idxSmallest).MolWt / molwt
        Fraction(idxLargest) = (1.0 - Fraction(idxSmallest))
      End If
    End If

    CompositionFromMolWt = molwt
  End Function

  ''' <summary>
  ''' Adds a component to the arrays.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub AddComponent()
    m_FractionCount += 1L
    ReDim Preserve m_Fractions(m_FractionCount - 1L)
    ' Only the first component added gets 1.0, so the fractions still sum to one.
    If m_FractionCount = 1 Then
      Fraction(m_FractionCount - 1L) = 1.0
    Else
      Fraction(m_FractionCount - 1L) = 0.0
    End If
  End Sub

  ''' <summary>
  ''' Deletes a component from the composition.
  ''' </summary>
  ''' <param name="Index">component index</param>
  ''' <remarks></remarks>
  Public Sub DeleteComponent(Index As Long)
    m_FractionCount -= 1L

    If m_FractionCount > 0L Then
      ' Condense the Array
      For Dx As Long = Index To m_FractionCount - 1L
        Fraction(Dx) = Fraction(Dx + 1L)
      Next

      ReDim Preserve m_Fractions(m_FractionCount - 1L)
    Else
      ReDim m_Fractions(-1)
    End If
    ' Normalise rescales the remaining fractions to sum to one, unless any of them is unknown.
    Normalise()
  End Sub

  ''' <summary>
  ''' Combines fractions of selected components.  
  ''' This method is used to combine pseudo components.
  ''' </summary>
  ''' <param name="selectCompIndex">Selected element index</param>
  ''' <param name="indexAdded">component index to be combined to the selected component</param>
  ''' <remarks></remarks>
  Public Sub CombineComponents(selectCompIndex As Integer, indexAdded As Integer)
    ' The fraction at indexAdded is left unchanged here.
    Fraction(selectCompIndex) = Fraction(selectCompIndex) + Fraction(indexAdded)
  End Sub

  ''' <summary>
  ''' Sets all fraction values to Null.
  ''' </summary>
  ''' <remarks></remarks>
  Friend Sub Clear()
    On Error Resume Next
    ' These are the -32767 values that other members treat as unknown.
    For Dx As Integer = 0 To CInt(m_FractionCount - 1L)
      Fraction(Dx) = -32767
    Next
  End Sub

  ''' <summary>
  ''' Normalize result is a bled to components from the fractions array
  ''' </summary>
  ''' <remarks>
  ''' Normalization makes no sense in the mole basis.  Perhaps it
  ''' would be better to allow it if the composition is switched to
  ''' a mass basis.
  ''' </remarks>
  Public Sub Normalise()

    If m_FractionCount <= 0L Then
      Exit Sub
    End If

    Dim Sum As Double = 0.0
    For Dx As Long = 0L To m_FractionCount - 1L
      ' A single unknown entry leaves every fraction unchanged.
      If Fraction(Dx) = -32767 Then
        Return
      End If
      Sum += Fraction(Dx)
    Next

    If Math.Abs(Sum - 1.0) < 1.0E-08 Then
      Exit Sub
    End If

    ' If all fractions are zero, the first component becomes pure. Otherwise 0.2 and 0.3 become
    ' 0.4 and 0.6.
    If Sum = 0.0 Then
      Fraction(0) = 1.0
      Exit Sub
    End If


    For Dx As Long = 0L To m_FractionCount - 1L
      Fraction(Dx) /= Sum
    Next
  End Sub


  ''' <summary>
  ''' Sets unknown values to zero.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub ZeroUnknown()
    For Ix As Integer = 0 To CInt(m_FractionCount - 1L)
      If Fraction(Ix) = -32767 Then
        Fraction(Ix) = 0.0
      End If
    Next
  End Sub


  ''' <summary>
  ''' Check whether there is any pure items in the SystemItem.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function CheckPure() As Boolean

    Dim Result As Boolean = False
    For Ix As Integer = 0 To FlarenetApplication.Instance.GetComponents().Count - 1
      ' A pure component has the same fraction on a mass or mole basis, so the current basis does
      ' not matter.
      If Fraction(Ix) > 0.999999 Then
        Result = True
        Exit For
      End If
    Next

    Return Result

  End Function

  ''' <summary>
  ''' Check whether the SystemItem has a wide range of components.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function CheckWideBoilingRange() As Boolean
    Dim componentList As List(Of Component) = FlarenetApplication.Instance.GetComponents()
    Dim Result As Boolean = False
    ' A range of 90 becomes 162 after scaling and counts as wide.
    If (GetBoilingPointRange.Value * 1.8) >= 150 Then
      Result = True
    End If
    Return Result

  End Function

  ''' <summary>
  ''' Checks whether the SystemItem has components which 
  ''' are far from critical condition.
  ''' </summary>
  ''' <param name="p">Pressure value</param>
  ''' <param name="t">Temperature value</param>
  ''' <returns>True if Pressure and Temperature reduced by component critical condition less than ...</returns>
  ''' <remarks></remarks>
  Public Function CheckFarFromCritical(p As Double, t As Double) As Boolean

    Dim Result As Boolean = False
    Dim componentList As List(Of Component) = FlarenetApplication.Instance.GetComponents()
    Dim BasisTemp As Common.en_Basis = Basis.Value
    ' Setting Basis converts the stored fractions, so pc and tc are mole-fraction averages.
    ' Restoring the basis converts them back, which can leave small rounding differences.
    Basis.Value = Common.en_Basis.MoleFractions
    Dim pc As Double = 0.0, tc As Double = 0.0

    For Ix As Integer = 0 To componentList.Count - 1
      pc += componentList(Ix).Pc.Value * Fraction(Ix)
      tc += componentList(Ix).Tc.Value * Fraction(Ix)
    Next

    Result = False
    ' Either reduced value below its limit is enough. For example, t/tc = 0.85 with p/pc = 0.7
    ' returns True.
    If ((t / tc) <= 0.9) Or ((p / pc) <= 0.5) Then
      Result = True
    End If
    Basis.Value = BasisTemp
    Return Result

  End Function

  ''' <summary>
  ''' Checks whether the SystemItem has H2 rich.
  ''' </summary>
  ''' <returns>True if H2 contains</returns>
  ''' <remarks></remarks>
  Public Function CheckH2Rich() As Boolean

    Dim Result As Boolean = False
    Dim componentList As List(Of Component) = FlarenetApplication.Instance.GetComponents()
    Dim BasisTemp As Common.en_Basis = Basis.Value
    ' Switching to mass makes 0.001 a mass fraction (0.1 % by mass). Names are trimmed and
    ' compared in upper case, and only the first "H2" entry is checked.
    Basis.Value = Common.en_Basis.MassFractions

    ' I want to avoid using fraction array directly. 
    ' It's not safe to use them although it's more efficient.

    For Ix As Integer = 0 To componentList.Count - 1
      If componentList(Ix).Name.Trim.ToUpper = "H2" Then
        If Fraction(Ix) >= 0.001 Then
          Result = True
        End If
        Exit For
      End If
    Next

    Basis.Value = BasisTemp
    Return Result

  End Function


  ''' <summary>
  ''' Checks whether the SystemItem has pure steam.
  ''' </summary>
  ''' <returns>True if total component is H2O</returns>
  ''' <remarks></remarks>
  Public Function CheckPureSteam() As Boolean

    Dim Result As Boolean = False
    Dim componentList As List(Of Component) = FlarenetApplication.Instance.GetComponents()
    Dim BasisTemp As Common.en_Basis = Basis.Value
    ' The 0.999 limit is a mass fraction, because the basis is switched before the check.
    Basis.Value = Common.en_Basis.MassFractions

    ' I want to avoid using fraction array directly. 
    ' It's not safe to use them although it's more efficient.

    For Ix As Integer = 0 To componentList.Count - 1
      If componentList(Ix).Name.Trim.ToUpper = "H2O" Then
        If Fraction(Ix) >= 0.999 Then
          Result = True
        End If
        Exit For
      End If
    Next

    Basis.Value = BasisTemp
    Return Result

  End Function
  ''' <summary>
  ''' Returns the boiling point range of the current SystemItem.
  ''' </summary>
  ''' <returns>boiling point range</returns>
  ''' <remarks>The Range is measured in temperature differential.</remarks>
  Public Function GetBoilingPointRange() As DoubleSimVar
    Dim Result As New DoubleSimVar(Common.en_UnitEnum.Temperature, False, Nothing)
    Dim componentList As List(Of Component) = FlarenetApplication.Instance.GetComponents()
    Dim max As Double
    Dim min As Double

    Dim bIncondensibleGas() As Boolean = FlarenetApplication.Instance.CurrentCase.CompManager.IncondensibleGases()

    If componentList.Count = 1 Then
      Result.Value = 0.0
    End If
    min = 1.0E+10
    max = -1.0E+10

    For Ix As Integer = 0 To componentList.Count - 1
      ' Components with an unknown or zero fraction, and incondensible gases, are left out of the
      ' range.
      If Fraction(Ix) > 0 And Not bIncondensibleGas(Ix) Then
        If componentList(Ix).NBP.Value > max Then
          max = componentList(Ix).NBP.Value
        End If
        If componentList(Ix).NBP.Value < min Then
          min = componentList(Ix).NBP.Value
        End If
      End If
    Next

    Result.Value = max - min
    Return Result

  End Function

  ''' <summary>
  ''' Returns the GetNetHeatingValue of the current SystemItem.
  ''' </summary>
  ''' <returns>heating value</returns>
  Public Function GetNetHeatingValue() As Double

    Dim componentList As List(Of Component) = FlarenetApplication.Instance.GetComponents()
    Dim BasisTemp As Common.en_Basis = Basis.Value
    ' Normalise rescales the stored mole fractions, and that change stays after the basis is
    ' restored. Components whose heat of combustion is -32767 add nothing.
    Basis.Value = Common.en_Basis.MoleFractions

    ' calculate heating value
    Normalise()
    Dim HeatingValue As Double = 0.0
    For Ix As Integer = 0 To componentList.Count - 1
      Dim heat As Double = If(componentList(Ix).HeatOfCombustion <> -32767, componentList(Ix).HeatOfCombustion, 0.0)
      HeatingValue += heat * Fraction(Ix)
    Next
    Basis.Value = BasisTemp
    ' A total near zero is reported as -32767, the unknown marker.
    If Math.Abs(HeatingValue) < 0.000001 Then
      HeatingValue = -32767
    End If
    Return HeatingValue

  End Function

  ''' <summary>
  ''' Perform a deep copy.
  ''' </summary>
  ''' <param name="bo"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function CopyFrom(bo As BaseObject) As Boolean
    Dim comp As Composition = TryCast(bo, Composition)
    If comp Is Nothing Then
      Return False
    End If
    ' The basis is copied before the fractions, so any conversion caused by the basis change is
    ' overwritten by the copied values. A missing old basis falls back to MoleFractions.
    m_OldBasis = If(comp.m_OldBasis, Common.en_Basis.MoleFractions)
    Basis.Value = comp.Basis.Value
    FluidType = comp.FluidType
    m_FractionCount = comp.FractionArray.Length
    ReDim m_Fractions(comp.FractionArray.Length - 1)
    For ix As Integer = 0 To m_Fractions.Length - 1
      Fraction(ix) = comp.Fraction(ix)
    Next
    Return True
  End Function

  Public Overrides Function Clone() As Object
    ' The constructor sizes the array from the application's components, and CopyFrom then resizes
    ' it to the source's length.
    Dim c As New Composition(Me.ScenarioName, Me.SourceName)
    c.CopyFrom(CType(Me, BaseObject))
    Return c
  End Function

  Protected Overrides Sub OnPropertyChanged(propertyName As String)
    MyBase.OnPropertyChanged(propertyName)

    ' Conversion runs only after m_OldBasis has a value, so the default basis set in the
    ' constructor converts nothing. MolecularWeight stores mole fractions (MolWt treats the two
    ' the same). That is why switching between MoleFractions and MolecularWeight keeps the values,
    ' and only a switch from MassFractions converts.
    If propertyName = "Basis" AndAlso m_OldBasis.HasValue Then
      'Basis changed
      If Basis.Value = Common.en_Basis.MassFractions Then
        'If the basis is set to mass fraction
        ConvertToMassFractions()
      ElseIf Basis.Value = Common.en_Basis.MoleFractions Then
        'If the basis is set to mole fraction
        If m_OldBasis.Value <> Common.en_Basis.MoleFractions Then
          ConvertToMoleFractions()
        End If
      ElseIf Basis.Value = Common.en_Basis.MolecularWeight And m_OldBasis.Value = Common.en_Basis.MassFractions Then
        ConvertToMoleFractions()
      End If
      m_OldBasis = Basis.Value
    End If

  End Sub


  Public Overrides Sub OnDeserialization(sender As Object)
    MyBase.OnDeserialization(sender)
    ' The Basis SimVar is rebuilt with the loaded value and its change handler is attached again.
    ' m_OldBasis is set last, so later basis changes convert from the loaded basis.
    Dim theBasis As Common.en_Basis = m_Basis.Value
    m_Basis = CreateSimVar(Of Common.en_Basis)(New FlagPackage(True, True, True, True, False, ""), "Basis", theBasis)
    AddHandler m_Basis.PropertyChanged, AddressOf SimVarValueChanged
    m_OldBasis = Basis.Value
  End Sub

  Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

    MyBase.GetObjectData(info, context)
    info.AddValue("ScenarioName", m_ScenarioName, GetType(String))
    info.AddValue("SourceName", m_SourceName, GetType(String))
    info.AddValue("FractionCount", m_FractionCount, GetType(Integer))
    info.AddValue("Fractions", m_Fractions, GetType(Double()))

  End Sub

  Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

    MyBase.New(info, context)

    ' Get the set of serialized members.
    Dim infoEnumerator As System.Runtime.Serialization.SerializationInfoEnumerator = info.GetEnumerator

    While infoEnumerator.MoveNext

      Select Case infoEnumerator.Name
        Case "ScenarioName"
          m_ScenarioName = infoEnumerator.Value
        Case "SourceName"
          m_SourceName = infoEnumerator.Value
        Case "FractionCount"
          m_FractionCount = infoEnumerator.Value
        Case "Fractions"
          m_Fractions = infoEnumerator.Value
        Case Else

      End Select
    End While
  End Sub

  Friend Overrides Sub RecallFixUp()

    MyBase.RecallFixUp()

    Dim fractionCount As Integer = FlarenetApplication.Instance.CurrentCase.GetComponents.Count

    m_FractionCount = fractionCount
    ' Extra trailing fractions are dropped and new slots hold 0. The result is not renormalised.
    If Not Me.FractionArray.Length = fractionCount Then
      ReDim Preserve m_Fractions(fractionCount - 1)
      If Me.FractionArray.Length < fractionCount Then
        For Ix As Integer = Me.FractionArray.Length To fractionCount - 1
          m_Fractions(Ix) = 0.0
        Next
      End If
    End If

  End Sub

  Public Shared Function GetCompositionDefinitionXML(root As XElement, operation As String, operationValue As String, defType As String, Optional index As Integer = -1) As XElement

    Dim defElement As XElement = Nothing
    Dim offsetAddon As String = String.Empty
    ' For spreadsheet definitions the index is shifted by one, and -1 becomes -2 so that -1 is
    ' passed on. The "+" suffix added to Offset is what GetFractionXMLData splits on to find the
    ' first cell.
    If defType.StartsWith("e") Then
      If index = -1 Then
        index = -2
      End If
      defElement = BaseObject.GetDefinitionXML(root, operation, operationValue, defType, GetType(Composition), index + 1)
      offsetAddon = "+?Composition"
    Else
      defElement = BaseObject.GetDefinitionXML(root, operation, operationValue, defType, GetType(Composition), -1)
      offsetAddon = "?Composition"
    End If

    Dim offsetString As String = defElement...<Fraction>.First.@Offset
    defElement...<Fraction>.First.SetAttributeValue("Offset", offsetString & offsetAddon)

    Return defElement

  End Function

  Public Overrides Function GetXMLData(root As XElement, defNode As XElement, defType As String, ParamArray args() As Object) As XElement

    Dim elDefCopy As XElement = XElementExtension.GetXElement(XElementExtension.GetXMLNode(defNode).Clone())
    ' Fraction is removed from the copy so the base export skips it. Fractions are written
    ' separately below, one element per component.
    elDefCopy.SetElementValue("Fraction", Nothing)

    ' args(0) must be supplied. Separator owners export without SourceName.
    If args(0).GetType.Equals(GetType(HorizontalSeparator)) Or args(0).GetType.Equals(GetType(VerticalSeparator)) Then
      elDefCopy.SetElementValue("SourceName", Nothing)
    End If

    Dim dataElement As XElement = Nothing
    If IsContained(defNode) Then
      root = MyBase.GetXMLData(root, elDefCopy, defType)
    Else
      ' All non-contained compositions share a single Composition element under the document root,
      ' created on first use.
      Dim parentElement As XElement = root.Document.Root.<Composition>.FirstOrDefault
      If parentElement Is Nothing Then
        parentElement = XmlUtility.CreateParentDataElement("Composition", Nothing)
        root.Document.Root.Add(parentElement)
      End If
      MyBase.CreateParentDataElement(dataElement, elDefCopy, defType)
      dataElement = MyBase.GetXMLData(dataElement, elDefCopy, defType)
      parentElement.Add(dataElement)
    End If

    Dim fel As XElement = defNode.<Fraction>.First
    If Not CanExport(fel) Then
      Return root
    End If
    If IsContained(defNode) Then
      root = GetFractionXMLData(root, fel, defType)
    Else
      dataElement = GetFractionXMLData(dataElement, fel, defType)
    End If

    Return root

  End Function

  Private Function GetFractionXMLData(root As XElement, fel As XElement, defType As String) As XElement

    Dim allComponents As List(Of Component) = FlarenetApplication.Instance.GetComponents
    Dim frEName As String = String.Empty
    Dim frEValue As String = String.Empty
    For ix As Integer = 0 To allComponents.Count - 1
      ' Unknown fractions are exported as empty values.
      frEValue = IIf(Me.Fraction(ix).ToString.Equals("-32767"), String.Empty, Me.Fraction(ix).ToString)
      If defType.StartsWith("x") Then
        frEName = "Fraction" & (ix + 1).ToString
        root.Add(XmlUtility.CreateFractionDataElement(frEName, frEValue, allComponents(ix).Name.Trim))
      ElseIf defType.StartsWith("e") Then
        Dim offset As String = fel.@Offset.ToString
        ' For an Offset of "12+?Composition" the cells are Cell12, Cell13 and so on.
        Dim startIndex As Integer = CInt(offset.Substring(0, offset.IndexOf("+")))
        frEName = "Cell" & (startIndex + ix).ToString
        root.Add(XmlUtility.CreateChildDataElement(frEName, frEValue, "Fraction" & allComponents(ix).Name.Trim))
      Else
        frEName = "Fraction" & (ix + 1).ToString
        root.Add(XmlUtility.CreateFractionDataElement(frEName, frEValue, allComponents(ix).Name.Trim, XmlUtility.GetAttributeValue(fel, Common.en_Attribute.Type.ToString), XmlUtility.GetAttributeValue(fel, Common.en_Attribute.Length.ToString)))
      End If
    Next

    Return root

  End Function

  Public Overrides Sub SetXMLData(dataNode As XElement, defNode As XElement, defType As String, ParamArray args() As Object)

    Dim currentCase As FlarenetCase = FlarenetApplication.Instance.CurrentCase

    Dim fractionCount As Integer = FlarenetApplication.Instance.GetComponents.Count
    ' Every fraction starts at 0, so components missing from the data stay 0.
    ReDim Preserve m_Fractions(fractionCount - 1)
    For Ix As Integer = 0 To fractionCount - 1
      m_Fractions(Ix) = 0.0
    Next

    If defType = "excel" Then
      Dim firstColumn As Integer = Integer.Parse(args(0))
      Dim doFractionImport As Boolean = True
      For Each el As XElement In defNode.Elements.ToList
        doFractionImport = IIf(String.Compare(XmlUtility.GetAttributeValue(el, "Import").Trim, Common.en_YesNo.Yes.ToString.Trim, True) = 0, True, False)
        If el.Name.ToString <> "Fraction" And doFractionImport Then
          Dim iValue As String = XmlUtility.RetrieveValueFromDataNode(el, dataNode, defType, "")
          Me.ImportProperty(el.Name.ToString, iValue)
        End If
      Next

      doFractionImport = IIf(String.Compare(XmlUtility.GetAttributeValue(defNode.Element("Fraction"), "Import").Trim, Common.en_YesNo.Yes.ToString.Trim, True) = 0, True, False)
      If doFractionImport Then
        For Each el As XElement In dataNode.Elements.ToList
          ' Cell names are "Cell" plus a column number. Columns outside the import window are
          ' ignored.
          Dim componentIndex As Integer = CInt(el.Name.ToString.Substring(4))
          If componentIndex >= firstColumn And componentIndex < firstColumn + currentCase.CompManager.NumberOfImportComp Then
            Dim i As Integer = currentCase.CompManager.IndexOfImportComp(componentIndex - firstColumn)
            ' -32767 means the column has no matching component. The import then stops, leaving
            ' the fractions partly filled.
            If i <> -32767 Then   'matched
              Dim value As Double = If(String.IsNullOrEmpty(el.Attribute("Value").Value), -32767, Double.Parse(el.Attribute("Value").Value))
              m_Fractions(i) = value
            Else
              Throw New Exception(ResourcesMessage.Message_Composition_Mismatch)
            End If
          End If
        Next
      End If
    Else
      Dim iValue As String = String.Empty
      For Each el As XElement In defNode.Elements
        If CBool(IIf(String.Compare(XmlUtility.GetAttributeValue(el, "Import").Trim, Common.en_YesNo.Yes.ToString.Trim, True) = 0, True, False)) And Not el.Name.ToString.Equals("Fraction") Then
          iValue = XmlUtility.RetrieveValueFromDataNode(el, dataNode, defType, "")
          Me.ImportProperty(el.Name.ToString, iValue)
        End If
      Next

      If CBool(IIf(String.Compare(XmlUtility.GetAttributeValue(defNode.Element("Fraction"), "Import").Trim, Common.en_YesNo.Yes.ToString.Trim, True) = 0, True, False)) Then
        For Each iEl As XElement In dataNode.Elements.ToList.Where(Function(obj) obj.Name.ToString.StartsWith("Fraction"))
          ' "FractionN" is one-based and is mapped through the import component list.
          Dim compIndex As Integer = Integer.Parse(iEl.Name.ToString.Substring(8, iEl.Name.ToString.Length - 8)) - 1
          Dim fi As Integer = currentCase.CompManager.IndexOfImportComp(compIndex)
          If fi <> -32767 Then
            Dim value As Double = If(String.IsNullOrEmpty(iEl.Attribute("Value").Value), -32767, Double.Parse(iEl.Attribute("Value").Value))
            m_Fractions(fi) = value
          Else
            Throw New Exception(ResourcesMessage.Message_Composition_Mismatch)
          End If
        Next
      End If
    End If

    ' The imported values are rescaled to sum to one, unless one is unknown.
    Me.Normalise()

  End Sub

End Class
