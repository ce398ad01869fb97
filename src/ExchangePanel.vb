' 交換: the kingdom exchange. The options on offer (交換リスト, GameState.GetAvailableOptions) are bought
' with kingdom points (王国ポイント) for one order (命令書): check a row, then 交換する. Too few points:
' refused. CityScreen opens the panel only while an order is left; a purchase closes it.
Public Class ExchangePanel
    Inherits ListPanelBase

    Private _kind As Integer
    Private _level As Integer

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "交換", "")
        LayoutName = "交換リスト"
        With btOK
            .Text = "交換する"
            .Visible = True
            .Enabled = False
        End With
        Notifier.AddLine(textList, "王国ポイントで交換します。命令書を一枚消費します", -10000, "", "", 20, 580, 600, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
    End Sub

    Public Overrides Sub Open()
        btOK.Enabled = False
        ShowEmpty()
        Notifier.AddLine(textList, "王国ポイント " & Game.Ledger.Knowledge, -10000, "", "", 20, 500, 300, 20, StringAlignment.Near, UiTheme.LabelFont, "")
        Using GetGraphics(True, 50)
        End Using
        ShowRows(Game.Ledger.GetAvailableOptions(), Game.Columns.GetLayout(LayoutName))
        Refresh()
    End Sub

    Private Sub OnRowClicked(ByVal index As Integer, ByVal column As Integer) Handles Me.CellClicked
        btOK.Enabled = Table(index)
        If Table(index) Then
            _kind = CInt(Table.CellText(index, "ID"))
            _level = CInt(Table.CellText(index, "SubID"))
        End If
    End Sub

    Private Sub OnCommit() Handles Me.OkClicked
        Dim message As String = ""
        Dim bought As Boolean = Purchase(CType(_kind, GameData.OptionKind), _level, message)
        ShowPopup(message, False, "はい", False)
        If bought Then Refresh_Menu()
    End Sub

    ' Buys option kind at level when the points reach its cost; message tells what happened.
    Public Function Purchase(ByVal kind As GameData.OptionKind, ByVal level As Integer, ByRef message As String) As Boolean
        Dim cost As Integer = Game.Ledger.GetCost(kind, level)
        If Game.Ledger.Knowledge < cost Then
            message = "王国ポイントが足りません(必要ポイント" & cost & ")"
            Return False
        End If
        Game.Ledger.TryPurchase(kind, level)
        message = Game.Ledger.GetDescription(kind, level) & "を交換しました"
        Return True
    End Function
End Class
