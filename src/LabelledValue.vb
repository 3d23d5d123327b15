''' <summary>
''' Parses a comma-separated line into one integer, held in a BoundedCounter, and one text label.
''' LoadCsv must run before Value is read, since the counter is created there.
''' </summary>
Public Class LabelledValue

    Private _value As BoundedCounter
    Private _label As String

    Public Sub LoadCsv(ByVal line As String)
        Dim key As String = "体験版　僕は王国行政官プラス"
        InitializeCounters(key)
        ' The line needs at least two fields. Field 0 must be numeric for CInt, and field 1 is
        ' kept as is.
        Dim list As String() = line.Split(","c)
        _value.SetValue(CInt(list(0)))
        _label = list(1)

    End Sub

    Public ReadOnly Property Value As Integer
        Get
            Return CInt(_value.GetValue())
        End Get
    End Property

    Public ReadOnly Property Label As String
        Get
            Return _label
        End Get
    End Property

    Private Sub InitializeCounters(ByRef line As String)
        _value = New BoundedCounter(line, 0, "")
    End Sub

End Class
