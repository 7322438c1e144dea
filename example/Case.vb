Imports HYSYS

''' <summary>
''' The example's case: stream Feed (air at 300 K, 0.5 m3/s) feeds pipe segment P1 (sections of 0.1
''' and 0.08 m bore, solved, a profile of three points) whose product Out feeds pipe segment P2.
''' </summary>
Public Module ExampleCase

    ''' <summary>A single-phase gas: volume flow m3/s, temperature K, molecular weight kg/kmol, molar Cp kJ/kmol K.</summary>
    Public Function GasFluid(VolFlow As Double, Optional Temperature As Double = 300, Optional Compressibility As Double = 1,
                             Optional MolWeight As Double = 28.97, Optional MolarCp As Double = 29.1, Optional CpCv As Double = 1.4) As Fluid
        Dim Gas As New Fluid With {.VapourFractionValue = 1}
        Dim Phase As New FluidPhase With {.PhaseType = PhaseType_enum.ptVapourPhase}
        Phase.ActualVolumeFlow.Value = VolFlow
        Phase.Temperature.Value = Temperature
        Phase.Compressibility.Value = Compressibility
        Phase.MolecularWeight.Value = MolWeight
        Phase.MolarHeatCapacity.Value = MolarCp
        Phase.CpCv.Value = CpCv
        Gas.FluidPhases.Add(Phase)
        Return Gas
    End Function

    Public Function NewCase() As Flowsheet
        Dim Feed As New ProcessStream With {.name = "Feed", .Fluid = GasFluid(0.5)}
        Dim Out As New ProcessStream With {.name = "Out", .Fluid = GasFluid(0.6)}
        Dim Case1 As New Flowsheet
        Case1.PipeSegments.Add(New PipeSegment With {
            .name = "P1", .FeedStream = Feed, .ProductStream = Out, .IsSolved = True,
            .InnerDiametersValue = {0.1, 0.08},
            .ProfileLengthsValue = {0, 50, 100},
            .ProfileInnerDiametersValue = {0.1, 0.08, 0.08},
            .ProfileFluids = {GasFluid(0.5), GasFluid(0.55), GasFluid(0.6)}})
        Case1.PipeSegments.Add(New PipeSegment With {
            .name = "P2", .FeedStream = Out, .IsSolved = True, .InnerDiametersValue = {0.15}})
        Return Case1
    End Function

End Module
