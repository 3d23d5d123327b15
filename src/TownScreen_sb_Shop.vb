' Returns to the town view when the shop stock editor is dismissed.
Partial Public Class TownScreen
    Private WithEvents fShop As ShopStockEditor
    Private Sub fShop_Dismissed() Handles fShop.Dismissed
        ResetToTown()
    End Sub
End Class
