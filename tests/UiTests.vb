' The rules the program start and the town view rest on: image descriptors and column layouts.
Public Class UiTests

    ' Width, height and offsets of a descriptor of this kind and arguments.
    Private Shared Function Read(ByVal kind As String, ByVal arguments As String) As Integer()
        Dim d As New ImageDescriptor
        d.Kind = kind
        d.Arguments = arguments
        Return New Integer() {d.GetWidth(), d.GetHeight(), d.GetOffsetX(), d.GetOffsetY()}
    End Function

    <Fact>
    Public Sub ImageDescriptor_ReadsSizeAndOffsetsOfEachForm()
        Assert.Equal({16, 16, 0, 0}, Read("image", "a.png,16"))
        Assert.Equal({16, 32, 0, 0}, Read("image", "a.png,16,32"))
        Assert.Equal({16, 16, 2, 3}, Read("image", "a.png,2,3,16"))
        Assert.Equal({16, 32, 2, 3}, Read("image", "a.png,2,3,16,32"))
        Assert.Equal(0, Read("text", "a.png,2,3,16,32")(0))
    End Sub

    <Fact>
    Public Sub ColumnLayouts_AreFoundByNameWithTheirColumnsInOrder()
        Call New ColumnLayoutBuilder().BuildAllColumns()
        Dim l As ColumnLayouts.Layout = Game.Columns.GetLayout("地区リスト")
        Dim titles As New List(Of String)
        For Each c As ColumnLayouts.Column In l.Columns
            titles.Add(c.Title)
        Next
        Assert.Equal({"", "地区名", "開発", "区画", "必要アイテム", "ID"}, titles.ToArray())
        Assert.True(l.Columns(0).IsCheck)
        Assert.True(l.Columns(5).Hidden)
        Assert.False(Game.Columns.GetLayout("在庫リスト").Columns(0).IsCheck)
        Assert.Null(Game.Columns.GetLayout("ないリスト"))
    End Sub

    ' The town view: the pointer over a plot brings its action icons, but not while a panel the menu
    ' opened is up.
    <Fact>
    Public Sub TownHover_BringsNoIconsWhileAPanelIsOpen()
        NewGame()
        Dim form As New Form()
        form.ClientSize = New Size(1280, 720)
        Dim screen As New CityScreen(form)
        form.Show()
        screen.CenterView()
        screen.ReturnToCity()
        Dim f As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim t As Type = GetType(CityScreen)
        Dim hover As MethodInfo = t.GetMethod("Disp_MouseMove", f)
        Dim disp As Object = t.GetProperty("Disp", f).GetValue(screen)
        Dim icon As PictureBox = CType(t.GetField("menuAreaLock", f).GetValue(screen), PictureBox())(0)
        Dim plot3 As New MouseEventArgs(MouseButtons.None, 0, 560, 410, 0) ' the empty plot 3 of the river district

        hover.Invoke(screen, New Object() {disp, plot3})
        Assert.True(icon.Visible)
        hover.Invoke(screen, New Object() {disp, New MouseEventArgs(MouseButtons.None, 0, 5, 5, 0)})
        t.GetMethod("OpenMenu", f).Invoke(screen, New Object() {GameData.MenuCommand.Information})
        hover.Invoke(screen, New Object() {disp, plot3})
        Assert.False(icon.Visible)
        form.Close()
    End Sub
End Class
