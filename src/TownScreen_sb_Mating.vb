' Returns to the town view when the breeding panel is dismissed.
Partial Public Class TownScreen
    Private WithEvents fMating As BreedingPanel
    Private Sub fMating_Dismissed() Handles fMating.Dismissed
        ResetToTown()
    End Sub
End Class
