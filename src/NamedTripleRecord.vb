' Reads a comma-separated line of integer, label, integer, integer and keeps the three integers in
' BoundedCounter objects that are rebuilt on each LoadRecord call. The properties return what the
' last call stored.
Option Explicit On

'侵攻クラス
Public Class NamedTripleRecord
    '施設種：戦争状態
    Private mFirstValue As BoundedCounter
    Private mLabel As String

    '開戦可能日付
    Private mSecondValue As BoundedCounter
    '講和可能日付
    Private mThirdValue As BoundedCounter

    Public Sub LoadRecord(ByVal line As String)
        Dim fields() As String

        ' Initialize runs before parsing, so the properties can only be read after LoadRecord, and
        ' each call starts from new counters.
        Call Initialize("体験版　僕は王国行政官プラス")

        fields = line.Split(",")
        mFirstValue.SetValue(CInt(fields(0)))
        mLabel = fields(1)
        mSecondValue.SetValue(CInt(fields(2)))
        ' Field 3 is the last one read: a line such as "1,abc,20,30" fills all four values, while
        ' a three-field line throws IndexOutOfRangeException after the first three are set.
        mThirdValue.SetValue(CInt(fields(3)))
    End Sub

    Public ReadOnly Property FirstValue() As Integer
        Get
            Return mFirstValue.GetValue()
        End Get
    End Property
    Public ReadOnly Property Label() As String
        Get
            Return mLabel
        End Get
    End Property
    Public ReadOnly Property SecondValue() As Integer
        Get
            Return mSecondValue.GetValue()
        End Get
    End Property
    Public ReadOnly Property ThirdValue() As Integer
        Get
            Return mThirdValue.GetValue()
        End Get
    End Property


    '--------------------------------------------------------------------------------
    '　機　能：メンバー変数を初期化
    '--------------------------------------------------------------------------------
    Private Sub Initialize(ByRef key As String)

        '施設種：戦争状態
        mFirstValue = New BoundedCounter(key, 0, "")

        mSecondValue = New BoundedCounter(key, 0, "")
        mThirdValue = New BoundedCounter(key, 0, "")

    End Sub

End Class
