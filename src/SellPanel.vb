''' <summary>
''' Lets the user pick a stock item to sell, with a quantity and a rate, and hands the choice to
''' SellRequested. LoadSellList fills the rows, shows the zan and tus figures, keeps zan in lmt2 and
''' resets both sliders. A row click stores the ID in id1 and enables OK. The 最大 label then sets the
''' quantity to the largest amount that the stock and lmt2 allow. OK packs id1, the quantity and the
''' rate into a FiveTallySet, raises the event and dismisses the panel.
''' </summary>
Public Class SellPanel
    Inherits ListPanelBase

    ' 売却
    Private WithEvents sStorage As ImageSlider
    ' サイドコントロール（選択の右側にあるコントロール）
    Private WithEvents lStorage As LabelBox
    ' 売却
    Private WithEvents sRate As ImageSlider
    ' サイドコントロール（選択の右側にあるコントロール）
    Private WithEvents lRate As LabelBox
    ' 最大
    Private WithEvents lMax As LabelBox

    Public Event SellRequested As SellRequestHandler

    ' 選択された商品
    Private id1 As Integer
    ' 選択された商品の売れる個数
    Private lmt1 As Integer
    ' 残り積載量
    Private lmt2 As Integer

    ''' <summary>
    ''' The value argument is ignored; it creates the overlay graphics and refreshes.
    ''' </summary>
    Private Sub SliderInit(Optional ByVal value As Integer = 0)

        ' 再描画
        Using g As Graphics = CreateOverlayGraphics(True, 50)
        End Using
        Refresh()
    End Sub

    Public Sub LoadSellList(ByVal lst1 As Collection, Optional ByVal zan As Integer = 0, Optional ByVal tus As Integer = 0, Optional ByVal key3 As Integer = 0, Optional ByVal otoku3 As Integer = 0)

        id1 = 0
        ResetList()
        ' 再描画
        SliderInit(0)

        ' Rows come from GetStockOffers using key3 and otoku3; zan and tus are only displayed and
        ' stored.
        Dim lst2 As ArrayList = [Shared].Stats.GetStockOffers(lst1, key3, otoku3)

        If lst2.Count > 0 Then

            ShowList(lst2, [Shared].Texts.GetColumnLayout(_listTitle))
            lmt2 = zan
            ' The remaining-weight line is drawn only for a positive zan, while the 確定重量 line is
            ' always drawn when rows exist.
            If zan > 0 Then
                GraphicsHelpers.AddTextBlock(_messages, "残り重量 " & zan, -10000, "", "", OriginX, 590, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "")
            End If
            GraphicsHelpers.AddTextBlock(_messages, "確定重量 " & tus, -10000, "", "", OriginX, 570, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "")

            SliderInit(0)
        Else
            GraphicsHelpers.AddTextBlock(_messages, "売却できる商品がありません", -10000, "", "", OriginX, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")

            ' 再描画
            SliderInit(0)
        End If

        ' Sliders are reset on every load, whether or not rows were found: the quantity goes to 1
        ' with a matching "1個" label, and the rate goes to 20.
        lStorage.Redraw()
        lRate.Redraw()
        sStorage.Refresh()
        sStorage(True) = 1
        lStorage.LabelText = sStorage(False) & "個"
        sRate(True) = 20
        sRate.Refresh()
        lMax.Redraw()

    End Sub
    Public Sub New(ByVal child As PictureBox)

        MyBase.New(child, "", "")

        _clickAdvances = False
        _listTitle = "商品リスト"

        ' 確定ボタン
        With OkButton
            .Text = "選択する"
            .Size = New Size(150, 25) ' 25: Mono draws no line that does not fit whole (see TextOverlay)
            .Visible = True
            .Enabled = False
        End With

        ' lenp is the X of the rate slider, and heip + 30 = 580 is the Y that both sliders share.
        Dim lenp As Integer = 930
        Dim heip As Integer = 550

        ' 売却数量選択バー（スライダー）--------------------------------------------------
        sStorage = New ImageSlider

        With sStorage
            .Location = New Point(600, heip + 30)
            .Size = New Size(200, 20)
            .Minimum = 1
            .Maximum = 50
        End With

        Controls.Add(sStorage)

        ' 最大数量ボタン--------------------------------------------------
        lMax = New LabelBox

        With lMax
            ' The 最大 label sits 120 px left of the quantity slider, at X 480, and acts as a button
            ' through lMax_Click.
            .Location = New Point(sStorage.Left - 120, sStorage.Top)
            .Size = New Size(100, 20)
            .LabelText = "最大"
        End With

        Controls.Add(lMax)

        ' 売却数量テキスト--------------------------------------------------
        lStorage = New LabelBox

        With lStorage
            .Location = New Point(sStorage.Left + sStorage.Width + 10, sStorage.Top)
            .Size = New Size(80, 20)
        End With

        Controls.Add(lStorage)

        ' 売却数量説明
        GraphicsHelpers.AddTextBlock(_messages, "売却数量", -10000, "", "", sStorage.Left, sStorage.Top - 30, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        ' 売却比率選択バー（スライダー）--------------------------------------------------
        sRate = New ImageSlider

        With sRate
            .Location = New Point(lenp, heip + 30)
            .Size = New Size(200, 20)
            .Minimum = 10
            .Maximum = 100
        End With

        Controls.Add(sRate)

        ' 売却比率テキスト--------------------------------------------------
        lRate = New LabelBox

        With lRate
            .Location = New Point(sRate.Left + sRate.Width + 10, sRate.Top)
            .Size = New Size(80, 20)
        End With

        Controls.Add(lRate)

        ' 売却比率説明
        GraphicsHelpers.AddTextBlock(_messages, "売却比率", -10000, "", "", lenp, sRate.Top - 30, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        ' 商品選択ヘッダー
        GraphicsHelpers.AddTextBlock(_messages, "商品選択", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")

        ' 売却額の説明
        GraphicsHelpers.AddTextBlock(_messages, "売却金額は、商品価格*都市物価*売却比率です", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

    End Sub

    Private Sub clickM1() Handles MyBase.OkClicked

        Dim e As New FiveTallySet("体験版　僕は王国行政官プラス")

        e.Tally3 = id1
        ' Uses the same factor of 5 as the rate label, so a slider value of 20 sends 100, matching
        ' the 100% shown.
        e.Tally5 = sRate(False) * 5
        e.Tally4 = sStorage(False)
        RaiseEvent SellRequested(e)

        Dismiss()
    End Sub
    Private Sub Me_RowLeft() Handles MyBase.RowLeft
    End Sub
    Private Sub Me_RowHovered(ByVal obj As Integer, ByVal num As Integer) Handles MyBase.RowHovered
    End Sub
    ''' <summary>
    ''' Any click first clears the selection, so OK is enabled only while List(obj) accepts the row.
    ''' </summary>
    Private Sub Me_RowClicked(ByVal obj As Integer, ByVal num As Integer) Handles MyBase.RowClicked

        id1 = 0
        OkButton.Enabled = False

        If List(obj) = True Then

            ' 選択
            id1 = CInt(List.GetCellByHeader(obj, "ID"))
            OkButton.Enabled = True
            ' スライダーのオートマッピング
            If [Shared].Config.HasKey("movecursol") AndAlso CBool([Shared].Config("movecursol")) Then

                Dim cloc As Point = lMax.ClientRectangle.Location
                Dim tloc As Point = lMax.PointToScreen(cloc)
                tloc.X = tloc.X + (lMax.Width \ 2)
                tloc.Y = tloc.Y + (lMax.Height \ 2)

                Cursor.Position = tloc
            End If

        Else
            ' 選択解除
        End If

    End Sub
    Private Sub sRate_ValueChanged(ByRef valuenum As Integer) Handles sRate.ValueChanged

        ' * binds before &, so a valuenum of 20 gives "100%".
        lRate.LabelText = valuenum * 5 & "%"
    End Sub
    Private Sub sStorage_ValueChanged(ByRef valuenum As Integer) Handles sStorage.ValueChanged

        lStorage.LabelText = valuenum & "個"
    End Sub
    ''' <summary>
    ''' Caps the quantity at the smallest of the slider maximum, the stock of id1 and what lmt2
    ''' allows at Value17 per unit. With a maximum of 50, stock of 30, Value17 of 4 and lmt2 of 100,
    ''' num becomes 30; then 30 × 4 = 120 &gt; 100, so num = 100 \ 4 = 25.
    ''' </summary>
    Private Sub lMax_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lMax.Click

        Dim num As Integer = sStorage.Maximum

        ' Without a selected row there is no item to cap against, so the click is ignored.
        If id1 > 0 Then
            Dim num2 As Integer = [Shared].Stats.GetStock(id1)
            If num2 < num Then
                num = num2
            End If
            Dim ic1 As ItemRecord = [Shared].Events.FindFaction(id1)
            If ic1.Value17 * num > lmt2 Then
                ' Integer division rounds down, which keeps num × Value17 within lmt2.
                num = lmt2 \ ic1.Value17
            End If

            sStorage(False) = num

            'カーソルを自動的に合わせる
            If [Shared].Config.HasKey("movecursol") AndAlso CBool([Shared].Config("movecursol")) Then

                Dim cloc As Point = OkButton.ClientRectangle.Location
                Dim tloc As Point = OkButton.PointToScreen(cloc)
                tloc.X = tloc.X + (OkButton.Width \ 2)
                tloc.Y = tloc.Y + (OkButton.Height \ 2)

                Cursor.Position = tloc
            End If

        Else
            ' 何もしない
        End If
    End Sub

    ''' <summary>
    ''' Receives the set filled in clickM1: Tally3 holds the row ID, Tally4 the quantity and Tally5
    ''' the rate times 5.
    ''' </summary>
    Public Delegate Sub SellRequestHandler(ByVal value As FiveTallySet)
End Class
