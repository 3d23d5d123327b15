''' <summary>
''' Stores seven values, six integers and one flag, in counter objects built from a shared key, and
''' converts them to and from one semicolon-separated string. Both constructors call
''' InitializeCounters first, so every field has a counter built with 0 and an empty string before
''' parsing or access. Slots 1, 3, 4, 5 and 6 can also be adjusted by an amount through Increment
''' and Decrement wrappers, while Slot0 and the flag change only through their setters. Serialize
''' writes fields in declaration order, which matches the positions the data constructor reads.
''' </summary>
Public Class StatBlock
    Private _slot0 As BoundedCounter
    Private _slot1 As BoundedCounter
    ''' <summary>
    ''' Stored as a number: True is written as 1 and False as 0, and reading treats only 1 as True.
    ''' </summary>
    Private _flag2 As BoundedCounter
    Private _slot3 As BoundedCounter
    Private _slot4 As BoundedCounter
    Private _slot5 As BoundedCounter
    Private _slot6 As BoundedCounter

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
    ''' <summary>
    ''' Passes the amount straight to the counter's Increment. Whatever limits or rounding apply
    ''' come from the counter, not from this class.
    ''' </summary>
    Public Sub IncrementSlot1(ByVal amount As Integer)
        _slot1.Increment(amount)
    End Sub
    Public Sub DecrementSlot1(ByVal amount As Integer)
        _slot1.Decrement(amount)
    End Sub
    Public Property Flag2() As Boolean
        Get
            Dim result As Boolean
            ' A raw value other than 0 or 1, for example one parsed from data, reads as False but
            ' is kept unchanged for Serialize.
            If _flag2.GetValue() = 1 Then : result = True : Else : result = False : End If
            Return result
        End Get
        Set(ByVal value As Boolean)
            If value = True Then : _flag2.SetValue(1) : Else : _flag2.SetValue(0) : End If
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
    Public Sub IncrementSlot3(ByVal amount As Integer)
        _slot3.Increment(amount)
    End Sub
    Public Sub DecrementSlot3(ByVal amount As Integer)
        _slot3.Decrement(amount)
    End Sub

    Public Property Slot4() As Integer
        Get
            Return CInt(_slot4.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot4.SetValue(value)
        End Set
    End Property
    Public Sub IncrementSlot4(ByVal amount As Integer)
        _slot4.Increment(amount)
    End Sub
    Public Sub DecrementSlot4(ByVal amount As Integer)
        _slot4.Decrement(amount)
    End Sub
    Public Property Slot5() As Integer
        Get
            Return CInt(_slot5.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot5.SetValue(value)
        End Set
    End Property
    Public Sub IncrementSlot5(ByVal amount As Integer)
        _slot5.Increment(amount)
    End Sub
    Public Sub DecrementSlot5(ByVal amount As Integer)
        _slot5.Decrement(amount)
    End Sub

    Public Property Slot6() As Integer
        Get
            Return CInt(_slot6.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot6.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Slot6 is the last field, both in the serialized order and in the parsing order.
    ''' </summary>
    Public Sub IncrementSlot6(ByVal amount As Integer)
        _slot6.Increment(amount)
    End Sub
    Public Sub DecrementSlot6(ByVal amount As Integer)
        _slot6.Decrement(amount)
    End Sub
    ''' <summary>
    ''' The constructors rely on this running first, because every property and adjust method
    ''' dereferences these fields.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        _slot0 = New BoundedCounter(key, 0, "")
        _slot1 = New BoundedCounter(key, 0, "")
        _flag2 = New BoundedCounter(key, 0, "")
        _slot3 = New BoundedCounter(key, 0, "")
        _slot4 = New BoundedCounter(key, 0, "")
        _slot5 = New BoundedCounter(key, 0, "")
        _slot6 = New BoundedCounter(key, 0, "")
    End Sub

    Public Sub New(ByRef key As String)
        InitializeCounters(key)
    End Sub

    Public Function Serialize() As String
        ' Emits seven parts. The third is the raw flag value, so a default object with Flag2 set
        ' to True produces "0;0;1;0;0;0;0" if its counters start at 0.
        Serialize = Join(New String() {CStr(_slot0.GetValue()), CStr(_slot1.GetValue()), CStr(_flag2.GetValue()), CStr(_slot3.GetValue()), CStr(_slot4.GetValue()), CStr(_slot5.GetValue()), CStr(_slot6.GetValue())}, ";")
    End Function

    ''' <summary>
    ''' Assigns parts by position. With "3;9", Slot0 becomes 3 and Slot1 becomes 9, and the flag and
    ''' slots 3 to 6 keep their initial state.
    ''' </summary>
    Public Sub New(ByRef key As String, ByVal data As String)
        InitializeCounters(key)
        ' Parts after the seventh are ignored. An unconvertible part, such as an empty one from a
        ' trailing semicolon within the first seven, makes CInt raise an exception.
        Dim parts As String() = data.Split(";"c)
        If UBound(parts) >= 0 Then : _slot0.SetValue(CInt(parts(0))) : End If
        If UBound(parts) >= 1 Then : _slot1.SetValue(CInt(parts(1))) : End If
        If UBound(parts) >= 2 Then : _flag2.SetValue(CInt(parts(2))) : End If
        If UBound(parts) >= 3 Then : _slot3.SetValue(CInt(parts(3))) : End If
        If UBound(parts) >= 4 Then : _slot4.SetValue(CInt(parts(4))) : End If
        If UBound(parts) >= 5 Then : _slot5.SetValue(CInt(parts(5))) : End If
        If UBound(parts) >= 6 Then : _slot6.SetValue(CInt(parts(6))) : End If
    End Sub

End Class
