' The records of the town (City.vb): the saved state of district cards, plots and the policy list,
' and the static rows of the catalog (buildings, building types, districts, plot layouts, draft cards,
' plans and unlock requirements). Saved records write their fields joined with "," (never ":" or "/",
' which City.Serialize uses between records and lists).

' State of one district card (地区情報), kept under "ID" & Id.
Public Class Card
    Private ReadOnly key As String
    Public Id As Integer      ' hex id (地区ID)
    Public Section As Integer      ' section 1..9 (施設ID)
    Public Active As Boolean      ' opened (整備済み)
    Public ActivatedTurn As Integer      ' turn it was opened
    Public ProjectId As Integer      ' current plan id
    Public Zoning As Integer      ' zoning rule (ZoningRule)

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal data As String)
        Me.key = key
        Dim v() As String = data.Split(","c)
        Id = CInt(v(0))
        Section = CInt(v(1))
        Active = (v(2) = "1")
        ActivatedTurn = CInt(v(3))
        ProjectId = CInt(v(4))
        Zoning = CInt(v(5))
    End Sub
    Public ReadOnly Property SaveString As String
        Get
            Dim flag As String = "0"
            If Active Then flag = "1"
            Return Join(New String() {CStr(Id), CStr(Section), flag, CStr(ActivatedTurn), CStr(ProjectId), CStr(Zoning)}, ",")
        End Get
    End Property
End Class

' One plot (施設) of a section, kept under "ID" & Id.
Public Class Facility
    Private ReadOnly key As String
    Public Id As Integer      ' facility id
    Public Section As Integer      ' section
    Public Plot As Integer      ' plot no. (番地)
    Public BuildingId As Integer      ' building id, 0 = empty
    Public Experience As Integer      ' experience
    Public Level As Integer      ' level
    Public Damage As Integer      ' damage
    Public BuildTurns As Integer      ' turns of the current build/renovation
    Public BuildTurnsLeft As Integer      ' turns left of the build/renovation
    Public DevelopmentTurnsLeft As Integer      ' turns left of the plot development (造成)
    Public CrimeRate As Integer      ' crime rate
    Public Guests As Integer
    Public Sales As Integer
    Public PlotLevel As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal data As String)
        Me.key = key
        Dim v() As String = data.Split(","c)
        Id = CInt(v(0))
        Section = CInt(v(1))
        Plot = CInt(v(2))
        BuildingId = CInt(v(3))
        Experience = CInt(v(4))
        Level = CInt(v(5))
        Damage = CInt(v(6))
        BuildTurns = CInt(v(7))
        BuildTurnsLeft = CInt(v(8))
        DevelopmentTurnsLeft = CInt(v(9))
        CrimeRate = CInt(v(10))
        Guests = CInt(v(11))
        Sales = CInt(v(12))
        PlotLevel = CInt(v(13))
    End Sub
    Public Function Serialize() As String
        Return Join(New String() {CStr(Id), CStr(Section), CStr(Plot), CStr(BuildingId), CStr(Experience), CStr(Level), CStr(Damage), _
                                  CStr(BuildTurns), CStr(BuildTurnsLeft), CStr(DevelopmentTurnsLeft), CStr(CrimeRate), CStr(Guests), CStr(Sales), CStr(PlotLevel)}, ",")
    End Function
End Class

' One entry of the policy list (適用リスト), kept under "ID" & BuildingId.
Public Class Policy
    Private ReadOnly key As String
    Public BuildingId As Integer      ' building id
    Public Chosen As Boolean      ' chosen

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal data As String)
        Me.key = key
        Dim v() As String = data.Split(","c)
        BuildingId = CInt(v(0))
        Chosen = (v(1) = "1")
    End Sub
    Public ReadOnly Property Serialized As String
        Get
            If Chosen Then Return CStr(BuildingId) & ",1"
            Return CStr(BuildingId) & ",0"
        End Get
    End Property
End Class

' One building at one level (Data/buildings.txt).
Public Class Building
    Public hyv As Integer                      ' building id
    Public hyx As Integer                      ' materials cost
    Public hyy As Integer, hyz As Integer      ' required item 1: id, count
    Public hza As Integer, hzb As Integer      ' required item 2
    Public hzc As Integer, hzd As Integer      ' required item 3
    Public hze As Integer                      ' upkeep
    Public hzf As Integer                      ' build/renovation turns
    Public hzg As GameData.BuildingKind        ' kind
    Public hzi As Integer                      ' staff/resident capacity
    Public hzj As Integer                      ' level
    Public ActionBonus As Integer              ' crime modifier

    ' What a shop of this building does with its shelf (a GameData.ShopMode: its kind).
    Public ReadOnly Property Category As Integer
        Get
            Return hzg
        End Get
    End Property
End Class

' Rules of one building kind (Data/buildingtypes.txt, keyed by hzp).
Public Class BuildingType
    Public hzp As GameData.BuildingKind        ' kind
    Public hzr As GameData.BuildingCategory    ' category
    Public hzs As Boolean                      ' only one allowed
    Public hzt As Boolean                      ' upgrade needs experience
    Public hzu As Boolean                      ' a caretaker may be assigned
End Class

' One section of the 3x3 town (Data/districts.txt, keyed by hzl).
Public Class District
    Public hzl As Integer                      ' section 1..9
    Public hzm As String = ""                  ' name
End Class

' One plot of a plan's layout (Data/upgraderules.txt).
Public Class UpgradeRule
    Public hyo As Integer                      ' plan id
    Public hyp As Integer                      ' plot no.
    Public hyr As Integer                      ' max building level (0 = 4)
    Public hys As Integer                      ' growth rate
    Public hyt As Integer                      ' crime modifier
    Public hyu As Integer                      ' → Facility.PlotLevel
    Public Column As Integer                   ' drawing position inside the section (4 = one plot)
    Public Row As Integer
End Class

' The card of one section at the start (Data/draftcards.txt, keyed by ige).
Public Class DraftCard
    Public ige As Integer                      ' hex id
    Public igf As Integer                      ' image number of the locked cell ("mp" & igf)
    Public igg As Integer                      ' section
End Class

' A district plan (計画; Data/projects.txt, keyed by igh).
Public Class Project
    Public igh As Integer                      ' plan id
    Public igi As String = ""                  ' name
    Public igj As Integer                      ' materials cost
    Public igk As Integer                      ' development turns
    Public igl As Integer                      ' plan it follows (0 = none)
End Class

' Items needed to open a card (Data/unlocks.txt).
Public Class Unlock
    Public ign As Integer                      ' hex id
    Public igo As Integer                      ' item id
    Public igp As Integer                      ' count
End Class
