''' <summary>
''' Holds the per-point results for one scenario and segment pair as a list of PointResult objects.
''' It can clear, deep copy and serialize that list. The PointResults getter creates the list
''' lazily, so callers never get Nothing from it. ClearResults clears each point and then drops the
''' list back to Nothing. GetObjectData and the deserialization constructor must use the same three
''' keys.
''' </summary>
<Serializable()> _
Public Class DetailedResult
    Inherits BaseObject

#Region "Variables and Properites"
    Private m_ScenarioName As String
    Public Property ScenarioName() As String
        Get
            Return m_ScenarioName
        End Get
        Set(ByVal value As String)
            m_ScenarioName = value
        End Set
    End Property
    Private m_SegmentName As String
    Public Property SegmentName() As String
        Get
            Return m_SegmentName
        End Get
        Set(ByVal value As String)
            m_SegmentName = value
        End Set
    End Property
    Private m_PointResults As List(Of PointResult)
    Public Property PointResults() As List(Of PointResult)
        Get
            ' The list is created on first read and then kept, so items added through it persist
            ' even on a cleared or freshly built instance.
            If m_PointResults Is Nothing Then m_PointResults = New List(Of PointResult)
            Return m_PointResults
        End Get
        Set(ByVal value As List(Of PointResult))
            m_PointResults = value
        End Set
    End Property
#End Region

#Region "Methods"
    Public Sub New(ByVal strScenarioName As String, strSegmentName As String)
        Me.ScenarioName = strScenarioName
        Me.SegmentName = strSegmentName
    End Sub
    ''' <summary>
    ''' Each point is cleared before the list is dropped, so code still holding those PointResult
    ''' objects sees their values reset.
    ''' </summary>
    Public Sub ClearResults()
        If m_PointResults IsNot Nothing Then
            For Each pr As PointResult In m_PointResults
                pr.ClearResults()
            Next
            m_PointResults = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The existing list is emptied in place rather than replaced, and each source point is copied
    ''' into a new PointResult. Returns False and changes nothing when bo is not a DetailedResult.
    ''' </summary>
    Public Overrides Function CopyFrom(ByVal bo As BaseObject) As Boolean
        Dim dr As DetailedResult = TryCast(bo, DetailedResult)
        If dr Is Nothing Then Return False
        If m_PointResults Is Nothing Then
            m_PointResults = New List(Of PointResult)
        Else
            m_PointResults.Clear()
        End If
        For Each pr As PointResult In dr.PointResults
            Dim pr2 As New PointResult
            pr2.CopyFrom(pr)
            m_PointResults.Add(pr2)
        Next
        Return True
    End Function
#End Region

#Region "Construction"

    ''' <summary>
    ''' Deserialization constructor
    ''' </summary>
    ''' <param name="info">The serialized info</param>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

        m_ScenarioName = CStr(info.GetValue("ScenarioName", GetType(String)))
        m_SegmentName = CStr(info.GetValue("SegmentName", GetType(String)))

        ' If the list was written as Nothing it comes back as Nothing, and the PointResults getter
        ' replaces it with an empty list on first read.
        m_PointResults = CType(info.GetValue("PointResults", GetType(List(Of PointResult))), List(Of PointResult))

    End Sub

    ''' <summary>
    ''' Serializes this instance for the passed in info and context.
    ''' </summary>
    ''' <param name="info">The info.</param>
    ''' <param name="context">The context.</param>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("ScenarioName", m_ScenarioName, GetType(String))
        info.AddValue("SegmentName", m_SegmentName, GetType(String))
        info.AddValue("PointResults", m_PointResults, GetType(List(Of PointResult)))
    End Sub
#End Region

End Class
