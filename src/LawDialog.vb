' The list of laws to enact in an empty slot (条例リスト): the laws not yet chosen in the other slots.
' A click on a row raises LawChosen(lawId) and closes the list; a right-click closes it (PanelClosed).
Public Class LawDialog
    Inherits ListPanelBase

    Public Event LawChosen(ByVal lawId As Integer)

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        LayoutName = "条例リスト"
        Notifier.AddLine(textList, "条例一覧", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "fix")
        Notifier.AddLine(textList, "制定する条例を選んでください", -10000, "", "", 20, 520, 300, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
    End Sub

    Public Sub ShowLaws(ByVal selectedLaws() As Integer)
        ShowEmpty()
        ' Darker than the usual panel, so the law panel's own lines do not show through.
        Using GetGraphics(True, 90)
        End Using
        ShowRows(Game.Ledger.GetProjectOptions(selectedLaws), Game.Columns.GetLayout(LayoutName))
        Refresh()
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.RowClicked
        Dim lawId As Integer = CInt(Table.CellText(index, "ID"))
        ClosePanel()
        RaiseEvent LawChosen(lawId)
    End Sub
End Class
