' 工場: the factory's production queue (ProductionPanel, Maker 1: the foods). 生産登録 hands the queue
' to the model (TradeRoutes.SetQueue), which makes what the power allows of its first order at each
' turn end. The workshop's queue (WorkshopOrderPanel) is the same panel for Maker 2.
Public Class FactoryOrderPanel
    Inherits ProductionPanel

    Public Sub New(ByVal canvas As PictureBox)
        Me.New(canvas, "工場", 1)
    End Sub
    Protected Sub New(ByVal canvas As PictureBox, ByVal title As String, ByVal maker As Integer)
        MyBase.New(canvas, title, "")
        _maker = maker
        Notifier.AddLine(textList, "番号の順に、ターン終了時に生産力の分だけ生産します(原料費がかかります)", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
    End Sub

    Public Overrides Sub Open()
        LoadReservations()
        ResetReservations()
        DrawSlots()
    End Sub

    Private Sub OnReservationRequested(ByVal clReserve As Collection) Handles MyBase.ReservationRequested
        Game.TradeRoutes.SetQueue(_maker, clReserve)
        Refresh_Menu()
    End Sub
End Class
