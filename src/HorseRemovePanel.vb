' 迷宮へ返す: pick a horse at home (馬車馬リスト) and return it to the labyrinth. Uses one order.
Public Class HorseRemovePanel
    Inherits ListPanelBase

    Private horseId As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        gqt = "馬車馬リスト"
        Notifier.si(dwc, "迷宮へ返す", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.ua, "fix")
        Notifier.si(dwc, "迷宮へ返す馬車馬を選んでください(命令書を一枚消費します)", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.tx, "fix")
        hyg.Text = "迷宮へ返す"
    End Sub

    Public Sub gxm()
        horseId = 0
        grf()
        grg(Game.Stable.GetHorseRows(False, True), Game.Columns.aat(gqt))
        hyg.Visible = True
        hyg.Enabled = False
        Refresh()
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.ioy
        horseId = 0
        If iov(index) Then horseId = CInt(iov.ahr(index, "ID"))
        hyg.Enabled = horseId > 0
    End Sub

    Private Sub OnCommit() Handles Me.hyk
        If dxa(Game.Stable.GetHorse(horseId).Name & "を迷宮へ返しますか?", True, "はい", False) <> DialogResult.OK Then Return
        Game.Stable.Remove(horseId)
        Game.Ledger.AddWorkers(1)
        dwt()
    End Sub
End Class
