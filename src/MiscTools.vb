' Gathers stand-alone helpers used across the program: bitmap creation and GDI+ tinting, outline
' and markup text drawing, random numbers and shuffles, a reversible byte scrambling pair, bit
' flags, sorting of row collections, and small string and arithmetic utilities. The only shared
' state is the module-level Random. NextRandom and NextRandomPercent draw from it, and it also
' supplies the fallback seeds of the seeded helpers and the per-byte salt of ScrambleBytes. Output
' of ScrambleBytes is read back by UnscrambleBytes, which must be given the same key string.
' DrawMarkupText draws each run through DrawStringSmooth and advances by MeasureTextWidth, while
' CreateRandomSelection builds on CreateRange and ShuffleArray.
Imports System.Runtime.InteropServices ' DLL

Friend Module MiscTools
    ''' <summary>
    ''' Binds the Win32 RtlMoveMemory routine, with p0 as destination and p1 as source. Because both
    ''' Byte arguments are ByRef, passing an array element hands over that element's address, so p2
    ''' bytes are copied between the runs starting at those elements with no bounds check; both
    ''' arrays must hold p2 bytes from the given index on.
    ''' </summary>
    Public Declare Sub MoveMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef p0 As Byte, ByRef p1 As Byte, ByVal p2 As Integer)
    ''' <summary>
    ''' Created once for the module, so successive NextRandom and NextRandomPercent calls continue
    ''' one sequence instead of reseeding each time. The seeded helpers below build their own Random
    ''' and use this one only to draw a fallback seed.
    ''' </summary>
    Private r As New Random

    ''' <summary>
    ''' 指定サイズのビットマップを生成します
    ''' </summary>
    Public Function CreateBitmap(ByVal W As Integer, ByVal H As Integer) As Bitmap
        ' The Bitmap constructor throws ArgumentException when W or H is zero or negative; every
        ' bitmap made here or by CreateBitmapFromSize is stamped with the same fixed resolution.
        Dim B As New Bitmap(W, H)
        B.SetResolution(96.012, 96.012)
        CreateBitmap = B
    End Function

    ''' <summary>
    ''' 指定サイズのビットマップを生成します
    ''' </summary>
    Public Function CreateBitmapFromSize(ByVal size As Size) As Bitmap
        Dim B As New Bitmap(size.Width, size.Height)
        B.SetResolution(96.012, 96.012)
        CreateBitmapFromSize = B
    End Function

    ''' <summary>
    ''' ArrayListをソートします
    ''' </summary>
    Public Sub SortArrayList(ByRef a As ArrayList, ByVal data As SortableColumns)
        ' The comparer receives data as given, so the column and direction it holds at this point
        ' decide the order; ArrayList.Sort is not stable, so rows that compare equal may change
        ' places.
        Dim hik As New ColumnComparer(data)
        a.Sort(hik)
    End Sub

    ''' <summary>
    ''' ArrayListをソートします
    ''' </summary>
    Public Sub SortArrayList(ByRef a As ArrayList, ByVal i As Integer, Optional ByVal reverse As Boolean = False)
        ' A fresh SortableColumns is toggled once on column i; when reverse is set, the same
        ' column is toggled a second time before the comparer is built, and the order then follows
        ' whatever state those two toggles leave.
        Dim data As New SortableColumns
        data.ToggleSortColumn(i)
        If reverse Then
            data.ToggleSortColumn(i)
        End If
        Dim hik As New ColumnComparer(data)
        a.Sort(hik)
    End Sub

    ''' <summary>
    ''' Collectionをソートします
    ''' </summary>
    Public Function CollectOrderedItems(ByVal Cdic As Collection, ByVal hi As Integer, Optional ByVal side As Boolean = True) As Collection
        ' Returns the rows of Cdic whose text in column hi is numeric, ordered by that number:
        ' ascending when side is True, descending when False. Rows with empty or non-numeric text
        ' are dropped, and rows with equal numbers keep their original order because each pass
        ' over Cdic picks them in sequence.
        Dim retdic As New Collection
        ' sti marks that no value has been seen yet. Despite the names, the first loop leaves the
        ' smallest number in max and the largest in min; for example, values 3, 1, 2 give max = 1
        ' and min = 3, so the later loop runs 1 To 3 with Step 1.
        Dim sti As Integer = -10000
        Dim max As Integer = sti
        Dim min As Integer = sti

        Try
            For Each data As FieldRow In Cdic
                If data.GetText(hi) <> "" AndAlso IsNumeric(data.GetText(hi)) Then
                    ' CInt rounds fractional text to an integer with banker's rounding (2.5 gives
                    ' 2), and the second loop rounds the same way, so such rows are still matched;
                    ' text outside the Integer range throws, and the Catch below turns that into a
                    ' partial result.
                    Dim i As Integer = CInt(data.GetText(hi))
                    If max = sti OrElse max > i Then
                        max = i
                    End If
                    If min = sti OrElse min < i Then
                        min = i
                    End If
                End If
            Next

            ' For descending order the bounds are swapped and the step flips, so values 3, 1, 2
            ' run 3 To 1 Step -1. With no numeric rows both bounds stay at sti and the loop body
            ' runs once, for that value only.
            Dim Sr As Integer = 1
            If side = False Then
                Dim temp As Integer = max
                max = min
                min = temp
                Sr = -1
            End If
            ' Each candidate number rescans all of Cdic, so the cost grows with (largest -
            ' smallest + 1) times the row count, even when the numbers are sparse.
            For i As Integer = max To min Step Sr
                For Each data As FieldRow In Cdic
                    If data.GetText(hi) <> "" AndAlso IsNumeric(data.GetText(hi)) Then
                        If CInt(data.GetText(hi)) = i Then
                            retdic.Add(data)
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
        End Try

        ' Any exception in either loop is swallowed, so the rows added before it are returned.
        Return retdic

    End Function

    ''' <summary>
    ''' インデックスと値を並べた文字列を返します
    ''' </summary>
    Public Function JoinIndexedValues(ByVal a() As Integer) As String
        ' Each pair is preceded by a space, so {5, 7} gives " 0 = 5 1 = 7" with a leading space;
        ' an empty array gives an empty string.
        Dim s As String = ""
        For i As Integer = 0 To a.Count - 1
            s = s & " " & CStr(i) & " = " & CStr(a(i))
        Next
        JoinIndexedValues = s
    End Function

    ''' <summary>
    ''' 暗号化を解除します
    ''' </summary>
    Public Function ShiftBytesInRange(ByRef a() As Byte, ByVal sta As Integer, ByVal stb As Integer) As Byte()
        Dim i As Integer
        ' Only the four bytes at offsets 4 to 7 from sta are changed, each lowered by its own
        ' offset modulo 256, and the change is written into the caller's array a itself. For
        ' example, a byte of 3 at offset 5 gives 3 - 5 < 0, so it becomes 256 - (5 - 3) = 254,
        ' while a byte of 9 at offset 4 becomes 5. The array must reach index sta + 7 even when
        ' stb is smaller.
        For i = 4 To 7
            If (a(sta + i) - i) < 0 Then
                a(sta + i) = CByte(256 - (i - a(sta + i)))
            Else
                a(sta + i) = CByte(a(sta + i) - i)
            End If
        Next i

        ' stb is inclusive: sta = 10 and stb = 19 copy 10 bytes. The copy is taken after the shift
        ' above, so the returned bytes include the lowered values, and stb must stay inside a
        ' because MoveMemory does no bounds checking.
        Dim length As Integer = (stb - sta) + 1
        Dim retBytes(length - 1) As Byte

        MoveMemory(retBytes(0), a(sta), length)

        ShiftBytesInRange = retBytes
    End Function

    ''' <summary>
    ''' ランダムな整数を発生させます
    ''' </summary>
    ''' <param name="min">最小値</param>
    ''' <param name="max">最大値</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NextRandom(ByVal min As Integer, ByVal max As Integer) As Integer
        ' Random.Next excludes its upper bound, so max + 1 makes max itself reachable:
        ' NextRandom(1, 3) returns 1, 2 or 3. VB integer arithmetic is checked, so max =
        ' Integer.MaxValue overflows here, and a min greater than max + 1 makes Next throw
        ' ArgumentOutOfRangeException.
        Dim ra As Integer = r.Next(min, max + 1)
        NextRandom = ra
    End Function

    ''' <summary>
    ''' ランダムな整数(1-100)を発生させます
    ''' </summary>
    Public Function NextRandomPercent() As Integer
        ' The upper bound 101 is exclusive, so the result lies in 1 to 100 inclusive, each value
        ' with equal chance.
        Dim ra As Integer = r.Next(1, 101)
        NextRandomPercent = ra
    End Function

    ''' <summary>
    ''' 指定された範囲の連続した数値が順番でランダムに格納されたIntegerの配列を返します
    ''' </summary>
    Public Function RandomSortedRange(ByVal a As Integer, ByVal b As Integer, Optional ByVal c As Integer = 0) As Integer()
        Dim loop_size As Integer
        ' c = 0 means the whole range. Any other c takes only the first c values of the shuffled
        ' range, so RandomSortedRange(3, 6, 2) yields two distinct values from 3 to 6; a c larger
        ' than b - a + 1 runs past backdata and throws.
        If c = 0 Then
            loop_size = b - a + 1
        Else
            loop_size = c
        End If

        Dim data(b - a) As Integer
        For i As Integer = a To b
            data(i - a) = i
        Next
        ' Ordering by a fresh Guid per element shuffles the range without a seed, so the order
        ' cannot be reproduced between calls.
        Dim backdata() As Integer = (From i In data Order By Guid.NewGuid).ToArray

        Dim retData(loop_size - 1) As Integer
        For i As Integer = 0 To loop_size - 1
            retData(i) = backdata(i)
        Next

        RandomSortedRange = retData
    End Function

    ''' <summary>
    ''' 指定された範囲の連続した数値が順番で格納されたIntegerの配列を返します
    ''' </summary>
    Public Function CreateRange(ByVal a As Integer, ByVal b As Integer) As Integer()
        ' The upper bound b - a makes the range inclusive at both ends: CreateRange(3, 6) gives
        ' {3, 4, 5, 6}. b = a - 1 gives an empty array, and a smaller b throws.
        Dim data(b - a) As Integer
        For i As Integer = 0 To data.Length - 1
            data(i) = a + i
        Next
        CreateRange = data
    End Function

    ''' <summary>
    ''' ランダムな整数を発生させます
    ''' </summary>
    ''' <param name="min">最小値</param>
    ''' <param name="max">最大値</param>
    ''' <param name="seed">乱数種</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NextSeededRandom(ByVal min As Integer, ByVal max As Integer, ByVal seed As Integer) As Integer
        ' A new Random is seeded on every call, so the same seed with the same min and max always
        ' returns the same number; max is inclusive as in NextRandom.
        Dim r As Random = New Random(seed)
        Dim ra As Integer = r.Next(min, max + 1)
        NextSeededRandom = ra
    End Function

    ''' <summary>
    ''' 指定された範囲から重複ありの乱数を発生させます
    ''' </summary>
    Public Function CreateRandomArray(ByVal length As Integer, ByVal min As Integer, ByVal max As Integer, Optional ByVal seed As Integer = 0) As Integer()
        Dim d(length - 1) As Integer

        Dim sd As Integer = seed
        ' Seed 0 is taken as no seed, and a replacement seed from 1 to 100 is drawn from the
        ' module Random, so unseeded calls with the same length and bounds can yield at most 100
        ' distinct arrays.
        If seed = 0 Then sd = NextRandom(1, 100)
        Dim r As Random = New Random(sd)

        For i As Integer = 0 To length - 1
            ' Unlike NextRandom, max is exclusive here: min = 1 and max = 3 fill the array with 1s
            ' and 2s only, and values may repeat.
            d(i) = r.Next(min, max)
        Next

        CreateRandomArray = d
    End Function

    ''' <summary>
    ''' 指定された範囲の連続した数値の配列から重複なしの乱数を発生させます
    ''' </summary>
    Public Function CreateRandomSelection(ByVal ln As Integer, ByVal min As Integer, ByVal max As Integer, Optional ByVal seed As Integer = 0) As Integer()
        ' When ln fits in the range, one shuffle of the whole range is truncated, so all ln values
        ' are distinct. seed is passed straight through, so seed 0 shuffles by Guid order rather
        ' than with a drawn seed.
        If ln <= max - min + 1 Then
            Dim ra() As Integer = ShuffleArray(CreateRange(min, max), seed)
            Dim ret(ln - 1) As Integer
            For i As Integer = 0 To ln - 1
                ret(i) = ra(i)
            Next
            CreateRandomSelection = ret
        Else
            ' When ln exceeds the range size, the result is built from back-to-back permutations
            ' of the range, each shuffled with a new seed from r. For example, min = 1, max = 3
            ' and ln = 7 give two full permutations and then the first value of a third, so a
            ' value repeats only across those blocks. If r.Next() returns 0, that block falls back
            ' to Guid ordering inside ShuffleArray.
            Dim ret(ln - 1) As Integer
            Dim sd As Integer = seed
            If seed = 0 Then sd = NextRandom(1, 100)
            Dim r As Random = New Random(sd)
            Dim ra() As Integer = ShuffleArray(CreateRange(min, max), r.Next())
            Dim n As Integer = 0
            For i As Integer = 0 To ln - 1
                ret(i) = ra(n)
                n += 1
                If n = (max - min) + 1 Then
                    n = 0
                    ra = ShuffleArray(CreateRange(min, max), r.Next())
                End If
            Next
            CreateRandomSelection = ret
        End If
    End Function

    ''' <summary>
    ''' 整数の配列からランダムに1つ選んで返します
    ''' </summary>
    Public Function PickRandomElement(ByVal array() As Integer, Optional ByVal seed As Integer = 0) As Integer
        ' Seed 0 picks uniformly with the module Random; an empty array fails on indexing on
        ' either path.
        If seed = 0 Then
            PickRandomElement = array(NextRandom(0, array.Count - 1))
        Else
            ' With a seed, a copy is shuffled with the same Fisher-Yates pass as ShuffleArray and
            ' its first element is returned, so a given seed and array always give the same
            ' element, and the caller's array is not reordered.
            Dim data_array(array.Count - 1) As Integer
            Dim r As New Random(seed)
            Dim cnt As Integer = array.Length
            For i As Integer = 0 To array.Length - 1
                data_array(i) = array(i)
            Next
            While cnt > 1
                cnt -= 1
                Dim j As Integer = r.Next(cnt + 1)
                Dim value As Integer = data_array(j)
                data_array(j) = data_array(cnt)
                data_array(cnt) = value
            End While

            PickRandomElement = data_array(0)
        End If
    End Function

    ''' <summary>
    ''' シャッフルされた整数の配列を返します
    ''' </summary>
    Public Function ShuffleArray(ByVal array() As Integer, Optional ByVal seed As Integer = 0) As Integer()
        If seed = 0 Then
            ' Seed 0 orders by a fresh Guid per element, giving a shuffle that cannot be repeated;
            ' any other seed takes the reproducible path below.
            ShuffleArray = (From i In array Order By Guid.NewGuid).ToArray
        Else
            Dim data_array(array.Count - 1) As Integer
            Dim r As New Random(seed)
            Dim cnt As Integer = array.Length
            For i As Integer = 0 To array.Length - 1
                data_array(i) = array(i)
            Next
            ' Fisher-Yates from the end: for each position cnt from Length - 1 down to 1, a
            ' partner j from 0 to cnt is drawn and the two are swapped. For a three-element array
            ' the loop swaps position 2 with one of 0 to 2, then position 1 with 0 or 1, giving
            ' each of the six orders with equal chance. Only the copy is rearranged.
            While cnt > 1
                cnt -= 1
                Dim j As Integer = r.Next(cnt + 1)
                Dim value As Integer = data_array(j)
                data_array(j) = data_array(cnt)
                data_array(cnt) = value
            End While

            ShuffleArray = data_array
        End If
    End Function

    ''' <summary>
    ''' シャッフルされた文字配列を返します
    ''' </summary>
    Public Function ShuffleStrings(ByVal array() As String, Optional ByVal seed As Integer = 0) As String()
        If seed = 0 Then
            ShuffleStrings = (From i In array Order By Guid.NewGuid).ToArray
        Else
            ' Same two paths as ShuffleArray, applied to strings; the reproducible path rearranges
            ' a copy, so the input array keeps its order.
            Dim data_array(array.Count - 1) As String
            Dim r As New Random(seed)
            Dim cnt As Integer = array.Length
            For i As Integer = 0 To array.Length - 1
                data_array(i) = array(i)
            Next
            While cnt > 1
                cnt -= 1
                Dim j As Integer = r.Next(cnt + 1)
                Dim value As String = data_array(j)
                data_array(j) = data_array(cnt)
                data_array(cnt) = value
            End While

            ShuffleStrings = data_array
        End If
    End Function

    ''' <summary>
    ''' 重み付き乱数を発生させます
    ''' </summary>
    Public Function CreateMaskArray(ByVal a As Integer, ByVal b As Integer) As Integer()
        ' With b > 0 the result has a entries, b of them 1 and the rest 0, in random order; for
        ' example, a = 5 and b = 2 could give {0, 1, 0, 0, 1}. b must not exceed a, or the fill
        ' loop runs past data.
        Dim data(a - 1) As Integer

        Dim data2() As Integer
        If b > 0 Then
            For i As Integer = 0 To b - 1
                data(i) = 1
            Next
            data2 = (From i In data Order By Guid.NewGuid).ToArray
        Else
            ' With b of 0 or less, a random permutation of 0 to a - 1 is returned instead; data3
            ' is copied element by element into data2.
            data2 = New Integer(a - 1) {}
            For i As Integer = 0 To a - 1
                data(i) = i
            Next
            Dim data3() As Integer = (From i In data Order By Guid.NewGuid).ToArray
            For i As Integer = 0 To a - 1
                data2(i) = data3(i)
            Next
        End If
        CreateMaskArray = data2
    End Function

    ''' <summary>
    ''' パーセントを取得する
    ''' </summary>
    ''' <param name="Percent">パーセント</param>
    ''' <param name="Small">どちらかの小さい数字を返却するとき0以外</param>
    Public Function ComputePercentValue(ByVal data As Integer, ByVal Percent As Integer, ByVal hi As Integer, Optional ByVal Small As Integer = 0) As Integer
        ' T is Percent percent of data, floored and computed in floating point: data 250 with
        ' Percent 30 gives 2.5 * 30 = 75. With Small = 0 the larger of T and hi is returned,
        ' otherwise the smaller, so hi = 100 gives 100 or 75.
        Dim T As Integer = CInt(Math.Floor(data / 100 * Percent))
        If Small = 0 Then
            If T > hi Then
                Return T
            Else
                Return hi
            End If
        Else
            If T > hi Then
                Return hi
            Else
                Return T
            End If
        End If
    End Function

    ''' <summary>
    ''' 文字列から1文字削る
    ''' </summary>
    Public Function RemoveLastChar(ByVal Text As String) As String
        Dim data As String = ""
        ' A Text of Nothing also compares equal to "" in VB, so both empty and Nothing input
        ' return an empty string.
        If Text <> "" Then
            data = Text.Substring(0, Text.Length - 1)
        End If
        Return data
    End Function

    ''' <summary>
    ''' 切り上げた商を返却する
    ''' </summary>
    Public Function DivideRoundUp(ByVal Val1 As Integer, ByVal Val2 As Integer) As Integer
        ' Integer division truncates toward zero and a nonzero remainder adds one, so 7 and 2 give
        ' 3 + 1 = 4, while 8 and 2 give 4. This is the ceiling for non-negative Val1 and positive
        ' Val2; Val2 = 0 throws DivideByZeroException.
        Dim T As Integer = Val1 \ Val2
        If Val1 Mod Val2 <> 0 Then
            T += 1
        End If
        Return T
    End Function

    ''' <summary>
    ''' Mono: a control pressed to open a blocking wait keeps the mouse capture through it, so every
    ''' later click goes back to that control (Windows ends it with the click mouse_event injects).
    ''' </summary>
    Public Sub ReleaseMouseCapture(ByVal root As Control)
        ' Walks the whole control tree depth first, clearing capture on every descendant; root's
        ' own Capture is left as it is.
        For Each c As Control In root.Controls
            If c.Capture Then c.Capture = False
            ReleaseMouseCapture(c)
        Next
    End Sub

    ''' <summary>
    ''' 2つの文字列を改行付きで結合する。1つのみならその値を返却する
    ''' </summary>
    Public Function JoinWithNewLine(ByVal str1 As String, ByVal str2 As String) As String
        ' An empty str2 returns str1 unchanged, even when str1 is empty too; a newline is inserted
        ' only when both strings have text.
        If str2 = "" Then Return str1
        If str1 <> "" Then
            Return str1 & ControlChars.NewLine & str2
        Else
            Return str2
        End If
    End Function

    ''' <summary>
    ''' 2つの文字列を比較して、同じ文字が含まれていればFalseを返却する
    ''' </summary>
    Public Function AreDisjoint(ByRef Str1 As String, ByRef Str2 As String) As Boolean
        ' Starts as True, so an empty string on either side counts as sharing no character.
        Dim flag As Boolean = True

        If Str1 <> "" AndAlso Str2 <> "" Then
            For i As Integer = 0 To Str1.Length - 1
                For j As Integer = 0 To Str2.Length - 1
                    ' Each character of Str1 is compared with each character of Str2, so the cost
                    ' is the product of the lengths. Exit For leaves only the inner loop, and the
                    ' flag check below then ends the outer loop at the first shared character.
                    If Str1.Substring(i, 1) = Str2.Substring(j, 1) Then
                        flag = False
                        Exit For
                    End If
                Next
                If flag = False Then Exit For
            Next
        End If

        Return flag
    End Function

    ''' <summary>
    ''' ジグザグアニメーションの座標群を返します
    ''' </summary>
    ''' <param name="i">基準座標ポイントX</param>
    ''' <param name="j">基準座標ポイントY</param>
    ''' <param name="Width">ジグザグのポイント幅</param>
    ''' <param name="Height">ジグザグのポイント高</param>
    Public Function CreateDiamondPoints(ByVal i As Integer, ByVal j As Integer, ByVal Width As Integer, ByVal Height As Integer) As Point()
        ' The four points run top, left, bottom, right around a diamond 2 * Width wide and 2 *
        ' Height tall, whose top vertex is (i, j). For i = 10, j = 0, Width = 5 and Height = 4
        ' they are (10, 0), (5, 4), (10, 8) and (15, 4).
        Dim ZigPoint(3) As Point
        ZigPoint(0).X = i
        ZigPoint(0).Y = j
        ZigPoint(1).X = i - Width
        ZigPoint(1).Y = j + Height
        ZigPoint(2).X = i
        ZigPoint(2).Y = j + Height * 2
        ZigPoint(3).X = i + Width
        ZigPoint(3).Y = j + Height
        CreateDiamondPoints = ZigPoint
    End Function

    ''' <summary>
    ''' CreateKeyから暗号化したByte配列を返します
    ''' </summary>
    ''' <param name="BA">暗号化されるByte配列</param>
    ''' <param name="CreateKey">暗号化キー</param>
    Public Function ScrambleBytes(ByRef BA() As Byte, ByVal CreateKey As String) As Byte()
        '暗号化キーなしのとき
        Dim Key() As Byte
        ' With no key string, a fixed 11-byte key is built in place; otherwise the key is the
        ' UTF-16 bytes of CreateKey, two per character. UnscrambleBytes builds its key the same
        ' way, so both sides must pass the same string.
        If CreateKey = "" Then
            ReDim Key(10)
            Dim cnt As Integer = 9
            For i As Integer = 0 To 9
                Key(i) = CByte(cnt)
                cnt -= 1
            Next
        Else
            Key = System.Text.Encoding.Unicode.GetBytes(CreateKey)
        End If

        Dim len As Integer = Key.Length - 1

        ' Each input byte becomes two output bytes, so the result is twice as long as BA: the
        ' random salt AddByte goes at the even index and the masked byte at the odd index.
        Dim RetByte((UBound(BA) * 2) + 1) As Byte
        Dim ka As Integer = 0

        Dim NextByte As Integer '次の配列から流し込むKeyの値
        Dim AddByte As Integer '次の配列に流し込むKeyの値
        For i As Integer = 0 To UBound(BA)
            NextByte = i Mod 256
            ' The salt is a fresh draw from the module Random for every byte, so scrambling the
            ' same input twice gives different output, yet UnscrambleBytes still recovers it
            ' because the salt travels in the output.
            AddByte = NextRandom(0, 255)

            ' temp is at most 255 * 4 = 1020, so the four branches below reduce it modulo 256 in
            ' every case. For example, byte 100 at index 1 with key byte 50 and salt 250 gives 100
            ' + 1 + 50 + 250 = 401, stored as 145.
            Dim temp As Integer = BA(i) + NextByte + Key(ka) + AddByte
            RetByte(i * 2) = CByte(AddByte)
            If temp < 256 Then
                RetByte((i * 2) + 1) = CByte(temp)
            ElseIf temp < 512 Then
                RetByte((i * 2) + 1) = CByte(temp - 256)
            ElseIf temp < 768 Then
                RetByte((i * 2) + 1) = CByte(temp - 512)
            ElseIf temp < 1024 Then
                RetByte((i * 2) + 1) = CByte(temp - 768)
            End If

            ' The key is used cyclically, one byte per input byte, restarting at index 0 after the
            ' last.
            ka += 1
            If ka > len Then ka = 0
        Next i
        ScrambleBytes = RetByte
    End Function

    ''' <summary>
    ''' CreateKeyから復号化したByte配列を返します
    ''' </summary>
    ''' <param name="BA">復号化されるByte配列</param>
    ''' <param name="CreateKey">復号化キー</param>
    Public Function UnscrambleBytes(ByRef BA() As Byte, ByVal CreateKey As String) As Byte()
        '復号化キーなしのとき
        Dim Key() As Byte
        If CreateKey = "" Then
            ReDim Key(10)
            Dim cnt As Integer = 9
            For n As Integer = 0 To 9
                Key(n) = CByte(cnt)
                cnt -= 1
            Next
        Else
            Key = System.Text.Encoding.Unicode.GetBytes(CreateKey)
        End If

        Dim len As Integer = Key.Length - 1

        ' The output holds one byte per input pair, so BA is expected to be a ScrambleBytes result
        ' of even length.
        Dim RetByte((UBound(BA) \ 2)) As Byte
        Dim ka As Integer = 0

        Dim NextByte As Integer '前の配列から引き抜かれるkeyの値
        Dim temp As Integer '作業用変数
        Dim i As Integer = 0
        While i <= UBound(BA) - 1
            ' i \ 2 is the original byte index, matching NextByte in ScrambleBytes.
            NextByte = (i \ 2) Mod 256
            ' Subtracts the index, key byte and salt that ScrambleBytes added. temp is at least
            ' -765, so the branches below always bring it back into 0 to 255: continuing the
            ' example, 145 - 1 - 50 - 250 = -156, and adding 256 gives back 100.
            temp = BA(i + 1) - NextByte - Key(ka) - BA(i)
            If temp >= 0 Then
                RetByte(i \ 2) = CByte(temp)
            ElseIf temp >= -256 Then
                RetByte(i \ 2) = CByte(temp + 256)
            ElseIf temp >= -512 Then
                RetByte(i \ 2) = CByte(temp + 512)
            ElseIf temp >= -768 Then
                RetByte(i \ 2) = CByte(temp + 768)
            End If

            ' ka steps through the key exactly as in ScrambleBytes, so every byte pair meets the
            ' same key byte it was scrambled with.
            ka += 1
            If ka > len Then ka = 0
            i += 2
        End While

        UnscrambleBytes = RetByte
    End Function

    ''' <summary>
    ''' 指定ビットが有効であればTrueを返却する
    ''' </summary>
    Public Function IsBitSet(ByVal Value As Integer, ByVal Ind As Integer) As Boolean
        Dim retb As Boolean = False
        ' Ind counts bits from 1: Ind = 1 tests the lowest bit and Ind = 31 tests 2^30. The sign
        ' bit cannot be tested, and Ind outside 1 to 31 gives False. For Value = 6 and Ind = 2 the
        ' test is 6 And 2 = 2, so the result is True.
        If Ind > 0 AndAlso Ind <= 31 Then
            If (Value And CInt(Math.Pow(2, (Ind - 1)))) <> 0 Then
                retb = True
            End If
        End If
        Return retb
    End Function

    ''' <summary>
    ''' 指定ビットを有効にして返却する
    ''' </summary>
    Public Function SetBit(ByVal Value As Integer, ByVal Ind As Integer) As Integer
        ' Ind outside 1 to 31 returns 0 rather than Value. Otherwise the bit is ORed in, so
        ' SetBit(5, 2) gives 5 Or 2 = 7.
        If Ind <= 0 Then Return 0
        If Ind > 31 Then Return 0

        Return Value Or CInt(Math.Pow(2, (Ind - 1)))
    End Function

    ''' <summary>
    ''' 指定ビットを無効にして返却する
    ''' </summary>
    Public Function ClearBit(ByVal Value As Integer, ByVal Ind As Integer) As Integer
        If Ind <= 0 Then Return 0
        If Ind > 31 Then Return 0

        ' The mask is Integer.MaxValue with the chosen bit cleared. Integer.MaxValue has the sign
        ' bit clear, so the result is never negative. ClearBit(7, 2) gives 7 And (MaxValue Xor 2)
        ' = 5, and, as in SetBit, Ind outside 1 to 31 returns 0.
        Return Value And (Integer.MaxValue Xor CInt(Math.Pow(2, (Ind - 1))))
    End Function

    ''' <summary>
    ''' 透過なしイメージと単色で透過イメージを作成します
    ''' </summary>
    Public Sub BlendImageRegion(ByRef img As Image, ByRef back As Bitmap, ByRef pos As Point, ByRef size As Size, ByRef col As Color, ByRef alpha As Integer)
        Dim Sp As New Rectangle(pos.X, pos.Y, size.Width, size.Height)
        Dim Sps As New Rectangle(0, 0, size.Width, size.Height)
        ' img must be a Bitmap at run time, or this cast throws InvalidCastException.
        Dim BMi As Bitmap = CType(img, Bitmap)
        ' A is the weight kept from img: alpha = 25 gives A = 0.75, so a source red of 200 over a
        ' col red of 0 becomes 200 * 0.75 + 0 * 0.25 = 150. The blend is done per pixel with
        ' GetPixel and SetPixel, so it slows down in proportion to the region's area.
        Dim A As Single = CSng((100 - alpha) / 100)
        Dim C As Color = Nothing
        For i As Integer = 0 To size.Width - 1
            For j As Integer = 0 To size.Height - 1
                ' Pixels are read from img at pos plus the offset and written to back at the
                ' offset alone, so back receives the region starting at its own (0, 0). RGB packs
                ' red into the lowest byte, which is the order FromOle reads, and the resulting
                ' color is opaque.
                C = ColorTranslator.FromOle(RGB(CInt(Fix((BMi.GetPixel(pos.X + i, pos.Y + j).R) * A + col.R * (1 - A))), CInt(Fix((BMi.GetPixel(pos.X + i, pos.Y + j).G) * A + col.G * (1 - A))), CInt(Fix((BMi.GetPixel(pos.X + i, pos.Y + j).B) * A + col.B * (1 - A)))))
                back.SetPixel(i, j, C)
            Next j
        Next i

    End Sub

    ''' <summary>
    ''' 画面に透過四角形を描画します
    ''' </summary>
    Public Sub OverlayTintedBitmap(ByRef B As Bitmap, ByVal Pos As Point, ByVal Size As Size, ByVal Cd As Color, ByVal Tp As Integer)
        Dim B2 As New Bitmap(Size.Width, Size.Height)
        ' B2 takes B's resolution, so drawing it at a point copies it pixel for pixel instead of
        ' rescaling it by the ratio of resolutions.
        B2.SetResolution(B.HorizontalResolution, B.VerticalResolution)
        ' Tp is a percentage of opacity: Tp = 50 gives Floor(0.5 * 255) = 127, and Tp = 100 gives
        ' 255.
        Dim aL As Integer = CInt(Math.Floor(Tp / 100 * 255))

        Dim cc As Color = Nothing
        cc = Color.FromArgb(aL, CInt(Cd.R), CInt(Cd.G), CInt(Cd.B))

        Dim hBr As New SolidBrush(cc)
        Using g As Graphics = Graphics.FromImage(B2)
            g.FillRectangle(hBr, New Rectangle(0, 0, Size.Width, Size.Height))
        End Using

        hBr.Dispose()

        Using g As Graphics = Graphics.FromImage(B)
            ' The default SourceOver compositing blends the translucent fill over B's existing
            ' pixels at Pos instead of replacing them.
            g.DrawImage(B2, Pos.X, Pos.Y, New Rectangle(0, 0, B2.Width, B2.Height), GraphicsUnit.Pixel)
        End Using

        B2.Dispose()
    End Sub

    ''' <summary>
    ''' 画面に透過四角形を描画します
    ''' </summary>
    Public Sub DrawTintedRectangle(ByRef G As Graphics, ByVal Pos As Point, ByVal Size As Size, ByVal Cd As Color, ByVal Tp As Integer)
        ' A zero width or height would make the Bitmap constructor throw, and Tp = 0 gives a fully
        ' transparent fill, so either case returns early.
        If Size.Width = 0 OrElse Size.Height = 0 OrElse Tp = 0 Then Exit Sub

        Dim B2 As New Bitmap(Size.Width, Size.Height)
        Dim aL As Integer = CInt(Math.Floor(Tp / 100 * 255))

        Dim cc As Color = Nothing
        cc = Color.FromArgb(aL, CInt(Cd.R), CInt(Cd.G), CInt(Cd.B))

        Dim hBr As New SolidBrush(cc)
        Using g2 As Graphics = Graphics.FromImage(B2)
            g2.FillRectangle(hBr, New Rectangle(0, 0, Size.Width, Size.Height))
        End Using

        hBr.Dispose()

        G.DrawImage(B2, Pos.X, Pos.Y, New Rectangle(0, 0, B2.Width, B2.Height), GraphicsUnit.Pixel)

        B2.Dispose()
    End Sub

    ''' <summary>
    ''' 透過なしイメージと単色で透過イメージを作成します
    ''' </summary>
    Public Sub TintImageRegion(ByRef img As Image, ByRef back As Bitmap, ByRef pos As Point, ByRef size As Size, ByRef col As Color, ByRef alpha As Integer)
        Dim Sp As New Rectangle(pos.X, pos.Y, size.Width, size.Height)
        Dim Sps As New Rectangle(0, 0, size.Width, size.Height)
        Dim BMi As Bitmap = CType(img, Bitmap)
        ' alpha is a percentage, scaled to 0 to 255 as in OverlayTintedBitmap.
        Dim aL As Integer = CInt(Math.Floor(alpha / 100 * 255))

        Dim cc As Color = Nothing
        cc = Color.FromArgb(aL, CInt(col.R), CInt(col.G), CInt(col.B))

        Dim B2 As New Bitmap(size.Width, size.Height)

        Dim ws As Single = img.HorizontalResolution
        Dim hs As Single = img.VerticalResolution

        ' img is given back's resolution for the time being, so DrawImage copies the Sp region
        ' pixel for pixel; the original values kept in ws and hs are put back at the end. BMi is
        ' the same object as img, so the change is visible to other holders of img meanwhile.
        BMi.SetResolution(back.HorizontalResolution, back.VerticalResolution)

        Dim hBr As New SolidBrush(cc)
        Using g As Graphics = Graphics.FromImage(B2)
            g.FillRectangle(hBr, Sps) '色をカラーに設定
        End Using

        hBr.Dispose()

        Using g As Graphics = Graphics.FromImage(back)
            ' The region of img at pos is first copied to back's top-left corner, and the
            ' translucent fill is then drawn over it, so back ends up holding the tinted region at
            ' (0, 0).
            g.DrawImage(img, 0, 0, Sp, GraphicsUnit.Pixel)
            g.DrawImage(B2, 0, 0, Sps, GraphicsUnit.Pixel)
        End Using

        B2.Dispose()
        BMi.SetResolution(ws, hs)
    End Sub

    ''' <summary>
    ''' 透過なしイメージと単色で透過イメージを作成します
    ''' </summary>
    Public Sub TintImageRegionFast(ByRef img As Image, ByRef back As Bitmap, ByRef pos As Point, ByRef size As Size, ByRef col As Color, ByRef alpha As Integer)
        ' The ColorMatrix path below is taken only on a 64-bit operating system; elsewhere
        ' TintImageRegion does the work with the same arguments.
        If Environment.Is64BitOperatingSystem = False Then
            TintImageRegion(img, back, pos, size, col, alpha)
            Exit Sub
        End If

        Dim cm As New System.Drawing.Imaging.ColorMatrix
        cm.Matrix00 = 1
        cm.Matrix11 = 1
        cm.Matrix22 = 1
        ' The matrix leaves red, green and blue unchanged and scales only alpha, by alpha / 100,
        ' so the opaque fill drawn through it ends up alpha percent opaque; alpha = 40 draws col
        ' at 0.4 opacity.
        cm.Matrix33 = CSng(alpha / 100)
        cm.Matrix44 = 1

        Dim ia As New System.Drawing.Imaging.ImageAttributes
        ia.SetColorMatrix(cm)

        Dim Sp As New Rectangle(pos.X, pos.Y, size.Width, size.Height)
        Dim Sps As New Rectangle(0, 0, size.Width, size.Height)

        Dim B2 As New Bitmap(size.Width, size.Height)

        Dim G As Graphics = Graphics.FromImage(B2)

        '色を指定
        Dim b As New SolidBrush(col)
        G.FillRectangle(b, Sps)
        b.Dispose()

        G.Dispose()

        Dim g2 As Graphics = Graphics.FromImage(back)
        ' Drawing from a copy of img leaves img itself untouched, including its resolution.
        Dim BM As New Bitmap(img)
        g2.DrawImage(BM, 0, 0, Sp, GraphicsUnit.Pixel)
        g2.DrawImage(B2, Sps, 0, 0, size.Width, size.Height, GraphicsUnit.Pixel, ia) '色をセット
        g2.Dispose()

        B2.Dispose()
        BM.Dispose()
    End Sub

    ''' <summary>
    ''' 指定イメージに指定色を指定の透過率で重ねます
    ''' </summary>
    Public Sub TintBitmap(ByRef img As Bitmap, ByVal col As Color, ByVal alpha As Integer)
        ' Uses the same alpha-scaling matrix as TintImageRegionFast but draws the fill over the
        ' whole of img in place. Pixels that were transparent also take on the tint, because
        ' SourceOver adds the fill's alpha.
        Dim cm As New System.Drawing.Imaging.ColorMatrix
        cm.Matrix00 = 1
        cm.Matrix11 = 1
        cm.Matrix22 = 1
        cm.Matrix33 = CSng(alpha / 100)
        cm.Matrix44 = 1

        Dim ia As New System.Drawing.Imaging.ImageAttributes
        ia.SetColorMatrix(cm)

        Dim B2 As New Bitmap(img.Width, img.Height)

        Dim b As New SolidBrush(col)
        Using g As Graphics = Graphics.FromImage(B2)
            g.FillRectangle(b, New Rectangle(0, 0, B2.Width, B2.Height))
        End Using
        b.Dispose()

        Using g As Graphics = Graphics.FromImage(img)
            g.DrawImage(B2, New Rectangle(0, 0, B2.Width, B2.Height), 0, 0, B2.Width, B2.Height, GraphicsUnit.Pixel, ia)
        End Using

        B2.Dispose()
    End Sub

    ''' <summary>
    ''' 指定イメージの左上のピクセルと同じ色を透明にします
    ''' </summary>
    Public Sub MakeColorTransparent(ByRef img As Bitmap)
        Dim w As Integer = img.Width
        Dim h As Integer = img.Height
        ' The buffer assumes rows packed with no padding, which holds for 32bpp because every row
        ' is already a multiple of four bytes, so one buffer of Width * Height * 4 bytes covers
        ' the locked image with a single copy each way.
        Dim Bytes(img.Width * img.Height * 4 - 1) As Byte
        Dim bmpDat As System.Drawing.Imaging.BitmapData = img.LockBits(New Rectangle(0, 0, img.Width, img.Height), Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Runtime.InteropServices.Marshal.Copy(bmpDat.Scan0, Bytes, 0, Bytes.Length)

        ' In Format32bppArgb memory each pixel is stored as blue, green, red, alpha, so bytes 0 to
        ' 2 are the top-left pixel's color, which serves as the key for the whole image.
        Dim R As Byte = Bytes(2)
        Dim G As Byte = Bytes(1)
        Dim B As Byte = Bytes(0)

        Dim ind As Integer = 0
        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                ind = ((y * w) + x) * 4
                Try
                    ' Alpha is not compared, so a pixel matching the key color at any opacity is
                    ' cleared, and a match becomes fully transparent black. A failure on one pixel
                    ' ends only the current row.
                    If Bytes(ind) = B AndAlso Bytes(ind + 1) = G AndAlso Bytes(ind + 2) = R Then
                        Bytes(ind + 3) = 0
                        Bytes(ind) = 0
                        Bytes(ind + 1) = 0
                        Bytes(ind + 2) = 0
                    End If
                Catch
                    Exit For
                End Try
            Next x
        Next y

        ' Writing the buffer back before UnlockBits is what carries the changes into img, which is
        ' why the lock is ReadWrite.
        Runtime.InteropServices.Marshal.Copy(Bytes, 0, bmpDat.Scan0, Bytes.Length)
        img.UnlockBits(bmpDat)
    End Sub

    ''' <summary>
    ''' 透過して描画します
    ''' </summary>
    Public Function TintBitmapRegion(ByRef img As Bitmap, ByVal PosX As Integer, ByVal PosY As Integer, ByVal R As Integer, ByVal L As Integer, ByVal Color As Color, ByVal Per As Integer) As Bitmap
        ' ba is the share kept from the image: Per = 40 gives ba = 0.6, so a blue of 100 under a
        ' Color blue of 200 becomes 60 + 80 = 140.
        Dim ba As Single = CType(((100 - Per) / 100), Single)
        Dim Bytes(R * L * 4 - 1) As Byte
        Dim bmpDat As System.Drawing.Imaging.BitmapData = img.LockBits(New Rectangle(PosX, PosY, R, L), Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        ' The locked rows lie Stride bytes apart (the whole image's row), so each is copied on its own.
        For yi As Integer = 0 To L - 1
            Runtime.InteropServices.Marshal.Copy(IntPtr.Add(bmpDat.Scan0, yi * bmpDat.Stride), Bytes, yi * R * 4, R * 4)
        Next
        img.UnlockBits(bmpDat)

        Dim i As Integer = 0
        For yi As Integer = 0 To L - 1
            For xi As Integer = 0 To R - 1
                ' Bytes is packed at R * 4 bytes per row with no padding, unlike the locked source
                ' rows.
                i = (yi * R * 4) + (xi * 4)
                ' Fully transparent pixels are skipped, so only visible parts take the tint, and
                ' alpha itself is never changed.
                If Bytes(i + 3) <> 0 Then
                    Bytes(i) = CByte(Fix(Bytes(i) * ba + Color.B * (1 - ba)))
                    Bytes(i + 1) = CByte(Fix(Bytes(i + 1) * ba + Color.G * (1 - ba)))
                    Bytes(i + 2) = CByte(Fix(Bytes(i + 2) * ba + Color.R * (1 - ba)))
                End If
            Next
        Next

        ' The result is a new bitmap of R columns by L rows that the caller must dispose; img was
        ' locked ReadOnly and is left unchanged.
        Dim BR As New Bitmap(R, L)
        bmpDat = BR.LockBits(New Rectangle(0, 0, R, L), Imaging.ImageLockMode.WriteOnly, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        ' A new 32bpp bitmap's rows are packed, so the buffer goes back in one copy.
        Runtime.InteropServices.Marshal.Copy(Bytes, 0, bmpDat.Scan0, Bytes.Length)
        BR.UnlockBits(bmpDat)
        TintBitmapRegion = BR
    End Function

    ''' <summary>
    ''' グラフィックに対して目盛りを描画します
    ''' </summary>
    Public Sub DrawProgressLine(ByRef G As Graphics, ByVal PosX As Integer, ByVal PosY As Integer, ByVal Width As Integer, ByVal Heigth As Integer, ByVal Max As Integer, ByVal Pen As Pen, ByVal Pen2 As Pen)
        G.DrawLine(Pen, PosX, PosY, PosX + Width, PosY)
        If Heigth > 0 Then
            ' The filled part is Heigth / Max of Width, floored and capped at Width: Width 100,
            ' Max 200 and Heigth 50 give 25 pixels drawn with Pen2 over the base line. A Heigth of
            ' 0 or less leaves only the base line drawn with Pen.
            Dim W As Integer = CInt(Math.Floor((Heigth / Max) * Width))
            If W > Width Then W = Width
            G.DrawLine(Pen2, PosX, PosY, PosX + W, PosY)
        End If
    End Sub

    ''' <summary>
    ''' 四角枠を描画する
    ''' </summary>
    Public Sub DrawBorder(ByRef Graphic As Graphics, ByVal Width As Integer, ByVal Height As Integer, ByVal Thickness As Integer, ByVal Color As Color)
        If Thickness = 0 Then Exit Sub
        Dim Pen As New Pen(Color, Thickness)
        ' Zero thickness draws nothing. Subtracting Thickness pulls the right and bottom edges in,
        ' so with Thickness 1 they land on the last pixel column and row of a Width by Height area
        ' instead of one pixel beyond it.
        Graphic.DrawRectangle(Pen, 0, 0, Width - Thickness, Height - Thickness)
        Pen.Dispose()
    End Sub

    ''' <summary>
    ''' 四角枠を描画する
    ''' </summary>
    ''' <param name="rect">座標</param>
    ''' <param name="Thickness">太さ</param>
    ''' <param name="Color">色</param>
    Public Sub DrawBorder(ByRef Graphic As Graphics, ByVal rect As Rectangle, ByVal Thickness As Integer, ByVal Color As Color)
        If Thickness = 0 Then Exit Sub
        Dim Pen As New Pen(Color, Thickness)
        ' Applies the same inset as the Width/Height overload, measured from rect's top-left
        ' corner.
        Graphic.DrawRectangle(Pen, rect.Left, rect.Top, rect.Width - Thickness, rect.Height - Thickness)
        Pen.Dispose()
    End Sub

    ''' <summary>
    ''' 四角枠を描画する
    ''' </summary>
    Public Sub DrawBorder(ByRef Graphic As Graphics, ByVal p1 As Point, ByVal p2 As Point, ByVal Thickness As Integer, ByVal Color As Color)
        If Thickness = 0 Then Exit Sub
        Dim Pen As New Pen(Color, Thickness)
        ' p2 is the opposite corner and no inset is applied, so the outline reaches p2 itself.
        Graphic.DrawRectangle(Pen, p1.X, p1.Y, p2.X - p1.X, p2.Y - p1.Y)
        Pen.Dispose()
    End Sub

    ''' <summary>
    ''' 四角枠を描画する
    ''' </summary>
    ''' <param name="p1">座標</param>
    ''' <param name="size">サイズ</param>
    ''' <param name="Thickness">太さ</param>
    ''' <param name="Color">色</param>
    Public Sub DrawBorder(ByRef Graphic As Graphics, ByVal p1 As Point, ByVal size As Size, ByVal Thickness As Integer, ByVal Color As Color)
        If Thickness = 0 Then Exit Sub
        Dim Pen As New Pen(Color, Thickness)
        ' size is used as given with no inset, so at Thickness 1 the outline covers size.Width + 1
        ' by size.Height + 1 pixels, one more than the overloads that subtract Thickness.
        Graphic.DrawRectangle(Pen, p1.X, p1.Y, size.Width, size.Height)
        Pen.Dispose()
    End Sub

    ''' <summary>
    ''' 四角枠を描画する
    ''' </summary>
    Public Sub DrawRectangleBorder(ByRef Bitmap As Bitmap, ByVal p1 As Point, ByVal size As Size, ByVal Color As Color, ByVal Thickness As Integer)
        If Thickness = 0 Then Exit Sub
        Dim Pen As New Pen(Color, Thickness)
        Using Graphic As Graphics = Graphics.FromImage(Bitmap)
            ' Uses the same inset as the Graphics overloads, drawn onto Bitmap through a Graphics
            ' that is released right after.
            Graphic.DrawRectangle(Pen, p1.X, p1.Y, size.Width - Thickness, size.Height - Thickness)
        End Using
        Pen.Dispose()
    End Sub

    ''' <summary>
    ''' BITMAPに直接色を塗る
    ''' </summary>
    ''' <param name="bmp">BITMAP</param>
    ''' <param name="col">色</param>
    Public Sub FillBitmap(ByRef bmp As Bitmap, ByVal col As Color)
        Using G As Graphics = Graphics.FromImage(bmp)
            Dim b As New SolidBrush(col)
            ' The brush is drawn with the default SourceOver compositing, so a translucent col
            ' blends with what the bitmap holds rather than replacing it.
            G.FillRectangle(b, New Rectangle(0, 0, bmp.Width, bmp.Height))
            b.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' デスクトップキャプチャ対象のビットマップを返します
    ''' </summary>
    Public Function CaptureControl(ByRef ctrl As Control) As Bitmap
        ' The client area is converted to screen coordinates, and CopyFromScreen then takes
        ' whatever is shown there on screen, including any windows covering the control, so the
        ' control must be visible for a meaningful capture.
        Dim B As Rectangle = ctrl.RectangleToScreen(ctrl.ClientRectangle)

        Dim bmp As New Bitmap(B.Width, B.Height)

        Dim g As Graphics = Graphics.FromImage(bmp)

        '対象範囲の画面をコピーする
        g.CopyFromScreen(B.X, B.Y, 0, 0, B.Size, CopyPixelOperation.SourceCopy)
        g.Dispose()

        CaptureControl = bmp
    End Function

    ''' <summary>
    ''' 輪郭付きの文字列を描画します
    ''' </summary>
    Public Sub DrawTextWithOutline(ByRef G As Graphics, ByVal stx As String, ByRef fo As Font, ByVal LineTp As Integer,
                             ByVal px As Integer, ByVal py As Integer,
                             ByVal sx As Integer, ByVal sy As Integer,
                             ByRef rcol As Color, ByRef lcol As Color,
                             Optional ByVal RAlign As StringAlignment = StringAlignment.Near,
                             Optional ByVal LAlign As StringAlignment = StringAlignment.Center)

        TextRenderer.MeasureText(G, stx, fo)

        '現在のアンチエイリアスの設定を記憶する
        Dim aa As System.Drawing.Drawing2D.SmoothingMode = G.SmoothingMode
        '文字列を滑らかに描画するように設定する
        G.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality

        Dim sf As New StringFormat()
        sf.Alignment = RAlign
        sf.LineAlignment = LAlign

        '描画する矩形
        Dim rect As New Rectangle(px, py, sx, sy)

        'GraphicsPathオブジェクトの作成
        Dim gp As New System.Drawing.Drawing2D.GraphicsPath()

        ' GraphicsPath.AddString takes an em size, while Font.Height is the line spacing in
        ' pixels, so the height is scaled by em height over line spacing: a 24-pixel line with em
        ' height 2048 and line spacing 2400 gives 20.48. The path itself is built with style 0,
        ' the regular style, while these metrics use fo.Style.
        Dim dpi As Single = CSng((fo.Height * fo.FontFamily.GetEmHeight(fo.Style)) / fo.FontFamily.GetLineSpacing(fo.Style))

        '文字列を追加する
        gp.AddString(stx, fo.FontFamily,
            CInt(0), dpi, rect, sf)

        ' The outline is drawn before the fill, so the fill covers the inner half of the pen and
        ' only the outer half of LineTp shows as the border; a LineTp of 0 or less draws the fill
        ' only.
        If LineTp > 0 Then
            '輪郭を描画する
            Dim p As New Pen(lcol, LineTp)
            G.DrawPath(p, gp)
            p.Dispose()
        End If

        'ブラシを作成する
        Dim b As New SolidBrush(rcol)
        '文字列の内部を塗りつぶす
        G.FillPath(b, gp)

        'リソースを解放する
        gp.Dispose()
        b.Dispose()
        sf.Dispose()

        'アンチエイリアスをもとに戻す
        G.SmoothingMode = aa
    End Sub

    ''' <summary>
    ''' 文字列を描画します
    ''' </summary>
    Public Sub DrawStringSmooth(ByRef Graphic As Graphics, ByRef stx As String, ByRef f As Font, ByVal pos As RectangleF,
                             ByRef col As Color, Optional ByVal LAlign As StringAlignment = StringAlignment.Near,
                             Optional ByVal RAlign As StringAlignment = StringAlignment.Center,
                             Optional ByVal Wrap As Boolean = False)

        ' An empty string draws nothing, as GDI+ on Windows returns before it looks at the font;
        ' Mono's DrawString checks the font first and throws on a caption not yet given one.
        If String.IsNullOrEmpty(stx) Then Return

        Dim p1 As New SolidBrush(col)

        Dim sf As New StringFormat()
        ' LAlign sets the horizontal alignment and RAlign the vertical alignment within pos.
        sf.Alignment = LAlign
        sf.LineAlignment = RAlign
        ' When Wrap is True, wrapping and clipping are both switched off, so the text stays on one
        ' line and may run past pos; when it is False, DrawString wraps within pos's width and
        ' clips to it.
        If Wrap Then
            sf.FormatFlags =
                StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
        End If

        Dim oldSmoothingMode As System.Drawing.Drawing2D.SmoothingMode = Graphic.SmoothingMode
        Graphic.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

        Graphic.DrawString(stx, f, p1, pos, sf)

        p1.Dispose()
        sf.Dispose()

        Graphic.SmoothingMode = oldSmoothingMode
    End Sub

    ''' <summary>
    ''' HTML色タグを解析し、リストを作成します
    ''' </summary>
    Public Function ParseTags(ByVal Text As String) As Collection
        ' Returns the text as an ordered Collection of MediaDescriptor items. Plain runs carry
        ' only Subtype; tags carry their name in MediaType, the text after the first space in
        ' Parameters and, for paired tags, the enclosed text in Subtype. A first pass collects the
        ' tags into tmpColl, and a second pass walks them again to cut out the plain text between
        ' them.
        Dim coll As New Collection
        Dim Start As Integer = 0
        Dim Bflag As Boolean = True

        Dim tmpColl As New Collection

        Do
            If Text.IndexOf("<", Start) >= 0 Then
                Dim stt As Integer = Text.IndexOf("<", Start)
                Dim Endt As Integer = Text.IndexOf(">", stt)
                If Endt >= 0 Then
                    Dim TagText As String = Text.Substring(stt + 1, Endt - stt - 1)
                    Dim TagType As String
                    ' A tag whose last character is / is self-closing: for "<img src=a/>" the name
                    ' is img and Parameters is src=a, the trailing / being dropped by the length -
                    ' 2. When there is no space, the / stays in the name.
                    If TagText.Substring(TagText.Count - 1, 1) = "/" Then
                        'エンドタグのとき
                        TagType = ""
                        If TagText.IndexOf(" ", 0) >= 0 Then
                            TagType = TagText.Substring(TagText.IndexOf(" ") + 1, TagText.Count - TagText.IndexOf(" ") - 2)
                            TagText = TagText.Substring(0, TagText.IndexOf(" "))
                        End If
                        Dim ValueText As String = ""
                        Dim t1 As New MediaDescriptor
                        t1.MediaType = TagText
                        t1.Parameters = TagType
                        t1.Subtype = ValueText
                        tmpColl.Add(t1)
                        Start = Endt + 1
                    Else
                        TagType = ""
                        '開始タグのとき
                        If TagText.IndexOf(" ", 0) >= 0 Then
                            TagType = TagText.Substring(TagText.IndexOf(" ") + 1, TagText.Count - TagText.IndexOf(" ") - 1)
                            TagText = TagText.Substring(0, TagText.IndexOf(" "))
                        End If
                        Dim ValueText As String = ""
                        ' The matching close tag is searched from Endt, and Start then moves just
                        ' past that close tag's '<'. So the close tag is never read as a tag of
                        ' its own, and tags nested inside the value remain part of Subtype rather
                        ' than becoming items.
                        Dim EndStt As Integer = Text.IndexOf("</" & TagText & ">", Endt)
                        If EndStt >= 0 Then

                            ValueText = Text.Substring(Endt + 1, EndStt - Endt - 1)
                            Start = EndStt + 1

                            Dim t1 As New MediaDescriptor
                            t1.MediaType = TagText
                            t1.Parameters = TagType
                            t1.Subtype = ValueText
                            tmpColl.Add(t1)
                        Else
                            ' An open tag with no matching close tag is skipped here, and its
                            ' characters end up in the surrounding plain text in the second pass.
                            Start = Endt + 1
                        End If
                    End If
                Else
                    ' A '<' with no later '>' ends the scan; text from there on is reached only by
                    ' the second pass.
                    Bflag = False
                End If
            Else
                Bflag = False
            End If
        Loop Until Bflag = False

        If tmpColl.Count > 0 Then
            Start = 0
            For Each tag As MediaDescriptor In tmpColl
                Dim tmpt As MediaDescriptor = tag
                ' Text between Start and the tag's '<' becomes a plain item first, and a tag
                ' sitting exactly at Start adds none. Trace for "ab<red x>cd</red>ef": "ab" is
                ' added, then the red tag with Parameters x and Subtype cd, then "ef" after the
                ' loop.
                If Text.IndexOf("<" & tmpt.MediaType, Start) > Start Then
                    Dim t As String = Text.Substring(Start, Text.IndexOf("<" & tmpt.MediaType, Start) - Start)
                    Dim tmpt1 As New MediaDescriptor
                    tmpt1.Subtype = t
                    coll.Add(tmpt1)
                End If
                If tmpt.Subtype <> "" Then
                    ' Skips past "</name>": its index plus the name length plus 3 for '<', '/' and
                    ' '>'. In the trace above that is 11 + 3 + 3 = 17, where "ef" begins.
                    Start = Text.IndexOf("</" & tmpt.MediaType, Start) + tmpt.MediaType.Count + 3
                Else
                    Start = Text.IndexOf("/>", Start) + 2
                End If
                coll.Add(tag)
                tmpt = Nothing
            Next
            If Start < Text.Count Then
                Dim t As String = Text.Substring(Start, Text.Count - Start)
                Dim tmpt1 As New MediaDescriptor
                tmpt1.Subtype = t
                coll.Add(tmpt1)
            End If
        Else
            ' Text with no tags becomes a single plain item.
            Dim tmpt1 As New MediaDescriptor
            tmpt1.Subtype = Text
            coll.Add(tmpt1)
        End If

        Return coll
    End Function

    ''' <summary>
    ''' Draws stx line by line, switching to the color of each &lt;color=#...&gt;...&lt;/color&gt;
    ''' span and using col1 elsewhere, with w and h as the left and top offsets. Each run is placed
    ''' right after the previous one, at its MeasureTextWidth plus one pixel.
    ''' </summary>
    Public Sub DrawMarkupText(ByRef Graphic As Graphics, ByRef stx As String, ByRef f As Font, ByVal col1 As Color, Optional ByVal w As Integer = 2, Optional ByVal h As Integer = 2)
        ' CRLF line breaks are turned into a single separator character so Split cuts on them; a
        ' lone LF is not treated as a break.
        Dim s() As String = stx.Replace(ControlChars.NewLine, Chr(0)).Split(Chr(0))
        Dim rect As New RectangleF
        Const sTag As String = "<color=#"
        Const eTag As String = "</color>"
        Dim SpointA As Integer = 0
        Dim SpointB As Integer = 0
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Near
        sf.LineAlignment = StringAlignment.Center

        For i As Integer = 0 To UBound(s)
            ' Lines are f.Height + 2 pixels apart: with h = 2 and a 12-pixel font, the third line
            ' (i = 2) starts at 2 + 4 + 24 = 30.
            rect.Location = New PointF(w, h + (2 * i) + (i * f.Height))
            SpointA = 0
            SpointB = 0
            SpointB = s(i).IndexOf(sTag)
            If SpointB >= 0 Then
                Do While SpointB >= 0
                    Dim SpointC As Integer = s(i).IndexOf(">", SpointB)
                    Dim ValueS As String = ""
                    If SpointC >= 0 Then
                        ' ValueS is the text between "<color=#" and '>', passed to
                        ' ColorTranslator.FromHtml with the '#' put back, so a six-digit hex value
                        ' such as FF0000 selects red.
                        ValueS = s(i).Substring(SpointB + sTag.Length, SpointC - (SpointB + sTag.Length))
                    End If
                    Dim SpointE As Integer = s(i).IndexOf(eTag, SpointB)
                    ' Plain text between the end of the previous span and this tag is drawn in
                    ' col1 first.
                    If SpointA < SpointB Then
                        Dim cm As String = s(i).Substring(SpointA, SpointB - SpointA)
                        rect.Size = New SizeF(Graphic.MeasureString(cm, f, 1000, sf))
                        rect.Size = New Size(CInt(rect.Size.Width + 2), CInt(rect.Size.Height))
                        DrawStringSmooth(Graphic, cm, f, rect, col1, StringAlignment.Near, StringAlignment.Center)
                        rect.Location = New PointF(rect.Left + MeasureTextWidth(Graphic, f, cm) + 1, rect.Top)
                    End If
                    ' A span is drawn only when its close tag follows the '>'; otherwise the loop
                    ' stops and the rest of the line is not drawn.
                    If SpointC < SpointE AndAlso SpointE < s(i).Length Then
                        Dim c1 As String = s(i).Substring(SpointC + 1, SpointE - SpointC - 1)
                        Dim c3 As Color = ColorTranslator.FromHtml("#" & ValueS)
                        rect.Size = New SizeF(Graphic.MeasureString(c1, f, 1000, sf))
                        rect.Size = New Size(CInt(rect.Size.Width + 2), CInt(rect.Size.Height))
                        DrawStringSmooth(Graphic, c1, f, rect, c3, StringAlignment.Near, StringAlignment.Center)
                        rect.Location = New PointF(rect.Left + MeasureTextWidth(Graphic, f, c1) + 1, rect.Top)

                        ' After a span, the search moves past its close tag. Plain text after the
                        ' last span is drawn here, while text between two spans is drawn by the
                        ' check at the top of the next pass.
                        SpointB = s(i).IndexOf(sTag, SpointE)
                        SpointA = SpointE + eTag.Length
                        If SpointB = -1 AndAlso SpointA < s(i).Length Then
                            Dim cs As String = s(i).Substring(SpointA, s(i).Length - SpointA)
                            rect.Size = New SizeF(Graphic.MeasureString(cs, f, 1000, sf))
                            rect.Size = New Size(CInt(rect.Size.Width + 2), CInt(rect.Size.Height))
                            DrawStringSmooth(Graphic, cs, f, rect, col1, StringAlignment.Near, StringAlignment.Center)
                            rect.Location = New PointF(rect.Left + MeasureTextWidth(Graphic, f, cs) + 1, rect.Top)
                        End If
                    Else
                        Exit Do
                    End If
                Loop
            Else
                Dim t1 As String = s(i)
                rect.Size = New SizeF(Graphic.MeasureString(t1, f, 1000, sf))
                rect.Size = New Size(CInt(rect.Size.Width + 1), CInt(rect.Size.Height))
                DrawStringSmooth(Graphic, t1, f, rect, col1, StringAlignment.Near, StringAlignment.Center)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Byte配列からビットマップを生成します
    ''' </summary>
    Public Function BitmapFromBytes(ByRef data() As Byte) As Bitmap
        ' The stream stays open until after the copy is made, because a Bitmap built from a stream
        ' needs that stream for as long as the Bitmap is in use.
        Dim mstream As New System.IO.MemoryStream(data)
        ' Mono: a 24-bit picture (a PNG without alpha) draws nothing onto a window, so a 32-bit
        ' copy is returned; the copy no longer reads the stream.
        Using decoded As New Bitmap(mstream)
            BitmapFromBytes = New Bitmap(decoded)
        End Using
        mstream.Close()
        mstream.Dispose()
    End Function

    ''' <summary>
    ''' Measures str through one character range covering the whole string inside a 500 by 100
    ''' layout box and returns the width of that range's bounds, which leaves out the extra padding
    ''' that MeasureString adds. Text wider than 500 pixels wraps, so the width is capped near 500.
    ''' </summary>
    Public Function MeasureTextWidth(ByRef g As Graphics, ByRef F As Font, ByVal str As String) As Single
        Dim Pos() As CharacterRange = {New CharacterRange(0, str.Length)}
        Dim Lsf As New StringFormat
        Lsf.SetMeasurableCharacterRanges(Pos)
        Dim Lrect As New RectangleF(0, 0, 500, 100)
        Dim LReg() As Region = g.MeasureCharacterRanges(str, F, Lrect, Lsf)
        MeasureTextWidth = LReg(0).GetBounds(g).Width
    End Function

    ''' <summary>
    ''' 時間(00:00)を(00時間00分)に変換します
    ''' </summary>
    Public Function FormatTimeSpan(ByVal Text As String, Optional addHour As Boolean = True) As String
        ' Only input with exactly three colon-separated parts is accepted. The first two become
        ' hours and minutes and the third is ignored, so "1:5:00" gives "1時間05分" by default and
        ' "1時間5分" with addHour False; any other shape returns the fixed error text.
        Dim strs() As String = Text.Split(":"c)
        If UBound(strs) = 2 Then
            If addHour = False Then
                Return strs(0) & "時間" & strs(1) & "分"
            Else
                If strs(1).Length = 1 Then
                    Return strs(0) & "時間0" & strs(1) & "分"
                End If
                Return strs(0) & "時間" & strs(1) & "分"
            End If
        Else
            Return "無効なデータ"
        End If
    End Function

    Public Function ComputeFileSha256(ByVal Path As String) As Byte()
        ' The file is opened read-only and hashed as a stream, so it is never loaded whole, and
        ' the result is the 32-byte SHA-256 digest; a missing file throws from the FileStream
        ' constructor.
        Dim fs As New System.IO.FileStream(Path, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim sha256 As New System.Security.Cryptography.SHA256CryptoServiceProvider()
        Dim bs As Byte() = sha256.ComputeHash(fs)
        fs.Close()
        ComputeFileSha256 = bs
    End Function

    ''' <summary>
    ''' カウンタの配列から区切り文字付きの数値リストにする
    ''' </summary>
    Public Function JoinObjects(ByVal ja() As BoundedCounter, Optional ByVal DL As String = ";") As String
        Dim h As String = ""
        ' Values are joined with DL between them and none at the end: counters holding 1, 2 and 3
        ' give "1;2;3", and an empty array gives an empty string.
        For i As Integer = 0 To ja.Count - 1
            h = h & CStr(ja(i).GetValue())
            If i < ja.Count - 1 Then h = h & DL
        Next i
        JoinObjects = h
    End Function

    ''' <summary>
    ''' 開発者用記録機能
    ''' </summary>
    Public Sub LogValues(Optional ByVal value1 As String = "", Optional ByVal value2 As String = "", Optional ByVal value3 As String = "", Optional ByVal value4 As String = "", Optional ByVal B2 As Boolean = False, Optional ByVal B3 As Boolean = True)
        ' StackFrame(1) is the frame of the method that called LogValues.
        Dim FrameStack As New StackFrame(1)      '呼び出し元情報を取得する
        ' B3 = False turns the call into a no-op.
        If B3 = False Then
            Exit Sub
        End If

        Dim sx As String = ""
        ' Only non-empty values are added, each after the ones before: value1 = a with value3 = c
        ' gives "value1 = a value3 = c", and a call without value1 starts with a space.
        If value1 <> "" Then sx = "value1 = " & value1
        If value2 <> "" Then sx &= " value2 = " & value2
        If value3 <> "" Then sx &= " value3 = " & value3
        If value4 <> "" Then sx &= " value4 = " & value4
    End Sub

End Module
