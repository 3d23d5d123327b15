''' <summary>
''' Keeps a fixed set of integer settings, on/off flags and one title string, and turns them to and
''' from a semicolon-separated text record. Each integer and flag is held in its own BoundedCounter,
''' and every public accessor simply reads or writes that counter, so any limits on values come from
''' BoundedCounter, not from this class. Flags are stored as counter values, with exactly 1 read as
''' True. Both constructors first build every counter through InitializeFields; the data constructor
''' then overwrites them from a record in the same 47-field order that Serialize writes.
''' </summary>
Public Class ControllerSettings

	Private primaryLevelCounter As BoundedCounter
	Private secondaryLevelCounter As BoundedCounter
	Private tertiaryLevelCounter As BoundedCounter
	Private quaternaryLevelCounter As BoundedCounter
	''' <summary>
	''' Each flag group is five counters, indexes 0 to 4, holding 1 for True and 0 for False.
	''' </summary>
	Private flagsA(0 To 4) As BoundedCounter
	Private flagsB(0 To 4) As BoundedCounter
	Private flagsC(0 To 4) As BoundedCounter
	Private level5Counter As BoundedCounter
	''' <summary>
	''' The only setting not held in a counter, so it has no bounds; it stays Nothing until the
	''' Title setter or the data constructor assigns it.
	''' </summary>
	Private titleText As String
	Private level6Counter As BoundedCounter
	Private level7Counter As BoundedCounter
	Private level8Counter As BoundedCounter
	Private level9Counter As BoundedCounter
	Private level10Counter As BoundedCounter
	Private counterValue As BoundedCounter
	Private level11Counter As BoundedCounter
	''' <summary>
	''' Five integer values per group, indexes 0 to 4, exposed singly by index or all at once as an
	''' array.
	''' </summary>
	Private valuesD(0 To 4) As BoundedCounter
	Private valuesE(0 To 4) As BoundedCounter
	Private valuesF(0 To 4) As BoundedCounter
	Private offsetCounter As BoundedCounter
	Private gainCounter As BoundedCounter
	Private rangeCounter As BoundedCounter
	Private thresholdCounter As BoundedCounter


	Public Property PrimaryLevel() As Integer
		Get
			Return primaryLevelCounter.GetValue
		End Get
		Set(ByVal value As Integer)
			primaryLevelCounter.SetValue(value)
		End Set
	End Property
	Public Property SecondaryLevel() As Integer
		Get
			Return secondaryLevelCounter.GetValue
		End Get
		Set(ByVal value As Integer)
			secondaryLevelCounter.SetValue(value)
		End Set
	End Property
	Public Property TertiaryLevel() As Integer
		Get
			Return tertiaryLevelCounter.GetValue
		End Get
		Set(ByVal value As Integer)
			tertiaryLevelCounter.SetValue(value)
		End Set
	End Property
	Public Property QuaternaryLevel() As Integer
		Get
			Return quaternaryLevelCounter.GetValue
		End Get
		Set(ByVal value As Integer)
			quaternaryLevelCounter.SetValue(value)
		End Set
	End Property
	''' <summary>
	''' As the Default property, this can be read and written as settings(i) with no property name.
	''' </summary>
	Default Public Property FlagA(ByVal index As Integer) As Boolean
		Get
			Dim ret As Boolean = False
			' Indexes of 5 or more skip the lookup, so the getter returns False and the setter
			' changes nothing.
			If index < 5 Then
				' Only a stored value of exactly 1 reads as True; a counter loaded with 2 from a
				' record reads as False.
				If flagsA(index).GetValue = 1 Then
					ret = True
				Else
					ret = False
				End If
			End If
			Return ret
		End Get
		Set(ByVal value As Boolean)
			If index < 5 Then
				' True is stored as 1 and False as 0, matching the text written by Serialize.
				If value = True Then
					flagsA(index).SetValue(1)
				Else
					flagsA(index).SetValue(0)
				End If
			End If
		End Set
	End Property


	''' <summary>
	''' Same read rule as FlagA: False for indexes of 5 or more, and True only when the stored value
	''' is exactly 1.
	''' </summary>
	Public Function GetFlagB(ByVal index As Integer) As Boolean
		Dim ret As Boolean = False
		If index < 5 Then
			If flagsB(index).GetValue = 1 Then
				ret = True
			Else
				ret = False
			End If
		End If
		Return ret
	End Function
	''' <summary>
	''' Writes 1 or 0; indexes of 5 or more are ignored without an error.
	''' </summary>
	Public Sub SetFlagB(ByVal index As Integer, ByVal value As Boolean)
		If index < 5 Then
			If value = True Then
				flagsB(index).SetValue(1)
			Else
				flagsB(index).SetValue(0)
			End If
		End If
	End Sub
	''' <summary>
	''' Same rules as GetFlagB, applied to the third flag group.
	''' </summary>
	Public Function GetFlagC(ByVal index As Integer) As Boolean
		Dim ret As Boolean = False
		If index < 5 Then
			If flagsC(index).GetValue = 1 Then
				ret = True
			Else
				ret = False
			End If
		End If
		Return ret
	End Function
	''' <summary>
	''' Same rules as SetFlagB, applied to the third flag group.
	''' </summary>
	Public Sub SetFlagC(ByVal index As Integer, ByVal value As Boolean)
		If index < 5 Then
			If value = True Then
				flagsC(index).SetValue(1)
			Else
				flagsC(index).SetValue(0)
			End If
		End If
	End Sub
	Public Property Level5() As Integer
		Get
			Return level5Counter.GetValue
		End Get
		Set(ByVal value As Integer)
			level5Counter.SetValue(value)
		End Set
	End Property
	Public Property Title() As String
		Get
			Return titleText
		End Get
		Set(ByVal value As String)
			titleText = value
		End Set
	End Property
	Public Property Level6() As Integer
		Get
			Return level6Counter.GetValue
		End Get
		Set(ByVal value As Integer)
			level6Counter.SetValue(value)
		End Set
	End Property
	Public Property Level7() As Integer
		Get
			Return level7Counter.GetValue
		End Get
		Set(ByVal value As Integer)
			level7Counter.SetValue(value)
		End Set
	End Property
	Public Property Level8() As Integer
		Get
			Return level8Counter.GetValue
		End Get
		Set(ByVal value As Integer)
			level8Counter.SetValue(value)
		End Set
	End Property
	Public Property Level9() As Integer
		Get
			Return level9Counter.GetValue
		End Get
		Set(ByVal value As Integer)
			level9Counter.SetValue(value)
		End Set
	End Property
	Public Property Level10() As Integer
		Get
			Return level10Counter.GetValue
		End Get
		Set(ByVal value As Integer)
			level10Counter.SetValue(value)
		End Set
	End Property
	Public Property Counter() As Integer
		Get
			Return counterValue.GetValue
		End Get
		Set(ByVal value As Integer)
			counterValue.SetValue(value)
		End Set
	End Property
	''' <summary>
	''' The change is made by the counter's Increment, so any limit on the result comes from
	''' BoundedCounter.
	''' </summary>
	Public Sub IncreaseCounter(ByVal amount As Integer)
		counterValue.Increment(amount)
	End Sub
	Public Sub DecreaseCounter(ByVal amount As Integer)
		counterValue.Decrement(amount)
	End Sub

	Public Property Level11() As Integer
		Get
			Return level11Counter.GetValue
		End Get
		Set(ByVal value As Integer)
			level11Counter.SetValue(value)
		End Set
	End Property
	''' <summary>
	''' Indexes of 5 or more return 0, which the caller cannot tell apart from a stored 0.
	''' </summary>
	Public Function GetValueD(ByVal index As Integer) As Integer
		Dim ret As Integer = 0
		If index < 5 Then
			ret = valuesD(index).GetValue
		End If
		Return ret
	End Function
	Public Sub SetValueD(ByVal index As Integer, ByVal value As Integer)
		If index < 5 Then
			valuesD(index).SetValue(value)
		End If
	End Sub

	''' <summary>
	''' Builds a new array sized from the counter array (five entries), so changing the returned
	''' integers does not change the stored settings.
	''' </summary>
	Public Function GetValuesD() As Integer()
		Dim ret(0 To valuesD.Count - 1) As Integer
		For i = 0 To valuesD.Count - 1
			ret(i) = valuesD(i).GetValue
		Next
		Return ret
	End Function
	Public Function GetValueE(ByVal index As Integer) As Integer
		Dim ret As Integer = 0
		If index < 5 Then
			ret = valuesE(index).GetValue
		End If
		Return ret
	End Function
	Public Sub SetValueE(ByVal index As Integer, ByVal value As Integer)
		If index < 5 Then
			valuesE(index).SetValue(value)
		End If
	End Sub

	Public Function GetValuesE() As Integer()
		Dim ret(0 To valuesE.Count - 1) As Integer
		For i = 0 To valuesE.Count - 1
			ret(i) = valuesE(i).GetValue
		Next
		Return ret
	End Function
	Public Function GetValueF(ByVal index As Integer) As Integer
		Dim ret As Integer = 0
		If index < 5 Then
			ret = valuesF(index).GetValue
		End If
		Return ret
	End Function
	Public Sub SetValueF(ByVal index As Integer, ByVal value As Integer)
		If index < 5 Then
			valuesF(index).SetValue(value)
		End If
	End Sub

	Public Function GetValuesF() As Integer()
		Dim ret(0 To valuesF.Count - 1) As Integer
		For i = 0 To valuesF.Count - 1
			ret(i) = valuesF(i).GetValue
		Next
		Return ret
	End Function
	Public Property Offset() As Integer
		Get
			Return offsetCounter.GetValue
		End Get
		Set(ByVal value As Integer)
			offsetCounter.SetValue(value)
		End Set
	End Property
	''' <summary>
	''' Offset can be lowered through this method, but it has no matching increase method; set it
	''' through the property instead.
	''' </summary>
	Public Sub ReduceOffset(ByVal amount As Integer)
		offsetCounter.Decrement(amount)
	End Sub

	Public Property Gain() As Integer
		Get
			Return gainCounter.GetValue
		End Get
		Set(ByVal value As Integer)
			gainCounter.SetValue(value)
		End Set
	End Property
	Public Property Range() As Integer
		Get
			Return rangeCounter.GetValue
		End Get
		Set(ByVal value As Integer)
			rangeCounter.SetValue(value)
		End Set
	End Property
	''' <summary>
	''' Increment and Decrement are passed straight to the range counter, so their behaviour at its
	''' limits comes from BoundedCounter.
	''' </summary>
	Public Sub IncreaseRange(ByVal amount As Integer)
		rangeCounter.Increment(amount)
	End Sub
	Public Sub DecreaseRange(ByVal amount As Integer)
		rangeCounter.Decrement(amount)
	End Sub

	Public Property Threshold() As Integer
		Get
			Return thresholdCounter.GetValue
		End Get
		Set(ByVal value As Integer)
			thresholdCounter.SetValue(value)
		End Set
	End Property
	''' <summary>
	''' The same pattern as the range methods, applied to the threshold counter.
	''' </summary>
	Public Sub IncreaseThreshold(ByVal amount As Integer)
		thresholdCounter.Increment(amount)
	End Sub
	Public Sub DecreaseThreshold(ByVal amount As Integer)
		thresholdCounter.Decrement(amount)
	End Sub


	''' <summary>
	''' Every counter is built with the same three arguments, so all settings start out alike; this
	''' must run before any accessor, since the counter fields are Nothing until assigned.
	''' </summary>
	Private Sub InitializeFields(ByRef nstr As String)
		primaryLevelCounter = New BoundedCounter(nstr, 0, "")
		secondaryLevelCounter = New BoundedCounter(nstr, 0, "")
		tertiaryLevelCounter = New BoundedCounter(nstr, 0, "")
		quaternaryLevelCounter = New BoundedCounter(nstr, 0, "")
		flagsA(0) = New BoundedCounter(nstr, 0, "")
		flagsA(1) = New BoundedCounter(nstr, 0, "")
		flagsA(2) = New BoundedCounter(nstr, 0, "")
		flagsA(3) = New BoundedCounter(nstr, 0, "")
		flagsA(4) = New BoundedCounter(nstr, 0, "")
		flagsB(0) = New BoundedCounter(nstr, 0, "")
		flagsB(1) = New BoundedCounter(nstr, 0, "")
		flagsB(2) = New BoundedCounter(nstr, 0, "")
		flagsB(3) = New BoundedCounter(nstr, 0, "")
		flagsB(4) = New BoundedCounter(nstr, 0, "")
		flagsC(0) = New BoundedCounter(nstr, 0, "")
		flagsC(1) = New BoundedCounter(nstr, 0, "")
		flagsC(2) = New BoundedCounter(nstr, 0, "")
		flagsC(3) = New BoundedCounter(nstr, 0, "")
		flagsC(4) = New BoundedCounter(nstr, 0, "")
		level5Counter = New BoundedCounter(nstr, 0, "")
		level6Counter = New BoundedCounter(nstr, 0, "")
		level7Counter = New BoundedCounter(nstr, 0, "")
		level8Counter = New BoundedCounter(nstr, 0, "")
		level9Counter = New BoundedCounter(nstr, 0, "")
		level10Counter = New BoundedCounter(nstr, 0, "")
		counterValue = New BoundedCounter(nstr, 0, "")
		level11Counter = New BoundedCounter(nstr, 0, "")
		valuesD(0) = New BoundedCounter(nstr, 0, "")
		valuesD(1) = New BoundedCounter(nstr, 0, "")
		valuesD(2) = New BoundedCounter(nstr, 0, "")
		valuesD(3) = New BoundedCounter(nstr, 0, "")
		valuesD(4) = New BoundedCounter(nstr, 0, "")
		valuesE(0) = New BoundedCounter(nstr, 0, "")
		valuesE(1) = New BoundedCounter(nstr, 0, "")
		valuesE(2) = New BoundedCounter(nstr, 0, "")
		valuesE(3) = New BoundedCounter(nstr, 0, "")
		valuesE(4) = New BoundedCounter(nstr, 0, "")
		valuesF(0) = New BoundedCounter(nstr, 0, "")
		valuesF(1) = New BoundedCounter(nstr, 0, "")
		valuesF(2) = New BoundedCounter(nstr, 0, "")
		valuesF(3) = New BoundedCounter(nstr, 0, "")
		valuesF(4) = New BoundedCounter(nstr, 0, "")
		offsetCounter = New BoundedCounter(nstr, 0, "")
		gainCounter = New BoundedCounter(nstr, 0, "")
		rangeCounter = New BoundedCounter(nstr, 0, "")
		thresholdCounter = New BoundedCounter(nstr, 0, "")
	End Sub
	''' <summary>
	''' Gives a default instance with no record to load; nstr is passed unchanged to every counter.
	''' </summary>
	Public Sub New(ByRef nstr As String)
		InitializeFields(nstr)
	End Sub
	''' <summary>
	''' Writes 47 fields in a fixed order that the data constructor reads back by position: indexes
	''' 0-3 are the four levels, 4-18 the three flag groups, 19 Level5, 20 the title, 21-25 Level6
	''' to Level10, 26 Counter, 27 Level11, 28-42 the D, E and F values, then 43-46 offset, gain,
	''' range and threshold. The integer values are turned into strings by implicit conversion when
	''' the array is built. Adding a setting anywhere but the end shifts every later index, so both
	''' methods must change together.
	''' </summary>
	Public Function Serialize() As String
		Return Join(New String() {
			primaryLevelCounter.GetValue,
			secondaryLevelCounter.GetValue,
			tertiaryLevelCounter.GetValue,
			quaternaryLevelCounter.GetValue,
			flagsA(0).GetValue,
			flagsA(1).GetValue,
			flagsA(2).GetValue,
			flagsA(3).GetValue,
			flagsA(4).GetValue,
			flagsB(0).GetValue,
			flagsB(1).GetValue,
			flagsB(2).GetValue,
			flagsB(3).GetValue,
			flagsB(4).GetValue,
			flagsC(0).GetValue,
			flagsC(1).GetValue,
			flagsC(2).GetValue,
			flagsC(3).GetValue,
			flagsC(4).GetValue,
			level5Counter.GetValue,
			titleText,
			level6Counter.GetValue,
			level7Counter.GetValue,
			level8Counter.GetValue,
			level9Counter.GetValue,
			level10Counter.GetValue,
			counterValue.GetValue,
			level11Counter.GetValue,
			valuesD(0).GetValue,
			valuesD(1).GetValue,
			valuesD(2).GetValue,
			valuesD(3).GetValue,
			valuesD(4).GetValue,
			valuesE(0).GetValue,
			valuesE(1).GetValue,
			valuesE(2).GetValue,
			valuesE(3).GetValue,
			valuesE(4).GetValue,
			valuesF(0).GetValue,
			valuesF(1).GetValue,
			valuesF(2).GetValue,
			valuesF(3).GetValue,
			valuesF(4).GetValue,
			offsetCounter.GetValue,
			gainCounter.GetValue,
			rangeCounter.GetValue,
			thresholdCounter.GetValue
		}, ";")
	End Function
	''' <summary>
	''' Runs InitializeFields first, so any field the record does not supply keeps its initial
	''' counter value.
	''' </summary>
	Public Sub New(ByRef nstr As String, ByVal data As String)
		InitializeFields(nstr)
		' Split on ";" yields one entry per field; for example "3;7" gives two entries with UBound
		' 1, so only PrimaryLevel and SecondaryLevel are loaded.
		Dim vs() As String = data.Split(";")
		' Each field is read only if the record reaches that index, so a shorter record loads only
		' its leading fields and entries past index 46 are ignored.
		If UBound(vs) >= 0 Then
			' CInt throws on a field that is not numeric. This includes an empty data string,
			' which splits into a single empty field, so an empty record fails here rather than
			' giving defaults.
			primaryLevelCounter.SetValue(CInt(vs(0)))
		End If
		If UBound(vs) >= 1 Then
			secondaryLevelCounter.SetValue(CInt(vs(1)))
		End If
		If UBound(vs) >= 2 Then
			tertiaryLevelCounter.SetValue(CInt(vs(2)))
		End If
		If UBound(vs) >= 3 Then
			quaternaryLevelCounter.SetValue(CInt(vs(3)))
		End If
		If UBound(vs) >= 4 Then
			' Flag fields are loaded as raw integers. A "1" at index 4 makes FlagA(0) read True,
			' while any other number reads as False.
			flagsA(0).SetValue(CInt(vs(4)))
		End If
		If UBound(vs) >= 5 Then
			flagsA(1).SetValue(CInt(vs(5)))
		End If
		If UBound(vs) >= 6 Then
			flagsA(2).SetValue(CInt(vs(6)))
		End If
		If UBound(vs) >= 7 Then
			flagsA(3).SetValue(CInt(vs(7)))
		End If
		If UBound(vs) >= 8 Then
			flagsA(4).SetValue(CInt(vs(8)))
		End If
		If UBound(vs) >= 9 Then
			flagsB(0).SetValue(CInt(vs(9)))
		End If
		If UBound(vs) >= 10 Then
			flagsB(1).SetValue(CInt(vs(10)))
		End If
		If UBound(vs) >= 11 Then
			flagsB(2).SetValue(CInt(vs(11)))
		End If
		If UBound(vs) >= 12 Then
			flagsB(3).SetValue(CInt(vs(12)))
		End If
		If UBound(vs) >= 13 Then
			flagsB(4).SetValue(CInt(vs(13)))
		End If
		If UBound(vs) >= 14 Then
			flagsC(0).SetValue(CInt(vs(14)))
		End If
		If UBound(vs) >= 15 Then
			flagsC(1).SetValue(CInt(vs(15)))
		End If
		If UBound(vs) >= 16 Then
			flagsC(2).SetValue(CInt(vs(16)))
		End If
		If UBound(vs) >= 17 Then
			flagsC(3).SetValue(CInt(vs(17)))
		End If
		If UBound(vs) >= 18 Then
			flagsC(4).SetValue(CInt(vs(18)))
		End If
		If UBound(vs) >= 19 Then
			level5Counter.SetValue(CInt(vs(19)))
		End If
		If UBound(vs) >= 20 Then
			' The title is copied as raw text with no CInt conversion, so it is the one field that
			' may hold non-numeric text.
			titleText = vs(20)
		End If
		If UBound(vs) >= 21 Then
			level6Counter.SetValue(CInt(vs(21)))
		End If
		If UBound(vs) >= 22 Then
			level7Counter.SetValue(CInt(vs(22)))
		End If
		If UBound(vs) >= 23 Then
			level8Counter.SetValue(CInt(vs(23)))
		End If
		If UBound(vs) >= 24 Then
			level9Counter.SetValue(CInt(vs(24)))
		End If
		If UBound(vs) >= 25 Then
			level10Counter.SetValue(CInt(vs(25)))
		End If
		If UBound(vs) >= 26 Then
			counterValue.SetValue(CInt(vs(26)))
		End If
		If UBound(vs) >= 27 Then
			level11Counter.SetValue(CInt(vs(27)))
		End If
		If UBound(vs) >= 28 Then
			' Indexes 28 to 42 fill the D, E and F groups in turn, five entries each, in the same
			' order as Serialize.
			valuesD(0).SetValue(CInt(vs(28)))
		End If
		If UBound(vs) >= 29 Then
			valuesD(1).SetValue(CInt(vs(29)))
		End If
		If UBound(vs) >= 30 Then
			valuesD(2).SetValue(CInt(vs(30)))
		End If
		If UBound(vs) >= 31 Then
			valuesD(3).SetValue(CInt(vs(31)))
		End If
		If UBound(vs) >= 32 Then
			valuesD(4).SetValue(CInt(vs(32)))
		End If
		If UBound(vs) >= 33 Then
			valuesE(0).SetValue(CInt(vs(33)))
		End If
		If UBound(vs) >= 34 Then
			valuesE(1).SetValue(CInt(vs(34)))
		End If
		If UBound(vs) >= 35 Then
			valuesE(2).SetValue(CInt(vs(35)))
		End If
		If UBound(vs) >= 36 Then
			valuesE(3).SetValue(CInt(vs(36)))
		End If
		If UBound(vs) >= 37 Then
			valuesE(4).SetValue(CInt(vs(37)))
		End If
		If UBound(vs) >= 38 Then
			valuesF(0).SetValue(CInt(vs(38)))
		End If
		If UBound(vs) >= 39 Then
			valuesF(1).SetValue(CInt(vs(39)))
		End If
		If UBound(vs) >= 40 Then
			valuesF(2).SetValue(CInt(vs(40)))
		End If
		If UBound(vs) >= 41 Then
			valuesF(3).SetValue(CInt(vs(41)))
		End If
		If UBound(vs) >= 42 Then
			valuesF(4).SetValue(CInt(vs(42)))
		End If
		If UBound(vs) >= 43 Then
			' The last four fields are offset, gain, range and threshold, at indexes 43 to 46.
			offsetCounter.SetValue(CInt(vs(43)))
		End If
		If UBound(vs) >= 44 Then
			gainCounter.SetValue(CInt(vs(44)))
		End If
		If UBound(vs) >= 45 Then
			rangeCounter.SetValue(CInt(vs(45)))
		End If
		If UBound(vs) >= 46 Then
			thresholdCounter.SetValue(CInt(vs(46)))
		End If
	End Sub
End Class
