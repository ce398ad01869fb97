' The goods picker for one shelf slot of a shop (商店リスト), restaurant (食堂リスト) or bar (酒場リスト):
' every good not on another slot of the shelf, with its cost (red where it is over the budget left).
' Choosing a good within the budget raises ApplyChange(item, amount) and closes the list; one over the
' budget is refused. A shop stocks a good by the lot (Lot units, costing Food each); the others by one.
Public Class ShopListView
    Inherits ListPanelBase

    Public Event ApplyChange(ByVal itemId As Integer, ByVal value As Integer)

    Public Const Lot As Integer = 5

    Private mode As GameData.ShopMode
    Private budget As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
        Notifier.AddLine(textList, "棚に並べる商品を選んでください。右クリックで戻ります", -10000, "", "", 20, 660, 900, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
    End Sub

    Public Sub Start(ByVal mode As GameData.ShopMode, ByVal budget As Integer, ByVal current As Collection, ByVal x As Integer, ByVal y As Integer, ByVal slotNo As Integer)
        Me.mode = mode
        Me.budget = budget
        Select Case mode
            Case GameData.ShopMode.店の状態_売却
                LayoutName = "酒場リスト"
            Case GameData.ShopMode.店の状態_原料
                LayoutName = "食堂リスト"
            Case Else
                LayoutName = "商店リスト"
        End Select
        ShowEmpty()
        Notifier.AddLine(textList, Game.ItemNames.GetModeName(mode) & " " & slotNo & "番", -10000, "", "", 20, 20, 400, 20, StringAlignment.Near, UiTheme.TitleFont, "")
        Notifier.AddLine(textList, "残りコスト " & budget, -10000, "", "", 20, 500, 300, 20, StringAlignment.Near, UiTheme.LabelFont, "")
        Using GetGraphics(True, 50)
        End Using

        Dim rows As New ArrayList
        For Each it As ItemInfo In Game.Catalog.Items
            Dim onShelf As Boolean = False
            For Each e As ShopEntry In current
                If e.Number = it.ID AndAlso e.ShopNumber <> slotNo Then onShelf = True
            Next
            If onShelf Then Continue For
            Dim type As GameData.CustomerType = CType(it.CharaType, GameData.CustomerType)
            Dim row As New ListItem(12, False)
            row.Cell = "0"
            row.Cell = it.Name
            Select Case mode
                Case GameData.ShopMode.店の状態_売却
                    If Cost(it) > budget Then row.CellColor = "ff0000"
                    row.Cell = CStr(Cost(it))
                    row.Cell = CStr(Game.TradeRoutes.GetPurchasePrice(it.ID, True))
                    row.Cell = Game.ItemNames.TypeName(type)
                    row.Cell = CStr(Game.TradeRoutes.GetSellPrice(it.Value, type))
                    row.Cell = CStr(Game.TradeRoutes.GetCustomerCount(type))
                Case GameData.ShopMode.店の状態_原料
                    If Cost(it) > budget Then row.CellColor = "ff0000"
                    row.Cell = CStr(Cost(it))
                    row.Cell = CStr(it.Value)
                    row.Cell = Game.ItemNames.TypeName(type)
                    row.Cell = CStr(it.CharaNumber)
                    row.Cell = CStr(Game.TradeRoutes.GetItemReqValue(it.ID))
                    row.Cell = CStr(Game.TradeRoutes.GetSoldCount(it.ID))
                Case Else
                    row.Cell = it.Label
                    If Cost(it) > budget Then row.CellColor = "ff0000"
                    row.Cell = CStr(Cost(it))
                    row.Cell = CStr(it.Value)
                    row.Cell = CStr(Game.TradeRoutes.GetPurchasePrice(it.ID, True))
                    row.Cell = CStr(it.Value - Game.TradeRoutes.GetPurchasePrice(it.ID, True))
                    row.Cell = Game.ItemNames.TypeName(type)
                    row.Cell = "-"
                    row.Cell = CStr(Game.TradeRoutes.GetPopularity(it.ID))
                    row.Cell = CStr(Game.TradeRoutes.GetSoldCount(it.ID))
            End Select
            row.Cell = CStr(it.ID)
            rows.Add(row)
        Next
        ShowRows(rows, Game.Columns.GetLayout(LayoutName))
        Refresh()
    End Sub

    ' The cost of a good on the shelf, as ShopPanel counts it.
    Private Function Cost(ByVal it As ItemInfo) As Integer
        Select Case mode
            Case GameData.ShopMode.店の状態_売却
                Return 1
            Case GameData.ShopMode.店の状態_原料
                Return it.ReqFood
        End Select
        Return it.Food * Lot
    End Function

    ' Puts item on the slot (ApplyChange) and closes the list; refused ("最大コストを超えています") when
    ' its cost is over the budget. "" when done.
    Public Function Choose(ByVal item As Integer) As String
        If Cost(Game.Catalog.GetItem(item)) > budget Then Return "最大コストを超えています"
        ClosePanel()
        Dim n As Integer = 1
        If mode = GameData.ShopMode.店の状態_仕入 Then n = Lot
        RaiseEvent ApplyChange(item, n)
        Return ""
    End Function

    Private Sub OnRowClicked(ByVal row As Integer, ByVal column As Integer) Handles Me.RowClicked
        Dim refusal As String = Choose(CInt(Table.CellText(row, "ID")))
        If refusal <> "" Then ShowPopup(refusal, False, "はい", False)
    End Sub
End Class
