''' <summary>
''' Holds the persistent state of recruited units and everything tied to them. That state covers
''' units and their per-slot equipment records, a level and experience line per person, one member
''' per map site, collected treasures and unlocked combos, a monster catalog, learned unit skills,
''' twenty statistic counters and rolled stat extras. Master data comes from [Shared].Events, map
''' positions from [Shared].Kingdom, and player resources are read and changed through
''' [Shared].Player. Every list is a VB Collection keyed "ID" plus a record id, and Serialize and
''' Deserialize turn the whole state into one string of 31 "/"-separated sections with ":" between
''' records. A fresh instance has empty lists until RefreshFromMasterData or Deserialize fills them;
''' during play RecruitUnit adds units, the unit accessors spend and track them, and ApplyTurnEnd
''' settles each turn.
''' </summary>
Public Class PartyState
    '永続的な所有データ
    Private units As New Collection
    ''' <summary>
    ''' One ThreeCounterSet per person: Counter1 is the person id and also the key, Counter2 the
    ''' line level from 0 to 10, and Counter3 the unspent experience. RegisterLine creates them from
    ''' master data, recruiting reads the level, and ApplyTurnEnd spends experience on level-ups.
    ''' </summary>
    Private lines As New Collection
    ''' <summary>
    ''' One ProgressData per master site, keyed "ID" plus Population, which holds the site id. Gold,
    ''' Food and Soldiers locate the site on the map, and Reserve is refilled by RecoverAfterBattle
    ''' up to the site's Value5. Wood and Morale drive treasure discovery in TryGainMemberExp.
    ''' </summary>
    Private members As New Collection
    ''' <summary>
    ''' ExtendedRecord entries owned by units. Revision is the owning unit id, Gain a unique id used
    ''' as key, Volume and Checksum the slot number, Balance the maximum and Offset the current
    ''' value that ApplyTurnEnd refills. RemoveEquipmentsOf has to run whenever a unit is removed so
    ''' no entry keeps a Revision pointing at a unit that is gone.
    ''' </summary>
    Private equipments As New Collection
    ''' <summary>
    ''' Backing counters for PrimaryResource and SecondaryResource. The constructor starts both at
    ''' 0, and ClearAll puts 2 in both, so a save without sections 4 and 5 loads as 2.
    ''' </summary>
    Private primaryCounter As BoundedCounter
    Private secondaryCounter As BoundedCounter
    ''' <summary>
    ''' Collected treasures as TurnState: TurnCount holds the treasure id and the key, and
    ''' IsPlayerTurn marks the treasure as collected, which is the flag IsTreasureCollected and the
    ''' counting methods read.
    ''' </summary>
    Private treasures As New Collection
    ''' <summary>
    ''' Combo ids whose treasure sets were completed, stored as ScoreState with Score as id and key.
    ''' CollectTreasure checks this list so each combo's one-time reward is given once.
    ''' </summary>
    Private unlocked As New Collection
    ''' <summary>
    ''' Monster catalog: one TwoCounterSet per monster id (Counter1, also the key), with Counter2
    ''' the sighting count that IncrementCatalog raises and BuildCatalogMenu uses to decide whether
    ''' to reveal stats.
    ''' </summary>
    Private catalogEntries As New Collection
    ''' <summary>
    ''' Learned unit skills as PairState: First is the skill value and the key, and Second counts
    ''' how often the skill was put into a unit slot. The higher-tier grants in ApplyTurnEnd test
    ''' that count through GetSkillCount.
    ''' </summary>
    Private skills As New Collection

    ''' <summary>
    ''' Twenty statistic counters indexed by LabelTables.StatKey through StatValue, AddParameter and
    ''' GetParameter. Serialize writes them as sections 10 to 29 in index order, and Deserialize
    ''' reads them back in the same order.
    ''' </summary>
    Private statCounters(19) As BoundedCounter

    ''' <summary>
    ''' Rolled stat extras as QuintState: SlotOne is the id and key, SlotTwo the person id,
    ''' SlotThree the skill category, SlotFour the total gain added on top of CalcPersonStat
    ''' results, and SlotFive the number of rolls made.
    ''' </summary>
    Private extraStats As New Collection

    ''' <summary>
    ''' MapScreen's exploration speed setting, 0 to 4 (the index of the chosen speed button).
    ''' </summary>
    Public Property PrimaryResource As Integer
        Get
            ' The counter starts at 0 in the constructor and at 2 after ClearAll; Serialize stores
            ' it as section 4.
            PrimaryResource = CInt(Me.primaryCounter.GetValue())
        End Get
        Set(ByVal value As Integer)
            Me.primaryCounter.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' MapScreen's battle speed setting, 0 to 4, used like PrimaryResource.
    ''' </summary>
    Public Property SecondaryResource As Integer
        Get
            ' Stored as section 5 of the save string; like PrimaryResource it reads 2 after
            ' ClearAll when no saved value follows.
            SecondaryResource = CInt(Me.secondaryCounter.GetValue())
        End Get
        Set(ByVal value As Integer)
            Me.secondaryCounter.SetValue(value)
        End Set
    End Property

    Private returnedUnitCount As Integer

    ''' <summary>
    ''' Default indexer over the twenty statistic counters. Indexes of 20 or more read as 0 and
    ''' writes to them are ignored, so StatKey values past the array are dropped rather than stored.
    ''' </summary>
    Default Public Property StatValue(ByVal index As Integer) As Integer
        Get
            StatValue = 0
            If index < 20 Then StatValue = CInt(Me.statCounters(index).GetValue())
        End Get
        Set(ByVal value As Integer)
            If index < 20 Then Me.statCounters(index).SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Raises one counter by amount through Increment. AddParameter routes every accumulated
    ''' statistic through here, such as RestActionPoints from resting units and FormationCount from
    ''' recruiting.
    ''' </summary>
    Public Sub AddStatValue(ByVal index As Integer, ByVal amount As Integer)
        If index < 20 Then Me.statCounters(index).Increment(amount)
    End Sub

    ''' <summary>
    ''' Lowers the indexed counter by amount through Decrement; indexes of 20 or more are ignored
    ''' like in AddStatValue.
    ''' </summary>
    Public Sub AddStatRate(ByVal index As Integer, ByVal amount As Integer)
        If index < 20 Then Me.statCounters(index).Decrement(amount)
    End Sub

    ''' <summary>
    ''' Creates the 22 bounded counters with the fixed key string and a start of 0; the collections
    ''' are already created at their declarations. The constructor does not call ClearAll, so
    ''' PrimaryResource and SecondaryResource read 0 until RefreshFromMasterData or Deserialize
    ''' runs.
    ''' </summary>
    Public Sub New()
        Me.primaryCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.secondaryCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(0) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(1) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(2) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(3) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(4) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(5) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(6) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(7) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(8) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(9) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(10) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(11) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(12) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(13) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(14) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(15) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(16) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(17) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(18) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
        Me.statCounters(19) = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
    End Sub

    ''' <summary>
    ''' Empties every list and resets all counters, statistics to 0 and the two resource counters to
    ''' 2. It does not touch activeUnitId; ApplyTurnEnd is where that is cleared.
    ''' </summary>
    Private Sub ClearAll()
        Me.units.Clear()
        Me.lines.Clear()
        Me.members.Clear()
        Me.equipments.Clear()
        ' 2 is the value both resource counters take when a save has no sections 4 and 5 to
        ' overwrite them.
        Me.primaryCounter.SetValue(2)
        Me.secondaryCounter.SetValue(2)
        Me.treasures.Clear()
        Me.unlocked.Clear()
        Me.catalogEntries.Clear()
        Me.skills.Clear()
        Me.statCounters(0).SetValue(0)
        Me.statCounters(1).SetValue(0)
        Me.statCounters(2).SetValue(0)
        Me.statCounters(3).SetValue(0)
        Me.statCounters(4).SetValue(0)
        Me.statCounters(5).SetValue(0)
        Me.statCounters(6).SetValue(0)
        Me.statCounters(7).SetValue(0)
        Me.statCounters(8).SetValue(0)
        Me.statCounters(9).SetValue(0)
        Me.statCounters(10).SetValue(0)
        Me.statCounters(11).SetValue(0)
        Me.statCounters(12).SetValue(0)
        Me.statCounters(13).SetValue(0)
        Me.statCounters(14).SetValue(0)
        Me.statCounters(15).SetValue(0)
        Me.statCounters(16).SetValue(0)
        Me.statCounters(17).SetValue(0)
        Me.statCounters(18).SetValue(0)
        Me.statCounters(19).SetValue(0)
        Me.extraStats.Clear()
    End Sub

    ''' <summary>
    ''' Produces 31 sections joined by "/": 0 units, 1 lines, 2 members, 3 equipments, 4 and 5 the
    ''' resource counters, 6 treasures, 7 unlocked combos, 8 catalog, 9 skills, 10 to 29 the
    ''' statistics and 30 the stat extras. Inside a list section each record's own string is
    ''' followed by ":" and the last separator is trimmed. Deserialize reads the same positions, so
    ''' a new section belongs at the end of both, and no record string may contain "/" or ":".
    ''' </summary>
    Public Function Serialize() As String
        ' Upper bound 30 gives 31 slots, one per section. Two units, for example, end up as
        ' "u1:u2", where u1 and u2 are their ToDelimitedString results.
        Dim parts(30) As String
        For Each unit As SettingsRecord In Me.units
            parts(0) = parts(0) & unit.ToDelimitedString() & ":"
        Next
        ' Drops the trailing ":" the loop leaves after the last record.
        parts(0) = MiscTools.RemoveLastChar(parts(0))
        For Each formation As ThreeCounterSet In Me.lines
            parts(1) = parts(1) & formation.Serialize() & ":"
        Next
        parts(1) = MiscTools.RemoveLastChar(parts(1))
        For Each member As ProgressData In Me.members
            parts(2) = parts(2) & member.ToSaveString() & ":"
        Next
        parts(2) = MiscTools.RemoveLastChar(parts(2))
        For Each equipment As ExtendedRecord In Me.equipments
            parts(3) = parts(3) & equipment.ToDelimitedString() & ":"
        Next
        parts(3) = MiscTools.RemoveLastChar(parts(3))
        ' Counters are written as plain integers, which Deserialize reads back with CInt.
        parts(4) = CStr(Me.primaryCounter.GetValue())
        parts(5) = CStr(Me.secondaryCounter.GetValue())
        For Each treasure As TurnState In Me.treasures
            parts(6) = parts(6) & treasure.ToSaveString() & ":"
        Next
        parts(6) = MiscTools.RemoveLastChar(parts(6))
        For Each item As ScoreState In Me.unlocked
            parts(7) = parts(7) & item.ToSaveString() & ":"
        Next
        parts(7) = MiscTools.RemoveLastChar(parts(7))
        For Each entry As TwoCounterSet In Me.catalogEntries
            parts(8) = parts(8) & entry.Serialize() & ":"
        Next
        parts(8) = MiscTools.RemoveLastChar(parts(8))
        For Each skill As PairState In Me.skills
            parts(9) = parts(9) & skill.Serialize() & ":"
        Next
        parts(9) = MiscTools.RemoveLastChar(parts(9))
        parts(10) = CStr(Me.statCounters(0).GetValue())
        parts(11) = CStr(Me.statCounters(1).GetValue())
        parts(12) = CStr(Me.statCounters(2).GetValue())
        parts(13) = CStr(Me.statCounters(3).GetValue())
        parts(14) = CStr(Me.statCounters(4).GetValue())
        parts(15) = CStr(Me.statCounters(5).GetValue())
        parts(16) = CStr(Me.statCounters(6).GetValue())
        parts(17) = CStr(Me.statCounters(7).GetValue())
        parts(18) = CStr(Me.statCounters(8).GetValue())
        parts(19) = CStr(Me.statCounters(9).GetValue())
        parts(20) = CStr(Me.statCounters(10).GetValue())
        parts(21) = CStr(Me.statCounters(11).GetValue())
        parts(22) = CStr(Me.statCounters(12).GetValue())
        parts(23) = CStr(Me.statCounters(13).GetValue())
        parts(24) = CStr(Me.statCounters(14).GetValue())
        parts(25) = CStr(Me.statCounters(15).GetValue())
        parts(26) = CStr(Me.statCounters(16).GetValue())
        parts(27) = CStr(Me.statCounters(17).GetValue())
        parts(28) = CStr(Me.statCounters(18).GetValue())
        parts(29) = CStr(Me.statCounters(19).GetValue())
        For Each stat As QuintState In Me.extraStats
            parts(30) = parts(30) & stat.Serialize() & ":"
        Next
        parts(30) = MiscTools.RemoveLastChar(parts(30))
        ' A full state therefore has 30 slashes, giving UBound 30 after Deserialize splits it.
        Return Join(parts, "/")
    End Function

    ''' <summary>
    ''' Rebuilds all state from a Serialize string. ClearAll runs first, so any section a shorter
    ''' string lacks keeps its default: an empty list, 2 for the resource counters, 0 for
    ''' statistics. Each record is constructed from its text with the fixed key string and added
    ''' under "ID" plus its id. Two records with the same id make Collection.Add throw, and the
    ''' state is then left partly loaded.
    ''' </summary>
    Public Sub Deserialize(ByVal data As String)
        Dim sections As String() = data.Split("/"c)
        Me.ClearAll()
        Dim key As String
        Dim items As String()
        Dim index As Integer
        Dim unit As SettingsRecord
        ' The UBound check lets shorter strings load. The empty-string check matters because Split
        ' on "" returns one empty item, which would otherwise be built into a record.
        If UBound(sections) >= 0 AndAlso sections(0) <> "" Then
            items = sections(0).Split(":"c)
            For index = 0 To items.Length - 1
                key = "体験版　僕は王国行政官プラス"
                unit = New SettingsRecord(key, items(index))
                ' The key has to be "ID" & Channel0 because DismissUnit removes units by that key.
                Me.units.Add(unit, "ID" & unit.Channel0)
            Next
        End If
        If UBound(sections) >= 1 AndAlso sections(1) <> "" Then
            Dim lineItems As String() = sections(1).Split(":"c)
            Dim lineIndex As Integer
            For lineIndex = 0 To lineItems.Length - 1
                key = "体験版　僕は王国行政官プラス"
                Dim formation As New ThreeCounterSet(key, lineItems(lineIndex))
                ' Lines are keyed by person id, the same key RegisterLine uses, so later
                ' RegisterLine calls and this load agree.
                Me.lines.Add(formation, "ID" & formation.Counter1)
            Next
        End If
        If UBound(sections) >= 2 AndAlso sections(2) <> "" Then
            Dim memberItems As String() = sections(2).Split(":"c)
            Dim memberIndex As Integer
            For memberIndex = 0 To memberItems.Length - 1
                key = "体験版　僕は王国行政官プラス"
                Dim member As New ProgressData(key, memberItems(memberIndex))
                ' Members are keyed by Population, the site id that RefreshFromMasterData also
                ' uses as key.
                Me.members.Add(member, "ID" & member.Population)
            Next
        End If
        If UBound(sections) >= 3 AndAlso sections(3) <> "" Then
            Dim equipmentItems As String() = sections(3).Split(":"c)
            Dim equipmentIndex As Integer
            For equipmentIndex = 0 To equipmentItems.Length - 1
                key = "体験版　僕は王国行政官プラス"
                Dim equipment As New ExtendedRecord(key, equipmentItems(equipmentIndex))
                ' Equipment is keyed by Gain, the unique id CreateEquipment assigns.
                Me.equipments.Add(equipment, "ID" & equipment.Gain)
            Next
        End If
        ' The numeric sections have no empty-string test; Serialize always writes a number into
        ' them.
        If UBound(sections) >= 4 Then Me.primaryCounter.SetValue(CInt(sections(4)))
        If UBound(sections) >= 5 Then Me.secondaryCounter.SetValue(CInt(sections(5)))
        If UBound(sections) >= 6 AndAlso sections(6) <> "" Then
            Dim treasureItems As String() = sections(6).Split(":"c)
            Dim treasureIndex As Integer
            For treasureIndex = 0 To treasureItems.Length - 1
                key = "体験版　僕は王国行政官プラス"
                Dim treasure As New TurnState(key, treasureItems(treasureIndex))
                ' Treasures are keyed by TurnCount, the treasure id, matching CollectTreasure.
                Me.treasures.Add(treasure, "ID" & treasure.TurnCount)
            Next
        End If
        If UBound(sections) >= 7 AndAlso sections(7) <> "" Then
            Dim unlockedItems As String() = sections(7).Split(":"c)
            Dim unlockedIndex As Integer
            For unlockedIndex = 0 To unlockedItems.Length - 1
                key = "体験版　僕は王国行政官プラス"
                Dim item As New ScoreState(key, unlockedItems(unlockedIndex))
                ' Unlocked combos are keyed by Score, the combo id, matching AddUnlockedId.
                Me.unlocked.Add(item, "ID" & item.Score)
            Next
        End If
        If UBound(sections) >= 8 AndAlso sections(8) <> "" Then
            Dim catalogItems As String() = sections(8).Split(":"c)
            Dim catalogIndex As Integer
            For catalogIndex = 0 To catalogItems.Length - 1
                key = "体験版　僕は王国行政官プラス"
                Dim entry As New TwoCounterSet(key, catalogItems(catalogIndex))
                ' Catalog entries are keyed by monster id; IncrementCatalog indexes the collection
                ' by this key directly.
                Me.catalogEntries.Add(entry, "ID" & entry.Counter1)
            Next
        End If
        If UBound(sections) >= 9 AndAlso sections(9) <> "" Then
            Dim skillItems As String() = sections(9).Split(":"c)
            Dim skillIndex As Integer
            For skillIndex = 0 To skillItems.Length - 1
                key = "体験版　僕は王国行政官プラス"
                Dim skill As New PairState(key, skillItems(skillIndex))
                ' Skills are keyed by skill value; GetSkillCount and IncrementSkill index the
                ' collection by "ID" & CInt(skill).
                Me.skills.Add(skill, "ID" & skill.First)
            Next
        End If
        ' Statistic sections map in order: section 10 + i fills counter i, mirroring Serialize.
        If UBound(sections) >= 10 Then Me.statCounters(0).SetValue(CInt(sections(10)))
        If UBound(sections) >= 11 Then Me.statCounters(1).SetValue(CInt(sections(11)))
        If UBound(sections) >= 12 Then Me.statCounters(2).SetValue(CInt(sections(12)))
        If UBound(sections) >= 13 Then Me.statCounters(3).SetValue(CInt(sections(13)))
        If UBound(sections) >= 14 Then Me.statCounters(4).SetValue(CInt(sections(14)))
        If UBound(sections) >= 15 Then Me.statCounters(5).SetValue(CInt(sections(15)))
        If UBound(sections) >= 16 Then Me.statCounters(6).SetValue(CInt(sections(16)))
        If UBound(sections) >= 17 Then Me.statCounters(7).SetValue(CInt(sections(17)))
        If UBound(sections) >= 18 Then Me.statCounters(8).SetValue(CInt(sections(18)))
        If UBound(sections) >= 19 Then Me.statCounters(9).SetValue(CInt(sections(19)))
        If UBound(sections) >= 20 Then Me.statCounters(10).SetValue(CInt(sections(20)))
        If UBound(sections) >= 21 Then Me.statCounters(11).SetValue(CInt(sections(21)))
        If UBound(sections) >= 22 Then Me.statCounters(12).SetValue(CInt(sections(22)))
        If UBound(sections) >= 23 Then Me.statCounters(13).SetValue(CInt(sections(23)))
        If UBound(sections) >= 24 Then Me.statCounters(14).SetValue(CInt(sections(24)))
        If UBound(sections) >= 25 Then Me.statCounters(15).SetValue(CInt(sections(25)))
        If UBound(sections) >= 26 Then Me.statCounters(16).SetValue(CInt(sections(26)))
        If UBound(sections) >= 27 Then Me.statCounters(17).SetValue(CInt(sections(27)))
        If UBound(sections) >= 28 Then Me.statCounters(18).SetValue(CInt(sections(28)))
        If UBound(sections) >= 29 Then Me.statCounters(19).SetValue(CInt(sections(29)))
        If UBound(sections) >= 30 AndAlso sections(30) <> "" Then
            Dim statItems As String() = sections(30).Split(":"c)
            Dim statIndex As Integer
            For statIndex = 0 To statItems.Length - 1
                key = "体験版　僕は王国行政官プラス"
                Dim stat As New QuintState(key, statItems(statIndex))
                ' Stat extras are keyed by SlotOne, the id AddExtraStat picks.
                Me.extraStats.Add(stat, "ID" & stat.SlotOne)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Picks the next unit that can act after the current one in collection order, makes it current
    ''' and returns its plot row, with the column in the ByRef argument. A unit can act in state 1
    ''' with Channel4 above 0. With eligible ids 3, 5 and 8 and current 5 it picks 8; with current 8
    ''' nothing follows, so it wraps to 3. With no eligible unit it returns row 0 and column 0 and
    ''' leaves the current id as it was.
    ''' </summary>
    Public Function SelectActiveUnit(ByRef column As Integer) As Integer
        Dim row As Integer = 0
        Dim activeCount As Integer = 0
        ' column is cleared first so a caller sees 0 when no unit is found.
        column = 0
        Dim firstId As Integer = 0
        For Each unit As SettingsRecord In Me.units
            If unit.Channel11 = 1 AndAlso unit.Channel4 > 0 Then
                activeCount += 1
                ' Unit ids start at 1 from FindFreeUnitId, so 0 serves as "none yet".
                If firstId = 0 Then firstId = unit.Channel0
            End If
        Next
        If activeCount > 0 Then
            Dim passedCurrent As Boolean = False
            Dim nextId As Integer = 0
            For Each unit As SettingsRecord In Me.units
                If unit.Channel11 = 1 AndAlso unit.Channel4 > 0 Then
                    ' With no current unit the first eligible unit is chosen at once.
                    If Me.activeUnitId = 0 Then
                        nextId = unit.Channel0
                        Exit For
                    End If
                    ' If the current id is not among the eligible units, because its state changed
                    ' or its Channel4 fell to 0, passedCurrent never becomes true and the fallback
                    ' below picks the first eligible unit.
                    If unit.Channel0 = Me.activeUnitId Then
                        passedCurrent = True
                    ElseIf passedCurrent = True Then
                        nextId = unit.Channel0
                        Exit For
                    End If
                End If
            Next
            ' Covers both the wrap-around and the lone-unit case: when the current unit is the
            ' only eligible one, it is chosen again.
            If nextId = 0 AndAlso firstId > 0 Then nextId = firstId
            If nextId > 0 Then
                Dim positionRow As Integer = 0
                Dim positionColumn As Integer = 0
                ' The position comes from the plot that holds the unit id; RecruitUnitToGroup
                ' stored the id there with SetPlotLevel.
                [Shared].Kingdom.FindPlotCoordinates(nextId, positionRow, positionColumn)
                Me.activeUnitId = nextId
                row = positionRow
                column = positionColumn
            End If
        End If
        Return row
    End Function

    ''' <summary>
    ''' Id of the unit the map treats as current, with 0 for none. ApplyTurnEnd clears it and
    ''' RecruitUnitToGroup sets it to each new unit.
    ''' </summary>
    Private activeUnitId As Integer
    Public ReadOnly Property CurrentUnitId() As Integer
        Get
            Return Me.activeUnitId
        End Get
    End Property
    Public Sub SetCurrentUnitId(ByVal unitId As Integer)
        Me.activeUnitId = unitId
    End Sub

    ''' <summary>
    ''' Returns the plot column of the first eligible unit, in collection order, whose plot lies on
    ''' the given row, or 0 when none does. Eligibility is the same state 1 and positive Channel4
    ''' test SelectActiveUnit uses.
    ''' </summary>
    Public Function GetUnitIdByLine(ByVal row As Integer) As Integer
        Dim column As Integer = 0
        For Each unit As SettingsRecord In Me.units
            If unit.Channel11 = 1 AndAlso unit.Channel4 > 0 Then
                Dim positionRow, positionColumn As Integer
                [Shared].Kingdom.FindPlotCoordinates(unit.Channel0, positionRow, positionColumn)
                If row = positionRow Then
                    column = positionColumn
                    Exit For
                End If
            End If
        Next
        Return column
    End Function

    ''' <summary>
    ''' Starts a new state from master data. It clears everything, then registers a line per person
    ''' from GetArmors and creates a member per site from GetTerrains. Members are keyed by site
    ''' Value1, so two sites sharing that value would make Collection.Add throw.
    ''' </summary>
    Public Sub RefreshFromMasterData()
        Me.ClearAll()
        Dim personList As Collection = [Shared].Events.GetArmors()
        For Each person As NamedScoreRecord In personList
            ' RegisterLine skips persons already present, so a person listed twice still gets a
            ' single line.
            Me.RegisterLine(person.ScoreValue1)
        Next
        Dim siteList As Collection = [Shared].Events.GetTerrains()
        For Each site As SextetNamedRecord In siteList
            Dim member As New ProgressData("体験版　僕は王国行政官プラス")
            ' Value3 is the field GetMemberIdsOfGroup matches as a group id and GetGroupCapacity
            ' looks up as an area; here it becomes Gold, which BuildMemberReport passes to
            ' GetRegionLabel. Value5 is the Reserve maximum that RecoverAfterBattle and
            ' ResetMemberRanks refill to.
            member.Population = site.Value1
            member.Gold = site.Value3
            member.Reserve = site.Value5
            Me.members.Add(member, "ID" & site.Value1)
        Next
    End Sub

    ''' <summary>
    ''' Settles the end of a turn in five passes: food use, removal of returning units, recovery
    ''' into each unit's equipment, at most one level-up per line, and checks for newly earned
    ''' skills. Later passes see earlier results, so a unit removed in the second pass gets no
    ''' recovery. The line and skill passes each add per-item text entries and one summary entry to
    ''' messages.
    ''' </summary>
    Public Sub ApplyTurnEnd(ByRef messages As Collection)
        Dim row As Integer
        Dim column As Integer
        ' Clearing the current unit makes the next SelectActiveUnit start from the first eligible
        ' unit.
        Me.returnedUnitCount = 0
        Me.activeUnitId = 0
        Dim returnedCount As Integer = 0
        For Each unit As SettingsRecord In Me.units
            ' The master person record for the unit's person id; its ScoreValue2 is the slot count
            ' that also sets how many equipment entries the unit has.
            Dim person As NamedScoreRecord = [Shared].Events.FindWeapon(unit.Channel1)
            Dim state As Integer = unit.Channel11
            ' Food per turn is the person's ScoreValue2 plus one, less the FoodConsumptionDown skills
            ' in the unit's slots, and never below 1. For ScoreValue2 3 with FoodPreservation
            ' equipped: 3 + 1 - 2 = 2.
            Dim foodNeeded As Integer = person.ScoreValue2 + 1 - Me.CalcEquipmentBonus(unit.Channel0, LabelTables.Trait.FoodConsumptionDown)
            If foodNeeded < 1 Then foodNeeded = 1
            ' State 2 units skip shortfall accounting: they always take the decrement branch and
            ' have their shortfall cleared. Example: a state 1 unit with Channel5 1 and foodNeeded
            ' 3 adds 2 to Channel17 and is left with empty Channel5; with Channel5 5 it keeps 2
            ' and Channel17 returns to 0.
            If state <> 2 AndAlso unit.Channel5 < foodNeeded Then
                unit.Channel17 += (foodNeeded - unit.Channel5)
                unit.Channel5 = 0
            Else
                unit.DecrementChannel5(foodNeeded)
                unit.Channel17 = 0
            End If
        Next
        If Me.units.Count > 0 Then
            ' Walks the 1-based Collection backwards so removing item counter does not shift the
            ' items still to be visited.
            For counter As Integer = Me.units.Count To 1 Step -1
                Dim unit As SettingsRecord = CType(Me.units(counter), SettingsRecord)
                Dim state As Integer = unit.Channel11
                Dim isReturning As Boolean = False
                ' State 2 returns unconditionally. Any other unit with a shortfall returns when
                ' Channel17 is at least a draw from NextRandom(0, 12), so larger shortfalls make a
                ' return more likely.
                If state = 2 Then
                    isReturning = True
                ElseIf unit.Channel17 > 0 AndAlso unit.Channel17 >= MiscTools.NextRandom(0, 12) Then
                    isReturning = True
                End If
                If isReturning Then
                    ' The returning unit's Channel16 is added both to the player's materials and
                    ' to the player's artisans.
                    [Shared].Player.AddMaterials(unit.Channel16)
                    [Shared].Player.AddArtisans(unit.Channel16)
                    [Shared].Kingdom.FindPlotCoordinates(unit.Channel0, row, column)
                    ' Level 0 clears the plot that RecruitUnitToGroup set to the unit id.
                    [Shared].Kingdom.SetPlotLevel(row, column, 0)
                    ' Equipment is removed before the unit so no entry is left with the removed
                    ' unit's id as Revision.
                    Me.RemoveEquipmentsOf(unit.Channel0)
                    Me.units.Remove(counter)
                    returnedCount += 1
                End If
            Next
        End If
        [Shared].AddTextEntry(messages, "returnunit", returnedCount, returnedCount & "体のユニットが帰還しました", False, 0, "ffffff")
        For Each unit As SettingsRecord In Me.units
            Dim state As Integer = unit.Channel11
            ' Base recovery is twice Channel4. A resting unit (state 3) gets six times
            ' Channel4, scaled by 1 plus the RecoveryUp bonus over 10. With Channel4 5 and
            ' Endurance (bonus 2): 30 × 1.2 = 36, and Fix drops any fraction.
            Dim recovery As Integer = unit.Channel4 * 2
            If state = 3 Then
                recovery = unit.Channel4 * 6
                Dim rate As Double = 1 + (Me.CalcEquipmentBonus(unit.Channel0, LabelTables.Trait.RecoveryUp) / 10)
                recovery = CInt(Fix(recovery * rate))
                ' RestActionPoints grows by Channel4 for each resting unit. This is the stat that
                ' Endurance and Survival test.
                Me.AddParameter(LabelTables.StatKey.RestActionPoints, unit.Channel4)
            End If
            ' A unit still carrying a shortfall recovers nothing, whichever rate applied above.
            If unit.Channel17 > 0 Then
                recovery = 0
            End If
            ' Recovery goes to every equipment entry of the unit, each capped at its own Balance.
            ' A unit with three slots therefore gets the full amount in each slot; Offset 90,
            ' Balance 100 and recovery 36 end at 100.
            For Each equipment As ExtendedRecord In Me.equipments
                If equipment.Revision = unit.Channel0 Then
                    equipment.IncrementOffset(recovery)
                    If equipment.Balance < equipment.Offset Then equipment.Offset = equipment.Balance
                End If
            Next
        Next
        Dim levelUpCount As Integer = 0
        For Each formation As ThreeCounterSet In Me.lines
            Dim person As NamedScoreRecord = [Shared].Events.FindWeapon(formation.Counter1)
            ' One level per line per turn at most, and surplus experience stays in Counter3 for
            ' later turns. Level 10 is the cap, since GetExpRequired returns 0 past level 9.
            ' Example: level 2 at rank 3 needs 40 × 3 = 120, so 130 experience leaves 10 and
            ' reaches level 3.
            If formation.Counter2 < 10 AndAlso formation.Counter3 >= GetExpRequired(formation.Counter2, person.ScoreValue18) Then
                formation.DecreaseCounter3(GetExpRequired(formation.Counter2, person.ScoreValue18))
                formation.IncreaseCounter2(1)
                levelUpCount += 1
                ' Per-level messages get numbered keys; the summary entry after the loop uses the
                ' bare key with the total.
                [Shared].AddTextEntry(messages, "linelvup" & levelUpCount, levelUpCount, person.Label & "がLv" & formation.Counter2 & "になりました", False, 0, "ffffff")
            End If
        Next
        [Shared].AddTextEntry(messages, "linelvup", levelUpCount, "陣形がレベルアップしています", True, 0, "00ffff")
        ' GetChapters supplies the unit skill list. Only skills not yet learned are tested, and
        ' each case reads statistics, slot counts from GetSkillCount, or player and kingdom
        ' totals.
        Dim skillList As Collection = [Shared].Events.GetChapters()
        '報酬メッセージを出していく
        Dim acquiredCount As Integer = 0
        For Each skill As LabeledPairRecord In skillList
            If Me.HasSkill(skill.FirstValue) = False Then
                Dim granted As Boolean = False
                ' Tiered skills need a higher threshold and the lower tier slotted a number of
                ' times. For example, DefenseBoostPlus needs DamageTaken 25000 and DefenseBoost
                ' slotted 50 times. A skill with no case here is never granted by this method.
                Select Case CType(skill.FirstValue, LabelTables.Skill)
                    Case LabelTables.Skill.DefenseBoost
                        If Me.GetParameter(LabelTables.StatKey.DamageTaken) >= 5000 Then granted = True
                    Case LabelTables.Skill.DefenseBoostPlus
                        If Me.GetSkillCount(LabelTables.Skill.DefenseBoost) >= 50 AndAlso Me.GetParameter(LabelTables.StatKey.DamageTaken) >= 25000 Then
                            granted = True
                        End If
                    Case LabelTables.Skill.DefenseBoostPlusPlus
                        If Me.GetSkillCount(LabelTables.Skill.DefenseBoostPlus) >= 100 AndAlso Me.GetParameter(LabelTables.StatKey.DamageTaken) >= 100000 Then
                            granted = True
                        End If
                    Case LabelTables.Skill.Dash
                        If Me.GetParameter(LabelTables.StatKey.TotalMoveActionPoints) >= 500 Then granted = True
                    Case LabelTables.Skill.Concealment
                        If Me.GetParameter(LabelTables.StatKey.RecruitedExploration) >= 500 Then granted = True
                    Case LabelTables.Skill.PresenceCut
                        If Me.GetSkillCount(LabelTables.Skill.Concealment) >= 50 AndAlso Me.GetParameter(LabelTables.StatKey.RecruitedExploration) >= 4000 Then
                            granted = True
                        End If
                    Case LabelTables.Skill.Vigilance
                        If Me.GetParameter(LabelTables.StatKey.SneakAttack) >= 50 Then granted = True
                    Case LabelTables.Skill.DangerSense
                        If Me.GetSkillCount(LabelTables.Skill.Vigilance) >= 50 AndAlso Me.GetParameter(LabelTables.StatKey.SneakAttack) >= 200 Then
                            granted = True
                        End If
                    Case LabelTables.Skill.AttackBoost
                        If Me.GetParameter(LabelTables.StatKey.DamageDealt) >= 10000 Then granted = True
                    Case LabelTables.Skill.AttackBoostPlus
                        If Me.GetSkillCount(LabelTables.Skill.AttackBoost) >= 50 AndAlso Me.GetParameter(LabelTables.StatKey.DamageDealt) >= 50000 Then granted = True
                    Case LabelTables.Skill.AttackBoostPlusPlus
                        If Me.GetSkillCount(LabelTables.Skill.AttackBoostPlus) >= 100 AndAlso Me.GetParameter(LabelTables.StatKey.DamageDealt) >= 200000 Then granted = True
                    Case LabelTables.Skill.Luck
                        ' Each Luck tier fetches the person list again and checks every person up
                        ' to a rank against a minimum line level.
                        Dim personList As Collection = [Shared].Events.GetArmors()
                        Dim allTrained As Boolean = True
                        For Each person As NamedScoreRecord In personList
                            ' Luck needs every person of rank 2 or lower to have line level 2
                            ' or more. An empty person list grants it.
                            If person.ScoreValue18 <= 2 AndAlso Me.GetLineLevel(person.ScoreValue1) < 2 Then
                                allTrained = False
                                Exit For
                            End If
                        Next
                        granted = allTrained
                    Case LabelTables.Skill.LuckPlus
                        Dim personList As Collection = [Shared].Events.GetArmors()
                        Dim allTrained As Boolean = True
                        For Each person As NamedScoreRecord In personList
                            ' LuckPlus raises the bar to rank 3 or lower at level 4, and also
                            ' needs Luck slotted 50 times.
                            If person.ScoreValue18 <= 3 AndAlso Me.GetLineLevel(person.ScoreValue1) < 4 Then
                                allTrained = False
                                Exit For
                            End If
                        Next
                        ' granted starts False, so the nested Ifs require both the Luck slot count
                        ' and the line levels.
                        If Me.GetSkillCount(LabelTables.Skill.Luck) >= 50 Then
                            If allTrained Then
                                granted = allTrained
                            End If
                        End If
                    Case LabelTables.Skill.LuckPlusPlus
                        Dim personList As Collection = [Shared].Events.GetArmors()
                        Dim allTrained As Boolean = True
                        For Each person As NamedScoreRecord In personList
                            If person.ScoreValue18 <= 4 AndAlso Me.GetLineLevel(person.ScoreValue1) < 6 Then
                                allTrained = False
                                Exit For
                            End If
                        Next
                        If Me.GetSkillCount(LabelTables.Skill.LuckPlus) >= 100 Then
                            If allTrained Then
                                granted = allTrained
                            End If
                        End If
                    Case LabelTables.Skill.Onslaught
                        If Me.GetSkillCount(LabelTables.Skill.Ambush) >= 50 AndAlso Me.GetParameter(LabelTables.StatKey.Ambush) >= 250 Then granted = True
                    Case LabelTables.Skill.Ambush
                        If Me.GetParameter(LabelTables.StatKey.Ambush) >= 50 Then granted = True
                    Case LabelTables.Skill.LabyrinthLore
                        ' SumInjuredMembers totals Morale over all members, the count of Wood
                        ' thresholds crossed in TryGainMemberExp.
                        If Me.CountCollectedTreasures() >= 3 AndAlso Me.SumInjuredMembers() >= 20 Then granted = True
                    Case LabelTables.Skill.LabyrinthThinking
                        If Me.GetSkillCount(LabelTables.Skill.LabyrinthLore) >= 100 AndAlso Me.CountCollectedTreasures() >= 10 AndAlso Me.SumInjuredMembers() >= 100 Then granted = True
                    Case LabelTables.Skill.Perception
                        If Me.GetParameter(LabelTables.StatKey.BattleCount) >= 500 AndAlso Me.GetParameter(LabelTables.StatKey.FormationCount) >= 10 Then granted = True
                    Case LabelTables.Skill.Mining
                        ' Mining, Jockey and StrongMan read current player totals, not accumulated
                        ' statistics, so spending those resources can delay the grant.
                        If [Shared].Player.Artisans >= 2000 Then granted = True
                    Case LabelTables.Skill.MiningArt
                        If Me.GetSkillCount(LabelTables.Skill.Mining) >= 50 AndAlso [Shared].Player.Artisans >= 20000 Then granted = True
                    Case LabelTables.Skill.Gathering
                        If Me.GetParameter(LabelTables.StatKey.FoodGained) >= 500 Then granted = True
                    Case LabelTables.Skill.GatheringArt
                        If Me.GetSkillCount(LabelTables.Skill.Gathering) >= 50 AndAlso Me.GetParameter(LabelTables.StatKey.FoodGained) >= 2000 Then granted = True
                    Case LabelTables.Skill.Survival
                        If Me.GetSkillCount(LabelTables.Skill.Endurance) >= 100 AndAlso Me.GetParameter(LabelTables.StatKey.RestActionPoints) >= 10000 Then granted = True
                    Case LabelTables.Skill.FoodPreservation
                        If Me.GetSkillCount(LabelTables.Skill.FoodStorage) >= 100 AndAlso Me.GetParameter(LabelTables.StatKey.FoodLost) >= 3000 Then granted = True
                    Case LabelTables.Skill.Sprint
                        If Me.GetSkillCount(LabelTables.Skill.Dash) >= 50 AndAlso Me.GetParameter(LabelTables.StatKey.TotalMoveActionPoints) >= 2500 Then granted = True
                    Case LabelTables.Skill.FoodStorage
                        If Me.GetParameter(LabelTables.StatKey.FoodLost) >= 500 Then granted = True
                    Case LabelTables.Skill.Embodiment
                        If Me.GetSkillCount(LabelTables.Skill.Perception) >= 50 AndAlso Me.GetParameter(LabelTables.StatKey.BattleCount) >= 2000 AndAlso Me.GetParameter(LabelTables.StatKey.FormationCount) >= 50 Then granted = True
                    Case LabelTables.Skill.Endurance
                        If Me.GetParameter(LabelTables.StatKey.RestActionPoints) >= 1000 Then granted = True
                    Case LabelTables.Skill.HawkEye
                        ' CountFullyBuilt and CountCompletedForests come from the kingdom map, so
                        ' these grants follow map progress rather than unit actions.
                        If Me.GetSkillCount(LabelTables.Skill.Geology) >= 100 AndAlso [Shared].Kingdom.CountFullyBuilt() >= 200 Then granted = True
                    Case LabelTables.Skill.Geology
                        If [Shared].Kingdom.CountFullyBuilt() >= 50 Then granted = True
                    Case LabelTables.Skill.TrapFind
                        If Me.GetParameter(LabelTables.StatKey.TrapTriggered) >= 25 Then granted = True
                    Case LabelTables.Skill.TrapEvade
                        If Me.GetParameter(LabelTables.StatKey.TrapEvaded) >= 25 Then granted = True
                    Case LabelTables.Skill.TrapGodEvade
                        If Me.GetSkillCount(LabelTables.Skill.TrapEvade) >= 50 AndAlso Me.GetParameter(LabelTables.StatKey.TrapEvaded) >= 100 Then granted = True
                    Case LabelTables.Skill.TrapSeeThrough
                        If Me.GetSkillCount(LabelTables.Skill.TrapFind) >= 50 AndAlso Me.GetParameter(LabelTables.StatKey.TrapTriggered) >= 200 Then granted = True
                    Case LabelTables.Skill.Jockey
                        If [Shared].Player.Farmers >= 50 Then granted = True
                    Case LabelTables.Skill.GreatJockey
                        If Me.GetSkillCount(LabelTables.Skill.Jockey) >= 50 AndAlso [Shared].Player.Farmers >= 250 Then granted = True
                    Case LabelTables.Skill.ForestDweller
                        If [Shared].Kingdom.CountCompletedForests() >= 5 Then granted = True
                    Case LabelTables.Skill.Ranger
                        If Me.GetSkillCount(LabelTables.Skill.ForestDweller) >= 25 AndAlso [Shared].Kingdom.CountCompletedForests() >= 20 Then granted = True
                    Case LabelTables.Skill.Intimidate
                        If Me.SumCatalogCounts() >= 100 Then granted = True
                    Case LabelTables.Skill.Threaten
                        If Me.SumCatalogCounts() >= 500 AndAlso Me.GetSkillCount(LabelTables.Skill.Intimidate) >= 50 Then granted = True
                    Case LabelTables.Skill.Awe
                        If Me.SumCatalogCounts() >= 5000 AndAlso Me.GetSkillCount(LabelTables.Skill.Threaten) >= 50 Then granted = True
                    Case LabelTables.Skill.Dismantle
                        If Me.GetParameter(LabelTables.StatKey.FoodGained) >= 10 Then granted = True
                    Case LabelTables.Skill.DismantleMaster
                        If Me.GetParameter(LabelTables.StatKey.FoodGained) >= 50 AndAlso Me.GetSkillCount(LabelTables.Skill.Dismantle) >= 50 Then granted = True
                    Case LabelTables.Skill.Skinning
                        If Me.GetParameter(LabelTables.StatKey.BattleCount) >= 100 Then granted = True
                    Case LabelTables.Skill.SkinningMaster
                        If Me.GetParameter(LabelTables.StatKey.BattleCount) >= 400 AndAlso Me.GetSkillCount(LabelTables.Skill.Skinning) >= 50 Then granted = True
                    Case LabelTables.Skill.CriticalStrike
                        If Me.GetParameter(LabelTables.StatKey.Ambush) >= 250 AndAlso Me.GetParameter(LabelTables.StatKey.CriticalHits) >= 20 Then granted = True
                    Case LabelTables.Skill.AssassinArt
                        If Me.GetSkillCount(LabelTables.Skill.CriticalStrike) >= 50 AndAlso Me.GetParameter(LabelTables.StatKey.Ambush) >= 1000 AndAlso Me.GetParameter(LabelTables.StatKey.CriticalHits) >= 100 Then granted = True
                    Case LabelTables.Skill.Focus
                        ' Focus needs level 2 in any one of the three training buildings, taken as
                        ' each type's highest built level.
                        If [Shared].Population.GetMaxLevel(LabelTables.BuildingType.SwordDojo) >= 2 OrElse [Shared].Population.GetMaxLevel(LabelTables.BuildingType.SpearDojo) >= 2 OrElse [Shared].Population.GetMaxLevel(LabelTables.BuildingType.ArcheryRange) >= 2 Then granted = True
                    Case LabelTables.Skill.MentalUnity
                        If Me.GetSkillCount(LabelTables.Skill.Focus) >= 50 Then
                            If [Shared].Population.GetMaxLevel(LabelTables.BuildingType.SwordDojo) >= 4 OrElse [Shared].Population.GetMaxLevel(LabelTables.BuildingType.SpearDojo) >= 4 OrElse [Shared].Population.GetMaxLevel(LabelTables.BuildingType.ArcheryRange) >= 4 Then
                                granted = True
                            End If
                        End If
                    Case LabelTables.Skill.StrongMan
                        If [Shared].Player.Materials >= 32 Then granted = True
                    Case LabelTables.Skill.GreatStrength
                        If Me.GetSkillCount(LabelTables.Skill.StrongMan) >= 50 AndAlso [Shared].Player.Materials >= 160 Then granted = True
                End Select
                If granted = True Then
                    ' AddSkill records no slot count; tiers that need this skill's count must wait
                    ' for SetUnitSkillSlot calls.
                    Me.AddSkill(skill.FirstValue)
                    acquiredCount += 1
                    [Shared].AddTextEntry(messages, "lineskill" & acquiredCount, acquiredCount, skill.Label & "を獲得しました", False, 0, "ffffff")
                End If
            End If
        Next
        [Shared].AddTextEntry(messages, "lineskill", acquiredCount, "ユニットスキルを" & acquiredCount & "個獲得しました", True, 0, "00ffff")
    End Sub

    ''' <summary>
    ''' Turn-start reset, run after ApplyTurnEnd. Every unit goes back to state 1 with Channel10Enabled cleared, and
    ''' Channel4 is refilled to Channel8, or to half of it by integer division while the unit
    ''' has a food shortfall. Only units without a shortfall add one experience to their
    ''' person's line.
    ''' </summary>
    Public Sub RecoverAfterBattle(ByRef messages As Collection)
        For Each unit As SettingsRecord In Me.units
            unit.Channel10Enabled = False
            unit.Channel11 = 1
            unit.Channel4 = unit.Channel8
            If unit.Channel17 > 0 Then
                unit.Channel4 = unit.Channel8 \ 2
            Else
                ' Lines are matched by person id. The experience point added here is what the next
                ' ApplyTurnEnd can spend on a level.
                For Each formation As ThreeCounterSet In Me.lines
                    If formation.Counter1 = unit.Channel1 Then formation.IncreaseCounter3(1)
                Next
            End If
        Next
        For Each member As ProgressData In Me.members
            Dim site As SextetNamedRecord = [Shared].Events.FindTerrain(member.Population)
            ' Reserve is compared with the site maximum before the random amount is added.
            If member.Reserve < site.Value5 Then member.Reserve += MiscTools.NextRandom(1, 3)
        Next
    End Sub

    Public Function GetReserved() As Integer
        Dim result As Integer = 0
        Return result
    End Function

    '開いているユニットIDを見る
    Private Function FindFreeUnitId() As Integer
        Dim result As Integer = 0
        Dim candidate As Integer = 1
        Do
            Dim isUsed As Boolean = False
            For Each unit As SettingsRecord In Me.units
                If unit.Channel0 = candidate Then
                    isUsed = True
                    Exit For
                End If
            Next
            If isUsed = False Then
                result = candidate
                Exit Do
            End If
            candidate += 1
            If candidate > 1000 Then Exit Do
        Loop
        Return result
    End Function
    '雇用にはいくら掛るかを見る
    Public Function GetUnitCapacity(ByVal personId As Integer) As Integer
        Dim capacity As Integer = 0
        Try
            capacity = [Shared].Events.FindWeapon(personId).ScoreValue2 * 50
        Catch ex As Exception

        End Try
        Return capacity
    End Function

    ''' <summary>
    ''' Creates a unit for a person and charges the player funds by the person's ScoreValue11 and
    ''' food by the unit's starting food. Stats come from CalcPersonStat at the person's current
    ''' line level plus rolled extras, and exploration also adds completed combo bonuses. It then
    ''' creates one equipment per slot, numbers them by grid position and stores the unit.
    ''' RecruitUnit does not place the unit on the map; RecruitUnitToGroup does that.
    ''' </summary>
    Public Function RecruitUnit(ByVal personId As Integer) As Integer
        Dim newId As Integer
        Dim unit As New SettingsRecord("体験版　僕は王国行政官プラス")
        Dim level As Integer = Me.GetLineLevel(personId)
        Dim person As NamedScoreRecord = [Shared].Events.FindWeapon(personId)
        [Shared].Player.SpendFunds(person.ScoreValue11)
        With unit
            ' The id is picked first because each equipment created below records it as Revision.
            .Channel0 = Me.FindFreeUnitId()
            .Channel1 = personId
            .Channel18 = level
            .Channel5 = Me.CalcPersonStat(personId, LabelTables.SkillCategory.Food, level) + Me.GetExtraStat(personId, LabelTables.SkillCategory.Food)
            ' Channel9 keeps the starting food, and Channel8 below keeps the starting Channel4
            ' that RecoverAfterBattle refills to.
            .Channel9 = .Channel5
            [Shared].Player.RemoveFood(.Channel9)
            .Channel4 = Me.CalcPersonStat(personId, LabelTables.SkillCategory.Action, level) + Me.GetExtraStat(personId, LabelTables.SkillCategory.Action)
            .Channel8 = .Channel4
            .Channel6 = Me.CalcPersonStat(personId, LabelTables.SkillCategory.Exploration, level) + Me.SumTreasureBonus(LabelTables.PolicyBonus.ExploreUp) + Me.GetExtraStat(personId, LabelTables.SkillCategory.Exploration)
            .Channel7 = Me.CalcPersonStat(personId, LabelTables.SkillCategory.Stealth, level) + Me.GetExtraStat(personId, LabelTables.SkillCategory.Stealth)
            .Channel11 = 1
            ' RecruitedExploration accumulates each recruit's exploration value and gates
            ' Concealment and PresenceCut.
            Me.AddParameter(LabelTables.StatKey.RecruitedExploration, .Channel6)
        End With
        ' One equipment per slot, numbered from 1; a person with ScoreValue2 0 gets none.
        For counter As Integer = 1 To person.ScoreValue2
            Me.CreateEquipment(personId, unit.Channel0, counter)
        Next
        Dim order As Integer = 0
        Dim column As Integer = 0
        ' Numbers the unit's equipment column by column over a 5 × 5 grid, with Mid as column and
        ' Bass as row, both 0 to 4. Entries at column 0 row 1 and column 2 row 0 get Pan 0 and 1.
        ' Only the first entry found in a cell is numbered, and entries outside the grid keep the
        ' Pan they had.
        Do
            Dim row As Integer = 0
            Do
                For Each equipment As ExtendedRecord In Me.equipments
                    If equipment.Revision = unit.Channel0 AndAlso equipment.Mid = column AndAlso equipment.Bass = row Then
                        equipment.Pan = order
                        order += 1
                        Exit For
                    End If
                Next
                row += 1
                If row > 4 Then Exit Do
            Loop
            column += 1
            If column > 4 Then Exit Do
        Loop
        ' The unit is stored only after its equipment exists, under "ID" & Channel0 so DismissUnit
        ' can remove it by key.
        Me.units.Add(unit, "ID" & unit.Channel0)
        newId = unit.Channel0
        Me.AddParameter(LabelTables.StatKey.FormationCount, 1)
        Return newId
    End Function
    '雇用を解除する
    Public Sub DismissUnit(ByVal unitId As Integer)
        Try
            Me.RemoveEquipmentsOf(unitId)
            Me.units.Remove("ID" & unitId)
        Catch ex As Exception
            MiscTools.LogValues(CStr(unitId), "", "", "", False, True)
        End Try
    End Sub

    ''' <summary>
    ''' Collects a unit's equipment keyed by slot number (Checksum), so a caller can fetch slot n as
    ''' "ID" &amp; n.
    ''' </summary>
    Public Function GetUnitsByGroup(ByVal unitId As Integer) As Collection
        Dim result As New Collection
        For Each equipment As ExtendedRecord In Me.equipments
            With equipment
                If .Revision = unitId Then
                    result.Add(equipment, "ID" & .Checksum)
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns the slot count (ScoreValue2) of the unit's person; the Channel1 &gt; 0 test keeps
    ''' FindWeapon from being called for a record without a person.
    ''' </summary>
    Public Function GetUnitLevel(ByVal unitId As Integer) As Integer
        Dim level As Integer = 0
        Dim unit As SettingsRecord = Me.FindUnit(unitId)
        If unit.Channel1 > 0 Then
            level = [Shared].Events.FindWeapon(unit.Channel1).ScoreValue2
        End If
        Return level
    End Function
    ''' <summary>
    ''' Builds one equipment record for a unit slot. strength is the person's combat stat at line
    ''' level plus the player's progress level and the rolled combat extra; Balance is ten times
    ''' that and starts full. Indexer entries 0 to GetSetting58 take strength, index 4 is then fixed
    ''' at 80, and a line level above 0 adds random growth to indexes 0, 1 and 3. Master layout rows
    ''' set the grid position, effect rows adjust single stats, and combo bonuses top up indexes 0
    ''' and 1.
    ''' </summary>
    Private Sub CreateEquipment(ByVal personId As Integer, ByVal unitId As Integer, ByVal slot As Integer)
        Dim newId As Integer = 0
        Dim candidate As Integer = 1
        ' Smallest unused Gain from 1 upward, up to 10000; if all are taken newId stays 0.
        Do
            Dim isFree As Boolean = True
            For Each existing As ExtendedRecord In Me.equipments
                If existing.Gain = candidate Then
                    isFree = False
                    Exit For
                End If
            Next
            If isFree = True Then
                newId = candidate
                Exit Do
            End If
            candidate += 1
            If candidate > 10000 Then Exit Do
        Loop
        Dim equipment As New ExtendedRecord("体験版　僕は王国行政官プラス")
        Dim level As Integer = Me.GetLineLevel(personId)
        Dim person As NamedScoreRecord = [Shared].Events.FindWeapon(personId)
        Dim strength As Integer = Me.CalcPersonStat(personId, LabelTables.SkillCategory.Combat, level) + [Shared].Player.GetProgressLevel() + Me.GetExtraStat(personId, LabelTables.SkillCategory.Combat)
        Dim effectList As Collection = [Shared].Events.GetEnemies()
        Dim layoutList As Collection = [Shared].Events.GetSpells()
        With equipment
            .Gain = newId
            .Volume = slot
            .Checksum = slot
            ' strength 30, for example, gives Balance and Offset 300.
            .Balance = strength * 10
            .Offset = .Balance
            .Revision = unitId
            For counter As Integer = 0 To [Shared].Catalog.GetSetting58()
                equipment(counter) = strength
            Next
            equipment(4) = 80
            If level > 0 Then
                ' Floating division: level 5 and rank 2 give growth 0.5 × 0.4 = 0.2. A roll of 30
                ' then makes rate 0.2 × 1.5 = 0.3, and strength 30 gains Fix(9.0) = 9. Each of the
                ' three stats gets its own roll.
                Dim growth As Double = (level / 10) * (person.ScoreValue18 / 5)
                Dim rate As Double = growth * (MiscTools.NextRandom(10 + level, 40 + level) / 20)
                Dim bonus0 As Integer = CInt(Fix(strength * rate))
                equipment(0) += bonus0
                rate = growth * (MiscTools.NextRandom(10 + level, 40 + level) / 20)
                Dim bonus1 As Integer = CInt(Fix(strength * rate))
                equipment(1) += bonus1
                rate = growth * (MiscTools.NextRandom(10 + level, 40 + level) / 20)
                Dim bonus3 As Integer = CInt(Fix(strength * rate))
                equipment(3) += bonus3
            End If
            ' When several layout rows match both person and slot, the last one wins.
            For Each layout As QuintRecord In layoutList
                If layout.ValueTwo = personId AndAlso layout.ValueThree = slot Then
                    .Bass = layout.ValueFour
                    .Mid = layout.ValueFive
                End If
            Next
            ' Each matching effect row changes one stat by 5 percent with a limit of 20 through
            ' GraphicsHelpers. An effect value outside the ten listed cases falls through with the
            ' Defense increase defaults.
            For Each effectRow As QuadRecord2 In effectList
                If effectRow.ValueTwo = personId AndAlso effectRow.ValueThree = slot Then
                    Dim effect As LabelTables.StatusEffect = CType(effectRow.ValueFour, LabelTables.StatusEffect)
                    Dim statKind As LabelTables.StatKind = LabelTables.StatKind.Defense
                    Dim isIncrease As Boolean = True
                    Dim percent As Integer = 5
                    Dim limit As Integer = 20
                    Select Case effect
                        Case LabelTables.StatusEffect.DefenseUp
                            statKind = LabelTables.StatKind.Defense
                        Case LabelTables.StatusEffect.DefenseDown
                            isIncrease = False
                            statKind = LabelTables.StatKind.Defense
                        Case LabelTables.StatusEffect.SpeedUp
                            statKind = LabelTables.StatKind.Speed
                        Case LabelTables.StatusEffect.SpeedDown
                            isIncrease = False
                            statKind = LabelTables.StatKind.Speed
                        Case LabelTables.StatusEffect.AttackUp
                            statKind = LabelTables.StatKind.Attack
                        Case LabelTables.StatusEffect.AttackDown
                            isIncrease = False
                            statKind = LabelTables.StatKind.Attack
                        Case LabelTables.StatusEffect.EvasionUp
                            statKind = LabelTables.StatKind.Evasion
                        Case LabelTables.StatusEffect.EvasionDown
                            isIncrease = False
                            statKind = LabelTables.StatKind.Evasion
                        Case LabelTables.StatusEffect.AccuracyUp
                            statKind = LabelTables.StatKind.Accuracy
                        Case LabelTables.StatusEffect.AccuracyDown
                            isIncrease = False
                            statKind = LabelTables.StatKind.Accuracy
                    End Select
                    If isIncrease = True Then
                        equipment(statKind) = GraphicsHelpers.IncreaseByPercent(equipment(statKind), percent, limit, True)
                    Else
                        equipment(statKind) = GraphicsHelpers.ReduceByPercent(equipment(statKind), percent, limit, True)
                    End If
                End If
            Next
            ' Combo bonuses are read at creation time, so completing a combo later does not change
            ' equipment already made.
            equipment(0) += Me.SumTreasureBonus(LabelTables.PolicyBonus.FormationAttackUp)
            equipment(1) += Me.SumTreasureBonus(LabelTables.PolicyBonus.FormationDefenseUp)
        End With
        ' Keyed by Gain, the same key Deserialize uses.
        Me.equipments.Add(equipment, "ID" & equipment.Gain)
    End Sub

    ''' <summary>
    ''' Removes every equipment whose Revision is the unit id, walking indexes backwards so removals
    ''' do not skip entries.
    ''' </summary>
    Public Sub RemoveEquipmentsOf(ByVal unitId As Integer)
        For counter As Integer = Me.equipments.Count To 1 Step -1
            If CType(Me.equipments(counter), ExtendedRecord).Revision = unitId Then
                Me.equipments.Remove(counter)
            End If
        Next
    End Sub
    'ユニットデータを探します
    Public Function FindUnit(ByVal unitId As Integer) As SettingsRecord
        Dim result As New SettingsRecord("体験版　僕は王国行政官プラス")
        For Each unit As SettingsRecord In Me.units
            If unit.Channel0 = unitId Then
                result = unit
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Counts units not in state 2, the state ApplyTurnEnd always removes.
    ''' </summary>
    Public Function CountActiveUnits() As Integer
        Dim count As Integer = 0
        For Each unit As SettingsRecord In Me.units
            If unit.Channel11 <> 2 Then
                count += 1
            End If
        Next
        Return count
    End Function

    ''' <summary>
    ''' True when no unit outside state 2 belongs to the person. BuildSkillMenu combines it with the
    ''' FormationLimitRelease reward to hide persons already in use.
    ''' </summary>
    Public Function IsLineIdFree(ByVal personId As Integer) As Boolean
        Dim isFree As Boolean = True
        For Each unit As SettingsRecord In Me.units
            With unit
                If .Channel11 <> 2 AndAlso .Channel1 = personId Then
                    isFree = False
                    Exit For
                End If
            End With
        Next
        Return isFree
    End Function

    ''' <summary>
    ''' Counts units that can still act, state 1 with Channel4 above 0, the same filter
    ''' SelectActiveUnit cycles through.
    ''' </summary>
    Public Function CountDeployedUnits() As Integer
        Dim count As Integer = 0
        For Each unit As SettingsRecord In Me.units
            With unit
                If .Channel11 = 1 AndAlso .Channel4 > 0 Then
                    count += 1
                End If
            End With
        Next
        Return count
    End Function
    '移動後行動終了にする
    Public Sub MarkUnitUpdated(ByVal unitId As Integer)
        Me.FindUnit(unitId).Channel10Enabled = True
    End Sub
    '機動力を消費する
    Public Sub SetUnitAmount(ByVal unitId As Integer, ByVal amount As Integer)
        Dim unit As SettingsRecord = Me.FindUnit(unitId)
        If amount < 0 Then amount = 0
        unit.DecrementChannel4(amount)
    End Sub
    ''' <summary>
    ''' Gives Channel4 back to the unit; with Channel4 above 0 again, a unit still in state 1 is
    ''' eligible for SelectActiveUnit.
    ''' </summary>
    Public Sub AddUnitAmount(ByVal unitId As Integer, ByVal amount As Integer)
        Me.FindUnit(unitId).IncrementChannel4(amount)
    End Sub
    '残り体力
    Public Function GetUnitGauge(ByVal unitId As Integer) As Integer
        Dim gauge As Integer = 0
        gauge = Me.FindUnit(unitId).Channel4
        Return gauge
    End Function

    ''' <summary>
    ''' Stores the enum as Channel11. ApplyTurnEnd treats 2 and 3 specially, and RecoverAfterBattle
    ''' sets every unit back to 1.
    ''' </summary>
    Public Sub SetUnitState(ByVal unitId As Integer, ByVal state As LabelTables.ActionState)
        Me.FindUnit(unitId).Channel11 = state
    End Sub

    Public Function GetUnitState(ByVal unitId As Integer) As LabelTables.ActionState
        Dim state As LabelTables.ActionState = CType(Me.FindUnit(unitId).Channel11, LabelTables.ActionState)
        Return state
    End Function

    Public Function GetUnitHp(ByVal unitId As Integer) As Integer
        Dim hp As Integer = Me.FindUnit(unitId).Channel4
        Return hp
    End Function

    ''' <summary>
    ''' Same flag as MarkUnitUpdated; RecoverAfterBattle clears it again.
    ''' </summary>
    Public Sub MarkUnitChanged(ByVal unitId As Integer)
        Me.FindUnit(unitId).Channel10Enabled = True
    End Sub
    '行動をさせるためにユニットのCPを掛ける値を見る
    Public Function CalcSkillPower(ByVal action As LabelTables.UnitAction, Optional ByVal landForm As LabelTables.LandForm = 0, Optional ByVal habitat As LabelTables.Habitat = 0, Optional ByVal areaId As Integer = 0) As Integer
        ' areaLevel is the area's Health, halved by integer division. Health 5 gives GreatExpedition
        ' 10 + 2 × 2 = 14.
        Dim power As Integer = 0
        Dim areaLevel As Integer = 0
        If areaId > 0 Then
            areaLevel = [Shared].Events.FindUnit(areaId).Health
        End If
        ' Actions not listed return 0. Land form takes priority over habitat: a forest habitat
        ' adds only when the land is neither mountain nor plains. Example: Explore in a Health 3
        ' area on a mountain gives 4 + 1 + 1 = 6, and GreatExplore on plains with no area gives 8
        ' − 2 = 6.
        Select Case action
            Case LabelTables.UnitAction.Expedition
                power = 5 + (areaLevel \ 2)
            Case LabelTables.UnitAction.GreatExpedition
                power = 10 + ((areaLevel \ 2) * 2)
            Case LabelTables.UnitAction.[Return]
                power = 3
            Case LabelTables.UnitAction.Explore
                power = 4 + (areaLevel \ 2)
                If landForm = LabelTables.LandForm.Mountain Then
                    power += 1
                ElseIf landForm = LabelTables.LandForm.Plains Then
                    power -= 1
                ElseIf habitat = LabelTables.Habitat.Forest Then
                    power += 2
                End If
            Case LabelTables.UnitAction.GreatExplore
                power = 8 + ((areaLevel \ 2) * 2)
                If landForm = LabelTables.LandForm.Mountain Then
                    power += 2
                ElseIf landForm = LabelTables.LandForm.Plains Then
                    power -= 2
                ElseIf habitat = LabelTables.Habitat.Forest Then
                    power += 4
                End If
        End Select
        Return power
    End Function
    ''' <summary>
    ''' Builds recruit-list rows for persons of each rank from 1 to the highest unlocked, rank by
    ''' rank in master order. Mode 0 starts each row with a 1 or 0 flag for selectedId, colours the
    ''' row red when the cost exceeds funds or the starting food exceeds player food, and hides
    ''' persons already in use unless FormationLimitRelease reaches their rank. Mode 1 drops the
    ''' flag and colours and adds the rank before the id, which is the last column in both modes.
    ''' </summary>
    Public Function BuildSkillMenu(Optional ByVal mode As Integer = 0, Optional ByVal selectedId As Integer = 0) As ArrayList
        Dim rows As New ArrayList
        Dim personList As Collection = [Shared].Events.GetArmors()
        Dim maxRank As Integer = 1
        ' Ranks unlock in a chain: the rank 4 reward counts only when the rank 2 and rank 3
        ' rewards are also held.
        If [Shared].Player(LabelTables.RewardKind.Rank2Formation) > 0 Then
            maxRank = 2
            If [Shared].Player(LabelTables.RewardKind.Rank3Formation) > 0 Then
                maxRank = 3
                If [Shared].Player(LabelTables.RewardKind.Rank4Formation) > 0 Then
                    maxRank = 4
                    If [Shared].Player(LabelTables.RewardKind.Rank5Formation) > 0 Then maxRank = 5
                End If
            End If
        End If
        For counter As Integer = 1 To maxRank
            For Each person As NamedScoreRecord In personList
                If person.ScoreValue18 = counter Then
                    Dim level As Integer = Me.GetLineLevel(person.ScoreValue1)
                    Dim row As New FieldRow(15, False)
                    Dim isVisible As Boolean = True
                    If mode = 0 Then
                        If person.ScoreValue1 = selectedId Then
                            row.AppendText = CStr(1)
                        Else
                            row.AppendText = CStr(0)
                        End If
                        row.AppendText = person.Label
                        row.AppendText = CStr(person.ScoreValue2)
                        If person.ScoreValue11 > [Shared].Player.Funds Then row.AltText = "ff0000"
                        row.AppendText = CStr(person.ScoreValue11)
                        row.AppendText = CStr(Me.GetLineLevel(person.ScoreValue1))
                        ' Each stat cell shows the level-adjusted value plus extras, with the
                        ' person's base value in brackets, e.g. 14(10).
                        row.AppendText = Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Action, level) + Me.GetExtraStat(person.ScoreValue1, LabelTables.SkillCategory.Action) & "(" & person.ScoreValue6 & ")"
                        row.AppendText = Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Combat, level) + Me.GetExtraStat(person.ScoreValue1, LabelTables.SkillCategory.Combat) & "(" & person.ScoreValue8 & ")"
                        If Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Food, level) + Me.GetExtraStat(person.ScoreValue1, LabelTables.SkillCategory.Food) > [Shared].Player.Food Then
                            row.AltText = "ff0000"
                        End If
                        row.AppendText = Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Food, level) + Me.GetExtraStat(person.ScoreValue1, LabelTables.SkillCategory.Food) & "(" & person.ScoreValue7 & ")"
                        row.AppendText = Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Exploration, level) + Me.GetExtraStat(person.ScoreValue1, LabelTables.SkillCategory.Exploration) & "(" & person.ScoreValue9 & ")"
                        row.AppendText = Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Stealth, level) + Me.GetExtraStat(person.ScoreValue1, LabelTables.SkillCategory.Stealth) & "(" & person.ScoreValue10 & ")"
                        ' Turns of food: starting food divided by slot count plus one, the
                        ' per-turn use in ApplyTurnEnd before skills. Food 12 with 2 slots shows
                        ' 4.
                        row.AppendText = CStr(Fix((Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Food, level) + Me.GetExtraStat(person.ScoreValue1, LabelTables.SkillCategory.Food)) / (person.ScoreValue2 + 1)))
                        row.AppendText = CStr(person.ScoreValue19)
                        row.AppendText = Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.SkillCost, level) & "(" & person.ScoreValue20 & ")"
                        If person.ScoreValue17 > 0 Then
                            row.AppendText = [Shared].Catalog.GetBuildingTypeLabel(person.ScoreValue17) & "のLv*" & person.ScoreValue18
                        Else
                            row.AppendText = ""
                        End If
                        row.AppendText = CStr(person.ScoreValue1)
                        ' Hidden only when both hold: a unit outside state 2 already uses this
                        ' person, and the FormationLimitRelease reward is below the person's rank.
                        If Me.IsLineIdFree(person.ScoreValue1) = False AndAlso [Shared].Player(LabelTables.RewardKind.FormationLimitRelease) < person.ScoreValue18 Then
                            isVisible = False
                        End If
                    ElseIf mode = 1 Then
                        row.AppendText = person.Label
                        row.AppendText = CStr(person.ScoreValue2)
                        row.AppendText = CStr(person.ScoreValue11)
                        row.AppendText = CStr(Me.GetLineLevel(person.ScoreValue1))
                        row.AppendText = Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Action, level) + Me.GetExtraStat(person.ScoreValue1, LabelTables.SkillCategory.Action) & "(" & person.ScoreValue6 & ")"
                        row.AppendText = Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Combat, level) + Me.GetExtraStat(person.ScoreValue1, LabelTables.SkillCategory.Combat) & "(" & person.ScoreValue8 & ")"
                        row.AppendText = Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Food, level) + Me.GetExtraStat(person.ScoreValue1, LabelTables.SkillCategory.Food) & "(" & person.ScoreValue7 & ")"
                        row.AppendText = Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Exploration, level) + Me.GetExtraStat(person.ScoreValue1, LabelTables.SkillCategory.Exploration) & "(" & person.ScoreValue9 & ")"
                        row.AppendText = Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Stealth, level) + Me.GetExtraStat(person.ScoreValue1, LabelTables.SkillCategory.Stealth) & "(" & person.ScoreValue10 & ")"
                        row.AppendText = CStr(Fix((Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Food, level) + Me.GetExtraStat(person.ScoreValue1, LabelTables.SkillCategory.Food)) / (person.ScoreValue2 + 1)))
                        row.AppendText = CStr(person.ScoreValue19)
                        row.AppendText = Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.SkillCost, level) & "(" & person.ScoreValue20 & ")"
                        If person.ScoreValue17 > 0 Then
                            row.AppendText = [Shared].Catalog.GetBuildingTypeLabel(person.ScoreValue17) & "のLv*" & person.ScoreValue18
                        Else
                            row.AppendText = ""
                        End If
                        row.AppendText = CStr(person.ScoreValue18)
                        row.AppendText = CStr(person.ScoreValue1)
                    End If
                    If isVisible = True Then
                        rows.Add(row)
                    End If
                End If
            Next
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Recruits the unit and places it at the city or fort plot Kingdom.FindFarmColumn gives for the area. It
    ''' then makes the new unit current, so the next SelectActiveUnit moves on from it.
    ''' </summary>
    Public Function RecruitUnitToGroup(ByVal personId As Integer, ByVal row As Integer) As Integer
        Dim unitId As Integer = Me.RecruitUnit(personId)
        Dim column As Integer = [Shared].Kingdom.FindFarmColumn(row, False)
        [Shared].Kingdom.SetPlotLevel(row, column, unitId)
        [Shared].Player.AddTourists(1)
        Dim result As Integer = unitId
        Me.SetCurrentUnitId(unitId)
        Return result
    End Function

    ''' <summary>
    ''' True only for a unit with a food shortfall whose Channel4 is at least half of Channel8 by
    ''' integer division; Channel8 9 needs 4. A unit without a shortfall always reads false here.
    ''' </summary>
    Public Function IsUnitReady(ByVal unitId As Integer) As Boolean
        Dim isReady As Boolean = False
        Dim unit As SettingsRecord = Me.FindUnit(unitId)
        If unit.Channel17 > 0 AndAlso unit.Channel4 >= unit.Channel8 \ 2 Then isReady = True
        unit = Nothing
        Return isReady
    End Function

    ''' <summary>
    ''' One row per skill category index from GetSetting47 up to but not including GetSetting48,
    ''' each with a selection flag, the category label and the index.
    ''' </summary>
    Public Function BuildFormationMenu(Optional ByVal selectedIndex As Integer = 0) As ArrayList
        Dim rows As New ArrayList
        Dim first As Integer = [Shared].Catalog.GetSetting47()
        For counter As Integer = first To [Shared].Catalog.GetSetting48() - 1
            Dim row As New FieldRow(5, False)
            If counter = selectedIndex Then
                row.AppendText = CStr(1)
            Else
                row.AppendText = CStr(0)
            End If
            row.AppendText = [Shared].Catalog.GetSkillCategoryLabel(counter)
            row.AppendText = CStr(counter)
            rows.Add(row)
        Next
        Return rows

    End Function

    Public Function GetPersonName(ByVal personId As Integer) As String
        Dim name As String = ""
        name = [Shared].Events.FindWeapon(personId).Label
        Return name
    End Function

    ''' <summary>
    ''' Adds a line holding only the person id when the person has none, keyed by person id so
    ''' Deserialize and this method use the same key.
    ''' </summary>
    Private Sub RegisterLine(ByVal personId As Integer)
        Dim isRegistered As Boolean = False
        For Each formation As ThreeCounterSet In Me.lines
            If formation.Counter1 = personId Then
                isRegistered = True
                Exit For
            End If
        Next
        If isRegistered = False Then
            Dim newLine As New ThreeCounterSet("体験版　僕は王国行政官プラス")
            newLine.Counter1 = personId
            Me.lines.Add(newLine, "ID" & personId)
        End If
    End Sub

    Private Function IsLineRegistered(ByVal personId As Integer) As Boolean
        Dim isRegistered As Boolean = False
        For Each formation As ThreeCounterSet In Me.lines
            If formation.Counter1 = personId Then
                isRegistered = True
                Exit For
            End If
        Next
        Return isRegistered
    End Function

    ''' <summary>
    ''' Returns Counter2 of the person's line, or 0 when there is none; CalcPersonStat then adds no
    ''' growth.
    ''' </summary>
    Public Function GetLineLevel(ByVal personId As Integer) As Integer
        Dim level As Integer = 0
        For Each formation As ThreeCounterSet In Me.lines
            If formation.Counter1 = personId Then
                level = formation.Counter2
                Exit For
            End If
        Next
        Return level
    End Function

    Public Function GetPersonCost(ByVal personId As Integer) As Integer
        Dim cost As Integer = 0
        cost = [Shared].Events.FindWeapon(personId).ScoreValue11
        Return cost
    End Function
    'ユニットの能力について参照する
    Public Function CalcPersonStat(ByVal personId As Integer, ByVal category As LabelTables.SkillCategory, ByVal level As Integer) As Integer
        Dim value As Integer = 0
        Dim person As NamedScoreRecord
        person = [Shared].Events.FindWeapon(personId)
        Dim divisor As Integer = 4
        Select Case category
            Case LabelTables.SkillCategory.Combat
                value = person.ScoreValue8 + (person.ScoreValue14 * level) \ divisor
                If person.ScoreValue17 > 0 Then
                    value += [Shared].Population.GetMaxLevel(person.ScoreValue17) * person.ScoreValue18
                End If
            Case LabelTables.SkillCategory.Food
                value = person.ScoreValue7 + (person.ScoreValue13 * level) \ divisor
            Case LabelTables.SkillCategory.Action
                value = person.ScoreValue6 + (person.ScoreValue12 * level) \ divisor
            Case LabelTables.SkillCategory.Exploration
                value = person.ScoreValue9 + (person.ScoreValue15 * level) \ divisor
            Case LabelTables.SkillCategory.Stealth
                value = person.ScoreValue10 + (person.ScoreValue16 * level) \ divisor
            Case LabelTables.SkillCategory.SkillCost
                value = person.ScoreValue20 + (person.ScoreValue21 * level) \ 10
        End Select
        Return value
    End Function

    ''' <summary>
    ''' Adds experience to the line of the unit's person, plus the unit's ExpUp skill
    ''' bonus times multiplier: amount 3 with Perception and multiplier 2 gives 7. An
    ''' unknown unit changes nothing.
    ''' </summary>
    Public Sub AddLineExp(ByVal unitId As Integer, ByVal amount As Integer, Optional ByVal multiplier As Integer = 1)
        For Each unit As SettingsRecord In Me.units
            If unit.Channel0 = unitId Then
                For Each formation As ThreeCounterSet In Me.lines
                    If formation.Counter1 = unit.Channel1 Then
                        amount = amount + (Me.CalcEquipmentBonus(unit.Channel0, LabelTables.Trait.ExpUp) * multiplier)
                        formation.IncreaseCounter3(amount)
                        Return
                    End If
                Next
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds amount to the line's experience rather than replacing it, with no ExpUp bonus; an
    ''' unknown person changes nothing.
    ''' </summary>
    Public Sub SetLineExp(ByVal personId As Integer, ByVal amount As Integer)
        For Each formation As ThreeCounterSet In Me.lines
            If formation.Counter1 = personId Then
                formation.IncreaseCounter3(amount)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the rank prefix plus either current and required experience or the max-level text at
    ''' level 10; persons without a line get "".
    ''' </summary>
    Public Function GetLineRankText(ByVal personId As Integer) As String
        Dim text As String = ""
        For Each formation As ThreeCounterSet In Me.lines
            If formation.Counter1 = personId Then
                Dim person As NamedScoreRecord
                person = [Shared].Events.FindWeapon(formation.Counter1)
                text = "経験値 " & formation.Counter3 & "/" & Me.GetExpRequired(formation.Counter2, person.ScoreValue18)
                If formation.Counter2 = 10 Then
                    text = "最大レベル"
                End If
                text = "ランク" & person.ScoreValue18 & "陣形 " & text
                Exit For
            End If
        Next
        Return text
    End Function

    ''' <summary>
    ''' (amount − (Health − 1) × 4) \ 3 with a floor of 2. Amount 20 in a Health 3 area gives 12 \ 3
    ''' = 4; amount 5 at Health 1 gives 1, which is raised to 2.
    ''' </summary>
    Public Function CalcPersonCapacity(ByVal areaId As Integer, ByVal amount As Integer, ByVal flag As Boolean) As Integer
        Dim capacity As Integer = 0
        Dim area As CharacterRecord
        area = [Shared].Events.FindUnit(areaId)
        capacity = (amount - ((area.Health - 1) * 4)) \ 3
        If capacity < 2 Then capacity = 2
        Return capacity
    End Function
    '力を消費して次のレベルに到達するために必要な経験値
    Public Function GetExpRequired(ByVal level As Integer, ByVal rank As Integer) As Integer
        Dim required As Integer = 0
        '必要経験値が固定
        Select Case level
            Case 0
                required = 10
            Case 1
                required = 20
            Case 2
                required = 40
            Case 3
                required = 70
            Case 4
                required = 110
            Case 5
                required = 160
            Case 6
                required = 220
            Case 7
                required = 300
            Case 8
                required = 400
            Case 9
                required = 600
        End Select
        If rank > 1 Then
            required = required * rank
        End If
        Return required
    End Function

    ''' <summary>
    ''' Returns the member's Reserve, or 0 for an unknown id.
    ''' </summary>
    Public Function GetMemberRank(ByVal memberId As Integer) As Integer
        Dim rank As Integer = 0
        For Each member As ProgressData In Me.members
            If member.Population = memberId Then
                rank = member.Reserve
                Exit For
            End If
        Next
        Return rank
    End Function

    ''' <summary>
    ''' Lowers Reserve by amount through DecreaseReserve; RecoverAfterBattle and ResetMemberRanks
    ''' refill it.
    ''' </summary>
    Public Sub SetMemberRank(ByVal memberId As Integer, ByVal amount As Integer)
        For Each member As ProgressData In Me.members
            If member.Population = memberId Then
                member.DecreaseReserve(amount)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Refills every member's Reserve straight to its site's Value5, without the gradual rise
    ''' RecoverAfterBattle applies.
    ''' </summary>
    Public Sub ResetMemberRanks()
        For Each member As ProgressData In Me.members
            Dim site As SextetNamedRecord = [Shared].Events.FindTerrain(member.Population)
            member.Reserve = site.Value5
        Next
    End Sub

    ''' <summary>
    ''' Raises Happiness by one; AnyMemberHasPending and GetMemberPending read it as a pending
    ''' count.
    ''' </summary>
    Public Sub IncrementMemberCounter(ByVal memberId As Integer)
        For Each member As ProgressData In Me.members
            If member.Population = memberId Then
                member.IncreaseHappiness(1)
                Exit For
            End If
        Next
    End Sub

    Public Function AnyMemberHasPending() As Boolean
        Dim hasPending As Boolean = False
        For Each member As ProgressData In Me.members
            If member.Happiness > 0 Then
                hasPending = True
                Exit For
            End If
        Next
        Return hasPending
    End Function

    Public Function GetMemberPending(ByVal memberId As Integer) As Integer
        Dim pending As Integer = 0
        For Each member As ProgressData In Me.members
            If member.Population = memberId Then
                pending = member.Happiness
                Exit For
            End If
        Next
        Return pending
    End Function

    ''' <summary>
    ''' Stores the member's map position. With no Exit For every member with that id is updated, but
    ''' keys keep ids unique, so that is one member.
    ''' </summary>
    Public Sub SetMemberDetails(ByVal memberId As Integer, ByVal gold As Integer, ByVal food As Integer, ByVal soldiers As Integer)
        For Each member As ProgressData In Me.members
            If member.Population = memberId Then
                member.Gold = gold
                member.Food = food
                member.Soldiers = soldiers
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads master sites rather than stored members and returns, in master order, the ids of those
    ''' whose Value3 equals groupId. The result collection has no keys.
    ''' </summary>
    Public Function GetMemberIdsOfGroup(ByVal groupId As Integer) As Collection
        Dim result As New Collection
        Dim siteList As Collection = [Shared].Events.GetTerrains()
        For Each site As SextetNamedRecord In siteList
            If site.Value3 = groupId Then
                result.Add(site.Value1)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Gold, Food and Soldiers together act as the member's map position; Kingdom.FindPlot receives them
    ''' in the order Gold, Soldiers, Food. Returns 0 when none match.
    ''' </summary>
    Public Function FindMemberId(ByVal gold As Integer, ByVal food As Integer, ByVal soldiers As Integer) As Integer
        Dim memberId As Integer = 0
        For Each member As ProgressData In Me.members
            If member.Gold = gold AndAlso member.Food = food AndAlso member.Soldiers = soldiers Then
                memberId = member.Population
                Exit For
            End If
        Next
        Return memberId
    End Function

    ''' <summary>
    ''' Nothing on an enum is its zero value, which is what an unknown member returns.
    ''' </summary>
    Public Function GetMemberKind(ByVal memberId As Integer) As LabelTables.CapturePolicy
        Dim kind As LabelTables.CapturePolicy = Nothing
        For Each member As ProgressData In Me.members
            If member.Population = memberId Then
                kind = CType(member.Rank, LabelTables.CapturePolicy)
                Exit For
            End If
        Next
        Return kind
    End Function

    ''' <summary>
    ''' The capture policy is stored in the member's Rank field and serialized with it.
    ''' </summary>
    Public Sub SetMemberKind(ByVal memberId As Integer, ByVal kind As LabelTables.CapturePolicy)
        For Each member As ProgressData In Me.members
            If member.Population = memberId Then
                member.Rank = kind
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks up the site, then its area (Value3) with FindUnit, and returns that area's Health; the
    ''' starting value 1 is replaced by the lookup.
    ''' </summary>
    Public Function GetGroupCapacity(ByVal memberId As Integer) As Integer
        Dim capacity As Integer = 1
        Dim site As SextetNamedRecord = [Shared].Events.FindTerrain(memberId)
        capacity = [Shared].Events.FindUnit(site.Value3).Health
        Return capacity
    End Function

    ''' <summary>
    ''' Adds amount to the member's Wood. At 100 or more Wood resets to 0, dropping any excess (95 +
    ''' 10 leaves 0), Morale rises by one and leveledUp becomes true, then the treasure roll
    ''' follows. Returns the treasure id found, else 0. leveledUp is never set to False here, so
    ''' callers must clear it first.
    ''' </summary>
    Public Function TryGainMemberExp(ByVal memberId As Integer, ByVal amount As Integer, ByRef leveledUp As Boolean, ByVal unitId As Integer) As Integer
        Dim treasureId As Integer = 0
        For Each member As ProgressData In Me.members
            If member.Population = memberId Then
                member.IncreaseWood(amount)
                If member.Wood < 100 Then Exit For
                member.IncreaseMorale(1)
                member.Wood = 0
                leveledUp = True
                Dim site As SextetNamedRecord = [Shared].Events.FindTerrain(memberId)
                ' A new treasure is found when a 1 to 100 roll is at most Morale × 20 plus the
                ' Luck bonus × 5. Morale 2 with LuckPlus slotted gives 50, and from Morale 5
                ' every roll succeeds. A treasure already collected ends the attempt.
                If Me.IsTreasureCollected(site.Value4) = True OrElse (MiscTools.NextRandom(1, 100) > (member.Morale * 20) + (Me.CalcEquipmentBonus(unitId, LabelTables.Trait.Luck) * 5)) Then Exit For
                Me.CollectTreasure(site.Value4)
                treasureId = site.Value4
                Exit For
            End If
        Next
        Return treasureId
    End Function

    ''' <summary>
    ''' Raises Stone by one for matching members; SumMemberCount totals it.
    ''' </summary>
    Public Sub IncrementMemberRetry(ByVal memberId As Integer)
        For Each member As ProgressData In Me.members
            If member.Population = memberId Then
                member.IncreaseStone(1)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Members whose Morale is above 0, that is, with at least one Wood threshold crossed in
    ''' TryGainMemberExp.
    ''' </summary>
    Public Function CountInjuredMembers() As Integer
        Dim count As Integer = 0
        For Each member As ProgressData In Me.members
            If member.Morale > 0 Then
                count += 1
            End If
        Next
        Return count
    End Function
    '発見した数の合計
    Public Function SumInjuredMembers() As Integer
        ' Total Morale over all members; LabyrinthLore and LabyrinthThinking test this total.
        Dim total As Integer = 0
        For Each member As ProgressData In Me.members
            total += member.Morale
        Next
        Return total
    End Function
    ''' <summary>
    ''' Returns Wood, the progress toward the next threshold of 100 in TryGainMemberExp.
    ''' </summary>
    Public Function GetMemberFatigue(ByVal memberId As Integer) As Integer
        Dim fatigue As Integer = 0
        For Each member As ProgressData In Me.members
            If member.Population = memberId Then
                fatigue = member.Wood
                Exit For
            End If
        Next
        Return fatigue
    End Function
    ''' <summary>
    ''' Returns Morale, the number of thresholds the member has crossed.
    ''' </summary>
    Public Function GetMemberInjury(ByVal memberId As Integer) As Integer
        Dim injury As Integer = 0
        For Each member As ProgressData In Me.members
            If member.Population = memberId Then
                injury = member.Morale
                Exit For
            End If
        Next
        Return injury
    End Function

    ''' <summary>
    ''' Rows list the site label, the region of Gold, Wood, Stone, Morale, the treasure name or a
    ''' not-found text, Happiness, Reserve, Turns and finally the member id.
    ''' </summary>
    Public Function BuildMemberReport() As ArrayList
        Dim rows As New ArrayList
        For Each member As ProgressData In Me.members
            ' Only sites whose tile exploration (Stat04) is 20 or more are listed. AnyMemberInRange uses
            ' the same threshold and must change with it.
            If [Shared].Kingdom.FindPlot(member.Gold, member.Soldiers, member.Food).Stat04 >= 20 Then
                Dim site As SextetNamedRecord = [Shared].Events.FindTerrain(member.Population)
                Dim row As New FieldRow(20, False)
                row.AppendText = site.Label
                row.AppendText = [Shared].Kingdom.GetRegionLabel(member.Gold)
                row.AppendText = CStr(member.Wood)
                row.AppendText = CStr(member.Stone)
                row.AppendText = CStr(member.Morale)
                If Me.IsTreasureCollected(site.Value4) Then
                    row.AppendText = Me.GetTreasureName(site.Value4)
                Else
                    row.AppendText = "未発見"
                End If
                row.AppendText = CStr(member.Happiness)
                row.AppendText = CStr(member.Reserve)
                row.AppendText = CStr(member.Turns)
                row.AppendText = CStr(member.Population)
                rows.Add(row)
            End If
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Total Stone across members, the retries counted by IncrementMemberRetry.
    ''' </summary>
    Public Function SumMemberCount() As Integer
        Dim total As Integer = 0
        For Each member As ProgressData In Me.members
            total += member.Stone
        Next
        Return total
    End Function

    ''' <summary>
    ''' Uses the same exploration test as BuildMemberReport and returns True as soon as one member
    ''' would appear in that report.
    ''' </summary>
    Public Function AnyMemberInRange() As Boolean
        Dim found As Boolean = False
        For Each member As ProgressData In Me.members
            If [Shared].Kingdom.FindPlot(member.Gold, member.Soldiers, member.Food).Stat04 >= 20 Then
                found = True
                Exit For
            End If
        Next
        Return found
    End Function

    ''' <summary>
    ''' Counts entries flagged as collected; CollectTreasure sets the flag on every entry it adds.
    ''' </summary>
    Public Function CountCollectedTreasures() As Integer
        Dim count As Integer = 0
        For Each treasure As TurnState In Me.treasures
            If treasure.IsPlayerTurn = True Then
                count += 1
            End If
        Next
        Return count
    End Function

    ''' <summary>
    ''' Returns "" when the lookup throws.
    ''' </summary>
    Public Function GetTreasureName(ByVal treasureId As Integer) As String
        Dim name As String = ""
        Try
            name = [Shared].Events.FindEffect(treasureId).Label
        Catch ex As Exception
        End Try
        Return name
    End Function

    ''' <summary>
    ''' Adds without a duplicate check; an id already present makes Collection.Add throw, which
    ''' CollectTreasure avoids by testing IsUnlocked first.
    ''' </summary>
    Public Sub AddUnlockedId(ByVal itemId As Integer)
        Dim item As New ScoreState("体験版　僕は王国行政官プラス")
        item.Score = itemId
        item.IsFinished = True
        Me.unlocked.Add(item, "ID" & item.Score)
    End Sub

    Public Function IsUnlocked(ByVal itemId As Integer) As Boolean
        Dim found As Boolean = False
        For Each item As ScoreState In Me.unlocked
            If item.Score = itemId Then
                found = True
                Exit For
            End If
        Next
        Return found
    End Function
    '作成可能かを見る
    Public Function AreRequirementsMet(ByVal comboId As Integer) As Boolean
        Dim isMet As Boolean
        If comboId = 0 Then
            isMet = False
        Else
            isMet = True
            For Each treasure As NamedPairRecord In [Shared].Events.GetEffects()
                If treasure.SecondValue = comboId Then
                    If Me.IsTreasureCollected(treasure.FirstValue) = False Then
                        isMet = False
                        Exit For
                    End If
                End If
            Next
        End If
        Return isMet
    End Function

    ''' <summary>
    ''' Adds ThirdValue of every combo whose bonus kind (SecondValue) matches and whose treasures
    ''' are all collected. Two complete combos of that kind worth 3 and 5 give 8, and one missing
    ''' treasure drops that combo's share. Completeness is tested here directly rather than through
    ''' the unlocked list.
    ''' </summary>
    Public Function SumTreasureBonus(ByVal bonus As LabelTables.PolicyBonus) As Integer
        Dim total As Integer = 0
        Dim comboList As Collection = [Shared].Events.GetBonuses()
        Dim treasureList As Collection = [Shared].Events.GetEffects()
        For Each combo As NamedTripleRecord In comboList
            If combo.SecondValue = bonus Then
                Dim isComplete As Boolean = True
                For Each treasure As NamedPairRecord In treasureList
                    If treasure.SecondValue = combo.FirstValue AndAlso Not Me.IsTreasureCollected(treasure.FirstValue) Then
                        isComplete = False
                        Exit For
                    End If
                Next
                If isComplete = True Then
                    total += combo.ThirdValue
                End If
            End If
        Next
        Return total
    End Function

    '発見している場合、trueを返す
    Public Function IsTreasureCollected(ByVal treasureId As Integer) As Boolean
        Dim collected As Boolean = False
        For Each treasure As TurnState In Me.treasures
            If treasure.TurnCount = treasureId Then
                collected = treasure.IsPlayerTurn
                Exit For
            End If
        Next
        Return collected
    End Function

    ''' <summary>
    ''' Records a treasure once and returns the combo id it completes, or 0. The combo is unlocked
    ''' only when complete and not yet unlocked, so its reward fires once; a combo whose bonus kind
    ''' is 7 also adds its ThirdValue to the player's orders. A treasure already recorded is logged
    ''' and changes nothing.
    ''' </summary>
    Public Function CollectTreasure(ByVal treasureId As Integer) As Integer
        Dim comboId As Integer = 0
        Dim alreadyCollected As Boolean = False
        For Each treasure As TurnState In Me.treasures
            If treasure.TurnCount = treasureId Then
                alreadyCollected = True
                Exit For
            End If
        Next
        If alreadyCollected = False Then
            Dim newTreasure As New TurnState("体験版　僕は王国行政官プラス")
            newTreasure.TurnCount = treasureId
            newTreasure.IsPlayerTurn = True
            Me.treasures.Add(newTreasure, "ID" & newTreasure.TurnCount)
            Dim treasureData As NamedPairRecord = [Shared].Events.FindEffect(treasureId)
            If treasureData.SecondValue > 0 AndAlso Me.AreRequirementsMet(treasureData.SecondValue) = True AndAlso Me.IsUnlocked(treasureData.SecondValue) = False Then
                Me.AddUnlockedId(treasureData.SecondValue)
                comboId = treasureData.SecondValue
                Dim combo As NamedTripleRecord = [Shared].Events.FindBonus(treasureData.SecondValue)
                If combo.SecondValue = 7 Then
                    [Shared].Player.AddOrders(combo.ThirdValue)
                End If
            End If
        Else
            MiscTools.LogValues("財宝がかぶっている", CStr(treasureId), "", "", False, True)
        End If
        Return comboId
    End Function
    '既に持っている財宝とComboについて一覧
    Public Function BuildTreasureMenu() As ArrayList
        Dim rows As New ArrayList
        Dim siteList As Collection = [Shared].Events.GetTerrains()
        For Each treasure As TurnState In Me.treasures
            If treasure.IsPlayerTurn = True Then
                Dim row As New FieldRow(20, False)
                Dim treasureData As NamedPairRecord = [Shared].Events.FindEffect(treasure.TurnCount)
                row.AppendText = treasureData.Label
                For Each site As SextetNamedRecord In siteList
                    If site.Value4 = treasure.TurnCount Then
                        row.AppendText = site.Label
                        Exit For
                    End If
                Next
                If treasureData.SecondValue > 0 Then
                    Dim combo As NamedTripleRecord = [Shared].Events.FindBonus(treasureData.SecondValue)
                    row.AppendText = combo.Label & "(" & Me.CountTreasureOrder(treasureData.FirstValue) & "/" & Me.CountTreasuresOfBonus(treasureData.SecondValue) & ")"
                    row.AppendText = [Shared].Catalog.GetPolicyBonusLabel(combo.SecondValue) & combo.ThirdValue
                Else
                    row.AppendText = "なし"
                    row.AppendText = ""
                End If
                row.AppendText = CStr(treasure.TurnCount)
                rows.Add(row)
            End If
        Next
        Return rows
    End Function
    ''' <summary>
    ''' Counts master treasures whose SecondValue equals the argument. BuildTreasureMenu passes a
    ''' combo id, which gives the number of treasures in that combo.
    ''' </summary>
    Private Function CountTreasuresOfBonus(ByVal bonus As LabelTables.PolicyBonus) As Integer
        Dim count As Integer = 0
        For Each treasure As NamedPairRecord In [Shared].Events.GetEffects()
            Dim treasureBonus As LabelTables.PolicyBonus = CType(treasure.SecondValue, LabelTables.PolicyBonus)
            If bonus = treasureBonus Then
                count += 1
            End If
        Next
        Return count
    End Function
    ''' <summary>
    ''' One-based position of the treasure among master treasures sharing its combo: with combo
    ''' treasures A, B and C in master order, B gives 2. The count includes the treasure itself,
    ''' then stops.
    ''' </summary>
    Private Function CountTreasureOrder(ByVal treasureId As Integer) As Integer
        Dim count As Integer = 0
        Dim target As NamedPairRecord = [Shared].Events.FindEffect(treasureId)
        For Each treasure As NamedPairRecord In [Shared].Events.GetEffects()
            Dim treasureBonus As LabelTables.PolicyBonus = CType(treasure.SecondValue, LabelTables.PolicyBonus)
            If target.SecondValue = treasureBonus Then
                count += 1
            End If
            If treasure.FirstValue = treasureId Then Exit For
        Next
        Return count
    End Function

    '全ての重要な財宝を手にいれているかを見る
    Public Function HasAllTreasuresCollected() As Boolean
        Dim allCollected As Boolean = True
        Dim treasureList As Collection = [Shared].Events.GetEffects()
        For Each treasureData As NamedPairRecord In treasureList
            Dim found As Boolean = False
            For Each treasure As TurnState In Me.treasures
                If treasure.TurnCount = treasureData.FirstValue AndAlso treasure.IsPlayerTurn = True Then
                    found = True
                    Exit For
                End If
            Next
            If found = False Then
                allCollected = False
                Exit For
            End If
        Next
        Return allCollected
    End Function

    ''' <summary>
    ''' Adds a monster only if absent, starting at count; an existing entry keeps its count.
    ''' </summary>
    Public Sub AddCatalogEntry(ByVal monsterId As Integer, Optional ByVal count As Integer = 0)
        Dim exists As Boolean = False
        For Each entry As TwoCounterSet In Me.catalogEntries
            If entry.Counter1 = monsterId Then
                exists = True
                Exit For
            End If
        Next
        If exists = False Then
            Dim newEntry As New TwoCounterSet("体験版　僕は王国行政官プラス")
            newEntry.Counter1 = monsterId
            newEntry.Counter2 = count
            Me.catalogEntries.Add(newEntry, "ID" & newEntry.Counter1)
        End If
    End Sub
    ''' <summary>
    ''' Indexing a Collection by a missing key throws, and the Catch uses that to create the entry
    ''' at 1, so a first sighting counts once.
    ''' </summary>
    Public Sub IncrementCatalog(ByVal monsterId As Integer)
        Try
            CType(Me.catalogEntries("ID" & monsterId), TwoCounterSet).IncreaseCounter2(1)
        Catch ex As Exception
            Me.AddCatalogEntry(monsterId, 1)
        End Try
    End Sub
    Public Function GetCatalogName(ByVal monsterId As Integer) As String
        Dim name As String = ""
        Try
            name = [Shared].Events.FindEnemy(monsterId).Label
        Catch ex As Exception
        End Try
        Return name
    End Function
    ''' <summary>
    ''' Stats are revealed from the 11th sighting on; counts up to 10 show placeholder text in the
    ''' five stat cells.
    ''' </summary>
    Public Function BuildCatalogMenu() As ArrayList
        Dim rows As New ArrayList
        For Each entry As TwoCounterSet In catalogEntries
            Dim row As New FieldRow(30, False)
            Dim monster As SaveRecord = [Shared].Events.FindEnemy(entry.Counter1)
            row.AppendText = monster.Label
            row.AppendText = [Shared].Catalog.GetMonsterFamilyLabel(monster.Slot12)
            row.AppendText = CStr(entry.Counter2)
            If entry.Counter2 > 10 Then
                row.AppendText = CStr(monster.Slot2)
                row.AppendText = CStr(monster.Slot3)
                row.AppendText = CStr(monster.Slot4)
                row.AppendText = CStr(monster.Slot5)
                row.AppendText = CStr(monster.Slot6)
            Else
                row.AppendText = "不明"
                row.AppendText = "不明"
                row.AppendText = "不明"
                row.AppendText = "不明"
                row.AppendText = "不明"
            End If
            row.AppendText = CStr(entry.Counter1)
            rows.Add(row)
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Total sightings over all monsters; Intimidate, Threaten and Awe need 100, 500 and 5000.
    ''' </summary>
    Public Function SumCatalogCounts() As Integer
        Dim total As Integer = 0
        For Each entry As TwoCounterSet In catalogEntries
            total += entry.Counter2
        Next
        Return total
    End Function

    Public Function HasSkill(ByVal skill As LabelTables.Skill) As Boolean
        Dim found As Boolean = False
        For Each entry As PairState In skills
            If entry.First = skill Then
                found = True
                Exit For
            End If
        Next
        Return found
    End Function
    ''' <summary>
    ''' A skill already learned makes Add throw on the duplicate key; the empty Catch keeps the
    ''' first entry and its count.
    ''' </summary>
    Public Sub AddSkill(ByVal skill As LabelTables.Skill)
        Dim entry As New PairState("体験版　僕は王国行政官プラス")
        entry.First = skill
        Try
            skills.Add(entry, "ID" & entry.First)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Raises the slot count by key; for a skill not learned the lookup throws and nothing is
    ''' recorded.
    ''' </summary>
    Public Sub IncrementSkill(ByVal skill As LabelTables.Skill)
        Try
            CType(Me.skills("ID" & CInt(skill)), PairState).AddToSecond(1)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' 0 for a skill not learned; HasSkill is checked first because indexing by a missing key
    ''' throws.
    ''' </summary>
    Public Function GetSkillCount(ByVal skill As LabelTables.Skill) As Integer
        Dim count As Integer = 0
        If Me.HasSkill(skill) Then
            count = CType(Me.skills("ID" & CInt(skill)), PairState).Second
        End If
        Return count
    End Function
    ''' <summary>
    ''' The number of skills learned, not the sum of their slot counts.
    ''' </summary>
    Public Function GetSkillTotal() As Integer
        Dim total As Integer = Me.skills.Count
        Return total
    End Function

    'ユニットスキルを全て獲得しているか
    Public Function HasAllRequiredSkills() As Boolean
        Dim hasAll As Boolean = True
        For Each skill As LabeledPairRecord In [Shared].Events.GetChapters()
            If Me.HasSkill(skill.FirstValue) = False Then
                hasAll = False
                Exit For
            End If
        Next
        Return hasAll
    End Function

    ''' <summary>
    ''' Rows for learned skills in master order: a 0 flag, the skill value, label, the chapter's
    ''' SecondValue, the slot count, and the skill value again as id.
    ''' </summary>
    Public Function BuildSkillListMenu() As ArrayList
        Dim skillList As Collection = [Shared].Events.GetChapters()
        Dim rows As New ArrayList
        For Each skill As LabeledPairRecord In skillList
            If Me.HasSkill(skill.FirstValue) Then
                Dim row As New FieldRow(20, False)
                row.AppendText = CStr(0)
                row.AppendText = CStr(skill.FirstValue)
                row.AppendText = skill.Label
                row.AppendText = CStr(skill.SecondValue)
                row.AppendText = CStr(Me.GetSkillCount(skill.FirstValue))
                row.AppendText = CStr(skill.FirstValue)
                rows.Add(row)
            End If
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Fixed display text per skill; skills not listed give "". Several percentages are ten times
    ''' the CalcEquipmentBonus value, such as Vigilance 2 against 20% and TrapFind 4 against 40%, so
    ''' the two places need to stay in step.
    ''' </summary>
    Public Function GetSkillDescription(ByVal skill As LabelTables.Skill) As String
        Dim description As String = ""
        Select Case skill
            Case LabelTables.Skill.AttackBoost
                description = "攻撃力25％アップ"
            Case LabelTables.Skill.AttackBoostPlus
                description = "攻撃力50％アップ"
            Case LabelTables.Skill.AttackBoostPlusPlus
                description = "攻撃力100％アップ"
            Case LabelTables.Skill.DefenseBoost
                description = "防御力25％アップ"
            Case LabelTables.Skill.DefenseBoostPlus
                description = "防御力50％アップ"
            Case LabelTables.Skill.DefenseBoostPlusPlus
                description = "防御力100％アップ"
            Case LabelTables.Skill.Vigilance
                description = "不意打ち発生率20％ダウン"
            Case LabelTables.Skill.DangerSense
                description = "不意打ち発生率50％ダウン"
            Case LabelTables.Skill.Concealment
                description = "隠密の効果+2"
            Case LabelTables.Skill.PresenceCut
                description = "隠密の効果+5"
            Case LabelTables.Skill.Mining
                description = "資源獲得+2"
            Case LabelTables.Skill.MiningArt
                description = "資源獲得+5"
            Case LabelTables.Skill.Gathering
                description = "食料発見時+1"
            Case LabelTables.Skill.GatheringArt
                description = "食料発見時+2"
            Case LabelTables.Skill.FoodStorage
                description = "ターン終了時、食料消費-1"
            Case LabelTables.Skill.FoodPreservation
                description = "ターン終了時、食料消費-2"
            Case LabelTables.Skill.Ambush
                description = "奇襲確率20％アップ"
            Case LabelTables.Skill.Onslaught
                description = "奇襲確率50％アップ"
            Case LabelTables.Skill.TrapFind
                description = "罠を発動確率40％ダウン"
            Case LabelTables.Skill.TrapSeeThrough
                description = "罠を発動確率80％ダウン"
            Case LabelTables.Skill.TrapEvade
                description = "罠回避確率40％アップ"
            Case LabelTables.Skill.TrapGodEvade
                description = "罠回避確率80％アップ"
            Case LabelTables.Skill.Endurance
                description = "休息の体力回復20％アップ"
            Case LabelTables.Skill.Survival
                description = "休息の体力回復50％アップ"
            Case LabelTables.Skill.Geology
                description = "タイル探索1％アップ"
            Case LabelTables.Skill.HawkEye
                description = "タイル探索2％アップ"
            Case LabelTables.Skill.LabyrinthLore
                description = "迷宮探索1％アップ"
            Case LabelTables.Skill.LabyrinthThinking
                description = "迷宮探索2％アップ"
            Case LabelTables.Skill.Perception
                description = "陣形経験値+2"
            Case LabelTables.Skill.Embodiment
                description = "陣形経験値+5"
            Case LabelTables.Skill.Luck
                description = "運がよくなる"
            Case LabelTables.Skill.LuckPlus
                description = "運がよくなる"
            Case LabelTables.Skill.LuckPlusPlus
                description = "運がよくなる"
            Case LabelTables.Skill.Dash
                description = "タイル移動コスト-1"
            Case LabelTables.Skill.Sprint
                description = "タイル移動コスト-2"
            Case LabelTables.Skill.Jockey
                description = "馬車馬発見確率+3％"
            Case LabelTables.Skill.GreatJockey
                description = "馬車馬発見確率+10％"
            Case LabelTables.Skill.ForestDweller
                description = "森林タイル探索+1"
            Case LabelTables.Skill.Ranger
                description = "森林タイル探索+3"
            Case LabelTables.Skill.Intimidate
                description = "モンスター遭遇率-1"
            Case LabelTables.Skill.Threaten
                description = "モンスター遭遇率-2"
            Case LabelTables.Skill.Awe
                description = "モンスター遭遇率-3"
            Case LabelTables.Skill.Dismantle
                description = "戦闘後、食料獲得確率+20％"
            Case LabelTables.Skill.DismantleMaster
                description = "戦闘後、食料獲得確率+50％"
            Case LabelTables.Skill.Skinning
                description = "戦闘後、資源獲得確率+20％"
            Case LabelTables.Skill.SkinningMaster
                description = "戦闘後、資源獲得確率+50％"
            Case LabelTables.Skill.CriticalStrike
                description = "攻撃時、必殺確率+10％"
            Case LabelTables.Skill.AssassinArt
                description = "攻撃時、必殺確率+30％"
            Case LabelTables.Skill.Focus
                description = "攻撃時、命中+20"
            Case LabelTables.Skill.MentalUnity
                description = "攻撃時、命中+40"
            Case LabelTables.Skill.StrongMan
                description = "資源所持+50"
            Case LabelTables.Skill.GreatStrength
                description = "資源所持+150"
        End Select
        Return description
    End Function

    ''' <summary>
    ''' Forwards to AddStatValue with the StatKey as counter index, so keys of 20 or more are
    ''' dropped.
    ''' </summary>
    Public Sub AddParameter(ByVal key As LabelTables.StatKey, ByVal amount As Integer)
        Me.AddStatValue(key, amount)
    End Sub

    ''' <summary>
    ''' Reads through the default indexer, so keys of 20 or more read as 0.
    ''' </summary>
    Public Function GetParameter(ByVal key As LabelTables.StatKey) As Integer
        Dim value As Integer = Me.StatValue(key)
        Return value
    End Function

    ''' <summary>
    ''' Writes the skill into a slot of the unit's indexer and raises its slot count, which higher
    ''' tiers test; slotting DefenseBoost 50 times is one condition of DefenseBoostPlus. Any
    ''' exception is swallowed.
    ''' </summary>
    Public Sub SetUnitSkillSlot(ByVal unitId As Integer, ByVal skill As LabelTables.Skill, ByVal slot As Integer)
        Try
            Me.FindUnit(unitId)(slot) = skill
            Me.IncrementSkill(skill)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sums the bonus of every slot from 0 to 5, so one skill in two slots counts twice. The
    ''' RecoveryUp values 2 and 5 are tenths: ApplyTurnEnd divides them by 10, giving the 20%
    ''' and 50% in the descriptions.
    ''' </summary>
    Public Function CalcEquipmentBonus(ByVal unitId As Integer, ByVal trait As LabelTables.Trait) As Integer
        Dim bonus As Integer = 0
        Dim unit As SettingsRecord
        unit = Me.FindUnit(unitId)
        bonus = 0
        For counter As Integer = 0 To 5
            Dim skill As LabelTables.Skill = CType(unit(counter), LabelTables.Skill)
            Select Case trait
                Case LabelTables.Trait.AttackBoost
                    If skill = LabelTables.Skill.AttackBoost Then
                        bonus += 25
                    ElseIf skill = LabelTables.Skill.AttackBoostPlus Then
                        bonus += 50
                    ElseIf skill = LabelTables.Skill.AttackBoostPlusPlus Then
                        bonus += 100
                    End If
                Case LabelTables.Trait.FoodConsumptionDown
                    If skill = LabelTables.Skill.FoodStorage Then
                        bonus += 1
                    ElseIf skill = LabelTables.Skill.FoodPreservation Then
                        bonus += 2
                    End If
                Case LabelTables.Trait.DefenseBoost
                    If skill = LabelTables.Skill.DefenseBoost Then
                        bonus += 25
                    ElseIf skill = LabelTables.Skill.DefenseBoostPlus Then
                        bonus += 50
                    ElseIf skill = LabelTables.Skill.DefenseBoostPlusPlus Then
                        bonus += 100
                    End If
                Case LabelTables.Trait.ExpUp
                    If skill = LabelTables.Skill.Perception Then
                        bonus += 2
                    ElseIf skill = LabelTables.Skill.Embodiment Then
                        bonus += 5
                    End If
                Case LabelTables.Trait.FoodUp
                    If skill = LabelTables.Skill.Gathering Then
                        bonus += 1
                    ElseIf skill = LabelTables.Skill.GatheringArt Then
                        bonus += 2
                    End If
                Case LabelTables.Trait.SurpriseReduction
                    If skill = LabelTables.Skill.Vigilance Then
                        bonus += 2
                    ElseIf skill = LabelTables.Skill.DangerSense Then
                        bonus += 5
                    End If
                Case LabelTables.Trait.AmbushUp
                    If skill = LabelTables.Skill.Ambush Then
                        bonus += 2
                    ElseIf skill = LabelTables.Skill.Onslaught Then
                        bonus += 5
                    End If
                Case LabelTables.Trait.Luck
                    If skill = LabelTables.Skill.Luck Then
                        bonus += 1
                    ElseIf skill = LabelTables.Skill.LuckPlus Then
                        bonus += 2
                    ElseIf skill = LabelTables.Skill.LuckPlusPlus Then
                        bonus += 3
                    End If
                Case LabelTables.Trait.LabyrinthExploreUp
                    If skill = LabelTables.Skill.LabyrinthLore Then
                        bonus += 1
                    ElseIf skill = LabelTables.Skill.LabyrinthThinking Then
                        bonus += 2
                    End If
                Case LabelTables.Trait.MoveCostDown
                    If skill = LabelTables.Skill.Dash Then
                        bonus += 1
                    ElseIf skill = LabelTables.Skill.Sprint Then
                        bonus += 2
                    End If
                Case LabelTables.Trait.RecoveryUp
                    If skill = LabelTables.Skill.Endurance Then
                        bonus += 2
                    ElseIf skill = LabelTables.Skill.Survival Then
                        bonus += 5
                    End If
                Case LabelTables.Trait.ResourceUp
                    If skill = LabelTables.Skill.Mining Then
                        bonus += 2
                    ElseIf skill = LabelTables.Skill.MiningArt Then
                        bonus += 5
                    End If
                Case LabelTables.Trait.EncounterDown
                    If skill = LabelTables.Skill.Concealment Then
                        bonus += 2
                    ElseIf skill = LabelTables.Skill.PresenceCut Then
                        bonus += 5
                    End If
                Case LabelTables.Trait.TileExploreUp
                    If skill = LabelTables.Skill.Geology Then
                        bonus += 1
                    ElseIf skill = LabelTables.Skill.HawkEye Then
                        bonus += 2
                    End If
                Case LabelTables.Trait.TrapFind
                    If skill = LabelTables.Skill.TrapFind Then
                        bonus += 4
                    ElseIf skill = LabelTables.Skill.TrapSeeThrough Then
                        bonus += 8
                    End If
                Case LabelTables.Trait.TrapEvade
                    If skill = LabelTables.Skill.TrapEvade Then
                        bonus += 4
                    ElseIf skill = LabelTables.Skill.TrapGodEvade Then
                        bonus += 8
                    End If
                Case LabelTables.Trait.HorseFound
                    If skill = LabelTables.Skill.Jockey Then
                        bonus += 3
                    ElseIf skill = LabelTables.Skill.GreatJockey Then
                        bonus += 10
                    End If
                Case LabelTables.Trait.ForestSpecialist
                    If skill = LabelTables.Skill.ForestDweller Then
                        bonus += 1
                    ElseIf skill = LabelTables.Skill.Ranger Then
                        bonus += 3
                    End If
                ' The middle tier is tested first here, but a slot holds one skill, so the order
                ' does not change the sum.
                Case LabelTables.Trait.EncounterRateDown
                    If skill = LabelTables.Skill.Threaten Then
                        bonus += 2
                    ElseIf skill = LabelTables.Skill.Intimidate Then
                        bonus += 1
                    ElseIf skill = LabelTables.Skill.Awe Then
                        bonus += 3
                    End If
                Case LabelTables.Trait.FoodGain
                    If skill = LabelTables.Skill.Dismantle Then
                        bonus += 2
                    ElseIf skill = LabelTables.Skill.DismantleMaster Then
                        bonus += 5
                    End If
                Case LabelTables.Trait.Scavenge
                    If skill = LabelTables.Skill.Skinning Then
                        bonus += 2
                    ElseIf skill = LabelTables.Skill.SkinningMaster Then
                        bonus += 5
                    End If
                Case LabelTables.Trait.Lethal
                    If skill = LabelTables.Skill.CriticalStrike Then
                        bonus += 10
                    ElseIf skill = LabelTables.Skill.AssassinArt Then
                        bonus += 30
                    End If
                Case LabelTables.Trait.HitUp
                    If skill = LabelTables.Skill.Focus Then
                        bonus += 20
                    ElseIf skill = LabelTables.Skill.MentalUnity Then
                        bonus += 40
                    End If
                Case LabelTables.Trait.Strength
                    If skill = LabelTables.Skill.StrongMan Then
                        bonus += 50
                    ElseIf skill = LabelTables.Skill.GreatStrength Then
                        bonus += 150
                    End If
            End Select
        Next
        Return bonus
    End Function

    ''' <summary>
    ''' Total of all rolls (SlotFour) for the person and category, or 0 before the first
    ''' AddExtraStat.
    ''' </summary>
    Private Function GetExtraStat(ByVal personId As Integer, ByVal category As LabelTables.SkillCategory) As Integer
        Dim value As Integer = 0
        For Each stat As QuintState In Me.extraStats
            If stat.SlotTwo = personId AndAlso stat.SlotThree = category Then
                value = stat.SlotFour
                Exit For
            End If
        Next
        Return value
    End Function

    ''' <summary>
    ''' True once any extra has been rolled at least once (SlotFive above 0).
    ''' </summary>
    Public Function HasAnyExtraStat() As Boolean
        Dim found As Boolean = False
        For Each stat As QuintState In Me.extraStats
            If stat.SlotFive > 0 Then
                found = True
                Exit For
            End If
        Next
        Return found
    End Function

    ''' <summary>
    ''' Records one more roll for person and category and returns the gain, 1 to 5, which is added
    ''' to SlotFour and through GetExtraStat to later stat results. A new entry gets the smallest
    ''' free SlotOne from 1 to 1000 and a roll count of 1; for an existing one previousCount is the
    ''' count before this roll.
    ''' </summary>
    Public Function AddExtraStat(ByVal personId As Integer, ByVal category As LabelTables.SkillCategory) As Integer
        Dim gained As Integer = 0
        Dim exists As Boolean = False
        Dim person As NamedScoreRecord = [Shared].Events.FindWeapon(personId)
        Dim previousCount As Integer = 0
        For Each stat As QuintState In Me.extraStats
            If stat.SlotTwo = personId AndAlso stat.SlotThree = category Then
                exists = True
                previousCount = stat.SlotFive
                stat.SlotFive += 1
                Exit For
            End If
        Next
        If exists = False Then
            Dim newStat As New QuintState("体験版　僕は王国行政官プラス")

            For counter As Integer = 1 To 1000
                Dim isFree As Boolean = True
                For Each stat As QuintState In Me.extraStats
                    If stat.SlotOne = counter Then
                        isFree = False
                        Exit For
                    End If
                Next
                If isFree = True Then
                    newStat.SlotOne = counter
                    Exit For
                End If
            Next
            newStat.SlotTwo = personId
            newStat.SlotThree = category
            newStat.SlotFive = 1
            Me.extraStats.Add(newStat, "ID" & newStat.SlotOne)
        End If
        ' The seed mixes player workers, person id, turn count, category and previous rolls, so
        ' the same state always gives the same roll; repeated calls in one turn with unchanged
        ' workers differ through previousCount.
        Dim seed As Integer = [Shared].Player.Workers + personId + [Shared].Player.TurnCount + category + previousCount
        gained = Me.RollExtraStat(personId, category, seed, previousCount)
        For Each stat As QuintState In Me.extraStats
            If stat.SlotTwo = personId AndAlso stat.SlotThree = category Then
                stat.SlotFour += gained
                Exit For
            End If
        Next
        Return gained
    End Function

    ''' <summary>
    ''' Walks four steps, each adding the rank's rate and the category's adjustment to a running
    ''' threshold, and returns step + 1 at the first threshold above the roll, else 5. Rank 1 Combat
    ''' (+6 per step) gives thresholds 16, 37, 63 and 94, so a roll of 40 returns 3 and 95 returns
    ''' 5. Ranks outside 1 to 5 add only the adjustment.
    ''' </summary>
    Private Function RollExtraStat(ByVal personId As Integer, ByVal category As LabelTables.SkillCategory, ByVal seed As Integer, ByVal previousCount As Integer) As Integer
        '結果値
        Dim result As Integer = 0
        'リール
        Dim roll As Integer = MiscTools.NextSeededRandom(1, 100, seed)
        Dim person As NamedScoreRecord = [Shared].Events.FindWeapon(personId)
        Dim rank1Rates As Integer() = {10, 15, 20, 25}
        Dim rank2Rates As Integer() = {20, 20, 25, 30}
        Dim rank3Rates As Integer() = {30, 25, 20, 15}
        Dim rank4Rates As Integer() = {40, 30, 20, 10}
        Dim rank5Rates As Integer() = {50, 30, 15, 10}
        Dim threshold As Integer = 0
        For counter As Integer = 0 To 3
            '能力確率
            Select Case person.ScoreValue18
                Case 1
                    threshold += rank1Rates(counter)
                Case 2
                    threshold += rank2Rates(counter)
                Case 3
                    threshold += rank3Rates(counter)
                Case 4
                    threshold += rank4Rates(counter)
                Case 5
                    threshold += rank5Rates(counter)
            End Select
            '補正
            Select Case category
                Case LabelTables.SkillCategory.Combat
                    threshold += 6
                Case LabelTables.SkillCategory.Food
                    threshold -= 6
                Case LabelTables.SkillCategory.Action
                    threshold -= 2
                Case LabelTables.SkillCategory.Exploration
                    threshold += 3
                Case LabelTables.SkillCategory.Stealth
                    threshold -= 4
            End Select
            '終了判定
            If threshold > roll Then
                result = counter + 1
                Exit For
            End If
        Next
        If result = 0 Then result = 5
        Return result
    End Function

    ''' <summary>
    ''' Returns the member's Turns, which IncrementMemberChance raises.
    ''' </summary>
    Public Function GetMemberLimit(ByVal memberId As Integer) As Integer
        Dim limit As Integer = 0
        For Each member As ProgressData In Me.members
            If member.Population = memberId Then
                limit = member.Turns
                Exit For
            End If
        Next
        Return limit
    End Function

    ''' <summary>
    ''' Raises Turns by one for the first matching member.
    ''' </summary>
    Public Sub IncrementMemberChance(ByVal memberId As Integer)
        For Each member As ProgressData In Me.members
            If member.Population = memberId Then
                member.IncreaseTurns(1)
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Copies a text report to the clipboard. For area ids 1 to 30 it lists the area's IsAlive flag
    ''' and each site in that area with its treasure and combo, then marks each combo as findable or
    ''' not. A combo is not findable once any site in an area whose IsAlive is True holds one of its
    ''' treasures.
    ''' </summary>
    Public Sub ExportTreasureListToClipboard()
        Dim siteList As Collection = [Shared].Events.GetTerrains()
        Dim report As String = ""
        For counter As Integer = 1 To 30
            Dim area As CharacterRecord = [Shared].Events.FindUnit(counter)
            report &= "ID = " & counter & " " & [Shared].Kingdom.GetRegionLabel(counter) & " Limit " & area.IsAlive & vbCrLf & vbCrLf
            For Each site As SextetNamedRecord In siteList
                If site.Value3 = counter Then
                    Dim treasure As NamedPairRecord = [Shared].Events.FindEffect(site.Value4)
                    If treasure.SecondValue > 0 Then
                        Dim combo As NamedTripleRecord = [Shared].Events.FindBonus(treasure.SecondValue)
                        report &= site.Label & "(" & site.Value1 & ") 財宝 " & treasure.Label & "(" & treasure.FirstValue & ") Combo " & combo.Label & "(" & combo.FirstValue & ") " & [Shared].Catalog.GetPolicyBonusLabel(combo.SecondValue) & "+" & combo.ThirdValue & vbCrLf
                    Else
                        report &= site.Label & "(" & site.Value1 & ") 財宝 " & treasure.Label & "(" & treasure.FirstValue & ") Combo なし" & vbCrLf
                    End If
                End If
            Next
            report &= vbCrLf
        Next
        report &= vbCrLf
        Dim comboList As Collection = [Shared].Events.GetBonuses()
        For Each combo As NamedTripleRecord In comboList
            Dim isFindable As Boolean = True

            For Each site As SextetNamedRecord In siteList
                If [Shared].Events.FindEffect(site.Value4).SecondValue = combo.FirstValue AndAlso [Shared].Events.FindUnit(site.Value3).IsAlive = True Then
                    isFindable = False
                    Exit For
                End If
            Next
            If isFindable = True Then
                report &= combo.FirstValue & " " & [Shared].Catalog.GetPolicyBonusLabel(combo.SecondValue) & "+" & combo.ThirdValue & "は発見可能" & vbCrLf
            Else
                report &= combo.FirstValue & " " & [Shared].Catalog.GetPolicyBonusLabel(combo.SecondValue) & "+" & combo.ThirdValue & "は発見不可" & vbCrLf
            End If
        Next
        ' Clear then SetText replaces whatever the clipboard held with the report.
        Clipboard.Clear()
        Clipboard.SetText(report)

    End Sub

    ''' <summary>
    ''' Copies a report to the clipboard for persons grouped by slot count 1 to 5. For each person
    ''' it lists every category's level-10 and level-0 values, turns of food at both levels, and
    ''' funds cost per turn and per point of the stats at category indexes 1, 3 and 4. Persons with
    ''' other slot counts are left out.
    ''' </summary>
    Public Sub ExportUnitStatsToClipboard()
        Dim report As String = ""
        Dim personList As Collection = [Shared].Events.GetArmors()

        For count As Integer = 1 To 5
            For Each person As NamedScoreRecord In personList
                If person.ScoreValue2 = count Then
                    ' Sized to GetSetting48 so category indexes can be stored directly; only
                    ' GetSetting47 to GetSetting48 are filled.
                    Dim maxStats([Shared].Catalog.GetSetting48()) As Integer
                    For counter As Integer = [Shared].Catalog.GetSetting47() To [Shared].Catalog.GetSetting48()
                        maxStats(counter) = Me.CalcPersonStat(person.ScoreValue1, counter, 10)
                    Next
                    Dim text As String = "ID" & person.ScoreValue1 & " " & person.Label & " Count = " & person.ScoreValue2 & " Rank = " & person.ScoreValue18 & " Cost = " & person.ScoreValue11 & vbCrLf
                    For counter As Integer = [Shared].Catalog.GetSetting47() To [Shared].Catalog.GetSetting48()
                        Dim initial As Integer = Me.CalcPersonStat(person.ScoreValue1, counter, 0)
                        text = text & [Shared].Catalog.GetSkillCategoryLabel(counter) & " Max = " & maxStats(counter) & "(+" & (maxStats(counter) - initial).ToString & ") Init = " & initial.ToString & " "
                        If counter = 3 Then text &= vbCrLf
                    Next
                    ' Turns use integer division by slot count plus one, like food use in
                    ' ApplyTurnEnd: 20 food with 3 slots lasts 5 turns.
                    Dim maxTurns As Integer = maxStats(2) \ (person.ScoreValue2 + 1)
                    Dim minTurns As Integer = Me.CalcPersonStat(person.ScoreValue1, LabelTables.SkillCategory.Food, 0) \ (person.ScoreValue2 + 1)
                    report &= text & vbCrLf & "Turn Max = " & maxTurns & " Min = " & minTurns & vbCrLf
                    ' / converts the integers to Double, so a zero divisor gives infinity rather
                    ' than an exception; Math.Round keeps two decimals.
                    report &= "TurnCost Max = " & Math.Round(person.ScoreValue11 / maxTurns, 2) & " Min = " & Math.Round(person.ScoreValue11 / minTurns, 2) & vbCrLf
                    report &= "MPCost Max = " & Math.Round(person.ScoreValue11 / maxStats(1), 2) & " Min = " & Math.Round(person.ScoreValue11 / person.ScoreValue6, 2) & vbCrLf
                    report &= "TotalCost Max = " & Math.Round(person.ScoreValue11 / (maxStats(1) * maxTurns), 2) & " Min = " & Math.Round(person.ScoreValue11 / (person.ScoreValue6 * minTurns), 2) & vbCrLf
                    report &= "戦闘CP Max = " & Math.Round(person.ScoreValue11 / maxStats(3), 2) & " Min = " & Math.Round(person.ScoreValue11 / person.ScoreValue8, 2) & vbCrLf
                    report &= "探索CP Max = " & Math.Round(person.ScoreValue11 / maxStats(4), 2) & " Min = " & Math.Round(person.ScoreValue11 / person.ScoreValue9, 2) & vbCrLf & vbCrLf
                End If
            Next
        Next
        Clipboard.Clear()
        Clipboard.SetText(report)
    End Sub

    ''' <summary>
    ''' Copies a per-person report to the clipboard: each category at level 0 and 10, turns of food,
    ''' total of the index 1 stat over those turns, cost per point of that total, a combat power
    ''' figure and cost per power, with a rule line after each person.
    ''' </summary>
    Public Sub ExportPersonStatsToClipboard()
        Dim personList As Collection = [Shared].Events.GetArmors()
        Dim report As String = ""
        For Each person As NamedScoreRecord In personList
            Dim minStats([Shared].Catalog.GetSetting48()) As Integer
            Dim maxStats([Shared].Catalog.GetSetting48()) As Integer
            report &= person.Label & " Cost = " & person.ScoreValue11 & " Rank = " & person.ScoreValue18 & " Person = " & person.ScoreValue2 & vbCrLf & vbCrLf
            For counter As Integer = [Shared].Catalog.GetSetting47() To [Shared].Catalog.GetSetting48()
                minStats(counter) = Me.CalcPersonStat(person.ScoreValue1, counter, 0)
                maxStats(counter) = Me.CalcPersonStat(person.ScoreValue1, counter, 10)
                If counter = 3 Then
                    ' For persons with a building requirement, the level-10 value at index 3 gets
                    ' 4 × rank more and is starred, on top of whatever CalcPersonStat already
                    ' added for the building's current level.
                    If person.ScoreValue17 > 0 Then
                        maxStats(counter) += 4 * person.ScoreValue18
                    End If
                End If
                Dim text As String = [Shared].Catalog.GetSkillCategoryLabel(counter) & " Lv0 = " & minStats(counter) & " Lv10 = " & maxStats(counter) & " +" & (maxStats(counter) - minStats(counter)).ToString
                If counter = 3 Then
                    If person.ScoreValue17 > 0 Then
                        text &= " *"
                    End If

                End If
                report &= text & vbCrLf
            Next
            Dim minTurns As Integer = minStats(2) \ (person.ScoreValue2 + 1)
            Dim maxTurns As Integer = maxStats(2) \ (person.ScoreValue2 + 1)
            report &= "turn Min = " & minTurns & " Max = " & maxTurns & vbCrLf
            ' Total is turns × the index 1 value; ScoreValue11 divided by it gives the funds cost
            ' per point.
            Dim minTotal As Integer = minTurns * minStats(1)
            Dim maxTotal As Integer = maxTurns * maxStats(1)
            report &= "total Min = " & minTotal & " Max = " & maxTotal & vbCrLf
            Dim minActionCost As Double = Math.Round(person.ScoreValue11 / minTotal, 2)
            Dim maxActionCost As Double = Math.Round(person.ScoreValue11 / maxTotal, 2)
            report &= "ActionCP Min = " & minActionCost & " Max = " & maxActionCost & vbCrLf
            Dim minPower As Integer = minStats(3) * person.ScoreValue2
            ' Max power scales by slot count, 1 + rank / 5 and 1.75: an index 3 value of 20 with
            ' two slots at rank 5 gives 20 × 2 × 2 × 1.75 = 140 before CInt rounds.
            Dim maxPower As Integer = CInt(maxStats(3) * person.ScoreValue2 * (1 + person.ScoreValue18 / 5) * 1.75)
            report &= "戦闘力 Min = " & minPower & " Max = " & maxPower & vbCrLf
            Dim minPowerCost As Double = Math.Round(person.ScoreValue11 / minPower, 2)
            Dim maxPowerCost As Double = Math.Round(person.ScoreValue11 / maxPower, 2)
            report &= "戦闘力CP Min = " & minPowerCost & " Max = " & maxPowerCost & vbCrLf
            report &= "===============================" & vbCrLf & vbCrLf
        Next
        Clipboard.Clear()
        Clipboard.SetText(report)
    End Sub

End Class
