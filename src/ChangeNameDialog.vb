' 馬名変更: pick a horse (馬車馬リスト), type its new name and change it. Uses no order.
Public Class ChangeNameDialog
    Inherits ListPanelBase

    ''' <summary>
    ''' The box stays hidden until a horse row is chosen; MaxLength keeps typed names to 20
    ''' characters.
    ''' </summary>
    Private ReadOnly nameBox As New TextBox
    ''' <summary>
    ''' 0 means no horse is chosen, and the OK button stays disabled.
    ''' </summary>
    Private horseId As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        With nameBox
            .Location = New Point(20, 500)
            .Size = New Size(200, 24)
            .MaxLength = 20
            .Visible = False
        End With
        LayoutName = "馬車馬リスト"
        Notifier.AddLine(textList, "馬名変更", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "fix")
        Notifier.AddLine(textList, "名前を変える馬車馬を選び、新しい名前を入力してください", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
        Controls.Add(nameBox)
        btOK.Text = "変更する"
    End Sub

    Public Sub StartRename()
        horseId = 0
        ' The list is emptied before it is filled again with the horse rows in the 馬車馬リスト layout.
        ShowEmpty()
        ShowRows(Game.Stable.GetHorseRows(), Game.Columns.GetLayout(LayoutName))
        nameBox.Visible = False
        btOK.Visible = True
        btOK.Enabled = False
        Refresh()
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.RowClicked
        If Table(index) Then
            horseId = CInt(Table.CellText(index, "ID"))
            ' The box starts with the horse's current name, taken from the 名前 column.
            nameBox.Text = Table.CellText(index, "名前")
            nameBox.Visible = True
            nameBox.Focus()
        Else
            ' When Table(index) is false, the choice is cleared and the box is hidden again.
            horseId = 0
            nameBox.Visible = False
        End If
        btOK.Enabled = horseId > 0
    End Sub

    Private Sub OnCommit() Handles Me.OkClicked
        ' A blank or whitespace-only name is ignored and the dialog stays open; otherwise the
        ' trimmed text is saved.
        If nameBox.Text.Trim() = "" Then Return
        Game.Stable.Rename(horseId, nameBox.Text.Trim())
        ClosePanel()
    End Sub
End Class
