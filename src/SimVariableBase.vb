Imports System.ComponentModel
#Region "SimVarBase"
''' <summary>
''' Represents the base class of all simulator variables. This is internal class
''' and be inherited only by the generics SimVarBase(Of T).
''' </summary>
''' <remarks>
''' SimVariable, in combination with FlagPackage and a few enumerations, is able
''' to completed address most of the issues associated with the current Data class that
''' has been used in FC4.0 and earlier versions. QuantityCollection with dynamic 
''' data lookup associated in FC4.1+4.2 has also been addressed.
''' In short, Data class cannot offer type-safe in its property setter. 9A_Phase5 report
''' in detail is what current Data class lack. QuantityCollection is proposed
''' as an alternative to Data class, but it's unable to provide validation mechanism. 
''' </remarks>
<Serializable()> _
Partial Public MustInherit Class SimVarBase
    Implements INotifyPropertyChanged, ICloneable

#Region " Members "
    ''' <summary>
    ''' Prefix of the resource key of LocalizedPropertyName.
    ''' </summary>
    Public Const PropertyNamePrefix As String = "Property_"

    'Internal Fields: index of ClassName in ClassNameCollection
    Protected m_ClassNameIndex As Byte
    'Boxed value behind InternalValueAsObject
    Protected m_Value As Object
#End Region

#Region " Abstract Members "
    ''' <summary>
    ''' Type of the value.
    ''' </summary>
    Public MustOverride ReadOnly Property ValueType() As System.Type

    ''' <summary>
    ''' Value as object, with the conversions of the typed class.
    ''' </summary>
    Public MustOverride Property ValueAsObject() As Object

    ''' <summary>
    ''' Returns an empty string when value is valid, else the message.
    ''' </summary>
    Public MustOverride Function Validate(ByVal value As Object) As String

    Public MustOverride Function Clone() As Object Implements ICloneable.Clone
#End Region

#Region " Constructor "
    Sub New(ByVal flagPackage As FlagPackage)
        ' Bit layout matches the Should* properties below, bit 0 dirty scenario through bit 4
        ' export. A package with only ShouldDirtyScenario and ShouldExport set gives 1 Or 16 = 17.
        If (Not flagPackage Is Nothing) Then
            'initialize Flag
            m_Flag = (Convert.ToInt32(flagPackage.ShouldDirtyScenario) Or _
                      (Convert.ToInt32(flagPackage.ShouldDirtyCase) << 1) Or _
                      (Convert.ToInt32(flagPackage.ShouldNotifyValueChange) << 2) Or _
                      (Convert.ToInt32(flagPackage.ShouldSerialize) << 3) Or _
                      (Convert.ToInt32(flagPackage.ShouldExport) << 4))
        Else
            ' No package turns every flag on: dirty scenario 1, dirty case 2, notify 4, serialize
            ' 8, export 16, together 31.
            m_Flag = (1 Or _
                      2 Or _
                      4 Or _
                      8 Or _
                      16)
        End If

        'initialize PropertyNameIndex and ClassNameIndex to 0
        m_ClassNameIndex = 0
        ' Until PropertyName is set, index 0 refers to the first name registered for the class
        ' index, and reading PropertyName throws ArgumentOutOfRangeException while that list is
        ' still empty.
        m_PropertyNameIndex = 0
    End Sub
#End Region

#Region "Naming Collection"
    'PropertyNameIndex, every class has its own Dictionary of PropertyName
    Private Shared m_PropertyNameCollection As New Dictionary(Of Byte, IList(Of String))

    Shared Sub New()
        ' Keys 0 to 43 exist, one name list per class index; a class index outside that range
        ' throws KeyNotFoundException from the dictionary lookups below.
        For i As Integer = 0 To 43
            m_PropertyNameCollection.Add(CByte(i), New List(Of String))
        Next
    End Sub

    'Internal Fields
    Protected m_PropertyNameIndex As Byte
    'Internal Fields locator
    Private Shared Function GetPropertyNameIndex(ByVal classNameIndex As Byte, ByVal propertyName As String) As Byte
        ' Indexes are positions in a shared list that only grows, so a name keeps its byte for the
        ' life of the process, but which byte it gets depends on the order in which names were
        ' first registered. CByte limits each class to 256 names; registering one more overflows.
        If (m_PropertyNameCollection(classNameIndex).Contains(propertyName)) Then
            Return CByte(m_PropertyNameCollection(classNameIndex).IndexOf(propertyName))
        Else
            m_PropertyNameCollection(classNameIndex).Add(propertyName)
            Return CByte(m_PropertyNameCollection(classNameIndex).Count - 1)
        End If
    End Function
    'Internal Fields locator
    Private Shared Function GetPropertyName(ByVal classNameIndex As Byte, ByVal propertyNameIndex As Byte) As String
        Return m_PropertyNameCollection(classNameIndex).Item(propertyNameIndex)
    End Function
#End Region

#Region "Identifier"
    ''' <summary>
    ''' Unique class name as the namespace of the property.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This class name should be in the form like PipeSegment, Element, CompositionSolver, AspenProperties.
    ''' See ClassNameCollection for the full list of existing class name.
    ''' </remarks>
    Public Property ClassName() As String
        Get
            Return ClassNameCollection.GetClassName(m_ClassNameIndex)
        End Get
        Set(ByVal value As String)
            m_ClassNameIndex = ClassNameCollection.GetClassIndex(value)
        End Set
    End Property

    ''' <summary>
    ''' Raw property name.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This property name is predominately used 
    ''' for serialization/deseralization, validation, GetModelProblem/GetSimProblem
    ''' lookup and schema value extraction.  
    ''' For all other purpose, LocalizedName should be used because
    ''' it is more verbose and self-explanatory and leave plenty of space for future extension.
    ''' </remarks>
    Public Property PropertyName() As String
        Get
            Return GetPropertyName(m_ClassNameIndex, m_PropertyNameIndex)
        End Get
        Friend Set(ByVal value As String)
            ' The index is looked up in the list of the current ClassName, so ClassName must be
            ' set before PropertyName; changing ClassName afterwards makes the stored byte name a
            ' property of the other class.
            m_PropertyNameIndex = GetPropertyNameIndex(m_ClassNameIndex, value)
        End Set
    End Property

    ''' <summary>
    ''' Localized and human readable property name. 
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public ReadOnly Property LocalizedPropertyName() As String
        Get
            ' The resource key is PropertyNamePrefix followed by the raw PropertyName, so renaming
            ' a property also changes its resource key.
            Return FnetResources.ResourceHelper.GetString(PropertyNamePrefix & PropertyName)
        End Get
    End Property
#End Region

#Region "Value"
    ''' <summary>
    ''' Get or return the value represented in object class.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property InternalValueAsObject() As Object
        Get
            Return m_Value
        End Get
        Set(ByVal value As Object)
            ' Stores without a type check or change event; typed access with notification goes
            ' through InternalValue.
            m_Value = value
        End Set
    End Property

    ''' <summary>
    ''' Copy value from object.
    ''' If the underlying type of value is double, unit conversion is performed
    ''' if the valueUnitType is SI.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="valueUnitType"></param>
    ''' <returns></returns>
    Public Overridable Function CopyValue(ByVal value As Object, Optional ByVal valueUnitType As Common.en_Units = Common.en_Units.Metric) As Boolean
        ' The base copy ignores valueUnitType and always reports success; the typed classes
        ' override it.
        ValueAsObject = value
        Return True
    End Function

    ''' <summary>
    ''' Copy value to different unit
    ''' </summary>
    ''' <param name="valueUnitType"></param>
    ''' <returns></returns>
    Public Overridable Function ToNewUnit(Optional ByVal valueUnitType As Common.en_Units = Common.en_Units.Metric) As Object
        Return InternalValueAsObject
    End Function

    ''' <summary>
    ''' Value only for communication.
    ''' Usually a primitive type. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overridable ReadOnly Property ComValue() As Object
        Get
            Return InternalValueAsObject
        End Get
    End Property
#End Region

#Region "Notify Value Changed"
    ''' <summary>
    ''' The event is declared Custom so its delegate field can carry NonSerialized: listeners are
    ''' not serialized with the variable, and a deserialized variable starts with none.
    ''' </summary>
    <NonSerialized()> _
    Private _propertyChanged As PropertyChangedEventHandler

    Public Custom Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        AddHandler(ByVal value As PropertyChangedEventHandler)
            _propertyChanged = CType([Delegate].Combine(_propertyChanged, value), PropertyChangedEventHandler)
        End AddHandler
        RemoveHandler(ByVal value As PropertyChangedEventHandler)
            _propertyChanged = CType([Delegate].Remove(_propertyChanged, value), PropertyChangedEventHandler)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            ' Copied to a local so a handler removed on another thread between the check and the
            ' call cannot leave Nothing to invoke.
            Dim handler As PropertyChangedEventHandler = _propertyChanged
            If (handler IsNot Nothing) Then
                handler.Invoke(sender, e)
            End If
        End RaiseEvent
    End Event

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#Region "ToString"
    Public Overrides Function ToString() As String
        ' Throws NullReferenceException when the value is Nothing.
        Return ValueAsObject.ToString()
    End Function
#End Region

#Region "Flag"
    Protected m_Flag As Byte

    Public ReadOnly Property ShouldSerialize() As Boolean
        Get
            Return (m_Flag And &H8) <> 0
        End Get
    End Property

    Public ReadOnly Property ShouldExport() As Boolean
        Get
            Return (m_Flag And &H10) <> 0
        End Get
    End Property

    Public ReadOnly Property ShouldNotifyValueChange() As Boolean
        Get
            Return (m_Flag And &H4) <> 0
        End Get
    End Property

    Public ReadOnly Property ShouldDirtyCase() As Boolean
        Get
            Return (m_Flag And &H2) <> 0
        End Get
    End Property

    Public ReadOnly Property ShouldDirtyScenario() As Boolean
        Get
            Return (m_Flag And &H1) <> 0
        End Get
    End Property
#End Region
End Class
#End Region

#Region "SimVarBase(Of T)"
''' <summary>
''' Represents the base class of all simulator variables.
''' </summary>
''' <remarks>
''' SimVariable, in combination with FlagPackage and a few enumerations, is able
''' to completed address most of the issues associated with the current Data class that
''' has been used in FC4.0 and earlier versions. QuantityCollection with dynamic 
''' data lookup associated in FC4.1+4.2 has also been addressed.
''' In short, Data class cannot offer type-safe in its property setter. 9A_Phase5 report
''' in detail is what current Data class lack. QuantityCollection is proposed
''' as an alternative to Data class, but it's unable to provide validation mechanism. 
''' </remarks>
<Serializable()> _
Public MustInherit Class SimVarBase(Of T)
    Inherits SimVarBase

#Region " Constructor "
    Sub New(ByVal initValue As T, ByVal Optional flagPackage As FlagPackage = Nothing)
        MyBase.New(flagPackage)
        ' Goes through the InternalValue setter; no handler can be attached yet, so the change
        ' event it raises reaches nobody.
        Me.InternalValue = initValue
    End Sub
#End Region

#Region "Value Type"
    ''' <summary>
    ''' Provide the type of value.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides ReadOnly Property ValueType() As System.Type
        Get
            Return GetType(T)
        End Get
    End Property
#End Region

#Region "Value"

#Region "Internal Value"
    Public Overridable Property InternalValue() As T
        Get
            Return CType(InternalValueAsObject, T)
        End Get
        Set(ByVal value As T)
            ' Stores before notifying so handlers read the new value. The event always names
            ' "Value", whichever property was used, and setting an equal value raises nothing.
            If (Not Object.Equals(InternalValueAsObject, value)) Then
                InternalValueAsObject = value
                OnPropertyChanged("Value")
            End If
        End Set
    End Property
#End Region

#Region "Value as Object"
    Public Overrides Property ValueAsObject() As Object
        Get
            Return Me.InternalValue    'this is the internal value
        End Get
        Set(ByVal value As Object)
            ' A value that is not a T throws InvalidCastException from CType; CopyValue is the
            ' form that reports failure instead.
            If (Not Object.Equals(InternalValue, value)) Then
                InternalValue = CType(value, T)
            End If

        End Set
    End Property
#End Region

#Region "Value Property"
    ''' <summary>
    ''' Value goes through ValueAsObject, so subclass conversions apply, such as Metric units in
    ''' DoubleSimVar; InternalValue bypasses them.
    ''' </summary>
    Public Property Value() As T
        Get
            Return CType(ValueAsObject, T)
        End Get
        Set(ByVal value As T)
            ValueAsObject = value
        End Set
    End Property
#End Region

#End Region

#Region "Value Validation"
    ''' <summary>
    '''  Copy value from primitive type. If the underlying type of value is different from T, 
    '''  no operation is carried out,
    '''  and false is returned.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="valueUnitType"></param>
    ''' <returns>True when the underlying type of value agrees with that of T. 
    ''' Otherwise false is returned. </returns>
    ''' <remarks>For example, when T is int, value is a double type, the api copies
    ''' no value and returns false; Or when T is int, value is a int type, the value
    ''' is copied and true is return.
    ''' </remarks>
    Public Overrides Function CopyValue(ByVal value As Object, Optional ByVal valueUnitType As Common.en_Units = Common.en_Units.Metric) As Boolean
        ' The type test is exact: for an Integer T a Short or Double returns False, and Nothing
        ' always returns False. valueUnitType is not used.
        If (TypeOf value Is T) Then
            Me.Value = CType(value, T)
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function Validate(ByVal value As Object) As String
        ' Nothing and values of other types get TypeMismatchMessage; an empty return means valid.
        If (TypeOf (value) Is T) Then
            Return ValidateValue(CType(value, T))
        Else
            Return TypeMismatchMessage
        End If
    End Function

    ''' <summary>
    ''' The default accepts every value of type T.
    ''' </summary>
    Protected Overridable Function ValidateValue(ByVal value As T) As String
        Return String.Empty
    End Function

    Protected Overridable ReadOnly Property TypeMismatchMessage() As String
        Get
            Return "Type mismatch"
        End Get
    End Property
#End Region

    Public Overloads Overrides Function ToString() As String
        Return Value.ToString()
    End Function
End Class
#End Region

#Region "StringSimVar"
<Serializable()> _
Public Class StringSimVar
    Inherits SimVarBase(Of String)
    Sub New(ByVal Optional flagPackage As FlagPackage = Nothing)
        MyBase.New(String.Empty, flagPackage)
    End Sub

    ''' <summary>
    ''' Returns Value itself, so a Nothing value gives Nothing instead of throwing.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        Return Me.Value
    End Function

#Region "Clone"
    ''' <summary>
    ''' Copies value, class and property indexes and flags; the flags overwrite the all-set defaults
    ''' the constructor applies without a package. Handlers attached to PropertyChanged are not
    ''' carried over.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return New StringSimVar With {.InternalValue = Me.InternalValue, _
                                      .m_ClassNameIndex = Me.m_ClassNameIndex, _
                                      .m_PropertyNameIndex = Me.m_PropertyNameIndex, _
                                      .m_Flag = Me.m_Flag}
    End Function
#End Region
End Class
#End Region

#Region "BooleanSimVar"
<Serializable()> _
Public Class BooleanSimVar
    Inherits SimVarBase(Of Boolean)

#Region "Contructor"
    Sub New(ByVal Optional flagPackage As FlagPackage = Nothing)
        MyBase.New(False, flagPackage)
    End Sub
#End Region

#Region "Value Access"

    Public Overrides Function CopyValue(ByVal value As Object, Optional ByVal valueUnitType As Common.en_Units = Common.en_Units.Metric) As Boolean
        If (TypeOf value Is Boolean) Then
            Me.InternalValue = CType(value, Boolean)
            Return True
        ElseIf (TypeOf value Is Integer OrElse TypeOf value Is Short) Then
            ' An Integer is converted to Short first, so one outside -32768 to 32767 throws
            ' OverflowException instead of returning False. Other numeric types such as Double
            ' return False.
            Me.InternalValue = Common.VB6IntToBool(CType(value, Short))

            Return True
        ElseIf (TypeOf value Is String) Then
            Me.InternalValue = Common.VB6StringToBool(CType(value, String))
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Hands out the Common.VB6BoolToInt form instead of a Boolean.
    ''' </summary>
    Public Overrides ReadOnly Property ComValue() As Object
        Get
            Return Common.VB6BoolToInt(InternalValue)
        End Get
    End Property
#End Region

#Region "Clone"
    Public Overrides Function Clone() As Object
        Return New BooleanSimVar With {.InternalValue = Me.InternalValue, _
                                      .m_ClassNameIndex = Me.m_ClassNameIndex, _
                                      .m_PropertyNameIndex = Me.m_PropertyNameIndex, _
                                      .m_Flag = Me.m_Flag}
    End Function
#End Region

End Class
#End Region

#Region "EnumSimVar"
<Serializable()> _
Public Class EnumSimVar(Of T)
    Inherits SimVarBase(Of T)

#Region "Constructor"
    Sub New(ByVal Optional flagPackage As FlagPackage = Nothing)
        ' Enum.GetValues sorts by the unsigned magnitude of the underlying values, so the starting
        ' value is the member with the smallest such value, not the first declared; an enum
        ' without members throws here.
        MyBase.New(CType([Enum].GetValues(GetType(T))(0), T), flagPackage)
    End Sub
#End Region

#Region "Value Access"
    Public Overrides Function CopyValue(ByVal value As Object, Optional ByVal valueUnitType As Common.en_Units = Common.en_Units.Metric) As Boolean
        If (value Is Nothing) Then Return False
        ' A Double that Common.IsEmpty reports as empty is refused; every other value, numbers
        ' included, is matched through its ToString text.
        If (TypeOf value Is Double AndAlso Common.IsEmpty(CType(value, Double))) Then
            Return False
        Else
            Return Common.ConvertStringToEnum(value.ToString(), Me.InternalValue)
        End If
    End Function

    Public Overrides ReadOnly Property ComValue() As Object
        Get
            Select Case [Enum].GetUnderlyingType(GetType(T))
                ' Only these underlying types are supported; Long and the others throw
                ' InvalidCastException, and a member value outside the Short range throws
                ' OverflowException in the conversion.
                Case GetType(Integer), GetType(Short), GetType(UInteger), GetType(UShort), GetType(Byte)
                    Return CType(Me.InternalValueAsObject, Short)
                Case Else
                    Throw New InvalidCastException()
            End Select
        End Get
    End Property
#End Region

    Public Overloads Overrides Function ToString() As String
        Return Common.EnumToString(Me.InternalValue)
    End Function

#Region "Clone"
    Public Overrides Function Clone() As Object
        Return New EnumSimVar(Of T) With {.InternalValue = Me.InternalValue, _
                                      .m_ClassNameIndex = Me.m_ClassNameIndex, _
                                      .m_PropertyNameIndex = Me.m_PropertyNameIndex, _
                                      .m_Flag = Me.m_Flag}
    End Function
#End Region

End Class
#End Region

#Region "IntegerSimVar"
<Serializable()> _
Public Class IntegerSimVar
    Inherits SimVarBase(Of Integer)

#Region "AllowEmpty Info"
    Dim m_AllowEmpty As Boolean

    Public Property AllowEmpty() As Boolean
        Get
            Return m_AllowEmpty
        End Get
        Set(ByVal value As Boolean)
            m_AllowEmpty = value
        End Set
    End Property
#End Region

#Region "Limit Info"
    Public ReadOnly Property HasLimitInfo() As Boolean
        Get
            ' Every limit property queries XmlUtility afresh by ClassName and PropertyName, so
            ' both must be set first.
            Return XmlUtility.GetPropertyLimit(Me.ClassName, Me.PropertyName).HasValue
        End Get
    End Property
    Public ReadOnly Property HighLimit() As Integer
        Get
            Dim limit As System.Nullable(Of StructVarTypes) = XmlUtility.GetPropertyLimit(Me.ClassName, Me.PropertyName)
            If limit.HasValue = False Then
                ' Without limit info both limits read -32767 and both Include flags read False;
                ' DoubleSimVar reports True for its flags instead.
                Return -32767
            End If

            Return CType(limit.Value.HighLimit, Integer)
        End Get
    End Property

    Public ReadOnly Property LowLimit() As Integer
        Get
            Dim limit As System.Nullable(Of StructVarTypes) = XmlUtility.GetPropertyLimit(Me.ClassName, Me.PropertyName)
            If limit.HasValue = False Then
                Return -32767
            End If

            Return CType(limit.Value.LowLimit, Integer)
        End Get
    End Property

    Public ReadOnly Property IncludeHighLimit() As Boolean
        Get
            Dim limit As System.Nullable(Of StructVarTypes) = XmlUtility.GetPropertyLimit(Me.ClassName, Me.PropertyName)
            If limit.HasValue = False Then
                Return False
            End If

            Return limit.Value.IncludeHighLimit
        End Get
    End Property

    Public ReadOnly Property IncludeLowLimit() As Boolean
        Get
            Dim limit As System.Nullable(Of StructVarTypes) = XmlUtility.GetPropertyLimit(Me.ClassName, Me.PropertyName)
            If limit.HasValue = False Then
                Return False
            End If
            Return limit.Value.IncludeLowLimit
        End Get

    End Property
#End Region

#Region "Value"

    Public Overrides Property ValueAsObject() As Object
        Get
            Return InternalValue
        End Get
        Set(ByVal value As Object)
            'inform external model
            If InternalValue <> value Then
                InternalValueAsObject = CType(value, Integer)
                OnPropertyChanged("Value")
            End If
        End Set
    End Property
#End Region

#Region "Value Access"
    ''' <summary>
    ''' Copies value. Conversion between integer, double, string is fully supported.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="valueUnitType">Irrelevant to this type</param>
    ''' <returns></returns>
    ''' <remarks>A double value with a fractional part is not copied and false is returned.
    ''' </remarks>
    Public Overrides Function CopyValue(ByVal value As Object, Optional ByVal valueUnitType As Common.en_Units = Common.en_Units.Metric) As Boolean
        ' Neither AllowEmpty nor the configured limits are checked here; call Validate first when
        ' the value comes from the user.
        Dim x As Integer
        Dim parsed As Double
        If (TypeOf value Is Integer OrElse TypeOf value Is Short) Then
            x = CType(value, Integer)
        ElseIf (TypeOf value Is Single OrElse TypeOf value Is Double) Then
            Dim d As Double = CType(value, Double)
            ' Double.Epsilon is the smallest positive double, so only exact whole numbers pass:
            ' 3.0 is copied, 3.0000001 returns False. NaN and infinities fail too, because the
            ' subtraction yields NaN.
            If (Math.Abs(d - Math.Floor(d)) < Double.Epsilon) Then
                ' The Double is narrowed to Integer on assignment, so a whole number outside the
                ' Int32 range, such as 1E10, throws OverflowException instead of returning False.
                x = CType(value, Double)
            Else
                Return False
            End If
        ElseIf (TypeOf value Is String) Then
            If (String.IsNullOrEmpty(CType(value, String))) Then
                ' An empty string stores -32767, the value the constructor starts with; Nothing is
                ' not a String and is rejected in the last branch.
                x = -32767
            ElseIf (Double.TryParse(CType(value, String), parsed) = False OrElse Not (Math.Abs(parsed - Math.Floor(parsed)) < Double.Epsilon)) Then
                Return False
            Else
                x = CInt(parsed)
            End If
        Else
            Return False
        End If

        Me.InternalValue = x
        Return True
    End Function
#End Region

#Region "ComValue"
    ''' <summary>
    ''' Value only for communication. This value is not able to represent empty status. Underlying
    ''' value should be considered in this case.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides ReadOnly Property ComValue() As Object
        Get
            Return CType(Me.InternalValue, Integer)
        End Get
    End Property
#End Region

#Region "Value Validation"
    ''' <summary>
    ''' Perform the validation. When the passing value has the same type as template argument T, then
    ''' returned value reflects the validity with respect to the underlying problem domain. When the
    ''' passing value is string, then error message also reflects error on scenario. However, Value 
    ''' won't be copies here regardless of validatation result. 
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Validate(ByVal value As Object) As String
        ' Without limit info every input passes, including text that does not parse and values of
        ' the wrong type, since TypeMismatchMessage is built from the limits and would be empty
        ' here anyway.
        If (Me.HasLimitInfo = False) Then
            Return String.Empty
        ElseIf (TypeOf value Is String) Then
            Dim x As Double
            ' Integer.TryParse takes only whole-number text in the current culture, so "2.5" and
            ' an empty string both get the mismatch message, the empty string even when AllowEmpty
            ' is set.
            If (Integer.TryParse(CType(value, String), x) = False) Then
                Return TypeMismatchMessage
            Else
                Return ValidateValue(CType(x, Integer))
            End If
        ElseIf (TypeOf value Is Integer) Then
            Return ValidateValue(CType(value, Integer))
        Else
            Return TypeMismatchMessage
        End If
    End Function
#End Region

#Region "Individual Value Validation"
    ''' <summary>
    ''' Perform the validation.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks>The value could not represent the current value in the variable</remarks>
    Protected Overrides Function ValidateValue(ByVal value As Integer) As String
        Return ValidateData(value)
    End Function


    ''' <summary>
    ''' forceMessage asks ValidateData for the limit sentence even when the dummy 0 lies inside the
    ''' range, so a type mismatch is reported by restating the allowed range.
    ''' </summary>
    Protected Overrides ReadOnly Property TypeMismatchMessage() As String
        Get
            Return ValidateData(0, True)
        End Get
    End Property

#End Region

#Region "Validation Centeral location"
    ''' <summary>
    ''' An empty return means valid. Example: LowLimit 0 inclusive, HighLimit 100 exclusive, neither
    ''' empty, value 150 gives "Please specify a integer value not smaller than 0 and smaller than
    ''' 100. ", trailing space included. A limit that Common.IsEmpty reports as empty drops its
    ''' clause, leaving a one-sided or bare sentence.
    ''' </summary>
    Public Function ValidateData(ByVal value As Integer, Optional ByVal forceMessage As Boolean = False) As String
        If (Me.AllowEmpty AndAlso Common.IsEmpty(value)) Then
            Return String.Empty
        ElseIf (Me.HasLimitInfo = False) Then
            Return String.Empty
        Else
            Dim result As Boolean = True
            Dim errorMessage As String = String.Empty
            'message format
            Dim messageLimitZeroFmt As String = "Please specify a {0}. "
            Dim messageLimitOneFmt As String = "Please specify a {0} {1}. "
            Dim messageLimitTwoFmt As String = "Please specify a {0} {1} and {2}. "
            'error message component
            Dim messageElement As String = "integer value"
            Dim messageLowLimit As String = String.Empty
            Dim messageHighLimit As String = String.Empty

            If (Common.IsEmpty(Me.LowLimit) = False) Then
                If (Me.IncludeLowLimit) Then
                    messageLowLimit = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                                "not smaller than {0}", Me.LowLimit)
                    result = result And value >= Me.LowLimit
                Else
                    messageLowLimit = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                                "larger than {0}", Me.LowLimit)
                    result = result And value > Me.LowLimit
                End If
            End If

            If (Common.IsEmpty(Me.HighLimit) = False) Then
                If (Me.IncludeHighLimit) Then
                    messageHighLimit = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                                "not larger than {0}", Me.HighLimit)
                    result = result And value <= Me.HighLimit
                Else
                    messageHighLimit = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                                "smaller than {0}", Me.HighLimit)
                    result = result And value < Me.HighLimit
                End If
            End If

            ' = binds tighter than And, so this reads result And (forceMessage = False): only an
            ' in-range, unforced check returns no message.
            If (result And forceMessage = False) Then
                Return String.Empty
            Else
                If (String.IsNullOrEmpty(messageLowLimit)) Then
                    If (String.IsNullOrEmpty(messageHighLimit)) Then
                        errorMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                            messageLimitZeroFmt, messageElement)
                    Else
                        errorMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                            messageLimitOneFmt, messageElement, messageHighLimit)
                    End If
                Else
                    If (String.IsNullOrEmpty(messageHighLimit)) Then
                        errorMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                            messageLimitOneFmt, messageElement, messageLowLimit)
                    Else
                        errorMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                            messageLimitTwoFmt, messageElement, messageLowLimit, messageHighLimit)
                    End If
                End If
                Return errorMessage
            End If
        End If
    End Function
#End Region

#Region "Constructor"
    Public Sub New(Optional ByVal allowEmty As Boolean = False, Optional ByVal flagPackage As FlagPackage = Nothing)
        MyBase.New(-32767, flagPackage)
        Me.m_AllowEmpty = allowEmty
    End Sub
#End Region

#Region "Format"
    Public ReadOnly Property ValueFormat() As String
        Get
            Return XmlUtility.GetFormat(Me.ClassName, Me.PropertyName)
        End Get

    End Property

    ''' <summary>
    ''' The current culture decides the group separator, so this text may not parse back under
    ''' another culture.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        If (Common.IsEmpty(Me.InternalValue)) Then
            Return String.Empty
        Else
            '!!!c.f. PropertyGridAccess::GetGuiString()
            Return Me.Value.ToString(Me.ValueFormat, System.Globalization.CultureInfo.CurrentCulture)
        End If
    End Function
#End Region

#Region "Clone"
    Public Overrides Function Clone() As Object
        Return New IntegerSimVar(Me.AllowEmpty) With {.InternalValue = Me.InternalValue, _
                                      .m_ClassNameIndex = Me.m_ClassNameIndex, _
                                      .m_PropertyNameIndex = Me.m_PropertyNameIndex, _
                                      .m_Flag = Me.m_Flag}
    End Function
#End Region

End Class
#End Region

#Region "DoubleSimVar"
<Serializable()> _
Public Class DoubleSimVar
    Inherits SimVarBase(Of Double)

#Region "AllowEmpty Info"
    Public Property AllowEmpty() As Boolean
        Get
            Return m_AllowEmpty
        End Get
        Set(ByVal value As Boolean)
            m_AllowEmpty = value
        End Set
    End Property
#End Region

#Region "Limit Info"
    Public ReadOnly Property HasLimitInfo() As Boolean
        Get
            Return XmlUtility.GetPropertyLimit(Me.ClassName, Me.PropertyName).HasValue
        End Get
    End Property

    Public ReadOnly Property HighLimit() As Double
        Get
            Dim limit As System.Nullable(Of StructVarTypes) = XmlUtility.GetPropertyLimit(Me.ClassName, Me.PropertyName)
            If limit.HasValue = False Then
                Return -32767
            End If

            Return limit.Value.HighLimit
        End Get
    End Property

    Public ReadOnly Property LowLimit() As Double
        Get
            Dim limit As System.Nullable(Of StructVarTypes) = XmlUtility.GetPropertyLimit(Me.ClassName, Me.PropertyName)
            If limit.HasValue = False Then
                Return -32767
            End If

            Return limit.Value.LowLimit
        End Get
    End Property

    Public ReadOnly Property IncludeHighLimit() As Boolean
        Get
            Dim limit As System.Nullable(Of StructVarTypes) = XmlUtility.GetPropertyLimit(Me.ClassName, Me.PropertyName)
            If limit.HasValue = False Then
                Return True
            End If

            Return limit.Value.IncludeHighLimit
        End Get
    End Property

    Public ReadOnly Property IncludeLowLimit() As Boolean
        Get
            Dim limit As System.Nullable(Of StructVarTypes) = XmlUtility.GetPropertyLimit(Me.ClassName, Me.PropertyName)
            If limit.HasValue = False Then
                Return True
            End If

            Return limit.Value.IncludeLowLimit
        End Get
    End Property
#End Region

#Region "Value"
    ''' <summary>
    ''' Value and ValueAsObject work in Metric units while InternalValue holds the stored internal
    ''' value; unit type 0 means no conversion in either direction. The setter passes through
    ''' InternalValue, which raises the change event only on a real change.
    ''' </summary>
    Public Overrides Property ValueAsObject() As Object
        Get
            If (Me.m_Type = 0) Then
                Return InternalValue  'this is the internal value
            Else
                Return UnitConversion.GetValueFromInternalToCurrent(InternalValue, m_Type, Common.en_Units.Metric)
            End If

        End Get
        Set(ByVal value As Object)
            Dim newValue As Double

            If (Me.m_Type = 0) Then
                newValue = CDbl(value)
            Else
                newValue = UnitConversion.SetValueFromCurrentToInternal(CDbl(value), Me.m_Type, Common.en_Units.Metric)
            End If

            MyBase.InternalValue = newValue
        End Set
    End Property
#End Region

#Region "Value Access"
    Public Function GetValue(ByVal specUnit As Common.en_Units) As Double
        If Me.m_Type = 0 Then
            Return Me.InternalValue
        Else
            Return UnitConversion.GetValueInSpecifiedUnit(specUnit, Me.InternalValue, Me.m_Type)
        End If

    End Function

    Public Sub SetValue(ByVal specUnit As Common.en_Units, ByVal value As Double)
        Dim newValue As Double

        If (Me.m_Type = 0) Then
            newValue = value
        Else
            newValue = UnitConversion.SetValueInSpecifiedUnit(specUnit, value, Me.m_Type)
        End If
        Me.InternalValue = newValue
    End Sub

    Public Overrides Function CopyValue(ByVal value As Object, Optional ByVal valueUnitType As Common.en_Units = Common.en_Units.Metric) As Boolean
        Dim actualValue As Double
        ' Single is not accepted here, unlike IntegerSimVar.CopyValue, and Nothing returns False.
        If (TypeOf value Is Double OrElse TypeOf value Is Integer OrElse TypeOf value Is Short) Then
            actualValue = CDbl(value)
        ElseIf (TypeOf value Is String) Then
            If (String.IsNullOrEmpty(CType(value, String))) Then    'empty double
                actualValue = -32767
            Else
                Dim success As Boolean
                ' Parsed in the current culture, so the decimal separator must match the user's
                ' settings.
                success = Double.TryParse(CType(value, String), actualValue)

                'if conversion failed, no creation is carried out
                If (success = False) Then
                    Return False
                End If
            End If
        Else
            Return False
        End If

        ' SI is treated as the internal unit: SI input is stored as is, and ToNewUnit(SI) returns
        ' InternalValue unchanged; every other unit goes through UnitConversion.
        If (valueUnitType = Common.en_Units.SI) Then
            Me.InternalValue = actualValue
        Else
            Me.InternalValue = UnitConversion.SetValueFromCurrentToInternal(actualValue, Me.m_Type, valueUnitType)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Copy value to different unit
    ''' </summary>
    ''' <param name="valueUnitType"></param>
    ''' <returns></returns>
    Public Overrides Function ToNewUnit(Optional ByVal valueUnitType As Common.en_Units = Common.en_Units.Metric) As Object
        If (valueUnitType = Common.en_Units.SI) Then
            Return Me.InternalValue
        Else
            Return UnitConversion.GetValueFromInternalToCurrent(InternalValue, Me.m_Type, valueUnitType)
        End If
    End Function

    Public Overrides ReadOnly Property ComValue() As Object
        Get
            'make sure return value always in metric unit, so that it could be copied to the scenaroi
            Return ToNewUnit(Common.en_Units.Metric)
        End Get
    End Property
#End Region

#Region "Value Validation"
    ''' <summary>
    ''' Perform the validation. When the passing value has the same type as template argument T, then
    ''' returned value reflects the validity with respect to the underlying problem domain. When the
    ''' passing value is string, then error message also reflects error on scenario. However, Value 
    ''' won't be copies here regardless of validatation result. 
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Validate(ByVal value As Object) As String
        ' Validation never stores the value. An empty string is valid only with AllowEmpty;
        ' without it Double.TryParse fails and the mismatch message comes back. Short is not
        ' accepted here, although CopyValue accepts it.
        If (TypeOf value Is String) Then
            If (String.IsNullOrEmpty(CType(value, String)) And Me.AllowEmpty) Then
                Return String.Empty
            End If
            'verify
            Dim val As Double
            If (Double.TryParse(CType(value, String), val) = False) Then
                Return TypeMismatchMessage
            Else
                Return ValidateValue(CType(val, Double))
            End If
        ElseIf (TypeOf value Is Double) Then
            Return ValidateValue(CType(value, Double))
        ElseIf (TypeOf value Is Integer) Then
            Return ValidateValue(CType(value, Double))
        Else
            Return TypeMismatchMessage
        End If
    End Function

    ''' <summary>
    ''' Perform the validation.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks>The value could not represent the current value in the variable</remarks>
    Protected Overloads Overrides Function ValidateValue(ByVal value As Double) As String
        ' The caller's value is taken as Metric and converted to internal units first, because the
        ' configured limits are compared in internal units.
        Return ValidateData(UnitConversion.SetValueFromCurrentToInternal(value, Me.m_Type, Common.en_Units.Metric))
    End Function


    Protected Overrides ReadOnly Property TypeMismatchMessage() As String
        Get
            Return ValidateData(0, True)
        End Get
    End Property

    ''' <summary>
    ''' value is in internal units, as are the limits it is compared with; the message shows the
    ''' limits converted to Metric, formatted with ValueFormat in the current culture and followed
    ''' by the unit.
    ''' </summary>
    Private Function ValidateData(ByVal value As Double, Optional ByVal forceMessage As Boolean = False) As String
        If (Me.AllowEmpty AndAlso Common.IsEmpty(value)) Then
            Return String.Empty
        Else
            Dim result As Boolean = True
            Dim errorMessage As String = String.Empty
            'message format
            Dim messageLimitZeroFmt As String = "Please specify a {0}. "
            Dim messageLimitOneFmt As String = "Please specify a {0} {1}. "
            Dim messageLimitTwoFmt As String = "Please specify a {0} {1} and {2}. "
            'error message component
            Dim messageElement As String = "numeric value"
            Dim messageLowLimit As String = String.Empty
            Dim messageHighLimit As String = String.Empty

            ' Unlike the IntegerSimVar version there is no HasLimitInfo check; a missing limit
            ' arrives as -32767 and its clause is left out only if Common.IsEmpty treats that
            ' value as empty.
            If (Common.IsEmpty(Me.LowLimit) = False) Then
                If (Me.IncludeLowLimit) Then
                    ' LowLimitInfo is already formatted in the current culture, so the invariant
                    ' culture here governs only the surrounding sentence.
                    messageLowLimit = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                                "not smaller than {0}", Me.LowLimitInfo)
                    result = result And value >= Me.LowLimit
                Else
                    messageLowLimit = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                                "larger than {0}", Me.LowLimitInfo)
                    result = result And value > Me.LowLimit
                End If
            End If

            If (Common.IsEmpty(Me.HighLimit) = False) Then
                If (Me.IncludeHighLimit) Then
                    messageHighLimit = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                                "not larger than {0}", Me.HighLimitInfo)
                    result = result And value <= Me.HighLimit
                Else
                    messageHighLimit = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                                "smaller than {0}", Me.HighLimitInfo)
                    result = result And value < Me.HighLimit
                End If
            End If

            If (result And forceMessage = False) Then
                Return String.Empty
            Else
                If (String.IsNullOrEmpty(messageLowLimit)) Then
                    If (String.IsNullOrEmpty(messageHighLimit)) Then
                        errorMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                            messageLimitZeroFmt, messageElement)
                    Else
                        errorMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                            messageLimitOneFmt, messageElement, messageHighLimit)
                    End If
                Else
                    If (String.IsNullOrEmpty(messageHighLimit)) Then
                        errorMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                            messageLimitOneFmt, messageElement, messageLowLimit)
                    Else
                        errorMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                            messageLimitTwoFmt, messageElement, messageLowLimit, messageHighLimit)
                    End If
                End If
                Return errorMessage
            End If
        End If
    End Function
#End Region

#Region "Value Format"
    ''' <summary>
    ''' Entry 0 is String.Empty, reserved so that index 0 means no own format name and PropertyName
    ''' is used. The constructor registers only non-empty names, so no real name gets index 0. CByte
    ''' limits the list to 256 entries, this one included.
    ''' </summary>
    Private Shared m_ValueFormatPropertyNameCollection As New System.Collections.Generic.List(Of String)

    Shared Sub New()
        m_ValueFormatPropertyNameCollection.Add(String.Empty)
    End Sub

    Private Shared Function GetValueFormatPropertyNameIndex(ByVal propertyName As String) As Byte
        If (m_ValueFormatPropertyNameCollection.Contains(propertyName)) Then
            Return CByte(m_ValueFormatPropertyNameCollection.IndexOf(propertyName))
        Else
            m_ValueFormatPropertyNameCollection.Add(propertyName)
            Return CByte(m_ValueFormatPropertyNameCollection.Count - 1)
        End If
    End Function

    Private Shared Function GetValueFormatPropertyName(ByVal propertyNameIndex As Byte) As String
        Return m_ValueFormatPropertyNameCollection.Item(propertyNameIndex)
    End Function

    ''' <summary>
    ''' The property name used to query valueformat. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This format indicates the number of decimal places. It is not enforced
    ''' in this simulator variable. When PropertyName is given, return the property name
    ''' for value format. Otherwise, the class property name should be used for the 
    ''' query (valueformat does not appear in most of other parts in FlareNET). 
    ''' For example, DespVolumeForSection returns its own value format while ValueUsed
    ''' indicates its classproperty name value format. </remarks>
    Public ReadOnly Property ValueFormatPropertyName() As String
        Get
            ' Index 0 falls back to the variable's own PropertyName.
            If (Me.m_ValueFormatPropertyNameIndex = 0) Then
                Return PropertyName
            Else
                Return GetValueFormatPropertyName(Me.m_ValueFormatPropertyNameIndex)
            End If
        End Get
    End Property

    Dim m_ValueFormatPropertyNameIndex As Byte

    ''' <summary>
    ''' Return the value format. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ValueFormat() As String
        Get
            Return XmlUtility.GetFormat(Me.ClassName, Me.ValueFormatPropertyName)
        End Get

    End Property


#End Region

#Region "Constructor"
    Dim m_AllowEmpty As Boolean
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="aType">Unit type of the value</param>
    ''' <param name="allowEmpty "></param>
    ''' <param name="flagPackag"></param>
    ''' <remarks>ValueFormatPropertyName is assigned on basis of PropertyName which is encoded.
    ''' As propertyname will be changed across FC4 and FC5, the method to query the PropertyName from
    ''' modelPropertyItem and established PropertyNameCollection should be implemented in other methods.
    ''' As per valueformat, method to query propertyname based on simvar proposed in dev. note #78 could be
    ''' used. Those two data in turn will be transmitted to configuration file for general query.
    ''' Here, there are four options determining the content of the configuration file.
    ''' 1. Handcraft simvar according to the old ModelPropertyItem and assign value query propertyname as ModelPropertyItem.PropertyFieldName
    '''    or value format classname+"."+value format propertyname as ModelPropertyItem.PropertyName.
    ''' 2. Assign each simvar in its updated class xml file.
    ''' 3. Store value query in simvar class xml and value format in a centralized xml data file.
    ''' 4. Form a list by parsing all simvar class xml files upon system initialization. 
    ''' </remarks>
    Sub New(ByVal aType As Common.en_UnitEnum, Optional ByVal allowEmpty As Boolean = False, Optional ByVal flagPackag As FlagPackage = Nothing)
        MyBase.New(-32767, flagPackag)

        'register propertyname 
        If ((Not flagPackag Is Nothing) AndAlso (Not String.IsNullOrEmpty(flagPackag.ValueFormatPropertyName))) Then
            Me.m_ValueFormatPropertyNameIndex = GetValueFormatPropertyNameIndex(flagPackag.ValueFormatPropertyName)
        Else
            Me.m_ValueFormatPropertyNameIndex = 0
        End If
        ' The base constructor stores the starting value through InternalValue, which never
        ' converts units, so m_Type is not needed until after it returns.
        Me.m_Type = aType
        Me.m_AllowEmpty = allowEmpty
    End Sub
#End Region

    Dim m_Type As Common.en_UnitEnum

    'purpose:
    ' to resolve inconsistency between DebugOptSet in FC4.2+ and IUnitOpPP::ResetOption
    ' In FC4/4.1+4.2, debugOptionSetter calls ResetOptions of relevant ElementSteadyState class
    ' then following ResetOptions will reset branchExchangemethoddrivenByContent to Engine EnumData.
    Public Sub ResetUnitTypeForSourceInletTemperature(ByVal unit As Common.en_UnitEnum)
        ' Only the unit type changes; the stored InternalValue is not converted, so from now on
        ' display and conversions read the same internal number in terms of the new unit.
        Me.m_Type = unit
    End Sub
#Region "String Conversion"
    Public Overloads Overrides Function ToString() As String
        If (Common.IsEmpty(Me.InternalValue)) Then
            Return String.Empty
        Else
            Return Me.GetValueString(Me.Value)
        End If
    End Function

    ''' <summary>
    ''' The format comes from ValueFormat and the separators from the current culture; the text is
    ''' meant for display and may not parse back under another culture.
    ''' </summary>
    Private Function GetValueString(ByVal value As Double) As String
        '!!!c.f. PropertyGridAccess::GetGuiString()
        'This should fix the localization issues caused by replacement of , with . and vice versa.
        'Developer note #96 for details.
        Return value.ToString(Me.ValueFormat, System.Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Obtain the current unit type and return it via string.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' User interface currently could adjust unittype. 
    ''' </remarks>
    Public Function ToStringWithUnit() As String
        ' Unit starts with a space except for percentages, so 12.5 gives "12.5 " plus the unit
        ' string, or "12.5%" with the culture's percent symbol. An empty value shows nothing, not
        ' even the unit.
        If (Common.IsEmpty(Me.InternalValue)) Then
            Return String.Empty
        Else
            Return ToString() & Unit
        End If
    End Function

    ''' <summary>
    ''' Return unit for current setting. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property Unit() As String
        Get
            ' Percentage takes the current culture's percent symbol instead of a looked-up string;
            ' unit type 0 has no unit at all.
            If (m_Type <> Common.en_UnitEnum.Percentage) Then
                If (Me.m_Type = 0) Then
                    Return String.Empty
                Else
                    ' The unit string is looked up by the enum member's name.
                    Return " " & XmlUtility.GetUnitString(m_Type.ToString())
                End If
            Else
                'Percentage not translateable
                Return System.Globalization.CultureInfo.CurrentCulture.NumberFormat.PercentSymbol
            End If
        End Get
    End Property

#End Region

#Region "Clone"
    ''' <summary>
    ''' Nothing is passed for the flag package so the constructor registers no format name; the
    ''' format index and the flags are copied in the initializer instead.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return New DoubleSimVar(Me.m_Type, Me.m_AllowEmpty, Nothing) With {.InternalValue = Me.InternalValue, _
                                      .m_ClassNameIndex = Me.m_ClassNameIndex, _
                                      .m_PropertyNameIndex = Me.m_PropertyNameIndex, _
                                      .m_Flag = Me.m_Flag, _
                                      .m_ValueFormatPropertyNameIndex = Me.m_ValueFormatPropertyNameIndex}
    End Function
#End Region

#Region "Limit Value"
    Public ReadOnly Property HighLimitInfo() As String
        Get
            ' The limit is held in internal units and converted to Metric before formatting, so
            ' the message shows it in the same units as Value.
            Dim high As Double = UnitConversion.GetValueFromInternalToCurrent(Me.HighLimit, Me.m_Type, Common.en_Units.Metric)
            Return GetValueString(high) & Me.Unit
        End Get
    End Property
    Public ReadOnly Property LowLimitInfo() As String
        Get
            Dim low As Double = UnitConversion.GetValueFromInternalToCurrent(Me.LowLimit, Me.m_Type, Common.en_Units.Metric)
            Return GetValueString(low) & Me.Unit
        End Get
    End Property
#End Region

End Class
#End Region
