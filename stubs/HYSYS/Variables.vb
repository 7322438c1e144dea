' Stand-in for the simulator's type library: the extension's variables, held in SI units.

Public Class InternalVariableWrapper
    Public Property Tag As String
    Public Property Variable As Object
End Class

Public Class InternalRealVariable
    Public Property Value As Double = -32767

    Public ReadOnly Property IsKnown As Boolean
        Get
            Return Value <> -32767
        End Get
    End Property

    ''' <summary>
    ''' The unit is ignored and the stored SI value is returned, whereas HYSYS converts to the unit
    ''' named.
    ''' </summary>
    Public Function GetValue(Unit As String) As Double
        Return Value
    End Function

    Public Sub SetValue(NewValue As Double, Optional Unit As String = "")
        Value = NewValue
    End Sub

    Public Sub [Erase]()
        Value = -32767
    End Sub
End Class

Public Class InternalTextVariable
    Public Property Value As String = ""
End Class

Public Class InternalRealFlexVariable
    Public Property Values As Double() = {}

    Public Sub SetBounds(Size As Integer, Lower As Integer, Dimension As Integer)
        Values = New Double(Size - 1) {}
    End Sub
End Class

Public Class InternalTextFlexVariable
    Public Property Values As String() = {}

    Public Sub SetBounds(Size As Integer, Lower As Integer, Dimension As Integer)
        Values = New String(Size - 1) {}
    End Sub
End Class

Public Class InternalObjectVariable
    Public Property [Object] As Object
End Class
