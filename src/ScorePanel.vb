' The final score, after the ending scene: the town's and the party's own totals. Closing it (OK or
' a right-click) raises Closed, and CityScreen goes back to the title.
Public Class ScorePanel
    Inherits ScreenBase

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "最終スコア", "右クリックでタイトルに戻ります")
        btOK.Text = "タイトルへ"
        btOK.Visible = True
    End Sub

    Public Overrides Sub Open()
        draw_init()
        Dim y As Integer = 70
        For Each line As String In ScoreLines()
            Notifier.AddLine(textList, line, -10000, "", "", 40, y, 600, 20, StringAlignment.Near, UiTheme.LabelFont, "")
            y += 26
        Next
        Using GetGraphics(True, 50)
        End Using
        Refresh()
    End Sub

    ' The lines of the score: each a name and a total of the model.
    Public Function ScoreLines() As List(Of String)
        Dim lines As New List(Of String)
        lines.Add("赴任暦　" & Game.Ledger.FormatTurnLabel(CStr(Game.Ledger.Turn)))
        lines.Add("所持金　" & Game.Ledger.Money)
        lines.Add("人口　" & Game.Populace.Total())
        lines.Add("地区　" & Game.CityMap.CountActiveCards())
        lines.Add("観光値　" & Game.CityMap.CalculateScore())
        Dim total As StatEntry = Game.Ledger.GetStat(GameData.StatKind.Total)
        For i As Integer = 0 To Game.ItemNames.MaxStat()
            lines.Add("累計" & Game.ItemNames.StatName(CType(i, GameData.StatType)) & "　" & total(i))
        Next
        lines.Add("迷宮探索回数　" & Game.Units.SumVisitCounts())
        lines.Add("迷宮踏破数　" & Game.Units.SumClearCounts())
        lines.Add("モンスター撃破数　" & Game.Units.SumDefeatCounts())
        lines.Add("財宝発見数　" & Game.Units.CountAcquiredTreasures())
        Return lines
    End Function

    Private Sub OnClose() Handles Me.Commit
        ClosePanel()
    End Sub
End Class
