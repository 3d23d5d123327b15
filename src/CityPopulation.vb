''' <summary>
''' Tracks one city's residents and per-occupation records, and advances them once per turn. Each
''' resident is a QuadCounter holding an id, an occupation, a ValueC slot from
''' FindOverCapacityBuilding and a ValueD workplace id, while each occupation record is a
''' CounterGroup holding the occupation, a score and two turn counters. ProcessTurnChanges drives a
''' turn: it drops residents by score-based chance or for want of a slot, adds settlers, recomputes
''' scores with UpdateFacilityScores, and converts accumulated noble points into player rewards.
''' Serialize and Deserialize turn all of this into one "/"-separated string. Deserialize or
''' InitializeDefaults must run before a turn, since both start by clearing everything through
''' ClearAll.
''' </summary>
Public Class CityPopulation
    ''' <summary>
    ''' Residents as QuadCounter, keyed "ID" plus ValueA, so ids must be unique or Collection.Add
    ''' throws.
    ''' </summary>
    Private citizenList As New Collection
    ''' <summary>
    ''' Accumulates one point per noble each turn and is paid out and zeroed at the turn-of-season
    ''' check in ProcessTurnChanges.
    ''' </summary>
    Private kingdomPointsCounter As BoundedCounter
    Private secondCounter As BoundedCounter
    Private thirdCounter As BoundedCounter
    Private fourthCounter As BoundedCounter
    ''' <summary>
    ''' One CounterGroup per occupation, keyed "ID" plus ValueA, where ValueA is the occupation,
    ''' ValueB the score clamped to 1..100, ValueC the bonus turns and ValueD the recruitment turns.
    ''' </summary>
    Private occupationList As New Collection

    Public Property KingdomPoints As Integer
        Set(value As Integer)
            Me.kingdomPointsCounter.SetValue(value)
        End Set
        Get
            KingdomPoints = Me.kingdomPointsCounter.GetValue
        End Get
    End Property
    Public Sub AddKingdomPoints(ByVal amount As Integer)
        Me.kingdomPointsCounter.Increment(amount)
    End Sub
    Public Sub RemoveKingdomPoints(ByVal amount As Integer)
        Me.kingdomPointsCounter.Decrement(amount)
    End Sub
    Public Property CounterTwo As Integer
        Set(value As Integer)
            Me.secondCounter.SetValue(value)
        End Set
        Get
            CounterTwo = Me.secondCounter.GetValue
        End Get
    End Property
    Public Property CounterThree As Integer
        Set(value As Integer)
            Me.thirdCounter.SetValue(value)
        End Set
        Get
            CounterThree = Me.thirdCounter.GetValue
        End Get
    End Property
    Public Property CounterFour As Integer
        Set(value As Integer)
            Me.fourthCounter.SetValue(value)
        End Set
        Get
            CounterFour = Me.fourthCounter.GetValue
        End Get
    End Property

    ''' <summary>
    ''' All four counters are created here with the same arguments; the properties and ClearAll
    ''' dereference them, so no other constructor may skip this.
    ''' </summary>
    Public Sub New()
        Me.kingdomPointsCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.secondCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.thirdCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.fourthCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
    End Sub

    ''' <summary>
    ''' Resets to an empty city with zeroed counters, so a load or a new game never mixes with
    ''' earlier state.
    ''' </summary>
    Private Sub ClearAll()
        Me.citizenList.Clear()
        Me.kingdomPointsCounter.SetValue(0)
        Me.secondCounter.SetValue(0)
        Me.thirdCounter.SetValue(0)
        Me.fourthCounter.SetValue(0)

        Me.occupationList.Clear()
    End Sub
    ''' <summary>
    ''' Builds six fields joined by "/": field 0 is every resident's ToText joined by ":", fields 1
    ''' to 4 are the four counters, and field 5 is every occupation record joined by ":". For
    ''' example, two residents, 3 kingdom points and two records give "r1:r2/3/0/0/0/f1:f2".
    ''' </summary>
    Public Function Serialize() As String
        Dim array(5) As String

        Dim citizen As QuadCounter
        For Each citizen In Me.citizenList
            array(0) = array(0) + citizen.ToText + ":"
        Next
        ' Strips the ":" left after the last resident.
        array(0) = MiscTools.RemoveLastChar(array(0))

        array(1) = CStr(Me.kingdomPointsCounter.GetValue)
        array(2) = CStr(Me.secondCounter.GetValue)
        array(3) = CStr(Me.thirdCounter.GetValue)
        array(4) = CStr(Me.fourthCounter.GetValue)

        Dim facility As CounterGroup
        For Each facility In Me.occupationList
            array(5) = array(5) + facility.ToText + ":"
        Next
        array(5) = MiscTools.RemoveLastChar(array(5))

        Serialize = Join(array, "/")
    End Function
    ''' <summary>
    ''' Reads the Serialize layout field by field; a string with fewer fields leaves the missing
    ''' counters at the 0 set by ClearAll. Every numeric field must parse with CInt, or the call
    ''' throws after the state has already been cleared.
    ''' </summary>
    Public Sub Deserialize(ByVal data As String)
        Dim array() As String = data.Split("/"c)
        Me.ClearAll()

        If UBound(array) >= 0 Then
            ' An empty field 0 means no residents; splitting it anyway would yield one empty entry
            ' and build a resident from it.
            If array(0) <> "" Then
                Dim buf() As String = array(0).Split(":"c)
                Dim i As Integer
                For i = 0 To buf.Length - 1
                    Dim citizen As QuadCounter = New QuadCounter("体験版　僕は王国行政官プラス", buf(i))
                    ' Keys on the id parsed into ValueA, so later lookups by "ID" key and
                    ' AssignCitizenId both see the loaded ids.
                    Me.citizenList.Add(citizen, "ID" + CStr(citizen.ValueA), Nothing, Nothing)
                Next i
            End If
        End If

        If UBound(array) >= 1 Then
            Me.kingdomPointsCounter.SetValue(CInt(array(1)))
        End If

        If UBound(array) >= 2 Then
            Me.secondCounter.SetValue(CInt(array(2)))
        End If

        If UBound(array) >= 3 Then
            Me.thirdCounter.SetValue(CInt(array(3)))
        End If

        If UBound(array) >= 4 Then
            Me.fourthCounter.SetValue(CInt(array(4)))
        End If

        If UBound(array) >= 5 Then
            If array(5) <> "" Then
                Dim buf() As String = array(5).Split(":"c)
                Dim i As Integer
                For i = 0 To buf.Length - 1
                    Dim facility As CounterGroup = New CounterGroup("体験版　僕は王国行政官プラス", buf(i))
                    Me.occupationList.Add(facility, "ID" + CStr(facility.ValueA), Nothing, Nothing)
                Next i
            End If
        End If

    End Sub
    ''' <summary>
    ''' Runs in a fixed order: leavers first, then slot assignment, then workplace assignment, then
    ''' settlers, then score recomputation and payouts. Each removal loop walks the 1-based
    ''' Collection from Count down to 1, so removing index i never shifts the residents still to be
    ''' visited.
    ''' </summary>
    Public Sub ProcessTurnChanges(ByRef messages As Collection)
        Dim leavecount As Integer = 0
        ' Indexed by the occupation's numeric value; only indexes 1 to 4 are reported below.
        Dim leavejobcount(4) As Integer

        Dim i As Integer
        For i = Me.citizenList.Count To 1 Step -1
            Dim citizen As QuadCounter = CType(Me.citizenList(i), QuadCounter)
            Dim id As LabelTables.Occupation = citizen.ValueB
            ' Uses the score left by the previous UpdateFacilityScores, because scores are only
            ' recomputed near the end of this method.
            Dim luck As Integer = Me.CalculateMigrationThreshold(Me.GetFacilityScore(id), id)
            ' A resident with no slot (ValueC 0) adds a random NextRandom(4, 10) to its leaving
            ' chance, and a non-noble with no workplace (ValueD 0) adds NextRandom(2, 8).
            If citizen.ValueC = 0 Then
                luck = luck + MiscTools.NextRandom(4, 10)
            End If
            If id <> LabelTables.Occupation.Noble Then
                If citizen.ValueD = 0 Then
                    luck = luck + MiscTools.NextRandom(2, 8)
                End If
            End If
            ' The resident leaves when luck reaches the roll; a luck of 0 from a score above 50
            ' can still leave only if the random extras are added.
            If luck >= MiscTools.NextRandom(1, 100) Then
                Me.citizenList.Remove(i)
                leavecount = leavecount + 1
                leavejobcount(id) += 1
            End If
            citizen = Nothing
        Next i
        ' Second pass: every remaining resident without a slot either gets one from
        ' FindOverCapacityBuilding or leaves. After this pass, every remaining resident has a
        ' nonzero ValueC.
        For i = Me.citizenList.Count To 1 Step -1
            Dim citizen As QuadCounter = CType(Me.citizenList(i), QuadCounter)
            If citizen.ValueC = 0 Then
                Dim jid As LabelTables.Occupation = CType(citizen.ValueB, LabelTables.Occupation)
                Dim joif As Integer = [Shared].Population.FindOverCapacityBuilding(jid)
                If joif > 0 Then
                    citizen.ValueC = joif
                Else
                    Me.citizenList.Remove(i)
                    leavecount = leavecount + 1
                    leavejobcount(jid) += 1
                End If
            End If
            citizen = Nothing
        Next i
        ' Third pass: non-nobles that have a slot but no workplace get one, merchants and
        ' craftsmen from FindWorkplace and farmers from PickRandomTarget. Any other occupation
        ' keeps blif at 0 and so leaves.
        For i = Me.citizenList.Count To 1 Step -1
            Dim citizen As QuadCounter = CType(Me.citizenList(i), QuadCounter)
            Dim id As LabelTables.Occupation = CType(citizen.ValueB, LabelTables.Occupation)
            If citizen.ValueC > 0 Then
                If citizen.ValueD = 0 Then
                    If id <> LabelTables.Occupation.Noble Then
                        Dim blif As Integer = 0
                        Select Case id
                            Case LabelTables.Occupation.Merchant, LabelTables.Occupation.Craftsman
                                blif = [Shared].Population.FindWorkplace(id)
                            Case LabelTables.Occupation.Farmer
                                blif = [Shared].Kingdom.PickRandomTarget
                        End Select

                        If blif > 0 Then
                            citizen.ValueD = blif
                        Else
                            Me.citizenList.Remove(i)
                            leavecount = leavecount + 1
                            leavejobcount(id) += 1
                        End If
                    End If
                End If
            End If
            citizen = Nothing
        Next i
        ' Reports the total that left, then one entry per occupation 1 to 4.
        [Shared].AddTextEntry(messages, "leavecount", leavecount, "この都市から" + CStr(leavecount) + "人が流出しました", False, 0, "ff0000")
        Dim k As Integer
        For k = 1 To 4
            [Shared].AddTextEntry(messages, "leavejob" + CStr(k), leavejobcount(k), [Shared].Catalog.GetOccupationLabel(CType(k, LabelTables.Occupation)) + "が" + CStr(leavejobcount(k)) + "人流出", False, 0, "ffffff")
        Next k

        ' Each visitor only supplies an occupation in ValueB; AddCitizenOfType builds a fresh
        ' resident, and only nonzero returns count as settled.
        Dim settlercol As Collection = [Shared].Player.GenerateVisitors()
        Dim settlercount As Integer = 0
        Dim settlerjobcount(4) As Integer
        Dim settler As QuadCounter
        For Each settler In settlercol
            Dim id As LabelTables.Occupation = CType(settler.ValueB, LabelTables.Occupation)
            Dim iof As Integer = Me.AddCitizenOfType(id)
            If iof > 0 Then
                settlercount = settlercount + 1
                settlerjobcount(id) += 1
            End If
        Next
        [Shared].AddTextEntry(messages, "settlercount", settlercount, "この都市へ" + CStr(settlercount) + "人が移住してきました", False, 0, "00ffff")
        Dim l As Integer
        For l = 1 To 4
            [Shared].AddTextEntry(messages, "settlerjob" + CStr(l), settlerjobcount(l), [Shared].Catalog.GetOccupationLabel(CType(l, LabelTables.Occupation)) + "が" + CStr(settlerjobcount(l)) + "人移住", False, 0, "ffffff")
        Next l

        ' Recomputed after arrivals and departures so next turn's leaving chances reflect the new
        ' head counts.
        Me.UpdateFacilityScores()

        ' Each noble adds one point per turn.
        Me.AddKingdomPoints(Me.CountCitizensOfType(LabelTables.Occupation.Noble))

        If [Shared].Player.TurnOfSeason = [Shared].Events.ReadCounter1 Then
            ' Integer division by 4 drops the remainder, which is then lost because the counter is
            ' zeroed: 10 points pay 2 to kingdom points and 2 to morale.
            Dim apoint As Integer = Me.KingdomPoints \ 4
            [Shared].Player.AddKingdomPoints(apoint)
            [Shared].Player.AddMorale(apoint)
            [Shared].AddTextEntry(messages, "aristocracypoint", apoint, "貴族が住んでいるので" + CStr(apoint) + "王国ポイント貰いました", False, 0, "ffff00")
            Me.KingdomPoints = 0
        End If
        ' Only counters already above zero are stepped each turn; these are the values read back
        ' by GetRemainingBonusTurns and GetRemainingRecruitTurns.
        Dim facility As CounterGroup
        For Each facility In Me.occupationList
            If facility.ValueC > 0 Then
                facility.IncreaseValueC(1)
            End If
            If facility.ValueD > 0 Then
                facility.IncreaseValueD(1)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds GetBonusPayment for each occupation whose ValueC is above zero, at the current head
    ''' count.
    ''' </summary>
    Public Function TotalBonusPayment() As Integer
        Dim num As Integer = 0
        Dim facility As CounterGroup
        For Each facility In Me.occupationList
            If facility.ValueC > 0 Then
                num = num + Me.GetBonusPayment(CType(facility.ValueA, LabelTables.Occupation))
            End If
            facility = Nothing
        Next
        TotalBonusPayment = num
    End Function
    ''' <summary>
    ''' Returns a leaving chance on the 1 to 100 roll scale: ceiling(p2 / (score / p1) + p3) for
    ''' scores of 50 or less, else 0. For non-nobles, a score of 50 gives 6 / 0.5 - 5 = 7, and a
    ''' score of 20 gives 30 - 5 = 25. For a noble, a score of 50 gives 8 / 0.2 - 20 = 20.
    ''' </summary>
    Public Function CalculateMigrationThreshold(ByVal score As Integer, ByVal job As LabelTables.Occupation) As Integer
        If score > 50 Then
            CalculateMigrationThreshold = 0
        Else
            Dim p1 As Integer = 0
            Dim p2 As Integer = 0
            Dim p3 As Integer = 0
            Select Case job
                Case LabelTables.Occupation.Noble
                    p1 = 250 : p2 = 8 : p3 = -20
                Case Else
                    p1 = 100 : p2 = 6 : p3 = -5
            End Select
            Dim dmd2 As Double = score / p1
            CalculateMigrationThreshold = CInt(Math.Ceiling(p2 / dmd2 + p3))
        End If
    End Function
    ''' <summary>
    ''' For each occupation record, sets ValueB to 60 minus the ceiling of sqrt(count times
    ''' revbase), plus revadd and revbad, clamped to 1..100; an occupation with no residents gets 0
    ''' instead. For example, 10 craftsmen with no modifiers give 60 - ceiling(sqrt(100)) = 50.
    ''' </summary>
    Public Sub UpdateFacilityScores()
        Dim facility As CounterGroup
        For Each facility In Me.occupationList
            Dim id As LabelTables.Occupation = CType(facility.ValueA, LabelTables.Occupation)
            Dim c As Integer = Me.CountCitizensOfType(CType(facility.ValueA, LabelTables.Occupation))
            If c = 0 Then
                facility.ValueB = 0
            Else
                ' The 60 base drops by 5 per point of player Discontent further down.
                Dim kpbase As Integer = 60
                Dim revbase As Integer = 0
                Dim revadd As Integer = 0
                Dim revbad As Integer = 0

                Select Case id
                    Case LabelTables.Occupation.Noble
                        revbase = 22

                        If [Shared].Player.HasDecree(LabelTables.CityPolicy.NobleFavor) Then revadd += 10

                        Dim jff As Integer = [Shared].Population.CountPolicy(LabelTables.DistrictZone.Slum)
                        revbad += jff * 5

                        Dim ilw As Integer = 0
                        ' Indexed by a building type's maximum level, so that level must lie in
                        ' 0..4; level 2 adds 7 and level 4 adds 26, once for each of the four
                        ' building types.
                        Dim ilag() As Integer = {0, 3, 7, 14, 26}
                        ilw = [Shared].Population.GetMaxLevel(LabelTables.BuildingType.PrisonHouse)
                        revbad += ilag(ilw)
                        ilw = [Shared].Population.GetMaxLevel(LabelTables.BuildingType.Tannery)
                        revbad += ilag(ilw)
                        ilw = [Shared].Population.GetMaxLevel(LabelTables.BuildingType.Cemetery)
                        revbad += ilag(ilw)
                        ilw = [Shared].Population.GetMaxLevel(LabelTables.BuildingType.Slaughterhouse)
                        revbad += ilag(ilw)

                        revbad += [Shared].Military.SumTreasureBonus(LabelTables.PolicyBonus.NobleSupportUp)
                    Case LabelTables.Occupation.Craftsman
                        revbase = 10

                        If [Shared].Player.HasDecree(LabelTables.CityPolicy.TrafficControl) Then revadd += 4
                        If [Shared].Player.HasDecree(LabelTables.CityPolicy.IndustrySubsidy) Then revadd += 8

                        ' CInt rounds the quotient, where \ elsewhere truncates; a crime rate of
                        ' 17 adds 2.
                        revbad += CInt([Shared].Population.GetCrimeRate / 11)
                        revbad += [Shared].Military.SumTreasureBonus(LabelTables.PolicyBonus.CraftsmanSupportUp)
                    Case LabelTables.Occupation.Farmer
                        revbase = 6

                        If [Shared].Player.HasDecree(LabelTables.CityPolicy.ImprovementSubsidy) Then revadd += 8
                        If [Shared].Player.HasDecree(LabelTables.CityPolicy.HerbicideSpray) Then revadd += 4
                        If [Shared].Player.HasDecree(LabelTables.CityPolicy.SafetyFirst) Then revadd += 4
                        If [Shared].Player.HasDecree(LabelTables.CityPolicy.Checkpoint) Then revadd -= 6

                        revbad += [Shared].Population.GetOvercrowding \ 3
                        revbad += [Shared].Military.SumTreasureBonus(LabelTables.PolicyBonus.FarmerSupportUp)
                    Case LabelTables.Occupation.Merchant
                        revbase = 15

                        If [Shared].Player.HasDecree(LabelTables.CityPolicy.RoadMaintenance) Then revadd += 3
                        If [Shared].Player.HasDecree(LabelTables.CityPolicy.NightCurfew) Then revadd -= 5
                        If [Shared].Player.HasDecree(LabelTables.CityPolicy.CommerceSubsidy) Then revadd += 8
                        If [Shared].Player.HasDecree(LabelTables.CityPolicy.Checkpoint) Then revadd -= 6

                        ' The upkeep cost is integer-divided by 3 before the square root, then
                        ' rounded: an upkeep of 300 adds 10.
                        revbad += CInt(Math.Sqrt([Shared].Player.GetUpkeepCost() \ 3))
                        revbad += [Shared].Military.SumTreasureBonus(LabelTables.PolicyBonus.MerchantSupportUp)
                End Select

                If [Shared].Player.HasDecree(LabelTables.CityPolicy.WasteSorting) Then revadd -= 3

                If [Shared].Player.HasDecree(LabelTables.CityPolicy.FreeClinic) Then revadd += [Shared].Population.GetMaxLevel(LabelTables.BuildingType.Hospital) * 2
                If [Shared].Player.HasDecree(LabelTables.CityPolicy.MilitaryTraining) Then revadd -= 6

                ' An occupation currently receiving a bonus adds 10 to revbad, which, like every
                ' revbad term, raises the score.
                If Me.GetRemainingBonusTurns(id) > 0 Then
                    revbad += 10
                End If

                revbad += [Shared].Military.SumTreasureBonus(LabelTables.PolicyBonus.AllJobSupportUp)
                If [Shared].Population.GetMaxLevel(LabelTables.BuildingType.Church) > 0 Then
                    revbad += 2
                End If
                revbad += [Shared].Kingdom.SumBonusByKind(id)

                Dim lvl100count As Integer = 0
                lvl100count = [Shared].Population.GetMaxLevel(LabelTables.BuildingType.Park)
                ' Each park level subtracts 4, the one term here that lowers revbad.
                revbad -= lvl100count * 4

                Dim heyaka As Integer = [Shared].Player.Discontent
                If heyaka > 0 Then kpbase -= heyaka * 5

                ' Computed as a Double, then CInt rounds before the clamp below.
                facility.ValueB = CInt(kpbase - Math.Ceiling(Math.Sqrt(c * revbase)) + revadd + revbad)

                If facility.ValueB < 1 Then
                    facility.ValueB = 1
                ElseIf facility.ValueB > 100 Then
                    facility.ValueB = 100
                End If
            End If
            facility = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Returns the ValueB of the first record for the occupation, or 0 (the default Integer return)
    ''' when no record matches.
    ''' </summary>
    Public Function GetFacilityScore(ByVal job As LabelTables.Occupation) As Integer
        Dim facility As CounterGroup
        For Each facility In Me.occupationList
            If facility.ValueA = job Then
                GetFacilityScore = facility.ValueB
                Exit For
            End If
            facility = Nothing
        Next
    End Function
    ''' <summary>
    ''' Maps a score onto descending steps of 20: a score of 85 gives 0, a score of 65 gives 20, and
    ''' a score below 20 gives 80.
    ''' </summary>
    Public Function GetScoreRank(ByVal score As Integer) As Integer
        GetScoreRank = 0
        Select Case score
            Case Is >= 80
                GetScoreRank = 0
            Case Is >= 60
                GetScoreRank = 20
            Case Is >= 40
                GetScoreRank = 40
            Case Is >= 20
                GetScoreRank = 60
            Case Else
                GetScoreRank = 80
        End Select
    End Function
    Public Function GetCitizenCount() As Integer
        GetCitizenCount = Me.citizenList.Count
    End Function
    Public Function CountCitizensOfType(ByVal job As LabelTables.Occupation) As Integer
        CountCitizensOfType = 0
        Dim citizen As QuadCounter
        For Each citizen In Me.citizenList
            If citizen.ValueB = job Then
                CountCitizensOfType += 1
            End If
        Next
    End Function
    ''' <summary>
    ''' Occupations outside these four cost 0.
    ''' </summary>
    Public Function GetRecruitCost(ByVal job As LabelTables.Occupation) As Integer
        GetRecruitCost = 0
        Select Case job
            Case LabelTables.Occupation.Farmer
                GetRecruitCost = 500
            Case LabelTables.Occupation.Craftsman
                GetRecruitCost = 1000
            Case LabelTables.Occupation.Merchant
                GetRecruitCost = 2500
            Case LabelTables.Occupation.Noble
                GetRecruitCost = 10000
        End Select
    End Function
    ''' <summary>
    ''' Appends the remaining recruitment count only while it is above zero.
    ''' </summary>
    Public Function GetRecruitCostText(ByVal job As LabelTables.Occupation) As String
        GetRecruitCostText = "募集費用　金" + CStr(Me.GetRecruitCost(job)) + ""
        Dim num As Integer = Me.GetRemainingRecruitTurns(job)
        If num > 0 Then
            GetRecruitCostText += " 残り" + CStr(num) + "回"
        End If
    End Function
    ''' <summary>
    ''' Returns an empty string when recruiting is allowed, otherwise one line per blocking reason:
    ''' no spare orders, too little money, or a recruitment already running.
    ''' </summary>
    Public Function GetRecruitBlockReasons(ByVal job As LabelTables.Occupation) As String
        GetRecruitBlockReasons = ""
        ' This build leaves these two reasons' wording empty; a blank line in its place keeps the
        ' reason non-empty, so the refusal still holds (JoinWithNewLine drops an empty part).
        If [Shared].Player.HasSpareOrders() = False Then
            GetRecruitBlockReasons = MiscTools.JoinWithNewLine(GetRecruitBlockReasons, ControlChars.NewLine)
        End If
        If [Shared].Player.Funds < Me.GetRecruitCost(job) Then
            GetRecruitBlockReasons = MiscTools.JoinWithNewLine(GetRecruitBlockReasons, ControlChars.NewLine)
        End If
        If Me.GetRemainingRecruitTurns(job) > 0 Then
            GetRecruitBlockReasons = MiscTools.JoinWithNewLine(GetRecruitBlockReasons, [Shared].Catalog.GetOccupationLabel(job) + "は募集中です")
        End If
    End Function
    ''' <summary>
    ''' Spends the cost without rechecking it, so callers are expected to check
    ''' GetRecruitBlockReasons first, then changes ValueD on the first matching record by 5.
    ''' </summary>
    Public Sub StartRecruitment(ByVal job As LabelTables.Occupation)
        [Shared].Player.SpendFunds(Me.GetRecruitCost(job))
        Dim facility As CounterGroup
        For Each facility In Me.occupationList
            If facility.ValueA = job Then
                facility.DecreaseValueD(5)
                Exit For
            End If
            facility = Nothing
        Next
    End Sub
    ''' <summary>
    ''' ValueD of the first matching record, or 0 when there is none.
    ''' </summary>
    Public Function GetRemainingRecruitTurns(ByVal job As LabelTables.Occupation) As Integer
        GetRemainingRecruitTurns = 0
        Dim facility As CounterGroup
        For Each facility In Me.occupationList
            If facility.ValueA = job Then
                GetRemainingRecruitTurns = facility.ValueD
                Exit For
            End If
            facility = Nothing
        Next
    End Function
    Public Function GetBonusDescription(ByVal job As LabelTables.Occupation) As String
        GetBonusDescription = "毎ターン金" + CStr(GetBonusPayment(job)) + "を払う"
        Dim count As Integer = Me.GetRemainingBonusTurns(job)
        If count > 0 Then
            GetBonusDescription += " 残り" + CStr(count) + "回"
        End If
    End Function
    ''' <summary>
    ''' Rate times head count times 10: 3 merchants at rate 4 cost 120 per turn, and nobles cost 0
    ''' because their rate is 0.
    ''' </summary>
    Public Function GetBonusPayment(ByVal job As LabelTables.Occupation) As Integer
        GetBonusPayment = Me.GetBonusRate(job) * Me.CountCitizensOfType(job) * 10
    End Function
    Public Function GetBonusRate(ByVal job As LabelTables.Occupation) As Integer
        GetBonusRate = 0
        Select Case job
            Case LabelTables.Occupation.Craftsman
                GetBonusRate = 2
            Case LabelTables.Occupation.Farmer
                GetBonusRate = 1
            Case LabelTables.Occupation.Merchant
                GetBonusRate = 4
        End Select
    End Function
    ''' <summary>
    ''' Changes the matching record's ValueC by 10, the field read as the remaining bonus turns.
    ''' </summary>
    Public Sub ExtendRecruitmentTurns(ByVal job As LabelTables.Occupation)
        Dim facility As CounterGroup
        For Each facility In Me.occupationList
            If facility.ValueA = job Then
                facility.DecreaseValueC(10)
                Exit For
            End If
            facility = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Same empty-means-allowed contract as GetRecruitBlockReasons, with checks for spare orders,
    ''' residents of that occupation and a bonus already running.
    ''' </summary>
    Public Function GetBonusBlockReasons(ByVal job As LabelTables.Occupation) As String
        GetBonusBlockReasons = ""
        ' The wording is empty in this build; a blank line keeps the refusal (see GetRecruitBlockReasons).
        If [Shared].Player.HasSpareOrders() = False Then
            GetBonusBlockReasons = MiscTools.JoinWithNewLine(GetBonusBlockReasons, ControlChars.NewLine)
        End If
        If Me.CountCitizensOfType(job) = 0 Then
            GetBonusBlockReasons = MiscTools.JoinWithNewLine(GetBonusBlockReasons, [Shared].Catalog.GetOccupationLabel(job) + "はいません")
        End If
        If Me.GetRemainingBonusTurns(job) > 0 Then
            GetBonusBlockReasons = MiscTools.JoinWithNewLine(GetBonusBlockReasons, [Shared].Catalog.GetOccupationLabel(job) + "にはボーナスを支払中です")
        End If
    End Function
    ''' <summary>
    ''' ValueC of the first matching record, or 0 when there is none.
    ''' </summary>
    Public Function GetRemainingBonusTurns(ByVal job As LabelTables.Occupation) As Integer
        GetRemainingBonusTurns = 0
        Dim facility As CounterGroup
        For Each facility In Me.occupationList
            If facility.ValueA = job Then
                GetRemainingBonusTurns = facility.ValueC
                Exit For
            End If
            facility = Nothing
        Next
    End Function
    ''' <summary>
    ''' Matches on the slot field ValueC, whereas CountCitizensByTypeAndGroup matches on the
    ''' workplace field ValueD.
    ''' </summary>
    Public Function CountCitizensByGroup(ByVal groupId As Integer) As Integer
        CountCitizensByGroup = 0
        Dim citizen As QuadCounter
        For Each citizen In Me.citizenList
            If citizen.ValueC = groupId Then
                CountCitizensByGroup = CountCitizensByGroup + 1
            End If
        Next
    End Function
    Public Function CountCitizensByTypeAndGroup(ByVal job As LabelTables.Occupation, ByVal groupId As Integer) As Integer
        CountCitizensByTypeAndGroup = 0
        Dim citizen As QuadCounter
        For Each citizen In Me.citizenList
            If citizen.ValueB = job Then
                If citizen.ValueD = groupId Then
                    CountCitizensByTypeAndGroup += 1
                End If
            End If
            citizen = Nothing
        Next
    End Function
    ''' <summary>
    ''' Returns the new id, or 0 if the resident was not added. Nobles need only a slot, while
    ''' merchants, craftsmen and farmers also need a workplace; any other occupation never gets one
    ''' and is refused.
    ''' </summary>
    Public Function AddCitizenOfType(ByVal job As LabelTables.Occupation) As Integer
        AddCitizenOfType = 0
        Dim settlernum As Integer = [Shared].Population.FindOverCapacityBuilding(job)
        Dim jiinnum As Integer = 0
        Select Case job
            Case LabelTables.Occupation.Merchant, LabelTables.Occupation.Craftsman
                jiinnum = [Shared].Population.FindWorkplace(job)
            Case LabelTables.Occupation.Farmer
                jiinnum = [Shared].Kingdom.PickRandomTarget
        End Select
        Dim settled As Boolean = False
        If job = LabelTables.Occupation.Noble Then
            If settlernum > 0 Then
                settled = True
            End If
        Else
            If settlernum > 0 AndAlso jiinnum > 0 Then
                settled = True
            End If
        End If

        If settled = True Then
            ' Fields are filled before AssignCitizenId, because that call adds the object to the
            ' list as it stands.
            Dim citizen As QuadCounter = New QuadCounter("体験版　僕は王国行政官プラス")
            citizen.ValueD = jiinnum
            citizen.ValueB = job
            citizen.ValueC = settlernum

            AddCitizenOfType = Me.AssignCitizenId(citizen)
        End If
    End Function
    ''' <summary>
    ''' Scans for the smallest id from 1 upward that no resident uses: with ids 1, 2 and 4 taken, it
    ''' picks 3. Each candidate rescans the whole list. Past 10000 it stops without adding and
    ''' returns 0.
    ''' </summary>
    Public Function AssignCitizenId(ByVal citizen As QuadCounter) As Integer
        AssignCitizenId = 0
        Dim i As Integer = 1
        Dim ok As Boolean = False
        While ok = False
            Dim square As Boolean = False
            Dim existing As QuadCounter
            For Each existing In Me.citizenList
                If existing.ValueA = i Then
                    square = True
                    Exit For
                End If
            Next
            If square = False Then
                AssignCitizenId = i
                citizen.ValueA = i
                Me.citizenList.Add(citizen, "ID" + CStr(citizen.ValueA), Nothing, Nothing)
                ok = True
            Else
                i = i + 1
            End If
            If i > 10000 Then ok = True
        End While
    End Function
    ''' <summary>
    ''' Nobles weigh 4 and everyone else 1, so 2 nobles and 3 others weigh 11.
    ''' </summary>
    Public Function GetTotalPopulationWeight() As Integer
        GetTotalPopulationWeight = 0
        Dim citizen As QuadCounter
        For Each citizen In Me.citizenList
            Dim id As LabelTables.Occupation = CType(citizen.ValueB, LabelTables.Occupation)
            If id = LabelTables.Occupation.Noble Then
                GetTotalPopulationWeight = GetTotalPopulationWeight + 4
            Else
                GetTotalPopulationWeight = GetTotalPopulationWeight + 1
            End If
        Next
    End Function
    ''' <summary>
    ''' Compares ValueB with the literal 4, and counts by the workplace field ValueD.
    ''' </summary>
    Public Function CountFourthTypeInGroup(ByVal groupId As Integer) As Integer
        CountFourthTypeInGroup = 0
        Dim citizen As QuadCounter
        For Each citizen In Me.citizenList
            If citizen.ValueB = 4 Then
                If citizen.ValueD = groupId Then
                    CountFourthTypeInGroup = CountFourthTypeInGroup + 1
                End If
            End If
            citizen = Nothing
        Next
    End Function
    ''' <summary>
    ''' Counts residents whose ValueB is 2 or 3 and whose workplace matches.
    ''' </summary>
    Public Function CountSecondAndThirdTypeInGroup(ByVal groupId As Integer) As Integer
        CountSecondAndThirdTypeInGroup = 0
        Dim citizen As QuadCounter
        For Each citizen In Me.citizenList
            If citizen.ValueB = 3 OrElse citizen.ValueB = 2 Then
                If citizen.ValueD = groupId Then
                    CountSecondAndThirdTypeInGroup += 1
                End If
            End If
            citizen = Nothing
        Next
    End Function
    ''' <summary>
    ''' Zeroing ValueD sends these residents back to the workplace pass of the next
    ''' ProcessTurnChanges, where they either get a new workplace or leave.
    ''' </summary>
    Public Sub ClearAssignments(ByVal job As LabelTables.Occupation, ByVal groupId As Integer)
        Dim citizen As QuadCounter
        For Each citizen In Me.citizenList
            If citizen.ValueB = job Then
                If citizen.ValueD = groupId Then
                    citizen.ValueD = 0
                End If
            End If
            citizen = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Same effect as the overload above, but limited to ValueB 2 or 3 instead of one given
    ''' occupation.
    ''' </summary>
    Public Sub ClearAssignments(ByVal groupId As Integer)
        Dim citizen As QuadCounter
        For Each citizen In Me.citizenList
            If citizen.ValueD = groupId Then
                If citizen.ValueB = 3 OrElse citizen.ValueB = 2 Then
                    citizen.ValueD = 0
                End If
            End If
            citizen = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Residents freed here are handled by the slot pass of the next turn, which reassigns them or
    ''' removes them.
    ''' </summary>
    Public Sub ClearGroupSlot(ByVal groupId As Integer)
        Dim citizen As QuadCounter
        For Each citizen In Me.citizenList
            If citizen.ValueC = groupId Then
                citizen.ValueC = 0
            End If
            citizen = Nothing
        Next
    End Sub
    Public Sub InitializeDefaults()
        Me.ClearAll()

        Dim i As Integer
        ' Farmers are added before any occupation record exists; AddCitizenOfType does not touch
        ' occupationList, so the order is allowed.
        For i = 1 To 6
            Me.AddCitizenOfType(LabelTables.Occupation.Farmer)
        Next

        ' Creates records with ValueA 1 to 6; GetFacilityScore and the bonus and recruitment
        ' lookups find an occupation only if its value falls in this range.
        For i = 1 To 6
            Dim facility As CounterGroup = New CounterGroup("体験版　僕は王国行政官プラス")
            facility.ValueA = i
            Me.occupationList.Add(facility, "ID" + CStr(facility.ValueA), Nothing, Nothing)
        Next

        ' Sets initial scores from the six farmers just added, before income is recalculated.
        Me.UpdateFacilityScores()

        [Shared].Kingdom.RecalculateIncome()
    End Sub
End Class
