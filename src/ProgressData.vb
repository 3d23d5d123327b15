' Holds twelve numeric kingdom values, each in its own BoundedCounter, behind typed properties,
' and converts them to and from one semicolon-separated save string. Both constructors call
' CreateCounters first and pass their sro argument on to every counter; the second constructor
' then overwrites counters from the string. ToSaveString writes the fields in the same order the
' loading constructor reads them, so a value saved at position 1 comes back as Gold. Morale, Wood,
' Stone, Happiness, Reserve and Turns also have Increase and Decrease methods that pass the amount
' straight to the counter.
Option Strict On
Option Explicit On
Public Class ProgressData

#Region "トークン"
        ''' <summary>
        ''' Declaration order matches the save order: population, gold, food, soldiers, morale,
        ''' wood, stone, unlocked, rank, happiness, reserve, turns.
        ''' </summary>
        Private populationCounter As BoundedCounter
        Private goldCounter As BoundedCounter
        Private foodCounter As BoundedCounter
        Private soldiersCounter As BoundedCounter
        Private moraleCounter As BoundedCounter
        Private woodCounter As BoundedCounter
        Private stoneCounter As BoundedCounter
        Private unlockedCounter As BoundedCounter
        Private rankCounter As BoundedCounter
        Private happinessCounter As BoundedCounter
        Private reserveCounter As BoundedCounter
        Private turnsCounter As BoundedCounter
#End Region
#Region "プロパティ"
    ''' <summary>
    ''' Setters hand the Integer to the counter and getters convert its value back with CInt, as in
    ''' every numeric property here.
    ''' </summary>
    Public Property Population() As Integer
        Get
            Return CInt(populationCounter.GetValue)
        End Get
        Set(value As Integer)
            populationCounter.SetValue(value)
        End Set
    End Property
    Public Property Gold() As Integer
        Get
            Return CInt(goldCounter.GetValue)
        End Get
        Set(value As Integer)
            goldCounter.SetValue(value)
        End Set
    End Property
    Public Property Food() As Integer
        Get
            Return CInt(foodCounter.GetValue)
        End Get
        Set(value As Integer)
            foodCounter.SetValue(value)
        End Set
    End Property
    Public Property Soldiers() As Integer
        Get
            Return CInt(soldiersCounter.GetValue)
        End Get
        Set(value As Integer)
            soldiersCounter.SetValue(value)
        End Set
    End Property
    Public Property Morale() As Integer
        Get
            Return CInt(moraleCounter.GetValue)
        End Get
        Set(value As Integer)
            moraleCounter.SetValue(value)
        End Set
    End Property
    '<summary>
    '士気を増やします
    '</summary>
    Public Sub IncreaseMorale(ByVal num As Integer)
        moraleCounter.Increment(num)
    End Sub
    '<summary>
    '士気を減らします
    '</summary>
    Public Sub DecreaseMorale(ByVal num As Integer)
        moraleCounter.Decrement(num)
    End Sub
    Public Property Wood() As Integer
        Get
            Return CInt(woodCounter.GetValue)
        End Get
        Set(value As Integer)
            woodCounter.SetValue(value)
        End Set
    End Property
    '<summary>
    '木材を増やします
    '</summary>
    Public Sub IncreaseWood(ByVal num As Integer)
        woodCounter.Increment(num)
    End Sub
    '<summary>
    '木材を減らします
    '</summary>
    Public Sub DecreaseWood(ByVal num As Integer)
        woodCounter.Decrement(num)
    End Sub
    Public Property Stone() As Integer
        Get
            Return CInt(stoneCounter.GetValue)
        End Get
        Set(value As Integer)
            stoneCounter.SetValue(value)
        End Set
    End Property
    '<summary>
    '石材を増やします
    '</summary>
    Public Sub IncreaseStone(ByVal num As Integer)
        stoneCounter.Increment(num)
    End Sub
    '<summary>
    '石材を減らします
    '</summary>
    Public Sub DecreaseStone(ByVal num As Integer)
        stoneCounter.Decrement(num)
    End Sub

    ''' <summary>
    ''' Stored as 1 or 0 so it fits a counter and the numeric save string; a loaded number other
    ''' than 1 makes it read False.
    ''' </summary>
    Public Property IsUnlocked() As Boolean
        Get
            If unlockedCounter.GetValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value Then
                unlockedCounter.SetValue(1)
            Else
                unlockedCounter.SetValue(0)
            End If
        End Set
    End Property
    Public Property Rank() As Integer
        Get
            Return CInt(rankCounter.GetValue)
        End Get
        Set(value As Integer)
            rankCounter.SetValue(value)
        End Set
    End Property
    Public Property Happiness() As Integer
        Get
            Return CInt(happinessCounter.GetValue)
        End Get
        Set(value As Integer)
            happinessCounter.SetValue(value)
        End Set
    End Property
    '<summary>
    '幸福度を増やします
    '</summary>
    Public Sub IncreaseHappiness(ByVal num As Integer)
        happinessCounter.Increment(num)
    End Sub
    '<summary>
    '幸福度を減らします
    '</summary>
    Public Sub DecreaseHappiness(ByVal num As Integer)
        happinessCounter.Decrement(num)
    End Sub
    Public Property Reserve() As Integer
        Get
            Return CInt(reserveCounter.GetValue)
        End Get
        Set(value As Integer)
            reserveCounter.SetValue(value)
        End Set
    End Property
    '<summary>
    '備蓄を増やします
    '</summary>
    Public Sub IncreaseReserve(ByVal num As Integer)
        reserveCounter.Increment(num)
    End Sub
    '<summary>
    '備蓄を減らします
    '</summary>
    Public Sub DecreaseReserve(ByVal num As Integer)
        reserveCounter.Decrement(num)
    End Sub
    Public Property Turns() As Integer
        Get
            Return CInt(turnsCounter.GetValue)
        End Get
        Set(value As Integer)
            turnsCounter.SetValue(value)
        End Set
    End Property
    '<summary>
    'ターン数を増やします
    '</summary>
    Public Sub IncreaseTurns(ByVal num As Integer)
        turnsCounter.Increment(num)
    End Sub
    '<summary>
    'ターン数を減らします
    '</summary>
    Public Sub DecreaseTurns(ByVal num As Integer)
        turnsCounter.Decrement(num)
    End Sub
#End Region
    ''' <summary>
    ''' Gives all twelve counters identical constructor arguments, so they differ only in the values
    ''' set on them later.
    ''' </summary>
    Private Sub CreateCounters(ByRef sro As String)
        '生成
        populationCounter = New BoundedCounter(sro, 0, "")
        goldCounter = New BoundedCounter(sro, 0, "")
        foodCounter = New BoundedCounter(sro, 0, "")
        soldiersCounter = New BoundedCounter(sro, 0, "")
        moraleCounter = New BoundedCounter(sro, 0, "")
        woodCounter = New BoundedCounter(sro, 0, "")
        stoneCounter = New BoundedCounter(sro, 0, "")
        unlockedCounter = New BoundedCounter(sro, 0, "")
        rankCounter = New BoundedCounter(sro, 0, "")
        happinessCounter = New BoundedCounter(sro, 0, "")
        reserveCounter = New BoundedCounter(sro, 0, "")
        turnsCounter = New BoundedCounter(sro, 0, "")
    End Sub
    ''' <summary>
    ''' Fresh state: nothing is set here, so every counter keeps the value its construction gives.
    ''' </summary>
    Public Sub New(ByRef sro As String)
        CreateCounters(sro)
    End Sub
    ''' <summary>
    ''' Joins the twelve fields in fixed order with ";", with IsUnlocked saved as 1 or 0; Population
    ''' 120 and Gold 50 with the rest 0 give a string starting "120;50;0;0".
    ''' </summary>
    Public Function ToSaveString() As String
        Return Join(New String() {CStr(populationCounter.GetValue), _
                                    CStr(goldCounter.GetValue), _
                                    CStr(foodCounter.GetValue), _
                                    CStr(soldiersCounter.GetValue), _
                                    CStr(moraleCounter.GetValue), _
                                    CStr(woodCounter.GetValue), _
                                    CStr(stoneCounter.GetValue), _
                                    CStr(unlockedCounter.GetValue), _
                                    CStr(rankCounter.GetValue), _
                                    CStr(happinessCounter.GetValue), _
                                    CStr(reserveCounter.GetValue), _
                                    CStr(turnsCounter.GetValue)}, _
                                    ";")
    End Function
    ''' <summary>
    ''' Reads fields by position and sets only those present, so a string with 3 fields sets
    ''' population, gold and food and leaves the other nine as created. Fields past index 11 are
    ''' ignored. Each present field goes through CInt, so an empty or non-numeric field makes
    ''' construction fail. That includes the single empty field that Split returns for an empty
    ''' string.
    ''' </summary>
    Public Sub New(ByRef sro As String, ByVal strSource As String)
        CreateCounters(sro)

        ' Split always yields at least one element, so UBound is 0 or more and index 0 is always
        ' read.
        Dim ary() As String = strSource.Split(";"c)
        If UBound(ary) >= 0 Then populationCounter.SetValue(CInt(ary(0)))
        If UBound(ary) >= 1 Then goldCounter.SetValue(CInt(ary(1)))
        If UBound(ary) >= 2 Then foodCounter.SetValue(CInt(ary(2)))
        If UBound(ary) >= 3 Then soldiersCounter.SetValue(CInt(ary(3)))
        If UBound(ary) >= 4 Then moraleCounter.SetValue(CInt(ary(4)))
        If UBound(ary) >= 5 Then woodCounter.SetValue(CInt(ary(5)))
        If UBound(ary) >= 6 Then stoneCounter.SetValue(CInt(ary(6)))
        If UBound(ary) >= 7 Then unlockedCounter.SetValue(CInt(ary(7)))
        If UBound(ary) >= 8 Then rankCounter.SetValue(CInt(ary(8)))
        If UBound(ary) >= 9 Then happinessCounter.SetValue(CInt(ary(9)))
        If UBound(ary) >= 10 Then reserveCounter.SetValue(CInt(ary(10)))
        If UBound(ary) >= 11 Then turnsCounter.SetValue(CInt(ary(11)))

    End Sub
End Class
