' 迷宮へ返す: pick a horse at home (馬車馬リスト) and return it to the labyrinth. Uses one order.
Public Class HorseRemovePanel
    Inherits ListPanelBase

    ''' <summary>
    ''' horseId holds the ID of the chosen horse, and 0 means none is chosen, which keeps the OK
    ''' button disabled.
    ''' </summary>
    Private horseId As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        LayoutName = "馬車馬リスト"
        Notifier.AddLine(textList, "迷宮へ返す", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "fix")
        Notifier.AddLine(textList, "迷宮へ返す馬車馬を選んでください(命令書を一枚消費します)", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
        btOK.Text = "迷宮へ返す"
    End Sub

    Public Sub StartRemove()
        ' The choice is cleared on every opening, so a horse picked the last time the list was
        ' shown cannot be removed by mistake.
        horseId = 0
        ShowEmpty()
        ShowRows(Game.Stable.GetHorseRows(False, True), Game.Columns.GetLayout(LayoutName))
        btOK.Visible = True
        btOK.Enabled = False
        Refresh()
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.RowClicked
        horseId = 0
        ' The ID cell is read only when Table(index) is true; otherwise horseId stays 0.
        If Table(index) Then horseId = CInt(Table.CellText(index, "ID"))
        btOK.Enabled = horseId > 0
    End Sub

    Private Sub OnCommit() Handles Me.OkClicked
        If ShowPopup(Game.Stable.GetHorse(horseId).Name & "を迷宮へ返しますか?", True, "はい", False) <> DialogResult.OK Then Return
        Game.Stable.Remove(horseId)
        ' One more worker leaves one fewer order, because the status line counts the orders left
        ' as Prestige minus Workers.
        Game.Ledger.AddWorkers(1)
        Refresh_Menu()
    End Sub
End Class
