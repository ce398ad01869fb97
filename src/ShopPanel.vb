' Lets the player edit the item slots of one shop facility on a 4 by 4 grid, working on copies and
' writing them back only on commit. LoadDay copies the stored entries for the facility into
' currentlist. Selecting a slot opens ShopListView with the budget left over, and its ApplyChange
' event fills the slot that was clicked. Right-click removal, the all-delete button and every edit
' redraw the cost summary, which enables the confirm button only when the total is within the
' maximum, above zero and something changed. Commit copies the edited number and value back onto
' the stored entries.
#Region "店舗陳列物"
Public Class ShopPanel
    Inherits ScreenBase
    Private WithEvents cPanel As SlotGrid

    Private WithEvents fShopList As ShopListView
    Private currentFacility As Facility
    Private currentCategory As GameData.ShopMode
    Const SlotWidth As Integer = 260
    Const SlotHeight As Integer = 80

#Region "draw"
    Private Sub drawInfo(Optional ByVal n As Integer = 0)
        Using g As Graphics = GetGraphics(True, 50)
            ' The limit comes from the shop mode and the slot-total ceiling set in LoadDay.
            Dim max As Integer = Game.TradeRoutes.GetMaxCost(currentCategory, currentlist_maxnum)
            Dim x As Integer = 0
            Dim l_Fix As Integer = 250
            ' The grid is 4 rows of 80, so 320 high, and the summary sits 20 below it; with the
            ' grid at top 80 this is 420.
            Dim t_Fix As Integer = cPanel.Top + 320 + 20
            ' x totals cost under the mode's rule and supplyCost totals money. In 売却 each filled
            ' slot costs 1. In 原料 a slot costs its ReqFood. In 仕入 a slot costs Food times
            ' quantity, so Food 3 with Value 4 adds 12.
            Dim supplyCost As Integer = 0
            For Each entry As ShopEntry In currentlist
                If entry.Number > 0 Then
                    Dim it As ItemInfo = Game.Catalog.GetItem(entry.Number)
                    Select Case currentCategory
                        Case GameData.ShopMode.店の状態_売却
                            If entry.Number > 0 Then
                                x += 1
                                supplyCost += Game.TradeRoutes.GetPurchasePrice(entry.Number, True)
                            End If
                        Case GameData.ShopMode.店の状態_原料
                            x += it.ReqFood '総食料
                            supplyCost += Game.TradeRoutes.GetItemReqValue(entry.Number)
                        Case GameData.ShopMode.店の状態_仕入
                            x += it.Food * entry.Value '総食料
                            supplyCost += Game.TradeRoutes.GetPurchasePrice(entry.Number, True) * entry.Value
                        Case Else

                    End Select
                End If
            Next
            Dim s As String = "コスト　" & x & "/" & max
            Dice.DrawString(g, s, UiTheme.LabelFont, 0, l_Fix, t_Fix, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
            If currentCategory = GameData.ShopMode.店の状態_原料 Then
                Dice.DrawString(g, "原料費 " & supplyCost, UiTheme.LabelFont, 0, l_Fix + 200, t_Fix, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
            Else
                Dice.DrawString(g, "仕入費 " & supplyCost, UiTheme.LabelFont, 0, l_Fix + 200, t_Fix, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
            End If

            ' The button is disabled over the limit or at zero, and enabled only after an edit.
            ' Because x is a cost, items that all cost zero also read as an empty shop.
            If x > max Then

                Dice.DrawString(g, "最大コストを超えています", UiTheme.LabelFont, 0, l_Fix, t_Fix + 20, 200, 20, Color.Red, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                Me.btOK.Enabled = False
            ElseIf x = 0 Then
                Dice.DrawString(g, "店に何もありません", UiTheme.LabelFont, 0, l_Fix, t_Fix + 20, 200, 20, Color.Red, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                Me.btOK.Enabled = False
            Else
                If changed Then
                    btOK.Enabled = True
                End If
            End If
        End Using
        MyBase.Refresh()
    End Sub
#End Region

    Private currentlist As Collection '現在入っているアイテムのコレクション
    ''' <summary>
    ''' Set by every edit and cleared only in LoadDay and the constructor, so once an edit is made,
    ''' later redraws may enable the button again.
    ''' </summary>
    Private Shadows changed As Boolean

    '更新処理
    Public Sub LoadDay(ByVal shopid As Integer, ByVal facenumber As Integer)
        ' facenumber picks which facility on the shop is edited.
        currentFacility = Game.CityMap.GetFacilityAt(shopid, facenumber)
        changed = False

        Dim building As Building = Game.Catalog.GetBuilding(currentFacility.BuildingId)

        currentCategory = CType(building.Category, GameData.ShopMode)
        ' A facility that still has build turns left gets one less than its level, so level 3
        ' under construction gives 2.
        currentlist_maxnum = currentFacility.Level
        If currentFacility.BuildTurnsLeft > 0 Then
            currentlist_maxnum -= 1
        End If

        draw_init()
        Notifier.AddLine(textList, Game.ItemNames.GetModeName(currentCategory), -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "")
        ' Opens and disposes a graphics surface with the same arguments drawInfo uses, without
        ' drawing on it.
        Using GetGraphics(True, 50)
        End Using
        ' Clearing first keeps a reload from adding a second set of entries for the same slots.
        currentlist.Clear()
        Dim max As Integer = Game.TradeRoutes.GetSlotCount(currentFacility.Section, currentFacility.Plot)
        Dim slotNumbers(max - 1) As Integer
        Dim ls5(slotNumbers.Count - 1) As Integer
        ' Slots are numbered from 1, and each ShopNumber is what the grid passes back as n in its
        ' events. If the slot count is 0, the arrays are empty and no summary is drawn.
        For i As Integer = 1 To max
            Dim stored As ShopEntry = Game.TradeRoutes.GetShopEntry(currentFacility.Section, currentFacility.Plot, i)
            ' Only ShopNumber, Number and Value are copied, and only those two values are written
            ' back on commit.
            Dim copy As New ShopEntry("僕は王国行政官")
            copy.ShopNumber = stored.ShopNumber
            copy.Number = stored.Number
            copy.Value = stored.Value
            currentlist.Add(copy)
            slotNumbers(i - 1) = i
            ls5(i - 1) = i
        Next
        cPanel.SetItem(slotNumbers)
        If currentlist.Count > 0 Then
            drawInfo()
        End If
        lbAllDelete.Reset()
    End Sub

    '店のアイテムの数値の総数の上限
    Private currentlist_maxnum As Integer

    Private WithEvents lbAllDelete As ActionButton


    Public Sub New(ByVal thisPic As PictureBox)
        MyBase.New(thisPic, "", "")

        currentlist = New Collection
        changed = False

        btOK.Visible = True
        btOK.Text = "確定"

        fShopList = New ShopListView(Me)

        ' This is a 4 by 4 grid of slots, each SlotWidth by SlotHeight (260 by 80).
        cPanel = New SlotGrid(4, 4, SlotWidth, SlotHeight)
        With cPanel
            .SlotSpacing = 0
            .Location = New Point(20, 80)
            .AllowRemove = True
            .AllowSelect = True
        End With
        Me.Controls.Add(cPanel)
        ' Placed under the grid at the same height as the cost summary drawn by drawInfo.
        Notifier.AddLine(textList, "右クリックで削除します", -10000, "", "", cPanel.Left, cPanel.Top + 320 + 20, 300, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")

        lbAllDelete = New ActionButton
        With lbAllDelete
            .Text = "全削除"
            .Size = New Size(120, 20)
            ' Centres the 120-wide button on a 1280-wide screen: (1280 - 120) \ 2 = 580.
            .Location = New Point((1280 - .Width) \ 2, 690)
            .Font = UiTheme.LabelFont
            .TextAlign = ContentAlignment.TopLeft
            .BackColor = Color.Transparent
            .ForeColor = Color.White
        End With
        Me.Controls.Add(lbAllDelete)

    End Sub

    Private Sub draw_Panel(ByRef g As Graphics, ByVal n As Integer, ByVal pic As Integer, ByVal selected As Boolean, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer) Handles cPanel.DrawSlot
        ' The frame is drawn for every slot. The 50 by 50 item picture below is offset by 3 so it
        ' sits inside the 56 by 56 frame.
        g.DrawImage(Game.Images.GetImage("枠船アイテム"), left, top, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
        For Each entry As ShopEntry In currentlist
            If entry.ShopNumber = n Then
                ' An empty slot, with Number 0 or less, shows only its frame.
                If entry.Number <= 0 Then
                    Return
                End If
                Dim item As ItemInfo = Game.Catalog.GetItem(entry.Number)
                g.DrawImage(Game.Images.GetImage(Game.TradeRoutes.GetPicFileName(entry.Number)), left + 3, top + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                Dice.DrawString(g, item.Name, UiTheme.ItemFont, 0, left + 60, top + 1, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                Dim price As String = ""
                Select Case currentCategory
                    Case GameData.ShopMode.店の状態_仕入
                        price = "売値" & item.Value
                    Case GameData.ShopMode.店の状態_原料
                        price = "売値" & item.Value
                    Case GameData.ShopMode.店の状態_売却
                        price = "売値" & Game.TradeRoutes.GetSellPrice(item.Value, CType(item.CharaType, GameData.CustomerType))
                End Select
                Dice.DrawString(g, price, UiTheme.DetailFont, 0, left + 60, top + 21, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)

                Dim price2 As String = ""
                Select Case currentCategory
                    Case GameData.ShopMode.店の状態_売却
                        ' In 売却 every item costs 1, the same count drawInfo and panel_click use.
                        ' In 仕入 the unit food and the quantity are shown separately, not
                        ' multiplied.
                        price2 = "コスト" & 1
                    Case GameData.ShopMode.店の状態_原料
                        price2 = "コスト" & item.ReqFood
                    Case GameData.ShopMode.店の状態_仕入
                        price2 = "コスト" & item.Food & "*" & entry.Value
                End Select
                Dice.DrawString(g, price2, UiTheme.DetailFont, 0, left + 60, top + 41, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)

                Dim price3 As String = ""
                Select Case currentCategory
                    Case GameData.ShopMode.店の状態_原料
                        price3 = "原料費" & Game.TradeRoutes.GetItemReqValue(item.ID)
                    Case GameData.ShopMode.店の状態_売却
                        price3 = "仕入費" & Game.TradeRoutes.GetPurchasePrice(item.ID, True)
                    Case GameData.ShopMode.店の状態_仕入
                        price3 = "仕入費" & Game.TradeRoutes.GetPurchasePrice(item.ID, True)
                End Select
                If price3 <> "" Then
                    Dice.DrawString(g, price3, UiTheme.DetailFont, 0, left + 60, top + 61, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                End If

                Dice.DrawString(g, "客層 " & Game.ItemNames.TypeName(CType(item.CharaType, GameData.CustomerType)), UiTheme.DetailFont, 0, left + 160, top + 21, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                Dice.DrawString(g, "売却数 " & Game.TradeRoutes.GetSoldCount(item.ID), UiTheme.DetailFont, 0, left + 160, top + 41, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                Dim price4 As String = ""

                Select Case currentCategory
                    Case GameData.ShopMode.店の状態_売却
                        price4 = "提供人数" & Game.TradeRoutes.GetCustomerCount(CType(item.CharaType, GameData.CustomerType))
                    Case GameData.ShopMode.店の状態_原料
                        price4 = "提供人数" & item.CharaNumber
                    Case GameData.ShopMode.店の状態_仕入
                        price4 = "人気" & Game.TradeRoutes.GetPopularity(item.ID)
                End Select
                ' For a mode outside the three handled ones, the fourth line is left blank and the
                ' loop ends.
                If price4 = "" Then
                    Exit For
                End If
                Dice.DrawString(g, price4, UiTheme.DetailFont, 0, left + 160, top + 61, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Set by panel_click and read by panel_change, so a slot must be selected before ShopListView
    ''' applies a change.
    ''' </summary>
    Private clickedID As Integer
    Private Sub panel_change(ByVal new_item As Integer, ByVal new_value As Integer) Handles fShopList.ApplyChange
        ' If no entry matches clickedID, nothing changes, but the slot is still unchecked and the
        ' summary redrawn.
        For Each entry As ShopEntry In currentlist
            If entry.ShopNumber = clickedID Then
                entry.Number = new_item
                entry.Value = new_value
                Me.changed = True
                Exit For
            End If
        Next
        cPanel.UnCheck(clickedID, 0)
        drawInfo()
    End Sub

    Private Sub panel_click(ByVal n As Integer, ByVal checked As Boolean) Handles cPanel.SelectSlot

        clickedID = n

        ' The clicked slot's own cost is left out, so its current item's budget can be reused.
        ' With max 10 and the other slots costing 7, the list is offered 3; if the shop is already
        ' over the limit, the figure can be negative.
        Dim max As Integer = Game.TradeRoutes.GetMaxCost(currentCategory, currentlist_maxnum)
        Dim num As Integer = 0
        For Each entry As ShopEntry In currentlist
            If entry.Number > 0 AndAlso entry.ShopNumber <> n Then
                Dim it As ItemInfo = Game.Catalog.GetItem(entry.Number)
                Select Case currentCategory
                    Case GameData.ShopMode.店の状態_売却
                        If entry.Number > 0 Then
                            num += 1
                        End If
                    Case GameData.ShopMode.店の状態_原料
                        num += it.ReqFood
                    Case GameData.ShopMode.店の状態_仕入
                        num += it.Food * entry.Value
                    Case Else

                End Select
            End If
        Next
        fShopList.Start(currentCategory, max - num, currentlist, currentFacility.Section, currentFacility.Plot, clickedID)

    End Sub


    Private Sub panel_release(ByVal n As Integer, ByVal checked As Boolean) Handles cPanel.RemoveSlot
        ' A confirmation line is added only for a filled slot, so removing an empty slot shows no
        ' popup and does nothing.
        popupList.Clear()
        For Each entry As ShopEntry In Me.currentlist
            If entry.ShopNumber = n Then
                If entry.Number <= 0 Then
                    Exit For
                End If
                Notifier.AddLine(popupList, Game.TradeRoutes.ItemName(entry.Number) & "を削除しますか?", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
                Exit For
            End If
        Next
        If popupList.Count > 0 AndAlso ShowPopup(popupList, True, "はい") = DialogResult.OK Then
            For Each entry As ShopEntry In Me.currentlist
                If entry.ShopNumber = n Then
                    ' Clearing keeps the entry and its ShopNumber, so the slot stays in the grid
                    ' as empty.
                    entry.Number = 0
                    entry.Value = 0
                    Me.changed = True
                    Exit For
                End If
            Next
            cPanel.UnCheck(n, 0)
            drawInfo()
        End If
    End Sub

    Private Sub Refresh_ExecuteButtonClick() Handles MyBase.Commit
        For Each entry As ShopEntry In Me.currentlist
            Dim stored As ShopEntry = Game.TradeRoutes.GetShopEntry(currentFacility.Section, currentFacility.Plot, entry.ShopNumber)
            ' This local hides the field. It is True when the slot kept the same item, and
            ' SellType is reset to 0 only for slots whose item number differs.
            Dim changed As Boolean = False
            If stored.Number = entry.Number Then
                changed = True
            End If
            stored.Number = entry.Number
            stored.Value = entry.Value
            If changed = False Then
                stored.SellType = 0
            End If
        Next
        ' Adds one worker on each commit, whether or not any slot differed.
        Game.Ledger.AddWorkers(1)
        Refresh_Menu()

    End Sub

    Private Sub panel_refresh() Handles cPanel.RefreshRequested
        Refresh_Menu()
    End Sub

    ''' <summary>
    ''' 店の商品をすべて削除する
    ''' </summary>
    Private Sub lbAllDelete_Click(sender As Object, e As EventArgs) Handles lbAllDelete.Click
        ' Every slot is emptied, so the redraw that follows finds a total of 0, shows the
        ' empty-shop warning and disables the confirm button even though changed is set.
        For Each entry As ShopEntry In Me.currentlist
            entry.Number = 0
            entry.Value = 0
            cPanel.UnCheck(entry.ShopNumber, 0)
        Next
        Me.changed = True

        drawInfo()
    End Sub
End Class
#End Region
