' The town's stock of goods, delivery requests and production.
Partial Public Class TradeRoutes
    Public Function ShippedCount() As Integer
        Return 0
    End Function
    Public Function StockCount() As Integer
        Return 0
    End Function
    Public Function enw() As ArrayList
        Return New ArrayList
    End Function
    Public Function enx(ByVal id As Integer) As Boolean
        Return False
    End Function
    Public Function eny(ByVal id As Integer) As String
        Return ""
    End Function
    Public Function ema() As ArrayList
        Return New ArrayList
    End Function
    Public Function elz(ByVal id As Integer, ByVal n As Integer) As Integer
        Return 0
    End Function
End Class
