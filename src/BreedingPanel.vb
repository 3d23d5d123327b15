' Lets the player pick one stallion from the first list and one mare from the second and breed
' them. The two ID fields hold the committed pair. Clicking a row only previews that horse through
' DrawHorses, while the hover handlers commit or clear the choice and go through
' OnSelectionChanged, which enables OK only when both IDs are positive. ShowBreedingScreen must
' run before each use because it zeroes both IDs and rebuilds the lists. OK sends the pair to
' Turns.Breed and dismisses the panel.
Partial Public Class BreedingPanel
    Inherits TwinListPanel
    Private stallionId As Integer
    Private mareId As Integer

    ''' <summary>
    ''' IDs of 0 or less are skipped, so a call with no arguments draws no horse info on the new
    ''' overlay; DrawHorses(5, 0) draws only stallion 5, in the first column at y 520.
    ''' </summary>
    Private Sub DrawHorses(Optional ByVal stallion As Integer = 0, Optional ByVal mare As Integer = 0)
        Using g As Graphics = CreateOverlayGraphics(True, 50)
            If stallion > 0 Then ScreenPainter.DrawHorseBreedingInfo(g, stallion, FirstListX, 520)
            If mare > 0 Then ScreenPainter.DrawHorseBreedingInfo(g, mare, SecondListX, 520)
        End Using
        Refresh()
    End Sub


    '選択が変わったとき：牡馬と牝馬がそろったときだけ交配ボタンを押せるようにし、二頭を描き直す
    Private Sub OnSelectionChanged()
        OkButton.Enabled = (stallionId > 0 AndAlso mareId > 0)
        Call DrawHorses(stallionId, mareId)
    End Sub

    Public Sub ShowBreedingScreen()
        stallionId = 0
        mareId = 0

        FirstList.Visible = False
        SecondList.Visible = False

        ResetPanels()

        Call DrawHorses()

        '牡馬リスト作成
        Dim ga As ArrayList = [Shared].Turns.ListHorsesBySex(1)
        ' An empty list is not shown and a message takes its place, so no stallion can be
        ' committed and OK stays off.
        If ga.Count > 0 Then
            ShowFirstList(ga, [Shared].Texts.GetColumnLayout("交配リスト"))
        Else
            '牡馬がいません
            GraphicsHelpers.AddTextBlock(Me._messages, "交配できる牡馬がいません", , , , FirstListX, FirstListY, 300)
        End If

        '牝馬リスト作成
        Dim gb As ArrayList = [Shared].Turns.ListHorsesBySex(2)
        If gb.Count > 0 Then
            ShowSecondList(gb, [Shared].Texts.GetColumnLayout("交配リスト"))
        Else
            '牝馬がいません
            GraphicsHelpers.AddTextBlock(Me._messages, "交配できる牝馬がいません", , , , SecondListX, SecondListY, 300)
        End If

        ' Both IDs are still 0 here, so this draws no horse info.
        Call DrawHorses()

        '命令書実行ボタンを無効化
        OkButton.Visible = True
        OkButton.Enabled = False

    End Sub


    Public Sub New(ByVal base As PictureBox)
        MyBase.New(base, "", "")

        stallionId = 0
        mareId = 0

        GraphicsHelpers.AddTextBlock(Me._messages, "馬車馬交配", , , , 20, 20, , 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(Me._messages, "繁殖可能牡馬", , , , FirstListX, 60, , 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(Me._messages, "繁殖可能牝馬", , , , SecondListX, 60, , 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(Me._messages, "交配すると必ず受胎します", , , , 20, 640, , 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        ' The turn count is read from Events.ReadCounter4 once, when the panel is built; later
        ' changes to that counter do not update this fixed text.
        GraphicsHelpers.AddTextBlock(Me._messages, "生まれるのは" & [Shared].Events.ReadCounter4() & "ターン後です", , , , 20, 660, , 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        'その他設定
        FirstListY = 90
        ' SecondListY copies the value just set, so both lists and the empty-list messages in
        ' ShowBreedingScreen start at the same height.
        SecondListY = Me.FirstListY
        OkButton.Text = "交配する"
    End Sub


    ''' <summary>
    ''' OK is enabled only by OnSelectionChanged with both IDs set, so Breed gets the committed
    ''' pair, not a previewed one.
    ''' </summary>
    Private Sub cv_SelectGrid() Handles MyBase.OkClicked
        'システムにデータを送る
        [Shared].Turns.Breed(Me.stallionId, Me.mareId)

        ' 交配はコマンドを消費します
        Dismiss()

    End Sub


    ''' <summary>
    ''' Replaces any preview left by a click with the committed pair.
    ''' </summary>
    Private Sub cv_ItemListChange() Handles MyBase.PrimaryActivated
        Call DrawHorses(Me.stallionId, Me.mareId)
    End Sub


    ''' <summary>
    ''' Preview only: the clicked stallion is drawn beside the committed mare, and stallionId is
    ''' left unchanged.
    ''' </summary>
    Private Sub cv_ItemListLClick(ByVal ans As Integer, ByVal gr As Integer) Handles MyBase.PrimaryClicked
        Dim gid As Integer = FirstList.GetCellByHeader(ans, "ID")

        Call DrawHorses(gid, Me.mareId)
    End Sub

    ''' <summary>
    ''' Commit step for the first list: when FirstList(ans) is true the row's ID becomes stallionId,
    ''' otherwise the stallion is cleared to 0; OnSelectionChanged then sets OK and redraws.
    ''' </summary>
    Private Sub cv_ItemListRClick(ByVal ans As Integer, ByVal gr As Integer) Handles MyBase.PrimaryHovered
        '選択を外す
        If Me.FirstList(ans) Then
            stallionId = FirstList.GetCellByHeader(ans, "ID")
        Else
            stallionId = 0
        End If
        OnSelectionChanged()
    End Sub


    ''' <summary>
    ''' Preview only, mirroring the stallion click: mareId is not changed.
    ''' </summary>
    Private Sub cv_FemaleListLClick(ByVal ans As Integer, ByVal gr As Integer) Handles MyBase.SecondaryClicked
        Dim gid As Integer = Me.SecondList.GetCellByHeader(ans, "ID")
        Call DrawHorses(Me.stallionId, gid)
    End Sub


    ''' <summary>
    ''' Commit step for the second list, mirroring the stallion handler; clearing mareId to 0 turns
    ''' OK off.
    ''' </summary>
    Private Sub cv_FemaleListRClick2(ByVal ans As Integer, ByVal gr As Integer) Handles MyBase.SecondaryHovered
        '選択を外す
        If Me.SecondList(ans) Then
            Me.mareId = Me.SecondList.GetCellByHeader(ans, "ID")
        Else
            Me.mareId = 0
        End If
        OnSelectionChanged()
    End Sub

    Private Sub cv_FemaleListLClick2() Handles MyBase.SecondaryActivated
        Call DrawHorses(Me.stallionId, Me.mareId)
    End Sub


End Class
