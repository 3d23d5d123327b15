' Turns one comma-separated line of 22 fields into a label and 21 integer scores, each kept in its
' own BoundedCounter. LoadRecord first calls Initialize to build fresh counters with a fixed key.
' It then copies field 1 into the label and converts every other field with CInt, storing it in a
' counter through SetValue. The ScoreValue properties only read those counters back, so the record
' is filled once per LoadRecord call and has no other way to change.
Option Explicit On
''' <summary>
''' プレイヤー
''' </summary>
Public Class NamedScoreRecord
    'フェイス：フェイス番号
    Private mScoreValue1 As BoundedCounter
    'フェイス：フェイス名称
    Private mLabel As String
    '文明：文明
    Private mScoreValue2 As BoundedCounter
    '政治：政治体制
    Private mScoreValue3 As BoundedCounter
    '戦略：資源の向き
    Private mScoreValue4 As BoundedCounter
    '戦略：資源の向き
    Private mScoreValue5 As BoundedCounter
    '純粋資源シェア
    Private mScoreValue6 As BoundedCounter

    '行政官数
    Private mScoreValue7 As BoundedCounter

    '戦争完遂数
    Private mScoreValue8 As BoundedCounter
    '戦争失敗数
    Private mScoreValue9 As BoundedCounter

    '侵攻数
    Private mScoreValue10 As BoundedCounter
    '他国侵攻された数
    Private mScoreValue11 As BoundedCounter
    '反旗数
    Private mScoreValue12 As BoundedCounter

    '街建設数
    Private mScoreValue13 As BoundedCounter
    '街破壊数
    Private mScoreValue14 As BoundedCounter
    '人口総量
    Private mScoreValue15 As BoundedCounter

    '高度エンクレイヴ数
    Private mScoreValue16 As BoundedCounter

    '大街数
    Private mScoreValue17 As BoundedCounter

    ''' <summary>
    ''' Filled from record fields 18 to 21 and read through ScoreValue18 to ScoreValue21, like the
    ''' numbered fields above.
    ''' </summary>
    Private mScoreValue18 As BoundedCounter
    Private mScoreValue19 As BoundedCounter
    Private mScoreValue20 As BoundedCounter
    Private mScoreValue21 As BoundedCounter


    ''' <summary>
    ''' Expects at least 22 comma-separated fields: field 0 and fields 2 to 21 are integers, and
    ''' field 1 is the label.
    ''' </summary>
    Public Sub LoadRecord(ByVal line As String)
        Dim fields() As String

        ' Each call replaces all 21 counters before any field is parsed, so nothing from an
        ' earlier line survives a reload.
        Call Initialize("体験版　僕は王国行政官プラス")

        ' Splitting on commas means the label itself cannot hold a comma. If CInt meets an empty
        ' or non-numeric field it throws InvalidCastException; counters before that field keep
        ' their new values and the rest stay as Initialize left them.
        fields = line.Split(",")
        mScoreValue1.SetValue(CInt(fields(0)))        'フェイス：識別コード
        ' Field 1 is the only text field and is stored exactly as split, including any surrounding
        ' spaces.
        mLabel = fields(1)
        ' From here the field index equals the counter number, from field 2 to mScoreValue2 up to
        ' field 21 to mScoreValue21, because index 0 went to mScoreValue1 and index 1 to the
        ' label.
        mScoreValue2.SetValue(CInt(fields(2)))
        mScoreValue3.SetValue(CInt(fields(3)))
        mScoreValue4.SetValue(CInt(fields(4)))
        mScoreValue5.SetValue(CInt(fields(5)))
        mScoreValue6.SetValue(CInt(fields(6)))
        mScoreValue7.SetValue(CInt(fields(7)))
        mScoreValue8.SetValue(CInt(fields(8)))
        mScoreValue9.SetValue(CInt(fields(9)))
        mScoreValue10.SetValue(CInt(fields(10)))
        mScoreValue11.SetValue(CInt(fields(11)))
        mScoreValue12.SetValue(CInt(fields(12)))
        mScoreValue13.SetValue(CInt(fields(13)))
        mScoreValue14.SetValue(CInt(fields(14)))
        mScoreValue15.SetValue(CInt(fields(15)))
        mScoreValue16.SetValue(CInt(fields(16)))
        mScoreValue17.SetValue(CInt(fields(17)))
        mScoreValue18.SetValue(CInt(fields(18)))
        mScoreValue19.SetValue(CInt(fields(19)))
        mScoreValue20.SetValue(CInt(fields(20)))
        ' Index 21 is the last one read. A line with only 21 fields throws
        ' IndexOutOfRangeException here after the other counters are set, and fields beyond index
        ' 21 are ignored.
        mScoreValue21.SetValue(CInt(fields(21)))
    End Sub
    'フェイス：識別コード
    Public ReadOnly Property ScoreValue1() As Integer
        Get
            ' Every ScoreValue property needs LoadRecord to have run, since the counter fields
            ' stay Nothing until Initialize assigns them.
            Return mScoreValue1.GetValue()
        End Get
    End Property
    'フェイス：フェイス名称
    Public ReadOnly Property Label() As String
        Get
            Return mLabel
        End Get
    End Property
    '文明：文明
    Public ReadOnly Property ScoreValue2() As Integer
        Get
            Return mScoreValue2.GetValue()
        End Get
    End Property
    '政治：政治体制
    Public ReadOnly Property ScoreValue3() As Integer
        Get
            Return mScoreValue3.GetValue()
        End Get
    End Property
    '戦略：資源の向き
    Public ReadOnly Property ScoreValue4() As Integer
        Get
            Return mScoreValue4.GetValue()
        End Get
    End Property
    '戦略：資源の向き
    Public ReadOnly Property ScoreValue5() As Integer
        Get
            Return mScoreValue5.GetValue()
        End Get
    End Property
    '純粋資源シェア
    Public ReadOnly Property ScoreValue6() As Integer
        Get
            Return mScoreValue6.GetValue()
        End Get
    End Property
    '行政官数
    Public ReadOnly Property ScoreValue7() As Integer
        Get
            Return mScoreValue7.GetValue()
        End Get
    End Property
    '戦争完遂数
    Public ReadOnly Property ScoreValue8() As Integer
        Get
            Return mScoreValue8.GetValue()
        End Get
    End Property
    '戦争失敗数
    Public ReadOnly Property ScoreValue9() As Integer
        Get
            Return mScoreValue9.GetValue()
        End Get
    End Property
    '侵攻数
    Public ReadOnly Property ScoreValue10() As Integer
        Get
            Return mScoreValue10.GetValue()
        End Get
    End Property
    '他国侵攻された数
    Public ReadOnly Property ScoreValue11() As Integer
        Get
            Return mScoreValue11.GetValue()
        End Get
    End Property
    '反旗数
    Public ReadOnly Property ScoreValue12() As Integer
        Get
            Return mScoreValue12.GetValue()
        End Get
    End Property
    '街建設数
    Public ReadOnly Property ScoreValue13() As Integer
        Get
            Return mScoreValue13.GetValue()
        End Get
    End Property
    '街破壊数
    Public ReadOnly Property ScoreValue14() As Integer
        Get
            Return mScoreValue14.GetValue()
        End Get
    End Property
    '人口総量
    Public ReadOnly Property ScoreValue15() As Integer
        Get
            Return mScoreValue15.GetValue()
        End Get
    End Property
    '高度エンクレイヴ数
    Public ReadOnly Property ScoreValue16() As Integer
        Get
            Return mScoreValue16.GetValue()
        End Get
    End Property
    '大街数
    Public ReadOnly Property ScoreValue17() As Integer
        Get
            Return mScoreValue17.GetValue()
        End Get
    End Property
    ''' <summary>
    ''' ScoreValue18 to ScoreValue21 return whatever the counters for record fields 18 to 21 hold
    ''' after LoadRecord.
    ''' </summary>
    Public ReadOnly Property ScoreValue18() As Integer
        Get
            Return mScoreValue18.GetValue()
        End Get
    End Property
    Public ReadOnly Property ScoreValue19() As Integer
        Get
            Return mScoreValue19.GetValue()
        End Get
    End Property
    Public ReadOnly Property ScoreValue20() As Integer
        Get
            Return mScoreValue20.GetValue()
        End Get
    End Property
    Public ReadOnly Property ScoreValue21() As Integer
        Get
            Return mScoreValue21.GetValue()
        End Get
    End Property


    '--------------------------------------------------------------------------------
    '　機　能：メンバー変数を初期化
    '--------------------------------------------------------------------------------
    Private Sub Initialize(ByRef key As String)

        '国：国識別コード
        mScoreValue1 = New BoundedCounter(key, 0, "")
        ' All counters get the same key, 0 and empty string. A new score needs a field, a line
        ' here, a SetValue line in LoadRecord and a property; a counter left out of this list
        ' stays Nothing.
        mScoreValue2 = New BoundedCounter(key, 0, "")
        mScoreValue3 = New BoundedCounter(key, 0, "")
        mScoreValue4 = New BoundedCounter(key, 0, "")
        mScoreValue5 = New BoundedCounter(key, 0, "")
        mScoreValue6 = New BoundedCounter(key, 0, "")
        mScoreValue7 = New BoundedCounter(key, 0, "")
        mScoreValue8 = New BoundedCounter(key, 0, "")
        mScoreValue9 = New BoundedCounter(key, 0, "")
        mScoreValue10 = New BoundedCounter(key, 0, "")
        mScoreValue11 = New BoundedCounter(key, 0, "")
        mScoreValue12 = New BoundedCounter(key, 0, "")
        mScoreValue13 = New BoundedCounter(key, 0, "")
        mScoreValue14 = New BoundedCounter(key, 0, "")
        mScoreValue15 = New BoundedCounter(key, 0, "")
        mScoreValue16 = New BoundedCounter(key, 0, "")
        mScoreValue17 = New BoundedCounter(key, 0, "")
        mScoreValue18 = New BoundedCounter(key, 0, "")
        mScoreValue19 = New BoundedCounter(key, 0, "")
        mScoreValue20 = New BoundedCounter(key, 0, "")
        mScoreValue21 = New BoundedCounter(key, 0, "")
    End Sub

End Class
