' The global module: one instance of each part of the game, reached under every name the files use.
Partial Public Module Game
    Public Ledger As New GameState
    Public ReadOnly Property qk As GameState = Ledger
    Public CityMap As New City
    Public ReadOnly Property Town As City = CityMap
    Public ReadOnly Property Facilities As City = CityMap
    Public ReadOnly Property qm As City = CityMap
    Public Units As New PartyState
    Public qj As New Catalog
    Public ReadOnly Property Catalog As Catalog = qj
    Public qi As New ItemNames
    Public ReadOnly Property ItemNames As ItemNames = qi
    Public qo As New TradeRoutes
    Public ReadOnly Property TradeRoutes As TradeRoutes = qo
    Public ql As New AreaMap
    Public World As New World
    Public Populace As New Populace
    Public ReadOnly Property Residents As Populace = Populace
    Public ReadOnly Property Population As Populace = Populace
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
    Public Sub qv(ByRef list As Collection, ByVal key As String, ByVal value As Integer, ByVal text As String, ByVal isHeader As Boolean, ByVal indent As Integer, ByVal color As String)
        AddReport(list, key, value, text, isHeader, indent, color)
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
