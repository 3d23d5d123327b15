''' <summary>
''' Holds six integer tallies in BoundedCounter stores and moves them in and out of a
''' semicolon-separated line. Initialize builds all six with the same context, and both constructors
''' call it first so no property meets an unset store. Serialize lists the stores in order from one
''' to six, and the data constructor reads the parts back in that order.
''' </summary>
Public Class SixTallySet
    Private store1, store2, store3, store4, store5, store6 As BoundedCounter

    Public Property Tally1 As Integer
        Get
            ' The getter returns whatever store1.GetValue gives; no conversion or check happens in
            ' this class.
            Tally1 = store1.GetValue
        End Get
        Set(value As Integer)
            store1.SetValue(value)
        End Set
    End Property

    Public Property Tally2 As Integer
        Get
            Tally2 = store2.GetValue
        End Get
        Set(value As Integer)
            store2.SetValue(value)
        End Set
    End Property

    Public Property Tally3 As Integer
        Get
            Tally3 = store3.GetValue
        End Get
        Set(value As Integer)
            store3.SetValue(value)
        End Set
    End Property

    Public Property Tally4 As Integer
        Get
            Tally4 = store4.GetValue
        End Get
        Set(value As Integer)
            store4.SetValue(value)
        End Set
    End Property

    Public Property Tally5 As Integer
        Get
            Tally5 = store5.GetValue
        End Get
        Set(value As Integer)
            store5.SetValue(value)
        End Set
    End Property

    Public Property Tally6 As Integer
        Get
            Tally6 = store6.GetValue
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
        result = Join(New String() {store1.GetValue, store2.GetValue, store3.GetValue, store4.GetValue, store5.GetValue, store6.GetValue}, ";")
        Return result
    End Function
    Public Sub New(ByRef context As String, data As String)
        Initialize(context)

        Dim parts As String()
        ' A line such as "2;0;0;5;1;9" splits into six parts that match Tally1 to Tally6.
        parts = data.Split(";")

        ' Each guard skips a store when the text has run out of parts. A failing CInt stops the
        ' constructor part-way, with the earlier stores already set.
        If UBound(parts) >= 0 Then store1.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then store2.SetValue(CInt(parts(1)))
        If UBound(parts) >= 2 Then store3.SetValue(CInt(parts(2)))
        If UBound(parts) >= 3 Then store4.SetValue(CInt(parts(3)))
        If UBound(parts) >= 4 Then store5.SetValue(CInt(parts(4)))
        If UBound(parts) >= 5 Then store6.SetValue(CInt(parts(5)))
    End Sub
End Class
