' Horse panel: dismissing it returns to town, while its back button only repaints the map view.
Partial Public Class TownScreen
    Private WithEvents fHorse As CommandPanel
    Private Sub fHorse_Dismissed() Handles fHorse.Dismissed
        ResetToTown()
    End Sub
    Private Sub fHorse_BackClicked() Handles fHorse.BackClicked
        'フォームの再描画
        MapPaint()
    End Sub
End Class
