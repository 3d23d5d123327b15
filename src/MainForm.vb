''' <summary>
''' Hosts the game window: on load it restores settings, starts the sound library, then loads game
''' data, images and texts in stages while the title menu shows progress, and builds the TownScreen.
''' A failed stage or a non-32-bit screen ends with a message and closes the form. Events from
''' TownScreen and TitleMenu are routed here; keyDownEnable is true between DialogOpening and
''' DialogClosed, and while it is, key-downs are not forwarded and closing is refused. On close the
''' window position and settings are saved before sound is shut down.
''' </summary>
Public Class MainForm

    Private WithEvents cMain As TownScreen
    Private WithEvents fTitle As TitleMenu
    Dim onLoadCalled As Boolean = True
    Dim keyDownEnable As Boolean = False
    ''' <summary>
    ''' Holds the callback from the most recent PopupRequested.
    ''' </summary>
    Dim mainstatus As UiCallbacks.DialogResultHandler

    Private Sub Form1_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Call UiFonts.ReleaseAll()
        ' A minimized window is saved where it will be restored, not at its off-screen place.
        Dim place As Rectangle = If(Me.WindowState = FormWindowState.Minimized, Me.RestoreBounds, Me.Bounds)
        [Shared].Config("left") = CStr(place.Left)
        [Shared].Config("top") = CStr(place.Top)
        Call [Shared].Config.Save()
        Call SoundToolsNative.STEnd()
    End Sub

    Private Sub Form1_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Keys reach the town screen only while no dialog is open.
        If onLoadCalled AndAlso keyDownEnable = False Then
            Call cMain.HandleKeyDown(e)
        End If
        ' Both flags are set for every key, including keys dropped while a dialog is open.
        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closing is refused while a dialog is open, yet UpdateScene below still runs either way.
        If keyDownEnable = True Then
            e.Cancel = True
        End If
        ' cMain stays Nothing when loading stopped before the TownScreen was built.
        If cMain IsNot Nothing Then
            Call cMain.UpdateScene()
        End If
    End Sub

    Private Sub Form1_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Me.ClientSize = New Size(1280, 720)
        [Shared].MainForm = Me
        Call SoundToolsNative.STInit(CInt(Me.Handle), 0)
        Me.Text = "体験版　僕は王国行政官プラス " & Utilities.GetVersionText(False, True)
        Me.ImeMode = Windows.Forms.ImeMode.Off
        [Shared].Config = New ConfigStore()
        ' Saved position is applied only when the settings file loads; otherwise defaults are set
        ' in memory and reach disk when the form closes.
        If [Shared].Config.Load(Application.StartupPath & "\setting.xml") Then  '存在すれば読み込み
            Me.Left = CInt([Shared].Config("left"))
            Me.Top = CInt([Shared].Config("top"))
        Else '無ければ初期値を書き込む
            With [Shared].Config
                .Item("left") = "100"
                .Item("top") = "100"
                .Item("bgm") = CStr(50)
                .Item("se") = CStr(50)
                .Item("autosave") = CStr(True)
                .Item("autosaveswitch") = CStr(0)
                .Item("savelist") = CStr(0)
            End With
        End If

        ' Each key missing from an older settings file gets its default here, for new and loaded
        ' settings alike; a file without "alertfood" gains "0".
        If [Shared].Config.HasKey("alerthorse") = False Then
            [Shared].Config("alerthorse") = CStr(0)
        End If
        If [Shared].Config.HasKey("alertstorage") = False Then
            [Shared].Config("alertstorage") = CStr(0)
        End If
        If [Shared].Config.HasKey("alertunit") = False Then
            [Shared].Config("alertunit") = CStr(0)
        End If
        If [Shared].Config.HasKey("alertimprovement") = False Then
            [Shared].Config("alertimprovement") = CStr(0)
        End If
        If [Shared].Config.HasKey("alertmoney") = False Then
            [Shared].Config("alertmoney") = CStr(0)
        End If
        If [Shared].Config.HasKey("alertorder") = False Then
            [Shared].Config("alertorder") = CStr(0)
        End If
        If [Shared].Config.HasKey("alertfood") = False Then
            [Shared].Config("alertfood") = CStr(0)
        End If
        If [Shared].Config.HasKey("catch") = False Then
            [Shared].Config("catch") = CStr(0)
        End If
        If [Shared].Config.HasKey("checkreturn") = False Then
            [Shared].Config("checkreturn") = CStr(0)
        End If
        If [Shared].Config.HasKey("checkrest") = False Then
            [Shared].Config("checkrest") = CStr(0)
        End If
        If [Shared].Config.HasKey("checknofood") = False Then
            [Shared].Config("checknofood") = CStr(0)
        End If
        If [Shared].Config.HasKey("movecursol") = False Then
            [Shared].Config("movecursol") = CStr(True)
        End If
        If [Shared].Config.HasKey("listmovecursol") = False Then
            [Shared].Config("listmovecursol") = CStr(True)
        End If
        If [Shared].Config.HasKey("alertstore") = False Then
            [Shared].Config("alertstore") = CStr(0)
        End If

        ' aaa gates each stage; image and text loading report success, and a false result skips
        ' later stages.
        Dim aaa As Boolean = True


        fTitle = New TitleMenu(Me, False, True, CInt([Shared].Config("bgm")), CInt([Shared].Config("se")), Color.Black, Color.Red)
        If aaa Then
            Call fTitle.SetProgress("ゲームデータ読み込み")
            Call [Shared].Events.LoadGameData("体験版　僕は王国行政官プラス")

        End If

        If aaa Then
            Call fTitle.SetProgress("画像データ読み込み")
            aaa = New EmptyMarker().LoadImages()
        End If
        If aaa Then
            Call fTitle.SetProgress("サウンドデータ読み込み")
            aaa = New TrialLoader().LoadTexts()
            [Shared].Sounds.BgmVolume = CInt([Shared].Config("bgm"))
            [Shared].Sounds.SeVolume = CInt([Shared].Config("se"))
        End If
        If aaa Then
            Call fTitle.SetProgress("画面構築")
            Call [Shared].Player.ResetAchievements()
            Call ScenarioData.RegisterScenario()
            Call fTitle.SetStatus("メイン画面")
            cMain = New TownScreen(Me)
        End If

        ' The screen check wins over load failure: a 16-bit screen shows the color message even if
        ' loading succeeded, and the file message appears only on 32-bit screens with a failed
        ' stage.
        If aaa AndAlso Screen.PrimaryScreen.BitsPerPixel = 32 Then
            Call [Shared].Sounds.PlayTrack("街")
            Call fTitle.ShowMenu()

        ElseIf Screen.PrimaryScreen.BitsPerPixel <> 32 Then
            MsgBox("画面の色が32bitでないため、アプリケーションを終了します")
            Me.Close()
        Else
            MsgBox("ファイルがないため、アプリケーションを終了します")
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Set while a TownScreen dialog is open; read by the key and closing handlers.
    ''' </summary>
    Private Sub cMain_DialogOpening() Handles cMain.DialogOpening
        keyDownEnable = True
    End Sub
    Private Sub cMain_DialogClosed() Handles cMain.DialogClosed
        keyDownEnable = False
    End Sub

    Private Sub fTitle_BgmVolumeChanged(ByVal value As Integer) Handles fTitle.BgmVolumeChanged
        ' Volume changes go into Config at once and are written to disk on close.
        [Shared].Config("bgm") = CStr(value)
        [Shared].Sounds.BgmVolume = value
    End Sub
    Private Sub fTitle_Continued() Handles fTitle.Continued
        Call cMain.ShowTitle()
    End Sub
    Private Sub fTitle_Started() Handles fTitle.Started
        Call cMain.BeginSession()
    End Sub
    Private Sub fTitle_SeVolumeChanged(ByVal value As Integer) Handles fTitle.SeVolumeChanged
        [Shared].Config("se") = CStr(value)
        [Shared].Sounds.SeVolume = value
    End Sub

    Private Sub SetMainStatus(ByVal items As Microsoft.VisualBasic.Collection, ByVal callback As UiCallbacks.DialogResultHandler, ByVal picture As System.Windows.Forms.PictureBox)
        ' Only the callback is kept; items and picture are not stored.
        mainstatus = callback
    End Sub
    Private Sub cMain_PopupRequested(ByVal items As Microsoft.VisualBasic.Collection, ByVal callback As UiCallbacks.DialogResultHandler, ByVal picture As System.Windows.Forms.PictureBox) Handles cMain.PopupRequested
        SetMainStatus(items, callback, picture)
    End Sub


    Private Sub cMain_Finished() Handles cMain.Finished
        ' Returning from the town repeats the end of loading: town track, then title menu.
        Call [Shared].Sounds.PlayTrack("街")
        Call fTitle.ShowMenu()
    End Sub
    Private Sub cMain_Saved() Handles cMain.Saved
        ' Brings focus back to the form after a save.
        Me.Activate()
    End Sub
    Private Sub Form1_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' Forwarded without the dialog check that KeyDown applies.
        Call cMain.HandleKeyPress(e)
    End Sub


End Class
