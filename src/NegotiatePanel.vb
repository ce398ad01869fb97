' 交渉: three commands, listed as HorseCommandPanel lists its own: 宣伝 (AdvertisePanel), 納品依頼
' (DeliveryPanel) and 在庫調整 (DisposalPanel). The panel stays open while they run; when one closes,
' the town redraws (Changed) and the commands are drawn again.
Public Class NegotiatePanel
    Inherits ScreenBase

    ''' <summary>
    ''' commandNames, commandNotes and the slots are read through the same index (Number - 1), so
    ''' the two arrays must keep the same length and order; commandSlots takes its size from
    ''' commandNames.
    ''' </summary>
    Private commandNames() As String = {"宣伝", "納品依頼", "在庫調整"}
    Private commandNotes() As String = {"宣伝費を払い、都市での知名度を上げます", "都市から依頼された商品を納品します", "在庫を価格の半分の値段で処分します"}
    Private commandSlots(commandNames.Count - 1) As Slot
    ''' <summary>
    ''' Holds the 1-based Number of the slot under the pointer, or 0 for none; clicks act on this
    ''' value, not on the click position.
    ''' </summary>
    Private hoverIndex As Integer

    Private WithEvents fAdvertise As AdvertisePanel
    Private WithEvents fDelivery As DeliveryPanel
    Private WithEvents fDisposal As DisposalPanel

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "交渉", "")
        For i As Integer = 0 To commandSlots.Count - 1
            commandSlots(i) = New Slot
            With commandSlots(i)
                ' Lays the slots out in two columns: i Mod 2 picks the column and i \ 2 the row,
                ' so i = 2 gives X = 20 and Y = 130.
                .X = 20 + 640 * (i Mod 2)
                .Width = 600
                .Height = 50
                .Y = 60 + 70 * (i \ 2)
                ' Number is 1-based so that 0 can mean no slot in hoverIndex; the click's Case 1
                ' to 3 and the Number - 1 lookups in DrawCommands depend on this.
                .Number = i + 1
            End With
        Next
        ' The three command panels are built once and reused; each StartX call refreshes its own
        ' content, and WithEvents lets the handlers below receive their events.
        fAdvertise = New AdvertisePanel(Me)
        fDelivery = New DeliveryPanel(Me)
        fDisposal = New DisposalPanel(Me)
    End Sub

    Public Overrides Sub Open()
        ' Clears the highlight so that no slot shows as hovered until the pointer moves again.
        hoverIndex = 0
        draw_init()
        DrawCommands()
    End Sub

    Private Sub DrawCommands()
        Using g As Graphics = GetGraphics(True, 50)
            For Each s As Slot In commandSlots
                Dim c As Color = Color.White
                If s.Number = hoverIndex Then c = Color.Aqua
                Using p As New Pen(c)
                    g.DrawRectangle(p, s.Bounds)
                End Using
                Dice.DrawString(g, commandNames(s.Number - 1), UiTheme.LabelFont, 0, s.X + 10, s.Y + 5, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                Dice.DrawString(g, commandNotes(s.Number - 1), UiTheme.DetailFont, 0, s.X + 10, s.Y + 27, 580, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
            Next
        End Using
        Refresh()
    End Sub

    Private Sub NegotiatePanel_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
        ' Starts at 0 so that a pointer outside every slot clears the highlight.
        Dim hovered As Integer = 0
        For Each s As Slot In commandSlots
            If s.Contains(e) Then hovered = s.Number
        Next
        ' Redraws only when the hovered slot changes, not on every mouse move.
        If hovered <> hoverIndex Then
            hoverIndex = hovered
            DrawCommands()
        End If
    End Sub

    Private Sub NegotiatePanel_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseClick
        If e.Button = MouseButtons.Left Then
            ' Acts on the slot last seen by MouseMove; with hoverIndex at 0, a click does nothing.
            Select Case hoverIndex
                Case 1
                    fAdvertise.StartAdvertise()
                Case 2
                    fDelivery.StartDelivery()
                Case 3
                    fDisposal.StartDisposal()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Passes the advertisement on at once, so the town redraws while the list stays open.
    ''' </summary>
    Private Sub OnAdvertised() Handles fAdvertise.Changed
        RaiseChanged()
    End Sub

    ''' <summary>
    ''' Any closing command panel triggers a town redraw, then Open resets the hover and draws the
    ''' command slots again.
    ''' </summary>
    Private Sub OnCommandClosed() Handles fAdvertise.PanelClosed, fDelivery.PanelClosed, fDisposal.PanelClosed
        RaiseChanged()
        Open()
    End Sub
End Class

' 宣伝: the cities not yet advertised in this turn (宣伝リスト, GameState.GetCityInfoList). Check a city,
' then 宣伝する: the cost (宣伝費) is paid now and the fame (知名度) there rises at the turn end
' (GameState.PayUpkeep). Too little money: refused.
Public Class AdvertisePanel
    Inherits ListPanelBase

    Private _cityId As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "宣伝", "")
        LayoutName = "宣伝リスト"
        With btOK
            .Text = "宣伝する"
            .Visible = True
            .Enabled = False
        End With
        Notifier.AddLine(textList, "宣伝費を払うと、ターン終了時にその都市での知名度が上がります", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
    End Sub

    Public Sub StartAdvertise()
        ' Drops any earlier choice and disables OK, so a city from before the refresh cannot be
        ' committed.
        _cityId = 0
        btOK.Enabled = False
        ShowEmpty()
        Notifier.AddLine(textList, "所持金 " & Game.Ledger.Money & "エニス", -10000, "", "", 20, 500, 300, 20, StringAlignment.Near, UiTheme.LabelFont, "")
        Using GetGraphics(True, 50)
        End Using
        ShowRows(Game.Ledger.GetCityInfoList(), Game.Columns.GetLayout(LayoutName))
        Refresh()
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.CellClicked
        ' The row's check state both sets whether OK is enabled and decides whether _cityId takes
        ' that row's ID.
        btOK.Enabled = Table(index)
        If Table(index) Then _cityId = CInt(Table.CellText(index, "ID"))
    End Sub

    Private Sub OnCommit() Handles Me.OkClicked
        Dim message As String = ""
        ' Changed is raised only on success; the message is shown either way.
        If Advertise(_cityId, message) Then RaiseChanged()
        ShowPopup(message, False, "はい", False)
        ' Rebuilds the list and the money line after each attempt.
        StartAdvertise()
    End Sub

    ' Advertises in city cityId when the money reaches its cost; message tells what happened.
    Public Function Advertise(ByVal cityId As Integer, ByRef message As String) As Boolean
        Dim cost As Integer = Game.Ledger.GetUpgradeCost(cityId)
        ' A refusal returns before anything is changed: with money 500 and a cost of 600, the
        ' message names 600 and False is returned.
        If Game.Ledger.Money < cost Then
            message = "お金が足りません(宣伝費" & cost & "エニス)"
            Return False
        End If
        Game.Ledger.TryUpgradeCity(cityId)
        message = Game.Ledger.GetCityName(cityId) & "で宣伝しました(宣伝費" & cost & "エニス)"
        Return True
    End Function
End Class
