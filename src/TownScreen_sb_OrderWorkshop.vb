' Returns to the town view when the workshop panel is dismissed.
Partial Public Class TownScreen
    Private WithEvents fOrderWorkshop As WorkshopPanel
    Private Sub fOrderWorkshop_Dismissed() Handles fOrderWorkshop.Dismissed
        ResetToTown()
    End Sub
End Class
