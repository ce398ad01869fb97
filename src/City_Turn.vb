' City's part of the end of a turn (ResultPanel): every build or renovation (BuildTurnsLeft) and every plot
' development (DevelopmentTurnsLeft) under way comes one turn nearer to done; finished buildings gain experience and
' suffer crime; the inns lodge the turn's visitors.
Partial Public Class City
    Public Sub AdvanceConstruction()
        For Each f As Facility In facilityList
            If f.BuildTurnsLeft > 0 Then f.BuildTurnsLeft -= 1
            If f.DevelopmentTurnsLeft > 0 Then f.DevelopmentTurnsLeft -= 1
        Next
    End Sub

    ' Each finished building whose type has experience gains its plot's growth rate (GetSupply), and
    ' crime, at the plot's crime rate (CrimeRate in tenths: 1 is one turn in ten), damages it by one (Damage).
    Public Sub ApplyGrowthAndCrime(ByRef messages As Collection)
        Dim grown As Integer = 0
        Dim n As Integer = 0
        For Each f As Facility In facilityList
            If f.BuildingId > 0 AndAlso f.BuildTurnsLeft = 0 Then
                Dim kind As GameData.BuildingKind = Game.Catalog.GetBuilding(f.BuildingId).hzg
                If Game.Catalog.GetBuildingType(kind).hzt Then
                    f.Experience += GetSupply(f.Section, f.Plot)
                    grown += 1
                End If
                If Dice.Roll(1, 10) <= f.CrimeRate Then
                    f.Damage += 1
                    n += 1
                    Game.AddReport(messages, "crime" & n, f.Damage, GetDistrictName(f.Section) & "地区" & f.Plot & "番地の" & Game.ItemNames.BuildingName(kind) & "が犯罪で損傷しました(損傷" & f.Damage & ")", False, 0, "ff0000")
                End If
            End If
        Next
        Game.AddReport(messages, "growth", grown, grown & "軒の建物が経験値を得ました", False, 0, "ffffff")
        Game.AddReport(messages, "crime", n, "犯罪で" & n & "軒の建物が損傷しました", True, 0, "ff0000")
    End Sub

    ' The inns lodge the turn's visitors (Encounter parties of Level visitors), each inn up to its
    ' rooms (GetTourismValue) while any are left, each guest paying its fee (GetEntertainmentValue):
    ' the inn's guests (Guests) and sales (Sales). Every visitor's city records them as its tourists.
    Public Sub LodgeVisitors(ByVal visitors As Collection, ByRef messages As Collection)
        Dim left As Integer = 0
        For Each v As Encounter In visitors
            left += v.Level
            Game.Ledger.SetCityCount(v.CityId, v.Level)
        Next
        Dim n As Integer = 0
        For Each kind As GameData.BuildingKind In New GameData.BuildingKind() {GameData.BuildingKind.lodge, GameData.BuildingKind.hotel}
            For Each f As Facility In GetFacilitiesOfKind(kind)
                Dim lv As Integer = f.Level
                If f.BuildTurnsLeft > 0 Then lv -= 1
                f.Guests = Math.Min(left, GetTourismValue(kind, lv))
                f.Sales = f.Guests * GetEntertainmentValue(kind, lv)
                left -= f.Guests
                Game.Ledger.AddMoney(f.Sales)
                If f.Guests > 0 Then
                    n += 1
                    Game.AddReport(messages, "inn" & n, f.Sales, GetDistrictName(f.Section) & "地区" & f.Plot & "番地の" & Game.ItemNames.BuildingName(kind) & "に" & f.Guests & "人が泊まりました(売上" & f.Sales & "エニス)", False, 0, "ffffff")
                End If
            Next
        Next
        Game.AddReport(messages, "inn", n, n & "軒の宿に客が泊まりました", True, 0, "ffff00")
    End Sub
End Class
