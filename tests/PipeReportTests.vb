Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports HYSYS
Imports Xunit

Public Class PipeReportTests

    ''' <summary>
    ''' SingleOrAllPipesSelector is left at its default of 0, so the report covers only the named
    ''' pipe.
    ''' </summary>
    Private Function Report(Case1 As Flowsheet, SelectedPipe As String) As ExtnUnitOperationContainer
        Dim Container = AddExtension(Case1)
        Container.SetVariable("Page", 2)
        Container.SetVariable("SelectedPipe", SelectedPipe)
        Return Container
    End Function

    <Fact>
    Sub ReportForOnePipeOrAllInSIOrImperialUnits()
        Dim Case1 = NewCase()
        Dim Container = Report(Case1, "P1")
        ' The report is a header, 55 dashes, one row per section and two empty lines. Row 1
        ' follows from 0.5 m3/s in a 0.08 m bore: 99.47 m/s, and 99.47 / 347.19 = 0.28651.
        Assert.Equal({"Name:  P1", "Feed Stream:  Feed", "Vol Flow (m3/s):  0.500", "Speed of sound (m/s):  347.190",
                      "Seg. No.   Inner Dia. (mm)   Mean Vel. (m/s)   Mach No.", New String("-"c, 55),
                      "0          100.00            63.66             0.18336",
                      "1          80.00             99.47             0.28651", "", ""}, Container.Var("PipeSegOutputTextArray").Values)
        ' The text is the line array joined with CRLF.
        Assert.Equal(String.Join(vbCrLf, CType(Container.Var("PipeSegOutputTextArray").Values, String())), Container.Var("PipeSegOutputText").Value)

        ' Imperial figures for the same pipe: 0.5 m3/s is 17.657 ft3/s, 347.19 m/s is 1139.073
        ' ft/s, 100 mm is 3.94 in and 63.66 m/s is 208.86 ft/s. The Mach number does not change.
        Container.SetVariable("PipeOutputUnits", 1)
        Dim Lines As String() = Container.Var("PipeSegOutputTextArray").Values
        Assert.Equal("Vol Flow (ft3/s):  17.657", Lines(2))
        Assert.Equal("Speed of sound (ft/s):  1139.073", Lines(3))
        Assert.Equal("0          3.94              208.86             0.18336", Lines(6))

        Container.SetVariable("SingleOrAllPipesSelector", 1)
        Lines = Container.Var("PipeSegOutputTextArray").Values
        Assert.Equal({"Name:  P1", "Name:  P2"}, Lines.Where(Function(Line) Line.StartsWith("Name:")))
        ' P2 takes Out's 0.6 m3/s through 0.15 m (5.91 in). That gives 33.95 m/s (111.39 ft/s),
        ' and 33.95 / 347.19 = 0.09779. The index steps back past the two trailing empty lines.
        Assert.Equal("0          5.91              111.39             0.09779", Lines(Lines.Length - 3))
        Assert.Empty(Container.Descriptions())

        ' A report longer than 32767 characters, even with tabs, is still split into lines and copied.
        Case1.PipeSegments(1).InnerDiametersValue = Enumerable.Repeat(0.15, 1500).ToArray()
        ' P2 now has 1500 sections, giving a report longer than 32767 characters.
        Container.SetVariable("RefreshCalcs")
        Assert.Equal(String.Join(vbCrLf, CType(Container.Var("PipeSegOutputTextArray").Values, String())), Container.Var("PipeSegOutputText").Value)
        Container.SetVariable("CopyInSpreadsheetFormatPipeSeg")
        ' The spreadsheet format turns each run of two or more spaces into one tab.
        Assert.Equal(Regex.Replace(Container.Var("PipeSegOutputText").Value, " {2,}", vbTab), Clipboard.GetText())
        Assert.Empty(Container.Descriptions())
    End Sub

    <Fact>
    Sub EachPipeStatusIsReported()
        Dim Flashless = GasFluid(0.5), TwoPhase = GasFluid(0.5)
        Flashless.FlashStatus = FlashStatus_enum.fsFlashNeeded
        TwoPhase.VapourFractionValue = 0.5
        Dim Gas As New ProcessStream With {.name = "Gas", .Fluid = GasFluid(0.5)}
        Dim Case1 As New Flowsheet
        ' Each pipe is built to reach a different status. Feedless is solved yet reports no feed,
        ' because the feed is checked first.
        Case1.PipeSegments.AddRange({
            New PipeSegment With {.name = "Feedless", .IsSolved = True},
            New PipeSegment With {.name = "Flashless", .FeedStream = New ProcessStream With {.name = "F", .Fluid = Flashless}},
            New PipeSegment With {.name = "TwoPhase", .FeedStream = New ProcessStream With {.name = "T", .Fluid = TwoPhase}},
            New PipeSegment With {.name = "Unsolved", .FeedStream = Gas},
            New PipeSegment With {.name = "Warned", .FeedStream = Gas, .IsSolved = True, .HasWarnings = True},
            New PipeSegment With {.name = "NoDiameter", .FeedStream = Gas, .IsSolved = True, .InnerDiametersValue = {-32767}}})
        Dim Container = AddExtension(Case1)
        Container.SetVariable("Page", 2)
        Container.SetVariable("SingleOrAllPipesSelector", 1)

        ' Only error lines and section 0 rows are kept. NoDiameter is the only pipe that gets as
        ' far as a section row.
        Dim Lines = CType(Container.Var("PipeSegOutputTextArray").Values, String()).Where(Function(Line) Line.StartsWith("Error") Or Line.StartsWith("0 "))
        ' The expected lines follow the pipe order. The Flashless feed gives "not fully specified"
        ' (status 2) and the TwoPhase feed gives "multiphase" (status 1).
        Assert.Equal({"Error: No Feed stream.", "Error: Feed stream not fully specified.", "Error: Feed stream is multiphase - Cannot Calculate Mach No.",
                      "Error: Pipe not solved", "Error: Pipe has warnings, cannot calculate", "0          <empty>           <empty>           <empty>"}, Lines)
        ' However many pipes fail, the status carries one summary condition.
        Assert.Equal({"Errors When Calculating Mach Numbers"}, Container.Descriptions())
    End Sub

    <Fact>
    Sub NoPipeSelectedEmptiesTheReport()
        Dim Container = Report(NewCase(), "P1")
        ' Clearing the selection empties the text and leaves only the pipe-required condition.
        Container.SetVariable("SelectedPipe", "")
        Assert.Equal("", Container.Var("PipeSegOutputText").Value)
        Assert.Equal({"Pipe Segment Required "}, Container.Descriptions())
    End Sub

    <Fact>
    Sub CopiesTheReportAsItIsOrTabSeparated()
        Dim Container = Report(NewCase(), "P1")
        Dim Text As String = Container.Var("PipeSegOutputText").Value
        Container.SetVariable("CopyPipeSeg")
        Assert.Equal(Text, Clipboard.GetText())

        Container.SetVariable("CopyInSpreadsheetFormatPipeSeg")
        Assert.Equal(Regex.Replace(Text, " {2,}", vbTab), Clipboard.GetText())
        ' Each column of a section row ends up tab separated.
        Assert.Contains("0" & vbTab & "100.00" & vbTab & "63.66" & vbTab & "0.18336", Clipboard.GetText())
    End Sub

End Class
