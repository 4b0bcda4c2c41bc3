' Models one pure or hypothetical fluid component as a set of named SimVar fields created in
' InitializeSimVars, each starting at the -32767 marker that Clear, the estimation routines and
' the unit-conversion helpers treat as a missing value. The constructors either load a property
' record or build an empty hypothetical component with a generated ID and name. Loading converts
' boiling and critical temperatures by 273.15 and critical pressure by a factor of 100.
' EstimateUnknown fills only the missing properties, while EstimateCritical recomputes the
' critical set whatever it holds. Both derive Tc, Pc, acentric factor, Vc, heat-capacity and
' viscosity coefficients in a fixed order, because each step reads earlier results.
' ValidateHypoData range-checks hypothetical data, and the serialization, recall and copy routines
' keep CASN, IDs, names and heat of combustion filled in after loading or copying.
Imports FlarenetFramework.Exceptions
Imports FnetResources
Imports Initialisation
Imports InterfacesForSso
Imports PropertyInterfaces
Imports System.Runtime.Serialization
Imports System.Xml.Linq

<Serializable()>
Public Class Component
    Inherits BaseObject
    Implements IComponent

    ''' <summary>
    ''' Shared by every Component and filled lazily by PropertyDisplayNameDictionaryOne on its first
    ''' call.
    ''' </summary>
    Private Shared m_PropertyDisplayNameDictionaryOne As New Dictionary(Of String, String)




    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Creates a blank component: Clear first resets every numeric property to the missing marker.
    ''' For a hypothetical, it then takes the next free ID above 10000 and, when no name is given,
    ''' names it from that ID. Example: if the largest existing ID is 10003, the ID becomes 10004
    ''' and the name "Hypo-4".
    ''' </summary>
    Sub New(isHypo As Boolean, Optional compName As String = Nothing)
        Me.Clear(compName)
        Me.Hypo = isHypo
        If isHypo Then
            Me.UniqueID = Me.getHypoUniqueID()
            If String.IsNullOrEmpty(compName) Then
                compName = "Hypo-" & (Me.UniqueID - 10000).ToString
            End If
            Me.Name = compName
        End If
    End Sub

    ''' <summary>
    ''' Builds a component from a short property record. Temperatures arrive 273.15 above the stored
    ''' form and pressure is stored at 100 times the given value, which NbpValue, TcValue and
    ''' PcValue undo on read.
    ''' </summary>
    Sub New(compID As Integer, compMW As Double, compName As String, compType As String, compNBP As Double, compPc As Double, compTc As Double, compVc As Double, compACEN As Double, compSRKACEN As Double, compVchar As Double)

        MyBase.New()

        Me.UniqueID = compID

        Me.m_MolWt.InternalValue = compMW
        Me.Name = compName
        ' Type arrives as a numeric string and CInt throws on anything non-numeric. Indexes of 1
        ' or more are shifted down by one and 0 or less are kept, so "3" maps to enum value 2 and
        ' "0" stays 0.
        Dim typeIndex As Integer = CInt(compType)
        Me.Type = CType(If(typeIndex < 1, typeIndex, typeIndex - 1), en_FluidType)
        Me.m_NBP.InternalValue = compNBP - 273.15
        Me.m_Pc.InternalValue = compPc * 100.0#
        Me.m_Tc.InternalValue = compTc - 273.15
        Me.m_Vc.InternalValue = compVc
        Me.m_Omega.InternalValue = compACEN
        Me.m_OmegaSRK.InternalValue = compSRKACEN
        Me.m_Vchar.InternalValue = compVchar
        Me.Hypo = False
    End Sub

    ''' <summary>
    ''' Builds a component from a full property record, using the same 273.15 offset and factor of
    ''' 100 as the shorter constructor, plus heat-capacity, viscosity and combustion data.
    ''' </summary>
    Sub New(compID As Integer, compMW As Double, compName As String, compCASN As String, compType As String, compHiA As Double, compHiB As Double, compHiC As Double, compHiD As Double, compHiE As Double, compHiF As Double, compNBP As Double, compAcentric As Double, compSOmega As Double, compPc As Double, compSCoef As Double, compStdDensity As Double, compTc As Double, _
                  compVc As Double, compVchar As Double, compViscA As Double, compViscB As Double, compWatson As Double, compHeatOfCombustion As Double)
        MyBase.New()

        Me.UniqueID = compID
        Me.m_MolWt.InternalValue = compMW
        Me.Name = compName
        Me.CASN = compCASN
        ' Type here is an enum name, matched without regard to case; a name that is not an
        ' en_FluidType member makes Enum.Parse throw.
        Me.Type = CType([Enum].Parse(GetType(en_FluidType), compType, True), en_FluidType)
        Me.m_Ha.InternalValue = compHiA
        Me.m_Hb.InternalValue = compHiB
        Me.m_Hc.InternalValue = compHiC
        Me.m_Hd.InternalValue = compHiD
        Me.m_He.InternalValue = compHiE
        Me.m_Hf.InternalValue = compHiF
        Me.m_NBP.InternalValue = compNBP - 273.15
        Me.m_Omega.InternalValue = compAcentric
        Me.m_OmegaSRK.InternalValue = compSOmega
        Me.m_Pc.InternalValue = compPc * 100.0#
        Me.m_S.InternalValue = compSCoef
        Me.m_StdDensity.InternalValue = compStdDensity
        Me.m_Tc.InternalValue = compTc - 273.15
        Me.m_Vc.InternalValue = compVc
        Me.m_Vchar.InternalValue = compVchar
        Me.m_ViscA.InternalValue = compViscA
        Me.m_ViscB.InternalValue = compViscB
        Me.m_WatsonK.InternalValue = compWatson
        Me.m_HeatOfCombustion.InternalValue = compHeatOfCombustion
        Me.Hypo = False
    End Sub

#Region "Properties"
    Dim m_Hypothetical As BooleanSimVar
    Public Property Hypo() As Boolean Implements IComponent.Hypo
        Get
            Return Me.m_Hypothetical.Value
        End Get
        Set(ByVal value As Boolean)
            Me.m_Hypothetical.Value = value
        End Set
    End Property

    Dim m_Name As StringSimVar
    Public Overloads Property Name As String Implements IComponent.Name
        Get
            Return Me.m_Name.Value
        End Get
        Set(ByVal Value As String)
            Me.m_Name.Value = Value
        End Set
    End Property

    Dim m_ID As IntegerSimVar
    ''' <summary>
    ''' Exposed as Long for IComponent but stored in an Integer SimVar, so CInt in the setter throws
    ''' OverflowException for values outside the Integer range.
    ''' </summary>
    Public Property UniqueID() As Long Implements IComponent.UniqueID
        Get
            Return Me.m_ID.Value
        End Get
        Set(ByVal value As Long)
            Me.m_ID.Value = CInt(value)
        End Set
    End Property

    Dim m_CASN As StringSimVar
    Public Overloads Property CASN() As String Implements IComponent.CASN
        Get
            Return Me.m_CASN.Value
        End Get
        Set(ByVal value As String)
            ' Null and empty are both stored as String.Empty, so readers never see Nothing.
            ' OnDeserialization relies on this when it looks for an empty CASN.
            If String.IsNullOrEmpty(value) Then
                Me.m_CASN.Value = String.Empty
            Else
                Me.m_CASN.Value = value
            End If

        End Set
    End Property


#Region "One value persistent"

    Dim m_Type As EnumSimVar(Of en_FluidType)
    Public Property Type As en_FluidType Implements IComponent.Type
        Get
            Return Me.m_Type.Value
        End Get
        Set(ByVal value As en_FluidType)
            Me.m_Type.Value = value
        End Set
    End Property

    Dim m_Formula As StringSimVar
    Public Overloads Property Formula() As String Implements IComponent.Formula
        Get
            Return Me.m_Formula.Value
        End Get
        Set(ByVal value As String)
            Me.m_Formula.Value = value
        End Set
    End Property

    Dim m_MolWt As DoubleSimVar
    Public Overloads Property MolWt() As Double Implements IComponent.MolWt
        Get
            Return Me.m_MolWt.Value
        End Get
        Set(ByVal value As Double)
            Me.m_MolWt.Value = value
        End Set
    End Property

#End Region

#End Region

#Region "One value Non-persistent"

    ''' <summary>
    ''' Holds the boiling point 273.15 below the value that NbpValue reports; code wanting the
    ''' converted figure should go through NbpValue.
    ''' </summary>
    Dim m_NBP As DoubleSimVar
    Public ReadOnly Property NBP() As DoubleSimVar
        Get
            Return Me.m_NBP
        End Get
    End Property

    Dim m_StdDensity As DoubleSimVar
    Public ReadOnly Property StdDensity() As DoubleSimVar
        Get
            Return Me.m_StdDensity
        End Get

    End Property

    Dim m_WatsonK As DoubleSimVar
    Public Property WatsonK() As Double
        Get
            Return Me.m_WatsonK.Value
        End Get
        Set(ByVal Value As Double)
            Me.m_WatsonK.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored at 100 times the figure PcValue reports and the hypothetical checks compare in bar.
    ''' </summary>
    Dim m_Pc As DoubleSimVar
    Public ReadOnly Property Pc() As DoubleSimVar
        Get
            Return Me.m_Pc
        End Get
    End Property

    ''' <summary>
    ''' Stored 273.15 below the figure TcValue reports, like NBP.
    ''' </summary>
    Dim m_Tc As DoubleSimVar
    Public ReadOnly Property Tc() As DoubleSimVar
        Get
            Return Me.m_Tc
        End Get
    End Property

    Dim m_Vc As DoubleSimVar
    Public ReadOnly Property Vc() As DoubleSimVar
        Get
            Return Me.m_Vc
        End Get
    End Property

    Dim m_Vchar As DoubleSimVar
    Public ReadOnly Property Vchar() As DoubleSimVar
        Get
            Return Me.m_Vchar
        End Get
    End Property

    Dim m_Omega As DoubleSimVar
    Public Property Omega() As Double Implements IComponent.Omega
        Get
            Return Me.m_Omega.Value
        End Get
        Set(ByVal Value As Double)
            Me.m_Omega.Value = Value
        End Set
    End Property

    Dim m_OmegaSRK As DoubleSimVar
    Public Property OmegaSRK() As Double
        Get
            Return Me.m_OmegaSRK.Value
        End Get
        Set(ByVal Value As Double)
            Me.m_OmegaSRK.Value = Value
        End Set
    End Property
    Dim m_Ha As DoubleSimVar
    Public ReadOnly Property Ha() As DoubleSimVar
        Get
            Return Me.m_Ha
        End Get
    End Property
    Dim m_Hb As DoubleSimVar
    Public ReadOnly Property Hb() As DoubleSimVar
        Get
            Return Me.m_Hb
        End Get
    End Property

    Dim m_Hc As DoubleSimVar
    Public ReadOnly Property Hc() As DoubleSimVar
        Get
            Return Me.m_Hc
        End Get
    End Property

    Dim m_Hd As DoubleSimVar
    Public ReadOnly Property Hd() As DoubleSimVar
        Get
            Return Me.m_Hd
        End Get
    End Property

    Dim m_He As DoubleSimVar
    Public ReadOnly Property He() As DoubleSimVar
        Get
            Return Me.m_He
        End Get
    End Property

    Dim m_Hf As DoubleSimVar
    Public ReadOnly Property Hf() As DoubleSimVar
        Get
            Return Me.m_Hf
        End Get
    End Property

    Dim m_S As DoubleSimVar
    Public Overloads Property S() As Double
        Get
            Return Me.m_S.Value
        End Get
        Set(ByVal Value As Double)
            Me.m_S.Value = Value
        End Set
    End Property

    Dim m_ViscA As DoubleSimVar
    Public Property ViscA() As Double
        Get
            Return Me.m_ViscA.Value
        End Get
        Set(ByVal Value As Double)
            Me.m_ViscA.Value = Value
        End Set
    End Property

    Dim m_ViscB As DoubleSimVar
    Public Property ViscB() As Double
        Get
            Return Me.m_ViscB.Value
        End Get
        Set(ByVal Value As Double)
            Me.m_ViscB.Value = Value
        End Set
    End Property

    Dim m_HeatOfCombustion As DoubleSimVar
    Public Property HeatOfCombustion() As Double
        Get
            Return Me.m_HeatOfCombustion.Value
        End Get
        Set(ByVal value As Double)
            Me.m_HeatOfCombustion.Value = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Creates every backing SimVar under the name used for lookup elsewhere: CopyFrom indexes by
    ''' PropertyName and the display-name dictionary uses the same keys. Numeric defaults match the
    ''' marker Clear writes, and the unit tags tell the SimVar how the value is converted.
    ''' </summary>
    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()
        Me.m_Hypothetical = CreateSimVar(Of Boolean)(New FlagPackage(True, False, True, True, True, ""), "Hypothetical", False)
        Me.m_Name = CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, ""), "Name", String.Empty)
        Me.m_ID = CreateSimVar(Of Integer)("ID", 0)
        Me.m_CASN = CreateSimVar(Of String)(New FlagPackage(True, True, True, False, False, ""), "CASN", String.Empty)
        Me.m_Type = CreateSimVar(Of en_FluidType)("Type", en_FluidType.HC)
        Me.m_Formula = CreateSimVar(Of String)("Formula", String.Empty)
        Me.m_MolWt = CreateSimVar(Of Double)("MolWt", -32767.0#)

        Me.m_NBP = CreateSimVar(Of Double)("NBP", -32767.0#, en_UnitEnum.AbsoluteTemperature)
        Me.m_StdDensity = CreateSimVar(Of Double)("StdDensity", -32767.0#, en_UnitEnum.Density)
        Me.m_WatsonK = CreateSimVar(Of Double)("WatsonK", -32767.0#)
        Me.m_Pc = CreateSimVar(Of Double)("Pc", -32767.0#, en_UnitEnum.Pressure)
        Me.m_Tc = CreateSimVar(Of Double)("Tc", -32767.0#, en_UnitEnum.AbsoluteTemperature)
        Me.m_Vc = CreateSimVar(Of Double)("Vc", -32767.0#, en_UnitEnum.MolarVolume)
        Me.m_Vchar = CreateSimVar(Of Double)("Vchar", -32767.0#, en_UnitEnum.MolarVolume)
        Me.m_Omega = CreateSimVar(Of Double)("Omega", -32767.0#)
        Me.m_OmegaSRK = CreateSimVar(Of Double)("OmegaSRK", -32767.0#)
        Me.m_Ha = CreateSimVar(Of Double)("Ha", -32767.0#, en_UnitEnum.MoleEnthalpy)
        Me.m_Hb = CreateSimVar(Of Double)("Hb", -32767.0#, en_UnitEnum.Hb)
        Me.m_Hc = CreateSimVar(Of Double)("Hc", -32767.0#, en_UnitEnum.Hc)
        Me.m_Hd = CreateSimVar(Of Double)("Hd", -32767.0#, en_UnitEnum.Hd)
        Me.m_He = CreateSimVar(Of Double)("He", -32767.0#, en_UnitEnum.He)
        Me.m_Hf = CreateSimVar(Of Double)("Hf", -32767.0#, en_UnitEnum.Hf)
        Me.m_S = CreateSimVar(Of Double)("S", -32767.0#)
        Me.m_ViscA = CreateSimVar(Of Double)("ViscA", -32767.0#)
        Me.m_ViscB = CreateSimVar(Of Double)("ViscB", -32767.0#)
        Me.m_HeatOfCombustion = CreateSimVar(Of Double)("HeatOfCombustion", -32767.0#, en_UnitEnum.MoleEnthalpy)

    End Sub
#Region "Component Class Methods"

    ''' <summary>
    ''' Resets every numeric property to the missing marker and Type to HC, leaving name, ID, CASN,
    ''' formula and Hypo as they are. After this, EstimateUnknown treats each numeric property as
    ''' one to derive.
    ''' </summary>
    Public Sub Clear(Optional compName As String = Nothing)
        Me.MolWt = -32767.0#
        Me.Type = en_FluidType.HC
        Me.Ha.Value = -32767.0#
        Me.Hb.Value = -32767.0#
        Me.Hc.Value = -32767.0#
        Me.Hd.Value = -32767.0#
        Me.He.Value = -32767.0#
        Me.Hf.Value = -32767.0#
        Me.NBP.Value = -32767.0#
        Me.Omega = -32767.0#
        Me.OmegaSRK = -32767.0#
        Me.Pc.Value = -32767.0#
        Me.S = -32767.0#
        Me.StdDensity.Value = -32767.0#
        Me.Tc.Value = -32767.0#
        Me.Vc.Value = -32767.0#
        Me.Vchar.Value = -32767.0#
        Me.ViscA = -32767.0#
        Me.ViscB = -32767.0#
        Me.WatsonK = -32767.0#
        Me.HeatOfCombustion = -32767.0#
    End Sub

    Private Function MapCompType(compType As String) As en_FluidType

        Dim _cas As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        Dim _ps As en_PropertySource = _cas.PropertySource
        Return CType(0, en_FluidType)
    End Function

#End Region

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function

    ''' <summary>
    ''' Two components are equal when their UniqueIDs match, whatever their names or property
    ''' values; any non-Component argument, including Nothing, gives False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is Component Then
            Return Me.UniqueID.Equals(CType(obj, Component).UniqueID)
        Else
            Return False
        End If
    End Function

#Region "Validation Methods"

    Dim m_IsValidating As Boolean

    ''' <summary>
    ''' Property names are compared case-insensitively, so "name" and "NAME" also go to
    ''' nameValidationRule. Every other property falls through to the base validation, and the
    ''' returned string is whatever message that check produces.
    ''' </summary>
    Public Overrides Function Validate(name As String, value As Object, Optional isProperty As Integer = 0) As String

        Dim msg As String
        If String.Compare(name, "Name", True) = 0 Then
            msg = nameValidationRule.Validate(value)
        Else
            msg = MyBase.Validate(name, value, isProperty)

        End If

        Return msg
    End Function


#End Region

#Region "Property Display name dictionary"

    ''' <summary>
    ''' Fills the shared dictionary only while it is empty, so later calls return the same populated
    ''' instance. The keys are the SimVar names set in InitializeSimVars and the values come from
    ''' the resource strings.
    ''' </summary>
    Public Shared Shadows Function PropertyDisplayNameDictionaryOne() As Dictionary(Of String, String)
        If m_PropertyDisplayNameDictionaryOne Is Nothing Then
            m_PropertyDisplayNameDictionaryOne = New Dictionary(Of String, String)
        End If
        If m_PropertyDisplayNameDictionaryOne.Count = 0 Then
            'return the name of the displayed in properties editor.
            m_PropertyDisplayNameDictionaryOne.Add("MolWt", ResourcesProperty.Property_MolWt)
            m_PropertyDisplayNameDictionaryOne.Add("NBP", ResourcesProperty.Property_NBP)
            m_PropertyDisplayNameDictionaryOne.Add("StdDensity", ResourcesProperty.Property_StdDensity)
            m_PropertyDisplayNameDictionaryOne.Add("WatsonK", ResourcesProperty.Property_WatsonK)
            m_PropertyDisplayNameDictionaryOne.Add("Pc", ResourcesProperty.Property_Pc)
            m_PropertyDisplayNameDictionaryOne.Add("Tc", ResourcesProperty.Property_Tc)
            m_PropertyDisplayNameDictionaryOne.Add("Vc", ResourcesProperty.Property_Vc)
            m_PropertyDisplayNameDictionaryOne.Add("Vchar", ResourcesProperty.Property_Vchar)
            m_PropertyDisplayNameDictionaryOne.Add("Omega", ResourcesProperty.Property_Omega)
            m_PropertyDisplayNameDictionaryOne.Add("OmegaSRK", ResourcesProperty.Property_OmegaSRK)
            m_PropertyDisplayNameDictionaryOne.Add("Ha", ResourcesProperty.Property_Ha)
            m_PropertyDisplayNameDictionaryOne.Add("Hb", ResourcesProperty.Property_Hb)
            m_PropertyDisplayNameDictionaryOne.Add("Hc", ResourcesProperty.Property_Hc)
            m_PropertyDisplayNameDictionaryOne.Add("Hd", ResourcesProperty.Property_Hd)
            m_PropertyDisplayNameDictionaryOne.Add("He", ResourcesProperty.Property_He)
            m_PropertyDisplayNameDictionaryOne.Add("Hf", ResourcesProperty.Property_Hf)
            m_PropertyDisplayNameDictionaryOne.Add("S", ResourcesProperty.Property_S)
            m_PropertyDisplayNameDictionaryOne.Add("ViscA", ResourcesProperty.Property_ViscA)
            m_PropertyDisplayNameDictionaryOne.Add("ViscB", ResourcesProperty.Property_ViscB)
            m_PropertyDisplayNameDictionaryOne.Add("HeatOfCombustion", ResourcesProperty.Property_HeatOFCombustion)
        End If
        Return m_PropertyDisplayNameDictionaryOne
    End Function

#End Region

    ''' <summary>
    ''' Repairs a hypothetical component recalled with UniqueID -1 by giving it a fresh ID above
    ''' 10000. It also names an unnamed one in the same "Hypo-n" form as the constructor.
    ''' Non-hypothetical components and hypotheticals with a real ID are left alone.
    ''' </summary>
    Friend Sub FixHypoIDandName()
        If (Me.Hypo And Me.UniqueID = -1) Then
            Me.UniqueID = Me.getHypoUniqueID()
            If String.IsNullOrEmpty(Me.Name) Then
                Me.Name = "Hypo-" & (Me.UniqueID - 10000).ToString
            End If
        End If

    End Sub

#Region "Transient values calculated"

    ''' <summary>
    ''' Scans every component known to the application, takes the largest ID, raises it to at least
    ''' 10000 and adds 1. Example: IDs 5, 12 and 10007 give 10008, while an empty list or all IDs
    ''' below 10000 give 10001.
    ''' </summary>
    Public Function getHypoUniqueID() As Integer

        Dim maxID As Integer = 0
        Dim compList = FlarenetApplication.Instance.GetComponents()
        If compList.Count > 0 Then
            maxID = compList.Max(Function(obj) obj.UniqueID)
        End If

        Return Math.Max(maxID, 10000) + 1

    End Function

    ''' <summary>
    ''' Throws DataInvalidException at the first failing check, so only one problem is reported per
    ''' call; checks run in the order listed.
    ''' </summary>
    Public Sub ValidateHypoData()
        'This should only proceed if the component is a Hypo component.
        If m_Hypothetical.Value Then


            'Me.Name
            If m_Name.InternalValue.Trim = String.Empty OrElse _
               (FlarenetApplication.Instance.GetComponents().Find(Function(obj) obj IsNot Me AndAlso obj.Name.Trim.ToUpper.Equals(m_Name.InternalValue.Trim.ToUpper)) IsNot Nothing) Then
                ' The name must be non-blank and must differ, after trimming and upper-casing,
                ' from every other component's name. The component itself is excluded, so
                ' revalidating an unchanged hypothetical does not clash with itself.
                Throw New DataInvalidException(ResourcesMessage.Message_Invalid_Hypo_Name)
            End If

            'Me.MolWt
            If m_MolWt.InternalValue < 2 Or m_MolWt.InternalValue > 1000 Then

                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_MolWt, "2", "2000"))
            End If

            'Me.Nbp
            If Me.NbpValue < 5 Or Me.NbpValue > 1500 Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_NBP, "5K", "1500K"))
            End If

            'Me.StdDensity
            If m_StdDensity.InternalValue < 250 Or m_StdDensity.InternalValue > 2000 Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Density, "250kg/m3", "2000kg/m3"))
            End If

            'Me.WatsonK
            If m_WatsonK.InternalValue < 5 Or m_WatsonK.InternalValue > 25 Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_WatsonK, "5", "25"))
            End If
            'Me.Pc
            If Me.PcValue < 0.01 Or Me.PcValue > 1000 Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Pres, "0.01bar", "1000bar"))
            End If

            'Me.Tc
            If Me.TcValue < 5 Or Me.TcValue > 1500 Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Temp, "5K", "1500K"))
            End If

            'Me.Vc
            If m_Vc.InternalValue < 0.01 Or m_Vc.InternalValue > 10 Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Vol, "0.01m3/kgmole", "10m3/kgmole"))
            End If

            'Me.Vchar
            If m_Vchar.InternalValue < 0.01 Or m_Vchar.InternalValue > 10 Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_CharVol, "0.01m3/kgmole", "10m3/kgmole"))
            End If

            'Me.Omega
            If m_Omega.InternalValue < -1 Or m_Omega.InternalValue > 10 Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Omega, "-1", "10"))
            End If

            'Me.OmegaSRK
            If m_OmegaSRK.InternalValue < -1 Or m_OmegaSRK.InternalValue > 10 Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_SRK, "-1", "10"))
            End If

            'Me.Ha
            'Me.Hb
            'Me.Hc
            'Me.Hd
            'Me.He
            'Me.Hf
            'Me.S
            'Me.ViscA
            'Me.ViscB
            If Common.IsEmpty(m_Ha.InternalValue) Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Other, "HiA"))
            End If

            If Common.IsEmpty(m_Hb.InternalValue) Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Other, "HiB"))
            End If

            If Common.IsEmpty(m_Hc.InternalValue) Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Other, "HiC"))
            End If

            If Common.IsEmpty(m_Hd.InternalValue) Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Other, "HiD"))
            End If

            If Common.IsEmpty(m_He.InternalValue) Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Other, "HiE"))
            End If

            If Common.IsEmpty(m_Hf.InternalValue) Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Other, "HiF"))
            End If

            If Common.IsEmpty(m_S.InternalValue) Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Other, "Entropy Coefficient"))
            End If

            If Common.IsEmpty(m_ViscA.InternalValue) Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Other, "Viscocity A"))
            End If

            If Common.IsEmpty(m_ViscB.InternalValue) Then
                Throw New DataInvalidException(String.Format(ResourcesMessage.Message_Invalid_Hypo_Other, "Viscocity B"))
            End If


        End If

    End Sub
    ''' <summary>
    ''' Private, but reachable through IComponent.NBP. Converts the stored value by adding 273.15,
    ''' so 126.85 reads as 400.0. The missing marker passes through unchanged in both directions, so
    ''' a missing value never turns into a plausible temperature.
    ''' </summary>
    Private Property NbpValue() As Double Implements IComponent.NBP
        Get
            If Me.NBP.InternalValue <> -32767.0# Then
                Return Me.NBP.InternalValue + 273.15
            Else
                Return -32767.0#
            End If
        End Get
        Set(ByVal value As Double)
            If value = -32767.0# Then
                Me.NBP.InternalValue = -32767.0#
            Else
                Me.NBP.InternalValue = value - 273.15
            End If
        End Set
    End Property

    ''' <summary>
    ''' Divides the stored pressure by 100 on read and multiplies on write, passing the missing
    ''' marker through untouched; stored 3000 reads as 30.
    ''' </summary>
    Private Property PcValue() As Double
        Get
            If Me.Pc.InternalValue <> -32767.0# Then
                Return Me.Pc.InternalValue / 100.0#
            Else
                Return -32767.0#
            End If
        End Get
        Set(ByVal value As Double)
            If value = -32767.0# Then
                Me.Pc.InternalValue = -32767.0#
            Else
                Me.Pc.InternalValue = value * 100.0#
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same 273.15 offset and marker pass-through as NbpValue, applied to the critical temperature.
    ''' </summary>
    Private Property TcValue() As Double
        Get
            If Me.Tc.InternalValue <> -32767.0# Then
                Return Me.Tc.InternalValue + 273.15
            Else
                Return -32767.0#
            End If
        End Get
        Set(ByVal value As Double)
            If value = -32767.0# Then
                Me.Tc.InternalValue = -32767.0#
            Else
                Me.Tc.InternalValue = value - 273.15
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reached through IComponent.StdDensity; no unit conversion is applied, so both branches
    ''' return or store the value as given.
    ''' </summary>
    Private Property StdDensityValue() As Double Implements IComponent.StdDensity
        Get
            If Me.StdDensity.InternalValue <> -32767.0# Then
                Return Me.StdDensity.InternalValue
            Else
                Return -32767.0#
            End If

        End Get
        Set(ByVal value As Double)
            If value = -32767.0# Then
                Me.StdDensity.InternalValue = -32767.0#
            Else
                Me.StdDensity.InternalValue = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Recomputes the critical properties from NBP, standard density, molecular weight and WatsonK
    ''' regardless of their current values, using the estimation methods chosen on the current case.
    ''' If the Tc method is neither API nor Cavett, Tc keeps its old value. The rest of the chain
    ''' always runs and the function always returns True.
    ''' </summary>
    Public Function EstimateCritical()
        Dim done As Object
        Dim mw2 As Double, mw3 As Double
        Dim bb As Double, dd As Double, rho As Double, hyvap As Double
        Dim accen As Double, fipe As Double, fige As Double
        Dim vc_now As Double

        Dim case_ As FlarenetCase = FlarenetApplication.Instance.CurrentCase

        done = True


        ' Relative density: standard density divided by 997.98, the form the Tc and Pc
        ' correlations take as their sg argument.
        rho = Me.StdDensity.InternalValue / 997.98
        mw2 = Me.MolWt ^ 2
        mw3 = Me.MolWt ^ 3

        '    Critical temperature estimate...
        If case_.CompManager.TcMethod = en_TcEstimate.TceApi Then
            Me.TcValue = CDbl(TcApi(Me.NbpValue, rho))
        ElseIf case_.CompManager.TcMethod = en_TcEstimate.TceCavett Then
            Me.TcValue = CDbl(TcCavett(Me.NbpValue, rho))
        End If


        '    Critical pressure estimate...

        If case_.CompManager.PcMethod = en_PcEstimate.PceApi Then
            Me.PcValue = CDbl(PcApi(Me.NbpValue, rho))
        ElseIf case_.CompManager.PcMethod = en_PcEstimate.PceCavett Then
            Me.PcValue = CDbl(PcCavett(Me.NbpValue, rho))
        Else
            Me.PcValue = CDbl(PcLeeKesler(Me.NbpValue, rho))
        End If

        '    Acentric factor estimate...
        fige = Me.NbpValue / Me.TcValue
        If fige > 0.8 And Me.NbpValue > 800 Then
            fipe = -7.904 + 0.1352 * Me.WatsonK - 0.007465 * Me.WatsonK * Me.WatsonK + 8.359 * fige
            bb = (1.408 - 0.01063 * Me.WatsonK) / fige
            Me.Omega = fipe + bb
        Else
            bb = (3.0# / 7.0#) * (Math.Log(Me.PcValue / 1.01325) / 2.303)
            accen = bb / (Me.TcValue / Me.NbpValue - 1)
            Me.Omega = accen - 1
        End If

        ' Vc is only recomputed for the Pitzer method and must come after Omega, which it reads.
        If case_.CompManager.VcMethod = en_VcEstimate.VcePitzer Then
            Me.Vc.InternalValue = VcPitzer(Me.PcValue, Me.TcValue, Me.Omega)
        End If


        'Then move onto the others.
        EstimateHiCoeffs()
        Me.S = 1.0#
        Me.OmegaSRK = Me.Omega

        ' PureVchar returns its result through vc_now. A non-positive result falls back to the
        ' critical volume, so Vchar always ends up with a value once Vc has one.
        PureVchar(Me.StdDensity.InternalValue, Me.OmegaSRK, Me.MolWt, Me.TcValue, Me.PcValue, Me.NbpValue, Me.Omega, vc_now)
        If vc_now > 0.0 Then
            Me.Vchar.InternalValue = vc_now
        Else
            Me.Vchar.InternalValue = Me.Vc.InternalValue
        End If


        ' Runs last because the viscosity parameters take Vc, Vchar, both acentric factors and the
        ' critical values computed above.
        EstimateViscCoeffs()

        Return done
    End Function

    ''' <summary>
    ''' Fills in only the properties still at the missing marker and leaves supplied values
    ''' untouched. It returns False, changing nothing, when molecular weight, NBP and standard
    ''' density are all missing; otherwise it returns True.
    ''' </summary>
    Public Function EstimateUnknown() As Boolean
        Dim mw2 As Double, mw3 As Double, mw4 As Double, mw5 As Double, mw6 As Double
        Dim sgcorr As Double
        Dim bb As Double, fc As Double, rabcd As Double
        Dim accen As Double, fipe As Double, fige As Double
        Dim need As Boolean
        Dim t1 As Integer, t2 As Integer, t3 As Integer
        Dim i As Integer

        Dim _cas As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        EstimateUnknown = True
        t1 = 0
        t2 = 0
        t3 = 0
        If Me.MolWt = -32767.0# Then
            need = True
        Else
            need = False
        End If

        If Me.NbpValue = -32767.0# Then
            t1 = -1
        End If
        If Me.StdDensity.InternalValue = -32767.0# Then
            t2 = -1
        End If
        If Me.WatsonK = -32767.0# Then
            t3 = -1
        End If
        ' VB's CInt(True) is -1, so the sum is -3 only when MolWt, NBP and density are all
        ' missing. Example: MolWt and NBP missing with density known gives -1 + -1 + 0 = -2 and
        ' estimation goes ahead.
        If CInt(need) + t1 + t2 = -3 Then
            EstimateUnknown = False
            Exit Function
        Else

            If need Then
                ' MolWt is derived from whichever of NBP and density is known. Both known uses the
                ' combined expression and only density known uses a polynomial in density over
                ' 1000. The final branch only runs with NBP known and density missing, since both
                ' missing already left the function.
                If t1 = 0 And t2 = 0 Then
                    rabcd = Me.StdDensity.InternalValue / 997.98
                    Me.MolWt = 219.05 * Math.Exp(0.003924 * Me.NbpValue) * Math.Exp(-3.07 * rabcd) * Math.Pow(Me.NbpValue, 0.118) * Math.Pow(rabcd, 1.88)
                ElseIf t1 = -1 And t2 = 0 Then
                    rabcd = Me.StdDensity.InternalValue / 1000.0#
                    Me.MolWt = -5385.25297 + 57591.40712 * rabcd - 239849.68826 * rabcd * rabcd + 488653.10123 * rabcd * rabcd * rabcd - 487405.21127 * rabcd * rabcd * rabcd * rabcd + 191114.39688 * rabcd * rabcd * rabcd * rabcd * rabcd
                Else
                    bb = Me.NbpValue - 273.16
                    Me.MolWt = 58.03859 + 0.36727 * bb + 0.0006482 * bb * bb - 0.0000002247 * bb * bb * bb + 0.0000000003558 * bb * bb * bb * bb + 0.000000000009335 * bb * bb * bb * bb * bb
                End If

            End If
            ' Powers of MolWt shared by the NBP and density polynomials below; mw4 and mw5 come
            ' from products of lower powers, giving MolWt^4 and MolWt^5.
            mw2 = Me.MolWt ^ 2
            mw3 = mw2 * Me.MolWt
            mw4 = mw2 * mw2
            mw5 = mw2 * mw3

            '~       First, NBP...


            If t1 = -1 Then
                ' Below a molecular weight of 120 a polynomial is used; above it NBP = e^2.951 ×
                ' MolWt^0.6358, so MolWt 200 gives about 556 K.
                If Me.MolWt < 120.0# Then
                    Me.NbpValue = 3.17432 + 8.39659 * Me.MolWt - 0.10822 * mw2 + 0.00101 * mw3 - 0.000004896 * mw4 + 0.000000008438 * mw5
                Else
                    Me.NbpValue = Math.Exp(0.6358 * Math.Log(Me.MolWt) + 2.951)
                End If
            End If

            '~       Next, Density...
            If t2 = -1 Then
                ' Relative density from MolWt, then scaled by 997.98 into the stored standard
                ' density.
                If Me.MolWt < 120.0# Then
                    rabcd = 0.05196 + 0.01509 * Me.MolWt - 0.0001329 * mw2 + 0.0000005369 * mw3 - 0.0000000007808 * mw4
                Else
                    rabcd = 0.82 - 0.6178 * Math.Exp(-Me.MolWt / 37.83) - 0.1649 * Math.Exp(-Me.MolWt / 175.3)
                End If
                Me.StdDensity.InternalValue = rabcd * 997.98
            End If

            ' Recomputed after the density step so the Tc and Pc correlations below see the
            ' estimated density when one was just filled in.
            rabcd = Me.StdDensity.InternalValue / 997.98

            ' Must follow the NBP and density steps, since EstimateWatsonK reads both.
            If t3 = -1 Then
                EstimateWatsonK()
            End If




            If Me.TcValue = -32767.0# Then
                If _cas.CompManager.TcMethod = en_TcEstimate.TceApi Then
                    Me.TcValue = CDbl(TcApi(Me.NbpValue, rabcd))
                ElseIf _cas.CompManager.TcMethod = en_TcEstimate.TceCavett Then
                    Me.TcValue = CDbl(TcCavett(Me.NbpValue, rabcd))
                End If
            End If

            If Me.PcValue = -32767.0# Then
                If _cas.CompManager.PcMethod = en_PcEstimate.PceApi Then
                    Me.PcValue = CDbl(PcApi(Me.NbpValue, rabcd))
                ElseIf _cas.CompManager.PcMethod = en_PcEstimate.PceCavett Then
                    Me.PcValue = CDbl(PcCavett(Me.NbpValue, rabcd))
                Else
                    Me.PcValue = CDbl(PcLeeKesler(Me.NbpValue, rabcd))
                End If
            End If

            ' Same NBP/Tc split as in EstimateCritical. It relies on Tc and Pc having been filled
            ' above, and the first branch needs WatsonK from the earlier step.
            If Me.Omega = -32767.0# Then
                fige = Me.NbpValue / Me.TcValue
                If fige > 0.8 And Me.NbpValue > 800 Then
                    fipe = -7.904 + 0.1352 * Me.WatsonK - 0.007465 * Me.WatsonK * Me.WatsonK + 8.359 * fige
                    bb = (1.408 - 0.01063 * Me.WatsonK) / fige
                    Me.Omega = fipe + bb
                Else
                    fipe = (3.0# / 7.0#) * (Math.Log(Me.PcValue / 1.01325) / 2.303)
                    bb = fipe / (Me.TcValue / Me.NbpValue - 1)
                    Me.Omega = bb - 1
                End If
            End If

            If Me.Vc.InternalValue = -32767.0# Then
                If _cas.CompManager.VcMethod = en_VcEstimate.VcePitzer Then
                    Me.Vc.InternalValue = VcPitzer(Me.PcValue, Me.TcValue, Me.Omega)
                End If
            End If


            'Then move onto the others.
            If Me.Ha.InternalValue = -32767.0# Or Me.Hb.InternalValue = -32767.0# Then
                EstimateHiCoeffs()

            End If
            If Me.S = -32767.0# Then
                Me.S = 1.0#
            End If
            If Me.OmegaSRK = -32767.0# Then
                Me.OmegaSRK = Me.Omega
            End If

            ' PureVchar writes its result into vc_lookup; when that is not positive the critical
            ' volume is used instead.
            If Me.Vchar.InternalValue = -32767.0# Then

                Dim vc_lookup As Double = 0.0#

                PureVchar(Me.StdDensity.InternalValue, Me.OmegaSRK, Me.MolWt, Me.TcValue, Me.PcValue, Me.NbpValue, Me.Omega, vc_lookup)

                If vc_lookup > 0.0 Then
                    Me.Vchar.InternalValue = vc_lookup
                Else
                    Me.Vchar.InternalValue = Me.Vc.InternalValue
                End If

            End If


            ' Runs after Vc, Vchar and OmegaSRK are settled because the viscosity parameters take
            ' them as inputs.
            If Me.ViscA = -32767.0# Or Me.ViscB = -32767.0# Then
                EstimateViscCoeffs()
            End If

        End If

    End Function

    ''' <summary>
    ''' Estimates the six ideal-gas heat-capacity coefficients from API gravity and WatsonK. Density
    ''' is raised to at least 600 and WatsonK is clamped to 10–12.8 before use, so out-of-range
    ''' inputs still give finite coefficients. Example: density 750 gives sg 0.7515 and API about
    ''' 56.8.
    ''' </summary>
    Private Sub EstimateHiCoeffs()

        Dim rho As Double
        Dim api As Double, api2 As Double, api3 As Double
        Dim watsonk As Double, watsonk2 As Double, watsonk3 As Double
        Dim tr As Double, tr2 As Double, tr3 As Double
        Dim A As Double, B As Double, C As Double, D As Double, e As Double, f As Double, g As Double
        Dim bb As Double, cc As Double, dd As Double, ee As Double, ff As Double, gg As Double


        rho = Me.StdDensity.InternalValue
        If (rho < 600.0#) Then
            rho = 600.0#
        End If
        ' Standard API gravity from relative density: 141.5 / sg − 131.5.
        api = (141.5 / (rho / 997.98)) - 131.5
        api2 = api * api
        api3 = api * api2
        watsonk = Me.WatsonK
        If (watsonk < 10.0#) Then
            watsonk = 10
        End If
        If (watsonk > 12.8) Then
            watsonk = 12.8
        End If
        watsonk2 = watsonk * watsonk
        watsonk3 = watsonk2 * watsonk
        tr = 459.67 'note these are technically reduced temps
        tr2 = tr * tr
        tr3 = tr2 * tr

        'these are in deg K and Btu

        gg = (0.000000000091745019 * api - 0.000000056334748)
        f = (0.00031073165 - 0.00000005832381 * api)
        e = (-0.8186204 - 0.000028568654 * api + 0.0000017024654 * api2)
        e = (e - 0.000000014886832 * api3 - 0.00030836492 * watsonk3)
        e = (e + 0.088395563 * watsonk + 0.0042934703 * watsonk2)
        D = (3.5442502 * api - 0.052716944 * api2 + 0.00035353777 * api3)
        D = (D - 8.9530784 * watsonk2 + 0.35118581 * watsonk3)
        D = (D + (43.401618 - 0.0059563889 * api) * watsonk + 188.25)

        'now fold in the temp and convert to coeffs into units of deg R and Btu
        'and expanded in terms of deg R (via T = t + 459.67, to conserve total value)
        'i.e., everything has a (T - 459.67) factor so expand in terms of T

        D = D - E * tr + F * tr2 - Gg * tr3
        E = E - F * 2.0# * tr + Gg * 3.0# * tr2
        F = F - Gg * 3.0# * tr
        Gg = Gg


        ' Each coefficient is multiplied by 2.326 and by one factor of 1.8 per power of
        ' temperature, moving from the Rankine-based form to a Kelvin-based one, then by MolWt to
        ' put it on a molar basis.
        Me.Ha.InternalValue = D * 2.326 * Me.MolWt
        Me.Hb.InternalValue = E * 2.326 * 1.8 * Me.MolWt
        Me.Hc.InternalValue = F * 2.326 * 1.8 * 1.8 * Me.MolWt
        Me.Hd.InternalValue = Gg * 2.326 * 1.8 * 1.8 * 1.8 * Me.MolWt
        Me.He.InternalValue = 0.0# 'Set to zero since these were fitted over n-Alkanes up to C44
        Me.Hf.InternalValue = 0.0# 'Set to zero since these were fitted over n-Alkanes up to C44

    End Sub

    ''' <summary>
    ''' Same NBP-from-MolWt split as in EstimateUnknown: a polynomial below 120, the power law
    ''' above. The error handler resumes at the statement after a failing one, so an arithmetic
    ''' error leaves NBP unchanged instead of throwing.
    ''' </summary>
    Private Sub EstimateNbp()
        ' Estimate the NBP of the unknown component
        ' from the molecular weight.
        On Error GoTo error_handler
        Dim mw As Double
        Dim mw2 As Double
        Dim mw3 As Double
        Dim mw4 As Double
        Dim mw5 As Double
        mw = Me.MolWt
        mw2 = mw * mw
        mw3 = mw * mw2
        mw4 = mw * mw3
        mw5 = mw * mw4

        If mw < 120.0# Then
            Me.NbpValue = 3.17432 + 8.39659 * mw - 0.10822 * mw2 + 0.00101 * mw3 - 0.000004896 * mw4 + 0.000000008438 * mw5
        Else
            Me.NbpValue = Math.Exp(0.6358 * Math.Log(mw) + 2.951)
        End If
        Exit Sub

error_handler:
        Resume Next
    End Sub

    ''' <summary>
    ''' Estimates relative density from MolWt with a fourth-order polynomial below 120 and a
    ''' sixth-order one above, then stores it scaled by 997.98; mw7 is computed but no formula reads
    ''' it.
    ''' </summary>
    Private Sub EstimateStdDensity()
        Dim rho As Double
        Dim mw As Double
        Dim mw2 As Double
        Dim mw3 As Double
        Dim mw4 As Double
        Dim mw5 As Double
        Dim mw6 As Double
        Dim mw7 As Double

        mw = Me.MolWt
        mw2 = mw * mw
        mw3 = mw * mw2
        mw4 = mw * mw3
        mw5 = mw * mw4
        mw6 = mw * mw5
        mw7 = mw * mw6

        If mw < 120 Then
            rho = 0.05196 + 0.01509 * mw - 0.0001329 * mw2 + 0.0000005369 * mw3 - 0.0000000007808 * mw4
        Else
            rho = 0.04981 + 0.01558 * mw - 0.0001524 * mw2 + 0.0000008118 * mw3 - 0.00000000239 * mw4 + 0.000000000003651 * mw5 - 0.000000000000002257 * mw6
        End If

        Me.StdDensity.InternalValue = rho * 997.98
    End Sub

    Private Sub EstimateViscCoeffs()

        Dim fluid_type As Integer

        ' ViscParam takes an integer flag: 1 for HC components and 0 for every other fluid type.
        fluid_type = If(Me.Type = en_FluidType.HC, 1, 0)

        ' Passes the converted NBP, Tc and Pc values and the stored Vc, Vchar and density, with
        ' the ViscA and ViscB properties as the last two arguments.
        ViscParam(fluid_type, Me.MolWt, Me.TcValue, Me.PcValue, Me.Vc.InternalValue, Me.Vchar.InternalValue, Me.Omega, Me.OmegaSRK, Me.NbpValue, Me.StdDensity.InternalValue, Me.ViscA, Me.ViscB)

    End Sub

    ''' <summary>
    ''' NBP in Kelvin times 1.8 gives Rankine; its cube root is divided by relative density.
    ''' Example: NBP 400 K is 720 °R, with cube root about 8.96; at sg 0.75 WatsonK is about 11.95.
    ''' </summary>
    Private Sub EstimateWatsonK()
        ' Estimate the WatsonK of the unknown component
        'if KNOWN Nbp, Sg
        WatsonK = ((NbpValue * 1.8) ^ 0.33333) / (StdDensity.InternalValue / 997.98)
    End Sub

    ''' <summary>
    ''' A power law in the boiling point and relative density. On Error Resume Next means a failing
    ''' evaluation leaves the Object result at Nothing, which the callers' CDbl turns into 0.
    ''' </summary>
    Private Function PcApi(Nbp As Double, sg As Double)

        On Error Resume Next

        PcApi = CDbl(55303000.0# * Nbp ^ -2.3125 * sg ^ 2.3201) 'Kirk Othmer Appendix G  - note this is still Psia

    End Function

    Private Function PcCavett(Nbp As Double, sg As Double)

        On Error Resume Next

        Dim TF As Double, TF2 As Double, TF3 As Double
        Dim api As Double, api2 As Double

        ' The temperature is taken from the component's own NbpValue, converted from Kelvin to
        ' Fahrenheit; sg from the argument feeds the API gravity.
        TF = ((Me.NbpValue - 273.15) * 1.8) + 32.0#
        TF2 = TF * TF
        TF3 = TF2 * TF
        api = 141.5 / sg - 131.5
        api2 = api * api

        'NOTE: input in T in deg F; output Pc in Atms
        '      this is actually input in K and output in lnm^2/cm.
        'Cavett ln form

        If TF < 1075 Then '<< OK for vapour phase, but liquid???

            ' Below 1075 °F the polynomial gives a base-10 logarithm, which is raised and
            ' multiplied by 6.894759 × 0.01, the psi-to-bar factor. At 1075 °F and above, 1.127
            ' times the PcLeeKesler estimate is used instead.
            PcCavett = (2.8290406 + 0.00094129109 * TF - 0.0000030474749 * TF2 - 0.00002087611 * api * TF + 0.0000000015184103 * TF3 + 0.000000011047899 * api * TF2 - 0.000000048271599 * api2 * TF + 0.00000000013949619 * api2 * TF2)

            PcCavett = 10 ^ PcCavett * 6.894759 * 0.01

        Else

            PcCavett = 1.127 * PcLeeKesler(Nbp, sg)

        End If

    End Function

    ''' <summary>
    ''' The temperature comes from the component's NbpValue, converted to Rankine through
    ''' Fahrenheit. A cubic in that temperature with sg-dependent coefficients is exponentiated and
    ''' converted from psi to bar with 6.894759 × 0.01.
    ''' </summary>
    Private Function PcLeeKesler(Nbp As Double, sg As Double)

        On Error Resume Next

        Dim TF As Double, TR As Double, TR2 As Double, TR3 As Double, TR4 As Double
        Dim sg2 As Double

        'NOTE: input in T in deg F; output Pc in Atms
        TF = (Me.NbpValue - 273.15) * 1.8 + 32.0#
        TR = TF + 459.67
        TR2 = TR * TR
        TR3 = TR2 * TR
        sg2 = sg * sg
        'BR (Psia)...
        PcLeeKesler = (8.3634 - 0.0566 / sg)
        PcLeeKesler = PcLeeKesler - (0.24244 + 2.2898 / sg + 0.11857 / sg2) * 0.001 * TR
        PcLeeKesler = PcLeeKesler + (1.4685 + 3.648 / sg + 0.47277 / sg2) * 0.0000001 * TR2
        PcLeeKesler = PcLeeKesler - (0.42019 + 1.6977 / sg2) * 0.0000000001 * TR3
        PcLeeKesler = Math.Exp(PcLeeKesler)
        PcLeeKesler = PcLeeKesler * 6.894759 * 0.01

    End Function

    ''' <summary>
    ''' Power-law Tc in NBP and relative density, with no unit conversion; errors leave the result
    ''' at Nothing, which becomes 0 in the callers.
    ''' </summary>
    Private Function TcApi(Nbp As Double, sg As Double)
        On Error Resume Next

        TcApi = CDbl(19.0623 * Nbp ^ 0.58848 * sg ^ 0.3596)

    End Function

    Private Function TcCavett(Nbp As Double, sg As Double)


        ' NOTE: input in T in deg F; output Tc in deg Rk
        On Error Resume Next

        Dim TF As Double, TF2 As Double, TF3 As Double
        Dim api As Double, api2 As Double

        ' Kelvin NBP converted to Fahrenheit for the polynomial, whose result is in Rankine;
        ' dividing by 1.8 then gives Kelvin.
        TF = ((Nbp - 273.15) * 1.8) + 32
        TF2 = TF * TF
        TF3 = TF2 * TF
        api = 141.5 / sg - 131.5
        api2 = api * api

        'Cavett
        TcCavett = CDbl(768.07121#) + (CDbl(1.7133693) * TF) - (CDbl(0.0010834003) * TF2) - (CDbl(0.0089212579) * api * TF) + (CDbl(0.00000038890584) * TF3) + (CDbl(0.000005309492) * api * TF2) + (CDbl(0.0000000327116) * api2 * TF2)

        TcCavett = TcCavett / 1.8

    End Function

    ''' <summary>
    ''' Tc·R·(0.291 − 0.08·ω) divided by pc × 100. Example: pc 30, Tc 600 K and ω 0.26 give 0.2702 ×
    ''' 600 × 8.314 / 3000 ≈ 0.449.
    ''' </summary>
    Private Function VcPitzer(pc As Double, Tc As Double, Omega As Double) As Double

        Const R As Double = 8.314
        On Error Resume Next

        Dim PcBara As Double

        PcBara = pc * 100
        VcPitzer = (0.291 - 0.08 * Omega) * Tc * R / PcBara

        ' NOTE: Units end up as m3/kgmole

    End Function
#End Region

#Region "Serialization"

    ''' <summary>
    ''' After the base restores the SimVars, an empty CASN is filled from the native property bank
    ''' by UniqueID; a stored non-empty CASN is kept.
    ''' </summary>
    Public Overrides Sub OnDeserialization(sender As Object)
        MyBase.OnDeserialization(sender)
        If String.IsNullOrEmpty(Me.m_CASN.Value) Then
            Me.m_CASN.Value = DataServices.nativePropertyBank.CASNById(Me.UniqueID)
        End If
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
#End Region

    ''' <summary>
    ''' Base fix-up runs first so Hypo, UniqueID and Name hold their recalled values before
    ''' FixHypoIDandName inspects them.
    ''' </summary>
    Friend Overrides Sub RecallFixUp()
        MyBase.RecallFixUp()
        Me.FixHypoIDandName()
    End Sub


    ''' <summary>
    ''' Only fills the heat of combustion when it is empty, so a value already on the component is
    ''' never overwritten by the bank's.
    ''' </summary>
    Friend Sub FixHeatofCombustion()
        ' Get the Heat-of-combustion from the Property Bank and assign to component.
        ' This routine is used to swap missing HoC in SIM with value curernt in native property bank
        If Common.IsEmpty(Me.m_HeatOfCombustion.Value) Then
            Me.m_HeatOfCombustion.Value = DataServices.nativePropertyBank.HeatOfCombustionById(Me.UniqueID)
        End If
    End Sub

#Region "ICloneable Members"

    ''' <summary>
    ''' Copies every SimVar by its PropertyName from the source in SI units, then sets Hypo from the
    ''' source. The cast to Component throws InvalidCastException for any other BaseObject, after
    ''' the SimVar values have already been copied. The function always returns True.
    ''' </summary>
    Public Overrides Function CopyFrom(bo As BaseObject) As Boolean


        'This is need for the WYSIWYG Component UI.
        'Before the critical properties percolate back (buy sending them in the 1.x app, the UI relies on the "Custom" options
        'being totally unredable to work out that it is a custom comp.
        'This causes GRI-ETA to goof up if the custom comp is changed back to a pure comp.
        'So - making sure everuytjhing, including the critical properties percolate back to GRI-ETA.
        For Each bv In SimVars
            bv.CopyValue(bo(bv.PropertyName).InternalValueAsObject, en_Units.SI)
        Next


        Dim _c As Component = CType(bo, Component)
        'COPY them.
        Me.Hypo = _c.Hypo
        Return True

    End Function

    ''' <summary>
    ''' The copy starts from the parameterless constructor and takes all SimVar values from this
    ''' component through CopyFrom.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim dst As Component
        dst = New Component

        dst.CopyFrom(Me)

        Return dst

    End Function
#End Region

    Public Shared Overloads Function GetDefinitionXML(ByVal root As XElement, ByVal operation As String, ByVal operationValue As String, ByVal defType As String) As XElement
        ' Passes Component as the type and -1 as the final argument to the shared base
        ' implementation.
        Return BaseObject.GetDefinitionXML(root, operation, operationValue, defType, GetType(Component), -1)
    End Function

    ''' <summary>
    ''' The parent element must be created before the base call, which then writes the component's
    ''' data beneath the definition node.
    ''' </summary>
    Overrides Function GetXMLData(ByVal root As XElement, ByVal defNode As XElement, ByVal defType As String, ByVal ParamArray args() As Object) As XElement
        ' In this function, create a parent element for the Component object. It
        ' may not have any special attributes, as its children identify the 
        ' spcific components added.
        MyBase.CreateParentDataElement(root, defNode, defType)

        Return MyBase.GetXMLData(root, defNode, defType)
    End Function

End Class
