Option Explicit On
Imports System.IO
''' <summary>
''' Shared helpers that read the executing assembly's version, list a folder's files, build a pen
''' from a hex colour string and tell files from folders.
''' </summary>
Module Utilities
#Region "ファイル関連の拡張"
    'バージョン情報の取得
    Public Function GetVersionText(Optional ByVal includeRevision As Boolean = False, Optional ByVal withPrefix As Boolean = True) As String
        ' The version is read from the running assembly's own metadata, so the text changes with
        ' the assembly version and not with any setting.
        Dim assemblyVersion As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Dim result As String
        If withPrefix Then
            ' Minor is padded to two digits after a leading space and "Ver", so version 1.5 gives
            ' " Ver1.05".
            result = " Ver" & assemblyVersion.Major & "." & assemblyVersion.Minor.ToString("00")
        Else
            ' Same text with no prefix and no leading space: version 1.5 gives "1.05".
            result = assemblyVersion.Major & "." & assemblyVersion.Minor.ToString("00")
        End If
        ' Revision is padded to four digits and added after either form, so 1.5 with revision 3
        ' gives " Ver1.05.0003" or "1.05.0003".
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
        ' colorCode is expected as bare hex digits; the "0x" is added here before the text goes to
        ' ColorTranslator.FromHtml.
        Dim penColor As Color = ColorTranslator.FromHtml("0x" & colorCode)  'カラーを指定
        Return New Pen(penColor, penWidth) 'ペンを初期化
    End Function
    'ファイルか調べる
    'True ファイル
    'False ディレクトリ
    Public Function IsFile(ByVal filePath As String) As Boolean
        ' Starts as True, so only a path whose attributes include Directory gives False.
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
''' <summary>
''' Keeps an ordered list of grid column numbers for a multi-key sort, with one ascending or
''' descending order for the whole list. ToggleSortColumn moves the clicked column to the front.
''' GetColumnKey reads the list by level for ColumnComparer.
''' </summary>
Public Class SortableColumns
    ''' <summary>
    ''' There is one order for every level. It changes only when the column already in first place
    ''' is toggled again.
    ''' </summary>
    Private currentOrder As SortOrder
    ''' <summary>
    ''' Column numbers stored as strings under keys "col" plus the number, the first item being the
    ''' primary key.
    ''' </summary>
    Private keys As Collection
    ''' <summary>
    ''' Caps the levels GetColumnKey will report (3 by default). The stored list itself is not
    ''' trimmed to this size.
    ''' </summary>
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
        ' Tracks where the matching column sat, because only a match at position 1 flips the
        ' order.
        Dim position As Integer = 1
        For Each key As String In keys
            ' Keys are stored as text, so each is converted back to a number to compare with the
            ' column.
            If CInt(key) = column Then
                keys.Remove("col" & key)
                If position = 1 Then
                    If currentOrder = SortOrder.Ascending Then
                        currentOrder = SortOrder.Descending
                    Else
                        currentOrder = SortOrder.Ascending
                    End If
                End If
                ' Leaving right after Remove keeps the loop from going on over a collection it has
                ' just changed.
                Exit For
            End If
            position += 1
        Next
        ' If the list is empty, for example after removing the only stored column, there is no
        ' first item to insert before, so a plain Add is used.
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
        ' Clearing also resets the order, so a freshly cleared list always starts ascending.
        currentOrder = SortOrder.Ascending
    End Sub
    'ソート状態番号を取得
    Public Function GetColumnKey(ByVal position As Integer) As Integer
        ' -1 means no key at this level, and ColumnComparer stops there. With keys [5,2,7,1] and
        ' MaxColumns 3, position 4 gives -1 even though a fourth column is stored.
        Dim result As Integer = -1
        If keys.Count > 0 Then
            If position <= keys.Count AndAlso position <= maxCount Then
                Dim index As Integer = 1
                ' Walks to the position-th item in insertion order, counting from 1, and returns
                ' its column number.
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
    ''' <summary>
    ''' Holds the same SortableColumns object it was given, so columns toggled after construction
    ''' change how later comparisons sort.
    ''' </summary>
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
        ' Level 1 asks for the front column, level 2 for the next, and so on.
        Dim column As Integer = sortColumns.GetColumnKey(level)
        ' At -1 the recursion ends and result keeps its current value. That value is 0 when every
        ' earlier level tied, so the rows count as equal.
        If column >= 0 Then
            ' Numbers are compared by value only when both cells are numeric, so "9" sorts before
            ' "10"; otherwise the text is compared.
            If IsNumeric(leftRow.GetText(column)) AndAlso IsNumeric(rightRow.GetText(column)) Then
                ' Only the sign of the difference matters to the caller.
                result = CDbl(leftRow.GetText(column)).CompareTo(CDbl(rightRow.GetText(column)))
            Else
                ' String.Compare with two arguments compares the text using the current culture
                ' and is case-sensitive.
                result = String.Compare(leftRow.GetText(column), rightRow.GetText(column))
            End If
            ' Equal cell text falls back to the Item values of the same column, parsed as
            ' integers.
            If result = 0 Then
                ' Both Numbers entries must parse as integers, or Integer.Parse throws and the
                ' sort fails.
                result = Integer.Parse(leftRow.Numbers(column)) - _
                            Integer.Parse(rightRow.Numbers(column))
            End If
            If result = 0 Then
                ' Example: with keys [3,1], two rows with the same text and Numbers in column 3
                ' are ordered by column 1 at level 2.
                CompareColumn(leftRow, rightRow, result, level + 1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Casts both objects to FieldRow, so the comparer can only sort lists holding FieldRow items.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim leftRow As FieldRow = CType(x, FieldRow)
        Dim rightRow As FieldRow = CType(y, FieldRow)
        ' Starts at 0, so with no stored columns every pair compares equal and the sort leaves no
        ' defined order.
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
    ''' <summary>
    ''' Filler bytes that are all re-randomised on every write. The scrambled value is spread
    ''' through it at random slots.
    ''' </summary>
    Private buffer As Byte()
    ''' <summary>
    ''' positions(i) is the buffer slot holding the i-th scrambled byte. It is rebuilt on every
    ''' write and is the only way to find the value again.
    ''' </summary>
    Private positions As Integer()
    ''' <summary>
    ''' The same key is passed to MiscTools when scrambling and unscrambling, so it must stay
    ''' unchanged for GetValue to read back what SetValue wrote.
    ''' </summary>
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
        ' Example with MaxValue 100: a value of 90 increased by 20 would be 110, so 100 is stored
        ' instead.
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
        ' Example with MinValue 0: a value of 5 decreased by 8 would be -3, so 0 is stored
        ' instead.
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
        ' The bytes gathered from the slots are unscrambled with the same key, giving the UTF-16
        ' digits SetValue encoded.
        decoded = MiscTools.UnscrambleBytes(scrambled, scrambleKey)
        ' The digits are read back as a Long. A negative value's text carries a leading "-", which
        ' CLng accepts.
        number = CLng(System.Text.Encoding.Unicode.GetString(decoded))
        result = number
        Return result
    End Function
    '数値を値に設定する
    Public Sub SetValue(ByVal value As Long)
        Dim fillIndex As Integer
        ' Every byte is overwritten first, so the slots used by the previous value no longer hold
        ' its bytes.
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
        ' positions is sized to the scrambled bytes, one slot number for each, not to the buffer.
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
            ' Each scrambled byte lands in its slot, and the slot is remembered in the same index
            ' order that GetValue reads back.
            buffer(slot) = scrambled(index)
            positions(index) = slot
        Next index
    End Sub
    ''' <summary>
    ''' The buffer must be large enough to hold every scrambled byte of the longest number; it is
    ''' sized as size + 1.
    ''' </summary>
    Public Sub New(ByVal size As Integer, ByRef keyText As String, _
                       Optional ByVal initialValue As Long = 0, Optional ByVal tagText As String = "")
        ' Limits are set before SetValue, so the starting value is already clamped. An
        ' initialValue of -5 is stored as 0.
        maxLimit = 99999999999999
        minLimit = 0
        ' ReDim takes the upper bound, so the buffer holds size + 1 bytes.
        ReDim buffer(size)
        ' The key is kept for every later read and write.
        scrambleKey = keyText
        tag = tagText
        ' The first write fills the buffer and builds positions; GetValue cannot run before this.
        SetValue(initialValue)
    End Sub
    ''' <summary>
    ''' Same steps as the sized constructor, with a fixed buffer size.
    ''' </summary>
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
''' <summary>
''' Describes one column of a grid layout. Key names the layout it belongs to, Index is its 1-based
''' place in that layout, and Kind says which other fields matter. The alignment properties read and
''' write two StringFormat objects, one for cells and one for headers.
''' </summary>
Public Class ColumnDefinition
    Private keyValue As String
    Private fieldNameValue As String
    Private indexValue As Integer
    Private widthValue As Integer
    Private offsetValue As Integer
    Private spacingValue As Integer
    ''' <summary>
    ''' The StringFormat objects are created once per column. CellAlignment and HeaderAlignment keep
    ''' their values in these objects, not in separate fields.
    ''' </summary>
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
    ''' <summary>
    ''' Reads and writes headerFormat directly, so the setting lasts as long as the column does.
    ''' </summary>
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
    ''' <summary>
    ''' Values run 0 to 4. ColumnBuilder sets one per column according to which Add method created
    ''' it.
    ''' </summary>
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
''' <summary>
''' Registry of named grid layouts, each a set of ColumnDefinition items tagged with a key. SetKey
''' chooses the layout that the following Add calls fill. The constructor registers every fixed
''' layout. GetColumnLayout, TotalWidth, FindIndex and HasIdField then read one layout back by its
''' key.
''' </summary>
Public Class ColumnBuilder
    ''' <summary>
    ''' One flat collection for all layouts. Columns are told apart only by their Key property.
    ''' </summary>
    Private columns As Collection
    ''' <summary>
    ''' Every Add method checks this value; while it is empty, columns are dropped without error.
    ''' </summary>
    Private currentKey As String
    ''' <summary>
    ''' Builds the collection key "Header" plus a number, shared by all layouts and kinds, so no two
    ''' columns ever clash.
    ''' </summary>
    Private counter As Integer = 0
    Private headerImage As Bitmap
    ''' <summary>
    ''' Width given to columns from AddHeaderColumn; UseImage changes it.
    ''' </summary>
    Private headerWidth As Integer = 20
    ''' <summary>
    ''' Affects only header columns added after this call.
    ''' </summary>
    Public Sub UseImage(ByRef image As Bitmap, Optional ByVal width As Integer = 20)
        headerImage = image
        headerWidth = width
    End Sub
    Public Sub New()
        columns = New Collection
        ' Each layout key is filled once here. Filling a key again would append to the same
        ' layout, with Index carrying on from its current count.
        AddNegotiationLayouts()
        AddHorseLayouts()
        AddTownCommandLayouts()
        AddAreaLayouts()
        AddSaveLoadLayouts()
        AddInformationLayouts()
    End Sub
    ''' <summary>
    ''' 情報(StatisticsPanel)の各タブの一覧(「情報」＋タブ名)。列は各タブの行を作る処理のフィールド順
    ''' (GetAllRegionRows, BuildHorseMenu(AllAlive), GetContractList, GetProductDetails, GetRecipeList,
    ''' GetProductList, GetOutputSummary, GetTaskList, BuildSkillMenu(1), BuildMemberReport, BuildCatalogMenu,
    ''' BuildTreasureMenu, BuildFacilityReport, BuildIdleList, GetInventoryList, BuildUpkeepReport と
    ''' AddUpkeepRows, GetAchievementRows)。
    ''' </summary>
    Private Sub AddInformationLayouts()
        ' Each spec becomes one Data column. "都市:90:N" is 90 wide and left-aligned, "人口:50" is 50
        ' wide and right-aligned. This layout has 18 columns with Index 1 to 18, and TotalWidth
        ' gives 890.
        AddDataColumns("情報都市", "都市:90:N", "人口:50", "距離:40", "物価:40", "知名度:50", "必要毛色:70:N", "客層:40:N", "貴族:40", "商人:40", "職人:40",
                       "農民:40", "旅客:40", "貨物:40", "今季交易:60", "総交易:60", "今季来訪:60", "総来訪:60", "ID:30")
        AddDataColumns("情報馬車馬", "名前:80:N", "毛色:50:N", "性別:40:N", "SP:30", "ST:30", "力:30", "SP素質:50:N", "ST素質:50:N", "力素質:50:N", "成長:40:N",
                       "成熟:60:N", "受胎:60:N", "状態:50:N", "世代:40", "引退:40", "ID:30")
        AddDataColumns("情報交易", "種類:50:N", "都市:90:N", "回数:60:N", "条件:60:N", "馬車馬:80:N", "能力:260:N", "積荷:160:N", "ID:30")
        AddDataColumns("情報商品", "No:40", "商品:110:N", "種類:60:N", "個数:40", "原料1:110:N", "原料2:110:N", "原料3:110:N", "原料4:110:N", "原料5:110:N", "ID:30")
        AddDataColumns("情報レシピ", "品目:90:N", "施設:60:N", "客層:40:N", "収穫:40", "食料:40", "肥沃度:60:N", "降水量:60:N", "気温:60:N", "作付:40", "原価:40",
                       "重量:40", "在庫仕様:60:N", "支持:80:N", "売却数:50", "ID:30")
        AddDataColumns("情報生産物", "商品:110:N", "種類:60:N", "個数:40", "客層:40:N", "建物:90:N", "場所:120:N", "生産量:50", "総数:50", "ID:30")
        AddDataColumns("情報改善生産", "品目:110:N", "改善数:50", "基本値:50", "原価:50", "客層:40:N", "重量:40", "ID:30")
        AddDataColumns("情報長期契約", "商品:110:N", "生産地:120:N", "都市:90:N", "期間:40", "残り:40", "総数:50", "毎ターン:60", "ID:30")
        AddDataColumns("情報陣形", "陣形:90:N", "隊員数:50", "雇用費:60", "Lv:30", "行動:60", "戦闘:60", "食料:60", "探索:60", "隠密:60", "補給:40",
                       "特技枠:50", "スキルコスト:80", "条件:100:N", "ランク:40", "ID:30")
        AddDataColumns("情報迷宮", "迷宮:110:N", "エリア:90:N", "探索度:50", "踏破:40", "発見:40", "財宝:110:N", "保留:40", "強さ:40", "ターン:40", "ID:30")
        AddDataColumns("情報モンスター", "名前:90:N", "種族:60:N", "撃破数:50", "体力:40", "攻撃:40", "防御:40", "素早さ:50", "命中:40", "ID:30")
        AddDataColumns("情報財宝", "財宝:110:N", "迷宮:110:N", "コンボ:130:N", "効果:110:N", "ID:30")
        AddDataColumns("情報建物", "建物:80:N", "Lv:30", "分野:50:N", "維持費:50", "資源:50", "工期:40", "制限:60:N", "建材1:110:N", "建材2:110:N", "建材3:110:N",
                       "集客:40", "定員:40", "ID:30")
        AddDataColumns("情報建物売上", "建物:90:N", "Lv:30", "場所:120:N", "売上:60", "ID:30")
        AddDataColumns("情報商品売上", "商品:110:N", "種類:60:N", "在庫:50", "原価:50", "客層:40:N", "重量:40", "在庫仕様:60:N", "開発:40:N", "物価:40", "売却数:50", "ID:30")
        ' This layout has no "ID" field, so HasIdField returns False for it.
        AddDataColumns("情報維持費", "名前:110:N", "Lv:30", "場所:120:N", "維持費:50")
        AddDataColumns("情報シナリオ", "番号:40", "シナリオ:200:N", "条件:300:N", "ID:30")
    End Sub
    ''' <summary>
    ''' セーブ・ロード(SaveLoadScreen)の一覧。列は GetSaveFile の行のフィールド順(選択、番号、
    ''' 見出しの日付・人口・貴族・商人・職人・農民・資金・研究・食料・資材・プレイ時間・保存日時)。
    ''' </summary>
    Private Sub AddSaveLoadLayouts()
        ' No "ID" column here either; the first of the 14 columns is the selection column.
        AddDataColumns("ゲームデータ", "選択:30", "番号:40", "日付:110:N", "人口:50", "貴族:40", "商人:40", "職人:40", "農民:40", "資金:70", "研究:40",
                       "食料:50", "資材:50", "プレイ時間:100:N", "保存日時:170:N")
    End Sub
    ''' <summary>
    ''' エリア画面のタイル行動が開く一覧。列は各一覧の行を作る処理のフィールド順(GetProductOptions,
    ''' GetPlotDetails, GetCannonOptions, ContractPanel.ShowContracts, BuildSkillListMenu, MapScreen.SelectCapturePolicy)。
    ''' </summary>
    Private Sub AddAreaLayouts()
        AddDataColumns("改善建設リスト", "選択:30", "改善:90:N", "資源:50", "工期:40", "人手:40", "維持費:50", "ID:30")
        AddDataColumns("改善生産物リスト", "選択:30", "商品:110:N", "原価:50", "客層:40:N", "重量:40", "在庫仕様:60:N", "収穫:40", "食料:40",
                       "肥沃度:50:N", "降水量:50:N", "気温:50:N", "輸送費:50", "支持:90:N", "生産数:50", "在庫:50", "ID:30")
        AddDataColumns("大砲装備リスト", "選択:30", "大砲:110:N", "威力:40", "射程:40", "弾:40", "所持数:50", "ID:30")
        AddDataColumns("契約リスト", "選択:30", "番号:40", "都市:90:N", "評価:40", "期間:40", "報酬:60", "1ターン:60", "契約数:50", "ID:30")
        AddDataColumns("ユニットスキル", "選択:30", "番号:40", "スキル:110:N", "コスト:50", "回数:40", "ID:30")
        AddDataColumns("馬車馬方針", "選択:30", "方針:150:N", "ID:30")
    End Sub
    ''' <summary>
    ''' 町のコマンド(建設・商品設定・地区・工房・加工場・条例)が開く一覧。列は各一覧の行を作る処理の
    ''' フィールド順(BuildReportList, BuildTechList, BuildImprovementList, BuildPolicyList,
    ''' GetPurchaseList/GetCraftableItems, BuildItemList(商店), GetAvailableDecrees)。
    ''' </summary>
    Private Sub AddTownCommandLayouts()
        AddDataColumns("建物建設リスト", "選択:30", "建物:90:N", "分野:50:N", "維持費:50", "資源:50", "工期:40", "建材1:110:N", "建材2:110:N", "建材3:110:N",
                       "集客:40", "定員:40", "制限:60:N", "ID:30")
        AddDataColumns("地区リスト", "選択:30", "地区:90:N", "状態:40:N", "区画:90:N", "消費アイテム:110:N", "ID:30")
        AddDataColumns("区画リスト", "選択:30", "区画:90:N", "資源:50", "工期:40", "整理元:90:N", "ID:30")
        AddDataColumns("特区リスト", "選択:30", "特区:90:N", "効果:300:N", "数:40", "ID:30")
        AddDataColumns("生産物リスト", "選択:30", "商品:110:N", "種類:60:N", "在庫仕様:60:N", "客層:40:N", "重量:40", "在庫:50", "生産量:50", "原価:50",
                       "個数:40", "原料費:50", "利益:50", "売却数:50", "期間:40", "予約:40", "必要数:50", "依頼:40", "ID:30")
        AddDataColumns("商店リスト", "選択:30", "商品:110:N", "種類:60:N", "コスト:40", "値段:50", "仕入値:50", "利益:50", "客層:40:N", "在庫仕様:60:N",
                       "宣伝:40", "売却数:50", "ID:30")
        AddDataColumns("条例リスト", "選択:30", "条例:110:N", "効果:400:N", "費用:50", "ID:30")
    End Sub
    ''' <summary>
    ''' 馬車馬コマンド(CommandPanel)が開く一覧。列は各一覧の行を作る処理のフィールド順
    ''' (BuildHorseMenu(AllHorses/Available), ListHorsesBySex(0/1), ListMateCandidates, GetRegionRows,
    ''' GetStockOffers, GetCollectibles, GetContractSummaries, GetReminderReport, GetStockReport, BuildShopList)。
    ''' </summary>
    Private Sub AddHorseLayouts()
        AddDataColumns("馬車馬リスト", "選択:30", "名前:80:N", "毛色:50:N", "性別:40:N", "SP:30", "ST:30", "力:30", "SP素質:50:N", "ST素質:50:N", "力素質:50:N",
                       "成長:40:N", "成熟:60:N", "受胎:60:N", "世代:40", "引退:40", "ID:30")
        AddDataColumns("交配リスト", "選択:30", "名前:80:N", "毛色:50:N", "SP:30", "ST:30", "力:30", "SP素質:50:N", "ST素質:50:N", "力素質:50:N", "引退:40", "ID:30")
        AddDataColumns("交配リスト2", "選択:30", "名前:80:N", "毛色:50:N", "SP:30", "ST:30", "力:30", "SP素質:50:N", "ST素質:50:N", "力素質:50:N", "世代:40", "引退:40", "ID:30")
        AddDataColumns("交配リスト3", "選択:30", "名前:80:N", "毛色:50:N", "SP:30", "ST:30", "力:30", "SP素質:50:N", "ST素質:50:N", "力素質:50:N", "世代:40", "引退:40",
                       "相性:40", "ID:30")
        AddDataColumns("都市リスト", "選択:30", "都市:90:N", "人口:50", "距離:40", "物価:40", "知名度:50", "必要毛色:70:N", "客層:40:N", "貴族:40", "商人:40",
                       "職人:40", "農民:40", "旅客:40", "貨物:40", "今季交易:60", "総交易:60", "今季来訪:60", "総来訪:60", "ID:30")
        AddDataColumns("商品リスト", "選択:30", "商品:110:N", "種類:60:N", "客層:40:N", "販売数:50", "在庫仕様:60:N", "重量:40", "原価:50", "在庫:50",
                       "消費:40", "不足:40", "生産:40", "総生産:50", "想定:40", "ID:30")
        AddDataColumns("客車リスト", "選択:30", "客車:110:N", "在庫:50", "席:40", "重量:40", "ID:30")
        AddDataColumns("中止リスト", "選択:30", "都市:90:N", "回数:60:N", "種類:50:N", "条件:60:N", "馬車馬:80:N", "能力:260:N", "積荷:160:N", "ID:30")
        AddDataColumns("商品確保リスト", "選択:30", "商品:110:N", "数量:50", "在庫:50", "登録:70:N", "建材:160:N", "ID:30")
        AddDataColumns("商品確保登録リスト", "選択:30", "商品:110:N", "原価:50", "種類:60:N", "重量:40", "客層:40:N", "販売数:50", "在庫仕様:60:N", "開発:40:N",
                       "在庫:50", "ID:30")
        AddDataColumns("商品確保建物リスト", "選択:30", "建物:80:N", "Lv:30", "分野:50:N", "維持費:50", "資源:50", "工期:40", "建材1:110:N", "建材2:110:N",
                       "建材3:110:N", "集客:40", "定員:40", "制限:60:N", "ID:30")
    End Sub
    ''' <summary>
    ''' 交渉(CommandMenuPanel)が開く一覧。列は各一覧の行を作る処理のフィールド順に並ぶ
    ''' (GetCityRows, GetStockList, GetQuestList, BuildSkillMenu(0), BuildFormationMenu)。
    ''' 先頭の「選択」はチェック状態("0"/"1")の列。
    ''' </summary>
    Private Sub AddNegotiationLayouts()
        AddDataColumns("宣伝リスト", "選択:30", "都市:90:N", "人口:50", "宣伝費用:70", "距離:40", "物価:40", "知名度:50", "必要毛色:70:N", "客層:40:N",
                       "貴族:40", "商人:40", "職人:40", "農民:40", "旅客:40", "貨物:40", "今季交易:70", "総交易:60", "今季来訪:70", "総来訪:60", "ID:30")
        ' The field names "-10", "-1", "+1" and "+10" are split like any other name, so "+1:40" is
        ' a right-aligned column named "+1" and 40 wide. It is column 12 of this layout.
        AddDataColumns("在庫リスト", "商品:110:N", "値段:50", "種類:60:N", "重量:40", "客層:40:N", "販売数:50", "在庫仕様:60:N", "開発:40:N", "在庫:50",
                       "-10:45", "-1:40", "+1:40", "+10:45", "処分数:50", "ID:30")
        AddDataColumns("納品依頼リスト", "選択:30", "商品:110:N", "必要数:50", "所持数:50", "期限:50", "報酬:70", "王国P:50", "ID:30")
        AddDataColumns("出陣陣形リスト", "選択:30", "陣形:90:N", "隊員数:50", "雇用費:60", "Lv:30", "行動:60", "戦闘:60", "食料:60", "探索:60", "隠密:60",
                       "補給:40", "特技枠:50", "スキルコスト:80", "条件:100:N", "ID:30")
        AddDataColumns("ユニット性能", "選択:30", "能力:90:N", "ID:30")
    End Sub
    ' 各指定は "名前:幅" (数値は右寄せ)、"名前:幅:N" は左寄せ
    Private Sub AddDataColumns(ByVal key As String, ByVal ParamArray specs() As String)
        ' The key is set first so that every AddDataColumn call below attaches to this layout.
        SetKey(key)
        For Each spec As String In specs
            Dim parts() As String = spec.Split(":"c)
            ' Each spec needs at least a name and a width, or parts(1) throws. Any third part,
            ' whatever its text, gives left alignment. A colon inside a name would split the name
            ' itself.
            AddDataColumn(parts(0), CInt(parts(1)), If(parts.Length > 2, StringAlignment.Near, StringAlignment.Far))
        Next
        ' The key is cleared afterwards so that stray Add calls are dropped instead of joining
        ' this layout.
        SetKey("")
    End Sub
    Public Sub SetKey(ByVal key As String)
        currentKey = key
    End Sub
    ''' <summary>
    ''' Separators are left out of the width.
    ''' </summary>
    Public Function TotalWidth(ByVal key As String) As Integer
        ' Sums the widths of every non-separator column with the key. An unknown key gives 0.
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
    ''' <summary>
    ''' Index counts every column already under the key, so Data columns take their places in call
    ''' order among columns of all kinds.
    ''' </summary>
    Public Sub AddDataColumn(ByVal fieldName As String, ByVal width As Integer, ByVal alignment As StringAlignment)
        Dim column As New ColumnDefinition
        If currentKey <> "" Then
            column.Key = Me.currentKey
            column.Kind = ColumnDefinition.ColumnKind.Data
            column.Index = Me.CountByKey(Me.currentKey) + 1
            column.CellAlignment = alignment
            column.FieldName = fieldName
            column.Width = width
            ' The collection key is only for uniqueness; the layout's order comes from Index.
            Me.columns.Add(column, "Header" & CStr(Me.counter))
            Me.counter += 1
        End If
    End Sub
    ''' <summary>
    ''' Spacing and Offset are set here but are not read anywhere in this class.
    ''' </summary>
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
    ''' <summary>
    ''' Unlike the header column, the image and both alignments come from the arguments instead of
    ''' from UseImage.
    ''' </summary>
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
    ''' <summary>
    ''' Width is left at 0. A separator takes up an Index place but adds nothing to TotalWidth.
    ''' </summary>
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
    ''' <summary>
    ''' A linear scan over every layout's columns, so each Add call costs time proportional to all
    ''' columns registered so far.
    ''' </summary>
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
        ' False for a key that has no columns at all.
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
            ' Index values within one key are always unique (count + 1 at each add), so this Add
            ' cannot hit a duplicate key. An unknown key gives an empty collection.
            If column.Key = key Then layout.Add(column, "header" & CStr(column.Index))
        Next
        Return layout
    End Function
    'キー番号を返す
    Public Function FindIndex(ByVal key As String, ByVal fieldName As String) As Integer
        ' Returns the first match's 1-based Index, or -1. FindIndex("情報都市","ID") gives 18; a field
        ' name that is not in the layout gives -1.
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
''' <summary>
''' Keeps an hours:minutes:seconds total, as the play-time comment below describes. FormatElapsed
''' adds seconds and carries into minutes and hours. Parse loads the "h:m:s" text that Format
''' produces.
''' </summary>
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
        ' Example: 1:59:30 plus 45 seconds gives 7215 seconds in total, which becomes 2, 0 and 15,
        ' and the method returns "2:0:15".
        Dim total As Long = hourPart * 3600L + minutePart * 60L + secondPart + seconds
        ' Hours have no upper limit; only minutes and seconds wrap at 60.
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
            ' Each part goes through CInt, so a non-numeric part throws after earlier parts may
            ' already have been set.
            hourPart = CInt(parts(0))
            minutePart = CInt(parts(1))
            secondPart = CInt(parts(2))
        End If
    End Sub
End Class
#End Region
#Region "ラベル文字列表示(ジャケット切替付き)"
''' <summary>
''' A Label whose text colour switches between NormalColor and HoverColor as the mouse enters and
''' leaves it.
''' </summary>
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
        ' The defaults are white and gold. ForeColor itself is not set here, so the label keeps
        ' its inherited colour until the first mouse event or ApplyNormalColor.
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
        ' Only ForeColor is changed; the Label repaints on its own schedule.
        MyBase.ForeColor = hoverColorValue
    End Sub

    Private Sub HoverLabel_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseLeave
        MyBase.ForeColor = normalColorValue
    End Sub
End Class
#End Region
#Region "ピクチャーボックス(文字列エフェクト付き)"
''' <summary>
''' A child PictureBox that paints onto its own bitmap. It copies the parent's image beneath it,
''' then draws a border and a caption whose colour follows the mouse. Most setters and the mouse and
''' size events call RedrawCaption. ImageSize has to create the bitmap before anything shows.
''' </summary>
Public Class CaptionedPictureBox : Inherits PictureBox
    Private hoverColor As Color
    Private normalColor As Color
    Private borderColorValue As Color
    Private captionText As String
    Private textFontValue As Font
    ''' <summary>
    ''' Set and cleared by the mouse handlers, and read by RedrawCaption to pick the caption colour.
    ''' </summary>
    Private isHovering As Boolean
    Private alignmentValue As StringAlignment = StringAlignment.Center
    ''' <summary>
    ''' When False, only the hover colour is held back; RedrawCaption still draws the caption in the
    ''' normal colour.
    ''' </summary>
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
            ' Setting a caption redraws at once, but nothing appears until ImageSize has created
            ' the Image.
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
        ' A new one-pixel pen is made on every call and disposed at the end, so no pen is held
        ' between redraws.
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
                ' Copies the parent image area at this control's Left and Top, one pixel for one
                ' pixel. This matches only while the parent's image is drawn unscaled from its
                ' top-left corner.
                g.DrawImage(parentBox.Image, 0, 0, New Rectangle(Me.Left, Me.Top, Width, Height), GraphicsUnit.Pixel)
                DrawBorder(g)
                ' The hover colour needs both the mouse over the control and ShowText True; every
                ' other case uses the normal colour.
                If isHovering AndAlso showTextValue Then
                    MiscTools.DrawStringSmooth(g, captionText, textFontValue, New Rectangle(0, 0, Me.Width, Me.Height), hoverColor, alignmentValue, StringAlignment.Center, True)
                Else
                    MiscTools.DrawStringSmooth(g, captionText, textFontValue, New Rectangle(0, 0, Me.Width, Me.Height), normalColor, alignmentValue, StringAlignment.Center, True)
                End If
            End Using
            ' The drawing went straight into the Image bitmap, so Refresh is needed for the new
            ' pixels to show.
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
                ' The bitmap is made at the requested size, so the drawing area matches the
                ' control once Size is set below.
                canvas = MiscTools.CreateBitmap(value.Width, value.Height)
                Me.Image = canvas
                ' If the size actually changes, SizeChanged also calls RedrawCaption before the
                ' explicit call on the next line.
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
        ' Adding itself to parentBox.Controls makes parentBox its Parent, which RedrawCaption
        ' casts to PictureBox and copies from.
        parentBox.Controls.Add(Me)
    End Sub
    Private Sub CaptionedPictureBox_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseEnter
        isHovering = True
        ' The caption is redrawn in the hover colour right away; HoverLabel, by contrast, leaves
        ' the repaint to the Label.
        RedrawCaption()
    End Sub

    Private Sub CaptionedPictureBox_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseLeave
        isHovering = False
        RedrawCaption()
    End Sub
    Private Sub CaptionedPictureBox_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.SizeChanged
        ' Redraws on resize; the bitmap keeps the size given to ImageSize and is not recreated.
        RedrawCaption()
    End Sub
End Class
#End Region
