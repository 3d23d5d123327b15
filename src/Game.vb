Option Explicit On
Imports System.IO
Module Utilities
#Region "ファイル関連の拡張"
    'バージョン情報の取得
    Public Function GetVersionText(Optional ByVal includeRevision As Boolean = False, Optional ByVal withPrefix As Boolean = True) As String
        Dim assemblyVersion As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Dim result As String
        If withPrefix Then
            result = " Ver" & assemblyVersion.Major & "." & assemblyVersion.Minor.ToString("00")
        Else
            result = assemblyVersion.Major & "." & assemblyVersion.Minor.ToString("00")
        End If
        If includeRevision = True Then result += "." & assemblyVersion.Revision.ToString("0000")
        Return result
    End Function

    'ディレクトリにあるファイルを取得する
    Public Function ListFiles(ByVal folderPath As String, _
               Optional ByVal pattern As String = "*") As String()
        Dim files As String()
        ' Returns full paths of files in that folder only, not subfolders.
        files = System.IO.Directory.GetFiles(folderPath, pattern)
        Return files
    End Function
    'カラー文字列からペンを作成
    Public Function CreatePen(ByVal colorCode As String, Optional ByVal penWidth As Integer = 1) As Pen
        Dim penColor As Color = ColorTranslator.FromHtml("0x" & colorCode)  'カラーを指定
        Return New Pen(penColor, penWidth) 'ペンを初期化
    End Function
    'ファイルか調べる
    'True ファイル
    'False ディレクトリ
    Public Function IsFile(ByVal filePath As String) As Boolean
        Dim result As Boolean = True
        ' A path that does not exist throws instead of returning either value.
        If (File.GetAttributes(filePath) And FileAttributes.Directory) = _
         FileAttributes.Directory Then
            result = False
        End If
        Return result
    End Function
#End Region
End Module
#Region "グリッドコントロール関連"
Public Class SortableColumns
    Private currentOrder As SortOrder
    ''' <summary>
    ''' Column numbers stored as strings under keys "col" plus the number, the first item being the
    ''' primary key.
    ''' </summary>
    Private keys As Collection
    Private maxCount As Integer
    Public Sub New()
        keys = New Collection
        currentOrder = SortOrder.Ascending
        maxCount = 3
    End Sub
    'ソート状態の格納数
    Public Property MaxColumns() As Integer
        Get
            Return maxCount
        End Get
        Set(ByVal value As Integer)
            maxCount = value
        End Set
    End Property
    Public Sub EnumerateColumns()
        For Each key As String In keys
        Next
    End Sub
    'col{num}追加
    Public Sub ToggleSortColumn(ByVal column As Integer)
        Dim position As Integer = 1
        For Each key As String In keys
            If CInt(key) = column Then
                keys.Remove("col" & key)
                If position = 1 Then
                    If currentOrder = SortOrder.Ascending Then
                        currentOrder = SortOrder.Descending
                    Else
                        currentOrder = SortOrder.Ascending
                    End If
                End If
                Exit For
            End If
            position += 1
        Next
        If keys.Count > 0 Then
            ' VB Collections are 1-based; the new key goes before the current first item, whose
            ' key is "col" plus its column number.
            keys.Add(column.ToString, "col" & column.ToString, "col" & keys.Item(1).ToString)
        Else
            keys.Add(column.ToString, "col" & column.ToString)
        End If
    End Sub
    'ソート状態をリセット
    Public Sub ClearColumns()
        For Each key As String In keys
            keys.Remove("col" & key)
        Next
        currentOrder = SortOrder.Ascending
    End Sub
    'ソート状態番号を取得
    Public Function GetColumnKey(ByVal position As Integer) As Integer
        Dim result As Integer = -1
        If keys.Count > 0 Then
            If position <= keys.Count AndAlso position <= maxCount Then
                Dim index As Integer = 1
                For Each key As String In keys
                    If index = position Then
                        result = CInt(key)
                        Exit For
                    End If
                    index += 1
                Next
            End If
        End If
        Return result
    End Function
    'ソート状態
    Public Function GetSortOrder() As SortOrder
        Return currentOrder
    End Function
End Class
''' <summary>
''' IComparer over FieldRow objects, using the columns and order held by the given SortableColumns.
''' </summary>
Public Class ColumnComparer
    Implements IComparer
    Private sortColumns As SortableColumns
    Public Sub ProcessColumns()
        sortColumns.EnumerateColumns()
    End Sub
    Public Sub New(ByRef columns As SortableColumns)
        sortColumns = columns
    End Sub
    ''' <summary>
    ''' level 1 is the primary key; on a tie the next stored column is tried, until GetColumnKey
    ''' returns -1.
    ''' </summary>
    Private Sub CompareColumn(ByRef leftRow As FieldRow, ByRef rightRow As FieldRow, ByRef result As Integer, _
                       ByVal level As Integer)
        Dim column As Integer = sortColumns.GetColumnKey(level)
        If column >= 0 Then
            ' Numbers are compared by value only when both cells are numeric, so "9" sorts before
            ' "10"; otherwise the text is compared.
            If IsNumeric(leftRow.GetText(column)) AndAlso IsNumeric(rightRow.GetText(column)) Then
                ' Only the sign of the difference matters to the caller.
                result = Integer.Parse(leftRow.GetText(column)) - _
                            Integer.Parse(rightRow.GetText(column))
            Else
                result = String.Compare(leftRow.GetText(column), rightRow.GetText(column))
            End If
            ' Equal cell text falls back to the Item values of the same column, parsed as
            ' integers.
            If result = 0 Then
                result = Integer.Parse(leftRow.Numbers(column)) - _
                            Integer.Parse(rightRow.Numbers(column))
            End If
            If result = 0 Then
                CompareColumn(leftRow, rightRow, result, level + 1)
            End If
        End If
    End Sub
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim leftRow As FieldRow = CType(x, FieldRow)
        Dim rightRow As FieldRow = CType(y, FieldRow)
        Dim result As Integer = 0
        CompareColumn(leftRow, rightRow, result, 1)
        ' The sign is flipped once for the whole result, so every level follows the same order.
        If sortColumns.GetSortOrder = SortOrder.Descending Then
            result = 0 - result
        End If
        Return result
    End Function
End Class
#End Region
#Region "変数保護"
''' <summary>
''' Holds a number inside a random byte buffer in scrambled form, kept between MinValue and MaxValue
''' (0 and 99999999999999 by default).
''' </summary>
Public Class BoundedCounter
    Private buffer As Byte()
    Private positions As Integer()
    Private scrambleKey As String
    Private maxLimit As Long
    Private minLimit As Long
    Private tag As String
    Public Property MaxValue() As Long
        Get
            Return maxLimit
        End Get
        Set(ByVal value As Long)
            maxLimit = value
        End Set
    End Property
    Public Property MinValue() As Long
        Get
            Return minLimit
        End Get
        Set(ByVal value As Long)
            minLimit = value
        End Set
    End Property
    '値を加算
    Public Sub Increment(ByVal amount As Long)
        ' Only the upper limit is checked here; a negative amount still ends at MinValue because
        ' SetValue clamps.
        Dim current As Long = GetValue()
        If current + amount > maxLimit Then
            SetValue(maxLimit)
        Else
            SetValue(current + amount)
        End If
    End Sub
    '値を減算
    Public Sub Decrement(ByVal amount As Long)
        ' Only the lower limit is checked here; a negative amount still ends at MaxValue because
        ' SetValue clamps.
        Dim current As Long = GetValue()
        If current - amount < minLimit Then
            SetValue(minLimit)
        Else
            SetValue(current - amount)
        End If
    End Sub
    '値の取得
    Public Function GetValue() As Long
        Dim result As Long
        ' Reads the bytes back in the order SetValue wrote them, so positions must come from the
        ' last SetValue call.
        Dim scrambled As Byte() = New [Byte](UBound(positions)) {}
        For index As Integer = 0 To UBound(positions)
            scrambled(index) = buffer(positions(index))
        Next
        Dim decoded As Byte()
        Dim number As Long
        decoded = MiscTools.UnscrambleBytes(scrambled, scrambleKey)
        number = CLng(System.Text.Encoding.Unicode.GetString(decoded))
        result = number
        Return result
    End Function
    '数値を値に設定する
    Public Sub SetValue(ByVal value As Long)
        Dim fillIndex As Integer
        For fillIndex = 0 To UBound(buffer)
            buffer(fillIndex) = CByte(MiscTools.NextRandom(0, 255))
        Next
        ' Clamps to MinValue..MaxValue, so lowering MaxValue takes effect on the next write, not
        ' on the value already stored.
        If value > maxLimit Then
            value = maxLimit
        ElseIf value < minLimit Then
            value = minLimit
        End If
        ' UTF-16 text of the number, two bytes per digit: 12345 gives 10 bytes, the default
        ' maximum of 14 digits gives 28.
        Dim plain As Byte() = System.Text.Encoding.Unicode.GetBytes(value.ToString)
        Dim scrambled As Byte()
        scrambled = MiscTools.ScrambleBytes(plain, scrambleKey)
        ReDim positions(UBound(scrambled))
        Dim index As Integer
        For index = 0 To UBound(scrambled)
            Dim used As Boolean
            Dim slot As Integer
            ' Draws slots until one not yet used by an earlier byte turns up, so the scrambled
            ' bytes must fit in the buffer or no free slot remains.
            Do
                used = False
                slot = MiscTools.NextRandom(0, UBound(buffer))
                If index > 0 Then
                    Dim j As Integer
                    For j = 0 To index - 1
                        If positions(j) = slot Then
                            used = True
                            Exit For
                        End If
                    Next
                End If
            Loop While used = True
            buffer(slot) = scrambled(index)
            positions(index) = slot
        Next index
    End Sub
    Public Sub New(ByVal size As Integer, ByRef keyText As String, _
                       Optional ByVal initialValue As Long = 0, Optional ByVal tagText As String = "")
        maxLimit = 99999999999999
        minLimit = 0
        ' ReDim takes the upper bound, so the buffer holds size + 1 bytes.
        ReDim buffer(size)
        scrambleKey = keyText
        tag = tagText
        SetValue(initialValue)
    End Sub
    Public Sub New(ByRef keyText As String, _
                       Optional ByVal initialValue As Long = 0, Optional ByVal tagText As String = "")
        maxLimit = 99999999999999
        minLimit = 0
        ' Upper bound 250, so 251 bytes.
        ReDim buffer(250)
        scrambleKey = keyText
        tag = tagText
        SetValue(initialValue)
    End Sub
End Class
#End Region
#Region "文字関連"
Public Class ColumnDefinition
    Private keyValue As String
    Private fieldNameValue As String
    Private indexValue As Integer
    Private widthValue As Integer
    Private offsetValue As Integer
    Private spacingValue As Integer
    Private cellFormat As StringFormat
    Private headerFormat As StringFormat
    Private kindValue As ColumnKind
    Private imageValue As Bitmap
    Public Sub New()
        cellFormat = New StringFormat
        headerFormat = New StringFormat
        ' Cell text is vertically centred; header text keeps the default.
        cellFormat.LineAlignment = StringAlignment.Center
    End Sub
    Public Function GetImage() As Bitmap
        Return imageValue
    End Function
    Public Sub SetImage(ByRef image As Bitmap)
        imageValue = image
    End Sub
    Public Property Kind() As ColumnKind
        Get
            Return kindValue
        End Get
        Set(ByVal value As ColumnKind)
            kindValue = value
        End Set
    End Property
    Public Property HeaderAlignment() As StringAlignment
        Get
            Return headerFormat.Alignment
        End Get
        Set(ByVal value As StringAlignment)
            headerFormat.Alignment = value
        End Set
    End Property
    Public Property CellAlignment() As StringAlignment
        Get
            Return cellFormat.Alignment
        End Get
        Set(ByVal value As StringAlignment)
            cellFormat.Alignment = value
        End Set
    End Property
    Public Property Key() As String
        Get
            Return keyValue
        End Get
        Set(ByVal value As String)
            keyValue = value
        End Set
    End Property
    Public Property FieldName() As String
        Get
            Return fieldNameValue
        End Get
        Set(ByVal value As String)
            fieldNameValue = value
        End Set
    End Property
    Public Property Index() As Integer
        Get
            Return indexValue
        End Get
        Set(ByVal value As Integer)
            indexValue = value
        End Set
    End Property
    Public Property Width() As Integer
        Get
            Return widthValue
        End Get
        Set(ByVal value As Integer)
            widthValue = value
        End Set
    End Property
    Public Property Offset() As Integer
        Get
            Return offsetValue
        End Get
        Set(ByVal value As Integer)
            offsetValue = value
        End Set
    End Property
    Public Property Spacing() As Integer
        Get
            Return spacingValue
        End Get
        Set(ByVal value As Integer)
            spacingValue = value
        End Set
    End Property
    Public Enum ColumnKind
        Data = 0
        Header = 1
        Summary = 2
        Image = 3
        Separator = 4
    End Enum
End Class
#End Region
#Region "列関連"
Public Class ColumnBuilder
    Private columns As Collection
    Private currentKey As String
    Private counter As Integer = 0
    Private headerImage As Bitmap
    Private headerWidth As Integer = 20
    Public Sub UseImage(ByRef image As Bitmap, Optional ByVal width As Integer = 20)
        headerImage = image
        headerWidth = width
    End Sub
    Public Sub New()
        columns = New Collection
    End Sub
    Public Sub SetKey(ByVal key As String)
        currentKey = key
    End Sub
    ''' <summary>
    ''' Separators are left out of the width.
    ''' </summary>
    Public Function TotalWidth(ByVal key As String) As Integer
        Dim total As Integer = 0
        For Each column As ColumnDefinition In columns
            If column.Key = key AndAlso column.Kind <> ColumnDefinition.ColumnKind.Separator Then
                total += column.Width
            End If
        Next
        Return total
    End Function
    'SUBタイトル
    Public Sub AddHeaderColumn()
        Dim column As New ColumnDefinition
        ' With no key set the column is dropped without error; a key of Nothing compares equal to
        ' "" and is dropped as well.
        If currentKey <> "" Then
            column.Key = Me.currentKey
            column.Kind = ColumnDefinition.ColumnKind.Header
            ' Index is the 1-based position within the current key, counting columns of every
            ' kind, separators included.
            column.Index = Me.CountByKey(Me.currentKey) + 1
            column.HeaderAlignment = StringAlignment.Center
            column.Width = headerWidth
            column.SetImage(headerImage)
            ' The collection key uses one counter for all kinds, so keys stay unique whatever kind
            ' is added.
            Me.columns.Add(column, "Header" & CStr(Me.counter))
            Me.counter += 1
        End If
    End Sub
    Public Sub AddDataColumn(ByVal fieldName As String, ByVal width As Integer, ByVal alignment As StringAlignment)
        Dim column As New ColumnDefinition
        If currentKey <> "" Then
            column.Key = Me.currentKey
            column.Kind = ColumnDefinition.ColumnKind.Data
            column.Index = Me.CountByKey(Me.currentKey) + 1
            column.CellAlignment = alignment
            column.FieldName = fieldName
            column.Width = width
            Me.columns.Add(column, "Header" & CStr(Me.counter))
            Me.counter += 1
        End If
    End Sub
    Public Sub AddSummaryColumn(ByVal fieldName As String, ByVal width As Integer, ByVal alignment As StringAlignment)
        Dim column As New ColumnDefinition
        If currentKey <> "" Then
            column.Key = Me.currentKey
            column.Kind = ColumnDefinition.ColumnKind.Summary
            column.Index = Me.CountByKey(Me.currentKey) + 1
            column.CellAlignment = alignment
            column.FieldName = fieldName
            column.Width = width
            ' This overload fixes Spacing at 100 and Offset at 0; the longer overload takes both.
            column.Spacing = 100
            column.Offset = 0
            Me.columns.Add(column, "Header" & CStr(Me.counter))
            Me.counter += 1
        End If
    End Sub
    Public Sub AddImageColumn(ByVal fieldName As String, ByVal width As Integer, ByRef image As Bitmap, ByVal headerAlign As StringAlignment, ByVal cellAlign As StringAlignment, ByVal spacing As Integer)
        Dim column As New ColumnDefinition
        If currentKey <> "" Then
            column.Key = Me.currentKey
            column.Kind = ColumnDefinition.ColumnKind.Image
            column.Index = Me.CountByKey(Me.currentKey) + 1
            column.FieldName = fieldName
            column.Width = width
            column.HeaderAlignment = headerAlign
            column.CellAlignment = cellAlign
            column.Spacing = spacing
            column.SetImage(image)
            Me.columns.Add(column, "Header" & CStr(Me.counter))
            Me.counter += 1
        End If
    End Sub
    Public Sub AddSummaryColumn(ByVal fieldName As String, ByVal width As Integer, ByVal alignment As StringAlignment, ByVal spacing As Integer, ByVal offset As Integer)
        Dim column As New ColumnDefinition
        If currentKey <> "" Then
            column.Key = Me.currentKey
            column.Kind = ColumnDefinition.ColumnKind.Summary
            column.Index = Me.CountByKey(Me.currentKey) + 1
            column.CellAlignment = alignment
            column.FieldName = fieldName
            column.Width = width

            column.Spacing = spacing
            column.Offset = offset
            Me.columns.Add(column, "Header" & CStr(Me.counter))
            Me.counter += 1
        End If
    End Sub
    Public Sub AddSeparatorColumn(ByVal fieldName As String)
        Dim column As New ColumnDefinition
        If currentKey <> "" Then
            column.Key = Me.currentKey
            column.Kind = ColumnDefinition.ColumnKind.Separator
            column.Index = Me.CountByKey(Me.currentKey) + 1
            column.FieldName = fieldName
            Me.columns.Add(column, "Header" & CStr(Me.counter))
            Me.counter += 1
        End If
    End Sub
    Public Function CountByKey(ByVal key As String) As Integer
        Dim count As Integer = 0
        For Each column As ColumnDefinition In Me.columns
            If column.Key = key Then
                count += 1
            End If
        Next
        Return count
    End Function
    Public Function HasIdField(ByVal key As String) As Boolean
        Dim found As Boolean = False
        For Each column As ColumnDefinition In columns
            ' Exact, case-sensitive match on "ID".
            If column.Key = key AndAlso column.FieldName = "ID" Then
                found = True
                Exit For
            End If
        Next
        Return found
    End Function
    'キーのカラム定義を "header1" から順に並べて返す（GridBox に渡す形）
    Public Function GetColumnLayout(ByVal key As String) As Collection
        Dim layout As New Collection
        For Each column As ColumnDefinition In columns
            If column.Key = key Then layout.Add(column, "header" & CStr(column.Index))
        Next
        Return layout
    End Function
    'キー番号を返す
    Public Function FindIndex(ByVal key As String, ByVal fieldName As String) As Integer
        Dim result As Integer = -1
        For Each column As ColumnDefinition In columns
            If column.Key = key AndAlso column.FieldName = fieldName Then
                result = column.Index
                Exit For
            End If
        Next
        Return result
    End Function
End Class
#End Region
#Region "時刻関連"
Public Class VersionTriple
    Private hourPart As Integer
    Private minutePart As Integer
    Private secondPart As Integer

    Public Sub New()
    End Sub
    Public Function Format() As String
        ' No zero padding: 1, 2, 3 gives "1:2:3".
        Return hourPart & ":" & minutePart & ":" & secondPart
    End Function
    'プレイ時間に経過秒数を足し、足した後の「時:分:秒」を返す
    Public Function FormatElapsed(ByVal seconds As Long) As String
        Dim total As Long = hourPart * 3600L + minutePart * 60L + secondPart + seconds
        hourPart = CInt(total \ 3600)
        minutePart = CInt((total \ 60) Mod 60)
        secondPart = CInt(total Mod 60)
        Return Format()
    End Function
    Public Sub Reset()
        hourPart = 0
        minutePart = 0
        secondPart = 0
    End Sub
    Public Sub Parse(ByVal text As String)
        Dim parts As String() = text.Split(":"c)
        ' Only a text with exactly three parts is taken; anything else leaves the previous values.
        If UBound(parts) = 2 Then
            hourPart = CInt(parts(0))
            minutePart = CInt(parts(1))
            secondPart = CInt(parts(2))
        End If
    End Sub
End Class
#End Region
#Region "ラベル文字列表示(ジャケット切替付き)"
Public Class HoverLabel : Inherits Label
    Private normalColorValue As Color
    Private hoverColorValue As Color
    Public Property HoverColor() As Color
        Get
            Return hoverColorValue
        End Get
        Set(ByVal value As Color)
            hoverColorValue = value
        End Set
    End Property

    Public Property NormalColor() As Color
        Get
            Return normalColorValue
        End Get
        Set(ByVal value As Color)
            normalColorValue = value
        End Set
    End Property
    Public Sub New()
        MyBase.New()
        normalColorValue = Color.White
        hoverColorValue = Color.Gold
        MyBase.Name = "Label"
    End Sub
    ''' <summary>
    ''' Unlike the mouse handlers, this also repaints at once.
    ''' </summary>
    Public Sub ApplyNormalColor()
        MyBase.ForeColor = normalColorValue
        MyBase.Refresh()
    End Sub
    Private Sub HoverLabel_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseEnter
        MyBase.ForeColor = hoverColorValue
    End Sub

    Private Sub HoverLabel_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseLeave
        MyBase.ForeColor = normalColorValue
    End Sub
End Class
#End Region
#Region "ピクチャーボックス(文字列エフェクト付き)"
Public Class CaptionedPictureBox : Inherits PictureBox
    Private hoverColor As Color
    Private normalColor As Color
    Private borderColorValue As Color
    Private captionText As String
    Private textFontValue As Font
    Private isHovering As Boolean
    Private alignmentValue As StringAlignment = StringAlignment.Center
    Private showTextValue As Boolean = True
    Public Property ShowText() As Boolean
        Get
            Return showTextValue
        End Get
        Set(ByVal value As Boolean)
            showTextValue = value
        End Set
    End Property
    Public Property TextAlignment() As StringAlignment
        Get
            Return alignmentValue
        End Get
        Set(ByVal value As StringAlignment)
            alignmentValue = value
        End Set
    End Property
    ''' <summary>
    ''' Font, alignment and ShowText are not redrawn when set; they show on the next redraw.
    ''' </summary>
    Public Property TextFont() As Font
        Get
            Return textFontValue
        End Get
        Set(ByVal value As Font)
            textFontValue = value
        End Set
    End Property
    Public Property Caption() As String
        Get
            Return captionText
        End Get
        Set(ByVal value As String)
            captionText = value
            RedrawCaption()
        End Set
    End Property
    Public Property HoverTextColor() As Color
        Get
            Return hoverColor
        End Get
        Set(ByVal value As Color)
            hoverColor = value
            RedrawCaption()
        End Set
    End Property
    Public Property NormalTextColor() As Color
        Get
            Return normalColor
        End Get
        Set(ByVal value As Color)
            normalColor = value
            RedrawCaption()
        End Set
    End Property
    Public Property BorderColor() As Color
        Get
            Return borderColorValue
        End Get
        Set(ByVal value As Color)
            borderColorValue = value
            RedrawCaption()
        End Set
    End Property
    Private Sub DrawBorder(ByRef target As Graphics)
        Dim borderPen As New Pen(BorderColor, 1)
        ' One pixel less than the size keeps the right and bottom edges inside the image.
        Dim bounds As New Rectangle(0, 0, Width - 1, Height - 1)
        target.DrawRectangle(borderPen, bounds)
        borderPen.Dispose()
    End Sub
    Public Sub RedrawCaption()
        ' Without an Image nothing is drawn; setting ImageSize creates one.
        If Not IsNothing(Image) Then
            Using g As Graphics = Graphics.FromImage(Image)
                ' The parent must be a PictureBox; the part of its image under this control is
                ' copied first so the control seems transparent, then the border and caption are
                ' drawn over it.
                Dim parentBox As PictureBox = CType(Me.Parent, PictureBox)
                g.DrawImage(parentBox.Image, 0, 0, New Rectangle(Me.Left, Me.Top, Width, Height), GraphicsUnit.Pixel)
                DrawBorder(g)
                If isHovering AndAlso showTextValue Then
                    MiscTools.DrawStringSmooth(g, captionText, textFontValue, New Rectangle(0, 0, Me.Width, Me.Height), hoverColor, alignmentValue, StringAlignment.Center, True)
                Else
                    MiscTools.DrawStringSmooth(g, captionText, textFontValue, New Rectangle(0, 0, Me.Width, Me.Height), normalColor, alignmentValue, StringAlignment.Center, True)
                End If
            End Using
            MyBase.Refresh()
        End If
    End Sub
    '画像
    Public Property ImageSize() As Size
        Get
            Return Me.Size
        End Get
        Set(ByVal value As Size)
            ' Only takes effect while there is no Image yet; later sizes are ignored.
            If IsNothing(Image) Then
                Dim canvas As Bitmap
                canvas = MiscTools.CreateBitmap(value.Width, value.Height)
                Me.Image = canvas
                Me.Size = value
                RedrawCaption()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The control adds itself to parentBox, which RedrawCaption relies on.
    ''' </summary>
    Public Sub New(ByVal parentBox As PictureBox)
        MyBase.New()
        MyBase.Name = "PictureBox"
        MyBase.BackColor = Color.Transparent
        normalColor = Color.White
        hoverColor = Color.Gold
        borderColorValue = Color.White
        parentBox.Controls.Add(Me)
    End Sub
    Private Sub CaptionedPictureBox_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseEnter
        isHovering = True
        RedrawCaption()
    End Sub

    Private Sub CaptionedPictureBox_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseLeave
        isHovering = False
        RedrawCaption()
    End Sub
    Private Sub CaptionedPictureBox_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.SizeChanged
        RedrawCaption()
    End Sub
End Class
#End Region
