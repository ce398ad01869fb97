' The town's hired staff. Nothing in the game hires any yet, so the upkeep stays at 0 until something does.
Public Class Staff
    Private upkeepValue As Integer

    Public Sub Initialize()
        upkeepValue = 0
    End Sub
    ' Per turn.
    Public Function Upkeep() As Integer
        Return upkeepValue
    End Function

    Public Function Serialize() As String
        Return CStr(upkeepValue)
    End Function
    Public Sub Deserialize(ByVal s As String)
        upkeepValue = 0
        If s <> "" Then upkeepValue = CInt(s)
    End Sub
End Class
