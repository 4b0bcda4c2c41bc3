''' <summary>
''' Exposes a pipe's inputs and calculated results through one string-keyed default property, so a
''' caller can read or write a value by name. Reads pick a result source from the scenario argument:
''' zero uses the pipe's own current result object, other numbers index the application's scenario
''' list, and any other value is matched against scenario names. GetResultValue serves values for
''' the whole pipe or for one end, and GetPhaseValue serves values for one end and one phase. Both
''' return -32767.0 when the result or phase is absent. Writes ignore the scenario and indices and
''' change only the pipe's inputs.
''' </summary>
Public Class PipeWrapper
    Inherits UnitOperationWrapper(Of Pipe)

    Sub New(ByVal pipe As Pipe)
        MyBase.New(pipe)
    End Sub

#Region "Property Names"
    ''' <summary>
    ''' Getters and setters match these names after lowercasing them, so any spelling here must stay
    ''' in step with the Case labels below. Names listed here with no Case below, such as Name,
    ''' Location or Ignored, reach the base PropertyValue when scenario zero is read.
    ''' </summary>
    Protected Overrides Function CreatePropertyNameList() As String()
        Dim AppliedList() As String = {"AccelerationPressureDrop",
                                       "AmbientTemperature",
                                       "CanSize",
                                       "MoleFractions",
                                       "Density",
                                       "Duty",
                                       "ElevationChange",
                                       "ElevationPressureDrop",
                                       "Emissivity",
                                       "Energy",
                                       "Enthalpy",
                                       "Entropy",
                                       "EquivalentLength",
                                       "ExternalDuty",
                                       "ExternalHeatTransferCoefficient",
                                       "ExternalRadiativeHeatTransferCoefficient",
                                       "ExternalTemperature",
                                       "FittingsLossConstant",
                                       "FittingsLossMultiplier",
                                       "FittingsPressureDrop",
                                       "FlowRegime",
                                       "FrictionFactor",
                                       "FrictionPressureDrop",
                                       "HeatCapacity",
                                       "HeatTransfer",
                                       "Ignored",
                                       "IgnoreHeadRecovery",
                                       "InsulationName",
                                       "InsulationThickness",
                                       "InsulationThermalConductivity",
                                       "InternalDiameter",
                                       "Length",
                                       "LengthMultiplier",
                                       "Location",
                                       "MachNumber",
                                       "MassFlow",
                                       "Material",
                                       "MolecularWeight",
                                       "MolarFlow",
                                       "Name",
                                       "Noise",
                                       "NominalDiameter",
                                       "OutletTemperatureSpecification",
                                       "OverallHeatTransferCoefficient",
                                       "UsePipeClass",
                                       "PhaseFraction",
                                       "PressureDrop",
                                       "RatedMassFlow",
                                       "ReynoldsNumber",
                                       "RhoV2",
                                       "Roughness",
                                       "StaticPressure",
                                       "Schedule",
                                       "SurfaceTension",
                                       "Tailpipe",
                                       "Temperature",
                                       "ThermalConductivity",
                                       "TotalPressure",
                                       "VapourFraction",
                                       "Velocity",
                                       "Viscosity",
                                       "WallThermalConductivity",
                                       "WallTemperature",
                                       "WallThickness",
                                       "Windspeed",
                                       "Zfactor",
                                       "DampingFactor",
                                       "Elements",
                                       "ExternalMedium",
                                       "FittingRoughness",
                                       "FrictionMethod",
                                       "Horizontal",
                                       "Inclined",
                                       "RadiativeExternal",
                                       "Vertical",
                                       "SPL"}
        Return AppliedList
    End Function

    ''' <summary>
    ''' Reading uses scen first, then index and index2, which choose the pipe end and, for phase
    ''' values, the phase. Writing uses only propertyName and value.
    ''' </summary>
    Default Overloads Property PropertyValue(ByVal propertyName As String, ByVal scen As Object, ByVal index As Integer, ByVal index2 As Integer) As Object
        Get
            Dim SelectedScenario As Scenario = Nothing
            Dim Scenarios As Object = Nothing
            ' IsNumeric also accepts numeric strings, so a scenario passed as "2" is treated as
            ' list position 2 rather than as a name.
            If IsNumeric(scen) Then
                ' Zero means the pipe's current results, so list position 0 is never reached by
                ' number. It can still be reached by its name.
                If CInt(scen) = 0 Then
                    Return GetPropertyValue(PropertyName, index, index2)
                Else
                    ' The scenario list is fetched again on each read, so a position refers to the
                    ' list as it stands at that moment.
                    Scenarios = FlarenetApplication.Instance.GetScenarios.ToList
                    ' Only positions 1 to Count-1 reach a scenario. For example, with three
                    ' scenarios 2 selects the third, while 3 or -1 returns -32767.0.
                    If CInt(scen) >= 0 And CInt(scen) <= Scenarios.Count - 1 Then
                        SelectedScenario = Scenarios.Item(CInt(scen))
                        Return GetPropertyValueByScenario(PropertyName, SelectedScenario, index, index2)
                    Else
                        Return -32767.0
                    End If
                End If
            Else
                Scenarios = FlarenetApplication.Instance.GetScenarios.ToList
                ' Both names are trimmed before a case-sensitive comparison. With no match Find
                ' gives Nothing, which GetPropertyValueByScenario turns into -32767.0.
                SelectedScenario = Scenarios.Find(New Predicate(Of Scenario)(Function(s As Scenario) s.Name.Trim.Equals(scen.ToString.Trim)))
                Return GetPropertyValueByScenario(PropertyName, SelectedScenario, index, index2)
            End If
        End Get
        Set(ByVal value As Object)
            ' Each input is converted with CDbl, CInt or CStr before it is assigned, so a value
            ' that cannot be converted raises a cast error before the pipe is touched. Names not
            ' listed, including every calculated result, are passed to the base setter.
            Select Case propertyName.ToLower
                ' The AmbientTemperature name writes the pipe's Temperature input. The Temperature
                ' name on the read side instead returns the calculated temperature at an end.
                Case "ambienttemperature" : Content.Temperature.Value = CDbl(value)
                Case "length" : Content.Length.Value = CDbl(value)
                Case "dampingfactor" : Content.DampingFactor.Value = CDbl(value)
                ' CInt rounds a fractional value to the nearest integer, with halves going to the
                ' even integer, so 2.5 stores 2 elements.
                Case "elements" : Content.Elements.Value = CInt(value)
                Case "elevationchange" : Content.ElevationChange.Value = CDbl(value)
                Case "emissivity" : Content.Emissivity.Value = CDbl(value)
                ' ExternalDuty writes the pipe's Duty input. The Duty name reads the calculated
                ' duty from the results instead.
                Case "externalduty" : Content.Duty.Value = CDbl(value)
                Case "externalmedium" : Content.ExternalMedium = CInt(value)
                Case "fittingroughness" : Content.RoughnessForFitting.Value = CDbl(value)
                Case "fittingslossconstant" : Content.FittingsLossOffset.Value = CDbl(value)
                Case "fittingslossmultiplier" : Content.FittingsLossMultiply.Value = CDbl(value)
                Case "frictionmethod" : Content.FrictionFactorMethod = CInt(value)
                Case "heattransfer" : Content.HeatTransferEnabled = CInt(value)
                Case "horizontal" : Content.HorizontalPipes = CInt(value)
                Case "ignoreheadrecovery" : Content.StaticHeadContribution = CInt(value)
                Case "inclined" : Content.InclinedPipes = CInt(value)
                Case "insulationname" : Content.InsulationName = CStr(value)
                Case "insulationthickness" : Content.Thickness.Value = CDbl(value)
                Case "insulationthermalconductivity" : Content.InsulationThermalConductivity.Value = CDbl(value)
                Case "internaldiameter" : Content.InternalDiameter.Value = CDbl(value)
                Case "lengthmultiplier" : Content.LengthMultiplier.Value = CDbl(value)
                Case "material" : Content.Material = CInt(value)
                Case "roughness" : Content.Roughness.Value = CDbl(value)
                Case "outlettemperaturespecification" : Content.OutletTemperatureSpecification.Value = CDbl(value)
                Case "radiativeexternal" : Content.ExternalRadiativeHTC = CInt(value)
                Case "tailpipe" : Content.Tailpipe = CInt(value)
                Case "wallthermalconductivity" : Content.ThermalConductivity.Value = CDbl(value)
                Case "wallthickness" : Content.WallThickness.Value = CDbl(value)
                Case "windspeed" : Content.WindVelocity.Value = CDbl(value)
                Case "nominaldiameter" : Content.NominalDiameter = CStr(value)
                Case "schedule" : Content.Schedule = CStr(value)
                Case "vertical" : Content.VerticalPipes = CInt(value)
                Case Else
                    MyBase.PropertyValue(propertyName) = value
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Serves reads for scenario zero. Results come from the pipe's own ResObj, inputs are read
    ''' straight from the pipe, and unlisted names defer to the base class.
    ''' </summary>
    Private Function GetPropertyValue(ByVal propertyName As String, ByVal index As Integer, ByVal index2 As Integer) As Object
        Select Case propertyName.ToLower
            ' These names come from the result object, and index chooses the pipe end where the
            ' value differs between ends. index2 is not used for them.
            Case "accelerationpressuredrop", "duty", "elevationpressuredrop", "energy", "equivalentlength", "externalheattransfercoefficient", "externalradiativeheattransfercoefficient", "externaltemperature", "fittingspressuredrop", "flowregime", "frictionfactor", "machnumber", "massflow", "molarflow", "noise", "overallheattransfercoefficient", "pressuredrop", "ratedmassflow", "reynoldsnumber", "rhov2", "staticpressure", "temperature", "totalpressure", "velocity", "vapourfraction", "walltemperature", "spl"
                Return GetResultValue(PropertyName, Content.ResObj, index)
            Case "molefractions"
                ' This returns the whole composition array of the chosen end and phase, not a
                ' single value. A missing result or phase gives -32767.0.
                If Content.ResObj Is Nothing OrElse Content.ResObj.Phase(index, index2) Is Nothing Then Return -32767.0
                ' This returns the whole FractionArray of that end and phase rather than a single
                ' number, so callers must handle an array result.
                Return Content.ResObj.Phase(index, index2).Composition.FractionArray
            ' These values depend on both the end, given by index, and the phase, given by index2.
            Case "density", "enthalpy", "entropy", "heatcapacity", "molecularweight", "phasefraction", "surfacetension", "viscosity", "zfactor"
                Return GetPhaseValue(PropertyName, Content.ResObj, index, index2)
            Case "ambienttemperature" : Return Content.Temperature.Value
            Case "cansize" : Return Content.CanSize
            Case "elevationchange" : Return Content.ElevationChange.Value
            Case "emissivity" : Return Content.Emissivity.Value
            Case "externalduty" : Return Content.Duty.Value
            Case "fittingslossconstant" : Return Content.FittingsLossOffset.Value
            Case "fittingslossmultiplier" : Return Content.FittingsLossMultiply.Value
            Case "heattransfer" : Return Content.HeatTransferEnabled
            Case "ignoreheadrecovery" : Return Content.StaticHeadContribution
            Case "insulationname" : Return Content.InsulationName
            Case "insulationthickness" : Return Content.Thickness.Value
            Case "insulationthermalconductivity" : Return Content.InsulationThermalConductivity.Value
            Case "internaldiameter" : Return Content.InternalDiameter.Value
            Case "length" : Return Content.Length.Value
            Case "lengthmultiplier" : Return Content.LengthMultiplier.Value
            Case "material" : Return Content.Material
            Case "nominaldiameter" : Return Content.NominalDiameter
            Case "outlettemperaturespecification" : Return Content.OutletTemperatureSpecification.Value
            Case "usepipeclass" : Return Content.UsePipeClass
            Case "roughness" : Return Content.Roughness.Value
            Case "schedule" : Return Content.Schedule
            Case "tailpipe" : Return Content.Tailpipe
            Case "thermalconductivity" : Return Content.ThermalConductivity.Value
            ' ThermalConductivity and WallThermalConductivity both read the wall conductivity
            ' input, so the two names give the same value.
            Case "wallthermalconductivity" : Return Content.ThermalConductivity.Value
            Case "wallthickness" : Return Content.WallThickness.Value
            Case "windspeed" : Return Content.WindVelocity.Value
            Case "dampingfactor" : Return Content.DampingFactor.Value
            ' Elements is read through GetElements, while the setter writes the Elements value.
            Case "elements" : Return Content.GetElements
            Case "externalmedium" : Return Content.ExternalMedium
            Case "fittingroughness" : Return Content.RoughnessForFitting.Value
            Case "frictionmethod" : Return Content.FrictionFactorMethod
            Case "horizontal" : Return Content.HorizontalPipes
            Case "inclined" : Return Content.InclinedPipes
            Case "radiativeexternal" : Return Content.ExternalRadiativeHTC
            Case "vertical" : Return Content.VerticalPipes
            Case Else
                Return MyBase.PropertyValue(propertyName)
        End Select
    End Function
    ''' <summary>
    ''' Scenario reads cover only the stored result names listed here. Inputs and SPL are not
    ''' listed, so for a chosen scenario they return -32767.0 through Case Else.
    ''' </summary>
    Private Function GetPropertyValueByScenario(ByVal propertyName As String, ByVal selectedscenario As Scenario, ByVal index As Integer, ByVal index2 As Integer) As Object
        If selectedscenario IsNot Nothing Then
            ' Results are looked up by the pipe's UID. A scenario with no result for this pipe
            ' gives Nothing and ends at the final -32767.0.
            Dim res As Result = selectedscenario.GetResult(Content.UID)
            If res IsNot Nothing Then

                Select Case propertyName.ToLower
                    Case "accelerationpressuredrop", "duty", "elevationpressuredrop", "energy", "equivalentlength", "externalheattransfercoefficient", "externalradiativeheattransfercoefficient", "externaltemperature", "fittingspressuredrop", "flowregime", "frictionfactor", "machnumber", "massflow", "molarflow", "noise", "overallheattransfercoefficient", "pressuredrop", "ratedmassflow", "reynoldsnumber", "rhov2", "staticpressure", "temperature", "totalpressure", "velocity", "vapourfraction", "walltemperature"
                        Return GetResultValue(PropertyName, res, index)
                    Case "molefractions"
                        ' As for scenario zero, this returns the composition array of that end and
                        ' phase, or -32767.0 if the phase is absent.
                        If res.Phase(index, index2) Is Nothing Then Return -32767.0
                        Return res.Phase(index, index2).Composition.FractionArray
                    Case "density", "enthalpy", "entropy", "heatcapacity", "molecularweight", "phasefraction", "surfacetension", "viscosity", "zfactor"
                        Return GetPhaseValue(PropertyName, res, index, index2)
                    Case Else
                        Return -32767.0
                End Select
            End If
        End If
        ' Reached when the scenario is Nothing or holds no result for this pipe.
        Return -32767.0
    End Function

    ''' <summary>
    ''' Maps a result name to a field of resobj. Fields indexed by endindex hold one value per end,
    ''' and the rest hold a single value for the whole pipe. A missing resobj or an unknown name
    ''' gives -32767.0.
    ''' </summary>
    Private Function GetResultValue(ByVal PropertyName As String, ByVal resobj As Result, ByVal endindex As Integer) As Object
        If resobj IsNot Nothing Then
            Select Case PropertyName.ToLower
                Case "accelerationpressuredrop" : Return resobj.dp_A.Value
                Case "duty" : Return resobj.Duty.Value
                Case "elevationpressuredrop" : Return resobj.dp_E.Value
                Case "energy" : Return resobj.Energy(endindex).Value
                Case "equivalentlength" : Return resobj.Equivlength.Value
                Case "externalheattransfercoefficient" : Return resobj.HtcConvExternal.Value
                Case "externalradiativeheattransfercoefficient" : Return resobj.HtcRadExt.Value
                Case "externaltemperature" : Return resobj.ExtTemperature.Value
                Case "fittingspressuredrop" : Return resobj.Dp_Fittings.Value
                ' FlowRegime, FrictionFactor and PresDrop are returned as stored, without .Value,
                ' unlike most entries here.
                Case "flowregime" : Return resobj.FlowRegime(endindex)
                Case "frictionfactor" : Return resobj.FrictionFactor
                Case "machnumber" : Return resobj.MachNo(endindex).Value
                Case "massflow" : Return resobj.MassFlow.Value
                Case "molarflow" : Return resobj.MolarFlow.Value
                Case "noise" : Return resobj.Noise.Value
                Case "overallheattransfercoefficient" : Return resobj.HtcOverall.Value
                Case "pressuredrop" : Return resobj.PresDrop
                Case "ratedmassflow" : Return resobj.RatedFlow.Value
                Case "reynoldsnumber" : Return resobj.Reynolds.Value
                Case "rhov2" : Return resobj.RhoV2(endindex).Value
                Case "staticpressure" : Return resobj.Pressure(endindex).Value
                Case "temperature" : Return resobj.Temperature(endindex).Value
                Case "totalpressure" : Return resobj.PresTotal(endindex).Value
                Case "velocity" : Return resobj.Velocity(endindex).Value
                Case "walltemperature" : Return resobj.WallTemperature.Value
                ' Vapour fraction is the fraction of phase slot 1 at the given end, so it matches
                ' PhaseFraction read with index2 set to 1. If that phase is absent the result is
                ' -32767.0.
                Case "vapourfraction"
                    If resobj.Phase(endindex, 1) Is Nothing Then
                        Return -32767.0
                    End If
                    Return resobj.Phase(endindex, 1).Fraction
                Case "spl"
                    ' SPL is only reachable for scenario zero, because the scenario path does not
                    ' list it.
                    Return resobj.SPL(endindex).Value
                Case Else
                    Return -32767.0
            End Select
        End If
        ' Reached only when resobj is Nothing. Every named case above returns earlier.
        Return -32767.0
    End Function
    ''' <summary>
    ''' Returns Double rather than Object, so Molwt, Fraction and Zfactor are widened to Double. The
    ''' phase is checked before the Select, so an absent phase, a missing resobj or a name not
    ''' listed here all give -32767.0.
    ''' </summary>
    Private Function GetPhaseValue(ByVal PropertyName As String, ByVal resobj As Result, ByVal endindex As Integer, ByVal phaseindex As Integer) As Double
        If resobj IsNot Nothing AndAlso resobj.Phase(endindex, phaseindex) IsNot Nothing Then
            Select Case PropertyName.ToLower
                Case "density" : Return resobj.Phase(endindex, phaseindex).Density.Value
                Case "enthalpy" : Return resobj.Phase(endindex, phaseindex).Enthalpy.Value
                Case "entropy" : Return resobj.Phase(endindex, phaseindex).Entropy.Value
                Case "heatcapacity" : Return resobj.Phase(endindex, phaseindex).HeatCap.Value
                Case "molecularweight" : Return resobj.Phase(endindex, phaseindex).Molwt
                Case "phasefraction" : Return resobj.Phase(endindex, phaseindex).Fraction
                Case "surfacetension" : Return resobj.Phase(endindex, phaseindex).SurfTen.Value
                Case "viscosity" : Return resobj.Phase(endindex, phaseindex).Viscosity.Value
                Case "zfactor" : Return resobj.Phase(endindex, phaseindex).Zfactor
            End Select
        End If
        Return -32767.0
    End Function

#End Region

End Class
