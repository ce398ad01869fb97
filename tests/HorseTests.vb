' Horses: the stable and the trade routes through the calls HorseCommandPanel's dialogs make.
' A new game has three horses (1 アルテ 牡 SP20 ST25 力20, 2 ベルン 牝 ST30 力15, 3 クロエ 牝 ST15 力25),
' one of each coach, one order a turn, no 交易所.
Public Class HorseTests

    ' A finished 交易所 (building 60) of level 1 on plot (5, 3): one trade route.
    Private Shared Sub BuildTradeInn()
        Dim f As Facility = Game.CityMap.GetFacilityAt(5, 3)
        f.BuildingId = 60
        f.Level = 1
    End Sub

    <Fact>
    Public Sub RenameHorse_ShowsInTheListAndInTheSave()
        NewGame()
        Game.Stable.Rename(1, "ハヤテ,号:2/3")
        Assert.Equal("ハヤテ,号:2/3", Cell(Game.Stable.GetHorseRows()(0), 1))
        Dim saved As String = Game.Stable.Serialize()
        Assert.Contains("ハヤテ,号:2/3", saved)

        Game.Stable.Initialize()
        Game.Stable.Deserialize(saved)
        Assert.Equal("ハヤテ,号:2/3", Game.Stable.GetHorse(1).Name)
        Assert.Equal(saved, Game.Stable.Serialize())
        Assert.True(Game.Ledger.CanHireWorker())
    End Sub

    <Fact>
    Public Sub BreedTwoHorses_AddsAFoalFromItsParentsAndSpendsTheOnlyOrder()
        Dim m As New MatingPanel(NewGame())
        Dim boxes As New Messages
        m.StartMating()
        Assert.Equal("1", m.Table.CellText(0, "ID"))                       ' the only stallion: アルテ
        User.ClickAt(m.Table, 60, 30)
        Assert.Equal("2", m.Table.CellText(0, "ID"))                       ' the mares: ベルン first
        User.ClickAt(m.Table, 60, 30)
        User.Click(m.btOK)
        boxes.Stop()

        Dim foal As Horse = Game.Stable.GetHorse(4)
        Assert.Equal(1, boxes.Lines.Count)
        Assert.False(m.Visible)
        Assert.Equal({21, 31, 21}, {foal.Sp, foal.St, foal.Pw})
        Assert.Equal(2, foal.Generation)
        Assert.False(Game.Stable.IsReady(foal))
        Assert.False(Game.Ledger.CanHireWorker())
        ' Only grown horses are offered for breeding; the foal grows up in 4 turn ends.
        Assert.Equal(2, Game.Stable.GetMatingRows(Stable.Mare).Count)
        Assert.Equal(1, Game.Stable.GetMatingRows(Stable.Stallion).Count)
        For i As Integer = 1 To 4
            Game.Stable.ProcessTurn(New Collection)
        Next
        Assert.True(Game.Stable.IsReady(foal))
    End Sub

    <Fact>
    Public Sub SellGoods_HorseLeavesWithTheGoodsAndTheSaleIsSettledAtTheTurnEnd()
        NewGame()
        BuildTradeInn()
        Game.TradeRoutes.RemoveStock(2, -30)                        ' 30 パン (value 20, weight 1)
        Assert.True(Game.TradeRoutes.HasFreeRoute)
        Dim money As Integer = Game.Ledger.Money

        Assert.Equal(20, Game.TradeRoutes.StartSale(1, 1, 2)) ' アルテ (力20) to リーベル (distance 1)
        Assert.Equal(10, Game.TradeRoutes.GetStockCount(2))
        Assert.Equal(1, Game.Stable.GetHorse(1).Away)
        Assert.Equal(20, Game.TradeRoutes.GetVolume(1, GameData.RouteSide.Inbound))
        Assert.False(Game.TradeRoutes.HasFreeRoute)

        Dim eve As New Collection
        Game.TradeRoutes.ProcessRoutes(eve, New Collection)
        ' リーベル: 庶民 pay 2/3 of 20 = 13, 物価 1.0.
        Assert.Equal(money + 13 * 20, Game.Ledger.Money)
        Assert.Equal(20, Game.Ledger.GetCityIncome(1))
        Assert.Equal(20, Game.Ledger.GetCityCapacity(1))
        Assert.Equal(1, CType(eve("trade"), ReportLine).Value)
        Assert.Equal(0, Game.Stable.GetHorse(1).Away)
        Assert.True(Game.TradeRoutes.HasFreeRoute)
        ' Back tired: the alert of CityScreen (RestedCount < HorseCount) shows until it has rested.
        Game.Stable.ProcessTurn(New Collection)
        Assert.Equal(2, Game.Stable.RestedCount())
        Game.Stable.ProcessTurn(New Collection)
        Assert.Equal(3, Game.Stable.RestedCount())
    End Sub

    <Fact>
    Public Sub CarryTourists_AbortATrade_ReturnAHorse()
        NewGame()
        BuildTradeInn()
        Assert.Equal(10, Game.TradeRoutes.StartTransport(1, 1, 1))  ' 小型客車, 10 seats
        Assert.Equal(0, Game.Stable.CoachCount(1))
        Dim visitors As New Collection
        Game.TradeRoutes.ProcessRoutes(New Collection, visitors)
        Assert.Equal({1, 3, 10}, {CType(visitors(1), Encounter).CityId, CType(visitors(1), Encounter).CityType, CType(visitors(1), Encounter).Level})
        Assert.Equal(1, Game.Stable.CoachCount(1))

        Game.TradeRoutes.RemoveStock(2, -5)
        Game.TradeRoutes.StartSale(3, 1, 2)
        Assert.Equal(0, Game.TradeRoutes.GetStockCount(2))
        Dim runId As Integer = CInt(Cell(Game.TradeRoutes.GetRunRows()(0), 8))
        Game.TradeRoutes.AbortRun(runId)
        Assert.Equal(5, Game.TradeRoutes.GetStockCount(2))
        Assert.True(Game.Stable.IsReady(Game.Stable.GetHorse(3)))
        Assert.Empty(Game.TradeRoutes.GetRunRows())

        Game.Stable.Remove(3)
        Assert.Equal(2, Game.Stable.HorseCount())
        Assert.Null(Game.Stable.GetHorse(3))
    End Sub

    ' 商品売却 without a 交易所: 交易路がありません (two lines); with the turn's order used, 商品売却 and
    ' 交配 say 命令書がありません. No dialog opens.
    <Fact>
    Public Sub HorseCommands_RefusedWithoutARouteOrAnOrder()
        Dim p As New HorseCommandPanel(NewGame())
        Dim boxes As New Messages
        p.RebuildSlots()
        User.ClickAt(p, 700, 150)
        Game.Ledger.AddWorkers(1)
        User.ClickAt(p, 700, 150)
        User.ClickAt(p, 100, 150)
        boxes.Stop()

        Assert.Equal({2, 1, 1}, boxes.Lines.ToArray())
        Assert.Equal("命令書がありません", CType(p.popupList(1), Notifier.Line).Text())
        Assert.Null(Opened(p))
    End Sub

    <Fact>
    Public Sub CityRows_RedAndUnreachableWhenTooFarOrAboveTheRank()
        NewGame()
        Dim h As Horse = Game.Stable.GetHorse(3)                      ' クロエ, ST15: distance 1
        Dim rows As ArrayList = Game.Ledger.GetCityRows(0, Game.Stable.Reach(h), Game.TradeRoutes.MaxRank())
        Assert.Equal("", CType(rows(0), ListItem).CellColor(3))
        Assert.Equal("ff0000", CType(rows(1), ListItem).CellColor(3))
        Assert.True(Game.TradeRoutes.CanReach(3, 1))
        Assert.False(Game.TradeRoutes.CanReach(3, 2))
        ' ベルン (ST30) reaches アウルム (distance 3), but its 馬車馬制限 三級 needs the licence.
        Assert.False(Game.TradeRoutes.CanReach(2, 3))
        Game.Ledger.SetCounter(GameData.OptionKind.Operation2)
        Assert.True(Game.TradeRoutes.CanReach(2, 3))
    End Sub
End Class
