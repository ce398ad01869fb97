' GameState (Game.Ledger) through the parts Game creates: turns and seasons, events, laws and the aid
' counters; and the residents (Game.Populace).
Public Class GameStateTests

    ''' <summary>
    ''' Each turn gets a fresh event collection that is then dropped, so only the ledger's state is
    ''' checked.
    ''' </summary>
    Private Shared Sub AdvanceTurns(ByVal n As Integer)
        For i As Integer = 1 To n
            Game.Ledger.AdvanceTurn(New Collection)
        Next
    End Sub

    <Fact>
    Public Sub AdvanceTurn_CountsTurnsGivesPopulationBonusAndStartsSeasons()
        NewGame()
        ' One order is marked spent and city 2 is given level 30, which reappears below as its
        ' capacity.
        Game.Ledger.AddWorkers(1)
        Game.Ledger.SetCityLevel(2, 30)
        Dim eve As New Collection

        Game.Ledger.AdvanceTurn(eve)

        Assert.Equal(1, Game.Ledger.Turn)
        ' The spent-order count is back to 0 after the turn.
        Assert.Equal(0, Game.Ledger.Workers)
        Assert.Equal(2, Game.Ledger.Prestige) ' population 10 reached: one more order
        Assert.Equal(2, Game.Ledger.Cursor)
        Assert.Equal(2, CType(eve("popbonus"), ReportLine).Value) ' and 50 materials

        ' Eleven more turns make 12, one season: season 2 opens at month 1, city 2's income reads
        ' 0 and its capacity 30, and Prestige stays 2, so the bonus was not paid again.
        AdvanceTurns(11)
        Assert.Equal(2, Game.Ledger.CurrentSeason)
        Assert.Equal(1, Game.Ledger.CurrentMonth)
        Assert.Equal(0, Game.Ledger.GetCityIncome(2))
        Assert.Equal(30, Game.Ledger.GetCityCapacity(2))
        Assert.Equal(2, Game.Ledger.Prestige)
    End Sub

    <Fact>
    Public Sub SeasonStart_FameGrowsWhenSalesAndTouristsMeetTheQuota()
        NewGame()
        ' City 1 gets fame 100, level 30 and a count of 10; after the 12 turns of a season its
        ' size reads 101, one more.
        Game.Ledger.GrowCity(1, 100)
        Game.Ledger.SetCityLevel(1, 30) ' city 1: quota 22 sales, 8 tourists
        Game.Ledger.SetCityCount(1, 10)

        AdvanceTurns(12)

        Assert.Equal(101, Game.Ledger.GetCitySize(1))
    End Sub

    <Fact>
    Public Sub SeasonStart_FameShrinksWhenNeitherQuotaIsMet()
        NewGame()
        ' Each city gets fame 200 and no sales or tourists are arranged, the case the test name
        ' covers.
        For id As Integer = 1 To 3
            Game.Ledger.GrowCity(id, 200)
        Next

        AdvanceTurns(12)

        ' fame 200: from 200\25 = 8 up to 3 + (200\25)*3 = 27 lost, plus the city's bonus
        Dim most As Integer = 0
        For id As Integer = 1 To 3
            Dim lost As Integer = 200 - Game.Ledger.GetCitySize(id)
            ' The upper bound adds 2 + 4 to the 27 for the city's bonus, so each loss must lie in
            ' 8 to 33.
            Assert.InRange(lost, 8, 27 + 2 + 4)
            If lost > most Then most = lost
        Next
        ' At least one of the three losses must pass 11, which fails the test if every city stays
        ' near the 8 floor.
        Assert.True(most > 11)
    End Sub

    <Fact>
    Public Sub BuildEvents_BringsNewcomersFromFamousCitiesButNoneWhenHungry()
        NewGame()
        ' Fame 999 for all three cities makes them send newcomers; every incident's Kind must lie
        ' in 1 to 4.
        For id As Integer = 1 To 3
            Game.Ledger.GrowCity(id, 999)
        Next
        Dice.Reseed(2, 1, 100, 5)

        Dim incidents As Collection = Game.Ledger.BuildEvents()

        Assert.NotEmpty(incidents)
        For Each i As Incident In incidents
            Assert.InRange(i.Kind, 1, 4)
        Next
        ' Hunger 1 alone turns the same call into an empty result.
        Game.Ledger.Hunger = 1
        Assert.Equal(0, Game.Ledger.BuildEvents().Count)
    End Sub

    <Fact>
    Public Sub SpawnEncounters_SendsVisitorsFromKnownCities()
        NewGame()
        Game.Ledger.GrowCity(1, 999)
        Dim encounters As New Collection
        Dim popups As New Collection

        ' Only city 1 has fame here; the visitor records and the popup names come back in the two
        ' collections passed in.
        Game.Ledger.SpawnEncounters(encounters, popups)

        ' city 1 (population 200) sends 2 parties; cities 2 and 3 are far and unknown
        Assert.Equal(2, encounters.Count)
        Dim e As Encounter = CType(encounters(1), Encounter)
        Assert.Equal(1, e.CityId)
        ' The first party comes from city 1 at level 2 to 4, and the first popup carries city 1's
        ' name.
        Assert.InRange(e.Level, 2, 4)
        Assert.Equal("リーベル", popups(1))
    End Sub

    <Fact>
    Public Sub ResetLimits_ClearsTheAidCountersOnly()
        NewGame()
        Game.Ledger.Knowledge = 100
        ' With Knowledge 100 both purchases go through; License still reads 1 after the reset.
        Game.Ledger.TryPurchase(GameData.OptionKind.FoodAid, 0)
        Game.Ledger.TryPurchase(GameData.OptionKind.License, 0)

        Game.Ledger.ResetLimits()

        Assert.Equal(0, Game.Ledger(GameData.OptionKind.FoodAid))
        Assert.Equal(1, Game.Ledger(GameData.OptionKind.License))
    End Sub

    <Fact>
    Public Sub Laws_ListAddCostAndClear()
        NewGame()
        Game.Ledger.Ordinances = 1

        ' Ordinances is set to 1 and TradeTax is passed as in use; column 4 of each row holds the
        ' project id as text.
        Dim options As ArrayList = Game.Ledger.GetProjectOptions(New Integer() {GameData.ItemKind.TradeTax})
        Dim ids As List(Of String) = Column(options, 4)
        Assert.DoesNotContain("1", ids) ' 無料診断 needs a doctor
        Assert.DoesNotContain("4", ids) ' already in use
        Dim patrol As Object = options(ids.IndexOf("2"))
        Assert.Equal("夜間巡回", Cell(patrol, 1))
        Assert.Equal("10", Cell(patrol, 3)) ' one house ×10

        ' Slot 1 now holds Patrol; its 10 upkeep is the whole ProjectUpkeepTotal and its text
        ' opens with the same cost.
        Game.Ledger.AddProject(1, GameData.ItemKind.Patrol)
        Assert.True(Game.Ledger.HasProject(GameData.ItemKind.Patrol))
        Assert.Equal(GameData.ItemKind.Patrol, CType(Game.Ledger.GetProjectInSlot(1), GameData.ItemKind))
        Assert.Equal(10, Game.Ledger.ProjectUpkeepTotal())
        Assert.StartsWith("費用　一般住宅地*10", Game.Ledger.GetProjectText(GameData.ItemKind.Patrol))

        Game.Ledger.ClearProjects()
        Assert.False(Game.Ledger.HasProject(GameData.ItemKind.Patrol))

        ' without 軍事教練 its turns wear off by 4 a turn, down to none
        Game.Ledger.Elapsed = 13
        ' Worked: 13 turns left fall to 9, 5, 1 and then to 0 on the fourth turn rather than
        ' below.
        AdvanceTurns(4)
        Assert.Equal(0, Game.Ledger.Elapsed)
    End Sub

    <Fact>
    Public Sub Populace_HousesTheNewcomersWhereThereIsRoom()
        NewGame()
        Dim house As Integer = Game.CityMap.GetFacilityAt(5, 2).Id
        Dim newcomers As New Collection
        For i As Integer = 1 To 3
            Dim newcomer As New Incident("僕は王国行政官")
            newcomer.Kind = GameData.CitySide.Merchant
            newcomers.Add(newcomer)
        Next

        Game.Populace.ProcessTurn(newcomers, New Collection)
        Assert.Equal(10, Game.Populace.Residents(house)) ' full

        ' Evict empties the house; the same three newcomers are then housed and make up the whole
        ' population, all Merchant.
        Game.Populace.Evict(house)
        Game.Populace.ProcessTurn(newcomers, New Collection)
        Assert.Equal(3, Game.Populace.Total())
        Assert.Equal(3, Game.Populace.ClassCount(GameData.CitySide.Merchant))
    End Sub
End Class
