' Trade and production: the kingdom exchange, advertising, the factory queue, deliveries
' and disposal, through the panels and the model calls they make (Game.TradeRoutes, Game.Ledger).
Public Class TradeTests

    ' The factory panel with its rows open to the test.
    Private Class TestFactory
        Inherits FactoryOrderPanel
        Public Sub New(ByVal canvas As PictureBox)
            MyBase.New(canvas)
        End Sub
        ''' <summary>
        ''' SetProduct and _reservations are reachable only from a subclass, so Pick and Rows pass
        ''' them through.
        ''' </summary>
        Public Sub Pick(ByVal row As Integer, ByVal item As Integer)
            SetProduct(row, item)
        End Sub
        ''' <summary>
        ''' Item ids of reservation rows 1 to 3, with 0 for an empty row; rows past 3 are not read.
        ''' </summary>
        Public Function Rows() As Integer()
            Return {_reservations(1).ItemId, _reservations(2).ItemId, _reservations(3).ItemId}
        End Function
    End Class

    <Fact>
    Public Sub Exchange_BuysAnOptionWithPoints_AndIsRefusedWithTooFew()
        Dim p As New ExchangePanel(NewGame())
        Dim message As String = ""

        ' With no points the option is refused, naming its 5-point price, and the money stays
        ' 5000.
        Assert.False(p.Purchase(GameData.OptionKind.MoneyAid, 0, message))
        Assert.Equal("王国ポイントが足りません(必要ポイント5)", message)
        Assert.Equal(5000, Game.Ledger.Money)

        ' 7 points less the 5 paid leaves 2; the money aid adds 1000 and spends the turn's order.
        Game.Ledger.AddKnowledge(7)
        Assert.True(p.Purchase(GameData.OptionKind.MoneyAid, 0, message))
        Assert.Equal(6000, Game.Ledger.Money)
        Assert.Equal(2, Game.Ledger.Knowledge)
        Assert.False(Game.Ledger.CanHireWorker())
        Assert.DoesNotContain(CStr(CInt(GameData.OptionKind.MoneyAid)), Column(Game.Ledger.GetAvailableOptions(), 3))
    End Sub

    <Fact>
    Public Sub Advertise_InTwoCities_PaysNow_FameRisesAtTurnEnd_RefusedWithoutMoney()
        Dim a As New AdvertisePanel(NewGame())
        Dim message As String = ""
        ' 25000 in all: city 1 costs 3500 and city 2 13500, leaving 8000, short of city 3's 35000,
        ' so that refusal changes nothing.
        Game.Ledger.AddMoney(20000)

        Assert.True(a.Advertise(1, message))
        Assert.True(a.Advertise(2, message))
        Assert.Equal(25000 - 3500 - 13500, Game.Ledger.Money)
        Assert.False(a.Advertise(3, message))
        Assert.Equal("お金が足りません(宣伝費35000エニス)", message)
        Assert.Equal(8000, Game.Ledger.Money)
        Assert.Equal({"3"}, Column(Game.Ledger.GetCityInfoList(), 19).ToArray())

        ' Advertised fame takes effect when the upkeep is paid: cities 1 and 2 reach size 5 or
        ' more, while city 3 stays 0.
        Game.Ledger.PayUpkeep(New Collection)
        Assert.InRange(Game.Ledger.GetCitySize(1), 5, 999)
        Assert.InRange(Game.Ledger.GetCitySize(2), 5, 999)
        Assert.Equal(0, Game.Ledger.GetCitySize(3))
    End Sub

    <Fact>
    Public Sub Factory_QueueReorderAndRegister_TurnEndMakesTheFirstOrder()
        Dim f As New TestFactory(NewGame())
        f.Open()
        ' Row 1 gets item 2 and row 2 gets item 3; the pick on row 5 falls outside the three rows
        ' read back.
        f.Pick(1, 2)
        f.Pick(5, 3)
        f.Pick(2, 3)
        Assert.Equal({2, 3, 0}, f.Rows())

        ' The top left 上にあげる swaps the first two rows to 3, 2.
        User.ClickButton(f, "上にあげる")
        Assert.Equal({3, 2, 0}, f.Rows())
        ' Registering closes the panel and queues the rows in order as item,quantity pairs, 10 of
        ' each.
        User.ClickButton(f, "生産登録")
        Assert.False(f.Visible)
        Dim queued As New List(Of String)
        For Each q As KeyValuePair(Of Integer, Integer) In Game.TradeRoutes.GetQueue(1)
            queued.Add(q.Key & "," & q.Value)
        Next
        Assert.Equal({"3,10", "2,10"}, queued.ToArray())

        ' One run a turn: 10 of item 3 are made for 60 money, item 2 waits, and reopening shows it
        ' in row 1.
        Game.TradeRoutes.ProcessProduction(New Collection)
        Assert.Equal(10, Game.TradeRoutes.GetStockCount(3))
        Assert.Equal(5000 - 60, Game.Ledger.Money)
        Assert.Equal(0, Game.TradeRoutes.GetStockCount(2))
        f.Open()
        Assert.Equal({2, 0, 0}, f.Rows())
    End Sub

    <Fact>
    Public Sub Production_AnOrderTheMoneyCantPay_Waits()
        NewGame()
        Dim orders As New Collection
        ' 5 of item 4 are queued at maker 2; spending 4990 leaves 10 money, too little, so nothing
        ' is made, the order stays and the money is untouched.
        Notifier.AddPair(orders, 4, 5)
        Game.TradeRoutes.SetQueue(2, orders)
        Game.Ledger.SpendMoney(4990)

        Game.TradeRoutes.ProcessProduction(New Collection)
        Assert.Equal(0, Game.TradeRoutes.GetStockCount(4))
        Assert.Single(Game.TradeRoutes.GetQueue(2))
        Assert.Equal(10, Game.Ledger.Money)
    End Sub

    <Fact>
    Public Sub Delivery_FromStock_PaysRewardAndPoints_WithoutStockTheButtonStaysOff()
        Dim d As New DeliveryPanel(NewGame())
        ' The first request row: cell 1 the goods' name, 2 the count, 5 the reward, 6 the points,
        ' 7 the request id.
        Dim row As Object = Game.TradeRoutes.BuildRequestRows()(0)
        Dim id As Integer = CInt(Cell(row, 7))
        Dim it As StockItem = Nothing
        For Each i As StockItem In Game.Catalog.Items
            If it Is Nothing AndAlso i.Name = Cell(row, 1) Then it = i
        Next
        Dim count As Integer = CInt(Cell(row, 2))

        d.StartDelivery()
        User.ClickAt(d.Table, 60, 30)
        ' The click checks row 0, yet with no stock OK stays off.
        Assert.True(d.Table(0))
        Assert.False(d.btOK.Enabled)

        Dim orders As New Collection
        ' The goods are queued at their own maker for the requested count, and three runs, one a
        ' turn, make enough.
        Notifier.AddPair(orders, it.ID, count)
        Game.TradeRoutes.SetQueue(it.Maker, orders)
        For i As Integer = 1 To 3                            ' up to 3 runs, one a turn
            Game.TradeRoutes.ProcessProduction(New Collection)
        Next
        d.StartDelivery()
        User.ClickAt(d.Table, 60, 30)
        Assert.True(d.btOK.Enabled)

        Dim money As Integer = Game.Ledger.Money
        Dim boxes As New Messages
        User.Click(d.btOK)
        boxes.Stop()
        Assert.False(d.Visible)
        ' The reward adds to the money, the points start from 0, the stock is used up, one order
        ' is spent and the request leaves the list.
        Assert.Equal(money + CInt(Cell(row, 5)), Game.Ledger.Money)     ' the row's 報酬 and 王国ポイント
        Assert.Equal(CInt(Cell(row, 6)), Game.Ledger.Knowledge)
        Assert.Equal(0, Game.TradeRoutes.GetStockCount(it.ID))
        Assert.Equal(1, Game.Ledger.Workers)
        Assert.DoesNotContain(CStr(id), Column(Game.TradeRoutes.BuildRequestRows(), 7))
    End Sub

    ' 売却する sells what is chosen at half price for the turn's order; a second sale is refused.
    <Fact>
    Public Sub Disposal_SellsAtHalfPriceForAnOrder_RefusedWithoutOrders()
        Dim d As New DisposalPanel(NewGame())
        Dim orders As New Collection
        ' 20 of item 2 at maker 1: the first run makes 10 and leaves 10 queued, and the second
        ' brings the stock to 20.
        Notifier.AddPair(orders, 2, 20)
        Game.TradeRoutes.SetQueue(1, orders)
        Game.TradeRoutes.ProcessProduction(New Collection)
        ' a town with no guild makes one run (10) a turn; the rest goes on next turn
        Assert.Equal({10, 10}, {Game.TradeRoutes.GetStockCount(2), Game.TradeRoutes.GetQueue(1)(0).Value})
        Game.TradeRoutes.ProcessProduction(New Collection)
        Dim money As Integer = Game.Ledger.Money
        Dim boxes As New Messages

        d.StartDisposal()
        ' Four clicks along row 0 set 処分数 to 11, leaving 在庫 at 9 of 20.
        User.ClickAt(d.Table, 850, 30)
        User.ClickAt(d.Table, 790, 30)
        User.ClickAt(d.Table, 790, 30)
        User.ClickAt(d.Table, 730, 30)
        Assert.Equal("9", d.Table.CellText(0, "在庫"))
        Assert.Equal("11", d.Table.CellText(0, "処分数"))
        User.Click(d.btOK)
        ' The 11 sold bring 110, which is 10 each.
        Assert.Equal(money + 110, Game.Ledger.Money)
        Assert.Equal(9, Game.TradeRoutes.GetStockCount(2))
        Assert.False(d.Visible)

        ' The first sale spent the turn's order, so a second sale changes neither stock nor money;
        ' two message boxes showed in all.
        d.StartDisposal()
        User.ClickAt(d.Table, 790, 30)
        User.Click(d.btOK)
        boxes.Stop()
        Assert.Equal(9, Game.TradeRoutes.GetStockCount(2))
        Assert.Equal(money + 110, Game.Ledger.Money)
        Assert.Equal(2, boxes.Lines.Count)
    End Sub

    ' 交渉 opens its three panels: 宣伝, 納品依頼 and 在庫調整; each closes back to the commands.
    <Fact>
    Public Sub Negotiate_OpensAdvertisingDeliveryAndDisposal()
        Dim n As New NegotiatePanel(NewGame())
        n.Open()
        ' Each point is a command's place on the panel, paired by index with the panel type it
        ' opens.
        Dim points() As Point = {New Point(100, 80), New Point(700, 80), New Point(100, 150)}
        Dim panels() As Type = {GetType(AdvertisePanel), GetType(DeliveryPanel), GetType(DisposalPanel)}
        For i As Integer = 0 To 2
            User.ClickAt(n, points(i).X, points(i).Y)
            Assert.IsType(panels(i), Opened(n))
            ' Closing each panel returns to the commands, so the next click reaches them and the
            ' negotiate panel stays shown.
            Opened(n).ClosePanel()
        Next
        Assert.True(n.Visible)
    End Sub

    ' 工房: a click on a row lists the workshop's goods; the one picked is queued for the workshop.
    <Fact>
    Public Sub Workshop_APickedCraftIsQueuedForTheWorkshop()
        Dim w As New WorkshopOrderPanel(NewGame())
        w.Open()
        ' A click on the first row opens a ProductListPanel whose first goods is id 4, and a click
        ' there picks it.
        User.ClickAt(w, 100, 100)
        For Each c As Control In w.Controls
            If TypeOf c Is ProductListPanel Then
                Assert.Equal("4", CType(c, ProductListPanel).Table.CellText(0, "ID"))
                User.ClickAt(CType(c, ProductListPanel).Table, 60, 30)
            End If
        Next
        User.ClickButton(w, "生産登録")
        ' The pick is queued for maker 2 only.
        Assert.Equal(4, Game.TradeRoutes.GetQueue(2)(0).Key)
        Assert.Empty(Game.TradeRoutes.GetQueue(1))
        Assert.False(w.Visible)
    End Sub
End Class
