' Relays the area screen's events: leaving it restores district mode, town music and the town
' view, and its fire start and finish become DialogOpening and DialogClosed.
Partial Public Class TownScreen
    'エリア画面から戻る
    Private Sub fArea_Cancelled() Handles fArea.Cancelled
        ActionFlag = LabelTables.MapScale.District
        [Shared].Sounds.PlayTrack("街")
        ResetToTown()
    End Sub
    Private Sub fArea_FireStarted() Handles fArea.FireStarted
        RaiseEvent DialogOpening()
    End Sub
    Private Sub fArea_FireFinished() Handles fArea.FireFinished
        RaiseEvent DialogClosed()
    End Sub
End Class
