' Lets the player choose one sortie area from a list and exposes the choice through SelectedAreaId
' rather than an event. ShowSortieAreas resets the id, clears and redraws the panel, then fills
' the list from the kingdom's work orders or shows a no-areas message. A row click stores the
' clicked area's id and enables OK only while that row is checked. The OK handler only closes the
' panel, so callers read SelectedAreaId afterwards.
Imports System.Drawing
Public Class SortieAreaPicker
    Inherits ListPanelBase

    'ID
    Private id_Area As Integer

    ''選択エリアの再描画
    Private Sub subRefSentakSelect(Optional ByVal idTT As Integer = 0)
        Using g As Graphics = CreateOverlayGraphics(True, 50)
        End Using
        MyBase.Refresh()
    End Sub

    '出陣エリアリストセット
    Public Sub ShowSortieAreas()
        'ここに新しく値をセット
        id_Area = 0
        'リストを更新
        ResetList()
        '選択欄再描画
        subRefSentakSelect(0)

        ' The id was reset above, so an area from an earlier showing is not reported unless a row
        ' is clicked again.
        Dim altdListTown As ArrayList = [Shared].Kingdom.BuildWorkOrders()

        If altdListTown.Count > 0 Then
            ShowList(altdListTown, [Shared].Texts.GetColumnLayout(_listTitle))
        Else
            GraphicsHelpers.AddTextBlock(_messages, "出陣できるエリアがありません", -10000, "", "", OriginX, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
        End If
    End Sub

    Public Sub New(ByVal pic対象ピクチャボックス As PictureBox)
        MyBase.New(pic対象ピクチャボックス, "", "")

        'タイトル設定
        _listTitle = "出陣エリアリスト"

        'ここからコマンドボタン設定
        With OkButton
            .Text = "出陣する"
            .Visible = True
            .Enabled = False
        End With
        GraphicsHelpers.AddTextBlock(_messages, "出陣エリア", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "都市、砦から出陣できます", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
    End Sub
    'リストオブジェクトが操作されたときの反応
    '-----------------------------
    ''決定イベント
    Private Sub subEvent_Kettei() Handles MyBase.OkClicked
        ' SelectedAreaId still holds the last clicked area after the panel is dismissed.
        Dismiss()
    End Sub
    Private Sub Me_RowLeft() Handles MyBase.RowLeft

    End Sub
    Private Sub Me_RowHovered(ByVal id As Integer, ByVal idPOS As Integer) Handles MyBase.RowHovered

    End Sub
    ''選択状態の変更イベント
    Private Sub Me_RowClicked(ByVal id As Integer, ByVal idPOS As Integer) Handles MyBase.RowClicked
        ' A click that leaves the row unchecked sets the id back to 0 and disables OK.
        id_Area = 0
        OkButton.Enabled = False
        If Me.List(id) = True Then
            id_Area = CInt(Me.List.GetCellByHeader(id, "ID"))

            OkButton.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Holds 0 until a checked row is clicked, and 0 again after a click that unchecks it, so 0
    ''' means no area is chosen.
    ''' </summary>
    Public ReadOnly Property SelectedAreaId As Integer
        Get
            Return id_Area
        End Get
    End Property
End Class
