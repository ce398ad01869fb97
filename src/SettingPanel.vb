' The settings CityScreen reads: the seven end-turn alerts ("0" = on), moving the cursor to the
' dialogs, and the autosave slot written next. A click on a line switches it through Game.Settings.
Public Class SettingPanel
    Inherits ScreenBase

    ''' <summary>
    ''' keys, labels and buttons are parallel: index i of each describes the same line, so a new
    ''' setting needs an entry in both arrays.
    ''' </summary>
    Private ReadOnly keys() As String = {"alertmoney", "alertorder", "alerthorse", "alertstorage", "alertunit", "alertimprovement", "alertfood", "movecursol"}
    Private ReadOnly labels() As String = {"ターン終了時の警告：お金不足", "ターン終了時の警告：命令書の残り", "ターン終了時の警告：馬の疲労", "ターン終了時の警告：ストレージアイテム", "ターン終了時の警告：雇用", "ターン終了時の警告：策定可能な政策", "ターン終了時の警告：食料不足", "ダイアログにカーソルを移動"}
    Private ReadOnly buttons As New List(Of ActionButton)

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "設定", "行をクリックで切り替え。右クリックで戻ります")
        ' Each key gets a button 30 pixels below the previous one (i = 7 gives y = 280), and its
        ' Tag holds the key that OnLineClick hands to Toggle.
        For i As Integer = 0 To keys.Length - 1
            Dim b As New ActionButton
            With b
                .Location = New Point(40, 70 + i * 30)
                .Size = New Size(420, 24)
                .TextAlign = ContentAlignment.MiddleLeft
                .Tag = keys(i)
            End With
            AddHandler b.Click, AddressOf OnLineClick
            buttons.Add(b)
            Controls.Add(b)
        Next
        btOK.Text = "閉じる"
        btOK.Visible = True
    End Sub

    Public Overrides Sub Open()
        draw_init()
        ' Sits 10 pixels under the last button: 70 + 8 × 30 + 10 = 320.
        Notifier.AddLine(textList, "次のオートセーブ先：スロット" & New String("0"c, CInt(Val(Game.Settings("autosaveswitch"))) + 1), -10000, "", "", 40, 70 + keys.Length * 30 + 10, 420, 20, StringAlignment.Near, UiTheme.LabelFont, "")
        Using GetGraphics(True, 50)
        End Using
        ShowLines()
    End Sub

    ' "ON"/"OFF" of a setting.
    Public Shared Function IsOn(ByVal key As String) As Boolean
        ' movecursol is stored as a Boolean string; every other key counts as on only when exactly
        ' "0".
        If key = "movecursol" Then Return CBool(Game.Settings(key))
        Return Game.Settings(key) = "0"
    End Function

    ' Switches a setting on or off.
    Public Sub Toggle(ByVal key As String)
        ' movecursol is written back as CStr of a Boolean; any other key's value that is not "0"
        ' (off) becomes "0", and "0" becomes "1".
        If key = "movecursol" Then
            Game.Settings(key) = CStr(Not IsOn(key))
        ElseIf IsOn(key) Then
            Game.Settings(key) = "1"
        Else
            Game.Settings(key) = "0"
        End If
        ShowLines()
    End Sub

    Private Sub ShowLines()
        For i As Integer = 0 To keys.Length - 1
            Dim state As String = "OFF"
            If IsOn(keys(i)) Then state = "ON"
            ' The state follows a full-width space.
            buttons(i).Text = labels(i) & "　" & state
        Next
        Refresh()
    End Sub

    Private Sub OnLineClick(ByVal sender As Object, ByVal e As EventArgs)
        ' The Tag is the key set in the constructor.
        Toggle(CStr(CType(sender, ActionButton).Tag))
    End Sub

    Private Sub OnClose() Handles Me.Commit
        ClosePanel()
    End Sub
End Class
