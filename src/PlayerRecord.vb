''' <summary>
''' Turns delimited text into record objects whose numeric fields are held in BoundedCounter
''' instances rather than plain integers; only the text field is stored as a String. PlayerRecord,
''' UnitRecord and ItemRecord each parse one comma-separated line in Load. Load builds fresh
''' counters from a fixed key string and then fills them by field position. Their getters convert
''' each counter back with CInt, and a flag field reads as Boolean True only when its counter equals
''' 1. StatsRecord takes its key from the caller, reads and writes semicolon-separated text through
''' its second constructor and ToSaveString, and is the only record with setters. Load or a
''' constructor must run before any getter, because each counter field stays Nothing until
''' InitializeCounters assigns it, and reading it earlier throws NullReferenceException.
''' </summary>
Public Class PlayerRecord
    Private firstValueCounter As BoundedCounter
    ''' <summary>
    ''' The one field kept as a raw string, copied unconverted from field 1. Because Load splits on
    ''' commas without any quoting, the label itself can never contain a comma.
    ''' </summary>
    Private labelText As String
    Private thirdValueCounter As BoundedCounter
    Private fourthValueCounter As BoundedCounter

    ''' <summary>
    ''' Expects at least four comma-separated fields: numbers at positions 0, 2 and 3, and free text
    ''' at 1. For example, "7,Guard,3,12" passes 7, 3 and 12 to the three counters' SetValue and
    ''' stores "Guard" as the label. Fewer fields throw IndexOutOfRangeException and extra fields
    ''' are ignored. A non-numeric entry at a number position makes CInt throw InvalidCastException.
    ''' </summary>
    Public Sub Load(ByVal data As String)
        Dim parts() As String
        ' The key is fixed text here, and the same literal appears in UnitRecord and ItemRecord;
        ' StatsRecord instead receives its key from the caller.
        Dim key As String = "体験版　僕は王国行政官プラス"
        ' Runs before the split so every counter exists when SetValue is called. A second Load
        ' discards the earlier counters, so if parsing then fails partway, the old values are
        ' already gone and only the fields read before the failure hold new data.
        InitializeCounters(key)
        parts = data.Split(","c)
        firstValueCounter.SetValue(CInt(parts(0)))
        labelText = parts(1)
        thirdValueCounter.SetValue(CInt(parts(2)))
        fourthValueCounter.SetValue(CInt(parts(3)))
    End Sub

    Public ReadOnly Property FirstValue() As Integer
        Get
            Return CInt(firstValueCounter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Label() As String
        Get
            Return labelText
        End Get
    End Property

    Public ReadOnly Property ThirdValue() As Integer
        Get
            Return CInt(thirdValueCounter.GetValue())
        End Get
    End Property

    Public ReadOnly Property FourthValue() As Integer
        Get
            Return CInt(fourthValueCounter.GetValue())
        End Get
    End Property

    ''' <summary>
    ''' All three counters get the key passed from Load, plus the same 0 and empty-string arguments.
    ''' labelText is not reset here, so it keeps its previous text until Load reaches field 1.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        firstValueCounter = New BoundedCounter(key, 0, "")
        thirdValueCounter = New BoundedCounter(key, 0, "")
        fourthValueCounter = New BoundedCounter(key, 0, "")
    End Sub
End Class

''' <summary>
''' Follows the same parsing scheme as PlayerRecord, but with six comma-separated fields: numbers at
''' 0 and 2, text at 1, and three flag fields at 3 to 5 that are stored as counters and exposed as
''' Booleans.
''' </summary>
Public Class UnitRecord
    Private firstValueCounter As BoundedCounter
    Private labelText As String
    Private secondValueCounter As BoundedCounter
    Private flagACounter As BoundedCounter
    Private flagBCounter As BoundedCounter
    Private flagCCounter As BoundedCounter

    ''' <summary>
    ''' Needs at least six fields. For example, "4,Archer,2,1,0,0" passes 4 and 2 to the first two
    ''' counters, stores "Archer", and passes 1, 0 and 0 to the flag counters. Missing fields throw
    ''' IndexOutOfRangeException, and non-numeric ones throw InvalidCastException from CInt.
    ''' </summary>
    Public Sub Load(ByVal data As String)
        Dim parts() As String
        Dim key As String = "体験版　僕は王国行政官プラス"
        ' Fresh counters replace those from any earlier Load before a single field is parsed.
        InitializeCounters(key)
        parts = data.Split(","c)
        firstValueCounter.SetValue(CInt(parts(0)))
        labelText = parts(1)
        secondValueCounter.SetValue(CInt(parts(2)))
        flagACounter.SetValue(CInt(parts(3)))
        flagBCounter.SetValue(CInt(parts(4)))
        flagCCounter.SetValue(CInt(parts(5)))
    End Sub

    Public ReadOnly Property FirstValue() As Integer
        Get
            Return CInt(firstValueCounter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Label() As String
        Get
            Return labelText
        End Get
    End Property

    Public ReadOnly Property SecondValue() As Integer
        Get
            Return CInt(secondValueCounter.GetValue())
        End Get
    End Property

    Public ReadOnly Property FlagA() As Boolean
        Get
            ' Compares the counter with exactly 1, so a stored 0, 2 or negative value all read as
            ' False. FlagB and FlagC use the same test.
            If flagACounter.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property FlagB() As Boolean
        Get
            If flagBCounter.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property FlagC() As Boolean
        Get
            If flagCCounter.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Creates one counter per numeric field, five in all; labelText keeps its old value until Load
    ''' overwrites it.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        firstValueCounter = New BoundedCounter(key, 0, "")
        secondValueCounter = New BoundedCounter(key, 0, "")
        flagACounter = New BoundedCounter(key, 0, "")
        flagBCounter = New BoundedCounter(key, 0, "")
        flagCCounter = New BoundedCounter(key, 0, "")
    End Sub
End Class

''' <summary>
''' Holds eight numeric stats in BoundedCounter instances, all built with the caller's key. Unlike
''' the other records it has setters, so values can change after construction and be written back
''' out with ToSaveString. Only Stat3 and Stat7 also have add and subtract helpers.
''' </summary>
Public Class StatsRecord
    Private stat1Counter As BoundedCounter
    Private stat2Counter As BoundedCounter
    Private stat3Counter As BoundedCounter
    Private stat4Counter As BoundedCounter
    Private stat5Counter As BoundedCounter
    Private stat6Counter As BoundedCounter
    Private stat7Counter As BoundedCounter
    Private stat8Counter As BoundedCounter

    Public Property Stat1() As Integer
        Get
            Return CInt(stat1Counter.GetValue())
        End Get
        Set(ByVal value As Integer)
            ' Each setter passes the value straight to the counter's SetValue, so no range check
            ' happens in this class; any limit comes from BoundedCounter alone.
            stat1Counter.SetValue(value)
        End Set
    End Property

    Public Property Stat2() As Integer
        Get
            Return CInt(stat2Counter.GetValue())
        End Get
        Set(ByVal value As Integer)
            stat2Counter.SetValue(value)
        End Set
    End Property

    Public Property Stat3() As Integer
        Get
            Return CInt(stat3Counter.GetValue())
        End Get
        Set(ByVal value As Integer)
            stat3Counter.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Hands the amount to the counter's Increment rather than reading Stat3, adding, and calling
    ''' the setter, so the change is applied by the counter itself.
    ''' </summary>
    Public Sub AddToStat3(ByVal amount As Integer)
        stat3Counter.Increment(amount)
    End Sub

    Public Sub SubtractFromStat3(ByVal amount As Integer)
        ' The matching Decrement call; the amount is passed through unchanged, including zero or
        ' negative amounts.
        stat3Counter.Decrement(amount)
    End Sub

    Public Property Stat4() As Integer
        Get
            Return CInt(stat4Counter.GetValue())
        End Get
        Set(ByVal value As Integer)
            stat4Counter.SetValue(value)
        End Set
    End Property

    Public Property Stat5() As Integer
        Get
            Return CInt(stat5Counter.GetValue())
        End Get
        Set(ByVal value As Integer)
            stat5Counter.SetValue(value)
        End Set
    End Property

    Public Property Stat6() As Integer
        Get
            Return CInt(stat6Counter.GetValue())
        End Get
        Set(ByVal value As Integer)
            stat6Counter.SetValue(value)
        End Set
    End Property

    Public Property Stat7() As Integer
        Get
            Return CInt(stat7Counter.GetValue())
        End Get
        Set(ByVal value As Integer)
            stat7Counter.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' The same pair of helpers as for Stat3, routed through stat7Counter.
    ''' </summary>
    Public Sub AddToStat7(ByVal amount As Integer)
        stat7Counter.Increment(amount)
    End Sub

    Public Sub SubtractFromStat7(ByVal amount As Integer)
        stat7Counter.Decrement(amount)
    End Sub

    Public Property Stat8() As Integer
        Get
            Return CInt(stat8Counter.GetValue())
        End Get
        Set(ByVal value As Integer)
            stat8Counter.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Creates all eight counters with one shared key. Both constructors call this first, so every
    ''' counter exists before any property, helper or SetValue call.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        stat1Counter = New BoundedCounter(key, 0, "")
        stat2Counter = New BoundedCounter(key, 0, "")
        stat3Counter = New BoundedCounter(key, 0, "")
        stat4Counter = New BoundedCounter(key, 0, "")
        stat5Counter = New BoundedCounter(key, 0, "")
        stat6Counter = New BoundedCounter(key, 0, "")
        stat7Counter = New BoundedCounter(key, 0, "")
        stat8Counter = New BoundedCounter(key, 0, "")
    End Sub

    ''' <summary>
    ''' No SetValue follows, so each stat stays in whatever state the BoundedCounter constructor
    ''' gives it.
    ''' </summary>
    Public Sub New(ByRef key As String)
        InitializeCounters(key)
    End Sub

    ''' <summary>
    ''' Writes Stat1 to Stat8 in order, separated by semicolons, always as eight fields. This is the
    ''' layout the (key, data) constructor reads back, so an instance built with the same key
    ''' reproduces the stats; for example, values 5, 9 and six zeros become "5;9;0;0;0;0;0;0".
    ''' </summary>
    Public Function ToSaveString() As String
        Return Join(New String() {CStr(stat1Counter.GetValue()), CStr(stat2Counter.GetValue()), CStr(stat3Counter.GetValue()),
            CStr(stat4Counter.GetValue()), CStr(stat5Counter.GetValue()), CStr(stat6Counter.GetValue()),
            CStr(stat7Counter.GetValue()), CStr(stat8Counter.GetValue())}, ";")
    End Function

    ''' <summary>
    ''' Reads up to eight semicolon-separated numbers into Stat1 onward. The UBound checks let
    ''' shorter text fill only the leading stats: "5;9" sets Stat1 to 5 and Stat2 to 9 and leaves
    ''' Stat3 to Stat8 as constructed. Fields past the eighth are ignored.
    ''' </summary>
    Public Sub New(ByRef key As String, ByVal data As String)
        InitializeCounters(key)
        ' An empty data string still splits into one empty element. UBound is then 0, and CInt("")
        ' on the next line throws InvalidCastException; an empty middle field, as in "5;;9", does
        ' the same.
        Dim parts() As String = data.Split(";"c)
        If UBound(parts) >= 0 Then stat1Counter.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then stat2Counter.SetValue(CInt(parts(1)))
        If UBound(parts) >= 2 Then stat3Counter.SetValue(CInt(parts(2)))
        If UBound(parts) >= 3 Then stat4Counter.SetValue(CInt(parts(3)))
        If UBound(parts) >= 4 Then stat5Counter.SetValue(CInt(parts(4)))
        If UBound(parts) >= 5 Then stat6Counter.SetValue(CInt(parts(5)))
        If UBound(parts) >= 6 Then stat7Counter.SetValue(CInt(parts(6)))
        If UBound(parts) >= 7 Then stat8Counter.SetValue(CInt(parts(7)))
    End Sub
End Class

''' <summary>
''' The largest record: 29 comma-separated fields held in 28 BoundedCounter instances plus one title
''' string. Positions 6 and 23 to 26 are exposed as Booleans and all other numeric positions as
''' integers.
''' </summary>
Public Class ItemRecord
    Private idCounter As BoundedCounter
    ''' <summary>
    ''' Copied raw from field 1; because the line is split on commas, a title can never contain a
    ''' comma.
    ''' </summary>
    Private titleText As String
    Private value2Counter As BoundedCounter
    Private value3Counter As BoundedCounter
    Private value4Counter As BoundedCounter
    Private value5Counter As BoundedCounter
    Private flag6Counter As BoundedCounter
    Private value7Counter As BoundedCounter
    Private value8Counter As BoundedCounter
    Private value9Counter As BoundedCounter
    Private value10Counter As BoundedCounter
    Private value11Counter As BoundedCounter
    Private value12Counter As BoundedCounter
    Private value13Counter As BoundedCounter
    Private value14Counter As BoundedCounter
    Private value15Counter As BoundedCounter
    Private value16Counter As BoundedCounter
    Private value17Counter As BoundedCounter
    Private value18Counter As BoundedCounter
    Private value19Counter As BoundedCounter
    Private value20Counter As BoundedCounter
    Private value21Counter As BoundedCounter
    Private value22Counter As BoundedCounter
    Private flag23Counter As BoundedCounter
    Private flag24Counter As BoundedCounter
    Private flag25Counter As BoundedCounter
    Private flag26Counter As BoundedCounter
    Private value27Counter As BoundedCounter
    Private value28Counter As BoundedCounter

    ''' <summary>
    ''' Needs at least 29 fields, indexed 0 to 28. Each counter's number matches the field index it
    ''' reads (value2Counter from parts(2), and so on), and field 1 goes to titleText. A shorter
    ''' line throws IndexOutOfRangeException at the first missing index, after the earlier counters
    ''' have already been set.
    ''' </summary>
    Public Sub Load(ByVal data As String)
        Dim parts() As String
        Dim key As String = "体験版　僕は王国行政官プラス"
        ' As in the other records, fresh counters replace any from an earlier Load before parsing
        ' begins.
        InitializeCounters(key)
        parts = data.Split(","c)
        idCounter.SetValue(CInt(parts(0)))
        titleText = parts(1)
        value2Counter.SetValue(CInt(parts(2)))
        value3Counter.SetValue(CInt(parts(3)))
        value4Counter.SetValue(CInt(parts(4)))
        value5Counter.SetValue(CInt(parts(5)))
        ' Field 6 is a flag held as a number; Flag6 reads True only when its counter gives 1.
        flag6Counter.SetValue(CInt(parts(6)))
        value7Counter.SetValue(CInt(parts(7)))
        value8Counter.SetValue(CInt(parts(8)))
        value9Counter.SetValue(CInt(parts(9)))
        value10Counter.SetValue(CInt(parts(10)))
        value11Counter.SetValue(CInt(parts(11)))
        value12Counter.SetValue(CInt(parts(12)))
        value13Counter.SetValue(CInt(parts(13)))
        value14Counter.SetValue(CInt(parts(14)))
        value15Counter.SetValue(CInt(parts(15)))
        value16Counter.SetValue(CInt(parts(16)))
        value17Counter.SetValue(CInt(parts(17)))
        value18Counter.SetValue(CInt(parts(18)))
        value19Counter.SetValue(CInt(parts(19)))
        value20Counter.SetValue(CInt(parts(20)))
        value21Counter.SetValue(CInt(parts(21)))
        value22Counter.SetValue(CInt(parts(22)))
        ' Fields 23 to 26 form a run of four flags, each read back through the same equals-1 test
        ' as Flag6.
        flag23Counter.SetValue(CInt(parts(23)))
        flag24Counter.SetValue(CInt(parts(24)))
        flag25Counter.SetValue(CInt(parts(25)))
        flag26Counter.SetValue(CInt(parts(26)))
        value27Counter.SetValue(CInt(parts(27)))
        value28Counter.SetValue(CInt(parts(28)))
    End Sub

    Public ReadOnly Property Id() As Integer
        Get
            Return CInt(idCounter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Return titleText
        End Get
    End Property

    Public ReadOnly Property Value2() As Integer
        Get
            Return CInt(value2Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value3() As Integer
        Get
            Return CInt(value3Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value4() As Integer
        Get
            Return CInt(value4Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value5() As Integer
        Get
            Return CInt(value5Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Flag6() As Boolean
        Get
            ' Any value other than 1, including 0, reads as False; Flag23 to Flag26 repeat this
            ' test.
            If flag6Counter.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Value7() As Integer
        Get
            Return CInt(value7Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value8() As Integer
        Get
            Return CInt(value8Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value9() As Integer
        Get
            Return CInt(value9Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value10() As Integer
        Get
            Return CInt(value10Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value11() As Integer
        Get
            Return CInt(value11Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value12() As Integer
        Get
            Return CInt(value12Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value13() As Integer
        Get
            Return CInt(value13Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value14() As Integer
        Get
            Return CInt(value14Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value15() As Integer
        Get
            Return CInt(value15Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value16() As Integer
        Get
            Return CInt(value16Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value17() As Integer
        Get
            Return CInt(value17Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value18() As Integer
        Get
            Return CInt(value18Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value19() As Integer
        Get
            Return CInt(value19Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value20() As Integer
        Get
            Return CInt(value20Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value21() As Integer
        Get
            Return CInt(value21Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value22() As Integer
        Get
            Return CInt(value22Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Flag23() As Boolean
        Get
            If flag23Counter.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag24() As Boolean
        Get
            If flag24Counter.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag25() As Boolean
        Get
            If flag25Counter.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Flag26() As Boolean
        Get
            If flag26Counter.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Value27() As Integer
        Get
            Return CInt(value27Counter.GetValue())
        End Get
    End Property

    Public ReadOnly Property Value28() As Integer
        Get
            Return CInt(value28Counter.GetValue())
        End Get
    End Property

    ''' <summary>
    ''' Builds one counter per numeric field, 28 in all, each with the key from Load. This list must
    ''' stay in step with the fields and with Load, because a counter left out here stays Nothing
    ''' and its SetValue call in Load would throw NullReferenceException.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        idCounter = New BoundedCounter(key, 0, "")
        value2Counter = New BoundedCounter(key, 0, "")
        value3Counter = New BoundedCounter(key, 0, "")
        value4Counter = New BoundedCounter(key, 0, "")
        value5Counter = New BoundedCounter(key, 0, "")
        flag6Counter = New BoundedCounter(key, 0, "")
        value7Counter = New BoundedCounter(key, 0, "")
        value8Counter = New BoundedCounter(key, 0, "")
        value9Counter = New BoundedCounter(key, 0, "")
        value10Counter = New BoundedCounter(key, 0, "")
        value11Counter = New BoundedCounter(key, 0, "")
        value12Counter = New BoundedCounter(key, 0, "")
        value13Counter = New BoundedCounter(key, 0, "")
        value14Counter = New BoundedCounter(key, 0, "")
        value15Counter = New BoundedCounter(key, 0, "")
        value16Counter = New BoundedCounter(key, 0, "")
        value17Counter = New BoundedCounter(key, 0, "")
        value18Counter = New BoundedCounter(key, 0, "")
        value19Counter = New BoundedCounter(key, 0, "")
        value20Counter = New BoundedCounter(key, 0, "")
        value21Counter = New BoundedCounter(key, 0, "")
        value22Counter = New BoundedCounter(key, 0, "")
        flag23Counter = New BoundedCounter(key, 0, "")
        flag24Counter = New BoundedCounter(key, 0, "")
        flag25Counter = New BoundedCounter(key, 0, "")
        flag26Counter = New BoundedCounter(key, 0, "")
        value27Counter = New BoundedCounter(key, 0, "")
        value28Counter = New BoundedCounter(key, 0, "")
    End Sub
End Class
