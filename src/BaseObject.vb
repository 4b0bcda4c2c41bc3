Imports System.ComponentModel
Imports FlarenetFramework.Exceptions
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.Xml.Linq

''' <summary>
''' base object class of flare
''' </summary>
''' <remarks></remarks>
<Serializable()>
Partial Public MustInherit Class BaseObject : Implements INotifyPropertyChanged, ICloneable, ISerializable, IDeserializationCallback, IExportImportSupport

#Region " Members "

    Protected Shared ReadOnly nameValidationRule As New NameValidationRule()
    Public Shared WarningMessageLeadingString As String = vbCrLf
    Protected m_SimVars As IList(Of SimVarBase)

    ' Keys of CoupledProperties
    Public Const LengthCoupledPropertiesKey As String = "LengthCoupledProperties"
    Public Const DiameterCoupledPropertiesKey As String = "DiameterCoupledProperties"
    Public Const LengthAngleCoupledPropertiesKey As String = "LengthAngleCoupledProperties"
    Public Const HeatDutyCoupledPropertiesKey As String = "HeatDutyCoupledProperties"
    Public Const FlowCouplePropertiesKey As String = "FlowCoupleProperties"
    Public Const LiquidLevelDiameterCouple As String = "LiquidLevelDiameterCouple"
    Public Const ReliefPressureMABP As String = "ReliefPressureMABP"
    Public Const MaxMinOfftakeFlow As String = "MaxMinOfftakeFlow"

#End Region

    ''' <summary>
    ''' InitializeSimVars must run before AddSimVarValueChangedHandlers, because the handlers are
    ''' attached by walking SimVars. Overrides of InitializeSimVars run before the derived class's
    ''' own field initializers and constructor body.
    ''' </summary>
    Public Sub New()
        InitializeSimVars()
        AddSimVarValueChangedHandlers()
    End Sub
#Region "SimVar"
    Protected Overridable Sub InitializeSimVars()
        m_SimVars = New List(Of SimVarBase)()
    End Sub
    <Excluded()>
    Public ReadOnly Property SimVars As IList(Of SimVarBase)
        Get
            Return m_SimVars
        End Get
    End Property


    <Excluded()>
    Default Public Overridable ReadOnly Property PropertyByName(propertyName As String) As SimVarBase
        Get
            ' SingleOrDefault throws if two variables share a name ignoring case. CreateSimVar
            ' keeps names unique by replacing any existing entry instead of adding a second one.
            Dim sv As SimVarBase = m_SimVars.SingleOrDefault(Function(s As SimVarBase) String.Compare(s.PropertyName, propertyName, True) = 0)
            If sv IsNot Nothing Then
                Return sv
            Else
                Dim pi As PropertyInfo = Nothing
                Dim pobj As Object = Me
                ' This is the fallback for dotted paths such as "SrcData.Pressure". It returns
                ' Nothing unless the last segment holds a SimVarBase.
                Me.GetObject(propertyName, pi, pobj)
                If pi IsNot Nothing AndAlso pobj IsNot Nothing Then
                    Dim result As Object = pi.GetValue(pobj, Nothing)
                    If TypeOf result Is SimVarBase Then
                        Return DirectCast(result, SimVarBase)
                    End If
                End If
                Return Nothing
            End If
        End Get
    End Property

    Protected Overridable Function CreateSimVar(Of T)(ByVal propertyName As String, ByVal initValue As Object, ByVal ParamArray args() As Object) As SimVarBase
        Return CreateSimVar(Of T)(Nothing, propertyName, initValue, args)
    End Function

    Protected Overridable Function CreateSimVar(Of T)(ByVal flagPackage As FlagPackage, ByVal propertyName As String, ByVal initValue As Object, ByVal ParamArray args() As Object) As SimVarBase
        Dim className As String = Me.GetType().Name
        Dim sv As SimVarBase = Nothing
        ' Argument rules: Double accepts zero, one (unit) or two (unit, flag) extra arguments, and
        ' Integer accepts zero or one (flag). Any other count throws ArgumentException. An
        ' unsupported T returns Nothing and leaves SimVars unchanged.
        If GetType(T) Is GetType(Double) Then
            If args.Count = 0 Then
                sv = New DoubleSimVar(en_UnitEnum.NotSpecified, False, flagPackage)
            ElseIf args.Count = 1 Then
                sv = New DoubleSimVar(DirectCast(args(0), en_UnitEnum), False, flagPackage)
            ElseIf args.Count = 2 Then
                sv = New DoubleSimVar(DirectCast(args(0), en_UnitEnum), CBool(args(1)), flagPackage)
            Else
                Throw New ArgumentException()
            End If
        ElseIf GetType(T) Is GetType(Integer) Then
            If args.Count = 0 Then
                sv = New IntegerSimVar(False, flagPackage)
            ElseIf args.Count = 1 Then
                sv = New IntegerSimVar(DirectCast(args(0), Boolean), flagPackage)
            Else
                Throw New ArgumentException()
            End If
        ElseIf GetType(T) Is GetType(String) Then
            sv = New StringSimVar(flagPackage)
        ElseIf GetType(T) Is GetType(Boolean) Then
            sv = New BooleanSimVar(flagPackage)
        ElseIf GetType(T).IsEnum Then
            sv = New EnumSimVar(Of T)(flagPackage)
        Else
            Return Nothing
        End If
        sv.ClassName = className
        sv.PropertyName = propertyName
        ' The initial value is read as SI units.
        sv.CopyValue(initValue, en_Units.SI)
        'clear up existing simvar if any
        Dim existSimVar As SimVarBase = SimVars.FirstOrDefault(Function(item As SimVarBase) String.Compare(item.PropertyName, propertyName, True) = 0)
        ' The replacement keeps the old list position. The old handler is detached here, and the
        ' new variable gets none in this method.
        If existSimVar IsNot Nothing Then
            RemoveHandler existSimVar.PropertyChanged, AddressOf Me.SimVarValueChanged
            SimVars(SimVars.IndexOf(existSimVar)) = sv
        Else
            SimVars.Add(sv)
        End If
        Return sv
    End Function
#End Region

    ''' <summary>
    ''' value of property.  if it is simvar then value will be en_units.SI because it <br/>
    ''' is property.  When logging data from the sims ... etc.
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <remarks></remarks>
    Public Sub SetPropertyValue(ByVal propertyName As String, ByVal propertyValue As Object)
        Try
            ' Any dot makes the name a path, walked one property at a time from this object.
            If propertyName.Contains(".") Then
                Me.SetComplexPropertyValue(propertyName, propertyValue)
            Else
                Me.SetSimplePropertyValue(propertyName, propertyValue)
            End If
        Catch ex As FormatException
            Throw New DataInvalidException(ex)
        End Try
    End Sub

    ''' <summary>
    '''  value of property.  if it is simvar then value will be en_units.SI because it <br/>
    ''' is property.  When logging data from the sims ... etc.
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <returns>value of the property. if not found then return Nothing</returns>
    ''' <remarks></remarks>
    Public Function GetPropertyValue(ByVal propertyName As String, Optional ByVal IsProperty As Integer = 0) As Object
        If propertyName.Contains(".") Then
            Return Me.GetComplexPropertyValue(propertyName, IsProperty)
        Else
            Return Me.GetSimplePropertyValue(propertyName, IsProperty)
        End If
    End Function

    Public Function GetPropertyValueWhileDynamic(ByVal propertyName As String, Optional ByVal IsProperty As Integer = 0) As Object
        If propertyName.Contains(".") Then
            Return Me.GetComplexPropertyValueWhileDynamic(propertyName, IsProperty)
        Else
            Return Me.GetSimplePropertyValue(propertyName, IsProperty)
        End If
    End Function

    Private Sub SetSimplePropertyValue(ByVal propertyName As String, ByVal propertyValue As Object)
        'use reflection to find the property with property name.  If found, get the property information
        Dim pi As PropertyInfo = Me.GetType.GetProperty(propertyName)
        Me.SetPropertyValue(propertyValue, pi, Me)
    End Sub


    Private Function GetSimplePropertyValue(ByVal propertyName As String, Optional ByVal IsProperty As Integer = 0) As Object
        'use reflection to find the property with property name.  If found, get the property information
        Dim pi As PropertyInfo = Me.GetType.GetProperty(propertyName)
        Dim value As Object = Nothing
        If pi IsNot Nothing AndAlso pi.CanRead Then
            ' IsProperty 0 reads without an index, 1 passes en_Value.Value and 2 passes
            ' en_Value.ComValue. Any other value reads nothing.
            If IsProperty = 0 Then
                value = pi.GetValue(Me, Nothing)
            ElseIf IsProperty = 1 Then
                value = pi.GetValue(Me, New Object() {en_Value.Value})
            ElseIf IsProperty = 2 Then
                value = pi.GetValue(Me, New Object() {en_Value.ComValue})
            End If

            If pi.PropertyType Is GetType(Double) Then
                Return FormatValue(propertyName, value)
            ElseIf pi.PropertyType.IsSubclassOf(GetType(SimVarBase)) Then
                Return (CType(value, SimVarBase)).ToString()
            Else
                Return value
            End If
        Else
            Return Nothing
        End If
    End Function


    Private Sub SetComplexPropertyValue(ByVal propertyName As String, ByVal propertyValue As Object)
        Dim pi As PropertyInfo = Nothing
        Dim pobj As Object = Me
        Me.GetObject(propertyName, pi, pobj)
        Me.SetPropertyValue(propertyValue, pi, pobj)

    End Sub

    ''' <summary>
    ''' On return, pi describes the last segment and pobj is the object that owns it. pobj is
    ''' advanced only while more segments remain. For example, "SrcData.Pressure" leaves pi on
    ''' Pressure and pobj on the value of SrcData.
    ''' </summary>
    Private Sub GetObject(ByVal propertyName As String, ByRef pi As PropertyInfo, ByRef pobj As Object)
        'if property name contains "." then need to iterrate to find the pi
        Dim propertyList() As String = propertyName.Split("."c)
        Dim index As Integer = 0
        Dim value As Object = Nothing
        pi = Nothing
        While (index < propertyList.Length)
            pi = Nothing
            value = Nothing
            If pobj IsNot Nothing Then
                pi = pobj.GetType.GetProperty(propertyList(index))

                If pi IsNot Nothing AndAlso pi.CanRead Then
                    value = pi.GetValue(pobj, Nothing)
                End If
            End If

            index = index + 1

            If index < propertyList.Length Then
                pobj = value
            End If
        End While

    End Sub

    Private Sub SetPropertyValue(ByVal propertyValue As Object, ByVal pi As PropertyInfo, ByVal pobj As Object)


        ' An unknown path, or a read-only property that is not a SimVarBase, is ignored without
        ' error.
        If pi IsNot Nothing Then
            If pi.PropertyType.IsSubclassOf(GetType(SimVarBase)) Then
                ' A variable is updated in place through ValueAsObject, never replaced. An empty
                ' string leaves its value unchanged.
                If (Not String.IsNullOrEmpty(propertyValue.ToString())) Then
                    'en_UnitEnum.Default value from excel is a string.
                    CType(pi.GetValue(pobj, Nothing), SimVarBase).ValueAsObject = propertyValue
                End If
            ElseIf pi.CanWrite Then
                If pi.PropertyType.IsEnum Then
                    If System.Enum.Parse(pi.PropertyType, CType(propertyValue, String), True) IsNot Nothing Then
                        pi.SetValue(pobj, System.Enum.Parse(pi.PropertyType, CType(propertyValue, String), True), Nothing)
                    End If
                ElseIf pi.PropertyType.Equals(GetType(Double)) OrElse pi.PropertyType.Equals(GetType(Integer)) Then

                    ' An empty string stores -32767 as the empty marker. ExportProperty turns that
                    ' marker back into an empty string, so a blank survives a round trip. Integer
                    ' properties get -32767 too.
                    If String.IsNullOrEmpty(CType(propertyValue, String)) Then
                        pi.SetValue(pobj, Convert.ChangeType(-32767.0, pi.PropertyType), Nothing)
                    Else
                        ' Non-empty numbers are parsed with the current culture, so "1,5" means
                        ' 1.5 only where a comma is the decimal separator.
                        pi.SetValue(pobj, Convert.ChangeType(propertyValue, pi.PropertyType, CultureInfo.CurrentCulture), Nothing)
                    End If
                ElseIf pi.PropertyType.Equals(GetType(Boolean)) AndAlso (propertyValue.ToString.Trim.Equals(en_YesNo.Yes.ToString) Or propertyValue.ToString.Trim.Equals(en_YesNo.No.ToString)) Then
                    propertyValue = CBool(If(propertyValue.ToString.Trim.Equals(en_YesNo.Yes.ToString), 1, 0))
                    pi.SetValue(pobj, Convert.ChangeType(propertyValue, pi.PropertyType), Nothing)
                Else
                    pi.SetValue(pobj, Convert.ChangeType(propertyValue, pi.PropertyType), Nothing)
                End If
            End If
        End If
    End Sub

    Private Function GetComplexPropertyValue(ByVal propertyName As String, Optional ByVal IsProperty As Integer = 0) As Object
        'if property name contains "." then need to iterrate to find the value
        Dim propertyList() As String = propertyName.Split("."c)
        Dim index As Integer = 0

        Dim value As Object = Nothing
        Dim pi As PropertyInfo
        Dim v1 As Object = Nothing
        Dim pobj As Object = Me
        Dim pobjValue As Object = Nothing
        While (index < propertyList.Length)
            If pobj IsNot Nothing Then
                pi = pobj.GetType.GetProperty(propertyList(index))

                If pi IsNot Nothing AndAlso pi.CanRead Then
                    ' The index argument is passed at every segment, so every property along the
                    ' path must accept it when IsProperty is 1 or 2.
                    If IsProperty = 0 Then
                        v1 = pi.GetValue(pobj, Nothing)
                    ElseIf IsProperty = 1 Then
                        v1 = pi.GetValue(pobj, New Object() {en_Value.Value}) 'SV
                    ElseIf IsProperty = 2 Then
                        v1 = pi.GetValue(pobj, New Object() {en_Value.ComValue}) 'SV
                    End If
                    ' Double and DoubleSimVar values are formatted at whatever segment they
                    ' appear. Because the result is a string or Double, such a property can only
                    ' be the last segment.
                    If pi.PropertyType.Equals(GetType(DoubleSimVar)) OrElse pi.PropertyType.Equals(GetType(Double)) Then
                        pobjValue = FormatValue(propertyName, v1)
                    Else
                        pobjValue = v1
                    End If
                Else
                    pobjValue = Nothing
                End If
            End If

            pobj = pobjValue

            index += 1
        End While
        Return pobj
    End Function

    Private Function GetComplexPropertyValueWhileDynamic(ByVal propertyName As String, Optional ByVal IsProperty As Integer = 0) As Object
        'if property name contains "." then need to iterrate to find the value
        Dim propertyList() As String = propertyName.Split("."c)
        Dim index As Integer = 0

        Dim value As Object = Nothing
        Dim pi As PropertyInfo
        Dim v1 As Object = Nothing
        Dim pobj As Object = Me
        Dim pobjValue As Object = Nothing
        While (index < propertyList.Length)
            If pobj IsNot Nothing Then
                pi = pobj.GetType.GetProperty(propertyList(index))

                If pi IsNot Nothing AndAlso pi.CanRead Then
                    ' Unlike GetComplexPropertyValue, the index argument goes only to the last
                    ' segment, and intermediate objects are read plainly.
                    If index = propertyList.Length - 1 Then
                        If IsProperty = 0 Then
                            v1 = pi.GetValue(pobj, Nothing)
                        ElseIf IsProperty = 1 Then
                            v1 = pi.GetValue(pobj, New Object() {en_Value.Value}) 'SV
                        ElseIf IsProperty = 2 Then
                            v1 = pi.GetValue(pobj, New Object() {en_Value.ComValue}) 'SV
                        End If
                    Else
                        v1 = pi.GetValue(pobj, Nothing)
                    End If

                    If pi.PropertyType.Equals(GetType(DoubleSimVar)) OrElse pi.PropertyType.Equals(GetType(Double)) Then
                        pobjValue = FormatValue(propertyName, v1)
                    Else
                        pobjValue = v1
                    End If
                Else
                    pobjValue = Nothing
                End If
            End If

            pobj = pobjValue

            index += 1
        End While
        Return pobj

    End Function

    Public Function FormatValue(ByVal propertyName As String, ByVal obj As Object) As Object
        If TypeOf obj Is SimVarBase Then
            Return CType(obj, SimVarBase).ToString
        Else
            Dim format As String = GetComplexFormat(propertyName.Split("."c))
            ' Anything that is not a Double, enum or string, including Nothing, keeps the -32767
            ' empty marker before the IsEmpty test.
            Dim eValue As Double = -32767.0

            If obj IsNot Nothing AndAlso obj.GetType.Equals(GetType(DoubleSimVar)) Then
                eValue = CDbl(obj.value)
            ElseIf obj IsNot Nothing AndAlso obj.GetType.Equals(GetType(Double)) Then
                eValue = CDbl(obj)
            ElseIf obj IsNot Nothing AndAlso obj.GetType.IsEnum Then
                Return EnumToString(obj)
            ElseIf obj IsNot Nothing AndAlso obj.GetType.Equals(GetType(String)) Then
                Return obj
            End If

            If IsEmpty(eValue) Then
                Return String.Empty
            ElseIf Not String.IsNullOrEmpty(format) Then
                ' The display format comes from the path. Without a format the raw Double is
                ' returned, not a string.
                Return eValue.ToString(format, CultureInfo.CurrentCulture)
            Else
                Return eValue
            End If
        End If

    End Function

    Private Function GetComplexFormat(ByVal plist() As String) As String
        Dim format As String = String.Empty
        ' A leading "SrcData" segment in a three-part path is dropped and the rest is looked up
        ' again. For example, "SrcData.Composition.X" resolves like "Composition.X". Any other
        ' length or prefix gives no format.
        If plist.Length = 3 Then
            If (String.Compare(plist(0), "SrcData", True) = 0) Then
                Dim ilist(1) As String
                ilist(0) = plist(1)
                ilist(1) = plist(2)
                format = GetComplexFormat(ilist)
            End If
        ElseIf plist.Length = 2 Then
            If (String.Compare(plist(0), "SrcData", True) = 0) Then
                format = XmlUtility.GetFormat("SourceData", plist(1))
            ElseIf (String.Compare(plist(0), "Composition", True) = 0) Then
                format = XmlUtility.GetFormat("Composition", plist(1))
            End If
        ElseIf plist.Length = 1 Then
            ' GetType is not virtual, so MyBase.GetType still yields the runtime type, and the
            ' lookup uses the derived class name.
            format = XmlUtility.GetFormat(MyBase.GetType.Name, plist(0))
        End If
        Return format
    End Function

    Public Function GetTypeDisplayName() As String
        Dim typeName As String = MyBase.GetType.Name
        'Break type name based on captial letter.
        Dim sb As New Text.StringBuilder()
        ' A space goes before every capital, so "DpCurve" becomes " Dp Curve" with a leading
        ' space, and "ABC" becomes " A B C".
        For Each c As Char In typeName
            If Char.IsUpper(c) Then
                sb.Append(" ")
            End If
            sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' pi is used on both objects, so oldObject must be of a type that has this property. A Nothing
    ''' old value leaves the current value. Variables are copied in SI into the existing instance.
    ''' </summary>
    Protected Sub TransferValuesFromOldToNew(ByVal oldObject As Object, ByVal pi As PropertyInfo)

        Dim oldValue As Object = pi.GetValue(oldObject, Nothing)
        If pi IsNot Nothing AndAlso oldValue IsNot Nothing Then
            If pi.PropertyType.IsSubclassOf(GetType(SimVarBase)) Then
                DirectCast(pi.GetValue(Me, Nothing), SimVarBase).CopyValue(DirectCast(oldValue, SimVarBase).ToNewUnit(en_Units.SI), en_Units.SI)
            ElseIf pi.PropertyType.IsEnum Then
                ' Enums are carried over by underlying number, so the old value may be a different
                ' enum type with the same numbers.
                pi.SetValue(Me, System.Enum.ToObject(pi.PropertyType, oldValue), Nothing)
            Else
                pi.SetValue(Me, Convert.ChangeType(oldValue, pi.PropertyType), Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Coupled properties are the properties which needs to be display simultaneously.  
    ''' For example, Dp is one of them when the user choose to display pressure at critical
    ''' flow in conventional calc.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Excluded()> _
    Public Overridable ReadOnly Property CoupledProperties() As IDictionary(Of String, String())
        Get
            ' A new, empty dictionary is built on every read. On this base class the coupled
            ' Validate overload therefore always throws ArgumentException for any key.
            Return New Dictionary(Of String, String())
        End Get
    End Property

    Public Shared Function GetWarningMessage(ByVal msg As String) As String
        ' Only messages that start with the shared leading string count as warnings. For example,
        ' vbCrLf & "Low flow" gives "Low flow". Changing the shared field affects every caller.
        If msg.StartsWith(WarningMessageLeadingString) Then
            Return msg.Remove(0, WarningMessageLeadingString.Length)
        Else
            Return String.Empty
        End If
    End Function


    Public Overridable Function Validate(ByVal name As String, ByVal value As Object, Optional ByVal isProperty As Integer = 0) As String
        'either simvar or not simvar.  If it is a simvar, name will be proprty name and value will be value in user unit.
        Dim sv As SimVarBase = Me.PropertyByName(name)

        If sv IsNot Nothing Then
            'this block has code to handle sim var.  value can be string, double, or integer.   
            Return sv.Validate(value)
        Else
            Dim pi As PropertyInfo = Nothing
            Dim pobj As Object = Me
            ' For non-variable properties only existence is checked, so any existing property
            ' validates to an empty string.
            If name.Contains(".") Then
                '---->> will need to get the real property for data validation <<--- 
                Me.GetObject(name, pi, pobj)
            Else
                pi = Me.GetType.GetProperty(name)
                pobj = Me
            End If
            If pi Is Nothing Then
                Return "Property does not exist"
            ElseIf pi.PropertyType.IsEnum Or (pi.PropertyType.Equals(GetType(Boolean))) Or (pi.PropertyType.Equals(GetType(String))) Then
                'No validation on enum because gui validates it on selection.  
            Else

            End If
            Return String.Empty
        End If
    End Function

    Public Overridable Function Validate(ByVal key As String, ByVal values() As Object, Optional ByVal isProperty As Integer = 0) As String()
        If Not CoupledProperties.ContainsKey(key) Then
            Throw New ArgumentException("specified key does not exist. ", "key")
        ElseIf CoupledProperties(key).Count > values.Count Then
            Throw New ArgumentException("Not enough values provided. ", "values()")
        End If

        Dim results((CoupledProperties(key).Count - 1)) As String

        For i As Integer = 0 To CoupledProperties(key).Count - 1
            results(i) = Me.Validate(CoupledProperties(key)(i), values(i), isProperty)
        Next

        Return results
    End Function

#Region "Clone and Copy"
    ''' <summary>
    ''' Shallow copy; derived classes override it to copy their own data.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Transfers the simvar values of bo, by property name and in SI units, to this object.
    ''' </summary>
    ''' <returns>False when bo is Nothing.</returns>
    Public Overridable Function CopyFrom(ByVal bo As BaseObject) As Boolean
        If bo Is Nothing Then Return False
        For Each sv As SimVarBase In SimVars
            Dim source As SimVarBase = bo.Item(sv.PropertyName)
            If source IsNot Nothing Then
                sv.CopyValue(source.InternalValueAsObject, Common.en_Units.SI)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The simvar of the given property name (same as the default property PropertyByName). Friend,
    ''' so the report tables that list an object's public properties leave it out.
    ''' </summary>
    <Excluded()>
    Friend ReadOnly Property Item(ByVal propertyName As String) As SimVarBase
        Get
            Return Me.PropertyByName(propertyName)
        End Get
    End Property
#End Region

#Region "Property Change Interface"

    Private _propertyChanged As PropertyChangedEventHandler

    Public Custom Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        AddHandler(ByVal value As PropertyChangedEventHandler)
            _propertyChanged = DirectCast([Delegate].Combine(_propertyChanged, value), PropertyChangedEventHandler)
        End AddHandler
        RemoveHandler(ByVal value As PropertyChangedEventHandler)
            _propertyChanged = DirectCast([Delegate].Remove(_propertyChanged, value), PropertyChangedEventHandler)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            Dim handler As PropertyChangedEventHandler = _propertyChanged
            If handler IsNot Nothing Then
                handler.Invoke(sender, e)
            End If
        End RaiseEvent
    End Event

    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

#Region "Iso Static Serialization"

    ''' <summary>
    ''' Handle simvar value changed and Notify property changed if flag NotifyChange is set.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub SimVarValueChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Dim sv As SimVarBase = DirectCast(sender, SimVarBase)
        OnSimVarChanged(sv)
    End Sub

    Protected Overridable Sub OnSimVarChanged(ByVal simVar As SimVarBase)
        ' The flag is checked again when the event fires, so a subscribed variable whose flag was
        ' turned off stops raising PropertyChanged on this object.
        If simVar.ShouldNotifyValueChange Then
            OnPropertyChanged(simVar.PropertyName)
        End If
    End Sub

    ''' <summary>
    ''' Add property changed event handler for sim vars which handles Notify flagpackage.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub AddSimVarValueChangedHandlers()
        ' The flag is tested once, here. A variable whose ShouldNotifyValueChange turns on later
        ' gets no handler, and a variable put in later by CreateSimVar gets none from this loop.
        For Each sv As SimVarBase In Me.SimVars.Where(Function(sv1) sv1.ShouldNotifyValueChange)
            AddHandler sv.PropertyChanged, AddressOf Me.SimVarValueChanged
        Next
    End Sub

    ''' <summary>
    ''' This method actually should be delayed until the real deserialization callback time.
    ''' But it will be too difficult to support procedures in that deserialization callback.
    ''' So for an early returned openproject function, we should be shown when we finish deserialization.
    ''' </summary>
    ''' <param name="info"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub ShowLoadingProgress(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    End Sub

    Public Overridable Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization

    End Sub

    ''' <summary>
    ''' Because this class implements ISerializable, only what this method writes is saved. Plain
    ''' fields and PropertyChanged subscribers are not written, and only variables with
    ''' ShouldSerialize set are included.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        For Each sv As SimVarBase In Me.SimVars.Where(Function(simVar As SimVarBase) simVar.ShouldSerialize)
            info.AddValue(sv.PropertyName, sv.InternalValueAsObject, sv.ValueType)
        Next
    End Sub

    ''' <summary>
    ''' Me.New() first builds every variable with its default value and its handler. Each
    ''' serializable variable is then overwritten from the stream under its PropertyName key, which
    ''' is the same key GetObjectData writes.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Me.New()
        ShowLoadingProgress(info, context)
        For Each sv As SimVarBase In Me.SimVars.Where(Function(simVar As SimVarBase) simVar.ShouldSerialize)
            Try
                ' A missing entry raises SerializationException, which is swallowed, so that
                ' variable keeps its default from InitializeSimVars.
                sv.CopyValue(info.GetValue(sv.PropertyName, sv.ValueType), en_Units.SI)
            Catch ex As SerializationException
            Catch ex As InvalidCastException
                ' An en_YesNo variable whose stream holds a Boolean is converted, True to en_YesNo
                ' value 1 and False to 0. Any other cast failure is rethrown and ends
                ' deserialization.
                If sv.ValueType = GetType(en_YesNo) Then
                    Dim temp As Boolean = CBool(info.GetValue(sv.PropertyName, GetType(Boolean)))
                    sv.CopyValue(CType(If(temp, 1, 0), en_YesNo), en_Units.SI)
                Else
                    Throw
                End If
            End Try
        Next
    End Sub


    ''' <summary>
    ''' Fix up work due to recall task only recall Integer type back from serialization streams.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Overridable Sub RecallFixUp()

    End Sub


#End Region
    ''' <summary>
    '''   Import property
    '''   Import a "Key - Value" combination.
    ''' </summary>
    ''' <param name="propertyName"> Name of the property </param>
    ''' <param name="propertyValue"> Value of the property </param>
    ''' <param name="args"> Any other private parameters</param>
    ''' <returns></returns>
    ''' <remarks>Works on COM Values (strings)</remarks>
    Public Overridable Function ImportProperty(ByVal propertyName As String, ByVal propertyValue As String, ParamArray args() As Object) As Boolean

        If Me.PropertyByName(propertyName) IsNot Nothing Then
            ' Imported variable text is read in Metric units, whereas SetPropertyValue,
            ' CreateSimVar and deserialization use SI.
            Me.PropertyByName(propertyName).CopyValue(propertyValue, en_Units.Metric)
        Else
            'only other property objects
            Me.SetPropertyValue(propertyName, propertyValue)
        End If
        ' Always True; failures surface only as exceptions.
        Return True
    End Function

    ''' <summary>
    '''   Export property
    '''   Export the "Key - Value" combination of a specific property
    ''' </summary>
    ''' <param name="propertyName"> Name of the property </param>
    ''' <param name="args"> Any other private parameters</param>
    ''' <returns>Key value pair </returns>
    ''' <remarks>Works on COM Values (strings)</remarks>
    Public Overridable Function ExportProperty(ByVal propertyName As String, ParamArray args() As Object) As String

        Dim val As String = String.Empty
        If Me.PropertyByName(propertyName) IsNot Nothing Then
            val = Me.PropertyByName(propertyName).ComValue
        Else
            'only other property objects
            val = Me.GetPropertyValue(propertyName)
        End If
        ' The empty marker is exported as an empty string, and other values are trimmed.
        If val = "-32767" Then
            val = String.Empty
        End If
        If Not String.IsNullOrEmpty(val) Then
            Return val.Trim()
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' 	Get Definition as an XElement
    ''' 	Recusively call itself to get definition of whole object.
    ''' </summary>
    ''' <param name="index">the index of Cell, Only Usefully for Excel</param>
    ''' <param name="defType"> Definition type (Excel or XML)
    '''  Excel Category = "e"
    '''  XML Category = "x" </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ExportDef> _
    Public Shared Function GetDefinitionXML(ByVal root As XElement, ByVal operation As String, ByVal operationValue As String, ByVal defType As String, ByVal type As System.Type, Optional ByVal index As Integer = -1) As XElement
        Dim parenNode As XElement = root
        Dim pc As PropertyInfo() = type.GetProperties(BindingFlags.Public Or BindingFlags.Instance)

        ' An index of -1 means Excel cells are numbered from 1. Because index is passed ByVal, the
        ' caller never sees the advanced count.
        If index = -1 Then
            index = 1
        End If
        ' GetProperties returns properties in no guaranteed order, and Excel cell indices follow
        ' that order.
        For Each p As PropertyInfo In pc
            If Not Attribute.IsDefined(p, GetType(ExcludedAttribute)) AndAlso (String.Compare(p.Name.Trim, "ExtendedProperties", True) <> 0) AndAlso (String.Compare(p.Name.Trim, "ConnectionDictionary", True) <> 0) Then
                ' Only value types, strings and SimVarBase subclasses produce nodes. Other
                ' class-typed properties are skipped and not descended into.
                If (p.PropertyType.IsValueType OrElse p.PropertyType.Equals(GetType(String))) OrElse (p.PropertyType.IsClass AndAlso p.PropertyType.IsSubclassOf(GetType(SimVarBase))) Then
                    Dim resultName As String = p.Name.Trim()
                    Dim propertyNode As XElement = Nothing
                    ' The definition type is matched by its first letter only. "x" means XML, "e"
                    ' means Excel, and anything else gives a typed definition.
                    If defType.StartsWith("x") Then
                        If (Attribute.IsDefined(p, GetType(OneDimensionArrayWithTwoAttribute))) Then
                            'upstream
                            resultName = "Upstream" & resultName
                            propertyNode = XmlUtility.CreateChildXElement(resultName, operation, operationValue, "")
                            parenNode.Add(propertyNode)
                            'downstream
                            resultName = "Downstream" & p.Name.Trim()
                            propertyNode = XmlUtility.CreateChildXElement(resultName, operation, operationValue, "")
                            parenNode.Add(propertyNode)
                        Else
                            'default
                            propertyNode = XmlUtility.CreateChildXElement(resultName, operation, operationValue, "")
                            parenNode.Add(propertyNode)
                        End If
                    ElseIf defType.StartsWith("e") Then
                        ' A two-sided property uses two consecutive cells. For example, starting
                        ' at 1, a plain property takes 1 and a following two-sided one takes 2 and
                        ' 3.
                        If (Attribute.IsDefined(p, GetType(OneDimensionArrayWithTwoAttribute))) Then
                            'upstream
                            resultName = "Upstream" & resultName
                            propertyNode = XmlUtility.CreateChildXElement(resultName, operation, operationValue, index.ToString())
                            parenNode.Add(propertyNode)
                            index += 1
                            'downstream
                            resultName = "Downstream" & p.Name.Trim()
                            propertyNode = XmlUtility.CreateChildXElement(resultName, operation, operationValue, index.ToString())
                            parenNode.Add(propertyNode)
                            index += 1
                        Else
                            'default

                            propertyNode = XmlUtility.CreateChildXElement(resultName, operation, operationValue, index.ToString())
                            parenNode.Add(propertyNode)
                            index += 1
                        End If
                    Else
                        'the types list is double, integer, string
                        If (Attribute.IsDefined(p, GetType(OneDimensionArrayWithTwoAttribute))) Then
                            'upstream
                            resultName = "Upstream" & resultName
                            propertyNode = XmlUtility.CreateChildXElement(resultName, operation, operationValue, p.PropertyType, "")
                            parenNode.Add(propertyNode)
                            'downstream
                            resultName = "Downstream" & p.Name.Trim()
                            propertyNode = XmlUtility.CreateChildXElement(resultName, operation, operationValue, p.PropertyType, "")
                            parenNode.Add(propertyNode)
                        Else
                            'default

                            propertyNode = XmlUtility.CreateChildXElement(resultName, operation, operationValue, p.PropertyType, "")
                            parenNode.Add(propertyNode)
                        End If
                    End If
                End If
            End If
        Next

        Return parenNode
    End Function

    ''' <summary>
    '''   Get XMLdata
    ''' </summary>
    ''' <param name="root"> Parent node </param>
    ''' <param name="defNode"> Column node </param>
    ''' <param name="defType"> Definition type (Excel or XML)
    '''  Excel definition = "e"
    '''  XML definition = "x" </param>
    ''' <param name="args"> Additional data to be passed </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function GetXMLData(ByVal root As XElement, ByVal defNode As XElement, ByVal defType As String, ParamArray args() As Object) As XElement Implements IExportImportSupport.GetXMLData
        Dim parentNode As XElement = root

        Dim resultName As String = String.Empty
        Dim resultOffset As String = String.Empty
        Dim resultValue As String = String.Empty
        For Each p As XElement In defNode.Elements()
            'the leaf nodes always contains the property we want.
            'and those properties has only one dimension which is SubClass type
            'and Value type that is supported by user
            If Not p.HasElements Then
                ' Export is skipped only when the attribute says No, ignoring case. Unlike
                ' CanExport, a missing or other value still exports.
                If Not (String.Compare(XmlUtility.GetAttributeValue(p, en_Attribute.Export.ToString).ToString, en_YesNo.No.ToString, True) = 0) Then
                    resultName = p.Name.ToString
                    resultOffset = XmlUtility.GetAttributeValue(p, "Offset")
                    'P.Name is same with propery Name
                    'Offset has curve number and the column number
                    'Example:U1_1  <Offset>1!O:O</Offset>  <Offset>2!P:W</Offset>
                    If TypeOf Me Is DpCurve Then
                        resultOffset = GenerateCurveNodeName(Integer.Parse(args(0).ToString), resultOffset, defType)
                    ElseIf TypeOf Me Is DpCurvePt Then
                        resultOffset = GeneratePointNodeName(resultOffset, Integer.Parse(args(0).ToString), Integer.Parse(args(1).ToString), defType)
                    End If
                    resultValue = Me.ExportProperty(resultName)
                    If defType.StartsWith("x") Then
                        parentNode.Add(XmlUtility.CreateChildDataElement(resultOffset, resultValue))
                    ElseIf defType.StartsWith("e") Then
                        ' Excel offsets are prefixed with "Cell".
                        resultOffset = "Cell" & resultOffset
                        parentNode.Add(XmlUtility.CreateChildDataElement(resultOffset, resultValue, resultName))
                    Else
                        parentNode.Add(XmlUtility.CreateChildDataElement(resultOffset, resultValue, XmlUtility.GetAttributeValue(p, "Type"), XmlUtility.GetAttributeValue(p, "Length")))
                    End If
                End If
            End If
        Next
        Return parentNode
    End Function
    ''' <summary>
    '''   Set XMLdata
    '''   Sets simulation data from XML
    ''' </summary>
    ''' <param name="dataNode"> Contains information about data and it also holds the property name</param>
    ''' <param name="defNode"> XML parent node (contains several child nodes, each representing a property)</param>
    ''' <param name="defType"> Defines how the propery is going to be exported (Excel or XML) </param>
    ''' <param name="args"> Additional data to be passed </param>
    ''' <remarks></remarks>
    Public Overridable Sub SetXMLData(ByVal dataNode As XElement, ByVal defNode As XElement, ByVal defType As String, ParamArray args() As Object) Implements IExportImportSupport.SetXMLData
        Dim resultValue As String = String.Empty

        For Each p As XElement In defNode.Elements()
            'the leaf nodes always contains the property we want.
            'and those properties has only one dimension. 
            If Not p.HasElements Then
                ' Import needs the attribute to equal Yes, ignoring case and surrounding spaces.
                ' Connection properties are never imported here.
                If CBool(IIf(String.Compare(XmlUtility.GetAttributeValue(p, "Import").Trim(), en_YesNo.Yes.ToString().Trim(), True) = 0, True, False)) And Not XmlUtility.IsConnectionProperty(p.Name.ToString()) Then
                    resultValue = XmlUtility.RetrieveValueFromDataNode(p, dataNode, defType, "")
                    Me.ImportProperty(p.Name.ToString(), resultValue)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' When IsContained("Import") = "Yes", return true
    ''' </summary>
    ''' <param name="defNode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function CanImport(ByVal defNode As XElement) As Boolean
        Return IIf(String.Compare(XmlUtility.GetAttributeValue(defNode, en_Attribute.Import.ToString().Trim), en_YesNo.Yes.ToString().Trim, True) = 0, True, False)
    End Function

    ''' <summary>
    ''' When IsContained("Contained") = True, return true
    ''' </summary>
    ''' <param name="defNode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function IsContained(ByVal defNode As XElement) As Boolean
        Return IIf(String.Compare(XmlUtility.GetAttributeValue(defNode, en_Attribute.Contained.ToString().Trim), en_YesNo.Yes.ToString().Trim, True) = 0, True, False)
    End Function

    Protected Function CanExport(ByVal defnode As XElement) As Boolean
        Return IIf(String.Compare(XmlUtility.GetAttributeValue(defnode, en_Attribute.Export.ToString.Trim), en_YesNo.Yes.ToString().Trim, True) = 0, True, False)
    End Function
    Private Function GenerateCurveNodeName(ByVal curveIndex As Integer, ByVal source As String, ByVal defType As String) As String
        'Only replace '0" to "CurveIndex'.    
        'For example: input: U1_#
        '             return Excel: U1_1 (the number represent index of cell)
        '                    XML  : U1_Index1 (Index1 represent the string of index of Cell)
        'The value of Excel exported from v7.3 is string. So this change requres all data is u1-uCPD_1.
        'Also return expression , When defType equle "x",  
        'if source data is (U1-uCPD_1), should return 3!O:O like this.
        Dim result As String = XmlUtility.ParseCurveOffset(source, curveIndex)
        ' Only Excel offsets go through XMLDoMaths; XML offsets are returned as parsed.
        If defType.StartsWith("e") Then
            result = XmlUtility.XMLDoMaths(result)
        End If
        Return result
    End Function
    Private Function GeneratePointNodeName(ByVal source As String, ByVal curveIndex As Integer, ByVal pointIndex As Integer, ByVal defType As String) As String
        'Only replace '0" to "CurveIndex'.    
        'For example: input: U1_#
        '             return Excel: U1_1 (the number represent index of cell)
        'When defType equle "x",  
        'if source data is (U1-uCPD_6), should return 1!N:N like this.
        Dim result As String = XmlUtility.ParsePointOffset(source, pointIndex, curveIndex)
        If defType.StartsWith("e") Then
            result = XmlUtility.XMLDoMaths(result)
        End If
        Return result
    End Function

    Protected Overridable Sub CreateParentDataElement(ByRef node As XElement, ByVal defNode As XElement, ByVal defType As String)
        ' node is ByRef: the caller's variable is replaced by the element XmlUtility returns. When
        ' one already exists, it is passed in with the new element. Excel uses DataBy, StartAt and
        ' PerItem, and other types use "Row".
        If node Is Nothing Then
            If defType.StartsWith("x") Then
                node = XmlUtility.CreateParentDataElement(XmlUtility.GetAttributeValue(defNode, en_Attribute.ItemTag.ToString), Nothing)
            ElseIf defType.StartsWith("e") Then
                node = XmlUtility.CreateParentDataElement(XmlUtility.GetAttributeValue(defNode, en_Attribute.DataBy.ToString), XmlUtility.GetAttributeValue(defNode, en_Attribute.StartAt.ToString), XmlUtility.GetAttributeValue(defNode, en_Attribute.PerItem.ToString), Nothing)
            Else
                node = XmlUtility.CreateParentDataElement("Row", Nothing)
            End If
        Else
            If defType.StartsWith("x") Then
                node = XmlUtility.CreateParentDataElement(XmlUtility.GetAttributeValue(defNode, en_Attribute.ItemTag.ToString), node)
            ElseIf defType.StartsWith("e") Then
                node = XmlUtility.CreateParentDataElement(XmlUtility.GetAttributeValue(defNode, en_Attribute.DataBy.ToString), XmlUtility.GetAttributeValue(defNode, en_Attribute.StartAt.ToString), XmlUtility.GetAttributeValue(defNode, en_Attribute.PerItem.ToString), node)
            Else
                node = XmlUtility.CreateParentDataElement("Row", node)
            End If
        End If
    End Sub

End Class
