' The records GameState keeps and saves. Each one's Serialize string holds its fields joined by ",",
' so that GameState can join the entries with ":" and its own fields with "/".
' The key every record constructor takes is kept as given.

' Play time: the seconds played, summed over the sessions.
Public Class Tracker
    Private seconds As Long

    Public Sub Clear()
        seconds = 0
    End Sub
    Public Function Serialize() As String
        Return CStr(seconds)
    End Function
    Public Sub Deserialize(ByVal s As String)
        seconds = 0
        If s <> "" Then seconds = CLng(s)
    End Sub
    ' Adds sec seconds and returns the total play time as h:mm:ss.
    Public Function AddSeconds(ByVal sec As Long) As String
        seconds += sec
        Return CStr(seconds \ 3600) & ":" & (seconds \ 60 Mod 60).ToString("00") & ":" & (seconds Mod 60).ToString("00")
    End Function
End Class

' How often one thing of the kingdom exchange was bought (Kind is a GameData.OptionKind).
Public Class CounterSlot
    Private ReadOnly key As String
    Public Id As Integer
    Public Kind As Integer
    Public Count As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal text As String)
        Me.key = key
        Dim f() As String = text.Split(","c)
        Id = CInt(f(0))
        Kind = CInt(f(1))
        Count = CInt(f(2))
    End Sub
    Public Sub Increase(ByVal n As Integer)
        Count += n
    End Sub
    Public Function Serialize() As String
        Return Id & "," & Kind & "," & Count
    End Function
End Class

' One law slot (1-based) and the law in it (a GameData.ItemKind; 0 = none).
Public Class ProjectEntry
    Private ReadOnly key As String
    Public Slot As Integer
    Public Kind As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal text As String)
        Me.key = key
        Dim f() As String = text.Split(","c)
        Slot = CInt(f(0))
        Kind = CInt(f(1))
    End Sub
    Public Function Serialize() As String
        Return Slot & "," & Kind
    End Function
End Class

' The town's standing in one foreign city: fame (Size), advertised this turn (Acted),
' sales in the season and in total, tourists in the season and in total.
Public Class CityEntry
    Private ReadOnly key As String
    Public Id As Integer
    Public Size As Integer
    Public Acted As Boolean
    Public Income As Integer
    Private _capacity As Integer
    Public Defense As Integer
    Private _wealth As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal text As String)
        Me.key = key
        Dim f() As String = text.Split(","c)
        Id = CInt(f(0))
        Size = CInt(f(1))
        Acted = (f(2) = "1")
        Income = CInt(f(3))
        _capacity = CInt(f(4))
        Defense = CInt(f(5))
        _wealth = CInt(f(6))
    End Sub
    ' Total sales.
    Public ReadOnly Property Capacity As Integer
        Get
            Return _capacity
        End Get
    End Property
    ' Total tourists.
    Public ReadOnly Property Wealth As Integer
        Get
            Return _wealth
        End Get
    End Property
    Public Sub Grow(ByVal n As Integer)
        Size += n
    End Sub
    Public Sub Shrink(ByVal n As Integer)
        Size -= n
    End Sub
    ' Sales: ApplyLevel adds to the season, RecordLevel to the total.
    Public Sub ApplyLevel(ByVal n As Integer)
        Income += n
    End Sub
    Public Sub RecordLevel(ByVal n As Integer)
        _capacity += n
    End Sub
    ' Tourists: ApplyCount adds to the season, RecordCount to the total.
    Public Sub ApplyCount(ByVal n As Integer)
        Defense += n
    End Sub
    Public Sub RecordCount(ByVal n As Integer)
        _wealth += n
    End Sub
    Public Function Serialize() As String
        Dim flag As String = "0"
        If Acted Then flag = "1"
        Return Id & "," & Size & "," & flag & "," & Income & "," & _capacity & "," & Defense & "," & _wealth
    End Function
End Class

' One row of statistics: Kind is a GameData.StatKind, Index 0 the current period and 1..12 the
' periods before; one value for each GameData.StatType.
Public Class StatEntry
    Private ReadOnly key As String
    Public Id As Integer
    Public Kind As Integer
    Public Index As Integer
    Private values(30) As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
    Public Sub New(ByVal key As String, ByVal text As String)
        Me.key = key
        Dim f() As String = text.Split(","c)
        Id = CInt(f(0))
        Kind = CInt(f(1))
        Index = CInt(f(2))
        For i As Integer = 3 To Math.Min(f.Length - 1, values.Length + 2)
            values(i - 3) = CInt(f(i))
        Next
    End Sub
    Default Public Property Item(ByVal i As Integer) As Integer
        Get
            Return values(i)
        End Get
        Set(ByVal value As Integer)
            values(i) = value
        End Set
    End Property
    Public Sub Record(ByVal stat As Integer, ByVal value As Integer)
        values(stat) += value
    End Sub
    Public Function Serialize() As String
        Dim last As Integer = Game.ItemNames.MaxStat()
        Dim cells(last + 3) As String
        cells(0) = CStr(Id)
        cells(1) = CStr(Kind)
        cells(2) = CStr(Index)
        For i As Integer = 0 To last
            cells(i + 3) = CStr(values(i))
        Next
        Return Join(cells, ",")
    End Function
End Class

' A foreign city (Data/cities.txt): Kind is its customer type (GameData.CustomerType), Size its
' population, Level its distance, Rank its horse-rank limit (GameData.CityRank), and the four
' rates the share of each class in per cent.
Public Class CityData
    Public Id As Integer
    Public Name As String = ""
    Public Kind As Integer
    Public Size As Integer
    Public Level As Integer
    Public Rank As Integer
    Public NobleRate As Integer
    Public MerchantRate As Integer
    Public ArtisanRate As Integer
    Public FarmerRate As Integer
End Class

' A reward for reaching a population (Data/popbonus.txt); Kind is a GameData.BonusKind.
Public Class PopulationBonus
    Public Id As Integer
    Public Threshold As Integer
    Public Kind As Integer
    Public Amount As Integer
End Class

' A newcomer of one class (Kind is a GameData.CitySide), drawn by BuildEvents.
Public Class Incident
    Private ReadOnly key As String
    Public Kind As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
End Class

' A party of Level visitors of a customer type (CityType) from a city, drawn by SpawnEncounters or
' carried in by a horse; they spend in the town's shops and inns at the turn's end.
Public Class Encounter
    Public CityId As Integer
    Public CityType As Integer
    Public Side As Integer
    Public Level As Integer
End Class

' The build the save was made with, for the save-slot summary (the two flags change nothing).
Public Class SessionInfo
    Public Shared Function Describe(ByVal flag1 As Boolean, ByVal flag2 As Boolean) As String
        Return "App " & GetType(SessionInfo).Assembly.GetName().Version.ToString()
    End Function
End Class
