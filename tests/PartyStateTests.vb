' PartyState (Game.Units) through the parts Game creates: new game, turn processing,
' units, formations, experience, sites, treasures, monster records, skills and the clipboard export.
Public Class PartyStateTests

    ' A new game with money and food for any unit.
    Private Shared Sub NewGame()
        ' TestSetup.NewGame resets the game; the money and food set after it cover the purchases
        ' below, such as 300 money and 20 food for a type-2 unit.
        TestSetup.NewGame()
        Game.Ledger.Money = 100000
        Game.Ledger.Food = 1000
    End Sub

    Private Shared Function FirstItem(ByVal unitId As Integer) As Item
        ' Index 1 of the unit's member Collection, which is 1-based, so this is the unit's first
        ' member.
        Return CType(Game.Units.GetItemsForUnit(unitId)(1), Item)
    End Function

    <Fact>
    Public Sub ImportAllies_ResetsPartyAndMakesLevelRecordsAndSites()
        NewGame()
        Game.Units.AddUnit(1)
        ' ImportAllies runs after a unit has been added, and the asserts show that it empties the
        ' party and sets up fresh records.
        Game.Units.ImportAllies()

        Assert.Equal(0, Game.Units.CountActiveUnits())
        Assert.Equal(2, Game.Units.Rations)
        ' Level records start empty, with 10 experience needed for level 1 and 20 for level 2.
        Assert.Equal("経験値 0/10", Game.Units.DescribeExperience(1))
        Assert.Equal("経験値 0/20", Game.Units.DescribeExperience(2))
        Assert.Equal(10, Game.Units.GetMonsterRate(1))
        Assert.Equal(1, Game.Units.GetRegionStageLimit(1))
    End Sub

    <Fact>
    Public Sub ProcessTurnEnd_PaysUpkeepHealsLevelsUpAndEarnsSkills()
        NewGame()
        Dim id As Integer = Game.Units.AddUnit(1)
        Dim member As Item = FirstItem(id)
        ' HP 1 makes the healing at turn end visible: 1 + 10 * 2 = 21.
        member.Hp = 1
        ' Exactly the 10 that level 1 needs (0/10), so turn end levels it up.
        Game.Units.SetLevelExperience(1, 10)
        ' DamageTaken 5000 is enough for turn end to grant Defense25, which is reported under
        ' lineskill.
        Game.Units.SetStat(GameData.StatKind.DamageTaken, 5000)
        Dim messages As New Collection

        Game.Units.ProcessTurnEnd(messages)

        ' The unit's food goes from 12 to 10 at turn end.
        Assert.Equal(12 - 2, Game.Units.FindUnit(id).Food)
        Assert.Equal(1 + 10 * 2, member.Hp)
        Assert.Equal(1, Game.Units.GetLevelOfUnit(1))
        ' After the level-up the record restarts at 0 and shows the next level's need of 20.
        Assert.Equal("経験値 0/20", Game.Units.DescribeExperience(1))
        Assert.True(Game.Units.HasPerk(GameData.PerkId.Defense25))
        ' The messages Collection is keyed by report line: linelvup and lineskill each hold a
        ' value of 1.
        Assert.Equal(1, CType(messages("linelvup"), ReportLine).Value)
        Assert.Equal(1, CType(messages("lineskill"), ReportLine).Value)
    End Sub

    <Fact>
    Public Sub ProcessTurnEnd_LeavingUnitBringsItsLoadHomeAndLeavesTheMap()
        NewGame()
        ' AssignFormationUnit(1, 2) puts the unit on block 2 of the area map, which turn end must
        ' free again.
        Dim id As Integer = Game.Units.AssignFormationUnit(1, 2)
        Game.Units.FindUnit(id).Materials = 7
        ' A leaving unit is settled at turn end: it is removed, its members are gone and its 7
        ' materials are added to the ledger.
        Game.Units.SetUnitState(id, GameData.UnitState.Leaving)
        Dim materials As Integer = Game.Ledger.Materials
        Dim messages As New Collection

        Game.Units.ProcessTurnEnd(messages)

        Assert.Equal(0, Game.Units.CountActiveUnits())
        Assert.Equal(0, Game.Units.GetItemsForUnit(id).Count)
        Assert.Equal(materials + 7, Game.Ledger.Materials)
        ' FindFreeBlock(2, False) reports 1 once the leaving unit is off the map.
        Assert.Equal(1, Game.AreaMap.FindFreeBlock(2, False))
        Assert.Equal(1, CType(messages("returnunit"), ReportLine).Value)
    End Sub

    <Fact>
    Public Sub ProcessTurnEnd_RestingUnitHealsThreeTimesAsMuch()
        NewGame()
        Dim ready As Integer = Game.Units.AddUnit(1)
        Dim resting As Integer = Game.Units.AddUnit(1)
        ' Resting triples the healing: the ready unit gains 10 * 2 = 20 HP and the resting one 10
        ' * 6 = 60.
        Game.Units.SetUnitState(resting, GameData.UnitState.Resting)
        FirstItem(ready).Hp = 1
        FirstItem(resting).Hp = 1

        Game.Units.ProcessTurnEnd(New Collection)

        Assert.Equal(1 + 10 * 2, FirstItem(ready).Hp)
        Assert.Equal(1 + 10 * 6, FirstItem(resting).Hp)
        Assert.Equal(10, Game.Units.GetStat(GameData.StatKind.HpRested))
    End Sub

    <Fact>
    Public Sub RestoreUnits_RefillsActionPointsAndGivesExperience()
        NewGame()
        Dim id As Integer = Game.Units.AddUnit(1)
        Dim shortId As Integer = Game.Units.AddUnit(1)
        ' Unit id at 8 HP, marked damaged and resting; shortId gets a Shortfall of 1.
        Game.Units.SetUnitHp(id, 8)
        Game.Units.MarkAsDamaged(id)
        Game.Units.SetUnitState(id, GameData.UnitState.Resting)
        Game.Units.FindUnit(shortId).Shortfall = 1

        ' RestoreUnits brings id to 10 HP, clears hoo and sets it Ready, while the unit with a
        ' shortfall ends with only 5 HP.
        Game.Units.RestoreUnits(New Collection)

        Assert.Equal(10, Game.Units.GetUnitHp(id))
        Assert.False(Game.Units.FindUnit(id).hoo)
        Assert.Equal(GameData.UnitState.Ready, Game.Units.GetUnitState(id))
        Assert.Equal(5, Game.Units.GetUnitHp(shortId))
        ' Restoring also adds 1 experience to level 1's record.
        Assert.Equal("経験値 1/10", Game.Units.DescribeExperience(1))
    End Sub

    <Fact>
    Public Sub AddUnitPaysAndBuildsMembers_RemoveUnitTakesThemAway()
        NewGame()
        Dim money As Integer = Game.Ledger.Money
        Dim food As Integer = Game.Ledger.Food

        Dim id As Integer = Game.Units.AddUnit(2)

        ' A type-2 unit costs 300 money and 20 food and has a population of 2: unit HP 12, member
        ' ID1 with max HP 150, member ID2 at grid order 1.
        Assert.Equal(money - 300, Game.Ledger.Money)
        Assert.Equal(food - 20, Game.Ledger.Food)
        Assert.Equal(12, Game.Units.GetUnitHp(id))
        Assert.Equal(2, Game.Units.GetUnitPopulation(id))
        Assert.Equal(1, Game.Units.GetStat(GameData.StatKind.UnitsRecruited))
        Dim members As Collection = Game.Units.GetItemsForUnit(id)
        Assert.Equal(150, CType(members("ID1"), Item).MaxHp)
        Assert.Equal(1, CType(members("ID2"), Item).GridOrder)

        ' RemoveUnit takes the unit and all its members away.
        Game.Units.RemoveUnit(id)

        Assert.Equal(0, Game.Units.CountActiveUnits())
        Assert.Equal(0, Game.Units.GetItemsForUnit(id).Count)
    End Sub

    <Fact>
    Public Sub BuildUnitList_OpensHigherRanksOnlyWithTheirOperation()
        NewGame()
        ' Without Operation1 only one unit type is offered; after that counter is set,
        ' BuildUnitList(1) returns two.
        Assert.Equal(1, Game.Units.BuildUnitList().Count)

        Game.Ledger.SetCounter(GameData.OptionKind.Operation1)

        Assert.Equal(2, Game.Units.BuildUnitList(1).Count)
    End Sub

    <Fact>
    Public Sub Formations_PlaceUnitsUseOrdersAndCycleThroughReadyUnits()
        NewGame()
        Dim workers As Integer = Game.Ledger.Workers
        Dim first As Integer = Game.Units.AssignFormationUnit(1, 3)
        Dim second As Integer = Game.Units.AssignFormationUnit(1, 3)
        Dim slot As Integer

        ' Each formation unit placed raises the ledger's workers by one.
        Assert.Equal(workers + 2, Game.Ledger.Workers)
        ' ChooseFormation returns formation 3 and sets slot through its ByRef argument, cycling to
        ' 1 and then 2 over the ready units.
        Assert.Equal(3, Game.Units.ChooseFormation(slot))
        Assert.Equal(1, slot)
        Assert.Equal(first, Game.Units.CurrentFormationId)
        Assert.Equal(3, Game.Units.ChooseFormation(slot))
        Assert.Equal(2, slot)

        Game.Units.SetUnitState(first, GameData.UnitState.Resting)

        ' Once the first unit rests, only the second is ready: formation 3's slot is 2 and one
        ' unit is available.
        Assert.Equal(2, Game.Units.GetFormationSlot(3))
        Assert.Equal(1, Game.Units.CountAvailableUnits())
    End Sub

    <Fact>
    Public Sub Experience_AddsSkillBonusAndLevelsOneStepPerTurn()
        NewGame()
        Dim id As Integer = Game.Units.AddUnit(1)
        Game.Units.AddPerk(GameData.PerkId.FormationExp2)
        ' FormationExp2, earned and equipped in slot 0, raises this gain from 33 to 35.
        Game.Units.SetItemPerk(id, GameData.PerkId.FormationExp2, 0)

        Game.Units.AddExperience(id, 33)
        Assert.Equal("経験値 35/10", Game.Units.DescribeExperience(1))

        ' Turn end levels one step at a time even with 35 experience: the first turn gives level 1
        ' with 25 left, the second gives level 2 with 25 - 20 = 5 left and 40 needed.
        Game.Units.ProcessTurnEnd(New Collection)
        Assert.Equal(1, Game.Units.GetLevelOfUnit(1))
        Game.Units.ProcessTurnEnd(New Collection)
        Assert.Equal(2, Game.Units.GetLevelOfUnit(1))
        Assert.Equal("経験値 5/40", Game.Units.DescribeExperience(1))
        ' Attack at level 2 with integer division: 8 + 4 * 2 \ 4 = 8 + 2 = 10.
        Assert.Equal(8 + 4 * 2 \ 4, Game.Units.CalculateStat(1, GameData.UnitStatKind.Attack, 2))
    End Sub

    <Fact>
    Public Sub Sites_DiscoverTheirTreasureAndKeepTheirRecords()
        NewGame()
        Dim ok As Boolean = False
        Dim found As Integer = 0
        ' The loop allows up to five attempts at site 1 with value 100; found holds the treasure
        ' id, or 0 until it is found.
        For n As Integer = 1 To 5
            found = Game.Units.TryDiscoverTreasure(1, 100, ok, 0)
            If found > 0 Then Exit For
        Next

        Assert.True(ok)
        Assert.Equal(1, found)
        Assert.True(Game.Units.IsTreasureAcquired(1))
        Assert.Equal(1, Game.Units.CountClearedSites())
        ' A further try at the same site returns 0 once its treasure is taken.
        Assert.Equal(0, Game.Units.TryDiscoverTreasure(1, 100, ok, 0))

        Game.Units.IncrementAllyTally(1)
        Game.Units.AddHorsesFound(1, 2)
        Game.Units.SetAllyDetails(1, 1, 2, 3)
        Assert.Equal(1, Game.Units.SumVisitCounts())
        Assert.Equal(2, Game.Units.GetHorsesFound(1))
        Assert.Equal(1, Game.Units.FindAllyByDetails(1, 2, 3))
        ' The ally report stays empty until a cell in the site's area is explored; Exploration 20
        ' on cell (1, 3, 2) gives it a row.
        Assert.Empty(Game.Units.BuildAllyReport())

        Game.AreaMap.GetCell(1, 3, 2).Exploration = 20
        Dim row As ListItem = Game.Units.BuildAllyReport()(0)
        Assert.Equal("古代の迷宮", row.Cell(0))
        Assert.Equal("黄金の剣", row.Cell(5))
    End Sub

    <Fact>
    Public Sub Treasures_CompleteTheirSetOnceAndAddItsBonus()
        NewGame()
        ' AcquireTreasure returns 1 the first time and 0 on a repeat.
        Assert.Equal(1, Game.Units.AcquireTreasure(1))
        Assert.Equal(0, Game.Units.AcquireTreasure(1))

        Assert.True(Game.Units.HasLandmark(1))
        ' Treasure 1 alone completes its set (1/1), whose bonus is 5 power and nothing for guard.
        Assert.Equal(5, Game.Units.SumPerkBonus(GameData.TreasureKind.Power))
        Assert.Equal(0, Game.Units.SumPerkBonus(GameData.TreasureKind.Guard))
        Dim row As ListItem = Game.Units.BuildTreasureReport()(0)
        Assert.Equal("英雄の武具(1/1)", row.Cell(2))
        Assert.Equal("戦闘5", row.Cell(3))
    End Sub

    <Fact>
    Public Sub Treasures_SetBonusCountsOnceForMembersOfEveryLevel()
        NewGame()
        Game.Units.AcquireTreasure(1)
        Dim fresh As Integer = Game.Units.AddUnit(1)
        Game.Units.SetLevelExperience(1, 10)
        Game.Units.ProcessTurnEnd(New Collection)

        ' Made after turn end raised level 1, so this unit's member is counted at level 1.
        Dim trained As Integer = Game.Units.AddUnit(1)

        ' Lv1 attack is 8 + 4 * 1 \ 4 = 9, and its random level bonus rounds down to 0 at rank 1.
        Assert.Equal(8 + 5, FirstItem(fresh)(GameData.SkillTier.Power))
        ' The set bonus of 5 is added once, on top of each member's base attack.
        Assert.Equal(9 + 5, FirstItem(trained)(GameData.SkillTier.Power))
    End Sub

    <Fact>
    Public Sub Trials_CountMonstersAndHideDetailsUntilLevelEleven()
        NewGame()
        Game.Units.IncrementTrial(1)
        Game.Units.IncrementTrial(1)

        ' Two trials of monster 1 count 2, and AddTrial(2, 50) brings the total to 52.
        Assert.Equal(2, Game.Units.SumDefeatCounts())
        Assert.Equal("スライム", Game.Units.GetTrialName(1))
        Dim row As ListItem = Game.Units.BuildTrialReport()(0)
        Assert.Equal("魔物", row.Cell(1))
        ' At this point the report shows the monster's details as 不明.
        Assert.Equal("不明", row.Cell(3))

        Game.Units.AddTrial(2, 50)
        Assert.Equal(52, Game.Units.SumDefeatCounts())
    End Sub

    <Fact>
    Public Sub Perks_AreEarnedOnceAndCountedWhereEquipped()
        NewGame()
        Dim id As Integer = Game.Units.AddUnit(1)
        Game.Units.AddPerk(GameData.PerkId.Attack25)
        Game.Units.AddPerk(GameData.PerkId.Attack25)
        Game.Units.AddPerk(GameData.PerkId.Attack50)
        Game.Units.SetItemPerk(id, GameData.PerkId.Attack25, 0)
        Game.Units.SetItemPerk(id, GameData.PerkId.Attack50, 1)
        Game.Units.SetItemPerk(id, GameData.PerkId.Attack25, 9)

        ' Attack25 earned twice counts once; the bonus is 75 = 25 + 50, and the second Attack25
        ' equip in slot 9 adds nothing more.
        Assert.Equal(75, Game.Units.CalculatePerkBonus(id, GameData.PerkCategory.Attack))
        Assert.Equal(1, Game.Units.GetPerkCount(GameData.PerkId.Attack25))
        Assert.Equal(0, Game.Units.GetPerkCount(GameData.PerkId.Defense25))

        Game.Units.SetStat(GameData.StatKind.DamageTaken, 5000)
        ' DamageTaken 5000 makes turn end earn Defense25, which the perk report lists first as 鉄壁.
        Game.Units.ProcessTurnEnd(New Collection)
        Dim row As ListItem = Game.Units.BuildPerkReport()(0)
        Assert.Equal("鉄壁", row.Cell(2))
    End Sub

    ' What ExportRosterText puts on the clipboard, read on an STA thread as the clipboard wants.
    Private text As String
    ''' <summary>
    ''' An exception thrown on the export thread is kept here, so the test thread can assert that
    ''' there was none.
    ''' </summary>
    Private failure As Exception

    Private Sub ExportRoster()
        Try
            Game.Units.ExportRosterText()
            ' Read back on the same STA thread that wrote it.
            text = Clipboard.GetText()
        Catch ex As Exception
            failure = ex
        End Try
    End Sub

    <Fact>
    Public Sub ExportRosterText_PutsTheReportOnTheClipboard()
        NewGame()
        Dim t As New Threading.Thread(AddressOf ExportRoster)
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        ' Join waits until text and failure are set before the asserts read them.
        t.Join()

        Assert.Null(failure)
        Assert.Contains("ID = 1 第1エリア Limit 0", text)
        Assert.Contains("古代の迷宮(1) 財宝 黄金の剣(1) Combo 英雄の武具(1) 戦闘+5", text)
        Assert.Contains("1 戦闘+5は発見可能", text)
    End Sub
End Class
