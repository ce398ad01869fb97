' 交易中止: pick a running trade (中止リスト) and stop it: the horse comes back and the goods or the coach
' return to stock. Uses one order.
Public Class AbortPanel
    Inherits ListPanelBase

    Private runId As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        gqt = "中止リスト"
        Notifier.si(dwc, "交易中止", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.ua, "fix")
        Notifier.si(dwc, "交易の中止には命令書を一枚消費します", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.tx, "fix")
        hyg.Text = "中止する"
    End Sub

    Public Sub gqk()
        runId = 0
        ShowStep(gqt, Game.TradeRoutes.GetRunRows(), "", "中止できる交易がありません")
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.ioy
        runId = 0
        If iov(index) Then runId = CInt(iov.ahr(index, "ID"))
        hyg.Enabled = runId > 0
    End Sub

    Private Sub OnCommit() Handles Me.hyk
        Game.TradeRoutes.AbortRun(runId)
        Game.Ledger.AddWorkers(1)
        dwt()
    End Sub
End Class
