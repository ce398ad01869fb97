' The names the town screen shows for its menu commands, plot actions, zonings, shop modes and customer types.
Partial Public Class ItemNames
    Public Function LastCommand() As Integer
        Return GameData.MenuCommand.Setting
    End Function
    Public Function CommandName(ByVal cmd As GameData.MenuCommand) As String
        Return {"エリア", "地区", "工房", "工場", "馬車馬", "交渉", "条例", "交換", "情報", "ターン終了", "セーブ", "ロード", "設定"}(cmd)
    End Function
    Public Function ActionName(ByVal action As Integer) As String
        Return {"", "建設", "解体", "陳列", "修理", "改修"}(action)
    End Function
    Public Function TerrainName(ByVal zoning As Integer) As String
        Return bdn(zoning)
    End Function
End Class
