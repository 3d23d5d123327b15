' Parses a comma-separated line of four integers into BoundedCounter objects and exposes them
' read-only. Every field, including field 1, is converted with CInt, so fields 0 to 3 map in order
' to ValueOne through ValueFour.
Option Explicit On

''' <summary>
''' 個体・特殊地の処理をまとめる
''' </summary>
Public Class QuadRecord2
    '個体：個体番号
    Private mValueOne As BoundedCounter
    '部隊：個体集合座標X
    Private mValueTwo As BoundedCounter
    '部隊：個体集合座標Y
    Private mValueThree As BoundedCounter
    '自個体が指定種生物なら0、それ以外の個体番号
    Private mValueFour As BoundedCounter

    Public Sub LoadRecord(ByVal line As String)
        Dim fields() As String

        ' Counters exist only after this call, so the properties must not be read before
        ' LoadRecord, and a later call discards the earlier values.
        Call Initialize("体験版　僕は王国行政官プラス")

        ' A line such as "7,10,20,0" gives ValueOne 7, ValueTwo 10, ValueThree 20 and ValueFour 0.
        ' A non-numeric field makes CInt throw InvalidCastException, and fewer than four fields
        ' throw IndexOutOfRangeException.
        fields = line.Split(",")
        mValueOne.SetValue(CInt(fields(0)))        '個体：個体番号
        mValueTwo.SetValue(CInt(fields(1)))        '部隊：個体集合座標X
        mValueThree.SetValue(CInt(fields(2)))                '部隊：個体集合座標Y
        mValueFour.SetValue(CInt(fields(3)))                    '自個体が指定種生物なら0、それ以外の個体番号
    End Sub
    '個体：個体番号
    Public ReadOnly Property ValueOne() As Integer
        Get
            Return mValueOne.GetValue()
        End Get
    End Property
    '部隊：個体集合座標X
    Public ReadOnly Property ValueTwo() As Integer
        Get
            Return mValueTwo.GetValue()
        End Get
    End Property
    '部隊：個体集合座標Y
    Public ReadOnly Property ValueThree() As Integer
        Get
            Return mValueThree.GetValue()
        End Get
    End Property
    '自個体が指定種生物なら0、それ以外の個体番号
    Public ReadOnly Property ValueFour() As Integer
        Get
            Return mValueFour.GetValue()
        End Get
    End Property
    '--------------------------------------------------------------------------------
    '　機　能：メンバー変数を初期化
    '--------------------------------------------------------------------------------
    Private Sub Initialize(ByRef key As String)
        '個体：個体番号
        mValueOne = New BoundedCounter(key, 0, "")
        '部隊：個体集合座標X
        mValueTwo = New BoundedCounter(key, 0, "")
        '部隊：個体集合座標Y
        mValueThree = New BoundedCounter(key, 0, "")
        '自個体が指定種生物なら0、それ以外の個体番号
        mValueFour = New BoundedCounter(key, 0, "")

    End Sub
End Class
