''' <summary>
''' Lets the player spend kingdom points on a reward chosen from Player.GetAvailableOptions. Each
''' row carries a reward kind in its ID column and a sub-ID in its SubID column. A click stores both
''' and enables OK only when Player.GetUpgradeCost for them is within Player.KingdomPoints. OK
''' passes the stored pair to Player.PurchaseOption and dismisses the panel.
''' </summary>
Public Class ExchangePanel
    Inherits ListPanelBase
    Private rewardKind As Integer
    Private rewardSubId As Integer

    ''' <summary>
    ''' Draws nothing of its own; its whole effect is the CreateOverlayGraphics(True, 50) call that
    ''' the other panels also begin their drawing with.
    ''' </summary>
    Private Sub ClearCanvas()
        Dim g As Graphics = CreateOverlayGraphics(True, 50)
        g.Dispose()
    End Sub

    Public Sub ShowExchange()
        rewardKind = 0
        rewardSubId = 0
        ResetList()
        ClearCanvas()
        ShowList([Shared].Player.GetAvailableOptions(), [Shared].Texts.GetColumnLayout("交換リスト"))
    End Sub


    Public Sub New(ByVal base As PictureBox)
        MyBase.New(base, "", "")

        rewardKind = 0
        rewardSubId = 0

        With OkButton
            .Text = "交換する"
            .Visible = True
            .Enabled = False
        End With

        GraphicsHelpers.AddTextBlock(Me._messages, "王国ポイント交換", , , , 20, 20, , 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(Me._messages, "交換すると命令書を一枚消費します", , , , 20, 550, , 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(Me._messages, "お金、資源、食料は一ターンに一度だけです", , , , 20, 580, , 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

    End Sub

    Private Sub cv_SelectGrid() Handles MyBase.OkClicked
        'システムにデータを送る
        [Shared].Player.PurchaseOption(CType(Me.rewardKind, LabelTables.RewardKind), Me.rewardSubId)

        ' 交換はコマンドを消費します
        Dismiss()
    End Sub


    ''' <summary>
    ''' This panel has no map or preview, so leaving or hovering a row does nothing.
    ''' </summary>
    Private Sub Me_RowLeft() Handles MyBase.RowLeft
    End Sub


    ''' <summary>
    ''' An unaffordable row turns OK off but leaves the previously stored kind and sub-ID in place;
    ''' only an affordable row replaces them.
    ''' </summary>
    Private Sub Me_RowClicked(ByVal ans As Integer, ByVal gr As Integer) Handles MyBase.RowClicked
        OkButton.Enabled = False

        If Me.List(ans) Then
            Dim gky As Integer = Me.List.GetCellByHeader(ans, "ID")
            Dim gid As Integer = Me.List.GetCellByHeader(ans, "SubID")

            ' A reward whose cost equals Player.KingdomPoints is still allowed; anything dearer keeps OK
            ' off.
            If [Shared].Player.GetUpgradeCost(CType(gky, LabelTables.RewardKind), gid) <= [Shared].Player.KingdomPoints Then
                OkButton.Enabled = True
                Me.rewardKind = gky
                Me.rewardSubId = gid
            End If
        End If

    End Sub


    Private Sub Me_RowHovered(ByVal ans As Integer, ByVal gr As Integer) Handles MyBase.RowHovered
    End Sub

End Class
