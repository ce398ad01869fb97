' The trade routes: horses carrying goods and tourists to other cities.
' Each level of a 交易所 (trade_inn: "商品売却、観光客運搬の交易路増加") in the town gives one route, and
' each running trade holds one until it is settled or aborted (HorseCommandPanel: "交易路がありません
' 交易を中止するか、都市に停留所を設置してください"). A trade takes the horse to the city; at the turn end
' it arrives the goods are sold (SetCityLevel) or the tourists carried in, to spend in the town with
' the turn's other visitors, and the horse comes back tired.
Partial Public Class TradeRoutes
    Public Const SaleRun As Integer = 1
    Public Const TouristRun As Integer = 2

    Private ReadOnly runs As New List(Of TradeRun)
    Private nextRunId As Integer = 1

    Public Sub InitializeRoutes()
        runs.Clear()
        nextRunId = 1
    End Sub
    ' The routes' part of a save: "nextId;run;run…", each run "Id,Kind,CityId,HorseId,Goods,Count,Turns,Trip".
    Public Function SerializeRoutes() As String
        Dim parts As New List(Of String)
        parts.Add(CStr(nextRunId))
        For Each r As TradeRun In runs
            parts.Add(String.Join(",", r.Id, r.Kind, r.CityId, r.HorseId, r.Goods, r.Count, r.Turns, r.Trip))
        Next
        Return String.Join(";", parts)
    End Function
    Public Sub DeserializeRoutes(ByVal data As String)
        InitializeRoutes()
        If data = "" Then Return
        Dim parts() As String = data.Split(";"c)
        nextRunId = CInt(parts(0))
        For i As Integer = 1 To parts.Length - 1
            Dim v() As String = parts(i).Split(","c)
            Dim r As New TradeRun
            With r
                .Id = CInt(v(0))
                .Kind = CInt(v(1))
                .CityId = CInt(v(2))
                .HorseId = CInt(v(3))
                .Goods = CInt(v(4))
                .Count = CInt(v(5))
                .Turns = CInt(v(6))
                .Trip = CInt(v(7))
            End With
            runs.Add(r)
        Next
    End Sub

    ' Settles the routes at the end of a turn: the trades that arrive sell their goods (paid at the
    ' city's price) or bring their tourists (a party of the city's customer type joins the visitors),
    ' and their horses come back.
    Public Sub ProcessRoutes(ByRef messages As Collection, ByVal visitors As Collection)
        Dim done As Integer = 0
        For Each r As TradeRun In New List(Of TradeRun)(runs)
            r.Turns -= 1
            If r.Turns > 0 Then Continue For
            Dim city As String = Game.Ledger.GetCityName(r.CityId)
            done += 1
            If r.Kind = SaleRun Then
                Dim money As Integer = SalePrice(r.Goods, r.CityId) * r.Count
                Game.Ledger.AddMoney(money)
                Game.Ledger.SetCityLevel(r.CityId, r.Count)
                Game.AddReport(messages, "trade" & done, money, city & "で" & ItemName(r.Goods) & "を" & r.Count & "個売却しました(金+" & money & ")", False, 0, "ffffff")
            Else
                Dim party As New Encounter
                party.CityId = r.CityId
                party.CityType = Game.World.GetCity(r.CityId).Kind
                party.Level = r.Count
                visitors.Add(party)
                Game.Stable.AddCoach(r.Goods, 1)
                Game.AddReport(messages, "trade" & done, r.Count, city & "から観光客" & r.Count & "人を運びました", False, 0, "ffffff")
            End If
            ' Stable.ProcessTurn follows at the same turn end, so the horse rests for Trip turns after it.
            Game.Stable.ComeBack(r.HorseId, r.Trip + 1)
            runs.Remove(r)
        Next
        Game.AddReport(messages, "trade", done, done & "件の交易が終わりました", True, 0, "ffff00")
    End Sub

    ' A trade route is free.
    Public ReadOnly Property HasFreeRoute As Boolean
        Get
            Return runs.Count < RouteCount()
        End Get
    End Property
    ' The routes: one per level of each 交易所 (a renovation counts when done).
    Public Function RouteCount() As Integer
        Dim n As Integer = 0
        For Each f As Facility In Game.CityMap.GetFacilitiesOfKind(GameData.BuildingKind.trade_inn)
            If f.BuildTurnsLeft > 0 Then
                n += f.Level - 1
            Else
                n += f.Level
            End If
        Next
        Return n
    End Function
    Public Function RunCount() As Integer
        Return runs.Count
    End Function

    ' The highest 馬車馬制限 the town may trade with: 1, or that of the highest 馬車馬 licence bought.
    Public Function MaxRank() As Integer
        Dim rank As Integer = 1
        Dim licences() As GameData.OptionKind = {GameData.OptionKind.Operation1, GameData.OptionKind.Operation2, GameData.OptionKind.Operation3, GameData.OptionKind.Operation4}
        For i As Integer = 0 To licences.Length - 1
            If Game.Ledger(licences(i)) > 0 Then rank = i + 2
        Next
        Return rank
    End Function
    ' The horse can go to the city: not too far for it, and not above the rank.
    Public Function CanReach(ByVal horseId As Integer, ByVal cityId As Integer) As Boolean
        Dim c As CityData = Game.World.GetCity(cityId)
        Return c.Level <= Game.Stable.Reach(Game.Stable.GetHorse(horseId)) AndAlso c.Rank <= MaxRank()
    End Function
    ' The turns a trip to the city takes: its distance at SP 20, at least 1.
    Public Function TripTurns(ByVal horseId As Integer, ByVal cityId As Integer) As Integer
        Dim h As Horse = Game.Stable.GetHorse(horseId)
        Return Math.Max(1, Game.World.GetCity(cityId).Level * 20 \ Math.Max(1, h.Sp))
    End Function
    ' The price a city pays for one item: what its customers pay (GetSellPrice) times its 物価.
    Public Function SalePrice(ByVal item As Integer, ByVal cityId As Integer) As Integer
        Dim c As CityData = Game.World.GetCity(cityId)
        Return CInt(GetSellPrice(Game.Catalog.GetItem(item).Value, CType(c.Kind, GameData.CustomerType)) * Game.Ledger.GetGrowthFactor(c.Rank))
    End Function

    ' 商品売却リスト rows: the goods in stock, priced for the city (売却比率 = price / value).
    Public Function GetSaleRows(ByVal cityId As Integer) As ArrayList
        Dim rows As New ArrayList
        For Each it As ItemInfo In Game.Catalog.Items
            If GetStockCount(it.ID) <= 0 Then Continue For
            Dim item As New ListItem(9, False)
            item.Cell = "0"
            item.Cell = it.Name
            item.Cell = CStr(it.Value)
            item.Cell = CStr(GetStockCount(it.ID))
            item.Cell = CStr(it.Food)
            item.Cell = CStr(SalePrice(it.ID, cityId) * 100 \ Math.Max(1, it.Value)) & "%"
            item.Cell = Game.ItemNames.TypeName(CType(it.CharaType, GameData.CustomerType))
            item.Cell = CStr(GetPopularity(it.ID))
            item.Cell = CStr(it.ID)
            rows.Add(item)
        Next
        Return rows
    End Function

    ' The horse sets out to sell an item in the city, loaded with as many as its 力 carries (重さ each)
    ' and the stock holds; returns the number loaded (0: nothing to load, nothing done).
    Public Function StartSale(ByVal horseId As Integer, ByVal cityId As Integer, ByVal item As Integer) As Integer
        Dim h As Horse = Game.Stable.GetHorse(horseId)
        Dim n As Integer = Math.Min(GetStockCount(item), h.Pw \ Math.Max(1, Game.Catalog.GetItem(item).Food))
        If n <= 0 Then Return 0
        RemoveStock(item, n)
        AddRun(SaleRun, horseId, cityId, item, n)
        Return n
    End Function
    ' The horse sets out with a coach to bring the city's tourists (one per seat); returns their number.
    Public Function StartTransport(ByVal horseId As Integer, ByVal cityId As Integer, ByVal coachId As Integer) As Integer
        Dim seats As Integer = Catalog.Find(Of Coach)(Game.Stable.Coaches(), coachId).Seats
        Game.Stable.AddCoach(coachId, -1)
        AddRun(TouristRun, horseId, cityId, coachId, seats)
        Return seats
    End Function
    Private Sub AddRun(ByVal kind As Integer, ByVal horseId As Integer, ByVal cityId As Integer, ByVal goods As Integer, ByVal count As Integer)
        Dim trip As Integer = TripTurns(horseId, cityId)
        Dim r As New TradeRun
        With r
            .Id = nextRunId
            .Kind = kind
            .CityId = cityId
            .HorseId = horseId
            .Goods = goods
            .Count = count
            .Turns = trip
            .Trip = trip
        End With
        runs.Add(r)
        nextRunId += 1
        Game.Stable.SendOut(horseId, cityId)
    End Sub
    ' Stops a running trade: the horse comes back at once and the goods or the coach go back to stock.
    Public Sub AbortRun(ByVal id As Integer)
        Dim r As TradeRun = Nothing
        For Each x As TradeRun In runs
            If x.Id = id Then
                r = x
                Exit For
            End If
        Next
        If r.Kind = SaleRun Then
            RemoveStock(r.Goods, -r.Count)
        Else
            Game.Stable.AddCoach(r.Goods, 1)
        End If
        Game.Stable.ComeBack(r.HorseId, 0)
        runs.Remove(r)
    End Sub

    ' 中止リスト rows: the running trades (残り回数 = turn ends until the trade arrives), and after ID
    ' the trade's Kind (情報交易's CarryType).
    Public Function GetRunRows() As ArrayList
        Dim rows As New ArrayList
        For Each r As TradeRun In runs
            Dim h As Horse = Game.Stable.GetHorse(r.HorseId)
            Dim item As New ListItem(9, False)
            item.Cell = "0"
            item.Cell = Game.Ledger.GetCityName(r.CityId)
            item.Cell = CStr(r.Turns)
            If r.Kind = SaleRun Then
                item.Cell = "売却"
            Else
                item.Cell = "観光客"
            End If
            item.Cell = "出発済"
            item.Cell = h.Name
            item.Cell = "SP" & h.Sp & " ST" & h.St & " 力" & h.Pw
            If r.Kind = SaleRun Then
                item.Cell = ItemName(r.Goods) & " " & r.Count & "個"
            Else
                item.Cell = Catalog.Find(Of Coach)(Game.Stable.Coaches(), r.Goods).Name & " " & r.Count & "人"
            End If
            item.Cell = CStr(r.Id)
            item.Cell = CStr(r.Kind)
            rows.Add(item)
        Next
        Return rows
    End Function

    ' The goods (Inbound, 積荷) or tourists (Outbound, 客車) on their way with a city's trades.
    Public Function GetVolume(ByVal cityId As Integer, ByVal side As GameData.RouteSide) As Integer
        Dim kind As Integer = TouristRun
        If side = GameData.RouteSide.Inbound Then kind = SaleRun
        Dim n As Integer = 0
        For Each r As TradeRun In runs
            If r.CityId = cityId AndAlso r.Kind = kind Then n += r.Count
        Next
        Return n
    End Function
End Class

' A running trade: a horse on its way to a city with Count of item Goods (SaleRun) or with coach Goods
' and Count tourists' seats (TouristRun); Turns left of a Trip of that many turns.
Public Class TradeRun
    Public Id As Integer
    Public Kind As Integer
    Public CityId As Integer
    Public HorseId As Integer
    Public Goods As Integer
    Public Count As Integer
    Public Turns As Integer
    Public Trip As Integer
End Class
