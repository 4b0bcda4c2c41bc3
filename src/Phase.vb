' Holds the physical properties of one phase for a named scenario and segment, together with its
' composition, the segment end it belongs to and its phase type. The values live in sim vars
' created by InitializeSimVars, which the named constructors then set to -32767. CopyFrom and
' Clone move values by sim var name and carry the composition along, while binary serialization
' adds composition, segment end and phase type to the base data. The XML methods build a Phase
' definition with a nested CompResults definition. They write each phase either into its parent's
' node or into a shared top-level Phase element.
Imports System.Runtime.Serialization
Imports System.Xml.Linq
Imports FnetResources.ResourcesProperty
Imports PU = PropertyUtilities.PropertyUtilities
Imports FlarenetFramework.Common
<Serializable()> Public Class Phase
    Inherits BaseObject

#Region " Variables "


    ''' <summary>
    ''' Both name sim vars start empty, and only the two named constructors or a setter fill them;
    ''' Clone passes them on.
    ''' </summary>
    Private m_ScenarioName As StringSimVar
    Private m_SegmentName As StringSimVar

    Private m_Density As DoubleSimVar
    Private m_Enthalpy As DoubleSimVar
    Private m_Entropy As DoubleSimVar
    Private m_Fraction As DoubleSimVar
    Private m_HeatCap As DoubleSimVar
    Private m_Molwt As DoubleSimVar
    Private m_SurfTen As DoubleSimVar
    Private m_ThermCond As DoubleSimVar
    Private m_Viscosity As DoubleSimVar
    Private m_Zfactor As DoubleSimVar

    ''' <summary>
    ''' Remains Nothing after the parameterless constructor; CopyFrom then clones the other phase's
    ''' composition instead of copying into this one.
    ''' </summary>
    Private m_Composition As Composition


    Private m_SegmentEnd As en_SegmentEnd  'Only used by segment phases
    ''' <summary>
    ''' This and m_SegmentEnd default to Feed and Upstream, and change only through the
    ''' four-argument constructor or deserialization. CopyFrom leaves both alone.
    ''' </summary>
    Private m_PhaseType As en_Phase

#End Region

#Region " Construction "


    ''' <summary>
    ''' Me.New runs the parameterless constructor first, so its Feed and Upstream defaults are
    ''' overwritten here by the arguments. A fresh Composition is created for the same scenario and
    ''' segment.
    ''' </summary>
    Public Sub New(strScenarioName As String, strSegmentName As String, segmentend As en_SegmentEnd, phasetype As en_Phase)
        'use this to create a hard set phase entry via the flarenet simulation
        Me.New()
        ScenarioName = strScenarioName
        SegmentName = strSegmentName
        m_Density.Value = -32767
        m_Enthalpy.CopyValue(-32767, en_Units.Metric)
        m_Entropy.CopyValue(-32767, en_Units.Metric)
        m_Fraction.CopyValue(-32767, en_Units.Metric)
        m_HeatCap.CopyValue(-32767, en_Units.Metric)
        m_SurfTen.CopyValue(-32767, en_Units.Metric)
        m_ThermCond.CopyValue(-32767, en_Units.Metric)
        m_Viscosity.CopyValue(-32767, en_Units.Metric)
        m_Zfactor.CopyValue(-32767, en_Units.Metric)
        m_SegmentEnd = segmentend
        m_PhaseType = phasetype
        m_Composition = New Composition(strScenarioName, strSegmentName)
    End Sub

    ''' <summary>
    ''' Works like the constructor above but keeps the Feed phase type and Upstream end set by the
    ''' parameterless constructor. MyClass.New calls this class's own parameterless constructor.
    ''' </summary>
    Public Sub New(strScenarioName As String, strSegmentName As String)
        MyClass.New()
        ScenarioName = strScenarioName
        SegmentName = strSegmentName
        m_Density.Value = -32767
        m_Enthalpy.CopyValue(-32767, en_Units.Metric)
        m_Entropy.CopyValue(-32767, en_Units.Metric)
        m_Fraction.CopyValue(-32767, en_Units.Metric)
        m_HeatCap.CopyValue(-32767, en_Units.Metric)
        m_SurfTen.CopyValue(-32767, en_Units.Metric)
        m_ThermCond.CopyValue(-32767, en_Units.Metric)
        m_Viscosity.CopyValue(-32767, en_Units.Metric)
        m_Zfactor.CopyValue(-32767, en_Units.Metric)
        m_Composition = New Composition(strScenarioName, strSegmentName)
    End Sub

    ''' <summary>
    ''' Leaves m_Composition as Nothing, a case that CopyFrom handles by cloning.
    ''' </summary>
    Public Sub New()
        ' Use only for serializer. Don't use for any other purposes.
        MyBase.New()
        m_PhaseType = en_Phase.Feed
        m_SegmentEnd = en_SegmentEnd.Upstream

    End Sub

    ''' <summary>
    ''' Each sim var is registered under a property name that CopyFrom later uses to find the
    ''' matching sim var on another Phase through Item. The copy therefore works because both phases
    ''' get their sim vars from this same method. The name sim vars take a five-flag FlagPackage and
    ''' the numeric ones a four-flag package.
    ''' </summary>
    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()
        m_ScenarioName = CreateSimVar(Of String)(New FlagPackage(True, True, False, True, True), "ScenarioName", String.Empty)
        m_SegmentName = CreateSimVar(Of String)(New FlagPackage(True, True, False, True, True), "SegmentName", String.Empty)
        m_Density = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True), "Density", -32767, en_UnitEnum.Density)
        m_Enthalpy = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True), "Enthalpy", -32767, en_UnitEnum.MoleEnthalpy)
        m_Entropy = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True), "Entropy", -32767, en_UnitEnum.Entropy)
        m_Fraction = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True), "Fraction ", -32767)
        m_HeatCap = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True), "HeatCap", -32767, en_UnitEnum.Entropy)
        m_Molwt = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True), "MolWt ", -32767)
        m_SurfTen = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True), "SurfTen", -32767, en_UnitEnum.SurfaceTension)
        m_ThermCond = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True), "ThermCond", -32767, en_UnitEnum.Conductivity)
        m_Viscosity = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True), "Viscosity", -32767, en_UnitEnum.Viscosity)
        m_Zfactor = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True), "Zfactor ", -32767)
    End Sub

#End Region

#Region " Properties "


    ''' <summary>
    ''' ScenarioName, SegmentName, Fraction, Molwt and Zfactor expose only the plain value. The
    ''' other numeric properties return the sim var itself, so callers can reach its internal value
    ''' and units.
    ''' </summary>
    Public Property ScenarioName() As String
        Get
            Return m_ScenarioName.Value
        End Get
        Set(value As String)
            m_ScenarioName.Value = value
        End Set
    End Property

    Public Property SegmentName() As String
        Get
            Return m_SegmentName.Value
        End Get
        Set(value As String)
            m_SegmentName.Value = value
        End Set
    End Property

    Public ReadOnly Property Density() As DoubleSimVar
        Get
            Return m_Density
        End Get
    End Property

    Public ReadOnly Property Enthalpy() As DoubleSimVar
        Get
            Return m_Enthalpy
        End Get
    End Property

    Public ReadOnly Property Entropy() As DoubleSimVar
        Get
            Return m_Entropy
        End Get
    End Property

    Public Property Fraction() As Double
        Get
            Return m_Fraction.Value
        End Get
        Set(value As Double)
            m_Fraction.Value = value
        End Set
    End Property

    Public ReadOnly Property HeatCap() As DoubleSimVar
        Get
            Return m_HeatCap
        End Get
    End Property

    Public Property Molwt() As Double
        Get
            Return m_Molwt.Value
        End Get
        Set(value As Double)
            m_Molwt.Value = value
        End Set
    End Property

    Public ReadOnly Property SurfTen() As DoubleSimVar
        Get
            Return m_SurfTen
        End Get
    End Property

    Public ReadOnly Property ThermCond() As DoubleSimVar
        Get
            Return m_ThermCond
        End Get
    End Property

    Public ReadOnly Property Viscosity() As DoubleSimVar
        Get
            Return m_Viscosity
        End Get
    End Property

    Public Property Zfactor() As Double
        Get
            Return m_Zfactor.Value
        End Get
        Set(value As Double)
            m_Zfactor.Value = value
        End Set
    End Property

    Public Property Composition() As Composition
        Get
            Return m_Composition
        End Get
        Set(value As Composition)
            m_Composition = value
        End Set
    End Property

    ''' <summary>
    ''' Turns the stored enum into display text; a value outside the three listed ends gives an
    ''' empty string.
    ''' </summary>
    Public ReadOnly Property SegmentEnd() As String
        Get
            Dim temp As String
            Select Case m_SegmentEnd
                Case en_SegmentEnd.Downstream
                    temp = "Downstream"
                Case en_SegmentEnd.Upstream
                    temp = "Upstream"
                Case en_SegmentEnd.Inside
                    temp = "Inside"
                Case Else
                    temp = String.Empty
            End Select
            Return temp
        End Get
    End Property

    ''' <summary>
    ''' Uses the same kind of mapping for the phase type, so en_Phase.HCLiquid gives "HC Liquid" and
    ''' an unlisted value gives an empty string.
    ''' </summary>
    Public ReadOnly Property PhaseType() As String
        Get
            Dim temp As String
            Select Case m_PhaseType
                Case en_Phase.Feed
                    temp = "Feed"
                Case en_Phase.HCLiquid
                    temp = "HC Liquid"
                Case en_Phase.MixedLiquid
                    temp = "Mixed Liquid"
                Case en_Phase.Vapour
                    temp = "Vapour"
                Case en_Phase.Water
                    temp = "Water"
                Case Else
                    temp = String.Empty
            End Select
            Return temp
        End Get
    End Property

#End Region

#Region " Methods "

#Region " IClone "

    ''' <summary>
    ''' Copies each sim var by name from p through its internal value in SI units, then copies the
    ''' composition. Segment end and phase type are not copied, so a phase keeps its own; Clone
    ''' passes them through the constructor instead. A non-Phase argument returns False and changes
    ''' nothing.
    ''' </summary>
    Public Overrides Function CopyFrom(bo As BaseObject) As Boolean

        Dim p As Phase = TryCast(bo, Phase)
        If p Is Nothing Then Return False

        For Each sim In SimVars
            sim.CopyValue(p.Item(sim.PropertyName).InternalValueAsObject, en_Units.SI)
        Next

        ' A phase made by the parameterless constructor has no composition yet, so it gets a clone
        ' of p's composition rather than a copy into an existing one.
        If Composition Is Nothing Then
            Composition = CType(p.Composition.Clone(), Composition)
        Else
            Composition.CopyFrom(p.Composition)
        End If
        Return True

    End Function

    ''' <summary>
    ''' The four-argument constructor builds a fresh composition, so CopyFrom takes the copy-into
    ''' branch for it.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim phase As Phase = New Phase(ScenarioName, SegmentName, m_SegmentEnd, m_PhaseType)
        phase.CopyFrom(Me)
        Return phase
    End Function

#End Region

    ''' <summary>
    ''' Shared by every Phase and filled on the first call that finds it empty.
    ''' </summary>
    Private Shared m_PropertyDisplayNameDictionaryOne As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Keys are property names and values are resource display strings. Clearing the returned
    ''' dictionary makes the next call refill it.
    ''' </summary>
    Public Shared Function PropertyDisplayNameDictionaryOne() As Generic.Dictionary(Of String, String)
        If m_PropertyDisplayNameDictionaryOne Is Nothing Then m_PropertyDisplayNameDictionaryOne = New Generic.Dictionary(Of String, String)
        If m_PropertyDisplayNameDictionaryOne.Count = 0 Then
            m_PropertyDisplayNameDictionaryOne.Add("Density", Property_Density)
            m_PropertyDisplayNameDictionaryOne.Add("Enthalpy", Property_Enthalpy)
            m_PropertyDisplayNameDictionaryOne.Add("Entropy", Property_Entropy)
            m_PropertyDisplayNameDictionaryOne.Add("Fraction", Property_Fraction)
            m_PropertyDisplayNameDictionaryOne.Add("HeatCap", Property_HeatCap)
            m_PropertyDisplayNameDictionaryOne.Add("Molwt", Property_MolWt)
            m_PropertyDisplayNameDictionaryOne.Add("SurfTen", Property_SurfTen)
            m_PropertyDisplayNameDictionaryOne.Add("ThermCond", Property_ThermCond)
            m_PropertyDisplayNameDictionaryOne.Add("Viscosity", Property_Viscosity)
            m_PropertyDisplayNameDictionaryOne.Add("Zfactor", Property_Zfactor)
            m_PropertyDisplayNameDictionaryOne.Add("SegmentEnd", Property_SegmentEnd)
            m_PropertyDisplayNameDictionaryOne.Add("Phase", Property_Phase)
        End If

        Return m_PropertyDisplayNameDictionaryOne
    End Function


#End Region

#Region " Serialization "


    ''' <summary>
    ''' Writes composition, segment end and phase type after the base data. These keys must stay in
    ''' step with the deserializing constructor below.
    ''' </summary>
    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        MyBase.GetObjectData(info, context)

        info.AddValue("Composition", m_Composition, GetType(Composition))
        info.AddValue("SegmentEnd", m_SegmentEnd, GetType(en_SegmentEnd))
        info.AddValue("PhaseType", m_PhaseType, GetType(en_Phase))

    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
        ' Defaults are set before anything is read, so they survive entries that are missing from
        ' the stream.
        m_PhaseType = en_Phase.Feed
        m_SegmentEnd = en_SegmentEnd.Upstream
        ' Composition is read outside the Try, so a stream without it fails with a
        ' SerializationException.
        m_Composition = DirectCast(info.GetValue("Composition", GetType(Composition)), Composition)
        ' A phase saved without its segment end and phase type keeps Feed and Upstream.
        Try
            ' Both reads share one Try. If SegmentEnd is present but PhaseType is not, the end is
            ' kept and the type stays Feed; if SegmentEnd is missing, PhaseType is not read at
            ' all.
            m_SegmentEnd = CType(info.GetValue("SegmentEnd", GetType(en_SegmentEnd)), en_SegmentEnd)
            m_PhaseType = CType(info.GetValue("PhaseType", GetType(en_Phase)), en_Phase)
        Catch ex As SerializationException
        End Try


    End Sub

#End Region

#Region "XML definitions"

    ''' <summary>
    ''' Picks one of three parent-element shapes by defType prefix for both the Phase and
    ''' CompResults definitions, each marked No. Phase children come from
    ''' BaseObject.GetDefinitionXML for type Phase, and composition children come from Composition's
    ''' own definition builder. The composition definition is then nested inside the phase
    ''' definition.
    ''' </summary>
    Public Shared Function GetPhaseDefinitionXML(operation As String, operationValue As String, defType As String) As XElement
        Dim phaseDfnNode As XElement = Nothing
        Dim compositionNode As XElement = Nothing
        If defType.StartsWith("x") Then
            phaseDfnNode = CType(XmlUtility.CreateParentXElement("Phase", operation, operationValue, "Result", en_YesNo.No.ToString, True), XElement)
            compositionNode = CType(XmlUtility.CreateParentXElement("CompResults", operation, operationValue, "Result", en_YesNo.No.ToString, True), XElement)
        ElseIf defType.StartsWith("e") Then
            phaseDfnNode = CType(XmlUtility.CreateParentXElement("Phase", operation, operationValue, en_YesNo.No.ToString, True), XElement)
            compositionNode = CType(XmlUtility.CreateParentXElement("CompResults", operation, operationValue, en_YesNo.No.ToString, True), XElement)
        Else
            phaseDfnNode = CType(XmlUtility.CreateParentXElement("Phase", operation, operationValue, en_YesNo.No.ToString), XElement)
            compositionNode = CType(XmlUtility.CreateParentXElement("CompResults", operation, operationValue, en_YesNo.No.ToString), XElement)
        End If
        phaseDfnNode = BaseObject.GetDefinitionXML(phaseDfnNode, operation, operationValue, defType, GetType(Phase))
        compositionNode = FlarenetFramework.Composition.GetCompositionDefinitionXML(compositionNode, operation, operationValue, defType)
        ' The first SourceName element in the composition definition is renamed SegmentName; First
        ' throws if there is none.
        compositionNode.Descendants(XName.Get("SourceName")).First.Name = "SegmentName"
        phaseDfnNode.Add(compositionNode)
        Return phaseDfnNode
    End Function

    ''' <summary>
    ''' Writes this phase's values and, when its CompResults definition allows export, its
    ''' composition. para carries this phase to the composition writer.
    ''' </summary>
    Public Overrides Function GetXMLData(root As XElement, defNode As XElement, defType As String, ParamArray args() As Object) As XElement
        Dim para(0) As Object
        para(0) = Me

        Dim ExportComposition As Boolean = False 'flag to determine whether the phase results is being exported
        ' Without a CompResults child in the definition, ExportComposition stays False and no
        ' composition is written.
        Dim confirmdefComposition As XElement = defNode.Elements(XName.Get("CompResults")).FirstOrDefault
        If confirmdefComposition IsNot Nothing Then
            ExportComposition = CanExport(confirmdefComposition)
        End If

        'It is better to check if the current PhaseObject contained within the same parent node
        If IsContained(defNode) Then
            ' In this branch the phase values go straight into root, followed by the composition
            ' when it is exported.
            root = MyBase.GetXMLData(root, defNode, defType)
            If ExportComposition = False Then 'check if results for composition is expected to be report
                Return root
            Else
                root = Composition.GetXMLData(root, confirmdefComposition, defType, para)
            End If
        Else
            ' Otherwise phases gather under one top-level Phase element of the document, created
            ' on first use. root must belong to an XDocument, because root.Document is
            ' dereferenced.
            Dim phasenode As XElement = root.Document.Root.Elements(XName.Get("Phase")).FirstOrDefault
            If phasenode Is Nothing Then
                phasenode = XmlUtility.CreateParentDataElement("Phase")
                root.Document.Root.Add(phasenode)
            End If
            Dim dataPhaseNode As XElement = Nothing
            ' A separate data element is built for this phase and appended there, and the
            ' composition is written inside that element. root itself is returned unchanged.
            MyBase.CreateParentDataElement(dataPhaseNode, defNode, defType)
            dataPhaseNode = MyBase.GetXMLData(dataPhaseNode, defNode, defType)
            phasenode.Add(dataPhaseNode)
            If ExportComposition = True Then
                dataPhaseNode = Composition.GetXMLData(dataPhaseNode, confirmdefComposition, defType, para)
            End If
        End If

        Return root
    End Function

#End Region

End Class
