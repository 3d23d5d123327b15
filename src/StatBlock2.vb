''' <summary>
''' Builds four integer values from one comma-separated line, each stored in a BoundedCounter that
''' LoadCsv creates with the same constant key string the other loaders use. The properties are
''' read-only. Reading one before LoadCsv has run throws NullReferenceException, because the counter
''' fields are still Nothing.
''' </summary>
Public Class StatBlock2

    Private _valueA As BoundedCounter
    Private _valueB As BoundedCounter
    Private _valueC As BoundedCounter
    Private _valueD As BoundedCounter

    Public Sub LoadCsv(ByVal line As String)
        Dim key As String = "体験版　僕は王国行政官プラス"
        InitializeCounters(key)
        ' Each of the first four fields must parse with CInt, so "2,0,5,1" gives A=2, B=0, C=5 and
        ' D=1.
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
