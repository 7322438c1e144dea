Imports HYSYS
Imports Xunit

Public Class ProfileTests

    ''' <summary>
    ''' Selecting pipe P1 by name runs the whole profile calculation; the test case's first pipe has
    ''' three points, given inner diameters 0.1, 0.08 and 0.02 here.
    ''' </summary>
    <Fact>
    Sub ProfileAlongSelectedPipe()
        Dim Case1 = NewCase()
        Case1.PipeSegments(0).ProfileInnerDiametersValue = {0.1, 0.08, 0.02}
        Dim Container = AddExtension(Case1)
        Container.SetVariable("ProfileSelectedPipe", "P1")

        ' The three profile points come back 50 apart along the pipe.
        Assert.Equal(New Double() {0, 50, 100}, Container.Var("ProfileLength").Values)
        Assert.Equal({"Single Phase", "Single Phase", "Single Phase"}, Container.Var("ProfileRegime").Values)
        Assert.Equal(347.19, Container.Var("ProfileSpeedSnd").Values(2), 2)
        ' Mach number is velocity over speed of sound: 63.66 / 347.19 gives the 0.18336 checked
        ' below.
        Assert.Equal(63.66, Container.Var("ProfileVelocity").Values(0), 2)
        Assert.Equal(109.42, Container.Var("ProfileVelocity").Values(1), 2)
        Dim MachNos As Double() = Container.Var("ProfileMachNo").Values
        Assert.Equal(0.18336, MachNos(0), 5)
        ' The narrowest point, diameter 0.02, runs above Mach 5, so it is the highest Mach and
        ' sets FlowChoked to 1.
        Assert.Equal(5.5009, MachNos(2), 4)
        Assert.Equal(MachNos(2), Container.Var("ProfileHighestMach").Value)
        Assert.Equal(1.0, Container.Var("FlowChoked").Value)
        Assert.Empty(Container.Descriptions())

        ' Assert.Same checks that the plot's data set is bound to the container's own variable
        ' objects, not to copies of their values.
        Dim DataSet = Container.Plots("ThePlot").DataSets(1)
        Assert.Same(Container.Var("ProfileLength"), DataSet.XData)
        Assert.Same(Container.Var("ProfileVelocity"), DataSet.YData)
        Assert.Equal("Profile Plot for Pipe: P1", Container.Plots("ThePlot").TitleData)
    End Sub

    <Fact>
    Sub NoPipeOrUnsolvedPipeEmptiesTheProfile()
        Dim Case1 = NewCase()
        Dim Container = AddExtension(Case1)
        Container.SetVariable("ProfileSelectedPipe", "P1")
        Assert.Equal(3, Container.Var("ProfileMachNo").Values.Length)

        ' Marking the pipe unsolved changes nothing until RefreshCalcs reruns the calculation.
        Case1.PipeSegments(0).IsSolved = False
        Container.SetVariable("RefreshCalcs")
        Assert.Equal({"Pipe not Solved"}, Container.Descriptions())
        For Each Tag In {"ProfileLength", "ProfileRegime", "ProfileSpeedSnd", "ProfileVelocity", "ProfileMachNo"}
            Assert.Empty(Container.Var(Tag).Values)
        Next
        ' Once the profile is cleared, the highest Mach reads -32767 and FlowChoked drops back to
        ' 0.
        Assert.Equal(-32767.0, Container.Var("ProfileHighestMach").Value)
        Assert.Equal(0.0, Container.Var("FlowChoked").Value)

        ' P3 is not a pipe segment; the expected text keeps its trailing space, and the match must
        ' be exact.
        Container.SetVariable("ProfileSelectedPipe", "P3")
        Assert.Equal({"Pipe Segment Required "}, Container.Descriptions())
        Assert.Empty(Container.Var("ProfileMachNo").Values)
    End Sub

    <Fact>
    Sub PointsThatAreNotSinglePhaseOrHaveNoDiameterGetNoMachNumber()
        Dim Case1 = NewCase()
        ' One fault per point: point 0 has no diameter, point 1 is half vapour, and point 2 still
        ' needs a flash.
        With Case1.PipeSegments(0)
            .ProfileInnerDiametersValue(0) = -32767
            .ProfileFluids(1).VapourFractionValue = 0.5
            .ProfileFluids(2).FlashStatus = FlashStatus_enum.fsFlashNeeded
        End With
        Dim Container = AddExtension(Case1)
        Container.SetVariable("ProfileSelectedPipe", "P1")

        Assert.Equal({"Single Phase", "Two Phase", "Not Specified"}, Container.Var("ProfileRegime").Values)
        ' Speed of sound is still found at point 0, which lacks only a diameter.
        Assert.Equal(347.19, Container.Var("ProfileSpeedSnd").Values(0), 2)
        ' No point yields a velocity or Mach number, so every entry holds -32767 and the highest
        ' Mach is empty too.
        Assert.Equal(New Double() {-32767, -32767, -32767}, Container.Var("ProfileMachNo").Values)
        Assert.Equal(New Double() {-32767, -32767, -32767}, Container.Var("ProfileVelocity").Values)
        Assert.Equal(-32767.0, Container.Var("ProfileHighestMach").Value)
        ' Both status conditions are checked as whole tuples, in this order.
        Assert.Equal({Tuple.Create(2, 7, "Errors When Calculating Mach Numbers"), Tuple.Create(2, 8, "Some points two phase - No Mach No Calculated")},
                     Container.Status().Conditions)
    End Sub

    <Fact>
    Sub EachPlotTypeBindsItsDataSetsAndViewPlotOpensTheView()
        Dim Container = AddExtension(NewCase())
        ' Expected data set names and bound variable tags for plot types 0 to 3; type 2 plots
        ' velocity and speed of sound together.
        Dim Expected = {({"Velocity"}, {"ProfileVelocity"}), ({"Speed of Sound"}, {"ProfileSpeedSnd"}),
                        ({"Velocity", "Speed of Sound"}, {"ProfileVelocity", "ProfileSpeedSnd"}), ({"Mach Number"}, {"ProfileMachNo"})}
        For PlotType = 0 To 3
            Container.SetVariable("PlotType", PlotType)
            ' Each plot type rebuilds the data sets of the same plot, and every one keeps
            ' ProfileLength as its x axis.
            Dim DataSets = Container.Plots("ThePlot").DataSets.Values
            Assert.Equal(Expected(PlotType).Item1, DataSets.Select(Function(DataSet) DataSet.Name))
            Assert.Equal(Expected(PlotType).Item2.Select(Function(Tag) Container.Var(Tag)), DataSets.Select(Function(DataSet) DataSet.YData))
            Assert.All(DataSets, Sub(DataSet) Assert.Same(Container.Var("ProfileLength"), DataSet.XData))
        Next

        Container.SetVariable("ViewPlot")
        Assert.Equal({"ProfilePlot"}, Container.OpenedViews)
    End Sub

End Class
