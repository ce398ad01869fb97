' Building the town (issue 5) through the panels' model calls: districts, construction, shop shelves,
' upgrade/demolish/repair and the hotkey searches with the area view.
Public Class TownBuildingTests

    Private Shared ReadOnly canvas As New PictureBox With {.Size = New Size(1280, 720)}

    Private Shared Sub NewGame()
        Call New ColumnLayoutBuilder().BuildAllColumns()
        Game.Ledger.StartGame(1) : Game.CityMap.StartNewGame() : Game.Populace.Initialize() : Game.Units.ImportAllies() : Game.TradeRoutes.Initialize() : Game.Stable.Initialize()
        Game.ql.Initialize()
    End Sub

    ' A new turn's orders (AdvanceTurn resets the orders used).
    Private Shared Sub NextTurn()
        Game.Ledger.RemoveWorkers(Game.Ledger.Workers)
    End Sub

    ' A finished shop on the empty plot 5-3.
    Private Shared Sub FinishedShop()
        Game.CityMap.ConstructBuilding(5, 3, 30, True)
        Game.CityMap.GetFacilityAt(5, 3).hrq = 0
    End Sub

    Private Shared Function Lines(ByVal list As Collection) As String()
        Return list.Cast(Of Notifier.Line)().Select(Function(l) l.Text()).ToArray()
    End Function

    Private Shared Sub CallPrivate(ByVal obj As Object, ByVal type As Type, ByVal name As String, ByVal ParamArray args() As Object)
        type.GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(obj, args)
    End Sub

    <Fact>
    Public Sub Job1_OpenADistrict_SpendsItsMaterialsAndOneOrder()
        NewGame()
        Game.Ledger.Materials = 30
        Dim panel As New DistrictPanel(canvas)

        Assert.Equal("可能", Game.CityMap.BuildStatusRows()(1).hiu(2))
        Assert.Equal("", panel.OpenDistrict(2, 16, 0))
        Assert.True(Game.CityMap.IsCardActive(16))
        Assert.Equal("済み", Game.CityMap.BuildStatusRows()(1).hiu(2))
        Assert.Equal(3, Game.CityMap.CountDistrictPlots(Game.CityMap.GetDistrictOf(2)))
        Assert.Equal(2, Game.CityMap.GetFacilityAt(2, 1).hrr)
        Assert.Equal(20, Game.Ledger.Materials)
        Assert.False(Game.Ledger.CanHireWorker())
        Assert.Equal("命令書がありません", panel.OpenDistrict(4, 16, 0))

        NextTurn()
        Assert.Equal("資源が30必要です", panel.OpenDistrict(4, 17, 0))
        Assert.False(Game.CityMap.IsKindActive(4))
        Assert.Equal("", panel.ExpandDistrict(5))
        Assert.Equal(4, Game.CityMap.CountDistrictPlots(Game.CityMap.GetDistrictOf(5)))
        Assert.Equal(0, Game.Ledger.Materials)
    End Sub

    ' The zoning is picked from 特区リスト after the plan; OK opens the district with it.
    <Fact>
    Public Sub Job1_OpenADistrict_WithTheZoningPicked()
        NewGame()
        Game.Ledger.Materials = 10
        Dim panel As New DistrictPanel(canvas)
        panel.Open()
        ClickRow(panel, 1) ' 森 (section 2)
        ClickRow(panel, 0) ' 基本区画
        ClickRow(panel, 1) ' 貴族特区
        CallPrivate(panel, GetType(ScreenBase), "btOK_Click", Nothing, EventArgs.Empty)

        Assert.Equal(GameData.ZoningRule.to_noble, Game.CityMap.GetZoning(2))
        Assert.True(Game.Ledger.IsProjectAvailable(GameData.ItemKind.NobleSupport)) ' 貴族優遇
    End Sub
    Private Shared Sub ClickRow(ByVal panel As ListPanelBase, ByVal row As Integer)
        CallPrivate(panel.iov, GetType(ListTable), "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 50, 30 + 20 * row, 0))
    End Sub

    <Fact>
    Public Sub Job2_BuildAShop_PaysItsCost_OrIsRefusedNamingWhatIsMissing()
        NewGame()
        Dim panel As New ConstructPanel(canvas)
        Dim ids As New List(Of String)
        For Each row As ListItem In Game.CityMap.BuildConstructionRows(5)
            ids.Add(row.hiu(12))
        Next
        Assert.Contains("30", ids)
        Assert.DoesNotContain("1", ids)

        Assert.Equal({"商店の建設に必要なものが足りません", "資源が10必要です"}, Lines(panel.Missing(30)))
        Assert.Equal("食材が2個必要です(所有0個)", Lines(panel.Missing(40)).Last())

        Game.Ledger.Materials = 10
        Game.MainCanvas = canvas
        Dim boxes As New Messages
        panel.Open(5, 3)
        User.ClickAt(panel.iov, 60, 30 + 20 * ids.IndexOf("30"))
        boxes.Stop()
        Assert.False(panel.Visible)
        Assert.Equal(30, Game.CityMap.GetFacilityAt(5, 3).hrl)
        Assert.Equal(0, Game.Ledger.Materials)
        Assert.False(Game.Ledger.CanHireWorker())
        Assert.Equal(2, Game.TradeRoutes.GetSlotCount(5, 3))
    End Sub

    <Fact>
    Public Sub Job3_SetTheShelf_TwoGoods_OverTheLimitRefused_ConfirmKeepsIt()
        NewGame()
        FinishedShop()
        Dim panel As New ShopPanel(canvas)
        panel.LoadDay(5, 3)
        Dim list As ShopListView = CType(GetType(ShopPanel).GetProperty("fShopList", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(panel), ShopListView)

        CallPrivate(panel, GetType(ShopPanel), "panel_click", 1, True)
        Assert.Equal("", list.Choose(1))
        CallPrivate(panel, GetType(ShopPanel), "panel_click", 2, True)
        Assert.Equal("最大コストを超えています", list.Choose(3))
        Assert.Equal("", list.Choose(2))
        Assert.Equal(0, Game.TradeRoutes.GetShopEntry(5, 3, 1).Number)

        CallPrivate(panel, GetType(ScreenBase), "btOK_Click", Nothing, EventArgs.Empty)
        Assert.Equal({1, 2}, {Game.TradeRoutes.GetShopEntry(5, 3, 1).Number, Game.TradeRoutes.GetShopEntry(5, 3, 2).Number})
        Assert.Equal(ShopListView.Lot, Game.TradeRoutes.GetShopEntry(5, 3, 1).Value)
        Assert.False(Game.Ledger.CanHireWorker())
        Assert.False(panel.Visible)
    End Sub

    <Fact>
    Public Sub Job4_UpgradeDemolishRepair_EachSpendsAnOrder_HqRefusesDemolish()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 40
        Assert.Equal("行政府は解体できません", city.GetActionMessage(GameData.ActionKind.demolish, 5, 1))
        Assert.Equal("一般住宅地は最低一つ必要です", city.GetActionMessage(GameData.ActionKind.demolish, 5, 2))

        Assert.Equal("", city.GetActionMessage(GameData.ActionKind.upgrade, 5, 2))
        city.UpgradeFacilityLevel(5, 2)
        Assert.Equal({91, 2, 2}, {city.GetFacilityAt(5, 2).hrl, city.GetFacilityAt(5, 2).hrn, city.GetFacilityAt(5, 2).hrq})
        Assert.Equal(20, Game.Ledger.Materials)
        For Each k As GameData.ActionKind In {GameData.ActionKind.upgrade, GameData.ActionKind.demolish, GameData.ActionKind.repair}
            Assert.Equal("命令書がありません", city.GetActionMessage(k, 5, 1))
        Next

        NextTurn()
        FinishedShop()
        city.GetFacilityAt(5, 3).hro = 3
        Assert.Equal("", city.GetActionMessage(GameData.ActionKind.repair, 5, 3))
        Dim money As Integer = Game.Ledger.Money
        city.RepairFacility(5, 3)
        Assert.Equal(0, city.GetFacilityAt(5, 3).hro)
        Assert.Equal({money - 15, 17}, {Game.Ledger.Money, Game.Ledger.Materials})
        Assert.False(Game.Ledger.CanHireWorker())

        NextTurn()
        city.DemolishFacility(5, 3, False)
        Assert.Equal(0, city.GetFacilityAt(5, 3).hrl)
        Assert.Equal(0, Game.TradeRoutes.GetSlotCount(5, 3))
        Assert.False(Game.Ledger.CanHireWorker())
    End Sub

    <Fact>
    Public Sub Job5_HotkeysFindNothingInANewTown_TheAreaViewOpensOnItsPlot()
        NewGame()
        Dim city As City = Game.CityMap
        Dim area As New AreaPanel(canvas)
        Dim sec As Integer = 0, plot As Integer = 0
        Assert.Equal(0, Game.Units.ChooseFormation(plot))
        Assert.False(city.NextDamaged(sec, plot))
        Assert.False(city.NextIdle(sec, plot))
        Assert.Equal({0, 0}, {sec, plot})

        city.CurrentSection = 2
        area.Open(5, 1)
        Assert.Equal(5, city.CurrentSection)
        Assert.Equal(1, area.Selected)
        area.OnKeyDown(New KeyEventArgs(Keys.Left))
        Assert.Equal(3, area.Selected)
    End Sub

    <Fact>
    Public Sub ShopListView_ListsTheGoodsNotOnOtherSlots_WithTheirLotCost()
        NewGame()
        Dim list As New ShopListView(canvas)
        Dim current As New Collection From {New ShopEntry("僕は王国行政官") With {.ShopNumber = 1, .Number = 1}}
        list.Start(GameData.ShopMode.店の状態_仕入, 5, current, 5, 3, 2)
        Dim ids As New List(Of String)
        For r As Integer = 0 To list.iov.hla
            ids.Add(list.iov.ahr(r, "ID"))
        Next
        Assert.Equal({"2", "3", "4"}, ids.ToArray())
        Assert.Equal("5", list.iov.ahr(0, "コスト"))
        Assert.Equal("10", list.iov.ahr(1, "コスト"))
    End Sub
End Class
