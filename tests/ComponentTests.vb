Imports Xunit
Imports FlarenetFramework

''' <summary>
''' Components from the database, hypotheticals, combining, kij, property system, source flash.
''' </summary>
Public Class ComponentTests

    ''' <summary>Adds a database component the way a caller builds it from the component tables.</summary>
    Private Shared Function AddLibraryComponent(ByVal app As FlarenetApplication, ByVal name As String) As Component
        ' The row is found by name in the component table. A name with no row leaves Select with
        ' an empty array, so the (0) index throws rather than returning Nothing.
        Dim id As Integer = CInt(DataServices.ComponentDataService.GetComponentTable().Select("name='" & name & "'")(0)("id"))
        Dim p = DataServices.nativePropertyBank.PropValuesById(id)
        ' The component type comes from a second table, the import property-value table, and is
        ' keyed by the id found above rather than by name.
        Dim type As String = CStr(DataServices.ComponentDataService.GetPropertyValueTableForImport().Select("id=" & id)(0)("Type"))
        ' The constructor takes its values by position, so the order of the property-bank fields
        ' here must match the Component constructor's parameter list.
        Dim c As New Component(id, p.Molwt, name, DataServices.nativePropertyBank.CASNById(id), type, p.HiA, p.HiB, p.HiC, p.HiD, p.HiE, p.HiF,
                               p.NBP, p.Omega, p.OmegaSRK, p.Pc, p.Scoef, p.StdDensity, p.Tc, p.Vc, p.Vchar, p.ViscA, p.ViscB, p.Watson, p.HeatOfCombustion)
        ' Registering through the application extends sources that already exist: the test below
        ' adds Water after its source is made and still finds three fractions.
        app.CreateNewComponent(c)
        Return c
    End Function

    ''' <summary>The source data of a new relief valve, with a mole-fraction composition.</summary>
    Private Shared Function NewSource(ByVal app As FlarenetApplication, ParamArray fractions As Double()) As SourceData
        ' Creating the valve through the application is what gives the current scenario a
        ' SourceData for the valve's UID, which is read on the next line.
        Dim valve = CType(app.CreateNewUnitOperationObject(Nothing, GetType(ReliefValve)), ReliefValve)
        Dim sd As SourceData = app.GetCurrentScenario().GetSourceData(valve.UID)
        ' The basis is set before any fraction, so the values written next are taken as mole
        ' fractions.
        sd.Composition.Basis.Value = Common.en_Basis.MoleFractions
        ' Fraction i goes to the i-th component in registration order.
        For i As Integer = 0 To fractions.Length - 1
            sd.Composition(i) = fractions(i)
        Next
        Return sd
    End Function

    <Fact>
    Public Sub LibraryComponentsShowTheirDataAndRemovalKeepsCompositionsInStep()
        Dim app = StartWithNewCase()
        Dim methane = AddLibraryComponent(app, "Methane")
        Dim propane = AddLibraryComponent(app, "Propane")
        ' The source is made with two components, before Water exists, so Water's fraction starts
        ' at zero.
        Dim sd = NewSource(app, 0.6, 0.4)
        AddLibraryComponent(app, "Water")
        Assert.Equal({"Methane", "Propane", "Water"}, app.GetComponents().Select(Function(c) c.Name).ToArray())
        ' Tc.InternalValue is in degrees Celsius, so 273.15 is added to compare with 190.56 K.
        Assert.Equal(190.56, methane.Tc.InternalValue + 273.15, 2)
        ' Pc.InternalValue is in kPa here; the Hydraulics package later holds the same methane
        ' value as 4599000 Pa.
        Assert.Equal(4599.0, methane.Pc.InternalValue, 1)
        Assert.Equal("74-82-8", methane.CASN)
        Assert.Equal(802600.0, methane.HeatOfCombustion, 0)
        Assert.Equal(3, sd.Composition.FractionArray.Length)
        ' The name rule refuses a second "methane".
        Assert.NotEqual("", New Component(True).Validate("Name", "methane"))

        ' Removing a component also trims the BIP matrices and every source composition, as the
        ' next three asserts check.
        app.CurrentCase.CompManager.RemoveComponent(app.CurrentCase.PropertySource, propane)
        Assert.Equal(2, app.GetComponents().Count)
        Assert.Equal(2, app.CurrentCase.GetBIP().KijPR.GetLength(0))
        ' Methane 0.6 and Water 0 remain once Propane's 0.4 is dropped, and renormalising gives
        ' 0.6 / 0.6 = 1.0 and 0 / 0.6 = 0.
        Assert.Equal({1.0, 0.0}, sd.Composition.FractionArray)
    End Sub

    <Fact>
    Public Sub HypotheticalGetsItsCriticalPropertiesEstimated()
        Dim app = StartWithNewCase()
        Dim h As New Component(True, "C7+")
        h.MolWt = 100.2
        h.NBP.Value = 371.6          ' K
        h.StdDensity.Value = 687.8   ' kg/m3
        ' With only MolWt, NBP and StdDensity set, EstimateUnknown must fill in the critical
        ' properties, acentric factor, Vchar and viscosity coefficients and report success.
        Assert.True(h.EstimateUnknown())
        h.ValidateHypoData()
        Assert.InRange(h.Tc.Value, 520.0, 560.0)       ' n-heptane: 540 K
        Assert.InRange(h.Pc.Value, 25.0, 31.0)         ' 27.4 bar
        Assert.InRange(h.Omega, 0.3, 0.4)              ' 0.35
        Assert.InRange(h.Vchar.InternalValue, 0.38, 0.48)
        Assert.True(h.ViscA > 0 AndAlso h.ViscB > 0)
        app.CreateNewComponent(h)
        Assert.Equal(10001, h.UniqueID)
        ' Once registered, the hypothetical is not compared against itself, so repeating the
        ' validation does not throw.
        h.ValidateHypoData()                           ' its own name is no clash
        Dim nameMessage = FnetResources.ResourcesMessage.Message_Invalid_Hypo_Name
        ' A blank name and "c7+", which differs from the registered "C7+" only in case, both fail
        ' with the same invalid-name message.
        Assert.Equal(nameMessage, Assert.Throws(Of Exceptions.DataInvalidException)(Sub() Call New Component(True, " ").ValidateHypoData()).Message)
        Assert.Equal(nameMessage, Assert.Throws(Of Exceptions.DataInvalidException)(Sub() Call New Component(True, "c7+").ValidateHypoData()).Message)

        ' The API methods chosen: a second C7+ gets their Tc and Pc.
        app.CurrentCase.CompManager.TcMethod = Common.en_TcEstimate.TceApi
        ' The estimate methods live on the component manager and apply to components estimated
        ' after this point; h keeps its earlier values.
        app.CurrentCase.CompManager.PcMethod = Common.en_PcEstimate.PceApi
        Dim api As New Component(True, "C7 API")
        api.MolWt = 100.2
        api.NBP.Value = 371.6
        api.StdDensity.Value = 687.8
        Assert.True(api.EstimateUnknown())
        Assert.Equal(542.6, api.Tc.Value, 1)
        Assert.NotEqual(h.Pc.Value, api.Pc.Value)

        ' A MolWt of 1.0 with nothing else set must not pass validation.
        Dim bad As New Component(True, "Bad")
        bad.MolWt = 1.0
        Assert.Throws(Of Exceptions.DataInvalidException)(Sub() bad.ValidateHypoData())
    End Sub

    <Fact>
    Public Sub CombiningMergesTheFractionsIntoTheSelectedComponent()
        Dim app = StartWithNewCase()
        AddLibraryComponent(app, "Methane")
        Dim iC4 = AddLibraryComponent(app, "i-Butane")
        Dim nC4 = AddLibraryComponent(app, "n-Butane")
        Dim sd = NewSource(app, 0.5, 0.2, 0.3)
        ' i-Butane is folded into n-Butane: 0.2 + 0.3 = 0.5, which ends up at index 1 once
        ' i-Butane's slot is removed.
        app.CurrentCase.CompManager.CombineComponents(nC4, {iC4}, 1)
        Assert.Equal({"Methane", "n-Butane"}, app.GetComponents().Select(Function(c) c.Name).ToArray())
        Assert.Equal(0.5, sd.Composition(1), 6)
    End Sub

    <Fact>
    Public Sub KijAreEstimatedAndHydrocarbonPairsZeroed()
        Dim app = StartWithNewCase()
        AddLibraryComponent(app, "Methane")
        AddLibraryComponent(app, "Propane")
        AddLibraryComponent(app, "Carbon Dioxide")
        Dim b = app.CurrentCase.GetBIP()
        ' AutoEstimateBIP must be on for ReCalculateKIJs to fill in estimated values.
        b.AutoEstimateBIP = True
        b.ReCalculateKIJs()
        Assert.InRange(b.KijPR(0, 1), 0.001, 0.05)     ' the critical-volume rule for two hydrocarbons
        Assert.Equal(b.KijPR(0, 1), b.KijPR(1, 0))
        Assert.Equal(0.1, b.KijSRK(0, 2))              ' CO2 - methane from the built-in table
        ' ZeroHC clears only hydrocarbon pairs: (0,1) becomes 0, while the CO2–methane pair (0,2)
        ' keeps 0.1.
        b.ZeroHC(0, 1)
        b.ZeroHC(0, 2)
        Assert.Equal(0.0, b.KijPR(0, 1))
        Assert.Equal(0.1, b.KijPR(0, 2))
        ' Recalculating first restores the estimates, so ZeroHCKIJs is shown to clear every
        ' hydrocarbon pair in one call.
        b.ReCalculateKIJs()
        b.ZeroHCKIJs()
        Assert.Equal(0.0, b.KijSRK(1, 0))
        Assert.Equal(0.1, b.KijSRK(2, 0))              ' CO2 - methane is kept
        ' H2S added after methane: its own rule on methane's density and boiling point. Removing
        ' it, the last component, keeps the other pairs.
        Dim methane = app.GetComponents()(0)
        AddLibraryComponent(app, "Hydrogen Sulphide")
        ' The added component takes index 3, and its pair with methane comes from skij on
        ' methane's internal density and boiling point.
        Assert.Equal(b.skij(54, methane.StdDensity.InternalValue, methane.NBP.InternalValue), b.KijPR(0, 3))
        app.CurrentCase.CompManager.RemoveComponent(app.CurrentCase.PropertySource, app.GetComponents()(3))
        Assert.Equal(0.1, b.KijSRK(2, 0))
    End Sub

    <Fact>
    Public Sub PropertySystemSwitchesWithTheHydraulicsEngineOnly()
        Dim app = StartWithNewCase()
        AddLibraryComponent(app, "Methane")
        AddLibraryComponent(app, "Propane")
        Dim s = app.GetSolver()
        ' Under the default solver the switch is refused; the property source stays Native and an
        ' error message is recorded.
        Assert.False(s.SwitchPropertySystem(Common.en_PropertySource.AspenProperties))
        Assert.Equal(Common.en_PropertySource.Native, app.CurrentCase.PropertySource)
        Assert.NotEmpty(app.CurrentCase.ErrorMessageManager.ErrorMessages())

        ' Switching to Aspen Properties is only accepted once the Hydra solver is chosen.
        app.SolverOption = Common.en_SolverOption.Hydra
        app.GetSolver().VLE = Solver.en_OptionsVLE.PengRobinson
        Dim native5 = NewSource(app, 0.7, 0.3)
        native5.InletTemp.Value = 40.0
        native5.InletPressure.Value = 5.0
        ' The native flash is done before switching, so its Z and density remain as the reference
        ' values.
        native5.Calculate()
        Assert.True(app.GetSolver().SwitchPropertySystem(Common.en_PropertySource.AspenProperties))
        Assert.IsType(Of AspenPropertyPackage)(app.CurrentCase.CompManager.ActivePropSystem)
        ' The same source flashed under Aspen Properties: a vapour of the same Z and density.
        Dim aspen5 = NewSource(app, 0.7, 0.3)
        aspen5.InletTemp.Value = 40.0
        aspen5.InletPressure.Value = 5.0
        aspen5.Calculate()
        Assert.Equal(1.0, aspen5.Quality)
        Assert.Equal(native5.Compressibility.Value, aspen5.Compressibility.Value, 3)
        Assert.Equal(native5.InletDensity.Value, aspen5.InletDensity.Value, 2)
        Assert.True(app.GetSolver().SwitchPropertySystem(Common.en_PropertySource.Native))
        ' Switching back regenerates a NativePropertyPackage, so the cast to that type must
        ' succeed.
        Dim native = CType(app.CurrentCase.CompManager.ActivePropSystem, NativePropertyPackage)
        ' The regenerated package holds the component data in Hydraulics units (Pa).
        Assert.Equal(4599000.0, native.CompInitStream(Solver.en_OptionsVLE.PengRobinson).GetPhaseByID(0).GetComponent(0).CriticalPressure.Value, 0)
    End Sub

    <Fact>
    Public Sub SourceFlashFollowsTheEquationOfState()
        Dim app = StartWithNewCase()
        AddLibraryComponent(app, "Methane")
        AddLibraryComponent(app, "Propane")
        AddLibraryComponent(app, "Water")
        app.GetSolver().VLE = Solver.en_OptionsVLE.PengRobinson
        Dim sd = NewSource(app, 0.7, 0.2, 0.1)
        sd.InletTemp.Value = 25.0
        sd.InletPressure.Value = 1.0
        sd.Calculate()
        ' Water condenses down to about its vapour pressure (3.17 kPa): V = 0.9 / (1 - 0.0317) = 0.929.
        Assert.InRange(sd.Quality, 0.92, 0.935)
        Dim rhoLow As Double = sd.InletDensity.Value
        ' At 30 bar with Z = 0.871 and Z near 1 at 1 bar, the density ratio is about 30 / 0.871 ≈
        ' 34.4, inside 30–38.
        sd.InletPressure.Value = 30.0
        sd.Calculate()
        Assert.InRange(sd.Quality, 0.88, 0.92)
        Assert.Equal(0.871, sd.Compressibility.Value, 2)     ' Peng-Robinson Z of the vapour (78 % methane)
        Assert.InRange(sd.InletDensity.Value / rhoLow, 30.0, 38.0)

        ' A subcooled spec: 10 C below the bubble point of propane at 10 bar (26.9 C), a liquid.
        Dim cold = NewSource(app, 0, 1, 0)
        cold.InletPressure.Value = 10.0
        ' With the Subcool spec, InletTemp means degrees below the bubble point, and the resulting
        ' temperature is read from Tempincalc: 26.9 − 10 = 16.9 °C.
        cold.InletTempSpec = Common.en_TemperatureSpec.Subcool
        cold.InletTemp.Value = 10.0
        cold.Calculate()
        Assert.InRange(cold.Tempincalc.Value, 15.0, 19.0)
        Assert.Equal(0.0, cold.Quality)

        ' An all-zero composition is still calculated, but it leaves enthalpy and quality at
        ' −32767.
        Dim empty = NewSource(app, 0, 0, 0)
        empty.Calculate()
        Assert.Equal(-32767.0, empty.Enthalpy.Value)
        Assert.Equal(-32767.0, empty.Quality)
    End Sub

End Class
