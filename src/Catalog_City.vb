' The catalog's town tables (buildings, building types, districts, plot layouts, draft cards, plans,
' unlock requirements) and its constructor, which loads every table.
Partial Public Class Catalog
    Public brc As Collection    ' buildings, keyed by id
    Public BuildingTypes As Collection    ' building types, keyed by kind
    Public bqr As Collection    ' districts (sections 1..9)
    Public brf As Collection    ' plot layouts of the plans
    Public brt As Collection    ' draft cards, keyed by hex id
    Public bre As Collection    ' plans, keyed by id
    Public bru As Collection    ' unlock requirements
    Public ReadOnly bpc As Integer = 2   ' base turns to develop a district
    Public ReadOnly bpg As Integer = 10   ' base production power: one run of any good

    Public Sub New()
        LoadCityTables()
        LoadPartyTables()
    End Sub

    Private Sub LoadCityTables()
        brc = LoadTable(Of Building)("buildings", "hyv")
        BuildingTypes = LoadTable(Of BuildingType)("buildingtypes", "hzp")
        bqr = LoadTable(Of District)("districts", "hzl")
        brf = LoadTable(Of UpgradeRule)("upgraderules", "")
        brt = LoadTable(Of DraftCard)("draftcards", "ige")
        bre = LoadTable(Of Project)("projects", "igh")
        bru = LoadTable(Of Unlock)("unlocks", "")
    End Sub

    ' A building by id.
    Public Function bsj(ByVal id As Integer) As Building
        Return Find(Of Building)(brc, id)
    End Function
    ' The rules of a building kind.
    Public Function bsk(ByVal kind As GameData.BuildingKind) As BuildingType
        Return Find(Of BuildingType)(BuildingTypes, CInt(kind))
    End Function
    ' The district of a section.
    Public Function brz(ByVal sec As Integer) As District
        Return Find(Of District)(bqr, sec)
    End Function
    ' A plan by id.
    Public Function bsl(ByVal id As Integer) As Project
        Return Find(Of Project)(bre, id)
    End Function
    ' The draft card of a hex; fails for a hex without one (the caller then takes its default).
    Public Function bsv(ByVal hex As Integer) As DraftCard
        Return CType(brt("ID" & hex), DraftCard)
    End Function
End Class
