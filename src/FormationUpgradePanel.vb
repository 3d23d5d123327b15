''' <summary>
''' Raises one stat of a formation using two side-by-side lists: formations in the first, stat
''' categories in the second. Hovering a row in either list stores its ID in fFormationId or
''' fAbilityId, and UpdateOkButton enables OK only while both IDs are positive. OK spends one order
''' and one renown and adds the gain from Military.AddExtraStat. While both resources remain, the
''' player may go on; LoadUpgradeOptions(False) then rebuilds both lists and keeps the two
''' selections, otherwise the panel closes.
''' </summary>
Public Class FormationUpgradePanel
    Inherits TwinListPanel

    ''' <summary>
    ''' Formation ID from the first list; 0 means none chosen and keeps OK disabled.
    ''' </summary>
    Private fFormationId As Integer
    ''' <summary>
    ''' Stat category ID from the second list, cast to LabelTables.SkillCategory on OK; 0 means none
    ''' chosen.
    ''' </summary>
    Private fAbilityId As Integer

    Private Sub DrawStatus(Optional ByVal arg_num As Integer = 0, Optional ByVal arg_num2 As Integer = 0)
        Using g As Graphics = CreateOverlayGraphics(True, 50)
            ' The order count shown is Orders minus Tourists, and the OK handler adds one tourist
            ' per upgrade: with 5 orders and 2 tourists it reads 3.
            Dim message As String = "宝珠" & [Shared].Player.Renown & "個所持 命令書" & ([Shared].Player.Orders - [Shared].Player.Tourists) & "枚"
            MiscTools.DrawStringSmooth(g, message, UiFonts.UiFont14Bold, New RectangleF(FirstListX, 620, 300, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        End Using
        Refresh()
    End Sub
    Private Sub UpdateOkButton()
        If fFormationId > 0 AndAlso fAbilityId > 0 Then
            OkButton.Enabled = True
            ' The cursor jumps to OK as soon as both selections exist.
            Call CenterCursorOnOk()
        Else
            OkButton.Enabled = False
        End If
    End Sub
    Public Sub LoadUpgradeOptions(Optional ByVal arg_init As Boolean = True)
        ' Passing False keeps both IDs so the menus can be built around the previous choices,
        ' which is how the continue path of the OK handler calls this.
        If arg_init Then
            fFormationId = 0
            fAbilityId = 0
        End If
        FirstList.Visible = False
        SecondList.Visible = False
        Call ResetPanels()
        Call DrawStatus()
        Dim formations As ArrayList = [Shared].Military.BuildSkillMenu(0, fFormationId)
        If formations.Count > 0 Then
            Call ShowFirstList(formations, [Shared].Texts.GetColumnLayout("出陣陣形リスト"))
        Else
            GraphicsHelpers.AddTextBlock(_messages, "陣形がありません", -10000, "", "", FirstListX, FirstListY, 300, 20, System.Drawing.StringAlignment.Near, Nothing, "")
        End If
        Dim abilities As ArrayList = [Shared].Military.BuildFormationMenu(fAbilityId)
        If abilities.Count > 0 Then
            Call ShowSecondList(abilities, [Shared].Texts.GetColumnLayout("ユニット性能"))
        Else
            GraphicsHelpers.AddTextBlock(_messages, "交配できる牝馬がいません", -10000, "", "", SecondListX, SecondListY, 300, 20, System.Drawing.StringAlignment.Near, Nothing, "")
        End If
        ' Redrawn after both lists are shown. UpdateOkButton then re-checks the kept IDs, so a
        ' reload with arg_init False can leave OK enabled.
        Call DrawStatus()
        Call UpdateOkButton()
    End Sub
    Public Sub New(ByVal arg_bmp As PictureBox)
        MyBase.New(arg_bmp, "", "")
        fFormationId = 0
        fAbilityId = 0
        FirstListY = 90
        SecondListY = FirstListY
        ' The second list starts 50 pixels to the right of the first list's total column width.
        SecondListX = FirstListX + [Shared].Texts.TotalWidth("出陣陣形リスト") + 50
        GraphicsHelpers.AddTextBlock(_messages, "陣形強化", -10000, "", "", 20, 20, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "強化する陣形", -10000, "", "", FirstListX, 60, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "強化する能力", -10000, "", "", SecondListX, 60, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "命令書と宝珠を消費します", -10000, "", "", 20, 640, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        OkButton.Text = "強化する"
        OkButton.Visible = True
    End Sub
    Private Sub Me_OkClicked() Handles Me.OkClicked
        Dim errors As String = ""
        ' The wording is empty in this build; a blank line in its place keeps the refusal
        ' (JoinWithNewLine drops an empty part).
        If Not [Shared].Player.HasSpareOrders() Then
            errors = MiscTools.JoinWithNewLine(errors, ControlChars.NewLine)
        End If
        ' Zero renown blocks the upgrade, since one unit is removed below.
        If [Shared].Player.Renown = 0 Then
            errors = MiscTools.JoinWithNewLine(errors, ControlChars.NewLine)
        End If
        If errors = "" Then
            ' One order (counted as a tourist) and one renown are spent before the gain is
            ' applied.
            Call [Shared].Player.AddTourists(1)
            Call [Shared].Player.RemoveRenown(1)
            Dim gain As Integer = [Shared].Military.AddExtraStat(fFormationId, CType(fAbilityId, LabelTables.SkillCategory))
            Dim message As String = [Shared].Military.GetPersonName(fFormationId) & "の" & [Shared].Catalog.GetSkillCategoryLabel(CType(fAbilityId, LabelTables.SkillCategory)) & "が" & gain & "上がりました"
            ' If either resource ran out, another upgrade is impossible, so the panel closes after
            ' the message; otherwise the player is asked whether to continue.
            If [Shared].Player.Renown = 0 OrElse Not [Shared].Player.HasSpareOrders() Then
                ShowMessage(message, False, "はい", False)
                Call RaiseBack()
                Call Dismiss()
            Else
                message = MiscTools.JoinWithNewLine(message, "")
                ' OK means upgrade again, so the lists reload with the selections kept; any other
                ' answer closes the panel.
                If ShowMessage(message, True, "はい", False) = DialogResult.OK Then
                    Call RaiseBack()
                    Call LoadUpgradeOptions(False)
                Else
                    Call RaiseBack()
                    Call Dismiss()
                End If
            End If
        Else
            ShowMessage(errors, False, "はい", False)
        End If
    End Sub
    Private Sub Me_PrimaryHovered(ByVal index As Integer, ByVal shift As Integer) Handles MyBase.PrimaryHovered
        fFormationId = 0
        ' When FirstList(index) is False the ID stays 0, which disables OK.
        If FirstList(index) Then
            fFormationId = CInt(FirstList.GetCellByHeader(index, "ID"))
        End If
        Call UpdateOkButton()
    End Sub
    Private Sub Me_SecondaryHovered(ByVal index As Integer, ByVal shift As Integer) Handles MyBase.SecondaryHovered
        fAbilityId = 0
        ' Same rule as the first list: an unselected row leaves fAbilityId at 0.
        If SecondList(index) Then
            fAbilityId = CInt(SecondList.GetCellByHeader(index, "ID"))
        End If
        Call UpdateOkButton()
    End Sub
End Class
