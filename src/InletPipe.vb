' Models an inlet pipe segment whose size, geometry and loss data live in named simulation
' variables registered by InitializeSimVars, plus a list of fittings kept outside those variables.
' Construction can fill material, roughness, size and schedule from the application preferences
' and the current case's pipe-size tables. Import, export, copy and validation reach the values by
' their registered name through Item. Fittings travel separately: as a "|"-delimited string on
' import and export, and as their own entry in serialization. For XML exchange,
' GetInletPipeDefinitionXML builds a definition whose Offset attributes GetXMLData and SetXMLData
' then parse.
Imports Common
Imports PropertyDatabase
Imports System.Runtime.Serialization

<Serializable()>
Public Class InletPipe
    Inherits BaseObject
    Implements AbstractPipe

    <Excluded()>
    Public Property LimitReached() As Boolean
        Get
            Return m_LimitReached.Value
        End Get
        Set(ByVal value As Boolean)
            m_LimitReached.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Set to True by UpdateDataFromPipeSizeInfo and never cleared in this class, so whoever reads
    ''' it decides when to reset it.
    ''' </summary>
    Public PipeSizeUpdatedForSizingFlag = False

    ''' <summary>
    ''' Copies size, schedule, wall dimensions and material from a pipe-size table entry; diameter
    ''' and thickness are written through Value, and the nominal size passes through the trimming
    ''' setter.
    ''' </summary>
    Public Sub UpdateDataFromPipeSizeInfo(s As PipeSizeInfo)
        Me.NominalDiameter = s.Nominal
        Me.Schedule = s.Schedule
        Me.InternalDiameter.Value = s.InternalDiameter.Value
        Me.Thickness.Value = s.Thickness.Value
        Me.Material = s.Material
        PipeSizeUpdatedForSizingFlag = True

    End Sub

    <Excluded()>
    Public Property Name() As String
        Get
            Return (m_Name.Value)
        End Get
        Set(ByVal value As String)

            ' Writing only on a real change leaves the SimVar untouched when the same name is
            ' assigned again.
            If m_Name.Value <> value Then
                m_Name.Value = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Reads the same stored name as Name, but without the Excluded attribute.
    ''' </summary>
    Public ReadOnly Property SegmentName As String
        Get
            Return m_Name.Value
        End Get
    End Property

    <Excluded()>
    Public ReadOnly Property UID() As Guid
        Get
            ' The identifier is created on first read and kept afterwards, so an object whose UID
            ' is never read still holds Guid.Empty.
            If m_UniqueID = Guid.Empty Then
                m_UniqueID = Guid.NewGuid
            End If
            Return m_UniqueID
        End Get
    End Property

    Public Property Sizeable() As en_YesNo
        Get
            Return m_Sizeable.Value
        End Get
        Set(ByVal value As en_YesNo)
            m_Sizeable.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only mirror of Sizeable over the same SimVar, marked Excluded.
    ''' </summary>
    <Excluded>
    Public ReadOnly Property IsSizeable() As en_YesNo
        Get
            Return m_Sizeable.Value
        End Get
    End Property

    Public Property UsePipeClass() As en_YesNo
        Get
            Return m_UsePipeClass.Value
        End Get
        Set(ByVal value As en_YesNo)
            m_UsePipeClass.Value = value
        End Set
    End Property

    ''' <summary>
    ''' DoubleSimVar properties hand out the live SimVar, so callers change the value through it, as
    ''' InitFromPreferences does with InternalValue, rather than through a setter.
    ''' </summary>
    Public ReadOnly Property Thickness() As DoubleSimVar
        Get
            Return Me.m_Thickness
        End Get
    End Property

    Public ReadOnly Property InternalDiameter() As DoubleSimVar
        Get
            Return Me.m_InternalDiameter
        End Get
    End Property

    Public Property Schedule() As String
        Get
            Return m_Schedule.Value
        End Get
        Set(ByVal value As String)
            m_Schedule.Value = value
        End Set
    End Property

    Public Property NominalDiameter() As String
        Get
            Return Me.m_NominalDiameter.Value
        End Get
        Set(ByVal value As String)
            ' Stored trimmed, so " 12 inch " is kept as "12 inch" and compares equal to table
            ' entries.
            Me.m_NominalDiameter.Value = value.Trim
        End Set
    End Property

    Public ReadOnly Property Roughness() As DoubleSimVar
        Get
            Return Me.m_Roughness
        End Get
    End Property

    Public Property Material() As en_Material
        Get
            Return Me.m_Material.Value
        End Get
        Set(ByVal Value As en_Material)
            Me.m_Material.Value = Value
        End Set
    End Property

    Public ReadOnly Property ElevationChange() As DoubleSimVar
        Get
            Return Me.m_ElevationChange
        End Get
    End Property

    Public ReadOnly Property Length() As DoubleSimVar
        Get
            Return Me.m_Length
        End Get
    End Property

    Public ReadOnly Property KMultiply() As DoubleSimVar
        Get
            Return Me.m_KMultiply
        End Get
    End Property

    Public ReadOnly Property KOffset() As DoubleSimVar
        Get
            Return Me.m_KOffset
        End Get

    End Property

    ''' <summary>
    ''' An index outside 0 to Count-1 reads as Nothing and a write to it is ignored, so the list
    ''' never grows through this indexer.
    ''' </summary>
    Default Public Property Fitting(ByVal index As Integer) As Fitting
        Get
            If index >= 0 AndAlso index < Me.m_Fittings.Count Then
                Return m_Fittings.Item(index)
            Else : Return Nothing
            End If
        End Get
        Set(ByVal value As Fitting)
            If index >= 0 And index < Me.m_Fittings.Count Then
                Me.m_Fittings.Item(index) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the list reference itself, so the pipe then shares the caller's list
    ''' object.
    ''' </summary>
    Public Property Fittings() As List(Of Fitting)
        Get
            Return Me.m_Fittings
        End Get
        Set(ByVal value As List(Of Fitting))
            Me.m_Fittings = value
        End Set
    End Property

    Public ReadOnly Property FittingCount() As Integer
        Get
            Return Me.m_Fittings.Count
        End Get
    End Property

#Region "Constructor"
    ''' <summary>
    ''' Delegates with loadDefaultValues True, so preferences are applied before the name is set.
    ''' </summary>
    Public Sub New(ByVal pipeName As String)
        Me.New(loadDefaultValues:=True)
        Me.Name = pipeName
    End Sub

    ''' <summary>
    ''' The name is set first; passing False skips InitFromPreferences and leaves material,
    ''' roughness and size as they are.
    ''' </summary>
    Public Sub New(Optional ByVal pipeName As String = "",
                            Optional ByVal loadDefaultValues As Boolean = True)
        Me.Name = pipeName
        If loadDefaultValues Then InitFromPreferences()
    End Sub
#End Region

    ''' <summary>
    ''' Load material specific values from Preference into pipe.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitFromPreferences()
        ' Material is set first because the roughness choice, the default schedule and both size
        ' lookups all depend on it.
        Dim Pref As Preference = FlarenetApplication.Instance.GetPreferences
        Me.Material = Pref.DefaultMaterial
        ' Carbon steel takes the CS roughness; every other material takes the SS roughness.
        Me.Roughness.InternalValue = IIf(Me.Material = en_Material.CarbonSteel,
                                         Pref.DefaultCsRoughness.InternalValue,
                                         Pref.DefaultSsRoughness.InternalValue)

        ' Without a pipe class the pipe aims for 12 inch at schedule "40" for carbon steel or
        ' "40S" otherwise; with a pipe class it takes an entry from the class list for the
        ' material.
        If Pref.DefaultUseClass = en_YesNo.No Then
            Me.UsePipeClass = en_YesNo.No

            Dim defaultSize = "12 inch"
            Dim defaultSchedule = If(Me.Material = en_Material.CarbonSteel, "40", "40S")
            ' Null entries are skipped before Material is compared.
            Dim pl As List(Of PipeSizeInfo) = FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.FindAll(Function(p) p IsNot Nothing AndAlso p.Material = Me.Material)
            Dim pd = pl.Find(Function(p) p.Nominal = defaultSize And p.Schedule = defaultSchedule)
            ' If the 12 inch entry is absent, the first table entry of the same material is used;
            ' if the material has no entries at all, size, schedule and dimensions keep their
            ' existing values.
            If pd Is Nothing Then pd = FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.Find(Function(p) p IsNot Nothing AndAlso p.Material = Me.Material)

            If Not pd Is Nothing Then
                Me.NominalDiameter = pd.Nominal
                Me.Schedule = pd.Schedule
                Me.InternalDiameter.InternalValue = pd.InternalDiameter.InternalValue
                Me.Thickness.InternalValue = pd.Thickness.InternalValue
            End If
        Else
            Me.UsePipeClass = en_YesNo.Yes


            ' Among non-null class entries of this material, takes the one whose Nominal sorts
            ' first as a string, so "10 inch" comes before "2 inch".
            Dim pd = FlarenetApplication.Instance.CurrentCase.PipeSizes.PipeClassList.Values.Where(Function(p) p IsNot Nothing).Where(Function(p) p.Material = Me.Material).OrderBy(Function(p) p.Nominal).FirstOrDefault
            ' With no match the size fields stay unchanged, while UsePipeClass is already Yes.
            If pd IsNot Nothing Then
                Me.NominalDiameter = pd.Nominal
                Me.Schedule = pd.Schedule
                Me.InternalDiameter.InternalValue = pd.InternalDiameter.InternalValue
                Me.Thickness.InternalValue = pd.Thickness.InternalValue
            End If
        End If

    End Sub

#Region "SimulationVariables"
    ''' <summary>
    ''' Backing store for UID, filled on first read.
    ''' </summary>
    Protected Property m_UniqueID As Guid

    Protected Property m_Name As StringSimVar
    Protected Property m_Sizeable As EnumSimVar(Of en_YesNo)
    Protected Property m_UsePipeClass As EnumSimVar(Of en_YesNo)
    Protected Property m_InternalDiameter As DoubleSimVar
    Protected Property m_Thickness As DoubleSimVar
    Protected Property m_Schedule As StringSimVar
    Protected Property m_NominalDiameter As StringSimVar
    Protected Property m_Roughness As DoubleSimVar
    Protected Property m_Material As EnumSimVar(Of en_Material)

    Protected Property m_ElevationChange As DoubleSimVar
    Protected Property m_Length As DoubleSimVar
    Protected Property m_KMultiply As DoubleSimVar
    Protected Property m_KOffset As DoubleSimVar
    Protected Property m_LimitReached As BooleanSimVar

    ''' <summary>
    ''' Starts as an empty list; fittings are not a SimVar, so CopyFrom, serialization and
    ''' import/export each handle them on their own path.
    ''' </summary>
    Protected Property m_Fittings As New List(Of Fitting)
#End Region


    ''' <summary>
    ''' Each SimVar is registered under the name given here, which is the key used by Item,
    ''' ExportProperty, ImportProperty and the XML definitions. Thickness is registered as
    ''' "WallThickness". A default of -32767 marks a value not yet set, which ExportProperty turns
    ''' into an empty string.
    ''' </summary>
    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()
        m_Name = CreateSimVar(Of String)(New FlagPackage(True, True, True, True, False, ""),
                                         "Name", String.Empty)
        ' Pipes default to not sizeable.
        m_Sizeable = CreateSimVar(Of en_YesNo)("Sizeable", en_YesNo.No)
        m_UsePipeClass = CreateSimVar(Of en_YesNo)("UsePipeClass", -32767.0R)
        m_InternalDiameter = CreateSimVar(Of Double)("InternalDiameter", -32767.0R,
                                                     en_UnitEnum.SmallLength)
        m_Schedule = CreateSimVar(Of String)("Schedule", String.Empty)  ' not used no units conversion: pipe
        m_NominalDiameter = CreateSimVar(Of String)("NominalDiameter", String.Empty)  ' not used no units conversion: pipe
        m_Roughness = CreateSimVar(Of Double)("Roughness", -32767.0R, en_UnitEnum.SmallLength)
        m_Thickness = CreateSimVar(Of Double)("WallThickness", -32767.0R,
                                              en_UnitEnum.SmallLength)
        m_Material = CreateSimVar(Of en_Material)("Material", -32767.0R)    'Pipe only

        ' Length, elevation change and the fitting-loss adjustments start at zero, unlike the size
        ' values.
        m_ElevationChange = CreateSimVar(Of Double)("ElevationChange", 0.0R, en_UnitEnum.Length)
        m_Length = CreateSimVar(Of Double)("Length", 0.0R, en_UnitEnum.Length)
        m_KMultiply = CreateSimVar(Of Double)("FittingsLossMultiply", 0.0R, en_UnitEnum.NotSpecified)
        m_KOffset = CreateSimVar(Of Double)("FittingsLossOffset", 0.0R, en_UnitEnum.NotSpecified)
        m_LimitReached = CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False, ""),
                                                  "LimitReached", False)
    End Sub

#Region "Export Property"


    ''' <summary>
    ''' Fills the shared key-to-display-name map on a call that finds it empty, then returns the
    ''' same instance to every caller, so changes a caller makes to it are seen by all pipes.
    ''' </summary>
    Public Shared Function PropertyDisplayNameDictionaryOne() As Dictionary(Of String, String)
        If m_PropertyDisplayNameDictionaryOne Is Nothing Then
            m_PropertyDisplayNameDictionaryOne = New Dictionary(Of String, String)
        End If

        If m_PropertyDisplayNameDictionaryOne.Count = 0 Then
            m_PropertyDisplayNameDictionaryOne.Add("Length", FnetResources.ResourcesProperty.Property_Length)
            m_PropertyDisplayNameDictionaryOne.Add("ElevationChange",
                                                   FnetResources.ResourcesProperty.Property_ElevationChange)
            m_PropertyDisplayNameDictionaryOne.Add("Roughness", FnetResources.ResourcesProperty.Property_Roughness)
            m_PropertyDisplayNameDictionaryOne.Add("ThermalConductivity",
                                                   FnetResources.ResourcesProperty.Property_ThermCond)
            m_PropertyDisplayNameDictionaryOne.Add("InternalDiameter",
                                                   FnetResources.ResourcesProperty.Property_InternalDiameter)
            m_PropertyDisplayNameDictionaryOne.Add("WallThickness",
                                                   FnetResources.ResourcesProperty.Property_WallThickness)
            m_PropertyDisplayNameDictionaryOne.Add("LengthMultiplier",
                                                   FnetResources.ResourcesProperty.Property_LengthMultiplier)
            m_PropertyDisplayNameDictionaryOne.Add("FittingsLossMultiply",
                                                   FnetResources.ResourcesProperty.Property_FittingsLossMultiply)
            m_PropertyDisplayNameDictionaryOne.Add("FittingsLossOffset",
                                                   FnetResources.ResourcesProperty.Property_FittingsLossOffset)
            m_PropertyDisplayNameDictionaryOne.Add("Temperature",
                                                   FnetResources.ResourcesProperty.Property_Temperature)
            m_PropertyDisplayNameDictionaryOne.Add("WindVelocity",
                                                   FnetResources.ResourcesProperty.Property_WindVelocity)
            m_PropertyDisplayNameDictionaryOne.Add("Thickness",
                                                   FnetResources.ResourcesProperty.Property_Thickness)
            m_PropertyDisplayNameDictionaryOne.Add("InsulationThermalConductivity",
                                                   FnetResources.ResourcesProperty.Property_InsulationThermalConductivity)
            m_PropertyDisplayNameDictionaryOne.Add("OutletTemperatureSpecification",
                                                   FnetResources.ResourcesProperty.Property_OutletTemperatureSpecification)
            m_PropertyDisplayNameDictionaryOne.Add("Duty", FnetResources.ResourcesProperty.Property_Duty)
            m_PropertyDisplayNameDictionaryOne.Add("Elements", FnetResources.ResourcesProperty.Property_Elements)
        End If

        Return m_PropertyDisplayNameDictionaryOne
    End Function

#End Region

    Private Shared Property m_PropertyDisplayNameDictionaryOne As New Dictionary(Of String, String)


    ''' <summary>
    ''' Built on first access and kept per instance.
    ''' </summary>
    Private Property m_CoupledProperties As IDictionary(Of String, String())

    Public Overrides ReadOnly Property CoupledProperties As IDictionary(Of String, String())
        Get
            If m_CoupledProperties Is Nothing Then
                m_CoupledProperties = New Dictionary(Of String, String())
                ' Order matters: Validate reads index 0 as the length and index 1 as the elevation
                ' change.
                m_CoupledProperties.Add(BaseObject.LengthCoupledPropertiesKey, New String() {"Length", "ElevationChange"})

            End If
            Return m_CoupledProperties
        End Get
    End Property


    ''' <summary>
    ''' Only the coupled length key is handled here; every other key goes to the base class.
    ''' </summary>
    Public Overrides Function Validate(key As String, values() As Object, Optional isProperty As Integer = 0) As String()

        Select Case key

            Case BaseObject.LengthCoupledPropertiesKey
                ' Holds one message per coupled property, index 0 for length and 1 for elevation
                ' change; an empty entry means no error.
                Dim val = New String(1) {}
                For i = 0 To 1
                    ' Each value is first checked alone under its own property name, which reaches
                    ' the base class through Case Else.
                    val(i) = Validate(CoupledProperties(BaseObject.LengthCoupledPropertiesKey)(i), values(i), isProperty)
                Next

                ' If either single check fails, those messages are returned before any parsing, so
                ' the parse below sees only values that passed.
                If val.Where(Function(r) String.IsNullOrEmpty(r) = False).Count > 0 Then
                    Return val
                End If

                ' Parsed in the current culture, so a comma decimal separator is accepted where
                ' the culture uses one.
                Dim le As Double = Double.Parse(values(0), System.Globalization.NumberStyles.Any,
                                                System.Globalization.CultureInfo.CurrentCulture)
                Dim ele As Double = Double.Parse(values(1), System.Globalization.NumberStyles.Any,
                                                 System.Globalization.CultureInfo.CurrentCulture)
                ' The rise or drop cannot exceed the run. With length 10, an elevation change of
                ' -12 fails since 12 > 10, while 10 passes. On failure both entries get the same
                ' message.
                If Math.Abs(ele) > le Then
                    val(0) = "Absolute Elevation change cannot be larger than the pipe length."
                    val(1) = val(0)
                End If
                Return val
            Case Else
                Return MyBase.Validate(key, values, isProperty)
        End Select


    End Function


    ''' <summary>
    ''' Returns False for a null source. Otherwise it copies each SimVar by property name in SI
    ''' units, so no unit conversion alters the stored value. It then copies the fittings list, and
    ''' copies the name only when withName is True.
    ''' </summary>
    Public Overloads Function CopyFrom(ip As InletPipe, Optional ByVal withName As Boolean = False) As Boolean
        If ip Is Nothing OrElse TypeOf (ip) IsNot InletPipe Then Return False

        For Each sv In Me.SimVars
            sv.CopyValue(ip.Item(sv.PropertyName).InternalValueAsObject, en_Units.SI)
        Next

        ' The list is copied, so adding or removing a fitting on one pipe does not change the
        ' other; the fitting items themselves are shared.
        Me.Fittings = New List(Of Fitting)(ip.Fittings)

        If withName Then
            Me.Name = ip.Name
        End If

        Return True
    End Function


    ''' <summary>
    ''' The new pipe's constructor first applies preference defaults, which CopyFrom then overwrites
    ''' for each SimVar of the copy.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim clonedObj As New InletPipe(Me.Name)
        clonedObj.CopyFrom(Me)
        Return clonedObj
    End Function

    ''' <summary>
    ''' Fittings are written under the "Fittings" key after the base data; the serialization
    ''' constructor reads that key back.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("Fittings", Me.m_Fittings, GetType(List(Of Fitting)))
    End Sub

    ''' <summary>
    ''' Any failure reading "Fittings", including a stream without that entry, is swallowed, and the
    ''' pipe keeps the empty list it starts with.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)

        Try
            Me.m_Fittings = DirectCast(info.GetValue("Fittings", GetType(List(Of Fitting))), List(Of Fitting))

        Catch ex As Exception
        End Try

    End Sub

#Region "Import/Export"
    ''' <summary>
    ''' defType picks the layout. A leading "x" builds a cell-based definition that includes
    ''' parentName, and a leading "e" builds a grid definition offset by index + 1. Anything else
    ''' builds a plain definition with an empty extra argument.
    ''' </summary>
    Public Shared Function GetInletPipeDefinitionXML(ByVal operation As String,
                                                     ByVal operationValue As String,
                                                     ByVal defType As String,
                                                     Optional parentName As String = "",
                                                     Optional index As Integer = -1) As XElement

        Dim isSeg = en_YesNo.Yes.ToString()
        Dim def As XElement = Nothing
        Dim operKey = "+?InletPipe"

        If defType.StartsWith("x") Then 'Get Reading cell
            def = GetDefinitionXML(XmlUtility.CreateParentXElement("InletPipe",
                                                                          operation,
                                                                          operationValue,
                                                                          parentName, isSeg),
                                          operation, operationValue, defType,
                                          GetType(InletPipe))
        ElseIf defType.StartsWith("e") Then
            def = GetDefinitionXML(
                           XmlUtility.CreateParentXElement("InletPipe",
                                                           operation,
                                                           operationValue, isSeg),
                               operation, operationValue, defType,
                               GetType(InletPipe), index + 1)

        Else
            def = GetDefinitionXML(
                           XmlUtility.CreateParentXElement("InletPipe",
                                                           operation,
                                                           operationValue, isSeg, ""),
                               operation, operationValue, defType,
                               GetType(InletPipe))
        End If

        ' Every Offset gets "+?InletPipe" appended, so "B4" becomes "B4+?InletPipe"; GetXMLData
        ' and SetXMLData cut at the first "+" to get "B4" back.
        For Each elem In def.Descendants
            Dim str As String = elem.Attribute("Offset")
            If Not String.IsNullOrEmpty(str) Then elem.SetAttributeValue("Offset", str & operKey)
        Next

        Return def

    End Function


    ''' <summary>
    ''' args must carry, in this order, the iteration number, maximum offset and grid number, each
    ''' convertible to Integer.
    ''' </summary>
    Public Overrides Function GetXMLData(root As XElement, defNode As XElement, defType As String, ParamArray args() As Object) As XElement
        Dim data As XElement = root
        Dim iterationNumber = CInt(args(0))
        Dim maxOffset = CInt(args(1))
        Dim gridNumber = CInt(args(2))

        Dim propName = String.Empty
        Dim PropValue As String
        Dim dataCell As String = String.Empty
        For Each propElement In defNode.Elements
            ' Properties whose Export attribute is "No", in any letter case, are skipped.
            If String.Compare(XmlUtility.GetAttributeValue(propElement, en_Attribute.Export.ToString()), en_YesNo.No.ToString(), True) = 0 Then _
                Continue For
            propName = propElement.Name.ToString
            Dim pos As String = propElement.Attribute("Offset").Value.ToString
            ' Each exported element needs a "+" in its Offset; without one IndexOf returns -1 and
            ' Substring throws.
            pos = pos.Substring(0, pos.IndexOf("+"))
            PropValue = ExportProperty(propName)
            If defType.StartsWith("x") Then 'Get Reading cell
                dataCell = pos
                data.Add(XmlUtility.CreateChildDataElement(dataCell,
                                                    PropValue))
            ElseIf defType.StartsWith("e") Then
                ' Grid cells are numbered across iterations: pos 3, grid 2, iteration 2 and
                ' maxOffset 10 give 3 + 1 + 10 = 14, so "Cell14".
                dataCell = ("Cell" + (Int32.Parse(pos) + (gridNumber - 1) + (iterationNumber - 1) * maxOffset).ToString())
                data.Add(XmlUtility.CreateChildDataElement(dataCell,
                                                    PropValue,
                                                    propName))
            Else

                ' The position is joined with the iteration number, so column "C" on iteration 5
                ' becomes "C5".
                dataCell = pos & iterationNumber
                data.Add(XmlUtility.CreateChildDataElement(dataCell, PropValue, XmlUtility.GetAttributeValue(propElement, "Type"), XmlUtility.GetAttributeValue(propElement, "Length")))
            End If


        Next

        Return data
    End Function

    Public Overrides Sub SetXMLData(dataNode As XElement,
                                    defNode As XElement,
                                    defType As String,
                                    ParamArray args() As Object)
        Dim propName = String.Empty
        Dim PropValue As String = String.Empty
        For Each elem In defNode.Elements
            ' Only definition entries whose Import attribute equals "Yes", ignoring case and
            ' surrounding spaces, are read.
            If IIf(String.Compare(XmlUtility.GetAttributeValue(elem, "Import").Trim(), en_YesNo.Yes.ToString().Trim(),
                                  True) = 0, True, False) Then
                If defType.StartsWith("e") Then
                    ' In grid mode data is matched by property name, and a property with no
                    ' data element of that Name is skipped.
                    Dim valNode = (From d In dataNode.Elements Where d.Attribute("Name").Value.ToString() = elem.Name.ToString() Select d).FirstOrDefault
                    If valNode IsNot Nothing Then ImportProperty(elem.Name.ToString(), valNode.Attribute("Value").Value.ToString())
                Else
                    Dim offset = elem.Attribute("Offset").Value
                    ' Data elements are matched by their Name attribute against the part of Offset
                    ' before "+"; a property with no matching data is left unchanged.
                    Dim val = (From d In dataNode.Elements Where d.Attribute("Name").Value.ToString() = offset.Substring(0, offset.IndexOf("+")) Select d).FirstOrDefault
                    If val IsNot Nothing Then
                        ImportProperty(elem.Name.ToString(), val.Attribute("Value").Value.ToString())

                    End If
                End If
            End If

        Next
    End Sub
#End Region

    ''' <summary>
    ''' A registered SimVar exports its ComValue. Any other property is read through
    ''' GetPropertyValue: a list is joined as "|A|B|" from each item's ToString, and an empty list
    ''' gives an empty string.
    ''' </summary>
    Public Overrides Function ExportProperty(ByVal propertyName As String, ParamArray args() As Object) As String
        Dim val As String = String.Empty
        If Me.Item(propertyName) IsNot Nothing Then
            val = Me.Item(propertyName).ComValue
        Else
            Dim propVal = GetPropertyValue(propertyName, 0)
            If propVal.GetType.Namespace = "System.Collections.Generic" AndAlso propVal.GetType.GetGenericTypeDefinition Is GetType(List(Of )) Then
                If DirectCast(propVal, List(Of Fitting)).Count > 0 Then
                    val = "|"

                    For Each item As Object In propVal
                        val = val & item.ToString & "|"
                    Next
                End If
            Else
                val = CStr(propVal).Trim
            End If
        End If
        ' -32767 is the unset marker from InitializeSimVars, so an unset value exports as empty.
        If val = "-32767" Then val = String.Empty
        Return If(String.IsNullOrEmpty(val) = False, val, String.Empty)
    End Function

    ''' <summary>
    ''' Reads the whole fittings table on each call and builds new Fitting objects owned by this
    ''' pipe, taking ID, offset and multiplier from the id, Offset and Multiply columns.
    ''' </summary>
    Private Function GetFittingTableFromDB() As List(Of Fitting)
        Dim fl As New List(Of Fitting)
        Dim tab As DataTable = DataServices.FittingsDataService.GetFittingTable()
        For Each r As DataRow In tab.Rows
            Dim f As New Fitting(Me, r.Item("Description"))
            f.ID = r.Item("id")
            f.KOffset = r.Item("Offset")
            f.KMultipler = r.Item("Multiply")
            fl.Add(f)
        Next

        Return fl
    End Function

    Public Overrides Function ImportProperty(ByVal propertyName As String, ByVal propertyValue As String, ParamArray args() As Object) As Boolean
        Dim fl As List(Of Fitting) = Nothing
        ' Only "Fittings" builds a list; for it the value is a "|"-separated string of names.
        If propertyName.Equals("Fittings") Then

            fl = New List(Of Fitting)
            Dim sp As Char() = "|"
            ' Empty entries are dropped, so "|A|B|" gives A and B. Each name is looked up by
            ' ItemName in the database table, and a name with no match is skipped.
            Dim valList = propertyValue.Split(sp, StringSplitOptions.RemoveEmptyEntries)
            Dim fCol = GetFittingTableFromDB()

            For Each v In valList
                ' If the table holds duplicate names, the first match wins.
                Dim match = (From f In fCol Where f.ItemName = v Select f).ToList.FirstOrDefault
                If match IsNot Nothing Then fl.Add(match)
            Next
        End If
        ' A registered SimVar takes the text in metric units. Otherwise the value is set by name,
        ' either as the built list for fittings or as the raw string. The function returns True in
        ' every case that does not throw.
        If Me.Item(propertyName) IsNot Nothing Then
            Me.Item(propertyName).CopyValue(propertyValue, en_Units.Metric)
        ElseIf fl IsNot Nothing Then
            SetPropertyValue(propertyName, fl)
        Else
            SetPropertyValue(propertyName, propertyValue)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Satisfies AbstractPipe by returning the same stored name as Name.
    ''' </summary>
    Public ReadOnly Property PipeName As Object Implements AbstractPipe.PipeName
        Get
            Return Me.Name
        End Get
    End Property

End Class
