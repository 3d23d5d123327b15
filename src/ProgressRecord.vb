''' <summary>
''' Parses a five-field comma-separated line into four integers, each in a BoundedCounter, and a
''' text label, all exposed through read-only properties. LoadCsv creates the counters, so it must
''' be called before any integer property is read. Each call replaces the earlier counters.
''' </summary>
Public Class ProgressRecord

    Private _firstValue As BoundedCounter
    Private _label As String
    Private _secondValue As BoundedCounter
    Private _thirdValue As BoundedCounter
    Private _fourthValue As BoundedCounter

    Public Sub LoadCsv(ByVal line As String)
        Dim key As String = "体験版　僕は王国行政官プラス"
        InitializeCounters(key)
        ' Field 1 is the label and fields 0, 2, 3 and 4 are numbers, so "10,Name,1,2,3" gives
        ' FirstValue 10, Label "Name" and then 1, 2 and 3. Fewer than five fields throws
        ' IndexOutOfRangeException.
        Dim list As String() = line.Split(","c)
        _firstValue.SetValue(CInt(list(0)))
        _label = list(1)

        _secondValue.SetValue(CInt(list(2)))
        _thirdValue.SetValue(CInt(list(3)))
        _fourthValue.SetValue(CInt(list(4)))
    End Sub

    Public ReadOnly Property FirstValue As Integer
        Get
            Return CInt(_firstValue.GetValue())
        End Get
    End Property

    Public ReadOnly Property Label As String
        Get
            Return _label
        End Get
    End Property

    Public ReadOnly Property SecondValue As Integer
        Get
            Return CInt(_secondValue.GetValue())
        End Get
    End Property

    Public ReadOnly Property ThirdValue As Integer
        Get
            Return CInt(_thirdValue.GetValue())
        End Get
    End Property

    Public ReadOnly Property FourthValue As Integer
        Get
            Return CInt(_fourthValue.GetValue())
        End Get
    End Property

    Private Sub InitializeCounters(ByRef line As String)
        _firstValue = New BoundedCounter(line, 0, "")
        _secondValue = New BoundedCounter(line, 0, "")
        _thirdValue = New BoundedCounter(line, 0, "")
        _fourthValue = New BoundedCounter(line, 0, "")
    End Sub
End Class
