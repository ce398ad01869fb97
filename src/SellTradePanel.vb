' 商品売却: pick a horse ready to set out (馬車馬リスト), a city it can reach (都市リスト; too far for the
' horse or above the rank in red) and goods in stock (商品売却リスト). The horse leaves with as many as it
' carries; they are sold when it arrives (TradeRoutes.ProcessRoutes). Uses one order.
Public Class SellTradePanel
    Inherits ListPanelBase

    Private horseId, cityId, itemId As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        Notifier.si(dwc, "商品売却", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.ua, "fix")
        Notifier.si(dwc, "商品売却には命令書を一枚消費します", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.tx, "fix")
        hyg.Text = "出発する"
    End Sub

    Public Sub gyx()
        horseId = 0
        cityId = 0
        itemId = 0
        ShowStep("馬車馬リスト", Game.Stable.GetHorseRows(True), "売却に行く馬車馬を選んでください", "出発できる馬車馬がいません")
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.ioy
        If horseId = 0 Then
            If Not iov(index) Then Return
            horseId = CInt(iov.ahr(index, "ID"))
            Dim h As Horse = Game.Stable.GetHorse(horseId)
            ShowStep("都市リスト", Game.Ledger.GetCityRows(0, Game.Stable.Reach(h), Game.TradeRoutes.MaxRank()), h.Name & "で売却に行く都市を選んでください(赤字の都市には行けません)", "")
        ElseIf cityId = 0 Then
            If Not iov(index) OrElse Not Game.TradeRoutes.CanReach(horseId, CInt(iov.ahr(index, "ID"))) Then Return
            cityId = CInt(iov.ahr(index, "ID"))
            ShowStep("商品売却リスト", Game.TradeRoutes.GetSaleRows(cityId), Game.Ledger.GetCityName(cityId) & "で売却する商品を選んでください", "売却できる商品がありません")
        Else
            itemId = 0
            If iov(index) Then itemId = CInt(iov.ahr(index, "ID"))
            hyg.Enabled = itemId > 0
        End If
    End Sub

    Private Sub OnCommit() Handles Me.hyk
        Dim n As Integer = Game.TradeRoutes.StartSale(horseId, cityId, itemId)
        If n = 0 Then Return
        Game.Ledger.AddWorkers(1)
        dxa(Game.Stable.GetHorse(horseId).Name & "が" & Game.TradeRoutes.ItemName(itemId) & "を" & n & "個積んで" & Game.Ledger.GetCityName(cityId) & "へ出発しました", False, "はい", False)
        dwt()
    End Sub
End Class
