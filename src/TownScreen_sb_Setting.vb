' Returns to the town view when the settings screen is dismissed.
Partial Public Class TownScreen
    Private WithEvents fSetting As SettingsScreen
    Private Sub fSetting_Dismissed() Handles fSetting.Dismissed
        ResetToTown()
    End Sub
End Class
