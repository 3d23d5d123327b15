''' <summary>
''' Holds a flat record of nineteen numbered channel values and six indexed channel slots, each kept
''' in its own BoundedCounter and exposed as an Integer property, with channel 10 presented as a
''' Boolean. Both constructors size the slot array, then call 初期設定 to create every counter from the
''' shared 参照文字列. The second constructor then loads values from a semicolon-separated string.
''' ToDelimitedString and that constructor share one 25-position layout with the slots placed
''' between channel 17 and channel 18. Some channels also expose Increment and Decrement methods
''' that defer to the counter.
''' </summary>
Public Class SettingsRecord
    Private _channel0 As BoundedCounter
    Private _channel1 As BoundedCounter
    Private _channel2 As BoundedCounter
    Private _channel3 As BoundedCounter
    Private _channel4 As BoundedCounter
    Private _channel5 As BoundedCounter
    Private _channel6 As BoundedCounter
    Private _channel7 As BoundedCounter
    Private _channel8 As BoundedCounter
    Private _channel9 As BoundedCounter
    Private _channel10 As BoundedCounter
    Private _channel11 As BoundedCounter
    Private _channel12 As BoundedCounter
    Private _channel13 As BoundedCounter
    Private _channel14 As BoundedCounter
    Private _channel15 As BoundedCounter
    Private _channel16 As BoundedCounter
    Private _channel17 As BoundedCounter
    ''' <summary>
    ''' Six counters at indexes 0 to 5, declared between _channel17 and _channel18 and serialized in
    ''' that same place, so Channel18 comes last in the delimited string.
    ''' </summary>
    Private _channelSlots() As BoundedCounter
    Private _channel18 As BoundedCounter

    Public Property Channel0() As Integer
        Get
            ' Getters convert the counter value with CInt, and setters hand the Integer straight
            ' to SetValue, so any range rule lives in BoundedCounter, not here.
            Channel0 = CInt(_channel0.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel0.SetValue(Value)
        End Set
    End Property
    Public Property Channel1() As Integer
        Get
            Channel1 = CInt(_channel1.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel1.SetValue(Value)
        End Set
    End Property
    Public Property Channel2() As Integer
        Get
            Channel2 = CInt(_channel2.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel2.SetValue(Value)
        End Set
    End Property
    ''' <summary>
    ''' Steps the counter by 目盛り through its own Increment; channels 2, 3, 4, 5, 12 and 16 are the
    ''' only ones with this pair, and the others change only by assignment.
    ''' </summary>
    Public Sub IncrementChannel2(ByVal 目盛り As Integer)
        _channel2.Increment(目盛り)
    End Sub
    ''' <summary>
    ''' Decrement counterpart; any floor is whatever BoundedCounter.Decrement enforces, since none
    ''' is applied here.
    ''' </summary>
    Public Sub DecrementChannel2(ByVal 目盛り As Integer)
        _channel2.Decrement(目盛り)
    End Sub
    Public Property Channel3() As Integer
        Get
            Channel3 = CInt(_channel3.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel3.SetValue(Value)
        End Set
    End Property
    Public Sub IncrementChannel3(ByVal 目盛り As Integer)
        _channel3.Increment(目盛り)
    End Sub
    Public Sub DecrementChannel3(ByVal 目盛り As Integer)
        _channel3.Decrement(目盛り)
    End Sub
    Public Property Channel4() As Integer
        Get
            Channel4 = CInt(_channel4.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel4.SetValue(Value)
        End Set
    End Property
    Public Sub IncrementChannel4(ByVal 目盛り As Integer)
        _channel4.Increment(目盛り)
    End Sub
    Public Sub DecrementChannel4(ByVal 目盛り As Integer)
        _channel4.Decrement(目盛り)
    End Sub
    Public Property Channel5() As Integer
        Get
            Channel5 = CInt(_channel5.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel5.SetValue(Value)
        End Set
    End Property
    Public Sub IncrementChannel5(ByVal 目盛り As Integer)
        _channel5.Increment(目盛り)
    End Sub
    Public Sub DecrementChannel5(ByVal 目盛り As Integer)
        _channel5.Decrement(目盛り)
    End Sub
    Public Property Channel6() As Integer
        Get
            Channel6 = CInt(_channel6.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel6.SetValue(Value)
        End Set
    End Property
    Public Property Channel7() As Integer
        Get
            Channel7 = CInt(_channel7.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel7.SetValue(Value)
        End Set
    End Property
    Public Property Channel8() As Integer
        Get
            Channel8 = CInt(_channel8.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel8.SetValue(Value)
        End Set
    End Property
    Public Property Channel9() As Integer
        Get
            Channel9 = CInt(_channel9.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel9.SetValue(Value)
        End Set
    End Property
    Public Property Channel10Enabled() As Boolean
        Get
            ' Only a stored 1 reads as True, so a value of 5 loaded from position 10 of a
            ' delimited string reads as False while ToDelimitedString still writes 5.
            If _channel10.GetValue() = 1 Then
                Channel10Enabled = True
            Else
                Channel10Enabled = False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Stores exactly 1 or 0, so a Boolean written here reads back unchanged.
            If Value Then
                _channel10.SetValue(1)
            Else
                _channel10.SetValue(0)
            End If
        End Set
    End Property
    Public Property Channel11() As Integer
        Get
            Channel11 = CInt(_channel11.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel11.SetValue(Value)
        End Set
    End Property
    Public Property Channel12() As Integer
        Get
            Channel12 = CInt(_channel12.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel12.SetValue(Value)
        End Set
    End Property
    Public Sub IncrementChannel12(ByVal 目盛り As Integer)
        _channel12.Increment(目盛り)
    End Sub
    Public Sub DecrementChannel12(ByVal 目盛り As Integer)
        _channel12.Decrement(目盛り)
    End Sub
    Public Property Channel13() As Integer
        Get
            Channel13 = CInt(_channel13.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel13.SetValue(Value)
        End Set
    End Property
    Public Property Channel14() As Integer
        Get
            Channel14 = CInt(_channel14.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel14.SetValue(Value)
        End Set
    End Property
    Public Property Channel15() As Integer
        Get
            Channel15 = CInt(_channel15.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel15.SetValue(Value)
        End Set
    End Property
    Public Property Channel16() As Integer
        Get
            Channel16 = CInt(_channel16.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel16.SetValue(Value)
        End Set
    End Property
    Public Sub IncrementChannel16(ByVal 目盛り As Integer)
        _channel16.Increment(目盛り)
    End Sub
    Public Sub DecrementChannel16(ByVal 目盛り As Integer)
        _channel16.Decrement(目盛り)
    End Sub
    Public Property Channel17() As Integer
        Get
            Channel17 = CInt(_channel17.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel17.SetValue(Value)
        End Set
    End Property
    Default Public Property ChannelSlot(ByVal index As Integer) As Integer
        Get
            Dim 値 As Integer = 0
            ' Only the upper bound is checked: index 6 or more reads 0 and drops writes, so
            ' ChannelSlot(6) = 9 has no effect.
            If index < 6 Then
                値 = CInt(_channelSlots(index).GetValue())
            End If
            ChannelSlot = 値
        End Get
        Set(ByVal Value As Integer)
            If index < 6 Then
                _channelSlots(index).SetValue(Value)
            End If
        End Set
    End Property
    Public Function GetChannelValues() As Integer()
        ' Sizes the result from the slot count, giving indexes 0 to 5 for six slots; the array is
        ' freshly built, so edits to it do not reach the counters.
        Dim 吐き出す値群((_channelSlots.Count() - 1)) As Integer
        For 徒 As Integer = 0 To _channelSlots.Count() - 1 Step 1
            吐き出す値群(徒) = CInt(_channelSlots(徒).GetValue())
        Next 徒
        GetChannelValues = 吐き出す値群
    End Function
    Public Property Channel18() As Integer
        Get
            Channel18 = CInt(_channel18.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _channel18.SetValue(Value)
        End Set
    End Property
    ''' <summary>
    ''' Creates every counter with the same 参照文字列 passed by reference, plus 0 and an empty string;
    ''' it fills _channelSlots by index, so the array must already be allocated.
    ''' </summary>
    Private Sub 初期設定(ByRef 参照文字列 As String)
        _channel0 = New BoundedCounter(参照文字列, 0, "")
        _channel1 = New BoundedCounter(参照文字列, 0, "")
        _channel2 = New BoundedCounter(参照文字列, 0, "")
        _channel3 = New BoundedCounter(参照文字列, 0, "")
        _channel4 = New BoundedCounter(参照文字列, 0, "")
        _channel5 = New BoundedCounter(参照文字列, 0, "")
        _channel6 = New BoundedCounter(参照文字列, 0, "")
        _channel7 = New BoundedCounter(参照文字列, 0, "")
        _channel8 = New BoundedCounter(参照文字列, 0, "")
        _channel9 = New BoundedCounter(参照文字列, 0, "")
        _channel10 = New BoundedCounter(参照文字列, 0, "")
        _channel11 = New BoundedCounter(参照文字列, 0, "")
        _channel12 = New BoundedCounter(参照文字列, 0, "")
        _channel13 = New BoundedCounter(参照文字列, 0, "")
        _channel14 = New BoundedCounter(参照文字列, 0, "")
        _channel15 = New BoundedCounter(参照文字列, 0, "")
        _channel16 = New BoundedCounter(参照文字列, 0, "")
        _channel17 = New BoundedCounter(参照文字列, 0, "")
        _channelSlots(0) = New BoundedCounter(参照文字列, 0, "")
        _channelSlots(1) = New BoundedCounter(参照文字列, 0, "")
        _channelSlots(2) = New BoundedCounter(参照文字列, 0, "")
        _channelSlots(3) = New BoundedCounter(参照文字列, 0, "")
        _channelSlots(4) = New BoundedCounter(参照文字列, 0, "")
        _channelSlots(5) = New BoundedCounter(参照文字列, 0, "")
        _channel18 = New BoundedCounter(参照文字列, 0, "")
    End Sub
    Public Sub New(ByRef 参照文字列 As String)
        ' Allocates six slots before 初期設定 runs; without it _channelSlots is Nothing and the first
        ' slot assignment throws NullReferenceException.
        ReDim _channelSlots(5)
        初期設定(参照文字列)
    End Sub

    Public Function ToDelimitedString() As String
        ' Writes 25 fields: channels 0 to 17 at positions 0 to 17, slot i at position 18 + i (slot
        ' 3 at 21) and channel 18 at 24. Channel 10 goes out as its raw counter value rather than
        ' True or False.
        Return Join({CStr(_channel0.GetValue()), CStr(_channel1.GetValue()), CStr(_channel2.GetValue()), CStr(_channel3.GetValue()), _
                      CStr(_channel4.GetValue()), CStr(_channel5.GetValue()), CStr(_channel6.GetValue()), CStr(_channel7.GetValue()), _
                      CStr(_channel8.GetValue()), CStr(_channel9.GetValue()), CStr(_channel10.GetValue()), CStr(_channel11.GetValue()), _
                      CStr(_channel12.GetValue()), CStr(_channel13.GetValue()), CStr(_channel14.GetValue()), CStr(_channel15.GetValue()), _
                      CStr(_channel16.GetValue()), CStr(_channel17.GetValue()), CStr(_channelSlots(0).GetValue()), _
                      CStr(_channelSlots(1).GetValue()), CStr(_channelSlots(2).GetValue()), CStr(_channelSlots(3).GetValue()), _
                      CStr(_channelSlots(4).GetValue()), CStr(_channelSlots(5).GetValue()), CStr(_channel18.GetValue())}, _
                      ";")
    End Function
    Public Sub New(ByRef 参照文字列 As String, ByVal 代入文字列 As String)
        ReDim _channelSlots(5)
        初期設定(参照文字列)
        ' Split never returns an empty array, so UBound is at least 0 and position 0 is always
        ' read; an empty 代入文字列 yields one empty field and CInt on it throws InvalidCastException.
        Dim 文字列配列 As String() = 代入文字列.Split(";"c)
        ' Each position is applied only when present: with 20 fields UBound is 19, so channels 0
        ' to 17 and slots 0 and 1 load while slots 2 to 5 and channel 18 keep their 初期設定 values;
        ' positions past 24 are ignored.
        If UBound(文字列配列) >= 0 Then
            ' CInt accepts numeric text and rounds fractions to the nearest even integer, so 4.5
            ' becomes 4, while non-numeric text throws and stops construction part-way.
            _channel0.SetValue(CInt(文字列配列(0)))
        End If
        If UBound(文字列配列) >= 1 Then
            _channel1.SetValue(CInt(文字列配列(1)))
        End If
        If UBound(文字列配列) >= 2 Then
            _channel2.SetValue(CInt(文字列配列(2)))
        End If
        If UBound(文字列配列) >= 3 Then
            _channel3.SetValue(CInt(文字列配列(3)))
        End If
        If UBound(文字列配列) >= 4 Then
            _channel4.SetValue(CInt(文字列配列(4)))
        End If
        If UBound(文字列配列) >= 5 Then
            _channel5.SetValue(CInt(文字列配列(5)))
        End If
        If UBound(文字列配列) >= 6 Then
            _channel6.SetValue(CInt(文字列配列(6)))
        End If
        If UBound(文字列配列) >= 7 Then
            _channel7.SetValue(CInt(文字列配列(7)))
        End If
        If UBound(文字列配列) >= 8 Then
            _channel8.SetValue(CInt(文字列配列(8)))
        End If
        If UBound(文字列配列) >= 9 Then
            _channel9.SetValue(CInt(文字列配列(9)))
        End If
        If UBound(文字列配列) >= 10 Then
            ' Position 10 is stored as a raw number, not narrowed to 0 or 1, so Channel10Enabled
            ' is True only if this field is exactly 1.
            _channel10.SetValue(CInt(文字列配列(10)))
        End If
        If UBound(文字列配列) >= 11 Then
            _channel11.SetValue(CInt(文字列配列(11)))
        End If
        If UBound(文字列配列) >= 12 Then
            _channel12.SetValue(CInt(文字列配列(12)))
        End If
        If UBound(文字列配列) >= 13 Then
            _channel13.SetValue(CInt(文字列配列(13)))
        End If
        If UBound(文字列配列) >= 14 Then
            _channel14.SetValue(CInt(文字列配列(14)))
        End If
        If UBound(文字列配列) >= 15 Then
            _channel15.SetValue(CInt(文字列配列(15)))
        End If
        If UBound(文字列配列) >= 16 Then
            _channel16.SetValue(CInt(文字列配列(16)))
        End If
        If UBound(文字列配列) >= 17 Then
            _channel17.SetValue(CInt(文字列配列(17)))
        End If
        If UBound(文字列配列) >= 18 Then
            ' Slots start at position 18 because channels 0 to 17 occupy the first eighteen
            ' positions, matching ToDelimitedString.
            _channelSlots(0).SetValue(CInt(文字列配列(18)))
        End If
        If UBound(文字列配列) >= 19 Then
            _channelSlots(1).SetValue(CInt(文字列配列(19)))
        End If
        If UBound(文字列配列) >= 20 Then
            _channelSlots(2).SetValue(CInt(文字列配列(20)))
        End If
        If UBound(文字列配列) >= 21 Then
            _channelSlots(3).SetValue(CInt(文字列配列(21)))
        End If
        If UBound(文字列配列) >= 22 Then
            _channelSlots(4).SetValue(CInt(文字列配列(22)))
        End If
        If UBound(文字列配列) >= 23 Then
            _channelSlots(5).SetValue(CInt(文字列配列(23)))
        End If
        If UBound(文字列配列) >= 24 Then
            ' Channel 18 is read from the last position, after the six slots, mirroring where
            ' ToDelimitedString writes it.
            _channel18.SetValue(CInt(文字列配列(24)))
        End If
    End Sub

End Class
