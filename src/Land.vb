' The land around the town: fields, improvements and discovered areas. Nothing in the game creates
' them yet, so the counters stay at 0 until something does.
Public Class Land
    Private upkeepValue As Integer
    Private seasonUpkeepValue As Integer
    Private improvements As Integer
    Private discovered As Integer ' sum of the difficulties of the discovered areas
    Private fields(4) As Integer ' by GameData.LandKind

    Public Sub Initialize()
        upkeepValue = 0
        seasonUpkeepValue = 0
        improvements = 0
        discovered = 0
        fields = New Integer(4) {}
    End Sub
    ' Per turn.
    Public Function Upkeep() As Integer
        Return upkeepValue
    End Function
    ' Per season.
    Public Function SeasonUpkeep() As Integer
        Return seasonUpkeepValue
    End Function
    Public Function ImprovementCount() As Integer
        Return improvements
    End Function
    ' The difficulty of the discovered areas ×5 (law 採集奨励) and ×10 (law 魔物討伐).
    Public Function DiscoveryCostLow() As Integer
        Return discovered * 5
    End Function
    Public Function DiscoveryCostHigh() As Integer
        Return discovered * 10
    End Function
    Public Function CountFields(ByVal kind As GameData.LandKind) As Integer
        Return fields(kind)
    End Function

    Public Function Serialize() As String
        Return Join(New String() {CStr(upkeepValue), CStr(seasonUpkeepValue), CStr(improvements), CStr(discovered), CStr(fields(1)), CStr(fields(2)), CStr(fields(3)), CStr(fields(4))}, ",")
    End Function
    Public Sub Deserialize(ByVal s As String)
        Initialize()
        If s = "" Then Return
        Dim f() As String = s.Split(","c)
        upkeepValue = CInt(f(0))
        seasonUpkeepValue = CInt(f(1))
        improvements = CInt(f(2))
        discovered = CInt(f(3))
        For i As Integer = 1 To 4
            fields(i) = CInt(f(3 + i))
        Next
    End Sub
End Class
