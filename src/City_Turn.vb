' City's part of the end of a turn (ResultPanel): every build or renovation (hrq) and every plot
' development (hrr) under way comes one turn nearer to done; finished buildings gain experience and
' suffer crime; the inns lodge the turn's visitors.
Partial Public Class City
    Public Sub AdvanceConstruction()
        For Each f As Facility In facilityList
            If f.hrq > 0 Then f.hrq -= 1
            If f.hrr > 0 Then f.hrr -= 1
        Next
    End Sub

    ' Each finished building whose type has experience gains its plot's growth rate (GetSupply), and
    ' crime, at the plot's crime rate (hrs in tenths: 1 is one turn in ten), damages it by one (hro).
    Public Sub ApplyGrowthAndCrime(ByRef eve As Collection)
        Dim grown As Integer = 0
        Dim n As Integer = 0
        For Each f As Facility In facilityList
            If f.hrl > 0 AndAlso f.hrq = 0 Then
                Dim kind As GameData.BuildingKind = Game.Catalog.GetBuilding(f.hrl).hzg
                If Game.Catalog.GetBuildingType(kind).hzt Then
                    f.hrm += GetSupply(f.hrj, f.hrk)
                    grown += 1
                End If
                If Dice.Roll(1, 10) <= f.hrs Then
                    f.hro += 1
                    n += 1
                    Game.AddReport(eve, "crime" & n, f.hro, GetDistrictName(f.hrj) & "地区" & f.hrk & "番地の" & Game.ItemNames.BuildingName(kind) & "が犯罪で損傷しました(損傷" & f.hro & ")", False, 0, "ff0000")
                End If
            End If
        Next
        Game.AddReport(eve, "growth", grown, grown & "軒の建物が経験値を得ました", False, 0, "ffffff")
        Game.AddReport(eve, "crime", n, "犯罪で" & n & "軒の建物が損傷しました", True, 0, "ff0000")
    End Sub

    ' The inns lodge the turn's visitors (Encounter parties of Level visitors), each inn up to its
    ' rooms (GetTourismValue) while any are left, each guest paying its fee (GetEntertainmentValue):
    ' the inn's guests (hrt) and sales (hru). Every visitor's city records them as its tourists.
    Public Sub LodgeVisitors(ByVal visitors As Collection, ByRef eve As Collection)
        Dim left As Integer = 0
        For Each v As Encounter In visitors
            left += v.Level
            Game.Ledger.SetCityCount(v.CityId, v.Level)
        Next
        Dim n As Integer = 0
        For Each kind As GameData.BuildingKind In New GameData.BuildingKind() {GameData.BuildingKind.lodge, GameData.BuildingKind.hotel}
            For Each f As Facility In GetFacilitiesOfKind(kind)
                Dim lv As Integer = f.hrn
                If f.hrq > 0 Then lv -= 1
                f.hrt = Math.Min(left, GetTourismValue(kind, lv))
                f.hru = f.hrt * GetEntertainmentValue(kind, lv)
                left -= f.hrt
                Game.Ledger.AddMoney(f.hru)
                If f.hrt > 0 Then
                    n += 1
                    Game.AddReport(eve, "inn" & n, f.hru, GetDistrictName(f.hrj) & "地区" & f.hrk & "番地の" & Game.ItemNames.BuildingName(kind) & "に" & f.hrt & "人が泊まりました(売上" & f.hru & "エニス)", False, 0, "ffffff")
                End If
            Next
        Next
        Game.AddReport(eve, "inn", n, n & "軒の宿に客が泊まりました", True, 0, "ffff00")
    End Sub
End Class
