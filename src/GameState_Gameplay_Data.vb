Partial Public Class GameState

    Public Const LoopLength As Integer = 12
    Public Const StartSlotLimit As Integer = 12
    Public Const CounterLimit As Integer = 12

#Region "一般情報"
    Private a_lumber As Counter
    Private a_stone As Counter
    Private a_money As Counter
    Private a_materials As Counter
    Private a_turn As Counter
    Private a_seed As Counter
    Private a_tracker As New Tracker
    Private a_workers As Counter
    Private a_knowledge As Counter
    Private a_prestige As Counter
    Private a_counters As New Collection
    Private a_food As Counter
    Private a_ordinances As Counter
    Private a_units As Counter
    Private a_cursor As Counter
    Private a_projects As New Collection
    Private a_cities As New Collection
    Private a_hunger As Counter
    Private a_stats As New Collection
    Private a_faith As Counter
    Private a_renown As Counter
    Private a_culture As Counter
    Private a_relics As Counter
    Private a_elapsed As Counter
    Private lap As Date


    Public Property Lumber As Integer
        Get
            Return CInt(a_lumber.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_lumber.SetValue(value)
        End Set
    End Property
    Public Property Stone As Integer
        Get
            Return CInt(a_stone.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_stone.SetValue(value)
        End Set
    End Property
    Public Property Money As Integer
        Get
            Return CInt(a_money.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_money.SetValue(value)
        End Set
    End Property
    Public Sub AddMoney(ByVal pt As Integer)
        a_money.Plus(pt)
    End Sub
    Public Sub SpendMoney(ByVal pt As Integer)
        a_money.Minus(pt)
    End Sub
    Public Property Materials As Integer
        Get
            Return CInt(a_materials.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_materials.SetValue(value)
        End Set
    End Property
    Public Sub AddMaterials(ByVal pt As Integer)
        a_materials.Plus(pt)
    End Sub
    Public Sub SpendMaterials(ByVal pt As Integer)
        a_materials.Minus(pt)
    End Sub
    Public Property Turn As Integer
        Get
            Return CInt(a_turn.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_turn.SetValue(value)
        End Set
    End Property
    Public Sub AddTurns(ByVal pt As Integer)
        a_turn.Plus(pt)
    End Sub
    Public Sub SpendTurns(ByVal pt As Integer)
        a_turn.Minus(pt)
    End Sub
    Public Property Seed As Integer
        Get
            Return CInt(a_seed.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_seed.SetValue(value)
        End Set
    End Property
    Public Property Workers As Integer
        Get
            Return CInt(a_workers.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_workers.SetValue(value)
        End Set
    End Property
    Public Sub AddWorkers(ByVal pt As Integer)
        a_workers.Plus(pt)
    End Sub
    Public Sub RemoveWorkers(ByVal pt As Integer)
        a_workers.Minus(pt)
    End Sub
    Public Property Knowledge As Integer
        Get
            Return CInt(a_knowledge.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_knowledge.SetValue(value)
        End Set
    End Property
    Public Sub AddKnowledge(ByVal pt As Integer)
        a_knowledge.Plus(pt)
    End Sub
    Public Sub RemoveKnowledge(ByVal pt As Integer)
        a_knowledge.Minus(pt)
    End Sub
    Public Property Prestige As Integer
        Get
            Return CInt(a_prestige.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_prestige.SetValue(value)
        End Set
    End Property
    Public Sub AddPrestige(ByVal pt As Integer)
        a_prestige.Plus(pt)
    End Sub
    Public Sub RemovePrestige(ByVal pt As Integer)
        a_prestige.Minus(pt)
    End Sub
    Public Property Food As Integer
        Get
            Return CInt(a_food.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_food.SetValue(value)
        End Set
    End Property
    Public Sub AddFood(ByVal pt As Integer)
        a_food.Plus(pt)
    End Sub
    Public Sub RemoveFood(ByVal pt As Integer)
        a_food.Minus(pt)
    End Sub
    Public Property Ordinances As Integer
        Get
            Return CInt(a_ordinances.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_ordinances.SetValue(value)
        End Set
    End Property
    Public Sub AddOrdinances(ByVal pt As Integer)
        a_ordinances.Plus(pt)
    End Sub
    Public Sub RemoveOrdinances(ByVal pt As Integer)
        a_ordinances.Minus(pt)
    End Sub
    Public Property Units As Integer
        Get
            Return CInt(a_units.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_units.SetValue(value)
        End Set
    End Property
    Public Sub AddUnits(ByVal pt As Integer)
        a_units.Plus(pt)
    End Sub
    Public Sub RemoveUnits(ByVal pt As Integer)
        a_units.Minus(pt)
    End Sub
    Public Property Cursor As Integer
        Get
            Return CInt(a_cursor.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_cursor.SetValue(value)
        End Set
    End Property
    Public Sub RemoveCursor(ByVal pt As Integer)
        a_cursor.Minus(pt)
    End Sub
    Public Property Hunger As Integer
        Get
            Return CInt(a_hunger.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_hunger.SetValue(value)
        End Set
    End Property
    Public Sub AddHunger(ByVal pt As Integer)
        a_hunger.Plus(pt)
    End Sub
    Public Sub RemoveHunger(ByVal pt As Integer)
        a_hunger.Minus(pt)
    End Sub
    Public Property Faith As Integer
        Get
            Return CInt(a_faith.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_faith.SetValue(value)
        End Set
    End Property
    Public Sub AddFaith(ByVal pt As Integer)
        a_faith.Plus(pt)
    End Sub
    Public Sub RemoveFaith(ByVal pt As Integer)
        a_faith.Minus(pt)
    End Sub
    Public Property Renown As Integer
        Get
            Return CInt(a_renown.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_renown.SetValue(value)
        End Set
    End Property
    Public Sub AddRenown(ByVal pt As Integer)
        a_renown.Plus(pt)
    End Sub
    Public Sub RemoveRenown(ByVal pt As Integer)
        a_renown.Minus(pt)
    End Sub
    Public Property Culture As Integer
        Get
            Return CInt(a_culture.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_culture.SetValue(value)
        End Set
    End Property
    Public Sub AddCulture(ByVal pt As Integer)
        a_culture.Plus(pt)
    End Sub
    Public Sub RemoveCulture(ByVal pt As Integer)
        a_culture.Minus(pt)
    End Sub
    Public Property Relics As Integer
        Get
            Return CInt(a_relics.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_relics.SetValue(value)
        End Set
    End Property
    Public Sub AddRelics(ByVal pt As Integer)
        a_relics.Plus(pt)
    End Sub
    Public Sub RemoveRelics(ByVal pt As Integer)
        a_relics.Minus(pt)
    End Sub
    Public Property Elapsed As Integer
        Get
            Return CInt(a_elapsed.GetValue())
        End Get
        Set(ByVal value As Integer)
            a_elapsed.SetValue(value)
        End Set
    End Property
    Public Sub AddElapsed(ByVal pt As Integer)
        a_elapsed.Plus(pt)
    End Sub
    Public Sub RemoveElapsed(ByVal pt As Integer)
        a_elapsed.Minus(pt)
    End Sub
#End Region


    Public Sub New()
        a_lumber = New Counter("僕は王国行政官", 0, "")
        a_stone = New Counter("僕は王国行政官", 0, "")
        a_money = New Counter("僕は王国行政官", 0, "")
        a_money.MaxValue = 999999999
        a_materials = New Counter("僕は王国行政官", 0, "")
        a_turn = New Counter("僕は王国行政官", 0, "")
        a_seed = New Counter("僕は王国行政官", 0, "")
        a_workers = New Counter("僕は王国行政官", 0, "")
        a_knowledge = New Counter("僕は王国行政官", 0, "")
        a_prestige = New Counter("僕は王国行政官", 0, "")
        a_food = New Counter("僕は王国行政官", 0, "")
        a_ordinances = New Counter("僕は王国行政官", 0, "")
        a_units = New Counter("僕は王国行政官", 0, "")
        a_cursor = New Counter("僕は王国行政官", 0, "")
        a_hunger = New Counter("僕は王国行政官", 0, "")
        a_faith = New Counter("僕は王国行政官", 0, "")
        a_renown = New Counter("僕は王国行政官", 0, "")
        a_culture = New Counter("僕は王国行政官", 0, "")
        a_relics = New Counter("僕は王国行政官", 0, "")
        a_elapsed = New Counter("僕は王国行政官", 0, "")
    End Sub

#Region "データ出力/読込"
    Private Sub ClearDataForSaveSub()
        a_lumber.SetValue(0)
        a_stone.SetValue(0)
        a_money.SetValue(0)
        a_materials.SetValue(0)
        a_turn.SetValue(0)
        a_seed.SetValue(0)
        a_tracker.Clear()
        a_workers.SetValue(0)
        a_knowledge.SetValue(0)
        a_prestige.SetValue(0)
        a_counters.Clear()
        a_food.SetValue(0)
        a_ordinances.SetValue(0)
        a_units.SetValue(0)
        a_cursor.SetValue(0)
        a_projects.Clear()
        a_cities.Clear()
        a_hunger.SetValue(0)
        a_stats.Clear()
        a_faith.SetValue(0)
        a_renown.SetValue(0)
        a_culture.SetValue(0)
        a_relics.SetValue(0)
        a_elapsed.SetValue(0)
    End Sub

    Public Function Serialize() As String
        Dim res(23) As String
        res(0) = CStr(a_lumber.GetValue())
        res(1) = CStr(a_stone.GetValue())
        res(2) = CStr(a_money.GetValue())
        res(3) = CStr(a_materials.GetValue())
        res(4) = CStr(a_turn.GetValue())
        res(5) = CStr(a_seed.GetValue())
        res(6) = a_tracker.Serialize()
        res(7) = CStr(a_workers.GetValue())
        res(8) = CStr(a_knowledge.GetValue())
        res(9) = CStr(a_prestige.GetValue())
        For Each c As CounterSlot In a_counters
            res(10) = res(10) + c.Serialize() + ":"
        Next
        res(10) = Dice.CutLast(res(10))
        res(11) = CStr(a_food.GetValue())
        res(12) = CStr(a_ordinances.GetValue())
        res(13) = CStr(a_units.GetValue())
        res(14) = CStr(a_cursor.GetValue())
        For Each p As ProjectEntry In a_projects
            res(15) = res(15) + p.Serialize() + ":"
        Next
        res(15) = Dice.CutLast(res(15))
        For Each w As CityEntry In a_cities
            res(16) = res(16) + w.Serialize() + ":"
        Next
        res(16) = Dice.CutLast(res(16))
        res(17) = CStr(a_hunger.GetValue())
        For Each s As StatEntry In a_stats
            res(18) = res(18) + s.Serialize() + ":"
        Next
        res(18) = Dice.CutLast(res(18))
        res(19) = CStr(a_faith.GetValue())
        res(20) = CStr(a_renown.GetValue())
        res(21) = CStr(a_culture.GetValue())
        res(22) = CStr(a_relics.GetValue())
        res(23) = CStr(a_elapsed.GetValue())

        Return Join(res, "/")
    End Function

    Public Sub Deserialize(ByVal str As String)

        Dim cols() As String
        cols = str.Split("/"c)
        ClearDataForSaveSub()

        If UBound(cols) >= 0 Then
            a_lumber.SetValue(CInt(cols(0)))
        End If
        If UBound(cols) >= 1 Then
            a_stone.SetValue(CInt(cols(1)))
        End If
        If UBound(cols) >= 2 Then
            a_money.SetValue(CInt(cols(2)))
        End If
        If UBound(cols) >= 3 Then
            a_materials.SetValue(CInt(cols(3)))
        End If
        If UBound(cols) >= 4 Then
            a_turn.SetValue(CInt(cols(4)))
        End If
        If UBound(cols) >= 5 Then
            a_seed.SetValue(CInt(cols(5)))
        End If
        If UBound(cols) >= 6 Then
            a_tracker.Deserialize(cols(6))
        End If
        If UBound(cols) >= 7 Then
            a_workers.SetValue(CInt(cols(7)))
        End If
        If UBound(cols) >= 8 Then
            a_knowledge.SetValue(CInt(cols(8)))
        End If
        If UBound(cols) >= 9 Then
            a_prestige.SetValue(CInt(cols(9)))
        End If
        If UBound(cols) >= 10 AndAlso cols(10) <> "" Then
            Dim parts() As String = cols(10).Split(":"c)
            For i = 0 To parts.Length - 1
                Dim c As New CounterSlot("僕は王国行政官", parts(i))
                a_counters.Add(c, "ID" + CStr(c.Id))
            Next
        End If
        If UBound(cols) >= 11 Then
            a_food.SetValue(CInt(cols(11)))
        End If
        If UBound(cols) >= 12 Then
            a_ordinances.SetValue(CInt(cols(12)))
        End If
        If UBound(cols) >= 13 Then
            a_units.SetValue(CInt(cols(13)))
        End If
        If UBound(cols) >= 14 Then
            a_cursor.SetValue(CInt(cols(14)))
        End If
        If UBound(cols) >= 15 AndAlso cols(15) <> "" Then
            Dim parts() As String = cols(15).Split(":"c)
            For i = 0 To parts.Length - 1
                Dim p As New ProjectEntry("僕は王国行政官", parts(i))
                a_projects.Add(p, "ID" + CStr(p.Slot))
            Next
        End If
        If UBound(cols) >= 16 AndAlso cols(16) <> "" Then
            Dim parts() As String = cols(16).Split(":"c)
            For i = 0 To parts.Length - 1
                Dim w As New CityEntry("僕は王国行政官", parts(i))
                a_cities.Add(w, "ID" + CStr(w.Id))
            Next
        End If
        If UBound(cols) >= 17 Then
            a_hunger.SetValue(CInt(cols(17)))
        End If
        If UBound(cols) >= 18 AndAlso cols(18) <> "" Then
            Dim parts() As String = cols(18).Split(":"c)
            For i = 0 To parts.Length - 1
                Dim s As New StatEntry("僕は王国行政官", parts(i))
                a_stats.Add(s, "ID" + CStr(s.Id))
            Next
        End If
        If UBound(cols) >= 19 Then
            a_faith.SetValue(CInt(cols(19)))
        End If
        If UBound(cols) >= 20 Then
            a_renown.SetValue(CInt(cols(20)))
        End If
        If UBound(cols) >= 21 Then
            a_culture.SetValue(CInt(cols(21)))
        End If
        If UBound(cols) >= 22 Then
            a_relics.SetValue(CInt(cols(22)))
        End If
        If UBound(cols) >= 23 Then
            a_elapsed.SetValue(CInt(cols(23)))
        End If

    End Sub


#End Region


End Class
