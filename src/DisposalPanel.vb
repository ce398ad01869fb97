''' <summary>
''' Lets the player sell stock. StartDisposal loads Game.TradeRoutes.BuildStockRows into the table,
''' and cell buttons move units between each row's 在庫 and 処分数 columns. After each move,
''' RedrawSummary totals the queued count and price and enables OK only when something is queued. OK
''' first checks Game.Ledger.CanHireWorker. It then calls DisposeStock for every row with a positive
''' 処分数, credits the summed returns with AddMoney, calls AddWorkers(1) and resets the screen.
''' </summary>
Public Class DisposalPanel
	Inherits ListPanelBase
	Private _selectedRow As Integer

	Private Sub RedrawSummary(Optional ByVal mode As Integer = 0)
		Using g As Graphics = GetGraphics(True, 50)
			Dim total As Integer = 0
			Dim count As Integer = 0
			Dim row As Integer
			Dim amount As Integer

			For row = 0 To Table.LastRow
				amount = CInt(Table.CellText(row, "処分数"))
				If amount > 0 Then
					count += amount
					' The shown total is 処分数 times the row's 値段, e.g. 3 units at 40 gives 120. The
					' cash credited on OK is what DisposeStock returns, not this figure.
					total += amount * CInt(Table.CellText(row, "値段"))
				End If
			Next

			Dice.DrawText(g, "売却数 " & count & " 売却金額 " & total & "エニス", UiTheme.LabelFont, New RectangleF(TableLeft, 500, 500, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

			If count > 0 Then
				btOK.Enabled = True
			Else
				btOK.Enabled = False
			End If
		End Using

		Refresh()
	End Sub

	Public Sub StartDisposal()
		_selectedRow = 0

		ShowEmpty()

		Using g As Graphics = GetGraphics(True, 50)

		End Using

		Dim clTitle As ArrayList = Game.TradeRoutes.BuildStockRows()

		If clTitle.Count > 0 Then
			ShowRows(clTitle, Game.Columns.GetLayout(LayoutName))
		Else
			' RedrawSummary still runs after this message, so the totals line is drawn and OK is
			' set from the count.
			Notifier.AddLine(textList, "処分できる商品がありません", -10000, "", "", TableLeft, TableTop, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "")
		End If

		RedrawSummary()
	End Sub

	Public Sub New(ByVal picture As PictureBox)
		MyBase.New(picture, "", "")

		LayoutName = "在庫リスト"

		With btOK
			.Text = "売却する"
			.Visible = True
			.Enabled = False
		End With

		Notifier.AddLine(textList, "在庫調整", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "fix")
		Notifier.AddLine(textList, "在庫を価格の半分の値段で処分します", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
		Notifier.AddLine(textList, "命令書を一枚消費します", -10000, "", "", 20, 570, 300, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
	End Sub

	Private Sub OnDispose() Handles Me.OkClicked
		If Not Game.Ledger.CanHireWorker() Then
			ShowPopup("命令書が足りません", False, "はい", False)
			Exit Sub
		End If

		Dim cash As Integer = 0
		Dim num As Integer = 0
		Dim price As Integer
		Dim count As Integer
		Dim str As String

		For i As Integer = 0 To Table.LastRow
			count = CInt(Table.CellText(i, "処分数"))

			If count > 0 Then
				price = Game.TradeRoutes.DisposeStock(CInt(Table.CellText(i, "ID")), count)

				cash += price
				num += count
			End If
		Next

		str = num & "個を処分しました(売却価格" & cash & "エニス)"

		ShowPopup(str, False, "はい", False)

		' Ledger changes happen once, after the loop, using the summed cash and a single
		' AddWorkers call.
		Game.Ledger.AddMoney(cash)
		Game.Ledger.AddWorkers(1)

		ResetScreen()

		Refresh_Menu()
	End Sub

	Private Sub OnRowEvent(ByVal index As Integer, ByVal button As Integer) Handles Me.RowClicked
	End Sub

	Private Sub OnRowButton(ByVal index As Integer, ByVal button As Integer) Handles Me.CellClicked
		Dim add As Integer = 0
		Dim stockCount As Integer = CInt(Table.CellText(index, "在庫"))
		Dim disposeCount As Integer = CInt(Table.CellText(index, "処分数"))

		' Buttons 11 and 12 queue 1 or 10 units from 在庫 into 処分数, and 10 and 9 return 1 or 10
		' units. Each amount is capped at what the source column holds, e.g. asking for 10 with 7
		' in stock moves 7. A zero amount moves nothing and skips the redraw.
		Select Case button
			Case 11, 12
				If button = 12 Then
					add = 10
				ElseIf button = 11 Then
					add = 1
				End If

				If stockCount < add Then
					add = stockCount
				End If

				If add > 0 Then
					Table.BeginUpdate()

					Table.MoveAmount(index, "在庫", "処分数", add)

					Table.EndUpdate()

					RedrawSummary()
				End If
			Case 9, 10
				If button = 10 Then
					add = 1
				ElseIf button = 9 Then
					add = 10
				End If

				If disposeCount < add Then
					add = disposeCount
				End If

				If add > 0 Then
					Table.BeginUpdate()

					Table.MoveAmount(index, "処分数", "在庫", add)

					Table.EndUpdate()

					RedrawSummary()
				End If
		End Select
	End Sub

	Private Sub OnListEvent() Handles Me.ChecksChanged
	End Sub
End Class
