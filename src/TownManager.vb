''' <summary>
''' Holds the town's districts, plots and buildings as four keyed collections plus a points counter,
''' and computes the rules, costs, lists, scores and per-turn steps that read them. Researching a
''' district key records a layout block on its tech and creates an empty building for each plot slot
''' of that block. Buildings then go through development (Slot10) and construction or upgrade
''' (Slot9), and back to empty, by way of PlaceBuilding, UpgradeBuilding and DemolishBuilding.
''' Static rows come from [Shared].Events lookups, so most methods first map a building's Slot3 spec
''' id to its type-and-level row. A building's effective level is Slot5, less one while Slot9 is
''' counting, and most totals use it. Serialize and Deserialize carry all of this state as one
''' string, and both Deserialize and InitializeNewGame clear it before rebuilding.
''' </summary>
Public Class TownManager
    ''' <summary>
    ''' Has no storage of its own. Both accessors go through pointsCounter, so ResetState,
    ''' Deserialize and this property all act on one value. ApplyPrisonBonus and InitializeNewGame
    ''' overwrite that value with ComputeTownRating.
    ''' </summary>
    Public Property Points As Integer
        Get
            Return CInt(pointsCounter.GetValue())
        End Get
        Set(ByVal value As Integer)
            pointsCounter.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Tech records, one per district key, keyed "ID" &amp; Slot0 (the tech id). Slot1 is the
    ''' district key, Slot4 the layout block, Slot5 the zone and Flag2 whether the district has been
    ''' researched.
    ''' </summary>
    Private techs As New Collection
    ''' <summary>
    ''' Buildings keyed "ID" &amp; Slot0, one per plot slot of each researched district, empty plots
    ''' included. Slot1 and Slot2 locate the building (district key, slot), and Slot3 is the spec
    ''' id, 0 when empty. Slot5 is the level and Slot6 the plot id. Slot9 and Slot10 are the
    ''' remaining build-or-upgrade and development turns, and Slot11 is the crime value that
    ''' RecalculateTownStats writes.
    ''' </summary>
    Private buildings As New Collection
    ''' <summary>
    ''' Unlock entries keyed "ID" &amp; spec id. Value1 holds that spec id and Flag2 whether it
    ''' counts as unlocked; IsUnlocked reads Flag2.
    ''' </summary>
    Private unlocks As New Collection
    ''' <summary>
    ''' Per-plot enhancement counts keyed "ID" &amp; Slot0. Slot1 and Slot2 locate the plot and
    ''' Slot3 holds the count, which GetPlotLevel and CanUpgrade add to the plot's own level cap.
    ''' </summary>
    Private enhancements As New Collection
    ''' <summary>
    ''' Backing store for Points. Serialize writes it as section 3 and Deserialize reads it back
    ''' from there.
    ''' </summary>
    Private pointsCounter As New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")

    ''' <summary>
    ''' Empties every collection and zeroes the points, so a load or a new game starts from nothing.
    ''' Deserialize and InitializeNewGame both call it first, which is why no building or tech from
    ''' an earlier state survives a reload.
    ''' </summary>
    Private Sub ResetState()
        techs.Clear()
        buildings.Clear()
        unlocks.Clear()
        pointsCounter.SetValue(0)
        enhancements.Clear()
    End Sub
    ''' <summary>
    ''' Writes five sections in a fixed order: techs, buildings, unlocks, points, enhancements.
    ''' Inside a section, each item's own text is followed by ':' and the result goes through
    ''' MiscTools.RemoveLastChar; the sections are then joined with '/'. Deserialize splits on those
    ''' same two characters, so an item's own serialized text must contain neither, or its fields
    ''' would be split into extra items or sections on load.
    ''' </summary>
    Public Function Serialize() As String
        Dim result As String

        ' parts(4) declares five elements, indexes 0 to 4, one per section. An element left
        ' unfilled stays Nothing, which Join treats as empty text.
        Dim parts(4) As String

        Dim tech As ItemBlock
        For Each tech In techs
            parts(0) = parts(0) & tech.Serialize() & ":"
            tech = Nothing
        Next
        parts(0) = MiscTools.RemoveLastChar(parts(0))

        Dim building As SkillBlock
        For Each building In buildings
            parts(1) = parts(1) & building.Serialize() & ":"
            building = Nothing
        Next
        parts(1) = MiscTools.RemoveLastChar(parts(1))

        Dim unlock As PairStatus
        For Each unlock In unlocks
            parts(2) = parts(2) & unlock.ToDelimitedString() & ":"
            unlock = Nothing
        Next
        parts(2) = MiscTools.RemoveLastChar(parts(2))

        ' Points go in as a plain integer, which Deserialize reads back with CInt.
        parts(3) = CStr(pointsCounter.GetValue())

        Dim enhancement As EquipBlock
        For Each enhancement In enhancements
            parts(4) = parts(4) & enhancement.Serialize() & ":"
            enhancement = Nothing
        Next
        parts(4) = MiscTools.RemoveLastChar(parts(4))

        ' Section positions are the contract with Deserialize. Appending new sections at the end
        ' keeps strings with fewer sections loadable, because Deserialize leaves any missing
        ' trailing part as ResetState set it.
        result = Join(parts, "/")
        Return result
    End Function
    ''' <summary>
    ''' Rebuilds all state from a Serialize string, clearing first so nothing from the previous
    ''' state remains. Each section is optional: a missing or empty one leaves that part as
    ''' ResetState left it. For example, "A:B/C" restores two techs and one building, with zero
    ''' points and no unlocks or enhancements. Items are added under "ID" plus their id. If two
    ''' items in a section share an id, Collection.Add throws partway through, with the earlier
    ''' items already loaded.
    ''' </summary>
    Public Sub Deserialize(ByVal data As String)
        ' String.Split returns at least one element, so the section 0 guard below always passes.
        ' The empty-text test is what skips an empty tech list.
        Dim sections() As String = data.Split("/"c)

        ResetState()

        Dim items() As String

        If UBound(sections) >= 0 Then
            If sections(0) <> "" Then
                items = sections(0).Split(":"c)
                Dim i As Integer
                For i = 0 To items.Length - 1
                    ' The ItemBlock constructor parses each item string. The key is built from the
                    ' parsed Slot0, the same form GetTech and IsTechResearched look up.
                    Dim tech As New ItemBlock("体験版　僕は王国行政官プラス", items(i))
                    techs.Add(tech, "ID" & tech.Slot0, , )
                Next
            End If
        End If

        If UBound(sections) >= 1 Then
            If sections(1) <> "" Then
                items = sections(1).Split(":"c)
                Dim i As Integer
                For i = 0 To items.Length - 1
                    ' The key is built from the parsed Slot0, the same form FindBuildingById
                    ' matches and NextBuildingId avoids reusing.
                    Dim building As New SkillBlock("体験版　僕は王国行政官プラス", items(i))
                    buildings.Add(building, "ID" & building.Slot0, , )
                Next
            End If
        End If

        If UBound(sections) >= 2 Then
            If sections(2) <> "" Then
                items = sections(2).Split(":"c)
                Dim i As Integer
                For i = 0 To items.Length - 1
                    Dim unlock As New PairStatus("体験版　僕は王国行政官プラス", items(i))
                    ' Unlocks are keyed by spec id (Value1), the same key UnlockFacilities uses
                    ' when it adds entries.
                    unlocks.Add(unlock, "ID" & unlock.Value1, , )
                Next
            End If
        End If

        If UBound(sections) >= 3 Then
            ' CInt throws on empty or non-numeric text. A bad points section therefore fails here,
            ' after sections 0 to 2 have already been loaded.
            pointsCounter.SetValue(CInt(sections(3)))
        End If

        If UBound(sections) >= 4 Then
            If sections(4) <> "" Then
                items = sections(4).Split(":"c)
                Dim i As Integer
                For i = 0 To items.Length - 1
                    Dim enhancement As New EquipBlock("体験版　僕は王国行政官プラス", items(i))
                    ' Enhancements are keyed by Slot0, matching the keys AddEnhancement creates.
                    enhancements.Add(enhancement, "ID" & enhancement.Slot0, , )
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Per-turn update. On the first turn of a season it pays 10 kingdom points per effective level
    ''' of the highest-level prison: a level-3 prison pays 30, and with no prison the amount is 0.
    ''' The message entry is added even when that amount is 0. On every call, whatever the turn, it
    ''' then refreshes the crime values and Points.
    ''' </summary>
    Public Sub ApplyPrisonBonus(ByRef messages As Collection)
        If [Shared].Player.TurnOfSeason = 1 Then
            Dim level As Integer
            level = GetMaxLevel(LabelTables.BuildingType.PrisonHouse)
            [Shared].Player.AddKingdomPoints(level * 10)
            [Shared].AddTextEntry(messages, "prisonbonus", level * 10, "刑務所があるため" & level * 10 & "王国ポイントをもらいました", False, 0, "ffff00")
        End If

        ' Crime values are recomputed on every call, not only when buildings change, because they
        ' also depend on decrees and on neighbouring research. ComputeTownRating then sets Points.
        RecalculateTownStats()

        Points = ComputeTownRating()
    End Sub
    '造成(Slot10)と建設・改修(Slot9)の残りターンを1つ進める。造成が先で、終わった区画から建てられる
    Public Sub AdvanceConstruction(ByRef messages As Collection)
        ' Each building advances at most one counter per call. While Slot10 is above 0, its Slot9
        ' waits: a plot with Slot10 = 1 and Slot9 = 2 finishes development this call and finishes
        ' building two calls later. The two counts passed to the messages are the plots whose
        ' counter reached 0 on this call.
        Dim developed As Integer = 0
        Dim built As Integer = 0
        For Each building As SkillBlock In buildings
            If building.Slot10 > 0 Then
                building.DecrementSlot10(1)
                If building.Slot10 = 0 Then developed += 1
            ElseIf building.Slot9 > 0 Then
                building.DecrementSlot9(1)
                If building.Slot9 = 0 Then built += 1
            End If
        Next
        [Shared].AddTextEntry(messages, "developing", developed, developed & "カ所の造成が完了しました", False, 0, "ffff00")
        [Shared].AddTextEntry(messages, "structurebuild", built, built & "件の建設・改修が完了しました", False, 0, "ffff00")
    End Sub
    ''' <summary>
    ''' Sums GetUpkeepCost over built plots at their effective level. A building mid-upgrade is
    ''' costed at its old level: a level-3 building with Slot9 above 0 is charged the level-2 row. A
    ''' first build still under way looks up level 0, which matches only if the table has a level-0
    ''' row.
    ''' </summary>
    Public Function TotalBuildingValue() As Integer
        Dim total As Integer = 0

        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                Dim level As Integer = building.Slot5
                ' Effective level. UpgradeBuilding raises Slot5 when the work starts, so while
                ' Slot9 counts down, one is taken off to keep the old level in effect until the
                ' upgrade ends. The same adjustment appears in every method below that reads a
                ' level.
                If building.Slot9 > 0 Then level -= 1

                Dim spec As SaveData
                ' FindResearch maps the spec id in Slot3 to its row. The row's Gold is the
                ' building type that GetUpkeepCost matches.
                spec = [Shared].Events.FindResearch(building.Slot3)

                total += GetUpkeepCost(spec.Gold, level)
            End If

            building = Nothing
        Next

        Return total
    End Function

    ''' <summary>
    ''' Adds 10 per effective level for each active alchemy cauldron; two cauldrons at levels 2 and
    ''' 3 give 50. A level-1 cauldron still being built does not count, and one being upgraded
    ''' counts at its old level.
    ''' </summary>
    Public Function TotalLevelBonus() As Integer
        Dim total As Integer = 0

        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                ' Slot5 > 1 OrElse Slot9 = 0 is the test for "active" used throughout. It drops
                ' only first builds still in progress, whose effective level would be 0.
                If building.Slot5 > 1 OrElse building.Slot9 = 0 Then
                    If [Shared].Events.FindResearch(building.Slot3).Gold = LabelTables.BuildingType.AlchemyCauldron Then
                        Dim level As Integer = building.Slot5
                        If building.Slot9 > 0 Then level -= 1
                        total += LevelBonus(level)
                    End If
                End If
            End If
            building = Nothing
        Next

        Return total
    End Function
    '食料の生産(改善と錬金釜)を超えた人口の重さ。農民の不満になる
    Public Function GetOvercrowding() As Integer
        ' Example: a population weight of 120 against income 80 plus a cauldron bonus of 30 leaves
        ' 10. When production covers the weight, the negative difference is clamped to 0 below.
        Dim excess As Integer = [Shared].Satisfaction.GetTotalPopulationWeight() - ([Shared].Kingdom.Income + TotalLevelBonus())
        If excess < 0 Then excess = 0
        Return excess
    End Function
    ''' <summary>
    ''' Ten per level. TotalLevelBonus passes effective levels, so a level-0 input yields 0.
    ''' </summary>
    Private Function LevelBonus(ByVal level As Integer) As Integer
        Dim result As Integer

        result = level * 10

        Return result
    End Function
    ''' <summary>
    ''' Five times the square of the level: 1 gives 5, 3 gives 45. The ^ operator works in Double
    ''' and CInt converts the result back.
    ''' </summary>
    Public Function SquareScore(ByVal level As Integer) As Integer
        Dim result As Integer

        result = CInt(level ^ 2 * 5)

        Return result
    End Function
    ''' <summary>
    ''' Starts at 50 and adds occupancy divided by capacity, times 50, truncated by Fix. Three
    ''' occupants in capacity 4 give 37.5, cut to 37, for a score of 87. Nothing caps the result, so
    ''' 6 occupants in capacity 4 give 125.
    ''' </summary>
    Private Function GetUsageScore(ByVal buildingId As Integer) As Integer
        Dim score As Integer = 50

        Dim building As SkillBlock = FindBuildingById(buildingId)
        If building.Slot3 > 0 Then

            Dim level As Integer = building.Slot5
            If building.Slot9 > 0 Then level -= 1

            Dim spec As SaveData
            spec = [Shared].Events.FindResearch(building.Slot3)

            Dim levelSpec As SaveData
            levelSpec = FindBuildingSpec(spec.Gold, level)

            ' A Rank of 0 skips the division, so buildings without capacity keep the base score of
            ' 50.
            If levelSpec.Rank > 0 Then
                Dim occupancy As Integer
                occupancy = [Shared].Satisfaction.CountSecondAndThirdTypeInGroup(buildingId)

                score += Fix(occupancy / levelSpec.Rank * 50)
            End If
        End If
        building = Nothing

        Return score
    End Function

    ''' <summary>
    ''' Linear search of the GetDialogs rows for the first one matching both type (Gold) and level
    ''' (Flags); that row's Intellect is the cost. No match, such as level 0 or a level beyond the
    ''' table, gives 0.
    ''' </summary>
    Public Function GetUpkeepCost(ByVal typeValue As LabelTables.BuildingType, ByVal level As Integer) As Integer
        Dim cost As Integer = 0

        Dim specs As Collection = [Shared].Events.GetDialogs()
        Dim spec As SaveData
        For Each spec In specs
            If spec.Gold = typeValue Then
                If spec.Flags = level Then
                    cost = spec.Intellect
                    Exit For
                End If
            End If
            spec = Nothing
        Next

        Return cost
    End Function
    ''' <summary>
    ''' Appends one row per built plot with a non-zero upkeep, in collection order. Columns are type
    ''' label, effective level, address and cost. rows must already exist, since this only calls Add
    ''' on it.
    ''' </summary>
    Public Sub BuildUpkeepReport(ByRef rows As ArrayList)
        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                Dim level As Integer = building.Slot5
                If building.Slot9 > 0 Then level -= 1

                Dim spec As SaveData
                spec = [Shared].Events.FindResearch(building.Slot3)
                If GetUpkeepCost(spec.Gold, level) > 0 Then
                    Dim row As New FieldRow(20, False)
                    With row
                        .AppendText = [Shared].Catalog.GetBuildingTypeLabel(spec.Gold)
                        .AppendText = level
                        ' The address is the district label, "地区", the slot number and "番地".
                        ' GetDistrictName gives an empty label for an unknown key instead of
                        ' failing.
                        .AppendText = GetDistrictName(building.Slot1) & "地区" & building.Slot2 & "番地"
                        .AppendText = GetUpkeepCost(spec.Gold, level)
                    End With
                    rows.Add(row)
                End If

            End If
            building = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds each building's Slot11 crime value from per-district scores. First comes a base
    ''' from how many grid neighbours are researched, then a flat cut for active decrees, then
    ''' effects from each built building's type. Each plot then gets its district score plus plot
    ''' and spec modifiers, raised to at least 1. GetCrimeRate only sums these values, so it is
    ''' current only after this runs.
    ''' </summary>
    Public Sub RecalculateTownStats()
        Dim districts As Collection = [Shared].Events.GetItems()

        ' New Integer(n) {} creates n + 1 elements, so scores index directly by district key from
        ' 1 to Count and index 0 stays unused. Every FirstValue and Slot1 used as an index below
        ' must fall in that range, or the write throws.
        Dim districtScores() As Integer = New Integer(districts.Count) {}

        Dim district As PlayerRecord
        For Each district In districts
            Dim developedCount As Integer = 0
            ' dir runs 0 to 3, the values of Direction, so all four sides are checked. Keys above
            ' 9 get no neighbours from GetAdjacentSlot and so get a base of 0.
            For dir As Integer = 0 To 3
                Dim neighbor As Integer
                neighbor = GetAdjacentSlot(district.FirstValue, dir)
                If neighbor > 0 Then
                    If IsTechResearched(GetTechIdByKey(neighbor)) = True Then
                        developedCount += 1
                    End If
                End If
            Next

            Dim bonus As Integer = 0
            ' The base is one more than the number of researched neighbours, or 0 with none.
            ' Centre district 5 with all four sides researched scores 5; a corner district with
            ' one researched side scores 2.
            Select Case developedCount
                Case Is = 1
                    bonus += 2
                Case Is = 2
                    bonus += 3
                Case Is = 3
                    bonus += 4
                Case Is = 4
                    bonus += 5
                Case Is = 0
            End Select
            districtScores(district.FirstValue) = bonus
            district = Nothing

        Next

        ' Decrees lower every district by the same total. For example, the militia subsidy and
        ' soldier patrol together take 4 + 8 = 12 off each district.
        Dim reduction As Integer
        reduction = 0
        If [Shared].Player.HasDecree(LabelTables.CityPolicy.GamblingBan) = True Then reduction += 2
        If [Shared].Player.HasDecree(LabelTables.CityPolicy.MilitiaSubsidy) = True Then reduction += 4
        If [Shared].Player.HasDecree(LabelTables.CityPolicy.NightCurfew) = True Then reduction += 3
        If [Shared].Player.HasDecree(LabelTables.CityPolicy.Checkpoint) = True Then reduction += 5
        If [Shared].Player.HasDecree(LabelTables.CityPolicy.SoldierPatrol) = True Then reduction += 8

        Dim index As Integer
        ' Count on an array is the LINQ extension and equals its length, so Count - 1 is the last
        ' index. Starting at 1 leaves the unused index 0 alone.
        For index = 1 To districtScores.Count - 1
            districtScores(index) -= reduction
        Next

        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                Dim typeValue As LabelTables.BuildingType = [Shared].Events.FindResearch(building.Slot3).Gold
                Dim level As Integer = building.Slot5
                If building.Slot9 > 0 Then level -= 1
                ' Dojos, the archery range and parks lower their own district by their level. A
                ' casino raises its own district by 3 plus its level and every district by 2. A
                ' gendarmerie lowers every district by 2 per level. Clubs and arenas raise their
                ' own district. All other types, Plant and Bathhouse included, change nothing. A
                ' level-1 casino and a level-2 gendarmerie both in district 4 leave district 4 at
                ' +6 - 4 = +2 and every other district at -2.
                Select Case typeValue
                    Case LabelTables.BuildingType.Plant, LabelTables.BuildingType.Bathhouse
                    Case LabelTables.BuildingType.SwordDojo
                        districtScores(building.Slot1) -= level * 1
                    Case LabelTables.BuildingType.SpearDojo
                        districtScores(building.Slot1) -= level * 1
                    Case LabelTables.BuildingType.ArcheryRange
                        districtScores(building.Slot1) -= level * 1
                    Case LabelTables.BuildingType.Casino
                        districtScores(building.Slot1) += 3 + level
                        Dim i As Integer
                        For i = 1 To districtScores.Count - 1
                            districtScores(i) += 2
                        Next
                    Case LabelTables.BuildingType.Gendarmerie
                        Dim i As Integer
                        For i = 1 To districtScores.Count - 1
                            districtScores(i) -= 2 * level
                        Next
                    Case LabelTables.BuildingType.Park
                        districtScores(building.Slot1) -= level * 1
                    Case LabelTables.BuildingType.Club
                        districtScores(building.Slot1) += 0 + level
                    Case LabelTables.BuildingType.Arena
                        districtScores(building.Slot1) += 1 + level
                    Case Else
                End Select
            End If
            building = Nothing
        Next


        ' This pass covers every building, empty plots included, so each plot gets a value. Only
        ' built plots are counted by GetCrimeRate.
        For Each building In buildings
            Dim plot As SaveStatus
            ' The plot is found through the district's current layout block and slot;
            ' FindPlotLogged logs the lookup when it finds nothing.
            plot = FindPlotLogged(GetTechBlock(building.Slot1), building.Slot2)
            If building.Slot3 > 0 Then
                Dim spec As SaveData
                spec = [Shared].Events.FindResearch(building.Slot3)
                ' Example: district score 4, plot Charm 1 and spec Extra 2 give 7. A district
                ' score of -5 on an empty plot with Charm 1 gives -4, which the floor below raises
                ' to 1.
                building.Slot11 = districtScores(building.Slot1) + plot.Charm + spec.Extra
            Else
                building.Slot11 = districtScores(building.Slot1) + plot.Charm
            End If

            ' The floor keeps each value at 1 or more, however many reductions stack on a
            ' district.
            If building.Slot11 < 1 Then
                building.Slot11 = 1
            End If
            building = Nothing
        Next

    End Sub
    '都市の犯罪発生率（建物ごとの犯罪発生率の合計）
    Public Function GetCrimeRate() As Integer
        ' Reads the Slot11 values left by the last RecalculateTownStats and skips empty plots;
        ' three buildings at 1, 4 and 7 give 12. Called after buildings change but before a
        ' recalculation, it returns the old figures. A building placed since then carries whatever
        ' Slot11 its plot already had.
        Dim total As Integer = 0
        For Each building As SkillBlock In buildings
            If building.Slot3 > 0 Then total += building.Slot11
        Next
        Return total
    End Function
    ''' <summary>
    ''' Same search as FindPlot, matching Mp to the block and Attack to the slot. If the result's Mp
    ''' is 0, it treats that as nothing found and passes block and slot to MiscTools.LogValues
    ''' before returning the record anyway.
    ''' </summary>
    Private Function FindPlotLogged(ByVal block As Integer, ByVal slot As Integer) As SaveStatus
        Dim result As SaveStatus
        result = New SaveStatus

        Dim plots As Collection = [Shared].Events.GetCharacters()

        Dim plot As SaveStatus
        For Each plot In plots
            With plot
                If .Mp = block Then
                    If .Attack = slot Then
                        result = plot
                        Exit For
                    End If
                End If
            End With

        Next
        If result.Mp = 0 Then
            MiscTools.LogValues(block, slot, "", "", False, True)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Creates one unresearched tech per trophy record, with Value1 as the tech id and Value3 as
    ''' the district key. The tech with id 20 starts out researched. Nothing is cleared here, so it
    ''' relies on ResetState running first, as InitializeNewGame does. A repeated id makes
    ''' Collection.Add throw.
    ''' </summary>
    Public Sub LoadTechs()

        Dim records As Collection = [Shared].Events.GetTrophies()

        Dim record As TripleRecord
        For Each record In records
            Dim tech As New ItemBlock("体験版　僕は王国行政官プラス")
            With tech
                .Slot0 = record.Value1
                .Slot1 = record.Value3
                .Flag2 = False
                .Slot3 = 0
                If .Slot0 = 20 Then .Flag2 = True
            End With
            techs.Add(tech, "ID" & tech.Slot0, , )
        Next
    End Sub
    ''' <summary>
    ''' The Collection indexer throws for a missing key, so an unknown id returns a fresh ItemBlock
    ''' that is not in techs. Changes made to that object are never stored.
    ''' </summary>
    Public Function GetTech(ByVal techId As Integer) As ItemBlock
        Dim result As ItemBlock

        Try
            result = techs("ID" & techId)
        Catch ex As Exception
            result = New ItemBlock("体験版　僕は王国行政官プラス")
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Any failure, whether a missing key or an entry that is not an ItemBlock, yields False
    ''' instead of an exception.
    ''' </summary>
    Public Function IsTechResearched(ByVal techId As Integer) As Boolean
        Dim result As Boolean = False

        Try
            result = CType(techs("ID" & techId), ItemBlock).Flag2
        Catch ex As Exception
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Takes a district key, not a tech id, and converts it with GetTechIdByKey before asking
    ''' IsTechResearched.
    ''' </summary>
    Public Function HasTech(ByVal key As Integer) As Boolean

        Dim techId As Integer = GetTechIdByKey(key)
        Dim result As Boolean = IsTechResearched(techId)

        Return result
    End Function
    ''' <summary>
    ''' Which district keys may be opened. Keys 2, 4, 5, 6 and 8 always can. Keys 1, 3, 7 and 9 need
    ''' one of the two keys beside them on the GetAdjacentSlot grid to be researched; key 1, for
    ''' example, needs 2 or 4. Keys 10 to 13 each need one specific key: 4, 2, 8 and 6 in turn. Any
    ''' other key gives False. It does not check whether the key is already researched;
    ''' BuildTechList tests that before asking.
    ''' </summary>
    Public Function CanResearch(ByVal key As Integer) As Boolean
        Dim result As Boolean = False

        Select Case key
            Case Is = 1
                If IsTechResearched(GetTechIdByKey(2)) = True OrElse IsTechResearched(GetTechIdByKey(4)) = True Then
                    result = True
                End If
            Case Is = 2
                result = True
            Case Is = 3
                If IsTechResearched(GetTechIdByKey(2)) = True OrElse IsTechResearched(GetTechIdByKey(6)) = True Then
                    result = True
                End If
            Case Is = 4
                result = True
            Case Is = 5
                result = True
            Case Is = 6
                result = True
            Case Is = 7
                If IsTechResearched(GetTechIdByKey(4)) = True OrElse IsTechResearched(GetTechIdByKey(8)) = True Then
                    result = True
                End If
            Case Is = 8
                result = True
            Case Is = 9
                If IsTechResearched(GetTechIdByKey(6)) = True OrElse IsTechResearched(GetTechIdByKey(8)) = True Then
                    result = True
                End If
            Case Is = 10
                If IsTechResearched(GetTechIdByKey(4)) = True Then
                    result = True
                End If
            Case Is = 11
                If IsTechResearched(GetTechIdByKey(2)) = True Then
                    result = True
                End If
            Case Is = 12
                If IsTechResearched(GetTechIdByKey(8)) = True Then
                    result = True
                End If
            Case Is = 13
                If IsTechResearched(GetTechIdByKey(6)) = True Then
                    result = True
                End If
        End Select

        Return result
    End Function
    ''' <summary>
    ''' Value2 of the trophy record for block. If the lookup throws, the starting value of 1 is
    ''' returned.
    ''' </summary>
    Public Function GetTechLevel(ByVal block As Integer) As Integer
        Dim result As Integer = 1
        Try
            result = [Shared].Events.FindTrophy(block).Value2
        Catch ex As Exception
        End Try
        Return result
    End Function
    ''' <summary>
    ''' True as soon as any plot still has development turns in Slot10. Construction and upgrades
    ''' counted in Slot9 do not count here. GetBlockedReasons uses this to hold back further
    ''' research.
    ''' </summary>
    Public Function HasUnfinishedBuildings() As Boolean
        Dim result As Boolean = False
        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot10 > 0 Then
                result = True
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Opens a district. The tech for key is marked researched with the given block, the current
    ''' turn and the zone. Then one empty building is added per plot slot of block, all with the
    ''' same development time. That time starts from ReadCounter4 and doubles when the tech's
    ''' required item is short; otherwise the items are taken. The improvement's own turns are then
    ''' added: base 3, a short item and an improvement worth 2 give 8. With free, the time is 0 and
    ''' no materials are spent.
    ''' </summary>
    Public Sub ResearchTech(ByVal key As Integer, ByVal block As Integer, ByVal zone As Integer, Optional ByVal free As Boolean = False)
        Dim tech As ItemBlock
        For Each tech In techs
            ' Matches on the district key, so every tech sharing that key would be opened and get
            ' its own set of buildings.
            If tech.Slot1 = key Then
                tech.Slot4 = block
                tech.Slot3 = [Shared].Player.TurnCount
                tech.Flag2 = True
                tech.Slot5 = zone

                Dim improvement As ProgressRecord
                improvement = [Shared].Events.FindArmy(block)

                'メイン区画作成報酬
                Dim itemId As Integer = 0
                Dim itemCount As Integer = 0
                Dim turns As Integer = [Shared].Events.ReadCounter4()
                If TryGetTechRequirement(key, itemId, itemCount) = True Then
                    If [Shared].Stats.GetStock(itemId) < itemCount Then
                        turns *= 2
                    Else
                        [Shared].Stats.RemoveStock(itemId, itemCount)
                    End If
                End If

                turns += improvement.ThirdValue


                If free = True Then
                    turns = 0
                Else
                    ' Materials are charged even when a shortage has already doubled the time;
                    ' only free skips this payment.
                    [Shared].Player.SpendMaterials(improvement.SecondValue)
                End If

                Dim slot As Integer
                ' CountBlockSlots gives how many plots the block has, so the buildings get slots 1
                ' to that count. A block with no plot rows adds none.
                For slot = 1 To CountBlockSlots(tech.Slot4)
                    AddBuilding(key, tech.Slot4, slot, turns)
                Next
            End If
            tech = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Moves a researched district to the layout that GetShops lists as following its current
    ''' block, charging the cost difference. Existing slots keep their buildings but take the plot
    ''' ids of the same slots in the new layout. Slots beyond the old count are added empty, with
    ''' the turn difference as their development time: going from 4 to 6 slots adds slots 5 and 6.
    ''' Nothing happens when no improvement follows the current block.
    ''' </summary>
    Public Sub UpgradeBlockBuildings(ByVal key As Integer)


        Dim block As Integer = GetTechBlock(key)
        ' GetTech returns an unstored blank for an unknown key, and the Slot4 change below would
        ' then not be kept.
        Dim tech As ItemBlock = GetTech(GetTechIdByKey(key))

        'メイン以外
        If HasImprovement(block) = True Then
            Dim cost As Integer = 0
            Dim turns As Integer = 0
            GetImprovementDelta(block, cost, turns)
            Dim newBlock As Integer = GetImprovementBlock(block)

            Dim oldCount As Integer = CountBlockSlots(block)
            Dim newCount As Integer = CountBlockSlots(newBlock)

            'メイン区画解体額
            [Shared].Player.SpendMaterials(cost)

            ' Updating Slot4 makes GetTechBlock, and through it plot lookups such as GetPlotLevel,
            ' CanUpgrade and RecalculateTownStats, use the new layout.
            tech.Slot4 = newBlock
            Dim slot As Integer
            For slot = 1 To oldCount
                Dim building As SkillBlock
                ' FindBuildingAt returns an unstored blank for a slot without a building, so such
                ' a slot is passed over without an error.
                building = FindBuildingAt(key, slot)
                Dim plot As SaveStatus
                plot = FindPlot(newBlock, slot)
                building.Slot6 = plot.Gold
            Next

            For slot = oldCount + 1 To newCount
                'メイン区画作成報酬
                AddBuilding(key, newBlock, slot, turns)
            Next

        End If
    End Sub
    ''' <summary>
    ''' Linear scan returning the district key (Slot1) of the tech with this id, or 0 when none
    ''' matches.
    ''' </summary>
    Public Function GetTechKeyById(ByVal techId As Integer) As Integer
        Dim result As Integer = 0
        Dim tech As ItemBlock
        For Each tech In techs
            If tech.Slot0 = techId Then
                result = tech.Slot1
                Exit For
            End If
            tech = Nothing
        Next
        Return result

    End Function

    ''' <summary>
    ''' Inverse of GetTechKeyById: the tech id for a district key, or 0 when no tech has that key.
    ''' </summary>
    Public Function GetTechIdByKey(ByVal key As Integer) As Integer
        Dim result As Integer = 0
        Dim tech As ItemBlock
        For Each tech In techs
            If tech.Slot1 = key Then
                result = tech.Slot0
                Exit For
            End If
            tech = Nothing
        Next
        Return result
    End Function
    ''' <summary>
    ''' One row per district key from 1 to 13, in key order. Columns are "0", the district label, a
    ''' status, the layout name or 未整備, the item requirement and the key. The status is 済み when
    ''' researched, 可能 when CanResearch allows it and 不可 otherwise.
    ''' </summary>
    Public Function BuildTechList() As ArrayList
        Dim list As New ArrayList

        Dim key As Integer
        For key = 1 To 13
            Dim row As New FieldRow(5, False)

            Dim techId As Integer
            techId = GetTechIdByKey(key)

            With row
                .AppendText = "0"
                Dim district As PlayerRecord
                district = [Shared].Events.FindItem(key)
                .AppendText = district.Label
                If IsTechResearched(techId) = True Then
                    .AppendText = "済み"
                ElseIf CanResearch(key) = True Then
                    .AppendText = "可能"
                Else
                    .AppendText = "不可"
                End If

                If IsTechResearched(techId) = True Then
                    Dim block As Integer
                    block = GetTechBlock(key)

                    Dim improvement As ProgressRecord
                    improvement = [Shared].Events.FindArmy(block)

                    .AppendText = improvement.Label

                Else
                    .AppendText = "未整備"
                End If

                Dim itemId As Integer = 0
                Dim itemCount As Integer = 0
                TryGetTechRequirement(key, itemId, itemCount)
                ' The requirement column is filled only while the district is unresearched. It
                ' shows the item name and count, and the row's AltText turns red when stock falls
                ' short. With no requirement it shows なし, and once researched it is empty.
                If itemId <> 0 AndAlso IsTechResearched(techId) = False Then

                    If [Shared].Stats.GetStock(itemId) < itemCount Then
                        .AltText = "ff0000"
                    End If

                    .AppendText = [Shared].Stats.GetItemName(itemId) & itemCount & "個"


                ElseIf IsTechResearched(techId) = False Then
                    .AppendText = "なし"
                Else
                    .AppendText = ""
                End If

                .AppendText = key
            End With
            list.Add(row)
        Next

        Return list
    End Function
    ''' <summary>
    ''' Finds the first GetClasses record whose ValueB is the key's tech id and copies its ValueC
    ''' and ValueD into itemId and itemCount. It returns True only when ValueC is above 0. The
    ''' search stops at the first matching record either way, so a later record for the same tech is
    ''' never seen. Both outputs are reset to 0 first, so when nothing matches they stay 0.
    ''' </summary>
    Public Function TryGetTechRequirement(ByVal key As Integer _
        , ByRef itemId As Integer, ByRef itemCount As Integer) As Boolean

        Dim result As Boolean = False
        itemId = 0
        itemCount = 0

        Dim techId As Integer = GetTechIdByKey(key)

        Dim requirements As Collection = [Shared].Events.GetClasses()

        Dim requirement As StatBlock2
        For Each requirement In requirements
            If requirement.ValueB = techId Then
                itemId = requirement.ValueC
                itemCount = requirement.ValueD
                If itemId > 0 Then
                    result = True
                    Exit For
                End If
                Exit For
            End If
            requirement = Nothing
        Next

        Return result
    End Function
    ''' <summary>
    ''' Label of the district record; any failure in the lookup gives an empty string.
    ''' </summary>
    Public Function GetDistrictName(ByVal key As Integer) As String
        Dim result As String = ""

        Try
            result = [Shared].Events.FindItem(key).Label
        Catch ex As Exception
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Counts researched techs, including the one LoadTechs marks researched from the start.
    ''' </summary>
    Public Function CountResearched() As Integer
        Dim count As Integer = 0
        Dim tech As ItemBlock
        For Each tech In techs
            If tech.Flag2 = True Then count += 1
        Next

        Return count
    End Function

    ''' <summary>
    ''' Returns an empty string when research may go ahead, and non-empty text otherwise, so callers
    ''' should test for emptiness rather than read the text. With mode 0 it also enforces the
    ''' district limit.
    ''' </summary>
    Public Function GetBlockedReasons(Optional ByVal mode As Integer = 0) As String
        Dim reasons As String = ""
        ' This build leaves these reasons' wording empty; a blank line in its place keeps the
        ' reason non-empty, so the refusal still holds (JoinWithNewLine drops an empty part).
        If HasUnfinishedBuildings() = True Then
            reasons = MiscTools.JoinWithNewLine(reasons, ControlChars.NewLine)
        End If

        If [Shared].Player.HasSpareOrders() = False Then
            reasons = MiscTools.JoinWithNewLine(reasons, ControlChars.NewLine)
        End If

        If mode = 0 Then
            ' The limit allows up to the player's DistrictExpansion value plus one researched
            ' districts. With a value of 2, three researched districts already block the next.
            If CountResearched() >= [Shared].Player(LabelTables.RewardKind.DistrictExpansion) + 1 Then
                reasons = MiscTools.JoinWithNewLine(reasons, ControlChars.NewLine)
            End If
        End If

        Return reasons
    End Function
    Private Enum Phase
        Start
        Middle
        [End]
    End Enum
    ''' <summary>
    ''' Order matters: RecalculateTownStats loops an integer from 0 to 3 and passes it in, which
    ''' maps to Up, Right, Left and Down in that order.
    ''' </summary>
    Public Enum Direction
        Up
        Right
        Left
        Down
    End Enum
    ''' <summary>
    ''' Treats slots 1 to 9 as a 3x3 grid numbered row by row (1 2 3 / 4 5 6 / 7 8 9) and returns
    ''' the neighbouring slot, or 0 past an edge. From slot 5, Up is 2; from 4, Left is 0; from 3,
    ''' Right is 0; from 8, Down is 0. Slots above 9 have no neighbours.
    ''' </summary>
    Public Function GetAdjacentSlot(ByVal slot As Integer, ByVal dir As Direction) As Integer
        Dim result As Integer = 0
        If slot <= 9 Then
            Select Case dir
                Case Is = Direction.Up
                    ' Exit Function returns the function's implicit return value, which is never
                    ' assigned here and so is 0, the same as the no-neighbour result.
                    If slot <= 3 Then Exit Function
                    result = slot - 3
                Case Is = Direction.Right
                    ' Slot Mod 3 = 0 marks the right column: 3, 6 and 9.
                    If slot Mod 3 <= 0 Then Exit Function
                    result = slot + 1
                Case Is = Direction.Left
                    If slot Mod 3 = 1 Then Exit Function
                    result = slot - 1
                Case Is = Direction.Down
                    ' Slots 7 to 9 are on the bottom row and keep 0.
                    If slot <= 6 Then result = slot + 3
            End Select
        End If
        Return result
    End Function
    '地区番号ごとの町マップ上のエリア番号(町画面のエリア中心座標と同じ並び)
    Private Shared ReadOnly districtUnits() As Integer = {0, 11, 16, 21, 15, 20, 25, 19, 24, 29, 10, 12, 28, 30}
    Public Function GetAreaIndex(ByVal key As Integer) As Integer
        ' Keys outside 0 to 13 throw IndexOutOfRangeException.
        Return districtUnits(key)
    End Function
    'エリア番号の地区番号、地区でなければ0
    Public Function GetAreaId(ByVal unit As Integer) As Integer
        ' Array.IndexOf returns -1 for a unit not in the table, which becomes 0. Unit 0 hits the
        ' placeholder at index 0 and also gives 0. Unit 16 gives key 2.
        Dim key As Integer = Array.IndexOf(districtUnits, unit)
        If key < 0 Then key = 0
        Return key
    End Function
    ''' <summary>
    ''' True only for units that map to a key from 1 to 13.
    ''' </summary>
    Public Function IsDistrictBlock(ByVal unit As Integer) As Boolean
        Return GetAreaId(unit) > 0
    End Function
    '地区以外のエリアはエリアごとの絵(mp0～mp39)
    Public Function GetMapTileId(ByVal unit As Integer) As Integer
        ' The tile number is the area number unchanged.
        Return unit
    End Function
    ''' <summary>
    ''' The level cap of a plot. It is 0 when key or slot is not positive, and 4 when the plot's
    ''' Luck is 0. Otherwise it is Luck plus the enhancements bought for that plot: Luck 2 with one
    ''' enhancement gives 3. The plot is found through the district's current layout block, so
    ''' UpgradeBlockBuildings can change the answer. Exceptions are logged, and 0 is returned.
    ''' </summary>
    Public Function GetPlotLevel(ByVal key As Integer, ByVal slot As Integer) As Integer
        Dim level As Integer = 0
        If key > 0 Then
            If slot > 0 Then

                Try
                    Dim block As Integer
                    block = GetTechBlock(key)

                    Dim plot As SaveStatus
                    plot = FindPlot(block, slot)
                    If plot.Luck = 0 Then
                        level = 4
                    Else
                        level = plot.Luck + GetEnhancementLevel(key, slot)
                    End If

                Catch ex As Exception
                    MiscTools.LogValues(key, slot, "", "", False, True)
                End Try

            End If
        End If

        Return level
    End Function
    ''' <summary>
    ''' One row per GetShops improvement, in table order. Columns are "0", the name, the cost, the
    ''' turns, the name of the block it follows (or なし) and the target block id. AltText turns red
    ''' when materials do not cover the cost.
    ''' </summary>
    Public Function BuildImprovementList() As ArrayList
        Dim list As New ArrayList

        Dim improvements As Collection = [Shared].Events.GetShops()

        Dim improvement As ProgressRecord
        For Each improvement In improvements
            Dim row As New FieldRow(10, False)
            With row
                .AppendText = "0"

                .AppendText = improvement.Label
                If [Shared].Player.Materials < improvement.SecondValue Then
                    .AltText = "ff0000"
                End If
                .AppendText = improvement.SecondValue
                .AppendText = improvement.ThirdValue
                If improvement.FourthValue > 0 Then
                    .AppendText = GetImprovementName(improvement.FourthValue)
                Else
                    .AppendText = "なし"
                End If
                .AppendText = improvement.FirstValue
            End With
            list.Add(row)
            improvement = Nothing
        Next

        Return list
    End Function
    ''' <summary>
    ''' Label of the improvement row for block; any lookup failure gives an empty string.
    ''' </summary>
    Public Function GetImprovementName(ByVal block As Integer) As String
        Dim result As String

        Try
            result = [Shared].Events.FindArmy(block).Label

        Catch ex As Exception
            result = ""
        End Try

        Return result
    End Function
    ''' <summary>
    ''' The layout block currently assigned to the district key, or 0 when no tech has that key. It
    ''' links a building's Slot1 to its plot rows.
    ''' </summary>
    Public Function GetTechBlock(ByVal key As Integer) As Integer
        Dim result As Integer = 0
        Dim tech As ItemBlock
        For Each tech In techs
            If tech.Slot1 = key Then
                result = tech.Slot4
                Exit For
            End If
            tech = Nothing
        Next

        Return result
    End Function
    ''' <summary>
    ''' Intellect of the plot at this district slot; 0 when the lookup throws.
    ''' </summary>
    Public Function GetPlotStock(ByVal key As Integer, ByVal slot As Integer) As Integer
        Dim result As Integer = 0
        Try
            result = FindPlot(GetTechBlock(key), slot).Intellect
        Catch ex As Exception
        End Try

        Return result
    End Function
    ''' <summary>
    ''' True when the player's materials cover the block's improvement cost (SecondValue): a cost of
    ''' 50 with 60 materials passes. A failed lookup gives False.
    ''' </summary>
    Public Function IsTechAvailable(ByVal block As Integer) As Boolean
        Dim result As Boolean = False

        Try
            If [Shared].Events.FindArmy(block).SecondValue <= [Shared].Player.Materials Then
                result = True
            End If
        Catch ex As Exception
        End Try

        Return result
    End Function
    ''' <summary>
    ''' True when some improvement row names this block as the one it follows (FourthValue).
    ''' UpgradeBlockBuildings proceeds only then.
    ''' </summary>
    Public Function HasImprovement(ByVal block As Integer) As Boolean
        Dim result As Boolean = False

        Try
            Dim improvements As Collection = [Shared].Events.GetShops()

            Dim improvement As ProgressRecord
            For Each improvement In improvements
                If improvement.FourthValue = block Then
                    result = True
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Cost and turns of moving from block to the improvement that follows it, as differences
    ''' between the two rows. A current row of 100 and 3 turns and a next row of 250 and 5 turns
    ''' give 150 and 2. When no row follows block, the ByRef values are left as passed.
    ''' </summary>
    Public Sub GetImprovementDelta(ByVal block As Integer, ByRef cost As Integer, ByRef turns As Integer)
        Dim current As ProgressRecord
        current = [Shared].Events.FindArmy(block)
        Dim improvements As Collection = [Shared].Events.GetShops()
        Dim improvement As ProgressRecord
        For Each improvement In improvements
            If improvement.FourthValue = block Then
                cost = improvement.SecondValue - current.SecondValue
                turns = improvement.ThirdValue - current.ThirdValue
                Exit For
            End If
            improvement = Nothing
        Next

    End Sub
    ''' <summary>
    ''' Block id (FirstValue) of the first improvement that follows block, or 0 when there is none.
    ''' </summary>
    Public Function GetImprovementBlock(ByVal block As Integer) As Integer
        Dim result As Integer = 0
        Dim improvements As Collection = [Shared].Events.GetShops()
        Dim improvement As ProgressRecord
        For Each improvement In improvements
            If improvement.FourthValue = block Then
                result = improvement.FirstValue
                Exit For
            End If
            improvement = Nothing
        Next
        Return result
    End Function
    ''' <summary>
    ''' Fixed help text per zone; any other zone gives an empty string.
    ''' </summary>
    Public Function GetPolicyDescription(ByVal zone As LabelTables.DistrictZone) As String
        Dim result As String = ""

        Select Case zone
            Case LabelTables.DistrictZone.General
                result = "全ての建物に経験値+1"
            Case LabelTables.DistrictZone.NobleZone
                result = "貴族系建物を建設すると、貴族支持アップ"
            Case LabelTables.DistrictZone.CommercialZone
                result = "商業系建物を建設すると、商業系建物経験値+3"
            Case LabelTables.DistrictZone.IndustrialZone
                result = "工業系建物を建設すると、工業系建物経験値+3"
            Case LabelTables.DistrictZone.TourismZone
                result = "観光系建物を建設すると、観光系建物経験値+2"
        End Select

        Return result
    End Function
    ''' <summary>
    ''' Counts researched techs with a positive key and block whose zone in Slot5 equals zone.
    ''' BuildPolicyList shows this count beside each zone.
    ''' </summary>
    Public Function CountPolicy(ByVal zone As LabelTables.DistrictZone) As Integer
        Dim count As Integer = 0
        Dim tech As ItemBlock
        For Each tech In techs
            If tech.Slot1 > 0 Then
                If tech.Slot4 > 0 Then
                    If tech.Flag2 = True Then
                        Dim techZone As LabelTables.DistrictZone = tech.Slot5
                        If zone = techZone Then
                            count += 1
                        End If
                    End If
                End If
            End If
            tech = Nothing
        Next


        Return count
    End Function
    ''' <summary>
    ''' Lists zones from GetSetting53 to GetSetting54 inclusive, hiding some behind achievements.
    ''' Tourism needs its own achievement, industrial any one of four, and commercial any one of
    ''' three. Columns are 0, the zone label, its description, the number of researched districts in
    ''' that zone, and the zone value.
    ''' </summary>
    Public Function BuildPolicyList() As ArrayList
        Dim list As New ArrayList

        Dim first As Integer = [Shared].Catalog.GetSetting53()
        Dim zone As Integer

        For zone = first To [Shared].Catalog.GetSetting54()
            Dim visible As Boolean = True
            Select Case zone
                Case Is = LabelTables.DistrictZone.NobleZone
                    If [Shared].Player.IsAchievementUnlocked("貴族施設制限") = False Then
                        visible = False
                    End If
                    visible = False
                Case Is = LabelTables.DistrictZone.TourismZone
                    If [Shared].Player.IsAchievementUnlocked("観光施設制限") = False Then
                        visible = False
                    End If
                Case Is = LabelTables.DistrictZone.IndustrialZone
                    If [Shared].Player.IsAchievementUnlocked("工房制限") = False AndAlso [Shared].Player.IsAchievementUnlocked("食品加工場制限") = False AndAlso [Shared].Player.IsAchievementUnlocked("錬金釜制限") = False AndAlso [Shared].Player.IsAchievementUnlocked("プラント制限") = False Then
                        visible = False
                    End If
                Case Is = LabelTables.DistrictZone.CommercialZone
                    If [Shared].Player.IsAchievementUnlocked("商店制限") = False AndAlso [Shared].Player.IsAchievementUnlocked("食堂制限") = False AndAlso [Shared].Player.IsAchievementUnlocked("酒場制限") = False Then
                        visible = False
                    End If
            End Select
            If visible = True Then
                Dim row As New FieldRow(10, False)
                row.AppendText = 0
                row.AppendText = [Shared].Catalog.GetDistrictZoneLabel(zone)
                row.AppendText = GetPolicyDescription(zone)
                row.AppendText = CountPolicy(zone)
                row.AppendText = zone
                list.Add(row)
            End If
        Next
        Return list
    End Function
    ''' <summary>
    ''' Zone held in Slot5 of the tech for key; an unknown key gives General.
    ''' </summary>
    Public Function GetPolicyOf(ByVal key As Integer) As LabelTables.DistrictZone
        Dim result As LabelTables.DistrictZone = LabelTables.DistrictZone.General
        Dim tech As ItemBlock
        For Each tech In techs
            If tech.Slot1 = key Then
                result = tech.Slot5
                Exit For
            End If
            tech = Nothing
        Next

        Return result
    End Function

    ''' <summary>
    ''' Number of plot rows whose Mp equals block. This sets how many buildings ResearchTech and
    ''' UpgradeBlockBuildings create for that block. Each call scans the whole plot table.
    ''' </summary>
    Public Function CountBlockSlots(ByVal block As Integer) As Integer
        Dim count As Integer = 0
        Dim plots As Collection = [Shared].Events.GetCharacters()

        Dim plot As SaveStatus
        For Each plot In plots
            If plot.Mp = block Then count += 1
        Next

        Return count
    End Function
    ''' <summary>
    ''' Smallest positive id not used by any building: 3 when 1, 2 and 4 exist. The search stops at
    ''' 10000 and returns 0 if all of those are taken. The nested scan costs up to candidates times
    ''' buildings.
    ''' </summary>
    Private Function NextBuildingId() As Integer
        Dim result As Integer = 0

        Dim candidate As Integer
        For candidate = 1 To 10000
            Dim used As Boolean = False

            Dim building As SkillBlock
            For Each building In buildings
                If building.Slot0 = candidate Then
                    used = True
                    Exit For
                End If
            Next

            If used = False Then
                result = candidate
                Exit For
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Adds a building for the district key and slot with no spec set. It stores the plot's Gold as
    ''' the plot id in Slot6 and the development countdown in Slot10. The id from NextBuildingId is
    ''' also its collection key.
    ''' </summary>
    Public Sub AddBuilding(ByVal key As Integer, ByVal block As Integer, ByVal slot As Integer _
        , ByVal turns As Integer)

        Dim building As New SkillBlock("体験版　僕は王国行政官プラス")
        Dim plot As SaveStatus = FindPlot(block, slot)
        With building
            .Slot1 = key
            .Slot2 = slot
            .Slot6 = plot.Gold
            .Slot10 = turns
            .Slot0 = NextBuildingId()
        End With

        buildings.Add(building, "ID" & building.Slot0, , )
    End Sub
    ''' <summary>
    ''' Returns the stored building at the district key and slot, or a new unstored SkillBlock when
    ''' none exists. Callers that change the result, such as PlaceBuilding, UpgradeBuilding and
    ''' InitializeNewGame, therefore change nothing when the slot has no building.
    ''' </summary>
    Public Function FindBuildingAt(ByVal key As Integer, ByVal slot As Integer) As SkillBlock
        Dim result As New SkillBlock("体験版　僕は王国行政官プラス")


        Dim building As SkillBlock
        For Each building In buildings
            With building
                If .Slot1 = key Then
                    If .Slot2 = slot Then
                        result = building
                        Exit For
                    End If
                End If
            End With
        Next

        Return result
    End Function
    ''' <summary>
    ''' Same fallback as FindBuildingAt: an unknown id gives a fresh, unstored object.
    ''' </summary>
    Public Function FindBuildingById(ByVal buildingId As Integer) As SkillBlock
        Dim result As New SkillBlock("体験版　僕は王国行政官プラス")

        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot0 = buildingId Then
                result = building
                Exit For
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Matches the plot id in Slot6 rather than the slot number, so it follows the plot ids that
    ''' UpgradeBlockBuildings reassigns.
    ''' </summary>
    Public Function FindBuildingBySlot(ByVal key As Integer, ByVal plotId As Integer) As SkillBlock
        Dim result As New SkillBlock("体験版　僕は王国行政官プラス")


        Dim building As SkillBlock
        For Each building In buildings
            With building
                If .Slot1 = key Then
                    If .Slot6 = plotId Then
                        result = building
                        Exit For
                    End If
                End If
            End With
        Next

        Return result
    End Function
    ''' <summary>
    ''' First plot row whose Mp is block and whose Attack is slot, or a new SaveStatus when none
    ''' matches. Unlike FindPlotLogged, it logs nothing.
    ''' </summary>
    Public Function FindPlot(ByVal block As Integer _
        , ByVal slot As Integer) As SaveStatus

        Dim result As SaveStatus
        result = New SaveStatus


        Dim plots As Collection = [Shared].Events.GetCharacters()

        Dim plot As SaveStatus
        For Each plot In plots
            With plot
                If .Mp = block Then
                    If .Attack = slot Then
                        result = plot
                        Exit For
                    End If
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' The first field is the list's count before the add, so actions are numbered 0, 1, 2 in the
    ''' order they are added.
    ''' </summary>
    Private Sub AddAction(ByRef list As Collection, ByVal action As LabelTables.BuildAction)
        Dim row As New FieldRow(1, False)
        With row
            .SetText(0, list.Count)
            .SetText(1, action)
        End With

        list.Add(row)
    End Sub
    ''' <summary>
    ''' Actions offered for a plot, in this order. Construct goes on an empty plot, Dismantle on a
    ''' finished building. Modify is offered for an active building whose type allows it. Renovate
    ''' needs Slot7 at 0 or less and CanUpgrade to agree. Repair needs the 宝珠 achievement, a plot
    ''' cap below 4 and a layout that can be raised. Nothing is offered while the plot is still
    ''' being developed.
    ''' </summary>
    Public Function GetBuildingOptions(ByVal key As Integer _
        , ByVal slot As Integer) As Collection
        Dim options As New Collection

        Dim building As SkillBlock
        building = FindBuildingAt(key, slot)

        With building
            If .Slot10 = 0 Then

                If .Slot3 = 0 Then
                    AddAction(options, LabelTables.BuildAction.Construct)
                ' A building still under construction or upgrade gets neither Construct nor
                ' Dismantle.
                ElseIf .Slot9 = 0 Then
                    AddAction(options, LabelTables.BuildAction.Dismantle)
                End If
                If .Slot3 > 0 Then
                    If .Slot5 > 1 OrElse .Slot9 = 0 Then
                        If IsCategoryUnlocked(.Slot3) = True Then
                            AddAction(options, LabelTables.BuildAction.Modify)
                        End If
                    End If
                End If


                If .Slot7 <= 0 Then
                    If CanUpgrade(building) = True Then
                        AddAction(options, LabelTables.BuildAction.Renovate)
                    End If
                End If

                If [Shared].Player.IsAchievementUnlocked("宝珠") = True Then
                    If GetPlotLevel(.Slot1, .Slot2) < 4 Then
                        If CanBlockUpgrade(.Slot1) = True Then
                            AddAction(options, LabelTables.BuildAction.Repair)
                        End If

                    End If
                End If


            End If
        End With

        Return options
    End Function

    ''' <summary>
    ''' For a block that follows another (FourthValue above 0), the answer is True unless the block
    ''' id is 12. For any other block, only ids 16, 17 and 18 give True.
    ''' </summary>
    Private Function CanBlockUpgrade(ByVal key As Integer) As Boolean
        Dim result As Boolean = False
        Dim improvement As ProgressRecord
        improvement = [Shared].Events.FindArmy(GetTechBlock(key))
        If improvement.FourthValue > 0 Then
            result = True
            If improvement.FirstValue = 12 Then
                result = False
            End If
        Else
            Select Case improvement.FirstValue
                Case 16, 17, 18
                    result = True

            End Select
        End If
        Return result
    End Function
    ''' <summary>
    ''' Returns why action cannot be done at this plot, or an empty string when it can; every action
    ''' first needs a spare order. Modify is never refused. Construct, and a renovation the player
    ''' can pay for, are refused while goods exceed storage capacity. Dismantle refuses the
    ''' government office and the last finished general residence. Renovate lists every requirement
    ''' of the next level. Repair compares renown and funds with GetEnhancementCost.
    ''' </summary>
    Public Function GetActionBlockReason(ByVal action As LabelTables.BuildAction _
        , ByVal key As Integer, ByVal slot As Integer) As String

        Dim reason As String = ""

        If [Shared].Player.HasSpareOrders() = True Then
            Dim building As SkillBlock
            building = FindBuildingAt(key, slot)

            Select Case action
                Case LabelTables.BuildAction.Modify

                Case LabelTables.BuildAction.Construct
                    If [Shared].Stats.GetStorageCapacity() >= [Shared].Stats.GetTotalQuantity() Then

                    Else
                        reason = "商品が道路をふさいでいるため、建設できません"
                    End If

                Case LabelTables.BuildAction.Dismantle
                    Dim typeValue As LabelTables.BuildingType
                    typeValue = [Shared].Events.FindResearch(building.Slot3).Gold
                    If typeValue = LabelTables.BuildingType.GovernmentOffice Then
                        reason = "行政府は解体できません"
                    ElseIf typeValue = LabelTables.BuildingType.GeneralResidence Then
                        ' With includeNew False, first builds still under construction are left
                        ' out, so a residence that is only being built does not allow the last
                        ' finished one to be removed.
                        If CountBuildingsOfType(LabelTables.BuildingType.GeneralResidence, False) = 1 Then
                            reason = "一般住宅地は最低一つ必要です"
                        End If
                    Else

                    End If

                Case LabelTables.BuildAction.Renovate
                    Dim spec As SaveData
                    spec = [Shared].Events.FindResearch(building.Slot3)

                    Dim nextSpec As SaveData
                    ' Requirements come from the row for the same type at Slot5 + 1.
                    nextSpec = FindBuildingSpec(spec.Gold, building.Slot5 + 1)
                    Dim enough As Boolean
                    enough = True

                    Dim itemIds(2) As Integer
                    Dim itemCounts(2) As Integer
                    Dim hasItem(2) As Boolean
                    Dim i As Integer
                    For i = 0 To 2
                        ' GetCostForSlot takes indexes from 1, hence i + 1. The three arrays keep
                        ' each item's id, count and presence for the message built below.
                        hasItem(i) = GetCostForSlot(nextSpec.Id, i + 1, itemIds(i), itemCounts(i))
                        If hasItem(i) = True Then
                            If [Shared].Stats.GetStock(itemIds(i)) < itemCounts(i) Then
                                enough = False
                            End If
                        End If
                    Next

                    If nextSpec.Level > [Shared].Player.Materials Then enough = False

                    ' Once anything is short, the reason lists the materials line and every item
                    ' line, not only the short ones. Short amounts are wrapped in red color tags
                    ' and each item shows the count held. For example, needing 300 materials with
                    ' 200 held puts 300 in red.
                    If enough = False Then
                        reason = "改修に必要なものが足りません"
                        If nextSpec.Level > [Shared].Player.Materials Then
                            reason = MiscTools.JoinWithNewLine(reason, "資源 <color ff0000>" & nextSpec.Level & "</color>")
                        Else
                            reason = MiscTools.JoinWithNewLine(reason, "資源 " & nextSpec.Level)
                        End If
                        Dim j As Integer
                        For j = 0 To 2
                            If hasItem(j) = True Then
                                If [Shared].Stats.GetStock(itemIds(j)) < itemCounts(j) Then
                                    reason = MiscTools.JoinWithNewLine(reason, [Shared].Stats.GetItemName(itemIds(j)) & " <color ff0000>" & itemCounts(j) & "個</color> 所持" & [Shared].Stats.GetStock(itemIds(j)) & "個")
                                Else
                                    reason = MiscTools.JoinWithNewLine(reason, [Shared].Stats.GetItemName(itemIds(j)) & " " & itemCounts(j) & "個 所持" & [Shared].Stats.GetStock(itemIds(j)) & "個")
                                End If
                            End If
                        Next
                    Else
                        ' Storage is checked only when the costs are covered, so a cost shortfall
                        ' is reported in place of the storage message.
                        If [Shared].Stats.GetStorageCapacity() >= [Shared].Stats.GetTotalQuantity() Then

                        Else
                            reason = "商品が道路をふさいでいるため、改修できません"
                        End If
                    End If

                Case LabelTables.BuildAction.Repair
                    Dim funds As Integer = 0
                    Dim orbs As Integer = 0
                    ' Argument order is key, slot, orbs, funds, matching the ByRef parameters of
                    ' GetEnhancementCost. Orbs are then compared with Renown.
                    GetEnhancementCost(building.Slot1, building.Slot2, orbs, funds)
                    Dim affordable As Boolean = False
                    If [Shared].Player.Renown >= orbs Then
                        If [Shared].Player.Funds >= funds Then
                            affordable = True
                        End If
                    End If

                    If affordable = False Then
                        'ブロックの最大Lvを上げるには
                        reason = MiscTools.JoinWithNewLine(reason, "ブロックの最大Lvを上げるには資金" & funds & _
                            "と宝珠" & orbs & _
                            "個が必要です" & vbCrLf & "(建物のレベルは上がりません)")
                    End If

            End Select
        Else
            reason = "命令書がありません"

        End If

        Return reason
    End Function
    ''' <summary>
    ''' Adds one to the plot's enhancement count, creating the record with a count of 1 when there
    ''' is none. A new record takes the smallest unused id up to 10000, which is also its collection
    ''' key. Each call raises GetPlotLevel for that plot by one unless the plot's Luck is 0.
    ''' </summary>
    Public Sub AddEnhancement(ByVal key As Integer, ByVal slot As Integer)

        Dim found As Boolean = False
        Dim enhancement As EquipBlock
        For Each enhancement In enhancements
            If enhancement.Slot1 = key Then
                If enhancement.Slot2 = slot Then
                    found = True
                    enhancement.Slot3 += 1
                    Exit For
                End If
            End If
            enhancement = Nothing
        Next
        If found = False Then
            Dim newEnhancement As New EquipBlock("体験版　僕は王国行政官プラス")
            Dim newId As Integer = 0
            Dim candidate As Integer
            For candidate = 1 To 10000
                Dim used As Boolean = False

                Dim existing As EquipBlock
                For Each existing In enhancements
                    If existing.Slot0 = candidate Then
                        used = True
                        Exit For
                    End If
                Next

                If used = False Then
                    newId = candidate
                    Exit For
                End If
            Next
            newEnhancement.Slot0 = newId
            newEnhancement.Slot1 = key
            newEnhancement.Slot2 = slot
            newEnhancement.Slot3 = 1

            enhancements.Add(newEnhancement, "ID" & newId, , )
        End If
    End Sub
    ''' <summary>
    ''' Enhancement count for the plot; 0 when none is recorded.
    ''' </summary>
    Public Function GetEnhancementLevel(ByVal key As Integer, ByVal slot As Integer) As Integer
        Dim level As Integer = 0
        Dim enhancement As EquipBlock
        For Each enhancement In enhancements
            If enhancement.Slot1 = key Then
                If enhancement.Slot2 = slot Then
                    level = enhancement.Slot3
                    Exit For
                End If
            End If
            enhancement = Nothing
        Next

        Return level
    End Function
    ''' <summary>
    ''' Price of the next enhancement from the current plot level L: L + 1 orbs and 10000 * L^2
    ''' funds, so L = 2 costs 3 orbs and 40000. Levels outside 1 to 3, including the uncapped 4,
    ''' leave both at 0, which passes GetActionBlockReason's affordability test whenever renown and
    ''' funds are not negative.
    ''' </summary>
    Public Sub GetEnhancementCost(ByVal key As Integer, ByVal slot As Integer _
        , ByRef orbs As Integer, ByRef funds As Integer)

        orbs = 0
        funds = 0


        Select Case GetPlotLevel(key, slot)
            Case Is = 1
                orbs = 2
                funds = 10000
            Case Is = 2
                orbs = 3
                funds = 40000
            Case Is = 3
                orbs = 4
                funds = 90000
        End Select


    End Sub

    ''' <summary>
    ''' Catalogue of spec rows grouped by category, from 1 to GetSetting24. It lists only rows whose
    ''' first item cost is set (Hp above 0) and whose type the achievements allow. Columns are "0",
    ''' type label, level, category label, upkeep, materials, turns, three item texts, Extra, Rank,
    ''' the unique marker and the spec id. The row's single AltText turns red if materials or any
    ''' item falls short, without saying which.
    ''' </summary>
    Public Function BuildShopList() As ArrayList
        Dim list As New ArrayList
        Dim specs As Collection = [Shared].Events.GetDialogs()

        Dim category As Integer
        Dim categoryCount As Integer = [Shared].Catalog.GetSetting24()
        For category = 1 To categoryCount

            Dim spec As SaveData
            For Each spec In specs
                Dim kind As UnitRecord = [Shared].Events.FindDialog(spec.Gold)
                Dim kindCategory As LabelTables.BuildingCategory = kind.SecondValue
                If kind.SecondValue = category Then
                    If spec.Hp > 0 Then
                        Dim visible As Boolean = True
                        ' Category gates run first and type gates second; either can hide the row.
                        ' The type gates match on kind.Label text, so a row whose label differs
                        ' from these strings is never gated by them.
                        If kindCategory = LabelTables.BuildingCategory.Tourism OrElse kindCategory = LabelTables.BuildingCategory.Lodging Then
                            If [Shared].Player.IsAchievementUnlocked("観光施設制限") = False Then
                                visible = False
                            End If
                        ElseIf kindCategory = LabelTables.BuildingCategory.Noble Then
                            If [Shared].Player.IsAchievementUnlocked("貴族施設制限") = False Then
                                visible = False
                            End If
                        End If

                        Select Case kind.Label
                            Case Is = "商店"
                                If [Shared].Player.IsAchievementUnlocked("商店制限") = False Then
                                    visible = False
                                End If
                            Case Is = "食堂"
                                If [Shared].Player.IsAchievementUnlocked("食堂制限") = False Then
                                    visible = False
                                End If
                            Case Is = "酒場"
                                If [Shared].Player.IsAchievementUnlocked("酒場制限") = False Then
                                    visible = False
                                End If
                            Case Is = "工房"
                                If [Shared].Player.IsAchievementUnlocked("工房制限") = False Then
                                    visible = False
                                End If
                            Case Is = "食品加工場"
                                If [Shared].Player.IsAchievementUnlocked("食品加工場制限") = False Then
                                    visible = False
                                End If
                            Case Is = "錬金釜"
                                If [Shared].Player.IsAchievementUnlocked("錬金釜制限") = False Then
                                    visible = False
                                End If
                            Case Is = "プラント"
                                If [Shared].Player.IsAchievementUnlocked("プラント制限") = False Then
                                    visible = False
                                End If
                        End Select

                        If visible = True Then
                            Dim row As New FieldRow(15, False)
                            row.AppendText = "0"
                            row.AppendText = [Shared].Catalog.GetBuildingTypeLabel(spec.Gold)
                            row.AppendText = spec.Flags
                            row.AppendText = [Shared].Catalog.GetBuildingCategoryLabel(kind.SecondValue)

                            row.AppendText = spec.Intellect

                            If [Shared].Player.Materials < spec.Level Then
                                row.AltText = "ff0000"
                            End If
                            row.AppendText = spec.Level
                            row.AppendText = spec.Charm

                            If spec.Hp > 0 Then
                                If [Shared].Stats.GetStock(spec.Hp) < spec.Mp Then
                                    row.AltText = "ff0000"
                                End If
                                row.AppendText = [Shared].Stats.GetItemName(spec.Hp) & spec.Mp & "個"
                            Else
                                row.AppendText = "なし"
                            End If

                            If spec.Attack > 0 Then
                                If [Shared].Stats.GetStock(spec.Attack) < spec.Defense Then
                                    row.AltText = "ff0000"
                                End If
                                row.AppendText = [Shared].Stats.GetItemName(spec.Attack) & spec.Defense & "個"
                            Else
                                row.AppendText = "なし"
                            End If

                            If spec.Speed > 0 Then
                                If [Shared].Stats.GetStock(spec.Speed) < spec.Luck Then
                                    row.AltText = "ff0000"
                                End If
                                row.AppendText = [Shared].Stats.GetItemName(spec.Speed) & spec.Luck & "個"
                            Else
                                row.AppendText = "なし"
                            End If

                            row.AppendText = spec.Extra

                            row.AppendText = spec.Rank
                            If kind.FlagA = True Then
                                row.AppendText = "一つのみ"
                            Else
                                row.AppendText = "なし"
                            End If

                            row.AppendText = spec.Id

                            list.Add(row)

                        End If

                    End If
                End If
                spec = Nothing
            Next
        Next
        Return list

    End Function
    ''' <summary>
    ''' True when some active building of type Shop through Tavern, a range that depends on enum
    ''' order, has at least one product slot whose Stat2 is 0. Buildings with no product slots never
    ''' count. The search stops at the first such building.
    ''' </summary>
    Public Function HasIdleBuilding() As Boolean
        Dim result As Boolean = False
        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                If building.Slot5 > 1 OrElse building.Slot9 = 0 Then
                    Dim typeValue As LabelTables.BuildingType = [Shared].Events.FindResearch(building.Slot3).Gold
                    If typeValue >= LabelTables.BuildingType.Shop AndAlso typeValue <= LabelTables.BuildingType.Tavern Then
                        Dim goodsSlots As Integer
                        goodsSlots = [Shared].Stats.CountProducts(building.Slot1, building.Slot2)
                        If goodsSlots > 0 Then
                            Dim allFilled As Boolean = True
                            Dim i As Integer
                            For i = 1 To goodsSlots
                                If [Shared].Stats.FindProduct(building.Slot1, building.Slot2, i).Stat2 = 0 Then
                                    allFilled = False
                                    Exit For
                                End If
                            Next
                            If allFilled = False Then
                                result = True
                                Exit For
                            End If
                        End If
                    End If
                End If
            End If
            building = Nothing
        Next
        Return result
    End Function
    ''' <summary>
    ''' One row per active casino, and per active building of type Shop through Tower or Inn through
    ''' Hotel, ranges that depend on enum order. Columns are type label, effective level, address,
    ''' Slot13 and the building id.
    ''' </summary>
    Public Function BuildIdleList() As ArrayList
        Dim list As New ArrayList

        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                If building.Slot5 > 1 OrElse building.Slot9 = 0 Then
                    Dim typeValue As LabelTables.BuildingType = [Shared].Events.FindResearch(building.Slot3).Gold
                    If typeValue = LabelTables.BuildingType.Casino OrElse (typeValue >= LabelTables.BuildingType.Shop AndAlso typeValue <= LabelTables.BuildingType.Tower) _
                        OrElse (typeValue >= LabelTables.BuildingType.Inn AndAlso typeValue <= LabelTables.BuildingType.Hotel) Then

                        Dim district As PlayerRecord
                        district = [Shared].Events.FindItem(building.Slot1)
                        Dim level As Integer = building.Slot5
                        If building.Slot9 > 0 Then level -= 1
                        Dim row As New FieldRow(20, False)
                        row.AppendText = [Shared].Catalog.GetBuildingTypeLabel(typeValue)
                        row.AppendText = level
                        row.AppendText = district.Label & "地区" & building.Slot2 & "番地"
                        row.AppendText = building.Slot13
                        row.AppendText = building.Slot0
                        list.Add(row)
                    End If
                End If
            End If
            building = Nothing
        Next
        Return list
    End Function

    ''' <summary>
    ''' Marks every spec row of category at exactly level as unlocked, adding entries only for rows
    ''' that IsUnlocked does not already report as unlocked. Keys are "ID" &amp; spec id.
    ''' </summary>
    Public Sub UnlockFacilities(ByVal category As LabelTables.BuildingCategory, ByVal level As Integer)


        Dim specs As Collection = [Shared].Events.GetDialogs()

        Dim spec As SaveData
        For Each spec In specs
            If [Shared].Events.FindDialog(spec.Gold).SecondValue = category Then
                If spec.Flags = level Then
                    If IsUnlocked(spec.Id) = False Then
                        Dim unlock As New PairStatus("体験版　僕は王国行政官プラス")
                        unlock.Value1 = spec.Id
                        unlock.Flag2 = True
                        unlocks.Add(unlock, "ID" & _
                            spec.Id, , )
                    End If
                End If
            End If
            spec = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Flag2 of the first entry for specId; False when there is none.
    ''' </summary>
    Public Function IsUnlocked(ByVal specId As Integer) As Boolean
        Dim result As Boolean = False
        Dim unlock As PairStatus
        For Each unlock In unlocks
            If unlock.Value1 = specId Then
                result = unlock.Flag2
                Exit For
            End If
            unlock = Nothing
        Next
        Return result
    End Function
    ''' <summary>
    ''' Threshold table by category and level. Commercial and industrial are 100, 400 and 2000;
    ''' public and lodging 50, 200 and 500; tourism 75, 300 and 1000. Other categories, and levels
    ''' outside 1 to 3, give 0. CanUpgrade compares the result with Slot4 at the current level.
    ''' </summary>
    Public Function GetFacilityCost(ByVal category As LabelTables.BuildingCategory, ByVal level As Integer) As Integer
        Dim cost As Integer = 0
        Select Case category
            Case LabelTables.BuildingCategory.Commercial, LabelTables.BuildingCategory.Industrial
                If level = 1 Then
                    cost = 100
                ElseIf level = 2 Then
                    cost = 400
                ElseIf level = 3 Then
                    cost = 2000
                End If
            Case LabelTables.BuildingCategory.Public, LabelTables.BuildingCategory.Lodging
                If level = 1 Then
                    cost = 50
                ElseIf level = 2 Then
                    cost = 200
                ElseIf level = 3 Then
                    cost = 500
                End If
            Case LabelTables.BuildingCategory.Tourism
                If level = 1 Then
                    cost = 75
                ElseIf level = 2 Then
                    cost = 300
                ElseIf level = 3 Then
                    cost = 1000
                End If
        End Select
        Return cost
    End Function
    ''' <summary>
    ''' Highest effective level among built plots of typeValue, or 0 when there are none. A first
    ''' build in progress counts as 0, and an upgrade in progress counts at its old level. Several
    ''' costs and multipliers are keyed off this value.
    ''' </summary>
    Public Function GetMaxLevel(ByVal typeValue As LabelTables.BuildingType) As Integer
        Dim maxLevel As Integer = 0

        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                If [Shared].Events.FindResearch(building.Slot3).Gold = typeValue Then
                    Dim level As Integer = building.Slot5
                    If building.Slot9 > 0 Then level -= 1
                    If maxLevel < level Then
                        maxLevel = level
                    End If
                End If
            End If
            building = Nothing
        Next

        Return maxLevel
    End Function
    ''' <summary>
    ''' Doubles with the government office level: 100, 200, 400 and 800 for levels 1 to 4, and 0
    ''' without a finished office.
    ''' </summary>
    Public Function GetTier1Cost() As Integer
        Dim cost As Integer
        Dim level As Integer = GetMaxLevel(LabelTables.BuildingType.GovernmentOffice)

        cost = 0
        Select Case level
            Case Is = 1
                cost = 100
            Case Is = 2
                cost = 200
            Case Is = 3
                cost = 400
            Case Is = 4
                cost = 800
        End Select

        Return cost
    End Function
    ''' <summary>
    ''' 200, 600, 1400 and 3000 for government office levels 1 to 4; 0 otherwise.
    ''' </summary>
    Public Function GetTier2Cost() As Integer
        Dim cost As Integer
        Dim level As Integer = GetMaxLevel(LabelTables.BuildingType.GovernmentOffice)

        cost = 0
        Select Case level
            Case Is = 1
                cost = 200
            Case Is = 2
                cost = 600
            Case Is = 3
                cost = 1400
            Case Is = 4
                cost = 3000
        End Select

        Return cost
    End Function
    ''' <summary>
    ''' Sum of effective levels over built plots. Buildings at levels 2 and 3 plus a first build in
    ''' progress give 5.
    ''' </summary>
    Public Function SumBuildingLevels() As Integer
        Dim total As Integer = 0
        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                Dim level As Integer = building.Slot5
                If building.Slot9 > 0 Then level -= 1

                total += level
            End If
            building = Nothing
        Next
        Return total
    End Function

    ''' <summary>
    ''' Takes a spec id, resolves its type and returns FlagC of that type's record.
    ''' GetBuildingOptions uses it to decide whether to offer Modify.
    ''' </summary>
    Public Function IsCategoryUnlocked(ByVal specId As Integer) As Boolean
        Dim result As Boolean = False

        Dim spec As SaveData
        spec = [Shared].Events.FindResearch(specId)


        result = [Shared].Events.FindDialog(spec.Gold).FlagC
        Return result
    End Function
    ''' <summary>
    ''' All of these must hold: built, no build or upgrade in progress, Slot7 exactly 0, level below
    ''' 4, and level below the plot cap (Luck plus enhancements) unless Luck is 0. Types with FlagB
    ''' also need Slot4 to reach GetFacilityCost for their category at the current level, so a
    ''' level-2 commercial building needs 400. With Luck 2 and one enhancement, level 2 passes the
    ''' cap test since 2 &lt; 3, and level 3 fails it.
    ''' </summary>
    Public Function CanUpgrade(ByVal target As SkillBlock) As Boolean
        Dim result As Boolean = False
        Dim building As SkillBlock
        building = target

        Dim block As Integer
        block = GetTechBlock(building.Slot1)
        Dim plot As SaveStatus
        plot = FindPlot(block, building.Slot2)


        If building.Slot3 > 0 Then
            If building.Slot9 = 0 Then

                If building.Slot7 = 0 Then
                    If building.Slot5 < 4 Then
                        If building.Slot5 < plot.Luck + GetEnhancementLevel(building.Slot1, building.Slot2) OrElse plot.Luck = 0 Then

                            Dim spec As SaveData
                            spec = [Shared].Events.FindResearch(building.Slot3)
                            Dim kind As UnitRecord
                            kind = [Shared].Events.FindDialog(spec.Gold)
                            If kind.FlagB = True Then

                                Dim category As LabelTables.BuildingCategory = kind.SecondValue
                                If building.Slot4 >= GetFacilityCost(category, building.Slot5) Then
                                    result = True
                                End If

                            Else
                                result = True

                            End If

                        End If
                    End If
                End If

            End If

        End If
        building = Nothing
        Return result
    End Function
    ''' <summary>
    ''' Confirmation text for renovating the plot. It asks about using one order and the costs, then
    ''' lists the next level's turns (Charm), the old and new upkeep, the materials, and each item
    ''' with the amount held. It only shows the costs; UpgradeBuilding does the checks.
    ''' </summary>
    Public Function GetUpgradeConfirm(ByVal key As Integer, ByVal slot As Integer) As String
        Dim message As String = "命令書一枚と以下のものを消費して改修しますか?"

        Dim building As SkillBlock
        building = FindBuildingAt(key, slot)

        Dim spec As SaveData
        spec = [Shared].Events.FindResearch(building.Slot3)
        Dim nextSpec As SaveData
        nextSpec = FindBuildingSpec(spec.Gold, building.Slot5 + 1)


        message = MiscTools.JoinWithNewLine(message, "改修には" & nextSpec.Charm & "ターンかかります")
        message = MiscTools.JoinWithNewLine(message, "維持費 " & spec.Intellect & " ⇒ " & nextSpec.Intellect)
        message = MiscTools.JoinWithNewLine(message, "資源" & nextSpec.Level)
        Dim itemId As Integer = 0
        Dim itemCount As Integer = 0
        Dim i As Integer
        For i = 0 To 2
            If GetCostForSlot(nextSpec.Id, i + 1, itemId, itemCount) = True Then
                message = MiscTools.JoinWithNewLine(message, [Shared].Stats.GetItemName(itemId) & "を" & itemCount & "個 所持" & [Shared].Stats.GetStock(itemId) & "個")
            End If
        Next
        Return message
    End Function
    ''' <summary>
    ''' Re-checks materials and all three items for the next level. Only when everything is covered
    ''' does it pay and start the upgrade: Slot8 and Slot9 get the build turns, Slot4 resets to 0,
    ''' Slot5 rises and Slot3 moves to the next level's spec id. Because Slot5 rises now, the
    ''' effective level stays at the old value until Slot9 reaches 0. When anything is short,
    ''' nothing changes.
    ''' </summary>
    Public Sub UpgradeBuilding(ByVal key As Integer, ByVal slot As Integer)
        Dim building As SkillBlock
        building = FindBuildingAt(key, slot)

        Dim spec As SaveData
        spec = [Shared].Events.FindResearch(building.Slot3)
        Dim nextSpec As SaveData
        nextSpec = FindBuildingSpec(spec.Gold, building.Slot5 + 1)

        Dim enough As Boolean = True
        If nextSpec.Level > [Shared].Player.Materials Then enough = False

        Dim itemId As Integer = 0
        Dim itemCount As Integer = 0
        Dim i As Integer
        For i = 1 To 3
            If GetCostForSlot(nextSpec.Id, i, itemId, itemCount) = True Then
                If [Shared].Stats.GetStock(itemId) < itemCount Then
                    enough = False
                End If
            End If
        Next
        If enough = True Then
            [Shared].Player.SpendMaterials(nextSpec.Level)
            For i = 1 To 3
                If GetCostForSlot(nextSpec.Id, i, itemId, itemCount) = True Then
                    [Shared].Stats.RemoveStock(itemId, itemCount)
                End If
            Next
            building.Slot8 = nextSpec.Charm
            building.Slot9 = nextSpec.Charm
            building.Slot4 = 0
            building.Slot5 += 1
            building.Slot3 = nextSpec.Id

            [Shared].Player.AddTourists(1)
        End If
    End Sub

    ''' <summary>
    ''' Active buildings of typeValue, in collection order.
    ''' </summary>
    Public Function GetBuildingsOfType(ByVal typeValue As LabelTables.BuildingType) As Collection
        Dim result As New Collection

        Dim building As SkillBlock
        For Each building In buildings
            With building
                If .Slot3 > 0 Then
                    If .Slot9 = 0 OrElse .Slot5 > 1 Then
                        If [Shared].Events.FindResearch(building.Slot3).Gold = typeValue Then
                            result.Add(building)
                        End If

                    End If
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Number of active buildings: built, and not a first build still in progress.
    ''' </summary>
    Public Function CountActiveBuildings() As Integer
        Dim count As Integer = 0
        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                If building.Slot9 = 0 OrElse building.Slot5 > 1 Then
                    count += 1
                End If
            End If
            building = Nothing
        Next
        Return count
    End Function

    ''' <summary>
    ''' Counts built plots of typeValue. With includeNew False, a level-1 building still under
    ''' construction is left out, while upgrades in progress always count. BuildReportList uses the
    ''' default True, so a unique type being built for the first time already hides its entry.
    ''' </summary>
    Public Function CountBuildingsOfType(ByVal typeValue As LabelTables.BuildingType, Optional ByVal includeNew As Boolean = True) As Integer
        Dim count As Integer = 0
        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                Dim buildingTypeValue As LabelTables.BuildingType = [Shared].Events.FindResearch(building.Slot3).Gold
                If typeValue = buildingTypeValue Then
                    Dim counted As Boolean = True

                    If includeNew = False Then
                        If building.Slot9 > 0 Then
                            If building.Slot5 = 1 Then
                                counted = False
                            End If
                        End If
                    End If

                    If counted = True Then
                        count += 1
                    End If
                End If
            End If
            building = Nothing
        Next
        Return count
    End Function
    ''' <summary>
    ''' Built plots of the category, with no active check, so first builds in progress are included.
    ''' withCapacity, True by default, drops rows whose Rank is 0. FindWorkplace relies on that
    ''' default.
    ''' </summary>
    Public Function GetBuildingsByCategory(ByVal category As LabelTables.BuildingCategory, Optional ByVal withCapacity As Boolean = True) As Collection
        Dim result As New Collection

        Dim building As SkillBlock
        For Each building In buildings
            With building
                If .Slot3 > 0 Then
                    Dim spec As SaveData
                    spec = [Shared].Events.FindResearch(.Slot3)
                    If [Shared].Events.FindDialog(spec.Gold).SecondValue = category Then
                        Dim included As Boolean = True
                        If withCapacity = True Then
                            If spec.Rank = 0 Then
                                included = False
                            End If
                        End If
                        If included = True Then
                            result.Add(building)
                        End If
                    End If
                End If

            End With

        Next
        Return result
    End Function
    ''' <summary>
    ''' Number of active buildings whose type belongs to the category.
    ''' </summary>
    Public Function CountCategory(ByVal category As LabelTables.BuildingCategory) As Integer
        Dim count As Integer = 0
        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                If building.Slot9 = 0 OrElse building.Slot5 > 1 Then
                    Dim spec As SaveData
                    spec = [Shared].Events.FindResearch(building.Slot3)
                    If [Shared].Events.FindDialog(spec.Gold).SecondValue = category Then
                        count += 1
                    End If
                End If
            End If
            building = Nothing
        Next
        Return count
    End Function
    ''' <summary>
    ''' Spec id for typeValue at level, or 0 when the table has no such row. RemapBuildingTypes uses
    ''' it.
    ''' </summary>
    Public Function GetTypeId(ByVal typeValue As LabelTables.BuildingType _
        , ByVal level As Integer) As Integer
        Dim result As Integer = 0
        Dim specs As Collection = [Shared].Events.GetDialogs()


        Dim spec As SaveData
        For Each spec In specs
            If spec.Gold = typeValue Then
                If spec.Flags = level Then
                    result = spec.Id
                    Exit For
                End If
            End If
            spec = Nothing
        Next


        Return result
    End Function
    ''' <summary>
    ''' Active casinos plus active buildings of type Museum through Tower or Inn through Hotel,
    ''' ranges that depend on enum order.
    ''' </summary>
    Public Function CountSpecialBuildings() As Integer
        Dim count As Integer = 0
        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                If building.Slot9 = 0 OrElse building.Slot5 > 1 Then
                    Dim typeValue As LabelTables.BuildingType = [Shared].Events.FindResearch(building.Slot3).Gold
                    If typeValue = LabelTables.BuildingType.Casino OrElse (typeValue >= LabelTables.BuildingType.Museum AndAlso typeValue <= LabelTables.BuildingType.Tower) OrElse (typeValue >= LabelTables.BuildingType.Inn AndAlso typeValue <= LabelTables.BuildingType.Hotel) Then
                        count += 1
                    End If
                End If
            End If
            building = Nothing
        Next
        Return count
    End Function
    '条例に関する施設
    Public Function ComputeTownRating() As Integer
        ' Starts at 1 and adds 2, 1 and 2 for the gambling-ban, free-clinic and soldier-patrol
        ' decrees, plus 5 when all treasures are collected. It then adds GetRatingBonus for each
        ' built plot at its effective level. The gambling ban with a level-2 church (6) and a
        ' level-3 shop (1) gives 1 + 2 + 6 + 1 = 10.
        Dim rating As Integer = 1

        If [Shared].Player.HasDecree(LabelTables.CityPolicy.GamblingBan) = True Then 'ギャンブル禁止
            rating += 2
        End If
        If [Shared].Player.HasDecree(LabelTables.CityPolicy.FreeClinic) = True Then '無料診断
            rating += 1
        End If
        If [Shared].Player.HasDecree(LabelTables.CityPolicy.SoldierPatrol) = True Then '兵士巡回
            rating += 2
        End If

        If [Shared].Military.HasAllTreasuresCollected() = True Then
            rating = rating + 5
        End If

        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                Dim spec As SaveData
                spec = [Shared].Events.FindResearch(building.Slot3)

                Dim level As Integer
                level = building.Slot5
                If building.Slot9 > 0 Then level -= 1

                Dim typeValue As LabelTables.BuildingType = spec.Gold
                rating += GetRatingBonus(typeValue, level)
            End If
            building = Nothing
        Next

        Return rating
    End Function
    ''' <summary>
    ''' Rating per building at level L. DanceHall, GuestHouse, Greenhouse and Church give 3L;
    ''' Casino, AmusementPark and Club 4L; Tower and Arena 3L; Bathhouse 2L; Museum and Garden L.
    ''' Inn gives L - 2 above level 2, Hotel L - 1 above level 1, and Park L - 2 from level 3.
    ''' Production types give 1 only at level 4, shops, canteens and taverns 1 or 2 at levels 3 and
    ''' 4, and all others 0. An Inn at 4 and a Hotel at 3 each give 2.
    ''' </summary>
    Public Function GetRatingBonus(ByVal typeValue As LabelTables.BuildingType, ByVal level As Integer) As Integer
        Dim bonus As Integer = 0

        Select Case typeValue
            Case LabelTables.BuildingType.DanceHall, LabelTables.BuildingType.GuestHouse, LabelTables.BuildingType.Greenhouse, LabelTables.BuildingType.Church
                bonus = level * 3
            Case LabelTables.BuildingType.Workshop, LabelTables.BuildingType.FoodProcessingPlant, LabelTables.BuildingType.AlchemyCauldron
                If level = 4 Then bonus = 1
            Case LabelTables.BuildingType.Shop, LabelTables.BuildingType.Canteen, LabelTables.BuildingType.Tavern
                If level = 3 Then
                    bonus = 1
                ElseIf level = 4 Then
                    bonus = 2
                End If
            Case LabelTables.BuildingType.SwordDojo, LabelTables.BuildingType.SpearDojo, LabelTables.BuildingType.ArcheryRange
                If level >= 3 Then bonus = 2
            Case LabelTables.BuildingType.AgriculturalSchool, LabelTables.BuildingType.IndustrialSchool, LabelTables.BuildingType.CommercialSchool
                If level >= 2 Then bonus = 1


            Case LabelTables.BuildingType.Casino _
                , LabelTables.BuildingType.AmusementPark
                bonus = level * 4
            Case LabelTables.BuildingType.Museum _
                , LabelTables.BuildingType.Garden
                bonus = level * 1
            Case LabelTables.BuildingType.Tower
                bonus = level * 3
            Case LabelTables.BuildingType.Inn
                If level > 2 Then bonus = level - 2
            Case Is = LabelTables.BuildingType.Hotel
                If level > 1 Then bonus = level - 1
            Case LabelTables.BuildingType.Park
                If level >= 3 Then bonus = level - 2
            Case LabelTables.BuildingType.Arena
                bonus = level * 3
            Case LabelTables.BuildingType.Bathhouse
                bonus = level * 2
            Case LabelTables.BuildingType.Club
                bonus = level * 4
        End Select
        Return bonus
    End Function

    ''' <summary>
    ''' GetRatingBonus summed over the built plots of one district key. It leaves out the base of 1,
    ''' the decrees and the treasures that ComputeTownRating adds.
    ''' </summary>
    Public Function SumRatingByBlock(ByVal key As Integer) As Integer

        Dim total As Integer = 0
        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot1 = key Then
                If building.Slot3 > 0 Then

                    Dim typeValue As LabelTables.BuildingType = [Shared].Events.FindResearch(building.Slot3).Gold

                    Dim level As Integer
                    level = building.Slot5
                    If building.Slot9 > 0 Then level -= 1

                    total += GetRatingBonus(typeValue, level)
                End If
            End If
            building = Nothing
        Next

        Return total
    End Function
    ''' <summary>
    ''' Base price per level for the listed types: museum 18, amusement park 32, tower 14, garden 8
    ''' and bathhouse 22. Casino, arena and club draw a new random factor on each call, and all
    ''' other types are 0. The commercial school then adds 5, 10, 15 or 25 percent for levels 1 to
    ''' 4, rounded up: a level-2 garden with a level-1 school costs 16 * 1.05 = 16.8, so 17.
    ''' </summary>
    Public Function GetBuildCost(ByVal typeValue As LabelTables.BuildingType, ByVal level As Integer) As Integer

        Dim cost As Integer = 0

        Select Case typeValue
            Case LabelTables.BuildingType.Museum
                cost = 18 * level
            Case LabelTables.BuildingType.Casino
                cost = MiscTools.NextRandom(4, 96) * level
            Case LabelTables.BuildingType.AmusementPark
                cost = 32 * level
            Case LabelTables.BuildingType.Tower
                cost = 14 * level
            Case LabelTables.BuildingType.Garden
                cost = 8 * level
            Case LabelTables.BuildingType.Arena
                cost = MiscTools.NextRandom(2, 64) * level
            Case LabelTables.BuildingType.Club
                cost = MiscTools.NextRandom(10, 128) * level
            Case LabelTables.BuildingType.Bathhouse
                cost = 22 * level
            Case LabelTables.BuildingType.PrisonHouse

            Case LabelTables.BuildingType.Shop

            Case LabelTables.BuildingType.Canteen

            Case LabelTables.BuildingType.Tavern

            Case LabelTables.BuildingType.Plant

            Case LabelTables.BuildingType.Park
        End Select

        Dim guildLevel As Integer
        guildLevel = GetMaxLevel(LabelTables.BuildingType.CommercialSchool)
        Dim multiplier As Double = 1
        Select Case guildLevel
            Case Is = 1
                multiplier += 0.05
            Case Is = 2
                multiplier += 0.1
            Case Is = 3
                multiplier += 0.15
            Case Is = 4
                multiplier += 0.25
        End Select


        ' Math.Ceiling returns a Double, which is converted implicitly when assigned to the
        ' Integer cost.
        cost = Math.Ceiling(cost * multiplier)

        Return cost
    End Function
    ''' <summary>
    ''' Ten per level for inns and hotels; 0 for any other type.
    ''' </summary>
    Public Function GetLodgingValue(ByVal typeValue As LabelTables.BuildingType, ByVal level As Integer) As Integer

        Dim value As Integer = 0

        Select Case typeValue
            Case LabelTables.BuildingType.Inn
                value = level * 10
            Case Is = LabelTables.BuildingType.Hotel
                value = level * 10
        End Select

        Return value

    End Function
    ''' <summary>
    ''' Inn costs 8 plus 2 per level past 1, and Hotel 18 plus 4 per level past 1, then the same
    ''' commercial-school markup as GetBuildCost. A level-3 hotel is 26, and with a level-4 school
    ''' 26 * 1.25 = 32.5, rounded up to 33.
    ''' </summary>
    Public Function GetLodgingCost(ByVal typeValue As LabelTables.BuildingType, ByVal level As Integer) As Integer

        Dim cost As Integer = 0

        Select Case typeValue
            Case LabelTables.BuildingType.Inn
                cost = 8 + (level - 1) * 2
            Case Is = LabelTables.BuildingType.Hotel
                cost = 18 + (level - 1) * 4
        End Select
        Dim guildLevel As Integer
        guildLevel = GetMaxLevel(LabelTables.BuildingType.CommercialSchool)
        Dim multiplier As Double = 1
        Select Case guildLevel
            Case Is = 1
                multiplier += 0.05
            Case Is = 2
                multiplier += 0.1
            Case Is = 3
                multiplier += 0.15
            Case Is = 4
                multiplier += 0.25
        End Select


        cost = Math.Ceiling(cost * multiplier)

        Return cost

    End Function
    ''' <summary>
    ''' Rank of the building's current spec; 0 when the id is unknown or the plot is empty. It reads
    ''' the spec id directly, so an upgrade in progress already reports the new level's capacity,
    ''' unlike GetCapacityByType with an effective level.
    ''' </summary>
    Public Function GetBuildingCapacity(ByVal buildingId As Integer) As Integer
        Dim capacity As Integer = 0
        Dim building As SkillBlock
        building = FindBuildingById(buildingId)
        If building.Slot3 > 0 Then
            capacity = [Shared].Events.FindResearch(building.Slot3).Rank
        End If
        Return capacity
    End Function
    ''' <summary>
    ''' Rank from the first row matching both type and level; 0 when none matches or reading the
    ''' table throws.
    ''' </summary>
    Public Function GetCapacityByType(ByVal typeValue As LabelTables.BuildingType, ByVal level As Integer) As Integer
        Dim capacity As Integer = 0
        Try
            Dim specs As Collection = [Shared].Events.GetDialogs()


            Dim spec As SaveData
            For Each spec In specs
                If spec.Gold = typeValue Then
                    If spec.Flags = level Then
                        capacity = spec.Rank
                        Exit For
                    End If
                End If
                spec = Nothing
            Next
        Catch ex As Exception

        End Try

        Return capacity
    End Function
    ''' <summary>
    ''' Picks a residence with room at random. Nobles get noble residences and every other
    ''' occupation gets general residences. A residence is kept only when its capacity at effective
    ''' level exceeds CountCitizensByGroup for that building. Returns the chosen building id, or 0
    ''' when none has room. The pick indexes the Collection, whose indexes start at 1, with
    ''' MiscTools.NextRandom(1, Count).
    ''' </summary>
    Public Function FindOverCapacityBuilding(ByVal job As LabelTables.Occupation) As Integer
        Dim result As Integer = 0
        Dim candidates As New Collection
        Dim building As SkillBlock
        For Each building In buildings
            With building
                If .Slot3 > 0 Then
                    Dim spec As SaveData
                    spec = [Shared].Events.FindResearch(.Slot3)

                    Dim typeValue As LabelTables.BuildingType = spec.Gold
                    Dim matches As Boolean = False
                    If job = LabelTables.Occupation.Noble AndAlso typeValue = LabelTables.BuildingType.NobleResidence Then
                        matches = True
                    ElseIf job <> LabelTables.Occupation.Noble AndAlso typeValue = LabelTables.BuildingType.GeneralResidence Then
                        matches = True
                    End If
                    If matches = True Then
                        Dim level As Integer
                        level = .Slot5
                        If .Slot9 > 0 Then level -= 1

                        Dim capacity As Integer
                        capacity = GetCapacityByType(spec.Gold, level)

                        Dim occupancy As Integer
                        occupancy = [Shared].Satisfaction.CountCitizensByGroup(.Slot0)
                        If capacity > occupancy Then
                            candidates.Add(building)
                        End If
                    End If
                End If
            End With
        Next
        If candidates.Count > 0 Then
            result = CType(candidates(MiscTools.NextRandom(1, candidates.Count)), SkillBlock).Slot0
        End If
        Return result
    End Function
    '商人は商業系、職人は工業系の建物から労働者に空きのあるものを選ぶ
    Public Function FindWorkplace(ByVal job As LabelTables.Occupation) As Integer
        ' Same random pick as FindOverCapacityBuilding. Capacity comes from the type at effective
        ' level and occupancy from CountSecondAndThirdTypeInGroup. Every occupation other than
        ' Merchant searches industrial buildings. Returns 0 when nothing has room.
        Dim result As Integer = 0
        Dim category As LabelTables.BuildingCategory = LabelTables.BuildingCategory.Industrial
        If job = LabelTables.Occupation.Merchant Then category = LabelTables.BuildingCategory.Commercial
        Dim candidates As New Collection
        Dim building As SkillBlock
        For Each building In GetBuildingsByCategory(category)
            Dim level As Integer = building.Slot5
            If building.Slot9 > 0 Then level -= 1
            If GetCapacityByType(GetBuildingKind(building.Slot3).FirstValue, level) > [Shared].Satisfaction.CountSecondAndThirdTypeInGroup(building.Slot0) Then
                candidates.Add(building)
            End If
        Next
        If candidates.Count > 0 Then
            result = CType(candidates(MiscTools.NextRandom(1, candidates.Count)), SkillBlock).Slot0
        End If
        Return result
    End Function
    ''' <summary>
    ''' Level-1 spec rows per category, with the same achievement gates as BuildShopList, also
    ''' hiding unique types that already have a building. Unlike BuildShopList, there is no Hp
    ''' filter and no level column; the other columns are the same.
    ''' </summary>
    Public Function BuildReportList(ByVal key As Integer) As ArrayList
        Dim list As New ArrayList

        Dim specs As Collection = [Shared].Events.GetDialogs()

        GetPolicyOf(key)

        Dim category As Integer
        Dim categoryCount As Integer = [Shared].Catalog.GetSetting24()
        For category = 1 To categoryCount

            Dim spec As SaveData
            For Each spec In specs
                Dim kind As UnitRecord = [Shared].Events.FindDialog(spec.Gold)
                Dim kindCategory As LabelTables.BuildingCategory = kind.SecondValue
                If spec.Flags = 1 Then
                    If kind.SecondValue = category Then
                        Dim visible As Boolean = True

                        If IsUniqueBuilding(spec.Id) = True Then
                            'もう建設済みで1個しか建てられない施設はcandrivenに載せない
                            If CountBuildingsOfType(spec.Gold) > 0 Then
                                visible = False
                            End If
                        End If

                        If kindCategory = LabelTables.BuildingCategory.Tourism OrElse kindCategory = LabelTables.BuildingCategory.Lodging Then
                            If [Shared].Player.IsAchievementUnlocked("観光施設制限") = False Then
                                visible = False
                            End If
                        ElseIf kindCategory = LabelTables.BuildingCategory.Noble Then
                            If [Shared].Player.IsAchievementUnlocked("貴族施設制限") = False Then
                                visible = False
                            End If
                        End If

                        Select Case kind.Label
                            Case Is = "商店"
                                If [Shared].Player.IsAchievementUnlocked("商店制限") = False Then
                                    visible = False
                                End If
                            Case Is = "食堂"
                                If [Shared].Player.IsAchievementUnlocked("食堂制限") = False Then
                                    visible = False
                                End If
                            Case Is = "酒場"
                                If [Shared].Player.IsAchievementUnlocked("酒場制限") = False Then
                                    visible = False
                                End If
                            Case Is = "工房"
                                If [Shared].Player.IsAchievementUnlocked("工房制限") = False Then
                                    visible = False
                                End If
                            Case Is = "食品加工場"
                                If [Shared].Player.IsAchievementUnlocked("食品加工場制限") = False Then
                                    visible = False
                                End If
                            Case Is = "錬金釜"
                                If [Shared].Player.IsAchievementUnlocked("錬金釜制限") = False Then
                                    visible = False
                                End If
                            Case Is = "プラント"
                                If [Shared].Player.IsAchievementUnlocked("プラント制限") = False Then
                                    visible = False
                                End If
                        End Select

                        If visible = True Then
                            Dim row As New FieldRow(15, False)
                            row.AppendText = "0"
                            row.AppendText = [Shared].Catalog.GetBuildingTypeLabel(spec.Gold)
                            row.AppendText = [Shared].Catalog.GetBuildingCategoryLabel(kind.SecondValue)

                            row.AppendText = spec.Intellect

                            If [Shared].Player.Materials < spec.Level Then
                                row.AltText = "ff0000"
                            End If
                            row.AppendText = spec.Level
                            row.AppendText = spec.Charm

                            If spec.Hp > 0 Then
                                If [Shared].Stats.GetStock(spec.Hp) < spec.Mp Then
                                    row.AltText = "ff0000"
                                End If
                                row.AppendText = [Shared].Stats.GetItemName(spec.Hp) & spec.Mp & "個"
                            Else
                                row.AppendText = "なし"
                            End If

                            If spec.Attack > 0 Then
                                If [Shared].Stats.GetStock(spec.Attack) < spec.Defense Then
                                    row.AltText = "ff0000"
                                End If

                                row.AppendText = [Shared].Stats.GetItemName(spec.Attack) & spec.Defense & "個"
                            Else
                                row.AppendText = "なし"
                            End If

                            If spec.Speed > 0 Then
                                If [Shared].Stats.GetStock(spec.Speed) < spec.Luck Then
                                    row.AltText = "ff0000"
                                End If
                                row.AppendText = [Shared].Stats.GetItemName(spec.Speed) & spec.Luck & "個"
                            Else
                                row.AppendText = "なし"
                            End If

                            row.AppendText = spec.Extra

                            row.AppendText = spec.Rank
                            If kind.FlagA = True Then
                                row.AppendText = "一つのみ"
                            Else
                                row.AppendText = "なし"
                            End If

                            row.AppendText = spec.Id

                            list.Add(row)

                        End If
                    End If
                End If
                spec = Nothing
            Next
        Next
        Return list
    End Function
    ''' <summary>
    ''' Every spec row of every category. It gates by category (noble, tourism) and by type enum
    ''' value rather than by the label text BuildShopList uses. Columns are type label, level,
    ''' category, upkeep, materials, turns, unique marker, three item texts, Extra, Rank and spec
    ''' id, with no shortfall colouring.
    ''' </summary>
    Public Function BuildFacilityReport() As ArrayList
        Dim list As New ArrayList
        Dim specs As Collection
        specs = [Shared].Events.GetDialogs()

        Dim category As Integer
        Dim categoryCount As Integer
        categoryCount = [Shared].Catalog.GetSetting24()

        For category = 1 To categoryCount

            Dim spec As SaveData
            For Each spec In specs
                Dim kind As UnitRecord
                kind = [Shared].Events.FindDialog(spec.Gold)
                If kind.SecondValue = category Then
                    Dim visible As Boolean = True

                    Dim typeValue As LabelTables.BuildingType
                    typeValue = CType(kind.FirstValue, LabelTables.BuildingType)

                    Select Case CType(kind.SecondValue, LabelTables.BuildingCategory)
                        Case Is = LabelTables.BuildingCategory.Noble
                            If [Shared].Player.IsAchievementUnlocked("貴族施設制限") = False Then
                                visible = False
                            End If

                        Case Is = LabelTables.BuildingCategory.Tourism
                            If [Shared].Player.IsAchievementUnlocked("観光施設制限") = False Then
                                visible = False
                            End If
                    End Select

                    Select Case typeValue
                        Case Is = LabelTables.BuildingType.Shop
                            If [Shared].Player.IsAchievementUnlocked("商店制限") = False Then
                                visible = False
                            End If
                        Case Is = LabelTables.BuildingType.Canteen
                            If [Shared].Player.IsAchievementUnlocked("食堂制限") = False Then
                                visible = False
                            End If
                        Case Is = LabelTables.BuildingType.Tavern
                            If [Shared].Player.IsAchievementUnlocked("酒場制限") = False Then
                                visible = False
                            End If

                        Case Is = LabelTables.BuildingType.Workshop
                            If [Shared].Player.IsAchievementUnlocked("工房制限") = False Then
                                visible = False
                            End If
                        Case Is = LabelTables.BuildingType.FoodProcessingPlant
                            If [Shared].Player.IsAchievementUnlocked("食品加工場制限") = False Then
                                visible = False
                            End If
                        Case Is = LabelTables.BuildingType.AlchemyCauldron
                            If [Shared].Player.IsAchievementUnlocked("錬金釜制限") = False Then
                                visible = False
                            End If

                        Case Is = LabelTables.BuildingType.Plant
                            If [Shared].Player.IsAchievementUnlocked("プラント制限") = False Then
                                visible = False
                            End If
                        Case Is = LabelTables.BuildingType.Casino

                        Case Is = LabelTables.BuildingType.PrisonHouse

                    End Select


                    If visible = True Then
                        Dim row As New FieldRow(20, False)
                        row.AppendText = [Shared].Catalog.GetBuildingTypeLabel(spec.Gold)
                        row.AppendText = spec.Flags
                        row.AppendText = [Shared].Catalog.GetBuildingCategoryLabel(kind.SecondValue)

                        row.AppendText = spec.Intellect
                        row.AppendText = spec.Level
                        row.AppendText = spec.Charm
                        If kind.FlagA = True Then
                            row.AppendText = "一つのみ"
                        Else
                            row.AppendText = "なし"
                        End If

                        If spec.Hp > 0 Then
                            row.AppendText = [Shared].Stats.GetItemName(spec.Hp) & spec.Mp & "個"
                        Else
                            row.AppendText = "なし"
                        End If
                        If spec.Attack > 0 Then
                            row.AppendText = [Shared].Stats.GetItemName(spec.Attack) & spec.Defense & "個"
                        Else
                            row.AppendText = "なし"
                        End If
                        If spec.Speed > 0 Then
                            row.AppendText = [Shared].Stats.GetItemName(spec.Speed) & spec.Luck & "個"
                        Else
                            row.AppendText = "なし"
                        End If
                        row.AppendText = spec.Extra

                        row.AppendText = spec.Rank

                        row.AppendText = spec.Id

                        list.Add(row)
                    End If


                End If
                spec = Nothing
            Next

        Next

        Return list

    End Function
    ''' <summary>
    ''' Row for typeValue at level from GetDialogs, or a new SaveData when none matches. A missing
    ''' next level therefore reads as a blank row instead of throwing.
    ''' </summary>
    Public Function FindBuildingSpec(ByVal typeValue As LabelTables.BuildingType, ByVal level As Integer) As SaveData
        Dim result As SaveData
        result = New SaveData
        Dim specs As Collection = [Shared].Events.GetDialogs()

        Dim spec As SaveData
        For Each spec In specs
            With spec
                If .Gold = typeValue Then
                    If .Flags = level Then
                        result = spec
                        Exit For
                    End If
                End If
            End With

        Next


        Return result

    End Function
    ''' <summary>
    ''' Type record for the type of specId; any failure in the two lookups gives a new UnitRecord.
    ''' </summary>
    Public Function GetBuildingKind(ByVal specId As Integer) As UnitRecord
        Dim result As UnitRecord

        Try
            Dim spec As SaveData
            spec = [Shared].Events.FindResearch(specId)
            result = [Shared].Events.FindDialog(spec.Gold)

        Catch ex As Exception
            result = New UnitRecord
        End Try

        Return result
    End Function
    ''' <summary>
    ''' FlagA of the type record, the same flag the lists show as 一つのみ.
    ''' </summary>
    Public Function IsUniqueBuilding(ByVal specId As Integer) As Boolean


        Dim result As Boolean = GetBuildingKind(specId).FlagA

        Return result
    End Function
    ''' <summary>
    ''' Checks materials and up to three items for specId. For each shortfall it adds a text block
    ''' to entries one line below the previous one, at top, top + lineHeight and so on. Returns
    ''' False if anything is short. Short materials and a short second item put two blocks at top
    ''' and top + 20.
    ''' </summary>
    Public Function ValidateCost(ByVal specId As Integer _
        , ByRef entries As Collection, Optional ByVal top As Integer = 0, Optional ByVal lineHeight As Integer = 20) As Boolean


        Dim result As Boolean = True

        Dim spec As SaveData
        spec = [Shared].Events.FindResearch(specId)

        Dim lineCount As Integer = 0 '必要な項目の数を取得

        With spec

            If .Level > [Shared].Player.Materials Then
                result = False
                GraphicsHelpers.AddTextBlock(entries, "資源がvalue必要です", .Level, "", "", 0, top + (lineHeight * lineCount), 300, 20, StringAlignment.Near, Nothing, "")
                lineCount += 1
            End If

            If .Hp > 0 Then
                If [Shared].Stats.GetStock(.Hp) < .Mp Then
                    result = False
                    GraphicsHelpers.AddTextBlock(entries, [Shared].Stats.GetItemName(.Hp) & "がvalue個必要です(所有" & [Shared].Stats.GetStock(.Hp) & "個)" _
                        , .Mp, "", "", 0, top + (lineHeight * lineCount), 300, 20, StringAlignment.Near, Nothing, "")
                    lineCount += 1
                End If
            End If

            If .Attack > 0 Then
                If [Shared].Stats.GetStock(.Attack) < .Defense Then
                    result = False
                    GraphicsHelpers.AddTextBlock(entries, [Shared].Stats.GetItemName(.Attack) & "がvalue個必要です(所有" & [Shared].Stats.GetStock(.Attack) & "個)" _
                        , .Defense, "", "", 0, top + (lineHeight * lineCount), 300, 20, StringAlignment.Near, Nothing, "")
                    lineCount += 1
                End If
            End If

            If .Speed > 0 Then
                If [Shared].Stats.GetStock(.Speed) < .Luck Then
                    result = False
                    GraphicsHelpers.AddTextBlock(entries, [Shared].Stats.GetItemName(.Speed) & "がvalue個必要です(所有" & [Shared].Stats.GetStock(.Speed) & "個)" _
                    , .Luck, "", "", 0, top + (lineHeight * lineCount), 300, 20, StringAlignment.Near, Nothing, "")

                    lineCount += 1
                End If
            End If
        End With

        Return result
    End Function

    ''' <summary>
    ''' Puts specId on the plot at level 1. Unless free, it checks materials and the three item
    ''' costs, and pays and places only when all are covered. A free build skips both the payment
    ''' and the Slot9 countdown, so it is finished at once while Slot8 still records the build time.
    ''' Types from Shop to Tavern get product slots from GetFlatBonus at level 1.
    ''' </summary>
    Public Sub PlaceBuilding(ByVal key As Integer _
        , ByVal slot As Integer, ByVal specId As Integer _
        , Optional ByVal free As Boolean = False)
        Dim building As SkillBlock
        building = FindBuildingAt(key, slot)
        Dim spec As SaveData
        spec = [Shared].Events.FindResearch(specId)

        Dim enough As Boolean = True

        With spec
            If free = False Then
                If .Level > [Shared].Player.Materials Then enough = False
                If .Hp > 0 Then
                    If .Mp > [Shared].Stats.GetStock(.Hp) Then enough = False
                End If

                If .Attack > 0 Then
                    If .Defense > [Shared].Stats.GetStock(.Attack) Then enough = False
                End If

                If .Speed > 0 Then
                    If .Luck > [Shared].Stats.GetStock(.Speed) Then enough = False
                End If

            End If


        End With

        Dim typeValue As LabelTables.BuildingType
        typeValue = spec.Gold
        If typeValue >= LabelTables.BuildingType.Shop AndAlso typeValue <= LabelTables.BuildingType.Tavern Then
            Dim goodsSlots As Integer
            goodsSlots = [Shared].Stats.GetFlatBonus(typeValue, 1)
            Dim i As Integer
            For i = 1 To goodsSlots
                [Shared].Stats.AddProduct(key, slot, i)
            Next
        End If

        If enough = True Then

            With spec
                If free = False Then
                    [Shared].Player.SpendMaterials(.Level)
                    If .Hp > 0 Then [Shared].Stats.RemoveStock(.Hp, .Mp)
                    If .Attack > 0 Then [Shared].Stats.RemoveStock(.Attack, .Defense)
                    If .Speed > 0 Then [Shared].Stats.RemoveStock(.Speed, .Luck)
                    [Shared].Player.AddTourists(1)
                End If
            End With

            With building
                .Slot3 = specId
                .Slot5 = 1
                .Slot8 = spec.Charm
                If free = False Then .Slot9 = spec.Charm
            End With

        End If


    End Sub
    ''' <summary>
    ''' Clears a building back to an empty plot. Residents or workers are released first, while
    ''' Slot0 and the spec can still be read: residences clear their group, and commercial or
    ''' industrial buildings with capacity clear their merchants or craftsmen. Types from Shop to
    ''' Tavern lose their products. The id, location, plot id, development counter and crime value
    ''' stay, so the plot can be built on again. silent skips the AddTourists call.
    ''' </summary>
    Public Sub DemolishBuilding(ByVal key As Integer, ByVal slot As Integer _
        , Optional ByVal silent As Boolean = False)
        Dim building As SkillBlock
        building = FindBuildingAt(key, slot)

        Dim spec As SaveData
        spec = [Shared].Events.FindResearch(building.Slot3)
        Dim typeValue As LabelTables.BuildingType
        typeValue = spec.Gold
        Dim category As LabelTables.BuildingCategory
        category = [Shared].Events.FindDialog(spec.Gold).SecondValue

        Select Case typeValue
            Case Is = LabelTables.BuildingType.GeneralResidence
                [Shared].Satisfaction.ClearGroupSlot(building.Slot0)
            Case Is = LabelTables.BuildingType.NobleResidence
                [Shared].Satisfaction.ClearGroupSlot(building.Slot0)
            Case Else
                If category = LabelTables.BuildingCategory.Commercial Then
                    If spec.Rank > 0 Then
                        [Shared].Satisfaction.ClearAssignments(LabelTables.Occupation.Merchant, building.Slot0)
                    End If
                ElseIf category = LabelTables.BuildingCategory.Industrial Then
                    If spec.Rank > 0 Then
                        [Shared].Satisfaction.ClearAssignments(LabelTables.Occupation.Craftsman, building.Slot0)
                    End If
                End If
        End Select

        If typeValue >= LabelTables.BuildingType.Shop AndAlso typeValue <= LabelTables.BuildingType.Tavern Then
            'ブロック上に2個目以降があれば削除
            'あくまで保険が目的なので、万が一犯罪者や病人が配置されていた場合
            '対処できない
            [Shared].Stats.RemoveProducts(key, slot)
        End If

        building.Slot7 = 0
        building.Slot4 = 0
        building.Slot3 = 0
        building.Slot5 = 0
        building.Slot8 = 0
        building.Slot9 = 0

        building.Slot12 = 0

        If silent = False Then
            [Shared].Player.AddTourists(1)
        End If
    End Sub

    Public Function GetBuildingName(ByVal specId As Integer) As String
        Dim result As String = ""
        Dim spec As SaveData
        spec = [Shared].Events.FindResearch(specId)
        result = [Shared].Catalog.GetBuildingTypeLabel(spec.Gold)
        Return result
    End Function
    ''' <summary>
    ''' The cost is Slot7 in materials and five times that in funds: Slot7 = 6 gives 6 and 30. Empty
    ''' plots, and plots with Slot7 at 0 or less, give 0 and 0.
    ''' </summary>
    Public Sub GetRepairCost(ByVal building As SkillBlock _
            , ByRef cost As Integer, ByRef funds As Integer)
        cost = 0
        funds = 0

        With building
            If .Slot3 > 0 Then
                If .Slot7 > 0 Then
                    [Shared].Events.FindResearch(.Slot3)
                    cost = .Slot7
                    funds = .Slot7 * 5
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Pays both amounts and clears Slot7 only when materials and funds both suffice; otherwise
    ''' nothing changes.
    ''' </summary>
    Public Sub RepairBuilding(ByVal key As Integer, ByVal slot As Integer)
        Dim building As SkillBlock
        building = FindBuildingAt(key, slot)

        Dim cost As Integer = 0
        Dim funds As Integer = 0

        GetRepairCost(building, cost, funds)

        If [Shared].Player.Materials >= cost Then
            If [Shared].Player.Funds >= funds Then
                [Shared].Player.SpendMaterials(cost)
                [Shared].Player.SpendFunds(funds)
                building.Slot7 = 0
                [Shared].Player.AddTourists(1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Index 1, 2 and 3 select the spec's Hp/Mp, Attack/Defense and Speed/Luck pairs as item id and
    ''' count. It returns True only when that id is above 0. Any other index returns False, with
    ''' both outputs at 0.
    ''' </summary>
    Public Function GetCostForSlot(ByVal specId As Integer, ByVal index As Integer _
        , ByRef itemId As Integer, ByRef itemCount As Integer) As Boolean

        Dim result As Boolean = False
        itemId = 0
        itemCount = 0
        Dim spec As SaveData
        spec = [Shared].Events.FindResearch(specId)
        Select Case index
            Case Is = 1
                If spec.Hp > 0 Then
                    result = True
                    itemId = spec.Hp
                    itemCount = spec.Mp
                End If
            Case Is = 2
                If spec.Attack > 0 Then
                    result = True
                    itemId = spec.Attack
                    itemCount = spec.Defense
                End If
            Case Is = 3
                If spec.Speed > 0 Then
                    result = True
                    itemId = spec.Speed
                    itemCount = spec.Luck
                End If
        End Select
        spec = Nothing

        Return result

    End Function
    ''' <summary>
    ''' Counts every plot with Slot9 above 0, first builds included.
    ''' </summary>
    Public Function CountUpgrading() As Integer
        Dim count As Integer = 0
        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot9 > 0 Then count += 1
        Next

        Return count
    End Function
    ''' <summary>
    ''' Help text per building type; a type not listed gives an empty string.
    ''' </summary>
    Public Function GetBuildingDescription(ByVal typeValue As LabelTables.BuildingType) As String
        Dim result As String = ""
        Select Case typeValue
            Case Is = LabelTables.BuildingType.GovernmentOffice
                result = "都市の中心。食料と資源の保管場所"
            Case Is = LabelTables.BuildingType.Warehouse
                result = "商品保管数アップ"
            Case Is = LabelTables.BuildingType.Workshop
                result = "工房の生産力アップ"
            Case Is = LabelTables.BuildingType.FoodProcessingPlant
                result = "食品加工場の生産力アップ"
            Case Is = LabelTables.BuildingType.AlchemyCauldron
                result = "毎ターン、食料を製造"
            Case Is = LabelTables.BuildingType.Casino
                result = "観光客が遊ぶ場所。犯罪発生率アップ。建設すると条例『ギャンブル禁止』不可"
            Case Is = LabelTables.BuildingType.PrisonHouse
                result = "季節ごとに王国ポイント付与、住民の支持ダウン"
            Case Is = LabelTables.BuildingType.Shop
                result = "観光客が商品を購入する場所"
            Case Is = LabelTables.BuildingType.Canteen
                result = "観光客が食事をする場所"
            Case Is = LabelTables.BuildingType.Tavern
                result = "観光客がお酒を飲む場所"
            Case Is = LabelTables.BuildingType.Museum
                result = "観光客が訪れる場所。観光値アップ"
            Case Is = LabelTables.BuildingType.AmusementPark
                result = "観光客が遊ぶ場所。観光値アップ"
            Case Is = LabelTables.BuildingType.Garden
                result = "観光客が訪れる場所。観光値アップ"
            Case Is = LabelTables.BuildingType.Tower
                result = "観光客が訪れる場所。観光値アップ"
            Case Is = LabelTables.BuildingType.Hospital
                result = "全住民の支持率アップ、条例『無料診断』選択可能"
            Case Is = LabelTables.BuildingType.BusStop
                result = "商品売却、観光客運搬の交易路増加"
            Case Is = LabelTables.BuildingType.Stable
                result = "飼育できる馬車馬数アップ"
            Case Is = LabelTables.BuildingType.GeneralResidence
                result = "農民、商人、職人用住居"
            Case Is = LabelTables.BuildingType.NobleResidence
                result = "貴族用住居 貴族は食料を2消費"
            Case Is = LabelTables.BuildingType.Gendarmerie
                result = "都市の犯罪発生率ダウン Lv3以上で条例『兵士巡回』選択可能"
            Case Is = LabelTables.BuildingType.SwordDojo
                result = "設置した地区の犯罪発生率ダウン"
            Case Is = LabelTables.BuildingType.SpearDojo
                result = "設置した地区の犯罪発生率ダウン"
            Case Is = LabelTables.BuildingType.ArcheryRange
                result = "設置した地区の犯罪発生率ダウン"
            Case Is = LabelTables.BuildingType.DanceHall
                result = "貴族支持率アップ、観光値アップ"
            Case Is = LabelTables.BuildingType.GuestHouse
                result = "貴族支持率アップ、観光値アップ"
            Case Is = LabelTables.BuildingType.Greenhouse
                result = "貴族支持率アップ、観光値アップ"
            Case Is = LabelTables.BuildingType.Church
                result = "貴族支持率アップ、観光値アップ"
            Case Is = LabelTables.BuildingType.Inn
                result = "下流、中流用観光客宿泊施設"
            Case Is = LabelTables.BuildingType.Hotel
                result = "中流、上流用観光客宿泊施設"
            Case Is = LabelTables.BuildingType.Bank
                result = "観光客の購買力アップ"
            Case Is = LabelTables.BuildingType.AgriculturalSchool
                result = "改善の生産物適用外費用の低下、食料を生産する農場、牧場、果樹園に食料増加"
            Case Is = LabelTables.BuildingType.IndustrialSchool
                result = "工業系建物の経験値アップ、工房と加工場の生産力アップ"
            Case Is = LabelTables.BuildingType.CommercialSchool
                result = "商業系建物の経験値アップ、観光施設と宿泊施設の値段アップ"
            Case Is = LabelTables.BuildingType.Plant
                result = "毎ターン資源を製造"
            Case Is = LabelTables.BuildingType.Bathhouse
                result = "職人支持率アップ。観光値アップ"
            Case Is = LabelTables.BuildingType.Park
                result = "無料の公園。Lv3以上で観光値アップ。設置した地区の犯罪発生率ダウン"
            Case Is = LabelTables.BuildingType.Club
                result = "商人支持率アップ。観光値アップ。設置した地区の犯罪発生率アップ"
            Case Is = LabelTables.BuildingType.Arena
                result = "農民支持率アップ。観光値アップ。設置した地区の犯罪発生率アップ"
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Base from ReadCounter8, plus IncomeForLevel for each food processing plant at effective
    ''' level with its worker count, all times IncomeMultiplier. A base of 10 and a level-2 plant
    ''' with 3 workers give 10 + 4 + 6 = 20, and a level-1 industrial school makes that 24. The
    ''' Double product is converted back to Integer on assignment, which rounds.
    ''' </summary>
    Public Function CalcMarketIncome() As Integer
        [Shared].Population.GetMaxLevel(LabelTables.BuildingType.GovernmentOffice)

        Dim income As Integer
        income = [Shared].Events.ReadCounter8()

        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                If [Shared].Events.FindResearch(building.Slot3).Gold = LabelTables.BuildingType.FoodProcessingPlant Then


                    Dim level As Integer
                    level = building.Slot5
                    If building.Slot9 > 0 Then level -= 1

                    income += IncomeForLevel(level, [Shared].Satisfaction.CountSecondAndThirdTypeInGroup(building.Slot0))
                End If
            End If
            building = Nothing
        Next

        Dim multiplier As Double
        multiplier = IncomeMultiplier()

        income = income * multiplier

        Return income
    End Function
    ''' <summary>
    ''' Same formula as CalcMarketIncome, but summed over workshops.
    ''' </summary>
    Public Function CalcTradeIncome() As Integer
        [Shared].Population.GetMaxLevel(LabelTables.BuildingType.GovernmentOffice)

        Dim income As Integer
        income = [Shared].Events.ReadCounter8()

        Dim building As SkillBlock
        For Each building In buildings
            If building.Slot3 > 0 Then
                If [Shared].Events.FindResearch(building.Slot3).Gold = LabelTables.BuildingType.Workshop Then


                    Dim level As Integer
                    level = building.Slot5
                    If building.Slot9 > 0 Then level -= 1

                    income += IncomeForLevel(level, [Shared].Satisfaction.CountSecondAndThirdTypeInGroup(building.Slot0))
                End If
            End If
            building = Nothing
        Next

        Dim multiplier As Double
        multiplier = IncomeMultiplier()

        income = income * multiplier

        Return income

    End Function
    ''' <summary>
    ''' Table by level L, with n the count passed as satisfaction: 2 + n, 4 + 2n, 9 + 3n and 16 + 4n
    ''' for levels 1 to 4. Level 0 or any level above 4 gives 0. Level 3 with n = 2 gives 15.
    ''' </summary>
    Private Function IncomeForLevel(ByVal level As Integer, ByVal satisfaction As Integer) As Integer

        Dim income As Integer = 0
        Select Case level
            Case Is = 1
                income = 2 + satisfaction
            Case Is = 2
                income = 4 + satisfaction * 2
            Case Is = 3
                income = 9 + satisfaction * 3
            Case Is = 4
                income = 16 + satisfaction * 4
        End Select

        Return income
    End Function
    ''' <summary>
    ''' One plus 0.2, 0.4, 0.6 or 1 for industrial school levels 1 to 4, so a level-4 school doubles
    ''' both incomes.
    ''' </summary>
    Private Function IncomeMultiplier() As Double
        Dim multiplier As Double
        multiplier = 1

        Select Case GetMaxLevel(LabelTables.BuildingType.IndustrialSchool)
            Case Is = 1
                multiplier += 0.2
            Case Is = 2
                multiplier += 0.4
            Case Is = 3
                multiplier += 0.6
            Case Is = 4
                multiplier += 1
        End Select

        Return multiplier

    End Function
    ''' <summary>
    ''' Fresh start. It clears state, loads the techs and opens district key 5 on block 16 for free,
    ''' with development time 0. It then sets slots 1 and 2 to spec ids 1 and 90 at level 1 with no
    ''' construction time, and computes crime values and Points. ResearchTech must run before the
    ''' slot edits because it creates those buildings. The edits go through FindBuildingAt, so they
    ''' stick only if block 16 has at least two plots.
    ''' </summary>
    Public Sub InitializeNewGame()

        ResetState()

        LoadTechs()

        ResearchTech(5, 16, 0, True)

        Dim building As SkillBlock
        building = FindBuildingAt(5, 1)
        With building
            .Slot3 = 1
            .Slot5 = 1
        End With

        building = FindBuildingAt(5, 2)
        With building
            .Slot3 = 90
            .Slot5 = 1
        End With

        RecalculateTownStats()

        Points = ComputeTownRating()
    End Sub
    ''' <summary>
    ''' For each built plot above level 1, replaces Slot3 with the spec id that matches its type at
    ''' Slot5; level-1 buildings keep their id. If the table has no such row, GetTypeId gives 0,
    ''' which the methods here read as an empty plot.
    ''' </summary>
    Public Sub RemapBuildingTypes()
        Dim building As SkillBlock

        For Each building In buildings
            With building
                If .Slot3 > 0 Then
                    If .Slot5 > 1 Then
                        Dim spec As SaveData
                        spec = [Shared].Events.FindResearch(.Slot3)
                        .Slot3 = GetTypeId(spec.Gold, .Slot5)
                    End If

                End If
            End With

        Next
    End Sub
    ''' <summary>
    ''' For commercial buildings above level 1, trims product slots beyond the number GetFlatBonus
    ''' gives for the type at effective level, using RemoveProductsAbove.
    ''' </summary>
    Public Sub RemapBuildingUpkeep()
        Dim building As SkillBlock

        For Each building In buildings
            With building
                If .Slot3 > 0 Then
                    If .Slot5 > 1 Then
                        Dim spec As SaveData
                        spec = [Shared].Events.FindResearch(.Slot3)
                        Dim kind As UnitRecord
                        kind = [Shared].Events.FindDialog(spec.Gold)
                        If kind.SecondValue = LabelTables.BuildingCategory.Commercial Then
                            Dim level As Integer
                            level = .Slot5
                            If .Slot9 > 0 Then level -= 1


                            Dim goodsSlots As Integer
                            goodsSlots = [Shared].Stats.GetFlatBonus(CType(kind.FirstValue, LabelTables.BuildingType), level)

                            [Shared].Stats.RemoveProductsAbove(.Slot1, .Slot2, goodsSlots)

                        End If


                    End If
                End If
            End With

        Next
    End Sub
End Class
