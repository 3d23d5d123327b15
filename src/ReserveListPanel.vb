''' <summary>
''' Shows the reserved-goods list from Stats.GetReminderReport with a checkbox on each row and four
''' clickable menu labels beside it. The first two labels switch the child ReserveListPanel2 to one
''' of its registration modes. The other two remove the checked rows, or remove all rows after
''' confirmation. Each removal, and each Dismissed event of the child panel, calls ReloadList, which
''' rebuilds the list and redraws the labels.
''' </summary>
Public Class ReserveListPanel
    Inherits ListPanelBase

    Private fMenuTexts() As String = {"商品を登録する", "建物から登録する", "選択したリストを削除する", "全てのリストを削除する"}
    ''' <summary>
    ''' One label per menu text; the array is sized from fMenuTexts, so adding a text adds a label.
    ''' </summary>
    Private fMenuLabels(fMenuTexts.Count - 1) As LabelBox
    Private WithEvents fSecureTrade As ReserveListPanel2

    Public Sub New(ByVal arg_bmp As PictureBox)
        MyBase.New(arg_bmp, "", "")
        _listTitle = "商品確保リスト"
        With OkButton
            .Text = "削除する"
            .Visible = False
            .Enabled = False
        End With
        List.UseCheckBoxes = True
        GraphicsHelpers.AddTextBlock(_messages, "商品確保", -10000, "", "", 20, 20, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "確保すると商品売却のおまかせの候補から外します", -10000, "", "", 20, 550, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        For i = 0 To fMenuLabels.Count - 1
            fMenuLabels(i) = New LabelBox()
            With fMenuLabels(i)
                ' Labels are stacked 40 pixels apart at x = 800, starting 50 pixels below OriginY.
                .Location = New Point(800, OriginY + 50 + i * 40)
                .Size = New Size(250, 20)
                .LabelText = fMenuTexts(i)
                ' Tag holds the index that fMouseClick dispatches on, so the label order must
                ' match the Select Case cases.
                .Tag = i
                AddHandler .MouseClick, AddressOf fMouseClick
            End With
            Controls.Add(fMenuLabels(i))
        Next
        fSecureTrade = New ReserveListPanel2(Me)
    End Sub
    Private Sub fMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The sender is cast to PictureBox, so this handler relies on LabelBox being one.
        Select Case CInt(CType(sender, PictureBox).Tag)
            Case 0 '商品を登録する
                fSecureTrade.SetMode(ReserveListPanel2.ReserveMode.Registry)
            Case 1 '建物から登録する
                fSecureTrade.SetMode(ReserveListPanel2.ReserveMode.Building)
            Case 2 '選択したリストを削除する
                ' Rows are scanned only while the list is visible; each checked row's ID is
                ' removed, and the list is rebuilt once at the end.
                If List.Visible Then
                    For i = 0 To List.LastRowIndex
                        If List(i) Then
                            Dim id As Integer = CInt(List.GetCellByHeader(i, "ID"))
                            Call [Shared].Stats.RemoveReminder(id)
                        End If
                    Next
                    ReloadList()
                End If
            Case 3 '全てのリストを削除する
                ' Clearing everything needs an OK in the confirmation dialog; any other answer
                ' changes nothing.
                If ShowMessage("すべて削除していいですか?", True, "はい", False) = DialogResult.OK Then
                    Call [Shared].Stats.ClearReminders()
                    ReloadList()
                End If
        End Select
    End Sub
    Private Sub fEvent_Finished() Handles fSecureTrade.Dismissed
        Call ReloadList()
    End Sub

    Public Sub ReloadList()
        Call ResetList()
        Call DrawInfo()
        Dim items As ArrayList = [Shared].Stats.GetReminderReport()
        If items.Count > 0 Then
            Call ShowList(items, [Shared].Texts.GetColumnLayout(_listTitle))
        Else
            GraphicsHelpers.AddTextBlock(_messages, "確保する商品がありません", -10000, "", "", OriginX, OriginY, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont18Bold, "")
        End If
        Call DrawInfo()
        ' The menu labels are redrawn after every rebuild of the list.
        For i = 0 To fMenuLabels.Count - 1
            Call fMenuLabels(i).Redraw()
        Next
    End Sub
    Private Sub DrawInfo(Optional ByVal arg_num As Integer = 0)
        Using g As Graphics = CreateOverlayGraphics(True, 50)
        End Using
        Refresh()
    End Sub
End Class
