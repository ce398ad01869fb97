' 地区整備: the districts (地区リスト). A closed district that can be opened shows the plans to open it
' with (区画リスト), then its zonings (特区リスト): OK opens it with the checked one. An open district whose
' plan has a successor is expanded to it. Either uses one order and the plan's materials; then Changed
' tells the town to redraw. BuildWarnings are shown as notices.
Public Class DistrictPanel
    Inherits ListPanelBase

    Private section As Integer
    Private plan As Integer
    Private zoning As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        Notifier.AddLine(textList, "地区整備", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "fix")
        Notifier.AddLine(textList, "地区を選んでください。整備と拡張には命令書を一枚消費します。右クリックで戻ります", -10000, "", "", 20, 660, 900, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
        btOK.Text = "整備する"
    End Sub

    Public Overrides Sub Open()
        section = 0
        plan = 0
        btOK.Visible = False
        LayoutName = "地区リスト"
        ShowEmpty()
        Dim y As Integer = 500
        For Each s As String In Game.CityMap.BuildWarnings(1).Replace(vbCrLf, vbLf).Split(CChar(vbLf))
            If s <> "" Then
                Notifier.AddLine(textList, s, -10000, "", "", 20, y, 600, 20, StringAlignment.Near, UiTheme.LabelFont, "")
                y += 20
            End If
        Next
        Using GetGraphics(True, 50)
        End Using
        ShowRows(Game.CityMap.BuildStatusRows(), Game.Columns.GetLayout(LayoutName))
        Refresh()
    End Sub

    Private Sub OnRowClicked(ByVal row As Integer, ByVal column As Integer) Handles Me.RowClicked
        Dim id As Integer = CInt(Table.CellText(row, "ID"))
        If section = 0 Then
            ChooseDistrict(id)
        ElseIf plan = 0 Then
            ChoosePlan(id)
        Else
            ' Step three: a zoning, checked for OK.
            zoning = id
            btOK.Enabled = Table(row)
        End If
    End Sub

    ' Step one: a district.
    Private Sub ChooseDistrict(ByVal sec As Integer)
        Dim city As City = Game.CityMap
        If city.IsKindActive(sec) Then
            Dim plan As Integer = city.GetDistrictOf(sec)
            If Not city.HasProject(plan) Then
                ShowPopup(city.GetDistrictName(sec) & "地区はこれ以上拡張できません", False, "はい", False)
                Exit Sub
            End If
            Dim materials As Integer = 0
            Dim turns As Integer = 0
            city.GetProjectCostDelta(plan, materials, turns)
            If ShowPopup(city.GetDistrictName(sec) & "地区を" & city.GetProjectName(city.GetNextProjectId(plan)) & "に拡張しますか?" & vbCrLf & "資源" & materials & "と命令書を一枚消費します", True, "はい", False) <> DialogResult.OK Then Exit Sub
            Dim refusal As String = ExpandDistrict(sec)
            If refusal <> "" Then
                ShowPopup(refusal, False, "はい", False)
            Else
                Refresh_Menu()
            End If
        ElseIf Not city.CanUnlock(sec) Then
            ShowPopup("隣の地区を先に整備してください", False, "はい", False)
        Else
            section = sec
            LayoutName = "区画リスト"
            ShowEmpty()
            Notifier.AddLine(textList, city.GetDistrictName(sec) & "地区を整備する区画を選んでください", -10000, "", "", 20, 500, 600, 20, StringAlignment.Near, UiTheme.LabelFont, "")
            Using GetGraphics(True, 50)
            End Using
            ShowRows(city.BuildProjectRows(), Game.Columns.GetLayout(LayoutName))
            Refresh()
        End If
    End Sub

    ' Step two: the plan to open the chosen district with; its zoning is chosen next.
    Private Sub ChoosePlan(ByVal plan As Integer)
        Dim city As City = Game.CityMap
        Me.plan = plan
        ShowStep("特区リスト", city.BuildZoningRows(), city.GetDistrictName(section) & "地区を" & city.GetProjectName(plan) & "で整備します(資源" & Game.Catalog.GetProject(plan).igj & ")。特区を選んでください", "")
    End Sub

    ' OK: opens the district with the plan and the checked zoning.
    Private Sub OnCommit() Handles Me.OkClicked
        Dim refusal As String = OpenDistrict(section, plan, zoning)
        If refusal <> "" Then
            ShowPopup(refusal, False, "はい", False)
        Else
            Refresh_Menu()
        End If
    End Sub

    ' Opens section with plan and zoning, spending one order and the plan's materials; "" when done,
    ' else why not.
    Public Function OpenDistrict(ByVal sec As Integer, ByVal plan As Integer, ByVal zoning As Integer) As String
        If Not Game.Ledger.CanHireWorker() Then Return "命令書がありません"
        If Not Game.CityMap.CanAffordProject(plan) Then Return "資源が" & Game.Catalog.GetProject(plan).igj & "必要です"
        Game.CityMap.PlaceBuilding(sec, plan, zoning)
        Game.Ledger.AddWorkers(1)
        Return ""
    End Function

    ' Advances the plan of the open district sec to its successor, spending one order and the
    ' difference in materials; "" when done, else why not.
    Public Function ExpandDistrict(ByVal sec As Integer) As String
        If Not Game.Ledger.CanHireWorker() Then Return "命令書がありません"
        Dim materials As Integer = 0
        Dim turns As Integer = 0
        Game.CityMap.GetProjectCostDelta(Game.CityMap.GetDistrictOf(sec), materials, turns)
        If Game.Ledger.Materials < materials Then Return "資源が" & materials & "必要です"
        Game.CityMap.CompleteProject(sec)
        Game.Ledger.AddWorkers(1)
        Return ""
    End Function
End Class
