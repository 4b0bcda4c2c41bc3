' Models a vertical separator in a flow network. It holds its inputs and rating results as sim
' vars, plus a separate Composition object that by default is entirely the lightest component. It
' connects to at most two pipes, at the start and end positions. It builds display rows from the
' results of the adjacent pipes and finds its inlet pipes from the sign of each pipe's flow. It
' also reports limit violations and exports XML definitions and data. The Composition is not a sim
' var, so every path that replaces it (constructor, CopyFrom, deserialization) must reattach
' CompositionPropertyChanged, and copy, clone and serialization carry it by hand.
Imports System.Xml.Linq
Imports System.Runtime.Serialization
<Serializable()> _
Partial Public Class VerticalSeparator
    Inherits UnitOperationBase

#Region "Members"
    ''' <summary>
    ''' Shared map from property names to display text. The shared constructor creates it empty and
    ''' PropertyDisplayNameDictionaryOne fills it on demand.
    ''' </summary>
    Private Shared m_PropertyDisplayNameDictionaryOne As Dictionary(Of String, String)

    ''' <summary>
    ''' Input diameter in small-length units. The named constructor sets its internal value to 2.
    ''' </summary>
    Private m_Diameter As DoubleSimVar
    Private m_FittingLossMethod As EnumSimVar(Of Common.en_SwageKMethodForSeparator)
    Private m_IsothermalPressureDrop As EnumSimVar(Of Common.en_YesNo)
    Private m_TwoPhaseCorrection As EnumSimVar(Of Common.en_YesNo)
    Private m_SwageMethod As EnumSimVar(Of Common.en_SwageMethod)
    Private m_CompressibleTransition As DoubleSimVar
    ''' <summary>
    ''' Stored as an Integer sim var although the public property is a Long. The setter narrows with
    ''' CInt, which throws OverflowException outside the Integer range.
    ''' </summary>
    Private m_ChokeMethod As IntegerSimVar
    ''' <summary>
    ''' Rating results from here down. Each is created in InitializeSimVars with the same
    ''' FlagPackage, unlike the input fields above.
    ''' </summary>
    Private m_DesignDiameter As DoubleSimVar
    Private m_Ddrop As DoubleSimVar
    Private m_Vsettling As DoubleSimVar
    Private m_PresBody As DoubleSimVar
    Private m_TempBody As DoubleSimVar
    Private m_VelBody As DoubleSimVar
    Private m_DenBody As DoubleSimVar
    Private m_RatingMaxDropletDiameterRequired As DoubleSimVar
    ''' <summary>
    ''' Gates the separation check in Violation, which only reads ResObj when this is True.
    ''' </summary>
    Private m_RateSeparator As BooleanSimVar

    ''' <summary>
    ''' A plain object, not a sim var; copy, clone and serialization handle it explicitly.
    ''' </summary>
    Private m_NoVaporComposition As Composition
#End Region

#Region "Enums"
    ''' <summary>
    ''' Index of a pipe end in the result arrays.
    ''' </summary>
    Private Enum en_EndPoint
        ''' <summary>
        ''' Used as indices into the per-end arrays of pipe results (PresStatic, Temperature,
        ''' RhoV2).
        ''' </summary>
        upstream = 0
        downstream = 1
    End Enum

    ''' <summary>
    ''' Index of a pipe face in the result arrays.
    ''' </summary>
    Private Enum en_FaceIndex
        ''' <summary>
        ''' Used as the index into the per-face MachNo array of pipe results.
        ''' </summary>
        Upstream = 0
        Downstream = 1
    End Enum

    ''' <summary>
    ''' Same value as Common.en_Material.CarbonSteel.
    ''' </summary>
    Private Enum en_PipeMaterial
        ''' <summary>
        ''' Compared with Pipe.Material. A match selects solver limit index 0 and any other material
        ''' selects index 1.
        ''' </summary>
        Carbon_Steel = 0
    End Enum
#End Region

    Shared Sub New()
        ' Starts empty, so the Count = 0 test in PropertyDisplayNameDictionaryOne triggers the
        ' first fill.
        m_PropertyDisplayNameDictionaryOne = New Dictionary(Of String, String)
    End Sub

    Public ReadOnly Property Diameter() As DoubleSimVar
        Get
            Return m_Diameter
        End Get
    End Property

    Public Property FittingLossMethod() As Common.en_SwageKMethodForSeparator
        Get
            Return m_FittingLossMethod.Value
        End Get
        Set(ByVal value As Common.en_SwageKMethodForSeparator)
            m_FittingLossMethod.Value = value
        End Set
    End Property

    Public Property IsothermalPressureDrop() As Common.en_YesNo
        Get
            Return m_IsothermalPressureDrop.Value
        End Get
        Set(ByVal value As Common.en_YesNo)
            m_IsothermalPressureDrop.Value = value
        End Set
    End Property

    Public Property TwoPhaseCorrection() As Common.en_YesNo
        Get
            Return m_TwoPhaseCorrection.Value
        End Get
        Set(ByVal value As Common.en_YesNo)
            m_TwoPhaseCorrection.Value = value
        End Set
    End Property

    Public Property SwageMethod() As Common.en_SwageMethod
        Get
            Return m_SwageMethod.Value
        End Get
        Set(ByVal value As Common.en_SwageMethod)
            m_SwageMethod.Value = value
        End Set
    End Property

    Public ReadOnly Property CompressibleTransition() As DoubleSimVar
        Get
            Return m_CompressibleTransition
        End Get
    End Property

    Public ReadOnly Property NoVaporComposition() As Composition
        Get
            Return m_NoVaporComposition
        End Get
    End Property

    ''' <summary>
    ''' Widened to Long on read and narrowed back with CInt on write.
    ''' </summary>
    Public Property ChokeMethod() As Long
        Get
            Return m_ChokeMethod.Value
        End Get
        Set(ByVal value As Long)
            m_ChokeMethod.Value = CInt(value)
        End Set
    End Property

    Public ReadOnly Property DesignDiameter() As DoubleSimVar
        Get
            Return m_DesignDiameter
        End Get
    End Property

    Public ReadOnly Property Ddrop() As DoubleSimVar
        Get
            Return m_Ddrop
        End Get
    End Property

    Public ReadOnly Property Vsettling() As DoubleSimVar
        Get
            Return m_Vsettling
        End Get
    End Property

    Public ReadOnly Property PresBody() As DoubleSimVar
        Get
            Return m_PresBody
        End Get
    End Property

    Public ReadOnly Property TempBody() As DoubleSimVar
        Get
            Return m_TempBody
        End Get
    End Property

    Public ReadOnly Property VelBody() As DoubleSimVar
        Get
            Return m_VelBody
        End Get
    End Property

    Public ReadOnly Property DenBody() As DoubleSimVar
        Get
            Return m_DenBody
        End Get
    End Property

    Public ReadOnly Property RatingMaxDropletDiameterRequired() As DoubleSimVar
        Get
            Return m_RatingMaxDropletDiameterRequired
        End Get
    End Property

    Public Property RateSeparator() As Boolean
        Get
            Return m_RateSeparator.Value
        End Get
        Set(ByVal value As Boolean)
            m_RateSeparator.Value = value
        End Set
    End Property

    Public Overrides ReadOnly Property DescribeCalculations() As String
        Get
            ' Starting from Nothing is harmless because VB string concatenation treats Nothing as
            ' an empty string.
            Dim desc As String = Nothing
            desc = desc & "Fittings Loss Method = " & m_FittingLossMethod.ToString()
            ' Any method value above zero adds the two-phase, swage, transition and isothermal
            ' settings. Otherwise only the method name and diameter are shown.
            If FittingLossMethod > 0 Then
                desc = desc & " : Two Phase Correction  = " & m_TwoPhaseCorrection.ToString()
                desc &= vbCrLf
                desc = desc & "Incompressible Calculation = " & m_SwageMethod.ToString()
                desc = desc & " : Compressible Transition = " & m_CompressibleTransition.ToStringWithUnit()
                desc = desc & " : Isothermal Pressure Drop = " & m_IsothermalPressureDrop.ToString()
            End If
            desc &= vbCrLf
            desc &= "Diameter = "
            desc &= m_Diameter.ToStringWithUnit()
            Return desc
        End Get
    End Property

    ''' <summary>
    ''' Looks up this unit's results in the current scenario by UID. Throws IndexOutOfRangeException
    ''' when there is no current scenario or no entry for this UID, so callers need results to exist
    ''' first.
    ''' </summary>
    <Excluded()> _
    Public ReadOnly Property ResObj() As SeparatorData
        Get
            Dim result As SeparatorData
            Dim scen As Scenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
            If scen IsNot Nothing AndAlso scen.GetSeparatorData(UID) IsNot Nothing Then
                result = scen.GetSeparatorData(UID)
            Else
                Throw New IndexOutOfRangeException()
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Bare constructor. The named constructor chains to it with Me.New before applying its
    ''' defaults.
    ''' </summary>
    Sub New()

    End Sub


    ''' <summary>
    ''' Creates a separator with defaults: diameter 2 internal units, calculated K ignoring vena
    ''' contracta, non-isothermal, two-phase correction on, compressible swage and a transition of
    ''' 0.1 internal units. It reads preferences and the current case, so both must be available
    ''' when it runs.
    ''' </summary>
    Sub New(ByVal VSepName As String)
        Me.New
        Name = VSepName
        m_Diameter.InternalValue = 2
        m_FittingLossMethod.CopyValue(Common.en_SwageKMethodForSeparator.Calculated_IgnoreVenaContracta, Common.en_Units.Metric)
        m_IsothermalPressureDrop.CopyValue(Common.en_YesNo.No, Common.en_Units.Metric)
        m_TwoPhaseCorrection.CopyValue(Common.en_YesNo.Yes, Common.en_Units.Metric)
        m_SwageMethod.CopyValue(Common.en_SwageMethod.Compressible, Common.en_Units.Metric)
        m_CompressibleTransition.InternalValue = 0.1

        m_NoVaporComposition = New Composition()
        ' Only a MassFractions preference gives a mass basis. Every other preference value falls
        ' back to mole fractions.
        If FlarenetApplication.Instance.GetPreferences().DefaultComposition = Common.en_Basis.MassFractions Then
            m_NoVaporComposition.Basis.CopyValue(Common.en_Basis.MassFractions, Common.en_Units.Metric)
        Else
            m_NoVaporComposition.Basis.CopyValue(Common.en_Basis.MoleFractions, Common.en_Units.Metric)
        End If
        
        ' Sets the slot of the lightest component to 1 and every other slot to 0. Slots follow the
        ' application's component list order, so with three components and the lightest at index 2
        ' the result is 0, 0, 1.
        Dim lightComp As Component = FlarenetApplication.Instance.CurrentCase.CompManager.FindLightestComp(FlarenetApplication.Instance.CurrentCase.PropertySource)
        For i As Integer = 0 To FlarenetApplication.Instance.GetComponents().Count - 1
            If FlarenetApplication.Instance.GetComponents.Item(i).UniqueID = lightComp.UniqueID Then
                m_NoVaporComposition(i) = 1
            Else
                m_NoVaporComposition(i) = 0
            End If
        Next

        ' Forwards changes inside the composition as this object's own property changes. The
        ' handler is bound to this Composition instance, so it must be added again whenever the
        ' field gets a new object.
        AddHandler CType(m_NoVaporComposition, BaseObject).PropertyChanged, AddressOf CompositionPropertyChanged

    End Sub

    ''' <summary>
    ''' Runs the base setup first, then creates every sim var with Common.NullDoubleValue as its
    ''' initial value. Fields therefore read as the null marker until assigned, and the unit enum
    ''' decides how each value is displayed.
    ''' </summary>
    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()
        m_Diameter = CreateSimVar(Of Double)("Diameter", Common.NullDoubleValue, Common.en_UnitEnum.SmallLength)
        m_FittingLossMethod = CreateSimVar(Of Common.en_SwageKMethodForSeparator)("FittingLossMethod", Common.NullDoubleValue)
        m_IsothermalPressureDrop = CreateSimVar(Of Common.en_YesNo)("IsothermalPressureDrop", Common.NullDoubleValue)
        m_TwoPhaseCorrection = CreateSimVar(Of Common.en_YesNo)("TwoPhaseCorrection", Common.NullDoubleValue)
        m_SwageMethod = CreateSimVar(Of Common.en_SwageMethod)("SwageMethod", Common.NullDoubleValue)
        m_CompressibleTransition = CreateSimVar(Of Double)("CompressibleTransition", Common.NullDoubleValue, Common.en_UnitEnum.Percentage)
        m_ChokeMethod = CreateSimVar(Of Integer)(New FlagPackage(True, True, True, True, False, ""), "ChokeMethod", Common.NullDoubleValue)
        m_DesignDiameter = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "DesignDiameter", Common.NullDoubleValue, Common.en_UnitEnum.Length)
        m_Ddrop = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "Ddrop", Common.NullDoubleValue, Common.en_UnitEnum.SmallLength, True)
        m_Vsettling = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "Vsettling", Common.NullDoubleValue, Common.en_UnitEnum.Velocity, True)
        m_PresBody = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "PresBody", Common.NullDoubleValue, Common.en_UnitEnum.Pressure)
        m_TempBody = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "TempBody", Common.NullDoubleValue, Common.en_UnitEnum.Temperature)
        m_VelBody = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "VelBody", Common.NullDoubleValue, Common.en_UnitEnum.Velocity)
        m_DenBody = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "DenBody", Common.NullDoubleValue, Common.en_UnitEnum.Density)
        m_RatingMaxDropletDiameterRequired = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "RatingMaxDropletDiameterRequired", Common.NullDoubleValue, Common.en_UnitEnum.SmallLength)
        m_RateSeparator = CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False, ""), "RateSeparator", Common.NullDoubleValue)
    End Sub

    ''' <summary>
    ''' The end point is labelled Downstream and the start point Upstream. Any other position gets
    ''' an empty string.
    ''' </summary>
    Public Overrides Function GetConnectionPositionName(ByVal position As FlarenetFramework.ConnectionPosition) As String
        If position = ConnectionPosition.AtEndPoint Then
            Return FnetResources.Resources.Downstream
        ElseIf position = ConnectionPosition.AtStartPoint Then
            Return FnetResources.Resources.Upstream
        Else
            Return ""
        End If
    End Function
    Public Overrides ReadOnly Property MaxConnectionCount() As Integer
        Get
            ' Matches IsPositionExists, which accepts only the start and end positions.
            Return 2
        End Get
    End Property

    Protected Overrides Function IsPositionExists(ByVal position As FlarenetFramework.ConnectionPosition) As Boolean
        If position = ConnectionPosition.AtStartPoint OrElse position = ConnectionPosition.AtEndPoint Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds a profile row for this node from the pipe that ends at it, using that pipe's
    ''' downstream end and downstream face. Temperature limits come from solver slot 0 for carbon
    ''' steel and slot 1 otherwise. The maximum comes from MaxTemp and the minimum from the solver's
    ''' default indexer at the same slot.
    ''' </summary>
    Public Overrides Function SetNodeInfoToColumnInfoAccordingLastNode(ByVal i As Integer, ByVal lastpipe As Pipe) As ColumnInfo
        Dim result As New ColumnInfo
        result.m_Step = i
        result.m_Name = Name
        result.m_Pressure = lastpipe.ResObj.PresStatic(en_EndPoint.downstream).Value
        result.m_Temperature = lastpipe.ResObj.Temperature(en_EndPoint.downstream).Value
        If lastpipe.Material = en_PipeMaterial.Carbon_Steel Then
            result.m_MaxTemp = FlarenetApplication.Instance.GetSolver().MaxTemp(0).Value
            result.m_MinTemp = FlarenetApplication.Instance.GetSolver()(0).Value
        Else
            result.m_MaxTemp = FlarenetApplication.Instance.GetSolver().MaxTemp(1).Value
            result.m_MinTemp = FlarenetApplication.Instance.GetSolver()(1).Value
        End If
        result.m_MassFlow = lastpipe.ResObj.MassFlow.Value
        result.m_MolarFlow = lastpipe.ResObj.MolarFlow.Value
        result.m_MachNo = lastpipe.ResObj.MachNo(en_FaceIndex.Downstream).Value
        result.m_Noise = lastpipe.ResObj.Noise.Value
        result.m_RhoV2 = lastpipe.ResObj.RhoV2(en_EndPoint.downstream).Value
        Return result
    End Function


    ''' <summary>
    ''' Mirrors the previous method but reads the upstream end and face of the pipe that leaves this
    ''' node.
    ''' </summary>
    Public Overrides Function SetNodeInfoToColumnInfoAccordingNextNode(ByVal i As Integer, ByVal nextpipe As Pipe) As ColumnInfo
        Dim result As New ColumnInfo
        result.m_Step = i
        result.m_Name = Name
        result.m_Pressure = nextpipe.ResObj.PresStatic(en_EndPoint.upstream).Value
        result.m_Temperature = nextpipe.ResObj.Temperature(en_EndPoint.upstream).Value
        If nextpipe.Material = en_PipeMaterial.Carbon_Steel Then
            result.m_MaxTemp = FlarenetApplication.Instance.GetSolver().MaxTemp(0).Value
            result.m_MinTemp = FlarenetApplication.Instance.GetSolver()(0).Value
        Else
            result.m_MaxTemp = FlarenetApplication.Instance.GetSolver().MaxTemp(1).Value
            result.m_MinTemp = FlarenetApplication.Instance.GetSolver()(1).Value
        End If
        result.m_MassFlow = nextpipe.ResObj.MassFlow.Value
        result.m_MolarFlow = nextpipe.ResObj.MolarFlow.Value
        result.m_MachNo = nextpipe.ResObj.MachNo(en_FaceIndex.Upstream).Value
        result.m_Noise = nextpipe.ResObj.Noise.Value
        result.m_RhoV2 = nextpipe.ResObj.RhoV2(en_EndPoint.upstream).Value
        Return result
    End Function


    ''' <summary>
    ''' Returns the connected pipes whose flow enters the separator. The direction comes from the
    ''' flow sign together with which end of the pipe touches this unit.
    ''' </summary>
    Public Function InletPipeList() As List(Of Pipe)
        Dim lst As New List(Of Pipe)
        Dim pipe As Pipe
        Dim iEnd As Integer

        ' Visits every integer from the start to the end position value. Positions with no
        ' connected pipe return Nothing and are skipped.
        For val As Integer = ConnectionPosition.AtStartPoint To ConnectionPosition.AtEndPoint
            pipe = GetConnectionObjectByPosition(val)
            If Not pipe Is Nothing Then
                ' Tells which end of the neighbouring pipe is attached here. The flow sign alone
                ' cannot give the direction without it.
                iEnd = pipe.GetPositionByConnectionObject(Me)

                If Not pipe.ResObj Is Nothing Then
                    ' Pipes with a null flow are skipped. So are pipes with zero flow, because
                    ' neither sign test below passes.
                    If (pipe.ResObj.MassFlow.Value <> Common.NullDoubleValue) Then
                        ' Positive flow enters through the pipe's end point and negative flow
                        ' through its start point. For example, flow 5 at AtEndPoint is an inlet,
                        ' while flow -5 at AtEndPoint flows away and is left out.
                        If ((pipe.ResObj.MassFlow.Value > 0) And (iEnd = ConnectionPosition.AtEndPoint)) Or _
                       ((pipe.ResObj.MassFlow.Value < 0) And (iEnd = ConnectionPosition.AtStartPoint)) Then
                            lst.Add(pipe)
                        End If
                    End If
                End If
            End If
        Next val
        Return lst
    End Function

    ''' <summary>
    ''' Fails on Nothing or any other type. The base result is ignored here, unlike the
    ''' single-argument overload.
    ''' </summary>
    Overrides Function CopyFrom(ByVal bo As BaseObject, ByVal withName As Boolean) As Boolean
        If bo Is Nothing Then Return False
        If TypeOf (bo) IsNot VerticalSeparator Then Return False

        MyBase.CopyFrom(bo, withName)

        Dim vsepFrom As VerticalSeparator = CType(bo, VerticalSeparator)

        ' Clones rather than shares the source composition, so later edits on one separator do not
        ' change the other. The handler is then attached to the new clone.
        m_NoVaporComposition = CType(vsepFrom.NoVaporComposition.Clone(), Composition)
        AddHandler CType(m_NoVaporComposition, BaseObject).PropertyChanged, AddressOf CompositionPropertyChanged

        Return True
    End Function


    ''' <summary>
    ''' Fills the nine display names only while the map is empty, so later calls return the same
    ''' entries. The Nothing check recreates the map if the shared field was cleared.
    ''' </summary>
    Public Shared Function PropertyDisplayNameDictionaryOne() As Dictionary(Of String, String)
        If m_PropertyDisplayNameDictionaryOne Is Nothing Then m_PropertyDisplayNameDictionaryOne = New Dictionary(Of String, String)

        If m_PropertyDisplayNameDictionaryOne.Count = 0 Then
            m_PropertyDisplayNameDictionaryOne.Add("Diameter", FnetResources.ResourcesProperty.Property_Diameter)
            m_PropertyDisplayNameDictionaryOne.Add("CompressibleTransition", FnetResources.ResourcesProperty.Property_CompressibleTransition)
            m_PropertyDisplayNameDictionaryOne.Add("DesignDiameter", FnetResources.ResourcesProperty.Property_DesignDiameter)
            m_PropertyDisplayNameDictionaryOne.Add("Ddrop", FnetResources.ResourcesProperty.Property_Ddrop)
            m_PropertyDisplayNameDictionaryOne.Add("Vsettling", FnetResources.ResourcesProperty.Property_Vsettling)
            m_PropertyDisplayNameDictionaryOne.Add("PresBody", FnetResources.ResourcesProperty.Property_PresBody)
            m_PropertyDisplayNameDictionaryOne.Add("TempBody", FnetResources.ResourcesProperty.Property_TempBody)
            m_PropertyDisplayNameDictionaryOne.Add("VelBody", FnetResources.ResourcesProperty.Property_VelBody)
            m_PropertyDisplayNameDictionaryOne.Add("DenBody", FnetResources.ResourcesProperty.Property_DenBody)
        End If

        Return m_PropertyDisplayNameDictionaryOne
    End Function

    ''' <summary> 
    '''  Composition property has changed . Related collections on Vsep must raise property changed 
    ''' </summary> 
    Private Sub CompositionPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Prefixes the inner property name, so listeners see for example
        ' "NoVaporComposition.Basis" for a change to the composition's Basis.
        OnPropertyChanged(("NoVaporComposition." & e.PropertyName))
    End Sub

    ''' <summary>
    ''' Fails if the source is not a separator or the base copy fails. The composition is copied
    ''' into the existing object rather than replaced, so the attached handler stays valid. The
    ''' result is that of the composition copy.
    ''' </summary>
    Public Overrides Function CopyFrom(ByVal bo As BaseObject) As Boolean
        Dim sourceSeparator = TryCast(bo, VerticalSeparator)
        If sourceSeparator Is Nothing Then
            Return False
        End If
        If Not MyBase.CopyFrom(bo) Then
            Return False
        End If

        Return Me.NoVaporComposition.CopyFrom(sourceSeparator.NoVaporComposition)

    End Function

    Public Overrides Function Clone() As Object

        ' Uses the named constructor, so it needs the current case and preferences. Its defaults
        ' are then overwritten by the single-argument CopyFrom.
        Dim result As VerticalSeparator = New VerticalSeparator(Me.Name)

        result.CopyFrom(Me)

        Return (result)
    End Function

    Overrides Sub OnDeserialization(ByVal sender As Object)
        MyBase.OnDeserialization(sender)
        ' The deserialization constructor restores the composition without this handler, so it is
        ' attached here once deserialization completes.
        AddHandler CType(m_NoVaporComposition, BaseObject).PropertyChanged, AddressOf CompositionPropertyChanged
    End Sub
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        ' Written under the same key and type that the deserialization constructor reads, so the
        ' two must change together.
        info.AddValue("NoVaporComposition", m_NoVaporComposition, GetType(Composition))
    End Sub

    ''' <summary>
    ''' Deserialization Constructor
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)

        ' Restores the composition written by GetObjectData. No handler is attached here;
        ' OnDeserialization adds it.
        m_NoVaporComposition = DirectCast(info.GetValue("NoVaporComposition", GetType(Composition)), Composition)

    End Sub

    Friend Overrides Sub RecallFixUp()
        ' The base fix-up runs first, then the composition, which the base does not treat as a sim
        ' var.
        MyBase.RecallFixUp()

        ' Composition object needs to RecallFixUp
        m_NoVaporComposition.RecallFixUp()
    End Sub

    ''' <summary>
    ''' Extends the base definition for this type with four connection elements and a composition
    ''' element. Case-sensitive prefixes of defType choose the layout: "x" creates plain elements,
    ''' "e" numbers elements with Offset attributes, and any other value creates elements typed
    ''' String for names and Integer for positions.
    ''' </summary>
    Public Shared Function GetDefinitionXML(ByVal root As System.Xml.Linq.XElement, ByVal operation As String, ByVal operationValue As String, defType As String) As XElement
        Dim xroot As System.Xml.Linq.XElement = UnitOperationBase.GetDefinitionXML(root, operation, operationValue, defType, GetType(VerticalSeparator))
        Dim parentXml As System.Xml.Linq.XElement = Nothing

        If (defType.StartsWith("x")) Then
            xroot.Add(XmlUtility.CreateChildXElement(UnitOperationBase.UpstreamConnectionPropertyName, operation, operationValue))
            xroot.Add(XmlUtility.CreateChildXElement(UnitOperationBase.UpstreamConnectionAtPropertyName, operation, operationValue))
            xroot.Add(XmlUtility.CreateChildXElement(UnitOperationBase.DownstreamConnectionPropertyName, operation, operationValue))
            xroot.Add(XmlUtility.CreateChildXElement(UnitOperationBase.DownstreamConnectionAtPropertyName, operation, operationValue))
            parentXml = XmlUtility.CreateParentXElement(UnitOperationBase.CompositionPropertyName, operation, operationValue, "VerticalSeparator", Common.en_YesNo.Yes.ToString(), True)
            xroot.Add(Composition.GetCompositionDefinitionXML(parentXml, operation, operationValue, defType))

        ElseIf (defType.StartsWith("e")) Then

            ' Continues numbering after the highest existing Offset. This needs at least one
            ' descendant with a non-empty numeric Offset, because Max over an empty sequence
            ' throws and Integer.Parse rejects non-numbers. VB's <> Nothing also excludes empty
            ' attribute strings.
            Dim offsetValue As Integer = (From el In xroot.Descendants Where (el.@Offset <> Nothing) Select el).Max(Function(p) Integer.Parse(p.@Offset))

            ' With a highest offset of 12, the four connection elements get 13, 14, 15 and 16.
            offsetValue = offsetValue + 1
            xroot.Add(XmlUtility.CreateChildXElement(UnitOperationBase.UpstreamConnectionPropertyName, operation, operationValue, offsetValue.ToString()))

            offsetValue = offsetValue + 1
            xroot.Add(XmlUtility.CreateChildXElement(UnitOperationBase.UpstreamConnectionAtPropertyName, operation, operationValue, offsetValue.ToString()))

            offsetValue = offsetValue + 1
            xroot.Add(XmlUtility.CreateChildXElement(UnitOperationBase.DownstreamConnectionPropertyName, operation, operationValue, offsetValue.ToString()))

            offsetValue = offsetValue + 1
            xroot.Add(XmlUtility.CreateChildXElement(UnitOperationBase.DownstreamConnectionAtPropertyName, operation, operationValue, offsetValue.ToString()))

            ' The composition definition receives the last offset assigned, so its own numbering
            ' can carry on from there.
            parentXml = Composition.GetCompositionDefinitionXML(XmlUtility.CreateParentXElement(UnitOperationBase.CompositionPropertyName, operation, operationValue, Common.en_YesNo.Yes.ToString(), True), operation, operationValue, defType, offsetValue)
            xroot.Add(parentXml)

        Else
            xroot.Add(XmlUtility.CreateChildXElement(UnitOperationBase.UpstreamConnectionPropertyName, operation, operationValue, GetType(String)))
            xroot.Add(XmlUtility.CreateChildXElement(UnitOperationBase.UpstreamConnectionAtPropertyName, operation, operationValue, GetType(Integer)))
            xroot.Add(XmlUtility.CreateChildXElement(UnitOperationBase.DownstreamConnectionPropertyName, operation, operationValue, GetType(String)))
            xroot.Add(XmlUtility.CreateChildXElement(UnitOperationBase.DownstreamConnectionAtPropertyName, operation, operationValue, GetType(Integer)))
            parentXml = XmlUtility.CreateParentXElement(UnitOperationBase.CompositionPropertyName, operation, operationValue, Common.en_YesNo.Yes.ToString())
            xroot.Add(Composition.GetCompositionDefinitionXML(parentXml, operation, operationValue, defType))
        End If

        Return xroot


    End Function

    ''' <summary>
    ''' Base data is written first. The composition is appended only when the definition has a
    ''' composition child and CanExport allows it. The extra args are not passed on to the base
    ''' call.
    ''' </summary>
    Public Overrides Function GetXMLData(ByVal root As System.Xml.Linq.XElement, ByVal defNode As System.Xml.Linq.XElement, ByVal defType As String, ParamArray args() As Object) As System.Xml.Linq.XElement
        Dim ret As XElement

        ' call defaults
        ret = MyBase.GetXMLData(root, defNode, defType)

        Dim compositionDefNode As XElement = defNode.Elements(XName.Get(UnitOperationBase.CompositionPropertyName)).FirstOrDefault()

        If compositionDefNode Is Nothing Then Return ret

        If Not CanExport(compositionDefNode) Then
            Return ret
        End If

        ' Passes this separator as an extra argument to the composition's export.
        ret = Me.NoVaporComposition.GetXMLData(ret, compositionDefNode, defType, Me)

        Return ret
    End Function

    ''' <summary>
    ''' Reports a violation when rating is on and the results flag a separation problem, or when any
    ''' internal choke result exists. Otherwise it defers to the base. With rating on, ResObj throws
    ''' if the scenario has no data for this unit.
    ''' </summary>
    Public Overrides Function Violation() As Boolean
        If RateSeparator Then 
            If ResObj.ProbSeparation = True Then Return True
        End If
        If Me.InternalChokeResObjs.Count > 0 Then
            Return True
        End If
        Return MyBase.Violation
    End Function

End Class
