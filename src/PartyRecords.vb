' The records of PartyState (units, their members, formation levels, sites, treasures, monster
' records, skills) and the static party tables that Game.qj serves. Each saved record is written as
' its fields joined by "," (never ":" or "/", which PartyState uses between records and fields).

' A hired formation (陣形). hoi/hom are its action points (行動), hoj/hon its carried food.
Public Class Unit
    Private ReadOnly key As String
    Public hof As Integer
    Public UnitDefId As Integer
    Public hox As Integer
    Public hoi As Integer
    Public hom As Integer
    Public hoj As Integer
    Public hon As Integer
    Public hok As Integer
    Public hol As Integer
    Public hoo As Boolean
    Public hop As Integer
    Public hou As Integer
    Public hov As Integer
    Private ReadOnly perks(5) As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        hof = CInt(f(0))
        UnitDefId = CInt(f(1))
        hox = CInt(f(2))
        hoi = CInt(f(3))
        hom = CInt(f(4))
        hoj = CInt(f(5))
        hon = CInt(f(6))
        hok = CInt(f(7))
        hol = CInt(f(8))
        hoo = CBool(f(9))
        hop = CInt(f(10))
        hou = CInt(f(11))
        hov = CInt(f(12))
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

    ' Action points: awp adds, awq spends.
    Public Sub awp(ByVal n As Integer)
        hoi += n
    End Sub
    Public Sub awq(ByVal n As Integer)
        hoi -= n
    End Sub
    ' Carried food: awu spends.
    Public Sub awu(ByVal n As Integer)
        hoj -= n
    End Sub

    Public Function ToSaveString() As String
        Return String.Join(",", New String() {hof, UnitDefId, hox, hoi, hom, hoj, hon, hok, hol, hoo, hop, hou, hov}) & "," & String.Join(",", perks)
    End Function
End Class

' One member of a unit, standing on the unit's 5x5 grid. hpc/Durability are its current/full HP;
' the default property holds its combat values by GameData.SkillTier.
Public Class Item
    Private ReadOnly key As String
    Public hpb As Integer
    Public hpc As Integer
    Public Durability As Integer
    Public hpd As Integer
    Public hpe As Integer
    Public hpg As Integer
    Public hph As Integer
    Public hpn As Integer
    Public hpp As Integer
    Private ReadOnly values(GameData.SkillTier.Accuracy) As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        hpb = CInt(f(0))
        hpc = CInt(f(1))
        Durability = CInt(f(2))
        hpd = CInt(f(3))
        hpe = CInt(f(4))
        hpg = CInt(f(5))
        hph = CInt(f(6))
        hpn = CInt(f(7))
        hpp = CInt(f(8))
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

    ' Heals (adds to hpc).
    Public Sub azg(ByVal n As Integer)
        hpc += n
    End Sub

    Public Function bal() As String
        Return String.Join(",", New String() {hpb, hpc, Durability, hpd, hpe, hpg, hph, hpn, hpp}) & "," & String.Join(",", values)
    End Function
End Class

' The formation level (ikb) and experience (ikc) of one unit definition (ika).
Public Class LevelRecord
    Private ReadOnly key As String
    Public ika As Integer
    Public ikb As Integer
    Public ikc As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        ika = CInt(f(0))
        ikb = CInt(f(1))
        ikc = CInt(f(2))
    End Sub
    Public Sub gau(ByVal n As Integer)
        ikb += n
    End Sub
    Public Sub gax(ByVal n As Integer)
        ikc += n
    End Sub
    Public Sub gay(ByVal n As Integer)
        ikc -= n
    End Sub
    Public Function gba() As String
        Return ika & "," & ikb & "," & ikc
    End Function
End Class

' The state of one site (迷宮), keyed by its site id ici: region icj and place (ick, icl), times
' cleared icm (踏破数), exploration icn (探索値), visits ico (回数), monster rate Strength, kind icq
' and horses found icr (馬車馬発見数).
Public Class Ally
    Private ReadOnly key As String
    Public ici As Integer
    Public icj As Integer
    Public ick As Integer
    Public icl As Integer
    Public icm As Integer
    Public icn As Integer
    Public ico As Integer
    Public Strength As Integer
    Public icq As GameData.AllyKind
    Public icr As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        ici = CInt(f(0))
        icj = CInt(f(1))
        ick = CInt(f(2))
        icl = CInt(f(3))
        icm = CInt(f(4))
        icn = CInt(f(5))
        ico = CInt(f(6))
        Strength = CInt(f(7))
        icq = CInt(f(8))
        icr = CInt(f(9))
    End Sub
    Public Sub fbo(ByVal n As Integer)
        icm += n
    End Sub
    Public Sub fbs(ByVal n As Integer)
        icn += n
    End Sub
    Public Sub fbw(ByVal n As Integer)
        ico += n
    End Sub
    Public Sub fce(ByVal n As Integer)
        icq += n
    End Sub
    Public Sub fci(ByVal n As Integer)
        icr += n
    End Sub
    Public Function fck() As String
        Return String.Join(",", New String() {ici, icj, ick, icl, icm, icn, ico, Strength, CInt(icq), icr})
    End Function
End Class

' A treasure found (ics id, ict held).
Public Class TreasureState
    Private ReadOnly key As String
    Public ics As Integer
    Public ict As Boolean

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        ics = CInt(f(0))
        ict = CBool(f(1))
    End Sub
    Public Function fcs() As String
        Return ics & "," & ict
    End Function
End Class

' A completed treasure set (icu combo id).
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

' The record of one monster (ikd = UnitInfo id): ike times defeated.
Public Class Trial
    Private ReadOnly key As String
    Public ikd As Integer
    Public ike As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        ikd = CInt(f(0))
        ike = CInt(f(1))
    End Sub
    Public Sub gbg(ByVal n As Integer)
        ike += n
    End Sub
    Public Function gbj() As String
        Return ikd & "," & ike
    End Function
End Class

' A formation skill earned (ikf) and how often it was equipped (ikg).
Public Class PerkRecord
    Private ReadOnly key As String
    Public ikf As GameData.PerkId
    Public ikg As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal saveString As String)
        Me.New(key)
        Dim f() As String = saveString.Split(","c)
        ikf = CInt(f(0))
        ikg = CInt(f(1))
    End Sub
    Public Sub gbp(ByVal n As Integer)
        ikg += n
    End Sub
    Public Function gbs() As String
        Return CInt(ikf) & "," & ikg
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

' One tile of the area map: idj = how far it is explored.
Public Class MapCell
    Public Exploration As Integer
End Class
