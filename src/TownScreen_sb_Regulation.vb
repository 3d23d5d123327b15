' Returns to the town view when the regulation panel is dismissed.
Partial Public Class TownScreen
    Private WithEvents fRegulation As RegulationPanel

    Private Sub fRegulation_Dismissed() Handles fRegulation.Dismissed
        ResetToTown()
    End Sub
End Class
