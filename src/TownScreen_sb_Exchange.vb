' Returns to the town view when the exchange panel is dismissed.
Partial Public Class TownScreen
    Private WithEvents fExchange As ExchangePanel
    Private Sub fExchange_Dismissed() Handles fExchange.Dismissed
        ResetToTown()
    End Sub
End Class
