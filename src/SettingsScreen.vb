''' <summary>
''' Builds a settings panel on a TextOverlay that keeps volume sliders and pairs of on/off buttons
''' in step with string values in [Shared].Config. The constructor lays out every control at fixed
''' offsets and wires the click handlers. LoadSettings must run afterwards to show the overlay and
''' pull the stored volumes and flags into the controls. Each click handler writes one config key
''' and then calls UpdateButtonData, which re-reads every key and moves the border to the chosen
''' button of each pair, so the border follows the stored value rather than the last click. Slider
''' changes go straight to config and to the sound system.
''' </summary>
Public Class SettingsScreen
	Inherits TextOverlay

	Private WithEvents cBGM As ImageSlider
	Private WithEvents cSE As ImageSlider
	Private WithEvents cPlay As HoverLabel
	Private cBGMValue As Label
	Private cSEValue As Label
	Private WithEvents cASOn As LabelBox
	Private WithEvents cASOff As LabelBox
	Private cMCLabel As Label
	Private WithEvents cMCOn As LabelBox
	Private WithEvents cMCOff As LabelBox
	Private cLMCLabel As Label
	Private WithEvents cLMOn As LabelBox
	Private WithEvents cLMOff As LabelBox

	''' <summary>
	''' The name and key arrays are parallel: row i's label belongs to key i, and its config key is
	''' "alert" &amp; key, so row 0 uses "alertmoney". The button arrays below are sized from the
	''' name array, so a shorter key array makes UpdateButtonData throw.
	''' </summary>
	Private alert表示名() As String = {"支払うお金がないとき", "命令書が残っているとき", "行動していないユニットがあるとき", "厩舎に入らない馬車馬がいるとき", "倉庫から商品があふれているとき", "生産していない改善があるとき", "食料が生産より消費が多くなったとき", "商業系建物が商品を指定していないとき"}
	Private alert表示キー() As String = {"money", "order", "unit", "horse", "storage", "improvement", "food", "store"}
	''' <summary>
	''' The upper bound is Count - 1, so there is one button per name (eight here). The elements
	''' stay Nothing until the constructor fills them.
	''' </summary>
	Private alert表示(alert表示名.Count - 1) As LabelBox
	Private alert表示消(alert表示名.Count - 1) As LabelBox
	''' <summary>
	''' These keys pair with their names the same way, but they are used as config keys as they
	''' stand, with no "alert" prefix.
	''' </summary>
	Private 新規表示名() As String = {"休息するとき", "帰還するとき", "食料がないとき"}
	Private 新規表示キー() As String = {"checkrest", "checkreturn", "checknofood"}
	Private 新規表示(新規表示名.Count - 1) As LabelBox
	Private 新規表示消(新規表示名.Count - 1) As LabelBox

	''' <summary>
	''' The graphics from CreateOverlayGraphics is disposed at End Using before Refresh repaints, so
	''' whatever that call draws is in place for the repaint.
	''' </summary>
	Private Sub UpdateData(Optional ByVal 表示間隔 As Integer = 0)

		Using CreateOverlayGraphics(True, 50)

		End Using

		MyBase.Refresh()

	End Sub

	''' <summary>設定値を読み込んで画面に反映します</summary>
	Public Sub LoadSettings()
		' ShowOverlay comes before UpdateData so that the overlay is shown when its graphics is
		' prepared and refreshed.
		ShowOverlay()
		UpdateData(0)

		cPlay.ApplyNormalColor()
		' Volumes are stored as text; CInt throws if the stored value is not numeric.
		cSE(False) = CInt([Shared].Config("se"))
		cBGM(False) = CInt([Shared].Config("bgm"))

		' This first redraw uses whatever borders the buttons already have; UpdateButtonData then
		' sets the borders from config and redraws again.
		For i = 0 To alert表示.Count - 1
			alert表示(i).Redraw()
			alert表示消(i).Redraw()
		Next i

		For i = 0 To 新規表示名.Count - 1
			新規表示(i).Redraw()
			新規表示消(i).Redraw()
		Next i

		UpdateButtonData()
	End Sub

	Private Sub UpdateButtonData()
		' CBool accepts the "True"/"False" text written by the handlers below through CStr, and
		' numeric text such as "0" as well.
		If CBool([Shared].Config("autosave")) Then
			cASOn.DrawBorder = True
			cASOff.DrawBorder = False
		Else
			cASOn.DrawBorder = False
			cASOff.DrawBorder = True
		End If
		cASOn.Redraw()
		cASOff.Redraw()

		If CBool([Shared].Config("movecursol")) Then
			cMCOn.DrawBorder = True
			cMCOff.DrawBorder = False
		Else
			cMCOn.DrawBorder = False
			cMCOff.DrawBorder = True
		End If
		cMCOn.Redraw()
		cMCOff.Redraw()

		If CBool([Shared].Config("listmovecursol")) Then
			cLMOn.DrawBorder = True
			cLMOff.DrawBorder = False
		Else
			cLMOn.DrawBorder = False
			cLMOff.DrawBorder = True
		End If
		cLMOn.Redraw()
		cLMOff.Redraw()

		For i = 0 To alert表示名.Count - 1
			' "0" marks the on button; any other stored value, including "1", marks off. After
			' alertオン on row 2, "alertunit" is "0", so alert表示(2) gets the border.
			If [Shared].Config("alert" & alert表示キー(i)) = "0" Then
				alert表示(i).DrawBorder = True
				alert表示消(i).DrawBorder = False
			Else
				alert表示(i).DrawBorder = False
				alert表示消(i).DrawBorder = True
			End If
			alert表示(i).Redraw()
			alert表示消(i).Redraw()
		Next i

		For i = 0 To 新規表示名.Count - 1
			' This uses the same "0" = on rule as the alerts, but reads the key with no prefix, so
			' row 0 reads "checkrest".
			If [Shared].Config(新規表示キー(i)) = "0" Then
				新規表示(i).DrawBorder = True
				新規表示消(i).DrawBorder = False
			Else
				新規表示(i).DrawBorder = False
				新規表示消(i).DrawBorder = True
			End If
			新規表示(i).Redraw()
			新規表示消(i).Redraw()
		Next i
	End Sub

	''' <summary>
	''' ゲーム設定画面の新しいインスタンスを作成します
	''' </summary>
	''' <param name="panel">行政官ウィンドウパネル</param>
	Public Sub New(ByVal panel As PictureBox)
		' The title and message are empty and OK is hidden; changes are saved to config at each
		' click, so there is nothing to confirm.
		MyBase.New(panel, "", "")
		OkButton.Visible = False


		Dim Color表示 = Color.White
		Dim Color表示キー As Color = Color.Gold

		'表示位置の初期化
		Dim iniY As Integer = 30
		' iniX and iniY shift the left column, so the BGM slider lands at (70, 80) and the SE
		' slider at (70, 130).
		Dim iniX As Integer = 20

		'現BGM
		cBGM = New ImageSlider()
		With cBGM
			.Location = New Point(50 + iniX, 50 + iniY)
			.Size = New Size(250, 20)
			.TrackColor = Color表示
			.Visible = True
		End With
		Controls.Add(cBGM)

		'現SE
		cSE = New ImageSlider()
		With cSE
			.Location = New Point(50 + iniX, 100 + iniY)
			.Size = New Size(250, 20)
			.TrackColor = Color表示
			.Visible = True
		End With
		Controls.Add(cSE)

		'SE再生ボタン
		cPlay = New HoverLabel
		With cPlay
			.Location = New Point(350 + iniX, 100 + iniY)
			.Size = New Size(25, 25)
			.Font = UiFonts.UiFont14
			.BackColor = Color.Transparent
			.NormalColor = Color表示
			.HoverColor = Color表示キー
			DirectCast(cPlay, Label).Text = "♪"
			.Visible = True
		End With
		Controls.Add(cPlay)


		cBGMValue = New Label()
		With cBGMValue
			.Location = New Point(300 + iniX, 50 + iniY)
			.Size = New Size(50, 25) ' 25: Mono draws no 14 pt line in 20 px (see TextOverlay's BackButton)
			.Font = UiFonts.UiFont14
			.TextAlign = System.Drawing.ContentAlignment.TopCenter
			.BackColor = Color.Transparent
			.ForeColor = Color表示
			.Text = "0"
			.Visible = True
		End With
		Controls.Add(cBGMValue)

		cSEValue = New Label()
		With cSEValue
			.Location = New Point(300 + iniX, 100 + iniY)
			.Size = New Size(50, 25) ' 25: Mono draws no 14 pt line in 20 px (see TextOverlay's BackButton)
			.Font = UiFonts.UiFont14
			.TextAlign = System.Drawing.ContentAlignment.TopCenter
			.BackColor = Color.Transparent
			.ForeColor = Color表示
			.Text = "0"
			.Visible = True
		End With
		Controls.Add(cSEValue)


		cASOn = New LabelBox()
		With cASOn
			.Location = New Point(320 + iniX, 150 + iniY)
			.Size = New Size(100, 25)
			.LabelText = "オン"
		End With
		Controls.Add(cASOn)

		cASOff = New LabelBox()
		With cASOff
			.Location = New Point(450 + iniX, 150 + iniY)
			.Size = New Size(100, 25)
			.LabelText = "オフ"
		End With
		Controls.Add(cASOff)

		cMCOn = New LabelBox()
		With cMCOn
			.Location = New Point(320 + iniX, 180 + iniY)
			.Size = New Size(100, 25)
			.LabelText = "オン"
		End With
		Controls.Add(cMCOn)

		cMCOff = New LabelBox()
		With cMCOff
			.Location = New Point(450 + iniX, 180 + iniY)
			.Size = New Size(100, 25)
			.LabelText = "オフ"
		End With
		Controls.Add(cMCOff)

		cLMOn = New LabelBox()
		With cLMOn
			.Location = New Point(320 + iniX, 210 + iniY)
			.Size = New Size(100, 25)
			.LabelText = "オン"
		End With
		Controls.Add(cLMOn)

		cLMOff = New LabelBox()
		With cLMOff
			.Location = New Point(450 + iniX, 210 + iniY)
			.Size = New Size(100, 25)
			.LabelText = "オフ"
		End With
		Controls.Add(cLMOff)


		' Captions go into _messages tagged "fix" rather than being added as controls, and they
		' share the row coordinates of the controls beside them.
		Call GraphicsHelpers.AddTextBlock(_messages, "設定", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
		Call GraphicsHelpers.AddTextBlock(_messages, "BGM", -10000, "", "", 0 + iniX, 50 + iniY, 50, 25, StringAlignment.Center, UiFonts.UiFont14, "fix")
		Call GraphicsHelpers.AddTextBlock(_messages, "SE", -10000, "", "", 0 + iniX, 100 + iniY, 50, 25, StringAlignment.Center, UiFonts.UiFont14, "fix")
		Call GraphicsHelpers.AddTextBlock(_messages, "オートセーブ", -10000, "", "", 0 + iniX, 150 + iniY, 120, 25, StringAlignment.Near, UiFonts.UiFont14, "fix")

		Call GraphicsHelpers.AddTextBlock(_messages, "確認メッセージのとき、カーソルを移動", -10000, "", "", 0 + iniX, 180 + iniY, 400, 25, StringAlignment.Near, UiFonts.UiFont14, "fix")
		Call GraphicsHelpers.AddTextBlock(_messages, "リストチェック時、カーソルを移動(一部のみ)", -10000, "", "", 0 + iniX, 210 + iniY, 400, 25, StringAlignment.Near, UiFonts.UiFont14, "fix")

		' The alert header sits at y 330, and rows start at 360 with a step of 30, so the last of
		' eight rows is at y 570.
		Dim 位Y = iniY + 300
		Call GraphicsHelpers.AddTextBlock(_messages, "ターン終了時に警告する", -10000, "", "", iniX, 位Y, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
		位Y += 30
		Dim 詳細ボタン幅Y As Integer = 30

		For i = 0 To alert表示名.Count - 1
			Call GraphicsHelpers.AddTextBlock(_messages, "・" & alert表示名(i), -10000, "", "", iniX, 位Y + (i * 詳細ボタン幅Y), 300, 20, StringAlignment.Near, UiFonts.UiFont14, "fix")

			alert表示(i) = New LabelBox()
			With alert表示(i)
				.Location = New Point(320 + iniX, 位Y + (i * 詳細ボタン幅Y))
				.Size = New Size(100, 25)
				.LabelText = "オン"
				' The row index kept in Tag lets one shared handler serve every row; the handlers
				' cast the sender to PictureBox to read it back.
				.Tag = i
				AddHandler alert表示(i).MouseClick, AddressOf alertオン
			End With
			Controls.Add(alert表示(i))

			alert表示消(i) = New LabelBox()
			With alert表示消(i)
				.Location = New Point(450 + iniX, 位Y + (i * 詳細ボタン幅Y))
				.Size = New Size(100, 25)
				.LabelText = "オフ"
				.Tag = i
				AddHandler alert表示消(i).MouseClick, AddressOf alertオフ
			End With
			Controls.Add(alert表示消(i))
		Next i


		' The unit-check column starts at x 600 with rows from y 110, and its buttons sit at x 870
		' and 1000.
		Dim XX As Integer = 600
		Dim XY As Integer = 80 + iniY

		Call GraphicsHelpers.AddTextBlock(_messages, "ユニットの行動時、確認する", -10000, "", "", XX, 50 + iniY, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

		For i = 0 To 新規表示名.Count - 1
			Call GraphicsHelpers.AddTextBlock(_messages, "・" & 新規表示名(i), -10000, "", "", XX, XY + (i * 詳細ボタン幅Y), 300, 20, StringAlignment.Near, UiFonts.UiFont14, "fix")

			新規表示(i) = New LabelBox()
			With 新規表示(i)
				.Location = New Point(270 + XX, XY + (i * 詳細ボタン幅Y))
				.Size = New Size(100, 25)
				.LabelText = "オン"
				.Tag = i
				AddHandler 新規表示(i).MouseClick, AddressOf 新規表示オン
			End With
			Controls.Add(新規表示(i))

			新規表示消(i) = New LabelBox()
			With 新規表示消(i)
				.Location = New Point(400 + XX, XY + (i * 詳細ボタン幅Y))
				.Size = New Size(100, 25)
				.LabelText = "オフ"
				.Tag = i
				AddHandler 新規表示消(i).MouseClick, AddressOf 新規表示オフ
			End With
			Controls.Add(新規表示消(i))
		Next i

	End Sub


	''' <summary>
	''' Tag gives the row, so clicking the on button of row 1 writes "0" to "checkreturn" and then
	''' re-syncs every border.
	''' </summary>
	Private Sub 新規表示オン(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
		Dim Index = CInt(CType(sender, PictureBox).Tag)
		[Shared].Config(新規表示キー(Index)) = "0"
		UpdateButtonData()
	End Sub

	Private Sub 新規表示オフ(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
		Dim Index = CInt(CType(sender, PictureBox).Tag)
		[Shared].Config(新規表示キー(Index)) = "1"
		UpdateButtonData()
	End Sub

	Private Sub alertオン(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
		Dim Index = CInt(CType(sender, PictureBox).Tag)
		[Shared].Config("alert" & alert表示キー(Index)) = "0"
		UpdateButtonData()
	End Sub

	Private Sub alertオフ(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
		Dim Index = CInt(CType(sender, PictureBox).Tag)
		[Shared].Config("alert" & alert表示キー(Index)) = "1"
		UpdateButtonData()
	End Sub

	''' <summary>
	''' Each slider change updates the number label, stores the value as text for the next
	''' LoadSettings, and applies it to the live BGM volume.
	''' </summary>
	Private Sub BGMControl(ByRef 値 As Integer) Handles cBGM.ValueChanged
		cBGMValue.Text = CStr(値)
		[Shared].Config("bgm") = CStr(値)
		[Shared].Sounds.BgmVolume = 値
	End Sub

	''' <summary>
	''' This follows the same path as BGM, but for the effects volume under key "se".
	''' </summary>
	Private Sub SEControl(ByRef 値 As Integer) Handles cSE.ValueChanged
		cSEValue.Text = CStr(値)
		[Shared].Config("se") = CStr(値)
		[Shared].Sounds.SeVolume = 値
	End Sub

	''' <summary>
	''' It plays a fixed track so the new SE volume can be heard at once.
	''' </summary>
	Private Sub 効果音再生() Handles cPlay.Click
		[Shared].Sounds.PlayTrack("お金")
	End Sub

	''' <summary>
	''' The flag is stored as the text of False, which CBool in UpdateButtonData reads back; the
	''' cursor toggles below use the same scheme for their own keys.
	''' </summary>
	Private Sub 自動セーブオフ(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cASOff.MouseClick
		[Shared].Config("autosave") = CStr(False)
		UpdateButtonData()
	End Sub

	Private Sub 自動セーブオン(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cASOn.MouseClick
		[Shared].Config("autosave") = CStr(True)
		UpdateButtonData()
	End Sub

	Private Sub カーソル時カーソル移動オフ(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cMCOff.MouseClick
		[Shared].Config("movecursol") = CStr(False)
		UpdateButtonData()
	End Sub

	Private Sub カーソル時カーソル移動オン(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cMCOn.MouseClick
		[Shared].Config("movecursol") = CStr(True)
		UpdateButtonData()
	End Sub

	Private Sub Listカーソル時カーソル移動オン(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cLMOn.MouseClick
		[Shared].Config("listmovecursol") = CStr(True)
		UpdateButtonData()
	End Sub

	Private Sub Listカーソル時カーソル移動オフ(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cLMOff.MouseClick
		[Shared].Config("listmovecursol") = CStr(False)
		UpdateButtonData()
	End Sub


End Class
