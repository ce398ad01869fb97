''' <summary>
''' Hosts the town map on a form. It paints a 2120×1260 background bitmap of up to forty
''' diamond-shaped map slots, with walls, towers, plot outlines and building sprites, and scrolls a
''' window of it when the mouse is dragged. On hover it tests the cursor against nine section
''' diamonds and then against a per-district colour mask to pick a plot, which gets an info overlay
''' and up to three action buttons. Menu buttons and keys open child panels, and Disp_object_enabled
''' blocks map input while they are up. Most panel handlers end in ReturnToCity to clear the
''' selection and re-enable input, while Disp_Mode routes keys and ticks between the town, area and
''' scene views.
''' </summary>
Public Class CityScreen

    Private Const SECTION_HEIGHT As Integer = 640
    Private Const SECTIoN_WIDTH As Integer = 320

    Private Const DIALOG_HEIGHT As Integer = 200
    Private Const MENU_MARGIN_X As Integer = 100
    Private Const MENU_MARGIN_Y As Integer = 100
    Private Const DIALOG_WIDTH As Integer = 240
    Private Const INFO_HEIGHT As Integer = 200

    Private Const SECTION_SIZE As Integer = 2

    'Display関係
    Public Event DialogOpening As ActionHandler
    ''' <summary>
    ''' Dialog events raised by this class are also relayed from the area, save/load and scene
    ''' panels, so a listener sees one opening/closing pair for every message panel.
    ''' </summary>
    Public Event DialogClosing As CloseHandler
    Public Event TextSubmitted As TextHandler
    Public Event Cancelled As CancelHandler
    Public Event Reset As ResetHandler
    Public Event Refreshed As RefreshHandler
    Public Event DialogRequested As DialogHandler

    ''' <summary>
    ''' Main drawing surface. Its Image is a bitmap the size of the form's client area, and every
    ''' panel and button in this class is hosted on it.
    ''' </summary>
    Private WithEvents Disp As PictureBox

    ''' <summary>
    ''' Area view panel. Its Closed event brings the screen back to town mode through DispStart.
    ''' </summary>
    Private WithEvents fArea As AreaPanel
    Private WithEvents fDistrict As DistrictPanel
    Private WithEvents fMating As MatingPanel

    'Farm
    Private WithEvents fExchange As ExchangePanel
    Private WithEvents fConstruct As ConstructPanel

    'Factory
    Private WithEvents fOrderFactory As FactoryOrderPanel
    Private WithEvents fOrderWorkshop As WorkshopOrderPanel

    Private WithEvents fRegulation As LawPanel

    'town関連
    Private WithEvents fHorse As HorseCommandPanel
    ''' <summary>
    ''' Save/load panel, also opened in title mode by ShowTitle.
    ''' </summary>
    Private WithEvents fSaveLoad As SaveLoadPanel
    Private WithEvents fResult As ResultPanel
    Private WithEvents fShop As ShopPanel
    Private WithEvents fSetting As SettingPanel
    Private WithEvents fNegotiate As NegotiatePanel
    Private WithEvents fInfomation As InformationPanel

    ''' <summary>
    ''' Scene player, driven while Disp_Mode is Scene.
    ''' </summary>
    Private WithEvents fScene As ScenePanel
    Private WithEvents fScore As ScorePanel

    '街作成に使う
    Private DISP_BGM_BITMAP As Bitmap

    ''' <summary>
    ''' Map-space centres of the nine selectable section diamonds, indexed 1 to 9, with index 0 left
    ''' at its default. They match slot centres from _section_Pos; for example, entry 5 at (1060,
    ''' 680) is slot 20.
    ''' </summary>
    Private SectionPosition(9) As Point

    '作成を行う番地
    Private iSelectedSectionNumber As Integer = 0
    ''' <summary>
    ''' Plot number under the cursor within iSelectedSectionNumber, read from the red channel of the
    ''' district mask. A value of 0 means no plot, which makes Disp_BlockCreate hide the info
    ''' overlay.
    ''' </summary>
    Private iSelectedBlockNum As Integer = 0

    '縦　横　ディスプレイ上にあるdispは何処かを示す
    Private iDisplayPosX As Integer = 0 'ここに入るのは基本的に０～　
    ''' <summary>
    ''' Together with iDisplayPosX, this is the top-left corner, in background-bitmap pixels, of the
    ''' window copied to the screen. Adding it to a mouse position gives map coordinates.
    ''' </summary>
    Private iDisplayPosY As Integer = 0

    ''' <summary>
    ''' True while the left button is held for a drag. It suppresses both overlays and makes
    ''' MouseMove scroll instead of picking a plot.
    ''' </summary>
    Private bMove As Boolean = False
    Private sMouseDownPoint As Point = New Point(0, 0)

    Private fTown_MouseDownDispBgmCursol As Point = New Point(0, 0)
    Private fCity_MouseDownDispBgmCursol As Point = New Point(0, 0)

    ''' <summary>
    ''' Current view. Town enables drawing, scrolling and hover; Area and Scene forward keys to
    ''' their panels, and Tick only acts in Scene.
    ''' </summary>
    Private Disp_Mode As GameData.ScreenMode

    'ディスプレイ下部メニュー
    Private menuADV(Game.ItemNames.LastCommand()) As PictureBox
    'ディスプレイ上部地区メニュー
    Private menuAreaLock(2) As PictureBox

    ''' <summary>
    ''' Action code shown on each of the three plot buttons, parallel to menuAreaLock. DispZoneStart
    ''' resets them to 0.
    ''' </summary>
    Private areaLockNo(2) As Integer

    'ウィンドウ作成関連＝＝＝＝＝＝＝＝
    'ダイアログ終了時の出力定数
    Private DlgValueResult As DialogResult = DialogResult.None
    ''' <summary>
    ''' Reset by every ShowMessage call and set, together with DlgValueResult, by FinishDialog.
    ''' </summary>
    Private DlgValueTag As String = ""
    '---------------------------------

    ' Display関係＝＝＝＝＝＝＝＝＝＝＝
    '＝描画エリア＝
    Private dlgFrame As PictureBox
    ''' <summary>
    ''' Set while ShowMessage has a message panel open, and cleared by FinishDialog or the panel's
    ''' Closed event.
    ''' </summary>
    Private dlgBool As Boolean = False
    ''' <summary>
    ''' Message panel created anew by each ShowMessage call and set back to Nothing afterwards.
    ''' </summary>
    Private WithEvents fDialog As DialogPanel

    ''' <summary>
    ''' While True, DisplayMouseUnion builds no plot action buttons. The Save and Load menus set it,
    ''' and ReturnToCity clears it.
    ''' </summary>
    Private SceneEscape As Boolean = False

    ''' <summary>
    ''' Gates keyboard commands and hover picking on the town map. It is cleared when a menu or plot
    ''' action starts, and set again by ReturnToCity or when the action is refused.
    ''' </summary>
    Private Disp_object_enabled As Boolean

    ''' <summary>
    ''' Maps a slot index to its diamond centre on the background bitmap. Index Mod 9 is the column
    ''' and index \ 9 the row. Columns 0-4 are diamonds 640 px apart, and columns 5-8 sit halfway
    ''' between them and 160 px lower. The centre is (1060, 680): slot 20 (row 2, column 2) lands
    ''' there, and slot 23 (column 5) lands at (100, 840).
    ''' </summary>
    Private Sub _section_Pos(ByVal sectionNo As Integer, ByRef position_x As Integer, ByRef position_y As Integer)
        Dim column As Integer = sectionNo Mod 9
        Dim base_dispBgm_center_x As Integer = DISP_BGM_BITMAP.Width \ 2                        '地図の中央X座標
        Dim base_dispBgm_center_y As Integer = DISP_BGM_BITMAP.Height \ 2 + 50                  '地図の中央Y座標

        Dim row As Integer

        row = sectionNo \ 9 '整数除算で下は消える

        If column < 5 Then
            position_y = base_dispBgm_center_y + (row - 2) * 320
            position_x = base_dispBgm_center_x + (column - 2) * 640
        Else
            position_y = base_dispBgm_center_y + (row - 2) * 320 + 160
            position_x = base_dispBgm_center_x + (column - 5 - 1) * 640 - 320
        End If
    End Sub

    ''' <summary>
    ''' 出力座標、ひし形それぞれの点を返す、基本的引数は出力座標と同じ
    ''' </summary>
    Private Function SectionPosToLinePointf(ByVal centerX As Integer, ByVal centerY As Integer) As PointF()
        ' Vertices of a 640×320 diamond centred on the point, in top, left, bottom, right order,
        ' as floating-point coordinates.
        Return New PointF() {New PointF(centerX, centerY - 160), _
                             New PointF(centerX - 320, centerY), _
                             New PointF(centerX, centerY + 160), _
                             New PointF(centerX + 320, centerY)}
    End Function

    ''' <summary>
    ''' 出力座標、ひし形それぞれの点を返す、基本的引数は出力座標と同じ
    ''' </summary>
    Private Function SectionPosToLinePoint(ByVal centerX As Integer, ByVal centerY As Integer) As Point()
        ' Same top, left, bottom, right order. Disp_BgmSectionCreate anchors towers and walls on
        ' element 0, the top vertex, and Disp_MouseMove passes all four points to
        ' Geometry.Contains.
        Return New Point() {New Point(centerX, centerY - 160), _
                            New Point(centerX - 320, centerY), _
                            New Point(centerX, centerY + 160), _
                            New Point(centerX + 320, centerY)}
    End Function

    ''' <summary>
    ''' Rebuilds the whole background bitmap from the city map state. It must run again after
    ''' anything changes the layout (demolish, develop, construct, district change), before
    ''' Disp_Bgm_Draw copies from it.
    ''' </summary>
    Private Sub Disp_BgmSectionCreate()
        Using g As Graphics = Graphics.FromImage(DISP_BGM_BITMAP)
            ' Starting from the base image wipes earlier drawings. Slots are then painted in index
            ' order, so lower diamonds, which have higher indexes, overlap the ones above them.
            g.DrawImage(Game.Images.GetImage("メイン"), 0, 0, New Rectangle(0, 0, DISP_BGM_BITMAP.Width, DISP_BGM_BITMAP.Height), GraphicsUnit.Pixel)

            Dim posX As Integer = 0
            Dim posY As Integer = 0

            '空地のHex 描画
            For i = 0 To 39
                Call _section_Pos(i, posX, posY)
                Dim hex_point As Point() = Me.SectionPosToLinePoint(posX, posY)

                ' A tower goes on the top vertex of an inactive slot whose slot nine back is
                ' active. That slot is directly above, 320 px up, and its bottom vertex is this
                ' slot's top vertex.
                If Game.CityMap.IsCardActive(i) = False AndAlso i > 9 AndAlso Game.CityMap.IsCardActive(i - 9) Then
                    g.DrawImage(Game.Images.GetImage("塔"), hex_point(0).X - 20, hex_point(0).Y - 68, New Rectangle(0, 0, 40, 80), GraphicsUnit.Pixel)
                End If

                ' Skips slots 0-4 and the outer columns 0 and 4. In those columns one of i - 5 and
                ' i - 4 would wrap to a diamond that is not a neighbour.
                If i >= 5 AndAlso i Mod 9 <> 0 AndAlso i Mod 9 <> 4 Then


                    Dim col As Boolean = False
                    Dim row As Boolean = False

                    ' i - 5 is the up-left neighbour and i - 4 the up-right one; for slot 20 at
                    ' (1060, 680) they are slot 15 at (740, 520) and slot 16 at (1380, 520). An
                    ' active slot walls both upper edges, and an inactive one walls only the edges
                    ' it shares with an active neighbour.
                    If Game.CityMap.IsCardActive(i) Then
                        col = True
                        row = True
                    Else
                        If Game.CityMap.IsCardActive(i - 5) Then
                            col = True
                        End If

                        If Game.CityMap.IsCardActive(i - 4) Then
                            row = True
                        End If
                    End If


                    If col OrElse row Then
                        g.DrawImage(Game.Images.GetImage("塔"), hex_point(0).X - 20, hex_point(0).Y - 68, New Rectangle(0, 0, 40, 80), GraphicsUnit.Pixel)
                    End If
                    ' The left wall image starts 320 px left of the top vertex, so it lies along
                    ' the upper-left edge. The right wall image starts at the top vertex.
                    If col Then
                        g.DrawImage(Game.Images.GetImage("壁b"), hex_point(0).X - 320, hex_point(0).Y - 30, New Rectangle(0, 0, 320, 195), GraphicsUnit.Pixel)
                    End If

                    If row Then
                        g.DrawImage(Game.Images.GetImage("壁a"), hex_point(0).X - 0, hex_point(0).Y - 30, New Rectangle(0, 0, 320, 195), GraphicsUnit.Pixel)
                    End If
                End If

                ' Inactive slots show the image for their project level, drawn 20 px beyond the
                ' 640×320 diamond on each side. Active slots show the district tile.
                If Game.CityMap.IsCardActive(i) = False Then
                    'ブロック壁を表示させる
                    g.DrawImage(Game.Images.GetImage("mp" & Game.CityMap.GetProjectLevel(i)), posX - 320 - 20, posY - 160 - 20, New Rectangle(0, 0, 660, 340), GraphicsUnit.Pixel)
                Else
                    '地区を表示
                    g.DrawImage(Game.Images.GetImage("地区"), posX - 320, posY - 160, New Rectangle(0, 0, 640, 320), GraphicsUnit.Pixel)
                End If

                If Game.CityMap.IsCardActive(i) Then
                    'ブロックを作る＝＝＝＝＝＝＝＝
                    '地区番号を取得
                    Dim eaiNum As Integer = Game.CityMap.GetCardSlot(i)
                    Dim fwNum As Integer = Game.CityMap.GetDistrictOf(eaiNum)

                    If fwNum > 0 Then
                        ' Plots run from 1 to the district's plot count. Each plot's layout column
                        ' and row come from the district's upgrade rule for that plot.
                        For iBlockNo As Integer = 1 To Game.CityMap.CountDistrictPlots(fwNum)
                            Dim blockValue As Facility = Game.CityMap.GetFacilityAt(eaiNum, iBlockNo)
                            Dim factoryValue As UpgradeRule = Game.CityMap.FindUpgradeRule(fwNum, blockValue.Plot)

                            ' Isometric plot origin: each column step moves 20 px right and 10 px
                            ' down, and each row step moves 20 px left and 10 px down. For column
                            ' 2, row 1 the origin is (posX - 60, posY - 130).
                            Dim newPosX As Integer = 240 + 20 * factoryValue.Column - factoryValue.Row * 20 + posX - 320
                            Dim newPosY As Integer = (factoryValue.Column * 10) + (factoryValue.Row * 10) + posY - 160

                            ' The plot outline is a 160×80 diamond whose top vertex is 80 px right
                            ' of the origin.
                            Dim block_Point As Point() = New Point(3) {}
                            block_Point(0).X = newPosX + 80
                            block_Point(0).Y = newPosY
                            block_Point(1).X = newPosX
                            block_Point(1).Y = newPosY + 40
                            block_Point(2).X = block_Point(0).X
                            block_Point(2).Y = newPosY + 80
                            block_Point(3).X = block_Point(1).X + 160
                            block_Point(3).Y = block_Point(1).Y

                            Call Color.FromArgb(255, 255, 255, 255)
                            g.DrawPolygon(Pens.White, block_Point)

                            If blockValue.BuildingId > 0 Then

                                ' The sprite is 240 px tall, so raising it by 160 puts its bottom
                                ' edge on the outline's bottom vertex at origin Y + 80.
                                newPosY = newPosY - 160

                                Dim factoryType As Building = Game.Catalog.GetBuilding(blockValue.BuildingId)

                                ' The sprite key joins the building's hzg and its level, so each
                                ' level needs its own image.
                                g.DrawImage(Game.Images.GetImage(factoryType.hzg & "_" & blockValue.Level), _
                                            newPosX, _
                                            newPosY, _
                                            New Rectangle(0, 0, 160, 240), _
                                            GraphicsUnit.Pixel)

                            End If

                        Next
                    End If

                End If
                '＝＝＝＝＝＝＝＝
            Next


        End Using
    End Sub

    ''' <summary>
    ''' Draws the info overlay for the selected plot straight onto Disp.Image: the bottom-left
    ''' DIALOG_WIDTH × DIALOG_HEIGHT box, plus shelf panels for stores. It must run after the
    ''' background window is copied, as Disp_Bgm_Draw does, or the next copy paints over it.
    ''' </summary>
    Private Sub Disp_BlockCreate()
        ' Nothing is drawn unless both a section and a plot are selected and no drag is running.
        ' Hiding dlgFrame keeps no stale frame on screen.
        If (iSelectedSectionNumber <= 0 OrElse iSelectedBlockNum <= 0) OrElse bMove Then
            dlgFrame.Visible = False
            Exit Sub
        End If

        'BLOCK内の存在する建物の頂点座標を求めて線で描く＝＝＝＝
        Using g As Graphics = Graphics.FromImage(Disp.Image)

            Dice.FillPanel(g, New Point(0, Disp.Height - DIALOG_HEIGHT), New Size(DIALOG_WIDTH, DIALOG_HEIGHT), Color.Black, 50)

            Dim preBlock As Facility = Game.CityMap.GetFacilityAt(iSelectedSectionNumber, iSelectedBlockNum)
            ' The selected section number also serves as the district catalogue key for the
            ' heading line.
            Dim preFactory As District = Game.Catalog.GetDistrict(iSelectedSectionNumber)

            ' Lines are drawn at the end, one per 20 px row. At most ten are added here (heading,
            ' land, crime and seven optional ones), and empty texts are skipped.
            Dim lines As Collection = New Collection

            Dim landText As String = "空地"
            Dim stateCenterText As String = ""
            Dim sellCentertext As String = ""

            Dim reflevel As String = ""
            Dim refpop As String = ""
            Dim refInvest As String = ""
            Dim salesText As String = ""
            Dim OperCost As String = ""

            Call Notifier.AddLine(lines, preFactory.hzm & "地区" & iSelectedBlockNum & "番地", -10000, "", "", 0, 0, 300, 20, StringAlignment.Center, Nothing, "")

            ' Plots with a building show building details; bare plots take the Else branch below.
            If preBlock.BuildingId > 0 Then
                Dim blockBuilding As Building = Game.Catalog.GetBuilding(preBlock.BuildingId)
                Dim kindRules As BuildingType = Game.Catalog.GetBuildingType(blockBuilding.hzg)

                If kindRules.hzr = GameData.BuildingCategory.Unique Then
                    landText = Game.ItemNames.BuildingName(kindRules.hzp)
                Else
                    landText = Game.ItemNames.BuildingName(kindRules.hzp)
                End If

                ' While BuildTurnsLeft > 0, Level already counts the level being built, so the
                ' displayed and looked-up level is one lower. A first build at Level 1 shows Lv0
                ' and skips the shelf, population and upkeep lines, which need lv > 0.
                Dim lv As Integer = preBlock.Level
                If preBlock.BuildTurnsLeft > 0 Then
                    lv = lv - 1
                End If

                stateCenterText = "Lv" & lv & " /最大Lv" & Game.CityMap.GetPlotMaxLevel(preBlock.Section, preBlock.Plot)

                ' Level 1 with turns left is a first construction; a higher level with turns left
                ' is a refit.
                If preBlock.BuildTurnsLeft > 0 AndAlso preBlock.Level = 1 Then
                    stateCenterText = stateCenterText & " 建設中" & preBlock.BuildTurnsLeft & "Turn"
                ElseIf preBlock.BuildTurnsLeft > 0 AndAlso preBlock.Level > 1 Then
                    stateCenterText = stateCenterText & " 改修中" & preBlock.BuildTurnsLeft & "Turn"
                End If

                '-------------------------------------------
                '領域研究値
                If kindRules.hzt Then

                    reflevel = "経験値 " & preBlock.Experience & "/" & Game.CityMap.GetCategoryCost(kindRules.hzr, preBlock.Level)

                    Dim grouth As Integer = Game.CityMap.GetSupply(preBlock.Section, preBlock.Plot)

                    reflevel = reflevel & "(成長率" & grouth & ")"

                End If


                '-------------------------------------
                '売上

                Select Case kindRules.hzr

                    ' Shops and taverns show their guest count. Inns show guests against the
                    ' tourism value for the effective level.
                    Case GameData.BuildingCategory.Shop, GameData.BuildingCategory.Tavern
                        sellCentertext = "客" & preBlock.Guests & "人"
                    Case GameData.BuildingCategory.Inn
                        sellCentertext = "宿泊客" & preBlock.Guests & "/" & Game.CityMap.GetTourismValue(blockBuilding.hzg, lv) & "人"
                End Select


                ' The population line needs a positive hzi and a finished level. Capacity comes
                ' from the building record for that level; Inn and Lodge count residents, and
                ' other kinds count workers.
                If blockBuilding.hzi > 0 AndAlso lv > 0 Then
                    Dim blockInfomation As Building = Game.CityMap.FindBuilding(blockBuilding.hzg, lv)
                    If blockBuilding.hzg = GameData.ShopMode.Inn OrElse blockBuilding.hzg = GameData.ShopMode.Lodge Then
                        refpop = "居住者 " & Game.Populace.Residents(preBlock.Id) & " / " & blockInfomation.hzi & "人"
                    Else
                        refpop = "労働者 " & Game.Populace.Workers(preBlock.Id) & " / " & blockInfomation.hzi & "人"
                    End If
                End If

                ' The tourism line appears only when the score at the effective level is positive.
                Dim blockPlusPrice As Integer = Game.CityMap.GetBuildingScore(blockBuilding.hzg, lv)
                If blockPlusPrice > 0 Then
                    refInvest = "観光値" & blockPlusPrice
                End If

                Dim slotWidth As Integer = 220
                Dim shelfHeight As Integer = 240
                ' Store-type buildings get one shelf panel per two levels, rounded up: 1 + (lv -
                ' 1) \ 2 gives 1 for Lv1-2, 2 for Lv3-4 and 3 for Lv5. Panels sit side by side
                ' from x = 240, with their bottom edge at y = 720.
                If lv > 0 Then
                    Select Case blockBuilding.hzg
                        Case GameData.ShopMode.GeneralStore, GameData.ShopMode.Workshop, GameData.ShopMode.Wholesaler
                            For iCount As Integer = 1 To 1 + (lv - 1) \ 2
                                Call Dice.FillPanel(g, _
                                        New Point(240 + (iCount - 1) * slotWidth, 720 - shelfHeight), _
                                        New Size(slotWidth, shelfHeight), _
                                        Color.Black, 50)
                            Next
                    End Select

                    Dim objPosX As Integer = 0
                    Dim objPosY As Integer = 0
                    Select Case blockBuilding.hzg
                        Case GameData.ShopMode.GeneralStore, GameData.ShopMode.Workshop, GameData.ShopMode.Wholesaler

                            salesText = "売上" & preBlock.Sales


                            Dim total As Integer = 0
                            ' Each panel stacks four 60 px slots. Slot n goes to panel (n - 1) \ 4
                            ' and row (n - 1) Mod 4, so slot 6 is the second panel's second row,
                            ' at (460, 540).
                            For objNum As Integer = 1 To Game.TradeRoutes.SlotCountAtLevel(blockBuilding.hzg, lv)


                                objPosX = 240 + ((objNum - 1) \ 4) * slotWidth
                                objPosY = 720 - shelfHeight + ((objNum - 1) Mod 4) * 60
                                ' An empty frame is drawn for every slot the level allows. The
                                ' item icon and texts are added only where the entry holds an item
                                ' number above 0.
                                Call g.DrawImage(Game.Images.GetImage("枠船アイテム"), objPosX, objPosY, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                                Dim objPosSale As ShopEntry = Game.TradeRoutes.GetShopEntry(preBlock.Section, preBlock.Plot, objNum)
                                If objPosSale.Number > 0 Then

                                    Call g.DrawImage( _
                                        Game.Images.GetImage("t" & objPosSale.Number.ToString("000")), objPosX + 3, objPosY + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)

                                    Dim tr As ItemInfo = Game.Catalog.GetItem(objPosSale.Number)
                                    Dim wareCenterText As String = tr.Name
                                    Dim itemCount As Integer = objPosSale.Value

                                    ' The total and the sold-count denominator depend on the store
                                    ' kind. A wholesaler adds each item's purchase price once and
                                    ' uses the customer count for the item's type. A workshop adds
                                    ' the ingredient cost once and uses CharaNumber. A general
                                    ' store multiplies the purchase price by units sold, or by
                                    ' stocked Value for bulk items.
                                    If blockBuilding.hzg = GameData.ShopMode.Wholesaler Then
                                        wareCenterText = Game.TradeRoutes.CustomerLabel(tr.Name, CType(tr.CharaType, GameData.CustomerType)) _
                                                        & "/仕入値" & Game.TradeRoutes.GetPurchasePrice(tr.ID, True)

                                        itemCount = Game.TradeRoutes.GetCustomerCount(CType(tr.CharaType, GameData.CustomerType))

                                        total = total + Game.TradeRoutes.GetPurchasePrice(tr.ID, True)

                                    ElseIf blockBuilding.hzg = GameData.ShopMode.Workshop Then
                                        itemCount = tr.CharaNumber
                                        wareCenterText = wareCenterText & "/原料費 " & Game.TradeRoutes.GetItemReqValue(tr.ID)
                                        total = total + Game.TradeRoutes.GetItemReqValue(tr.ID)

                                    ElseIf blockBuilding.hzg = GameData.ShopMode.GeneralStore Then
                                        wareCenterText = wareCenterText & "/仕入値" & Game.TradeRoutes.GetPurchasePrice(tr.ID, True)
                                        If tr.IsBulk = False Then
                                            total = total + Game.TradeRoutes.GetPurchasePrice(tr.ID, True) * objPosSale.Sold
                                        Else
                                            total = total + Game.TradeRoutes.GetPurchasePrice(tr.ID, True) * objPosSale.Value
                                        End If
                                    End If

                                    ' Three 20 px text rows sit right of the 56 px icon frame: the
                                    ' label, the price text, and units sold over the kind-specific
                                    ' denominator.
                                    Call Dice.DrawText(g, tr.Label, UiTheme.SmallFont, New RectangleF(objPosX + 60, objPosY + 1, slotWidth - 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                                    Call Dice.DrawText(g, "価格" & wareCenterText, UiTheme.SmallFont, New RectangleF(objPosX + 60, objPosY + 21, slotWidth - 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                                    Call Dice.DrawText(g, "販売数 " & objPosSale.Sold & "/" & itemCount, UiTheme.SmallFont, New RectangleF(objPosX + 60, objPosY + 41, slotWidth - 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                                End If
                            Next

                            ' The summed amount is labelled as ingredient cost for workshops and
                            ' as purchase cost for the other two kinds.
                            If blockBuilding.hzg = GameData.ShopMode.Workshop Then
                                salesText = salesText & "/原料費" & total
                            Else
                                salesText = salesText & "/仕入値" & total
                            End If

                    End Select
                    ' Taverns and inns report only sales, replacing any sales text set above.
                    If kindRules.hzr = GameData.BuildingCategory.Tavern OrElse kindRules.hzr = GameData.BuildingCategory.Inn Then
                        salesText = "売上" & preBlock.Sales
                    End If
                End If

                ' Upkeep comes from the building record for the effective level, so a building at
                ' Lv0 shows none.
                If lv > 0 Then
                    Dim levelBuilding As Building = Game.CityMap.FindBuilding(blockBuilding.hzg, lv)
                    OperCost = "維持費" & levelBuilding.hze
                End If

            Else

                ' A bare plot shows the development turns left while it is being developed. Once
                ' developed, it shows its maximum level and growth value.
                If preBlock.DevelopmentTurnsLeft > 0 Then
                    landText = "造成中 あと" & preBlock.DevelopmentTurnsLeft & "turn"
                    stateCenterText = "最大Lv" & Game.CityMap.GetPlotMaxLevel(preBlock.Section, preBlock.Plot)
                Else
                    stateCenterText = "最大Lv" & Game.CityMap.GetPlotMaxLevel(preBlock.Section, preBlock.Plot)

                    Dim grouth As Integer = Game.CityMap.GetSupply(preBlock.Section, preBlock.Plot)

                    reflevel = reflevel & "成長率" & grouth & ""
                End If
            End If

            ' Every plot, built or not, gets its section's zoning name appended.
            landText = landText & "(" & Game.ItemNames.ZoningName(Game.CityMap.GetZoning(preBlock.Section)) & ")"

            Call Notifier.AddLine(lines, landText, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
            Call Notifier.AddLine(lines, "犯罪発生率" & preBlock.CrimeRate, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
            If stateCenterText <> "" Then Call Notifier.AddLine(lines, stateCenterText, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
            If reflevel <> "" Then Call Notifier.AddLine(lines, reflevel, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
            If sellCentertext <> "" Then Call Notifier.AddLine(lines, sellCentertext, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
            If refpop <> "" Then Call Notifier.AddLine(lines, refpop, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
            If refInvest <> "" Then Call Notifier.AddLine(lines, refInvest, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
            If salesText <> "" Then Call Notifier.AddLine(lines, salesText, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")

            If OperCost <> "" Then Call Notifier.AddLine(lines, OperCost, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")

            preBlock = Nothing

            ' Each line is positioned by passing x 5 and a y of box top + 5 + 20 per line index to
            ' its Bounds.
            If lines.Count > 0 Then
                For lineIndex As Integer = 1 To lines.Count
                    Dim line As Notifier.Line = lines.Item(lineIndex)
                    Call Notifier.DrawLine(g, line.Text(), UiTheme.SmallFont, line.Bounds( _
                                5, _
                                Me.Disp.Height - DIALOG_HEIGHT + (lineIndex - 1) * 20 + 5, _
                                DIALOG_WIDTH, 20), _
                                line.TextColor(), line.Alignment, True)

                    line = Nothing
                Next
            End If

        End Using

    End Sub

    ''' <summary>
    ''' Switches to town mode, rebuilds the background and puts the viewport's centre on the
    ''' bitmap's centre; with a 1280×720 screen the offset is (420, 270). It does not copy anything
    ''' to the screen, so its callers follow it with Disp_Bgm_Draw.
    ''' </summary>
    Public Sub CenterView()
        Disp_Mode = GameData.ScreenMode.Town

        Call Disp_BgmSectionCreate()
        '中央に移動
        iDisplayPosX = DISP_BGM_BITMAP.Width \ 2 - Me.Disp.Width \ 2
        iDisplayPosY = DISP_BGM_BITMAP.Height \ 2 - Me.Disp.Height \ 2

    End Sub

    '視界内のdispを作り直す
    Private Sub Disp_Bgm_Draw()
        ' Copies a fixed 1280×720 window at the viewport offset and draws the plot overlay on top.
        ' The game overlay is added only when no drag is running.
        Using bgrefe As Graphics = Graphics.FromImage(Disp.Image)
            If Disp_Mode = GameData.ScreenMode.Town Then
                bgrefe.DrawImage(DISP_BGM_BITMAP, 0, 0, New Rectangle(iDisplayPosX, iDisplayPosY, 1280, 720), GraphicsUnit.Pixel)

                Call Disp_BlockCreate()

                If bMove = False Then
                    Game.DrawOverlay(bgrefe)
                End If
            End If
        End Using

        ' Refresh repaints the PictureBox with the changed Image at once.
        Disp.Refresh()
    End Sub

    ''' <summary>
    ''' Cursor position of the last mouse press or scroll step, in screen pixels. Disp_MouseMove
    ''' scrolls by the distance from it.
    ''' </summary>
    Private fMouseDownDispBgmCursol As Point = New Point(0, 0)

    ''' <summary>
    ''' Sets up a new game. The ledger seed is rolled and stored before Ledger.StartGame receives
    ''' it, and then each subsystem is initialised in turn. After that the view is built and drawn,
    ''' and opening scene 1 starts once the start message is answered with OK.
    ''' </summary>
    Public Sub StartGame()
        Game.Ledger.Seed = Dice.Roll(1, 1000000)

        Game.Units.ImportAllies()

        Game.Ledger.StartGame(Game.Ledger.Seed)

        Game.TradeRoutes.Initialize()

        Game.CityMap.StartNewGame()

        Game.Populace.Initialize()

        Game.Stable.Initialize()

        Game.AreaMap.Initialize()
        Game.Land.Initialize()
        Game.Staff.Initialize()

        Call CenterView()

        Call Disp_Bgm_Draw()

        '以下必ず描画物の前に置く
        Disp_object_enabled = True
        Me.Disp.Visible = True
        Me.Disp.Enabled = True
        Me.Disp.BringToFront()
        Me.SceneEscape = False

        '初期設定
        If ShowMessage("", True, 0) = Windows.Forms.DialogResult.OK Then
            ' Only an OK answer to the start message starts scene 1; that message opens as a
            ' single blank line.
            Call Start_MenuCreated(1)
        End If
    End Sub


    ''' <summary>
    ''' Common path back to the map. Clearing the section and plot before the redraw makes
    ''' Disp_BlockCreate hide the info overlay. The action buttons are then hidden, save/load
    ''' blocking is lifted, input is re-enabled and the map takes focus.
    ''' </summary>
    Public Sub ReturnToCity()

        '街地区画/コマンド等完全Off
        Me.iSelectedSectionNumber = 0
        Me.iSelectedBlockNum = 0
        Disp_Bgm_Draw()
        Disp_object_enabled = True

        Call DispZoneStart()

        SceneEscape = False
        Me.Disp.Enabled = True
        Me.Disp.BringToFront()
        Me.Disp.Focus()
    End Sub

    ''' <summary>
    ''' Builds the display on the form: a black PictureBox sized to its client area, the background
    ''' bitmap, the section hit-test centres, and the hidden info frame. It also creates the
    ''' circular menu and plot-action buttons and one instance of each child panel, all hosted on
    ''' Disp. Game.Images, Game.ItemNames and Game.Settings are read here, so they must be ready
    ''' before construction.
    ''' </summary>
    Sub New(ByVal iForm As Form)
        '表示物作成指定
        Me.Disp = New PictureBox

        Dim blankImage As Bitmap = Dice.CreateBitmap(iForm.ClientSize)
        Using g As Graphics = Graphics.FromImage(blankImage)
            g.FillRectangle(Brushes.Black, New Rectangle(0, 0, blankImage.Width, blankImage.Height))
        End Using

        With Me.Disp
            .Location = New Point(0, 0)
            .Size = New Size(blankImage.Width, blankImage.Height)
            .Image = blankImage
        End With

        iForm.Controls.Add(Me.Disp)

        ' Background size. _section_Pos and the scroll clamps take their centre and limits from
        ' it.
        DISP_BGM_BITMAP = Dice.CreateBitmap(2120, 1260)


        '並んでいる数値を持たせる
        SectionPosition(1) = New Point(1060, 360)

        ' Each entry is offset from another by the diamond half-sizes (320 across, 160 down), so
        ' positions 1-9 form a three-by-three diamond. Position 1 is the top corner, 9 the bottom,
        ' and 7 and 3 the left and right corners.
        SectionPosition(2) = New Point(1380, 520)
        SectionPosition(3) = New Point(1700, SectionPosition(1).Y + 320)

        SectionPosition(4) = New Point(740, SectionPosition(2).Y)
        SectionPosition(5) = New Point(SectionPosition(1).X, SectionPosition(3).Y)

        SectionPosition(6) = New Point(SectionPosition(2).X, SectionPosition(2).Y + 320)
        SectionPosition(7) = New Point(420, SectionPosition(3).Y)
        SectionPosition(8) = New Point(SectionPosition(4).X, SectionPosition(6).Y)

        SectionPosition(9) = New Point(SectionPosition(1).X, SectionPosition(1).Y + 640)

        fArea = New AreaPanel(Disp)

        '----------------------------
        ' Dialog＝＝＝＝＝＝＝
        Dim preDlg As Bitmap = Dice.CreateBitmap(DIALOG_WIDTH, DIALOG_HEIGHT)

        ' Frame the size of the info box at the bottom-left, starting hidden. Disp_BlockCreate and
        ' the mouse handlers hide it again when nothing is selected.
        dlgFrame = New PictureBox
        With dlgFrame
            .Location = New Point(0, Disp.Height - DIALOG_HEIGHT)
            .Size = New Size(DIALOG_WIDTH, DIALOG_HEIGHT)
            .Image = preDlg
            .Visible = False

            Disp.Controls.Add(dlgFrame)
        End With

        '+++++++++++++++

        Dim fArrememu(menuADV.Count - 1) As Bitmap
        ' One 40×40 button per menu command. The array index is cast to GameData.MenuCommand for
        ' the icon name and stored in Tag, so button order follows the enum values.
        For i As Integer = 0 To fArrememu.Count - 1

            menuADV(i) = New PictureBox
            fArrememu(i) = Dice.CreateBitmap(New Size(40, 40))
            Using g As Graphics = Graphics.FromImage(fArrememu(i))
                g.DrawImage(Game.Images.GetImage("システム" & Game.ItemNames.CommandName(CType(i, GameData.MenuCommand))), 0, 0, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)
            End Using
            Dim pgLink2 As System.Drawing.Drawing2D.GraphicsPath = New System.Drawing.Drawing2D.GraphicsPath
            pgLink2.AddEllipse(New Rectangle(0, 0, 40, 40))
            With menuADV(i)

                ' Five buttons per row, 50 px apart, starting at (10, 380); button 7 sits at (110,
                ' 430). The ellipse region clips each button to a circle.
                .Location = New Point(10 + (i Mod 5) * 50, 380 + (i \ 5) * 50)
                .Size = New Size(40, 40)
                .Region = New Region(pgLink2)
                .Image = fArrememu(i)
                .Tag = i
                .Visible = True

                ' The hover and release handlers find their button again through Tag.
                AddHandler .MouseEnter, _
                    AddressOf Frame_Menu_MouseEntor

                AddHandler .MouseLeave, _
                    AddressOf Frame_Menu_MouseLeave

                AddHandler .MouseUp, _
                    AddressOf Frame_Menu_MouseUp
            End With
            Me.Disp.Controls.Add(menuADV(i))
        Next i

        ' Three 30×30 circular plot-action buttons start hidden and black. DisplayMouseUnion draws
        ' their icons and moves them over the selected plot.
        Dim fAreaCommandImage(menuAreaLock.Count - 1) As Bitmap
        Dim iconSize As Integer = 30
        For i As Integer = 0 To menuAreaLock.Count - 1

            menuAreaLock(i) = New PictureBox
            fAreaCommandImage(i) = Dice.CreateBitmap(30, 30)
            Using g As Graphics = Graphics.FromImage(fAreaCommandImage(i))
                g.FillRectangle(Brushes.Black, New Rectangle(0, 0, iconSize, iconSize))
            End Using
            Dim pgLink2 As System.Drawing.Drawing2D.GraphicsPath = New System.Drawing.Drawing2D.GraphicsPath
            pgLink2.AddEllipse(New Rectangle(0, 0, 30, 30))
            With menuAreaLock(i)

                .Location = New Point(20 + i * (iconSize + 10), 100)
                .Size = New Size(iconSize, iconSize)
                .Region = New Region(pgLink2)
                .Image = fAreaCommandImage(i)
                .Visible = False
                .Enabled = True
                .Tag = i

                AddHandler .MouseEnter, _
                    AddressOf AreaMenuMouseEntor

                AddHandler .MouseLeave, _
                    AddressOf AreaMenuMouseLeave

                AddHandler .MouseClick, _
                    AddressOf AreaGeneration

            End With
            Me.Disp.Controls.Add(menuAreaLock(i))
        Next i


        ' Commandの詳細
        fInfomation = New InformationPanel(Disp)
        fDistrict = New DistrictPanel(Disp)
        Me.fMating = New MatingPanel(Disp)
        fExchange = New ExchangePanel(Disp)
        fConstruct = New ConstructPanel(Disp)
        fOrderFactory = New FactoryOrderPanel(Disp)
        fOrderWorkshop = New WorkshopOrderPanel(Disp)
        fRegulation = New LawPanel(Disp)
        fHorse = New HorseCommandPanel(Disp)
        fResult = New ResultPanel(Disp)
        fShop = New ShopPanel(Disp)
        fSetting = New SettingPanel(Disp)
        fNegotiate = New NegotiatePanel(Disp)

        ' The save/load panel starts on the slot stored in the savelist setting, and
        ' Save_Load_NumberChange writes changes back.
        Me.fSaveLoad = New SaveLoadPanel(Disp, CInt(Game.Settings("savelist")))

        fScene = New ScenePanel(Disp)

        Me.fScore = New ScorePanel(Disp)

    End Sub

    ''' <summary>
    ''' Hides all three plot-action buttons and zeroes their action codes. It runs whenever the
    ''' hovered plot, the section or the menu state changes.
    ''' </summary>
    Private Sub DispZoneStart()

        '２：場所を選択中他のボタンはおせないスタート時
        Dim areaLockSelecter As Integer = 0
        Do
            menuAreaLock(areaLockSelecter).Visible = False
            areaLockNo(areaLockSelecter) = 0
            areaLockSelecter += 1
        Loop Until areaLockSelecter > 2
    End Sub

    '配置モード準備
    Private Sub DisplayMouseUnion(ByVal iSectionLockNo As Integer, ByVal iSeclarocId As Integer)
        ' Old buttons are hidden first, so they vanish even when the checks below exit early.
        Call DispZoneStart()

        ' Available actions come back as a 1-based Collection whose items carry the action code in
        ' Cell(1). It must hold no more than three entries, one per button.
        Dim workshopList As Collection = Game.CityMap.GetAvailableActions(iSectionLockNo, iSeclarocId)

        If workshopList.Count <= 0 Then Exit Sub

        If SceneEscape = True Then Exit Sub

        ' The section gives its district id for the plot layout rule and its card slot index for
        ' the diamond centre, the same two inputs Disp_BgmSectionCreate uses.
        Dim bayori_row As Integer = Game.CityMap.GetDistrictOf(iSectionLockNo)
        Dim bayori_col As Integer = Game.CityMap.GetCardId(iSectionLockNo)

        Dim positionx As Integer = 0
        Dim positiony As Integer = 0

        Call _section_Pos(bayori_col, positionx, positiony)

        For i As Integer = 0 To workshopList.Count - 1

            Dim databox As ListItem = workshopList.Item(i + 1)
            areaLockNo(i) = databox.Cell(1)
            Dim obacPos As UpgradeRule = Game.CityMap.FindUpgradeRule(bayori_row, iSeclarocId)

            ' Uses the same plot origin as Disp_BgmSectionCreate, moved from map to screen by
            ' subtracting the viewport offset, then shifted 25 px right and 45 px down. Each
            ' further button moves 40 px right: a 30 px button plus a 10 px gap.
            Dim octable1Poscsuu_0 As Integer = 240 + (20 * obacPos.Column) - (obacPos.Row * 20) + positionx - 320 - Me.iDisplayPosX + 25 + (i * 40)
            Dim octable1Poscsuu_1 As Integer = ((obacPos.Column * 10) + (obacPos.Row * 10)) + positiony - 160 - Me.iDisplayPosY + 45

            Using g As Graphics = Graphics.FromImage(Me.menuAreaLock(i).Image)

                g.DrawImage(Game.Images.GetImage("ブロック" & Game.ItemNames.ActionName(areaLockNo(i))), 0, 0, _
                            New Rectangle(0, 0, 30, 30), GraphicsUnit.Pixel)

            End Using
            With Me.menuAreaLock(i)
                .Refresh()
                .Location = New Point(octable1Poscsuu_0, octable1Poscsuu_1)

                .Visible = True

                .BringToFront()
            End With

        Next

    End Sub

    ''' <summary>
    ''' Per-frame tick from the host, forwarded only while a scene is playing.
    ''' </summary>
    Public Sub Tick()
        If Disp_Mode = GameData.ScreenMode.Scene Then
            Call fScene.Tick()
        End If
    End Sub

    ''' <summary>
    ''' Keyboard entry point from the host form. In town mode, and only while map input is enabled,
    ''' letters open menus or jump to the area view. In area and scene modes the key goes to that
    ''' panel.
    ''' </summary>
    Public Sub OnKeyDown _
        (ByVal e As KeyEventArgs)


        ' Lets pending window messages run before the key is handled.
        Application.DoEvents()

        ' Every key is marked handled, whatever the mode or key.
        e.Handled = True

        Select Case Disp_Mode

            Case GameData.ScreenMode.Town
                If Disp_object_enabled = True Then
                    Select Case e.KeyCode
                        Case Keys.B
                        Case Keys.I
                        Case Keys.K
                        Case Keys.L
                        Case Keys.O
                        Case Keys.P
                        Case Keys.U
                        Case Keys.V
                        Case Keys.Y
                        ' Space or N asks the unit manager for a formation. It returns the section
                        ' and fills the plot through the ByRef argument, and a section of 0 or
                        ' less cancels.
                        Case Keys.Space, Keys.N

                            Dim controlbgmSectionNum As Integer = 0
                            Dim controlbgmBlockNum As Integer = 0
                            controlbgmSectionNum = Game.Units.ChooseFormation(controlbgmBlockNum)

                            If controlbgmSectionNum <= 0 Then Exit Sub

                            Call FarmTownDispPosMove(controlbgmSectionNum, controlbgmBlockNum)
                        Case Keys.M
                            Dim controlbgmSectionNum As Integer = 0
                            Dim controlbgmBlockNum As Integer = 0

                            ' M, J and H search for the next buildable, damaged or idle plot. A
                            ' False result does nothing; otherwise the area view opens on that
                            ' plot.
                            If Game.CityMap.NextBuildable(controlbgmSectionNum, controlbgmBlockNum) = False Then
                                Exit Sub
                            End If
                            '移動した数値を返す
                            Call FarmTownDispPosMove(controlbgmSectionNum, controlbgmBlockNum)
                        Case Keys.J
                            Dim controlbgmSectionNum As Integer = 0
                            Dim controlbgmBlockNum As Integer = 0
                            If Game.CityMap.NextDamaged(controlbgmSectionNum, controlbgmBlockNum) = False Then
                                Exit Sub
                            End If
                            '移動した数値を返す
                            Call FarmTownDispPosMove(controlbgmSectionNum, controlbgmBlockNum)
                        Case Keys.H
                            Dim controlbgmSectionNum As Integer = 0
                            Dim controlbgmBlockNum As Integer = 0
                            If Game.CityMap.NextIdle(controlbgmSectionNum, controlbgmBlockNum) = False Then
                                Exit Sub
                            End If
                            '移動した数値を返す
                            Call FarmTownDispPosMove(controlbgmSectionNum, controlbgmBlockNum)
                        ' Q opens the area view on the current section, like the Area menu button.
                        Case Keys.Q
                            Call OpenMenu(GameData.MenuCommand.Area)

                        Case Keys.W
                            Call OpenMenu(GameData.MenuCommand.District)
                        Case Keys.E

                            Call OpenMenu(GameData.MenuCommand.Workshop)
                        Case Keys.R
                            Call OpenMenu(GameData.MenuCommand.Factory)
                        Case Keys.T
                            Call OpenMenu(GameData.MenuCommand.Horse)
                        Case Keys.A
                            Call OpenMenu(GameData.MenuCommand.Negotiate)


                        Case Keys.S
                            Call OpenMenu(GameData.MenuCommand.Regulation)

                        Case Keys.D
                            Call OpenMenu(GameData.MenuCommand.Exchange)
                        Case Keys.F
                            Call OpenMenu(GameData.MenuCommand.Information)

                        Case Keys.G
                            Call OpenMenu(GameData.MenuCommand.EndTurn)
                        Case Keys.Z
                            Call OpenMenu(GameData.MenuCommand.Save)
                        Case Keys.X
                            Call OpenMenu(GameData.MenuCommand.Load)
                        Case Keys.C
                            Call OpenMenu(GameData.MenuCommand.Setting)
                    End Select
                End If

            ' In area mode every key goes to the area panel.
            Case GameData.ScreenMode.Area
                Call fArea.OnKeyDown(e)

            Case GameData.ScreenMode.Scene
                Call fScene.OnKeyDown(e)

        End Select

    End Sub

    ' -- マウス関連
    Private Sub Frame_MouseDown(ByVal sender As Object, _
         ByVal e As MouseEventArgs) Handles Disp.MouseDown

        ' The press point is kept for every button. Scrolling measures from it, and it moves
        ' forward with each scroll step.
        fMouseDownDispBgmCursol = e.Location


        ' Only the left button starts a drag. It also drops the plot selection, so the overlay and
        ' action buttons disappear while the map moves.
        If e.Button = MouseButtons.Left Then
            '移動管理
            bMove = True
            'マウス関連
            sMouseDownPoint.X = iDisplayPosX
            sMouseDownPoint.Y = iDisplayPosY


            Me.dlgFrame.Visible = False

            iSelectedBlockNum = 0
            'マップ移動時には選択していた番地をリセットする
            Call DispZoneStart()
        End If
    End Sub

    ''' <summary>街全体のマウスイベント　移動</summary>
    Private Sub Disp_MouseMove(ByVal sender As Object, _
        ByVal e As MouseEventArgs) Handles Disp.MouseMove
        ' A drag in town mode scrolls. Otherwise, with input enabled, the cursor position picks
        ' the section and plot under it.
        If bMove AndAlso Disp_Mode = GameData.ScreenMode.Town Then

            ' Scrolling is incremental: the offset grows by how far the cursor moved since the
            ' last step, in the opposite direction. With the view at x 420, a move from x 600 to x
            ' 590 gives 430.
            Dim posX As Integer = fMouseDownDispBgmCursol.X - e.X + iDisplayPosX
            Dim posY As Integer = fMouseDownDispBgmCursol.Y - e.Y + iDisplayPosY

            ' The offset is clamped so the window stays on the bitmap; with a 1280×720 client the
            ' limits are 0-840 across and 0-540 down.
            If posX < 0 Then
                posX = 0
            ElseIf posX + Me.Disp.ClientSize.Width > DISP_BGM_BITMAP.Width Then
                posX = DISP_BGM_BITMAP.Width - Me.Disp.ClientSize.Width
            End If

            If posY < 0 Then
                posY = 0
            ElseIf posY + Me.Disp.ClientSize.Height > DISP_BGM_BITMAP.Height Then
                posY = DISP_BGM_BITMAP.Height - Me.Disp.ClientSize.Height
            End If

            ' Only a real change resets the reference point, redraws, and stores the offset in the
            ' ledger as ViewX/ViewY. A move blocked by the clamp keeps the old reference point.
            If iDisplayPosX <> posX OrElse iDisplayPosY <> posY Then

                iDisplayPosX = posX
                iDisplayPosY = posY
                fMouseDownDispBgmCursol = e.Location

                Disp_Bgm_Draw()

                Game.Ledger.ViewX = Me.iDisplayPosX
                Game.Ledger.ViewY = Me.iDisplayPosY

            End If
        ElseIf Disp_Mode = GameData.ScreenMode.Town AndAlso Disp_object_enabled Then
            '移動していない場合は選択中の施設を計算する
            Dim iSelectedSectionNum As Integer = 0

            ' Takes the first of the nine section diamonds that Geometry.Contains reports as
            ' holding the map-space cursor; no match leaves 0. Screen (300, 200) with the view at
            ' (420, 270) is map (720, 470), which falls in section 4 at (740, 520).
            For bgitable As Integer = 1 To 9
                Dim _Vec3() As Point = SectionPosToLinePoint(SectionPosition(bgitable).X, SectionPosition(bgitable).Y)
                Dim mousePos As Point = New Point(e.X + iDisplayPosX, e.Y + iDisplayPosY)

                If Geometry.Contains(_Vec3, 4L, mousePos) Then
                    iSelectedSectionNum = bgitable
                    Exit For
                End If
            Next

            ' Changing section hides the old action buttons; the plot is then recomputed from the
            ' mask below.
            If iSelectedSectionNum <> iSelectedSectionNumber Then
                '前選択地区から地区を変えた
                iSelectedSectionNumber = iSelectedSectionNum
                'ブロックの選択解除
                Call DispZoneStart()
            End If

            ' A section without a district id clears the plot; otherwise the district's mask image
            ' decides it.
            Dim sectionID As Integer = Game.CityMap.GetDistrictOf(iSelectedSectionNumber)
            If sectionID > 0 Then

                Dim lockArray As Bitmap = Game.Images.GetImage("masksection" & sectionID)

                ' Converts to mask-local pixels, taking the section centre minus (320, 160) as the
                ' mask's top-left. The example cursor gives (300, 110) in section 4's mask. Values
                ' at or past the right or bottom edge are pulled back to 639 and 319.
                Dim posiX As Integer = e.X + Me.iDisplayPosX - SectionPosition(iSelectedSectionNumber).X + 320
                Dim posiY As Integer = e.Y + Me.iDisplayPosY - SectionPosition(iSelectedSectionNumber).Y + 160

                If posiX >= 640 Then posiX = 639
                If posiY >= 320 Then posiY = 319


                Dim lockValue As Color = lockArray.GetPixel(posiX, posiY)

                ' The red channel is the plot number, and 255 means no plot. A new number redraws
                ' the overlay and shows that plot's actions. The same number does nothing, so
                ' moving within one plot causes no redraw.
                If lockValue.R < 255 AndAlso Me.iSelectedBlockNum <> lockValue.R Then
                    Me.iSelectedBlockNum = lockValue.R

                    Call Disp_Bgm_Draw()

                    Call DisplayMouseUnion(iSelectedSectionNumber, Me.iSelectedBlockNum)

                ElseIf lockValue.R = 255 Then
                    ' Off any plot, the selection, overlay and buttons are cleared and the view is
                    ' redrawn.
                    Me.iSelectedBlockNum = 0

                    Me.dlgFrame.Visible = False

                    Call DispZoneStart()
                    Call Disp_Bgm_Draw()
                    Exit Sub
                End If

            Else
                Me.iSelectedBlockNum = 0
                'ブロックの選択解除
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releasing after a drag ends it and redraws with the overlays restored. A right-button
    ''' release without a drag opens the area view on the current section.
    ''' </summary>
    Private Sub Disp_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Disp.MouseUp
        If bMove Then
            bMove = False
            Disp_Bgm_Draw()
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            Call FarmTownDispPosMove(0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Runs a menu command. Map input is switched off first. If the command goes ahead, input stays
    ''' off until the opened panel's handler reaches ReturnToCity; if it is refused, checkFlag turns
    ''' input back on here.
    ''' </summary>
    Private Sub OpenMenu(ByVal IDItem As GameData.MenuCommand)
        Application.DoEvents()
        Disp_object_enabled = False

        Dim checkFlag As Boolean = False

        Select Case IDItem

            Case GameData.MenuCommand.District
                Call fDistrict.Open()
            Case GameData.MenuCommand.Area
                Call FarmTownDispPosMove(0, 0)
            Case GameData.MenuCommand.EndTurn

                Dim AlertMessage As String = ""
                ' End-turn warnings: each check runs only when its setting is "0", and each check
                ' that fires adds one line to the message.
                If Game.Settings("alertmoney") = "0" Then
                    If Not Game.Ledger.CanAffordUpkeep() Then
                        AlertMessage = Dice.AppendLine(AlertMessage, "お金が足りません")
                    End If
                End If
                If Game.Settings("alertorder") = "0" Then
                    If Game.Ledger.CanHireWorker() = True Then
                        AlertMessage = Dice.AppendLine(AlertMessage, "仕入物があります")
                    End If
                End If
                If Game.Settings("alerthorse") = "0" Then
                    If Game.Stable.RestedCount() < Game.Stable.HorseCount() Then
                        AlertMessage = Dice.AppendLine(AlertMessage, "疲労imgitemmessages")
                    End If
                End If
                If Game.Settings("alertstorage") = "0" Then
                    If Game.TradeRoutes.ShippedCount() < Game.TradeRoutes.StockCount() Then
                        AlertMessage = Dice.AppendLine(AlertMessage, "ストレージアイテムがあります")
                    End If
                End If
                If Game.Settings("alertunit") = "0" Then
                    If Game.Units.CountAvailableUnits() > 0 Then
                        AlertMessage = Dice.AppendLine(AlertMessage, "雇用原石があります")
                    End If
                End If
                If Game.Settings("alertimprovement") = "0" Then
                    If Game.CityMap.HasNewPolicy() Then
                        AlertMessage = Dice.AppendLine(AlertMessage, "策定可能な政策があります")
                    End If
                End If
                If Game.Settings("alertfood") = "0" Then
                    If Game.Ledger.Food < Game.Populace.FoodNeed() Then
                        AlertMessage = Dice.AppendLine(AlertMessage, "食料がありません")
                    End If
                End If

                ' Any warning appends a blank line and may park the cursor at (0, 0). Thanks to
                ' OrElse, the confirmation is shown only when there is a warning, and with none
                ' the result panel opens straight away.
                If AlertMessage <> "" Then
                    AlertMessage = Dice.AppendLine(AlertMessage, "")
                    If CBool(Game.Settings("movecursol")) Then Cursor.Position = New Point(0, 0)
                End If
                If AlertMessage = "" OrElse ShowMessage(AlertMessage, True, 0) = Windows.Forms.DialogResult.OK Then
                    Call fResult.Open()
                Else
                    checkFlag = True
                End If

                '------------------------------
            Case GameData.MenuCommand.Exchange
                ' Exchange opens only when CanHireWorker is True. Otherwise an empty notice is
                ' shown and input comes back.
                If Game.Ledger.CanHireWorker() Then
                    Call fExchange.Open()
                Else
                    Call ShowMessage("", False, 0)
                    checkFlag = True
                End If
            Case GameData.MenuCommand.Factory
                Call fOrderFactory.Open()
            Case GameData.MenuCommand.Horse
                Call fHorse.RebuildSlots()
            Case GameData.MenuCommand.Information
                Call fInfomation.Open()
            Case GameData.MenuCommand.Load
                ' Save and load set SceneEscape, so no plot action buttons are built while the
                ' save/load panel is up.
                SceneEscape = True
                Call fSaveLoad.Open("load")
            Case GameData.MenuCommand.Negotiate
                Call fNegotiate.Open()
            Case GameData.MenuCommand.Regulation
                Call fRegulation.LoadState()
            Case GameData.MenuCommand.Save
                SceneEscape = True
                Call fSaveLoad.Open("save")
            Case GameData.MenuCommand.Setting
                Call fSetting.Open()
            Case GameData.MenuCommand.Workshop
                Call fOrderWorkshop.Open()
        End Select

        ' When the command goes ahead, the action buttons are hidden and input stays off for the
        ' open panel.
        If checkFlag Then
            Disp_object_enabled = True
        Else
            Call DispZoneStart()
        End If


    End Sub

    Private Sub Frame_Menu_MouseUp(ByVal sender As Object, _
        ByVal e As MouseEventArgs)

        ' Tag holds the button index, which is also the menu command value.
        Dim iVal As Integer = CInt(CType(sender, PictureBox).Tag)

        Call OpenMenu(CType(iVal, GameData.MenuCommand))
    End Sub


    Private Sub Frame_Menu_MouseEntor(ByVal sender As Object, _
        ByVal e As EventArgs)

        Dim iVal As Integer = CInt(CType(sender, PictureBox).Tag)

        ' Hover draws the highlighted icon, whose key is the normal key plus "2", over the
        ' button's own bitmap. Entering a menu button also hides the plot action buttons.
        Using _g As Graphics = Graphics.FromImage(menuADV(iVal).Image)
            _g.DrawImage(Game.Images.GetImage("システム" & Game.ItemNames.CommandName(CType(iVal, GameData.MenuCommand)) & "2"), 0, 0, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)
        End Using

        Me.menuADV(iVal).Refresh()

        Call DispZoneStart()
    End Sub

    Private Sub Frame_Menu_MouseLeave(ByVal sender As Object, _
        ByVal e As EventArgs)

        Dim iVal As Integer = CInt(CType(sender, PictureBox).Tag)
        ' Leaving draws the normal icon back over the highlight.
        Using _g As Graphics = Graphics.FromImage(menuADV(iVal).Image)
            _g.DrawImage(Game.Images.GetImage("システム" & Game.ItemNames.CommandName(CType(iVal, GameData.MenuCommand))), 0, 0, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)
        End Using
        Me.menuADV(iVal).Refresh()
    End Sub
    '------------------------------------------------------------------------------
    'Areaコマンドボタン

    'エリアマウスEntor
    Private Sub AreaMenuMouseEntor(ByVal sender As Object, ByVal e As EventArgs)

        Dim iVal As Integer = CInt(CType(sender, PictureBox).Tag)

        ' Same highlight scheme for plot-action buttons, with the icon key built from this
        ' button's action code in areaLockNo.
        Using _g As Graphics = Graphics.FromImage(menuAreaLock(iVal).Image)
            _g.DrawImage(Game.Images.GetImage("ブロック" & Game.ItemNames.ActionName(areaLockNo(iVal)) & "2"), 0, 0, New Rectangle(0, 0, 30, 30), GraphicsUnit.Pixel)
        End Using

        Me.menuAreaLock(iVal).Refresh()
    End Sub

    'エリアマウスenable
    Private Sub AreaMenuMouseLeave(ByVal sender As Object, ByVal e As EventArgs)

        Dim iVal As Integer = CInt(CType(sender, PictureBox).Tag)

        Using _g As Graphics = Graphics.FromImage(menuAreaLock(iVal).Image)
            _g.DrawImage(Game.Images.GetImage("ブロック" & Game.ItemNames.ActionName(areaLockNo(iVal))), 0, 0, New Rectangle(0, 0, 30, 30), GraphicsUnit.Pixel)
        End Using

        Me.menuAreaLock(iVal).Refresh()
    End Sub

    'エリアコマンドをクリック =========================================================================================
    Private Sub AreaGeneration(ByVal sender As Object, ByVal e As MouseEventArgs)

        ' Tag indexes areaLockNo, which DisplayMouseUnion filled with the action codes for the
        ' selected plot.
        Dim index As Integer = CInt(CType(sender, PictureBox).Tag)

        Dim action As GameData.BlockAction = CType(areaLockNo(index), GameData.BlockAction)     '選択したボタンの内容/ブロックの種類に対応している

        Disp_object_enabled = False

        Dim cancelFalg As Boolean = False

        ' GetActionMessage returns an empty string when the action may proceed. Any other text is
        ' shown as a notice, and the action is cancelled.
        Dim stateCenterText As String = Game.CityMap.GetActionMessage(action, iSelectedSectionNumber, iSelectedBlockNum)

        ' コマンドの内容を見定める

        If stateCenterText = "" Then
            Select Case action

                Case GameData.BlockAction.Build
                    ' Build and Shop hand over to their panels, whose events later return to the
                    ' map.
                    Call fConstruct.Open(iSelectedSectionNumber, iSelectedBlockNum)

                Case GameData.BlockAction.Shop
                    Call fShop.LoadDay(iSelectedSectionNumber, iSelectedBlockNum)

                Case GameData.BlockAction.Demolish

                    Dim fbgInt As Facility = Game.CityMap.GetFacilityAt(iSelectedSectionNumber, iSelectedBlockNum)
                    Dim comand As String

                    ' Demolish, develop and repair each need an OK first. Demolish and develop
                    ' change the map, so the background is rebuilt before ReturnToCity redraws.
                    comand = Game.CityMap.GetBuildingName(fbgInt.BuildingId) & " Lv" & fbgInt.Level & "を解体しますか?" & vbCrLf & "実行には命令書を一枚消費します"
                    If ShowMessage(comand, True, 0) = Windows.Forms.DialogResult.OK Then
                        Call Game.CityMap.DemolishFacility(iSelectedSectionNumber, iSelectedBlockNum, False)

                        Call Disp_BgmSectionCreate()
                        Call ReturnToCity()
                    Else
                        cancelFalg = True
                    End If

                Case GameData.BlockAction.Develop
                    '造成中　ブロック作成
                    Dim comand As String = Game.CityMap.BuildUpgradeMessage(iSelectedSectionNumber, iSelectedBlockNum)

                    If ShowMessage(comand, True, 0) = Windows.Forms.DialogResult.OK Then
                        Call Game.CityMap.UpgradeFacilityLevel(iSelectedSectionNumber, iSelectedBlockNum)

                        Call Game.Sound.Play("建設")
                        Call Disp_BgmSectionCreate()
                        Call ReturnToCity()
                    Else
                        cancelFalg = True
                    End If

                Case GameData.BlockAction.Repair
                    Dim fbgInt As Facility = Game.CityMap.GetFacilityAt(iSelectedSectionNumber, iSelectedBlockNum)
                    Dim _big As Integer = 0
                    Dim _small As Integer = 0
                    ' GetRepairCost fills both ByRef amounts; _small is shown as money and _big as
                    ' resources.
                    Call Game.CityMap.GetRepairCost(fbgInt, _big, _small)

                    Dim comand As String = "お金" & _small & "と資源" & _big & "を消費して修理しますか?" & vbCrLf & "実行には命令書を一枚消費します"

                    If ShowMessage(comand, True, 0) = Windows.Forms.DialogResult.OK Then
                        Call Game.CityMap.RepairFacility(iSelectedSectionNumber, iSelectedBlockNum)
                        Call ReturnToCity()
                    Else
                        cancelFalg = True
                    End If

            End Select
        Else
            Call ShowMessage(stateCenterText, False, 0)
            cancelFalg = True
        End If

        ' A refusal or a No answer restores input, hides the buttons and returns to the map.
        If cancelFalg = True Then

            Disp_object_enabled = True

            Call DispZoneStart()
            Call ReturnToCity()
        End If
    End Sub

    '＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝
    '地区選択後の土地選択と施設一覧
    Private Sub FarmTownDispPosMove _
        (Optional ByVal Section_Id As Integer = 0, Optional ByVal BlockNumber As Integer = 0)

        ' Switches routing to the area view and opens it on the given section and plot; section 0
        ' means the city map's current section. The panel's Closed event leads back to town
        ' through DispStart.
        Disp_Mode = GameData.ScreenMode.Area
        Game.Sound.Play("エリア")


        If Section_Id = 0 Then
            Call fArea.Open(Game.CityMap.CurrentSection, BlockNumber)
        Else
            Call fArea.Open(Section_Id, BlockNumber)
        End If

    End Sub
    '---------------------------------
    Public Sub ShowTitle()

        '画面遷移開始
        Me.Disp.Enabled = True
        ' The title screen is the save/load panel opened in title mode.
        Call Me.Disp.BringToFront()

        Call fSaveLoad.Open("title")
    End Sub

    ''' <summary>
    ''' When the area view closes: town mode, the town sound, then the common return path.
    ''' </summary>
    Private Sub DispStart() Handles fArea.Closed
        Disp_Mode = GameData.ScreenMode.Town


        Game.Sound.Play("街")

        Call ReturnToCity()
    End Sub

    ''' <summary>
    ''' Windowサイズ表示の場合
    ''' モード作成・表示
    ''' </summary>
    Private Function ShowMessage(ByVal pMSG As String, ByVal Buttonmode As Boolean, Optional ByVal Ok_Cance_mode As Integer = 0) As DialogResult

        '呼び出し
        RaiseEvent DialogOpening()

        ' The dialog result and tag from earlier messages are reset before each new message.
        DlgValueTag = ""
        DlgValueResult = Windows.Forms.DialogResult.None

        Dim sw As Collection = New Collection

        ' CRLF is first turned into CR, so both line endings split the same way. An empty message
        ' still yields one blank line.
        Dim _PreBuffer() As String = pMSG.Replace(vbCrLf, vbCr).Split(CChar(vbCr))

        For istring As Integer = 0 To _PreBuffer.Count - 1

            ' Each line is added with a y that grows by 10 per line, and the panel receives the
            ' whole collection as its items.
            Call Notifier.AddLine(sw, _PreBuffer(istring), -10000, "", "", 20, 10 + (istring * 10), 300, 20, StringAlignment.Near, Nothing, "")

        Next

        ' With the movecursol setting on, the cursor is parked at (0, 0) before the panel shows.
        If CBool(Game.Settings("movecursol")) Then Cursor.Position = New Point(0, 0)

        dlgBool = True

        Me.Disp.Enabled = False

        ' A fresh panel is created on the main canvas for each message, with the current map as
        ' background. Result is read after the items are set, then the panel is closed and
        ' dropped.
        fDialog = New DialogPanel(Game.MainCanvas)

        With fDialog


            .SetBackground(Disp)
            .ButtonMode = Buttonmode
            .MoveCursor = CBool(Game.Settings("movecursol"))

            .SetItems(sw)
            ShowMessage = .Result
            .Close()
        End With

        fDialog = Nothing

        ' The map is re-enabled only after the panel has been closed.
        Me.Disp.Enabled = True

        RaiseEvent DialogClosing()
    End Function

    ''' <summary>終了させる事で結果を返す</summary>
    Private Sub FinishDialog(ByVal result As Windows.Forms.DialogResult, ByVal prest As String)
        ' Stores the chosen result and tag and marks the message panel as closed.
        dlgBool = False
        DlgValueResult = result
        DlgValueTag = prest
    End Sub

    Private Sub Start_Dialog_Click()
        Disp_object_enabled = True
    End Sub

    ''' <summary>
    ''' Dialog events from child panels are re-raised unchanged, so the host hears of every message
    ''' panel through this class.
    ''' </summary>
    Private Sub Start_DialogCreated() Handles fArea.DialogOpening
        RaiseEvent DialogOpening()
    End Sub

    Private Sub Start_DialogDestroy() Handles fArea.DialogClosing
        RaiseEvent DialogClosing()
    End Sub

    ''' <summary>
    ''' Closing the message panel clears dlgBool.
    ''' </summary>
    Private Sub Dialog_Closed() Handles fDialog.Closed
        dlgBool = False
    End Sub

    Private Sub District_Closed() Handles fDistrict.Closed
        Call ReturnToCity()
    End Sub

    ''' <summary>
    ''' District changes alter the painted map, so the background is rebuilt before returning; plain
    ''' Closed handlers only return.
    ''' </summary>
    Private Sub District_Changed() Handles fDistrict.Changed
        Call Disp_BgmSectionCreate()
        Call ReturnToCity()
    End Sub

    Private Sub Mating_Closed() Handles fMating.Closed
        Call ReturnToCity()
    End Sub

    Private Sub Exchange_Closed() Handles fExchange.Closed
        Call ReturnToCity()
    End Sub

    ''' <summary>
    ''' A finished construction also rebuilds the background before returning.
    ''' </summary>
    Private Sub Construct_Changed() Handles fConstruct.Changed
        Call Disp_BgmSectionCreate()
        Call ReturnToCity()
    End Sub

    Private Sub Construct_Closed() Handles fConstruct.Closed
        Call ReturnToCity()
    End Sub

    Private Sub OrderWorkshop_Closed() Handles fOrderWorkshop.Closed
        Call ReturnToCity()
    End Sub

    Private Sub Regulation_Closed() Handles fRegulation.Closed
        Call ReturnToCity()
    End Sub

    Private Sub Horse_Closed() Handles fHorse.Closed
        Call ReturnToCity()
    End Sub

    ''' <summary>
    ''' Horse, result and negotiation changes only redraw the viewport from the existing background.
    ''' </summary>
    Private Sub Horse_Changed() Handles fHorse.Changed
        Call Disp_Bgm_Draw()
    End Sub

    ''' <summary>Save Menu Events</summary>
    Public Sub ToggleAutoSave()
        ' Cycles the autosave setting 0 → 1 → 2 → 0, passing "0", "00" and "000" to AutoSave on
        ' the three steps.
        If Game.Settings("autosaveswitch") = "0" Then
            Call fSaveLoad.AutoSave("0")
            Game.Settings("autosaveswitch") = 1
        ElseIf Game.Settings("autosaveswitch") = "1" Then
            Call fSaveLoad.AutoSave("00")
            Game.Settings("autosaveswitch") = 2
        Else
            Call fSaveLoad.AutoSave("000")
            Game.Settings("autosaveswitch") = 0
        End If

    End Sub

    Private Sub Save_Load_MenuDestroy() Handles fSaveLoad.Closed
        Call ReturnToCity()

        SceneEscape = False
    End Sub

    Private Sub Save_Load_NumberChange(ByVal pNU As Integer) Handles fSaveLoad.SlotChanged
        Game.Settings("savelist") = pNU
    End Sub

    ''' <summary>
    ''' After a load, the view is re-centred, which rebuilds the background from the loaded state,
    ''' then drawn and returned to town.
    ''' </summary>
    Private Sub Save_Initilize() Handles fSaveLoad.Loaded


        Call CenterView()
        Call Disp_Bgm_Draw()
        Call ReturnToCity()

        SceneEscape = False
    End Sub

    ''' <summary>
    ''' Cancellations from the save/load and result panels reach the host as Cancelled, and so does
    ''' closing the score panel.
    ''' </summary>
    Private Sub SaveLoad_Cancelled() Handles fSaveLoad.Cancelled
        RaiseEvent Cancelled()
    End Sub

    Private Sub SaveLoad_DialogOpening() Handles fSaveLoad.DialogOpening
        RaiseEvent DialogOpening()
    End Sub

    Private Sub SaveLoad_DialogClosing() Handles fSaveLoad.DialogClosing
        RaiseEvent DialogClosing()
    End Sub

    Private Sub Result_Closed() Handles fResult.Closed
        Call Disp_Bgm_Draw()
        Call ReturnToCity()
    End Sub

    Private Sub Result_Cancelled() Handles fResult.Cancelled
        RaiseEvent Cancelled()
    End Sub

    Private Sub Result_Changed() Handles fResult.Changed
        Call Disp_Bgm_Draw()
    End Sub

    Private Sub Shop_Closed() Handles fShop.Closed
        Call ReturnToCity()
    End Sub

    Private Sub Setting_Closed() Handles fSetting.Closed
        Call ReturnToCity()
    End Sub

    Private Sub Negotiate_Closed() Handles fNegotiate.Closed
        Call ReturnToCity()
    End Sub

    Private Sub Negotiate_Changed() Handles fNegotiate.Changed
        Call Disp_Bgm_Draw()
    End Sub

    Private Sub Infomation_Closed() Handles fInfomation.Closed
        Call ReturnToCity()
    End Sub

    ''' <summary>
    ''' Starts the given scene and routes keys and ticks to the scene panel. Scene 1 is started by
    ''' StartGame and scene 2 by Result_GameOver, and Scene_Finished handles both endings.
    ''' </summary>
    Private Sub Start_MenuCreated(ByVal scene As Integer)
        Disp_Mode = GameData.ScreenMode.Scene
        fScene.Open(scene)
    End Sub

    Private Sub Scene_DialogOpening() Handles fScene.DialogOpening
        RaiseEvent DialogOpening()
    End Sub

    Private Sub Scene_DialogClosing() Handles fScene.DialogClosing
        RaiseEvent DialogClosing()
    End Sub

    Private Sub Score_Closed() Handles fScore.Closed
        RaiseEvent Cancelled()
    End Sub

    Private Sub Result_AutoSave() Handles fResult.AutoSaveRequested
        Call ToggleAutoSave()
    End Sub

    'scene移動
    Private Sub Result_GameOver() Handles fResult.GameOver
        Disp_Mode = GameData.ScreenMode.Scene
        Call fScene.Open(2)
    End Sub

    Private Sub OrderFactory_Closed() Handles fOrderFactory.Closed
        Call ReturnToCity()
    End Sub

    ''' <summary>
    ''' When scene 1 ends the view returns to the town map. When scene 2 ends the score panel opens,
    ''' and its Closed raises Cancelled.
    ''' </summary>
    Private Sub Scene_Finished(ByVal ncScenePrev As Integer) Handles fScene.Finished
        Dim _mode As Integer = ncScenePrev
        Select Case _mode
            Case 1
                Disp_Mode = GameData.ScreenMode.Town
                ReturnToCity()
            Case 2
                'Disp終了
                Call fScore.Open()
        End Select
    End Sub

    ''' <summary>
    ''' Signatures for this class's public events. DialogHandler carries the dialog lines, a result
    ''' callback and the background picture box.
    ''' </summary>
    Public Delegate Sub ActionHandler()
    Public Delegate Sub CloseHandler()
    Public Delegate Sub TextHandler(ByVal pMSG As String)
    Public Delegate Sub DialogHandler(ByVal clList As Collection, ByVal returnDlgt As DialogRequest.ResultHandler, ByVal BackGround As PictureBox)
    Public Delegate Sub RefreshHandler()
    Public Delegate Sub CancelHandler()
    Public Delegate Sub ResetHandler()
End Class
