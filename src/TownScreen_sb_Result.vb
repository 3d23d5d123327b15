' Handles the turn-result panel. On dismissal, while ReadCounter6 still exceeds the turn count, an
' achievement check either returns to town or plays the scene it names. Otherwise a final notice
' is shown and Finished is raised. The panel's other requests end play, repaint, run an autosave
' or play scene 2.
Partial Public Class TownScreen
    Private WithEvents fResult As ResourcePanel
    Private Sub fResult_Dismissed() Handles fResult.Dismissed
        Dim pScene As Integer
        ' Play continues only while the counter is strictly greater than TurnCount: 30 against
        ' turn 29 continues, but 30 against 30 ends.
        If [Shared].Events.ReadCounter6() > [Shared].Player.TurnCount Then
            pScene = [Shared].Player.CheckAchievements()
            If pScene = 0 Then
                'フォームの再描画
                MapPaint()
                ResetToTown()
            Else
                ActionFlag = LabelTables.MapScale.Scene
                fScene.Play(pScene)
            End If
        Else
            ShowDialogBox("", False, 0)
            RaiseEvent Finished()
        End If
    End Sub
    Private Sub fResult_ConfirmRequested() Handles fResult.ConfirmRequested
        RaiseEvent Finished()
    End Sub
    Private Sub fResult_BackClicked() Handles fResult.BackClicked
        MapPaint()
    End Sub
    Private Sub fResult_NotifyRequested() Handles fResult.NotifyRequested
        ToggleAutoSave()
    End Sub
    Private Sub fResult_CancelRequested() Handles fResult.CancelRequested
        '情報公開ウィンドウ
        ActionFlag = LabelTables.MapScale.Scene
        fScene.Play(2)
    End Sub
End Class
