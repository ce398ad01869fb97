' The law panel (LawPanel with its list LawDialog) and the information tables, driven the way
' a user drives them: pointer on a slot, click, a row of the list, the commit button.
Public Class LawInfoTests

    ' Picks row of the law list (opened by a click on an empty slot); returns the law's id.
    Private Shared Function PickRow(ByVal p As LawPanel, ByVal row As Integer) As Integer
        ' Opened(p) is cast to LawDialog, so PickRow may only be called while the law list is
        ' open, as it is after a click on an empty slot.
        Dim list As ListTable = CType(Opened(p), LawDialog).Table
        ' The id is read before the click, because the test expects the list to be gone once a row
        ' has been clicked.
        Dim id As Integer = CInt(list.CellText(row, "ID"))
        ' Rows are taken as 20 pixels high, starting 30 pixels down, so row 0 is clicked at y 30
        ' and row 2 at y 70.
        User.ClickAt(list, 50, 30 + 20 * row)
        Return id
    End Function

    <Fact>
    Public Sub Laws_EnactTwoCommitRepealAndNoOrderLeft()
        Dim host As PictureBox = NewGame()
        ' Two ordinance slots: the clicks at x 30 and x 670 below each open the list for one of
        ' them.
        Game.Ledger.Ordinances = 2
        ' The upkeep is taken before any law is enacted, so the money check after PayUpkeep can
        ' tell the town's own upkeep from the laws' cost.
        Dim upkeep As Integer = Game.Ledger.TotalUpkeep()
        Dim p As New LawPanel(host)
        p.LoadState()

        User.ClickAt(p, 30, 70)
        Assert.IsType(Of LawDialog)(Opened(p))
        Dim a As Integer = PickRow(p, 0)
        Assert.Null(Opened(p))
        ' The click at x 670 opens the second slot's list.
        User.ClickAt(p, 670, 70)
        Assert.NotEqual(a.ToString(), CType(Opened(p), LawDialog).Table.CellText(0, "ID")) ' the chosen law is not offered again
        Dim b As Integer = PickRow(p, 0)
        ' Nothing is enacted until the commit; after it, both ids are projects and the ledger
        ' reports 1 worker.
        User.Click(p.btOK)

        Assert.True(Game.Ledger.HasProject(a))
        Assert.True(Game.Ledger.HasProject(b))
        Assert.Equal(1, Game.Ledger.Workers)
        Dim cost As Integer = Game.Ledger.GetProjectCost(a) + Game.Ledger.GetProjectCost(b)
        Assert.True(cost > 0)
        ' The laws' upkeep total equals the sum of their project costs.
        Assert.Equal(cost, Game.Ledger.ProjectUpkeepTotal())
        Dim money As Integer = Game.Ledger.Money
        Game.Ledger.PayUpkeep(New Collection)
        ' PayUpkeep takes the town's upkeep and both laws' costs together: for example money 5000,
        ' upkeep 100 and cost 30 leave 4870.
        Assert.Equal(money - upkeep - cost, Game.Ledger.Money)

        Game.Ledger.AddPrestige(1)
        Dim answer As New Messages
        ' LoadState re-reads the ledger, so the first slot now holds law a and a click on it
        ' repeals that law instead of opening the list.
        p.LoadState()
        User.ClickAt(p, 30, 70) ' repeal: confirmed by OK
        User.Click(p.btOK)
        Assert.False(Game.Ledger.HasProject(a))
        Assert.True(Game.Ledger.HasProject(b))
        Assert.Equal(0, Game.Populace.ClassLevel(GameData.CitySide.Noble)) ' the repealed slot is no law
        ' Repealing law a takes the worker count from 1 back to 2.
        Assert.Equal(2, Game.Ledger.Workers)

        p.LoadState()
        User.ClickAt(p, 30, 70)
        ' The freed slot is filled again, but this commit is refused: the single popup text is
        ' shown and law c never becomes a project.
        Dim c As Integer = PickRow(p, 0)
        User.Click(p.btOK)
        ' Stops answer, the Messages object made before the repeal, before the popup list is read.
        answer.Stop()
        Assert.Equal({"命令書がありません"}, Texts(p.popupList))
        Assert.False(Game.Ledger.HasProject(c))
    End Sub

    <Fact>
    Public Sub Laws_NoSlotsSaysSoAndOffersNoSlot()
        Dim host As PictureBox = NewGame()
        ' With zero ordinances, the click on the first slot opens no list.
        Game.Ledger.Ordinances = 0
        Dim p As New LawPanel(host)
        p.LoadState()
        User.ClickAt(p, 30, 70)

        Assert.Null(Opened(p))
        Dim bmp As Bitmap = CType(p.Image, Bitmap)
        Dim lit As Boolean = False
        For x As Integer = 20 To 200
            For y As Integer = 60 To 80
                ' The panel draws a notice instead; some pixel in the band x 20 to 200, y 60 to 80
                ' must have a red value above 200.
                If bmp.GetPixel(x, y).R > 200 Then lit = True
            Next
        Next
        Assert.True(lit) ' 条例を制定できません
        Assert.True(bmp.GetPixel(300, 110).R < 100) ' no slot frame
    End Sub

    ' Three horses, horse 1 carrying tourists with 小型客車, パン 10 in stock and a shop on plot 5-3
    ' with パン on slot 1 that sold 3 (売上 60).
    <Fact>
    Public Sub Information_EachTableShowsTheGamesRowsCellForCell()
        Dim host As PictureBox = NewGame()
        ' Treasure 1 and one trial of monster 1 give the 財宝 and モンスター tables a row each.
        Game.Units.AcquireTreasure(1)
        Game.Units.IncrementTrial(1)
        ' Horse 1 starts carrying, which the horse table shows as 交易中 and the 交易 table shows with
        ' 小型客車.
        Game.TradeRoutes.StartTransport(1, 1, 1)
        ' Removing -10 adds 10 to the stock of good 2, which the goods table shows as 在庫 10.
        Game.TradeRoutes.RemoveStock(2, -10)
        Dim shop As Facility = BuildFinished(5, 3, 30)
        ' This 60 of sales is what 建物売上 and the shop's 売上 show.
        shop.Sales = 60
        ' Slot 1 of the shop on plot 5-3 gets good 2 with 3 sold; slot 2 stays empty, so the
        ' shop-sales table has one row.
        Game.TradeRoutes.GetShopEntry(5, 3, 1).Number = 2
        Game.TradeRoutes.GetShopEntry(5, 3, 1).Sold = 3
        Dim p As New InformationPanel(host)
        p.Open()
        Assert.True(p.Visible)

        Dim filled As New List(Of String)
        For i As Integer = 0 To p.Tables.Length - 1
            p.ShowTable(i)
            Dim rows As ArrayList = p.GetRows(p.Tables(i))
            Dim layout As ColumnLayouts.Layout = Game.Columns.GetLayout(p.Tables(i))
            ' For each table, the grid's LastRow is rows.Count - 1 (so -1 when the table is
            ' empty), and each row has as many cells as its column layout.
            Assert.Equal(rows.Count - 1, p.Table.LastRow)
            For Each r As ListItem In rows
                Assert.Equal(layout.Columns.Count, r.Count)
            Next
            ' Substring(2) drops the first two characters of the table name, and only tables with
            ' at least one row are collected.
            If rows.Count > 0 Then filled.Add(p.Tables(i).Substring(2))
        Next

        Assert.Equal({"都市", "建物", "建物売上", "維持費", "陣形", "財宝", "モンスター", "馬車馬", "商品", "交易", "商品売上"}, filled.ToArray())
        p.ShowTable(0)
        Assert.Equal(CType(Game.World.GetCities()(1), CityData).Name, p.Table.CellText(0, "都市"))
        p.ShowTable(5) ' 迷宮: no ally explored yet
        ' Table 5 (迷宮) shows no rows here, so LastRow is -1.
        Assert.Equal(-1, p.Table.LastRow)
        p.ShowTable(8)
        ' LastRow 2 means three horse rows.
        Assert.Equal(2, p.Table.LastRow)
        Assert.Equal({"アルテ", "牡", "交易中", Game.Ledger.GetCityName(1), "", "1代", "96", "1"},
                     {p.Table.CellText(0, "名前"), p.Table.CellText(0, "性別"), p.Table.CellText(0, "状態1"), p.Table.CellText(0, "状態2"), p.Table.CellText(0, "状態3"), p.Table.CellText(0, "世代"), p.Table.CellText(0, "引退"), p.Table.CellText(0, "ID")})
        p.ShowTable(12)
        Assert.Equal({"観光客", Game.Ledger.GetCityName(1), "アルテ", "小型客車 10人", "1", "2"},
                     {p.Table.CellText(0, "種類"), p.Table.CellText(0, "都市"), p.Table.CellText(0, "馬車馬名"), p.Table.CellText(0, "備考"), p.Table.CellText(0, "ID"), p.Table.CellText(0, "CarryType")})
        p.ShowTable(10)
        Assert.Equal({"パン", "食品", "10", "20", "工場", "4", "0", "2"},
                     {p.Table.CellText(1, "商品名"), p.Table.CellText(1, "種類"), p.Table.CellText(1, "在庫"), p.Table.CellText(1, "値段"), p.Table.CellText(1, "レシピ"), p.Table.CellText(1, "生産コスト"), p.Table.CellText(1, "売却数"), p.Table.CellText(1, "ID")})
        p.ShowTable(2)
        ' The shop's address is taken from the building-sales table, so the shop-sales row can be
        ' matched to the same plot.
        Dim address As String = p.Table.CellText(0, "住所")
        Assert.Equal("60", p.Table.CellText(0, "売上"))
        p.ShowTable(13)
        Assert.Equal(0, p.Table.LastRow) ' slot 2 is empty
        Assert.Equal({"パン", address, "3", "60", "2"},
                     {p.Table.CellText(0, "商品名"), p.Table.CellText(0, "住所"), p.Table.CellText(0, "販売数"), p.Table.CellText(0, "売上"), p.Table.CellText(0, "ID")})
    End Sub
End Class
