' The window as the program starts it (MainForm with its CityScreen): the title, the opening and
' ending scenes, the town view's pointer and keys. Message boxes are answered OK.
Public Class ScreenTests
    Implements IDisposable

    Private ReadOnly window As New MainForm
    Private ReadOnly boxes As New Messages

    Public Sub New()
        window.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        boxes.Stop()
        window.Close()
    End Sub

    ' The town view (CityScreen's picture), over which the panels open.
    Private Function Town() As Control
        For Each c As Control In window.Controls
            If TypeOf c Is PictureBox Then Return c
        Next
        Return Nothing
    End Function

    ' The panel open over the town, or Nothing.
    Private Function Shown() As ScreenBase
        Return Opened(Town())
    End Function

    ' Clicks the title's button with this text.
    Private Sub TitleButton(ByVal text As String)
        For Each c As Control In window.Controls
            If TypeOf c Is Panel Then
                For Each b As Control In c.Controls
                    If b.Text = text Then User.Click(b)
                Next
            End If
        Next
    End Sub

    ' はじめから, then Enter through the pages of the opening scene.
    Private Sub NewGame()
        TitleButton("はじめから")
        For i As Integer = 1 To 6
            User.Press(window, Keys.Enter)
        Next
    End Sub

    <Fact>
    Public Sub Title_NewGameShowsTheOpeningSceneThenTheTown()
        Game.Ledger.Money = 1
        TitleButton("はじめから")
        Assert.IsType(Of ScenePanel)(Shown())
        Assert.Equal(5000, Game.Ledger.Money)
        Assert.Equal(1, Game.CityMap.GetFacilityAt(5, 1).BuildingId)
        For i As Integer = 1 To 6
            User.Press(window, Keys.Enter)
        Next
        Assert.Null(Shown())
        User.Press(window, Keys.W)
        Assert.IsType(Of DistrictPanel)(Shown())
    End Sub

    <Fact>
    Public Sub Title_ContinueOpensTheSaveList_BackingOutShowsTheTitle()
        TitleButton("つづきから")
        Assert.IsType(Of SaveLoadPanel)(Shown())
        Shown().ClosePanel()
        For Each c As Control In window.Controls
            If TypeOf c Is Panel Then Assert.True(c.Visible)
        Next
    End Sub

    ' Money short of the upkeep: G, the alert answered OK, the ending scene, then the score.
    <Fact>
    Public Sub EndTurnWithoutMoney_ShowsTheEndingSceneThenTheScore()
        NewGame()
        Game.Ledger.Money = 0
        User.Press(window, Keys.G)
        Assert.IsType(Of ScenePanel)(Shown())
        For i As Integer = 1 To 4
            User.Press(window, Keys.Enter)
        Next
        Assert.IsType(Of ScorePanel)(Shown())
        Assert.Equal(0, Game.Ledger.Turn)
    End Sub

    ' Each menu key opens its panel; closing it gives the keys back to the town.
    <Fact>
    Public Sub MenuKeys_OpenTheirPanels()
        NewGame()
        Dim menu() As Keys = {Keys.Q, Keys.W, Keys.E, Keys.R, Keys.T, Keys.A, Keys.S, Keys.D, Keys.F, Keys.C}
        Dim panels() As Type = {GetType(AreaPanel), GetType(DistrictPanel), GetType(WorkshopOrderPanel), GetType(FactoryOrderPanel), GetType(HorseCommandPanel), GetType(NegotiatePanel), GetType(LawPanel), GetType(ExchangePanel), GetType(InformationPanel), GetType(SettingPanel)}
        For i As Integer = 0 To menu.Length - 1
            User.Press(window, menu(i))
            Assert.IsType(panels(i), Shown())
            Shown().ClosePanel()
        Next
        ' Z saves (the ten slots), X loads (with the three autosave slots).
        User.Press(window, Keys.Z)
        Assert.Equal(9, CType(Shown(), SaveLoadPanel).Table.LastRow)
        Shown().ClosePanel()
        User.Press(window, Keys.X)
        Assert.Equal(12, CType(Shown(), SaveLoadPanel).Table.LastRow)
    End Sub

    ' M, H, J and N/Space open the area on the next buildable, idle, damaged and unit plot.
    <Fact>
    Public Sub JumpKeys_OpenTheAreaOnTheirPlot()
        NewGame()
        User.Press(window, Keys.M)
        Dim area As AreaPanel = CType(Shown(), AreaPanel)
        Assert.Equal(3, area.Selected)
        User.Press(window, Keys.Escape)
        Game.Ledger.Materials = 10
        Game.CityMap.ConstructBuilding(5, 3, 30)
        Game.CityMap.GetFacilityAt(5, 3).BuildTurnsLeft = 0
        Game.CityMap.GetFacilityAt(5, 2).Damage = 2
        Game.Units.AssignFormationUnit(1, 5)
        Dim jumps() As Keys = {Keys.H, Keys.J, Keys.N, Keys.Space}
        Dim plots() As Integer = {3, 2, 1, 1}
        For i As Integer = 0 To jumps.Length - 1
            area.Selected = 0
            User.Press(window, jumps(i))
            Assert.Equal(plots(i), area.Selected)
            User.Press(window, Keys.Escape)
        Next
        User.Press(window, Keys.M)
        Assert.Null(Shown())
    End Sub

    ' The pointer on the house (plot 5-2, just right of the view's centre) shows its action
    ' icons; the last, 改修, renovates it once confirmed. A drag scrolls the town.
    <Fact>
    Public Sub Town_HoverShowsThePlotsIcons_DragScrolls()
        NewGame()
        Game.Ledger.Materials = 20
        User.ClickAt(Town(), 720, 410)
        Dim icon As Control = Nothing
        For Each c As Control In Town().Controls
            If TypeOf c Is PictureBox AndAlso c.Visible AndAlso c.Width = 30 Then
                If icon Is Nothing OrElse c.Left > icon.Left Then icon = c
            End If
        Next
        User.ClickAt(icon, 15, 15)
        Assert.Equal(91, Game.CityMap.GetFacilityAt(5, 2).BuildingId)

        User.Drag(Town(), 600, 300, 500, 250)
        Assert.Equal({520, 320}, {Game.Ledger.ViewX, Game.Ledger.ViewY})
    End Sub
End Class
