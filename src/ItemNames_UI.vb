' The names the town screen shows for its menu commands, plot actions, zonings and shop modes.
Partial Public Class ItemNames
    ''' <summary>
    ''' Setting is the last name in CommandName's array.
    ''' </summary>
    Public Function LastCommand() As Integer
        Return GameData.MenuCommand.Setting
    End Function
    Public Function CommandName(ByVal command As GameData.MenuCommand) As String
        ' The command indexes a 13-name array, so a value outside 0 to 12 throws an exception,
        ' unlike the Select Case lookups, which return "".
        Return {"エリア", "地区", "工房", "工場", "馬車馬", "交渉", "条例", "交換", "情報", "ターン終了", "セーブ", "ロード", "設定"}(command)
    End Function
    Public Function ActionName(ByVal action As Integer) As String
        ' Action 0 gives an empty string. Values 1 to 5 name the plot actions, and anything else
        ' throws an exception.
        Return {"", "建設", "解体", "陳列", "修理", "改修"}(action)
    End Function
    Public Function GetModeName(ByVal mode As GameData.ShopMode) As String
        Select Case mode
            Case GameData.ShopMode.店の状態_仕入
                Return "商店の陳列"
            Case GameData.ShopMode.店の状態_原料
                Return "食堂の献立"
            Case GameData.ShopMode.店の状態_売却
                Return "酒場の品書き"
        End Select
        ' Any mode that is not listed gives an empty string.
        Return ""
    End Function
End Class
