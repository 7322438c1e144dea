Imports HYSYS
Imports Xunit

Public Class StreamTests

    ''' <summary>
    ''' Adds the extension to the case, optionally types a diameter, then picks the stream and moves
    ''' to page 1; NaN for IntDia means no diameter is typed, which leaves connected-pipe lookup as
    ''' AddExtension set it.
    ''' </summary>
    Private Function SolveStream(Case1 As Flowsheet, Stream As ProcessStream, Optional IntDia As Double = Double.NaN) As ExtnUnitOperationContainer
        Dim Container = AddExtension(Case1)
        If Not Double.IsNaN(IntDia) Then
            ' With a typed diameter, FindConnectedPipeSegs is set to 0 before IntDia is written.
            Container.SetVariable("FindConnectedPipeSegs", 0)
            Container.SetVariable("IntDia", IntDia)
        End If
        Container.SetVariable("CalcStream", Stream)
        Container.SetVariable("Page", 1)
        Return Container
    End Function

    <Fact>
    Sub TypedDiameterGivesSpeedOfSoundVelocityAndMachNumber()
        Dim Case1 = NewCase()
        Dim Container = SolveStream(Case1, New ProcessStream With {.name = "Air", .Fluid = GasFluid(0.2)}, 0.05)
        Assert.Equal(347.19, Container.Var("CalcStreamSpeedSnd").Value, 2)
        ' 101.86 / 347.19 gives the Mach number 0.29338; with a typed diameter the connected pipe
        ' text stays empty.
        Assert.Equal(101.86, Container.Var("CalcStreamMeanVel").Value, 2)
        Assert.Equal(0.29338, Container.Var("CalcStreamMachNo").Value, 5)
        Assert.Equal("", Container.Var("ConnectedPipeSegData").Value)
        Assert.Empty(Container.Descriptions())
    End Sub

    <Fact>
    Sub StreamChecksRaiseTheirConditions()
        ' Each check below uses a fresh case and expects exactly one condition: no stream, a fluid
        ' that still needs a flash, a zero diameter, and a vapour fraction of 0.5.
        Dim Stream = Function(Fluid As Fluid) New ProcessStream With {.name = "S", .Fluid = Fluid}
        Assert.Equal({"Stream Required"}, SolveStream(NewCase(), Nothing, 0.1).Descriptions())

        Dim Unflashed = GasFluid(0.5)
        Unflashed.FlashStatus = FlashStatus_enum.fsFlashNeeded
        Assert.Equal({"Stream not fully specified"}, SolveStream(NewCase(), Stream(Unflashed), 0.1).Descriptions())

        Assert.Equal({"Internal Diameter must be > 0"}, SolveStream(NewCase(), Stream(GasFluid(0.5)), 0).Descriptions())

        Dim TwoPhase = GasFluid(0.5)
        TwoPhase.VapourFractionValue = 0.5
        Assert.Equal({"Multi-phase stream"}, SolveStream(NewCase(), Stream(TwoPhase), 0.1).Descriptions())
    End Sub

    <Fact>
    Sub DiameterFromThePipeTheStreamFeeds()
        Dim Case1 = NewCase()
        ' No diameter is passed, so IntDia comes from the pipe the stream feeds: P1's inlet
        ' diameter 0.1 gives the same 63.66 velocity as the first profile point.
        Dim Container = SolveStream(Case1, Case1.PipeSegments(0).FeedStream)
        Assert.Equal(0.1, Container.Var("IntDia").Value)
        Assert.Equal("Pipe segment P1 (inlet)", Container.Var("ConnectedPipeSegData").Value)
        Assert.Equal(347.19, Container.Var("CalcStreamSpeedSnd").Value, 2)
        Assert.Equal(63.66, Container.Var("CalcStreamMeanVel").Value, 2)
        Assert.Equal(0.18336, Container.Var("CalcStreamMachNo").Value, 5)
        Assert.Empty(Container.Descriptions())
    End Sub

    <Fact>
    Sub DiameterFromThePipeTheStreamLeavesOrNone()
        Dim Case1 = NewCase()
        Dim Container = SolveStream(Case1, Case1.PipeSegments(0).ProductStream)
        ' The product stream leaves P1, so P1's outlet diameter 0.08 is used.
        Assert.Equal(0.08, Container.Var("IntDia").Value)
        Assert.Equal("Pipe segment P1 (outlet)", Container.Var("ConnectedPipeSegData").Value)
        Assert.Equal(119.37, Container.Var("CalcStreamMeanVel").Value, 2)

        ' After refresh, a stream tied to no pipe leaves IntDia at -32767, and the container
        ' reports the diameter as empty.
        Container.SetVariable("CalcStream", New ProcessStream With {.name = "Lone", .Fluid = GasFluid(0.5)})
        Container.SetVariable("RefreshCalcs")
        Assert.Equal(-32767.0, Container.Var("IntDia").Value)
        Assert.Equal("", Container.Var("ConnectedPipeSegData").Value)
        Assert.Equal({"Internal Diameter Empty"}, Container.Descriptions())
    End Sub

End Class
