Imports FlarenetFramework

''' <summary>
''' Starts the library as a caller does: initialise behind the licence check, build a small
''' network (a relief valve, a pipe and a flare tip), rate it, print the back pressure and save.
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        If Not FlarenetApplication.Initialize() Then
            Console.WriteLine("The licence was refused: FlarenetApplication.Initialize returned False.")
            Return 1
        End If
        Dim app = FlarenetApplication.Instance
        ' No UI: a plain context, taken by the new case's solver, posts its status lists.
        Threading.SynchronizationContext.SetSynchronizationContext(New Threading.SynchronizationContext())
        app.CreateNewCase()
        app.CurrentCase.SetCurrentUnit(Common.en_Units.Metric)
        app.CreateNewComponent(New Component(1, 16.043, "Methane", "74-82-8", "HC", 0, 35.7, 0, 0, 0, 0, 111.7, 0.011, 0.011, 45.99, 1, 300, 190.56, 0.099, 0.099, -32767, -32767, 19.5, 802600))

        Dim valve = CType(app.CreateNewUnitOperationObject(Nothing, GetType(ReliefValve)), ReliefValve)
        Dim pipe = CType(app.CreateNewUnitOperationObject(Nothing, GetType(Pipe)), Pipe)
        Dim tip = CType(app.CreateNewUnitOperationObject(Nothing, GetType(FlareTip)), FlareTip)
        pipe.AddConnection(ConnectionPosition.AtStartPoint, New ConnectionInfo(ConnectionPosition.AtStartPoint, valve))
        pipe.AddConnection(ConnectionPosition.AtEndPoint, New ConnectionInfo(ConnectionPosition.AtStartPoint, tip))
        pipe.Length.Value = 100
        pipe.InternalDiameter.Value = 154.08
        tip.Diameter.Value = 154.08
        With valve.SrcData
            .MassFlow.Value = 20000
            .InletTemp.Value = 40
            .InletPressure.Value = 20
            .Composition(0) = 1.0
        End With

        app.GetSolver().RunRating()
        Console.WriteLine("{0}: back pressure {1:F3} bar", valve.Name, valve.SrcData.PresCalc.Value)
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "example.fnwx")
        app.SaveToFile(file)
        Console.WriteLine("Saved {0}", file)
        FlarenetApplication.Terminate()
        Return 0
    End Function

End Module
