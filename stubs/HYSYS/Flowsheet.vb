' Stand-in for the simulator's flowsheet objects. No thermodynamics or hydraulics: the case gives
' each phase its properties and each pipe segment its sections and solved profile.

Public Enum FlashStatus_enum
    fsFlashOK = 0
    fsFlashNeeded = 1
End Enum

Public Enum PhaseType_enum
    ptVapourPhase = 1
    ptLiquidPhase = 2
    ptLiquid2Phase = 4
End Enum

Public Class Flowsheet
    Public ReadOnly Property PipeSegments As New List(Of PipeSegment)

    Default Public ReadOnly Property Item(TypeName As String) As List(Of PipeSegment)
        Get
            Return If(TypeName = "pipeseg", New List(Of PipeSegment)(PipeSegments), New List(Of PipeSegment))
        End Get
    End Property
End Class

Public Class ProcessStream
    Public Property name As String
    Public Property Fluid As New Fluid

    ''' <summary>
    ''' Gives back the stream's own Fluid, not a copy as HYSYS does, so changes made to it reach the
    ''' stream.
    ''' </summary>
    Public Function DuplicateFluid() As Fluid
        Return Fluid
    End Function
End Class

Public Class Fluid
    Public Property FlashStatus As FlashStatus_enum = FlashStatus_enum.fsFlashOK
    Public Property VapourFractionValue As Double
    Public ReadOnly Property FluidPhases As New List(Of FluidPhase)

    Public ReadOnly Property VapourPhase As FluidPhase
        Get
            Return FluidPhases.Find(Function(P) P.PhaseType = PhaseType_enum.ptVapourPhase)
        End Get
    End Property
End Class

Public Class FluidPhase
    Public Property PhaseType As PhaseType_enum
    Public ReadOnly Property ActualVolumeFlow As New InternalRealVariable
    Public ReadOnly Property Compressibility As New InternalRealVariable
    Public ReadOnly Property Temperature As New InternalRealVariable
    Public ReadOnly Property MolarHeatCapacity As New InternalRealVariable
    Public ReadOnly Property CpCv As New InternalRealVariable
    Public ReadOnly Property MolecularWeight As New InternalRealVariable

    Public ReadOnly Property CompressibilityValue As Double
        Get
            Return Compressibility.Value
        End Get
    End Property

    Public ReadOnly Property MolarHeatCapacityValue As Double
        Get
            Return MolarHeatCapacity.Value
        End Get
    End Property

    Public ReadOnly Property CpCvValue As Double
        Get
            Return CpCv.Value
        End Get
    End Property

    Public ReadOnly Property MolecularWeightValue As Double
        Get
            Return MolecularWeight.Value
        End Get
    End Property
End Class

Public Class PipeSegment
    Public Property name As String
    Public Property FeedStream As ProcessStream
    Public Property ProductStream As ProcessStream
    Public Property IsSolved As Boolean
    Public Property HasWarnings As Boolean
    ''' <summary>One inner diameter (m) a section, inlet first.</summary>
    Public Property InnerDiametersValue As Double() = {}
    ''' <summary>One entry a profile point: its distance from the inlet (m), inner diameter (m) and fluid.</summary>
    Public Property ProfileLengthsValue As Double() = {}
    Public Property ProfileInnerDiametersValue As Double() = {}
    Public Property ProfileFluids As Fluid() = {}
End Class
