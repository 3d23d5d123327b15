' The district panel's back button rebuilds MapBitmap before ResetToTown; dismissing it only
' resets.
Partial Public Class TownScreen
    Private WithEvents fDistrict As DistrictPanel
    Private Sub fDistrict_Dismissed() Handles fDistrict.Dismissed
        ResetToTown()
    End Sub
    Private Sub fDistrict_BackClicked() Handles fDistrict.BackClicked
        DrawAreaMap()
        ResetToTown()
    End Sub
End Class
