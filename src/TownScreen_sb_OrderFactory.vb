' Returns to the town view when the food factory panel is dismissed.
Partial Public Class TownScreen
    Private WithEvents fOrderFactory As FoodFactoryPanel
    Private Sub fOrderFactory_Dismissed() Handles fOrderFactory.Dismissed
        ResetToTown()
    End Sub
End Class
