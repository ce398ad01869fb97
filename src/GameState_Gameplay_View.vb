Partial Public Class GameState
    ' The storage capacity of the town (PartyState's Capacity perks read it).
    Public ReadOnly Property ResourceCapacity As Integer
        Get
            Return Game.CityMap.MaxMaterialStock()
        End Get
    End Property

    ' The scroll position of the town view (CityScreen). Not saved.
    Public Property ViewX As Integer
    Public Property ViewY As Integer
End Class
