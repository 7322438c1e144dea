Option Strict Off
Option Explicit On

Imports HYSYS

Partial Public Class mach20

    ''' <summary>
    ''' Mode 0: for each point of the solved profile of the pipe named in ProfileSelectedPipe, the
    ''' regime, speed of sound, mean velocity and Mach number; then the highest Mach number and
    ''' whether the flow is choked (Mach number 1 or more).
    ''' </summary>
    Private Sub CalculateMachNoProfile()

        Dim CurrentPipe, ProfilePipe As PipeSegment
        Dim Lengths(), Dias(), SpeedSnds(), Velocities(), MachNos() As Double, Regimes() As String
        Dim Fluids() As HYSYS.Fluid
        Dim Regime, Point, NoPoints As Short
        Dim VolFlow, SpeedSnd, HighestMach As Double

        ' Every error flag is cleared first, so only conditions found in this run are left set.
        Dim iError As Short
        For iError = LBound(Errors) To UBound(Errors)
            Errors(iError).Current = False
        Next iError

        ProfilePipe = Nothing
        ' An empty name skips the search and leaves ProfilePipe Nothing, which sets Errors(5).
        If hyProfileSelectedPipe.Value <> "" Then
            ' The first pipe whose name matches wins. A later pipe with the same name is never
            ' used.
            For Each CurrentPipe In hyContainer.Flowsheet("pipeseg")
                If CurrentPipe.name = hyProfileSelectedPipe.Value Then
                    ProfilePipe = CurrentPipe
                    Exit For
                End If
            Next CurrentPipe
        End If

        If ProfilePipe Is Nothing Then
            Errors(5).Current = True
        ElseIf Not ProfilePipe.IsSolved Then
            Errors(8).Current = True
        End If

        ' On a missing or unsolved pipe, all five profile arrays shrink to no elements and the
        ' highest Mach is erased. This way results from a pipe chosen earlier do not stay shown.
        If Errors(5).Current Or Errors(8).Current Then
            hyProfileLength.SetBounds(0, 0, 0)
            hyProfileRegime.SetBounds(0, 0, 0)
            hyProfileSpeedSnd.SetBounds(0, 0, 0)
            hyProfileVelocity.SetBounds(0, 0, 0)
            hyProfileMachNo.SetBounds(0, 0, 0)
            hyProfileHighestMach.Erase()
            hyFlowChoked.Value = 0
            Exit Sub
        End If

        Lengths = ProfilePipe.ProfileLengthsValue
        Dias = ProfilePipe.ProfileInnerDiametersValue
        Fluids = ProfilePipe.ProfileFluids
        ' The point count comes from Lengths alone. Dias and Fluids are indexed by the same point,
        ' so they must be at least as long. With no lengths, UBound is -1 and NoPoints is 0. The
        ' loop is then skipped and the highest Mach is erased.
        NoPoints = UBound(Lengths) + 1
        ReDim Regimes(NoPoints - 1), SpeedSnds(NoPoints - 1), Velocities(NoPoints - 1), MachNos(NoPoints - 1)
        ' HighestMach stays CONEMPTY when no point gives a Mach number, and the test after the
        ' loop relies on that.
        HighestMach = CONEMPTY

        For Point = 0 To NoPoints - 1
            ' Each point starts empty. A two-phase or unspecified point, or one without a
            ' diameter, keeps empty speed, velocity and Mach, and never counts towards
            ' HighestMach.
            SpeedSnds(Point) = CONEMPTY
            Velocities(Point) = CONEMPTY
            MachNos(Point) = CONEMPTY
            CalculateValues(Fluids(Point), Regime, VolFlow, SpeedSnd)
            Select Case Regime
                Case 0
                    Regimes(Point) = "Single Phase"
                    SpeedSnds(Point) = SpeedSnd
                    If Dias(Point) <> CONEMPTY Then
                        ' Velocity is volume flow over the bore area πd²/4. For example, 0.5 m3/s
                        ' in a 0.1 m bore gives 0.5 / 0.007854 = 63.66 m/s. At 347.19 m/s speed of
                        ' sound, the Mach number is 0.18336.
                        Velocities(Point) = VolFlow / (PI * Dias(Point) ^ 2 / 4)
                        MachNos(Point) = Velocities(Point) / SpeedSnd
                        If MachNos(Point) > HighestMach Then HighestMach = MachNos(Point)
                    End If
                Case 1
                    Regimes(Point) = "Two Phase"
                    ' The run goes on after a two-phase point. Its values stay empty, and the
                    ' error flag is the only trace left.
                    Errors(7).Current = True
                Case 2
                    Regimes(Point) = "Not Specified"
                    Errors(6).Current = True
            End Select
        Next Point

        ' Each flex variable is sized to the point count and then given its whole array. Lengths
        ' is passed on just as the pipe gave it.
        hyProfileLength.SetBounds(NoPoints, 0, 0)
        hyProfileLength.Values = Lengths
        hyProfileRegime.SetBounds(NoPoints, 0, 0)
        hyProfileRegime.Values = Regimes
        hyProfileSpeedSnd.SetBounds(NoPoints, 0, 0)
        hyProfileSpeedSnd.Values = SpeedSnds
        hyProfileVelocity.SetBounds(NoPoints, 0, 0)
        hyProfileVelocity.Values = Velocities
        hyProfileMachNo.SetBounds(NoPoints, 0, 0)
        hyProfileMachNo.Values = MachNos

        If HighestMach = CONEMPTY Then
            hyProfileHighestMach.Erase()
        Else
            hyProfileHighestMach.SetValue(HighestMach)
        End If
        ' For example, a highest Mach of 0.28651 gives 0, and exactly 1.0 gives 1.
        hyFlowChoked.Value = IIf(HighestMach >= 1, 1, 0)

    End Sub

    ''' <summary>
    ''' Mode 2: appends one record for the pipe to PipeSegRecord and adds 1 to NoSegments. Status as
    ''' handled in OutputResultstoTextbox: the first of 3, 2, 1, 5, 4 that applies, else 0.
    ''' </summary>
    Private Sub CalculateMachNoForIndividualPipe(ByRef PipeSegRecord() As PipeSegRecordMainType, ByRef NoSegments As Short, ByVal Pipe As PipeSegment)

        Dim Feed As ProcessStream
        Dim Regime, Section As Short
        Dim VolFlow, SpeedSnd, Dias() As Double

        ' ReDim Preserve grows the array by one and keeps earlier records, and the new record sits
        ' at index NoSegments. The counter is raised at the end whatever the status, so every pipe
        ' gets a record, failures included.
        ReDim Preserve PipeSegRecord(NoSegments)
        With PipeSegRecord(NoSegments)
            .UnitName = Pipe.name
            Feed = Pipe.FeedStream
            If Feed Is Nothing Then
                .Status = 3
            Else
                .FeedName = Feed.name
                ' CalculateValues gives 2 for a feed whose flash is needed as well.
                CalculateValues(Feed.DuplicateFluid(), Regime, VolFlow, SpeedSnd)
                ' Feed checks come before pipe checks. For example, an unsolved pipe with a
                ' two-phase feed reports 1, not 5.
                If Regime = 2 Then
                    .Status = 2
                ElseIf Regime = 1 Then
                    .Status = 1
                ElseIf Not Pipe.IsSolved Then
                    .Status = 5
                ElseIf Pipe.HasWarnings Then
                    .Status = 4
                Else
                    .Status = 0
                    ' Only status 0 fills flow, speed and sections. Records with any other status
                    ' leave them unset.
                    .VolFlow = VolFlow
                    .SpeedSnd = SpeedSnd
                    Dias = Pipe.InnerDiametersValue
                    ' This is the record's section count. It is separate from the ByRef NoSegments
                    ' counter of records.
                    .NoSegments = UBound(Dias) + 1
                    ' With no sections, UBound is -1, which leaves Segments empty and skips the
                    ' loop.
                    ReDim .Segments(UBound(Dias))
                    For Section = 0 To UBound(Dias)
                        With .Segments(Section)
                            .InnerDia = Dias(Section)
                            ' A section with an empty diameter keeps empty velocity and Mach,
                            ' which the report shows as "<empty>".
                            If .InnerDia = CONEMPTY Then
                                .Velocity = CONEMPTY
                                .MachNo = CONEMPTY
                            Else
                                ' For example, 0.5 m3/s in a 0.08 m bore gives 99.47 m/s. Over
                                ' 347.19 m/s, the Mach number is 0.28651.
                                .Velocity = VolFlow / (PI * .InnerDia ^ 2 / 4)
                                .MachNo = .Velocity / SpeedSnd
                            End If
                        End With
                    Next Section
                End If
            End If
        End With
        NoSegments = NoSegments + 1

    End Sub

    ''' <summary>
    ''' Mode 1: the inner diameter of the first pipe segment that the stream feeds (its first
    ''' section) or leaves (its last section). Regime 0 when that diameter is found and not empty,
    ''' else Regime 1 and an empty Reason.
    ''' </summary>
    Private Sub GetConnectedPipeSegmentData(ByVal Stream As ProcessStream, ByRef Regime As Short, ByRef InnerDia As Double, ByRef Reason As String)

        Dim Pipe As PipeSegment
        Dim Dias() As Double
        Dim PipeEnd As String

        ' These are the results when no pipe matches. InnerDia is then left as the caller passed
        ' it.
        Regime = 1
        Reason = ""

        For Each Pipe In hyContainer.Flowsheet("pipeseg")
            ' The feed test comes first, so a pipe that both takes and gives the stream is read at
            ' its inlet.
            If Pipe.FeedStream Is Stream Or Pipe.ProductStream Is Stream Then
                Dias = Pipe.InnerDiametersValue
                ' The first connected pipe ends the search even if it has no sections or an empty
                ' diameter, and later pipes are not tried. For example, stream Out leaves P1 and
                ' feeds P2. P1 comes first, so Out gets P1's last bore of 0.08 m ("outlet") and
                ' never P2's 0.15 m.
                If UBound(Dias) >= 0 Then
                    If Pipe.FeedStream Is Stream Then
                        InnerDia = Dias(0)
                        PipeEnd = "inlet"
                    Else
                        InnerDia = Dias(UBound(Dias))
                        PipeEnd = "outlet"
                    End If
                    If InnerDia <> CONEMPTY Then
                        Regime = 0
                        Reason = "Pipe segment " & Pipe.name & " (" & PipeEnd & ")"
                    End If
                End If
                Exit For
            End If
        Next Pipe

    End Sub

End Class
