' Holds three integers in BoundedCounters created from the caller's key, with read/write
' properties. Serialize writes the current values as one semicolon-separated string, and the
' two-argument constructor reads such a string back.
Option Strict On
Option Explicit On
Public Class ThreeFieldRecord
    Private _field1 As BoundedCounter
    Private _field2 As BoundedCounter
    Private _field3 As BoundedCounter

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

    Public Property Field3 As Integer
        Get
            Return CInt(_field3.GetValue())
        End Get
        Set(ByVal value As Integer)
            _field3.SetValue(value)
        End Set
    End Property

    Private Sub Initialize(ByRef key As String)

        _field1 = New BoundedCounter(key, 0, "")
        _field2 = New BoundedCounter(key, 0, "")
        _field3 = New BoundedCounter(key, 0, "")
    End Sub

    Public Sub New(ByRef key As String)
        Call Initialize(key)
    End Sub

    ''' <summary>
    ''' Fields are written in order: the values 4, 0 and 7 give "4;0;7".
    ''' </summary>
    Public Function Serialize() As String
        Return Join(New String() {CStr(_field1.GetValue), CStr(_field2.GetValue), CStr(_field3.GetValue)}, ";")
    End Function

    ''' <summary>
    ''' Only the parts present are applied, so "4;7" sets Field1 and Field2 and leaves Field3 at its
    ''' initial counter. Split always yields at least one part, so an empty string still reaches
    ''' CInt, which throws.
    ''' </summary>
    Public Sub New(ByRef key As String, data As String)
        Call Initialize(key)

        Dim dataArr() As String = data.Split(";"c)

        If UBound(dataArr) >= 0 Then _field1.SetValue(CInt(dataArr(0)))
        If UBound(dataArr) >= 1 Then _field2.SetValue(CInt(dataArr(1)))
        If UBound(dataArr) >= 2 Then _field3.SetValue(CInt(dataArr(2)))
    End Sub

End Class
