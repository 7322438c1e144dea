Option Strict Off
Option Explicit On

Imports HYSYS

<System.Runtime.InteropServices.ProgId("UnitOpExtn.mach20"), System.Runtime.InteropServices.Guid("28D7CA04-0FB6-42BC-A073-66FEFAE39F69")> Partial Public Class mach20

    'Represents the container object
    Private hyContainer As ExtnUnitOperationContainer

    'Some variable objects
    ' Input 
    Private hyPipeSegOutputText As InternalTextVariable, hyPipeSegOutputTextArray As InternalTextFlexVariable
    Private hyCalcStream As ProcessStream, hyPipesList As InternalTextFlexVariable, hySelectedPipe As InternalTextVariable, hyIntDia As InternalRealVariable, hyPipeOutputUnits As InternalRealVariable
    Private hyCalcStreamSpeedSnd As InternalRealVariable, hyCalcStreamMeanVel As InternalRealVariable, hyCalcStreamMachNo As InternalRealVariable
    Private hyCalcMode As InternalRealVariable 'old variable for tracking which sheet is active. Recording the active sheet index created issues when the sheets are rearranged.

    Private hyPage As InternalRealVariable 'New variable to track which sheet is active (used by reports). It is not used to store the status, only to change views.
    Private hySingleOrAllPipesSelector As InternalRealVariable 'value 0 = single pipe option, value 1 = all pipes option

    'others
    Private hyFindConnectedPipeSegs As InternalRealVariable, hyConnectedPipeSegData As InternalTextVariable

    ' Output
    Private hyProfileLength As InternalRealFlexVariable, hyProfileRegime As InternalTextFlexVariable, hyProfileSpeedSnd As InternalRealFlexVariable, hyProfileVelocity As InternalRealFlexVariable, hyProfileMachNo As InternalRealFlexVariable
    Private hyProfileSelectedPipe As InternalTextVariable, hyProfileHighestMach As InternalRealVariable, hyFlowChoked As InternalRealVariable

    Private APlot As InternalTextVariable, hyPlotType As InternalRealVariable, hyExtnPlot As TwoDimensionalPlot

    Private Errors() As ErrorType

    Const PI As Double = 3.1415927
    Const R As Double = 8.3144
    Const CONEMPTY As Short = -32767


    ''' <summary>
    ''' Runs once per load; IsRecalling is True when the instance is restored from a saved case, and
    ''' then the stored inputs are kept.
    ''' </summary>
    Public Function Initialize(ByRef Container As ExtnUnitOperationContainer, ByRef IsRecalling As Boolean) As Integer

        On Error GoTo Trap

        'Set up the array containing the errors
        SetupErrorsArray()

        ' The container must be stored before the FindVariable calls, because every later method
        ' reaches the case through hyContainer.
        hyContainer = Container
        Initialize = 110030

        With hyContainer

            hyCalcStream = .FindVariable("CalcStream").Variable.Object
            hyPipesList = .FindVariable("PipesList").Variable
            hySelectedPipe = .FindVariable("SelectedPipe").Variable
            hyPipeSegOutputText = .FindVariable("PipeSegOutputText").Variable
            hyPipeSegOutputTextArray = .FindVariable("PipeSegOutputTextArray").Variable
            hyIntDia = .FindVariable("IntDia").Variable
            hyPipeOutputUnits = .FindVariable("PipeOutputUnits").Variable
            hyCalcMode = .FindVariable("CalcMode").Variable
            hyPage = .FindVariable("Page").Variable
            hySingleOrAllPipesSelector = .FindVariable("SingleOrAllPipesSelector").Variable
            hyCalcStreamSpeedSnd = .FindVariable("CalcStreamSpeedSnd").Variable
            hyCalcStreamMeanVel = .FindVariable("CalcStreamMeanVel").Variable
            hyCalcStreamMachNo = .FindVariable("CalcStreamMachNo").Variable

            hyFindConnectedPipeSegs = .FindVariable("FindConnectedPipeSegs").Variable
            hyConnectedPipeSegData = .FindVariable("ConnectedPipeSegData").Variable

            hyProfileLength = .FindVariable("ProfileLength").Variable
            hyProfileRegime = .FindVariable("ProfileRegime").Variable
            hyProfileSpeedSnd = .FindVariable("ProfileSpeedSnd").Variable
            hyProfileVelocity = .FindVariable("ProfileVelocity").Variable
            hyProfileMachNo = .FindVariable("ProfileMachNo").Variable
            hyProfileHighestMach = .FindVariable("ProfileHighestMach").Variable
            hyFlowChoked = .FindVariable("FlowChoked").Variable

            hyProfileSelectedPipe = .FindVariable("ProfileSelectedPipe").Variable


            APlot = .FindVariable("APlot").Variable
            hyPlotType = .FindVariable("PlotType").Variable

        End With


        hyExtnPlot = Nothing

        ' These defaults are written only for a new instance, so on recall the saved units, mode,
        ' page and plot type are kept.
        If IsRecalling = False Then
            hyPipeOutputUnits.Value = 0
            hyFindConnectedPipeSegs.Value = 1
            hyCalcMode.Value = 0
            hyPage.Value = 0
            hySingleOrAllPipesSelector.Value = 0 'set to single pipe at start
            hyPlotType.Value = 0
            hyFlowChoked.Value = 0
        End If

        ' CalcMode holds the saved mode; Page only drives the view and is rebuilt from CalcMode
        ' here, so the reopened case shows the sheet of the saved mode.
        If hyCalcMode.Value = CONEMPTY Then
            hyCalcMode.Value = 0
            hyPage.Value = 0
        Else
            hyPage.Value = hyCalcMode.Value
        End If

        ' The pipe list must be filled before the plot is built, because a saved selection that no
        ' longer exists is cleared here first.
        GetPipesOnFS()

        BuildPlot()

        ' Tell the solver to ignore the dummy variable
        Dim DummyBlankforReport As Object
        Dim DummyBlankforReportValues As Object
        DummyBlankforReport = hyContainer.FindVariable("DummyBlankforReport").Variable
        DummyBlankforReport.SetBounds(1, 0, 0)
        DummyBlankforReportValues = DummyBlankforReport.Values
        DummyBlankforReportValues(0) = " "
        DummyBlankforReport.Values = DummyBlankforReportValues
        DummyBlankforReport = Nothing

        'At this stage we do not set the solving status, as we don't want the container to solve, in case errors 
        ' (if the person is recalling the extension) have occured. Errors are persistent, and it is the solve event
        ' which decides if the solving should take place, by looking at the errors status. During recalls, we don't want 
        ' the errors variable to be overwritten.

        Errors(10).Current = False

        Exit Function

Trap:
        DealwithErrors()

    End Function

    ''' <summary>
    ''' Runs one of three modes from CalcMode: 0 = profile along one pipe, 1 = single stream, 2 =
    ''' pipe segments. Any other value skips every calculation.
    ''' </summary>
    Public Sub Execute(ByVal Forgetting As Boolean)

        Dim ID As Short, CurrentError As Boolean

        Try

            If Forgetting = False Then

                If hyCalcMode.Value = 0 Then
                    CalculateMachNoProfile()
                    ' The plot is rebuilt after the profile calculation so its data sets are bound
                    ' to the refreshed profile arrays.
                    BuildPlot()
                ElseIf hyCalcMode.Value = 1 Then
                    CalculateMachNoforStream()
                ElseIf hyCalcMode.Value = 2 Then
                    CalculateMachNosforPipeSegments()
                End If

                'first check to see if any errors (marked with existing CurrentError = False, if not then allow solve sucess).
                CurrentError = False
                ' Any flag still set, including an unexpected error from the previous call, blocks
                ' SolveComplete for this run.
                For ID = LBound(Errors) To UBound(Errors)
                    If Errors(ID).Current Then
                        CurrentError = True
                        Exit For
                    End If
                Next ID

                If CurrentError = False Then
                    hyContainer.SolveComplete()    'Native Function
                End If


            End If

            ' The unexpected-error flag is cleared at the end of each pass, so it stays set only
            ' when an exception skips this line.
            Errors(10).Current = False

        Catch ex As Exception
            DealwithErrors()
        End Try

    End Sub

    Public Sub VariableChanged(ByVal Variable As InternalVariableWrapper)
        Dim strVariableName As String
        On Error GoTo Trap

        strVariableName = Variable.Tag

        Select Case strVariableName
            Case "CopyInSpreadsheetFormatPipeSeg"
                Copy2ClipboardAsSpreadSheet(hyPipeSegOutputText)
            Case "CopyPipeSeg"
                Copy2Clipboard(hyPipeSegOutputText)
            ' Each change rebuilds the pipe list first, so a deleted pipe is dropped from the
            ' selection before the solver runs.
            Case "PipeOrStreamSelector", "SelectedPipe", "SingleOrAllPipesSelector", "PipeOutputUnits", "RefreshCalcs"
                GetPipesOnFS()
                hyContainer.TriggerSolver() 'trigger the solver and wash results
            Case "ProfileSelectedPipe"
                GetPipesOnFS()
                SetOrClearProfilePipeLink(1)
                hyContainer.TriggerSolver() 'trigger the solver and wash results
            Case "CalcStream"
                SetOrClearStreamLink(1)
            Case "CalcMode", "Page"
                ' Page 3 is a view with no calculation mode, so it leaves CalcMode unchanged; only
                ' pages 0 to 2 map onto a mode.
                If hyPage.Value <> 3 Then
                    hyCalcMode.Value = hyPage.Value
                    hyContainer.TriggerSolver()
                End If
                ' Each link is kept only while its own mode is active: the profile pipe in mode 0
                ' and the stream in mode 1.
                If hyCalcMode.Value <> 0 Then
                    SetOrClearProfilePipeLink(2)
                Else
                    SetOrClearProfilePipeLink(1)
                End If
                If hyCalcMode.Value <> 1 Then
                    SetOrClearStreamLink(2)
                Else
                    SetOrClearStreamLink(1)
                End If
            Case "ViewPlot"
                hyContainer.OpenView("ProfilePlot")
            Case "PlotType"
                BuildPlot()
        End Select

        Errors(10).Current = False

        Exit Sub

Trap:
        DealwithErrors()
    End Sub

    ''' <summary>
    ''' Set1OrClear2 = 1 links the pipe named in ProfileSelectedPipe. Any other value clears the
    ''' link. An empty name, or a name no pipe segment has, also leaves the link empty.
    ''' </summary>
    Private Sub SetOrClearProfilePipeLink(ByVal Set1OrClear2 As Short)
        Dim hyProfilePipeObj As InternalObjectVariable
        Dim hyPipe, ProfilePipe As PipeSegment

        hyProfilePipeObj = hyContainer.FindVariable("ProfilePipeObj").Variable

        If Set1OrClear2 = 1 Then
            ProfilePipe = Nothing
            If hyProfileSelectedPipe.Value <> "" Then
                For Each hyPipe In hyContainer.Flowsheet("pipeseg")
                    If hyPipe.name = hyProfileSelectedPipe.Value Then
                        ProfilePipe = hyPipe
                        Exit For
                    End If
                Next hyPipe
            End If
            If ProfilePipe IsNot Nothing Then
                hyProfilePipeObj.Object = ProfilePipe
            Else
                hyProfilePipeObj.Object = Nothing
            End If
        Else
            hyProfilePipeObj.Object = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Set1OrClear2 = 1 copies the current CalcStream object into the link; any other value clears
    ''' it.
    ''' </summary>
    Private Sub SetOrClearStreamLink(ByVal Set1OrClear2 As Short)
        Dim hyCalcStreamLink As InternalObjectVariable
        Dim ProcessStreamObj As ProcessStream

        hyCalcStreamLink = hyContainer.FindVariable("CalcStreamLink").Variable
        If Set1OrClear2 = 1 Then
            ProcessStreamObj = hyContainer.FindVariable("CalcStream").Variable.Object
            hyCalcStreamLink.Object = ProcessStreamObj
        Else
            hyCalcStreamLink.Object = Nothing
        End If

    End Sub

    Private Sub SetupErrorsArray()

        ' Gives 11 entries, indices 0 to 10, each with ID = index + 1. Other methods set entries
        ' by index (5, 6, 9, 10 and others), so reordering this list changes which message they
        ' raise.
        ReDim Errors(10)
        With Errors(0)
            .Description = "Stream Required"
            .ID = 1
            .Level = 3
        End With
        With Errors(1)
            .Description = "Stream not fully specified"
            .ID = 2
            .Level = 3
        End With
        With Errors(2)
            .Description = "Internal Diameter Empty"
            .ID = 3
            .Level = 3
        End With
        With Errors(3)
            .Description = "Internal Diameter must be > 0"
            .ID = 4
            .Level = 3
        End With
        With Errors(4)
            .Description = "Multi-phase stream"
            .ID = 5
            .Level = 2
        End With
        With Errors(5)
            .Description = "Pipe Segment Required "
            .ID = 6
            .Level = 3
        End With
        With Errors(6)
            .Description = "Errors When Calculating Mach Numbers"
            .ID = 7
            .Level = 2
        End With
        With Errors(7)
            .Description = "Some points two phase - No Mach No Calculated"
            .ID = 8
            .Level = 2
        End With
        With Errors(8)
            .Description = "Pipe not Solved"
            .ID = 9
            .Level = 2
        End With
        With Errors(9)
            .Description = "Ignored"
            .ID = 10
            .Level = 1
        End With
        With Errors(10)
            .Description = "Unexpected Error"
            .ID = 11
            .Level = 2
        End With
        Dim i As Short
        ' All flags start cleared; the loop also clears any flag left from an earlier setup.
        For i = LBound(Errors) To UBound(Errors)
            Errors(i).Current = False
        Next i
    End Sub

    ''' <summary>
    ''' Rebuilds the pipe list from every pipe segment on the flowsheet. It also resets the
    ''' single-pipe selection and the profile-pipe selection when their names are no longer found.
    ''' </summary>
    Private Sub GetPipesOnFS()

        Dim PS As PipeSegment
        Dim NoPipes As Short
        Dim PipeSegList() As String
        Dim PipeSegFound, PipeProfSegFound As Boolean
        Dim CurrentPipeName, CurrentProfilePipeName As String

        CurrentPipeName = hySelectedPipe.Value
        CurrentProfilePipeName = hyProfileSelectedPipe.Value

        ' Starts at -1 so the first pipe lands at index 0; NoPipes stays -1 when the flowsheet has
        ' no pipe segments.
        NoPipes = -1

        PipeSegFound = False
        PipeProfSegFound = False

        For Each PS In hyContainer.Flowsheet("pipeseg")
            NoPipes = NoPipes + 1
            ReDim Preserve PipeSegList(NoPipes)
            PipeSegList(NoPipes) = PS.name
            If PipeSegList(NoPipes) = CurrentPipeName Then PipeSegFound = True
            If PipeSegList(NoPipes) = CurrentProfilePipeName Then PipeProfSegFound = True
        Next PS

        If NoPipes <> -1 Then
            hyPipesList.SetBounds(NoPipes + 1, 0, 0)
            hyPipesList.Values = PipeSegList
        Else
            ' With no pipes, the list is set to zero length rather than keeping stale names.
            hyPipesList.SetBounds(0, 0, 0)

        End If

        ' A selection whose pipe was deleted or renamed is reset, and the solver is triggered so
        ' results for the old pipe are replaced.
        If PipeSegFound = False Then
            hySelectedPipe.Value = ""
            hyContainer.TriggerSolver()
        End If

        If PipeProfSegFound = False Then
            hyProfileSelectedPipe.Value = ""
            hyContainer.TriggerSolver()
        End If

    End Sub

    Private Sub CalculateMachNosforPipeSegments()

        Dim CurrentPipe As PipeSegment

        Dim PipeSegRecord() As PipeSegRecordMainType, NoSegments As Short
        Dim SelectedPipe As PipeSegment

        Dim iError As Short
        ' Every mode clears all flags first, so the reported conditions describe only the current
        ' run.
        For iError = LBound(Errors) To UBound(Errors)
            Errors(iError).Current = False
        Next iError

        NoSegments = 0

        SelectedPipe = Nothing
        ' The selector value 0 means one pipe; every other value runs all pipe segments on the
        ' flowsheet.
        If hySingleOrAllPipesSelector.Value = 0 Then 'single pipe calcs

            If hySelectedPipe.Value <> "" Then
                For Each CurrentPipe In hyContainer.Flowsheet("pipeseg")
                    If CurrentPipe.name = hySelectedPipe.Value Then
                        SelectedPipe = CurrentPipe
                        Exit For
                    End If
                Next CurrentPipe
            End If

            ' A missing or empty selection raises "Pipe Segment Required" and clears the text
            ' result.
            If SelectedPipe Is Nothing Then
                Errors(5).Current = True
                hyPipeSegOutputText.Value = ""
                Exit Sub
            Else
                Errors(5).Current = False
                CalculateMachNoForIndividualPipe(PipeSegRecord, NoSegments, SelectedPipe)
            End If
        Else
            For Each CurrentPipe In hyContainer.Flowsheet("pipeseg")
                CalculateMachNoForIndividualPipe(PipeSegRecord, NoSegments, CurrentPipe)
            Next CurrentPipe
        End If

        OutputResultstoTextbox(PipeSegRecord, NoSegments, hyPipeSegOutputText, hyPipeSegOutputTextArray) 'converts text elements to values

        CurrentPipe = Nothing
        SelectedPipe = Nothing

    End Sub

    Private Sub CalculateMachNoforStream()

        Dim Regime As Short
        Dim MixStreamMeanVel, MixStreamSpeedSnd, CalcStreamInnerDia, Area, VolFlow As Double
        Dim Reason As String
        Dim CalculateOK As Boolean

        Dim iError As Short
        For iError = LBound(Errors) To UBound(Errors)
            Errors(iError).Current = False
        Next iError
        CalculateOK = True

        ' The stream is fetched again on every solve, because the user can change the linked
        ' stream at any time.
        hyCalcStream = hyContainer.FindVariable("CalcStream").Variable.Object 'aggregate property objects jic user has changed linked feed streams (user overwrite on the Comps tab)
        If hyCalcStream Is Nothing Then
            Errors(0).Current = True 'Stream not present
            Exit Sub
        Else
            Errors(0).Current = False
        End If

        ' An unflashed stream raises "not fully specified" but does not return, so the diameter
        ' checks below still run and can raise their own flags.
        If hyCalcStream.DuplicateFluid().FlashStatus = FlashStatus_enum.fsFlashNeeded Then
            Errors(1).Current = True 'stream 
            CalculateOK = False
        Else
            Errors(1).Current = False
        End If

        ' When FindConnectedPipeSegs is 1, the diameter comes from a connected pipe segment.
        ' Regime 0 from that call means a diameter was found. CalculateValues later overwrites
        ' Regime with the fluid result.
        If hyFindConnectedPipeSegs.Value = 1 Then
            GetConnectedPipeSegmentData(hyCalcStream, Regime, CalcStreamInnerDia, Reason)
            If Regime = 0 Then
                hyIntDia.Erase()       'clear inputted inner dia. for pipe segment
                hyIntDia.SetValue(CalcStreamInnerDia, "m")
                hyConnectedPipeSegData.Value = Reason
            Else
                hyConnectedPipeSegData.Value = ""
                hyIntDia.Value = CONEMPTY
            End If
        Else
            hyIntDia.SetValue(hyIntDia.GetValue("m"), "m")
            hyConnectedPipeSegData.Value = ""
        End If

        ' CONEMPTY here means no diameter was entered or found; zero and negative values are
        ' rejected separately.
        CalcStreamInnerDia = hyIntDia.GetValue("m")
        If CalcStreamInnerDia = CONEMPTY Then
            Errors(2).Current = True 'Inner diameter empty
            CalculateOK = False
        Else
            Errors(2).Current = False
            If CalcStreamInnerDia <= 0 Then
                Errors(3).Current = True
                CalculateOK = False
            Else
                Errors(3).Current = False 'Inner diameter filled and is a positive value
            End If
        End If

        If CalculateOK = True Then

            CalculateValues(hyCalcStream.DuplicateFluid(), Regime, VolFlow, MixStreamSpeedSnd)

            Select Case Regime
                Case 0 'valid single phase
                    hyCalcStreamSpeedSnd.SetValue(MixStreamSpeedSnd, "m/s")
                    ' Example: a 0.1 m bore gives an area of 0.007854 m2, so 0.5 m3/s gives a mean
                    ' velocity of 63.7 m/s. Mach = velocity / speed of sound, e.g. 63.7 / 347 =
                    ' 0.18.
                    Area = PI * CalcStreamInnerDia ^ 2 / 4
                    MixStreamMeanVel = VolFlow / Area
                    hyCalcStreamMeanVel.SetValue(MixStreamMeanVel, "m/s")
                    hyCalcStreamMachNo.SetValue(MixStreamMeanVel / MixStreamSpeedSnd)
                    Errors(4).Current = False
                    Errors(9).Current = False 'No ignore
                Case 1 'two phase
                    Errors(4).Current = True
                Case 2 'flash not done
                    Errors(1).Current = True
            End Select

        End If

    End Sub

    ''' <summary>
    ''' ReturnVal: 0 = single phase with all properties known; 1 = two-phase, no result; 2 = flash
    ''' needed or a property unknown. VolFlow and SpeedSnd are written only when the result is 0.
    ''' </summary>
    Private Sub CalculateValues(ByRef hyFluid As HYSYS.Fluid, ByRef ReturnVal As Short, ByRef VolFlow As Double, ByRef SpeedSnd As Double)
        'returns 0 if vapour or single phase and mach no calc ok (sub2 if flash failed)
        'returns 1 if calc not possible
        'returns 2 if flash not been done.

        Dim Phase As HYSYS.FluidPhase = Nothing
        Dim TPhase As HYSYS.FluidPhase
        Dim Compressibility As Double, Temperature As Double, MolarCv As Double, MolWeight As Double

        If hyFluid.FlashStatus = FlashStatus_enum.fsFlashNeeded Then
            ReturnVal = 2
            Exit Sub
        End If

        ' A vapour fraction within 0.0001 of 0 counts as liquid, and within 0.0001 of 1 counts as
        ' gas. Anything between is two-phase. In the liquid case, Phase holds the first liquid
        ' phase found, and its properties are used below.
        If Math.Abs(hyFluid.VapourFractionValue - 0) < 0.0001 Then 'Liquid
            For Each TPhase In hyFluid.FluidPhases
                If TPhase.PhaseType = PhaseType_enum.ptLiquidPhase Or TPhase.PhaseType = PhaseType_enum.ptLiquid2Phase Then
                    Phase = TPhase
                    Exit For
                End If
            Next TPhase
        ElseIf Math.Abs(hyFluid.VapourFractionValue - 1) < 0.0001 Then 'Gas
            Phase = hyFluid.VapourPhase
        Else
            ReturnVal = 1
            Exit Sub
        End If

        If Phase.ActualVolumeFlow.IsKnown Then
            VolFlow = Phase.ActualVolumeFlow.GetValue("m3/s")
        Else
            ReturnVal = 2
            Exit Sub
        End If

        If Phase.Compressibility.IsKnown Then
            Compressibility = Phase.CompressibilityValue
        Else
            ReturnVal = 2
            Exit Sub
        End If

        If Phase.Temperature.IsKnown Then
            Temperature = Phase.Temperature.GetValue("K")
        Else
            ReturnVal = 2
            Exit Sub
        End If

        If Phase.MolarHeatCapacity.IsKnown And Phase.CpCv.IsKnown Then
            ' Molar Cp divided by the Cp/Cv ratio gives molar Cv.
            MolarCv = Phase.MolarHeatCapacityValue / Phase.CpCvValue
        Else
            ReturnVal = 2
            Exit Sub
        End If

        If Phase.MolecularWeight.IsKnown Then
            ' Molecular weight in kg/kmol divided by 1000 gives kg/mol. This matches R in J/(mol
            ' K), so the speed comes out in m/s.
            MolWeight = Phase.MolecularWeightValue / 1000
        Else
            ReturnVal = 2
            Exit Sub
        End If

        ' Computes sqrt(Z R T / M * (1 + Z R / Cv)). Example for air: Z = 1, T = 300 K, M = 0.029
        ' kg/mol, Cv = 20.8. Then Z R T / M = 86011, 1 + R / Cv = 1.400, and the speed is about
        ' 347 m/s.
        SpeedSnd = Math.Sqrt((Compressibility * R * Temperature) / (MolWeight) * (1 + Compressibility * R / MolarCv))
        ReturnVal = 0

        Phase = Nothing
        TPhase = Nothing
    End Sub

    Private Sub BuildPlot()

        ' The plot is created only once; later calls clear its data sets and rebuild them, so the
        ' name "ThePlot" stays fixed for APlot and for Terminate.
        If hyExtnPlot Is Nothing Then
            hyContainer.BuildPlot2("ThePlot", hyExtnPlot, HPlotType_enum.hptTwoDimensionalPlot)
        Else
            hyExtnPlot.DestroyAllDataSets()
        End If

        If hyExtnPlot IsNot Nothing Then
            APlot.Value = "ThePlot"
            With hyExtnPlot
                ' Setup the plot - nearly all of those "error checks" you normally do are unnecessary, 
                ' because the plot already handles error checking for wrong values in the public functions.
                ' For example, if you set the axis format incorrectly - it resets it to a default value (due
                ' to the error getting trapped internally.)

                .CursorStyle = "ManRouteNew"                ' Set the cursor style
                .UseCursorStyle(True)
                .TitleData = "Profile Plot for Pipe: " & hyProfileSelectedPipe.Value ' Set the title text

                .TitleBackgroundVisible = False             ' Specify the plot title background attributes
                .TitleBorderVisible = False

                .SetAxisLabelData(HAxisType_enum.hatXAxis, "Length")    ' Set the X Axis label data
                .SetAxisLabelVisible(HAxisType_enum.hatXAxis, True)
                .SetAxisFormat(HAxisType_enum.hatXAxis, "%4.1f")        ' Set the X Axis format

                .SetAxisFormat(HAxisType_enum.hatYAxis, "%4.1f")        ' Set the Y Axis format

                ' PlotType: 0 = velocity, 1 = speed of sound, 2 = both with a legend, 3 = Mach
                ' number. Any other value leaves the plot with no data set.
                Select Case hyPlotType.Value

                    Case 0
                        .SetAxisLabelData(HAxisType_enum.hatYAxis, "Velocity")  ' Set the Y Axis label data

                        .SetAxisLabelVisible(HAxisType_enum.hatYAxis, True)     ' Make the Y axis label visible
                        .CreateXYDataSet(1, "Velocity")                         ' Create a new XY DataSet and also setup with a name

                        .SetDataSetXData(1, hyProfileLength)                    ' Set the X-values dof data set 1
                        .SetDataSetYData(1, hyProfileVelocity)                  ' Set the Y-values data of dataset 1

                        .SetDataSetColour(1, "Blue")                            ' Set the colour of the data set - note.. white will look like default!
                        .SetDataSetLineStyle(1, HLineStyles_enum.hlsLineSolid)  ' Set the line style of the data
                    Case 1
                        .SetAxisLabelData(HAxisType_enum.hatYAxis, "Speed of Sound")  ' Set the Y Axis label data
                        .SetAxisLabelVisible(HAxisType_enum.hatYAxis, True)     ' Make the Y axis label visible
                        .CreateXYDataSet(1, "Speed of Sound")                         ' Create a new XY DataSet and also setup with a name

                        .SetDataSetXData(1, hyProfileLength)                    ' Set the X-values dof data set 1
                        .SetDataSetYData(1, hyProfileSpeedSnd)                  ' Set the Y-values data of dataset 1

                        .SetDataSetColour(1, "Red")                            ' Set the colour of the data set - note.. white will look like default!
                        .SetDataSetLineStyle(1, HLineStyles_enum.hlsLineSolid)  ' Set the line style of the data
                    Case 2
                        .SetAxisLabelData(HAxisType_enum.hatYAxis, "Velocity")  ' Set the Y Axis label data
                        .SetAxisLabelVisible(HAxisType_enum.hatYAxis, True)     ' Make the Y axis label visible
                        .CreateXYDataSet(1, "Velocity")                         ' Create a new XY DataSet and also setup with a name

                        .SetDataSetXData(1, hyProfileLength)                    ' Set the X-values dof data set 1
                        .SetDataSetYData(1, hyProfileVelocity)                  ' Set the Y-values data of dataset 1

                        .SetDataSetColour(1, "Blue")                            ' Set the colour of the data set - note.. white will look like default!
                        .SetDataSetLineStyle(1, HLineStyles_enum.hlsLineSolid)  ' Set the line style of the data

                        .CreateXYDataSet(2, "Speed of Sound")                           ' Create a new XY DataSet and also setup with a name

                        .SetDataSetXData(2, hyProfileLength)                            ' Set the X-values of data set 2
                        .SetDataSetYData(2, hyProfileSpeedSnd)                          ' Set the Y-values data of dataset 2
                        .SetDataSetColour(2, "Red")                            ' Set the colour of the data set - note.. white will look like default!
                        .SetDataSetLineStyle(2, HLineStyles_enum.hlsLineSolid)  ' Set the line style of the data

                        .LegendDirection = HDirectionTypeEnum_enum.hdteVertical
                        .LegendBackgroundVisible = True                                 ' Make the legend background solid
                        .SetLegendBase(440, 332)                                         ' Move the legend base to a better position

                    Case 3
                        .SetAxisLabelData(HAxisType_enum.hatYAxis, "Mach Number")  ' Set the Y Axis label data
                        .SetAxisLabelVisible(HAxisType_enum.hatYAxis, True)     ' Make the Y axis label visible
                        .CreateXYDataSet(1, "Mach Number")                         ' Create a new XY DataSet and also setup with a name

                        .SetDataSetXData(1, hyProfileLength)                    ' Set the X-values dof data set 1
                        .SetDataSetYData(1, hyProfileMachNo)                  ' Set the Y-values data of dataset 1

                        .SetDataSetColour(1, "Green")                            ' Set the colour of the data set - note.. white will look like default!
                        .SetDataSetLineStyle(1, HLineStyles_enum.hlsLineSolid)  ' Set the line style of the data

                End Select
            End With

        End If

    End Sub

    ''' <summary>
    ''' Writes one block per record into the text, then splits the same text into one array element
    ''' per line. NoSegments is the number of records, not the number of pipe sections.
    ''' </summary>
    Private Sub OutputResultstoTextbox(ByRef PipeSegRecord() As PipeSegRecordMainType, ByVal NoSegments As Short, ByRef OutputTextVar As InternalTextVariable, ByRef OutputTextArray As InternalTextFlexVariable)

        Dim TextOutput, SegTextOutput As String, Segments, PipeSeg As Short
        Dim LenUnit, VelocityUnit, VolFlowUnit As String
        Dim LenUnitConv, VelocityConv, VolFlowConv As Double

        TextOutput = String.Empty
        VolFlowUnit = String.Empty
        VelocityUnit = String.Empty
        LenUnit = String.Empty


        ' No records is reported as a calculation error, not as an empty result.
        If NoSegments = 0 Then
            TextOutput += "Error: No segments found" + Chr(13) + Chr(10)
            Errors(6).Current = True
        Else

            ' 0 selects SI output with diameters in mm; 1 selects imperial output with diameters
            ' in inches. Example: a 0.1 m bore prints as 100.00 mm or 3.94 in. The flow factor
            ' 3.2808^3 is about 35.31 ft3 per m3.
            If hyPipeOutputUnits.Value = 0 Then   'm
                LenUnit = "mm"
                LenUnitConv = 1000
                VelocityUnit = "m/s"
                VelocityConv = 1
                VolFlowUnit = "m3/s"
                VolFlowConv = 1
            ElseIf hyPipeOutputUnits.Value = 1 Then   'imperial
                LenUnit = "in"
                LenUnitConv = 39.37007874015748 'ft * 12
                VelocityUnit = "ft/s"
                VelocityConv = 3.2808398950131235
                VolFlowUnit = "ft3/s"
                VolFlowConv = VelocityConv ^ 3
            End If

            For Segments = 0 To NoSegments - 1
                With PipeSegRecord(Segments)
                    TextOutput += "Name:  " & .UnitName & Chr(13) & Chr(10)
                    ' Status is the point where the record's calculation stopped: 0 = complete, 1
                    ' = multiphase feed, 2 = feed not specified, 3 = no feed, 4 = pipe warnings, 5
                    ' = pipe not solved. Only 3 does not raise the calculation-error flag.
                    Select Case .Status
                        Case 0 'tick
                            TextOutput += "Feed Stream:  " & .FeedName & Chr(13) & Chr(10)
                            'Volume Flow Rate (& conv; bug fix)
                            TextOutput += "Vol Flow (" & VolFlowUnit & "):  " & String.Format("{0:#0.000}", .VolFlow * VolFlowConv) & Chr(13) & Chr(10)
                            'Speed of Sound (& conv; bug fix)
                            TextOutput += "Speed of sound (" & VelocityUnit & "):  " & String.Format("{0:#0.000}", .SpeedSnd * VelocityConv) & Chr(13) & Chr(10)
                            If .NoSegments <> 0 Then
                                TextOutput += "Seg. No.   Inner Dia. (" & LenUnit & ")   Mean Vel. (" & VelocityUnit & ")   Mach No." & Chr(13) & Chr(10) & "-------------------------------------------------------" & Chr(13) & Chr(10)
                                For PipeSeg = 0 To .NoSegments - 1
                                    With .Segments(PipeSeg)

                                        ' The padding widths match the header columns: "Seg. No.
                                        ' " is 11 characters, "Inner Dia. (unit)   " is 16 plus
                                        ' the unit length, and "Mean Vel. (unit)   " is 15 plus
                                        ' the unit length.
                                        TextOutput += PipeSeg & Space(11 - Len(CStr(PipeSeg)))

                                        ' CONEMPTY in a section field prints as "<empty>" instead
                                        ' of a number.
                                        If .InnerDia <> CONEMPTY Then
                                            SegTextOutput = String.Format("{0:#0.00}", .InnerDia * LenUnitConv)
                                        Else
                                            SegTextOutput = "<empty>"
                                        End If
                                        TextOutput += SegTextOutput & Space(16 + Len(LenUnit) - Len(SegTextOutput))

                                        If .Velocity <> CONEMPTY Then
                                            SegTextOutput = String.Format("{0:#0.00}", .Velocity * VelocityConv)
                                        Else
                                            SegTextOutput = "<empty>"
                                        End If
                                        TextOutput += SegTextOutput & Space(15 + Len(VelocityUnit) - Len(SegTextOutput))

                                        If .MachNo <> CONEMPTY Then
                                            SegTextOutput = String.Format("{0:#0.00000}", .MachNo)
                                        Else
                                            SegTextOutput = "<empty>"
                                        End If
                                        TextOutput += SegTextOutput & Chr(13) & Chr(10)
                                    End With
                                Next PipeSeg
                            Else
                                TextOutput += "Error: No Segments installed, in this unit-op." + Chr(13) + Chr(10)
                            End If

                        Case 1
                            Errors(6).Current = True
                            TextOutput += "Error: Feed stream is multiphase - Cannot Calculate Mach No." + Chr(13) + Chr(10)
                        Case 2
                            Errors(6).Current = True
                            TextOutput += "Error: Feed stream not fully specified." + Chr(13) + Chr(10)
                        Case 3
                            TextOutput += "Error: No Feed stream." + Chr(13) + Chr(10)
                        Case 4
                            Errors(6).Current = True
                            TextOutput += "Error: Pipe has warnings, cannot calculate" + Chr(13) + Chr(10)
                        Case 5
                            Errors(6).Current = True
                            TextOutput += "Error: Pipe not solved" + Chr(13) + Chr(10)
                    End Select
                    ' Segments never reaches NoSegments inside this loop, so a blank line always
                    ' follows each record.
                    If Segments <> NoSegments Then TextOutput += Chr(13) + Chr(10)
                End With
            Next Segments
        End If

        OutputTextVar.Value = TextOutput

        ' Create array to put messages into  : Could also use CopyArray to make the code in this procedure a little more tight - see alternative.

        Dim NextPos, LastPos, ArrayID As Integer, OutputText() As String
        NextPos = 0
        LastPos = 0
        ArrayID = -1
        ' The trailing CR LF lets the last line be picked up by the loop, so the array always has
        ' at least one element.
        TextOutput = TextOutput & Chr(13) + Chr(10)
        LastPos = InStr(NextPos + 1, TextOutput, Chr(13) + Chr(10))
        Do While LastPos <> 0

            ArrayID += 1
            ' NOTE: This code will resize with available space, and disposes waste
            ReDim Preserve OutputText(ArrayID)
            OutputText(ArrayID) = Mid(TextOutput, NextPos + 1, LastPos - NextPos - 1)

            ' LastPos is the CR position, so NextPos + 1 points just past the LF. Blank lines
            ' become empty elements.
            NextPos = LastPos + 1
            LastPos = InStr(NextPos + 1, TextOutput, Chr(13) + Chr(10))
        Loop
        OutputTextArray.SetBounds(ArrayID + 1, 0, 0)
        OutputTextArray.Values = OutputText

    End Sub

    Private Sub Copy2Clipboard(ByRef TextVar As InternalTextVariable)
        Dim Str2Copy As String = TextVar.Value
        My.Computer.Clipboard.Clear()
        If Str2Copy <> "" Then
            My.Computer.Clipboard.SetText(Str2Copy)
        End If

    End Sub

    ''' <summary>
    ''' Replaces each run of two or more spaces with one tab, and LTrim drops the rest of the run.
    ''' Single spaces inside labels such as "Seg. No." stay, so the columns paste into separate
    ''' spreadsheet cells.
    ''' </summary>
    Private Sub Copy2ClipboardAsSpreadSheet(ByRef TextVar As InternalTextVariable)
        Dim Str2Copy As String = TextVar.Value
        Dim CheckPos As Integer

        If Str2Copy = "" Then
            My.Computer.Clipboard.Clear()
            Exit Sub
        End If
        CheckPos = 1
        Do
            CheckPos = InStr(CheckPos, Str2Copy, "  ")
            If CheckPos = 0 Then Exit Do
            Str2Copy = Left(Str2Copy, CheckPos - 1) & Chr(9) & LTrim(Mid(Str2Copy, CheckPos + 2))
            ' The tab takes the run's first position, so the search resumes just after it.
            CheckPos = CheckPos + 1
        Loop

        My.Computer.Clipboard.Clear()
        My.Computer.Clipboard.SetText(Str2Copy)

    End Sub

    Public Sub StatusQuery(ByRef hyStatus As HYSYS.ObjectStatus)
        Dim ID As Short, ConditionReported As Boolean

        ' The ignored state is refreshed on every query, so the "Ignored" condition follows the
        ' host setting.
        If hyContainer.ExtensionInterface.IsIgnored = True Then
            Errors(9).Current = True
        Else
            Errors(9).Current = False
        End If

        ConditionReported = False


        For ID = LBound(Errors) To UBound(Errors)
            With Errors(ID)
                If .Current = True Then
                    hyStatus.AddStatusCondition(.Level, .ID, .Description)
                    ConditionReported = True
                End If
            End With
        Next ID

        ' While any condition is reported, the single-stream results are erased so stale values
        ' are not shown.
        If ConditionReported = True Then
            hyCalcStreamSpeedSnd.Erase()
            hyCalcStreamMeanVel.Erase()
            hyCalcStreamMachNo.Erase()
        End If

    End Sub

    ''' <summary>
    ''' The message is written into entry 10 and kept until the next one replaces it;
    ''' SetupErrorsArray restores the default text only on Initialize.
    ''' </summary>
    Private Sub DealwithErrors()
        Errors(10).Current = True
        Errors(10).Description = "Unanticipated Error has occured. Error No: " & Err.Number & ", Description: " & Err.Description
    End Sub

    ''' <summary>
    ''' Deletes the plot by the same name BuildPlot gives it, then drops every COM reference before
    ''' forcing a collection.
    ''' </summary>
    Public Sub Terminate()
        ' Ensure any plots we created are destroyed (flare automatically handles most of the common ones to delete, like temp plots and level gauges)
        hyContainer.DeletePlot("ThePlot")

        hyCalcStream = Nothing
        hyPipesList = Nothing
        hySelectedPipe = Nothing
        hyPipeSegOutputText = Nothing
        hyPipeSegOutputTextArray = Nothing
        hyIntDia = Nothing
        hyPipeOutputUnits = Nothing
        hyCalcMode = Nothing
        hyPage = Nothing
        hySingleOrAllPipesSelector = Nothing
        hyCalcStreamSpeedSnd = Nothing
        hyCalcStreamMeanVel = Nothing
        hyCalcStreamMachNo = Nothing
        hyFindConnectedPipeSegs = Nothing
        hyConnectedPipeSegData = Nothing
        hyProfileLength = Nothing
        hyProfileRegime = Nothing
        hyProfileSpeedSnd = Nothing
        hyProfileVelocity = Nothing
        hyProfileMachNo = Nothing
        hyProfileHighestMach = Nothing
        hyFlowChoked = Nothing
        hyProfileSelectedPipe = Nothing
        APlot = Nothing
        hyPlotType = Nothing

        hyExtnPlot = Nothing
        hyContainer = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    Public Structure ErrorType
        Dim Level As Short
        Dim ID As Short
        Dim Description As String
        Dim Current As Boolean
    End Structure

    Public Structure PipeSegRecordMainType
        Dim UnitName As String
        Dim FeedName As String
        ''' <summary>
        ''' Codes 0 to 5 as handled in OutputResultstoTextbox.
        ''' </summary>
        Dim Status As Short 'contains the exact point where the calc failed if that is the case.
        Dim VolFlow As Double
        Dim SpeedSnd As Double
        Dim NoSegments As Short
        Dim Segments() As PipeSegRecordSubType
    End Structure

    ''' <summary>
    ''' Fields set to CONEMPTY are printed as "&lt;empty&gt;".
    ''' </summary>
    Public Structure PipeSegRecordSubType 'records only the properties that can be obtained before pressure drop calcs are run...imp. for plots
        Dim InnerDia As Double
        Dim Velocity As Double
        Dim MachNo As Double
    End Structure
End Class
