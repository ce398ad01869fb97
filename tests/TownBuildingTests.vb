' Building the town through the panels' model calls: districts, construction, shop shelves,
' upgrade/demolish/repair and the hotkey searches with the area view.
Public Class TownBuildingTests

    ' A new turn's orders (AdvanceTurn resets the orders used).
    Private Shared Sub NextTurn()
        ' Gives back every order used so far (Ledger.Workers of them) instead of running a whole
        ' turn end, so the next model call has an order again.
        Game.Ledger.RemoveWorkers(Game.Ledger.Workers)
    End Sub

    ' A click on slot n of the shop's shelf.
    Private Shared Sub ClickSlot(ByVal panel As ShopPanel, ByVal n As Integer)
        ' No public call picks a shelf slot, so the private click handler is invoked by reflection
        ' with the slot number; the tests use slots 1 and 2.
        GetType(ShopPanel).GetMethod("panel_click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panel, New Object() {n, True})
    End Sub

    <Fact>
    Public Sub Job1_OpenADistrict_SpendsItsMaterialsAndOneOrder()
        Dim panel As New DistrictPanel(NewGame())
        ' 30 materials: opening section 2 takes 10 and leaves 20, too few for the later opening's
        ' 30, and the expansion then spends all 20.
        Game.Ledger.Materials = 30

        Assert.Equal("可能", Game.CityMap.BuildStatusRows()(1).Cell(2))
        ' An empty string means the call went through; any other text is the refusal to show.
        Assert.Equal("", panel.OpenDistrict(2, 16, 0))
        Assert.True(Game.CityMap.IsCardActive(16))
        Assert.Equal("済み", Game.CityMap.BuildStatusRows()(1).Cell(2))
        ' The new district of section 2 holds 3 plots, and plot 1 waits 2 turns of development.
        Assert.Equal(3, Game.CityMap.CountDistrictPlots(Game.CityMap.GetDistrictOf(2)))
        Assert.Equal(2, Game.CityMap.GetFacilityAt(2, 1).DevelopmentTurnsLeft)
        Assert.Equal(20, Game.Ledger.Materials)
        ' The opening spent the turn's one order, so a second opening is refused with the
        ' no-orders message.
        Assert.False(Game.Ledger.CanHireWorker())
        Assert.Equal("命令書がありません", panel.OpenDistrict(4, 16, 0))

        NextTurn()
        ' With an order back but only 20 materials, section 4 is refused and stays closed;
        ' expanding section 5's district then costs the 20 and adds a fourth plot.
        Assert.Equal("資源が30必要です", panel.OpenDistrict(4, 17, 0))
        Assert.False(Game.CityMap.IsKindActive(4))
        Assert.Equal("", panel.ExpandDistrict(5))
        Assert.Equal(4, Game.CityMap.CountDistrictPlots(Game.CityMap.GetDistrictOf(5)))
        Assert.Equal(0, Game.Ledger.Materials)
    End Sub

    ' The zoning is picked from 特区リスト after the plan; OK opens the district with it.
    <Fact>
    Public Sub Job1_OpenADistrict_WithTheZoningPicked()
        Dim panel As New DistrictPanel(NewGame())
        Game.Ledger.Materials = 10
        panel.Open()
        ' Rows are 20 pixels high from y 30, as the shop test computes, so y 50 is the second row
        ' and y 30 the first; the same table shows the sections, then the plans, then the zonings.
        User.ClickAt(panel.Table, 50, 50) ' 森 (section 2)
        User.ClickAt(panel.Table, 50, 30) ' 基本区画
        User.ClickAt(panel.Table, 50, 50) ' 貴族特区
        User.Click(panel.btOK)

        Assert.Equal(GameData.ZoningRule.to_noble, Game.CityMap.GetZoning(2))
        Assert.True(Game.Ledger.IsProjectAvailable(GameData.ItemKind.NobleSupport)) ' 貴族優遇
    End Sub

    <Fact>
    Public Sub Job2_BuildAShop_PaysItsCost_OrIsRefusedNamingWhatIsMissing()
        Dim panel As New ConstructPanel(NewGame())
        ' Column 12 of section 5's construction rows holds building ids: the shop (30) is offered,
        ' id 1 is not.
        Dim ids As List(Of String) = Column(Game.CityMap.BuildConstructionRows(5), 12)
        Assert.Contains("30", ids)
        Assert.DoesNotContain("1", ids)

        ' Missing gives a header line, then one line for each need; with no materials the shop
        ' lacks 10.
        Assert.Equal({"商店の建設に必要なものが足りません", "資源が10必要です"}, Texts(panel.Missing(30)))
        Dim missing() As String = Texts(panel.Missing(40))
        Assert.Equal("食材が2個必要です(所有0個)", missing(missing.Length - 1))

        Game.Ledger.Materials = 10
        ' Started before the click so any message box the build raises is answered OK instead of
        ' waiting.
        Dim boxes As New Messages
        panel.Open(5, 3)
        ' The shop's row sits at y = 30 + 20 x its index, so index 2 gives y 70.
        User.ClickAt(panel.Table, 60, 30 + 20 * ids.IndexOf("30"))
        boxes.Stop()
        Assert.False(panel.Visible)
        Assert.Equal(30, Game.CityMap.GetFacilityAt(5, 3).BuildingId)
        Assert.Equal(0, Game.Ledger.Materials)
        Assert.False(Game.Ledger.CanHireWorker())
        Assert.Equal(2, Game.TradeRoutes.GetSlotCount(5, 3))
    End Sub

    <Fact>
    Public Sub Job3_SetTheShelf_TwoGoods_OverTheLimitRefused_ConfirmKeepsIt()
        Dim panel As New ShopPanel(NewGame())
        BuildFinished(5, 3, 30) ' a shop
        panel.LoadDay(5, 3)
        ' The list view is reachable only through the private fShopList property.
        Dim list As ShopListView = CType(GetType(ShopPanel).GetProperty("fShopList", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(panel), ShopListView)

        ClickSlot(panel, 1)
        Assert.Equal("", list.Choose(1))
        ClickSlot(panel, 2)
        ' Goods 3 on slot 2 passes the cost limit and is refused; goods 2 is taken instead.
        Assert.Equal("最大コストを超えています", list.Choose(3))
        Assert.Equal("", list.Choose(2))
        ' Choices stay in the panel until OK, so slot 1 still holds 0.
        Assert.Equal(0, Game.TradeRoutes.GetShopEntry(5, 3, 1).Number)

        User.Click(panel.btOK)
        Assert.Equal({1, 2}, {Game.TradeRoutes.GetShopEntry(5, 3, 1).Number, Game.TradeRoutes.GetShopEntry(5, 3, 2).Number})
        Assert.Equal(ShopListView.Lot, Game.TradeRoutes.GetShopEntry(5, 3, 1).Value)
        Assert.False(Game.Ledger.CanHireWorker())
        Assert.False(panel.Visible)
    End Sub

    <Fact>
    Public Sub Job4_UpgradeDemolishRepair_EachSpendsAnOrder_HqRefusesDemolish()
        NewGame()
        Dim city As City = Game.CityMap
        ' 40 materials: the upgrade takes 20 and the repair takes 3 more, leaving 17.
        Game.Ledger.Materials = 40
        Assert.Equal("行政府は解体できません", city.GetActionMessage(GameData.ActionKind.demolish, 5, 1))
        Assert.Equal("一般住宅地は最低一つ必要です", city.GetActionMessage(GameData.ActionKind.demolish, 5, 2))

        Assert.Equal("", city.GetActionMessage(GameData.ActionKind.upgrade, 5, 2))
        city.UpgradeFacilityLevel(5, 2)
        Assert.Equal({91, 2, 2}, {city.GetFacilityAt(5, 2).BuildingId, city.GetFacilityAt(5, 2).Level, city.GetFacilityAt(5, 2).BuildTurnsLeft})
        Assert.Equal(20, Game.Ledger.Materials)
        ' With the order spent, even demolish on the HQ reports the missing order, so the order
        ' check comes before the HQ refusal seen above.
        For Each k As GameData.ActionKind In {GameData.ActionKind.upgrade, GameData.ActionKind.demolish, GameData.ActionKind.repair}
            Assert.Equal("命令書がありません", city.GetActionMessage(k, 5, 1))
        Next

        NextTurn()
        BuildFinished(5, 3, 30)
        ' Damage 3 is repaired for 15 money and 3 materials.
        city.GetFacilityAt(5, 3).Damage = 3
        Assert.Equal("", city.GetActionMessage(GameData.ActionKind.repair, 5, 3))
        Dim money As Integer = Game.Ledger.Money
        city.RepairFacility(5, 3)
        Assert.Equal(0, city.GetFacilityAt(5, 3).Damage)
        Assert.Equal({money - 15, 17}, {Game.Ledger.Money, Game.Ledger.Materials})
        Assert.False(Game.Ledger.CanHireWorker())

        NextTurn()
        ' Demolishing empties the plot (id 0) and drops its two shelf slots.
        city.DemolishFacility(5, 3, False)
        Assert.Equal(0, city.GetFacilityAt(5, 3).BuildingId)
        Assert.Equal(0, Game.TradeRoutes.GetSlotCount(5, 3))
        Assert.False(Game.Ledger.CanHireWorker())
    End Sub

    <Fact>
    Public Sub Job5_HotkeysFindNothingInANewTown_TheAreaViewOpensOnItsPlot()
        Dim area As New AreaPanel(NewGame())
        Dim city As City = Game.CityMap
        ' sec and plot are passed by reference; in a new town no search finds a plot, so both stay
        ' 0.
        Dim sec As Integer = 0, plot As Integer = 0
        Assert.Equal(0, Game.Units.ChooseFormation(plot))
        Assert.False(city.NextDamaged(sec, plot))
        Assert.False(city.NextIdle(sec, plot))
        Assert.Equal({0, 0}, {sec, plot})

        city.CurrentSection = 2
        area.Open(5, 1)
        Assert.Equal(5, city.CurrentSection)
        Assert.Equal(1, area.Selected)
        ' Open moved the section from 2 to 5 and selected plot 1; Left from plot 1 lands on plot
        ' 3.
        area.OnKeyDown(New KeyEventArgs(Keys.Left))
        Assert.Equal(3, area.Selected)
    End Sub

    <Fact>
    Public Sub ShopListView_ListsTheGoodsNotOnOtherSlots_WithTheirLotCost()
        Dim list As New ShopListView(NewGame())
        Dim entry As New ShopEntry("僕は王国行政官")
        ' Goods 1 already sits on shop slot 1, so the list leaves it out and shows goods 2 to 4.
        entry.ShopNumber = 1
        entry.Number = 1
        Dim current As New Collection
        current.Add(entry)
        list.Start(GameData.ShopMode.店の状態_仕入, 5, current, 5, 3, 2)
        Dim ids As New List(Of String)
        For r As Integer = 0 To list.Table.LastRow
            ids.Add(list.Table.CellText(r, "ID"))
        Next
        Assert.Equal({"2", "3", "4"}, ids.ToArray())
        Assert.Equal("5", list.Table.CellText(0, "コスト"))
        Assert.Equal("10", list.Table.CellText(1, "コスト"))
    End Sub
End Class
