Option Strict On
Option Explicit On
''' <summary>
''' Twelve counters behind the kingdom's values. The constructor that reads a string and
''' ToSaveString must use the same field order.
''' </summary>
Public Class ProgressData

#Region "トークン"
        ''' <summary>
        ''' Field names do not follow the properties: Population uses o_lvl_from_opn, Gold
        ''' o_exp_from_opn, Food o_tamary_from_opn, Soldiers o_wheat_from_opn. Read the getter
        ''' before renaming either side.
        ''' </summary>
        Private o_lvl_from_opn As BoundedCounter
        Private o_exp_from_opn As BoundedCounter
        Private o_tamary_from_opn As BoundedCounter
        Private o_wheat_from_opn As BoundedCounter
        Private o_carrot_from_opn As BoundedCounter
        Private o_cabbage_from_opn As BoundedCounter
        Private o_chicken_from_opn As BoundedCounter
        Private o_chiness_cabbage_from_opn As BoundedCounter
        Private o_grape_from_opn As BoundedCounter
        Private o_malhana_from_opn As BoundedCounter
        Private o_seaweed_from_opn As BoundedCounter
        Private o_pumpkin_from_opn As BoundedCounter
#End Region
#Region "プロパティ"
    Public Property Population() As Integer
        Get
            ' Every getter goes through CInt, so a stored value outside Integer range throws
            ' instead of returning.
            Return CInt(o_lvl_from_opn.GetValue)
        End Get
        Set(value As Integer)
            o_lvl_from_opn.SetValue(value)
        End Set
    End Property
    Public Property Gold() As Integer
        Get
            Return CInt(o_exp_from_opn.GetValue)
        End Get
        Set(value As Integer)
            o_exp_from_opn.SetValue(value)
        End Set
    End Property
    Public Property Food() As Integer
        Get
            Return CInt(o_tamary_from_opn.GetValue)
        End Get
        Set(value As Integer)
            o_tamary_from_opn.SetValue(value)
        End Set
    End Property
    Public Property Soldiers() As Integer
        Get
            Return CInt(o_wheat_from_opn.GetValue)
        End Get
        Set(value As Integer)
            o_wheat_from_opn.SetValue(value)
        End Set
    End Property
    Public Property Morale() As Integer
        Get
            Return CInt(o_carrot_from_opn.GetValue)
        End Get
        Set(value As Integer)
            o_carrot_from_opn.SetValue(value)
        End Set
    End Property
    '<summary>
    '士気を増やします
    '</summary>
    Public Sub IncreaseMorale(ByVal num As Integer)
        ' Only Morale, Wood, Stone, Happiness, Reserve and Turns have Increase/Decrease.
        ' Population, Gold, Food, Soldiers and Rank change only through their setters.
        o_carrot_from_opn.Increment(num)
    End Sub
    '<summary>
    '士気を減らします
    '</summary>
    Public Sub DecreaseMorale(ByVal num As Integer)
        o_carrot_from_opn.Decrement(num)
    End Sub
    Public Property Wood() As Integer
        Get
            Return CInt(o_cabbage_from_opn.GetValue)
        End Get
        Set(value As Integer)
            o_cabbage_from_opn.SetValue(value)
        End Set
    End Property
    '<summary>
    '木材を増やします
    '</summary>
    Public Sub IncreaseWood(ByVal num As Integer)
        o_cabbage_from_opn.Increment(num)
    End Sub
    '<summary>
    '木材を減らします
    '</summary>
    Public Sub DecreaseWood(ByVal num As Integer)
        o_cabbage_from_opn.Decrement(num)
    End Sub
    Public Property Stone() As Integer
        Get
            Return CInt(o_chicken_from_opn.GetValue)
        End Get
        Set(value As Integer)
            o_chicken_from_opn.SetValue(value)
        End Set
    End Property
    '<summary>
    '石材を増やします
    '</summary>
    Public Sub IncreaseStone(ByVal num As Integer)
        o_chicken_from_opn.Increment(num)
    End Sub
    '<summary>
    '石材を減らします
    '</summary>
    Public Sub DecreaseStone(ByVal num As Integer)
        o_chicken_from_opn.Decrement(num)
    End Sub

    Public Property IsUnlocked() As Boolean
        Get
            ' Only exactly 1 reads as True. Any other stored value, e.g. 2 loaded from a save
            ' string, reads as False. The setter writes only 0 or 1.
            If o_chiness_cabbage_from_opn.GetValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value Then
                o_chiness_cabbage_from_opn.SetValue(1)
            Else
                o_chiness_cabbage_from_opn.SetValue(0)
            End If
        End Set
    End Property
    Public Property Rank() As Integer
        Get
            Return CInt(o_grape_from_opn.GetValue)
        End Get
        Set(value As Integer)
            o_grape_from_opn.SetValue(value)
        End Set
    End Property
    Public Property Happiness() As Integer
        Get
            Return CInt(o_malhana_from_opn.GetValue)
        End Get
        Set(value As Integer)
            o_malhana_from_opn.SetValue(value)
        End Set
    End Property
    '<summary>
    '幸福度を増やします
    '</summary>
    Public Sub IncreaseHappiness(ByVal num As Integer)
        o_malhana_from_opn.Increment(num)
    End Sub
    '<summary>
    '幸福度を減らします
    '</summary>
    Public Sub DecreaseHappiness(ByVal num As Integer)
        o_malhana_from_opn.Decrement(num)
    End Sub
    Public Property Reserve() As Integer
        Get
            Return CInt(o_seaweed_from_opn.GetValue)
        End Get
        Set(value As Integer)
            o_seaweed_from_opn.SetValue(value)
        End Set
    End Property
    '<summary>
    '備蓄を増やします
    '</summary>
    Public Sub IncreaseReserve(ByVal num As Integer)
        o_seaweed_from_opn.Increment(num)
    End Sub
    '<summary>
    '備蓄を減らします
    '</summary>
    Public Sub DecreaseReserve(ByVal num As Integer)
        o_seaweed_from_opn.Decrement(num)
    End Sub
    Public Property Turns() As Integer
        Get
            Return CInt(o_pumpkin_from_opn.GetValue)
        End Get
        Set(value As Integer)
            o_pumpkin_from_opn.SetValue(value)
        End Set
    End Property
    '<summary>
    'ターン数を増やします
    '</summary>
    Public Sub IncreaseTurns(ByVal num As Integer)
        o_pumpkin_from_opn.Increment(num)
    End Sub
    '<summary>
    'ターン数を減らします
    '</summary>
    Public Sub DecreaseTurns(ByVal num As Integer)
        o_pumpkin_from_opn.Decrement(num)
    End Sub
#End Region
    ''' <summary>
    ''' Every counter gets the same sro, 0 and an empty string. Both constructors call this before
    ''' any value is set, so every property works right after construction.
    ''' </summary>
    Private Sub CreateCounters(ByRef sro As String)
        '生成
        o_lvl_from_opn = New BoundedCounter(sro, 0, "")
        o_exp_from_opn = New BoundedCounter(sro, 0, "")
        o_tamary_from_opn = New BoundedCounter(sro, 0, "")
        o_wheat_from_opn = New BoundedCounter(sro, 0, "")
        o_carrot_from_opn = New BoundedCounter(sro, 0, "")
        o_cabbage_from_opn = New BoundedCounter(sro, 0, "")
        o_chicken_from_opn = New BoundedCounter(sro, 0, "")
        o_chiness_cabbage_from_opn = New BoundedCounter(sro, 0, "")
        o_grape_from_opn = New BoundedCounter(sro, 0, "")
        o_malhana_from_opn = New BoundedCounter(sro, 0, "")
        o_seaweed_from_opn = New BoundedCounter(sro, 0, "")
        o_pumpkin_from_opn = New BoundedCounter(sro, 0, "")
    End Sub
    Public Sub New(ByRef sro As String)
        CreateCounters(sro)
    End Sub
    ''' <summary>
    ''' Twelve values joined by ";" in field order, so a full string has 11 semicolons. IsUnlocked
    ''' is stored as 0 or 1.
    ''' </summary>
    Public Function ToSaveString() As String
        Return Join(New String() {CStr(o_lvl_from_opn.GetValue), _
                                    CStr(o_exp_from_opn.GetValue), _
                                    CStr(o_tamary_from_opn.GetValue), _
                                    CStr(o_wheat_from_opn.GetValue), _
                                    CStr(o_carrot_from_opn.GetValue), _
                                    CStr(o_cabbage_from_opn.GetValue), _
                                    CStr(o_chicken_from_opn.GetValue), _
                                    CStr(o_chiness_cabbage_from_opn.GetValue), _
                                    CStr(o_grape_from_opn.GetValue), _
                                    CStr(o_malhana_from_opn.GetValue), _
                                    CStr(o_seaweed_from_opn.GetValue), _
                                    CStr(o_pumpkin_from_opn.GetValue)}, _
                                    ";")
    End Function
    Public Sub New(ByRef sro As String, ByVal strSource As String)
        CreateCounters(sro)

        ' Split always yields at least one element. An empty strSource therefore reaches CInt("")
        ' and throws InvalidCastException, as does any non-numeric field. A Nothing strSource
        ' throws on Split.
        Dim ary() As String = strSource.Split(";"c)
        ' Each UBound guard lets a shorter string load. E.g. "5;7" sets only the first two
        ' counters, and the rest keep their created values. Fields past the twelfth are ignored.
        If UBound(ary) >= 0 Then o_lvl_from_opn.SetValue(CInt(ary(0)))
        If UBound(ary) >= 1 Then o_exp_from_opn.SetValue(CInt(ary(1)))
        If UBound(ary) >= 2 Then o_tamary_from_opn.SetValue(CInt(ary(2)))
        If UBound(ary) >= 3 Then o_wheat_from_opn.SetValue(CInt(ary(3)))
        If UBound(ary) >= 4 Then o_carrot_from_opn.SetValue(CInt(ary(4)))
        If UBound(ary) >= 5 Then o_cabbage_from_opn.SetValue(CInt(ary(5)))
        If UBound(ary) >= 6 Then o_chicken_from_opn.SetValue(CInt(ary(6)))
        If UBound(ary) >= 7 Then o_chiness_cabbage_from_opn.SetValue(CInt(ary(7)))
        If UBound(ary) >= 8 Then o_grape_from_opn.SetValue(CInt(ary(8)))
        If UBound(ary) >= 9 Then o_malhana_from_opn.SetValue(CInt(ary(9)))
        If UBound(ary) >= 10 Then o_seaweed_from_opn.SetValue(CInt(ary(10)))
        If UBound(ary) >= 11 Then o_pumpkin_from_opn.SetValue(CInt(ary(11)))

    End Sub
End Class
