' Turns menu-button and block-action-button input into screen changes for the town view.
' ExecuteCommand is the one dispatcher for menu commands, reached from menu clicks and from
' keyboard shortcuts. It locks the menu through MenuEnabled and opens the matching panel. If the
' user backs out, it unlocks the menu again; otherwise it hides the block buttons and leaves the
' menu locked until ResetToTown runs, as most panels' Dismissed handlers make it do. The hover
' handlers swap each button's picture between two image keys built from its catalog label, and
' ActionButton_MouseDown checks a block action and confirms it in a dialog before carrying it out.
Partial Public Class TownScreen
    ''' <summary>
    ''' 行動選択
    ''' </summary>
    ''' <param name="pMenu">選択されたメニュー</param>
    Private Sub ExecuteCommand(pMenu As LabelTables.MenuCommand)
        ' Processes pending window messages before the menu is locked and a panel takes over the
        ' display.
        Application.DoEvents()
        ' Locked for every command. Only the cancel path at the end unlocks it here; otherwise it
        ' stays off until ResetToTown sets it again.
        MenuEnabled = False
        ' Set by any branch where the user backs out or nothing is opened, so the menu is
        ' re-enabled instead of the action buttons being hidden.
        Dim pCancel As Boolean = False
        Select Case pMenu
            Case LabelTables.MenuCommand.District
                fDistrict.ShowDistricts()
            Case LabelTables.MenuCommand.Area
                ' Zeros mean the current map at block 0: ShowArea replaces area 0 with
                ' Kingdom.CurrentMapId.
                ShowArea(0, 0)
            Case LabelTables.MenuCommand.[Next]
                ' Each warning below is checked only when its Config switch equals "0". Each one
                ' that trips adds a line, and the turn advances without asking only when none
                ' tripped.
                Dim pAlert As String = ""
                ' This build leaves the warnings' wording empty; a blank line in its place keeps a
                ' warning non-empty, so the question is still asked (JoinWithNewLine drops an empty part).
                If [Shared].Config("alertmoney") = "0" AndAlso Not [Shared].Player.CanAffordUpkeep() Then
                    pAlert = MiscTools.JoinWithNewLine(pAlert, ControlChars.NewLine)
                End If
                If [Shared].Config("alertorder") = "0" AndAlso [Shared].Player.HasSpareOrders() Then
                    pAlert = MiscTools.JoinWithNewLine(pAlert, ControlChars.NewLine)
                End If
                If [Shared].Config("alerthorse") = "0" AndAlso [Shared].Turns.IsOverCapacity() Then
                    pAlert = MiscTools.JoinWithNewLine(pAlert, ControlChars.NewLine)
                End If
                ' Trips only when the total stored quantity is strictly greater than capacity;
                ' being exactly full does not warn.
                If [Shared].Config("alertstorage") = "0" AndAlso [Shared].Stats.GetTotalQuantity() > [Shared].Stats.GetStorageCapacity() Then
                    pAlert = MiscTools.JoinWithNewLine(pAlert, ControlChars.NewLine)
                End If
                ' Any deployed unit at all, a count above zero, trips this warning.
                If [Shared].Config("alertunit") = "0" AndAlso [Shared].Military.CountDeployedUnits() > 0 Then
                    pAlert = MiscTools.JoinWithNewLine(pAlert, ControlChars.NewLine)
                End If
                If [Shared].Config("alertimprovement") = "0" AndAlso [Shared].Kingdom.HasUnstaffedSite() Then
                    pAlert = MiscTools.JoinWithNewLine(pAlert, ControlChars.NewLine)
                End If
                ' Trips when income plus the population level bonus is strictly below the total
                ' population weight: 40 + 5 < 50 warns, while 45 + 5 = 50 does not.
                If [Shared].Config("alertfood") = "0" AndAlso [Shared].Kingdom.Income + [Shared].Population.TotalLevelBonus() < [Shared].Satisfaction.GetTotalPopulationWeight() Then
                    pAlert = MiscTools.JoinWithNewLine(pAlert, ControlChars.NewLine)
                End If
                If [Shared].Config("alertstore") = "0" AndAlso [Shared].Population.HasIdleBuilding() Then
                    pAlert = MiscTools.JoinWithNewLine(pAlert, ControlChars.NewLine)
                End If
                ' The cursor is moved and the question built only when at least one warning
                ' tripped.
                If pAlert <> "" Then
                    pAlert = MiscTools.JoinWithNewLine(pAlert, "")
                    ' With "movecursol" on, the cursor jumps to the screen point of Disp.Location,
                    ' which the constructor sets to (0, 0). CBool needs that Config value to
                    ' convert to Boolean.
                    If CBool([Shared].Config("movecursol")) Then
                        Dim pLocation As Point = Disp.Location
                        Cursor.Position = Disp.PointToScreen(pLocation)
                    End If
                End If
                ' OrElse short-circuits, so the dialog appears only when there are warnings. No
                ' warnings, or OK, starts the next turn through fResult; any other answer cancels.
                If pAlert = "" OrElse ShowDialogBox(pAlert, True, 0) = DialogResult.OK Then
                    fResult.BeginNextTurn()
                Else
                    pCancel = True
                End If
            ' Whichever way HasSpareOrders answers, a notice without a Cancel button is shown and
            ' the command is cancelled, so no panel is opened from this entry.
            Case LabelTables.MenuCommand.Exchange
                If [Shared].Player.HasSpareOrders() Then
                    ShowDialogBox("", False, 0)
                    pCancel = True
                Else
                    ShowDialogBox("", False, 0)
                    pCancel = True
                End If
            Case LabelTables.MenuCommand.Processing
                fOrderFactory.ReloadSlots()
            Case LabelTables.MenuCommand.Horse
                fHorse.ResetSelection()
            Case LabelTables.MenuCommand.Info
                fInfomation.RefreshAll()
            Case LabelTables.MenuCommand.Load
                ' Marks the save/load screen as open so ShowActionButtons draws no block buttons.
                ' ResetToTown and the screen's MenuClosed and Loaded handlers clear it again.
                SaveLoadActive = True
                fSaveLoad.Open("load")
            Case LabelTables.MenuCommand.Negotiate
                fNegotiate.RefreshPanel()
            Case LabelTables.MenuCommand.Ordinance
                fRegulation.LoadValues()
            Case LabelTables.MenuCommand.Save
                SaveLoadActive = True
                fSaveLoad.Open("save")
            Case LabelTables.MenuCommand.Settings
                fSetting.LoadSettings()
            Case LabelTables.MenuCommand.Workshop
                fOrderWorkshop.ReloadSlots()
        End Select
        ' A cancelled command re-enables the menu and leaves the current block buttons alone. A
        ' command that opened something hides them and keeps the menu locked.
        If pCancel Then
            MenuEnabled = True
            Exit Sub
        End If
        HideActionButtons()
    End Sub
    'メニューボタンのクリック
    Private Sub MenuButton_MouseDown(sender As Object, e As MouseEventArgs)
        ' Only left clicks are taken, and only while ClickEnabled is set. ResetToTown clears that
        ' flag and ShowTimer restores it on its first tick 1000 ms later, so clicks are ignored
        ' for about a second after each return to town.
        If e.Button = MouseButtons.Left AndAlso ClickEnabled Then
            ' The Tag set in the constructor is the button's index, which also serves as the
            ' MenuCommand value; Tag 3 means MenuCommand value 3.
            Dim pMenu As LabelTables.MenuCommand = CType(CInt(CType(sender, PictureBox).Tag), LabelTables.MenuCommand)
            ExecuteCommand(pMenu)
        End If
    End Sub
    'メニュー選択の表示、説明の描画
    Private Sub MenuButton_MouseEnter(sender As Object, e As EventArgs)
        ' Tag is both the index into MenuButtons and the MenuCommand value.
        Dim pIndex As Integer = CInt(CType(sender, PictureBox).Tag)
        Dim pHint As String
        ' Hover state: the image whose key ends in "2" is painted over the button's own bitmap.
        ' MenuButton_MouseLeave paints the key without that suffix back.
        Using pGr As Graphics = Graphics.FromImage(MenuButtons(pIndex).Image)
            pGr.DrawImage([Shared].Images.Get("システム" & [Shared].Catalog.GetMenuCommandLabel(CType(pIndex, LabelTables.MenuCommand)) & "2"), 0, 0, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)
        End Using
        MenuButtons(pIndex).Refresh()
        ' Any block action buttons on screen are hidden while the pointer is over the menu.
        HideActionButtons()
        ' Fallback text, kept when the label matches none of the cases below.
        pHint = "test"
        ' The hint is chosen by the catalog's label for the command, so a label not listed here
        ' keeps the fallback text.
        Select Case [Shared].Catalog.GetMenuCommandLabel(CType(pIndex, LabelTables.MenuCommand))
            Case "エリア"
                pHint = "エリアへ移動します"
            Case "地区"
                pHint = "地区拡張画面を表示します"
            Case "工房"
                pHint = "工房生産予約画面を表示します"
            Case "加工場"
                pHint = "商品加工場生産予約画面を表示します"
            Case "馬"
                pHint = "馬車馬関係画面を表示します"
            Case "交渉"
                pHint = "交渉画面を表示します"
            Case "条例"
                pHint = "条例制定画面を表示します"
            Case "交換"
                pHint = "王国ポイント交換画面を表示します"
            Case "情報"
                pHint = "情報画面を表示します"
            Case "次"
                pHint = "次のターンへ進行します"
            Case "セーブ"
                pHint = "セーブ画面を表示します"
            Case "ロード"
                pHint = "ロード画面を表示します"
            Case "設定"
                pHint = "設定画面を表示します"
        End Select
        Using pGr As Graphics = Graphics.FromImage(HintBox.Image)
            ' Copies the map pixels lying under HintBox as its background. The box sits on Disp,
            ' so its map position is the scroll offset plus its own Left and Top: MapX 400 with
            ' Left 10 reads from x 410.
            pGr.DrawImage(MapBitmap, 0, 0, New Rectangle(MapX + HintBox.Left, MapY + HintBox.Top, HintBox.Width, HintBox.Height), GraphicsUnit.Pixel)
            ' Outlined white-on-black text, left-aligned and vertically centred over that
            ' background.
            MiscTools.DrawTextWithOutline(pGr, pHint, UiFonts.UiFont13, 1, 0, 0, HintBox.Width, HintBox.Height, Color.White, Color.Black, StringAlignment.Near, StringAlignment.Center)
        End Using
        With HintBox
            .Refresh()
            .Visible = True
        End With
    End Sub
    '別の要素に移ったのでメニュー選択を解除
    Private Sub MenuButton_MouseLeave(sender As Object, e As EventArgs)
        Dim pIndex As Integer = CInt(CType(sender, PictureBox).Tag)
        ' Restores the normal image, undoing the hover image drawn by MenuButton_MouseEnter.
        Using pGr As Graphics = Graphics.FromImage(MenuButtons(pIndex).Image)
            pGr.DrawImage([Shared].Images.Get("システム" & [Shared].Catalog.GetMenuCommandLabel(CType(pIndex, LabelTables.MenuCommand))), 0, 0, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)
        End Using
        MenuButtons(pIndex).Refresh()
        HintBox.Visible = False
    End Sub
    'ブロック操作ボタンの選択表示
    Private Sub ActionButton_MouseEnter(sender As Object, e As EventArgs)
        ' ActionButtons(0) is always the first slot ShowActionButtons makes visible, so its
        ' visibility stands for "buttons are shown".
        If ActionButtons(0).Visible Then
            Dim pIndex As Integer = CInt(CType(sender, PictureBox).Tag)
            Using pGr As Graphics = Graphics.FromImage(ActionButtons(pIndex).Image)
                ' ActionKinds holds the BuildAction number for each button slot; ShowActionButtons
                ' fills it, and HideActionButtons resets it to 0.
                pGr.DrawImage([Shared].Images.Get("ブロック" & [Shared].Catalog.GetBuildActionLabel(CType(ActionKinds(pIndex), LabelTables.BuildAction)) & "2"), 0, 0, New Rectangle(0, 0, 30, 30), GraphicsUnit.Pixel)
            End Using
            ActionButtons(pIndex).Refresh()
        End If
    End Sub
    'ブロック操作ボタンの選択解除
    Private Sub ActionButton_MouseLeave(sender As Object, e As EventArgs)
        If ActionButtons(0).Visible Then
            Dim pIndex As Integer = CInt(CType(sender, PictureBox).Tag)
            Using pGr As Graphics = Graphics.FromImage(ActionButtons(pIndex).Image)
                pGr.DrawImage([Shared].Images.Get("ブロック" & [Shared].Catalog.GetBuildActionLabel(CType(ActionKinds(pIndex), LabelTables.BuildAction))), 0, 0, New Rectangle(0, 0, 30, 30), GraphicsUnit.Pixel)
            End Using
            ActionButtons(pIndex).Refresh()
        End If
    End Sub
    'ブロック操作ボタンのクリック
    Private Sub ActionButton_MouseDown(sender As Object, e As MouseEventArgs)
        ' Same left-button and ClickEnabled gate as the menu buttons.
        If e.Button = MouseButtons.Left AndAlso ClickEnabled Then
            Dim pIndex As Integer = CInt(CType(sender, PictureBox).Tag)
            Dim pAction As LabelTables.BuildAction = CType(ActionKinds(pIndex), LabelTables.BuildAction)
            MenuEnabled = False
            Dim pCancel As Boolean = False
            ' An empty result means the action is allowed on the selected block. Any other text is
            ' the reason, and it is shown instead of running the action.
            Dim pError As String = [Shared].Population.GetActionBlockReason(pAction, SelectedArea, SelectedBlock)
            If pError = "" Then
                Select Case pAction
                    Case LabelTables.BuildAction.Construct
                        ' Construct and Modify hand control to a panel and keep the menu locked;
                        ' the panel's handlers later call ResetToTown.
                        fConstruct.ShowBuildings(SelectedArea, SelectedBlock)
                    Case LabelTables.BuildAction.Modify
                        fShop.LoadShop(SelectedArea, SelectedBlock)
                    Case LabelTables.BuildAction.Dismantle
                        Dim pBlock As SkillBlock = [Shared].Population.FindBuildingAt(SelectedArea, SelectedBlock)
                        ' The confirmation text is built from the building name, looked up by
                        ' Slot3, and the level in Slot5, and it states that one order is used.
                        Dim pMessage As String = [Shared].Population.GetBuildingName(pBlock.Slot3) & " Lv" & pBlock.Slot5 & "を解体しますか?" & vbCrLf & "実行には命令書を一枚消費します"
                        If ShowDialogBox(pMessage, True, 0) = DialogResult.OK Then
                            ' MapBitmap is rebuilt before ResetToTown repaints from it; without
                            ' DrawAreaMap the removed building would still be shown.
                            [Shared].Population.DemolishBuilding(SelectedArea, SelectedBlock, False)
                            DrawAreaMap()
                            ResetToTown()
                        Else
                            pCancel = True
                        End If
                    Case LabelTables.BuildAction.Renovate
                        Dim pMessage As String = [Shared].Population.GetUpgradeConfirm(SelectedArea, SelectedBlock)
                        If ShowDialogBox(pMessage, True, 0) = DialogResult.OK Then
                            [Shared].Population.UpgradeBuilding(SelectedArea, SelectedBlock)
                            [Shared].Sounds.PlayTrack("建設")
                            DrawAreaMap()
                            ResetToTown()
                        Else
                            pCancel = True
                        End If
                    Case LabelTables.BuildAction.Repair
                        Dim pBlock As SkillBlock = [Shared].Population.FindBuildingAt(SelectedArea, SelectedBlock)
                        Dim pGems As Integer = 0
                        Dim pMoney As Integer = 0
                        ' The message and the charges below use pGems and pMoney as they stand
                        ' after both cost calls.
                        [Shared].Population.GetRepairCost(pBlock, pGems, pMoney)
                        [Shared].Population.GetEnhancementCost(pBlock.Slot1, pBlock.Slot2, pGems, pMoney)
                        Dim pMessage As String = "資金" & pMoney & "と宝珠" & pGems & "個を消費してブロックの最大レベルを上げますか?" & vbCrLf & "実行には命令書を一枚消費します" & vbCrLf & "(建物のレベルは上がりません)"
                        If ShowDialogBox(pMessage, True, 0) = DialogResult.OK Then
                            ' On OK the enhancement is applied, then funds and renown are reduced
                            ' by the amounts shown and one tourist is added. The map is not
                            ' rebuilt before ResetToTown.
                            [Shared].Population.AddEnhancement(SelectedArea, SelectedBlock)
                            [Shared].Player.SpendFunds(pMoney)
                            [Shared].Player.RemoveRenown(pGems)
                            [Shared].Player.AddTourists(1)
                            ResetToTown()
                        Else
                            pCancel = True
                        End If
                End Select
            Else
                ShowDialogBox(pError, False, 0)
                pCancel = True
            End If
            ' Only a refused or disallowed action re-enables the menu here; confirmed actions
            ' leave that to ResetToTown, and panels leave it to their own handlers.
            If pCancel Then
                MenuEnabled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' エリア画面への移動
    ''' </summary>
    Private Sub ShowArea(Optional pArea As Integer = 0, Optional pBlock As Integer = 0)
        ' Area mode makes HandleKeyDown forward keys to fArea and stops the district hover
        ' handling in Disp_MouseMove.
        ActionFlag = LabelTables.MapScale.Area
        [Shared].Sounds.PlayTrack("エリア")
        ' Area 0 means the kingdom's current map; the block number is passed through unchanged.
        If pArea = 0 Then
            fArea.EnterArea([Shared].Kingdom.CurrentMapId, pBlock)
        Else
            fArea.EnterArea(pArea, pBlock)
        End If
    End Sub
End Class
