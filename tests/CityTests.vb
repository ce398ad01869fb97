' City (Game.CityMap) through the parts Game creates: new town, the per-turn prison bonus, and the rules
' and refusals of building, upgrading and repairing.
Public Class CityTests

    ' The actions offered on a plot, as ActionKind values.
    Private Shared Function Actions(ByVal sec As Integer, ByVal plot As Integer) As List(Of GameData.ActionKind)
        ' Cell 1 of each row holds the action's number, and converting it lets the tests ask
        ' whether upgrade or repair is on offer.
        Dim result As New List(Of GameData.ActionKind)
        For Each row As ListItem In Game.CityMap.GetAvailableActions(sec, plot)
            result.Add(CType(CInt(row.Cell(1)), GameData.ActionKind))
        Next
        Return result
    End Function

    <Fact>
    Public Sub StartNewGame_OpensTheRiverDistrictWithHqAndHouse()
        NewGame()
        Dim city As City = Game.CityMap

        Assert.True(city.IsCardActive(20))
        Assert.Equal(5, city.GetCardSlot(20))
        Assert.Equal(1, city.CountActiveCards())
        ' Section 5 lies in district 16, which counts three plots; the facilities below are
        ' addressed as (section, plot).
        Assert.Equal(16, city.GetDistrictOf(5))
        Assert.Equal(3, city.CountDistrictPlots(16))
        ' Section 5 starts with building 1 at level 1 in plot 1 and building 90 in plot 2, while
        ' plot 3 is empty with no development left, which is why later tests can build there at
        ' once.
        Assert.Equal(1, city.GetFacilityAt(5, 1).BuildingId)
        Assert.Equal(1, city.GetFacilityAt(5, 1).Level)
        Assert.Equal(90, city.GetFacilityAt(5, 2).BuildingId)
        Assert.Equal(0, city.GetFacilityAt(5, 3).BuildingId)
        Assert.Equal(0, city.GetFacilityAt(5, 3).DevelopmentTurnsLeft)
        Assert.Equal(1, city.GetFacilityAt(5, 3).CrimeRate)
        ' Materials start at 0, which is why the refusal test below needs no setup.
        Assert.Equal(0, Game.Ledger.Materials)
        Assert.Equal(1, city.Points)
        Assert.False(city.HasPendingUpgrade())
        ' Both stock caps are 500 here; after the level-2 upgrade in a later test the material cap
        ' reads 1000.
        Assert.Equal(500, city.MaxFoodStock())
        Assert.Equal(500, city.MaxMaterialStock())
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

        ' Turn 0 with no prison paid nothing; building 50 is now finished on plot (5, 3) so the
        ' later turns test the payout itself.
        BuildFinished(5, 3, 50)
        Game.Ledger.Turn = 1
        city.ApplyPrisonBonus(list)
        Assert.Equal(0, Game.Ledger.Knowledge)

        ' Twelve turns make a season (World.TurnsPerSeason), so turn 12 opens a season and pays 10
        ' Knowledge, while turn 1 paid nothing.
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

        ' Sections 2 and 4 of district 16 were just opened with zoning 0; with them open the
        ' recomputed crime rate is 3 on section 5's plot 1 and 2 on section 2's, against the 1 a
        ' new game's plot (5, 3) had.
        city.ApplyPrisonBonus(New Collection)

        Assert.Equal(3, city.GetFacilityAt(5, 1).CrimeRate)
        Assert.Equal(2, city.GetFacilityAt(2, 1).CrimeRate)
    End Sub

    <Fact>
    Public Sub ConstructBuilding_WithTooFewMaterialsIsRefusedAndLeavesThePlotEmpty()
        NewGame()
        Dim city As City = Game.CityMap
        Dim lines As New Collection

        Assert.False(city.CheckBuildRequirements(30, lines))
        Assert.Equal("資源が10必要です", CType(lines(1), Notifier.Line).Text())
        ' Called despite the refusal to show it changes nothing: the plot stays empty,
        ' CanHireWorker stays true so no order was spent, and the trade state still serialises to
        ' "//".
        city.ConstructBuilding(5, 3, 30)

        Assert.Equal(0, city.GetFacilityAt(5, 3).BuildingId)
        Assert.True(Game.Ledger.CanHireWorker())
        Assert.Equal("//", Game.TradeRoutes.Serialize())
    End Sub

    <Fact>
    Public Sub ConstructBuilding_UsesTheItemsItNames()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        ' Seeds stock of item 1; after building 40 its count is 0, so the construction used it up.
        Game.TradeRoutes.Deserialize("1,2/")
        Assert.True(city.CheckBuildRequirements(40, New Collection))
        city.ConstructBuilding(5, 3, 40)

        Assert.Equal(40, city.GetFacilityAt(5, 3).BuildingId)
        Assert.Equal(0, Game.TradeRoutes.GetStockCount(1))
    End Sub

    <Fact>
    Public Sub BuildConstructionRows_KeepsToTheZoningAndToSingleBuildings()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        ' Opens section 2 with trade zoning, so its construction list is filtered differently from
        ' section 5's, whose zoning stays as the new game set it.
        city.PlaceBuilding(2, 16, GameData.ZoningRule.to_trade)

        Dim names As List(Of String) = Column(city.BuildConstructionRows(5), 1)
        Dim tradeNames As List(Of String) = Column(city.BuildConstructionRows(2), 1)

        Assert.DoesNotContain("行政府", names)
        Assert.Contains("料理店", names)
        Assert.Contains("商店", tradeNames)
        Assert.Contains("一般住宅地", tradeNames)
        Assert.DoesNotContain("料理店", tradeNames)
    End Sub

    <Fact>
    Public Sub UpgradeFacilityLevel_WithTooFewMaterialsIsRefusedWithWhatIsMissing()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 5

        ' With 5 materials against the 20 the upgrade needs, the message names the missing
        ' resource with its amount inside a red color tag.
        Assert.Equal("改修に必要なものが足りません" & vbCrLf & "資源 <color ff0000>20</color>", city.GetActionMessage(GameData.ActionKind.upgrade, 5, 2))
        city.UpgradeFacilityLevel(5, 2)

        Assert.Equal(90, city.GetFacilityAt(5, 2).BuildingId)
        Assert.True(Game.Ledger.CanHireWorker())
    End Sub

    <Fact>
    Public Sub CanUpgradeFacility_NotPastTheLastLevelInTheData()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        Game.Ledger.Prestige = 5
        ' Prestige 5 and 100 materials are set so the upgrade of plot (5, 1) goes through; zeroing
        ' BuildTurnsLeft finishes it at once.
        city.UpgradeFacilityLevel(5, 1)
        city.GetFacilityAt(5, 1).BuildTurnsLeft = 0

        ' Level 2 is the data's last level for this kind, so no further upgrade is allowed or
        ' offered.
        Assert.Equal(2, city.GetMaxLevel(GameData.BuildingKind.hq))
        Assert.Equal(1000, city.MaxMaterialStock())
        Assert.False(city.CanUpgradeFacility(city.GetFacilityAt(5, 1)))
        Assert.DoesNotContain(GameData.ActionKind.upgrade, Actions(5, 1))
    End Sub

    <Fact>
    Public Sub CanUpgradeFacility_ShopNeedsExperienceAndPlotNeedsRoom()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        Dim shop As Facility = BuildFinished(5, 3, 30)

        ' A finished shop (building 30) with Experience 0 cannot be upgraded; 100 experience is
        ' enough.
        Assert.False(city.CanUpgradeFacility(shop))
        shop.Experience = 100
        Assert.True(city.CanUpgradeFacility(shop))

        ' After CompleteProject(5) the test takes plot 4 of section 5, zeroes its development and
        ' builds 90 there; GetPlotMaxLevel caps that plot at 1, so the upgrade is refused.
        city.CompleteProject(5)
        Dim plot4 As Facility = city.GetFacilityAt(5, 4)
        plot4.DevelopmentTurnsLeft = 0
        BuildFinished(5, 4, 90)
        Assert.Equal(1, city.GetPlotMaxLevel(5, 4))
        Assert.False(city.CanUpgradeFacility(plot4))
    End Sub

    <Fact>
    Public Sub RepairFacility_WithTooLittleMoneyIsRefused()
        NewGame()
        Dim city As City = Game.CityMap
        Game.Ledger.Materials = 100
        Game.Ledger.Money = 10
        Dim house As Facility = city.GetFacilityAt(5, 2)
        ' Damage 4 makes the house offer repair instead of upgrade.
        house.Damage = 4

        Assert.Contains(GameData.ActionKind.repair, Actions(5, 2))
        Assert.DoesNotContain(GameData.ActionKind.upgrade, Actions(5, 2))
        Dim materials, money As Integer
        ' Worked: damage 4 costs 4 materials and 20 money; with only 10 money the repair below is
        ' refused, damage stays 4 and no order is spent.
        city.GetRepairCost(house, materials, money)
        Assert.Equal(4, materials)
        Assert.Equal(20, money)
        Assert.Equal("修理にはお金20と資源4が必要です", city.GetActionMessage(GameData.ActionKind.repair, 5, 2))
        city.RepairFacility(5, 2)
        Assert.Equal(4, house.Damage)
        Assert.True(Game.Ledger.CanHireWorker())
    End Sub
End Class
