' City (Game.CityMap) through the parts Game creates: new town, save and load, the per-turn prison
' bonus, districts, building, upgrading, demolishing, repairing and the action menu with its refusals.
Public Class CityTests

    Private Shared Sub NewGame()
        Game.Ledger.StartGame(1)
        Game.TradeRoutes.Initialize()
        Game.CityMap.StartNewGame()
        Game.Populace.Initialize()
    End Sub

    ' The actions offered on a plot, as ActionKind values.
    Private Shared Function Actions(ByVal sec As Integer, ByVal plot As Integer) As List(Of GameData.ActionKind)
        Dim result As New List(Of GameData.ActionKind)
        For Each row As ListItem In Game.CityMap.GetAvailableActions(sec, plot)
            result.Add(CType(CInt(row.Value(1)), GameData.ActionKind))
        Next
        Return result
    End Function

    ' A finished building on an empty plot, paid for.
    Private Shared Sub BuildFinished(ByVal sec As Integer, ByVal plot As Integer, ByVal id As Integer)
        Game.CityMap.ConstructBuilding(sec, plot, id, True)
        Game.CityMap.GetFacilityAt(sec, plot).hrq = 0
    End Sub

    <Fact>
    Public Sub StartNewGame_OpensTheRiverDistrictWithHqAndHouse()
        NewGame()
        Dim city As City = Game.CityMap

        Assert.True(city.IsCardActive(20))
        Assert.Equal(5, city.GetCardSlot(20))
        Assert.Equal(1, city.CountActiveCards())
        Assert.Equal(16, city.GetDistrictOf(5))
        Assert.Equal(3, city.CountDistrictPlots(16))
        Assert.Equal(1, city.GetFacilityAt(5, 1).hrl)
        Assert.Equal(1, city.GetFacilityAt(5, 1).hrn)
        Assert.Equal(90, city.GetFacilityAt(5, 2).hrl)
        Assert.Equal(0, city.GetFacilityAt(5, 3).hrl)
        Assert.Equal(0, city.GetFacilityAt(5, 3).hrr)
        Assert.Equal(1, city.GetFacilityAt(5, 3).hrs)
        Assert.Equal(0, Game.Ledger.Materials)
        Assert.Equal(1, city.Points)
        Assert.False(city.HasExtraWorker())
        Assert.Equal(500, city.MaxFoodStock())
        Assert.Equal(500, city.MaxMaterialStock())
    End Sub

    <Fact>
    Public Sub SerializeThenDeserialize_GivesBackTheSameTown()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        city.PlaceBuilding(2, 16, GameData.ZoningRule.to_trade)
        city.ConstructBuilding(5, 3, 30)
        city.GetFacilityAt(5, 1).hro = 3
        city.AddPolicyOptions(GameData.BuildingCategory.trade, 2)
        city.Points = 7
        Dim saved As String = city.Serialize()

        NewGame()
        city.Deserialize(saved)

        Assert.Equal(saved, city.Serialize())
        Assert.True(city.IsKindActive(2))
        Assert.Equal(GameData.ZoningRule.to_trade, city.GetZoning(2))
        Assert.Equal(30, city.GetFacilityAt(5, 3).hrl)
        Assert.Equal(2, city.GetFacilityAt(5, 3).hrq)
        Assert.Equal(3, city.GetFacilityAt(5, 1).hro)
        Assert.Equal(2, city.GetFacilityAt(2, 1).hrr)
        Assert.True(city.IsPolicyChosen(31))
        Assert.Equal(7, city.Points)
    End Sub

    <Fact>
    Public Sub ApplyPrisonBonus_PaysOnTheFirstMonthOfASeasonOnlyWithAPrison()
        NewGame()
        Dim city As City = Game.CityMap
        Dim list As New Collection

        Game.Ledger.Turn = 0
        city.ApplyPrisonBonus(list)
        Assert.Equal(0, list.Count)
        Assert.Equal(0, Game.Ledger.Knowledge)

        BuildFinished(5, 3, 50)
        Game.Ledger.Turn = 1
        city.ApplyPrisonBonus(list)
        Assert.Equal(0, Game.Ledger.Knowledge)

        Game.Ledger.Turn = 12
        city.ApplyPrisonBonus(list)
        Assert.Equal(10, Game.Ledger.Knowledge)
        Assert.Equal("刑務所があるため10王国ポイントをもらいました", CType(list("prisonbonus"), ReportLine).Text)
    End Sub

    <Fact>
    Public Sub ApplyPrisonBonus_RecalculatesCrimeFromOpenNeighbours()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        city.PlaceBuilding(2, 16, 0)
        city.PlaceBuilding(4, 16, 0)

        city.ApplyPrisonBonus(New Collection)

        Assert.Equal(3, city.GetFacilityAt(5, 1).hrs)
        Assert.Equal(2, city.GetFacilityAt(2, 1).hrs)
    End Sub

    <Fact>
    Public Sub PlaceBuilding_OpensADistrictWhosePlotsAreDevelopedFirst()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        Assert.False(city.CanUnlock(1))

        city.PlaceBuilding(2, 16, 0)

        Assert.True(city.IsKindActive(2))
        Assert.Equal(2, city.CountActiveCards())
        Assert.Equal(90, Game.Ledger.Materials)
        Assert.Equal(2, city.GetFacilityAt(2, 3).hrr)
        Assert.Empty(Actions(2, 1))
        Assert.True(city.CanUnlock(1))
        Assert.True(city.HasExtraWorker())
        Assert.Contains("改修命令書が残っています", city.BuildWarnings())
        Assert.Equal("済み", CType(city.BuildStatusRows()(1), ListItem).Value(2))
        Assert.Equal("可能", CType(city.BuildStatusRows()(0), ListItem).Value(2))
    End Sub

    <Fact>
    Public Sub CompleteProject_AdvancesThePlanAndAddsItsNewPlots()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        Assert.True(city.HasProject(16))

        city.CompleteProject(5)

        Assert.Equal(17, city.GetDistrictOf(5))
        Assert.Equal(80, Game.Ledger.Materials)
        Assert.Equal(2, city.GetFacilityAt(5, 4).hrr)
        Assert.Equal(1, city.GetFacilityAt(5, 1).hrl)
        Assert.False(city.HasProject(17))
    End Sub

    <Fact>
    Public Sub ConstructBuilding_WithTooFewMaterialsIsRefusedAndLeavesThePlotEmpty()
        NewGame()
        Dim city As City = Game.CityMap
        Dim lines As New Collection

        Assert.False(city.CheckBuildRequirements(30, lines))
        Assert.Equal("資源が10必要です", CType(lines(1), Notifier.Line).Text())
        city.ConstructBuilding(5, 3, 30)

        Assert.Equal(0, city.GetFacilityAt(5, 3).hrl)
        Assert.True(Game.Ledger.CanHireWorker())
        Assert.Equal("//", Game.TradeRoutes.Serialize())
    End Sub

    <Fact>
    Public Sub ConstructBuilding_PaysAndStartsTheShopWithItsShelfSlots()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        Assert.Contains(Actions(5, 3), Function(a) a = GameData.ActionKind.build)
        Assert.True(city.CheckBuildRequirements(30, New Collection))

        city.ConstructBuilding(5, 3, 30)

        Dim f As Facility = city.GetFacilityAt(5, 3)
        Assert.Equal(30, f.hrl)
        Assert.Equal(1, f.hrn)
        Assert.Equal(2, f.hrq)
        Assert.Equal(90, Game.Ledger.Materials)
        Assert.False(Game.Ledger.CanHireWorker())
        Assert.Equal(2, Game.TradeRoutes.GetSlotCount(5, 3))
        Assert.Empty(Actions(5, 3))
    End Sub

    <Fact>
    Public Sub ConstructBuilding_NeedsTheItemsItNamesAndUsesThem()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        Dim lines As New Collection

        Assert.False(city.CheckBuildRequirements(40, lines))
        Assert.Equal("食材が2個必要です(所有0個)", CType(lines(1), Notifier.Line).Text())

        Game.TradeRoutes.Deserialize("1,2/")
        Assert.True(city.CheckBuildRequirements(40, New Collection))
        city.ConstructBuilding(5, 3, 40)

        Assert.Equal(40, city.GetFacilityAt(5, 3).hrl)
        Assert.Equal(0, Game.TradeRoutes.elo(1))
    End Sub

    <Fact>
    Public Sub BuildConstructionRows_KeepsToTheZoningAndToSingleBuildings()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        city.PlaceBuilding(2, 16, GameData.ZoningRule.to_trade)

        Dim names As New List(Of String)
        For Each row As ListItem In city.BuildConstructionRows(5)
            names.Add(row.Value(1))
        Next
        Dim tradeNames As New List(Of String)
        For Each row As ListItem In city.BuildConstructionRows(2)
            tradeNames.Add(row.Value(1))
        Next

        Assert.DoesNotContain("行政府", names)
        Assert.Contains("料理店", names)
        Assert.Contains("商店", tradeNames)
        Assert.Contains("一般住宅地", tradeNames)
        Assert.DoesNotContain("料理店", tradeNames)
    End Sub

    <Fact>
    Public Sub UpgradeFacilityLevel_RenovatesTheHouseToTheNextLevel()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        Assert.Contains(Actions(5, 2), Function(a) a = GameData.ActionKind.upgrade)
        Assert.Equal("", city.GetActionMessage(GameData.ActionKind.upgrade, 5, 2))
        Assert.Contains("資源20", city.BuildUpgradeMessage(5, 2))

        city.UpgradeFacilityLevel(5, 2)

        Dim f As Facility = city.GetFacilityAt(5, 2)
        Assert.Equal(91, f.hrl)
        Assert.Equal(2, f.hrn)
        Assert.Equal(2, f.hrq)
        Assert.Equal(80, Game.Ledger.Materials)
        Assert.False(Game.Ledger.CanHireWorker())
        Assert.Equal(1, city.GetMaxLevel(GameData.BuildingKind.house))
    End Sub

    <Fact>
    Public Sub UpgradeFacilityLevel_WithTooFewMaterialsIsRefusedWithWhatIsMissing()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 5

        Assert.Equal("改修に必要なものが足りません" & vbCrLf & "資源 <color ff0000>20</color>", city.GetActionMessage(GameData.ActionKind.upgrade, 5, 2))
        city.UpgradeFacilityLevel(5, 2)

        Assert.Equal(90, city.GetFacilityAt(5, 2).hrl)
        Assert.True(Game.Ledger.CanHireWorker())
    End Sub

    <Fact>
    Public Sub CanUpgradeFacility_NotPastTheLastLevelInTheData()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        Game.Ledger.Prestige = 5
        city.UpgradeFacilityLevel(5, 1)
        city.GetFacilityAt(5, 1).hrq = 0

        Assert.Equal(2, city.GetMaxLevel(GameData.BuildingKind.hq))
        Assert.Equal(1000, city.MaxMaterialStock())
        Assert.False(city.CanUpgradeFacility(city.GetFacilityAt(5, 1)))
        Assert.DoesNotContain(Actions(5, 1), Function(a) a = GameData.ActionKind.upgrade)
    End Sub

    <Fact>
    Public Sub CanUpgradeFacility_ShopNeedsExperienceAndPlotNeedsRoom()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        BuildFinished(5, 3, 30)
        Dim shop As Facility = city.GetFacilityAt(5, 3)

        Assert.False(city.CanUpgradeFacility(shop))
        shop.hrm = 100
        Assert.True(city.CanUpgradeFacility(shop))

        city.CompleteProject(5)
        Dim plot4 As Facility = city.GetFacilityAt(5, 4)
        plot4.hrr = 0
        BuildFinished(5, 4, 90)
        Assert.Equal(1, city.GetRequiredCount(5, 4))
        Assert.False(city.CanUpgradeFacility(plot4))
    End Sub

    <Fact>
    Public Sub DemolishFacility_ClearsThePlotButHqAndLastHouseAreRefused()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        city.ConstructBuilding(5, 3, 30)
        city.GetFacilityAt(5, 3).hrq = 0
        Game.Ledger.Workers = 0

        Assert.Equal("行政府は解体できません", city.GetActionMessage(GameData.ActionKind.demolish, 5, 1))
        Assert.Equal("一般住宅地は最低一つ必要です", city.GetActionMessage(GameData.ActionKind.demolish, 5, 2))
        Assert.Equal("", city.GetActionMessage(GameData.ActionKind.demolish, 5, 3))
        Assert.Contains(Actions(5, 3), Function(a) a = GameData.ActionKind.demolish)
        Assert.Contains(Actions(5, 3), Function(a) a = GameData.ActionKind.assign)

        city.DemolishFacility(5, 3)

        Assert.Equal(0, city.GetFacilityAt(5, 3).hrl)
        Assert.Equal(0, city.GetFacilityAt(5, 3).hrn)
        Assert.Equal("//", Game.TradeRoutes.Serialize())
        Assert.False(Game.Ledger.CanHireWorker())
        Assert.Equal(New List(Of GameData.ActionKind) From {GameData.ActionKind.build}, Actions(5, 3))
    End Sub

    <Fact>
    Public Sub RepairFacility_NeedsMoneyAndMaterialsForTheDamage()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        Game.Ledger.Money = 10
        Dim house As Facility = city.GetFacilityAt(5, 2)
        house.hro = 4

        Assert.Contains(Actions(5, 2), Function(a) a = GameData.ActionKind.repair)
        Assert.DoesNotContain(Actions(5, 2), Function(a) a = GameData.ActionKind.upgrade)
        Dim materials, money As Integer
        city.GetRepairCost(house, materials, money)
        Assert.Equal(4, materials)
        Assert.Equal(20, money)
        Assert.Equal("修理にはお金20と資源4が必要です", city.GetActionMessage(GameData.ActionKind.repair, 5, 2))
        city.RepairFacility(5, 2)
        Assert.Equal(4, house.hro)

        Game.Ledger.Money = 100
        Assert.Equal("", city.GetActionMessage(GameData.ActionKind.repair, 5, 2))
        city.RepairFacility(5, 2)

        Assert.Equal(0, house.hro)
        Assert.Equal(80, Game.Ledger.Money)
        Assert.Equal(96, Game.Ledger.Materials)
        Assert.False(Game.Ledger.CanHireWorker())
    End Sub

    <Fact>
    Public Sub GetActionMessage_WithNoOrderLeftRefusesEveryAction()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        Game.Ledger.AddWorkers(Game.Ledger.Prestige)

        Assert.Equal("命令書がありません", city.GetActionMessage(GameData.ActionKind.build, 5, 3))
        Assert.Equal("命令書がありません", city.GetActionMessage(GameData.ActionKind.upgrade, 5, 2))
        Assert.Equal("命令書がありません", city.GetActionMessage(GameData.ActionKind.demolish, 5, 2))
        Assert.Equal("命令書がありません", city.GetActionMessage(GameData.ActionKind.repair, 5, 2))
        Assert.Contains("行動力が0です", city.BuildWarnings())
    End Sub
End Class
