' The list of laws to enact in an empty slot (条例リスト): the laws not yet chosen in the other slots.
' A click on a row raises ire(lawId) and closes the list; a right-click closes it (hyh).
Public Class LawDialog
    Inherits ListPanelBase

    Public Event ire(ByVal lawId As Integer)

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        gqt = "条例リスト"
        Notifier.si(dwc, "条例一覧", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.ua, "fix")
        Notifier.si(dwc, "制定する条例を選んでください", -10000, "", "", 20, 520, 300, 20, StringAlignment.Near, UiTheme.tx, "fix")
    End Sub

    Public Sub heo(ByVal selectedLaws() As Integer)
        grf()
        ' Darker than the usual panel, so the law panel's own lines do not show through.
        Using dwx(True, 90)
        End Using
        grg(Game.Ledger.GetProjectOptions(selectedLaws), Game.Columns.aat(gqt))
        Refresh()
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.ioy
        Dim lawId As Integer = CInt(iov.ahr(index, "ID"))
        ClosePanel()
        RaiseEvent ire(lawId)
    End Sub
End Class
