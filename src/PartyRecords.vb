' The records of PartyState (units, their members, formation levels, sites, treasures, monster
' records, skills) and the static party tables that Game.Catalog serves. Each saved record is written as
' its fields joined by "," (never ":" or "/", which PartyState uses between records and fields).

' A hired formation (陣形). ActionPoints/MaxActionPoints are its action points (行動), Food/MaxFood its carried food.
Public Class Unit
    Private ReadOnly key As String
    Public Id As Integer
    Public UnitDefId As Integer
    Public Level As Integer
    Public ActionPoints As Integer
    Public MaxActionPoints As Integer
    Public Food As Integer
    Public MaxFood As Integer
    Public Exploration As Integer
    Public Stealth As Integer
    Public hoo As Boolean
    Public State As Integer
    Public Materials As Integer
    Public Shortfall As Integer
    Private ReadOnly perks(5) As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        Id = CInt(f(0))
        UnitDefId = CInt(f(1))
        Level = CInt(f(2))
        ActionPoints = CInt(f(3))
        MaxActionPoints = CInt(f(4))
        Food = CInt(f(5))
        MaxFood = CInt(f(6))
        Exploration = CInt(f(7))
        Stealth = CInt(f(8))
        hoo = CBool(f(9))
        State = CInt(f(10))
        Materials = CInt(f(11))
        Shortfall = CInt(f(12))
        For i As Integer = 0 To 5
            perks(i) = CInt(f(13 + i))
        Next
    End Sub

    ' The perk (GameData.PerkId) in slot 0 to 5; 0 = none.
    Default Public Property Perk(ByVal slot As Integer) As Integer
        Get
            Return perks(slot)
        End Get
        Set(ByVal value As Integer)
            perks(slot) = value
        End Set
    End Property

    ' Action points: AddActionPoints adds, SpendActionPoints spends.
    Public Sub AddActionPoints(ByVal n As Integer)
        ActionPoints += n
    End Sub
    Public Sub SpendActionPoints(ByVal n As Integer)
        ActionPoints -= n
    End Sub
    ' Carried food: ConsumeFood spends.
    Public Sub ConsumeFood(ByVal n As Integer)
        Food -= n
    End Sub

    Public Function ToSaveString() As String
        Return String.Join(",", New String() {Id, UnitDefId, Level, ActionPoints, MaxActionPoints, Food, MaxFood, Exploration, Stealth, hoo, State, Materials, Shortfall}) & "," & String.Join(",", perks)
    End Function
End Class

' One member of a unit, standing on the unit's 5x5 grid. Hp/MaxHp are its current/full HP;
' the default property holds its combat values by GameData.SkillTier.
Public Class Item
    Private ReadOnly key As String
    Public Id As Integer
    Public Hp As Integer
    Public MaxHp As Integer
    Public hpd As Integer
    Public GridOrder As Integer
    Public Column As Integer
    Public Row As Integer
    Public OwnerId As Integer
    Public Slot As Integer
    Private ReadOnly values(GameData.SkillTier.Accuracy) As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        Id = CInt(f(0))
        Hp = CInt(f(1))
        MaxHp = CInt(f(2))
        hpd = CInt(f(3))
        GridOrder = CInt(f(4))
        Column = CInt(f(5))
        Row = CInt(f(6))
        OwnerId = CInt(f(7))
        Slot = CInt(f(8))
        For i As Integer = 0 To values.Length - 1
            values(i) = CInt(f(9 + i))
        Next
    End Sub

    Default Public Property Value(ByVal index As Integer) As Integer
        Get
            Return values(index)
        End Get
        Set(ByVal v As Integer)
            values(index) = v
        End Set
    End Property

    ' Heals (adds to Hp).
    Public Sub Heal(ByVal n As Integer)
        Hp += n
    End Sub

    Public Function ToSaveString() As String
        Return String.Join(",", New String() {Id, Hp, MaxHp, hpd, GridOrder, Column, Row, OwnerId, Slot}) & "," & String.Join(",", values)
    End Function
End Class

' The formation level (Level) and experience (Experience) of one unit definition (UnitDefId).
Public Class LevelRecord
    Private ReadOnly key As String
    Public UnitDefId As Integer
    Public Level As Integer
    Public Experience As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        UnitDefId = CInt(f(0))
        Level = CInt(f(1))
        Experience = CInt(f(2))
    End Sub
    Public Sub AddLevels(ByVal n As Integer)
        Level += n
    End Sub
    Public Sub AddExperience(ByVal n As Integer)
        Experience += n
    End Sub
    Public Sub RemoveExperience(ByVal n As Integer)
        Experience -= n
    End Sub
    Public Function ToSaveString() As String
        Return UnitDefId & "," & Level & "," & Experience
    End Function
End Class

' The state of one site (迷宮), keyed by SiteId: its Region and place (X, Y), ClearCount (踏破数),
' Exploration (探索値), VisitCount (回数), monster rate MonsterRate, Kind and HorsesFound (馬車馬発見数).
Public Class Ally
    Private ReadOnly key As String
    Public SiteId As Integer
    Public Region As Integer
    Public X As Integer
    Public Y As Integer
    Public ClearCount As Integer
    Public Exploration As Integer
    Public VisitCount As Integer
    Public MonsterRate As Integer
    Public Kind As GameData.AllyKind
    Public HorsesFound As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        SiteId = CInt(f(0))
        Region = CInt(f(1))
        X = CInt(f(2))
        Y = CInt(f(3))
        ClearCount = CInt(f(4))
        Exploration = CInt(f(5))
        VisitCount = CInt(f(6))
        MonsterRate = CInt(f(7))
        Kind = CInt(f(8))
        HorsesFound = CInt(f(9))
    End Sub
    Public Sub AddClears(ByVal n As Integer)
        ClearCount += n
    End Sub
    Public Sub AddExploration(ByVal n As Integer)
        Exploration += n
    End Sub
    Public Sub AddVisits(ByVal n As Integer)
        VisitCount += n
    End Sub
    Public Sub IncreaseKind(ByVal n As Integer)
        Kind += n
    End Sub
    Public Sub AddHorsesFound(ByVal n As Integer)
        HorsesFound += n
    End Sub
    Public Function ToSaveString() As String
        Return String.Join(",", New String() {SiteId, Region, X, Y, ClearCount, Exploration, VisitCount, MonsterRate, CInt(Kind), HorsesFound})
    End Function
End Class

' A treasure found (TreasureId id, Acquired held).
Public Class TreasureState
    Private ReadOnly key As String
    Public TreasureId As Integer
    Public Acquired As Boolean

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        TreasureId = CInt(f(0))
        Acquired = CBool(f(1))
    End Sub
    Public Function ToSaveString() As String
        Return TreasureId & "," & Acquired
    End Function
End Class

' A completed treasure set (ComboId combo id).
Public Class Landmark
    Private ReadOnly key As String
    Public ComboId As Integer
    Public Completed As Boolean

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        ComboId = CInt(f(0))
        Completed = CBool(f(1))
    End Sub
    Public Function ToSaveString() As String
        Return ComboId & "," & Completed
    End Function
End Class

' The record of one monster (MonsterId = UnitInfo id): DefeatCount times defeated.
Public Class Trial
    Private ReadOnly key As String
    Public MonsterId As Integer
    Public DefeatCount As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        MonsterId = CInt(f(0))
        DefeatCount = CInt(f(1))
    End Sub
    Public Sub AddDefeats(ByVal n As Integer)
        DefeatCount += n
    End Sub
    Public Function ToSaveString() As String
        Return MonsterId & "," & DefeatCount
    End Function
End Class

' A formation skill earned (Perk) and how often it was equipped (UseCount).
Public Class PerkRecord
    Private ReadOnly key As String
    Public Perk As GameData.PerkId
    Public UseCount As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        Perk = CInt(f(0))
        UseCount = CInt(f(1))
    End Sub
    Public Sub AddUses(ByVal n As Integer)
        UseCount += n
    End Sub
    Public Function ToSaveString() As String
        Return CInt(Perk) & "," & UseCount
    End Function
End Class

' ---- Static tables (Data/*.txt) ----

' A formation that can be hired: base values and growth per level of each UnitStatKind.
Public Class UnitDefinition
    Public ikh As Integer
    Public iki As String = ""
    Public ikj As Integer
    Public ikn As Integer
    Public iko As Integer
    Public ikp As Integer
    Public ikq As Integer
    Public ikr As Integer
    Public ila As Integer
    Public HpGrowth As Integer
    Public ikt As Integer
    Public iku As Integer
    Public ikv As Integer
    Public ikw As Integer
    Public ilb As Integer
    Public iks As Integer
    Public ikx As GameData.BuildingKind
    Public iky As Integer
    Public ikz As Integer
End Class

' A site (迷宮): id, name, stage, treasure, full monster rate.
Public Class Site
    Public ifb As Integer
    Public ifc As String = ""
    Public ife As Integer
    Public iff As Integer
    Public ifg As Integer
End Class

' An area: name, level (ida) and limit (idd; non-zero = its treasures cannot be found).
Public Class Stage
    Public Id As Integer
    Public Name As String = ""
    Public ida As Integer
    Public idd As Integer
End Class

Public Class Treasure
    Public ilo As Integer
    Public ilp As String = ""
    Public ilq As Integer
End Class

' A treasure set: its bonus of kind ilt and amount ilu.
Public Class Combo
    Public ilr As Integer
    Public ils As String = ""
    Public ilt As GameData.TreasureKind
    Public ilu As Integer
End Class

Public Class FormationSkill
    Public ilc As GameData.PerkId
    Public ild As String = ""
    Public ile As String = ""
End Class

' Where member ilh of definition ilg stands on the grid (column ili, row ilj).
Public Class SlotAssignment
    Public ilg As Integer
    Public ilh As Integer
    Public ili As Integer
    Public ilj As Integer
End Class

' An extra effect on member ilm of definition ill.
Public Class AbilityBond
    Public ill As Integer
    Public ilm As Integer
    Public iln As GameData.ExtraEffect
End Class

' A monster: name, kind and its 体力 攻撃 防御 速さ 回避.
Public Class UnitInfo
    Public Id As Integer
    Public hqh As String = ""
    Public hqr As Integer
    Public hqi As Integer
    Public hqj As Integer
    Public hqk As Integer
    Public hql As Integer
    Public hqm As Integer
End Class

' One tile of the area map: Exploration = how far it is explored.
Public Class MapCell
    Public Exploration As Integer
End Class
