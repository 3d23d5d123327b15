Partial Public Class SaveStatus
    ''' <summary>
    ''' None of the nine counters exist until LoadFromCsv runs, so LoadFromCsv must be called before
    ''' any property is read, or the getter hits a null reference.
    ''' </summary>
    Private mHp As BoundedCounter
    Private mMp As BoundedCounter
    Private mAttack As BoundedCounter
    Private mDefense As BoundedCounter
    Private mSpeed As BoundedCounter
    Private mLuck As BoundedCounter
    Private mIntellect As BoundedCounter
    Private mCharm As BoundedCounter
    Private mGold As BoundedCounter

    ''' <summary>
    ''' The constructor leaves every counter unset; LoadFromCsv both builds the counters and fills
    ''' them.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' All nine counters get identical constructor arguments, so they differ only in which CSV
    ''' column LoadFromCsv later writes into each one.
    ''' </summary>
    Private Sub InitializeCounters(ByRef line As String)
        mHp = New BoundedCounter(line, 0, "")
        mMp = New BoundedCounter(line, 0, "")
        mAttack = New BoundedCounter(line, 0, "")
        mDefense = New BoundedCounter(line, 0, "")
        mSpeed = New BoundedCounter(line, 0, "")
        mLuck = New BoundedCounter(line, 0, "")
        mIntellect = New BoundedCounter(line, 0, "")
        mCharm = New BoundedCounter(line, 0, "")
        mGold = New BoundedCounter(line, 0, "")
    End Sub
    ''' <summary>
    ''' Needs at least 9 comma-separated integer fields. Fewer throws IndexOutOfRangeException, and
    ''' a non-numeric field throws InvalidCastException.
    ''' </summary>
    Public Sub LoadFromCsv(ByVal dt As String)
        Dim v As String = "体験版　僕は王国行政官プラス"
        ' Counters are rebuilt from the fixed string on every load, so nothing from an earlier
        ' load carries over.
        InitializeCounters(v)
        ' Plain split with no quoting: a stray comma shifts every later field. Fields past the
        ' ninth are ignored.
        Dim d = dt.Split(",")
        ' Column positions are fixed: index 0 to 8 map to Hp, Mp, Attack, Defense, Speed, Luck,
        ' Intellect, Charm and Gold. For example, "120,30,..." gives Hp 120 and Mp 30. CInt rounds
        ' decimal text to even, so "2.5" stores 2 and "3.5" stores 4.
        mHp.SetValue(CInt(d(0)))
        mMp.SetValue(CInt(d(1)))
        mAttack.SetValue(CInt(d(2)))
        mDefense.SetValue(CInt(d(3)))
        mSpeed.SetValue(CInt(d(4)))
        mLuck.SetValue(CInt(d(5)))
        mIntellect.SetValue(CInt(d(6)))
        mCharm.SetValue(CInt(d(7)))
        mGold.SetValue(CInt(d(8)))
    End Sub
    ''' <summary>
    ''' Each getter reads back through the counter's GetValue and CInt instead of caching the parsed
    ''' number, so the counter is the only place each stat is held.
    ''' </summary>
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
    ''' <summary>
    ''' Gold follows the same read-back path as the other stats and comes from the ninth CSV column.
    ''' </summary>
    Public ReadOnly Property Gold() As Integer
        Get
            Return CInt(mGold.GetValue())
        End Get
    End Property
End Class
