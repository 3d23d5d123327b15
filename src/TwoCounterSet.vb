''' <summary>
''' Holds two integer counters in BoundedCounter stores with a shared context, adds step methods for
''' the second, and saves or restores both as "first;second" text.
''' </summary>
Public Class TwoCounterSet
    Private store1, store2 As BoundedCounter

    Public Property Counter1 As Integer
        Get
            Return store1.GetValue
        End Get
        Set(value As Integer)
            store1.SetValue(value)
        End Set
    End Property


    Public Property Counter2 As Integer
        Get
            Return store2.GetValue
        End Get
        Set(value As Integer)
            store2.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' The step methods pass pls and mns unchanged to store2, with no check in this class.
    ''' </summary>
    Public Sub IncreaseCounter2(ByVal pls As Integer)
        store2.Increment(pls)
    End Sub
    Public Sub DecreaseCounter2(ByVal mns As Integer)
        store2.Decrement(mns)
    End Sub

    Private Sub Initialize(ByRef context As String)
        store1 = New BoundedCounter(context, 0, "")
        store2 = New BoundedCounter(context, 0, "")
    End Sub
    Public Sub New(ByRef context As String)
        Initialize(context)
    End Sub
    Public Function Serialize() As String
        Dim result As String = ""
        result = Join(New String() {store1.GetValue, store2.GetValue}, ";")
        Return result
    End Function
    Public Sub New(ByRef context As String, data As String)
        Initialize(context)

        Dim parts As String()
        parts = data.Split(";")

        ' Data of "6" sets only Counter1, and Counter2 keeps its Initialize value. An empty string
        ' gives one empty part, which CInt cannot convert.
        If UBound(parts) >= 0 Then store1.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then store2.SetValue(CInt(parts(1)))
    End Sub

End Class
