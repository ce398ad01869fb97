' The items of the game (Data/items.txt).
Partial Public Class Catalog
    Public ReadOnly Items As Collection = LoadTable(Of ItemInfo)("items", "ID")

    Public Function GetItem(ByVal id As Integer) As ItemInfo
        Return Find(Of ItemInfo)(Items, id)
    End Function
    Public Function bsi(ByVal id As Integer) As StockItem
        Return New StockItem
    End Function
End Class

' The production data of an item: iae units made per order.
Public Class StockItem
    Public iae As Integer = 1
End Class
