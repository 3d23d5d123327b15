' Lets the player pick one city from a list and reports its id through DestinationChanged when OK
' is pressed. ShowDestinations stores the id passed in, clears and redraws the panel, then fills
' the list from the player's region rows or shows a no-cities message instead. Clicking a row
' replaces the stored id and sets the OK button's state. The OK handler raises the event with that
' id and closes the panel. The stored id is the only state the handlers share, so a row click
' after ShowDestinations overrides the id that was passed in.
Imports System.Drawing
Public Class DestinationPicker
    Inherits ListPanelBase

    'ID
    Private diCtID As Integer

    ''決定時イベント
    Public Event DestinationChanged As DestinationChangedHandler

    ''選択の再描画
    Private Sub subRefSentakSelect(Optional ByVal idTT As Integer = 0)
        Using g As Graphics = CreateOverlayGraphics(True, 50)
        End Using
        MyBase.Refresh()
    End Sub

    '距離選択リストをセットする
    Public Sub ShowDestinations(Optional ByVal idToshi As Integer = 0, Optional ByVal idPT As Integer = 0, Optional ByVal idBS As Integer = 0)
        'ここに新しく値をセット
        diCtID = idToshi
        'リストを更新
        ResetList()
        '選択欄再描画
        subRefSentakSelect(0)

        ' An id above 0 counts as already chosen, so OK can be pressed without any click. With 0
        ' the button keeps whatever state it had, which the constructor sets to disabled.
        If diCtID > 0 Then
            'コマンドリストの選択を可能に
            OkButton.Enabled = True
        End If

        ' All three arguments go unchanged to GetRegionRows, and an empty result takes the message
        ' branch instead of showing the list.
        Dim altdListToshi As ArrayList = [Shared].Player.GetRegionRows(diCtID, idPT, idBS)

        If altdListToshi.Count > 0 Then
            ShowList(altdListToshi, [Shared].Texts.GetColumnLayout(_listTitle))
        Else
            GraphicsHelpers.AddTextBlock(_messages, "選択できる都市がありません", -10000, "", "", OriginX, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
        End If

    End Sub

    Public Sub New(ByVal pic対象ピクチャボックス As PictureBox)
        MyBase.New(pic対象ピクチャボックス, "", "")

        'タイトル設定
        _listTitle = "都市リスト"

        'ここからコマンドボタン設定
        With OkButton
            .Text = "選択する"
            .Visible = True
            .Enabled = False
        End With
        GraphicsHelpers.AddTextBlock(_messages, "目的地", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
    End Sub
    ''決定処理
    Private Sub subEventKEY_kettei() Handles MyBase.OkClicked
        ' The id sent is the one last set by the click handler or by ShowDestinations.
        RaiseEvent DestinationChanged(diCtID)
        Dismiss()
    End Sub
    'リストオブジェクトが操作されたときの反応
    '-----------------------------
    Private Sub Me_RowLeft() Handles MyBase.RowLeft

    End Sub
    Private Sub Me_RowHovered(ByVal id As Integer, ByVal idPOS As Integer) Handles MyBase.RowHovered

    End Sub
    ''選択状態の変更イベント
    Private Sub Me_RowClicked(ByVal id As Integer, ByVal idPOS As Integer) Handles MyBase.RowClicked
        ' Cleared first so that a click that leaves the row unchecked leaves id 0 and OK disabled.
        diCtID = 0
        OkButton.Enabled = False
        If Me.List(id) = True Then
            diCtID = CInt(Me.List.GetCellByHeader(id, "ID"))

            OkButton.Enabled = True
        End If
    End Sub

    Public Delegate Sub DestinationChangedHandler(ByVal value As Integer)
End Class
