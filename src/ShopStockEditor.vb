' Lets the player edit the goods a building stocks, working on copies until the player confirms.
' LoadShop copies the building's product slots into gSellList, and the grid, the picker panel and
' the buttons change only those copies. A left click on a cell records gSelectedId and opens
' fShopList with the capacity still free; its SelectionConfirmed handler writes the chosen item
' and quantity into the matching copy. Each edit (pick, right-click delete, delete-all) sets
' gChanged and calls writeForm, which recomputes usage and cost and toggles OK. LoadShop must run
' before any event, since every handler reads gOrderInfo, dSellRace and gSellList.
Partial Public Class ShopStockEditor : Inherits TextOverlay

    Private WithEvents cPanel As SelectionGrid
    Private WithEvents fShopList As ProductionPanel2
    '表示している依頼
    Private gOrderInfo As SkillBlock
    '表示している売却種族
    Private dSellRace As LabelTables.BuildingType
    '売却数
    Private dSellMax As Integer
    '左のリストの高さと幅
    Private Const listHe As Integer = 260
    Private Const listWi As Integer = 80
    ''' <summary>
    ''' Grid cell ID (matched against Stat6) that was last left-clicked; the picker's confirm
    ''' handler applies its result to this slot.
    ''' </summary>
    Private gSelectedId As Integer
    ''' <summary>
    ''' Working copies of the product slots as StatsRecord, keyed by Stat6; Stat2 is the item ID
    ''' (zero or less means empty) and Stat3 the quantity.
    ''' </summary>
    Private gSellList As New Collection
    '変更した？
    Private gChanged As Boolean = False
    '全削除ボタン
    Private WithEvents lbAllDelete As HoverLabel

    '注文のフォームに表示を書く
    Private Sub writeForm(Optional index As Integer = 0)
        Using grp As Graphics = CreateOverlayGraphics(True, 50)
            ' Capacity limit for this building type and sell count; the usage total below is
            ' compared against it.
            Dim formL As Integer = [Shared].Stats.GetBonusValue(dSellRace, dSellMax)
            Dim shoppingNum As Integer = 0
            Dim messX As Integer = 250
            Dim messY As Integer = cPanel.Top + 320 + 20
            Dim shoppingCost As Integer = 0
            Dim text As String
            ' Each building type counts usage differently: Stable counts 1 per filled slot,
            ' Workshop adds Value18 per slot, Shop adds Value17 times the quantity in Stat3.
            For Each v As StatsRecord In gSellList
                ' Empty slots add neither usage nor cost.
                If v.Stat2 <= 0 Then Continue For
                Dim dat As ItemRecord = [Shared].Events.FindFaction(v.Stat2)
                Select Case dSellRace
                    Case LabelTables.BuildingType.Stable
                        If v.Stat2 <= 0 Then Continue For
                        shoppingNum += 1
                        shoppingCost += [Shared].Stats.GetProductionCost(v.Stat2, True)
                    Case LabelTables.BuildingType.Workshop
                        shoppingNum += dat.Value18
                        shoppingCost += [Shared].Stats.GetProductionCost(v.Stat2)
                    Case LabelTables.BuildingType.Shop
                        ' A Shop's usage scales with quantity: an item with Value17 = 2 stocked ×3
                        ' adds 6.
                        shoppingNum += dat.Value17 * v.Stat3
                        shoppingCost += [Shared].Stats.GetProductionCost(v.Stat2, True) * v.Stat3
                End Select
            Next
            ' Shown as used/limit, e.g. "7/10".
            text = "コスト　" & CStr(shoppingNum) & "/" & CStr(formL)
            MiscTools.DrawTextWithOutline(grp, text, UiFonts.UiFont14, 0, messX, messY, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
            If dSellRace = LabelTables.BuildingType.Workshop Then
                MiscTools.DrawTextWithOutline(grp, "原料費 " & CStr(shoppingCost), UiFonts.UiFont14, 0, messX + 200, messY, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
            Else
                MiscTools.DrawTextWithOutline(grp, "仕入費 " & CStr(shoppingCost), UiFonts.UiFont14, 0, messX + 200, messY, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                GraphicsHelpers.AddTextBlock(_messages, "登録するには売却数１以上必要です", -10000, "", "", cPanel.Left, 560, 300, 20, StringAlignment.Near, UiFonts.UiFont14, "")
            End If
            ' The over-limit test comes first, so a total above the limit never enables OK, and a
            ' zero total also disables it.
            If shoppingNum > formL Then
                '枠超え
                MiscTools.DrawTextWithOutline(grp, "最大コストを超えています", UiFonts.UiFont14, 0, messX, messY + 20, 200, 20, Color.Red, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                OkButton.Enabled = False
            ElseIf shoppingNum = 0 Then
                '無し
                MiscTools.DrawTextWithOutline(grp, "店に何もありません", UiFonts.UiFont14, 0, messX, messY + 20, 200, 20, Color.Red, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                OkButton.Enabled = False
            Else
                ' When nothing has been edited, OK keeps its current state, so reopening without
                ' changes does not turn confirm on.
                If gChanged Then OkButton.Enabled = True
            End If
        End Using
        MyBase.Refresh()
    End Sub

    '初期化
    Public Sub LoadShop(y As Integer, x As Integer)
        '選択している情報
        gOrderInfo = [Shared].Population.FindBuildingAt(y, x)
        ' A fresh load starts unchanged, so OK is not enabled by writeForm until the player edits
        ' something.
        gChanged = False
        '取扱の種族
        Dim goA As SaveData = [Shared].Events.FindResearch(gOrderInfo.Slot3)
        ' The Gold field of the research record picks the building type, which decides the usage
        ' rules and labels.
        dSellRace = CType(goA.Gold, LabelTables.BuildingType)
        '売却数
        dSellMax = gOrderInfo.Slot5
        ' A positive Slot9 lowers the sell count used for the limit by one, e.g. Slot5 = 3 with
        ' Slot9 = 1 gives 2.
        If gOrderInfo.Slot9 > 0 Then dSellMax -= 1

        '文字
        Call ShowOverlay()
        GraphicsHelpers.AddTextBlock(_messages, [Shared].Catalog.GetBuildingTypeLabel(dSellRace), -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")

        Using grp As Graphics = CreateOverlayGraphics(True, 50)
            If dSellRace <> LabelTables.BuildingType.Workshop Then
                GraphicsHelpers.AddTextBlock(_messages, "商品を登録するには売却数１以上が必要です", -10000, "", "", cPanel.Left, 560, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "")
            End If
        End Using
        ' Cleared before refilling so that reloading does not duplicate slots.
        gSellList.Clear()
        Dim pMax As Integer = [Shared].Stats.CountProducts(gOrderInfo.Slot1, gOrderInfo.Slot2)
        ' When pMax is 0 the array is empty, the grid gets no items and writeForm is skipped.
        Dim pL(pMax - 1) As Integer
        Dim pL2(pL.Count - 1) As Integer
        For i = 1 To pMax
            Dim status As StatsRecord = [Shared].Stats.FindProduct(gOrderInfo.Slot1, gOrderInfo.Slot2, i)
            ' Only Stat6, Stat2 and Stat3 are copied, so edits leave the stored product untouched
            ' until OK writes them back.
            Dim svp As New StatsRecord("体験版　僕は王国行政官プラス")
            svp.Stat6 = status.Stat6
            svp.Stat2 = status.Stat2
            svp.Stat3 = status.Stat3
            gSellList.Add(svp)
            pL(i - 1) = i
            pL2(i - 1) = i
        Next
        ' Grid items are the indexes 1..pMax; painting and editing find each cell's copy by
        ' comparing these IDs with Stat6.
        cPanel.SetItems(pL)
        If gSellList.Count > 0 Then
            writeForm()
        End If
        lbAllDelete.ApplyNormalColor()
    End Sub

    Sub New(p As PictureBox)
        Call MyBase.New(p, "", "")

        OkButton.Visible = True
        OkButton.Text = "確定"

        fShopList = New ProductionPanel2(Me)
        ' cPanelの初期設定
        cPanel = New SelectionGrid(4, 4, listHe, listWi)
        With cPanel
            .OverlayAlpha = 0
            '描画場所を設定
            .Location = New Point(20, 80)
            .IsReadOnly = True
            .ShowCellBorders = True
            Me.Controls.Add(cPanel)
        End With

        Call GraphicsHelpers.AddTextBlock(_messages, "右クリックで削除します", -10000, "", "", cPanel.Left, cPanel.Top + 320 + 20, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        Call GraphicsHelpers.AddTextBlock(_messages, "変更には命令書を一枚消費します", -10000, "", "", cPanel.Left, 540, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        lbAllDelete = New HoverLabel
        With lbAllDelete
            .Text = "全削除"
            .Size = New Size(120, 20)
            ' Centred horizontally within a 1280-pixel width.
            .Location = New Point((1280 - .Width) \ 2, 690)
            .Font = UiFonts.UiFont14
            .TextAlign = ContentAlignment.TopLeft
            .BackColor = Color.Transparent
            .ForeColor = Color.White
        End With
        Me.Controls.Add(lbAllDelete)

        ' The painting handler is attached here by hand rather than through a Handles clause.
        AddHandler cPanel.CellPainting, AddressOf cPanel_CellPainting
    End Sub

    ''' <summary>
    ''' 枠 ID の商品(空きなら何も描かない)のアイコンと名前、店なら個数を枠の中に描く
    ''' </summary>
    Private Sub cPanel_CellPainting(ByRef g As Graphics, ByVal Index As Int32, ByVal ID As Int32, ByVal Selected As Boolean, ByVal Left As Int32, ByVal Top As Int32, ByVal Width As Int32, ByVal Height As Int32)
        For Each v As StatsRecord In gSellList
            ' The first copy whose Stat6 matches the cell is used; an empty copy leaves the cell
            ' blank.
            If v.Stat6 = ID Then
                If v.Stat2 > 0 Then
                    ' The image key is "t" plus the item ID padded to three digits, e.g. item 7
                    ' gives "t007"; the 50×50 source area is drawn centred in the cell.
                    g.DrawImage([Shared].Images.Get("t" & v.Stat2.ToString("000")), Left + (Width - 50) \ 2, Top + 2, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                    Dim caption As String = [Shared].Stats.GetItemName(v.Stat2)
                    ' Only a Shop shows quantities, since only its usage depends on them.
                    If dSellRace = LabelTables.BuildingType.Shop Then caption &= " ×" & v.Stat3
                    MiscTools.DrawTextWithOutline(g, caption, UiFonts.UiFont10, 0, Left, Top + Height - 16, Width, 16, Color.White, Color.Black, StringAlignment.Center, StringAlignment.Center)
                End If
                Exit For
            End If
        Next
    End Sub

    '値を変更した
    Private Sub fShopList_changedValue(index As Integer, value As Integer) Handles fShopList.SelectionConfirmed
        '位置番号から情報を読み込む
        For Each ii As StatsRecord In gSellList
            ' The picker result replaces item and quantity of the selected slot only.
            If ii.Stat6 = gSelectedId Then
                ii.Stat2 = index
                ii.Stat3 = value
                gChanged = True
                Exit For
            End If
        Next
        Call cPanel.SetItem(gSelectedId, 0)
        ' Redraws totals so that OK reflects the new usage.
        Call writeForm()
    End Sub

    'カーソル位置
    Private Sub cPanel_cursol(index As Integer, mdf As Boolean) Handles cPanel.LeftClicked
        gSelectedId = index
        ' Uses the same usage rules as writeForm but skips the clicked slot, so the picker gets
        ' the capacity free with that slot emptied, e.g. limit 10 with other slots using 7 passes
        ' 3.
        Dim formL As Integer = [Shared].Stats.GetBonusValue(dSellRace, dSellMax)
        Dim shoppingNum As Integer = 0
        For Each v As StatsRecord In gSellList
            If v.Stat2 > 0 AndAlso v.Stat6 <> index Then
                Dim dat As ItemRecord = [Shared].Events.FindFaction(v.Stat2)
                Select Case dSellRace
                    Case LabelTables.BuildingType.Stable
                        If v.Stat2 <= 0 Then Continue For
                        shoppingNum += 1
                    Case LabelTables.BuildingType.Workshop
                        shoppingNum += dat.Value18
                    Case LabelTables.BuildingType.Shop
                        shoppingNum += dat.Value17 * v.Stat3
                End Select
            End If
        Next
        fShopList.LoadTradeList(dSellRace, formL - shoppingNum, gSellList, gOrderInfo.Slot1, gOrderInfo.Slot2, gSelectedId)
    End Sub
    '削除した
    Private Sub cPanel_deleteData(index As Integer, mdf As Boolean) Handles cPanel.RightClicked
        ' The prompt list is rebuilt per click; an empty slot adds no prompt, so nothing happens
        ' for it.
        _choices.Clear()

        For Each v As StatsRecord In gSellList
            If v.Stat6 = index Then
                If v.Stat2 <= 0 Then Exit For

                GraphicsHelpers.AddTextBlock(_choices, [Shared].Stats.GetItemName(v.Stat2) & "を削除しますか?", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")

                Exit For
            End If
        Next
        If _choices.Count > 0 Then
            ' Only a confirmed answer clears the slot's item and quantity.
            If ShowMessage(_choices, True, "はい") = DialogResult.OK Then
                For Each v As StatsRecord In gSellList
                    If v.Stat6 = index Then
                        v.Stat2 = 0
                        v.Stat3 = 0
                        gChanged = True

                        Exit For
                    End If
                Next
                cPanel.SetItem(index, 0)
                writeForm()
            End If
        End If
    End Sub

    '注文した
    Private Sub lbOK_Click() Handles MyBase.OkClicked
        '変更した時は情報を流す
        For Each v As StatsRecord In gSellList
            ' Each copy is written back to the stored product with the same index, whether or not
            ' it was edited.
            Dim d As StatsRecord = [Shared].Stats.FindProduct(gOrderInfo.Slot1, gOrderInfo.Slot2, v.Stat6)
            Dim flg As Boolean = False
            ' Stat7 is reset to 0 only when the slot now holds a different item than before,
            ' including when it was cleared.
            If d.Stat2 = v.Stat2 Then flg = True

            d.Stat2 = v.Stat2
            d.Stat3 = v.Stat3

            '新しくセットされたのだったら設定する
            If flg = False Then d.Stat7 = 0
        Next
        [Shared].Player.AddTourists(1)
        Dismiss()
    End Sub

    Private Sub cPanel_EmptyRightClicked() Handles cPanel.EmptyRightClicked
        ' Closes without writing back, discarding all edits in gSellList.
        Dismiss()
    End Sub

    Private Sub lbAllDelete_Click(ByVal e As System.Object, ByVal ev As System.EventArgs) Handles lbAllDelete.Click
        ' Clears every slot at once without a confirmation prompt.
        For Each v As StatsRecord In gSellList
            v.Stat2 = 0
            v.Stat3 = 0
            cPanel.SetItem(v.Stat6, 0)
        Next
        ' Marked changed even when the list was already empty; writeForm then reports an empty
        ' shop and disables OK.
        gChanged = True
        writeForm()
    End Sub
End Class
