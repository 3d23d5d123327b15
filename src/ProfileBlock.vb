''' <summary>
''' Stores one integer, two flags, one free-text field and one more integer, and converts them to
''' and from one semicolon-separated string. The numeric and flag values live in counter objects
''' built from a shared key, while the text is kept as a plain String. Both constructors call
''' InitializeCounters first. Serialize and the data constructor use the same field order: Slot0,
''' Flag1, Flag2, Text3, Slot4.
''' </summary>
Public Class ProfileBlock
    Private _slot0 As BoundedCounter
    Private _flag1 As BoundedCounter
    Private _flag2 As BoundedCounter
    ''' <summary>
    ''' Unlike the other fields, this is not a counter, so InitializeCounters leaves it as Nothing
    ''' until the setter or the data constructor assigns it.
    ''' </summary>
    Private _text3 As String
    Private _slot4 As BoundedCounter
    Public Property Slot0() As Integer
        Get
            Return CInt(_slot0.GetValue())
        End Get
        Set(ByVal value As Integer)
            _slot0.SetValue(value)
        End Set
    End Property
    Public Property Flag1() As Boolean
        Get
            Dim result As Boolean
            ' Only a stored 1 counts as True, and any other number, including a parsed 2, reads as
            ' False.
            If _flag1.GetValue() = 1 Then : result = True : Else : result = False : End If
            Return result
        End Get
        Set(ByVal value As Boolean)
            If value = True Then : _flag1.SetValue(1) : Else : _flag1.SetValue(0) : End If
        End Set
    End Property
    Public Property Flag2() As Boolean
        Get
            Dim result As Boolean
            If _flag2.GetValue() = 1 Then : result = True : Else : result = False : End If
            Return result
        End Get
        Set(ByVal value As Boolean)
            If value = True Then : _flag2.SetValue(1) : Else : _flag2.SetValue(0) : End If
        End Set
    End Property
    Public Property Text3() As String
        Get
            Return _text3
        End Get
        Set(ByVal value As String)
            _text3 = value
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
    Private Sub InitializeCounters(ByRef key As String)
        _slot0 = New BoundedCounter(key, 0, "")
        _flag1 = New BoundedCounter(key, 0, "")
        _flag2 = New BoundedCounter(key, 0, "")
        _slot4 = New BoundedCounter(key, 0, "")
    End Sub

    Public Sub New(ByRef key As String)
        InitializeCounters(key)
    End Sub

    Public Function Serialize() As String
        ' Text3 is joined in as it stands. A semicolon inside it becomes a field separator in the
        ' output.
        Serialize = Join(New String() {CStr(_slot0.GetValue()), CStr(_flag1.GetValue()), CStr(_flag2.GetValue()), _text3, CStr(_slot4.GetValue())}, ";")
    End Function

    ''' <summary>
    ''' Parses by position, so Text3 must not contain a semicolon. For example, the text "a;b"
    ''' serializes to "0;0;0;a;b;0", which parses back with Text3 = "a" and then CInt("b") raising
    ''' an exception.
    ''' </summary>
    Public Sub New(ByRef key As String, ByVal data As String)
        InitializeCounters(key)
        Dim parts As String() = data.Split(";"c)
        If UBound(parts) >= 0 Then : _slot0.SetValue(CInt(parts(0))) : End If
        If UBound(parts) >= 1 Then : _flag1.SetValue(CInt(parts(1))) : End If
        If UBound(parts) >= 2 Then : _flag2.SetValue(CInt(parts(2))) : End If
        ' Taken as raw text, so an empty part gives an empty Text3 instead of an error.
        If UBound(parts) >= 3 Then : _text3 = parts(3) : End If
        If UBound(parts) >= 4 Then : _slot4.SetValue(CInt(parts(4))) : End If
    End Sub
End Class
