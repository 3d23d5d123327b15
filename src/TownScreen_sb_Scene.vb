' Switches into and out of scene mode. PlayScene sets ActionFlag to Scene, so HandleKeyDown
' ignores keys, before playing. SceneEnded restores district mode and returns to town, and
' UpdateScene cancels a scene only while scene mode is active.
Partial Public Class TownScreen
    Private WithEvents fScene As ScenarioScreen
    Public Sub UpdateScene()
        If ActionFlag = LabelTables.MapScale.Scene Then
            fScene.Cancel()
        End If
    End Sub
    Private Sub PlayScene(pID As Integer)
        ActionFlag = LabelTables.MapScale.Scene
        fScene.Play(pID)
    End Sub
    Private Sub fScene_ActionRequested() Handles fScene.ActionRequested
        RaiseEvent DialogOpening()
    End Sub
    Private Sub fScene_SkipRequested() Handles fScene.SkipRequested
        RaiseEvent DialogClosed()
    End Sub
    Private Sub fScene_SceneEnded(ByVal pID As Integer) Handles fScene.SceneEnded
        ActionFlag = LabelTables.MapScale.District
        ResetToTown()
    End Sub
End Class
