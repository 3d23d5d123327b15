' Drives mouse input on the district map. A left press starts a drag that scrolls MapX and MapY
' within MapBitmap's bounds, and a right press opens the area screen. Plain movement hit-tests the
' area diamonds, then a per-section mask bitmap, to pick SelectedArea and SelectedBlock. Picking a
' block shows up to three action buttons placed over it, and HideActionButtons clears all three
' along with their kinds.
Partial Public Class TownScreen
    ''' <summary>
    ''' PictureBoxのマウスダウン
    ''' </summary>
    Private Sub Disp_MouseDown(sender As Object, e As MouseEventArgs) Handles Disp.MouseDown
        '最後に押下された座標を記憶
        MapMoveBasePoint = e.Location
        ' A left press clears the block selection, its info panel and its buttons; the scrolling
        ' itself happens in Disp_MouseMove.
        If e.Button = MouseButtons.Left Then
            MapMove = True
            MapMoveStart.X = MapX
            MapMoveStart.Y = MapY
            InfoPanel.Visible = False
            SelectedBlock = 0
            HideActionButtons()
        ElseIf e.Button = MouseButtons.Right Then
            ' A right click anywhere opens the current map's area screen.
            ShowArea(0, 0)
        End If
    End Sub
    ''' <summary>
    ''' PictureBoxのマウスアップ：MouseDown で始めたマップのドラッグを終え、ドラッグ中は描かない
    ''' ステータスバーを描き直す
    ''' </summary>
    Private Sub Disp_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left AndAlso MapMove Then
            MapMove = False
            ' Repainting now that MapMove is false brings back the block info as well as the
            ' status bar, since MapPaint skips both while dragging.
            MapPaint()
        End If
    End Sub
    '全画面マウス移動処理
    Private Sub Disp_MouseMove(sender As Object, e As MouseEventArgs) Handles Disp.MouseMove
        'クリックされているならマップを移動
        If MapMove Then
            ' Drags scroll only in district mode; in other modes the press is recorded but the map
            ' stays where it is.
            If ActionFlag = LabelTables.MapScale.District Then
                Dim pX, pY As Integer
                ' The new offset moves opposite to the pointer: a press at x 500 with MapX 300,
                ' then moving to x 480, gives 500 - 480 + 300 = 320.
                pX = MapMoveBasePoint.X - e.X + MapX
                pY = MapMoveBasePoint.Y - e.Y + MapY
                ' The offset is clamped to between 0 and the bitmap size minus the view size; a
                ' 2120-wide map in a 1280-wide view keeps pX within 0..840.
                If pX < 0 Then
                    pX = 0
                Else
                    If pX + Disp.ClientSize.Width > Me.MapBitmap.Width Then
                        pX = Me.MapBitmap.Width - Me.Disp.ClientSize.Width
                    End If
                End If
                If pY < 0 Then
                    pY = 0
                Else
                    If pY + Disp.ClientSize.Height > Me.MapBitmap.Height Then
                        pY = Me.MapBitmap.Height - Me.Disp.ClientSize.Height
                    End If
                End If
                ' Only a real change repaints, and the base point moves only then, so a drag
                ' pinned at an edge keeps measuring from its earlier point.
                If MapX <> pX OrElse MapY <> pY Then
                    MapX = pX
                    MapY = pY
                    MapMoveBasePoint = e.Location
                    MapPaint()
                    [Shared].Player.Lumber = MapX
                    [Shared].Player.Stone = MapY
                End If
            End If
            'クリックされていないならエリアとブロックの選択
        ElseIf ActionFlag = LabelTables.MapScale.District Then
            ' 0 means the pointer is over no area.
            Dim pP As Integer = 0
            Dim pFS As Integer
            ' Index 0 of AreaCenters is never set, so the scan starts at 1; the first diamond that
            ' contains the point wins.
            For pn As Integer = 1 To AreaCenters.Count - 1
                Dim pP2() As Point = GetDiamondPoints(AreaCenters(pn).X, AreaCenters(pn).Y)
                ' The pointer position is turned into MapBitmap coordinates by adding the scroll
                ' offset.
                Dim pPP As New Point(e.X + MapX, e.Y + MapY)
                If GeometryUtil.IsPointInPolygonFan(pP2, 4, pPP) Then
                    pP = pn
                    Exit For
                End If
            Next
            ' Moving to another area, or off every area, drops the old area's action buttons.
            If pP <> SelectedArea Then
                SelectedArea = pP
                HideActionButtons()
            End If
            ' A positive value selects this area's mask bitmap; 0 or less means the area has no
            ' blocks, so the block selection is cleared.
            pFS = [Shared].Population.GetTechBlock(SelectedArea)
            If pFS > 0 Then
                Dim Bmp As Bitmap = [Shared].Images.Get("masksection" & pFS)
                ' The pointer's offset from the area's bounding-box corner inside the 640 by 320
                ' mask: the area centre gives (320, 160), and the right vertex gives 640, clamped
                ' to 639.
                Dim pnx As Integer = e.X + MapX - AreaCenters(SelectedArea).X + 320
                Dim pny As Integer = e.Y + MapY - AreaCenters(SelectedArea).Y + 160
                If pnx >= 640 Then pnx = 639
                If pny >= 320 Then pny = 319
                Dim pColor As Color = Bmp.GetPixel(pnx, pny)
                ' The mask's red channel is the block number and 255 means no block. A newly
                ' entered block repaints and shows its buttons; staying on the same block does
                ' nothing.
                If pColor.R < 255 AndAlso SelectedBlock <> pColor.R Then
                    SelectedBlock = pColor.R
                    MapPaint()
                    ShowActionButtons(SelectedArea, SelectedBlock)
                ElseIf pColor.R = 255 Then
                    SelectedBlock = 0
                    Me.InfoPanel.Visible = False
                    HideActionButtons()
                    MapPaint()
                End If
            Else
                SelectedBlock = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' ブロック操作ボタンを隠す
    ''' </summary>
    Private Sub HideActionButtons()
        Dim i As Integer
        ' All three slots are hidden and their kinds set to 0.
        For i = 0 To 2
            ActionButtons(i).Visible = False
            ActionKinds(i) = 0
        Next
    End Sub
    ''' <summary>
    ''' ブロック操作ボタンの表示
    ''' </summary>
    Private Sub ShowActionButtons(pArea As Integer, pBlock As Integer)
        ' Starts from a clean state, so buttons left from a block with more options cannot remain
        ' visible.
        HideActionButtons()
        Dim pActions As Collection = [Shared].Population.GetBuildingOptions(pArea, pBlock)
        ' No buttons are shown when the block offers no actions, or while the save/load screen is
        ' open.
        If pActions.Count > 0 AndAlso Not SaveLoadActive Then
            Dim pSection As Integer = [Shared].Population.GetTechBlock(pArea)
            Dim pUnit As Integer = [Shared].Population.GetAreaIndex(pArea)
            Dim pX As Integer = 0
            Dim pY As Integer = 0
            GetAreaPosition(pUnit, pX, pY)
            For i As Integer = 0 To pActions.Count - 1
                ' The collection is 1-based and the button slots 0-based. GetText(1) of each row
                ' is stored as that slot's BuildAction number.
                Dim pRow As FieldRow = CType(pActions(i + 1), FieldRow)
                ActionKinds(i) = CInt(pRow.GetText(1))
                ' The plot's Speed and Defense act as grid steps: each Speed step moves 20 right
                ' and 10 down, and each Defense step moves 20 left and 10 down.
                Dim pPos As SaveStatus = [Shared].Population.FindPlot(pSection, pBlock)
                ' Uses the same plot placement as DrawAreaMap, shifted into view space by
                ' subtracting MapX and MapY, then moved 25 right and 45 down; each further button
                ' sits 40 pixels further right.
                Dim dx As Integer = 240 + 20 * pPos.Speed - pPos.Defense * 20 + pX - 320 - MapX + 25 + i * 40
                Dim dy As Integer = pPos.Speed * 10 + pPos.Defense * 10 + pY - 160 - MapY + 45
                Using pGr As Graphics = Graphics.FromImage(ActionButtons(i).Image)
                    pGr.DrawImage([Shared].Images.Get("ブロック" & [Shared].Catalog.GetBuildActionLabel(CType(ActionKinds(i), LabelTables.BuildAction))), 0, 0, New Rectangle(0, 0, 30, 30), GraphicsUnit.Pixel)
                End Using
                With ActionButtons(i)
                    .Refresh()
                    .Location = New Point(dx, dy)
                    .Visible = True
                    .BringToFront()
                End With
            Next
        End If
    End Sub
End Class
