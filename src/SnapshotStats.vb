''' <summary>
''' Loads four integers from a comma-separated line into BoundedCounters and offers them through
''' read-only properties, so values change only by calling LoadCsv again. LoadCsv must run before
''' any property is read, because that is where the counters are created.
''' </summary>
Public Class SnapshotStats

    Private _valueA As BoundedCounter
    Private _valueB As BoundedCounter
    Private _valueC As BoundedCounter
    Private _valueD As BoundedCounter

    Public Sub LoadCsv(ByVal line As String)
        Dim key As String = "体験版　僕は王国行政官プラス"
        InitializeCounters(key)
        ' Fields 0 to 3 become A to D in order. A line with fewer than four fields throws
        ' IndexOutOfRangeException, and extra fields are ignored.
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

    Private Sub InitializeCounters(ByRef line As String)
        _valueA = New BoundedCounter(line, 0, "")
        _valueB = New BoundedCounter(line, 0, "")
        _valueC = New BoundedCounter(line, 0, "")
        _valueD = New BoundedCounter(line, 0, "")
    End Sub
End Class
