' The shelves of the shops: what each slot offers, its prices and its customers.
Partial Public Class TradeRoutes
    Private ReadOnly sold As New Dictionary(Of Integer, Integer)   ' item id → units sold in all

    ' Shelf slot i of a plot (a blank one where the plot has none).
    Public Function GetShopEntry(ByVal sec As Integer, ByVal plot As Integer, ByVal i As Integer) As ShopEntry
        Dim e As ShopEntry = Nothing
        If slots.TryGetValue(SlotKey(sec, plot, i), e) Then Return e
        Return NewEntry(i)
    End Function
    ' A blank shelf slot numbered i.
    Private Function NewEntry(ByVal i As Integer) As ShopEntry
        Dim e As New ShopEntry("僕は王国行政官")
        e.ShopNumber = i
        Return e
    End Function
    ' The number of shelf slots of a plot.
    Public Function GetSlotCount(ByVal sec As Integer, ByVal plot As Integer) As Integer
        Dim n As Integer = 0
        For Each k As String In slots.Keys
            If k.StartsWith(SlotKey(sec, plot, 0).Substring(0, 6)) Then n += 1
        Next
        Return n
    End Function
    ' The cost a shelf may hold: one per slot when selling, ten per level otherwise.
    Public Function GetMaxCost(ByVal mode As GameData.ShopMode, ByVal level As Integer) As Integer
        If mode = GameData.ShopMode.店の状態_売却 Then Return SlotCountAtLevel(GameData.BuildingKind.bar, level)
        Return level * 10
    End Function
    ' The purchase price of an item (wholesale: half its value).
    Public Function GetPurchasePrice(ByVal item As Integer, ByVal wholesale As Boolean) As Integer
        Dim v As Integer = Game.Catalog.GetItem(item).Value
        If wholesale Then Return v \ 2
        Return v
    End Function
    ' The cost of the raw materials of an item.
    Public Function GetItemReqValue(ByVal item As Integer) As Integer
        Return Game.Catalog.GetItem(item).ReqFood * 2
    End Function
    ' The customers of a type in the town: nobles are wealthy, merchants and artisans middle, farmers poor.
    Public Function GetCustomerCount(ByVal type As GameData.CustomerType) As Integer
        Select Case type
            Case GameData.CustomerType.Wealthy
                Return Game.Populace.ClassCount(GameData.CitySide.Noble)
            Case GameData.CustomerType.Middle
                Return Game.Populace.ClassCount(GameData.CitySide.Merchant) + Game.Populace.ClassCount(GameData.CitySide.Artisan)
        End Select
        Return Game.Populace.ClassCount(GameData.CitySide.Farmer)
    End Function
    ' The price a customer type pays for a value.
    Public Function GetSellPrice(ByVal value As Integer, ByVal type As GameData.CustomerType) As Integer
        Select Case type
            Case GameData.CustomerType.Wealthy
                Return value * 3 \ 2
            Case GameData.CustomerType.Poor
                Return value * 2 \ 3
        End Select
        Return value
    End Function
    Public Function CustomerLabel(ByVal name As String, ByVal type As GameData.CustomerType) As String
        Return name & "(" & Game.ItemNames.TypeName(type) & ")"
    End Function
    Public Function GetPicFileName(ByVal item As Integer) As String
        Return "t" & item.ToString("000")
    End Function
    Public Function GetSoldCount(ByVal item As Integer) As Integer
        Dim n As Integer = 0
        sold.TryGetValue(item, n)
        Return n
    End Function
    ' Popularity grows with what was sold: one point a ten, at most 100.
    Public Function GetPopularity(ByVal item As Integer) As Integer
        Return Math.Min(100, GetSoldCount(item) \ 10)
    End Function

    ' The shops sell to the turn's visitors (Encounter parties of Level visitors): each visitor buys one
    ' of every slot whose item's customer type is the party's, while the slot holds one. The slot's
    ' Sold, the shop's guests (Guests, the visitors who bought) and sales (Sales) are this turn's; the sales
    ' come in less the goods' cost, and each visitor's city records what it bought.
    Public Sub SellToVisitors(ByVal visitors As Collection, ByRef messages As Collection)
        Dim holds, price, cost As Integer
        Dim n As Integer = 0
        For Each kind As GameData.BuildingKind In New GameData.BuildingKind() {GameData.BuildingKind.shop, GameData.BuildingKind.restaurant, GameData.BuildingKind.bar}
            For Each f As Facility In Game.CityMap.GetFacilitiesOfKind(kind)
                Dim count As Integer = GetSlotCount(f.Section, f.Plot)
                f.Guests = 0
                f.Sales = 0
                For i As Integer = 1 To count
                    GetShopEntry(f.Section, f.Plot, i).Sold = 0
                Next
                For Each v As Encounter In visitors
                    Dim guests As Integer = 0
                    For i As Integer = 1 To count
                        Dim e As ShopEntry = GetShopEntry(f.Section, f.Plot, i)
                        If e.Number > 0 AndAlso Game.Catalog.GetItem(e.Number).CharaType = v.CityType Then
                            SlotTerms(kind, e, holds, price, cost)
                            Dim k As Integer = Math.Min(v.Level, holds - e.Sold)
                            e.Sold += k
                            sold(e.Number) = GetSoldCount(e.Number) + k
                            f.Sales += k * price
                            guests = Math.Max(guests, k)
                            Game.Ledger.SetCityLevel(v.CityId, k)
                        End If
                    Next
                    f.Guests += guests
                Next
                Dim total As Integer = 0
                For i As Integer = 1 To count
                    If GetShopEntry(f.Section, f.Plot, i).Number > 0 Then
                        SlotTerms(kind, GetShopEntry(f.Section, f.Plot, i), holds, price, cost)
                        total += cost
                    End If
                Next
                Game.Ledger.AddMoney(f.Sales - total)
                If f.Sales > 0 OrElse total > 0 Then
                    n += 1
                    Game.AddReport(messages, "shop" & n, f.Sales, Game.CityMap.GetDistrictName(f.Section) & "地区" & f.Plot & "番地の" & Game.ItemNames.BuildingName(kind) & " 客" & f.Guests & "人 売上" & f.Sales & "エニス(仕入値" & total & "エニス)", False, 0, "ffffff")
                End If
            Next
        Next
        Game.AddReport(messages, "shop", n, "店の売上", True, 0, "ffff00")
    End Sub
    ' What shelf slot e of a shop kind holds for a turn (販売数 …/holds), the price of one and the cost
    ' of its goods, as the town's hover counts them (仕入値, 原料費).
    Public Sub SlotTerms(ByVal kind As GameData.BuildingKind, ByVal e As ShopEntry, ByRef holds As Integer, ByRef price As Integer, ByRef cost As Integer)
        Dim it As ItemInfo = Game.Catalog.GetItem(e.Number)
        Dim type As GameData.CustomerType = CType(it.CharaType, GameData.CustomerType)
        Select Case kind
            Case GameData.BuildingKind.shop
                holds = e.Value
                price = it.Value
                cost = GetPurchasePrice(it.ID, True) * e.Sold
                If it.IsBulk Then cost = GetPurchasePrice(it.ID, True) * e.Value
            Case GameData.BuildingKind.restaurant
                holds = it.CharaNumber
                price = it.Value
                cost = GetItemReqValue(it.ID)
            Case Else
                holds = GetCustomerCount(type)
                price = GetSellPrice(it.Value, type)
                cost = GetPurchasePrice(it.ID, True)
        End Select
    End Sub
End Class

' One item (Data/items.txt, keyed by ID): its value, the food it weighs on a shelf (Food) or takes to make
' (ReqFood), its customer type and how many it serves, and whether it is sold in bulk.
Public Class ItemInfo
    Public ID As Integer
    Public Name As String = ""
    Public Label As String = ""
    Public Value As Integer
    Public Food As Integer
    Public ReqFood As Integer
    Public CharaType As Integer
    Public CharaNumber As Integer
    Public IsBulk As Boolean
End Class

' One shelf slot of a shop: its number, the item on it (0 = none), the amount, the sale type and what was sold.
Public Class ShopEntry
    Private ReadOnly key As String
    Public ShopNumber As Integer
    Public Number As Integer
    Public Value As Integer
    Public SellType As Integer
    Public Sold As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal data As String)
        Me.key = key
        Dim v() As String = data.Split(","c)
        Number = CInt(v(0))
        Value = CInt(v(1))
        If v.Length > 2 Then
            ShopNumber = CInt(v(2))
            SellType = CInt(v(3))
            Sold = CInt(v(4))
        End If
    End Sub
    Public Function Serialize() As String
        Return Number & "," & Value & "," & ShopNumber & "," & SellType & "," & Sold
    End Function
End Class
