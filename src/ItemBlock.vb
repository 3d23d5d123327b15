''' <summary>
''' Stores six values, five integers and one flag, in counter objects built from a shared key, and
''' converts them to and from one semicolon-separated string. Both constructors call
''' InitializeCounters before anything else, so every field has a counter before any value is read
''' or parsed. The flag is kept as a counter too and is exposed as a Boolean by mapping to and from
''' 1 and 0. Serialize emits the fields in declaration order, which matches the order the data
''' constructor assigns them.
''' </summary>
Public Class ItemBlock
    Private _slot0 As BoundedCounter
    Private _slot1 As BoundedCounter
    ''' <summary>
    ''' Holds the Boolean Flag2 as a number: its setter stores 1 for True and 0 for False.
    ''' </summary>
    Private _flag2 As BoundedCounter
    Private _slot3 As BoundedCounter
    Private _slot4 As BoundedCounter
    Private _slot5 As BoundedCounter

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
    Public Property Flag2() As Boolean
        Get
            Dim result As Boolean
            ' Only an exact value of 1 reads as True. A parsed value of 2 therefore reads as
            ' False, yet Serialize still writes 2 because it emits the raw counter value.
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
    Private Sub InitializeCounters(ByRef key As String)
        _slot0 = New BoundedCounter(key, 0, "")
        _slot1 = New BoundedCounter(key, 0, "")
        _flag2 = New BoundedCounter(key, 0, "")
        _slot3 = New BoundedCounter(key, 0, "")
        _slot4 = New BoundedCounter(key, 0, "")
        _slot5 = New BoundedCounter(key, 0, "")
    End Sub

    Public Sub New(ByRef key As String)
        InitializeCounters(key)
    End Sub
    Public Function Serialize() As String
        ' The third field is the raw flag counter, so a flag set through the property appears as
        ' "1" or "0", for example "4;8;1;0;0;3".
        Serialize = Join(New String() {CStr(_slot0.GetValue()), CStr(_slot1.GetValue()), CStr(_flag2.GetValue()), CStr(_slot3.GetValue()), CStr(_slot4.GetValue()), CStr(_slot5.GetValue())}, ";")
    End Function
    ''' <summary>
    ''' Assigns each part to the field at the same position. With fewer than six parts, the later
    ''' fields keep their initial state, and parts after the sixth are ignored.
    ''' </summary>
    Public Sub New(ByRef key As String, ByVal data As String)
        InitializeCounters(key)
        Dim parts As String() = data.Split(";"c)
        If UBound(parts) >= 0 Then : _slot0.SetValue(CInt(parts(0))) : End If
        If UBound(parts) >= 1 Then : _slot1.SetValue(CInt(parts(1))) : End If
        ' The flag is loaded with the raw number instead of through the Boolean property, so any
        ' integer is stored as given.
        If UBound(parts) >= 2 Then : _flag2.SetValue(CInt(parts(2))) : End If
        If UBound(parts) >= 3 Then : _slot3.SetValue(CInt(parts(3))) : End If
        If UBound(parts) >= 4 Then : _slot4.SetValue(CInt(parts(4))) : End If
        If UBound(parts) >= 5 Then : _slot5.SetValue(CInt(parts(5))) : End If
    End Sub

End Class
