' Stand-in for the simulator's plot: records its title, axis labels and data sets; draws nothing.

Public Class TwoDimensionalPlot
    Public Class DataSet
        Public Property Name As String
        Public Property XData As Object
        Public Property YData As Object
        Public Property Colour As String
    End Class

    Public Property CursorStyle As String
    Public Property TitleData As String
    Public Property TitleBackgroundVisible As Boolean
    Public Property TitleBorderVisible As Boolean
    Public Property LegendDirection As HDirectionTypeEnum_enum
    Public Property LegendBackgroundVisible As Boolean
    Public ReadOnly Property AxisLabels As New Dictionary(Of HAxisType_enum, String)
    Public ReadOnly Property DataSets As New SortedDictionary(Of Integer, DataSet)

    ''' <summary>
    ''' Cursor style, axis label visibility and format, line style and legend base are ignored here,
    ''' while the real plot applies them.
    ''' </summary>
    Public Sub UseCursorStyle(Use As Boolean)
    End Sub

    Public Sub SetAxisLabelData(Axis As HAxisType_enum, Label As String)
        AxisLabels(Axis) = Label
    End Sub

    Public Sub SetAxisLabelVisible(Axis As HAxisType_enum, Visible As Boolean)
    End Sub

    Public Sub SetAxisFormat(Axis As HAxisType_enum, Format As String)
    End Sub

    Public Sub DestroyAllDataSets()
        DataSets.Clear()
    End Sub

    Public Sub CreateXYDataSet(Index As Integer, Name As String)
        DataSets(Index) = New DataSet With {.Name = Name}
    End Sub

    Public Sub SetDataSetXData(Index As Integer, Data As Object)
        DataSets(Index).XData = Data
    End Sub

    Public Sub SetDataSetYData(Index As Integer, Data As Object)
        DataSets(Index).YData = Data
    End Sub

    Public Sub SetDataSetColour(Index As Integer, Colour As String)
        DataSets(Index).Colour = Colour
    End Sub

    Public Sub SetDataSetLineStyle(Index As Integer, Style As HLineStyles_enum)
    End Sub

    Public Sub SetLegendBase(X As Integer, Y As Integer)
    End Sub
End Class
