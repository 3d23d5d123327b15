''' <summary>
''' Keeps four integer values, each in its own BoundedCounter, with properties for direct access and
''' extra adjustment methods for ValueC and ValueD. Both constructors create the counters first. The
''' second then loads them from a semicolon-separated list whose order, A to D, matches what ToText
''' writes.
''' </summary>
Public Class CounterGroup

    Private _valueA As BoundedCounter
    Private _valueB As BoundedCounter
    Private _valueC As BoundedCounter
    Private _valueD As BoundedCounter

    Public Property ValueA As Integer
        Get
            Return CInt(_valueA.GetValue())
        End Get
        Set(ByVal value As Integer)
            _valueA.SetValue(value)
        End Set
    End Property

    Public Property ValueB As Integer
        Get
            Return CInt(_valueB.GetValue())
        End Get
        Set(ByVal value As Integer)
            _valueB.SetValue(value)
        End Set
    End Property

    Public Property ValueC As Integer
        Get
            Return CInt(_valueC.GetValue())
        End Get
        Set(value As Integer)
            _valueC.SetValue(value)
        End Set
    End Property

    Public Sub IncreaseValueC(ByVal value As Integer)
        _valueC.Decrement(value)
    End Sub


    Public Sub DecreaseValueC(ByVal value As Integer)
        _valueC.Increment(value)
    End Sub

    Public Property ValueD As Integer
        Get
            Return CInt(_valueD.GetValue())
        End Get
        Set(ByVal value As Integer)
            _valueD.SetValue(value)
        End Set
    End Property

    Public Sub DecreaseValueD(ByVal value As Integer)
        _valueD.Increment(value)
    End Sub

    Public Sub IncreaseValueD(ByVal value As Integer)
        _valueD.Decrement(value)
    End Sub

#Region "Save"
    Private Sub InitializeCounters(ByRef line As String)
        _valueA = New BoundedCounter(line, 0, "")
        _valueB = New BoundedCounter(line, 0, "")
        _valueC = New BoundedCounter(line, 0, "")
        _valueD = New BoundedCounter(line, 0, "")
    End Sub
    Public Sub New(ByRef line As String)
        InitializeCounters(line)
    End Sub
    Public Function ToText() As String
        ' Joins the values in A, B, C, D order, so values 1, 2, 3, 4 give "1;2;3;4", which the
        ' second constructor reads back field by field.
        Return Join(New String() {CStr(_valueA.GetValue()), CStr(_valueB.GetValue()), CStr(_valueC.GetValue()), CStr(_valueD.GetValue())}, ";")
    End Function
    Public Sub New(ByRef line As String, ByVal listPropatyObjectModelID As String)
        InitializeCounters(line)
        ' A field is set only if the list reaches its index, so "8;6" sets A and B and leaves C
        ' and D at their initial values. A non-numeric field makes CInt throw.
        Dim list As String() = listPropatyObjectModelID.Split(";"c)
        If UBound(list) >= 0 Then _valueA.SetValue(CInt(list(0)))
        If UBound(list) >= 1 Then _valueB.SetValue(CInt(list(1)))
        If UBound(list) >= 2 Then _valueC.SetValue(CInt(list(2)))
        If UBound(list) >= 3 Then _valueD.SetValue(CInt(list(3)))
    End Sub
#End Region

End Class
