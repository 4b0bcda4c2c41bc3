Imports Xunit
Imports FlarenetFramework

''' <summary>
''' The session, notifications and building and editing the network.
''' </summary>
Public Class NetworkTests

    <Fact>
    Public Sub StartAndShutDown()
        Dim app = StartWithNewCase()
        ' A second Initialize while a session is already open returns False and leaves the shared
        ' Instance pointing at the same application.
        Assert.False(FlarenetApplication.Initialize())
        Assert.Same(app, FlarenetApplication.Instance)
        ' Terminate clears the shared Instance, which the next line checks by expecting Nothing.
        FlarenetApplication.Terminate()
        Assert.Null(FlarenetApplication.Instance)
    End Sub

    <Fact>
    Public Sub NotificationsReachTheirHandlers()
        Dim app = StartWithNewCase()
        Dim seen As New List(Of String)
        ' Every handler appends to one list, so the final assertion checks both that each
        ' notification fired and the order in which they fired.
        AddHandler app.NodeAdded, Sub(s, n) seen.Add("added " & n.Name)
        AddHandler app.NodeDeleted, Sub(s, n) seen.Add("deleted " & n.Name)
        AddHandler app.NodeUpdated, Sub(s, l) seen.Add("updated " & l(0).Name)
        AddHandler app.CurrentCase.CurrentScenarioChanged, Sub() seen.Add("scenario")
        ' Creating the pipe raises NodeAdded; in this new case it is named Pipe1, as the expected
        ' "added Pipe1" shows.
        Dim p = app.CreateNewUnitOperationObject(Me, GetType(Pipe))
        ' NodeUpdated delivers the changed nodes as a list, which is why its handler reads l(0).
        app.SubmitNodeChanges(Me, p)
        app.RemoveUnitOperationObject(Me, p)
        app.CurrentCase.SubmitCurrentScenarioChanges(Me)
        ' This message is sent before any worker is assigned, and the expected sequence has no
        ' entry for it, so it reaches no handler.
        BackgroundWorkerMessageTransmitter.SendMessage("ignored without a worker")
        Dim worker As New ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True}
        ' The parts passed to SendMessage arrive in UserState as a string array; the handler joins
        ' them with spaces, giving "Loading Components".
        AddHandler worker.ProgressChanged, Sub(s, e) seen.Add(String.Join(" ", CType(e.UserState, String())))
        BackgroundWorkerMessageTransmitter.Worker = worker
        Dim status As ChangeStatusBar.GoEditStatusEventHandler = Sub(v) seen.Add("status " & v(1))
        Dim messages As ErrorMessageManager.MessageUpdatedEventHandler = Sub() seen.Add("message")
        ' GoEditStatus and MessageUpdated are shared events, so these handlers are removed in
        ' Finally; left attached, they would keep writing into this list whenever other code
        ' raised them.
        AddHandler ChangeStatusBar.GoEditStatus, status
        AddHandler ErrorMessageManager.MessageUpdated, messages
        Try
            BackgroundWorkerMessageTransmitter.SendMessage("Loading", "Components")
            ' Update with {"0", "Edit"} raises GoEditStatus, and the handler records the second
            ' item as "status Edit".
            app.GetSolver().Update(New List(Of String) From {"0", "Edit"})
            ' Adding a warning raises MessageUpdated, recorded once as "message".
            app.CurrentCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.Warning, "w", Nothing))
        Finally
            ' Clearing Worker returns SendMessage to the no-worker case shown above.
            BackgroundWorkerMessageTransmitter.Worker = Nothing
            RemoveHandler ChangeStatusBar.GoEditStatus, status
            RemoveHandler ErrorMessageManager.MessageUpdated, messages
        End Try
        Assert.Equal({"added Pipe1", "updated Pipe1", "deleted Pipe1", "scenario", "Loading Components", "status Edit", "message"}, seen)
    End Sub

    <Fact>
    Public Sub AddEachKindOfUnitOperation()
        Dim app = StartWithNewCase()
        ' Ten types are created, one each; IsType checks the exact runtime type returned for each
        ' requested type.
        For Each t In {GetType(Pipe), GetType(Tee), GetType(Connector), GetType(OrificePlate), GetType(FlowBleed), GetType(ControlValve), GetType(ReliefValve), GetType(HorizontalSeparator), GetType(VerticalSeparator), GetType(FlareTip)}
            Assert.IsType(t, app.CreateNewUnitOperationObject(Nothing, t))
        Next
        ' Ten distinct names show that each new object receives its own name.
        Assert.Equal(10, app.GetUnitOps().Select(Function(u) u.Name).Distinct().Count())
        ' Of the ten objects, two add an entry to the scenario's source data and two to its
        ' separator data.
        Assert.Equal(2, app.GetCurrentScenario().SourceData.Count)
        Assert.Equal(2, app.GetCurrentScenario().SeparatorData.Count)
        Assert.True(app.GetCurrentScenario().Dirty)
        ' Names are numbered per type: with Pipe1 already present, the next pipe becomes Pipe2.
        Assert.Equal("Pipe2", app.CreateNewUnitOperationObject(Nothing, GetType(Pipe)).Name)
        ' A name made only of blanks is refused with an exception when the UnitOpManager is called
        ' directly.
        Assert.ThrowsAny(Of Exception)(Sub() app.CurrentCase.UnitOpManager.CreateNewUnitOperationObject(GetType(Pipe), "  "))
    End Sub

    <Fact>
    Public Sub EditAndValidateData()
        Dim app = StartWithNewCase()
        Dim n = BuildTestNetwork(app)
        ' Validate returns an empty string for an accepted value and a message otherwise; a node
        ' may be given a new name that nothing else uses.
        Assert.Equal("", n.Header.Validate("Name", "Header"))
        n.Header.Name = "Header"
        ' After the rename, "HEADER" is refused for another pipe, so the clash check ignores
        ' letter case.
        Assert.NotEqual("", n.Pipe1.Validate("Name", "HEADER"))
        ' A leading blank is refused here, and so is a 29-character name on the next line.
        Assert.NotEqual("", n.Pipe1.Validate("Name", " P"))
        Assert.NotEqual("", n.Pipe1.Validate("Name", New String("x"c, 29)))
        ' A pipe keeping its own current name is accepted.
        Assert.Equal("", n.Pipe1.Validate("Name", "Pipe1"))
        ' Length and elevation change are checked together, one message per value: a drop of 10 on
        ' a length of 10 passes, while a drop of 12 fails on the first entry.
        Assert.Equal({"", ""}, n.Header.Validate(BaseObject.LengthCoupledPropertiesKey, {"10", "-10"}))
        Assert.Equal("Absolute Elevation change cannot be larger than the pipe length.", n.Header.Validate(BaseObject.LengthCoupledPropertiesKey, {"10", "-12"})(0))
        ' For the relief-pressure pair {"10", "9"}, the MAWP violation message is returned in the
        ' second slot.
        Assert.Equal(FnetResources.ResourcesMessage.Message_MAWP_Violation, n.Valve1.Validate(BaseObject.ReliefPressureMABP, {"10", "9"})(1))
        n.Header.Length.Value = 120
        ' SetPropertyValue and GetPropertyValue reach a property by its name; an elevation change
        ' of 5 fits the length of 120 set just before.
        n.Header.SetPropertyValue("ElevationChange", 5.0)
        Assert.Equal(5.0, CDbl(n.Header.GetPropertyValue("ElevationChange")))
        Assert.Same(n.Header, app.CurrentCase.GetUnitOperationByUID(n.Header.UID))
        ' The test network has three pipes: Pipe1, Pipe2 and the header.
        Assert.Equal(3, app.CurrentCase.GetUnitOperations(Of Pipe)().Count())
    End Sub

    <Fact>
    Public Sub ConnectAndDisconnect()
        Dim app = StartWithNewCase()
        Dim n = BuildTestNetwork(app)
        Assert.True(n.Tee.IsFullConnected)
        Assert.Same(n.Pipe2, n.Tee.GetConnectionObjectByPosition(ConnectionPosition.AtBranch))
        Assert.Same(n.Tee, n.Header.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint))
        ' a pipe is offered only nodes with a free position
        Dim spare = app.CreateNewUnitOperationObject(Nothing, GetType(Pipe))
        ' The tip is already fully connected, so this link is not made: the spare pipe keeps no
        ' connections and is offered no node.
        n.Tip.AddConnection(ConnectionPosition.AtEndPoint, New ConnectionInfo(ConnectionPosition.AtStartPoint, spare))
        Assert.Equal(0, spare.ConnectedCount)
        Assert.Empty(spare.GetAvailableConnectionObjects(ConnectionPosition.AtStartPoint))
        ' Removing the header's end link frees the tip's position, so the tip becomes the only
        ' node offered to the spare pipe.
        n.Header.RemoveConnectionAt(ConnectionPosition.AtEndPoint)
        Assert.False(n.Tip.IsFullConnected)
        Assert.Equal({n.Tip}, spare.GetAvailableConnectionObjects(ConnectionPosition.AtStartPoint))
        ' an edit session marks the scenarios dirty only when a link changes
        app.CurrentCase.ScenManager.SetDirtyStatus(False)
        ' Connections are copied into an editing set; the link added between the two Save calls is
        ' committed on the second call, and because it changed, the scenario is marked dirty.
        n.Header.SaveConnectionsFromSavedToEditing()
        n.Header.AddConnection(ConnectionPosition.AtEndPoint, New ConnectionInfo(ConnectionPosition.AtStartPoint, n.Tip))
        n.Header.SaveConnectionsFromEditingToSaved()
        Assert.True(app.GetCurrentScenario().Dirty)
        Assert.True(n.Tip.IsFullConnected)
        ' Clearing the tip also drops the header's link to it, leaving the header connected only
        ' at its start.
        n.Tip.ClearConnection()
        Assert.Equal(1, n.Header.ConnectedCount)
    End Sub

    <Fact>
    Public Sub DeleteUnitOperation()
        Dim app = StartWithNewCase()
        Dim n = BuildTestNetwork(app)
        Dim s = app.GetCurrentScenario()
        ' A stored result for the header lets the test check that deletion also removes that
        ' result.
        s.UpdateResult(n.Header.UID, s.CreateResult(n.Header))
        ' Removing a node and a pipe detaches their neighbours and drops their scenario data:
        ' source data, scenario inputs and results.
        app.RemoveUnitOperationObject(Me, n.Valve1)
        app.RemoveUnitOperationObject(Me, n.Header)
        ' The network's seven objects less the two removed leave five.
        Assert.Equal(5, app.GetUnitOps().Count)
        Assert.Null(n.Pipe1.GetConnectionObjectByPosition(ConnectionPosition.AtStartPoint))
        Assert.Equal(0, n.Tip.ConnectedCount)
        Assert.Null(app.GetCurrentScenario().GetSourceData(n.Valve1.UID))
        Assert.Null(s.GetScenarioInputs(n.Header.UID))
        Assert.Empty(s.Results)
        ' Removing the header a second time changes nothing; the count stays at five.
        app.RemoveUnitOperationObject(Me, n.Header)
        Assert.Equal(5, app.GetUnitOps().Count)
    End Sub

    <Fact>
    Public Sub CloneAndCopy()
        Dim app = StartWithNewCase()
        Dim n = BuildTestNetwork(app)
        n.Pipe1.Length.Value = 42
        n.Pipe1.Fittings.Add(New Fitting(n.Pipe1, "Elbow") With {.KOffset = 0.2})
        n.Valve1.MAWP.Value = 700
        Dim copy = CType(app.CreateNewUnitOperationObject(Me, GetType(Pipe)), Pipe)
        ' CopyFrom with False copies data such as length and fittings but not name or links; the
        ' copy stays Pipe4 with no connections, and its copied fitting is renamed to it.
        Assert.True(copy.CopyFrom(n.Pipe1, False))
        Assert.Equal(42.0, copy.Length.Value)
        Assert.Equal("Pipe4", copy.Name)
        Assert.Equal(0, copy.ConnectedCount)
        Assert.Equal(0.2, copy.Fittings.Single().KOffset)
        Assert.Equal("Pipe4", copy.Fittings(0).PipeName)
        ' CopyFrom returns False when the source is of another type, here a tee.
        Assert.False(copy.CopyFrom(n.Tee, False))
        ' Unlike CopyFrom, Clone also keeps the source's UID.
        Dim c = CType(n.Pipe1.Clone(), Pipe)
        Assert.Equal(42.0, c.Length.Value)
        Assert.Equal(n.Pipe1.UID, c.UID)
        Dim v = CType(n.Valve1.Clone(), ReliefValve)
        Assert.Equal(700.0, v.MAWP.Value)
        Assert.Contains(GetType(Pipe), app.GetKnownTypeList())
    End Sub

    <Fact>
    Public Sub PropertyAccessByName()
        Dim app = StartWithNewCase()
        Dim n = BuildTestNetwork(app)
        Dim w = Wrappers.GetWrapper(n.Header)
        ' The wrapper sets properties by name: an unknown name such as Ignored still sets Ignore,
        ' and it reads back as 1.
        w("Length") = 25.0
        w("Ignored") = 1
        w("Name") = "Header"
        Assert.Equal(25.0, n.Header.Length.Value)
        Assert.True(n.Header.Ignore)
        Assert.Equal("Header", n.Header.Name)
        Assert.Equal(1, CInt(w("Ignored")))
        Assert.Contains("Length", w.PropertyNames)
        ' The scenario wrapper takes strings and parses them, so "0.4" sets HeadMach and "abc"
        ' throws DataInvalidException.
        Dim s = Wrappers.GetWrapper(app.GetCurrentScenario())
        Assert.Equal("Default Scenario", s("Name"))
        ' Preferences get no wrapper, so GetWrapper returns Nothing.
        Assert.Null(Wrappers.GetWrapper(app.CurrentCase.Preferences))
        s("HeadMach") = "0.4"
        Assert.Equal(0.4, app.GetCurrentScenario().HeadMach)
        Assert.Throws(Of Exceptions.DataInvalidException)(Sub() s("HeadMach") = "abc")
    End Sub

    <Fact>
    Public Sub Annotations()
        Dim app = StartWithNewCase()
        app.CurrentCase.GetAnnotations().AddAnnotation(New Annotation With {.Text = "Note", .Location = New Drawing.PointF(10, 20)})
        ' A blank annotation is kept, and after the save and reload it is shown as "<Empty>".
        app.CurrentCase.GetAnnotations().AddAnnotation(New Annotation With {.Text = " "})
        ' saved with the case
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "AnnotationsTest.fnwx")
        ' Opening the file just saved replaces the current case, so the annotations read below
        ' come from the file.
        app.SaveToFile(file)
        app.OpenFile(file)
        IO.File.Delete(file)
        Dim a = app.CurrentCase.GetAnnotations().Annotations
        Assert.Equal({"Note", "<Empty>"}, a.Select(Function(x) x.PfdText()))
        Assert.Equal(20.0F, CType(a(0).Clone(), Annotation).Location.Y)
    End Sub

    <Fact>
    Public Sub PipeSizesAndPipeClass()
        Dim app = StartWithNewCase()
        Dim n = BuildTestNetwork(app)
        Dim sizes = app.CurrentCase.PipeSizes
        Dim cs = sizes.AllPipeSizes.Where(Function(x) x.Material = Common.en_Material.CarbonSteel).ToList()
        Assert.NotEmpty(cs)
        Assert.Contains(sizes.AllPipeSizes, Function(x) x.Material = Common.en_Material.StainlessSteel)
        ' the class holds the smallest bore of each nominal size
        Dim nominal = cs.GroupBy(Function(x) x.Nominal).First(Function(g) g.Count() > 1)
        ' The pipe class is keyed by the trimmed nominal size together with the material.
        Dim key = New KeyValuePair(Of String, Common.en_Material)(nominal.Key.Trim, Common.en_Material.CarbonSteel)
        Assert.Equal(nominal.Min(Function(x) x.InternalDiameter.Value), sizes.PipeClassList(key).InternalDiameter.Value)
        ' The widest bore of this nominal size has a schedule other than the class's smallest-bore
        ' entry, so setting it is a real change.
        Dim wide = nominal.OrderByDescending(Function(x) x.InternalDiameter.Value).First()
        Dim changed As New List(Of String)
        Dim h As PipeSizeList.PipeSizeListUpdatedEventEventHandler = Sub(nm, mat) changed.Add(nm)
        AddHandler PipeSizeList.PipeSizeListUpdatedEvent, h
        Try
            ' The same schedule is set twice, yet changed ends up holding the nominal size once:
            ' only the first call raises the update event.
            sizes.SetPipeSizeSchedule(key.Key, Common.en_Material.CarbonSteel, wide.Schedule)
            sizes.SetPipeSizeSchedule(key.Key, Common.en_Material.CarbonSteel, wide.Schedule)
        Finally
            RemoveHandler PipeSizeList.PipeSizeListUpdatedEvent, h
        End Try
        Assert.Same(wide, sizes.PipeClassList(key))
        Assert.Equal({key.Key}, changed)
        ' The header takes its bore, wall thickness, schedule and nominal size from the chosen
        ' entry.
        n.Header.UpdateDataFromPipeSizeInfo(wide)
        Assert.Equal(wide.InternalDiameter.Value, n.Header.InternalDiameter.Value)
        Assert.Equal(wide.Thickness.Value, n.Header.WallThickness.Value)
        Assert.Equal(wide.Schedule, n.Header.Schedule)
        Assert.Equal(nominal.Key, n.Header.NominalDiameter)
    End Sub
End Class
