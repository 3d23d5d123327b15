''' <summary>
''' Lets the player develop a new district or upgrade an owned one, beside a diamond map whose
''' highlighted cell follows the row. A row click sets selectedId and calls cv_SelectItemOnce,
''' which, depending on Population.HasTech, describes either the block upgrade or the new district
''' setup. For a new district the label boxes open a DistrictPicker to choose selectedBlock and a
''' choice dialog to choose selectedZone; each choice reruns cv_SelectItemOnce and redraws the map.
''' OK checks Population.GetBlockedReasons, then either researches the district with the chosen
''' block and zone or upgrades its block buildings, and consumes an order through AddTourists(1).
''' </summary>
Public Class DistrictPanel
    Inherits ListPanelBase
    ''' <summary>
    ''' ID of the clicked list row; 0 means nothing picked. It is also passed to DrawMap as the
    ''' highlight index.
    ''' </summary>
    Private selectedId As Integer
    ''' <summary>
    ''' Block picked through fSection for a new district; while it is 0, OK stays off for that
    ''' district.
    ''' </summary>
    Private selectedBlock As Integer
    Private WithEvents fSection As DistrictPicker
    Private WithEvents lbSection As LabelBox
    Private WithEvents lbZone As LabelBox
    ''' <summary>
    ''' Zone picked in lbZone_MouseClick. ShowDistricts does not reset it, so the last chosen zone
    ''' carries over to the next visit.
    ''' </summary>
    Private selectedZone As Integer

    ''' <summary>
    ''' highlightIndex picks the diamond filled gold: 1 to 9 for the grid cells, 10 to 13 for the
    ''' four outer diamonds, and 0 for none.
    ''' </summary>
    Private Sub DrawMap(Optional ByVal highlightIndex As Integer = 0)
        Dim g As Graphics = CreateOverlayGraphics(True, 50)
        DrawSections(g, highlightIndex)
        g.Dispose()
        Refresh()
    End Sub

    Private Sub DrawSections(ByRef g As Graphics, Optional ByVal indx As Integer = 0)
        Dim baseX As Integer = 400
        Dim baseY As Integer = 200
        Dim dx As Integer = 20
        Dim dy As Integer = 40
        Dim cy As Integer
        For i As Integer = 0 To 8
            ' The nine cells form an isometric 3 by 3 grid. Each step in i Mod 3 moves right 40
            ' and down 20, and each step in i \ 3 moves left 40 and down 20. For i = 4 that gives
            ' x = 200 + 40 - 40 = 200 and cy = 400 + 20 + 20 = 440. Note that x starts from baseY
            ' and cy from baseX.
            Dim x As Integer = baseY + (i Mod 3) * dy - (i \ 3) * dy
            cy = baseX + (i Mod 3) * dx + (i \ 3) * dx

            '描画
            Dim plSection() As Point = MiscTools.CreateDiamondPoints(x, cy, dy, dx)
            ' Cells are numbered from 1 for highlighting, so loop index i matches indx = i + 1.
            If i + 1 = indx Then
                g.FillPolygon(Brushes.Gold, plSection)
            Else
                g.FillPolygon(Brushes.Aqua, plSection)
            End If
            g.DrawPolygon(Pens.Chocolate, plSection)
        Next

        'センター地区
        Dim ix(3) As Integer
        Dim iy(3) As Integer
        ' The four outer diamonds sit at the corners of the grid's bounding box: x 120 or 280, cy
        ' 400 or 480.
        ix(0) = -80
        iy(0) = 0
        ix(1) = 80
        iy(1) = 0
        ix(2) = -80
        iy(2) = 80
        ix(3) = 80
        iy(3) = 80
        For i As Integer = 0 To 3
            Dim x As Integer = baseY + ix(i)
            cy = baseX + iy(i)

            '描画
            Dim plSection() As Point = MiscTools.CreateDiamondPoints(x, cy, dy, dx)
            ' Their highlight indices start at 10, so indx 10 lights the diamond at (120, 400) and
            ' indx 13 the one at (280, 480).
            If i + 10 = indx Then
                g.FillPolygon(Brushes.Gold, plSection)
            Else
                g.FillPolygon(Brushes.Aqua, plSection)
            End If
            g.DrawPolygon(Pens.Chocolate, plSection)
        Next
    End Sub


    ''' <summary>
    ''' Resets the picked row and block and hides both label boxes, which only cv_SelectItemOnce
    ''' shows again; it must run before each visit.
    ''' </summary>
    Public Sub ShowDistricts()
        selectedId = 0
        selectedBlock = 0
        ResetList()                           '消費アイテムリスト整理
        DrawMap()                           '地図表示用BMP
        ShowList([Shared].Population.BuildTechList(), [Shared].Texts.GetColumnLayout("地区リスト")) '地区リスト表示

        With lbSection
            .Redraw()
            .Shown = False
        End With

        '実行ボタンを表示＆無効化
        OkButton.Visible = True
        OkButton.Enabled = False

        With lbZone
            .Redraw()
            .Shown = False
        End With
    End Sub

    Public Sub New(ByVal base_ As PictureBox)
        MyBase.New(base_, "", "")

        selectedId = 0
        selectedBlock = 0
        selectedZone = 0

        '固定文章
        Me._clickAdvances = False
        Dim ic As New GraphicsHelpers.TextBlock
        ic.SetFont(UiFonts.UiFont18Bold)
        ic.Text = "地区開発"
        ic.Left = 20
        ic.Top = 20
        ic.Note = "fix"
        Me._messages.Add(ic)
        GraphicsHelpers.AddTextBlock(Me._messages, "建設中は命令書を一枚消費します", , , , 20, 550, , 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(Me._messages, "地区開発は12ターンかかり、それに区画開発期間が加算されます", , , , 20, 580, , 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(Me._messages, "消費アイテムがない場合、開発期間が<color ff0000>二倍</color>になります", , , , 20, 610, , 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        'コントロール追加
        fSection = New DistrictPicker(Me)

        ' lbSection and lbZone start hidden. cv_SelectItemOnce shows them only for a district not
        ' yet owned that Population.CanResearch allows, and places its texts 20 pixels to their
        ' right. fSection, created just above, reports picks through DistrictChanged.
        lbSection = New LabelBox
        With lbSection
            .Location = New Point(500, 90)
            .Size = New Size(120, 25)
            .LabelText = "区画選択"
            .Shown = False
            .Enabled = True
        End With
        Me.Controls.Add(lbSection)

        lbZone = New LabelBox
        With lbZone
            .Location = New Point(500, 130)
            .Size = New Size(120, 25)
            .LabelText = "特区設定"
            .Shown = False
            .Enabled = True
        End With
        Me.Controls.Add(lbZone)

        'その他設定
        OkButton.Text = "開発する"
    End Sub


    ''' <summary>
    ''' baseNum is 1 for an owned district (upgrade) and 0 for a new one. GetBlockedReasons returns
    ''' an empty string when the action may proceed; otherwise its text is shown and nothing
    ''' changes.
    ''' </summary>
    Private Sub cv_SelectGrid() Handles MyBase.OkClicked
        '消費アイテム名文章
        Dim kpid As Integer
        Dim value As Integer
        Dim baseNum As Integer = 0
        If [Shared].Population.HasTech(selectedId) = True Then baseNum = 1
        Dim mess As String = [Shared].Population.GetBlockedReasons(baseNum)
        If mess = "" Then
            If [Shared].Population.HasTech(selectedId) = False Then
                ' kpid and value are used only when TryGetTechRequirement succeeds; without a
                ' requirement the research proceeds with no prompt.
                If [Shared].Population.TryGetTechRequirement(selectedId, kpid, value) Then
                    ' Owning fewer than value of item kpid is allowed but doubles the development
                    ' time, so the player must confirm first. Cancel returns before ResearchTech
                    ' or AddTourists run.
                    If [Shared].Stats.GetStock(kpid) < value Then
                        '消費アイテムを持ってない場合の表示
                        Me._choices.Clear()
                        Dim mess2 As String = "消費アイテムの" & [Shared].Stats.GetItemName(kpid) & "が" & value & "個ないので、開発期間が二倍になりますがいいですか?"
                        GraphicsHelpers.AddTextBlock(Me._choices, mess2, , , , 20, 20, , 20, StringAlignment.Near)
                        If Me.ShowMessage(Me._choices, True) = Windows.Forms.DialogResult.Cancel Then
                            Exit Sub
                        End If
                    End If
                End If

                [Shared].Population.ResearchTech(selectedId, selectedBlock, selectedZone, False)

            Else

                '区画の場合
                [Shared].Population.UpgradeBlockBuildings(selectedId)

            End If

            ' Both branches consume an order through AddTourists(1) before the panel raises back
            ' and closes.
            [Shared].Player.AddTourists(1)

            RaiseBack()

            '命令書を消費してデータに反映
            Dismiss()
        Else
            Me.ShowMessage(mess, False)
        End If
    End Sub


    Private Sub Me_RowLeft() Handles MyBase.RowLeft
        Call DrawMap(selectedId)
    End Sub


    ''' <summary>
    ''' Rebuilds the non-fixed messages for selectedId. It only ever enables OK and never disables
    ''' it, so Me_RowClicked disables OK before calling; FSection_EndSel and lbZone_MouseClick keep
    ''' whatever state OK already has.
    ''' </summary>
    Private Sub cv_SelectItemOnce()
        RemoveNonFixedMessages()
        If [Shared].Population.HasTech(selectedId) Then
            Dim gid As Integer = [Shared].Population.GetTechBlock(selectedId)
            If [Shared].Population.HasImprovement(gid) Then
                Dim gov As Integer = 0
                Dim gnum As Integer = 0
                ' GetImprovementDelta fills gov with the resource cost and gnum with the turn
                ' count shown in the text; gov is passed as the text's value argument.
                [Shared].Population.GetImprovementDelta(gid, gov, gnum)
                ' gth is the block the upgrade leads to, and its name opens the text.
                Dim gth As Integer = [Shared].Population.GetImprovementBlock(gid)

                Dim colo As String = ""
                ' When gov exceeds Player.Materials, the cost is shown in red and OK stays off.
                If gov > [Shared].Player.Materials Then
                    colo = "ff0000"
                Else
                    Me.OkButton.Enabled = True
                End If
                GraphicsHelpers.AddTextBlock(Me._messages, [Shared].Population.GetImprovementName(gth) & "へ区画整理 必要資源 value " & gnum & "turn", gov, , colo, 500, 60, 300, 20, StringAlignment.Near)
            End If

        Else
            'ゾーンを選択している場合
            If [Shared].Population.CanResearch(selectedId) Then

                '地区選択
                Me.lbSection.Shown = True

                Dim qstr As String
                Dim cost As Integer = -10000
                Dim colo As String = ""
                ' OK stays off until a block is picked, since the new district needs a block to
                ' place, and while its resource cost cannot be paid (the cost then shows in red).
                If Me.selectedBlock = 0 Then
                    qstr = [Shared].Population.GetDistrictName(selectedId) & "地区に配置する区画を選択してください"
                Else
                    ' The chosen block's record from Events.FindArmy supplies the turns shown
                    ' (ThirdValue) and the cost passed with the text (SecondValue).
                    Dim mnk As ProgressRecord = [Shared].Events.FindArmy(Me.selectedBlock)
                    qstr = [Shared].Population.GetDistrictName(selectedId) & "地区に区画" & [Shared].Population.GetImprovementName(Me.selectedBlock) & "を配置 資源value " & mnk.ThirdValue & "turn"
                    cost = mnk.SecondValue
                    If [Shared].Population.IsTechAvailable(Me.selectedBlock) Then
                        Me.OkButton.Enabled = True
                    Else
                        colo = "ff0000"
                    End If
                End If
                GraphicsHelpers.AddTextBlock(Me._messages, qstr, cost, , colo, Me.lbSection.Left + Me.lbSection.Width + 20, Me.lbSection.Top + 2, 300, 20, StringAlignment.Near)

                Me.lbZone.Shown = True
                ' selectedZone is 0 until a zone is picked, and it is cast to DistrictZone as is
                ' for both the label and the policy description.
                Dim sectionName As String = [Shared].Catalog.GetDistrictZoneLabel(CType(selectedZone, LabelTables.DistrictZone)) & "(" & [Shared].Population.GetPolicyDescription(CType(selectedZone, LabelTables.DistrictZone)) & ")"
                GraphicsHelpers.AddTextBlock(Me._messages, sectionName, , , , Me.lbZone.Left + Me.lbZone.Width + 20, Me.lbZone.Top + 2, 300, 20, StringAlignment.Near)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Resets all selection UI first, so a new row starts with OK off, both boxes hidden and no
    ''' texts from the previous row.
    ''' </summary>
    Private Sub Me_RowClicked(ByVal ans As Integer, ByVal gr As Integer) Handles MyBase.RowClicked
        selectedId = 0
        Me.lbSection.Shown = False
        Me.lbZone.Shown = False
        Me.OkButton.Enabled = False

        RemoveNonFixedMessages()
        '選択したアイテムの文章を表示
        If Me.List(ans) Then
            selectedId = Me.List.GetCellByHeader(ans, "ID")
            cv_SelectItemOnce()
        End If
        Call DrawMap(selectedId)
    End Sub


    Private Sub Me_RowHovered(ByVal ans As Integer, ByVal gr As Integer) Handles MyBase.RowHovered
        ' Hovering only previews the row on the map. selectedId keeps the clicked row, and the
        ' next RowLeft redraws from it.
        Dim gid As Integer = Me.List.GetCellByHeader(ans, "ID")
        Call DrawMap(gid)
    End Sub


    ''' <summary>
    ''' Opens the block picker; the choice comes back through DistrictChanged.
    ''' </summary>
    Private Sub lbSection_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lbSection.MouseClick
        fSection.ShowDistricts()
    End Sub

    ''' <summary>
    ''' tid becomes the block for the new district. Rerunning cv_SelectItemOnce shows its cost and
    ''' may enable OK.
    ''' </summary>
    Private Sub FSection_EndSel(ByVal tid As Integer) Handles fSection.DistrictChanged
        selectedBlock = tid

        '該当区画一覧表示
        cv_SelectItemOnce()

        Call DrawMap(selectedId)
    End Sub

    Private Sub lbZone_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lbZone.MouseClick
        Me._choices.Clear()
        GraphicsHelpers.AddTextBlock(Me._choices, "どの特区にしますか")
        ' The dialog returns the chosen row's ID column as a string; an empty or non-numeric
        ' result leaves selectedZone unchanged.
        Dim gs As String = Me.ShowChoiceInput(Me._choices, [Shared].Texts.GetColumnLayout("特区リスト"), [Shared].Population.BuildPolicyList(), "ID", InputDialog.CallbackKind.None)

        If gs <> "" Then
            If IsNumeric(gs) = True Then
                Me.selectedZone = CInt(gs)

                '該当区画一覧表示
                cv_SelectItemOnce()

                Call DrawMap(selectedId)
            End If
        End If
    End Sub

End Class
