''' <summary>
''' Represents a link between FLARENET and PSV Data found in simulator
''' </summary>
''' <remarks></remarks>
Public Class SimulatorFntPSVMap
    ''' <summary>
    ''' Create a new linkmap instance
    ''' </summary>
    ''' <param name="simPsvKey">PSV key form simulator</param>
    ''' <param name="simPsvName">PSV Name from simulator</param>
    ''' <param name="simPRDid">PRD ID from simulator PSV</param>
    ''' <param name="simSizingKey">PRD Sizing key from simulator PSV</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal simPsvKey As Guid, ByVal simPsvName As String, ByVal simPRDid As Guid, ByVal simSizingKey As Guid)
        Me.SimulatorPSVKey = simPsvKey
        ' Trim throws on a Nothing name, so callers must pass a string.
        Me.SimulatorPSVName = simPsvName.Trim()
        Me.FntPsvName = String.Empty
        ' -32767.0 marks the valve area as not yet set.
        Me.SizingCaseValveArea = -32767.0
        Me.SimulatorPRDSystemID = simPRDid
        Me.SizingCaseKey = simSizingKey
        Me.m_ScenarioMaps = New List(Of SimulatorFntPSVScenarioMap)()
    End Sub

#Region "Simulator properties"

#Region "Properties"

    ''' <summary>
    ''' PSV Key found in the Simulator for PSV
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SimulatorPSVKey() As Guid
        Get
            Return Me.m_SimulatorPSVKey
        End Get
        Set(ByVal value As Guid)
            Me.m_SimulatorPSVKey = value
        End Set
    End Property
    ''' <summary>
    ''' PRD ID value from the Simulator PSV
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SimulatorPRDSystemID() As Guid
        Get
            Return Me.m_SimulatorPRDSystemID
        End Get
        Set(ByVal value As Guid)
            Me.m_SimulatorPRDSystemID = value
        End Set
    End Property

    ''' <summary>
    ''' PSV Name found in Simulator
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SimulatorPSVName() As String
        Get
            Return Me.m_SimulatorPSVName
        End Get
        Set(ByVal value As String)
            Me.m_SimulatorPSVName = value
        End Set
    End Property

#End Region

#End Region

#Region "Fnt properties"

#Region "Properties"

    ''' <summary>
    ''' Target/mapped FntPSV for simulator
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FntPsvName() As String
        Get
            Return Me.m_FntPsvName
        End Get
        Set(ByVal value As String)
            Me.m_FntPsvName = value
        End Set
    End Property

    ''' <summary>
    ''' PRD Sizing Calc fntpsv key
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SizingCaseKey() As Guid
        Get
            Return Me.m_SizingCaseKey
        End Get
        Set(ByVal value As Guid)
            Me.m_SizingCaseKey = value
        End Set
    End Property

    ''' <summary>
    ''' PRD Valve Area from the SizingCase
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SizingCaseValveArea() As Double
        Get
            Return Me.m_SizingCaseValveArea
        End Get
        Set(ByVal value As Double)
            Me.m_SizingCaseValveArea = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Simulator to FLARENET Scenario Mapping.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ScenarioMaps() As List(Of SimulatorFntPSVScenarioMap)
        Get
            Return Me.m_ScenarioMaps
        End Get
    End Property

#End Region

#Region "Integrator"

    ''' <summary>
    ''' Checks if there are valid FntPSV mapping and a 1:1 scenario mapping
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>PSV and Scenario mapping should exist to return True</remarks>
    Public Function HasFntPSVandScenarioMapping() As Boolean
        Dim valid As Boolean = False
        ' valid becomes True if any scenario map links to any scenario currently in the
        ' application. Links to scenarios no longer present do not count. The loops run to the end
        ' without stopping early.
        For Each simScenMap In Me.m_ScenarioMaps
            For Each scen In FlarenetApplication.Instance.GetScenarios()
                If simScenMap.HasFntScenarioMapping(scen.Name) Then
                    valid = True
                End If
            Next
        Next
        ' Both a FLARENET PSV name and at least one live scenario link are required.
        Return IIf(Me.HasFntPSVMapping And valid, True, False)
    End Function

    ''' <summary>
    ''' Checks if there is FntPSV mapping 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>A valid PSV Name is required to return True</remarks>
    Public Function HasFntPSVMapping() As Boolean
        Dim hasStat = False
        If Not String.IsNullOrEmpty(Me.FntPsvName) Then
            hasStat = True
        End If
        Return hasStat
    End Function

    ''' <summary>
    ''' Detects if there are multiple simulator scenarios mapped to one auto-generated scenario
    ''' </summary>
    ''' <param name="autoScenName">AutoGen scaenrio name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasAutoScenarioConflict(autoScenName As String) As Boolean
        Dim bConflict As Boolean = False
        If ScenarioMaps.FindAll(Function(scMap) scMap.HasAutoScenarioMapping(autoScenName)).Count > 1 Then
            bConflict = True
        End If
        Return bConflict
    End Function

    ''' <summary>
    ''' Determines if there is a Scenario Sizing Case
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasSizingCase() As Boolean
        Dim result As Boolean = False
        For Each simScenMap In ScenarioMaps
            If simScenMap.SimulatorSizingCase Then
                result = True
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Get the sizing case scenario
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SizingCase() As SimulatorFntPSVScenarioMap
        ' Returns the first flagged map. If several are flagged, the rest are ignored.
        For Each simScenMap In ScenarioMaps
            If simScenMap.SimulatorSizingCase Then
                Return simScenMap
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Gets the scenario map for the specified simulator scenario
    ''' </summary>
    ''' <param name="simScenName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPSVScenarioMap(ByVal simScenName As String) As SimulatorFntPSVScenarioMap
        If String.IsNullOrEmpty(simScenName) Then
            Return Nothing
        Else
            ' SingleOrDefault throws if two scenario maps share this simulator scenario name, so
            ' names must be unique within one PSV.
            Return Linq.Enumerable.SingleOrDefault(Of SimulatorFntPSVScenarioMap)(Me.m_ScenarioMaps, Function(p) p.SimulatorScenarioName = simScenName)
        End If
    End Function

    ''' <summary>
    ''' Map the simulator scenario to a FLARENET scenario
    ''' </summary>
    ''' <param name="simScenName">Simulator scenario name</param>
    ''' <param name="fntScenName">FLARENET scenario name</param>
    ''' <remarks></remarks>
    Public Sub SetPSVScenarioMap(ByVal simScenName As String, ByVal fntScenName As String)
        Dim thisSimFntScenMap = Me.GetPSVScenarioMap(simScenName)
        If Not thisSimFntScenMap Is Nothing Then
            thisSimFntScenMap.AddFntScenarioName(fntScenName)
        End If
    End Sub
    ''' <summary>
    ''' Get the PSV Scenario map using the unique SimulatorRow Guid value
    ''' </summary>
    ''' <param name="simScenRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetPSVScenarioMapByRow(ByVal simScenRow As Guid) As SimulatorFntPSVScenarioMap
        If IsDBNull(simScenRow) Then
            Return Nothing
        Else
            Return Linq.Enumerable.SingleOrDefault(Of SimulatorFntPSVScenarioMap)(Me.m_ScenarioMaps, Function(p) p.SimulatorScenarioRow = simScenRow)
        End If
    End Function

#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Simulator PSV unique key
    ''' </summary>
    ''' <remarks></remarks>
    Private m_SimulatorPSVKey As Guid
    ''' <summary>
    ''' Simulator PRD Unique id
    ''' </summary>
    ''' <remarks></remarks>
    Private m_SimulatorPRDSystemID As Guid
    ''' <summary>
    ''' Simulator PSV Name
    ''' </summary>
    ''' <remarks></remarks>
    Private m_SimulatorPSVName As String
    ''' <summary>
    ''' FLARENET PSV Name
    ''' </summary>
    ''' <remarks></remarks>
    Private m_FntPsvName As String
    ''' <summary>
    ''' PRD Sizing Calc fntpsv key
    ''' </summary>
    ''' <remarks></remarks>
    Private m_SizingCaseKey As Guid
    ''' <summary>
    ''' PRD Valve Area from the SizingCase
    ''' </summary>
    ''' <remarks></remarks>
    Private m_SizingCaseValveArea As Double

#End Region

#Region "Scenario Settings"
    ''' <summary>
    ''' Collection of scenario mapping from simulator to FLARENET
    ''' </summary>
    ''' <remarks></remarks>
    Private m_ScenarioMaps As List(Of SimulatorFntPSVScenarioMap)
#End Region


End Class
Public Class SimulatorFntPSVScenarioMap

#Region "Constructor"
    ''' <summary>
    ''' Both scenario name lists start empty. Their entries are added only through the Add methods,
    ''' which reject empty names and case-insensitive duplicates.
    ''' </summary>
    Public Sub New(ByVal simScenRow As Guid, ByVal simScenName As String, ByVal simScenType As String, ByVal simScenMassflow As Double, ByVal simScenRelpres As Double, ByVal simScenReltemp As Double, ByVal simSizing As Boolean)
        Me.SimulatorScenarioRow = simScenRow
        Me.SimulatorScenarioName = simScenName
        Me.SimulatorScenarioType = simScenType
        Me.SimulatorMassFlow = simScenMassflow
        Me.SimulatorRelievingPressure = simScenRelpres
        Me.SimulatorRelievingTemperature = simScenReltemp
        Me.SimulatorSizingCase = simSizing
        ' Composition stays Nothing until a stream composition is loaded and assigned.
        Me.Composition = Nothing
        Me.m_FntScenarioNames = New List(Of String)
        Me.m_AutoScenarioNames = New List(Of String)
    End Sub

#End Region

#Region "Simulator Properties"
    Public Property SimulatorScenarioRow() As Guid
        Get
            Return Me.m_SimulatorScenarioRow
        End Get
        Set(ByVal value As Guid)
            Me.m_SimulatorScenarioRow = value
        End Set
    End Property

    Public Property SimulatorScenarioName() As String
        Get
            Return Me.m_SimulatorScenarioName
        End Get
        Set(ByVal value As String)
            Me.m_SimulatorScenarioName = value
        End Set
    End Property
    Public Property SimulatorScenarioType() As String
        Get
            Return Me.m_SimulatorScenarioType
        End Get
        Set(ByVal value As String)
            Me.m_SimulatorScenarioType = value
        End Set
    End Property
    Public Property SimulatorSizingCase() As Boolean
        Get
            Return Me.m_SimulatorSizingCase
        End Get
        Set(ByVal value As Boolean)
            Me.m_SimulatorSizingCase = value
        End Set
    End Property

    Public Property SimulatorMassFlow() As Double
        Get
            Return Me.m_SimulatorMassFlow
        End Get
        Set(ByVal value As Double)
            Me.m_SimulatorMassFlow = value
        End Set
    End Property

    Public Property SimulatorRelievingPressure() As Double
        Get
            Return Me.m_SimulatorRelievingPressure
        End Get
        Set(ByVal value As Double)
            Me.m_SimulatorRelievingPressure = value
        End Set
    End Property

    Public Property SimulatorRelievingTemperature() As Double
        Get
            Return Me.m_SimulatorRelievingTemperature
        End Get
        Set(ByVal value As Double)
            Me.m_SimulatorRelievingTemperature = value
        End Set
    End Property
    ''' <summary>
    ''' Composition from simulator stream
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Composition() As PsvComposition
        Get
            Return m_Composition
        End Get
        Set(ByVal value As PsvComposition)
            m_Composition = value
        End Set
    End Property

#End Region

#Region "Scenario Setting"
    Private m_SimulatorScenarioRow As Guid
    Private m_SimulatorScenarioName As String
    Private m_SimulatorScenarioType As String
    ''' <summary>
    ''' Flag if Simulator Scenario is the sizing case
    ''' </summary>
    ''' <remarks></remarks>
    Private m_SimulatorSizingCase As Boolean
    ''' <summary>
    ''' Simulator relieving Mass flowrate
    ''' </summary>
    ''' <remarks></remarks>
    Private m_SimulatorMassFlow As Double
    ''' <summary>
    ''' Simulator relieving Inlet Pressure
    ''' </summary>
    ''' <remarks></remarks>
    Private m_SimulatorRelievingPressure As Double
    ''' <summary>
    ''' Simulator relieving Inlet Temperature
    ''' </summary>
    ''' <remarks></remarks>
    Private m_SimulatorRelievingTemperature As Double
    ''' <summary>
    ''' Composition from simulator stream
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Composition As PsvComposition
#End Region

#Region "1:1 Fnt Scenario Mapping"

    ''' <summary>
    ''' Add a mapping to the list of fnt scenario mapping collection
    ''' </summary>
    ''' <param name="fntScenName">unique scenario name</param>
    ''' <remarks></remarks>
    Public Sub AddFntScenarioName(ByVal fntScenName As String)
        'no dupliactes
        If Not String.IsNullOrEmpty(fntScenName) AndAlso Not Me.HasFntScenarioMapping(fntScenName) Then
            Me.m_FntScenarioNames.Add(fntScenName)
        End If
    End Sub

    ''' <summary>
    ''' Clears the FLARENET Scenarios mapped to simulator scenario
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearFntScenarioNames()
        Me.m_FntScenarioNames.Clear()
    End Sub

    ''' <summary>
    ''' Checks if there is an existing mapping to a FLARENET scenario
    ''' </summary>
    ''' <param name="fntScenName">FLARENET scenario name mapped to simulator scenario</param>
    Public Function HasFntScenarioMapping(ByVal fntScenName As String) As Boolean
        Dim hasStat As Boolean = False
        ' SingleOrDefault throws when more than one name matches. AddFntScenarioName rejects
        ' case-insensitive duplicates, so at most one can exist. Empty names are never stored, so
        ' Nothing or empty input returns False.
        Dim fntScenMap As String = Linq.Enumerable.SingleOrDefault(Of String)(Me.m_FntScenarioNames, Function(sc) String.Compare(sc, fntScenName, True) = 0)
        If fntScenMap IsNot Nothing Then
            hasStat = True
        End If
        Return hasStat
    End Function

    ''' <summary>
    ''' Removes the mapped FLARENET Scenario
    ''' </summary>
    ''' <param name="fntScenName">FLARENET scenario name mapped to simulator scenario</param>
    ''' <remarks></remarks>
    Public Sub RemoveFntScenarioName(ByVal fntScenName As String)
        If Not String.IsNullOrEmpty(fntScenName) AndAlso Me.HasFntScenarioMapping(fntScenName) Then
            Me.m_FntScenarioNames.Remove(fntScenName)
        End If
    End Sub

    ''' <summary>
    ''' Remove the Autogenerated Scenario
    ''' </summary>
    ''' <param name="fntScenName">Autogenerated scenario name mapped to simulator scenario</param>
    ''' <remarks></remarks>
    Public Sub RemoveAutoScenarioName(ByVal fntScenName As String)
        If Not String.IsNullOrEmpty(fntScenName) AndAlso Me.HasAutoScenarioMapping(fntScenName) Then
            Me.m_AutoScenarioNames.Remove(fntScenName)
        End If
    End Sub
    Private m_FntScenarioNames As List(Of String)



#End Region

#Region "Auto-Generated Fnt Scenario Mapping - Integration"

    ''' <summary>
    ''' Add a mapping to the list of auto generated scenario mapping collection
    ''' </summary>
    ''' <param name="autoScenName">autogenerated scenario name</param>
    ''' <remarks></remarks>
    Public Sub AddAutoScenarioName(ByVal autoScenName As String)
        If Not String.IsNullOrEmpty(autoScenName) Then
            'no duplicates
            If Not Me.HasAutoScenarioMapping(autoScenName) Then
                Me.m_AutoScenarioNames.Add(autoScenName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the auto generated Scenarios mapped to simulator scenario
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearAutoScenarioNames()
        Me.m_AutoScenarioNames.Clear()
    End Sub

    ''' <summary>
    ''' Checks if there is an existing mapping to a auto generated scenario
    ''' </summary>
    ''' <param name="autoScenName">auto generated scenario name mapped to simulator scenario</param>
    Public Function HasAutoScenarioMapping(ByVal autoScenName As String) As Boolean
        Dim hasStat As Boolean = False
        ' Same rule as the FLARENET list: AddAutoScenarioName keeps at most one case-insensitive
        ' match, which keeps SingleOrDefault from throwing.
        Dim fntScenMap As String = Linq.Enumerable.SingleOrDefault(Of String)(m_AutoScenarioNames, Function(sc) String.Compare(sc, autoScenName, True) = 0)
        If fntScenMap IsNot Nothing Then
            hasStat = True
        End If
        Return hasStat
    End Function
    Private m_AutoScenarioNames As List(Of String)
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Gets the simulator Mass flow in text/string value with formatted precision
    ''' </summary>
    ''' <param name="currUnit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSimulatorMassFlowTextValue(currUnit As Common.en_Units) As String
        Dim StrVal As String
        ' -32767.0 marks an unset value and is shown as empty text. Stored values are taken as
        ' Metric and converted to currUnit, using the MassFlow display format from "SourceData".
        If Me.m_SimulatorMassFlow <> -32767.0 Then
            Dim VolVal = UnitConversion.ConvertValueBetweenTwoUnitSets(Me.m_SimulatorMassFlow, Common.en_UnitEnum.MassFlow, Common.en_Units.Metric, currUnit)
            Dim format As String = XmlUtility.GetFormatInfo("SourceData", "MassFlow")
            StrVal = VolVal.ToString(format, System.Globalization.CultureInfo.CurrentCulture)
        Else
            StrVal = String.Empty
        End If
        Return StrVal
    End Function

    ''' <summary>
    ''' Gets the simulator Relieving Pressure in text/string value with formatted precision
    ''' </summary>
    ''' <param name="currUnit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSimulatorRelievingPressureTextValue(currUnit As Common.en_Units) As String
        Dim StrVal As String
        ' Same unset marker and Metric-to-currUnit conversion, using the InletPressure format.
        If Me.m_SimulatorRelievingPressure <> -32767.0 Then
            Dim VolVal = UnitConversion.ConvertValueBetweenTwoUnitSets(Me.m_SimulatorRelievingPressure, Common.en_UnitEnum.Pressure, Common.en_Units.Metric, currUnit)
            Dim format As String = XmlUtility.GetFormatInfo("SourceData", "InletPressure")
            StrVal = VolVal.ToString(format, System.Globalization.CultureInfo.CurrentCulture)
        Else
            StrVal = String.Empty
        End If
        Return StrVal
    End Function

    ''' <summary>
    ''' Gets the simulator Relieving Temperature in text/string value with formatted precision
    ''' </summary>
    ''' <param name="currUnit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSimulatorRelievingTemperatureTextValue(currUnit As Common.en_Units) As String
        Dim StrVal As String
        ' Same unset marker and Metric-to-currUnit conversion, using the InletTemp format.
        If Me.m_SimulatorRelievingTemperature <> -32767.0 Then
            Dim VolVal = UnitConversion.ConvertValueBetweenTwoUnitSets(Me.m_SimulatorRelievingTemperature, Common.en_UnitEnum.Temperature, Common.en_Units.Metric, currUnit)
            Dim format As String = XmlUtility.GetFormatInfo("SourceData", "InletTemp")
            StrVal = VolVal.ToString(format, System.Globalization.CultureInfo.CurrentCulture)
        Else
            StrVal = String.Empty
        End If
        Return StrVal
    End Function
#End Region
End Class
''' <summary>
''' Represents Simulator PSV Composition data
''' </summary>
''' <remarks></remarks>
Public Class PsvComposition
    ''' <summary>
    ''' Fractions are keyed by trimmed, lowercased component name.
    ''' </summary>
    Public Sub New()
        Me.m_Fracs = New Dictionary(Of String, Double)
    End Sub

    ''' <summary>
    ''' Import the simulator stream into PSV Composition DB
    ''' </summary>
    ''' <param name="refStrm">Hysys stream object</param>
    ''' <param name="refPsvName">simulator PSV Name</param>
    ''' <param name="molefractions">array of mole fraction values</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadHysysReferenceStream(ByVal refStrm As Object, ByVal refPsvName As String, ByVal molefractions() As Double) As Boolean
        Dim frompkg = New List(Of String)
        Dim WS As Object
        Try
            ' refStrm is late-bound. A missing member throws, and the outer Catch reports it as
            ' False.
            Me.m_RefStreamName = refStrm.Name
            Me.m_RefPsvName = refPsvName
            Me.m_SourceType = "HYSTRM"
            ' Arrays are passed by reference, so NaN and infinite entries are zeroed in the
            ' caller's array too.
            For i = 0 To molefractions.Length - 1
                If (Double.IsNaN(molefractions(i)) Or Double.IsInfinity(molefractions(i))) Then
                    molefractions(i) = 0
                End If
            Next
            Me.m_FPkgName = refStrm.FluidPackage.Name
            ' Component names are kept in first-seen order without repeats, so position j lines up
            ' with molefractions(j).
            For Each WS In refStrm.FluidPackage.Components
                'We need comp names in order
                If Not frompkg.Any(Function(str) str.Equals(WS.Name)) Then frompkg.Add(WS.Name)
            Next WS
            m_NComp = frompkg.Count
            'Transfer the data
            If frompkg.Count <> molefractions.Count Then
                ' On a count mismatch m_Fracs stays unfilled, but the stream, PSV and fluid
                ' package names have already been recorded.
                Return False
            Else
                For j As Integer = 0 To frompkg.Count - 1
                    ' Keys are trimmed and lowercased to match the lookup in GetFraction. A key
                    ' that is already present, including one from an earlier load into this
                    ' instance, makes Add throw, and the load returns False.
                    m_Fracs.Add(frompkg(j).Trim.ToLower, molefractions(j))
                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function LoadAspenReferenceStream(ByVal refStrmNode As Object, ByVal refPsvName As String, ByVal compMap As Dictionary(Of String, String), ByVal molefractions() As Double) As Boolean
        Dim compFracs As Object
        Dim aCMList As List(Of String) = New List(Of String)()

        Try
            m_RefStreamName = refStrmNode.Name
            m_RefPsvName = refPsvName
            m_SourceType = "APSTRM"

            For si As Integer = 0 To molefractions.Length - 1
                If Double.IsNaN(molefractions(si)) Or Double.IsInfinity(molefractions(si)) Then
                    molefractions(si) = 0
                End If
            Next

            Try
                compFracs = refStrmNode.Elements("Output").Elements("MOLEFLOW").Elements("MIXED").Elements()
                m_NComp = compFracs.Count
                For i As Integer = 0 To m_NComp - 1
                    Dim compName As String = compFracs.Item(i).Name
                    Dim newName As String = String.Empty
                    ' The Dictionary indexer throws for a component name that is not a key in
                    ' compMap, so an unmapped stream component sends control to the fallback Catch
                    ' below. The Else branch runs only when a name is present but mapped to
                    ' Nothing.
                    If compMap(compName) IsNot Nothing Then
                        newName = compMap(compName)
                    Else
                        newName = compName
                    End If

                    ' Names are deduplicated after mapping, so two stream components mapped to the
                    ' same name count once in the check against molefractions.
                    If Not aCMList.Any(Function(str) str.Equals(newName)) Then aCMList.Add(newName)
                Next i
            Catch ex As Exception
                ' The fallback takes the mapped names in the dictionary's enumeration order, in place
                ' of any names the loop above added. Their count must still equal the length of
                ' molefractions for the load to succeed.
                aCMList.Clear()
                For Each compName As String In compMap.Keys
                    aCMList.Add(compMap(compName))
                Next
            End Try

            If aCMList.Count <> molefractions.Count Then
                Return False
            Else
                For j = 0 To aCMList.Count - 1
                    m_Fracs.Add(aCMList(j).Trim.ToLower, molefractions(j))
                Next
            End If

            compFracs = Nothing
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' The node reference is released on every exit path, including the early returns.
            compFracs = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Get the mole fraction values from hysys stream object
    ''' </summary>
    ''' <param name="refStrm"></param>
    ''' <param name="molefractions"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TryGetMoleFractionFromHysysStrm(ByVal refStrm As Object, ByRef molefractions As Double()) As Boolean
        ' When the fluid package has no components, molefractions is left unchanged. The function
        ' always returns True.
        If (refStrm.FluidPackage.Components.Count > 0) Then
            molefractions = refStrm.ComponentMolarFractionValue
        End If
        Return True
    End Function

    ''' <summary>
    ''' Get the mole fraction values from aspenplus stream
    ''' </summary>
    ''' <param name="refStrmNode"></param>
    ''' <param name="molefractions"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TryGetMoleFractionFromAplusStrm(ByVal refStrmNode As Object, ByRef molefractions As Double()) As Boolean
        Dim outNode = refStrmNode.Elements("Output")
        If outNode Is Nothing Then
            Return False
        End If

        Dim moleFlowNode = outNode.Elements("MOLEFLMX")
        If moleFlowNode Is Nothing Then
            Return False
        End If

        Dim mixedNode = moleFlowNode.Elements("MIXED")
        If mixedNode Is Nothing Then
            Return False
        End If

        Dim totalFlow As Double = mixedNode.ValueForUnit(enFormItemPropertyType.Rate, Common.en_Units.Metric)
        ' A non-positive total flow returns False, which also keeps the division below from
        ' running with a zero divisor.
        If totalFlow <= 0.0 Then
            Return False
        End If

        Dim comps = outNode.Elements("MOLEFLOW").Elements("MIXED").Elements()
        Dim totCompFrac As Integer = comps.Count
        ' With no component elements the caller's array is left as it was, but True is still
        ' returned.
        If totCompFrac > 0 Then
            ' molefractions is ByRef, so ReDim replaces the caller's array rather than resizing a
            ' copy.
            ReDim molefractions(totCompFrac - 1)

            For i As Integer = 0 To totCompFrac - 1
                molefractions(i) = comps.Item(i).ValueForUnit(enFormItemPropertyType.Rate, Common.en_Units.Metric) / totalFlow
            Next i
        End If

        Return True
    End Function


    ''' <summary>
    ''' Transfer data to SourceData composition
    ''' </summary>
    ''' <param name="srcd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TransferComposition(ByRef srcd As SourceData) As Boolean
        If srcd IsNot Nothing Then
            srcd.Composition.Clear()
            ' The basis is set before the values are written, so they are taken as mole fractions.
            srcd.Composition.Basis.Value = Common.en_Basis.MoleFractions
            Dim comps As List(Of Component) = FlarenetApplication.Instance.GetComponents()
            ' Slot i of the source composition is paired with the i-th application component, so
            ' both must be in the same order and the component list at least as long. Components
            ' absent from this composition get 0.
            For i = 0 To srcd.Composition.FractionArray.Length - 1
                srcd.Composition(i) = 0.0 'clear the array values
                srcd.Composition(i) = Me.GetFraction(comps.Item(i).Name)
            Next
        End If
        ' Always returns True, and a Nothing srcd is skipped without notice.
        Return True
    End Function

    ''' <summary>
    ''' Load fire fraction data to comp name in same sequence, make sure the Array dimension is the same
    ''' </summary>
    ''' <param name="fracs"></param>
    ''' <remarks></remarks>
    Public Sub LoadFireComposition(ByVal fracs As Double())
        ' Fractions are written back by position in key order. fracs must list values in the
        ' component order used at load time and hold at least m_Fracs.Count entries, or indexing
        ' throws.
        If m_NComp = m_Fracs.Count Then
            For i As Integer = 0 To m_Fracs.Count - 1
                Dim comp As String = m_Fracs.Keys(i)
                m_Fracs(comp) = fracs(i)
            Next i
        Else
            Throw New IO.InvalidDataException("Number of components in the simulator stream does not match the number of fractions in PSV Database")
        End If
    End Sub

    ''' <summary>
    ''' Get fraction by component name
    ''' </summary>
    ''' <param name="compName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFraction(ByVal compName As String)
        ' Lookup uses the same trimmed, lowercased form as the stored keys, so case and
        ' surrounding spaces in compName do not matter.
        If m_Fracs.ContainsKey(compName.Trim.ToLower) Then
            Return m_Fracs(compName.Trim.ToLower)
        Else
            Return 0
        End If
    End Function

    Private m_RefStreamName As String
    Private m_RefPsvName As String
    Private m_SourceType As String
    Private m_FPkgName As String
    Private m_NComp As Int32
    Private m_Fracs As Dictionary(Of String, Double)
End Class
''' <summary>
''' Pairs a FLARENET scenario name with a rule and criterion text, stored exactly as given.
''' </summary>
Public Class ScenarioMappingRule
    Implements IScenarioMappingRule

    Private _FntScenario As String
    Public Property FntScenario As String Implements IScenarioMappingRule.FntScenario
        Get
            Return _FntScenario
        End Get
        Set(value As String)
            _FntScenario = value
        End Set
    End Property

    Private _rule As String
    Public Property Rule As String Implements IScenarioMappingRule.Rule
        Get
            Return _rule
        End Get
        Set(value As String)
            _rule = value
        End Set
    End Property

    Private _criterion As String
    Public Property Criterion As String Implements IScenarioMappingRule.Criterion
        Get
            Return _criterion
        End Get
        Set(value As String)
            _criterion = value
        End Set
    End Property

    Public Sub New(ByVal scenario As String, ByVal rule As String, ByVal criterion As String)
        Me.FntScenario() = scenario
        Me.Rule() = rule
        Me.Criterion() = criterion
    End Sub
End Class
