''' <summary>
''' Keeps three integer counters in BoundedCounter stores that share one context, with increase and
''' decrease methods for the second and third. Serialize joins the three values with semicolons. The
''' data constructor calls Initialize and then refills the stores from the parts in the same order.
''' </summary>
Public Class ThreeCounterSet
    Private store1, store2, store3 As BoundedCounter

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
    ''' Each step method hands its amount unchanged to the matching store's Increment or Decrement.
    ''' </summary>
    Public Sub IncreaseCounter2(ByVal pls As Integer)
        store2.Increment(pls)
    End Sub
    Public Sub DecreaseCounter2(ByVal mns As Integer)
        store2.Decrement(mns)
    End Sub

    Public Property Counter3 As Integer
        Get
            Return store3.GetValue
        End Get
        Set(value As Integer)
            store3.SetValue(value)
        End Set
    End Property
    Public Sub IncreaseCounter3(ByVal pls As Integer)
        store3.Increment(pls)
    End Sub
    Public Sub DecreaseCounter3(ByVal mns As Integer)
        store3.Decrement(mns)
    End Sub

    Private Sub Initialize(ByRef context As String)
        store1 = New BoundedCounter(context, 0, "")
        store2 = New BoundedCounter(context, 0, "")
        store3 = New BoundedCounter(context, 0, "")
    End Sub
    Public Sub New(ByRef context As String)
        Initialize(context)
    End Sub
    Public Function Serialize() As String
        Dim result As String = ""
        result = Join(New String() {store1.GetValue, store2.GetValue, store3.GetValue}, ";")
        Return result
    End Function
    Public Sub New(ByRef context As String, data As String)
        Initialize(context)

        Dim parts As String()
        parts = data.Split(";")

        ' "7;1;3" loads 7, 1 and 3 into the three stores in order. Shorter text leaves the
        ' remaining stores as Initialize made them, and empty or non-numeric parts make CInt
        ' throw.
        If UBound(parts) >= 0 Then store1.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then store2.SetValue(CInt(parts(1)))
        If UBound(parts) >= 2 Then store3.SetValue(CInt(parts(2)))
    End Sub

End Class
