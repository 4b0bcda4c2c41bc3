' Models a horizontal separator unit operation with up to three pipe connections, which a primary
' inlet, a secondary inlet and an outlet name. It keeps its design, swage and rating inputs as
' simulation variables; InitializeSimVars creates them and the named constructor gives them
' defaults. It also holds a no-vapor composition that starts as one pure component, and its
' property-change events are re-raised through the separator. Results are not stored on the
' object: ResObj looks them up in the current scenario by UID, and Violation reads them. The
' composition is carried separately through binary serialization, cloning and XML import/export,
' and its change handler is attached again each time the composition object is replaced.
Imports FlarenetFramework.Common
Imports System.Linq
Imports System.Xml.Linq

#Region "Imports"
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Xml
Imports FlarenetFramework.ConnectionPosition
#End Region

<Serializable()> _
Public Class HorizontalSeparator

    Inherits UnitOperationBase
    ''' <summary>
    ''' Shared by all instances: the field starts as an empty dictionary, and
    ''' PropertyDisplayNameDictionaryOne fills it the first time it finds it empty.
    ''' </summary>
    Private Shared m_PropertyDisplayNameDictionaryOne As Dictionary(Of String, String) = New Dictionary(Of String, String)

    ''' <summary>
    ''' Same value as Common.en_Material.CarbonSteel, which takes the solver's temperature limits at
    ''' index 0.
    ''' </summary>
    Private Enum en_JetFuels
        ''' <summary>
        ''' Compared with a pipe's Material in both SetNodeInfoToColumnInfo methods: a match reads
        ''' the solver limits at index 0, and any other material reads index 1.
        ''' </summary>
        Liquid = 0
    End Enum

#Region "Simulation Variables"
    ''' <summary>
    ''' LiquidLevel and Diameter are validated together as a couple (see CoupledProperties and
    ''' Validate). Both stay undefined until the named constructor sets them.
    ''' </summary>
    Private WithEvents m_LiquidLevel As DoubleSimVar
    Private WithEvents m_Diameter As DoubleSimVar


    ' PDSD Piping Changes
    Private WithEvents m_FittingLossMethod As EnumSimVar(Of en_SwageKMethodForSeparator)

    ' SSNet Upgrade
    Private WithEvents m_IsothermalPressureDrop As EnumSimVar(Of en_YesNo)
    ''' <summary>
    ''' DescribeCalculations reports these swage settings only when FittingLossMethod is nonzero.
    ''' </summary>
    Private WithEvents m_TwoPhaseCorrection As EnumSimVar(Of en_YesNo)
    Private WithEvents m_SwageMethod As EnumSimVar(Of en_SwageMethod)
    Private WithEvents m_CompressibleTransition As DoubleSimVar

#Region "Rating Specific Code"
    'rating :setion chart
    Private WithEvents m_BodyDimension As EnumSimVar(Of en_SwageArea)

    ''' <summary>
    ''' Not a simulation variable, so it is handled by hand in every constructor, copy, clone,
    ''' serialization, recall and XML path below.
    ''' </summary>
    Private m_NoVaporComposition As Composition

    'dynamic 
    'rating:choke calculation
    Private WithEvents m_ChokeMethod As IntegerSimVar
    Private WithEvents m_CannotTear As IntegerSimVar

    'Print
    'rating

    Private WithEvents m_DesignLength As DoubleSimVar
    Private WithEvents m_Ddrop As DoubleSimVar
    Private WithEvents m_DrainVol As DoubleSimVar
    Private WithEvents m_holduptime As DoubleSimVar
    Private WithEvents m_Vsettling As DoubleSimVar

    Private WithEvents m_IsTear As BooleanSimVar

    'body
    Private WithEvents m_PresBody As DoubleSimVar
    Private WithEvents m_TempBody As DoubleSimVar
    Private WithEvents m_VelBody As DoubleSimVar
    Private WithEvents m_DenBody As DoubleSimVar
    Private WithEvents m_Length As DoubleSimVar
    ''' <summary>
    ''' Created with a default of 1. NumFlowPathsAsEnum reads and writes the same integer as
    ''' en_Count.
    ''' </summary>
    Private WithEvents m_NumFlowPaths As IntegerSimVar


    Private WithEvents m_InletToOutletLength As DoubleSimVar
    Private WithEvents m_RatingMaxDropletDiameterRequired As DoubleSimVar
    ''' <summary>
    ''' When True, Violation reads ResObj, which throws if the current scenario has no separator
    ''' data for this UID.
    ''' </summary>
    Private WithEvents m_RateSeparator As BooleanSimVar
    Private WithEvents m_InitialLiquidLevel As DoubleSimVar
    ''' <summary>
    ''' Created with a default of 30.0 * 60 = 1800 in the variable's internal unit.
    ''' </summary>
    Private WithEvents m_RatingHoldupTime As DoubleSimVar
    '7.4.2
    Private WithEvents m_PumpoutRate As DoubleSimVar
#End Region

#End Region

#Region " Properties "
    ''' <summary>
    ''' Properties that return a DoubleSimVar or IntegerSimVar hand out the variable object itself,
    ''' so callers can reach its units and state. The typed properties only unwrap or assign .Value.
    ''' </summary>
    Public ReadOnly Property LiquidLevel() As DoubleSimVar
        Get
            Return m_LiquidLevel
        End Get
    End Property

    Public ReadOnly Property Diameter() As DoubleSimVar
        Get
            Return m_Diameter
        End Get
    End Property

    Public Property FittingLossMethod() As en_SwageKMethodForSeparator
        Get
            Return m_FittingLossMethod.Value
        End Get
        Set(ByVal value As en_SwageKMethodForSeparator)
            m_FittingLossMethod.Value = value
        End Set
    End Property

    Public Property IsothermalPressureDrop() As en_YesNo
        Get
            Return m_IsothermalPressureDrop.Value
        End Get
        Set(ByVal value As en_YesNo)
            m_IsothermalPressureDrop.Value = value
        End Set
    End Property

    Public Property TwoPhaseCorrection() As en_YesNo
        Get
            Return m_TwoPhaseCorrection.Value
        End Get
        Set(ByVal value As en_YesNo)
            m_TwoPhaseCorrection.Value = value
        End Set
    End Property

    Public Property SwageMethod() As en_SwageMethod
        Get
            Return m_SwageMethod.Value
        End Get
        Set(ByVal value As en_SwageMethod)
            m_SwageMethod.Value = value
        End Set
    End Property

    Public ReadOnly Property CompressibleTransition() As DoubleSimVar
        Get
            Return m_CompressibleTransition
        End Get
    End Property

    Public Property BodyDimension() As en_SwageArea
        Get
            Return m_BodyDimension.Value
        End Get
        Set(ByVal value As en_SwageArea)
            m_BodyDimension.Value = value
        End Set
    End Property

    Public ReadOnly Property NoVaporComposition() As Composition
        Get
            Return m_NoVaporComposition
        End Get
    End Property

    Public Property ChokeMethod() As Integer
        Get
            Return m_ChokeMethod.Value
        End Get
        Set(ByVal value As Integer)
            m_ChokeMethod.Value = value
        End Set
    End Property

    Public Property CannotTear() As Integer
        Get
            Return m_CannotTear.Value
        End Get
        Set(ByVal value As Integer)
            m_CannotTear.Value = value
        End Set
    End Property

    Public ReadOnly Property DesignLength() As DoubleSimVar
        Get
            Return m_DesignLength
        End Get
    End Property

    Public ReadOnly Property Ddrop() As DoubleSimVar
        Get
            Return m_Ddrop
        End Get
    End Property

    Public ReadOnly Property DrainVol() As DoubleSimVar
        Get
            Return m_DrainVol
        End Get
    End Property

    Public ReadOnly Property holduptime() As DoubleSimVar
        Get
            Return m_holduptime
        End Get
    End Property

    Public ReadOnly Property Vsettling() As DoubleSimVar
        Get
            Return m_Vsettling
        End Get
    End Property

    Public Property IsTear() As Boolean
        Get
            Return m_IsTear.Value
        End Get
        Set(ByVal value As Boolean)
            m_IsTear.Value = value
        End Set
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

    Public ReadOnly Property Length() As DoubleSimVar
        Get
            Return m_Length
        End Get
    End Property

    Public ReadOnly Property NumFlowPaths() As IntegerSimVar
        Get
            Return m_NumFlowPaths
        End Get
    End Property

    Public Property NumFlowPathsAsEnum() As en_Count
        Get
            ' A plain cast with no range check, so any stored integer comes back even when
            ' en_Count has no member for it.
            Return CType(m_NumFlowPaths.Value, en_Count)
        End Get
        Set(ByVal value As en_Count)
            m_NumFlowPaths.Value = CInt(value)
        End Set
    End Property

    Public ReadOnly Property InletToOutletLength() As DoubleSimVar
        Get
            Return m_InletToOutletLength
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

    Public ReadOnly Property InitialLiquidLevel() As DoubleSimVar
        Get
            Return m_InitialLiquidLevel
        End Get
    End Property

    Public ReadOnly Property RatingHoldupTime() As DoubleSimVar
        Get
            Return m_RatingHoldupTime
        End Get
    End Property

    Public ReadOnly Property PumpoutRate() As DoubleSimVar
        Get
            Return m_PumpoutRate
        End Get
    End Property
#End Region

#Region " Reporting documentation "
    Public Overrides ReadOnly Property DescribeCalculations() As String
        Get
            Dim des As String = Nothing
            des &= "Fittings Loss Method = " & m_FittingLossMethod.ToString()
            ' Any nonzero fitting-loss method adds the two-phase and swage lines. The diameter and
            ' liquid level line is always appended after that.
            If FittingLossMethod > 0 Then
                des &= " : Two Phase Correction  = " & m_TwoPhaseCorrection.ToString()
                des &= vbCrLf
                des &= "Incompressible Calculation = " & m_SwageMethod.ToString
                des &= " : Compressible Transition = " & m_CompressibleTransition.ToStringWithUnit()
                des &= " : Isothermal Pressure Drop = " & m_IsothermalPressureDrop.ToString
            End If
            des &= vbCrLf
            des &= "Diameter = "
            des &= m_Diameter.ToStringWithUnit()
            des &= " : "
            des &= "Liquid Level = "
            des &= m_LiquidLevel.ToStringWithUnit()

            Return des
        End Get
    End Property

#End Region

#Region " Output Results "
    <Excluded()> _
    Public ReadOnly Property ResObj() As SeparatorData
        Get
            Dim sd As SeparatorData
            ' Data is fetched from the scenario that is current when the property is read, so it
            ' reflects whichever case and scenario is active at that moment.
            Dim s As Scenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
            If Not s Is Nothing AndAlso Not s.GetSeparatorData(UID) Is Nothing Then
                sd = s.GetSeparatorData(UID)
            Else
                ' Thrown both when there is no current scenario and when that scenario holds no
                ' separator data for this UID. Callers therefore get an exception, never Nothing.
                Throw New System.IndexOutOfRangeException
            End If
            Return sd
        End Get
    End Property

#End Region

#Region " Constructors"

    Public Sub New() 'unassigned constructor
    End Sub

    ''' <summary>
    ''' Chains to the parameterless constructor and then sets the defaults. It needs a current case
    ''' and component list, because the composition is built from them.
    ''' </summary>
    Public Sub New(ByVal HsepName As String) 'unassigned constructor
        Me.New()
        Name = HsepName

        'For Flownet version 3.2.0 the diameter is changed to 2 inches by special request.
        m_Diameter.InternalValue = 2

        ' Default changed to Use No Inlet Flow Area value
        'PDSD Piping Changes
        m_FittingLossMethod.CopyValue(en_SwageKMethodForSeparator.Calculated_IgnoreVenaContracta, en_Units.Metric)

        'SSNet Upgrade
        m_IsothermalPressureDrop.CopyValue(en_YesNo.No, en_Units.Metric)
        ' Defaults: two-phase correction on, compressible swage calculation, and a compressible
        ' transition of 0.1 stored as the internal value of a Percentage variable.
        m_TwoPhaseCorrection.CopyValue(en_YesNo.Yes, en_Units.Metric)
        m_SwageMethod.CopyValue(en_SwageMethod.Compressible, en_Units.Metric)
        m_CompressibleTransition.InternalValue = 0.1

        ' A liquid level of 0 satisfies the 95%-of-diameter rule for any non-negative diameter.
        m_LiquidLevel.InternalValue = 0

        ' Uses the full body area for the body dimension by default.
        m_BodyDimension.CopyValue(en_SwageArea.FullBodyArea, en_Units.Metric)

        m_NoVaporComposition = New Composition()
        'set initial basis to current defualt value when creating the
        'separator. Change in default after creating the separator will not 
        'change the basis of the separator NO_VAPOR composition.
        If FlarenetApplication.Instance.GetPreferences().DefaultComposition = FlarenetFramework.Common.en_Basis.MassFractions Then
            m_NoVaporComposition.Basis.CopyValue(en_Basis.MassFractions, en_Units.Metric)
        Else
            m_NoVaporComposition.Basis.CopyValue(en_Basis.MoleFractions, en_Units.Metric)
        End If
        ' The component that FindLightestComp returns for the case's property source becomes the
        ' only nonzero entry of the no-vapor composition.
        Dim heavieststr As Component = FlarenetApplication.Instance.CurrentCase.CompManager.FindLightestComp(FlarenetApplication.Instance.CurrentCase.PropertySource)
        Dim i As Integer
        ' Walks the application's component list by index, so each composition slot matches the
        ' component at the same position in that list. A matching UniqueID gets 1 and every other
        ' component gets 0, giving a single pure component.
        For i = 0 To FlarenetApplication.Instance.GetComponents().Count() - 1
            If FlarenetApplication.Instance.GetComponents()(i).UniqueID = heavieststr.UniqueID() Then
                m_NoVaporComposition(i) = 1
            Else
                m_NoVaporComposition(i) = 0
            End If
        Next

        ' Re-raises composition changes as "NoVaporComposition.<property>" on the separator. Any
        ' code that replaces m_NoVaporComposition must attach this handler again.
        AddHandler m_NoVaporComposition.PropertyChanged, AddressOf CompositionPropertyChanged

    End Sub
#End Region

#Region "Initializations"

    Protected Overrides Sub InitializeSimVars()

        ' The base variables are created first, and this class's variables are added after them.
        MyBase.InitializeSimVars()

        'PDSD Piping Changes
        m_LiquidLevel = CreateSimVar(Of Double)("LiquidLevel", DoubleUndefined, en_UnitEnum.SmallLength)
        m_Diameter = CreateSimVar(Of Double)("Diameter", DoubleUndefined, en_UnitEnum.SmallLength)
        ' Enum-valued variables are created with DoubleUndefined as their initial value. The named
        ' constructor later copies real defaults into them.
        m_FittingLossMethod = CreateSimVar(Of en_SwageKMethodForSeparator)("FittingLossMethod", DoubleUndefined)

        'SSNet Upgrade
        m_IsothermalPressureDrop = CreateSimVar(Of en_YesNo)("IsothermalPressureDrop", DoubleUndefined)
        m_TwoPhaseCorrection = CreateSimVar(Of en_YesNo)("TwoPhaseCorrection", DoubleUndefined)
        ' Unlike the other swage settings, this variable is created with an explicit flag package.
        m_SwageMethod = CreateSimVar(Of en_SwageMethod)(New FlagPackage(True, True, True, True, True), "SwageMethod", DoubleUndefined)
        m_CompressibleTransition = CreateSimVar(Of Double)("CompressibleTransition", DoubleUndefined, en_UnitEnum.Percentage)


#Region "Rating Specific Code"
        ' ----------------------------------------------------------------
        ' these are Print Specific variable. 
        ' they have same name with Piping and Equipment
        ' --------------------------------------------------------------
        m_BodyDimension = CreateSimVar(Of en_SwageArea)("BodyDimension", DoubleUndefined)

        'dynamic
        m_ChokeMethod = CreateSimVar(Of Integer)(New FlagPackage(True, True, True, True, False), "ChokeMethod ", DoubleUndefined)
        m_CannotTear = CreateSimVar(Of Integer)(New FlagPackage(True, True, True, True, False), "CannotTear ", DoubleUndefined)

        'print
        m_DesignLength = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "DesignLength", DoubleUndefined, en_UnitEnum.Length)
        ' The variables created with a trailing True argument (Ddrop, DrainVol, holduptime) differ
        ' in that argument from the other rating variables.
        m_Ddrop = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "Ddrop", DoubleUndefined, en_UnitEnum.SmallLength, True)
        m_DrainVol = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "DrainVol", DoubleUndefined, en_UnitEnum.Volume, True)
        m_holduptime = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "holduptime", DoubleUndefined, en_UnitEnum.Time, True)
        m_Vsettling = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "Vsettling", DoubleUndefined, en_UnitEnum.Velocity)
        m_IsTear = CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False), "IsTear", False)

        m_PresBody = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "PresBody", DoubleUndefined, en_UnitEnum.Pressure)
        m_TempBody = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "TempBody", DoubleUndefined, en_UnitEnum.Temperature)
        m_VelBody = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "VelBody", DoubleUndefined, en_UnitEnum.Velocity)
        m_DenBody = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "DenBody", DoubleUndefined, en_UnitEnum.Density)
        m_Length = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "Length", DoubleUndefined, en_UnitEnum.SmallLength)
        ' The only integer rating variable with a concrete default, 1.
        m_NumFlowPaths = CreateSimVar(Of Integer)(New FlagPackage(True, True, True, True, False), "NumFlowPaths", 1)
        m_InletToOutletLength = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "InletToOutletLength", DoubleUndefined, en_UnitEnum.SmallLength)
        m_RatingMaxDropletDiameterRequired = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "RatingMaxDropletDiameterRequired", DoubleUndefined, en_UnitEnum.SmallLength)
        m_RateSeparator = CreateSimVar(Of Boolean)(New FlagPackage(True, True, True, True, False), "RateSeparator", DoubleUndefined)

        m_InitialLiquidLevel = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "InitialLiquidLevel", DoubleUndefined, en_UnitEnum.SmallLength)
        ' Created with a default of 30.0 * 60. The next line creates the pumpout rate with a
        ' default of 0.0.
        m_RatingHoldupTime = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "RatingHoldupTime", 30.0 * 60, en_UnitEnum.LargerTime)
        m_PumpoutRate = CreateSimVar(Of Double)(New FlagPackage(True, True, True, True, False), "PumpoutRate", 0.0, en_UnitEnum.VolumeFlow)
#End Region
    End Sub

#End Region

#Region " Connections "
    Public Overrides Function GetConnectionPositionName(ByVal position As ConnectionPosition) As String
        Dim positionName As String

        ' The end point is named the outlet and the start point the primary inlet. Any other
        ' position, including AtBranch, falls through to the secondary inlet.
        If position = ConnectionPosition.AtEndPoint Then
            positionName = FnetResources.Resources.Outlet
        ElseIf position = ConnectionPosition.AtStartPoint Then
            positionName = FnetResources.Resources.Primary_Inlet
        Else
            positionName = FnetResources.Resources.Secondary_Inlet
        End If
        Return positionName
    End Function

    Public Overrides ReadOnly Property MaxConnectionCount() As Integer
        Get
            ' Matches the three positions accepted by IsPositionExists and the three positions
            ' scanned by InletPipeList.
            Return 3
        End Get
    End Property

    ''' <summary>
    ''' Checks whether the given position of connection is valid or not
    ''' </summary>
    ''' <param name="position"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function IsPositionExists(ByVal position As ConnectionPosition) As Boolean
        ' Only start, end and branch are valid. Any other ConnectionPosition value is rejected.
        Return position = ConnectionPosition.AtStartPoint OrElse position = ConnectionPosition.AtEndPoint OrElse position = ConnectionPosition.AtBranch
    End Function
    ''' <summary>
    ''' </summary>
    ''' <param name="i"></param>
    ''' <param name="lastpipe"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function SetNodeInfoToColumnInfoAccordingLastNode(ByVal i As Integer, ByVal lastpipe As Pipe) As ColumnInfo
        ' Builds a result column from the upstream pipe's values at array index 1. The Next
        ' variant reads index 0 of the downstream pipe instead.
        Dim colInfo As New ColumnInfo()

        colInfo.m_Step = i
        colInfo.m_Name = Me.Name
        ' PresStatic, Temperature, MachNo and RhoV2 are read per end, while mass flow, molar flow
        ' and noise are single values for the whole pipe.
        colInfo.m_Pressure = lastpipe.ResObj.PresStatic(1).Value
        colInfo.m_Temperature = lastpipe.ResObj.Temperature(1).Value

        If lastpipe.Material = en_JetFuels.Liquid Then
            colInfo.m_MaxTemp = FlarenetApplication.Instance.GetSolver.MaxTemp(0).Value
            ' The minimum comes from the solver's default indexer at the same index that MaxTemp
            ' uses, so both limits always come from one index.
            colInfo.m_MinTemp = FlarenetApplication.Instance.GetSolver()(0).Value
        Else
            colInfo.m_MaxTemp = FlarenetApplication.Instance.GetSolver.MaxTemp(1).Value
            colInfo.m_MinTemp = FlarenetApplication.Instance.GetSolver()(1).Value
        End If
        colInfo.m_MassFlow = lastpipe.ResObj.MassFlow.Value
        colInfo.m_MolarFlow = lastpipe.ResObj.MolarFlow.Value
        colInfo.m_MachNo = lastpipe.ResObj.MachNo(1).Value
        colInfo.m_Noise = lastpipe.ResObj.Noise.Value
        colInfo.m_RhoV2 = lastpipe.ResObj.RhoV2(1).Value

        Return colInfo
    End Function

    ''' <summary>
    ''' Mirrors the Last variant but takes pressure, temperature, Mach number and RhoV2 from index 0
    ''' of the downstream pipe.
    ''' </summary>
    Public Overrides Function SetNodeInfoToColumnInfoAccordingNextNode(ByVal i As Integer, ByVal nextpipe As Pipe) As ColumnInfo
        Dim colInfo As New ColumnInfo()
        colInfo.m_Step = i
        colInfo.m_Name = Me.Name
        colInfo.m_Pressure = nextpipe.ResObj.PresStatic(0).Value
        colInfo.m_Temperature = nextpipe.ResObj.Temperature(0).Value

        If nextpipe.Material = en_JetFuels.Liquid Then
            colInfo.m_MaxTemp = FlarenetApplication.Instance.GetSolver.MaxTemp(0).Value
            colInfo.m_MinTemp = FlarenetApplication.Instance.GetSolver()(0).Value
        Else
            colInfo.m_MaxTemp = FlarenetApplication.Instance.GetSolver.MaxTemp(1).Value
            colInfo.m_MinTemp = FlarenetApplication.Instance.GetSolver()(1).Value
        End If
        colInfo.m_MassFlow = nextpipe.ResObj.MassFlow.Value
        colInfo.m_MolarFlow = nextpipe.ResObj.MolarFlow.Value
        colInfo.m_MachNo = nextpipe.ResObj.MachNo(0).Value
        colInfo.m_Noise = nextpipe.ResObj.Noise.Value
        colInfo.m_RhoV2 = nextpipe.ResObj.RhoV2(0).Value
        Return colInfo
    End Function

    ''' <summary>
    ''' Returns the connected pipes whose flow currently runs into this separator, judged from the
    ''' sign of the mass flow and the end at which the pipe is attached.
    ''' </summary>
    Public Function InletPipeList() As List(Of Pipe)
        Dim inletPipes As New List(Of Pipe)
        Dim inletPipe As Pipe
        Dim connectionpos As Integer
        ' Positions 1 to 3 cover all three possible connections. Empty positions return Nothing
        ' and are skipped.
        For i As Integer = 1 To 3
            inletPipe = Me.GetConnectionObjectByPosition(i)
            If Not inletPipe Is Nothing Then
                ' The position of this separator on the pipe, as an integer, which the direction
                ' test below uses.
                connectionpos = CInt(inletPipe.GetPositionByConnectionObject(Me))
                ' Pipes with no results, or with an undefined mass flow, are excluded.
                If Not inletPipe.ResObj Is Nothing AndAlso inletPipe.ResObj.MassFlow.Value <> FnetUtilities.Constants.DoubleUndefined Then
                    ' In VB, And binds tighter than Or, so this reads (flow > 0 And pos = 2) Or
                    ' (flow < 0 And pos = 1). For example, flow 5 at position 2 is included, flow
                    ' -3 at position 2 is excluded, flow -3 at position 1 is included, and zero
                    ' flow is never included.
                    If inletPipe.ResObj.MassFlow.Value > 0 And connectionpos = 2 Or inletPipe.ResObj.MassFlow.Value < 0 And connectionpos = 1 Then

                        inletPipes.Add(inletPipe)
                    End If
                End If
            End If
        Next
        Return inletPipes
    End Function


    ''' <summary>
    ''' Returns False for Nothing or for a non-separator source without copying anything. Otherwise
    ''' it copies the base data and then replaces the composition with a clone of the source's
    ''' composition.
    ''' </summary>
    Public Overrides Function CopyFrom(ByVal bo As BaseObject, ByVal withName As Boolean) As Boolean
        If bo Is Nothing OrElse Not TypeOf bo Is HorizontalSeparator Then
            Return False
        End If
        ' The base result is ignored here, unlike the single-argument CopyFrom, which stops when
        ' the base copy fails.
        MyBase.CopyFrom(bo, withName)
        Dim hs As HorizontalSeparator = DirectCast(bo, HorizontalSeparator)
        ' A clone rather than a shared reference, so later edits on either separator do not affect
        ' the other one's composition.
        m_NoVaporComposition = DirectCast(hs.NoVaporComposition.Clone(), Composition)
        ' The cloned composition is a new object, so the change forwarder has to be attached to
        ' it.
        AddHandler m_NoVaporComposition.PropertyChanged, AddressOf CompositionPropertyChanged
        Return True
    End Function


    Public Shared Function PropertyDisplayNameDictionaryOne() As Dictionary(Of String, String)
        ' Guards against a Nothing field even though the field is created when it is declared.
        If m_PropertyDisplayNameDictionaryOne Is Nothing Then
            m_PropertyDisplayNameDictionaryOne = New Dictionary(Of String, String)
        End If
        ' Fills the map only while it is empty, so the resource strings are read once, at the
        ' first call, and reused by every later caller.
        If m_PropertyDisplayNameDictionaryOne.Count = 0 Then
            m_PropertyDisplayNameDictionaryOne.Add("LiquidLevel", FnetResources.ResourcesProperty.Property_LiquidLevel)
            m_PropertyDisplayNameDictionaryOne.Add("Diameter", FnetResources.ResourcesProperty.Property_Diameter)
            m_PropertyDisplayNameDictionaryOne.Add("FittingLossMethod", FnetResources.ResourcesProperty.Property_FittingLossMethod)
            m_PropertyDisplayNameDictionaryOne.Add("CompressibleTransition", FnetResources.ResourcesProperty.Property_CompressibleTransition)
            m_PropertyDisplayNameDictionaryOne.Add("DesignLength", FnetResources.ResourcesProperty.Property_DesignLength)
            m_PropertyDisplayNameDictionaryOne.Add("Ddrop", FnetResources.ResourcesProperty.Property_Ddrop)
            m_PropertyDisplayNameDictionaryOne.Add("DrainVol", FnetResources.ResourcesProperty.Property_DrainVol)
            m_PropertyDisplayNameDictionaryOne.Add("holduptime", FnetResources.ResourcesProperty.Property_holduptime)
            m_PropertyDisplayNameDictionaryOne.Add("Vsettling", FnetResources.ResourcesProperty.Property_Vsettling)
            m_PropertyDisplayNameDictionaryOne.Add("PresBody", FnetResources.ResourcesProperty.Property_PresBody)
            m_PropertyDisplayNameDictionaryOne.Add("TempBody", FnetResources.ResourcesProperty.Property_TempBody)
            m_PropertyDisplayNameDictionaryOne.Add("VelBody", FnetResources.ResourcesProperty.Property_VelBody)
            m_PropertyDisplayNameDictionaryOne.Add("DenBody", FnetResources.ResourcesProperty.Property_DenBody)
        End If
        Return m_PropertyDisplayNameDictionaryOne
    End Function


    ''' <summary>
    ''' Built lazily on the first read and then reused.
    ''' </summary>
    Public Overrides ReadOnly Property CoupledProperties() As IDictionary(Of String, String())
        Get
            If m_CoupledProperties Is Nothing Then
                m_CoupledProperties = New Dictionary(Of String, String())
                ' The order of this array matters: Validate reads index 0 as LiquidLevel and index
                ' 1 as Diameter, so the values passed for the couple must follow the same order.
                m_CoupledProperties.Add(LiquidLevelDiameterCouple, New String() {"LiquidLevel", "Diameter"})
            End If
            Return m_CoupledProperties
        End Get
    End Property
    Public Overrides Function Validate(key As String, values() As Object, Optional isProperty As Integer = 0) As String()
        Select Case key
            Case LiquidLevelDiameterCouple
                ' VB bounds: this array has two slots, 0 and 1, one message per coupled property.
                ' A slot left as Nothing means that property passed.
                Dim errorMsgs(1) As String
                Dim i As Integer
                ' Each value is first checked on its own by the per-property Validate overload,
                ' using the property name taken from CoupledProperties.
                For i = 0 To 1
                    errorMsgs(i) = Validate(CoupledProperties(LiquidLevelDiameterCouple)(i), values(i), isProperty)
                Next
                ' If either property fails on its own, the cross-check is skipped and those
                ' individual messages are returned.
                If errorMsgs.Count(Function(r) Not String.IsNullOrEmpty(r)) > 0 Then

                    Return errorMsgs
                Else
                    ' Both values are parsed with the current culture and NumberStyles.Any, so the
                    ' cross-check relies on the individual checks above having accepted them.
                    Dim LiquidLevelValue As Double = Double.Parse(values(0), NumberStyles.Any, CultureInfo.CurrentCulture)
                    Dim DiameterValue As Double = Double.Parse(values(1), NumberStyles.Any, CultureInfo.CurrentCulture)
                    ' The liquid level may exceed 95% of the diameter only by floating-point noise
                    ' of up to 1e-8. For example, with a diameter of 2 the limit is 1.9: a level
                    ' of 1.95 fails by 0.05, while a level of exactly 1.9 passes.
                    If (LiquidLevelValue - DiameterValue * 0.95) > 0.00000001 Then
                        errorMsgs(0) = "Liquid Level value cannot be greater than 95% of Diameter value."
                        errorMsgs(1) = errorMsgs(0)
                        Return errorMsgs
                    Else
                        ' On success the array holds two Nothing entries, which callers treat as
                        ' no errors.
                        Return errorMsgs
                    End If
                End If
            Case Else
                Return MyBase.Validate(key, values, isProperty)
        End Select

    End Function

    ''' <summary>
    ''' Prefixes the composition's property name, so listeners on the separator can tell composition
    ''' edits apart from the separator's own properties.
    ''' </summary>
    Private Sub CompositionPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        OnPropertyChanged("NoVaporComposition." & e.PropertyName)
    End Sub


#End Region


#Region " Cloning and Copying "

    Public Overrides Function CopyFrom(ByVal bo As BaseObject) As Boolean

        ' A non-separator source returns False before any state is touched.
        Dim O As HorizontalSeparator = TryCast(bo, HorizontalSeparator)
        If O Is Nothing Then Return False

        ' If the base copy fails, the composition is left unchanged.
        If Not MyBase.CopyFrom(bo) Then Return False

        ' Copies values into the existing composition object instead of replacing it, so the
        ' already attached change handler stays in place.
        Return Me.NoVaporComposition.CopyFrom(O.NoVaporComposition)

    End Function
    'PRSD.66249 - INTERFACE and OS1-117 sizing fix
    Public Overrides Function Clone() As Object
        ' The named constructor builds a fresh separator with defaults and its own composition and
        ' handler, and the copy then overwrites them. Cloning therefore needs a current case.
        Dim O As New HorizontalSeparator(Name)
        ' Uses the single-argument CopyFrom, which copies the composition values into the clone's
        ' own composition instead of sharing the object.
        O.CopyFrom(Me)
        Return O
    End Function

#End Region

#Region " Serialization "
    ''' <summary>
    ''' The composition is restored by the deserialization constructor, and its change handler is
    ''' attached only here, once deserialization completes.
    ''' </summary>
    Public Overrides Sub OnDeserialization(sender As Object)
        MyBase.OnDeserialization(sender)
        AddHandler m_NoVaporComposition.PropertyChanged, AddressOf CompositionPropertyChanged
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        ' The key "NoVaporComposition" must match the one read back in the deserialization
        ' constructor.
        info.AddValue("NoVaporComposition", m_NoVaporComposition, GetType(Composition))
    End Sub

    ''' <summary>
    ''' Constructor is called during deserialization
    ''' </summary>
    ''' <param name="info"></param>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' The base restores the inherited state, and the composition is then read back under the
        ' same key that GetObjectData wrote.
        MyBase.New(info, context)

        'SSNet Enhancement: Replaced Vaporcomposition by NovaporComposition
        m_NoVaporComposition = DirectCast(info.GetValue("NoVaporComposition", GetType(Composition)), Composition)


    End Sub

    ''' <summary>
    ''' Runs after a recall. The base fixup comes first, then this class's own repairs.
    ''' </summary>
    Friend Overrides Sub RecallFixUp()

        MyBase.RecallFixUp()

        ' A liquid level recalled as undefined is set to 0, the same value the named constructor
        ' uses.
        If Me.m_LiquidLevel.Value = DoubleUndefined Then
            Me.m_LiquidLevel.Value = 0
        End If

        ' The composition is not a simulation variable, so it needs its own fixup call.
        m_NoVaporComposition.RecallFixUp()

    End Sub

#End Region

#Region " Import / Export "

    ''' <summary>
    ''' Extends the base definition with the six connection elements (upstream, branch and
    ''' downstream, each with a name and an "At" position) and a composition section. The format is
    ''' chosen from the first letter of defType.
    ''' </summary>
    Public Overloads Shared Function GetDefinitionXML(ByVal root As XElement, ByVal operation As String, ByVal operationValue As String, ByVal defType As String) As XElement

        Dim defNode As XElement = UnitOperationBase.GetDefinitionXML(root, operation, operationValue, defType, GetType(HorizontalSeparator))
        Dim compNode As XElement = Nothing

        ' The "x" format adds the connection elements without offsets or types, and marks the
        ' composition parent with "HorizontalSeparator".
        If defType.StartsWith("x") Then


            defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue))
            defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue))
            defNode.Add(XmlUtility.CreateChildXElement(BranchConnectionPropertyName, operation, operationValue))
            defNode.Add(XmlUtility.CreateChildXElement(BranchConnectionAtPropertyName, operation, operationValue))
            defNode.Add(XmlUtility.CreateChildXElement(DownstreamConnectionPropertyName, operation, operationValue))
            defNode.Add(XmlUtility.CreateChildXElement(DownstreamConnectionAtPropertyName, operation, operationValue))


            compNode = XmlUtility.CreateParentXElement(CompositionPropertyName, operation, operationValue, "HorizontalSeparator", en_YesNo.Yes.ToString(), True)
            defNode.Add(Composition.GetCompositionDefinitionXML(compNode, operation, operationValue, defType))


        ElseIf defType.StartsWith("e") Then

            ' The "e" format numbers its columns: it finds the largest Offset attribute in the
            ' base definition and continues from there. Enumerable.Max throws if no element
            ' carries an Offset, and Integer.Parse throws on a non-numeric one.
            Dim offset As Integer = defNode.Descendants().Where(Function(el) el.@Offset <> Nothing).Select(Function(el) el).Max(Function(p) Integer.Parse(p.@Offset))
            ' For example, if the base maximum is 10, the six connection elements get offsets 11
            ' to 16.
            offset += 1

            defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, offset.ToString()))
            offset += 1

            defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, offset.ToString()))
            offset += 1
            defNode.Add(XmlUtility.CreateChildXElement(BranchConnectionPropertyName, operation, operationValue, offset.ToString()))
            offset += 1
            defNode.Add(XmlUtility.CreateChildXElement(BranchConnectionAtPropertyName, operation, operationValue, offset.ToString()))
            offset += 1
            defNode.Add(XmlUtility.CreateChildXElement(DownstreamConnectionPropertyName, operation, operationValue, offset.ToString()))
            offset += 1
            defNode.Add(XmlUtility.CreateChildXElement(DownstreamConnectionAtPropertyName, operation, operationValue, offset.ToString()))
            ' The composition receives the last offset already used, 16 in the example above,
            ' without a further increment.
            compNode = Composition.GetCompositionDefinitionXML(XmlUtility.CreateParentXElement(CompositionPropertyName, operation, operationValue, en_YesNo.Yes.ToString(), True, ""), operation, operationValue, defType, offset)
            defNode.Add(compNode)
        Else

            ' Any other format types each element instead: String for the connection names and
            ' Integer for the "At" positions.
            defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionPropertyName, operation, operationValue, GetType(String)))
            defNode.Add(XmlUtility.CreateChildXElement(UpstreamConnectionAtPropertyName, operation, operationValue, GetType(Integer)))
            defNode.Add(XmlUtility.CreateChildXElement(BranchConnectionPropertyName, operation, operationValue, GetType(String)))
            defNode.Add(XmlUtility.CreateChildXElement(BranchConnectionAtPropertyName, operation, operationValue, GetType(Integer)))
            defNode.Add(XmlUtility.CreateChildXElement(DownstreamConnectionPropertyName, operation, operationValue, GetType(String)))
            defNode.Add(XmlUtility.CreateChildXElement(DownstreamConnectionAtPropertyName, operation, operationValue, GetType(Integer)))

            compNode = XmlUtility.CreateParentXElement(CompositionPropertyName, operation, operationValue, en_YesNo.Yes.ToString())
            defNode.Add(Composition.GetCompositionDefinitionXML(compNode, operation, operationValue, defType))

        End If

        ' The composition section is added in every branch, so every format describes the no-vapor
        ' composition.
        Return defNode
    End Function

    ''' <summary>
    ''' Writes the base data and then, if the definition asks for it, the no-vapor composition.
    ''' Extra args are not forwarded to the base.
    ''' </summary>
    Public Overrides Function GetXMLData(ByVal root As XElement, ByVal defNode As XElement, ByVal defType As String, ParamArray args() As Object) As XElement

        Dim node As XElement = MyBase.GetXMLData(root, defNode, defType)
        ' Only the first composition element of the definition is used.
        Dim compNode As XElement = defNode.Elements(CompositionPropertyName).FirstOrDefault()

        ' A definition without a composition element exports only the base data.
        If compNode Is Nothing Then
            Return node
        End If

        ' When CanExport refuses the composition element, the base node is returned without
        ' composition data.
        If Not CanExport(compNode) Then
            Return node
        End If
        ' The composition writes itself into the node and is passed this separator as its owner.
        node = Me.NoVaporComposition.GetXMLData(node, compNode, defType, Me)


        Return node

    End Function

#End Region

    ''' <summary>
    ''' Reports a violation when separator rating is on and the results show a separation or
    ''' overfill problem, or when any internal choke results exist. Otherwise it defers to the base
    ''' check.
    ''' </summary>
    Public Overrides Function Violation() As Boolean
        If RateSeparator Then
            ' Reading ResObj here throws when the current scenario has no separator data, so
            ' rating must only be enabled once results exist.
            If ResObj.ProbSeparation OrElse ResObj.ProbOverfill Then
                Return True
            End If
        End If
        ' Choke results count as a violation whether or not rating is enabled.
        If InternalChokeResObjs.Count > 0 Then
            Return True
        End If
        Return MyBase.Violation()
    End Function
End Class
