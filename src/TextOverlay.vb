''' <summary>
''' Provides a full-screen 1280 by 720 picture box that sits hidden on a parent picture box until
''' ShowOverlay clears transient state and brings it to the front. Derived code draws through
''' CreateOverlayGraphics, which paints a background from an image path or a capture of the parent,
''' darkens it and renders the queued text blocks. A back label at the lower left dismisses the
''' overlay on mouse-down, and an OK label at the lower right raises OkClicked. Dialog helpers run
''' one InputDialog at a time through mKObj and translate its result.
''' </summary>
Public Class TextOverlay : Inherits PictureBox

	Protected Declare Sub mouse_event Lib "USER32.DLL" (ByVal dwFlags As Integer, _
			ByVal dx As Integer, ByVal dy As Integer, _
			ByVal dwData As Integer, ByVal dwExtraInfo As Integer)
	Protected Const FlagMiddle As Integer = &H4
	Protected Const FlagRight As Integer = &H2
	Protected Const FlagWheel As Integer = 16
	Protected Const FlagLeft As Integer = 8

	'イベントハンドラー
	Public Event Dismissed As DismissHandler
	Public Event Confirmed As ConfirmHandler
	Public Event Pressed As PressHandler
	''' <summary>
	''' OkClicked comes only from the OK label's click; BackClicked comes only from RaiseBack, since
	''' the back label calls Dismiss instead.
	''' </summary>
	Public Event OkClicked As OkHandler
	Public Event BackClicked As BackHandler
	Public Event RightClicked As RightClickHandler
	Public Event Closed As CloseHandler
    '画面サイズ
    Private Const mSWid As Integer = 1280
    ''' <summary>
    ''' These sizes set the bitmap, the control's size, and the buttons' placement 30 pixels above
    ''' the bottom edge.
    ''' </summary>
    Private Const mSHig As Integer = 720
	Protected WithEvents BackButton As HoverLabel
	Protected WithEvents OkButton As HoverLabel
	'背景画像のパス
	Protected _backgroundPath As String = ""
	''保存用画像実態
	Protected _backgroundImage As Bitmap
	''' <summary>
	''' Set only while one dialog helper runs; each helper reads the result, calls DisposeResources
	''' and clears it before returning.
	''' </summary>
	Private mKObj As InputDialog
	''' <summary>
	''' Holds GraphicsHelpers.TextBlock items drawn by CreateOverlayGraphics; items whose Note is
	''' "fix" survive ShowOverlay, all others are removed there.
	''' </summary>
	Protected _messages As New Collection
	Protected _choices As New Collection
	''' <summary>
	''' When False, a right click dismisses the overlay; when True, it raises RightClicked instead.
	''' </summary>
	Protected _cancelAllowed As Boolean = False
	Protected _clickAdvances As Boolean = True
	''' <summary>
	''' Affects only the left-click snap in MouseDown; double-click snapping ignores it.
	''' </summary>
	Protected _cursorSnapEnabled As Boolean = True

	''コンストラクタ
	Public Sub New(PrnCnt As PictureBox, Optional haikei As String = "", Optional BackMrkButtonTitle As String = "")
        ''ウィンドウイメージ実態生成
        Dim bm As Bitmap = MiscTools.CreateBitmap(mSWid, mSHig)
		''自身の大きさ設定
		Me.Location = New Point(0, 0)
        Me.Size = New Size(mSWid, mSHig)
        Me.Image = bm
        Me.Visible = False
		' Adding the overlay to the parent's controls gives it the Parent that
		' CreateOverlayGraphics captures when no background path is set.
		PrnCnt.Controls.Add(Me)
		''背景設定
		Me._backgroundPath = haikei
		''戻るボタン
		BackButton = New HoverLabel
		With BackButton
			.Location = New Point(20, mSHig - 30)
            ' Mono draws no line that does not fit whole; 20 px is under a 14 pt line, so 25.
            .Size = New Size(60, 25)
            .Font = UiFonts.UiFont14
			.TextAlign = ContentAlignment.TopLeft
			.BackColor = Color.Transparent
			.ForeColor = Color.White
            If BackMrkButtonTitle <> "" Then .Text = BackMrkButtonTitle Else .Text = "戻る"
        End With
        Me.Controls.Add(BackButton)
        ''ＯＫボタン
        OkButton = New HoverLabel
        With OkButton
            ' At x = 1180 the 80-pixel label ends at 1260, leaving the same 20-pixel margin as the
            ' back label on the left.
            .Location = New Point(mSWid - 100, mSHig - 30)
            .Size = New Size(80, 25) ' 25: see BackButton
            .Font = UiFonts.UiFont14
            .TextAlign = ContentAlignment.TopLeft
            .BackColor = Color.Transparent
            .ForeColor = Color.White
            ' Unlike the back label, no default text replaces an empty argument, and the label
            ' starts hidden.
            .Text = BackMrkButtonTitle
            .Visible = False
        End With
        Me.Controls.Add(OkButton)

    End Sub
	Private Sub TextOverlay_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp

	End Sub

	Private Sub BackButton_MouseClick(sender As Object, e As MouseEventArgs) Handles BackButton.MouseClick

	End Sub
	''クローズ処理
	Protected Sub Dismiss()
		' Hidden before the event is raised, so Dismissed handlers already see the overlay
		' invisible.
		Me.Visible = False
		RaiseEvent Dismissed()
	End Sub
	''戻るイベント誘発
	Protected Sub RaiseBack()
		RaiseEvent BackClicked()
	End Sub
	''リフレッシュ
	Public Sub ShowOverlay()
		' Fixed messages are kept; the OK label is left disabled, and the left-click snap in
		' MouseDown needs it enabled.
		RemoveNonFixedMessages()
		_choices.Clear()
		OkButton.Enabled = False
		Me.Refresh()
		Me.Visible = True
        Me.BringToFront() ''最前面へ
	End Sub
	''描画のコア
	Protected Function CreateOverlayGraphics(Optional KakikaeMode As Boolean = True, Optional dimd As Integer = 50) As Graphics
		''描画用の器
		Dim gr As Graphics = Graphics.FromImage(Me.Image)
		If KakikaeMode Then
            ''背景： 
            Dim bm As Bitmap
            ' A background path takes priority over capturing the parent; with neither, the
            ' previous image stays beneath the tint.
            If _backgroundPath <> "" Then
                gr.DrawImage([Shared].Images.Get(_backgroundPath), 0, 0, New Rectangle(0, 0, Me.Width, Me.Height), GraphicsUnit.Pixel)
            ElseIf Me.Parent IsNot Nothing Then
                ''自身の下にある表示画面を獲得して背景にする
                bm = GraphicsHelpers.CaptureControlBitmap(CType(Me.Parent, PictureBox))
                gr.DrawImage(bm, 0, 0, New Rectangle(0, 0, Me.Width, Me.Height), GraphicsUnit.Pixel)
                bm.Dispose()
            End If
            ' A dimd of 0 or less skips the black tint; otherwise it is passed as the tint
            ' strength, 50 by default.
            If dimd > 0 Then MiscTools.DrawTintedRectangle(gr, New Point(0, 0), New Size(Me.Width, Me.Height), Color.Black, dimd)
            ''文字：
            For Each rr As GraphicsHelpers.TextBlock In _messages
                ' Blocks draw in collection order, so a later block paints over an earlier one
                ' where they overlap.
                Dim h As String = rr.BuildMarkup()
                Dim hF As Font = rr.GetFont()
                GraphicsHelpers.DrawMarkupText(gr, h, hF, rr.GetBounds(), rr.GetBackColor(), rr.Alignment, True)
            Next
        End If
		Return gr
	End Function
    ''表示する固定以外の文字を消す
    Protected Sub RemoveNonFixedMessages()
        If _messages.Count > 0 Then
            ' The 1-based Collection is walked backwards because removing an item shifts later
            ' indexes down; with three blocks where 1 and 2 are not fixed, going backwards removes
            ' 2 then 1 without skipping any.
            For h = _messages.Count To 1 Step -1
                If (CType(_messages.Item(h), GraphicsHelpers.TextBlock).Note = "fix") = False Then _messages.Remove(h)
            Next
        End If
    End Sub
    Protected Sub RefreshView()
		MyBase.Refresh()
	End Sub
	''メッセージダイアログ
	Protected Overloads Function ShowMessage(ByVal o As Collection, Optional ByVal msg As Boolean = False, Optional ByVal TrueTitle As String = "はい") As DialogResult
		' Owned by the main form and pointed at this overlay; ShowList runs the dialog, and Result
		' is read before DisposeResources.
		mKObj = New InputDialog([Shared].MainForm)
		With mKObj
			.SetSourcePicture(Me)
			.ShowCancel = msg
			.AutoMoveCursor = CBool([Shared].Config("movecursol"))
			.ShowList(o)
			Dim r = mKObj.Result
			mKObj.DisposeResources()
			mKObj = Nothing
			Return r
		End With
	End Function
	Protected Overloads Function ShowMessage(ByVal msg As String, Optional ByVal bicntMode As Boolean = False, Optional ByVal TrueTitle As String = "はい", Optional ByVal MovCursor As Boolean = False) As DialogResult
		''まず、Ａ）ダイアログ用のコレクションを作る
		Dim k As New Collection
		' The single message becomes a one-item collection so it goes through the same ShowList
		' path as the collection overload.
		GraphicsHelpers.AddTextBlock(k, msg, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
		'それからB)処理をする
		mKObj = New InputDialog([Shared].MainForm)
        Dim bMovecursor As Boolean = CBool([Shared].Config("movecursol"))
        ' MovCursor can only force cursor movement on; passing False keeps the configured value.
        If MovCursor = True Then bMovecursor = True
		With mKObj
			.SetSourcePicture(Me)
			.ShowCancel = bicntMode
            .AutoMoveCursor = bMovecursor
            .ShowList(k)
            ShowMessage = mKObj.Result
			mKObj.DisposeResources()
			mKObj = Nothing
		End With
	End Function
	''テキストによる入力ダイヤログ
	Protected Overloads Function ShowInput(ByVal o As Collection, Optional ByVal md As ImeMode = ImeMode.On, Optional ByVal bks As String = "", Optional ByVal sTc As UiCallbacks.MessageReturnHandler = Nothing) As String
		ShowInput = ""
		mKObj = New InputDialog([Shared].MainForm)
		With mKObj
			.SetSourcePicture(Me)
			.ShowInput(o, md, bks, sTc)
			If mKObj.Result = DialogResult.OK Then
				ShowInput = mKObj.CurrentText
			End If
            mKObj.DisposeResources()
            mKObj = Nothing
        End With

    End Function
	''選択による入力ダイヤログ
	Protected Overloads Function ShowChoiceInput(ByVal dan As Collection, ByVal tit As Collection, ByVal n As ArrayList, md As String, _
							   GA As InputDialog.CallbackKind, Optional sTc As UiCallbacks.MessageReturnHandler = Nothing) As String
		ShowChoiceInput = ""

		mKObj = New InputDialog([Shared].MainForm)
		With mKObj
			.SetSourcePicture(Me)
			.ShowChoice(dan, tit, n, md, GA, sTc)
			If mKObj.Result = DialogResult.OK Then
				ShowChoiceInput = mKObj.CurrentText
			End If
			mKObj.DisposeResources()
			mKObj = Nothing
		End With

	End Function
	''数値の入力ダイアログ
	Protected Overloads Function ShowNumberInput(ByVal n As Collection, ByVal initialValue As Integer, Optional sTc As UiCallbacks.MessageReturnHandler = Nothing, Optional min As Integer = 0, Optional tcount As Integer = 100) As Integer
		ShowNumberInput = 0
		mKObj = New InputDialog([Shared].MainForm)
		With mKObj
			.SetSourcePicture(Me)
			.SliderMin = min
            .SliderMax = tcount
            .ShowSlider(n, initialValue, sTc)
            If mKObj.Result = DialogResult.OK Then
                Dim r As String = mKObj.CurrentText
                ' Returns 0 when cancelled or when the text is not numeric, which callers cannot
                ' tell apart from a chosen 0.
                If IsNumeric(r) Then ShowNumberInput = CInt(r)
            End If
			mKObj.DisposeResources()
			mKObj = Nothing
		End With
	End Function
	''パスの検証
	Protected Sub ValidatePath(ByVal msg As String, ByVal GAC As UiCallbacks.BoolValueHandler)
		Dim r = False
        ' The result goes to the callback rather than being returned: True only for non-empty text
        ' that MiscTools.AreDisjoint reports as sharing nothing with the shared separators.
        If msg <> "" AndAlso MiscTools.AreDisjoint(msg, [Shared].Separators) Then
            r = True
        End If
        GAC(r)
	End Sub
    Private Sub BackButton_MouseDown(sender As Object, e As MouseEventArgs) Handles BackButton.MouseDown
        Dismiss()

    End Sub

    Private Sub OkButton_MouseClick(sender As Object, e As MouseEventArgs) Handles OkButton.MouseClick
        RaiseEvent OkClicked()
    End Sub

    ''ダブルクリック
    Private Sub TextOverlay_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Unlike the left-click snap, either visibility or enablement of the OK label is enough
        ' here.
        If Me.OkButton.Visible = True OrElse Me.OkButton.Enabled = True Then
            CenterCursorOnOk()
        End If
    End Sub
    Protected Sub CenterCursorOnOk()
        ' PointToScreen turns the label's own origin into screen coordinates, and adding half the
        ' size centres the cursor, e.g. +40, +12 for the 80 by 25 label.
        Dim winPos As Point = Me.OkButton.ClientRectangle.Location
        Dim scrPos As Point = Me.OkButton.PointToScreen(winPos)
        scrPos.X += Me.OkButton.Width \ 2
        scrPos.Y += Me.OkButton.Height \ 2
        Cursor.Position = scrPos
    End Sub
	Private Sub TextOverlay_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
		' For right clicks, _cancelAllowed decides between dismissing and raising RightClicked;
		' left clicks snap to the OK label only when snapping is on and the label is both visible
		' and enabled.
		If _cancelAllowed = False AndAlso e.Button = Windows.Forms.MouseButtons.Right Then
			Dismiss()
		ElseIf e.Button = Windows.Forms.MouseButtons.Right
			RaiseEvent RightClicked()
		ElseIf _cursorSnapEnabled AndAlso e.Button = Windows.Forms.MouseButtons.Left AndAlso OkButton.Visible = True AndAlso OkButton.Enabled = True
			CenterCursorOnOk()
        End If
	End Sub

	Public Delegate Sub DismissHandler()
	Public Delegate Sub ConfirmHandler()
	Public Delegate Sub PressHandler()
	Public Delegate Sub CloseHandler()
	Public Delegate Sub RightClickHandler()
	Public Delegate Sub OkHandler()
	Public Delegate Sub BackHandler()
End Class
