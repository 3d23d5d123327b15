' Holds two integers in BoundedCounters created from the caller's key. Only Field2 can be adjusted
' by an amount. Serialize and the two-argument constructor convert the pair to and from a
' semicolon-separated string.
Option Strict On
Option Explicit On
Public Class TwoFieldRecord
    Private _field1 As BoundedCounter
    Private _field2 As BoundedCounter

    Public Property Field1 As Integer
        Get
            Return CInt(_field1.GetValue())
        End Get
        Set(ByVal value As Integer)
            _field1.SetValue(value)
        End Set
    End Property

    Public Property Field2 As Integer
        Get
            Return CInt(_field2.GetValue())
        End Get
        Set(ByVal value As Integer)
            _field2.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Passes the amount unchanged to the counter's Increment; DecreaseField2 does the same with
    ''' Decrement.
    ''' </summary>
    Public Sub IncreaseField2(ByVal amount As Integer)
        _field2.Increment(amount)
    End Sub
    Public Sub DecreaseField2(ByVal amount As Integer)
        _field2.Decrement(amount)
    End Sub
    Private Sub Initialize(ByRef key As String)
        _field1 = New BoundedCounter(key, 0, "")
        _field2 = New BoundedCounter(key, 0, "")
    End Sub
    Public Sub New(ByRef key As String)
        Call Initialize(key)
    End Sub

    ''' <summary>
    ''' The values 9 and 2 give "9;2", which the two-argument constructor below turns back into the
    ''' same pair.
    ''' </summary>
    Public Function Serialize() As String
        Return Join(New String() {CStr(_field1.GetValue), CStr(_field2.GetValue)}, ";")
    End Function

    ''' <summary>
    ''' A string with no semicolon sets only Field1 and leaves Field2 at its initial counter; an
    ''' empty string makes CInt throw on its single empty part.
    ''' </summary>
    Public Sub New(ByRef key As String, data As String)
        Call Initialize(key)

        Dim dataArr() As String = data.Split(";"c)

        If UBound(dataArr) >= 0 Then _field1.SetValue(CInt(dataArr(0)))
        If UBound(dataArr) >= 1 Then _field2.SetValue(CInt(dataArr(1)))
    End Sub

End Class
