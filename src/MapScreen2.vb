Imports System.Runtime.InteropServices

''' <summary>
''' 野外探索画面
''' </summary>
''' <remarks></remarks>
Public Class MapScreen2

	''' <summary>
	''' Hidden overlay created in the constructor at the host's size. Every frame, the result
	''' panel and the close button are drawn onto it.
	''' </summary>
	Private WithEvents Disp As System.Windows.Forms.PictureBox

	Private Const TIME_ATTACK As Integer = 4

	Private Const TIME_RESEARCH_1 As Integer = 2

	Private Const TIME_RESEARCH_3 As Integer = 16

	Private Const TIME_RESEARCH_2 As Integer = 8

	Public Event ActionRequested As ActionHandler

	Public Event OpeningRequested As OpeningHandler

	Public Event Closed As ClosedHandler

	Private eMode As EncounterMode

	Private lTargetID As Integer

	Private cSetting As SettingsRecord

	Private gcPB As Collection

	Private cAMT As Collection

	''' <summary>マップ名</summary>
	''' <remarks></remarks>
	Private lArea As String = ""

	''' <summary>
	''' Built from the same name string that the value-pair parsers below pass to their
	''' counters.
	''' </summary>
	Private cValue As BoundedCounter

	''' <summary>表示ログ行数最大値</summary>
	Private lMaxLog As Integer = 10

	''' <summary>表示ログコレクション</summary>
	''' <remarks></remarks>
	Private cLog As New Collection

	Private iSnap() As Integer = New Integer() {70, 50, 30}

	''' <summary>戦闘オブジェクト</summary>
	''' <remarks></remarks>
	Private WithEvents cBattle As BattleEngine

	Private bMenuOpen As Boolean = False

	''' <summary>行動メニューオブジェクト</summary>
	''' <remarks></remarks>
	Private WithEvents cmdMenu As CaptionedPictureBox

	''' <summary>表示エリアサイズ</summary>
	''' <remarks></remarks>
	Private szMap As Size = New Size(800, 450)

	Private bVisualEffect As Boolean = True

	<DllImport("USER32.DLL", EntryPoint:="mouse_event")>
	Private Shared Sub mouse_event(ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cButtons As Integer, ByVal dwExtraInfo As Integer)
	End Sub

	''' <summary>
	''' Dungeon encounters take the level from the dungeon record, and every other mode takes it
	''' from the event entry for lTargetID. fireTrap uses it only in dungeons.
	''' </summary>
	Private Function GetLevel() As Integer
		Dim ret As Integer = 0

		If eMode = EncounterMode.Dungeon Then
			ret = [Shared].Military.GetGroupCapacity(lTargetID)
		Else
			ret = [Shared].Events.FindUnit(lTargetID).Health
		End If

		Return ret
	End Function

	''' <summary>
	''' Inserts at index 1, so the Collection holds the newest message first. drawScreen relies
	''' on this to fade older lines.
	''' </summary>
	Private Sub addLog(ByVal s As String)
		cLog.Add(s, , 1)
	End Sub

	''' <summary>
	''' Each member's block starts at x = 112 + 200 * i, so members 0, 1 and 2 start at 112, 312
	''' and 512.
	''' </summary>
	Private Sub drawPartyStatus(ByRef g As Graphics)

		Call MiscTools.DrawTextWithOutline(g, "残り時間　" & cSetting.Channel12, UiFonts.UiFont16Bold, 1, 20, 20, 500, 20, Color.White, Color.Black, StringAlignment.Near, StringAlignment.Center)

		Dim i As Integer = 0

		For Each member As ExtendedRecord In gcPB
			Dim px As Integer = 60 + 200 * i + 52
			Dim py As Integer = 50
			Dim hpColor As Color = Color.White

			With member
				' HP is red at or below 25% and orange at or below 50%. For example, 30 / 120
				' is 25% and shows red, while 45 / 120 is 37.5% and shows orange.
				Dim rate As Double = .Offset / .Balance * 100

				If rate <= 25 Then
					hpColor = Color.Red
				ElseIf rate <= 50 Then
					hpColor = Color.Orange
				End If

				Call MiscTools.DrawTextWithOutline(g, "HP", UiFonts.UiFont12, 1, px, py, 50, 16, Color.White, Color.Black, StringAlignment.Near, StringAlignment.Center)
				Call MiscTools.DrawTextWithOutline(g, CStr(.Offset), UiFonts.UiFont12, 1, px + 30, py, 50, 16, hpColor, Color.Black, StringAlignment.Far, StringAlignment.Center)
				Call MiscTools.DrawTextWithOutline(g, "/ " & .Balance, UiFonts.UiFont12, 1, px + 80, py, 100, 16, Color.White, Color.Black, StringAlignment.Near, StringAlignment.Center)
			End With

			i += 1
		Next
	End Sub

	Private Sub drawScreen(ByRef g As Graphics)
		g.DrawImage([Shared].Images.Get(lArea), 0, 0, New Rectangle(0, 0, 1280, 720), GraphicsUnit.Pixel)

		Call drawPartyStatus(g)

		Dim lineHeight As Integer = 22

		If cLog.Count > 0 Then
			Dim sf As New StringFormat
			sf.Alignment = StringAlignment.Near
			sf.LineAlignment = StringAlignment.Center
			sf.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip

			' Only the 10 newest lines are shown.
			Dim n As Integer = 10
			If n > cLog.Count Then
				n = cLog.Count
			End If

			For i As Integer = 1 To n
				Dim s As String = CStr(cLog(i))
				Dim br As New SolidBrush(Color.FromArgb(255 - (i - 1) * lineHeight, Color.White))
				Dim rc As New Rectangle(20, 112 + i * lineHeight, 400, lineHeight)
				Dim sz As Size = TextRenderer.MeasureText(s, UiFonts.UiFont16, New Size(1000, 1000), TextFormatFlags.NoPadding)

				Call MiscTools.DrawTintedRectangle(g, rc.Location, sz, Color.Black, 55 - i * 5)

				g.DrawString(s, UiFonts.UiFont16, br, rc, sf)

				br.Dispose()
			Next

			sf.Dispose()
		End If
	End Sub

	''' <summary>
	''' seed picks the trap kind from the level table and also serves as the avoid roll. The
	''' trap is avoided when seed is below the kind's avoid value. The return value is None when
	''' the trap was avoided, and otherwise the kind that fired.
	''' </summary>
	Private Function fireTrap(ByRef g As Graphics, ByVal seed As Integer) As LabelTables.TrapKind
		Dim ret As LabelTables.TrapKind = LabelTables.TrapKind.None
		Dim kinds() As Integer

		If eMode = EncounterMode.Dungeon Then
			Select Case GetLevel()
				Case 1
					kinds = New Integer() {12, 4, 5, 14}
				Case 2
					kinds = New Integer() {12, 4, 13, 6, 1, 5}
				Case 3
					kinds = New Integer() {12, 4, 13, 11, 6, 7, 14, 1}
				Case 4
					kinds = New Integer() {4, 11, 13, 8, 7, 9, 1, 6, 14}
				Case 5
					' Kind 1 appears twice here, so it takes two of the twelve slots.
					kinds = New Integer() {4, 1, 11, 13, 2, 8, 3, 9, 14, 6, 7, 1}
				Case Else
					kinds = New Integer() {12, 3, 11, 8, 13, 4, 10, 9, 1, 2, 6, 7, 14}
			End Select
		Else
			kinds = New Integer() {11}
		End If

		ret = CType(kinds(MiscTools.NextSeededRandom(0, kinds.Count() - 1, seed)), LabelTables.TrapKind)

		Dim avoid As Integer = 0 + [Shared].Military.CalcEquipmentBonus(cSetting.Channel0, LabelTables.Trait.TrapEvade) * 10

		Select Case ret
			Case LabelTables.TrapKind.Rockfall
				avoid = 10
			Case LabelTables.TrapKind.Confusion
				avoid = 25
			Case LabelTables.TrapKind.BearTrap
				avoid = 20
			Case LabelTables.TrapKind.WoodArrow
				avoid = 15
			Case LabelTables.TrapKind.PoisonArrow
				avoid = 20
			Case LabelTables.TrapKind.RollingStone
				avoid = 15
			Case LabelTables.TrapKind.Curse
				avoid = 10
			Case Else
				avoid = 5
		End Select

		' kind keeps the drawn trap even after an avoid, so the animation and the log can
		' still name it.
		Dim kind As LabelTables.TrapKind = ret
		Dim iFrame As Integer = 0

		If avoid > 0 AndAlso avoid > seed Then
			ret = LabelTables.TrapKind.None

			Call [Shared].Military.AddParameter(LabelTables.StatKey.TrapEvaded, 1)

			' An avoided rolling stone starts its animation at frame 1 instead of 0.
			If kind = LabelTables.TrapKind.RollingStone Then
				iFrame = 1
			End If
		End If

		' The victim is picked even when the trap is avoided, because the avoid animation is
		' drawn at that member's slot.
		Dim victim As ExtendedRecord = CType(gcPB(MiscTools.NextRandom(1, gcPB.Count)), ExtendedRecord)

		Call [Shared].Events.GetUnits()

		If bVisualEffect Then
			Call drawScreen(g)
			Call ScreenPainter.DrawSoldierSlots(g, gcPB, cSetting, 6, 0, ScreenPainter.DrawKind.Guard, victim.Checksum, kind, iFrame, Nothing)
			Disp.Refresh()
			Threading.Thread.Sleep(310)
			' Sleep blocks the UI thread. DoEvents lets the repaint and pending input run
			' between frames.
			Application.DoEvents()
		End If

		Dim frames As Integer = 0
		Dim wait As Integer = 50

		If ret > 0 Then
			Call addLog([Shared].Catalog.GetTrapKindLabel(ret) & "の罠を踏んでしまった")

			' AlarmSwitch and Summon leave frames at 0, so they only play a sound and log. They get
			' no animation or damage here; the caller sees them through the return value. Bear
			' trap shows one frame held for 300 ms.
			Select Case kind
				Case LabelTables.TrapKind.BigLandmine
					frames = 7
					Call [Shared].Sounds.PlayTrack("罠地雷")
				Case LabelTables.TrapKind.BigRockfall
					frames = 6
				Case LabelTables.TrapKind.WoodArrow, LabelTables.TrapKind.IronArrow, LabelTables.TrapKind.PoisonArrow
					Call [Shared].Sounds.PlayTrack("弓攻撃")
					frames = 5
				Case LabelTables.TrapKind.Landmine
					frames = 8
					Call [Shared].Sounds.PlayTrack("罠地雷")
				Case LabelTables.TrapKind.AlarmSwitch
					Call [Shared].Sounds.PlayTrack("罠警報")
				Case LabelTables.TrapKind.Confusion
					frames = 15
					Call [Shared].Sounds.PlayTrack("罠混乱")
				Case LabelTables.TrapKind.SleepGas
					frames = 10
					Call [Shared].Sounds.PlayTrack("罠眠りガス")
				Case LabelTables.TrapKind.Curse
					frames = 10
					Call [Shared].Sounds.PlayTrack("罠呪い")
				Case LabelTables.TrapKind.Rockfall
					frames = 6
					Call [Shared].Sounds.PlayTrack("罠落石")
				Case LabelTables.TrapKind.Summon
					Call [Shared].Sounds.PlayTrack("罠召還")
				Case LabelTables.TrapKind.BearTrap
					frames = 1
					wait = 300
					Call [Shared].Sounds.PlayTrack("罠トラバサミ")
			End Select

			If frames > 0 Then
				Dim damaged As Boolean
				Dim damage As Integer

				For i As Integer = 1 To frames
					Call drawScreen(g)
					Call ScreenPainter.DrawSoldierSlots(g, gcPB, cSetting, 6, 0, ScreenPainter.DrawKind.Guard, victim.Checksum, kind, i, Nothing)
					Disp.Refresh()
					Threading.Thread.Sleep(wait)
					Application.DoEvents()
				Next

				damaged = False
				damage = 0

				Select Case kind
					Case LabelTables.TrapKind.WoodArrow, LabelTables.TrapKind.IronArrow, LabelTables.TrapKind.PoisonArrow
						If kind = LabelTables.TrapKind.WoodArrow Then
							damage = 10
						ElseIf kind = LabelTables.TrapKind.IronArrow Then
							damage = 25
						Else
							' Volley hits for a fifth of max HP, for example 120 \ 5 = 24.
							damage = Fix(victim.Balance \ 5)
						End If

						victim.DecrementOffset(damage)
						victim.Title = CStr(damage)
						damaged = True

					Case LabelTables.TrapKind.BigLandmine
						For Each member As ExtendedRecord In gcPB
							' Members whose Gain equals the victim's take the victim's share.
							' BigLandmine example: max HP 120 gives 120 \ 4 * 3 = 90, and another
							' member at HP 85 takes 85 \ 10 * 6 = 48.
							If member.Gain = victim.Gain Then
								damage = Fix(member.Balance \ 4) * 3
							Else
								damage = Fix(member.Offset \ 10) * 6
							End If

							member.DecrementOffset(damage)
							member.Title = CStr(damage)
						Next
						damaged = True

					Case LabelTables.TrapKind.Landmine
						For Each member As ExtendedRecord In gcPB
							If member.Gain = victim.Gain Then
								' Landmine example: max HP 120 gives 120 \ 5 * 2 = 48, and another
								' member at HP 85 takes 85 \ 10 * 3 = 24.
								damage = Fix(member.Balance \ 5) * 2
							Else
								damage = Fix(member.Offset \ 10) * 3
							End If

							member.DecrementOffset(damage)
							member.Title = CStr(damage)
						Next
						damaged = True

					Case LabelTables.TrapKind.Rockfall
						damage = 40
						victim.DecrementOffset(40)
						victim.Title = CStr(damage)
						damaged = True

					Case LabelTables.TrapKind.BigRockfall
						For Each member As ExtendedRecord In gcPB
							If member.Gain = victim.Gain Then
								damage = 60
							Else
								damage = 35
							End If

							member.DecrementOffset(damage)
							member.Title = CStr(damage)
						Next
						damaged = True
				End Select

				If damaged AndAlso bVisualEffect Then
					Call drawScreen(g)
					' The final frame is index 10, drawn while each Title still holds its
					' damage text.
					Call ScreenPainter.DrawSoldierSlots(g, gcPB, cSetting, 6, 0, ScreenPainter.DrawKind.Guard, victim.Checksum, kind, 10, Nothing)
					Disp.Refresh()
					Threading.Thread.Sleep(100)
					Application.DoEvents()
				End If
			End If
		Else
			Select Case kind
				Case LabelTables.TrapKind.WoodArrow, LabelTables.TrapKind.IronArrow, LabelTables.TrapKind.PoisonArrow
					' Avoided arrows still fly across: 9 frames at 10 ms each.
					frames = 9

					If bVisualEffect Then
						For i As Integer = 1 To frames
							Call drawScreen(g)
							Call ScreenPainter.DrawSoldierSlots(g, gcPB, cSetting, 6, 0, ScreenPainter.DrawKind.Guard, victim.Checksum, kind, i, Nothing)
							Disp.Refresh()
							Threading.Thread.Sleep(10)
							Application.DoEvents()
						Next
					End If
			End Select

			Call addLog([Shared].Catalog.GetTrapKindLabel(kind) & "の罠を回避した")
		End If

		' Damage text is cleared on every member so it does not carry into later draws.
		For Each member As ExtendedRecord In gcPB
			member.Title = ""
		Next

		Return ret
	End Function

	Private Sub onStep(ByVal value As Integer)

	End Sub

	Private Function isFound() As Boolean
		Dim ret As Boolean = False
		' Each TileExploreUp trait level adds 5 points to the find chance. Areas not listed never
		' find anything.
		Dim bonus As Integer = [Shared].Military.CalcEquipmentBonus(cSetting.Channel0, LabelTables.Trait.TileExploreUp) * 5

		Select Case lArea
			Case "海", "森"
				If MiscTools.NextRandom(1, 100) <= 85 + bonus Then
					ret = True
				End If

			Case "丘陵", "平地"
				If MiscTools.NextRandom(1, 100) <= 70 + bonus Then
					ret = True
				End If

			Case "湿地", "谷"
				If MiscTools.NextRandom(1, 100) <= 40 + bonus Then
					ret = True
				End If
		End Select

		Return ret
	End Function

	Private Function isAmbushed() As Boolean
		Dim ret As Boolean = False
		' TileExploreUp lowers the ambush chance by 5 per level. For example, level 2 in the
		' default case gives 50 - 10 = 40%.
		Dim bonus As Integer = [Shared].Military.CalcEquipmentBonus(cSetting.Channel0, LabelTables.Trait.TileExploreUp) * 5

		Select Case lArea
			Case "湿地", "海"
				If MiscTools.NextRandom(1, 100) <= 90 - bonus Then
					ret = True
				End If

			Case "迷宮", "谷"
				If MiscTools.NextRandom(1, 100) <= 70 - bonus Then
					ret = True
				End If

			Case Else
				If MiscTools.NextRandom(1, 100) <= 50 - bonus Then
					ret = True
				End If
		End Select

		Return ret
	End Function

	Private Function isTrapped() As Boolean
		Dim ret As Boolean = False

		' The 迷宮 area always traps, because a roll of 1 to 100 is always at or below 100.
		Select Case lArea
			Case "迷宮"
				If MiscTools.NextRandom(1, 100) <= 100 Then
					ret = True
				End If

			Case "丘陵", "谷"
				If MiscTools.NextRandom(1, 100) <= 85 Then
					ret = True
				End If

			Case "湿地"
				If MiscTools.NextRandom(1, 100) <= 70 Then
					ret = True
				End If

			Case Else
				If MiscTools.NextRandom(1, 100) <= 50 Then
					ret = True
				End If
		End Select

		Return ret
	End Function

	''' <summary>
	''' Returns False for an empty party.
	''' </summary>
	Private Function isAnyAlive() As Boolean
		Dim ret As Boolean = False

		For Each member As ExtendedRecord In gcPB
			If member.Offset > 0 Then
				ret = True
				Exit For
			End If
		Next

		Return ret
	End Function

	''' <summary>
	''' index is the 1-based Collection position of the member whose slot is highlighted.
	''' </summary>
	Private Sub drawFrame(ByVal g As Graphics, ByVal kind As ScreenPainter.DrawKind, ByVal index As Integer, ByVal wait As Integer, Optional ByVal offsetX As Integer = 0, Optional ByVal offsetY As Integer = 0, Optional ByVal option1 As Integer = 0, Optional ByVal option2 As Integer = 0)
		If bVisualEffect Then
			Dim member As ExtendedRecord = CType(gcPB(index), ExtendedRecord)

			Call drawScreen(g)
			Call ScreenPainter.DrawSoldierSlots(g, gcPB, cSetting, offsetX, offsetY, kind, member.Checksum, LabelTables.TrapKind.None, 0, Nothing)
			Disp.Refresh()
			Threading.Thread.Sleep(wait)
			Application.DoEvents()
		End If
	End Sub

	Private Sub showResult(ByVal leftList As Collection, ByVal rightList As Collection)
		' Centers the panel. On a 1280x720 display that puts it at (240, 135), with the left
		' column at x + 20 and the right column at x + 400, 20 px per row.
		Dim pt As New Point((Disp.Width - szMap.Width) \ 2, (Disp.Height - szMap.Height) \ 2)

		RaiseEvent OpeningRequested()

		Dim row As Integer

		Using gr As Graphics = Graphics.FromImage(Disp.Image)
			Call MiscTools.DrawTintedRectangle(gr, pt, szMap, Color.Black, 50)

			row = 0
			If leftList.Count > 0 Then
				For Each tb As GraphicsHelpers.TextBlock In leftList
					Call GraphicsHelpers.DrawMarkupText(gr, tb.BuildMarkup(), UiFonts.UiFont12, tb.GetOffsetBoundsSized(pt.X + 20, pt.Y + row * 20 + 20, 400, 20), tb.GetBackColor(), StringAlignment.Near, True)
					row += 1
				Next
			End If

			row = 0
			If rightList.Count > 0 Then
				For Each tb As GraphicsHelpers.TextBlock In rightList
					Call GraphicsHelpers.DrawMarkupText(gr, tb.BuildMarkup(), UiFonts.UiFont12, tb.GetOffsetBounds(pt.X + 400, pt.Y + 20 + row * 20), tb.GetBackColor(), StringAlignment.Near, True)
					row += 1
				Next
			End If

			Call MiscTools.DrawBorder(gr, pt, szMap, 1, Color.Gold)
		End Using

		Disp.Refresh()

		cmdMenu.Visible = True
		bMenuOpen = True

		With Disp
			' Disp is disabled while queued messages are pumped, so input arriving in that
			' window is not handled by it.
			.Enabled = False
			.BringToFront()
			.Focus()
			Application.DoEvents()
			Threading.Thread.Sleep(100)
			.Enabled = True
		End With

		cmdMenu.RedrawCaption()
		cmdMenu.Focus()

		If CBool([Shared].Config("movecursol")) Then
			Dim loc As Point = cmdMenu.ClientRectangle.Location
			Dim sp As Point = cmdMenu.PointToScreen(loc)
			sp.X += cmdMenu.Width \ 2
			sp.Y += cmdMenu.Height \ 2
			Cursor.Position = sp
		End If

		' Modal wait that returns only after cmdMenu_Click clears bMenuOpen. Closed is raised
		' after the button is hidden.
		Do
			Threading.Thread.Sleep(100)
			Application.DoEvents()
		Loop While bMenuOpen

		Application.DoEvents()

		cmdMenu.Visible = False

		RaiseEvent Closed()
	End Sub

	Public Sub New(ByVal _pbx As System.Windows.Forms.PictureBox)

		Dim bmp As Bitmap = MiscTools.CreateBitmap(_pbx.Width, _pbx.Height)

		Disp = New System.Windows.Forms.PictureBox

		With Disp
			.Location = New Point(0, 0)
			.Size = New Size(bmp.Width, bmp.Height)
			.Image = bmp
			.Visible = False
		End With

		_pbx.Controls.Add(Disp)

		cValue = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")

		cAMT = New Collection

		cBattle = New BattleEngine

		cmdMenu = New CaptionedPictureBox(Disp)

		With cmdMenu
			' Computed for a 1280x720 display, this puts the button at (890, 555), inside the
			' panel's lower-right corner.
			.Location = New Point((1280 - szMap.Width) \ 2 + szMap.Width - 150, (720 - szMap.Height) \ 2 + szMap.Height - 30)
			.ImageSize = New Size(120, 24)
			.NormalTextColor = Color.White
			.BorderColor = Color.White
			.TextFont = UiFonts.UiFont16Bold
			.Caption = "閉じる"
			.Enabled = True
			.Visible = False
			AddHandler .MouseClick, AddressOf cmdMenu_MouseClick
		End With

	End Sub

	Private Sub cmdMenu_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

	End Sub

	Private Sub cmdMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMenu.Click
		' Ends the wait loop in showResult.
		bMenuOpen = False
	End Sub

	''' <summary>
	''' Redraws only the party status over whatever the engine has drawn, then holds for wait ms
	''' while messages are pumped.
	''' </summary>
	Private Sub cBattle_RenderRequested(ByVal wait As Integer, ByRef g As Graphics) Handles cBattle.RenderRequested
		Call drawPartyStatus(g)
		Disp.Refresh()
		Threading.Thread.Sleep(wait)
		Application.DoEvents()
	End Sub

	Private Sub cBattle_MessageLogged(ByVal message As String) Handles cBattle.MessageLogged
		Call addLog(message)
	End Sub

	Public Delegate Sub ActionHandler()

	Public Delegate Sub OpeningHandler()

	Public Delegate Sub ClosedHandler()

	Public Enum EncounterMode As Integer
		Field = 1
		Dungeon = 2
	End Enum

End Class
