' The story scenes: 1 opens a new game, 2 follows game over. Each shows its pages of text, a letter at a
' time on Tick; a click or Enter/Space shows the whole page or turns it. After the last page it raises
' Finished with the scene's number.
Public Class ScenePanel
    Inherits ScreenBase

    Public Event Finished(ByVal scene As Integer)

    Private ReadOnly scenes()() As String = {
        New String() {},
        New String() {"王国歴三百二十年、春。" & vbCrLf & "あなたは辺境の町の行政官に任じられた。",
                      "町には本部と一軒の住宅があるだけだ。" & vbCrLf & "地区を開き、店を建て、住民を増やし、町を豊かにしてほしい。",
                      "命令書は一ターンに限られている。" & vbCrLf & "維持費を払えなくなれば、あなたの任期は終わる。"},
        New String() {"町の金庫は空になった。" & vbCrLf & "維持費を払えず、あなたは行政官の職を解かれた。",
                      "あなたの治めた町の記録が王都に届けられた。"}}
    Private scene As Integer
    Private page As Integer
    Private shown As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
    End Sub

    Public Overloads Sub Open(ByVal scene As Integer)
        Me.scene = scene
        page = 0
        shown = 0
        draw_init()
        DrawPage()
    End Sub

    ' One more letter of the page.
    Public Sub Tick()
        If Not Visible OrElse shown >= scenes(scene)(page).Length Then Exit Sub
        shown += 1
        DrawPage()
    End Sub

    ' Keys reach the panel through CityScreen, which stays in scene mode after the scene has ended.
    Public Shadows Sub OnKeyDown(ByVal e As KeyEventArgs)
        If Not Visible Then Exit Sub
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Escape Then Advance()
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        Advance()
    End Sub

    ' Shows the rest of the page, or turns to the next; after the last page the scene ends.
    Private Sub Advance()
        Dim text As String = scenes(scene)(page)
        If shown < text.Length Then
            shown = text.Length
        ElseIf page < scenes(scene).Length - 1 Then
            page += 1
            shown = 0
        Else
            Visible = False
            RaiseEvent Finished(scene)
            Exit Sub
        End If
        DrawPage()
    End Sub

    Private Sub DrawPage()
        Using g As Graphics = GetGraphics(False, 0)
            g.Clear(Color.Black)
            Dice.DrawText(g, scenes(scene)(page).Substring(0, shown), UiTheme.TitleFont, New RectangleF(140, 260, 1000, 200), Color.White, StringAlignment.Near, StringAlignment.Near, False)
            Dice.DrawText(g, "クリックで進む", UiTheme.ItemFont, New RectangleF(1000, 660, 240, 30), Color.Gray, StringAlignment.Far, StringAlignment.Center, False)
        End Using
        Refresh()
    End Sub
End Class
