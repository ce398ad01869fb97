' The residents of the town (Game.Populace = Game.Residents = Game.Population): how many of each
' class (GameData.CitySide) live in each house, and how many work in each facility.
' Nobles live in noble houses, the other classes in houses. Merchants work in the trade buildings
' that have staff places, artisans in the industry buildings; a worker is one of the residents.
Public Class Populace
    Private ReadOnly homes As New Dictionary(Of Integer, Integer()) ' house facility id → residents by class
    Private ReadOnly jobs As New Dictionary(Of Integer, Integer()) ' facility id → workers by class

    ' A new town: every house filled up to its capacity (houses with merchants, artisans and
    ' farmers in turn), then the staff places filled.
    Public Sub Initialize()
        homes.Clear()
        jobs.Clear()
        For Each f As Facility In Game.CityMap.GetFacilitiesOfKind(GameData.BuildingKind.noble_house)
            Add(homes, f.Id, GameData.CitySide.Noble, Capacity(GameData.BuildingKind.noble_house, f))
        Next
        Dim commoners() As GameData.CitySide = {GameData.CitySide.Merchant, GameData.CitySide.Artisan, GameData.CitySide.Farmer}
        Dim n As Integer = 0
        For Each f As Facility In Game.CityMap.GetFacilitiesOfKind(GameData.BuildingKind.house)
            For i As Integer = 1 To Capacity(GameData.BuildingKind.house, f)
                Add(homes, f.Id, commoners(n Mod 3), 1)
                n += 1
            Next
        Next
        AssignWorkers()
    End Sub

    ' The end of a turn: each newcomer (GameState.BuildEvents) moves into a house of its class with
    ' room left, if there is one; then the staff places are filled.
    Public Sub ProcessTurn(ByVal incidents As Collection, ByRef messages As Collection)
        Dim settled As Integer = 0
        For Each inc As Incident In incidents
            Dim house As Integer = Game.CityMap.FindReplaceableFacility(CType(inc.Kind, GameData.CitySide))
            If house > 0 Then
                Add(homes, house, CType(inc.Kind, GameData.CitySide), 1)
                settled += 1
            End If
        Next
        If settled > 0 Then Game.AddReport(messages, "newresidents", settled, settled & "人が町に移り住みました", False, 0, "ffffff")
        AssignWorkers()
    End Sub

    ' People living in a house.
    Public Function Residents(ByVal facilityId As Integer) As Integer
        Return Sum(homes, facilityId)
    End Function

    ' Workers of a facility.
    Public Function Workers(ByVal facilityId As Integer) As Integer
        Return Sum(jobs, facilityId)
    End Function

    ' A house is pulled down: its residents leave the town, and their jobs with them.
    Public Sub Evict(ByVal facilityId As Integer)
        homes.Remove(facilityId)
        For side As Integer = Game.ItemNames.FirstSide() To Game.ItemNames.LastSide()
            Dim excess As Integer = Employed(side) - ClassCount(side)
            For Each id As Integer In New List(Of Integer)(jobs.Keys)
                If excess <= 0 Then Exit For
                Dim n As Integer = Math.Min(excess, jobs(id)(side))
                jobs(id)(side) -= n
                excess -= n
                If Sum(jobs, id) = 0 Then jobs.Remove(id)
            Next
        Next
    End Sub

    ' A facility is pulled down: its workers of class side are out of work (they stay residents).
    Public Sub ReleaseWorkers(ByVal side As GameData.CitySide, ByVal facilityId As Integer)
        If Not jobs.ContainsKey(facilityId) Then Return
        jobs(facilityId)(side) = 0
        If Sum(jobs, facilityId) = 0 Then jobs.Remove(facilityId)
    End Sub

    Public Function Total() As Integer
        Dim n As Integer = 0
        For Each r As Integer() In homes.Values
            For Each v As Integer In r
                n += v
            Next
        Next
        Return n
    End Function
    Public Function ClassCount(ByVal side As GameData.CitySide) As Integer
        Dim n As Integer = 0
        For Each r As Integer() In homes.Values
            n += r(side)
        Next
        Return n
    End Function

    ' Food eaten per turn: one for each resident.
    Public Function FoodNeed() As Integer
        Return Total()
    End Function
    ' Money paid per turn: one for each resident.
    Public Function Upkeep() As Integer
        Return Total()
    End Function

    ' The support of a class, from the laws in force as their texts state (GameState.GetProjectText).
    ' Above 0 it draws newcomers of that class (GameState.BuildEvents).
    Public Function ClassLevel(ByVal side As GameData.CitySide) As Integer
        Dim all As Integer = 0
        Dim own As Integer = 0
        Dim ledger As GameState = Game.Ledger
        If ledger.HasProject(GameData.ItemKind.None) Then all -= 3
        If ledger.HasProject(GameData.ItemKind.Healthcare) Then all += Game.CityMap.GetMaxLevel(GameData.BuildingKind.Hospital) * 2
        If ledger.HasProject(GameData.ItemKind.Drill) Then all -= 6
        Select Case side
            Case GameData.CitySide.Noble
                If ledger.HasProject(GameData.ItemKind.NobleSupport) Then own += 10
            Case GameData.CitySide.Merchant
                If ledger.HasProject(GameData.ItemKind.TradeTax) Then own += 3
                If ledger.HasProject(GameData.ItemKind.Guards) Then own -= 5
                If ledger.HasProject(GameData.ItemKind.CommerceSupport) Then own += 8
                If ledger.HasProject(GameData.ItemKind.Walls) Then own -= 6
            Case GameData.CitySide.Artisan
                If ledger.HasProject(GameData.ItemKind.CraftGuild) Then own += 4
                If ledger.HasProject(GameData.ItemKind.IndustrySupport) Then own += 8
            Case GameData.CitySide.Farmer
                If ledger.HasProject(GameData.ItemKind.FarmSupport) Then own += 8
                If ledger.HasProject(GameData.ItemKind.PestControl) Then own += 4
                If ledger.HasProject(GameData.ItemKind.MineSafety) Then own += 4
                If ledger.HasProject(GameData.ItemKind.Walls) Then own -= 6
        End Select
        Return all + own
    End Function

    ' homes and jobs, each as "id,noble,merchant,artisan,farmer" entries joined by ":", then joined by "/".
    Public Function Serialize() As String
        Return Write(homes) & "/" & Write(jobs)
    End Function
    Public Sub Deserialize(ByVal s As String)
        homes.Clear()
        jobs.Clear()
        Dim parts() As String = s.Split("/"c)
        Read(homes, parts(0))
        If parts.Length > 1 Then Read(jobs, parts(1))
    End Sub

    ' Fills the staff places of the trade (merchants) and industry (artisans) buildings from the
    ' residents of that class who have no work.
    Private Sub AssignWorkers()
        Fill(GameData.BuildingCategory.trade, GameData.CitySide.Merchant)
        Fill(GameData.BuildingCategory.industry, GameData.CitySide.Artisan)
    End Sub
    Private Sub Fill(ByVal category As GameData.BuildingCategory, ByVal side As GameData.CitySide)
        Dim idle As Integer = ClassCount(side) - Employed(side)
        For Each f As Facility In Game.CityMap.GetFacilitiesByCategory(category, True)
            If idle <= 0 Then Exit For
            Dim room As Integer = Capacity(Game.Catalog.GetBuilding(f.BuildingId).hzg, f) - Workers(f.Id)
            If room > 0 Then
                Dim n As Integer = Math.Min(room, idle)
                Add(jobs, f.Id, side, n)
                idle -= n
            End If
        Next
    End Sub
    Private Function Employed(ByVal side As GameData.CitySide) As Integer
        Dim n As Integer = 0
        For Each r As Integer() In jobs.Values
            n += r(side)
        Next
        Return n
    End Function
    ' Places of a facility at its working level (one lower while it is being renovated).
    Private Function Capacity(ByVal kind As GameData.BuildingKind, ByVal f As Facility) As Integer
        Dim level As Integer = f.Level
        If f.BuildTurnsLeft > 0 Then level -= 1
        Return Game.CityMap.GetBuildingCapacity(kind, level)
    End Function
    Private Shared Sub Add(ByVal table As Dictionary(Of Integer, Integer()), ByVal id As Integer, ByVal side As GameData.CitySide, ByVal n As Integer)
        If n <= 0 Then Return
        If Not table.ContainsKey(id) Then table(id) = New Integer(4) {}
        table(id)(side) += n
    End Sub
    Private Shared Function Sum(ByVal table As Dictionary(Of Integer, Integer()), ByVal id As Integer) As Integer
        If Not table.ContainsKey(id) Then Return 0
        Dim n As Integer = 0
        For Each v As Integer In table(id)
            n += v
        Next
        Return n
    End Function
    Private Shared Function Write(ByVal table As Dictionary(Of Integer, Integer())) As String
        Dim entries As New List(Of String)
        For Each kv As KeyValuePair(Of Integer, Integer()) In table
            Dim cells As New List(Of String)
            For i As Integer = 1 To kv.Value.Length - 1
                cells.Add(CStr(kv.Value(i)))
            Next
            entries.Add(kv.Key & "," & String.Join(",", cells))
        Next
        Return String.Join(":", entries)
    End Function
    Private Shared Sub Read(ByVal table As Dictionary(Of Integer, Integer()), ByVal s As String)
        If s = "" Then Return
        For Each entry As String In s.Split(":"c)
            Dim f() As String = entry.Split(","c)
            Dim r(4) As Integer
            For i As Integer = 1 To 4
                r(i) = CInt(f(i))
            Next
            table(CInt(f(0))) = r
        Next
    End Sub
End Class
