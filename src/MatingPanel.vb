' 交配: pick a stallion, then a mare (交配リスト), and breed them: a foal joins the stable. Uses one order.
Public Class MatingPanel
    Inherits ListPanelBase

    ''' <summary>
    ''' A sireId of 0 means no stallion has been picked yet, and OnRowClicked uses it to tell which
    ''' step it is in.
    ''' </summary>
    Private sireId, damId As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        LayoutName = "交配リスト"
        Notifier.AddLine(textList, "交配", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "fix")
        Notifier.AddLine(textList, "交配には命令書を一枚消費します", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
        btOK.Text = "交配する"
    End Sub

    ''' <summary>
    ''' Both ids are cleared so the next row click is taken as the stallion step.
    ''' </summary>
    Public Sub StartMating()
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

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.RowClicked
        If sireId = 0 Then
            ' Table(index) is the row's check state after the table has toggled it, so a second
            ' click that unchecks the stallion row picks nothing.
            If Not Table(index) Then Return
            sireId = CInt(Table.CellText(index, "ID"))
            ShowStep(Stable.Mare, Game.Stable.GetHorse(sireId).Name & "と交配する牝馬を選んでください")
        Else
            ' For example, clicking the mare row with ID 7 checks it, so damId becomes 7 and OK is
            ' enabled. Clicking it again unchecks it, so damId becomes 0 and OK is disabled.
            damId = 0
            If Table(index) Then damId = CInt(Table.CellText(index, "ID"))
            btOK.Enabled = damId > 0
        End If
    End Sub

    Private Sub OnCommit() Handles Me.OkClicked
        Dim foal As Horse = Game.Stable.Breed(sireId, damId)
        Game.Ledger.AddWorkers(1)
        Dim sexName As String = "牝"
        ' The popup names the foal with 牡 when its Sex equals Stable.Stallion and 牝 otherwise.
        If foal.Sex = Stable.Stallion Then sexName = "牡"
        ShowPopup(foal.Name & "(" & sexName & ")が生まれました", False, "はい", False)
        Refresh_Menu()
    End Sub
End Class
