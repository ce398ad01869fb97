Public Class DeliveryPanel
	Inherits ListPanelBase
	Private _requestId As Integer

	Private Sub RedrawSummary(Optional ByVal mode As Integer = 0)
		Using g As Graphics = dwx(True, 50)

		End Using

		Refresh()
	End Sub

	Public Sub StartDelivery()
		grf()
		hyg.Enabled = False

		RedrawSummary()

		Dim clTitle As ArrayList = Game.TradeRoutes.BuildRequestRows()

		If clTitle.Count > 0 Then
			grg(clTitle, Game.Columns.aat(gqt))
		End If
	End Sub

	Public Sub New(ByVal picture As PictureBox)
		MyBase.New(picture, "", "")

		gqt = "納品依頼リスト"

		With hyg
			.Text = "納品する"
			.Visible = True
			.Enabled = False
		End With

		Notifier.si(dwc, "納品依頼", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.ua, "fix")
		Notifier.si(dwc, "命令書を一枚消費します", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiTheme.tx, "fix")
	End Sub

	Private Sub OnRowButton(ByVal index As Integer, ByVal button As Integer) Handles Me.ioz
		_requestId = 0

		hyg.Enabled = False

		If iov(index) Then
			_requestId = CInt(iov.ahr(index, "ID"))

			hyg.Enabled = Game.TradeRoutes.CanDeliver(_requestId)
		End If
	End Sub

	Private Sub OnDeliver() Handles Me.hyk
		Dim str As String = Game.TradeRoutes.Deliver(_requestId)

		dxa(str, False, "はい", False)

		ResetScreen()

		dwt()
	End Sub
End Class
