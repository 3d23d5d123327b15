''' <summary>
''' Edits the player's ordinance slots. A two-column grid shows the first fNumberMax of twelve
''' slots, each either empty or holding a CityPolicy value with its label, cost and description.
''' LoadValues must run first: it reads the capacity and current levels and keeps a baseline copy in
''' fValuePrev. Hovering sets fNumberCurr. A click either clears a filled slot after confirmation or
''' opens OrdinanceScreen for an empty one, whose OrdinanceSelected event writes into the remembered
''' slot. OK is enabled only while fValue differs from the baseline, and pressing it stores the
''' shown slots.
''' </summary>
Public Class RegulationPanel
    Inherits TextOverlay

    Protected 　 GridTop As Integer = 60
    Protected 　 GridLeft As Integer = 20
    Protected 　 CellGapX As Integer = 40
    Protected 　 CellGapY As Integer = 20
    Protected 　 CellWidth As Integer = 600
    Protected 　 CellHeight As Integer = 50
    ''' <summary>
    ''' fRowMax fixes every array size. The capacity read into fNumberMax must stay within it,
    ''' because the loops index fObject and fValue up to fNumberMax - 1.
    ''' </summary>
    Private 　 fRowMax As Integer = 12
    Private 　 fObject(fRowMax - 1) As ClickableRegion
    ''' <summary>
    ''' A value of 0 means the slot is empty. fValuePrev holds the values read by LoadValues, used
    ''' to detect edits.
    ''' </summary>
    Private 　 fValue(fRowMax - 1) As Integer
    Private 　 fValuePrev(fRowMax - 1) As Integer
    ''' <summary>
    ''' fNumberPrev remembers which slot is being filled while OrdinanceScreen is open. By then
    ''' fNumberCurr, the hovered slot, may have changed.
    ''' </summary>
    Private 　 fNumberPrev As Integer
    Private 　 fNumberCurr As Integer
    Private 　 fNumberMax As Integer
    Private WithEvents 　 fRegulationlist As OrdinanceScreen


    Private Sub FcDraw(Optional 　 pVolX As Integer = 0)
        Using g As System.Drawing.Graphics = CreateOverlayGraphics(True, 50)
            ' With zero capacity, only a message is drawn, and the mouse-move handler also skips
            ' hit testing.
            If fNumberMax > 0 Then
                For i As Integer = 0 To fNumberMax - 1
                    Dim myPen As System.Drawing.Pen

                    If i + 1 = fNumberCurr Then
                        myPen = New System.Drawing.Pen(System.Drawing.Color.Aqua)
                    Else
                        myPen = New System.Drawing.Pen(System.Drawing.Color.White)
                    End If
                    g.DrawRectangle(myPen, fObject(i).GetBounds())

                    Dim myObj As ClickableRegion = fObject(i)
                    With myObj
                        MiscTools.DrawTextWithOutline(g, "条例" & (i + 1), UiFonts.UiFont14, 0, .Left + 0, .Top, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                        If fValue(i) > 0 Then
                            MiscTools.DrawTextWithOutline(g, [Shared].Catalog.GetCityPolicyLabel(CType(fValue(i), LabelTables.CityPolicy)), UiFonts.UiFont12, 0, .Left + 60, .Top, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                            MiscTools.DrawTextWithOutline(g, "費用 " & [Shared].Player.GetDecreeCost(CType(fValue(i), LabelTables.CityPolicy)), UiFonts.UiFont12, 0, .Left + 200, .Top, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                            MiscTools.DrawTextWithOutline(g, [Shared].Player.GetDecreeDescription(CType(fValue(i), LabelTables.CityPolicy)), UiFonts.UiFont12, 0, .Left + 60, .Top + 20, 540, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                        Else
                            MiscTools.DrawTextWithOutline(g, "未制定", UiFonts.UiFont12, 0, .Left + 60, .Top, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                        End If
                    End With
                    myPen.Dispose()
                Next
            Else
                MiscTools.DrawStringSmooth(g, "条例を制定できません", UiFonts.UiFont18, New Rectangle(20, 60, 300, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End If
        End Using
        ' Change detection covers all twelve slots. If slot 1 was loaded filled and then cleared,
        ' OK turns on. Picking the same policy again restores equality and turns it off.
        Dim bFlg As Boolean = False
        For i As Integer = 0 To fValue.Count - 1
            If fValue(i) <> fValuePrev(i) Then
                bFlg = True
                Exit For
            End If
        Next
        OkButton.Enabled = bFlg
        ' 再描画
        MyBase.Refresh()
    End Sub

    Public Sub LoadValues()
        ' Clears any old highlight before the new capacity takes effect.
        fNumberCurr = 0
        fNumberMax = [Shared].Player.GetOrdinanceCapacity()
        ShowOverlay()
        For i As Integer = 0 To fValue.Count - 1
            ' GetDecreeLevel takes a 1-based slot. All twelve slots are read, even beyond fNumberMax.
            fValue(i) = [Shared].Player.GetDecreeLevel(i + 1)
            ' With the baseline equal to the loaded values, FcDraw leaves OK disabled until the
            ' player edits something.
            fValuePrev(i) = fValue(i)
        Next
        FcDraw(0)
    End Sub

    Public Sub New(ByVal p As PictureBox)
        MyBase.New(p, "", "")

        _cursorSnapEnabled = False
        For i As Integer = 0 To fObject.Count - 1
            fObject(i) = New ClickableRegion()
            With fObject(i)
                ' Same two-column formula as the command grid. For i = 5: Left = 20 + 640 = 660
                ' and Top = 60 + 70 * 2 = 200.
                .Left = GridLeft + (CellGapX + CellWidth) * (i Mod 2)
                .Width = CellWidth
                .Height = CellHeight
                .Top = GridTop + (CellHeight + CellGapY) * (i \ 2)
                .Group = i + 1
            End With
        Next
        With OkButton
            .Text = "制定する"
            .Visible = True
            .Enabled = False
        End With
        GraphicsHelpers.AddTextBlock(_messages, "条例制定", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "条例の制定、変更には命令書を一枚消費します", -10000, "", "", 20, 580, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        ' クラス宣言
        fRegulationlist = New OrdinanceScreen(Me)
    End Sub


    ' マウスが動いたよーーー！
    Private Sub FcMsMove(sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If fNumberMax <> 0 Then
            Dim iNum As Integer = 0
            ' Only the first fNumberMax regions are tested, so slots beyond the capacity never
            ' highlight and never take clicks.
            For i As Integer = 0 To fNumberMax - 1
                If fObject(i).ContainsPoint(e) Then
                    iNum = fObject(i).Group
                    Exit For
                End If
            Next
            If iNum > 0 AndAlso iNum <> fNumberCurr Then
                fNumberCurr = iNum
                FcDraw()
            ElseIf iNum = 0 AndAlso fNumberCurr > 0 Then
                fNumberCurr = 0
                FcDraw()
            End If
        End If
    End Sub

    Private Sub FcMsClick(sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseClick
        ' The click acts on the hovered slot. Clicking outside every slot leaves fNumberCurr at 0
        ' and does nothing.
        If fNumberCurr > 0 Then
            If fValue(fNumberCurr - 1) > 0 Then
                Dim t As String = [Shared].Catalog.GetCityPolicyLabel(CType(fValue(fNumberCurr - 1), LabelTables.CityPolicy)) & "をやめますか?"
                _choices.Clear()
                GraphicsHelpers.AddTextBlock(_choices, t, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
                ' The slot is copied before the dialog opens, so the slot that gets cleared is the
                ' one that was clicked.
                Dim iTarget As Integer = fNumberCurr
                If ShowMessage(_choices, True, "はい") = DialogResult.OK Then
                    fValue(iTarget - 1) = 0
                    FcDraw()
                End If
            Else
                fNumberPrev = fNumberCurr
                ' The whole fValue array is passed to the list screen, and the chosen value comes
                ' back through FcChangeValue.
                fRegulationlist.Start(fValue)
            End If
        End If
    End Sub
    Private Sub FcChangeValue(ByVal pNumber As Integer) Handles fRegulationlist.OrdinanceSelected
        ' Writes into the slot saved before the list opened, then redraws so the OK state follows
        ' the change.
        fValue(fNumberPrev - 1) = pNumber
        FcDraw()
    End Sub

    ' OKボタンをクリック
    Private Sub FcBtnMain() Handles MyBase.OkClicked
        ' Without an order sheet, nothing is written. With one, the old ordinances are cleared
        ' and every shown slot is stored again.
        If [Shared].Player.HasSpareOrders() Then
            [Shared].Player.ClearDecrees()
            For i As Integer = 0 To fNumberMax - 1
                [Shared].Player.AddDecree(i + 1, fValue(i))
            Next
            ' One order sheet is used for the whole change.
            [Shared].Player.AddTourists(1)
            ' The panel closes only after a successful write. Without an order sheet, the edits
            ' stay in fValue and the panel stays open.
            Dismiss()
        Else
            _choices.Clear()
            GraphicsHelpers.AddTextBlock(_choices, "命令書がありません", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
            ShowMessage(_choices, False, "はい")
        End If
    End Sub
End Class
