''' <summary>
''' Stores six integer counters, each in its own BoundedCounter built from a shared context, and
''' exposes them as properties with increase and decrease methods for the third only. Both
''' constructors call Initialize before anything else. The properties, step methods and Serialize
''' all depend on that, since they dereference the stores. Serialize and the data constructor agree
''' on one semicolon-separated order, store1 to store6.
''' </summary>
Public Class SixCounterSet
    Private store1, store2, store3, store4, store5, store6 As BoundedCounter

    Public Property Counter1 As Integer
        Get
            Counter1 = store1.GetValue
        End Get
        Set(value As Integer)
            store1.SetValue(value)
        End Set
    End Property

    Public Property Counter2 As Integer
        Get
            Counter2 = store2.GetValue
        End Get
        Set(value As Integer)
            store2.SetValue(value)
        End Set
    End Property

    Public Property Counter3 As Integer
        Get
            Counter3 = store3.GetValue
        End Get
        Set(value As Integer)
            store3.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Amounts reach store3 as given, with no check in this class.
    ''' </summary>
    Public Sub IncreaseCounter3(ByVal pls As Integer)
        store3.Increment(pls)
    End Sub
    Public Sub DecreaseCounter3(ByVal mns As Integer)
        store3.Decrement(mns)
    End Sub

    Public Property Counter4 As Integer
        Get
            Counter4 = store4.GetValue
        End Get
        Set(value As Integer)
            store4.SetValue(value)
        End Set
    End Property

    Public Property Counter5 As Integer
        Get
            Counter5 = store5.GetValue
        End Get
        Set(value As Integer)
            store5.SetValue(value)
        End Set
    End Property

    Public Property Counter6 As Integer
        Get
            Counter6 = store6.GetValue
        End Get
        Set(value As Integer)
            store6.SetValue(value)
        End Set
    End Property

    Private Sub Initialize(ByRef context As String)
        store1 = New BoundedCounter(context, 0, "")
        store2 = New BoundedCounter(context, 0, "")
        store3 = New BoundedCounter(context, 0, "")
        store4 = New BoundedCounter(context, 0, "")
        store5 = New BoundedCounter(context, 0, "")
        store6 = New BoundedCounter(context, 0, "")
    End Sub
    Public Sub New(ByRef context As String)
        Initialize(context)
    End Sub
    Public Function Serialize() As String
        Dim result As String = ""
        ' Six counters of 0, 0, 4, 1, 0 and 2 produce "0;0;4;1;0;2".
        result = Join(New String() {store1.GetValue, store2.GetValue, store3.GetValue, store4.GetValue, store5.GetValue, store6.GetValue}, ";")
        Return result
    End Function
    Public Sub New(ByRef context As String, data As String)
        Initialize(context)

        Dim parts As String()
        parts = data.Split(";")

        ' Parts fill the stores by position. When the text has fewer than six, later stores keep
        ' their Initialize values, and extras past six are ignored. A part that CInt cannot
        ' convert throws before the later stores are set.
        If UBound(parts) >= 0 Then store1.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then store2.SetValue(CInt(parts(1)))
        If UBound(parts) >= 2 Then store3.SetValue(CInt(parts(2)))
        If UBound(parts) >= 3 Then store4.SetValue(CInt(parts(3)))
        If UBound(parts) >= 4 Then store5.SetValue(CInt(parts(4)))
        If UBound(parts) >= 5 Then store6.SetValue(CInt(parts(5)))
    End Sub

End Class
