''' <summary>
''' Holds eight integer slots, each in its own BoundedCounter, and exposes them as six integer
''' properties and two boolean flags. Both constructors run Initialize first, so every store exists
''' before any property or Serialize call reads it. Serialize writes the eight values in store
''' order, joined by semicolons. The data constructor reads that text back by position, so the store
''' order in both must stay in step.
''' </summary>
Public Class EightCounterSet
    ''' <summary>
    ''' store5 and store6 back Flag1 and Flag2, and store7 and store8 back Counter5 and Counter6, so
    ''' from the fifth slot on the property numbers and the store numbers differ.
    ''' </summary>
    Private store1, store2, store3, store4, store5, store6, store7, store8 As BoundedCounter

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

    Public Property Flag1 As Boolean
        Get
            ' Only a stored value of exactly 1 reads as True. Values such as 0, 2 or -1, which the
            ' data constructor can load, all read as False.
            If store5.GetValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' The setter writes only 1 or 0, so a flag set through this property serializes as 1
            ' or 0.
            If value = True Then
                store5.SetValue(1)
            Else
                store5.SetValue(0)
            End If
        End Set
    End Property

    Public Property Flag2 As Boolean
        Get
            If store6.GetValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                store6.SetValue(1)
            Else
                store6.SetValue(0)
            End If
        End Set
    End Property

    Public Property Counter5 As Integer
        Get
            Counter5 = store7.GetValue
        End Get
        Set(value As Integer)
            store7.SetValue(value)
        End Set
    End Property

    Public Property Counter6 As Integer
        Get
            Counter6 = store8.GetValue
        End Get
        Set(value As Integer)
            store8.SetValue(value)
        End Set
    End Property

    Private Sub Initialize(ByRef context As String)
        store1 = New BoundedCounter(context, 0, "")
        store2 = New BoundedCounter(context, 0, "")
        store3 = New BoundedCounter(context, 0, "")
        store4 = New BoundedCounter(context, 0, "")
        store5 = New BoundedCounter(context, 0, "")
        store6 = New BoundedCounter(context, 0, "")
        store7 = New BoundedCounter(context, 0, "")
        store8 = New BoundedCounter(context, 0, "")
    End Sub
    Public Sub New(ByRef context As String)
        Initialize(context)
    End Sub
    Public Function Serialize() As String
        Dim result As String = ""
        result = Join(New String() {store1.GetValue, store2.GetValue, store3.GetValue, store4.GetValue, store5.GetValue, store6.GetValue, store7.GetValue, store8.GetValue}, ";")
        Return result
    End Function
    Public Sub New(ByRef context As String, data As String)
        Initialize(context)

        Dim parts As String()
        ' Text shaped like Serialize output, for example "5;0;2;7;1;0;3;4", splits into eight
        ' parts that fill store1 to store8 in that order.
        parts = data.Split(";")

        ' Each UBound check lets shorter text load: with "5;2" only store1 and store2 change and
        ' the rest keep their Initialize values, and parts past the eighth are ignored. An empty
        ' string still yields one empty part, and CInt throws on it, as it does on any part that
        ' is not a number.
        If UBound(parts) >= 0 Then store1.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then store2.SetValue(CInt(parts(1)))
        If UBound(parts) >= 2 Then store3.SetValue(CInt(parts(2)))
        If UBound(parts) >= 3 Then store4.SetValue(CInt(parts(3)))
        If UBound(parts) >= 4 Then store5.SetValue(CInt(parts(4)))
        If UBound(parts) >= 5 Then store6.SetValue(CInt(parts(5)))
        If UBound(parts) >= 6 Then store7.SetValue(CInt(parts(6)))
        If UBound(parts) >= 7 Then store8.SetValue(CInt(parts(7)))
    End Sub

End Class
