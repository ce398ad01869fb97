' Trade and stock: the goods the town holds, the item names (Data/items.txt) and the shelf slots of
' the shops (shop, restaurant, bar plots). The routes have no running cost.
Partial Public Class TradeRoutes
    Private stock As New Dictionary(Of Integer, Integer)          ' item id → count held
    Private ReadOnly slots As New SortedDictionary(Of String, ShopEntry)   ' SlotKey(sec, plot, i) → shelf entry

    Private Shared Function SlotKey(ByVal sec As Integer, ByVal plot As Integer, ByVal i As Integer) As String
        Return sec.ToString("00") & "," & plot.ToString("00") & "," & i.ToString("00")
    End Function

    ' Empties the stock and the shelves (new game).
    Public Sub Initialize()
        stock.Clear()
        slots.Clear()
        sold.Clear()
        InitializeRoutes()
        InitializeOrders()
    End Sub

    ' The number of an item held.
    Public Function GetStockCount(ByVal item As Integer) As Integer
        If stock.ContainsKey(item) Then Return stock(item)
        Return 0
    End Function
    ' The name of an item.
    Public Function ItemName(ByVal item As Integer) As String
        Return Game.Catalog.GetItem(item).Name
    End Function
    ' Uses n of an item.
    Public Sub RemoveStock(ByVal item As Integer, ByVal n As Integer)
        stock(item) = GetStockCount(item) - n
    End Sub

    ' The number of shelf slots of a shop kind at a level.
    Public Function SlotCountAtLevel(ByVal kind As GameData.BuildingKind, ByVal level As Integer) As Integer
        Select Case kind
            Case GameData.BuildingKind.shop, GameData.BuildingKind.restaurant, GameData.BuildingKind.bar
                Return level + 1
        End Select
        Return 0
    End Function
    ' Creates shelf slot i of a plot (an empty one; a slot already there is kept).
    Public Sub AddSlot(ByVal sec As Integer, ByVal plot As Integer, ByVal i As Integer)
        Dim key As String = SlotKey(sec, plot, i)
        If Not slots.ContainsKey(key) Then slots.Add(key, NewEntry(i))
    End Sub
    ' Sets the number of shelf slots of a plot to n (0: removes them all).
    Public Sub SetSlotCount(ByVal sec As Integer, ByVal plot As Integer, Optional ByVal n As Integer = 0)
        Dim prefix As String = SlotKey(sec, plot, 0).Substring(0, 6)
        For Each key As String In New List(Of String)(slots.Keys)
            If key.StartsWith(prefix) AndAlso CInt(key.Substring(6)) > n Then slots.Remove(key)
        Next
        For i As Integer = 1 To n
            AddSlot(sec, plot, i)
        Next
    End Sub

    ' The running cost of the routes.
    Public Function Upkeep() As Integer
        Return 0
    End Function

    ' "id,count:…/sec,plot,i,entry:…/id,sold:…"
    Public Function Serialize() As String
        Dim t As New List(Of String)
        For Each p As KeyValuePair(Of String, ShopEntry) In slots
            t.Add(p.Key & "," & p.Value.Serialize())
        Next
        Return JoinCounts(stock) & "/" & String.Join(":", t) & "/" & JoinCounts(sold)
    End Function
    Public Sub Deserialize(ByVal data As String)
        Initialize()
        Dim parts() As String = data.Split("/"c)
        SplitCounts(parts(0), stock)
        If parts.Length > 2 Then SplitCounts(parts(2), sold)
        If parts.Length > 1 AndAlso parts(1) <> "" Then
            For Each e As String In parts(1).Split(":"c)
                Dim v() As String = e.Split(New Char() {","c}, 4)
                slots(SlotKey(CInt(v(0)), CInt(v(1)), CInt(v(2)))) = New ShopEntry("僕は王国行政官", v(3))
            Next
        End If
    End Sub
    ' Item counts as "id,count:…", and back.
    Private Shared Function JoinCounts(ByVal counts As Dictionary(Of Integer, Integer)) As String
        Dim s As New List(Of String)
        For Each p As KeyValuePair(Of Integer, Integer) In counts
            s.Add(p.Key & "," & p.Value)
        Next
        Return String.Join(":", s)
    End Function
    Private Shared Sub SplitCounts(ByVal data As String, ByVal counts As Dictionary(Of Integer, Integer))
        If data = "" Then Return
        For Each e As String In data.Split(":"c)
            Dim v() As String = e.Split(","c)
            counts(CInt(v(0))) = CInt(v(1))
        Next
    End Sub
End Class
