' Names and ranges for GameState: kingdom-exchange options, statistics, city ranks and customer
' types, laws (条例) and resident classes.
Partial Public Class ItemNames
    Public Function OptionName(ByVal kind As GameData.OptionKind) As String
        ' Operation1 to Operation4 are shifted by one rank: Operation1 is 二級 and Operation4 is 五級.
        ' These are the same labels that RankName gives Rank2 to Rank5.
        Select Case kind
            Case GameData.OptionKind.License
                Return "地区開発"
            Case GameData.OptionKind.FoodAid
                Return "食料"
            Case GameData.OptionKind.MaterialAid
                Return "資源"
            Case GameData.OptionKind.MoneyAid
                Return "お金"
            Case GameData.OptionKind.Advisor
                Return "馬車馬顧問"
            Case GameData.OptionKind.Operation1
                Return "二級馬車馬"
            Case GameData.OptionKind.Operation2
                Return "三級馬車馬"
            Case GameData.OptionKind.Operation3
                Return "四級馬車馬"
            Case GameData.OptionKind.Operation4
                Return "五級馬車馬"
            Case GameData.OptionKind.DecreeCard
                Return "命令書"
            Case GameData.OptionKind.OrdinanceSlot
                Return "条例"
            Case GameData.OptionKind.UnitSlot
                Return "ユニット"
        End Select
        ' Any option that is not listed gives an empty string.
        Return ""
    End Function

    ' Last GameData.StatType.
    Public Function MaxStat() As Integer
        ' Fame is both the last stat and the upper bound for loops over GameData.StatType.
        Return GameData.StatType.Fame
    End Function
    Public Function StatName(ByVal stat As GameData.StatType) As String
        ' The Food and Materials labels are the same as those of the FoodAid and MaterialAid
        ' options.
        Select Case stat
            Case GameData.StatType.Money
                Return "お金"
            Case GameData.StatType.Food
                Return "食料"
            Case GameData.StatType.Materials
                Return "資源"
            Case GameData.StatType.Population
                Return "人口"
            Case GameData.StatType.Fame
                Return "知名度"
        End Select
        ' Any stat that is not listed gives an empty string.
        Return ""
    End Function

    ' Customer type of a city (客層).
    Public Function TypeName(ByVal kind As GameData.CustomerType) As String
        ' Each of the three customer types maps to its own label.
        Select Case kind
            Case GameData.CustomerType.Wealthy
                Return "富裕層"
            Case GameData.CustomerType.Middle
                Return "中流層"
            Case GameData.CustomerType.Poor
                Return "庶民"
        End Select
        ' Any type that is not listed gives an empty string.
        Return ""
    End Function
    ' Horse-rank limit of a city (馬車馬制限).
    Public Function RankName(ByVal rank As GameData.CityRank) As String
        ' None is shown as なし. The other ranks use the same words as the Operation options.
        Select Case rank
            Case GameData.CityRank.None
                Return "なし"
            Case GameData.CityRank.Rank2
                Return "二級"
            Case GameData.CityRank.Rank3
                Return "三級"
            Case GameData.CityRank.Rank4
                Return "四級"
            Case GameData.CityRank.Rank5
                Return "五級"
        End Select
        ' Any rank that is not listed gives an empty string.
        Return ""
    End Function

    ' Law name.
    Public Function ProjectName(ByVal kind As GameData.ItemKind) As String
        ' LawPanel passes its Integer slot values here only when they are above 0, because 0 is an
        ' empty slot and is drawn as 未制定. None therefore gives なし only when another caller passes
        ' it.
        Select Case kind
            Case GameData.ItemKind.None
                Return "なし"
            Case GameData.ItemKind.Healthcare
                Return "無料診断"
            Case GameData.ItemKind.Patrol
                Return "夜間巡回"
            Case GameData.ItemKind.TourismBoard
                Return "観光振興"
            Case GameData.ItemKind.TradeTax
                Return "交易税"
            Case GameData.ItemKind.Guards
                Return "衛兵増員"
            Case GameData.ItemKind.CraftGuild
                Return "職人組合"
            Case GameData.ItemKind.NobleSupport
                Return "貴族優遇"
            Case GameData.ItemKind.Reclamation
                Return "開墾"
            Case GameData.ItemKind.CasinoBan
                Return "ギャンブル禁止"
            Case GameData.ItemKind.CommerceSupport
                Return "商業振興"
            Case GameData.ItemKind.IndustrySupport
                Return "工業振興"
            Case GameData.ItemKind.FarmSupport
                Return "農業振興"
            Case GameData.ItemKind.Foraging
                Return "採集奨励"
            Case GameData.ItemKind.Drill
                Return "軍事教練"
            Case GameData.ItemKind.MonsterHunt
                Return "魔物討伐"
            Case GameData.ItemKind.Festival
                Return "祭典"
            Case GameData.ItemKind.Carrier
                Return "運搬人派遣"
            Case GameData.ItemKind.PestControl
                Return "害虫駆除"
            Case GameData.ItemKind.MineSafety
                Return "鉱山保安"
            Case GameData.ItemKind.Walls
                Return "城壁警備"
        End Select
        ' Any law that is not listed gives an empty string.
        Return ""
    End Function
    ' Last law (GameData.ItemKind).
    Public Function MaxProject() As Integer
        ' Walls is the last law, so MaxProject is the upper bound when stepping through
        ' GameData.ItemKind.
        Return GameData.ItemKind.Walls
    End Function

    ' First and last resident class (GameData.CitySide).
    Public Function FirstSide() As Integer
        ' Noble to Farmer is the range a caller can step through for the resident classes.
        Return GameData.CitySide.Noble
    End Function
    Public Function LastSide() As Integer
        Return GameData.CitySide.Farmer
    End Function
End Class
