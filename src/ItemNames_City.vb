' Names of the town's kinds: building kinds, building categories and zoning rules.
Partial Public Class ItemNames

    ' The name of a building kind.
    Public Function BuildingName(ByVal kind As GameData.BuildingKind) As String
        ' Each listed kind maps to a fixed label. 職人組合 is also the name ProjectName gives the
        ' CraftGuild law, so that text alone does not tell the building from the law.
        Select Case kind
            Case GameData.BuildingKind.hq
                Return "行政府"
            Case GameData.BuildingKind.storehouse
                Return "倉庫"
            Case GameData.BuildingKind.workshop_guild
                Return "職人組合"
            Case GameData.BuildingKind.food_guild
                Return "食品組合"
            Case GameData.BuildingKind.fertile_land
                Return "肥沃な土地"
            Case GameData.BuildingKind.casino
                Return "カジノ"
            Case GameData.BuildingKind.prison
                Return "刑務所"
            Case GameData.BuildingKind.shop
                Return "商店"
            Case GameData.BuildingKind.restaurant
                Return "料理店"
            Case GameData.BuildingKind.bar
                Return "酒場"
            Case GameData.BuildingKind.landmark
                Return "名所"
            Case GameData.BuildingKind.arena
                Return "闘技場"
            Case GameData.BuildingKind.garden
                Return "庭園"
            Case GameData.BuildingKind.museum
                Return "博物館"
            Case GameData.BuildingKind.doctor
                Return "診療所"
            Case GameData.BuildingKind.trade_inn
                Return "交易所"
            Case GameData.BuildingKind.stable
                Return "厩舎"
            Case GameData.BuildingKind.house
                Return "一般住宅地"
            Case GameData.BuildingKind.noble_house
                Return "貴族邸宅"
            Case GameData.BuildingKind.guard_hq
                Return "警備本部"
            Case GameData.BuildingKind.guard_branch
                Return "駐在所"
            Case GameData.BuildingKind.guard_tower
                Return "見張り塔"
            Case GameData.BuildingKind.guard_gate
                Return "関所"
            Case GameData.BuildingKind.shakou_a
                Return "社交場A"
            Case GameData.BuildingKind.shakou_b
                Return "社交場B"
            Case GameData.BuildingKind.shakou_c
                Return "社交場C"
            Case GameData.BuildingKind.shakou_d
                Return "社交場D"
            Case GameData.BuildingKind.lodge
                Return "宿屋"
            Case GameData.BuildingKind.hotel
                Return "ホテル"
            Case GameData.BuildingKind.temple
                Return "神殿"
            Case GameData.BuildingKind.farm_bureau
                Return "農業局"
            Case GameData.BuildingKind.paper_work
                Return "書記局"
            Case GameData.BuildingKind.sign
                Return "看板"
        End Select
        ' A kind that matches no Case falls through to an empty string, so callers get "" rather
        ' than an exception.
        Return ""
    End Function

    ' The name of a building category.
    Public Function CategoryName(ByVal category As GameData.BuildingCategory) As String
        ' The categories have their own labels, separate from the kind labels above. For example,
        ' the hq kind is 行政府, while the hq category is 公共系.
        Select Case category
            Case GameData.BuildingCategory.hq
                Return "公共系"
            Case GameData.BuildingCategory.trade
                Return "商業系"
            Case GameData.BuildingCategory.industry
                Return "工業系"
            Case GameData.BuildingCategory.food_product
                Return "食品系"
            Case GameData.BuildingCategory.drinker
                Return "飲食系"
            Case GameData.BuildingCategory.tourism
                Return "観光系"
            Case GameData.BuildingCategory.noble
                Return "貴族系"
        End Select
        ' Any category not listed gives an empty string.
        Return ""
    End Function

    ' The name of a zoning rule (制限名).
    Public Function ZoningName(ByVal rule As GameData.ZoningRule) As String
        ' Each of the five listed rules has its own label.
        Select Case rule
            Case GameData.ZoningRule.unlimited
                Return "制限なし"
            Case GameData.ZoningRule.to_noble
                Return "貴族特区"
            Case GameData.ZoningRule.to_trade
                Return "商業特区"
            Case GameData.ZoningRule.to_industry
                Return "工業特区"
            Case GameData.ZoningRule.to_tourist
                Return "観光特区"
        End Select
        ' A rule that is not listed gives an empty string.
        Return ""
    End Function
    ' The first and the last zoning rule.
    Public Function FirstZoning() As Integer
        ' Together with LastZoning, this gives a range a caller can step through one integer at a
        ' time. ZoningName returns "" for any value in that range that is not one of the five
        ' listed rules.
        Return GameData.ZoningRule.unlimited
    End Function
    Public Function LastZoning() As Integer
        ' to_tourist closes the range, so a rule outside unlimited..to_tourist is missed by such a
        ' loop.
        Return GameData.ZoningRule.to_tourist
    End Function
End Class
