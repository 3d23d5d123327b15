''' <summary>
''' Reads one comma-separated save string of sixteen fields into fifteen counter objects and one
''' text label, and exposes them through read-only properties. ParseSaveData is the only way values
''' get in: it first builds fresh counters with a fixed key, then assigns each field by position.
''' Field 1 is kept as text and every other field goes through CInt. The class has no serializer,
''' unlike the semicolon-based blocks, so this data is only read.
''' </summary>
Public Class SaveRecord

    ''' <summary>
    ''' Before ParseSaveData runs, all counter fields are Nothing, so reading any Slot property then
    ''' raises a NullReferenceException.
    ''' </summary>
    Private _slot0 As BoundedCounter
    Private _label As String
    Private _slot2 As BoundedCounter
    Private _slot3 As BoundedCounter
    Private _slot4 As BoundedCounter
    Private _slot5 As BoundedCounter
    Private _slot6 As BoundedCounter
    Private _slot7 As BoundedCounter
    Private _slot8 As BoundedCounter
    Private _slot9 As BoundedCounter
    Private _slot10 As BoundedCounter
    Private _slot11 As BoundedCounter
    Private _slot12 As BoundedCounter
    Private _slot13 As BoundedCounter
    Private _slot14 As BoundedCounter
    Private _slot15 As BoundedCounter

    Public Sub ParseSaveData(ByVal saveData As String)
        ' The key is a fixed literal here, not a caller argument, so every SaveRecord builds its
        ' counters with the same key.
        Dim key As String = "体験版　僕は王国行政官プラス"
        ' Runs on every call and replaces the existing counters, so a second parse discards all
        ' values from the first.
        InitializeCounters(key)
        ' Fields are separated by commas, not semicolons. The string must contain at least sixteen
        ' fields, or indexing raises an exception partway through, after the earlier fields have
        ' already been stored. Fields beyond the sixteenth are ignored.
        Dim fields As String() = saveData.Split(","c)
        _slot0.SetValue(CInt(fields(0)))
        ' The only field stored without CInt, so it may hold any text without a comma. An empty
        ' value gives an empty Label.
        _label = fields(1)
        ' Each numeric field must be text that CInt accepts. A blank or non-numeric field raises
        ' an exception and leaves the rest unparsed.
        _slot2.SetValue(CInt(fields(2)))
        _slot3.SetValue(CInt(fields(3)))
        _slot4.SetValue(CInt(fields(4)))
        _slot5.SetValue(CInt(fields(5)))
        _slot6.SetValue(CInt(fields(6)))
        _slot7.SetValue(CInt(fields(7)))
        _slot8.SetValue(CInt(fields(8)))
        _slot9.SetValue(CInt(fields(9)))
        _slot10.SetValue(CInt(fields(10)))
        _slot11.SetValue(CInt(fields(11)))
        _slot12.SetValue(CInt(fields(12)))
        _slot13.SetValue(CInt(fields(13)))
        _slot14.SetValue(CInt(fields(14)))
        _slot15.SetValue(CInt(fields(15)))
    End Sub

    Public ReadOnly Property Slot0() As Integer
        Get
            Return CInt(_slot0.GetValue())
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing until ParseSaveData has run.
    ''' </summary>
    Public ReadOnly Property Label() As String
        Get
            Return _label
        End Get
    End Property

    Public ReadOnly Property Slot2() As Integer
        Get
            Return CInt(_slot2.GetValue())
        End Get
    End Property

    Public ReadOnly Property Slot3() As Integer
        Get
            Return CInt(_slot3.GetValue())
        End Get
    End Property

    Public ReadOnly Property Slot4() As Integer
        Get
            Return CInt(_slot4.GetValue())
        End Get
    End Property

    Public ReadOnly Property Slot5() As Integer
        Get
            Return CInt(_slot5.GetValue())
        End Get
    End Property

    Public ReadOnly Property Slot6() As Integer
        Get
            Return CInt(_slot6.GetValue())
        End Get
    End Property

    Public ReadOnly Property Slot7() As Integer
        Get
            Return CInt(_slot7.GetValue())
        End Get
    End Property

    Public ReadOnly Property Slot8() As Integer
        Get
            Return CInt(_slot8.GetValue())
        End Get
    End Property

    Public ReadOnly Property Slot9() As Integer
        Get
            Return CInt(_slot9.GetValue())
        End Get
    End Property

    Public ReadOnly Property Slot10() As Integer
        Get
            Return CInt(_slot10.GetValue())
        End Get
    End Property

    Public ReadOnly Property Slot11() As Integer
        Get
            Return CInt(_slot11.GetValue())
        End Get
    End Property

    Public ReadOnly Property Slot12() As Integer
        Get
            Return CInt(_slot12.GetValue())
        End Get
    End Property

    Public ReadOnly Property Slot13() As Integer
        Get
            Return CInt(_slot13.GetValue())
        End Get
    End Property

    Public ReadOnly Property Slot14() As Integer
        Get
            Return CInt(_slot14.GetValue())
        End Get
    End Property

    Public ReadOnly Property Slot15() As Integer
        Get
            Return CInt(_slot15.GetValue())
        End Get
    End Property

    ''' <summary>
    ''' Creates fifteen counters and skips position 1, which is the plain-string label.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        _slot0 = New BoundedCounter(key, 0, "")
        _slot2 = New BoundedCounter(key, 0, "")
        _slot3 = New BoundedCounter(key, 0, "")
        _slot4 = New BoundedCounter(key, 0, "")
        _slot5 = New BoundedCounter(key, 0, "")
        _slot6 = New BoundedCounter(key, 0, "")
        _slot7 = New BoundedCounter(key, 0, "")
        _slot8 = New BoundedCounter(key, 0, "")
        _slot9 = New BoundedCounter(key, 0, "")
        _slot10 = New BoundedCounter(key, 0, "")
        _slot11 = New BoundedCounter(key, 0, "")
        _slot12 = New BoundedCounter(key, 0, "")
        _slot13 = New BoundedCounter(key, 0, "")
        _slot14 = New BoundedCounter(key, 0, "")
        _slot15 = New BoundedCounter(key, 0, "")
    End Sub

End Class
