' Statistics panel: dismissing it returns to the town view, and its Closed event does nothing.
Partial Public Class TownScreen
    Private WithEvents fInfomation As StatisticsPanel
    Private Sub fInfomation_Dismissed() Handles fInfomation.Dismissed
        ResetToTown()
    End Sub
    Private Sub fInfomation_Closed() Handles fInfomation.Closed
    End Sub
End Class
