' The global module: one instance of each part of the game.
Partial Public Module Game
    Public Ledger As New GameState
    Public CityMap As New City
    Public Units As New PartyState
    Public Catalog As New Catalog
    Public ItemNames As New ItemNames
    Public TradeRoutes As New TradeRoutes
    Public AreaMap As New AreaMap
    Public World As New World
    Public Populace As New Populace
    Public Land As New Land
    Public Staff As New Staff
    Public Stable As New Stable

    ' Adds one line to a turn report. Detail lines are keyed prefix1..N; the header line of the
    ' group is keyed prefix, with value N, and shows only when N > 0.
    Public Sub AddReport(ByRef list As Collection, ByVal key As String, ByVal value As Integer, ByVal text As String, ByVal isHeader As Boolean, ByVal indent As Integer, ByVal color As String)
        Dim line As New ReportLine
        With line
            .Key = key
            .Value = value
            .Text = text
            .IsHeader = isHeader
            .Indent = indent
            .Color = color
        End With
        If list.Contains(key) Then list.Remove(key)
        list.Add(line, key)
    End Sub
End Module

Public Class ReportLine
    Public Key As String
    Public Value As Integer
    Public Text As String
    Public IsHeader As Boolean
    Public Indent As Integer
    Public Color As String
End Class
