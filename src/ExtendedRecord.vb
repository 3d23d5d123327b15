''' <summary>
''' Stores a fixed record of numeric settings, a title and five indexed slots, keeping each number
''' in its own BoundedCounter and exposing it as an Integer or Boolean property. Both constructors
''' first size the slot array and then call 初期設定 to create the counters from the shared 参照文字列. The
''' second constructor then overwrites counters from a semicolon-separated string. ToDelimitedString
''' writes the same twenty fields in the same positions that constructor reads, so its output can be
''' passed back in.
''' </summary>
Public Class ExtendedRecord
    Private _gain As BoundedCounter
    Private _offset As BoundedCounter
    Private _balance As BoundedCounter
    Private _volume As BoundedCounter
    Private _pan As BoundedCounter
    Private _treble As BoundedCounter
    Private _bass As BoundedCounter
    Private _mid As BoundedCounter
    Private _depth As BoundedCounter
    Private _rate As BoundedCounter
    Private _muted As BoundedCounter
    Private _sequence As BoundedCounter
    Private _title As String
    Private _revision As BoundedCounter
    ''' <summary>
    ''' Five counters at indexes 0 to 4, allocated by ReDim in each constructor before 初期設定 fills
    ''' them; Slot and GetSlotValues both read them.
    ''' </summary>
    Private _slots() As BoundedCounter
    Private _checksum As BoundedCounter

    Public Property Gain() As Integer
        Get
            ' Each numeric getter converts the counter's value with CInt, and each setter hands
            ' the Integer straight to SetValue, so any range rule lives in BoundedCounter rather
            ' than here.
            Gain = CInt(_gain.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _gain.SetValue(Value)
        End Set
    End Property
    Public Property Offset() As Integer
        Get
            Offset = CInt(_offset.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _offset.SetValue(Value)
        End Set
    End Property
    ''' <summary>
    ''' Delegates to the counter's own Increment, so whatever limits BoundedCounter applies also
    ''' govern this step; Offset is the only field in this record with this pair.
    ''' </summary>
    Public Sub IncrementOffset(ByVal 目盛り As Integer)
        _offset.Increment(目盛り)
    End Sub
    Public Sub DecrementOffset(ByVal 目盛り As Integer)
        _offset.Decrement(目盛り)
    End Sub
    Public Property Balance() As Integer
        Get
            Balance = CInt(_balance.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _balance.SetValue(Value)
        End Set
    End Property
    Public Property Volume() As Integer
        Get
            Volume = CInt(_volume.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _volume.SetValue(Value)
        End Set
    End Property
    Public Property Pan() As Integer
        Get
            Pan = CInt(_pan.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _pan.SetValue(Value)
        End Set
    End Property
    Public Property Treble() As Integer
        Get
            Treble = CInt(_treble.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _treble.SetValue(Value)
        End Set
    End Property
    Public Property Bass() As Integer
        Get
            Bass = CInt(_bass.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _bass.SetValue(Value)
        End Set
    End Property
    Public Property Mid() As Integer
        Get
            Mid = CInt(_mid.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _mid.SetValue(Value)
        End Set
    End Property
    Public Property Depth() As Integer
        Get
            Depth = CInt(_depth.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _depth.SetValue(Value)
        End Set
    End Property
    Public Property Rate() As Integer
        Get
            Rate = CInt(_rate.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _rate.SetValue(Value)
        End Set
    End Property
    Public Property Muted() As Boolean
        Get
            ' Only a stored 1 reads as True; any other value, such as 2 parsed from position 10 of
            ' a delimited string, reads as False.
            If _muted.GetValue() = 1 Then
                Muted = True
            Else
                Muted = False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Writes exactly 1 or 0, so a value set through this property always reads back as the
            ' same Boolean.
            If Value Then
                _muted.SetValue(1)
            Else
                _muted.SetValue(0)
            End If
        End Set
    End Property
    Public Property Sequence() As Integer
        Get
            Sequence = CInt(_sequence.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _sequence.SetValue(Value)
        End Set
    End Property
    Public Property Title() As String
        Get
            Title = _title
        End Get
        Set(ByVal Value As String)
            _title = Value
        End Set
    End Property
    Public Property Revision() As Integer
        Get
            Revision = CInt(_revision.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _revision.SetValue(Value)
        End Set
    End Property
    Default Public Property Slot(ByVal index As Integer) As Integer
        Get
            Dim 値 As Integer = 0
            ' Index 5 or more reads as 0 and writes are ignored, matching the five-element array.
            If index < 5 Then
                値 = CInt(_slots(index).GetValue())
            End If
            Slot = 値
        End Get
        Set(ByVal Value As Integer)
            If index < 5 Then
                _slots(index).SetValue(Value)
            End If
        End Set
    End Property
    Public Function GetSlotValues() As Integer()
        ' Builds a new array sized by the slot count, so for five slots the upper bound is 4;
        ' changing the returned array does not touch the counters.
        Dim 吐き出す値群((_slots.Count() - 1)) As Integer
        For 徒 As Integer = 0 To _slots.Count() - 1 Step 1
            吐き出す値群(徒) = CInt(_slots(徒).GetValue())
        Next 徒
        GetSlotValues = 吐き出す値群
    End Function
    Public Property Checksum() As Integer
        Get
            Checksum = CInt(_checksum.GetValue())
        End Get
        Set(ByVal Value As Integer)
            _checksum.SetValue(Value)
        End Set
    End Property
    ''' <summary>
    ''' Each counter is created with the same 参照文字列, passed on by reference, together with 0 and an
    ''' empty string; _title is not set here and stays Nothing until assigned or parsed.
    ''' </summary>
    Private Sub 初期設定(ByRef 参照文字列 As String)
        _gain = New BoundedCounter(参照文字列, 0, "")
        _offset = New BoundedCounter(参照文字列, 0, "")
        _balance = New BoundedCounter(参照文字列, 0, "")
        _volume = New BoundedCounter(参照文字列, 0, "")
        _pan = New BoundedCounter(参照文字列, 0, "")
        _treble = New BoundedCounter(参照文字列, 0, "")
        _bass = New BoundedCounter(参照文字列, 0, "")
        _mid = New BoundedCounter(参照文字列, 0, "")
        _depth = New BoundedCounter(参照文字列, 0, "")
        _rate = New BoundedCounter(参照文字列, 0, "")
        _muted = New BoundedCounter(参照文字列, 0, "")
        _sequence = New BoundedCounter(参照文字列, 0, "")
        _revision = New BoundedCounter(参照文字列, 0, "")
        _slots(0) = New BoundedCounter(参照文字列, 0, "")
        _slots(1) = New BoundedCounter(参照文字列, 0, "")
        _slots(2) = New BoundedCounter(参照文字列, 0, "")
        _slots(3) = New BoundedCounter(参照文字列, 0, "")
        _slots(4) = New BoundedCounter(参照文字列, 0, "")
        _checksum = New BoundedCounter(参照文字列, 0, "")
    End Sub
    Public Sub New(ByRef 参照文字列 As String)
        ' Must run before 初期設定, which assigns _slots(0) to _slots(4); on an unallocated array
        ' those assignments would throw NullReferenceException.
        ReDim _slots(4)
        初期設定(参照文字列)
    End Sub

    Public Function ToDelimitedString() As String
        ' Field order is fixed: title at position 12, slots 0 to 4 at positions 14 to 18 and
        ' checksum at 19, so slot 2 lands at 16. Muted is written as its raw counter value. The
        ' parsing constructor must keep this same order.
        Return Join({CStr(_gain.GetValue()), CStr(_offset.GetValue()), CStr(_balance.GetValue()), CStr(_volume.GetValue()), _
                      CStr(_pan.GetValue()), CStr(_treble.GetValue()), CStr(_bass.GetValue()), CStr(_mid.GetValue()), _
                      CStr(_depth.GetValue()), CStr(_rate.GetValue()), CStr(_muted.GetValue()), CStr(_sequence.GetValue()), _
                      _title, CStr(_revision.GetValue()), CStr(_slots(0).GetValue()), CStr(_slots(1).GetValue()), _
                      CStr(_slots(2).GetValue()), CStr(_slots(3).GetValue()), CStr(_slots(4).GetValue()), _
                      CStr(_checksum.GetValue())}, _
                      ";")
    End Function
    Public Sub New(ByRef 参照文字列 As String, ByVal 代入文字列 As String)
        ReDim _slots(4)
        初期設定(参照文字列)
        ' Split always returns at least one element, so an empty 代入文字列 gives one empty field and
        ' CInt on it throws; a Title containing a semicolon adds a field and shifts every later
        ' position by one.
        Dim 文字列配列 As String() = 代入文字列.Split(";"c)
        ' Each field is applied only if the string reaches that position, so a 13-field string
        ' sets gain through title and leaves revision, slots and checksum as 初期設定 created them;
        ' positions past 19 are ignored.
        If UBound(文字列配列) >= 0 Then
            ' CInt rounds fractional text to the nearest even integer, so 2.5 becomes 2 and 3.5
            ' becomes 4, while non-numeric text throws InvalidCastException.
            _gain.SetValue(CInt(文字列配列(0)))
        End If
        If UBound(文字列配列) >= 1 Then
            _offset.SetValue(CInt(文字列配列(1)))
        End If
        If UBound(文字列配列) >= 2 Then
            _balance.SetValue(CInt(文字列配列(2)))
        End If
        If UBound(文字列配列) >= 3 Then
            _volume.SetValue(CInt(文字列配列(3)))
        End If
        If UBound(文字列配列) >= 4 Then
            _pan.SetValue(CInt(文字列配列(4)))
        End If
        If UBound(文字列配列) >= 5 Then
            _treble.SetValue(CInt(文字列配列(5)))
        End If
        If UBound(文字列配列) >= 6 Then
            _bass.SetValue(CInt(文字列配列(6)))
        End If
        If UBound(文字列配列) >= 7 Then
            _mid.SetValue(CInt(文字列配列(7)))
        End If
        If UBound(文字列配列) >= 8 Then
            _depth.SetValue(CInt(文字列配列(8)))
        End If
        If UBound(文字列配列) >= 9 Then
            _rate.SetValue(CInt(文字列配列(9)))
        End If
        If UBound(文字列配列) >= 10 Then
            _muted.SetValue(CInt(文字列配列(10)))
        End If
        If UBound(文字列配列) >= 11 Then
            _sequence.SetValue(CInt(文字列配列(11)))
        End If
        If UBound(文字列配列) >= 12 Then
            ' Title is taken as raw text without conversion, so an empty field sets it to an empty
            ' string rather than leaving it Nothing.
            _title = 文字列配列(12)
        End If
        If UBound(文字列配列) >= 13 Then
            _revision.SetValue(CInt(文字列配列(13)))
        End If
        If UBound(文字列配列) >= 14 Then
            _slots(0).SetValue(CInt(文字列配列(14)))
        End If
        If UBound(文字列配列) >= 15 Then
            _slots(1).SetValue(CInt(文字列配列(15)))
        End If
        If UBound(文字列配列) >= 16 Then
            _slots(2).SetValue(CInt(文字列配列(16)))
        End If
        If UBound(文字列配列) >= 17 Then
            _slots(3).SetValue(CInt(文字列配列(17)))
        End If
        If UBound(文字列配列) >= 18 Then
            _slots(4).SetValue(CInt(文字列配列(18)))
        End If
        If UBound(文字列配列) >= 19 Then
            _checksum.SetValue(CInt(文字列配列(19)))
        End If
    End Sub

End Class
