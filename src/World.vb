' The world around the town: the calendar, the foreign cities (Data/cities.txt) and the rewards for
' population (Data/popbonus.txt).
Public Class World
    Private cities As Collection
    Private bonuses As Collection

    Public Function TurnsPerSeason() As Integer
        Return 12
    End Function
    Public Function SeasonsPerYear() As Integer
        Return 4
    End Function

    ' The cities in file order, keyed "ID" & Id.
    Public Function GetCities() As Collection
        If cities Is Nothing Then cities = Catalog.LoadTable(Of CityData)("cities", "Id")
        Return cities
    End Function
    Public Function GetCity(ByVal id As Integer) As CityData
        Return Catalog.Find(Of CityData)(GetCities(), id)
    End Function

    ' The population bonuses, by Threshold ascending (GameState.AdvanceTurn hands them out in this order).
    Public Function GetPopulationBonuses() As Collection
        If bonuses Is Nothing Then
            Dim table As Collection = Catalog.LoadTable(Of PopulationBonus)("popbonus", "Id")
            bonuses = New Collection
            Dim sorted As New List(Of PopulationBonus)
            For Each b As PopulationBonus In table
                Dim i As Integer = sorted.Count
                Do While i > 0 AndAlso sorted(i - 1).Threshold > b.Threshold
                    i -= 1
                Loop
                sorted.Insert(i, b)
            Next
            For Each b As PopulationBonus In sorted
                bonuses.Add(b, "ID" & b.Id)
            Next
        End If
        Return bonuses
    End Function
End Class
