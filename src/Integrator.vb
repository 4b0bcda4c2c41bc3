' Holds the time settings of a simulation run as time quantities: the current time, the end time,
' the display interval, the requested step, the minimum step and the step actually used. Each
' value is created once in InitializeSimVars and exposed read-only, so callers change a value
' through the returned object instead of replacing it. CopyFrom copies every sim var by property
' name in SI units, and Clone builds a fresh instance and fills it that way.
' IntegratorOptionChanged tells subscribers that an option changed.
Imports FnetResources

<Serializable()> _
Public Class Integrator
    Inherits BaseObject

    Private m_CurrentTime As DoubleSimVar
    Public ReadOnly Property CurrentTime() As DoubleSimVar
        Get
            Return m_CurrentTime
        End Get
    End Property

    Private m_EndTime As DoubleSimVar
    Public ReadOnly Property EndTime() As DoubleSimVar
        Get
            Return m_EndTime
        End Get
    End Property

    Private m_DisplayInterval As DoubleSimVar
    Public ReadOnly Property DisplayInterval() As DoubleSimVar
        Get
            Return m_DisplayInterval
        End Get
    End Property

    Private m_TimeStep As DoubleSimVar
    Public ReadOnly Property StepSize() As DoubleSimVar
        Get
            Return m_TimeStep
        End Get
    End Property

    Private m_MinTimeStep As DoubleSimVar
    Public ReadOnly Property MinimumStepSize() As DoubleSimVar
        Get
            Return m_MinTimeStep
        End Get
    End Property

    Private m_UsedTimeStep As DoubleSimVar
    Public ReadOnly Property UsedTimeStep() As DoubleSimVar
        Get
            Return m_UsedTimeStep
        End Get
    End Property

    Protected Overrides Sub InitializeSimVars()
        MyBase.InitializeSimVars()

        m_CurrentTime = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "CurrentTime"), "CurrentTime", 0.0, Common.en_UnitEnum.Time)
        m_EndTime = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "EndTime"), "EndTime", -32767.0, Common.en_UnitEnum.Time)
        ' EndTime is the only value here that may be left empty; its -32767 default is the same
        ' one UsedTimeStep gets.
        m_EndTime.AllowEmpty = True

        m_DisplayInterval = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "DisplayInterval"), "DisplayInterval", 60.0, Common.en_UnitEnum.Time)
        m_TimeStep = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "StepSize"), "StepSize", 1.0, Common.en_UnitEnum.Time)
        m_MinTimeStep = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "MinimumStepSize"), "MinimumStepSize", 0.00001, Common.en_UnitEnum.Time)
        m_UsedTimeStep = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False, "StepSize"), "UsedTimeStep", -32767.0, Common.en_UnitEnum.Time)

    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Event IntegratorOptionChangedEvent()
    ''' <summary>
    ''' Only raises IntegratorOptionChangedEvent, so handlers do all the work; with no handlers
    ''' attached, RaiseEvent does nothing.
    ''' </summary>
    Public Sub IntegratorOptionChanged()
        RaiseEvent IntegratorOptionChangedEvent()
    End Sub

    Public Overrides Function CopyFrom(ByVal bo As BaseObject) As Boolean
        ' CType throws InvalidCastException if bo is not an Integrator. Each value is looked up in
        ' the source by this instance's property name, so both sides need the same set of sim
        ' vars. The function always returns True.
        Dim inData As Integrator = CType(bo, Integrator)

        ' Copy the SimValues
        For Each simVar As SimVarBase In SimVars
            simVar.CopyValue(inData(simVar.PropertyName).InternalValueAsObject, Common.en_Units.SI)
        Next

        Return True
    End Function

#Region "CloneMethod"

    Public Overrides Function Clone() As Object
        Dim clonedObject As New Integrator
        ' The copy goes through CopyFrom, so it carries exactly what CopyFrom copies, which is the
        ' sim var values.
        clonedObject.CopyFrom(Me)
        Return clonedObject
    End Function
#End Region
#Region "Serialisation"


    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' The class keeps no fields outside its sim vars, so nothing beyond the base constructor
        ' is read here.
        MyBase.New(info, context)
    End Sub


#End Region

End Class
