''' <summary>
''' Draws one map area as a grid of tiles into the bitmap of a full-window PictureBox, and turns
''' mouse and key input on it into unit orders. The area shown is [Shared].Kingdom.CurrentMapId:
''' EnterArea sets it, clears the selection and calls DrawMap, and actions and dismissed side panels
''' lead back to DrawMap or EnterArea. Hovering over a tile selects it and shows action icons, move
''' icons, a unit tip and tile text; clicks on those icons run ActionIcon_MouseClick or
''' MoveIcon_MouseClick. A long left drag enters a neighbouring area, and a right click or the
''' return label hides the screen and raises Cancelled. isBusy drops input during exploration and
''' the cannon animation.
''' </summary>
Public Class MapScreen
    Private WithEvents Disp As PictureBox
    Private Const ChipSize As Integer = 60        'チップの大きさ
    Private Const TileWidth As Integer = 130
    Private Const TileHeight As Integer = 120
    Private Const ImprovementIconSize As Integer = 10 '改善配置アイコンサイズ
    Private Const ObjectIconSize As Integer = 10 'オブジェクト配置アイコンサイズ
    Private Const UnitIconSize As Integer = 20 'ユニット配置アイコンサイズ
    Private Const ToolbarMargin As Integer = 5  'ツールバー余白
    ''' <summary>
    ''' Each tile column takes 140 px, a 130 px tile plus a 10 px gap, so the grid ends 20 px from
    ''' the right of a 1280 px wide canvas. With ReadCounter3 = 7 columns this gives 1280 - 980 - 20
    ''' = 280. The left-hand controls built in New take their width from it as mapLeft - 50.
    ''' </summary>
    Private mapLeft As Integer = 1280 - 140 * [Shared].Events.ReadCounter3() - 20
    ''' <summary>
    ''' VB takes ReadCounter2 times ReadCounter3 as the upper bound, so there is one slot per tile
    ''' plus slot 0. Tiles are numbered from 1, slot 0 is never filled, and every loop over tiles
    ''' runs from 1 to Count - 1. Both counters are read when the field initialises, before New
    ''' runs, so they must already hold the grid size when MapScreen is built.
    ''' </summary>
    Private tilePositions([Shared].Events.ReadCounter2() * [Shared].Events.ReadCounter3()) As Point
    ''' <summary>
    ''' Number of the tile under the pointer, or 0 for none. MouseMove sets it, EnterArea and
    ''' FireCannon reset it to 0, and the action handlers and DrawTileInfo read it.
    ''' </summary>
    Private selectedTile As Integer = 0 '選択エリア
    ''' <summary>
    ''' Set by a left MouseDown and cleared by MouseUp. While it is set, MouseMove skips tile
    ''' hit-testing, so the selection stays on the tile where the drag began. dragStart holds the
    ''' press point that MouseUp measures the drag from.
    ''' </summary>
    Private isLeftDragging As Boolean = False '左ドラック中
    Private dragStart As New Point(0, 0)
    ''' <summary>
    ''' Four round move buttons, one per LabelTables.Direction value 0 to 3. Each Tag holds its
    ''' index, which MoveIcon_MouseClick casts straight back to a Direction.
    ''' </summary>
    Private moveIcons(3) As PictureBox '移動アイコン
    ''' <summary>
    ''' Six round action buttons. The LabelTables.UnitAction each one shows is kept in the matching
    ''' slot of actionIconTypes. A type of 0 marks a hidden slot, and the hover handlers do nothing
    ''' for it.
    ''' </summary>
    Private actionIcons(5) As PictureBox
    Private actionIconTypes(5) As Integer
    ''' <summary>
    ''' True while an exploration or the cannon animation runs. HandleKey and the Disp mouse
    ''' handlers return early while it is set; the mouse handlers first make one
    ''' Application.DoEvents call.
    ''' </summary>
    Private isBusy As Boolean = False
    ''' <summary>
    ''' Five buttons each for exploration and battle speed. Their Tag, 0 to 4, is written to
    ''' PrimaryResource or SecondaryResource when clicked.
    ''' </summary>
    Private exploreSpeedButtons(4) As OverlayPictureBox
    Private battleSpeedButtons(4) As OverlayPictureBox
    Private WithEvents lbCity As LabelBox
    Private WithEvents pbUnitTips As PictureBox
    Private pbDescription As PictureBox
    Private pbTileInfo As PictureBox
    Private WithEvents fTest As ListPanelBase
    ''' <summary>
    ''' Holds the InputDialog while ShowMessage or ShowChoiceDialog has one open, and is Nothing
    ''' otherwise. This is how HandleKey knows to pass keys to the dialog.
    ''' </summary>
    Private dialog As InputDialog
    Private WithEvents fImprovement As ImprovementPanel
    Private WithEvents fProduct As ProductionPanel
    Private WithEvents fStarting As DeploymentPanel
    Private WithEvents fEquipCannon As CannonPanel
    Private WithEvents fSearch As MapScreen2
    Private WithEvents fContract As ContractPanel
    ''' <summary>
    ''' Four capture option labels. The clicked label's Tag, 0 to 3, is stored in Config("catch").
    ''' UpdateCatchOptions highlights the stored option, and Explore reads it when a horse is found.
    ''' </summary>
    Private catchOptionLabels(3) As LabelBox
    ''' <summary>
    ''' These names are indexed by the policy value from GetMemberKind and by the choice list in
    ''' SelectCapturePolicy, so their order defines the stored values 0 to 2.
    ''' </summary>
    Private capturePolicyNames() As String = {"厩舎に運ぶ", "空いてたら運ぶ", "厩舎に運ばない"}
    ''' <summary>
    ''' DrawMap calls ResetSelectionAndDraw on it after every repaint, and its TargetSelected event
    ''' enters the chosen area.
    ''' </summary>
    Private WithEvents cMap As BoardView
    ''' <summary>
    ''' HideScreen raises Cancelled. FireStarted and FireFinished bracket the cannon animation and
    ''' the opening and closing of the exploration panel fSearch.
    ''' </summary>
    Public Event Cancelled As CancelHandler
    Public Event FireStarted As FireStartHandler
    Public Event FireFinished As FireEndHandler
    ''' <summary>
    ''' Keyboard commands for the map. Handled is set before anything else, so the key is consumed
    ''' even when isBusy drops it or an open dialog takes it. Space or N asks SelectActiveUnit for
    ''' an area and tile and enters that area, closing the screen when the area is 0. B and V only
    ''' move the cursor inside the current area. J, H and M enter the area and tile that the
    ''' matching Find call reports.
    ''' </summary>
    Public Sub HandleKey(e As KeyEventArgs)
        e.Handled = True
        If isBusy = False Then
            If dialog IsNot Nothing Then
                dialog.SuppressKey(e)
            Else
                Select Case e.KeyCode
                    Case Keys.Space, Keys.N
                        Dim tile As Integer = 0
                        ' tile is handed over as a variable and then passed to EnterArea. If it is
                        ' still 0 there, EnterArea enters the area without moving the cursor.
                        Dim area As Integer = [Shared].Military.SelectActiveUnit(tile)
                        If area > 0 Then
                            EnterArea(area, tile)
                        Else
                            HideScreen()
                        End If
                    Case Keys.B
                        ' B moves the cursor to the tile GetUnitIdByLine reports for the current
                        ' area, and does nothing when that is 0. The area itself never changes.
                        Dim unitTile As Integer = [Shared].Military.GetUnitIdByLine([Shared].Kingdom.CurrentMapId)
                        If unitTile > 0 Then
                            MoveCursorToTile(unitTile)
                        End If
                    Case Keys.J
                        Dim area As Integer = 0
                        Dim tile As Integer = 0
                        ' A false result closes the screen; H and M follow the same rule with FindRepairTarget
                        ' and FindWorkTarget.
                        If [Shared].Kingdom.FindFarmTarget(area, tile) Then
                            EnterArea(area, tile)
                        Else
                            HideScreen()
                        End If
                    Case Keys.H
                        Dim area As Integer = 0
                        Dim tile As Integer = 0
                        If [Shared].Kingdom.FindRepairTarget(area, tile) Then
                            EnterArea(area, tile)
                        Else
                            HideScreen()
                        End If
                    Case Keys.M
                        Dim area As Integer = 0
                        Dim tile As Integer = 0
                        If [Shared].Kingdom.FindWorkTarget(area, tile) Then
                            EnterArea(area, tile)
                        Else
                            HideScreen()
                        End If
                    Case Keys.V
                        Dim eventId As Integer = [Shared].Military.CurrentUnitId
                        If eventId > 0 Then
                            ' ctlrow and ctlcol start at 0, and both must come back positive from
                            ' FindPlotCoordinates before the area is compared.
                            Dim ctlrow As Integer
                            Dim ctlcol As Integer
                            [Shared].Kingdom.FindPlotCoordinates(eventId, ctlrow, ctlcol)
                            If ctlrow > 0 AndAlso ctlcol > 0 Then
                                ' The first value from FindPlotCoordinates is compared with the current area, so
                                ' the cursor only jumps when the target is in the displayed area.
                                ' Otherwise the key does nothing.
                                If ctlrow = [Shared].Kingdom.CurrentMapId Then
                                    MoveCursorToTile(ctlcol)
                                End If
                            End If
                        End If
                End Select
            End If
        End If
    End Sub
    ''' <summary>
    ''' Cancelled is raised before anything is hidden. pbUnitTips is a child of the outer PictureBox
    ''' p rather than of Disp, so hiding Disp alone would leave it showing. pbTileInfo and the icons
    ''' are children of Disp and are hidden with it.
    ''' </summary>
    Private Sub HideScreen()
        RaiseEvent Cancelled()
        Disp.Visible = False
        Disp.Enabled = False
        pbDescription.Visible = False
        pbUnitTips.Visible = False
    End Sub
    ''' <summary>
    ''' Repaints the whole current area into Disp.Image. It draws the area background, then makes
    ''' one pass over the tiles for each tile's picture and overlays, then draws the road markers on
    ''' the area edges, the status bar and the captions of the left-hand controls. Later drawing
    ''' lands on top. ShowUnitTips, DrawTileInfo and ShowActionDescription copy pixels out of this
    ''' bitmap for their backgrounds, so they show whatever DrawMap last painted.
    ''' </summary>
    Private Sub DrawMap()
        Using gr As Graphics = Graphics.FromImage(Disp.Image)
            ' The area record from FindUnit supplies Speed, which GetTerrainLabel turns into the
            ' background image key. The background is copied from the image's top-left corner as a
            ' region the size of Disp.
            Dim map2 As CharacterRecord = [Shared].Events.FindUnit([Shared].Kingdom.CurrentMapId)
            gr.DrawImage([Shared].Images.Get([Shared].Catalog.GetTerrainLabel(map2.Speed)), 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), GraphicsUnit.Pixel)
            ' isc1 and the level range from GetLevelRange are read once per repaint. They only
            ' feed the special product bonus further down, and that bonus is added only when isc1
            ' is above 0.
            Dim isc1 As Integer = [Shared].Population.GetMaxLevel(LabelTables.BuildingType.Workshop)
            Dim sand1 As Integer = 0
            Dim sand2 As Integer = 0
            [Shared].Kingdom.GetLevelRange(sand1, sand2)
            Dim ctlrow As Integer
            Dim ctlcol As Integer
            For ctlcnt As Integer = 1 To tilePositions.Count - 1
                Dim map As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, ctlcnt)
                Dim maptile As String = [Shared].Kingdom.GetBuildingName(map)
                ' A tile with no building name gets no picture, only a black tint of strength 50
                ' over its 130 by 120 cell.
                If maptile <> "" Then
                    gr.DrawImage([Shared].Images.Get(maptile), tilePositions(ctlcnt).X, tilePositions(ctlcnt).Y, New Rectangle(0, 0, 130, 120), GraphicsUnit.Pixel)
                Else
                    MiscTools.DrawTintedRectangle(gr, tilePositions(ctlcnt), New Size(130, 120), Color.Black, 50)
                End If
                With map
                    ' Stat05 selects a type record from FindMap. When its Value3 is positive, the
                    ' tile shows CountFourthTypeInGroup for Stat01 against that value, such as
                    ' 2/5, next to a small icon at Y + 56.
                    If .Stat05 > 0 Then
                        Dim taipu As SextetRecord = [Shared].Events.FindMap(.Stat05)
                        If taipu.Value3 > 0 Then
                            Dim str As String = [Shared].Satisfaction.CountFourthTypeInGroup(.Stat01) & "/" & taipu.Value3
                            MiscTools.DrawTextWithOutline(gr, str, UiFonts.UiFont14, 2, tilePositions(ctlcnt).X + 20, tilePositions(ctlcnt).Y + 56, 60, 25, Color.SlateBlue, Color.Yellow, StringAlignment.Near, StringAlignment.Near)
                            gr.DrawImage([Shared].Images.Get("農民"), tilePositions(ctlcnt).X + 2, tilePositions(ctlcnt).Y + 56, New Rectangle(0, 0, 18, 18), GraphicsUnit.Pixel)
                        End If
                        ' The row at Y + 76 holds the Stat21 count with its icon, or the Stat19
                        ' count only when Stat21 is 0. Stat21 wins when both are set.
                        Dim y As Integer = tilePositions(ctlcnt).Y + 76
                        If .Stat21 > 0 Then
                            gr.DrawImage([Shared].Images.Get("建設"), tilePositions(ctlcnt).X + 0, y, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
                            MiscTools.DrawTextWithOutline(gr, .Stat21, UiFonts.UiFont14, 2, tilePositions(ctlcnt).X + 20, y, 60, 25, Color.Blue, Color.LightSteelBlue, StringAlignment.Near, StringAlignment.Near)
                        ElseIf .Stat19 > 0 Then
                            gr.DrawImage([Shared].Images.Get("修理"), tilePositions(ctlcnt).X + 0, y, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
                            MiscTools.DrawTextWithOutline(gr, .Stat19, UiFonts.UiFont14, 2, tilePositions(ctlcnt).X + 20, y, 60, 25, Color.Red, Color.Orange, StringAlignment.Near, StringAlignment.Near)
                        End If
                        ' The dungeon panel needs the type's Value1 to be 7 and Stat04 to be at
                        ' least 20. Without a member id from FindMemberId, only the empty frame is
                        ' drawn.
                        If taipu.Value1 = 7 AndAlso .Stat04 >= 20 Then
                            gr.DrawImage([Shared].Images.Get("枠空欄"), tilePositions(ctlcnt).X + 0, tilePositions(ctlcnt).Y + 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                            ' This is the same FindMemberId lookup on Stat16/Stat15 that ExploreDungeon and
                            ' the capture policy action use.
                            Dim dungeonId As Integer = [Shared].Military.FindMemberId(.Stat02, .Stat16, .Stat15)
                            If dungeonId > 0 Then
                                Dim monster As SextetNamedRecord = [Shared].Events.FindTerrain(dungeonId)
                                ' The treasure picture appears only once IsTreasureCollected is
                                ' True for Value4. Its key pads the number to three digits, so
                                ' Value4 = 5 reads the image ti005.
                                If [Shared].Military.IsTreasureCollected(monster.Value4) Then
                                    gr.DrawImage([Shared].Images.Get("ti" & monster.Value4.ToString("000")), tilePositions(ctlcnt).X + 3, tilePositions(ctlcnt).Y + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                                End If
                                ' The rest of the panel places the name across the tile top and
                                ' fatigue at Y + 56 beside an icon. GetMemberRank of the monster's
                                ' Value1 goes at Y + 76, and GetMemberInjury and GetMemberLimit go
                                ' inside the 50 px icon square.
                                MiscTools.DrawTextWithOutline(gr, monster.Label, UiFonts.UiFont12, 2, tilePositions(ctlcnt).X + 3, tilePositions(ctlcnt).Y + 3, 124, 25, Color.Cyan, Color.Black, StringAlignment.Center, StringAlignment.Near)
                                gr.DrawImage([Shared].Images.Get("探検アイコン"), tilePositions(ctlcnt).X + 0, tilePositions(ctlcnt).Y + 56, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
                                MiscTools.DrawTextWithOutline(gr, [Shared].Military.GetMemberFatigue(dungeonId), UiFonts.UiFont14, 2, tilePositions(ctlcnt).X + 20, tilePositions(ctlcnt).Y + 56, 60, 25, Color.Blue, Color.LightSteelBlue, StringAlignment.Near, StringAlignment.Near)
                                gr.DrawImage([Shared].Images.Get("モンスター遭遇率"), tilePositions(ctlcnt).X + 2, tilePositions(ctlcnt).Y + 76, New Rectangle(0, 0, 18, 18), GraphicsUnit.Pixel)
                                MiscTools.DrawTextWithOutline(gr, [Shared].Military.GetMemberRank(monster.Value1), UiFonts.UiFont14, 2, tilePositions(ctlcnt).X + 20, tilePositions(ctlcnt).Y + 76, 60, 25, Color.SlateBlue, Color.Yellow, StringAlignment.Near, StringAlignment.Near)
                                MiscTools.DrawTextWithOutline(gr, [Shared].Military.GetMemberInjury(dungeonId), UiFonts.UiFont14, 2, tilePositions(ctlcnt).X + 3, tilePositions(ctlcnt).Y + 3, 50, 50, Color.LimeGreen, Color.White, StringAlignment.Near, StringAlignment.Far)
                                MiscTools.DrawTextWithOutline(gr, [Shared].Military.GetMemberLimit(dungeonId), UiFonts.UiFont14, 2, tilePositions(ctlcnt).X + 3, tilePositions(ctlcnt).Y + 3, 50, 50, Color.OrangeRed, Color.White, StringAlignment.Near, StringAlignment.Near)
                                ' GetMemberKind must return 0, 1 or 2, because the value indexes
                                ' capturePolicyNames directly.
                                MiscTools.DrawTextWithOutline(gr, "方針:" & capturePolicyNames([Shared].Military.GetMemberKind(dungeonId)), UiFonts.UiFont9, 2, tilePositions(ctlcnt).X + 3, tilePositions(ctlcnt).Y + 20, 127, 20, Color.Black, Color.YellowGreen, StringAlignment.Far, StringAlignment.Far)
                            End If
                        End If
                    End If

                    ' Stat12 is the unit on the tile. An Unacted unit with HP above 0 gets one
                    ' soldier sprite, while an Unacted unit with no HP and a resting unit share
                    ' the other.
                    If .Stat12 > 0 Then '　ユニット
                        Dim t As Integer = 100
                        Dim unittype As LabelTables.ActionState = [Shared].Military.GetUnitState(.Stat12)
                        Dim file As String = ""
                        Select Case unittype
                            Case LabelTables.ActionState.Unacted
                                If [Shared].Military.GetUnitHp(.Stat12) > 0 Then
                                    file = "兵士_5"
                                Else
                                    file = "兵士_7"
                                End If
                            Case LabelTables.ActionState.Rest
                                file = "兵士_7"
                        End Select
                        ' The 150 by 150 sprite is scaled into a 100 px square centred across the
                        ' tile at X + (130 - 100) \ 2 = X + 15. It is raised 10 px, so it reaches
                        ' above the tile's top edge.
                        gr.DrawImage([Shared].Images.Get(file), New Rectangle(tilePositions(ctlcnt).X + (130 - t) \ 2, tilePositions(ctlcnt).Y - 10, t, t), New Rectangle(0, 0, 150, 150), GraphicsUnit.Pixel)
                    End If
                    ' Progress bars appear only for Flag14 tiles below 100. The first bar is
                    ' Stat04 on a 120 px scale, so Stat04 = 45 fills Fix(120 * 45 / 100) = 54 px.
                    ' It is drawn 2 px tall at Y + 110 over a dimmed full-length track, with the
                    ' number itself in the bottom-right corner.
                    If .Flag14 = True AndAlso .Stat04 < 100 Then
                        Dim wl As Integer = 120
                        Dim ww As Integer = CInt(Fix(wl * .Stat04 / 100))
                        ' wx, wy and wz are the bar's left inset, its thickness and its top offset
                        ' inside the tile. Both bars use them.
                        Dim wx As Integer = 5
                        Dim wy As Integer = 2
                        Dim wz As Integer = 110
                        MiscTools.DrawTintedRectangle(gr, New Point(tilePositions(ctlcnt).X + wx, tilePositions(ctlcnt).Y + wz), New Size(wl, wy), Color.Black, 50)
                        Dim barColor As Color
                        barColor = Color.Aqua
                        Dim mybrush As New SolidBrush(barColor)
                        gr.FillRectangle(mybrush, New Rectangle(tilePositions(ctlcnt).X + wx, tilePositions(ctlcnt).Y + wz, ww, wy))
                        MiscTools.DrawTextWithOutline(gr, .Stat04, UiFonts.UiFont18, 2, tilePositions(ctlcnt).X + 130 - 35, tilePositions(ctlcnt).Y + 120 - 25, 35, 25, Color.White, Color.Black, StringAlignment.Far, StringAlignment.Far)

                        mybrush.Dispose()

                        ' The second bar, 4 px lower, shows GetRemainingCapacity on the same 120 px scale. Its
                        ' colour steps at 10, 30, 50 and 70, so 55 draws a purple bar of 66 px.
                        Dim kb As Integer = [Shared].Kingdom.GetRemainingCapacity(.Stat02, .Stat03)
                        ww = CInt(Fix(wl * kb / 100))

                        Select Case kb
                            Case Is >= 70
                                barColor = Color.Red
                            Case Is >= 50
                                barColor = Color.Purple
                            Case Is >= 30
                                barColor = Color.Orange
                            Case Is >= 10
                                barColor = Color.Yellow
                            Case Else
                                barColor = Color.White
                        End Select
                        MiscTools.DrawTintedRectangle(gr, New Point(tilePositions(ctlcnt).X + wx, tilePositions(ctlcnt).Y + wz + 4), New Size(wl, wy), Color.Black, 50)
                        Dim mybrush2 As New SolidBrush(barColor)
                        gr.FillRectangle(mybrush2, New Rectangle(tilePositions(ctlcnt).X + wx, tilePositions(ctlcnt).Y + wz + 4, ww, wy))
                        mybrush2.Dispose()
                    End If
                    If .Flag14 = True Then
                        ' The number at the bottom left is GetBuildCost. MoveIcon_MouseClick charges the
                        ' same value, less MoveCostDown, when a unit moves onto this tile.
                        Dim i As Integer = [Shared].Kingdom.GetBuildCost(.Stat07, .Stat17, .Stat04)
                        MiscTools.DrawTextWithOutline(gr, i, UiFonts.UiFont18, 2, tilePositions(ctlcnt).X + 5, tilePositions(ctlcnt).Y + 120 - 25, 35, 25, Color.Aqua, Color.Blue, StringAlignment.Near, StringAlignment.Far)

                    End If
                    ' isc2 is reused as the text for both the special product corner and the item
                    ' corner below.
                    Dim isc2 As String = ""
                    ' Stat23 is the tile's special product. It gets a frame and icon in the
                    ' top-left 56 px corner, Stat22 in red when positive, and the product's Value6
                    ' in the frame's far corner.
                    If .Stat23 > 0 Then
                        gr.DrawImage([Shared].Images.Get("枠特産品"), tilePositions(ctlcnt).X + 0, tilePositions(ctlcnt).Y + 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        gr.DrawImage([Shared].Images.Get([Shared].Stats.FormatCode(.Stat23)), tilePositions(ctlcnt).X + 3, tilePositions(ctlcnt).Y + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        If .Stat22 > 0 Then
                            MiscTools.DrawTextWithOutline(gr, .Stat22, UiFonts.UiFont14, 2, tilePositions(ctlcnt).X + 3, tilePositions(ctlcnt).Y + 3, 50, 50, Color.Red, Color.Orange, StringAlignment.Near, StringAlignment.Near)
                        End If

                        Dim tokusan As OctetRecord = [Shared].Events.FindSkill(.Stat23)
                        If tokusan.Value6 > 0 Then
                            isc2 = tokusan.Value6
                            If isc1 > 0 Then
                                ' & binds more loosely than -, so the bonus is IncreaseByPercent
                                ' minus the base, computed before joining. Value6 = 10 with a
                                ' result of 12 prints 10+2.
                                isc2 = isc2 & "+" & GraphicsHelpers.IncreaseByPercent(tokusan.Value6, sand1, sand2, True) - tokusan.Value6
                            End If
                            MiscTools.DrawTextWithOutline(gr, isc2, UiFonts.UiFont14, 2, tilePositions(ctlcnt).X + 0, tilePositions(ctlcnt).Y + 3, 56, 50, Color.LimeGreen, Color.Green, StringAlignment.Far, StringAlignment.Far)
                        End If

                    ' Without a special product, types 3, 4 and 9 still get the empty top-left
                    ' frame, unless Stat21 is set.
                    ElseIf .Stat05 > 0 AndAlso .Stat21 = 0 Then
                        Select Case .Stat05
                            Case 3, 4, 9
                                gr.DrawImage([Shared].Images.Get("枠特産品"), tilePositions(ctlcnt).X + 0, tilePositions(ctlcnt).Y + 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        End Select
                    End If
                    ' Stat08 is drawn in the top-right corner, at X + 130 - 56 = X + 74, only once
                    ' Stat04 reaches 40. FindScenario supplies the number shown over it.
                    If .Stat08 > 0 AndAlso .Stat04 >= 40 Then
                        gr.DrawImage([Shared].Images.Get("枠船アイテム"), tilePositions(ctlcnt).X + 130 - 56, tilePositions(ctlcnt).Y + 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        gr.DrawImage([Shared].Images.Get([Shared].Stats.FormatCode(.Stat08)), tilePositions(ctlcnt).X + 130 - 56 + 3, tilePositions(ctlcnt).Y + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        Dim mybottle As QuadRecord = [Shared].Events.FindScenario(.Stat08)
                        If mybottle.Value4 > 0 Then
                            isc2 = mybottle.Value4
                            MiscTools.DrawTextWithOutline(gr, isc2, UiFonts.UiFont14, 2, tilePositions(ctlcnt).X + 130 - 56 + 3, tilePositions(ctlcnt).Y + 3, 50, 50, Color.LimeGreen, Color.Green, StringAlignment.Far, StringAlignment.Far)
                        End If
                    End If
                    ' Type 10 tiles reuse the top-left frame with a fixed icon code. It is drawn
                    ' after any special product, so it covers that corner.
                    If .Stat05 = 10 Then 　'準都市
                        gr.DrawImage([Shared].Images.Get("枠特産品"), tilePositions(ctlcnt).X + 0, tilePositions(ctlcnt).Y + 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        gr.DrawImage([Shared].Images.Get([Shared].Stats.FormatCode(88)), tilePositions(ctlcnt).X + 3, tilePositions(ctlcnt).Y + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                    End If
                    ' Tiles with a long-term task show GetRemaining for Stat01 in the top-left
                    ' corner. On types 5 and 6 without a special product, the number moves 74 px
                    ' right into the top-right corner instead.
                    If [Shared].Stats.HasTask(.Stat01) Then '　長期契約
                        Dim e As Integer = tilePositions(ctlcnt).X + 3
                        Dim f As Integer = tilePositions(ctlcnt).Y + 3
                        If .Stat23 = 0 Then
                            Select Case .Stat05
                                Case 5, 6
                                    e += 74
                            End Select
                        End If
                        MiscTools.DrawTextWithOutline(gr, [Shared].Stats.GetRemaining(.Stat01), UiFonts.UiFont14, 2, e, f, 50, 50, Color.Blue, Color.Cyan, StringAlignment.Far, StringAlignment.Near)
                    End If
                    ' From Stat04 = 40, the tile gets three 25 px icons along its bottom at Y +
                    ' 93. They are chosen by appending Stat10, Stat11 and Stat09 to their base
                    ' image keys.
                    If .Stat04 >= 40 Then
                        Dim y As Integer = tilePositions(ctlcnt).Y + 120 - 27
                        Dim x As Integer = tilePositions(ctlcnt).X + 27
                        gr.DrawImage([Shared].Images.Get("温度" & .Stat10), x, y, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
                        gr.DrawImage([Shared].Images.Get("降水量" & .Stat11), x + 25, y, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
                        gr.DrawImage([Shared].Images.Get("肥沃度" & .Stat09), x + 50, y, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
                    End If
                End With
                ' The 1 px white border is drawn after everything else for the tile, so its
                ' overlays never cover it.
                MiscTools.DrawBorder(gr, New Rectangle(tilePositions(ctlcnt).X, tilePositions(ctlcnt).Y, 130, 120), 1, Color.White)
            Next
            ' This makes one pass per direction, 0 to 3. A marker is drawn only when a neighbour
            ' exists and both HasRoad and CanReachRegion return True.
            For ctlcnt As Integer = 0 To 3
                Dim sb As Integer = [Shared].Kingdom.GetNeighborId([Shared].Kingdom.CurrentMapId, ctlcnt)
                If sb > 0 Then
                    If [Shared].Kingdom.HasRoad([Shared].Kingdom.CurrentMapId, sb) = True Then
                        If [Shared].Kingdom.CanReachRegion([Shared].Kingdom.CurrentMapId, sb) = True Then
                            ' GetRoadDirection fills ctlrow and ctlcol with the edge tile the road
                            ' leaves from. ctlrow is the horizontal index and ctlcol the vertical
                            ' one. ctlrow 1 or 7 puts the marker on the west or east edge;
                            ' otherwise ctlcol 1 or 5 puts it on the north or south edge.
                            [Shared].Kingdom.GetRoadDirection([Shared].Kingdom.CurrentMapId, sb, ctlrow, ctlcol)
                            If ctlrow > 0 AndAlso ctlcol > 0 Then
                                Dim x As Integer = 0
                                Dim y As Integer = 0
                                Dim w As Integer = 0
                                Dim h As Integer = 0
                                Dim box As String = "エリア接続"
                                Select Case ctlrow
                                    Case 1
                                        x = mapLeft - 20
                                        y = 60 + 130 * (ctlcol - 1) + 10
                                        w = 20
                                        h = 100
                                        box = box & "w"
                                    Case 7
                                        ' The east marker starts where the last column ends. With
                                        ' ctlrow = 7 it is at mapLeft + 130 * 7 + 6 * 10 = mapLeft
                                        ' + 970, which is the seventh tile's left edge, mapLeft +
                                        ' 840, plus its width of 130.
                                        x = mapLeft + 130 * ctlrow + (ctlrow - 1) * 10
                                        y = 60 + 130 * (ctlcol - 1) + 10
                                        w = 20
                                        h = 100
                                        box = box & "e"
                                    Case Else
                                        Select Case ctlcol
                                            Case 1
                                                y = 40
                                                x = mapLeft + 140 * (ctlrow - 1) + 15
                                                w = 100
                                                h = 20
                                                box = box & "n"
                                            Case 5
                                                x = mapLeft + 140 * (ctlrow - 1) + 15
                                                ' The south marker likewise starts at 60 + 120 * 5 +
                                                ' 4 * 10 = 700. That is the bottom of the fifth row,
                                                ' whose top is 60 + 4 * 130 = 580.
                                                y = 60 + 120 * ctlcol + (ctlcol - 1) * 10
                                                w = 100
                                                h = 20
                                                box = box & "s"
                                        End Select
                                End Select
                                gr.DrawImage([Shared].Images.Get(box), x, y, New Rectangle(0, 0, w, h), GraphicsUnit.Pixel)
                                ' The number on the marker is the cost of the plot a unit would
                                ' arrive on. GetOppositeDirection turns this edge plot's Stat15
                                ' and Stat16 into coordinates in the neighbour, overwriting ctlrow
                                ' and ctlcol, and GetBuildCost reads that plot.
                                ' MoveIcon_MouseClick makes the same lookup when a unit crosses.
                                Dim mp1 As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, ctlrow, ctlcol)
                                [Shared].Kingdom.GetOppositeDirection(mp1.Stat15, mp1.Stat16, ctlrow, ctlcol)
                                Dim mp2 As PlayerStatus = [Shared].Kingdom.FindPlot(sb, ctlrow, ctlcol)
                                Dim v As Integer = [Shared].Kingdom.GetBuildCost(mp2.Stat07, mp2.Stat17, mp2.Stat04)
                                MiscTools.DrawTextWithOutline(gr, v, UiFonts.UiFont18, 2, x, y, w, h, Color.Aqua, Color.Blue, StringAlignment.Center, StringAlignment.Center)
                            End If
                        End If
                    End If
                End If
            Next

            ' The captions take their heights from the controls' Top values, so moving a speed row
            ' or the capture labels in New moves its caption with it.
            [Shared].DrawStatusBar(gr)
            MiscTools.DrawTextWithOutline(gr, "探索速度", UiFonts.UiFont18Bold, 2, 20, exploreSpeedButtons(0).Top, 130, 30, Color.White, Color.Orange, StringAlignment.Near, StringAlignment.Center)
            MiscTools.DrawTextWithOutline(gr, "戦闘速度", UiFonts.UiFont18Bold, 2, 20, battleSpeedButtons(0).Top, 130, 30, Color.White, Color.Orange, StringAlignment.Near, StringAlignment.Center)
            MiscTools.DrawTextWithOutline(gr, "馬車馬を捕まえたとき", UiFonts.UiFont16Bold, 1, 20, catchOptionLabels(0).Top - 25, mapLeft - 50, 25, Color.White, Color.Orange, StringAlignment.Center, StringAlignment.Center)
        End Using
        ' This runs only after the Using block has disposed the Graphics on Disp.Image.
        cMap.ResetSelectionAndDraw()
        Disp.Refresh()
    End Sub
    ''' <summary>
    ''' Draws the tip for the unit on a tile into pbUnitTips and places it beside that tile; a tile
    ''' without a unit just leaves the tip hidden. Tiles with Stat15 below 5 get the tip 30 px to
    ''' their right, and the rest get it 30 px to their left. Stat16 1 or 2 aligns its top with the
    ''' tile, 3 centres it on a 720 px height, and any other value aligns its bottom with the tile.
    ''' </summary>
    Private Sub ShowUnitTips(tile As Integer)
        Dim map As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, tile)
        pbUnitTips.Visible = False
        With map
            If .Stat12 > 0 Then
                Dim sita As Integer = 0
                Dim x As Integer
                ' pbUnitTips lives on p, while tilePositions are in Disp coordinates. The two
                ' match because New places Disp at 0,0 with p's client size.
                If .Stat15 < 5 Then
                    x = tilePositions(tile).X + 130 + 30
                Else
                    x = tilePositions(tile).X - pbUnitTips.Width - 30
                End If
                Select Case .Stat16
                    Case 1, 2
                        sita = tilePositions(tile).Y
                    Case 3
                        ' For the 340 by 150 tip made in New, this is (720 - 150) \ 2 = 285.
                        sita = (720 - pbUnitTips.Height) \ 2
                    Case Else
                        sita = tilePositions(tile).Y + 120 - pbUnitTips.Height
                End Select
                pbUnitTips.Location = New Point(x, sita)
                Using gr As Graphics = Graphics.FromImage(pbUnitTips.Image)
                    ' The map pixels under the tip's new location are copied in first and then
                    ' dimmed, so the tip looks translucent. This relies on Location having been
                    ' set just above.
                    gr.DrawImage(Disp.Image, 0, 0, New Rectangle(pbUnitTips.Left, pbUnitTips.Top, pbUnitTips.Width, pbUnitTips.Height), GraphicsUnit.Pixel)

                    Dim unit As SettingsRecord = [Shared].Military.FindUnit(.Stat12)
                    Dim last As String = " /行動中"
                    MiscTools.DrawTintedRectangle(gr, New Point(0, 0), pbUnitTips.Size, Color.Black, 50)
                    Dim yayoi As String = "行動力 " & unit.Channel4
                    ' The header marks the unit as acting unless Channel11 is 3, which switches it
                    ' to the resting text.
                    If 3 = unit.Channel11 Then last = " /休息中"
                    MiscTools.DrawStringSmooth(gr, "ユニット" & unit.Channel0 & last, UiFonts.UiFont14, New RectangleF(0, 0, pbUnitTips.Width, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                    MiscTools.DrawStringSmooth(gr, yayoi, UiFonts.UiFont12, New RectangleF(0, 30, pbUnitTips.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Dim mybusho As NamedScoreRecord = [Shared].Events.FindWeapon(unit.Channel1)
                    MiscTools.DrawStringSmooth(gr, mybusho.Label & " Lv" & unit.Channel18, UiFonts.UiFont12, New RectangleF(100, 30, pbUnitTips.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                    ' Food use per step is lowered by the FoodConsumptionDown trait and never drops below
                    ' 1. ScoreValue2 = 2 with a trait of 4 gives 2+1-4 = -1, which is shown as 1.
                    Dim step1 As Integer = mybusho.ScoreValue2 + 1 - [Shared].Military.CalcEquipmentBonus(unit.Channel0, LabelTables.Trait.FoodConsumptionDown)
                    If step1 < 1 Then
                        step1 = 1
                    End If
                    ' Food reads current/use per step/maximum from Channel5, step1 and Channel9. A
                    ' nonzero Channel17 switches to markup, so the current value shows in red.
                    If unit.Channel17 = 0 Then
                        MiscTools.DrawStringSmooth(gr, "食料 " & unit.Channel5 & "/" & step1 & "/" & unit.Channel9, UiFonts.UiFont12, New RectangleF(0, 50, pbUnitTips.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Else
                        GraphicsHelpers.DrawMarkupText(gr, "食料 <color ff0000>" & unit.Channel5 & "</color>/" & step1 & "/" & unit.Channel9, UiFonts.UiFont12, New RectangleF(0, 50, pbUnitTips.Width, 20), Color.White, StringAlignment.Near, True)
                    End If
                    MiscTools.DrawStringSmooth(gr, "探索 " & unit.Channel6, UiFonts.UiFont12, New RectangleF(0, 70, pbUnitTips.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Dim waru As String = ""
                    ' The EncounterDown bonus is appended as +n only when it is positive.
                    If [Shared].Military.CalcEquipmentBonus(.Stat12, LabelTables.Trait.EncounterDown) > 0 Then
                        waru = "+" & [Shared].Military.CalcEquipmentBonus(.Stat12, LabelTables.Trait.EncounterDown)
                    End If
                    MiscTools.DrawStringSmooth(gr, "隠密 " & unit.Channel7 & waru, UiFonts.UiFont12, New RectangleF(0, 90, pbUnitTips.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    ' + binds tighter than &, so the limit printed after Channel16 is one summed
                    ' number.
                    MiscTools.DrawStringSmooth(gr, "資源 " & unit.Channel16 & "/" & [Shared].Military.GetUnitCapacity(unit.Channel1) + [Shared].Military.CalcEquipmentBonus(unit.Channel0, LabelTables.Trait.Strength), UiFonts.UiFont12, New RectangleF(0, 110, pbUnitTips.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                    ' Each member gets one line in the second column at y = 30 + Volume * 20. HP
                    ' at or below 25% of Balance is red and at or below 50% is orange, so 12/40 =
                    ' 30% is orange. A Balance of 0 makes the Double ratio NaN or infinite, which
                    ' fails both tests and prints plain.
                    Dim hhh As Collection = [Shared].Military.GetUnitsByGroup(.Stat12)
                    For Each rr As ExtendedRecord In hhh
                        Dim ss As String = ""
                        Dim w As Double = CDbl(rr.Offset) / CDbl(rr.Balance) * 100
                        If w <= 25 Then
                            ss = "兵士" & rr.Volume & " HP<color ff0000>" & rr.Offset & "</color>" & "/" & rr.Balance
                        ElseIf w <= 50 Then
                            ss = "兵士" & rr.Volume & " HP<color ffa500>" & rr.Offset & "</color>" & "/" & rr.Balance
                        Else
                            ss = "兵士" & rr.Volume & " HP" & rr.Offset & "/" & rr.Balance
                        End If
                        GraphicsHelpers.DrawMarkupText(gr, ss, UiFonts.UiFont12, New RectangleF(100, CInt(30 + rr.Volume * 20), pbUnitTips.Width, 20), Color.White, StringAlignment.Near, True)
                    Next
                    ' The record's default indexer is read at 0 to 5. Each positive entry is named
                    ' through FindChapter in the third column at x = 250.
                    For ctlcnt As Integer = 0 To 5
                        If unit(ctlcnt) > 0 Then
                            Dim monster As LabeledPairRecord = [Shared].Events.FindChapter(unit(ctlcnt))
                            MiscTools.DrawStringSmooth(gr, monster.Label, UiFonts.UiFont12, New RectangleF(250, (30 + ctlcnt * 20), pbUnitTips.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        End If
                    Next
                    MiscTools.DrawBorder(gr, New Rectangle(0, 0, pbUnitTips.Width, pbUnitTips.Height), 1, Color.Gold)
                End Using
                ' The tip shares p with Disp, so it is brought to the front before being shown.
                pbUnitTips.BringToFront()
                pbUnitTips.Refresh()
                pbUnitTips.Visible = True
            End If
        End With
    End Sub
    ''' <summary>
    ''' Switches the screen to area e and rebuilds it from scratch. The selection, icons and
    ''' floating boxes are cleared, isBusy is forced back to False, and Disp is shown and focused.
    ''' DrawMap then repaints, and the speed buttons, return label and capture labels are redrawn
    ''' and re-highlighted. A positive k puts the cursor on that tile. The Dismissed handlers, the
    ''' area drag and the keyboard jumps all come through here.
    ''' </summary>
    Public Sub EnterArea(e As Integer, Optional k As Integer = 0)
        ' CurrentMapId must be set first, because DrawMap and every tile lookup read the current area from
        ' it.
        [Shared].Kingdom.CurrentMapId = e
        selectedTile = 0
        HideActionIcons()
        pbUnitTips.Visible = False
        pbDescription.Visible = False
        isBusy = False
        With Disp
            .BringToFront()
            .Enabled = True
            .Visible = True
            .Focus()
        End With

        DrawMap()
        For sb As Integer = 0 To exploreSpeedButtons.Count - 1
            exploreSpeedButtons(sb).Redraw()
        Next
        For sb As Integer = 0 To battleSpeedButtons.Count - 1
            battleSpeedButtons(sb).Redraw()
        Next
        lbCity.Redraw()
        UpdateBattleSpeed()
        UpdateExploreSpeed()
        For sb As Integer = 0 To catchOptionLabels.Count - 1
            catchOptionLabels(sb).Redraw()
        Next
        UpdateCatchOptions()
        If k > 0 Then
            MoveCursorToTile(k)
        End If
    End Sub
    ''' <summary>
    ''' Moves the system cursor to the centre of tile k. Half of 130 by 120 is 65, 60, which is
    ''' added to Disp's client origin in screen coordinates. A k of 0 does nothing.
    ''' </summary>
    Private Sub MoveCursorToTile(k As Integer)
        If k > 0 Then
            Dim ppp As Point = Disp.ClientRectangle.Location
            Dim ptCursor As Point = Disp.PointToScreen(ppp)
            ptCursor.X += tilePositions(k).X + 65
            ptCursor.Y += tilePositions(k).Y + 60
            Cursor.Position = ptCursor
        End If
    End Sub
    ''' <summary>
    ''' Builds every control once: Disp, sized to p.ClientSize with a black bitmap, the floating
    ''' unit tip on p, the tile positions, the icon buttons, the side panels and the left-hand
    ''' controls. Nothing is drawn from game state here. Disp stays hidden until EnterArea shows it.
    ''' </summary>
    Sub New(p As PictureBox)
        Dim pic2 As Bitmap = MiscTools.CreateBitmapFromSize(p.ClientSize)
        Using g As Graphics = Graphics.FromImage(pic2)
            g.FillRectangle(Brushes.Black, New Rectangle(0, 0, pic2.Width, pic2.Height))
        End Using
        Disp = New PictureBox
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(pic2.Width, pic2.Height)
            .Image = pic2
            .Visible = False
        End With
        p.Controls.Add(Disp)
        pbUnitTips = New PictureBox
        Dim pic3 As Bitmap = MiscTools.CreateBitmap(340, 150)
        With pbUnitTips
            .Size = New Size(pic3.Width, pic3.Height)
            .Image = pic3
            .Visible = False
        End With
        p.Controls.Add(pbUnitTips)
        For ctlcnt As Integer = 1 To tilePositions.Count - 1
            ' Tile n sits in column (n - 1) Mod ReadCounter3 and row (n - 1) \ ReadCounter3.
            ' Columns are 140 px apart from mapLeft, and rows are 130 px apart from y = 60. With 7
            ' columns, tile 9 is column 1, row 1, at (mapLeft + 140, 190).
            tilePositions(ctlcnt) = New Point(mapLeft + ((ctlcnt - 1) Mod [Shared].Events.ReadCounter3()) * 130 + 10 * ((ctlcnt - 1) Mod [Shared].Events.ReadCounter3()), 60 + ((ctlcnt - 1) \ [Shared].Events.ReadCounter3()) * 120 + ((ctlcnt - 1) \ [Shared].Events.ReadCounter3()) * 10)
        Next
        ' Each icon has its own 30 by 30 bitmap, which ShowActionIcons and the hover handlers
        ' redraw in place rather than replace.
        Dim btm1(moveIcons.Count - 1) As Bitmap
        For sb As Integer = 0 To moveIcons.Count - 1
            btm1(sb) = MiscTools.CreateBitmap(030, 030)
            moveIcons(sb) = New PictureBox
            With moveIcons(sb)
                .Image = btm1(sb)
                ' Mono hit-tests the whole box, not the Region: keep the box to the 30 px icon.
                .Size = New Size(30, 30)
                .Visible = False
            End With
            Dim path As New Drawing2D.GraphicsPath
            path.AddEllipse(New Rectangle(0, 0, 30, 30))
            ' The elliptical Region makes the button round on screen. Tag carries the index the
            ' shared handlers use to find their slot.
            moveIcons(sb).Region = New Region(path)
            moveIcons(sb).Tag = sb
            AddHandler moveIcons(sb).MouseEnter, AddressOf MoveIcon_MouseEnter
            AddHandler moveIcons(sb).MouseLeave, AddressOf MoveIcon_MouseLeave
            AddHandler moveIcons(sb).MouseClick, AddressOf MoveIcon_MouseClick
            Disp.Controls.Add(moveIcons(sb))
        Next
        Dim btm2(5) As Bitmap
        For sb As Integer = 0 To 5
            btm2(sb) = MiscTools.CreateBitmap(030, 030)
            actionIcons(sb) = New PictureBox
            With actionIcons(sb)
                .Image = btm2(sb)
                ' Mono hit-tests the whole box, not the Region: keep the box to the 30 px icon.
                .Size = New Size(30, 30)
                .Visible = False
            End With
            Dim path As New Drawing2D.GraphicsPath
            path.AddEllipse(New Rectangle(0, 0, 30, 30))
            actionIcons(sb).Region = New Region(path)
            actionIcons(sb).Tag = sb
            AddHandler actionIcons(sb).MouseEnter, AddressOf ActionIcon_MouseEnter
            AddHandler actionIcons(sb).MouseLeave, AddressOf ActionIcon_MouseLeave
            AddHandler actionIcons(sb).MouseClick, AddressOf ActionIcon_MouseClick
            Disp.Controls.Add(actionIcons(sb))
        Next
        With Me
            ' The side panels all draw on Disp. Their Dismissed events, and fSearch's
            ' ActionRequested, bring the screen back through EnterArea.
            .cMap = New BoardView(Disp)
            .fImprovement = New ImprovementPanel(Disp)
            .fProduct = New ProductionPanel(Disp)
            .fStarting = New DeploymentPanel(Disp)
            .fEquipCannon = New CannonPanel(Disp)
            .fSearch = New MapScreen2(Disp)
            .fContract = New ContractPanel(Disp)
            .fTest = New ListPanelBase(Disp, "", "")
            ' Speed buttons start at x = 130 and step 24 px for a 20 px image, leaving 4 px gaps.
            ' SourcePoint picks slice sb, 20 px wide, of each strip, so button 3 shows the slice
            ' at x = 60.
            Dim left As Integer = 130
            For sb As Integer = 0 To exploreSpeedButtons.Count - 1
                exploreSpeedButtons(sb) = New OverlayPictureBox(Disp)
                With exploreSpeedButtons(sb)
                    .Location = New Point(left + sb * 24, 640)
                    .ImageSize = New Size(20, 30)
                    .Visible = True
                    .Tag = sb
                    .SourcePoint = New Point(sb * 20, 0)
                    .SetActiveImage([Shared].Images.Get("表示速度"))
                    .SetHoverImage([Shared].Images.Get("表示速度2"))
                    .SetInactiveImage([Shared].Images.Get("表示速度3"))
                End With
                AddHandler exploreSpeedButtons(sb).MouseClick, AddressOf ExploreSpeed_MouseClick
            Next
            For sb As Integer = 0 To battleSpeedButtons.Count - 1
                battleSpeedButtons(sb) = New OverlayPictureBox(Disp)
                With battleSpeedButtons(sb)
                    .Location = New Point(left + sb * 24, 680)
                    .ImageSize = New Size(20, 30)
                    .Visible = True
                    .Tag = sb
                    .SourcePoint = New Point(sb * 20, 0)
                    .SetActiveImage([Shared].Images.Get("表示速度"))
                    .SetHoverImage([Shared].Images.Get("表示速度2"))
                    .SetInactiveImage([Shared].Images.Get("表示速度3"))
                End With
                AddHandler battleSpeedButtons(sb).MouseClick, AddressOf BattleSpeed_MouseClick
            Next
            ' Clicking the return label calls HideScreen, the same as a right click.
            lbCity = New LabelBox
            With lbCity
                .Location = New Point(20, 450)
                .Size = New Size(mapLeft - 50, 40)
                .LabelText = "都市へ戻る"
                .FontSize = 20
                .HoverBorderColor = Color.White
                .NormalBorderColor = Color.Gold
                Disp.Controls.Add(lbCity)
            End With

            ' pbDescription covers y 390 to 450, right above the return label at 450, and
            ' pbTileInfo covers 240 to 320. Both are filled later with copied map pixels plus
            ' text.
            pbDescription = New PictureBox
            With pbDescription
                .Location = New Point(20, 390)
                .Image = MiscTools.CreateBitmap(mapLeft - 50, 60)
                .Size = .Image.Size
                .Visible = False
            End With
            Disp.Controls.Add(pbDescription)
            pbTileInfo = New PictureBox
            With pbTileInfo
                .Location = New Point(20, 240)
                .Image = MiscTools.CreateBitmap(mapLeft - 50, 80)
                .Size = .Image.Size
                .Visible = False
            End With
            Disp.Controls.Add(pbTileInfo)

            ' The order of these texts gives Config("catch") its meaning in Explore. 0 always
            ' keeps the horse, 1 keeps it only when IsFull is False, 2 never keeps it, and 3
            ' follows GetMemberKind.
            Dim carray() As String = {"厩舎が一杯でも捕まえる", "空きがないときは逃がす", "空きがあっても逃がす", "迷宮の方針に依存"}
            For sb As Integer = 0 To catchOptionLabels.Count - 1
                catchOptionLabels(sb) = New LabelBox
                With catchOptionLabels(sb)
                    ' The rows are 25 px apart from y = 530, so the four labels sit at 530, 555,
                    ' 580 and 605. DrawMap puts their caption 25 px above the first.
                    .Location = New Point(20, 530 + 25 * sb)
                    .Size = New Size(mapLeft - 50, 20)
                    .Tag = sb
                    .LabelText = carray(sb)
                End With
                AddHandler catchOptionLabels(sb).MouseClick, AddressOf CatchOption_MouseClick
                Disp.Controls.Add(catchOptionLabels(sb))
            Next

        End With

    End Sub
    ''' <summary>
    ''' While busy, the press is dropped after one DoEvents call. A left press only records its
    ''' point; nothing is selected or moved until MouseUp.
    ''' </summary>
    Private Sub Disp_MouseDown(sender As Object, e As MouseEventArgs) Handles Disp.MouseDown
        If isBusy Then
            Application.DoEvents()
            Exit Sub
        End If
        If e.Button = MouseButtons.Left Then
            isLeftDragging = True
            dragStart = e.Location
        End If
    End Sub
    ''' <summary>
    ''' Hit-tests the pointer against the tiles; the first match wins. The bounds are half-open, so
    ''' x = X + 130 already misses. The 10 px gaps between tiles count as no tile and clear the
    ''' selection. Work is done only when the tile under the pointer changes, so moving inside one
    ''' tile redraws nothing. During a left drag nothing is tested.
    ''' </summary>
    Private Sub Disp_MouseMove(sender As Object, e As MouseEventArgs) Handles Disp.MouseMove
        If isBusy Then
            Application.DoEvents()
            Exit Sub
        End If
        If isLeftDragging = False Then
            Dim found As Integer = 0
            For ctlcnt As Integer = 1 To tilePositions.Count - 1
                With tilePositions(ctlcnt)
                    If e.X >= .X AndAlso e.X < .X + 130 AndAlso e.Y >= .Y AndAlso e.Y < .Y + 120 Then
                        found = ctlcnt
                        Exit For
                    End If
                End With
            Next
            If found > 0 AndAlso found <> selectedTile Then
                selectedTile = found
                ShowActionIcons(selectedTile)
                ShowUnitTips(selectedTile)
                DrawTileInfo()
            ElseIf found = 0 AndAlso selectedTile > 0 Then
                selectedTile = 0
                HideActionIcons()
                pbUnitTips.Visible = False
                DrawTileInfo()
            End If
        End If
    End Sub
    ''' <summary>
    ''' A right release closes the screen. A left release measures the drag from dragStart and
    ''' follows its longer axis, moving the view like a pan: dragging right enters the Left
    ''' neighbour, and dragging down enters the Up one. From (500, 300) to (560, 310) gives 60
    ''' against 10, so the drag is horizontal, toward Left. Less than 20 px along that axis counts
    ''' as no drag.
    ''' </summary>
    Private Sub Disp_MouseUp(sender As Object, e As MouseEventArgs) Handles Disp.MouseUp
        If isBusy Then
            Application.DoEvents()
            Exit Sub
        End If
        If e.Button = MouseButtons.Right Then
            HideScreen()
            Exit Sub
        End If
        If e.Button = MouseButtons.Left Then
            Dim sa As Integer = e.X - dragStart.X
            Dim s2 As Integer = e.Y - dragStart.Y
            Dim map As Integer = 0
            Dim iki As Integer = 20
            If Math.Abs(sa) > Math.Abs(s2) Then
                If sa > 0 Then
                    map = [Shared].Kingdom.GetNeighborId([Shared].Kingdom.CurrentMapId, LabelTables.Direction.Left)
                Else
                    map = [Shared].Kingdom.GetNeighborId([Shared].Kingdom.CurrentMapId, LabelTables.Direction.Right)
                End If
                If Math.Abs(sa) < iki Then
                    map = 0
                End If
            Else
                If s2 > 0 Then
                    map = [Shared].Kingdom.GetNeighborId([Shared].Kingdom.CurrentMapId, LabelTables.Direction.Up)
                Else
                    map = [Shared].Kingdom.GetNeighborId([Shared].Kingdom.CurrentMapId, LabelTables.Direction.Down)
                End If
                If Math.Abs(s2) < iki Then
                    map = 0
                End If
            End If
            ' A neighbour that IsSurveyed rejects is treated as no neighbour.
            If map > 0 AndAlso [Shared].Kingdom.IsSurveyed(map) = False Then
                map = 0
            End If
            ' The flag is cleared before EnterArea, so MouseMove hit-tests again right away.
            isLeftDragging = False
            If map > 0 Then
                EnterArea(map)
                DrawTileInfo()
            Else
                ' When the area does not change, a short release brings back the icons for the
                ' tile still in selectedTile.
                If sa < iki AndAlso s2 < iki Then
                    If selectedTile > 0 Then
                        ShowActionIcons(selectedTile)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Zeroing actionIconTypes is what tells the action hover handlers that a slot is empty.
    ''' </summary>
    Private Sub HideActionIcons()
        For ctlcnt As Integer = 0 To moveIcons.Count - 1
            moveIcons(ctlcnt).Visible = False
        Next
        For ctlcnt As Integer = 0 To actionIcons.Count - 1
            actionIcons(ctlcnt).Visible = False
            actionIconTypes(ctlcnt) = 0
        Next

    End Sub

    ''' <summary>
    ''' Lays out the icons for tile xx. There is one action icon per BuildAlerts row, and move icons
    ''' for each direction that CanUpgradeInDirection allows, shown only when the tile holds an
    ''' Unacted unit. All icons are hidden first, so the previous tile's icons never stay.
    ''' </summary>
    Private Sub ShowActionIcons(xx As Integer)
        Dim tool As Collection = [Shared].Kingdom.BuildAlerts([Shared].Kingdom.CurrentMapId, xx)
        HideActionIcons()
        If tool.Count > 0 Then
            For ctlcnt As Integer = 0 To tool.Count - 1
                ' VB Collection indices start at 1, hence ctlcnt + 1. Only six action icons exist,
                ' so BuildAlerts must return at most six entries. They are laid out three per row, 40 px
                ' apart.
                Dim abc As FieldRow = tool(ctlcnt + 1)
                ' GetText(1) is converted to Integer on assignment, so column 1 of each row must
                ' hold a UnitAction number.
                actionIconTypes(ctlcnt) = abc.GetText(1)
                Dim x As Integer = tilePositions(xx).X + 10 + (ctlcnt Mod 3) * 40
                ' Index 4, for example, lands in column 1 of row 1, at (X + 50, Y + 60).
                Dim y As Integer = tilePositions(xx).Y + 20 + (ctlcnt \ 3) * 40
                Using g As Graphics = Graphics.FromImage(actionIcons(ctlcnt).Image)
                    ' The key is the tile prefix plus GetUnitActionLabel. The hover image uses the
                    ' same key with 2 appended.
                    g.DrawImage([Shared].Images.Get("タイル" & [Shared].Catalog.GetUnitActionLabel(actionIconTypes(ctlcnt))), 0, 0, New Rectangle(0, 0, 30, 30), GraphicsUnit.Pixel)
                End Using
                With actionIcons(ctlcnt)
                    .Refresh()
                    .Location = New Point(x, y)
                    .Visible = True
                    .BringToFront()
                End With
            Next
        End If
        Dim map As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, xx)
        With map
            If .Stat12 > 0 Then
                If [Shared].Military.GetUnitState(.Stat12) = LabelTables.ActionState.Unacted Then
                    For ctlcnt As Integer = 0 To 3
                        ' The loop index is both the Direction value and the move icon slot, so
                        ' Right, Up, Down and Left each have a fixed button.
                        If [Shared].Kingdom.CanUpgradeInDirection(map, ctlcnt) = True Then
                            Dim syoku As LabelTables.Direction = ctlcnt
                            Dim px As Integer = tilePositions(xx).X
                            Dim py As Integer = tilePositions(xx).Y
                            ' Each move icon straddles a tile edge. Right sits at X + 120, 10 px
                            ' inside the 130 px tile; Up sits 20 px above the top; Down sits 10 px
                            ' inside the bottom; Left sits 20 px before the left edge. The side
                            ' icons are at Y + 45, the tile's middle height for a 30 px icon.
                            Select Case syoku
                                Case LabelTables.Direction.Right
                                    px += 130 - 10
                                    py += 45
                                Case LabelTables.Direction.Up
                                    px += 50
                                    py -= 20
                                Case LabelTables.Direction.Down
                                    px += 50
                                    py += 120 - 10
                                Case LabelTables.Direction.Left
                                    px -= 20
                                    py += 45
                            End Select
                            Using g As Graphics = Graphics.FromImage(moveIcons(ctlcnt).Image)
                                g.DrawImage([Shared].Images.Get("タイル移動" & [Shared].Catalog.GetDirectionLabel(ctlcnt)), 0, 0, New Rectangle(0, 0, 30, 30), GraphicsUnit.Pixel)
                            End Using
                            With moveIcons(ctlcnt)
                                .Refresh()
                                .Location = New Point(px, py)
                                .Visible = True
                                .BringToFront()
                            End With
                        End If
                    Next
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Swaps in the hover image and fills pbDescription for the action. Empty slots are skipped.
    ''' </summary>
    Private Sub ActionIcon_MouseEnter(sender As Object, e As EventArgs)
        Dim xx As Integer = CType(sender, PictureBox).Tag
        If actionIconTypes(xx) <> 0 Then
            Using g As Graphics = Graphics.FromImage(actionIcons(xx).Image)
                g.DrawImage([Shared].Images.Get("タイル" & [Shared].Catalog.GetUnitActionLabel(actionIconTypes(xx)) & "2"), 0, 0, New Rectangle(0, 0, 30, 30), GraphicsUnit.Pixel)
            End Using
            actionIcons(xx).Refresh()
            Dim tt As LabelTables.UnitAction = actionIconTypes(xx)
            ShowActionDescription(tt)
        End If
    End Sub
    ''' <summary>
    ''' Restores the normal image and hides the description.
    ''' </summary>
    Private Sub ActionIcon_MouseLeave(sender As Object, e As EventArgs)
        Dim xx As Integer = CType(sender, PictureBox).Tag
        If actionIconTypes(xx) <> 0 Then
            Using g As Graphics = Graphics.FromImage(actionIcons(xx).Image)
                g.DrawImage([Shared].Images.Get("タイル" & [Shared].Catalog.GetUnitActionLabel(actionIconTypes(xx))), 0, 0, New Rectangle(0, 0, 30, 30), GraphicsUnit.Pixel)
            End Using
            actionIcons(xx).Refresh()
            pbDescription.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Runs the clicked action on selectedTile. GetCommandWarning is asked first, and any message
    ''' it returns is shown instead of the action. bubun records whether something changed, and only
    ''' then is the map redrawn. Actions that open a panel leave it False and rely on that panel's
    ''' Dismissed handler calling EnterArea. Every path hides the action icons at the end.
    ''' </summary>
    Private Sub ActionIcon_MouseClick(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Right Then
            HideScreen()
            Exit Sub
        End If
        Dim xx As Integer = CType(sender, PictureBox).Tag
        Dim tt As LabelTables.UnitAction = actionIconTypes(xx)
        Dim bubun As Boolean = False
        Dim iwashi As String = [Shared].Kingdom.GetCommandWarning(tt, [Shared].Kingdom.CurrentMapId, selectedTile)
        ' click keeps the tile number for calls made after a step that can clear selectedTile,
        ' such as FireCannon before SpreadProgress.
        Dim click As Integer = selectedTile
        pbUnitTips.Visible = False
        pbDescription.Visible = False

        ' GetCommandWarning returns an empty string when the action may go ahead, and a message otherwise.
        If iwashi = "" Then
            Select Case tt
                Case LabelTables.UnitAction.Construct
                    fImprovement.LoadArea([Shared].Kingdom.CurrentMapId, selectedTile)
                Case LabelTables.UnitAction.Modify
                    Dim map As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, selectedTile)
                    ' On Stat05 = 7 plots, this edits the capture policy of the dungeon found by
                    ' FindMemberId; other plots open the production panel. A missing dungeon id is
                    ' only logged, with the plot's Stat02, Stat16 and Stat15.
                    If map.Stat05 = 7 Then
                        Dim dungeonId As Integer = [Shared].Military.FindMemberId(map.Stat02, map.Stat16, map.Stat15)
                        If dungeonId > 0 Then
                            SelectCapturePolicy(dungeonId)
                        Else
                            MiscTools.LogValues(map.Stat02, "Row = " & map.Stat16, "Col = " & map.Stat15, "", False, True)
                        End If
                    Else
                        fProduct.SetTile([Shared].Kingdom.CurrentMapId, selectedTile)
                    End If
                Case LabelTables.UnitAction.Logging
                    Dim map As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, selectedTile)
                    Dim y As Integer = [Shared].Kingdom.GetCompletionCost([Shared].Kingdom.CurrentMapId, selectedTile)
                    ' The logging cost is checked against Player.Funds before any prompt, and a
                    ' shortfall only shows a message.
                    If y > [Shared].Player.Funds Then
                        ShowMessage("伐採費用" & y & "が必要です")
                        ' Exit Select leaves bubun False, so the shortfall message closes without
                        ' a redraw.
                        Exit Select
                    End If
                    ' Stat17 = 1 shows the resource gain from GetBaseYield, and Stat17 = 2 logs without it.
                    ' Any other value does nothing.
                    If map.Stat17 = 1 Then
                        Dim kane As Integer = [Shared].Kingdom.GetBaseYield([Shared].Kingdom.CurrentMapId, selectedTile)
                        Dim ggg As System.Windows.Forms.DialogResult = ShowMessage("命令書を一枚消費して伐採すると資源" & kane & "を獲得します" & vbCrLf & "伐採費用" & y, True)
                        If ggg = Windows.Forms.DialogResult.OK Then
                            ' PayCompletionCost runs only after OK. Cancel leaves everything as it
                            ' was.
                            [Shared].Kingdom.PayCompletionCost([Shared].Kingdom.CurrentMapId, click)
                            bubun = True
                        Else
                            Exit Select
                        End If
                    ElseIf map.Stat17 = 2 Then
                        If ShowMessage("命令書を一枚消費して伐採します" & vbCrLf & "伐採費用" & y, True) = Windows.Forms.DialogResult.OK Then
                            [Shared].Kingdom.PayCompletionCost([Shared].Kingdom.CurrentMapId, click)
                            bubun = True
                        Else
                            Exit Select
                        End If
                    Else
                        Exit Select
                    End If
                Case LabelTables.UnitAction.Dismantle
                    Dim map As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, selectedTile)
                    ' Plots with a long-term task offer to remove it instead of dismantling. Both
                    ' paths ask first and act only on OK.
                    If [Shared].Stats.HasTask(map.Stat01) = False Then
                        Select Case ShowMessage([Shared].Kingdom.GetDismantleMessage([Shared].Kingdom.CurrentMapId, selectedTile), True)
                            Case Windows.Forms.DialogResult.OK
                                [Shared].Kingdom.Dismantle(click)
                                bubun = True
                            Case Else
                                Exit Select
                        End Select
                    Else
                        Select Case ShowMessage("長期契約を解除しますか" & vbCrLf & "命令書を一枚消費します", True)
                            Case Windows.Forms.DialogResult.OK
                                [Shared].Stats.RemoveTask(map.Stat01)
                                bubun = True
                            Case Else
                                Exit Select
                        End Select
                    End If
                Case LabelTables.UnitAction.Repair
                    Dim naiyou As String = ""
                    If [Shared].Kingdom.CanRepair([Shared].Kingdom.CurrentMapId, selectedTile, naiyou) Then
                        Select Case ShowMessage(naiyou, True)
                            Case Windows.Forms.DialogResult.OK
                                [Shared].Kingdom.Repair([Shared].Kingdom.CurrentMapId, click)
                                [Shared].Sounds.PlayTrack("建設")
                                bubun = True
                            Case Else
                                Exit Select
                        End Select
                    Else
                        ShowMessage(naiyou)
                        Exit Select
                    End If
                Case LabelTables.UnitAction.Rest
                    Dim bb As Boolean = False
                    ' Config("checkrest") = "0" means ask first; any other value rests the unit at
                    ' once. checkreturn governs Return the same way.
                    If [Shared].Config("checkrest") = "0" Then
                        Select Case ShowMessage("休息させます", True)
                            Case Windows.Forms.DialogResult.OK
                                bb = True
                            Case Else
                        End Select
                    Else
                        bb = True
                    End If
                    If bb Then
                        ' GetPlotLevel for the clicked plot gives the value passed to both
                        ' SetUnitState and MarkUnitChanged. Return also writes 0 to that plot with
                        ' SetPlotLevel.
                        [Shared].Military.SetUnitState([Shared].Kingdom.GetPlotLevel([Shared].Kingdom.CurrentMapId, click), LabelTables.ActionState.Rest)
                        [Shared].Military.MarkUnitChanged([Shared].Kingdom.GetPlotLevel([Shared].Kingdom.CurrentMapId, click))
                        bubun = True
                    Else
                        Exit Select
                    End If
                Case LabelTables.UnitAction.[Return]
                    Dim bb As Boolean = False
                    If [Shared].Config("checkreturn") = "0" Then
                        Select Case ShowMessage("帰還させます", True)
                            Case Windows.Forms.DialogResult.OK
                                bb = True
                            Case Else
                        End Select
                    Else
                        bb = True
                    End If
                    If bb Then
                        [Shared].Military.SetUnitState([Shared].Kingdom.GetPlotLevel([Shared].Kingdom.CurrentMapId, click), LabelTables.ActionState.[Return])
                        [Shared].Military.MarkUnitChanged([Shared].Kingdom.GetPlotLevel([Shared].Kingdom.CurrentMapId, click))
                        [Shared].Kingdom.SetPlotLevel([Shared].Kingdom.CurrentMapId, click, 0)
                        bubun = True
                    Else
                        Exit Select
                    End If
                Case LabelTables.UnitAction.Explore
                    Dim map As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, selectedTile)
                    ' isBusy stays set for the whole Explore call, so the mouse and key handlers
                    ' drop input meanwhile. bubun is set even when ConfirmNoFood returned False,
                    ' so the map is redrawn either way.
                    isBusy = True
                    If ConfirmNoFood(map.Stat12) Then
                        Explore(tt, map)
                    End If
                    isBusy = False
                    bubun = True
                Case LabelTables.UnitAction.GreatExplore
                    Dim map As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, selectedTile)
                    isBusy = True
                    If ConfirmNoFood(map.Stat12) Then
                        ' GreatExplore passes a repeat count of 2. Expedition and GreatExpedition
                        ' pass inDungeon True, with counts 1 and 2.
                        Explore(tt, map, False, 2)
                    End If
                    isBusy = False
                    bubun = True
                Case LabelTables.UnitAction.Bombard
                    ' When FindFarmColumn returns this tile, the click opens the cannon panel instead of
                    ' firing.
                    If [Shared].Kingdom.FindFarmColumn([Shared].Kingdom.CurrentMapId, False) = click Then
                        fEquipCannon.ShowCannons([Shared].Kingdom.CurrentMapId)
                        Exit Select
                    End If
                    ' FireCannon animates and resets selectedTile, so SpreadProgress gets click
                    ' instead.
                    FireCannon(selectedTile)
                    [Shared].Kingdom.SpreadProgress([Shared].Kingdom.CurrentMapId, click)
                    bubun = True
                Case LabelTables.UnitAction.Deploy
                    ' Deploy and Contract only open their panels. The map is redrawn when the
                    ' panel's Dismissed event calls EnterArea.
                    fStarting.ShowDeployment([Shared].Kingdom.CurrentMapId)
                    Exit Select
                Case LabelTables.UnitAction.Expedition
                    isBusy = True
                    Dim map As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, selectedTile)
                    If ConfirmNoFood(map.Stat12) Then
                        Explore(tt, map, True)
                    End If
                    isBusy = False
                    bubun = True
                Case LabelTables.UnitAction.GreatExpedition
                    isBusy = True
                    Dim map As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, selectedTile)
                    If ConfirmNoFood(map.Stat12) Then
                        Explore(tt, map, True, 2)
                    End If
                    isBusy = False
                    bubun = True
                Case LabelTables.UnitAction.Contract
                    Dim map As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, selectedTile)
                    fContract.ShowContracts(map.Stat01)
                    Exit Select
            End Select
        Else
            ShowMessage(iwashi)
        End If
        HideActionIcons()
        If bubun = True Then
            DrawMap()
            Disp.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Runs one exploration with the unit on plot map.Stat03 and applies the outcome. Before the
    ''' run it sets the unit's Channel12 and counts the attempt, and fSearch.RunExploration returns
    ''' the EightFieldRecord that drives the rest. On success it settles food, resources,
    ''' experience, action points and encounter-rate reduction. It then either shows the field
    ''' result or handles a found horse. On defeat the unit is dismissed and the plot emptied.
    ''' </summary>
    Private Sub Explore(action As LabelTables.UnitAction, map As PlayerStatus, Optional inDungeon As Boolean = False, Optional repeatCount As Integer = 1)
        ' Both the members and the unit record are found through GetPlotLevel on plot Stat03 of
        ' the current area. The unit is made current with Stat12 before anything else.
        Dim members As Collection = [Shared].Military.GetUnitsByGroup([Shared].Kingdom.GetPlotLevel([Shared].Kingdom.CurrentMapId, map.Stat03))
        Dim unit As SettingsRecord = [Shared].Military.FindUnit([Shared].Kingdom.GetPlotLevel([Shared].Kingdom.CurrentMapId, map.Stat03))
        [Shared].Military.SetCurrentUnitId(map.Stat12)
        ' Channel12 is multiplied by the repeat count, so a double exploration doubles it. A
        ' starving unit (Channel17 above zero) gets 2 whatever the count and is counted under
        ' Hunger.
        unit.Channel12 = [Shared].Military.CalcPersonCapacity(map.Stat02, unit.Channel6, inDungeon) * repeatCount
        If unit.Channel17 > 0 Then
            unit.Channel12 = 2
            [Shared].Military.AddParameter(LabelTables.StatKey.Hunger, 1)
        End If
        Dim area As String = [Shared].Kingdom.GetLandName([Shared].Kingdom.CurrentMapId, map.Stat03)
        Dim rate As Integer = [Shared].Kingdom.GetRemainingCapacity(map.Stat02, map.Stat03)

        Dim mode As MapScreen2.EncounterMode = MapScreen2.EncounterMode.Field
        Dim targetId As Integer = 0
        ' For field exploration, targetId is the current area and rate comes from GetRemainingCapacity. For a dungeon,
        ' targetId is the dungeon id at the tile's Stat16/Stat15, rate comes from GetMemberRank, and the place
        ' name becomes "迷宮".
        If inDungeon = False Then
            targetId = [Shared].Kingdom.CurrentMapId
            [Shared].Military.AddParameter(LabelTables.StatKey.ExploreCount, 1)
        Else
            targetId = [Shared].Military.FindMemberId([Shared].Kingdom.CurrentMapId, map.Stat16, map.Stat15)
            [Shared].Military.IncrementMemberRetry(targetId)
            area = "迷宮"
            mode = MapScreen2.EncounterMode.Dungeon
            rate = [Shared].Military.GetMemberRank(targetId)
        End If

        Dim result As EightFieldRecord = fSearch.RunExploration(targetId, mode, unit, members, area, rate, map.Stat03)

        [Shared].Sounds.PlayTrack("エリア")
        ' A set Flag is the defeat path. It is counted under StatKey.WipeoutCount and the tile's unit
        ' slot is cleared to 0.
        If result.Flag = False Then
            ' Food changes by Field2 + Field7 - Field3. Field2 = 4, Field7 = 1 and Field3 = 3 add
            ' 2 to Channel5, capped at Channel9. A negative net is taken off through
            ' DecrementChannel5, and a net of 0 changes nothing.
            If result.Field2 + result.Field7 > result.Field3 Then
                unit.IncrementChannel5(result.Field2 + result.Field7 - result.Field3)
                If unit.Channel5 > unit.Channel9 Then unit.Channel5 = unit.Channel9
            ElseIf result.Field2 + result.Field7 < result.Field3 Then
                unit.DecrementChannel5(result.Field3 - result.Field2 - result.Field7)
            End If

            unit.IncrementChannel16(result.Field5)
            ' The cap is the same GetUnitCapacity plus Strength sum the unit tip shows after Channel16,
            ' so collected resources never exceed the displayed limit.
            If [Shared].Military.GetUnitCapacity(unit.Channel1) + [Shared].Military.CalcEquipmentBonus(unit.Channel0, LabelTables.Trait.Strength) < unit.Channel16 Then unit.Channel16 = [Shared].Military.GetUnitCapacity(unit.Channel1) + [Shared].Military.CalcEquipmentBonus(unit.Channel0, LabelTables.Trait.Strength)

            ' The charge grows with both the area value and the repeat count. With GetRegionDifficulty returning
            ' 3, a single run gives 2*3*1+1-1 = 6 and a double run gives 2*3*2+2-1 = 13. A dungeon
            ' run adds repeatCount more, giving 7 and 15.
            Dim experience As Integer = 2 * [Shared].Kingdom.GetRegionDifficulty(map.Stat02) * repeatCount + repeatCount - 1
            If mode = MapScreen2.EncounterMode.Dungeon Then experience += repeatCount
            [Shared].Military.AddLineExp(unit.Channel0, experience, repeatCount)

            ' Action points are taken with CalcSkillPower on the plot's Stat07, Stat17 and Stat02.
            ' These are the same arguments ShowActionDescription uses for the cost it shows for
            ' Explore and GreatExplore.
            unit.DecrementChannel4([Shared].Military.CalcSkillPower(action, map.Stat07, map.Stat17, map.Stat02))
            ' The EncounterRateDown trait is multiplied by the repeat count. It is applied to the
            ' area through AddPlotProgress or to the dungeon through SetMemberRank, matching what targetId holds.
            Dim rateDown As Integer = [Shared].Military.CalcEquipmentBonus(unit.Channel0, LabelTables.Trait.EncounterRateDown) * repeatCount
            If rateDown > 0 Then
                If inDungeon = False Then
                    [Shared].Kingdom.AddPlotProgress(targetId, map.Stat03, rateDown)
                Else
                    [Shared].Military.SetMemberRank(targetId, rateDown)
                End If
            End If
            Dim message As String = ""
            ' Only field exploration gets a result message from ApplyExploration. Dungeon runs go to the horse
            ' handling instead.
            If mode = MapScreen2.EncounterMode.Field Then
                ' ApplyExploration gets the plot and Field1. A non-empty return is shown after all
                ' the updates.
                message = [Shared].Kingdom.ApplyExploration(map.Stat03, result.Field1)
            ElseIf result.Field6 > 0 Then
                ' Config("catch") holds the Tag of the clicked catch option label, 0 to 3. Value 3
                ' defers to the dungeon's own policy from GetMemberKind.
                Select Case CInt([Shared].Config("catch"))
                    ' Case 0 always keeps the horse, case 1 keeps it only when IsFull is False,
                    ' and case 2 never does.
                    Case 0
                        [Shared].Turns.AddHorseFromMaze(result.Field6)
                    Case 1
                        If [Shared].Turns.IsFull() = True Then
                            '満員なので、逃がす
                        Else
                            [Shared].Turns.AddHorseFromMaze(result.Field6)
                        End If
                    Case 2
                        'なし
                    Case 3
                        Select Case [Shared].Military.GetMemberKind(targetId)
                            ' Only these two policies keep the horse; any other GetMemberKind
                            ' value lets it go.
                            Case LabelTables.CapturePolicy.CaptureWhenFree
                                If [Shared].Turns.IsFull() = False Then
                                    [Shared].Turns.AddHorseFromMaze(result.Field6)
                                End If
                            Case LabelTables.CapturePolicy.CaptureWhenFull
                                [Shared].Turns.AddHorseFromMaze(result.Field6)
                        End Select
                End Select
            End If
            If message <> "" Then
                ShowMessage(message)
            End If
        Else
            ' On defeat, a horse reported in Field6 always goes to the ranch (AddHorseFromMaze) whatever the catch setting.
            ' The branch above follows Config("catch") instead.
            If result.Field6 > 0 Then
                [Shared].Turns.AddHorseFromMaze(result.Field6)
            End If
            ' The defeat path dismisses the unit by Channel0 and writes 0 to its plot, so the tile
            ' no longer shows a unit.
            [Shared].Military.DismissUnit(unit.Channel0)
            [Shared].Kingdom.SetPlotLevel([Shared].Kingdom.CurrentMapId, map.Stat03, 0)
            [Shared].Military.AddParameter(LabelTables.StatKey.WipeoutCount, 1)
        End If
    End Sub
    ''' <summary>
    ''' Hover images for move icons insert 2 right after the move prefix, before the direction
    ''' label. Action icons append it at the end instead.
    ''' </summary>
    Private Sub MoveIcon_MouseEnter(sender As Object, e As EventArgs)
        Dim xx As Integer = CType(sender, PictureBox).Tag
        Using g As Graphics = Graphics.FromImage(moveIcons(xx).Image)
            g.DrawImage([Shared].Images.Get("タイル移動2" & [Shared].Catalog.GetDirectionLabel(xx)), 0, 0, New Rectangle(0, 0, 30, 30), GraphicsUnit.Pixel)
        End Using
        moveIcons(xx).Refresh()
    End Sub
    Private Sub MoveIcon_MouseLeave(sender As Object, e As EventArgs)
        Dim xx As Integer = CType(sender, PictureBox).Tag
        Using g As Graphics = Graphics.FromImage(moveIcons(xx).Image)
            g.DrawImage([Shared].Images.Get("タイル移動" & [Shared].Catalog.GetDirectionLabel(xx)), 0, 0, New Rectangle(0, 0, 30, 30), GraphicsUnit.Pixel)
        End Using
        moveIcons(xx).Refresh()
    End Sub
    ''' <summary>
    ''' Moves the tile's unit one step in the clicked direction. A step inside the area goes through
    ''' CanMove and StepDirection. A crossing needs GetNeighborId to find a neighbour, HasRoad to be
    ''' True and IsPlotOpen to accept the arriving plot. Both paths charge GetBuildCost of the
    ''' destination less MoveCostDown, place the unit on the new plot and then empty the old one. A
    ''' declined food prompt returns before anything changes.
    ''' </summary>
    Private Sub MoveIcon_MouseClick(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Right Then
            HideScreen()
            Exit Sub
        End If
        ' The Tag is cast straight to a Direction. This works because New gives move icon sb the
        ' Tag sb, and ShowActionIcons uses the same index as the direction.
        Dim syoku As LabelTables.Direction = CType(sender, PictureBox).Tag
        Dim map As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, selectedTile)
        [Shared].Military.SetCurrentUnitId(map.Stat12)
        If ConfirmNoFood(map.Stat12) = False Then
            Exit Sub
        End If
        With map
            Dim xx As Integer = .Stat15
            Dim yy As Integer = .Stat16
            ' When CanMove returns False, the unit may instead cross to the neighbouring area in that
            ' direction.
            If [Shared].Kingdom.CanMove(xx, yy, syoku) Then
                ' StepDirection moves xx and yy, which started as the unit's Stat15 and Stat16, to
                ' the destination coordinates.
                [Shared].Kingdom.StepDirection(xx, yy, syoku)
                Dim newmap As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, xx, yy)
                [Shared].Military.MarkUnitChanged(.Stat12)
                ' SetUnitAmount receives the difference as it is, even when MoveCostDown makes it
                ' 0 or less.
                [Shared].Military.SetUnitAmount(.Stat12, [Shared].Kingdom.GetBuildCost(newmap.Stat07, newmap.Stat17, newmap.Stat04) - [Shared].Military.CalcEquipmentBonus(.Stat12, LabelTables.Trait.MoveCostDown))

                Dim y As Integer = [Shared].Kingdom.GetBuildCost(newmap.Stat07, newmap.Stat17, newmap.Stat04) - [Shared].Military.CalcEquipmentBonus(.Stat12, LabelTables.Trait.MoveCostDown)
                ' Only a positive amount is added to the TotalMoveActionPoints statistic.
                If y > 0 Then
                    [Shared].Military.AddParameter(LabelTables.StatKey.TotalMoveActionPoints, y)
                End If

                ' The unit is placed before the origin is cleared. .Stat02 and .Stat03 still name
                ' the origin plot, because map was read before the move.
                [Shared].Kingdom.SetPlotLevel([Shared].Kingdom.CurrentMapId, xx, yy, .Stat12)
                [Shared].Kingdom.SetPlotLevel(.Stat02, .Stat03, 0)
            Else
                Dim next1 As Integer = [Shared].Kingdom.GetNeighborId([Shared].Kingdom.CurrentMapId, syoku)
                If next1 > 0 Then
                    If [Shared].Kingdom.HasRoad([Shared].Kingdom.CurrentMapId, next1) = True Then
                        [Shared].Kingdom.GetOppositeDirection(.Stat15, .Stat16, xx, yy)
                        If [Shared].Kingdom.IsPlotOpen(next1, xx, yy) Then
                            Dim newmap As PlayerStatus = [Shared].Kingdom.FindPlot(next1, xx, yy)
                            [Shared].Military.MarkUnitChanged(.Stat12)
                            [Shared].Military.SetUnitAmount(.Stat12, [Shared].Kingdom.GetBuildCost(newmap.Stat07, newmap.Stat17, newmap.Stat04) - [Shared].Military.CalcEquipmentBonus(.Stat12, LabelTables.Trait.MoveCostDown))
                            Dim y As Integer = [Shared].Kingdom.GetBuildCost(newmap.Stat07, newmap.Stat17, newmap.Stat04) - [Shared].Military.CalcEquipmentBonus(.Stat12, LabelTables.Trait.MoveCostDown)
                            If y > 0 Then
                                [Shared].Military.AddParameter(LabelTables.StatKey.TotalMoveActionPoints, y)
                            End If
                            [Shared].Kingdom.SetPlotLevel(next1, xx, yy, .Stat12)
                            [Shared].Kingdom.SetPlotLevel(.Stat02, .Stat03, 0)
                            ' Changing CurrentMapId directly skips EnterArea, so selectedTile
                            ' keeps its old number until the pointer moves. DrawMap below still
                            ' paints the new area.
                            [Shared].Kingdom.CurrentMapId = next1
                        End If
                    End If
                End If
            End If
        End With
        HideActionIcons()
        DrawMap()
    End Sub

    ''' <summary>
    ''' The explore actions and moves both call this. A False return makes MoveIcon_MouseClick exit
    ''' at once, while the explore cases skip Explore but still redraw.
    ''' </summary>
    Private Function ConfirmNoFood(unit As Integer) As Boolean
        Dim okr As Boolean = True
        ' Confirmation is asked only when Config("checknofood") is "0" and IsUnitReady returns True for
        ' the unit. Only Cancel stops the action.
        If [Shared].Config("checknofood") = "0" Then
            If [Shared].Military.IsUnitReady(unit) Then
                Dim kif As String = "食料がありませんが、行動しますか?"
                If ShowMessage(kif, True) = Windows.Forms.DialogResult.Cancel Then
                    okr = False
                End If
            End If
        End If
        Return okr
    End Function

    ''' <summary>
    ''' Fills pbTileInfo with the map pixels under it, then with centred lines from
    ''' GetPlotDescription for selectedTile. Empty strings take no row, so the descriptions a,
    ''' empty, b draw rows at 0 and 20. The 80 px box shows four 20 px rows. With no selection only
    ''' the copied background is drawn, but the box is still made visible.
    ''' </summary>
    Private Sub DrawTileInfo()
        Using g As Graphics = Graphics.FromImage(pbTileInfo.Image)
            With pbTileInfo
                g.DrawImage(Disp.Image, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
            End With
            If selectedTile > 0 Then
                Dim tekisuu() As String = [Shared].Kingdom.GetPlotDescription(selectedTile)
                Dim kanren As Integer = 0
                For yy As Integer = 0 To tekisuu.Count - 1
                    If tekisuu(yy) <> "" Then
                        MiscTools.DrawTextWithOutline(g, tekisuu(yy), UiFonts.UiFont14Bold, 1, 0, kanren * 20, pbTileInfo.Width, 20, Color.White, Color.Black, StringAlignment.Center, StringAlignment.Center)
                        kanren += 1
                    End If
                Next
            End If
        End Using
        pbTileInfo.Refresh()
        pbTileInfo.Visible = True
    End Sub

    ''' <summary>
    ''' Builds one line of text for an action and draws it centred over the map pixels copied under
    ''' pbDescription. The exploration and return texts add the CalcSkillPower cost. Modify,
    ''' Dismantle and Bombard choose between two texts by IsNotMaze, HasTask and IsSettlement. An
    ''' action with no case leaves names empty, and only the background is shown.
    ''' </summary>
    Private Sub ShowActionDescription(tt As LabelTables.UnitAction)
        Using g As Graphics = Graphics.FromImage(pbDescription.Image)
            g.DrawImage(Disp.Image, 0, 0, New Rectangle(pbDescription.Left, pbDescription.Top, pbDescription.Width, pbDescription.Height), GraphicsUnit.Pixel)
            Dim names As String = ""
            Dim map As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, selectedTile)
            Select Case tt
                Case LabelTables.UnitAction.Expedition
                    names = "迷宮を探検します" & " 消費行動力" & [Shared].Military.CalcSkillPower(tt, 0, 0, map.Stat02)
                Case LabelTables.UnitAction.GreatExpedition
                    names = "迷宮を探検します" & " 消費行動力" & [Shared].Military.CalcSkillPower(tt, 0, 0, map.Stat02)
                Case LabelTables.UnitAction.Construct
                    names = "改善を設置します"
                Case LabelTables.UnitAction.Modify
                    If [Shared].Kingdom.IsNotMaze(selectedTile) = True Then
                        names = "生産する商品を変更します"
                    Else
                        names = "捕まえた馬車馬の方針を変更します"
                    End If
                Case LabelTables.UnitAction.Logging
                    names = "森林を伐採します"
                Case LabelTables.UnitAction.Dismantle
                    If [Shared].Stats.HasTask(map.Stat01) = False Then
                        names = "改善を解体します"
                    Else
                        names = "長期契約を解除します"
                    End If
                Case LabelTables.UnitAction.Planting
                    names = "タイルを森林にします"
                Case LabelTables.UnitAction.Repair
                    names = "改善を修理します（修理するまで生産できません）"
                Case LabelTables.UnitAction.Rest
                    names = "ユニットを休息させます　行動力が多いほど体力が回復します"
                Case LabelTables.UnitAction.[Return]
                    names = "ユニットを帰還させます" & " 消費行動力" & [Shared].Military.CalcSkillPower(tt, 0, 0, map.Stat02)
                Case LabelTables.UnitAction.Explore
                    names = "タイルを探索します" & " 消費行動力" & [Shared].Military.CalcSkillPower(tt, map.Stat07, map.Stat17, map.Stat02)
                Case LabelTables.UnitAction.GreatExplore
                    names = "タイルを探索します" & " 消費行動力" & [Shared].Military.CalcSkillPower(tt, map.Stat07, map.Stat17, map.Stat02)
                Case LabelTables.UnitAction.Bombard
                    If [Shared].Kingdom.IsSettlement(selectedTile) = True Then
                        names = "大砲を配備します"
                    Else
                        names = "タイルに大砲を射ち、モンスター遭遇率を下げます"
                    End If
                Case LabelTables.UnitAction.Deploy
                    names = "ユニットを出陣させます"
                Case LabelTables.UnitAction.Contract
                    names = "都市と長期契約をします"
            End Select
            If names <> "" Then
                MiscTools.DrawStringSmooth(g, names, UiFonts.UiFont12, New RectangleF(0, 0, pbDescription.Width, pbDescription.Height), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            End If
        End Using
        With pbDescription
            .Refresh()
            .Visible = True
        End With
    End Sub
    ''' <summary>
    ''' The label's Tag, 0 to 3, is stored as the catch setting, and the highlight is redrawn at
    ''' once.
    ''' </summary>
    Private Sub CatchOption_MouseClick(sender As Object, e As MouseEventArgs)
        Dim xx As Integer = CType(sender, PictureBox).Tag
        [Shared].Config("catch") = xx
        UpdateCatchOptions()
    End Sub

    ''' <summary>
    ''' Only "0", "1" and "2" select their own label. Any other setting, including 3, highlights the
    ''' last one.
    ''' </summary>
    Private Sub UpdateCatchOptions()
        If [Shared].Config("catch") = "0" Then
            catchOptionLabels(0).DrawBorder = True
            catchOptionLabels(1).DrawBorder = False
            catchOptionLabels(2).DrawBorder = False
            catchOptionLabels(3).DrawBorder = False
        ElseIf [Shared].Config("catch") = "1" Then
            catchOptionLabels(0).DrawBorder = False
            catchOptionLabels(1).DrawBorder = True
            catchOptionLabels(2).DrawBorder = False
            catchOptionLabels(3).DrawBorder = False
        ElseIf [Shared].Config("catch") = "2" Then
            catchOptionLabels(0).DrawBorder = False
            catchOptionLabels(1).DrawBorder = False
            catchOptionLabels(2).DrawBorder = True
            catchOptionLabels(3).DrawBorder = False
        Else
            catchOptionLabels(0).DrawBorder = False
            catchOptionLabels(1).DrawBorder = False
            catchOptionLabels(2).DrawBorder = False
            catchOptionLabels(3).DrawBorder = True
        End If
        For sb As Integer = 0 To catchOptionLabels.Count - 1
            catchOptionLabels(sb).Redraw()
        Next
    End Sub
    ''' <summary>
    ''' Shows text in an InputDialog on Disp and returns its Result, read as soon as ShowList
    ''' returns. The text is split on CR after CRLF is turned into CR, with one block per line at y
    ''' = 10 + 10 * index. yesno adds the Cancel button. dialog is set for the duration so that
    ''' HandleKey forwards keys, then released, and Disp is brought forward and refocused.
    ''' </summary>
    Protected Function ShowMessage(text As String, Optional yesno As Boolean = False, Optional yy As String = "はい") As System.Windows.Forms.DialogResult
        Dim naiyou As New Collection
        Dim moji() As String = text.Replace(vbCrLf, vbCr).Split(CChar(vbCr))
        For ctlcnt As Integer = 0 To moji.Count - 1
            GraphicsHelpers.AddTextBlock(naiyou, moji(ctlcnt), -10000, "", "", 20, 10 + ctlcnt * 10, 300, 20, StringAlignment.Near, Nothing, "")
        Next
        dialog = New InputDialog([Shared].MainForm)
        With dialog
            .SetSourcePicture(Disp)
            .ShowCancel = yesno
            .ShowList(naiyou)
            ShowMessage = .Result
            .DisposeResources()
        End With
        dialog = Nothing
        Disp.BringToFront()
        Disp.Focus()
    End Function
    ''' <summary>
    ''' Offers the three capturePolicyNames as rows of 0, name and index, with the column layout
    ''' looked up under a fixed key. A non-empty reply is converted with CInt and stored as the
    ''' dungeon's kind by SetMemberKind, and the map is redrawn. An empty reply changes nothing.
    ''' </summary>
    Private Sub SelectCapturePolicy(dungeonId As Integer)
        Dim naiyou As New Collection
        GraphicsHelpers.AddTextBlock(naiyou, "捕まえた馬車馬の方針を設定してください", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
        Dim ary As New ArrayList
        Dim list(capturePolicyNames.Count - 1) As FieldRow
        For ctlcnt As Integer = 0 To capturePolicyNames.Count - 1
            list(ctlcnt) = New FieldRow(10, False)
            With list(ctlcnt)
                .AppendText = 0
                .AppendText = capturePolicyNames(ctlcnt)
                .AppendText = ctlcnt
            End With
            ary.Add(list(ctlcnt))
        Next
        Dim mess1 As String = ShowChoiceDialog(naiyou, [Shared].Texts.GetColumnLayout("馬車馬方針"), ary, "ID", InputDialog.CallbackKind.None, Nothing)

        If mess1 <> "" Then
            [Shared].Military.SetMemberKind(dungeonId, CInt(mess1))
            DrawMap()
        End If

    End Sub
    ''' <summary>
    ''' Returns the dialog's CurrentText when it closes with OK and an empty string otherwise, so
    ''' callers treat "" as cancelled.
    ''' </summary>
    Protected Function ShowChoiceDialog(daiwaku As Collection, xn As Collection, abb As ArrayList, bm As String, Optional kenpin As InputDialog.CallbackKind = InputDialog.CallbackKind.None, Optional kk As UiCallbacks.MessageReturnHandler = Nothing) As String
        Dim data As String = ""
        dialog = New InputDialog([Shared].MainForm)
        With dialog
            .SetSourcePicture(Disp)
            .ShowChoice(daiwaku, xn, abb, bm, kenpin, kk)
            If dialog.Result = Windows.Forms.DialogResult.OK Then
                data = dialog.CurrentText
            End If
            dialog.DisposeResources()
        End With
        dialog = Nothing
        Disp.Focus()
        Return data
    End Function
    ''' <summary>
    ''' Plays a five-frame shell animation on tile xxx, then repaints. Each frame restores the
    ''' captured screen and draws the shell at X + 13 * i - 5, Y + 16 * i, so frame 5 lands at (X +
    ''' 60, Y + 80). With a 50 ms sleep per frame, the flight lasts about a quarter of a second.
    ''' isBusy and the Fire events bracket the animation, and selectedTile ends at 0.
    ''' </summary>
    Private Sub FireCannon(xxx As Integer)
        RaiseEvent FireStarted()
        isBusy = True
        HideActionIcons()
        Dim nowpic As Bitmap = GraphicsHelpers.CaptureControlBitmap(Disp)
        Dim kaisuu As Integer = 5
        [Shared].Sounds.PlayTrack("発射")
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            For ctlcnt As Integer = 1 To kaisuu
                Dim ix As Integer = tilePositions(xxx).X + (65 \ kaisuu) * ctlcnt - 5
                Dim iy As Integer = tilePositions(xxx).Y + (80 \ kaisuu) * ctlcnt
                g.DrawImage(nowpic, 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), GraphicsUnit.Pixel)
                g.DrawImage([Shared].Images.Get("砲弾"), ix, iy, New Rectangle(0, 0, 10, 10), GraphicsUnit.Pixel)
                Disp.Refresh()
                ' DoEvents lets Disp paint each frame. Input arriving meanwhile meets isBusy and
                ' is dropped.
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            Next
        End Using
        DrawMap()
        isBusy = False
        RaiseEvent FireFinished()
        selectedTile = 0
    End Sub
    ''' <summary>
    ''' Unlike the other area changes, this one hides the tile info box after entering.
    ''' </summary>
    Private Sub cMap_TargetSelected(xxx As Integer) Handles cMap.TargetSelected
        EnterArea(xxx)
        pbTileInfo.Visible = False
    End Sub

    ''' <summary>
    ''' Each side panel's Dismissed event re-enters the current area, which redraws the map and
    ''' shows Disp again.
    ''' </summary>
    Private Sub fImprovement_Dismissed() Handles fImprovement.Dismissed
        EnterArea([Shared].Kingdom.CurrentMapId)
    End Sub
    Private Sub fImprovement_BackClicked() Handles fImprovement.BackClicked
    End Sub
    Private Sub fProduct_Dismissed() Handles fProduct.Dismissed
        EnterArea([Shared].Kingdom.CurrentMapId)
    End Sub

    Private Sub fStarting_Dismissed() Handles fStarting.Dismissed
        EnterArea([Shared].Kingdom.CurrentMapId)
    End Sub

    Private Sub fEquipCannon_Dismissed() Handles fEquipCannon.Dismissed
        EnterArea([Shared].Kingdom.CurrentMapId)
    End Sub
    ''' <summary>
    ''' Marks the explore speed buttons from PrimaryResource, the index that ExploreSpeed_MouseClick
    ''' writes, and redraws all five.
    ''' </summary>
    Private Sub UpdateExploreSpeed()
        Dim xx As Integer = [Shared].Military.PrimaryResource
        If xx >= 0 AndAlso xx < 5 Then
            If xx > 0 Then
                For sb As Integer = 0 To xx
                    exploreSpeedButtons(sb).UseActiveImage = False
                Next
            End If
            ' This loop also covers index xx after the first loop cleared it. Buttons below the
            ' chosen speed end inactive, and the chosen one and those above end active. With PrimaryResource =
            ' 2, buttons 0 and 1 are inactive and 2 to 4 are active. A value outside 0 to 4 leaves
            ' the buttons unchanged.
            For sb As Integer = xx To exploreSpeedButtons.Count - 1
                exploreSpeedButtons(sb).UseActiveImage = True
            Next
        End If
        For sb As Integer = 0 To exploreSpeedButtons.Count - 1
            exploreSpeedButtons(sb).Redraw()
        Next
    End Sub
    Private Sub UpdateBattleSpeed()
        Dim xx As Integer = [Shared].Military.SecondaryResource
        If xx >= 0 AndAlso xx < 5 Then
            If xx > 0 Then
                For sb As Integer = 0 To xx
                    battleSpeedButtons(sb).UseActiveImage = False
                Next
            End If
            ' Same rule as UpdateExploreSpeed, driven by SecondaryResource.
            For sb As Integer = xx To battleSpeedButtons.Count - 1
                battleSpeedButtons(sb).UseActiveImage = True
            Next
        End If

        For sb As Integer = 0 To battleSpeedButtons.Count - 1
            battleSpeedButtons(sb).Redraw()
        Next
    End Sub
    ''' <summary>
    ''' The clicked button's Tag, 0 to 4, becomes PrimaryResource. BattleSpeed_MouseClick does the
    ''' same for SecondaryResource.
    ''' </summary>
    Private Sub ExploreSpeed_MouseClick(sender As Object, e As MouseEventArgs)
        Dim xx As Integer = CType(sender, PictureBox).Tag
        [Shared].Military.PrimaryResource = xx
        UpdateExploreSpeed()
    End Sub
    Private Sub BattleSpeed_MouseClick(sender As Object, e As MouseEventArgs)
        Dim xx As Integer = CType(sender, PictureBox).Tag
        [Shared].Military.SecondaryResource = xx
        UpdateBattleSpeed()
    End Sub
    Private Sub lbCity_Click(sender As Object, e As EventArgs) Handles lbCity.Click
        HideScreen()
    End Sub

    ''' <summary>
    ''' A request from fSearch re-enters the current area. Its opening and closing are passed on as
    ''' FireStarted and FireFinished.
    ''' </summary>
    Private Sub fSearch_ActionRequested() Handles fSearch.ActionRequested
        EnterArea([Shared].Kingdom.CurrentMapId)
    End Sub

    Private Sub fSearch_OpeningRequested() Handles fSearch.OpeningRequested
        RaiseEvent FireStarted()
    End Sub

    Private Sub fSearch_Closed() Handles fSearch.Closed
        RaiseEvent FireFinished()
    End Sub
    ''' <summary>
    ''' Moving the pointer onto the unit tip hides it.
    ''' </summary>
    Private Sub pbUnitTips_MouseMove(sender As Object, e As MouseEventArgs) Handles pbUnitTips.MouseMove
        pbUnitTips.Visible = False
    End Sub

    Private Sub fContract_Dismissed() Handles fContract.Dismissed
        EnterArea([Shared].Kingdom.CurrentMapId)
    End Sub

    ''' <summary>
    ''' HandleKey already sets Handled. SuppressKeyPress also stops the KeyPress that would
    ''' otherwise follow.
    ''' </summary>
    Private Sub Disp_KeyDown(sender As Object, e As KeyEventArgs) Handles Disp.KeyDown
        HandleKey(e)
        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    ''' <summary>
    ''' Signatures for the Cancelled, FireStarted and FireFinished events; none of them carries
    ''' arguments.
    ''' </summary>
    Public Delegate Sub CancelHandler()
    Public Delegate Sub FireStartHandler()
    Public Delegate Sub FireEndHandler()

End Class
