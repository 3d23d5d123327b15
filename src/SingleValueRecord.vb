' Load parses a "number,text" line: CInt stores the first part in a BoundedCounter rebuilt with a
' fixed key on every call, and the second part is kept as a string.
Option Strict On
Option Explicit On
Public Class SingleValueRecord
    Private _number As BoundedCounter
    Private _text As String

    Public ReadOnly Property Number As Integer
        Get
            Return CInt(_number.GetValue())
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            Return _text
        End Get
    End Property

    Public Sub Load(ByVal line As String)
        Dim values() As String

        Initialize("体験版　僕は王国行政官プラス")
        ' "5,abc" gives Number 5 and Text "abc"; anything after a further comma is dropped.
        values = line.Split(","c)

        _number.SetValue(CInt(values(0)))
        _text = values(1)
    End Sub

    Private Sub Initialize(ByRef key As String)

        _number = New BoundedCounter(key, 0, "")
    End Sub
End Class
