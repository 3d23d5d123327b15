' Load parses two comma-separated integers into BoundedCounters, which it rebuilds with a fixed
' key on every call, and exposes them read-only as First and Second.
Option Strict On
Option Explicit On
Public Class PairRecord2
    Private _first As BoundedCounter
    Private _second As BoundedCounter

    Public ReadOnly Property First As Integer
        Get
            Return CInt(_first.GetValue())
        End Get
    End Property

    Public ReadOnly Property Second As Integer
        Get
            Return CInt(_second.GetValue())
        End Get
    End Property

    Public Sub Load(ByVal line As String)
        Dim values() As String

        Initialize("体験版　僕は王国行政官プラス")

        ' "8,3" gives First 8 and Second 3; a line with no comma throws at values(1).
        values = line.Split(","c)

        _first.SetValue(CInt(values(0)))
        _second.SetValue(CInt(values(1)))
    End Sub

    Private Sub Initialize(ByRef key As String)
        _first = New BoundedCounter(key, 0, "")
        _second = New BoundedCounter(key, 0, "")
    End Sub
End Class
