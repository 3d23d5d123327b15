''' <summary>
''' Holds game-state numbers in BoundedCounter objects and converts them to and from plain text.
''' PlayerStatus and PairStatus are read-write: their properties pass values straight through
''' GetValue and SetValue, store booleans as 1 or 0, and serialize with ToDelimitedString in a fixed
''' semicolon-separated order that their (Sender, Source) constructor reads back. The record classes
''' and QuadTally are read-only. LoadFromCsv fills each of them from one comma-separated line and
''' rebuilds all of its counters on every call, so it must run before any property is read. Counters
''' alone keeps plain Integer and Boolean fields, and each sender string is only handed on to
''' BoundedCounter constructors.
''' </summary>
Public Class PlayerStatus
    ''' <summary>
    ''' Field order here is the serialization order: _stat01 is position 0 and _stat24 is position
    ''' 23, both in ToDelimitedString and in the Source constructor, so reordering fields changes
    ''' the text format.
    ''' </summary>
    Private _stat01 As BoundedCounter
    Private _stat02 As BoundedCounter
    Private _stat03 As BoundedCounter
    Private _stat04 As BoundedCounter
    Private _stat05 As BoundedCounter
    ''' <summary>
    ''' _flag06 and _flag14 hold booleans as counter values. Their properties only ever write 1 or
    ''' 0, but the Source constructor can store any integer in them.
    ''' </summary>
    Private _flag06 As BoundedCounter
    Private _stat07 As BoundedCounter
    Private _stat08 As BoundedCounter
    Private _stat09 As BoundedCounter
    Private _stat10 As BoundedCounter
    Private _stat11 As BoundedCounter
    Private _stat12 As BoundedCounter
    Private _stat13 As BoundedCounter
    Private _flag14 As BoundedCounter
    Private _stat15 As BoundedCounter
    Private _stat16 As BoundedCounter
    Private _stat17 As BoundedCounter
    Private _stat18 As BoundedCounter
    Private _stat19 As BoundedCounter
    Private _stat20 As BoundedCounter
    Private _stat21 As BoundedCounter
    Private _stat22 As BoundedCounter
    Private _stat23 As BoundedCounter
    Private _stat24 As BoundedCounter

    ''' <summary>
    ''' Every StatNN property is a direct pass-through: the getter returns the counter's current
    ''' value and the setter hands the value to SetValue. Any limit or adjustment on the value is
    ''' applied by the counter, not here.
    ''' </summary>
    Public Property Stat01() As Integer
        Get
            Stat01 = _stat01.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat01.SetValue(value)
        End Set
    End Property

    Public Property Stat02() As Integer
        Get
            Stat02 = _stat02.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat02.SetValue(value)
        End Set
    End Property

    Public Property Stat03() As Integer
        Get
            Stat03 = _stat03.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat03.SetValue(value)
        End Set
    End Property

    Public Property Stat04() As Integer
        Get
            Stat04 = _stat04.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat04.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Increase/Decrease helpers exist only for Stat04, Stat18, Stat19, Stat21, Stat22 and Stat24.
    ''' They delegate to Increment and Decrement rather than reading the value and setting it back,
    ''' so callers of other stats must use the setter.
    ''' </summary>
    Public Sub IncreaseStat04(ByVal v As Integer)
        _stat04.Increment(v)
    End Sub
    Public Sub DecreaseStat04(ByVal v As Integer)
        _stat04.Decrement(v)
    End Sub

    Public Property Stat05() As Integer
        Get
            Stat05 = _stat05.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat05.SetValue(value)
        End Set
    End Property

    Public Property Flag06() As Boolean
        Get
            ' Only a stored value of exactly 1 reads as True. A value of 0, 2 or -1 all read as
            ' False, which matters when the value came from a Source string rather than from this
            ' setter.
            If _flag06.GetValue() = 1 Then
                Flag06 = True
            Else
                Flag06 = False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' The setter normalizes the flag to 1 or 0, so ToDelimitedString always writes it as
            ' "1" or "0" after a property assignment.
            If Value = True Then
                _flag06.SetValue(1)
            Else
                _flag06.SetValue(0)
            End If

        End Set
    End Property

    Public Property Stat07() As Integer
        Get
            Stat07 = _stat07.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat07.SetValue(value)
        End Set
    End Property

    Public Property Stat08() As Integer
        Get
            Stat08 = _stat08.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat08.SetValue(value)
        End Set
    End Property

    Public Property Stat09() As Integer
        Get
            Stat09 = _stat09.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat09.SetValue(value)
        End Set
    End Property

    Public Property Stat10() As Integer
        Get
            Stat10 = _stat10.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat10.SetValue(value)
        End Set
    End Property

    Public Property Stat11() As Integer
        Get
            Stat11 = _stat11.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat11.SetValue(value)
        End Set
    End Property

    Public Property Stat12() As Integer
        Get
            Stat12 = _stat12.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat12.SetValue(value)
        End Set
    End Property

    Public Property Stat13() As Integer
        Get
            Stat13 = _stat13.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat13.SetValue(value)
        End Set
    End Property

    Public Property Flag14() As Boolean
        Get
            ' Same exact-1 rule as Flag06: any stored value other than 1 reads as False.
            If _flag14.GetValue() = 1 Then
                Flag14 = True
            Else
                Flag14 = False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _flag14.SetValue(1)
            Else
                _flag14.SetValue(0)
            End If
        End Set
    End Property

    Public Property Stat15() As Integer
        Get
            Stat15 = _stat15.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat15.SetValue(value)
        End Set
    End Property

    Public Property Stat16() As Integer
        Get
            Stat16 = _stat16.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat16.SetValue(value)
        End Set
    End Property

    Public Property Stat17() As Integer
        Get
            Stat17 = _stat17.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat17.SetValue(value)
        End Set
    End Property

    Public Property Stat18() As Integer
        Get
            Stat18 = _stat18.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat18.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Stat18 is changed through Increment and Decrement on its counter, with the same delegation
    ''' as the other helper pairs.
    ''' </summary>
    Public Sub IncreaseStat18(ByVal v As Integer)
        _stat18.Increment(v)
    End Sub
    Public Sub DecreaseStat18(ByVal v As Integer)
        _stat18.Decrement(v)
    End Sub

    Public Property Stat19() As Integer
        Get
            Stat19 = _stat19.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat19.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Stat19 is the one counter given MaxValue = 100 in InitializeCounters, so these helpers act
    ''' on a counter that already carries that setting.
    ''' </summary>
    Public Sub IncreaseStat19(ByVal v As Integer)
        _stat19.Increment(v)
    End Sub
    Public Sub DecreaseStat19(ByVal v As Integer)
        _stat19.Decrement(v)
    End Sub

    Public Property Stat20() As Integer
        Get
            Stat20 = _stat20.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat20.SetValue(value)
        End Set
    End Property

    Public Property Stat21() As Integer
        Get
            Stat21 = _stat21.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat21.SetValue(value)
        End Set
    End Property
    Public Sub IncreaseStat21(ByVal v As Integer)
        _stat21.Increment(v)
    End Sub
    Public Sub DecreaseStat21(ByVal v As Integer)
        _stat21.Decrement(v)
    End Sub

    Public Property Stat22() As Integer
        Get
            Stat22 = _stat22.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat22.SetValue(value)
        End Set
    End Property
    Public Sub IncreaseStat22(ByVal v As Integer)
        _stat22.Increment(v)
    End Sub
    Public Sub DecreaseStat22(ByVal v As Integer)
        _stat22.Decrement(v)
    End Sub

    Public Property Stat23() As Integer
        Get
            Stat23 = _stat23.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat23.SetValue(value)
        End Set
    End Property

    Public Property Stat24() As Integer
        Get
            Stat24 = _stat24.GetValue()
        End Get
        Set(ByVal value As Integer)
            _stat24.SetValue(value)
        End Set
    End Property
    Public Sub IncreaseStat24(ByVal v As Integer)
        _stat24.Increment(v)
    End Sub
    Public Sub DecreaseStat24(ByVal v As Integer)
        _stat24.Decrement(v)
    End Sub

    ''' <summary>
    ''' Creates every counter with the same sender. Both constructors call this first, so all 24
    ''' fields are non-Nothing before any property, helper or SetValue call runs.
    ''' </summary>
    Private Sub InitializeCounters(ByRef sender As String)
        _stat01 = New BoundedCounter(sender, 0, "")
        _stat02 = New BoundedCounter(sender, 0, "")
        _stat03 = New BoundedCounter(sender, 0, "")
        _stat04 = New BoundedCounter(sender, 0, "")
        _stat05 = New BoundedCounter(sender, 0, "")
        _flag06 = New BoundedCounter(sender, 0, "")
        _stat07 = New BoundedCounter(sender, 0, "")
        _stat08 = New BoundedCounter(sender, 0, "")
        _stat09 = New BoundedCounter(sender, 0, "")
        _stat10 = New BoundedCounter(sender, 0, "")
        _stat11 = New BoundedCounter(sender, 0, "")
        _stat12 = New BoundedCounter(sender, 0, "")
        _stat13 = New BoundedCounter(sender, 0, "")
        _flag14 = New BoundedCounter(sender, 0, "")
        _stat15 = New BoundedCounter(sender, 0, "")
        _stat16 = New BoundedCounter(sender, 0, "")
        _stat17 = New BoundedCounter(sender, 0, "")
        _stat18 = New BoundedCounter(sender, 0, "")
        _stat19 = New BoundedCounter(sender, 0, "")
        ' _stat19 is the only counter given a MaxValue, 100. It is assigned right after the
        ' counter is created, before either constructor loads anything from Source.
        _stat19.MaxValue = 100
        _stat20 = New BoundedCounter(sender, 0, "")
        _stat21 = New BoundedCounter(sender, 0, "")
        _stat22 = New BoundedCounter(sender, 0, "")
        _stat23 = New BoundedCounter(sender, 0, "")
        _stat24 = New BoundedCounter(sender, 0, "")
    End Sub

    ''' <summary>
    ''' Leaves every counter exactly as InitializeCounters created it. No value is loaded here.
    ''' </summary>
    Public Sub New(ByRef Sender As String)
        InitializeCounters(Sender)
    End Sub

    Public Function ToDelimitedString() As String
        ' Joins the 24 values in field order with ";", and implicit conversion turns each Integer
        ' from GetValue into its decimal text. No part is quoted because every part is a number.
        ' Example: Stat01=5, Flag06=True and all others 0 give "5;0;0;0;0;1;0;...;0", with 24
        ' parts.
        ToDelimitedString = Join(New String() {_stat01.GetValue, _stat02.GetValue, _stat03.GetValue, _stat04.GetValue,
        _stat05.GetValue, _flag06.GetValue, _stat07.GetValue, _stat08.GetValue,
        _stat09.GetValue, _stat10.GetValue, _stat11.GetValue, _stat12.GetValue,
        _stat13.GetValue, _flag14.GetValue, _stat15.GetValue, _stat16.GetValue,
        _stat17.GetValue, _stat18.GetValue, _stat19.GetValue, _stat20.GetValue,
        _stat21.GetValue, _stat22.GetValue, _stat23.GetValue, _stat24.GetValue}, ";")
    End Function

    ''' <summary>
    ''' Rebuilds a status from ToDelimitedString output. The counters are created first, then each
    ''' position present in Source is applied through SetValue. Absent trailing positions keep their
    ''' initial state, and parts past index 23 are ignored.
    ''' </summary>
    Public Sub New(ByRef Sender As String, ByVal Source As String)
        InitializeCounters(Sender)
        Dim ary() As String
        ' Split never returns an empty array. An empty Source yields one empty part, so UBound is
        ' 0 and CInt("") on the next line throws InvalidCastException, as does any non-numeric
        ' part. Example: "7;2" gives UBound 1, so Stat01=7 and Stat02=2 are set and the rest are
        ' untouched.
        ary = Source.Split(";"c)
        If UBound(ary) >= 0 Then _stat01.SetValue(CInt(ary(0)))
        If UBound(ary) >= 1 Then _stat02.SetValue(CInt(ary(1)))
        If UBound(ary) >= 2 Then _stat03.SetValue(CInt(ary(2)))
        If UBound(ary) >= 3 Then _stat04.SetValue(CInt(ary(3)))
        If UBound(ary) >= 4 Then _stat05.SetValue(CInt(ary(4)))
        ' Flag parts are stored raw: "2" here is kept as 2, and Flag06 then reads False, while
        ' only "1" reads True.
        If UBound(ary) >= 5 Then _flag06.SetValue(CInt(ary(5)))
        If UBound(ary) >= 6 Then _stat07.SetValue(CInt(ary(6)))
        If UBound(ary) >= 7 Then _stat08.SetValue(CInt(ary(7)))
        If UBound(ary) >= 8 Then _stat09.SetValue(CInt(ary(8)))
        If UBound(ary) >= 9 Then _stat10.SetValue(CInt(ary(9)))
        If UBound(ary) >= 10 Then _stat11.SetValue(CInt(ary(10)))
        If UBound(ary) >= 11 Then _stat12.SetValue(CInt(ary(11)))
        If UBound(ary) >= 12 Then _stat13.SetValue(CInt(ary(12)))
        If UBound(ary) >= 13 Then _flag14.SetValue(CInt(ary(13)))
        If UBound(ary) >= 14 Then _stat15.SetValue(CInt(ary(14)))
        If UBound(ary) >= 15 Then _stat16.SetValue(CInt(ary(15)))
        If UBound(ary) >= 16 Then _stat17.SetValue(CInt(ary(16)))
        If UBound(ary) >= 17 Then _stat18.SetValue(CInt(ary(17)))
        If UBound(ary) >= 18 Then _stat19.SetValue(CInt(ary(18)))
        If UBound(ary) >= 19 Then _stat20.SetValue(CInt(ary(19)))
        If UBound(ary) >= 20 Then _stat21.SetValue(CInt(ary(20)))
        If UBound(ary) >= 21 Then _stat22.SetValue(CInt(ary(21)))
        If UBound(ary) >= 22 Then _stat23.SetValue(CInt(ary(22)))
        If UBound(ary) >= 23 Then _stat24.SetValue(CInt(ary(23)))

    End Sub

End Class

''' <summary>
''' Read-only set of eight integers taken from one comma-separated line. No constructor creates the
''' counters, so reading any ValueN before LoadFromCsv throws NullReferenceException.
''' </summary>
Public Class OctetRecord
    Private _value1 As BoundedCounter
    Private _value2 As BoundedCounter
    Private _value3 As BoundedCounter
    Private _value4 As BoundedCounter
    Private _value5 As BoundedCounter
    Private _value6 As BoundedCounter
    Private _value7 As BoundedCounter
    Private _value8 As BoundedCounter
    Public Sub LoadFromCsv(ByVal str As String)
        Dim strary() As String

        ' The counters are recreated on every call, so a second LoadFromCsv discards the earlier
        ' values instead of merging them. The sender here is a fixed literal, not a caller
        ' argument.
        InitializeCounters("体験版　僕は王国行政官プラス")

        ' Parsing is strictly positional. At least eight parts are needed; fewer throw
        ' IndexOutOfRangeException partway through, after the earlier counters were already set,
        ' and extra parts are ignored. Example: "10,20,30,40,50,60,70,80" gives Value1=10 through
        ' Value8=80.
        strary = str.Split(","c)

        ' CInt throws InvalidCastException on an empty or non-numeric part, and values are not
        ' trimmed by this code.
        _value1.SetValue(CInt(strary(0)))
        _value2.SetValue(CInt(strary(1)))
        _value3.SetValue(CInt(strary(2)))
        _value4.SetValue(CInt(strary(3)))
        _value5.SetValue(CInt(strary(4)))
        _value6.SetValue(CInt(strary(5)))
        _value7.SetValue(CInt(strary(6)))
        _value8.SetValue(CInt(strary(7)))


    End Sub

    '人口繁栄度
    Public ReadOnly Property Value1() As Integer
        Get
            Value1 = _value1.GetValue
        End Get
    End Property

    '兵力繁栄度
    Public ReadOnly Property Value2() As Integer
        Get
            Value2 = _value2.GetValue
        End Get
    End Property

    '国力
    Public ReadOnly Property Value3() As Integer
        Get
            Value3 = _value3.GetValue
        End Get
    End Property

    '小麦繁栄度
    Public ReadOnly Property Value4() As Integer
        Get
            Value4 = _value4.GetValue
        End Get
    End Property

    '米繁栄度
    Public ReadOnly Property Value5() As Integer
        Get
            Value5 = _value5.GetValue
        End Get
    End Property

    '食料繁栄度
    Public ReadOnly Property Value6() As Integer
        Get
            Value6 = _value6.GetValue
        End Get
    End Property

    '満足度
    Public ReadOnly Property Value7() As Integer
        Get
            Value7 = _value7.GetValue
        End Get
    End Property

    '国民幸福度
    Public ReadOnly Property Value8() As Integer
        Get
            Value8 = _value8.GetValue
        End Get
    End Property

    Private Sub InitializeCounters(ByRef sender As String)
        _value1 = New BoundedCounter(sender, 0, "")
        _value2 = New BoundedCounter(sender, 0, "")
        _value3 = New BoundedCounter(sender, 0, "")
        _value4 = New BoundedCounter(sender, 0, "")
        _value5 = New BoundedCounter(sender, 0, "")
        _value6 = New BoundedCounter(sender, 0, "")
        _value7 = New BoundedCounter(sender, 0, "")
        _value8 = New BoundedCounter(sender, 0, "")
    End Sub



End Class

''' <summary>
''' Same load pattern as OctetRecord, with four integers at positions 0 to 3. Properties throw
''' NullReferenceException until LoadFromCsv has run.
''' </summary>
Public Class QuadRecord
    Private _value1 As BoundedCounter
    Private _value2 As BoundedCounter
    Private _value3 As BoundedCounter
    Private _value4 As BoundedCounter

    Public Sub LoadFromCsv(ByVal str As String)
        Dim strary() As String

        ' Rebuilding here discards any values from a previous load.
        InitializeCounters("体験版　僕は王国行政官プラス")

        ' At least four parts are needed, or indexing throws after the earlier fields are set.
        ' Example: "70,60,50,90" gives Value1=70, Value2=60, Value3=50 and Value4=90.
        strary = str.Split(","c)

        _value1.SetValue(CInt(strary(0)))
        _value2.SetValue(CInt(strary(1)))
        _value3.SetValue(CInt(strary(2)))
        _value4.SetValue(CInt(strary(3)))

    End Sub

    '武力指揮力
    Public ReadOnly Property Value1() As Integer
        Get
            Value1 = _value1.GetValue
        End Get
    End Property

    '知力指揮力
    Public ReadOnly Property Value2() As Integer
        Get
            Value2 = _value2.GetValue
        End Get
    End Property

    '政治指揮力
    Public ReadOnly Property Value3() As Integer
        Get
            Value3 = _value3.GetValue
        End Get
    End Property

    '忠誠度
    Public ReadOnly Property Value4() As Integer
        Get
            Value4 = _value4.GetValue
        End Get
    End Property

    Private Sub InitializeCounters(ByRef sender As String)
        _value1 = New BoundedCounter(sender, 0, "")
        _value2 = New BoundedCounter(sender, 0, "")
        _value3 = New BoundedCounter(sender, 0, "")
        _value4 = New BoundedCounter(sender, 0, "")
    End Sub

End Class


''' <summary>
''' Five counters plus a text label. Position 1 of the line is the label, so from Value2 onward
''' ValueN comes from position N rather than N-1.
''' </summary>
Public Class SextetRecord
    Private _value1 As BoundedCounter
    Private _label As String
    Private _value2 As BoundedCounter
    Private _value3 As BoundedCounter
    Private _value4 As BoundedCounter
    Private _value5 As BoundedCounter
    Public Sub LoadFromCsv(ByVal str As String)
        Dim strary() As String

        ' Counters are rebuilt on each call. _label is simply overwritten by the load, so until
        ' the first load Label returns Nothing rather than throwing.
        InitializeCounters("体験版　僕は王国行政官プラス")

        ' Example: "3,Name,120,80,4,5" gives Value1=3, Label="Name", Value2=120, Value3=80,
        ' Value4=4 and Value5=5. A label that contains a comma splits into two parts and shifts
        ' every later field, usually making CInt fail.
        strary = str.Split(","c)


        _value1.SetValue(CInt(strary(0)))
        ' The label is kept as raw text, with no conversion or trimming, and it may be empty.
        _label = strary(1)
        _value2.SetValue(CInt(strary(2)))
        _value3.SetValue(CInt(strary(3)))
        _value4.SetValue(CInt(strary(4)))
        _value5.SetValue(CInt(strary(5)))

    End Sub

    '所属地域
    Public ReadOnly Property Value1() As Integer
        Get
            Value1 = _value1.GetValue
        End Get
    End Property

    '部隊名
    Public ReadOnly Property Label() As String
        Get
            Label = _label
        End Get
    End Property

    '軍事力
    Public ReadOnly Property Value2() As Integer
        Get
            Value2 = _value2.GetValue
        End Get
    End Property

    '忠誠
    Public ReadOnly Property Value3() As Integer
        Get
            Value3 = _value3.GetValue
        End Get
    End Property

    '武コマンド
    Public ReadOnly Property Value4() As Integer
        Get
            Value4 = _value4.GetValue
        End Get
    End Property

    '知コマンド
    Public ReadOnly Property Value5() As Integer
        Get
            Value5 = _value5.GetValue
        End Get
    End Property

    Private Sub InitializeCounters(ByRef sender As String)
        _value1 = New BoundedCounter(sender, 0, "")
        _value2 = New BoundedCounter(sender, 0, "")
        _value3 = New BoundedCounter(sender, 0, "")
        _value4 = New BoundedCounter(sender, 0, "")
        _value5 = New BoundedCounter(sender, 0, "")
    End Sub

End Class
''' <summary>
''' Same four-integer, comma-positional layout and load-before-read rule as QuadRecord.
''' </summary>
Public Class QuadTally
    Private _value1 As BoundedCounter
    Private _value2 As BoundedCounter
    Private _value3 As BoundedCounter
    Private _value4 As BoundedCounter
    Public Sub LoadFromCsv(ByVal str As String)
        Dim strary() As String

        InitializeCounters("体験版　僕は王国行政官プラス")

        ' Needs at least four parts. Example: "12,7,0,3" gives Value1=12, Value2=7, Value3=0 and
        ' Value4=3.
        strary = str.Split(","c)


        _value1.SetValue(CInt(strary(0)))
        _value2.SetValue(CInt(strary(1)))
        _value3.SetValue(CInt(strary(2)))
        _value4.SetValue(CInt(strary(3)))

    End Sub

    '隊長ＩＤ
    Public ReadOnly Property Value1() As Integer
        Get
            Value1 = _value1.GetValue
        End Get
    End Property

    '副隊長ＩＤ
    Public ReadOnly Property Value2() As Integer
        Get
            Value2 = _value2.GetValue
        End Get
    End Property

    '軍師ＩＤ
    Public ReadOnly Property Value3() As Integer
        Get
            Value3 = _value3.GetValue
        End Get
    End Property

    '捕虜ＩＤ
    Public ReadOnly Property Value4() As Integer
        Get
            Value4 = _value4.GetValue
        End Get
    End Property

    Private Sub InitializeCounters(ByRef sender As String)
        _value1 = New BoundedCounter(sender, 0, "")
        _value2 = New BoundedCounter(sender, 0, "")
        _value3 = New BoundedCounter(sender, 0, "")
        _value4 = New BoundedCounter(sender, 0, "")
    End Sub

End Class
''' <summary>
''' Two integers from positions 0 and 1. Reading before LoadFromCsv throws NullReferenceException.
''' </summary>
Public Class PairRecord
    Private _value1 As BoundedCounter
    Private _value2 As BoundedCounter

    Public Sub LoadFromCsv(ByVal str As String)
        Dim strary() As String

        InitializeCounters("体験版　僕は王国行政官プラス")

        ' A line with a single part sets Value1 and then throws IndexOutOfRangeException on
        ' position 1. Example: "5,2" gives Value1=5 and Value2=2.
        strary = str.Split(","c)

        _value1.SetValue(CInt(strary(0)))

        _value2.SetValue(CInt(strary(1)))

    End Sub

    '行動力
    Public ReadOnly Property Value1() As Integer
        Get
            Value1 = _value1.GetValue
        End Get
    End Property

    '残り行動力
    Public ReadOnly Property Value2() As Integer
        Get
            Value2 = _value2.GetValue
        End Get
    End Property

    Private Sub InitializeCounters(ByRef sender As String)
        _value1 = New BoundedCounter(sender, 0, "")
        _value2 = New BoundedCounter(sender, 0, "")
    End Sub

End Class
''' <summary>
''' Same layout as SextetRecord: an integer, a raw text label at position 1, then four integers at
''' positions 2 to 5.
''' </summary>
Public Class SextetNamedRecord
    Private _value1 As BoundedCounter
    Private _label As String
    Private _value2 As BoundedCounter
    Private _value3 As BoundedCounter
    Private _value4 As BoundedCounter
    Private _value5 As BoundedCounter
    Public Sub LoadFromCsv(ByVal str As String)
        Dim strary() As String

        InitializeCounters("体験版　僕は王国行政官プラス")

        ' Example: "4,Label,300,10,25,50" gives Value1=4, Label="Label", Value2=300 and so on. A
        ' comma inside the label shifts every later field.
        strary = str.Split(","c)

        _value1.SetValue(CInt(strary(0)))
        _label = strary(1)
        _value2.SetValue(CInt(strary(2)))
        _value3.SetValue(CInt(strary(3)))
        _value4.SetValue(CInt(strary(4)))
        _value5.SetValue(CInt(strary(5)))

    End Sub

    '出撃隊地域
    Public ReadOnly Property Value1() As Integer
        Get
            Value1 = _value1.GetValue
        End Get
    End Property

    '名称
    Public ReadOnly Property Label() As String
        Get
            Label = _label
        End Get
    End Property

    '兵力
    Public ReadOnly Property Value2() As Integer
        Get
            Value2 = _value2.GetValue
        End Get
    End Property

    '滞在期間
    Public ReadOnly Property Value3() As Integer
        Get
            Value3 = _value3.GetValue
        End Get
    End Property

    '登用率
    Public ReadOnly Property Value4() As Integer
        Get
            Value4 = _value4.GetValue
        End Get
    End Property

    '吸収率
    Public ReadOnly Property Value5() As Integer
        Get
            Value5 = _value5.GetValue
        End Get
    End Property

    Private Sub InitializeCounters(ByRef sender As String)
        _value1 = New BoundedCounter(sender, 0, "")
        _value2 = New BoundedCounter(sender, 0, "")
        _value3 = New BoundedCounter(sender, 0, "")
        _value4 = New BoundedCounter(sender, 0, "")
        _value5 = New BoundedCounter(sender, 0, "")
    End Sub

End Class
''' <summary>
''' Four integers at positions 0 to 3, loaded the same way as QuadRecord, with counters rebuilt on
''' each load.
''' </summary>
Public Class QuadStatRecord
    Private _value1 As BoundedCounter
    Private _value2 As BoundedCounter
    Private _value3 As BoundedCounter
    Private _value4 As BoundedCounter

    Public Sub LoadFromCsv(ByVal str As String)
        Dim strary() As String

        InitializeCounters("体験版　僕は王国行政官プラス")

        ' Needs at least four parts. Extra parts are ignored, and a non-numeric part throws
        ' InvalidCastException.
        strary = str.Split(","c)

        _value1.SetValue(CInt(strary(0)))

        _value2.SetValue(CInt(strary(1)))

        _value3.SetValue(CInt(strary(2)))

        _value4.SetValue(CInt(strary(3)))

    End Sub

    '行軍スピード
    Public ReadOnly Property Value1() As Integer
        Get
            Value1 = _value1.GetValue
        End Get
    End Property
    '残り移動日
    Public ReadOnly Property Value2() As Integer
        Get
            Value2 = _value2.GetValue
        End Get
    End Property

    '移動予定地域
    Public ReadOnly Property Value3() As Integer
        Get
            Value3 = _value3.GetValue
        End Get
    End Property

    '横断中地域
    Public ReadOnly Property Value4() As Integer
        Get
            Value4 = _value4.GetValue
        End Get
    End Property

    Private Sub InitializeCounters(ByRef sender As String)
        _value1 = New BoundedCounter(sender, 0, "")
        _value2 = New BoundedCounter(sender, 0, "")
        _value3 = New BoundedCounter(sender, 0, "")
        _value4 = New BoundedCounter(sender, 0, "")

    End Sub

End Class
''' <summary>
''' Two-field counterpart of PlayerStatus: a read-write integer and a flag stored as 1 or 0, with
''' the same semicolon round trip between ToDelimitedString and the Source constructor.
''' </summary>
Public Class PairStatus
    Private _value1 As BoundedCounter
    Private _flag2 As BoundedCounter

    Public Property Value1() As Integer
        Get
            Value1 = _value1.GetValue
        End Get
        Set(ByVal value As Integer)
            _value1.SetValue(value)
        End Set
    End Property

    Public Property Flag2() As Boolean
        Get
            ' Only exactly 1 reads as True, so a raw value such as 2 loaded from Source reads
            ' False.
            If _flag2.GetValue() = 1 Then
                Flag2 = True
            Else
                Flag2 = False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _flag2.SetValue(1)
            Else
                _flag2.SetValue(0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both constructors call this before touching the fields, so neither property meets a Nothing
    ''' counter.
    ''' </summary>
    Private Sub InitializeCounters(ByRef sender As String)
        _value1 = New BoundedCounter(sender, 0, "")
        _flag2 = New BoundedCounter(sender, 0, "")

    End Sub
    Public Sub New(ByRef Sender As String)
        InitializeCounters(Sender)
    End Sub

    Public Function ToDelimitedString() As String
        ' Position 0 is Value1 and position 1 is the flag. Example: Value1=12 and Flag2=True give
        ' "12;1".
        ToDelimitedString = Join(New String() {_value1.GetValue, _flag2.GetValue}, ";")
    End Function
    Public Sub New(ByRef Sender As String, ByVal Source As String)
        InitializeCounters(Sender)
        Dim ary() As String
        ' An empty Source gives one empty part, and CInt("") throws InvalidCastException. "12"
        ' alone sets only Value1 and leaves the flag as initialized. The flag part is stored raw,
        ' without normalizing to 0 or 1.
        ary = Source.Split(";"c)
        If UBound(ary) >= 0 Then _value1.SetValue(CInt(ary(0)))
        If UBound(ary) >= 1 Then _flag2.SetValue(CInt(ary(1)))
    End Sub

End Class

''' <summary>
''' Plain value holder with no counters and no serialization. Fields start at 0 and False from the
''' language defaults, and nothing here limits their range.
''' </summary>
Public Class Counters

    Private _first As Integer
    Private _second As Integer
    Private _third As Integer
    Private _fourth As Integer
    Private _fifth As Integer
    Private _flagOne As Boolean      '同盟許可状態（合議制のみ）
    Private _flagTwo As Boolean      '同盟承諾状態（合議制のみ）

    Public Property First() As Integer
        Get
            First = _first
        End Get
        Set(value As Integer)
            _first = value
        End Set
    End Property


    Public Property Second() As Integer
        Get
            Second = _second
        End Get
        Set(value As Integer)
            _second = value
        End Set
    End Property


    Public Property Third() As Integer
        Get
            Third = _third
        End Get
        Set(value As Integer)
            _third = value
        End Set
    End Property

    Public Property Fourth() As Integer
        Get
            Fourth = _fourth
        End Get
        Set(value As Integer)
            _fourth = value
        End Set
    End Property
    ''' <summary>
    ''' Plain Integer arithmetic. Under VB's default overflow checking, passing Integer.MaxValue or
    ''' MinValue throws OverflowException, and a negative v moves the value the other way. Example:
    ''' Fourth=10, IncreaseFourth(-3) gives 7.
    ''' </summary>
    Public Sub IncreaseFourth(ByVal v As Integer)
        _fourth = _fourth + v
    End Sub
    Public Sub DecreaseFourth(ByVal v As Integer)
        _fourth = _fourth - v
    End Sub

    Public Property Fifth() As Integer
        Get
            Fifth = _fifth
        End Get
        Set(value As Integer)
            _fifth = value
        End Set
    End Property
    ''' <summary>
    ''' Same unbounded arithmetic as IncreaseFourth/DecreaseFourth, applied to _fifth.
    ''' </summary>
    Public Sub IncreaseFifth(ByVal v As Integer)
        _fifth = _fifth + v
    End Sub
    Public Sub DecreaseFifth(ByVal v As Integer)
        _fifth = _fifth - v
    End Sub

    Public Property FlagOne() As Boolean
        Get
            FlagOne = _flagOne
        End Get
        Set(value As Boolean)
            _flagOne = value
        End Set
    End Property

    Public Property FlagTwo() As Boolean
        Get
            FlagTwo = _flagTwo
        End Get
        Set(value As Boolean)
            _flagTwo = value
        End Set
    End Property
End Class

''' <summary>
''' Text label at position 1 and ten integers at positions 0 and 2 to 10. It needs at least eleven
''' parts and must be loaded before any property is read.
''' </summary>
Public Class ElevenPartRecord
    Private _value1 As BoundedCounter
    Private _label As String
    Private _value2 As BoundedCounter
    Private _value3 As BoundedCounter
    Private _value4 As BoundedCounter
    Private _value5 As BoundedCounter
    Private _value6 As BoundedCounter
    Private _value7 As BoundedCounter
    Private _value8 As BoundedCounter
    Private _value9 As BoundedCounter
    Private _value10 As BoundedCounter

    Public Sub LoadFromCsv(ByVal str As String)
        Dim strary() As String

        ' Rebuilding the counters means each load replaces every field, and the label is
        ' overwritten too.
        InitializeCounters("体験版　僕は王国行政官プラス")

        ' Example: "2,Name,500,90,70,60,50,40,30,20,10" gives Value1=2, Label="Name", Value2=500
        ' and so on up to Value10=10. With ten or fewer parts, indexing throws after the earlier
        ' fields were set.
        strary = str.Split(","c)

        _value1.SetValue(CInt(strary(0)))
        _label = strary(1)
        _value2.SetValue(CInt(strary(2)))
        _value3.SetValue(CInt(strary(3)))
        _value4.SetValue(CInt(strary(4)))
        _value5.SetValue(CInt(strary(5)))
        _value6.SetValue(CInt(strary(6)))
        _value7.SetValue(CInt(strary(7)))
        _value8.SetValue(CInt(strary(8)))
        _value9.SetValue(CInt(strary(9)))
        _value10.SetValue(CInt(strary(10)))

    End Sub

    '武将所属
    Public ReadOnly Property Value1() As Integer
        Get
            Value1 = _value1.GetValue
        End Get
    End Property

    '武将名
    Public ReadOnly Property Label() As String
        Get
            Label = _label
        End Get
    End Property

    '金石
    Public ReadOnly Property Value2() As Integer
        Get
            Value2 = _value2.GetValue
        End Get
    End Property

    '忠誠
    Public ReadOnly Property Value3() As Integer
        Get
            Value3 = _value3.GetValue
        End Get
    End Property

    '武力
    Public ReadOnly Property Value4() As Integer
        Get
            Value4 = _value4.GetValue
        End Get
    End Property

    '知力
    Public ReadOnly Property Value5() As Integer
        Get
            Value5 = _value5.GetValue
        End Get
    End Property

    '政治
    Public ReadOnly Property Value6() As Integer
        Get
            Value6 = _value6.GetValue
        End Get
    End Property

    '名声
    Public ReadOnly Property Value7() As Integer
        Get
            Value7 = _value7.GetValue
        End Get
    End Property

    '経験値
    Public ReadOnly Property Value8() As Integer
        Get
            Value8 = _value8.GetValue
        End Get
    End Property

    '能力値
    Public ReadOnly Property Value9() As Integer
        Get
            Value9 = _value9.GetValue
        End Get
    End Property

    '戦功
    Public ReadOnly Property Value10() As Integer
        Get
            Value10 = _value10.GetValue
        End Get
    End Property

    Private Sub InitializeCounters(ByRef sender As String)
        _value1 = New BoundedCounter(sender, 0, "")
        _value2 = New BoundedCounter(sender, 0, "")
        _value3 = New BoundedCounter(sender, 0, "")
        _value4 = New BoundedCounter(sender, 0, "")
        _value5 = New BoundedCounter(sender, 0, "")
        _value6 = New BoundedCounter(sender, 0, "")
        _value7 = New BoundedCounter(sender, 0, "")
        _value8 = New BoundedCounter(sender, 0, "")
        _value9 = New BoundedCounter(sender, 0, "")
        _value10 = New BoundedCounter(sender, 0, "")
    End Sub

End Class
''' <summary>
''' Three integers at positions 0 to 2, loaded positionally by LoadFromCsv with the same
''' load-before-read rule as the other records.
''' </summary>
Public Class TripleRecord
    Private _value1 As BoundedCounter
    Private _value2 As BoundedCounter
    Private _value3 As BoundedCounter

    Public Sub LoadFromCsv(ByVal str As String)
        Dim strary() As String

        InitializeCounters("体験版　僕は王国行政官プラス")

        ' Needs at least three parts. Example: "40,65,80" gives Value1=40, Value2=65 and
        ' Value3=80, and any extra parts are ignored.
        strary = str.Split(","c)

        _value1.SetValue(CInt(strary(0)))

        _value2.SetValue(CInt(strary(1)))

        _value3.SetValue(CInt(strary(2)))

    End Sub

    '外交力
    Public ReadOnly Property Value1() As Integer
        Get
            Value1 = _value1.GetValue
        End Get
    End Property

    '支持率
    Public ReadOnly Property Value2() As Integer
        Get
            Value2 = _value2.GetValue
        End Get
    End Property

    '忠誠度
    Public ReadOnly Property Value3() As Integer
        Get
            Value3 = _value3.GetValue
        End Get
    End Property

    Private Sub InitializeCounters(ByRef sender As String)
        _value1 = New BoundedCounter(sender, 0, "")
        _value2 = New BoundedCounter(sender, 0, "")
        _value3 = New BoundedCounter(sender, 0, "")
    End Sub

End Class
