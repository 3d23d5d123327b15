''' <summary>
''' Keeps seven integer counters in separate BoundedCounter objects that share the caller's context,
''' with step methods only for the seventh. The properties pass values straight through to their
''' stores, and Serialize joins all seven with semicolons in store order. The data constructor first
''' calls Initialize so every store exists, then overwrites stores from the parsed parts by
''' position. Adding or reordering a counter therefore means changing Initialize, Serialize and this
''' constructor together.
''' </summary>
Public Class SevenCounterSet
    Private store1, store2, store3, store4, store5, store6, store7 As BoundedCounter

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

    Public Property Counter7 As Integer
        Get
            Counter7 = store7.GetValue
        End Get
        Set(value As Integer)
            store7.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' pls goes to store7.Increment unchanged; this class makes no check on its sign or size.
    ''' </summary>
    Public Sub IncreaseCounter7(ByVal pls As Integer)
        store7.Increment(pls)
    End Sub
    ''' <summary>
    ''' This is the same pass-through as IncreaseCounter7, with the amount given to Decrement.
    ''' </summary>
    Public Sub DecreaseCounter7(ByVal mns As Integer)
        store7.Decrement(mns)
    End Sub

    Private Sub Initialize(ByRef context As String)
        store1 = New BoundedCounter(context, 0, "")
        store2 = New BoundedCounter(context, 0, "")
        store3 = New BoundedCounter(context, 0, "")
        store4 = New BoundedCounter(context, 0, "")
        store5 = New BoundedCounter(context, 0, "")
        store6 = New BoundedCounter(context, 0, "")
        store7 = New BoundedCounter(context, 0, "")
    End Sub
    Public Sub New(ByRef context As String)
        Initialize(context)
    End Sub
    Public Function Serialize() As String
        Dim result As String = ""
        result = Join(New String() {store1.GetValue, store2.GetValue, store3.GetValue, store4.GetValue, store5.GetValue, store6.GetValue, store7.GetValue}, ";")
        Return result
    End Function
    Public Sub New(ByRef context As String, data As String)
        Initialize(context)

        Dim parts As String()
        ' For "1;2;3;4;5;6;7", each part fills the store of the same number, store1 through
        ' store7.
        parts = data.Split(";")

        ' Text with fewer than seven parts updates only the leading stores, and the others keep
        ' their Initialize values. CInt throws on empty or non-numeric parts, including the single
        ' empty part that empty data produces.
        If UBound(parts) >= 0 Then store1.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then store2.SetValue(CInt(parts(1)))
        If UBound(parts) >= 2 Then store3.SetValue(CInt(parts(2)))
        If UBound(parts) >= 3 Then store4.SetValue(CInt(parts(3)))
        If UBound(parts) >= 4 Then store5.SetValue(CInt(parts(4)))
        If UBound(parts) >= 5 Then store6.SetValue(CInt(parts(5)))
        If UBound(parts) >= 6 Then store7.SetValue(CInt(parts(6)))
    End Sub

End Class
