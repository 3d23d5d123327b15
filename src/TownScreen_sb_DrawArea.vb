' Builds and shows the district map. GetAreaPosition maps an area index to its diamond centre on
' MapBitmap. DrawAreaMap redraws that cached bitmap with tiles, towers, walls, plot outlines and
' buildings, and MapPaint copies the visible window onto Disp, then adds the block info and status
' bar. CenterMap rebuilds the cache and centres the scroll offset, while DrawBlockInfo describes
' the selected block and, for shops, workshops and stables, draws their goods. Any change to
' buildings needs DrawAreaMap before MapPaint, because MapPaint only copies the cache.
Partial Public Class TownScreen
    'エリア番号からエリアマップの座標を逆引き
    Private Sub GetAreaPosition(pUnit As Integer, ByRef pPX As Integer, ByRef pPY As Integer)
        Dim pWX As Integer
        Dim pWY As Integer
        Dim pLetterX As Integer
        Dim pLetterY As Integer
        '---------------------------------------------------------
        'エリア基本情報の設定
        pLetterX = pUnit Mod 9
        pLetterY = pUnit \ 9
        '全体の中心点
        pWX = Me.MapBitmap.Width \ 2
        pWY = Me.MapBitmap.Height \ 2 + 50
        '---------------------------------------------------------
        '座標点の設定
        If pLetterX < 5 Then
            pPY = pWY + (pLetterY - 2) * 320
            pPX = pWX + (pLetterX - 2) * 640
        Else
            pPY = pWY + (pLetterY - 2) * 320 + 160
            pPX = pWX + (pLetterX - 5 - 1) * 640 - 320
        End If
    End Sub
    ''' <summary>
    ''' 4角の中心点からの各頂点座標の取得
    ''' </summary>
    Private Function GetDiamondPointsF(pX As Integer, pY As Integer) As PointF()
        '4角の頂点座標の配列
        Dim pPoint() As PointF = {New PointF(pX, pY - 160), New PointF(pX - 320, pY), New PointF(pX, pY + 160), New PointF(pX + 320, pY)}
        ' The vertices run top, left, bottom, right for a 640 by 320 diamond; centre (1060, 360)
        ' gives (1060, 200), (740, 360), (1060, 520), (1380, 360).
        Return pPoint
    End Function
    ''' <summary>
    ''' 4角の中心点からの各頂点座標の取得
    ''' </summary>
    Private Function GetDiamondPoints(pX As Integer, pY As Integer) As Point()
        '4角の頂点座標の配列
        Dim pPoint() As Point = {New Point(pX, pY - 160), New Point(pX - 320, pY), New Point(pX, pY + 160), New Point(pX + 320, pY)}
        ' Same four vertices in the same order as GetDiamondPointsF. DrawAreaMap places towers on
        ' element 0, the top vertex, and the hit test walks them in this order.
        Return pPoint
    End Function
    ''' <summary>
    ''' エリアマップの描画
    ''' </summary>
    Private Sub DrawAreaMap()
        '各エリアの中心座標
        Dim pX As Integer
        Dim pY As Integer
        Dim i As Integer
        '---------------------------------------------------------
        '土台部分
        Using pGr As Graphics = Graphics.FromImage(Me.MapBitmap)
            ' Each redraw starts from the full background image, so nothing from the previous
            ' drawing survives.
            pGr.DrawImage([Shared].Images.Get("メイン"), 0, 0, New Rectangle(0, 0, MapBitmap.Width, MapBitmap.Height), GraphicsUnit.Pixel)
            '各エリアの描画
            For i = 0 To 39
                'エリア番号からエリアマップの座標を逆引き
                GetAreaPosition(i, pX, pY)
                '塔の描画
                Dim pPoint() As Point = GetDiamondPoints(pX, pY)
                ' A non-district area with index above 9 gets a tower on its top vertex when i -
                ' 9, the same column one row up, is a district.
                If [Shared].Population.IsDistrictBlock(i) = False AndAlso i > 9 Then
                    If [Shared].Population.IsDistrictBlock(i - 9) Then
                        pGr.DrawImage([Shared].Images.Get("塔"), pPoint(0).X - 20, pPoint(0).Y - 68, New Rectangle(0, 0, 40, 80), GraphicsUnit.Pixel)
                    End If
                End If
                ' Areas from index 5 on, except columns 0 and 4 of each row, are checked for
                ' walls. i - 5 and i - 4 are the diamonds touching this one's upper-left and
                ' upper-right edges; for i = 11 they are 6 and 7.
                If i >= 5 AndAlso i Mod 9 <> 0 AndAlso i Mod 9 <> 4 Then
                    '壁の描画
                    Dim pTowerP As Boolean = False
                    Dim pTowerQ As Boolean = False
                    ' A district gets walls on both upper edges. Otherwise a wall goes on each
                    ' upper edge whose neighbour is a district: the left one for i - 5 and the
                    ' right one for i - 4.
                    If [Shared].Population.IsDistrictBlock(i) Then
                        pTowerQ = True
                        pTowerP = True
                    Else
                        If [Shared].Population.IsDistrictBlock(i - 5) Then
                            pTowerQ = True
                        End If
                        If [Shared].Population.IsDistrictBlock(i - 4) Then
                            pTowerP = True
                        End If
                    End If
                    ' One tower goes on the top vertex whenever either wall is drawn.
                    If pTowerP Or pTowerQ Then
                        pGr.DrawImage([Shared].Images.Get("塔"), pPoint(0).X - 20, pPoint(0).Y - 68, New Rectangle(0, 0, 40, 80), GraphicsUnit.Pixel)
                    End If
                    '左下に壁を描画する
                    If pTowerQ Then
                        pGr.DrawImage([Shared].Images.Get("壁b"), pPoint(0).X - 320, pPoint(0).Y - 30, New Rectangle(0, 0, 320, 195), GraphicsUnit.Pixel)
                    End If
                    '右下に壁を描画する
                    If pTowerP Then
                        pGr.DrawImage([Shared].Images.Get("壁a"), pPoint(0).X - 0, pPoint(0).Y - 30, New Rectangle(0, 0, 320, 195), GraphicsUnit.Pixel)
                    End If
                End If
                ' A non-district tile is 660 by 340, reaching 20 pixels beyond the diamond's box
                ' on each side, while a district uses the plain 640 by 320 image. Areas are
                ' painted in index order, so later drawing covers earlier drawing wherever they
                ' overlap.
                If [Shared].Population.IsDistrictBlock(i) = False Then
                    pGr.DrawImage([Shared].Images.Get("mp" & [Shared].Population.GetMapTileId(i)), pX - 320 - 20, pY - 160 - 20, New Rectangle(0, 0, 660, 340), GraphicsUnit.Pixel)
                Else
                    pGr.DrawImage([Shared].Images.Get("地区"), pX - 320, pY - 160, New Rectangle(0, 0, 640, 320), GraphicsUnit.Pixel)
                End If
                If [Shared].Population.IsDistrictBlock(i) Then
                    '各エリアの地区情報の描画
                    Dim iAreaID As Integer = [Shared].Population.GetAreaId(i)
                    Dim iAreaNo As Integer = [Shared].Population.GetTechBlock(iAreaID)
                    If iAreaNo > 0 Then
                        '各ブロックを描画する
                        For iCounter As Integer = 1 To [Shared].Population.CountBlockSlots(iAreaNo)
                            Dim pDdata As SkillBlock = [Shared].Population.FindBuildingAt(iAreaID, iCounter)
                            ' The plot record is looked up by the block's Slot2, while the block
                            ' itself was found by the loop counter.
                            Dim pAData As SaveStatus = [Shared].Population.FindPlot(iAreaNo, pDdata.Slot2)
                            Dim dx As Integer = 240 + 20 * pAData.Speed - pAData.Defense * 20 + pX - 320
                            Dim dy As Integer = pAData.Speed * 10 + pAData.Defense * 10 + pY - 160
                            '描画位置の設定
                            Dim iPoint(3) As Point
                            ' The outline is a 160 by 80 diamond with its top at (dx+80, dy), left
                            ' at (dx, dy+40), bottom at (dx+80, dy+80) and right at (dx+160,
                            ' dy+40).
                            iPoint(0).X = dx + 80 : iPoint(0).Y = dy
                            iPoint(1).X = dx : iPoint(1).Y = dy + 40
                            iPoint(2).X = iPoint(0).X : iPoint(2).Y = dy + 80
                            iPoint(3).X = iPoint(1).X + 160 : iPoint(3).Y = iPoint(1).Y
                            Dim pColor As Color = Color.FromArgb(255, 255, 255, 255)
                            pGr.DrawPolygon(Pens.White, iPoint)
                            '建物描画
                            If pDdata.Slot3 > 0 Then
                                ' The 160 by 240 sprite is drawn 160 higher, so its bottom edge
                                ' lands on the plot's bottom corner at dy + 80. Its key joins the
                                ' record's Gold value and the level with an underscore: Gold 7 at
                                ' level 2 gives "7_2".
                                dy = dy - 160
                                Dim pBData As SaveData = [Shared].Events.FindResearch(pDdata.Slot3)
                                pGr.DrawImage([Shared].Images.Get(pBData.Gold & "_" & pDdata.Slot5), dx, dy, New Rectangle(0, 0, 160, 240), GraphicsUnit.Pixel)
                            End If
                        Next
                    End If
                End If
            Next 'エリアNo
        End Using 'pGr
    End Sub
    ''' <summary>
    ''' 選択ブロックの情報の表示
    ''' </summary>
    Private Sub DrawBlockInfo()
        Dim pLData As SkillBlock
        Dim pAData As PlayerRecord
        '描画順序の管理用
        Dim pColC As Collection
        Dim pText As String
        Dim pWork As GraphicsHelpers.TextBlock
        Dim i As Integer
        ' Draws only when both an area and a block are selected and no drag is running; otherwise
        ' the InfoPanel control is hidden. The text goes straight onto Disp's image in the
        ' bottom-left 240 by 200 region, not into InfoPanel.
        If SelectedBlock > 0 AndAlso SelectedArea > 0 AndAlso MapMove = False Then
            Using pGr As Graphics = Graphics.FromImage(Me.Disp.Image)
                ' The panel area is darkened under the text. MapPaint copies fresh map pixels
                ' before calling this method, so the tint does not build up across repaints.
                MiscTools.DrawTintedRectangle(pGr, New Point(0, Me.Disp.Height - 200), New Size(240, 200), Color.Black, 50)
                pLData = [Shared].Population.FindBuildingAt(SelectedArea, SelectedBlock)
                ' The area record supplies the district label for the heading, followed by "地区",
                ' the block number and "番地".
                pAData = [Shared].Events.FindItem(SelectedArea)
                pColC = New Collection
                With pLData
                    '地区
                    pText = pAData.Label & "地区" & SelectedBlock & "番地"
                    MiscTools.DrawStringSmooth(pGr, pText, UiFonts.UiFont12, New Rectangle(5, Me.Disp.Height - 200 + 2, 240, 18), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                    '空地の場合
                    Dim sTitle As String = "空地"
                    ' Each line starts empty and is added to the list only once filled. An empty
                    ' lot therefore shows just its title, crime rate, maximum level and growth
                    ' rate.
                    Dim sExp As String = ""
                    Dim sGuest As String = ""
                    Dim sLevel As String = ""
                    Dim sResident As String = ""
                    Dim sTourism As String = ""
                    Dim sSales As String = ""
                    Dim sOperatingCost As String = ""
                    Dim sCounter As String = ""
                    ' Slot3 is the building id, where 0 means none. Slot5 is its level, Slot9 the
                    ' turns left on building or renovation, and Slot10 the turns left while the
                    ' lot is being prepared.
                    If .Slot3 > 0 Then '--建物がある--
                        Dim pBID As SaveData = [Shared].Events.FindResearch(.Slot3)
                        ' pBID.Gold serves both as the key for this record and as the
                        ' BuildingType; the record's SecondValue is the building category.
                        Dim pWCID As UnitRecord = [Shared].Events.FindDialog(pBID.Gold)
                        Dim pCID As LabelTables.BuildingCategory = CType(pWCID.SecondValue, LabelTables.BuildingCategory)
                        Dim pType As LabelTables.BuildingType = CType(pBID.Gold, LabelTables.BuildingType)
                        If pWCID.SecondValue = 1 Then
                            sTitle = pWCID.Label
                        Else
                            sTitle = pWCID.Label
                        End If
                        ' While Slot9 is positive the building is shown one level lower. Slot5 3
                        ' with Slot9 2 shows Lv2 and "改修中2Turn", and Slot5 1 shows Lv0 with "建設中".
                        Dim pLevel As Integer = .Slot5
                        If .Slot9 > 0 Then
                            pLevel = pLevel - 1
                        End If
                        sTitle = sTitle
                        sLevel = "Lv" & pLevel & " /最大Lv" & [Shared].Population.GetPlotLevel(.Slot1, .Slot2)
                        '建設、もしくは改修中かチェック
                        If .Slot9 > 0 AndAlso .Slot5 = 1 Then
                            'レベルが１なら建築中
                            sLevel = sLevel & " 建設中" & .Slot9 & "Turn"
                        ElseIf .Slot9 > 0 AndAlso .Slot5 > 1 Then
                            'レベル2以上なら改修中
                            sLevel = sLevel & " 改修中" & .Slot9 & "Turn"
                        End If
                        ' Only records with FlagB set get an experience line, against the facility
                        ' cost for this level, and a growth-rate breakdown.
                        If pWCID.FlagB = True Then
                            sTitle = sTitle
                            sExp = "経験値 " & .Slot4 & "/" & [Shared].Population.GetFacilityCost(CType(pWCID.SecondValue, LabelTables.BuildingCategory), .Slot5)
                            '成長率
                            Dim iGrowth(5) As Integer
                            [Shared].Population.GetPlotStock(.Slot1, .Slot2)
                            sExp = sExp
                            ' Growth parts: 1 is plot stock, 2 the staffing point, 3 decree
                            ' bonuses, 4 zone bonuses and 5 the matching school's maximum level;
                            ' part 0 holds their sum.
                            iGrowth(1) = [Shared].Population.GetPlotStock(.Slot1, .Slot2)
                            ' With a workforce (Rank above 0) the staffing point is earned only
                            ' when the group's worker count equals the spec's Rank exactly;
                            ' without one it is earned at any level above 0.
                            If pBID.Rank > 0 AndAlso pLevel > 0 Then
                                Dim pSpec As SaveData = [Shared].Population.FindBuildingSpec(pType, pLevel)
                                If [Shared].Satisfaction.CountSecondAndThirdTypeInGroup(.Slot0) = pSpec.Rank Then
                                    iGrowth(2) = 1
                                End If
                            ElseIf pLevel > 0 Then
                                iGrowth(2) = 1
                            End If
                            '種類別処理
                            Select Case pCID
                                ' Commercial and industrial buildings get 3 in their own zone plus
                                ' the matching school's level. Tourism gets 2 in its zone and no
                                ' school part, and other categories get neither.
                                Case LabelTables.BuildingCategory.Commercial
                                    If [Shared].Player.HasDecree(LabelTables.CityPolicy.CommerceSubsidy) = True Then
                                        iGrowth(3) = 1
                                    End If
                                    If [Shared].Population.GetPolicyOf(.Slot1) = LabelTables.DistrictZone.CommercialZone Then
                                        iGrowth(4) = 3
                                    End If
                                    iGrowth(5) = [Shared].Population.GetMaxLevel(LabelTables.BuildingType.CommercialSchool)
                                Case LabelTables.BuildingCategory.Industrial
                                    If [Shared].Player.HasDecree(LabelTables.CityPolicy.IndustrySubsidy) = True Then
                                        iGrowth(3) = 1
                                    End If
                                    If [Shared].Population.GetPolicyOf(.Slot1) = LabelTables.DistrictZone.IndustrialZone Then
                                        iGrowth(4) = 3
                                    End If
                                    iGrowth(5) = [Shared].Population.GetMaxLevel(LabelTables.BuildingType.IndustrialSchool)
                                Case LabelTables.BuildingCategory.Tourism
                                    If [Shared].Player.HasDecree(LabelTables.CityPolicy.TourismPromotion) = True Then
                                        iGrowth(3) = 1
                                    End If
                                    If [Shared].Population.GetPolicyOf(.Slot1) = LabelTables.DistrictZone.TourismZone Then
                                        iGrowth(4) = 2
                                    End If
                            End Select
                            ' The shuttle decree adds 3 to part 3 for every category, on top of
                            ' any subsidy point.
                            If [Shared].Player.HasDecree(LabelTables.CityPolicy.ShuttleCarriage) = True Then
                                iGrowth(3) += 3
                            End If
                            '平地ならプラス
                            If [Shared].Population.GetPolicyOf(.Slot1) = LabelTables.DistrictZone.General Then
                                ' A general zone adds 1 to part 4 for every category.
                                iGrowth(4) += 1
                            End If
                            ' Sums parts 1 to 5 into part 0 and builds the breakdown, with zero
                            ' parts still shown as +0. Stock 4, staffing 1, subsidy 1, zone 3 and
                            ' school 2 give "成長率 11(4+1+1+3+2)".
                            For i = 1 To iGrowth.Count - 1
                                iGrowth(0) += iGrowth(i)
                                If i = 1 Then
                                    sCounter = CStr(iGrowth(1))
                                Else
                                    sCounter = sCounter & "+" & iGrowth(i)
                                End If
                            Next
                            sCounter = "成長率 " & iGrowth(0) & "(" & sCounter & ")"
                        End If
                        '客
                        Select Case pCID
                            ' Commercial and tourism show Slot12 as customers, and lodging shows
                            ' it against the capacity from GetLodgingValue.
                            Case LabelTables.BuildingCategory.Commercial, LabelTables.BuildingCategory.Tourism
                                sGuest = "客" & .Slot12 & "人"
                            Case LabelTables.BuildingCategory.Lodging
                                sGuest = "宿泊客" & .Slot12 & "/" & [Shared].Population.GetLodgingValue(pType, pLevel) & "人"
                        End Select
                        '居住者/労働者
                        If pBID.Rank > 0 AndAlso pLevel > 0 Then
                            Dim pSpec2 As SaveData = [Shared].Population.FindBuildingSpec(pType, pLevel)
                            ' Residences count citizens of the building's group (Slot0), and other
                            ' buildings count its workers; both are shown against the spec's Rank.
                            Select Case pType
                                Case LabelTables.BuildingType.GeneralResidence, LabelTables.BuildingType.NobleResidence
                                    sResident = "居住者 " & [Shared].Satisfaction.CountCitizensByGroup(.Slot0) & " / " & pSpec2.Rank & "人"
                                Case Else
                                    sResident = "労働者 " & [Shared].Satisfaction.CountSecondAndThirdTypeInGroup(.Slot0) & " / " & pSpec2.Rank & "人"
                            End Select
                        End If
                        '観光値
                        Dim iPoint As Integer = [Shared].Population.GetRatingBonus(pType, pLevel)
                        If iPoint > 0 Then
                            sTourism = "観光値" & iPoint
                        End If
                        ' Goods panels are 220 wide and 240 high; they start right of the info
                        ' panel at x 240 and sit with their bottom on y 720.
                        Dim dx As Integer = 220
                        Dim dy As Integer = 240
                        If pLevel > 0 Then
                            '商品一覧の枠
                            Select Case pType
                                Case LabelTables.BuildingType.Shop, LabelTables.BuildingType.Workshop, LabelTables.BuildingType.Stable
                                    ' One panel is drawn for every two levels, rounded up: levels
                                    ' 1 and 2 get one panel, 3 and 4 get two, and 5 gets three.
                                    For i = 1 To 1 + (pLevel - 1) \ 2
                                        MiscTools.DrawTintedRectangle(pGr, New Point(240 + (i - 1) * dx, 720 - dy), New Size(dx, dy), Color.Black, 50)
                                    Next
                            End Select
                            Dim dx2, dy2 As Integer
                            dx2 = 0 : dy2 = 0
                            Select Case pType
                                Case LabelTables.BuildingType.Shop, LabelTables.BuildingType.Workshop, LabelTables.BuildingType.Stable
                                    sSales = "売上" & .Slot13
                                    '原料費
                                    Dim iGenryou As Integer
                                    iGenryou = 0
                                    '在庫の数は地区レベル依存とする
                                    For iCounter As Integer = 1 To [Shared].Stats.GetFlatBonus(pType, pLevel)
                                        dx2 = 240 + ((iCounter - 1) \ 4) * dx
                                        dy2 = 720 - dy + ((iCounter - 1) Mod 4) * 60
                                        pGr.DrawImage([Shared].Images.Get("枠船アイテム"), dx2, dy2, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                                        ' Products are looked up by plot (Slot1, Slot2) and slot
                                        ' number; a slot with Stat2 of 0 or less keeps only its
                                        ' empty frame.
                                        Dim pSyouhin As StatsRecord = [Shared].Stats.FindProduct(.Slot1, .Slot2, iCounter)
                                        ' A product's picture key is "t" followed by its id as
                                        ' three digits, so product 7 uses "t007".
                                        If pSyouhin.Stat2 > 0 Then
                                            pGr.DrawImage([Shared].Images.Get("t" & pSyouhin.Stat2.ToString("000")), dx2 + 3, dy2 + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                                            '商品単価
                                            Dim pSyouhinName As ItemRecord = [Shared].Events.FindFaction(pSyouhin.Stat2)
                                            ' The default price text is the product's Value4, and
                                            ' the stable and shop branches extend it.
                                            Dim sKakaku As String = CStr(pSyouhinName.Value4)
                                            Dim iInitV As Integer = pSyouhin.Stat3
                                            ' A stable shows seat count and purchase cost, uses
                                            ' the seat fee as the figure after the slash in the
                                            ' sold count, and adds its purchase cost once. A
                                            ' workshop uses Value3 there and adds its material
                                            ' cost once. A shop adds purchase cost times units
                                            ' sold (Stat7), or times Stat3 when Flag6 is set.
                                            Select Case pType
                                                Case LabelTables.BuildingType.Stable
                                                    '商品単価の文字列
                                                    sKakaku = CStr([Shared].Stats.GetSeatCount(pSyouhinName.Value4, CType(pSyouhinName.Value5, LabelTables.ClassTier)))
                                                    sKakaku = sKakaku & "/仕入値" & [Shared].Stats.GetProductionCost(pSyouhinName.Id, True)
                                                    iInitV = [Shared].Stats.GetSeatFee(CType(pSyouhinName.Value5, LabelTables.ClassTier))
                                                    iGenryou = iGenryou + [Shared].Stats.GetProductionCost(pSyouhinName.Id, True)
                                                Case LabelTables.BuildingType.Workshop
                                                    iInitV = pSyouhinName.Value3
                                                    sKakaku = sKakaku & "/原料費 " & [Shared].Stats.GetProductionCost(pSyouhinName.Id)
                                                    iGenryou = iGenryou + [Shared].Stats.GetProductionCost(pSyouhinName.Id)
                                                Case LabelTables.BuildingType.Shop
                                                    '商品単価の文字列
                                                    sKakaku = sKakaku & "/仕入値" & [Shared].Stats.GetProductionCost(pSyouhinName.Id, True)
                                                    If pSyouhinName.Flag6 = False Then
                                                        iGenryou = iGenryou + [Shared].Stats.GetProductionCost(pSyouhinName.Id, True) * pSyouhin.Stat7
                                                    Else
                                                        iGenryou = iGenryou + [Shared].Stats.GetProductionCost(pSyouhinName.Id, True) * pSyouhin.Stat3
                                                    End If
                                            End Select
                                            '名前
                                            pText = pSyouhinName.Title
                                            ' Three 20-pixel text rows sit right of the 56-pixel
                                            ' frame: name, price, then sold against that figure.
                                            MiscTools.DrawStringSmooth(pGr, pText, UiFonts.UiFont12, New RectangleF(dx2 + 60, dy2 + 1, dx - 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                            '単価
                                            pText = "価格" & sKakaku
                                            MiscTools.DrawStringSmooth(pGr, pText, UiFonts.UiFont12, New RectangleF(dx2 + 60, dy2 + 21, dx - 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                            '数量
                                            pText = "販売数 " & pSyouhin.Stat7 & "/" & iInitV
                                            MiscTools.DrawStringSmooth(pGr, pText, UiFonts.UiFont12, New RectangleF(dx2 + 60, dy2 + 41, dx - 60, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                        End If
                                    Next
                                    ' Workshop totals are labelled as material cost, while shops
                                    ' and stables label theirs as purchase cost.
                                    If pType = LabelTables.BuildingType.Workshop Then
                                        '原料
                                        sSales = sSales & "/原料費" & iGenryou
                                    Else
                                        '仕入れ値
                                        sSales = sSales & "/仕入値" & iGenryou
                                    End If
                            End Select
                            ' Tourism and lodging buildings get a sales line of Slot13 alone.
                            Select Case pCID
                                Case LabelTables.BuildingCategory.Tourism, LabelTables.BuildingCategory.Lodging
                                    sSales = "売上" & pLData.Slot13
                            End Select
                        End If
                        '維持費
                        If pLevel > 0 Then
                            ' Upkeep comes from the building spec at the shown level, so a
                            ' building still at level 0 shows none.
                            Dim pUnitIDQ As SaveData = [Shared].Population.FindBuildingSpec(CType(pBID.Gold, LabelTables.BuildingType), pLevel)
                            sOperatingCost = "維持費" & pUnitIDQ.Intellect
                        End If
                    ' No building but Slot10 positive means the lot is being prepared; Slot10 2
                    ' reads "造成中 あと2turn".
                    ElseIf .Slot10 > 0 Then
                        sTitle = "造成中 あと" & .Slot10 & "turn"
                        sLevel = "最大Lv" & [Shared].Population.GetPlotLevel(.Slot1, .Slot2)
                    Else
                        ' An empty lot shows the plot's maximum level, and its stock as the growth
                        ' rate with no breakdown.
                        sLevel = "最大Lv" & [Shared].Population.GetPlotLevel(.Slot1, .Slot2)
                        Dim itmp As Integer = [Shared].Population.GetPlotStock(.Slot1, .Slot2)
                        sExp = sExp
                        sCounter = "成長率 " & itmp
                    End If
                    ' Every title ends with the district zone's label in brackets.
                    sTitle = sTitle & "(" & [Shared].Catalog.GetDistrictZoneLabel([Shared].Population.GetPolicyOf(.Slot1)) & ")"
                    ' Blocks are added in a fixed order (title, crime rate, level, experience,
                    ' growth, guests, residents, tourism, sales, upkeep), and that order sets
                    ' their lines on screen.
                    GraphicsHelpers.AddTextBlock(pColC, sTitle, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
                    GraphicsHelpers.AddTextBlock(pColC, "犯罪発生率" & .Slot11, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
                    If sLevel <> "" Then
                        GraphicsHelpers.AddTextBlock(pColC, sLevel, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
                    End If
                    If sExp <> "" Then
                        GraphicsHelpers.AddTextBlock(pColC, sExp, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
                    End If
                    If sCounter <> "" Then
                        GraphicsHelpers.AddTextBlock(pColC, sCounter, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
                    End If
                    If sGuest <> "" Then
                        GraphicsHelpers.AddTextBlock(pColC, sGuest, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
                    End If
                    If sResident <> "" Then
                        GraphicsHelpers.AddTextBlock(pColC, sResident, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
                    End If
                    If sTourism <> "" Then
                        GraphicsHelpers.AddTextBlock(pColC, sTourism, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
                    End If
                    If sSales <> "" Then
                        GraphicsHelpers.AddTextBlock(pColC, sSales, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
                    End If
                    If sOperatingCost <> "" Then
                        GraphicsHelpers.AddTextBlock(pColC, sOperatingCost, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
                    End If
                End With
                ' Line i is drawn 16 pixels below line i - 1, starting 22 below the panel top,
                ' under the heading. The tenth line starts 166 below the top and ends at 182,
                ' inside the 200-pixel panel.
                If pColC.Count > 0 Then
                    For i = 1 To pColC.Count
                        pWork = CType(pColC(i), GraphicsHelpers.TextBlock)
                        GraphicsHelpers.DrawMarkupText(pGr, pWork.BuildMarkup(), UiFonts.UiFont11, pWork.GetOffsetBoundsSized(5, Me.Disp.Height - 200 + (i - 1) * 16 + 22, 240, 16), pWork.GetBackColor(), pWork.Alignment, True)
                        pWork = Nothing
                    Next
                End If
            End Using
        Else
            InfoPanel.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' マップを中央に表示
    ''' </summary>
    Public Sub CenterMap()
        ' Forces district mode and rebuilds the cache before centring; a 2120 by 1260 map in a
        ' 1280 by 720 view gives MapX 420 and MapY 270. Nothing is painted here, so callers follow
        ' with MapPaint.
        ActionFlag = LabelTables.MapScale.District
        DrawAreaMap()
        MapX = MapBitmap.Width \ 2 - Disp.Width \ 2
        MapY = MapBitmap.Height \ 2 - Disp.Height \ 2
    End Sub
    ''' <summary>
    ''' フォームの再描画
    ''' </summary>
    Private Sub MapPaint()
        Using pGr As Graphics = Graphics.FromImage(Disp.Image)
            ' Only district mode paints the map; in other modes Disp is just refreshed.
            If ActionFlag = LabelTables.MapScale.District Then
                ' A fixed 1280 by 720 window is copied from the scroll offset.
                pGr.DrawImage(MapBitmap, 0, 0, New Rectangle(MapX, MapY, 1280, 720), GraphicsUnit.Pixel)
                ' Block info is drawn over the copied map, and the status bar after it, except
                ' while dragging.
                DrawBlockInfo()
                If Not MapMove Then
                    [Shared].DrawStatusBar(pGr)
                End If
            End If
        End Using
        ' Refresh makes the PictureBox show the changed image at once.
        Disp.Refresh()
    End Sub
End Class
