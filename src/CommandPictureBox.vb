''' <summary>
''' A PictureBox that paints a list of text rows onto its own bitmap, highlights the row under the
''' mouse and raises events when a row is hovered or clicked. The SizeChanged handler creates the
''' backing bitmap, and Redraw draws into it, so a size must be set before LoadRows is called.
''' LoadRows stores a Collection of ListItem, fills in any unset content size, clears the selection
''' and redraws. MouseMove turns the pointer position into a zero-based row index in _selectedRow.
''' Redraw and the click handler both read that index. Each Redraw paints the parent image, the
''' background, the selection image, the outlined text and then the overlay, in that order.
''' </summary>
Public Class PictureListBox
    Inherits System.Windows.Forms.PictureBox

    ''' <summary>
    ''' Holds ListItem objects in a 1-based VB Collection, so the zero-based row index is always
    ''' read as Item(row + 1).
    ''' </summary>
    Private _rows As Collection
    Private _overlayImage As System.Drawing.Bitmap
    Private _backgroundImage As System.Drawing.Bitmap
    Private _selectionImage As System.Drawing.Bitmap

    Private _textColor As System.Drawing.Color
    Private _outlineColor As System.Drawing.Color
    Private _fontSize As Integer
    Private _rowHeight As Integer
    Private _outlineWidth As Integer
    Private _offsetX As Integer
    Private _offsetY As Integer
    ''' <summary>
    ''' A value of zero here or in _contentHeight means "use the control size minus the offset",
    ''' which LoadRows computes once.
    ''' </summary>
    Private _contentWidth As Integer
    Private _contentHeight As Integer

    ''' <summary>
    ''' Zero-based index of the highlighted row, or -1 when no row is highlighted.
    ''' </summary>
    Private _selectedRow As Integer

    ''' <summary>
    ''' Row is the zero-based row index and Key is the ListItem.Key of that row, for both events.
    ''' </summary>
    Public Delegate Sub RowClickHandler(ByVal Row As Integer, ByVal Key As Integer)
    Public Delegate Sub RowHoverHandler(ByVal Row As Integer, ByVal Key As Integer)

    Public Sub New()
        MyBase.New()

        Me._textColor = System.Drawing.Color.White
        Me._outlineColor = System.Drawing.Color.Aqua
        Me._fontSize = 12
        Me._rowHeight = 20
        Me._outlineWidth = 1
        Me._offsetX = 0
        Me._offsetY = 0
        Me._contentWidth = 0
        Me._contentHeight = 0

        Me.Name = "PictureBox"

    End Sub

    Public Event RowClicked As RowClickHandler
    Public Event RowHovered As RowHoverHandler

    Public Property TextColor() As System.Drawing.Color
        Get
            Return Me._textColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            Me._textColor = Value
        End Set
    End Property

    Public Property OutlineColor() As System.Drawing.Color
        Get
            Return Me._outlineColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            Me._outlineColor = Value
        End Set
    End Property

    Public Property FontSize() As Integer
        Get
            Return Me._fontSize
        End Get
        Set(ByVal Value As Integer)
            Me._fontSize = Value
        End Set
    End Property

    Public Property RowHeight() As Integer
        Get
            Return Me._rowHeight
        End Get
        Set(ByVal Value As Integer)
            Me._rowHeight = Value
        End Set
    End Property

    Public Property OutlineWidth() As Integer
        Get
            Return Me._outlineWidth
        End Get
        Set(ByVal Value As Integer)
            Me._outlineWidth = Value
        End Set
    End Property

    Public Property OffsetX() As Integer
        Get
            Return Me._offsetX
        End Get
        Set(ByVal Value As Integer)
            Me._offsetX = Value
        End Set
    End Property

    Public Property OffsetY() As Integer
        Get
            Return Me._offsetY
        End Get
        Set(ByVal Value As Integer)
            Me._offsetY = Value
        End Set
    End Property

    Public Property ContentWidth() As Integer
        Get
            Return Me._contentWidth
        End Get
        Set(ByVal Value As Integer)
            Me._contentWidth = Value
        End Set
    End Property

    Public Property ContentHeight() As Integer
        Get
            Return Me._contentHeight
        End Get
        Set(ByVal Value As Integer)
            Me._contentHeight = Value
        End Set
    End Property

    Public WriteOnly Property OverlayImage() As System.Drawing.Bitmap
        Set(ByVal Value As System.Drawing.Bitmap)
            Me._overlayImage = Value
        End Set
    End Property

    Public WriteOnly Property BackgroundImage() As System.Drawing.Bitmap
        Set(ByVal Value As System.Drawing.Bitmap)
            Me._backgroundImage = Value
        End Set
    End Property

    Public WriteOnly Property SelectionImage() As System.Drawing.Bitmap
        Set(ByVal Value As System.Drawing.Bitmap)
            Me._selectionImage = Value
        End Set
    End Property

    Public Sub LoadRows(ByVal Col As Collection)

        Me._rows = Col

        ' Only a zero width is replaced, so a width set before LoadRows is kept. For example,
        ' Width 200 with OffsetX 10 gives 190. A later resize does not recompute it.
        If Me._contentWidth = 0 Then
            Me._contentWidth = MyBase.Width - Me._offsetX
        End If

        If Me._contentHeight = 0 Then
            Me._contentHeight = MyBase.Height - Me._offsetY
        End If

        ' Clears the old selection so that an index from a previous, longer list cannot point past
        ' the new rows.
        Me._selectedRow = -1

        Me.Redraw()

    End Sub

    Private Sub Redraw()
        '.NETだとMouseLeaveがうまくうごかないので
        '前回選択していたものがあればを消す

        Using cg As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(MyBase.Image)
            '親がPictureBoxの場合

            Dim p As System.Windows.Forms.PictureBox = TryCast(Me.Parent, System.Windows.Forms.PictureBox)
            If Not (p Is Nothing) AndAlso Not (p.Image Is Nothing) Then
                ' Copies the part of the parent's image under this control so the list looks
                ' transparent. It is skipped unless the parent is a PictureBox with an image.
                cg.DrawImage(p.Image, 0, 0, New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height), GraphicsUnit.Pixel)
            End If


            '背景を描画
            If Not (Me._backgroundImage Is Nothing) Then
                cg.DrawImage(Me._backgroundImage, 0, 0, New Rectangle(0, 0, Me._backgroundImage.Width, Me._backgroundImage.Height), GraphicsUnit.Pixel)
            End If

            '選択されているものがあれば
            If Me._selectedRow >= 0 AndAlso Not Me._selectionImage Is Nothing Then
                ' The selection image's top sits at OffsetY + row * RowHeight. For example,
                ' OffsetY 5, row 2 and RowHeight 20 give y = 45. The image is drawn at its own
                ' size, not stretched.
                cg.DrawImage(Me._selectionImage, Me._offsetX, Me._offsetY + (Me._selectedRow * Me._rowHeight), New Rectangle(0, 0, Me._selectionImage.Width, Me._selectionImage.Height), GraphicsUnit.Pixel)
            End If


            '文字列を表示
            If Not (Me._rows Is Nothing) Then
                Dim f As New System.Drawing.Font("MS UI Gothic", Me._fontSize)
                For i As Integer = 1 To Me._rows.Count
                    Dim cb As ListItem = DirectCast(Me._rows.Item(i), ListItem)
                    ' In VB, Nothing compares equal to "", so rows with no text are skipped. They
                    ' still keep their slot, because the y position is computed from i.
                    If cb.Text <> "" Then
                        Dim bound As Size = TextRenderer.MeasureText(cg, cb.Text, f)
                        cg.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality

                        Dim gp As New System.Drawing.Drawing2D.GraphicsPath()
                        ' Row i (1-based) starts one pixel below its band's top edge.
                        Dim yy As Integer = Me._offsetY + (i - 1) * Me._rowHeight + 1
                        If bound.Height < Me._rowHeight Then
                            ' Centres the text vertically, and any odd pixel goes to the top. For
                            ' example, RowHeight 20 and text height 15 leave 5, which gives 2 + 1
                            ' = 3, so row 1 with OffsetY 0 starts at y = 4.
                            yy = yy + ((Me._rowHeight - bound.Height) \ 2) + ((Me._rowHeight - bound.Height) Mod 2)
                        End If
                        ' Centres the text horizontally within ContentWidth. Text wider than the
                        ' content area gets a negative shift and starts left of OffsetX.
                        gp.AddString(cb.Text, _
                                     f.FontFamily, _
                                     CInt(System.Drawing.FontStyle.Regular), _
                                     CSng(Me._fontSize), _
                                     New Point(Me._offsetX + ((Me._contentWidth - bound.Width) \ 2), yy), _
                                     StringFormat.GenericDefault)

                        Dim pen As System.Drawing.Pen
                        ' The outline is stroked before the fill, so the fill covers the inner
                        ' half of the stroke. An OutlineWidth of zero or less draws no outline.
                        If Me._outlineWidth > 0 Then
                            pen = New System.Drawing.Pen(Me._outlineColor, CSng(Me._outlineWidth))
                            cg.DrawPath(pen, gp)
                            pen.Dispose()
                        End If

                        Dim brush As New System.Drawing.SolidBrush(Me._textColor)
                        cg.FillPath(brush, gp)
                        brush.Dispose()

                        gp.Dispose()
                    End If
                Next

                f.Dispose()
            End If

            '枠を描画
            If Not (Me._overlayImage Is Nothing) Then
                ' The overlay is drawn last, so it lies on top of the text and the selection.
                cg.DrawImage(Me._overlayImage, 0, 0, New Rectangle(0, 0, Me._overlayImage.Width, Me._overlayImage.Height), GraphicsUnit.Pixel)
            End If

        End Using
        ' Repaints the control right away so the new bitmap appears.
        MyBase.Refresh()

    End Sub

    Private Sub PictureListBox_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.SizeChanged

        ' Runs on every size change. The new canvas is blank until the next Redraw, because this
        ' handler does not redraw, and ContentWidth and ContentHeight are not recomputed here.
        GraphicsHelpers.ReleaseImage(Me)

        'Bitmapの作成
        Dim canvas As New System.Drawing.Bitmap(Me.Width, Me.Height)
        canvas.SetResolution(96.012, 96.012)
        MyBase.Image = canvas

    End Sub

    Private Sub PictureListBox_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseClick

        ' Clicks act on the row picked by the last MouseMove, not on the click position itself.
        ' Exceptions from the lookup or from event handlers are swallowed.
        If Me._selectedRow >= 0 Then
            Try
                Dim cmt As ListItem = DirectCast(Me._rows.Item(Me._selectedRow + 1), ListItem)
                RaiseEvent RowClicked(Me._selectedRow, cmt.Key)
            Catch ex As Exception
            End Try
        End If

    End Sub

    Private Sub PictureListBox_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseMove
        ' The bounds are inclusive, so a point exactly on the right or bottom edge of the content
        ' area still counts as inside.
        If Me._offsetX <= e.X AndAlso e.X <= Me._offsetX + Me._contentWidth _
        AndAlso Me._offsetY <= e.Y AndAlso e.Y <= Me._offsetY + Me._contentHeight Then
            ' Integer division maps Y to a row. For example, OffsetY 10, RowHeight 20 and e.Y 55
            ' give 45 \ 20 = 2, which is the third row.
            Dim cpos As Integer = (e.Y - Me._offsetY) \ Me._rowHeight

            ' Redraws and raises RowHovered only when the row changes, so moving within one row
            ' does nothing.
            If Me._selectedRow <> cpos AndAlso cpos < Me._rows.Count Then

                Me._selectedRow = cpos

                Me.Redraw()

                Try
                    Dim cmt As ListItem = DirectCast(Me._rows.Item(Me._selectedRow + 1), ListItem)
                    RaiseEvent RowHovered(Me._selectedRow, cmt.Key)
                Catch ex As Exception
                End Try
            ElseIf Me._selectedRow <> cpos AndAlso cpos >= Me._rows.Count Then
                ' The pointer is inside the content area but below the last row, so the highlight
                ' is cleared.
                Me._selectedRow = -1
                Me.Redraw()
                Return
            End If

        ElseIf Me._selectedRow >= 0 Then
            ' The pointer has left the content area, so any highlight is cleared.
            Me._selectedRow = -1
            Me.Redraw()
        End If

    End Sub

End Class

''' <summary>
''' A row's display text paired with an integer key that is passed back to RowClicked and RowHovered
''' handlers. Key starts at 0, and Text stays Nothing until it is set.
''' </summary>
Public Class ListItem

    Private _text As String
    Private _key As Integer

    Public Property Text() As String
        Get
            Return Me._text
        End Get
        Set(ByVal Value As String)
            Me._text = Value
        End Set
    End Property

    Public Property Key() As Integer
        Get
            Return Me._key
        End Get
        Set(ByVal Value As Integer)
            Me._key = Value
        End Set
    End Property

    Public Sub New()
        Me._key = 0
    End Sub
End Class
