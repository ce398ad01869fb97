' The trade routes: horses carrying goods and tourists to other cities.
Partial Public Class TradeRoutes
    ' A trade route exists.
    Public ReadOnly Property emx As Boolean
        Get
            Return False
        End Get
    End Property
End Class
