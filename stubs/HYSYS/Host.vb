' Stand-in for the simulator host: the container that makes the extension's variables from its
' definition file, starts the extension by its ProgId and plays the user's and the solver's part.

Public Enum HPlotType_enum
    hptTwoDimensionalPlot = 0
End Enum

Public Enum HAxisType_enum
    hatXAxis = 0
    hatYAxis = 1
End Enum

Public Enum HLineStyles_enum
    hlsLineSolid = 0
End Enum

Public Enum HDirectionTypeEnum_enum
    hdteHorizontal = 0
    hdteVertical = 1
End Enum

Public Class UnitOperationInterface
    Public Property IsIgnored As Boolean
End Class

Public Class ObjectStatus
    Public ReadOnly Property Conditions As New List(Of Tuple(Of Integer, Integer, String))

    Public Sub AddStatusCondition(Level As Integer, ID As Integer, Description As String)
        Conditions.Add(Tuple.Create(Level, ID, Description))
    End Sub
End Class

Public Class ExtnUnitOperationContainer
    Private ReadOnly ProgId As String
    Private ReadOnly Variables As New Dictionary(Of String, InternalVariableWrapper)
    Private Extension As Object
    Private SolveDue As Boolean

    Public ReadOnly Property Flowsheet As Flowsheet
    Public ReadOnly Property ExtensionInterface As New UnitOperationInterface
    Public ReadOnly Property Plots As New Dictionary(Of String, TwoDimensionalPlot)
    Public ReadOnly Property OpenedViews As New List(Of String)
    Public Property SolveCompleteCount As Integer

    ''' <summary>The definition file: the ProgId, then one variable a line, its tag and its type.</summary>
    Public Sub New(Flowsheet As Flowsheet, DefinitionFile As String)
        Me.Flowsheet = Flowsheet
        Dim Lines = IO.File.ReadAllLines(DefinitionFile)
        ProgId = Lines(0).Trim()
        For Each Line In Lines.Skip(1)
            Dim Parts = Line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If Parts.Length < 2 Then Continue For
            Dim Variable As Object
            Select Case Parts(1)
                Case "Real" : Variable = New InternalRealVariable
                Case "Text" : Variable = New InternalTextVariable
                Case "RealFlex" : Variable = New InternalRealFlexVariable
                Case "TextFlex" : Variable = New InternalTextFlexVariable
                Case "Object" : Variable = New InternalObjectVariable
                Case Else : Throw New IO.InvalidDataException("Unknown variable type: " & Line)
            End Select
            Variables(Parts(0)) = New InternalVariableWrapper With {.Tag = Parts(0), .Variable = Variable}
        Next
    End Sub

    Public Function FindVariable(Tag As String) As InternalVariableWrapper
        Return Variables(Tag)
    End Function

    Public Sub TriggerSolver()
        SolveDue = True
    End Sub

    Public Sub SolveComplete()
        SolveCompleteCount += 1
    End Sub

    Public Sub BuildPlot2(Name As String, ByRef Plot As TwoDimensionalPlot, PlotType As HPlotType_enum)
        Plot = New TwoDimensionalPlot
        Plots(Name) = Plot
    End Sub

    Public Sub DeletePlot(Name As String)
        Plots.Remove(Name)
    End Sub

    Public Sub OpenView(Name As String)
        OpenedViews.Add(Name)
    End Sub

    ' The host's part: adding or reopening the unit operation, the user's edits, the solver, the
    ' status window and deleting the unit operation.

    ''' <summary>Makes the extension by its ProgId; IsRecalling True reopens a saved case on the kept variables.</summary>
    Public Sub Initialize(IsRecalling As Boolean)
        Extension = CreateObject(ProgId)
        Extension.Initialize(Me, IsRecalling)
        RunDueSolve()
    End Sub

    ''' <summary>The user's edit or button press in the view.</summary>
    Public Sub SetVariable(Tag As String, Optional NewValue As Object = Nothing)
        Dim Wrapper = Variables(Tag)
        If NewValue IsNot Nothing Then
            If TypeOf Wrapper.Variable Is InternalObjectVariable Then
                Wrapper.Variable.Object = NewValue
            Else
                Wrapper.Variable.Value = NewValue
            End If
        End If
        Extension.VariableChanged(Wrapper)
        RunDueSolve()
    End Sub

    Private Sub RunDueSolve()
        If SolveDue Then
            SolveDue = False
            Extension.Execute(False)
        End If
    End Sub

    Public Function Status() As ObjectStatus
        Dim Result As New ObjectStatus
        Extension.StatusQuery(Result)
        Return Result
    End Function

    Public Sub Delete()
        Extension.Terminate()
        Extension = Nothing
    End Sub
End Class
