''' <summary>
''' Lets the player choose one cannon option for the value passed to ShowCannons and applies the
''' choice with SetWorkerJob. ShowCannons stores that value, resets the list, and fills it from
''' GetCannonOptions. When no options come back, it shows a no-cannons message instead. A row click
''' keeps the row's ID column value and enables OK only while a row is selected. OK sends both
''' values and dismisses the panel, so ShowCannons must run before any click.
''' </summary>
Public Class CannonPanel : Inherits ListPanelBase
#Region "変数"
    ''' <summary>
    ''' yunbato is the chosen row's ID value, or 0 when no row is selected. yunbagun is the value
    ''' passed to ShowCannons, which is forwarded unchanged on OK.
    ''' </summary>
    Dim yunbato As Integer, yunbagun As Integer
#End Region
#Region "開始処理"
    Private Sub ClearCanvas(Optional naiyou As Integer = 0)
        ' The overlay graphics is opened and disposed with nothing drawn in between, and then the
        ' panel repaints.
        Dim g As Graphics = CreateOverlayGraphics(True, 50)
        g.Dispose()
        Refresh()
    End Sub
    Public Sub ShowCannons(ByVal _gun As Integer)
        yunbato = 0 : yunbagun = _gun

        ResetList()

        ClearCanvas()

        Dim hanten As ArrayList = [Shared].Stats.GetCannonOptions(yunbagun)
        If hanten.Count > 0 Then
            ShowList(hanten, [Shared].Texts.GetColumnLayout(_listTitle))

        Else
            GraphicsHelpers.AddTextBlock(_messages, "大砲がありません", -10000, "", "", OriginX, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
            ClearCanvas()
        End If

    End Sub
#End Region
#Region "コンストラクタ"
    Public Sub New(ByVal fParent As PictureBox)
        MyBase.New(fParent, "", "")
        _listTitle = "大砲装備リスト"
        With OkButton
            .Text = "配備する"
            .Visible = True
            .Enabled = False
        End With
        GraphicsHelpers.AddTextBlock(_messages, "大砲配備", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "命令書を一枚消費して、都市、砦に大砲を配備します", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
    End Sub
#End Region
#Region "チップ選択"
    Private Sub Me_RowLeft() Handles Me.RowLeft


    End Sub

    Private Sub Me_RowHovered(ByVal _ID As Integer, ByVal yobi As Integer) Handles Me.RowHovered

    End Sub
#End Region
#Region "ラジオボタン選択"


    ''ラジオボタン選択イベント
    Private Sub Me_RowClicked(ByVal _ID As Integer, ByVal yobi As Integer) Handles Me.RowClicked
        ' Clearing first means a click that leaves no row checked also drops the earlier choice
        ' and disables OK.
        yunbato = 0
        OkButton.Enabled = False
        If Not List(_ID) = False Then
            yunbato = CInt(Me.List.GetCellByHeader(_ID, "ID"))
            OkButton.Enabled = True
        End If
    End Sub
    Private Sub shuryo_DoClick() Handles Me.OkClicked
        [Shared].Kingdom.SetWorkerJob(yunbagun, yunbato)
        Dismiss()
    End Sub
#End Region


End Class
