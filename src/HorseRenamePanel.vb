''' <summary>
''' Renames a carriage horse. The player picks a horse from the list and types a name, and OK stores
''' it through SetHorseName. ShowHorses clears the selection and the name box, then fills the list
''' from BuildHorseMenu with the all-horses filter. Hovering draws the hovered horse's breeding
''' info, and leaving the list redraws the selected horse's info. A row click enables the name box
''' and reruns the name check in txtName_TextChanged. That check enables OK only for a selected
''' horse and a non-empty name of at most 10 characters that AreDisjoint accepts against the
''' separator characters.
''' </summary>
Public Class HorseRenamePanel : Inherits ListPanelBase
#Region "変数"
    ''' <summary>
    ''' This is the selected horse's ID, 0 when none. It is also the value drawn when the pointer
    ''' leaves the list.
    ''' </summary>
    Dim yunname As Integer

    Private WithEvents txtName As TextBox
#End Region
#Region "開始処理"
    Private Sub DrawHorseInfo(Optional naiyou As Integer = 0)
        Using g As Graphics = CreateOverlayGraphics(True, 50)
            ' An ID of 0 or less draws nothing after opening the overlay. A positive ID has its
            ' breeding info drawn at 400, 520.
            If naiyou > 0 Then
                ScreenPainter.DrawHorseBreedingInfo(g, naiyou, 400, 520)
            End If
        End Using
        Refresh()
    End Sub

    Public Sub ShowHorses()
        yunname = 0
        ' If the box held text, emptying it raises TextChanged, whose check fails while yunname is
        ' 0.
        txtName.Text = ""
        txtName.Enabled = False
        ResetList()

        DrawHorseInfo()

        Dim hanten As ArrayList = [Shared].Turns.BuildHorseMenu(HorseRanch.HorseFilter.AllHorses, 0, 0, 0, 0, 0, HorseRanch.ListOption.Default)
        If hanten.Count > 0 Then
            ShowList(hanten, [Shared].Texts.GetColumnLayout(_listTitle))


        Else
            GraphicsHelpers.AddTextBlock(_messages, "変更できる馬車馬がいません", -10000, "", "", OriginX, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
            DrawHorseInfo()
        End If
    End Sub
#End Region
#Region "コンストラクタ"
    Public Sub New(ByVal fParent As PictureBox)
        MyBase.New(fParent, "", "")
        _listTitle = "馬車馬リスト"
        With OkButton
            .Text = "変更する"
            .Visible = True
            .Enabled = False
        End With
        txtName = New TextBox()
        With txtName
            .Location = New Point(OriginX + 100, 520)
            .Size = New Size(120, 20)
            .ImeMode = ImeMode.On
        End With
        Controls.Add(txtName)
        GraphicsHelpers.AddTextBlock(_messages, "馬車馬名前変更", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "新しい名前", -10000, "", "", 20, txtName.Top, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "使用禁止文字" & [Shared].Separators, -10000, "", "", 20, txtName.Top + 20, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "文字数は10文字以下", -10000, "", "", 20, txtName.Top + 40, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
    End Sub
#End Region
#Region "チップ選択"
    Private Sub Me_RowLeft() Handles Me.RowLeft
        DrawHorseInfo(yunname)
    End Sub
#End Region
#Region "ラジオボタン選択"


    ''ラジオボタン選択イベント
    Private Sub Me_RowHovered(ByVal _ID As Integer, ByVal yobi As Integer) Handles Me.RowHovered
        Dim yunno As Integer = CInt(Me.List.GetCellByHeader(_ID, "ID"))
        DrawHorseInfo(yunno)


    End Sub

    Private Sub Me_RowClicked(ByVal _ID As Integer, ByVal yobi As Integer) Handles Me.RowClicked
        ' Disabling the box does not clear the typed name. Reselecting a horse therefore keeps the
        ' name, and the check below can pass at once.
        txtName.Enabled = False
        yunname = 0
        If Me.List(_ID) = True Then
            yunname = CInt(Me.List.GetCellByHeader(_ID, "ID"))
            txtName.Enabled = True

        Else
            txtName.Enabled = False


        End If
        ' OK follows the name check again, so a deselected row also turns it off.
        txtName_TextChanged(txtName, EventArgs.Empty)
    End Sub
#End Region
#Region "馬車馬名変更"
    Private Sub shuryo_DoClick() Handles Me.OkClicked
        ' The text is passed as typed. No further check is made here, because OK is only enabled
        ' after the name check passed on the latest text or selection change.
        [Shared].Turns.SetHorseName(yunname, txtName.Text)
        Dismiss()
    End Sub
#End Region
#Region "画面制御"
    Private Sub txtName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtName.TextChanged
        '-------------------------------------------------
        OkButton.Enabled = False
        ' An emptied box (typed, then erased) is refused as on opening.
        If MiscTools.AreDisjoint(txtName.Text, [Shared].Separators) AndAlso txtName.Text <> "" AndAlso txtName.Text.Count <= 10 AndAlso yunname > 0 Then OkButton.Enabled = True
    End Sub
#End Region

End Class
