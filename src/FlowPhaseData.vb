' Holds the pressure, temperature, velocity, mass flow and holdup of one flow or phase, keyed by a
' scenario name and a segment name. InitializeSimVars creates the sim vars that back the two names
' and the five values. The name properties and the value getters all go through those sim vars.
' CopyFrom copies every sim var and the phase properties from another instance. Serialization
' stores the phase properties under their own key, alongside whatever the base class writes.
Imports System.Runtime.Serialization

<Serializable()>
Public Class FlowPhaseData
    Inherits BaseObject

    ''' <summary>
    ''' The two name properties keep no field of their own; they read and write the Value of their
    ''' string sim vars, so they fail until InitializeSimVars has created those.
    ''' </summary>
    Public Property ScenarioName As String
        Get
            Return m_ScenarioName.Value
        End Get
        Set(ByVal value As String)
            m_ScenarioName.Value = value
        End Set
    End Property

    Public Property SegmentName As String
        Get
            Return m_SegmentName.Value
        End Get
        Set(ByVal value As String)
            m_SegmentName.Value = value
        End Set
    End Property
#Region " Properties "
    'The values for the overall flow and individual phases are the same,
    'so one flow phase class is used for FLO3D and PIPE components.
    'The flow phase class was merged with the phase class with few properties.
    Private m_ScenarioName As StringSimVar
    Private m_SegmentName As StringSimVar
    Private m_Pressure As DoubleSimVar
    Private m_Temperature As DoubleSimVar
    Private m_Velocity As DoubleSimVar
    Private m_MassFlow As DoubleSimVar
    Private m_Holdup As DoubleSimVar

    Public ReadOnly Property Pressure As DoubleSimVar
        Get
            Return m_Pressure
        End Get
    End Property

    Public ReadOnly Property Temperature As DoubleSimVar
        Get
            Return m_Temperature
        End Get
    End Property

    Public ReadOnly Property Velocity As DoubleSimVar
        Get
            Return m_Velocity
        End Get
    End Property

    Public ReadOnly Property MassFlow As DoubleSimVar
        Get
            Return m_MassFlow
        End Get
    End Property

    Public ReadOnly Property Holdup As DoubleSimVar
        Get
            Return m_Holdup
        End Get
    End Property

    ''' <summary>
    ''' The Phase is created on first read from the current scenario and segment names, so names set
    ''' later do not reach an already created Phase.
    ''' </summary>
    Public Property PhaseProperties() As Phase
        Get
            If m_PhaseProps Is Nothing Then
                m_PhaseProps = New Phase(Me.ScenarioName, Me.SegmentName)
            End If
            Return m_PhaseProps
        End Get
        Set(ByVal value As Phase)
            m_PhaseProps = value
        End Set
    End Property
    Private m_PhaseProps As Phase

#End Region

    ''' <summary>
    ''' The setters dereference m_ScenarioName and m_SegmentName, so those sim vars must already
    ''' exist when this body runs.
    ''' </summary>
    Public Sub New(ByVal strScenarioName As String, ByVal strSegmentName As String)
        Me.ScenarioName = strScenarioName
        Me.SegmentName = strSegmentName
    End Sub
    ''' <summary>
    ''' The base sim vars are set up first, then each sim var here is registered under the name that
    ''' CopyFrom later uses to find its match.
    ''' </summary>
    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()
        m_ScenarioName = DirectCast(Me.CreateSimVar(Of String)(New FlagPackage(True, True, False, True, True, ""), "ScenarioName", String.Empty), StringSimVar)
        m_SegmentName = DirectCast(Me.CreateSimVar(Of String)(New FlagPackage(True, True, False, True, True, ""), "SegmentName", String.Empty), StringSimVar)
        ' All four values with units start at -32767.0 until a value is set.
        m_Pressure = DirectCast(Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "Pressure", -32767.0R, Common.en_UnitEnum.Pressure), DoubleSimVar)
        m_Temperature = DirectCast(Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "Temperature", -32767.0R, Common.en_UnitEnum.Temperature), DoubleSimVar)
        m_Velocity = DirectCast(Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "Velocity", -32767.0R, Common.en_UnitEnum.Velocity), DoubleSimVar)
        m_MassFlow = DirectCast(Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "MassFlow", -32767.0R, Common.en_UnitEnum.MassFlow), DoubleSimVar)
        ' Holdup is the only value created without a unit.
        m_Holdup = DirectCast(Me.CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, ""), "Holdup", -32767.0R), DoubleSimVar)
    End Sub

    ''' <summary>
    ''' Returns False, changing nothing, when bo is Nothing or not a FlowPhaseData.
    ''' </summary>
    Public Overrides Function CopyFrom(ByVal bo As BaseObject) As Boolean
        Dim fpBo As FlowPhaseData = TryCast(bo, FlowPhaseData)
        If fpBo Is Nothing Then
            Return False
        End If

        For Each sv As SimVarBase In SimVars
            ' Each value is looked up in the source by this sim var's PropertyName and copied in
            ' SI units, so the source needs a sim var for every name this object has.
            sv.CopyValue(fpBo(sv.PropertyName).InternalValueAsObject, Common.en_Units.SI)
        Next

        If Me.PhaseProperties Is Nothing Then
            Me.PhaseProperties = DirectCast(fpBo.PhaseProperties.Clone(), Phase)
        Else
            ' Copies into the existing Phase rather than replacing it, so references already held
            ' to it stay valid.
            Me.PhaseProperties.CopyFrom(fpBo.PhaseProperties)
        End If
        Return True
    End Function

#Region "Serialization"
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        ' m_PhaseProps is Nothing here if it was stored as Nothing; the getter then builds a new
        ' Phase on first read.
        m_PhaseProps = DirectCast(info.GetValue("PhaseProperties", GetType(Phase)), Phase)
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        ' Writes the field, not the property, so a Phase that was never read is stored as Nothing
        ' instead of being created just to be saved.
        info.AddValue("PhaseProperties", m_PhaseProps, GetType(Phase))
    End Sub
#End Region

End Class
