Partial Public Class OptionSet

    ''' <summary>
    ''' Columns 0 to 6 of the row feed these seven numbers.
    ''' </summary>
    Private _intValue1 As BoundedCounter
    ''' <summary>
    ''' _intValue2 through _intValue7 take columns 1 to 6 in declaration order, so _intValue7 holds
    ''' column 6, the last numeric column before the flags.
    ''' </summary>
    Private _intValue2 As BoundedCounter
    Private _intValue3 As BoundedCounter
    Private _intValue4 As BoundedCounter
    Private _intValue5 As BoundedCounter
    Private _intValue6 As BoundedCounter
    Private _intValue7 As BoundedCounter
    ''' <summary>
    ''' Columns 7 to 21 feed these fifteen flags, so a row needs at least 22 fields.
    ''' </summary>
    Private _flag1 As BoundedCounter
    ''' <summary>
    ''' _flag2 holds column 8, and each later flag takes the next column in turn, ending with
    ''' _flag15 at column 21.
    ''' </summary>
    Private _flag2 As BoundedCounter
    Private _flag3 As BoundedCounter
    Private _flag4 As BoundedCounter
    Private _flag5 As BoundedCounter
    Private _flag6 As BoundedCounter
    Private _flag7 As BoundedCounter
    Private _flag8 As BoundedCounter
    Private _flag9 As BoundedCounter
    Private _flag10 As BoundedCounter
    Private _flag11 As BoundedCounter
    Private _flag12 As BoundedCounter
    Private _flag13 As BoundedCounter
    Private _flag14 As BoundedCounter
    Private _flag15 As BoundedCounter

    ''' <summary>
    ''' Builds a new BoundedCounter for every one of the 22 fields, each with the same key and the
    ''' same 0 and empty-string arguments. It replaces the objects instead of resetting them. A
    ''' second LoadCsv therefore keeps no value from the first row, even in a counter whose column
    ''' the new row lacks: such a counter stays a fresh one.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        _intValue1 = New BoundedCounter(key, 0, "")
        _intValue2 = New BoundedCounter(key, 0, "")
        _intValue3 = New BoundedCounter(key, 0, "")
        _intValue4 = New BoundedCounter(key, 0, "")
        _intValue5 = New BoundedCounter(key, 0, "")
        _intValue6 = New BoundedCounter(key, 0, "")
        _intValue7 = New BoundedCounter(key, 0, "")
        ' The fifteen flag counters are built exactly like the seven numeric ones; only their
        ' getters treat them differently.
        _flag1 = New BoundedCounter(key, 0, "")
        _flag2 = New BoundedCounter(key, 0, "")
        _flag3 = New BoundedCounter(key, 0, "")
        _flag4 = New BoundedCounter(key, 0, "")
        _flag5 = New BoundedCounter(key, 0, "")
        _flag6 = New BoundedCounter(key, 0, "")
        _flag7 = New BoundedCounter(key, 0, "")
        _flag8 = New BoundedCounter(key, 0, "")
        _flag9 = New BoundedCounter(key, 0, "")
        _flag10 = New BoundedCounter(key, 0, "")
        _flag11 = New BoundedCounter(key, 0, "")
        _flag12 = New BoundedCounter(key, 0, "")
        _flag13 = New BoundedCounter(key, 0, "")
        _flag14 = New BoundedCounter(key, 0, "")
        _flag15 = New BoundedCounter(key, 0, "")
    End Sub

    ''' <summary>
    ''' Loads one row of seven numbers followed by fifteen flag columns, in the field order declared
    ''' above.
    ''' </summary>
    Public Sub LoadCsv(ByVal line As String)
        ' The key is a local literal, so every load passes the identical key to all 22 counters.
        Dim key As String = "体験版　僕は王国行政官プラス"
        ' InitializeCounters receives the same constant key as the other loaders. It runs before any SetValue
        ' below.
        InitializeCounters(key)
        ' A row with fewer than 22 fields throws IndexOutOfRangeException partway through. The
        ' counters before the missing column have already been set by then. A non-numeric field
        ' fails in CInt the same way.
        Dim list As String() = line.Split(","c)
        ' Split on a bare comma does no quote handling, so a quoted field that contains a comma
        ' shifts every later column by one. CInt rounds text with a fraction to the nearest
        ' integer, ties to even: "2.5" becomes 2 and "3.5" becomes 4. An empty field throws
        ' InvalidCastException.
        _intValue1.SetValue(CInt(list(0)))
        _intValue2.SetValue(CInt(list(1)))
        _intValue3.SetValue(CInt(list(2)))
        _intValue4.SetValue(CInt(list(3)))
        _intValue5.SetValue(CInt(list(4)))
        _intValue6.SetValue(CInt(list(5)))
        _intValue7.SetValue(CInt(list(6)))
        ' Flags are stored as plain integers here; only the getters below read them as yes/no.
        _flag1.SetValue(CInt(list(7)))
        _flag2.SetValue(CInt(list(8)))
        _flag3.SetValue(CInt(list(9)))
        _flag4.SetValue(CInt(list(10)))
        _flag5.SetValue(CInt(list(11)))
        _flag6.SetValue(CInt(list(12)))
        _flag7.SetValue(CInt(list(13)))
        _flag8.SetValue(CInt(list(14)))
        _flag9.SetValue(CInt(list(15)))
        _flag10.SetValue(CInt(list(16)))
        _flag11.SetValue(CInt(list(17)))
        _flag12.SetValue(CInt(list(18)))
        _flag13.SetValue(CInt(list(19)))
        _flag14.SetValue(CInt(list(20)))
        ' Column 21 is the last one read. Fields after it are split off but ignored, so a row of
        ' 25 fields loads the same as its first 22.
        _flag15.SetValue(CInt(list(21)))
    End Sub

    ''' <summary>
    ''' Each numeric getter reads its counter at call time and converts the result with CInt, so it
    ''' reflects the row loaded most recently by LoadCsv.
    ''' </summary>
    Public ReadOnly Property IntValue1 As Integer
        Get
            Return CInt(_intValue1.GetValue())
        End Get
    End Property

    Public ReadOnly Property IntValue2 As Integer
        Get
            Return CInt(_intValue2.GetValue())
        End Get
    End Property

    Public ReadOnly Property IntValue3 As Integer
        Get
            Return CInt(_intValue3.GetValue())
        End Get
    End Property

    Public ReadOnly Property IntValue4 As Integer
        Get
            Return CInt(_intValue4.GetValue())
        End Get
    End Property

    Public ReadOnly Property IntValue5 As Integer
        Get
            Return CInt(_intValue5.GetValue())
        End Get
    End Property

    Public ReadOnly Property IntValue6 As Integer
        Get
            Return CInt(_intValue6.GetValue())
        End Get
    End Property

    ''' <summary>
    ''' IntValue7 returns the value parsed from column 6, which sits just before the flag block
    ''' starting at column 7.
    ''' </summary>
    Public ReadOnly Property IntValue7 As Integer
        Get
            Return CInt(_intValue7.GetValue())
        End Get
    End Property

    ''' <summary>
    ''' Only a stored value of exactly 1 reads as True. Values 0, 2 and -1 all read as False, and
    ''' every flag getter below uses this same rule.
    ''' </summary>
    Public ReadOnly Property Flag1 As Boolean
        Get
            If _flag1.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag2 As Boolean
        Get
            If _flag2.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag3 As Boolean
        Get
            If _flag3.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag4 As Boolean
        Get
            If _flag4.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag5 As Boolean
        Get
            If _flag5.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag6 As Boolean
        Get
            If _flag6.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag7 As Boolean
        Get
            If _flag7.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Flag8 reads the counter filled from column 14, the middle of the fifteen flag columns 7 to
    ''' 21.
    ''' </summary>
    Public ReadOnly Property Flag8 As Boolean
        Get
            If _flag8.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag9 As Boolean
        Get
            If _flag9.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag10 As Boolean
        Get
            If _flag10.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag11 As Boolean
        Get
            If _flag11.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag12 As Boolean
        Get
            If _flag12.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag13 As Boolean
        Get
            If _flag13.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag14 As Boolean
        Get
            If _flag14.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag15 As Boolean
        Get
            ' Flag15 reads the counter filled from column 21, the final field LoadCsv consumes, so
            ' it is the last value set during a complete load.
            If _flag15.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

End Class
