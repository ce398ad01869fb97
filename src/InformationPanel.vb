' 情報: read-only tables, one per 情報 layout, switched by a row of tab buttons. Each table is filled
' from the model's row builder whose cells match the layout, or picks its cells from the rows of a
' builder of a like list: 馬車馬 from 馬車馬リスト (no check, an empty 状態3), 交易 from 中止リスト, 商品
' from 生産物リスト of each maker with its レシピ, and 商品売上 from each shop's shelf slots and the good on
' it. The layouts with no data in the model (改善生産, レシピ, 生産物, 長期契約) show no rows.
Public Class InformationPanel
    Inherits ListPanelBase

    Public ReadOnly Tables() As String = {"情報都市", "情報建物", "情報建物売上", "情報維持費", "情報陣形", "情報迷宮", "情報財宝", "情報モンスター",
        "情報馬車馬", "情報改善生産", "情報商品", "情報レシピ", "情報交易", "情報商品売上", "情報生産物", "情報長期契約"}
    ' A cell index past the end of every row: Pick makes it an empty cell.
    Private Const Blank As Integer = 99
    Private ReadOnly tabs As New List(Of ActionButton)

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        Notifier.AddLine(textList, "情報", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "fix")
        For i As Integer = 0 To Tables.Length - 1
            Dim b As New ActionButton
            With b
                .Text = Tables(i).Substring(2)
                .Size = New Size(150, 22)
                .Location = New Point(20 + 155 * (i Mod 8), 50 + 26 * (i \ 8))
                .Tag = i
            End With
            AddHandler b.Click, AddressOf OnTabClick
            Controls.Add(b)
            tabs.Add(b)
        Next
        TableTop = 110
        Table.Top = TableTop
    End Sub

    Public Overrides Sub Open()
        ShowTable(0)
    End Sub

    ' Shows the table of Tables(index) with rows from the current game.
    Public Sub ShowTable(ByVal index As Integer)
        ShowEmpty()
        For Each b As ActionButton In tabs
            If CInt(b.Tag) = index Then
                b.ForeColor = Color.Yellow
            Else
                b.ForeColor = Color.White
            End If
        Next
        ShowRows(GetRows(Tables(index)), Game.Columns.GetLayout(Tables(index)))
        Refresh()
    End Sub

    Public Function GetRows(ByVal layout As String) As ArrayList
        Dim rows As New ArrayList
        Select Case layout
            Case "情報都市"
                rows = Game.Ledger.GetAllCityInfo()
            Case "情報建物"
                rows = Game.CityMap.BuildBuildingRows()
            Case "情報建物売上"
                rows = Game.CityMap.BuildRenovationRows()
            Case "情報維持費"
                Game.CityMap.FillUpkeepRows(rows)
            Case "情報陣形"
                rows = Game.Units.BuildUnitList(1)
            Case "情報迷宮"
                rows = Game.Units.BuildAllyReport()
            Case "情報財宝"
                rows = Game.Units.BuildTreasureReport()
            Case "情報モンスター"
                rows = Game.Units.BuildTrialReport()
            Case "情報馬車馬"
                For Each h As ListItem In Game.Stable.GetHorseRows()
                    rows.Add(Pick(h, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, Blank, 13, 14, 15))
                Next
            Case "情報交易"
                For Each r As ListItem In Game.TradeRoutes.GetRunRows()
                    rows.Add(Pick(r, 3, 1, 2, 4, 5, 6, 7, 8, 9))
                Next
            Case "情報商品"
                For maker As Integer = 0 To 2
                    For Each p As ListItem In Game.TradeRoutes.BuildProductRows(maker, New Collection)
                        Dim row As ListItem = Pick(p, 1, 2, 6, 8, 4, 5, 3, Blank, 10, 12, 15)
                        row.SetValue(7, TradeRoutes.MakerName(maker))
                        rows.Add(row)
                    Next
                Next
            Case "情報商品売上"
                ' Each shelf slot of 建物売上's shops (建物, Lv, 住所, 売上, ID) with its good's 商品 row;
                ' 売上 = 販売数 × the shop's price of it.
                Dim goods As ArrayList = GetRows("情報商品")
                Dim holds, price, cost As Integer
                For Each shop As ListItem In Game.CityMap.BuildRenovationRows()
                    Dim f As Facility = Game.CityMap.GetFacilityById(CInt(shop.Cell(4)))
                    For i As Integer = 1 To Game.TradeRoutes.GetSlotCount(f.Section, f.Plot)
                        Dim e As ShopEntry = Game.TradeRoutes.GetShopEntry(f.Section, f.Plot, i)
                        For Each g As ListItem In goods
                            If g.Cell(10) = CStr(e.Number) Then
                                Game.TradeRoutes.SlotTerms(Game.Catalog.GetBuilding(f.BuildingId).hzg, e, holds, price, cost)
                                Dim row As ListItem = Pick(g, 0, 1, 3, 4)
                                row.Cell = shop.Cell(0)
                                row.Cell = shop.Cell(2)
                                row.Cell = CStr(e.Sold)
                                row.Cell = CStr(e.Sold * price)
                                row.Cell = CStr(e.Number)
                                rows.Add(row)
                            End If
                        Next
                    Next
                Next
        End Select
        Return rows
    End Function

    ' A row of the cells of src at the indices given, in that order, each in its colour.
    Private Shared Function Pick(ByVal src As ListItem, ByVal ParamArray cells() As Integer) As ListItem
        Dim item As New ListItem(cells.Length, False)
        For Each i As Integer In cells
            item.CellColor = src.CellColor(i)
            item.Cell = src.Cell(i)
        Next
        Return item
    End Function

    Private Sub OnTabClick(ByVal sender As Object, ByVal e As EventArgs)
        ShowTable(CInt(CType(sender, ActionButton).Tag))
    End Sub
End Class
