' 情報: read-only tables, one per 情報 layout, switched by a row of tab buttons. Each table is filled
' from the model's row builder whose cells match the layout; the layouts with no such builder in the
' model (馬車馬, 改善生産, 商品, レシピ, 交易, 商品売上, 生産物, 長期契約) show no rows.
Public Class InformationPanel
    Inherits ListPanelBase

    Public ReadOnly Tables() As String = {"情報都市", "情報建物", "情報建物売上", "情報維持費", "情報陣形", "情報迷宮", "情報財宝", "情報モンスター",
        "情報馬車馬", "情報改善生産", "情報商品", "情報レシピ", "情報交易", "情報商品売上", "情報生産物", "情報長期契約"}
    Private ReadOnly tabs As New List(Of ActionButton)

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        Popup.si(dwc, "情報", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.ua, "fix")
        For i As Integer = 0 To Tables.Length - 1
            Dim b As New ActionButton With {.Text = Tables(i).Substring(2), .Size = New Size(150, 22), .Location = New Point(20 + 155 * (i Mod 8), 50 + 26 * (i \ 8)), .Tag = i}
            AddHandler b.Click, AddressOf OnTabClick
            Controls.Add(b)
            tabs.Add(b)
        Next
        iox = 110
        iov.Top = iox
    End Sub

    Public Overrides Sub Open()
        ShowTable(0)
    End Sub

    ' Shows the table of Tables(index) with rows from the current game.
    Public Sub ShowTable(ByVal index As Integer)
        grf()
        For Each b As ActionButton In tabs
            b.ForeColor = If(CInt(b.Tag) = index, Color.Yellow, Color.White)
        Next
        grg(GetRows(Tables(index)), GameData2.qe.aat(Tables(index)))
        Refresh()
    End Sub

    Public Function GetRows(ByVal layout As String) As ArrayList
        Dim rows As New ArrayList
        Select Case layout
            Case "情報都市" : rows = GameData2.Ledger.GetAllCityInfo()
            Case "情報建物" : rows = Game.CityMap.BuildBuildingRows()
            Case "情報建物売上" : rows = Game.CityMap.BuildRenovationRows()
            Case "情報維持費" : Game.CityMap.FillFacilityRows(rows)
            Case "情報陣形" : rows = Game.Units.BuildUnitList(1)
            Case "情報迷宮" : rows = Game.Units.BuildAllyReport()
            Case "情報財宝" : rows = Game.Units.BuildTreasureReport()
            Case "情報モンスター" : rows = Game.Units.BuildTrialReport()
        End Select
        Return rows
    End Function

    Private Sub OnTabClick(ByVal sender As Object, ByVal e As EventArgs)
        ShowTable(CInt(CType(sender, ActionButton).Tag))
    End Sub
End Class
