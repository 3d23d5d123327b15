''' <summary>
''' Stores three integer values in counter objects built from a shared key, and converts them to and
''' from one semicolon-separated string. Both constructors call InitializeCounters first, so every
''' slot gets a fresh counter built with 0 and an empty string before any parsed value is applied.
''' Slot0 and Slot2 can also be changed by an amount through Increment and Decrement, while Slot1
''' only has its setter. Serialize writes the slots in the order 0, 1, 2, which is the order the
''' data constructor reads them back.
''' </summary>
Public Class CoordBlock
    Private _slot0 As BoundedCounter
    Private _slot1 As BoundedCounter
    Private _slot2 As BoundedCounter
    Public Property Slot0() As Integer
        Get
            Return CInt(_slot0.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot0.SetValue(value)
        End Set
    End Property
    Public Sub IncrementSlot0(ByVal amount As Integer)
        _slot0.Increment(amount)
    End Sub
    Public Sub DecrementSlot0(ByVal amount As Integer)
        _slot0.Decrement(amount)
    End Sub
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
    Public Sub IncrementSlot2(ByVal amount As Integer)
        _slot2.Increment(amount)
    End Sub
    Public Sub DecrementSlot2(ByVal amount As Integer)
        _slot2.Decrement(amount)
    End Sub
    ''' <summary>
    ''' Every counter receives the same key argument, so all three slots are built the same way.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        _slot0 = New BoundedCounter(key, 0, "")
        _slot1 = New BoundedCounter(key, 0, "")
        _slot2 = New BoundedCounter(key, 0, "")
    End Sub

    Public Sub New(ByRef key As String)
        InitializeCounters(key)
    End Sub

    Public Function Serialize() As String
        ' Produces text such as "5;7;9", which the data constructor below accepts unchanged.
        Serialize = Join(New String() {CStr(_slot0.GetValue()), CStr(_slot1.GetValue()), CStr(_slot2.GetValue())}, ";")
    End Function

    ''' <summary>
    ''' Counters are created before parsing, so a slot with no matching part keeps its initial
    ''' state. For example, "5;7" sets Slot0 to 5 and Slot1 to 7 and leaves Slot2 untouched.
    ''' </summary>
    Public Sub New(ByRef key As String, ByVal data As String)
        InitializeCounters(key)
        ' Parts after the third are ignored. A part that CInt cannot convert, including an empty
        ' one, raises an exception and stops construction.
        Dim parts As String() = data.Split(";"c)
        If UBound(parts) >= 0 Then : _slot0.SetValue(CInt(parts(0))) : End If
        If UBound(parts) >= 1 Then : _slot1.SetValue(CInt(parts(1))) : End If
        If UBound(parts) >= 2 Then : _slot2.SetValue(CInt(parts(2))) : End If
    End Sub
End Class
