' Raises Finished to the host when the score screen is dismissed.
Partial Public Class TownScreen
    Private WithEvents fScore As StatusScreen
    Private Sub fScore_Dismissed() Handles fScore.Dismissed
        RaiseEvent Finished()
    End Sub
End Class
