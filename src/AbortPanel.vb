' 交易中止: pick a running trade (中止リスト) and stop it: the horse comes back and the goods or the coach
' return to stock. Uses one order.
Public Class AbortPanel
    Inherits ListPanelBase

    Private runId As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        LayoutName = "中止リスト"
        Notifier.AddLine(textList, "交易中止", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "fix")
        Notifier.AddLine(textList, "交易の中止には命令書を一枚消費します", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
        btOK.Text = "中止する"
    End Sub

    Public Sub StartAbort()
        runId = 0
        ShowStep(LayoutName, Game.TradeRoutes.GetRunRows(), "", "中止できる交易がありません")
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.RowClicked
        runId = 0
        If Table(index) Then runId = CInt(Table.CellText(index, "ID"))
        btOK.Enabled = runId > 0
    End Sub

    Private Sub OnCommit() Handles Me.OkClicked
        Game.TradeRoutes.AbortRun(runId)
        Game.Ledger.AddWorkers(1)
        Refresh_Menu()
    End Sub
End Class
