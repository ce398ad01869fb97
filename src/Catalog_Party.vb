' The party's static tables: formations, sites, stages, treasures, combos, skills, member places and
' effects, and monsters.
Partial Public Class Catalog
    ''' <summary>
    ''' Keyed "ID" &amp; ikh, so GetUnitDefinition can find a record by that field.
    ''' </summary>
    Public UnitDefinitions As Collection
    Public Sites As Collection
    Public Stages As Collection
    Public Treasures As Collection
    Public Combos As Collection
    Public FormationSkills As Collection
    Public SlotAssignments As Collection
    Public AbilityBonds As Collection
    Public Monsters As Collection

    ''' <summary>
    ''' FormationSkills, SlotAssignments and AbilityBonds are loaded without keys, so Find never
    ''' matches them; they are read by walking the collection.
    ''' </summary>
    Public Sub LoadPartyTables()
        UnitDefinitions = LoadTable(Of UnitDefinition)("UnitDefinition", "ikh")
        Sites = LoadTable(Of Site)("Site", "ifb")
        ' Stages and Monsters are keyed by a field named Id, so their files need a column headed
        ' exactly Id.
        Stages = LoadTable(Of Stage)("Stage", "Id")
        Treasures = LoadTable(Of Treasure)("Treasure", "ilo")
        Combos = LoadTable(Of Combo)("Combo", "ilr")
        FormationSkills = LoadTable(Of FormationSkill)("FormationSkill", "")
        SlotAssignments = LoadTable(Of SlotAssignment)("SlotAssignment", "")
        AbilityBonds = LoadTable(Of AbilityBond)("AbilityBond", "")
        Monsters = LoadTable(Of UnitInfo)("UnitInfo", "Id")
    End Sub

    ''' <summary>
    ''' Each getter goes through Find, so an unknown id gives a blank record, never Nothing.
    ''' </summary>
    Public Function GetUnitDefinition(ByVal id As Integer) As UnitDefinition
        Return Find(Of UnitDefinition)(UnitDefinitions, id)
    End Function
    Public Function GetSite(ByVal id As Integer) As Site
        Return Find(Of Site)(Sites, id)
    End Function
    Public Function GetStage(ByVal id As Integer) As Stage
        Return Find(Of Stage)(Stages, id)
    End Function
    Public Function GetTreasure(ByVal id As Integer) As Treasure
        Return Find(Of Treasure)(Treasures, id)
    End Function
    Public Function GetCombo(ByVal id As Integer) As Combo
        Return Find(Of Combo)(Combos, id)
    End Function
    ''' <summary>
    ''' The monsters are UnitInfo records read from UnitInfo.txt.
    ''' </summary>
    Public Function GetMonster(ByVal id As Integer) As UnitInfo
        Return Find(Of UnitInfo)(Monsters, id)
    End Function
End Class
