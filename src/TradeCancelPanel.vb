''' <summary>
''' 交易を中止します
''' </summary>
Public Class TradeCancelPanel
    Inherits ListPanelBase

    Sub New(ByVal w As PictureBox)
        MyBase.New(w)
        _listTitle = "中止リスト"

        With OkButton
            .Text = "中止する"
            .Visible = True
            .Enabled = False
        End With

        ' Several contracts can be checked, and OK cancels all of them.
        List.UseCheckBoxes = True

        GraphicsHelpers.AddTextBlock(_messages, "交易中止", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "命令書を一枚消費します", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "複数選択できます", -10000, "", "", 20, 570, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
    End Sub

    'このdialogで使う値
    Private ID As Integer

    ''' <summary>
    ''' Each checked row's ID goes to CancelContract, then AddTourists(1) runs once however many
    ''' were checked.
    ''' </summary>
    Private Sub ExecuteCancel() Handles MyBase.OkClicked
        For I = 0 To List.LastRowIndex
            If List(I) = True Then
                Dim ct As Integer = CInt(List.GetCellByHeader(I, "ID"))
                [Shared].Stats.CancelContract(ct)
            End If
        Next
        [Shared].Player.AddTourists(1)

        Dismiss()
    End Sub

    Private Sub Me_RowHovered(ByVal Row As Integer, ByVal Col As Integer) Handles MyBase.RowHovered
        Dim ID As Integer = CInt(List.GetCellByHeader(Row, "ID"))

        ' Each hover draws twice, first the ID 0 state and then the hovered contract.
        drawCMGC(0)  'Backgraundのcmgc更新用

        drawCMGC(ID)
    End Sub

    Private Sub Me_RowClicked(ByVal Row As Integer, ByVal Col As Integer) Handles MyBase.RowClicked
        '選択した、し低いを押せるか、決定

        With OkButton
            .Enabled = False
        End With

        ' OK is enabled as soon as any checked row is found; unchecking the last one leaves it
        ' disabled.
        For I = 0 To List.LastRowIndex
            If List(I) = True Then

                OkButton.Enabled = True
                Exit For
            End If

        Next

    End Sub

#Region "描画"
    Private Sub Me_RowLeft() Handles MyBase.RowLeft
        drawCMGC(0)  'Backgraundのcmgc更新用
    End Sub

    Private Sub drawCMGC(Optional ByVal ID As Integer = 0)
        Using g = Me.CreateOverlayGraphics(True, 50)

            ' Items for ID are drawn at OriginX + 250, y 500, which is x 270 with the default
            ' origin; ID 0 is the state used when no row is hovered.
            ScreenPainter.DrawInventoryItems(g, ID, Me.OriginX + 250, 500)

        End Using


        MyBase.Refresh()
    End Sub


#End Region


#Region "初期化"
    Public Sub ShowTradeList()


        ' Only this field is reset here; the hover handler declares its own local ID.
        ID = 0
        ResetList()

        Dim tradeList As ArrayList = [Shared].Stats.GetContractSummaries()

        ' Drawn before the list is shown so the inventory area starts in the ID 0 state.
        drawCMGC(0)  'なんかしらんが更新
        If tradeList.Count > 0 Then
            ShowList(tradeList, [Shared].Texts.GetColumnLayout(_listTitle))
        Else
            'ないとき
            GraphicsHelpers.AddTextBlock(_messages, "交易がありません", -10000, "", "", Me.OriginX, Me.OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")

            drawCMGC(0)

        End If
    End Sub
#End Region
End Class
