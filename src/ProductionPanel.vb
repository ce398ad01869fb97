' Shows ten reservation slots in a two-column grid over an eleven-entry _reservations array and
' turns slot actions into protected events for other code to handle. Each handler converts the
' index it receives as Object. The move and remove paths first trade entry contents inside
' _reservations and set _hasReordered before raising their event. The submit button gathers every
' filled entry into a Collection of item ID and quantity pairs and raises ReservationRequested,
' unless entry 10 is already filled.
Partial Public Class ProductionPanel
	Inherits ScreenBase
	Protected _slotOriginY As Integer = 60
	Protected _slotOriginX As Integer = 20
	Protected _slotGapX As Integer = 40
	Protected _slotGapY As Integer = 20
	''' <summary>
	''' Two slots share the 1280-pixel width: (1280 - 40 - 40) \ 2 = 600 each, so the right column
	''' starts at 20 + 640 = 660.
	''' </summary>
	Protected _slotWidth As Integer = (1280 - (_slotOriginX * 2) - _slotGapX) \ 2
	Protected _slotHeight As Integer = 85
	Protected Event SlotSelected As SlotSelectedHandler
	Protected Event SlotCleared As SlotClearedHandler
	Protected Event SlotMovedForward As SlotMovedForwardHandler
	Protected Event SlotMovedBackward As SlotMovedBackwardHandler
	Protected Event SlotRemoved As SlotRemovedHandler
	Protected Event SlotActivated As SlotActivatedHandler
	Protected Event ReservationRequested As ReservationRequestedHandler

	''' <summary>
	''' _slots(9) holds ten slots (0 to 9), while _reservations(10) holds eleven entries.
	''' OnSubmitClick tests index 10 for a full list.
	''' </summary>
	Protected _slots(9) As ReservationSlot
	Protected _reservations(10) As ReservationEntry
	Protected _hasReordered As Boolean

	Protected WithEvents SubmitButton As ActionButton

	Public Sub New(ByVal picture As PictureBox, Optional ByVal caption As String = "", Optional ByVal note As String = "")
		MyBase.New(picture, caption, note)

		CloseOnRightClick = False

		Dim i As Integer
		' Slot i sits at column i Mod 2 and row i \ 2, e.g. slot 5 gets Left 660, Top 60 + 2 × 105
		' = 270 and Number 6.
		For i = _slots.Count - 1 To 0 Step -1
			_slots(i) = New ReservationSlot(Me)
			With _slots(i)
				.Left = _slotOriginX + (i Mod 2) * (_slotGapX + _slotWidth)
				.Top = _slotOriginY + (i \ 2) * (_slotHeight + _slotGapY)
				.Number = i + 1	'1起算
				.Width = _slotWidth
				.Height = _slotHeight

				AddHandler .Selected, AddressOf OnSlotSelect
				AddHandler .ClearClicked, AddressOf OnSlotClear
				AddHandler .MoveForwardClicked, AddressOf OnSlotMoveForward
				AddHandler .MoveBackwardClicked, AddressOf OnSlotMoveBackward
				AddHandler .RemoveClicked, AddressOf OnSlotRemove
				AddHandler .Hovered, AddressOf OnSlotActivate
			End With
		Next

		For i = 0 To _reservations.Count - 1
			_reservations(i) = New ReservationEntry("僕は王国行政官")
		Next

		SubmitButton = New ActionButton
		With SubmitButton
			.Size = New Size(200, btOK.Height)
			.Text = "生産登録"
			.Location = New Point((ClientSize.Width - .Width) \ 2, btOK.Top)
			.Font = UiTheme.LabelFont
			.TextAlign = ContentAlignment.TopLeft
			.BackColor = Color.Transparent
			.ForeColor = Color.White
		End With
		Controls.Add(SubmitButton)
	End Sub

	''' <summary>
	''' 追加する
	''' </summary>
	Private Sub OnSlotSelect(ByVal e As Object)
		Dim Index As Integer = CInt(e)

		RaiseEvent SlotSelected(Index)

		' _pressedIndex changes only while no press is recorded by OnMouseDown.
		If Not _isMouseDown Then
			_pressedIndex = Index
		End If
	End Sub

	''' <summary>
	''' 破棄する
	''' </summary>
	Private Sub OnSlotClear(ByVal e As Object)
		Dim Index As Integer = CInt(e)

		RaiseEvent SlotCleared(Index)

		If Not _isMouseDown Then
			' -1 marks that no slot is pressed.
			_pressedIndex = -1
		End If
	End Sub

	''' <summary>
	''' Indexを入れかえる
	''' </summary>
	Private Sub SwapReservations(ByVal Index1 As Integer, ByVal Index2 As Integer)
		' Trades the five fields through a temporary entry, so each array position keeps its own
		' object and only the contents change places.
		Dim temp As ReservationEntry = New ReservationEntry("僕は王国行政官")

		temp.iiw = _reservations(Index1).iiw
		temp.iit = _reservations(Index1).iit
		temp.OrderCount = _reservations(Index1).OrderCount
		temp.ItemId = _reservations(Index1).ItemId
		temp.iiv = _reservations(Index1).iiv

		With _reservations(Index1)
			.iiw = _reservations(Index2).iiw
			.iit = _reservations(Index2).iit
			.OrderCount = _reservations(Index2).OrderCount
			.ItemId = _reservations(Index2).ItemId
			.iiv = _reservations(Index2).iiv
		End With

		With _reservations(Index2)
			.iiw = temp.iiw
			.iit = temp.iit
			.OrderCount = temp.OrderCount
			.ItemId = temp.ItemId
			.iiv = temp.iiv
		End With
	End Sub

	''' <summary>
	''' 上にあげる
	''' </summary>
	Private Sub OnSlotMoveForward(ByVal e As Object)
		Dim Index As Integer = CInt(e)

		MoveForward(Index, True)
	End Sub

	''' <summary>
	''' 上にあげる
	''' </summary>
	Private Sub MoveForward(ByVal Index As Integer, Optional ByVal alert_on As Boolean = False)
		popupList.Clear()

		' Index 10 has no successor and is refused. Otherwise the next entry must have ItemId > 0,
		' while the current entry is not checked.
		If Index < _reservations.Count - 1 Then
			If _reservations(Index + 1).ItemId > 0 Then
				SwapReservations(Index, Index + 1)

				_hasReordered = True

				RaiseEvent SlotMovedForward(Index)
			Else
				If alert_on Then
					Notifier.AddLine(popupList, "空欄とは入れ替えできません", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")

					ShowPopup(popupList, False, "はい")
				End If
			End If
		Else
			If alert_on Then
				Notifier.AddLine(popupList, "入れ替えできません", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")

				ShowPopup(popupList, False, "はい")
			End If
		End If
	End Sub

	''' <summary>
	''' 下げる
	''' </summary>
	Private Sub OnSlotMoveBackward(ByVal e As Object)
		Dim Index As Integer = CInt(e)

		MoveBackward(Index, True)
	End Sub

	''' <summary>
	''' 下げる
	''' </summary>
	Private Sub MoveBackward(ByVal Index As Integer, Optional ByVal alert_on As Boolean = False)
		popupList.Clear()

		' Indices 0 and 1 are refused, so entry 0 is never swapped here. Both the current and
		' previous entries must have ItemId > 0.
		If Index > 1 Then
			If _reservations(Index - 1).ItemId > 0 AndAlso _reservations(Index).ItemId > 0 Then
				SwapReservations(Index, Index - 1)

				_hasReordered = True

				RaiseEvent SlotMovedBackward(Index)
			Else
				If alert_on Then
					Notifier.AddLine(popupList, "空欄とは入れ替えできません", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")

					ShowPopup(popupList, False, "はい")
				End If
			End If
		Else
			If alert_on Then
				Notifier.AddLine(popupList, "入れ替えできません", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")

				ShowPopup(popupList, False, "はい")
			End If
		End If
	End Sub

	''' <summary>
	''' 消す
	''' </summary>
	Private Sub OnSlotRemove(ByVal e As Object)
		Dim Index As Integer = CInt(e)

		popupList.Clear()

		If _reservations(Index).ItemId > 0 Then
			' The prompt shows the array index, not the slot's 1-based Number.
			Dim str As String = Index & "を削除しますか(生産中の場合は破棄します)"

			Notifier.AddLine(popupList, str, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")

			If ShowPopup(popupList, True, "はい") = DialogResult.OK Then
				With _reservations(Index)
					.iiw = 0
					.OrderCount = 0
					.ItemId = 0
					.iiv = 0
				End With

				' Successive swaps move the cleared entry to the end and shift later entries up
				' one place, e.g. removing 2 moves entries 3 to 10 into 2 to 9 and leaves index 10
				' blank.
				If Index < _reservations.Count - 1 Then
					For x As Integer = Index To _reservations.Count - 2
						SwapReservations(x, x + 1)
					Next
				End If

				_hasReordered = True

				RaiseEvent SlotRemoved(Index)
			End If
		Else
			Notifier.AddLine(popupList, "空欄は削除できません", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")

			ShowPopup(popupList, False, "はい")
		End If
	End Sub

	Public Sub ResetReservations()
		draw_init()
	End Sub

	''' <summary>
	''' Mouseクリック
	''' </summary>
	Private Sub OnMouseClicked(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseClick
	End Sub

	Private _mouseDownPoint As Point
	Private _isMouseDown As Boolean = False
	Private _pressedIndex As Integer

	Private Shadows Sub OnMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
		' Records where a press started and that one is in progress, which OnSlotSelect and
		' OnSlotClear check.
		_mouseDownPoint = e.Location
		_isMouseDown = True
	End Sub

	''' <summary>
	''' 新しい生産項目
	''' </summary>
	Private Sub OnSubmitClick(ByVal sender As Object, ByVal e As EventArgs) Handles SubmitButton.Click
		If _reservations(10).ItemId = 0 Then

			Dim clReserve As Collection = New Collection
			' Each filled entry adds its ItemId with quantity iae × OrderCount from Game.Catalog,
			' e.g. iae 5 and OrderCount 3 give 15. Empty entries are skipped.
			For x As Integer = 0 To _reservations.Count - 1
				With _reservations(x)
					If .ItemId > 0 Then
						Dim skItem As StockItem = Game.Catalog.GetStockItem(.ItemId)

						Notifier.AddPair(clReserve, .ItemId, skItem.iae * .OrderCount)
					End If
				End With
			Next

			RaiseEvent ReservationRequested(clReserve)
		Else
			Dim str As String = "予約数がいっぱいです"

			ShowPopup(str, False, "はい", False)
		End If
	End Sub

	Protected Delegate Sub SlotSelectedHandler(ByVal Index As Integer)
	Protected Delegate Sub SlotClearedHandler(ByVal Index As Integer)
	Protected Delegate Sub SlotMovedForwardHandler(ByVal Index As Integer)
	Protected Delegate Sub ReservationRequestedHandler(ByVal clReserve As Collection)
	Protected Delegate Sub SlotActivatedHandler(ByVal Index As Integer)
	Protected Delegate Sub SlotMovedBackwardHandler(ByVal Index As Integer)
	Protected Delegate Sub SlotRemovedHandler(ByVal Index As Integer)

End Class
