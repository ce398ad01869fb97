' A stored number of the game state (money, turn, stats …). The key every record takes is kept as given.
Public Class Counter
    Private ReadOnly key As String
    Private value As Long
    Public Property MaxValue As Long

    Public Sub New(ByVal key As String, ByVal initial As Long, ByVal tag As String)
        Me.key = key
        value = initial
    End Sub
    Public Function GetValue() As Long
        Return value
    End Function
    Public Sub SetValue(ByVal v As Long)
        value = v
        If MaxValue > 0 AndAlso value > MaxValue Then value = MaxValue
    End Sub
    Public Sub Plus(ByVal n As Long)
        SetValue(value + n)
    End Sub
    Public Sub Minus(ByVal n As Long)
        SetValue(value - n)
    End Sub
End Class
