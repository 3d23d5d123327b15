''' <summary>
''' Lets the user choose one producible item from a list for a given building type and reports the
''' choice through SelectionConfirmed, with a quantity only for shops. LoadTradeList must run first:
''' it stores the type and cost, resets the list and slider, and fills rows from BuildItemList. A
''' row click stores the ID in id1 and enables OK. Hovering previews the hovered row, and leaving
''' the list redraws the preview for id1; both draw through SliderInit. OK sends id1 and the
''' quantity, then dismisses the panel.
''' </summary>
Public Class ProductionPanel2
    Inherits ListPanelBase

    ''' <summary>
    ''' ID of the row last accepted by a click; 0 means nothing is selected, and clickM1 sends this
    ''' value with SelectionConfirmed.
    ''' </summary>
    Private id1 As Integer
    Public Event SelectionConfirmed As TradeSelectedHandler
    ''' <summary>
    ''' Building type from LoadTradeList; it decides whether the quantity slider is shown, what
    ''' clickM1 sends as the quantity, and whether a click moves the cursor to OK.
    ''' </summary>
    Private typ1 As LabelTables.BuildingType
    Private WithEvents cSlider As ImageSlider
    Private lStorage As LabelBox
    ''' <summary>
    ''' Printed as the cost line on every SliderInit call; only LoadTradeList sets it.
    ''' </summary>
    Private cost1 As Integer

    ''' <summary>
    ''' Redraws the preview area. value is an item ID; 0 or less draws only the cost line, which is
    ''' how loading and an empty selection clear the preview.
    ''' </summary>
    Private Sub SliderInit(Optional ByVal value As Integer = 0)

        ' 再描画
        Using g As Graphics = CreateOverlayGraphics(True, 50)

            If value > 0 Then

                Dim poxpX As Integer = 450
                Dim poxpY As Integer = 500
                g.DrawImage([Shared].Images.Get("枠船アイテム"), poxpX, poxpY, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                ' The icon key is "t" plus the ID padded to three digits, so 7 gives "t007"; the
                ' icon sits 3 px inside the 56 px frame.
                g.DrawImage([Shared].Images.Get("t" & value.ToString("000")), poxpX + 3, poxpY + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)

                ' 原料
                Dim sp1, cp1 As Integer
                ' Ingredients 1 to 5 each get a 20 px row beside the frame, so ingredient 3 lands
                ' at Y 540; a slot that TryGetIngredient rejects leaves its row empty.
                For i1 As Integer = 1 To 5
                    If [Shared].Stats.TryGetIngredient(value, i1, sp1, cp1) Then

                        Dim sp2 As String = "原料" & i1 & " " & [Shared].Stats.GetItemName(sp1) & " " & cp1 & "個 売却数" & [Shared].Stats.GetCount(sp1)

                        MiscTools.DrawTextWithOutline(g, sp2, UiFonts.UiFont12, 0, poxpX + 56, poxpY + ((i1 - 1) * 20), 400, 20, Color.White, Color.Black, StringAlignment.Near, StringAlignment.Center)
                    End If
                Next i1

            End If

            ' Added on every call, with or without an item, so the cost stays visible after the
            ' preview is cleared.
            GraphicsHelpers.AddTextBlock(_messages, "残りコスト " & cost1, -10000, "", "", 20, 530, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "")
        End Using

        Refresh()
    End Sub
    Public Sub LoadTradeList(ByVal typ As LabelTables.BuildingType, ByVal cost As Integer, ByVal lst1 As Collection, ByVal zan As Integer, ByVal tus As Integer, ByVal key3 As Integer)

        typ1 = typ
        ' A new list invalidates the old selection, so the ID is cleared before ResetList.
        id1 = 0
        cost1 = cost
        ' 選択項目破棄
        ResetList()

        ' 再描画
        Using g As Graphics = CreateOverlayGraphics(True, 50)
        End Using

        ' The title also serves as the key passed to GetColumnLayout below.
        _listTitle = [Shared].Catalog.GetBuildingTypeLabel(typ1) & "リスト"

        If typ1 = LabelTables.BuildingType.Shop Then
            ' 数量設定

            cSlider.Visible = True
            ' Starts the quantity at 10, the slider's maximum, and the label text is set by hand
            ' to match.
            cSlider(True) = 10

            With lStorage
                .LabelText = "10個"
                .Redraw()
                .Shown = True
            End With

            GraphicsHelpers.AddTextBlock(_messages, "設置数量", -10000, "", "", cSlider.Left, cSlider.Top - 30, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "")
            GraphicsHelpers.AddTextBlock(_messages, "賞味期限があるものが売れ残ると廃棄します", -10000, "", "", 20, 580, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "")


            GraphicsHelpers.AddTextBlock(_messages, "販売すると売却数に加算します", -10000, "", "", 20, 620, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "")
            GraphicsHelpers.AddTextBlock(_messages, "交易で売却数が20を超えると、販売できるようになります", -10000, "", "", 20, 600, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "")
        Else
            cSlider.Visible = False
            lStorage.Shown = False
            If typ1 = LabelTables.BuildingType.Canteen Then

                GraphicsHelpers.AddTextBlock(_messages, "食堂の料理は倉庫から原料を消費しません", -10000, "", "", 20, 580, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "")
            End If
        End If

        ' When BuildItemList returns no rows, no list is shown and OK stays disabled, because only
        ' a row click enables it.
        Dim lst2 As ArrayList = [Shared].Stats.BuildItemList(typ1, lst1, zan, tus, key3)
        If lst2.Count > 0 Then
            ShowList(lst2, [Shared].Texts.GetColumnLayout(_listTitle))
        Else
            GraphicsHelpers.AddTextBlock(_messages, "選択できる商品がありません", -10000, "", "", OriginX, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
        End If

        ' 再描画
        SliderInit(0)

    End Sub
    Public Sub New(ByVal child As PictureBox)

        MyBase.New(child, "", "")

        cost1 = 0
        _clickAdvances = False
        _listTitle = ""

        ' 確定ボタン
        With OkButton
            .Text = "選択する"
            .Visible = True
            ' OK stays disabled until a row click that List accepts.
            .Enabled = False
        End With

        Dim lenp As Integer = 140

        cSlider = New ImageSlider

        With cSlider
            .Location = New Point(lenp, 530)
            .Size = New Size(200, 20)
            .Visible = False
            .Minimum = 1
            .Maximum = 10
        End With

        Controls.Add(cSlider)

        ' 設置数量テキスト--------------------------------------------------
        lStorage = New LabelBox

        With lStorage
            ' The label sits 10 px right of the slider: 140 + 200 + 10 puts it at X 350.
            .Location = New Point(cSlider.Left + cSlider.Width + 10, cSlider.Top)
            .Size = New Size(80, 20)
            .Shown = False
        End With

        Controls.Add(lStorage)

        ' 商品選択ヘッダー
        GraphicsHelpers.AddTextBlock(_messages, "商品選択", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")

    End Sub

    Private Sub clickM1() Handles MyBase.OkClicked

        ' Stays 0 for every type but Shop, so the handler receives 0 when no quantity applies.
        Dim slider1 As Integer = 0
        Select Case typ1
            Case LabelTables.BuildingType.Shop
                slider1 = cSlider(False)
        End Select
        ' OK is enabled only after an accepted click, so id1 here holds a row ID rather than 0.
        RaiseEvent SelectionConfirmed(id1, slider1)

        Dismiss()
    End Sub
    Private Sub Me_RowHovered(ByVal obj As Integer, ByVal num As Integer) Handles MyBase.RowHovered

        ' This local id1 hides the field. Hovering only previews the row and leaves the id that
        ' OK submits unchanged.
        Dim id1 As Integer = CInt(List.GetCellByHeader(obj, "ID"))
        SliderInit(id1)
    End Sub
    Private Sub Me_RowClicked(ByVal obj As Integer, ByVal num As Integer) Handles MyBase.RowClicked

        ' Every click clears the selection first, so a click that List rejects leaves id1 at 0 and
        ' OK disabled.
        id1 = 0
        OkButton.Enabled = False

        If List(obj) = True Then

            ' 選択
            id1 = CInt(List.GetCellByHeader(obj, "ID"))
            OkButton.Enabled = True

        End If

        ' For these three types the cursor moves to OK on every click, even when no row was
        ' accepted.
        Select Case typ1
            Case LabelTables.BuildingType.Shop, LabelTables.BuildingType.Canteen, LabelTables.BuildingType.Warehouse
                CenterCursorOnOk()
        End Select

        ' 再描画
        SliderInit(id1)

    End Sub
    ''' <summary>
    ''' Redraws the preview for the current selection when the pointer leaves the list.
    ''' </summary>
    Private Sub Me_RowLeft() Handles MyBase.RowLeft
        SliderInit(id1)
    End Sub
    Private Sub cSlider_ValueChanged(ByRef valuenum As Integer) Handles cSlider.ValueChanged

        ' Keeps the label in step with the slider; a value of 7 shows "7個".
        lStorage.LabelText = valuenum & "個"
    End Sub

    ''' <summary>
    ''' TradeID is the selected row ID; value is the slider quantity for Shop and 0 otherwise.
    ''' </summary>
    Public Delegate Sub TradeSelectedHandler(ByVal TradeID As Integer, ByVal value As Integer)

End Class
