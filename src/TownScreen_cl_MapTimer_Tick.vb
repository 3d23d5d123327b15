' ShowTimer restores clicks on its first tick after ResetToTown disables them, then switches
' itself off.
Partial Public Class TownScreen
    'クリックの受付を一定時間止めるタイマー
    Private WithEvents ShowTimer As Timer
    '止めていたらクリックを受け付ける
    Private Sub ShowTimer_Tick(sender As Object, e As System.EventArgs) Handles ShowTimer.Tick
        If ClickEnabled = False Then
            ShowTimer.Enabled = False
            ClickEnabled = True
        End If
    End Sub
End Class
