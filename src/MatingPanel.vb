' 交配: pick a stallion, then a mare (交配リスト), and breed them: a foal joins the stable. Uses one order.
Public Class MatingPanel
    Inherits ListPanelBase

    Private sireId, damId As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        gqt = "交配リスト"
        Notifier.si(dwc, "交配", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.ua, "fix")
        Notifier.si(dwc, "交配には命令書を一枚消費します", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.tx, "fix")
        hyg.Text = "交配する"
    End Sub

    Public Sub dbb()
        sireId = 0
        damId = 0
        ShowStep(Stable.Stallion, "牡馬を選んでください")
    End Sub

    ' Lists the horses of one sex, or tells that there is none.
    Private Overloads Sub ShowStep(ByVal sex As Integer, ByVal prompt As String)
        Dim sexName As String = "牝馬"
        If sex = Stable.Stallion Then sexName = "牡馬"
        MyBase.ShowStep("交配リスト", Game.Stable.GetMatingRows(sex), prompt, "交配できる" & sexName & "がいません")
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.ioy
        If sireId = 0 Then
            If Not iov(index) Then Return
            sireId = CInt(iov.ahr(index, "ID"))
            ShowStep(Stable.Mare, Game.Stable.GetHorse(sireId).Name & "と交配する牝馬を選んでください")
        Else
            damId = 0
            If iov(index) Then damId = CInt(iov.ahr(index, "ID"))
            hyg.Enabled = damId > 0
        End If
    End Sub

    Private Sub OnCommit() Handles Me.hyk
        Dim foal As Horse = Game.Stable.Breed(sireId, damId)
        Game.Ledger.AddWorkers(1)
        Dim sexName As String = "牝"
        If foal.Sex = Stable.Stallion Then sexName = "牡"
        dxa(foal.Name & "(" & sexName & ")が生まれました", False, "はい", False)
        dwt()
    End Sub
End Class
