' Handles the save/load screen's events and rotates the autosaves. Closing the screen or loading a
' game returns to the town view and clears SaveLoadActive; a load first recentres and redraws the
' map. A chosen slot is stored in Config "savelist". ToggleAutoSave cycles "autosaveswitch"
' through 0, 1 and 2, so successive autosaves write "0", "00" and then "000" before wrapping
' round.
Partial Public Class TownScreen
    Private Sub fSaveLoad_MenuClosed() Handles fSaveLoad.MenuClosed
        ResetToTown()
        SaveLoadActive = False
    End Sub
    Private Sub fSaveLoad_SlotChosen(ByVal pID As Integer) Handles fSaveLoad.SlotChosen
        [Shared].Config("savelist") = CStr(pID)
    End Sub
    Private Sub fSaveLoad_Loaded() Handles fSaveLoad.Loaded
        'フォームの再描画
        CenterMap()
        MapPaint()
        ResetToTown()
        SaveLoadActive = False
    End Sub
    Private Sub fSaveLoad_TitleRequested() Handles fSaveLoad.TitleRequested
        RaiseEvent Finished()
    End Sub
    Private Sub fSaveLoad_DialogOpening() Handles fSaveLoad.DialogOpening
        RaiseEvent DialogOpening()
    End Sub
    Private Sub fSaveLoad_DialogClosed() Handles fSaveLoad.DialogClosed
        RaiseEvent DialogClosed()
    End Sub
    ''' <summary>
    ''' オートセーブ(3つの枠を順番に使う)
    ''' </summary>
    Public Sub ToggleAutoSave()
        If [Shared].Config("autosaveswitch") = "0" Then
            fSaveLoad.SaveGame("0")
            [Shared].Config("autosaveswitch") = CStr(1)
        ElseIf [Shared].Config("autosaveswitch") = "1" Then
            fSaveLoad.SaveGame("00")
            [Shared].Config("autosaveswitch") = CStr(2)
        Else
            fSaveLoad.SaveGame("000")
            [Shared].Config("autosaveswitch") = CStr(0)
        End If
    End Sub
End Class
