' The drawing half of ProductionPanel: its reservation rows, the product list a row opens, and the
' queue's way to and from the model (TradeRoutes.GetQueue / SetQueue of the maker _maker).
' Row n (1..10) shows _reservations(n); the rows in number order are the queue, made one order a turn.
' A click on a row opens the maker's goods (生産物リスト): the one chosen fills the row (the first
' empty row, when the row clicked is empty), or adds one order to a row that holds it already.
' 破棄 takes one order off a row. The pointer on a row (OnSlotActivate) shows its details below the rows.
Partial Public Class ProductionPanel
	Protected _maker As Integer
	Private _editIndex As Integer
	Private _hoverIndex As Integer
	Private WithEvents fProducts As ProductListPanel

	' Fills the rows from the maker's queue in the model.
	Protected Sub LoadReservations()
		For Each r As ReservationEntry In _reservations
			r.ItemId = 0
			r.OrderCount = 0
			r.iiv = 0
			r.iiw = 0
		Next
		Dim q As List(Of KeyValuePair(Of Integer, Integer)) = Game.TradeRoutes.GetQueue(_maker)
		For i As Integer = 0 To Math.Min(q.Count, _slots.Count) - 1
			With _reservations(i + 1)
				.ItemId = q(i).Key
				.OrderCount = q(i).Value \ Game.Catalog.GetStockItem(.ItemId).iae
			End With
		Next
		_hoverIndex = 0
		_hasReordered = False
	End Sub

	' The rows as (item, units) pairs, as 生産登録 hands them on.
	Private Function ReservedPairs() As Collection
		Dim list As New Collection
		For Each r As ReservationEntry In _reservations
			If r.ItemId > 0 Then Notifier.AddPair(list, r.ItemId, Game.Catalog.GetStockItem(r.ItemId).iae * r.OrderCount)
		Next
		Return list
	End Function

	' Draws the rows' contents and the details of the row under the pointer.
	Protected Sub DrawSlots()
		Using g As Graphics = GetGraphics(True, 50)
			For Each s As ReservationSlot In _slots
				Dim x As Integer = s.Left + 10
				Dim y As Integer = s.Top + 5
				Dice.DrawString(g, CStr(s.Number), UiTheme.LabelFont, 0, x, y, 30, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
				With _reservations(s.Number)
					If .ItemId > 0 Then
						Dim it As StockItem = Game.Catalog.GetStockItem(.ItemId)
						Dice.DrawString(g, it.Name, UiTheme.LabelFont, 0, x + 40, y, 300, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
						Dice.DrawString(g, "生産数 " & it.iae * .OrderCount & "個(" & .OrderCount & "回分)", UiTheme.DetailFont, 0, x + 40, y + 25, 400, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
						Dice.DrawString(g, "原料費 " & Game.TradeRoutes.GetItemReqValue(.ItemId) * it.iae * .OrderCount & "エニス", UiTheme.DetailFont, 0, x + 40, y + 45, 400, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
					Else
						Dice.DrawString(g, "空き(クリックで生産物を追加)", UiTheme.DetailFont, 0, x + 40, y, 400, 20, Color.Gray, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
					End If
				End With
			Next
			If _hoverIndex > 0 AndAlso _reservations(_hoverIndex).ItemId > 0 Then
				Dim id As Integer = _reservations(_hoverIndex).ItemId
				Dim it As StockItem = Game.Catalog.GetStockItem(id)
				Dice.DrawString(g, it.Name & "  値段 " & it.Value & "  原料費 " & Game.TradeRoutes.GetItemReqValue(id) & "  在庫 " & Game.TradeRoutes.GetStockCount(id) & "個", UiTheme.LabelFont, 0, 20, 610, 800, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
			End If
		End Using
		Refresh()
	End Sub

	' The pointer came onto row e.
	Private Sub OnSlotActivate(ByVal e As Object)
		Dim Index As Integer = CInt(e)

		_hoverIndex = Index
		DrawSlots()

		RaiseEvent SlotActivated(Index)
	End Sub

	Private Sub OnSlotSelected(ByVal Index As Integer) Handles Me.SlotSelected
		_editIndex = Index
		If fProducts Is Nothing Then fProducts = New ProductListPanel(Me)
		fProducts.Start(_maker, ReservedPairs())
	End Sub

	Private Sub OnProductPicked(ByVal itemId As Integer) Handles fProducts.Picked
		SetProduct(_editIndex, itemId)
	End Sub

	' Puts one order of itemId on row Index (see the top of the file).
	Protected Sub SetProduct(ByVal Index As Integer, ByVal itemId As Integer)
		If _reservations(Index).ItemId = itemId Then
			_reservations(Index).OrderCount += 1
		Else
			If _reservations(Index).ItemId = 0 Then
				Do While Index > 1 AndAlso _reservations(Index - 1).ItemId = 0
					Index -= 1
				Loop
			End If
			With _reservations(Index)
				.ItemId = itemId
				.OrderCount = 1
				.iiv = 0
			End With
		End If
		_hasReordered = True
		DrawSlots()
	End Sub

	Private Sub OnSlotCleared(ByVal Index As Integer) Handles Me.SlotCleared
		If _reservations(Index).OrderCount > 1 Then
			_reservations(Index).OrderCount -= 1
			_hasReordered = True
		End If
		DrawSlots()
	End Sub

	Private Sub OnSlotsChanged(ByVal Index As Integer) Handles Me.SlotMovedForward, Me.SlotMovedBackward, Me.SlotRemoved
		DrawSlots()
	End Sub
End Class

' The goods a maker makes (生産物リスト); a click on a row raises Picked(item id) and closes the list.
Public Class ProductListPanel
	Inherits ListPanelBase

	Public Event Picked(ByVal itemId As Integer)

	Public Sub New(ByVal canvas As PictureBox)
		MyBase.New(canvas, "生産物", "生産する商品を選んでください")
		LayoutName = "生産物リスト"
	End Sub

	Public Sub Start(ByVal maker As Integer, ByVal reserved As Collection)
		ShowEmpty()
		ShowRows(Game.TradeRoutes.BuildProductRows(maker, reserved), Game.Columns.GetLayout(LayoutName))
		Refresh()
	End Sub

	Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.RowClicked
		Dim itemId As Integer = CInt(Table.CellText(index, "ID"))
		ClosePanel()
		RaiseEvent Picked(itemId)
	End Sub
End Class
