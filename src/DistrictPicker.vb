' Shows a list of districts so the player can pick one, and raises DistrictChanged with the
' clicked id when OK is pressed. Under the list it draws the hovered or clicked district's name
' with its required and current population. Hover and leave events only redraw that line. A click
' sets the stored id and enables OK only when the player's population meets the district's
' requirement. ShowDistricts clears and refills the list but does not reset the stored id.
Imports System.Drawing
Partial Public Class DistrictPicker
    Inherits ListPanelBase

    'ID
    Private kubw_ID As Integer

    ''決定時イベント
    Public Event DistrictChanged As DistrictChangedHandler

    ''選択区画の再描画
    Private Sub subRefSentakSelect(Optional ByVal idTT As Integer = 0)
        Dim g As Graphics = CreateOverlayGraphics(True, 50)
        '-------------------------------
        '       選択区画描画
        '-------------------------------
        subDraw選択中の場所の描画(g, idTT)
        g.Dispose()
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' 指している区画(0 でなし)の名前と、必要な人口・今の人口をリストの下に描く
    ''' </summary>
    Private Sub subDraw選択中の場所の描画(ByRef g As Graphics, ByVal idTT As Integer)
        ' An id of 0 or below draws nothing, which is how ShowDistricts blanks the info line when
        ' it passes 0.
        If idTT <= 0 Then Exit Sub
        Dim 区画 As PlayerRecord = [Shared].Events.FindItem(idTT)
        Dim 文字色 As Color = Color.White
        ' Red marks a district the player cannot take yet. For example, a requirement of 500
        ' against a population of 300 turns the text red, while 300 against 300 stays white,
        ' matching the comparison in the click handler.
        If 区画.ThirdValue > [Shared].Player.Population Then 文字色 = Color.Red
        MiscTools.DrawTextWithOutline(g, 区画.Label & "　必要人口 " & 区画.ThirdValue & " / 人口 " & [Shared].Player.Population, UiFonts.UiFont14, 0, 20, 520, 500, 20, 文字色, Color.Black, StringAlignment.Near, StringAlignment.Center)
    End Sub

    '区画リストをセットする
    Public Sub ShowDistricts()
        'リストを更新
        ResetList()
        '選択欄再描画
        subRefSentakSelect(0)

        ShowList([Shared].Population.BuildImprovementList(), [Shared].Texts.GetColumnLayout("区画リスト"))
    End Sub

    Public Sub New(ByVal pic対象ピクチャボックス As PictureBox)
        MyBase.New(pic対象ピクチャボックス, "", "")

        kubw_ID = 0

        With OkButton
            .Text = "選択"
            .Visible = True
            .Enabled = False
        End With
        GraphicsHelpers.AddTextBlock(_messages, "区画選択", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
    End Sub
    ''リストが有効になった際のイベント
    Private Sub Me_RowLeft() Handles MyBase.RowLeft
        ' Re-marks the last clicked district when the pointer leaves the list.
        subRefSentakSelect(kubw_ID)
    End Sub
    'リストオブジェクトが操作されたときの反応
    '-----------------------------
    ''リスト選択後イベント
    Private Sub Me_RowHovered(ByVal id As Integer, ByVal idPOS As Integer) Handles MyBase.RowHovered
        ' Hovering only moves the marker; the id that OK sends comes from the click handler.
        subRefSentakSelect(CInt(Me.List.GetCellByHeader(id, "ID")))
    End Sub
    ''選択状態の変更イベント
    Private Sub Me_RowClicked(ByVal id As Integer, ByVal idPOS As Integer) Handles MyBase.RowClicked
        kubw_ID = 0
        OkButton.Enabled = False
        If Me.List(id) = True Then
            kubw_ID = CInt(Me.List.GetCellByHeader(id, "ID"))

            ' Equality passes here, so a district needing exactly the current population can still
            ' be chosen.
            If [Shared].Events.FindItem(kubw_ID).ThirdValue <= [Shared].Player.Population Then
                OkButton.Enabled = True
            Else
                OkButton.Enabled = False
            End If
        Else
            OkButton.Enabled = False

            kubw_ID = 0
        End If
    End Sub
    '---------------------------------------------------------
    Private Sub subEvent_Kettei() Handles MyBase.OkClicked
        RaiseEvent DistrictChanged(kubw_ID)
        Dismiss()
    End Sub

    Public Delegate Sub DistrictChangedHandler(ByVal value As Integer)
End Class
