''' <summary>
''' Shows nine command cells on a picture box overlay, highlights the cell under the mouse and opens
''' the matching sub-panel on a left click. The constructor builds one ClickableRegion per entry in
''' fCommandNames and creates each sub-panel once, with itself as owner. Mouse movement stores the
''' hovered cell's 1-based Group in fNA (0 for none) and redraws. A click then dispatches on that
''' stored value, not on the click position, so the two handlers share fNA. When most sub-panels
''' raise Dismissed, the selection is reset and the grid is redrawn.
''' </summary>
Public Class CommandPanel
    Inherits TextOverlay

    ''' <summary>
    ''' Order matters here. Index i becomes Group i + 1, which FcMsClick matches as Case 1 to 9, and
    ''' fDraw picks its extra count lines by the exact text of four entries.
    ''' </summary>
    Private fCommandNames() As String = New String() { _
                                        "馬名変更", _
                                        "迷宮へ返す", _
                                        "交配", _
                                        "交配2　牝馬選択", _
                                        "交配2　牡馬選択", _
                                        "商品売却", _
                                        "観光客運搬", _
                                        "交易中止", _
                                        "商品確保"}
    ''' <summary>
    ''' One hit region per command name, sized from the names array so both have the same length.
    ''' </summary>
    Private fObject(fCommandNames.Count - 1) As ClickableRegion
    Protected 　 CommandGridTop As Integer = 60
    Protected 　 CommandGridLeft As Integer = 20
    ''' <summary>
    ''' In the layout, CommandGapY is the horizontal gap between the two columns and CommandGapX is
    ''' the vertical gap between rows.
    ''' </summary>
    Protected 　 CommandGapY As Integer = 40
    Protected 　 CommandGapX As Integer = 20
    Protected 　 CommandCellWidth As Integer = 600
    Protected 　 CommandCellHeight As Integer = 50
    Private fLastIndex As Integer = fObject.Count - 1
    ''' <summary>
    ''' fNA is the 1-based number of the hovered cell, or 0 when the mouse is over no cell. fNB
    ''' copies it when a click arrives.
    ''' </summary>
    Private fNA As Integer
    Private fNB As Integer

    Private WithEvents fChangeName As HorseRenamePanel
    Private WithEvents fMating As BreedingPanel
    Private WithEvents fHorseRemove As HorseCartReturnPicker
    Private WithEvents fSellTrade As TradeSellPanel
    Private WithEvents fTransport As CarriageDispatchPanel
    Private WithEvents fAbort As TradeCancelPanel
    Private WithEvents fHorseRating As BreedingPanel2
    Private WithEvents fSecureList As ReserveListPanel


    ''' <summary>
    ''' Repaints the whole grid. Each cell gets a rectangle, aqua when hovered and white otherwise,
    ''' plus its name. Four cells get a second line with a live count, and a footer shows the total
    ''' trade routes against the maximum. MyBase.Refresh then pushes the drawing to the screen.
    ''' </summary>
    Private Sub fDraw(Optional 　 pVolX As Integer = 0)
        Using g As System.Drawing.Graphics = CreateOverlayGraphics(True, 50)
            For i As Integer = 0 To fObject.Count - 1
                Dim myPen As System.Drawing.Pen
                If i + 1 = fNA Then
                    myPen = New System.Drawing.Pen(System.Drawing.Color.Aqua)
                Else
                    myPen = New System.Drawing.Pen(System.Drawing.Color.White)
                End If
                g.DrawRectangle(myPen, fObject(i).GetBounds())
                ' A new pen is created for every cell, so each one is disposed inside the loop.
                myPen.Dispose()

                Dim myObj As ClickableRegion = fObject(i)
                With myObj
                    MiscTools.DrawTextWithOutline(g, fCommandNames(i), UiFonts.UiFont12, 0, .Left + 0, .Top, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                    Select Case fCommandNames(i)
                        Case "交配2　牝馬選択"
                            ' The female-count line passes 2 to CountHorsesBySex and the
                            ' male-count line below passes 1.
                            MiscTools.DrawTextWithOutline(g, "交配可能牝馬" & [Shared].Turns.CountHorsesBySex(2) & "頭", UiFonts.UiFont11, 0, .Left + 10, .Top + 20, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                        Case "交配2　牡馬選択"
                            MiscTools.DrawTextWithOutline(g, "交配可能牡馬" & [Shared].Turns.CountHorsesBySex(1) & "頭", UiFonts.UiFont11, 0, .Left + 10, .Top + 20, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                        Case "商品売却"
                            ' Cargo and passenger routes are counted separately here, while the
                            ' footer total uses the parameterless ContractCount.
                            MiscTools.DrawTextWithOutline(g, "交易路" & [Shared].Stats.ContractCount(LabelTables.CargoKind.Cargo) & "本", UiFonts.UiFont11, 0, .Left + 10, .Top + 20, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                        Case "観光客運搬"
                            MiscTools.DrawTextWithOutline(g, "交易路" & [Shared].Stats.ContractCount(LabelTables.CargoKind.Passenger) & "本", UiFonts.UiFont11, 0, .Left + 10, .Top + 20, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                    End Select
                End With
            Next

            Dim t As String = "交易路" & [Shared].Stats.ContractCount() & "本 / 最大" & [Shared].Stats.GetMaxSlots() & "本"
            MiscTools.DrawTextWithOutline(g, t, UiFonts.UiFont14, 0, 20, 560, 600, 20, Color.White, Color.White, StringAlignment.Near, StringAlignment.Center)
            MiscTools.DrawTextWithOutline(g, "交易路は商品売却と観光客運搬の合計本数です", UiFonts.UiFont14, 0, 20, 580, 600, 20, Color.White, Color.White, StringAlignment.Near, StringAlignment.Center)
            MiscTools.DrawTextWithOutline(g, "最大交易路を超えた場合、交易路1本につき、100エニスの維持費が発生します", UiFonts.UiFont14, 0, 20, 600, 600, 20, Color.White, Color.White, StringAlignment.Near, StringAlignment.Center)
        End Using
        MyBase.Refresh()
    End Sub
    ''' <summary>
    ''' Clears the hover highlight, shows the overlay again and redraws. Every dismissal handler
    ''' below returns here.
    ''' </summary>
    Public Sub ResetSelection()
        fNA = 0
        ShowOverlay()
        fDraw(0)
    End Sub

    Public Sub New(ByVal p As PictureBox)
        MyBase.New(p, "", "")

        For i As Integer = 0 To fObject.Count - 1
            fObject(i) = New ClickableRegion()
            With fObject(i)
                ' Cells fill two columns, left to right then downward. For i = 3: Left = 20 + (40
                ' + 600) * 1 = 660 and Top = 60 + (50 + 20) * (3 \ 2) = 130. For i = 8: Left = 20
                ' and Top = 60 + 70 * 4 = 340.
                .Left = CommandGridLeft + (CommandGapY + CommandCellWidth) * (i Mod 2)
                .Width = CommandCellWidth
                .Height = CommandCellHeight
                .Top = CommandGridTop + (CommandCellHeight + CommandGapX) * (i \ 2)
                ' Group runs from 1 to 9, so 0 stays free to mean "no cell" in fNA.
                .Group = i + 1
            End With
        Next
        ' The OK button is hidden because every command acts as soon as its cell is clicked.
        OkButton.Visible = False
        GraphicsHelpers.AddTextBlock(_messages, "馬車馬", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")

        ' クラス宣言
        fChangeName = New HorseRenamePanel(Me)
        ' These sub-panels, together with fChangeName above, are created once and reused. Their
        ' Dismissed events are handled at the bottom of the class.
        fMating = New BreedingPanel(Me)
        fHorseRemove = New HorseCartReturnPicker(Me)
        fSellTrade = New TradeSellPanel(Me)
        fTransport = New CarriageDispatchPanel(Me)
        fAbort = New TradeCancelPanel(Me)
        fHorseRating = New BreedingPanel2(Me)
        fSecureList = New ReserveListPanel(Me)
    End Sub


    ' マウスがクリックされたよーーー！
    Private Sub FcMsClick(sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseClick
        ' Only the left button acts. When fNA is 0, no Case matches and the click does nothing.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            fNB = fNA
            Select Case fNB
                Case 1
                    fChangeName.ShowHorses()
                Case 2
                    ' Returning, selling, transport and cancelling all need a spare order sheet
                    ' first. Without one, a message is shown and no panel opens.
                    If [Shared].Player.HasSpareOrders() Then
                        fHorseRemove.ShowIdleHorseCarts()
                    Else
                        ShowMessage("命令書がありません", False, "はい", False)
                    End If
                Case 3
                    _choices.Clear()
                    ' Each breeding command opens its screen only when GetWarnings returns an
                    ' empty list. Otherwise the returned warnings are shown instead.
                    _choices = [Shared].Turns.GetWarnings()
                    If _choices.Count = 0 Then
                        fMating.ShowBreedingScreen()
                    Else
                        ShowMessage(_choices, False, "はい")
                    End If
                Case 4
                    _choices.Clear()
                    _choices = [Shared].Turns.GetWarnings()
                    If _choices.Count = 0 Then
                        fHorseRating.Open(BreedingPanel2.BreedingMode.Female)
                    Else
                        ShowMessage(_choices, False, "はい")
                    End If
                Case 5
                    _choices.Clear()
                    _choices = [Shared].Turns.GetWarnings()
                    If _choices.Count = 0 Then
                        fHorseRating.Open(BreedingPanel2.BreedingMode.Male)
                    Else
                        ShowMessage(_choices, False, "はい")
                    End If
                Case 6
                    If [Shared].Player.HasSpareOrders() Then
                        ' Selling also needs a free trade-route slot. If there is none, the
                        ' message asks the player to cancel a trade or add a stop.
                        If [Shared].Stats.HasFreeSlots() Then
                            fSellTrade.Reset()
                        Else
                            ShowMessage("交易路がありません" & vbCrLf & "交易を中止するか、都市に停留所を設置してください", False, "はい", False)
                        End If
                    Else
                        ShowMessage("命令書がありません", False, "はい", False)
                    End If
                Case 7
                    If [Shared].Player.HasSpareOrders() Then
                        ' The checks run in this order: order sheet, then unlock, then free slot.
                        ' The first check that fails decides which message is shown.
                        If [Shared].Player.IsAchievementUnlocked("観光客設定") Then
                            If [Shared].Stats.HasFreeSlots() Then
                                fTransport.ResetSelections()
                            Else
                                ShowMessage("交易路がありません" & vbCrLf & "交易を中止するか、都市に停留所を設置してください", False, "はい", False)
                            End If
                        Else
                            ShowMessage("観光客運搬の条件（客車のレシピ）を開放していません", False, "はい", False)
                        End If
                    Else
                        ShowMessage("命令書がありません", False, "はい", False)
                    End If
                Case 8
                    If [Shared].Player.HasSpareOrders() Then
                        fAbort.ShowTradeList()
                    Else
                        ShowMessage("命令書がありません", False, "はい", False)
                    End If
                Case 9
                    ' The reserve list opens without any check, and no Dismissed handler for
                    ' fSecureList exists in this class.
                    fSecureList.ReloadList()
            End Select
        End If
    End Sub

    ' マウスが動いたよーーー！
    Private Sub fMsMove(sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ' iNum becomes the Group of the first region containing the pointer, or stays 0.
        Dim iNum As Integer = 0
        For i As Integer = 0 To fObject.Count - 1
            If fObject(i).ContainsPoint(e) Then
                iNum = fObject(i).Group
                Exit For
            End If
        Next
        ' The grid is redrawn only when the hovered cell changes. Moving within cell 4 keeps fNA
        ' at 4 and skips the repaint.
        If iNum > 0 AndAlso iNum <> fNA Then
            fNA = iNum
            fDraw()
        ElseIf iNum = 0 AndAlso fNA > 0 Then
            fNA = 0
            fDraw()
        End If
    End Sub


    ''' <summary>
    ''' Dismissing the rename panel only resets the selection. The other handlers call RaiseBack
    ''' first.
    ''' </summary>
    Private Sub fChangeName_Dismissed() Handles fChangeName.Dismissed
        ResetSelection()
    End Sub
    Private Sub fMating_Dismissed() Handles fMating.Dismissed
        ' RaiseBack runs before ResetSelection, so whatever it triggers happens before this grid
        ' is shown again.
        RaiseBack()
        ResetSelection()
    End Sub
    Private Sub fHorseRemove_Dismissed() Handles fHorseRemove.Dismissed
        RaiseBack()
        ResetSelection()
    End Sub
    Private Sub fSellTrade_Dismissed() Handles fSellTrade.Dismissed
        RaiseBack()
        ResetSelection()
    End Sub
    Private Sub fTransport_Dismissed() Handles fTransport.Dismissed
        RaiseBack()
        ResetSelection()
    End Sub
    Private Sub fAbort_Dismissed() Handles fAbort.Dismissed
        RaiseBack()
        ResetSelection()
    End Sub
    Private Sub fHorseRating_Dismissed() Handles fHorseRating.Dismissed
        RaiseBack()
        ResetSelection()
    End Sub
End Class
