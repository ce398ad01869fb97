Partial Public Class GameState


    Public Sub StartTimer()
        lap = Now
    End Sub

    Public Function FormatTurnLabel(ByVal turnText As String) As String
        Dim label As String = ""
        Dim turnNumber As Integer = CInt(turnText)
        label = CStr((turnNumber \ 48) + 1) + "年目"
        Select Case (turnNumber \ 12) Mod 4 + 1
            Case 1
                label = label & "春"
            Case 2
                label = label & "夏"
            Case 3
                label = label & "秋"
            Case 4
                label = label & "冬"
        End Select

        label = label + CStr((turnNumber Mod 12) + 1)
        label = label + "turn"
        Return label
    End Function

    Public Function BuildReport() As String
        Dim str As String = Join(New String() {CStr(Turn), CStr(Game.Populace.Total()), CStr(Game.Populace.ClassCount(GameData.CitySide.Noble)), CStr(Game.Populace.ClassCount(GameData.CitySide.Merchant)), CStr(Game.Populace.ClassCount(GameData.CitySide.Artisan)), CStr(Game.Populace.ClassCount(GameData.CitySide.Farmer)), _
                                               CStr(Money), CStr(Game.CityMap.CountActiveCards()), CStr(Food), CStr(Materials), a_tracker.AddSeconds(DateDiff(DateInterval.Second, lap, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)), Now.ToString("yyyy/MM/dd HH:mm:ss"), SessionInfo.Describe(False, False), "ieok"}, "\")
        lap = Now
        Return str
    End Function

    Public ReadOnly Property CurrentYear As Integer
        Get
            Return Turn \ (Game.World.TurnsPerSeason() * Game.World.SeasonsPerYear()) + 1
        End Get
    End Property

    Public ReadOnly Property CurrentSeason As Integer
        Get
            Return (Turn \ Game.World.TurnsPerSeason()) Mod Game.World.SeasonsPerYear() + 1
        End Get
    End Property

    Public ReadOnly Property CurrentMonth As Integer
        Get
            Return Turn Mod Game.World.TurnsPerSeason() + 1
        End Get
    End Property

    Public Sub StartGame(ByVal epoque As Integer)
        ClearDataForSaveSub()
        lap = Now

        a_money.Plus(5000)
        a_seed.SetValue(epoque)
        a_prestige.Plus(1)
        AddUnits(1)
        AddFood(50)

        Dim cities As Collection = Game.World.GetCities()
        For Each p As CityData In cities
            Dim p1 As New CityEntry("僕は王国行政官")
            p1.Id = p.Id
            a_cities.Add(p1, "ID" + CStr(p1.Id))
        Next
        AddStat(GameData.StatKind.TurnBest, 0)
        AddStat(GameData.StatKind.SeasonBest, 0)
        AddStat(GameData.StatKind.Total, 0)
        Dim seasonIndex As Integer = 0
        Do While seasonIndex <= 12
            AddStat(GameData.StatKind.Season, seasonIndex)
            seasonIndex = seasonIndex + 1
        Loop
        Dim mnthe As Integer = 0
        Do While mnthe <= 12
            AddStat(GameData.StatKind.Turn, mnthe)
            mnthe = mnthe + 1
        Loop
        Dim mnthf As Integer = 0
        Do While mnthf <= 12
            AddStat(GameData.StatKind.Year, mnthf)
            mnthf = mnthf + 1
        Loop
    End Sub


    Private Sub AddStat(ByVal index As GameData.StatKind, ByVal subindex As Integer)
        Dim entry As New StatEntry("僕は王国行政官")
        entry.Id = a_stats.Count + 1
        entry.Kind = CInt(index)
        entry.Index = subindex
        a_stats.Add(entry, "ID" + CStr(entry.Id))
    End Sub

    Public Function CanHireWorker() As Boolean
        Dim res As Boolean = False
        If Workers < Prestige Then
            res = True
        End If
        Return res
    End Function

    Public Sub RecordStat(ByVal stat As GameData.StatType, ByVal value As Integer)
        For Each c As StatEntry In a_stats
            Dim kind As GameData.StatKind = CType(c.Kind, GameData.StatKind)
            If kind = GameData.StatKind.Total Then
                c.Record(CInt(stat), value)
            ElseIf kind = GameData.StatKind.Turn AndAlso c.Index = 0 Then
                c.Record(CInt(stat), value)
            ElseIf kind = GameData.StatKind.Season AndAlso c.Index = 0 Then
                c.Record(CInt(stat), value)
            ElseIf kind = GameData.StatKind.Year AndAlso c.Index = 0 Then
                c.Record(CInt(stat), value)
            End If
        Next
    End Sub

    Private Sub ShiftTurnStats()
        For e = 11 To 0 Step -1
            Dim g(30) As Integer
            For Each c As StatEntry In a_stats
                If c.Kind = GameData.StatKind.Turn AndAlso c.Index = e Then
                    For i = 0 To Game.ItemNames.MaxStat()
                        g(i) = c(i)
                        If e = 0 Then
                            c(i) = 0
                        End If
                    Next
                    Exit For
                End If
            Next
            For Each c As StatEntry In a_stats
                If c.Kind = GameData.StatKind.Turn AndAlso c.Index = e + 1 Then
                    For i = 0 To Game.ItemNames.MaxStat()
                        c(i) = g(i)
                    Next
                    Exit For
                End If
            Next
        Next
    End Sub

    Private Sub ShiftSeasonStats()
        For e = 11 To 0 Step -1
            Dim g(30) As Integer
            For Each c As StatEntry In a_stats
                If c.Kind = GameData.StatKind.Season AndAlso c.Index = e Then
                    For i = 0 To Game.ItemNames.MaxStat()
                        g(i) = c(i)
                        If e = 0 Then
                            c(i) = 0
                        End If
                    Next
                    Exit For
                End If
            Next
            For Each c As StatEntry In a_stats
                If c.Kind = GameData.StatKind.Season AndAlso c.Index = e + 1 Then
                    For i = 0 To Game.ItemNames.MaxStat()
                        c(i) = g(i)
                    Next
                    Exit For
                End If
            Next
        Next
    End Sub

    Private Sub ShiftYearStats()
        For e = 11 To 0 Step -1
            Dim g(30) As Integer
            For Each c As StatEntry In a_stats
                If c.Kind = GameData.StatKind.Year AndAlso c.Index = e Then
                    For i = 0 To Game.ItemNames.MaxStat()
                        g(i) = c(i)
                        If e = 0 Then
                            c(i) = 0
                        End If
                    Next
                    Exit For
                End If
            Next
            For Each c As StatEntry In a_stats
                If c.Kind = GameData.StatKind.Year AndAlso c.Index = e + 1 Then
                    For i = 0 To Game.ItemNames.MaxStat()
                        c(i) = g(i)
                    Next
                    Exit For
                End If
            Next
        Next
    End Sub

    Public Function GetStat(ByVal kind As GameData.StatKind, Optional ByVal index As Integer = 0) As StatEntry
        Dim res As New StatEntry("僕は王国行政官")
        For Each c As StatEntry In a_stats
            With c
                If .Kind = CInt(kind) AndAlso .Index = index Then
                    res = c
                    Exit For
                End If
            End With
        Next
        Return res
    End Function

    Public Function BuildEvents() As Collection
        Dim res As New Collection
        Dim cities As Collection = Game.World.GetCities()
        Dim bonus As Integer = 1
        For Each c As CityData In cities
            With c
                Dim eventcount As Integer = .Size \ 100
                Dim rate As Integer = 4
                rate = CInt(rate + Math.Ceiling(Math.Sqrt(CDbl(GetCitySize(.Id)))) * 2)
                Select Case CType(c.Kind, GameData.CustomerType)
                    Case GameData.CustomerType.Wealthy
                        rate = rate - 12
                    Case GameData.CustomerType.Poor
                        rate = rate - 0
                    Case GameData.CustomerType.Middle
                        rate = rate - 5
                End Select
                If Hunger > 0 Then
                    rate = 0
                End If
                If .Level > 1 AndAlso GetCitySize(.Id) < .Level * 4 Then
                    eventcount = eventcount - (.Level - 1)
                ElseIf .Level > 1 AndAlso GetCitySize(.Id) >= .Level * 4 Then
                    bonus = bonus + 1
                End If
                If rate > 0 AndAlso eventcount > 0 Then
                    For i = 1 To eventcount
                        If rate >= Dice.Roll(1, 100) Then
                            Dim inc As New Incident("僕は王国行政官")
                            inc.Kind = CInt(RollResourceKind(.Id))
                            res.Add(inc)
                            rate = rate - Dice.Roll(2, 9)
                            If rate < 1 Then
                                Exit For
                            End If
                        End If
                    Next
                End If
            End With
        Next

        If HasProject(GameData.ItemKind.FarmSupport) Then
            Dim chance As Integer = 10 + bonus * 3
            For i = 1 To bonus
                If chance >= Dice.Roll(1, 100) Then
                    Dim inc As New Incident("僕は王国行政官")
                    inc.Kind = GameData.CitySide.Farmer
                    res.Add(inc)
                    chance = chance - Dice.Roll(0, 5)
                    If chance < 1 Then
                        Exit For
                    End If
                End If
            Next
        End If
        If HasProject(GameData.ItemKind.IndustrySupport) Then
            Dim chance As Integer = 8 + bonus * 3
            For i = 1 To bonus
                If chance >= Dice.Roll(1, 100) Then
                    Dim inc As New Incident("僕は王国行政官")
                    inc.Kind = GameData.CitySide.Artisan
                    res.Add(inc)
                    chance = chance - Dice.Roll(1, 7)
                    If chance < 1 Then
                        Exit For
                    End If
                End If
            Next
        End If
        If HasProject(GameData.ItemKind.CommerceSupport) Then
            Dim chance As Integer = 6 + bonus * 3
            For i = 1 To bonus
                If chance >= Dice.Roll(1, 100) Then
                    Dim inc As New Incident("僕は王国行政官")
                    inc.Kind = GameData.CitySide.Merchant
                    res.Add(inc)
                    chance = chance - Dice.Roll(2, 9)
                    If chance < 1 Then
                        Exit For
                    End If
                End If
            Next
        End If
        If HasProject(GameData.ItemKind.NobleSupport) Then
            Dim chance As Integer = 4 + bonus * 3
            For i = 1 To bonus
                If chance >= Dice.Roll(1, 100) Then
                    Dim inc As New Incident("僕は王国行政官")
                    inc.Kind = GameData.CitySide.Noble
                    res.Add(inc)
                    chance = chance - Dice.Roll(3, 11)
                    If chance < 1 Then
                        Exit For
                    End If
                End If
            Next
        End If

        For k = Game.ItemNames.FirstSide() To Game.ItemNames.LastSide()
            If Game.Populace.ClassLevel(CType(k, GameData.CitySide)) > 0 Then
                Dim side As GameData.CitySide = CType(k, GameData.CitySide)
                For Each w As CityEntry In a_cities
                    If GetCitySize(w.Id) > 0 Then
                        Dim data As CityData = Game.World.GetCity(w.Id)
                        Dim chance As Integer = 10 + Dice.Roll(1, 20)
                        Select Case side
                            Case GameData.CitySide.Noble
                                chance = chance + data.NobleRate
                            Case GameData.CitySide.Artisan
                                chance = chance + data.ArtisanRate
                            Case GameData.CitySide.Farmer
                                chance = chance + data.FarmerRate
                            Case GameData.CitySide.Merchant
                                chance = chance + data.MerchantRate
                        End Select
                        Select Case CType(data.Kind, GameData.CustomerType)
                            Case GameData.CustomerType.Wealthy
                                chance = chance - 30
                            Case GameData.CustomerType.Middle
                                chance = chance - 10
                        End Select
                        If chance > 0 AndAlso chance >= Dice.Roll(1, 100) Then
                            Dim inc As New Incident("僕は王国行政官")
                            inc.Kind = side
                            res.Add(inc)
                        End If
                    End If
                Next
            End If
        Next
        Return res
    End Function

    Public Sub ResetLimits()
        For Each c As CounterSlot In a_counters
            Select Case CType(c.Kind, GameData.OptionKind)
                Case GameData.OptionKind.FoodAid, GameData.OptionKind.MoneyAid, GameData.OptionKind.MaterialAid
                    c.Count = 0
            End Select
        Next
    End Sub

End Class
