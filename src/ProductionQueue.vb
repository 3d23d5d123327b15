' Shows ten production slots in a two-column grid and lets the player reorder, delete and register
' them. Each ProductPanel reports hover, body clicks and three action buttons by its 1-based
' Index, which addresses the same entry in Items; Items(0) has no panel. A nonzero Counter2 marks
' a slot as occupied. Moves swap entries through pChangeAction, and deletes zero an entry and
' shift the rest up; both set Modified and raise a matching event. Dragging uses the slot hovered
' when the mouse went down and the panel under the pointer on release, and the add button totals
' the occupied slots into one reservation collection.
Partial Public Class ProductionQueue : Inherits TextOverlay

'リストビューの位置
Protected MarginTop As Integer
Protected MarginLeft As Integer
Protected SlotGapX As Integer
Protected SlotGapY As Integer
'アイテムの大きさ
Protected SlotWidth As Integer
Protected SlotHeight As Integer

Protected SlotPanels(9) As ProductPanel
Protected Items(10) As SixCounterSet

'何か変更が入ったらTrue
Protected Modified As Boolean

Protected Event Selected As SelectedHandler
Protected Event Cleared As ClearedHandler
Protected Event SlotMovedDown As MovedDownHandler
Protected Event SlotMovedUp As MovedUpHandler
Protected Event SlotRemoved As RemovedHandler
Protected Event SlotChanged As ChangedHandler
Protected Event ReservationRequested As ReservationHandler

Protected WithEvents AddButton As HoverLabel

'=================================================
'ドラッグ

'----------------------------------------
Private _dragPoint As System.Drawing.Point
Private _dragging As Boolean = False
''' <summary>
''' Slot index under the pointer, or -1 after it leaves a slot. It is frozen while dragging, so it
''' still names the slot where the drag started.
''' </summary>
Private _hoverIndex As Integer

'初期設定
Public Sub New(ByVal e As PictureBox, Optional ByVal Caption As String = "", Optional ByVal bkImage As String = "")
	MyBase.New(e, Caption, bkImage)
	MarginTop = 60
	MarginLeft = 20
	SlotGapX = 40
	SlotGapY = 20
	SlotWidth = (1280 - Me.MarginLeft * 2 - Me.SlotGapX) \ 2
	SlotHeight = 85
	_cursorSnapEnabled = False
	For i% = Me.SlotPanels.Count - 1 To 0 Step -1
		Me.SlotPanels(i) = New ProductPanel(Me)
		With Me.SlotPanels(i)
			' The slot width is (1280 - 40 - 40) \ 2 = 600. Panel i sits in column i Mod 2 and row
			' i \ 2, and its Index is i + 1. For i = 3 that gives Left 20 + 640 = 660, Top 60 +
			' 105 = 165 and Index 4, so the panels map to Items(1) through Items(10).
			.Left = Me.MarginLeft + (i% Mod 2) * (Me.SlotGapX + Me.SlotWidth)
			.Top = Me.MarginTop + (i% \ 2) * (Me.SlotHeight + Me.SlotGapY)
			.Index = (i% + 1)
			.Width = Me.SlotWidth
			.Height = Me.SlotHeight
			AddHandler .HoverEntered, AddressOf pClickDown
			AddHandler .HoverLeft, AddressOf pClickUp
			AddHandler .SecondActionClicked, AddressOf pClickMove
			AddHandler .FirstActionClicked, AddressOf pClickMoveUp
			AddHandler .ThirdActionClicked, AddressOf pClickDel
			AddHandler .BodyClicked, AddressOf pMouseButton
		End With
	Next
	For i% = 0 To Me.Items.Count - 1
		Me.Items(i%) = New SixCounterSet("体験版　僕は王国行政官プラス")
	Next
	AddButton = New HoverLabel
	With AddButton
		.Size = New Size(100, Me.OkButton.Height)
		.Text = "生産登録"
		.Location = New Point((Me.ClientSize.Width - .Width) \ 2, Me.OkButton.Top)
		.Font = UiFonts.UiFont14
		.TextAlign = ContentAlignment.MiddleCenter
		.BackColor = Color.Transparent
		.ForeColor = Color.White
	End With
	Me.Controls.Add(Me.AddButton)
	AddHandler Me.MouseUp, AddressOf pMouseUp
	AddHandler Me.MouseMove, AddressOf pMouseMove
End Sub

Private Sub pClickDown(ByVal Index As Object)
	RaiseEvent Selected(Index)
	' Hover changes are ignored while dragging, so the drag source is not overwritten as the
	' pointer crosses other slots.
	If Not Me._dragging Then Me._hoverIndex = CInt(Index)
End Sub

Private Sub pClickUp(ByVal Index As Object)
	RaiseEvent Cleared(Index)
	If Not Me._dragging Then Me._hoverIndex = -1
End Sub

'ユニットの入れ替え
Private Sub pChangeAction(ByVal i%, ByVal j%)
	' Five counters are exchanged through a temporary set. The SixCounterSet objects stay in their
	' array positions, and only their contents move.
	Dim work As New SixCounterSet("体験版　僕は王国行政官プラス")
	work.Counter4 = Me.Items(i%).Counter4
	work.Counter1 = Me.Items(i%).Counter1
	work.Counter5 = Me.Items(i%).Counter5
	work.Counter2 = Me.Items(i%).Counter2
	work.Counter3 = Me.Items(i%).Counter3
	With Me.Items(i%)
		.Counter4 = Me.Items(j%).Counter4
		.Counter1 = Me.Items(j%).Counter1
		.Counter5 = Me.Items(j%).Counter5
		.Counter2 = Me.Items(j%).Counter2
		.Counter3 = Me.Items(j%).Counter3
	End With
	With Me.Items(j%)
		.Counter4 = work.Counter4
		.Counter1 = work.Counter1
		.Counter5 = work.Counter5
		.Counter2 = work.Counter2
		.Counter3 = work.Counter3
	End With
End Sub
'クリックで入れ替え
Private Sub pClickMove(ByVal Index As Object)
	pClickMove2(Index, True)
End Sub
Private Sub pClickMove2(ByVal Index As Integer, Optional ByVal ShowMessage As Boolean = False)
	_choices.Clear()
	'空欄でないときに入れ替える
	If Index < Me.Items.Count - 1 Then
		' Only the following slot is checked for being occupied. Index 10 has no slot below it, so
		' it falls through to the second message.
		If Me.Items(Index + 1).Counter2 > 0 Then
			Call pChangeAction(Index, Index + 1)
			Me.Modified = True
			RaiseEvent SlotMovedDown(Index)
		Else
			If ShowMessage Then
				GraphicsHelpers.AddTextBlock(_choices, "空欄とは入れ替えできません", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
				Call MyBase.ShowMessage(_choices, False, "はい")
			End If
		End If
	Else
		If ShowMessage Then
			GraphicsHelpers.AddTextBlock(_choices, "入れ替えできません", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
			Call MyBase.ShowMessage(_choices, False, "はい")
		End If
	End If
End Sub

Private Sub pClickMoveUp(ByVal Index As Object)
	pClickDown2(Index, True)
End Sub

Private Sub pClickDown2(ByVal Index As Integer, Optional ByVal ShowMessage As Boolean = False)
	_choices.Clear()
	' Index 1 is the top panel, so it cannot move up, and this check keeps the swap from ever
	' reaching Items(0). Both slots must also be occupied.
	If Index > 1 Then
		'空欄でないときに入れ替える
		If Me.Items(Index - 1).Counter2 > 0 AndAlso Me.Items(Index).Counter2 > 0 Then
			Call pChangeAction(Index, Index - 1)
			Me.Modified = True
			RaiseEvent SlotMovedUp(Index)
		Else
			If ShowMessage Then
				GraphicsHelpers.AddTextBlock(_choices, "空欄とは入れ替えできません", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
				Call MyBase.ShowMessage(_choices, False, "はい")
			End If
		End If
	Else
		If ShowMessage Then
			GraphicsHelpers.AddTextBlock(_choices, "入れ替えできません", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
			Call MyBase.ShowMessage(_choices, False, "はい")
		End If
	End If
End Sub

Private Sub pClickDel(ByVal Index As Object)
	Dim idx As Integer = CInt(Index)
	_choices.Clear()
	'空欄でなかったら削除する
	If Me.Items(idx).Counter2 > 0 Then
		Dim Text As String = CStr(idx) & "を削除しますか(生産中の場合は破棄します)"
		GraphicsHelpers.AddTextBlock(_choices, Text, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
		If ShowMessage(_choices, True, "はい") = DialogResult.OK Then
			With Me.Items(idx)
				.Counter4 = 0
				.Counter5 = 0
				.Counter2 = 0
				.Counter3 = 0
			End With
			' Swapping the zeroed entry with each following one bubbles it to the end, so the
			' later slots shift up by one. Deleting idx 3 swaps (3,4) through (9,10) and leaves
			' Items(10) empty.
			If idx < Me.Items.Count - 1 Then
				For i% = idx To Me.Items.Count - 2
					Call pChangeAction(i%, i% + 1)
				Next
			End If
			Me.Modified = True
			RaiseEvent SlotRemoved(idx)
		End If
	Else
		GraphicsHelpers.AddTextBlock(_choices, "空欄は削除できません", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
		Call ShowMessage(_choices, False, "はい")
	End If
End Sub
'----------------------------------------------------------------------
Public Sub Reset()
	Call ShowOverlay()
End Sub
Private Sub pMouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseClick
End Sub
Private Sub pMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
	Me._dragPoint = e.Location
	Me._dragging = True
End Sub
''' <summary>
''' 枠の本体をクリックした：その枠が変わったことを知らせる(工房は候補リストを出し直す)
''' </summary>
Private Sub pMouseButton(ByVal Index As Object)
	RaiseEvent SlotChanged(CInt(Index))
End Sub
''' <summary>
''' ドラッグ中、押した所から少し動いたらつかんでいるカーソルにする
''' </summary>
Private Sub pMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
	' Only a left-button move of more than 4 pixels on either axis from the press point switches
	' to the hand cursor.
	If Me._dragging AndAlso e.Button = MouseButtons.Left AndAlso (Math.Abs(e.X - Me._dragPoint.X) > 4 OrElse Math.Abs(e.Y - Me._dragPoint.Y) > 4) Then
		Me.Cursor = Cursors.Hand
	End If
End Sub
''' <summary>
''' ドラッグを終える。押したときの枠(_hoverIndex)と離した所の枠がどちらも空でなければ入れ替える。
''' </summary>
Private Sub pMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
	If Not Me._dragging Then Exit Sub
	Me._dragging = False
	Me.Cursor = Cursors.Default
	Dim target As Integer = -1
	' The release point is hit-tested against each panel's rectangle. This yields the 1-based
	' Index of the panel under the pointer, or -1 if the pointer is outside every panel.
	For Each panel As ProductPanel In Me.SlotPanels
		If panel.Left <= e.X AndAlso e.X < panel.Left + panel.Width AndAlso panel.Top <= e.Y AndAlso e.Y < panel.Top + panel.Height Then
			target = panel.Index
			Exit For
		End If
	Next
	Dim source As Integer = Me._hoverIndex
	' The swap needs a real source, a different target and both slots occupied. The event
	' direction follows the indices, so dragging slot 2 onto slot 7 raises SlotMovedDown(2).
	If source > 0 AndAlso target > 0 AndAlso source <> target AndAlso Me.Items(source).Counter2 > 0 AndAlso Me.Items(target).Counter2 > 0 Then
		Call pChangeAction(source, target)
		Me.Modified = True
		If target > source Then
			RaiseEvent SlotMovedDown(source)
		Else
			RaiseEvent SlotMovedUp(source)
		End If
	End If
	' The hover index is reset to the release target, because hover updates were ignored during
	' the drag.
	Me._hoverIndex = target
End Sub
'--------------------------------------------------------
'登録する
Private Sub pRegister(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddButton.Click
	' An empty last entry, Items(10), means there is room to register. Otherwise a
	' full-reservation message is shown.
	If Me.Items(10).Counter2 = 0 Then
		Dim clReserve As New Collection
		For i% = 0 To Me.Items.Count - 1
			With Me.Items(i%)
				If .Counter2 > 0 Then
					Dim goods As ItemRecord = [Shared].Events.FindFaction(.Counter2)
					' Each occupied slot adds goods.Value3 times Counter5 under its Counter2
					' product id, so the collection is keyed by product rather than by slot. For
					' example, Value3 = 5 and Counter5 = 3 adds 15.
					GraphicsHelpers.AddOrIncrementCount(clReserve, .Counter2, goods.Value3 * .Counter5)
				End If
			End With
		Next
		RaiseEvent ReservationRequested(clReserve)
	Else
		Dim Text As String = "予約数がいっぱいです"
		Call ShowMessage(Text, False, "はい", False)
	End If
End Sub

Protected Delegate Sub SelectedHandler(ByVal Index As Integer)
Protected Delegate Sub ClearedHandler(ByVal Index As Integer)
Protected Delegate Sub MovedDownHandler(ByVal Index As Integer)
Protected Delegate Sub ReservationHandler(ByVal clReserve As Collection)
Protected Delegate Sub ChangedHandler(ByVal Index As Integer)
Protected Delegate Sub MovedUpHandler(ByVal Index As Integer)
Protected Delegate Sub RemovedHandler(ByVal Index As Integer)

End Class
