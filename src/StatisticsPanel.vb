' Renders a tabbed information screen: a column of clickable tab labels down the left and, to
' their right, either drawn statistics tables or a list of rows built from shared game state.
' Clicking a tab stores it in selectedTab, repaints the overlay through DrawTab and refills the
' list through ShowTabList. For the detail tabs, hovering a list row repaints DrawTab with that
' row's ID column so a picture or figures for the entry appear, and leaving the row repaints with
' no ID to clear them. The tab name strings are the key that the constructor, the drawing code and
' both row handlers share, so renaming a tab means changing every Select Case that tests it.
Option Explicit On
Imports System.Windows.Forms
Imports System.Drawing
''' <summary>
''' Panel built on ListPanelBase: it uses the inherited List, the RowHovered and RowLeft events,
''' ShowList and ResetList, and adds its own tab strip and overlay drawing.
''' </summary>
Public Class StatisticsPanel : Inherits ListPanelBase
    ''' <summary>
    ''' Tab captions in display order; a tab's index here is also the Tag of its label and the value
    ''' stored in selectedTab.
    ''' </summary>
    Private tabNames() As String
    ''' <summary>
    ''' Captions for the eleven-row summary table in DrawStatistics; the Valu array there is sized
    ''' from this and filled by position, so its order must match.
    ''' </summary>
    Private statLabels() As String
    ''' <summary>
    ''' One LabelBox per entry of tabNames, created and positioned in the constructor.
    ''' </summary>
    Private tabLabels() As LabelBox
    ''' <summary>現在のタブ</summary>
    Private currentTab As Integer
    ''' <summary>メニュー書出判別用</summary>
    Private menuState As Integer
    ''' <summary>
    ''' Index into tabNames of the tab last clicked; the row hover and row leave handlers read it to
    ''' choose what to draw.
    ''' </summary>
    Private selectedTab As Integer

    ''' <summary>
    ''' Draws one tab onto the overlay graphics. With id 0, which is the default and what RowLeft
    ''' passes, the detail tabs draw only the tab caption, because each of them leaves the Select at
    ''' once when id &lt;= 0. id_tile is not read here.
    ''' </summary>
    Private Sub DrawTab(Optional ByVal tab As Integer = 0, Optional ByVal id As Integer = 0, Optional ByVal id_tile As Integer = 0)
        ' Default anchor for detail pictures, at x 180, which is the left edge of the drawing area
        ' set by OriginX in the constructor. Some tabs move it.
        Dim lbx As Integer = 180
        Dim lby As Integer = 500
        Using g As Graphics = CreateOverlayGraphics(True, 50)

            'タブ名
            Select Case tabNames(tab)
                ' The history tabs draw their own column headers near the top, so the shared
                ' caption at (180, 30) is left off for them.
                Case "過去の統計1", "過去の統計2", "過去の統計3"
                Case Else
                    MiscTools.DrawStringSmooth(g, tabNames(tab), UiFonts.UiFont16Bold, New RectangleF(180, 30, 200, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End Select


            ' A second dispatch on the same name chooses the body; the integer passed to
            ' DrawHistory selects the header suffix (turns, seasons, years) that matches the
            ' record scope passed with it.
            Select Case tabNames(tab)
                Case "統計"
                    DrawStatistics(g)
                Case "過去の統計1"
                    DrawHistory(g, 0, LabelTables.RecordScope.TurnLog)
                Case "過去の統計2"
                    DrawHistory(g, 1, LabelTables.RecordScope.Season)
                Case "過去の統計3"
                    DrawHistory(g, 2, LabelTables.RecordScope.YearLog)
                Case "建物"
                    If id <= 0 Then Exit Select
                    ' Buildings draw lower than the other tabs, at y 460, to make room for the
                    ' 160×240 block image.
                    lby = 460

                    ' Looks up the record whose Gold and Flags, joined with an underscore, form
                    ' the key of the tile pattern image drawn over the plain block.
                    Dim tctg As SaveData = [Shared].Events.FindResearch(id)
                    g.DrawImage(CType([Shared].Images.Get("地区ブロック"), Image), lbx, lby, New Rectangle(0, 0, 160, 240), GraphicsUnit.Pixel)
                    'タイルパターン
                    g.DrawImage(CType([Shared].Images.Get(tctg.Gold & "_" & tctg.Flags), Image), lbx, lby, New Rectangle(0, 0, 160, 240), GraphicsUnit.Pixel)
                    ' The building name is placed to the right of the image and aligned with its
                    ' bottom 20 pixels: y = 460 + 240 − 20 = 680.
                    MiscTools.DrawStringSmooth(g, [Shared].Population.GetBuildingName(id), UiFonts.UiFont12, New RectangleF(lbx + 180, lby + 240 - 20, 600, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)


                Case "モンスター"
                    If id <= 0 Then Exit Select
                    ' Monster art is placed right of the list, 40 pixels past the list's left edge
                    ' plus the caption width that the text helper reports for the monster layout
                    ' name, and near the top at y 60.
                    lbx = List.Left + [Shared].Texts.TotalWidth("情報モンスター") + 40
                    lby = 60
                    Dim m As SaveRecord = [Shared].Events.FindEnemy(id)
                    ' The image key is "m" plus Slot0 padded to three digits, so Slot0 = 7 gives
                    ' "m007". The source square is Slot8 × 100 pixels on a side, so Slot8 = 2
                    ' copies a 200×200 region.
                    g.DrawImage(CType([Shared].Images.Get("m" & m.Slot0.ToString("000")), Image), lbx, lby, New Rectangle(0, 0, m.Slot8 * 100, m.Slot8 * 100), GraphicsUnit.Pixel)
                Case "財宝"
                    If id <= 0 Then Exit Select
                    ' An empty 56×56 frame is drawn first, and the 50×50 treasure icon is then
                    ' inset by 3 pixels so the frame shows around it.
                    g.DrawImage(CType([Shared].Images.Get("枠空欄"), Image), lbx, lby, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    With [Shared].Events.FindEffect(id)
                        g.DrawImage(CType([Shared].Images.Get("ti" & (.FirstValue).ToString("000")), Image), lbx + 3, lby + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                    End With
                Case "商品", "レシピ", "生産物", "改善生産"
                    If id <= 0 Then Exit Select
                    '商品枠
                    g.DrawImage(CType([Shared].Images.Get("枠特産品"), Image), lbx, lby, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    ' Goods-like tabs share a frame and an icon keyed by "t" plus the record Id
                    ' padded to three digits. Only レシピ and 商品 add text beside the icon, at x + 60.
                    With [Shared].Events.FindFaction(id)


                        g.DrawImage(CType([Shared].Images.Get("t" & (.Id).ToString("000")), Image), lbx + 3, lby + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        If tabNames(tab) = "レシピ" Then
                            ' Recipe figures are stacked in three 20-pixel rows: price, production
                            ' cost, then the sold count taken from Stats for this id.
                            MiscTools.DrawTextWithOutline(g, "値段" & .Value4, UiFonts.UiFont14, 0, lbx + 60, lby, 150, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                            MiscTools.DrawTextWithOutline(g, "生産コスト " & .Value18, UiFonts.UiFont14, 0, lbx + 60, lby + 20, 150, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                            MiscTools.DrawTextWithOutline(g, "売却数 " & [Shared].Stats.GetCount(id), UiFonts.UiFont14, 0, lbx + 60, lby + 40, 150, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                        ElseIf tabNames(tab) = "商品" Then
                            ' Value19 is read as a goods category. Cannons show power, range and
                            ' shot from the equipment record with the same Id, carriages show a
                            ' seat count, and any other category adds no text.
                            Select Case CType(.Value19, LabelTables.GoodsCategory)
                                Case LabelTables.GoodsCategory.Cannon
                                    Dim というか As QuadStatRecord = [Shared].Events.FindEquipment(.Id)
                                    Dim str As String = "威力" & というか.Value2 & " 距離" & というか.Value3 & " 弾" & というか.Value4
                                    MiscTools.DrawTextWithOutline(g, str, UiFonts.UiFont14, 0, lbx + 60, lby, 250, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                                Case LabelTables.GoodsCategory.Carriage
                                    Dim str As String = "席" & [Shared].Stats.GetSeatsForType(.Id)
                                    MiscTools.DrawTextWithOutline(g, str, UiFonts.UiFont14, 0, lbx + 60, lby, 250, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                            End Select
                        End If
                    End With
                Case "馬車馬"
                    If id <= 0 Then Exit Select
                    ' Horse and trade details are drawn by ScreenPainter at the default anchor
                    ' (180, 500).
                    ScreenPainter.DrawHorseBreedingInfo(g, id, lbx, lby)

                Case "交易"
                    If id <= 0 Then Exit Select
                    ScreenPainter.DrawInventoryItems(g, id, lbx, lby)

                Case "陣形"
                    ' Formation text is drawn only for a positive id, in the same way as the other
                    ' tabs' id <= 0 guard.
                    If 0 < id Then
                        MiscTools.DrawTextWithOutline(g, [Shared].Military.GetLineRankText(id), UiFonts.UiFont14, 0, lbx + 0, lby + 0, 450, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                    End If

            End Select
        End Using
        ' Refresh is called after the Using block has disposed the graphics, so the repaint
        ' happens once drawing on the overlay is complete.
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' Draws the summary view: an eleven-row table of totals at the top left, a five-column revenue
    ''' grid under it, and two eleven-row counter tables to the right. Every row pitch is Lso +
    ''' TitleLs = 22 pixels.
    ''' </summary>
    Private Sub DrawStatistics(ByRef g As Graphics)
        Dim clm As New Collection
        ' Sized from statLabels, so the eleven slots 0–10 below must stay in the same order as
        ' those captions. Integers are stored here as strings.
        Dim Valu(statLabels.Count - 1) As String

        Valu(0) = [Shared].Stats.CountAvailable()
        Valu(1) = [Shared].Kingdom.CountFullyBuilt()
        Valu(2) = [Shared].Kingdom.CountUnvisitedRegions()
        Valu(3) = [Shared].Military.CountInjuredMembers()

        Valu(4) = [Shared].Player.KingdomPoints
        Valu(5) = [Shared].Player.Artisans
        Valu(6) = [Shared].Player.Farmers
        Valu(7) = [Shared].Player.Merchants


        Valu(8) = [Shared].Kingdom.CountWorkedPlots()
        Valu(9) = [Shared].Population.CountActiveBuildings()
        Valu(10) = [Shared].Population.SumBuildingLevels()


        ' Row i of the top table sits at y = 60 + 22i, with its caption in a 140-pixel box and its
        ' value right-aligned in the next 140. For example, i = 3 gives y 126, with the underline
        ' at 144 running 280 pixels.
        Dim Xnow As Integer = 180

        Dim Ynow As Integer = 60
        Dim Lsi As Integer = 140
        Dim Lso As Integer = 18

        Dim TitleLs As Integer = 4
        Dim TitleL As Integer = 140

        For i As Integer = 0 To statLabels.Count - 1

            MiscTools.DrawStringSmooth(g, statLabels(i), UiFonts.UiFont12, New RectangleF(Xnow, Ynow + i * (Lso + TitleLs), Lsi, Lso), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            MiscTools.DrawStringSmooth(g, Valu(i), UiFonts.UiFont12, New RectangleF(Xnow + Lsi, Ynow + i * (Lso + TitleLs), TitleL, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            g.DrawLine(Pens.White, New Point(Xnow, Ynow + i * (Lso + TitleLs) + Lso), New Point(Xnow + (Lsi + TitleL), Ynow + i * (Lso + TitleLs) + Lso))
        Next
        ' The revenue grid starts 20 pixels below the top table: 60 + 22 × 11 + 20 = 322 with the
        ' current eleven captions.
        Dim ynext As Integer = Ynow + (Lso + TitleLs) * statLabels.Count + 20
        ' RS maps display rows to metric indices. Rows 0–10 map to themselves, rows 11–13 show
        ' metrics 12–14, and row 14 shows metric 11, so metric 11 appears last. The fixed
        ' assignments need GetSetting66() to be at least 14, or RS(14) falls outside the array.
        Dim RS([Shared].Catalog.GetSetting66()) As Integer
        For i As Integer = 0 To 10
            RS(i) = i
        Next
        RS(11) = 12
        RS(12) = 13
        RS(13) = 14
        RS(14) = 11
        Dim tvalu As String

        For row As Integer = 0 To [Shared].Catalog.GetSetting66()
            tvalu = [Shared].Catalog.GetRevenueMetricLabel(CType(RS(row), LabelTables.RevenueMetric))

            ' Metric captions sit one row below the column headers, at 20 + ynext + 22 × row. The
            ' underline spans the caption plus five 140-pixel value columns (140 + 700).
            MiscTools.DrawStringSmooth(g, tvalu, UiFonts.UiFont12, New RectangleF(Xnow, 20 + ynext + row * (Lso + TitleLs), Lsi, Lso), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            g.DrawLine(Pens.White, New Point(Xnow, 20 + ynext + row * (Lso + TitleLs) + Lso), New Point(Xnow + (Lsi + TitleL * 5), 20 + ynext + row * (Lso + TitleLs) + Lso))

        Next
        ' Xlast counts value columns from 0 to 4. Column n starts at x = 180 + 140 + 140n, so the
        ' fifth column, total, starts at 880.
        Dim Xlast As Integer = 0

        ''前ターン
        MiscTools.DrawStringSmooth(g, "前ターンの売上", UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * Xlast, ynext, Lsi, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)

        ' The previous-turn column reads entry 1 of the per-turn log. The other columns read entry
        ' 0 of the turn-best, season, season-best and total records.
        With CType([Shared].Player.FindStatRecord(LabelTables.RecordScope.TurnLog, 1), CounterArray)
            For row As Integer = 0 To [Shared].Catalog.GetSetting66()
                ' Each cell reads the counter for the mapped metric RS(row), not for row itself,
                ' so the rows follow the reordering above.
                tvalu = .Arms(RS(row))
                MiscTools.DrawStringSmooth(g, tvalu, UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * Xlast, 20 + ynext + row * (Lso + TitleLs), Lsi, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                .Arms(RS(row)) = CType(tvalu, Integer)
            Next
        End With

        ''ターン最高
        Xlast += 1
        MiscTools.DrawStringSmooth(g, "ターンベスト", UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * Xlast, ynext, Lsi, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)

        Dim TB As CounterArray = CType([Shared].Player.FindStatRecord(LabelTables.RecordScope.TurnBest, 0), CounterArray)
        For row As Integer = 0 To [Shared].Catalog.GetSetting66()
            tvalu = TB.Arms(RS(row))
            MiscTools.DrawStringSmooth(g, tvalu, UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * Xlast, 20 + ynext + row * (Lso + TitleLs), Lsi, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            TB.Arms(RS(row)) = CType(tvalu, Integer)
        Next


        ''季節
        Xlast += 1
        MiscTools.DrawStringSmooth(g, "季節の売上", UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * Xlast, ynext, Lsi, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)
        With CType([Shared].Player.FindStatRecord(LabelTables.RecordScope.Season, 0), CounterArray)
            For row As Integer = 0 To [Shared].Catalog.GetSetting66()
                tvalu = .Arms(RS(row))
                MiscTools.DrawStringSmooth(g, tvalu, UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * Xlast, 20 + ynext + row * (Lso + TitleLs), Lsi, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                .Arms(RS(row)) = CType(tvalu, Integer)
            Next
        End With

        ''季節最高
        Xlast += 1
        MiscTools.DrawStringSmooth(g, "季節ベスト", UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * Xlast, ynext, Lsi, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)
        With CType([Shared].Player.FindStatRecord(LabelTables.RecordScope.SeasonalEach, 0), CounterArray)
            For row As Integer = 0 To [Shared].Catalog.GetSetting66()
                tvalu = .Arms(RS(row))
                MiscTools.DrawStringSmooth(g, tvalu, UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * Xlast, 20 + ynext + row * (Lso + TitleLs), Lsi, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                .Arms(RS(row)) = CType(tvalu, Integer)
            Next
        End With

        ''総合計

        Xlast += 1
        MiscTools.DrawStringSmooth(g, "総合計", UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * Xlast, ynext, Lsi, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)
        With CType([Shared].Player.FindStatRecord(LabelTables.RecordScope.Total, 0), CounterArray)
            For row As Integer = 0 To [Shared].Catalog.GetSetting66()
                tvalu = .Arms(RS(row))
                MiscTools.DrawStringSmooth(g, tvalu, UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * Xlast, 20 + ynext + row * (Lso + TitleLs), Lsi, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                .Arms(RS(row)) = CType(tvalu, Integer)
            Next
        End With


        ' Captions for the two right-hand tables. keika and keika2 are sized from these arrays and
        ' filled by position, so a caption and its value share an index.
        Dim Tel As String() = {"ユニット編成数", "戦闘回数", "総与ダメージ", "総被ダメージ", "奇襲した回数", "不意打ちされた回数", "不意打ちを防いだ回数", "隠密pt", "モンスター撃破数", "全滅した回数", "空腹で探索した回数"}
        Dim Tel2 As String() = {"タイル探索回数", "迷宮探索回数", "食料発見", "食料ロスト", "罠発見後、回避数", "罠発動数", "罠発動後、回避数", "移動pt", "休息pt", "発見した財宝数", "総迷宮踏破数"}

        Dim keika() As Integer = New Integer(Tel.Count - 1) {}
        Dim keika2() As Integer = New Integer(Tel2.Count - 1) {}


        ' Most values come from numbered Military counters, and the index order does not follow
        ' the caption order: caption 0 takes counter 14 and caption 1 takes counter 10. A few rows
        ' instead use aggregate methods on Military.
        keika(1) = [Shared].Military(10)
        keika(0) = [Shared].Military(14)
        keika(2) = [Shared].Military(0)
        keika(3) = [Shared].Military(1)
        keika(4) = [Shared].Military(6)
        keika(5) = [Shared].Military(2)
        keika(6) = [Shared].Military(17)
        keika(7) = [Shared].Military(3)
        keika(8) = [Shared].Military.SumCatalogCounts()
        keika(9) = [Shared].Military(15)
        keika(10) = [Shared].Military(16)

        keika2(0) = [Shared].Military(12)
        keika2(1) = [Shared].Military.SumMemberCount()
        keika2(2) = [Shared].Military(4)
        keika2(3) = [Shared].Military(5)
        keika2(4) = [Shared].Military(7)
        keika2(5) = [Shared].Military(13)
        keika2(6) = [Shared].Military(8)

        keika2(7) = [Shared].Military(11)
        keika2(8) = [Shared].Military(9)
        keika2(9) = [Shared].Military.CountCollectedTreasures()
        keika2(10) = [Shared].Military.SumInjuredMembers()

        ' Layout of the right-hand tables: Tel2 starts at x = 180 + 140 + 140 + 20 = 480, and Tel
        ' starts at 480 + 260 + 20 = 760. Each is 260 pixels wide and uses the same 22-pixel rows
        ' from y 60 as the top table.
        Dim temploc2 As Integer = 20
        Dim temploc3 As Integer = Xnow + Lsi + TitleL + temploc2

        Dim temploc4 As Integer = 260
        Dim temploc5 As Integer = temploc3 + temploc4 + temploc2


        For i As Integer = 0 To Tel2.Count - 1
            MiscTools.DrawStringSmooth(g, Tel2(i), UiFonts.UiFont12, New RectangleF(temploc3, Ynow + i * (Lso + TitleLs), temploc4, Lso), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            ' Caption and value share one 260-pixel box. The caption is aligned Near (left) and
            ' the value Far (right), so both sit on the same line.
            MiscTools.DrawStringSmooth(g, keika2(i), UiFonts.UiFont12, New RectangleF(temploc3, Ynow + i * (Lso + TitleLs), temploc4, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)

            g.DrawLine(Pens.White, New Point(temploc3, Ynow + i * (Lso + TitleLs) + Lso), New Point(temploc3 + temploc4, Ynow + i * (Lso + TitleLs) + Lso))
        Next
        For i As Integer = 0 To Tel.Count - 1
            MiscTools.DrawStringSmooth(g, Tel(i), UiFonts.UiFont12, New RectangleF(temploc5, Ynow + i * (Lso + TitleLs), temploc4, Lso), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            MiscTools.DrawStringSmooth(g, keika(i), UiFonts.UiFont12, New RectangleF(temploc5, Ynow + i * (Lso + TitleLs), temploc4, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)

            g.DrawLine(Pens.White, New Point(temploc5, Ynow + i * (Lso + TitleLs) + Lso), New Point(temploc5 + temploc4, Ynow + i * (Lso + TitleLs) + Lso))
        Next


    End Sub
    ''' <summary>
    ''' Draws twelve past records for one scope in two stacked blocks of six columns: entries 1–6 on
    ''' top and 7–12 below. 経過年 picks the header suffix from Tri, and must be 0, 1 or 2.
    ''' </summary>
    Private Sub DrawHistory(ByRef g As Graphics, ByVal 経過年 As Integer, ByVal 期間 As LabelTables.RecordScope)

        Dim Xnow As Integer = 180
        Dim Ynow As Integer = 30
        Dim Lsi As Integer = 140
        Dim Lso As Integer = 18

        Dim TitleLs As Integer = 4
        Dim TitleL As Integer = 140

        ' A header is the entry number followed by the suffix, so entry 3 with 経過年 = 1 reads
        ' "3季節前".
        Dim Tri As String() = {"ターン前", "季節前", "年前"}

        ' Uses the same row-to-metric reordering as DrawStatistics and has the same need for
        ' GetSetting66() to be at least 14.
        Dim RS([Shared].Catalog.GetSetting66()) As Integer

        For i As Integer = 0 To 10
            RS(i) = i
        Next
        RS(11) = 12
        RS(12) = 13
        RS(13) = 14
        RS(14) = 11


        Dim tvalu As String

        For row As Integer = 0 To [Shared].Catalog.GetSetting66()

            tvalu = ([Shared].Catalog.GetRevenueMetricLabel(CType(RS(row), LabelTables.RevenueMetric)))
            MiscTools.DrawStringSmooth(g, tvalu, UiFonts.UiFont12, New RectangleF(Xnow, Ynow + row * (Lso + TitleLs), Lsi, Lso), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            ' The underline spans the caption plus six 140-pixel columns and a 10-pixel margin:
            ' 140 + 840 + 10 = 990.
            g.DrawLine(Pens.White, New Point(Xnow, Ynow + row * (Lso + TitleLs) + Lso), New Point(Xnow + (Lsi + TitleL * 6) + 10, Ynow + row * (Lso + TitleLs) + Lso))
        Next
        For ixnow As Integer = 1 To 6
            ''前ターン
            tvalu = CStr(ixnow) & Tri(経過年)
            ' Top headers sit 20 pixels above the first row, at y 10, where DrawTab leaves out the
            ' shared tab caption for these tabs.
            MiscTools.DrawStringSmooth(g, tvalu, UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * (ixnow - 1), Ynow - 20, TitleL, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)

            With CType([Shared].Player.FindStatRecord(期間, ixnow), CounterArray)
                For row As Integer = 0 To [Shared].Catalog.GetSetting66()
                    tvalu = .Arms(RS(row))
                    MiscTools.DrawStringSmooth(g, tvalu, UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * (ixnow - 1), Ynow + row * (Lso + TitleLs), TitleL, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                    .Arms(RS(row)) = CType(tvalu, Integer)
                Next
            End With

        Next
        ' The lower block starts 30 pixels below the upper rows. With GetSetting66() = 14, that
        ' gives 30 + 22 × 14 + 30 = 368.
        Dim ynext As Integer = Ynow + (Lso + TitleLs) * [Shared].Catalog.GetSetting66() + 30
        For row As Integer = 0 To [Shared].Catalog.GetSetting66()

            tvalu = [Shared].Catalog.GetRevenueMetricLabel(CType(RS(row), LabelTables.RevenueMetric))
            MiscTools.DrawStringSmooth(g, tvalu, UiFonts.UiFont12, New RectangleF(Xnow, 20 + ynext + row * (Lso + TitleLs), Lsi, Lso), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            g.DrawLine(Pens.White, New Point(Xnow, 20 + ynext + row * (Lso + TitleLs) + Lso), New Point(Xnow + (Lsi + TitleL * 6) + 10, 20 + ynext + row * (Lso + TitleLs) + Lso))
        Next

        For ixnow As Integer = 7 To 12
            ''前ターン
            Dim ctr As Integer = ixnow - 7
            tvalu = CStr(ixnow) & Tri(経過年)
            MiscTools.DrawStringSmooth(g, tvalu, UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * (ctr), ynext, TitleL, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)

            With CType([Shared].Player.FindStatRecord(期間, ixnow), CounterArray)
                For row As Integer = 0 To [Shared].Catalog.GetSetting66()
                    tvalu = .Arms(RS(row))
                    MiscTools.DrawStringSmooth(g, tvalu, UiFonts.UiFont12, New RectangleF(Xnow + Lsi + TitleL * (ctr), 20 + ynext + row * (Lso + TitleLs), TitleL, Lso), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                    .Arms(RS(row)) = CType(tvalu, Integer)
                Next
            End With

        Next


    End Sub

    ''' <summary>メニュー</summary>
    Private Sub ShowTabList(ByVal Tabnumber As Integer)

        ' The list is hidden first and shown again only if the selected tab produces rows, so a
        ' tab without rows never leaves the previous tab's list on screen.
        List.Visible = False

        Dim 設定名 As String = ""
        Dim Textlist As New ArrayList

        ' The column layout name is "情報" plus the tab name, except for tabs that draw their
        ' content instead of listing it.
        Select Case tabNames(Tabnumber)
            Case "統計", "過去の統計1", "過去の統計2"
            Case Else
                設定名 = "情報" & tabNames(Tabnumber)

        End Select


        Select Case tabNames(Tabnumber)
            Case "都市"
                Textlist = [Shared].Player.GetAllRegionRows()
            Case "馬車馬"
                Textlist = [Shared].Turns.BuildHorseMenu(HorseRanch.HorseFilter.AllAlive, 0, 0, 0, 0, 0, HorseRanch.ListOption.Default)

            Case "交易"
                Textlist = [Shared].Stats.GetContractList()
            Case "商品"
                Textlist = [Shared].Stats.GetProductDetails()

            Case "陣形"
                Textlist = [Shared].Military.BuildSkillMenu(1, 0)
            Case "財宝"
                Textlist = [Shared].Military.BuildTreasureMenu()

            Case "建物"
                Textlist = [Shared].Population.BuildFacilityReport()

            Case "レシピ"
                Textlist = [Shared].Stats.GetRecipeList()
            Case "迷宮"
                Textlist = [Shared].Military.BuildMemberReport()
            Case "モンスター"
                Textlist = [Shared].Military.BuildCatalogMenu()

            Case "建物売上"
                Textlist = [Shared].Population.BuildIdleList()

            Case "商品売上"
                Textlist = [Shared].Stats.GetInventoryList()


            Case "生産物"
                Textlist = [Shared].Stats.GetProductList()
            Case "改善生産"
                Textlist = [Shared].Kingdom.GetOutputSummary()
            Case "維持費"
                ' Upkeep is the only tab here that hands the same ArrayList instance to two calls
                ' instead of taking a returned list.
                [Shared].Population.BuildUpkeepReport(Textlist)
                [Shared].Kingdom.AddUpkeepRows(Textlist)
            Case "長期契約"
                Textlist = [Shared].Stats.GetTaskList()

            Case "シナリオ"
                Textlist = [Shared].Player.GetAchievementRows()

        End Select

        ' An empty layout name ends the method, so the tabs excluded above never call ShowList. A
        ' tab with no Case here keeps an empty list and fails the count check.
        If 設定名 = "" Then Exit Sub
        If 0 < Textlist.Count Then
            MyClass.ShowList(Textlist, [Shared].Texts.GetColumnLayout(設定名))
        End If

    End Sub
    ''' <summary>
    ''' Resets the panel to the first tab: it clears the list, draws tab 0 with no id, and asks
    ''' every tab label to redraw.
    ''' </summary>
    Public Overloads Sub RefreshAll()

        currentTab = 0

        MyClass.ResetList()
        DrawTab()
        For i As Integer = 0 To tabNames.Count - 1
            tabLabels(i).Redraw()
        Next

    End Sub
    ''' <summary>
    ''' Builds the tab strip and fixes the drawing origin at (180, 60), right of the labels.
    ''' </summary>
    Public Sub New(ByVal 親Picture As System.Windows.Forms.PictureBox)
        MyBase.New(親Picture, "", "")

        tabNames = New String() {"統計", "過去の統計1", "過去の統計2", "過去の統計3", "都市", "馬車馬", "交易", "商品", "レシピ", "生産物", "改善生産", "長期契約", "陣形", "迷宮", "モンスター", "財宝", "建物", "建物売上", "商品売上", "維持費", "シナリオ"}
        statLabels = New String() {"レシピ数", "探索完了タイル数", "探索完了エリア数", "迷宮踏破数", "獲得王国ポイント", "獲得資源", "獲得馬車馬数", "馬車馬配合数", "改善数", "建物数", "合計建物レベル"}
        ReDim tabLabels(tabNames.Count - 1)
        selectedTab = 0
        List.RowHeight = 20
        For row As Integer = 0 To tabNames.Count - 1

            tabLabels(row) = New LabelBox
            With tabLabels(row)
                ' Tab labels are 120×20, placed every 30 pixels from y 60, at x 20, which leaves x
                ' 180 onward for drawing.
                .Location = New Point(20, 60 + row * 30)
                .Size = New Size(120, 20)
                .LabelText = tabNames(row)
                ' The tab index is stored in Tag so the shared click handler can tell which label
                ' was clicked.
                .Tag = row
                AddHandler .MouseClick, AddressOf TabLabel_MouseClick
                Me.Controls.Add(tabLabels(row))
            End With

        Next row

        OriginX = 180
        OriginY = 60
        ' The inherited OK button is hidden, and nothing in this panel shows it again.
        OkButton.Visible = False

        GraphicsHelpers.AddTextBlock(_messages, "情報", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
    End Sub
    ''' <summary>
    ''' Handles clicks on any tab label. The cast to PictureBox means LabelBox must derive from
    ''' PictureBox, or the cast throws. Tag is converted implicitly from Object to Integer.
    ''' </summary>
    Private Sub TabLabel_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim tabnumber As Integer = CType(sender, PictureBox).Tag

        List.Visible = False

        ' selectedTab is set before drawing so that later row hover and leave events refer to this
        ' tab.
        selectedTab = tabnumber
        DrawTab(tabnumber)
        ShowTabList(tabnumber)
    End Sub

    ''' <summary>
    ''' When the pointer leaves a row on a detail tab, the tab is redrawn with id 0, which clears
    ''' the picture or figures shown on hover.
    ''' </summary>
    Private Sub Me_RowLeft() Handles MyBase.RowLeft

        Dim 選択タブ名 As String = tabNames(selectedTab)
        Select Case 選択タブ名
            Case "建物", "モンスター", "財宝", "商品", "レシピ", "馬車馬", "交易", "生産物", "改善生産", "陣形"


                DrawTab(selectedTab)

        End Select
    End Sub
    ''' <summary>
    ''' On hover over a row of a detail tab, reads that row's "ID" column and redraws the tab with
    ''' it. The tab list here matches the tabs whose DrawTab branch uses id.
    ''' </summary>
    Private Sub Me_RowHovered(ByVal sender As Integer, ByVal e As Integer) Handles MyBase.RowHovered

        Dim 選択タブ名 As String = tabNames(selectedTab)
        Select Case 選択タブ名
            Case "建物", "モンスター", "財宝", "商品", "レシピ", "馬車馬", "交易", "生産物", "改善生産", "陣形"


                ' The ID cell is converted with CInt, so it must hold a numeric value. DrawTab
                ' treats zero or less as "nothing to show".
                Dim id As Integer = CInt(List.GetCellByHeader(e, "ID"))
                DrawTab(selectedTab, id)

        End Select
    End Sub
End Class
