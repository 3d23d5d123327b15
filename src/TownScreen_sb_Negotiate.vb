' Negotiation panel: dismissing it returns to town, while its back button only repaints the map
' view.
Partial Public Class TownScreen
    Private WithEvents fNegotiate As CommandMenuPanel
    Private Sub fNegotiate_Dismissed() Handles fNegotiate.Dismissed
        ResetToTown()
    End Sub
    Private Sub fNegotiate_BackClicked() Handles fNegotiate.BackClicked
        'フォームの再描画
        MapPaint()
    End Sub
End Class
