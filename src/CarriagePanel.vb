''' <summary>
''' Shows the collectibles list as carriages to pick from and reports the pick through the
''' CarriageSelected event instead of applying it. ShowCarriages resets the choice and the list,
''' then either fills the list or shows a none-available message. A row click stores the row's ID
''' column value only when the row ends up selected, and enables OK. OK raises the event with the
''' stored value and dismisses the panel.
''' </summary>
Public Class CarriagePanel : Inherits ListPanelBase
#Region "変数"

    Dim yunkyo As Integer
    ''' <summary>
    ''' Listeners receive the ID column value of the row that was selected when OK was pressed.
    ''' </summary>
    Public Event CarriageSelected As CarriageSelectedHandler
#End Region
#Region "開始処理"
    Private Sub ClearCanvas(Optional naiyou As Integer = 0)
        ' The overlay is opened and released with nothing drawn, and then the panel repaints.
        Using g As Graphics = CreateOverlayGraphics(True, 50)
        End Using
        Refresh()
    End Sub

    Public Sub ShowCarriages()
        yunkyo = 0
        ResetList()

        ClearCanvas()

        Dim hanten As ArrayList = [Shared].Stats.GetCollectibles()
        If hanten.Count > 0 Then
            ShowList(hanten, [Shared].Texts.GetColumnLayout(_listTitle))


        Else
            GraphicsHelpers.AddTextBlock(_messages, "選択できる客車がありません", -10000, "", "", OriginX, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
        End If
    End Sub
#End Region
#Region "コンストラクタ"
    Public Sub New(ByVal fParent As PictureBox)
        MyBase.New(fParent, "", "")
        _listTitle = "客車リスト"
        With OkButton
            .Text = "選択する"
            .Visible = True
            .Enabled = False
        End With
        GraphicsHelpers.AddTextBlock(_messages, "客車選択", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
    End Sub
#End Region
#Region "チップ選択"
    Private Sub shuryo_DoClick() Handles Me.OkClicked
        RaiseEvent CarriageSelected(yunkyo)
        Dismiss()
    End Sub

    Private Sub Me_RowLeft() Handles Me.RowLeft
    End Sub
#End Region
#Region "ラジオボタン選択"

    Private Sub Me_RowHovered(ByVal _ID As Integer, ByVal yobi As Integer) Handles Me.RowHovered
    End Sub
    Private Sub Me_RowClicked(ByVal _ID As Integer, ByVal yobi As Integer) Handles Me.RowClicked
        ' The value is reset before the check, so a deselecting click leaves 0 and a disabled OK.
        yunkyo = 0
        OkButton.Enabled = False
        If List(_ID) = True Then
            yunkyo = CInt(List.GetCellByHeader(_ID, "ID"))
            OkButton.Enabled = True
        End If
    End Sub
#End Region

    Public Delegate Sub CarriageSelectedHandler(ByVal value As Integer)

End Class
