' Holds the calculated results for one pipe segment in one scenario. Each quantity is a sim var
' created in InitializeSimVars and reset to -32767, which the code treats as "no value". Per-end
' quantities sit in upstream/downstream field pairs and are read through indexers where 0 is
' upstream and 1 is downstream. Rated or non-rated, and total or static, variants are chosen at
' read time from the application preferences. AnalyseResults and AnalyseResultsForDesign compare
' the values with scenario and solver limits to set the Prob flags and post warnings. Custom
' serialization, CopyFrom and XML export move the data, including a lazily built 2-by-5 grid of
' Phase objects.
Option Explicit On

Imports System.Xml
Imports System.Xml.Linq
Imports System.Runtime.Serialization
Imports System.Globalization
Imports AspenTech.CompositeDoc
Imports FnetResources

Imports DefNodeType = AspenTech.CompositeDoc.Utils.DXMLDef.DefNodeType
Imports DefType = AspenTech.CompositeDoc.Utils.DXMLDef.DefType

''' <summary>
''' Results are serializable through the GetObjectData override and the protected deserializing
''' constructor below, on top of whatever BaseObject stores. Every DoubleSimVar field is created by
''' InitializeSimVars, so code here can dereference the fields without null checks once construction
''' has finished.
''' </summary>
<Serializable()> Public Class Result : Inherits BaseObject
	''' <summary>
	''' Shared by every Result instance and filled only once, by PropertyDisplayNameDictionaryOne.
	''' The declaration creates the dictionary empty, so the first call to that function runs the
	''' fill branch.
	''' </summary>
	Private Shared m_PropertyDisplayNameDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)

	''''''''Custom serialization and deserialization function'''''''''''''''
	Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As StreamingContext)
		' The base class writes its own entries first. Only the two names and, conditionally, the
		' phase grid are added here; the sim vars are not written by this method.
		MyBase.GetObjectData(info, context)
		info.AddValue("ScenarioName", m_ScenarioName, GetType(String))
		info.AddValue("SegmentName", m_SegmentName, GetType(String))
		' The Phases entry is written only while the current case's ViewPhaseProperties preference
		' is on. A result saved with the preference off has no such entry, and the constructor
		' below has to tolerate that.
		If VB6IntToBool(FlarenetApplication.Instance.CurrentCase.Preferences.ViewPhaseProperties) Then info.AddValue("Phases", m_Phase, GetType(List(Of List(Of Phase))))
	End Sub

	''' <summary>
	''' Deserialization constructor that pairs with GetObjectData. It reads the entries back under
	''' the same key names, so renaming a key in one method without the other breaks loading of
	''' existing data.
	''' </summary>
	Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As StreamingContext)
		MyBase.New(info, context)

		'Get ScenarioName 
		m_ScenarioName = info.GetValue("ScenarioName", GetType(System.String))
		'Get SegmentName 
		m_SegmentName = info.GetValue("SegmentName", GetType(System.String))
		' GetValue throws SerializationException when the Phases entry is missing, which happens
		' whenever the result was saved with phase viewing off. The empty Catch leaves m_Phase as
		' Nothing, and PopulatePhase rebuilds an empty grid on the next Phase access.
		Try
			'Phases
			m_Phase = info.GetValue("Phases", GetType(List(Of List(Of Phase))))
		Catch ex As System.Runtime.Serialization.SerializationException
		End Try 'End get Phases 
	End Sub
	''''''''''''End custom serialization and deserialization function'''''''''''

	Public Sub RemovePhase()
		' Drops the whole phase grid. Any later read or write through Phase calls PopulatePhase,
		' which creates fresh slots holding Nothing, so removed phase data cannot come back.
		m_Phase = Nothing
	End Sub
	''' <summary>
	''' Sets both names and then resets every result value. ClearResults writes through the sim var
	''' fields, so they must already have been created by InitializeSimVars before it runs.
	''' </summary>
	Public Sub New(ByVal strScenarioName As String, ByVal strSegmentName As String)
		ScenarioName = strScenarioName
		SegmentName = strSegmentName
		ClearResults()
	End Sub

	''' <summary>
	''' Creates every sim var with its storage name, default value and unit category. The base
	''' version runs first. Each name string is the key under which the value is stored, so renaming
	''' one changes the stored data without changing the property that exposes it.
	''' </summary>
	Protected Overrides Sub InitializeSimVars()
		MyBase.InitializeSimVars()

		m_PresAllow = CreateSimVar(Of Double)("PresAllow", -32767.0, Common.en_UnitEnum.Pressure)
		' The same FlagPackage flags are used for nearly every result. The last FlagPackage string
		' is empty for single values and is shared by each upstream/downstream pair, for example
		' "TestFlow" on both TestFlow fields.
		m_MolWt = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "MolWt", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_MolarFlow = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "MolarFlow", -32767.0, Common.en_UnitEnum.MolarFlow)
		m_MassFlow = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "MassFlow", -32767.0, Common.en_UnitEnum.MassFlow)
		m_UpstreamTestFlow = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "TestFlow"), "UpstreamTestFlow", -32767.0, Common.en_UnitEnum.MassFlow)
		m_DownstreamTestFlow = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "TestFlow"), "DownstreamTestFlow", -32767.0, Common.en_UnitEnum.MassFlow)
		m_dp_F = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "dp_F", -32767.0, Common.en_UnitEnum.DeltaPressure)
		m_dp_A = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "dp_A", -32767.0, Common.en_UnitEnum.DeltaPressure)
		m_dp_E = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "dp_E", -32767.0, Common.en_UnitEnum.DeltaPressure)
		m_Noise = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "Noise", -32767.0, Common.en_UnitEnum.Noise)
		m_HtcInternal = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "HtcInternal", -32767.0, Common.en_UnitEnum.HTC)
		m_HtcConvExternal = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "HtcConvExternal", -32767.0, Common.en_UnitEnum.HTC)
		m_HtcOverall = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "HtcOverall", -32767.0, Common.en_UnitEnum.HTC)
		m_UpstreamVelocityNonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Velocity"), "UpstreamVelocityNonRated", -32767.0, Common.en_UnitEnum.Velocity)
		m_DownstreamVelocityNonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Velocity"), "DownstreamVelocityNonRated", -32767.0, Common.en_UnitEnum.Velocity)
		m_UpstreamVelocityRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Velocity"), "UpstreamVelocityRated", -32767.0, Common.en_UnitEnum.Velocity)
		m_DownstreamVelocityRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Velocity"), "DownstreamVelocityRated", -32767.0, Common.en_UnitEnum.Velocity)
		m_UpstreamSonicVelocity = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "SonicVelocity"), "UpstreamSonicVelocity", -32767.0, Common.en_UnitEnum.Velocity)
		m_DownstreamSonicVelocity = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "SonicVelocity"), "DownstreamSonicVelocity", -32767.0, Common.en_UnitEnum.Velocity)
		m_UpstreamPresTotalNonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "PresTotal"), "UpstreamPresTotalNonRated", -32767.0, Common.en_UnitEnum.Pressure)
		m_DownstreamPresTotalNonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "PresTotal"), "DownstreamPresTotalNonRated", -32767.0, Common.en_UnitEnum.Pressure)
		m_UpstreamPresTotalRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "PresTotal"), "UpstreamPresTotalRated", -32767.0, Common.en_UnitEnum.Pressure)
		m_DownstreamPresTotalRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "PresTotal"), "DownstreamPresTotalRated", -32767.0, Common.en_UnitEnum.Pressure)
		m_UpstreamTemperature = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Temperature"), "UpstreamTemperature", -32767.0, Common.en_UnitEnum.Temperature)
		m_DownstreamTemperature = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Temperature"), "DownstreamTemperature", -32767.0, Common.en_UnitEnum.Temperature)
		m_UpstreamEnthalpy = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Enthalpy"), "UpstreamEnthalpy", -32767.0, Common.en_UnitEnum.MoleEnthalpy)
		m_DownstreamEnthalpy = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Enthalpy"), "DownstreamEnthalpy", -32767.0, Common.en_UnitEnum.MoleEnthalpy)
		m_UpstreamDensity = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Density"), "UpstreamDensity", -32767.0, Common.en_UnitEnum.Density)
		m_DownstreamDensity = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Density"), "DownstreamDensity", -32767.0, Common.en_UnitEnum.Density)
		' Flow regime is held as text rather than a number, so its default is an empty string and
		' not -32767. ClearResults then replaces it with the name of en_FlowRegime.Unknown.
		m_UpstreamFlowRegime = CreateSimVar(Of String)(New Core.FlagPackage(True, True, True, True, False, "FlowRegime"), "UpstreamFlowRegime", String.Empty)
		m_DownstreamFlowRegime = CreateSimVar(Of String)(New Core.FlagPackage(True, True, True, True, False, "FlowRegime"), "DownstreamFlowRegime", String.Empty)
		' CanCalc uses the short overload without a FlagPackage or unit and starts as False.
		m_CanCalc = CreateSimVar(Of Boolean)("CanCalc", False)
		m_Duty = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "Duty", -32767.0, Common.en_UnitEnum.Enthalpy)
		m_FrictionFactor = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "FrictionFactor", -32767.0)
		m_Dp_Fittings = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "Dp_Fittings", -32767.0, Common.en_UnitEnum.DeltaPressure)
		m_RatedFlow = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "RatedFlow", -32767.0, Common.en_UnitEnum.MassFlow)
		m_ReynoldsNonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Reynolds"), "ReynoldsNonRated", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_ReynoldsRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Reynolds"), "ReynoldsRated", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_SourcePresStatic = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "SourcePres", -32767.0, Common.en_UnitEnum.Pressure)
		m_SourcePresTotalRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "SourcePres"), "SourcePresTotalRated", -32767.0, Common.en_UnitEnum.Pressure)
		m_SourcePresTotalNonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "SourcePres"), "SourcePresTotalNonRated", -32767.0, Common.en_UnitEnum.Pressure)
		m_Equivlength = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "Equivlength", -32767.0, Common.en_UnitEnum.Length)
		m_UpstreamEnergy = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Energy"), "UpstreamEnergy", -32767.0, Common.en_UnitEnum.Energy)
		m_DownstreamEnergy = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "Energy"), "DownstreamEnergy", -32767.0, Common.en_UnitEnum.Energy)
		m_UpstreamMachNoNonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "MachNo"), "UpstreamMachNoNonRated", -32767.0)
		m_DownstreamMachNoNonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "MachNo"), "DownstreamMachNoNonRated", -32767.0)
		m_UpstreamMachNoRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "MachNo"), "UpstreamMachNoRated", -32767.0)
		m_DownstreamMachNoRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "MachNo"), "DownstreamMachNoRated", -32767.0)
		m_UpstreamPresProp = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "PresProp"), "UpstreamPresProp", -32767.0, Common.en_UnitEnum.Pressure)
		m_DownstreamPresProp = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "PresProp"), "DownstreamPresProp", -32767.0, Common.en_UnitEnum.Pressure)
		m_UpstreamRhoV2NonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "RhoV2"), "UpstreamRhoV2NonRated", -32767.0, Common.en_UnitEnum.RVS)
		m_DownstreamRhoV2NonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "RhoV2"), "DownstreamRhoV2NonRated", -32767.0, Common.en_UnitEnum.RVS)
		m_UpstreamRhoV2Rated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "RhoV2"), "UpstreamRhoV2Rated", -32767.0, Common.en_UnitEnum.RVS)
		m_DownstreamRhoV2Rated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "RhoV2"), "DownstreamRhoV2Rated", -32767.0, Common.en_UnitEnum.RVS)
		m_UpstreamVapourFraction = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "VapourFraction"), "UpstreamVapourFraction", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_DownstreamVapourFraction = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "VapourFraction"), "DownstreamVapourFraction", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_UpstreamSPL = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "SoundPowerLevel"), "UpstreamSPL", -32767.0, Common.en_UnitEnum.Noise)
		m_DownstreamSPL = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "SoundPowerLevel"), "DownstreamSPL", -32767.0, Common.en_UnitEnum.Noise)
		m_UpstreamProbChoked = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, "ProbChoked"), "UpstreamProbChoked", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_DownstreamProbChoked = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, "ProbChoked"), "DownstreamProbChoked", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_UpstreamProbMachNo = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, "ProbMachNo"), "UpstreamProbMachNo", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_DownstreamProbMachNo = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, "ProbMachNo"), "DownstreamProbMachNo", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_ProbNoise = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, ""), "ProbNoise", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_ProbSourcePres = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, ""), "ProbSourcePres", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_ProbSource = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, ""), "ProbSource", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_UpstreamProbRhoV2 = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, "ProbRhoV2"), "UpstreamProbRhoV2", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_DownstreamProbRhoV2 = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, "ProbRhoV2"), "DownstreamProbRhoV2", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_ProbSlugs = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, ""), "ProbSlugs", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_UpstreamProbTemp = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, "ProbTemp"), "UpstreamProbTemp", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_DownstreamProbTemp = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, "ProbTemp"), "DownstreamProbTemp", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_UpstreamProbVelLiq = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, "ProbVelLiq"), "UpstreamProbVelLiq", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_DownstreamProbVelLiq = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, "ProbVelLiq"), "DownstreamProbVelLiq", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_UpstreamProbVelVap = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, "ProbVelVap"), "UpstreamProbVelVap", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_DownstreamProbVelVap = CreateSimVar(Of Boolean)(New Core.FlagPackage(True, True, True, True, False, "ProbVelVap"), "DownstreamProbVelVap", -32767.0, Common.en_UnitEnum.NotSpecified)
		' ProbAIV holds a screening outcome enum instead of a Boolean. AnalyseResults resets it to
		' ScreeningOk before any AIV screening runs.
		m_ProbAIV = CreateSimVar(Of Common.en_ScreeningResult)(New Core.FlagPackage(True, True, True, True, False, ""), "ProbAIV", -32767.0, Common.en_UnitEnum.NotSpecified)
		m_PresBody = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "PresBody", -32767.0, Common.en_UnitEnum.Pressure)
		m_DenBody = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "DenBody", -32767.0, Common.en_UnitEnum.Density)
		m_VelBody = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "VelBody", -32767.0, Common.en_UnitEnum.Velocity)
		m_Estimate = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "Estimate", -32767.0, Common.en_UnitEnum.MolarFlow)
		' CannotTear is an integer sim var whose default is 0 rather than the -32767 used by the
		' Double results.
		m_CannotTear = CreateSimVar(Of Integer)(New Core.FlagPackage(True, True, True, True, False, ""), "CannotTear", 0)
		m_WallTemperature = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "WallTemperature", -32767.0, Common.en_UnitEnum.Temperature)
		m_MaxStep = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "MaxStep", -32767.0, Common.en_UnitEnum.MolarFlow)
		m_MaxFlow = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "MaxFlow", -32767.0, Common.en_UnitEnum.MolarFlow)
		m_MinFlow = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "MinFlow", -32767.0, Common.en_UnitEnum.MolarFlow)
		m_HtcRadExt = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "HtcRadExt", -32767.0, Common.en_UnitEnum.HTC)
		m_ExtTemperature = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, ""), "ExtTemperature", -32767.0, Common.en_UnitEnum.Temperature)
		m_UpstreamVelLiqNonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "VelLiqNonRated"), "UpstreamVelLiqNonRated", -32767.0, Common.en_UnitEnum.Velocity)
		m_DownstreamVelLiqNonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "VelLiqNonRated"), "DownstreamVelLiqNonRated", -32767.0, Common.en_UnitEnum.Velocity)
		m_UpstreamVelLiqRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "VelLiq"), "UpstreamVelLiqRated", -32767.0, Common.en_UnitEnum.Velocity)
		m_DownstreamVelLiqRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "VelLiq"), "DownstreamVelLiqRated", -32767.0, Common.en_UnitEnum.Velocity)
		m_UpstreamVelVapNonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "VelVap"), "UpstreamVelVapNonRated", -32767.0, Common.en_UnitEnum.Velocity)
		m_DownstreamVelVapNonRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "VelVap"), "DownstreamVelVapNonRated", -32767.0, Common.en_UnitEnum.Velocity)
		m_UpstreamVelVapRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "VelVap"), "UpstreamVelVapRated", -32767.0, Common.en_UnitEnum.Velocity)
		m_DownstreamVelVapRated = CreateSimVar(Of Double)(New Core.FlagPackage(True, True, True, True, False, "VelVap"), "DownstreamVelVapRated", -32767.0, Common.en_UnitEnum.Velocity)

	End Sub

#Region "Properties that should NEVER have null values - initialised at startup"
	''' <summary>
	''' The allowable pressure is compared with SourcePresStatic in AnalyseResults to set
	''' ProbSourcePres. ClearResults and CopyFrom leave this value untouched.
	''' </summary>
	Public ReadOnly Property PresAllow() As DoubleSimVar
		Get
			Return m_PresAllow
		End Get
	End Property
	Private m_PresAllow As DoubleSimVar

	''' <summary>
	''' The scenario name is inserted into most warning texts as ScenarioName.Trim, so a Nothing
	''' name would raise a NullReferenceException inside AnalyseResults as soon as a message is
	''' built.
	''' </summary>
	Public Property ScenarioName() As String
		Get
			Return m_ScenarioName
		End Get
		Set(ByVal value As String)
			m_ScenarioName = value
		End Set
	End Property
	Private m_ScenarioName As String


	''' <summary>
	''' Name Of the Segment a property value is stored for
	''' </summary>
	''' <remarks>Obviously this will change For all the results we are going To store.</remarks>
	Public Property SegmentName() As String
		Get
			Return m_SegmentName
		End Get
		Set(ByVal value As String)
			m_SegmentName = value
		End Set
	End Property
	Private m_SegmentName As String

	Public ReadOnly Property MolWt() As DoubleSimVar
		Get
			Return m_MolWt
		End Get
	End Property
	Private m_MolWt As DoubleSimVar

	Public ReadOnly Property MolarFlow() As DoubleSimVar
		Get
			Return m_MolarFlow
		End Get
	End Property
	Private m_MolarFlow As DoubleSimVar


	Public ReadOnly Property MassFlow() As DoubleSimVar
		Get
			Return m_MassFlow
		End Get
	End Property
	Private m_MassFlow As DoubleSimVar


	''' <summary>
	''' As the Default property, TestFlow is what a plain index on a Result instance resolves to in
	''' VB, so someResult(0) returns the upstream test flow sim var.
	''' </summary>
	<System.Runtime.CompilerServices.IndexerName("TestFlow"), OneDimensionArrayWithTwoAttribute()>
	Default Public ReadOnly Property TestFlow(index As Integer) As DoubleSimVar
		Get
			' Every two-ended indexer in this class follows this pattern: 0 maps to the upstream
			' field, 1 to the downstream field, and any other index throws
			' ArgumentOutOfRangeException.
			Select Case index
				Case 0
					Return m_UpstreamTestFlow
				Case 1
					Return m_DownstreamTestFlow
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamTestFlow As DoubleSimVar
	Private m_DownstreamTestFlow As DoubleSimVar

	Public ReadOnly Property dp_F() As DoubleSimVar
		Get
			Return m_dp_F
		End Get
	End Property
	Private m_dp_F As DoubleSimVar
	Public ReadOnly Property dp_A() As DoubleSimVar
		Get
			Return m_dp_A
		End Get
	End Property
	Private m_dp_A As DoubleSimVar
	Public ReadOnly Property dp_E() As DoubleSimVar
		Get
			Return m_dp_E
		End Get
	End Property
	Private m_dp_E As DoubleSimVar

	''' <summary>
	''' Static pressure drop across the segment, taken as upstream minus downstream PresProp and
	''' signed by the flow direction. It returns -32767 when either end pressure is unset.
	''' </summary>
	Public ReadOnly Property dP() As Double
		Get
			Dim res As Double = -32767
			' And is not short-circuiting, so both end values are read even when the first one is
			' unset. Mass flow is not checked here, unlike in PresDrop and TotalPresDrop.
			If PresProp(0).Value <> -32767 And PresProp(1).Value <> -32767 Then
				' Abs(MassFlow)/MassFlow is +1 or -1. For example, pressures of 500 and 450 with a
				' mass flow of -10 give 50 * 10 / -10 = -50. With zero mass flow the factor is
				' 0/0, which gives NaN in Double arithmetic.
				res = (PresProp(0).Value - PresProp(1).Value) * Math.Abs(MassFlow.Value) / MassFlow.Value
			End If
			Return res
		End Get
	End Property


	Public ReadOnly Property Noise() As DoubleSimVar
		Get
			Return m_Noise
		End Get
	End Property
	Private m_Noise As DoubleSimVar

	Public ReadOnly Property HtcInternal() As DoubleSimVar
		Get
			Return m_HtcInternal
		End Get
	End Property
	Private m_HtcInternal As DoubleSimVar

	Public ReadOnly Property HtcConvExternal() As DoubleSimVar
		Get
			Return m_HtcConvExternal
		End Get
	End Property
	Private m_HtcConvExternal As DoubleSimVar

	''' <summary>
	''' Unlike most results, HtcOverall has a setter, so callers can replace the whole sim var
	''' object and not just its value.
	''' </summary>
	Public Property HtcOverall() As DoubleSimVar
		Get
			Return m_HtcOverall
		End Get
		Set(value As DoubleSimVar)
			m_HtcOverall = value
		End Set
	End Property
	Private m_HtcOverall As DoubleSimVar

	''' <summary>
	''' Velocities calculated without the rated flow. Velocity picks between this indexer and
	''' VelocityRated.
	''' </summary>
	<System.Runtime.CompilerServices.IndexerName("VelocityNonRated"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property VelocityNonRated(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamVelocityNonRated
				Case 1
					Return m_DownstreamVelocityNonRated
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamVelocityNonRated As DoubleSimVar
	Private m_DownstreamVelocityNonRated As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("VelocityRated"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property VelocityRated(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamVelocityRated
				Case 1
					Return m_DownstreamVelocityRated
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamVelocityRated As DoubleSimVar
	Private m_DownstreamVelocityRated As DoubleSimVar

	''' <summary>
	''' Returns the rated or the non-rated velocity sim var, depending on the ShowRatedProperties
	''' preference at the time of the call. The same result object can therefore show different
	''' values after the preference changes, and AnalyseResults uses whichever variant is selected
	''' at that moment.
	''' </summary>
	<System.Runtime.CompilerServices.IndexerName("Velocity"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property Velocity(ByVal index As Integer) As DoubleSimVar
		Get
			If FlarenetApplication.Instance.GetPreferences.ShowRatedProperties = Common.en_PrefDefinition.Yes Then
				Return VelocityRated(index)
			Else
				Return VelocityNonRated(index)
			End If
		End Get
	End Property

	<System.Runtime.CompilerServices.IndexerName("SonicVelocity"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property SonicVelocity(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamSonicVelocity
				Case 1
					Return m_DownstreamSonicVelocity
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamSonicVelocity As DoubleSimVar
	Private m_DownstreamSonicVelocity As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("PresTotalNonRated"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property PresTotalNonRated(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamPresTotalNonRated
				Case 1
					Return m_DownstreamPresTotalNonRated
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamPresTotalNonRated As DoubleSimVar
	Private m_DownstreamPresTotalNonRated As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("PresTotalRated"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property PresTotalRated(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamPresTotalRated
				Case 1
					Return m_DownstreamPresTotalRated
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamPresTotalRated As DoubleSimVar
	Private m_DownstreamPresTotalRated As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("PresTotal"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property PresTotal(ByVal index As Integer) As DoubleSimVar
		Get
			If FlarenetApplication.Instance.GetPreferences.ShowRatedProperties = Common.en_PrefDefinition.Yes Then
				Return PresTotalRated(index)
			Else
				Return PresTotalNonRated(index)
			End If
		End Get
	End Property

	''' <summary>
	''' Static pressure is the PresProp sim var itself. There is no separate static field, so values
	''' written through either name are the same data.
	''' </summary>
	<System.Runtime.CompilerServices.IndexerName("PresStatic"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property PresStatic(ByVal index As Integer) As DoubleSimVar
		Get
			Return PresProp(index)
		End Get
	End Property

	<System.Runtime.CompilerServices.IndexerName("Temperature"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property Temperature(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamTemperature
				Case 1
					Return m_DownstreamTemperature
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamTemperature As DoubleSimVar
	Private m_DownstreamTemperature As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("Enthalpy"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property Enthalpy(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamEnthalpy
				Case 1
					Return m_DownstreamEnthalpy
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamEnthalpy As DoubleSimVar
	Private m_DownstreamEnthalpy As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("Density"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property Density(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamDensity
				Case 1
					Return m_DownstreamDensity
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamDensity As DoubleSimVar
	Private m_DownstreamDensity As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("FlowRegime"), OneDimensionArrayWithTwoAttribute()>
	Public Property FlowRegime(ByVal index As Integer) As String
		Get
			Select Case index
				Case 0
					Return m_UpstreamFlowRegime.Value
				Case 1
					Return m_DownstreamFlowRegime.Value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
		Set(ByVal value As String)
			' Text that parses as an en_FlowRegime name is rewritten to the enum's canonical
			' string before it is stored. Text that does not parse, such as the empty default, is
			' stored exactly as given.
			Dim tempEnum As Common.en_FlowRegime
			If ConvertStringToEnum(Of Common.en_FlowRegime)(value, tempEnum) Then
				value = EnumToString(tempEnum)
			End If
			Select Case index
				Case 0
					m_UpstreamFlowRegime.Value = value
				Case 1
					m_DownstreamFlowRegime.Value = value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Set
	End Property
	Private m_UpstreamFlowRegime As StringSimVar
	Private m_DownstreamFlowRegime As StringSimVar

	''' <summary>
	''' Exposed as a plain Boolean, so callers read and write the sim var's value without getting
	''' the sim var object.
	''' </summary>
	Public Property CanCalc() As Boolean
		Get
			Return m_CanCalc.Value
		End Get
		Set(ByVal value As Boolean)
			m_CanCalc.Value = value
		End Set
	End Property
	Private m_CanCalc As BooleanSimVar

	Public ReadOnly Property Duty() As DoubleSimVar
		Get
			Return m_Duty
		End Get
	End Property
	Private m_Duty As DoubleSimVar

	''' <summary>
	''' Exposed as a plain Double, which is why CopyFrom copies this value rather than cloning the
	''' sim var.
	''' </summary>
	Public Property FrictionFactor() As Double
		Get
			Return m_FrictionFactor.Value
		End Get
		Set(ByVal value As Double)
			m_FrictionFactor.Value = value
		End Set
	End Property
	Private m_FrictionFactor As DoubleSimVar

	Public ReadOnly Property Dp_Fittings() As DoubleSimVar
		Get
			Return m_Dp_Fittings
		End Get
	End Property
	Private m_Dp_Fittings As DoubleSimVar

	Public ReadOnly Property RatedFlow() As DoubleSimVar
		Get
			Return m_RatedFlow
		End Get
	End Property
	Private m_RatedFlow As DoubleSimVar

	Public ReadOnly Property ReynoldsNonRated() As DoubleSimVar
		Get
			Return m_ReynoldsNonRated
		End Get
	End Property
	Private m_ReynoldsNonRated As DoubleSimVar

	Public ReadOnly Property ReynoldsRated() As DoubleSimVar
		Get
			Return m_ReynoldsRated
		End Get
	End Property
	Private m_ReynoldsRated As DoubleSimVar

	''' <summary>
	''' Chooses between ReynoldsRated and ReynoldsNonRated with the ShowRatedProperties preference,
	''' in the same way as Velocity.
	''' </summary>
	Public ReadOnly Property Reynolds() As DoubleSimVar
		Get
			If FlarenetApplication.Instance.GetPreferences.ShowRatedProperties = Common.en_PrefDefinition.Yes Then
				Return ReynoldsRated
			Else
				Return ReynoldsNonRated
			End If
		End Get
	End Property

	Public ReadOnly Property SourcePresStatic() As DoubleSimVar
		Get
			Return m_SourcePresStatic
		End Get
	End Property
	Private m_SourcePresStatic As DoubleSimVar

	Public ReadOnly Property SourcePresTotalRated() As DoubleSimVar
		Get
			Return m_SourcePresTotalRated
		End Get
	End Property
	Private m_SourcePresTotalRated As DoubleSimVar

	Public ReadOnly Property SourcePresTotalNonRated() As DoubleSimVar
		Get
			Return m_SourcePresTotalNonRated
		End Get
	End Property
	Private m_SourcePresTotalNonRated As DoubleSimVar

	Public ReadOnly Property SourcePresTotal() As DoubleSimVar
		Get
			If FlarenetApplication.Instance.GetPreferences.ShowRatedProperties = Common.en_PrefDefinition.Yes Then
				Return SourcePresTotalRated
			Else
				Return SourcePresTotalNonRated
			End If
		End Get
	End Property

	''' <summary>
	''' Makes two preference choices. ShowTotalPressure picks total over static pressure, and within
	''' total pressure ShowRatedProperties picks the rated or non-rated value. The static value has
	''' a single variant.
	''' </summary>
	Public ReadOnly Property SourcePres() As DoubleSimVar
		Get
			If FlarenetApplication.Instance.GetPreferences.ShowTotalPressure = Common.en_PrefDefinition.Yes Then
				Return SourcePresTotal
			Else
				Return SourcePresStatic
			End If
		End Get
	End Property


	Public ReadOnly Property Equivlength() As DoubleSimVar
		Get
			Return m_Equivlength
		End Get
	End Property
	Private m_Equivlength As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("Energy"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property Energy(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamEnergy
				Case 1
					Return m_DownstreamEnergy
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamEnergy As DoubleSimVar
	Private m_DownstreamEnergy As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("EnthalpyEnergy"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property EnthalpyEnergy(ByVal index As Integer) As Double
		Get
			Dim result As Double

			' When enthalpy is known, the result is molar enthalpy times molar flow, both in
			' internal units. Only otherwise is it derived from the stored energy.
			If Enthalpy(index).Value <> -32767 Then
				result = Enthalpy(index).InternalValue * MolarFlow.InternalValue
			Else
				Dim KineticEnergy As Double

				'calculate kinetic energy
				KineticEnergy = 0
				' The kinetic energy term is used only when the current solver's UseKineticEnergy
				' option is set. Otherwise the stored energy is taken unchanged.
				If FlarenetApplication.Instance.CurrentCase.CurrentSolver.UseKineticEnergy Then
					' Uses the Velocity indexer, so the rated or non-rated speed follows the
					' preference. For example, v = 100 and MolWt = 20 give 0.5 * 10000 * 0.001 *
					' 20 = 100, which is then multiplied by molar flow and subtracted from the
					' energy.
					KineticEnergy = 0.5 * (Velocity(index).InternalValue ^ 2) * 0.001 * MolWt.Value
				End If

				'Enthalpy calculated on a mole basis, - kinetic energy * molar flow
				result = Energy(index).InternalValue - (KineticEnergy * MolarFlow.InternalValue)
			End If

			' Both branches build the value in internal units; it is converted to the current
			' Energy unit only at this point. The -32767 marker is not special-cased here, so
			' unset inputs produce an ordinary number.
			Return UnitConversion.GetValueFromInternalToCurrent(result, Common.en_UnitEnum.Energy, Common.en_Units.Metric)
		End Get
	End Property

	<System.Runtime.CompilerServices.IndexerName("MachNoNonRated"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property MachNoNonRated(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamMachNoNonRated
				Case 1
					Return m_DownstreamMachNoNonRated
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamMachNoNonRated As DoubleSimVar
	Private m_DownstreamMachNoNonRated As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("MachNoRated"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property MachNoRated(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamMachNoRated
				Case 1
					Return m_DownstreamMachNoRated
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamMachNoRated As DoubleSimVar
	Private m_DownstreamMachNoRated As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("MachNo"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property MachNo(ByVal index As Integer) As DoubleSimVar
		Get
			If FlarenetApplication.Instance.GetPreferences.ShowRatedProperties = Common.en_PrefDefinition.Yes Then
				Return MachNoRated(index)
			Else
				Return MachNoNonRated(index)
			End If
		End Get
	End Property

	<System.Runtime.CompilerServices.IndexerName("PresProp"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property PresProp(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamPresProp
				Case 1
					Return m_DownstreamPresProp
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamPresProp As DoubleSimVar
	Private m_DownstreamPresProp As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("RhoV2NonRated"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property RhoV2NonRated(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamRhoV2NonRated
				Case 1
					Return m_DownstreamRhoV2NonRated
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamRhoV2NonRated As DoubleSimVar
	Private m_DownstreamRhoV2NonRated As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("RhoV2Rated"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property RhoV2Rated(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamRhoV2Rated
				Case 1
					Return m_DownstreamRhoV2Rated
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamRhoV2Rated As DoubleSimVar
	Private m_DownstreamRhoV2Rated As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("RhoV2"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property RhoV2(ByVal index As Integer) As DoubleSimVar
		Get
			If FlarenetApplication.Instance.GetPreferences.ShowRatedProperties = Common.en_PrefDefinition.Yes Then
				Return RhoV2Rated(index)
			Else
				Return RhoV2NonRated(index)
			End If
		End Get
	End Property

	<System.Runtime.CompilerServices.IndexerName("VolFlow"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property VolFlow(ByVal index As Integer) As Double
		Get
			' Returns -32767 if either the mass flow or that end's density is unset. Or evaluates
			' both sides.
			If MassFlow.Value = -32767 Or Density(index).Value = -32767 Then
				Return -32767
			Else
				' Volumetric flow is mass flow over density in internal units, for example 10 / 5
				' = 2, and is then converted to the current VolumeFlow unit.
				Return UnitConversion.GetValueFromInternalToCurrent(MassFlow.InternalValue / Density(index).InternalValue, Common.en_UnitEnum.VolumeFlow, Common.en_Units.Metric)
			End If
		End Get
	End Property

	<System.Runtime.CompilerServices.IndexerName("VapourFraction"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property VapourFraction(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamVapourFraction
				Case 1
					Return m_DownstreamVapourFraction
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamVapourFraction As DoubleSimVar
	Private m_DownstreamVapourFraction As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("SPL"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property SPL(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamSPL
				Case 1
					Return m_DownstreamSPL
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamSPL As DoubleSimVar
	Private m_DownstreamSPL As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("ProbChoked"), OneDimensionArrayWithTwoAttribute()>
	Public Property ProbChoked(ByVal index As Integer) As Boolean
		Get
			Select Case index
				Case 0
					Return m_UpstreamProbChoked.Value
				Case 1
					Return m_DownstreamProbChoked.Value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
		Set(ByVal value As Boolean)
			Select Case index
				Case 0
					m_UpstreamProbChoked.Value = value
				Case 1
					m_DownstreamProbChoked.Value = value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Set
	End Property
	Private m_UpstreamProbChoked As BooleanSimVar
	Private m_DownstreamProbChoked As BooleanSimVar

	<System.Runtime.CompilerServices.IndexerName("ProbMachNo"), OneDimensionArrayWithTwoAttribute()>
	Public Property ProbMachNo(ByVal index As Integer) As Boolean
		Get
			Select Case index
				Case 0
					Return m_UpstreamProbMachNo.Value
				Case 1
					Return m_DownstreamProbMachNo.Value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
		Set(ByVal value As Boolean)
			Select Case index
				Case 0
					m_UpstreamProbMachNo.Value = value
				Case 1
					m_DownstreamProbMachNo.Value = value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Set
	End Property
	Private m_UpstreamProbMachNo As BooleanSimVar
	Private m_DownstreamProbMachNo As BooleanSimVar

	Public Property ProbNoise() As Boolean
		Get
			Return m_ProbNoise.Value
		End Get
		Set(ByVal value As Boolean)
			m_ProbNoise.Value = value
		End Set
	End Property
	Private m_ProbNoise As BooleanSimVar

	Public Property ProbSourcePres() As Boolean
		Get
			Return m_ProbSourcePres.Value
		End Get
		Set(ByVal value As Boolean)
			m_ProbSourcePres.Value = value
		End Set
	End Property
	Private m_ProbSourcePres As BooleanSimVar

	Public Property ProbSource() As Boolean
		Get
			Return m_ProbSource.Value
		End Get
		Set(ByVal value As Boolean)
			m_ProbSource.Value = value
		End Set
	End Property
	Private m_ProbSource As BooleanSimVar

	<System.Runtime.CompilerServices.IndexerName("ProbRhoV2"), OneDimensionArrayWithTwoAttribute()>
	Public Property ProbRhoV2(ByVal index As Integer) As Boolean
		Get
			Select Case index
				Case 0
					Return m_UpstreamProbRhoV2.Value
				Case 1
					Return m_DownstreamProbRhoV2.Value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
		Set(ByVal value As Boolean)
			Select Case index
				Case 0
					m_UpstreamProbRhoV2.Value = value
				Case 1
					m_DownstreamProbRhoV2.Value = value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Set
	End Property
	Private m_UpstreamProbRhoV2 As BooleanSimVar
	Private m_DownstreamProbRhoV2 As BooleanSimVar

	Public Property ProbSlugs() As Boolean
		Get
			Return m_ProbSlugs.Value
		End Get
		Set(ByVal value As Boolean)
			m_ProbSlugs.Value = value
		End Set
	End Property
	Private m_ProbSlugs As BooleanSimVar

	<System.Runtime.CompilerServices.IndexerName("ProbTemp"), OneDimensionArrayWithTwoAttribute()>
	Public Property ProbTemp(ByVal index As Integer) As Boolean
		Get
			Select Case index
				Case 0
					Return m_UpstreamProbTemp.Value
				Case 1
					Return m_DownstreamProbTemp.Value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
		Set(ByVal value As Boolean)
			Select Case index
				Case 0
					m_UpstreamProbTemp.Value = value
				Case 1
					m_DownstreamProbTemp.Value = value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Set
	End Property
	Private m_UpstreamProbTemp As BooleanSimVar
	Private m_DownstreamProbTemp As BooleanSimVar

	<System.Runtime.CompilerServices.IndexerName("ProbVelLiq"), OneDimensionArrayWithTwoAttribute()>
	Public Property ProbVelLiq(ByVal index As Integer) As Boolean
		Get
			Select Case index
				Case 0
					Return m_UpstreamProbVelLiq.Value
				Case 1
					Return m_DownstreamProbVelLiq.Value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
		Set(ByVal value As Boolean)
			Select Case index
				Case 0
					m_UpstreamProbVelLiq.Value = value
				Case 1
					m_DownstreamProbVelLiq.Value = value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Set
	End Property
	Private m_UpstreamProbVelLiq As BooleanSimVar
	Private m_DownstreamProbVelLiq As BooleanSimVar

	<System.Runtime.CompilerServices.IndexerName("ProbVelVap"), OneDimensionArrayWithTwoAttribute()>
	Public Property ProbVelVap(ByVal index As Integer) As Boolean
		Get
			Select Case index
				Case 0
					Return m_UpstreamProbVelVap.Value
				Case 1
					Return m_DownstreamProbVelVap.Value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
		Set(ByVal value As Boolean)
			Select Case index
				Case 0
					m_UpstreamProbVelVap.Value = value
				Case 1
					m_DownstreamProbVelVap.Value = value
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Set
	End Property
	Private m_UpstreamProbVelVap As BooleanSimVar
	Private m_DownstreamProbVelVap As BooleanSimVar

	Public Property ProbAIV() As Common.en_ScreeningResult
		Get
			Return m_ProbAIV.Value
		End Get
		Set(ByVal value As Common.en_ScreeningResult)
			m_ProbAIV.Value = value
		End Set
	End Property
	Private m_ProbAIV As EnumSimVar(Of Common.en_ScreeningResult)
#End Region

#Region "MTM-1463 Storing the Segment end results for MTM Consistency for Valve Controls"

	Public ReadOnly Property PresBody() As DoubleSimVar
		Get
			Return m_PresBody
		End Get
	End Property
	Private m_PresBody As DoubleSimVar

	Public ReadOnly Property DenBody() As DoubleSimVar
		Get
			Return m_DenBody
		End Get
	End Property
	Private m_DenBody As DoubleSimVar

	Public ReadOnly Property VelBody() As DoubleSimVar
		Get
			Return m_VelBody
		End Get
	End Property
	Private m_VelBody As DoubleSimVar


	Public ReadOnly Property Estimate() As DoubleSimVar
		Get
			Return m_Estimate
		End Get
	End Property
	Private m_Estimate As DoubleSimVar

	Public Property CannotTear() As Integer
		Get
			Return m_CannotTear.Value
		End Get
		Set(ByVal value As Integer)
			m_CannotTear.Value = value
		End Set
	End Property
	Private m_CannotTear As IntegerSimVar
#End Region

#Region "MTM-2334 Wall Temperature from PCM and Interactive to Flarenet"
	Public ReadOnly Property WallTemperature() As DoubleSimVar
		Get
			Return m_WallTemperature
		End Get
	End Property
	Private m_WallTemperature As DoubleSimVar

#End Region
#Region "MTM-2360 Added the solver variables to display and exported into excel for debugging"
	Public ReadOnly Property MaxStep() As DoubleSimVar
		Get
			Return m_MaxStep
		End Get
	End Property
	Private m_MaxStep As DoubleSimVar

	Public ReadOnly Property MaxFlow() As DoubleSimVar
		Get
			Return m_MaxFlow
		End Get
	End Property
	Private m_MaxFlow As DoubleSimVar

	Public ReadOnly Property MinFlow() As DoubleSimVar
		Get
			Return m_MinFlow
		End Get
	End Property
	Private m_MinFlow As DoubleSimVar

	Public ReadOnly Property HtcRadExt() As DoubleSimVar
		Get
			Return m_HtcRadExt
		End Get
	End Property
	Private m_HtcRadExt As DoubleSimVar


	Public ReadOnly Property ExtTemperature() As DoubleSimVar
		Get
			Return m_ExtTemperature
		End Get
	End Property
	Private m_ExtTemperature As DoubleSimVar

#End Region

#Region "MTMf-117 - Liquid and vapour velocity on the fly for MTM"
	<System.Runtime.CompilerServices.IndexerName("VelLiqNonRated"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property VelLiqNonRated(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamVelLiqNonRated
				Case 1
					Return m_DownstreamVelLiqNonRated
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamVelLiqNonRated As DoubleSimVar
	Private m_DownstreamVelLiqNonRated As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("VelLiqRated"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property VelLiqRated(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamVelLiqRated
				Case 1
					Return m_DownstreamVelLiqRated
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamVelLiqRated As DoubleSimVar
	Private m_DownstreamVelLiqRated As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("VelLiq"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property VelLiq(ByVal index As Integer) As DoubleSimVar
		Get
			If FlarenetApplication.Instance.GetPreferences.ShowRatedProperties = Common.en_PrefDefinition.Yes Then
				Return VelLiqRated(index)
			Else
				Return VelLiqNonRated(index)
			End If
		End Get
	End Property


	<System.Runtime.CompilerServices.IndexerName("VelVapNonRated"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property VelVapNonRated(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamVelVapNonRated
				Case 1
					Return m_DownstreamVelVapNonRated
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamVelVapNonRated As DoubleSimVar
	Private m_DownstreamVelVapNonRated As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("VelVapRated"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property VelVapRated(ByVal index As Integer) As DoubleSimVar
		Get
			Select Case index
				Case 0
					Return m_UpstreamVelVapRated
				Case 1
					Return m_DownstreamVelVapRated
				Case Else
					Throw New System.ArgumentOutOfRangeException
			End Select
		End Get
	End Property
	Private m_UpstreamVelVapRated As DoubleSimVar
	Private m_DownstreamVelVapRated As DoubleSimVar

	<System.Runtime.CompilerServices.IndexerName("VelVap"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property VelVap(ByVal index As Integer) As DoubleSimVar
		Get
			If FlarenetApplication.Instance.GetPreferences.ShowRatedProperties = Common.en_PrefDefinition.Yes Then
				Return VelVapRated(index)
			Else
				Return VelVapNonRated(index)
			End If
		End Get
	End Property
#End Region

	''' <summary>
	''' Chooses total or static pressure drop from the ShowTotalPressure preference. It returns
	''' -32767 when mass flow is unset, which also avoids the sign division in dP and TotalPresDrop.
	''' </summary>
	Public ReadOnly Property PresDrop() As Double
		Get
			If MassFlow.Value <> -32767 Then
				If FlarenetApplication.Instance.GetPreferences().ShowTotalPressure = Common.en_ShowTotalPressure.Yes Then
					Return TotalPresDrop
				Else
					Return dP
				End If
			Else
				Return -32767
			End If
		End Get
	End Property

	''' <summary>
	''' Pressure at an end. With ShowTotalPressure set it gives PresTotal, which itself follows the
	''' rated preference; otherwise it gives the static PresProp value.
	''' </summary>
	<System.Runtime.CompilerServices.IndexerName("Pressure"), OneDimensionArrayWithTwoAttribute()>
	Public ReadOnly Property Pressure(ByVal index As Integer) As DoubleSimVar
		Get
			If FlarenetApplication.Instance.GetPreferences().ShowTotalPressure = Common.en_ShowTotalPressure.Yes Then
				Return PresTotal(index)
			Else
				Return PresStatic(index)
			End If

		End Get
	End Property

	Public ReadOnly Property TotalPresDrop() As Double
		Get
			Dim result As Double = -32767
			' AndAlso skips the pressure reads when mass flow is unset. For example, totals of 600
			' and 520 with a mass flow of 5 give 80 * 5 / 5 = 80, and a negative flow gives -80.
			If MassFlow.Value <> -32767 AndAlso PresTotal(0).Value <> -32767 And PresTotal(1).Value <> -32767 Then
				result = (PresTotal(0).Value - PresTotal(1).Value) * Math.Abs(MassFlow.Value) / MassFlow.Value
			End If
			Return result
		End Get
	End Property

#Region "VB6 Code"
	''' <summary>
	''' Reports the equivalent length only for segments that have a mass flow, and -32767 otherwise,
	''' so segments without a flow show no length in the pipe summary.
	''' </summary>
	Public ReadOnly Property EquivlengthForPipeSummary() As Double
		Get
			Dim result As Double
			If MassFlow.Value <> -32767 Then
				result = m_Equivlength.Value
			Else
				result = -32767
			End If
			Return result
		End Get
	End Property

	''' <summary>
	''' Phase grid indexed by end (0 or 1) and then phase slot (0 to 4). Both get and set call
	''' PopulatePhase first, so the grid exists before indexing. Slots may hold Nothing, and indices
	''' outside those ranges throw from the List indexer.
	''' </summary>
	<System.Runtime.CompilerServices.IndexerName("Phase")>
	Public Property Phase(ByVal index1 As Integer, ByVal index2 As Integer) As Phase
		Get
			PopulatePhase()
			Return m_Phase(index1)(index2)
		End Get
		Set(value As Phase)
			PopulatePhase()
			m_Phase(index1)(index2) = value
		End Set
	End Property
	Private m_Phase As List(Of List(Of Phase))

	''' <summary>
	''' Builds the grid on demand: an outer list holding two inner lists, each with five Nothing
	''' entries. The fixed sizes match the 0-to-1 and 0-to-4 loops in CopyFrom, GetXMLData and
	''' AnalyseResults.
	''' </summary>
	Private Sub PopulatePhase()

		Dim innerList As List(Of Phase) = Nothing
		If m_Phase Is Nothing Then
			m_Phase = New List(Of List(Of Phase))(2)
		End If
		' Filling happens only when the outer list is empty. An existing grid, including one
		' loaded by deserialization, is left untouched, so its sizes are not checked here.
		If m_Phase.Count = 0 Then
			innerList = New List(Of Phase)(5)
			For i As Integer = 0 To 4
				innerList.Add(CType(Nothing, Global.FlarenetFramework.Phase))
			Next
			m_Phase.Add(innerList)

			innerList = New List(Of Phase)(5)
			For i As Integer = 0 To 4
				innerList.Add(CType(Nothing, Global.FlarenetFramework.Phase))
			Next
			m_Phase.Add(innerList)
		End If
	End Sub

	''' <summary>
	''' Puts every result back to its empty state: doubles to -32767, problem flags to False and
	''' flow regime to Unknown. PresAllow, TestFlow, SPL, CanCalc, ProbAIV, Estimate, CannotTear,
	''' MaxStep, MaxFlow and MinFlow are not reset by this method.
	''' </summary>
	Public Sub ClearResults()


		m_MolWt.Value = -32767
		m_MolarFlow.Value = -32767
		m_MassFlow.Value = -32767
		m_dp_F.Value = -32767
		m_dp_A.Value = -32767
		m_dp_E.Value = -32767
		m_Noise.Value = -32767
		m_HtcInternal.Value = -32767
		m_HtcConvExternal.Value = -32767
		m_HtcOverall.Value = -32767
		m_Duty.Value = -32767
		m_FrictionFactor.Value = -32767
		m_Dp_Fittings.Value = -32767
		m_RatedFlow.Value = -32767
		m_ReynoldsNonRated.Value = -32767
		m_ReynoldsRated.Value = -32767
		m_SourcePresStatic.Value = -32767
		m_SourcePresTotalNonRated.Value = -32767
		m_SourcePresTotalRated.Value = -32767
		m_Equivlength.Value = -32767
		m_ProbNoise.Value = False
		m_ProbSource.Value = False
		m_ProbSlugs.Value = False
		m_ProbSourcePres.Value = False
		m_PresBody.Value = -32767
		m_DenBody.Value = -32767
		m_VelBody.Value = -32767
		m_WallTemperature.Value = -32767
		m_HtcRadExt.Value = -32767
		m_ExtTemperature.Value = -32767

		' The per-end values are reset through the indexers, so both the upstream and downstream
		' fields of each pair are cleared.
		For i As Integer = 0 To 1
			VelocityNonRated(i).Value = -32767
			VelocityRated(i).Value = -32767
			SonicVelocity(i).Value = -32767
			PresTotalNonRated(i).Value = -32767
			PresTotalRated(i).Value = -32767
			Temperature(i).Value = -32767
			Enthalpy(i).Value = -32767
			Density(i).Value = -32767
			' Goes through the FlowRegime setter, so the enum name is normalised by
			' ConvertStringToEnum and EnumToString like any other regime text.
			FlowRegime(i) = Common.en_FlowRegime.Unknown.ToString()
			Energy(i).Value = -32767
			MachNoNonRated(i).Value = -32767
			MachNoRated(i).Value = -32767
			PresProp(i).Value = -32767
			RhoV2NonRated(i).Value = -32767
			RhoV2Rated(i).Value = -32767
			VapourFraction(i).Value = -32767
			VelLiqNonRated(i).Value = -32767
			VelLiqRated(i).Value = -32767
			VelVapNonRated(i).Value = -32767
			VelVapRated(i).Value = -32767
			ProbChoked(i) = False
			ProbMachNo(i) = False
			ProbRhoV2(i) = False
			ProbTemp(i) = False
			ProbVelLiq(i) = False
			ProbVelVap(i) = False
		Next

		' Discards the phase grid rather than clearing each slot. The next Phase access rebuilds
		' it with empty slots.
		m_Phase = Nothing

	End Sub

	''' <summary>
	''' Checks this segment's results against the limits in the current scenario and the properties
	''' of pipe p. It sets the Prob flags and posts warnings through the current solver's
	''' AddMessage. Each check runs only when its solver Warn option is on. A scenario limit of
	''' -32767 disables that limit, and p.Tailpipe chooses between the head and tail limits.
	''' </summary>
	Public Sub AnalyseResults(ByVal p As Pipe)
		Dim fc As FlarenetCase = FlarenetApplication.Instance.CurrentCase
		Dim sc As Scenario = fc.CurrentScenario
		Dim s As Solver = fc.CurrentSolver
		Dim l As Integer
		Dim IceFormation As Boolean, UseLiquid As Boolean, TempProb As Boolean
		Dim Msg As String

		' Every flag that this method recalculates is cleared first, so flags from an earlier run
		' do not survive. ProbSlugs is not reset here; it keeps whatever CalculateSlug last set.
		ProbNoise = False
		ProbAIV = Common.en_ScreeningResult.ScreeningOk

		For l = 0 To 1
			ProbTemp(l) = False
			ProbChoked(l) = False
			ProbMachNo(l) = False
			ProbRhoV2(l) = False
			ProbVelVap(l) = False
			ProbVelLiq(l) = False
		Next

		' Warns when the pressure drop per element exceeds a tenth of the upstream static
		' pressure. For example, dP = 60 over 5 elements gives 12, which is above 0.1 * 100 = 10.
		' And evaluates both operands, so the division runs even when IsEmpty reports dP as empty.
		If Not IsEmpty(dP) And (Math.Abs(dP) / p.Elements.Value) > (0.1 * PresStatic(0).Value) Then
			Msg = String.Format(Resources.Warn_Pipe_PressureDropPercent, SegmentName)
			Call s.AddMessage(1, "PressureDrop", Msg)
		End If


		' The acceleration check runs only for pipes whose elevation falls. It warns when the
		' inclined or vertical method is Beggs and Brill and the acceleration drop dp_A exceeds
		' four times the friction drop dp_F.
		If p.ElevationChange.Value < 0 Then
			If p.Orientation = Pipe.en_Orientation.Inclined And p.InclinedPipes = Common.en_InclinedPressureMethod.BeggsAndBrill And dp_A.Value > 4 * dp_F.Value Then 'Beggs and Brill
				Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_Pipe_BeggsBrillAccel, SegmentName)
				Call s.AddMessage(1, "PressureDrop", Msg)
			End If
			If p.Orientation = Pipe.en_Orientation.Vertical And p.VerticalPipes = Common.en_VerticalPressureMethod.BeggsAndBrill And dp_A.Value > 4 * dp_F.Value Then 'Beggs and Brill
				Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_Pipe_BeggsBrillAccel, SegmentName)
				Call s.AddMessage(1, "PressureDrop", Msg)
			End If
		End If

		IceFormation = False
		' Ice formation is reported once per call if either end has an ice phase with a positive
		' fraction and an internal temperature at or below 0, and its composition entry for the
		' component with UniqueID 61 is above 0.5.
		If s.WarnIceFormForSizing = True Then
			For l = 0 To 1
				If Phase(l, Common.en_Phase.Ice) IsNot Nothing Then
					If Phase(l, Common.en_Phase.Ice).Fraction > 0 AndAlso Temperature(l).InternalValue <= 0 Then
						For lItem As Integer = 0 To FlarenetApplication.Instance.GetComponents.Count - 1
							' Exit For leaves only the component loop; the end loop still runs for
							' the other end, and the flag stays True once set. Reading Phase also
							' builds the grid if it is missing.
							If FlarenetApplication.Instance.GetComponents(lItem).UniqueID = 61 And Phase(l, Common.en_Phase.Ice).Composition(lItem) > 0.5 Then
								IceFormation = True
								Exit For
							End If
						Next
					End If
				End If
			Next
			If IceFormation = True Then
				Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_IceFormation_Pipe, SegmentName, ScenarioName.Trim)
				Call s.AddMessage(1, "IceFormation", Msg)
			End If
		End If

		' An end counts as choked when its Mach number is above 0.999, whatever the Mach limits in
		' the scenario are. One message covers both ends.
		If s.WarnChokeForSizing = True Then
			If MachNo(0).Value > 0.999 Then ProbChoked(0) = True
			If MachNo(1).Value > 0.999 Then ProbChoked(1) = True
			If ProbChoked(0) = True Or ProbChoked(1) = True Then
				Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_ChokedFlow_Pipe, SegmentName, ScenarioName.Trim)
				Call s.AddMessage(1, "ChokedFlow", Msg)
			End If
		End If

		If s.WarnMachForSizing = True Then
			' Four cases: each end against the head limit for a non-tailpipe and against the tail
			' limit for a tailpipe. For example, HeadMach = 0.7 with MachNo(1) = 0.75 on a
			' non-tailpipe sets ProbMachNo(1). A limit of -32767 never triggers.
			If MachNo(0).Value > sc.HeadMach And sc.HeadMach <> -32767 And p.Tailpipe = Common.en_YesNo.No Then ProbMachNo(0) = True
			If MachNo(0).Value > sc.TailMach And sc.TailMach <> -32767 And p.Tailpipe = Common.en_YesNo.Yes Then ProbMachNo(0) = True
			If MachNo(1).Value > sc.HeadMach And sc.HeadMach <> -32767 And p.Tailpipe = Common.en_YesNo.No Then ProbMachNo(1) = True
			If MachNo(1).Value > sc.TailMach And sc.TailMach <> -32767 And p.Tailpipe = Common.en_YesNo.Yes Then ProbMachNo(1) = True
			If ProbMachNo(0) = True Or ProbMachNo(1) = True Then
				Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_MachNo_Pipe, SegmentName, FormatValue("MachNo", MachNo(0)), FormatValue("MachNo", MachNo(1)), ScenarioName.Trim)
				Call s.AddMessage(1, "MachNumber", Msg)
			End If
		End If

		If s.WarnNoiseForSizing = True Then
			' Noise is a single segment value, so only the head or tail noise limit selected by
			' p.Tailpipe is applied, with no per-end flags.
			If Noise.Value > sc.HeadNoise.Value And sc.HeadNoise.Value <> -32767 And p.Tailpipe = Common.en_YesNo.No Then ProbNoise = True
			If Noise.Value > sc.TailNoise.Value And sc.TailNoise.Value <> -32767 And p.Tailpipe = Common.en_YesNo.Yes Then ProbNoise = True
			If ProbNoise = True Then
				Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_Noise_Pipe, SegmentName, FormatValue("Noise", Noise) & Noise.Unit, ScenarioName.Trim)
				Call s.AddMessage(1, "Noise", Msg)
			End If
		End If


		If s.DoAIVScreening Then
			' Takes the higher of the two ends' sound power levels. If both are unset the maximum
			' is -32767 and screening is skipped. If only one is set, the maximum is that end's
			' value.
			Dim splMax As Double = Math.Max(m_UpstreamSPL.Value, m_DownstreamSPL.Value)
			If splMax <> -32767 Then
				Dim PTF As Double = -32767, ODR As Double = -32767, OutOfRangeComment As String = Nothing
				Dim BranchDiameter As Double = 0
				If p.HasAIVBranchConnection Then
					BranchDiameter = p.AIVBranchDiameter.InternalValue
				End If
				' Diameter and wall thickness are scaled by 1000 from internal units before they
				' are passed. The branch diameter stays 0 unless the pipe has an AIV branch
				' connection. PTF, ODR and OutOfRangeComment start as -32767 or Nothing and are
				' read after the call to build the message.
				ProbAIV = s.AIVScreen.ScreenPipe(p.InternalDiameter.InternalValue * 1000, p.WallThickness.InternalValue * 1000, splMax, p.HasAIVFailurePoints, p.HasAIVWeldOLet, p.HasAIVDuplexMatl, PTF, ODR, OutOfRangeComment, BranchDiameter)
				' Each concern outcome has its own message text. Any other outcome, including
				' ScreeningOk, gives an empty message, and nothing is posted for it.
				Select Case ProbAIV
					Case Common.en_ScreeningResult.ScreeningConcern
						Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_AIV, SegmentName, splMax, PTF, ScenarioName.Trim)
					Case Common.en_ScreeningResult.ScreeningConcernHighLOF
						Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_AIV_HighLOF, SegmentName, splMax, ScenarioName.Trim)
					Case Common.en_ScreeningResult.ScreeningConcernMediumLOF
						Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_AIV_MediumLOF, SegmentName, splMax, ScenarioName.Trim)
					Case Common.en_ScreeningResult.ScreeningConcernNoPtOfFailure
						Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_AIV_NoPtsOfFailure, SegmentName, splMax, PTF, ScenarioName.Trim)
					Case Common.en_ScreeningResult.ScreeningOutOfRange
						Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_AIV_OutOfRange, SegmentName, ODR, PTF, ScenarioName.Trim, OutOfRangeComment)
					Case Else
						Msg = ""
				End Select
				If Msg <> "" Then
					Call s.AddMessage(1, "AIV", Msg)
				End If
			End If
		End If

		' The back-pressure flag is set when CompareValue ranks PresAllow below SourcePresStatic.
		' No message is posted for it here.
		ProbSourcePres = False
		If (s.WarnBPForSizing = True) Then
			If CompareValue(PresAllow.Value, SourcePresStatic.Value) < 0 Then
				ProbSourcePres = True
			End If
		End If


		' Same head/tail and per-end pattern as the Mach check, applied to RhoV2. RhoV2 follows
		' the rated preference, and the message shows both ends with the downstream unit.
		If s.WarnRhoV2ForSizing = True Then
			If RhoV2(0).Value > sc.HeadRv2.Value And sc.HeadRv2.Value <> -32767 And p.Tailpipe = Common.en_YesNo.No Then ProbRhoV2(0) = True
			If RhoV2(0).Value > sc.TailRv2.Value And sc.TailRv2.Value <> -32767 And p.Tailpipe = Common.en_YesNo.Yes Then ProbRhoV2(0) = True
			If RhoV2(1).Value > sc.HeadRv2.Value And sc.HeadRv2.Value <> -32767 And p.Tailpipe = Common.en_YesNo.No Then ProbRhoV2(1) = True
			If RhoV2(1).Value > sc.TailRv2.Value And sc.TailRv2.Value <> -32767 And p.Tailpipe = Common.en_YesNo.Yes Then ProbRhoV2(1) = True
			If ProbRhoV2(0) = True Or ProbRhoV2(1) = True Then
				Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_RhoV2_Pipe, SegmentName, FormatValue("RhoV2", RhoV2(0)), FormatValue("RhoV2", RhoV2(1)) & RhoV2(1).Unit, ScenarioName.Trim)
				Call s.AddMessage(1, "RhoV2", Msg)
			End If
		End If

		UseLiquid = False
		' UseLiquid is set when the pressure-drop method for the pipe's orientation is one of the
		' gas-only methods (adiabatic or isothermal gas). It is set either directly on the pipe or
		' through ModelDefault, which falls back to the solver's matching option. Orientations
		' other than horizontal and inclined are handled as vertical.
		If s.WarnLiqWithVapMethodFailure = True Then
			If p.Orientation = Pipe.en_Orientation.Horizontal Then
				Select Case p.HorizontalPipes
					Case Common.en_HorizontalPressureMethod.AdiabaticGas, Common.en_HorizontalPressureMethod.IsothermalGas
						UseLiquid = True
					Case Common.en_HorizontalPressureMethod.ModelDefault
						If s.Horizontal = Solver.en_OptionsHorizontalPres.AdiabaticGas Or s.Horizontal = Solver.en_OptionsHorizontalPres.IsothermalGas Then UseLiquid = True
				End Select
			ElseIf p.Orientation = Pipe.en_Orientation.Inclined Then
				Select Case p.InclinedPipes
					Case Common.en_InclinedPressureMethod.AdiabaticGas, Common.en_InclinedPressureMethod.IsothermalGas
						UseLiquid = True
					Case Common.en_InclinedPressureMethod.ModelDefault
						If s.Inclined = Solver.en_OptionsInclinedPres.AdiabaticGas Or s.Inclined = Solver.en_OptionsInclinedPres.IsothermalGas Then UseLiquid = True
				End Select
			Else
				Select Case p.VerticalPipes
					Case Common.en_VerticalPressureMethod.AdiabaticGas, Common.en_VerticalPressureMethod.IsothermalGas
						UseLiquid = True
					Case Common.en_VerticalPressureMethod.ModelDefault
						If s.Vertical = Solver.en_OptionsVerticalPres.AdiabaticGas Or s.Vertical = Solver.en_OptionsVerticalPres.IsothermalGas Then UseLiquid = True
				End Select
			End If
			' The warning needs the upstream vapour fraction to be set, and it fires if either end
			' has any liquid (vapour fraction below 1) while a gas-only method is in use.
			If VapourFraction(0).Value <> -32767 Then
				If UseLiquid = True And (VapourFraction(0).Value < 1 Or VapourFraction(1).Value < 1) Then
					Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_GasCorrWithLiq_Pipe, SegmentName, ScenarioName.Trim)
					Call s.AddMessage(1, "Problem", Msg)
				End If
			End If
		End If

		' Slugging is only reported here. The flag comes from CalculateSlug, which has to run
		' before this method for the warning to reflect the current flow regimes.
		If s.WarnSlugForSizing = True Then
			If ProbSlugs = True Then
				Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_Slugging_Pipe, SegmentName, ScenarioName.Trim)
				Call s.AddMessage(1, "Problem", Msg)
			End If
		End If

		TempProb = False
		If s.WarnTempForSizing = True Then
			For l = 0 To 1
				' Compares each end's temperature with the pipe's minimum and maximum metal
				' temperatures and flags that end when the value falls outside that range.
				If Temperature(l).Value <> -32767 And Temperature(l).Value < p.GetMinMetalTemp() Or Temperature(l).Value > p.GetMaxMetalTemp() Then
					ProbTemp(l) = True
				End If
			Next
			If ProbTemp(0) = True Or ProbTemp(1) = True Then
				Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_Temperature_Pipe, SegmentName, FormatValue("Temperature", Temperature(0)), FormatValue("Temperature", Temperature(1)) & Temperature(1).Unit, ScenarioName.Trim)
				Call s.AddMessage(1, "Temperature", Msg)
			End If

			'Allowable wall temperature
			'=========================================
			If WallTemperature.Value <> -32767 And WallTemperature.Value < s(CType(p.Material, Integer)).Value Or WallTemperature.Value > s.MaxTemp(CType(p.Material, Integer)).Value Then
				' The wall temperature is checked against the minimum and maximum limits that the
				' solver holds for the pipe's material index. Its result goes into TempProb, not
				' into the per-end ProbTemp flags, and it gets its own message.
				TempProb = True
			End If

			If TempProb = True Then
				Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_WallTemperature_Pipe, SegmentName, FormatValue("WallTemperature", WallTemperature) & WallTemperature.Unit, ScenarioName.Trim)
				Call s.AddMessage(1, "Temperature", Msg)
			End If
		End If

		If s.WarnVelocityForSizing = True Then
			' With the Maximum option, the mixture Velocity is compared with both the vapour and
			' the liquid limits. Otherwise VelVap and VelLiq are compared with their own limits.
			' Vapour limits apply only when vapour fraction > 0, and liquid limits only when it is
			' < 1.
			If sc.OptionVelConstr = Common.en_VelOption.Maximum Then
				' Example: on a non-tailpipe with HeadVapVel 60, HeadLiqVel 10, Velocity(0) 70 and
				' VapourFraction(0) 0.8, both ProbVelVap(0) and ProbVelLiq(0) become True, because
				' a two-phase end is tested against both limits.
				If Velocity(0).Value > sc.HeadVapVel.Value And sc.HeadVapVel.Value <> -32767 And VapourFraction(0).Value > 0 And p.Tailpipe = Common.en_YesNo.No Then ProbVelVap(0) = True
				If Velocity(0).Value > sc.TailVapVel.Value And sc.TailVapVel.Value <> -32767 And VapourFraction(0).Value > 0 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelVap(0) = True
				If Velocity(0).Value > sc.HeadLiqVel.Value And sc.HeadLiqVel.Value <> -32767 And VapourFraction(0).Value < 1 And p.Tailpipe = Common.en_YesNo.No Then ProbVelLiq(0) = True
				If Velocity(0).Value > sc.TailLiqVel.Value And sc.TailLiqVel.Value <> -32767 And VapourFraction(0).Value < 1 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelLiq(0) = True
				If Velocity(1).Value > sc.HeadVapVel.Value And sc.HeadVapVel.Value <> -32767 And VapourFraction(1).Value > 0 And p.Tailpipe = Common.en_YesNo.No Then ProbVelVap(1) = True
				If Velocity(1).Value > sc.TailVapVel.Value And sc.TailVapVel.Value <> -32767 And VapourFraction(1).Value > 0 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelVap(1) = True
				If Velocity(1).Value > sc.HeadLiqVel.Value And sc.HeadLiqVel.Value <> -32767 And VapourFraction(1).Value < 1 And p.Tailpipe = Common.en_YesNo.No Then ProbVelLiq(1) = True
				If Velocity(1).Value > sc.TailLiqVel.Value And sc.TailLiqVel.Value <> -32767 And VapourFraction(1).Value < 1 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelLiq(1) = True
			Else
				If VelVap(0).Value > sc.HeadVapVel.Value And sc.HeadVapVel.Value <> -32767 And VapourFraction(0).Value > 0 And p.Tailpipe = Common.en_YesNo.No Then ProbVelVap(0) = True
				If VelVap(0).Value > sc.TailVapVel.Value And sc.TailVapVel.Value <> -32767 And VapourFraction(0).Value > 0 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelVap(0) = True
				If VelLiq(0).Value > sc.HeadLiqVel.Value And sc.HeadLiqVel.Value <> -32767 And VapourFraction(0).Value < 1 And p.Tailpipe = Common.en_YesNo.No Then ProbVelLiq(0) = True
				If VelLiq(0).Value > sc.TailLiqVel.Value And sc.TailLiqVel.Value <> -32767 And VapourFraction(0).Value < 1 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelLiq(0) = True
				If VelVap(1).Value > sc.HeadVapVel.Value And sc.HeadVapVel.Value <> -32767 And VapourFraction(1).Value > 0 And p.Tailpipe = Common.en_YesNo.No Then ProbVelVap(1) = True
				If VelVap(1).Value > sc.TailVapVel.Value And sc.TailVapVel.Value <> -32767 And VapourFraction(1).Value > 0 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelVap(1) = True
				If VelLiq(1).Value > sc.HeadLiqVel.Value And sc.HeadLiqVel.Value <> -32767 And VapourFraction(1).Value < 1 And p.Tailpipe = Common.en_YesNo.No Then ProbVelLiq(1) = True
				If VelLiq(1).Value > sc.TailLiqVel.Value And sc.TailLiqVel.Value <> -32767 And VapourFraction(1).Value < 1 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelLiq(1) = True
			End If
			' One combined velocity message covers all four flags. It always shows the mixture
			' Velocity at both ends, even when the separate-phase velocities caused the flag.
			If ProbVelVap(0) = True Or ProbVelVap(1) = True Or ProbVelLiq(0) = True Or ProbVelLiq(1) = True Then
				Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_Velocity_Pipe, SegmentName, FormatValue("Velocity", Velocity(0)), FormatValue("Velocity", Velocity(1)) & Velocity(1).Unit, ScenarioName.Trim)
				Call s.AddMessage(1, "Velocity", Msg)
			End If
		End If
	End Sub
	Friend Sub CalculateSlug()
		' Slug analysis functions moved into here from GbProc btw L4352 and L4400
		Dim l As Integer, is1 As Double

		' The slug flag is recalculated from scratch, so only the current regimes decide it.
		ProbSlugs = False
		For l = 0 To 1
			' MandhaneFlowMap returns the regime text and fills is1. The regime is stored through
			' the FlowRegime setter, so it is normalised. Non-rated phase velocities are used
			' regardless of the rated preference.
			FlowRegime(l) = MandhaneFlowMap(VelVapNonRated(l).Value, VelLiqNonRated(l).Value, is1)

			' The segment is marked for slugging if is1 exceeds 0.5 at either end.
			If is1 > 0.5 Then ProbSlugs = True
		Next

	End Sub
	''' <summary>
	''' A reduced form of AnalyseResults for design runs. It re-evaluates only the Mach, noise,
	''' RhoV2 and velocity flags, with the same head/tail and -32767 rules, and posts a message only
	''' for noise. ProbTemp, ProbSourcePres, ProbAIV and ProbSlugs are not touched.
	''' </summary>
	Public Sub AnalyseResultsForDesign(ByVal p As Pipe)
		Dim fc As FlarenetCase = FlarenetApplication.Instance.CurrentCase
		Dim currentScenario As FlarenetFramework.Scenario = fc.CurrentScenario
		Dim currentSolver As Solver = fc.CurrentSolver

		' This initial text is replaced by the noise message before it is posted, so it never
		' reaches AddMessage.
		Dim Msg As String = " In Scenario '" & FlarenetApplication.Instance.CurrentCase.CurrentScenario.Name & "'"
		ProbNoise = False

		For l As Integer = 0 To 1
			ProbChoked(l) = False
			ProbMachNo(l) = False
			ProbRhoV2(l) = False
			ProbVelVap(l) = False
			ProbVelLiq(l) = False
		Next

		' These Mach checks match AnalyseResults but post no message; callers read ProbMachNo
		' afterwards.
		If currentSolver.WarnMachForSizing Then
			If MachNo(0).Value > currentScenario.HeadMach And currentScenario.HeadMach <> -32767 And p.Tailpipe = Common.en_YesNo.No Then ProbMachNo(0) = True
			If MachNo(0).Value > currentScenario.TailMach And currentScenario.TailMach <> -32767 And p.Tailpipe = Common.en_YesNo.Yes Then ProbMachNo(0) = True
			If MachNo(1).Value > currentScenario.HeadMach And currentScenario.HeadMach <> -32767 And p.Tailpipe = Common.en_YesNo.No Then ProbMachNo(1) = True
			If MachNo(1).Value > currentScenario.TailMach And currentScenario.TailMach <> -32767 And p.Tailpipe = Common.en_YesNo.Yes Then ProbMachNo(1) = True
		End If

		If currentSolver.WarnNoiseForSizing Then
			If Noise.Value > currentScenario.HeadNoise.Value And currentScenario.HeadNoise.Value <> -32767 And p.Tailpipe = Common.en_YesNo.No Then ProbNoise = True
			If Noise.Value > currentScenario.TailNoise.Value And currentScenario.TailNoise.Value <> -32767 And p.Tailpipe = Common.en_YesNo.Yes Then ProbNoise = True
			If ProbNoise Then
				' Unlike AnalyseResults, a space is placed between the formatted noise value and
				' its unit.
				Msg = String.Format(CultureInfo.InvariantCulture, Resources.Warn_Noise_Pipe, SegmentName, FormatValue("Noise", Noise) & " " & Noise.Unit, ScenarioName.Trim)
				Call currentSolver.AddMessage(1, "Noise", Msg)
			End If
		End If


		' Sets only the per-end RhoV2 flags, with no message.
		If currentSolver.WarnRhoV2ForSizing Then
			If RhoV2(0).Value > currentScenario.HeadRv2.Value And currentScenario.HeadRv2.Value <> -32767 And p.Tailpipe = Common.en_YesNo.No Then ProbRhoV2(0) = True
			If RhoV2(0).Value > currentScenario.TailRv2.Value And currentScenario.TailRv2.Value <> -32767 And p.Tailpipe = Common.en_YesNo.Yes Then ProbRhoV2(0) = True
			If RhoV2(1).Value > currentScenario.HeadRv2.Value And currentScenario.HeadRv2.Value <> -32767 And p.Tailpipe = Common.en_YesNo.No Then ProbRhoV2(1) = True
			If RhoV2(1).Value > currentScenario.TailRv2.Value And currentScenario.TailRv2.Value <> -32767 And p.Tailpipe = Common.en_YesNo.Yes Then ProbRhoV2(1) = True
		End If

		' Same Maximum-option split and vapour-fraction gating as AnalyseResults, with no message
		' posted.
		If currentSolver.WarnVelocityForSizing Then
			If currentScenario.OptionVelConstr = Common.en_VelOption.Maximum Then
				If Velocity(0).Value > currentScenario.HeadVapVel.Value And currentScenario.HeadVapVel.Value <> -32767 And VapourFraction(0).Value > 0 And p.Tailpipe = Common.en_YesNo.No Then ProbVelVap(0) = True
				If Velocity(0).Value > currentScenario.TailVapVel.Value And currentScenario.TailVapVel.Value <> -32767 And VapourFraction(0).Value > 0 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelVap(0) = True
				If Velocity(0).Value > currentScenario.HeadLiqVel.Value And currentScenario.HeadLiqVel.Value <> -32767 And VapourFraction(0).Value < 1 And p.Tailpipe = Common.en_YesNo.No Then ProbVelLiq(0) = True
				If Velocity(0).Value > currentScenario.TailLiqVel.Value And currentScenario.TailLiqVel.Value <> -32767 And VapourFraction(0).Value < 1 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelLiq(0) = True
				If Velocity(1).Value > currentScenario.HeadVapVel.Value And currentScenario.HeadVapVel.Value <> -32767 And VapourFraction(1).Value > 0 And p.Tailpipe = Common.en_YesNo.No Then ProbVelVap(1) = True
				If Velocity(1).Value > currentScenario.TailVapVel.Value And currentScenario.TailVapVel.Value <> -32767 And VapourFraction(1).Value > 0 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelVap(1) = True
				If Velocity(1).Value > currentScenario.HeadLiqVel.Value And currentScenario.HeadLiqVel.Value <> -32767 And VapourFraction(1).Value < 1 And p.Tailpipe = Common.en_YesNo.No Then ProbVelLiq(1) = True
				If Velocity(1).Value > currentScenario.TailLiqVel.Value And currentScenario.TailLiqVel.Value <> -32767 And VapourFraction(1).Value < 1 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelLiq(1) = True
			Else
				If VelVap(0).Value > currentScenario.HeadVapVel.Value And currentScenario.HeadVapVel.Value <> -32767 And VapourFraction(0).Value > 0 And p.Tailpipe = Common.en_YesNo.No Then ProbVelVap(0) = True
				If VelVap(0).Value > currentScenario.TailVapVel.Value And currentScenario.TailVapVel.Value <> -32767 And VapourFraction(0).Value > 0 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelVap(0) = True
				If VelLiq(0).Value > currentScenario.HeadLiqVel.Value And currentScenario.HeadLiqVel.Value <> -32767 And VapourFraction(0).Value < 1 And p.Tailpipe = Common.en_YesNo.No Then ProbVelLiq(0) = True
				If VelLiq(0).Value > currentScenario.TailLiqVel.Value And currentScenario.TailLiqVel.Value <> -32767 And VapourFraction(0).Value < 1 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelLiq(0) = True
				If VelVap(1).Value > currentScenario.HeadVapVel.Value And currentScenario.HeadVapVel.Value <> -32767 And VapourFraction(1).Value > 0 And p.Tailpipe = Common.en_YesNo.No Then ProbVelVap(1) = True
				If VelVap(1).Value > currentScenario.TailVapVel.Value And currentScenario.TailVapVel.Value <> -32767 And VapourFraction(1).Value > 0 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelVap(1) = True
				If VelLiq(1).Value > currentScenario.HeadLiqVel.Value And currentScenario.HeadLiqVel.Value <> -32767 And VapourFraction(1).Value < 1 And p.Tailpipe = Common.en_YesNo.No Then ProbVelLiq(1) = True
				If VelLiq(1).Value > currentScenario.TailLiqVel.Value And currentScenario.TailLiqVel.Value <> -32767 And VapourFraction(1).Value < 1 And p.Tailpipe = Common.en_YesNo.Yes Then ProbVelLiq(1) = True
			End If
		End If
	End Sub

#End Region

#Region "Mapping CAE property name to UI grid name"
	' New properties in Flarenet 2008.4

	Public Shared Function PropertyDisplayNameDictionaryOne() As Dictionary(Of String, String)

		' The field is created at declaration, so this branch runs only if it has been set to
		' Nothing since then.
		If m_PropertyDisplayNameDictionary Is Nothing Then
			m_PropertyDisplayNameDictionary = New Dictionary(Of String, String)
		End If
		' The fill runs only while the dictionary is empty. Since Add throws on a duplicate key, a
		' second fill of a non-empty dictionary would fail; the Count test prevents it.
		If m_PropertyDisplayNameDictionary.Count = 0 Then
			' Keys are the property or indexer names of this class and values are localized
			' display strings. A grid looks up a column's caption by the name it binds to.
			m_PropertyDisplayNameDictionary.Add("MassFlow", ResourcesProperty.Property_MassFlow)
			m_PropertyDisplayNameDictionary.Add("RatedFlow", ResourcesProperty.Property_RatedFlow)
			m_PropertyDisplayNameDictionary.Add("MolarFlow", ResourcesProperty.Property_MolarFlow)
			m_PropertyDisplayNameDictionary.Add("PresProp", ResourcesProperty.Property_PresProp)
			m_PropertyDisplayNameDictionary.Add("PresTotal", ResourcesProperty.Property_PresTotalCalc)
			m_PropertyDisplayNameDictionary.Add("Temperature", ResourcesProperty.Property_Temperature)
			m_PropertyDisplayNameDictionary.Add("Velocity", ResourcesProperty.Property_Velocity)
			m_PropertyDisplayNameDictionary.Add("MachNo", ResourcesProperty.Property_MachNo)
			m_PropertyDisplayNameDictionary.Add("RhoV2", ResourcesProperty.Property_RhoV2)
			m_PropertyDisplayNameDictionary.Add("Energy", ResourcesProperty.Property_Energy)
			m_PropertyDisplayNameDictionary.Add("MolWt", ResourcesProperty.Property_MolWt)
			m_PropertyDisplayNameDictionary.Add("dp_F", ResourcesProperty.Property_dp_F)
			m_PropertyDisplayNameDictionary.Add("dp_A", ResourcesProperty.Property_dp_A)
			m_PropertyDisplayNameDictionary.Add("dp_E", ResourcesProperty.Property_dp_E)
			' dP and PresDrop both map to the static pressure drop caption, even though PresDrop
			' returns the total drop when ShowTotalPressure is set.
			m_PropertyDisplayNameDictionary.Add("dP", ResourcesProperty.Property_StaticPresDrop)
			m_PropertyDisplayNameDictionary.Add("Noise", ResourcesProperty.Property_Noise)
			m_PropertyDisplayNameDictionary.Add("HtcInternal", ResourcesProperty.Property_HtcInternal)
			m_PropertyDisplayNameDictionary.Add("HtcConvExternal", ResourcesProperty.Property_HtcConvExternal)
			m_PropertyDisplayNameDictionary.Add("HtcRadExt", ResourcesProperty.Property_HtcRadExt)
			m_PropertyDisplayNameDictionary.Add("HtcOverall", ResourcesProperty.Property_HtcOverall)
			m_PropertyDisplayNameDictionary.Add("VelLiq", ResourcesProperty.Property_VelLiq)
			m_PropertyDisplayNameDictionary.Add("VelVap", ResourcesProperty.Property_VelVap)
			m_PropertyDisplayNameDictionary.Add("SonicVelocity", ResourcesProperty.Property_SonicVelocity)
			m_PropertyDisplayNameDictionary.Add("PresStatic", ResourcesProperty.Property_PresStatic)
			m_PropertyDisplayNameDictionary.Add("Enthalpy", ResourcesProperty.Property_Enthalpy)
			m_PropertyDisplayNameDictionary.Add("Density", ResourcesProperty.Property_Density)
			m_PropertyDisplayNameDictionary.Add("FlowRegime", ResourcesProperty.Property_FlowRegime)
			m_PropertyDisplayNameDictionary.Add("CanCalc", ResourcesProperty.Property_CanCalc)
			m_PropertyDisplayNameDictionary.Add("Duty", ResourcesProperty.Property_Duty)
			m_PropertyDisplayNameDictionary.Add("FrictionFactor", ResourcesProperty.Property_FrictionFactor)
			m_PropertyDisplayNameDictionary.Add("Dp_Fittings", ResourcesProperty.Property_Dp_Fittings)
			m_PropertyDisplayNameDictionary.Add("Reynolds", ResourcesProperty.Property_Reynolds)
			m_PropertyDisplayNameDictionary.Add("SourcePres", ResourcesProperty.Property_SourcePres)
			m_PropertyDisplayNameDictionary.Add("Equivlength", ResourcesProperty.Property_Equivlength)
			m_PropertyDisplayNameDictionary.Add("EnthalpyEnergy", ResourcesProperty.Property_EnthalpyEnergy)
			m_PropertyDisplayNameDictionary.Add("TestFlow", ResourcesProperty.Property_TestFlow)
			m_PropertyDisplayNameDictionary.Add("VapourFraction", ResourcesProperty.Property_VapourFraction)
			m_PropertyDisplayNameDictionary.Add("Phase", ResourcesProperty.Property_Phase)
			m_PropertyDisplayNameDictionary.Add("ProbChoked", ResourcesProperty.Property_ProbChoked)
			m_PropertyDisplayNameDictionary.Add("ProbMachNo", ResourcesProperty.Property_ProbMachNo)
			m_PropertyDisplayNameDictionary.Add("ProbNoise", ResourcesProperty.Property_ProbNoise)
			m_PropertyDisplayNameDictionary.Add("ProbSource", ResourcesProperty.Property_ProbSource)
			m_PropertyDisplayNameDictionary.Add("ProbRhoV2", ResourcesProperty.Property_ProbRhoV2)
			m_PropertyDisplayNameDictionary.Add("ProbSlugs", ResourcesProperty.Property_ProbSlugs)
			m_PropertyDisplayNameDictionary.Add("ProbTemp", ResourcesProperty.Property_ProbTemp)
			m_PropertyDisplayNameDictionary.Add("ProbVelLiq", ResourcesProperty.Property_ProbVelLiq)
			m_PropertyDisplayNameDictionary.Add("ProbVelVap", ResourcesProperty.Property_ProbVelVap)
			m_PropertyDisplayNameDictionary.Add("PresBody", ResourcesProperty.Property_PresBody)
			m_PropertyDisplayNameDictionary.Add("DenBody", ResourcesProperty.Property_DenBody)
			m_PropertyDisplayNameDictionary.Add("VelBody", ResourcesProperty.Property_VelBody)
			m_PropertyDisplayNameDictionary.Add("Estimate", ResourcesProperty.Property_Estimate)
			m_PropertyDisplayNameDictionary.Add("CannotTear", ResourcesProperty.Property_CannotTear)
			m_PropertyDisplayNameDictionary.Add("WallTemperature", ResourcesProperty.Property_WallTemperature)
			m_PropertyDisplayNameDictionary.Add("MaxStep", ResourcesProperty.Property_MaxStep)
			m_PropertyDisplayNameDictionary.Add("MaxFlow", ResourcesProperty.Property_MaxFlow)
			m_PropertyDisplayNameDictionary.Add("MinFlow", ResourcesProperty.Property_MinFlow)
			m_PropertyDisplayNameDictionary.Add("ExtTemperature", ResourcesProperty.Property_ExtTemperature)
			' TipTemp is not a member of this class; its entry only provides a caption for that
			' name.
			m_PropertyDisplayNameDictionary.Add("TipTemp", ResourcesProperty.Property_TipTemp)
			m_PropertyDisplayNameDictionary.Add("TotalPresDrop", ResourcesProperty.Property_TotalPresDrop)
			m_PropertyDisplayNameDictionary.Add("PresDrop", ResourcesProperty.Property_StaticPresDrop)
			m_PropertyDisplayNameDictionary.Add("EquivlengthForPipeSummary", ResourcesProperty.Property_EquivlengthForPipeSummary)
			m_PropertyDisplayNameDictionary.Add("SPL", ResourcesProperty.Property_SPL)

		End If
		Return m_PropertyDisplayNameDictionary
	End Function

#End Region

#Region "VB6 code to port to CAE architecture"

	''' <summary>
	''' Copies the results of another Result into this one and returns False without changes when bo
	''' is not a Result. Scenario and segment names, PresAllow, TestFlow, ProbSourcePres, ProbAIV,
	''' Estimate, CannotTear, MaxStep, MaxFlow and MinFlow are not copied.
	''' </summary>
	Public Overrides Function CopyFrom(bo As BaseObject) As Boolean
		Dim other As Result = TryCast(bo, Result)
		If other Is Nothing Then Return False

		' Values exposed as plain types are copied into this object's existing sim vars; every
		' DoubleSimVar field is instead replaced by the object returned from Clone on the source's
		' sim var.
		m_CanCalc.Value = other.CanCalc
		m_MolWt = other.MolWt.Clone()
		m_MolarFlow = other.MolarFlow.Clone()
		m_MassFlow = other.MassFlow.Clone()
		m_dp_F = other.dp_F.Clone()
		m_dp_A = other.dp_A.Clone()
		m_dp_E = other.dp_E.Clone()
		m_Noise = other.Noise.Clone()
		m_HtcInternal = other.HtcInternal.Clone()
		m_HtcConvExternal = other.HtcConvExternal.Clone()
		m_HtcOverall = other.HtcOverall.Clone()
		m_Duty = other.Duty.Clone()
		m_FrictionFactor.Value = other.FrictionFactor
		m_Dp_Fittings = other.Dp_Fittings.Clone()
		m_RatedFlow = other.RatedFlow.Clone()
		m_ReynoldsNonRated = other.ReynoldsNonRated.Clone()
		m_ReynoldsRated = other.ReynoldsRated.Clone()
		m_SourcePresStatic = other.SourcePresStatic.Clone()
		m_SourcePresTotalNonRated = other.SourcePresTotalNonRated.Clone()
		m_SourcePresTotalRated = other.SourcePresTotalRated.Clone()
		m_Equivlength = other.Equivlength.Clone()
		m_ProbNoise.Value = other.ProbNoise
		m_ProbSource.Value = other.ProbSource
		m_ProbSlugs.Value = other.ProbSlugs
		m_PresBody = other.m_PresBody.Clone()
		m_DenBody = other.m_DenBody.Clone()
		m_VelBody = other.m_VelBody.Clone()
		m_WallTemperature = other.m_WallTemperature.Clone()
		m_HtcRadExt = other.m_HtcRadExt.Clone()
		m_ExtTemperature = other.m_ExtTemperature.Clone()

		For i As Integer = 0 To 1
			' The upstream fields are chosen when the loop index equals en_SegmentEnd.Upstream,
			' and the downstream fields otherwise.
			If i = Common.en_SegmentEnd.Upstream Then
				m_UpstreamVelocityNonRated = other.VelocityNonRated(i).Clone()
				m_UpstreamVelocityRated = other.VelocityRated(i).Clone()
				m_UpstreamSonicVelocity = other.SonicVelocity(i).Clone()
				m_UpstreamPresTotalNonRated = other.PresTotalNonRated(i).Clone()
				m_UpstreamPresTotalRated = other.PresTotalRated(i).Clone()
				m_UpstreamTemperature = other.Temperature(i).Clone()
				m_UpstreamEnthalpy = other.Enthalpy(i).Clone()
				m_UpstreamDensity = other.Density(i).Clone()
				' The If returns other.FlowRegime(i) in both branches, so the source text is
				' assigned directly to the sim var value without going through the FlowRegime
				' setter.
				m_UpstreamFlowRegime.Value = If(other.FlowRegime(i) Is Nothing, Nothing, other.FlowRegime(i))
				m_UpstreamEnergy = other.Energy(i).Clone()
				m_UpstreamMachNoNonRated = other.MachNoNonRated(i).Clone()
				m_UpstreamMachNoRated = other.MachNoRated(i).Clone()
				m_UpstreamPresProp = other.PresProp(i).Clone()
				m_UpstreamRhoV2NonRated = other.RhoV2NonRated(i).Clone()
				m_UpstreamRhoV2Rated = other.RhoV2Rated(i).Clone()
				m_UpstreamVapourFraction = other.VapourFraction(i).Clone()
				m_UpstreamSPL = other.SPL(i).Clone()
				m_UpstreamVelLiqNonRated = other.VelLiqNonRated(i).Clone()
				m_UpstreamVelLiqRated = other.VelLiqRated(i).Clone()
				m_UpstreamVelVapNonRated = other.VelVapNonRated(i).Clone()
				m_UpstreamVelVapRated = other.VelVapRated(i).Clone()
				m_UpstreamProbChoked.Value = other.ProbChoked(i)
				m_UpstreamProbMachNo.Value = other.ProbMachNo(i)
				m_UpstreamProbRhoV2.Value = other.ProbRhoV2(i)
				m_UpstreamProbTemp.Value = other.ProbTemp(i)
				m_UpstreamProbVelLiq.Value = other.ProbVelLiq(i)
				m_UpstreamProbVelVap.Value = other.ProbVelVap(i)
			Else
				m_DownstreamVelocityNonRated = other.VelocityNonRated(i).Clone()
				m_DownstreamVelocityRated = other.VelocityRated(i).Clone()
				m_DownstreamSonicVelocity = other.SonicVelocity(i).Clone()
				m_DownstreamPresTotalNonRated = other.PresTotalNonRated(i).Clone()
				m_DownstreamPresTotalRated = other.PresTotalRated(i).Clone()
				m_DownstreamTemperature = other.Temperature(i).Clone()
				m_DownstreamEnthalpy = other.Enthalpy(i).Clone()
				m_DownstreamDensity = other.Density(i).Clone()
				m_DownstreamFlowRegime.Value = If(other.FlowRegime(i) Is Nothing, Nothing, other.FlowRegime(i))
				m_DownstreamEnergy = other.Energy(i).Clone()
				m_DownstreamMachNoNonRated = other.MachNoNonRated(i).Clone()
				m_DownstreamMachNoRated = other.MachNoRated(i).Clone()
				m_DownstreamPresProp = other.PresProp(i).Clone()
				m_DownstreamRhoV2NonRated = other.RhoV2NonRated(i).Clone()
				m_DownstreamRhoV2Rated = other.RhoV2Rated(i).Clone()
				m_DownstreamVapourFraction = other.VapourFraction(i).Clone()
				m_DownstreamSPL = other.SPL(i).Clone()
				m_DownstreamVelLiqNonRated = other.VelLiqNonRated(i).Clone()
				m_DownstreamVelLiqRated = other.VelLiqRated(i).Clone()
				m_DownstreamVelVapNonRated = other.VelVapNonRated(i).Clone()
				m_DownstreamVelVapRated = other.VelVapRated(i).Clone()
				m_DownstreamProbChoked.Value = other.ProbChoked(i)
				m_DownstreamProbMachNo.Value = other.ProbMachNo(i)
				m_DownstreamProbRhoV2.Value = other.ProbRhoV2(i)
				m_DownstreamProbTemp.Value = other.ProbTemp(i)
				m_DownstreamProbVelLiq.Value = other.ProbVelLiq(i)
				m_DownstreamProbVelVap.Value = other.ProbVelVap(i)
			End If
		Next

		' Makes sure this object's grid exists before slots are assigned. Existing entries are
		' kept; only slots for which the source has a phase are overwritten below.
		PopulatePhase()

		For iend As Integer = 0 To 1
			Dim iendFromButton As Global.FlarenetFramework.Common.en_SegmentEnd = CType(iend, Global.FlarenetFramework.Common.en_SegmentEnd)
			For iphase As Integer = 0 To 4
				Dim iphaseFromButton As Global.FlarenetFramework.Common.en_Phase = CType(iphase, Global.FlarenetFramework.Common.en_Phase)
				' Reading other.Phase also builds the source's grid if it has none. Slots that are
				' Nothing in the source leave this object's current entry in place.
				Dim ph As Phase = other.Phase(iend, iphase)
				' Each copied phase is a new Phase built from the source's names and the current
				' end and slot, and then filled by CopyFrom. This object therefore does not hold
				' references to the source's Phase objects.
				If ph IsNot Nothing Then
					' create new empty phase object
					Dim newph As New FlarenetFramework.Phase(ph.ScenarioName, ph.SegmentName, iendFromButton, iphaseFromButton)

					' populate from other
					newph.CopyFrom(ph)

					' save to current object
					m_Phase(iend)(iphase) = newph ' we want only one copy of the data
				End If
			Next
		Next

		' Reaching this point means the cast succeeded and every listed field was copied.
		Return True
	End Function

#End Region

	''' <summary>
	''' Builds the export definition for results. The base definition is generated for the Result
	''' type, and the phase definition is then appended as a child, so GetXMLData can find it as a
	''' "Phase" element.
	''' </summary>
	Public Shared Function GetDefinitionXML(root As XElement, operation As String, operationValue As String, defType As String) As XElement
		Dim result As XElement
		result = BaseObject.GetDefinitionXML(root, operation, operationValue, defType, GetType(Result), -1)

		result.Add(FlarenetFramework.Phase.GetPhaseDefinitionXML(operation, operationValue, defType))
		Return result
	End Function

	''' <summary>
	''' Writes this result's data under root as described by defNode. Phase data is written only
	''' when the definition holds a Phase element that CanExport allows; otherwise just the base
	''' data is returned.
	''' </summary>
	Public Overrides Function GetXMLData(root As XElement, defNode As XElement, defType As String, ParamArray args() As Object) As XElement
		Dim parent As XElement = root

		' The parent data element is prepared before the base class writes the sim var data, and
		' the base call's return value becomes the element that phases are added to.
		CreateParentDataElement(parent, defNode, defType)
		parent = MyBase.GetXMLData(parent, defNode, defType)
		Dim phaseNode As XElement = defNode.Elements(XName.Get("Phase", "")).FirstOrDefault
		If phaseNode Is Nothing Then Return parent
		If CanExport(phaseNode) = False Then Return parent

		For iend As Integer = 0 To 1
			For iphase As Integer = 0 To 4
				' Going through the Phase property builds the grid if needed. Empty slots are
				' skipped, and each existing phase writes itself under the same parent, upstream
				' end first and then slots 0 to 4.
				Dim phaseItem As FlarenetFramework.Phase = Me.Phase(iend, iphase)
				If phaseItem IsNot Nothing Then
					parent = phaseItem.GetXMLData(parent, phaseNode, defType)
				End If
			Next iphase
		Next iend

		Return parent
	End Function

End Class
