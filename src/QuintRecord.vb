' Parses a comma-separated line of five integers into BoundedCounter objects and exposes them
' through read-only properties. LoadRecord rebuilds the counters and fills them in field order,
' from field 0 into ValueOne through field 4 into ValueFive. The properties read them back through
' a local variable, which returns the same value as a direct return.
Option Explicit On

''' <summary>
''' ユニット
''' </summary>
Public Class QuintRecord
    '部隊：部隊番号
    Private mValueOne As BoundedCounter
    '部隊：個体集合座標X
    Private mValueTwo As BoundedCounter
    '部隊：個体集合座標Y
    Private mValueThree As BoundedCounter
    '個体：個体番号
    Private mValueFour As BoundedCounter

    '部隊配備施設の部隊像配置位置:
    'X座標 全施設で固有
    Private mValueFive As BoundedCounter

    Public Sub LoadRecord(ByVal line As String)
        Dim fields() As String

        ' Because Initialize is only called here, reading any property before the first LoadRecord
        ' finds the counter fields still Nothing.
        Call Initialize("体験版　僕は王国行政官プラス")

        ' For "4,12,30,9,2" the properties give 4, 12, 30, 9 and 2. Fields past index 4 are
        ' ignored, while a missing or non-numeric field throws before the remaining counters are
        ' set.
        fields = line.Split(",")

        mValueOne.SetValue(CInt(fields(0)))        '部隊：部隊番号
        mValueTwo.SetValue(CInt(fields(1)))            '部隊：個体集合座標X
        mValueThree.SetValue(CInt(fields(2)))                '部隊：個体集合座標Y
        mValueFour.SetValue(CInt(fields(3)))                    '個体：個体番号
        ' Field 4 is the last one read, so a line needs at least five fields.
        mValueFive.SetValue(CInt(fields(4)))
    End Sub

    '部隊：部隊番号
    Public ReadOnly Property ValueOne() As Integer
        Get
            Dim result As Integer
            result = mValueOne.GetValue()
            Return result
        End Get
    End Property
    '部隊：個体集合座標X
    Public ReadOnly Property ValueTwo() As Integer
        Get
            Dim result As Integer
            result = mValueTwo.GetValue()
            Return result
        End Get
    End Property
    '部隊：個体集合座標Y
    Public ReadOnly Property ValueThree() As Integer
        Get
            Dim result As Integer
            result = mValueThree.GetValue()
            Return result
        End Get
    End Property
    '個体：個体番号
    Public ReadOnly Property ValueFour() As Integer
        Get
            Dim result As Integer
            result = mValueFour.GetValue()
            Return result
        End Get
    End Property
    '部隊配備施設の部隊像配置位置:
    'X座標
    Public ReadOnly Property ValueFive() As Integer
        Get
            Dim result As Integer
            result = mValueFive.GetValue()
            Return result
        End Get
    End Property

    '--------------------------------------------------------------------------------
    '　機　能：メンバー変数を初期化
    '--------------------------------------------------------------------------------
    Private Sub Initialize(ByRef key As String)

        '部隊：部隊番号
        mValueOne = New BoundedCounter(key, 0, "")
        '部隊：個体集合座標X
        mValueTwo = New BoundedCounter(key, 0, "")
        '部隊：個体集合座標Y
        mValueThree = New BoundedCounter(key, 0, "")
        '個体：個体番号
        mValueFour = New BoundedCounter(key, 0, "")

        '部隊配備施設の部隊像配置位置:X座標
        mValueFive = New BoundedCounter(key, 0, "")

    End Sub

End Class
