''' <summary>
''' TrialLoader looks for a packed sound file in the application's startup folder and, when it
''' exists, reads it whole and registers twenty named tracks with the shared sound store. Each track
''' is taken from a fixed byte range of that file. The function's result reports only whether the
''' file was found.
''' </summary>
Public Class TrialLoader
    Function LoadTexts() As Boolean
        Dim sp$ = Application.StartupPath & "\ieokptrialsound.yrt"
        ' The result is set from the existence check before any track loads, so True does not mean
        ' that every LoadTrack call succeeded.
        LoadTexts = [Shared].Options.FileExists(sp)
        If LoadTexts Then
            ' The file is read into memory once, and every range below indexes this same array.
            Dim f() As Byte = [Shared].Options.ReadAllBytes(sp)
            ' The ranges follow one another with no gap: this one ends at &H1D45F and the next
            ' starts at &H1D460. Resizing any entry means shifting every range after it.
            [Shared].Sounds.LoadTrack("お金", MiscTools.ShiftBytesInRange(f, 0, &H1D45F), SoundTrack.TrackKind.Wave, 0)
            ' Ogg tracks pass a nonzero final argument, while every Wave track passes 0.
            [Shared].Sounds.LoadTrack("エリア", MiscTools.ShiftBytesInRange(f, &H1D460, &HB910D), SoundTrack.TrackKind.Ogg, &H9BCAE)
            [Shared].Sounds.LoadTrack("モンスター攻撃", MiscTools.ShiftBytesInRange(f, &HB910E, &HBB3FD), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("作成", MiscTools.ShiftBytesInRange(f, &HBB3FE, &HD1429), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("剣攻撃", MiscTools.ShiftBytesInRange(f, &HD142A, &HD8E29), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("建設", MiscTools.ShiftBytesInRange(f, &HD8E2A, &HF8E55), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("弓攻撃", MiscTools.ShiftBytesInRange(f, &HF8E56, &H102301), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("戦闘", MiscTools.ShiftBytesInRange(f, &H102302, &H25F70F), SoundTrack.TrackKind.Ogg, &H15D40E)
            [Shared].Sounds.LoadTrack("探索", MiscTools.ShiftBytesInRange(f, &H25F710, &H316E2A), SoundTrack.TrackKind.Ogg, &HB771B)
            [Shared].Sounds.LoadTrack("槍攻撃", MiscTools.ShiftBytesInRange(f, &H316E2B, &H318A8E), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("発射", MiscTools.ShiftBytesInRange(f, &H318A8F, &H326504), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("罠トラバサミ", MiscTools.ShiftBytesInRange(f, &H326505, &H332530), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("罠召還", MiscTools.ShiftBytesInRange(f, &H332531, &H33BD28), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("罠呪い", MiscTools.ShiftBytesInRange(f, &H33BD29, &H34942C), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("罠地雷", MiscTools.ShiftBytesInRange(f, &H34942D, &H34E60A), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("罠混乱", MiscTools.ShiftBytesInRange(f, &H34E60B, &H357E02), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("罠眠りガス", MiscTools.ShiftBytesInRange(f, &H357E03, &H35FE2E), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("罠落石", MiscTools.ShiftBytesInRange(f, &H35FE2F, &H36BE5A), SoundTrack.TrackKind.Wave, 0)
            [Shared].Sounds.LoadTrack("罠警報", MiscTools.ShiftBytesInRange(f, &H36BE5B, &H37C82A), SoundTrack.TrackKind.Wave, 0)
            ' This range ends at &H49988C, the highest offset read from the file.
            [Shared].Sounds.LoadTrack("街", MiscTools.ShiftBytesInRange(f, &H37C82B, &H49988C), SoundTrack.TrackKind.Ogg, &H11D062)

        End If
    End Function
End Class

Public Class UnusedSettings
End Class
