'====================================================================================================
'ゲームのデータ管理クラス
'====================================================================================================
Public Class KingdomState

    ''' <summary>
    ''' Every numeric game value is held in a BoundedCounter and exposed through the Integer
    ''' properties below. The properties and the Add/Remove helpers all go through the counter's
    ''' SetValue, Increment and Decrement.
    ''' </summary>
    Private lumberCounter As BoundedCounter
    Private stoneCounter As BoundedCounter
    Private fundsCounter As BoundedCounter
    Private materialsCounter As BoundedCounter
    Private turnCountCounter As BoundedCounter
    Private workersCounter As BoundedCounter
    ''' <summary>
    ''' Written as field 6 of the save string by Format and read back by Parse. BuildSaveSummary
    ''' also uses it to turn elapsed seconds into text.
    ''' </summary>
    Private versionInfo As New VersionTriple()
    Private touristsCounter As BoundedCounter
    Private kingdomPointsCounter As BoundedCounter
    Private ordersCounter As BoundedCounter
    ''' <summary>
    ''' Upgrade purchases, one CoordBlock per reward kind. Slot0 and Slot1 both hold the kind, Slot2
    ''' holds the level, and the collection key is "ID" plus the kind.
    ''' </summary>
    Private upgrades As New Collection()
    Private foodCounter As BoundedCounter
    Private ordinanceSlotsCounter As BoundedCounter
    Private unitSlotsCounter As BoundedCounter
    Private populationCounter As BoundedCounter
    ''' <summary>
    ''' Decrees, one TripleCounter per ordinance slot. ValueA is the slot and the key; ValueB is the
    ''' policy number, and 0 means the slot is empty.
    ''' </summary>
    Private decrees As New Collection()
    ''' <summary>
    ''' One StatBlock per city, keyed by city id in Slot0. Slot1 is fame and Flag2 marks the city as
    ''' advertised this turn. Slot3 and Slot5 are per-season tallies that reset at each season
    ''' start. Slot4 and Slot6 hold the matching running totals.
    ''' </summary>
    Private cities As New Collection()
    Private discontentCounter As BoundedCounter
    ''' <summary>
    ''' Statistic records, one CounterArray each. ValueA is a sequential id and key, ValueB the
    ''' RecordScope, and ValueC the history level, where 0 is the current period.
    ''' </summary>
    Private statRecords As New Collection()
    Private moraleCounter As BoundedCounter
    Private artisansCounter As BoundedCounter
    Private farmersCounter As BoundedCounter
    Private merchantsCounter As BoundedCounter
    Private progressCounter As BoundedCounter
    ''' <summary>
    ''' Achievements as ProfileBlocks. Slot0 is the id and key, Text3 the title matched by
    ''' CheckAchievements, Slot4 the display order and Flag2 the unlocked flag.
    ''' </summary>
    Private achievements As New Collection()
    Private renownCounter As BoundedCounter
    Private aidUsedCounter As BoundedCounter
    ''' <summary>
    ''' Set by StartTurnClock and StartNewGame. BuildSaveSummary measures play time from here and
    ''' then moves it forward to the moment of the call.
    ''' </summary>
    Private startTime As Date

    ''' <summary>
    ''' These match the highest history level created by StartNewGame, which adds levels 0 to 12 for
    ''' each log scope.
    ''' </summary>
    Public Const MaxRecordLevel As Integer = 12
    Public Const MaxYearLevel As Integer = 12
    Public Const MaxSeasonLevel As Integer = 12

    Public Property Lumber As Integer
        Get
            ' The counter's value is narrowed with CInt. Every property of this shape reads and
            ' writes the same counter that the Add/Remove helpers change.
            Return CInt(lumberCounter.GetValue())
        End Get
        Set(value As Integer)
            lumberCounter.SetValue(value)
        End Set
    End Property

    Public Property Stone As Integer
        Get
            Return CInt(stoneCounter.GetValue())
        End Get
        Set(value As Integer)
            stoneCounter.SetValue(value)
        End Set
    End Property

    Public Property Funds As Integer
        Get
            Return CInt(fundsCounter.GetValue())
        End Get
        Set(value As Integer)
            fundsCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddFunds(ByVal amount As Integer)
        ' Increments go straight to the counter, so any limit the counter enforces, such as the
        ' funds maximum set in the constructor, applies here too.
        fundsCounter.Increment(amount)
    End Sub

    Public Sub SpendFunds(ByVal amount As Integer)
        ' Nothing here checks the balance first. Callers such as TryActivateCity and
        ' PayMaintenance compare Funds against the cost before they spend.
        fundsCounter.Decrement(amount)
    End Sub

    Public Property Materials As Integer
        Get
            Return CInt(materialsCounter.GetValue())
        End Get
        Set(value As Integer)
            materialsCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddMaterials(ByVal amount As Integer)
        materialsCounter.Increment(amount)
    End Sub

    Public Sub SpendMaterials(ByVal amount As Integer)
        materialsCounter.Decrement(amount)
    End Sub

    Public Property TurnCount As Integer
        Get
            ' The turn number is zero-based. Year, Season and TurnOfSeason all derive from it, and
            ' AdvanceTurn raises it by one each turn.
            Return CInt(turnCountCounter.GetValue())
        End Get
        Set(value As Integer)
            turnCountCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddTurns(ByVal amount As Integer)
        turnCountCounter.Increment(amount)
    End Sub

    Public Sub RemoveTurns(ByVal amount As Integer)
        turnCountCounter.Decrement(amount)
    End Sub

    Public Property Workers As Integer
        Get
            Return CInt(workersCounter.GetValue())
        End Get
        Set(value As Integer)
            workersCounter.SetValue(value)
        End Set
    End Property

    Public Property Tourists As Integer
        Get
            ' Although named for tourists, this counter is reset to 0 each turn by AdvanceTurn and
            ' compared against Orders by HasSpareOrders. It is raised by PurchaseOption and by
            ' unfinished buildings, so it counts orders used this turn.
            Return CInt(touristsCounter.GetValue())
        End Get
        Set(value As Integer)
            touristsCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddTourists(ByVal amount As Integer)
        touristsCounter.Increment(amount)
    End Sub

    Public Sub RemoveTourists(ByVal amount As Integer)
        touristsCounter.Decrement(amount)
    End Sub

    ''' <summary>
    ''' Kingdom points are spent by PurchaseOption. CreateOptionRow compares them against upgrade
    ''' costs to mark unaffordable rows.
    ''' </summary>
    Public Property KingdomPoints As Integer
        Get
            Return CInt(kingdomPointsCounter.GetValue())
        End Get
        Set(value As Integer)
            kingdomPointsCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddKingdomPoints(ByVal amount As Integer)
        kingdomPointsCounter.Increment(amount)
    End Sub

    Public Sub RemoveKingdomPoints(ByVal amount As Integer)
        kingdomPointsCounter.Decrement(amount)
    End Sub

    Public Property Orders As Integer
        Get
            Return CInt(ordersCounter.GetValue())
        End Get
        Set(value As Integer)
            ordersCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddOrders(ByVal amount As Integer)
        ordersCounter.Increment(amount)
    End Sub

    Public Sub RemoveOrders(ByVal amount As Integer)
        ordersCounter.Decrement(amount)
    End Sub

    Public Property Food As Integer
        Get
            Return CInt(foodCounter.GetValue())
        End Get
        Set(value As Integer)
            foodCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddFood(ByVal amount As Integer)
        foodCounter.Increment(amount)
    End Sub

    Public Sub RemoveFood(ByVal amount As Integer)
        foodCounter.Decrement(amount)
    End Sub

    Public Property OrdinanceSlots As Integer
        Get
            ' GetOrdinanceCapacity returns this value unchanged. Population bonuses and Ordinance
            ' purchases raise it.
            Return CInt(ordinanceSlotsCounter.GetValue())
        End Get
        Set(value As Integer)
            ordinanceSlotsCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddOrdinanceSlots(ByVal amount As Integer)
        ordinanceSlotsCounter.Increment(amount)
    End Sub

    Public Sub RemoveOrdinanceSlots(ByVal amount As Integer)
        ordinanceSlotsCounter.Decrement(amount)
    End Sub

    Public Property UnitSlots As Integer
        Get
            Return CInt(unitSlotsCounter.GetValue())
        End Get
        Set(value As Integer)
            unitSlotsCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddUnitSlots(ByVal amount As Integer)
        unitSlotsCounter.Increment(amount)
    End Sub

    Public Sub RemoveUnitSlots(ByVal amount As Integer)
        unitSlotsCounter.Decrement(amount)
    End Sub

    Public Property Population As Integer
        Get
            ' This value is not a citizen count. AdvanceTurn treats it as the number of population
            ' bonuses already granted and uses it as the index where the next scan of the bonus
            ' list starts.
            Return CInt(populationCounter.GetValue())
        End Get
        Set(value As Integer)
            populationCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddPopulation(ByVal amount As Integer)
        populationCounter.Increment(amount)
    End Sub

    Public Sub RemovePopulation(ByVal amount As Integer)
        populationCounter.Decrement(amount)
    End Sub

    Public Property Discontent As Integer
        Get
            ' ConsumeFood sets this to 0 when food covers the population and raises it by 1 when
            ' it does not. SpawnVisitors halves its chance while this is above 0, and
            ' GenerateVisitors drops its first-pass chance to 0.
            Return CInt(discontentCounter.GetValue())
        End Get
        Set(value As Integer)
            discontentCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddDiscontent(ByVal amount As Integer)
        discontentCounter.Increment(amount)
    End Sub

    Public Sub RelieveDiscontent(ByVal amount As Integer)
        discontentCounter.Decrement(amount)
    End Sub

    Public Property Morale As Integer
        Get
            Return CInt(moraleCounter.GetValue())
        End Get
        Set(value As Integer)
            moraleCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddMorale(ByVal amount As Integer)
        moraleCounter.Increment(amount)
    End Sub

    Public Sub ReduceMorale(ByVal amount As Integer)
        moraleCounter.Decrement(amount)
    End Sub

    Public Property Artisans As Integer
        Get
            Return CInt(artisansCounter.GetValue())
        End Get
        Set(value As Integer)
            artisansCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddArtisans(ByVal amount As Integer)
        artisansCounter.Increment(amount)
    End Sub

    Public Sub RemoveArtisans(ByVal amount As Integer)
        artisansCounter.Decrement(amount)
    End Sub

    Public Property Farmers As Integer
        Get
            Return CInt(farmersCounter.GetValue())
        End Get
        Set(value As Integer)
            farmersCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddFarmers(ByVal amount As Integer)
        farmersCounter.Increment(amount)
    End Sub

    Public Sub RemoveFarmers(ByVal amount As Integer)
        farmersCounter.Decrement(amount)
    End Sub

    Public Property Merchants As Integer
        Get
            Return CInt(merchantsCounter.GetValue())
        End Get
        Set(value As Integer)
            merchantsCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddMerchants(ByVal amount As Integer)
        merchantsCounter.Increment(amount)
    End Sub

    Public Sub RemoveMerchants(ByVal amount As Integer)
        merchantsCounter.Decrement(amount)
    End Sub

    Public Property Progress As Integer
        Get
            ' GetProgressLevel maps this value to a level from 0 to 10. AdvanceTurn raises it by 1
            ' while MilitaryTraining is in force and lowers it by 4 otherwise.
            Return CInt(progressCounter.GetValue())
        End Get
        Set(value As Integer)
            progressCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddProgress(ByVal amount As Integer)
        progressCounter.Increment(amount)
    End Sub

    Public Sub RemoveProgress(ByVal amount As Integer)
        progressCounter.Decrement(amount)
    End Sub

    Public Property Renown As Integer
        Get
            Return CInt(renownCounter.GetValue())
        End Get
        Set(value As Integer)
            renownCounter.SetValue(value)
        End Set
    End Property

    Public Sub AddRenown(ByVal amount As Integer)
        renownCounter.Increment(amount)
    End Sub

    Public Sub RemoveRenown(ByVal amount As Integer)
        renownCounter.Decrement(amount)
    End Sub

    Public Property AidUsed As Boolean
        Get
            Dim used As Boolean
            ' The flag is stored as 1 or 0 in a counter so that it serialises as field 26 like the
            ' numbers. Any stored value other than 1 reads as False.
            If aidUsedCounter.GetValue() = 1 Then
                used = True
            Else
                used = False
            End If
            Return used
        End Get
        Set(value As Boolean)
            ' True is stored as 1 and anything else as 0. PurchaseOption sets it after buying a
            ' jewel, and AdvanceTurn clears it.
            If value Then
                aidUsedCounter.SetValue(1)
                Return
            End If
            aidUsedCounter.SetValue(0)
        End Set
    End Property

    '初期化
    Public Sub New()
        ' Each counter starts at 0. The funds counter is the only one given an explicit MaxValue
        ' here. The collections are created by their field initialisers, so a fresh instance
        ' starts with no cities, records or achievements until StartNewGame or DeserializeState
        ' fills them.
        lumberCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        stoneCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        fundsCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        fundsCounter.MaxValue = 999999999
        materialsCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        turnCountCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        workersCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        touristsCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        kingdomPointsCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        ordersCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        foodCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        ordinanceSlotsCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        unitSlotsCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        populationCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        discontentCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        moraleCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        artisansCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        farmersCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        merchantsCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        progressCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        renownCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        aidUsedCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
    End Sub

    '初期化
    Private Sub ResetAll()
        ' Values are zeroed in place rather than the counters being recreated, so the funds
        ' MaxValue set in the constructor survives. startTime is left unchanged. Clearing the
        ' keyed collections is needed before reloading, because adding a key that already exists
        ' to a Collection raises an ArgumentException.
        lumberCounter.SetValue(0)
        stoneCounter.SetValue(0)
        fundsCounter.SetValue(0)
        materialsCounter.SetValue(0)
        turnCountCounter.SetValue(0)
        workersCounter.SetValue(0)
        versionInfo.Reset()
        touristsCounter.SetValue(0)
        kingdomPointsCounter.SetValue(0)
        ordersCounter.SetValue(0)
        upgrades.Clear()
        foodCounter.SetValue(0)
        ordinanceSlotsCounter.SetValue(0)
        unitSlotsCounter.SetValue(0)
        populationCounter.SetValue(0)
        decrees.Clear()
        cities.Clear()
        discontentCounter.SetValue(0)
        statRecords.Clear()
        moraleCounter.SetValue(0)
        artisansCounter.SetValue(0)
        farmersCounter.SetValue(0)
        merchantsCounter.SetValue(0)
        progressCounter.SetValue(0)
        achievements.Clear()
        renownCounter.SetValue(0)
        aidUsedCounter.SetValue(0)
    End Sub

    'ゲームデータの文字列化
    Public Function SerializeState() As String
        ' The save format is 27 fields, indexes 0 to 26, joined with "/". Collection fields list
        ' their items joined with ":". The index of each value here must match the index
        ' DeserializeState reads it from, and no item's text may contain "/" or ":".
        Dim parts(26) As String
        parts(0) = CStr(lumberCounter.GetValue())
        parts(1) = CStr(stoneCounter.GetValue())
        parts(2) = CStr(fundsCounter.GetValue())
        parts(3) = CStr(materialsCounter.GetValue())
        parts(4) = CStr(turnCountCounter.GetValue())
        parts(5) = CStr(workersCounter.GetValue())
        parts(6) = versionInfo.Format()
        parts(7) = CStr(touristsCounter.GetValue())
        parts(8) = CStr(kingdomPointsCounter.GetValue())
        parts(9) = CStr(ordersCounter.GetValue())

        ' Items are appended with a trailing ":", and the last character is then removed. Three
        ' upgrades A, B and C give "A:B:C".
        For Each upgrade As CoordBlock In upgrades
            parts(10) = parts(10) & upgrade.Serialize() & ":"
        Next
        parts(10) = MiscTools.RemoveLastChar(parts(10))

        parts(11) = CStr(foodCounter.GetValue())
        parts(12) = CStr(ordinanceSlotsCounter.GetValue())
        parts(13) = CStr(unitSlotsCounter.GetValue())
        parts(14) = CStr(populationCounter.GetValue())

        For Each decree As TripleCounter In decrees
            parts(15) = parts(15) & decree.ToText() & ":"
        Next
        parts(15) = MiscTools.RemoveLastChar(parts(15))

        For Each city As StatBlock In cities
            parts(16) = parts(16) & city.Serialize() & ":"
        Next
        parts(16) = MiscTools.RemoveLastChar(parts(16))

        parts(17) = CStr(discontentCounter.GetValue())

        For Each record As CounterArray In statRecords
            parts(18) = parts(18) & record.ToText() & ":"
        Next
        parts(18) = MiscTools.RemoveLastChar(parts(18))

        parts(19) = CStr(moraleCounter.GetValue())
        parts(20) = CStr(artisansCounter.GetValue())
        parts(21) = CStr(farmersCounter.GetValue())
        parts(22) = CStr(merchantsCounter.GetValue())
        parts(23) = CStr(progressCounter.GetValue())

        For Each achievement As ProfileBlock In achievements
            parts(24) = parts(24) & achievement.Serialize() & ":"
        Next
        parts(24) = MiscTools.RemoveLastChar(parts(24))

        parts(25) = CStr(renownCounter.GetValue())
        parts(26) = CStr(aidUsedCounter.GetValue())

        Dim text As String
        ' Fields for empty collections stay unset in the array. Example: 5 lumber, 3 stone and no
        ' upgrades give a string that starts "5/3/" and has an empty field 10 between its
        ' neighbours.
        text = Join(parts, "/")
        Return text
    End Function

    '文字列からゲームデータを復元
    Public Sub DeserializeState(ByVal data As String)
        ' Fields are read by position, so older strings with fewer fields load their first fields
        ' and leave the rest at the values ResetAll gave them. Each numeric field goes through
        ' CInt, so it must hold a number.
        Dim parts() As String = data.Split("/"c)

        ' ResetAll must run before any Add below. Otherwise loading on top of existing state would
        ' add duplicate collection keys and mix old items with the loaded ones.
        ResetAll()

        If UBound(parts) >= 0 Then
            lumberCounter.SetValue(CInt(parts(0)))
        End If
        If UBound(parts) >= 1 Then
            stoneCounter.SetValue(CInt(parts(1)))
        End If
        If UBound(parts) >= 2 Then
            fundsCounter.SetValue(CInt(parts(2)))
        End If
        If UBound(parts) >= 3 Then
            materialsCounter.SetValue(CInt(parts(3)))
        End If
        If UBound(parts) >= 4 Then
            turnCountCounter.SetValue(CInt(parts(4)))
        End If
        If UBound(parts) >= 5 Then
            workersCounter.SetValue(CInt(parts(5)))
        End If
        If UBound(parts) >= 6 Then
            versionInfo.Parse(parts(6))
        End If
        If UBound(parts) >= 7 Then
            touristsCounter.SetValue(CInt(parts(7)))
        End If
        If UBound(parts) >= 8 Then
            kingdomPointsCounter.SetValue(CInt(parts(8)))
        End If
        If UBound(parts) >= 9 Then
            ordersCounter.SetValue(CInt(parts(9)))
        End If

        ' An empty field means an empty collection and is skipped. Otherwise each ":" item is
        ' parsed by the item constructor and keyed by its own id, so two items with the same id in
        ' one field would raise on Add.
        If UBound(parts) >= 10 AndAlso parts(10) <> "" Then
            Dim items() As String = parts(10).Split(":"c)
            For i As Integer = 0 To items.Length - 1
                Dim upgrade As New CoordBlock("体験版　僕は王国行政官プラス", items(i))
                upgrades.Add(upgrade, "ID" & CStr(upgrade.Slot0))
            Next
        End If

        If UBound(parts) >= 11 Then
            foodCounter.SetValue(CInt(parts(11)))
        End If
        If UBound(parts) >= 12 Then
            ordinanceSlotsCounter.SetValue(CInt(parts(12)))
        End If
        If UBound(parts) >= 13 Then
            unitSlotsCounter.SetValue(CInt(parts(13)))
        End If
        If UBound(parts) >= 14 Then
            populationCounter.SetValue(CInt(parts(14)))
        End If

        If UBound(parts) >= 15 AndAlso parts(15) <> "" Then
            Dim items() As String = parts(15).Split(":"c)
            For i As Integer = 0 To items.Length - 1
                Dim decree As New TripleCounter("体験版　僕は王国行政官プラス", items(i))
                ' Decrees are keyed by their slot number in ValueA, the same key AddDecree uses.
                decrees.Add(decree, "ID" & CStr(decree.ValueA))
            Next
        End If

        If UBound(parts) >= 16 AndAlso parts(16) <> "" Then
            Dim items() As String = parts(16).Split(":"c)
            For i As Integer = 0 To items.Length - 1
                Dim city As New StatBlock("体験版　僕は王国行政官プラス", items(i))
                cities.Add(city, "ID" & CStr(city.Slot0))
            Next
        End If

        If UBound(parts) >= 17 Then
            discontentCounter.SetValue(CInt(parts(17)))
        End If

        If UBound(parts) >= 18 AndAlso parts(18) <> "" Then
            Dim items() As String = parts(18).Split(":"c)
            For i As Integer = 0 To items.Length - 1
                Dim record As New CounterArray("体験版　僕は王国行政官プラス", items(i))
                ' Records are keyed by their stored ValueA, so the sequential ids from
                ' AddStatRecord carry through a save and reload.
                statRecords.Add(record, "ID" & CStr(record.ValueA))
            Next
        End If

        If UBound(parts) >= 19 Then
            moraleCounter.SetValue(CInt(parts(19)))
        End If
        If UBound(parts) >= 20 Then
            artisansCounter.SetValue(CInt(parts(20)))
        End If
        If UBound(parts) >= 21 Then
            farmersCounter.SetValue(CInt(parts(21)))
        End If
        If UBound(parts) >= 22 Then
            merchantsCounter.SetValue(CInt(parts(22)))
        End If
        If UBound(parts) >= 23 Then
            progressCounter.SetValue(CInt(parts(23)))
        End If

        If UBound(parts) >= 24 AndAlso parts(24) <> "" Then
            Dim items() As String = parts(24).Split(":"c)
            For i As Integer = 0 To items.Length - 1
                Dim achievement As New ProfileBlock("体験版　僕は王国行政官プラス", items(i))
                achievements.Add(achievement, "ID" & CStr(achievement.Slot0))
            Next
        End If

        If UBound(parts) >= 25 Then
            renownCounter.SetValue(CInt(parts(25)))
        End If
        If UBound(parts) >= 26 Then
            ' The stored 1 or 0 is read back by the AidUsed property.
            aidUsedCounter.SetValue(CInt(parts(26)))
        End If
    End Sub

#Region "ターン処理"

    '維持費を払えるかを返す
    Public Function CanAffordUpkeep() As Boolean
        ' The full seasonal bill falls on the turn whose TurnOfSeason equals ReadCounter1, the
        ' last turn of the season. On that turn the check needs base upkeep plus per-turn upkeep;
        ' on every other turn it needs only the per-turn upkeep. Example: base 300, per-turn 120
        ' and funds 400 pass mid-season but fail on the last turn, since 400 is less than 420.
        Dim canPay As Boolean = False
        If TurnOfSeason = [Shared].Events.ReadCounter1() Then
            If Funds >= GetBaseUpkeep() + GetUpkeepCost() Then
                canPay = True
            End If
        ElseIf Funds >= GetUpkeepCost() Then
            canPay = True
        End If
        Return canPay
    End Function

    '維持費の支払いと宣伝
    Public Sub PayMaintenance(ByRef messages As Collection)
        Dim paid As Integer = 0
        ' This uses the same branch rule as CanAffordUpkeep, so a caller that checks first will
        ' not see funds fall below zero from upkeep alone. Each cost function is called again for
        ' the message amount.
        If TurnOfSeason = [Shared].Events.ReadCounter1() Then
            fundsCounter.Decrement(GetBaseUpkeep() + GetUpkeepCost())
            paid = GetBaseUpkeep() + GetUpkeepCost()
        Else
            fundsCounter.Decrement(GetUpkeepCost())
            paid = GetUpkeepCost()
        End If
        [Shared].AddTextEntry(messages, "pay", GetUpkeepCost(), "維持費として" & CStr(paid) & "エニスを支払いました", False, 0, "ffffff")

        Dim advertised As Integer = 0
        ' Only cities flagged by TryActivateCity this turn gain fame. AdvanceTurn clears the
        ' flags, so the gain here depends on this running before the turn advances.
        For Each city As StatBlock In cities
            If city.Flag2 Then
                ' Gain starts at 9 and loses a random 0 up to Value3. Each class tier then has a
                ' chance of a bonus of 8, 5 or 3. Rolls against Value8, Value10 and half of Value7
                ' add 4, subtract 4 and add 7; a higher value makes its roll less likely to pass.
                ' Example: Value3 2 with a loss of 2 gives 7, an Upper bonus makes it 15, and
                ' failing the other three rolls leaves 15.
                Dim gain As Integer = 9
                Dim info As ElevenPartRecord = [Shared].Events.FindEvent(city.Slot0)
                gain -= MiscTools.NextRandom(0, info.Value3)
                Select Case CType(info.Value6, LabelTables.ClassTier)
                    Case LabelTables.ClassTier.Upper
                        If MiscTools.NextRandom(1, 100) >= 20 Then
                            gain += 8
                        End If
                    Case LabelTables.ClassTier.Lower
                        If MiscTools.NextRandom(1, 100) >= 50 Then
                            gain += 5
                        End If
                    Case LabelTables.ClassTier.Middle
                        If MiscTools.NextRandom(1, 100) >= 70 Then
                            gain += 3
                        End If
                End Select
                If MiscTools.NextRandom(1, 100) >= info.Value8 Then
                    gain += 4
                End If
                If MiscTools.NextRandom(1, 100) >= info.Value10 Then
                    gain -= 4
                End If
                If MiscTools.NextRandom(1, 100) >= info.Value7 \ 2 Then
                    gain += 7
                End If
                ' However the rolls fall, an advertised city always gains at least 4 fame.
                If gain < 4 Then
                    gain = 4
                End If
                city.IncrementSlot1(gain)
                advertised += 1
                ' Each city gets its own message key, "advertise1", "advertise2" and so on. The
                ' summary entry below uses the bare key with the final count.
                [Shared].AddTextEntry(messages, "advertise" & CStr(advertised), gain, "都市" & GetRegionName(city.Slot0) & "で知名度が" & CStr(gain) & "上がりました", False, 0, "ffffff")
            End If
        Next
        [Shared].AddTextEntry(messages, "advertise", advertised, CStr(advertised) & "都市で宣伝しました", True, 0, "ffff00")
    End Sub

    '食料の消費
    Public Sub ConsumeFood(ByRef messages As Collection)
        ' When stock covers the total population weight, that amount is eaten and discontent is
        ' cleared. Otherwise the remaining food is discarded to 0 and discontent rises by 1.
        ' Example: food 30 against weight 40 leaves food 0 and discontent one higher.
        If Food >= [Shared].Satisfaction.GetTotalPopulationWeight() Then
            RemoveFood([Shared].Satisfaction.GetTotalPopulationWeight())
            Discontent = 0
            Return
        End If
        Food = 0
        [Shared].AddTextEntry(messages, "nofood", 1, "食料が足りないので住民の不満が高まっています", False, 0, "ff0000")
        AddDiscontent(1)
    End Sub

    'ターンを進める
    Public Sub AdvanceTurn(ByRef messages As Collection)
        ' The turn count rises first, so TurnOfSeason below already refers to the new turn. The
        ' used-order counter is reset to 0 here, and it starts the turn at 1 when any building is
        ' unfinished.
        turnCountCounter.Increment(1)
        touristsCounter.SetValue(0)
        If [Shared].Population.HasUnfinishedBuildings() Then
            touristsCounter.Increment(1)
        End If

        '人口増加ボーナス
        Dim bonuses As Collection = [Shared].Events.GetRoutes()
        Dim bonusCount As Integer = 0
        If Population < bonuses.Count Then
            For i As Integer = Population + 1 To bonuses.Count
                Dim bonus As SnapshotStats = CType(bonuses(i), SnapshotStats)
                If bonus.ValueB <= [Shared].Satisfaction.GetCitizenCount() Then
                    Dim text As String = "人口が" & CStr(bonus.ValueB) & "人を超えたので、"
                    With bonus
                        ' The reward kind in ValueC picks the counter that receives ValueD. A kind
                        ' not listed here still advances Population and adds a message, but grants
                        ' nothing.
                        Select Case CType(.ValueC, LabelTables.BonusKind)
                            Case LabelTables.BonusKind.Resources
                                materialsCounter.Increment(.ValueD)
                                text = text & "資源" & CStr(.ValueD) & "をもらいました"
                            Case LabelTables.BonusKind.Money
                                fundsCounter.Increment(.ValueD)
                                text = text & "お金" & CStr(.ValueD) & "をもらいました"
                            Case LabelTables.BonusKind.OrderIncrease
                                ordersCounter.Increment(.ValueD)
                                text = text & "命令書が" & CStr(.ValueD) & "枚増えました"
                            Case LabelTables.BonusKind.OrdinanceSlotIncrease
                                ordinanceSlotsCounter.Increment(.ValueD)
                                text = text & "条例が" & CStr(.ValueD) & "枠増えました"
                            Case LabelTables.BonusKind.UnitIncrease
                                AddUnitSlots(.ValueD)
                                text = text & "ユニットが" & CStr(.ValueD) & "枠増えました"
                        End Select
                    End With
                    populationCounter.Increment(1)
                    [Shared].AddTextEntry(messages, "popbonus" & CStr(bonusCount + 1), 0, text, False, 0, "ffffff")
                    bonusCount += 1
                End If
            Next
        End If
        [Shared].AddTextEntry(messages, "popbonus", bonusCount, "人口増加ボーナスがあります", True, 0, "00ffff")

        'ターンベスト
        Dim turnValues(30) As Integer
        Dim turnRecord As CounterArray = FindStatRecord(LabelTables.RecordScope.TurnLog, 0)
        For i As Integer = 0 To [Shared].Catalog.GetSetting66()
            turnValues(i) = turnRecord(i)
        Next
        Dim bestCount As Integer = 0
        ' FindStatRecord returns the stored object, so assigning into turnBest changes the best
        ' record in the collection directly. Each metric that beats its best adds a numbered
        ' message.
        Dim turnBest As CounterArray = FindStatRecord(LabelTables.RecordScope.TurnBest, 0)
        For i As Integer = 0 To [Shared].Catalog.GetSetting66()
            If turnValues(i) > turnBest(i) Then
                turnBest(i) = turnValues(i)
                bestCount += 1
                [Shared].AddTextEntry(messages, "turnbest" & CStr(bestCount), bestCount, [Shared].Catalog.GetRevenueMetricLabel(CType(i, LabelTables.RevenueMetric)) & " " & CStr(turnBest(i)), False, 0, "ffffff")
            End If
        Next
        turnBest = Nothing
        [Shared].AddTextEntry(messages, "turnbest", bestCount, "ターンベストを更新しています", True, 0, "00ffff")
        ' The shift runs after the best comparison, because it zeroes level 0 once it has copied
        ' it to level 1.
        ShiftTurnRecords()

        '季節の始め
        If TurnOfSeason = 1 Then
            For Each city As StatBlock In cities
                If city.Slot1 > 0 Then
                    ' The seed mixes workers, the turn and the city id before the random selection
                    ' call.
                    Dim seed As Integer = Workers + TurnCount + city.Slot0
                    MiscTools.CreateRandomSelection(2, 1, 100, seed)
                    Dim minDrop As Integer = 0
                    Dim maxDrop As Integer = 3
                    Dim info As ElevenPartRecord = [Shared].Events.FindEvent(city.Slot0)
                    Dim tier As LabelTables.ClassTier = CType(info.Value6, LabelTables.ClassTier)
                    ' The random fame loss lies between minDrop and maxDrop. It starts at 0 to 3;
                    ' Middle cities add 1 to the top and Upper cities add 1 to the bottom and 2 to
                    ' the top.
                    If tier = LabelTables.ClassTier.Middle Then
                        minDrop += 0
                        maxDrop += 1
                    ElseIf tier = LabelTables.ClassTier.Upper Then
                        minDrop += 1
                        maxDrop += 2
                    End If
                    ' Larger Value2 raises the top of the range by Value2 \ 300.
                    maxDrop += info.Value2 \ 300
                    ' In Visual Basic, * binds tighter than \, so these lines add Slot1 \ 25 to
                    ' minDrop and Slot1 \ 75 to maxDrop. Example: a Lower city with Value2 600 and
                    ' fame 150 gets minDrop 0 + 6 = 6 and maxDrop 3 + 2 + 2 = 7.
                    minDrop += city.Slot1 \ 25 * 1
                    maxDrop += city.Slot1 \ 25 * 3
                    Dim baseRisk As Integer = 10
                    ' Value2 / 100 and Value3 / 5 are floating-point divisions. Example: Value2
                    ' 600 and Value3 2 give a rate of 7.4, so the city counts as safe when its
                    ' season tally Slot3 is at most ceiling(74) = 74.
                    Dim riskRate As Double = 1 + info.Value2 / 100 + info.Value3 / 5
                    Dim isSafe As Boolean = False
                    If Math.Ceiling(baseRisk * riskRate) >= city.Slot3 Then
                        isSafe = True
                    End If
                    Dim isCalm As Boolean = False
                    Dim baseEvents As Integer = 4
                    ' The second test uses the season tally in Slot5. With Value2 600 and Value3 2
                    ' the rate is 1 + 2 + 0.5 = 3.5, so the city is calm when Slot5 is at most 14.
                    Dim eventRate As Double = 1 + info.Value2 / 300 + info.Value3 / 4
                    If Math.Ceiling(baseEvents * eventRate) >= city.Slot5 Then
                        isCalm = True
                    End If
                    ' When neither test holds, fame drops by a random amount in the range and is
                    ' floored at 0. When both hold, fame rises by 1. When only one holds, fame
                    ' stays as it was.
                    If Not isSafe AndAlso Not isCalm Then
                        city.DecrementSlot1(MiscTools.NextRandom(minDrop, maxDrop))
                        If city.Slot1 < 0 Then
                            city.Slot1 = 0
                        End If
                    ElseIf isSafe Then
                        If isCalm Then
                            city.IncrementSlot1(1)
                        End If
                    End If
                End If
                ' The season tallies are cleared for every city, including those with no fame, so
                ' SetCityLevel and SetCityCapacity count afresh each season.
                city.Slot3 = 0
                city.Slot5 = 0
            Next

            '季節ベスト
            Dim seasonValues(30) As Integer
            Dim seasonRecord As CounterArray = FindStatRecord(LabelTables.RecordScope.Season, 0)
            For i As Integer = 0 To [Shared].Catalog.GetSetting66()
                seasonValues(i) = seasonRecord(i)
            Next
            seasonRecord = Nothing
            Dim seasonBestCount As Integer = 0
            Dim seasonBest As CounterArray = FindStatRecord(LabelTables.RecordScope.SeasonalEach, 0)
            For i As Integer = 0 To [Shared].Catalog.GetSetting66()
                If seasonBest(i) < seasonValues(i) Then
                    seasonBest(i) = seasonValues(i)
                    seasonBestCount += 1
                    [Shared].AddTextEntry(messages, "seasonbest" & CStr(seasonBestCount), seasonBestCount, [Shared].Catalog.GetRevenueMetricLabel(CType(i, LabelTables.RevenueMetric)) & " " & CStr(seasonValues(i)), False, 0, "ffffff")
                End If
            Next
            seasonBest = Nothing
            [Shared].AddTextEntry(messages, "seasonbest", seasonBestCount, "季節ベストを更新しています", True, 0, "00ffff")
            ShiftSeasonRecords()
        End If

        ' Upgrade kinds in the enum range from Food to Resources have their level reset to 0 each
        ' turn. That makes them offerable again in GetAvailableOptions, which lists them only
        ' while their level is below 1.
        For Each upgrade As CoordBlock In upgrades
            Select Case CType(upgrade.Slot1, LabelTables.RewardKind)
                Case LabelTables.RewardKind.Food To LabelTables.RewardKind.Resources
                    upgrade.Slot2 = 0
            End Select
        Next

        ' The jewel aid flag is cleared at each season start, and on any turn when 20 or more
        ' nobles live in the kingdom.
        If TurnOfSeason = 1 OrElse [Shared].Satisfaction.CountCitizensOfType(LabelTables.Occupation.Noble) >= 20 Then
            AidUsed = False
        End If

        ' The year history shifts once every ReadCounter1 × 4 turns. Example: with a ReadCounter1
        ' of 12 this happens at turns 48, 96 and so on.
        If TurnCount Mod ([Shared].Events.ReadCounter1() * 4) = 0 Then
            ShiftYearRecords()
        End If

        '保管数を超えた分の売却
        Dim foodCapacity As Integer = [Shared].Population.GetTier1Cost()
        If Food > foodCapacity Then
            Dim surplusFood As Integer = Food - foodCapacity
            Food = foodCapacity
            AddFunds(surplusFood * 2)
            [Shared].AddTextEntry(messages, "surplusfood", surplusFood, "保管数を超えた食料" & CStr(surplusFood) & "を売却しました(金+" & CStr(surplusFood * 2) & ")", False, 0, "ffffff")
        End If

        ' Materials above their limit sell at 5 funds per unit.
        Dim materialCapacity As Integer = [Shared].Population.GetTier2Cost()
        If Materials > materialCapacity Then
            Dim surplusMaterials As Integer = Materials - materialCapacity
            Materials = materialCapacity
            AddFunds(surplusMaterials * 5)
            [Shared].AddTextEntry(messages, "surplusmaterial", surplusMaterials, "保管数を超えた資源" & CStr(surplusMaterials) & "を売却しました(金+" & CStr(surplusMaterials * 5) & ")", False, 0, "ffffff")
        End If

        ' All advertising flags are cleared, so each advertisement pays out only once, in the
        ' PayMaintenance that runs before this.
        For Each city As StatBlock In cities
            city.Flag2 = False
        Next

        If HasDecree(LabelTables.CityPolicy.MilitaryTraining) Then
            AddProgress(1)
        ElseIf Progress > 0 Then
            RemoveProgress(4)
        End If
    End Sub

    '毎ターンの維持費
    Public Function GetUpkeepCost() As Integer
        ' Per-turn upkeep is the sum of six sources: military reserve, transport, every active
        ' decree's cost, bonus pay, turn values and the stats upkeep. CanAffordUpkeep and
        ' PayMaintenance both add it on every turn.
        Dim cost As Integer = [Shared].Military.GetReserved() + [Shared].Kingdom.GetTotalTransportCost() + GetDecreeCostTotal() + [Shared].Satisfaction.TotalBonusPayment() + [Shared].Turns.GetTotalValue() + [Shared].Stats.GetUpkeepCost()
        Return cost
    End Function

    '季節の維持費
    Public Function GetBaseUpkeep() As Integer
        ' Seasonal upkeep is buildings plus kingdom upkeep. It is added to the per-turn cost only
        ' on the last turn of the season.
        Dim cost As Integer = [Shared].Population.TotalBuildingValue() + [Shared].Kingdom.GetTotalUpkeep()
        Return cost
    End Function

    '各都市の生産
    Public Sub SpawnVisitors(ByRef results As Collection, ByRef counts As Collection)
        ' The loop runs over every city definition. Each city gets Value2 \ 100 attempts at a
        ' starting chance out of 100 built from 4, the rounded-up square root of its fame, and
        ' Population.Points less 4 per Value3. Upper cities lose 10 and Middle cities lose 5.
        ' Example: fame 16, Points 3 and Value3 1 give 4 + 4 + 3 − 4 = 7, which drops to 2 for a
        ' Middle city.
        Dim cityList As Collection = [Shared].Events.GetEvents()
        Dim bonusLevel As Integer = [Shared].Population.GetMaxLevel(LabelTables.BuildingType.Workshop)
        For Each city As ElevenPartRecord In cityList
            With city
                Dim attempts As Integer = .Value2 \ 100
                Dim chance As Integer = 4
                chance = CInt(chance + Math.Ceiling(Math.Sqrt(GetCityScore(.Value1)) * 1))
                chance += ([Shared].Population.Points - .Value3 * 4)
                Select Case CType(city.Value6, LabelTables.ClassTier)
                    Case LabelTables.ClassTier.Upper
                        chance -= 10
                    Case LabelTables.ClassTier.Middle
                        chance -= 5
                    Case LabelTables.ClassTier.Lower
                End Select
                ' Discontent halves the chance using integer division. A city with Value3 above 1
                ' and no fame gets no results at all.
                If Discontent > 0 Then
                    chance \= 2
                End If
                If .Value3 > 1 AndAlso GetCityScore(.Value1) = 0 Then
                    chance = 0
                End If
                For i As Integer = 1 To attempts
                    ' Each success lowers the chance by 1 to 5, so later attempts for the same
                    ' city are less likely. The result holds the city id, a rolled class tier, a
                    ' rolled occupation and an amount that rises with the top Workshop level.
                    If MiscTools.NextRandom(1, 100) <= chance Then
                        chance -= MiscTools.NextRandom(1, 5)
                        Dim item As New Counters()
                        item.First = .Value1
                        item.Second = CInt(RollTerrainKind(.Value1))
                        item.Third = CInt(RollResourceKind(.Value1))
                        item.Fourth = MiscTools.NextRandom(1 + bonusLevel \ 2, 2 + bonusLevel)
                        results.Add(item)
                        ' The per-city tally in counts is updated under the city's label.
                        GraphicsHelpers.AddOrIncrementField(counts, city.Label, 2, 1)
                    End If
                Next
            End With
        Next
    End Sub

#End Region

#Region "時間関連"

    '開始時間を保存
    Public Sub StartTurnClock()
        ' Restarts the play-time measurement used by BuildSaveSummary.
        startTime = Now
    End Sub

    '経過ターンを日付の文字列にする
    Public Function FormatTurnDate(ByVal turnText As String) As String
        Dim text As String
        ' The date text uses fixed sizes of 12 turns per season and 48 per year, unlike the Year
        ' and Season properties, which read their sizes from Events. Example: turn 50 gives year
        ' 50 \ 48 + 1 = 2, season (50 \ 12) Mod 4 + 1 = 1, which is spring, and turn 50 Mod 12 + 1
        ' = 3, so the text is "2年目春3turn".
        Dim turn As Integer = CInt(turnText)
        text = CStr(turn \ 48 + 1) & "年目"
        Select Case (turn \ 12) Mod 4 + 1
            Case 1
                text += "春"
            Case 2
                text += "夏"
            Case 3
                text += "秋"
            Case 4
                text += "冬"
        End Select
        text = text & CStr(turn Mod 12 + 1) & "turn"
        Return text
    End Function

    '現在の状態をセーブデータ用に文字列化し、開始時間を更新
    Public Function BuildSaveSummary() As String
        ' The summary fields are joined with a backslash and contain turn, citizen counts by
        ' occupation, funds, researched count, food, materials, formatted play time, the current
        ' timestamp and the version text.
        Dim summary As String = Join(New String() {
            CStr(TurnCount),
            CStr([Shared].Satisfaction.GetCitizenCount()),
            CStr([Shared].Satisfaction.CountCitizensOfType(LabelTables.Occupation.Noble)),
            CStr([Shared].Satisfaction.CountCitizensOfType(LabelTables.Occupation.Merchant)),
            CStr([Shared].Satisfaction.CountCitizensOfType(LabelTables.Occupation.Craftsman)),
            CStr([Shared].Satisfaction.CountCitizensOfType(LabelTables.Occupation.Farmer)),
            CStr(Funds),
            CStr([Shared].Population.CountResearched()),
            CStr(Food),
            CStr(Materials),
            versionInfo.FormatElapsed(DateDiff(DateInterval.Second, startTime, Now)),
            Now.ToString("yyyy/MM/dd HH:mm:ss"),
            Utilities.GetVersionText(False, False),
            "ieokptrial"}, "\")
        ' Moving startTime here means the next summary reports only the time since this one.
        startTime = Now
        Return summary
    End Function

    '年数(1～)
    Public ReadOnly Property Year As Integer
        Get
            ' A year is ReadCounter1 × ReadCounter5 turns. Example: with values 12 and 4,
            ' TurnCount 50 gives 50 \ 48 + 1 = 2.
            Return TurnCount \ ([Shared].Events.ReadCounter1() * [Shared].Events.ReadCounter5()) + 1
        End Get
    End Property

    '季節(1～)
    Public ReadOnly Property Season As Integer
        Get
            ' The season index cycles through ReadCounter5 values. Example: with 12 turns per
            ' season and 4 seasons, TurnCount 50 gives (50 \ 12) Mod 4 + 1 = 1.
            Return (TurnCount \ [Shared].Events.ReadCounter1()) Mod [Shared].Events.ReadCounter5() + 1
        End Get
    End Property

    '季節内のターン数(1～)
    Public ReadOnly Property TurnOfSeason As Integer
        Get
            ' This is 1 on a season's first turn and ReadCounter1 on its last. Upkeep and the
            ' season-start logic in AdvanceTurn depend on it.
            Return TurnCount Mod [Shared].Events.ReadCounter1() + 1
        End Get
    End Property

#End Region

#Region "新規ゲーム"

    '新規ゲームを開始したときの状態を作成する
    Public Sub StartNewGame(ByVal startWorkers As Integer)
        ' Starting a new game resets everything and then applies the starting grants: 5000 funds,
        ' the given workers, one order, one unit slot and 50 food.
        ResetAll()
        startTime = Now
        fundsCounter.Increment(5000)
        workersCounter.SetValue(startWorkers)
        ordersCounter.Increment(1)
        AddUnitSlots(1)
        AddFood(50)

        Dim cityList As Collection = [Shared].Events.GetEvents()
        ' One city state is created for each city definition, keyed by its id. Duplicate ids in
        ' the definitions would raise on Add.
        For Each info As ElevenPartRecord In cityList
            Dim city As New StatBlock("体験版　僕は王国行政官プラス")
            city.Slot0 = info.Value1
            cities.Add(city, "ID" & CStr(city.Slot0))
        Next

        ' Creates 42 records in order: three single records at level 0, then levels 0 to 12 for
        ' Season, TurnLog and YearLog. Their sequential ids run from 1 to 42.
        AddStatRecord(LabelTables.RecordScope.TurnBest, 0)
        AddStatRecord(LabelTables.RecordScope.SeasonalEach, 0)
        AddStatRecord(LabelTables.RecordScope.Total, 0)
        For i As Integer = 0 To 12
            AddStatRecord(LabelTables.RecordScope.Season, i)
        Next
        For i As Integer = 0 To 12
            AddStatRecord(LabelTables.RecordScope.TurnLog, i)
        Next
        For i As Integer = 0 To 12
            AddStatRecord(LabelTables.RecordScope.YearLog, i)
        Next

        ' The achievement list is built last. InitAchievements adds any missing entries by id.
        InitAchievements()
    End Sub

    Private Sub AddStatRecord(ByVal scope As LabelTables.RecordScope, ByVal level As Integer)
        Dim record As New CounterArray("体験版　僕は王国行政官プラス")
        ' The id is Count + 1, so records must only be appended to an unbroken sequence. Otherwise
        ' a reused id would clash as a key.
        record.ValueA = statRecords.Count + 1
        record.ValueB = CInt(scope)
        record.ValueC = level
        statRecords.Add(record, "ID" & CStr(record.ValueA))
    End Sub

    '命令書が残っているかを返す
    Public Function HasSpareOrders() As Boolean
        Dim hasSpare As Boolean = False
        ' True while fewer orders are used this turn than are owned. Example: 2 orders with 1 used
        ' gives True; 2 used gives False.
        If Tourists < Orders Then
            hasSpare = True
        End If
        Return hasSpare
    End Function

#End Region

#Region "記録"

    '記録に値を加算する
    Public Sub AddStatBonus(ByVal metric As LabelTables.RevenueMetric, ByVal amount As Integer)
        ' An amount is added to the running Total record and to the current level 0 of the turn,
        ' season and year logs. The best records are left alone; AdvanceTurn updates them by
        ' comparison.
        For Each record As CounterArray In statRecords
            Dim scope As LabelTables.RecordScope = CType(record.ValueB, LabelTables.RecordScope)
            If scope = LabelTables.RecordScope.Total Then
                record.IncreaseItem(CInt(metric), amount)
            ElseIf scope = LabelTables.RecordScope.TurnLog AndAlso record.ValueC = 0 Then
                record.IncreaseItem(CInt(metric), amount)
            ElseIf scope = LabelTables.RecordScope.Season AndAlso record.ValueC = 0 Then
                record.IncreaseItem(CInt(metric), amount)
            ElseIf scope = LabelTables.RecordScope.YearLog AndAlso record.ValueC = 0 Then
                record.IncreaseItem(CInt(metric), amount)
            End If
        Next
    End Sub

    'ターンの記録をずらす
    Private Sub ShiftTurnRecords()
        ' Levels move up one place, from 11 down to 0, so each level is copied before it is
        ' overwritten. After the loop the old level 0 sits at level 1, level 12 holds the old
        ' level 11, the old level 12 is dropped, and level 0 is zeroed for the new turn.
        For level As Integer = 11 To 0 Step -1
            ' The array is re-created for each level. If a level has no record, the next level up
            ' receives zeros.
            Dim values(30) As Integer
            For Each record As CounterArray In statRecords
                If record.ValueB = LabelTables.RecordScope.TurnLog AndAlso record.ValueC = level Then
                    For i As Integer = 0 To [Shared].Catalog.GetSetting66()
                        values(i) = record(i)
                        If level = 0 Then
                            record(i) = 0
                        End If
                    Next
                    Exit For
                End If
            Next
            For Each record As CounterArray In statRecords
                If record.ValueB = LabelTables.RecordScope.TurnLog AndAlso record.ValueC = level + 1 Then
                    For i As Integer = 0 To [Shared].Catalog.GetSetting66()
                        record(i) = values(i)
                    Next
                    Exit For
                End If
            Next
        Next
    End Sub

    '季節の記録をずらす
    Private Sub ShiftSeasonRecords()
        ' This uses the same descending shift as ShiftTurnRecords, applied to the Season records.
        For level As Integer = 11 To 0 Step -1
            Dim values(30) As Integer
            For Each record As CounterArray In statRecords
                If record.ValueB = LabelTables.RecordScope.Season AndAlso record.ValueC = level Then
                    For i As Integer = 0 To [Shared].Catalog.GetSetting66()
                        values(i) = record(i)
                        If level = 0 Then
                            record(i) = 0
                        End If
                    Next
                    Exit For
                End If
            Next
            For Each record As CounterArray In statRecords
                If record.ValueB = LabelTables.RecordScope.Season AndAlso record.ValueC = level + 1 Then
                    For i As Integer = 0 To [Shared].Catalog.GetSetting66()
                        record(i) = values(i)
                    Next
                    Exit For
                End If
            Next
        Next
    End Sub

    '年の記録をずらす
    Private Sub ShiftYearRecords()
        ' This uses the same descending shift again, applied to the YearLog records. AdvanceTurn
        ' calls it once per year.
        For level As Integer = 11 To 0 Step -1
            Dim values(30) As Integer
            For Each record As CounterArray In statRecords
                If record.ValueB = LabelTables.RecordScope.YearLog AndAlso record.ValueC = level Then
                    For i As Integer = 0 To [Shared].Catalog.GetSetting66()
                        values(i) = record(i)
                        If level = 0 Then
                            record(i) = 0
                        End If
                    Next
                    Exit For
                End If
            Next
            For Each record As CounterArray In statRecords
                If record.ValueB = LabelTables.RecordScope.YearLog AndAlso record.ValueC = level + 1 Then
                    For i As Integer = 0 To [Shared].Catalog.GetSetting66()
                        record(i) = values(i)
                    Next
                    Exit For
                End If
            Next
        Next
    End Sub

    '記録を返す
    Public Function FindStatRecord(ByVal scope As LabelTables.RecordScope, Optional ByVal level As Integer = 0) As CounterArray
        ' When no record matches, a new empty record is returned that is not in the collection, so
        ' anything written into it is not kept. The first match is returned by reference, so
        ' writes into it change the stored record.
        Dim found As New CounterArray("体験版　僕は王国行政官プラス")
        For Each record As CounterArray In statRecords
            If record.ValueB = scope AndAlso record.ValueC = level Then
                found = record
                Exit For
            End If
        Next
        Return found
    End Function

#End Region

#Region "王国ポイント"

    '強化の段階を返す
    Default Public ReadOnly Property UpgradeLevel(ByVal kind As LabelTables.RewardKind) As Integer
        Get
            ' Used through Me(kind). The result is the level in Slot2 of the kind's entry, or 0
            ' when that kind was never bought.
            Dim level As Integer = 0
            For Each upgrade As CoordBlock In upgrades
                If upgrade.Slot1 = kind Then
                    level = upgrade.Slot2
                    Exit For
                End If
            Next
            Return level
        End Get
    End Property

    '強化を記録する
    Public Sub SetUpgrade(ByVal kind As LabelTables.RewardKind, Optional ByVal amount As Integer = 1)
        Dim found As Boolean = False
        ' While any noble lives in the kingdom, aid kinds in the Food-to-Resources range are
        ' recorded with amount 0. Their level stays 0, so GetAvailableOptions keeps offering them
        ' after purchase.
        If [Shared].Satisfaction.CountCitizensOfType(LabelTables.Occupation.Noble) > 0 Then
            Select Case kind
                Case LabelTables.RewardKind.Food To LabelTables.RewardKind.Resources
                    amount = 0
            End Select
        End If
        ' An existing entry has its level raised. Otherwise a new entry is created with Slot0 set
        ' to the kind, so each kind has at most one entry and its key matches the one
        ' DeserializeState rebuilds.
        For Each upgrade As CoordBlock In upgrades
            If upgrade.Slot1 = kind Then
                upgrade.IncrementSlot2(amount)
                found = True
                Exit For
            End If
        Next
        If Not found Then
            Dim newUpgrade As New CoordBlock("体験版　僕は王国行政官プラス")
            newUpgrade.Slot1 = CInt(kind)
            newUpgrade.Slot2 = amount
            newUpgrade.Slot0 = newUpgrade.Slot1
            upgrades.Add(newUpgrade, "ID" & CStr(newUpgrade.Slot0))
        End If
    End Sub

    '強化に必要な王国ポイントを返す
    Public Function GetUpgradeCost(ByVal kind As LabelTables.RewardKind, ByVal level As Integer) As Integer
        Dim cost As Integer = 0
        Select Case kind
            Case LabelTables.RewardKind.DistrictExpansion
                ' Most costs grow with the level being bought. Examples: DistrictExpansion at
                ' level 3 costs 4 × 25 = 100, and the three aid kinds cost 5, 20 and 40 for tiers
                ' 0, 1 and 2.
                cost = (level + 1) * 25
            Case LabelTables.RewardKind.Food
                If level = 0 Then
                    cost = 5
                ElseIf level = 1 Then
                    cost = 20
                Else
                    cost = 40
                End If
            Case LabelTables.RewardKind.CarriageHorse
                cost = (level + 1) * 30
            Case LabelTables.RewardKind.Rank2Formation
                cost = 25
            Case LabelTables.RewardKind.Rank3Formation
                cost = 50
            Case LabelTables.RewardKind.Rank4Formation
                cost = 100
            Case LabelTables.RewardKind.Rank5Formation
                cost = 200
            Case LabelTables.RewardKind.Resources
                If level = 0 Then
                    cost = 5
                ElseIf level = 1 Then
                    cost = 20
                Else
                    cost = 40
                End If
            Case LabelTables.RewardKind.Funds
                If level = 0 Then
                    cost = 5
                ElseIf level = 1 Then
                    cost = 20
                Else
                    cost = 40
                End If
            Case LabelTables.RewardKind.Order
                cost = (level + 1) * 20
            Case LabelTables.RewardKind.Ordinance
                cost = (level + 1) * 10
            Case LabelTables.RewardKind.UnitDeployCount
                cost = (level + 1) * 15
            Case LabelTables.RewardKind.Jewel
                ' The jewel cost grows by 5 per level and is capped at 100, which it reaches from
                ' level 19.
                Dim orbCost As Integer = (level + 1) * 5
                If orbCost > 100 Then
                    orbCost = 100
                End If
                cost = orbCost
            Case LabelTables.RewardKind.FormationLimitRelease
                ' The cost grows with the square. Example: level 2 gives (2 × 2 + 2)² × 10 = 360
                ' points.
                cost = CInt(Math.Pow(level * 2 + 2, 2) * 10)
            Case Else
                ' An unlisted kind is logged with its number and level, and its cost stays 0.
                MiscTools.LogValues(CStr(CInt(kind)), CStr(level), "", "", False, True)
        End Select
        Return cost
    End Function

    '援助の量を返す
    Public Function GetAidAmount(ByVal kind As LabelTables.RewardKind, ByVal level As Integer) As Integer
        ' Aid amounts by tier: food 20, 100 or 300; resources 40, 200 or 600; funds 1000, 5000 or
        ' 15000. Tiers 2 and above all get the top amount.
        Dim amount As Integer = 0
        Select Case kind
            Case LabelTables.RewardKind.Food
                If level = 0 Then
                    amount = 20
                ElseIf level = 1 Then
                    amount = 100
                Else
                    amount = 300
                End If
            Case LabelTables.RewardKind.Resources
                If level = 0 Then
                    amount = 40
                ElseIf level = 1 Then
                    amount = 200
                Else
                    amount = 600
                End If
            Case LabelTables.RewardKind.Funds
                If level = 0 Then
                    amount = 1000
                ElseIf level = 1 Then
                    amount = 5000
                Else
                    amount = 15000
                End If
            Case Else
                MiscTools.LogValues(CStr(CInt(kind)), CStr(level), "", "", False, True)
        End Select
        Return amount
    End Function

    '強化の名前を返す
    Public Function GetUpgradeLabel(ByVal kind As LabelTables.RewardKind, Optional ByVal level As Integer = 0) As String
        Dim label As String = ""
        Select Case kind
            Case LabelTables.RewardKind.DistrictExpansion
                label = [Shared].Catalog.GetRewardKindLabel(kind) & "の許可"
            Case LabelTables.RewardKind.UnitDeployCount
                label = [Shared].Catalog.GetRewardKindLabel(kind) & "を1枠増加"
            Case LabelTables.RewardKind.Rank2Formation, LabelTables.RewardKind.Rank3Formation, LabelTables.RewardKind.Rank4Formation, LabelTables.RewardKind.Rank5Formation
                label = [Shared].Catalog.GetRewardKindLabel(kind) & "の運用許可"
            Case LabelTables.RewardKind.Order
                label = [Shared].Catalog.GetRewardKindLabel(kind) & "を1枚増加"
            Case LabelTables.RewardKind.CarriageHorse
                If level = 0 Then
                    label = "馬車馬博士の派遣"
                ElseIf level = 1 Then
                    label = "馬車馬道士の派遣"
                Else
                    label = "馬車馬仙人の派遣"
                End If
            Case LabelTables.RewardKind.Ordinance
                label = [Shared].Catalog.GetRewardKindLabel(kind) & "を1枠増加"
            Case LabelTables.RewardKind.Food, LabelTables.RewardKind.Funds, LabelTables.RewardKind.Resources
                ' The aid label embeds the amount from GetAidAmount, so the text changes with the
                ' tier passed in.
                label = [Shared].Catalog.GetRewardKindLabel(kind) & CStr(GetAidAmount(kind, level)) & "の援助"
            Case LabelTables.RewardKind.Jewel
                label = [Shared].Catalog.GetRewardKindLabel(kind) & "を1個援助"
            Case LabelTables.RewardKind.FormationLimitRelease
                label = "ランク" & CStr(level + 1) & "の陣形制限を解除"
        End Select
        Return label
    End Function

    '選択できる強化の一覧を返す
    Public Function GetAvailableOptions() As ArrayList
        ' Each kind is offered only while its level is below a cap: 12 districts, 5 unit slots, 5
        ' orders, one of each formation rank, 5 limit releases, 3 carriage-horse levels and 9
        ' ordinances. Each row is priced at the level currently owned.
        Dim options As New ArrayList()
        If Me(LabelTables.RewardKind.DistrictExpansion) < 12 Then
            options.Add(CreateOptionRow(LabelTables.RewardKind.DistrictExpansion, Me(LabelTables.RewardKind.DistrictExpansion)))
        End If
        If Me(LabelTables.RewardKind.UnitDeployCount) < 5 Then
            options.Add(CreateOptionRow(LabelTables.RewardKind.UnitDeployCount, Me(LabelTables.RewardKind.UnitDeployCount)))
        End If
        If Me(LabelTables.RewardKind.Order) < 5 Then
            options.Add(CreateOptionRow(LabelTables.RewardKind.Order, Me(LabelTables.RewardKind.Order)))
        End If
        If Me(LabelTables.RewardKind.Rank2Formation) < 1 Then
            options.Add(CreateOptionRow(LabelTables.RewardKind.Rank2Formation, 0))
        End If
        If Me(LabelTables.RewardKind.Rank3Formation) < 1 Then
            options.Add(CreateOptionRow(LabelTables.RewardKind.Rank3Formation, 0))
        End If
        If Me(LabelTables.RewardKind.Rank4Formation) < 1 Then
            options.Add(CreateOptionRow(LabelTables.RewardKind.Rank4Formation, 0))
        End If
        If Me(LabelTables.RewardKind.Rank5Formation) < 1 Then
            options.Add(CreateOptionRow(LabelTables.RewardKind.Rank5Formation, 0))
        End If
        If Me(LabelTables.RewardKind.FormationLimitRelease) < 5 Then
            options.Add(CreateOptionRow(LabelTables.RewardKind.FormationLimitRelease, Me(LabelTables.RewardKind.FormationLimitRelease)))
        End If
        If Me(LabelTables.RewardKind.CarriageHorse) < 3 Then
            options.Add(CreateOptionRow(LabelTables.RewardKind.CarriageHorse, Me(LabelTables.RewardKind.CarriageHorse)))
        End If
        If Me(LabelTables.RewardKind.Ordinance) < 9 Then
            options.Add(CreateOptionRow(LabelTables.RewardKind.Ordinance, Me(LabelTables.RewardKind.Ordinance)))
        End If
        ' While unbought this turn, each aid kind offers all three tiers at once as separate rows,
        ' and the buyer chooses one.
        If Me(LabelTables.RewardKind.Food) < 1 Then
            For i As Integer = 0 To 2
                options.Add(CreateOptionRow(LabelTables.RewardKind.Food, i))
            Next
        End If
        If Me(LabelTables.RewardKind.Resources) < 1 Then
            For i As Integer = 0 To 2
                options.Add(CreateOptionRow(LabelTables.RewardKind.Resources, i))
            Next
        End If
        If Me(LabelTables.RewardKind.Funds) < 1 Then
            For i As Integer = 0 To 2
                options.Add(CreateOptionRow(LabelTables.RewardKind.Funds, i))
            Next
        End If
        ' The jewel is offered only while the aid flag is clear, and PurchaseOption sets that
        ' flag.
        If Not AidUsed Then
            options.Add(CreateOptionRow(LabelTables.RewardKind.Jewel, Me(LabelTables.RewardKind.Jewel)))
        End If
        Return options
    End Function

    Private Function CreateOptionRow(ByVal kind As LabelTables.RewardKind, Optional ByVal level As Integer = 0) As FieldRow
        ' The row holds five values in this order: a leading "0", the label, the cost, the kind
        ' number and the level. PurchaseOption is called back with those last two values.
        Dim row As New FieldRow(8, False)
        With row
            .AppendText = "0"
            .AppendText = GetUpgradeLabel(kind, level)
            Dim cost As Integer = GetUpgradeCost(kind, level)
            ' The alternate colour is set when kingdom points fall short of the cost.
            If KingdomPoints < cost Then
                .AltText = "ff0000"
            End If
            .AppendText = CStr(cost)
            .AppendText = CStr(CInt(kind))
            .AppendText = CStr(level)
        End With
        Return row
    End Function

    '強化を購入する
    Public Sub PurchaseOption(ByVal kind As LabelTables.RewardKind, ByVal level As Integer)
        ' The cost is priced from the level passed in, so callers should pass the level taken from
        ' the option row. If points are short, nothing happens.
        If GetUpgradeCost(kind, level) <= KingdomPoints Then
            Select Case kind
                Case LabelTables.RewardKind.Food
                    AddFood(GetAidAmount(kind, level))
                Case LabelTables.RewardKind.Resources
                    AddMaterials(GetAidAmount(kind, level))
                    ' Besides the materials, the resources aid adds the same amount to the
                    ' artisans counter.
                    AddArtisans(GetAidAmount(kind, level))
                Case LabelTables.RewardKind.Funds
                    AddFunds(GetAidAmount(kind, level))
                Case LabelTables.RewardKind.Order
                    AddOrders(1)
                Case LabelTables.RewardKind.Ordinance
                    AddOrdinanceSlots(1)
                Case LabelTables.RewardKind.UnitDeployCount
                    AddUnitSlots(1)
                Case LabelTables.RewardKind.Jewel
                    AddRenown(1)
                    AidUsed = True
            End Select
            ' Kinds with no case above, such as district expansion, formations, carriage horse and
            ' limit release, take effect only through the level recorded by SetUpgrade. Every
            ' purchase also uses one order from this turn through the tourists counter.
            RemoveKingdomPoints(GetUpgradeCost(kind, level))
            SetUpgrade(kind, 1)
            AddTourists(1)
        End If
    End Sub

    '進捗の段階を返す
    Public Function GetProgressLevel() As Integer
        Dim level As Integer = 0
        ' Levels are reached at fixed thresholds: 12, 24, 40, 60, 90, 120, 150, 180, 210 and 240.
        ' Example: 100 gives level 5, and anything below 12 gives 0.
        Dim value As Long = progressCounter.GetValue()
        If value >= 240 Then
            level = 10
        ElseIf value >= 210 Then
            level = 9
        ElseIf value >= 180 Then
            level = 8
        ElseIf value >= 150 Then
            level = 7
        ElseIf value >= 120 Then
            level = 6
        ElseIf value >= 90 Then
            level = 5
        ElseIf value >= 60 Then
            level = 4
        ElseIf value >= 40 Then
            level = 3
        ElseIf value >= 24 Then
            level = 2
        ElseIf value >= 12 Then
            level = 1
        End If
        Return level
    End Function

#End Region

#Region "条例"

    '条例の枠数を返す
    Public Function GetOrdinanceCapacity() As Integer
        Dim capacity As Integer = OrdinanceSlots
        Return capacity
    End Function

    '条例の費用を返す
    Public Function GetDecreeCost(ByVal policy As LabelTables.CityPolicy) As Integer
        ' The cost is recomputed from current kingdom counts each time it is asked for. Example:
        ' ShuttleCarriage with 3 researched gives 3² × 20 = 180. Unlisted policies, including 0,
        ' cost nothing.
        Dim cost As Integer = 0
        Select Case policy
            Case LabelTables.CityPolicy.WasteSorting
                cost = 0
            Case LabelTables.CityPolicy.FreeClinic
                cost = [Shared].Satisfaction.GetCitizenCount() * 4
            Case LabelTables.CityPolicy.MilitiaSubsidy
                cost = [Shared].Population.CountBuildingsOfType(LabelTables.BuildingType.GeneralResidence, True) * 10
            Case LabelTables.CityPolicy.TourismPromotion
                cost = [Shared].Population.CountCategory(LabelTables.BuildingCategory.Tourism) * 10
            Case LabelTables.CityPolicy.RoadMaintenance
                cost = 100
            Case LabelTables.CityPolicy.NightCurfew
                cost = [Shared].Population.CountResearched() * 15
            Case LabelTables.CityPolicy.TrafficControl
                cost = [Shared].Population.CountActiveBuildings() * 5
            Case LabelTables.CityPolicy.NobleFavor
                cost = [Shared].Population.CountPolicy(LabelTables.DistrictZone.NobleZone) * 500
            Case LabelTables.CityPolicy.ResourceBuyback
                cost = [Shared].Kingdom.CountWorkedPlots() * 2
            Case LabelTables.CityPolicy.GamblingBan
                cost = [Shared].Satisfaction.GetCitizenCount() * 2
            Case LabelTables.CityPolicy.CommerceSubsidy
                cost = [Shared].Population.CountCategory(LabelTables.BuildingCategory.Commercial) * 10
            Case LabelTables.CityPolicy.IndustrySubsidy
                cost = [Shared].Population.CountCategory(LabelTables.BuildingCategory.Industrial) * 10
            Case LabelTables.CityPolicy.ImprovementSubsidy
                cost = [Shared].Kingdom.CountWorkedPlots() * 2
            Case LabelTables.CityPolicy.ForestManagement
                cost = [Shared].Kingdom.GetSurveyBonus()
            Case LabelTables.CityPolicy.MilitaryTraining
                cost = [Shared].Satisfaction.GetCitizenCount() * 1
            Case LabelTables.CityPolicy.BorderPatrol
                cost = [Shared].Kingdom.GetUnfinishedValue()
            Case LabelTables.CityPolicy.ShuttleCarriage
                cost = CInt(Math.Pow([Shared].Population.CountResearched(), 2) * 20)
            Case LabelTables.CityPolicy.BuilderPriority
                cost = [Shared].Population.CountUpgrading() * 30
            Case LabelTables.CityPolicy.HerbicideSpray
                cost = ([Shared].Kingdom.CountBuildingsOfKind(LabelTables.MapSpotType.Farm) + [Shared].Kingdom.CountBuildingsOfKind(LabelTables.MapSpotType.Ranch) + [Shared].Kingdom.CountBuildingsOfKind(LabelTables.MapSpotType.Orchard)) * 4
            Case LabelTables.CityPolicy.SafetyFirst
                cost = [Shared].Kingdom.CountBuildingsOfKind(LabelTables.MapSpotType.Mine) * 4
            Case LabelTables.CityPolicy.Checkpoint
                cost = [Shared].Population.CountResearched() * 20
            Case LabelTables.CityPolicy.SoldierPatrol
                cost = CInt(Math.Pow([Shared].Population.CountResearched(), 2) * 40)
        End Select
        Return cost
    End Function

    '条例の説明を返す
    Public Function GetDecreeDescription(ByVal policy As LabelTables.CityPolicy) As String
        ' These descriptions are display text for the decree list. The number actually charged
        ' comes from GetDecreeCost.
        Dim text As String = ""
        Select Case policy
            Case LabelTables.CityPolicy.WasteSorting
                text = "費用　なし　全職種支持-3　観光+2"
            Case LabelTables.CityPolicy.FreeClinic
                text = "費用　住民*4　全職種支持+病院Lv*2"
            Case LabelTables.CityPolicy.MilitiaSubsidy
                text = "費用　一般住宅地*10　犯罪発生率低下"
            Case LabelTables.CityPolicy.TourismPromotion
                text = "費用　観光施設*10　観光施設に経験値+1"
            Case LabelTables.CityPolicy.RoadMaintenance
                text = "費用　100(固定)　商人支持+3　観光+1"
            Case LabelTables.CityPolicy.NightCurfew
                text = "費用　地区*15　犯罪発生率低下　商人支持-5"
            Case LabelTables.CityPolicy.TrafficControl
                text = "費用　建物*5　職人支持+4"
            Case LabelTables.CityPolicy.NobleFavor
                text = "費用　貴族特区*500　貴族支持+10"
            Case LabelTables.CityPolicy.ResourceBuyback
                text = "費用　改善*2　資源を得ることがある"
            Case LabelTables.CityPolicy.GamblingBan
                text = "費用　住民*2　犯罪発生率低下　カジノ設置禁止"
            Case LabelTables.CityPolicy.CommerceSubsidy
                text = "費用　商業施設*10　商人支持+8　商業施設に経験値+1"
            Case LabelTables.CityPolicy.IndustrySubsidy
                text = "費用　工業施設*10　職人支持+8　工業施設に経験値+1"
            Case LabelTables.CityPolicy.ImprovementSubsidy
                text = "費用　改善*2　農民支持+8"
            Case LabelTables.CityPolicy.ForestManagement
                text = "費用　発見エリアの難易度*5　食料を得ることがある"
            Case LabelTables.CityPolicy.MilitaryTraining
                text = "費用　住民*1　全職種支持-6 陣形編成時、戦闘アップ"
            Case LabelTables.CityPolicy.BorderPatrol
                text = "費用　発見エリアの難易度*10　探索時モンスター出現率低下"
            Case LabelTables.CityPolicy.ShuttleCarriage
                text = "費用　地区の二乗*20　観光+2 全ての施設に経験値+3"
            Case LabelTables.CityPolicy.BuilderPriority
                text = "費用　建設、改修数*30　都市の建設、改修が早くなる"
            Case LabelTables.CityPolicy.HerbicideSpray
                text = "費用　農場、牧場、果樹園*4　農場で虫の被害発生率低減　農民支持+4"
            Case LabelTables.CityPolicy.SafetyFirst
                text = "費用　鉱山*4　鉱山の事故発生率低減　農民支持+4"
            Case LabelTables.CityPolicy.Checkpoint
                text = "費用　地区*20　犯罪発生率低下　商人、農民支持-6"
            Case LabelTables.CityPolicy.SoldierPatrol
                text = "費用　地区の二乗*40　都市の犯罪率低下"
        End Select
        Return text
    End Function

    '条例が選択できるかを返す
    Public Function IsDecreeAvailable(ByVal policy As LabelTables.CityPolicy) As Boolean
        ' Policies are available unless a rule here excludes them. NobleFavor needs at least one
        ' noble zone; GamblingBan is blocked while any casino exists; ShuttleCarriage is blocked
        ' at exactly one researched item; FreeClinic needs a hospital at level 1 or more;
        ' SoldierPatrol needs a gendarmerie at level 3 or more.
        Dim available As Boolean = True
        Select Case policy
            Case LabelTables.CityPolicy.NobleFavor
                If [Shared].Population.CountPolicy(LabelTables.DistrictZone.NobleZone) = 0 Then
                    available = False
                End If
            Case LabelTables.CityPolicy.GamblingBan
                If [Shared].Population.CountBuildingsOfType(LabelTables.BuildingType.Casino, True) > 0 Then
                    available = False
                End If
            Case LabelTables.CityPolicy.ShuttleCarriage
                If [Shared].Population.CountResearched() = 1 Then
                    available = False
                End If
            Case LabelTables.CityPolicy.FreeClinic
                If [Shared].Population.GetMaxLevel(LabelTables.BuildingType.Hospital) < 1 Then
                    available = False
                End If
            Case LabelTables.CityPolicy.SoldierPatrol
                If [Shared].Population.GetMaxLevel(LabelTables.BuildingType.Gendarmerie) < 3 Then
                    available = False
                End If
        End Select
        Return available
    End Function

    '条例が施行されているかを返す
    Public Function HasDecree(ByVal policy As LabelTables.CityPolicy) As Boolean
        Dim found As Boolean = False
        ' True if any slot holds the policy. AdvanceTurn uses this to decide whether Progress
        ' rises.
        For Each decree As TripleCounter In decrees
            If decree.ValueB = policy Then
                found = True
                Exit For
            End If
        Next
        Return found
    End Function

    '全ての条例を消す
    Public Sub ClearDecrees()
        ' Removing every decree frees all slot keys, so AddDecree can refill the slots without a
        ' key clash.
        decrees.Clear()
    End Sub

    '条例を保存
    Public Sub AddDecree(ByVal slot As Integer, ByVal policy As Integer)
        ' The slot number is the collection key, so adding a second decree to a slot already
        ' filled raises on Add. Policy 0 can fill a slot as an empty choice.
        Dim decree As New TripleCounter("体験版　僕は王国行政官プラス")
        decree.ValueA = slot
        decree.ValueB = policy
        decrees.Add(decree, "ID" & CStr(decree.ValueA))
    End Sub

    '枠の条例を返す
    Public Function GetDecreeLevel(ByVal slot As Integer) As Integer
        ' Despite its name, this returns the policy number held in the slot, or 0 when the slot
        ' has no entry.
        Dim policy As Integer = 0
        For Each decree As TripleCounter In decrees
            If decree.ValueA = slot Then
                policy = decree.ValueB
                Exit For
            End If
        Next
        Return policy
    End Function

    '条例の費用の合計を返す
    Public Function GetDecreeCostTotal() As Integer
        Dim total As Integer = 0
        For Each decree As TripleCounter In decrees
            ' Slots holding policy 0 are skipped. The total becomes part of GetUpkeepCost every
            ' turn.
            If decree.ValueB > 0 Then
                total += GetDecreeCost(CType(decree.ValueB, LabelTables.CityPolicy))
            End If
        Next
        Return total
    End Function

    '選択できる条例の一覧を返す
    Public Function GetAvailableDecrees(ByVal activePolicies() As Integer) As ArrayList
        Dim list As New ArrayList()
        ' Policies are numbered from 1 up to the catalog count. A policy is listed when
        ' IsDecreeAvailable allows it and it is not among the active policy numbers passed in.
        ' Each row holds "0", the name, the description, the current cost and the policy number.
        For policy As Integer = 1 To [Shared].Catalog.GetSetting44()
            If IsDecreeAvailable(CType(policy, LabelTables.CityPolicy)) Then
                Dim isFree As Boolean = True
                For i As Integer = 0 To activePolicies.Count() - 1
                    If policy = activePolicies(i) Then
                        isFree = False
                        Exit For
                    End If
                Next
                If isFree Then
                    Dim row As New FieldRow(10, False)
                    row.AppendText = CStr(0)
                    row.AppendText = [Shared].Catalog.GetCityPolicyLabel(CType(policy, LabelTables.CityPolicy))
                    row.AppendText = GetDecreeDescription(CType(policy, LabelTables.CityPolicy))
                    row.AppendText = CStr(GetDecreeCost(CType(policy, LabelTables.CityPolicy)))
                    row.AppendText = CStr(policy)
                    list.Add(row)
                End If
            End If
        Next
        Return list
    End Function

#End Region

#Region "都市"

    '全ての都市の知名度が500以上かを返す
    Private Function AreAllCitiesFamous() As Boolean
        ' An empty city list counts as all famous, because the loop only turns the result False.
        Dim allFamous As Boolean = True
        For Each city As StatBlock In cities
            If city.Slot1 < 500 Then
                allFamous = False
                Exit For
            End If
        Next
        Return allFamous
    End Function

    Public Sub SetCityLevel(ByVal cityId As Integer, ByVal amount As Integer)
        For Each city As StatBlock In cities
            If city.Slot0 = cityId Then
                ' The per-season tally in Slot3 is reset at each season start; Slot4 keeps the
                ' running total. AdvanceTurn compares the season tally against the city's safety
                ' limit.
                city.IncrementSlot3(amount)
                city.IncrementSlot4(amount)
                Return
            End If
        Next
    End Sub

    Public Function GetCityRisk(ByVal cityId As Integer) As Integer
        Dim value As Integer = 0
        For Each city As StatBlock In cities
            If city.Slot0 = cityId Then
                value = city.Slot3
                Exit For
            End If
        Next
        Return value
    End Function

    Public Function GetCityRecovery(ByVal cityId As Integer) As Integer
        Dim value As Integer = 0
        For Each city As StatBlock In cities
            If city.Slot0 = cityId Then
                value = city.Slot4
                Exit For
            End If
        Next
        Return value
    End Function

    Public Sub SetCityCapacity(ByVal cityId As Integer, ByVal amount As Integer)
        For Each city As StatBlock In cities
            If city.Slot0 = cityId Then
                ' This works the same way for Slot5, the per-season tally tested against the calm
                ' limit, and Slot6, its running total.
                city.IncrementSlot5(amount)
                city.IncrementSlot6(amount)
                Return
            End If
        Next
    End Sub

    Public Function GetCityEventCount(ByVal cityId As Integer) As Integer
        Dim value As Integer = 0
        For Each city As StatBlock In cities
            If city.Slot0 = cityId Then
                value = city.Slot5
                Exit For
            End If
        Next
        Return value
    End Function

    Public Function GetCityEventTotal(ByVal cityId As Integer) As Integer
        Dim value As Integer = 0
        For Each city As StatBlock In cities
            If city.Slot0 = cityId Then
                value = city.Slot6
                Exit For
            End If
        Next
        Return value
    End Function

    '宣伝の費用を返す
    Public Function GetBuildCost(ByVal cityId As Integer) As Integer
        Dim cost As Integer = 0
        ' The advertising cost rises with Value5 by a tenth per step above 1, and by 0.6 for Upper
        ' or 0.3 for Middle cities. It is then rounded up to a 500 multiple, with a full 500 added
        ' even when the amount is already exact. Example: Value2 600, Value5 3 and Middle give 600
        ' × 16 × 1.5 = 14400, so the cost is (1 + 28) × 500 = 14500.
        With [Shared].Events.FindEvent(cityId)
            Dim tier As LabelTables.ClassTier = CType(.Value6, LabelTables.ClassTier)
            Dim rate As Double = 1 + (.Value5 - 1) / 10
            Select Case tier
                Case LabelTables.ClassTier.Upper
                    rate += 0.6
                Case LabelTables.ClassTier.Middle
                    rate += 0.3
                Case LabelTables.ClassTier.Lower
            End Select
            Dim baseCost As Integer = CInt(.Value2 * 16 * rate)
            Dim unit As Integer = 500
            cost = (1 + baseCost \ unit) * unit
        End With
        Return cost
    End Function

    '都市で宣伝する
    Public Sub TryActivateCity(ByVal cityId As Integer)
        Dim cost As Integer = GetBuildCost(cityId)
        ' Funds are charged before the city is looked up, and the flag is then set on the matching
        ' city. PayMaintenance pays out the fame gain for that flag.
        If Funds >= cost Then
            SpendFunds(cost)
            For Each city As StatBlock In cities
                If city.Slot0 = cityId Then
                    city.Flag2 = True
                    Return
                End If
            Next
        End If
    End Sub

    '宣伝していない都市の一覧を返す
    Public Function GetCityRows() As ArrayList
        Dim list As New ArrayList()
        ' Only cities not advertised this turn are listed. Each row has 20 columns in this order:
        ' "0", the name, Value2, the advertising cost, Value3, the scaling factor, fame, the coat
        ' label or "なし", the tier label, four percentages, passenger and cargo contract counts,
        ' the season and total tallies, and the city id.
        For Each city As StatBlock In cities
            If Not city.Flag2 Then
                Dim row As New FieldRow(20, False)
                Dim info As ElevenPartRecord = [Shared].Events.FindEvent(city.Slot0)
                row.AppendText = CStr(0)
                row.AppendText = info.Label
                row.AppendText = CStr(info.Value2)
                row.AppendText = CStr(GetBuildCost(info.Value1))
                row.AppendText = CStr(info.Value3)
                row.AppendText = CStr(GetScalingFactor(info.Value5))
                row.AppendText = CStr(GetCityScore(info.Value1))
                If info.Value5 = 1 Then
                    row.AppendText = "なし"
                Else
                    row.AppendText = [Shared].Catalog.GetHorseCoatLabel(CType(info.Value5, LabelTables.HorseCoat))
                End If
                row.AppendText = [Shared].Catalog.GetClassTierLabel(CType(info.Value6, LabelTables.ClassTier))
                row.AppendText = CStr(info.Value7) & "%"
                row.AppendText = CStr(info.Value8) & "%"
                row.AppendText = CStr(info.Value9) & "%"
                row.AppendText = CStr(info.Value10) & "%"
                row.AppendText = CStr([Shared].Stats.ContractCount(info.Value1, LabelTables.CargoKind.Passenger))
                row.AppendText = CStr([Shared].Stats.ContractCount(info.Value1, LabelTables.CargoKind.Cargo))
                row.AppendText = CStr(GetCityRisk(info.Value1))
                row.AppendText = CStr(GetCityRecovery(info.Value1))
                row.AppendText = CStr(GetCityEventCount(info.Value1))
                row.AppendText = CStr(GetCityEventTotal(info.Value1))
                row.AppendText = CStr(info.Value1)
                list.Add(row)
            End If
        Next
        Return list
    End Function

    '都市の名前を返す
    Public Function GetRegionName(ByVal cityId As Integer) As String
        Dim name As String = ""
        ' The name is looked up in the city definitions rather than in the state collection. An
        ' unknown id gives an empty name.
        Dim cityList As Collection = [Shared].Events.GetEvents()
        For Each info As ElevenPartRecord In cityList
            If info.Value1 = cityId Then
                name = info.Label
                Exit For
            End If
        Next
        Return name
    End Function

    Public Function GetScalingFactor(ByVal level As Integer) As Double
        ' The factor grows with the square of the level above 1. Example: level 1 gives 1, and
        ' level 3 gives 1 + 4 / 10 = 1.4.
        Dim factor As Double = 1 + Math.Pow(level - 1, 2) / 10
        Return factor
    End Function

    '一覧のための都市リストを返す(選択中の都市に1)
    Public Function GetRegionRows(Optional ByVal selectedId As Integer = 0, Optional ByVal maxLevel As Integer = 0, Optional ByVal maxCoat As Integer = 0) As ArrayList
        Dim list As New ArrayList()
        Dim cityList As Collection = [Shared].Events.GetEvents()
        For Each info As ElevenPartRecord In cityList
            Dim row As New FieldRow(20, False)
            ' The selected city gets a 1 in the first column and all others get 0. Unlike
            ' GetCityRows, these rows have no advertising-cost column.
            If info.Value1 = selectedId Then
                row.AppendText = CStr(1)
            Else
                row.AppendText = CStr(0)
            End If
            row.AppendText = info.Label
            row.AppendText = CStr(info.Value2)
            ' The row is coloured when Value3 is above maxLevel or Value5 is above maxCoat. A
            ' limit of 0 turns its test off.
            If maxLevel > 0 AndAlso info.Value3 > maxLevel Then
                row.AltText = "ff0000"
            End If
            row.AppendText = CStr(info.Value3)
            row.AppendText = CStr(GetScalingFactor(info.Value5))
            row.AppendText = CStr(GetCityScore(info.Value1))
            If maxCoat > 0 AndAlso info.Value5 > maxCoat Then
                row.AltText = "ff0000"
            End If
            If info.Value5 = 1 Then
                row.AppendText = "なし"
            Else
                row.AppendText = [Shared].Catalog.GetHorseCoatLabel(CType(info.Value5, LabelTables.HorseCoat)) & "(" & CStr(info.Value5) & ")"
            End If
            row.AppendText = [Shared].Catalog.GetClassTierLabel(CType(info.Value6, LabelTables.ClassTier))
            row.AppendText = CStr(info.Value7) & "%"
            row.AppendText = CStr(info.Value8) & "%"
            row.AppendText = CStr(info.Value9) & "%"
            row.AppendText = CStr(info.Value10) & "%"
            row.AppendText = CStr([Shared].Stats.ContractCount(info.Value1, LabelTables.CargoKind.Passenger))
            row.AppendText = CStr([Shared].Stats.ContractCount(info.Value1, LabelTables.CargoKind.Cargo))
            row.AppendText = CStr(GetCityRisk(info.Value1))
            row.AppendText = CStr(GetCityRecovery(info.Value1))
            row.AppendText = CStr(GetCityEventCount(info.Value1))
            row.AppendText = CStr(GetCityEventTotal(info.Value1))
            row.AppendText = CStr(info.Value1)
            list.Add(row)
        Next
        Return list
    End Function

    '全ての都市の一覧を返す
    Public Function GetAllRegionRows() As ArrayList
        Dim list As New ArrayList()
        Dim cityList As Collection = [Shared].Events.GetEvents()
        For Each info As ElevenPartRecord In cityList
            Dim row As New FieldRow(20, False)
            ' These rows have the same columns as GetRegionRows but without the selection column,
            ' and they list every city.
            row.AppendText = info.Label
            row.AppendText = CStr(info.Value2)
            row.AppendText = CStr(info.Value3)
            row.AppendText = CStr(GetScalingFactor(info.Value5))
            row.AppendText = CStr(GetCityScore(info.Value1))
            If info.Value5 = 1 Then
                row.AppendText = "なし"
            Else
                row.AppendText = [Shared].Catalog.GetHorseCoatLabel(CType(info.Value5, LabelTables.HorseCoat)) & "(" & CStr(info.Value5) & ")"
            End If
            row.AppendText = [Shared].Catalog.GetClassTierLabel(CType(info.Value6, LabelTables.ClassTier))
            row.AppendText = CStr(info.Value7) & "%"
            row.AppendText = CStr(info.Value8) & "%"
            row.AppendText = CStr(info.Value9) & "%"
            row.AppendText = CStr(info.Value10) & "%"
            row.AppendText = CStr([Shared].Stats.ContractCount(info.Value1, LabelTables.CargoKind.Passenger))
            row.AppendText = CStr([Shared].Stats.ContractCount(info.Value1, LabelTables.CargoKind.Cargo))
            row.AppendText = CStr(GetCityRisk(info.Value1))
            row.AppendText = CStr(GetCityRecovery(info.Value1))
            row.AppendText = CStr(GetCityEventCount(info.Value1))
            row.AppendText = CStr(GetCityEventTotal(info.Value1))
            row.AppendText = CStr(info.Value1)
            list.Add(row)
        Next
        Return list
    End Function

    '都市の知名度を返す
    Public Function GetCityScore(ByVal cityId As Integer) As Integer
        ' Fame is stored in Slot1. An id with no city state gives 0.
        Dim score As Integer = 0
        For Each city As StatBlock In cities
            If city.Slot0 = cityId Then
                score = city.Slot1
                Exit For
            End If
        Next
        Return score
    End Function

    '合計知名度を返す
    Public Function GetTotalScore() As Integer
        Dim total As Integer = 0
        For Each city As StatBlock In cities
            total += city.Slot1
        Next
        Return total
    End Function

    Public Sub BoostCityScore(ByVal cityId As Integer, Optional ByVal amount As Integer = 1)
        ' Fame is capped at 999 after the increase. Values at or under the cap leave the loop
        ' unchanged; only an overflow is clamped.
        For Each city As StatBlock In cities
            If city.Slot0 = cityId Then
                city.IncrementSlot1(amount)
                If city.Slot1 <= 999 Then Exit For
                city.Slot1 = 999
                Return
            End If
        Next
    End Sub

    Public Sub ReduceCityScore(ByVal cityId As Integer, Optional ByVal amount As Integer = 1)
        ' Fame is floored at 0 after the decrease, in the same way as the cap in BoostCityScore.
        For Each city As StatBlock In cities
            If city.Slot0 = cityId Then
                city.DecrementSlot1(amount)
                If city.Slot1 >= 0 Then Exit For
                city.Slot1 = 0
                Return
            End If
        Next
    End Sub

    '職種を決定する
    Public Function RollResourceKind(ByVal cityId As Integer) As LabelTables.Occupation
        Dim kind As LabelTables.Occupation
        Dim info As ElevenPartRecord = [Shared].Events.FindEvent(cityId)
        ' A single roll from 1 to 100 is compared against running sums in the order Noble
        ' (Value7), then Craftsman (adding Value9), then Merchant (adding Value8); anything left
        ' is Farmer. Example: with 10, 20 and 30, a roll of 25 gives Craftsman, 55 gives Merchant
        ' and 70 gives Farmer.
        Dim dice As Integer = MiscTools.NextRandom(1, 100)
        If info.Value7 >= dice Then
            kind = LabelTables.Occupation.Noble
        ElseIf info.Value7 + info.Value9 >= dice Then
            kind = LabelTables.Occupation.Craftsman
        ElseIf info.Value9 + info.Value7 + info.Value8 >= dice Then
            kind = LabelTables.Occupation.Merchant
        Else
            kind = LabelTables.Occupation.Farmer
        End If
        Return kind
    End Function

    '階級を決定する
    Public Function RollTerrainKind(ByVal cityId As Integer) As LabelTables.ClassTier
        Dim info As ElevenPartRecord = [Shared].Events.FindEvent(cityId)
        Dim tier As LabelTables.ClassTier
        Dim dice As Integer = MiscTools.NextRandom(1, 100)
        Dim cityTier As LabelTables.ClassTier = CType(info.Value6, LabelTables.ClassTier)
        tier = LabelTables.ClassTier.Lower
        ' Upper cities roll Upper on 1 to 50, Middle on 51 to 75 and Lower above that. Lower
        ' cities roll Lower on 1 to 70, Middle on 71 to 90 and Upper above. Middle cities roll
        ' Middle on 1 to 70, Lower on 71 to 79 and Upper from 80.
        Select Case cityTier
            Case LabelTables.ClassTier.Upper
                If dice <= 50 Then
                    tier = LabelTables.ClassTier.Upper
                ElseIf dice <= 75 Then
                    tier = LabelTables.ClassTier.Middle
                Else
                    tier = LabelTables.ClassTier.Lower
                End If
            Case LabelTables.ClassTier.Lower
                If dice <= 70 Then
                    tier = LabelTables.ClassTier.Lower
                ElseIf dice <= 90 Then
                    tier = LabelTables.ClassTier.Middle
                Else
                    tier = LabelTables.ClassTier.Upper
                End If
            Case LabelTables.ClassTier.Middle
                If dice <= 70 Then
                    tier = LabelTables.ClassTier.Middle
                ElseIf dice >= 80 Then
                    tier = LabelTables.ClassTier.Upper
                Else
                    tier = LabelTables.ClassTier.Lower
                End If
        End Select
        Return tier
    End Function

    '観光客を生成する
    Public Function GenerateVisitors() As Collection
        Dim visitors As New Collection()
        Dim cityList As Collection = [Shared].Events.GetEvents()
        Dim bonusCount As Integer = 1
        For Each info As ElevenPartRecord In cityList
            With info
                ' In the first pass, each city needs fame at or above a threshold of 20 + 10 ×
                ' Value3, raised by 20 for Upper and lowered by 10 for Lower. Above the threshold
                ' the chance is 10 plus one point per step of excess fame, with steps of 30, 45
                ' for Upper or 20 for Lower. Example: a Middle city with Value3 2 and fame 100 has
                ' threshold 40 and chance 10 + 60 \ 30 = 12.
                Dim attempts As Integer = .Value2 \ 100
                Dim chance As Integer = 4
                Dim tier As LabelTables.ClassTier = CType(info.Value6, LabelTables.ClassTier)
                Dim threshold As Integer = 20 + .Value3 * 10
                Dim stepSize As Integer = 30
                Select Case tier
                    Case LabelTables.ClassTier.Upper
                        threshold += 20
                        stepSize += 15
                    Case LabelTables.ClassTier.Lower
                        threshold -= 10
                        stepSize -= 10
                End Select
                If threshold <= GetCityScore(.Value1) Then
                    chance = 10 + (GetCityScore(.Value1) - threshold) \ stepSize
                Else
                    chance = 0
                End If
                ' Any discontent stops every first-pass visitor.
                If Discontent > 0 Then
                    chance = 0
                End If
                ' A city with Value3 above 1 whose fame is below 4 × Value3 loses Value3 − 1
                ' attempts.
                If .Value3 > 1 AndAlso GetCityScore(.Value1) < .Value3 * 4 Then
                    attempts -= (.Value3 - 1)
                ElseIf .Value3 > 1 AndAlso GetCityScore(.Value1) >= .Value3 * 4 Then
                    bonusCount += 1
                End If
                If chance > 0 AndAlso attempts > 0 Then
                    For i As Integer = 1 To attempts
                        ' Each visitor lowers the city's chance by 2 to 9, and the city stops once
                        ' the chance falls below 1. The visitor's occupation is rolled from the
                        ' city's shares.
                        If chance >= MiscTools.NextRandom(1, 100) Then
                            Dim visitor As New QuadCounter("体験版　僕は王国行政官プラス")
                            visitor.ValueB = CInt(RollResourceKind(.Value1))
                            visitors.Add(visitor)
                            chance -= MiscTools.NextRandom(2, 9)
                            If chance < 1 Then
                                Exit For
                            End If
                        End If
                    Next
                End If
            End With
        Next

        ' In the second pass, each occupation in the catalog range still being recruited gets one
        ' roll in every city with fame. The chance is 10 + 1 to 20 plus the city's share for that
        ' occupation, plus any facility score above 60 for Noble, 50 for Craftsman, 40 for Farmer
        ' or 55 for Merchant. Upper cities then lose 30 and Middle cities lose 10.
        Dim firstKind As Integer = [Shared].Catalog.GetSetting15()
        For kindIndex As Integer = firstKind To [Shared].Catalog.GetSetting16()
            If [Shared].Satisfaction.GetRemainingRecruitTurns(CType(kindIndex, LabelTables.Occupation)) > 0 Then
                Dim kind As LabelTables.Occupation = CType(kindIndex, LabelTables.Occupation)
                For Each city As StatBlock In cities
                    If GetCityScore(city.Slot0) > 0 Then
                        Dim cityInfo As ElevenPartRecord = [Shared].Events.FindEvent(city.Slot0)
                        Dim chance As Integer = 10 + MiscTools.NextRandom(1, 20)
                        Select Case kind
                            Case LabelTables.Occupation.Noble
                                chance += cityInfo.Value7
                                If [Shared].Satisfaction.GetFacilityScore(LabelTables.Occupation.Noble) > 60 Then
                                    chance += ([Shared].Satisfaction.GetFacilityScore(LabelTables.Occupation.Noble) - 60)
                                End If
                            Case LabelTables.Occupation.Craftsman
                                chance += cityInfo.Value9
                                If [Shared].Satisfaction.GetFacilityScore(LabelTables.Occupation.Craftsman) > 50 Then
                                    chance += ([Shared].Satisfaction.GetFacilityScore(LabelTables.Occupation.Craftsman) - 50)
                                End If
                            Case LabelTables.Occupation.Farmer
                                chance += cityInfo.Value10
                                If [Shared].Satisfaction.GetFacilityScore(LabelTables.Occupation.Farmer) > 40 Then
                                    chance += ([Shared].Satisfaction.GetFacilityScore(LabelTables.Occupation.Farmer) - 40)
                                End If
                            Case LabelTables.Occupation.Merchant
                                chance += cityInfo.Value8
                                If [Shared].Satisfaction.GetFacilityScore(LabelTables.Occupation.Merchant) > 55 Then
                                    chance += ([Shared].Satisfaction.GetFacilityScore(LabelTables.Occupation.Merchant) - 55)
                                End If
                        End Select
                        Select Case CType(cityInfo.Value6, LabelTables.ClassTier)
                            Case LabelTables.ClassTier.Upper
                                chance -= 30
                            Case LabelTables.ClassTier.Middle
                                chance -= 10
                        End Select
                        ' A chance of 0 or less never succeeds, whatever the roll.
                        If chance > 0 AndAlso chance >= MiscTools.NextRandom(1, 100) Then
                            Dim visitor As New QuadCounter("体験版　僕は王国行政官プラス")
                            visitor.ValueB = CInt(kind)
                            visitors.Add(visitor)
                        End If
                    End If
                Next
            End If
        Next
        Return visitors
    End Function

#End Region

#Region "実績"

    Public Function IsAchievementUnlocked(ByVal title As String) As Boolean
        Dim unlocked As Boolean = False
        For Each achievement As ProfileBlock In achievements
            ' Titles are matched exactly against Text3. An unknown title reads as locked.
            If achievement.Text3 = title Then
                unlocked = achievement.Flag2
                Exit For
            End If
        Next
        Return unlocked
    End Function

    Public Function IsAchievementUnlockedById(ByVal id As Integer) As Boolean
        Dim unlocked As Boolean = False
        For Each achievement As ProfileBlock In achievements
            ' Achievements are matched by id in Slot0 instead of by title.
            If achievement.Slot0 = id Then
                unlocked = achievement.Flag2
                Exit For
            End If
        Next
        Return unlocked
    End Function

    '条件を満たした実績を解除し、そのIDを返す
    Public Function CheckAchievements() As Integer
        Dim unlockedId As Integer = 0
        ' Only locked achievements are tested, and the loop stops after the first one it unlocks.
        ' So each call unlocks at most one and returns its id, or 0 when none qualify. Callers
        ' that want every due unlock must call again until 0 comes back.
        For Each achievement As ProfileBlock In achievements
            If Not achievement.Flag2 Then
                Dim reached As Boolean = False
                ' Conditions are chosen by the title in Text3. A title with no case here is never
                ' reached, and "建物" is reached on the first check.
                Select Case achievement.Text3
                    Case "季節の支払い"
                        If TurnOfSeason = 12 Then
                            reached = True
                        End If
                    Case "エンディング"
                        If Year > 30 Then
                            reached = True
                        End If
                    Case "観光客設定"
                        If GetTotalScore() >= 10 AndAlso [Shared].Stats.HasAvailableType(LabelTables.GoodsCategory.Carriage) Then
                            reached = True
                        End If
                    Case "観光施設制限"
                        If Funds >= 5000 AndAlso GetTotalScore() >= 20 Then
                            reached = True
                        End If
                    Case "商店制限"
                        Dim totals As CounterArray = [Shared].Player.FindStatRecord(LabelTables.RecordScope.Total, 0)
                        If GetTotalScore() >= 10 AndAlso totals(0) >= 10 Then
                            reached = True
                        End If
                    Case "食堂制限"
                        If [Shared].Stats.HasAvailableType(LabelTables.GoodsCategory.Dish) OrElse [Shared].Stats.HasAvailableType(LabelTables.GoodsCategory.Sweets) Then
                            reached = True
                        End If
                    Case "酒場制限"
                        If [Shared].Stats.HasAvailableType(LabelTables.GoodsCategory.Liquor) Then
                            reached = True
                        End If
                    Case "貴族施設制限"
                        If [Shared].Population.Points >= 5 Then
                            reached = True
                        End If
                    Case "工房制限"
                        ' Goods categories 8 to 12 are tested, and any one of them being available
                        ' is enough.
                        For i As Integer = 8 To 12
                            If [Shared].Stats.HasAvailableType(CType(i, LabelTables.GoodsCategory)) Then
                                reached = True
                                Exit For
                            End If
                        Next
                    Case "食品加工場制限"
                        If [Shared].Stats.HasAvailableType(LabelTables.GoodsCategory.ProcessedFood) Then
                            reached = True
                        End If
                    Case "王国ポイント"
                        If KingdomPoints > 0 Then
                            reached = True
                        End If
                    Case "改善"
                        If [Shared].Kingdom.HasUnstaffedSite() Then
                            reached = True
                        End If
                    Case "ユニット"
                        If [Shared].Military(14) > 0 Then
                            reached = True
                        End If
                    Case "建物"
                        reached = True
                    Case "宝珠"
                        If [Shared].Player.Renown > 0 OrElse Me(LabelTables.RewardKind.Jewel) > 0 OrElse [Shared].Military.HasAnyExtraStat() Then
                            reached = True
                        End If
                    Case "観光客"
                        If Season > 1 Then
                            reached = True
                        End If
                    Case "地区"
                        If [Shared].Population.CountActiveBuildings() > 3 Then
                            reached = True
                        End If
                    Case "タイル探索完了"
                        If [Shared].Kingdom.AllExplored() Then
                            reached = True
                        End If
                    Case "レシピコンプリート"
                        If [Shared].Stats.AllUnlocked() Then
                            reached = True
                        End If
                    Case "パーフェクト馬車馬"
                        If [Shared].Turns.HasPerfectHorse() Then
                            reached = True
                        End If
                    Case "迷宮"
                        If [Shared].Military.AnyMemberInRange() Then
                            reached = True
                        End If
                    Case "財宝コンプリート"
                        If [Shared].Military.HasAllTreasuresCollected() Then
                            reached = True
                        End If
                    Case "財宝"
                        If [Shared].Military.CountCollectedTreasures() > 0 Then
                            reached = True
                        End If
                    Case "馬車馬"
                        If [Shared].Military.AnyMemberHasPending() Then
                            reached = True
                        End If
                    Case "馬車馬2"
                        If Me(LabelTables.RewardKind.CarriageHorse) > 0 Then
                            reached = True
                        End If
                    Case "馬車馬3"
                        If Me(LabelTables.RewardKind.CarriageHorse) > 1 Then
                            reached = True
                        End If
                    Case "馬車馬4"
                        If Me(LabelTables.RewardKind.CarriageHorse) > 2 Then
                            reached = True
                        End If
                    Case "錬金釜制限"
                        If [Shared].Military.IsTreasureCollected(29) Then
                            reached = True
                        End If
                    Case "プラント制限"
                        If [Shared].Stats.IsAvailable(558) AndAlso [Shared].Stats.IsAvailable(560) AndAlso [Shared].Stats.IsAvailable(521) Then
                            reached = True
                        End If
                    Case "ユニットスキル"
                        If [Shared].Military.GetSkillTotal() > 0 Then
                            reached = True
                        End If
                    Case "ユニットスキルコンプリート"
                        If [Shared].Military.HasAllRequiredSkills() Then
                            reached = True
                        End If
                    Case "条例"
                        If KingdomPoints >= 10 Then
                            reached = True
                        End If
                    Case "最も有名な都市"
                        If AreAllCitiesFamous() Then
                            reached = True
                        End If
                End Select
                If reached Then
                    achievement.Flag2 = True
                    unlockedId = achievement.Slot0
                End If
            End If
            ' Any newly unlocked id ends the scan, even though other achievements might also
            ' qualify.
            If unlockedId > 0 Then
                Exit For
            End If
        Next
        Return unlockedId
    End Function

    Private Sub InitAchievements()
        ' Registers 33 entries: ids 2 to 35 except 20. Each gets an empty title and a display
        ' order from 2 to 34, each order used once. Existing ids only have title and order
        ' rewritten.
        SetAchievement(2, "", 2)
        SetAchievement(3, "", 3)
        SetAchievement(4, "", 4)
        SetAchievement(5, "", 5)
        SetAchievement(6, "", 6)
        SetAchievement(7, "", 7)
        SetAchievement(8, "", 8)
        SetAchievement(9, "", 13)
        SetAchievement(10, "", 9)
        SetAchievement(11, "", 10)
        SetAchievement(12, "", 14)
        SetAchievement(13, "", 15)
        SetAchievement(14, "", 16)
        SetAchievement(15, "", 17)
        SetAchievement(16, "", 23)
        SetAchievement(17, "", 18)
        SetAchievement(18, "", 24)
        SetAchievement(19, "", 29)
        SetAchievement(21, "", 32)
        SetAchievement(22, "", 33)
        SetAchievement(23, "", 19)
        SetAchievement(24, "", 30)
        SetAchievement(25, "", 25)
        SetAchievement(26, "", 20)
        SetAchievement(27, "", 26)
        SetAchievement(28, "", 27)
        SetAchievement(29, "", 28)
        SetAchievement(30, "", 11)
        SetAchievement(31, "", 12)
        SetAchievement(32, "", 21)
        SetAchievement(33, "", 31)
        SetAchievement(34, "", 22)
        SetAchievement(35, "", 34)
    End Sub

    '実績の一覧を返す
    Public Function GetAchievementRows() As ArrayList
        Dim rows As ArrayList
        Dim maxOrder As Integer = 0
        ' The largest display order sets how many rows follow the fixed opening row, which always
        ' has order 1.
        For Each achievement As ProfileBlock In achievements
            If achievement.Slot4 > maxOrder Then
                maxOrder = achievement.Slot4
            End If
        Next

        rows = New ArrayList()
        Dim opening As New FieldRow(10, False)
        opening.AppendText = CStr(1)
        opening.AppendText = "オープニング"
        opening.AppendText = "なし"
        opening.AppendText = CStr(1)
        rows.Add(opening)

        ' For each order from 2 upward, the first achievement with that order makes one row of
        ' order, title, condition and id. An order that no achievement uses is skipped.
        For order As Integer = 2 To maxOrder
            For Each achievement As ProfileBlock In achievements
                If achievement.Slot4 = order Then
                    Dim row As New FieldRow(10, False)
                    row.AppendText = CStr(achievement.Slot4)
                    If achievement.Flag2 Then
                        ' Unlocked titles are shown with "制限" replaced by "解除". Locked rows keep
                        ' their order and id but show a blank title and condition.
                        Dim title As String = achievement.Text3
                        If title.IndexOf("制限") >= 0 Then
                            title = title.Replace("制限", "解除")
                        End If
                        row.AppendText = title
                        row.AppendText = GetAchievementCondition(achievement.Text3)
                    Else
                        row.AppendText = ""
                        row.AppendText = ""
                    End If
                    row.AppendText = CStr(achievement.Slot0)
                    rows.Add(row)
                    Exit For
                End If
            Next
        Next
        Return rows
    End Function

    '実績の条件を返す
    Private Function GetAchievementCondition(ByVal title As String) As String
        ' Condition text is looked up by the untransformed title, and an unknown title gives an
        ' empty string.
        Dim condition As String = ""
        Select Case title
            Case "オープニング"
                condition = "なし"
            Case "エンディング"
                condition = "30年経過する"
            Case "季節の支払い"
                condition = "12ターン経過する"
            Case "観光客設定"
                condition = "合計知名度10以上、客車のレシピ発見"
            Case "観光施設制限"
                condition = "合計知名度20以上、資金5000以上"
            Case "商店制限"
                condition = "合計知名度10以上、観光客10人以上"
            Case "食堂制限"
                condition = "料理、スイーツのレシピ発見"
            Case "酒場制限"
                condition = "酒レシピ発見"
            Case "貴族施設制限"
                condition = "観光値5以上"
            Case "工房制限"
                condition = "建材、道具、生活品、衣類、装飾のいずれかのレシピ発見"
            Case "食品加工場制限"
                condition = "加工食品のレシピ発見"
            Case "王国ポイント"
                condition = "王国ポイント1以上"
            Case "改善"
                condition = "改善を建設する"
            Case "ユニット"
                condition = "ユニットを編成する"
            Case "建物"
                condition = "なし"
            Case "宝珠"
                condition = "宝珠を1個以上"
            Case "観光客"
                condition = "1季節経過する"
            Case "地区"
                condition = "都市の建物4以上"
            Case "タイル探索完了"
                condition = "全てのタイルの探索率を100にする"
            Case "レシピコンプリート"
                condition = "全てのレシピを発見"
            Case "パーフェクト馬車馬"
                condition = "SP10ST10力10、白馬、すべての因子を持つ馬車馬を生産"
            Case "迷宮"
                condition = "迷宮を発見する"
            Case "財宝コンプリート"
                condition = "全ての財宝を発見"
            Case "財宝"
                condition = "財宝を発見する"
            Case "馬車馬"
                condition = "馬車馬を捕まえる"
            Case "馬車馬2"
                condition = "馬車馬博士の派遣"
            Case "馬車馬3"
                condition = "馬車馬道士の派遣"
            Case "馬車馬4"
                condition = "馬車馬仙人の派遣"
            Case "錬金釜制限"
                condition = "財宝光の壺の発見"
            Case "プラント制限"
                condition = "木の歯車、木のネジ、石の柱のレシピ発見"
            Case "ユニットスキル"
                condition = "ユニットスキル獲得"
            Case "ユニットスキルコンプリート"
                condition = "全てのユニットスキル獲得"
            Case "条例"
                condition = "王国ポイント10以上"
            Case "最も有名な都市"
                condition = "全ての都市の知名度を500以上にする"
        End Select
        Return condition
    End Function

    Private Sub SetAchievement(ByVal id As Integer, ByVal title As String, ByVal order As Integer)
        Dim found As Boolean = False
        ' An existing entry keeps its unlocked flag and only has its title and order updated. A
        ' missing id is added under the key "ID" plus the id.
        For Each achievement As ProfileBlock In achievements
            If achievement.Slot0 = id Then
                achievement.Text3 = title
                achievement.Slot4 = order
                found = True
                Exit For
            End If
        Next
        If Not found Then
            Dim newAchievement As New ProfileBlock("体験版　僕は王国行政官プラス")
            newAchievement.Slot0 = id
            newAchievement.Text3 = title
            newAchievement.Slot4 = order
            achievements.Add(newAchievement, "ID" & CStr(id))
        End If
    End Sub

    Public Sub ResetAchievements()
        ' Because SetAchievement updates entries in place, this restores titles and order without
        ' clearing any unlocked flags.
        InitAchievements()
    End Sub

    '援助の購入記録を消す
    Public Sub ClearTemporaryUpgrades()
        ' Uses the same rule as the per-turn reset in AdvanceTurn: every upgrade kind in the
        ' Food-to-Resources enum range goes back to level 0 and becomes purchasable again.
        For Each upgrade As CoordBlock In upgrades
            Select Case CType(upgrade.Slot1, LabelTables.RewardKind)
                Case LabelTables.RewardKind.Food To LabelTables.RewardKind.Resources
                    upgrade.Slot2 = 0
            End Select
        Next
    End Sub

#End Region

End Class
