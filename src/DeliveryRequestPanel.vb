''' <summary>
''' Lists the delivery requests returned by [Shared].Stats and lets the player complete the one
''' clicked. LoadDeliveryRequests rebuilds the list. A row click stores the request's ID in
''' fRequestId and enables OK only when Stats.CanCompleteQuest allows that ID. OK completes the
''' request only if the player has spare orders, shows the message that CompleteQuest returns and
''' closes the panel.
''' </summary>
Public Class DeliveryRequestPanel
    Inherits ListPanelBase

    ''' <summary>
    ''' ID of the last clicked request, or 0 after a click on an unselected row; the OK handler
    ''' passes it to CompleteQuest.
    ''' </summary>
    Private fRequestId As Integer

    Private Sub DrawInfo(Optional ByVal arg_num As Integer = 0)
        Using g As Graphics = CreateOverlayGraphics(True, 50)
        End Using
        Refresh()
    End Sub
    Public Sub LoadDeliveryRequests()
        ' Clearing first keeps rows from an earlier load out; when Stats returns no items the list
        ' stays empty and no placeholder text is added.
        Call ResetList()
        Call DrawInfo()
        Dim items As ArrayList = [Shared].Stats.GetQuestList()
        If items.Count > 0 Then
            Call ShowList(items, [Shared].Texts.GetColumnLayout(_listTitle))
        End If
    End Sub
    Public Sub New(ByVal arg_bmp As PictureBox)
        MyBase.New(arg_bmp, "", "")
        _listTitle = "納品依頼リスト"
        With OkButton
            .Text = "納品する"
            .Visible = True
            .Enabled = False
        End With
        GraphicsHelpers.AddTextBlock(_messages, "納品依頼", -10000, "", "", 20, 20, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "命令書を一枚消費します", -10000, "", "", 20, 550, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
    End Sub
    Private Sub Me_RowClicked(ByVal index As Integer, ByVal shift As Integer) Handles MyBase.RowClicked
        ' Reset before the check so that a deselecting click leaves no stale ID behind and OK
        ' disabled.
        fRequestId = 0
        OkButton.Enabled = False
        If List(index) Then
            fRequestId = CInt(List.GetCellByHeader(index, "ID"))
            OkButton.Enabled = [Shared].Stats.CanCompleteQuest(fRequestId)
        End If
    End Sub
    Private Sub Me_OkClicked() Handles Me.OkClicked
        If [Shared].Player.HasSpareOrders() Then
            Dim message As String = [Shared].Stats.CompleteQuest(fRequestId)
            ShowMessage(message, False, "はい", False)
            Call RaiseBack()
            Call Dismiss()
        Else
            ShowMessage("命令書がありません", False, "はい", False)
        End If
    End Sub
End Class
