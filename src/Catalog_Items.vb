' The items of the game (Data/items.txt). Each record is a StockItem: the readable fields of ItemInfo,
' and for the goods made in the town the maker (Maker: 1 工場, 2 工房, 0 none) and the units one
' production order makes (iae).
Partial Public Class Catalog
    Public ReadOnly Items As Collection = LoadTable(Of StockItem)("items", "ID")

    Public Function GetItem(ByVal id As Integer) As ItemInfo
        Return Find(Of ItemInfo)(Items, id)
    End Function
    Public Function GetStockItem(ByVal id As Integer) As StockItem
        Return Find(Of StockItem)(Items, id)
    End Function
End Class

' An item with its production data: Maker (1 工場, 2 工房, 0 not made here), iae units per order.
Public Class StockItem
    Inherits ItemInfo
    Public Maker As Integer
    Public iae As Integer
End Class
