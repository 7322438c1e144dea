Imports HYSYS

''' <summary>Plays the host's part: adds the extension to the example's case and prints each mode's results.</summary>
Module Program

    ''' <summary>
    ''' Each SetVariable call plays a user's edit. It passes the variable to the extension's
    ''' VariableChanged and runs Execute only if the extension asked for a solve. So every result
    ''' below is read after the edit has been handled.
    ''' </summary>
    Sub Main()
        Dim Case1 = NewCase()
        ' mach20.edf must sit beside the executable. The constructor throws if a line in it names
        ' an unknown variable type.
        Dim Container As New ExtnUnitOperationContainer(Case1, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mach20.edf"))
        ' Gives back the raw variable object, so members such as Value and Values are late bound.
        ' Each read fetches the current array, which matters because SetBounds replaces it.
        Dim Var = Function(Tag As String) Container.FindVariable(Tag).Variable
        ' False adds a new unit operation rather than reopening a saved case.
        Container.Initialize(False)

        Console.WriteLine("Pipe segments: " & String.Join(", ", CType(Var("PipesList").Values, String())))

        Console.WriteLine("Mode 0, profile along P1")
        Container.SetVariable("ProfileSelectedPipe", "P1")
        Console.WriteLine("Length (m)  Regime        Speed of sound (m/s)  Velocity (m/s)  Mach No.")
        ' The other four profile arrays are read at the same index. Mode 0 sizes all five to the
        ' same point count, so they stay aligned.
        For Point = 0 To Var("ProfileLength").Values.Length - 1
            Console.WriteLine("{0,-11} {1,-13} {2,-21:0.00} {3,-15:0.00} {4:0.00000}", Var("ProfileLength").Values(Point),
                              Var("ProfileRegime").Values(Point), Var("ProfileSpeedSnd").Values(Point),
                              Var("ProfileVelocity").Values(Point), Var("ProfileMachNo").Values(Point))
        Next
        ' FlowChoked is 1 only when the highest Mach number is 1 or more.
        Console.WriteLine("Highest Mach No.: {0:0.00000}, flow choked: {1}", Var("ProfileHighestMach").Value, Var("FlowChoked").Value)
        PrintStatus(Container)

        Console.WriteLine("Mode 1, stream Feed, inner diameter from a connected pipe segment")
        ' CalcStream is an object variable, so the host stores the stream in its Object rather
        ' than its Value.
        Container.SetVariable("CalcStream", Case1.PipeSegments(0).FeedStream)
        Container.SetVariable("Page", 1)
        Console.WriteLine("Inner diameter {0} m from {1}", Var("IntDia").Value, Var("ConnectedPipeSegData").Value)
        Console.WriteLine("Speed of sound {0:0.00} m/s, mean velocity {1:0.00} m/s, Mach No. {2:0.00000}",
                          Var("CalcStreamSpeedSnd").Value, Var("CalcStreamMeanVel").Value, Var("CalcStreamMachNo").Value)
        PrintStatus(Container)

        Console.WriteLine("Mode 2, report for all pipe segments")
        Container.SetVariable("Page", 2)
        ' 1 reports every pipe segment instead of the one selected.
        Container.SetVariable("SingleOrAllPipesSelector", 1)
        Console.Write(Var("PipeSegOutputText").Value)
        PrintStatus(Container)

        Container.Delete()
    End Sub

    Private Sub PrintStatus(Container As ExtnUnitOperationContainer)
        ' Status asks the extension afresh on every call, so only the conditions of the latest
        ' query are printed.
        For Each Condition In Container.Status().Conditions
            Console.WriteLine("Status: level {0}, ID {1}: {2}", Condition.Item1, Condition.Item2, Condition.Item3)
        Next
        Console.WriteLine()
    End Sub

End Module
