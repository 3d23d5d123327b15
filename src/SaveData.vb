''' <summary>
''' Holds one record of fifteen integer fields and a title, filled from a single comma-separated
''' line. LoadFromCsv first rebuilds every counter through InitializeCounters, then splits the line.
''' It keeps field 1 as the title and stores each other field, converted with CInt, into its counter
''' through SetValue. Each read-only property returns its counter's GetValue converted back with
''' CInt. The counters are Nothing until LoadFromCsv has run, so reading any integer property before
''' then throws a NullReferenceException, and Title is Nothing at that point.
''' </summary>
Public Class SaveData
    Private mId As BoundedCounter
    Private mTitle As String
    Private mLevel As BoundedCounter
    Private mHp As BoundedCounter
    Private mMp As BoundedCounter
    Private mAttack As BoundedCounter
    Private mDefense As BoundedCounter
    Private mSpeed As BoundedCounter
    Private mLuck As BoundedCounter
    Private mIntellect As BoundedCounter
    Private mCharm As BoundedCounter
    Private mGold As BoundedCounter
    Private mExp As BoundedCounter
    Private mRank As BoundedCounter
    Private mFlags As BoundedCounter
    Private mExtra As BoundedCounter
    Public Sub New()
    End Sub
    Public Sub LoadFromCsv(ByVal dt As String)
        ' The same text is handed to every counter's constructor as its first argument.
        Dim v As String = "体験版　僕は王国行政官プラス"
        ' Counters are recreated on each call, so values from an earlier load do not carry over
        ' into this one.
        InitializeCounters(v)
        ' The line needs at least sixteen fields, indexes 0 to 15; fewer raises
        ' IndexOutOfRangeException, and a non-numeric field other than index 1 makes CInt throw.
        ' There is no quoting, so a comma inside the title shifts every later field:
        ' "7,Hero,3,..." gives Id 7, Title "Hero", Level 3.
        Dim d = dt.Split(",")
        mId.SetValue(CInt(d(0)))
        ' Field 1 is the only one kept as text and is not held in a counter.
        mTitle = d(1)
        mLevel.SetValue(CInt(d(2)))
        mHp.SetValue(CInt(d(3)))
        mMp.SetValue(CInt(d(4)))
        mAttack.SetValue(CInt(d(5)))
        mDefense.SetValue(CInt(d(6)))
        mSpeed.SetValue(CInt(d(7)))
        mLuck.SetValue(CInt(d(8)))
        mIntellect.SetValue(CInt(d(9)))
        mCharm.SetValue(CInt(d(10)))
        mGold.SetValue(CInt(d(11)))
        mExp.SetValue(CInt(d(12)))
        mRank.SetValue(CInt(d(13)))
        mFlags.SetValue(CInt(d(14)))
        mExtra.SetValue(CInt(d(15)))
    End Sub
    Public ReadOnly Property Id() As Integer
        Get
            ' Every integer property follows this pattern: the counter's value passed back through
            ' CInt.
            Return CInt(mId.GetValue())
        End Get
    End Property
    Public ReadOnly Property Title() As String
        Get
            Return mTitle
        End Get
    End Property
    Public ReadOnly Property Level() As Integer
        Get
            Return CInt(mLevel.GetValue())
        End Get
    End Property
    Public ReadOnly Property Hp() As Integer
        Get
            Return CInt(mHp.GetValue())
        End Get
    End Property
    Public ReadOnly Property Mp() As Integer
        Get
            Return CInt(mMp.GetValue())
        End Get
    End Property
    Public ReadOnly Property Attack() As Integer
        Get
            Return CInt(mAttack.GetValue())
        End Get
    End Property
    Public ReadOnly Property Defense() As Integer
        Get
            Return CInt(mDefense.GetValue())
        End Get
    End Property
    Public ReadOnly Property Speed() As Integer
        Get
            Return CInt(mSpeed.GetValue())
        End Get
    End Property
    Public ReadOnly Property Luck() As Integer
        Get
            Return CInt(mLuck.GetValue())
        End Get
    End Property
    Public ReadOnly Property Intellect() As Integer
        Get
            Return CInt(mIntellect.GetValue())
        End Get
    End Property
    Public ReadOnly Property Charm() As Integer
        Get
            Return CInt(mCharm.GetValue())
        End Get
    End Property
    Public ReadOnly Property Gold() As Integer
        Get
            Return CInt(mGold.GetValue())
        End Get
    End Property
    Public ReadOnly Property Exp() As Integer
        Get
            Return CInt(mExp.GetValue())
        End Get
    End Property
    Public ReadOnly Property Rank() As Integer
        Get
            Return CInt(mRank.GetValue())
        End Get
    End Property
    Public ReadOnly Property Flags() As Integer
        Get
            Return CInt(mFlags.GetValue())
        End Get
    End Property
    Public ReadOnly Property Extra() As Integer
        Get
            Return CInt(mExtra.GetValue())
        End Get
    End Property
    ''各カウンターの初期化
    Private Sub InitializeCounters(ByRef o As String)
        ' Each counter gets the caller's text, zero and an empty string; mTitle is left alone here
        ' because LoadFromCsv assigns it directly afterwards.
        mId = New BoundedCounter(o, 0, "")
        mLevel = New BoundedCounter(o, 0, "")
        mHp = New BoundedCounter(o, 0, "")
        mMp = New BoundedCounter(o, 0, "")
        mAttack = New BoundedCounter(o, 0, "")
        mDefense = New BoundedCounter(o, 0, "")
        mSpeed = New BoundedCounter(o, 0, "")
        mLuck = New BoundedCounter(o, 0, "")
        mIntellect = New BoundedCounter(o, 0, "")
        mCharm = New BoundedCounter(o, 0, "")
        mGold = New BoundedCounter(o, 0, "")
        mExp = New BoundedCounter(o, 0, "")
        mRank = New BoundedCounter(o, 0, "")
        mFlags = New BoundedCounter(o, 0, "")
        mExtra = New BoundedCounter(o, 0, "")

    End Sub
End Class
