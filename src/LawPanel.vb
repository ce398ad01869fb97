''' <summary>
''' Two panels built on ScreenBase lay out fixed rectangular slots in two columns, track which slot
''' the pointer is over, and act on left clicks. LawPanel copies the ledger's per-slot project ids
''' into a working array and an initial snapshot, lets the user clear a slot after confirmation or
''' fill it through LawDialog's LawChosen event, enables OK only while the working array differs
''' from the snapshot, and on OK rewrites the ledger's projects when CanHireWorker allows.
''' HorseCommandPanel maps six slots to six dialogs, gating most of them on ledger and trade-route
''' checks, and rebuilds its slots whenever a dialog raises PanelClosed. In both panels hoverIndex
''' holds the 1-based slot number under the pointer, or 0 for none.
''' </summary>
Public Class LawPanel
    Inherits ScreenBase

    ''' <summary>
    ''' Layout values in pixels, set once in the constructor and used only to place the slots.
    ''' </summary>
    Protected MarginTop, MarginLeft, GapX, GapY, SlotWidth, SlotHeight As Integer
    Private lawSlotCount As Integer ' 条例枠数
    Private lawSlots() As Slot ' 条例ボタン群
    ''' <summary>
    ''' Working project id per slot, with index 0 being slot 1; 0 means the slot is empty and is
    ''' drawn with the unenacted label.
    ''' </summary>
    Private selectedLaws() As Integer ' 現在選択されているflagの値
    ''' <summary>
    ''' Snapshot taken in LoadState; DrawLaws compares the working array against it to decide
    ''' whether OK is enabled.
    ''' </summary>
    Private initialLaws() As Integer ' 初期のflagの値
    ''' <summary>
    ''' hoverIndex is 1-based with 0 for none, lawCount is how many of the ten slots are usable
    ''' (from Ledger.Ordinances), and editingIndex remembers which slot a LawDialog result belongs
    ''' to.
    ''' </summary>
    Private hoverIndex, lawCount, editingIndex As Integer ' 現在カーソルのある条例番号,条例数,編集中条例

    Private WithEvents fRegulationlist As LawDialog

    ''' <summary>
    ''' Resets hover, reads lawCount, and fills both arrays from all ten ledger slots even when
    ''' lawCount is smaller, so right after loading nothing differs and OK is disabled.
    ''' </summary>
    Public Sub LoadState()
        hoverIndex = 0
        lawCount = Game.Ledger.Ordinances
        draw_init()
        For i As Integer = 0 To selectedLaws.Count - 1
            ' GetProjectInSlot is 1-based, hence i + 1.
            selectedLaws(i) = Game.Ledger.GetProjectInSlot(i + 1)
            initialLaws(i) = selectedLaws(i)
        Next
        DrawLaws()
    End Sub
    ''' <summary>
    ''' Only the first lawCount slots are drawn; after drawing, the OK button state is recomputed
    ''' from the arrays.
    ''' </summary>
    Private Sub DrawLaws(Optional arg As Integer = 0)
        Using g = GetGraphics(True, 50)
            If lawCount > 0 Then
                For i As Integer = 0 To lawCount - 1
                    Dim p As System.Drawing.Pen
                    ' i is 0-based and hoverIndex 1-based, so slot i is outlined in aqua when
                    ' hoverIndex = i + 1.
                    If i + 1 = hoverIndex Then
                        p = New System.Drawing.Pen(System.Drawing.Color.Aqua)
                    Else
                        p = New System.Drawing.Pen(System.Drawing.Color.White)
                    End If
                    g.DrawRectangle(p, lawSlots(i).Bounds)
                    With lawSlots(i)
                        Dice.DrawString(g, "条例" & (i + 1), UiTheme.LabelFont, 0, .X + 0, .Y, 200, 20, System.Drawing.Color.White, System.Drawing.Color.Aqua, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Near)
                        ' A filled slot shows its name at X+60, its cost at X+200 and its text on
                        ' a second line at Y+20; an empty slot shows only the unenacted label.
                        If selectedLaws(i) > 0 Then
                            Dice.DrawString(g, Game.ItemNames.ProjectName(selectedLaws(i)), UiTheme.DetailFont, 0, .X + 60, .Y, 200, 20, System.Drawing.Color.White, System.Drawing.Color.Aqua, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Near)
                            Dice.DrawString(g, "費用 " & Game.Ledger.GetProjectCost(selectedLaws(i)), UiTheme.DetailFont, 0, .X + 200, .Y, 200, 20, System.Drawing.Color.White, System.Drawing.Color.Aqua, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Near)
                            Dice.DrawString(g, Game.Ledger.GetProjectText(selectedLaws(i)), UiTheme.DetailFont, 0, .X + 60, .Y + 20, 540, 20, System.Drawing.Color.White, System.Drawing.Color.Aqua, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Near)
                        Else
                            Dice.DrawString(g, "未制定", UiTheme.DetailFont, 0, .X + 60, .Y, 200, 20, System.Drawing.Color.White, System.Drawing.Color.Aqua, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Near)
                        End If
                    End With
                    ' The pen is created anew on every iteration and disposed here.
                    p.Dispose()
                Next
            Else
                ' With no ordinances allowed, no slots are drawn, only this message.
                Dice.DrawText(g, "条例を制定できません", UiTheme.SmallFont, New System.Drawing.Rectangle(20, 60, 300, 20), System.Drawing.Color.White, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Center, False)
            End If
        End Using
        ' A single differing slot enables OK; e.g. snapshot {3,0,...} and working {0,0,...} differ
        ' at slot 1, while setting a slot back to its original id disables OK again.
        Dim changed As Boolean = False
        For i As Integer = 0 To selectedLaws.Count - 1
            If selectedLaws(i) <> initialLaws(i) Then
                changed = True
                Exit For
            End If
        Next
        btOK.Enabled = changed
        Me.Refresh()
    End Sub

    Public Sub New(ByVal canvas As System.Windows.Forms.PictureBox)
        MyBase.New(canvas, "", "")

        MarginTop = 60
        MarginLeft = 20
        GapX = 40
        GapY = 20
        SlotWidth = 600
        SlotHeight = 50
        lawSlotCount = 10
        ' All three arrays share this length of ten, so their indexes line up slot for slot.
        ReDim lawSlots(lawSlotCount - 1)
        ReDim selectedLaws(lawSlotCount - 1)
        ReDim initialLaws(lawSlotCount - 1)
        CloseOnRightClick = False

        For i As Integer = 0 To lawSlots.Count - 1
            lawSlots(i) = New Slot
            With lawSlots(i)
                ' Even i goes in the left column, odd i in the right, row i \ 2; e.g. i = 3 gives
                ' X = 20 + 640 = 660 and Y = 60 + 70 = 130.
                .X = MarginLeft + (GapX + SlotWidth) * (i Mod 2)
                .Width = SlotWidth
                .Height = SlotHeight
                .Y = MarginTop + (SlotHeight + GapY) * (i \ 2)
                ' The 1-based Number is what the mouse handlers store in hoverIndex.
                .Number = i + 1
            End With
        Next
        With btOK
            .Text = "制定する"
            .Visible = True
            ' Starts disabled; DrawLaws enables it once a slot changes.
            .Enabled = False
        End With
        Notifier.AddLine(textList, "条例制定", -10000, "", "", 20, 20, 300, 20, System.Drawing.StringAlignment.Near, UiTheme.TitleFont, "fix")
        Notifier.AddLine(textList, "条例の制定、変更には命令書を一枚消費します", -10000, "", "", 20, 580, 300, 20, System.Drawing.StringAlignment.Near, UiTheme.ItemFont, "fix")
        ' The dialog is given this panel; its LawChosen event arrives in OnLawSelected.
        fRegulationlist = New LawDialog(Me)
    End Sub

    Private Sub LawPanel_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' With lawCount 0 hoverIndex stays 0, so clicks do nothing.
        If lawCount <> 0 Then
            Dim hovered As Integer = 0
            ' Only the first lawCount slots are tested, so unusable slots can never be hovered; a
            ' redraw happens only when the hovered slot changes.
            For i As Integer = 0 To lawCount - 1
                If lawSlots(i).Contains(e) Then
                    hovered = lawSlots(i).Number
                    Exit For
                End If
            Next
            If hovered > 0 Then
                If hovered <> hoverIndex Then
                    ' 描画
                    hoverIndex = hovered
                    DrawLaws()
                End If
            ElseIf hovered = 0 AndAlso hoverIndex > 0 Then
                hoverIndex = 0
                DrawLaws()
            End If
        End If
    End Sub

    Private Sub LawPanel_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        If hoverIndex > 0 Then
            ' A filled slot asks to clear it; an empty slot opens the law list instead.
            If selectedLaws(hoverIndex - 1) > 0 Then
                ' リセット
                Dim message As String = Game.ItemNames.ProjectName(selectedLaws(hoverIndex - 1)) & "をやめますか?"
                popupList.Clear()
                Notifier.AddLine(popupList, message, -10000, "", "", 0, 0, 300, 20, System.Drawing.StringAlignment.Near, Nothing, "")
                ' The slot number is copied before the popup so the slot cleared is the one
                ' clicked, whatever hoverIndex holds once the popup returns; declining leaves
                ' everything unchanged.
                Dim index = hoverIndex
                If ShowPopup(popupList, True, "はい") = Windows.Forms.DialogResult.OK Then
                    selectedLaws(index - 1) = 0
                    ' 描画
                    DrawLaws()
                End If
            Else
                'メニュー表示
                editingIndex = hoverIndex
                ' editingIndex must be set before the dialog opens because OnLawSelected writes
                ' into that slot; the dialog receives the whole working array.
                fRegulationlist.ShowLaws(selectedLaws)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the working array changes here; nothing reaches the ledger until OnCommit, and the
    ''' redraw re-evaluates OK.
    ''' </summary>
    Private Sub OnLawSelected(lawId As Integer) Handles fRegulationlist.LawChosen
        selectedLaws(editingIndex - 1) = lawId
        DrawLaws()
    End Sub

    Private Sub OnCommit() Handles Me.OkClicked
        ' Nothing is written unless CanHireWorker is true; otherwise only the no-order-document message is
        ' shown.
        If Game.Ledger.CanHireWorker() Then
            ' Projects are cleared and then rewritten for slots 1 to lawCount, including zero ids
            ' for empty slots; slots beyond lawCount are not written.
            Game.Ledger.ClearProjects()
            For i = 0 To lawCount - 1
                Game.Ledger.AddProject(i + 1, selectedLaws(i))
            Next
            ' Called with 1 once per commit, however many slots changed.
            Game.Ledger.AddWorkers(1)
            Refresh_Menu()
        Else
            popupList.Clear()
            Notifier.AddLine(popupList, "命令書がありません", -10000, "", "", 0, 0, 300, 20, System.Drawing.StringAlignment.Near, Nothing, "")
            ShowPopup(popupList, False, "はい")
        End If
    End Sub

End Class

Partial Public Class HorseCommandPanel
    Inherits ScreenBase

    ''' <summary>
    ''' Slot Number i + 1 shows commandNames(i), matching Cases 1 to 6 in the click handler.
    ''' </summary>
    Private commandNames() As String = {"馬名変更", "迷宮へ返す", "交配", "商品売却", "観光客運搬", "交易中止"}
    ''' <summary>
    ''' commandNames.Count - 1 is the upper bound, so there is exactly one slot per name.
    ''' </summary>
    Private commandSlots(commandNames.Count - 1) As Slot ' リストUI配列
    Protected MarginTop, MarginLeft, GapX, GapY, SlotWidth, SlotHeight As Integer
    Private itemCount As Integer ' 項目数
    ''' <summary>
    ''' selectedIndex copies hoverIndex at click time.
    ''' </summary>
    Private hoverIndex, selectedIndex As Integer ' 現在カーソルのある位置,一時保存用

    Private WithEvents fChangeName As ChangeNameDialog
    Private WithEvents fMating As MatingPanel
    Private WithEvents fHorseRemove As HorseRemovePanel
    Private WithEvents fSellTrade As SellTradePanel
    Private WithEvents fTransport As TransportPanel
    Private WithEvents fAbort As AbortPanel

    ''' <summary>
    ''' Resets hover and redraws; every PanelClosed handler below calls it.
    ''' </summary>
    Public Sub RebuildSlots()
        hoverIndex = 0
        draw_init()
        DrawCommands(0)
    End Sub
    Private Sub HorseCommandPanel_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        ' Only the left button acts; hoverIndex 0 (pointer outside every slot) matches no Case.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            selectedIndex = hoverIndex
            Select Case selectedIndex
                Case 1 'ChangeName
                    ' Renaming is the only command that does not check CanHireWorker first.
                    fChangeName.StartRename()
                Case 2 'HorseRemove
                    If Game.Ledger.CanHireWorker() Then
                        fHorseRemove.StartRemove()
                    Else
                        ShowPopup("命令書がありません", False, "はい", False)
                    End If
                Case 3 'Mating
                    If Game.Ledger.CanHireWorker() Then
                        fMating.StartMating()
                    Else
                        popupList.Clear()
                        Notifier.AddLine(popupList, "命令書がありません", -10000, "", "", 0, 0, 300, 20, System.Drawing.StringAlignment.Near, Nothing, "")
                        ShowPopup(popupList, False, "はい")
                    End If
                Case 4 'Trade
                    ' Trade needs both CanHireWorker and HasFreeRoute; when either is false, CanHireWorker is checked first, so
                    ' the missing-order-document message wins over the missing-route one.
                    If Game.Ledger.CanHireWorker() AndAlso Game.TradeRoutes.HasFreeRoute Then
                        fSellTrade.StartSale()
                    Else
                        If Not Game.Ledger.CanHireWorker() Then
                            ShowPopup("命令書がありません", False, "はい", False)
                        ElseIf Game.TradeRoutes.HasFreeRoute Then

                        Else
                            ShowPopup("交易路がありません" & vbCrLf & "交易を中止するか、都市に停留所を設置してください", False, "はい", False)
                        End If
                    End If
                Case 5 'Transport
                    ' Transport uses the same two checks and message order as Case 4.
                    If Game.Ledger.CanHireWorker() AndAlso Game.TradeRoutes.HasFreeRoute Then
                        fTransport.StartTransport()
                    Else
                        If Not Game.Ledger.CanHireWorker() Then
                            ShowPopup("命令書がありません", False, "はい", False)
                        ElseIf Game.TradeRoutes.HasFreeRoute Then

                        Else
                            ShowPopup("交易路がありません" & vbCrLf & "交易を中止するか、都市に停留所を設置してください", False, "はい", False)
                        End If
                    End If
                Case 6 'TradeAbort
                    ' Abort needs only CanHireWorker, not a free route, so it stays available when
                    ' no route exists, which the missing-route message points to.
                    If Game.Ledger.CanHireWorker() Then
                        fAbort.StartAbort()
                    Else
                        ShowPopup("命令書がありません", False, "はい", False)
                    End If
            End Select
        End If
    End Sub
    Private Sub HorseCommandPanel_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Dim hovered As Integer = 0
        ' All six slots are tested and the first match wins; a redraw happens only when the
        ' hovered slot changes.
        For i As Integer = 0 To commandSlots.Count - 1
            If commandSlots(i).Contains(e) Then
                hovered = commandSlots(i).Number
                Exit For
            End If
        Next
        If hovered > 0 Then
            If hovered <> hoverIndex Then
                hoverIndex = hovered
                DrawCommands(0)
            End If
        ElseIf hovered = 0 AndAlso hoverIndex > 0 Then
            hoverIndex = 0
            DrawCommands(0)
        End If
    End Sub

    Private Sub OnChangeNameClosed() Handles fChangeName.PanelClosed
        RebuildSlots()
    End Sub
    Private Sub OnHorseRemoveClosed() Handles fHorseRemove.PanelClosed
        ' Every dialog except the rename one calls RaiseChanged before the slots are rebuilt.
        MyBase.RaiseChanged()
        RebuildSlots()
    End Sub
    Private Sub OnTransportClosed() Handles fTransport.PanelClosed
        MyBase.RaiseChanged()
        RebuildSlots()
    End Sub
    Private Sub OnSellTradeClosed() Handles fSellTrade.PanelClosed
        MyBase.RaiseChanged()
        RebuildSlots()
    End Sub
    Private Sub OnAbortClosed() Handles fAbort.PanelClosed
        MyBase.RaiseChanged()
        RebuildSlots()
    End Sub
    Private Sub OnMatingClosed() Handles fMating.PanelClosed
        MyBase.RaiseChanged()
        RebuildSlots()
    End Sub

    Public Sub New(ByVal canvas As System.Windows.Forms.PictureBox)
        MyBase.New(canvas, "", "")

        MarginTop = 60
        MarginLeft = 20
        GapX = 40
        GapY = 20
        SlotWidth = 600
        SlotHeight = 50
        itemCount = commandSlots.Count - 1
        For i As Integer = 0 To commandSlots.Count - 1
            commandSlots(i) = New Slot
            With commandSlots(i)
                ' Same two-column grid as LawPanel, giving three rows at Y 60, 130 and 200.
                .X = MarginLeft + (GapX + SlotWidth) * (i Mod 2)
                .Width = SlotWidth
                .Height = SlotHeight
                .Y = MarginTop + (SlotHeight + GapY) * (i \ 2)
                .Number = i + 1
            End With
        Next
        ' Hidden because each command acts directly on click.
        btOK.Visible = False
        Notifier.AddLine(textList, "馬車馬", -10000, "", "", 20, 20, 300, 20, System.Drawing.StringAlignment.Near, UiTheme.TitleFont, "fix")

        ' Each dialog is given this panel; assigning the WithEvents fields is what connects the
        ' PanelClosed handlers above.
        fChangeName = New ChangeNameDialog(Me)
        fMating = New MatingPanel(Me)
        fHorseRemove = New HorseRemovePanel(Me)
        fSellTrade = New SellTradePanel(Me)
        fTransport = New TransportPanel(Me)
        fAbort = New AbortPanel(Me)

    End Sub

End Class
