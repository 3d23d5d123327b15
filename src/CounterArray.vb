''' <summary>
''' Holds three named values and twenty indexed slots, each kept in its own BoundedCounter and
''' exposed as plain integers through properties, a default indexer and ToArray. Both constructors
''' build every counter through InitializeCounters with the caller's line string. The second
''' constructor then overwrites counters from a semicolon-separated list. ToText writes the values
''' back in the same order, A, B, C and then slots 0 to 19, so its output can be fed to the second
''' constructor to rebuild the same values.
''' </summary>
Public Class CounterArray
    Private _valueA As BoundedCounter
    Private _valueB As BoundedCounter
    Private _valueC As BoundedCounter
    Private _items As BoundedCounter()

    Public Property ValueA As Integer
        Get
            Return CInt(_valueA.GetValue())
        End Get
        Set(ByVal value As Integer)
            _valueA.SetValue(value)
        End Set
    End Property

    Public Property ValueB As Integer
        Get
            Return CInt(_valueB.GetValue())
        End Get
        Set(ByVal value As Integer)
            _valueB.SetValue(value)
        End Set
    End Property

    Public Property ValueC As Integer
        Get
            Return CInt(_valueC.GetValue())
        End Get
        Set(ByVal value As Integer)
            _valueC.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Default indexer, so callers can write obj(3). IDs of 20 or more read as 0, and writes to
    ''' them are ignored, which keeps access inside the twenty slots.
    ''' </summary>
    Default Public Property Arms(ByVal ArmsTypeID As Integer) As Integer
        Get
            Dim ret As Integer = 0
            If ArmsTypeID < 20 Then
                ret = CInt(_items(ArmsTypeID).GetValue())
            End If
            Return ret
        End Get
        Set(value As Integer)
            If ArmsTypeID < 20 Then
                _items(ArmsTypeID).SetValue(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' IDs of 20 or more are ignored, as in the indexer, and the amount is passed unchanged to the
    ''' slot's counter.
    ''' </summary>
    Public Sub IncreaseItem(ByVal ArmsTypeID As Integer, ByVal value As Integer)
        If ArmsTypeID < 20 Then
            _items(ArmsTypeID).Decrement(value)
        End If
    End Sub

    Public Function ToArray() As Integer()
        ' _items.Count is the array length, 20 after ReDim _items(19). VB array bounds are upper
        ' indexes, which is why one is subtracted.
        Dim ret(_items.Count - 1) As Integer

        For i = 0 To _items.Count - 1
            ret(i) = CInt(_items(i).GetValue())
        Next
        Return ret
    End Function

#Region "Save"
    ''' <summary>
    ''' Creates fresh counters for the three values and all twenty slots with the same arguments,
    ''' replacing any earlier ones.
    ''' </summary>
    Private Sub InitializeCounters(ByRef line As String)
        _valueA = New BoundedCounter(line, 0, "")
        _valueB = New BoundedCounter(line, 0, "")
        _valueC = New BoundedCounter(line, 0, "")

        _items(0) = New BoundedCounter(line, 0, "")
        _items(1) = New BoundedCounter(line, 0, "")
        _items(2) = New BoundedCounter(line, 0, "")
        _items(3) = New BoundedCounter(line, 0, "")
        _items(4) = New BoundedCounter(line, 0, "")
        _items(5) = New BoundedCounter(line, 0, "")
        _items(6) = New BoundedCounter(line, 0, "")
        _items(7) = New BoundedCounter(line, 0, "")
        _items(8) = New BoundedCounter(line, 0, "")
        _items(9) = New BoundedCounter(line, 0, "")
        _items(10) = New BoundedCounter(line, 0, "")
        _items(11) = New BoundedCounter(line, 0, "")
        _items(12) = New BoundedCounter(line, 0, "")
        _items(13) = New BoundedCounter(line, 0, "")
        _items(14) = New BoundedCounter(line, 0, "")
        _items(15) = New BoundedCounter(line, 0, "")
        _items(16) = New BoundedCounter(line, 0, "")
        _items(17) = New BoundedCounter(line, 0, "")
        _items(18) = New BoundedCounter(line, 0, "")
        _items(19) = New BoundedCounter(line, 0, "")
    End Sub
    Public Sub New(ByRef line As String)
        ' ReDim must come first because InitializeCounters assigns into _items(0) to _items(19).
        ' Without the 20-element array, those assignments would throw NullReferenceException.
        ReDim _items(19)
        InitializeCounters(line)
    End Sub
    Public Function ToText() As String
        ' The order here, A, B, C and then slots 0 to 19, matches the list indexes the second
        ' constructor reads, so all 23 values round-trip.
        Return Join(New String() {CStr(_valueA.GetValue()), CStr(_valueB.GetValue()), CStr(_valueC.GetValue()), _
                           CStr(_items(0).GetValue()), CStr(_items(1).GetValue()), CStr(_items(2).GetValue()), CStr(_items(3).GetValue()), CStr(_items(4).GetValue()), _
                           CStr(_items(5).GetValue()), CStr(_items(6).GetValue()), CStr(_items(7).GetValue()), CStr(_items(8).GetValue()), CStr(_items(9).GetValue()), _
                           CStr(_items(10).GetValue()), CStr(_items(11).GetValue()), CStr(_items(12).GetValue()), CStr(_items(13).GetValue()), CStr(_items(14).GetValue()), _
                           CStr(_items(15).GetValue()), CStr(_items(16).GetValue()), CStr(_items(17).GetValue()), CStr(_items(18).GetValue()), CStr(_items(19).GetValue())}, ";")
    End Function
    Public Sub New(ByRef line As String, ByVal listPropatyObjectModelID As String)
        ' Same order as the one-argument constructor, so every counter exists before the SetValue
        ' calls below.
        ReDim _items(19)
        InitializeCounters(line)
        ' Each field is guarded by the list's upper bound, so a short list fills only its leading
        ' fields and the rest keep their initial values. For example, "5;7;9;1" has upper bound 3
        ' and sets A=5, B=7, C=9 and slot 0 to 1. Fields past index 22 are ignored, and CInt
        ' throws on non-numeric text.
        Dim list As String() = listPropatyObjectModelID.Split(";"c)
        If UBound(list) >= 0 Then _valueA.SetValue(CInt(list(0)))
        If UBound(list) >= 1 Then _valueB.SetValue(CInt(list(1)))
        If UBound(list) >= 2 Then _valueC.SetValue(CInt(list(2)))

        ' List index 3 maps to slot 0, an offset of three for the named values, up to list index
        ' 22 for slot 19.
        If UBound(list) >= 3 Then _items(0).SetValue(CInt(list(3)))
        If UBound(list) >= 4 Then _items(1).SetValue(CInt(list(4)))
        If UBound(list) >= 5 Then _items(2).SetValue(CInt(list(5)))
        If UBound(list) >= 6 Then _items(3).SetValue(CInt(list(6)))
        If UBound(list) >= 7 Then _items(4).SetValue(CInt(list(7)))

        If UBound(list) >= 8 Then _items(5).SetValue(CInt(list(8)))
        If UBound(list) >= 9 Then _items(6).SetValue(CInt(list(9)))
        If UBound(list) >= 10 Then _items(7).SetValue(CInt(list(10)))
        If UBound(list) >= 11 Then _items(8).SetValue(CInt(list(11)))
        If UBound(list) >= 12 Then _items(9).SetValue(CInt(list(12)))

        If UBound(list) >= 13 Then _items(10).SetValue(CInt(list(13)))
        If UBound(list) >= 14 Then _items(11).SetValue(CInt(list(14)))
        If UBound(list) >= 15 Then _items(12).SetValue(CInt(list(15)))
        If UBound(list) >= 16 Then _items(13).SetValue(CInt(list(16)))
        If UBound(list) >= 17 Then _items(14).SetValue(CInt(list(17)))

        If UBound(list) >= 18 Then _items(15).SetValue(CInt(list(18)))
        If UBound(list) >= 19 Then _items(16).SetValue(CInt(list(19)))
        If UBound(list) >= 20 Then _items(17).SetValue(CInt(list(20)))
        If UBound(list) >= 21 Then _items(18).SetValue(CInt(list(21)))
        If UBound(list) >= 22 Then _items(19).SetValue(CInt(list(22)))

    End Sub
#End Region
End Class
