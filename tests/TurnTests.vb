' The end of a turn through ResultPanel's own calls: ProcessTurn (what Open runs) and Open.
Public Class TurnTests

    ' The turn end of a new game (50 food).
    Private Shared Function NewTurn() As ResultPanel
        Return New ResultPanel(NewGame())
    End Function

    ' The keys of the report's lines, and the line of a key.
    Private Shared Function Keys(ByVal p As ResultPanel) As String()
        Dim result As New List(Of String)
        For Each l As ReportLine In p.Lines
            result.Add(l.Key)
        Next
        Return result.ToArray()
    End Function
    Private Shared Function Line(ByVal p As ResultPanel, ByVal key As String) As ReportLine
        Return p.Lines(Array.IndexOf(Keys(p), key))
    End Function

    ' The report lists the upkeep paid and the turn's events; food is eaten; the turn label
    ' advances and the orders used are reset.
    <Fact>
    Public Sub EndTurn_PaysUpkeepFeedsAndAdvancesTheTurn()
        Dim p As ResultPanel = NewTurn()
        Dim upkeep As Integer = Game.Ledger.TotalUpkeep()
        Game.Ledger.AddWorkers(1)
        Assert.False(Game.Ledger.CanHireWorker())

        Assert.True(p.ProcessTurn())

        Dim pay As ReportLine = Line(p, "pay")
        Assert.Equal("維持費として" & upkeep & "エニスを支払いました", pay.Text)
        Assert.Equal(5000 - upkeep, p.After(GameData.StatType.Money))
        Assert.Equal({50, 40}, {p.Before(GameData.StatType.Food), p.After(GameData.StatType.Food)})
        ' the population bonus at 10 residents: the header, then its detail line
        Dim i As Integer = Array.IndexOf(Keys(p), "popbonus")
        Assert.Equal("popbonus1", Keys(p)(i + 1))
        Assert.Equal("人口が10人を超えたので、命令書が1枚増えました", p.Lines(i + 1).Text)
        ' groups and lines with nothing to tell are left out
        Assert.DoesNotContain("turnbest", Keys(p))
        Assert.DoesNotContain("returnunit", Keys(p))
        Assert.Equal("1年目春2turn", Game.Ledger.FormatTurnLabel(CStr(Game.Ledger.Turn)))
        Assert.Equal(0, Game.Ledger.Workers)
        Assert.True(Game.Ledger.CanHireWorker())
    End Sub

    ' The 12th turn of a season pays the season's upkeep too, and the fame won by advertising
    ' shows with the season's best.
    <Fact>
    Public Sub EndOfSeason_PaysTheSeasonUpkeepAndShowsFameChanges()
        Dim p As ResultPanel = NewTurn()
        Game.Ledger.Turn = 11
        Game.Ledger.TryUpgradeCity(1)
        Dim due As Integer = Game.Ledger.BaseUpkeep() + Game.Ledger.TotalUpkeep()
        Assert.True(Game.Ledger.BaseUpkeep() > 0)

        Assert.True(p.ProcessTurn())

        Assert.Equal("維持費として" & due & "エニスを支払いました", Line(p, "pay").Text)
        Dim i As Integer = Array.IndexOf(Keys(p), "advertise")
        Assert.StartsWith("都市リーベルで知名度が", p.Lines(i + 1).Text)
        Dim gained As Integer = p.Lines(i + 1).Value
        Assert.Contains("seasonbest", Keys(p))
        Assert.Equal("知名度 " & gained, Line(p, "seasonbest1").Text)
        Assert.Equal("1年目夏1turn", Game.Ledger.FormatTurnLabel(CStr(Game.Ledger.Turn)))
    End Sub

    ' With too little food the alert's test holds, the hunger line shows in red and hunger rises.
    <Fact>
    Public Sub TooLittleFood_ShowsHungerAndHungerRises()
        Dim p As ResultPanel = NewTurn()
        Game.Ledger.Food = 5
        Assert.True(Game.Ledger.Food < Game.Populace.FoodNeed())

        Assert.True(p.ProcessTurn())

        Dim hunger As ReportLine = Line(p, "nofood")
        Assert.Equal("ff0000", hunger.Color)
        Assert.Equal(1, Game.Ledger.Hunger)
        Assert.Equal(0, Game.Ledger.Food)
        Game.Ledger.Food = 5
        p.ProcessTurn()
        Assert.Equal(2, Game.Ledger.Hunger)
    End Sub

    ' Money short of the upkeep is the alert's test; going on ends the game (GameOver) and
    ' nothing of the turn is processed.
    <Fact>
    Public Sub MoneyShortOfUpkeep_EndsTheGame()
        Dim p As ResultPanel = NewTurn()
        Game.Ledger.Money = Game.Ledger.TotalUpkeep() - 1
        Assert.False(Game.Ledger.CanAffordUpkeep())
        Dim over As New Tally
        Dim changed As New Tally
        AddHandler p.GameOver, AddressOf over.Add
        AddHandler p.Changed, AddressOf changed.Add

        p.Open()

        Assert.Equal({1, 0}, {over.Count, changed.Count})
        Assert.False(p.Visible)
        Assert.Equal(0, Game.Ledger.Turn)
    End Sub

    ' Exactly the upkeep is enough: the turn goes on, the town redraws, the autosave is asked for.
    <Fact>
    Public Sub MoneyJustEnough_PaysAndGoesOn()
        Dim p As ResultPanel = NewTurn()
        Game.Ledger.Money = Game.Ledger.TotalUpkeep()
        Dim over As New Tally
        Dim changed As New Tally
        Dim saved As New Tally
        AddHandler p.GameOver, AddressOf over.Add
        AddHandler p.Changed, AddressOf changed.Add
        AddHandler p.AutoSaveRequested, AddressOf saved.Add

        p.Open()

        Assert.Equal({0, 1, 1}, {over.Count, changed.Count, saved.Count})
        Assert.True(p.Visible)
        Assert.Equal(0, p.After(GameData.StatType.Money))
        Assert.Equal(1, Game.Ledger.Turn)
    End Sub

    ' Builds and plot developments count down one a turn; a plot still in development takes one
    ' order of the next turn.
    <Fact>
    Public Sub BuildsAndDevelopments_CountDownEachTurn()
        Dim p As ResultPanel = NewTurn()
        Dim sec, plot As Integer
        Assert.True(Game.CityMap.NextBuildable(sec, plot))
        Game.Ledger.AddMaterials(100)
        Game.CityMap.ConstructBuilding(sec, plot, 50)
        Dim site As Facility = Game.CityMap.GetFacilityAt(sec, plot)
        Assert.Equal(2, site.BuildTurnsLeft)
        Game.CityMap.PlaceBuilding(6, 16, 0)
        Dim plan As Facility = Game.CityMap.GetFacilityAt(6, 1)
        Assert.Equal(2, plan.DevelopmentTurnsLeft)

        p.ProcessTurn()
        Assert.Equal({1, 1, 1}, {site.BuildTurnsLeft, plan.DevelopmentTurnsLeft, Game.Ledger.Workers})
        Assert.Equal(0, Game.CityMap.GetMaxLevel(GameData.BuildingKind.prison))
        p.ProcessTurn()
        Assert.Equal({0, 0, 0}, {site.BuildTurnsLeft, plan.DevelopmentTurnsLeft, Game.Ledger.Workers})
        Assert.Equal(1, Game.CityMap.GetMaxLevel(GameData.BuildingKind.prison))
    End Sub

    ' After the ending scene has ended, keys reach it no more: the screen is still in scene mode when
    ' the title's save list takes Enter.
    <Fact>
    Public Sub EndingScene_EndsOnce_KeysAfterItDoNothing()
        Dim scene As New ScenePanel(New PictureBox())
        AddHandler scene.Finished, AddressOf OnFinished
        scene.Open(2)
        For i As Integer = 1 To 5
            scene.OnKeyDown(New KeyEventArgs(Windows.Forms.Keys.Enter))
        Next
        Assert.Equal(1, endings.Count)
    End Sub
    Private ReadOnly endings As New Tally
    Private Sub OnFinished(ByVal scene As Integer)
        endings.Add()
    End Sub

    ' The turn's visitors spend in the town. A coach brings 30 tourists of リーベル (庶民). A shop with
    ' 食材 and パン (庶民, 5 each) sells both out; one with 葡萄酒 (富裕層) and an empty slot sells
    ' nothing; the inn lodges its 10 rooms at 8 each; crime at a rate of 10 damages the house.
    <Fact>
    Public Sub Visitors_BuyWhatFitsTheShelves_LodgeUpToTheRooms_CrimeDamages()
        Dim p As ResultPanel = NewTurn()
        Game.CityMap.PlaceBuilding(4, 16, 0, True)
        Dim shop As Facility = BuildFinished(4, 1, 30)
        Dim other As Facility = BuildFinished(4, 2, 30)
        Dim inn As Facility = BuildFinished(4, 3, 70)
        For i As Integer = 1 To 2
            Game.TradeRoutes.GetShopEntry(4, 1, i).Number = i
            Game.TradeRoutes.GetShopEntry(4, 1, i).Value = ShopListView.Lot
        Next
        Game.TradeRoutes.GetShopEntry(4, 2, 1).Number = 3
        Game.TradeRoutes.GetShopEntry(4, 2, 1).Value = ShopListView.Lot
        Game.TradeRoutes.StartTransport(1, 1, 2)
        Game.CityMap.GetFacilityAt(5, 2).CrimeRate = 10
        Dim money As Integer = Game.Ledger.Money - Game.Ledger.TotalUpkeep()
        Dice.Reseed(0, 0, 0, 1)                        ' no visitors of its own from リーベル

        p.ProcessTurn()

        Assert.Equal({5, 5, 5, 150}, {Game.TradeRoutes.GetShopEntry(4, 1, 1).Sold, Game.TradeRoutes.GetShopEntry(4, 1, 2).Sold, shop.Guests, shop.Sales})
        Assert.Equal({0, 0, 0}, {Game.TradeRoutes.GetShopEntry(4, 2, 1).Sold, other.Guests, other.Sales})
        Assert.Equal({10, 80}, {inn.Guests, inn.Sales})
        ' sales 150 less the goods: 食材 is paid by the lot (5 x 5), パン as sold (5 x 10)
        Assert.Equal(money + 150 - 75 + 80, Game.Ledger.Money)
        Assert.Equal({10, 30}, {Game.Ledger.GetCityIncome(1), Game.Ledger.GetCityDefense(1)})
        Game.TradeRoutes.Deserialize(Game.TradeRoutes.Serialize())   ' as a save and load do
        Assert.Equal(5, Game.TradeRoutes.GetSoldCount(1))
        Assert.Equal({1, 0}, {shop.Experience, Game.CityMap.GetFacilityAt(5, 2).Experience})
        Assert.Equal(1, Game.CityMap.GetFacilityAt(5, 2).Damage)
        Assert.Equal("西地区1番地の商店 客5人 売上150エニス(仕入値75エニス)", Line(p, "shop1").Text)
        Assert.Contains("inn1", Keys(p))
        Assert.Contains("crime1", Keys(p))
    End Sub

    ' The turn's changes go to the stats: the total holds what the turns gained or lost.
    <Fact>
    Public Sub TurnChanges_AreRecordedInTheStats()
        Dim p As ResultPanel = NewTurn()
        p.ProcessTurn()
        p.ProcessTurn()
        Dim total As StatEntry = Game.Ledger.GetStat(GameData.StatKind.Total)
        Assert.Equal(Game.Ledger.Money - 5000, total(GameData.StatType.Money))
        Assert.Equal(Game.Ledger.Food - 50, total(GameData.StatType.Food))
        Assert.Equal(Game.Ledger.Materials, total(GameData.StatType.Materials)) ' the population bonus's 50 too
    End Sub
End Class
