' The end of a turn: runs the turn through the model and shows its report.
' Open: when the money can't pay this turn's upkeep (GameState.CanAffordUpkeep) the game is over
' (GameOver) and nothing is processed. Otherwise the turn is processed (ProcessTurn), the town redraws
' (Changed), the autosave slot is written (AutoSaveRequested, after every turn: no setting turns it
' off) and the report is shown a page at a time; OK turns the page and, on the last page, closes.
' Cancelled is handled by CityScreen, but once the turn is processed there is nothing to back out of,
' so it is not raised.
Public Class ResultPanel
    Inherits ScreenBase

    Public Event Cancelled()
    Public Event AutoSaveRequested()
    Public Event GameOver()

    Private Const FirstRow As Integer = 110
    Private Const RowHeight As Integer = 22
    Private ReadOnly rowsPerPage As Integer

    ' The last turn's report in display order: each header with a value above 0 followed by its
    ' detail lines (keyed header & 1..N), and the lines of no header that have a value above 0.
    Public ReadOnly Lines As New List(Of ReportLine)
    Private ReadOnly details As New HashSet(Of ReportLine)
    ' The turn's popup notices (SpawnEncounters: the names of the cities visitors came from). The
    ' visitors, with the tourists the horses carry in, spend in the shops and inns.
    Public Notices As New Collection
    ' Money, food, materials, residents and fame (by GameData.StatType) before and after the turn.
    Public Before(), After() As Integer
    Private page As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "ターン終了", "")
        rowsPerPage = (Height - 60 - FirstRow) \ RowHeight
        btOK.Visible = True
    End Sub

    Public Overrides Sub Open()
        If Not ProcessTurn() Then
            RaiseEvent GameOver()
            Exit Sub
        End If
        RaiseChanged()
        RaiseEvent AutoSaveRequested()
        page = 0
        draw_init()
        DrawPage()
    End Sub

    ' One turn end through the model; False, with nothing done, when the upkeep can't be paid.
    Public Function ProcessTurn() As Boolean
        If Not Game.Ledger.CanAffordUpkeep() Then Return False
        Dim messages As New Collection
        Dim encounters As New Collection
        Notices = New Collection
        Before = Totals()

        Game.Ledger.PayUpkeep(messages)
        Game.Ledger.FeedPopulation(messages)
        Game.CityMap.AdvanceConstruction()
        Game.CityMap.ApplyGrowthAndCrime(messages)
        Game.CityMap.UpdateSlotLevels()
        Game.CityMap.ApplyStorageBonuses()
        Game.Populace.ProcessTurn(Game.Ledger.BuildEvents(), messages)
        Game.Ledger.SpawnEncounters(encounters, Notices)
        Game.TradeRoutes.ProcessRoutes(messages, encounters)
        Game.TradeRoutes.SellToVisitors(encounters, messages)
        Game.CityMap.LodgeVisitors(encounters, messages)
        Game.TradeRoutes.ProcessProduction(messages)
        Game.Stable.ProcessTurn(messages)
        Game.Units.ProcessTurnEnd(messages)
        Game.Units.RestoreUnits(messages)
        Game.CityMap.ApplyPrisonBonus(messages)

        ' The turn's change of each value goes to the turn, season, year and total stats.
        Dim current() As Integer = Totals()
        For s As Integer = 0 To Game.ItemNames.MaxStat()
            Game.Ledger.RecordStat(CType(s, GameData.StatType), current(s) - Before(s))
        Next
        Game.Ledger.AdvanceTurn(messages)

        After = Totals()
        ' What AdvanceTurn gave (the population bonus, the surplus sold) goes to the new turn's stats.
        For s As Integer = 0 To Game.ItemNames.MaxStat()
            Game.Ledger.RecordStat(CType(s, GameData.StatType), After(s) - current(s))
        Next
        BuildLines(messages)
        Return True
    End Function

    Private Shared Function Totals() As Integer()
        Return New Integer() {Game.Ledger.Money, Game.Ledger.Food, Game.Ledger.Materials, Game.Populace.Total(), Game.Ledger.GetTotalCitySize()}
    End Function

    Private Sub BuildLines(ByVal messages As Collection)
        Lines.Clear()
        details.Clear()
        For Each l As ReportLine In messages
            If l.IsHeader Then
                If l.Value > 0 Then
                    Lines.Add(l)
                    For i As Integer = 1 To l.Value
                        If messages.Contains(l.Key & i) Then
                            Lines.Add(CType(messages(l.Key & i), ReportLine))
                            details.Add(CType(messages(l.Key & i), ReportLine))
                        End If
                    Next
                End If
            ElseIf l.Value > 0 AndAlso Not IsDetail(messages, l.Key) Then
                Lines.Add(l)
            End If
        Next
    End Sub
    ' A line keyed header & n belongs to that header.
    Private Shared Function IsDetail(ByVal messages As Collection, ByVal key As String) As Boolean
        Dim head As String = key.TrimEnd("0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c)
        Return head <> key AndAlso messages.Contains(head) AndAlso CType(messages(head), ReportLine).IsHeader
    End Function

    Private Function PageCount() As Integer
        Return Math.Max(1, (Lines.Count + rowsPerPage - 1) \ rowsPerPage)
    End Function

    Private Sub DrawPage()
        Using g As Graphics = GetGraphics(True, 60)
            Dice.DrawText(g, Game.Ledger.FormatTurnLabel(CStr(Game.Ledger.Turn)) & "になりました", UiTheme.LabelFont, New RectangleF(200, 20, 400, 24), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            For s As Integer = 0 To Game.ItemNames.MaxStat()
                Dice.DrawText(g, Game.ItemNames.StatName(CType(s, GameData.StatType)) & " " & Before(s) & " → " & After(s), UiTheme.ItemFont, New RectangleF(20 + s * 240, 60, 240, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Next
            If Notices.Count > 0 Then
                Dim names As String = ""
                For Each name As String In Notices
                    If names <> "" Then names = names & "、"
                    names = names & name
                Next
                Dice.DrawText(g, "来訪 " & names, UiTheme.ItemFont, New RectangleF(20, 84, Width - 40, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End If
            If Lines.Count = 0 Then
                Dice.DrawText(g, "報告はありません", UiTheme.LabelFont, New RectangleF(40, FirstRow, 600, RowHeight), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End If
            For i As Integer = 0 To rowsPerPage - 1
                Dim n As Integer = page * rowsPerPage + i
                If n >= Lines.Count Then Exit For
                Dim l As ReportLine = Lines(n)
                Dim x As Integer = 40 + l.Indent * 20
                If details.Contains(l) Then x = x + 20
                Dice.DrawText(g, l.Text, UiTheme.LabelFont, New RectangleF(x, FirstRow + i * RowHeight, Width - x - 40, RowHeight), Color.FromArgb(&HFF000000 Or Convert.ToInt32(l.Color, 16)), StringAlignment.Near, StringAlignment.Center, False)
            Next
            If PageCount() > 1 Then
                Dice.DrawText(g, (page + 1) & "/" & PageCount(), UiTheme.ItemFont, New RectangleF(20, Height - 40, 200, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End If
        End Using
        If page < PageCount() - 1 Then
            btOK.Text = "次へ"
        Else
            btOK.Text = "OK"
        End If
        Refresh()
    End Sub

    Private Sub ResultPanel_Commit() Handles MyBase.Commit
        If page < PageCount() - 1 Then
            page += 1
            DrawPage()
        Else
            ClosePanel()
        End If
    End Sub
End Class
