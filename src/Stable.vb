' The stable: the carriage horses of the town and its passenger coaches. A new game starts with the
' horses of Data/horses.txt and the coaches of Data/coaches.txt. A horse away on a trade (Away = the
' city) comes back tired; tired horses rest and foals grow one turn at each turn end.
Public Class Stable
    Public Const Stallion As Integer = 1   ' 牡
    Public Const Mare As Integer = 2       ' 牝

    Private ReadOnly horses As New List(Of Horse)
    Private ReadOnly coachStock As New Dictionary(Of Integer, Integer)   ' coach id → count held
    Private coachTable As Collection
    Private nextId As Integer = 1

    Public Sub Initialize()
        horses.Clear()
        coachStock.Clear()
        nextId = 1
        For Each h As Horse In Catalog.LoadTable(Of Horse)("horses", "ID")
            horses.Add(h)
            nextId = Math.Max(nextId, h.ID + 1)
        Next
        For Each c As Coach In Coaches()
            coachStock(c.ID) = c.Stock
        Next
    End Sub
    Public Function HorseCount() As Integer
        Return horses.Count
    End Function
    ' Horses not tired.
    Public Function RestedCount() As Integer
        Dim n As Integer = 0
        For Each h As Horse In horses
            If h.Tired = 0 Then n += 1
        Next
        Return n
    End Function

    ' The coach kinds (Data/coaches.txt).
    Public Function Coaches() As Collection
        If coachTable Is Nothing Then coachTable = Catalog.LoadTable(Of Coach)("coaches", "ID")
        Return coachTable
    End Function
    Public Function CoachCount(ByVal id As Integer) As Integer
        If coachStock.ContainsKey(id) Then Return coachStock(id)
        Return 0
    End Function
    ' Adds n coaches of a kind (n < 0: takes them out).
    Public Sub AddCoach(ByVal id As Integer, ByVal n As Integer)
        coachStock(id) = CoachCount(id) + n
    End Sub

    ' A horse by id (Nothing when there is none).
    Public Function GetHorse(ByVal id As Integer) As Horse
        For Each h As Horse In horses
            If h.ID = id Then Return h
        Next
        Return Nothing
    End Function
    ' The horse can set out: at home, rested and grown.
    Public Function IsReady(ByVal h As Horse) As Boolean
        Return h.Away = 0 AndAlso h.Tired = 0 AndAlso h.Growth = 0
    End Function
    ' The farthest city distance a horse can reach (ST 10 a step).
    Public Function Reach(ByVal h As Horse) As Integer
        Return Math.Max(1, h.St \ 10)
    End Function

    Public Sub Rename(ByVal id As Integer, ByVal name As String)
        GetHorse(id).Name = name
    End Sub
    ' The horse goes back to the labyrinth.
    Public Sub Remove(ByVal id As Integer)
        horses.Remove(GetHorse(id))
    End Sub
    ' A foal of a stallion and a mare: each stat is the parents' mean plus 2 for each star of the
    ' parents' factors of that stat; its factors are the parents' mean, rounded up.
    Public Function Breed(ByVal sireId As Integer, ByVal damId As Integer) As Horse
        Dim s As Horse = GetHorse(sireId)
        Dim d As Horse = GetHorse(damId)
        Dim f As New Horse
        With f
            .ID = nextId
            .Name = d.Name & "の仔"
            If Dice.Roll(0, 1) = 0 Then
                .Coat = s.Coat
            Else
                .Coat = d.Coat
            End If
            .Sex = Dice.Roll(Stallion, Mare)
            .Sp = (s.Sp + d.Sp) \ 2 + 2 * (s.SpFactor + d.SpFactor)
            .St = (s.St + d.St) \ 2 + 2 * (s.StFactor + d.StFactor)
            .Pw = (s.Pw + d.Pw) \ 2 + 2 * (s.PwFactor + d.PwFactor)
            .SpFactor = (s.SpFactor + d.SpFactor + 1) \ 2
            .StFactor = (s.StFactor + d.StFactor + 1) \ 2
            .PwFactor = (s.PwFactor + d.PwFactor + 1) \ 2
            .Growth = 4
            .Generation = Math.Max(s.Generation, d.Generation) + 1
            .Retire = 120
        End With
        nextId += 1
        horses.Add(f)
        Return f
    End Function

    ' The horse leaves for a city / comes back needing rest turns of rest.
    Public Sub SendOut(ByVal id As Integer, ByVal cityId As Integer)
        GetHorse(id).Away = cityId
    End Sub
    Public Sub ComeBack(ByVal id As Integer, ByVal rest As Integer)
        With GetHorse(id)
            .Away = 0
            .Tired = rest
        End With
    End Sub

    ' 馬車馬リスト rows: every horse, or only those ready to set out, or only those at home.
    Public Function GetHorseRows(Optional ByVal readyOnly As Boolean = False, Optional ByVal homeOnly As Boolean = False) As ArrayList
        Dim rows As New ArrayList
        For Each h As Horse In horses
            If readyOnly AndAlso Not IsReady(h) Then Continue For
            If homeOnly AndAlso h.Away > 0 Then Continue For
            Dim item As New ListItem(16, False)
            item.Cell = "0"
            item.Cell = h.Name
            item.Cell = h.Coat
            If h.Sex = Stallion Then
                item.Cell = "牡"
            Else
                item.Cell = "牝"
            End If
            item.Cell = CStr(h.Sp)
            item.Cell = CStr(h.St)
            item.Cell = CStr(h.Pw)
            item.Cell = Stars(h.SpFactor)
            item.Cell = Stars(h.StFactor)
            item.Cell = Stars(h.PwFactor)
            If h.Growth > 0 Then
                item.Cell = "残り" & h.Growth
            Else
                item.Cell = "完了"
            End If
            If h.Away > 0 Then
                item.Cell = "交易中"
                item.Cell = Game.Ledger.GetCityName(h.Away)
            ElseIf h.Tired > 0 Then
                item.CellColor = "ff0000"
                item.Cell = "疲労"
                item.Cell = "休養" & h.Tired & "T"
            Else
                If h.Growth > 0 Then
                    item.Cell = "成長中"
                Else
                    item.Cell = "待機"
                End If
                item.Cell = ""
            End If
            item.Cell = h.Generation & "代"
            item.Cell = CStr(h.Retire)
            item.Cell = CStr(h.ID)
            rows.Add(item)
        Next
        Return rows
    End Function
    ' 交配リスト rows: the grown horses at home of one sex.
    Public Function GetMatingRows(ByVal sex As Integer) As ArrayList
        Dim rows As New ArrayList
        For Each h As Horse In horses
            If h.Sex <> sex OrElse h.Away > 0 OrElse h.Growth > 0 Then Continue For
            Dim item As New ListItem(11, False)
            item.Cell = "0"
            item.Cell = h.Name
            item.Cell = h.Coat
            item.Cell = CStr(h.Sp)
            item.Cell = CStr(h.St)
            item.Cell = CStr(h.Pw)
            item.Cell = Stars(h.SpFactor)
            item.Cell = Stars(h.StFactor)
            item.Cell = Stars(h.PwFactor)
            item.Cell = CStr(h.Retire)
            item.Cell = CStr(h.ID)
            rows.Add(item)
        Next
        Return rows
    End Function
    ' 客車リスト rows; red where the horse is not strong enough or none is held.
    Public Function GetCoachRows(ByVal power As Integer) As ArrayList
        Dim rows As New ArrayList
        For Each c As Coach In Coaches()
            Dim item As New ListItem(6, False)
            item.Cell = "0"
            If Not CanPull(c.ID, power) Then item.CellColor = "ff0000"
            item.Cell = c.Name
            item.Cell = CStr(CoachCount(c.ID))
            item.Cell = CStr(c.Seats)
            item.Cell = CStr(c.Power)
            item.Cell = CStr(c.ID)
            rows.Add(item)
        Next
        Return rows
    End Function
    ' A coach of this kind is held and a horse of this power can pull it.
    Public Function CanPull(ByVal coachId As Integer, ByVal power As Integer) As Boolean
        Return CoachCount(coachId) > 0 AndAlso Catalog.Find(Of Coach)(Coaches(), coachId).Power <= power
    End Function
    Private Shared Function Stars(ByVal n As Integer) As String
        If n > 0 Then Return New String("★"c, n)
        Return "-"
    End Function

    ' "nextId<TAB>coach,count;…<TAB>horse<TAB>horse…" (a horse's name is its last field).
    Public Function Serialize() As String
        Dim coachList As New List(Of String)
        For Each p As KeyValuePair(Of Integer, Integer) In coachStock
            coachList.Add(p.Key & "," & p.Value)
        Next
        Dim parts As New List(Of String)
        parts.Add(CStr(nextId))
        parts.Add(String.Join(";", coachList))
        For Each h As Horse In horses
            parts.Add(String.Join(",", h.ID, h.Sex, h.Sp, h.St, h.Pw, h.SpFactor, h.StFactor, h.PwFactor, h.Growth, h.Tired, h.Generation, h.Retire, h.Away, h.Coat, h.Name))
        Next
        Return String.Join(vbTab, parts)
    End Function
    Public Sub Deserialize(ByVal data As String)
        horses.Clear()
        coachStock.Clear()
        If data = "" Then Return
        Dim parts() As String = data.Split(ControlChars.Tab)
        nextId = CInt(parts(0))
        If parts(1) <> "" Then
            For Each e As String In parts(1).Split(";"c)
                Dim v() As String = e.Split(","c)
                coachStock(CInt(v(0))) = CInt(v(1))
            Next
        End If
        For i As Integer = 2 To parts.Length - 1
            Dim v() As String = parts(i).Split(New Char() {","c}, 15)
            Dim h As New Horse
            With h
                .ID = CInt(v(0))
                .Sex = CInt(v(1))
                .Sp = CInt(v(2))
                .St = CInt(v(3))
                .Pw = CInt(v(4))
                .SpFactor = CInt(v(5))
                .StFactor = CInt(v(6))
                .PwFactor = CInt(v(7))
                .Growth = CInt(v(8))
                .Tired = CInt(v(9))
                .Generation = CInt(v(10))
                .Retire = CInt(v(11))
                .Away = CInt(v(12))
                .Coat = v(13)
                .Name = v(14)
            End With
            horses.Add(h)
        Next
    End Sub

    ' The horses rest and grow at the end of a turn; a horse at home whose time is up retires.
    Public Sub ProcessTurn(ByRef messages As Collection)
        Dim retired As Integer = 0
        For Each h As Horse In New List(Of Horse)(horses)
            If h.Tired > 0 AndAlso h.Away = 0 Then h.Tired -= 1
            If h.Growth > 0 Then h.Growth -= 1
            If h.Retire > 0 Then h.Retire -= 1
            If h.Retire = 0 AndAlso h.Away = 0 Then
                horses.Remove(h)
                retired += 1
                Game.AddReport(messages, "retire" & retired, 1, h.Name & "が引退しました", False, 0, "ffffff")
            End If
        Next
        Game.AddReport(messages, "retire", retired, "馬車馬が引退しました", True, 0, "ffff00")
    End Sub
End Class

' A carriage horse (Data/horses.txt holds the first ones). Sex: Stable.Stallion / Stable.Mare. SP speeds
' the trips, ST sets how far the horse reaches, 力 (Pw) what it carries and pulls; the factors (0-3 stars)
' pass to its foals. Growth, Tired, Retire: turns left; Away: the city it is trading with (0 = at home).
Public Class Horse
    Public ID As Integer
    Public Name As String = ""
    Public Coat As String = ""
    Public Sex As Integer
    Public Sp As Integer
    Public St As Integer
    Public Pw As Integer
    Public SpFactor As Integer
    Public StFactor As Integer
    Public PwFactor As Integer
    Public Growth As Integer
    Public Tired As Integer
    Public Generation As Integer = 1
    Public Retire As Integer
    Public Away As Integer
End Class

' A kind of passenger coach (Data/coaches.txt): its seats, the 力 a horse needs to pull it and how
' many a new game has.
Public Class Coach
    Public ID As Integer
    Public Name As String = ""
    Public Seats As Integer
    Public Power As Integer
    Public Stock As Integer
End Class
