' Keeps a turn count and a player-turn flag in two BoundedCounter fields. ToSaveString writes
' "count;flag" with the flag as 1 or 0, and the two-argument constructor reads them back in that
' order, so "5;0" gives TurnCount 5 and IsPlayerTurn False.
Option Strict On
Option Explicit On
Public Class TurnState

#Region "トークン"
        Private o_curr_exp_instance As BoundedCounter
        Private o_has_set_monz_point As BoundedCounter
#End Region
#Region "プロパティ"
    Public Property TurnCount() As Integer
        Get
            Return CInt(o_curr_exp_instance.GetValue)
        End Get
        Set(value As Integer)
            o_curr_exp_instance.SetValue(value)
        End Set
    End Property
    Public Property IsPlayerTurn() As Boolean
        Get
            ' Any stored value other than exactly 1 reads as False.
            If o_has_set_monz_point.GetValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value Then
                o_has_set_monz_point.SetValue(1)
            Else
                o_has_set_monz_point.SetValue(0)
            End If
        End Set
    End Property
#End Region
    Private Sub CreateCounters(ByRef sro As String)
        '生成
        o_curr_exp_instance = New BoundedCounter(sro, 0, "")
        o_has_set_monz_point = New BoundedCounter(sro, 0, "")
    End Sub
    Public Sub New(ByRef sro As String)
        CreateCounters(sro)
    End Sub
    Public Function ToSaveString() As String
        Return Join(New String() {CStr(o_curr_exp_instance.GetValue), _
                                    CStr(o_has_set_monz_point.GetValue)}, _
                                    ";")
    End Function
    Public Sub New(ByRef sro As String, ByVal strSource As String)
        CreateCounters(sro)

        ' A string with one field sets TurnCount and leaves the flag as created; each field
        ' present must parse with CInt.
        Dim ary() As String = strSource.Split(";"c)
        If UBound(ary) >= 0 Then o_curr_exp_instance.SetValue(CInt(ary(0)))
        If UBound(ary) >= 1 Then o_has_set_monz_point.SetValue(CInt(ary(1)))

    End Sub

End Class
