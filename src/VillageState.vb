' Keeps the whole map model for one game: a keyed Collection of tile records (PlayerStatus), one
' PersistentSettings record per region, one PersistentBounds record per road, and two
' BoundedCounter values for the current region id and the cached per-turn income. Initialize
' builds a fresh map from a seed and the tables in [Shared].Events, and Serialize and Deserialize
' carry all of it through one slash-separated string. ProcessTurn moves the construction and
' growth countdowns on, credits production, rolls damage and pays out the Income value last
' stored, so anything that changes yield leaves that value stale until RecalculateIncome runs.
' Most other members are linear scans over the tiles by region and plot index or by x,y
' coordinates, plus builders of rows and messages for the screens. The three cursor fields carry
' round-robin state between calls of FindRepairTarget, FindFarmTarget and FindWorkTarget and are
' not saved.
Imports Game.LabelTables

Public Class VillageState
    ''' <summary>
    ''' Passed as the first argument to every BoundedCounter, PlayerStatus, PersistentSettings and
    ''' PersistentBounds created in this class, including the blank records that lookups return when
    ''' nothing matches.
    ''' </summary>
    Private Const ProductName As String = "体験版　僕は王国行政官プラス"

    ''' <summary>
    ''' Tile records keyed "ID" &amp; Stat01. Stat01 is the map-wide tile id, Stat02 the region id,
    ''' Stat03 the 1-based plot index and Stat15/Stat16 the x,y position. Collection.Add throws on a
    ''' duplicate key, so tile ids must stay unique.
    ''' </summary>
    Private tiles As Collection
    ''' <summary>
    ''' Backs CurrentMapId. ResetState writes 20 into it, and Deserialize overwrites that when the
    ''' saved string has a second field.
    ''' </summary>
    Private mapCounter As BoundedCounter
    ''' <summary>
    ''' One record per region keyed "ID" &amp; Offset, where Offset is the region id. Visible marks
    ''' a surveyed region, AutoRepeat and Snap gate one-time awards in ApplyExploration, and
    ''' LowerBound, UpperBound and Step hold the region's job id, assigned count and a step count.
    ''' </summary>
    Private records As Collection
    ''' <summary>
    ''' Road records keyed "ID" &amp; Left, where Left is the 1-based position of the road in
    ''' [Shared].Events.GetCosts. Top and Width hold the two region ids, and Height holds the border
    ''' coordinate that GetRoadDirection turns into an exit tile.
    ''' </summary>
    Private roads As Collection
    ''' <summary>
    ''' Backs Income. Only RecalculateIncome and Deserialize put a computed value here, and
    ''' ProcessTurn pays it out as food.
    ''' </summary>
    Private incomeCounter As BoundedCounter

    ''' <summary>
    ''' Hold the tile ids (Stat01) last returned by FindFarmTarget, FindRepairTarget and
    ''' FindWorkTarget; 0 means the next call starts from the first eligible tile. ProcessTurn
    ''' zeroes all three at the start of each turn, and they are not part of Serialize.
    ''' </summary>
    Private farmCursor, repairCursor, workCursor As Integer
    ''' <summary>
    ''' Region id used as "current" by the overloads without a region argument and by Initialize.
    ''' Initialize reads it right after ResetState stores 20, so the home city and the only starting
    ''' Visible record belong to the region with Id 20.
    ''' </summary>
    Public Property CurrentMapId As Integer
        Get
            Return mapCounter.GetValue
        End Get
        Set(value As Integer)
            mapCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Food credited each turn by ProcessTurn. Assigning it only stores the value;
    ''' RecalculateIncome is what derives it from the tiles.
    ''' </summary>
    Public Property Income As Integer
        Get
            Return incomeCounter.GetValue
        End Get
        Set(value As Integer)
            incomeCounter.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Creates empty collections and counters only. Until Initialize or Deserialize runs there are
    ''' no tiles, so every FindPlot call returns a blank record.
    ''' </summary>
    Public Sub New()
        tiles = New Collection
        mapCounter = New BoundedCounter(ProductName, 0, "")
        records = New Collection
        roads = New Collection
        incomeCounter = New BoundedCounter(ProductName, 0, "")

        farmCursor = 0
        repairCursor = 0
        workCursor = 0
    End Sub
    ''' <summary>
    ''' Clears all map data before a rebuild, so that Initialize or Deserialize never meets keys
    ''' that already exist. The three cursors are left as they are.
    ''' </summary>
    Private Sub ResetState()
        tiles.Clear()
        mapCounter.SetValue(20)
        records.Clear()
        roads.Clear()
        incomeCounter.SetValue(0)
    End Sub
    ''' <summary>
    ''' Writes five fields joined by "/": tiles, current region id, region records, roads, and
    ''' income. Items inside a field are joined by ":". For example, tiles "a" and "b", region 20,
    ''' one record "p", one road "r" and income 5 give "a:b/20/p/r/5". Deserialize splits on the
    ''' same two characters, so no item string may contain "/" or ":".
    ''' </summary>
    Public Function Serialize() As String
        Dim li As String = ""
        Dim sa(4) As String
        Dim tile As PlayerStatus

        For Each tile In tiles
            ' Each item is followed by ":", and RemoveLastChar on the next line strips the final
            ' one.
            sa(0) = sa(0) & tile.ToDelimitedString & ":"
        Next
        sa(0) = MiscTools.RemoveLastChar(sa(0))
        sa(1) = mapCounter.GetValue
        Dim paint As PersistentSettings
        For Each paint In records
            sa(2) = sa(2) & paint.Serialize & ":"
        Next
        sa(2) = MiscTools.RemoveLastChar(sa(2))

        Dim track As PersistentBounds
        For Each track In roads
            sa(3) = sa(3) & track.Serialize & ":"
        Next
        sa(3) = MiscTools.RemoveLastChar(sa(3))

        sa(4) = incomeCounter.GetValue
        ' Join puts the five array slots in index order, which is the order Deserialize reads them
        ' back.
        li = Join(sa, "/")
        Return li
    End Function
    ''' <summary>
    ''' Rebuilds state from a Serialize string. Each field is read only if the split produced it, so
    ''' a shorter string loads with ResetState's defaults for the fields at the end (region 20,
    ''' income 0). A non-numeric region or income field makes CInt throw, and a repeated tile id
    ''' makes Collection.Add throw.
    ''' </summary>
    Public Sub Deserialize(ByVal da As String)
        Dim sa() As String = da.Split("/")

        ' ResetState must come first: every Add below uses a key, and keys left from the old state
        ' would collide.
        ResetState()

        Dim sb() As String
        ' A field that is empty after splitting adds nothing, so an empty collection survives a
        ' round trip as an empty field.
        If (UBound(sa) >= 0) Then
            If (sa(0) <> "") Then
                sb = sa(0).Split(":")
                For i As Integer = 0 To sb.Length - 1
                    Dim tl As New PlayerStatus(ProductName, sb(i))
                    ' The key must be "ID" & Stat01 exactly, because FindPlotById looks tiles up
                    ' by that string.
                    tiles.Add(tl, "ID" & tl.Stat01)
                Next
            End If
        End If

        If (UBound(sa) >= 1) Then
            ' Stored through the BoundedCounter, whose own rules apply to the value.
            mapCounter.SetValue(CInt(sa(1)))
        End If

        If (UBound(sa) >= 2) Then
            If (sa(2) <> "") Then
                sb = sa(2).Split(":")
                For i As Integer = 0 To sb.Length - 1
                    Dim pt As New PersistentSettings(ProductName, sb(i))
                    records.Add(pt, "ID" & pt.Offset)
                Next
            End If
        End If

        If (UBound(sa) >= 3) Then
            If (sa(3) <> "") Then
                sb = sa(3).Split(":")
                For i As Integer = 0 To sb.Length - 1
                    Dim ea As New PersistentBounds(ProductName, sb(i))
                    roads.Add(ea, "ID" & ea.Left)
                Next
            End If
        End If

        If (UBound(sa) >= 4) Then
            incomeCounter.SetValue(CInt(sa(4)))
        End If

    End Sub

    '新しいゲームの地図を作る（エリア、タイル、街道、迷宮、資源、本拠地）
    Public Sub Initialize(ByVal seed As Integer)
        ' Reset first so that calling Initialize on a state that already holds a map does not
        ' raise duplicate-key errors in the Add calls below.
        ResetState()
        ' Roads come from GetCosts and their own seeded selection, so they do not consume values
        ' from the Random created next.
        GenerateRoads(seed)

        ' Seeding System.Random makes tile generation below repeat exactly for the same seed and
        ' the same table contents.
        Dim rnd As New Random(seed)
        ' ReadCounter3 is the region width and ReadCounter2 the height, as ToCoordinates and
        ' CanMove use them. A width of 7 and height of 5, which the edge tests in FindMoveTarget
        ' and GetRoadDirection assume, give 35 plots per region.
        Dim width As Integer = [Shared].Events.ReadCounter3
        Dim count As Integer = width * [Shared].Events.ReadCounter2
        ' tileId keeps counting across regions, so Stat01 runs 1, 2, 3 and so on over the whole
        ' map and is unique. With 35 plots per region, the second region's tiles start at 36.
        Dim tileId As Integer = 0
        ' Each CharacterRecord from GetUnits is one region. Its Id becomes Stat02 of its tiles,
        ' its Speed is read as a Terrain value, and its Health is used as the region's difficulty
        ' throughout this class.
        For Each za As CharacterRecord In [Shared].Events.GetUnits
            Dim pa As New PersistentSettings(ProductName)
            pa.Offset = za.Id
            ' Only the current region starts surveyed. The others become Visible through
            ' MarkSurveyed when ApplyExploration reaches them along a road.
            pa.Visible = (za.Id = CurrentMapId)
            records.Add(pa, "ID" & pa.Offset)

            'エリアの地形で多い土地
            Dim main As LandForm = LandForm.Plains
            ' Chooses the land form that fills most tiles: Mountain and Hills regions favour
            ' Mountain, Valley favours Valley, and every other terrain falls back to Plains.
            Select Case CType(za.Speed, Terrain)
                Case Terrain.Mountain, Terrain.Hills
                    main = LandForm.Mountain
                Case Terrain.Valley
                    main = LandForm.Valley
            End Select
            ' Plot indexes are 1-based and row-major. ToCoordinates turns each one into the x,y
            ' that the coordinate lookups use.
            For plot As Integer = 1 To count
                tileId += 1
                Dim ti As New PlayerStatus(ProductName)
                Dim px, py As Integer
                ToCoordinates(plot, px, py)
                With ti
                    .Stat01 = tileId
                    .Stat02 = za.Id
                    .Stat03 = plot
                    .Stat15 = px
                    .Stat16 = py
                    ' 55% of tiles take the region's main form. The rest take a uniform value from
                    ' LandForm.Plains through LandForm.Sea, because Random.Next excludes its upper
                    ' bound; that draw can land on the main form again.
                    If (rnd.Next(1, 101) <= 55) Then
                        .Stat07 = main
                    Else
                        .Stat07 = rnd.Next(LandForm.Plains, LandForm.Sea + 1)
                    End If
                    ' Habitat is rolled only on Plains and Mountain tiles. Forest is tried first
                    ' at 50% in Forest regions and 15% elsewhere. Marsh is rolled only if Forest
                    ' failed and only on Plains, so in a Marsh region the real marsh chance is
                    ' 0.85 × 40% = 34%, and elsewhere it is 0.85 × 5% = 4.25%.
                    If (.Stat07 = LandForm.Plains OrElse .Stat07 = LandForm.Mountain) Then
                        If (rnd.Next(1, 101) <= If(za.Speed = Terrain.Forest, 50, 15)) Then
                            .Stat17 = Habitat.Forest
                        ElseIf (.Stat07 = LandForm.Plains AndAlso rnd.Next(1, 101) <= If(za.Speed = Terrain.Marsh, 40, 5)) Then
                            .Stat17 = Habitat.Marsh
                        End If
                    End If
                    '肥沃度、気温、降水量
                    .Stat09 = rnd.Next(1, 4)
                    .Stat10 = rnd.Next(1, 4)
                    .Stat11 = rnd.Next(1, 4)
                End With
                ' Added under the same key format that Deserialize and FindPlotById use.
                tiles.Add(ti, "ID" & ti.Stat01)
            Next

            '本拠地はエリア中央の都市
            If (za.Id = CurrentMapId) Then
                ' The home plot is the centre cell. With width 7 and height 5, (7+1)\2 = 4 and
                ' (5+1)\2 = 3 give (4,3). It is forced to Plains and its habitat is cleared, so it
                ' stays plain ground whatever was rolled above.
                Dim home As PlayerStatus = FindPlot(za.Id, (width + 1) \ 2, ([Shared].Events.ReadCounter2 + 1) \ 2)
                home.Stat05 = MapSpotType.City
                home.Stat07 = LandForm.Plains
                home.Stat17 = 0
            End If

            '迷宮を空きタイルに置き、その位置を部隊側へ知らせる
            For Each siteId As Integer In [Shared].Military.GetMemberIdsOfGroup(za.Id)
                ' Labyrinth sites are placed by repeated random draws until an empty tile (Stat05
                ' = 0) turns up. The loop ends only if the region still has a free plot for every
                ' member of the group.
                Dim ti As PlayerStatus
                Do
                    ti = FindPlot(za.Id, rnd.Next(1, count + 1))
                Loop Until ti.Stat05 = 0
                ' The site is reported back to [Shared].Military as region, y (Stat16), x
                ' (Stat15). BuildAlerts later calls FindMemberId with the same y-then-x order.
                ti.Stat05 = MapSpotType.Labyrinth
                [Shared].Military.SetMemberDetails(siteId, za.Id, ti.Stat16, ti.Stat15)
            Next
        Next

        '資源
        For Each tally As QuadTally In [Shared].Events.GetStages
            ' Each stage tally places resource item Value2 in region Value1 on up to Value3 tiles.
            ' Candidates are tiles with no building and no resource whose terrain fits the item,
            ' as FindCandidatePlots decides.
            Dim c As Collection = FindCandidatePlots(tally.Value1, tally.Value2)
            ' Math.Min caps the placements at the number of candidates. For example, Value3 = 3
            ' with only 2 fitting tiles places 2 resources, and no tile is used twice.
            For i As Integer = 1 To Math.Min(tally.Value3, c.Count)
                Dim k As Integer = rnd.Next(1, c.Count + 1)
                Dim ti As PlayerStatus = c(k)
                ti.Stat08 = tally.Value2
                ' Removing the chosen tile from the candidate list prevents it from being picked
                ' again for this item. Its Stat08 is also now set, so FindCandidatePlots leaves it
                ' out for later items.
                c.Remove(k)
            Next
        Next

        '本拠地とその周りが見える
        Dim ct As PlayerStatus = FindPlot(CurrentMapId, FindFarmColumn(CurrentMapId))
        ' Opens the home tile and marks it fully explored (Stat04 = 100 with Flag06), the same
        ' state ApplyExploration leaves a tile in when it reaches 100.
        ct.Flag14 = True
        ct.Flag06 = True
        ct.Stat04 = 100
        ' Only the four tiles next to the home plot become open. Everything else starts closed and
        ' opens through ApplyExploration.
        OpenNeighbors(CurrentMapId, ct.Stat15, ct.Stat16)
    End Sub

    ''' <summary>
    ''' Runs one turn over every tile and appends report entries to dx. The order is countdowns and
    ''' production in one pass, then the food payout, farm and mine damage, an earthquake roll, a
    ''' count of damaged tiles, and finally the decree bonuses.
    ''' </summary>
    Public Sub ProcessTurn(ByRef dx As Collection)

        ' The target cursors restart each turn, so FindRepairTarget, FindFarmTarget and
        ' FindWorkTarget begin from the first eligible tile again.
        farmCursor = 0
        workCursor = 0
        repairCursor = 0
        Dim br As Integer = 0

        ' Food is the Income cached by the last RecalculateIncome call. It is not recomputed from
        ' the tiles here.
        Dim food As Integer
        food = Income

        Dim pro As Integer = 0

        Dim products As New Collection
        Dim farmPlots As New Collection
        Dim minePlots As New Collection

        '収入
        Dim ber As Integer = [Shared].Population.GetMaxLevel(BuildingType.AgriculturalSchool)

        ' Stat21 is a construction countdown and Stat22 a growth countdown. Growth moves only
        ' while construction is finished: a tile with Stat21 > 0 loses Stat21, and only a tile
        ' already at 0 loses Stat22.
        For Each tile As PlayerStatus In tiles
            Dim ti As PlayerStatus = tile
            If (ti.Stat21 > 0) Then
                With ti
                    .Stat21 -= 1
                    ' The BuilderPriority decree takes a second point off, clamped at 0. A tile at
                    ' 1 therefore finishes this turn either way, and a tile at 3 drops straight to
                    ' 1.
                    If ([Shared].Player.HasDecree(CityPolicy.BuilderPriority)) Then
                        .Stat21 -= 1
                        If (.Stat21 < 0) Then
                            .Stat21 = 0
                        End If
                    End If
                    ' br counts only the tiles whose countdown reaches 0 during this turn. Tiles
                    ' that were already at 0 are not counted.
                    If (.Stat21 = 0) Then
                        br += 1
                    End If
                End With
            ElseIf (ti.Stat22 > 0) Then
                With ti
                    .Stat22 -= 1
                End With
            End If
            ' This extra roll runs after the step above, including on the turn construction just
            ' finished, so a tile can lose two growth points in one turn.
            If (ti.Stat22 > 0) Then
                ' The chance in percent is school level × 15 + half the remaining growth. For
                ' example, level 2 with Stat22 = 10 gives 30 + 5 = 35%. With no school (level 0)
                ' the roll never happens.
                If (ber > 0 AndAlso MiscTools.NextRandom(1, 100) <= ber * 15 + ti.Stat22 \ 2) Then
                    ti.Stat22 -= 1
                End If
            End If
            '修復が終わると生産を始める
            If (ti.Stat21 = 0 AndAlso ti.Stat23 > 0 AndAlso ti.Stat05 > 0 AndAlso ti.Stat22 = 0 AndAlso ti.Stat19 = 0) Then
                ' A tile yields its crop only when construction is finished, a crop is set, growth
                ' is complete, the tile has no damage, and IsBuildableHere confirms exact
                ' staffing. The three branches are exclusive, so a tile produces at most one unit
                ' per turn.
                If (IsBuildableHere(tile)) Then
                    ' When the stats module has a task for this tile id, the unit goes to
                    ' MarkDelivered and SetCount(item, 1) instead of being added to stock.
                    If ([Shared].Stats.HasTask(ti.Stat01) = False) Then
                        [Shared].Stats.AddStock(ti.Stat23, 1)
                    Else
                        [Shared].Stats.MarkDelivered(ti.Stat01)
                        [Shared].Stats.SetCount(ti.Stat23, 1)
                    End If
                    ' pro counts units, while products keeps one row per item id with a running
                    ' count. Both feed the report below.
                    pro += 1
                    GraphicsHelpers.AddOrIncrementCount(products, ti.Stat23, 1)
                End If
            ElseIf (ti.Stat21 = 0 AndAlso ti.Stat05 > 0 AndAlso ti.Stat08 > 0 AndAlso ti.Stat19 = 0) Then
                ' A resource tile produces only when the building on it is the kind its resource
                ' calls for. The faction record's Value2 must equal the legacy kind of the tile's
                ' Stat05.
                If ([Shared].Events.FindFaction(ti.Stat08).Value2 = [Shared].ToLegacyKind(CType(ti.Stat05, MapSpotType))) Then
                    If (IsBuildableHere(tile)) Then
                        If ([Shared].Stats.HasTask(ti.Stat01) = False) Then
                            [Shared].Stats.AddStock(ti.Stat08, 1)
                        Else
                            [Shared].Stats.MarkDelivered(ti.Stat01)
                            [Shared].Stats.SetCount(ti.Stat08, 1)
                        End If
                        pro += 1
                        GraphicsHelpers.AddOrIncrementCount(products, ti.Stat08, 1)
                    End If
                End If
            ElseIf ti.Stat21 = 0 AndAlso ti.Stat05 = 10 AndAlso IsBuildableHere(tile) AndAlso ti.Stat19 = 0 Then
                pro += 1
                If ([Shared].Stats.HasTask(ti.Stat01) = False) Then
                    [Shared].Stats.AddStock(88, 1)
                Else
                    [Shared].Stats.MarkDelivered(ti.Stat01)
                    [Shared].Stats.SetCount(88, 1)
                End If
                GraphicsHelpers.AddOrIncrementCount(products, 88, 1)
            End If

            ' Finished, undamaged, fully grown tiles of kinds 3, 4 and 9 with a crop go into the
            ' farm damage roll. Kind 5 tiles with no damage go into the mine roll. No other tiles
            ' can take damage from those two rolls.
            If (ti.Stat05 = 3 OrElse ti.Stat05 = 9 OrElse ti.Stat05 = 4) Then
                If (ti.Stat21 = 0 AndAlso ti.Stat19 = 0 AndAlso ti.Stat23 > 0 AndAlso ti.Stat22 = 0) Then
                    farmPlots.Add(tile)
                End If
            End If
            If (ti.Stat05 = 5 AndAlso ti.Stat21 = 0 AndAlso ti.Stat19 = 0) Then
                minePlots.Add(tile)
            End If
            ' Stat24 decays each turn by NextRandom(1, 3) and is clamped at 0. AddPlotProgress and
            ' SpreadProgress raise it, capped at 100.
            If (ti.Stat24 > 0) Then
                With ti
                    .Stat24 -= MiscTools.NextRandom(1, 3)
                    If (ti.Stat24 < 0) Then
                        ti.Stat24 = 0
                    End If
                End With
            End If
        Next
        ' The br value and message go into dx through AddTextEntry. The colour strings are
        ' six-hex-digit RGB values.
        [Shared].AddTextEntry(dx, "build", br, br & "カ所の改善が完成しました", False, 0, "ffff00")
        [Shared].AddTextEntry(dx, "food", food, "改善で食料" & food & "が生産しました", False, 0, "ffffff")
        ' The food reported is the same Income amount paid to the player here, regardless of which
        ' tiles produced this turn.
        [Shared].Player.AddFood(food)

        ' products.Count is the number of distinct items, while pro is the total number of units.
        ' Three farms on item A and one mine on item B give 2 and 4.
        [Shared].AddTextEntry(dx, "product", products.Count, "改善で生産物" & pro & "個を生産しました", True, 200, "ffffff")
        ' Each ordered row carries the item id in text 0 and its count in text 1, and one report
        ' line is written per item.
        Dim ordered As Collection = MiscTools.CollectOrderedItems(products, 1, False)
        If (ordered.Count > 0) Then

            For i As Integer = 1 To ordered.Count
                Dim row As FieldRow = ordered(i)
                [Shared].AddTextEntry(dx, "product" & i, row.GetText(1), [Shared].Stats.GetItemName(row.GetText(0)) & "を" & row.GetText(1) & "個", False, 0, "ffffff")
            Next
        End If

        '畑が被害を受けた
        Dim da As Integer = 0

        ' Farm damage starts only after turn 48. CreateRandomSelection gives one seeded value per
        ' farm tile, in the same order as the loop, so rv has exactly farmPlots.Count entries.
        If (farmPlots.Count > 0) Then
            If ([Shared].Player.TurnCount > 48) Then
                Dim rv As Integer() = MiscTools.CreateRandomSelection(farmPlots.Count, 1, 10000, [Shared].Player.Workers + [Shared].Player.TurnCount)
                Dim i1 As Integer = 0

                For Each ti As PlayerStatus In farmPlots

                    Dim ch As CharacterRecord = [Shared].Events.FindUnit(ti.Stat02)

                    ' The value from rv seeds er, and er seeds the damage amount. Whether damage
                    ' happens at all, though, uses the unseeded NextRandom on the next lines.
                    Dim Num As Integer = rv(i1)
                    Dim er As Integer = MiscTools.NextSeededRandom(1, 100, Num)
                    i1 += 1
                    Dim probil As Integer = 5
                    If ([Shared].Player.HasDecree(CityPolicy.HerbicideSpray) = True) Then probil = 1
                    ' The chance is 5% per farm tile, or 1% under the HerbicideSpray decree.
                    If (MiscTools.NextRandom(1, 100) <= probil) Then

                        ' Damage is added to Stat19 over the range 3 + Health to 8 + 2 × Health. A
                        ' region with Health 2 gives 5 to 12 points. The same Stat19 sets the
                        ' repair cost in GetRepairCost.
                        ti.IncreaseStat19(MiscTools.NextSeededRandom(3 + ch.Health, 8 + ch.Health * 2, er))
                        da += 1
                    End If
                Next

            End If
        End If
        [Shared].AddTextEntry(dx, "damagefarm", da, "改善が雑草の被害を受けています(" & da & "件)", False, 0, "ff0000")

        '鉱山が被害を受けた
        Dim dm As Integer = 0

        ' Mines follow the same scheme as farms, with a 7% chance that drops to 1% under the
        ' SafetyFirst decree.
        If (minePlots.Count > 0) Then
            If ([Shared].Player.TurnCount > 48) Then
                Dim rv As Integer() = MiscTools.CreateRandomSelection(minePlots.Count, 1, 10000, [Shared].Player.Workers + [Shared].Player.TurnCount)
                Dim i1 As Integer = 0
                For Each ti As PlayerStatus In minePlots

                    Dim ch As CharacterRecord = [Shared].Events.FindUnit(ti.Stat02)

                    Dim Num As Integer = rv(i1)
                    Dim er As Integer = MiscTools.NextSeededRandom(1, 100, Num)
                    i1 += 1
                    Dim probil As Integer = 7
                    If ([Shared].Player.HasDecree(CityPolicy.SafetyFirst) = True) Then probil = 1
                    If (MiscTools.NextRandom(1, 100) <= probil) Then

                        ti.IncreaseStat19(MiscTools.NextSeededRandom(3 + ch.Health, 8 + ch.Health * 2, er))
                        dm += 1
                    End If
                Next

            End If
        End If
        [Shared].AddTextEntry(dx, "damagemine", dm, "鉱山で落石が発生しました(" & dm & "件)", False, 0, "ff0000")

        '地震
        If ([Shared].Player.Year > 5 AndAlso [Shared].Player.TurnOfSeason = 12) Then
            Dim er As Integer = [Shared].Player.Workers + [Shared].Player.TurnCount
            ' The roll is seeded by workers plus turn count, so it gives the same result for the
            ' same two values. qr ≤ 5 is a 5% band of the 1–100 range.
            Dim qr As Integer = MiscTools.NextSeededRandom(1, 100, er)

            MiscTools.LogValues("seed", er, qr, "", False, True)
            If (qr <= 5) Then

                Dim eew As New Collection
                ' Only surveyed regions (Visible records) can be struck.
                For Each pa As PersistentSettings In records
                    If (pa.Visible = True) Then
                        eew.Add(pa)
                    End If
                Next

                If (eew.Count > 0) Then
                    Dim dm2 As Integer = 0
                    ' The struck region is picked with the same seed er, so the choice also
                    ' follows from workers plus turn count.
                    Dim hit As PersistentSettings = eew(MiscTools.NextSeededRandom(1, eew.Count, er))
                    Dim cx As CharacterRecord = [Shared].Events.FindUnit(hit.Offset)

                    MiscTools.LogValues(hit.Offset, cx.Name, "", "", False, True)

                    For Each tile As PlayerStatus In tiles
                        Dim ti As PlayerStatus = tile
                        ' Only finished buildings in the struck region are hit. Tiles still under
                        ' construction (Stat21 > 0) and empty tiles are untouched.
                        If (ti.Stat02 = hit.Offset AndAlso ti.Stat05 > 0 AndAlso ti.Stat21 = 0) Then
                            Dim kind = CType(ti.Stat05, MapSpotType)
                            Select Case kind
                                ' Buildings of these three kinds are spared. Every other building
                                ' takes 40 to 80 damage, seeded by er plus its tile id, so tiles
                                ' get different amounts in a repeatable way.
                                Case MapSpotType.City, MapSpotType.Fort, MapSpotType.Labyrinth
                                Case Else
                                    ti.IncreaseStat19(MiscTools.NextSeededRandom(40, 80, er + ti.Stat01))
                                    dm2 += 1
                            End Select

                        End If
                    Next
                    [Shared].AddTextEntry(dx, "earthquake", dm2, GetRegionLabel(cx.Id) & "で地震が発生しました(被害" & dm2 & "件)", False, 0, "ff0000")


                End If
            End If

        End If

        'ペナルティのある改善の数
        Dim dm3 As Integer = 0
        ' dm3 counts every tile that still carries damage, including damage from earlier turns,
        ' not only what happened this turn.
        For Each tile As PlayerStatus In tiles
            Dim ti As PlayerStatus = tile
            If (ti.Stat19 > 0) Then dm3 += 1
        Next
        [Shared].AddTextEntry(dx, "damageimp", dm3, "修復が必要な改善が" & dm3 & "件あります", False, 0, "ff0000")

        '買取
        If ([Shared].Player.HasDecree(CityPolicy.ResourceBuyback)) Then
            Dim count As Integer = 0
            For Each tile As PlayerStatus In tiles
                Dim ti As PlayerStatus = tile
                If (ti.Stat05 > 0 AndAlso ti.Stat21 = 0 AndAlso MiscTools.NextRandom(1, 100) <= 15) Then
                    count += 1
                End If
            Next
            [Shared].Player.AddMaterials(count)
            [Shared].AddTextEntry(dx, "kaitori", count, "改善から" & count & "個の資源を買取しました", False, 0, "ffff00")
        End If
        '森林管理
        If ([Shared].Player.HasDecree(CityPolicy.ForestManagement)) Then
            ' RollSurveyFind gives each surveyed region a 25% chance of adding 1 to 2 × Health
            ' food, and the total is paid to the player.
            Dim nokei As Integer = RollSurveyFind()
            [Shared].Player.AddFood(nokei)
            [Shared].AddTextEntry(dx, "sinrinkanri", nokei, "条例『森林管理』で食料" & nokei & "を入手しました", False, 0, "ffff00")
        End If
    End Sub
    ''' <summary>
    ''' Zeroes the assigned count (UpperBound) of every region record, which makes the full job
    ''' capacity show as open again in HasOpenSlots and GetOpenSlots. It then refreshes Income.
    ''' </summary>
    Public Sub ResetWorkerProgress(ByRef Skim As Collection)
        For Each pa As PersistentSettings In records
            pa.UpperBound = 0
        Next


        RecalculateIncome()
    End Sub
    ''' <summary>
    ''' Maps the agricultural school level to a (level, percent) pair: 1 → 20, 2 → 40, 3 → 60, 4 →
    ''' 100. Any other level, including 0, gives level 0 and percent 0.
    ''' </summary>
    Public Sub GetLevelRange(ByRef level As Integer, ByRef percent As Integer)
        Dim ber As Integer = [Shared].Population.GetMaxLevel(BuildingType.AgriculturalSchool)
        level = 0
        percent = 0
        If (ber > 0) Then
            level = ber
        End If

        Select Case ber
            Case 1
                percent = 20
            Case 2
                percent = 40
            Case 3
                percent = 60
            Case 4
                percent = 100
        End Select
    End Sub
    ''' <summary>
    ''' Rebuilds Income with the same branch order ProcessTurn uses for crop tiles and matching
    ''' resource tiles, adding [Shared].Population.TotalLevelBonus. Staffing (IsBuildableHere) and
    ''' tasks are not part of these conditions.
    ''' </summary>
    Public Sub RecalculateIncome()
        Dim food As Integer = 0
        Dim ber As Integer = [Shared].Population.GetMaxLevel(BuildingType.AgriculturalSchool)
        Dim rez, cut As Integer
        ' rez and cut are the pair from GetLevelRange, passed to IncreaseByPercent for each crop
        ' yield.
        GetLevelRange(rez, cut)

        For Each tile As PlayerStatus In tiles
            Dim ti As PlayerStatus = tile
            If (ti.Stat21 = 0 AndAlso ti.Stat23 > 0 AndAlso ti.Stat05 > 0 AndAlso ti.Stat22 = 0 AndAlso ti.Stat19 = 0) Then
                Dim k As OctetRecord = [Shared].Events.FindSkill(ti.Stat23)
                ' The school boost applies only to positive crop yields. A zero or negative skill
                ' Value6 is added unchanged.
                If (ber > 0 AndAlso k.Value6 > 0) Then
                    food += GraphicsHelpers.IncreaseByPercent(k.Value6, rez, cut, True)
                Else
                    food += k.Value6
                End If

            ElseIf (ti.Stat21 = 0 AndAlso ti.Stat05 > 0 AndAlso ti.Stat08 > 0 AndAlso ti.Stat19 = 0) Then
                ' Resource tiles count only when the building matches the resource, the same test
                ' as in ProcessTurn. Their yield is the scenario record's Value4, not a skill
                ' value.
                If ([Shared].Events.FindFaction(ti.Stat08).Value2 = [Shared].ToLegacyKind(CType(ti.Stat05, MapSpotType))) Then
                    Dim k As QuadRecord = [Shared].Events.FindScenario(ti.Stat08)
                    food += k.Value4
                End If
            End If
        Next

        ' The population bonus is added once, whatever the number of tiles.
        Income = food + [Shared].Population.TotalLevelBonus()
    End Sub

    ''' <summary>
    ''' True only when the tile has a building and the count from CountFourthTypeInGroup for its
    ''' tile id equals the building kind's Value3 exactly. With Value3 = 2, a count of 1 and a count
    ''' of 3 both give False.
    ''' </summary>
    Public Function IsBuildableHere(ByVal tile As PlayerStatus) As Boolean
        Dim ans As Boolean = False

        Dim gr As Integer = [Shared].Satisfaction.CountFourthTypeInGroup(tile.Stat01)
        If (tile.Stat05 > 0) Then

            With [Shared].Events.FindMap(tile.Stat05)
                If (gr = .Value3) Then
                    ans = True
                End If

            End With

        End If

        Return ans
    End Function
    ''' <summary>
    ''' Adds GetTransportCost for every finished building that has a crop set. Tiles under
    ''' construction or without a crop cost nothing.
    ''' </summary>
    Public Function GetTotalTransportCost() As Integer
        Dim wage As Integer = 0

        For Each tile As PlayerStatus In tiles
            With tile
                If (.Stat05 > 0 AndAlso .Stat21 = 0 AndAlso .Stat23 > 0) Then
                    wage += GetTransportCost(tile, .Stat23)
                End If

            End With
        Next
        Return wage
    End Function

    ''' <summary>
    ''' Total upkeep is the transport cost plus Value5 of every finished building's kind. Buildings
    ''' still under construction are left out here, although AddUpkeepRows lists them.
    ''' </summary>
    Public Function GetTotalUpkeep() As Integer
        Dim wage As Integer = GetTotalTransportCost()
        For Each tile As PlayerStatus In tiles
            With tile
                If (.Stat05 > 0 AndAlso .Stat21 = 0) Then
                    With [Shared].Events.FindMap(.Stat05)
                        wage += .Value5
                    End With

                End If

            End With
        Next

        Return wage
    End Function

    ''' <summary>
    ''' Adds the absolute gaps between the crop's requirements (Value3, Value5, Value4) and the
    ''' tile's Stat10, Stat09 and Stat11. A requirement of 0 is ignored. The sum is multiplied by 50
    ''' with no school, or by 30, 20, 10 or 5 for levels 1 to 4, the same figure GetTransportCost
    ''' gives. If anything throws, ans keeps its value at that point, 0 when the lookup itself
    ''' fails.
    ''' </summary>
    Public Function GetDistanceCost(ByVal k As PlayerStatus, ByVal cropId As Integer) As Integer
        Dim ans As Integer = 0
        Try
            Dim qa As Integer = 0
            Dim ca As OctetRecord = [Shared].Events.FindSkill(cropId)
            If (ca.Value3 > 0) Then
                qa += Math.Abs(ca.Value3 - k.Stat10)
            End If
            If (ca.Value5 > 0) Then
                qa += Math.Abs(ca.Value5 - k.Stat09)
            End If
            If (ca.Value4 > 0) Then
                qa += Math.Abs(ca.Value4 - k.Stat11)
            End If
            ' Example: requirements 3 and 2 against tile values 1 and 2 give gaps 2 and 0, so qa =
            ' 2. At level 0 the result is 100, at level 4 it is 10.
            Select Case [Shared].Population.GetMaxLevel(BuildingType.AgriculturalSchool)
                Case 1
                    ans = qa * 30
                Case 2
                    ans = qa * 20
                Case 3
                    ans = qa * 10
                Case 4
                    ans = qa * 5
                Case Else
                    ans = qa * 50

            End Select

        Catch Ex As Exception
        End Try

        Return ans
    End Function

    ''' <summary>
    ''' Returns the tiles in one region that can take resource itemId. A tile qualifies only with no
    ''' building, not open, no resource yet, and terrain matching the item's group. An item id in
    ''' none of the groups gets an empty list, so that tally places nothing.
    ''' </summary>
    Private Function FindCandidatePlots(regionId As Integer, itemId As Integer) As Collection
        Dim c As Collection = New Collection

        [Shared].Events.FindUnit(regionId)

        For Each s As PlayerStatus In tiles
            With s
                If (.Stat02 = regionId AndAlso .Stat05 = 0 AndAlso .Flag14 = False AndAlso .Stat08 = 0) Then
                    Dim aca As Boolean = False
                    Dim landKind = CType(.Stat07, LandForm)
                    Dim habitatKind = CType(.Stat17, Habitat)
                    ' Groups by item id: forest habitat; mountain land; marsh habitat; plains with
                    ' no habitat; sea; valley. Only the listed ids are placed.
                    Select Case itemId
                        Case 80, 83, 84
                            Select Case habitatKind
                                Case Habitat.Forest
                                    aca = True
                            End Select
                        Case 61, 62, 68, 69, 70, 71
                            Select Case landKind
                                Case LandForm.Mountain
                                    aca = True
                            End Select
                        Case 60, 66, 73
                            Select Case habitatKind
                                Case Habitat.Marsh
                                    aca = True
                            End Select
                        Case 64, 75, 78
                            If (habitatKind = Habitat.None AndAlso landKind = LandForm.Plains) Then
                                aca = True
                            End If
                        Case 79, 81, 82, 85
                            Select Case landKind
                                Case LandForm.Sea
                                    aca = True
                            End Select
                        Case 63, 65, 67, 72, 74, 76, 77
                            Select Case landKind
                                Case LandForm.Valley
                                    aca = True
                            End Select
                    End Select
                    If (aca = True) Then
                        c.Add(s)
                    End If

                End If
            End With
        Next
        Return c
    End Function
    ''' <summary>
    ''' Creates one road record per GetCosts pair, in table order. Left is the 1-based index and
    ''' serves as the key; Top and Width copy the pair's two region ids.
    ''' </summary>
    Private Sub GenerateRoads(seed As Integer)
        Dim ig As Collection = [Shared].Events.GetCosts

        Dim seeds() As Integer
        ' One seeded value per road, taken from a 0-based array, hence seeds(i - 1) in the loop
        ' that runs from 1.
        seeds = MiscTools.CreateRandomSelection(ig.Count, 1, 100, seed)
        For i As Integer = 1 To ig.Count
            Dim ja As PairRecord = CType(ig(i), PairRecord)
            Dim cta As New PersistentBounds(ProductName)
            With cta
                .Top = ja.Value1
                .Width = ja.Value2
                .Left = i
                ' A pair whose ids differ by one draws from NextSeededRandom(1, 5); any other pair
                ' draws from (2, 6). GetRoadDirection uses Height as the y of the exit on a left
                ' or right border and as the x on a top or bottom border.
                If (.Width - .Top = 1) Then
                    .Height = CInt(MiscTools.NextSeededRandom(1, 5, seeds(i - 1)))
                Else
                    .Height = CInt(MiscTools.NextSeededRandom(2, 6, seeds(i - 1)))
                End If
            End With
            roads.Add(cta, "ID" & cta.Left)
        Next
    End Sub

    ''' <summary>
    ''' Sums raw yields: crop Value6 for grown, undamaged crop tiles, and scenario Value4 for
    ''' matching resource tiles. Unlike RecalculateIncome it has no construction check, no school
    ''' boost and no population bonus.
    ''' </summary>
    Public Function GetTotalYield() As Integer
        Dim food As Integer = 0
        For Each tile As PlayerStatus In tiles
            With tile
                If (.Stat23 > 0 AndAlso .Stat05 > 0 AndAlso .Stat22 = 0 AndAlso .Stat19 = 0) Then
                    With [Shared].Events.FindSkill(.Stat23)
                        food += .Value6
                    End With
                ElseIf (.Stat05 > 0 AndAlso .Stat08 > 0 AndAlso .Stat19 = 0) Then
                    With [Shared].Events.FindFaction(.Stat08)
                        If (.Value2 = [Shared].ToLegacyKind(CType(tile.Stat05, MapSpotType))) Then
                            With [Shared].Events.FindScenario(tile.Stat08)
                                food += .Value4
                            End With
                        End If
                    End With
                End If
            End With
        Next
        Return food
    End Function
    ''' <summary>
    ''' Returns the catalog label for the region's Speed value, read as its terrain.
    ''' </summary>
    Public Function GetTerrainName(regionId As Integer) As String
        Dim ra As String = ""
        With [Shared].Events.FindUnit(regionId)
            ra = [Shared].Catalog.GetTerrainLabel(.Speed)
        End With

        Return ra
    End Function
    ''' <summary>
    ''' Returns the Visible flag of the region's record, or False when no record has that Offset.
    ''' </summary>
    Public Function IsSurveyed(regionId As Integer) As Boolean
        Dim ra As Boolean = False
        For Each pa As PersistentSettings In records
            If (pa.Offset = regionId) Then
                ra = pa.Visible
                Exit For
            End If
        Next

        Return ra
    End Function
    Public Sub MarkSurveyed(regionId As Integer)
        For Each pa As PersistentSettings In records
            If (pa.Offset = regionId) Then
                pa.Visible = True
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the live record when one matches. Otherwise it returns a new record that is not in
    ''' the collection, so reads see its defaults and writes to it are lost.
    ''' </summary>
    Public Function FindRecord(regionId As Integer) As PersistentSettings
        Dim ra As PersistentSettings = New PersistentSettings(ProductName)
        For Each pa As PersistentSettings In records
            If (pa.Offset = regionId) Then
                ra = pa
                Exit For
            End If
        Next

        Return ra
    End Function

    ''' <summary>
    ''' Region name followed by its terrain label. GetPlotAddress and the report messages use this.
    ''' </summary>
    Public Function GetRegionLabel(regionId As Integer) As String
        Dim ra As String = ""
        With [Shared].Events.FindUnit(regionId)
            ra = .Name & [Shared].Catalog.GetTerrainLabel(.Speed)

        End With

        Return ra
    End Function

    ''' <summary>
    ''' Health is the value used as difficulty everywhere in this class: damage ranges, repair gold,
    ''' exploration awards and capacity.
    ''' </summary>
    Public Function GetRegionDifficulty(regionId As Integer) As Integer
        Dim ra As Integer = [Shared].Events.FindUnit(regionId).Health

        Return ra
    End Function

    ''' <summary>
    ''' Regions sit on a grid where Attack is the row and Defense the column. Returns the first
    ''' region at that cell in GetUnits order, or 0 when no region is there.
    ''' </summary>
    Public Function FindRegionId(ByVal row As Integer, ByVal column As Integer) As Integer
        Dim ra As Integer = 0

        For Each cza As CharacterRecord In [Shared].Events.GetUnits

            If (cza.Attack = row AndAlso cza.Defense = column) Then
                ra = cza.Id
                Exit For
            End If

        Next

        Return ra
    End Function
    ''' <summary>
    ''' Road pairs are looked up with the smaller id first, so HasRoad(9, 3) checks the pair (3, 9).
    ''' This works only if GetCosts stores each pair with Value1 below Value2.
    ''' </summary>
    Public Function HasRoad(fromId As Integer, toId As Integer) As Boolean
        Dim ra As Boolean = False
        ' Swapping makes the test symmetric, so callers may pass the two regions in either order.
        If (fromId > toId) Then
            Dim s As Integer = fromId
            fromId = toId
            toId = s
        End If
        For Each za As PairRecord In [Shared].Events.GetCosts
            If (za.Value1 = fromId AndAlso za.Value2 = toId) Then
                ra = True
                Exit For
            End If
        Next
        Return ra
    End Function

    ''' <summary>
    ''' Same ordering rule as HasRoad, but it reads the generated Height from roads and returns 0
    ''' when there is no road.
    ''' </summary>
    Public Function GetRoadValue(ByVal fromId As Integer, ByVal toId As Integer) As Integer
        Dim ra As Integer = 0

        If (fromId > toId) Then
            Dim cn As Integer = fromId
            fromId = toId
            toId = cn
        End If

        ' roads was built one to one from GetCosts, so a pair found by HasRoad is also found here.
        For Each za As PersistentBounds In roads
            If (za.Top = fromId AndAlso za.Width = toId) Then
                ra = za.Height
                Exit For
            End If
        Next

        Return ra
    End Function
    ''' <summary>
    ''' Moves one cell on the region grid. The bounds are fixed at 5 rows (Attack) and 6 columns
    ''' (Defense), and the result is 0 at the grid edge or when no region occupies the cell.
    ''' </summary>
    Public Function GetNeighborId(ByVal regionId As Integer, ByVal dir As Direction) As Integer
        Dim ans As Integer = 0

        Dim izz As CharacterRecord = [Shared].Events.FindUnit(regionId)
        ' Up lowers the row and Down raises it, the same downward axis that StepDirection uses for
        ' tiles.
        Select Case dir
            Case Direction.Up
                If (izz.Attack > 1) Then
                    ans = FindRegionId(izz.Attack - 1, izz.Defense)
                End If

            Case Direction.Right
                If (izz.Defense < 6) Then
                    ans = FindRegionId(izz.Attack, izz.Defense + 1)
                End If
            Case Direction.Left
                If (izz.Defense > 1) Then
                    ans = FindRegionId(izz.Attack, izz.Defense - 1)
                End If

            Case Direction.Down
                If (izz.Attack < 5) Then
                    ans = FindRegionId(izz.Attack + 1, izz.Defense)
                End If
        End Select


        Return ans
    End Function
    Public Function IsRegionOpen(regionId As Integer) As Boolean
        Dim ra As Boolean = [Shared].Events.FindUnit(regionId).IsAlive
        Return ra
    End Function
    ''' <summary>
    ''' Chooses the neighbour region that a tile on the region edge leads to, and returns it only if
    ''' a road joins the two. Only the tile's edge is checked, not whether it is the road's exit
    ''' tile.
    ''' </summary>
    Public Function FindMoveTarget(regionId As Integer, plot As Integer) As Integer
        Dim ra As Integer = 0

        Dim za As PlayerStatus = FindPlot(regionId, plot)
        Dim ka As Integer = 0
        ' Left and right columns (x = 1 and x = 7) are tested before top and bottom rows, so the
        ' corners count as left or right. For example, (1,1) leads left and (7,5) leads right.
        If (za.Stat15 = 1) Then
            ka = GetNeighborId(regionId, Direction.Left)
        ElseIf (za.Stat16 = 1 AndAlso za.Stat15 > 1 AndAlso za.Stat15 < 7) Then
            ka = GetNeighborId(regionId, Direction.Up)
        ElseIf (za.Stat15 = 7) Then
            ka = GetNeighborId(regionId, Direction.Right)
        ElseIf (za.Stat16 = 5 AndAlso za.Stat15 > 1 AndAlso za.Stat15 < 7) Then
            ka = GetNeighborId(regionId, Direction.Down)
        End If

        ' ka > 0 keeps grid edges out, and HasRoad keeps unconnected neighbours out. An interior
        ' tile gives 0.
        If (ka > 0 AndAlso HasRoad(regionId, ka) = True) Then
            ra = ka

        End If
        Return ra
    End Function
    ''' <summary>
    ''' Returns the tile in fromId where the road to toId leaves. Same row with the target on the
    ''' right gives (7, road value), on the left (1, value). Same column with the target below gives
    ''' (value, 5), above (value, 1). No road, or regions that share neither a row nor a column,
    ''' give (0, 0). For example, road value 3 to the region on the right gives (7,3).
    ''' </summary>
    Public Sub GetRoadDirection(ByVal fromId As Integer, ByVal toId As Integer, ByRef px As Integer, ByRef py As Integer)
        Dim cg As Integer = GetRoadValue(fromId, toId)
        px = 0
        py = 0
        If (cg > 0) Then
            Dim ch As CharacterRecord = [Shared].Events.FindUnit(fromId)
            Dim ik As CharacterRecord = [Shared].Events.FindUnit(toId)
            ' Only the four straight directions are handled, because roads join only grid
            ' neighbours in this model.
            If (ch.Attack = ik.Attack) Then
                If (ch.Defense < ik.Defense) Then
                    px = 7
                    py = cg
                ElseIf (ch.Defense > ik.Defense) Then
                    px = 1
                    py = cg
                End If
            ElseIf (ch.Defense = ik.Defense) Then
                If (ch.Attack < ik.Attack) Then
                    px = cg
                    py = 5

                ElseIf (ch.Attack > ik.Attack) Then
                    px = cg
                    py = 1

                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Mirrors an edge tile to the matching tile across the border: x 1 ↔ 7 and y 1 ↔ 5, with x
    ''' tested first. (7,3) becomes (1,3). An interior tile gives (0, 0).
    ''' </summary>
    Public Sub GetOppositeDirection(ByVal sx As Integer, ByVal sy As Integer, ByRef px As Integer, ByRef py As Integer)
        px = 0
        py = 0

        If (sx = 1) Then
            px = 7
            py = sy
        ElseIf (sx = 7) Then
            px = 1
            py = sy
        ElseIf (sy = 1) Then
            px = sx
            py = 5
        ElseIf (sy = 5) Then
            px = sx
            py = 1
        End If
    End Sub

    ''' <summary>
    ''' True when the road from the current region reaches regionId and the entry tile on the far
    ''' side is already open. Calls go through [Shared].Kingdom rather than this instance. A region
    ''' without a road from the current one gives False.
    ''' </summary>
    Public Function CanReachRegion(ByVal unused As Integer, ByVal regionId As Integer) As Boolean
        Dim ans As Boolean = False
        Dim px As Integer, py As Integer

        ' Without a road, px and py stay 0 and the method returns False without any tile lookup.
        GetRoadDirection([Shared].Kingdom.CurrentMapId, regionId, px, py)
        If (px > 0 AndAlso py > 0) Then
            Dim k As PlayerStatus = [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, px, py)
            [Shared].Kingdom.GetOppositeDirection(k.Stat15, k.Stat16, px, py)

            ans = [Shared].Kingdom.FindPlot(regionId, px, py).Flag14

        End If
        Return ans
    End Function
    ''' <summary>
    ''' Lists surveyed regions that have an idle plot with Stat05 of 1 or 2 and no unit on it. They
    ''' are ordered by grid distance from cell (row 4, column 2), and ties follow GetUnits order.
    ''' </summary>
    Public Function BuildWorkOrders() As ArrayList
        Dim al As New ArrayList
        Dim kd As Collection = [Shared].Events.GetUnits
        Dim ou As Integer = 0
        ' The outer loop walks distances 0 to 8 and adds only the regions at exactly that
        ' distance, which sorts the list. On the 5 × 6 grid the farthest cell is 7 away, so every
        ' region is covered.
        Do
            For Each za As CharacterRecord In kd
                If (IsSurveyed(za.Id) = True) Then
                    Dim ov As Integer = FindFarmColumn(za.Id, True)
                    ' Manhattan distance on the region grid. For example, a region at row 1,
                    ' column 6 gives 3 + 4 = 7.
                    Dim ow As Integer = Math.Abs(za.Attack - 4) + Math.Abs(za.Defense - 2)
                    Dim ox As PlayerStatus = FindPlot(za.Id, ov)
                    ' ov > 0 also screens out the blank record FindPlot returns when no idle plot
                    ' exists.
                    If (ov > 0 AndAlso ow = ou AndAlso ox.Stat12 = 0 AndAlso ox.Stat21 = 0) Then
                        Dim loc As New FieldRow(10, False)
                        loc.AppendText = 0
                        loc.AppendText = GetRegionLabel(za.Id)
                        loc.AppendText = FormatAddress(za.Attack, za.Defense)
                        loc.AppendText = za.Health
                        loc.AppendText = CountCompleted(za.Id)
                        loc.AppendText = CountBuilt(za.Id)
                        loc.AppendText = CountUnbuilt(za.Id)
                        loc.AppendText = za.Id

                        al.Add(loc)

                    End If

                End If
            Next
            ou += 1
        Loop Until ou > 8
        Return al
    End Function
    ''' <summary>
    ''' Joins the two numbers with the 丁目 and 番地 suffixes, for example "3丁目4番地".
    ''' </summary>
    Public Function FormatAddress(ByVal block As Integer, ByVal lot As Integer) As String
        Dim ra As String = block & "丁目" & lot & "番地"
        Return ra
    End Function

    ''' <summary>
    ''' Describes a plot of the current region in up to three strings. Slot 0 holds the address (y
    ''' as block, x as lot) plus terrain once the tile is open; slot 1 the resource; slot 2 the
    ''' building and its crop. Slots 3 and 4 are never set.
    ''' </summary>
    Public Function GetPlotDescription(ByVal plot As Integer) As String()
        Dim ans(4) As String
        Dim ct As PlayerStatus = FindPlot(CurrentMapId, plot)
        ans(0) = FormatAddress(ct.Stat16, ct.Stat15)
        If (ct.Flag14 = True) Then
            ans(0) += " " & GetTerrainDescription(CType(ct.Stat07, LandForm), CType(ct.Stat17, Habitat))

            ' The resource shows from exploration 40 on, the same threshold at which
            ' ApplyExploration reports finding it.
            If (ct.Stat04 >= 40 AndAlso ct.Stat08 > 0) Then
                Dim tru As ItemRecord = [Shared].Events.FindFaction(ct.Stat08)
                ans(1) = "資源 " & tru.Title
            End If
            ' Buildings of kind 7 show only from exploration 20 on, the same threshold
            ' GetBuildingName and BuildAlerts use. Other kinds show as soon as the tile is open.
            If (ct.Stat05 > 0 AndAlso ct.Stat05 <> 7) Then
                Dim k = [Shared].Events.FindMap(ct.Stat05)
                ans(2) = k.Label

                If (ct.Stat23 > 0) Then
                    Dim tr As ItemRecord = [Shared].Events.FindFaction(ct.Stat23)
                    ans(2) += "(" & tr.Title & ")"
                End If
            ElseIf (ct.Stat05 = 7 AndAlso ct.Stat04 >= 20) Then
                Dim k = [Shared].Events.FindMap(ct.Stat05)
                ans(2) = k.Label

            End If
        End If

        Return ans
    End Function


    ''' <summary>
    ''' Habitat matters only on mountains and plains. Sea and valley ignore it, and an unlisted land
    ''' form gives an empty string.
    ''' </summary>
    Public Function GetTerrainDescription(ByVal land As LandForm, ByVal hab As Habitat) As String
        Dim r As String = ""

        Select Case land
            Case LandForm.Mountain
                If (hab = Habitat.Forest) Then
                    r = "森林(山)"
                Else
                    r = "山"
                End If
            Case LandForm.Plains
                If (hab = Habitat.Forest) Then
                    r = "森林（平地）"
                ElseIf (hab = Habitat.Marsh) Then
                    r = "湿地"
                Else
                    r = "平地"
                End If
            Case LandForm.Sea
                r = "海岸"
            Case LandForm.Valley
                r = "谷"
        End Select
        Return r
    End Function

    '代理人優先度第一位の改善のIDを取得
    Public Function FindRepairTarget(ByRef regionId As Integer, ByRef plot As Integer) As Boolean
        ' Finds the next damaged finished building after the one returned last time, round robin.
        ' ban remembers the first eligible tile so the search can wrap to it. Eligible tiles 5, 9
        ' and 12 give 5, then 9, then 12, then 5 again. If 9 is the only eligible tile and the
        ' cursor is 9, it returns 9 again.
        Dim rb As Boolean = False
        regionId = 0
        plot = 0
        Dim ban As Integer = 0

        Dim dq As Boolean = False

        For Each tile As PlayerStatus In tiles
            Dim k As PlayerStatus = tile
            If (k.Stat05 > 0 AndAlso k.Stat21 = 0 AndAlso k.Stat19 > 0) Then
                If (ban = 0) Then
                    regionId = k.Stat02
                    plot = k.Stat03
                    ban = k.Stat01
                End If
                ' dq turns on once the cursor tile has been passed, or at once when the cursor is
                ' 0. The cursor tile itself is never returned from inside the loop.
                If (k.Stat01 = repairCursor OrElse repairCursor = 0) Then
                    dq = True
                End If

                ' The first eligible tile after the cursor wins and becomes the new cursor.
                If (dq = True AndAlso k.Stat01 <> repairCursor) Then
                    rb = True

                    regionId = k.Stat02
                    plot = k.Stat03
                    repairCursor = k.Stat01
                    Exit For

                End If

            ElseIf (k.Stat01 = repairCursor) Then
                dq = True
            End If
        Next

        ' Wrap-around case. If the cursor tile was seen but nothing eligible followed it, the
        ' first eligible tile (already in regionId and plot) is returned. If the cursor id matched
        ' no tile at all, dq stays False and the result is False.
        If (rb = False) Then
            If (dq = True AndAlso regionId > 0) Then
                rb = True
                repairCursor = ban

            End If
        End If

        Return rb
    End Function
    '代理人優先度第一位の採掘待ち改善のIDを取得
    Public Function FindFarmTarget(ByRef regionId As Integer, ByRef plot As Integer) As Boolean
        ' Same round-robin walk as FindRepairTarget, using farmCursor, over finished tiles of kind
        ' Farm, Ranch or Orchard with no crop chosen. A tile that passes the first test but is of
        ' another kind jumps to next1 and skips the cursor check too.
        Dim rb As Boolean = False
        regionId = 0
        plot = 0
        Dim ban As Integer = 0

        Dim dq As Boolean = False

        For Each tile As PlayerStatus In tiles
            Dim k As PlayerStatus = tile
            If (k.Stat05 > 0 AndAlso k.Stat21 = 0 AndAlso k.Stat23 = 0) Then
                ' The empty Case keeps the three farm kinds, and every other kind jumps to next1
                ' past the cursor bookkeeping.
                Select Case k.Stat05
                    Case MapSpotType.Farm, MapSpotType.Ranch, MapSpotType.Orchard
                    Case Else
                        GoTo next1
                End Select
                If (ban = 0) Then
                    regionId = k.Stat02
                    plot = k.Stat03
                    ban = k.Stat01
                End If
                If (k.Stat01 = farmCursor OrElse farmCursor = 0) Then
                    dq = True
                End If

                If (dq = True AndAlso k.Stat01 <> farmCursor) Then
                    rb = True

                    regionId = k.Stat02
                    plot = k.Stat03
                    farmCursor = k.Stat01
                    Exit For

                End If

            ElseIf (k.Stat01 = farmCursor) Then
                dq = True
            End If
next1:
        Next

        If (rb = False) Then
            If (dq = True AndAlso regionId > 0) Then
                rb = True
                farmCursor = ban

            End If
        End If

        Return rb
    End Function
    '代理人優先度第一位の張り紙待ち採掘改善のIDを取得
    Public Function FindWorkTarget(ByRef regionId As Integer, ByRef plot As Integer) As Boolean
        ' Same round-robin walk using workCursor. It covers finished, undamaged tiles of the
        ' listed production kinds that have no task in [Shared].Stats.
        Dim rb As Boolean = False
        regionId = 0
        plot = 0
        Dim ban As Integer = 0

        Dim dq As Boolean = False

        For Each tile As PlayerStatus In tiles
            Dim k As PlayerStatus = tile
            If (k.Stat05 > 0 AndAlso k.Stat21 = 0 AndAlso k.Stat19 = 0 AndAlso [Shared].Stats.HasTask(k.Stat01) = False) Then
                Select Case k.Stat05
                    Case MapSpotType.Farm, MapSpotType.Ranch, MapSpotType.Mine, MapSpotType.GatheringHut, MapSpotType.Orchard, MapSpotType.Lumberyard
                    Case Else
                        GoTo next1
                End Select
                If (ban = 0) Then
                    regionId = k.Stat02
                    plot = k.Stat03
                    ban = k.Stat01
                End If
                If (k.Stat01 = workCursor OrElse workCursor = 0) Then
                    dq = True
                End If

                If (dq = True AndAlso k.Stat01 <> workCursor) Then
                    rb = True

                    regionId = k.Stat02
                    plot = k.Stat03
                    workCursor = k.Stat01
                    Exit For

                End If

            ElseIf (k.Stat01 = workCursor) Then
                dq = True
            End If
next1:
        Next

        If (rb = False) Then
            If (dq = True AndAlso regionId > 0) Then
                rb = True
                workCursor = ban

            End If
        End If

        Return rb
    End Function
    ''' <summary>
    ''' Picks a random tile whose staffing is below its kind's Value3. Tiles whose crop has finished
    ''' growing come first, then tiles whose crop is still growing, then tiles with no crop. Returns
    ''' the tile id, or 0 when no such tile exists.
    ''' </summary>
    Public Function PickRandomTarget() As Integer
        Dim ret As Integer = 0

        Dim readyPlots As New Collection
        Dim growingPlots As New Collection
        Dim otherPlots As New Collection
        For Each pc As PlayerStatus In tiles
            With pc
                If (.Stat05 > 0) Then
                    Dim hm As SextetRecord = [Shared].Events.FindMap(.Stat05)
                    If (hm.Value3 > 0) Then
                        Dim hn As Integer = [Shared].Satisfaction.CountFourthTypeInGroup(.Stat01)
                        ' Only tiles with fewer workers than required are taken. Exactly staffed
                        ' tiles, which IsBuildableHere accepts, are skipped.
                        If (hm.Value3 > hn) Then
                            '腕力不足
                            If (.Stat22 = 0 AndAlso .Stat23 > 0) Then

                                readyPlots.Add(pc)

                            ElseIf (.Stat23 > 0) Then

                                growingPlots.Add(pc)
                            Else
                                otherPlots.Add(pc)

                            End If

                        End If
                    End If

                End If
            End With
        Next

        ' Tile ids start at 1, so ret = 0 below means no tile has been chosen yet and the next
        ' group is tried.
        If (readyPlots.Count > 0) Then

            ret = CType(readyPlots(MiscTools.NextRandom(1, readyPlots.Count)), PlayerStatus).Stat01
        End If
        If (ret = 0 AndAlso growingPlots.Count > 0) Then

            ret = CType(growingPlots(MiscTools.NextRandom(1, growingPlots.Count)), PlayerStatus).Stat01
        End If
        If (ret = 0 AndAlso otherPlots.Count > 0) Then

            ret = CType(otherPlots(MiscTools.NextRandom(1, otherPlots.Count)), PlayerStatus).Stat01
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Builds a display name for an open tile; a closed tile gives "". A building name is used for
    ''' any building except kind 7 below exploration 20, which is named by its ground as "tile" plus
    ''' land or habitat instead. Kinds with no Case, and habitats other than forest or marsh, give
    ''' "".
    ''' </summary>
    Public Function GetBuildingName(ByVal k As PlayerStatus) As String
        Dim ans As String = ""

        With k
            If (.Flag14 = True) Then
                ' The kind 7 threshold of 20 matches GetPlotDescription and the Modify entry in
                ' BuildAlerts.
                If ((.Stat05 <> 0 AndAlso .Stat05 <> 7) OrElse (.Stat05 = 7 AndAlso .Stat04 >= 20)) Then

                    Select Case .Stat05
                        Case 1
                            ans = "都市"

                        Case 2
                            ans = "砦"

                        Case 3
                            ans = "農場"

                        Case 4
                            ans = "牧場" & [Shared].Catalog.GetLandFormLabel(CType(.Stat07, LandForm))
                        Case 5
                            If (.Stat17 > 0) Then
                                Select Case .Stat17
                                    Case Habitat.Forest
                                        ans = "鉱山" & [Shared].Catalog.GetLandFormLabel(CType(.Stat07, LandForm)) & [Shared].Catalog.GetHabitatLabel(CType(.Stat17, Habitat))

                                    Case Habitat.Marsh
                                        ans = "鉱山" & [Shared].Catalog.GetHabitatLabel(Habitat.Marsh)

                                End Select
                            Else
                                ans = "鉱山" & [Shared].Catalog.GetLandFormLabel(CType(.Stat07, LandForm))
                            End If
                        Case 6
                            If (.Stat17 > 0) Then
                                Select Case .Stat17
                                    Case Habitat.Forest
                                        ans = "採取小屋" & [Shared].Catalog.GetLandFormLabel(CType(.Stat07, LandForm)) & [Shared].Catalog.GetHabitatLabel(CType(.Stat17, Habitat))

                                    Case Habitat.Marsh
                                        ans = "採取小屋" & [Shared].Catalog.GetHabitatLabel(Habitat.Marsh)

                                End Select
                            Else
                                ans = "採取小屋" & [Shared].Catalog.GetLandFormLabel(CType(.Stat07, LandForm))
                            End If
                        Case 7
                            If (.Stat17 > 0) Then
                                Select Case .Stat17
                                    Case Habitat.Forest
                                        ans = "迷宮" & [Shared].Catalog.GetLandFormLabel(CType(.Stat07, LandForm)) & [Shared].Catalog.GetHabitatLabel(CType(.Stat17, Habitat))

                                    Case Habitat.Marsh
                                        ans = "迷宮" & [Shared].Catalog.GetHabitatLabel(Habitat.Marsh)
                                End Select
                            Else
                                ans = "迷宮" & [Shared].Catalog.GetLandFormLabel(CType(.Stat07, LandForm))
                            End If
                        Case 9
                            ans = "果樹園" & [Shared].Catalog.GetLandFormLabel(CType(.Stat07, LandForm))

                        Case 10
                            ans = "伐採所" & [Shared].Catalog.GetLandFormLabel(CType(.Stat07, LandForm))


                    End Select

                Else
                    If (.Stat17 > 0) Then
                        Select Case .Stat17
                            Case Habitat.Forest
                                ans = "tile" & [Shared].Catalog.GetLandFormLabel(CType(.Stat07, LandForm)) & [Shared].Catalog.GetHabitatLabel(CType(.Stat17, Habitat))

                            Case Habitat.Marsh
                                ans = "tile" & [Shared].Catalog.GetHabitatLabel(Habitat.Marsh)

                        End Select
                    Else
                        ans = "tile" & [Shared].Catalog.GetLandFormLabel(CType(.Stat07, LandForm))
                    End If
                End If
            End If
        End With
        Return ans
    End Function


    ''' <summary>
    ''' Linear scan by region and plot index. When nothing matches it returns a new PlayerStatus
    ''' that is not in the collection, so callers never get Nothing, reads see default values, and
    ''' writes are lost.
    ''' </summary>
    Public Function FindPlot(ByVal regionId As Integer, ByVal plot As Integer) As PlayerStatus
        Dim ban As PlayerStatus = New PlayerStatus(ProductName)
        For Each th As PlayerStatus In tiles
            With th
                If (.Stat02 = regionId AndAlso .Stat03 = plot) Then
                    ban = th

                    Exit For
                End If
            End With
        Next


        Return ban
    End Function
    ''' <summary>
    ''' Same as the index overload, but matched by x (Stat15) and y (Stat16).
    ''' </summary>
    Public Function FindPlot(ByVal regionId As Integer, ByVal px As Integer, ByVal py As Integer) As PlayerStatus
        Dim ban As PlayerStatus = New PlayerStatus(ProductName)
        For Each th As PlayerStatus In tiles
            With th
                If (.Stat02 = regionId AndAlso .Stat15 = px AndAlso .Stat16 = py) Then
                    ban = th

                    Exit For
                End If
            End With
        Next


        Return ban
    End Function

    ''' <summary>
    ''' Direct key lookup using the "ID" &amp; Stat01 keys. An unknown id is logged, and a blank
    ''' record that is not in the collection comes back.
    ''' </summary>
    Public Function FindPlotById(ByVal tileId As Integer) As PlayerStatus
        Dim ans As PlayerStatus

        Try
            ans = CType(tiles("ID" & tileId), PlayerStatus)

        Catch ex As Exception
            ans = New PlayerStatus(ProductName)
            MiscTools.LogValues("TileID = " & tileId, "", "", "", False, True)
        End Try
        Return ans

    End Function
    ''' <summary>
    ''' Tests that one step stays inside a region: x runs from 1 to ReadCounter3 and y from 1 to
    ''' ReadCounter2, with y growing downward. A direction with no Case gives False.
    ''' </summary>
    Public Function CanMove(px As Integer, py As Integer, dir As Direction) As Boolean
        Dim ak As Boolean = False
        Select Case dir
            Case Direction.Right
                If (px < [Shared].Events.ReadCounter3) Then
                    ak = True
                End If
            Case Direction.Up
                If (py > 1) Then
                    ak = True
                End If

            Case Direction.Down
                If (py < [Shared].Events.ReadCounter2) Then
                    ak = True
                End If

            Case Direction.Left
                If (px > 1) Then
                    ak = True
                End If
        End Select

        Return ak
    End Function
    ''' <summary>
    ''' For a tile holding a unit (Stat12 &gt; 0), checks that the unit can move one step in dir.
    ''' The target must be open and free, and the unit's Channel4 must cover GetBuildCost minus its
    ''' MoveCostDown equipment bonus. For plains with no habitat at exploration 100 the cost is 4 \
    ''' 2 = 2; with a bonus of 1 the unit needs Channel4 ≥ 1.
    ''' </summary>
    Public Function CanUpgradeInDirection(ByVal k As PlayerStatus, ByVal dir As Direction) As Boolean
        Dim r As Boolean = False
        Dim cc, cd As Integer

        If (k.Stat12 > 0) Then
            ' Inside the region, the target is the next tile. At the edge, the move is allowed
            ' only from the road's exit tile, and the target is the mirrored entry tile in the
            ' neighbour region.
            If (CanMove(k.Stat15, k.Stat16, dir) = True) Then
                cc = k.Stat15
                cd = k.Stat16
                StepDirection(cc, cd, dir)
                Dim ea As PlayerStatus = FindPlot(k.Stat02, cc, cd)
                If (ea.Flag14 = True AndAlso ea.Stat12 = 0) Then
                    Dim cz As SettingsRecord = [Shared].Military.FindUnit(k.Stat12)
                    Dim dw As Integer = GetBuildCost(CType(ea.Stat07, LandForm), CType(ea.Stat17, Habitat), ea.Stat04)

                    dw -= [Shared].Military.CalcEquipmentBonus(cz.Channel0, Trait.MoveCostDown)
                    If (cz.Channel4 >= dw) Then

                        r = True
                    End If
                End If

            Else
                ' At the edge, the neighbour and the road come from CurrentMapId, not from
                ' k.Stat02.
                Dim pz As Integer = GetNeighborId(CurrentMapId, dir)
                If (pz > 0 AndAlso HasRoad(CurrentMapId, pz)) Then
                    GetRoadDirection(CurrentMapId, pz, cc, cd)
                    [Shared].Events.FindUnit(pz)
                    If (k.Stat15 = cc AndAlso k.Stat16 = cd) Then

                        GetOppositeDirection(k.Stat15, k.Stat16, cc, cd)
                        Dim ea As PlayerStatus = FindPlot(pz, cc, cd)
                        If (ea.Flag14 = True AndAlso ea.Stat12 = 0) Then
                            Dim cz As SettingsRecord = [Shared].Military.FindUnit(k.Stat12)
                            Dim dw As Integer = GetBuildCost(CType(ea.Stat07, LandForm), CType(ea.Stat17, Habitat), ea.Stat04)

                            dw -= [Shared].Military.CalcEquipmentBonus(cz.Channel0, Trait.MoveCostDown)
                            If (cz.Channel4 >= dw) Then

                                r = True
                            End If
                        End If

                    End If
                End If
            End If


        End If
        Return r
    End Function

    ''' <summary>
    ''' Base cost by ground: plains 4, valley 4, mountain or sea 6, forest 8, marsh 10. It is halved
    ''' at exploration 100 and reduced by 1 from 60 to 99. A marsh tile costs 10, then 9, then 5.
    ''' </summary>
    Public Function GetBuildCost(ByVal land As LandForm, ByVal hab As Habitat, ByVal progress As Integer) As Integer
        Dim ans As Integer = 0

        Select Case land
            Case LandForm.Mountain
                If (hab = Habitat.Forest) Then
                    ans = 8
                Else
                    ans = 6
                End If
            Case LandForm.Plains
                If (hab = Habitat.Forest) Then
                    ans = 8

                ElseIf (hab = Habitat.Marsh) Then
                    ans = 10
                Else
                    ans = 4
                End If
            Case LandForm.Sea
                ans = 6
            Case LandForm.Valley
                ans = 4
        End Select
        ' Integer division: a cost of 6 becomes 3 at exploration 100.
        If (progress = 100) Then
            ans \= 2
        ElseIf (progress >= 60) Then
            ans -= 1
        End If
        Return ans
    End Function

    ''' <summary>
    ''' Moves a coordinate one step with y growing downward. There is no bounds check, so callers
    ''' test CanMove first.
    ''' </summary>
    Public Sub StepDirection(ByRef px As Integer, ByRef py As Integer, dir As Direction)
        Select Case dir
            Case Direction.Right
                px += 1
            Case Direction.Up
                py -= 1
            Case Direction.Down
                py += 1
            Case Direction.Left
                px -= 1

        End Select

    End Sub

    ''' <summary>
    ''' Opens the in-bounds tiles next to (px, py) in the same region. Returns True when at least
    ''' one of them was closed before the call.
    ''' </summary>
    Public Function OpenNeighbors(ByVal regionId As Integer, ByVal px As Integer, ByVal py As Integer) As Boolean
        Dim ans As Boolean = False
        ' Loops over Direction values 0 to 3, so the four directions must have exactly those
        ' values.
        For i As Integer = 0 To 3
            If (CanMove(px, py, CType(i, Direction)) = True) Then
                Dim nx = px
                Dim ny = py
                StepDirection(nx, ny, CType(i, Direction))
                Dim k As PlayerStatus = FindPlot(regionId, nx, ny)
                If (k.Flag14 = False) Then
                    k.Flag14 = True
                    ans = True

                End If
            End If
        Next
        Return ans
    End Function
    ''' <summary>
    ''' Reads Flag14 through FindPlot, so a plot that is not found gives the blank record's default.
    ''' </summary>
    Public Function IsPlotOpen(ByVal regionId As Integer, ByVal plot As Integer) As Boolean
        Dim r As Boolean = FindPlot(regionId, plot).Flag14
        Return r
    End Function
    ''' <summary>
    ''' Same result as FindPlot(...).Flag14, but with its own scan that gives False when no tile
    ''' matches.
    ''' </summary>
    Public Function IsPlotOpen(ByVal regionId As Integer, ByVal px As Integer, ByVal py As Integer) As Boolean
        Dim r As Boolean = False
        For Each t As PlayerStatus In tiles
            If (t.Stat02 = regionId AndAlso t.Stat15 = px AndAlso t.Stat16 = py) Then
                r = t.Flag14
                Exit For
            End If
        Next


        Return r
    End Function

    ''' <summary>
    ''' Row-major and 1-based. With width 7, index 9 gives x = (8 Mod 7) + 1 = 2 and y = (8 \ 7) + 1
    ''' = 2, and index 35 gives (7,5).
    ''' </summary>
    Public Sub ToCoordinates(ByVal index As Integer, ByRef px As Integer, ByRef py As Integer)
        px = (index - 1) Mod [Shared].Events.ReadCounter3 + 1
        py = (index - 1) \ [Shared].Events.ReadCounter3 + 1

    End Sub

    ''' <summary>
    ''' True when any tile of the region holds a unit whose Channel11 is 1 and whose Channel4 is
    ''' above 0.
    ''' </summary>
    Public Function HasDeployedSite(ByVal regionId As Integer) As Boolean
        Dim r As Boolean = False
        For Each ft As PlayerStatus In tiles
            If (ft.Stat02 = regionId AndAlso ft.Stat12 > 0) Then
                Dim k As SettingsRecord = [Shared].Military.FindUnit(ft.Stat12)
                If (k.Channel11 = 1 AndAlso k.Channel4 > 0) Then
                    r = True
                    Exit For
                End If
            End If
        Next

        Return r
    End Function
    ''' <summary>
    ''' Writes unitId into Stat12 of the plot. With no matching plot, the write goes to a blank
    ''' record and is lost.
    ''' </summary>
    Public Sub SetPlotLevel(ByVal regionId As Integer, ByVal plot As Integer, unitId As Integer)

        FindPlot(regionId, plot).Stat12 = unitId
    End Sub
    Public Sub SetPlotLevel(ByVal regionId As Integer, ByVal px As Integer, ByVal py As Integer, unitId As Integer)

        FindPlot(regionId, px, py).Stat12 = unitId
    End Sub
    Public Function GetPlotLevel(ByVal regionId As Integer, ByVal plot As Integer) As Integer
        Dim r As Integer = FindPlot(regionId, plot).Stat12
        Return r
    End Function

    ''' <summary>
    ''' Returns the region and plot of the first tile holding unitId, or 0 and 0 when no tile does.
    ''' Passing 0 matches the first tile that holds no unit.
    ''' </summary>
    Public Sub FindPlotCoordinates(ByVal unitId As Integer, ByRef regionId As Integer, ByRef plot As Integer)
        regionId = 0
        plot = 0

        For Each ft As PlayerStatus In tiles
            If (ft.Stat12 = unitId) Then
                regionId = ft.Stat02
                plot = ft.Stat03
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the Stat01 tile id for the region and plot, or 0 when none matches; 0 is never a
    ''' real tile id.
    ''' </summary>
    Public Function FindPlotId(ByVal regionId As Integer, ByVal plot As Integer) As Integer
        Dim eo As Integer = 0
        For Each tile As PlayerStatus In tiles
            If (tile.Stat02 = regionId AndAlso tile.Stat03 = plot) Then

                eo = tile.Stat01
                Exit For
            End If

        Next
        Return eo
    End Function
    Public Function FindPlotIdAt(ByVal regionId As Integer, ByVal px As Integer, ByVal py As Integer) As Integer
        Dim eo As Integer = 0
        For Each tile As PlayerStatus In tiles
            If (tile.Stat02 = regionId AndAlso tile.Stat15 = px AndAlso tile.Stat16 = py) Then

                eo = tile.Stat01
                Exit For
            End If

        Next
        Return eo
    End Function

    ''' <summary>
    ''' Manhattan distance between the two tiles' x,y. Region ids are ignored, so this is meaningful
    ''' only within one region.
    ''' </summary>
    Public Function GetPlotDistance(ByVal k As PlayerStatus, ByVal other As PlayerStatus) As Integer
        Dim eo As Integer = 0

        Dim dx, dy As Integer
        dx = Math.Abs(k.Stat15 - other.Stat15)
        dy = Math.Abs(k.Stat16 - other.Stat16)

        eo = dx + dy
        Return eo

    End Function
    ''' <summary>
    ''' Returns the plot index of the first tile in the region whose Stat05 is 1 or 2, or 0 when
    ''' there is none. With idleOnly, tiles still under construction are skipped and the scan goes
    ''' on.
    ''' </summary>
    Public Function FindFarmColumn(ByVal regionId As Integer, Optional idleOnly As Boolean = False) As Integer
        Dim plot As Integer = 0

        For Each tile As PlayerStatus In tiles
            If (tile.Stat02 = regionId) Then
                If (tile.Stat05 = 1 OrElse tile.Stat05 = 2) Then
                    If (idleOnly = True AndAlso tile.Stat21 = 0) Then
                        plot = tile.Stat03
                        Exit For
                    ElseIf (idleOnly = False) Then
                        plot = tile.Stat03
                        Exit For
                    End If
                End If
            End If
        Next

        Return plot
    End Function
    ''' <summary>
    ''' Counts closed tiles. CountBuilt counts open tiles below exploration 100 and CountCompleted
    ''' open tiles at 100; BuildWorkOrders shows all three per region.
    ''' </summary>
    Public Function CountUnbuilt(ByVal regionId As Integer) As Integer
        Dim ans As Integer = 0
        For Each tile As PlayerStatus In tiles
            If (tile.Stat02 = regionId AndAlso tile.Flag14 = False) Then
                ans += 1
            End If
        Next

        Return ans
    End Function


    Public Function CountBuilt(ByVal regionId As Integer) As Integer
        Dim ans As Integer = 0
        For Each tile As PlayerStatus In tiles
            If (tile.Stat02 = regionId AndAlso tile.Flag14 = True AndAlso tile.Stat04 < 100) Then
                ans += 1
            End If
        Next

        Return ans
    End Function
    Public Function CountCompleted(ByVal regionId As Integer) As Integer
        Dim ans As Integer = 0
        For Each tile As PlayerStatus In tiles
            If (tile.Stat02 = regionId AndAlso tile.Flag14 = True AndAlso tile.Stat04 = 100) Then
                ans += 1
            End If
        Next

        Return ans
    End Function
    ''' <summary>
    ''' Counts tiles map-wide with exploration from 50 to 99.
    ''' </summary>
    Public Function CountPartial() As Integer
        Dim ans As Integer = 0
        For Each tile As PlayerStatus In tiles
            If (tile.Stat04 < 100 AndAlso tile.Stat04 >= 50) Then
                ans += 1
            End If
        Next

        Return ans
    End Function
    Public Function CountFullyBuilt() As Integer
        Dim ans As Integer = 0
        For Each tile As PlayerStatus In tiles
            If (tile.Stat04 = 100) Then
                ans += 1
            End If
        Next

        Return ans
    End Function
    ''' <summary>
    ''' Counts regions in which no tile is below exploration 100. A region with no tiles at all is
    ''' counted too.
    ''' </summary>
    Public Function CountUnvisitedRegions() As Integer
        Dim ans As Integer = 0
        Dim jc As Collection = [Shared].Events.GetUnits
        For Each p As CharacterRecord In jc
            Dim flag As Boolean = True

            For Each tile As PlayerStatus In tiles
                If (tile.Stat02 = p.Id AndAlso tile.Stat04 < 100) Then
                    flag = False
                    Exit For
                End If
            Next
            If (flag = True) Then

                ans += 1
            End If


        Next
        Return ans
    End Function

    ''' <summary>
    ''' True when any tile of the region has Stat05 equal to kind. Tiles still under construction
    ''' count as well.
    ''' </summary>
    Public Function HasBuildingKind(ByVal regionId As Integer, ByVal kind As MapSpotType) As Boolean
        Dim r As Boolean = False

        For Each tile As PlayerStatus In tiles
            If (tile.Stat02 = regionId AndAlso tile.Stat05 = kind) Then
                r = True
                Exit For
            End If
        Next
        Return r
    End Function

    ''' <summary>
    ''' A habitat label takes precedence. Otherwise mountains read "丘陵" and other land uses the
    ''' catalog label.
    ''' </summary>
    Public Function GetLandName(ByVal regionId As Integer, ByVal plot As Integer) As String
        Dim r As String = ""
        Dim tile As PlayerStatus = FindPlot(regionId, plot)

        Select Case CType(tile.Stat17, Habitat)
            Case Is > 0
                r = [Shared].Catalog.GetHabitatLabel(CType(tile.Stat17, Habitat))
            Case Else
                Dim cg As LandForm = tile.Stat07
                If (cg = LandForm.Mountain) Then
                    r = "丘陵"
                Else
                    r = [Shared].Catalog.GetLandFormLabel(cg)

                End If
        End Select

        Return r
    End Function

    ''' <summary>
    ''' True when no tile of the region is closed, and also for a region with no tiles.
    ''' ApplyExploration uses it for the one-time region award.
    ''' </summary>
    Public Function IsRegionFullyBuilt(ByVal regionId As Integer) As Boolean
        Dim ans As Boolean = True

        For Each tile As PlayerStatus In tiles
            If (tile.Stat02 = regionId AndAlso tile.Flag14 = False) Then
                ans = False
                Exit For
            End If
        Next
        Return ans
    End Function
    ''' <summary>
    ''' Returns True only when no tile of the region is below exploration 100, the same test as
    ''' CountUnvisitedRegions for a single region.
    ''' </summary>
    Public Function IsRegionUnexplored(ByVal regionId As Integer) As Boolean
        Dim ans As Boolean = True

        For Each tile As PlayerStatus In tiles
            If (tile.Stat02 = regionId AndAlso tile.Stat04 < 100) Then
                ans = False
                Exit For
            End If
        Next
        Return ans
    End Function

    ''' <summary>
    ''' Reads AutoRepeat of the region record, which MarkMapped sets so that ApplyExploration pays
    ''' the all-tiles-open award once.
    ''' </summary>
    Public Function IsMapped(ByVal regionId As Integer) As Boolean
        Dim ra As Boolean = False
        For Each pa As PersistentSettings In records
            If (pa.Offset = regionId) Then
                ra = pa.AutoRepeat
                Exit For
            End If
        Next

        Return ra
    End Function
    Public Sub MarkMapped(ByVal regionId As Integer)
        For Each pa As PersistentSettings In records
            If (pa.Offset = regionId) Then
                pa.AutoRepeat = True
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reads Snap, the flag behind the once-only exploration award. ClearNotifications resets it
    ''' for all regions, which lets that award be paid again.
    ''' </summary>
    Public Function IsNotified(ByVal regionId As Integer) As Boolean
        Dim ra As Boolean = False
        For Each pa As PersistentSettings In records
            If (pa.Offset = regionId) Then
                ra = pa.Snap
                Exit For
            End If
        Next

        Return ra
    End Function
    Public Sub MarkNotified(ByVal regionId As Integer)
        For Each pa As PersistentSettings In records
            If (pa.Offset = regionId) Then
                pa.Snap = True
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts tiles map-wide with exploration at least 100 and Stat17 equal to 1.
    ''' </summary>
    Public Function CountCompletedForests() As Integer
        Dim ans As Integer = 0

        For Each tile As PlayerStatus In tiles

            If (tile.Stat04 >= 100 AndAlso tile.Stat17 = 1) Then
                ans += 1

            End If

        Next
        Return ans
    End Function
    ''' <summary>
    ''' True when any tile is under construction, or when more than 3 tiles carry a building other
    ''' than kind 7. The first case stops the scan early.
    ''' </summary>
    Public Function NeedsAttention() As Boolean
        Dim ans As Boolean = False

        Dim war As Integer = 0
        For Each tile As PlayerStatus In tiles
            If (tile.Stat21 > 0) Then
                ans = True
                Exit For


            End If
            If (tile.Stat05 > 0 AndAlso tile.Stat05 <> 7) Then
                '迷宮以外
                war += 1

            End If

        Next

        If (ans = False AndAlso war > 3) Then
            ans = True
        End If
        Return ans
    End Function
    ''' <summary>
    ''' True when every tile has reached exploration 100. An empty map gives True.
    ''' </summary>
    Public Function AllExplored() As Boolean
        Dim ans As Boolean = True
        For Each tile As PlayerStatus In tiles
            If (tile.Stat04 < 100) Then
                ans = False
                Exit For

            End If
        Next
        Return ans
    End Function
    ''' <summary>
    ''' Returns "" when the action may proceed, otherwise the reason to show. The first check covers
    ''' actions that use up an order, which need a spare one except on a Labyrinth tile. The second
    ''' Select may then replace that message.
    ''' </summary>
    Public Function GetCommandWarning(ByVal action As UnitAction, ByVal regionId As Integer, ByVal plot As Integer) As String
        Dim ans As String = ""
        Dim k As PlayerStatus = FindPlot(regionId, plot)

        Select Case action
            Case UnitAction.Construct, UnitAction.Contract, UnitAction.Repair, UnitAction.Dismantle, UnitAction.Logging, UnitAction.Deploy, UnitAction.Planting, UnitAction.Modify
                If ([Shared].Player.HasSpareOrders() = False AndAlso k.Stat05 <> MapSpotType.Labyrinth) Then
                    ans = "命令書がありません"

                End If
        End Select

        ' Deploy is refused when active units already fill the player's unit slots.
        Select Case action
            Case UnitAction.Deploy
                ' The wording is empty in this build; a blank line keeps the refusal (see GetBlockedReasons in TownManager).
                If ([Shared].Military.CountActiveUnits() = [Shared].Player.UnitSlots) Then
                    ans = MiscTools.JoinWithNewLine(ans, ControlChars.NewLine)
                End If
            ' On the region's settlement plot, Bombard needs a spare order. Elsewhere it is
            ' refused only when the region's job has as many workers assigned as it has capacity.
            Case UnitAction.Bombard
                If (FindFarmColumn(regionId, False) = plot) Then
                    If ([Shared].Player.HasSpareOrders() = False) Then
                        ans = "命令書がありません"

                    End If
                Else
                    If (HasJob(regionId)) Then
                        If (GetAssignedCount(regionId) >= GetJobCapacity(regionId)) Then
                            ans = "砲弾がありません"
                        End If
                    End If
                End If

        End Select


        Return ans
    End Function

    ''' <summary>
    ''' Adds a row of list position (0-based, taken before the Add), action id and cost.
    ''' </summary>
    Private Sub AddCommand(ByRef list As Collection, ByVal action As UnitAction, Optional ByVal cost As Integer = 0)
        Dim lol As New FieldRow(2, False)
        lol.SetText(0, list.Count)
        lol.SetText(1, CType(action, Integer))
        lol.SetText(2, cost)

        list.Add(lol)
    End Sub
    ''' <summary>
    ''' Builds the list of actions offered for one tile. Each block below adds its action
    ''' independently, so one tile can offer several. Unit actions are added only when a unit on the
    ''' tile has not acted yet.
    ''' </summary>
    Public Function BuildAlerts(ByVal regionId As Integer, ByVal plot As Integer) As Collection
        Dim ra As New Collection
        Dim ct As PlayerStatus = FindPlot(regionId, plot)

        With ct
            ' Construct is offered on empty ground from exploration 60, the same threshold at
            ' which ApplyExploration notes the tile.
            If (.Stat05 = 0 AndAlso .Stat04 >= 60) Then
                '軍指令要請書
                AddCommand(ra, UnitAction.Construct)

            ElseIf (.Stat05 > 0 AndAlso .Stat21 = 0) Then
                Select Case CType(.Stat05, MapSpotType)
                    Case MapSpotType.Fort, MapSpotType.Farm, MapSpotType.Ranch, MapSpotType.Mine, MapSpotType.GatheringHut, MapSpotType.Orchard, MapSpotType.Lumberyard
                        AddCommand(ra, UnitAction.Contract)

                End Select
            End If
            ' Repair is offered whenever damage remains, even while construction is still running.
            If (.Stat19 > 0) Then
                AddCommand(ra, UnitAction.Repair)

            End If
            If (.Flag14 = True) Then

                If (.Stat17 = Habitat.Forest OrElse .Stat17 = Habitat.Marsh) Then
                    If (.Stat05 = 0 AndAlso .Stat04 >= 100) Then
                        AddCommand(ra, UnitAction.Logging)
                    End If

                End If
            End If
            '整地(長期契約中なら解体の代わりに契約の解除: MapScreen の解体がそう分ける)
            If (.Stat05 > 0 AndAlso .Stat21 = 0 AndAlso .Stat22 = 0 AndAlso .Stat19 = 0) Then
                Select Case CType(.Stat05, MapSpotType)
                    Case MapSpotType.Farm, MapSpotType.Ranch, MapSpotType.Orchard
                        '畑、牧場、果樹園
                        AddCommand(ra, UnitAction.Dismantle)
                End Select
            End If
            'カスタムビルド
            If (.Flag14 = True AndAlso .Stat04 >= 100 AndAlso .Stat05 > 0 AndAlso .Stat19 = 0 AndAlso .Stat21 = 0 AndAlso [Shared].Stats.HasTask(.Stat01) = False) Then
                Dim hlk As Boolean = False
                Select Case CType(.Stat05, MapSpotType)
                    '畑、牧場、果樹園
                    Case MapSpotType.Farm, MapSpotType.Ranch, MapSpotType.Orchard
                        ' A new farm has no crop yet (J finds it; the production panel takes Stat23 = 0):
                        ' choosing one here is the only way it starts to produce.
                        hlk = True
                    Case MapSpotType.Mine, MapSpotType.GatheringHut, MapSpotType.Lumberyard
                        hlk = True
                End Select
                If (hlk = True) Then
                    AddCommand(ra, UnitAction.Modify)

                End If
            End If

            '宅配要請書
            If (.Flag14 = True) Then
                ' A finished settlement (Stat05 1 or 2) always offers Bombard. GoTo next1 then
                ' skips the second Bombard test below, so the entry appears only once.
                If (.Stat05 = 1 OrElse .Stat05 = 2) Then
                    If (.Stat21 = 0) Then
                        '休息中でない
                        AddCommand(ra, UnitAction.Bombard)
                        GoTo next1
                    End If

                End If
                ' Empty or kind 7 tiles that are not fully explored and hold no unit offer Bombard
                ' only when the region has a job, an idle settlement plot and open slots, and the
                ' job pay is at least the Manhattan distance to that plot.
                If (.Stat05 = 0 OrElse .Stat05 = 7) Then
                    If (.Stat12 = 0 AndAlso .Stat04 < 100) Then
                        'まだ領地化されていない
                        Dim column = FindFarmColumn(.Stat02, True)
                        If ([Shared].Kingdom.HasJob(.Stat02) = True AndAlso column > 0) Then
                            If (HasOpenSlots(.Stat02) = True) Then
                                If ([Shared].Kingdom.GetJobPay(.Stat02) >= GetPlotDistance(ct, FindPlot(.Stat02, column))) Then
                                    '兵糧が足りている
                                    AddCommand(ra, UnitAction.Bombard)
                                End If
                            End If
                        End If
                    End If
                End If


            End If
next1:
            ' Deploy is offered on a finished settlement with no unit on it.
            If (.Stat05 = 1 OrElse .Stat05 = 2) Then
                If (.Stat12 = 0 AndAlso .Stat21 = 0) Then
                    AddCommand(ra, UnitAction.Deploy)
                End If

            End If
            If (.Stat05 = 7 AndAlso .Stat04 >= 20) Then
                ' 迷宮では変更が馬車馬の方針(MapScreen、地図の「方針」も探索度20から)
                AddCommand(ra, UnitAction.Modify)
            End If
            ' The unit's gauge (points) must reach the CalcSkillPower cost for this tile before
            ' each action is listed. The cost stored in the row comes from a second CalcSkillPower
            ' call with other arguments.
            If (.Stat12 > 0) Then
                Dim state = [Shared].Military.GetUnitState(.Stat12)
                Dim points = [Shared].Military.GetUnitGauge(.Stat12)
                If (state = ActionState.Unacted) Then

                    If (.Stat04 < 100 AndAlso points >= [Shared].Military.CalcSkillPower(UnitAction.Explore, CType(.Stat07, LandForm), CType(.Stat17, Habitat), regionId)) Then
                        AddCommand(ra, UnitAction.Explore, [Shared].Military.CalcSkillPower(UnitAction.Explore, CType(regionId, LandForm), Habitat.None, 0))
                    End If
                    If (.Stat04 < 100 AndAlso points >= [Shared].Military.CalcSkillPower(UnitAction.GreatExplore, CType(.Stat07, LandForm), CType(.Stat17, Habitat), regionId)) Then
                        AddCommand(ra, UnitAction.GreatExplore, [Shared].Military.CalcSkillPower(UnitAction.GreatExplore, LandForm.None, Habitat.None, 0))
                    End If
                    '買収する
                    '家臣に下賜する
                    If (.Stat05 = 7 AndAlso .Stat04 >= 20 AndAlso points >= [Shared].Military.CalcSkillPower(UnitAction.Expedition, LandForm.None, Habitat.None, regionId)) Then
                        ' Expedition entries need a labyrinth member at this tile, looked up by
                        ' region, y, x in the order Initialize registered them.
                        Dim iu As Integer = [Shared].Military.FindMemberId(.Stat02, .Stat16, .Stat15)
                        If (iu > 0) Then
                            [Shared].Events.FindEvent(iu)
                            AddCommand(ra, UnitAction.Expedition, [Shared].Military.CalcSkillPower(UnitAction.Expedition, LandForm.None, Habitat.None, 0))

                        End If
                    End If
                    If (.Stat05 = 7 AndAlso .Stat04 >= 100 AndAlso points >= [Shared].Military.CalcSkillPower(UnitAction.GreatExpedition, LandForm.None, Habitat.None, regionId)) Then
                        Dim iu As Integer = [Shared].Military.FindMemberId(.Stat02, .Stat16, .Stat15)
                        If (iu > 0) Then
                            [Shared].Events.FindEvent(iu)
                            AddCommand(ra, UnitAction.GreatExpedition, [Shared].Military.CalcSkillPower(UnitAction.GreatExpedition, LandForm.None, Habitat.None, 0))

                        End If
                    End If
                    If (points > 0) Then
                        '解任
                        AddCommand(ra, UnitAction.Rest)
                    End If
                    If (points >= [Shared].Military.CalcSkillPower(UnitAction.[Return], LandForm.None, Habitat.None, regionId)) Then
                        '勲章授与
                        AddCommand(ra, UnitAction.[Return], [Shared].Military.CalcSkillPower(UnitAction.[Return], LandForm.None, Habitat.None, 0))
                    End If
                End If

            End If

        End With
        Return ra
    End Function

    ''' <summary>
    ''' True when the current region's plot holds a City or a Fort.
    ''' </summary>
    Public Function IsSettlement(ByVal plot As Integer) As Boolean
        Dim r As Boolean = False
        Dim k As PlayerStatus = FindPlot(CurrentMapId, plot)
        If (k.Stat05 = MapSpotType.City OrElse k.Stat05 = MapSpotType.Fort) Then
            r = True
        End If
        Return r
    End Function

    '解体
    Public Function GetDismantleMessage(ByVal regionId As Integer, ByVal plot As Integer) As String
        ' Confirmation text built from the label of the tile's building kind.
        Dim r As String = ""
        Dim k As PlayerStatus = FindPlot(regionId, plot)

        r = [Shared].Events.FindMap(k.Stat05).Label & "を解体しますか" & vbCrLf & "解体には命令書一枚が必要です"

        Return r
    End Function
    ''' <summary>
    ''' Removes the building but keeps the resource (Stat08), the exploration level, the open flag,
    ''' any unit and Stat24. Farmer assignments for the tile are cleared, and one tourist is added.
    ''' </summary>
    Public Sub Dismantle(ByVal regionId As Integer, ByVal plot As Integer)

        With FindPlot(regionId, plot)
            ' Removing a Fort also clears the region's job through SetWorkerJob(region, 0), which
            ' returns the job item to stock.
            If (.Stat05 = MapSpotType.Fort) Then
                Dim ty As PersistentSettings = FindRecord(.Stat02)
                If (ty.LowerBound > 0) Then
                    SetWorkerJob(.Stat02, 0)

                End If
            End If
            ' Stat05, Stat19, Stat22, Stat23, Stat20 and Stat21 are all zeroed together, so no
            ' countdown, crop or damage is left on empty ground.
            .Stat05 = 0
            .Stat19 = 0
            .Stat22 = 0
            .Stat23 = 0
            .Stat20 = 0
            .Stat21 = 0
            [Shared].Satisfaction.ClearAssignments(Occupation.Farmer, .Stat01)
        End With
        [Shared].Player.AddTourists(1)
    End Sub

    ''' <summary>
    ''' Dismantles a plot in CurrentMapId.
    ''' </summary>
    Public Sub Dismantle(ByVal plot As Integer)

        Dismantle(CurrentMapId, plot)

    End Sub
    ''' <summary>
    ''' Lists buildable kinds for one tile from its land and habitat, each row built by
    ''' AddProductOption. A tile with a resource also offers the building kind the resource calls
    ''' for, mapped from its legacy kind. Marsh plains, valley and sea offer only that resource
    ''' building.
    ''' </summary>
    Public Function GetProductOptions(ByVal regionId As Integer, ByVal plot As Integer) As ArrayList
        Dim al As New ArrayList
        [Shared].Events.GetFactions()

        Dim k As PlayerStatus = FindPlot(regionId, plot)
        Dim cg As LandForm = k.Stat07
        Dim cv As Habitat = k.Stat17

        Select Case cg
            Case LandForm.Plains
                If (cv = Habitat.None) Then

                    AddProductOption(al, k, MapSpotType.Farm)
                    AddProductOption(al, k, MapSpotType.Ranch)
                    AddProductOption(al, k, MapSpotType.Orchard)
                    ' A Fort is offered only while the region has no tile whose Stat05 is 1 or 2.
                    If (FindFarmColumn(regionId, False) = 0) Then
                        AddProductOption(al, k, MapSpotType.Fort)

                    End If
                ElseIf (cv = Habitat.Forest) Then
                    AddProductOption(al, k, MapSpotType.Lumberyard)
                End If
                If (k.Stat08 > 0) Then
                    Dim r As ItemRecord = [Shared].Events.FindFaction(k.Stat08)
                    AddProductOption(al, k, [Shared].FromLegacyKind(CType(r.Value2, FacilityKind)))
                End If
            Case LandForm.Sea
                If (k.Stat08 > 0) Then
                    Dim r As ItemRecord = [Shared].Events.FindFaction(k.Stat08)
                    AddProductOption(al, k, [Shared].FromLegacyKind(CType(r.Value2, FacilityKind)))
                End If
            Case LandForm.Valley
                If (k.Stat08 > 0) Then
                    Dim r As ItemRecord = [Shared].Events.FindFaction(k.Stat08)
                    AddProductOption(al, k, [Shared].FromLegacyKind(CType(r.Value2, FacilityKind)))
                End If
            Case LandForm.Mountain
                If (cv = Habitat.None) Then
                    AddProductOption(al, k, MapSpotType.Ranch)
                    AddProductOption(al, k, MapSpotType.Orchard)
                ElseIf (cv = Habitat.Forest) Then
                    AddProductOption(al, k, MapSpotType.Lumberyard)
                End If
                If (k.Stat08 > 0) Then
                    Dim r As ItemRecord = [Shared].Events.FindFaction(k.Stat08)
                    AddProductOption(al, k, [Shared].FromLegacyKind(CType(r.Value2, FacilityKind)))
                End If
        End Select

        Return al
    End Function
    ''' <summary>
    ''' Row layout: 0, label, material cost (Value4), build turns (Value2), staff needed (Value3),
    ''' upkeep (Value5), and kind id (Value1). AltText turns red when the player cannot afford the
    ''' cost. Construct, IsBuildableHere and GetTotalUpkeep read the same fields.
    ''' </summary>
    Private Sub AddProductOption(ByVal list As ArrayList, ByVal ct As PlayerStatus, ByVal kind As MapSpotType)
        Dim k As SextetRecord = [Shared].Events.FindMap(kind)
        Dim cik As New FieldRow(10, False)
        With cik
            .AppendText = 0
            .AppendText = k.Label

            If ([Shared].Player.Materials < k.Value4) Then
                .AltText = "ff0000"

            End If
            .AppendText = k.Value4
            .AppendText = k.Value2
            .AppendText = k.Value3
            .AppendText = k.Value5
            .AppendText = k.Value1
        End With

        list.Add(cik)
    End Sub
    ''' <summary>
    ''' Spends the material cost and places the building. The tile stores Value1 of the map record
    ''' as its kind, and Stat20 and Stat21 both take the build turns that ProcessTurn counts down.
    ''' With too few materials it does nothing and reports nothing.
    ''' </summary>
    Public Sub Construct(ByVal regionId As Integer, ByVal plot As Integer, ByVal kind As MapSpotType)
        Dim pa As SextetRecord = [Shared].Events.FindMap(CType(kind, Integer))
        Dim ty As PlayerStatus = FindPlot(regionId, plot)
        If ([Shared].Player.Materials >= pa.Value4) Then
            [Shared].Player.SpendMaterials(pa.Value4)
            ty.Stat05 = pa.Value1
            ty.Stat20 = pa.Value2
            ty.Stat21 = ty.Stat20
            [Shared].Player.AddTourists(1)
        End If
    End Sub
    ''' <summary>
    ''' Counts finished buildings other than kinds 1 and 7.
    ''' </summary>
    Public Function CountWorkedPlots() As Integer
        Dim ans As Integer = 0

        For Each tile As PlayerStatus In tiles
            If (tile.Stat05 > 0 AndAlso tile.Stat05 <> 7 AndAlso tile.Stat05 <> 1 AndAlso tile.Stat21 = 0) Then
                ans += 1

            End If
        Next
        Return ans
    End Function

    ''' <summary>
    ''' Counts finished buildings of one kind; tiles still under construction are left out.
    ''' </summary>
    Public Function CountBuildingsOfKind(ByVal kind As MapSpotType) As Integer
        Dim ans As Integer = 0
        For Each tile As PlayerStatus In tiles
            If (tile.Stat05 > 0 AndAlso tile.Stat21 = 0 AndAlso CType(kind, Integer) = tile.Stat05) Then
                ans += 1
            End If
        Next

        Return ans
    End Function
    ''' <summary>
    ''' True when a finished Farm, Ranch or Orchard has no crop yet. These are the same tiles
    ''' FindFarmTarget cycles through.
    ''' </summary>
    Public Function HasUnstaffedSite() As Boolean
        Dim ans As Boolean = False

        For Each tile As PlayerStatus In tiles
            If (tile.Stat05 > 0 AndAlso tile.Stat21 = 0) Then
                Select Case CType(tile.Stat05, MapSpotType)
                    Case MapSpotType.Farm, MapSpotType.Ranch, MapSpotType.Orchard
                        If (tile.Stat23 = 0) Then
                            ans = True
                            Exit For
                        End If
                    Case Else
                End Select
            End If
        Next
        Return ans
    End Function
    ''' <summary>
    ''' True unless the current region's plot holds a Labyrinth. A plot that is not found gives
    ''' True.
    ''' </summary>
    Public Function IsNotMaze(ByVal plot As Integer) As Boolean
        Dim r As Boolean = True
        Dim k As PlayerStatus = FindPlot(CurrentMapId, plot)
        If (k.Stat05 = MapSpotType.Labyrinth) Then '迷宮ならだめ
            r = False
        End If
        Return r
    End Function
    ''' <summary>
    ''' Adds one row per tile whose building kind has upkeep (Value5 &gt; 0): label, blank, address,
    ''' upkeep. Tiles under construction are included.
    ''' </summary>
    Public Sub AddUpkeepRows(ByRef lol As ArrayList)
        For Each tile As PlayerStatus In tiles
            If (tile.Stat05 > 0) Then
                Dim pa As SextetRecord = [Shared].Events.FindMap(tile.Stat05)
                If (pa.Value5 > 0) Then
                    Dim s As New FieldRow(20, False)
                    s.AppendText = pa.Label
                    s.AppendText = ""
                    s.AppendText = GetPlotAddress(tile.Stat01)

                    s.AppendText = pa.Value5
                    lol.Add(s)

                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Region label, plot index, then "(y-x)". Plot 9 at x 2, y 2 gives the label followed by
    ''' "9番地(2-2)".
    ''' </summary>
    Public Function GetPlotAddress(tileId As Integer) As String
        Dim r As String = ""
        Dim k As PlayerStatus = FindPlotById(tileId)
        r = GetRegionLabel(k.Stat02) & k.Stat03 & "番地" & "(" & k.Stat16 & "-" & k.Stat15 & ")"
        Return r
    End Function

    ''' <summary>
    ''' Explores a plot in CurrentMapId.
    ''' </summary>
    Public Function ApplyExploration(ByVal plot As Integer, ByVal amount As Integer) As String
        Dim r As String = ApplyExploration(CurrentMapId, plot, amount)
        Return r
    End Function

    ''' <summary>
    ''' Adds amount to the tile's exploration and returns the message lines. Each threshold fires
    ''' when the old value is below it and old + amount reaches it, so one large step can fire
    ''' several. From 35 with amount 30 on empty ground, the 40, 50 and 60 steps all run. Stat04 is
    ''' updated only at the end.
    ''' </summary>
    Public Function ApplyExploration(ByVal regionId As Integer, ByVal plot As Integer, ByVal amount As Integer) As String
        Dim s As String = ""

        Dim tile As PlayerStatus = FindPlot(regionId, plot)


        Dim cup As Integer

        ' Kind 7 tiles get a line when they cross 20.
        If (tile.Stat04 < 20 AndAlso tile.Stat04 + amount >= 20 AndAlso tile.Stat05 = 7) Then
            s = MiscTools.JoinWithNewLine(s, "")
        End If

        ' At 40 the neighbouring tiles open and any resource is announced. The first time every
        ' tile of the region is open, Health × 3 kingdom points are paid once; Health 4 gives 12.
        If (tile.Stat04 < 40 AndAlso tile.Stat04 + amount >= 40) Then
            '新区域の発見

            If (OpenNeighbors(regionId, tile.Stat15, tile.Stat16) = True) Then
                s = MiscTools.JoinWithNewLine(s, "")

            End If
            '資源を発見
            If (tile.Stat08 > 0) Then
                s = MiscTools.JoinWithNewLine(s, [Shared].Stats.GetItemName(tile.Stat08) & "を発見しました")

            End If
            ' MarkMapped runs before the payout, so the award cannot be paid a second time for
            ' this region.
            If (IsMapped(regionId) = False AndAlso IsRegionFullyBuilt(regionId) = True) Then
                MarkMapped(regionId)
                cup = [Shared].Events.FindUnit(regionId).Health * 3

                s = MiscTools.JoinWithNewLine(s, GetRegionLabel(regionId) & "の全タイルが判明したので、" & cup & "王国ポイントをもらいました")
                [Shared].Player.AddKingdomPoints(cup)

            End If

        End If

        ' Crossing 50 pays 1 kingdom point and 1 morale.
        If (tile.Stat04 < 50 AndAlso tile.Stat04 + amount >= 50) Then
            '好感度

            s = MiscTools.JoinWithNewLine(s, "")
            [Shared].Player.AddKingdomPoints(1)
            [Shared].Player.AddMorale(1)

        End If

        If (tile.Stat04 < 60 AndAlso tile.Stat04 + amount >= 60 AndAlso tile.Stat05 = 0) Then
            s = MiscTools.JoinWithNewLine(s, "")
        End If

        ' At 80, if this tile is the road exit toward a neighbour, the neighbour is revealed. An
        ' unsurveyed neighbour pays (Health - 1) × 8 points, is marked surveyed, and has its entry
        ' tile opened; Health 3 gives 16. A surveyed neighbour only has its entry tile opened,
        ' with a message if it was closed.
        If (tile.Stat04 < 80 AndAlso tile.Stat04 + amount >= 80) Then
            '非公開情報

            For i As Integer = 0 To 3
                Dim nb = GetNeighborId(regionId, CType(i, Direction))
                If (nb > 0 AndAlso HasRoad(regionId, nb)) Then
                    Dim ax As Integer, ay As Integer
                    GetRoadDirection(regionId, nb, ax, ay)
                    ' Only the exact exit tile from GetRoadDirection triggers the reveal, not any
                    ' tile on that edge.
                    If (tile.Stat15 = ax AndAlso tile.Stat16 = ay) Then
                        If (IsSurveyed(nb) = False) Then
                            cup = ([Shared].Events.FindUnit(nb).Health - 1) * 8
                            s = MiscTools.JoinWithNewLine(s, GetRegionLabel(nb) & "を発見したので" & cup & "王国ポイントをもらいました")
                            [Shared].Player.AddKingdomPoints(cup)
                            MarkSurveyed(nb)

                            ' The mirrored coordinates are the neighbour's entry tile, the same
                            ' tile CanReachRegion later tests.
                            GetOppositeDirection(tile.Stat15, tile.Stat16, ax, ay)
                            FindPlot(nb, ax, ay).Flag14 = True
                        Else

                            GetOppositeDirection(tile.Stat15, tile.Stat16, ax, ay)
                            Dim ea As PlayerStatus = FindPlot(nb, ax, ay)
                            If (ea.Flag14 = False) Then
                                s = MiscTools.JoinWithNewLine(s, GetRegionLabel(nb) & "へ行けるようになりました")

                                ea.Flag14 = True
                            End If
                        End If
                    End If
                End If
            Next

        End If


        ' Reaching 100 clamps Stat04 to 100 and sets Flag06, so the value never goes above 100 on
        ' this path.
        If (tile.Stat04 < 100 AndAlso tile.Stat04 + amount >= 100) Then
            s = MiscTools.JoinWithNewLine(s, "")

            [Shared].Player.AddKingdomPoints(1)
            [Shared].Player.AddMorale(1)
            tile.Flag06 = True
            tile.Stat04 = 100

            ' This tile is set to 100 above before the check, so the tile finishing a region
            ' counts itself. The Health × 8 award is gated by the Snap flag.
            If (IsNotified(regionId) = False AndAlso IsRegionUnexplored(regionId) = True) Then
                MarkNotified(regionId)
                cup = [Shared].Events.FindUnit(regionId).Health * 8

                s = MiscTools.JoinWithNewLine(s, GetRegionLabel(regionId) & "の全タイルの探索が完了したので、" & cup & "王国ポイントをもらいました")
                [Shared].Player.AddKingdomPoints(cup)

            End If
        Else
            ' Below 100 the amount is simply added.
            tile.IncreaseStat04(amount)


        End If

        Return s
    End Function
    ''' <summary>
    ''' Base cost Health × 60, plus Health × 20 on sea or Health × 50 on marsh; sea is tested first.
    ''' Health 3 on marsh gives 180 + 150 = 330.
    ''' </summary>
    Public Function GetCompletionCost(ByVal regionId As Integer, ByVal plot As Integer) As Integer
        Dim ev As Integer = 0
        Dim th As CharacterRecord = [Shared].Events.FindUnit(regionId)
        Dim k As PlayerStatus = FindPlot(regionId, plot)

        ev = th.Health * 20 * 3

        If (k.Stat07 = LandForm.Sea) Then
            ev += th.Health * 20
        ElseIf (k.Stat17 = Habitat.Marsh) Then
            ev += th.Health * 50
        End If

        Return ev
    End Function
    ''' <summary>
    ''' Health × 20, plus Health × 5 on plains. Health 3 on plains gives 75.
    ''' </summary>
    Public Function GetBaseYield(ByVal regionId As Integer, ByVal plot As Integer) As Integer
        Dim ev As Integer = 0
        Dim th As CharacterRecord = [Shared].Events.FindUnit(regionId)
        Dim k As PlayerStatus = FindPlot(regionId, plot)

        ev = th.Health * 20
        If (k.Stat07 = LandForm.Plains) Then
            ev += th.Health * 5
        End If
        Return ev
    End Function


    ''' <summary>
    ''' When funds cover GetCompletionCost, pays it and clears the habitat. Clearing a forest also
    ''' pays GetBaseYield back as materials. Without enough funds nothing changes.
    ''' </summary>
    Public Sub PayCompletionCost(ByVal regionId As Integer, ByVal plot As Integer)
        Dim ev As Integer = GetCompletionCost(regionId, plot)
        Dim k As PlayerStatus = FindPlot(regionId, plot)
        If (ev <= [Shared].Player.Funds) Then

            [Shared].Player.SpendFunds(ev)
            [Shared].Player.AddTourists(1)
            ' The forest test must run before Stat17 is cleared on the next lines, or the payout
            ' would never happen.
            If (k.Stat17 = Habitat.Forest) Then
                Dim v As Integer = GetBaseYield(regionId, plot)

                [Shared].Player.AddMaterials(v)

            End If
            k.Stat17 = 0
        End If
    End Sub

    ''' <summary>
    ''' Counts tiles map-wide whose Stat23 equals cropId.
    ''' </summary>
    Public Function CountAssignedWorkers(ByVal cropId As Integer) As Integer
        Dim ans As Integer = 0

        For Each tile As PlayerStatus In tiles
            If (tile.Stat23 = cropId) Then
                ans += 1

            End If
        Next

        Return ans
    End Function
    ''' <summary>
    ''' One row per research entry whose Value2 matches the tile's building kind. Each row holds the
    ''' entry's fields, the skill's Value2 and Value6, the three requirement texts, this tile's
    ''' transport cost, any occupation bonus, the count from CountAssignedWorkers, current stock,
    ''' and the id.
    ''' </summary>
    Public Function GetPlotDetails(ByVal regionId As Integer, ByVal plot As Integer) As ArrayList
        Dim al As New ArrayList
        Dim qw As Collection = [Shared].Events.GetResearches
        Dim ct As PlayerStatus = FindPlot(regionId, plot)

        ' The tile's MapSpotType is turned into the legacy FacilityKind that the research table
        ' uses.
        Dim kind As FacilityKind = [Shared].ToLegacyKind(CType(ct.Stat05, MapSpotType))

        For Each gik As ItemRecord In qw
            If (gik.Value2 = kind) Then
                Dim pa As OctetRecord = [Shared].Events.FindSkill(gik.Id)
                Dim s As New FieldRow(20, False)

                s.AppendText = 0
                s.AppendText = gik.Title
                s.AppendText = gik.Value4
                s.AppendText = [Shared].Catalog.GetClassTierLabel(CType(gik.Value5, ClassTier))
                s.AppendText = gik.Value17
                If (gik.Flag6 = False) Then
                    s.AppendText = "なし"

                Else
                    s.AppendText = "有り"
                End If
                s.AppendText = pa.Value2
                s.AppendText = pa.Value6
                s.AppendText = GetAttributeText(Attribute.Fertility, pa.Value3)
                s.AppendText = GetAttributeText(Attribute.Moisture, pa.Value4)
                s.AppendText = GetAttributeText(Attribute.Prosperity, pa.Value5)
                s.AppendText = GetTransportCost(ct, gik.Id)
                If (pa.Value7 > 0) Then
                    s.AppendText = [Shared].Catalog.GetOccupationLabel(CType(pa.Value7, Occupation)) & " +" & pa.Value8
                Else
                    s.AppendText = ""
                End If
                s.AppendText = CountAssignedWorkers(gik.Id)
                s.AppendText = [Shared].Stats.GetStock(gik.Id)
                s.AppendText = gik.Id


                al.Add(s)
            End If
        Next
        Return al
    End Function
    ''' <summary>
    ''' Counts, per item id, the units that finished, undamaged, exactly staffed buildings with no
    ''' task would yield. Farm kinds add their crop, Lumberyard adds item 88, and Mine and
    ''' GatheringHut add their resource Stat08.
    ''' </summary>
    Public Sub CollectOutputs(ByRef list As Collection)
        For Each tile As PlayerStatus In tiles
            If (tile.Stat05 > 0 AndAlso tile.Stat19 = 0 AndAlso tile.Stat21 = 0 AndAlso [Shared].Stats.HasTask(tile.Stat01) = False) Then
                ' Exact staffing is tested the same way as in IsBuildableHere.
                If ([Shared].Events.FindMap(tile.Stat05).Value3 = [Shared].Satisfaction.CountFourthTypeInGroup(tile.Stat01)) Then

                    Select Case CType(tile.Stat05, MapSpotType)
                        Case MapSpotType.Farm, MapSpotType.Ranch, MapSpotType.Orchard
                            If (tile.Stat23 > 0) Then
                                '牧場などは収穫できる物を返却
                                GraphicsHelpers.AddOrIncrementCount(list, tile.Stat23, 1)
                            End If
                        Case MapSpotType.Lumberyard
                            GraphicsHelpers.AddOrIncrementCount(list, 88, 1)

                        Case MapSpotType.Mine, MapSpotType.GatheringHut
                            GraphicsHelpers.AddOrIncrementCount(list, tile.Stat08, 1)
                        Case Else
                    End Select
                End If
            End If

        Next
    End Sub
    ''' <summary>
    ''' Same per-item tally as CollectOutputs, but tiles with a task are included. Each item then
    ''' becomes a row of title, count, base value, Value4, tier label, Value17 and id.
    ''' </summary>
    Public Function GetOutputSummary() As ArrayList
        Dim al As New ArrayList
        Dim em As New Collection
        For Each tile As PlayerStatus In tiles
            If (tile.Stat05 > 0 AndAlso tile.Stat19 = 0 AndAlso tile.Stat21 = 0 AndAlso [Shared].Events.FindMap(tile.Stat05).Value3 = [Shared].Satisfaction.CountFourthTypeInGroup(tile.Stat01)) Then
                '返却されるのは資源か、作っている物に限られる
                Select Case CType(tile.Stat05, MapSpotType)
                    Case MapSpotType.Farm, MapSpotType.Ranch, MapSpotType.Orchard
                        If (tile.Stat23 > 0) Then
                            '牧場などは収穫できる物を返却
                            GraphicsHelpers.AddOrIncrementCount(em, tile.Stat23, 1)
                        End If
                    Case MapSpotType.Lumberyard
                        GraphicsHelpers.AddOrIncrementCount(em, 88, 1)

                    Case MapSpotType.Mine, MapSpotType.GatheringHut
                        GraphicsHelpers.AddOrIncrementCount(em, tile.Stat08, 1)
                    Case Else
                End Select

            End If

        Next
        ' em holds one row per item id, with the id in text 0 and the count in text 1.
        For Each tyyc As FieldRow In em
            Dim dgo As ItemRecord = [Shared].Events.FindFaction(tyyc.GetText(0))
            Dim s As New FieldRow(20, False)
            s.AppendText = dgo.Title
            s.AppendText = tyyc.GetText(1)
            s.AppendText = [Shared].Stats.GetBaseValue(dgo.Id)
            s.AppendText = dgo.Value4
            s.AppendText = [Shared].Catalog.GetClassTierLabel(CType(dgo.Value5, ClassTier))
            s.AppendText = dgo.Value17
            s.AppendText = dgo.Id

            al.Add(s)
        Next
        Return al
    End Function

    ''' <summary>
    ''' Multiplies each requirement gap by a rate that falls with school level: 50 with no school,
    ''' then 30, 20, 10, 5. At level 2 with Value3 = 3 against Stat10 = 1, Value4 = 0 and Value5 = 2
    ''' against Stat09 = 2, the cost is 20 × 2 = 40.
    ''' </summary>
    Private Function GetTransportCost(ByVal k As PlayerStatus, ByVal cropId As Integer) As Integer
        Dim ev As Integer = 0

        Dim gr As Integer = [Shared].Population.GetMaxLevel(BuildingType.AgriculturalSchool)
        Dim ddv As Integer = 0
        Dim pa As OctetRecord = [Shared].Events.FindSkill(cropId)
        ' The rates here are the same as the multipliers in GetDistanceCost, so the two return
        ' equal figures for the same tile and crop.
        Select Case gr
            Case 1
                ddv = 30
            Case 2
                ddv = 20
            Case 3
                ddv = 10
            Case 4
                ddv = 5
            Case Else
                ddv = 50
        End Select
        '本拠地からの距離が離れているほど費用が高い
        If (pa.Value3 > 0) Then
            ev += ddv * Math.Abs(pa.Value3 - k.Stat10)
        End If
        If (pa.Value4 > 0) Then
            ev += ddv * Math.Abs(pa.Value4 - k.Stat11)
        End If
        If (pa.Value5 > 0) Then
            ev += ddv * Math.Abs(pa.Value5 - k.Stat09)
        End If
        Return ev
    End Function

    ''' <summary>
    ''' Levels 0, 1 and 2 have their own words, and any other level takes the third word. A kind
    ''' with no Case gives "".
    ''' </summary>
    Public Function GetAttributeText(ByVal kind As Attribute, ByVal level As Integer) As String
        Dim s As String = ""

        Select Case kind

            Case Attribute.Prosperity
                If (level = 0) Then
                    s = "なし"
                ElseIf (level = 1) Then
                    s = "貧しい"
                ElseIf (level = 2) Then
                    s = "普通"
                Else
                    s = "豊か"

                End If
            Case Attribute.Moisture
                If (level = 0) Then
                    s = "なし"
                ElseIf (level = 1) Then
                    s = "少ない"
                ElseIf (level = 2) Then
                    s = "普通"
                Else
                    s = "多い"

                End If
            Case Attribute.Fertility
                If (level = 0) Then
                    s = "なし"
                ElseIf (level = 1) Then
                    s = "低い"
                ElseIf (level = 2) Then
                    s = "普通"
                Else
                    s = "高い"

                End If
        End Select

        Return s

    End Function
    ''' <summary>
    ''' Setting a different crop restarts growth at the skill's Value2 and adds a tourist. Assigning
    ''' the crop already set changes nothing.
    ''' </summary>
    Public Sub AssignWorker(ByVal regionId As Integer, ByVal plot As Integer, ByVal cropId As Integer)
        Dim th As PlayerStatus = FindPlot(regionId, plot)
        Dim pa As OctetRecord = [Shared].Events.FindSkill(cropId)

        With th
            If (.Stat23 <> cropId) Then
                .Stat23 = cropId
                .Stat22 = pa.Value2
                [Shared].Player.AddTourists(1)
            End If
        End With
    End Sub

    ''' <summary>
    ''' For each scenario whose Value7 equals kind, adds its Value8 once if at least one tile has
    ''' that crop (Value1) fully grown. Ten such tiles still add the bonus only once.
    ''' </summary>
    Public Function SumBonusByKind(ByVal kind As Occupation) As Integer
        Dim ga As Integer = 0

        Dim bje As Collection = [Shared].Events.GetScenarios
        For Each pa As OctetRecord In bje
            If (pa.Value7 = kind) Then
                Dim er As Boolean = False
                For Each th As PlayerStatus In tiles
                    ' Only grown crops count (Stat22 = 0), so a freshly assigned crop adds no
                    ' bonus until its countdown ends.
                    If (th.Stat23 = pa.Value1 AndAlso th.Stat22 = 0) Then
                        er = True
                        Exit For
                    End If

                Next
                If (er = True) Then
                    ga += pa.Value8

                End If


            End If
        Next
        Return ga

    End Function
    ''' <summary>
    ''' Adds to Stat24 and caps it at 100, with no lower bound.
    ''' </summary>
    Public Sub AddPlotProgress(ByVal regionId As Integer, ByVal plot As Integer, ByVal amount As Integer)
        Dim th As PlayerStatus = FindPlot(regionId, plot)

        th.IncreaseStat24(amount)
        If (th.Stat24 > 100) Then
            th.Stat24 = 100
        End If

    End Sub

    ''' <summary>
    ''' Consumes one worker visit in the region and raises this tile's Stat24 by a random amount
    ''' based on job supply and region difficulty. Strong results spill half onto neighbouring tiles
    ''' that are not fully explored.
    ''' </summary>
    Public Sub SpreadProgress(ByVal regionId As Integer, ByVal plot As Integer)
        Dim th As PlayerStatus = FindPlot(regionId, plot)


        Dim pb As CharacterRecord = [Shared].Events.FindUnit(th.Stat02)
        ' ReleaseWorker raises the region's assigned count and step. HasOpenSlots then reflects
        ' this visit.
        ReleaseWorker(regionId)

        ' GetDistanceFactor gives 12 + 2 × (supply - Health). Supply 5 and Health 3 give 16, and
        ' the roll then draws from NextRandom(16, 24).
        Dim sk As Integer = GetDistanceFactor(GetJobSupply(regionId), pb.Health)
        sk = MiscTools.NextRandom(sk, CInt(sk * 1.5))


        th.IncreaseStat24(sk)

        If (th.Stat24 > 100) Then
            th.Stat24 = 100
        End If

        ' The spill starts at 10. Each in-bounds neighbour below exploration 100 gains sk \ 2,
        ' also capped at 100.
        If (sk >= 10) Then
            'ついでにその他の土地も開発する
            For i As Integer = 0 To 3
                If (CanMove(th.Stat15, th.Stat16, CType(i, Direction)) = True) Then
                    Dim nx = th.Stat15
                    Dim ny = th.Stat16
                    StepDirection(nx, ny, CType(i, Direction))
                    Dim dds As PlayerStatus = FindPlot(th.Stat02, nx, ny)
                    If (dds.Stat04 < 100) Then
                        dds.IncreaseStat24(sk \ 2)

                    End If
                    If (dds.Stat24 > 100) Then
                        dds.Stat24 = 100
                    End If

                End If

            Next


        End If

    End Sub

    ''' <summary>
    ''' Capacity left on the tile: GetCapacity minus Stat24, 15 lower under the WiseRuler decree,
    ''' clamped to 0–100. Capacity 48 with Stat24 30 gives 18, or 3 under the decree.
    ''' </summary>
    Public Function GetRemainingCapacity(ByVal regionId As Integer, ByVal plot As Integer) As Integer
        Dim ef As Integer

        Dim tile As PlayerStatus = FindPlot(regionId, plot)
        With tile


            ef = GetCapacity(tile) - .Stat24

            If ([Shared].Player.HasDecree(CityPolicy.WiseRuler)) Then
                '名君
                ef -= 15

            End If

            If (ef < 0) Then
                ef = 0
            ElseIf (ef > 100) Then
                ef = 100
            End If

        End With


        Return ef

    End Function

    ''' <summary>
    ''' Starts at 16 and adds a region-terrain bonus, 2 × Health, a land bonus and a habitat bonus.
    ''' A Valley region with Health 3 and a mountain forest tile gives 16 + 15 + 6 + 5 + 6 = 48.
    ''' </summary>
    Public Function GetCapacity(ByVal k As PlayerStatus) As Integer
        Dim ef As Integer = 16
        With k

            Dim pb As CharacterRecord = [Shared].Events.FindUnit(.Stat02)
            Dim land As LandForm = CType(.Stat07, LandForm)
            Dim hab As Habitat = CType(.Stat17, Habitat)

            Select Case CType(pb.Speed, Terrain)
                Case Terrain.Forest
                    ef += 10
                Case Terrain.Hills
                    ef += 5
                Case Terrain.Valley
                    ef += 15
                Case Terrain.Mountain
                    ef += 12
                Case Terrain.Plains
                    ef += 4
                Case Terrain.Marsh
                    ef += 8

            End Select

            ef += pb.Health * 2
            Select Case land
                Case LandForm.Mountain
                    ef += 5
                Case LandForm.Plains
                    ef += 2
                Case LandForm.Sea
                    ef += 3
                Case LandForm.Valley
                    ef += 6
            End Select
            Select Case hab
                Case Habitat.Forest
                    ef += 6
                Case Habitat.Marsh
                    ef += 4
            End Select

        End With
        Return ef
    End Function
    ''' <summary>
    ''' supply equal to difficulty gives 12, and each point of difference moves it by 2.
    ''' </summary>
    Public Function GetDistanceFactor(ByVal supply As Integer, ByVal difficulty As Integer) As Integer
        Dim vd As Integer = 12 + ((supply - difficulty) * 2)

        Return vd
    End Function
    ''' <summary>
    ''' For each surveyed region that still has a tile below exploration 100, adds Health × 10.
    ''' </summary>
    Public Function GetUnfinishedValue() As Integer
        Dim ans As Integer = 0

        Dim kd As Collection = [Shared].Events.GetUnits
        For Each za As CharacterRecord In kd
            If (IsSurveyed(za.Id) = True) Then
                Dim flag As Boolean = True

                For Each tile As PlayerStatus In tiles
                    If (tile.Stat02 = za.Id AndAlso tile.Stat04 < 100) Then
                        flag = False
                        Exit For
                    End If
                Next
                If (flag = False) Then

                    ans += za.Health * 10
                End If
            End If
        Next

        Return ans
    End Function
    ''' <summary>
    ''' Counts surveyed regions that still have a tile below exploration 100, or sums their Health
    ''' when weighted.
    ''' </summary>
    Public Function CountUnfinishedRegions(Optional weighted As Boolean = False) As Integer
        Dim ans As Integer = 0

        Dim kd As Collection = [Shared].Events.GetUnits
        For Each za As CharacterRecord In kd
            If (IsSurveyed(za.Id) = True) Then
                Dim flag As Boolean = True

                For Each tile As PlayerStatus In tiles
                    If (tile.Stat02 = za.Id AndAlso tile.Stat04 < 100) Then
                        flag = False
                        Exit For
                    End If
                Next
                If (flag = False) Then
                    If (weighted = False) Then
                        ans += 1
                    Else
                        ans += za.Health

                    End If

                End If
            End If
        Next

        Return ans
    End Function
    ''' <summary>
    ''' Health × 5 for each surveyed region.
    ''' </summary>
    Public Function GetSurveyBonus() As Integer
        Dim ans As Integer = 0

        For Each pa As PersistentSettings In records
            Dim th As CharacterRecord = [Shared].Events.FindUnit(pa.Offset)
            If (pa.Visible = True) Then
                ans += th.Health * 5

            End If
        Next


        Return ans
    End Function
    ''' <summary>
    ''' Each surveyed region has a 25% chance to add NextRandom(1, Health × 2). ProcessTurn pays the
    ''' total as food under the ForestManagement decree.
    ''' </summary>
    Public Function RollSurveyFind() As Integer
        Dim ans As Integer = 0

        For Each pa As PersistentSettings In records
            Dim th As CharacterRecord = [Shared].Events.FindUnit(pa.Offset)
            If (pa.Visible = True AndAlso MiscTools.NextRandom(1, 100) <= 25) Then '25%

                ans += MiscTools.NextRandom(1, th.Health * 2)

            End If
        Next

        Return ans
    End Function

    '修理に必要なゴールドと資源
    Public Function CanRepair(ByVal regionId As Integer, ByVal plot As Integer, ByRef Skim As String) As Boolean
        ' Builds the repair prompt in Skim and returns whether funds and materials cover the cost.
        ' For an undamaged tile both costs stay 0, so the check passes.
        Dim rb As Boolean = False
        Dim eg, eh As Integer
        GetRepairCost(regionId, plot, eg, eh)
        Skim = "修理には命令書一枚と資源" & eg & "個とお金" & eh & "が必要です"
        If ([Shared].Player.Funds >= eh AndAlso [Shared].Player.Materials >= eg) Then
            rb = True
            Skim += vbCrLf & "修理しますか?"
        Else
            If (eh > [Shared].Player.Funds) Then

                Skim += vbCrLf & "お金が足りません(" & eh & "エニス)"
            End If
            If (eg > [Shared].Player.Materials) Then
                Skim += vbCrLf & "資源が足りません(所持" & [Shared].Player.Materials & "個)"
            End If

        End If
        Return rb
    End Function
    '修理に必要なゴールドと資源
    Public Function GetRepairCost(ByVal regionId As Integer, ByVal plot As Integer, ByRef resources As Integer, ByRef gold As Integer) As Boolean
        ' Materials equal the damage and gold is damage × 5 × Health. Damage 12 in a Health 3
        ' region needs 12 materials and 180 gold. An undamaged tile returns False and leaves both
        ' arguments unchanged.
        Dim rb As Boolean = False

        Dim k As PlayerStatus = FindPlot(regionId, plot)
        If (k.Stat19 > 0) Then
            rb = True
            Dim pa As CharacterRecord = [Shared].Events.FindUnit(k.Stat02)
            resources = k.Stat19
            gold = k.Stat19 * 5 * pa.Health
        End If

        Return rb

    End Function

    ''' <summary>
    ''' Checks cost and affordability again, then pays, clears the damage, adds a tourist and calls
    ''' RecalculateIncome, because a repaired tile counts toward Income again.
    ''' </summary>
    Public Sub Repair(ByVal regionId As Integer, ByVal plot As Integer)
        Dim ker As PlayerStatus = FindPlot(regionId, plot)
        Dim eg, eh As Integer
        ' Repair depends on GetRepairCost returning True, so an undamaged tile costs nothing and
        ' nothing happens.
        If (GetRepairCost(regionId, plot, eg, eh) = True) Then

            If ([Shared].Player.Funds >= eh AndAlso [Shared].Player.Materials >= eg) Then

                [Shared].Player.SpendFunds(eh)
                [Shared].Player.SpendMaterials(eg)
                ker.Stat19 = 0
                [Shared].Player.AddTourists(1)
                RecalculateIncome()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the region's job and resets its assigned count and step. The old job item goes back
    ''' to stock and the new one is taken from stock. jobId 0 only clears the job. With no record
    ''' for the region, the stock still changes but the job is stored on a record that is not kept.
    ''' </summary>
    Public Sub SetWorkerJob(ByVal regionId As Integer, ByVal jobId As Integer)
        Dim eg As PersistentSettings = FindRecord(regionId)
        ' The previous job's item is returned before LowerBound is overwritten.
        If (eg.LowerBound > 0) Then
            [Shared].Stats.AddStock(eg.LowerBound, 1)

        End If

        eg.LowerBound = jobId
        eg.UpperBound = 0
        eg.Step = 0
        ' Stock is taken only for a real job, so clearing (jobId 0) only gives back.
        If (jobId > 0) Then
            [Shared].Stats.RemoveStock(eg.LowerBound, 1)
        End If


        [Shared].Player.AddTourists(1)
    End Sub

    ''' <summary>
    ''' A region has a job while LowerBound is above 0.
    ''' </summary>
    Public Function HasJob(ByVal regionId As Integer) As Boolean
        Dim ans As Boolean = False

        If (FindRecord(regionId).LowerBound > 0) Then
            ans = True
        End If
        Return ans
    End Function

    ''' <summary>
    ''' Capacity is Field2 of the job's character record, or 0 without a job. GetJobPay reads Field3
    ''' and GetJobSupply Field4 in the same way.
    ''' </summary>
    Public Function GetJobCapacity(ByVal regionId As Integer) As Integer
        Dim eo As Integer = 0
        Dim wz As PersistentSettings = FindRecord(regionId)
        If (wz.LowerBound > 0) Then
            eo = [Shared].Events.FindCharacter(wz.LowerBound).Field2
        End If
        Return eo

    End Function

    Public Function GetAssignedCount(ByVal regionId As Integer) As Integer
        Dim eo As Integer = 0
        eo = FindRecord(regionId).UpperBound
        Return eo

    End Function

    Public Function GetJobPay(ByVal regionId As Integer) As Integer
        Dim eg As PersistentSettings = FindRecord(regionId)
        Dim eo As Integer = 0
        With eg
            If (.LowerBound > 0) Then
                eo = [Shared].Events.FindCharacter(.LowerBound).Field3
            End If

        End With
        Return eo
    End Function

    Public Function GetJobSupply(ByVal regionId As Integer) As Integer
        Dim eo As Integer = 0
        Dim eg As PersistentSettings = FindRecord(regionId)

        If (eg.LowerBound > 0) Then
            eo = [Shared].Events.FindCharacter(eg.LowerBound).Field4
        End If

        Return eo
    End Function

    ''' <summary>
    ''' Raises the assigned count and the step by one each, with no capacity check.
    ''' </summary>
    Public Sub ReleaseWorker(ByVal regionId As Integer)
        Dim tf As PersistentSettings = FindRecord(regionId)
        tf.AddToUpperBound(1)
        tf.AddToStep(1)

    End Sub

    ''' <summary>
    ''' True while capacity exceeds the assigned count. Capacity 3 with 3 assigned gives False.
    ''' </summary>
    Public Function HasOpenSlots(ByVal regionId As Integer) As Boolean
        Dim eo As Boolean = False
        If (GetJobCapacity(regionId) > GetAssignedCount(regionId)) Then
            eo = True

        End If
        Return eo
    End Function

    ''' <summary>
    ''' Raw difference, which is negative when more workers are assigned than capacity allows.
    ''' </summary>
    Public Function GetOpenSlots(ByVal regionId As Integer) As Integer
        Dim eo As Integer = GetJobCapacity(regionId) - GetAssignedCount(regionId)
        Return eo
    End Function

    ''' <summary>
    ''' Draws the region grid as text, two lines per row. The first line has "IDnn" for each region,
    ''' then "-" when a road leads to the right neighbour or a space otherwise (nothing in column
    ''' 6). The second line has "l" under a region with a road downward. Regions appear in GetUnits
    ''' order within a row, and row 5 has no second line.
    ''' </summary>
    Public Sub BuildMapText()
        Dim du As String = ""
        Dim zj As Collection = [Shared].Events.GetUnits
        For i As Integer = 1 To 5

            Dim ice(1) As String
            For Each za As CharacterRecord In zj
                Dim tw As CharacterRecord = za
                If (tw.Attack = i) Then
                    Dim wj As Boolean = False
                    Dim wk As Integer = 0
                    ' The right-hand link is tested only below column 6, and the downward link
                    ' only above row 5, matching the 5 × 6 bounds in GetNeighborId.
                    If (tw.Defense < 6) Then
                        wk = FindRegionId(i, tw.Defense + 1)
                        wj = HasRoad(tw.Id, wk)
                    End If

                    ice(0) = ice(0) & "ID" & tw.Id.ToString("00")
                    If (wj = True) Then
                        ice(0) = ice(0) & "-"
                    ElseIf (tw.Defense < 6) Then
                        ice(0) = ice(0) & " "
                    End If

                    wk = 0
                    wj = False
                    ' A down-link needs a region in the cell below. FindRegionId returns 0 for an
                    ' empty cell, and HasRoad then finds no pair.
                    If (tw.Attack < 5) Then
                        wk = FindRegionId(i + 1, tw.Defense)
                        wj = HasRoad(tw.Id, wk)

                    End If
                    If (wj = True) Then
                        ice(1) = ice(1) & "l    "

                    ElseIf (tw.Attack < 5) Then
                        ice(1) = ice(1) & "     "
                    End If

                End If
            Next

            du = MiscTools.JoinWithNewLine(du, ice(0))
            If (i < 5) Then
                du = MiscTools.JoinWithNewLine(du, ice(1))
            End If

        Next
    End Sub

    ''' <summary>
    ''' Builds a text report with one header line per region (id, name, difficulty Health, terrain),
    ''' then one line per stage tally for that region (resource id, name, count), and a blank line
    ''' between regions.
    ''' </summary>
    Public Sub BuildRegionReport()
        Dim kd As Collection = [Shared].Events.GetUnits
        Dim report As String = ""
        Dim bju As Collection = [Shared].Events.GetStages
        Dim paint As QuadTally

        Dim line As String

        Dim re As Integer

        For Each za As CharacterRecord In kd
            re = za.Id
            line = "ID" & re.ToString("00") & " " & za.Name & " 難易度" & za.Health & " 地形 " & [Shared].Catalog.GetTerrainLabel(za.Speed)
            report = MiscTools.JoinWithNewLine(report, line)
            For Each paint In bju
                If (paint.Value1 = za.Id) Then
                    report = MiscTools.JoinWithNewLine(report, "ID" & paint.Value2 & " " & [Shared].Stats.GetItemName(paint.Value2) & " " & paint.Value3)

                End If
            Next
            report += vbCrLf

        Next
    End Sub
    ''' <summary>
    ''' Logs each region's flags, then clears Snap for all of them, which re-arms the once-only
    ''' exploration award in ApplyExploration.
    ''' </summary>
    Public Sub ClearNotifications()
        For Each pa As PersistentSettings In records
            MiscTools.LogValues(pa.Offset, pa.AutoRepeat, pa.Snap, "", False, True)
            If (pa.Snap = True) Then
                pa.Snap = False

            End If
        Next

    End Sub

    ''' <summary>
    ''' Requirement kinds for GetAttributeText. GetPlotDetails pairs Fertility with skill Value3,
    ''' Moisture with Value4 and Prosperity with Value5.
    ''' </summary>
    Public Enum Attribute As Integer
        Fertility = 1
        Moisture = 2
        Prosperity = 3
    End Enum

End Class
