''' <summary>
''' Holds four values in BoundedCounter stores: two integer counters, a boolean flag kept as 1 or 0
''' in store3, and a fourth counter given a MaxValue of 9999 when it is created. Step methods adjust
''' the second and fourth counters. Initialize runs first in both constructors, so MaxValue is in
''' place before any text is loaded. Serialize and the data constructor share one
''' semicolon-separated order.
''' </summary>
Public Class FourCounterSet
    Private store1, store2, store3, store4 As BoundedCounter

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

    Public Sub IncreaseCounter2(ByVal pls As Integer)
        store2.Increment(pls)
    End Sub
    Public Sub DecreaseCounter2(ByVal mns As Integer)
        store2.Decrement(mns)
    End Sub


    Public Property Flag As Boolean
        Get
            ' Only exactly 1 reads as True, so a value such as 5 loaded from text reads as False.
            If store3.GetValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                store3.SetValue(1)
            Else
                store3.SetValue(0)
            End If
        End Set
    End Property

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



    Private Sub Initialize(ByRef context As String)
        store1 = New BoundedCounter(context, 0, "")
        store2 = New BoundedCounter(context, 0, "")
        store3 = New BoundedCounter(context, 0, "")
        store4 = New BoundedCounter(context, 0, "")
        ' Setting this before either constructor writes any value means store4 already carries its
        ' MaxValue when the fourth part is loaded.
        store4.MaxValue = 9999
    End Sub
    Public Sub New(ByRef context As String)
        Initialize(context)
    End Sub
    Public Function Serialize() As String
        Dim result As String = ""
        result = Join(New String() {store1.GetValue, store2.GetValue, store3.GetValue, store4.GetValue}, ";")
        Return result
    End Function
    Public Sub New(ByRef context As String, data As String)
        Initialize(context)

        Dim parts As String()
        parts = data.Split(";")

        ' A string like "3;10;1;250" restores Counter1, Counter2, Flag as True, and then Counter4
        ' in turn. Fewer parts leave the later stores unchanged.
        If UBound(parts) >= 0 Then store1.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then store2.SetValue(CInt(parts(1)))
        If UBound(parts) >= 2 Then store3.SetValue(CInt(parts(2)))
        If UBound(parts) >= 3 Then store4.SetValue(CInt(parts(3)))
    End Sub

End Class
