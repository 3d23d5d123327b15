' Runs a timed exploration of a field area or dungeon and shows it in a child PictureBox, ending
' with a result panel. The constructor must run first: it builds that PictureBox, its bitmap, the
' close button and the battle engine. RunExploration stores the mode, target, settings, party and
' area in fields that the private helpers read. It then loops one step at a time, rolling an
' encounter, a trap or a find, and spends remaining time through onStep. When the loop ends, it
' blocks in showResult until the close button is clicked. The battle engine draws through
' RenderRequested and logs through MessageLogged, and both feed this screen's log and party
' status.
Imports System.Runtime.InteropServices

''' <summary>
''' 野外探索画面
''' </summary>
''' <remarks></remarks>
Public Class MapScreen2

	''' <summary>
	''' Child control created in New with the host's size. Its Image bitmap is the surface for every
	''' Graphics in this class, and it is hidden except while a run and its result panel are on
	''' screen.
	''' </summary>
	Private WithEvents Disp As System.Windows.Forms.PictureBox

	Private Const TIME_ATTACK As Integer = 4

	Private Const TIME_RESEARCH_1 As Integer = 2

	Private Const TIME_RESEARCH_3 As Integer = 16

	Private Const TIME_RESEARCH_2 As Integer = 8

	''' <summary>
	''' Raised once at the end of RunExploration, after the result panel has closed and Disp has
	''' been hidden.
	''' </summary>
	Public Event ActionRequested As ActionHandler

	Public Event OpeningRequested As OpeningHandler

	Public Event Closed As ClosedHandler

	''' <summary>
	''' Set at the start of each run. GetLevel, fireTrap and the step loop branch on it, and it
	''' decides whether lTargetID is read as a dungeon or as an area.
	''' </summary>
	Private eMode As EncounterMode

	Private lTargetID As Integer

	''' <summary>
	''' Party settings for the current run. Channel12 is the remaining time that onStep decrements
	''' and the loop tests, and Channel0 is the unit number passed to every trait-bonus lookup.
	''' </summary>
	Private cSetting As SettingsRecord

	''' <summary>
	''' The caller's member collection, indexed from 1 by fireTrap and drawFrame. Offset is read as
	''' current HP and Balance as maximum HP.
	''' </summary>
	Private gcPB As Collection

	''' <summary>
	''' Findings for the result panel's left column. addFinding caps it at 20, and RunExploration
	''' clears it at the start of each run.
	''' </summary>
	Private cAMT As Collection

	''' <summary>マップ名</summary>
	''' <remarks></remarks>
	Private lArea As String = ""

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

	''' <summary>
	''' Set True by showResult and cleared by cmdMenu_Click. showResult's polling loop runs until it
	''' turns False.
	''' </summary>
	Private bMenuOpen As Boolean = False

	''' <summary>行動メニューオブジェクト</summary>
	''' <remarks></remarks>
	Private WithEvents cmdMenu As CaptionedPictureBox

	''' <summary>表示エリアサイズ</summary>
	''' <remarks></remarks>
	Private szMap As Size = New Size(800, 450)

	''' <summary>
	''' Checked by drawFrame and by parts of fireTrap, which skip drawing and sleeping when it is
	''' False.
	''' </summary>
	Private bVisualEffect As Boolean = True

	<DllImport("USER32.DLL", EntryPoint:="mouse_event")>
	Private Shared Sub mouse_event(ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cButtons As Integer, ByVal dwExtraInfo As Integer)
	End Sub

	''' <summary>
	''' Level used to pick the trap table and to cap monster count. In Dungeon mode it is the group
	''' capacity of lTargetID, and otherwise the Health of the unit found by lTargetID.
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
	''' Inserting before item 1 keeps the newest line first, so drawScreen's first ten items are the
	''' ten most recent. The collection itself is only emptied at the start of a run.
	''' </summary>
	Private Sub addLog(ByVal s As String)
		cLog.Add(s, , 1)
	End Sub

	''' <summary>
	''' Draws the remaining time at the top left and, for each member, an HP readout in columns 200
	''' px apart, the first at x = 112.
	''' </summary>
	Private Sub drawPartyStatus(ByRef g As Graphics)

		Call MiscTools.DrawTextWithOutline(g, "残り時間　" & cSetting.Channel12, UiFonts.UiFont16Bold, 1, 20, 20, 500, 20, Color.White, Color.Black, StringAlignment.Near, StringAlignment.Center)

		Dim i As Integer = 0

		For Each member As ExtendedRecord In gcPB
			Dim px As Integer = 60 + 200 * i + 52
			Dim py As Integer = 50
			Dim hpColor As Color = Color.White

			With member
				' HP as a percentage of maximum picks the colour: 30 of 120 is 25 and shows red,
				' 60 of 120 is 50 and shows orange, and 61 of 120 stays white.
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

	''' <summary>
	''' Repaints the whole frame: the area background (image keyed by area name, 1280x720 source),
	''' the party status, then up to ten log lines, newest at the top.
	''' </summary>
	Private Sub drawScreen(ByRef g As Graphics)
		g.DrawImage([Shared].Images.Get(lArea), 0, 0, New Rectangle(0, 0, 1280, 720), GraphicsUnit.Pixel)

		Call drawPartyStatus(g)

		Dim lineHeight As Integer = 22

		If cLog.Count > 0 Then
			Dim sf As New StringFormat
			sf.Alignment = StringAlignment.Near
			sf.LineAlignment = StringAlignment.Center
			sf.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip

			Dim n As Integer = 10
			If n > cLog.Count Then
				n = cLog.Count
			End If

			For i As Integer = 1 To n
				Dim s As String = CStr(cLog(i))
				Dim br As New SolidBrush(Color.FromArgb(255 - (i - 1) * lineHeight, Color.White))
				' Line i sits at y = 112 + i * 22, so the first line starts at 134, just under the
				' party status row at 50.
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
	''' trap is avoided when seed is below the kind's avoid value plus 10 per TrapEvade level
	''' (seed is a 1 to 100 roll). The return value is None when
	''' the trap was avoided, and otherwise the kind that fired.
	''' </summary>
	Private Function fireTrap(ByRef g As Graphics, ByVal seed As Integer) As LabelTables.TrapKind
		Dim ret As LabelTables.TrapKind = LabelTables.TrapKind.None
		Dim kinds() As Integer

		' Higher levels draw from longer tables with more kinds. Outside dungeons the only kind is
		' 11.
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
					kinds = New Integer() {4, 1, 11, 13, 2, 8, 3, 9, 14, 6, 7, 1}
				Case Else
					kinds = New Integer() {12, 3, 11, 8, 13, 4, 10, 9, 1, 2, 6, 7, 14}
			End Select
		Else
			kinds = New Integer() {11}
		End If

		ret = CType(kinds(MiscTools.NextSeededRandom(0, kinds.Count() - 1, seed)), LabelTables.TrapKind)

		' Each TrapEvade level is worth 10, and the kind adds its own share. For example,
		' TrapEvade 2 against Confusion gives 20 + 25 = 45: seed 44 avoids it and seed 45 triggers
		' it, because the test is a strict greater-than.
		Dim avoid As Integer = 0 + [Shared].Military.CalcEquipmentBonus(cSetting.Channel0, LabelTables.Trait.TrapEvade) * 10

		Select Case ret
			Case LabelTables.TrapKind.Rockfall
				avoid += 10
			Case LabelTables.TrapKind.Confusion
				avoid += 25
			Case LabelTables.TrapKind.BearTrap
				avoid += 20
			Case LabelTables.TrapKind.WoodArrow
				avoid += 15
			Case LabelTables.TrapKind.PoisonArrow
				avoid += 20
			Case LabelTables.TrapKind.RollingStone
				avoid += 15
			Case LabelTables.TrapKind.Curse
				avoid += 10
			Case Else
				avoid += 5
		End Select

		' kind keeps the drawn trap even after ret is reset, so the animation and the "avoided"
		' log can still name it.
		Dim kind As LabelTables.TrapKind = ret
		Dim iFrame As Integer = 0

		If avoid > 0 AndAlso avoid > seed Then
			ret = LabelTables.TrapKind.None

			Call [Shared].Military.AddParameter(LabelTables.StatKey.TrapEvaded, 1)

			If kind = LabelTables.TrapKind.RollingStone Then
				iFrame = 1
			End If
		End If

		' gcPB is never empty here, because RunExploration only calls this inside a loop that
		' needs a living member. The victim's Checksum is the highlighted slot, and its Gain marks
		' who takes the heavier share of area damage.
		Dim victim As ExtendedRecord = CType(gcPB(MiscTools.NextRandom(1, gcPB.Count)), ExtendedRecord)

		Call [Shared].Events.GetUnits()

		' Shows the trap for 310 ms before it resolves. The frame is 0, or 1 for an avoided
		' RollingStone.
		If bVisualEffect Then
			Call drawScreen(g)
			Call ScreenPainter.DrawSoldierSlots(g, gcPB, cSetting, 6, 0, ScreenPainter.DrawKind.Guard, victim.Checksum, kind, iFrame, Nothing)
			Disp.Refresh()
			Threading.Thread.Sleep(310)
			Application.DoEvents()
		End If

		Dim frames As Integer = 0
		Dim wait As Integer = 50

		' This branch is the triggered case and logs under ret's label. The Else branch is the
		' avoided case and logs under kind, since ret was reset.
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

			' Plays frames 1 to frames, each held wait ms (50, or 300 for BearTrap), and only then
			' applies damage.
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

				' Title carries each damage number as text while the painter draws. The loop at
				' the end of this function clears it.
				damaged = False
				damage = 0

				Select Case kind
					Case LabelTables.TrapKind.WoodArrow, LabelTables.TrapKind.IronArrow, LabelTables.TrapKind.PoisonArrow
						If kind = LabelTables.TrapKind.WoodArrow Then
							damage = 10
						ElseIf kind = LabelTables.TrapKind.IronArrow Then
							damage = 25
						Else
							' PoisonArrow scales with the victim's maximum HP: 120 gives 120 \ 5 =
							' 24.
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

					' Rockfall hits only the victim, for a flat 40. BigRockfall below hits
					' everyone, 60 for members sharing the victim's Gain and 35 for the rest.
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

				' Holds the damage frame (index 10) for 100 ms so the numbers stored in Title are
				' visible.
				If damaged AndAlso bVisualEffect Then
					Call drawScreen(g)
					Call ScreenPainter.DrawSoldierSlots(g, gcPB, cSetting, 6, 0, ScreenPainter.DrawKind.Guard, victim.Checksum, kind, 10, Nothing)
					Disp.Refresh()
					Threading.Thread.Sleep(100)
					Application.DoEvents()
				End If
			End If
		Else
			Select Case kind
				' An avoided arrow still plays a quick 9-frame flight at 10 ms per frame. Other
				' avoided kinds only log.
				Case LabelTables.TrapKind.WoodArrow, LabelTables.TrapKind.IronArrow, LabelTables.TrapKind.PoisonArrow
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

		' Clears the damage labels so they do not show on later frames or in battles.
		For Each member As ExtendedRecord In gcPB
			member.Title = ""
		Next

		Return ret
	End Function

	''' <summary>
	''' 一歩ぶんの時間 value を使い、探索画面を描き直す。待ちは探索の速さ(0-4)×100ミリ秒。
	''' </summary>
	Private Sub onStep(ByVal value As Integer)
		' value is 1 for a plain step and 2 after a battle or a holding trap, so a run with
		' Channel12 = 2 may end after a single step.
		cSetting.DecrementChannel12(value)

		' drawFrame reads gcPB(1), so the redraw is skipped for an empty party. The time is spent
		' either way.
		If gcPB.Count > 0 Then
			Using g As Graphics = Graphics.FromImage(Disp.Image)
				Call drawFrame(g, ScreenPainter.DrawKind.Plain, 1, [Shared].Military.PrimaryResource * 100, 6, 0)
			End Using
		End If
	End Sub

	''' <summary>
	''' Used only in Field mode. With TileExploreUp 1, a forest finds on rolls up to 90 and a
	''' wetland on rolls up to 45.
	''' </summary>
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

	''' <summary>
	''' Only a non-ambushed encounter can be slipped past in RunExploration, so a lower chance here
	''' raises the party's chance to avoid battle.
	''' </summary>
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

	''' <summary>
	''' Has no trait bonus. RunExploration reaches it only in Dungeon mode, after a 1-in-4 roll on a
	''' step with no encounter, so a 50% area traps on about one such step in eight.
	''' </summary>
	Private Function isTrapped() As Boolean
		Dim ret As Boolean = False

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
	''' An empty party returns False, so the run loop never starts and the result reports a wipeout.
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
	''' index chooses the member whose Checksum is highlighted. Nothing is drawn and there is no
	''' delay when visual effects are off.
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

	''' <summary>
	''' Centres an 800x450 panel in Disp and lists findings on the left and totals on the right, 20
	''' px per row. It then shows the close button and waits.
	''' </summary>
	Private Sub showResult(ByVal leftList As Collection, ByVal rightList As Collection)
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

		' Disp is disabled while pending messages are pumped and for 100 ms after, so mouse input
		' in that window is not delivered to it.
		With Disp
			.Enabled = False
			.BringToFront()
			.Focus()
			Application.DoEvents()
			Threading.Thread.Sleep(100)
			.Enabled = True
		End With

		cmdMenu.RedrawCaption()
		cmdMenu.Focus()

		' The "movecursol" option moves the mouse pointer to the centre of the close button.
		If CBool([Shared].Config("movecursol")) Then
			Dim loc As Point = cmdMenu.ClientRectangle.Location
			Dim sp As Point = cmdMenu.PointToScreen(loc)
			sp.X += cmdMenu.Width \ 2
			sp.Y += cmdMenu.Height \ 2
			Cursor.Position = sp
		End If

		' Pumps messages every 100 ms until cmdMenu_Click clears bMenuOpen. RunExploration does
		' not continue past showResult until then.
		Do
			Threading.Thread.Sleep(100)
			Application.DoEvents()
		Loop While bMenuOpen

		Application.DoEvents()

		cmdMenu.Visible = False

		RaiseEvent Closed()
	End Sub

	''' <summary>
	''' 探索を実行する。残り時間(setting.Channel12)を一歩ずつ使って遭遇・罠・発見を重ね、
	''' 全員倒れるか時間が尽きたら結果の枠を出し(閉じるまで待つ)、結果を返す。
	''' </summary>
	''' <param name="targetID">エリア番号(野外)か迷宮番号(迷宮)</param>
	''' <param name="mode">野外か迷宮か</param>
	''' <param name="setting">部隊。Channel12 が使える時間、Channel0 が特技を引く部隊番号</param>
	''' <param name="members">部隊の兵(Offset=体力、Checksum=配置)。体力の増減はそのまま残る</param>
	''' <param name="area">場所の名前(背景、発見・不意打ち・罠の確率)</param>
	''' <param name="rate">一歩ごとのモンスター遭遇率(0-100)</param>
	''' <param name="tile">タイル番号(結果の見出しに出す)</param>
	''' <returns>Flag=全滅、Field1=探索度、Field2=見つけた食料、Field3=食べた食料、Field5=資源、
	''' Field6=馬車馬を見つけた迷宮の番号(HorseRanch.AddHorseFromMaze へ)、Field7=戦闘後に得た食料</returns>
	''' <remarks>
	''' 元の数値が分からないので、次のように簡単に決めた。
	''' ・残り時間(CalcPersonCapacity、探索6の部隊で2)は歩数で、一歩に1、戦闘と足止めの罠はさらに1を使う。
	''' 　一歩ごとに食料を1食べる。
	''' ・遭遇は一歩ごとに rate%。不意打ちされなければ(isAmbushed)先に気づいたので、
	''' 　(50 + 遭遇ダウン×10)% でやり過ごす(隠密)。やり過ごせなければ戦闘。
	''' ・迷宮では遭遇しなかった一歩の4回に1回、罠のある所に出る(isTrapped)。罠発見×10% で見破る。
	''' 　警報・召喚の罠は戦闘になる。
	''' ・野外の発見(isFound)は探索度+10(森では森林専門を足す。40で隣のタイルが開く)と、半々で食料(1+食料アップ)か資源(10+資源アップ。部隊は運べるだけ持ち帰り、帰還で町の資源になる)。
	''' ・迷宮は一歩ごとに探索度+(2+迷宮探索アップ)。(5+馬車馬発見)% で馬車馬を見つける(部分30にその迷宮の行がある時だけ)。
	''' 　迷宮の探索度は生きて帰れば TryGainMemberExp で迷宮に加える(100で階層が進み、財宝の見込み)。
	''' ・戦闘に勝つと、解体(FoodGain)×10% で倒した数の食料、剥ぎ取り(Scavenge)×10% で倒した数の資源。
	''' ・モンスター表(部分20)にレベルの列がないので、レベル(GetLevel)は数(1からレベル+1、最大5)にだけ効く。
	''' </remarks>
	Public Function RunExploration(ByVal targetID As Integer, ByVal mode As EncounterMode, ByVal setting As SettingsRecord, ByVal members As Collection, ByVal area As String, ByVal rate As Integer, ByVal tile As Integer) As EightFieldRecord
		Dim ret As New EightFieldRecord([Shared].TrialTitle)

		eMode = mode
		lTargetID = targetID
		cSetting = setting
		gcPB = members
		lArea = area
		' 探索の速さ0(最速)は演出なし
		bVisualEffect = [Shared].Military.PrimaryResource > 0

		' The log and the findings come from one run only, so both are emptied before the first
		' step.
		cLog.Clear()
		cAMT.Clear()
		' Mono: the pressed action icon would keep every click of the run and its result panel.
		MiscTools.ReleaseMouseCapture([Shared].MainForm)

		Dim unitID As Integer = cSetting.Channel0
		' The party's total HP at the start. After the loop it is compared with the end total to
		' record DamageTaken.
		Dim startHP As Integer = 0
		For Each member As ExtendedRecord In gcPB
			startHP += member.Offset
		Next

		' 戦闘数、倒した数、発動した罠の数
		Dim battles As Integer = 0
		Dim kills As Integer = 0
		Dim traps As Integer = 0

		' その迷宮で捕まえられる馬車馬がいるか(部分30の IntValue2)
		Dim hasHorse As Boolean = False
		' Searches only in Dungeon mode, so field runs never roll for a horse.
		If eMode = EncounterMode.Dungeon Then
			For Each svp As OptionSet In [Shared].Events.GetMissions()
				If svp.IntValue2 = lTargetID Then
					hasHorse = True
					Exit For
				End If
			Next
		End If

		With Disp
			.Visible = True
			.Enabled = True
			.BringToFront()
		End With

		' One Graphics for the whole loop, shared with fireTrap and the battle engine, and
		' disposed in Finally even if a step throws.
		Dim g As Graphics = Graphics.FromImage(Disp.Image)

		Try
			Call addLog(lArea & "の探索を始めた")
			Call drawScreen(g)
			Disp.Refresh()

			' Stops when time runs out or the whole party is down. Both conditions are checked
			' before each step.
			Do While cSetting.Channel12 > 0 AndAlso isAnyAlive()
				Dim spend As Integer = 1

				ret.IncreaseField3(1)

				' Example with rate 30 in a default area, TileExploreUp 0 and EncounterDown 1: 30%
				' of steps meet monsters. Half are not ambushed, and 60% of those slip past, so
				' 30% of encounters end without a fight and 70% become battles that cost an extra
				' time unit.
				If MiscTools.NextRandom(1, 100) <= rate Then
					'遭遇
					If isAmbushed() = False AndAlso MiscTools.NextRandom(1, 100) <= 50 + [Shared].Military.CalcEquipmentBonus(unitID, LabelTables.Trait.EncounterDown) * 10 Then
						Call addFinding("モンスターをやり過ごした")
						Call [Shared].Military.AddParameter(LabelTables.StatKey.Stealth, 1)
					Else
						If doBattle(g, ret, kills) Then battles += 1
						spend += 1
					End If

				ElseIf eMode = EncounterMode.Dungeon AndAlso MiscTools.NextRandom(1, 4) = 1 AndAlso isTrapped() Then
					'罠
					If MiscTools.NextRandom(1, 100) <= [Shared].Military.CalcEquipmentBonus(unitID, LabelTables.Trait.TrapFind) * 10 Then
						Call addFinding("罠を見破った")
						Call [Shared].Military.AddParameter(LabelTables.StatKey.TrapFound, 1)
					Else
						' The 1 to 100 roll is fireTrap's seed. A None result means the trap was
						' avoided, and it counts toward nothing here.
						Dim kind As LabelTables.TrapKind = fireTrap(g, MiscTools.NextRandom(1, 100))

						If kind <> LabelTables.TrapKind.None Then
							traps += 1
							Call [Shared].Military.AddParameter(LabelTables.StatKey.TrapTriggered, 1)

							' Any damage was already applied inside fireTrap. Only the follow-ups
							' differ: alarm and summon traps start a battle, holding traps cost
							' one more time unit, and the rest are just recorded.
							Select Case kind
								Case LabelTables.TrapKind.AlarmSwitch, LabelTables.TrapKind.Summon
									Call addFinding([Shared].Catalog.GetTrapKindLabel(kind) & "の罠でモンスターが現れた")
									If doBattle(g, ret, kills) Then battles += 1
									spend += 1
								Case LabelTables.TrapKind.BearTrap, LabelTables.TrapKind.Confusion, LabelTables.TrapKind.SleepGas, LabelTables.TrapKind.Curse
									Call addFinding([Shared].Catalog.GetTrapKindLabel(kind) & "の罠で足止めされた")
									spend += 1
								Case Else
									Call addFinding([Shared].Catalog.GetTrapKindLabel(kind) & "の罠を踏んだ")
							End Select
						End If
					End If

				ElseIf eMode = EncounterMode.Field AndAlso isFound() Then
					'発見
					Dim amount As Integer = 10
					If lArea = "森" Then
						amount += [Shared].Military.CalcEquipmentBonus(unitID, LabelTables.Trait.ForestSpecialist)
					End If
					ret.IncreaseField1(amount)

					' An even split between food and resources on each find.
					If MiscTools.NextRandom(1, 2) = 1 Then
						Dim food As Integer = 1 + [Shared].Military.CalcEquipmentBonus(unitID, LabelTables.Trait.FoodUp)
						ret.IncreaseField2(food)
						Call [Shared].Military.AddParameter(LabelTables.StatKey.FoodGained, food)
						Call addFinding("食料を見つけた(+" & food & ")")
					Else
						Dim res As Integer = 10 + [Shared].Military.CalcEquipmentBonus(unitID, LabelTables.Trait.ResourceUp)
						ret.IncreaseField5(res)
						Call addFinding("資源を見つけた(+" & res & ")")
					End If
				End If

				' Each step a member survives adds dungeon progress, for example 3 with
				' LabyrinthExploreUp 1. A wipeout step adds nothing.
				If eMode = EncounterMode.Dungeon AndAlso isAnyAlive() Then
					ret.IncreaseField1(2 + [Shared].Military.CalcEquipmentBonus(unitID, LabelTables.Trait.LabyrinthExploreUp))

					' The Field6 = 0 test allows at most one horse per run. With HorseFound 2 the
					' chance is 7% per step.
					If hasHorse AndAlso ret.Field6 = 0 AndAlso MiscTools.NextRandom(1, 100) <= 5 + [Shared].Military.CalcEquipmentBonus(unitID, LabelTables.Trait.HorseFound) Then
						ret.Field6 = lTargetID
						Call addFinding("馬車馬を見つけた")
					End If
				End If

				' Runs even after a wipeout, so time is still spent and the last frame is redrawn
				' before the loop test ends the run.
				Call onStep(spend)
			Loop
		Finally
			g.Dispose()
		End Try

		' Set after the loop, so a party that is alive when time runs out is not flagged.
		ret.Flag = Not isAnyAlive()

		Dim endHP As Integer = 0
		For Each member As ExtendedRecord In gcPB
			endHP += member.Offset
		Next
		' Only a net loss is recorded. A party that ends at or above its starting total adds
		' nothing.
		If startHP > endHP Then
			Call [Shared].Military.AddParameter(LabelTables.StatKey.DamageTaken, startHP - endHP)
		End If
		' FoodLost equals Field3, the one ration eaten per step.
		Call [Shared].Military.AddParameter(LabelTables.StatKey.FoodLost, ret.Field3)

		' 迷宮の探索度は生きて帰った時だけ迷宮に加える
		If eMode = EncounterMode.Dungeon AndAlso ret.Flag = False AndAlso ret.Field1 > 0 Then
			Dim leveledUp As Boolean = False
			' treasure is greater than 0 only when a treasure was gained, and it is passed to
			' GetTreasureName for the finding text.
			Dim treasure As Integer = [Shared].Military.TryGainMemberExp(lTargetID, ret.Field1, leveledUp, unitID)

			If leveledUp Then
				Call addFinding("迷宮の奥へ進めるようになった")
			End If
			If treasure > 0 Then
				Call addFinding("財宝「" & [Shared].Military.GetTreasureName(treasure) & "」を手に入れた")
			End If
		End If

		'結果
		Dim leftList As New Collection
		Dim rightList As New Collection

		' The left column shows at most the last 20 findings.
		For Each s As String In cAMT
			Call GraphicsHelpers.AddTextBlock(leftList, s)
		Next
		If leftList.Count = 0 Then
			Call GraphicsHelpers.AddTextBlock(leftList, "何も見つからなかった")
		End If

		Call GraphicsHelpers.AddTextBlock(rightList, lArea & "(タイル" & tile & ")の探索結果")
		If ret.Flag Then
			Call GraphicsHelpers.AddTextBlock(rightList, "部隊は全滅した", , "ff0000")
		End If
		Call GraphicsHelpers.AddTextBlock(rightList, "探索度　+", ret.Field1, , "ffff00")
		' Food found on the map and food from butchering monsters are shown as one total.
		Call GraphicsHelpers.AddTextBlock(rightList, "見つけた食料　", ret.Field2 + ret.Field7, , "ffff00")
		Call GraphicsHelpers.AddTextBlock(rightList, "食べた食料　", ret.Field3, , "ffff00")
		Call GraphicsHelpers.AddTextBlock(rightList, "資源　", ret.Field5, , "ffff00")
		Call GraphicsHelpers.AddTextBlock(rightList, "戦闘　value回", battles, , "ffff00")
		Call GraphicsHelpers.AddTextBlock(rightList, "倒したモンスター　", kills, , "ffff00")
		' The trap count is shown only for dungeons, the only mode that rolls traps.
		If eMode = EncounterMode.Dungeon Then
			Call GraphicsHelpers.AddTextBlock(rightList, "発動した罠　", traps, , "ffff00")
		End If

		' Blocks until the close button is clicked. Disp is then hidden and ActionRequested
		' raised.
		Call showResult(leftList, rightList)

		Disp.Visible = False

		RaiseEvent ActionRequested()

		Return ret
	End Function

	''' <summary>
	''' 結果の左欄に出す出来事。画面のログにも出す。枠に収まるよう新しい20行だけ残す。
	''' </summary>
	Private Sub addFinding(ByVal s As String)
		cAMT.Add(s)
		' Add appends at the end, so removing item 1 drops the oldest. For example, the 21st
		' finding pushes out the 1st.
		If cAMT.Count > 20 Then
			cAMT.Remove(1)
		End If

		' Findings also appear in the on-screen log, while battle messages go only to the log.
		Call addLog(s)
	End Sub

	''' <summary>
	''' モンスターの一団を作る。数は1からレベル+1(最大5)、種類はモンスター表(部分20)から無作為。
	''' 戦闘エンジンが "ID" & Checksum で引くので、そのキーで入れる。
	''' </summary>
	Private Function createMonsters() As Collection
		Dim ret As New Collection
		Dim table As Collection = [Shared].Events.GetItemSets()

		If table.Count > 0 Then
			' For example, level 2 gives 1 to 3 monsters, and level 7 gives min(8, 5) = 5, so at
			' most 5. An empty monster table yields an empty collection, and doBattle then skips
			' the battle.
			Dim n As Integer = MiscTools.NextRandom(1, Math.Min(GetLevel() + 1, 5))

			For i As Integer = 1 To n
				Dim sr As SaveRecord = CType(table(MiscTools.NextRandom(1, table.Count)), SaveRecord)
				Dim m As New ExtendedRecord([Shared].TrialTitle)

				With m
					' Numbering from 1 makes each key "ID1" to "IDn" unique within one group.
					.Checksum = i
					.Depth = sr.Slot0
					.Balance = sr.Slot2
					' Monsters start at full HP, because both Balance and Offset take Slot2.
					' doBattle later reads the difference as damage dealt.
					.Offset = sr.Slot2
					.Rate = sr.Slot8
					.Pan = i - 1
					.Bass = i - 1
					.Mid = (i - 1) Mod 2
					' 逃げやすさ(BattleEngine の逃走判定 0-4)。表に列がないので中ほどの2
					.Sequence = 2
				End With

				' 0=攻撃、1=防御、3=素早さ、4=命中(兵と同じ並び)
				m(0) = sr.Slot3
				m(1) = sr.Slot4
				m(3) = sr.Slot5
				m(4) = sr.Slot6

				ret.Add(m, "ID" & m.Checksum)
			Next
		End If

		Return ret
	End Function

	''' <summary>
	''' 戦闘を1回行う。戦ったら True。倒した数を kills に足し、勝てば戦利品を ret に入れる。
	''' </summary>
	Private Function doBattle(ByRef g As Graphics, ByVal ret As EightFieldRecord, ByRef kills As Integer) As Boolean
		Dim monsters As Collection = createMonsters()

		If monsters.Count = 0 Then
			Return False
		End If

		' Returns True when the party lost. The monster records are updated in place, and the loop
		' below reads their final HP.
		Dim lost As Boolean = cBattle.RunBattle(g, [Shared].Military.SecondaryResource, cSetting, gcPB, monsters, lArea)

		Call [Shared].Military.AddParameter(LabelTables.StatKey.BattleCount, 1)

		Dim defeated As Integer = 0
		Dim dealt As Integer = 0

		For Each m As ExtendedRecord In monsters
			dealt += m.Balance - m.Offset
			' A kill needs 0 HP and Muted not set. A Muted monster at 0 HP still adds to damage
			' dealt but not to kills.
			If m.Offset = 0 AndAlso m.Muted = False Then
				defeated += 1
			End If
		Next

		kills += defeated
		Call [Shared].Military.AddParameter(LabelTables.StatKey.DamageDealt, dealt)

		' Loot is rolled only on a win with at least one kill. FoodGain 3 gives a 30% chance of
		' one food per kill, and Scavenge is rolled separately the same way.
		If lost Then
			Call addFinding("モンスターに敗れた")
		ElseIf defeated = 0 Then
			Call addFinding("モンスターは逃げていった")
		Else
			Call addFinding("モンスターを" & defeated & "体倒した")

			If MiscTools.NextRandom(1, 100) <= [Shared].Military.CalcEquipmentBonus(cSetting.Channel0, LabelTables.Trait.FoodGain) * 10 Then
				ret.IncreaseField7(defeated)
				Call [Shared].Military.AddParameter(LabelTables.StatKey.FoodGained, defeated)
				Call addFinding("モンスターを解体して食料を得た(+" & defeated & ")")
			End If

			If MiscTools.NextRandom(1, 100) <= [Shared].Military.CalcEquipmentBonus(cSetting.Channel0, LabelTables.Trait.Scavenge) * 10 Then
				ret.IncreaseField5(defeated)
				Call addFinding("モンスターから資源を剥ぎ取った(+" & defeated & ")")
			End If
		End If

		' True whenever a battle ran, lost or won, so RunExploration's battle count includes
		' defeats.
		Return True
	End Function

	Public Sub New(ByVal _pbx As System.Windows.Forms.PictureBox)

		' The bitmap matches the host size. showResult centres the panel on this size, while the
		' close button is placed for a 1280x720 layout.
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
			' In a 1280x720 layout this is (240 + 800 - 150, 135 + 450 - 30) = (890, 555), the
			' lower right corner of the result panel.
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

	''' <summary>
	''' Clearing the flag ends showResult's polling loop on its next 100 ms tick.
	''' </summary>
	Private Sub cmdMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMenu.Click
		bMenuOpen = False
	End Sub

	''' <summary>
	''' The battle engine draws its own frame into g. This handler adds the party HP on top, shows
	''' it, holds it for wait ms and pumps messages.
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

	''' <summary>
	''' Field mode rolls finds, and Dungeon mode rolls traps, a horse and dungeon progress.
	''' </summary>
	Public Enum EncounterMode As Integer
		Field = 1
		Dungeon = 2
	End Enum

End Class
