''' <summary>
''' Keeps five integer values in separate BoundedCounter objects built with a shared context,
''' exposes them as properties, and adds step methods for the third and fourth. Initialize must run
''' before anything touches a store, and both constructors call it first. Serialize and the data
''' constructor use the same semicolon-separated order, store1 first, so a serialized string
''' rebuilds the same values.
''' </summary>
Public Class FiveCounterSet
    Private store1, store2, store3, store4, store5 As BoundedCounter

    Public Property Counter1 As Integer
        Get
            ' Assigning to the property name sets the getter's return value, the same as Return.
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
    ''' The amount reaches store3 unchanged; this class checks neither its sign nor the result.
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
    Public Sub IncreaseCounter4(ByVal pls As Integer)
        store4.Increment(pls)
    End Sub
    Public Sub DecreaseCounter4(ByVal mns As Integer)
        store4.Decrement(mns)
    End Sub


    Public Property Counter5 As Integer
        Get
            Counter5 = store5.GetValue
        End Get
        Set(value As Integer)
            store5.SetValue(value)
        End Set
    End Property

    Private Sub Initialize(ByRef context As String)
        store1 = New BoundedCounter(context, 0, "")
        store2 = New BoundedCounter(context, 0, "")
        store3 = New BoundedCounter(context, 0, "")
        store4 = New BoundedCounter(context, 0, "")
        store5 = New BoundedCounter(context, 0, "")
    End Sub
    Public Sub New(ByRef context As String)
        Initialize(context)
    End Sub
    Public Function Serialize() As String
        Dim result As String = ""
        result = Join(New String() {store1.GetValue, store2.GetValue, store3.GetValue, store4.GetValue, store5.GetValue}, ";")
        Return result
    End Function
    Public Sub New(ByRef context As String, data As String)
        Initialize(context)

        Dim parts As String()
        parts = data.Split(";")

        ' Fewer than five parts leaves the later stores at their Initialize values, so "4;9" sets
        ' only Counter1 and Counter2. An empty or non-numeric part makes CInt throw.
        If UBound(parts) >= 0 Then store1.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then store2.SetValue(CInt(parts(1)))
        If UBound(parts) >= 2 Then store3.SetValue(CInt(parts(2)))
        If UBound(parts) >= 3 Then store4.SetValue(CInt(parts(3)))
        If UBound(parts) >= 4 Then store5.SetValue(CInt(parts(4)))
    End Sub

End Class
