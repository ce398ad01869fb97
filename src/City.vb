' Keeps a city's live state and the rules that act on it: a grid of up to nine district cards, the
' building plots (facilities) inside them, a list of chosen policies and a point counter. Catalog
' data from Game.Catalog is looked up on each call and never copied. Stock and money are checked
' and spent through Game.Ledger and Game.TradeRoutes. StartNewGame or Deserialize fills the lists;
' ApplyPrisonBonus recalculates the per-plot CrimeRate and Points; build, upgrade, repair and
' demolish actions change facilities in place. Most read-outs count a building at Level minus one
' while BuildTurnsLeft is above zero, so a building being upgraded keeps working at its old level.
Partial Public Class City
    ''' <summary>
    ''' Only Running is referenced, in BuildWarnings, where an Integer argument is compared with it;
    ''' by default numbering Idle is 0, Running 1 and Done 2.
    ''' </summary>
    Private Enum Phase
        Idle
        Running
        Done
    End Enum
    ''' <summary>
    ''' RecalculateStats passes the plain integers 0 to 3 as a Direction, so these four members in
    ''' this order, Up 0, Right 1, Left 2, Down 3, are what make that loop visit every side of a
    ''' district.
    ''' </summary>
    Public Enum Direction
        Up '上
        Right '右
        Left '左
        Down '下
    End Enum

    ''' <summary>
    ''' Cards are keyed "ID" &amp; Card.Id; GetCard and IsCardActive use the key, while lookups by
    ''' section (GetCardId, GetDistrictOf, GetZoning) scan the list and take the first match.
    ''' </summary>
    Private cardList As New Collection '地区情報リスト
    ''' <summary>
    ''' Facilities are keyed "ID" &amp; Facility.Id, with Ids handed out by NextFacilityId; FindNext
    ''' also reads this collection by 1-based position, so its order matters for the hotkey search.
    ''' </summary>
    Private facilityList As New Collection '施設情報リスト
    ''' <summary>
    ''' Policies are keyed "ID" &amp; BuildingId, both in Deserialize and in AddPolicyOptions; a
    ''' second Add under the same key makes Collection.Add throw, which is why AddPolicyOptions
    ''' checks IsPolicyChosen before adding.
    ''' </summary>
    Private policyList As New Collection '適用リスト
    ''' <summary>
    ''' Backing store for Points, built with the same constant string every Card, Facility and
    ''' Policy constructor in this class receives; ClearAll sets it back to 0.
    ''' </summary>
    Private pointCounter As New Counter("僕は王国行政官", 0, "")
    ''' <summary>
    ''' Reads go through CInt on the counter's value. Serialize bypasses this property and writes
    ''' the counter's raw value into its string array.
    ''' </summary>
    Public Property Points() As Integer
        Get
            Points = CInt(pointCounter.GetValue())
        End Get
        Set(ByVal value As Integer)
            pointCounter.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Empties all three collections and zeroes the points, so that Deserialize and StartNewGame
    ''' can add items under "ID" keys that already existed without Collection.Add throwing.
    ''' </summary>
    Private Sub ClearAll()
        cardList.Clear()
        facilityList.Clear()
        policyList.Clear()
        pointCounter.SetValue(0)
    End Sub
    '================================================================================
    '　説　明：都市リストを保存用に書き出す
    '　引　数：なし()
    '　戻り値：保存用に書き出した都市リスト(String)
    '--------------------------------------------------------------------------------
    Public Function Serialize() As String
        ' The saved text has four parts joined by "/": cards, facilities, policies and points,
        ' e.g. "c1:c2/f1:f2:f3/p1/42". Inside a part each item's string is followed by ":" and the
        ' whole part is then passed through Dice.CutLast. An item string that itself contains "/"
        ' or ":" would be split apart again by Deserialize, so SaveString, Facility.Serialize and
        ' Policy.Serialized must not produce those characters.
        Dim parts(3) As String '各リスト用配列(0:地区,1:施設,2:適用リスト,3:ポイント)

        '地区
        For Each c As Card In cardList
            parts(0) = parts(0) & c.SaveString & ":"
            ' Setting the loop variable to Nothing only clears the local reference; the card stays
            ' in cardList.
            c = Nothing
        Next
        parts(0) = Dice.CutLast(parts(0))

        '施設
        For Each f As Facility In facilityList
            parts(1) = parts(1) & f.Serialize() & ":"
            f = Nothing
        Next
        parts(1) = Dice.CutLast(parts(1))

        '施設:適用リスト(建設設定)
        For Each p As Policy In policyList
            parts(2) = parts(2) & p.Serialized & ":"
            p = Nothing
        Next
        parts(2) = Dice.CutLast(parts(2))

        'ポイント
        parts(3) = pointCounter.GetValue()
        ' Join puts "/" between all four slots even when a list is empty, so an empty city still
        ' yields three separators before the points.
        Serialize = Join(parts, "/")
    End Function

    '================================================================================
    '　説　明：都市リストを復元
    '　引　数：保存データ(String)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub Deserialize(ByVal data As String)
        ' Each part is optional and read only if present, e.g. "a:b" restores two cards and leaves
        ' facilities, policies and points at their cleared state. An empty string splits into one
        ' empty part, so nothing is added and points stay 0.
        Dim parts() As String = data.Split("/") 'リストごとに分割
        Dim i As Integer '繰り返し用

        'リストをクリア
        ClearAll()

        '地区があるならば
        If UBound(parts) >= 0 AndAlso parts(0) <> "" Then
            Dim ar() As String = parts(0).Split(":") '配列化
            '各要素の復元
            For i = 0 To ar.Length - 1
                Dim c As Card = New Card("僕は王国行政官", ar(i))
                ' Cards are rebuilt from their saved strings and keyed by their restored Id, so
                ' two saved cards with the same Id make Collection.Add throw and stop the load
                ' part way.
                cardList.Add(c, "ID" & c.Id)
            Next
        End If
        '施設があるならば
        If UBound(parts) >= 1 AndAlso parts(1) <> "" Then
            Dim ar() As String = parts(1).Split(":") '配列化
            '各要素の復元
            For i = 0 To ar.Length - 1
                Dim f As Facility = New Facility("僕は王国行政官", ar(i))
                ' Facility keys come from the restored Ids, not from NextFacilityId, so gaps in
                ' saved Ids stay as they are and are refilled later by NextFacilityId.
                facilityList.Add(f, "ID" & f.Id)
            Next
        End If
        '適用リストがあるならば
        If UBound(parts) >= 2 AndAlso parts(2) <> "" Then
            Dim ar() As String = parts(2).Split(":") '配列化
            '各要素の復元
            For i = 0 To ar.Length - 1
                Dim tekiyou As Policy = New Policy("僕は王国行政官", ar(i))
                ' Policies are keyed by BuildingId, the same key AddPolicyOptions uses, so a
                ' restored policy blocks a later duplicate from being added for the same building.
                policyList.Add(tekiyou, "ID" & tekiyou.BuildingId)
            Next
        End If

        'ポイント
        If UBound(parts) >= 3 Then
            ' CInt throws on a non-numeric fourth part; because cards, facilities and policies
            ' were already restored by then, they remain loaded when that happens.
            pointCounter.SetValue(CInt(parts(3)))
        End If
    End Sub
    '================================================================================
    '　説　明：一日ごとの処理
    '　引　数：通知リスト(Collection)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub ApplyPrisonBonus(ByRef list As Collection)
        '刑務所があるならば
        If Game.Ledger.CurrentMonth = 1 AndAlso GetMaxLevel(GameData.BuildingKind.prison) > 0 Then
            ' The bonus applies only when the ledger's month is 1 and at least one prison is
            ' operating; it is ten per level of the highest-level prison, e.g. a level 3 prison
            ' adds 30 through AddKnowledge and posts a matching report. Whatever the month, every
            ' call then reruns RecalculateStats and stores CalculateScore into Points, so this is
            ' the point where per-plot values and points catch up with changes made since the last
            ' call.
            Dim number As Integer = GetMaxLevel(GameData.BuildingKind.prison)
            Game.Ledger.AddKnowledge(number * 10)
            Game.AddReport(list, "prisonbonus", number * 10, "刑務所があるため" & number * 10 & "王国ポイントをもらいました", False, 0, "ffff00")
        End If

        '使用可能行動力の更新
        RecalculateStats()
        '建設可能上限数の更新
        Points = CalculateScore()
    End Sub
    '================================================================================
    '　説　明：施設の維持費の合計
    '　引　数：なし()
    '　戻り値：維持費の合計(Integer)
    '--------------------------------------------------------------------------------
    Public Function BuildingUpkeep() As Integer
        ' Sums catalog upkeep over every plot with a building, looked up by building kind (hzg) at
        ' the effective level. A building still in its first construction is counted at level 0,
        ' which adds only what a catalog row with hzj 0 supplies, or 0 when there is none. With no
        ' facilities the function value stays at its default of 0.
        For Each f As Facility In facilityList
            If f.BuildingId > 0 Then
                Dim level As Integer = f.Level
                If f.BuildTurnsLeft > 0 Then level -= 1

                Dim shisetsu As Building = Game.Catalog.GetBuilding(f.BuildingId)
                BuildingUpkeep += GetBuildingUpkeep(shisetsu.hzg, level)
            End If
        Next
    End Function
    '================================================================================
    '　説　明：住民の市民になれる可能率(0～50)
    '　引　数：施設ID(Integer)
    '　戻り値：市民になれる可能率(Integer)
    '--------------------------------------------------------------------------------
    Private Function GetCitizenChance(ByVal ID As Integer) As Integer
        ' Starts from 50 and, when the building row at the effective level has hzi above 0, adds
        ' Fix(workers / hzi * 50) using floating division. Example: hzi 10 and 4 workers give 4 /
        ' 10 * 50 = 20, so the result is 70; 10 workers give 100. Plots without a building return
        ' 50.
        Dim kakuritsu As Integer = 50
        With GetFacilityById(ID)
            If .BuildingId > 0 Then
                Dim level As Integer = .Level
                If .BuildTurnsLeft > 0 Then level -= 1

                Dim shisetsu As Building = Game.Catalog.GetBuilding(.BuildingId)
                Dim s_data As Building = FindBuilding(shisetsu.hzg, level)
                If s_data.hzi > 0 Then
                    Dim zipno As Integer = Game.Populace.Workers(ID)
                    kakuritsu += Fix(zipno / s_data.hzi * 50)
                End If
            End If
        End With
        GetCitizenChance = kakuritsu
    End Function
    '================================================================================
    '　説　明：施設の維持費を取得
    '　引　数：施設種類(BuildingKind),レベル(Integer)
    '　戻り値：維持費(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetBuildingUpkeep(ByVal type As GameData.BuildingKind, ByVal level As Integer) As Integer
        ' Returns hze of the first catalog Building whose hzg and hzj match the kind and level, or
        ' 0 when no row matches, so levels outside the catalog cost nothing.
        GetBuildingUpkeep = 0
        For Each shisetsu As Building In Game.Catalog.Buildings
            If shisetsu.hzg = type AndAlso shisetsu.hzj = level Then
                GetBuildingUpkeep = shisetsu.hze
                Exit For
            End If
        Next
    End Function
    '================================================================================
    '　説　明：市民になれる住民のリストを作成
    '　引　数：リスト(ArrayList)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub FillUpkeepRows(ByRef list As ArrayList)
        ' Appends to the caller's list without clearing it, one row per plot whose upkeep at the
        ' effective level is above 0. Cells are building name, effective level, a location text of
        ' district name plus "地区", plot and "番地", and the upkeep amount. GetBuildingUpkeep is
        ' called twice per row and gives the same value both times.
        For Each f As Facility In facilityList
            If f.BuildingId > 0 Then
                Dim level As Integer = f.Level
                If f.BuildTurnsLeft > 0 Then level -= 1

                '文字化
                Dim shisetsu As Building = Game.Catalog.GetBuilding(f.BuildingId)
                If GetBuildingUpkeep(shisetsu.hzg, level) > 0 Then
                    Dim gr As ListItem = New ListItem(20, False)
                    With gr
                        .Cell(0) = Game.ItemNames.BuildingName(shisetsu.hzg)
                        .Cell(1) = level
                        .Cell(2) = GetDistrictName(f.Section) & "地区" & f.Plot & "番地"
                        .Cell(3) = GetBuildingUpkeep(shisetsu.hzg, level)
                    End With
                    list.Add(gr)
                End If
            End If
        Next
    End Sub
    '================================================================================
    '　説　明：１ターン使用可能行動力
    '　引　数：なし()
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub RecalculateStats()
        ' Works in four passes. First each district gets a base from how many of its up to four
        ' neighbours are active (0 to 4 map to 0, 2, 3, 4, 5). Then held projects subtract a
        ' city-wide amount, guard buildings subtract and casinos add per section. Last each plot's
        ' CrimeRate becomes its section value plus the plot rule's hyt plus the building's
        ' ActionBonus, never below 1. Example: section 5 with four active neighbours is 5;
        ' assembly and famous_philosopher make it 0; a level 2 guard_branch there gives -2; hyt 3
        ' and ActionBonus 0 give 1.
        Dim c_list As Collection = Game.Catalog.Districts '地形リスト
        ' The array has Count + 1 slots, indexes 0 to Count, so it can be indexed directly by hzl
        ' and by Facility.Section; both must lie between 0 and the district count or an index
        ' error is thrown. Slot 0 is skipped by the two subtraction loops, which start at 1.
        Dim c() As Integer = New Integer(c_list.Count) {} '各地区の使用可能数リスト
        Dim i As Integer '繰り返し用

        '各地形の地区数だけ繰り返し
        For Each chikei As District In c_list
            Dim kaisuu As Integer = 0 '隣接数

            'すべての方向を調べる
            Dim n As Integer = 0
            ' n runs 0, 1, 2, 3 and is converted to Direction, so each of the four sides is tried
            ' once; off-grid sides come back as 0 and are skipped.
            Do
                '隣接地区IDを取得
                Dim zone As Integer = GetAdjacentCell(chikei.hzl, n)

                'その地区があるならば
                If zone > 0 Then
                    '整備済みならば
                    If IsCardActive(GetCardId(zone)) = True Then
                        ' A neighbour counts only if the card found for its section is active;
                        ' sections without a card give card Id 0, and IsCardActive returns False
                        ' for that.
                        kaisuu += 1
                    End If
                End If
                n += 1
            Loop Until n = 4

            '使用可能数を求める
            Dim tekiyou As Integer = 0
            ' Four active neighbours give 5 and one gives 2; an isolated district gets 0 here and
            ' relies on the final clamp to reach 1.
            Select Case kaisuu
                Case 1
                    tekiyou += 2
                Case 2
                    tekiyou += 3
                Case 3
                    tekiyou += 4
                Case 4
                    tekiyou += 5
                Case 0

            End Select

            c(chikei.hzl) = tekiyou
        Next

        '所持アイテムによる数値を検索
        Dim plus As Integer = 0
        ' The four project bonuses add up, so holding all of them removes 14 from every district,
        ' e.g. a base of 5 becomes -9 before building effects.
        If Game.Ledger.HasProject(GameData.ItemKind.assembly) Then plus += 2 '集会所
        If Game.Ledger.HasProject(GameData.ItemKind.mirror_of_dimensions) Then plus += 4 '次元の鏡
        If Game.Ledger.HasProject(GameData.ItemKind.famous_philosopher) Then plus += 3 '高名な哲学者
        If Game.Ledger.HasProject(GameData.ItemKind.master_architect) Then plus += 5

        '使用可能数から引き算
        For i = 1 To c.Count - 1
            c(i) -= plus
        Next


        '各施設からの数値を設定
        For Each shisetsu As Facility In facilityList
            If shisetsu.BuildingId > 0 Then
                Dim t As GameData.BuildingKind = Game.Catalog.GetBuilding(shisetsu.BuildingId).hzg
                Dim level As Integer = shisetsu.Level
                If shisetsu.BuildTurnsLeft > 0 Then level -= 1

                ' Each guard_branch, guard_tower and guard_gate lowers only its own section, by
                ' one per effective level; a casino raises its section by a flat 3 at any level,
                ' even while still in its first construction; each guard_hq lowers every section
                ' by twice its level, so two of them stack.
                Select Case t
                    Case GameData.BuildingKind.guard_branch
                        c(shisetsu.Section) -= level * 1
                    Case GameData.BuildingKind.guard_tower
                        c(shisetsu.Section) -= level * 1
                    Case GameData.BuildingKind.guard_gate
                        c(shisetsu.Section) -= level * 1
                    Case GameData.BuildingKind.casino
                        c(shisetsu.Section) += 3
                    Case GameData.BuildingKind.guard_hq
                        '全地区から引く
                        For i = 1 To c.Count - 1
                            c(i) -= 2 * level
                        Next
                End Select
            End If
        Next

        '各施設の使用可能行動力を設定
        For Each shisetsu As Facility In facilityList
            ' Covers empty plots as well; the plot rule is taken from the section's current
            ' project and the plot number, and GetPlotRule reports an error when no rule matches.
            Dim tochi As UpgradeRule = GetPlotRule(GetDistrictOf(shisetsu.Section), shisetsu.Plot) '土地数値取得

            '建設しているならば建物の数値も加える
            If shisetsu.BuildingId > 0 Then
                Dim sisetsu_data As Building = Game.Catalog.GetBuilding(shisetsu.BuildingId)
                ' The building's ActionBonus is added on top of the section and plot values, e.g.
                ' section 0 + hyt 2 + ActionBonus 3 gives 5.
                shisetsu.CrimeRate = c(shisetsu.Section) + tochi.hyt + sisetsu_data.ActionBonus
            Else
                shisetsu.CrimeRate = c(shisetsu.Section) + tochi.hyt
            End If

            '基本の使用可能行動力は1とする
            If shisetsu.CrimeRate < 1 Then shisetsu.CrimeRate = 1
        Next
    End Sub
    '================================================================================
    '　説　明：番地の土地データを取得
    '　引　数：計画ID(Integer),番地(Integer)
    '　戻り値：土地データ(UpgradeRule)
    '--------------------------------------------------------------------------------
    Private Function GetPlotRule(ByVal Index As Integer, ByVal zone As Integer) As UpgradeRule
        ' Returns the first UpgradeRule whose hyo and hyp equal the project Id and plot, starting
        ' from a new UpgradeRule. The error check relies on that unmatched default having hyo 0,
        ' so a project Id of 0 also triggers Dice.ShowError with both keys.
        GetPlotRule = New UpgradeRule
        For Each td As UpgradeRule In Game.Catalog.UpgradeRules
            With td
                If .hyo = Index AndAlso .hyp = zone Then
                    GetPlotRule = td
                    Exit For
                End If
            End With
        Next

        If GetPlotRule.hyo = 0 Then Dice.ShowError(Index, zone, "", "", False, True)
    End Function
    '================================================================================
    '　説　明：土地データに空き地データを加える
    '　引　数：なし()
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub ImportDrafts()
        '各用地を回す
        Dim drafts As Collection = Game.Catalog.DraftCards
        ' Builds one inactive Card per DraftCard, taking Id from ige and Section from igg, and
        ' clears ActivatedTurn. Two drafts with the same ige would collide on the "ID" key and
        ' throw. StartNewGame calls this just after ClearAll, so the list is empty at that point.
        For Each draft As DraftCard In drafts
            '状態変数作製
            Dim c As Card = New Card("僕は王国行政官")

            With c
                .Id = draft.ige
                .Section = draft.igg
                .Active = False
                .ActivatedTurn = 0
            End With

            '川だったら開始時点から使える状態にする
            If c.Id = 20 Then c.Active = True

            '追加
            cardList.Add(c, "ID" & c.Id)
        Next
    End Sub
    '================================================================================
    '　説　明：地区IDから地区状態変数を取得
    '　引　数：地区ID(Integer)
    '　戻り値：地区状態変数(Card)
    '--------------------------------------------------------------------------------
    Public Function GetCard(ByVal ID As Integer) As Card
        ' Looks the card up by its "ID" key; a missing key throws inside Collection.Item, is
        ' caught, and a new Card that is not in cardList is returned, so changes made to it by the
        ' caller are not kept.
        Dim d As Card

        Try
            d = cardList.Item("ID" & ID)
        Catch ex As Exception
            d = New Card("僕は王国行政官")
        End Try
        GetCard = d
    End Function
    '================================================================================
    '　説　明：地区IDから使用可能かどうかを取得
    '　引　数：地区ID(Integer)
    '　戻り値：Boolean()
    '--------------------------------------------------------------------------------
    Public Function IsCardActive(ByVal ID As Integer) As Boolean
        ' Returns False both for an inactive card and for an Id with no card, since the failed key
        ' lookup is caught and ignored.
        IsCardActive = False
        Try
            IsCardActive = cardList("ID" & ID).Active
        Catch ex As Exception
        End Try
    End Function
    '================================================================================
    '　説　明：施設IDから使用可能かどうかを取得
    '　引　数：施設ID(Integer)
    '　戻り値：Boolean()
    '--------------------------------------------------------------------------------
    Public Function IsKindActive(ByVal ID As Integer) As Boolean
        ' The argument is a section number, turned into a card Id by GetCardId before the active
        ' check.
        IsKindActive = IsCardActive(GetCardId(ID))
    End Function
    '================================================================================
    '　説　明：地区を整備できるかどうかを取得
    '　引　数：施設ID(Integer)
    '　戻り値：整備できるかどうか(Boolean)
    '--------------------------------------------------------------------------------
    Public Function CanUnlock(ByVal ID As Integer) As Boolean
        ' Sections form a 3 by 3 grid numbered 1 to 9 by rows. Edge and centre sections (2, 4, 5,
        ' 6, 8) can always be opened; a corner needs one of its two edge neighbours active, e.g. 3
        ' needs 2 or 6. Any number outside 1 to 9 returns False. Whether the section is already
        ' active is not checked here; BuildStatusRows checks that first.
        CanUnlock = False

        Select Case ID
            '角なら
            Case 1
                If IsCardActive(GetCardId(2)) OrElse IsCardActive(GetCardId(4)) Then
                    CanUnlock = True
                End If
            Case 2
                CanUnlock = True
            '角なら
            Case 3
                If IsCardActive(GetCardId(2)) OrElse IsCardActive(GetCardId(6)) Then
                    CanUnlock = True
                End If
            Case 4
                CanUnlock = True
            Case 5
                CanUnlock = True
            Case 6
                CanUnlock = True
            '角なら
            Case 7
                If IsCardActive(GetCardId(4)) OrElse IsCardActive(GetCardId(8)) Then
                    CanUnlock = True
                End If
            Case 8
                CanUnlock = True
            '角なら
            Case 9
                If IsCardActive(GetCardId(6)) OrElse IsCardActive(GetCardId(8)) Then
                    CanUnlock = True
                End If
        End Select
    End Function
    '================================================================================
    '　説　明：計画のレベルを取得
    '　引　数：計画ID(Integer)
    '　戻り値：レベル(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetProjectLevel(ByVal ID As Integer) As Integer
        ' Returns igf of the catalog draft card, or 1 when GetDraftCard throws.
        GetProjectLevel = 1
        Try
            GetProjectLevel = Game.Catalog.GetDraftCard(ID).igf
        Catch ex As Exception

        End Try
    End Function
    '================================================================================
    '　説　明：改修項目が存在するかどうか
    '　引　数：なし()
    '　戻り値：存在するかどうか(Boolean)
    '--------------------------------------------------------------------------------
    Public Function HasPendingUpgrade() As Boolean
        ' Stops at the first plot whose DevelopmentTurnsLeft is still above 0; BuildWarnings turns
        ' a True here into a notice.
        HasPendingUpgrade = False
        For Each f As Facility In facilityList
            If f.DevelopmentTurnsLeft > 0 Then
                HasPendingUpgrade = True
                Exit For
            End If
        Next
    End Function
    '================================================================================
    '　説　明：地区に計画を設定して整備済みにする
    '　引　数：施設ID(Integer),計画ID(Integer),制限タイプ(Integer),コストなし(Boolean)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub PlaceBuilding(ByVal ID As Integer, ByVal now_id As Integer, ByVal point As Integer, Optional ByVal no_cost As Boolean = False)
        ' Every card on the section is set to the project, stamped with the ledger turn, made
        ' active and given the zoning value. Plot development time starts at BaseDevelopTurns,
        ' doubles when the section has an unlock requirement the stock cannot cover (otherwise
        ' that stock is removed), then adds the project's igk; e.g. 3 short becomes 6, plus igk 2
        ' gives 8. With no_cost the time is 0 and no materials are spent. One empty plot per rule
        ' of the project is then added.
        For Each td As Card In cardList
            '地区が一致したならば
            If td.Section = ID Then
                td.ProjectId = now_id
                td.ActivatedTurn = Game.Ledger.Turn
                td.Active = True
                td.Zoning = point

                '修了時間の調整を行う
                Dim shisetsu As Project = Game.Catalog.GetProject(now_id)
                Dim t As Integer = Game.Catalog.BaseDevelopTurns
                Dim after_kosuu As Integer
                Dim zen_kosuu As Integer
                '必要なアイテムがあるならば
                If TryGetRequirement(ID, after_kosuu, zen_kosuu) Then
                    Dim nokori As Integer = Game.TradeRoutes.GetStockCount(after_kosuu)
                    '所有数が必要数より少ないならば
                    If nokori < zen_kosuu Then
                        '二倍
                        t = t * 2
                    Else
                        Game.TradeRoutes.RemoveStock(after_kosuu, zen_kosuu)
                    End If
                End If
                t = t + shisetsu.igk

                If no_cost = True Then
                    t = 0
                Else
                    Game.Ledger.SpendMaterials(shisetsu.igj)
                End If

                '空き地作製
                For j As Integer = 1 To CountDistrictPlots(td.ProjectId)
                    AddFacility(ID, td.ProjectId, j, t)
                Next
            End If
        Next
    End Sub
    '================================================================================
    '　説　明：地区の計画を次の段階に進める
    '　引　数：施設ID(Integer)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub CompleteProject(ByVal ID As Integer)
        'ID逆引き
        Dim sisetsu_id As Integer = GetDistrictOf(ID)
        ' Moves the section to the project whose igl is its current project. The material
        ' difference between the two projects is spent, existing plots take PlotLevel from the new
        ' project's rules, and plots numbered above the old count are added with the time
        ' difference as their development turns. Example: a 4-plot project followed by a 6-plot
        ' one keeps plots 1 to 4 and adds plots 5 and 6. When no project follows, nothing changes.
        Dim districtCard As Card = GetCard(GetCardId(ID))

        '次の計画がある場合
        If HasProject(sisetsu_id) = True Then
            Dim zen_kosuu As Integer = 0
            Dim gen_kosuu As Integer = 0
            '必要な資源と時間を取得
            GetProjectCostDelta(sisetsu_id, zen_kosuu, gen_kosuu)

            Dim c_id As Integer = GetNextProjectId(sisetsu_id) '次の計画を指定
            ' Both plot counts are read before ProjectId is changed, so the old count is still
            ' known when deciding which plot numbers are new.
            Dim c_bango As Integer = CountDistrictPlots(sisetsu_id) '現在の番地数を指定
            Dim last_bango As Integer = CountDistrictPlots(c_id) '最後の番地を指定

            '資源を減らす
            Game.Ledger.SpendMaterials(zen_kosuu)
            districtCard.ProjectId = c_id

            For i As Integer = 1 To c_bango
                Dim f As Facility = GetFacilityAt(ID, i)
                Dim t As UpgradeRule = FindUpgradeRule(c_id, i)
                f.PlotLevel = t.hyu
            Next

            For j As Integer = c_bango + 1 To last_bango
                AddFacility(ID, c_id, j, gen_kosuu)
            Next
        End If
    End Sub
    '================================================================================
    '　説　明：地区IDから施設IDを取得
    '　引　数：地区ID(Integer)
    '　戻り値：施設ID(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetCardSlot(ByVal ID As Integer) As Integer
        ' Maps a card Id to its section, returning 0 when no card has that Id.
        GetCardSlot = 0
        For Each b As Card In cardList
            If b.Id = ID Then
                GetCardSlot = b.Section
                Exit For
            End If
        Next
    End Function
    '================================================================================
    '　説　明：施設IDから地区IDを取得
    '　引　数：施設ID(Integer)
    '　戻り値：地区ID(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetCardId(ByVal ID As Integer) As Integer
        ' The reverse of GetCardSlot: the Id of the first card on the section, or 0 when the
        ' section has none.
        GetCardId = 0
        For Each b As Card In cardList
            If b.Section = ID Then
                GetCardId = b.Id
                Exit For
            End If
        Next
    End Function
    '================================================================================
    '　説　明：地区の状態リストを返す
    '　引　数：なし()
    '　戻り値：整備リスト(ArrayList)
    '--------------------------------------------------------------------------------
    Public Function BuildStatusRows() As ArrayList
        ' Builds one row per grid section 1 to 9. Cell 2 is 済み when active, otherwise 可能 or 不可
        ' from CanUnlock, so an active section never shows 可能. Cell 3 is the current project's
        ' name or 未整備. Cell 4 shows an unmet unlock item for inactive sections, red when stock is
        ' short, なし when there is none, and stays blank once active. Cell 5 is the section number.
        BuildStatusRows = New ArrayList

        For i As Integer = 1 To 9
            '「名前,整備状況,可能かどうか」
            Dim list As ListItem = New ListItem(5, False)
            Dim zone As Integer = GetCardId(i)
            With list
                .Cell(0) = "0"
                .Cell(1) = Game.Catalog.GetDistrict(i).hzm
                If IsCardActive(zone) Then
                    .Cell(2) = "済み"
                ElseIf CanUnlock(i) Then
                    .Cell(2) = "可能"
                Else
                    .Cell(2) = "不可"
                End If
                '整備済みならば
                If IsCardActive(zone) Then
                    Dim id As Integer = GetDistrictOf(i)
                    Dim chiku As Project = Game.Catalog.GetProject(id)
                    .Cell(3) = chiku.igi
                Else
                    .Cell(3) = "未整備"
                End If

                Dim itemId As Integer = 0
                Dim ss_kosuu As Integer = 0
                ' The Boolean result is ignored; an itemId still 0 afterwards is what signals that
                ' the section has no requirement.
                TryGetRequirement(i, itemId, ss_kosuu)
                '必要なアイテムがあり、未整備ならば
                If itemId <> 0 AndAlso IsCardActive(zone) = False Then
                    '足りない場合
                    If Game.TradeRoutes.GetStockCount(itemId) < ss_kosuu Then
                        .CellColor(4) = "ff0000"
                    End If
                    .Cell(4) = Game.TradeRoutes.ItemName(itemId) & ss_kosuu & "個"
                ElseIf IsCardActive(zone) = False Then
                    .Cell(4) = "なし"
                Else
                    .Cell(4) = ""
                End If
                .Cell(5) = i
            End With
            BuildStatusRows.Add(list)
        Next
    End Function
    '================================================================================
    '　説　明：施設IDから必要なアイテムIDと個数を取得
    '　引　数：施設ID(Integer)
    '　戻り値：必要なアイテムがあるかどうか(Boolean)
    '--------------------------------------------------------------------------------
    Public Function TryGetRequirement(ByVal ID As Integer, ByRef need_honkin As Integer, ByRef zenkosuu As Integer) As Boolean
        ' Both outputs are set to 0 before the search, so callers see 0 item and 0 count when
        ' False is returned. The section is first turned into a card Id, and only the first Unlock
        ' whose ign equals it is used.
        TryGetRequirement = False
        zenkosuu = 0
        need_honkin = 0

        Dim id_ As Integer = GetCardId(ID)
        For Each requirement As Unlock In Game.Catalog.Unlocks
            If requirement.ign = id_ Then
                need_honkin = requirement.igo
                zenkosuu = requirement.igp

                TryGetRequirement = True
                Exit For
            End If
        Next
    End Function
    '================================================================================
    '　説　明：地区IDから地区名を取得
    '　引　数：地区ID(Integer)
    '　戻り値：地区名(String)
    '--------------------------------------------------------------------------------
    Public Function GetDistrictName(ByVal ID As Integer) As String
        ' Returns the district's hzm, or an empty string when the catalog lookup throws.
        GetDistrictName = ""
        Try
            GetDistrictName = Game.Catalog.GetDistrict(ID).hzm
        Catch ex As Exception

        End Try
    End Function
    '================================================================================
    '　説　明：整備済みの地区の数を取得
    '　引　数：なし()
    '　戻り値：整備済みの地区の数(Integer)
    '--------------------------------------------------------------------------------
    Public Function CountActiveCards() As Integer
        ' Counts every active card, including any that ImportDrafts made active when the city was
        ' created.
        CountActiveCards = 0
        For Each q As Card In cardList
            If q.Active = True Then
                CountActiveCards += 1
            End If
        Next
    End Function
    '================================================================================
    '　説　明：行動可能かどうか(エラーではなく通知)
    '　引　数：なし()
    '　戻り値：行動可能かどうか(String)
    '--------------------------------------------------------------------------------
    Public Function BuildWarnings(Optional ByVal type As Integer = 0) As String
        ' Notices are added one by one with Dice.AppendLine starting from an empty string, so with
        ' nothing to report the result stays empty. The default type 0 matches no Phase check;
        ' only type 1 (Running) adds the cap notice, which fires once active cards reach the
        ' total_guard_branch limit plus one, e.g. a limit of 3 and 4 active cards.
        BuildWarnings = ""

        '改修項目があるならば
        If HasPendingUpgrade() Then
            BuildWarnings = Dice.AppendLine(BuildWarnings, "改修命令書が残っています")
        End If
        If Game.Ledger.CanHireWorker() = False Then
            BuildWarnings = Dice.AppendLine(BuildWarnings, "行動力が0です")
        End If
        If type = Phase.Running AndAlso CountActiveCards() >= Game.Ledger(GameData.LimitKind.total_guard_branch) + 1 Then
            BuildWarnings = Dice.AppendLine(BuildWarnings, "駐在所の数が最大値に達しています")
        End If
    End Function
    '================================================================================
    '　説　明：地区IDに隣接した地区または無を返す
    '　引　数：地区ID(Integer),方向(Direction)
    '　戻り値：隣接地区ID(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetAdjacentCell(ByVal ID As Integer, ByVal houkou As Direction) As Integer
        ' Sections are laid out 1 2 3 / 4 5 6 / 7 8 9. Up subtracts 3 unless in the top row, Down
        ' adds 3 unless in the bottom row, Right adds 1 unless ID Mod 3 is 0, Left subtracts 1
        ' unless ID Mod 3 is 1. Example: 5 gives 2, 6, 4 and 8; 3 gives 0, 0, 2 and 6. Any ID
        ' above 9 returns 0, and the results are meant for IDs 1 to 9.
        GetAdjacentCell = 0
        If ID <= 9 Then
            Select Case houkou
                Case Direction.Up
                    If ID <= 3 Then
                    Else
                        GetAdjacentCell = ID - 3
                    End If
                Case Direction.Right
                    If ID Mod 3 <= 0 Then
                    Else
                        GetAdjacentCell = ID + 1
                    End If
                Case Direction.Left
                    If ID Mod 3 = 1 Then
                    Else
                        GetAdjacentCell = ID - 1
                    End If
                Case Direction.Down
                    If ID <= 6 Then
                        GetAdjacentCell = ID + 3
                    End If
            End Select
        End If
    End Function
    '================================================================================
    '　説　明：番地の改修上限を取得
    '　引　数：施設ID(Integer),番地(Integer)
    '　戻り値：改修上限(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetPlotMaxLevel(ByVal zone_id As Integer, ByVal ID As Integer) As Integer
        ' Returns 0 unless both the section and the plot are positive; otherwise the plot rule's
        ' hyr, with 0 meaning no cap set and reported as 4. A thrown error is passed to
        ' Dice.ShowError with both arguments and leaves the result at 0.
        GetPlotMaxLevel = 0
        If zone_id > 0 AndAlso ID > 0 Then
            Try
                '計画IDを取得
                Dim s_id As Integer = GetDistrictOf(zone_id)
                Dim b As UpgradeRule = FindUpgradeRule(s_id, ID)
                '設定されていなかった場合
                If b.hyr = 0 Then
                    '4に
                    GetPlotMaxLevel = 4
                Else
                    GetPlotMaxLevel = b.hyr
                End If
            Catch ex As Exception
                Dice.ShowError(zone_id, ID, "", "", False, True)
            End Try
        End If
    End Function
    '================================================================================
    '　説　明：すべての計画を取得
    '　引　数：なし()
    '　戻り値：計画リスト(ArrayList)
    '--------------------------------------------------------------------------------
    Public Function BuildProjectRows() As ArrayList
        ' One row per catalog project: name, material cost (red when the ledger holds less), time,
        ' the name of the project named by igl or なし, and igh in cell 5.
        BuildProjectRows = New ArrayList

        Dim chiku_list As Collection = Game.Catalog.Projects
        For Each plan As Project In chiku_list
            Dim gr As ListItem = New ListItem(10, False)
            With gr
                .Cell(0) = "0"
                .Cell(1) = plan.igi

                '所持資源が必要数より小さいならば
                If Game.Ledger.Materials < plan.igj Then
                    .CellColor(2) = "ff0000"
                End If
                .Cell(2) = plan.igj
                .Cell(3) = plan.igk
                If plan.igl > 0 Then
                    .Cell(4) = GetProjectName(plan.igl)
                Else
                    .Cell(4) = "なし"
                End If
                .Cell(5) = plan.igh
            End With
            BuildProjectRows.Add(gr)
        Next
    End Function
    '================================================================================
    '　説　明：計画IDから計画名を取得
    '　引　数：計画ID(Integer)
    '　戻り値：計画名(String)
    '--------------------------------------------------------------------------------
    Public Function GetProjectName(ByVal ID As Integer) As String
        ' Returns the project's igi name, or an empty string when GetProject throws.
        Try
            GetProjectName = Game.Catalog.GetProject(ID).igi
        Catch ex As Exception
            GetProjectName = ""
        End Try
    End Function
    '================================================================================
    '　説　明：施設IDから計画IDを取得
    '　引　数：施設ID(Integer)
    '　戻り値：計画ID(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetDistrictOf(ByVal ID As Integer) As Integer
        ' Goes from a section to the ProjectId of its first card, or 0 when the section has no
        ' card; most plot rule lookups start here.
        GetDistrictOf = 0
        For Each b As Card In cardList
            If b.Section = ID Then
                GetDistrictOf = b.ProjectId
                Exit For
            End If
        Next
    End Function
    '================================================================================
    '　説　明：番地の供給値を返す
    '　引　数：施設ID(Integer),番地(Integer)
    '　戻り値：供給値(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetSupply(ByVal ID As Integer, ByVal plot As Integer) As Integer
        ' Reads hys from the rule for the section's current project and plot; a thrown lookup
        ' leaves 0.
        GetSupply = 0
        Try
            GetSupply = FindUpgradeRule(GetDistrictOf(ID), plot).hys
        Catch ex As Exception

        End Try
    End Function
    '================================================================================
    '　説　明：計画に必要な資源が足りているかどうか
    '　引　数：計画ID(Integer)
    '　戻り値：足りているかどうか(Boolean)
    '--------------------------------------------------------------------------------
    Public Function CanAffordProject(ByVal ID As Integer) As Boolean
        ' True only when the project's igj does not exceed the ledger's materials; a failed lookup
        ' gives False.
        CanAffordProject = False
        Try
            If Game.Catalog.GetProject(ID).igj <= Game.Ledger.Materials Then
                CanAffordProject = True
            End If
        Catch ex As Exception

        End Try
    End Function
    '================================================================================
    '　説　明：次の計画が存在するかどうかを判断する
    '　引　数：計画ID(Integer)
    '　戻り値：存在するかどうか(Boolean)
    '--------------------------------------------------------------------------------
    Public Function HasProject(ByVal ID As Integer) As Boolean
        ' True when some catalog project lists this Id in igl, which is the test CompleteProject
        ' uses before advancing.
        HasProject = False
        Try
            Dim plans As Collection = Game.Catalog.Projects
            'すべての計画を調べる
            For Each plan As Project In plans
                '存在すれば
                If plan.igl = ID Then
                    HasProject = True
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Function
    '================================================================================
    '　説　明：次の計画に進める場合の必要資源を求める
    '　引　数：計画ID(Integer),資源の差(Integer),時間の差(Integer)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub GetProjectCostDelta(ByVal ID As Integer, ByRef zen_kosuu As Integer, ByRef gen_kosuu As Integer)
        ' Outputs the material and time differences between the current project and the first
        ' project whose igl is this Id, e.g. igj 100 and igk 2 against 250 and 5 give 150 and 3.
        ' When no such project exists the ByRef values are left as the caller passed them, so
        ' callers set them to 0 first.
        Dim currentPlan As Project = Game.Catalog.GetProject(ID)
        'すべての計画を調べる
        For Each nextPlan As Project In Game.Catalog.Projects
            '同じならば
            If nextPlan.igl = ID Then
                zen_kosuu = nextPlan.igj - currentPlan.igj
                gen_kosuu = nextPlan.igk - currentPlan.igk
                Exit For
            End If
        Next
    End Sub
    '================================================================================
    '　説　明：計画IDから次の計画IDを取得
    '　引　数：計画ID(Integer)
    '　戻り値：次の計画ID(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetNextProjectId(ByVal ID As Integer) As Integer
        ' Returns igh of the first project whose igl is this Id, or 0 when none follows.
        GetNextProjectId = 0
        '計画を探す
        For Each plan As Project In Game.Catalog.Projects
            '同じならば
            If plan.igl = ID Then
                GetNextProjectId = plan.igh
                Exit For
            End If
        Next
    End Function
    '================================================================================
    '　説　明：制限タイプの説明の取得
    '　引　数：制限タイプ(ZoningRule)
    '　戻り値：説明(String)
    '--------------------------------------------------------------------------------
    Public Function GetZoningDescription(ByVal type As GameData.ZoningRule) As String
        ' Zoning values other than the five listed return an empty string.
        GetZoningDescription = ""
        Select Case type
            Case GameData.ZoningRule.unlimited
                GetZoningDescription = "建設できる建物に制限なし"
            Case GameData.ZoningRule.to_noble
                GetZoningDescription = "公共系建物と貴族系建物のみ建設可能、貴族支持アップ"
            Case GameData.ZoningRule.to_trade
                GetZoningDescription = "公共系建物と商業系建物のみ建設可能、商業系建物経験値+3"
            Case GameData.ZoningRule.to_industry
                GetZoningDescription = "公共系建物と工業系建物のみ建設可能、工業系建物経験値+3"
            Case GameData.ZoningRule.to_tourist
                GetZoningDescription = "公共系建物と観光系建物のみ建設可能、観光系建物経験値+2"
        End Select
    End Function
    '================================================================================
    '　説　明：制限タイプの個数
    '　引　数：制限タイプ(ZoningRule)
    '　戻り値：制限タイプの個数(Integer)
    '--------------------------------------------------------------------------------
    Public Function CountZonedDistricts(ByVal zoning As GameData.ZoningRule) As Integer
        ' Only active cards with a positive section and project count, so a zoning set on an
        ' inactive card is ignored.
        CountZonedDistricts = 0
        For Each b As Card In cardList
            If b.Section > 0 AndAlso b.ProjectId > 0 AndAlso b.Active Then
                Dim districtZoning As GameData.ZoningRule = b.Zoning
                If zoning = districtZoning Then
                    CountZonedDistricts += 1
                End If
            End If
        Next
    End Function
    '================================================================================
    '　説　明：制限タイプリストを返す
    '　引　数：なし()
    '　戻り値：制限タイプリスト(ArrayList)
    '--------------------------------------------------------------------------------
    Public Function BuildZoningRows() As ArrayList
        ' One row per zoning value from FirstZoning to LastZoning inclusive; the Integer loop
        ' value is passed where a ZoningRule is expected and stored as the raw number in cell 4.
        BuildZoningRows = New ArrayList
        For i As Integer = Game.ItemNames.FirstZoning To Game.ItemNames.LastZoning
            Dim gr As ListItem = New ListItem(10, False)
            With gr
                .Cell(0) = 0
                .Cell(1) = Game.ItemNames.ZoningName(i) '制限名
                .Cell(2) = GetZoningDescription(i) '説明
                .Cell(3) = CountZonedDistricts(i) '個数
                .Cell(4) = i '列挙体
            End With
            BuildZoningRows.Add(gr)
        Next
    End Function
    '================================================================================
    '　説　明：施設IDから制限タイプを取得
    '　引　数：施設ID(Integer)
    '　戻り値：制限タイプ(ZoningRule)
    '--------------------------------------------------------------------------------
    Public Function GetZoning(ByVal ID As Integer) As GameData.ZoningRule
        ' Sections without a card are treated as unlimited, so BuildConstructionRows offers them
        ' every building.
        GetZoning = GameData.ZoningRule.unlimited
        For Each b As Card In cardList
            If b.Section = ID Then
                GetZoning = b.Zoning
                Exit For
            End If
        Next
    End Function
    '================================================================================
    '　説　明：計画の番地数を取得
    '　引　数：計画ID(Integer)
    '　戻り値：番地数(Integer)
    '--------------------------------------------------------------------------------
    Public Function CountDistrictPlots(ByVal ID As Integer) As Integer
        ' Counts the rules whose hyo is this project Id; PlaceBuilding and CompleteProject use
        ' this count as the last plot number.
        CountDistrictPlots = 0
        Dim layouts As Collection = Game.Catalog.UpgradeRules
        For Each rule As UpgradeRule In layouts
            If rule.hyo = ID Then CountDistrictPlots += 1
        Next
    End Function
    '================================================================================
    '　説　明：次の施設IDを取得
    '　引　数：なし()
    '　戻り値：次の施設ID(Integer)
    '--------------------------------------------------------------------------------
    Private Function NextFacilityId() As Integer
        ' Returns the smallest unused Id from 1 to 10000, e.g. existing Ids 1, 2 and 4 give 3;
        ' each candidate scans the whole list. When all 10000 are taken it returns 0.
        Dim i As Integer = 0
        For j As Integer = 1 To 10000
            Dim k As Boolean = False
            For Each f As Facility In facilityList
                If f.Id = j Then
                    k = True
                    Exit For
                End If
            Next

            If k = False Then
                i = j
                Exit For
            End If
        Next
        NextFacilityId = i
    End Function
    '================================================================================
    '　説　明：施設IDと番地を設定して施設を追加する
    '　引　数：施設ID(Integer),計画ID(Integer),番地(Integer),残りターン(Integer)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub AddFacility(ByVal zone As Integer, ByVal planId As Integer, ByVal plot As Integer, ByVal developmentTurns As Integer)
        ' The Id must be set before Add because it forms the collection key; PlotLevel comes from
        ' the rule's hyu, and a missing rule leaves the default UpgradeRule's value.
        Dim f As Facility = New Facility("僕は王国行政官")
        Dim rule As UpgradeRule = FindUpgradeRule(planId, plot)
        With f
            .Section = zone
            .Plot = plot
            .PlotLevel = rule.hyu
            .DevelopmentTurnsLeft = developmentTurns
            .Id = NextFacilityId()
            facilityList.Add(f, "ID" & .Id)
        End With
    End Sub
    '================================================================================
    '　説　明：施設IDと番地から施設を取得
    '　引　数：施設ID(Integer),番地(Integer)
    '　戻り値：施設(Facility)
    '--------------------------------------------------------------------------------
    Public Function GetFacilityAt(ByVal ID As Integer, ByVal banchi As Integer) As Facility
        ' Returns the first plot with this section and plot number; with no match a new Facility
        ' outside facilityList is returned, so edits to it are not kept.
        GetFacilityAt = New Facility("僕は王国行政官")
        For Each shisetu As Facility In facilityList
            With shisetu
                If .Section = ID AndAlso .Plot = banchi Then
                    GetFacilityAt = shisetu
                    Exit For
                End If
            End With
        Next
    End Function
    '================================================================================
    '　説　明：施設IDから施設を取得
    '　引　数：施設ID(Integer)
    '　戻り値：施設(Facility)
    '--------------------------------------------------------------------------------
    Public Function GetFacilityById(ByVal ID As Integer) As Facility
        ' Same fallback as GetFacilityAt: an unknown Id yields a new Facility that is not in
        ' facilityList.
        GetFacilityById = New Facility("僕は王国行政官")
        For Each f As Facility In facilityList
            If f.Id = ID Then
                GetFacilityById = f
                Exit For
            End If
        Next
    End Function
    '================================================================================
    '　説　明：施設IDとレベルから施設を取得
    '　引　数：施設ID(Integer),レベル(Integer)
    '　戻り値：施設(Facility)
    '--------------------------------------------------------------------------------
    Public Function GetFacilityByLevel(ByVal ID As Integer, ByVal plotLevel As Integer) As Facility
        ' Matches on section and PlotLevel and returns the first hit, so with several plots at the
        ' same PlotLevel the one earliest in facilityList wins.
        GetFacilityByLevel = New Facility("僕は王国行政官")
        For Each f As Facility In facilityList
            With f
                If .Section = ID AndAlso .PlotLevel = plotLevel Then
                    GetFacilityByLevel = f
                    Exit For
                End If
            End With
        Next
    End Function
    '================================================================================
    '　説　明：計画IDと番地から土地データを取得
    '　引　数：計画ID(Integer),番地(Integer)
    '　戻り値：土地データ(UpgradeRule)
    '--------------------------------------------------------------------------------
    Public Function FindUpgradeRule(ByVal ID As Integer, ByVal plot As Integer) As UpgradeRule
        ' Returns the first rule matching project Id and plot, or a new UpgradeRule when none
        ' matches; unlike GetPlotRule it reports nothing.
        FindUpgradeRule = New UpgradeRule
        Dim layouts As Collection = Game.Catalog.UpgradeRules
        For Each rule As UpgradeRule In layouts
            With rule
                If .hyo = ID AndAlso .hyp = plot Then
                    FindUpgradeRule = rule
                    Exit For
                End If
            End With
        Next
    End Function
    '================================================================================
    '　説　明：行動項目をリストに追加
    '　引　数：リスト(Collection),行動タイプ(ActionKind)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Private Sub AddAction(ByRef list As Collection, ByVal t As GameData.ActionKind)
        ' Value 0 is the action's position, taken from the count before adding, so the third
        ' action gets 0-based index 2; value 1 is the ActionKind.
        Dim gr As ListItem = New ListItem(1, False)
        With gr
            .SetValue(0, list.Count)
            .SetValue(1, t)
        End With
        list.Add(gr)
    End Sub
    '================================================================================
    '　説　明：施設IDと番地から有効な行動項目リストを取得
    '　引　数：施設ID(Integer),番地(Integer)
    '　戻り値：取得したリスト(Collection)
    '--------------------------------------------------------------------------------
    Public Function GetAvailableActions(ByVal zone As Integer, ByVal banchi As Integer) As Collection
        ' A plot still under development offers nothing. An empty plot offers build, a finished
        ' building offers demolish, and a building above level 1 or finished offers assign when
        ' its type has HasDistrictBonus. Then repair is offered while damaged, otherwise upgrade
        ' when CanUpgradeFacility agrees. An empty plot has no damage and fails
        ' CanUpgradeFacility, so it gets only build.
        GetAvailableActions = New Collection
        Dim f As Facility = GetFacilityAt(zone, banchi)
        With f
            If .DevelopmentTurnsLeft = 0 Then
                If .BuildingId = 0 Then
                    AddAction(GetAvailableActions, GameData.ActionKind.build)
                ElseIf .BuildTurnsLeft = 0 Then
                    AddAction(GetAvailableActions, GameData.ActionKind.demolish)
                End If

                If .BuildingId > 0 Then
                    If .Level > 1 OrElse .BuildTurnsLeft = 0 Then
                        If HasDistrictBonus(.BuildingId) Then
                            AddAction(GetAvailableActions, GameData.ActionKind.assign)
                        End If
                    End If
                End If

                If .Damage > 0 Then
                    AddAction(GetAvailableActions, GameData.ActionKind.repair)
                ElseIf CanUpgradeFacility(f) Then
                    AddAction(GetAvailableActions, GameData.ActionKind.upgrade)
                End If
            End If
        End With
    End Function
    '================================================================================
    '　説　明：行動項目を実行できない理由を取得
    '　引　数：行動タイプ(ActionKind),施設ID(Integer),番地(Integer)
    '　戻り値：文字列(String)
    '--------------------------------------------------------------------------------
    Public Function GetActionMessage(ByVal x As GameData.ActionKind, ByVal shisetsu As Integer, ByVal banchi As Integer) As String
        ' Returns an empty string when the action may go ahead and a reason otherwise. Every
        ' action is refused with 命令書がありません while the ledger cannot hire a worker. Build and assign
        ' have no further checks; demolish refuses the hq and the last house; upgrade and repair
        ' list what the next step needs.
        GetActionMessage = ""

        If Game.Ledger.CanHireWorker() = True Then
            Dim f As Facility = GetFacilityAt(shisetsu, banchi)
            Select Case x
                Case GameData.ActionKind.build
                Case GameData.ActionKind.assign
                Case GameData.ActionKind.demolish
                    Dim type As GameData.BuildingKind = Game.Catalog.GetBuilding(f.BuildingId).hzg
                    If type = GameData.BuildingKind.hq Then
                        GetActionMessage = "行政府は解体できません"
                        Exit Function
                    ElseIf type = GameData.BuildingKind.house Then
                        ' With the False argument houses still in their first construction are not
                        ' counted, so the message appears when the one working house would be
                        ' demolished even if another is being built.
                        If CountBuildingsOfKind(GameData.BuildingKind.house, False) = 1 Then
                            GetActionMessage = "一般住宅地は最低一つ必要です"
                            Exit Function
                        End If
                    End If
                Case GameData.ActionKind.upgrade
                    '改修情報を取得
                    Dim b As Building = Game.Catalog.GetBuilding(f.BuildingId)
                    ' Upgrade needs are read from the catalog building of the same kind at the
                    ' next level.
                    Dim d As Building = FindBuilding(b.hzg, f.Level + 1)

                    '条件を満たすならば改修可能
                    Dim ok As Boolean = True
                    Dim o(2) As Integer
                    Dim o2(2) As Integer
                    Dim find(2) As Boolean

                    'アイテムをすべて調べる
                    For i As Integer = 0 To 2
                        ' Item slots 1 to 3 are stored in 0-based arrays, so find, o and o2 at
                        ' index 0 belong to slot 1.
                        find(i) = GetRequirementSlot(d.hyv, i + 1, o(i), o2(i))
                        '見つかったならば
                        If find(i) = True Then
                            '必要数が足りないならば
                            If Game.TradeRoutes.GetStockCount(o(i)) < o2(i) Then
                                ok = False
                            End If
                        End If
                    Next i

                    '資源が足りないならば
                    If d.hyx > Game.Ledger.Materials Then
                        ok = False
                    End If

                    '条件を満たすならば
                    If ok Then
                        Exit Function
                    Else
                        ' When materials or any item fall short, each need is listed, and the ones
                        ' the stock cannot cover are wrapped in the color ff0000 tags.
                        GetActionMessage = "改修に必要なものが足りません"
                        If d.hyx > Game.Ledger.Materials Then
                            '資源が足りないならば
                            GetActionMessage = Dice.AppendLine(GetActionMessage, "資源 <color ff0000>" & d.hyx & "</color>")
                        Else
                            GetActionMessage = Dice.AppendLine(GetActionMessage, "資源 " & d.hyx)
                        End If
                        '全てのアイテムを照会
                        For j As Integer = 0 To 2
                            If find(j) Then
                                If Game.TradeRoutes.GetStockCount(o(j)) < o2(j) Then
                                    '必要数が持っているより大きい場合
                                    GetActionMessage = Dice.AppendLine(GetActionMessage, Game.TradeRoutes.ItemName(o(j)) & " <color ff0000>" & o2(j) & "個</color> 所持" & Game.TradeRoutes.GetStockCount(o(j)) & "個")
                                Else
                                    GetActionMessage = Dice.AppendLine(GetActionMessage, Game.TradeRoutes.ItemName(o(j)) & " " & o2(j) & "個 所持" & Game.TradeRoutes.GetStockCount(o(j)) & "個")
                                End If
                            End If
                        Next j
                    End If
                Case GameData.ActionKind.repair
                    '修理に必要な量を取得
                    Dim honkin As Integer = 0
                    Dim gold As Integer = 0
                    ' Repair needs are the Damage-based amounts from GetRepairCost, e.g. damage 4
                    ' asks for 4 materials and 20 money.
                    GetRepairCost(f, honkin, gold)

                    Dim ok As Boolean = False
                    '資源とお金が足りているならば
                    If Game.Ledger.Materials >= honkin AndAlso Game.Ledger.Money >= gold Then
                        ok = True
                    End If

                    '条件を満たすならば修理可能
                    If ok Then
                        Exit Function
                    Else
                        GetActionMessage = Dice.AppendLine(GetActionMessage, "修理にはお金" & gold & "と資源" & honkin & "が必要です")
                    End If
            End Select
        Else
            GetActionMessage = "命令書がありません"
        End If
    End Function
    '================================================================================
    '　説　明：留守番を配置できる施設を返す
    '　引　数：なし()
    '　戻り値：留守番配置可能施設リスト(ArrayList)
    '--------------------------------------------------------------------------------
    Public Function BuildRenovationRows() As ArrayList
        ' Lists plots whose building is operating, meaning above level 1 or finished, and is one
        ' of the ten listed kinds. Cells are name, effective level, location text, Sales and the
        ' facility Id.
        BuildRenovationRows = New ArrayList

        '施設が存在するならば
        For Each f As Facility In facilityList
            '建物ID,地区ID,地区名,番地,状態ID
            If f.BuildingId > 0 Then
                If f.Level > 1 OrElse f.BuildTurnsLeft = 0 Then
                    Dim kind As GameData.BuildingKind = Game.Catalog.GetBuilding(f.BuildingId).hzg
                    Select Case kind
                        Case GameData.BuildingKind.casino, GameData.BuildingKind.shop, GameData.BuildingKind.restaurant, GameData.BuildingKind.bar, GameData.BuildingKind.landmark, GameData.BuildingKind.arena, GameData.BuildingKind.garden, GameData.BuildingKind.museum, GameData.BuildingKind.lodge, GameData.BuildingKind.hotel
                        Case Else
                            ' Jumping to the label in front of Next skips to the following
                            ' facility.
                            GoTo Jump
                    End Select

                    Dim chiku As District = Game.Catalog.GetDistrict(f.Section)
                    Dim cost As Integer = f.Level
                    If f.BuildTurnsLeft > 0 Then cost -= 1

                    Dim gr As ListItem = New ListItem(20, False)
                    With gr
                        .Cell(0) = Game.ItemNames.BuildingName(kind)
                        .Cell(1) = cost
                        .Cell(2) = chiku.hzm & "地区" & f.Plot & "番地"
                        .Cell(3) = f.Sales
                        .Cell(4) = f.Id
                    End With
                    BuildRenovationRows.Add(gr)
                End If
            End If
Jump:
        Next
    End Function
    '================================================================================
    '　説　明：改修情報を適用リストにコピー
    '　引　数：建造物タイプ(BuildingCategory),レベル(Integer)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub AddPolicyOptions(ByVal type As GameData.BuildingCategory, ByVal depth As Integer)
        '改修情報を取得
        Dim d As Collection = Game.Catalog.Buildings
        ' Adds a chosen Policy for every catalog building whose type category hzr equals the given
        ' category and whose hzj equals the level, skipping ids IsPolicyChosen already reports;
        ' e.g. category trade and level 2 add every level-2 trade building once.
        For Each b As Building In d
            Dim kindInfo As BuildingType = Game.Catalog.GetBuildingType(b.hzg)
            '同じものが取得されていないならば
            If kindInfo.hzr = type AndAlso b.hzj = depth AndAlso IsPolicyChosen(b.hyv) = False Then
                Dim t As Policy = New Policy("僕は王国行政官")
                With t
                    .BuildingId = b.hyv
                    .Chosen = True
                End With
                policyList.Add(t, "ID" & b.hyv)
            End If
        Next
    End Sub
    '================================================================================
    '　説　明：指定したIDの適用範囲が取得されているかどうか
    '　引　数：建物ID(Integer)
    '　戻り値：取得されているならばTrue(Boolean)
    '--------------------------------------------------------------------------------
    Public Function IsPolicyChosen(ByVal honn_ID As Integer) As Boolean
        '適用リストを取得
        IsPolicyChosen = False
        ' Returns Chosen of the first policy for this building id, and False when there is none.
        For Each t As Policy In policyList
            If t.BuildingId = honn_ID Then
                IsPolicyChosen = t.Chosen
                Exit For
            End If
        Next
    End Function
    '================================================================================
    '　説　明：改修に必要な経験値の計算
    '　引　数：施設タイプ(BuildingCategory),建物レベル(Integer)
    '　戻り値：必要な経験値(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetCategoryCost(ByVal nintai As GameData.BuildingCategory, ByVal LV As Integer) As Integer
        ' Experience needed to leave a level, by category; e.g. a trade building at level 2 needs
        ' 400. Levels other than 1 to 3 and categories not listed give 0, so those never block on
        ' experience.
        GetCategoryCost = 0
        '施設タイプ
        Select Case nintai
            '商業系、工業系 LV1~3:100,400,2000
            Case GameData.BuildingCategory.trade, GameData.BuildingCategory.industry
                If LV = 1 Then
                    GetCategoryCost = 100
                ElseIf LV = 2 Then
                    GetCategoryCost = 400
                ElseIf LV = 3 Then
                    GetCategoryCost = 2000
                End If
            'LV1~3:50,200,500
            Case GameData.BuildingCategory.food_product, GameData.BuildingCategory.drinker
                If LV = 1 Then
                    GetCategoryCost = 50
                ElseIf LV = 2 Then
                    GetCategoryCost = 200
                ElseIf LV = 3 Then
                    GetCategoryCost = 500
                End If
            '観光系 LV1~3:75,300,1000
            Case GameData.BuildingCategory.tourism
                If LV = 1 Then
                    GetCategoryCost = 75
                ElseIf LV = 2 Then
                    GetCategoryCost = 300
                ElseIf LV = 3 Then
                    GetCategoryCost = 1000
                End If
        End Select
    End Function
    '================================================================================
    '　説　明：指定した施設タイプの最大レベルを取得
    '　引　数：施設タイプ(BuildingKind)
    '　戻り値：最大レベル(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetMaxLevel(ByVal kind As GameData.BuildingKind) As Integer
        ' Highest effective level among plots with a building of this kind, or 0 when none exists;
        ' e.g. a level 2 hq being upgraded to 3 counts as 2.
        GetMaxLevel = 0
        For Each f As Facility In facilityList
            If f.BuildingId > 0 Then
                Dim b As Building = Game.Catalog.GetBuilding(f.BuildingId)
                '指定したタイプならば
                If b.hzg = kind Then
                    'レベルを取得
                    Dim level As Integer = f.Level
                    '改修中ならば
                    If f.BuildTurnsLeft > 0 Then level -= 1

                    '最大値を取得
                    If GetMaxLevel < level Then GetMaxLevel = level
                End If
            End If
        Next
    End Function
    '================================================================================
    '　説　明：貴族の支持率アップの量を取得
    '　引　数：なし()
    '　戻り値：貴族の支持率アップの量(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetSeasonCost() As Integer
        '行政府のレベルを見る
        Dim s As Integer = GetMaxLevel(GameData.BuildingKind.hq)

        ' The amount doubles with each hq level, 100 to 800, taken from the highest effective
        ' level; a city without a working hq gets 0.
        GetSeasonCost = 0
        Select Case s
            Case 1
                GetSeasonCost = 100
            Case 2
                GetSeasonCost = 200
            Case 3
                GetSeasonCost = 400
            Case 4
                GetSeasonCost = 800
        End Select
    End Function
    '================================================================================
    '　説　明：一般住民の支持率アップの量を取得
    '　引　数：なし()
    '　戻り値：一般住民の支持率アップの量(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetAltSeasonCost() As Integer
        '行政府のレベルを見る
        Dim s As Integer = GetMaxLevel(GameData.BuildingKind.hq)

        ' Same hq level lookup as GetSeasonCost with a steeper table, 200 to 3000; level 0 gives
        ' 0.
        GetAltSeasonCost = 0
        Select Case s
            Case 1
                GetAltSeasonCost = 200
            Case 2
                GetAltSeasonCost = 600
            Case 3
                GetAltSeasonCost = 1400
            Case 4
                GetAltSeasonCost = 3000
        End Select
    End Function
    '================================================================================
    '　説　明：すべての建設数を取得
    '　引　数：なし()
    '　戻り値：建設数(Integer)
    '--------------------------------------------------------------------------------
    Public Function SumFacilityLevels() As Integer
        ' A building in its first construction adds 0, one being upgraded adds its previous level.
        SumFacilityLevels = 0

        For Each f As Facility In facilityList
            If f.BuildingId > 0 Then
                Dim Level As Integer = f.Level
                If f.BuildTurnsLeft > 0 Then Level -= 1
                SumFacilityLevels += Level
            End If
        Next
    End Function
    '================================================================================
    '　説　明：留守番を配置できる施設かどうか
    '　引　数：使用している建物ID(Integer)
    '　戻り値：(Boolean)
    '--------------------------------------------------------------------------------
    Public Function HasDistrictBonus(ByVal ID As Integer) As Boolean
        ' Reads hzu from the building type of this building's kind.
        HasDistrictBonus = False
        Dim k As Building = Game.Catalog.GetBuilding(ID)
        HasDistrictBonus = Game.Catalog.GetBuildingType(k.hzg).hzu
    End Function
    '================================================================================
    '　説　明：施設が改修可能かどうかを取得
    '　引　数：施設(Facility)
    '　戻り値：改修が可能な条件に当てはまっているかどうか(Boolean)
    '--------------------------------------------------------------------------------
    Public Function CanUpgradeFacility(ByVal f As Facility) As Boolean
        ' True only when the plot holds a finished, undamaged building below level 4, a next-level
        ' catalog building exists (hyv above 0), and the level is under the plot rule's hyr, or
        ' hyr is 0. Types whose hzt is set also need Experience of at least GetCategoryCost at the
        ' current level; e.g. hyr 2 on a level-2 plot gives False.
        CanUpgradeFacility = False
        With f
            Dim id As Integer = GetDistrictOf(f.Section)
            Dim p As UpgradeRule = FindUpgradeRule(id, f.Plot)
            If f.BuildingId > 0 AndAlso f.BuildTurnsLeft = 0 AndAlso f.Damage = 0 AndAlso f.Level < 4 AndAlso FindBuilding(Game.Catalog.GetBuilding(f.BuildingId).hzg, f.Level + 1).hyv > 0 Then
                '改修上限に達していないならば
                If f.Level < p.hyr OrElse p.hyr = 0 Then
                    Dim t As Building = Game.Catalog.GetBuilding(f.BuildingId)
                    Dim t2 As BuildingType = Game.Catalog.GetBuildingType(t.hzg)
                    If t2.hzt = True Then
                        Dim category As GameData.BuildingCategory = t2.hzr
                        If f.Experience >= GetCategoryCost(category, f.Level) Then
                            CanUpgradeFacility = True
                        End If
                    Else
                        CanUpgradeFacility = True
                    End If
                End If
            End If
        End With
    End Function
    '================================================================================
    '　説　明：改修確認メッセージを作成
    '　引　数：施設ID(Integer),番地(Integer)
    '　戻り値：メッセージ(String)
    '--------------------------------------------------------------------------------
    Public Function BuildUpgradeMessage(ByVal section As Integer, ByVal plot As Integer) As String
        ' Builds the confirmation text from the next-level building: its time hzf, upkeep before
        ' and after, materials hyx, and each item with the stock held. It does not check whether
        ' enough is held.
        BuildUpgradeMessage = "命令書一枚と以下のものを消費して改修しますか?"

        'まず施設を取得
        Dim cc As Facility = GetFacilityAt(section, plot)
        Dim f As Building = Game.Catalog.GetBuilding(cc.BuildingId)
        '改修後の建物を取得
        Dim d As Building = FindBuilding(f.hzg, cc.Level + 1)

        BuildUpgradeMessage = Dice.AppendLine(BuildUpgradeMessage, "改修には" & d.hzf & "ターンかかります")
        BuildUpgradeMessage = Dice.AppendLine(BuildUpgradeMessage, "維持費 " & f.hze & " ⇒ " & d.hze)
        BuildUpgradeMessage = Dice.AppendLine(BuildUpgradeMessage, "資源" & d.hyx)

        Dim fuyo_id As Integer = 0
        Dim f_kosuu As Integer = 0
        '改修に使うアイテムを取得
        For i As Integer = 0 To 2
            If GetRequirementSlot(d.hyv, i + 1, fuyo_id, f_kosuu) Then
                BuildUpgradeMessage = Dice.AppendLine(BuildUpgradeMessage, Game.TradeRoutes.ItemName(fuyo_id) & "を" & f_kosuu & "個 所持" & Game.TradeRoutes.GetStockCount(fuyo_id) & "個")
            End If
        Next
    End Function
    '================================================================================
    '　説　明：命令書を消費して施設を改修
    '　引　数：施設ID(Integer),番地(Integer)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub UpgradeFacilityLevel(ByVal section As Integer, ByVal plot As Integer)
        ' Does the upgrade only when materials and all item slots are covered, and silently does
        ' nothing otherwise. It does not call CanUpgradeFacility, so callers check that first.
        ' Level is raised at once but BuildTurnsLeft is set to hzf, so the effective-level rule
        ' keeps the plot at its old level until those turns run out; e.g. level 2 becomes 3 with 4
        ' turns left and still counts as 2.
        Dim cc As Facility = GetFacilityAt(section, plot)
        Dim f As Building = Game.Catalog.GetBuilding(cc.BuildingId)
        '改修後の建物を取得
        Dim d As Building = FindBuilding(f.hzg, cc.Level + 1)

        '条件を満たすならば改修可能
        Dim ok As Boolean = True
        '資源が足りないならば
        If d.hyx > Game.Ledger.Materials Then
            ok = False
        End If

        Dim fuyo_id As Integer = 0
        Dim f_kosuu As Integer = 0
        '全てのアイテムを照会
        For i As Integer = 1 To 3
            '見つかったならば
            If GetRequirementSlot(d.hyv, i, fuyo_id, f_kosuu) Then
                '消費数が所持数より多いならば
                If Game.TradeRoutes.GetStockCount(fuyo_id) < f_kosuu Then
                    ok = False
                End If
            End If
        Next

        '改修可能ならば
        If ok = True Then
            '資源，所持アイテムを減らす
            Game.Ledger.SpendMaterials(d.hyx)
            For i As Integer = 1 To 3
                If GetRequirementSlot(d.hyv, i, fuyo_id, f_kosuu) Then
                    Game.TradeRoutes.RemoveStock(fuyo_id, f_kosuu)
                End If
            Next

            '改修ターンを設定
            cc.BuildTurns = d.hzf
            ' Experience is reset so the next upgrade has to earn GetCategoryCost again from zero.
            cc.BuildTurnsLeft = d.hzf
            '経験値
            cc.Experience = 0

            'レベル，建物IDを更新
            cc.Level += 1
            cc.BuildingId = d.hyv
            '行動力カードを減らす
            Game.Ledger.AddWorkers(1)
        End If
    End Sub
    '================================================================================
    '　説　明：指定したタイプの施設のみ取得
    '　引　数：施設タイプ(BuildingKind)
    '　戻り値：Collection(Collection)
    '--------------------------------------------------------------------------------
    Public Function GetFacilitiesOfKind(ByVal type As GameData.BuildingKind) As Collection
        ' Returns plots with a building of this kind that is operating, meaning finished or above
        ' level 1.
        GetFacilitiesOfKind = New Collection
        For Each f As Facility In facilityList
            With f
                If .BuildingId > 0 Then
                    If .BuildTurnsLeft = 0 OrElse .Level > 1 Then
                        '施設タイプと建物タイプが等しいならば代入
                        If Game.Catalog.GetBuilding(.BuildingId).hzg = type Then
                            GetFacilitiesOfKind.Add(f)
                        End If
                    End If
                End If
            End With
        Next
    End Function
    '================================================================================
    '　説　明：使用中の施設の数を取得
    '　引　数：なし()
    '　戻り値：使用中の施設の数(Integer)
    '--------------------------------------------------------------------------------
    Public Function CountOccupiedFacilities() As Integer
        ' Counts built plots except those in their first construction.
        CountOccupiedFacilities = 0
        For Each f As Facility In facilityList
            If f.BuildingId > 0 Then
                If f.BuildTurnsLeft = 0 OrElse f.Level > 1 Then
                    CountOccupiedFacilities += 1
                End If
            End If
        Next
    End Function
    '================================================================================
    '　説　明：指定した施設の数を取得
    '　引　数：施設タイプ(BuildingKind),建設中も数えるか(Boolean)
    '　戻り値：指定した施設の数(Integer)
    '--------------------------------------------------------------------------------
    Public Function CountBuildingsOfKind(ByVal type As GameData.BuildingKind, Optional ByVal h As Boolean = True) As Integer
        ' By default every plot with the kind counts; passing False leaves out level-1 buildings
        ' still under construction.
        CountBuildingsOfKind = 0
        For Each f As Facility In facilityList
            If f.BuildingId > 0 Then
                Dim shurui As GameData.BuildingKind = Game.Catalog.GetBuilding(f.BuildingId).hzg
                '施設タイプと建物タイプが等しいならば
                If type = shurui Then
                    Dim ok As Boolean = True
                    '建設中でレベルが1ならば
                    If h = False AndAlso f.BuildTurnsLeft > 0 AndAlso f.Level = 1 Then ok = False
                    If ok Then CountBuildingsOfKind += 1
                End If
            End If
        Next
    End Function
    '================================================================================
    '　説　明：指定した施設群の施設を取得
    '　引　数：施設群タイプ(BuildingCategory),維持費のあるもののみ(Boolean)
    '　戻り値：施設リスト(Collection)
    '--------------------------------------------------------------------------------
    Public Function GetFacilitiesByCategory(ByVal type As GameData.BuildingCategory, Optional ByVal entrance As Boolean = True) As Collection
        ' Includes buildings still under construction; with entrance True those whose building row
        ' has hzi 0 are left out.
        GetFacilitiesByCategory = New Collection
        For Each f As Facility In facilityList
            With f
                If .BuildingId > 0 Then
                    Dim t As Building = Game.Catalog.GetBuilding(.BuildingId)
                    '施設群タイプが等しいならば
                    If Game.Catalog.GetBuildingType(t.hzg).hzr = type Then
                        Dim ok As Boolean = True
                        If entrance AndAlso t.hzi = 0 Then ok = False
                        If ok Then GetFacilitiesByCategory.Add(f)
                    End If
                End If
            End With
        Next
    End Function
    '================================================================================
    '　説　明：指定した施設群を持つ建物の数を返す
    '　引　数：施設群タイプ(BuildingCategory)
    '　戻り値：建物数(Integer)
    '--------------------------------------------------------------------------------
    Public Function CountByCategory(ByVal type As GameData.BuildingCategory) As Integer
        ' Counts only operating plots, the same test as GetFacilitiesOfKind.
        CountByCategory = 0
        For Each plot As Facility In facilityList
            If plot.BuildingId > 0 Then
                If plot.BuildTurnsLeft = 0 OrElse plot.Level > 1 Then
                    Dim f As Building = Game.Catalog.GetBuilding(plot.BuildingId)
                    If Game.Catalog.GetBuildingType(f.hzg).hzr = type Then
                        CountByCategory += 1
                    End If
                End If
            End If
        Next
    End Function
    '================================================================================
    '　説　明：施設タイプとレベルから建物IDを求める
    '　引　数：施設タイプ(BuildingKind),レベル(Integer)
    '　戻り値：建物ID(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetBuildingId(ByVal type As GameData.BuildingKind, ByVal level As Integer) As Integer
        ' Returns hyv of the first building with this kind and level, or 0 when the catalog has
        ' none.
        GetBuildingId = 0
        For Each b As Building In Game.Catalog.Buildings
            If b.hzg = type AndAlso b.hzj = level Then
                GetBuildingId = b.hyv
                Exit For
            End If
        Next
    End Function
    '================================================================================
    '　説　明：観光施設の数をカウント
    '　引　数：なし()
    '　戻り値：数(Integer)
    '--------------------------------------------------------------------------------
    Public Function CountTourismBuildings() As Integer
        ' Counts only operating plots of the seven listed kinds.
        CountTourismBuildings = 0
        For Each f As Facility In facilityList
            If f.BuildingId > 0 Then
                If f.BuildTurnsLeft = 0 OrElse f.Level > 1 Then
                    Dim kind As GameData.BuildingKind = Game.Catalog.GetBuilding(f.BuildingId).hzg
                    Select Case kind
                        Case GameData.BuildingKind.casino, GameData.BuildingKind.landmark, GameData.BuildingKind.arena, GameData.BuildingKind.garden, GameData.BuildingKind.museum, GameData.BuildingKind.lodge, GameData.BuildingKind.hotel
                        Case Else
                            GoTo Jump
                    End Select
                    CountTourismBuildings += 1
                End If
            End If
Jump:
        Next
    End Function
    '================================================================================
    '　説　明：建設可能上限数を計算
    '　引　数：なし()
    '　戻り値：上限数(Integer)
    '--------------------------------------------------------------------------------
    Public Function CalculateScore() As Integer
        ' Starts at 1, adds 2, 1 and 2 for three held projects, then each built plot's
        ' GetBuildingScore at its effective level. Example: base 1 plus imported_business gives 3,
        ' and a level 2 casino adds 8, giving 11. Points and EncounterBonus both carry this value
        ' once ApplyPrisonBonus or StartNewGame stores it.
        CalculateScore = 1

        '所持アイテムから数値を取得
        If Game.Ledger.HasProject(GameData.ItemKind.imported_business) Then CalculateScore += 2
        If Game.Ledger.HasProject(GameData.ItemKind.revolutionary_dissertation) Then CalculateScore += 1
        If Game.Ledger.HasProject(GameData.ItemKind.government_committee) Then CalculateScore += 2
        '使用中の施設から数値を加算
        For Each f As Facility In facilityList
            If f.BuildingId > 0 Then
                Dim t As Building = Game.Catalog.GetBuilding(f.BuildingId)
                Dim level As Integer = f.Level
                If f.BuildTurnsLeft > 0 Then level -= 1

                Dim type As GameData.BuildingKind = t.hzg
                CalculateScore += GetBuildingScore(type, level)
            End If
        Next
    End Function
    '================================================================================
    '　説　明：施設タイプから加算数値を取得
    '　引　数：施設タイプ(BuildingKind),レベル(Integer)
    '　戻り値：数値(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetBuildingScore(ByVal kind As GameData.BuildingKind, ByVal level As Integer) As Integer
        ' Kinds not listed and level 0 give 0. Examples: casino level 2 gives 8, lodge level 4
        ' gives 2, hotel level 3 gives 2, a guard_tower at level 3 or 4 gives 2.
        GetBuildingScore = 0
        Select Case kind
            '社交場ならば
            Case GameData.BuildingKind.shakou_a, GameData.BuildingKind.shakou_b, GameData.BuildingKind.shakou_c, GameData.BuildingKind.shakou_d
                GetBuildingScore = level * 3
            Case GameData.BuildingKind.workshop_guild, GameData.BuildingKind.food_guild, GameData.BuildingKind.fertile_land
                If level = 4 Then GetBuildingScore = 1
            Case GameData.BuildingKind.shop, GameData.BuildingKind.restaurant, GameData.BuildingKind.bar
                If level = 3 Then
                    GetBuildingScore = 1
                ElseIf level = 4 Then
                    GetBuildingScore = 2
                End If
            Case GameData.BuildingKind.guard_branch, GameData.BuildingKind.guard_tower, GameData.BuildingKind.guard_gate
                If level >= 3 Then
                    GetBuildingScore = 2
                End If
            Case GameData.BuildingKind.farm_bureau, GameData.BuildingKind.paper_work, GameData.BuildingKind.sign
                If level >= 2 Then
                    GetBuildingScore = 1
                End If
            Case GameData.BuildingKind.casino, GameData.BuildingKind.arena
                GetBuildingScore = level * 4
            Case GameData.BuildingKind.landmark, GameData.BuildingKind.garden
                GetBuildingScore = level * 2
            Case GameData.BuildingKind.museum
                GetBuildingScore = level * 3
            Case GameData.BuildingKind.lodge
                If level > 2 Then
                    GetBuildingScore = level - 2
                End If
            Case GameData.BuildingKind.hotel
                If level > 1 Then
                    GetBuildingScore = level - 1
                End If
        End Select
    End Function
    '================================================================================
    '　説　明：施設IDから加算数値の合計を取得
    '　引　数：施設ID(Integer)
    '　戻り値：数(Integer)
    '--------------------------------------------------------------------------------
    Public Function SumCardScore(ByVal chiku As Integer) As Integer
        ' Same per-plot score as CalculateScore, limited to one section and without the project
        ' bonuses.
        SumCardScore = 0
        For Each f As Facility In facilityList
            If f.Section = chiku Then
                If f.BuildingId > 0 Then
                    Dim shurui As GameData.BuildingKind = Game.Catalog.GetBuilding(f.BuildingId).hzg
                    Dim hindo As Integer = f.Level
                    If f.BuildTurnsLeft > 0 Then hindo -= 1
                    SumCardScore += GetBuildingScore(shurui, hindo)
                End If
            End If
        Next
    End Function
    '================================================================================
    '　説　明：建造物タイプから効果値を取得
    '　引　数：建物タイプ(BuildingKind),レベル(Integer)
    '　戻り値：効果値(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetProduction(ByVal type As GameData.BuildingKind, ByVal depth As Integer) As Integer
        ' Base value per kind times depth, then scaled by the highest sign level: 1.1, 1.2, 1.3 or
        ' 1.5. The casino base comes from Dice.Roll(4, 96), so it changes from call to call. CInt
        ' rounds halves to even; e.g. landmark depth 3 gives 54, times 1.1 is 59.4, stored as 59,
        ' and 45 times 1.5 is 67.5, stored as 68.
        GetProduction = 0
        Dim temp As Integer

        '施設タイプ別に値を取得
        Select Case type
            Case GameData.BuildingKind.landmark
                GetProduction = 18 * depth
            Case GameData.BuildingKind.casino
                GetProduction = Dice.Roll(4, 96) * depth
            Case GameData.BuildingKind.arena
                GetProduction = 32 * depth
            Case GameData.BuildingKind.museum
                GetProduction = 14 * depth
            Case GameData.BuildingKind.garden
                GetProduction = 8 * depth
        End Select

        '倍率を取得
        temp = GetMaxLevel(GameData.BuildingKind.sign)
        Dim multiplier As Double = 1
        Select Case temp
            Case 1
                multiplier += 0.1
            Case 2
                multiplier += 0.2
            Case 3
                multiplier += 0.3
            Case 4
                multiplier += 0.5
        End Select

        '数値を倍加
        GetProduction = CInt(GetProduction * multiplier)
    End Function
    '================================================================================
    '　説　明：建造物タイプから宿泊数を取得
    '　引　数：建物タイプ(BuildingKind),レベル(Integer)
    '　戻り値：宿泊数(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetTourismValue(ByVal type As GameData.BuildingKind, ByVal depth As Integer) As Integer
        ' Lodge and hotel both give ten per depth; every other kind gives 0.
        GetTourismValue = 0
        '施設タイプ別に値を取得
        Select Case type
            Case GameData.BuildingKind.lodge
                GetTourismValue = depth * 10
            Case GameData.BuildingKind.hotel
                GetTourismValue = depth * 10
        End Select
    End Function
    '================================================================================
    '　説　明：建造物タイプから宿泊料を取得
    '　引　数：建物タイプ(BuildingKind),レベル(Integer)
    '　戻り値：宿泊料(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetEntertainmentValue(ByVal type As GameData.BuildingKind, ByVal depth As Integer) As Integer
        ' Lodge starts at 8 plus 2 per level above 1 and hotel at 18 plus 4, then the same sign
        ' multiplier as GetProduction; e.g. hotel depth 3 gives 26, and with sign level 2 that is
        ' 31.2, stored as 31.
        GetEntertainmentValue = 0
        Dim temp As Integer

        '施設タイプ別に値を取得
        Select Case type
            Case GameData.BuildingKind.lodge
                GetEntertainmentValue = 8 + (depth - 1) * 2
            Case GameData.BuildingKind.hotel
                GetEntertainmentValue = 18 + (depth - 1) * 4
        End Select

        '倍率を取得
        temp = GetMaxLevel(GameData.BuildingKind.sign)
        Dim multiplier As Double = 1
        Select Case temp
            Case 1
                multiplier += 0.1
            Case 2
                multiplier += 0.2
            Case 3
                multiplier += 0.3
            Case 4
                multiplier += 0.5
        End Select

        '数値を倍加
        GetEntertainmentValue = CInt(GetEntertainmentValue * multiplier)
    End Function
    '================================================================================
    '　説　明：施設の維持費用を取得
    '　引　数：施設ID(Integer)
    '　戻り値：施設の維持費用(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetFacilityCapacity(ByVal ID As Integer) As Integer
        ' Returns hzi of the plot's current building, or 0 for an empty plot or an unknown Id.
        GetFacilityCapacity = 0
        Dim j As Facility = GetFacilityById(ID)
        If j.BuildingId > 0 Then
            '維持費用
            GetFacilityCapacity = Game.Catalog.GetBuilding(j.BuildingId).hzi
        End If
    End Function
    '================================================================================
    '　説　明：施設タイプとレベルから維持費用を取得
    '　引　数：施設タイプ(BuildingKind),レベル(Integer)
    '　戻り値：施設の維持費用(Integer)
    '--------------------------------------------------------------------------------
    Public Function GetBuildingCapacity(ByVal type As GameData.BuildingKind, ByVal depth As Integer) As Integer
        ' hzi of the first building with this kind and level; a level with no catalog row, such as
        ' 0, gives 0.
        GetBuildingCapacity = 0
        Try
            '建物情報を取得
            For Each d As Building In Game.Catalog.Buildings
                If d.hzg = type AndAlso d.hzj = depth Then
                    GetBuildingCapacity = d.hzi
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Function
    '================================================================================
    '　説　明：住民を受け入れられる住居を無作為に選ぶ
    '　引　数：都市区分(CitySide)
    '　戻り値：施設ID(Integer)
    '--------------------------------------------------------------------------------
    Public Function FindReplaceableFacility(ByVal side As GameData.CitySide) As Integer
        ' Collects noble houses when the side is high and plain houses for any other side, keeping
        ' those whose capacity at the effective level exceeds their residents. A house in its
        ' first construction is looked up at level 0, which gives 0 capacity unless the catalog
        ' has such a row, so it is skipped. One candidate is chosen with Dice.Roll(1, list.Count)
        ' as a 1-based index; with none the result is 0.
        FindReplaceableFacility = 0
        Dim list As Collection = New Collection
        For Each m As Facility In facilityList
            With m
                If .BuildingId > 0 Then
                    Dim b As Building = Game.Catalog.GetBuilding(.BuildingId)
                    Dim n As GameData.BuildingKind = b.hzg
                    Dim find As Boolean = False
                    If side = GameData.CitySide.high AndAlso n = GameData.BuildingKind.noble_house Then
                        find = True
                    ElseIf side <> GameData.CitySide.high AndAlso n = GameData.BuildingKind.house Then
                        find = True
                    End If

                    If find Then
                        'レベル
                        Dim level As Integer = .Level
                        If .BuildTurnsLeft > 0 Then level -= 1

                        Dim capacity As Integer = GetBuildingCapacity(b.hzg, level) '上限
                        Dim m2 As Integer = Game.Populace.Residents(.Id) '現在の人数

                        '上限が現在の人数より大きいならば
                        If capacity > m2 Then
                            list.Add(m)
                        End If
                    End If
                End If
            End With
        Next

        If list.Count > 0 Then
            Dim t As Facility = list(Dice.Roll(1, list.Count))
            FindReplaceableFacility = t.Id
        End If
    End Function
    '================================================================================
    '　説　明：施設IDに建てられる建物のリスト
    '　引　数：施設ID(Integer)
    '　戻り値：建物リスト(ArrayList)
    '--------------------------------------------------------------------------------
    Public Function BuildConstructionRows(ByVal ID As Integer) As ArrayList
        ' Offers only level-1 buildings. A single-instance building already present, even under
        ' construction, is left out, and fertile_land is never offered. The section's zoning
        ' allows its own category plus hq. Cells carry name, category, upkeep, materials, time, up
        ' to three item needs, ActionBonus, hzi, the single-instance mark and the building id in
        ' cell 12; unaffordable amounts are colored ff0000.
        BuildConstructionRows = New ArrayList
        Dim shisetsu_list As Collection = Game.Catalog.Buildings
        For Each shisetsu As Building In shisetsu_list
            'レベル1ならば
            If shisetsu.hzj = 1 Then
                Dim ok As Boolean = True
                '既にあって一回制限ならば置けない
                If IsSingleInstance(shisetsu.hyv) AndAlso CountBuildingsOfKind(shisetsu.hzg) > 0 Then
                    ok = False
                End If
                If shisetsu.hzg = GameData.BuildingKind.fertile_land Then
                    ok = False
                End If

                '建物の制限を見る
                Dim build As BuildingType = Game.Catalog.GetBuildingType(shisetsu.hzg)
                Dim b As GameData.BuildingCategory = build.hzr
                '該当地区の制限情報を検索
                Select Case GetZoning(ID)
                    Case GameData.ZoningRule.to_noble
                        If b <> GameData.BuildingCategory.noble AndAlso b <> GameData.BuildingCategory.hq Then ok = False
                    Case GameData.ZoningRule.to_trade
                        If b <> GameData.BuildingCategory.trade AndAlso b <> GameData.BuildingCategory.hq Then ok = False
                    Case GameData.ZoningRule.to_industry
                        If b <> GameData.BuildingCategory.industry AndAlso b <> GameData.BuildingCategory.hq Then ok = False
                    Case GameData.ZoningRule.to_tourist
                        If b <> GameData.BuildingCategory.tourism AndAlso b <> GameData.BuildingCategory.hq Then ok = False
                End Select

                If ok = True Then
                    Dim gr As ListItem = New ListItem(15, False)
                    With gr
                        .Cell(0) = "0"
                        .Cell(1) = Game.ItemNames.BuildingName(shisetsu.hzg)
                        .Cell(2) = Game.ItemNames.CategoryName(build.hzr)
                        .Cell(3) = shisetsu.hze
                        If Game.Ledger.Materials < shisetsu.hyx Then
                            .CellColor(4) = "ff0000"
                        End If
                        .Cell(4) = shisetsu.hyx
                        .Cell(5) = shisetsu.hzf
                        If shisetsu.hyy > 0 Then
                            '必要数が持っているより大きい場合
                            If Game.TradeRoutes.GetStockCount(shisetsu.hyy) < shisetsu.hyz Then
                                .CellColor(6) = "ff0000"
                            End If
                            .Cell(6) = Game.TradeRoutes.ItemName(shisetsu.hyy) & shisetsu.hyz & "個"
                        Else
                            .Cell(6) = "なし"
                        End If
                        If shisetsu.hza > 0 Then
                            '必要数が持っているより大きい場合
                            If Game.TradeRoutes.GetStockCount(shisetsu.hza) < shisetsu.hzb Then
                                .CellColor(7) = "ff0000"
                            End If
                            .Cell(7) = Game.TradeRoutes.ItemName(shisetsu.hza) & shisetsu.hzb & "個"
                        Else
                            .Cell(7) = "なし"
                        End If
                        If shisetsu.hzc > 0 Then
                            '必要数が持っているより大きい場合
                            If Game.TradeRoutes.GetStockCount(shisetsu.hzc) < shisetsu.hzd Then
                                .CellColor(8) = "ff0000"
                            End If
                            .Cell(8) = Game.TradeRoutes.ItemName(shisetsu.hzc) & shisetsu.hzd & "個"
                        Else
                            .Cell(8) = "なし"
                        End If
                        .Cell(9) = shisetsu.ActionBonus
                        .Cell(10) = shisetsu.hzi
                        If build.hzs Then
                            .Cell(11) = "一つのみ"
                        Else
                            .Cell(11) = "なし"
                        End If

                        .Cell(12) = shisetsu.hyv
                    End With
                    BuildConstructionRows.Add(gr)
                End If
            End If
        Next
    End Function
    '================================================================================
    '　説　明：すべての建物のリストを返す
    '　引　数：なし()
    '　戻り値：建物リスト(ArrayList)
    '--------------------------------------------------------------------------------
    Public Function BuildBuildingRows() As ArrayList
        ' Lists every catalog building at every level except fertile_land, with the same facts as
        ' BuildConstructionRows but no affordability colors.
        BuildBuildingRows = New ArrayList
        Dim shisetsu_list As Collection = Game.Catalog.Buildings
        For Each shisetsu As Building In shisetsu_list
            If shisetsu.hzg <> GameData.BuildingKind.fertile_land Then
                Dim gr As ListItem = New ListItem(20, False)
                Dim build As BuildingType = Game.Catalog.GetBuildingType(shisetsu.hzg)
                With gr
                    .Cell(0) = Game.ItemNames.BuildingName(shisetsu.hzg)
                    .Cell(1) = shisetsu.hzj
                    .Cell(2) = Game.ItemNames.CategoryName(build.hzr)
                    .Cell(3) = shisetsu.hze
                    .Cell(4) = shisetsu.hyx
                    .Cell(5) = shisetsu.hzf
                    If build.hzs Then
                        .Cell(6) = "一つのみ"
                    Else
                        .Cell(6) = "なし"
                    End If

                    If shisetsu.hyy > 0 Then
                        .Cell(7) = Game.TradeRoutes.ItemName(shisetsu.hyy) & shisetsu.hyz & "個"
                    Else
                        .Cell(7) = "なし"
                    End If

                    If shisetsu.hza > 0 Then
                        .Cell(8) = Game.TradeRoutes.ItemName(shisetsu.hza) & shisetsu.hzb & "個"
                    Else
                        .Cell(8) = "なし"
                    End If
                    If shisetsu.hzc > 0 Then
                        .Cell(9) = Game.TradeRoutes.ItemName(shisetsu.hzc) & shisetsu.hzd & "個"
                    Else
                        .Cell(9) = "なし"
                    End If
                    .Cell(10) = shisetsu.ActionBonus
                    .Cell(11) = shisetsu.hzi
                    .Cell(12) = shisetsu.hyv
                End With
                BuildBuildingRows.Add(gr)
            End If
        Next
    End Function
    '================================================================================
    '　説　明：施設タイプとレベルから建物を取得
    '　引　数：施設タイプ(BuildingKind),レベル(Integer)
    '　戻り値：建物(Building)
    '--------------------------------------------------------------------------------
    Public Function FindBuilding(ByVal type As GameData.BuildingKind, ByVal depth As Integer) As Building
        ' Returns the first building with this kind and hzj, or a new Building when none matches.
        ' CanUpgradeFacility reads hyv above 0 on this result as "a next level exists", which
        ' relies on the unmatched default having hyv 0 or less.
        FindBuilding = New Building
        '建物情報を取得
        Dim d As Collection = Game.Catalog.Buildings
        For Each e As Building In d
            With e
                If .hzg = type AndAlso .hzj = depth Then
                    FindBuilding = e
                    Exit For
                End If
            End With
        Next e
    End Function
    '================================================================================
    '　説　明：建物IDから建物タイプを取得
    '　引　数：建物ID(Integer)
    '　戻り値：建物タイプ(BuildingType)
    '--------------------------------------------------------------------------------
    Public Function GetBuildingType(ByVal ID As Integer) As BuildingType
        ' Goes from a building id to its kind's type record; a failed lookup gives a new
        ' BuildingType.
        Try
            Dim name As Building = Game.Catalog.GetBuilding(ID)
            GetBuildingType = Game.Catalog.GetBuildingType(name.hzg)
        Catch ex As Exception
            GetBuildingType = New BuildingType
        End Try
    End Function
    '================================================================================
    '　説　明：建物IDから一つのみ建設可能かどうかを取得
    '　引　数：建物ID(Integer)
    '　戻り値：一つのみかどうか(Boolean)
    '--------------------------------------------------------------------------------
    Public Function IsSingleInstance(ByVal ID As Integer) As Boolean
        ' Reads hzs of the building type; BuildConstructionRows uses it together with
        ' CountBuildingsOfKind to hide buildings already placed.
        Dim sisetsu As BuildingType = GetBuildingType(ID)
        IsSingleInstance = sisetsu.hzs
    End Function
    '================================================================================
    '　説　明：建設に必要な物を返す
    '　引　数：建物ID(Integer),返還情報(Collection),開始座標(Integer),幅(Integer)
    '　戻り値：建設が可能かどうか(Boolean)
    '--------------------------------------------------------------------------------
    Public Function CheckBuildRequirements(ByVal ID As Integer, ByRef list As Collection, Optional ByVal ku_x As Integer = 0, Optional ByVal ku_width As Integer = 20) As Boolean
        ' Adds a line to the caller's list for each shortfall in materials and up to three items,
        ' and returns False if any is found. j counts the lines added so far, so the position
        ' argument for each is ku_x + ku_width * j; with the defaults the first line gets 0 and
        ' the second 20.
        CheckBuildRequirements = True
        '建物情報を取得
        Dim d As Building = Game.Catalog.GetBuilding(ID)

        '必要な物の数だけ繰り返し
        Dim j As Integer = 0 '次の位置
        With d
            '所有資源が消費資源より少ないならば
            If .hyx > Game.Ledger.Materials Then
                CheckBuildRequirements = False
                Notifier.AddLine(list, "資源がvalue必要です", .hyx, "", "", 0, ku_x + ku_width * j, 300, 20, System.Drawing.StringAlignment.Near, Nothing, "")
                j += 1
            End If
            If .hyy > 0 AndAlso Game.TradeRoutes.GetStockCount(.hyy) < .hyz Then
                CheckBuildRequirements = False
                Notifier.AddLine(list, Game.TradeRoutes.ItemName(.hyy) & "がvalue個必要です(所有" & Game.TradeRoutes.GetStockCount(.hyy) & "個)", .hyz, "", "", 0, ku_x + ku_width * j, 300, 20, System.Drawing.StringAlignment.Near, Nothing, "")
                j += 1
            End If
            If .hza > 0 AndAlso Game.TradeRoutes.GetStockCount(.hza) < .hzb Then
                CheckBuildRequirements = False
                Notifier.AddLine(list, Game.TradeRoutes.ItemName(.hza) & "がvalue個必要です(所有" & Game.TradeRoutes.GetStockCount(.hza) & "個)", .hzb, "", "", 0, ku_x + ku_width * j, 300, 20, System.Drawing.StringAlignment.Near, Nothing, "")
                j += 1
            End If
            If .hzc > 0 AndAlso Game.TradeRoutes.GetStockCount(.hzc) < .hzd Then
                CheckBuildRequirements = False
                Notifier.AddLine(list, Game.TradeRoutes.ItemName(.hzc) & "がvalue個必要です(所有" & Game.TradeRoutes.GetStockCount(.hzc) & "個)", .hzd, "", "", 0, ku_x + ku_width * j, 300, 20, System.Drawing.StringAlignment.Near, Nothing, "")
                j += 1
            End If
        End With
    End Function
    '================================================================================
    '　説　明：建物を建設する
    '　引　数：施設ID(Integer),番地(Integer),建物ID(Integer),コストなし(Boolean)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub ConstructBuilding(ByVal section As Integer, ByVal plot As Integer, ByVal ID As Integer, Optional ByVal no_cost As Boolean = False)
        ' Checks materials and items unless no_cost, and does nothing when short. Shops,
        ' restaurants and bars then get their level-1 trade slots. Costs are paid and a worker
        ' counted only when not free. The plot becomes a level 1 building; BuildTurnsLeft is set
        ' only when paid, so a free build keeps the plot's previous BuildTurnsLeft, which is 0 on
        ' a fresh or demolished plot, and works at once.
        Dim f As Facility = GetFacilityAt(section, plot)

        '建物情報を取得
        Dim b As Building = Game.Catalog.GetBuilding(ID)

        '必要な量を確認
        Dim ok As Boolean = True
        Dim rank As GameData.BuildingKind
        With b
            '必要な物が足りずかつコストを発生させるならば失敗
            If no_cost = False Then
                If .hyx > Game.Ledger.Materials Then
                    ok = False
                End If
                If .hyy > 0 AndAlso .hyz > Game.TradeRoutes.GetStockCount(.hyy) Then
                    ok = False
                End If
                If .hza > 0 AndAlso .hzb > Game.TradeRoutes.GetStockCount(.hza) Then
                    ok = False
                End If
                If .hzc > 0 AndAlso .hzd > Game.TradeRoutes.GetStockCount(.hzc) Then
                    ok = False
                End If
            End If

            '建物タイプを取得
            rank = .hzg
        End With

        If ok Then
            Select Case rank
                Case GameData.BuildingKind.shop, GameData.BuildingKind.restaurant, GameData.BuildingKind.bar
                    ' Slots are numbered from 1 up to the count TradeRoutes gives for this kind at
                    ' level 1, and are added for this section and plot.
                    For i As Integer = 1 To Game.TradeRoutes.SlotCountAtLevel(rank, 1)
                        Game.TradeRoutes.AddSlot(section, plot, i)
                    Next
            End Select
            With b
                '必要な量を減らす
                If no_cost = False Then
                    Game.Ledger.SpendMaterials(.hyx)
                    If .hyy > 0 Then Game.TradeRoutes.RemoveStock(.hyy, .hyz)
                    If .hza > 0 Then Game.TradeRoutes.RemoveStock(.hza, .hzb)
                    If .hzc > 0 Then Game.TradeRoutes.RemoveStock(.hzc, .hzd)
                    '行動力を一減らす
                    Game.Ledger.AddWorkers(1)
                End If
            End With

            '情報を更新
            With f
                .BuildingId = ID
                .Level = 1
                .BuildTurns = b.hzf
                If no_cost = False Then .BuildTurnsLeft = b.hzf
            End With
        End If
    End Sub
    '================================================================================
    '　説　明：施設を解体
    '　引　数：施設ID(Integer),番地(Integer),コストなし(Boolean)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub DemolishFacility(ByVal section As Integer, ByVal plot As Integer, Optional ByVal no_cost As Boolean = False)
        '状態変数を取得
        Dim f As Facility = GetFacilityAt(section, plot)

        '建物情報取得
        Dim b As Building = Game.Catalog.GetBuilding(f.BuildingId)
        ' Houses and noble houses have their residents evicted. Trade and industry buildings with
        ' hzi above 0 release their workers to the center and great sides. Shops, restaurants and
        ' bars have their slot count reset through SetSlotCount. The building fields are then
        ' cleared, but the plot stays in facilityList with its Id, PlotLevel and
        ' DevelopmentTurnsLeft, so it becomes an empty plot that build can use again.
        Dim type As GameData.BuildingKind = b.hzg
        Dim nintai As GameData.BuildingCategory = Game.Catalog.GetBuildingType(b.hzg).hzr

        Select Case type
            Case GameData.BuildingKind.house
                Game.Populace.Evict(f.Id)
            Case GameData.BuildingKind.noble_house
                Game.Populace.Evict(f.Id)
            Case Else
                '維持費のある商業系，工業系の建物ならば移動
                If nintai = GameData.BuildingCategory.trade AndAlso b.hzi > 0 Then
                    Game.Populace.ReleaseWorkers(GameData.CitySide.center, f.Id)
                ElseIf nintai = GameData.BuildingCategory.industry AndAlso b.hzi > 0 Then
                    Game.Populace.ReleaseWorkers(GameData.CitySide.great, f.Id)
                End If
        End Select

        Select Case type
            Case GameData.BuildingKind.shop, GameData.BuildingKind.restaurant, GameData.BuildingKind.bar
                Game.TradeRoutes.SetSlotCount(section, plot)
        End Select

        '状態を初期化
        f.Damage = 0
        f.Experience = 0
        f.BuildingId = 0
        f.Level = 0
        f.BuildTurns = 0
        f.BuildTurnsLeft = 0
        f.Guests = 0

        '行動力を一減らす
        If no_cost = False Then
            Game.Ledger.AddWorkers(1)
        End If
    End Sub
    '================================================================================
    '　説　明：建物IDから建物名を返す
    '　引　数：建物ID(Integer)
    '　戻り値：建物名(String)
    '--------------------------------------------------------------------------------
    Public Function GetBuildingName(ByVal ID As Integer) As String
        ' The catalog building's kind is what gives the display name, so all levels of one kind
        ' share a name.
        GetBuildingName = ""
        '建物を取得
        Dim d As Building = Game.Catalog.GetBuilding(ID)
        GetBuildingName = Game.ItemNames.BuildingName(d.hzg)
    End Function
    '================================================================================
    '　説　明：修理に必要な量を取得する
    '　引　数：施設(Facility),資源(Integer),お金(Integer)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub GetRepairCost(ByVal f As Facility, ByRef honkin As Integer, ByRef money As Integer)
        ' Both outputs start at 0 and stay there unless the plot has a building with damage; then
        ' materials equal Damage and money is five times it, e.g. damage 7 needs 7 and 35.
        honkin = 0
        money = 0
        With f
            '建物が存在し、損傷があるならば
            If .BuildingId > 0 AndAlso .Damage > 0 Then
                Game.Catalog.GetBuilding(.BuildingId)
                '必要な量
                honkin = .Damage
                money = .Damage * 5
            End If
        End With
    End Sub
    '================================================================================
    '　説　明：修理を行う
    '　引　数：施設ID(Integer),番地(Integer)
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub RepairFacility(ByVal section As Integer, ByVal plot As Integer)
        ' Spends and repairs only when both materials and money cover the cost and silently does
        ' nothing otherwise; a successful repair also counts one worker through AddWorkers.
        Dim total As Facility = GetFacilityAt(section, plot)
        Dim honkin As Integer = 0
        Dim money As Integer = 0
        '必要な量を取得
        GetRepairCost(total, honkin, money)

        '所持量が足りているならば
        If Game.Ledger.Materials >= honkin AndAlso Game.Ledger.Money >= money Then
            '所持量を消費
            Game.Ledger.SpendMaterials(honkin)
            Game.Ledger.SpendMoney(money)
            '修理処理
            total.Damage = 0
            '行動力を一減らす
            Game.Ledger.AddWorkers(1)
        End If
    End Sub
    '================================================================================
    '　説　明：建物の必要アイテムを取得する
    '　引　数：建物ID(Integer),何番目(Integer),アイテムID(ref Integer),個数(ref Integer)
    '　戻り値：必要アイテムがあるかどうか(Boolean)
    '--------------------------------------------------------------------------------
    Public Function GetRequirementSlot(ByVal ID As Integer, ByVal slotNumber As Integer, ByRef FuyoID As Integer, ByRef FuyoKosuu As Integer) As Boolean
        ' Slot 1 reads hyy and hyz, slot 2 hza and hzb, slot 3 hzc and hzd; an item id of 0 or any
        ' other slot number returns False with both outputs left at 0.
        GetRequirementSlot = False

        '番兵を設定
        FuyoID = 0
        FuyoKosuu = 0
        Dim m As Building = Game.Catalog.GetBuilding(ID)
        Select Case slotNumber
            Case 1
                If m.hyy > 0 Then
                    GetRequirementSlot = True
                    FuyoID = m.hyy
                    FuyoKosuu = m.hyz
                End If
            Case 2
                If m.hza > 0 Then
                    GetRequirementSlot = True
                    FuyoID = m.hza
                    FuyoKosuu = m.hzb
                End If
            Case 3
                If m.hzc > 0 Then
                    GetRequirementSlot = True
                    FuyoID = m.hzc
                    FuyoKosuu = m.hzd
                End If
        End Select
    End Function
    ''' <summary>
    ''' Counts every plot with BuildTurnsLeft above 0, so first constructions are included along
    ''' with upgrades.
    ''' </summary>
    Public Function CountRenovatedFacilities() As Integer
        CountRenovatedFacilities = 0
        For Each f As Facility In facilityList
            If f.BuildTurnsLeft > 0 Then
                CountRenovatedFacilities += 1
            End If
        Next
    End Function
    '================================================================================
    '　説　明：建物タイプの説明文を取得
    '　引　数：建物タイプ(BuildingKind)
    '　戻り値：説明文(String)
    '--------------------------------------------------------------------------------
    Public Function GetBuildingDescription(ByVal type As GameData.BuildingKind) As String
        ' Kinds not listed, and fertile_land, give an empty string.
        GetBuildingDescription = ""
        Select Case type
            Case GameData.BuildingKind.hq
                GetBuildingDescription = "都市の中心。食料と資源の保管場所"
            Case GameData.BuildingKind.storehouse
                GetBuildingDescription = "商品保管数アップ"
            Case GameData.BuildingKind.workshop_guild
                GetBuildingDescription = "工房の生産力アップ"
            Case GameData.BuildingKind.food_guild
                GetBuildingDescription = "食品加工場の生産力アップ"
            Case GameData.BuildingKind.fertile_land
                GetBuildingDescription = ""
            Case GameData.BuildingKind.casino
                GetBuildingDescription = "観光客が遊ぶ場所、建設すると条例『ギャンブル禁止』不可"
            Case GameData.BuildingKind.prison
                GetBuildingDescription = "季節ごとに王国ポイント付与、住民の支持ダウン"
            Case GameData.BuildingKind.shop
                GetBuildingDescription = "観光客が商品を購入する場所"
            Case GameData.BuildingKind.restaurant
                GetBuildingDescription = "観光客が食事をする場所"
            Case GameData.BuildingKind.bar
                GetBuildingDescription = "観光客がお酒を飲む場所"
            Case GameData.BuildingKind.landmark
                GetBuildingDescription = "観光客が訪れる場所"
            Case GameData.BuildingKind.arena
                GetBuildingDescription = "観光客が遊ぶ場所"
            Case GameData.BuildingKind.garden
                GetBuildingDescription = "観光客が訪れる場所"
            Case GameData.BuildingKind.museum
                GetBuildingDescription = "観光客が訪れる場所"
            Case GameData.BuildingKind.doctor
                GetBuildingDescription = "全住民の支持率アップ、条例『無料診断』選択可能"
            Case GameData.BuildingKind.trade_inn
                GetBuildingDescription = "商品売却、観光客運搬の交易路増加"
            Case GameData.BuildingKind.stable
                GetBuildingDescription = "飼育できる馬車馬数アップ"
            Case GameData.BuildingKind.house
                GetBuildingDescription = "農民、商人、職人用住居"
            Case GameData.BuildingKind.noble_house
                GetBuildingDescription = "貴族用住居 貴族は食料を2消費"
            Case GameData.BuildingKind.guard_hq
                GetBuildingDescription = "都市の犯罪発生率ダウン"
            Case GameData.BuildingKind.guard_branch
                GetBuildingDescription = "設置した地区の犯罪発生率ダウン"
            Case GameData.BuildingKind.guard_tower
                GetBuildingDescription = "設置した地区の犯罪発生率ダウン"
            Case GameData.BuildingKind.guard_gate
                GetBuildingDescription = "設置した地区の犯罪発生率ダウン"
            Case GameData.BuildingKind.shakou_a
                GetBuildingDescription = "貴族支持率アップ、観光値アップ"
            Case GameData.BuildingKind.shakou_b
                GetBuildingDescription = "貴族支持率アップ、観光値アップ"
            Case GameData.BuildingKind.shakou_c
                GetBuildingDescription = "貴族支持率アップ、観光値アップ"
            Case GameData.BuildingKind.shakou_d
                GetBuildingDescription = "貴族支持率アップ、観光値アップ"
            Case GameData.BuildingKind.lodge
                GetBuildingDescription = "下流、中流用観光客宿泊施設"
            Case GameData.BuildingKind.hotel
                GetBuildingDescription = "中流、上流用観光客宿泊施設"
            Case GameData.BuildingKind.temple
                GetBuildingDescription = "観光客の購買力アップ"
            Case GameData.BuildingKind.farm_bureau
                GetBuildingDescription = "改善の生産物適用外費用の低下、食料を生産する農場、牧場、果樹園に食料増加"
            Case GameData.BuildingKind.paper_work
                GetBuildingDescription = "工業系建物の経験値アップ、工房と加工場の生産力アップ"
            Case GameData.BuildingKind.sign
                GetBuildingDescription = "商業系建物の経験値アップ、観光施設と宿泊施設の値段アップ"
        End Select
    End Function
    '================================================================================
    '　説　明：商業系施設から収入を求める
    '　引　数：なし()
    '　戻り値：収入(Integer)
    '--------------------------------------------------------------------------------
    Public Function CalculateCommerceIncome() As Integer
        ' Starts from BaseProductionPower, adds GetIncome for each food_guild plot at its
        ' effective level with its workers, then applies the paper_work rate. Example: base 10 and
        ' a level 2 food_guild with 3 workers give 10 + 4 + 6 = 20, and paper_work level 1 makes
        ' it 24.
        Dim rate As Double

        CalculateCommerceIncome = Game.Catalog.BaseProductionPower
        '商業施設数
        For Each f As Facility In facilityList
            If f.BuildingId > 0 AndAlso Game.Catalog.GetBuilding(f.BuildingId).hzg = GameData.BuildingKind.food_guild Then
                Dim level As Integer = f.Level
                If f.BuildTurnsLeft > 0 Then level -= 1

                CalculateCommerceIncome = CalculateCommerceIncome + GetIncome(level, Game.Populace.Workers(f.Id))
            End If
        Next
        rate = GetIndustryRate()
        CalculateCommerceIncome = CInt(CalculateCommerceIncome * rate)
    End Function
    '================================================================================
    '　説　明：工業系施設から収入を求める
    '　引　数：なし()
    '　戻り値：収入(Integer)
    '--------------------------------------------------------------------------------
    Public Function CalculateIndustryIncome() As Integer
        ' Same calculation as CalculateCommerceIncome but over workshop_guild plots.
        Dim rate As Double

        CalculateIndustryIncome = Game.Catalog.BaseProductionPower
        '工業施設数
        For Each f As Facility In facilityList
            If f.BuildingId > 0 AndAlso Game.Catalog.GetBuilding(f.BuildingId).hzg = GameData.BuildingKind.workshop_guild Then
                Dim level As Integer = f.Level
                If f.BuildTurnsLeft > 0 Then level -= 1

                CalculateIndustryIncome = CalculateIndustryIncome + GetIncome(level, Game.Populace.Workers(f.Id))
            End If
        Next
        rate = GetIndustryRate()
        CalculateIndustryIncome = CInt(CalculateIndustryIncome * rate)
    End Function
    ''' <summary>
    ''' Base and per-worker amounts rise with level, e.g. level 3 with 2 workers gives 9 + 6 = 15;
    ''' level 0, a first construction, gives 0.
    ''' </summary>
    Private Function GetIncome(ByVal level As Integer, ByVal workers As Integer) As Integer
        GetIncome = 0
        Select Case level
            Case 1
                GetIncome = 2 + workers
            Case 2
                GetIncome = 4 + workers * 2
            Case 3
                GetIncome = 9 + workers * 3
            Case 4
                GetIncome = 16 + workers * 4
        End Select
    End Function
    ''' <summary>
    ''' Adds 0.2, 0.4, 0.6 or 1 to the rate by the highest paper_work level, so level 4 doubles both
    ''' income totals.
    ''' </summary>
    Private Function GetIndustryRate() As Double
        GetIndustryRate = 1
        Select Case GetMaxLevel(GameData.BuildingKind.paper_work)
            Case 1
                GetIndustryRate += 0.2
            Case 2
                GetIndustryRate += 0.4
            Case 3
                GetIndustryRate += 0.6
            Case 4
                GetIndustryRate += 1
        End Select
    End Function
    '================================================================================
    '　説　明：新しい都市を作成
    '　引　数：なし()
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub StartNewGame()
        ' Order matters: the lists are emptied, the draft cards added, then section 5 gets project
        ' 16 at no cost, which creates its plots with no development time. Plots 1 and 2 of
        ' section 5 then receive buildings 1 and 90 at level 1 with BuildTurnsLeft still 0, so
        ' they work at once. Project 16 must have at least two plot rules; otherwise GetFacilityAt
        ' returns detached facilities and the buildings are not kept. Stats and Points are then
        ' computed for the new city.
        ClearAll()
        ImportDrafts()
        PlaceBuilding(5, 16, 0, True)

        '初期施設を設定
        Dim y As Facility = GetFacilityAt(5, 1)
        y.BuildingId = 1
        y.Level = 1
        Dim m As Facility = GetFacilityAt(5, 2)
        m.BuildingId = 90
        m.Level = 1


        '使用可能行動力の更新
        RecalculateStats()
        '建設可能上限数の更新
        Points = CalculateScore()
    End Sub
    '================================================================================
    '　説　明：施設の建物IDをレベルに合わせて更新
    '　引　数：なし()
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub UpdateSlotLevels()
        ' For each plot above level 1 the building id is looked up again from its kind and current
        ' Level; when the catalog has no building at that level the id becomes 0.
        For Each f As Facility In facilityList
            If f.BuildingId > 0 AndAlso f.Level > 1 Then
                Dim t As Building = Game.Catalog.GetBuilding(f.BuildingId)
                f.BuildingId = GetBuildingId(t.hzg, f.Level)
            End If
        Next
    End Sub
    '================================================================================
    '　説　明：商業系施設の保管数を設定
    '　引　数：なし()
    '　戻り値：なし()
    '--------------------------------------------------------------------------------
    Public Sub ApplyStorageBonuses()
        ' Only trade-category plots above level 1 are updated, since ConstructBuilding already set
        ' level-1 slots. The count comes from SlotCountAtLevel using the type's hzp and the
        ' effective level, so a plot being upgraded keeps its old count.
        For Each f As Facility In facilityList
            If f.BuildingId > 0 AndAlso f.Level > 1 Then
                Dim d As Building = Game.Catalog.GetBuilding(f.BuildingId)
                Dim sisetsu As BuildingType = Game.Catalog.GetBuildingType(d.hzg)
                If sisetsu.hzr = GameData.BuildingCategory.trade Then
                    Dim depth As Integer = f.Level
                    If f.BuildTurnsLeft > 0 Then depth -= 1
                    Dim slotCount As Integer = Game.TradeRoutes.SlotCountAtLevel(sisetsu.hzp, depth)
                    Game.TradeRoutes.SetSlotCount(f.Section, f.Plot, slotCount)
                End If
            End If
        Next
    End Sub
    '================================================================================
    '　説　明：観光客の来訪率への加算(観光値)
    '--------------------------------------------------------------------------------
    Public ReadOnly Property EncounterBonus As Integer
        Get
            ' Returns the same value as Points, so it changes only when Points is stored again.
            Return Points
        End Get
    End Property
    '================================================================================
    '　説　明：食料の保管上限(行政府のレベルから)
    '--------------------------------------------------------------------------------
    Public Function MaxFoodStock() As Integer
        ' Five hundred per level of the highest working hq, e.g. level 3 allows 1500; without a
        ' working hq the limit is 0.
        Return GetMaxLevel(GameData.BuildingKind.hq) * 500
    End Function
    '================================================================================
    '　説　明：資源の保管上限(行政府のレベルから)
    '--------------------------------------------------------------------------------
    Public Function MaxMaterialStock() As Integer
        ' Same formula as MaxFoodStock.
        Return GetMaxLevel(GameData.BuildingKind.hq) * 500
    End Function
    '================================================================================
    '　説　明：ホットキーで移る番地を探す(前回の番地の次から、一巡する)
    '--------------------------------------------------------------------------------
    Public Property CurrentSection As Integer = 5
    ''' <summary>
    ''' 0-based position in facilityList just after the last hit, shared by all three hotkey
    ''' searches.
    ''' </summary>
    Private nextCursor As Integer = 0

    Private Function FindNext(ByRef sec As Integer, ByRef plot As Integer, ByVal kind As Integer) As Boolean
        ' Visits each plot once, starting just after the last hit and wrapping around. Example: 5
        ' plots and cursor 3 try positions 4, 5, 1, 2, 3. A hit at step n sets the cursor to
        ' (cursor + n) Mod Count, one past the hit, so the next search moves on. An empty list
        ' skips the loop and returns False.
        For n As Integer = 1 To facilityList.Count
            Dim f As Facility = facilityList((nextCursor + n - 1) Mod facilityList.Count + 1)
            If IsNextKind(f, kind) Then
                nextCursor = (nextCursor + n) Mod facilityList.Count
                sec = f.Section
                plot = f.Plot
                CurrentSection = sec
                Return True
            End If
        Next
        Return False
    End Function
    ' 1: an empty plot ready for a building; 2: a damaged building; 3: a finished building with staff
    ' places that nobody works in.
    Private Function IsNextKind(ByVal f As Facility, ByVal kind As Integer) As Boolean
        ' Any kind other than 1 or 2 uses the last test.
        Select Case kind
            Case 1
                Return f.BuildingId = 0 AndAlso f.DevelopmentTurnsLeft = 0
            Case 2
                Return f.BuildingId > 0 AndAlso f.Damage > 0
        End Select
        ' Excludes houses, buildings still under construction or being upgraded, and buildings
        ' whose row has hzi 0; what remains must have no workers.
        Return f.BuildingId > 0 AndAlso f.BuildTurnsLeft = 0 AndAlso Game.Catalog.GetBuilding(f.BuildingId).hzg <> GameData.BuildingKind.house AndAlso Game.Catalog.GetBuilding(f.BuildingId).hzi > 0 AndAlso Game.Populace.Workers(f.Id) = 0
    End Function
    ''' <summary>
    ''' These three wrappers share nextCursor, so switching from one kind to another continues from
    ''' the last hit of either.
    ''' </summary>
    Public Function NextBuildable(ByRef sec As Integer, ByRef plot As Integer) As Boolean
        Return FindNext(sec, plot, 1)
    End Function
    Public Function NextDamaged(ByRef sec As Integer, ByRef plot As Integer) As Boolean
        Return FindNext(sec, plot, 2)
    End Function
    Public Function NextIdle(ByRef sec As Integer, ByRef plot As Integer) As Boolean
        Return FindNext(sec, plot, 3)
    End Function
    ' Some building can be renovated (改修) now.
    Public Function HasNewPolicy() As Boolean
        ' Returns at the first plot that is finished and passes CanUpgradeFacility; an empty
        ' facility list gives False.
        For Each f As Facility In facilityList
            If f.BuildingId > 0 AndAlso f.BuildTurnsLeft = 0 AndAlso CanUpgradeFacility(f) Then Return True
        Next
        Return False
    End Function
End Class
