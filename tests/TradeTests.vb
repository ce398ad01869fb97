' Trade and production (issue 8): the kingdom exchange, advertising, the factory queue, deliveries
' and disposal, through the panels and the model calls they make (Game.TradeRoutes, Game.Ledger).
Public Class TradeTests

    Private Shared Function NewGame() As PictureBox
        Game.Ledger.StartGame(1) : Game.CityMap.StartNewGame() : Game.Populace.Initialize()
        Game.Units.ImportAllies() : Game.TradeRoutes.Initialize() : Game.Stable.Initialize()
        If Game.Columns.aat("納品依頼リスト") Is Nothing Then Call New ColumnLayoutBuilder().BuildAllColumns()
        Return New PictureBox With {.Size = New Size(1280, 720)}
    End Function

    Private Shared Function Cell(ByVal row As Object, ByVal i As Integer) As String
        Return CType(row, ListItem).Value(i)
    End Function

    ' A click (Control.OnClick / OnMouseClick) on a control, as the user's.
    Private Shared Sub Click(ByVal c As Control, Optional ByVal x As Integer = -1, Optional ByVal y As Integer = -1)
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        If x < 0 Then
            GetType(Control).GetMethod("OnClick", flags).Invoke(c, {EventArgs.Empty})
        Else
            c.GetType().GetMethod("OnMouseClick", flags).Invoke(c, {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
        End If
    End Sub

    ' The factory panel with its rows open to the test.
    Private Class TestFactory
        Inherits FactoryOrderPanel
        Public Sub New(ByVal canvas As PictureBox)
            MyBase.New(canvas)
        End Sub
        Public Sub Pick(ByVal row As Integer, ByVal item As Integer)
            SetProduct(row, item)
        End Sub
        Public Function Rows() As Integer()
            Return {_reservations(1).iiu, _reservations(2).iiu, _reservations(3).iiu}
        End Function
        ' The first button (top left) with this text.
        Public Sub Press(ByVal text As String)
            TradeTests.Click(Controls.OfType(Of ActionButton)().Where(Function(b) b.Text = text).OrderBy(Function(b) b.Top).ThenBy(Function(b) b.Left).First())
        End Sub
    End Class

    <Fact>
    Public Sub Exchange_BuysAnOptionWithPoints_AndIsRefusedWithTooFew()
        Dim p As New ExchangePanel(NewGame())
        Dim message As String = ""

        Assert.False(p.Purchase(GameData.OptionKind.MoneyAid, 0, message))
        Assert.Equal("王国ポイントが足りません(必要ポイント5)", message)
        Assert.Equal(5000, Game.Ledger.Money)

        Game.Ledger.AddKnowledge(7)
        Assert.True(p.Purchase(GameData.OptionKind.MoneyAid, 0, message))
        Assert.Equal(6000, Game.Ledger.Money)
        Assert.Equal(2, Game.Ledger.Knowledge)
        Assert.False(Game.Ledger.CanHireWorker())
        Assert.DoesNotContain(Game.Ledger.GetAvailableOptions().Cast(Of Object)(), Function(r) Cell(r, 3) = CStr(CInt(GameData.OptionKind.MoneyAid)))
    End Sub

    <Fact>
    Public Sub Advertise_InTwoCities_PaysNow_FameRisesAtTurnEnd_RefusedWithoutMoney()
        Dim a As New AdvertisePanel(NewGame())
        Dim message As String = ""
        Game.Ledger.AddMoney(20000)

        Assert.True(a.Advertise(1, message))
        Assert.True(a.Advertise(2, message))
        Assert.Equal(25000 - 3500 - 13500, Game.Ledger.Money)
        Assert.False(a.Advertise(3, message))
        Assert.Equal("お金が足りません(宣伝費35000エニス)", message)
        Assert.Equal(8000, Game.Ledger.Money)
        Assert.Equal({"3"}, Game.Ledger.GetCityInfoList().Cast(Of Object)().Select(Function(r) Cell(r, 19)).ToArray())

        Game.Ledger.PayUpkeep(New Collection)
        Assert.InRange(Game.Ledger.GetCitySize(1), 5, 999)
        Assert.InRange(Game.Ledger.GetCitySize(2), 5, 999)
        Assert.Equal(0, Game.Ledger.GetCitySize(3))
    End Sub

    <Fact>
    Public Sub Factory_QueueReorderAndRegister_TurnEndMakesTheFirstOrder()
        Dim f As New TestFactory(NewGame())
        f.Open()
        f.Pick(1, 2)
        f.Pick(5, 3)
        f.Pick(2, 3)
        Assert.Equal({2, 3, 0}, f.Rows())

        f.Press("上にあげる")
        Assert.Equal({3, 2, 0}, f.Rows())
        f.Press("生産登録")
        Assert.False(f.Visible)
        Assert.Equal({"3,10", "2,10"}, Game.TradeRoutes.GetQueue(1).Select(Function(q) q.Key & "," & q.Value).ToArray())

        Game.TradeRoutes.ProcessProduction(New Collection)
        Assert.Equal(10, Game.TradeRoutes.elo(3))
        Assert.Equal(5000 - 60, Game.Ledger.Money)
        Assert.Equal(0, Game.TradeRoutes.elo(2))
        f.Open()
        Assert.Equal({2, 0, 0}, f.Rows())
    End Sub

    <Fact>
    Public Sub Production_AnOrderTheMoneyCantPay_Waits()
        NewGame()
        Dim orders As New Collection
        Notifier.AddPair(orders, 4, 5)
        Game.TradeRoutes.SetQueue(2, orders)
        Game.Ledger.SpendMoney(4990)

        Game.TradeRoutes.ProcessProduction(New Collection)
        Assert.Equal(0, Game.TradeRoutes.elo(4))
        Assert.Single(Game.TradeRoutes.GetQueue(2))
        Assert.Equal(10, Game.Ledger.Money)
    End Sub

    <Fact>
    Public Sub Delivery_FromStock_PaysRewardAndPoints_WithoutStockTheButtonStaysOff()
        Dim d As New DeliveryPanel(NewGame())
        Dim row As Object = Game.TradeRoutes.enw()(0)
        Dim id As Integer = CInt(Cell(row, 7))
        Dim it As StockItem = Game.qj.Items.Cast(Of StockItem)().First(Function(i) i.Name = Cell(row, 1))
        Dim count As Integer = CInt(Cell(row, 2))

        d.StartDelivery()
        Click(d.iov, 60, 30)
        Assert.True(d.iov(0))
        Assert.False(d.hyg.Enabled)

        Dim orders As New Collection
        Notifier.AddPair(orders, it.ID, count)
        Game.TradeRoutes.SetQueue(it.Maker, orders)
        For i As Integer = 1 To 3                            ' up to 3 runs, one a turn
            Game.TradeRoutes.ProcessProduction(New Collection)
        Next
        d.StartDelivery()
        Click(d.iov, 60, 30)
        Assert.True(d.hyg.Enabled)

        Dim money As Integer = Game.Ledger.Money
        Game.TradeRoutes.eny(id)
        Assert.Equal(money + it.Value * count, Game.Ledger.Money)
        Assert.Equal(1 + count \ 5, Game.Ledger.Knowledge)
        Assert.Equal(0, Game.TradeRoutes.elo(it.ID))
        Assert.Equal(1, Game.Ledger.Workers)
        Assert.DoesNotContain(Game.TradeRoutes.enw().Cast(Of Object)(), Function(r) Cell(r, 7) = CStr(id))
    End Sub

    <Fact>
    Public Sub Disposal_AtHalfPrice_SummaryAddsUp_OneOrderUsed_RefusedWithoutOrders()
        Dim d As New DisposalPanel(NewGame())
        Dim orders As New Collection
        Notifier.AddPair(orders, 2, 20)
        Game.TradeRoutes.SetQueue(1, orders)
        Game.TradeRoutes.ProcessProduction(New Collection)
        ' a town with no guild makes one run (10) a turn; the rest goes on next turn
        Assert.Equal({10, 10}, {Game.TradeRoutes.elo(2), Game.TradeRoutes.GetQueue(1)(0).Value})
        Game.TradeRoutes.ProcessProduction(New Collection)
        Dim money As Integer = Game.Ledger.Money

        d.StartDisposal()
        Assert.Equal("20", d.iov.ahr(0, "在庫"))
        Click(d.iov, 850, 30)
        Click(d.iov, 790, 30)
        Click(d.iov, 790, 30)
        Click(d.iov, 730, 30)
        Assert.Equal("9", d.iov.ahr(0, "在庫"))
        Assert.Equal("11", d.iov.ahr(0, "処分数"))
        Assert.True(d.hyg.Enabled)
        Dim summary As Integer = CInt(d.iov.ahr(0, "処分数")) * CInt(d.iov.ahr(0, "値段"))

        ' What 売却する does once CanHireWorker allows it.
        Assert.True(Game.Ledger.CanHireWorker())
        Dim cash As Integer = Game.TradeRoutes.elz(2, 11)
        Game.Ledger.AddMoney(cash)
        Game.Ledger.AddWorkers(1)
        Assert.Equal(110, cash)
        Assert.Equal(summary, cash)
        Assert.Equal(money + 110, Game.Ledger.Money)
        Assert.Equal(9, Game.TradeRoutes.elo(2))
        Assert.False(Game.Ledger.CanHireWorker())
    End Sub

    <Fact>
    Public Sub Orders_SurviveASave()
        NewGame()
        Dim orders As New Collection
        Notifier.AddPair(orders, 3, 5)
        Game.TradeRoutes.SetQueue(1, orders)
        Dim saved As String = Game.TradeRoutes.SerializeOrders()
        Dim rows As String = String.Join("|", Game.TradeRoutes.enw().Cast(Of Object)().Select(Function(r) Cell(r, 1) & Cell(r, 2) & Cell(r, 7)))

        Game.TradeRoutes.Initialize()
        Game.TradeRoutes.DeserializeOrders(saved)
        Assert.Equal(saved, Game.TradeRoutes.SerializeOrders())
        Assert.Equal(rows, String.Join("|", Game.TradeRoutes.enw().Cast(Of Object)().Select(Function(r) Cell(r, 1) & Cell(r, 2) & Cell(r, 7))))
        Assert.Equal(3, Game.TradeRoutes.GetQueue(1)(0).Key)
    End Sub
End Class
