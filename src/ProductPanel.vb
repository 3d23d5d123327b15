' Draws one clickable panel onto a PictureBox and turns the box's mouse events into panel events
' that carry the panel's Index. The owner sets Left, Top, Width, Height and Index, calls Draw with
' a SixCounterSet to display, and listens for the hover and click events. Because the box is held
' WithEvents, each instance receives every move and click on it and filters them by its own
' rectangle. Draw and the click handler place the three buttons with the same formula, so the two
' must change together.
Option Strict On
Option Explicit On

Public Class ProductPanel
    ''' <summary>
    ''' Assigning this field in the constructor is what attaches the MouseMove and MouseClick
    ''' handlers below.
    ''' </summary>
    Private WithEvents Frame As PictureBox

    '     @@@@@@     マウスイベント    @@@@@@
    Public Delegate Sub HoverEnteredHandler(ByVal Index As Integer)
    Public Delegate Sub HoverLeftHandler(ByVal Index As Integer)
    Public Delegate Sub ThirdActionHandler(ByVal Index As Integer)
    Public Delegate Sub BodyClickHandler(ByVal Index As Integer)
    Public Delegate Sub FirstActionHandler(ByVal Index As Integer)
    Public Delegate Sub SecondActionHandler(ByVal Index As Integer)

    Public Event HoverEntered As HoverEnteredHandler
    Public Event HoverLeft As HoverLeftHandler
    Public Event ThirdActionClicked As ThirdActionHandler
    Public Event FirstActionClicked As FirstActionHandler
    Public Event SecondActionClicked As SecondActionHandler
    Public Event BodyClicked As BodyClickHandler

    Private Const DrawWidth As Integer = 25
    Private Const DrawHeight As Integer = 25
    ''' <summary>
    ''' The hit tests also use a literal 25 for button width and height, so these constants must
    ''' change in step with them.
    ''' </summary>
    Private Const ButtonSizeWidth As Integer = 25
    Private Const ButtonSizeHeight As Integer = 25
    ''' <summary>
    ''' The gap before the third button comes out to the same 5 pixels through the literal 10 in
    ''' ButtonTop + ButtonSizeWidth * 2 + 10.
    ''' </summary>
    Private Const ButtonPitch As Integer = 5
    Private _left As Integer
    Private _top As Integer
    Private _width As Integer
    Private _height As Integer
    Private _index As Integer
    Private _normalColor As Color = Color.White
    Private _hoverColor As Color = Color.Aqua
    ''' <summary>
    ''' Only Frame_MouseMove changes this; Draw uses it to pick the outline colour, and the click
    ''' handler uses it to decide body clicks.
    ''' </summary>
    Private _isHovered As Boolean = False

    Public Sub Draw(ByRef Canvas As Graphics, ByVal DisplayData As SixCounterSet, TurnRate As Integer)
        Dim drawPen As Pen

        ' The outline is the panel rectangle itself, drawn in HoverColor while the pointer is
        ' inside and in NormalColor otherwise; the pen is disposed right after use.
        If IsHovered = False Then
            drawPen = New Pen(Me.NormalColor)
            Canvas.DrawRectangle(drawPen, New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height))
        Else
            drawPen = New Pen(Me.HoverColor)
            Canvas.DrawRectangle(drawPen, New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height))
        End If
        drawPen.Dispose()

        Call MiscTools.DrawTextWithOutline(Canvas, CStr(Index), UiFonts.UiFont14, 2, Left, Top, 30, 30, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)

        ' An x coordinate that puts the three 25-pixel buttons at the right edge. For Left 10 and
        ' Width 400 it is 325, so the buttons span 325–350, 355–380 and 385–410, and the last one
        ' ends at Left + Width.
        Dim ButtonTop As Integer = _left + _width - ButtonSizeWidth - ButtonSizeWidth - ButtonSizeWidth - 10

        Call MiscTools.DrawTextWithOutline(Canvas, "←", UiFonts.UiFont14, 2, ButtonTop, Top, 25, 25, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
        Call MiscTools.DrawTextWithOutline(Canvas, "→", UiFonts.UiFont14, 2, ButtonTop + ButtonSizeWidth + ButtonPitch, Top, 25, 25, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
        Call MiscTools.DrawTextWithOutline(Canvas, "×", UiFonts.UiFont14, 2, ButtonTop + ButtonSizeWidth * 2 + 10, Top, 25, 25, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)

        With DisplayData
            ' When Counter2 is 0, only the fixed label is drawn. Any other value becomes the key
            ' passed to FindFaction, FormatCode, GetItemName, GetProductionCost and GetCount
            ' below.
            If .Counter2 = 0 Then
                '予約なし
                Call MiscTools.DrawTextWithOutline(Canvas, "予約なし", UiFonts.UiFont14, 0, Left + 56, Top, 200, 30, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
            Else
                Dim rs As ItemRecord
                ' The record returned here supplies Value3 and Value4 for the text lines that
                ' follow.
                rs = [Shared].Events.FindFaction(.Counter2)

                '↓Bitmap
                Canvas.DrawImage(CType([Shared].Images.Get("枠特産品"), Image), _left, _top + _height - 56, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                '↓Bitmap
                Canvas.DrawImage(CType([Shared].Images.Get([Shared].Stats.FormatCode(.Counter2)), Image), _left + 3, _top + _height - 56 + 3, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)

                Call MiscTools.DrawTextWithOutline(Canvas, [Shared].Stats.GetItemName(.Counter2) & "(" & rs.Value3 & "個)を" & .Counter5 & "セット", UiFonts.UiFont14, 0, Left + 56, Top, 300, 30, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)

                Dim strText As String = ""
                ' If Counter3 is above zero, the first status prefix is used; if it is zero or
                ' below, the second.
                If .Counter3 > 0 Then
                    strText = "生産中 "
                Else
                    strText = "予約中 "
                End If
                ' Shows Counter3, Counter4 and the turns left. The turns are (Counter4 − Counter3)
                ' / TurnRate, divided as a Double and rounded up: 3, 10 and a rate of 2 give 7 / 2
                ' = 3.5, which shows as 4T.
                strText = strText & .Counter3 & " / " & .Counter4 & " / " & Math.Ceiling((.Counter4 - .Counter3) / TurnRate) & "T"
                Call MiscTools.DrawTextWithOutline(Canvas, strText, UiFonts.UiFont12, 0, Left + 350, Top + 0, 300, 30, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)

                Dim SubDlgWidth As Integer = 270

                ' Shows the total cost followed by its factors: a unit cost of 12 and a Counter5
                ' of 3 read as 36(12*3).
                Call MiscTools.DrawTextWithOutline(Canvas, "原料費 " & ([Shared].Stats.GetProductionCost(.Counter2, False) * .Counter5) & "(" & [Shared].Stats.GetProductionCost(.Counter2, False) & "*" & .Counter5 & ")", UiFonts.UiFont12, 0, Left + 56, Top + 20, SubDlgWidth, 30, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                Call MiscTools.DrawTextWithOutline(Canvas, "売却数 " & [Shared].Stats.GetCount(.Counter2), UiFonts.UiFont12, 0, Left + 56, Top + 40, SubDlgWidth, 30, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                Call MiscTools.DrawTextWithOutline(Canvas, "価格 " & rs.Value4, UiFonts.UiFont12, 0, Left + 56, Top + 60, SubDlgWidth, 30, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Geometry and Index still have to be set before Draw or the hit tests give meaningful
    ''' results.
    ''' </summary>
    Public Sub New(ByRef Target As PictureBox)
        Frame = Target
    End Sub

    Private Sub Frame_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Frame.MouseMove

        ' The bounds are half-open, so a point at Left + Width or Top + Height counts as outside.
        ' Events fire only on transitions: HoverEntered fires once on entry, and HoverLeft fires
        ' once on the first move outside.
        If _left <= e.X AndAlso e.X < _left + _width AndAlso _top <= e.Y AndAlso e.Y < _top + _height Then
            If _isHovered = False Then
                _isHovered = True
                RaiseEvent HoverEntered(Index)
            End If
        ElseIf _isHovered = True Then
            _isHovered = False
            RaiseEvent HoverLeft(Index)
        End If
    End Sub

    Private Sub Frame_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Frame.MouseClick
        ' Only left clicks count. The three button zones are tested first, only in the panel's top
        ' 25 pixels, and they need no hover. A click anywhere else raises BodyClicked only if the
        ' last MouseMove left the panel hovered.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim ButtonTop As Integer = _left + _width - ButtonSizeWidth - ButtonSizeWidth - ButtonSizeWidth - 10
            If ButtonTop <= e.X AndAlso e.X < ButtonTop + 25 AndAlso _top <= e.Y AndAlso e.Y < _top + 25 Then
                RaiseEvent FirstActionClicked(_index)
            ElseIf ButtonTop + ButtonSizeWidth + ButtonPitch <= e.X AndAlso e.X < ButtonTop + ButtonSizeWidth * 2 + ButtonPitch AndAlso _top <= e.Y AndAlso e.Y < _top + 25 Then
                RaiseEvent SecondActionClicked(_index)
            ElseIf ButtonTop + ButtonSizeWidth * 2 + 10 <= e.X AndAlso e.X < ButtonTop + ButtonSizeWidth * 3 + 10 AndAlso _top <= e.Y AndAlso e.Y < _top + 25 Then
                RaiseEvent ThirdActionClicked(_index)
            ElseIf IsHovered = True Then
                RaiseEvent BodyClicked(_index)
            End If
        End If
    End Sub

    Public Property Left As Integer
        Get
            Left = _left
        End Get
        Set(ByVal value As Integer)
            _left = value
        End Set
    End Property

    Public Property Top As Integer
        Get
            Top = _top
        End Get
        Set(ByVal value As Integer)
            _top = value
        End Set
    End Property

    Public Property Width As Integer
        Get
            Width = _width
        End Get
        Set(ByVal value As Integer)
            _width = value
        End Set
    End Property

    Public Property Height As Integer
        Get
            Height = _height
        End Get
        Set(ByVal value As Integer)
            _height = value
        End Set
    End Property

    Public Property Index As Integer
        Get
            Index = _index
        End Get
        Set(ByVal value As Integer)
            _index = value
        End Set
    End Property

    Public Property NormalColor As Color
        Get
            NormalColor = _normalColor
        End Get
        Set(ByVal value As Color)
            _normalColor = value
        End Set
    End Property

    Public Property HoverColor As Color
        Get
            HoverColor = _hoverColor
        End Get
        Set(ByVal value As Color)
            _hoverColor = value
        End Set
    End Property

    ''' <summary>
    ''' The property is read-only, so only pointer movement over the box changes hover state.
    ''' </summary>
    Public ReadOnly Property IsHovered As Boolean
        Get
            IsHovered = _isHovered
        End Get
    End Property

End Class
