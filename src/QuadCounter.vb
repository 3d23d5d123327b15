''' <summary>
''' Stores four integers in BoundedCounters behind read-write properties, with text save and load.
''' The one-argument constructor only creates the counters. The two-argument constructor then fills
''' them from a semicolon-separated list in A, B, C, D order, the same order ToText writes, so
''' ToText output rebuilds the same four values.
''' </summary>
Public Class QuadCounter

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
        Set(ByVal value As Integer)
            _valueC.SetValue(value)
        End Set
    End Property


    Public Property ValueD As Integer
        Get
            Return CInt(_valueD.GetValue())
        End Get
        Set(ByVal value As Integer)
            _valueD.SetValue(value)
        End Set
    End Property


#Region "Save"
    ''' <summary>
    ''' Both constructors call this first, because the SetValue calls in the second constructor
    ''' would otherwise reach fields that are still Nothing.
    ''' </summary>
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
        Return Join(New String() {CStr(_valueA.GetValue()), CStr(_valueB.GetValue()), CStr(_valueC.GetValue()), CStr(_valueD.GetValue())}, ";")
    End Function
    Public Sub New(ByRef line As String, ByVal listAttachment As String)
        InitializeCounters(line)
        ' Missing trailing fields leave their counters as created, so "4;0;2" sets A, B and C and
        ' leaves D unchanged. A non-numeric field makes CInt throw.
        Dim list As String() = listAttachment.Split(";"c)
        If UBound(list) >= 0 Then _valueA.SetValue(CInt(list(0)))
        If UBound(list) >= 1 Then _valueB.SetValue(CInt(list(1)))
        If UBound(list) >= 2 Then _valueC.SetValue(CInt(list(2)))
        If UBound(list) >= 3 Then _valueD.SetValue(CInt(list(3)))
    End Sub
#End Region
End Class
