Imports HYSYS
Imports Xunit

Public Class ExtensionTests

    <Fact>
    Sub NewInstanceWritesDefaultsAndReopenedCaseKeepsInputs()
        Dim Container = AddExtension(NewCase())
        ' The tags are listed in the same order as the expected defaults. Only
        ' FindConnectedPipeSegs starts at 1.
        Dim Tags = {"PipeOutputUnits", "FindConnectedPipeSegs", "CalcMode", "Page", "SingleOrAllPipesSelector", "PlotType", "FlowChoked"}
        Assert.Equal(New Double() {0, 1, 0, 0, 0, 0, 0}, Tags.Select(Function(Tag) CDbl(Container.Var(Tag).Value)))
        ' Pipe names are listed in flowsheet order.
        Assert.Equal({"P1", "P2"}, Container.Var("PipesList").Values)
        Assert.Equal("ThePlot", Container.Var("APlot").Value)
        Assert.True(Container.Plots.ContainsKey("ThePlot"))

        ' Initialize(True) makes a new extension on the same variables. After Page 3, the reopened
        ' case shows Page 2, in step with CalcMode 2, and it keeps the unit choice.
        Container.SetVariable("PipeOutputUnits", 1)
        Container.SetVariable("Page", 2)
        Container.SetVariable("Page", 3)
        Container.Initialize(True)
        Assert.Equal(1.0, Container.Var("PipeOutputUnits").Value)
        Assert.Equal(2.0, Container.Var("CalcMode").Value)
        Assert.Equal(2.0, Container.Var("Page").Value)
    End Sub

    <Fact>
    Sub PagesSetTheModeAndEachLinkIsKeptOnlyInItsMode()
        Dim Case1 = NewCase()
        Dim Container = AddExtension(Case1)
        ' Both links are set before any page change. Each later check can then show the other
        ' mode's link cleared.
        Container.SetVariable("ProfileSelectedPipe", "P1")
        Container.SetVariable("CalcStream", Case1.PipeSegments(0).FeedStream)

        Container.SetVariable("Page", 1)
        Assert.Equal(1.0, Container.Var("CalcMode").Value)
        Assert.Null(Container.Var("ProfilePipeObj").Object)
        Assert.Same(Case1.PipeSegments(0).FeedStream, Container.Var("CalcStreamLink").Object)

        Container.SetVariable("Page", 2)
        ' Page 3 leaves the mode at 2, just as in the first test.
        Container.SetVariable("Page", 3)
        Assert.Equal(2.0, Container.Var("CalcMode").Value)
        Assert.Null(Container.Var("ProfilePipeObj").Object)
        Assert.Null(Container.Var("CalcStreamLink").Object)

        ' Back on page 0, the pipe object is found again from the kept ProfileSelectedPipe name.
        ' The stream link stays cleared.
        Container.SetVariable("Page", 0)
        Assert.Equal(0.0, Container.Var("CalcMode").Value)
        Assert.Same(Case1.PipeSegments(0), Container.Var("ProfilePipeObj").Object)
        Assert.Null(Container.Var("CalcStreamLink").Object)
    End Sub

    <Fact>
    Sub RefreshDropsARemovedPipeAndResetsItsSelection()
        Dim Case1 = NewCase()
        Dim Container = AddExtension(Case1)
        Container.SetVariable("Page", 2)
        Container.SetVariable("SelectedPipe", "P2")
        Container.SetVariable("ProfileSelectedPipe", "P2")
        Assert.Empty(Container.Descriptions())

        Case1.PipeSegments.RemoveAt(1)
        ' Passing no value plays a button press: the host only calls VariableChanged and any solve
        ' it asks for.
        Container.SetVariable("RefreshCalcs")
        Assert.Equal({"P1"}, Container.Var("PipesList").Values)
        Assert.Equal("", Container.Var("SelectedPipe").Value)
        Assert.Equal("", Container.Var("ProfileSelectedPipe").Value)
        ' The expected description ends in a space, and it is matched exactly.
        Assert.Equal({"Pipe Segment Required "}, Container.Descriptions())
    End Sub

    <Fact>
    Sub StatusReportsEachConditionAndSolveCompletesOnlyWithout()
        Dim Case1 = NewCase()
        Dim Container = AddExtension(Case1)
        Container.SetVariable("CalcStream", Case1.PipeSegments(0).FeedStream)
        Container.SetVariable("Page", 1)
        ' This is the count of completed solves so far. The later checks compare against it.
        Dim Completed = Container.SolveCompleteCount
        Assert.Empty(Container.Status().Conditions)
        ' The Feed's 0.5 m3/s at P1's 0.1 m inlet gives 0.5 / (π·0.1²/4) = 63.66 m/s, checked to
        ' two decimals.
        Assert.Equal(63.66, Container.Var("CalcStreamMeanVel").Value, 2)

        ' While ignored, the status holds only the ignored condition, and the three results read
        ' back as the erased value.
        Container.ExtensionInterface.IsIgnored = True
        Assert.Equal({Tuple.Create(1, 10, "Ignored")}, Container.Status().Conditions)
        Assert.Equal(-32767.0, Container.Var("CalcStreamSpeedSnd").Value)
        Assert.Equal(-32767.0, Container.Var("CalcStreamMeanVel").Value)
        Assert.Equal(-32767.0, Container.Var("CalcStreamMachNo").Value)
        Container.ExtensionInterface.IsIgnored = False

        ' A vapour fraction of 0.5 makes the feed two-phase. The status reports it and no solve is
        ' completed.
        Case1.PipeSegments(0).FeedStream.Fluid.VapourFractionValue = 0.5
        Container.SetVariable("RefreshCalcs")
        Assert.Equal({Tuple.Create(2, 5, "Multi-phase stream")}, Container.Status().Conditions)
        Assert.Equal(Completed, Container.SolveCompleteCount)

        ' Back to all vapour, the refresh completes exactly one more solve.
        Case1.PipeSegments(0).FeedStream.Fluid.VapourFractionValue = 1
        Container.SetVariable("RefreshCalcs")
        Assert.Equal(Completed + 1, Container.SolveCompleteCount)
    End Sub

    <Fact>
    Sub DeletingTheUnitOperationDeletesThePlot()
        Dim Container = AddExtension(NewCase())
        ' Deleting terminates the extension, and the test checks that its plot is gone.
        Container.Delete()
        Assert.False(Container.Plots.ContainsKey("ThePlot"))
    End Sub

End Class
