' Save, load, autosave, settings and the final score, through the panels' own calls,
' with the save slots and the settings file in a fresh temporary folder.
Public Class SaveLoadTests
    Implements IDisposable

    Private ReadOnly folder As String
    Private ReadOnly canvas As PictureBox

    Public Sub New()
        ' Each test instance gets its own folder named with a GUID, so one test's slots and
        ' settings don't meet another's.
        folder = IO.Path.Combine(IO.Path.GetTempPath(), "saveload-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        ' SaveFolder and Game.Settings are pointed at the folder before NewGame, so everything
        ' written in these tests goes into it.
        SaveLoadPanel.SaveFolder = folder
        Game.Settings = New SettingsFile(IO.Path.Combine(folder, "settings.txt"))
        canvas = NewGame()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes the slots and the settings file along with the folder.
        IO.Directory.Delete(folder, True)
    End Sub

    ' Changes the town: a shop on the empty plot, a turn ended, money spent.
    Private Shared Sub ChangeTown()
        ' The 100 materials pay for building 30 on plot 5-3.
        Game.Ledger.Materials = 100
        Game.CityMap.ConstructBuilding(5, 3, 30)
        Game.Ledger.AdvanceTurn(New Collection)
        Game.Ledger.Money -= 1234
    End Sub

    <Fact>
    Public Sub SaveToSlot2_ChangeTheTown_LoadSlot2_GivesTheTownBack()
        Game.Ledger.Money = 4321
        Dim panel As New SaveLoadPanel(canvas, 2)
        ' The timer starts just before the save, so the play time shown afterwards is 0:00:00.
        Game.Ledger.StartTimer()
        panel.AutoSave("2")
        ' The serialized town and the turn are kept so they can be compared after loading.
        Dim town As String = Game.CityMap.Serialize()
        Dim turn As Integer = Game.Ledger.Turn
        ChangeTown()
        Assert.NotEqual(town, Game.CityMap.Serialize())

        ' LoadSlot returns True and puts back the town, the money of 4321 and the turn.
        Assert.True(panel.LoadSlot("2"))

        Assert.Equal(town, Game.CityMap.Serialize())
        Assert.Equal(4321, Game.Ledger.Money)
        Assert.Equal(turn, Game.Ledger.Turn)
        panel.Open("load")
        ' Slot 2 is row 1 of the load list; row 0 holds no save.
        Assert.Equal("1年目春1turn", panel.Table.CellText(1, "赴任暦"))
        Assert.Equal("10", panel.Table.CellText(1, "人口"))
        Assert.Equal("4321", panel.Table.CellText(1, "金"))
        Assert.Equal("0:00:00", panel.Table.CellText(1, "プレイ時間"))
        Assert.StartsWith(Now.ToString("yyyy/MM/dd"), panel.Table.CellText(1, "セーブ日時"))
        Assert.Equal("データなし", panel.Table.CellText(0, "赴任暦"))
    End Sub

    ' Every part, changed from a new game, is read back as it was saved.
    <Fact>
    Public Sub Load_GivesBackEveryPartAsSaved()
        ChangeTown()
        ' The calls below change the city map, ledger, area map, units, trade routes and stable,
        ' so each of those parts differs from a new game.
        Game.CityMap.PlaceBuilding(2, 16, GameData.ZoningRule.to_trade)
        Game.CityMap.AddPolicyOptions(GameData.BuildingCategory.trade, 2)
        Game.Ledger.AddProject(1, GameData.ItemKind.Patrol)
        Game.Ledger.SetCounter(GameData.OptionKind.License)
        Game.AreaMap.PlaceUnit(4, 7, Game.Units.AddUnit(2))
        Game.Units.AcquireTreasure(1)
        Dim orders As New Collection
        Notifier.AddPair(orders, 3, 5)
        Game.TradeRoutes.SetQueue(1, orders)
        Game.TradeRoutes.RemoveStock(2, -30)
        Game.TradeRoutes.StartSale(2, 2, 2)
        Game.Stable.Rename(1, "ハヤテ")
        Dim panel As New SaveLoadPanel(canvas, 1)
        panel.AutoSave("3")
        Dim saved() As String = IO.File.ReadAllLines(SaveLoadPanel.SlotPath("3"))
        ' The state is replaced by a new game, then slot 3 is loaded and saved again as slot 4;
        ' the twelve lines must match, apart from the first.
        NewGame()

        panel.LoadSlot("3")
        panel.AutoSave("4")

        Dim again() As String = IO.File.ReadAllLines(SaveLoadPanel.SlotPath("4"))
        Assert.Equal(12, saved.Length)
        saved(0) = again(0) ' the first line is the save list's report, not a part
        Assert.Equal(saved, again)
    End Sub

    <Fact>
    Public Sub ContinueFromTheTitle_LoadsTheChosenSave_AndBackingOutCancels()
        Dim panel As New SaveLoadPanel(canvas, 1)
        panel.AutoSave("5")
        ChangeTown()
        Dim loaded As New Tally
        Dim cancelled As New Tally
        Dim closed As New Tally
        AddHandler panel.Loaded, AddressOf loaded.Add
        AddHandler panel.Cancelled, AddressOf cancelled.Add
        AddHandler panel.Closed, AddressOf closed.Add

        panel.Open("title")
        ' From the title the list has 13 rows, and closing it without a choice raises only
        ' Cancelled.
        Assert.Equal(13, panel.Table.LastRow + 1)
        panel.ClosePanel()
        Assert.Equal({0, 1, 0}, {loaded.Count, cancelled.Count, closed.Count})

        panel.Open("title")
        Assert.True(panel.LoadSlot("5"))
        Assert.Equal(1, loaded.Count)
        Assert.False(panel.Visible)
        ' Slot 5 was saved before ChangeTown, so loading it brings back turn 0 and money 5000.
        Assert.Equal(0, Game.Ledger.Turn)
        Assert.Equal(5000, Game.Ledger.Money)

        panel.Open("save")
        Assert.Equal(10, panel.Table.LastRow + 1)
        panel.ClosePanel()
        ' The save list has 10 rows, and closing it after a load raises Closed rather than
        ' Cancelled.
        Assert.Equal({1, 1, 1}, {loaded.Count, cancelled.Count, closed.Count})
    End Sub

    <Fact>
    Public Sub LoadingAnEmptySlot_IsRefused()
        Dim panel As New SaveLoadPanel(canvas, 1)
        ChangeTown()
        Dim state As String = Game.Ledger.Serialize()
        Dim loaded As New Tally
        AddHandler panel.Loaded, AddressOf loaded.Add

        ' Slot 7 has no file: LoadSlot returns False, the ledger keeps its state and Loaded is not
        ' raised.
        Assert.False(panel.LoadSlot("7"))

        Assert.Equal(state, Game.Ledger.Serialize())
        Assert.Equal(0, loaded.Count)
    End Sub

    <Fact>
    Public Sub AutoSave_WritesTheAutosaveSlotsInTurn()
        Dim form As New Form
        form.ClientSize = New Size(1280, 720)
        Dim screen As New CityScreen(form)
        ' The first toggle turns autosave on and writes slot 0; after money is set to 777, two
        ' more toggles leave the switch at 0 and slot 000 written.
        screen.ToggleAutoSave()
        Assert.True(IO.File.Exists(SaveLoadPanel.SlotPath("0")))
        Assert.Equal("1", Game.Settings("autosaveswitch"))
        Game.Ledger.Money = 777
        screen.ToggleAutoSave()
        screen.ToggleAutoSave()
        Assert.Equal("0", Game.Settings("autosaveswitch"))
        Assert.True(IO.File.Exists(SaveLoadPanel.SlotPath("000")))

        Dim panel As New SaveLoadPanel(canvas, 1)
        panel.Open("load")
        ' Rows 10 to 12 of the load list hold the autosave slots: the first with the 5000 from
        ' before the change, the other two with 777.
        Assert.Equal("5000", panel.Table.CellText(10, "金"))
        Assert.Equal("777", panel.Table.CellText(11, "金"))
        Assert.Equal("777", panel.Table.CellText(12, "金"))
    End Sub

    <Fact>
    Public Sub SwitchingAnAlertOff_IsKeptAfterARestart()
        Dim panel As New SettingPanel(canvas)
        panel.Toggle("alertfood")
        panel.Toggle("movecursol")
        Assert.False(SettingPanel.IsOn("alertfood"))

        ' Reading the same file again shows that the toggled values were written to it.
        Game.Settings = New SettingsFile(IO.Path.Combine(folder, "settings.txt"))

        Assert.Equal("1", Game.Settings("alertfood"))
        Assert.Equal("0", Game.Settings("alertmoney"))
        Assert.True(SettingPanel.IsOn("movecursol"))
        ' Toggling alertfood again stores 0.
        panel.Toggle("alertfood")
        Assert.Equal("0", Game.Settings("alertfood"))
    End Sub

    <Fact>
    Public Sub ScorePanel_ShowsTheTotals_AndClosingRaisesClosed()
        ' The 300 recorded here appears as 累計お金 300 in the score lines.
        Game.Ledger.RecordStat(GameData.StatType.Money, 300)
        Dim panel As New ScorePanel(canvas)
        Dim closed As New Tally
        AddHandler panel.Closed, AddressOf closed.Add

        panel.Open()
        Dim lines As List(Of String) = panel.ScoreLines()
        Assert.Contains("所持金　5000", lines)
        Assert.Contains("人口　10", lines)
        Assert.Contains("観光値　" & Game.CityMap.CalculateScore(), lines)
        Assert.Contains("累計お金　300", lines)
        Assert.Contains("財宝発見数　0", lines)
        panel.ClosePanel()
        ' ClosePanel raises Closed exactly once.
        Assert.Equal(1, closed.Count)
    End Sub
End Class
