''' <summary>
''' Two PictureBox-derived controls draw themselves by copying the part of the parent PictureBox's
''' Image that lies under them into their own Image and then painting on top of it; two settings
''' classes store groups of values as delimited text. OverlayPictureBox shows a control-sized crop
''' of an active, inactive or hover bitmap depending on UseActiveImage and mouse hover. ImageSlider
''' is a slider with optional arrow buttons: mouse events set m_IsPressed and m_DragZone,
''' RepeatTimer ticks turn those into Value changes, and each real change raises ValueChanged and
''' redraws. Neither control draws anything until its own Image exists, which is created by
''' ImageSize or by a size change. PersistentSettings and PersistentBounds build every
''' BoundedCounter from the same GetData string, write their values joined by semicolons in a fixed
''' field order, and read them back in that same order.
''' </summary>
Public Class OverlayPictureBox
    Inherits PictureBox

    ''' <summary>
    ''' The same (m_SourceX, m_SourceY) offset is used for all three bitmaps, so a region the size
    ''' of the control is copied from the same position in whichever bitmap is currently chosen.
    ''' </summary>
    Private m_ActiveImage As Bitmap
    Private m_HoverImage As Bitmap
    Private m_InactiveImage As Bitmap
    Private m_SourceX As Integer
    Private m_SourceY As Integer

    Private m_Caption As String
    Public Property Caption() As String
        Get
            Return m_Caption
        End Get
        Set(ByVal value As String)
            m_Caption = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses between the active and inactive bitmap in DrawCurrentImage; setting it does not
    ''' redraw, so call Redraw afterwards.
    ''' </summary>
    Private m_UseActiveImage As Boolean
    Public Property UseActiveImage() As Boolean
        Get
            Return m_UseActiveImage
        End Get
        Set(ByVal value As Boolean)
            m_UseActiveImage = value
        End Set
    End Property

    ''' <summary>
    ''' Only the reference is stored, so later edits to the caller's bitmap appear on the next
    ''' redraw; none of the three setters redraws by itself.
    ''' </summary>
    Public Sub SetInactiveImage(ByRef GetImage As Bitmap)
        '非アクティブ時に表示したい画像
        m_InactiveImage = GetImage
    End Sub
    Public Sub SetActiveImage(ByRef GetImage As Bitmap)
        'アクティブ時に表示したい画像
        m_ActiveImage = GetImage
    End Sub
    Public Sub SetHoverImage(ByRef GetImage As Bitmap)
        'オンマウス時に表示したい画像
        m_HoverImage = GetImage
    End Sub
    ''' <summary>
    ''' Takes effect on the next draw, for example the next Redraw or mouse leave; it never repaints
    ''' by itself.
    ''' </summary>
    Public WriteOnly Property SourcePoint() As Point
        Set(ByVal value As Point)
            m_SourceX = value.X
            m_SourceY = value.Y
        End Set
    End Property
    ''' <summary>
    ''' The getter reports the control size, but the setter acts only while no Image exists: the
    ''' first set, e.g. (40, 20), creates a 40x20 Image and resizes the control, and any later set,
    ''' e.g. (60, 30), is ignored.
    ''' </summary>
    Public Property ImageSize() As Size
        Get
            Return Me.Size
        End Get
        Set(ByVal value As Size)
            'Pictureが設定されていないとき
            If IsNothing(Me.Image) = True Then
                Dim buf_bitmap_tra As Bitmap = MiscTools.CreateBitmap(value.Width, value.Height)
                Me.Image = buf_bitmap_tra
                Me.Size = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Call after changing UseActiveImage, a bitmap or SourcePoint, since those setters leave the
    ''' shown image unchanged.
    ''' </summary>
    Public Sub Redraw()
        DrawCurrentImage()
    End Sub

    ''' <summary>
    ''' Order matters: the parent backdrop is drawn first so that transparent pixels of the overlay
    ''' bitmap show what lies beneath, and the crop is drawn over it; with no bitmap for the current
    ''' state, white covers the backdrop.
    ''' </summary>
    Private Sub DrawCurrentImage()

        'Pictureが設定されていないとき
        If IsNothing(Me.Image) = True Then Exit Sub

        Using buf_Graphics As Graphics = Graphics.FromImage(Me.Image)
            Dim ParentPicture As PictureBox = CType(Me.Parent, PictureBox)
            ' The source rectangle uses the control's Left/Top as pixel coordinates in the
            ' parent's Image, which matches the screen only when the parent shows that image at
            ' 1:1 from its top-left corner.
            buf_Graphics.DrawImage(ParentPicture.Image, 0, 0, New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height), GraphicsUnit.Pixel)
            If m_UseActiveImage = True Then
                If IsNothing(m_ActiveImage) = False Then
                    ' With SourcePoint (32, 0) and a 32x32 control, pixels 32..63 across and 0..31
                    ' down of the bitmap are copied to the control's origin.
                    buf_Graphics.DrawImage(CType(m_ActiveImage, Image), 0, 0, New Rectangle(m_SourceX, m_SourceY, Me.Width, Me.Height), GraphicsUnit.Pixel)
                Else
                    buf_Graphics.FillRectangle(Brushes.White, New Rectangle(0, 0, Me.Width, Me.Height))
                End If
            Else
                If IsNothing(m_InactiveImage) = False Then
                    buf_Graphics.DrawImage(CType(m_InactiveImage, Image), 0, 0, New Rectangle(m_SourceX, m_SourceY, Me.Width, Me.Height), GraphicsUnit.Pixel)
                Else
                    buf_Graphics.FillRectangle(Brushes.White, New Rectangle(0, 0, Me.Width, Me.Height))
                End If

            End If

        End Using
        ' Drawing into Image does not repaint the control, so Refresh forces the new pixels on
        ' screen.
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Adding the control to GetForm.Controls makes GetForm its Parent, which the drawing code
    ''' casts to PictureBox; Image is still unset here, so nothing is drawn until ImageSize is set.
    ''' </summary>
    Public Sub New(ByVal GetForm As PictureBox)

        m_SourceX = 0
        m_SourceY = 0

        m_Caption = ""

        '初期設定
        m_UseActiveImage = True

        Me.Name = "PictureBox"
        Me.BackColor = Color.Transparent
        GetForm.Controls.Add(Me)

    End Sub

    ''' <summary>
    ''' The hover crop replaces whichever of the active or inactive bitmaps is shown, regardless of
    ''' m_UseActiveImage; MouseLeave restores the normal one through DrawCurrentImage.
    ''' </summary>
    Private Sub OnMouseEnterHandler(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MouseEnter
        'Pictureが設定されていないとき
        If IsNothing(Me.Image) = True Then Exit Sub

        Using buf_Graphics As Graphics = Graphics.FromImage(Me.Image)
            Dim ParentPicture As PictureBox = CType(Me.Parent, PictureBox)
            buf_Graphics.DrawImage(ParentPicture.Image, 0, 0, New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height), GraphicsUnit.Pixel)

            If IsNothing(m_HoverImage) = False Then
                buf_Graphics.DrawImage(CType(m_HoverImage, Image), 0, 0, New Rectangle(m_SourceX, m_SourceY, Me.Width, Me.Height), GraphicsUnit.Pixel)
            Else
                buf_Graphics.FillRectangle(Brushes.White, New Rectangle(0, 0, Me.Width, Me.Height))
            End If
        End Using
        Me.Refresh()
    End Sub

    Private Sub OnMouseLeaveHandler(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MouseLeave
        DrawCurrentImage()
    End Sub

End Class
''' <summary>
''' Min/Max-bounded integer slider drawn into its own Image; appearance and step setters do not
''' repaint, so call Redraw after changing them.
''' </summary>
Public Class ImageSlider
    Inherits PictureBox

    ''' <summary>
    ''' Handlers receive the value after it has been clamped into Minimum..Maximum.
    ''' </summary>
    Public Delegate Sub ValueChangedHandler(ByRef Value As Integer)
    Public Event ValueChanged As ValueChangedHandler

    ''' <summary>
    ''' Started on mouse down and stopped on mouse up, on mouse leave, or when StepTowards reaches
    ''' its target; what each tick does depends on m_DragZone.
    ''' </summary>
    Private WithEvents RepeatTimer As Timer
    '内部状態キャッシュ用定数
    Private Enum DragZone
        None = 1
        LeftArrow = 2
        RightArrow = 3
        Track = 4
    End Enum

    Public Sub New()
        MyBase.New()

        '初期値設定
        'スクロールバーのカーソル位置の値
        m_DragZone = DragZone.None

        m_Maximum = 100
        m_Minimum = 0

        m_Value = 0

        'スクロールバーの背景色
        m_TrackColor = Color.White
        'スクロールバーの枠の色
        m_BorderColor = Color.Black

        'スクロールバーの外幅
        m_CornerRadius = 50
        'スクロールバー左ボタンの幅
        m_ThumbWidth = 20
        'スクロールバーのつまみの幅
        m_IndicatorWidth = 20

        'スクロールバーにボタンが付加されているか
        m_ShowThumbs = True

        'スクロールバーのボタンの背景色
        m_ThumbColor = Color.Green

        'スクロールバーのボタンを押したときの加算幅の初期値
        m_SmallStep = 1

        'スクロールバーの移動幅の初期値
        m_LargeStep = 10

        'スクロールバーを押しているかのフラグの初期化
        m_IsPressed = False

        'スクロールバーのボタンにマウスが乗った時の色
        m_ArrowColor = Color.Aqua
        'スクロールバーのつまみが移動している量
        m_ThumbOffset = 0
        'スクロールバーのつまみの色
        m_ProgressColor = Color.Gold
        'スクロールバーのつまみの見た目の位置の初期値
        m_ThumbDisplayPosition = 0

        Me.Name = "PictureBox"

        RepeatTimer = New Timer()
        With RepeatTimer
            ' At 100 ms, holding an arrow with the default SmallStep of 1 changes Value by about
            ' 10 per second; mouse down itself changes nothing, and the first step comes on the
            ' first tick.
            .Interval = 100
            .Enabled = False
        End With

    End Sub

    'スクロールバーの背景色
    Private m_TrackColor As Color
    Public Property TrackColor() As Color
        Get
            Return m_TrackColor
        End Get
        Set(ByVal value As Color)
            m_TrackColor = value
        End Set
    End Property
    'スクロールバーの枠の色
    Private m_BorderColor As Color
    Public Property BorderColor() As Color
        Get
            Return m_BorderColor
        End Get
        Set(ByVal value As Color)
            m_BorderColor = value
        End Set
    End Property
    'スクロールバーの外幅
    Private m_CornerRadius As Integer
    Public Property CornerRadius() As Integer
        Get
            Return m_CornerRadius
        End Get
        Set(ByVal Value As Integer)
            m_CornerRadius = Value
        End Set
    End Property
    'スクロールバー左ボタンの幅
    Private m_ThumbWidth As Integer
    ''' <summary>
    ''' Width of each arrow button at both ends; TrackStart, TrackLength, GetDragZone and the
    ''' drawing all depend on it.
    ''' </summary>
    Public Property ThumbWidth() As Integer
        Get
            Return m_ThumbWidth
        End Get
        Set(ByVal Value As Integer)
            m_ThumbWidth = Value
        End Set
    End Property
    'スクロールバーのつまみの幅
    Private m_IndicatorWidth As Integer
    Public Property IndicatorWidth() As Integer
        Get
            Return m_IndicatorWidth
        End Get
        Set(ByVal Value As Integer)
            m_IndicatorWidth = Value
        End Set
    End Property
    'スクロールバーにボタンが付加されているかを表すプロパティ
    Private m_ShowThumbs As Boolean
    Public Property ShowThumbs() As Boolean
        Get
            Return m_ShowThumbs
        End Get
        Set(ByVal value As Boolean)
            m_ShowThumbs = value
        End Set
    End Property
    'スクロールバーのボタンの背景色
    Private m_ThumbColor As Color
    Public Property ThumbColor() As Color
        Get
            Return m_ThumbColor
        End Get
        Set(ByVal value As Color)
            m_ThumbColor = value
        End Set
    End Property
    'スクロールバーのボタンを押したときの加算幅
    Private m_SmallStep As Integer
    Public Property SmallStep() As Integer
        Get
            Return m_SmallStep
        End Get
        Set(ByVal value As Integer)
            m_SmallStep = value
        End Set
    End Property
    'スクロールバーの移動幅
    Private m_LargeStep As Integer
    Public Property LargeStep() As Integer
        Get
            Return m_LargeStep
        End Get
        Set(ByVal value As Integer)
            m_LargeStep = value
        End Set
    End Property
    'スクロールバーを押しているかのフラグ
    Private m_IsPressed As Boolean
    'スクロールバーのボタンにマウスが乗った時の色
    Private m_ArrowColor As Color
    Public Property ArrowColor() As Color
        Get
            Return m_ArrowColor
        End Get
        Set(ByVal value As Color)
            m_ArrowColor = value
        End Set
    End Property
    'スクロールバーのつまみが移動している量
    Private m_ThumbOffset As Integer
    'スクロールバーのつまみの色
    Private m_ProgressColor As Color
    Public Property ProgressColor() As Color
        Get
            Return m_ProgressColor
        End Get
        Set(ByVal value As Color)
            m_ProgressColor = value
        End Set
    End Property
    'スクロールバーのつまみの見た目の位置
    Private m_ThumbDisplayPosition As Integer
    '内部状態キャッシュ
    Private m_DragZone As DragZone
    '値の最大値
    Private m_Maximum As Integer
    ''' <summary>
    ''' A new Maximum is accepted only if it is strictly above Minimum, which keeps the divisor
    ''' Maximum - Minimum + 1 at 2 or more; e.g. Minimum 0 and Value 80, setting 50 leaves Value 50
    ''' without raising ValueChanged, while setting 0 is ignored but still redraws.
    ''' </summary>
    Public Property Maximum() As Integer
        Get
            Return m_Maximum
        End Get
        Set(ByVal Value As Integer)
            '入力制御
            If m_Minimum < Value Then
                m_Maximum = Value
                If m_Value > m_Maximum Then
                    'スクロールバーのつまみの位置が現在もっている値の最大値より高い場合、値を合わせる
                    m_Value = m_Maximum
                End If
            End If
            Coリフレッシュ画像()
        End Set
    End Property
    '値の最小値
    Private m_Minimum As Integer
    ''' <summary>
    ''' Mirrors Maximum: a Minimum at or above Maximum is ignored, and a Value below the new Minimum
    ''' is raised to it silently.
    ''' </summary>
    Public Property Minimum() As Integer
        Get
            Return m_Minimum
        End Get
        Set(ByVal Value As Integer)
            '入力制御
            If m_Maximum > Value Then
                m_Minimum = Value
                If m_Value < m_Minimum Then
                    'スクロールバーのつまみの位置が現在もっている値の最小値より低い場合、値を合わせる
                    m_Value = m_Minimum
                End If
            End If
            Coリフレッシュ画像()
        End Set
    End Property
    '値
    Private m_Value As Integer
    ''' <summary>
    ''' Default indexed property: slider(True) = x raises ValueChanged and redraws even when the
    ''' clamped value equals the old one, while slider(False) = x does so only on a real change.
    ''' E.g. Maximum 100, Value 100, slider(False) = 150 clamps to 100 and does nothing else. Every
    ''' internal caller passes False, and the getter ignores the argument.
    ''' </summary>
    Default Public Property Value(ByVal RaiseEventForSameValue As Boolean) As Integer
        Get
            Return m_Value
        End Get
        Set(ByVal Value As Integer)
            'スクロールバーのつまみの位置の値をいったん格納
            Dim buf_三項演算用変数1 As Integer = m_Value

            If m_Minimum > Value Then
                '指定された値がスクロールバーの最小値より低い場合
                'スクロールバーの値にスクロールバーの最小値を格納
                m_Value = m_Minimum
            ElseIf m_Maximum < Value Then
                '指定された値がスクロールバーの最大値より高い場合
                'スクロールバーの値にスクロールバーの最大値を格納
                m_Value = m_Maximum
            Else
                'スクロールバーの値に指定された値を格納
                m_Value = Value
            End If

            If buf_三項演算用変数1 <> m_Value Then
                '値が変化した場合
                RaiseEvent ValueChanged(m_Value)
                Coリフレッシュ画像()
            Else
                '値は変わらないが、つまみが移動した場合も反映する
                If RaiseEventForSameValue = True Then
                    RaiseEvent ValueChanged(m_Value)
                    Coリフレッシュ画像()
                End If
            End If
        End Set
    End Property
    '内部処理
    'スクロールバーのつまみの実位置 X 
    Private ReadOnly Property TrackStart() As Integer
        Get
            Dim bufスクロールバー位置 As Integer = 1

            If m_ShowThumbs = True Then
                'ボタンが存在する場合
                bufスクロールバー位置 += m_ThumbWidth
            End If

            Return bufスクロールバー位置

        End Get
    End Property
    'スクロールバーの目盛り幅
    Private ReadOnly Property TrackLength() As Integer
        Get
            Dim bufスクロールバー位置 As Integer = Me.Width - 2 - m_IndicatorWidth

            If m_ShowThumbs = True Then
                'ボタンが存在する場合
                bufスクロールバー位置 -= (m_ThumbWidth * 2)
            End If

            Return bufスクロールバー位置

        End Get
    End Property

    Private Sub Coリフレッシュ画像()
        ' Graphics.FromImage needs Me.Image, which this class only creates in the SizeChanged
        ' handler. Setting Maximum, Minimum or Value before the first size change skips the
        ' redraw here.
        If IsNothing(Me.Image) = True Then Exit Sub
        ' Layers are drawn back to front: parent backdrop, frame, track background, arrow buttons,
        ' indicator, then the highlight on the hovered arrow.
        Using buf_Graphics As Graphics = Graphics.FromImage(Me.Image)
            Dim ParentPicture As PictureBox

            ' Without a parent the backdrop copy is skipped and the rest is drawn over whatever
            ' the Image held before.
            If Me.Parent IsNot Nothing Then
                ParentPicture = CType(Me.Parent, PictureBox)
                buf_Graphics.DrawImage(ParentPicture.Image, 0, 0, New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height), GraphicsUnit.Pixel)
            End If

            'スクロールバー枠
            MiscTools.DrawTintedRectangle(buf_Graphics, New Point(Me.Left, Me.Top), Me.Size, m_BorderColor, m_CornerRadius)

            If m_ShowThumbs = False Then
                'スクロールバー背景
                MiscTools.DrawBorder(buf_Graphics, New Rectangle(0, 0, Me.Width, Me.Height), 1, m_TrackColor)

            Else
                'スクロールバー背景
                MiscTools.DrawBorder(buf_Graphics, New Rectangle(m_ThumbWidth, 0, Me.Width - m_ThumbWidth * 2, Me.Height), 1, m_TrackColor)

                'スクロールバー左へボタン
                Dim arrowBrush As SolidBrush = New SolidBrush(m_ThumbColor)
                Dim arrowPoints() As Point = {New Point(m_ThumbWidth \ 5, Me.Height \ 2), _
                                      New Point(m_ThumbWidth \ 5 * 4, Me.Height \ 5), _
                                      New Point(m_ThumbWidth \ 5 * 4, Me.Height \ 5 * 4)}
                buf_Graphics.FillPolygon(arrowBrush, arrowPoints, System.Drawing.Drawing2D.FillMode.Winding)

                'スクロールバー右へボタン
                Dim bufボタン位置 As Integer = Me.Width - m_ThumbWidth
                Dim bufポイント() As Point = {New Point(bufボタン位置 + m_ThumbWidth \ 5, Me.Height \ 5), _
                                              New Point(bufボタン位置 + m_ThumbWidth \ 5, Me.Height \ 5 * 4), _
                                              New Point(bufボタン位置 + m_ThumbWidth \ 5 * 4, Me.Height \ 2)}
                buf_Graphics.FillPolygon(arrowBrush, bufポイント, System.Drawing.Drawing2D.FillMode.Winding)

                arrowBrush.Dispose()

            End If

            'スクロールバーのカーソル
            Dim cursorX As Integer = CInt(Fix(((TrackLength / (m_Maximum - m_Minimum + 1)) * (m_Value - m_Minimum)) + TrackStart))
            ' Pins the ends exactly: Value 100 would otherwise compute 136.6 + 21 = 157 and stop
            ' two pixels short of the end at 159.
            If m_Value = m_Minimum Then
                cursorX = TrackStart
            ElseIf m_Value = m_Maximum Then
                cursorX = TrackStart + TrackLength
            End If

            Dim sb As SolidBrush = New SolidBrush(m_ProgressColor)
            buf_Graphics.FillRectangle(sb, New Rectangle(cursorX, 1, m_IndicatorWidth, Me.Height - 2))
            sb.Dispose()

            ' m_DragZone is only ever an arrow when buttons are shown, so without buttons no
            ' highlight is drawn.
            If m_DragZone = DragZone.LeftArrow Then
                MiscTools.DrawBorder(buf_Graphics, New Rectangle(0, 0, m_ThumbWidth, Me.Height), 1, m_ArrowColor)

            ElseIf m_DragZone = DragZone.RightArrow Then
                MiscTools.DrawBorder(buf_Graphics, New Rectangle(TrackStart + TrackLength + m_ThumbWidth + 1, 0, m_ThumbWidth, Me.Height), 1, m_ArrowColor)

            End If

        End Using
        Me.Refresh()
    End Sub

    Public Sub Redraw()
        Coリフレッシュ画像()
    End Sub

    'マウスのX座標をスクロールバーの内部状態に変換する。
    Private Function GetDragZone(ByVal argX座標 As Integer) As DragZone

        Dim astrスクロールバーの状態 As DragZone = DragZone.None

        If m_ShowThumbs = True Then

            If argX座標 < m_ThumbWidth Then
                'スクロールバーの縮小ボタンの上にマウスが存在する場合
                astrスクロールバーの状態 = DragZone.LeftArrow

            ElseIf argX座標 > Me.Width - m_ThumbWidth Then
                'スクロールバーの拡大ボタンの上にマウスが存在する場合
                astrスクロールバーの状態 = DragZone.RightArrow
            Else
                'マウスはスクロールバーの目盛りの範囲内に存在する場合

                astrスクロールバーの状態 = DragZone.Track
            End If

        Else
            'マウスはスクロールバーの目盛りの範囲内に存在する場合

            astrスクロールバーの状態 = DragZone.Track
        End If

        Return astrスクロールバーの状態

    End Function

    ''' <summary>
    ''' Inverse of the indicator mapping, treating x as the indicator's left edge: x = 89 gives (89
    ''' - 21) / 1.366 ≈ 49.8, truncated to 49. The result is not clamped here; x = 0 gives -15,
    ''' which the Value setter raises to Minimum.
    ''' </summary>
    Private Function XToValue(ByVal argX座標 As Integer) As Integer

        Dim retスクロールバーの値 As Integer = Fix((argX座標 - TrackStart) / (TrackLength / (m_Maximum - m_Minimum + 1))) + m_Minimum
        Return retスクロールバーの値
    End Function

    ''' <summary>
    ''' Moves Value one LargeStep toward the target per tick and, once the target is within
    ''' LargeStep, jumps to it and stops the timer. Value 10, LargeStep 10, target 35: 20, 30, then
    ''' 35 and stop. Value 50, target 25: 40, 30, then 25 and stop. A target equal to Value takes
    ''' the downward branch and just stops the timer.
    ''' </summary>
    Private Sub StepTowards(ByVal arg押している場所の値 As Integer)

        If arg押している場所の値 > m_Value Then
            'arg押している場所の値がバーの現在の位置より大きい場合

            If arg押している場所の値 > m_Value + m_LargeStep Then
                '現在の位置から目的地までの距離がバーの移動幅より大きい場合
                Value(False) += m_LargeStep
            Else
                Value(False) = arg押している場所の値
                RepeatTimer.Enabled = False

            End If

        Else
            'arg押している場所の値がバーの現在の位置より小さい場合

            If arg押している場所の値 > m_Value - m_LargeStep Then
                '現在の位置から目的地までの距離がバーの移動幅よりが小さい場合
                Value(False) = arg押している場所の値
                RepeatTimer.Enabled = False

            Else
                Value(False) = m_Value - m_LargeStep
            End If

        End If

    End Sub

    ''' <summary>
    ''' Any mouse button starts the press; the value first changes on the timer's first tick or on
    ''' the next move.
    ''' </summary>
    Private Sub OnMouseDownHandler(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown

        'スクロールバーを押しているフラグを設定
        m_IsPressed = True

        'タイマー処理を開始
        RepeatTimer.Enabled = True

    End Sub

    ''' <summary>
    ''' While pressed, moving maps the pointer X straight to a value, whatever zone the press
    ''' started in, while the still-running timer keeps applying its own zone action on each tick.
    ''' </summary>
    Private Sub OnMouseMoveHandler(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove

        If m_IsPressed = True Then
            'スクロールバーを押している場合
            Dim aryVal As Integer
            ' Same formula as XToValue; an out-of-range result is clamped by the Value setter.
            aryVal = Fix((e.X - TrackStart) / (TrackLength / (m_Maximum - m_Minimum + 1))) + m_Minimum
            Value(False) = aryVal
        Else
            Dim astrスクロールバーの状態 As DragZone = GetDragZone(e.X)
            ' Redraws only when the zone changes, so ordinary moves inside one zone cost no
            ' repaint.
            If astrスクロールバーの状態 <> m_DragZone Then
                m_DragZone = astrスクロールバーの状態
                Coリフレッシュ画像()
            End If
        End If

    End Sub

    Private Sub OnMouseUpHandler(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp

        RepeatTimer.Enabled = False

        'スクロールバーを押しているフラグを解除
        m_IsPressed = False

    End Sub

    ''' <summary>
    ''' One SmallStep per wheel event whatever the magnitude of Delta: -240 lowers Value by
    ''' SmallStep just as -120 does. Wheel input is ignored while pressed.
    ''' </summary>
    Private Sub OnMouseWheelHandler(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseWheel
        If m_IsPressed = False Then
            Dim aryVal As Integer
            If e.Delta < 0 Then
                aryVal = m_Value - m_SmallStep
                Value(False) = aryVal
            Else
                aryVal = m_Value + m_SmallStep
                Value(False) = aryVal
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clearing the zone removes the arrow highlight on the redraw, and stopping the timer ends any
    ''' repeat when the pointer leaves.
    ''' </summary>
    Private Sub OnMouseLeaveHandler(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MouseLeave
        m_DragZone = DragZone.None
        RepeatTimer.Enabled = False
        Coリフレッシュ画像()
    End Sub

    ''' <summary>
    ''' Track zone: each tick reads the pointer again, so holding the button moves the indicator
    ''' toward the pointer in LargeStep jumps even as the pointer moves; arrow zones step SmallStep
    ''' per tick, and None does nothing.
    ''' </summary>
    Private Sub RepeatTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles RepeatTimer.Tick

        Select Case m_DragZone
            Case DragZone.Track
                ' Cursor.Position is in screen coordinates; PointToClient converts it to the
                ' control's own coordinates that XToValue expects.
                Dim mp As Point = Me.PointToClient(Cursor.Position)
                Dim スクロールバーの値 As Integer = XToValue(mp.X)
                StepTowards(スクロールバーの値)

            Case DragZone.LeftArrow
                Value(False) -= m_SmallStep
            Case DragZone.RightArrow
                Value(False) += m_SmallStep
        End Select

    End Sub

    'サイズが変更された際に、サイズを反映
    Private Sub OnSizeChangedHandler(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SizeChanged

        ' The current Image is handed to GraphicsHelpers.ReleaseImage before a new bitmap of the
        ' new size replaces it; a zero width or height makes the Bitmap constructor throw.
        GraphicsHelpers.ReleaseImage(Me)
        Dim buf_bitmap_tra As New Bitmap(Me.Width, Me.Height)
        'SetResolutionメソッドは必須
        buf_bitmap_tra.SetResolution(96.012F, 96.012F)
        Me.Image = CType(buf_bitmap_tra, Image)

        ' This is the first point where the slider can draw, since Image is created only here.
        Coリフレッシュ画像()

    End Sub

End Class

''' <summary>
''' Seven BoundedCounter fields; the three Boolean properties store 1 for True and 0 for False, and
''' any stored value other than 1 reads as False.
''' </summary>
Public Class PersistentSettings
    Private m_Offset As BoundedCounter
    Public Property Offset() As Integer
        Get
            Return m_Offset.GetValue
        End Get
        Set(ByVal Value As Integer)
            m_Offset.SetValue(Value)
        End Set
    End Property

    Private m_Visible As BoundedCounter
    ''' <summary>
    ''' A loaded value such as 2 reads back as False here even though it is nonzero.
    ''' </summary>
    Public Property Visible() As Boolean
        Get
            If m_Visible.GetValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                m_Visible.SetValue(1)
            Else
                m_Visible.SetValue(0)
            End If
        End Set
    End Property

    Private m_LowerBound As BoundedCounter
    Public Property LowerBound() As Integer
        Get
            Return m_LowerBound.GetValue
        End Get
        Set(ByVal Value As Integer)
            m_LowerBound.SetValue(Value)
        End Set
    End Property

    Private m_UpperBound As BoundedCounter
    Public Property UpperBound() As Integer
        Get
            Return m_UpperBound.GetValue
        End Get
        Set(ByVal Value As Integer)
            m_UpperBound.SetValue(Value)
        End Set
    End Property
    Public Sub AddToUpperBound(ByVal Value As Integer)
        m_UpperBound.Increment(Value)
    End Sub
    Public Sub SubtractFromUpperBound(ByVal Value As Integer)
        m_UpperBound.Decrement(Value)
    End Sub

    Private m_Step As BoundedCounter
    Public Property [Step]() As Integer
        Get
            Return m_Step.GetValue
        End Get
        Set(ByVal Value As Integer)
            m_Step.SetValue(Value)
        End Set
    End Property
    Public Sub AddToStep(ByVal Value As Integer)
        m_Step.Increment(Value)
    End Sub
    Public Sub SubtractFromStep(ByVal Value As Integer)
        m_Step.Decrement(Value)
    End Sub

    Private m_AutoRepeat As BoundedCounter
    Public Property AutoRepeat() As Boolean
        Get
            If m_AutoRepeat.GetValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                m_AutoRepeat.SetValue(1)
            Else
                m_AutoRepeat.SetValue(0)
            End If
        End Set
    End Property

    Private m_Snap As BoundedCounter
    Public Property Snap() As Boolean
        Get
            If m_Snap.GetValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                m_Snap.SetValue(1)
            Else
                m_Snap.SetValue(0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' All seven counters are built from the same GetData, 0 and ""; both constructors call this
    ''' before anything else, because every property dereferences its counter.
    ''' </summary>
    Private Sub InitializeCounters(ByRef GetData As String)

        m_Offset = New BoundedCounter(GetData, 0, "")
        m_Visible = New BoundedCounter(GetData, 0, "")
        m_LowerBound = New BoundedCounter(GetData, 0, "")
        m_UpperBound = New BoundedCounter(GetData, 0, "")
        m_Step = New BoundedCounter(GetData, 0, "")
        m_AutoRepeat = New BoundedCounter(GetData, 0, "")
        m_Snap = New BoundedCounter(GetData, 0, "")

    End Sub

    Public Sub New(ByRef GetData As String)
        InitializeCounters(GetData)
    End Sub

    ''' <summary>
    ''' Fixed order Offset;Visible;LowerBound;UpperBound;Step;AutoRepeat;Snap, e.g.
    ''' "0;1;0;100;5;0;1"; the parsing constructor reads fields by this same position, so both must
    ''' change together.
    ''' </summary>
    Public Function Serialize() As String
        Return Join(New String() { _
                    m_Offset.GetValue, _
                    m_Visible.GetValue, _
                    m_LowerBound.GetValue, _
                    m_UpperBound.GetValue, _
                    m_Step.GetValue, _
                    m_AutoRepeat.GetValue, _
                    m_Snap.GetValue}, _
                    ";")
    End Function
    ''' <summary>
    ''' Split always yields at least one element, so the first field is always read; a non-numeric
    ''' field such as "" makes CInt throw. Missing trailing fields leave those counters as created:
    ''' "3;1" sets only Offset and Visible, and any fields past the seventh are ignored.
    ''' </summary>
    Public Sub New(ByRef GetData As String, ByVal Source As String)


        InitializeCounters(GetData)

        Dim buf_Array() As String = Source.Split(";"c)
        If UBound(buf_Array) >= 0 Then
            m_Offset.SetValue(CInt(buf_Array(0)))
        End If
        If UBound(buf_Array) >= 1 Then
            m_Visible.SetValue(CInt(buf_Array(1)))
        End If
        If UBound(buf_Array) >= 2 Then
            m_LowerBound.SetValue(CInt(buf_Array(2)))
        End If
        If UBound(buf_Array) >= 3 Then
            m_UpperBound.SetValue(CInt(buf_Array(3)))
        End If
        If UBound(buf_Array) >= 4 Then
            m_Step.SetValue(CInt(buf_Array(4)))
        End If
        If UBound(buf_Array) >= 5 Then
            m_AutoRepeat.SetValue(CInt(buf_Array(5)))
        End If
        If UBound(buf_Array) >= 6 Then
            m_Snap.SetValue(CInt(buf_Array(6)))
        End If
    End Sub
End Class

''' <summary>
''' Four BoundedCounter fields following the same build, write and read pattern as
''' PersistentSettings.
''' </summary>
Public Class PersistentBounds
    Private m_Left As BoundedCounter
    Public Property Left() As Integer
        Get
            Return m_Left.GetValue
        End Get
        Set(ByVal Value As Integer)
            m_Left.SetValue(Value)
        End Set
    End Property
    Private m_Top As BoundedCounter
    Public Property Top() As Integer
        Get
            Return m_Top.GetValue
        End Get
        Set(ByVal Value As Integer)
            m_Top.SetValue(Value)
        End Set
    End Property
    Private m_Width As BoundedCounter
    Public Property Width() As Integer
        Get
            Return m_Width.GetValue
        End Get
        Set(ByVal Value As Integer)
            m_Width.SetValue(Value)
        End Set
    End Property
    Private m_Height As BoundedCounter
    Public Property Height() As Integer
        Get
            Return m_Height.GetValue
        End Get
        Set(ByVal Value As Integer)
            m_Height.SetValue(Value)
        End Set
    End Property

    Private Sub InitializeCounters(ByRef GetData As String)

        m_Left = New BoundedCounter(GetData, 0, "")
        m_Top = New BoundedCounter(GetData, 0, "")
        m_Width = New BoundedCounter(GetData, 0, "")
        m_Height = New BoundedCounter(GetData, 0, "")

    End Sub

    Public Sub New(ByRef GetData As String)
        InitializeCounters(GetData)
    End Sub

    Public Function Serialize() As String
        ' Order Left;Top;Width;Height, e.g. "10;20;300;200", matching the positions the parsing
        ' constructor reads.
        Return Join(New String() {m_Left.GetValue, m_Top.GetValue, m_Width.GetValue, m_Height.GetValue}, ";")
    End Function
    ''' <summary>
    ''' As in PersistentSettings, fewer than four fields leave the rest as created and a non-numeric
    ''' field makes CInt throw.
    ''' </summary>
    Public Sub New(ByRef GetData As String, ByVal Source As String)


        InitializeCounters(GetData)

        Dim buf_Array() As String = Source.Split(";"c)
        If UBound(buf_Array) >= 0 Then
            m_Left.SetValue(CInt(buf_Array(0)))
        End If
        If UBound(buf_Array) >= 1 Then
            m_Top.SetValue(CInt(buf_Array(1)))
        End If
        If UBound(buf_Array) >= 2 Then
            m_Width.SetValue(CInt(buf_Array(2)))
        End If
        If UBound(buf_Array) >= 3 Then
            m_Height.SetValue(CInt(buf_Array(3)))
        End If
    End Sub
End Class
