' 建物建設: the buildings that can be built on an empty plot (建物建設リスト). Choosing one shows what is
' missing (refused) or asks to build it; ConstructBuilding pays and builds, then Changed redraws the town.
Public Class ConstructPanel
    Inherits ListPanelBase

    Private section As Integer
    Private block As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        LayoutName = "建物建設リスト"
        Notifier.AddLine(textList, "建物建設", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "fix")
        Notifier.AddLine(textList, "建てる建物を選んでください。建設には命令書を一枚消費します。右クリックで戻ります", -10000, "", "", 20, 660, 900, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
    End Sub

    Public Overloads Sub Open(ByVal section As Integer, ByVal block As Integer)
        Me.section = section
        Me.block = block
        ShowEmpty()
        Notifier.AddLine(textList, Game.CityMap.GetDistrictName(section) & "地区" & block & "番地", -10000, "", "", 200, 20, 300, 20, StringAlignment.Near, UiTheme.LabelFont, "")
        Using GetGraphics(True, 50)
        End Using
        ShowRows(Game.CityMap.BuildConstructionRows(section), Game.Columns.GetLayout(LayoutName))
        Refresh()
    End Sub

    Private Sub OnRowClicked(ByVal row As Integer, ByVal column As Integer) Handles Me.RowClicked
        Dim id As Integer = CInt(Table.CellText(row, "ID"))
        Dim lines As Collection = Missing(id)
        If lines.Count > 0 Then
            ShowPopup(lines, False, "はい")
            Exit Sub
        End If
        Dim b As Building = Game.Catalog.GetBuilding(id)
        If ShowPopup(Game.CityMap.GetBuildingName(id) & "を建設しますか?" & vbCrLf & "資源" & b.hyx & "と命令書を一枚消費します" & vbCrLf & "建設には" & b.hzf & "ターンかかります", True, "はい", False) <> DialogResult.OK Then Exit Sub
        Game.CityMap.ConstructBuilding(section, block, id)
        Game.Sound.Play("建設")
        Refresh_Menu()
    End Sub

    ' The lines telling what building id still needs (none when it can be built).
    Public Function Missing(ByVal id As Integer) As Collection
        Dim list As New Collection
        If Not Game.CityMap.CheckBuildRequirements(id, list) Then
            Dim head As New Collection
            Notifier.AddLine(head, Game.CityMap.GetBuildingName(id) & "の建設に必要なものが足りません", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
            For Each l As Notifier.Line In list
                head.Add(l)
            Next
            Return head
        End If
        Return list
    End Function
End Class
