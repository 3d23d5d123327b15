''' <summary>
''' 複数の項目を表示する(できる)標準機能を実装したピクチャーボックス
''' </summary>
Public Class SelectionGrid
    Inherits PictureBox

#Region "描画時に参照される変数定義"

    '------------------------------
    '項目
    '------------------------------
    Private _rowCount As Int32 = 3        '行数：初期値＝3
    ''' <summary>
    ''' Cells per visible row. GetCellPosition, hit testing and scrolling all divide by this with
    ''' Mod, \ and Ceiling, so it must be at least 1.
    ''' </summary>
    Private _columnCount As Int32 = 4        '列数：初期値＝4
    ''' <summary>
    ''' Cell size and the gaps between cells set every coordinate as size*n + gap*n. With the
    ''' defaults, column 2 (0-based) starts at 80*2 + 5*2 = 170.
    ''' </summary>
    Private _cellWidth As Int32 = 80       '項目の幅（Width):初期値＝80
    Private _cellHeight As Int32 = 80       '項目の高さ（Height):初期値＝80
    Private _horizontalGap As Int32 = 5        '項目の横の間隔：初期値＝5
    Private _verticalGap As Int32 = 5        '項目の縦の間隔：初期値＝5

    '枠の表示と色
    Private _showCellBorders As Boolean = True
    Private _highlightColor As System.Drawing.Color = System.Drawing.Color.Gold
    ''' <summary>
    ''' Border colour of an unselected cell, used by DrawCellBorder.
    ''' </summary>
    Private _idleCellColor As System.Drawing.Color = System.Drawing.Color.White
    ''' <summary>
    ''' Border colour of a selected cell, used by DrawCellBorder.
    ''' </summary>
    Private _selectedCellColor As System.Drawing.Color = System.Drawing.Color.Aqua

    '項目の背景色・スクロールバーの色
    Private _borderColor As System.Drawing.Color = System.Drawing.Color.Black
    ''' <summary>
    ''' Fill colour of the scroll thumb bitmap when the mouse is not over it.
    ''' </summary>
    Private _scrollColor As System.Drawing.Color = System.Drawing.Color.Goldenrod
    Private _scrollHoverColor As System.Drawing.Color = System.Drawing.Color.Gold
    ''' <summary>
    ''' Colour of the 1 px frame that DrawItems draws around the scrollbar column.
    ''' </summary>
    Private _scrollBorderColor As System.Drawing.Color = System.Drawing.Color.White

    '現在描画している先頭行（0から）
    Private _scrollOffset As Int32 = 0

    ''' <summary>
    ''' When True, deselecting removes the item's slot from _selectionOrder and shifts the later
    ''' slots up, so ranks stay contiguous. When False, deselecting leaves a 0 hole that the next
    ''' selection fills.
    ''' </summary>
    Private _orderedSelection As Boolean = False
    ''' <summary>
    ''' Alpha passed with _borderColor to MiscTools.DrawTintedRectangle for every cell background.
    ''' </summary>
    Private _overlayAlpha As Int32 = 50                   '背景透明度
    ''' <summary>
    ''' Rows moved per wheel notch. GridMouseWheel clamps the result to the first and last scroll
    ''' positions.
    ''' </summary>
    Private _scrollStep As Int32 = 1                    'ホイール１回でスクロールする行数
    ''' <summary>
    ''' When True, a click does not toggle _selected. The rest of the click handling, including the
    ''' order lists, events and redraw, still runs.
    ''' </summary>
    Private _isReadOnly As Boolean = False

    '------------------------------
    'マウスオーバーしている項目用の変数
    Private _hoverIndex As Int32 = 0                    '現在マウスオーバーしている項目のindex番号（１始まり）

    '------------------------------
    '選択されている項目用の変数
    Private _selected() As Boolean
    ''' <summary>
    ''' Slot N (1-based) holds the item index of the Nth selected item, or 0 when the slot is empty.
    ''' It has the same length as _selected and _ids.
    ''' </summary>
    Private _selectionOrder() As Int32
    ''' <summary>
    ''' Number of items. It equals the upper bound of the three item arrays.
    ''' </summary>
    Private _itemCount As Int32 = 0

    '項目のID
    Private _ids() As Int32

    ''' <summary>
    ''' Child PictureBox that acts as the scroll thumb. It is declared WithEvents so that the
    ''' Scroll* mouse handlers receive its events.
    ''' </summary>
    Private WithEvents Scroll As System.Windows.Forms.PictureBox

    ''' <summary>
    ''' ReDim(J) creates J+1 elements (0..J) and clears the old contents. Items live at 1..J, and
    ''' element 0 stays 0. The view is reset to the top row.
    ''' </summary>
    Private Sub ResizeBuffers(ByVal J As Int32)
        ReDim _selected(J)
        ReDim _selectionOrder(J)
        ReDim _ids(J)
        _itemCount = J
        _scrollOffset = 0
    End Sub

    ''' <summary>
    ''' 現在選択されている項目数を返す
    ''' </summary>
    Public Function CountSelected() As Int32
        ' Counts True flags from index 1, so the unused element 0 is ignored. For example, flags
        ' [_, True, False, True] give 2. The arrays exist only after SetItems.
        Dim ret As Int32 = 0
        For lp As Int32 = 1 To _selected.Count - 1
            If _selected(lp) = True Then ret += 1
        Next
        Return ret
    End Function

    ''' <summary>
    ''' 指定したIDの項目のインデックスを取得する
    ''' </summary>
    Public Function IndexOfId(ByVal ID As Int32) As Int32
        ' Linear search that returns the first 1-based index holding the ID, so duplicate IDs
        ' resolve to the lowest index. It returns 0 when the ID is not found.
        Dim ret As Int32 = 0
        For lp As Int32 = 1 To _ids.Count - 1
            If _ids(lp) = ID Then
                ret = lp
                Exit For
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' 指定したIDの項目が何番目に選択されているかを取得する（選択されていない場合は0）
    ''' </summary>
    Public Function FindSelectionPosition(ByVal ID As Int32) As Int32
        ' Returns the selection rank (slot number), not the item index. Empty slots (0) are
        ' skipped before _ids is indexed, and 0 is returned when the ID is not selected.
        Dim ret As Int32 = 0
        For lp As Int32 = 1 To _selectionOrder.Count - 1
            If _selectionOrder(lp) > 0 Then
                If _ids(_selectionOrder(lp)) = ID Then
                    ret = lp
                    Exit For
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' N番目に選択されている対象項目のIDを取得する
    ''' </summary>
    Public Function GetSelectedId(ByVal I As Int32) As Int32
        Dim ret As Int32 = 0
        If I > 0 AndAlso _selectionOrder.Count - 1 >= I Then
            ret = _ids(_selectionOrder(I))
        End If
        Return ret
    End Function

    ''' <summary>
    ''' N番目に追加された項目のIDを取得する
    ''' </summary>
    Public Function GetCellId(ByVal I As Int32) As Int32
        Dim ret As Int32 = 0
        If I > 0 AndAlso _ids.Count - 1 >= I Then
            ret = _ids(I)
        End If
        Return ret
    End Function

#End Region

    ''' <summary>
    ''' 表示行数を取得・設定する（1始まり）
    ''' </summary>
    Public Property RowCount As Int32
        Get
            Return _rowCount
        End Get
        Set(ByVal Value As Int32)
            ' Only stores the value. The bitmap size and the scrollbar are rebuilt from it when
            ' SetItems calls Initialize. The same holds for the other layout properties.
            _rowCount = Value
        End Set
    End Property

    ''' <summary>
    ''' １行の表示項目数を取得・設定する
    ''' </summary>
    Public Property ColumnCount As Int32
        Get
            Return _columnCount
        End Get
        Set(ByVal Value As Int32)
            _columnCount = Value
        End Set
    End Property

    ''' <summary>
    ''' 項目１つ分の横幅を取得・設定する
    ''' </summary>
    Public Property CellWidth As Int32
        Get
            Return _cellWidth
        End Get
        Set(ByVal Value As Int32)
            _cellWidth = Value
        End Set
    End Property
    ''' <summary>
    ''' 項目１つ分の高さを取得・設定する
    ''' </summary>
    Public Property CellHeight As Int32
        Get
            Return _cellHeight
        End Get
        Set(ByVal Value As Int32)
            _cellHeight = Value
        End Set
    End Property

    ''' <summary>
    ''' 項目間の横幅を取得・設定する
    ''' </summary>
    Public Property HorizontalGap() As Int32
        Get
            Return _horizontalGap
        End Get
        Set(ByVal Value As Int32)
            _horizontalGap = Value
        End Set
    End Property

    ''' <summary>
    ''' 項目間の高さを取得・設定する
    ''' </summary>
    Public Property VerticalGap As Int32
        Get
            Return _verticalGap
        End Get
        Set(ByVal Value As Int32)
            _verticalGap = Value
        End Set
    End Property

    ''' <summary>
    ''' 項目の枠を表示するかどうかを取得・設定する
    ''' </summary>
    Public Property ShowCellBorders As Boolean
        Get
            Return _showCellBorders
        End Get
        Set(ByVal Value As Boolean)
            _showCellBorders = Value
        End Set
    End Property

    ''' <summary>
    ''' 現在描画している先頭行を取得・設定する
    ''' </summary>
    Public Property ScrollOffset As Int32
        Get
            Return _scrollOffset
        End Get
        Set(ByVal Value As Int32)
            ' Does not redraw or move the thumb. SetItems resets the value to 0 through
            ' ResizeBuffers.
            _scrollOffset = Value
        End Set
    End Property

    ''' <summary>
    ''' 選択解除時に選択順を詰めるかどうかを取得・設定する
    ''' </summary>
    Public Property OrderedSelection As Boolean
        Get
            Return _orderedSelection
        End Get
        Set(ByVal Value As Boolean)
            _orderedSelection = Value
        End Set
    End Property

    ''' <summary>
    ''' 背景透過率を取得・設定する
    ''' </summary>
    Public Property OverlayAlpha As Int32
        Get
            Return _overlayAlpha
        End Get
        Set(ByVal Value As Int32)
            _overlayAlpha = Value
        End Set
    End Property

    ''' <summary>
    ''' ホイール１回でスクロールする行数を取得・設定する
    ''' </summary>
    Public Property ScrollStep As Int32
        Get
            Return _scrollStep
        End Get
        Set(ByVal Value As Int32)
            _scrollStep = Value
        End Set
    End Property

    ''' <summary>
    ''' クリック時に選択状態を変更しないかどうかを取得・設定する
    ''' </summary>
    Public Property IsReadOnly As Boolean
        Get
            Return _isReadOnly
        End Get
        Set(ByVal Value As Boolean)
            _isReadOnly = Value
        End Set
    End Property


    ''' <summary>
    ''' 強調色を取得・設定する
    ''' </summary>
    Public Property HighlightColor As System.Drawing.Color
        Get
            Return _highlightColor

        End Get
        Set(ByVal Value As System.Drawing.Color)
            _highlightColor = Value
        End Set
    End Property

    ''' <summary>
    ''' 選択されていない項目の枠の色を取得・設定する
    ''' </summary>
    Public Property IdleCellColor As System.Drawing.Color
        Get
            Return _idleCellColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _idleCellColor = Value
        End Set
    End Property

    ''' <summary>
    ''' 選択されている項目の枠の色を取得・設定する
    ''' </summary>
    Public Property SelectedCellColor As System.Drawing.Color
        Get
            Return _selectedCellColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _selectedCellColor = Value
        End Set
    End Property

    ''' <summary>
    ''' 項目の背景色を取得・設定する
    ''' </summary>
    Public Property BorderColor As System.Drawing.Color
        Get
            Return _borderColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _borderColor = Value
        End Set
    End Property

    ''' <summary>
    ''' スクロールバーの色を取得・設定する
    ''' </summary>
    Public Property ScrollColor As System.Drawing.Color
        Get
            Return _scrollColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _scrollColor = Value
        End Set
    End Property

    ''' <summary>
    ''' マウスオーバー時のスクロールバーの色を取得・設定する
    ''' </summary>
    Public Property ScrollHoverColor As System.Drawing.Color
        Get
            Return _scrollHoverColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _scrollHoverColor = Value
        End Set
    End Property

    ''' <summary>
    ''' スクロールバーの枠色を取得・設定する
    ''' </summary>
    Public Property ScrollBorderColor As System.Drawing.Color
        Get
            Return _scrollBorderColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _scrollBorderColor = Value
        End Set
    End Property
    ''' <summary>
    ''' Width reserved at the right edge for the scrollbar column. The thumb is 2 px narrower so
    ''' that it sits inside the 1 px frame.
    ''' </summary>
    Private _scrollBarWidth As Int32 = 20       '(スクロールバーの時)
    Private _dragging As Boolean = False  '(スクロールバーの時)
    ''' <summary>
    ''' Cursor Y inside the thumb at mouse down. The thumb is moved by this amount so that it keeps
    ''' the same grab point.
    ''' </summary>
    Private _dragOffset As Int32 = 0        '(スクロールバーの時)
    ''' <summary>
    ''' Pixels of thumb travel per scrolled row. SetItems computes it, and GridMouseWheel uses it to
    ''' place the thumb.
    ''' </summary>
    Private _scrollRatio As Double = 0.0#    '(スクロールバーの時)

#Region "コンストラクタ定義"

    ''' <summary>
    ''' 初期化
    ''' </summary>
    Private Sub Initialize()

        Me.Name = "PictureBox"

        ' Before the first SetItems there are no items, so the control stays hidden. SetItems
        ' makes it visible.
        If IsNothing(_ids) = True Then
            Me.Visible = False
        End If

        ' The previous thumb is removed from Controls, has its image released and is disposed.
        ' Repeated SetItems calls therefore do not pile up child controls.
        If Scroll IsNot Nothing Then
            MyBase.Controls.Remove(Scroll)
            GraphicsHelpers.ReleaseImage(Scroll)
            Scroll.Dispose()
        End If

        ' A fresh thumb starts hidden. SetItems shows it only when the items overflow the visible
        ' cells.
        Scroll = New Windows.Forms.PictureBox()
        Scroll.Visible = False
        MyBase.Controls.Add(Scroll)

        ' This must run after Scroll is created, because ResetImage reads and sizes the thumb.
        ResetImage()
    End Sub

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Initialize()
    End Sub

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="Rows">行数</param>
    ''' <param name="Columns">列数</param>
    Public Sub New(ByVal Rows As Int32, ByVal Columns As Int32)
        MyBase.New()

        ' Fields are assigned before Initialize so that ResetImage sizes the bitmap from them.
        _columnCount = Columns
        _rowCount = Rows

        Initialize()

    End Sub

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="Rows">行数</param>
    ''' <param name="Columns">列数</param>
    ''' <param name="W">幅</param>
    ''' <param name="H">高さ</param>
    Public Sub New(ByVal Rows As Int32, ByVal Columns As Int32, ByVal W As Int32, ByVal H As Int32)
        MyBase.New()

        ' Fields are assigned before Initialize so that ResetImage sizes the bitmap from them.
        _columnCount = Columns
        _rowCount = Rows
        _cellWidth = W
        _cellHeight = H

        Initialize()

    End Sub

#End Region

#Region "描画"

    ''' <summary>
    ''' ピクチャーボックスの幅を取得する
    ''' </summary>
    Private Function GetImageWidth() As Int32
        ' Columns of cells, the gaps between them, one extra gap, then the scrollbar column. With
        ' the defaults: 4*80 + 5*3 + 5 + 20 = 360. The scrollbar frame in DrawItems starts at
        ' (80+5)*4 = 340 and so ends at 360.
        Return (_columnCount * _cellWidth + _horizontalGap * (_columnCount - 1) + Me.HorizontalGap + _scrollBarWidth)
    End Function
    Private Function GetImageHeight() As Int32
        ' Rows of cells plus the gaps between rows, with no margin. With the defaults: 3*80 + 5*2
        ' = 250.
        Return (_rowCount * _cellHeight + _verticalGap * (_rowCount - 1))
    End Function

    ''' <summary>
    ''' ピクチャーボックスを設定し直す
    ''' </summary>
    Private Sub ResetImage()

        ' The previous image is released before the new bitmap replaces it.
        GraphicsHelpers.ReleaseImage(Me)

        Dim tmp_pb As Bitmap = Nothing

        tmp_pb = New Bitmap(GetImageWidth(), GetImageHeight())
        Dim v As Single = 96.012
        tmp_pb.SetResolution(v, v)
        Me.Image = tmp_pb
        ' The control is resized to exactly the bitmap, so layout changes take effect only here.
        Me.Size = New Size(tmp_pb.Width, tmp_pb.Height)

        If IsNothing(Scroll.Image) = False Then Scroll.Image = Nothing

        ' The thumb bitmap is as tall as the whole track and filled with _scrollColor. SetItems
        ' later shrinks only the control Size, so the bitmap is clipped.
        Dim tmp_bar As Bitmap = New Bitmap(_scrollBarWidth - 2, tmp_pb.Height - 2)
        Using g As Graphics = Graphics.FromImage(tmp_bar)
            Dim B As SolidBrush = New SolidBrush(_scrollColor)
            g.FillRectangle(B, New Rectangle(0, 0, tmp_bar.Width, tmp_bar.Height))
            B.Dispose()
        End Using
        Scroll.Image = tmp_bar
        Scroll.Size = New Size(_scrollBarWidth - 2, tmp_pb.Height - 2)
    End Sub

    ''' <summary>
    ''' 項目の描画
    ''' </summary>
    ''' <param name="ID">描画対象の項目のID</param>
    Public Sub SetItems(ByVal ID As Int32())

        ' Rebuilds the bitmap and the thumb first, so any layout property changed since the last
        ' call takes effect now.
        Initialize()

        Me.Visible = True

        '項目数を取得しサイズを再設定・項目用のデータ領域を再確保
        ResizeBuffers(ID.Count)
        _itemCount = ID.Count

        '情報をセット
        For lp As Int32 = 0 To ID.Count - 1
            ' IDs shift by one so that input element 0 becomes item 1. For example, {7, 9} gives
            ' _ids = [0, 7, 9].
            _ids(lp + 1) = ID(lp)
            _selected(lp + 1) = False
            _selectionOrder(lp + 1) = 0
        Next

        '描画
        Me.Visible = True
        ' A scrollbar is needed only when the items outnumber the visible cells. For example, 13
        ' items exceed the 12 cells of a 3x4 grid.
        If _itemCount > (_columnCount * _rowCount) Then

            '全項目中のスクロールバーの位置を描画
            Dim rc As Int32 = CInt(Math.Ceiling(_itemCount / _columnCount))

            ' Fraction of the track that the thumb covers. With 13 items in 4 columns, rc = 4 and
            ' v1 = 3/5 = 0.6. With Height 250, the thumb is 248*0.6 ≈ 149 px and _scrollRatio =
            ' (248-149)/(4-3) = 99 px per row.
            Dim v1 As Single = (_rowCount / (rc + 1))

            Dim tmp_slide = Scroll
            ' Places the thumb 1 px inside the scrollbar column and 1 px below the top edge.
            tmp_slide.Location = New Point(Me.Width - _scrollBarWidth + 1, 1)


            ' The thumb is kept at least 10 px tall. The remaining track is then spread over the
            ' scrollable rows.
            If (Me.Height - 2) * v1 < 10 Then
                tmp_slide.Size = New Size(_scrollBarWidth - 2, 10)
                _scrollRatio = (Me.Height - 2 - tmp_slide.Height) / (rc - _rowCount)
            Else
                tmp_slide.Size = New Size(_scrollBarWidth - 2, (Me.Height - 2) * v1)
                _scrollRatio = (Me.Height - 2 - tmp_slide.Height) / (rc + 0 - _rowCount + 0)
            End If

            tmp_slide.Visible = True
            tmp_slide = Nothing

        Else
            Scroll.Visible = False
        End If

        ' _scrollOffset was reset to 0 by ResizeBuffers, so the grid is drawn from the first row.
        DrawItems(_scrollOffset)
    End Sub

    ''' <summary>
    ''' 項目の追加
    ''' </summary>
    ''' <param name="Index">項目のインデックス</param>
    ''' <param name="ID">追加する項目</param>
    Public Sub SetItem(ByVal Index As Int32, ByVal ID As Int32)
        ' Index is a 1-based item index. The ID is stored, and the cell is repainted only when it
        ' falls in the visible window.
        If Index > 0 AndAlso _ids.Count > Index Then
            _ids(Index) = ID

            ' The visible window starts at item _scrollOffset*_columnCount + 1. For example, with
            ' offset 1 and 4 columns, item 5 is drawn in visible slot 1.
            If (_scrollOffset * _columnCount) + 1 <= Index AndAlso Index <= ((_scrollOffset * _columnCount) + (_rowCount * _columnCount)) + 1 Then
                '描画範囲内であれば、

                DrawCell(Index - (_scrollOffset * _columnCount), _ids(Index), _selected(Index))

                ' DrawCell does not refresh on its own, so the change is shown here.
                MyBase.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' 項目の描画位置を取得する
    ''' </summary>
    Public Sub GetCellPosition(ByVal Index As Int32, ByRef L As Int32, ByRef T As Int32)

        '描画エリア内での項目Indexから描画する場所の座標を求める
        Dim cIndex As Int32 = (Index - 1) Mod _columnCount
        ' Index is a 1-based visible slot, not an item index. With 4 columns, slot 6 gives column
        ' (6-1) Mod 4 = 1, so L = 80 + 5 = 85.
        L = (_cellWidth * cIndex) + (_horizontalGap * cIndex)

        Dim rIndex As Int32 = (Index - 1) \ _columnCount
        ' Slot 6 gives row (6-1) \ 4 = 1, so T = 85. Coordinates are relative to this control's
        ' bitmap.
        T = (_cellHeight * rIndex) + (_verticalGap * rIndex)
    End Sub

    ''' <summary>
    ''' 項目の描画
    ''' </summary>
    ''' <param name="bS">先頭行</param>
    Private Sub DrawItems(ByVal bS As Int32)

        Using g As Graphics = Graphics.FromImage(Me.Image)

            ' Copies the parent's image behind this control as the background, so the tinted cells
            ' look translucent over it. The parent must be a PictureBox with an Image for this
            ' conversion and draw.
            If IsNothing(Me.Parent) = False Then
                Dim objParent As System.Windows.Forms.PictureBox = Me.Parent
                g.DrawImage(objParent.Image, 0, 0, New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height), GraphicsUnit.Pixel)
            End If

            ' Number of cells to draw: the visible cell count or the items left after the first
            ' shown row, whichever is smaller. For example, 13 items, 4 columns and offset 1 give
            ' 13 - 4 = 9 cells.
            Dim calc As Int32 = (_rowCount * _columnCount)

            If calc > (_itemCount - (bS * _columnCount)) Then
                calc = (_itemCount - (bS * _columnCount))
            End If

            For cIndex As Int32 = 1 To calc
                ' Converts the visible slot cIndex to the item index aIndex used by the item
                ' arrays.
                Dim aIndex As Int32 = (bS * _columnCount) + cIndex

                Dim L As Int32 = 0
                Dim T As Int32 = 0
                GetCellPosition(cIndex, L, T)

                MiscTools.DrawTintedRectangle(g, New Point(L, T), New Size(_cellWidth, _cellHeight), _borderColor, _overlayAlpha)

                ' Handlers draw the cell content after the tinted background. They receive the
                ' item index, ID, state and cell rectangle.
                RaiseEvent CellPainting(g, aIndex, _ids(aIndex), _selected(aIndex), L, T, _cellWidth, _cellHeight)

                ' The border is drawn after the handlers, so it stays on top of their drawing.
                If _showCellBorders = True Then
                    DrawCellBorder(g, L, T, _selected(aIndex))
                End If

            Next

            If Scroll.Visible = True Then
                ' The frame starts where the cell columns and their trailing gaps end.
                MiscTools.DrawBorder(g, New Rectangle((_cellWidth + _horizontalGap) * _columnCount, 0, _scrollBarWidth, Me.Height), 1, _scrollBorderColor)
            End If
        End Using

        ' Drawing went into Me.Image, so Refresh is needed to show the result.
        MyBase.Refresh()
    End Sub
    Private Sub DrawCellBackground(ByRef g As Graphics, ByVal Index As Int32)

        Dim x As Int32
        Dim y As Int32
        GetCellPosition(Index, x, y)

        If IsNothing(Me.Parent) = False Then
            Dim objParent As System.Windows.Forms.PictureBox = Me.Parent
            g.DrawImage(objParent.Image, x, y, New Rectangle(Me.Left + x, Me.Top + y, _cellWidth, _cellHeight), GraphicsUnit.Pixel)
        End If

        '描画
        MiscTools.DrawTintedRectangle(g, New Point(x, y), New Size(_cellWidth, _cellHeight), _borderColor, _overlayAlpha)

    End Sub
    ''' <summary>
    ''' Re-checks _showCellBorders, so callers may call it unconditionally. The 1 px border colour
    ''' follows the selected state.
    ''' </summary>
    Private Sub DrawCellBorder(ByRef g As Graphics, ByVal L As Int32, ByVal T As Int32, ByVal Selected As Boolean)
        If _showCellBorders = True Then
            If Selected = True Then
                '選択されていたら
                MiscTools.DrawBorder(g, New Rectangle(L, T, _cellWidth, _cellHeight), 1, _selectedCellColor)
            Else
                '選択されてない
                MiscTools.DrawBorder(g, New Rectangle(L, T, _cellWidth, _cellHeight), 1, _idleCellColor)
            End If
        End If
    End Sub

#End Region

#Region "イベント"

    ''' <summary>
    ''' Acts on the item under the mouse, tracked by GridMouseMove in _hoverIndex, rather than on
    ''' the click coordinates.
    ''' </summary>
    Private Sub GridMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick

        '選択されている項目を選択し直す
        If _hoverIndex > 0 Then

            ' cc (cancel) and re (redraw) are passed ByRef, so Selecting handlers can set them.
            Dim cc As Boolean = False
            Dim re As Boolean = True

            'デリゲート
            RaiseEvent Selecting(_ids(_hoverIndex), Not _selected(_hoverIndex), cc, re)

            ' A cancel skips the toggle, the order update, the redraw, the click events and the
            ' refresh.
            If cc = False Then
                If _isReadOnly = False Then _selected(_hoverIndex) = Not _selected(_hoverIndex)

                ' Without compaction, a new selection takes the first empty slot. Select A, B, C
                ' gives [A, B, C]. Deselect B gives [A, 0, C]. Select D gives [A, D, C].
                If _orderedSelection = False Then
                    If _selected(_hoverIndex) = True Then
                        For lp As Int32 = 1 To _selectionOrder.Count - 1
                            If _selectionOrder(lp) = 0 Then
                                _selectionOrder(lp) = _hoverIndex
                                Exit For
                            End If
                        Next
                    Else
                        For lp As Int32 = 1 To _selectionOrder.Count - 1
                            If _selectionOrder(lp) = _hoverIndex Then
                                _selectionOrder(lp) = 0
                                Exit For
                            End If
                        Next
                    End If

                Else
                    '選択順を詰める
                    If _selected(_hoverIndex) = True Then
                        ' In ordered mode the slots are kept compact, so the first empty slot
                        ' follows the last selected item.
                        For lp As Int32 = 1 To _selectionOrder.Count - 1
                            If _selectionOrder(lp) = 0 Then
                                _selectionOrder(lp) = _hoverIndex
                                Exit For
                            End If
                        Next
                    Else
                        Dim fndP As Int32 = 0
                        For lp As Int32 = 1 To _selectionOrder.Count - 1
                            If _selectionOrder(lp) = _hoverIndex Then
                                _selectionOrder(lp) = 0
                                fndP = lp
                                Exit For
                            End If
                        Next

                        ' Shifts every later slot up by one and clears the last slot. For example,
                        ' [A, B, C, 0] with B deselected becomes [A, C, 0, 0].
                        If fndP > 0 Then
                            For lp As Int32 = fndP To _selectionOrder.Count - 2
                                _selectionOrder(lp) = _selectionOrder(lp + 1)
                            Next
                            _selectionOrder(_selectionOrder.Count - 1) = 0
                        End If
                    End If
                End If

                If re = True Then
                    ' Converts the item index to its visible slot for DrawCell.
                    Dim tmpC As Int32 = _hoverIndex - (_columnCount * _scrollOffset)

                    DrawCell(tmpC, _ids(_hoverIndex), _selected(_hoverIndex))
                End If

                ' LeftClicked and RightClicked receive the item index, whereas Selecting received
                ' the ID.
                If _hoverIndex > 0 AndAlso _ids.Count > _hoverIndex Then
                    If e.Button = Windows.Forms.MouseButtons.Left Then
                        RaiseEvent LeftClicked(_hoverIndex, _selected(_hoverIndex))
                    ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                        RaiseEvent RightClicked(_hoverIndex, _selected(_hoverIndex))
                    End If
                End If

                MyBase.Refresh()
            End If
        Else
            ' A click on a gap or an empty slot reports only the right button.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                RaiseEvent EmptyRightClicked()
            End If
        End If
    End Sub

    ''' <summary>
    ''' 項目の再描画
    ''' </summary>
    ''' <param name="Index">描画対象の項目の表示位置</param>
    ''' <param name="ID">描画対象の項目のID</param>
    ''' <param name="Selected">描画対象の項目の状態（選択されている場合はTrue）</param>
    Private Sub DrawCell(ByVal Index As Int32, ByVal ID As Int32, ByVal Selected As Boolean)
        ' Repaints one visible slot in the same order as DrawItems: parent background, tint,
        ' handler content, border. It does not refresh; its callers do.
        Using g As Graphics = Graphics.FromImage(Me.Image)

            Dim L As Int32
            Dim T As Int32
            GetCellPosition(Index, L, T)

            If IsNothing(Me.Parent) = False Then
                Dim objParent As System.Windows.Forms.PictureBox = Me.Parent
                g.DrawImage(objParent.Image, L, T, New Rectangle(Me.Left + L, Me.Top + T, _cellWidth, _cellHeight), GraphicsUnit.Pixel)
            End If

            'ノーマル
            MiscTools.DrawTintedRectangle(g, New Point(L, T), New Size(_cellWidth, _cellHeight), _borderColor, _overlayAlpha)

            ' Handlers receive the item index, rebuilt from the slot as Index +
            ' _scrollOffset*_columnCount.
            RaiseEvent CellPainting(g, Index + (_scrollOffset * _columnCount), ID, Selected, L, T, _cellWidth, _cellHeight)

            If _showCellBorders = True Then
                DrawCellBorder(g, L, T, Selected)
            End If

        End Using
    End Sub
    ''' <summary>
    ''' マウスオーバー時
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub GridMouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter

        ' Focus is taken on hover, because WinForms sends MouseWheel to the focused control and
        ' GridMouseWheel depends on it.
        Me.Focus()

    End Sub

    ''' <summary>
    ''' マウスが外に出た時
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub GridMouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave

        ' Reports the item being left, then clears the hover state so that a click outside an item
        ' is treated as empty.
        If _hoverIndex > 0 Then
            RaiseEvent HoverExited(_hoverIndex)
            _hoverIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' マウスムーブ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub GridMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        ' Hit-tests each visible slot, excluding the left and top edges and including the right
        ' and bottom. With the defaults, column 1 spans x 86..165, so gap pixels leave nk at 0.
        ' Row 1, column 1 at offset 0 gives item 6.
        Dim nk As Int32 = 0
        For Row As Int32 = 0 To _rowCount - 1
            For Column As Int32 = 0 To _columnCount - 1
                If ((_cellWidth + _horizontalGap) * Column < e.X AndAlso _cellWidth * (Column + 1) + (_horizontalGap * Column) >= e.X) AndAlso ((_cellHeight + _verticalGap) * Row < e.Y AndAlso _cellHeight * (Row + 1) + (_verticalGap * Row) >= e.Y) Then
                    nk = Row * _columnCount + Column + (_scrollOffset * _columnCount) + 1

                    ' A slot past the last item counts as no item.
                    If nk <= _itemCount Then
                    Else
                        nk = 0
                    End If
                    ' Leaves only the column loop. Later rows cannot match the same Y, so nk is
                    ' kept.
                    Exit For
                End If
            Next
        Next


        ' Events fire only on change. Leaving an item for empty space raises HoverExited with 0.
        ' Every other change, including entering from empty space, raises HoverChanged with the
        ' new index.
        If nk <> _hoverIndex Then
            If nk = 0 AndAlso _hoverIndex > 0 Then
                RaiseEvent HoverExited(nk)
            Else
                RaiseEvent HoverChanged(nk)
            End If

            _hoverIndex = nk

        End If
    End Sub

    ''' <summary>
    ''' スクロールバーの使用
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub GridMouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel

        Dim Enb As Boolean = False
        If _itemCount > (_columnCount * _rowCount) Then
            '全ての項目を表示しきれない場合
            Dim xT As Int32 = Scroll.Top

            ' A positive Delta moves toward the first row.
            If e.Delta > 0 Then
                '上へスクロールする場合
                If _scrollOffset = 0 Then
                Else
                    ' Clamps to the first row and pins the thumb 1 px below the top edge.
                    If (_scrollOffset - _scrollStep) <= 0 Then
                        '上までスクロール
                        _scrollOffset = 0
                        Enb = True
                        xT = 1
                    Else
                        _scrollOffset -= _scrollStep
                        Enb = True
                        ' The thumb top is 1 + Fix(ratio*offset). With a ratio of 99, offset 1
                        ' gives 100.
                        xT = 1 + Fix(_scrollRatio * _scrollOffset)
                    End If
                End If
            Else
                '下へスクロールする場合
                Dim C As Int32 = CInt(Math.Ceiling(_itemCount / _columnCount) - _rowCount)

                ' C is the largest offset, Ceiling(items/columns) - rows. For example, 13 items, 4
                ' columns and 3 rows give 4 - 3 = 1.
                If _scrollOffset = C Then
                Else
                    If (_scrollOffset + _scrollStep) >= C Then
                        '下までスクロール
                        _scrollOffset = C
                        Enb = True
                        ' At the last offset the thumb is pinned flush with the bottom instead of
                        ' being placed by the truncated ratio.
                        xT = (Me.Height - Scroll.Height - 1)
                    Else
                        _scrollOffset += _scrollStep
                        Enb = True
                        xT = 1 + Fix(_scrollRatio * _scrollOffset)
                    End If
                End If
            End If

            If Enb = True Then
                ' The thumb moves only when the offset changed, and the grid is redrawn from the
                ' new first row.
                Scroll.Location = New Point(Scroll.Left, xT)

                DrawItems(_scrollOffset)
            End If
        End If
    End Sub

    ''' <summary>
    ''' スライダーのドラッグ開始
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ScrollMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Scroll.MouseDown
        ' The drag stays active until ScrollMouseUp.
        _dragging = True
        _dragOffset = e.Y
    End Sub

    ''' <summary>
    ''' スライダーのドラッグ中
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ScrollMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Scroll.MouseMove
        If _dragging = True Then
            'スライダーがドラッグの時だけ動作する
            Dim xL As Point = MyBase.PointToClient(System.Windows.Forms.Cursor.Position)

            '移動オフセット分、移動する
            If xL.Y - _dragOffset > 1 AndAlso xL.Y - _dragOffset <= Me.Height - Scroll.Height - 2 Then
                ' Uses the cursor position in grid coordinates, because e.Y is relative to the
                ' moving thumb. The move is applied only while the new top lies between 1
                ' (exclusive) and Height - thumb - 2.
                Scroll.Location = New Point(Scroll.Left, xL.Y - _dragOffset)
                ' The track is split into maxOffset+1 equal bands. For example, a 99 px track with
                ' maxOffset 1 gives 49.5 px bands, so top 40 maps to 0 and top 60 maps to 1.
                Dim S As Int32 = CInt(Fix(Scroll.Top / ((Me.Height - 2 - Scroll.Height) / (Math.Ceiling(_itemCount / _columnCount) - _rowCount + 1))))

                ' Clamps S to the largest offset, Ceiling(items/columns) - rows.
                If S > Math.Ceiling(_itemCount / _columnCount) - _rowCount Then
                    S = CInt(Math.Ceiling(_itemCount / _columnCount) - _rowCount)
                End If

                ' The grid is redrawn only when the offset changes.
                If _scrollOffset <> S Then
                    _scrollOffset = S
                    DrawItems(_scrollOffset)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' スライダーのドラッグ終了
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ScrollMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Scroll.MouseUp
        ' The drag range stops short of both ends, so the thumb is snapped flush when the offset
        ' is at the first or last row.
        _dragging = False
        Dim xT As Int32 = Scroll.Top

        If _scrollOffset = 0 Then
            xT = 1
        ElseIf _scrollOffset = Math.Ceiling(_itemCount / _columnCount) - _rowCount Then
            xT = (Me.Height - Scroll.Height - 1)
        End If

        If Scroll.Top <> xT Then
            Scroll.Location = New Point(Scroll.Left, xT)
        End If

    End Sub

    ''' <summary>
    ''' スライダーマウスオーバー時
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ScrollMouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Scroll.MouseEnter
        ' Repaints the thumb bitmap with the hover colour. ScrollMouseLeave restores _scrollColor.
        Using g As Graphics = Graphics.FromImage(Scroll.Image)
            Dim B As SolidBrush = New SolidBrush(_scrollHoverColor)
            g.FillRectangle(B, New Rectangle(0, 0, Scroll.Width, Scroll.Height))
            B.Dispose()
        End Using
        Scroll.Refresh()
    End Sub

    ''' <summary>
    ''' スライダーマウスが外に出た時
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ScrollMouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Scroll.MouseLeave
        Using g As Graphics = Graphics.FromImage(Scroll.Image)
            Dim B As SolidBrush = New SolidBrush(_scrollColor)
            g.FillRectangle(B, New Rectangle(0, 0, Scroll.Width, Scroll.Height))
            B.Dispose()
        End Using
        Scroll.Refresh()
    End Sub

#End Region

    ''' <summary>
    ''' Raised for each cell that DrawItems or DrawCell paints, so the host draws the cell content.
    ''' </summary>
    Public Event CellPainting As CellPaintHandler
    Public Event HoverChanged As HoverChangedHandler
    Public Event HoverExited As HoverExitedHandler
    Public Event LeftClicked As LeftClickHandler
    Public Event RightClicked As RightClickHandler
    ''' <summary>
    ''' Raised on a click before the toggle, with the ID and the proposed new state.
    ''' </summary>
    Public Event Selecting As SelectingHandler
    Public Event EmptyRightClicked As EmptyRightClickHandler

    ''' <summary>
    ''' g is the bitmap graphics, and Left/Top/Width/Height give the cell rectangle within it.
    ''' </summary>
    Public Delegate Sub CellPaintHandler(ByRef g As Graphics, ByVal Index As Int32, ByVal ID As Int32, ByVal Selected As Boolean, ByVal Left As Int32, ByVal Top As Int32, ByVal Width As Int32, ByVal Height As Int32)
    Public Delegate Sub HoverChangedHandler(ByVal Index As Int32)
    Public Delegate Sub HoverExitedHandler(ByVal Index As Int32)
    Public Delegate Sub EmptyRightClickHandler()
    ''' <summary>
    ''' Setting Cancel to True stops the whole click handling. Setting ReDraw to False skips only
    ''' the cell repaint.
    ''' </summary>
    Public Delegate Sub SelectingHandler(ByVal Index As Int32, ByVal Selected As Boolean, ByRef Cancel As Boolean, ByRef ReDraw As Boolean)
    Public Delegate Sub LeftClickHandler(ByVal Index As Int32, ByVal Selected As Boolean)
    Public Delegate Sub RightClickHandler(ByVal Index As Int32, ByVal Selected As Boolean)

End Class
