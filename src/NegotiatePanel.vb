' 交渉: three commands, listed as HorseCommandPanel lists its own: 宣伝 (AdvertisePanel), 納品依頼
' (DeliveryPanel) and 在庫調整 (DisposalPanel). The panel stays open while they run; when one closes,
' the town redraws (Changed) and the commands are drawn again.
Public Class NegotiatePanel
    Inherits ScreenBase

    Private commandNames() As String = {"宣伝", "納品依頼", "在庫調整"}
    Private commandNotes() As String = {"宣伝費を払い、都市での知名度を上げます", "都市から依頼された商品を納品します", "在庫を価格の半分の値段で処分します"}
    Private commandSlots(commandNames.Count - 1) As Slot
    Private hoverIndex As Integer

    Private WithEvents fAdvertise As AdvertisePanel
    Private WithEvents fDelivery As DeliveryPanel
    Private WithEvents fDisposal As DisposalPanel

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "交渉", "")
        For i As Integer = 0 To commandSlots.Count - 1
            commandSlots(i) = New Slot
            With commandSlots(i)
                .hrz = 20 + 640 * (i Mod 2)
                .hsb = 600
                .hsc = 50
                .hsa = 60 + 70 * (i \ 2)
                .hry = i + 1
            End With
        Next
        fAdvertise = New AdvertisePanel(Me)
        fDelivery = New DeliveryPanel(Me)
        fDisposal = New DisposalPanel(Me)
    End Sub

    Public Overrides Sub Open()
        hoverIndex = 0
        dwu()
        DrawCommands()
    End Sub

    Private Sub DrawCommands()
        Using g As Graphics = dwx(True, 50)
            For Each s As Slot In commandSlots
                Dim c As Color = Color.White
                If s.hry = hoverIndex Then c = Color.Aqua
                Using p As New Pen(c)
                    g.DrawRectangle(p, s.cmn)
                End Using
                Dice.wz(g, commandNames(s.hry - 1), UiTheme.tw, 0, s.hrz + 10, s.hsa + 5, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                Dice.wz(g, commandNotes(s.hry - 1), UiTheme.tu, 0, s.hrz + 10, s.hsa + 27, 580, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
            Next
        End Using
        Refresh()
    End Sub

    Private Sub NegotiatePanel_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
        Dim hovered As Integer = 0
        For Each s As Slot In commandSlots
            If s.cmm(e) Then hovered = s.hry
        Next
        If hovered <> hoverIndex Then
            hoverIndex = hovered
            DrawCommands()
        End If
    End Sub

    Private Sub NegotiatePanel_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseClick
        If e.Button = MouseButtons.Left Then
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

    Private Sub OnAdvertised() Handles fAdvertise.Changed
        et()
    End Sub

    Private Sub OnCommandClosed() Handles fAdvertise.hyh, fDelivery.hyh, fDisposal.hyh
        et()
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
        gqt = "宣伝リスト"
        With hyg
            .Text = "宣伝する"
            .Visible = True
            .Enabled = False
        End With
        Notifier.si(dwc, "宣伝費を払うと、ターン終了時にその都市での知名度が上がります", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.tx, "fix")
    End Sub

    Public Sub StartAdvertise()
        _cityId = 0
        hyg.Enabled = False
        grf()
        Notifier.si(dwc, "所持金 " & Game.Ledger.Money & "エニス", -10000, "", "", 20, 500, 300, 20, StringAlignment.Near, UiTheme.tw, "")
        Using dwx(True, 50)
        End Using
        grg(Game.Ledger.GetCityInfoList(), Game.Columns.aat(gqt))
        Refresh()
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.ioz
        hyg.Enabled = iov(index)
        If iov(index) Then _cityId = CInt(iov.ahr(index, "ID"))
    End Sub

    Private Sub OnCommit() Handles Me.hyk
        Dim message As String = ""
        If Advertise(_cityId, message) Then et()
        dxa(message, False, "はい", False)
        StartAdvertise()
    End Sub

    ' Advertises in city cityId when the money reaches its cost; message tells what happened.
    Public Function Advertise(ByVal cityId As Integer, ByRef message As String) As Boolean
        Dim cost As Integer = Game.Ledger.GetUpgradeCost(cityId)
        If Game.Ledger.Money < cost Then
            message = "お金が足りません(宣伝費" & cost & "エニス)"
            Return False
        End If
        Game.Ledger.TryUpgradeCity(cityId)
        message = Game.Ledger.GetCityName(cityId) & "で宣伝しました(宣伝費" & cost & "エニス)"
        Return True
    End Function
End Class
