' The stable: the carriage horses of the town.
Public Class Stable
    Private ReadOnly horses As New Collection

    Public Sub Initialize()
        horses.Clear()
    End Sub
    Public Function HorseCount() As Integer
        Return horses.Count
    End Function
    Public Function RestedCount() As Integer
        Return horses.Count
    End Function
End Class
