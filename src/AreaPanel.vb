' The close-up of one district: its plots and their buildings, the selected plot highlighted with its
' state. Arrow keys or a click move the selection; Escape or a right-click returns to the town (Closed).
Public Class AreaPanel
    Inherits ScreenBase

    ' The plots are drawn as CityScreen draws them inside a 640×320 section, twice as large.
    Private Shadows Const Scale As Integer = 2
    ''' <summary>
    ''' The plots are drawn from 60 pixels down, below the district title that Open writes at y 20.
    ''' </summary>
    Private Const OriginX As Integer = 0
    Private Const OriginY As Integer = 60

    ''' <summary>
    ''' The section shown, set by Open and read by every plot lookup.
    ''' </summary>
    Private section As Integer
    ''' <summary>
    ''' Count of plots in the section's district; when it is 0 the arrow keys do nothing and no plot
    ''' is drawn.
    ''' </summary>
    Private plotCount As Integer
    ''' <summary>
    ''' The selected plot, from 1 to plotCount, or 0 when the district has no plots.
    ''' </summary>
    Public Selected As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "矢印キーかクリックで番地を選びます。Escか右クリックで街へ戻ります")
    End Sub

    ' Shows the district of section with block selected (the first plot when block is 0).
    Public Overloads Sub Open(ByVal section As Integer, ByVal block As Integer)
        Me.section = section
        Game.CityMap.CurrentSection = section
        plotCount = Game.CityMap.CountDistrictPlots(Game.CityMap.GetDistrictOf(section))
        Selected = block
        ' Math.Min(1, plotCount) picks plot 1 when there are plots and 0 when there are none.
        If block <= 0 Then Selected = Math.Min(1, plotCount)
        draw_init()
        Notifier.AddLine(textList, Game.CityMap.GetDistrictName(section) & "地区", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "")
        DrawPlots()
    End Sub

    Public Shadows Sub OnKeyDown(ByVal e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Escape
                ClosePanel()
            Case Keys.Right, Keys.Down
                If plotCount > 0 Then
                    ' Moves forward and wraps: with 4 plots, 2 becomes 3 and 4 becomes 4 Mod 4 + 1
                    ' = 1.
                    Selected = Selected Mod plotCount + 1
                    DrawPlots()
                End If
            Case Keys.Left, Keys.Up
                If plotCount > 0 Then
                    ' Moves back and wraps: with 4 plots, 1 becomes (1 + 4 - 2) Mod 4 + 1 = 4 and
                    ' 3 becomes 5 Mod 4 + 1 = 2.
                    Selected = (Selected + plotCount - 2) Mod plotCount + 1
                    DrawPlots()
                End If
        End Select
    End Sub

    ' The corners of a plot's diamond on the panel.
    Private Function PlotShape(ByVal plot As Integer) As Point()
        Dim r As UpgradeRule = Game.CityMap.FindUpgradeRule(Game.CityMap.GetDistrictOf(section), plot)
        ' Each Column step moves the diamond 20 right and 10 down, each Row step 20 left and 10
        ' down, before doubling: Column 0, Row 0 gives x = 480, y = 60, and Column 4 gives x =
        ' 640, y = 140.
        Dim x As Integer = OriginX + (240 + 20 * r.Column - 20 * r.Row) * Scale
        Dim y As Integer = OriginY + (10 * r.Column + 10 * r.Row) * Scale
        ' The corners run top, left, bottom, right, so the diamond is 320 wide and 160 tall;
        ' DrawPlots relies on this order.
        Return New Point() {New Point(x + 80 * Scale, y), New Point(x, y + 40 * Scale), New Point(x + 80 * Scale, y + 80 * Scale), New Point(x + 160 * Scale, y + 40 * Scale)}
    End Function

    ' The name and level of what stands on a plot.
    Private Function PlotText(ByVal f As Facility) As String
        If f.BuildingId > 0 Then
            Dim lv As Integer = f.Level
            ' While a build or renovation is running, the level shown is one below Level.
            If f.BuildTurnsLeft > 0 Then lv -= 1
            Return Game.CityMap.GetBuildingName(f.BuildingId) & " Lv" & lv
        ElseIf f.DevelopmentTurnsLeft > 0 Then
            Return "造成中"
        End If
        Return "空地"
    End Function

    Private Sub DrawPlots()
        Using g As Graphics = GetGraphics(True, 50)
            For plot As Integer = 1 To plotCount
                Dim p() As Point = PlotShape(plot)
                ' The selected plot gets a translucent aqua fill (alpha 90) under an aqua outline;
                ' the other plots get only a white outline.
                If plot = Selected Then
                    Using b As New SolidBrush(Color.FromArgb(90, Color.Aqua))
                        g.FillPolygon(b, p)
                    End Using
                End If
                If plot = Selected Then
                    g.DrawPolygon(Pens.Aqua, p)
                Else
                    g.DrawPolygon(Pens.White, p)
                End If
                Dim f As Facility = Game.CityMap.GetFacilityAt(section, plot)
                ' The text box is the diamond's bounding box: left corner X, top corner Y, width
                ' right minus left, height bottom minus top.
                Dice.DrawText(g, plot & "番地" & vbCrLf & PlotText(f), UiTheme.ItemFont, New RectangleF(p(1).X, p(0).Y, p(3).X - p(1).X, p(2).Y - p(0).Y), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Next
            If Selected > 0 Then
                Dim f As Facility = Game.CityMap.GetFacilityAt(section, Selected)
                Dim lines As New List(Of String)
                lines.Add(Selected & "番地 " & PlotText(f))
                lines.Add("最大Lv" & Game.CityMap.GetPlotMaxLevel(section, Selected))
                lines.Add("犯罪発生率" & f.CrimeRate)
                If f.BuildingId > 0 AndAlso f.BuildTurnsLeft > 0 Then
                    ' Turns left at Level 1 count as a new build; at a higher level they count as
                    ' a renovation.
                    If f.Level = 1 Then
                        lines.Add("建設中 " & f.BuildTurnsLeft & "Turn")
                    Else
                        lines.Add("改修中 " & f.BuildTurnsLeft & "Turn")
                    End If
                End If
                If f.DevelopmentTurnsLeft > 0 Then lines.Add("造成中 あと" & f.DevelopmentTurnsLeft & "turn")
                If f.Damage > 0 Then lines.Add("損傷 " & f.Damage)
                For i As Integer = 0 To lines.Count - 1
                    ' The details of the selected plot stand in a column at x 1000, one line every
                    ' 22 pixels.
                    Dice.DrawText(g, lines(i), UiTheme.LabelFont, New RectangleF(1000, 80 + i * 22, 260, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Next
            End If
        End Using
        ' Refresh comes after the Using block, once the Graphics has been disposed.
        Refresh()
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        ' Only the left button changes the selection; other buttons get only the base handler
        ' above.
        If e.Button <> MouseButtons.Left Then Exit Sub
        For plot As Integer = 1 To plotCount
            ' The first diamond that contains the point wins, so a click on a shared edge selects
            ' the lower plot number.
            If Geometry.Contains(PlotShape(plot), 4L, e.Location) Then
                Selected = plot
                DrawPlots()
                Exit For
            End If
        Next
    End Sub
End Class
