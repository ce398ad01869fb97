' The catalog's town tables (buildings, building types, districts, plot layouts, draft cards, plans,
' unlock requirements) and its constructor, which loads every table.
Partial Public Class Catalog
    Public Buildings As Collection    ' buildings, keyed by id
    Public BuildingTypes As Collection    ' building types, keyed by kind
    Public Districts As Collection    ' districts (sections 1..9)
    Public UpgradeRules As Collection    ' plot layouts of the plans
    Public DraftCards As Collection    ' draft cards, keyed by hex id
    Public Projects As Collection    ' plans, keyed by id
    Public Unlocks As Collection    ' unlock requirements
    Public ReadOnly BaseDevelopTurns As Integer = 2   ' base turns to develop a district
    Public ReadOnly BaseProductionPower As Integer = 10   ' base production power: one run of any good

    Public Sub New()
        LoadCityTables()
        LoadPartyTables()
    End Sub

    Private Sub LoadCityTables()
        Buildings = LoadTable(Of Building)("buildings", "hyv")
        BuildingTypes = LoadTable(Of BuildingType)("buildingtypes", "hzp")
        Districts = LoadTable(Of District)("districts", "hzl")
        UpgradeRules = LoadTable(Of UpgradeRule)("upgraderules", "")
        DraftCards = LoadTable(Of DraftCard)("draftcards", "ige")
        Projects = LoadTable(Of Project)("projects", "igh")
        Unlocks = LoadTable(Of Unlock)("unlocks", "")
    End Sub

    ' A building by id.
    Public Function GetBuilding(ByVal id As Integer) As Building
        Return Find(Of Building)(Buildings, id)
    End Function
    ' The rules of a building kind.
    Public Function GetBuildingType(ByVal kind As GameData.BuildingKind) As BuildingType
        Return Find(Of BuildingType)(BuildingTypes, CInt(kind))
    End Function
    ' The district of a section.
    Public Function GetDistrict(ByVal sec As Integer) As District
        Return Find(Of District)(Districts, sec)
    End Function
    ' A plan by id.
    Public Function GetProject(ByVal id As Integer) As Project
        Return Find(Of Project)(Projects, id)
    End Function
    ' The draft card of a hex; fails for a hex without one (the caller then takes its default).
    Public Function GetDraftCard(ByVal hex As Integer) As DraftCard
        Return CType(DraftCards("ID" & hex), DraftCard)
    End Function
End Class
