Partial Public Class GameState
    Public Function CanAffordUpkeep() As Boolean
        Dim res As Boolean = False
        If CurrentMonth = Game.World.TurnsPerSeason() Then
            If Money >= BaseUpkeep() + TotalUpkeep() Then
                res = True
            End If
        Else
            If Money >= TotalUpkeep() Then
                res = True
            End If
        End If
        Return res
    End Function
    Public Sub PayUpkeep(ByRef messages As Collection)
        Dim paid As Integer = 0
        If CurrentMonth = Game.World.TurnsPerSeason() Then
            a_money.Minus(BaseUpkeep() + TotalUpkeep())
            paid = BaseUpkeep() + TotalUpkeep()
        Else
            a_money.Minus(TotalUpkeep())
            paid = TotalUpkeep()
        End If
        Game.AddReport(messages, "pay", paid, "維持費として" + CStr(paid) + "エニスを支払いました", False, 0, "ffffff")

        Dim maxadvertise As Integer = 0
        For Each p As CityEntry In a_cities
            If p.Acted = True Then
                Dim value As Integer = 20
                Dim targetcity As CityData = Game.World.GetCity(p.Id)
                value = value - Dice.Roll(0, targetcity.Level)
                Select Case CType(targetcity.Kind, GameData.CustomerType)
                    Case GameData.CustomerType.Wealthy
                        If Dice.Roll(1, 100) >= 20 Then
                            value = value + 8
                        End If
                    Case GameData.CustomerType.Poor
                        If Dice.Roll(1, 100) >= 50 Then
                            value = value + 5
                        End If
                    Case GameData.CustomerType.Middle
                        If Dice.Roll(1, 100) >= 70 Then
                            value = value + 3
                        End If
                End Select
                If Dice.Roll(1, 100) >= targetcity.MerchantRate Then
                    value = value + 4
                End If
                If Dice.Roll(1, 100) >= targetcity.FarmerRate Then
                    value = value - 4
                End If
                If Dice.Roll(1, 100) >= targetcity.NobleRate \ 2 Then
                    value = value + 10
                End If
                If value < 5 Then
                    value = 5
                End If
                p.Grow(value)

                maxadvertise = maxadvertise + 1
                Game.AddReport(messages, "advertise" + CStr(maxadvertise), value, "都市" + GetCityName(p.Id) + "で知名度が" + CStr(value) + "上がりました", False, 0, "ffffff")
            End If
        Next
        Game.AddReport(messages, "advertise", maxadvertise, CStr(maxadvertise) + "都市で宣伝しました", True, 0, "ffff00")
    End Sub

    Public Sub FeedPopulation(ByRef messages As Collection)
        If Food >= Game.Populace.FoodNeed() Then
            RemoveFood(Game.Populace.FoodNeed())
            Hunger = 0
        Else
            Food = 0
            Game.AddReport(messages, "nofood", 1, "食料が足りないので住民の不満が高まっています", False, 0, "ff0000")
            AddHunger(1)
        End If

    End Sub
    Public Sub AdvanceTurn(ByRef messages As Collection)
        a_turn.Plus(1)
        a_workers.SetValue(0)
        If Game.CityMap.HasPendingUpgrade() Then
            a_workers.Plus(1)
        End If

        '人口ボーナスの処理
        Dim bonuses As Collection = Game.World.GetPopulationBonuses()
        Dim bonuscount As Integer = 0
        If Cursor < bonuses.Count Then
            For i = Cursor + 1 To bonuses.Count
                Dim p As PopulationBonus = CType(bonuses(i), PopulationBonus)
                If p.Threshold <= Game.Populace.Total() Then
                    Dim tbstr As String = "人口が" + CStr(p.Threshold) + "人を超えたので、"
                    With p
                        Select Case CType(.Kind, GameData.BonusKind)
                            Case GameData.BonusKind.Material
                                a_materials.Plus(.Amount)
                                tbstr = tbstr + "資源" + CStr(.Amount) + "をもらいました"
                            Case GameData.BonusKind.Money
                                a_money.Plus(.Amount)
                                tbstr = tbstr + "お金" + CStr(.Amount) + "をもらいました"
                            Case GameData.BonusKind.Prestige
                                a_prestige.Plus(.Amount)
                                tbstr = tbstr + "命令書が" + CStr(.Amount) + "枚増えました"
                            Case GameData.BonusKind.Ordinance
                                a_ordinances.Plus(.Amount)
                                tbstr = tbstr + "条例が" + CStr(.Amount) + "枠増えました"
                            Case GameData.BonusKind.Unit
                                AddUnits(.Amount)
                                tbstr = tbstr + "ユニットが" + CStr(.Amount) + "枠増えました"
                        End Select
                    End With
                    a_cursor.Plus(1)
                    Game.AddReport(messages, "popbonus" + CStr(bonuscount + 1), 0, tbstr, False, 0, "ffffff")
                    bonuscount = bonuscount + 1
                End If
            Next
        End If
        Game.AddReport(messages, "popbonus", bonuscount, "人口増加ボーナスがあります", True, 0, "00ffff")


        'ターンベストの更新チェック
        Dim currentturn(30) As Integer
        Dim turnstat As StatEntry = GetStat(GameData.StatKind.Turn, 0)
        For p1 = 0 To Game.ItemNames.MaxStat()
            currentturn(p1) = turnstat(p1)
        Next
        Dim turnupdated As Integer = 0
        Dim turnbest As StatEntry = GetStat(GameData.StatKind.TurnBest, 0)
        For p1 = 0 To Game.ItemNames.MaxStat()
            If currentturn(p1) > turnbest(p1) Then
                turnbest(p1) = currentturn(p1)
                turnupdated = turnupdated + 1
                Game.AddReport(messages, "turnbest" + CStr(turnupdated), turnupdated, Game.ItemNames.StatName(CType(p1, GameData.StatType)) + " " + CStr(turnbest(p1)), False, 0, "ffffff")
            End If
        Next

        Game.AddReport(messages, "turnbest", turnupdated, "ターンベストを更新しています", True, 0, "00ffff")

        ShiftTurnStats()


        If CurrentMonth = 1 Then
            For Each w As CityEntry In a_cities
                If w.Size > 0 Then
                    Dim cityseed As Integer = Seed + Turn + w.Id
                    Dice.Reseed(2, 1, 100, cityseed)
                    Dim low As Integer = 0
                    Dim high As Integer = 3
                    Dim data As CityData = Game.World.GetCity(w.Id)
                    Dim kind As GameData.CustomerType = CType(data.Kind, GameData.CustomerType)
                    If kind = GameData.CustomerType.Middle Then
                        low = low + 0
                        high = high + 1
                    ElseIf kind = GameData.CustomerType.Wealthy Then
                        low = low + 1
                        high = high + 2
                    End If
                    high = high + data.Size \ 300
                    low = low + w.Size \ 25 * 1
                    high = high + (w.Size \ 25) * 3
                    Dim baseincome As Integer = 10
                    Dim incomerate As Double = 1 + data.Size / 200 + data.Level / 5
                    Dim incomemet As Boolean = False
                    If w.Income >= Math.Ceiling(baseincome * incomerate) Then
                        incomemet = True
                    End If
                    Dim defensemet As Boolean = False
                    Dim basedefense As Integer = 4
                    Dim defenserate As Double = 1 + data.Size / 300 + data.Level / 4
                    If w.Defense >= Math.Ceiling(basedefense * defenserate) Then
                        defensemet = True
                    End If
                    If Not incomemet AndAlso Not defensemet Then
                        w.Shrink(Dice.Roll(low, high))
                        If w.Size < 0 Then
                            w.Size = 0
                        End If
                    ElseIf incomemet Then
                        If defensemet Then
                            w.Grow(1)
                        End If
                    End If
                End If
                w.Income = 0
                w.Defense = 0
            Next

            Dim currentseason(30) As Integer
            Dim seasonstat As StatEntry = GetStat(GameData.StatKind.Season, 0)
            For p1 = 0 To Game.ItemNames.MaxStat()
                currentseason(p1) = seasonstat(p1)
            Next
            Dim seasonupdated As Integer = 0
            Dim seasonbest As StatEntry = GetStat(GameData.StatKind.SeasonBest, 0)
            For p1 = 0 To Game.ItemNames.MaxStat()
                If seasonbest(p1) < currentseason(p1) Then
                    seasonbest(p1) = currentseason(p1)
                    seasonupdated = seasonupdated + 1
                    Game.AddReport(messages, "seasonbest" + CStr(seasonupdated), seasonupdated, Game.ItemNames.StatName(CType(p1, GameData.StatType)) + " " + CStr(currentseason(p1)), False, 0, "ffffff")
                End If
            Next
            Game.AddReport(messages, "seasonbest", seasonupdated, "季節ベストを更新しています", True, 0, "00ffff")

            ShiftSeasonStats()
        End If

        For Each c As CounterSlot In a_counters
            Select Case CType(c.Kind, GameData.OptionKind)
                Case GameData.OptionKind.FoodAid, GameData.OptionKind.MoneyAid, GameData.OptionKind.MaterialAid
                    c.Count = 0
            End Select
        Next

        If Turn Mod (Game.World.TurnsPerSeason() * 4) = 0 Then
            ShiftYearStats()
        End If

        '食料の保管上限チェック
        Dim maxstockfood As Integer = Game.CityMap.MaxFoodStock()
        If Food > maxstockfood Then
            Dim diff As Integer = Food - maxstockfood
            Food = maxstockfood
            AddMoney(diff * 2)
            Game.AddReport(messages, "surplusfood", diff, "保管数を超えた食料" & diff & "を売却しました(金+" & diff * 2 & ")", False, 0, "ffffff")
        End If
        '資源の保管上限チェック
        Dim maxstockres As Integer = Game.CityMap.MaxMaterialStock()
        If Materials > maxstockres Then
            Dim diff As Integer = Materials - maxstockres
            Materials = maxstockres
            AddMoney(diff * 5)
            Game.AddReport(messages, "surplusmaterial", diff, "保管数を超えた資源" & diff & "を売却しました(金+" & diff * 5 & ")", False, 0, "ffffff")
        End If

        For Each w As CityEntry In a_cities
            w.Acted = False
        Next

        If HasProject(GameData.ItemKind.Drill) Then
            AddElapsed(1)
            Return
        End If
        If Elapsed > 0 Then
            RemoveElapsed(Math.Min(4, Elapsed))
        End If
    End Sub

    Public Function TotalUpkeep() As Integer
        Return Game.Staff.Upkeep() + Game.Land.Upkeep() + ProjectUpkeepTotal() + Game.Populace.Upkeep() + Game.CityMap.BuildingUpkeep() + Game.TradeRoutes.Upkeep()
    End Function

    Public Function BaseUpkeep() As Integer
        Return Game.CityMap.GetSeasonCost() + Game.Land.SeasonUpkeep()
    End Function

    Public Sub SpawnEncounters(ByRef encounters As Collection, ByRef popups As Collection)
        Dim cities As Collection = Game.World.GetCities()
        Dim bonus As Integer = Game.CityMap.GetMaxLevel(GameData.BuildingKind.Barracks)
        For Each c As CityData In cities
            With c
                Dim encountercount As Integer = .Size \ 100
                Dim rate As Integer = 4
                rate = CInt(rate + Math.Ceiling(Math.Sqrt(GetCitySize(.Id)) * 4))
                rate = rate + Game.CityMap.EncounterBonus
                Dim kind As GameData.CustomerType = CType(c.Kind, GameData.CustomerType)
                Select Case kind
                    Case GameData.CustomerType.Wealthy
                        rate = rate - 10
                    Case GameData.CustomerType.Middle
                        rate = rate - 5
                    Case GameData.CustomerType.Poor
                End Select
                If Hunger > 0 Then
                    rate = rate \ 2
                End If
                If .Level > 1 AndAlso GetCitySize(.Id) = 0 Then
                    rate = 0
                End If
                For i = 1 To encountercount
                    If Dice.Roll(1, 100) <= rate Then
                        rate = rate - Dice.Roll(1, 5)
                        Dim encounter As New Encounter
                        encounter.CityId = .Id
                        encounter.CityType = CInt(RollCityType(.Id))
                        encounter.Side = CInt(RollResourceKind(.Id))
                        encounter.Level = Dice.Roll(2 + bonus, 4 + bonus)
                        encounters.Add(encounter)
                        Notifier.Push(popups, c.Name, 2, 1)
                    End If
                Next
            End With
        Next
    End Sub


    Default Public ReadOnly Property Item(ByVal kind As GameData.OptionKind) As Integer
        Get
            Dim value As Integer = 0
            For Each c As CounterSlot In a_counters
                If c.Kind = CInt(kind) Then
                    value = c.Count
                    Exit For
                End If
            Next
            Return value
        End Get
    End Property

    Public Sub SetCounter(ByVal kind As GameData.OptionKind, Optional ByVal count As Integer = 1)
        Dim found As Boolean = False
        For Each c As CounterSlot In a_counters
            If c.Kind = CInt(kind) Then
                c.Increase(count)
                found = True
                Exit For
            End If
        Next
        If Not found Then
            Dim slot As New CounterSlot("僕は王国行政官")
            slot.Kind = CInt(kind)
            slot.Count = count
            slot.Id = slot.Kind
            a_counters.Add(slot, "ID" + CStr(slot.Id))
        End If
    End Sub

    Public Function GetCost(ByVal kind As GameData.OptionKind, ByVal level As Integer) As Integer
        Dim value As Integer = 0
        Select Case kind
            Case GameData.OptionKind.License
                value = (level + 1) * 25
            Case GameData.OptionKind.FoodAid
                If level = 0 Then
                    value = 5
                ElseIf level = 1 Then
                    value = 20
                Else
                    value = 40
                End If
            Case GameData.OptionKind.Advisor
                value = (level + 1) * 30
            Case GameData.OptionKind.Operation1
                value = 25
            Case GameData.OptionKind.Operation2
                value = 50
            Case GameData.OptionKind.Operation3
                value = 100
            Case GameData.OptionKind.Operation4
                value = 200
            Case GameData.OptionKind.MaterialAid
                If level = 0 Then
                    value = 5
                ElseIf level = 1 Then
                    value = 20
                Else
                    value = 40
                End If
            Case GameData.OptionKind.MoneyAid
                If level = 0 Then
                    value = 5
                ElseIf level = 1 Then
                    value = 20
                Else
                    value = 40
                End If
            Case GameData.OptionKind.DecreeCard
                value = (level + 1) * 20
            Case GameData.OptionKind.OrdinanceSlot
                value = (level + 1) * 10
            Case GameData.OptionKind.UnitSlot
                value = (level + 1) * 15
            Case Else
                Dice.ShowError(CStr(CInt(kind)), CStr(level), "", "", False, True)
        End Select
        Return value
    End Function

    Public Function GetAidCost(ByVal kind As GameData.OptionKind, ByVal level As Integer) As Integer
        Dim value As Integer = 0
        Select Case kind
            Case GameData.OptionKind.FoodAid
                If level = 0 Then
                    value = 20
                ElseIf level = 1 Then
                    value = 100
                Else
                    value = 300
                End If
            Case GameData.OptionKind.MaterialAid
                If level = 0 Then
                    value = 40
                ElseIf level = 1 Then
                    value = 200
                Else
                    value = 600
                End If
            Case GameData.OptionKind.MoneyAid
                If level = 0 Then
                    value = 1000
                ElseIf level = 1 Then
                    value = 5000
                Else
                    value = 15000
                End If
            Case Else
                Dice.ShowError(CStr(CInt(kind)), CStr(level), "", "", False, True)
        End Select
        Return value
    End Function

    Public Function GetDescription(ByVal kind As GameData.OptionKind, Optional ByVal level As Integer = 0) As String
        Dim str As String = ""
        Select Case kind
            Case GameData.OptionKind.License
                str = Game.ItemNames.OptionName(kind) + "の許可"
            Case GameData.OptionKind.UnitSlot
                str = Game.ItemNames.OptionName(kind) + "を1枠増加"
            Case GameData.OptionKind.Operation1, GameData.OptionKind.Operation2, GameData.OptionKind.Operation3, GameData.OptionKind.Operation4
                str = Game.ItemNames.OptionName(kind) + "の運用許可"
            Case GameData.OptionKind.DecreeCard
                str = Game.ItemNames.OptionName(kind) + "を1枚増加"
            Case GameData.OptionKind.Advisor
                If level = 0 Then
                    str = "馬車馬博士の派遣"
                ElseIf level = 1 Then
                    str = "馬車馬道士の派遣"
                Else
                    str = "馬車馬仙人の派遣"
                End If
            Case GameData.OptionKind.OrdinanceSlot
                str = Game.ItemNames.OptionName(kind) + "を1枠増加"
            Case GameData.OptionKind.FoodAid, GameData.OptionKind.MoneyAid, GameData.OptionKind.MaterialAid
                str = Game.ItemNames.OptionName(kind) + CStr(GetAidCost(kind, level)) + "の援助"
        End Select
        Return str
    End Function

    Public Function GetAvailableOptions() As ArrayList
        Dim rows As New ArrayList
        If Me(GameData.OptionKind.License) < 8 Then
            rows.Add(MakeOptionItem(GameData.OptionKind.License, Me(GameData.OptionKind.License)))
        End If
        If Me(GameData.OptionKind.UnitSlot) < 5 Then
            rows.Add(MakeOptionItem(GameData.OptionKind.UnitSlot, Me(GameData.OptionKind.UnitSlot)))
        End If
        If Me(GameData.OptionKind.DecreeCard) < 5 Then
            rows.Add(MakeOptionItem(GameData.OptionKind.DecreeCard, Me(GameData.OptionKind.DecreeCard)))
        End If
        If Me(GameData.OptionKind.Operation1) < 1 Then
            rows.Add(MakeOptionItem(GameData.OptionKind.Operation1, 0))
        End If
        If Me(GameData.OptionKind.Operation2) < 1 Then
            rows.Add(MakeOptionItem(GameData.OptionKind.Operation2, 0))
        End If
        If Me(GameData.OptionKind.Operation3) < 1 Then
            rows.Add(MakeOptionItem(GameData.OptionKind.Operation3, 0))
        End If
        If Me(GameData.OptionKind.Operation4) < 1 Then
            rows.Add(MakeOptionItem(GameData.OptionKind.Operation4, 0))
        End If
        If Me(GameData.OptionKind.Advisor) < 3 Then
            rows.Add(MakeOptionItem(GameData.OptionKind.Advisor, Me(GameData.OptionKind.Advisor)))
        End If
        If Me(GameData.OptionKind.OrdinanceSlot) < 5 Then
            rows.Add(MakeOptionItem(GameData.OptionKind.OrdinanceSlot, Me(GameData.OptionKind.OrdinanceSlot)))
        End If
        If Me(GameData.OptionKind.FoodAid) < 1 Then
            For i = 0 To 2
                rows.Add(MakeOptionItem(GameData.OptionKind.FoodAid, i))
            Next
        End If
        If Me(GameData.OptionKind.MaterialAid) < 1 Then
            For i = 0 To 2
                rows.Add(MakeOptionItem(GameData.OptionKind.MaterialAid, i))
            Next
        End If
        If Me(GameData.OptionKind.MoneyAid) < 1 Then
            For i = 0 To 2
                rows.Add(MakeOptionItem(GameData.OptionKind.MoneyAid, i))
            Next
        End If
        Return rows
    End Function

    Private Function MakeOptionItem(ByVal kind As GameData.OptionKind, Optional ByVal level As Integer = 0) As ListItem
        Dim item As New ListItem(8, False)
        With item
            .Cell = "0"
            .Cell = GetDescription(kind, level)
            Dim cost As Integer = GetCost(kind, level)
            If Knowledge < cost Then
                .CellColor = "ff0000"
            End If
            .Cell = CStr(cost)
            .Cell = CStr(CInt(kind))
            .Cell = CStr(level)
        End With
        Return item
    End Function

    Public Sub TryPurchase(ByVal kind As GameData.OptionKind, ByVal level As Integer)
        If GetCost(kind, level) <= Knowledge Then
            Select Case kind
                Case GameData.OptionKind.FoodAid
                    AddFood(GetAidCost(kind, level))
                Case GameData.OptionKind.MaterialAid
                    AddMaterials(GetAidCost(kind, level))
                    AddRenown(GetAidCost(kind, level))
                Case GameData.OptionKind.MoneyAid
                    AddMoney(GetAidCost(kind, level))
                Case GameData.OptionKind.DecreeCard
                    AddPrestige(1)
                Case GameData.OptionKind.OrdinanceSlot
                    AddOrdinances(1)
                Case GameData.OptionKind.UnitSlot
                    AddUnits(1)
            End Select
            RemoveKnowledge(GetCost(kind, level))
            SetCounter(kind, 1)
            AddWorkers(1)
        End If
    End Sub

    Public Function GetLevelFromElapsed() As Integer
        Dim value As Integer = 0

        Dim elapsedTurns As Long = a_elapsed.GetValue()
        If elapsedTurns >= 240 Then
            value = 10
        ElseIf elapsedTurns >= 210 Then
            value = 9
        ElseIf elapsedTurns >= 180 Then
            value = 8
        ElseIf elapsedTurns >= 150 Then
            value = 7
        ElseIf elapsedTurns >= 120 Then
            value = 6
        ElseIf elapsedTurns >= 90 Then
            value = 5
        ElseIf elapsedTurns >= 60 Then
            value = 4
        ElseIf elapsedTurns >= 40 Then
            value = 3
        ElseIf elapsedTurns >= 24 Then
            value = 2
        ElseIf elapsedTurns >= 12 Then
            value = 1
        End If


        Return value
    End Function


    Public Function GetOrdinanceCount() As Integer
        Return Ordinances
    End Function


    Public Function GetProjectCost(ByVal kind As GameData.ItemKind) As Integer

        Dim value As Integer = 0
        Select Case kind
            Case GameData.ItemKind.None
                value = 0
            Case GameData.ItemKind.Healthcare
                value = Game.Populace.Total() * 4
            Case GameData.ItemKind.Patrol
                value = Game.CityMap.CountBuildingsOfKind(GameData.BuildingKind.Housing, True) * 10
            Case GameData.ItemKind.TourismBoard
                value = Game.CityMap.CountByCategory(GameData.BuildingCategory.Tourism) * 10
            Case GameData.ItemKind.TradeTax
                value = 100
            Case GameData.ItemKind.Guards
                value = Game.CityMap.CountActiveCards() * 15
            Case GameData.ItemKind.CraftGuild
                value = Game.CityMap.CountOccupiedFacilities() * 5
            Case GameData.ItemKind.NobleSupport
                value = Game.CityMap.CountZonedDistricts(GameData.ZoningRule.Noble) * 500
            Case GameData.ItemKind.Reclamation
                value = Game.Land.ImprovementCount() * 2
            Case GameData.ItemKind.CasinoBan
                value = Game.Populace.Total() * 2
            Case GameData.ItemKind.CommerceSupport
                value = Game.CityMap.CountByCategory(GameData.BuildingCategory.Commercial) * 10
            Case GameData.ItemKind.IndustrySupport
                value = Game.CityMap.CountByCategory(GameData.BuildingCategory.Industrial) * 10
            Case GameData.ItemKind.FarmSupport
                value = Game.Land.ImprovementCount() * 2
            Case GameData.ItemKind.Foraging
                value = Game.Land.DiscoveryCostLow()
            Case GameData.ItemKind.Drill
                value = Game.Populace.Total() * 1
            Case GameData.ItemKind.MonsterHunt
                value = Game.Land.DiscoveryCostHigh()
            Case GameData.ItemKind.Festival
                value = Game.CityMap.CountActiveCards() * 25
            Case GameData.ItemKind.Carrier
                value = Game.CityMap.CountRenovatedFacilities() * 30
            Case GameData.ItemKind.PestControl
                value = (Game.Land.CountFields(GameData.LandKind.Farm) + Game.Land.CountFields(GameData.LandKind.Ranch) + Game.Land.CountFields(GameData.LandKind.Orchard)) * 4
            Case GameData.ItemKind.MineSafety
                value = Game.Land.CountFields(GameData.LandKind.Mine) * 4
            Case GameData.ItemKind.Walls
                value = Game.CityMap.CountActiveCards() * 20
        End Select
        Return value
    End Function
    Public Function GetProjectText(ByVal kind As GameData.ItemKind) As String
        Dim str As String = ""
        Select Case kind
            Case GameData.ItemKind.None
                str = "費用　なし　全職種支持-3　観光+2"
            Case GameData.ItemKind.Healthcare
                str = "費用　住民*4　全職種支持+病院Lv*2"
            Case GameData.ItemKind.Patrol
                str = "費用　一般住宅地*10　犯罪発生率低下"
            Case GameData.ItemKind.TourismBoard
                str = "費用　観光施設*10　観光施設に経験値+1"
            Case GameData.ItemKind.TradeTax
                str = "費用　100(固定)　商人支持+3　観光+1"
            Case GameData.ItemKind.Guards
                str = "費用　地区*15　犯罪発生率低下　商人支持-5"
            Case GameData.ItemKind.CraftGuild
                str = "費用　建物*5　職人支持+4"
            Case GameData.ItemKind.NobleSupport
                str = "費用　貴族特区*500　貴族支持+10"
            Case GameData.ItemKind.Reclamation
                str = "費用　改善*2　資源を得ることがある"
            Case GameData.ItemKind.CasinoBan
                str = "費用　住民*2　犯罪発生率低下　カジノ設置禁止"
            Case GameData.ItemKind.CommerceSupport
                str = "費用　商業施設*10　商人支持+8　商業施設に経験値+1"
            Case GameData.ItemKind.IndustrySupport
                str = "費用　工業施設*10　職人支持+8　工業施設に経験値+1"
            Case GameData.ItemKind.FarmSupport
                str = "費用　改善*2　農民支持+8"
            Case GameData.ItemKind.Foraging
                str = "費用　発見エリアの難易度*5　食料を得ることがある"
            Case GameData.ItemKind.Drill
                str = "費用　住民*1　全職種支持-6 陣形編成時、戦闘アップ"
            Case GameData.ItemKind.MonsterHunt
                str = "費用　発見エリアの難易度*10　探索時モンスター出現率低下"
            Case GameData.ItemKind.Festival
                str = "費用　地区*25　観光+2"
            Case GameData.ItemKind.Carrier
                str = "費用　建設、改修数*30　都市の建設、改修が早くなる"
            Case GameData.ItemKind.PestControl
                str = "費用　農場、牧場、果樹園*4　農場で虫の被害発生率低減　農民支持+4"
            Case GameData.ItemKind.MineSafety
                str = "費用　鉱山*4　鉱山の事故発生率低減　農民支持+4"
            Case GameData.ItemKind.Walls
                str = "費用　地区*20　犯罪発生率低下　商人、農民支持-6"
        End Select
        Return str
    End Function

    Public Function IsProjectAvailable(ByVal kind As GameData.ItemKind) As Boolean
        Dim available As Boolean = True
        Select Case kind
            Case GameData.ItemKind.NobleSupport
                If Game.CityMap.CountZonedDistricts(GameData.ZoningRule.Noble) = 0 Then available = False
            Case GameData.ItemKind.CasinoBan
                If Game.CityMap.CountBuildingsOfKind(GameData.BuildingKind.Casino, True) > 0 Then available = False
            Case GameData.ItemKind.Festival
                If Game.CityMap.CountActiveCards() = 1 Then available = False
            Case GameData.ItemKind.Healthcare
                If Game.CityMap.GetMaxLevel(GameData.BuildingKind.Hospital) < 1 Then available = False
            Case GameData.ItemKind.Carrier
            Case GameData.ItemKind.PestControl
            Case GameData.ItemKind.MineSafety
        End Select
        Return available
    End Function
    Public Function HasProject(ByVal kind As GameData.ItemKind) As Boolean


        Dim found As Boolean = False
        For Each c As ProjectEntry In a_projects
            If c.Kind = CInt(kind) AndAlso c.Kind > 0 Then ' 0 is an empty slot
                found = True
                Exit For
            End If
        Next
        Return found

    End Function

    Public Sub ClearProjects()
        a_projects.Clear()
    End Sub

    Public Sub AddProject(ByVal slot As Integer, ByVal kind As Integer)
        Dim p As New ProjectEntry("僕は王国行政官")
        p.Slot = slot
        p.Kind = kind
        a_projects.Add(p, "ID" + CStr(p.Slot))
    End Sub

    Public Function GetProjectInSlot(ByVal slot As Integer) As Integer
        Dim value As Integer = 0
        For Each c As ProjectEntry In a_projects
            If c.Slot = slot Then
                value = c.Kind
                Exit For
            End If
        Next
        Return value
    End Function

    Public Function ProjectUpkeepTotal() As Integer
        Dim value As Integer = 0
        For Each c As ProjectEntry In a_projects
            If c.Kind > 0 Then
                value = value + GetProjectCost(CType(c.Kind, GameData.ItemKind))
            End If
        Next
        Return value
    End Function

    Public Function GetProjectOptions(ByVal used() As Integer) As ArrayList
        Dim rows As New ArrayList
        For i = 1 To Game.ItemNames.MaxProject()
            If IsProjectAvailable(CType(i, GameData.ItemKind)) Then
                Dim notused As Boolean = True
                For j = 0 To used.Count() - 1
                    If i = used(j) Then
                        notused = False
                        Exit For
                    End If
                Next
                If notused Then
                    Dim item As New ListItem(10, False)
                    item.Cell = "0"
                    item.Cell = Game.ItemNames.ProjectName(CType(i, GameData.ItemKind))
                    item.Cell = GetProjectText(CType(i, GameData.ItemKind))
                    item.Cell = CStr(GetProjectCost(CType(i, GameData.ItemKind)))
                    item.Cell = CStr(i)
                    rows.Add(item)
                End If
            End If
        Next
        Return rows
    End Function

    Public Sub SetCityLevel(ByVal index As Integer, ByVal level As Integer)
        For Each c As CityEntry In a_cities
            If c.Id = index Then
                c.ApplyLevel(level)
                c.RecordLevel(level)
                Return
            End If
        Next
    End Sub

    Public Function GetCityIncome(ByVal index As Integer) As Integer
        Dim value As Integer = 0
        For Each c As CityEntry In a_cities
            If c.Id = index Then
                value = c.Income
                Exit For
            End If
        Next
        Return value
    End Function

    Public Function GetCityCapacity(ByVal index As Integer) As Integer
        Dim value As Integer = 0
        For Each c As CityEntry In a_cities
            If c.Id = index Then
                value = c.Capacity
                Exit For
            End If
        Next
        Return value
    End Function

    Public Sub SetCityCount(ByVal index As Integer, ByVal count As Integer)
        For Each c As CityEntry In a_cities
            If c.Id = index Then
                c.ApplyCount(count)
                c.RecordCount(count)
                Return
            End If
        Next
    End Sub

    Public Function GetCityDefense(ByVal index As Integer) As Integer
        Dim value As Integer = 0
        For Each c As CityEntry In a_cities
            If c.Id = index Then
                value = c.Defense
                Exit For
            End If
        Next
        Return value
    End Function

    Public Function GetCityWealth(ByVal index As Integer) As Integer
        Dim value As Integer = 0
        For Each c As CityEntry In a_cities
            If c.Id = index Then
                value = c.Wealth
                Exit For
            End If
        Next
        Return value
    End Function

    Public Function GetUpgradeCost(ByVal index As Integer) As Integer
        Dim value As Integer = 0
        Dim city As CityData = Game.World.GetCity(index)
        Dim kind As GameData.CustomerType = CType(city.Kind, GameData.CustomerType)
        Dim ryoui As Double = 1 + (city.Rank - 1) / 10
        Select Case kind
            Case GameData.CustomerType.Wealthy
                ryoui += 0.6
            Case GameData.CustomerType.Middle
                ryoui += 0.3
            Case GameData.CustomerType.Poor
        End Select
        Dim sitei As Integer = CInt(city.Size * 16 * ryoui)
        Dim n As Integer = 500
        value = (1 + sitei \ n) * n
        Return value

    End Function
    Public Sub TryUpgradeCity(ByVal index As Integer)
        Dim price As Integer = GetUpgradeCost(index)

        If Money >= price Then
            SpendMoney(price)
            For Each c As CityEntry In a_cities
                If c.Id = index Then
                    c.Acted = True
                    Return
                End If
            Next
        End If
    End Sub

    Public Function GetCityInfoList() As ArrayList
        Dim rows As New ArrayList
        For Each c As CityEntry In a_cities
            If Not c.Acted Then
                Dim item As New ListItem(20, False)
                Dim data As CityData = Game.World.GetCity(c.Id)
                item.Cell = "0"
                item.Cell = data.Name
                item.Cell = CStr(data.Size)
                item.Cell = CStr(GetUpgradeCost(data.Id))
                item.Cell = CStr(data.Level)
                item.Cell = CStr(GetGrowthFactor(data.Rank))
                item.Cell = CStr(GetCitySize(data.Id))
                If data.Rank = 1 Then
                    item.Cell = "なし"
                Else
                    item.Cell = Game.ItemNames.RankName(CType(data.Rank, GameData.CityRank))
                End If
                item.Cell = Game.ItemNames.TypeName(CType(data.Kind, GameData.CustomerType))
                item.Cell = CStr(data.NobleRate) + "%"
                item.Cell = CStr(data.MerchantRate) + "%"
                item.Cell = CStr(data.ArtisanRate) + "%"
                item.Cell = CStr(data.FarmerRate) + "%"
                item.Cell = CStr(Game.TradeRoutes.GetVolume(data.Id, GameData.RouteSide.Inbound))
                item.Cell = CStr(Game.TradeRoutes.GetVolume(data.Id, GameData.RouteSide.Outbound))
                item.Cell = CStr(GetCityIncome(data.Id))
                item.Cell = CStr(GetCityCapacity(data.Id))
                item.Cell = CStr(GetCityDefense(data.Id))
                item.Cell = CStr(GetCityWealth(data.Id))
                item.Cell = CStr(data.Id)
                rows.Add(item)
            End If
        Next
        Return rows
    End Function

    Public Function GetCityName(ByVal index As Integer) As String
        Dim value As String = ""
        Dim cities As Collection = Game.World.GetCities()
        For Each c As CityData In cities
            If c.Id = index Then
                value = c.Name
                Exit For
            End If
        Next
        Return value
    End Function

    Public Function GetGrowthFactor(ByVal rank As Integer) As Double
        Return 1 + (rank - 1) ^ 2 / 10
    End Function

    Public Function GetCityRows(Optional ByVal selectedId As Integer = 0, Optional ByVal maxLevel As Integer = 0, Optional ByVal maxRank As Integer = 0) As ArrayList
        Dim rows As New ArrayList
        Dim cities As Collection = Game.World.GetCities()
        For Each data As CityData In cities
            Dim item As New ListItem(20, False)
            If data.Id = selectedId Then
                item.Cell = "1"
            Else
                item.Cell = "0"
            End If
            item.Cell = data.Name
            item.Cell = CStr(data.Size)
            If maxLevel > 0 AndAlso data.Level > maxLevel Then
                item.CellColor = "ff0000"
            End If
            item.Cell = CStr(data.Level)
            item.Cell = CStr(GetGrowthFactor(data.Rank))
            item.Cell = CStr(GetCitySize(data.Id))
            If maxRank > 0 AndAlso data.Rank > maxRank Then
                item.CellColor = "ff0000"
            End If
            If data.Rank = 1 Then
                item.Cell = "なし"
            Else
                item.Cell = Game.ItemNames.RankName(CType(data.Rank, GameData.CityRank)) + "(" + CStr(data.Rank) + ")"
            End If
            item.Cell = Game.ItemNames.TypeName(CType(data.Kind, GameData.CustomerType))
            item.Cell = CStr(data.NobleRate) + "%"
            item.Cell = CStr(data.MerchantRate) + "%"
            item.Cell = CStr(data.ArtisanRate) + "%"
            item.Cell = CStr(data.FarmerRate) + "%"
            item.Cell = CStr(Game.TradeRoutes.GetVolume(data.Id, GameData.RouteSide.Inbound))
            item.Cell = CStr(Game.TradeRoutes.GetVolume(data.Id, GameData.RouteSide.Outbound))
            item.Cell = CStr(GetCityIncome(data.Id))
            item.Cell = CStr(GetCityCapacity(data.Id))
            item.Cell = CStr(GetCityDefense(data.Id))
            item.Cell = CStr(GetCityWealth(data.Id))
            item.Cell = CStr(data.Id)
            rows.Add(item)
        Next
        Return rows
    End Function

    Public Function GetAllCityInfo() As ArrayList
        Dim rows As New ArrayList
        Dim cities As Collection = Game.World.GetCities()
        For Each data As CityData In cities
            Dim item As New ListItem(20, False)
            item.Cell = data.Name
            item.Cell = CStr(data.Size)
            item.Cell = CStr(data.Level)
            item.Cell = CStr(GetGrowthFactor(data.Rank))
            item.Cell = CStr(GetCitySize(data.Id))
            If data.Rank = 1 Then
                item.Cell = "なし"
            Else
                item.Cell = Game.ItemNames.RankName(CType(data.Rank, GameData.CityRank)) + "(" + CStr(data.Rank) + ")"
            End If
            item.Cell = Game.ItemNames.TypeName(CType(data.Kind, GameData.CustomerType))
            item.Cell = CStr(data.NobleRate) + "%"
            item.Cell = CStr(data.MerchantRate) + "%"
            item.Cell = CStr(data.ArtisanRate) + "%"
            item.Cell = CStr(data.FarmerRate) + "%"
            item.Cell = CStr(Game.TradeRoutes.GetVolume(data.Id, GameData.RouteSide.Inbound))
            item.Cell = CStr(Game.TradeRoutes.GetVolume(data.Id, GameData.RouteSide.Outbound))
            item.Cell = CStr(GetCityIncome(data.Id))
            item.Cell = CStr(GetCityCapacity(data.Id))
            item.Cell = CStr(GetCityDefense(data.Id))
            item.Cell = CStr(GetCityWealth(data.Id))
            item.Cell = CStr(data.Id)
            rows.Add(item)
        Next
        Return rows
    End Function

    Public Function GetCitySize(ByVal index As Integer) As Integer
        Dim value As Integer = 0
        For Each c As CityEntry In a_cities
            If c.Id = index Then
                value = c.Size
                Exit For
            End If
        Next
        Return value
    End Function

    Public Function GetTotalCitySize() As Integer
        Dim value As Integer = 0
        For Each c As CityEntry In a_cities
            value = value + c.Size
        Next
        Return value
    End Function

    Public Sub GrowCity(ByVal index As Integer, Optional ByVal amount As Integer = 1)
        For Each c As CityEntry In a_cities
            If c.Id = index Then
                c.Grow(amount)
                If c.Size > 999 Then
                    c.Size = 999
                End If
                Exit For
            End If
        Next
    End Sub

    Public Sub ShrinkCity(ByVal index As Integer, Optional ByVal amount As Integer = 1)
        For Each c As CityEntry In a_cities
            If c.Id = index Then
                c.Shrink(amount)
                If c.Size < 0 Then
                    c.Size = 0
                End If
                Exit For
            End If
        Next
    End Sub

    Public Function RollResourceKind(ByVal index As Integer) As GameData.CitySide
        Dim res As GameData.CitySide
        Dim data As CityData = Game.World.GetCity(index)
        Dim roll As Integer = Dice.Roll(1, 100)
        If data.NobleRate >= roll Then
            res = GameData.CitySide.Noble
        ElseIf data.NobleRate + data.ArtisanRate >= roll Then
            res = GameData.CitySide.Artisan
        ElseIf data.ArtisanRate + data.NobleRate + data.MerchantRate >= roll Then
            res = GameData.CitySide.Merchant
        Else
            res = GameData.CitySide.Farmer
        End If
        Return res
    End Function

    Public Function RollCityType(ByVal index As Integer) As GameData.CustomerType
        Dim data As CityData = Game.World.GetCity(index)
        Dim res As GameData.CustomerType
        Dim roll As Integer = Dice.Roll(1, 100)
        Dim kind As GameData.CustomerType = CType(data.Kind, GameData.CustomerType)
        res = GameData.CustomerType.Poor
        Select Case kind
            Case GameData.CustomerType.Wealthy
                If roll <= 50 Then
                    res = GameData.CustomerType.Wealthy
                ElseIf roll <= 75 Then
                    res = GameData.CustomerType.Middle
                Else
                    res = GameData.CustomerType.Poor
                End If
            Case GameData.CustomerType.Poor
                If roll <= 70 Then
                    res = GameData.CustomerType.Poor
                ElseIf roll <= 90 Then
                    res = GameData.CustomerType.Middle
                Else
                    res = GameData.CustomerType.Wealthy
                End If
            Case GameData.CustomerType.Middle
                If roll <= 70 Then
                    res = GameData.CustomerType.Middle
                ElseIf roll >= 80 Then
                    res = GameData.CustomerType.Wealthy
                Else
                    res = GameData.CustomerType.Poor
                End If
        End Select
        Return res
    End Function

End Class
