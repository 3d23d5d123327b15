''' <summary>
''' Shows a title image loaded from a file beside the executable and lays a title-screen menu over
''' it. The constructor reads and decodes the file through MiscTools, sizes the control to the
''' bitmap, adds it to the form and builds hidden menu labels, volume sliders, a play label and
''' value labels, all positioned from the bitmap's bottom edge. While loading, SetProgress and
''' SetStatus update the visible progress labels. ShowMenu then hides those labels and reveals the
''' menu, showing the fame and audio controls only if they were enabled at construction. Clicking a
''' menu label raises Started, Continued or FameOpened and hides the control, and slider changes
''' update the value labels and raise the volume events.
''' </summary>
Public Class TitleMenu
    Inherits PictureBox

    Public Event Started As StartRequested
    Public Event Continued As ContinueRequested
    Public Event Exited As ExitRequested
    Public Event FameOpened As FameRequested
    Public Event BgmVolumeChanged As BgmVolumeChanged2
    Public Event SeVolumeChanged As SeVolumeChanged2

    Private WithEvents lblStart As Label
    Private WithEvents lblContinue As Label
    Private WithEvents lblProgress As Label
    Private WithEvents lblFame As Label

    Private WithEvents cBGM As ImageSlider
    Private WithEvents cSE As ImageSlider
    Private WithEvents cPlay As HoverLabel

    Private lblStatus As Label

    ''' <summary>
    ''' Both flags are fixed by the constructor and read by ShowMenu to decide which optional
    ''' controls appear; audioEnabled also decides whether the captions are drawn and the slider
    ''' defaults are applied.
    ''' </summary>
    Private fameEnabled As Boolean
    Private audioEnabled As Boolean

    Private lblBgmValue As Label
    Private lblSeValue As Label

    ''' <summary>
    ''' Color is a structure, so the Nothing defaults arrive as Color.Empty, which the IsEmpty
    ''' checks below treat as argument omitted. The form is used only to host this control and to be
    ''' shown.
    ''' </summary>
    Public Sub New(ByRef form As Form, Optional ByVal enable_fame As Boolean = False, Optional ByVal enable_audio As Boolean = False, Optional ByVal default_bgm As Integer = 50, Optional ByVal default_se As Integer = 50, Optional ByVal text_color As System.Drawing.Color = Nothing, Optional ByVal theme_color As System.Drawing.Color = Nothing)

        fameEnabled = enable_fame
        audioEnabled = enable_audio

        ' These colours feed only the audio controls. The menu labels use hard-coded White and
        ' Gold.
        If text_color.IsEmpty Then text_color = Color.White
        If theme_color.IsEmpty Then theme_color = Color.Gold

        Dim filepath As String = Application.StartupPath & "\" & "title.yrt"

        If [Shared].Options.FileExists(filepath) = True Then

            '画像&タイトル情報をファイルから取得
            Dim data As Byte() = [Shared].Options.ReadAllBytes(filepath)
            ' The whole array, from index 0 through its last index, is passed to
            ' ShiftBytesInRange, and the result is decoded by BitmapFromBytes.
            Dim bitmap_size As Byte() = MiscTools.ShiftBytesInRange(data, 0, data.Length - 1)

            Dim bmp As Bitmap = MiscTools.BitmapFromBytes(bitmap_size)

            '総合設定
            Me.Location = New Point(0, 0)
            ' The control sits at the form origin with the bitmap's size, so every child position
            ' computed from bmp.Width and bmp.Height falls inside the image.
            Me.Size = New Size(bmp.Width, bmp.Height)
            Me.Image = bmp
            Me.Visible = True
            form.Controls.Add(Me)

            'フォント設定
            ' Mono: a label shorter than its font's line (the stand-in fonts' lines are taller)
            ' draws no text, so the labels below are 33 (16pt) and 28 (14pt) px high.
            Dim default_font As New Font("MS UI Gothic", 16, FontStyle.Bold)

            '各メニュー
            lblStart = New Label
            With lblStart
                ' Integer division centres the 150-px label. For an 800x600 image it sits at (325,
                ' 420), lblContinue at (325, 460) and lblFame at (305, 500).
                .Location = New Point(((bmp.Width - 150) \ 2), (bmp.Height - 180))
                .Size = New Size(150, 33)
                .Font = default_font
                .TextAlign = ContentAlignment.TopLeft
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = "始めから"
                .Enabled = True
                .Visible = False
            End With
            Me.Controls.Add(lblStart)

            lblContinue = New Label
            With lblContinue
                .Location = New Point(lblStart.Left, bmp.Height - 140)
                .Size = New Size(150, 33)
                .Font = default_font
                .TextAlign = ContentAlignment.TopLeft
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = "続きから"
                .Enabled = True
                .Visible = False
            End With
            Me.Controls.Add(lblContinue)

            lblProgress = New Label
            With lblProgress
                ' The label's right edge touches the image's right edge. For 800x600, lblProgress
                ' is at (544, 510) and lblStatus below it at (580, 550).
                .Location = New Point(bmp.Width - 256, bmp.Height - 90)
                .Size = New Size(256, 33)
                .Font = default_font
                .TextAlign = ContentAlignment.TopCenter
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = "タイトル読み込み"
                .Enabled = True
                .Visible = True
            End With
            Me.Controls.Add(lblProgress)

            Me.lblStatus = New Label
            With lblStatus
                .Location = New Point(bmp.Width - 220, bmp.Height - 50)
                .Size = New Size(220, 33)
                .Font = default_font
                .TextAlign = ContentAlignment.TopCenter
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = ""
                .Enabled = True
                .Visible = True
            End With
            Me.Controls.Add(lblStatus)

            lblFame = New Label
            With lblFame
                .Location = New Point(lblStart.Left - 20, bmp.Height - 100)
                .Size = New Size(150, 33)
                .Font = default_font
                .TextAlign = ContentAlignment.TopLeft
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = "栄誉の殿堂"
                .Enabled = True
                .Visible = False
            End With
            Me.Controls.Add(lblFame)

            cBGM = New ImageSlider
            With cBGM
                ' The sliders span x 50–300. This leaves x 0–50 for the captions painted into the
                ' image and x 300–350 for the value labels on the same rows.
                .Location = New Point(50, bmp.Height - 100)
                .Size = New Size(250, 20)
                .TrackColor = text_color
                .Visible = False
            End With
            Me.Controls.Add(cBGM)

            cSE = New ImageSlider
            With cSE
                .Location = New Point(50, bmp.Height - 50)
                .Size = New Size(250, 20)
                .TrackColor = text_color
                .Visible = False
            End With
            Me.Controls.Add(cSE)

            cPlay = New HoverLabel
            With cPlay
                ' Unlike the menu labels, cPlay gets its hover colours from NormalColor and
                ' HoverColor rather than from MouseEnter and MouseLeave handlers here.
                .Location = New Point(350, bmp.Height - 50)
                .Size = New Size(25, 25)
                .Font = UiFonts.UiFont14
                .BackColor = Color.Transparent
                .NormalColor = text_color
                .HoverColor = theme_color
                .Text = "♪"
                .Visible = False
            End With
            Me.Controls.Add(cPlay)

            'テキストラベル
            lblBgmValue = New Label
            With lblBgmValue
                .Location = New Point(300, bmp.Height - 100)
                .Size = New Size(50, 28)
                .Font = UiFonts.UiFont14
                .TextAlign = ContentAlignment.TopCenter
                .BackColor = Color.Transparent
                .ForeColor = text_color
                .Text = "0"
                .Visible = False
            End With
            Me.Controls.Add(lblBgmValue)

            lblSeValue = New Label
            With lblSeValue
                .Location = New Point(300, bmp.Height - 50)
                .Size = New Size(50, 28)
                .Font = UiFonts.UiFont14
                .TextAlign = ContentAlignment.TopCenter
                .BackColor = Color.Transparent
                .ForeColor = text_color
                .Text = "0"
                .Visible = False
            End With
            Me.Controls.Add(lblSeValue)

            '音楽表示を描画
            If audioEnabled = True Then
                ' The captions are painted into the bitmap itself, so they stay as part of the
                ' picture. Their 50x25 rectangles at x 0 line up with the slider rows at
                ' Height-100 and Height-50.
                Using g As Graphics = Graphics.FromImage(Me.Image)
                    Dim str As String

                    '音量部分
                    str = "BGM"
                    MiscTools.DrawStringSmooth(g, str, UiFonts.UiFont14, New RectangleF(0, bmp.Height - 100, 50, 25), text_color, StringAlignment.Center, StringAlignment.Center, False)
                    str = "SE"
                    MiscTools.DrawStringSmooth(g, str, UiFonts.UiFont14, New RectangleF(0, bmp.Height - 50, 50, 25), text_color, StringAlignment.Center, StringAlignment.Center, False)

                End Using

                ' The defaults go through ImageSlider's indexed property with a False argument.
                ' The value labels show "0" until the sliders raise ValueChanged.
                cSE(False) = default_se
                cBGM(False) = default_bgm

            End If

            ' Showing the form and pumping messages lets the title image paint before the caller
            ' continues loading and reports through SetProgress.
            form.Show()
            Application.DoEvents()
            ' default_font stays alive: the menu labels above still paint with it.

            Return
        End If

        ' When the file is missing, nothing is added to the form and the child control fields stay
        ' Nothing.
        MsgBox("タイトル画像が見つかりません")

    End Sub

    '''<summary>そしてはじまる</summary>
    Public Sub ShowMenu()
        ' This swaps the loading labels for the menu. Calling it again after a click has hidden
        ' the control shows it once more.
        lblStart.Visible = True
        lblContinue.Visible = True
        lblProgress.Visible = False
        lblStatus.Visible = False
        If fameEnabled = True Then lblFame.Visible = True

        If audioEnabled = True Then
            cBGM.Visible = True
            cSE.Visible = True
            cPlay.Visible = True
            lblBgmValue.Visible = True
            lblSeValue.Visible = True
        End If

        Me.Visible = True
        ' BringToFront keeps the menu above any other controls the form holds.
        Me.BringToFront()

    End Sub

    Public Sub SetProgress(ByVal text As String)
        lblProgress.Text = text
        ' DoEvents repaints the label at once even when the caller is busy on the UI thread. It
        ' also processes pending input, so handlers can run during the call.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub SetStatus(ByVal text As String)
        lblStatus.Text = text
        System.Windows.Forms.Application.DoEvents()
    End Sub

#Region "始めから"
    Private Sub lblStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblStart.Click
        ' Here the control is hidden before Started is raised, whereas Continue and Fame raise
        ' first and hide after. A handler of those two events that calls ShowMenu is therefore
        ' undone by the hide that follows.
        Me.Visible = False
        RaiseEvent Started()
    End Sub

    Private Sub lblStart_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles lblStart.MouseEnter
        lblStart.ForeColor = Color.Gold
    End Sub

    Private Sub lblStart_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblStart.MouseLeave
        lblStart.ForeColor = Color.White
    End Sub
#End Region

#Region "続きから"
    Private Sub lblContinue_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblContinue.Click
        RaiseEvent Continued()
        Me.Visible = False
    End Sub

    Private Sub lblContinue_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles lblContinue.MouseEnter
        lblContinue.ForeColor = Color.Gold
    End Sub

    Private Sub lblContinue_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblContinue.MouseLeave
        lblContinue.ForeColor = Color.White
    End Sub

#End Region

#Region "栄誉の殿堂"
    ''' <summary>
    ''' Handling MouseClick rather than Click means only mouse clicks open the fame screen.
    ''' </summary>
    Private Sub lblFame_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lblFame.MouseClick
        RaiseEvent FameOpened()
        Me.Visible = False
    End Sub

    Private Sub lblFame_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles lblFame.MouseEnter
        lblFame.ForeColor = Color.Gold
    End Sub

    Private Sub lblFame_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblFame.MouseLeave
        lblFame.ForeColor = Color.White
    End Sub
#End Region

#Region "設定系のイベント"

    '音量部分
    Private Sub cBGM_ValueChanged(ByRef value As Integer) Handles cBGM.ValueChanged
        ' The Integer is converted implicitly for Text, so 75 shows as "75". The ByRef value is
        ' passed on by value to listeners.
        lblBgmValue.Text = value
        RaiseEvent BgmVolumeChanged(value)
    End Sub

    Private Sub cSE_ValueChanged(ByRef value As Integer) Handles cSE.ValueChanged
        lblSeValue.Text = value
        RaiseEvent SeVolumeChanged(value)
    End Sub

    Private Sub cPlay_Click() Handles cPlay.Click
        ' Each click plays the same named track through [Shared].Sounds.
        [Shared].Sounds.PlayTrack("お金")
    End Sub

#End Region

    ''' <summary>
    ''' These delegates give the event signatures. Only the two volume delegates carry data, the
    ''' slider's integer value.
    ''' </summary>
    Public Delegate Sub StartRequested()
    Public Delegate Sub ContinueRequested()
    Public Delegate Sub ExitRequested()
    Public Delegate Sub SeVolumeChanged2(ByVal value As Integer)
    Public Delegate Sub FameRequested()
    Public Delegate Sub BgmVolumeChanged2(ByVal value As Integer)

End Class
