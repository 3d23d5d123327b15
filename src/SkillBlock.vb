''' <summary>
''' Fourteen semicolon-separated values. Only slots 7 and 9 through 13 expose Increment and
''' Decrement; the others change only through their setters or by loading.
''' </summary>
Public Class SkillBlock
    ''' <summary>
    ''' Each slot keeps its value in a BoundedCounter. The properties and the Increment/Decrement
    ''' pairs only forward to these fields, so whatever the counter enforces on a value applies
    ''' equally to setters, loading and stepping.
    ''' </summary>
    Private _slot0 As BoundedCounter
    Private _slot1 As BoundedCounter
    Private _slot2 As BoundedCounter
    Private _slot3 As BoundedCounter
    Private _slot4 As BoundedCounter
    Private _slot5 As BoundedCounter
    Private _slot6 As BoundedCounter
    Private _slot7 As BoundedCounter
    Private _slot8 As BoundedCounter
    Private _slot9 As BoundedCounter
    Private _slot10 As BoundedCounter
    Private _slot11 As BoundedCounter
    Private _slot12 As BoundedCounter
    Private _slot13 As BoundedCounter

    ''' <summary>
    ''' Every getter passes GetValue through CInt, so a value outside the Integer range would raise
    ''' OverflowException rather than wrap. Every setter hands its value straight to SetValue with
    ''' no check in this class.
    ''' </summary>
    Public Property Slot0() As Integer
        Get
            Return CInt(_slot0.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot0.SetValue(value)
        End Set
    End Property
    Public Property Slot1() As Integer
        Get
            Return CInt(_slot1.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot1.SetValue(value)
        End Set
    End Property
    Public Property Slot2() As Integer
        Get
            Return CInt(_slot2.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot2.SetValue(value)
        End Set
    End Property
    Public Property Slot3() As Integer
        Get
            Return CInt(_slot3.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot3.SetValue(value)
        End Set
    End Property
    Public Property Slot4() As Integer
        Get
            Return CInt(_slot4.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot4.SetValue(value)
        End Set
    End Property
    Public Property Slot5() As Integer
        Get
            Return CInt(_slot5.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot5.SetValue(value)
        End Set
    End Property
    Public Property Slot6() As Integer
        Get
            Return CInt(_slot6.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot6.SetValue(value)
        End Set
    End Property
    Public Property Slot7() As Integer
        Get
            Return CInt(_slot7.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot7.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' No check on amount happens here; its sign and any range are left to the counter.
    ''' </summary>
    Public Sub IncrementSlot7(ByVal amount As Integer)
        _slot7.Increment(amount)
    End Sub
    ''' <summary>
    ''' This mirrors IncrementSlot7: the amount is passed unchanged, so what a negative amount does
    ''' is decided by the counter.
    ''' </summary>
    Public Sub DecrementSlot7(ByVal amount As Integer)
        _slot7.Decrement(amount)
    End Sub
    Public Property Slot8() As Integer
        Get
            Return CInt(_slot8.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot8.SetValue(value)
        End Set
    End Property
    Public Property Slot9() As Integer
        Get
            Return CInt(_slot9.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot9.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Slots 9 through 13 repeat slot 7's forwarding pair. Slot 8, between them, has only its
    ''' property.
    ''' </summary>
    Public Sub IncrementSlot9(ByVal amount As Integer)
        _slot9.Increment(amount)
    End Sub
    Public Sub DecrementSlot9(ByVal amount As Integer)
        _slot9.Decrement(amount)
    End Sub
    Public Property Slot10() As Integer
        Get
            Return CInt(_slot10.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot10.SetValue(value)
        End Set
    End Property
    Public Sub IncrementSlot10(ByVal amount As Integer)
        _slot10.Increment(amount)
    End Sub
    Public Sub DecrementSlot10(ByVal amount As Integer)
        _slot10.Decrement(amount)
    End Sub
    Public Property Slot11() As Integer
        Get
            Return CInt(_slot11.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot11.SetValue(value)
        End Set
    End Property
    Public Sub IncrementSlot11(ByVal amount As Integer)
        _slot11.Increment(amount)
    End Sub
    Public Sub DecrementSlot11(ByVal amount As Integer)
        _slot11.Decrement(amount)
    End Sub
    Public Property Slot12() As Integer
        Get
            Return CInt(_slot12.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot12.SetValue(value)
        End Set
    End Property
    Public Sub IncrementSlot12(ByVal amount As Integer)
        _slot12.Increment(amount)
    End Sub
    Public Sub DecrementSlot12(ByVal amount As Integer)
        _slot12.Decrement(amount)
    End Sub
    Public Property Slot13() As Integer
        Get
            Return CInt(_slot13.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot13.SetValue(value)
        End Set
    End Property
    Public Sub IncrementSlot13(ByVal amount As Integer)
        _slot13.Increment(amount)
    End Sub
    Public Sub DecrementSlot13(ByVal amount As Integer)
        _slot13.Decrement(amount)
    End Sub
    ''' <summary>
    ''' All fourteen counters receive the same key and the same other two constructor arguments, so
    ''' slots differ only in the values written to them later. Both constructors call this before
    ''' anything else, so the fields are assigned before any property, step method or Serialize can
    ''' reach them.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        _slot0 = New BoundedCounter(key, 0, "")
        _slot1 = New BoundedCounter(key, 0, "")
        _slot2 = New BoundedCounter(key, 0, "")
        _slot3 = New BoundedCounter(key, 0, "")
        _slot4 = New BoundedCounter(key, 0, "")
        _slot5 = New BoundedCounter(key, 0, "")
        _slot6 = New BoundedCounter(key, 0, "")
        _slot7 = New BoundedCounter(key, 0, "")
        _slot8 = New BoundedCounter(key, 0, "")
        _slot9 = New BoundedCounter(key, 0, "")
        _slot10 = New BoundedCounter(key, 0, "")
        _slot11 = New BoundedCounter(key, 0, "")
        _slot12 = New BoundedCounter(key, 0, "")
        _slot13 = New BoundedCounter(key, 0, "")
    End Sub

    ''' <summary>
    ''' This builds a block with each slot as the counter constructor leaves it, without reading any
    ''' saved text.
    ''' </summary>
    Public Sub New(ByRef key As String)
        InitializeCounters(key)
    End Sub

    ''' <summary>
    ''' Field order must match the data constructor. A new slot has to take the same position in
    ''' both. Appending it keeps older, shorter saves loadable, since the guards leave a missing
    ''' trailing slot as initialised.
    ''' </summary>
    Public Function Serialize() As String
        ' Slot 0 is written first and slot 13 last, with semicolons between, giving fourteen
        ' fields and thirteen separators. For example, if slots 0 to 2 read 5, 0 and 3 and the
        ' rest read 0, the result is "5;0;3" followed by eleven ";0" fields.
        Serialize = Join(New String() {CStr(_slot0.GetValue()), CStr(_slot1.GetValue()), CStr(_slot2.GetValue()), CStr(_slot3.GetValue()), CStr(_slot4.GetValue()), CStr(_slot5.GetValue()), CStr(_slot6.GetValue()), CStr(_slot7.GetValue()), CStr(_slot8.GetValue()), CStr(_slot9.GetValue()), CStr(_slot10.GetValue()), CStr(_slot11.GetValue()), CStr(_slot12.GetValue()), CStr(_slot13.GetValue())}, ";")
    End Function

    ''' <summary>
    ''' The counters are initialised before any parsing, so a slot the text does not reach keeps its
    ''' initial state. The field order here matches Serialize, so text it produces loads each value
    ''' into the slot it came from.
    ''' </summary>
    Public Sub New(ByRef key As String, ByVal data As String)
        InitializeCounters(key)
        ' An empty string still yields one element, so UBound is 0 and CInt("") throws
        ' InvalidCastException.
        Dim parts As String() = data.Split(";"c)
        ' Each guard checks the highest index present, so a string of n fields fills slots 0
        ' through n-1. For example, "5;0;3" sets slots 0 to 2 and leaves 3 to 13 as
        ' initialised.
        If UBound(parts) >= 0 Then : _slot0.SetValue(CInt(parts(0))) : End If
        If UBound(parts) >= 1 Then : _slot1.SetValue(CInt(parts(1))) : End If
        If UBound(parts) >= 2 Then : _slot2.SetValue(CInt(parts(2))) : End If
        If UBound(parts) >= 3 Then : _slot3.SetValue(CInt(parts(3))) : End If
        If UBound(parts) >= 4 Then : _slot4.SetValue(CInt(parts(4))) : End If
        If UBound(parts) >= 5 Then : _slot5.SetValue(CInt(parts(5))) : End If
        If UBound(parts) >= 6 Then : _slot6.SetValue(CInt(parts(6))) : End If
        ' Non-numeric text in any field throws, and the slots before it are already set when
        ' that happens.
        If UBound(parts) >= 7 Then : _slot7.SetValue(CInt(parts(7))) : End If
        ' CInt parses each field as a number, so surrounding spaces are accepted. A field such as
        ' "2.5" is rounded to 2 by banker's rounding rather than rejected, and a value beyond the
        ' Integer range raises OverflowException.
        If UBound(parts) >= 8 Then : _slot8.SetValue(CInt(parts(8))) : End If
        If UBound(parts) >= 9 Then : _slot9.SetValue(CInt(parts(9))) : End If
        If UBound(parts) >= 10 Then : _slot10.SetValue(CInt(parts(10))) : End If
        If UBound(parts) >= 11 Then : _slot11.SetValue(CInt(parts(11))) : End If
        If UBound(parts) >= 12 Then : _slot12.SetValue(CInt(parts(12))) : End If
        ' The guards stop at index 13, so any fields after the fourteenth are ignored and a longer
        ' string loads its first fourteen values without error.
        If UBound(parts) >= 13 Then : _slot13.SetValue(CInt(parts(13))) : End If
    End Sub
End Class
