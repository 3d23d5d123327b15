Partial Public Class Position2
	Private xValue As BoundedCounter
	Private yValue As BoundedCounter

	''' <summary>
	''' Both counters are rebuilt on every call, so each parse replaces the earlier values, and X or
	''' Y can only be read after ParseCoordinates has run at least once.
	''' </summary>
	Private Sub initialize(ByRef key As String)
		xValue = New BoundedCounter(key, 0, "")
		yValue = New BoundedCounter(key, 0, "")
	End Sub

	Public Sub New()


	End Sub

	''' <summary>スタックデータ展開</summary>
	''' <remarks></remarks>
	Public Sub ParseCoordinates(ByVal stack As String)
		Dim sName As String = "体験版　僕は王国行政官プラス"
		Call initialize(sName)
		' The input is "x,y", so "12,34" gives X = 12 and Y = 34; parts after the second are
		' ignored, fewer than two parts raise an index error, and a non-numeric part fails in
		' CInt.
		Dim tmp() As String = stack.Split(",")

		xValue.SetValue(CInt(tmp(0)))
		yValue.SetValue(CInt(tmp(1)))
	End Sub

	Public ReadOnly Property X As Integer
		Get
			Return CInt(xValue.GetValue())
		End Get
	End Property

	Public ReadOnly Property Y As Integer
		Get
			Return CInt(yValue.GetValue())
		End Get
	End Property
End Class


Public Class Range
	Private minValue As BoundedCounter
	Private maxValue As BoundedCounter

	Public Sub New()
	End Sub


	''' <summary>スタックデータ展開</summary>
	''' <remarks></remarks>
	Public Sub ParseRange(ByVal stack As String)
		Dim sName As String = "体験版　僕は王国行政官プラス"
		Call initialize(sName)
		' Values are stored as given with no ordering check, so "9,3" yields Minimum 9 and Maximum
		' 3.
		Dim tmp() As String = stack.Split(",")

		minValue.SetValue(CInt(tmp(0)))
		maxValue.SetValue(CInt(tmp(1)))
	End Sub


	Public ReadOnly Property Minimum As Integer
		Get
			Return CInt(minValue.GetValue())
		End Get
	End Property


	Public ReadOnly Property Maximum As Integer
		Get
			Return CInt(maxValue.GetValue())
		End Get
	End Property

	''' <summary>
	''' Like Position2, this runs on every ParseRange call, so Minimum and Maximum can be read only
	''' after a parse.
	''' </summary>
	Private Sub initialize(ByRef _sName As String)
		minValue = New BoundedCounter(_sName, 0, "")
		maxValue = New BoundedCounter(_sName, 0, "")
	End Sub
End Class


Public Class Scale
	Private widthValue As BoundedCounter
	Private heightValue As BoundedCounter

	Public Sub New()
	End Sub

	''' <summary>スタックデータ展開</summary>
	''' <remarks></remarks>
	Public Sub ParseScale(ByVal stack As String)
		Dim sName As String = "体験版　僕は王国行政官プラス"
		Call initialize(sName)
		' The first part becomes Width and the second Height, so "640,480" gives Width 640 and
		' Height 480; short or non-numeric input fails the same way as in Position2.
		Dim tmp() As String = stack.Split(",")

		widthValue.SetValue(CInt(tmp(0)))
		heightValue.SetValue(CInt(tmp(1)))
	End Sub

	Public ReadOnly Property Width As Integer
		Get
			Return CInt(widthValue.GetValue())
		End Get
	End Property

	Public ReadOnly Property Height As Integer
		Get
			Return CInt(heightValue.GetValue())
		End Get
	End Property

	Private Sub initialize(ByRef _sName As String)
		widthValue = New BoundedCounter(_sName, 0, "")
		heightValue = New BoundedCounter(_sName, 0, "")
	End Sub
End Class
