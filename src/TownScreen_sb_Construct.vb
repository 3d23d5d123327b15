' Returns to the town view when the building panel closes; its back button first rebuilds the
' cached map.
Partial Public Class TownScreen
    Private WithEvents fConstruct As BuildingPanel
    Private Sub fConstruct_BackClicked() Handles fConstruct.BackClicked
        DrawAreaMap()
        ResetToTown()
    End Sub
    Private Sub fConstruct_Dismissed() Handles fConstruct.Dismissed
        ResetToTown()
    End Sub
End Class
