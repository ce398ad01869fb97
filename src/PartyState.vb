''' <summary>
''' Keeps the party's state in keyed collections: units and the items they own, one level record per
''' unit definition, allies tied to catalog sites, treasures, landmarks, trials and perks, plus two
''' resource counters and twenty stat counters. Serialize flattens all of it into one "/"-separated
''' string of thirty fields. Deserialize calls Reset first and then rebuilds each collection from
''' that string, so a load replaces the state. ImportAllies seeds a fresh party from Game.Catalog.
''' AddUnit and CreateItem build units and their items. ProcessTurnEnd and RestoreUnits run the turn
''' cycle, reading Game.Catalog, Game.AreaMap, Game.CityMap and Game.Ledger and writing back to the
''' ledger and the area map.
''' </summary>
Public Class PartyState
    ''' <summary>
    ''' Units are keyed "ID" &amp; Id. FindUnit, FindFreeUnitId, ChooseFormation and the counting
    ''' methods scan them in insertion order. ProcessTurnEnd removes them by 1-based position.
    ''' </summary>
    Private units As New Collection
    ''' <summary>
    ''' Holds one record per unit definition, keyed "ID" &amp; UnitDefId. Every unit of that
    ''' definition shares the record's level and experience, and EnsureLevelRecord keeps the key
    ''' unique.
    ''' </summary>
    Private levelRecords As New Collection
    ''' <summary>
    ''' Allies are keyed "ID" &amp; SiteId, one per catalog site after ImportAllies. Most ally
    ''' methods find an ally by scanning for SiteId rather than by key lookup.
    ''' </summary>
    Private allies As New Collection
    ''' <summary>
    ''' Items are keyed "ID" &amp; item Id and point at their unit through OwnerId.
    ''' RemoveItemsOwnedBy drops them together with the unit, so no item outlives its owner's id.
    ''' </summary>
    Private items As New Collection

    ''' <summary>
    ''' These counters sit behind the Rations and Supplies properties and take serialized fields 4
    ''' and 5. Reset sets both to 2.
    ''' </summary>
    Private rationsCounter As Counter
    Private suppliesCounter As Counter

    ''' <summary>
    ''' Treasures are keyed by TreasureId, landmarks by ComboId and trials by MonsterId. Perks are
    ''' keyed "ID" plus the perk value, the key that IncrementPerk and GetPerkCount build for their
    ''' lookups.
    ''' </summary>
    Private treasures As New Collection
    Private landmarks As New Collection
    Private trials As New Collection
    Private perks As New Collection

    ''' <summary>
    ''' Twenty counters, indexes 0 to 19, reached through the default property with a StatKind value
    ''' as the index. Stat n is stored in serialized field 10 + n.
    ''' </summary>
    Private stats(19) As Counter

    Private turnCounter As Integer
    ''' <summary>
    ''' Holds a unit Id, not a formation number, because ChooseFormation stores the chosen unit's Id
    ''' here. A value of 0 makes the next ChooseFormation start from the first ready unit.
    ''' </summary>
    Private _currentFormationId As Integer

    ''' <summary>
    ''' Reads and writes go straight to rationsCounter, so the value saved in field 4 and this
    ''' property always agree.
    ''' </summary>
    Public Property Rations As Integer
        Get
            Return rationsCounter.GetValue
        End Get
        Set(value As Integer)
            rationsCounter.SetValue(value)
        End Set
    End Property
    Public Property Supplies As Integer
        Get
            Return suppliesCounter.GetValue
        End Get
        Set(value As Integer)
            suppliesCounter.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Indexes of 20 or above read 0 and ignore writes. GetStat reads through this property as
    ''' Me(kind), so a StatKind value of 20 or more always reads 0.
    ''' </summary>
    Default Public Property StatValue(index As Integer) As Integer
        Get
            Dim result As Integer = 0
            If index < 20 Then
                result = stats(index).GetValue
            End If
            Return result
        End Get
        Set(value As Integer)
            If index < 20 Then
                stats(index).SetValue(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Adds amount through the counter's Plus. SetStat forwards here, which is why SetStat
    ''' accumulates instead of assigning. Indexes of 20 or above are ignored.
    ''' </summary>
    Public Sub IncreaseStat(index As Integer, amount As Integer)
        If index < 20 Then
            stats(index).Plus(amount)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors IncreaseStat through Minus, with the same index limit.
    ''' </summary>
    Public Sub DecreaseStat(index As Integer, amount As Integer)
        If index < 20 Then
            stats(index).Minus(amount)
        End If
    End Sub


    ''' <summary>
    ''' Every counter is created here because the properties, Reset, Serialize and Deserialize all
    ''' call methods on the counters without first checking them for Nothing.
    ''' </summary>
    Public Sub New()
        rationsCounter = New Counter("僕は王国行政官", 0, "")
        suppliesCounter = New Counter("僕は王国行政官", 0, "")

        stats(0) = New Counter("僕は王国行政官", 0, "")
        stats(1) = New Counter("僕は王国行政官", 0, "")
        stats(2) = New Counter("僕は王国行政官", 0, "")
        stats(3) = New Counter("僕は王国行政官", 0, "")
        stats(4) = New Counter("僕は王国行政官", 0, "")
        stats(5) = New Counter("僕は王国行政官", 0, "")
        stats(6) = New Counter("僕は王国行政官", 0, "")
        stats(7) = New Counter("僕は王国行政官", 0, "")
        stats(8) = New Counter("僕は王国行政官", 0, "")
        stats(9) = New Counter("僕は王国行政官", 0, "")
        stats(10) = New Counter("僕は王国行政官", 0, "")
        stats(11) = New Counter("僕は王国行政官", 0, "")
        stats(12) = New Counter("僕は王国行政官", 0, "")
        stats(13) = New Counter("僕は王国行政官", 0, "")
        stats(14) = New Counter("僕は王国行政官", 0, "")
        stats(15) = New Counter("僕は王国行政官", 0, "")
        stats(16) = New Counter("僕は王国行政官", 0, "")
        stats(17) = New Counter("僕は王国行政官", 0, "")
        stats(18) = New Counter("僕は王国行政官", 0, "")
        stats(19) = New Counter("僕は王国行政官", 0, "")
    End Sub

    ''' <summary>
    ''' Clears every collection, sets the counters back to their start values and zeroes all stats.
    ''' It leaves _currentFormationId and turnCounter as they are. Deserialize and ImportAllies both
    ''' begin with this call.
    ''' </summary>
    Private Sub Reset()
        units.Clear()
        levelRecords.Clear()
        allies.Clear()
        items.Clear()

        ' Rations and supplies restart at 2, not 0. A save string too short to hold fields 4 and 5
        ' therefore loads with both at 2.
        rationsCounter.SetValue(2)
        suppliesCounter.SetValue(2)

        treasures.Clear()
        landmarks.Clear()
        trials.Clear()
        perks.Clear()

        ' All twenty stats go back to 0, so stats missing from a short save string load as 0.
        stats(0).SetValue(0)
        stats(1).SetValue(0)
        stats(2).SetValue(0)
        stats(3).SetValue(0)
        stats(4).SetValue(0)
        stats(5).SetValue(0)
        stats(6).SetValue(0)
        stats(7).SetValue(0)
        stats(8).SetValue(0)
        stats(9).SetValue(0)
        stats(10).SetValue(0)
        stats(11).SetValue(0)
        stats(12).SetValue(0)
        stats(13).SetValue(0)
        stats(14).SetValue(0)
        stats(15).SetValue(0)
        stats(16).SetValue(0)
        stats(17).SetValue(0)
        stats(18).SetValue(0)
        stats(19).SetValue(0)
    End Sub
    Public Function Serialize() As String
        ' The thirty fields are laid out as follows. Fields 0 to 3 are unit, level record, ally
        ' and item lists. Fields 4 and 5 are rations and supplies. Fields 6 to 9 are treasure,
        ' landmark, trial and perk lists. Fields 10 to 29 are stats 0 to 19.
        Dim Condition(29) As String

        ' Each list entry ends with ":" and the whole field goes through Dice.CutLast. Deserialize
        ' splits on ":" and then on "/", so the entry strings must not contain either character.
        For Each p As Unit In units
            Condition(0) &= p.ToSaveString & ":"
        Next
        Condition(0) = Dice.CutLast(Condition(0))

        For Each p As LevelRecord In levelRecords
            Condition(1) &= p.ToSaveString & ":"
        Next
        Condition(1) = Dice.CutLast(Condition(1))

        For Each p As Ally In allies
            Condition(2) &= p.ToSaveString & ":"
        Next
        Condition(2) = Dice.CutLast(Condition(2))

        For Each p As Item In items
            Condition(3) &= p.ToSaveString & ":"
        Next
        Condition(3) = Dice.CutLast(Condition(3))

        ' Each Integer becomes its decimal text when assigned into the String array. Deserialize
        ' reads it back with CInt.
        Condition(4) = rationsCounter.GetValue
        Condition(5) = suppliesCounter.GetValue

        For Each p As TreasureState In treasures
            Condition(6) &= p.ToSaveString & ":"
        Next
        Condition(6) = Dice.CutLast(Condition(6))

        For Each p As Landmark In landmarks
            Condition(7) &= p.ToSaveString & ":"
        Next
        Condition(7) = Dice.CutLast(Condition(7))

        For Each p As Trial In trials
            Condition(8) &= p.ToSaveString & ":"
        Next
        Condition(8) = Dice.CutLast(Condition(8))

        For Each p As PerkRecord In perks
            Condition(9) &= p.ToSaveString & ":"
        Next
        Condition(9) = Dice.CutLast(Condition(9))

        ' Stat n goes to field 10 + n. Example: stats(5) lands in field 15. Deserialize reads the
        ' same offsets, so adding a field before index 10 would shift every stat on load.
        Condition(10) = stats(0).GetValue
        Condition(11) = stats(1).GetValue
        Condition(12) = stats(2).GetValue
        Condition(13) = stats(3).GetValue
        Condition(14) = stats(4).GetValue
        Condition(15) = stats(5).GetValue
        Condition(16) = stats(6).GetValue
        Condition(17) = stats(7).GetValue
        Condition(18) = stats(8).GetValue
        Condition(19) = stats(9).GetValue
        Condition(20) = stats(10).GetValue
        Condition(21) = stats(11).GetValue
        Condition(22) = stats(12).GetValue
        Condition(23) = stats(13).GetValue
        Condition(24) = stats(14).GetValue
        Condition(25) = stats(15).GetValue
        Condition(26) = stats(16).GetValue
        Condition(27) = stats(17).GetValue
        Condition(28) = stats(18).GetValue
        Condition(29) = stats(19).GetValue

        ' Fields are joined with "/" in index order. Deserialize relies on position alone, so an
        ' empty list still takes up its own slot between two separators.
        Return Join(Condition, "/")
    End Function

    Public Sub Deserialize(code As String)
        ' The string is split before Reset runs, so a Nothing code throws here while the current
        ' state is still intact.
        Dim parts() As String = code.Split("/")
        ' Clearing first means a load replaces the party rather than merging into it. Any field
        ' that the string does not reach keeps its Reset value.
        Reset()
        Dim i As Integer
        Dim values() As String

        ' Each field is read only when the string has that many parts. Example: a string with six
        ' parts has UBound 5, so it fills lists 0 to 3 and both counters, while treasures,
        ' landmarks, trials, perks and all stats keep their Reset values.
        If UBound(parts) >= 0 Then
            ' An empty field means an empty list. Without this check, Split would return one empty
            ' entry and a Unit would be built from "".
            If parts(0) <> "" Then
                values = parts(0).Split(":")
                For i = 0 To values.Length - 1
                    ' Each entry is rebuilt by its class's constructor and keyed by the resulting
                    ' Id. A repeated Id makes Add throw, which stops the load after Reset with the
                    ' collections only partly filled.
                    Dim d As New Unit("僕は王国行政官", values(i))
                    units.Add(d, "ID" & d.Id)
                Next
            End If
        End If

        If UBound(parts) >= 1 Then
            If parts(1) <> "" Then
                values = parts(1).Split(":")
                For i = 0 To values.Length - 1
                    ' The key "ID" & UnitDefId matches the one EnsureLevelRecord uses, so a later
                    ' EnsureLevelRecord for the same definition finds this record instead of
                    ' adding a second one.
                    Dim d As New LevelRecord("僕は王国行政官", values(i))
                    levelRecords.Add(d, "ID" & d.UnitDefId)
                Next
            End If
        End If

        If UBound(parts) >= 2 Then
            If parts(2) <> "" Then
                values = parts(2).Split(":")
                For i = 0 To values.Length - 1
                    Dim d As New Ally("僕は王国行政官", values(i))
                    ' The key "ID" & SiteId matches ImportAllies, which keeps site ids unique
                    ' within allies.
                    allies.Add(d, "ID" & d.SiteId)
                Next
            End If
        End If

        If UBound(parts) >= 3 Then
            If parts(3) <> "" Then
                values = parts(3).Split(":")
                For i = 0 To values.Length - 1
                    Dim d As New Item("僕は王国行政官", values(i))
                    items.Add(d, "ID" & d.Id)
                Next
            End If
        End If

        If UBound(parts) >= 4 Then
            ' CInt throws on an empty or non-numeric field. A present but empty field therefore
            ' fails the load, whereas a missing field simply keeps the value 2.
            rationsCounter.SetValue(CInt(parts(4)))
        End If

        If UBound(parts) >= 5 Then
            suppliesCounter.SetValue(CInt(parts(5)))
        End If

        If UBound(parts) >= 6 Then
            If parts(6) <> "" Then
                values = parts(6).Split(":")
                For i = 0 To values.Length - 1
                    Dim d As New TreasureState("僕は王国行政官", values(i))
                    ' The key "ID" & TreasureId matches AcquireTreasure, whose scan treats a
                    ' loaded treasure as already held.
                    treasures.Add(d, "ID" & d.TreasureId)
                Next
            End If
        End If

        If UBound(parts) >= 7 Then
            If parts(7) <> "" Then
                values = parts(7).Split(":")
                For i = 0 To values.Length - 1
                    Dim d As New Landmark("僕は王国行政官", values(i))
                    ' The key "ID" & ComboId matches AddLandmark. HasLandmark then stops
                    ' AcquireTreasure from completing this combo a second time.
                    landmarks.Add(d, "ID" & d.ComboId)
                Next
            End If
        End If

        If UBound(parts) >= 8 Then
            If parts(8) <> "" Then
                values = parts(8).Split(":")
                For i = 0 To values.Length - 1
                    Dim d As New Trial("僕は王国行政官", values(i))
                    ' The key "ID" & MonsterId is the key IncrementTrial looks up. A loaded trial
                    ' is therefore incremented in place rather than re-added.
                    trials.Add(d, "ID" & d.MonsterId)
                Next
            End If
        End If

        If UBound(parts) >= 9 Then
            If parts(9) <> "" Then
                values = parts(9).Split(":")
                For i = 0 To values.Length - 1
                    Dim d As New PerkRecord("僕は王国行政官", values(i))
                    perks.Add(d, "ID" & d.Perk)
                Next
            End If
        End If

        ' Field 10 + n goes to stat n, mirroring Serialize. A string that ends before field 29
        ' leaves the remaining stats at 0.
        If UBound(parts) >= 10 Then
            stats(0).SetValue(CInt(parts(10)))
        End If
        If UBound(parts) >= 11 Then
            stats(1).SetValue(CInt(parts(11)))
        End If
        If UBound(parts) >= 12 Then
            stats(2).SetValue(CInt(parts(12)))
        End If
        If UBound(parts) >= 13 Then
            stats(3).SetValue(CInt(parts(13)))
        End If
        If UBound(parts) >= 14 Then
            stats(4).SetValue(CInt(parts(14)))
        End If
        If UBound(parts) >= 15 Then
            stats(5).SetValue(CInt(parts(15)))
        End If
        If UBound(parts) >= 16 Then
            stats(6).SetValue(CInt(parts(16)))
        End If
        If UBound(parts) >= 17 Then
            stats(7).SetValue(CInt(parts(17)))
        End If
        If UBound(parts) >= 18 Then
            stats(8).SetValue(CInt(parts(18)))
        End If
        If UBound(parts) >= 19 Then
            stats(9).SetValue(CInt(parts(19)))
        End If
        If UBound(parts) >= 20 Then
            stats(10).SetValue(CInt(parts(20)))
        End If
        If UBound(parts) >= 21 Then
            stats(11).SetValue(CInt(parts(21)))
        End If
        If UBound(parts) >= 22 Then
            stats(12).SetValue(CInt(parts(22)))
        End If
        If UBound(parts) >= 23 Then
            stats(13).SetValue(CInt(parts(23)))
        End If
        If UBound(parts) >= 24 Then
            stats(14).SetValue(CInt(parts(24)))
        End If
        If UBound(parts) >= 25 Then
            stats(15).SetValue(CInt(parts(25)))
        End If
        If UBound(parts) >= 26 Then
            stats(16).SetValue(CInt(parts(26)))
        End If
        If UBound(parts) >= 27 Then
            stats(17).SetValue(CInt(parts(27)))
        End If
        If UBound(parts) >= 28 Then
            stats(18).SetValue(CInt(parts(28)))
        End If
        If UBound(parts) >= 29 Then
            stats(19).SetValue(CInt(parts(29)))
        End If

    End Sub

    ''' <summary>
    ''' Moves to the next ready unit after _currentFormationId, a ready unit being one with State = 1
    ''' and ActionPoints &gt; 0. It returns that unit's formation and puts its slot into slot. Example: ready
    ''' ids 3, 5, 8 in collection order. Current 5 gives 8, current 8 wraps to 3, and current 0
    ''' gives 3.
    ''' </summary>
    Public Function ChooseFormation(ByRef slot As Integer) As Integer
        ' When no unit is ready, both the return value and slot stay 0, and _currentFormationId is
        ' left unchanged.
        Dim formation As Integer = 0
        Dim readyCount As Integer = 0
        slot = 0

        ' The first pass counts ready units and remembers the first one for the wrap-around. A
        ' firstId of 0 means none has been found yet, which relies on unit ids starting at 1, as
        ' FindFreeUnitId gives.
        Dim firstId As Integer = 0
        For Each p As Unit In units
            If p.State = GameData.UnitState.Ready Then
                If p.ActionPoints > 0 Then
                    readyCount += 1

                    If firstId = 0 Then
                        firstId = p.Id
                    End If
                End If
            End If
        Next

        If readyCount > 0 Then
            ' The second pass sets passedCurrent at the current unit and takes the next ready unit
            ' after it. If the current unit is no longer ready, passedCurrent never turns on.
            ' Example: ready ids 3 and 8 with current 5 no longer ready leaves nextId at 0, and
            ' the wrap-around picks 3.
            Dim passedCurrent As Boolean = False

            Dim nextId As Integer = 0
            For Each p As Unit In units
                If p.State = GameData.UnitState.Ready Then
                    If p.ActionPoints > 0 Then
                        ' With no current unit, the first ready unit wins at once, even before
                        ' passedCurrent matters.
                        If _currentFormationId = 0 Then
                            nextId = p.Id
                            Exit For
                        End If

                        If p.Id = _currentFormationId Then
                            passedCurrent = True
                        Else
                            If passedCurrent Then
                                nextId = p.Id
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next

            ' A current unit that was last among the ready ones, or not found at all, falls back
            ' to the first ready unit.
            If nextId = 0 Then
                If firstId > 0 Then
                    nextId = firstId
                End If
            End If

            If nextId > 0 Then
                Dim formationId As Integer = 0
                Dim slotId As Integer = 0

                ' The area map supplies the formation and slot for the chosen unit id through its
                ' ByRef arguments.
                Game.AreaMap.GetUnitPosition(nextId, formationId, slotId)

                ' The unit id is stored, not the formation, so the next call continues from this
                ' unit in collection order.
                _currentFormationId = nextId

                formation = formationId
                slot = slotId
            End If
        End If

        Return formation
    End Function

    ''' <summary>
    ''' Returns the unit id last chosen or set, not a formation number.
    ''' </summary>
    Public ReadOnly Property CurrentFormationId As Integer
        Get
            Return _currentFormationId
        End Get
    End Property

    ''' <summary>
    ''' Takes a unit id. Passing 0 makes the next ChooseFormation start from the first ready unit.
    ''' </summary>
    Public Sub SetCurrentFormation(ByVal id As Integer)
        _currentFormationId = id
    End Sub

    ''' <summary>
    ''' Considers only ready units (State 1 with ActionPoints above 0). It returns the slot of the
    ''' first one that the area map places in formationId, or 0 when none is found.
    ''' Game.AreaMap.GetUnitPosition is called once for each ready unit until a match is found.
    ''' </summary>
    Public Function GetFormationSlot(ByVal formationId As Integer) As Integer
        Dim result As Integer = 0
        Dim formation As Integer = 0
        Dim slot As Integer = 0

        For Each p As Unit In units
            If p.State = GameData.UnitState.Ready Then
                If p.ActionPoints > 0 Then
                    Game.AreaMap.GetUnitPosition(p.Id, formation, slot)

                    If formationId = formation Then
                        result = slot
                        Exit For
                    End If
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Resets the party and seeds one level record per catalog unit definition and one ally per
    ''' catalog site. Units, items, treasures, landmarks, trials and perks stay empty.
    ''' </summary>
    Public Sub ImportAllies()
        Reset()

        Dim definitions As Collection
        definitions = Game.Catalog.UnitDefinitions

        ' EnsureLevelRecord skips definitions that already have a record, so a definition id
        ' repeated in the catalog does not make Add throw.
        For Each p As UnitDefinition In definitions
            EnsureLevelRecord(p.ikh)
        Next

        Dim sites As Collection
        sites = Game.Catalog.Sites

        For Each p As Site In sites
            Dim newAlly As Ally

            ' Each ally takes its site's ifb as SiteId, ife as Region and ifg as MonsterRate. The
            ' starting rate is the same value RefreshAllies later restores.
            newAlly = New Ally("僕は王国行政官")
            newAlly.SiteId = p.ifb
            newAlly.Region = p.ife
            newAlly.MonsterRate = p.ifg

            ' Two catalog sites with the same ifb would make this Add throw partway through the
            ' import.
            allies.Add(newAlly, "ID" & p.ifb)
        Next

    End Sub

    ''' <summary>
    ''' Turn-end order matters. Upkeep runs first and sets Shortfall. Leaving units are removed next, and
    ''' their items go with them. Healing runs only over the units that stay. Level-ups and perk
    ''' unlocks read totals as they stand after those steps.
    ''' </summary>
    Public Sub ProcessTurnEnd(ByRef messages As Collection)
        ' Clearing _currentFormationId makes the first ChooseFormation of the next turn start from
        ' the first ready unit.
        turnCounter = 0
        _currentFormationId = 0

        Dim returnedCount As Integer = 0

        For Each p As Unit In units
            Dim unitDef As UnitDefinition
            unitDef = Game.Catalog.GetUnitDefinition(p.UnitDefId)

            Dim state As Integer = p.State

            ' Upkeep is ikj + 1 minus the unit's FoodSaving bonus, with a floor of 1. Example: ikj
            ' 2 with FoodSaving2 in one slot gives 3 - 2 = 1. With FoodSaving1 and FoodSaving2
            ' both slotted it would be 0, which is raised to 1.
            Dim consumption As Integer = unitDef.ikj + 1 - CalculatePerkBonus(p.Id, GameData.PerkCategory.FoodSaving)
            If consumption < 1 Then consumption = 1

            If state <> GameData.UnitState.Leaving Then
                ' A unit short of Food adds the shortfall to Shortfall and drops Food to 0. A unit that
                ' can pay clears Shortfall. Example: Food 1 against consumption 3 adds 2 to Shortfall. State 2
                ' always goes through ConsumeFood and clears Shortfall, even when it runs short.
                If p.Food < consumption Then
                    p.Shortfall += consumption - p.Food
                    p.Food = 0
                Else
                    p.ConsumeFood(consumption)
                    p.Shortfall = 0
                End If
            Else
                p.ConsumeFood(consumption)
                p.Shortfall = 0
            End If
        Next

        ' Positions run from Count down to 1, so Remove(index) never shifts a position that is
        ' still to be visited.
        If units.Count > 0 Then
            Dim index As Integer

            For index = units.Count To 1 Step -1
                Dim p As Unit = units(index)

                Dim state As Integer = p.State
                Dim leaving As Boolean = False
                ' A unit in state 2 always leaves. A unit with a Shortfall leaves when the
                ' Shortfall is at least the roll. Example: Shortfall 4 leaves whenever
                ' Dice.Roll(0, 12) comes out at 4 or below.
                If state = GameData.UnitState.Leaving Then
                    leaving = True
                ElseIf p.Shortfall > 0 AndAlso p.Shortfall >= Dice.Roll(0, 12) Then
                    leaving = True
                End If

                If leaving Then
                    ' The unit's Materials is handed to Game.Ledger.AddMaterials and Game.Ledger.AddRenown. Its formation slot
                    ' is then set to 0 and its items are removed before the unit itself. This
                    ' keeps items from pointing at an owner id that FindFreeUnitId may later
                    ' reuse.
                    Game.Ledger.AddMaterials(p.Materials)
                    Game.Ledger.AddRenown(p.Materials)

                    Dim formation As Integer
                    Dim slot As Integer
                    Game.AreaMap.GetUnitPosition(p.Id, formation, slot)
                    Game.AreaMap.PlaceUnit(formation, slot, 0)

                    RemoveItemsOwnedBy(p.Id)

                    units.Remove(index)

                    returnedCount += 1
                End If
            Next
        End If

        ' The report is added even when returnedCount is 0.
        Game.AddReport(messages, "returnunit", returnedCount, returnedCount & "体のユニットが帰還しました", False, 0, "ffffff")

        For Each p As Unit In units
            ' Base heal is ActionPoints * 2. State 3 heals ActionPoints * 6 scaled by 1 + Rest bonus / 10. Example:
            ' ActionPoints 10 with Rest20 (bonus 2) gives Fix(60 * 1.2) = 72. With Rest50 (bonus 5) it
            ' gives 90.
            Dim heal As Integer = p.ActionPoints * 2
            Dim state As Integer = p.State

            ' Only Resting units get the larger heal and the Rest perk rate. Every other state
            ' keeps the base heal.
            If state = GameData.UnitState.Resting Then
                heal = p.ActionPoints * 6

                Dim rate As Double = 1 + CalculatePerkBonus(p.Id, GameData.PerkCategory.Rest) / 10

                heal = Fix(heal * rate)

                ' SetStat adds to the total, so HpRested grows by ActionPoints each turn a unit rests, not
                ' by the amount healed.
                SetStat(GameData.StatKind.HpRested, p.ActionPoints)
            End If

            ' Unpaid upkeep cancels healing for the unit, Resting units included. HpRested has
            ' already been raised by then.
            If p.Shortfall > 0 Then
                heal = 0
            End If

            ' Every item owned by the unit gets the full heal. Hp is then held at or below
            ' MaxHp, the same bound CreateItem sets.
            For Each u As Item In items
                If u.OwnerId = p.Id Then
                    u.Heal(heal)


                    If u.MaxHp < u.Hp Then
                        u.Hp = u.MaxHp
                    End If
                End If
            Next
        Next

        'レベルアップ陣形レベルアップ
        Dim levelUps As Integer = 0

        ' Level records are per definition, so all units of one definition level up together from
        ' the experience they share.
        For Each p As LevelRecord In levelRecords
            Dim unitDef As UnitDefinition = Game.Catalog.GetUnitDefinition(p.UnitDefId)

            ' Gives at most one level per record per turn, and nothing at level 10. The threshold
            ' for the current level is passed to RemoveExperience and 1 to AddLevels. Extra experience past the next
            ' threshold waits for later turns.
            If p.Level < 10 AndAlso p.Experience >= GetExperienceThreshold(p.Level, unitDef.iky) Then
                p.RemoveExperience(GetExperienceThreshold(p.Level, unitDef.iky))
                p.AddLevels(1)

                levelUps += 1

                ' Appending levelUps to the key keeps each level-up line distinct from the others
                ' and from the summary line, which uses the bare "linelvup".
                Game.AddReport(messages, "linelvup" & levelUps, levelUps, unitDef.iki & "がLv" & p.Level & "になりました", False, 0, "ffffff")
            End If
        Next

        Game.AddReport(messages, "linelvup", levelUps, "陣形がレベルアップしています", True, 0, "00ffff")

        '陣形スキル取得
        Dim skills As Collection = Game.Catalog.FormationSkills

        Dim acquired As Integer = 0

        ' Every catalog formation skill that is not yet held is tested against its own rule. A
        ' perk added earlier in this loop is already held for HasPerk checks later in the same
        ' loop.
        For Each p As FormationSkill In skills
            ' Skipping held perks makes each unlock happen once. AddPerk would also swallow the
            ' repeated key if this check were absent.
            If HasPerk(p.ilc) = False Then
                Dim earned As Boolean = False
                Dim perk As GameData.PerkId = p.ilc
                ' A perk without a Case here is never earned, because earned stays False.
                Select Case perk
                    ' First tiers check stat totals only. Most later tiers also require
                    ' GetPerkCount of the previous tier, a count raised through IncrementPerk each
                    ' time SetItemPerk puts that perk on a unit. Holding the lower tier alone is
                    ' therefore not enough.
                    Case GameData.PerkId.Defense25
                        If GetStat(GameData.StatKind.DamageTaken) >= 5000 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Defense50
                        If GetPerkCount(GameData.PerkId.Defense25) >= 50 AndAlso GetStat(GameData.StatKind.DamageTaken) >= 25000 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Defense100
                        If GetPerkCount(GameData.PerkId.Defense50) >= 100 AndAlso GetStat(GameData.StatKind.DamageTaken) >= 100000 Then
                            earned = True
                        End If
                    Case GameData.PerkId.MoveCost1
                        If GetStat(GameData.StatKind.TilesMoved) >= 500 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Stealth2
                        If GetStat(GameData.StatKind.Exploration) >= 500 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Stealth5
                        If GetPerkCount(GameData.PerkId.Stealth2) >= 50 AndAlso GetStat(GameData.StatKind.Exploration) >= 4000 Then
                            earned = True
                        End If
                    Case GameData.PerkId.AmbushGuard20
                        If GetStat(GameData.StatKind.AmbushesSuffered) >= 50 Then
                            earned = True
                        End If
                    Case GameData.PerkId.AmbushGuard50
                        If GetPerkCount(GameData.PerkId.AmbushGuard20) >= 50 AndAlso GetStat(GameData.StatKind.AmbushesSuffered) >= 200 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Attack25
                        If GetStat(GameData.StatKind.DamageDealt) >= 10000 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Attack50
                        If GetPerkCount(GameData.PerkId.Attack25) >= 50 AndAlso GetStat(GameData.StatKind.DamageDealt) >= 50000 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Attack100
                        If GetPerkCount(GameData.PerkId.Attack50) >= 100 AndAlso GetStat(GameData.StatKind.DamageDealt) >= 200000 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Luck1
                        ' Every catalog definition with iky of 2 or less needs a level record at
                        ' level 2 or higher. GetLevelOfUnit returns 0 for a definition without a
                        ' record, so that definition fails the check.
                        Dim definitions As Collection = Game.Catalog.UnitDefinitions

                        Dim allLeveled As Boolean = True

                        For Each d As UnitDefinition In definitions
                            If d.iky <= 2 Then
                                If GetLevelOfUnit(d.ikh) < 2 Then
                                    allLeveled = False
                                    Exit For
                                End If
                            End If
                        Next

                        earned = allLeveled
                    ' The rule widens to iky 3 or less at level 4, plus 50 uses of Luck1. The
                    ' inner assignment only ever sets earned to True.
                    Case GameData.PerkId.Luck2
                        Dim definitions As Collection = Game.Catalog.UnitDefinitions

                        Dim allLeveled As Boolean = True

                        For Each d As UnitDefinition In definitions
                            If d.iky <= 3 Then
                                If GetLevelOfUnit(d.ikh) < 4 Then
                                    allLeveled = False
                                    Exit For
                                End If
                            End If
                        Next

                        If GetPerkCount(GameData.PerkId.Luck1) >= 50 Then
                            If allLeveled Then
                                earned = allLeveled
                            End If
                        End If
                    ' The rule widens to iky 4 or less at level 6, plus 100 uses of Luck2.
                    Case GameData.PerkId.Luck3
                        Dim definitions As Collection = Game.Catalog.UnitDefinitions

                        Dim allLeveled As Boolean = True

                        For Each d As UnitDefinition In definitions
                            If d.iky <= 4 Then
                                If GetLevelOfUnit(d.ikh) < 6 Then
                                    allLeveled = False
                                    Exit For
                                End If
                            End If
                        Next

                        If GetPerkCount(GameData.PerkId.Luck2) >= 100 Then
                            If allLeveled Then
                                earned = allLeveled
                            End If
                        End If
                    ' Surprise50 sits before Surprise20, but Select Case matches by value, so the
                    ' order of the Cases does not change which rule runs.
                    Case GameData.PerkId.Surprise50
                        If GetPerkCount(GameData.PerkId.Surprise20) >= 50 AndAlso GetStat(GameData.StatKind.SurpriseAttacks) >= 250 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Surprise20
                        If GetStat(GameData.StatKind.SurpriseAttacks) >= 50 Then
                            earned = True
                        End If
                    Case GameData.PerkId.MazeSearch1
                        ' Needs at least 3 acquired treasures and at least 20 clears summed over
                        ' all allies.
                        If CountAcquiredTreasures() >= 3 AndAlso SumClearCounts() >= 20 Then
                            earned = True
                        End If
                    Case GameData.PerkId.MazeSearch2
                        If GetPerkCount(GameData.PerkId.MazeSearch1) >= 100 AndAlso CountAcquiredTreasures() >= 10 AndAlso SumClearCounts() >= 100 Then
                            earned = True
                        End If
                    Case GameData.PerkId.FormationExp2
                        If GetStat(GameData.StatKind.Battles) >= 500 AndAlso GetStat(GameData.StatKind.FormationChanges) >= 10 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Resource2
                        ' Renown includes any amount added earlier in this same call for leaving
                        ' units, so a departure can push Resource2 over its bar on the turn it
                        ' happens.
                        If Game.Ledger.Renown >= 2000 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Resource5
                        If GetPerkCount(GameData.PerkId.Resource2) >= 50 AndAlso Game.Ledger.Renown >= 20000 Then
                            earned = True
                        End If
                    Case GameData.PerkId.FoodFind1
                        If GetStat(GameData.StatKind.FoodFound) >= 500 Then
                            earned = True
                        End If
                    Case GameData.PerkId.FoodFind2
                        If GetPerkCount(GameData.PerkId.FoodFind1) >= 50 AndAlso GetStat(GameData.StatKind.FoodFound) >= 2000 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Rest50
                        If GetPerkCount(GameData.PerkId.Rest20) >= 100 AndAlso GetStat(GameData.StatKind.HpRested) >= 10000 Then
                            earned = True
                        End If
                    Case GameData.PerkId.FoodSaving2
                        If GetPerkCount(GameData.PerkId.FoodSaving1) >= 100 AndAlso GetStat(GameData.StatKind.FoodEaten) >= 3000 Then
                            earned = True
                        End If
                    Case GameData.PerkId.MoveCost2
                        If GetPerkCount(GameData.PerkId.MoveCost1) >= 50 AndAlso GetStat(GameData.StatKind.TilesMoved) >= 2500 Then
                            earned = True
                        End If
                    Case GameData.PerkId.FoodSaving1
                        If GetStat(GameData.StatKind.FoodEaten) >= 500 Then
                            earned = True
                        End If
                    Case GameData.PerkId.FormationExp5
                        If GetPerkCount(GameData.PerkId.FormationExp2) >= 50 AndAlso GetStat(GameData.StatKind.Battles) >= 2000 AndAlso GetStat(GameData.StatKind.FormationChanges) >= 50 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Rest20
                        If GetStat(GameData.StatKind.HpRested) >= 1000 Then
                            earned = True
                        End If
                    Case GameData.PerkId.TileSearch2
                        ' Reads the explored-tile total from Game.AreaMap, not from the party's
                        ' stats.
                        If GetPerkCount(GameData.PerkId.TileSearch1) >= 100 AndAlso Game.AreaMap.ExploredTiles >= 200 Then
                            earned = True
                        End If
                    Case GameData.PerkId.TileSearch1
                        If Game.AreaMap.ExploredTiles >= 50 Then
                            earned = True
                        End If
                    Case GameData.PerkId.TrapTrigger40
                        If GetStat(GameData.StatKind.TrapsTriggered) >= 25 Then
                            earned = True
                        End If
                    Case GameData.PerkId.TrapEvade40
                        If GetStat(GameData.StatKind.TrapsEvaded) >= 25 Then
                            earned = True
                        End If
                    Case GameData.PerkId.TrapEvade80
                        If GetPerkCount(GameData.PerkId.TrapEvade40) >= 50 AndAlso GetStat(GameData.StatKind.TrapsEvaded) >= 100 Then
                            earned = True
                        End If
                    Case GameData.PerkId.TrapTrigger80
                        If GetPerkCount(GameData.PerkId.TrapTrigger40) >= 50 AndAlso GetStat(GameData.StatKind.TrapsTriggered) >= 200 Then
                            earned = True
                        End If
                    Case GameData.PerkId.HorseFind3
                        ' Reads Culture from Game.Ledger. Neither HorseFind tier uses a party
                        ' stat.
                        If Game.Ledger.Culture >= 50 Then
                            earned = True
                        End If
                    Case GameData.PerkId.HorseFind10
                        If GetPerkCount(GameData.PerkId.HorseFind3) >= 50 AndAlso Game.Ledger.Culture >= 250 Then
                            earned = True
                        End If
                    Case GameData.PerkId.ForestSearch1
                        If Game.AreaMap.ForestTiles >= 5 Then
                            earned = True
                        End If
                    Case GameData.PerkId.ForestSearch3
                        If GetPerkCount(GameData.PerkId.ForestSearch1) >= 25 AndAlso Game.AreaMap.ForestTiles >= 20 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Encounter1
                        ' SumDefeatCounts adds DefeatCount over every trial, so defeats of all
                        ' monster kinds count together.
                        If SumDefeatCounts() >= 100 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Encounter2
                        If SumDefeatCounts() >= 500 AndAlso GetPerkCount(GameData.PerkId.Encounter1) >= 50 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Encounter3
                        If SumDefeatCounts() >= 5000 AndAlso GetPerkCount(GameData.PerkId.Encounter2) >= 50 Then
                            earned = True
                        End If
                    Case GameData.PerkId.BattleFood20
                        If GetStat(GameData.StatKind.BattleFoodFinds) >= 10 Then
                            earned = True
                        End If
                    Case GameData.PerkId.BattleFood50
                        If GetStat(GameData.StatKind.BattleFoodFinds) >= 50 AndAlso GetPerkCount(GameData.PerkId.BattleFood20) >= 50 Then
                            earned = True
                        End If
                    Case GameData.PerkId.BattleResource20
                        If GetStat(GameData.StatKind.Battles) >= 100 Then
                            earned = True
                        End If
                    Case GameData.PerkId.BattleResource50
                        If GetStat(GameData.StatKind.Battles) >= 400 AndAlso GetPerkCount(GameData.PerkId.BattleResource20) >= 50 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Critical10
                        If GetStat(GameData.StatKind.SurpriseAttacks) >= 250 AndAlso GetStat(GameData.StatKind.CriticalHits) >= 20 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Critical30
                        If GetPerkCount(GameData.PerkId.Critical10) >= 50 AndAlso GetStat(GameData.StatKind.SurpriseAttacks) >= 1000 AndAlso GetStat(GameData.StatKind.CriticalHits) >= 100 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Accuracy20
                        ' Any one of the three buildings at level 2 or higher is enough.
                        If Game.CityMap.GetMaxLevel(GameData.BuildingKind.Barracks) >= 2 OrElse Game.CityMap.GetMaxLevel(GameData.BuildingKind.TrainingGround) >= 2 OrElse Game.CityMap.GetMaxLevel(GameData.BuildingKind.Armory) >= 2 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Accuracy40
                        If GetPerkCount(GameData.PerkId.Accuracy20) >= 50 Then
                            If Game.CityMap.GetMaxLevel(GameData.BuildingKind.Barracks) >= 4 OrElse Game.CityMap.GetMaxLevel(GameData.BuildingKind.TrainingGround) >= 4 OrElse Game.CityMap.GetMaxLevel(GameData.BuildingKind.Armory) >= 4 Then
                                earned = True
                            End If
                        End If
                    Case GameData.PerkId.Capacity50
                        ' Reads ResourceCapacity from Game.Ledger.
                        If Game.Ledger.ResourceCapacity >= 32 Then
                            earned = True
                        End If
                    Case GameData.PerkId.Capacity150
                        If GetPerkCount(GameData.PerkId.Capacity50) >= 50 AndAlso Game.Ledger.ResourceCapacity >= 160 Then
                            earned = True
                        End If
                End Select

                If earned Then
                    ' The report key again gets a counter suffix so that each unlock keeps its own
                    ' line.
                    AddPerk(p.ilc)
                    acquired += 1
                    Game.AddReport(messages, "lineskill" & acquired, acquired, p.ild & "を獲得しました", False, 0, "ffffff")
                End If
            End If
        Next

        Game.AddReport(messages, "lineskill", acquired, "陣形スキルを" & acquired & "個獲得しました", True, 0, "00ffff")
    End Sub

    Public Sub RestoreUnits(ByRef messages As Collection)
        ' Brings every unit back to state 1 with ActionPoints at MaxActionPoints. A unit still short of upkeep comes
        ' back at MaxActionPoints \ 2 instead, for example 15 gives 7. Units with no shortfall give 1 to AddExperience
        ' on each level record of their definition.
        For Each p As Unit In units
            ' hoo is set by MarkAsDamaged and MarkUnitDefeated. Every unit starts the next turn
            ' with it cleared.
            p.hoo = False
            p.State = GameData.UnitState.Ready
            p.ActionPoints = p.MaxActionPoints

            If p.Shortfall > 0 Then
                p.ActionPoints = p.MaxActionPoints \ 2
            Else
                For Each u As LevelRecord In levelRecords
                    If u.UnitDefId = p.UnitDefId Then
                        u.AddExperience(1)
                    End If
                Next
            End If
        Next

        For Each p As Ally In allies
            Dim siteInfo As Site = Game.Catalog.GetSite(p.SiteId)
            ' Only allies below their site's ifg gain strength. The roll of 1 to 5 can take
            ' MonsterRate past ifg.
            If p.MonsterRate < siteInfo.ifg Then
                p.MonsterRate += Dice.Roll(1, 5)
            End If
        Next
    End Sub

    Public Function GetBaseCount() As Integer
        Return 0
    End Function
    ''' <summary>
    ''' Returns the smallest id from 1 to 1000 that no unit holds, or 0 when all 1000 are taken.
    ''' Example: ids 1, 2 and 4 give 3. An id freed by RemoveUnit or by a departure is reused by the
    ''' next AddUnit.
    ''' </summary>
    Private Function FindFreeUnitId() As Integer
        Dim id As Integer = 0

        For i As Integer = 1 To 1000
            Dim used As Boolean = False

            For Each p As Unit In units
                If p.Id = i Then
                    used = True
                    Exit For
                End If
            Next

            If used = False Then
                id = i
                Exit For
            End If
        Next

        Return id
    End Function

    ''' <summary>
    ''' Gives ikj * 50. Example: ikj 3 gives 150. When the catalog lookup throws, the empty Catch
    ''' returns 0.
    ''' </summary>
    Public Function GetCostOfUnit(ByVal defId As Integer) As Integer
        Dim result As Integer = 0
        Try
            result = Game.Catalog.GetUnitDefinition(defId).ikj * 50
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Pays iks through Game.Ledger.SpendMoney before building anything, and passes MaxFood to Game.Ledger.RemoveFood. It
    ''' then creates ikj items in slots 1 to ikj. The unit is added last, so FindFreeUnitId does not
    ''' yet see its own id while its items are made.
    ''' </summary>
    Public Function AddUnit(defId As Integer) As Integer
        Dim result As Integer
        Dim newUnit As New Unit("僕は王国行政官")
        Dim level As Integer
        Dim unitDef As UnitDefinition

        ' The level comes from the definition's shared record and is 0 when no record exists.
        ' Every stat and item below is computed at this level.
        level = GetLevelOfUnit(defId)
        unitDef = Game.Catalog.GetUnitDefinition(defId)

        Game.Ledger.SpendMoney(unitDef.iks)

        With newUnit
            .Id = FindFreeUnitId()
            .UnitDefId = defId
            .Level = level

            ' Food and MaxFood come from the Stamina stat at this level, and the same amount is
            ' then taken from the ledger.
            .Food = CalculateStat(defId, GameData.UnitStatKind.Stamina, level)
            .MaxFood = .Food

            Game.Ledger.RemoveFood(.MaxFood)

            ' ActionPoints and MaxActionPoints both come from the Hp stat, so a new unit starts
            ' with full action points.
            .ActionPoints = CalculateStat(defId, GameData.UnitStatKind.Hp, level)
            .MaxActionPoints = .ActionPoints
            ' SumPerkBonus adds the ilu of every completed Exploration combo, so units recruited
            ' after a combo completes start higher.
            .Exploration = CalculateStat(defId, GameData.UnitStatKind.Exploration, level) + SumPerkBonus(GameData.TreasureKind.Exploration)
            .Stealth = CalculateStat(defId, GameData.UnitStatKind.Agility, level)

            .State = GameData.UnitState.Ready

            ' SetStat adds, so the Exploration stat grows by each recruit's Exploration value.
            Call SetStat(GameData.StatKind.Exploration, .Exploration)
        End With

        Dim slot As Integer
        ' Slots run 1 to ikj, giving each item a distinct Slot so that GetItemsForUnit can key on
        ' it. An ikj of 0 creates no items.
        For slot = 1 To unitDef.ikj
            CreateItem(defId, newUnit.Id, slot)
        Next

        Dim order As Integer = 0

        ' Numbers this unit's items in GridOrder, row by row over the 5x5 grid of Row (row) and Column
        ' (column). Example: items at (0,1), (0,3) and (2,0) get 0, 1 and 2. Only the first item
        ' in each cell is numbered. Items outside 0-4 keep their GridOrder.
        For row As Integer = 0 To 4
            For col As Integer = 0 To 4
                For Each u As Item In items
                    If u.OwnerId = newUnit.Id Then
                        If u.Row = row AndAlso u.Column = col Then

                            u.GridOrder = order
                            order += 1

                            Exit For
                        End If
                    End If
                Next
            Next
        Next

        units.Add(newUnit, "ID" & newUnit.Id)

        result = newUnit.Id

        ' UnitsRecruited grows by 1 for each AddUnit, including the one inside
        ' AssignFormationUnit.
        Me.SetStat(GameData.StatKind.UnitsRecruited, 1)

        Return result
    End Function
    ''' <summary>
    ''' Items are removed before the unit. If the unit key is missing, the items are still gone by
    ''' the time Dice.ShowError is called with the id.
    ''' </summary>
    Public Sub RemoveUnit(id As Integer)
        Try
            RemoveItemsOwnedBy(id)
            ' Unlike the departure path in ProcessTurnEnd, no PlaceUnit call clears the unit's
            ' slot on the area map here.
            units.Remove("ID" & id)
        Catch ex As Exception
            Dice.ShowError(CStr(id), "", "", "", False, True)
        End Try
    End Sub

    ''' <summary>
    ''' Items are keyed by their slot number Slot, so two items of one owner with the same slot would
    ''' make Add throw.
    ''' </summary>
    Public Function GetItemsForUnit(id As Integer) As Collection
        ' The result is keyed "ID" & Slot, so callers can fetch an item by its slot number.
        Dim result As New Collection

        For Each p As Item In items
            With p
                If .OwnerId = id Then
                    result.Add(p, "ID" & .Slot)
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' FindUnit returns a new blank Unit for an unknown id. The UnitDefId &gt; 0 test keeps the
    ''' catalog lookup from running in that case.
    ''' </summary>
    Public Function GetUnitPopulation(unitId As Integer) As Integer
        Dim result As Integer = 0

        Dim u As Unit = FindUnit(unitId)

        If u.UnitDefId > 0 Then
            result = Game.Catalog.GetUnitDefinition(u.UnitDefId).ikj
        End If

        Return result
    End Function

    ''' <summary>
    ''' Takes the smallest free item id from 1 to 10000, or 0 when none is free. The item stores the
    ''' slot in both hpd and Slot. GetItemsForUnit keys on Slot, so slots must stay unique per owner.
    ''' </summary>
    Private Sub CreateItem(defId As Integer, ownerId As Integer, slot As Integer)
        Dim itemId As Integer = 0

        Dim candidate As Integer
        For candidate = 1 To 10000
            Dim free As Boolean = True

            For Each w As Item In items
                If w.Id = candidate Then
                    free = False
                    Exit For
                End If
            Next

            If free Then
                itemId = candidate
                Exit For
            End If
        Next

        Dim newItem As New Item("僕は王国行政官")
        Dim level As Integer = GetLevelOfUnit(defId)
        Dim unitDef As UnitDefinition = Game.Catalog.GetUnitDefinition(defId)

        ' power is the Attack stat at the definition's level plus Game.Ledger.GetLevelFromElapsed(). MaxHp is power
        ' * 10. Every indexed value from 0 to Game.ItemNames.LastSkillTier() starts at power, and then index 4 is
        ' set to 80.
        Dim power As Integer = CalculateStat(defId, GameData.UnitStatKind.Attack, level) + Game.Ledger.GetLevelFromElapsed()

        Dim bonds As Collection = Game.Catalog.AbilityBonds
        Dim assignments As Collection = Game.Catalog.SlotAssignments

        With newItem

            .Id = itemId

            .hpd = slot
            .Slot = slot

            .MaxHp = power * 10
            .Hp = .MaxHp

            .OwnerId = ownerId

            Dim lastIndex As Integer = Game.ItemNames.LastSkillTier()

            For i As Integer = 0 To lastIndex
                newItem(i) = power
            Next

            newItem(GameData.SkillTier.Accuracy) = 80

            'Passive

            If level > 0 Then
                ' Only for level above 0. baseRate is level / 10 * rank / 5, and each bonus rolls
                ' Dice.Roll(10 + level, 40 + level) / 20 on top of it. Example: level 5, rank 3
                ' gives baseRate 0.3. A roll of 30 makes a rate of 0.45, so power 40 gains Fix(18)
                ' = 18.
                Dim baseRate As Double = level / 10 * (unitDef.iky / 5)
                Dim rate As Double = baseRate * (Dice.Roll(10 + level, 40 + level) / 20)

                Dim powerBonus As Integer = Fix(power * rate)

                newItem(GameData.SkillTier.Power) += powerBonus

                rate = baseRate * (Dice.Roll(10 + level, 40 + level) / 20)

                Dim guardBonus As Integer = Fix(power * rate)

                newItem(GameData.SkillTier.Guard) += guardBonus

                rate = baseRate * (Dice.Roll(10 + level, 40 + level) / 20)

                Dim skillBonus As Integer = Fix(power * rate)

                newItem(GameData.SkillTier.Skill) += skillBonus
            End If

            ' Grid position comes from the SlotAssignment for this definition and slot. If several
            ' match, the last one wins. With none, Column and Row keep their defaults.
            For Each p As SlotAssignment In assignments
                If p.ilg = defId Then
                    If p.ilh = slot Then
                        .Column = p.ili
                        .Row = p.ilj
                    End If
                End If
            Next

            ' Each AbilityBond matching this definition and slot moves one tier by a percentage
            ' between 5 and 20 through Notifier. Bonds apply in catalog order, each to the already
            ' adjusted value.
            For Each p As AbilityBond In bonds
                If p.ill = defId Then
                    If p.ilm = slot Then
                        Dim effect As GameData.ExtraEffect = p.iln
                        Dim tier As GameData.SkillTier = GameData.SkillTier.Power
                        Dim raise As Boolean = True
                        Dim lowPercent As Integer = 5
                        Dim highPercent As Integer = 20

                        ' An effect without a Case keeps the defaults, Power and raise, so it
                        ' raises Power.
                        Select Case effect
                            Case GameData.ExtraEffect.PowerUp
                                tier = GameData.SkillTier.Power
                            Case GameData.ExtraEffect.PowerDown
                                raise = False
                                tier = GameData.SkillTier.Power
                            Case GameData.ExtraEffect.GuardUp
                                tier = GameData.SkillTier.Guard
                            Case GameData.ExtraEffect.GuardDown
                                raise = False
                                tier = GameData.SkillTier.Guard
                            Case GameData.ExtraEffect.SkillUp
                                tier = GameData.SkillTier.Skill
                            Case GameData.ExtraEffect.SkillDown
                                raise = False
                                tier = GameData.SkillTier.Skill
                            Case GameData.ExtraEffect.AgilityUp
                                tier = GameData.SkillTier.Agility
                            Case GameData.ExtraEffect.AgilityDown
                                raise = False
                                tier = GameData.SkillTier.Agility
                            Case GameData.ExtraEffect.AccuracyUp
                                tier = GameData.SkillTier.Accuracy
                            Case GameData.ExtraEffect.AccuracyDown
                                raise = False
                                tier = GameData.SkillTier.Accuracy
                        End Select

                        If raise Then
                            newItem(tier) = Notifier.RaiseByPercent(newItem(tier), lowPercent, highPercent, True)
                        Else
                            newItem(tier) = Notifier.LowerByPercent(newItem(tier), lowPercent, highPercent, True)
                        End If
                    End If
                End If
            Next

            ' Combo bonuses are added after the percentage bonds, so the bonds do not scale them.
            newItem(GameData.SkillTier.Power) += SumPerkBonus(GameData.TreasureKind.Power)
            newItem(GameData.SkillTier.Guard) += SumPerkBonus(GameData.TreasureKind.Guard)

        End With

        items.Add(newItem, "ID" & newItem.Id)
    End Sub


    ''' <summary>
    ''' Walks positions from Count down to 1 so that removing an item does not shift items still to
    ''' be checked. An owner with no items changes nothing.
    ''' </summary>
    Public Sub RemoveItemsOwnedBy(ownerId As Integer)
        For index As Integer = items.Count To 1 Step -1
            If DirectCast(items(index), Item).OwnerId = ownerId Then
                items.Remove(index)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns a new blank Unit, not Nothing, when no unit has the id. Setters such as SetUnitState
    ''' or MarkAsDamaged called with an unknown id therefore change only that throwaway object.
    ''' </summary>
    Public Function FindUnit(id As Integer) As Unit
        Dim found As New Unit("僕は王国行政官")
        For Each p As Unit In units
            If p.Id = id Then
                found = p
                Exit For
            End If
        Next
        Return found
    End Function
    ''' <summary>
    ''' Counts every unit except those in state 2, whatever their ActionPoints.
    ''' </summary>
    Public Function CountActiveUnits() As Integer
        Dim result As Integer = 0
        For Each u As Unit In units
            If u.State <> GameData.UnitState.Leaving Then
                result += 1
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Uses the same ready test as ChooseFormation and GetFormationSlot: State 1 and ActionPoints
    ''' above 0.
    ''' </summary>
    Public Function CountAvailableUnits() As Integer
        Dim result As Integer = 0
        For Each u As Unit In units
            If u.State = GameData.UnitState.Ready Then
                If u.ActionPoints > 0 Then
                    result += 1
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Sets hoo, which RestoreUnits clears at the next restore.
    ''' </summary>
    Public Sub MarkAsDamaged(id As Integer)
        Dim target As Unit = FindUnit(id)
        target.hoo = True
    End Sub

    ''' <summary>
    ''' The clamped value goes to SpendActionPoints, so it is spent from ActionPoints rather than
    ''' assigned. A negative hp spends 0.
    ''' </summary>
    Public Sub SetUnitHp(id As Integer, hp As Integer)
        Dim target As Unit = FindUnit(id)

        If hp < 0 Then hp = 0
        target.SpendActionPoints(hp)

    End Sub

    ''' <summary>
    ''' Forwards to AddActionPoints. Any cap on the result depends on Unit.
    ''' </summary>
    Public Sub HealUnit(id As Integer, amount As Integer)
        Dim target As Unit = FindUnit(id)

        target.AddActionPoints(amount)
    End Sub

    ''' <summary>
    ''' Returns ActionPoints, the same value GetUnitHp returns.
    ''' </summary>
    Public Function GetCurrentHp(id As Integer) As Integer
        Dim result As Integer = 0
        result = FindUnit(id).ActionPoints
        Return result
    End Function

    Public Sub SetUnitState(id As Integer, state As GameData.UnitState)
        Dim target As Unit = FindUnit(id)
        target.State = state
    End Sub

    Public Function GetUnitState(id As Integer) As GameData.UnitState
        Dim target As Unit = FindUnit(id)
        Return target.State
    End Function

    Public Function GetUnitHp(id As Integer) As Integer
        Dim result As Integer

        result = FindUnit(id).ActionPoints

        Return result
    End Function

    Public Sub MarkUnitDefeated(id As Integer)
        Dim target As Unit = FindUnit(id)
        target.hoo = True
    End Sub

    ''' <summary>
    ''' level is the stage's ida when stageId is above 0, otherwise 0, and it enters halved by
    ''' integer division. Example: ida 7 gives 3, so Search costs 8, Expedition 16, Skirmish 7 and
    ''' Battle 14 before any tactic. A kind without a Case costs 0.
    ''' </summary>
    Public Function GetActionPoints(kind As GameData.PartyActionKind, Optional tactic As GameData.Tactic = GameData.Tactic.None, Optional stance As GameData.Stance = GameData.Stance.None, Optional stageId As Integer = 0) As Integer
        Dim result As Integer = 0

        Dim level As Integer = 0

        If stageId > 0 Then
            Dim stageInfo As Stage = Game.Catalog.GetStage(stageId)
            level = stageInfo.ida
        End If

        Dim divisor As Integer = 2

        Select Case kind
            Case GameData.PartyActionKind.Search
                result = 5 + level \ divisor
            Case GameData.PartyActionKind.Expedition
                result = 10 + (level \ divisor) * 2
            Case GameData.PartyActionKind.Rest
                result = 3
            Case GameData.PartyActionKind.Skirmish
                result = 4 + level \ divisor

                ' Tactic is checked before stance, and stance counts only when the tactic is
                ' neither Aggressive nor Defensive. Example: Battle at 14 with Defensive and
                ' Ambush gives 12, not 16.
                If tactic = GameData.Tactic.Aggressive Then
                    result += 1
                ElseIf tactic = GameData.Tactic.Defensive Then
                    result -= 1
                ElseIf stance = GameData.Stance.Ambush Then
                    result += 2
                End If
            Case GameData.PartyActionKind.Battle
                result = 8 + (level \ divisor) * 2

                If tactic = GameData.Tactic.Aggressive Then
                    result += 2
                ElseIf tactic = GameData.Tactic.Defensive Then
                    result -= 2
                ElseIf stance = GameData.Stance.Ambush Then
                    result += 4
                End If
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Builds one row per unit definition of an unlocked rank, ordered by rank and then by catalog
    ''' order. A mode other than 0 or 1 adds rows with no cells.
    ''' </summary>
    Public Function BuildUnitList(Optional mode As Integer = 0) As ArrayList
        Dim result As New ArrayList

        Dim definitions As Collection = Game.Catalog.UnitDefinitions

        Dim maxRank As Integer = 1
        ' maxRank rises only while every lower unlock is also set. Example: Rank4 unlocked without
        ' Rank3 still caps the list at rank 2.
        If Game.Ledger(GameData.LimitKind.UnlockRank2) > 0 Then
            maxRank = 2
            If Game.Ledger(GameData.LimitKind.UnlockRank3) > 0 Then
                maxRank = 3
                If Game.Ledger(GameData.LimitKind.UnlockRank4) > 0 Then
                    maxRank = 4
                    If Game.Ledger(GameData.LimitKind.UnlockRank5) > 0 Then
                        maxRank = 5
                    End If
                End If
            End If
        End If

        For rank As Integer = 1 To maxRank
            For Each p As UnitDefinition In definitions
                If p.iky = rank Then
                    Dim level As Integer = GetLevelOfUnit(p.ikh)

                    Dim row As New ListItem(15, False)

                    If mode = 0 Then
                        row.Cell = 0
                        row.Cell = p.iki
                        row.Cell = p.ikj

                        ' Marks the row in "ff0000" when the cost is above Game.Ledger.Money. The
                        ' stamina check below uses the same color for stamina above Game.Ledger.Food.
                        If p.iks > Game.Ledger.Money Then row.CellColor = "ff0000"
                        row.Cell = p.iks

                        row.Cell = GetLevelOfUnit(p.ikh)
                        row.Cell = CalculateStat(p.ikh, GameData.UnitStatKind.Hp, level) & "(" & p.ikn & ")"
                        row.Cell = CalculateStat(p.ikh, GameData.UnitStatKind.Attack, level) & "(" & p.ikp & ")"

                        If CalculateStat(p.ikh, GameData.UnitStatKind.Stamina, level) > Game.Ledger.Food Then
                            row.CellColor = "ff0000"
                        End If
                        row.Cell = CalculateStat(p.ikh, GameData.UnitStatKind.Stamina, level) & "(" & p.iko & ")"
                        row.Cell = CalculateStat(p.ikh, GameData.UnitStatKind.Exploration, level) & "(" & p.ikq & ")"
                        row.Cell = CalculateStat(p.ikh, GameData.UnitStatKind.Agility, level) & "(" & p.ikr & ")"

                        ' The per-turn figure is Stamina over ikj + 1, the upkeep divisor
                        ' ProcessTurnEnd uses before perk savings. Example: Stamina 30 with ikj 2
                        ' gives 10.
                        row.Cell = Fix(CalculateStat(p.ikh, GameData.UnitStatKind.Stamina, level) / (p.ikj + 1))
                        row.Cell = p.ikz
                        row.Cell = CalculateStat(p.ikh, GameData.UnitStatKind.Special, level) & "(" & p.ila & ")"

                        If p.ikx > 0 Then
                            row.Cell = Game.ItemNames.BuildingName(p.ikx) & "のLv*" & p.iky
                        Else
                            row.Cell = ""
                        End If

                        row.Cell = p.ikh
                    ElseIf mode = 1 Then
                        row.Cell = p.iki
                        row.Cell = p.ikj
                        row.Cell = p.iks
                        row.Cell = GetLevelOfUnit(p.ikh)
                        row.Cell = CalculateStat(p.ikh, GameData.UnitStatKind.Hp, level) & "(" & p.ikn & ")"
                        row.Cell = CalculateStat(p.ikh, GameData.UnitStatKind.Attack, level) & "(" & p.ikp & ")"
                        row.Cell = CalculateStat(p.ikh, GameData.UnitStatKind.Stamina, level) & "(" & p.iko & ")"
                        row.Cell = CalculateStat(p.ikh, GameData.UnitStatKind.Exploration, level) & "(" & p.ikq & ")"
                        row.Cell = CalculateStat(p.ikh, GameData.UnitStatKind.Agility, level) & "(" & p.ikr & ")"

                        row.Cell = Fix(CalculateStat(p.ikh, GameData.UnitStatKind.Stamina, level) / (p.ikj + 1))
                        row.Cell = p.ikz

                        row.Cell = CalculateStat(p.ikh, GameData.UnitStatKind.Special, level) & "(" & p.ila & ")"
                        If p.ikx > 0 Then
                            row.Cell = Game.ItemNames.BuildingName(p.ikx) & "のLv*" & p.iky
                        Else
                            row.Cell = ""
                        End If
                        row.Cell = p.iky

                        row.Cell = p.ikh
                    End If

                    result.Add(row)
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Adds the unit, places it in the slot Game.AreaMap.FindFreeBlock gives for that formation, and calls
    ''' Game.Ledger.AddWorkers(1). It then makes the new unit current, so the next ChooseFormation starts after
    ''' it.
    ''' </summary>
    Public Function AssignFormationUnit(defId As Integer, formation As Integer) As Integer
        Dim result As Integer

        Dim newId As Integer = AddUnit(defId)
        Dim slot As Integer = Game.AreaMap.FindFreeBlock(formation, False)

        Game.AreaMap.PlaceUnit(formation, slot, newId)

        Game.Ledger.AddWorkers(1)

        result = newId

        SetCurrentFormation(newId)

        Return result
    End Function

    Public Function IsUnitRetreating(id As Integer) As Boolean
        Dim result As Boolean = False
        Dim target As Unit = FindUnit(id)

        ' True for a unit with a shortfall whose ActionPoints is at least half of MaxActionPoints. Example: MaxActionPoints 15
        ' gives a bar of 7. This is the same half RestoreUnits gives such units.
        If target.Shortfall > 0 AndAlso target.ActionPoints >= target.MaxActionPoints \ 2 Then
            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Adds a record only when none exists for defId, so ImportAllies can call it for each
    ''' definition without Add throwing on a repeated key.
    ''' </summary>
    Private Sub EnsureLevelRecord(defId As Integer)
        Dim exists As Boolean = False
        For Each p As LevelRecord In levelRecords
            If p.UnitDefId = defId Then
                exists = True
                Exit For
            End If
        Next

        If exists = False Then
            Dim record As New LevelRecord("僕は王国行政官")

            record.UnitDefId = defId
            levelRecords.Add(record, "ID" & defId)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same scan as EnsureLevelRecord but never adds anything.
    ''' </summary>
    Private Function HasLevelRecord(defId As Integer) As Boolean
        Dim exists As Boolean = False

        For Each p As LevelRecord In levelRecords
            If p.UnitDefId = defId Then
                exists = True
                Exit For
            End If
        Next

        Return exists
    End Function

    ''' <summary>
    ''' Takes a definition id, not a unit id, and returns 0 when that definition has no record.
    ''' </summary>
    Public Function GetLevelOfUnit(defId As Integer) As Integer
        Dim result As Integer = 0

        For Each p As LevelRecord In levelRecords
            If p.UnitDefId = defId Then
                result = p.Level
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns iks, the amount AddUnit spends. Unlike GetCostOfUnit there is no Try, so a failed
    ''' catalog lookup propagates.
    ''' </summary>
    Public Function GetCostOfDef(defId As Integer) As Integer
        Dim result As Integer = 0
        result = Game.Catalog.GetUnitDefinition(defId).iks
        Return result
    End Function

    ''' <summary>
    ''' Each stat is a base plus growth * level, divided with integer division after the multiply. A
    ''' kind without a Case gives 0.
    ''' </summary>
    Public Function CalculateStat(defId As Integer, kind As GameData.UnitStatKind, level As Integer) As Integer
        Dim result As Integer = 0

        Dim unitDef As UnitDefinition = Game.Catalog.GetUnitDefinition(defId)

        Dim divisor As Integer = 4

        Select Case kind
            Case GameData.UnitStatKind.Attack
                ' Example: ikp 12, iku 6 and level 5 give 12 + 30 \ 4 = 19.
                result = unitDef.ikp + (unitDef.iku * level \ divisor)

                If unitDef.ikx > 0 Then
                    ' When ikx is above 0, Attack also gains the city's highest level of building
                    ' ikx times iky. Example: level 3 with iky 2 adds 6, making 25.
                    result += Game.CityMap.GetMaxLevel(unitDef.ikx) * unitDef.iky
                End If
            Case GameData.UnitStatKind.Stamina
                result = unitDef.iko + (unitDef.ikt * level \ divisor)
            Case GameData.UnitStatKind.Hp
                result = unitDef.ikn + (unitDef.HpGrowth * level \ divisor)
            Case GameData.UnitStatKind.Exploration
                result = unitDef.ikq + (unitDef.ikv * level \ divisor)
            Case GameData.UnitStatKind.Agility
                result = unitDef.ikr + (unitDef.ikw * level \ divisor)
            Case GameData.UnitStatKind.Special
                ' Special grows at growth * level \ 10 rather than \ 4. Example: ilb 7 at level 10
                ' adds 7.
                result = unitDef.ila + (unitDef.ilb * level \ 10)
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Finds the unit, then its definition's record, and adds amount plus the unit's FormationExp
    ''' bonus. Example: amount 3 from a unit carrying FormationExp5 adds 8 to the record shared by
    ''' every unit of that definition. An unknown unit, or a definition without a record, adds
    ''' nothing.
    ''' </summary>
    Public Sub AddExperience(unitId As Integer, amount As Integer, Optional showMessage As Boolean = True)
        For Each u As Unit In units
            If u.Id = unitId Then
                For Each p As LevelRecord In levelRecords
                    If p.UnitDefId = u.UnitDefId Then
                        amount += CalculatePerkBonus(u.Id, GameData.PerkCategory.FormationExp)

                        p.AddExperience(amount)

                        Exit Sub
                    End If
                Next
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds amount to the definition's record rather than setting it, and no FormationExp bonus
    ''' applies.
    ''' </summary>
    Public Sub SetLevelExperience(defId As Integer, amount As Integer)
        For Each p As LevelRecord In levelRecords
            If p.UnitDefId = defId Then
                p.AddExperience(amount)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Gives the record's experience over the threshold for its current level. Returns an empty
    ''' string when the definition has no record.
    ''' </summary>
    Public Function DescribeExperience(defId As Integer) As String
        Dim result As String = ""

        For Each p As LevelRecord In levelRecords
            If p.UnitDefId = defId Then
                Dim unitDef As UnitDefinition = Game.Catalog.GetUnitDefinition(p.UnitDefId)

                result = "経験値 " & p.Experience & "/" & GetExperienceThreshold(p.Level, unitDef.iky)
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Computes (strength - (ida - 1) * 4) \ 3 with a floor of 2. Example: strength 30 on a stage
    ''' with ida 3 gives (30 - 8) \ 3 = 7. Strength 5 there gives -1 \ 3 = 0, which is raised to 2.
    ''' </summary>
    Public Function GetSpawnCost(stageId As Integer, strength As Integer, flag As Boolean) As Integer
        Dim result As Integer = 0

        Dim stageInfo As Stage = Game.Catalog.GetStage(stageId)
        result = (strength - (stageInfo.ida - 1) * 4) \ 3
        If result < 2 Then result = 2

        Return result
    End Function
    ''' <summary>
    ''' Looks up levels 0 to 9 in a fixed table and multiplies by rank when rank is above 1.
    ''' Example: level 3 at rank 4 gives 70 * 4 = 280. Level 10 or any other value gives 0, which is
    ''' why ProcessTurnEnd also checks Level &lt; 10.
    ''' </summary>
    Public Function GetExperienceThreshold(level As Integer, rank As Integer) As Integer
        Dim result As Integer = 0

        Select Case level
            Case 0
                result = 10
            Case 1
                result = 20
            Case 2
                result = 40
            Case 3
                result = 70
            Case 4
                result = 110
            Case 5
                result = 160
            Case 6
                result = 220
            Case 7
                result = 300
            Case 8
                result = 400
            Case 9
                result = 600
        End Select

        ' A rank of 1, 0 or a negative value leaves the table value unchanged.
        If rank > 1 Then
            result *= rank
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the first matching ally's MonsterRate, or 0 for an unknown site id.
    ''' </summary>
    Public Function GetMonsterRate(id As Integer) As Integer
        Dim result As Integer = 0

        For Each p As Ally In allies
            If p.SiteId = id Then
                result = p.MonsterRate
                Exit For
            End If
        Next
        Return result
    End Function

    Public Sub AddHorsesFound(id As Integer, value As Integer)
        For Each p As Ally In allies
            If p.SiteId = id Then
                p.AddHorsesFound(value)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets every ally's MonsterRate back to its site's ifg, undoing the random growth RestoreUnits
    ''' adds.
    ''' </summary>
    Public Sub RefreshAllies()
        For Each p As Ally In allies
            Dim siteInfo As Site = Game.Catalog.GetSite(p.SiteId)
            p.MonsterRate = siteInfo.ifg
        Next
    End Sub

    Public Sub IncreaseKind(id As Integer)
        For Each p As Ally In allies
            If p.SiteId = id Then
                p.IncreaseKind(1)
                Exit For
            End If
        Next
    End Sub

    Public Function GetHorsesFound(id As Integer) As Integer
        Dim result As Integer = 0

        For Each p As Ally In allies
            If p.SiteId = id Then
                result = p.HorsesFound
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Has no Exit For, so every ally with this SiteId is updated. Unique keys leave at most one.
    ''' </summary>
    Public Sub SetAllyDetails(id As Integer, region As Integer, x As Integer, y As Integer)
        For Each p As Ally In allies
            If p.SiteId = id Then
                p.Region = region
                p.X = x
                p.Y = y
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns site ids (ifb) of catalog sites whose ife equals region. They are added without
    ''' keys, so they are read by position.
    ''' </summary>
    Public Function GetSitesInRegion(region As Integer) As Collection
        Dim result As New Collection
        Dim sites As Collection = Game.Catalog.Sites

        For Each p As Site In sites
            If p.ife = region Then
                result.Add(p.ifb)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the SiteId of the first ally at that region and position, or 0 when none is there.
    ''' </summary>
    Public Function FindAllyByDetails(region As Integer, x As Integer, y As Integer) As Integer
        Dim result As Integer = 0
        For Each p As Ally In allies
            If p.Region = region Then
                If p.X = x Then
                    If p.Y = y Then
                        result = p.SiteId
                        Exit For
                    End If
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' An unknown site id returns AllyKind.None.
    ''' </summary>
    Public Function GetAllyKind(id As Integer) As GameData.AllyKind
        Dim result As GameData.AllyKind = GameData.AllyKind.None

        For Each p As Ally In allies
            If p.SiteId = id Then
                result = p.Kind
                Exit For
            End If
        Next

        Return result
    End Function

    Public Sub SetAllyKind(id As Integer, kind As GameData.AllyKind)
        For Each p As Ally In allies
            If p.SiteId = id Then
                p.Kind = kind
                Exit For
            End If
        Next
    End Sub


    ''' <summary>
    ''' Treats the site's ife as a stage id and returns that stage's ida. The initial 1 is always
    ''' overwritten.
    ''' </summary>
    Public Function GetRegionStageLimit(siteId As Integer) As Integer
        Dim result As Integer = 1

        Dim siteInfo As Site = Game.Catalog.GetSite(siteId)
        result = Game.Catalog.GetStage(siteInfo.ife).ida

        Return result
    End Function

    ''' <summary>
    ''' Adds amount to the ally's Exploration. At 100 or more it calls AddClears(1), resets Exploration to 0 and sets ok.
    ''' It sets ok even when no treasure is given, and never clears it, so the caller must start ok
    ''' as False. Returns the treasure id, or 0.
    ''' </summary>
    Public Function TryDiscoverTreasure(allyId As Integer, amount As Integer, ByRef ok As Boolean, unitId As Integer) As Integer
        Dim result As Integer = 0

        For Each p As Ally In allies
            If p.SiteId = allyId Then
                p.AddExploration(amount)

                If p.Exploration < 100 Then
                    Exit For
                Else
                    p.AddClears(1)
                    ' Exploration restarts at 0, not at the excess over 100. Example: 90 plus 25
                    ' clears once and leaves 0, not 15.
                    p.Exploration = 0

                    ok = True

                    Dim siteInfo As Site = Game.Catalog.GetSite(allyId)

                    ' Fails if the treasure is already held, or if a roll of 1-100 is above ClearCount *
                    ' 20 + Luck bonus * 5. Example: ClearCount 2 with Luck2 fails on rolls above 50.
                    If IsTreasureAcquired(siteInfo.iff) OrElse Dice.Roll(1, 100) > p.ClearCount * 20 + CalculatePerkBonus(unitId, GameData.PerkCategory.Luck) * 5 Then
                        Exit For
                    End If

                    ' AcquireTreasure may also complete a combo and pay prestige. Its combo-id
                    ' return value is not used here.
                    AcquireTreasure(siteInfo.iff)
                    result = siteInfo.iff
                    Exit For
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Adds 1 to the visit count of each ally with this SiteId. An unknown id changes nothing.
    ''' </summary>
    Public Sub IncrementAllyTally(id As Integer)
        For Each p As Ally In allies
            If p.SiteId = id Then
                p.AddVisits(1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts allies cleared at least once. SumClearCounts below adds the clear counts themselves.
    ''' </summary>
    Public Function CountClearedSites() As Integer
        Dim result As Integer = 0
        For Each p As Ally In allies
            If p.ClearCount > 0 Then
                result += 1
            End If
        Next
        Return result
    End Function

    Public Function SumClearCounts() As Integer
        Dim result As Integer = 0
        For Each p As Ally In allies
            result += p.ClearCount
        Next
        Return result
    End Function


    Public Function GetExploration(id As Integer) As Integer
        Dim result As Integer = 0

        For Each p As Ally In allies
            If p.SiteId = id Then
                result = p.Exploration
                Exit For
            End If
        Next

        Return result
    End Function

    Public Function GetClearCount(id As Integer) As Integer
        Dim result As Integer = 0

        For Each p As Ally In allies
            If p.SiteId = id Then
                result = p.ClearCount
                Exit For
            End If
        Next

        Return result
    End Function

    Public Function BuildAllyReport() As ArrayList
        Dim result As New ArrayList

        For Each p As Ally In allies
            ' GetCell takes the row (Y) before the column (X).
            Dim explored As Integer = Game.AreaMap.GetCell(p.Region, p.Y, p.X).Exploration

            ' Lists only allies whose map cell has Exploration of 20 or more.
            If explored >= 20 Then
                Dim siteInfo As Site = Game.Catalog.GetSite(p.SiteId)

                Dim row As New ListItem(20, False)

                row.Cell = siteInfo.ifc
                row.Cell = Game.AreaMap.GetAreaName(p.Region)
                row.Cell = p.Exploration
                row.Cell = p.VisitCount
                row.Cell = p.ClearCount

                ' The treasure name is shown only after it has been acquired, so the report does
                ' not reveal what a site holds.
                If IsTreasureAcquired(siteInfo.iff) Then
                    row.Cell = GetTreasureName(siteInfo.iff)
                Else
                    row.Cell = "未発見"
                End If

                row.Cell = p.HorsesFound
                row.Cell = p.MonsterRate

                row.Cell = p.SiteId

                result.Add(row)
            End If
        Next

        Return result
    End Function

    Public Function SumVisitCounts() As Integer
        Dim result As Integer = 0
        For Each p As Ally In allies
            result += p.VisitCount
        Next
        Return result
    End Function

    ''' <summary>
    ''' Counts held treasures. AcquireTreasure always stores Acquired as True, so this is the number
    ''' of records unless a loaded record says otherwise.
    ''' </summary>
    Public Function CountAcquiredTreasures() As Integer
        Dim result As Integer = 0
        For Each p As TreasureState In treasures
            If p.Acquired Then

                result += 1

            End If

        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns an empty string when the catalog lookup throws.
    ''' </summary>
    Public Function GetTreasureName(treasureId As Integer) As String
        Dim result As String = ""
        Try
            result = Game.Catalog.GetTreasure(treasureId).ilp
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Add throws on a repeated ComboId, so AcquireTreasure checks HasLandmark before calling this.
    ''' </summary>
    Public Sub AddLandmark(comboId As Integer)
        Dim mark As New Landmark("僕は王国行政官")
        mark.ComboId = comboId
        mark.Completed = True
        landmarks.Add(mark, "ID" & mark.ComboId)
    End Sub

    Public Function HasLandmark(comboId As Integer) As Boolean
        Dim result As Boolean = False

        For Each p As Landmark In landmarks
            If p.ComboId = comboId Then
                result = True
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns True when every catalog treasure whose ilq equals comboId has been acquired. A
    ''' comboId of 0 always gives False, and a comboId with no treasures in the catalog gives True.
    ''' </summary>
    Public Function IsTreasureAvailable(comboId As Integer) As Boolean
        Dim result As Boolean = True
        If comboId = 0 Then
            result = False
        Else
            Dim treasureList As Collection = Game.Catalog.Treasures

            For Each p As Treasure In treasureList

                If p.ilq = comboId AndAlso IsTreasureAcquired(p.ilo) = False Then
                    result = False
                    Exit For
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Sums ilu over combos of the given kind whose treasures, those with ilq equal to the combo's
    ''' ilr, are all acquired. Example: two Power combos with ilu 3 and 5, only the second complete,
    ''' give 5. A combo with no treasures counts as complete.
    ''' </summary>
    Public Function SumPerkBonus(kind As GameData.TreasureKind) As Integer
        Dim result As Integer = 0

        Dim combos As Collection = Game.Catalog.Combos
        Dim treasureList As Collection = Game.Catalog.Treasures
        For Each p As Combo In combos
            If p.ilt = kind Then
                Dim complete As Boolean = True
                For Each p2 As Treasure In treasureList
                    If p2.ilq = p.ilr Then
                        If IsTreasureAcquired(p2.ilo) = False Then
                            complete = False
                            Exit For
                        End If
                    End If
                Next

                If complete Then
                    result += p.ilu
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns False when the treasure has no record at all.
    ''' </summary>
    Public Function IsTreasureAcquired(treasureId As Integer) As Boolean
        Dim result As Boolean = False
        For Each p As TreasureState In treasures
            If p.TreasureId = treasureId Then
                result = p.Acquired
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the combo id when this treasure completes a set, and 0 otherwise. The landmark check
    ''' means each combo completes once, so a Resources combo pays through Game.Ledger.AddPrestige only once. A
    ''' treasure already held goes to Dice.ShowError and changes nothing.
    ''' </summary>
    Public Function AcquireTreasure(treasureId As Integer) As Integer
        Dim result As Integer = 0

        Dim exists As Boolean = False
        For Each p As TreasureState In treasures
            If p.TreasureId = treasureId Then
                exists = True
                Exit For
            End If
        Next

        ' The scan, not the key, detects an existing treasure, so a repeat goes to the error
        ' branch instead of making Add throw.
        If exists = False Then
            Dim state As New TreasureState("僕は王国行政官")
            state.TreasureId = treasureId
            state.Acquired = True
            treasures.Add(state, "ID" & state.TreasureId)

            Dim treasureInfo As Treasure = Game.Catalog.GetTreasure(treasureId)

            ' The new record is added before IsTreasureAvailable runs. That is what lets the
            ' treasure that finishes a set pass the check.
            If treasureInfo.ilq > 0 AndAlso IsTreasureAvailable(treasureInfo.ilq) AndAlso HasLandmark(treasureInfo.ilq) = False Then

                Call AddLandmark(treasureInfo.ilq)
                result = treasureInfo.ilq

                Dim comboInfo As Combo = Game.Catalog.GetCombo(treasureInfo.ilq)
                ' Only Resources combos pay at once. The other kinds take effect through
                ' SumPerkBonus when AddUnit and CreateItem run.
                If comboInfo.ilt = GameData.TreasureKind.Resources Then
                    Game.Ledger.AddPrestige(comboInfo.ilu)
                End If
            End If
        Else
            Dice.ShowError("財宝がかぶっている", CStr(treasureId), "", "", False, True)
        End If

        Return result
    End Function

    Public Function BuildTreasureReport() As ArrayList
        Dim result As New ArrayList
        Dim sites As Collection = Game.Catalog.Sites

        ' Only acquired treasures get rows, in the order they were added.
        For Each p As TreasureState In treasures
            If p.Acquired Then
                Dim row As New ListItem(20, False)

                Dim treasureInfo As Treasure = Game.Catalog.GetTreasure(p.TreasureId)
                row.Cell = treasureInfo.ilp

                ' The first site whose iff is this treasure supplies the name. When no site
                ' matches, that cell is not added.
                For Each p2 As Site In sites
                    If p2.iff = p.TreasureId Then
                        row.Cell = p2.ifc
                        Exit For
                    End If
                Next

                If treasureInfo.ilq > 0 Then
                    Dim comboInfo As Combo = Game.Catalog.GetCombo(treasureInfo.ilq)

                    ' Shows the combo name with the treasure's 1-based position and the combo's
                    ' size. Example: (2/3) for the second of three.
                    row.Cell = comboInfo.ils & "(" & GetTreasureIndexInCombo(treasureInfo.ilo) & "/" & CountTreasuresInCombo(treasureInfo.ilq) & ")"
                    row.Cell = Game.ItemNames.TreasureKindName(comboInfo.ilt) & comboInfo.ilu
                Else
                    row.Cell = "なし"
                    row.Cell = ""
                End If

                row.Cell = p.TreasureId

                result.Add(row)
            End If


        Next

        Return result

    End Function

    ''' <summary>
    ''' Counts catalog treasures whose ilq equals the value passed in. BuildTreasureReport passes a
    ''' treasure's ilq.
    ''' </summary>
    Private Function CountTreasuresInCombo(comboKind As GameData.TreasureKind) As Integer
        Dim result As Integer = 0
        Dim treasureList As Collection = Game.Catalog.Treasures
        For Each p As Treasure In treasureList
            Dim current As GameData.TreasureKind = p.ilq
            If comboKind = current Then
                result += 1
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the treasure among catalog treasures sharing its ilq,
    ''' counting up to and including itself. Example: combo treasures at catalog positions 2, 5 and
    ''' 9 give 2 for the one at 5.
    ''' </summary>
    Private Function GetTreasureIndexInCombo(treasureId As Integer) As Integer
        Dim result As Integer = 0

        Dim target As Treasure = Game.Catalog.GetTreasure(treasureId)

        Dim treasureList As Collection = Game.Catalog.Treasures
        For Each p As Treasure In treasureList
            Dim current As GameData.TreasureKind = p.ilq
            If target.ilq = current Then
                result += 1
            End If
            If p.ilo = treasureId Then
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' level becomes the initial DefeatCount. An existing trial is left unchanged.
    ''' </summary>
    Public Sub AddTrial(trialId As Integer, Optional level As Integer = 0)
        Dim exists As Boolean = False
        For Each p As Trial In trials
            If p.MonsterId = trialId Then
                exists = True
                Exit For
            End If
        Next
        If exists = False Then
            Dim entry As New Trial("僕は王国行政官")
            entry.MonsterId = trialId
            entry.DefeatCount = level
            trials.Add(entry, "ID" & entry.MonsterId)
        End If
    End Sub

    ''' <summary>
    ''' A missing key makes the lookup throw, and the Catch then creates the trial with DefeatCount
    ''' 1, so the first defeat is still counted once.
    ''' </summary>
    Public Sub IncrementTrial(trialId As Integer)
        Try
            DirectCast(trials("ID" & trialId), Trial).AddDefeats(1)
        Catch ex As Exception
            AddTrial(trialId, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when the monster lookup throws.
    ''' </summary>
    Public Function GetTrialName(trialId As Integer) As String
        Dim result As String = ""
        Try
            result = Game.Catalog.GetMonster(trialId).hqh
        Catch ex As Exception

        End Try
        Return result
    End Function

    Public Function BuildTrialReport() As ArrayList
        Dim result As New ArrayList

        For Each p As Trial In trials
            Dim row As New ListItem(30, False)

            Dim info As UnitInfo = Game.Catalog.GetMonster(p.MonsterId)

            row.Cell = info.hqh
            row.Cell = Game.ItemNames.MonsterKindName(info.hqr)
            row.Cell = p.DefeatCount

            ' Details appear only after more than 10 defeats. At exactly 10 the five cells still
            ' show the placeholder text.
            If p.DefeatCount > 10 Then
                row.Cell = info.hqi
                row.Cell = info.hqj
                row.Cell = info.hqk
                row.Cell = info.hql
                row.Cell = info.hqm
            Else
                row.Cell = "不明"
                row.Cell = "不明"
                row.Cell = "不明"
                row.Cell = "不明"
                row.Cell = "不明"
            End If

            row.Cell = p.MonsterId
            result.Add(row)
        Next

        Return result
    End Function

    Public Function SumDefeatCounts() As Integer
        Dim result As Integer = 0

        For Each p As Trial In trials
            result += p.DefeatCount
        Next

        Return result
    End Function

    ''' <summary>
    ''' A linear scan, so GetPerkCount can check for the perk before its keyed lookup, which would
    ''' throw on a missing key.
    ''' </summary>
    Public Function HasPerk(perk As GameData.PerkId) As Boolean
        Dim result As Boolean = False
        For Each p As PerkRecord In perks
            If p.Perk = perk Then
                result = True
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Adding a perk that is already held throws on the repeated key, and the empty Catch swallows
    ''' it, so a second call changes nothing.
    ''' </summary>
    Public Sub AddPerk(perk As GameData.PerkId)
        Dim record As New PerkRecord("僕は王国行政官")
        record.Perk = perk
        Try
            perks.Add(record, "ID" & CStr(record.Perk))

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' A perk that was never added makes the keyed lookup throw, and the call is silently ignored.
    ''' </summary>
    Public Sub IncrementPerk(perk As GameData.PerkId)
        Dim record As PerkRecord

        Try
            record = perks("ID" & CStr(perk))

            record.AddUses(1)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 for a perk that is not held. Otherwise it returns the record's UseCount, which the
    ''' unlock rules compare against 50, 100 or 25.
    ''' </summary>
    Public Function GetPerkCount(perk As GameData.PerkId) As Integer
        Dim result As Integer = 0

        If HasPerk(perk) Then
            result = DirectCast(perks("ID" & CStr(perk)), PerkRecord).UseCount
        End If

        Return result
    End Function

    ''' <summary>
    ''' Lists only held perks, in catalog order. ilc appears both near the front and as the last
    ''' cell.
    ''' </summary>
    Public Function BuildPerkReport() As ArrayList
        Dim skills As Collection = Game.Catalog.FormationSkills

        Dim result As New ArrayList
        For Each p As FormationSkill In skills
            If HasPerk(p.ilc) Then
                Dim row As New ListItem(20, False)
                row.Cell = 0
                row.Cell = p.ilc
                row.Cell = p.ild
                row.Cell = p.ile
                row.Cell = GetPerkCount(p.ilc)
                row.Cell = p.ilc
                result.Add(row)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' A perk without a Case gives an empty string. All three Luck tiers share one text.
    ''' </summary>
    Public Function GetPerkDescription(perk As GameData.PerkId) As String
        Dim result As String = ""

        Select Case perk
            Case GameData.PerkId.Attack25
                result = "攻撃力25％アップ"
            Case GameData.PerkId.Attack50
                result = "攻撃力50％アップ"
            Case GameData.PerkId.Attack100
                result = "攻撃力100％アップ"
            Case GameData.PerkId.Defense25
                result = "防御力25％アップ"
            Case GameData.PerkId.Defense50
                result = "防御力50％アップ"
            Case GameData.PerkId.Defense100
                result = "防御力100％アップ"
            Case GameData.PerkId.AmbushGuard20
                result = "不意打ち発生率20％ダウン"
            Case GameData.PerkId.AmbushGuard50
                result = "不意打ち発生率50％ダウン"
            Case GameData.PerkId.Stealth2
                result = "隠密の効果+2"
            Case GameData.PerkId.Stealth5
                result = "隠密の効果+5"
            Case GameData.PerkId.Resource2
                result = "資源獲得+2"
            Case GameData.PerkId.Resource5
                result = "資源獲得+5"
            Case GameData.PerkId.FoodFind1
                result = "食料発見時+1"
            Case GameData.PerkId.FoodFind2
                result = "食料発見時+2"
            Case GameData.PerkId.FoodSaving1
                result = "ターン終了時、食料消費-1"
            Case GameData.PerkId.FoodSaving2
                result = "ターン終了時、食料消費-2"
            Case GameData.PerkId.Surprise20
                result = "奇襲確率20％アップ"
            Case GameData.PerkId.Surprise50
                result = "奇襲確率50％アップ"
            Case GameData.PerkId.TrapTrigger40
                result = "罠を発動確率40％ダウン"
            Case GameData.PerkId.TrapTrigger80
                result = "罠を発動確率80％ダウン"
            Case GameData.PerkId.TrapEvade40
                result = "罠回避確率40％アップ"
            Case GameData.PerkId.TrapEvade80
                result = "罠回避確率80％アップ"
            Case GameData.PerkId.Rest20
                result = "休息の体力回復20％アップ"
            Case GameData.PerkId.Rest50
                result = "休息の体力回復50％アップ"
            Case GameData.PerkId.TileSearch1
                result = "タイル探索1％アップ"
            Case GameData.PerkId.TileSearch2
                result = "タイル探索2％アップ"
            Case GameData.PerkId.MazeSearch1
                result = "迷宮探索1％アップ"
            Case GameData.PerkId.MazeSearch2
                result = "迷宮探索2％アップ"
            Case GameData.PerkId.FormationExp2
                result = "陣形経験値+2"
            Case GameData.PerkId.FormationExp5
                result = "陣形経験値+5"
            Case GameData.PerkId.Luck1
                result = "運がよくなる"
            Case GameData.PerkId.Luck2
                result = "運がよくなる"
            Case GameData.PerkId.Luck3
                result = "運がよくなる"

            Case GameData.PerkId.MoveCost1
                result = "タイル移動コスト-1"
            Case GameData.PerkId.MoveCost2
                result = "タイル移動コスト-2"

            Case GameData.PerkId.HorseFind3
                result = "馬車馬発見確率+3％"
            Case GameData.PerkId.HorseFind10
                result = "馬車馬発見確率+10％"
            Case GameData.PerkId.ForestSearch1
                result = "森林タイル探索+1"
            Case GameData.PerkId.ForestSearch3
                result = "森林タイル探索+3"
            Case GameData.PerkId.Encounter1
                result = "モンスター遭遇率-1"
            Case GameData.PerkId.Encounter2
                result = "モンスター遭遇率-2"
            Case GameData.PerkId.Encounter3
                result = "モンスター遭遇率-3"

            Case GameData.PerkId.BattleFood20
                result = "戦闘後、食料獲得確率+20％"
            Case GameData.PerkId.BattleFood50
                result = "戦闘後、食料獲得確率+50％"
            Case GameData.PerkId.BattleResource20
                result = "戦闘後、資源獲得確率+20％"
            Case GameData.PerkId.BattleResource50
                result = "戦闘後、資源獲得確率+50％"
            Case GameData.PerkId.Critical10
                result = "攻撃時、必殺確率+10％"
            Case GameData.PerkId.Critical30
                result = "攻撃時、必殺確率+30％"
            Case GameData.PerkId.Accuracy20
                result = "攻撃の命中+20"
            Case GameData.PerkId.Accuracy40
                result = "攻撃の命中+40"
            Case GameData.PerkId.Capacity50
                result = "資源所持+50"
            Case GameData.PerkId.Capacity150
                result = "資源所持+150"
        End Select

        Return result
    End Function

    ''' <summary>
    ''' kind is used directly as the stat index, so a StatKind value of 20 or more is dropped by
    ''' IncreaseStat.
    ''' </summary>
    Public Sub SetStat(kind As GameData.StatKind, amount As Integer)
        IncreaseStat(kind, amount)
    End Sub

    ''' <summary>
    ''' A StatKind value of 20 or more reads 0 through the default property.
    ''' </summary>
    Public Function GetStat(kind As GameData.StatKind) As Integer
        Return Me(kind)
    End Function

    ''' <summary>
    ''' Writes perk into the unit's slot through the Unit default indexer, then counts one use of
    ''' it. For an unknown id the blank Unit from FindUnit takes the write, and the use is still
    ''' counted. If the write throws, no use is counted.
    ''' </summary>
    Public Sub SetItemPerk(unitId As Integer, perk As GameData.PerkId, slot As Integer)
        Try
            FindUnit(unitId)(slot) = perk

            IncrementPerk(perk)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads slots 0 to 5 of the unit and adds each slot's value for the category, so bonuses stack
    ''' across slots. Example: Rest20 and Rest50 in two slots give 7, which ProcessTurnEnd turns
    ''' into a heal rate of 1.7.
    ''' </summary>
    Public Function CalculatePerkBonus(unitId As Integer, category As GameData.PerkCategory) As Integer
        Dim total As Integer

        Dim owner As Unit = FindUnit(unitId)

        total = 0

        ' An unknown unit id reads the slots of FindUnit's blank Unit.
        For i As Integer = 0 To 5
            Dim perk As GameData.PerkId = owner(i)

            Select Case category
                Case GameData.PerkCategory.Attack
                    If perk = GameData.PerkId.Attack25 Then
                        total += 25
                    ElseIf perk = GameData.PerkId.Attack50 Then
                        total += 50
                    ElseIf perk = GameData.PerkId.Attack100 Then
                        total += 100
                    End If
                Case GameData.PerkCategory.FoodSaving
                    If perk = GameData.PerkId.FoodSaving1 Then
                        total += 1
                    ElseIf perk = GameData.PerkId.FoodSaving2 Then
                        total += 2
                    End If
                Case GameData.PerkCategory.Defense
                    If perk = GameData.PerkId.Defense25 Then
                        total += 25
                    ElseIf perk = GameData.PerkId.Defense50 Then
                        total += 50
                    ElseIf perk = GameData.PerkId.Defense100 Then
                        total += 100
                    End If
                Case GameData.PerkCategory.FormationExp
                    If perk = GameData.PerkId.FormationExp2 Then
                        total += 2
                    ElseIf perk = GameData.PerkId.FormationExp5 Then
                        total += 5
                    End If
                Case GameData.PerkCategory.FoodFind
                    If perk = GameData.PerkId.FoodFind1 Then
                        total += 1
                    ElseIf perk = GameData.PerkId.FoodFind2 Then
                        total += 2
                    End If
                Case GameData.PerkCategory.AmbushGuard
                    If perk = GameData.PerkId.AmbushGuard20 Then
                        total += 2
                    ElseIf perk = GameData.PerkId.AmbushGuard50 Then
                        total += 5
                    End If
                Case GameData.PerkCategory.Surprise
                    If perk = GameData.PerkId.Surprise20 Then
                        total += 2
                    ElseIf perk = GameData.PerkId.Surprise50 Then
                        total += 5
                    End If
                Case GameData.PerkCategory.Luck
                    If perk = GameData.PerkId.Luck1 Then
                        total += 1
                    ElseIf perk = GameData.PerkId.Luck2 Then
                        total += 2
                    ElseIf perk = GameData.PerkId.Luck3 Then
                        total += 3
                    End If
                Case GameData.PerkCategory.MazeSearch
                    If perk = GameData.PerkId.MazeSearch1 Then
                        total += 1
                    ElseIf perk = GameData.PerkId.MazeSearch2 Then
                        total += 2
                    End If
                Case GameData.PerkCategory.MoveCost
                    If perk = GameData.PerkId.MoveCost1 Then
                        total += 1
                    ElseIf perk = GameData.PerkId.MoveCost2 Then
                        total += 2
                    End If
                Case GameData.PerkCategory.Rest
                    If perk = GameData.PerkId.Rest20 Then
                        total += 2
                    ElseIf perk = GameData.PerkId.Rest50 Then
                        total += 5
                    End If
                Case GameData.PerkCategory.Resource
                    If perk = GameData.PerkId.Resource2 Then
                        total += 2
                    ElseIf perk = GameData.PerkId.Resource5 Then
                        total += 5
                    End If
                Case GameData.PerkCategory.Stealth
                    If perk = GameData.PerkId.Stealth2 Then
                        total += 2
                    ElseIf perk = GameData.PerkId.Stealth5 Then
                        total += 5
                    End If
                Case GameData.PerkCategory.TileSearch
                    If perk = GameData.PerkId.TileSearch1 Then
                        total += 1
                    ElseIf perk = GameData.PerkId.TileSearch2 Then
                        total += 2
                    End If
                Case GameData.PerkCategory.TrapTrigger
                    If perk = GameData.PerkId.TrapTrigger40 Then
                        total += 4
                    ElseIf perk = GameData.PerkId.TrapTrigger80 Then
                        total += 8
                    End If
                Case GameData.PerkCategory.TrapEvade
                    If perk = GameData.PerkId.TrapEvade40 Then
                        total += 4
                    ElseIf perk = GameData.PerkId.TrapEvade80 Then
                        total += 8
                    End If
                Case GameData.PerkCategory.HorseFind
                    If perk = GameData.PerkId.HorseFind3 Then
                        total += 3
                    ElseIf perk = GameData.PerkId.HorseFind10 Then
                        total += 10
                    End If
                Case GameData.PerkCategory.ForestSearch
                    If perk = GameData.PerkId.ForestSearch1 Then
                        total += 1
                    ElseIf perk = GameData.PerkId.ForestSearch3 Then
                        total += 3
                    End If
                Case GameData.PerkCategory.Encounter
                    If perk = GameData.PerkId.Encounter2 Then
                        total += 2
                    ElseIf perk = GameData.PerkId.Encounter1 Then
                        total += 1
                    ElseIf perk = GameData.PerkId.Encounter3 Then
                        total += 3
                    End If
                Case GameData.PerkCategory.BattleFood
                    If perk = GameData.PerkId.BattleFood20 Then
                        total += 2
                    ElseIf perk = GameData.PerkId.BattleFood50 Then
                        total += 5
                    End If
                Case GameData.PerkCategory.BattleResource
                    If perk = GameData.PerkId.BattleResource20 Then
                        total += 2
                    ElseIf perk = GameData.PerkId.BattleResource50 Then
                        total += 5
                    End If
                Case GameData.PerkCategory.Critical
                    If perk = GameData.PerkId.Critical10 Then
                        total += 10
                    ElseIf perk = GameData.PerkId.Critical30 Then
                        total += 30
                    End If
                Case GameData.PerkCategory.Accuracy
                    If perk = GameData.PerkId.Accuracy20 Then
                        total += 20
                    ElseIf perk = GameData.PerkId.Accuracy40 Then
                        total += 40
                    End If
                Case GameData.PerkCategory.Capacity
                    If perk = GameData.PerkId.Capacity50 Then
                        total += 50
                    ElseIf perk = GameData.PerkId.Capacity150 Then
                        total += 150
                    End If

            End Select
        Next

        Return total
    End Function

    ''' <summary>
    ''' Builds a text listing of stages 1 to 30 with their sites, treasures and combos, then marks
    ''' each combo as discoverable or not. The result replaces the clipboard contents.
    ''' </summary>
    Public Sub ExportRosterText()
        Dim sites As Collection = Game.Catalog.Sites

        Dim report As String = ""

        For stageId As Integer = 1 To 30

            Dim stageInfo As Stage = Game.Catalog.GetStage(stageId)

            report &= "ID = " & stageId & " " & Game.AreaMap.GetAreaName(stageId) & " Limit " & stageInfo.idd & vbCrLf & vbCrLf

            For Each p As Site In sites
                If p.ife = stageId Then
                    Dim treasureInfo As Treasure = Game.Catalog.GetTreasure(p.iff)

                    If treasureInfo.ilq > 0 Then
                        Dim comboInfo As Combo = Game.Catalog.GetCombo(treasureInfo.ilq)

                        report &= p.ifc & "(" & p.ifb & ") 財宝 " & treasureInfo.ilp & "(" & treasureInfo.ilo & ") Combo " & comboInfo.ils & "(" & comboInfo.ilr & ") " & Game.ItemNames.TreasureKindName(comboInfo.ilt) & "+" & comboInfo.ilu & vbCrLf
                    Else
                        report &= p.ifc & "(" & p.ifb & ") 財宝 " & treasureInfo.ilp & "(" & treasureInfo.ilo & ") Combo なし" & vbCrLf
                    End If
                End If
            Next

            report &= vbCrLf
        Next

        report &= vbCrLf

        Dim combos As Collection = Game.Catalog.Combos

        For Each comboInfo As Combo In combos
            Dim discoverable As Boolean = True
            For Each p As Site In sites
                If Game.Catalog.GetTreasure(p.iff).ilq = comboInfo.ilr Then
                    ' A combo counts as not discoverable as soon as one of its treasures sits at a
                    ' site whose stage idd tests true.
                    If Game.Catalog.GetStage(p.ife).idd Then
                        discoverable = False
                        Exit For
                    End If
                End If
            Next
            If discoverable Then
                report &= comboInfo.ilr & " " & Game.ItemNames.TreasureKindName(comboInfo.ilt) & "+" & comboInfo.ilu & "は発見可能" & vbCrLf
            Else
                report &= comboInfo.ilr & " " & Game.ItemNames.TreasureKindName(comboInfo.ilt) & "+" & comboInfo.ilu & "は発見不可" & vbCrLf
            End If
        Next

        Clipboard.Clear()
        Clipboard.SetText(report)
    End Sub

    ''' <summary>
    ''' Writes per-definition stat ranges and cost ratios to the clipboard. Max figures use level 10
    ''' and Init figures use level 0.
    ''' </summary>
    Public Sub ExportUnitStats()
        Dim report As String = ""
        Dim definitions As Collection = Game.Catalog.UnitDefinitions

        ' Groups definitions by ikj from 1 to 5. A definition with any other ikj is left out.
        For population As Integer = 1 To 5
            For Each p As UnitDefinition In definitions
                If p.ikj = population Then
                    Dim maxValues(Game.ItemNames.LastUnitStat) As Integer

                    Dim i As Integer

                    For i = Game.ItemNames.FirstUnitStat To Game.ItemNames.LastUnitStat
                        maxValues(i) = CalculateStat(p.ikh, i, 10)
                    Next

                    Dim text As String = "ID" & p.ikh & " " & p.iki & " Count = " & p.ikj & " Rank = " & p.iky & " Cost = " & p.iks & vbCrLf
                    For i = Game.ItemNames.FirstUnitStat To Game.ItemNames.LastUnitStat
                        Dim initValue As Integer = CalculateStat(p.ikh, i, 0)
                        text &= Game.ItemNames.UnitStatName(i) & " Max = " & maxValues(i) & "(+" & maxValues(i) - initValue & ") Init = " & initValue & " "

                        ' Adds a line break after stat index 3, splitting each definition's stats
                        ' over two lines.
                        If i = 3 Then
                            text &= vbCrLf
                        End If
                    Next

                    ' Divides by ikj + 1, the upkeep divisor ProcessTurnEnd uses. Integer division
                    ' truncates, so turnMax and turnMin can be 0.
                    Dim turnMax As Integer = maxValues(2) \ (p.ikj + 1)
                    Dim turnMin As Integer = CalculateStat(p.ikh, GameData.UnitStatKind.Stamina, 0) \ (p.ikj + 1)

                    report &= text & vbCrLf & "Turn Max = " & turnMax & " Min = " & turnMin & vbCrLf

                    report &= "TurnCost Max = " & Math.Round(p.iks / turnMax, 2) & " Min = " & Math.Round(p.iks / turnMin, 2) & vbCrLf
                    report &= "MPCost Max = " & Math.Round(p.iks / maxValues(1), 2) & " Min = " & Math.Round(p.iks / p.ikn, 2) & vbCrLf
                    report &= "TotalCost Max = " & Math.Round(p.iks / (maxValues(1) * turnMax), 2) & " Min = " & Math.Round(p.iks / (p.ikn * turnMin), 2) & vbCrLf
                    report &= "戦闘CP Max = " & Math.Round(p.iks / maxValues(3), 2) & " Min = " & Math.Round(p.iks / p.ikp, 2) & vbCrLf
                    report &= "探索CP Max = " & Math.Round(p.iks / maxValues(4), 2) & " Min = " & Math.Round(p.iks / p.ikq, 2) & vbCrLf & vbCrLf
                End If
            Next
        Next

        Clipboard.Clear()
        Clipboard.SetText(report)
    End Sub

    ''' <summary>
    ''' Like ExportUnitStats, but covers every definition in catalog order, one block each, and also
    ''' adds total and power figures.
    ''' </summary>
    Public Sub ExportActionStats()
        Dim definitions As Collection = Game.Catalog.UnitDefinitions

        Dim report As String = ""

        For Each unitDef As UnitDefinition In definitions
            Dim minValues(Game.ItemNames.LastUnitStat) As Integer
            Dim maxValues(Game.ItemNames.LastUnitStat) As Integer

            report &= unitDef.iki & " Cost = " & unitDef.iks & " Rank = " & unitDef.iky & " Person = " & unitDef.ikj & vbCrLf & vbCrLf

            Dim i As Integer
            For i = Game.ItemNames.FirstUnitStat To Game.ItemNames.LastUnitStat
                minValues(i) = CalculateStat(unitDef.ikh, i, 0)
                maxValues(i) = CalculateStat(unitDef.ikh, i, 10)

                ' For stat index 3 with ikx above 0, the level-10 figure gains 4 * iky, the same
                ' form as CalculateStat's building term at building level 4. The line is then
                ' marked with *.
                If i = 3 AndAlso unitDef.ikx > 0 Then
                    maxValues(i) += 4 * unitDef.iky
                End If

                Dim line As String = Game.ItemNames.UnitStatName(i) & " Lv0 = " & minValues(i) & " Lv10 = " & maxValues(i) & " +" & maxValues(i) - minValues(i)
                If i = 3 Then
                    If unitDef.ikx > 0 Then
                        line = line & " *"
                    End If
                End If

                report &= line & vbCrLf
            Next

            Dim turnMin As Integer = minValues(2) \ (unitDef.ikj + 1)
            Dim turnMax As Integer = maxValues(2) \ (unitDef.ikj + 1)

            report &= "turn Min = " & turnMin & " Max = " & turnMax & vbCrLf

            Dim totalMin As Integer = turnMin * minValues(1)
            Dim totalMax As Integer = turnMax * maxValues(1)
            report &= "total Min = " & totalMin & " Max = " & totalMax & vbCrLf

            Dim actionCpMin As Double = Math.Round(unitDef.iks / totalMin, 2)
            Dim actionCpMax As Double = Math.Round(unitDef.iks / totalMax, 2)

            report &= "ActionCP Min = " & actionCpMin & " Max = " & actionCpMax & vbCrLf


            Dim powerMin As Integer = minValues(3) * unitDef.ikj
            ' Computed in Double and rounded to an Integer when stored. Example: stat 20, ikj 2
            ' and iky 3 give 20 * 2 * 1.6 * 1.75 = 112.
            Dim powerMax As Integer = maxValues(3) * unitDef.ikj * (1 + unitDef.iky / 5) * 1.75
            report &= "戦闘力 Min = " & powerMin & " Max = " & powerMax & vbCrLf

            Dim powerCpMin As Double = Math.Round(unitDef.iks / powerMin, 2)
            Dim powerCpMax As Double = Math.Round(unitDef.iks / powerMax, 2)
            report &= "戦闘力CP Min = " & powerCpMin & " Max = " & powerCpMax & vbCrLf

            report &= "===============================" & vbCrLf & vbCrLf
        Next

        Clipboard.Clear()
        Clipboard.SetText(report)
    End Sub
End Class
