' 商品売却: pick a horse ready to set out (馬車馬リスト), a city it can reach (都市リスト; too far for the
' horse or above the rank in red) and goods in stock (商品売却リスト). The horse leaves with as many as it
' carries; they are sold when it arrives (TradeRoutes.ProcessRoutes). Uses one order.
Public Class SellTradePanel
    Inherits ListPanelBase

    Private horseId, cityId, itemId As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        Notifier.AddLine(textList, "商品売却", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "fix")
        Notifier.AddLine(textList, "商品売却には命令書を一枚消費します", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
        btOK.Text = "出発する"
    End Sub

    Public Sub StartSale()
        horseId = 0
        cityId = 0
        itemId = 0
        ShowStep("馬車馬リスト", Game.Stable.GetHorseRows(True), "売却に行く馬車馬を選んでください", "出発できる馬車馬がいません")
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.RowClicked
        If horseId = 0 Then
            If Not Table(index) Then Return
            horseId = CInt(Table.CellText(index, "ID"))
            Dim h As Horse = Game.Stable.GetHorse(horseId)
            ShowStep("都市リスト", Game.Ledger.GetCityRows(0, Game.Stable.Reach(h), Game.TradeRoutes.MaxRank()), h.Name & "で売却に行く都市を選んでください(赤字の都市には行けません)", "")
        ElseIf cityId = 0 Then
            If Not Table(index) OrElse Not Game.TradeRoutes.CanReach(horseId, CInt(Table.CellText(index, "ID"))) Then Return
            cityId = CInt(Table.CellText(index, "ID"))
            ShowStep("商品売却リスト", Game.TradeRoutes.GetSaleRows(cityId), Game.Ledger.GetCityName(cityId) & "で売却する商品を選んでください", "売却できる商品がありません")
        Else
            itemId = 0
            If Table(index) Then itemId = CInt(Table.CellText(index, "ID"))
            btOK.Enabled = itemId > 0
        End If
    End Sub

    Private Sub OnCommit() Handles Me.OkClicked
        Dim n As Integer = Game.TradeRoutes.StartSale(horseId, cityId, itemId)
        If n = 0 Then Return
        Game.Ledger.AddWorkers(1)
        ShowPopup(Game.Stable.GetHorse(horseId).Name & "が" & Game.TradeRoutes.ItemName(itemId) & "を" & n & "個積んで" & Game.Ledger.GetCityName(cityId) & "へ出発しました", False, "はい", False)
        Refresh_Menu()
    End Sub
End Class
