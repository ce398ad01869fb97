' Names and ranges of the party's kinds: monster kinds, treasure kinds and unit stats.
Partial Public Class ItemNames
    ' Monster kind (UnitInfo.hqr).
    Public Function MonsterKindName(ByVal kind As Integer) As String
        Select Case kind
            Case 1
                Return "獣"
            Case 2
                Return "魔物"
            Case 3
                Return "不死"
        End Select
        Return ""
    End Function

    ' Treasure set bonus kind.
    Public Function TreasureKindName(ByVal kind As GameData.TreasureKind) As String
        Select Case kind
            Case GameData.TreasureKind.Power
                Return "戦闘"
            Case GameData.TreasureKind.Guard
                Return "防御"
            Case GameData.TreasureKind.Exploration
                Return "探索"
            Case GameData.TreasureKind.Resources
                Return "命令書"
        End Select
        Return ""
    End Function

    ' Unit stat, as the formation lists head it.
    Public Function UnitStatName(ByVal kind As GameData.UnitStatKind) As String
        Select Case kind
            Case GameData.UnitStatKind.Hp
                Return "行動"
            Case GameData.UnitStatKind.Stamina
                Return "食料"
            Case GameData.UnitStatKind.Attack
                Return "戦闘"
            Case GameData.UnitStatKind.Exploration
                Return "探索"
            Case GameData.UnitStatKind.Agility
                Return "隠密"
            Case GameData.UnitStatKind.Special
                Return "コスト"
        End Select
        Return ""
    End Function

    ' First and last UnitStatKind.
    Public ReadOnly Property FirstUnitStat As Integer
        Get
            Return GameData.UnitStatKind.Hp
        End Get
    End Property
    Public ReadOnly Property LastUnitStat As Integer
        Get
            Return GameData.UnitStatKind.Special
        End Get
    End Property

    ' Last index of a member's combat values (GameData.SkillTier).
    Public Function LastSkillTier() As Integer
        Return GameData.SkillTier.Accuracy
    End Function
End Class
