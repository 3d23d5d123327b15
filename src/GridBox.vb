'スクロール可能な一覧表コントロール
Public Class GridBox
    Inherits System.Windows.Forms.PictureBox

    Public Event CellClicked As CellClickHandler            'セルをクリックしたとき
    Public Event CellHovered As CellHoverHandler            'マウスカーソルがセルに移動したとき
    Public Event RowLeft As RowLeaveHandler                 'マウスカーソルがセル範囲外に移動したとき
    Public Event RowClicked As RowClickHandler              'ソート後にチェックされている行を通知するとき
    Public Event ThumbPressed As ThumbPressHandler          '行の上でマウスボタンが押されたとき
    Public Event FeedbackRequested As FeedbackHandler
    Private WithEvents ScrollBar As PictureBox 'スクロールバー
    Private Items As Collection                         'Item("header" & n)でカラム定義を取得する
    Private headers As New ArrayList                    '行データ格納用(表示前は空: LastRowIndex は -1)
    Private Com As SortableColumns = New SortableColumns    'ソート設定
    Private bDrag As Boolean = False                    '描画を止めているかどうか
    Private scrollbarColor As Color = Color.White       'スクロールバー枠の色
    Private bgColor As Color = Color.Goldenrod          'スクロールバーの色
    Private scrollbarW As Integer = 20                  'スクロールバーの幅
    Private blank As Integer = 1                        'スクロールバー上端の余白
    Private bDown As Boolean = False    'マウスボタンが押されているか
    Private downPos As Integer = 0      'マウスボタンを押した位置（スクロールバー内の座標）
    Private lineColor1 As Color = Color.White     '罫線の色
    Private lineColor2 As Color = Color.Black     '罫線の影の色
    Private rowBgColor As Color = Color.Black     '行背景色
    Private rowBgAlpha As Integer = 50            '行背景色の透過度
    Private bar1Alpha As Integer = 50              '棒グラフの透過度
    Private bar1Color As Color = Color.Green      '棒グラフの色
    Private posRow As Integer                     'マウスカーソルが指している行（headersの要素番号）
    Private selectColumn As Integer               'マウスカーソルが指しているカラム
    Private drawLineNum As Integer                '描画する行数
    Private nowTitleNum As Integer                'カラム数 - 1
    Private headerPos As Integer                  '先頭に表示する行
    Private colNameH As Integer = 20              'カラムの高さ
    Private itemNum As Integer = 20               '一画面の行数
    Private itemH As Integer = 20                 '行の高さ
    Private bSelectHeaderCheck As Boolean = False '複数の行にチェックを付けるか
    Private selectHeader As Integer               '選択された行
    Private CheckNum As Integer                   'チェック状態を持つ列番号
    Private textTextSize As Integer = 12          '行のフォントサイズ
    Private colNameTextSize As Integer = 12       'カラムのフォントサイズ
    Private textSelectedColor As Color = Color.Gold   '行の文字色
    Private colNameColor As Color = Color.White       'カラムの文字色
    Private moveHeight As Double                  'スクロールバーの１行あたりの移動量
    Private posX As Integer                       'マウスカーソルのX座標
    Private bSelectHeader As Boolean = True       'ヘッダーをクリックしてソートを行うかフラグ
    Private selectItemNum As Boolean = False      '行をクリックしてチェックを付けるかフラグ
    Private bClickHeader As Boolean = False       'マウスカーソルがセル範囲にあるか
    Private bSelectAfterDrag As Boolean = False   'マウスボタンを押したときThumbPressedイベントを発生させるか
    Private titleLine() As Integer                'カラムの左端の座標
    Private jumpNum As Integer = 1                'ホイール１回でスクロールする行数
    Private mouseDownRow As Integer               'マウスカーソルが指している枠の行（1から）
    Private headerW As Integer                    'カラム全体の幅
    Private frameColor As Color = Color.Aqua      '選択されている行の枠の色
    Private bStretch As Boolean = False           '行の内側の縦線を描かないかどうか
    Private scrollerColor As Color = Color.Gold   'スクロールバーにマウスカーソルが乗ったときの色

    '******************************************************************************
    ' プロパティ定義
    '******************************************************************************
    Public Property GridBackColor() As Color
        Get
            ' GridBackColor maps to scrollbarColor. DrawSelectCell uses it for the frame drawn
            ' around the scrollbar track, and only when there are more rows than PageRowCount.
            Return scrollbarColor
        End Get
        Set(ByVal value As Color)
            scrollbarColor = value
        End Set
    End Property
    ''' <summary>
    ''' ThumbColor maps to bgColor. CreateBitMap fills the thumb image with it, and so does
    ''' ScrollBar_MouseLeave. A change made after CreateCList shows only at the next mouse leave or
    ''' the next CreateCList.
    ''' </summary>
    Public Property ThumbColor() As Color
        Get
            Return bgColor
        End Get
        Set(ByVal value As Color)
            bgColor = value
        End Set
    End Property
    Public Property LineColor() As Color
        Get
            Return lineColor1
        End Get
        Set(ByVal value As Color)
            lineColor1 = value
        End Set
    End Property
    Public Property LineShadowColor() As Color
        Get
            Return lineColor2
        End Get
        Set(ByVal value As Color)
            lineColor2 = value
        End Set
    End Property
    ''' <summary>
    ''' BorderColor maps to rowBgColor. DrawBackColor tints every cell with it, together with
    ''' OverlayAlpha, over the copied parent image.
    ''' </summary>
    Public Property BorderColor() As Color
        Get
            Return rowBgColor
        End Get
        Set(ByVal value As Color)
            rowBgColor = value
        End Set
    End Property
    Public Property OverlayAlpha() As Integer
        Get
            Return rowBgAlpha
        End Get
        Set(ByVal value As Integer)
            rowBgAlpha = value
        End Set
    End Property
    Public Property BarAlpha() As Integer
        Get
            Return bar1Alpha
        End Get
        Set(ByVal value As Integer)
            bar1Alpha = value
        End Set
    End Property
    Public Property BarColor() As Color
        Get
            Return bar1Color
        End Get
        Set(ByVal value As Color)
            bar1Color = value
        End Set
    End Property
    ''' <summary>
    ''' HeaderHeight is read by CreateCList and CreateBitMap, so set it before loading data. A value
    ''' of 0 stops the column titles from being drawn, and the rows start at the top.
    ''' </summary>
    Public Property HeaderHeight() As Integer
        Get
            Return colNameH
        End Get
        Set(ByVal value As Integer)
            colNameH = value
        End Set
    End Property
    ''' <summary>
    ''' PageRowCount caps the visible rows. With more rows than this, the height is fixed at this
    ''' many rows, and the scrollbar column is added to the width.
    ''' </summary>
    Public Property PageRowCount() As Integer
        Get
            Return itemNum
        End Get
        Set(ByVal value As Integer)
            itemNum = value
        End Set
    End Property
    Public Property RowHeight() As Integer
        Get
            Return itemH
        End Get
        Set(ByVal value As Integer)
            itemH = value
        End Set
    End Property
    ''' <summary>
    ''' When True, a click toggles each row's check on its own. When False, only one row is checked
    ''' at a time, and selectHeader tracks it.
    ''' </summary>
    Public Property UseCheckBoxes() As Boolean
        Get
            Return bSelectHeaderCheck
        End Get
        Set(ByVal value As Boolean)
            bSelectHeaderCheck = value
        End Set
    End Property
    ''' <summary>
    ''' This value is stored in textTextSize, which DrawITem uses for row cell text, not for the
    ''' column titles.
    ''' </summary>
    Public Property HeaderFontSize() As Integer
        Get
            Return textTextSize
        End Get
        Set(ByVal value As Integer)
            textTextSize = value
        End Set
    End Property
    ''' <summary>
    ''' This value is stored in colNameTextSize, which DrawSelectCell uses for the column titles.
    ''' </summary>
    Public Property CellFontSize() As Integer
        Get
            Return colNameTextSize
        End Get
        Set(ByVal value As Integer)
            colNameTextSize = value
        End Set
    End Property
    Public Property TextColor() As Color
        Get
            Return textSelectedColor
        End Get
        Set(ByVal value As Color)
            textSelectedColor = value
        End Set
    End Property
    Public Property HeaderTextColor() As Color
        Get
            Return colNameColor
        End Get
        Set(ByVal value As Color)
            colNameColor = value
        End Set
    End Property
    Public Property AllowSort() As Boolean
        Get
            Return bSelectHeader
        End Get
        Set(ByVal value As Boolean)
            bSelectHeader = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only here: its value comes from the checkOnClick argument of CreateCList.
    ''' </summary>
    Public ReadOnly Property AllowCheck() As Boolean
        Get
            Return selectItemNum
        End Get
    End Property
    Public Property ScrollStep() As Integer
        Get
            Return jumpNum
        End Get
        Set(ByVal value As Integer)
            jumpNum = value
        End Set
    End Property
    Public Property SelectionColor() As Color
        Get
            Return frameColor
        End Get
        Set(ByVal value As Color)
            frameColor = value
        End Set
    End Property
    ''' <summary>
    ''' When True, inner vertical lines are omitted. Only the left edge of the first column and the
    ''' right edge of the last column are drawn.
    ''' </summary>
    Public Property HighlightFirstLast() As Boolean
        Get
            Return bStretch
        End Get
        Set(ByVal value As Boolean)
            bStretch = value
        End Set
    End Property
    Public Property ThumbHoverColor() As Color
        Get
            Return scrollerColor
        End Get
        Set(ByVal value As Color)
            scrollerColor = value
        End Set
    End Property
    ''' <summary>
    ''' The header click handler toggles the clicked column in this object and builds a
    ''' ColumnComparer from it to sort the rows.
    ''' </summary>
    Public Property SortSettings() As SortableColumns
        Get
            Return Com
        End Get
        Set(ByVal value As SortableColumns)
            Com = value
        End Set
    End Property
    '----------------------------------------------------------
    ' 自分自身をBitMapにして返す
    '----------------------------------------------------------
    Public ReadOnly Property Snapshot() As System.Drawing.Bitmap
        Get
            ' Paints the control's Image, then the thumb image at its current location, into a new
            ' bitmap the size of the client area. The caller receives that bitmap and is
            ' responsible for it. Image must already exist, so call this only after CreateCList.
            Dim bmp As Bitmap
            bmp = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.DrawImage(Me.Image, _
                            0, _
                            0, _
                            New Rectangle(0, 0, bmp.Width, bmp.Height), _
                            GraphicsUnit.Pixel)
                If Me.ScrollBar.Visible Then
                    g.DrawImage(Me.ScrollBar.Image, _
                                Me.ScrollBar.Location.X, _
                                Me.ScrollBar.Location.Y, _
                                New Rectangle(0, 0, Me.ScrollBar.ClientSize.Width, Me.ScrollBar.ClientSize.Height), _
                                GraphicsUnit.Pixel)
                End If
            End Using
            Return bmp
        End Get
    End Property
    '描画を止める
    Public Sub PauseUpdates()
        ' Only AdjustCellsByIndex and SetCell check this flag. Mouse, wheel and Redraw repaints
        ' still happen while paused.
        bDrag = True
    End Sub
    '描画を再開する
    Public Sub ResumeUpdates()
        bDrag = False
        ' Passes mouseDownRow so the hover frame stays on the row under the cursor. Values of 0 or
        ' -1 draw no frame.
        DrawSelectCell(headerPos, mouseDownRow)
    End Sub

    '行のチェック
    Default Public ReadOnly Property CellChack(ByVal line As Integer) As Boolean
        Get
            ' True only when the check column holds exactly "1". A line outside 0 to Count-1 gives
            ' False.
            Dim ans As Boolean = False
            If 0 <= line AndAlso line < headers.Count Then
                If CType(headers(line), FieldRow).GetText(CheckNum) = "1" Then ans = True
            End If
            Return ans
        End Get
    End Property
    '列の値に加算し、別の列の値から減算する
    Public Sub AdjustCellsByIndex(ByVal row As Integer, ByVal column As Integer, ByVal header As Integer, ByVal num As Integer)
        ' Both cells must be numeric, or nothing changes. For example, column "5", header "10" and
        ' num 3 become "8" and "7". Here header is a column index, not a row. A bad row index or
        ' any other exception is swallowed silently.
        Try
            Dim rowData As FieldRow = CType(headers(row), FieldRow)
            If IsNumeric(rowData.GetText(column)) AndAlso IsNumeric(rowData.GetText(header)) Then
                rowData.SetText(column, CStr(CInt(rowData.GetText(column)) + num))
                rowData.SetText(header, CStr(CInt(rowData.GetText(header)) - num))
            End If
            rowData = Nothing

            'セルを描画する
            If Me.bDrag = False Then
                DrawSelectCell(headerPos, mouseDownRow)
            End If
        Catch ex As Exception
        End Try
    End Sub
    '列の値に加算し、別の列の値から減算する（カラム名指定）
    Public Sub AdjustCellsByHeader(ByVal row As Integer, ByVal column1 As String _
                                                     , ByVal column2 As String _
                                                     , ByVal num As Integer)
        Try
            Dim Header_No1 As Integer = -1
            Dim Header_No2 As Integer = -1
            ' Scans every column definition. Index is 1-based, hence the -1. Because of the
            ' ElseIf, passing the same name twice sets only Header_No1, so no adjustment happens.
            ' An unknown name also leaves the cells unchanged.
            For Each key As ColumnDefinition In Items
                If key.FieldName = column1 Then
                    Header_No1 = key.Index - 1
                ElseIf key.FieldName = column2 Then
                    Header_No2 = key.Index - 1
                End If
            Next
            If Header_No1 >= 0 AndAlso Header_No2 >= 0 Then
                AdjustCellsByIndex(row, Header_No1, Header_No2, num)
            End If
        Catch ex As Exception
        End Try
    End Sub


    '列の値取得
    Public Function GetCell(ByVal row As Integer, ByVal column As Integer) As String
        ' Any exception, such as a row index out of range, leaves the empty-string default as the
        ' result.
        GetCell = ""
        Try
            GetCell = CType(headers(row), FieldRow).GetText(column)
        Catch ex As Exception

        End Try
    End Function
    '列の値セット
    Public Sub SetCell(ByVal row As Integer, ByVal column As Integer, ByVal value As String)
        Try
            CType(headers(row), FieldRow).SetText(column, value)
            'セルを描画する
            If Me.bDrag = False Then
                ' Passes 0, so the hover frame disappears until the mouse moves to another row.
                DrawSelectCell(headerPos, 0)
            End If

        Catch ex As Exception

        End Try
    End Sub


    'カラムの値取得
    Public Function GetCellByHeader(ByVal row As Integer, ByVal column As String) As String
        GetCellByHeader = ""
        ' When no definition matches the name, kColumn keeps its default of 0, so the first
        ' column's text is returned.
        Dim kColumn As Integer
        For Each key As ColumnDefinition In Items
            If key.FieldName = column Then
                kColumn = key.Index - 1
                Exit For
            End If
        Next
        Try
            GetCellByHeader = CType(headers(row), FieldRow).GetText(kColumn)
        Catch ex As Exception

        End Try
    End Function
    '最後の行番号
    Public ReadOnly Property LastRowIndex() As Integer
        Get
            ' Gives -1 before CreateCList or when the row list is empty.
            Return headers.Count - 1
        End Get
    End Property
    '選択されている行
    Public ReadOnly Property SelectedRow() As Integer
        Get
            ' -1 when nothing is selected. Only single-check clicks and the post-sort search
            ' update it; multi-check toggles do not.
            Return selectHeader
        End Get

    End Property
    '-------------------------------------------
    ' カラム定義と行データをセットして表示する
    ' columns: "header1"～"headerN" のカラム定義、rows: FieldRow の並び
    ' checkOnClick: 行をクリックしてチェックを付けるか
    '-------------------------------------------
    Public Sub CreateCList(ByVal columns As Collection, ByVal rows As ArrayList, ByVal checkOnClick As Boolean)
        ' Keeps references to the caller's collection and ArrayList. A header-click sort therefore
        ' reorders the caller's list in place, and cell edits write into the caller's FieldRow
        ' objects.
        Me.Items = columns
        Me.headers = rows
        Me.selectItemNum = checkOnClick
        '先頭が「選択」列ならその列にチェックを持ち、なければどの列にも持たない
        Me.CheckNum = If(columns.Count > 0 AndAlso CType(columns("header1"), ColumnDefinition).FieldName = "選択", 0, -1)
        Me.nowTitleNum = columns.Count - 1
        'カラムの左端の座標とカラム全体の幅
        ReDim Me.titleLine(Math.Max(Me.nowTitleNum, 0))
        Me.headerW = 0
        ' Each column's left edge is the running sum of the widths before it. For example, widths
        ' 50, 80 and 30 give titleLine 0, 50, 130 and headerW 160.
        For i As Integer = 0 To Me.nowTitleNum
            Me.titleLine(i) = Me.headerW
            Me.headerW += CType(columns("header" & CStr(i + 1)), ColumnDefinition).Width
        Next
        Me.headerPos = 0
        Me.selectHeader = -1
        Me.mouseDownRow = -1
        Me.drawLineNum = Math.Min(rows.Count, Me.itemNum)
        ' Must run after headerW is known and before the thumb is sized. CreateBitMap resizes the
        ' control and resets the thumb to full track height.
        Call CreateBitMap()

        'スクロールバー：つまみの高さは表示行の割合、moveHeight は１行あたりの移動量
        ScrollBar.Visible = rows.Count > Me.itemNum
        If ScrollBar.Visible Then
            ' Track height comes from the new control height. For example, with itemNum 20, itemH
            ' 20, colNameH 20 and no border, Height is 420 and track is 398. With 100 rows, thumbH
            ' = 398*20\100 = 79, and moveHeight = (398-79)/(100-20) = 3.9875 pixels per row.
            Dim track As Integer = Me.Height - Me.colNameH - 2
            Dim thumbH As Integer = Math.Max(10, track * Me.itemNum \ rows.Count)
            ScrollBar.Size = New Size(Me.scrollbarW - 2, thumbH)
            ScrollBar.Location = New Point(Me.headerW + 1, 1 + Me.colNameH)
            ' The divisor is positive here, because the scrollbar is visible only when rows.Count
            ' exceeds itemNum, which makes drawLineNum equal itemNum.
            Me.moveHeight = (track - thumbH) / (rows.Count - Me.drawLineNum)
        End If

        Me.Visible = True
        Call DrawSelectCell(Me.headerPos, 0)
    End Sub
    '-------------------------------------------
    ' コンストラクタ
    '-------------------------------------------
    Public Sub New()
        ' The control stays hidden until CreateCList shows it.
        Call InitializeComponent()
    End Sub
    '-------------------------------------------
    ' 初期化コード
    '-------------------------------------------
    Private Sub InitializeComponent()
        'コントロール名
        Me.Name = "PictureBox"
        Me.Visible = False

        'スクロールバーの設定
        Me.ScrollBar = New PictureBox()
        ScrollBar.Visible = False
        Me.Controls.Add(Me.ScrollBar)

    End Sub

    '―――――――――――――――――――――――――――――――――――――――――――――――――――――――
    'プロシージャ：再描画を行う
    '―――――――――――――――――――――――――――――――――――――――――――――――――――――――
    Public Sub Redraw()
        Call DrawSelectCell(headerPos, 0)
    End Sub
    Private Sub CreateBitMap()
        'コントロールの大きさを行数に合わせる
        Dim width As Integer = Me.headerW
        Dim height As Integer = 0
        ' Height fits all rows when they fit on one page. Otherwise it is fixed at itemNum rows,
        ' and scrollbarW is added to the width for the track.
        If headers.Count <= Me.itemNum Then
            height = Me.colNameH + headers.Count * Me.itemH
        Else
            height = Me.colNameH + Me.itemNum * Me.itemH
            width = width + Me.scrollbarW

        End If

        ' Releases the previous images before new bitmaps replace them on each CreateCList.
        GraphicsHelpers.ReleaseImage(Me)

        Dim bmp As Bitmap = New Bitmap(width, height)
        '水平解像度と垂直解像度を設定する
        bmp.SetResolution(96.012, 96.012)
        Me.Image = bmp

        ' Makes the client area match the bitmap, so Me.Height, used for scrollbar math and hit
        ' testing, follows the row count.
        Me.ClientSize = New Size(bmp.Width, bmp.Height)

        GraphicsHelpers.ReleaseImage(Me.ScrollBar)
        ' The thumb bitmap is sized to the whole track, 2 pixels smaller each way than the
        ' control, so it still covers the thumb after CreateCList shrinks the thumb.
        Dim bmp2 As Bitmap = New Bitmap(Me.scrollbarW - 2, bmp.Height - 2)
        'ビットマップに対応するGraphicsの取得
        Using g As Graphics = Graphics.FromImage(bmp2)
            Dim b As SolidBrush = New SolidBrush(Me.bgColor)
            g.FillRectangle(b, New Rectangle(0, 0, bmp2.Width, bmp2.Height))
            b.Dispose()
        End Using
        ScrollBar.Image = bmp2
        ScrollBar.Size = New Size(Me.scrollbarW - 2, bmp.Height - 2)

    End Sub

    'クリックされた行を選択状態にする
    Private Sub selectItem(ByVal Item As Integer, ByVal bselect As Boolean)
        ' Writes "1" or "0" into the check column of the row. An invalid row index is swallowed.
        Try
            Dim treasureNum As FieldRow = CType(headers(Item), FieldRow)
            If bselect = False Then
                treasureNum.SetText(CheckNum, "0")
            Else
                treasureNum.SetText(CheckNum, "1")
            End If
        Catch ex As Exception

        End Try
    End Sub
    '選択されているかどうか
    Private Function CheckSelectItem(ByVal Item As Integer) As Boolean
        Dim ans As Boolean = False
        Try
            Dim treasureNum As FieldRow = CType(headers(Item), FieldRow)
            ' Any text other than "0" counts as checked here. CellChack, by contrast, requires
            ' exactly "1".
            If treasureNum.GetText(CheckNum) <> "0" Then
                ans = True
            End If
        Catch ex As Exception

        End Try
        Return ans
    End Function
    Private Sub CheckSelect(ByVal Item As Integer)
        ' Single-check mode: the previous row is cleared first. For example, with selectHeader 3,
        ' clicking row 5 sets row 3 to "0", row 5 to "1" and selectHeader to 5. Clicking row 5
        ' again sets it to "0" and selectHeader to -1.
        If Me.bSelectHeaderCheck = False Then
            If Me.selectHeader <> -1 Then    'すでに選択されていたら
                selectItem(Me.selectHeader, False)
            End If
            If Me.selectHeader <> Item Then
                selectItem(Item, True)
                Me.selectHeader = Item
            Else
                Me.selectHeader = -1
            End If
        Else
            selectItem(Item, Not Me.CheckSelectItem(Item))
        End If
    End Sub

    ''' <summary>
    ''' Repaints everything into Image in order: background, column titles, visible rows, hover
    ''' frame, scrollbar frame, then Refresh. Rows startRow to startRow+drawLineNum-1 must exist in
    ''' headers. dotLine is the 1-based visible row to frame.
    ''' </summary>
    Private Sub DrawSelectCell(ByVal startRow As Integer, Optional ByVal dotLine As Integer = 0)
        Using bmp As Graphics = Graphics.FromImage(Me.Image)
            Call DrawBackColor(bmp, 0, 0, Me.Width, Me.Height, Me.rowBgColor, Me.rowBgAlpha)  '行の背景色

            If Me.colNameH > 0 Then
                '列タイトルがある場合
                For i As Integer = 0 To Me.nowTitleNum
                    Dim tab As ColumnDefinition = CType(Items("header" & CStr(i + 1)), ColumnDefinition)
                    '縦線を描くか
                    Dim left As Boolean = True
                    Dim right As Boolean = True
                    ' With bStretch, only the outer edges get vertical lines. The first column
                    ' keeps its left line and the last column keeps its right line.
                    If bStretch Then
                        left = False
                        right = False
                        If i = 0 Then
                            right = False
                            left = True
                        ElseIf i = nowTitleNum Then
                            left = False
                            right = True
                        End If
                    End If

                    '-----------------------------------------------
                    '列の枠描画
                    Call DrawBox(bmp, Me.titleLine(i), 0, tab.Width - 1, Me.colNameH - 1, Me.lineColor1, Me.lineColor2, left, right)

                    '-----------------------------------------------
                    '列タイトル
                    Call DrawCellText(bmp, tab.FieldName, Me.titleLine(i) + 1, 1, tab.Width - 1, Me.colNameH - 1, Me.colNameColor, Me.colNameTextSize, StringAlignment.Center)

                Next
            End If
            '行の描画
            For i As Integer = 1 To Me.drawLineNum
                Call DrawCell(bmp, i - 1, startRow)
            Next

            ' Drawn after the rows so the frame lies on top of them. 0 or -1 draws no frame.
            If dotLine > 0 AndAlso dotLine <= drawLineNum Then
                Call DrawDotLine(bmp, dotLine)
            End If

            If Me.headers.Count > Me.itemNum Then
                Call MiscTools.DrawBorder(bmp, New Rectangle(Me.headerW, Me.colNameH, Me.scrollbarW, Me.Height - Me.colNameH), 1, Me.scrollbarColor)   'スクロールバー枠
            End If

        End Using
        MyBase.Refresh()

    End Sub
    '１行描画
    Private Sub DrawCell(ByRef g As Graphics, ByVal num As Integer, ByVal headerPos As Integer)
        ' num is the 0-based visible row. The headerPos parameter hides the field of the same
        ' name, and the row drawn is headers(num + headerPos).
        Dim treasureNum As FieldRow = CType(headers(num + headerPos + 0), FieldRow)

        For i As Integer = 0 To Me.nowTitleNum
            Dim tab As ColumnDefinition = CType(Items("header" & CStr(i + 1)), ColumnDefinition)
            '縦線を描くか
            Dim left As Boolean = True
            Dim right As Boolean = True
            If bStretch Then
                left = False
                right = False
                If i = 0 Then
                    right = False
                    left = True
                ElseIf i = nowTitleNum Then
                    left = False
                    right = True
                End If
            End If
            Dim leftpos As Integer = Me.titleLine(i)
            ' For example, with colNameH 20, itemH 20 and num 2, the row starts at y 60.
            Dim toppos As Integer = Me.colNameH + num * Me.itemH
            Call DrawITem(g, tab, treasureNum, i, leftpos, toppos, tab.Width, Me.itemH, left, right)
        Next
    End Sub
    Private Sub DrawITem(ByRef g As Graphics, ByVal tab As ColumnDefinition, ByVal abf As FieldRow, ByVal col As Integer, ByVal leftpos As Integer, ByVal toppos As Integer, ByVal mapW As Integer, ByVal mapH As Integer, Optional ByVal left As Boolean = True, Optional ByVal right As Boolean = True)
        Call DrawBackColor(g, leftpos, toppos, mapW, mapH, Me.rowBgColor, Me.rowBgAlpha)  '行の背景色

        ' Each ColumnKind draws differently. Header shows a two-state image, Summary draws a bar
        ' behind its text, and Image draws one frame from a strip. Data draws only text.
        Select Case tab.Kind
            Case ColumnDefinition.ColumnKind.Header
                Call DrawCellBoxText(g, leftpos, toppos, mapW, mapH, abf.GetText(col), tab.GetImage())

            Case ColumnDefinition.ColumnKind.Summary
                ' Bar width is the value's share of Spacing minus Offset, clamped to the cell. For
                ' example, mapW 100, value 30, Spacing 60 and Offset 0 give 50 pixels.
                Dim barw As Integer = CInt(Fix(mapW * (CDbl(abf(col)) / CDbl(tab.Spacing - tab.Offset))))
                If barw < 0 Then
                    barw = 0
                ElseIf barw > mapW Then
                    barw = mapW
                End If

                If barw > 0 Then
                    Call DrawBackColor(g, leftpos, toppos, barw, mapH, bar1Color, bar1Alpha)  '棒グラフ
                End If

            Case ColumnDefinition.ColumnKind.Image
                ' The image is a vertical strip of Spacing equal frames, and the cell value picks
                ' the frame. For example, a 64-pixel strip with Spacing 4 has 16-pixel frames, so
                ' value 2 reads from y 32.
                Dim pitctureH As Integer = tab.GetImage().Height \ tab.Spacing
                Dim imageTop As Integer = toppos + ((mapH - pitctureH) \ 2)
                Dim lefpos As Integer = leftpos
                If tab.HeaderAlignment = StringAlignment.Center Then
                    lefpos = lefpos + ((mapW - tab.GetImage().Width) \ 2)
                ElseIf tab.HeaderAlignment = StringAlignment.Far Then
                    lefpos = lefpos + ((mapW - tab.GetImage().Width))
                End If
                g.DrawImage(tab.GetImage(), lefpos, imageTop, New Rectangle(0, pitctureH * CInt(abf(col)), tab.GetImage().Width, pitctureH), GraphicsUnit.Pixel)

        End Select

        'セルの文字を描画する
        If abf.GetText(col) <> "" Then
            ' Text is drawn only for Data and Summary columns. When AltText is not "0", it is read
            ' as a hex colour after "#" and overrides TextColor.
            If tab.Kind = ColumnDefinition.ColumnKind.Data OrElse tab.Kind = ColumnDefinition.ColumnKind.Summary Then
                Dim fontColor As Color = Me.textSelectedColor
                If abf.GetAltText(col) <> "0" Then
                    fontColor = ColorTranslator.FromHtml("#" & abf.GetAltText(col))
                End If
                Call DrawCellText(g, abf.GetText(col), leftpos, toppos, mapW, mapH, fontColor, Me.textTextSize, tab.CellAlignment)

            End If
        End If

        'セルの枠描画
        Call DrawBox(g, leftpos, toppos, mapW - 1, mapH - 1, Me.lineColor1, Me.lineColor2, left, right)

    End Sub
    '枠付文字列の描画（値が"0"以外なら画像の下半分を使う）
    Private Sub DrawCellBoxText(ByRef g As Graphics, ByVal leftPos As Integer, ByVal toppos As Integer, ByVal mapW As Integer, ByVal mapH As Integer, _
                                ByVal txt As String, ByVal img As Bitmap)
        ' The image stacks two states. The top half is used when the text is "0", and the bottom
        ' half otherwise. Both halves are centred in the cell, using half the image height.
        Dim srcTop As Integer = 0
        Dim drawLeft As Integer = leftPos + (mapW - img.Width) \ 2
        Dim drawTop As Integer = toppos + (mapH - img.Height \ 2) \ 2
        If txt <> "0" Then
            srcTop = img.Height \ 2
        End If
        g.DrawImage(img, drawLeft, drawTop, New Rectangle(0, srcTop, img.Width, img.Height \ 2), GraphicsUnit.Pixel)
    End Sub
    'セルの枠描画
    Private Sub DrawBox(ByRef g As Graphics, ByVal leftPos As Integer, ByVal toppos As Integer, ByVal mapW As Integer, ByVal mapH As Integer, _
                               ByVal lineC1 As Color, ByVal lineC2 As Color, Optional ByVal left As Boolean = True, Optional ByVal right As Boolean = True)
        Dim line1 As New Pen(lineC1, 1)
        Dim line2 As New Pen(lineC2, 1)

        '枠描画
        g.DrawLine(line1, leftPos, toppos, leftPos + mapW, toppos)              '上
        g.DrawLine(line2, leftPos, toppos + mapH, leftPos + mapW, toppos + mapH)  '下
        If left Then
            g.DrawLine(line1, leftPos, toppos, leftPos, toppos + mapH)            '左
        End If
        If right Then
            g.DrawLine(line2, leftPos + mapW, toppos + 1, leftPos + mapW, toppos + mapH)            '右
        End If

        'オブジェクトの破棄
        line1.Dispose()
        line2.Dispose()
    End Sub
    'セル描画
    Private Sub DrawCellText(ByRef g As Graphics, ByVal txt As String, ByVal leftPos As Integer, ByVal toppos As Integer, _
                             ByVal mapW As Integer, ByVal mapH As Integer, ByVal brushColor As Color, ByVal fontsize As Integer, ByRef hAlign As StringAlignment)
        ' A font, brush and format are created and disposed on every call, so each cell text drawn
        ' costs three allocations.
        Dim font As New Font("MS UI Gothic", fontsize)
        Dim brush As New SolidBrush(brushColor)
        Dim sf As New StringFormat()
        sf.Alignment = hAlign
        sf.LineAlignment = StringAlignment.Center

        g.DrawString(txt, font, brush, New RectangleF(leftPos, toppos, mapW, mapH), sf)
        'オブジェクトの破棄
        font.Dispose()
        brush.Dispose()
        sf.Dispose()

    End Sub
    Private Sub DrawBackColor(ByRef g As Graphics, ByVal leftPos As Integer, ByVal toppos As Integer, ByVal mapW As Integer, ByVal mapH As Integer, _
                              ByVal bgColor As Color, ByVal alpha As Integer)
        ' Copies the part of the parent's image that lies under this cell, to imitate
        ' transparency, then tints it. The parent must be a PictureBox with an Image. Without a
        ' parent, nothing is painted and the old pixels remain.
        If Not IsNothing(Me.Parent) Then
            Dim parentco As PictureBox = CType(Me.Parent, PictureBox)
            g.DrawImage(parentco.Image, leftPos, toppos, _
                        New Rectangle(Me.Left + leftPos, Me.Top + toppos, mapW, mapH), _
                            GraphicsUnit.Pixel)
            Call MiscTools.DrawTintedRectangle(g, New Point(leftPos, toppos), New Size(mapW, mapH), bgColor, alpha)  '行の背景色
        End If
    End Sub

    Private Sub DrawDotLine(ByRef g As Graphics, ByVal dotLine As Integer)
        Dim dotColor As New SolidBrush(frameColor)
        Dim Z As New Pen(dotColor, 2)
        ' Draws a 2-pixel frame inset 1 pixel inside the visible row, spanning all columns but not
        ' the scrollbar.
        g.DrawRectangle(Z, 1, Me.colNameH + ((dotLine - 1) * Me.itemH) + 1, Me.headerW - 2, Me.itemH - 2)
        Z.Dispose()
        dotColor.Dispose()

    End Sub
    '-------------------------------------------------------------------
    '　マウスカーソルが指している位置を選択する
    '-------------------------------------------------------------------
    '--------------------------------------
    ' スクロールバーでマウスボタンを押したとき
    '--------------------------------------
    Private Sub ScrollBar_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles ScrollBar.MouseDown
        bDown = True
        ' downPos is the grab offset inside the thumb, so the thumb keeps its position relative to
        ' the cursor while dragging.
        downPos = e.Y
    End Sub
    '--------------------------------------
    ' マウスが動いたとき
    '--------------------------------------
    Private Sub ScrollBar_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles ScrollBar.MouseMove

        'マウスボタンが押されているとき、スクロールバーを移動する
        If Not bDown Then Exit Sub

        '座標取得
        Dim cliantPos As Point = Me.PointToClient(System.Windows.Forms.Cursor.Position)

        'スクロールバーの座標移動
        If cliantPos.Y - Me.downPos <= Me.colNameH + 1 OrElse _
                        cliantPos.Y - downPos > Me.Height - ScrollBar.Height - 2 Then
            Exit Sub
        End If

        ScrollBar.Location = New Point(ScrollBar.Left, cliantPos.Y - downPos)

        'スクロールの描画
        Dim newHeader As Integer = CInt(Fix((ScrollBar.Top - Me.colNameH - Me.blank) / Me.moveHeight))
        If newHeader > headers.Count - drawLineNum Then
            newHeader = headers.Count - drawLineNum
        ElseIf newHeader < 0 Then
            newHeader = 0

        End If
        ' Repaints only when the first row actually changes. It passes 0, so the hover frame is
        ' dropped while dragging.
        If headerPos <> newHeader Then
            Me.headerPos = newHeader
            Call DrawSelectCell(Me.headerPos, 0)

        End If
    End Sub
    '--------------------------------------
    ' マウスボタンをはなしたとき
    '--------------------------------------
    Private Sub ScrollBar_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles ScrollBar.MouseUp

        bDown = False

        Dim jump As Integer = ScrollBar.Top
        ' At the first or last page, the thumb snaps exactly to the top (1+colNameH) or bottom
        ' (Height-thumb-1). Drag limits keep it from reaching those positions by itself.
        If headerPos = 0 Then
            jump = 1 + Me.colNameH
        ElseIf headerPos = headers.Count - drawLineNum Then
            jump = Me.Height - ScrollBar.Height - 1
        End If
        If Me.ScrollBar.Top <> jump Then
            ScrollBar.Location = New Point(ScrollBar.Left, jump)
        End If

    End Sub

    '--------------------------------------
    ' マウスが乗ったとき
    '--------------------------------------
    Private Sub ScrollBar_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ScrollBar.MouseEnter
        ' Repaints the thumb's own bitmap in the hover colour. Refresh is needed because the image
        ' is changed in place.
        Using g As Graphics = Graphics.FromImage(ScrollBar.Image)
            Dim b As SolidBrush = New SolidBrush(Me.scrollerColor)
            g.FillRectangle(b, New Rectangle(0, 0, ScrollBar.Width, ScrollBar.Height))
            b.Dispose()
        End Using
        ScrollBar.Refresh()
    End Sub
    '--------------------------------------
    ' マウスがはずれた時
    '--------------------------------------
    Private Sub ScrollBar_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles ScrollBar.MouseLeave
        Using g As Graphics = Graphics.FromImage(ScrollBar.Image)
            Dim b As SolidBrush = New SolidBrush(Me.bgColor)
            g.FillRectangle(b, New Rectangle(0, 0, ScrollBar.Width, ScrollBar.Height))
            b.Dispose()
        End Using
        ScrollBar.Refresh()
    End Sub
    '--------------------------------------
    ' マウスボタンを押したとき
    '--------------------------------------
    Private Sub Me_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        ' Only when bSelectAfterDrag is set and the cursor is over a data row is ThumbPressed
        ' raised, with the row index and this control.
        If Me.bSelectAfterDrag Then
            If Me.mouseDownRow > 0 Then
                RaiseEvent ThumbPressed(Me.posRow, Me)

            End If
        End If
    End Sub
    'セル範囲から外れたときの後始末
    Private Sub ClickReSet()
        ' RowLeft is raised and the frame removed only if a data row was hovered. Both states then
        ' reset, so wheel scrolling stops until the cursor re-enters the rows.
        If Me.mouseDownRow > 0 Then
            DrawSelectCell(Me.headerPos, 0)
            RaiseEvent RowLeft()
        End If
        Me.mouseDownRow = -1
        Me.bClickHeader = False
    End Sub
    '--------------------------------------
    ' マウスが動いたとき
    '--------------------------------------
    Private Sub Me_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
        Dim newPos As Integer = 0   ' 枠の行番号

        'マウスがセル範囲にあるかどうか
        If e.X >= 0 AndAlso e.X < Me.headerW _
                    AndAlso e.Y >= Me.colNameH AndAlso e.Y < Me.Height Then
            bClickHeader = True
        Else
            'セルに当たっていなかったら
            If Me.mouseDownRow >= 0 AndAlso Me.bClickHeader Then
                DrawSelectCell(Me.headerPos, 0)
                RaiseEvent RowLeft()

            End If
            Me.mouseDownRow = -1
            Me.bClickHeader = False
        End If

        '列の判定
        posX = e.X
        If Me.nowTitleNum > 0 Then
            ' The first left edge to the right of X gives the column before it, and past the last
            ' edge the last column is used. For example, with edges 0, 50, 130: X 70 gives column
            ' 1, and X 140 gives column 2.
            For i As Integer = 1 To Me.nowTitleNum
                If e.X < Me.titleLine(i) Then
                    Me.selectColumn = i - 1
                    Exit For
                ElseIf i = Me.nowTitleNum Then
                    Me.selectColumn = i
                End If
            Next
        Else
            selectColumn = 0
        End If

        '行の判定
        newPos = CInt(Math.Floor((e.Y - Me.colNameH) / Me.itemH)) + 1
        '座標の内容をセットしてカーソルが行範囲内にあるときのイベントを発生

        If e.Y < Me.colNameH OrElse newPos < 1 Then
            ' mouseDownRow 0 marks the title strip. Me_MouseClick uses this to start a sort.
            Me.mouseDownRow = 0
            Me.posRow = 0
            Exit Sub
        ElseIf e.X < 0 OrElse e.X > Me.Width OrElse e.Y < 0 OrElse e.Y >= Me.Height Then
            Me.mouseDownRow = -1
            Me.posRow = -1
            Exit Sub
        ElseIf (e.X > Me.headerW AndAlso e.X < Me.headerW + Me.scrollbarW) Then
            ' Over the scrollbar column, the cursor counts as outside the rows.
            Me.mouseDownRow = -1
            Me.posRow = -1
            Exit Sub
        ElseIf newPos <> Me.mouseDownRow AndAlso newPos > 0 AndAlso e.X < Me.headerW Then
            Me.mouseDownRow = newPos
            DrawSelectCell(Me.headerPos, newPos)
            Me.posRow = Me.mouseDownRow + Me.headerPos - 1
            RaiseEvent CellHovered(Me.posRow, Me.selectColumn)
        End If

    End Sub

    Private Sub Me_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseWheel
        'カーソルがセル範囲内にあるときにスクロールする

        If Me.bClickHeader AndAlso Not bDown AndAlso Me.drawLineNum < Me.headers.Count Then
            Dim btrue As Boolean = False
            Dim newlinePos As Integer
            newlinePos = ScrollBar.Top
            If e.Delta > 0 Then '上に移動
                If Me.headerPos = 0 Then Exit Sub

                If Me.headerPos - Me.jumpNum <= 0 Then
                    Me.headerPos = 0
                    btrue = True
                    newlinePos = 1 + Me.colNameH
                Else
                    Me.headerPos -= Me.jumpNum
                    btrue = True
                    ' Thumb top follows from the first row. For example, headerPos 20 with
                    ' colNameH 20 and moveHeight 3.9875 gives 1+20+Fix(79.75) = 100. Reaching
                    ' either end snaps the thumb exactly there instead.
                    newlinePos = CInt(1 + Me.colNameH + Fix(Me.moveHeight * Me.headerPos))

                End If
            Else
                Dim EndPos As Integer = Me.headers.Count - Me.drawLineNum
                If Me.headerPos = EndPos Then Exit Sub
                If Me.headerPos + Me.jumpNum >= EndPos Then
                    Me.headerPos = EndPos
                    btrue = True
                    newlinePos = Me.Height - ScrollBar.Height - 1
                Else
                    Me.headerPos += Me.jumpNum
                    btrue = True
                    newlinePos = CInt(1 + Me.colNameH + Fix(Me.moveHeight * Me.headerPos))

                End If

            End If
            If btrue Then
                ScrollBar.Location = New Point(ScrollBar.Left, newlinePos)
                Call DrawSelectCell(Me.headerPos, Me.mouseDownRow)
                ' The cursor has not moved, but different data now lies under it. posRow is
                ' therefore recomputed and CellHovered is raised again.
                Me.posRow = Me.headerPos + Me.mouseDownRow - 1

                RaiseEvent CellHovered(Me.posRow, Me.selectColumn)
            End If
        End If
    End Sub
    ' マウスカーソルが枠内に入った場合
    Private Sub Me_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        ' Taking focus on entry lets this control receive mouse wheel messages.
        Me.Focus()
    End Sub
    Private Sub Me_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseClick

        ' A Static local keeps its value between calls. It blocks a second sort from starting
        ' while one is still running.
        Static bTrue As Boolean = False

        If Me.mouseDownRow = 0 AndAlso Me.posX < Me.headerW Then
            'ヘッダーがクリックされた
            If Me.bSelectHeader AndAlso Not bTrue Then
                bTrue = True

                ' Toggles the clicked column in the sort settings, then sorts the row list in
                ' place. headerPos is unchanged, so the same page position shows the re-sorted
                ' rows.
                Me.Com.ToggleSortColumn(Me.selectColumn)
                'ソートを行う
                Dim newComparer As New ColumnComparer(Me.Com)
                Me.headers.Sort(newComparer)
                DrawSelectCell(Me.headerPos, 0)

                ' In single-check mode, the checked row may have moved. The first row holding "1"
                ' is reported through RowClicked with its new index, and selectHeader is updated
                ' to match.
                If Me.selectItemNum AndAlso Me.bSelectHeaderCheck = False AndAlso Me.selectHeader >= 0 Then
                    For i As Integer = 0 To headers.Count - 1
                        If CType(headers(i), FieldRow).GetText(Me.CheckNum) = "1" Then
                            'チェックされている行を通知する
                            RaiseEvent RowClicked(i)
                            Me.selectHeader = i
                            Exit For
                        End If
                    Next
                End If
                bTrue = False
                Exit Sub
            End If

        ElseIf Me.selectItemNum AndAlso Me.posX < Me.headerW AndAlso Me.mouseDownRow > 0 Then
            'チェックを付ける
            Call Me.CheckSelect(Me.posRow)
            DrawSelectCell(Me.headerPos, Me.mouseDownRow)

            'クリックされたイベント
            RaiseEvent CellClicked(Me.posRow, Me.selectColumn)

        ElseIf Me.posX < Me.headerW Then
            'クリックされたイベント
            RaiseEvent CellClicked(Me.posRow, Me.selectColumn)
        End If

    End Sub
    Private Sub Me_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        ' Leaving the control clears the hover frame and state, exactly as leaving the cell area
        ' does.
        ClickReSet()

    End Sub

    ''' <summary>
    ''' Row arguments are indexes into the row list (posRow). Col is the column found from
    ''' titleLine.
    ''' </summary>
    Public Delegate Sub CellClickHandler(ByVal Row As Integer, ByVal Col As Integer)
    Public Delegate Sub CellHoverHandler(ByVal Row As Integer, ByVal Col As Integer)
    Public Delegate Sub RowLeaveHandler()
    Public Delegate Sub FeedbackHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs)
    Public Delegate Sub RowClickHandler(ByVal Row As Integer)
    Public Delegate Sub ThumbPressHandler(ByVal Row As Integer, ByVal Target As System.Windows.Forms.PictureBox)
End Class
