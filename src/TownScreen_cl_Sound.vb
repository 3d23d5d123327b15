' Handles the scene's SceneStarting event with an empty body.
Partial Public Class TownScreen
    Private Sub fScene_SceneStarting() Handles fScene.SceneStarting
        '暫定処理
    End Sub
End Class
