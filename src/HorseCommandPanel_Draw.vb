' The drawing half of HorseCommandPanel: its six command slots, the one under the pointer in aqua,
' and a line with the stable's horses and the trade routes in use.
Partial Public Class HorseCommandPanel
    Private Sub DrawCommands(ByVal arg As Integer)
        Using g = GetGraphics(True, 50)
            For i As Integer = 0 To commandSlots.Count - 1
                Dim c As System.Drawing.Color = System.Drawing.Color.White
                If i + 1 = hoverIndex Then c = System.Drawing.Color.Aqua
                Using p As New System.Drawing.Pen(c)
                    g.DrawRectangle(p, commandSlots(i).Bounds)
                End Using
                With commandSlots(i)
                    Dice.DrawString(g, commandNames(i), UiTheme.LabelFont, 0, .X + 10, .Y, .Width - 20, .Height, c, System.Drawing.Color.Aqua, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Center)
                End With
            Next
            Dim line As String = "馬車馬 " & Game.Stable.HorseCount() & "頭(疲労 " & (Game.Stable.HorseCount() - Game.Stable.RestedCount()) & "頭)  交易路 " & Game.TradeRoutes.RunCount() & "/" & Game.TradeRoutes.RouteCount()
            Dice.DrawString(g, line, UiTheme.DetailFont, 0, MarginLeft, MarginTop + (SlotHeight + GapY) * 3, 600, 20, System.Drawing.Color.White, System.Drawing.Color.Aqua, System.Drawing.StringAlignment.Near, System.Drawing.StringAlignment.Near)
        End Using
        Me.Refresh()
    End Sub
End Class
