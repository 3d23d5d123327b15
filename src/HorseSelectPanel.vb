''' <summary>
''' Lets the player pick a horse and reports the pick through HorseChosen. LoadHorses fills the list
''' from Turns.BuildHorseMenu using the given filter and may preselect a horse. Hovering a row
''' previews that horse's breeding info; leaving the list goes back to the preview of the stored
''' horse. OK raises the event with the stored ID and closes the panel.
''' </summary>
Public Class HorseSelectPanel
    Inherits ListPanelBase

    ''' <summary>
    ''' ID of the selected horse; 0 when none, which also leaves the preview blank in s駐馬.
    ''' </summary>
    Private fHouse As Integer
    Public Event HorseChosen As HorseChosenHandler
    Public Delegate Sub HorseChosenHandler(ByVal value As Integer)

    Public Sub New(ByVal arg_bmp As PictureBox)
        MyBase.New(arg_bmp, "", "")
        _listTitle = "馬車馬リスト"
        With OkButton
            .Text = "選択する"
            .Visible = True
            .Enabled = False
        End With
        GraphicsHelpers.AddTextBlock(_messages, "馬車馬選択", -10000, "", "", 20, 20, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
    End Sub
    Private Sub Me_OkClicked() Handles Me.OkClicked
        ' May raise the event with the preselected ID from LoadHorses even if no row was clicked.
        RaiseEvent HorseChosen(fHouse)
        Call Dismiss()
    End Sub
    Private Sub Me_RowLeft() Handles MyBase.RowLeft
        Call s駐馬(fHouse)
    End Sub
    Private Sub Me_RowHovered(ByVal index As Integer, ByVal shift As Integer) Handles MyBase.RowHovered
        ' Hover reads the ID without checking selection, so any row can be previewed.
        Dim id As Integer = CInt(List.GetCellByHeader(index, "ID"))
        Call s駐馬(id)
    End Sub
    Private Sub Me_RowClicked(ByVal index As Integer, ByVal shift As Integer) Handles MyBase.RowClicked
        OkButton.Enabled = False
        fHouse = 0
        If List(index) Then
            fHouse = CInt(List.GetCellByHeader(index, "ID"))
            OkButton.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Clears the overlay on each call and draws breeding info at (400, 520) only for a positive
    ''' ID, so a call with no argument just wipes the preview.
    ''' </summary>
    Private Sub s駐馬(Optional ByVal arg_num As Integer = 0)
        Using g As Graphics = CreateOverlayGraphics(True, 50)
            If arg_num > 0 Then
                ScreenPainter.DrawHorseBreedingInfo(g, arg_num, 400, 520)
            End If
        End Using
        Refresh()
    End Sub
    Public Sub LoadHorses(Optional ByVal arg_house As Integer = 0, Optional ByVal arg_num As Integer = 0, _
                        Optional ByVal arg_unittype As Integer = 0, Optional ByVal arg_army As Integer = 0, Optional ByVal arg_race As Integer = 0, _
                        Optional ByVal arg_option As HorseRanch.HorseFilter = HorseRanch.HorseFilter.AllHorses)
        fHouse = arg_house
        Call ResetList()
        Call s駐馬()
        ' A preselected horse can be confirmed without clicking a row.
        If fHouse > 0 Then OkButton.Enabled = True
        Dim items As ArrayList = [Shared].Turns.BuildHorseMenu(arg_option, fHouse, arg_num, arg_unittype, arg_army, arg_race, HorseRanch.ListOption.Default)
        ' The Candidates filter uses its own column layout title; every other filter resets the
        ' title to the default.
        If arg_option = HorseRanch.HorseFilter.Candidates Then '交換用
            _listTitle = "馬車馬交易リスト"
        Else
            _listTitle = "馬車馬リスト"
        End If
        If items.Count > 0 Then
            Call ShowList(items, [Shared].Texts.GetColumnLayout(_listTitle))
        Else
            GraphicsHelpers.AddTextBlock(_messages, "選択できる馬車馬がいません", -10000, "", "", OriginX, OriginY, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont18Bold, "")
            Call s駐馬()
        End If
    End Sub
End Class
