' Holds five integers in BoundedCounter objects with read-write properties, and saves and restores
' them as one semicolon-separated string. Serialize writes SlotOne to SlotFive in order, for
' example "1;0;2;0;3". The constructor taking data reads position 0 into SlotOne through position
' 4 into SlotFive, so both must keep the same order. Both constructors call Initialize first, so
' every counter exists before any property is used.
Option Explicit On

'侵攻中クラス
Public Class QuintState
    '施設種：戦争状態
    Private mSlotOne As BoundedCounter

    '目標保護施設数
    Private mSlotTwo As BoundedCounter
    '目標破壊施設数
    Private mSlotThree As BoundedCounter

    '配下保護施設数
    Private mSlotFour As BoundedCounter
    '配下破壊施設数
    Private mSlotFive As BoundedCounter

    ''' <summary>
    ''' Each setter passes the value to the counter's SetValue and each getter reads GetValue, so
    ''' any handling of the value beyond storing it happens inside BoundedCounter.
    ''' </summary>
    Public Property SlotOne() As Integer
        Get
            Return mSlotOne.GetValue()
        End Get
        Set(value As Integer)
            mSlotOne.SetValue(value)
        End Set
    End Property
    Public Property SlotTwo() As Integer
        Get
            Return mSlotTwo.GetValue()
        End Get
        Set(value As Integer)
            mSlotTwo.SetValue(value)
        End Set
    End Property
    Public Property SlotThree() As Integer
        Get
            Return mSlotThree.GetValue()
        End Get
        Set(value As Integer)
            mSlotThree.SetValue(value)
        End Set
    End Property
    Public Property SlotFour() As Integer
        Get
            Return mSlotFour.GetValue()
        End Get
        Set(value As Integer)
            mSlotFour.SetValue(value)
        End Set
    End Property
    Public Property SlotFive() As Integer
        Get
            Return mSlotFive.GetValue()
        End Get
        Set(value As Integer)
            mSlotFive.SetValue(value)
        End Set
    End Property

    '--------------------------------------------------------------------------------
    '　機　能：メンバー変数を初期化
    '--------------------------------------------------------------------------------
    Private Sub Initialize(ByRef key As String)

        '施設種：戦争状態
        mSlotOne = New BoundedCounter(key, 0, "")

        '目標保護施設数、目標破壊施設数
        mSlotTwo = New BoundedCounter(key, 0, "")
        mSlotThree = New BoundedCounter(key, 0, "")
        '配下保護施設数、配下破壊施設数
        mSlotFour = New BoundedCounter(key, 0, "")
        mSlotFive = New BoundedCounter(key, 0, "")
    End Sub
    '--------------------------------------------------------------------------------
    '　機　能：本クラスを初期化する。(引数なし）
    '--------------------------------------------------------------------------------
    Public Sub New(ByRef key As String)
        Call Initialize(key)
    End Sub

    '--------------------------------------------------------------------------------
    '　機　能：保存用文字列の生成
    '--------------------------------------------------------------------------------
    Public Function Serialize() As String
        'データの列挙
        Serialize = Join(New String() {mSlotOne.GetValue, mSlotTwo.GetValue, mSlotThree.GetValue, mSlotFour.GetValue, mSlotFive.GetValue}, ";")
    End Function

    '--------------------------------------------------------------------------------
    '　機　能：本クラスを初期化する。(引数あり）
    '--------------------------------------------------------------------------------
    Public Sub New(ByRef key As String, ByVal data As String)
        ' Counters are built before parsing, so slots missing from data still exist with their
        ' initial values.
        Call Initialize(key)

        'データの分割
        Dim r() As String = data.Split(";")

        ' Split always yields at least one element, so empty data sends "" to CInt, which throws.
        ' Data of "1;2;3" sets the first three slots and leaves SlotFour and SlotFive as
        ' Initialize made them, and anything after a fifth value is ignored.
        If UBound(r) >= 0 Then mSlotOne.SetValue(CInt(r(0)))
        If UBound(r) >= 1 Then mSlotTwo.SetValue(CInt(r(1)))
        If UBound(r) >= 2 Then mSlotThree.SetValue(CInt(r(2)))
        If UBound(r) >= 3 Then mSlotFour.SetValue(CInt(r(3)))
        If UBound(r) >= 4 Then mSlotFive.SetValue(CInt(r(4)))

    End Sub


End Class
