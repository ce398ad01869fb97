' The town's stock of goods, delivery requests and production.
' Production: the factory (工場, Maker 1) and the workshop (工房, Maker 2) each keep a queue of orders
' (item, units), set by their panels. At each turn end each makes as many units of its first order as its
' power allows (the factory CalculateCommerceIncome, the workshop CalculateIndustryIncome); the rest
' goes on next turn. Their raw materials (原料費 a unit, TradeRoutes.GetItemReqValue) are paid and the
' goods go into the stock; an order the money can't pay waits.
' Delivery requests (納品依頼): three at a time, from the world's cities, each for goods made here, with
' a deadline in turns (期限), a reward (報酬) and kingdom points (王国ポイント). They age at each turn
' end; expired ones go and new ones fill up to three.
Partial Public Class TradeRoutes
    Private Const MaxRequests As Integer = 3
    Private ReadOnly queues As New Dictionary(Of Integer, List(Of KeyValuePair(Of Integer, Integer)))
    Private ReadOnly requests As New List(Of DeliveryRequest)
    Private nextRequestId As Integer

    Public Sub InitializeOrders()
        queues.Clear()
        requests.Clear()
        nextRequestId = 1
        AddRequests(New Collection, 0)
    End Sub

    ' The requests' and production's part of a save: "nextId/factory queue/workshop queue/requests",
    ' queues as "item,units:…", requests as DeliveryRequest.Serialize joined by ":".
    Public Function SerializeOrders() As String
        Dim parts As New List(Of String)
        parts.Add(CStr(nextRequestId))
        For maker As Integer = 1 To 2
            Dim orders As New List(Of String)
            For Each p As KeyValuePair(Of Integer, Integer) In GetQueue(maker)
                orders.Add(p.Key & "," & p.Value)
            Next
            parts.Add(String.Join(":", orders))
        Next
        Dim list As New List(Of String)
        For Each r As DeliveryRequest In requests
            list.Add(r.Serialize())
        Next
        parts.Add(String.Join(":", list))
        Return String.Join("/", parts)
    End Function
    Public Sub DeserializeOrders(ByVal data As String)
        queues.Clear()
        requests.Clear()
        Dim parts() As String = data.Split("/"c)
        nextRequestId = 1
        If parts(0) <> "" Then nextRequestId = CInt(parts(0))
        For maker As Integer = 1 To Math.Min(2, parts.Length - 1)
            If parts(maker) = "" Then Continue For
            For Each e As String In parts(maker).Split(":"c)
                Dim v() As String = e.Split(","c)
                GetQueue(maker).Add(New KeyValuePair(Of Integer, Integer)(CInt(v(0)), CInt(v(1))))
            Next
        Next
        If parts.Length > 3 AndAlso parts(3) <> "" Then
            For Each e As String In parts(3).Split(":"c)
                requests.Add(New DeliveryRequest(e))
            Next
        End If
    End Sub

    ' Makes what the power allows of the first order of each queue, then ages the requests and fills
    ' them up to three.
    Public Sub ProcessProduction(ByRef messages As Collection)
        Dim n As Integer = 0
        For maker As Integer = 1 To 2
            Dim q As List(Of KeyValuePair(Of Integer, Integer)) = GetQueue(maker)
            If q.Count = 0 Then Continue For
            Dim item As Integer = q(0).Key
            Dim units As Integer
            If maker = 1 Then
                units = Game.CityMap.CalculateCommerceIncome()
            Else
                units = Game.CityMap.CalculateIndustryIncome()
            End If
            units = Math.Min(units, q(0).Value)
            Dim cost As Integer = GetItemReqValue(item) * units
            n += 1
            If Game.Ledger.Money >= cost Then
                Game.Ledger.SpendMoney(cost)
                stock(item) = GetStockCount(item) + units
                q(0) = New KeyValuePair(Of Integer, Integer)(item, q(0).Value - units)
                Game.AddReport(messages, "production" & n, units, MakerName(maker) & "で" & ItemName(item) & "を" & units & "個生産しました(原料費" & cost & "エニス 残り" & q(0).Value & "個)", False, 0, "ffffff")
                If q(0).Value = 0 Then q.RemoveAt(0)
            Else
                Game.AddReport(messages, "production" & n, 1, MakerName(maker) & "の" & ItemName(item) & "は原料費" & cost & "エニスが足りず生産できませんでした", False, 0, "ff0000")
            End If
        Next
        Game.AddReport(messages, "production", n, "工場と工房で" & n & "件の生産をしました", True, 0, "ffff00")

        n = 0
        For Each r As DeliveryRequest In New List(Of DeliveryRequest)(requests)
            r.Deadline -= 1
            If r.Deadline <= 0 Then
                requests.Remove(r)
                n += 1
                Game.AddReport(messages, "delivery" & n, 1, Game.Ledger.GetCityName(r.CityId) & "の" & ItemName(r.Item) & "の納品依頼は期限が切れました", False, 0, "ffffff")
            End If
        Next
        n = AddRequests(messages, n)
        Game.AddReport(messages, "delivery", n, "納品依頼", True, 0, "ffff00")
    End Sub

    ' New requests up to three, each a report line after the n already there; the new count of lines.
    Private Function AddRequests(ByVal messages As Collection, ByVal n As Integer) As Integer
        Dim goods As New List(Of StockItem)
        For Each i As StockItem In Game.Catalog.Items
            If i.Maker > 0 Then goods.Add(i)
        Next
        Dim cities As Collection = Game.World.GetCities()
        Do While requests.Count < MaxRequests
            Dim it As StockItem = goods(Dice.Roll(0, goods.Count - 1))
            Dim city As CityData = CType(cities(Dice.Roll(1, cities.Count)), CityData)
            Dim r As New DeliveryRequest
            With r
                .Id = nextRequestId
                .CityId = city.Id
                .Item = it.ID
                .Count = it.iae * Dice.Roll(1, 3)
                .Deadline = Dice.Roll(6, 12)
            End With
            r.Reward = it.Value * r.Count
            r.Points = 1 + r.Count \ 5
            nextRequestId += 1
            requests.Add(r)
            n += 1
            Game.AddReport(messages, "delivery" & n, 1, city.Name & "から" & it.Name & r.Count & "個の納品依頼が届きました", False, 0, "ffffff")
        Loop
        Return n
    End Function

    ' The orders queued at a maker (1 工場, 2 工房), the first made first: (item, units).
    Public Function GetQueue(ByVal maker As Integer) As List(Of KeyValuePair(Of Integer, Integer))
        If Not queues.ContainsKey(maker) Then queues(maker) = New List(Of KeyValuePair(Of Integer, Integer))
        Return queues(maker)
    End Function
    ' Replaces a maker's queue with the (item, units) pairs of orders (ProductionPanel.ReservationRequested).
    Public Sub SetQueue(ByVal maker As Integer, ByVal orders As Collection)
        Dim q As List(Of KeyValuePair(Of Integer, Integer)) = GetQueue(maker)
        q.Clear()
        For Each p As KeyValuePair(Of Integer, Integer) In orders
            q.Add(p)
        Next
    End Sub

    Public Shared Function MakerName(ByVal maker As Integer) As String
        Select Case maker
            Case 1
                Return "工場"
            Case 2
                Return "工房"
        End Select
        Return "なし"
    End Function
    Private Shared Function KindName(ByVal maker As Integer) As String
        Select Case maker
            Case 1
                Return "食品"
            Case 2
                Return "工芸品"
        End Select
        Return "原料"
    End Function

    ' The goods a maker makes (生産物リスト); 予約数 counts the orders for each in reserved, the
    ' (item, units) pairs of the panel's queue.
    Public Function BuildProductRows(ByVal maker As Integer, ByVal reserved As Collection) As ArrayList
        Dim rows As New ArrayList
        For Each it As StockItem In Game.Catalog.Items
            If it.Maker <> maker Then Continue For
            Dim orders As Integer = 0
            For Each p As KeyValuePair(Of Integer, Integer) In reserved
                If p.Key = it.ID Then orders += p.Value \ it.iae
            Next
            Dim rawCost As Integer = GetItemReqValue(it.ID)
            Dim row As New ListItem(16, False)
            row.Cell = "0"
            row.Cell = it.Name
            row.Cell = KindName(maker)
            row.Cell = "なし"
            row.Cell = Game.ItemNames.TypeName(CType(it.CharaType, GameData.CustomerType))
            row.Cell = CStr(it.Food)
            row.Cell = CStr(GetStockCount(it.ID))
            row.Cell = CStr(rawCost * it.iae)
            row.Cell = CStr(it.Value)
            row.Cell = CStr(it.iae)
            row.Cell = CStr(rawCost)
            row.Cell = CStr((it.Value - rawCost) * it.iae)
            row.Cell = CStr(GetSoldCount(it.ID))
            row.Cell = "1"
            row.Cell = CStr(orders)
            row.Cell = CStr(it.ID)
            rows.Add(row)
        Next
        Return rows
    End Function

    ' The units of goods held.
    Public Function StockCount() As Integer
        Dim total As Integer = 0
        For Each n As Integer In stock.Values
            If n > 0 Then total += n
        Next
        Return total
    End Function
    ' The units of goods on their way out: the cargo (積荷) on the routes to the world's cities. The
    ' end-turn alert ストレージアイテムがあります shows while more lie in the stock.
    Public Function ShippedCount() As Integer
        Dim n As Integer = 0
        For Each c As CityData In Game.World.GetCities()
            n += GetVolume(c.Id, GameData.RouteSide.Inbound)
        Next
        Return n
    End Function

    ' The open delivery requests (納品依頼リスト: check, 商品名, 納品数, 在庫, 期限, 報酬, 王国ポイント, ID);
    ' 在庫 is red while it is short of 納品数.
    Public Function BuildRequestRows() As ArrayList
        Dim rows As New ArrayList
        For Each r As DeliveryRequest In requests
            Dim row As New ListItem(8, False)
            row.Cell = "0"
            row.Cell = ItemName(r.Item)
            row.Cell = CStr(r.Count)
            If GetStockCount(r.Item) < r.Count Then row.CellColor = "ff0000"
            row.Cell = CStr(GetStockCount(r.Item))
            row.Cell = CStr(r.Deadline)
            row.Cell = CStr(r.Reward)
            row.Cell = CStr(r.Points)
            row.Cell = CStr(r.Id)
            rows.Add(row)
        Next
        Return rows
    End Function
    ' The open request id, or Nothing.
    Private Function FindRequest(ByVal id As Integer) As DeliveryRequest
        For Each r As DeliveryRequest In requests
            If r.Id = id Then Return r
        Next
        Return Nothing
    End Function
    ' Request id can be delivered: the stock holds its goods and an order (命令書) is left.
    Public Function CanDeliver(ByVal id As Integer) As Boolean
        Dim r As DeliveryRequest = FindRequest(id)
        Return r IsNot Nothing AndAlso GetStockCount(r.Item) >= r.Count AndAlso Game.Ledger.CanHireWorker()
    End Function
    ' Delivers request id: the goods leave the stock, the reward and the points are paid, one order
    ' is used and the request goes. The message to show.
    Public Function Deliver(ByVal id As Integer) As String
        Dim r As DeliveryRequest = FindRequest(id)
        RemoveStock(r.Item, r.Count)
        Game.Ledger.AddMoney(r.Reward)
        Game.Ledger.AddKnowledge(r.Points)
        Game.Ledger.AddWorkers(1)
        requests.Remove(r)
        Return Game.Ledger.GetCityName(r.CityId) & "に" & ItemName(r.Item) & "を" & r.Count & "個納品しました" & vbCrLf & "報酬" & r.Reward & "エニス 王国ポイント" & r.Points
    End Function

    ' The goods held (在庫リスト: 商品名, 値段, 種類, 重さ, 客層, 売却数, 賞味期限, レシピ, 在庫, the four
    ' buttons, 処分数, ID). 値段 is the disposal price, half the value.
    Public Function BuildStockRows() As ArrayList
        Dim rows As New ArrayList
        For Each it As StockItem In Game.Catalog.Items
            If GetStockCount(it.ID) <= 0 Then Continue For
            Dim row As New ListItem(15, False)
            row.Cell = it.Name
            row.Cell = CStr(it.Value \ 2)
            row.Cell = KindName(it.Maker)
            row.Cell = CStr(it.Food)
            row.Cell = Game.ItemNames.TypeName(CType(it.CharaType, GameData.CustomerType))
            row.Cell = CStr(GetSoldCount(it.ID))
            row.Cell = "なし"
            row.Cell = MakerName(it.Maker)
            row.Cell = CStr(GetStockCount(it.ID))
            For b As Integer = 1 To 4
                row.Cell = ""
            Next
            row.Cell = "0"
            row.Cell = CStr(it.ID)
            rows.Add(row)
        Next
        Return rows
    End Function
    ' Disposes of n units of an item (at most those held) at half its value; the proceeds.
    Public Function DisposeStock(ByVal id As Integer, ByVal n As Integer) As Integer
        n = Math.Min(n, GetStockCount(id))
        RemoveStock(id, n)
        Return (Game.Catalog.GetItem(id).Value \ 2) * n
    End Function
End Class

' A delivery request: Count units of Item for the city CityId within Deadline turns, for Reward money
' and Points kingdom points. Saved as "Id,CityId,Item,Count,Deadline,Reward,Points".
Public Class DeliveryRequest
    Public Id, CityId, Item, Count, Deadline, Reward, Points As Integer

    Public Sub New()
    End Sub
    Public Sub New(ByVal data As String)
        Dim v() As String = data.Split(","c)
        Id = CInt(v(0))
        CityId = CInt(v(1))
        Item = CInt(v(2))
        Count = CInt(v(3))
        Deadline = CInt(v(4))
        Reward = CInt(v(5))
        Points = CInt(v(6))
    End Sub
    Public Function Serialize() As String
        Return Id & "," & CityId & "," & Item & "," & Count & "," & Deadline & "," & Reward & "," & Points
    End Function
End Class
