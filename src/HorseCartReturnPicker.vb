' Lets the player tick one or more idle cart horses and send them all back to the dungeon for one
' order sheet. ShowIdleHorseCarts resets the stored id, clears the list and fills it with
' available horses, or shows a message when there are none. Hovering draws that horse's breeding
' info. A click makes the first ticked row's horse the stored one and enables OK while any row is
' ticked. The OK handler checks for a spare order, removes every ticked horse and closes the
' panel.
Imports System.Drawing
Public Class HorseCartReturnPicker
    Inherits ListPanelBase

    'ID
    Private kubw_ID As Integer

    ''選択馬の再描画
    Private Sub subRefSentakSelect(Optional ByVal idTT As Integer = 0)
        Using g As Graphics = CreateOverlayGraphics(True, 50)
            If idTT > 0 Then

                ScreenPainter.DrawHorseBreedingInfo(g, idTT, 400, 520)

            End If
            ' The count line is drawn only while the list is visible, and it counts every ticked
            ' row. For example, with two rows ticked, 5 horses kept and a maximum of 4, it reads
            ' 選択2頭 飼育5頭 最大4頭.
            If Me.List.Visible = True Then
                Dim iSLCT As Integer = 0
                For ID As Integer = 0 To Me.List.LastRowIndex
                    If Me.List(ID) = True Then
                        iSLCT += 1
                    End If
                Next

                Dim stb騎乗数 As String = "選択" & iSLCT & "頭 飼育" & [Shared].Turns.CountLiving() & "頭 最大" & [Shared].Turns.GetCapacity() & "頭"

                '情報描画　騎乗馬数
                MiscTools.DrawTextWithOutline(g, stb騎乗数, UiFonts.UiFont14, 0, 20, 500, 500, 20, Color.White, Color.Black, StringAlignment.Near, StringAlignment.Center)
            End If
        End Using
        MyBase.Refresh()
    End Sub

    '馬車馬リストをセットする
    Public Sub ShowIdleHorseCarts()
        'ここに新しく値をセット
        kubw_ID = 0
        'リストを更新
        ResetList()
        '選択欄再描画
        subRefSentakSelect(0)

        Dim altdListkubw As ArrayList = [Shared].Turns.BuildHorseMenu(HorseRanch.HorseFilter.Available, 0, 0, 0, 0, 0, HorseRanch.ListOption.Default)

        If altdListkubw.Count > 0 Then
            ShowList(altdListkubw, [Shared].Texts.GetColumnLayout(_listTitle))
        Else
            GraphicsHelpers.AddTextBlock(_messages, "仕事をしていない馬車馬がいません", -10000, "", "", OriginX, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
            subRefSentakSelect(0)
        End If
    End Sub

    Public Sub New(ByVal pic対象ピクチャボックス As PictureBox)
        MyBase.New(pic対象ピクチャボックス, "", "")

        'タイトル設定
        _listTitle = "馬車馬リスト"
        With Me.List
            ' Check boxes let several rows be ticked at once, which is why both the click handler
            ' and the OK handler scan every row.
            .UseCheckBoxes = True
        End With
        'ここからコマンドボタン設定
        With OkButton
            .Text = "迷宮に戻す"
            .Size = New Size(150, 25) ' 25: Mono draws no line that does not fit whole (see TextOverlay)
            .Visible = True
            .Enabled = False
        End With
        GraphicsHelpers.AddTextBlock(_messages, "馬車馬を迷宮へ返す", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "厩舎におさまらない馬車馬を迷宮に返します", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "命令書を一枚消費します", -10000, "", "", 20, 570, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
    End Sub
    ''確定イベント
    Private Sub subEvent_Kettei() Handles MyBase.OkClicked
        ' Without a spare order the handler removes nothing and leaves the panel open.
        If [Shared].Player.HasSpareOrders() = False Then
            ShowMessage("命令書が足りません", False, "はい", False)
            Exit Sub
        End If

        Dim iSLCT As Integer = 0
        ' Each ticked row's ID cell is read and that horse is removed. iSLCT counts the removals
        ' for the message, so three ticked rows report 3.
        For ID As Integer = 0 To Me.List.LastRowIndex
            If Me.List(ID) = True Then
                Dim idKBW As Integer
                idKBW = CInt(Me.List.GetCellByHeader(ID, "ID"))

                [Shared].Turns.RemoveHorse(idKBW)

                iSLCT += 1
            End If
        Next
        'コマンドを一枚消費する
        [Shared].Player.AddTourists(1)

        ShowMessage(iSLCT & "頭の馬車馬を迷宮に返しました", False, "はい", False)

        Dismiss()
    End Sub

    Private Sub Me_RowLeft() Handles MyBase.RowLeft
        ' Leaving the list clears the breeding info but redraws the tick count line.
        subRefSentakSelect(0)
    End Sub
    Private Sub Me_RowHovered(ByVal id As Integer, ByVal idPOS As Integer) Handles MyBase.RowHovered
        Dim idT As Integer = CInt(Me.List.GetCellByHeader(id, "ID"))
        subRefSentakSelect(idT)
    End Sub
    ''選択状態の変更イベント
    Private Sub Me_RowClicked(ByVal id As Integer, ByVal idPOS As Integer) Handles MyBase.RowClicked
        kubw_ID = 0
        OkButton.Enabled = False

        ' OK is enabled if any row is selected, not only the clicked one; the first selected horse
        ' is the one whose info is drawn.
        For idx As Integer = 0 To Me.List.LastRowIndex
            If Me.List(idx) = True Then
                OkButton.Enabled = True
                kubw_ID = CInt(Me.List.GetCellByHeader(idx, "ID"))
                Exit For
            End If
        Next

        subRefSentakSelect(kubw_ID)

    End Sub
End Class
