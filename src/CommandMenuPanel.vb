''' <summary>
''' Shows a two-column grid of thirteen command slots on a picture box overlay, highlights the slot
''' under the mouse and runs the matching command on a left click. Mouse moves store the 1-based
''' Group of the slot under the pointer in _hoverIndex and redraw only when that value changes.
''' Clicks read the same value, so a click acts on whatever slot was last hovered. Bonus,
''' recruitment and rush-production commands confirm in a dialog and then call [Shared] directly,
''' while the promotion, stock, delivery and formation commands open child panels whose Dismissed
''' events redraw this menu through RefreshPanel.
''' </summary>
Public Class CommandMenuPanel
    Inherits TextOverlay

    ''' <summary>
    ''' Captions indexed from 0; caption i belongs to fIcons(i) and to Group i + 1.
    ''' </summary>
    Private fIconString() As String
    Private fIcons() As ClickableRegion

    Protected _slotTop As Integer
    Protected _slotLeft As Integer
    Protected _columnGap As Integer
    Protected _rowGap As Integer
    Protected _detailX As Integer 'アイコン横幅
    Protected _slotHeight As Integer 'アイコン縦幅

    Private _lastIndex As Integer
    ''' <summary>
    ''' Holds the 1-based Group of the hovered slot, or 0 when the pointer is over no slot; DrawMenu
    ''' and the click handler both read it.
    ''' </summary>
    Private _hoverIndex As Integer
    Private _selectedIndex As Integer

    Private WithEvents fAdvertise As CityPromotePanel
    Private WithEvents fInventory As StockAdjustPanel
    Private WithEvents fQuest As DeliveryRequestPanel
    Private WithEvents fLineUpgrade As FormationUpgradePanel

    'アイコン描画
    Private Sub DrawMenu(Optional ByVal mode As Integer = 0)

        '半透明の箱
        Using g As Graphics = Me.CreateOverlayGraphics(True, 50)

            ' i is 0-based here, so the Select below uses caption indices (1 = farmer bonus),
            ' while the click handler uses 1-based Groups (2 = farmer bonus).
            For i As Integer = 0 To fIcons.Count() - 1

                Dim framePen As Pen
                ' Adds 1 to compare the 0-based loop index with the 1-based hover value.
                If i + 1 = Me._hoverIndex Then
                    framePen = New Pen(Color.Aqua)
                Else
                    framePen = New Pen(Color.White)
                End If
                g.DrawRectangle(framePen, fIcons(i).GetBounds())
                ' A new pen is created and disposed on every pass.
                framePen.Dispose()

                Dim region As ClickableRegion = fIcons(i)

                Dim detail As String

                ' The caption takes the top 20 pixels of the slot, and the detail line is drawn
                ' below it at Top + 20.
                MiscTools.DrawTextWithOutline(g, fIconString(i), UiFonts.UiFont14, 0, region.Left + 0, region.Top, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)

                detail = ""

                Select Case i
                    Case 1
                        detail = [Shared].Satisfaction.GetBonusDescription(LabelTables.Occupation.Farmer)
                    Case 2
                        detail = [Shared].Satisfaction.GetBonusDescription(LabelTables.Occupation.Craftsman)
                    Case 3
                        detail = [Shared].Satisfaction.GetBonusDescription(LabelTables.Occupation.Merchant)
                    Case 4
                        detail = [Shared].Satisfaction.GetRecruitCostText(LabelTables.Occupation.Farmer)
                    Case 5
                        detail = [Shared].Satisfaction.GetRecruitCostText(LabelTables.Occupation.Craftsman)
                    Case 6
                        detail = [Shared].Satisfaction.GetRecruitCostText(LabelTables.Occupation.Merchant)
                    Case 7
                        detail = [Shared].Satisfaction.GetRecruitCostText(LabelTables.Occupation.Noble)
                    Case 8
                        ' RushProduction makes the same call with 1 to build its confirmation
                        ' text.
                        detail = [Shared].Stats.DescribeUrgentProduction(0)
                    Case 9
                        detail = [Shared].Stats.DescribeProcessing(0)
                    Case 11
                        ' Slots 0, 10 and 12 match no Case, so detail stays empty and no second
                        ' line is drawn for them.
                        If [Shared].Stats.QuestCount() = 0 Then
                            detail = "依頼はありません"
                        Else
                            detail = "依頼が" & [Shared].Stats.QuestCount() & "個あります"
                        End If
                End Select

                '値段表示
                If detail <> "" Then
                    MiscTools.DrawTextWithOutline(g, detail, UiFonts.UiFont12, 0, region.Left + 0, region.Top + 20, Me._detailX, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                End If

            Next

        End Using

        ' Refresh runs only after the Using block has disposed the graphics object.
        MyBase.Refresh()

    End Sub

    Public Sub RefreshPanel()
        ' Clears the hover so that a menu shown again after a child panel closes has no highlight
        ' until the mouse moves.
        Me._hoverIndex = 0
        Call Me.ShowOverlay()
        Call Me.DrawMenu(0)
    End Sub

    Public Sub New(ByVal f As PictureBox)
        MyBase.New(f, "", "")

        '定数
        fIconString = New String() {"都市を宣伝", "農民にボーナス", "職人にボーナス", "商人にボーナス", "農民募集", "職人募集", "商人募集", "貴族募集", "工房緊急生産", "加工場緊急生産", "在庫調整", "納品依頼", "陣形強化"}

        ' The upper bound is count - 1, so there is one region per caption, thirteen in all.
        ReDim fIcons(fIconString.Count() - 1)

        Me._slotTop = 60
        Me._slotLeft = 20
        Me._columnGap = 40
        Me._rowGap = 20
        Me._detailX = 600
        Me._slotHeight = 50

        Me._lastIndex = fIcons.Count() - 1

        For i As Integer = 0 To fIcons.Count() - 1
            fIcons(i) = New ClickableRegion
            With fIcons(i)
                ' Even i goes in the left column and odd i in the right; for example, i = 3 gives
                ' Left = 20 + (40 + 600) * 1 = 660 and Top = 60 + (50 + 20) * 1 = 130.
                .Left = Me._slotLeft + (Me._columnGap + Me._detailX) * (i Mod 2)
                .Width = Me._detailX
                .Height = Me._slotHeight
                .Top = Me._slotTop + (Me._slotHeight + Me._rowGap) * (i \ 2)
                ' Groups start at 1, so 0 stays free to mean "no slot".
                .Group = i + 1
            End With
        Next

        Me.OkButton.Visible = False

        ' Each child panel is given this panel, and its Dismissed and BackClicked events are
        ' handled below.
        Me.fAdvertise = New CityPromotePanel(Me) '宣伝
        Me.fInventory = New StockAdjustPanel(Me) '在庫調整
        Me.fQuest = New DeliveryRequestPanel(Me) '納品依頼
        Me.fLineUpgrade = New FormationUpgradePanel(Me) '陣形強化

        GraphicsHelpers.AddTextBlock(Me._messages, "交渉", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
    End Sub

    Private Sub fAdvertise_Dismissed() Handles fAdvertise.Dismissed
        Call Me.RefreshPanel()
    End Sub

    Private Sub fAdvertise_BackClicked() Handles fAdvertise.BackClicked
        Call Me.RaiseBack()
    End Sub

    Private Sub OnIconMouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseClick
        If e.Button = MouseButtons.Left Then
            ' If the hover value is 0, no Case matches and the click does nothing.
            Me._selectedIndex = Me._hoverIndex
            Select Case Me._selectedIndex
                Case 1
                    Call Me.fAdvertise.ShowCityList()
                Case 2
                    Call Me.GrantBonus(LabelTables.Occupation.Farmer)
                Case 3
                    Call Me.GrantBonus(LabelTables.Occupation.Craftsman)
                Case 4
                    Call Me.GrantBonus(LabelTables.Occupation.Merchant)
                ' Group 11 is caption index 10, stock adjustment; the order of the Cases has no
                ' effect.
                Case 11
                    Call Me.fInventory.LoadDisposableStock()
                Case 5
                    Call Me.Recruit(LabelTables.Occupation.Farmer)
                Case 6
                    Call Me.Recruit(LabelTables.Occupation.Craftsman)
                Case 7
                    Call Me.Recruit(LabelTables.Occupation.Merchant)
                Case 8
                    Call Me.Recruit(LabelTables.Occupation.Noble)
                Case 9
                    ' Group 9 is the workshop rush (FirstChoice) and Group 10 is the processing
                    ' rush (SecondChoice).
                    Call Me.RushProduction(RequestKind.FirstChoice)
                Case 10
                    Call Me.RushProduction(RequestKind.SecondChoice)
                Case 12
                    Call Me.fQuest.LoadDeliveryRequests()
                Case 13
                    Call Me.fLineUpgrade.LoadUpgradeOptions(True)
            End Select
        End If
    End Sub

    'マウスオーバー位置---------------------------------------
    Private Sub OnIconMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
        Dim found As Integer = 0

        For i As Integer = 0 To fIcons.Count() - 1
            ' The first region that contains the point wins; the 40 and 20 pixel gaps keep the
            ' regions from overlapping.
            If fIcons(i).ContainsPoint(e) Then
                found = fIcons(i).Group
                Exit For
            End If
        Next

        ' Redraws only when the hovered slot changes or the pointer leaves all slots, which avoids
        ' a repaint on every mouse move.
        If found > 0 AndAlso found <> Me._hoverIndex Then
            Me._hoverIndex = found
            Me.DrawMenu(0)
        ElseIf found = 0 AndAlso Me._hoverIndex > 0 Then
            Me._hoverIndex = 0
            Me.DrawMenu(0)
        End If
    End Sub

    'ボーナス-------------------------
    Private Sub GrantBonus(ByVal e As LabelTables.Occupation)

        ' An empty string means the bonus is allowed; any other text is shown to the player as the
        ' reason it is not.
        Dim reason As String = [Shared].Satisfaction.GetBonusBlockReasons(e)

        If reason = "" Then
            ' The rate is shown multiplied by 10, so a rate of 3 is shown as 30 per head.
            Dim message As String = [Shared].Catalog.GetOccupationLabel(e) & "に10ターンの間、金" & [Shared].Satisfaction.GetBonusPayment(e) & "(人数*" & [Shared].Satisfaction.GetBonusRate(e) * 10 & ")を払い、支持率を10上げます" & vbCrLf & "命令書を一枚消費します"
            ' Only an OK result applies the bonus; any other result leaves every value unchanged.
            If Me.ShowMessage(message, True, "はい", False) = DialogResult.OK Then
                Call [Shared].Satisfaction.ExtendRecruitmentTurns(e)

                Call [Shared].Player.AddTourists(1)

                Call Me.RaiseBack()

                ' The menu is redrawn after RaiseBack so that the detail texts reflect the new
                ' state.
                Call Me.DrawMenu(0)
            End If
        Else
            Me.ShowMessage(reason, False, "はい", False)
        End If
    End Sub

    '募集-------------------------
    Private Sub Recruit(ByVal e As LabelTables.Occupation)
        ' Same pattern as GrantBonus: an empty reason allows the action, and any other text is
        ' shown instead.
        Dim reason As String = [Shared].Satisfaction.GetRecruitBlockReasons(e)

        If reason = "" Then
            Dim message As String = "金" & [Shared].Satisfaction.GetRecruitCost(e) & "を払い、5ターンの間、知名度のある都市で" & [Shared].Catalog.GetOccupationLabel(e) & "を募集します(移住確率アップ)" & vbCrLf & "命令書を一枚消費します"
            If Me.ShowMessage(message, True, "はい", False) = DialogResult.OK Then
                Call [Shared].Satisfaction.StartRecruitment(e)

                Call [Shared].Player.AddTourists(1)

                Call Me.RaiseBack()

                Call Me.DrawMenu(0)
            End If
        Else
            Me.ShowMessage(reason, False, "はい", False)
        End If
    End Sub

    '緊急生産-------------------------
    Private Sub RushProduction(ByVal e As RequestKind)
        Dim reason As String = ""

        ' Every step branches on the kind: FirstChoice uses the urgent-production calls and
        ' SecondChoice uses the processing calls.
        If e = RequestKind.SecondChoice Then
            reason = [Shared].Stats.GetProcessingError()
        ElseIf e = RequestKind.FirstChoice Then
            reason = [Shared].Stats.GetUrgentProductionError()
        End If

        If reason = "" Then
            Dim message As String = ""
            If e = RequestKind.SecondChoice Then
                message = [Shared].Stats.DescribeProcessing(1)
            ElseIf e = RequestKind.FirstChoice Then
                message = [Shared].Stats.DescribeUrgentProduction(1)
            End If

            If Me.ShowMessage(message, True, "はい", False) = DialogResult.OK Then

                If e = RequestKind.SecondChoice Then
                    ' message is reused to hold the text that the Run call returns.
                    message = [Shared].Stats.RunProcessing()
                ElseIf e = RequestKind.FirstChoice Then
                    message = [Shared].Stats.RunUrgentProduction()
                End If

                Call Me.RaiseBack()

                Call Me.DrawMenu(0)

                ' The cursor is centred before the result dialog opens, and the result is shown
                ' last, after the menu has been redrawn.
                Call Me.CenterCursorOnOk()

                Call Me.ShowMessage(message, False, "はい", True)
            End If
        Else
            Me.ShowMessage(reason, False, "はい", False)
        End If
    End Sub

    ''' <summary>
    ''' Closing a child panel re-shows this overlay with the hover cleared.
    ''' </summary>
    Private Sub fInventory_Dismissed() Handles fInventory.Dismissed
        Call Me.RefreshPanel()
    End Sub

    Private Sub fInventory_BackClicked() Handles fInventory.BackClicked
        Call Me.RaiseBack()
    End Sub

    Private Sub fQuest_Dismissed() Handles fQuest.Dismissed
        Call Me.RefreshPanel()
    End Sub

    Private Sub fQuest_BackClicked() Handles fQuest.BackClicked
        Call Me.RaiseBack()
    End Sub

    Private Sub fLineUpgrade_BackClicked() Handles fLineUpgrade.BackClicked
        Call Me.RaiseBack()
        ' Unlike the other BackClicked handlers, this one also redraws the menu.
        Call Me.DrawMenu(0)
    End Sub

    Private Sub fLineUpgrade_Dismissed() Handles fLineUpgrade.Dismissed
        Call Me.RefreshPanel()
    End Sub

    ''' <summary>
    ''' The click handler maps Groups 9 and 10 to these values.
    ''' </summary>
    Private Enum RequestKind As Integer
        FirstChoice = 1
        SecondChoice = 2
    End Enum

End Class
