''' <summary>
''' Holds four integer values in counter objects built from a shared key and converts them to and
''' from one semicolon-separated string. Both constructors run InitializeCounters first, so each
''' slot starts from a counter built with 0 and an empty string. Values change only through the four
''' property setters. Serialize writes slots 0 to 3 in the same order that the data constructor
''' parses them, so its output can be passed straight back in.
''' </summary>
Public Class EquipBlock
    Private _slot0 As BoundedCounter
    Private _slot1 As BoundedCounter
    Private _slot2 As BoundedCounter
    Private _slot3 As BoundedCounter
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
    ''' <summary>
    ''' All four counters share the key passed by the caller. This must run before any property is
    ''' read, because the fields stay Nothing until it does.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        _slot0 = New BoundedCounter(key, 0, "")
        _slot1 = New BoundedCounter(key, 0, "")
        _slot2 = New BoundedCounter(key, 0, "")
        _slot3 = New BoundedCounter(key, 0, "")
    End Sub

    Public Sub New(ByRef key As String)
        InitializeCounters(key)
    End Sub

    Public Function Serialize() As String
        Serialize = Join(New String() {CStr(_slot0.GetValue()), CStr(_slot1.GetValue()), CStr(_slot2.GetValue()), CStr(_slot3.GetValue())}, ";")
    End Function

    ''' <summary>
    ''' Parses "a;b;c;d" by position. With "1;2", Slot0 becomes 1 and Slot1 becomes 2, and Slot2 and
    ''' Slot3 keep their initial state.
    ''' </summary>
    Public Sub New(ByRef key As String, ByVal data As String)
        InitializeCounters(key)
        ' Parts after the fourth are ignored, and a part that CInt cannot convert raises an
        ' exception.
        Dim parts As String() = data.Split(";"c)
        If UBound(parts) >= 0 Then : _slot0.SetValue(CInt(parts(0))) : End If
        If UBound(parts) >= 1 Then : _slot1.SetValue(CInt(parts(1))) : End If
        If UBound(parts) >= 2 Then : _slot2.SetValue(CInt(parts(2))) : End If
        If UBound(parts) >= 3 Then : _slot3.SetValue(CInt(parts(3))) : End If
    End Sub
End Class
