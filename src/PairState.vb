' Holds two integers in BoundedCounter objects that can be set, read and moved up or down, and
' saves them as a semicolon-joined string. Serialize writes First then Second, so 3 and 7 give
' "3;7". The constructor taking data reads them back in that order, so the two must keep the same
' field order.
Option Explicit On

'街戦争データ
Public Class PairState
    'C 論理：街の論理値
    Private mFirst As BoundedCounter
    '街の人間属性比率
    Private mSecond As BoundedCounter


    Public Property First() As Integer
        Get
            Return mFirst.GetValue()
        End Get
        Set(value As Integer)
            mFirst.SetValue(value)
        End Set
    End Property

    Public Property Second() As Integer
        Get
            Return mSecond.GetValue()
        End Get
        Set(value As Integer)
            mSecond.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Second changes through the counter's Increment and Decrement, while First can only be
    ''' replaced through its setter.
    ''' </summary>
    Public Sub AddToSecond(ByVal amount As Integer)
        mSecond.Increment(amount)
    End Sub
    Public Sub RemoveFromSecond(ByVal amount As Integer)
        mSecond.Decrement(amount)
    End Sub

    '--------------------------------------------------------------------------------
    '　機　能：メンバー変数を初期化
    '--------------------------------------------------------------------------------
    Private Sub Initialize(ByRef key As String)
        mFirst = New BoundedCounter(key, 0, "")
        mSecond = New BoundedCounter(key, 0, "")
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
        Serialize = Join(New String() {mFirst.GetValue, mSecond.GetValue}, ";")
    End Function

    '--------------------------------------------------------------------------------
    '　機　能：本クラスを初期化する。(引数あり）
    '--------------------------------------------------------------------------------
    Public Sub New(ByRef key As String, ByVal data As String)
        Call Initialize(key)

        'データの分割
        Dim r() As String = data.Split(";")

        ' Split always returns at least one element, so an empty data string reaches CInt as ""
        ' and throws. Data of "5" alone sets First to 5 and leaves Second as Initialize created
        ' it.
        If UBound(r) >= 0 Then mFirst.SetValue(CInt(r(0)))
        If UBound(r) >= 1 Then mSecond.SetValue(CInt(r(1)))

    End Sub

End Class
