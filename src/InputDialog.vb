''' <summary>
''' Draws a dialog as an overlay on a PictureBox that covers a host form. A snapshot of a source
''' picture is the backdrop, with a tinted canvas on top that holds message text, OK and Cancel
''' labels, and at most one input control: a text box, a grid list or a slider. Each Show method
''' stores the messages, calls BeginShow and LayoutButtons, then lays out its own control and sets
''' state and the callback kind. It then blocks in WaitForClose until a left click on a label sets
''' Result and calls CloseDialog. Callbacks receive the current value plus a delegate back into
''' Redraw, RedrawWithOk, RedrawWithImage or SetOkEnabled, so callers can redraw the canvas or
''' toggle OK.
''' </summary>
Public Class InputDialog
    ''' <summary>
    ''' These are the Win32 mouse_event flag values: left down 2, left up 4, right down 8, and right
    ''' up 16 (written as 4 * 4).
    ''' </summary>
    Private Const MOUSEEVENTF_LEFTUP As Integer = 4
    Private Const MOUSEEVENTF_LEFTDOWN As Integer = 2
    Private Const MOUSEEVENTF_RIGHTUP As Integer = 4 * 4
    Private Const MOUSEEVENTF_RIGHTDOWN As Integer = 8
    ''' <summary>
    ''' Snapshot of sourcePicture. BeginShow disposes it and captures it again before each show, and
    ''' every redraw copies it at 0,0, so SetSourcePicture must be called before the first Show.
    ''' </summary>
    Private background As Bitmap
    ''' <summary>
    ''' TextBlocks drawn on every redraw. Each Show method replaces this collection, which is read
    ''' with 1-based indexes.
    ''' </summary>
    Private messages As Collection
    Private WithEvents cText As TextBox
    Private WithEvents lblOK As Label
    Private WithEvents lblCancel As Label
    Private WithEvents cList As GridBox
    Private WithEvents cSlider As ImageSlider
    ''' <summary>
    ''' Set only by a left click on a label: OK or Cancel. Read it after a Show method returns, or
    ''' through GetResult.
    ''' </summary>
    Public Result As DialogResult
    ''' <summary>
    ''' Picks which delegate type the handlers pass to callback. None means the handlers enable OK
    ''' themselves and callback is not invoked.
    ''' </summary>
    Private currentKind As CallbackKind = CallbackKind.None
    ''' <summary>
    ''' A Show call without a handler leaves the previous delegate here, but it sets currentKind to
    ''' None, so the old delegate is not invoked.
    ''' </summary>
    Private callback As UiCallbacks.MessageReturnHandler = Nothing
    Private WithEvents Disp As PictureBox
    Private sourcePicture As PictureBox
    ''' <summary>
    ''' WaitForClose moves the cursor to OK only in Idle and ListShown. DrawItems moves blocks noted
    ''' "slider" only in SliderShown.
    ''' </summary>
    Private state As InteractionState
    Private moveCursor As Boolean = True
    ''' <summary>
    ''' WaitForClose loops while this is True, and CloseDialog clears it.
    ''' </summary>
    Private waiting As Boolean = False
    ''' <summary>
    ''' SetFont owns these three fonts and swaps them on each layout. DisposeResources releases
    ''' whichever fonts remain.
    ''' </summary>
    Private inputFont As Font
    Private cancelFont As Font
    Private okFont As Font

    Public Event Dismissed As DismissedHandler

#Region "Property"
    ''' <summary>
    ''' Positions are relative to the canvas. A value of 0 means the layout method computes a
    ''' default, so an explicit 0 cannot be kept.
    ''' </summary>
    Public Property OkLeft() As Integer
    Public Property OkTop() As Integer
    Public Property OkWidth() As Integer = 80
    Public Property OkHeight() As Integer = 25
    Public Property CancelLeft() As Integer
    Public Property CancelTop() As Integer
    Public Property CancelWidth() As Integer = 80
    Public Property CancelHeight() As Integer = 25
    Public Property LabelFontSize() As Integer = 14
    '「はい」ボタンの文字列（デフォルトは「はい」）
    Public Property OkText() As String = "はい"
    '「いいえ」ボタンの文字列（デフォルトは「いいえ」）
    Public Property CancelText() As String = "いいえ"
    ''' <summary>
    ''' Offset of the canvas within Disp, not of the list. When it is 0, GetDialogLeft and
    ''' GetDialogTop center the canvas.
    ''' </summary>
    Public Property ListLeft() As Integer
    Public Property ListTop() As Integer
    Public Property CanvasWidth() As Integer = 800
    Public Property CanvasHeight() As Integer = 450
    ''' <summary>
    ''' ShowInput, ShowChoice and ShowSlider force this to True. Only ShowList uses the value the
    ''' caller set.
    ''' </summary>
    Public Property ShowCancel() As Boolean
    Public Property InputFontSize() As Integer = 14
    Public Property SliderMin() As Integer
    Public Property SliderMax() As Integer = 100
    Public Property SliderLeft() As Integer '0
    Public Property SliderTop() As Integer '0
    Public Property SliderWidth() As Integer
    Public Property SliderHeight() As Integer = 20 '=20
    ''' <summary>
    ''' Column header that GetCellByHeader reads. While this is empty, the list hover and click
    ''' handlers do nothing.
    ''' </summary>
    Public Property SearchKey() As String = ""
    ''' <summary>
    ''' Appended after a colon to the key that list callbacks receive.
    ''' </summary>
    Public Property ValueSuffix() As String = ""
    Public Property ChoiceLeft() As Integer
    Public Property ChoiceTop() As Integer
    Public Property MultiSelect() As Boolean
    ''' <summary>
    ''' Assigned to the grid's PageRowCount.
    ''' </summary>
    Public Property ChoiceItemHeight() As Integer = 10
    Public Property HintFontSize() As Integer = 14
    Public Property Caption() As String = ""
    Public Property DisplayMode() As Integer = 1
    Public Property TextColor() As Color = Color.White
    Public Property HighlightColor() As Color = Color.Gold
    Public Property LabelColor() As Color = Color.White
    Public Property LabelHoverColor() As Color = Color.Gold
    Public Property TextBoxLeft() As Integer = 0
    Public Property TextBoxTop() As Integer = 0
    Public Property TextBoxWidth() As Integer = 0
    Public Property TextBoxHeight() As Integer = 25
    ''' <summary>
    ''' Holds the last value any handler stored: the text box text, the selected key or keys joined
    ''' by colons, or the slider number as a string.
    ''' </summary>
    Public ReadOnly Property CurrentText() As String
        Get
            Return inputValue
        End Get
    End Property

    ''' <summary>
    ''' Slider location measured from the canvas corner rather than from Disp.
    ''' </summary>
    Public ReadOnly Property SliderPosition() As Point
        Get
            'スライダー座標
            Return New Point(cSlider.Left - GetDialogLeft(), cSlider.Top - GetDialogTop())
        End Get
    End Property

    Public Property AutoMoveCursor() As Boolean
        Get
            Return moveCursor
        End Get
        Set(ByVal value As Boolean)
            moveCursor = value
        End Set
    End Property
#End Region

#Region "メッセージ表示"
    Public Sub SuppressKey(ByVal e As System.Windows.Forms.KeyEventArgs)
        e.Handled = True
    End Sub
#End Region

#Region "初期化"
    ''' <summary>
    ''' Disp takes the host's client size. Every other control is a hidden child of Disp, so hiding
    ''' Disp hides them all.
    ''' </summary>
    Public Sub New(ByVal dialog As Form)
        Disp = New PictureBox
        With Disp
            Dim bm As Bitmap = MiscTools.CreateBitmap(dialog.ClientSize.Width, dialog.ClientSize.Height)
            .Image = bm
            .Location = New Point(0, 0)
            .Size = New Size(bm.Width, bm.Height)
            .Enabled = True
        End With
        dialog.Controls.Add(Disp)

        lblOK = New Label
        With lblOK
            .BorderStyle = BorderStyle.None
            .BackColor = Color.Transparent
            .TextAlign = ContentAlignment.MiddleCenter
            .Visible = False
        End With
        Disp.Controls.Add(lblOK)

        lblCancel = New Label
        With lblCancel
            .BorderStyle = BorderStyle.None
            .BackColor = Color.Transparent
            .TextAlign = ContentAlignment.MiddleCenter
            .Visible = False
        End With
        Disp.Controls.Add(lblCancel)

        cText = New TextBox
        cText.Visible = False
        Disp.Controls.Add(cText)

        cList = New GridBox
        cList.Visible = False
        Disp.Controls.Add(cList)

        cSlider = New ImageSlider
        cSlider.Visible = False
        Disp.Controls.Add(cSlider)
    End Sub
#End Region

#Region "ダイアログの位置を取得"
    ''' <summary>
    ''' When ListLeft is 0 the canvas is centered. For example, a 1024-wide Disp with an 800 canvas
    ''' gives (1024 - 800) \ 2 = 112. The result is negative if Disp is narrower than the canvas.
    ''' </summary>
    Private Function GetDialogLeft() As Integer
        Dim dn As Integer = ListLeft
        If dn = 0 Then
            'Leftが0の場合、自動計算
            dn = (Me.Disp.Width - CanvasWidth) \ 2
        End If
        Return dn
    End Function
    Private Function GetDialogTop() As Integer
        Dim dn As Integer = ListTop
        If dn = 0 Then
            'Topが0の場合、自動計算
            dn = (Me.Disp.Height - CanvasHeight) \ 2
        End If
        Return dn
    End Function
    Private Function GetDialogLocation() As Point
        Return New Point(GetDialogLeft(), GetDialogTop())
    End Function
#End Region

#Region "ダイアログ操作"
    Private Sub SetOkEnabled(ByVal enabled As Boolean)
        'OKボタンのみ有効にする
        lblOK.Enabled = enabled
    End Sub
    ''' <summary>
    ''' Handed to slider callbacks. It redraws backdrop, messages and items, then sets OK enabled to
    ''' ds.
    ''' </summary>
    Private Sub RedrawWithOk(ByVal items As Collection, ByVal ds As Boolean)
        Using gr As Graphics = Graphics.FromImage(Disp.Image)
            Call DrawBackground(gr)
            Call DrawMessages(gr)
            Call DrawItems(gr, items)
        End Using
        Disp.Refresh()
        'OKボタンのみ有効にする
        lblOK.Enabled = ds
    End Sub
    ''' <summary>
    ''' Handed to list callbacks. The items are drawn after the messages, so they appear over them.
    ''' </summary>
    Private Sub Redraw(ByVal items As Collection)
        Using gr As Graphics = Graphics.FromImage(Disp.Image)
            Call DrawBackground(gr)
            Call DrawMessages(gr)
            Call DrawItems(gr, items)
        End Using
        Disp.Refresh()
    End Sub
    ''' <summary>
    ''' The bitmap is drawn last, at canvas origin plus x,y, so it sits above the items.
    ''' </summary>
    Private Sub RedrawWithImage(ByVal items As Collection, ByVal x As Integer, ByVal y As Integer, ByVal bm As Bitmap)
        Using gr As Graphics = Graphics.FromImage(Disp.Image)
            Call DrawBackground(gr)
            Call DrawMessages(gr)
            Dim edge As Point = GetDialogLocation()
            Call DrawItems(gr, items)
            gr.DrawImage(bm, edge.X + x, edge.Y + y, New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
        End Using
        Disp.Refresh()
    End Sub
    ''' <summary>
    ''' The capture happens only when a source picture is set. Otherwise the earlier background is
    ''' reused.
    ''' </summary>
    Private Sub BeginShow()
        If sourcePicture IsNot Nothing Then
            If background IsNot Nothing Then
                background.Dispose()
            End If
            background = GraphicsHelpers.CaptureControlBitmap(sourcePicture)
        End If
        Using gr As Graphics = Graphics.FromImage(Disp.Image)
            Call DrawBase(gr)
        End Using
        Disp.Refresh()
        Disp.Enabled = True
        Disp.Visible = True
        Disp.BringToFront()
    End Sub
    Private Declare Sub mouse_event Lib "USER32.DLL" Alias "mouse_event" (ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer)
    ''' <summary>
    ''' Blocks the Show method's caller. DoEvents keeps processing UI events, so label and control
    ''' handlers still run, and the loop polls every 100 ms until CloseDialog clears waiting.
    ''' </summary>
    Private Sub WaitForClose()
        waiting = True
        ' Synthesizes a left press and release at the current cursor position before the mouse
        ' capture is released.
        mouse_event(CInt(MOUSEEVENTF_LEFTDOWN), 0, 0, 0, 0)
        mouse_event(CInt(MOUSEEVENTF_LEFTUP), 0, 0, 0, 0)
        MiscTools.ReleaseMouseCapture([Shared].MainForm)
        Select Case state
            Case InteractionState.Idle,
                    InteractionState.ListShown
                Call MoveCursorToOk()
        End Select
        Do
            Application.DoEvents()
            System.Threading.Thread.Sleep(100)
        Loop While waiting
        Disp.Refresh()
    End Sub
    ''' <summary>
    ''' For an 80 by 25 label, the cursor lands 40 and 12 pixels in from the label's top-left corner
    ''' on screen.
    ''' </summary>
    Private Sub MoveCursorToOk()
        'カーソルをフォーカス状態にしたならば
        If AutoMoveCursor Then
            'LabelのClientRectangleのX,Yの位置座標を取得する
            Dim p As Point = Me.lblOK.ClientRectangle.Location
            'スクリーン座標をLabelのClientRectangleのX,Y座標座標に変換する
            Dim sp As Point = Me.lblOK.PointToScreen(p)
            'マウスの位置をLabelの真ん中にする
            sp.X += (Me.lblOK.Width \ 2)
            sp.Y += (Me.lblOK.Height \ 2)
            'マウスカーソルを移動する
            Cursor.Position = sp
        End If
    End Sub
    ''' <summary>
    ''' The labels are not hidden here. They disappear because Disp, their parent, is hidden.
    ''' </summary>
    Private Sub CloseDialog()
        waiting = False
        Disp.Visible = False
        cText.Visible = False
        cList.Visible = False
        cSlider.Visible = False
        RaiseEvent Dismissed()
    End Sub
    'クラス破棄
    Public Sub DisposeResources()
        If background IsNot Nothing Then
            background.Dispose()
        End If
        Disp.Image.Dispose()
        cList.Dispose()
        Disp.Dispose()
        For Each f As Font In {inputFont, cancelFont, okFont}
            If f IsNot Nothing Then f.Dispose()
        Next
        MyBase.Finalize()
    End Sub
#End Region

#Region "ダイアログ描画"
    Private Overloads Sub DrawBase(ByVal e As Graphics)
        Call DrawBackground(e)
        Call DrawMessages(e)
    End Sub

    ''' <summary>
    ''' Copies only a Disp-sized area of the snapshot. The canvas is then tinted black with the
    ''' value 50 and given a 1-pixel border in HighlightColor.
    ''' </summary>
    Private Sub DrawBackground(ByVal e As Graphics)
        '背景をコピー
        e.DrawImage(background, 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), GraphicsUnit.Pixel)
        'ダイアログ背景
        Dim point As Point = GetDialogLocation()
        MiscTools.DrawTintedRectangle(e, point, New Size(CanvasWidth, CanvasHeight), Color.Black, 50)
        MiscTools.DrawBorder(e, point, New Size(CanvasWidth, CanvasHeight), 1, HighlightColor)
    End Sub

    ''' <summary>
    ''' A block whose Left or Top is 0 is drawn at 20 on that axis. Each block's bounds are
    ''' CanvasWidth wide and one font height tall, offset from the canvas corner. The font is
    ''' created per call and disposed afterwards.
    ''' </summary>
    Private Sub DrawMessages(ByVal e As Graphics)
        '選択肢描画
        If messages.Count > 0 Then
            Dim edge As Point = GetDialogLocation()
            Dim font As New Font("MS UI Gothic", InputFontSize)
            For i As Integer = 1 To messages.Count
                Dim ss As GraphicsHelpers.TextBlock = CType(messages(i), GraphicsHelpers.TextBlock)

                Dim x As Integer = ss.Left
                Dim y As Integer = ss.Top
                If x = 0 Then x = 20
                If y = 0 Then y = 20

                Call GraphicsHelpers.DrawMarkupText(e, ss.BuildMarkup(), font, ss.GetOffsetBoundsSized(x + edge.X, y + edge.Y, CanvasWidth, font.Height), TextColor, StringAlignment.Near, True)
                ss = Nothing
            Next
            font.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Items are anchored at the canvas corner unless noted "slider" while a slider is shown. In
    ''' that case the anchor is just below the slider. For example, slider top 350 with height 20
    ''' puts the text at 375.
    ''' </summary>
    Private Sub DrawItems(ByVal e As Graphics, ByVal items As Collection)
        If items.Count > 0 Then
            Dim x As Integer = 0
            Dim y As Integer = 0
            Dim edge As Point = GetDialogLocation()
            For i As Integer = 1 To items.Count
                Dim g As GraphicsHelpers.TextBlock = CType(items(i), GraphicsHelpers.TextBlock)
                x = edge.X
                y = edge.Y
                Select Case g.Note
                    Case "slider"
                        If state = InteractionState.SliderShown Then
                            x = cSlider.Left
                            y = cSlider.Top + SliderHeight + 5  '高さ調整
                        End If
                End Select
                ' The anchor is passed to GetOffsetBounds, and the text is drawn in the color from
                ' GetBackColor.
                Call GraphicsHelpers.DrawMarkupText(e, g.BuildMarkup(), g.GetFont(), g.GetOffsetBounds(x, y), g.GetBackColor(), StringAlignment.Near, True)
                g = Nothing
            Next
        End If
    End Sub
#End Region

#Region "背景画像設定"
    Public Sub SetSourcePicture(ByVal e As PictureBox)
        sourcePicture = e
    End Sub
#End Region

#Region "スライダー位置移動"
    ''' <summary>
    ''' With the defaults on an 800 by 450 canvas, the slider sits 50 in and at 450 - 100 = 350
    ''' down. A width of 0 mirrors the left margin: 800 - 50 * 2 = 700.
    ''' </summary>
    Private Sub LayoutSlider()
        Dim n As Integer = 0
        Dim n2 As Integer = 0
        Dim edge As Point = GetDialogLocation()
        Dim c As ImageSlider = cSlider
        n = SliderLeft + edge.X
        n2 = SliderTop + edge.Y
        If SliderLeft = 0 Then n += 50
        If SliderTop = 0 Then n2 += (CanvasHeight - 100)
        c.Location = New Point(n, n2)
        Dim width As Integer = SliderWidth
        If width = 0 Then width = CanvasWidth - (n - edge.X) * 2
        c.Size = New Size(width, SliderHeight)
        c.Maximum = SliderMax
        c.Minimum = SliderMin
        c.Visible = True
    End Sub
#End Region

#Region "リスト移動"
    ''' <summary>
    ''' Defaults place the list 20 in and 50 down from the canvas corner. MultiSelect switches the
    ''' grid to checkboxes.
    ''' </summary>
    Private Sub LayoutList()
        Dim n As Integer = 0
        Dim n2 As Integer = 0
        Dim edge As Point = GetDialogLocation()
        Dim l As GridBox = cList
        n = ChoiceLeft + edge.X
        n2 = ChoiceTop + edge.Y
        If ChoiceLeft = 0 Then n += 20
        If ChoiceTop = 0 Then n2 += 50
        l.Location = New Point(n, n2)
        l.UseCheckBoxes = MultiSelect
        l.PageRowCount = ChoiceItemHeight
    End Sub
#End Region

    ''' <summary>
    ''' Gives the control a new font of the given size, kept in held, and disposes the font that
    ''' held kept from an earlier layout. DisposeResources disposes the last one.
    ''' </summary>
    Private Sub SetFont(ByVal c As Control, ByRef held As Font, ByVal size As Single)
        Dim oldFont As Font = held
        held = New Font("MS UI Gothic", size)
        c.Font = held
        ' The old font is disposed only after the control holds the new one, so the control never
        ' points at a disposed font.
        If oldFont IsNot Nothing Then oldFont.Dispose()
    End Sub

#Region "テキスト入力"
    ''' <summary>
    ''' The text box is cleared here, and ShowInput fills it afterwards. With defaults on an 800 by
    ''' 450 canvas it sits 20 in, at 225 down, and 800 - 40 = 760 wide.
    ''' </summary>
    Private Sub LayoutTextBox()
        Dim n As Integer = 0
        Dim n2 As Integer = 0
        Dim edge As Point = GetDialogLocation()
        Dim t As TextBox = cText
        t.Visible = True
        SetFont(t, inputFont, InputFontSize)
        t.Text = ""
        n = TextBoxLeft + edge.X
        n2 = TextBoxTop + edge.Y
        If TextBoxLeft = 0 Then n += 20
        If TextBoxTop = 0 Then n2 += CanvasHeight \ 2
        t.Location = New Point(n, n2)
        Dim width As Integer = TextBoxWidth
        If width = 0 Then width = CanvasWidth - (n - edge.X) * 2
        t.Size = New Size(width, TextBoxHeight)
        t.Enabled = True
    End Sub
#End Region

#Region "「はい・いいえ」ボタン"
    ''' <summary>
    ''' With defaults on an 800 by 450 canvas and 80 by 25 labels, Cancel goes to 710, 415. OK goes
    ''' to 800 - 80 - lblCancel.Width - 20, which is 620 when Cancel is 80 wide.
    ''' </summary>
    Private Sub LayoutButtons()
        Dim n As Integer = 0
        Dim n2 As Integer = 0
        Dim edge As Point = GetDialogLocation()
        Dim b As Label = lblCancel
        b.Visible = ShowCancel
        If b.Visible Then
            SetFont(b, cancelFont, LabelFontSize)
            b.Size = New Size(CancelWidth, CancelHeight)
            b.ForeColor = LabelColor
            n = CancelLeft + edge.X
            n2 = CancelTop + edge.Y
            If CancelLeft = 0 Then n += CanvasWidth - b.Width - 10
            If CancelTop = 0 Then n2 += CanvasHeight - b.Height - 10
            b.Location = New Point(n, n2)
            b.Text = CancelText
            b.Enabled = True
        End If
        b = Nothing


        Dim okLabel As Label = lblOK
        With okLabel
            .Visible = True
            .Size = New Size(OkWidth, OkHeight)
            SetFont(okLabel, okFont, LabelFontSize)
            .Text = OkText
            ' OK starts disabled whenever Cancel is shown, and input handlers enable it later.
            ' With no Cancel it is enabled at once.
            .Enabled = False
            .ForeColor = LabelColor
            If lblCancel.Visible = False Then
                .Enabled = True
            End If
            n = OkLeft + edge.X
            n2 = OkTop + edge.Y
            If OkLeft = 0 Then n += CanvasWidth - .Width - lblCancel.Width - 20
            If OkTop = 0 Then n2 += CanvasHeight - .Height - 10
            .Location = New Point(n, n2)
        End With
        okLabel = Nothing
    End Sub
#End Region

#Region "ダイアログ結果"
    Public Function GetResult() As DialogResult
        Return Me.Result
    End Function
#End Region

#Region "メソッド"
    '選択肢表示
    Public Sub ShowList(ByVal items As Collection)
        messages = items
        Call BeginShow()
        Call LayoutButtons()
        lblOK.Enabled = True
        If ShowCancel Then
            state = InteractionState.ListShown
        Else
            state = InteractionState.Idle
        End If
        Call WaitForClose()
    End Sub
    '入力あり
    Public Sub ShowInput(ByVal items As Collection, Optional ByVal ime As ImeMode = ImeMode.On, Optional ByVal txt As String = "", Optional ByVal cf As UiCallbacks.MessageReturnHandler = Nothing)
        messages = items
        ShowCancel = True
        Call BeginShow()
        Call LayoutButtons()
        Call LayoutTextBox()
        state = InteractionState.TextShown
        With cText
            .Text = txt
            .ImeMode = ime
        End With
        If cf IsNot Nothing Then
            currentKind = CallbackKind.TextInput
            callback = cf
        Else
            currentKind = CallbackKind.None
        End If
        cText.Focus()
        Call WaitForClose()
    End Sub
    'リストアップあり
    Public Sub ShowChoice(ByVal items As Collection, ByVal listitems As Collection, ByVal ch As ArrayList, ByVal key As String, ByVal hz As CallbackKind, Optional ByVal cf As UiCallbacks.MessageReturnHandler = Nothing)
        messages = items
        ShowCancel = True
        SearchKey = key
        Call BeginShow()
        Call LayoutButtons()
        Call LayoutList()
        state = InteractionState.ChoiceShown
        currentKind = hz
        Select Case currentKind
            Case CallbackKind.Items, CallbackKind.ItemsWithImage
                If cf IsNot Nothing Then
                    callback = cf
                Else
                    currentKind = CallbackKind.None
                End If
        End Select
        cList.CreateCList(listitems, ch, True)
        Call WaitForClose()
    End Sub
    'スライダーあり
    Public Sub ShowSlider(ByVal items As Collection, ByVal ch As Integer, Optional ByVal cf As UiCallbacks.MessageReturnHandler = Nothing)
        messages = items
        ShowCancel = True
        '黒背景と選択肢を描画
        Call BeginShow()
        Call LayoutButtons()
        Call LayoutSlider()
        state = InteractionState.SliderShown
        If cf IsNot Nothing Then
            currentKind = CallbackKind.SliderInput
            callback = cf
        Else
            currentKind = CallbackKind.None
        End If
        cSlider(True) = ch
        Call WaitForClose()
    End Sub

    Private inputValue As String = ""
#End Region

#Region "コントロールイベント"
    'テキストボックス
    Private Sub cText_TextChanged(ByVal eb As Object, ByVal ea As EventArgs) Handles cText.TextChanged
        inputValue = cText.Text
        If currentKind = CallbackKind.TextInput Then
            callback.Invoke(cText.Text, New UiCallbacks.BoolValueHandler(AddressOf SetOkEnabled))
        Else
            If cText.Text = "" Then
                'OKボタンを無効にする
                lblOK.Enabled = False
            Else
                lblOK.Enabled = True
            End If
        End If
    End Sub

    'はいボタン
    Private Sub lblOK_Click(ByVal eb As Object, ByVal ea As EventArgs) Handles lblOK.Click
    End Sub
    Private Sub lblOK_MouseEnter(ByVal eb As Object, ByVal ea As EventArgs) Handles lblOK.MouseEnter
        lblOK.ForeColor = LabelHoverColor
    End Sub
    Private Sub lblOK_MouseLeave(ByVal eb As Object, ByVal ea As EventArgs) Handles lblOK.MouseLeave
        lblOK.ForeColor = LabelColor
    End Sub
    Private Sub lblOK_MouseClick(ByVal eb As Object, ByVal em As MouseEventArgs) Handles lblOK.MouseClick
        If em.Button = MouseButtons.Left Then
            '左クリック
            Me.Result = DialogResult.OK
            Call CloseDialog()
        End If
    End Sub

    Private Sub lblOK_MouseDown(ByVal eb As Object, ByVal em As MouseEventArgs) Handles lblOK.MouseDown
    End Sub

    'いいえボタン
    Private Sub lblCancel_Click(ByVal eb As Object, ByVal ea As EventArgs) Handles lblCancel.Click
    End Sub
    Private Sub lblCancel_MouseEnter(ByVal eb As Object, ByVal ea As EventArgs) Handles lblCancel.MouseEnter
        lblCancel.ForeColor = LabelHoverColor
    End Sub
    Private Sub lblCancel_MouseLeave(ByVal eb As Object, ByVal ea As EventArgs) Handles lblCancel.MouseLeave
        lblCancel.ForeColor = LabelColor
    End Sub
    Private Sub lblCancel_MouseClick(ByVal eb As Object, ByVal em As MouseEventArgs) Handles lblCancel.MouseClick
        If em.Button = MouseButtons.Left Then
            '左クリック
            Me.Result = DialogResult.Cancel
            Call CloseDialog()
        End If
    End Sub
    Private Sub lblCancel_MouseDown(ByVal eb As Object, ByVal em As MouseEventArgs) Handles lblCancel.MouseDown
    End Sub

    '項目を選んでいる場合
    Private Sub cList_CellHovered(ByVal listNo As Integer, ByVal layer As Integer) Handles cList.CellHovered
        If CBool(Not Me.SearchKey = "") Then
            Dim key As String
            key = Me.cList.GetCellByHeader(listNo, SearchKey) + ":" + ValueSuffix
            Select Case currentKind
                Case CallbackKind.Items
                    callback.Invoke(key, New UiCallbacks.CollectionHandler(AddressOf Redraw))
                Case CallbackKind.ItemsWithImage
                    callback.Invoke(key, New UiCallbacks.ImageDrawHandler(AddressOf RedrawWithImage))
            End Select
        End If
    End Sub
    'フォーカスを移す場合
    Private Sub cList_CellClicked(ByVal listNo As Integer, ByVal layer As Integer) Handles cList.CellClicked
        If CBool(Not Me.SearchKey = "") Then
            inputValue = ""
            'フォーカスを移す場合、文字列を更新する
            If Me.MultiSelect = False Then
                '単一選択の場合
                If Me.cList(listNo) Then
                    inputValue = Me.cList.GetCellByHeader(listNo, SearchKey)
                    lblOK.Enabled = True
                    If moveCursor Then
                        Call MoveCursorToOk()
                    End If
                Else
                    lblOK.Enabled = False
                End If
            Else
                '複数選択の場合
                For i As Integer = 0 To cList.LastRowIndex
                    If cList(i) Then
                        inputValue += (cList.GetCellByHeader(i, SearchKey) + ":")
                    End If
                Next
                If inputValue <> "" Then
                    '末尾のコロンを削る
                    inputValue = inputValue.Substring(0, inputValue.Length - 1)
                    lblOK.Enabled = True
                Else
                    lblOK.Enabled = False
                End If
            End If
        End If
    End Sub
    'リストをキャンセルした場合
    Private Sub cList_RowLeft() Handles cList.RowLeft
        If callback IsNot Nothing Then
            Dim s As String = Me.inputValue
            s += ":" + Me.ValueSuffix
            Select Case currentKind
                Case CallbackKind.Items
                    callback.Invoke(s, New UiCallbacks.CollectionHandler(AddressOf Redraw))
                Case CallbackKind.ItemsWithImage
                    callback.Invoke(s, New UiCallbacks.ImageDrawHandler(AddressOf RedrawWithImage))
            End Select
        End If
    End Sub
    'スライダーの移動時の場合
    Private Sub cSlider_ValueChanged(ByRef num As Integer) Handles cSlider.ValueChanged
        If currentKind = CallbackKind.SliderInput Then
            callback.Invoke(CStr(num), New UiCallbacks.CollectionOkHandler(AddressOf RedrawWithOk))
        Else
            If num = Me.cSlider.Minimum Then
                lblOK.Enabled = False
            Else
                lblOK.Enabled = True
            End If
        End If
        inputValue = CStr(num)
    End Sub

    Private Sub Disp_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Disp.MouseMove
    End Sub

#End Region

    ''' <summary>
    ''' Chooses which redraw or enable delegate the handlers pass to the callback.
    ''' </summary>
    Public Enum CallbackKind As Integer
        None = 0
        Items = 1
        ItemsWithImage = 2
        TextInput = 3
        SliderInput = 4
    End Enum

    ''' <summary>
    ''' Records which input control the current show is using.
    ''' </summary>
    Private Enum InteractionState As Integer
        Idle = 0
        ListShown = 1
        ChoiceShown = 2
        SliderShown = 3
        TextShown = 4
    End Enum

    Public Delegate Sub DismissedHandler()

End Class
