' The party's static tables: formations, sites, stages, treasures, combos, skills, member places and
' effects, and monsters.
Partial Public Class Catalog
    Public bri As Collection
    Public bqt As Collection
    Public Stages As Collection
    Public brp As Collection
    Public brq As Collection
    Public bry As Collection
    Public brj As Collection
    Public brk As Collection
    Public Monsters As Collection

    Public Sub LoadPartyTables()
        bri = LoadTable(Of UnitDefinition)("UnitDefinition", "ikh")
        bqt = LoadTable(Of Site)("Site", "ifb")
        Stages = LoadTable(Of Stage)("Stage", "Id")
        brp = LoadTable(Of Treasure)("Treasure", "ilo")
        brq = LoadTable(Of Combo)("Combo", "ilr")
        bry = LoadTable(Of FormationSkill)("FormationSkill", "")
        brj = LoadTable(Of SlotAssignment)("SlotAssignment", "")
        brk = LoadTable(Of AbilityBond)("AbilityBond", "")
        Monsters = LoadTable(Of UnitInfo)("UnitInfo", "Id")
    End Sub

    Public Function bsp(ByVal id As Integer) As UnitDefinition
        Return Find(Of UnitDefinition)(bri, id)
    End Function
    Public Function bsb(ByVal id As Integer) As Site
        Return Find(Of Site)(bqt, id)
    End Function
    Public Function bsa(ByVal id As Integer) As Stage
        Return Find(Of Stage)(Stages, id)
    End Function
    Public Function bst(ByVal id As Integer) As Treasure
        Return Find(Of Treasure)(brp, id)
    End Function
    Public Function bsu(ByVal id As Integer) As Combo
        Return Find(Of Combo)(brq, id)
    End Function
    Public Function bss(ByVal id As Integer) As UnitInfo
        Return Find(Of UnitInfo)(Monsters, id)
    End Function
End Class
