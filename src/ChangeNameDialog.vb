' 馬名変更: pick a horse (馬車馬リスト), type its new name and change it. Uses no order.
Public Class ChangeNameDialog
    Inherits ListPanelBase

    Private ReadOnly nameBox As New TextBox
    Private horseId As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        With nameBox
            .Location = New Point(20, 500)
            .Size = New Size(200, 24)
            .MaxLength = 20
            .Visible = False
        End With
        gqt = "馬車馬リスト"
        Notifier.si(dwc, "馬名変更", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.ua, "fix")
        Notifier.si(dwc, "名前を変える馬車馬を選び、新しい名前を入力してください", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.tx, "fix")
        Controls.Add(nameBox)
        hyg.Text = "変更する"
    End Sub

    Public Sub gvy()
        horseId = 0
        grf()
        grg(Game.Stable.GetHorseRows(), Game.Columns.aat(gqt))
        nameBox.Visible = False
        hyg.Visible = True
        hyg.Enabled = False
        Refresh()
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.ioy
        If iov(index) Then
            horseId = CInt(iov.ahr(index, "ID"))
            nameBox.Text = iov.ahr(index, "名前")
            nameBox.Visible = True
            nameBox.Focus()
        Else
            horseId = 0
            nameBox.Visible = False
        End If
        hyg.Enabled = horseId > 0
    End Sub

    Private Sub OnCommit() Handles Me.hyk
        If nameBox.Text.Trim() = "" Then Return
        Game.Stable.Rename(horseId, nameBox.Text.Trim())
        ClosePanel()
    End Sub
End Class
