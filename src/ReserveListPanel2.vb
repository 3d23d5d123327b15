''' <summary>
''' Lists goods that can be reserved and registers the chosen one with Stats when OK is pressed.
''' SetMode picks the source: Building lists shops from Population, and Registry lists the stock
''' report and shows a quantity slider from 1 to 50. A row click stores the row ID in id1 and
''' enables OK. clickM1 then calls AddReminder or AddReminders according to the mode and dismisses
''' the panel.
''' </summary>
Public Class ReserveListPanel2
    Inherits ListPanelBase

    Private id1 As Integer
    ''' <summary>
    ''' Mode set by SetMode; clickM1 branches on it to choose which registration call runs.
    ''' </summary>
    Private typ1 As ReserveListPanel2.ReserveMode
    Private WithEvents cSlider As ImageSlider
    Private WithEvents lStorage As LabelBox

    ''' <summary>
    ''' Ignores value; it only creates the overlay graphics with the same arguments as the other
    ''' panels and then refreshes.
    ''' </summary>
    Private Sub SliderInit(Optional ByVal value As Integer = 0)

        ' 再描画
        Using g As Graphics = CreateOverlayGraphics(True, 50)
        End Using
        Refresh()
    End Sub

    ''' <summary>
    ''' Call this before the panel is used: it clears the selection and the list, hides the slider,
    ''' then rebuilds the list for the mode.
    ''' </summary>
    Public Sub SetMode(ByVal typ As ReserveListPanel2.ReserveMode)

        Me.typ1 = typ
        cSlider.Visible = False
        lStorage.Shown = False
        ' 選択項目破棄
        ResetList()
        ' 再描画
        SliderInit(0)
        id1 = 0

        ' プレイヤーアイテムリスト取得
        Dim lst1 As New ArrayList

        If Me.typ1 = ReserveListPanel2.ReserveMode.Building Then

            lst1 = [Shared].Population.BuildShopList()
            _listTitle = "商品確保建物リスト"
            _clickAdvances = True

        ElseIf Me.typ1 = ReserveListPanel2.ReserveMode.Registry Then

            _listTitle = "商品確保登録リスト"
            _clickAdvances = False
            lst1 = [Shared].Stats.GetStockReport()

            ' Registry mode resets the quantity to 1 and shows the slider together with its label.
            cSlider(True) = 1
            cSlider.Refresh()
            cSlider.Visible = True
            lStorage.Redraw()
            lStorage.LabelText = cSlider(False) & "個"
            lStorage.Shown = True

            GraphicsHelpers.AddTextBlock(_messages, "確保する数量", -10000, "", "", 20, cSlider.Top, 170, 20, StringAlignment.Far, Nothing, "")

        End If

        ' With no rows, OK stays disabled, because only an accepted click enables it.
        If lst1.Count > 0 Then
            ShowList(lst1, [Shared].Texts.GetColumnLayout(_listTitle))
        Else
            GraphicsHelpers.AddTextBlock(_messages, "確保できる商品がありません", -10000, "", "", OriginX, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
        End If

        SliderInit(0)

    End Sub
    Public Sub New(ByVal child As PictureBox)

        MyBase.New(child, "", "")

        id1 = 0

        _listTitle = "商品確保登録リスト"

        ' 確定ボタン
        With OkButton

            .Text = "登録する"
            .Visible = True
            .Enabled = False

        End With

        ' 商品選択ヘッダー
        GraphicsHelpers.AddTextBlock(_messages, "商品確保", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        ' 確保の説明
        GraphicsHelpers.AddTextBlock(_messages, "確保すると商品売却のおまかせの候補から外します", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        ' 確保数量選択バー（スライダー）--------------------------------------------------
        cSlider = New ImageSlider

        ' Range is 1 to 50, and the label sits at X 410, 10 px right of the 200 px slider.
        With cSlider
            .Location = New Point(200, 530)
            .Size = New Size(200, 20)
            .Minimum = 1
            .Maximum = 50
        End With

        Controls.Add(cSlider)

        ' 確保数量テキスト--------------------------------------------------
        lStorage = New LabelBox

        With lStorage
            .Location = New Point(cSlider.Left + cSlider.Width + 10, cSlider.Top)
            .Size = New Size(80, 20)
        End With

        Controls.Add(lStorage)

    End Sub

    Private Sub clickM1() Handles MyBase.OkClicked

        Select Case typ1
            Case ReserveListPanel2.ReserveMode.Registry
                ' Registry sends the row ID and the slider quantity with a fixed third argument of
                ' 0; Building sends only the ID.
                [Shared].Stats.AddReminder(id1, cSlider(False), 0)
            Case ReserveListPanel2.ReserveMode.Building
                [Shared].Stats.AddReminders(id1)
        End Select

        Dismiss()
    End Sub
    Private Sub Me_RowClicked(ByVal obj As Integer, ByVal num As Integer) Handles MyBase.RowClicked

        ' Cleared first, so a rejected click leaves id1 at 0 and OK disabled.
        id1 = 0
        OkButton.Enabled = False

        If List(obj) = True Then

            ' 選択
            id1 = CInt(List.GetCellByHeader(obj, "ID"))
            OkButton.Enabled = True

            ' 登録の時だけカーソルをスライダーに合わせる
            If typ1 = ReserveListPanel2.ReserveMode.Registry Then

                ' Adding half the size to the slider's client origin in screen coordinates gives
                ' its centre; a 200x20 slider adds (100, 10).
                Dim cloc As Point = cSlider.ClientRectangle.Location
                Dim tloc As Point = cSlider.PointToScreen(cloc)
                tloc.X = tloc.X + (cSlider.Width \ 2)
                tloc.Y = tloc.Y + (cSlider.Height \ 2)

                Cursor.Position = tloc
            End If

        Else
            ' 選択解除
        End If
    End Sub

    Private Sub cSlider_ValueChanged(ByRef valuenum As Integer) Handles cSlider.ValueChanged

        ' Shows the quantity with the 個 suffix; 12 shows "12個".
        lStorage.LabelText = valuenum & "個"
    End Sub

    Public Enum ReserveMode
        Registry
        Building
    End Enum

End Class
