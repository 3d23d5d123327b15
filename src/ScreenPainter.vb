''' <summary>
''' Draws the battle scene and several info panels onto a supplied Graphics surface: enemy units on
''' a slanted grid, soldier sprites placed through a timeline lookup, trap and attack effects cut
''' from sprite sheets, and text blocks for horse breeding and item lists. ComputeUnitPosition and
''' FindUnitPosition turn grid or timeline coordinates into pixel positions, and the drawing
''' routines place every image and caption at offsets from those results. Units are painted in
''' ascending Pan order, so a higher Pan covers a lower one, and captions are drawn after all
''' sprites so they stay on top. Images are fetched by name from [Shared].Images, and unit data
''' comes from shared lookups such as [Shared].Events.
''' </summary>
Module ScreenPainter

    ''' <summary>
    ''' （補助用）
    ''' </summary>
    Private Const BaseX As Integer = 580

    ''' <summary>
    ''' 部隊の座標を求める[ 0,0 ]
    ''' </summary>
    ''' <param name="unitX">座標X</param>
    ''' <param name="unitY">座標Y</param>
    ''' <param name="drawX">座標X[Out]</param>
    ''' <param name="drawY">座標Y[Out]</param>
    ''' <param name="unitSize">部隊サイズ</param>
    Public Sub ComputeUnitPosition(unitX As Integer, unitY As Integer, ByRef drawX As Integer, ByRef drawY As Integer, unitSize As Integer)
        ' Origin is 580,390. Each unitX step moves 80 px left, each unitY row moves 50 px down and
        ' 20 px left, and each size step moves 100 px left. For example, unitX=1, unitY=2,
        ' unitSize=1 gives drawX = 580-80-100+40-40 = 400 and drawY = 390+100-20 = 470.
        Dim 開始X As Integer = 580
        Dim 開始Y As Integer = 390

        drawX = 開始X - (unitX * 80) - (unitSize * 100) + 40 - (unitY * 20)
        drawY = 開始Y + (unitY * 50) - 20

        ' Units larger than one cell are raised 80 px per extra size step. unitSize=2 at unitY=0
        ' gives drawY = 370-80 = 290.
        If unitSize > 1 Then
            drawY -= (unitSize - 1) * 80
        End If
    End Sub

    ''' <summary>
    ''' 部隊を表示する
    ''' </summary>
    ''' <param name="g">描写対象</param>
    ''' <param name="部隊達">部隊コレクション</param>
    ''' <param name="minID">攻撃中の部隊ID(0以下で無し)</param>
    Public Sub DrawBattleUnits(ByRef g As Graphics, 部隊達 As Collection, ByRef x As SettingsRecord, minID As Integer, Optional msgw As ControlState = Nothing, Optional msgID As Integer = 0)
        '
        ' 部隊描写
        '
        Dim Index As Integer
        ' Draw order: for each Index the inner loop takes the first unit whose Pan equals it and
        ' then exits. Units therefore paint back to front by Pan, a duplicate Pan draws only its
        ' first unit, and a Pan outside 0..Count-1 is never drawn.
        For Index = 0 To 部隊達.Count - 1
            For Each M As ExtendedRecord In 部隊達
                If M.Pan = Index Then
                    ' Only units with a positive Offset that are not Muted are drawn. A matched
                    ' unit that fails this test still ends the search for that Index.
                    If M.Offset > 0 AndAlso M.Muted = False Then
                        ' Enemy data is looked up by Depth. Slot8 serves as the unit's size in
                        ' cells for both position and image area, and Slot0 selects the image.
                        Dim unit As SaveRecord = [Shared].Events.FindEnemy(M.Depth)

                        Dim sx As Integer = 0
                        Dim sy As Integer = 0
                        ComputeUnitPosition(M.Bass, M.Mid, sx, sy, unit.Slot8)

                        ' The image name is "m" plus Slot0 as three digits, so Slot0=7 gives
                        ' "m007".
                        Dim filename As String = "m" & unit.Slot0.ToString("000")
                        ' The source area is Slot8*100 px square from the image's top-left corner,
                        ' so a size-2 unit draws a 200x200 region.
                        g.DrawImage([Shared].Images.Get(filename), sx, sy, New Rectangle(0, 0, unit.Slot8 * 100, unit.Slot8 * 100), GraphicsUnit.Pixel)
                    End If
                    Exit For
                End If
                M = Nothing
            Next
        Next

        '
        ' メッセージ描写(攻撃中)
        '
        If minID > 0 Then
            ' The attacking unit is read by the key "ID" plus minID, so the collection must hold
            ' it under that key.
            Dim unit As ExtendedRecord = 部隊達("ID" & minID)
            Dim sx As Integer = 0
            Dim sy As Integer = 0
            ' This uses the record's Rate as the size, not the enemy's Slot8. The caption sits
            ' Rate*100-20 px below the position, which is 20 px above the bottom of the unit's
            ' square.
            ComputeUnitPosition(unit.Bass, unit.Mid, sx, sy, unit.Rate)
            sy += unit.Rate * 100 - 20
            MiscTools.DrawStringSmooth(g, [Shared].Military.GetCatalogName(unit.Depth) & "の攻撃", UiFonts.UiFont12, New Rectangle(sx, sy, 300, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            unit = Nothing
        End If

        '
        ' メッセージ描写
        '
        For Each Mono As ExtendedRecord In 部隊達
            ' Every unit with a non-empty Title gets it drawn, whatever its Offset or Muted state.
            ' The text is centred across the unit's width in red and yellow.
            If Mono.Title <> "" Then
                Dim unit As SaveRecord = [Shared].Events.FindEnemy(Mono.Depth)
                Dim sx As Integer = 0
                Dim sy As Integer = 0
                ComputeUnitPosition(Mono.Bass, Mono.Mid, sx, sy, unit.Slot8)
                sy += unit.Slot8 * 100 - 20
                MiscTools.DrawTextWithOutline(g, Mono.Title, UiFonts.UiFont18Bold, 1, sx, sy, unit.Slot8 * 100, 30, Color.Red, Color.Yellow, StringAlignment.Center, StringAlignment.Center)
            End If
            Mono = Nothing
        Next

    End Sub


    ''' <summary>
    ''' 座標から部隊を取得する
    ''' </summary>
    ''' <param name="posX">[Out]描画位置X</param>
    ''' <param name="posY">[Out]描画位置Y</param>
    Public Function FindUnitPosition(x As Integer, y As Integer, 行軍部隊ID As Integer, ByRef posX As Integer, ByRef posY As Integer) As Boolean
        Dim is_上手く取得できた = False
        ' Scans the timeline for the first QuintRecord whose ValueTwo and ValueThree match x and
        ' y. If none matches it returns False and leaves posX and posY unchanged.
        Dim timeline As Collection = [Shared].Events.GetSpells()
        '
        ' 現在の配置を取得(from A)
        '
        For Each toki As QuintRecord In timeline
            If toki.ValueTwo = x AndAlso toki.ValueThree = y Then
                ' ValueFour steps 50 px right; each step of ValueFive below 4 moves 10 px left and
                ' 55 px up; each marching ID moves 70 px left. For example, ValueFour=1,
                ' ValueFive=2, ID=1 gives posX = 980+50-20-70 = 940 and posY = 550-110 = 440.
                posX = (980 + toki.ValueFour * 50) - (4 - toki.ValueFive) * 10 - 行軍部隊ID * 70
                posY = 550 - (4 - toki.ValueFive) * 55
                is_上手く取得できた = True
                Exit For
            End If
            toki = Nothing
        Next

        Return is_上手く取得できた
    End Function

    ''' <summary>
    ''' 部隊を表示する
    ''' </summary>
    ''' <param name="g">描写対象</param>
    ''' <param name="部隊コレクション">ユニットデータ</param>
    ''' <param name="キャラID">戦闘キャラ</param>
    Public Sub DrawSoldierSlots(ByRef g As Graphics, ByRef 部隊コレクション As Collection, ByRef x As SettingsRecord, Optional 行軍部隊ID As Integer = 0, Optional キャラID As Integer = 0, Optional 行動 As DrawKind = DrawKind.Plain, Optional 部隊ID As Integer = 0, Optional 行動位置 As LabelTables.TrapKind = 0, Optional 行動番号 As Integer = 0, Optional msgw As ControlState = Nothing)


        ' The timeline is fetched once and used only in the trap-effect section, where a matching
        ' entry must exist before anything is drawn.
        Dim timeline As Collection = [Shared].Events.GetSpells() 'A:時構造

        '
        ' 部隊
        '
        Dim Index As Integer
        ' Uses the same Pan-ordered painting as DrawBattleUnits.
        For Index = 0 To 部隊コレクション.Count - 1
            For Each M As ExtendedRecord In 部隊コレクション

                If M.Pan = Index Then
                    Dim posX As Integer = 0
                    Dim posY As Integer = 0
                    ' Position comes from the timeline entry for x.Channel1 and the unit's Volume.
                    ' posX and posY start at 0 for each unit, so a unit with no entry is drawn at
                    ' the top-left corner.
                    FindUnitPosition(x.Channel1, M.Volume, 行軍部隊ID, posX, posY)
                    ' The sprite name is "兵士_" plus a suffix. A unit whose Offset is 0 or less
                    ' always gets "4", whatever the action.
                    Dim filename As String = "兵士_"
                    If M.Offset > 0 Then
                        Select Case 行動
                            ' For plain, rider and horse actions, every living unit uses the
                            ' character ID as its suffix.
                            Case DrawKind.Plain, DrawKind.Rider, DrawKind.Horse
                                filename &= キャラID
                            Case DrawKind.Formation
                                ' The acting unit is the one whose Checksum equals 部隊ID. Here it
                                ' gets "6" and the others get "5"; under Banner the pair is "3"
                                ' and "0".
                                If M.Checksum = 部隊ID Then
                                    filename &= "6"
                                Else
                                    filename &= "5"
                                End If
                            Case DrawKind.Banner
                                If M.Checksum = 部隊ID Then
                                    filename &= "3"
                                Else
                                    filename &= "0"
                                End If
                            ' Under Guard, non-acting units get "0", and the acting unit's suffix
                            ' and switch icon depend on the trap kind.
                            Case DrawKind.Guard
                                Dim need_描写 As Boolean = True
                                If M.Checksum = 部隊ID Then
                                    ' BearTrap gives the acting unit "0" straight away. From step
                                    ' 1 onward the switch icon is also skipped, but the soldier is
                                    ' still drawn after the Select.
                                    If 行動位置 = LabelTables.TrapKind.BearTrap Then
                                        filename &= "0"
                                        If 行動番号 > 0 Then
                                            need_描写 = False
                                        End If
                                    End If
                                    If need_描写 = False Then
                                        Exit Select
                                    End If
                                    Dim num As Integer = CInt(行動位置)
                                    ' The switch icon is "sw" plus the trap kind's number in two
                                    ' digits, drawn 50x50 at +50,+100 from the soldier.
                                    g.DrawImage([Shared].Images.Get("sw" & num.ToString("00")), posX + 50, posY + 100, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)

                                    ' At step 0 RollingStone shows suffix "4" and shifts the
                                    ' soldier 50 px left; later steps show "0". BearTrap leaves
                                    ' the Select here because it already received its "0".
                                    If 行動位置 = LabelTables.TrapKind.RollingStone Then
                                        If 行動番号 = 0 Then
                                            filename &= "4"
                                            posX -= 50
                                        Else
                                            filename &= "0"
                                        End If
                                    ElseIf 行動位置 = LabelTables.TrapKind.BearTrap Then
                                        Exit Select
                                    Else
                                        filename &= "0"
                                    End If
                                Else
                                    filename &= "0"
                                End If
                            ' Any other action, including Treasure, leaves the name as "兵士_" with
                            ' no suffix.
                            Case Else
                                Exit Select
                        End Select
                    Else
                        filename &= "4"
                    End If

                    g.DrawImage([Shared].Images.Get(filename), posX, posY, New Rectangle(0, 0, 150, 150), GraphicsUnit.Pixel)

                    ' The acting unit under Rider gets a 50x50 bag icon at +60,+100.
                    If 行動 = DrawKind.Rider AndAlso M.Checksum = 部隊ID Then
                        g.DrawImage([Shared].Images.Get("袋"), posX + 60, posY + 100, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                    End If

                    Exit For
                End If
                M = Nothing
            Next
        Next

        '
        ' メッセージ描写(攻撃)
        '
        If 行動 = DrawKind.Formation Then
            Dim posX As Integer = 0
            Dim posY As Integer = 0
            ' With a positive 部隊ID, only that unit gets the "兵士<Volume>の攻撃" caption, placed 130 px
            ' below its position. Otherwise every titled unit shows its Title.
            If 部隊ID > 0 Then
                Dim unit As ExtendedRecord = 部隊コレクション("ID" & 部隊ID)
                FindUnitPosition(x.Channel1, unit.Volume, 行軍部隊ID, posX, posY)
                posY += 130
                MiscTools.DrawStringSmooth(g, "兵士" & unit.Volume & "の攻撃", UiFonts.UiFont12, New RectangleF(posX, posY, 150, 30), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                unit = Nothing
            Else

                For Each Mono As ExtendedRecord In 部隊コレクション
                    If Mono.Title <> "" Then
                        ' posX and posY are shared across this loop. If a unit has no timeline
                        ' entry, the previous unit's position carries over.
                        FindUnitPosition(x.Channel1, Mono.Volume, 行軍部隊ID, posX, posY)
                        posY += 130
                        MiscTools.DrawTextWithOutline(g, Mono.Title, UiFonts.UiFont18Bold, 1, posX, posY, 150, 30, Color.Red, Color.Yellow, StringAlignment.Center, StringAlignment.Center)
                    End If
                    Mono = Nothing
                Next
            End If
        End If

        If 行動 = DrawKind.Horse Then
            ' 行動位置 is used here only as a number that selects the horse image. The image is drawn
            ' 200x200 at the fixed point 440,390.
            Dim filename As String = "horse" & CInt(行動位置) & "_large"
            Dim xx As Integer = 440
            Dim yy As Integer = 390
            g.DrawImage([Shared].Images.Get(filename), xx, yy, New Rectangle(0, 0, 200, 200), GraphicsUnit.Pixel)
        End If


        ' The treasure chest is drawn at the fixed point 480,390 from a 125x125 region.
        If 行動 = DrawKind.Treasure Then
            Dim xx As Integer = 480
            Dim yy As Integer = 390
            g.DrawImage([Shared].Images.Get("takarabako"), xx, yy, New Rectangle(0, 0, 125, 125), GraphicsUnit.Pixel)
        End If

        '
        ' 部隊(攻撃)
        '
        If 行動 = DrawKind.Guard AndAlso 行動番号 > 0 Then

            ' From step 1 onward under Guard, the acting unit's effect is drawn once, at the first
            ' timeline entry matching Channel1 and its Volume.
            For Each par_Mono As ExtendedRecord In 部隊コレクション
                If par_Mono.Checksum = 部隊ID Then
                    '
                    ' マーク描写
                    '
                    For Each Toki As QuintRecord In timeline
                        If Toki.ValueTwo = x.Channel1 AndAlso Toki.ValueThree = par_Mono.Volume Then

                            Dim posX As Integer = 0
                            Dim posY As Integer = 0
                            FindUnitPosition(x.Channel1, par_Mono.Volume, 行軍部隊ID, posX, posY)

                            ' CStr of the enum yields its number, so the sheet name is "te" plus
                            ' the trap kind in two digits.
                            Dim filename As String = "te" & Integer.Parse(CStr(行動位置)).ToString("00")


                            Dim size_x As Integer = 0
                            Dim size_y As Integer = 0
                            Dim cut_x As Integer = 0
                            Dim cut_y As Integer = 0
                            ' size_x and size_y give the source region, and cut_x and cut_y its
                            ' top-left point in the sheet. A kind not listed keeps all zeros and
                            ' draws an empty region.
                            Select Case 行動位置
                                ' BigLandmine uses a separate file per step, suffixed "_" plus
                                ' step-1. The 800x630 frame is centred on the 150 px soldier (posX
                                ' moves 325 left) and pinned to the top edge.
                                Case LabelTables.TrapKind.BigLandmine
                                    size_x = 800
                                    size_y = 630
                                    filename &= "_" & CInt(行動番号 - 1)
                                    posX -= (size_x - 150) \ 2
                                    posY = 0
                                Case LabelTables.TrapKind.BigRockfall
                                    size_x = 300
                                    size_y = 200
                                    posX += (150 - size_x) \ 2
                                    ' The rock falls as the step rises: with posY=440 and step 3,
                                    ' posY = 88*2 = 176.
                                    posY = ((posY + 0) \ 5) * (行動番号 - 1)
                                Case LabelTables.TrapKind.WoodArrow, LabelTables.TrapKind.IronArrow, LabelTables.TrapKind.PoisonArrow
                                    posY += 70
                                    size_y = 20
                                    ' For steps 1 to 5, posX becomes (posX\5)*step, so posX=940 at
                                    ' step 2 gives 376. Steps 6 to 9 add (posX\5)*(step-5) to
                                    ' posX. Step 10 draws a 25 px slice 55 px right. Steps above
                                    ' 10 keep width 0.
                                    If 行動番号 < 6 Then
                                        size_x = 50
                                        posX = (posX \ 5) * 行動番号
                                    ElseIf 行動番号 < 10 Then
                                        size_x = 50
                                        posX += (posX \ 5) * (行動番号 - 5)
                                    ElseIf 行動番号 = 10 Then
                                        size_x = 25
                                        posX += 55
                                    End If
                                Case LabelTables.TrapKind.AlarmSwitch
                                    size_x = 240
                                    size_y = 240
                                    ' Frames sit in one 240 px wide row, so step 3 reads from
                                    ' cut_x=480. The frame is centred 45 px left and raised 30 px.
                                    cut_x = size_x * (行動番号 - 1)
                                    posX -= (size_x - 150) \ 2
                                    posY -= 30
                                Case LabelTables.TrapKind.SleepGas
                                    ' SleepGas, RollingStone and Confusion clear the name, so the
                                    ' check below draws nothing for them.
                                    filename = ""
                                Case LabelTables.TrapKind.Landmine
                                    size_x = 192
                                    size_y = 192
                                    ' The sheet has five 192 px frames per row. Step 7 reads
                                    ' column 1, row 1, that is cut 192,192. posX moves 21 px left
                                    ' to centre it.
                                    cut_x = size_x * ((行動番号 - 1) Mod 5)
                                    cut_y = size_y * ((行動番号 - 1) \ 5)
                                    posX -= (size_x - 150) \ 2
                                Case LabelTables.TrapKind.RollingStone
                                    filename = ""
                                Case LabelTables.TrapKind.Curse, LabelTables.TrapKind.Summon
                                    size_x = 240
                                    size_y = 240
                                    ' Same strip layout as AlarmSwitch, but raised 60 px.
                                    cut_x = size_x * (行動番号 - 1)
                                    posX -= (size_x - 150) \ 2
                                    posY -= 60
                                Case LabelTables.TrapKind.Rockfall
                                    size_x = 50
                                    size_y = 50
                                    posX += (150 - size_x) \ 2
                                    ' A 50 px rock is centred (posX+50) and falls from above: with
                                    ' posY=440 and step 2, posY = 108.
                                    posY = ((posY + 100) \ 5) * (行動番号 - 1)
                                Case LabelTables.TrapKind.Confusion
                                    filename = ""
                                Case LabelTables.TrapKind.BearTrap
                                    ' BearTrap uses one fixed 100x100 frame at +25,+50, with no
                                    ' animation by step.
                                    size_x = 100
                                    size_y = 100
                                    posX += 25
                                    posY += 50

                            End Select

                            If filename = "" Then
                                Exit For
                            End If
                            g.DrawImage([Shared].Images.Get(filename), posX, posY, New Rectangle(cut_x, cut_y, size_x, size_y), GraphicsUnit.Pixel)
                            Exit For
                        End If
                    Next
                End If
                par_Mono = Nothing
            Next
        End If

        '
        ' メッセージ描写
        '
        If 行動 = DrawKind.Guard AndAlso 行動番号 = 10 Then
            ' Titles are redrawn over the effects only at step 10.
            Dim posX As Integer = 0
            Dim posY As Integer = 0
            For Each Mono As ExtendedRecord In 部隊コレクション
                If Mono.Title <> "" Then
                    FindUnitPosition(x.Channel1, Mono.Volume, 行軍部隊ID, posX, posY)
                    posY += 130
                    MiscTools.DrawTextWithOutline(g, Mono.Title, UiFonts.UiFont18Bold, 1, posX, posY, 150, 30, Color.Red, Color.Yellow, StringAlignment.Center, StringAlignment.Center)
                End If
                Mono = Nothing
            Next
        End If

    End Sub

    ''' <summary>
    ''' Draws one status line for the horse returned by FindHorse, then a 3x5 grid of aptitudes. How
    ''' much is revealed depends on the player's CarriageHorse reward level.
    ''' </summary>
    Public Sub DrawHorseBreedingInfo(ByRef g As Graphics, par_世代ID As Integer, x As Integer, y As Integer)
        Dim 世代 As ControllerSettings = [Shared].Turns.FindHorse(par_世代ID)

        '
        ' ステータス(世代)
        '
        Dim 引退系統の能力 As Integer = [Shared].Player(LabelTables.RewardKind.CarriageHorse)
        ' At level 2 or above Level7 is shown; at level 1 or above the growth type and Range turns
        ' are shown. When Offset is 0 the Threshold count is added, labelled 種付け if Level6 is 1
        ' and 出産 otherwise.
        Dim Msg As String = "世代"
        If 引退系統の能力 > 1 Then
            Msg &= 世代.Level7
        Else
            Msg &= " 不明"
        End If
        If 引退系統の能力 > 0 Then
            Msg &= " 成長 " & [Shared].Catalog.GetGrowthTypeLabel(世代.Level9)
        Else
            Msg &= " 成長 不明"
        End If
        If 引退系統の能力 > 0 Then
            Msg &= " 引退まで" & 世代.Range & "turn"
        Else
            Msg &= " 引退　不明"
        End If
        If 世代.Offset = 0 Then
            If 世代.Level6 = 1 Then
                Msg &= " 種付け" & 世代.Threshold & "回"
            Else
                Msg &= " 出産" & 世代.Threshold & "回"
            End If
        End If
        MiscTools.DrawStringSmooth(g, Msg, UiFonts.UiFont12, New RectangleF(x, y, 400, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

        '
        ' ステータス(素質)
        '

        Dim Ms As String() = {
            "SP素質",
            "ST素質",
            "力素質"
        }
        ' The grid starts 20 px below the status line. Rows are 20 px apart, and value columns
        ' start 60 px right of the label, 60 px apart.
        y += 20
        For Mno = 0 To 2
            MiscTools.DrawStringSmooth(g, Ms(Mno), UiFonts.UiFont12, New RectangleF(x, y + 20 * Mno, 200, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            For sno = 0 To 4
                Dim msg_suuji As String = ""
                msg_suuji &= (sno + 1) & "/"
                ' Values appear only at level 3. Mno picks GetValueD, GetValueE or GetValueF, and
                ' sno indexes 0 to 4, shown as "n/value".
                If 引退系統の能力 = 3 Then
                    Select Case Mno
                        Case 0
                            msg_suuji &= 世代.GetValueD(sno)
                        Case 1
                            msg_suuji &= 世代.GetValueE(sno)
                        Case 2
                            msg_suuji &= 世代.GetValueF(sno)
                    End Select
                Else
                    msg_suuji &= "不明"
                End If
                MiscTools.DrawStringSmooth(g, msg_suuji, UiFonts.UiFont12, New RectangleF(x + 60 + sno * 60, y + 20 * Mno, 200, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Next
        Next

    End Sub

    ''' <summary>
    ''' 文字絵_配列の表示
    ''' </summary>
    ''' <param name="g">描写対象</param>
    ''' <param name="品物リストID">配列データのID</param>
    Public Sub DrawInventoryItems(ByRef g As Graphics, 品物リストID As Integer, x As Integer, y As Integer)
        Dim 品物_コレクション As Collection = [Shared].Stats.GetIngredients(品物リストID)
        Dim cn As Integer = 0
        Dim sp As Integer = 400 '間隔
        Dim cr As Integer = 5
        ' Items fill columns of cr=5 rows spaced 20 px apart, with columns 400 px apart; name,
        ' quantity and ratio sit at +0, +120 and +260. For example, cn=7 lands in column 1
        ' (x+400), row 2 (y+40).
        For Each 硫黄 As FiveTallySet In 品物_コレクション
            MiscTools.DrawTextWithOutline(g, [Shared].Stats.GetItemName(硫黄.Tally3), UiFonts.UiFont12, 0, x + (cn \ cr) * sp, y + (cn Mod cr) * 20, 150, 20, Color.White, Color.Blue, StringAlignment.Near, StringAlignment.Center)
            MiscTools.DrawTextWithOutline(g, 硫黄.Tally4 & "個 (在庫" & [Shared].Stats.GetStock(硫黄.Tally3) & ")", UiFonts.UiFont12, 0, x + (cn \ cr) * sp + 120, y + (cn Mod cr) * 20, 160, 20, Color.White, Color.Blue, StringAlignment.Near, StringAlignment.Center)
            MiscTools.DrawTextWithOutline(g, "売却比率 " & 硫黄.Tally5 & "%", UiFonts.UiFont12, 0, x + (cn \ cr) * sp + 260, y + (cn Mod cr) * 20, 150, 20, Color.White, Color.Blue, StringAlignment.Near, StringAlignment.Center)
            cn += 1
            ' The check runs after the increment, so at most 21 items are drawn and the last one
            ' starts a fifth column.
            If cn > 20 Then
                Exit For
            End If
            硫黄 = Nothing
        Next

    End Sub

    ''' <summary>
    ''' Selects which extra sprites, effects and captions DrawSoldierSlots adds. DrawBattleUnits
    ''' does not use it.
    ''' </summary>
    Public Enum DrawKind As Integer '部隊番号表示用の動作
        Plain = 0 '移動
        Formation = 1 '攻撃
        Guard = 2 '武器
        Banner = 3 '配置
        Rider = 4 '乗馬
        Horse = 5 '配置
        Treasure = 6 '配置
    End Enum

End Module
