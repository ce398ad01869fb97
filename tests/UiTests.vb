' The rules the program start and the town view rest on: image descriptors and column layouts.
Public Class UiTests

    <Fact>
    Public Sub ImageDescriptor_ReadsSizeAndOffsetsOfEachForm()
        Dim d As New ImageDescriptor With {.Kind = "image"}
        d.Arguments = "a.png,16" : Assert.Equal({16, 16, 0, 0}, {d.GetWidth(), d.GetHeight(), d.GetOffsetX(), d.GetOffsetY()})
        d.Arguments = "a.png,16,32" : Assert.Equal({16, 32, 0, 0}, {d.GetWidth(), d.GetHeight(), d.GetOffsetX(), d.GetOffsetY()})
        d.Arguments = "a.png,2,3,16" : Assert.Equal({16, 16, 2, 3}, {d.GetWidth(), d.GetHeight(), d.GetOffsetX(), d.GetOffsetY()})
        d.Arguments = "a.png,2,3,16,32" : Assert.Equal({16, 32, 2, 3}, {d.GetWidth(), d.GetHeight(), d.GetOffsetX(), d.GetOffsetY()})
        d.Kind = "text" : Assert.Equal(0, d.GetWidth())
    End Sub

    <Fact>
    Public Sub ColumnLayouts_AreFoundByNameWithTheirColumnsInOrder()
        Call New ColumnLayoutBuilder().BuildAllColumns()
        Dim l As ColumnLayouts.Layout = Game.qe.aat("地区リスト")
        Assert.Equal({"", "地区名", "開発", "区画", "必要アイテム", "ID"}, l.Columns.Select(Function(c) c.Title).ToArray())
        Assert.True(l.Columns(0).IsCheck)
        Assert.True(l.Columns(5).Hidden)
        Assert.False(Game.qe.aat("在庫リスト").Columns(0).IsCheck)
        Assert.Null(Game.qe.aat("ないリスト"))
    End Sub
End Class
