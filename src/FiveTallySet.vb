' Keeps five integer tallies, one BoundedCounter each, all created with the same context string.
' The tally properties read and write those stores directly. Serialize and the data constructor
' turn the five values into and out of a semicolon-joined line in store order. Both constructors
' call Initialize first, which every other member relies on.
Partial Public Class FiveTallySet
    Private store1, store2, store3, store4, store5 As BoundedCounter

    Public Property Tally1 As Integer
        Get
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

    ''' <summary>
    ''' The context arrives ByRef and is handed to each BoundedCounter as it is; this class never
    ''' assigns to it.
    ''' </summary>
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
        ' Serialize output such as "0;12;0;3;8" splits back into five parts in the same order.
        parts = data.Split(";")

        ' Parts beyond the fifth are ignored and missing ones keep their Initialize values. An
        ' empty data string still gives one empty part, which CInt cannot convert.
        If UBound(parts) >= 0 Then store1.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then store2.SetValue(CInt(parts(1)))
        If UBound(parts) >= 2 Then store3.SetValue(CInt(parts(2)))
        If UBound(parts) >= 3 Then store4.SetValue(CInt(parts(3)))
        If UBound(parts) >= 4 Then store5.SetValue(CInt(parts(4)))
    End Sub
End Class
