''' <summary>
''' 改善の建設とか
''' </summary>
Public Class ImprovementPanel
    Inherits ListPanelBase

    Sub New(ByVal w As PictureBox)
        MyBase.New(w)

        ' mCity is a scratch PlayerStatus reused for every preview; LoadArea copies plot fields
        ' into it, and drawCMGC sets its Stat05 before asking for a building name.
        mCity = New PlayerStatus("体験版　僕は王国行政官プラス")

        _listTitle = "改善建設リスト"

        With OkButton
            .Text = "建設する"
            .Visible = True
            .Enabled = False
        End With

        GraphicsHelpers.AddTextBlock(_messages, "改善建設", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "建設すると命令書を一枚消費します", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "砦はエリアに一つ、建設すると解体できません", -10000, "", "", 20, 570, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")


    End Sub
    Private mCity As PlayerStatus '都市

    'このdialogで使う値
    Private SelectID As Integer
    ''' <summary>
    ''' SelectID and SelectID2 identify the plot given to LoadArea and are passed unchanged to
    ''' Construct.
    ''' </summary>
    Private SelectID2 As Integer
    ''' <summary>
    ''' SelectType holds the chosen building ID, or 0 when no affordable row is checked; Me_RowLeft
    ''' redraws the preview for it.
    ''' </summary>
    Private SelectType As Integer


#Region "描画"
    Private Sub drawCMGC(Optional ByVal ID As Integer = 0)  'IDは建物ID

        Dim g As Graphics = CreateOverlayGraphics(True, 50)

        ' The preview is chosen by writing the ID into mCity.Stat05, so GetBuildingName sees the
        ' plot fields from LoadArea plus that ID; ID 0 gives the idle preview.
        mCity.Stat05 = ID
        Dim c As String = [Shared].Kingdom.GetBuildingName(mCity)

        ' The image goes to the right of the list at OriginX + TotalWidth(_listTitle) + 50 and
        ' copies a 130 by 120 region from its top-left; with OriginX 20 and a width of 400 it
        ' lands at x = 470.
        g.DrawImage([Shared].Images.Get(c), Me.OriginX + [Shared].Texts.TotalWidth(_listTitle) + 50, Me.OriginY, New Rectangle(0, 0, 130, 120), GraphicsUnit.Pixel)
        g.Dispose()
        Refresh()

    End Sub

#End Region

#Region "初期化"

    Public Sub LoadArea(ByVal SelectID As Integer, ByVal SelectID2 As Integer)
        Me.SelectID = SelectID
        Me.SelectID2 = SelectID2
        SelectType = 0

        Dim vC As PlayerStatus = [Shared].Kingdom.FindPlot(SelectID, SelectID2)
        With mCity
            .Stat02 = SelectID
            .Stat03 = SelectID2
            ' Only Stat07 and Stat17 are taken from the plot; Stat05 is reset so a preview from an
            ' earlier area does not carry over.
            .Stat07 = vC.Stat07
            .Stat17 = vC.Stat17
            .Flag14 = True
            .Stat05 = 0
        End With
        ResetList()

        drawCMGC(0)

        Dim improvements As ArrayList = [Shared].Kingdom.GetProductOptions(Me.SelectID, Me.SelectID2)

        If improvements.Count > 0 Then
            ShowList(improvements, [Shared].Texts.GetColumnLayout(_listTitle))

        Else
            'ないとき
            GraphicsHelpers.AddTextBlock(_messages, "建設できる改善がありません", -10000, "", "", Me.OriginX, Me.OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
        End If

    End Sub

#End Region


    Private Sub Me_RowLeft() Handles MyBase.RowLeft
        ' Leaving a row switches the preview from the hovered building back to the current
        ' selection.
        drawCMGC(SelectType)
    End Sub

    Private Sub Me_RowHovered(ByVal Row As Integer, ByVal Col As Integer) Handles MyBase.RowHovered

        Dim ID As Integer = CInt(List.GetCellByHeader(Row, "ID"))

        drawCMGC(ID)


    End Sub

    ''' <summary>
    ''' Only the clicked row decides. SelectType stays nonzero only if that row is checked and its
    ''' BuildCost is at most Player.Materials; otherwise it is 0 and OK is disabled.
    ''' </summary>
    Private Sub Me_RowClicked(ByVal Row As Integer, ByVal Col As Integer) Handles MyBase.RowClicked
        '選択した、し低いを押せるか、決定
        SelectType = 0

        With OkButton
            .Enabled = False
        End With


        If List(Row) = True Then
            SelectType = CInt(List.GetCellByHeader(Row, "ID"))

            ' The cost compared is Value4 of the FindMap entry for the ID; with Value4 40 and
            ' Materials 35 the selection is cleared.
            If [Shared].Events.FindMap(SelectType).Value4 <= [Shared].Player.Materials Then

                OkButton.Enabled = True
                Exit Sub
            End If
            SelectType = 0

        End If

    End Sub

    Private Sub 実行() Handles MyBase.OkClicked

        ' OK is enabled only when Me_RowClicked left SelectType nonzero, so the cast receives a
        ' checked, affordable ID.
        [Shared].Kingdom.Construct(Me.SelectID, Me.SelectID2, CType(SelectType, LabelTables.MapSpotType))

        [Shared].Sounds.PlayTrack("建設")
        Dismiss()


    End Sub


End Class
