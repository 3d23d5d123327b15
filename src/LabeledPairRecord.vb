' Parses one comma-separated line into an integer, a text label and a second integer, and exposes
' them read-only. LoadRecord is the only way to fill the record: it rebuilds the BoundedCounter
' objects, then stores field 0 and field 2 through SetValue and field 1 as a string.
Option Explicit On

''' <summary>
''' フェイス
''' </summary>
Public Class LabeledPairRecord
    'フェイス：フェイス番号
    Private mFirstValue As BoundedCounter
    'フェイス：フェイス名称
    Private mLabel As String
    Private mSecondValue As BoundedCounter

    Public Sub LoadRecord(ByVal line As String)
        Dim fields() As String

        ' Counters are only created here, so reading FirstValue or SecondValue before LoadRecord
        ' reaches a field that is still Nothing, and each new call discards the previous values.
        Call Initialize("体験版　僕は王国行政官プラス")

        fields = line.Split(",")
        mFirstValue.SetValue(CInt(fields(0)))        'フェイス：識別コード
        mLabel = fields(1)
        mSecondValue.SetValue(CInt(fields(2)))
    End Sub
    'フェイス：識別コード
    Public ReadOnly Property FirstValue() As Integer
        Get
            Return mFirstValue.GetValue()
        End Get
    End Property
    'フェイス：プレイヤー名称
    Public ReadOnly Property Label() As String
        Get
            Return mLabel
        End Get
    End Property

    'フェイス：ランク順位
    Public ReadOnly Property SecondValue() As Integer
        Get
            Return mSecondValue.GetValue()
        End Get
    End Property

    '--------------------------------------------------------------------------------
    '　機　能：メンバー変数を初期化
    '--------------------------------------------------------------------------------
    Private Sub Initialize(ByRef key As String)

        '国：国識別コード
        mFirstValue = New BoundedCounter(key, 0, "")
        mSecondValue = New BoundedCounter(key, 0, "")

    End Sub

End Class
