''' <summary>
''' Lists delivery requests and lets the player deliver one. StartDelivery fills the table from
''' Game.TradeRoutes.BuildRequestRows. A cell click stores that row's ID in _requestId and enables
''' OK only when CanDeliver accepts it. OK passes the stored ID to Deliver, shows the returned
''' message, then resets the screen and menu.
''' </summary>
Public Class DeliveryPanel
	Inherits ListPanelBase
	Private _requestId As Integer

	Private Sub RedrawSummary(Optional ByVal mode As Integer = 0)
		Using g As Graphics = GetGraphics(True, 50)

		End Using

		Refresh()
	End Sub

	Public Sub StartDelivery()
		ShowEmpty()
		btOK.Enabled = False

		RedrawSummary()

		Dim clTitle As ArrayList = Game.TradeRoutes.BuildRequestRows()

		If clTitle.Count > 0 Then
			ShowRows(clTitle, Game.Columns.GetLayout(LayoutName))
		End If
	End Sub

	Public Sub New(ByVal picture As PictureBox)
		MyBase.New(picture, "", "")

		LayoutName = "納品依頼リスト"

		With btOK
			.Text = "納品する"
			.Visible = True
			.Enabled = False
		End With

		Notifier.AddLine(textList, "納品依頼", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "fix")
		Notifier.AddLine(textList, "命令書を一枚消費します", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
	End Sub

	Private Sub OnRowButton(ByVal index As Integer, ByVal button As Integer) Handles Me.CellClicked
		' Cleared first so that a click failing the Table(index) check leaves no earlier ID for
		' OnDeliver to send.
		_requestId = 0

		btOK.Enabled = False

		If Table(index) Then
			_requestId = CInt(Table.CellText(index, "ID"))

			btOK.Enabled = Game.TradeRoutes.CanDeliver(_requestId)
		End If
	End Sub

	Private Sub OnDeliver() Handles Me.OkClicked
		Dim str As String = Game.TradeRoutes.Deliver(_requestId)

		ShowPopup(str, False, "はい", False)

		ResetScreen()

		Refresh_Menu()
	End Sub
End Class
