''' <summary>
''' Lets the player mark quantities of stock for disposal and sells them all at once. Row clicks
''' move units between a row's 処分数 and 在庫 cells. DrawTotals sums the marked count and count times 値段
''' over every row and enables OK only when something is marked. OK sells each marked row through
''' Stats.SellStock, credits the total to the player's funds and spends one order.
''' </summary>
Public Class StockAdjustPanel
    Inherits ListPanelBase

    Private fSelected As Integer

    Private Sub DrawTotals(Optional ByVal arg_num As Integer = 0)
        Using g As Graphics = CreateOverlayGraphics(True, 50)
            Dim price As Integer = 0
            Dim amount As Integer = 0
            ' Totals are recomputed from the list cells on every change: rows marked 3 at 100 and
            ' 2 at 50 give amount 5 and price 400.
            For i = 0 To List.LastRowIndex
                Dim disposeCount As Integer = CInt(List.GetCellByHeader(i, "処分数"))
                If disposeCount > 0 Then
                    amount += disposeCount
                    price += disposeCount * CInt(List.GetCellByHeader(i, "値段"))
                End If
            Next
            Dim message As String = "売却数 " & amount & " 売却金額 " & price & "エニス"
            MiscTools.DrawStringSmooth(g, message, UiFonts.UiFont14, New RectangleF(OriginX, 500, 500, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            ' The OK state is decided here, so any change to the counts must call DrawTotals to
            ' keep the button in step.
            If amount > 0 Then
                OkButton.Enabled = True
            Else
                OkButton.Enabled = False
            End If
        End Using
        Refresh()
    End Sub

    Public Sub LoadDisposableStock()
        fSelected = 0
        Call ResetList()
        Using g As Graphics = CreateOverlayGraphics(True, 50)
        End Using
        Dim items As ArrayList = [Shared].Stats.GetStockList()
        If items.Count > 0 Then
            Call ShowList(items, [Shared].Texts.GetColumnLayout(_listTitle))
        Else
            GraphicsHelpers.AddTextBlock(_messages, "処分できる商品がありません", -10000, "", "", OriginX, OriginY, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont18Bold, "")
        End If
        ' Called even when the list is empty, so OK starts disabled with totals of 0.
        Call DrawTotals()
    End Sub

    Public Sub New(ByVal arg_bmp As PictureBox)
        MyBase.New(arg_bmp, "", "")
        _listTitle = "在庫リスト"
        With OkButton
            .Text = "売却する"
            .Visible = True
            .Enabled = False
        End With
        GraphicsHelpers.AddTextBlock(_messages, "在庫調整", -10000, "", "", 20, 20, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "在庫を価格の半分の値段で処分します", -10000, "", "", 20, 550, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "命令書を一枚消費します", -10000, "", "", 20, 570, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
    End Sub

    Private Sub Me_OkClicked() Handles Me.OkClicked
        ' Checked before the loop so nothing is sold when no order is left.
        If Not [Shared].Player.HasSpareOrders() Then
            ShowMessage("命令書が足りません", False, "はい", False)
            Exit Sub
        End If
        Dim total As Integer = 0
        Dim amount As Integer = 0
        For i = 0 To List.LastRowIndex
            Dim disposeCount As Integer = CInt(List.GetCellByHeader(i, "処分数"))
            If disposeCount > 0 Then
                ' The sale total is the sum of what SellStock returns for each row, not the prices
                ' shown in DrawTotals.
                total += [Shared].Stats.SellStock(CInt(List.GetCellByHeader(i, "ID")), disposeCount)
                amount += disposeCount
            End If
        Next
        ShowMessage(amount & "個を処分しました(売却価格" & total & "エニス)", False, "はい", False)
        ' Funds are added and one order spent (counted as a tourist) only after all rows are sold.
        Call [Shared].Player.AddFunds(total)
        Call [Shared].Player.AddTourists(1)
        Call RaiseBack()
        Call Dismiss()
    End Sub

    Private Sub Me_RowHovered(ByVal index As Integer, ByVal shift As Integer) Handles MyBase.RowHovered
    End Sub

    Private Sub Me_RowClicked(ByVal index As Integer, ByVal value As Integer) Handles MyBase.RowClicked
        Dim amount As Integer = 0
        Dim disposeCount As Integer = CInt(List.GetCellByHeader(index, "処分数"))
        Dim stock As Integer = CInt(List.GetCellByHeader(index, "在庫"))

        ' value is a button code from the row click: 9 and 10 lower the dispose count by 10 and 1,
        ' while 11 and 12 raise it by 1 and 10.
        Select Case value
            Case 9, 10 '減らす
                If value = 9 Then
                    amount = 10
                ElseIf value = 10 Then
                    amount = 1
                End If
                ' Clamped so the count cannot go below 0: with 3 marked, a decrease of 10 moves
                ' only 3.
                If disposeCount < amount Then amount = disposeCount
                ' When the clamp leaves 0 nothing changes and nothing is redrawn.
                If amount > 0 Then
                    With List
                        .PauseUpdates()
                        ' The header order is the reverse of the increase case, so units move in
                        ' the opposite direction between the two cells.
                        .AdjustCellsByHeader(index, "在庫", "処分数", amount)
                        .ResumeUpdates()
                    End With
                    Call DrawTotals()
                End If
            Case 11, 12 '増やす
                If value = 11 Then
                    amount = 1
                ElseIf value = 12 Then
                    amount = 10
                End If
                ' Clamped to the stock left: with 4 in stock, an increase of 10 marks only 4.
                If stock < amount Then amount = stock
                If amount > 0 Then
                    With List
                        .PauseUpdates()
                        .AdjustCellsByHeader(index, "処分数", "在庫", amount)
                        .ResumeUpdates()
                    End With
                    Call DrawTotals()
                End If
        End Select
    End Sub

    Private Sub Me_RowLeft() Handles MyBase.RowLeft
    End Sub
End Class
