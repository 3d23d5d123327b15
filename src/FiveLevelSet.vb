''' <summary>
''' Stores five integer levels, each in its own BoundedCounter, and converts them to and from one
''' semicolon-separated line. Initialize creates all five stores with the caller's context. Both
''' constructors call it before anything else, so no store is Nothing when a property runs, and the
''' properties only pass values to and from the stores.
''' </summary>
Public Class FiveLevelSet
    Private store1, store2, store3, store4, store5 As BoundedCounter

    Public Property Level1 As Integer
        Get
            Level1 = store1.GetValue
        End Get
        Set(value As Integer)
            store1.SetValue(value)
        End Set
    End Property

    Public Property Level2 As Integer
        Get
            Level2 = store2.GetValue
        End Get
        Set(value As Integer)
            store2.SetValue(value)
        End Set
    End Property

    Public Property Level3 As Integer
        Get
            Level3 = store3.GetValue
        End Get
        Set(value As Integer)
            store3.SetValue(value)
        End Set
    End Property

    Public Property Level4 As Integer
        Get
            Level4 = store4.GetValue
        End Get
        Set(value As Integer)
            store4.SetValue(value)
        End Set
    End Property

    Public Property Level5 As Integer
        Get
            Level5 = store5.GetValue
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
        ' Each Integer from GetValue becomes a string in the array, so levels of 1, 2, 3, 4 and 5
        ' give "1;2;3;4;5".
        result = Join(New String() {store1.GetValue, store2.GetValue, store3.GetValue, store4.GetValue, store5.GetValue}, ";")
        Return result
    End Function
    Public Sub New(ByRef context As String, data As String)
        Initialize(context)

        Dim parts As String()
        parts = data.Split(";")

        ' Parts map by position to Level1 through Level5. Missing trailing parts leave those
        ' levels as Initialize left them, and CInt throws on a part that is not a number.
        If UBound(parts) >= 0 Then store1.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then store2.SetValue(CInt(parts(1)))
        If UBound(parts) >= 2 Then store3.SetValue(CInt(parts(2)))
        If UBound(parts) >= 3 Then store4.SetValue(CInt(parts(3)))
        If UBound(parts) >= 4 Then store5.SetValue(CInt(parts(4)))
    End Sub
End Class
