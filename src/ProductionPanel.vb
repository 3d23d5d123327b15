''' <summary>
''' Changes what the tile at the given coordinates produces. SetTile stores the coordinates, fetches
''' the plot's status record and fills the list from GetPlotDetails. Hovering previews the hovered
''' product's icon in a frame, and leaving the list shows the selected product. A row click enables
''' OK only when the plot's Stat23 is 0 or differs from the chosen product. OK assigns the product
''' with AssignWorker and then recalculates income, so SetTile must come first.
''' </summary>
Public Class ProductionPanel : Inherits ListPanelBase
#Region "変数"
''' <summary>
''' you and chi are the tile coordinates from SetTile. naiyou is the selected product ID, 0 when
''' none is selected.
''' </summary>
Dim you As Integer, chi As Integer, naiyou As Integer
Private seikanbutu As PlayerStatus
#End Region
#Region "コンストラクタ"
Public Sub New(ByVal fParent As PictureBox)
    MyBase.New(fParent, "", "")
    ' SetTile replaces this object with the plot's own record. Until then, a row click reads
    ' Stat23 from this one.
    seikanbutu = New PlayerStatus("体験版　僕は王国行政官プラス")
    _listTitle = "改善生産物リスト"
    With OkButton
        .Text = "生産する"
        .Visible = True
        .Enabled = False
    End With
    GraphicsHelpers.AddTextBlock(_messages, "生産物変更", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
    GraphicsHelpers.AddTextBlock(_messages, "変更すると命令書を一枚消費します", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
    GraphicsHelpers.AddTextBlock(_messages, "タイルと生産物の気温、降水量、肥沃度が合わないとターンごとに適正外費用が毎ターン発生します", -10000, "", "", 20, 570, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
    GraphicsHelpers.AddTextBlock(_messages, "農業学校のレベルが高いと適正外費用が減ります", -10000, "", "", 20, 590, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
    GraphicsHelpers.AddTextBlock(_messages, "農業学校のレベルが高いと生産準備期間が減ることがあります", -10000, "", "", 20, 610, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
End Sub
#End Region
#Region "画像表示"
Private Sub DrawPreview(Optional naiyou As Integer = 0)
    Dim g As Graphics = CreateOverlayGraphics(True, 50)
    ' The preview sits 50 pixels right of the main list, level with its top.
    Dim x As Integer = OriginX + [Shared].Texts.TotalWidth(_listTitle) + 50
    ' A product ID of 0 leaves the overlay empty. Otherwise a 56-pixel frame is drawn with the
    ' 50-pixel product icon 3 pixels inside it.
    If naiyou > 0 Then
        ''生産物ボックス
        g.DrawImage(CType([Shared].Images.Get("枠特産品"), Image), x, OriginY, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
        ''生産物
        g.DrawImage(CType([Shared].Images.Get([Shared].Stats.FormatCode(naiyou)), Image), x + 3, OriginY + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
    End If
    g.Dispose()
    Refresh()
End Sub
Public Sub SetTile(ByVal argya As Integer, ByVal argch As Integer)
    you = argya : chi = argch : naiyou = 0
    seikanbutu = [Shared].Kingdom.FindPlot(argya, argch)

    ResetList()

    DrawPreview()

    Dim hanten As ArrayList = [Shared].Kingdom.GetPlotDetails(you, chi)
    If hanten.Count > 0 Then
        ShowList(hanten, [Shared].Texts.GetColumnLayout(_listTitle))
    Else
        GraphicsHelpers.AddTextBlock(_messages, "建設できる改善がありません", -10000, "", "", OriginX, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
    End If

End Sub


#End Region
#Region "チップ選択"
Private Sub Me_RowLeft() Handles Me.RowLeft
    DrawPreview(naiyou)
End Sub
Private Sub Me_RowHovered(ByVal _ID As Integer, ByVal yobi As Integer) Handles Me.RowHovered
    ' This local shadows the field, so hovering never changes the selection.
    Dim naiyou As Integer
    naiyou = CInt(List.GetCellByHeader(_ID, "ID"))
    DrawPreview(naiyou)
End Sub
#End Region
#Region "ラジオボタン選択"
''ラジオボタン選択イベント
Private Sub Me_RowClicked(ByVal _ID As Integer, ByVal yobi As Integer) Handles Me.RowClicked
    OkButton.Enabled = False
    naiyou = 0
    If List(_ID) = True Then
        naiyou = CInt(Me.List.GetCellByHeader(_ID, "ID"))

        ' Picking the current product keeps OK off. For example, with Stat23 at 5, product 5 is
        ' blocked and product 7 is allowed. Any product is allowed when Stat23 is 0.
        If seikanbutu.Stat23 = 0 OrElse seikanbutu.Stat23 <> naiyou Then OkButton.Enabled = True
    End If
End Sub
Private Sub shuryo_DoClick() Handles Me.OkClicked
    [Shared].Kingdom.AssignWorker(you, chi, naiyou)
    ' Income is recalculated after the assignment, so it reflects the new product before the panel
    ' closes.
    [Shared].Kingdom.RecalculateIncome()
    Dismiss()
End Sub
#End Region
End Class
