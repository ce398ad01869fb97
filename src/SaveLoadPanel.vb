' The save slots: save, load, and the list the title's continue opens. Ten numbered slots and, when
' loading, the three autosave slots (0, 00, 000) that CityScreen.ToggleAutoSave writes in turn.
' A slot is the text file save<name>.txt in SaveFolder: its first line is GameState.BuildReport (the
' slot's row under ゲームデータ), then one line per part's Serialize string.
' Closing the list raises Closed, or Cancelled in title mode (back to the title).
Public Class SaveLoadPanel
    Inherits ListPanelBase

    Public Event SlotChanged(ByVal slot As Integer)
    Public Event Loaded()
    Public Event Cancelled()
    Public Shadows Event Closed()

    ' Where the slot files are kept (beside the program).
    Public Shared SaveFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Private Const SlotCount As Integer = 10

    Private mode As String = ""
    Private ReadOnly names As New List(Of String)
    Private slot As Integer

    Public Sub New(ByVal canvas As PictureBox, ByVal slot As Integer)
        MyBase.New(canvas, "", "行を選んでボタンを押してください。右クリックで戻ります")
        LayoutName = "ゲームデータ"
        Me.slot = slot
        btOK.Visible = True
    End Sub

    ' mode: "save", "load" or "title".
    Public Overloads Sub Open(ByVal mode As String)
        Me.mode = mode
        names.Clear()
        For i As Integer = 1 To SlotCount
            names.Add(CStr(i))
        Next
        If mode <> "save" Then names.AddRange(New String() {"0", "00", "000"})
        Dim caption As String = "ロード"
        If mode = "save" Then caption = "セーブ"
        btOK.Text = caption & "する"
        ShowEmpty()
        Notifier.AddLine(textList, caption, -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "")
        Using GetGraphics(True, 50)
        End Using
        ShowSlots()
        Refresh()
    End Sub

    Private Sub ShowSlots()
        Dim rows As New ArrayList
        For Each name As String In names
            Dim row As New ListItem(13, False)
            If name = CStr(slot) Then
                row.Cell = "1"
            Else
                row.Cell = "0"
            End If
            row.Cell = name
            If IO.File.Exists(SlotPath(name)) Then
                Dim f() As String = IO.File.ReadAllLines(SlotPath(name), System.Text.Encoding.UTF8)(0).Split("\"c)
                row.Cell = Game.Ledger.FormatTurnLabel(f(0))
                For i As Integer = 1 To 11
                    row.Cell = f(i)
                Next
            Else
                row.Cell = "データなし"
            End If
            rows.Add(row)
        Next
        ShowRows(rows, Game.Columns.GetLayout(LayoutName))
    End Sub

    Public Shared Function SlotPath(ByVal name As String) As String
        Return IO.Path.Combine(SaveFolder, "save" & name & ".txt")
    End Function

    ' Writes the game to the slot name.
    Public Sub AutoSave(ByVal name As String)
        Dim lines() As String = {Game.Ledger.BuildReport(), Game.Ledger.Serialize(), Game.CityMap.Serialize(), Game.Units.Serialize(),
            Game.TradeRoutes.Serialize(), Game.TradeRoutes.SerializeRoutes(), Game.TradeRoutes.SerializeOrders(),
            Game.Populace.Serialize(), Game.Land.Serialize(), Game.Staff.Serialize(), Game.Stable.Serialize(), Game.AreaMap.Serialize()}
        IO.File.WriteAllLines(SlotPath(name), lines, System.Text.Encoding.UTF8)
    End Sub

    ' Reads the slot name back into the game, closes the list and raises Loaded; False when the slot is empty.
    Public Function LoadSlot(ByVal name As String) As Boolean
        If Not IO.File.Exists(SlotPath(name)) Then Return False
        Dim lines() As String = IO.File.ReadAllLines(SlotPath(name), System.Text.Encoding.UTF8)
        Game.Ledger.Deserialize(lines(1))
        Game.CityMap.Deserialize(lines(2))
        Game.Units.Deserialize(lines(3))
        Game.TradeRoutes.Deserialize(lines(4))
        Game.TradeRoutes.DeserializeRoutes(lines(5))
        Game.TradeRoutes.DeserializeOrders(lines(6))
        Game.Populace.Deserialize(lines(7))
        Game.Land.Deserialize(lines(8))
        Game.Staff.Deserialize(lines(9))
        Game.Stable.Deserialize(lines(10))
        Game.AreaMap.Deserialize(lines(11))
        Game.Ledger.StartTimer()
        Visible = False
        RaiseEvent Loaded()
        Return True
    End Function

    ' A row was checked: numbered slots become the slot the list opens on.
    Private Sub OnChecked() Handles Me.ChecksChanged
        For r As Integer = 0 To Table.LastRow
            If Table(r) AndAlso Not names(r).StartsWith("0") Then
                slot = CInt(names(r))
                RaiseEvent SlotChanged(slot)
            End If
        Next
    End Sub

    Private Sub OnCommit() Handles Me.Commit
        ' Mono keeps the mouse on the button through its Click: free it, or the message box gets no clicks.
        btOK.Capture = False
        Dim name As String = ""
        For r As Integer = 0 To Table.LastRow
            If Table(r) Then name = names(r)
        Next
        If name = "" Then Return
        If mode = "save" Then
            If IO.File.Exists(SlotPath(name)) AndAlso ShowPopup("スロット" & name & "に上書きしますか", True, "上書き", False) <> DialogResult.OK Then Return
            AutoSave(name)
            ShowSlots()
            Refresh()
        ElseIf Not LoadSlot(name) Then
            ShowPopup("スロット" & name & "にはデータがありません", False, "OK", False)
        End If
    End Sub

    Private Sub OnClosed() Handles MyBase.Closed
        If mode = "title" Then
            RaiseEvent Cancelled()
        Else
            RaiseEvent Closed()
        End If
    End Sub
End Class
