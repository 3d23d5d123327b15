' Reads four integers from a comma-separated line into BoundedCounters and exposes them through
' read-only properties. The counters exist only once LoadCsv has run, so reading a property before
' that throws NullReferenceException.
Partial Public Class ReadonlyStats

    Private _valueA As BoundedCounter
    Private _valueB As BoundedCounter
    Private _valueC As BoundedCounter
    Private _valueD As BoundedCounter

    ''' <summary>
    ''' Each call replaces all four counters, so a second LoadCsv starts from new counters rather
    ''' than from the earlier values.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        _valueA = New BoundedCounter(key, 0, "")
        _valueB = New BoundedCounter(key, 0, "")
        _valueC = New BoundedCounter(key, 0, "")
        _valueD = New BoundedCounter(key, 0, "")
    End Sub

    Public Sub LoadCsv(ByVal line As String)
        Dim key As String = "体験版　僕は王国行政官プラス"
        ' InitializeCounters receives the same constant key the other loaders use. The counters are written right
        ' after it, so it stays first.
        InitializeCounters(key)
        ' Fields 0 to 3 map to A to D, so "3,1,4,1" gives 3, 1, 4 and 1. Extra fields are ignored,
        ' and fewer than four throws IndexOutOfRangeException.
        Dim list As String() = line.Split(","c)
        _valueA.SetValue(CInt(list(0)))
        _valueB.SetValue(CInt(list(1)))
        _valueC.SetValue(CInt(list(2)))
        _valueD.SetValue(CInt(list(3)))

    End Sub

    Public ReadOnly Property ValueA As Integer
        Get
            Return CInt(_valueA.GetValue())
        End Get
    End Property

    Public ReadOnly Property ValueB As Integer
        Get
            Return CInt(_valueB.GetValue())
        End Get
    End Property

    Public ReadOnly Property ValueC As Integer
        Get
            Return CInt(_valueC.GetValue())
        End Get
    End Property

    Public ReadOnly Property ValueD As Integer
        Get
            Return CInt(_valueD.GetValue())
        End Get
    End Property

End Class
