''' <summary>
''' 都市を宣伝するとか
''' </summary>
Partial Public Class CityPromotePanel
    Inherits ListPanelBase

    Sub New(ByVal w As PictureBox)
        MyBase.New(w)
        _listTitle = "宣伝リスト"

        With OkButton
            .Text = "宣伝する"
            .Visible = True
            .Enabled = False
        End With

        ' Check boxes let several cities be chosen at once; the OK handler and the click handler
        ' both walk every row and read its checked state through List(I).
        List.UseCheckBoxes = True

        GraphicsHelpers.AddTextBlock(_messages, "都市を宣伝", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")

        GraphicsHelpers.AddTextBlock(_messages, "命令書を一枚消費します", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

    End Sub

    'このdialogで使う値
    Private MP As Integer
    ''' <summary>
    ''' hid counts the checked rows and MP sums their GetBuildCost; Me_RowClicked rebuilds both from
    ''' scratch on each click, ShowCityList zeroes them, and drawCMGC only reads them.
    ''' </summary>
    Private hid As Integer

    Private Sub ExecutePromote() Handles MyBase.OkClicked

        ' Without a spare order a message is shown and the method returns before any city is
        ' touched, so the dialog stays open.
        If [Shared].Player.HasSpareOrders() = False Then
            Me.ShowMessage("命令書が足りません", False, "はい", False)

            Return
        End If

        For I = 0 To List.LastRowIndex
            If List(I) = True Then
                Dim ct As Integer = CInt(List.GetCellByHeader(I, "ID"))
                [Shared].Player.TryActivateCity(ct)

            End If
        Next


        ' Runs once per confirmation, however many cities were checked.
        [Shared].Player.AddTourists(1)

        RaiseBack()
        Dismiss()
    End Sub

    Private Sub Me_RowHovered(ByVal Row As Integer, ByVal Col As Integer) Handles MyBase.RowHovered

    End Sub

    Private Sub Me_RowClicked(ByVal Row As Integer, ByVal Col As Integer) Handles MyBase.RowClicked
        '選択した、し低いを押せるか、決定
        With OkButton
            .Enabled = False

        End With

        ' Totals are recomputed over all rows rather than adjusted by the clicked row; for
        ' example, checked rows costing 30 and 50 give MP = 80 and hid = 2.
        MP = 0
        hid = 0
        For I = 0 To List.LastRowIndex
            If List(I) = True Then
                Dim c As Integer = CInt(List.GetCellByHeader(I, "ID"))
                MP += [Shared].Player.GetBuildCost(c)
                hid += 1
            End If

        Next


        ' OK needs a positive total within Funds: with Funds 70 and MP 80 it stays disabled, and
        ' checking only zero-cost rows also leaves it disabled.
        If MP > 0 AndAlso [Shared].Player.Funds >= MP Then
            OkButton.Enabled = True

        End If
        drawCMGC()


    End Sub

#Region "描画"
    ''' <summary>
    ''' Me_RowClicked が数えた選択都市数 hid と宣伝費用 MP を所持金と並べて描く
    ''' </summary>
    Private Sub drawCMGC()
        Using g As Graphics = CreateOverlayGraphics(True, 50)
            MiscTools.DrawTextWithOutline(g, "選択" & hid & "都市 宣伝費用 " & MP & "エニス / 所持金 " & [Shared].Player.Funds & "エニス", UiFonts.UiFont14, 0, 20, 520, 500, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
        End Using
        Refresh()
    End Sub
    Private Sub Me_RowLeft() Handles MyBase.RowLeft
    End Sub
#End Region


#Region "初期化"
    Public Sub ShowCityList()


        ' Zeroed before the first drawCMGC so the status line shows 0 cities and 0 cost for the
        ' new list.
        hid = 0
        MP = 0
        ResetList()

        drawCMGC()

        Dim cities As ArrayList = [Shared].Player.GetCityRows()

        If cities.Count > 0 Then
            ShowList(cities, [Shared].Texts.GetColumnLayout(_listTitle))


        Else
            'ないとき
            GraphicsHelpers.AddTextBlock(_messages, "宣伝できる都市がありません", -10000, "", "", Me.OriginX, Me.OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")

            drawCMGC()

        End If
    End Sub
#End Region


End Class
