''' <summary>
''' Sets up a sortie. The player picks a formation from the main list and optionally checks unit
''' skills in a second grid; OK then recruits the unit and fills its skill slots. ShowDeployment
''' takes an area ID or 0, and with 0 the area button is shown so SortieAreaPicker can supply the ID
''' when it closes. A row click keeps the formation only when an area ID is set. UpdateSummary runs
''' after row and grid clicks and enables OK only while food, funds, skill count and skill cost all
''' fit the formation. Hovering shows a formation's rank text or a skill's description, and leaving
''' restores the selected formation's text.
''' </summary>
Public Class DeploymentPanel : Inherits ListPanelBase
#Region "変数"
    ''' <summary>
    ''' shutsujin_han_ID is the sortie area ID, 0 until one is known. shutsujin_spot is the chosen
    ''' formation's ID, 0 when none is chosen.
    ''' </summary>
    Dim shutsujin_han_ID As Integer, shutsujin_spot As Integer
    Private WithEvents lbArea As LabelBox
    Private WithEvents fFort As SortieAreaPicker
    Private WithEvents cSubList As GridBox
    Private lblSummary As Label, lblBikou As Label, lblSetsumei As Label
    Private lblSupport As Label, lblTrainingPoint As Label

#End Region
#Region "コンストラクタ"
    Public Sub New(ByVal fParent As PictureBox)
        MyBase.New(fParent, "", "")
        _clickAdvances = False
        lbArea = New LabelBox()

        _listTitle = "出陣陣形リスト"

        With lbArea

            ' The area button sits 300 pixels right of the skill grid's left edge, which itself
            ' starts 50 pixels past the main list's width.
            .Location = New Point(OriginX + [Shared].Texts.TotalWidth(_listTitle) + 50 + 300, 90)
            .Size = New Size(160, 25)
            .LabelText = "出陣エリア選択"
            .Shown = True
            .Enabled = True
        End With
        Controls.Add(lbArea)

        With OkButton
            .Text = "出陣する"
            .Visible = True
            .Enabled = False
        End With

        GraphicsHelpers.AddTextBlock(_messages, "出陣", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "出陣すると命令書を一枚消費します", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "出陣には編成費がかかります", -10000, "", "", 20, 570, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "ユニットは人数+1の食料を毎ターン消費します", -10000, "", "", 20, 610, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "ユニットは食料がなくなると、行動力、攻撃力、防御力が低下、兵士の体力は回復しなくなります", -10000, "", "", 20, 630, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "出陣時、食料を消費します", -10000, "", "", 20, 590, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "ユニットに使用している陣形は帰還するまで使用できません", -10000, "", "", 20, 650, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        '-----------------------------------------------------------------
        fFort = New SortieAreaPicker(Me)
        '--------------------------------------------

        cSubList = New GridBox()
        With cSubList
            ' The grid starts 50 pixels right of the main list. The three labels below it align to
            ' its left edge.
            .Location = New Point(OriginX + [Shared].Texts.TotalWidth(_listTitle) + 50, OriginY)
            .HeaderFontSize = 11
            .CellFontSize = 11
            .UseCheckBoxes = True
            .PageRowCount = 20
        End With
        Controls.Add(cSubList)
        '----------------------------------------
        lblSummary = New Label()
        With lblSummary
            .Location = New Point(cSubList.Left, OriginY + 440)
            ' The width runs from the label's left edge to 20 pixels short of x 1280.
            .Size = New Size(1280 - .Left - 20, 20)
            .BackColor = Color.Transparent
            .Font = UiFonts.UiFont14
            .ForeColor = Color.White
        End With
        Controls.Add(lblSummary)

        lblSupport = New Label()
        With lblSupport
            .Location = New Point(cSubList.Left, OriginY + 460)
            .Size = New Size(1280 - lblSupport.Left - 20, 20)
            .BackColor = Color.Transparent
            .Font = UiFonts.UiFont14
            .ForeColor = Color.White
        End With
        Controls.Add(lblSupport)

        lblBikou = New Label()
        With lblBikou
            .Location = New Point(cSubList.Left, OriginY + 480)
            .Size = New Size(1280 - lblBikou.Left - 20, 40)
            .BackColor = Color.Transparent
            .Font = UiFonts.UiFont14
            .ForeColor = Color.Red
            .TextAlign = ContentAlignment.TopLeft
        End With
        Controls.Add(lblBikou)

        lblSetsumei = New Label()
        With lblSetsumei
            .Location = New Point(OriginX, 500)
            .Size = New Size(400, 20)
            .BackColor = Color.Transparent
            .Font = UiFonts.UiFont14
            .ForeColor = Color.White
            .TextAlign = ContentAlignment.TopLeft
        End With
        Controls.Add(lblSetsumei)


        lblTrainingPoint = New Label()
        With lblTrainingPoint
            .Location = New Point(OriginX, 520)
            .Size = New Size(400, 20)
            .BackColor = Color.Transparent
            .Font = UiFonts.UiFont14
            .ForeColor = Color.White
            .TextAlign = ContentAlignment.TopLeft
        End With
        Controls.Add(lblTrainingPoint)

        '----------------------------------------
    End Sub
#End Region
#Region "開始処理"
    ''' <summary>
    ''' Recomputes the skill totals from the checked grid rows and decides whether OK is enabled.
    ''' Each checked row adds 1 to the count and its chapter record's SecondValue to the cost. For
    ''' example, two checked skills with values 3 and 5 give count 2 and cost 8.
    ''' </summary>
    Private Sub UpdateSummary()

        ' OK starts disabled and the warning starts empty, so only a passing check below turns OK
        ' back on.
        OkButton.Enabled = False
        lblBikou.Text = ""
        Dim supportcount As Integer = 0, supportsum As Integer = 0
        Dim kousei_sum As String = ""
        '----------------------------------------------------
        '編成数制限
        '支援
        If cSubList.Visible = True Then
            ' When ShowDeployment found no skills the grid is hidden, and this loop is skipped,
            ' leaving both totals at 0.
            For i = 0 To cSubList.LastRowIndex

                If cSubList(i) = True Then
                    Dim IL As LabeledPairRecord
                    IL = [Shared].Events.FindChapter(CInt(cSubList.GetCellByHeader(i, "ID")))
                    supportcount += 1
                    supportsum += IL.SecondValue
                End If
            Next i
        End If
        ' Without a formation the totals are shown with no limits and OK stays disabled.
        If shutsujin_spot > 0 Then
            ' The GetLineLevel result is fed into both CalcPersonStat calls, one for the food need
            ' and one for the skill cost limit.
            Dim kousei As Integer = [Shared].Military.GetLineLevel(shutsujin_spot)
            Dim skill_kiso As Integer = [Shared].Military.CalcPersonStat(shutsujin_spot, LabelTables.SkillCategory.Food, kousei)
            Dim kosei_by As Integer = [Shared].Military.GetPersonCost(shutsujin_spot)
            Dim Kosei_limit As Integer = [Shared].Military.CalcPersonStat(shutsujin_spot, LabelTables.SkillCategory.SkillCost, kousei)
            Dim IL2 As NamedScoreRecord
            IL2 = [Shared].Events.FindWeapon(shutsujin_spot)
            ' The shown limits are the weapon record's ScoreValue19 for the skill count and the
            ' SkillCost stat for the cost.
            kousei_sum = "スキル" & supportcount & "/" & IL2.ScoreValue19 & " スキルコスト" & supportsum & "/" & Kosei_limit
            ' Every limit is inclusive. For example, food exactly equal to the Food stat, or a
            ' skill count equal to ScoreValue19, still passes.
            If [Shared].Player.Food >= skill_kiso AndAlso [Shared].Player.Funds >= kosei_by AndAlso supportcount <= IL2.ScoreValue19 AndAlso Kosei_limit >= supportsum Then
                OkButton.Enabled = True
            Else
                Dim xt As String = ""
                ' When the count is exceeded, the warning appears in red in lblBikou under the
                ' totals.
                If supportcount > IL2.ScoreValue19 Then
                    xt = "スキル数が超えています"
                End If
                If supportsum > Kosei_limit Then
                    xt = MiscTools.JoinWithNewLine(xt, "")
                End If
                lblBikou.Text = xt
            End If
        Else
            kousei_sum = "スキル" & supportcount & " スキルコスト" & supportsum
        End If
        '----------------------------------------------------
        lblSupport.Text = kousei_sum
    End Sub
#End Region
#Region "出陣開始"
    Private Sub shutsujin_strategy() Handles Me.OkClicked
        ' The value returned by RecruitUnitToGroup identifies the unit in every SetUnitSkillSlot
        ' call below.
        Dim LID As Integer = [Shared].Military.RecruitUnitToGroup(shutsujin_spot, shutsujin_han_ID)
        '----------------編成
        If cSubList.Visible = True Then
            Dim skill_count As Integer = 0
            ' Checked skills fill slots 0, 1, 2 and so on in grid order. For example, checked rows
            ' 1 and 4 land in slots 0 and 1.
            For i = 0 To cSubList.LastRowIndex
                If cSubList(i) = True Then
                    [Shared].Military.SetUnitSkillSlot(LID, CType(CInt(cSubList.GetCellByHeader(i, "ID")), LabelTables.Skill), skill_count)
                    skill_count += 1
                End If
            Next i
        End If

        Dismiss()
    End Sub
#End Region
#Region "表示更新"
    Private Sub ClearCanvas(Optional naiyou As Integer = 0)
        ' The overlay is opened and disposed at once with nothing drawn, and then the panel
        ' repaints.
        CreateOverlayGraphics(True, 50).Dispose()
        Refresh()
    End Sub
#End Region
#Region "チップ選択"
    Private Sub Me_RowLeft() Handles Me.RowLeft
        ' When the pointer leaves a row, the description falls back to the selected formation's
        ' rank text, or stays blank when none is selected.
        ClearCanvas(shutsujin_spot)

        lblSetsumei.Text = ""
        If shutsujin_spot > 0 Then
            lblSetsumei.Text = [Shared].Military.GetLineRankText(shutsujin_spot)
        End If
    End Sub

    Private Sub Me_RowHovered(ByVal _ID As Integer, ByVal yobi As Integer) Handles Me.RowHovered
        ' Hovering shows the hovered formation's rank text without changing the selection.
        Dim tempa As Integer = CInt(List.GetCellByHeader(_ID, "ID"))
        ClearCanvas(tempa)
        lblSetsumei.Text = [Shared].Military.GetLineRankText(tempa)
    End Sub
#End Region
#Region "ラジオボタン選択"

    ''' <summary>
    ''' Resets the selection and the list, and shows the area button only when no area ID was
    ''' passed. The formation list comes from BuildSkillMenu(0, 0) and the skill grid from
    ''' BuildSkillListMenu. An empty skill list hides the grid, which UpdateSummary and OK then
    ''' skip.
    ''' </summary>
    Public Sub ShowDeployment(Optional shutsujin_han_ID As Integer = 0)
        ' The parameter shadows the field, hence Me. here and in the check below.
        Me.shutsujin_han_ID = shutsujin_han_ID
        shutsujin_spot = 0
        ResetList()
        ClearCanvas(0)

        If Me.shutsujin_han_ID > 0 Then
            lbArea.Shown = False
        Else
            lbArea.Shown = True
        End If
        Dim hanten As ArrayList = [Shared].Military.BuildSkillMenu(0, 0)
        If hanten.Count > 0 Then
            ShowList(hanten, [Shared].Texts.GetColumnLayout(_listTitle))
        Else
            GraphicsHelpers.AddTextBlock(_messages, "出陣できる陣形がありません", -10000, "", "", OriginX, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
        End If

        Dim filtertext As ArrayList = [Shared].Military.BuildSkillListMenu()
        If filtertext.Count > 0 Then
            cSubList.CreateCList([Shared].Texts.GetColumnLayout("ユニットスキル"), filtertext, True)
        Else
            cSubList.Visible = False
        End If
        '-----------------------------------------
        lblTrainingPoint.Text = "条例　軍事訓練による訓練値" & [Shared].Player.Progress & "pt" & "　" & "戦闘+" & [Shared].Player.GetProgressLevel()
    End Sub
#End Region


#Region "エリア選択"
    '-----------------------------------------------------------------------------------------------
    ''ラジオボタン選択イベント
    Private Sub Me_RowClicked(ByVal _ID As Integer, ByVal yobi As Integer) Handles Me.RowClicked
        ' Without an area ID no formation is stored. OK therefore stays disabled until an area is
        ' picked and the row is clicked again.
        shutsujin_spot = 0
        If Not List(_ID) = False AndAlso shutsujin_han_ID > 0 Then
            shutsujin_spot = CInt(List.GetCellByHeader(_ID, "ID"))
        End If
        UpdateSummary()
    End Sub

    Private Sub lbArea_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbArea.Click
        ' The picker reports its choice back through its Dismissed event, which fFort_response
        ' handles.
        fFort.ShowSortieAreas()
    End Sub

#End Region
#Region "都市防衛"
    Private Sub shutsujin_count_gosei_btns(ByVal _ID As Integer, ByVal yobi As Integer) Handles cSubList.CellHovered
        Dim xs As Integer = CInt(cSubList.GetCellByHeader(_ID, "ID"))
        ' Hovering a skill cell shows that skill's description in the summary label, which clears
        ' when the pointer leaves the grid.
        lblSummary.Text = [Shared].Military.GetSkillDescription(CType(xs, LabelTables.Skill))

    End Sub

    Private Sub cSubList_CellClicked(ByVal _ID As Integer, ByVal yobi As Integer) Handles cSubList.CellClicked
        ' Checking or unchecking a skill rechecks the limits at once, so OK follows the grid.
        UpdateSummary()
    End Sub

    Private Sub arj_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cSubList.MouseLeave
        lblSummary.Text = ""
    End Sub
#End Region
#Region "砦防衛"
#Region "砦返還"
    Private Sub fFort_response() Handles fFort.Dismissed
        ' SelectedAreaId is read when the picker closes. Only the area changes here, and
        ' UpdateSummary is not run.
        shutsujin_han_ID = fFort.SelectedAreaId
        ClearCanvas(shutsujin_spot)
    End Sub
#End Region
#End Region
End Class
