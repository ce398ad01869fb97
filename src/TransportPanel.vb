' 観光客運搬: pick a horse ready to set out (馬車馬リスト), a city it can reach (都市リスト) and a coach it can
' pull (客車リスト). The horse brings the city's tourists, one a seat, when it arrives
' (TradeRoutes.ProcessRoutes). Uses one order.
Public Class TransportPanel
    Inherits ListPanelBase

    ''' <summary>
    ''' Zero means not chosen yet; OnRowClicked checks which of the three is still 0 to decide
    ''' whether a click picks the horse, the city or the coach.
    ''' </summary>
    Private horseId, cityId, coachId As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        Notifier.AddLine(textList, "観光客運搬", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "fix")
        Notifier.AddLine(textList, "観光客運搬には命令書を一枚消費します", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
        btOK.Text = "出発する"
    End Sub

    Public Sub StartTransport()
        ' Clearing all three sends the first click of a new run to the horse step, even after an
        ' earlier transport filled them.
        horseId = 0
        cityId = 0
        coachId = 0
        ShowStep("馬車馬リスト", Game.Stable.GetHorseRows(True), "客車を引く馬車馬を選んでください", "出発できる馬車馬がいません")
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.RowClicked
        If horseId = 0 Then
            If Not Table(index) Then Return
            horseId = CInt(Table.CellText(index, "ID"))
            Dim h As Horse = Game.Stable.GetHorse(horseId)
            ShowStep("都市リスト", Game.Ledger.GetCityRows(0, Game.Stable.Reach(h), Game.TradeRoutes.MaxRank()), h.Name & "で観光客を迎えに行く都市を選んでください(赤字の都市には行けません)", "")
        ElseIf cityId = 0 Then
            ' A city that CanReach refuses (a red row) is ignored, so cityId stays 0 and the city
            ' list keeps taking clicks.
            If Not Table(index) OrElse Not Game.TradeRoutes.CanReach(horseId, CInt(Table.CellText(index, "ID"))) Then Return
            cityId = CInt(Table.CellText(index, "ID"))
            ShowStep("客車リスト", Game.Stable.GetCoachRows(Game.Stable.GetHorse(horseId).Pw), "客車を選んでください(赤字の客車は使えません)", "")
        Else
            ' Cleared before the check so that clicking an unusable coach after a usable one drops
            ' the earlier choice and disables btOK again.
            coachId = 0
            If Table(index) AndAlso Game.Stable.CanPull(CInt(Table.CellText(index, "ID")), Game.Stable.GetHorse(horseId).Pw) Then coachId = CInt(Table.CellText(index, "ID"))
            btOK.Enabled = coachId > 0
        End If
    End Sub

    Private Sub OnCommit() Handles Me.OkClicked
        Dim n As Integer = Game.TradeRoutes.StartTransport(horseId, cityId, coachId)
        ' Marks the order as spent; GameStateTests shows AdvanceTurn setting this count back to 0.
        Game.Ledger.AddWorkers(1)
        ShowPopup(Game.Stable.GetHorse(horseId).Name & "が観光客" & n & "人を迎えに" & Game.Ledger.GetCityName(cityId) & "へ出発しました", False, "はい", False)
        Refresh_Menu()
    End Sub
End Class
