''' <summary>
''' Keeps three integers in BoundedCounters with read-write properties, adjustment methods for
''' ValueC, and semicolon-separated save and load. The two-argument constructor creates the counters
''' and then fills them from the list in A, B, C order, the order ToText writes.
''' </summary>
Public Class TripleCounter

    Private _valueA As BoundedCounter
    Private _valueB As BoundedCounter
    Private _valueC As BoundedCounter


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

    Public Sub DecreaseValueC(ByVal value As Integer)
        _valueC.Increment(value)
    End Sub

    Public Sub IncreaseValueC(ByVal value As Integer)
        _valueC.Decrement(value)
    End Sub

#Region "Save"
    ''' <summary>
    ''' Runs first in both constructors, so the SetValue calls in the two-argument constructor
    ''' always find created counters.
    ''' </summary>
    Private Sub InitializeCounters(ByRef line As String)
        _valueA = New BoundedCounter(line, 0, "")
        _valueB = New BoundedCounter(line, 0, "")
        _valueC = New BoundedCounter(line, 0, "")
    End Sub
    Public Sub New(ByRef line As String)
        InitializeCounters(line)
    End Sub
    Public Function ToText() As String
        ' For values 7, 0 and 12 this returns "7;0;12", which the two-argument constructor turns
        ' back into the same three values.
        Return Join(New String() {CStr(_valueA.GetValue()), CStr(_valueB.GetValue()), CStr(_valueC.GetValue())}, ";")
    End Function
    Public Sub New(ByRef line As String, ByVal listPropatyObjectModelID As String)
        InitializeCounters(line)
        ' A value is set only when the list reaches its index, so "7" sets A alone and B and C
        ' keep their initial values. A non-numeric field makes CInt throw InvalidCastException.
        Dim list As String() = listPropatyObjectModelID.Split(";"c)
        If UBound(list) >= 0 Then _valueA.SetValue(CInt(list(0)))
        If UBound(list) >= 1 Then _valueB.SetValue(CInt(list(1)))
        If UBound(list) >= 2 Then _valueC.SetValue(CInt(list(2)))
    End Sub
#End Region

End Class
