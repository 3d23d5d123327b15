''' <summary>
''' The area screen (エリア, Q): entering and leaving it, changing area, the map that
''' VillageState.Initialize makes, hovering a tile, deploying and moving a unit, the tile actions,
''' the exploration run with its battles, and the screen's keys, each through MapScreen's own
''' handlers as the mouse and the keyboard reach them.
''' </summary>
<Collection("game")>
Public Class AreaTests
    Private ReadOnly game As GameFixture
    Private closedResults As Integer

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
    End Sub

    ''' <summary>
    ''' Read afresh from the town's fArea field on every access, so the helpers always reach the
    ''' screen instance the town holds at that moment.
    ''' </summary>
    Private ReadOnly Property Area As MapScreen
        Get
            Return CType(GameFixture.Field(game.Town, "fArea"), MapScreen)
        End Get
    End Property

    ''' <summary>
    ''' Reads a private field of the area screen by name inside game.Get; the caller picks T, and a
    ''' wrong type fails in the CType rather than returning a default.
    ''' </summary>
    Private Function AreaField(Of T)(ByVal name As String) As T
        Return game.Get(Function() CType(GameFixture.Field(Area, name), T))
    End Function

    Private ReadOnly Property Flag As LabelTables.MapScale
        Get
            ' The town's ActionFlag reads Area while the area screen is open and District once it
            ' has closed, which is what the tests check after each key or click.
            Return game.Get(Function() CType(GameFixture.Field(game.Town, "ActionFlag"), LabelTables.MapScale))
        End Get
    End Property

    ''' <summary>
    ''' Every key, including those meant for the area screen, enters through the town's
    ''' HandleKeyDown, run through game.Run.
    ''' </summary>
    Private Sub Key(ByVal k As Keys)
        game.Run(Sub() game.Town.HandleKeyDown(New KeyEventArgs(k)))
    End Sub

    ''' <summary>Q in the town: the area screen opens on the current area.</summary>
    Private Sub OpenArea()
        ' The assertion makes a test stop at once if Q did not open the screen, instead of failing
        ' later on an unrelated check.
        Key(Keys.Q)
        Assert.Equal(LabelTables.MapScale.Area, Flag)
    End Sub

    Private Function Centre(ByVal tile As Integer) As Point
        ' tilePositions holds each tile's drawing position by tile number; 65 and 60 are added to
        ' reach the point the tests treat as the centre, so a tile at (100, 200) gives (165, 260).
        Dim p As Point = AreaField(Of Point())("tilePositions")(tile)
        Return New Point(p.X + 65, p.Y + 60)
    End Function

    Private Sub MouseOnMap(ByVal handler As String, ByVal button As MouseButtons, ByVal p As Point)
        ' Calls the named private mouse handler of the area screen directly, with a null sender
        ' and a single click at p, without real mouse input.
        game.Run(Sub() GameFixture.Invoke(Area, handler, Nothing, New MouseEventArgs(button, 1, p.X, p.Y, 0)))
    End Sub

    ''' <summary>
    ''' The mouse leaves the tiles and comes onto the given one, on the UI thread, so that the tile
    ''' is hovered anew even when it was the last one hovered.
    ''' </summary>
    Private Sub HoverNow(ByVal tile As Integer)
        ' Touches the screen directly, so every caller runs it inside game.Run, game.Get or a step
        ' given to RunClosingResults.
        Dim p As Point = Centre(tile)
        GameFixture.Invoke(Area, "Disp_MouseMove", Nothing, New MouseEventArgs(MouseButtons.None, 0, 0, 0, 0))
        GameFixture.Invoke(Area, "Disp_MouseMove", Nothing, New MouseEventArgs(MouseButtons.None, 0, p.X, p.Y, 0))
    End Sub

    Private Function Shown(ByVal name As String) As List(Of Integer)
        Dim l As New List(Of Integer)
        ' Collects the indices of the visible PictureBoxes in the named array; for moveIcons the
        ' index is the direction itself, which is why tests compare it with CInt of a Direction
        ' and index moveIcons by one.
        Dim icons = CType(GameFixture.Field(Area, name), PictureBox())
        For i As Integer = 0 To icons.Length - 1
            If icons(i).Visible Then l.Add(i)
        Next
        Return l
    End Function

    ''' <summary>The actions that the tile's icons offer when it is hovered.</summary>
    Private Function Actions(ByVal tile As Integer) As List(Of LabelTables.UnitAction)
        Return game.Get(Function()
                            HoverNow(tile)
                            ' actionIconTypes runs parallel to actionIcons: entry i is the
                            ' UnitAction of the i-th icon, so each visible index is translated
                            ' through it.
                            Dim types = CType(GameFixture.Field(Area, "actionIconTypes"), Integer())
                            Return Shown("actionIcons").ConvertAll(Function(i) CType(types(i), LabelTables.UnitAction))
                        End Function)
    End Function

    ''' <summary>The directions that the tile's move arrows offer when it is hovered.</summary>
    Private Function Arrows(ByVal tile As Integer) As List(Of Integer)
        ' Hover and read happen in the same Get call, so the arrows read belong to this tile's
        ' hover.
        Return game.Get(Function()
                            HoverNow(tile)
                            Return Shown("moveIcons")
                        End Function)
    End Function

    ''' <summary>
    ''' Runs a step, answering its dialogs with the labels given and closing each exploration's
    ''' result panel with 閉じる.
    ''' </summary>
    Private Function RunClosingResults(ByVal action As Action, ParamArray answers() As String) As Integer
        ' With no answers given, every dialog the step raises is answered はい.
        If answers.Length = 0 Then answers = {"はい"}
        ' The search screen is looked up once before the step, and the watcher keeps using that
        ' instance.
        Dim search = GameFixture.Field(Area, "fSearch")
        ' Each time the watcher runs and finds bMenuOpen set on the search screen, it adds one to
        ' closedResults and calls cmdMenu_Click; the whole step is wrapped in RunAnswering, whose
        ' result is returned unchanged.
        Return game.RunAnswering(Sub() game.RunLooking(action, 200, Sub()
                                                                        If CBool(GameFixture.Field(search, "bMenuOpen")) Then
                                                                            closedResults += 1
                                                                            GameFixture.Invoke(search, "cmdMenu_Click", Nothing, EventArgs.Empty)
                                                                        End If
                                                                    End Sub), answers)
    End Function

    ''' <summary>都市へ戻る, G and the report's 戻る, then Q: the next turn, back on the area screen.</summary>
    Private Sub NextTurn()
        ' Leaves the area screen through lbCity before G is pressed in the town.
        game.Run(Sub() GameFixture.Click(AreaField(Of Control)("lbCity")))
        game.RunAnswering(Sub() Key(Keys.G), "はい")
        ' After G the turn report fResult must be showing; its BackButton, answered はい, closes it,
        ' and OpenArea then reopens the area screen and checks the flag.
        Dim report = GameFixture.Field(game.Town, "fResult")
        Assert.True(game.Get(Function() CType(report, Control).Visible))
        game.RunAnswering(Sub() GameFixture.Click(CType(GameFixture.Field(report, "BackButton"), Control)), "はい")
        OpenArea()
    End Sub

    ''' <summary>The tile hovered and its icon for the action clicked.</summary>
    Private Function ClickAction(ByVal tile As Integer, ByVal action As LabelTables.UnitAction, ParamArray answers() As String) As Integer
        Return RunClosingResults(Sub()
                                     HoverNow(tile)
                                     ' Array.IndexOf finds the first icon slot whose type is the
                                     ' action; -1 means no icon slot has that type, and the
                                     ' assertion reports the action's name.
                                     Dim k As Integer = Array.IndexOf(CType(GameFixture.Field(Area, "actionIconTypes"), Integer()), CInt(action))
                                     Assert.True(k >= 0, action.ToString())
                                     ' The click goes to that icon's own handler, with the icon as
                                     ' sender and the point (15, 15) inside it.
                                     GameFixture.Invoke(Area, "ActionIcon_MouseClick", CType(GameFixture.Field(Area, "actionIcons"), PictureBox())(k), New MouseEventArgs(MouseButtons.Left, 1, 15, 15, 0))
                                 End Sub, answers)
    End Function

    Private Sub ClickCell(ByVal grid As GridBox, ByVal row As Integer)
        game.Run(Sub()
                     Dim lines = CType(GameFixture.Field(grid, "titleLine"), Integer())
                     ' Row y is the column-name height plus the row height times row, plus 2: with
                     ' colNameH 20 and itemH 18, row 0 is at y 22 and row 1 at y 40; x is 2 past
                     ' the first title line.
                     Dim y As Integer = CInt(GameFixture.Field(grid, "colNameH")) + CInt(GameFixture.Field(grid, "itemH")) * row + 2
                     Dim e As New MouseEventArgs(MouseButtons.Left, 1, lines(0) + 2, y, 0)
                     ' The move is sent before the click, at the same point, as real pointer input
                     ' would arrive.
                     GameFixture.Invoke(grid, "OnMouseMove", e)
                     GameFixture.Invoke(grid, "OnMouseClick", e)
                 End Sub)
    End Sub

    Private Function Ok(ByVal panel As Object) As Control
        Return CType(GameFixture.Field(panel, "OkButton"), Control)
    End Function

    ''' <summary>
    ''' A plot of the current area; tests change its fields directly inside game.Run.
    ''' </summary>
    Private Function Plot(ByVal tile As Integer) As PlayerStatus
        Return game.Get(Function() [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, tile))
    End Function

    ''' <summary>
    ''' With False this is the home city's tile, 18 in a new game; with True a city whose Stat21 is
    ''' 2 gives 0 instead, as the build test shows.
    ''' </summary>
    Private Function City() As Integer
        Return game.Get(Function() [Shared].Kingdom.FindFarmColumn([Shared].Kingdom.CurrentMapId, False))
    End Function

    ''' <summary>出陣 on the home city: the panel's first formation, 出陣する. Returns the unit.</summary>
    Private Function Deploy() As Integer
        ' Uses ClickAction's default, so every dialog of the deploy action is answered はい.
        ClickAction(City(), LabelTables.UnitAction.Deploy)
        Dim panel = GameFixture.Field(Area, "fStarting")
        Assert.True(game.Get(Function() CType(panel, Control).Visible))
        ' Row 0 of the panel's List is the first formation, and OK has to be enabled by that
        ' choice before it is clicked.
        ClickCell(CType(GameFixture.Field(panel, "List"), GridBox), 0)
        Assert.True(game.Get(Function() Ok(panel).Enabled))
        game.RunAnswering(Sub() GameFixture.Click(Ok(panel)), "はい")
        ' The unit is read back from the city plot's Stat12, which the tests also expect to be 0
        ' once no unit stands there.
        Return Plot(City()).Stat12
    End Function

    ''' <summary>A plains tile next to the city without forest, marsh or a spot such as a labyrinth (at least one is open in a new game).</summary>
    Private Function OpenPlainsNeighbour() As Integer
        ' Checked in the order up (−7), down (+7), left (−1), right (+1); for the city at 18 that
        ' is 11, 25, 17, 19, and the first open plains tile with Stat17 and Stat05 both 0 is
        ' taken.
        For Each t As Integer In {City() - 7, City() + 7, City() - 1, City() + 1}
            Dim p = Plot(t)
            If p.Flag14 AndAlso p.Stat07 = LabelTables.LandForm.Plains AndAlso p.Stat17 = 0 AndAlso p.Stat05 = 0 Then Return t
        Next
        ' None by chance: make the first neighbour so, as the generator may.
        game.Run(Sub()
                     ' Flag14 is left as it is; a new game has all four neighbours open, as the
                     ' map test checks, so tile 17 is open already.
                     Plot(City() - 1).Stat07 = LabelTables.LandForm.Plains
                     Plot(City() - 1).Stat17 = 0
                     Plot(City() - 1).Stat05 = 0
                 End Sub)
        Return City() - 1
    End Function

    ''' <summary>The unit stands on the tile with its action points refilled, as at a turn's start.</summary>
    Private Sub PutUnit(ByVal unit As Integer, ByVal tile As Integer)
        game.Run(Sub()
                     ' The city's level is cleared to 0 before the unit's tile is set, so the unit
                     ' is not recorded on both tiles.
                     [Shared].Kingdom.SetPlotLevel([Shared].Kingdom.CurrentMapId, City(), 0)
                     [Shared].Kingdom.SetPlotLevel([Shared].Kingdom.CurrentMapId, tile, unit)
                     Dim u = [Shared].Military.FindUnit(unit)
                     ' Copying Channel8 into Channel4 matches what the turn test shows a new turn
                     ' doing.
                     u.Channel4 = u.Channel8
                 End Sub)
    End Sub

    <Fact>
    Public Sub QOpensTheHomeAreaAndARightClickOrTheCityButtonGoesBack()
        game.NewGame()
        OpenArea()
        ' The home area is 20, which later tests assume throughout.
        Assert.Equal(20, [Shared].Kingdom.CurrentMapId)
        Assert.True(game.Get(Function() AreaField(Of PictureBox)("Disp").Visible))

        ' A right-button release anywhere on the map closes the screen and hides Disp.
        MouseOnMap("Disp_MouseUp", MouseButtons.Right, New Point(600, 400))
        Assert.Equal(LabelTables.MapScale.District, Flag)
        Assert.False(game.Get(Function() AreaField(Of PictureBox)("Disp").Visible))

        ' The town's right click also opens it; 都市へ戻る closes it.
        game.Run(Sub() GameFixture.Invoke(game.Town, "Disp_MouseDown", Nothing, New MouseEventArgs(MouseButtons.Right, 1, 600, 400, 0)))
        Assert.Equal(LabelTables.MapScale.Area, Flag)
        game.Run(Sub() GameFixture.Click(AreaField(Of Control)("lbCity")))
        Assert.Equal(LabelTables.MapScale.District, Flag)
    End Sub

    <Fact>
    Public Sub TheMiniMapAndADragGoOnlyToAnAreaThatHasBeenFound()
        game.NewGame()
        OpenArea()
        Dim board = AreaField(Of BoardView)("cMap")
        Dim disp = AreaField(Of PictureBox)("Disp")
        ' The mini-map's cell for area 21 (row 4, column 3) and for area 14 (row 3, column 2).
        Dim clickCell = Sub(area As Integer)
                            ' Cell for area a: x = 10 + ((a − 1) Mod 6) × 40 + 5 and y = 45 + ((a
                            ' − 1) \ 6) × 20 + 5, so area 21 gives (95, 110), area 14 gives (55,
                            ' 90) and area 20 gives (55, 110).
                            Dim e As New MouseEventArgs(MouseButtons.Left, 1, 10 + ((area - 1) Mod 6) * 40 + 5, 45 + ((area - 1) \ 6) * 20 + 5, 0)
                            game.Run(Sub()
                                         ' Move then click, both with Disp as sender, so the board
                                         ' knows the cell under the pointer when the click
                                         ' arrives.
                                         GameFixture.Invoke(board, "pbMap_MouseMove", disp, e)
                                         GameFixture.Invoke(board, "pbMap_MouseClick", disp, e)
                                     End Sub)
                        End Sub
        Dim drag = Sub(dx As Integer, dy As Integer)
                       ' A drag is a left press at (600, 400) and a release moved by (dx, dy); the
                       ' checks below show that −100 in x leads from 20 to 21 and +100 back, so
                       ' dragging left goes east.
                       MouseOnMap("Disp_MouseDown", MouseButtons.Left, New Point(600, 400))
                       MouseOnMap("Disp_MouseUp", MouseButtons.Left, New Point(600 + dx, 400 + dy))
                   End Sub

        ' Nothing found beyond the home area yet: neither way leaves it.
        clickCell(21)
        drag(-100, 0)
        Assert.Equal(20, [Shared].Kingdom.CurrentMapId)

        ' Once the east area has been found (as exploring the road tile does), both go there.
        game.Run(Sub() [Shared].Kingdom.MarkSurveyed(21))
        ' Once 21 is surveyed, the same click that did nothing before now changes the current
        ' area.
        clickCell(21)
        Assert.Equal(21, [Shared].Kingdom.CurrentMapId)
        drag(100, 0)
        Assert.Equal(20, [Shared].Kingdom.CurrentMapId)
        drag(-100, 0)
        Assert.Equal(21, [Shared].Kingdom.CurrentMapId)
        ' A short drag is no swipe; the unfound north area stays closed.
        drag(10, 0)
        Assert.Equal(21, [Shared].Kingdom.CurrentMapId)
        ' Back on 20 by the mini-map, then a drag down and a click on 14 both aim at the north
        ' area, which is still unfound, so the area stays 20.
        clickCell(20)
        drag(0, 100)
        clickCell(14)
        Assert.Equal(20, [Shared].Kingdom.CurrentMapId)
    End Sub

    <Fact>
    Public Sub TheNewMapHasTheHomeCityItsOpenNeighboursTheLabyrinthsTheResourcesAndTheRoads()
        game.NewGame()
        ' Tiles per area are ReadCounter2 times ReadCounter3, 35 here; tile t lies at column ((t −
        ' 1) Mod 7) + 1 and row ((t − 1) \ 7) + 1.
        Dim tiles As Integer = [Shared].Events.ReadCounter2() * [Shared].Events.ReadCounter3()
        Assert.Equal(35, tiles)
        Dim cityTile As Integer = City()
        ' The city is the middle tile of the home area (column 4, row 3), explored, with its four neighbours open.
        Assert.Equal(18, cityTile)
        Assert.Equal(100, Plot(cityTile).Stat04)
        ' 11 and 25 lie above and below the city, 17 and 19 to its left and right.
        For Each t As Integer In {11, 17, 19, 25}
            Assert.True(Plot(t).Flag14, "tile " & t)
        Next
        ' Tile 1, the top-left corner, is not open at the start.
        Assert.False(Plot(1).Flag14)

        For Each area As CharacterRecord In [Shared].Events.GetUnits()
            ' Each area of part 1 has its cell on the 6 by 5 mini-map and a full set of tiles.
            Assert.Equal(area.Id, (area.Attack - 1) * 6 + area.Defense)
            ' All 35 plots looked up for the area must carry its id in Stat02.
            Assert.Equal(tiles, game.Get(Function() Enumerable.Range(1, tiles).Count(Function(t) [Shared].Kingdom.FindPlot(area.Id, t).Stat02 = area.Id)))
            ' Only the home area 20 starts surveyed; every other area starts unfound.
            Assert.Equal(area.Id = 20, [Shared].Kingdom.IsSurveyed(area.Id))
            ' Its labyrinths (part 2) stand on labyrinth tiles of that area.
            For Each site As SextetNamedRecord In [Shared].Events.GetTerrains()
                If site.Value3 = area.Id Then
                    ' Exactly one labyrinth tile of the area must map through FindMemberId, with
                    ' the plot's Stat16 and Stat15, to the site's Value1.
                    Dim found As Integer = game.Get(Function() Enumerable.Range(1, tiles).Count(Function(t)
                                                                                                      Dim p = [Shared].Kingdom.FindPlot(area.Id, t)
                                                                                                      Return p.Stat05 = LabelTables.MapSpotType.Labyrinth AndAlso [Shared].Military.FindMemberId(area.Id, p.Stat16, p.Stat15) = site.Value1
                                                                                                  End Function))
                    Assert.Equal(1, found)
                End If
            Next
        Next
        ' Part 33: salt (64) on every plains tile of the home area without forest, marsh or a site.
        Assert.Equal(game.Get(Function() Enumerable.Range(1, tiles).Count(Function(t) [Shared].Kingdom.FindPlot(20, t).Stat07 = LabelTables.LandForm.Plains AndAlso [Shared].Kingdom.FindPlot(20, t).Stat17 = 0 AndAlso [Shared].Kingdom.FindPlot(20, t).Stat05 = 0)),
                     game.Get(Function() Enumerable.Range(1, tiles).Count(Function(t) [Shared].Kingdom.FindPlot(20, t).Stat08 = 64)))
        ' Part 23: each road joins two neighbouring areas and meets an edge tile on both sides.
        For Each road As PairRecord In [Shared].Events.GetCosts()
            Dim x, y As Integer
            ' GetRoadDirection fills x and y by reference for the road from Value1 to Value2; both
            ' must be positive for every road.
            [Shared].Kingdom.GetRoadDirection(road.Value1, road.Value2, x, y)
            Assert.True(x > 0 AndAlso y > 0, road.Value1 & "-" & road.Value2)
        Next
        ' A road's tile on an area's west or east edge (column 1 or 7) leads on to the area beyond.
        Dim across As Integer = 0
        For Each road As PairRecord In [Shared].Events.GetCosts()
            ' Each road is checked from both ends, so a road can count twice when both of its ends
            ' lie on west or east edges.
            For Each ends In {Tuple.Create(road.Value1, road.Value2), Tuple.Create(road.Value2, road.Value1)}
                Dim x, y As Integer
                [Shared].Kingdom.GetRoadDirection(ends.Item1, ends.Item2, x, y)
                If x = 1 OrElse x = 7 Then
                    ' The edge tile is (y − 1) × 7 + x, so x 7 and y 3 give tile 21, and
                    ' FindMoveTarget from that tile must lead to the road's other end.
                    Assert.Equal(ends.Item2, game.Get(Function() [Shared].Kingdom.FindMoveTarget(ends.Item1, (y - 1) * 7 + x)))
                    across += 1
                End If
            Next
        Next
        ' Across all roads and both directions, exactly two ends lie on a west or east edge.
        Assert.Equal(2, across)
    End Sub

    <Fact>
    Public Sub HoveringTheCityOffersItsActionsAndAUnitsTileShowsItsTipAndMoveArrows()
        game.NewGame()
        OpenArea()
        ' The array comparison depends on order: the city offers Bombard and then Deploy, and
        ' nothing else.
        Assert.Equal({LabelTables.UnitAction.Bombard, LabelTables.UnitAction.Deploy}, Actions(City()).ToArray())
        Assert.Empty(Arrows(City()))
        Assert.False(game.Get(Function() AreaField(Of PictureBox)("pbUnitTips").Visible))

        Deploy()
        OpenPlainsNeighbour()
        ' Everything is read within one Get call, so the tip, the icons and the arrows all belong
        ' to the same hover.
        Dim seen = game.Get(Function()
                                 HoverNow(City())
                                 Dim tip As Boolean = CType(GameFixture.Field(Area, "pbUnitTips"), PictureBox).Visible
                                 Dim types = CType(GameFixture.Field(Area, "actionIconTypes"), Integer())
                                 Dim acts = Shown("actionIcons").ConvertAll(Function(i) CType(types(i), LabelTables.UnitAction))
                                 Dim arrows As Integer = Shown("moveIcons").Count
                                 ' A gap between tiles clears the hover.
                                 Dim p As Point = Centre(City())
                                 ' 70 pixels right of the city's centre falls outside any tile,
                                 ' and the action icons read afterwards must all be hidden.
                                 GameFixture.Invoke(Area, "Disp_MouseMove", Nothing, New MouseEventArgs(MouseButtons.None, 0, p.X + 70, p.Y, 0))
                                 Return Tuple.Create(tip, acts, arrows, Shown("actionIcons").Count)
                             End Function)
        Assert.True(seen.Item1)
        Assert.Contains(LabelTables.UnitAction.Rest, seen.Item2)
        Assert.Contains(LabelTables.UnitAction.Return, seen.Item2)
        Assert.True(seen.Item3 > 0)
        Assert.Equal(0, seen.Item4)
    End Sub

    <Fact>
    Public Sub DeployingPutsAUnitOnTheCityForItsFeeItsFoodAndAnOrder()
        game.NewGame()
        OpenArea()
        ' Funds and food are noted before deploying; the unit costs the formation's ScoreValue11
        ' in funds and the unit's Channel9 in food.
        Dim funds As Integer = [Shared].Player.Funds
        Dim food As Integer = [Shared].Player.Food
        Dim unit As Integer = Deploy()
        Assert.True(unit > 0)
        Dim u As SettingsRecord = [Shared].Military.FindUnit(unit)
        ' FindWeapon on the unit's Channel1 gives the formation record, whose ScoreValue2 is the
        ' number of members deployed.
        Dim person As NamedScoreRecord = [Shared].Events.FindWeapon(u.Channel1)
        Assert.Equal(funds - person.ScoreValue11, [Shared].Player.Funds)
        Assert.Equal(food - u.Channel9, [Shared].Player.Food)
        ' After the deploy HasSpareOrders is false.
        Assert.False([Shared].Player.HasSpareOrders())
        Assert.Equal(person.ScoreValue2, [Shared].Military.GetUnitsByGroup(unit).Count)
        Assert.Equal(LabelTables.ActionState.Unacted, [Shared].Military.GetUnitState(unit))

        ' Every unit slot taken (1 at the start): with a sheet again, a second unit is refused
        ' (the wording is empty in this build) and nothing is spent.
        PutUnit(unit, OpenPlainsNeighbour())
        game.Run(Sub() [Shared].Player.Tourists = 0)
        funds = [Shared].Player.Funds
        ' The refusal raises one dialog, answered はい, and the formation panel never opens.
        Assert.Equal(1, ClickAction(City(), LabelTables.UnitAction.Deploy, "はい"))
        Assert.False(game.Get(Function() CType(GameFixture.Field(Area, "fStarting"), Control).Visible))
        Assert.Equal(funds, [Shared].Player.Funds)
        Assert.Equal(1, [Shared].Military.CountActiveUnits())
    End Sub

    <Fact>
    Public Sub ATreasureCombosFormationBonusIsAddedOnceToARecruitsAttack()
        game.NewGame()
        Dim combo As NamedTripleRecord = [Shared].Events.FindBonus(1)
        ' The combo record's text is kept so the Finally block can restore it whatever the test
        ' does.
        Dim original As String = combo.FirstValue & "," & combo.Label & "," & combo.SecondValue & "," & combo.ThirdValue
        ' The person is the ScoreValue1 of the first record in GetArmors.
        Dim person As Integer = [Shared].Events.GetArmors().Cast(Of NamedScoreRecord)().First().ScoreValue1
        ' The attack (stat 0) of an equipment that CreateEquipment makes, from the same random draws each time.
        Dim attack As Func(Of Integer) = Function() game.Get(Function()
                                                                  ' MiscTools.r is replaced by New Random(1) before
                                                                  ' every CreateEquipment call, so both calls draw the
                                                                  ' same numbers and differ only by the bonus.
                                                                  GetType(MiscTools).GetField("r", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, New Random(1))
                                                                  GameFixture.Invoke([Shared].Military, "CreateEquipment", person, 99, 1)
                                                                  Dim made = CType(GameFixture.Field([Shared].Military, "equipments"), Collection)
                                                                  ' A VB Collection is 1-based, so made(made.Count) is
                                                                  ' the equipment just added; its entry 0 is the
                                                                  ' attack.
                                                                  Return CType(made(made.Count), ExtendedRecord)(0)
                                                              End Function)
        Try
            ' The person's line above level 0, and the combo made one of formation attack.
            game.Run(Sub()
                         ' The person's line, keyed "ID" and the person, is raised to Counter2 5
                         ' so the formation bonus can apply.
                         CType(GameFixture.Field([Shared].Military, "lines"), Collection)("ID" & person).Counter2 = 5
                         ' The record is reloaded with its third field set to FormationAttackUp,
                         ' keeping its first, label and fourth fields.
                         combo.LoadRecord(combo.FirstValue & "," & combo.Label & "," & CInt(LabelTables.PolicyBonus.FormationAttackUp) & "," & combo.ThirdValue)
                     End Sub)
            Dim without As Integer = attack()
            game.Run(Sub()
                         For Each t As NamedPairRecord In [Shared].Events.GetEffects()
                             ' Collects each treasure whose SecondValue is the combo's FirstValue,
                             ' completing the combo.
                             If t.SecondValue = combo.FirstValue Then [Shared].Military.CollectTreasure(t.FirstValue)
                         Next
                     End Sub)
            ' The attack rises by exactly the combo's ThirdValue, once.
            Assert.Equal(without + combo.ThirdValue, attack())
        Finally
            ' Later tests in the shared fixture then see the record as it was.
            game.Run(Sub() combo.LoadRecord(original))
        End Try
    End Sub

    <Fact>
    Public Sub ACityStillBeingBuiltIsNotTakenAsAnIdleOne()
        game.NewGame()
        Dim home As Integer = [Shared].Kingdom.CurrentMapId
        ' Stat21 2 is also what a newly built farm gets, as the improvement test shows.
        game.Run(Sub() Plot(City()).Stat21 = 2)
        Assert.Equal(0, game.Get(Function() [Shared].Kingdom.FindFarmColumn(home, True)))
        Assert.Equal(18, City())
    End Sub

    <Fact>
    Public Sub MovingSpendsTheTilesCostAndAClosedTileGetsNoArrow()
        game.NewGame()
        OpenArea()
        Dim unit As Integer = Deploy()
        Dim target As Integer = OpenPlainsNeighbour()
        ' The direction follows OpenPlainsNeighbour's offsets: −1 is Left, +1 Right, −7 Up and
        ' anything else (+7) Down.
        Dim dir As LabelTables.Direction = If(target = City() - 1, LabelTables.Direction.Left, If(target = City() + 1, LabelTables.Direction.Right, If(target = City() - 7, LabelTables.Direction.Up, LabelTables.Direction.Down)))
        ' The cost is taken before the move, from the target's LandForm and its Stat04.
        Dim cost As Integer = [Shared].Kingdom.GetBuildCost(CType(Plot(target).Stat07, LabelTables.LandForm), 0, Plot(target).Stat04)

        ' Closed, the tile gets no arrow.
        game.Run(Sub() Plot(target).Flag14 = False)
        Assert.DoesNotContain(CInt(dir), Arrows(City()))
        game.Run(Sub() Plot(target).Flag14 = True)
        Assert.Contains(CInt(dir), Arrows(City()))

        ' The unit's points before the move; afterwards they must have dropped by exactly the
        ' cost.
        Dim points As Integer = [Shared].Military.FindUnit(unit).Channel4
        game.RunAnswering(Sub()
                              HoverNow(City())
                              ' The move icon is indexed by the direction, the same index the
                              ' arrows list returns.
                              GameFixture.Invoke(Area, "MoveIcon_MouseClick", CType(GameFixture.Field(Area, "moveIcons"), PictureBox())(dir), New MouseEventArgs(MouseButtons.Left, 1, 15, 15, 0))
                          End Sub, "はい")
        Assert.Equal(unit, Plot(target).Stat12)
        ' The city plot's Stat12 returns to 0 once the unit has moved off.
        Assert.Equal(0, Plot(City()).Stat12)
        Assert.Equal(points - cost, [Shared].Military.FindUnit(unit).Channel4)
    End Sub

    <Fact>
    Public Sub RestAndReturnChangeTheUnitAndTheNextTurnBringsItsResourcesHome()
        game.NewGame()
        OpenArea()
        Dim unit As Integer = Deploy()
        ' The Rest action's dialog is answered はい, and the unit's state becomes Rest.
        ClickAction(City(), LabelTables.UnitAction.Rest, "はい")
        Assert.Equal(LabelTables.ActionState.Rest, [Shared].Military.GetUnitState(unit))

        ' A new turn (G in the town, its report closed): the unit acts again with its points refilled.
        game.Run(Sub() [Shared].Military.FindUnit(unit).Channel4 = 0)
        NextTurn()
        Assert.Equal(LabelTables.ActionState.Unacted, [Shared].Military.GetUnitState(unit))
        Assert.Equal([Shared].Military.FindUnit(unit).Channel8, [Shared].Military.FindUnit(unit).Channel4)
        ' 30 put in Channel16 is what ApplyTurnEnd later adds to materials once the unit has
        ' returned.
        game.Run(Sub() [Shared].Military.FindUnit(unit).Channel16 = 30)
        ClickAction(City(), LabelTables.UnitAction.Return, "はい")
        Assert.Equal(0, Plot(City()).Stat12)
        Assert.Equal(LabelTables.ActionState.Return, [Shared].Military.GetUnitState(unit))
        Dim materials As Integer = [Shared].Player.Materials
        ' ApplyTurnEnd runs with an empty Collection; afterwards no unit is active and materials
        ' are up by 30.
        game.Run(Sub() [Shared].Military.ApplyTurnEnd(New Collection))
        Assert.Equal(0, [Shared].Military.CountActiveUnits())
        Assert.Equal(materials + 30, [Shared].Player.Materials)
    End Sub

    <Fact>
    Public Sub ImprovingBuildsAFarmForItsResourcesAndIsRefusedWithoutThem()
        game.NewGame()
        OpenArea()
        Dim tile As Integer = OpenPlainsNeighbour()
        ' Stat04 60 on the tile, with no resources yet.
        game.Run(Sub() Plot(tile).Stat04 = 60)
        ClickAction(tile, LabelTables.UnitAction.Construct)
        Dim panel = GameFixture.Field(Area, "fImprovement")
        Dim grid = CType(GameFixture.Field(panel, "List"), GridBox)
        Assert.Equal("農場", game.Get(Function() grid.GetCellByHeader(0, "改善")))

        ' No resources: the farm's row cannot be confirmed.
        ClickCell(grid, 0)
        Assert.False(game.Get(Function() Ok(panel).Enabled))

        ' With materials 70, the confirmed farm leaves 20, so the farm takes 50 here.
        game.Run(Sub() [Shared].Player.Materials = 70)
        ClickCell(grid, 0)
        ClickCell(grid, 0)
        Assert.True(game.Get(Function() Ok(panel).Enabled))
        game.RunAnswering(Sub() GameFixture.Click(Ok(panel)), "はい")
        Assert.Equal(LabelTables.MapSpotType.Farm, CType(Plot(tile).Stat05, LabelTables.MapSpotType))
        ' A new farm gets Stat21 2, the same value that keeps a city from being taken as idle.
        Assert.Equal(2, Plot(tile).Stat21)
        Assert.Equal(20, [Shared].Player.Materials)
    End Sub

    <Fact>
    Public Sub DemolishingAFinishedFarmClearsTheTileAndSpendsAnOrder()
        game.NewGame()
        OpenArea()
        Dim tile As Integer = OpenPlainsNeighbour()
        game.Run(Sub()
                     Plot(tile).Stat04 = 100
                     Plot(tile).Stat05 = LabelTables.MapSpotType.Farm
                 End Sub)
        ' One dialog is answered; the farm is removed, leaving Stat05 0, and the order is used up.
        Assert.Equal(1, ClickAction(tile, LabelTables.UnitAction.Dismantle, "はい"))
        Assert.Equal(0, Plot(tile).Stat05)
        Assert.False([Shared].Player.HasSpareOrders())

        ' Without an order the next one is refused with its message.
        game.Run(Sub() Plot(tile).Stat05 = LabelTables.MapSpotType.Farm)
        Assert.Equal(1, ClickAction(tile, LabelTables.UnitAction.Dismantle, "はい"))
        Assert.Equal(LabelTables.MapSpotType.Farm, CType(Plot(tile).Stat05, LabelTables.MapSpotType))
    End Sub

    ''' <summary>A finished farm on an open, explored plains tile next to the city.</summary>
    Private Function Farm() As Integer
        Dim tile As Integer = OpenPlainsNeighbour()
        game.Run(Sub()
                     Plot(tile).Stat04 = 100
                     Plot(tile).Stat05 = LabelTables.MapSpotType.Farm
                 End Sub)
        Return tile
    End Function

    <Fact>
    Public Sub ProducingGivesANewFarmItsCropForAnOrder()
        game.NewGame()
        OpenArea()
        Dim tile As Integer = Farm()
        ' Modify on a farm opens the product panel, whose first row is 小麦.
        ClickAction(tile, LabelTables.UnitAction.Modify)
        Dim panel = GameFixture.Field(Area, "fProduct")
        Dim grid = CType(GameFixture.Field(panel, "List"), GridBox)
        Assert.Equal("小麦", game.Get(Function() grid.GetCellByHeader(0, "商品")))
        ClickCell(grid, 0)
        game.RunAnswering(Sub() GameFixture.Click(Ok(panel)), "はい")
        ' After confirming, Stat23 is 1 and Stat22 takes FindSkill(1).Value2.
        Assert.Equal(1, Plot(tile).Stat23)
        Assert.Equal([Shared].Events.FindSkill(1).Value2, Plot(tile).Stat22)
        Assert.False([Shared].Player.HasSpareOrders())
    End Sub

    <Fact>
    Public Sub RepairingIsRefusedWithoutItsCostAndMendsTheImprovementWithIt()
        game.NewGame()
        OpenArea()
        Dim tile As Integer = Farm()
        game.Run(Sub()
                     ' Stat19 3 needs repair; with funds 0 the repair is refused and Stat19 stays
                     ' 3.
                     Plot(tile).Stat19 = 3
                     [Shared].Player.Funds = 0
                 End Sub)
        Assert.Equal(1, ClickAction(tile, LabelTables.UnitAction.Repair, "はい"))
        Assert.Equal(3, Plot(tile).Stat19)

        game.Run(Sub()
                     ' With 5000 funds and 500 materials the repair goes through, Stat19 falls to
                     ' 0 and at least one of the two goes down.
                     [Shared].Player.Funds = 5000
                     [Shared].Player.Materials = 500
                 End Sub)
        Assert.Equal(1, ClickAction(tile, LabelTables.UnitAction.Repair, "はい"))
        Assert.Equal(0, Plot(tile).Stat19)
        Assert.True([Shared].Player.Funds < 5000 OrElse [Shared].Player.Materials < 500)
    End Sub

    <Fact>
    Public Sub AContractBindsTheFarmAndDemolishingThenCancelsIt()
        game.NewGame()
        OpenArea()
        Dim tile As Integer = Farm()
        game.Run(Sub()
                     ' A farm's contract sells the resource that its tile holds to a city that knows the town.
                     Plot(tile).Stat08 = 64
                     For Each c As ElevenPartRecord In [Shared].Events.GetEvents()
                         [Shared].Player.BoostCityScore(c.Value1, 10)
                     Next
                     ' Five orders, so the contract is not refused for lack of one.
                     [Shared].Player.Orders = 5
                 End Sub)
        ClickAction(tile, LabelTables.UnitAction.Contract)
        Dim panel = GameFixture.Field(Area, "fContract")
        Assert.True(game.Get(Function() CType(panel, Control).Visible))
        ClickCell(CType(GameFixture.Field(panel, "List"), GridBox), 0)
        Dim used As Integer = [Shared].Player.Tourists
        game.RunAnswering(Sub() GameFixture.Click(Ok(panel)), "はい")
        ' The contract is looked up in Stats by the tile plot's Stat01.
        Dim id As Integer = Plot(tile).Stat01
        Assert.True([Shared].Stats.HasTask(id))
        ' One order sheet for the contract.
        Assert.Equal(used + 1, [Shared].Player.Tourists)

        ' Under contract the tile is not demolished: 解体 releases the contract instead.
        Assert.Equal(1, ClickAction(tile, LabelTables.UnitAction.Dismantle, "はい"))
        Assert.False([Shared].Stats.HasTask(id))
        Assert.Equal(LabelTables.MapSpotType.Farm, CType(Plot(tile).Stat05, LabelTables.MapSpotType))
    End Sub

    <Fact>
    Public Sub AContractedSaltMineDeliversItsSaltUntilTheSaltGoodsAreDeveloped()
        game.NewGame()
        OpenArea()
        ' The first tile of area 20 holding salt (Stat08 64), found from tile 1 upwards.
        Dim tile As Integer = game.Get(Function() Enumerable.Range(1, 35).First(Function(t) [Shared].Kingdom.FindPlot(20, t).Stat08 = 64))
        Dim income As Func(Of Integer) = Function() game.Get(Function()
                                                                  ' RecalculateIncome must run before Income is read,
                                                                  ' or the change to the plot would not show.
                                                                  [Shared].Kingdom.RecalculateIncome()
                                                                  Return [Shared].Kingdom.Income
                                                              End Function)
        Dim food As Integer = income()
        Dim yield As Integer = game.Get(Function() [Shared].Kingdom.GetTotalYield())
        game.Run(Sub()
                     ' A finished mine on the salt, staffed by one farmer, and a city that knows the town.
                     Plot(tile).Flag14 = True
                     Plot(tile).Stat04 = 100
                     Plot(tile).Stat05 = LabelTables.MapSpotType.Mine
                     ' A farmer citizen is tied to the mine through ValueD, set to the plot's
                     ' Stat01.
                     [Shared].Satisfaction.AssignCitizenId(New QuadCounter([Shared].TrialTitle) With {.ValueB = LabelTables.Occupation.Farmer, .ValueD = Plot(tile).Stat01})
                     [Shared].Player.BoostCityScore(1, 10)
                 End Sub)
        ' The salt's food (part 8) counts in the town's income and in the areas' yield.
        Dim salt As Integer = [Shared].Events.FindScenario(64).Value4
        Assert.Equal(food + salt, income())
        Assert.Equal(yield + salt, game.Get(Function() [Shared].Kingdom.GetTotalYield()))
        ClickAction(tile, LabelTables.UnitAction.Contract)
        Dim panel = GameFixture.Field(Area, "fContract")
        ClickCell(CType(GameFixture.Field(panel, "List"), GridBox), 0)
        game.RunAnswering(Sub() GameFixture.Click(Ok(panel)), "はい")
        Assert.True([Shared].Stats.HasTask(Plot(tile).Stat01))

        ' Each turn's produce goes to the contract as a trade; four trades of salt develop its goods.
        For i As Integer = 1 To 4
            Assert.False([Shared].Stats.IsAvailable(100))
            game.Run(Sub()
                         ' Each loop is one turn, ProcessTurn and then ProcessEndOfDay; after turn
                         ' i the salt count GetCount(64) is i, and goods 100 stay unavailable
                         ' until the fourth.
                         [Shared].Kingdom.ProcessTurn(New Collection)
                         [Shared].Stats.ProcessEndOfDay(New Collection)
                     End Sub)
            Assert.Equal(i, [Shared].Stats.GetCount(64))
        Next
        Assert.True([Shared].Stats.IsAvailable(100))
        Assert.True([Shared].Stats.IsAvailable(108))
    End Sub

    <Fact>
    Public Sub ACannonDeployedOnTheCityFiresAtATileAndLowersItsEncounters()
        game.NewGame()
        OpenArea()
        game.Run(Sub()
                     ' One item of stock 40 and five orders let the Bombard panel offer a cannon.
                     [Shared].Stats.AddStock(40, 1)
                     [Shared].Player.Orders = 5
                 End Sub)
        ClickAction(City(), LabelTables.UnitAction.Bombard)
        Dim panel = GameFixture.Field(Area, "fEquipCannon")
        Dim grid = CType(GameFixture.Field(panel, "List"), GridBox)
        Assert.Equal("青銅砲", game.Get(Function() grid.GetCellByHeader(0, "大砲")))
        ClickCell(grid, 0)
        game.RunAnswering(Sub() GameFixture.Click(Ok(panel)), "はい")
        ' After equipping, area 20 has a job and the stock of 40 is spent.
        Assert.True([Shared].Kingdom.HasJob(20))
        Assert.Equal(0, [Shared].Stats.GetStock(40))

        Dim tile As Integer = OpenPlainsNeighbour()
        Dim before As Integer = [Shared].Kingdom.GetRemainingCapacity(20, tile)
        ClickAction(tile, LabelTables.UnitAction.Bombard)
        Assert.True(Plot(tile).Stat24 > 0)
        ' The capacity must fall, unless it was already 0.
        Assert.True([Shared].Kingdom.GetRemainingCapacity(20, tile) < before OrElse before = 0)
    End Sub

    <Fact>
    Public Sub TheCannonPanelSaysWhenThereIsNoCannon()
        game.NewGame()
        OpenArea()
        ClickAction(City(), LabelTables.UnitAction.Bombard)
        ' Counts white pixels in the panel's strip at (20, 60), 300 by 20; any white there means a
        ' line of text was drawn.
        Assert.True(game.Get(Function() GameFixture.WhitePixels(GameFixture.Field(Area, "fEquipCannon"), New Rectangle(20, 60, 300, 20))) > 0)
    End Sub

    <Fact>
    Public Sub ExploringALabyrinthRunsInItAndAddsToItsDepth()
        game.NewGame()
        OpenArea()
        Dim unit As Integer = Deploy()
        ' The first labyrinth tile of area 20, opened and set to Stat04 20 before the unit is put
        ' on it.
        Dim tile As Integer = game.Get(Function() Enumerable.Range(1, 35).First(Function(t) [Shared].Kingdom.FindPlot(20, t).Stat05 = LabelTables.MapSpotType.Labyrinth))
        game.Run(Sub()
                     Plot(tile).Flag14 = True
                     Plot(tile).Stat04 = 20
                 End Sub)
        PutUnit(unit, tile)
        Dim site As Integer = [Shared].Military.FindMemberId(20, Plot(tile).Stat16, Plot(tile).Stat15)
        ' The labyrinth of the home area is site 9.
        Assert.Equal(9, site)
        Dim depth As Integer = [Shared].Military.GetMemberFatigue(site)
        Dim points As Integer = [Shared].Military.FindUnit(unit).Channel4
        Assert.Contains(LabelTables.UnitAction.Expedition, Actions(tile))
        ' 変更 on a labyrinth asks for its horse-capture policy (left as it was with いいえ).
        Assert.Equal(1, ClickAction(tile, LabelTables.UnitAction.Modify, "いいえ"))
        Assert.Equal(LabelTables.CapturePolicy.CaptureWhenFull, [Shared].Military.GetMemberKind(site))
        closedResults = 0
        ClickAction(tile, LabelTables.UnitAction.Expedition, "はい")
        Assert.Equal(1, closedResults)
        ' The checks run only if the unit is still on the tile, since the run's battles may wipe
        ' it out.
        If Plot(tile).Stat12 = unit Then
            ' Alive: two depth a step went to the labyrinth, and the expedition's points were spent.
            Assert.True([Shared].Military.GetMemberFatigue(site) > depth OrElse [Shared].Military.GetMemberInjury(site) > 0)
            ' The points spent equal CalcSkillPower for Expedition with 0, 0 and the tile's 20.
            Assert.Equal(points - [Shared].Military.CalcSkillPower(LabelTables.UnitAction.Expedition, 0, 0, 20), [Shared].Military.FindUnit(unit).Channel4)
        End If
    End Sub

    <Fact>
    Public Sub LoggingIsRefusedWithoutItsFeeAndPaysItWithOne()
        game.NewGame()
        OpenArea()
        Dim tile As Integer = OpenPlainsNeighbour()
        game.Run(Sub()
                     Plot(tile).Stat04 = 100
                     Plot(tile).Stat17 = LabelTables.Habitat.Forest
                     [Shared].Player.Funds = 0
                 End Sub)
        ' With funds 0 logging is refused, and the forest stays.
        Assert.Equal(1, ClickAction(tile, LabelTables.UnitAction.Logging, "はい"))
        Assert.Equal(CInt(LabelTables.Habitat.Forest), Plot(tile).Stat17)

        game.Run(Sub() [Shared].Player.Funds = 5000)
        ' The fee is read before logging, from GetCompletionCost of the tile.
        Dim fee As Integer = [Shared].Kingdom.GetCompletionCost([Shared].Kingdom.CurrentMapId, tile)
        Assert.Equal(1, ClickAction(tile, LabelTables.UnitAction.Logging, "はい"))
        Assert.Equal(5000 - fee, [Shared].Player.Funds)
        Assert.NotEqual(CInt(LabelTables.Habitat.Forest), Plot(tile).Stat17)
    End Sub

    <Fact>
    Public Sub ExploringSpendsItsPointsAndFoodAndRaisesTheTile()
        game.NewGame()
        OpenArea()
        Dim unit As Integer = Deploy()
        Dim tile As Integer = OpenPlainsNeighbour()
        PutUnit(unit, tile)
        Dim u As SettingsRecord = [Shared].Military.FindUnit(unit)
        Dim points As Integer = u.Channel4
        Dim explored As Integer = [Shared].Military.GetParameter(LabelTables.StatKey.ExploreCount)
        Assert.Contains(LabelTables.UnitAction.Explore, Actions(tile))
        closedResults = 0
        ClickAction(tile, LabelTables.UnitAction.Explore, "はい")
        Assert.Equal(1, closedResults)
        ' The points fall by CalcSkillPower for Explore on plains with 0 and 20.
        Assert.Equal(points - [Shared].Military.CalcSkillPower(LabelTables.UnitAction.Explore, LabelTables.LandForm.Plains, 0, 20), u.Channel4)
        Assert.Equal(explored + 1, [Shared].Military.GetParameter(LabelTables.StatKey.ExploreCount))
        ' Finds raise the tile 10 at a time; each step eats one food.
        Assert.Equal(0, Plot(tile).Stat04 Mod 10)
        ' Channel5 never exceeds Channel9, and at least one food is recorded as lost.
        Assert.True(u.Channel5 <= u.Channel9)
        Assert.True([Shared].Military.GetParameter(LabelTables.StatKey.FoodLost) >= 1)
        ' The search screen's own Disp is hidden again once the run is over.
        Assert.False(game.Get(Function() CType(GameFixture.Field(GameFixture.Field(Area, "fSearch"), "Disp"), PictureBox).Visible))
    End Sub

    <Fact>
    Public Sub ARunOfEncountersFightsUntilTheWeakPartyFallsAndReportsIt()
        game.NewGame()
        ' RecruitUnit(1) makes a unit without placing it on the map; RunExploration is called
        ' directly below.
        Dim unit As Integer = game.Get(Function() [Shared].Military.RecruitUnit(1))
        Dim u As SettingsRecord = [Shared].Military.FindUnit(unit)
        Dim members As Collection = [Shared].Military.GetUnitsByGroup(unit)
        Dim battles As Integer = [Shared].Military.GetParameter(LabelTables.StatKey.BattleCount)
        Dim result As EightFieldRecord = Nothing
        game.Run(Sub()
                     ' Speeds of 0 for both runs, Channel12 60, and every member at Offset 1, so a
                     ' fight can hardly be survived.
                     [Shared].Military.PrimaryResource = 0
                     [Shared].Military.SecondaryResource = 0
                     u.Channel12 = 60
                     For Each m As ExtendedRecord In members
                         m.Offset = 1
                     Next
                 End Sub)
        closedResults = 0
        ' Runs area 20's field encounters for the unit and its members on 平地, with 100 and 17 as
        ' the run's last two arguments.
        RunClosingResults(Sub() result = CType(GameFixture.Field(Area, "fSearch"), MapScreen2).RunExploration(20, MapScreen2.EncounterMode.Field, u, members, "平地", 100, 17))
        Assert.Equal(1, closedResults)
        ' result.Flag is true after a fall, and every member ends at Offset 0.
        Assert.True(result.Flag)
        Assert.True([Shared].Military.GetParameter(LabelTables.StatKey.BattleCount) > battles)
        For Each m As ExtendedRecord In members
            Assert.Equal(0, m.Offset)
        Next
    End Sub

    <Fact>
    Public Sub AWipedOutUnitIsRemovedFromItsTileAndCounted()
        game.NewGame()
        OpenArea()
        Dim unit As Integer = Deploy()
        Dim tile As Integer = OpenPlainsNeighbour()
        PutUnit(unit, tile)
        Dim wiped As Integer = [Shared].Military.GetParameter(LabelTables.StatKey.WipeoutCount)
        game.Run(Sub()
                     For Each m As ExtendedRecord In [Shared].Military.GetUnitsByGroup(unit)
                         ' Every member at Offset 0, so the run ends in a wipe-out.
                         m.Offset = 0
                     Next
                 End Sub)
        ClickAction(tile, LabelTables.UnitAction.Explore, "はい")
        ' The wiped unit is removed from the tile and from the active count, and WipeoutCount
        ' rises by one.
        Assert.Equal(0, Plot(tile).Stat12)
        Assert.Equal(0, [Shared].Military.CountActiveUnits())
        Assert.Equal(wiped + 1, [Shared].Military.GetParameter(LabelTables.StatKey.WipeoutCount))
    End Sub

    Private Function Fighter(ByVal id As Integer, ByVal hp As Integer, ByVal attack As Integer, ByVal speed As Integer) As ExtendedRecord
        ' Offset and Balance both start at hp; entry 0 is the attack and entry 3 the speed, and
        ' tests set entry 1 as the defence.
        Dim m As New ExtendedRecord([Shared].TrialTitle)
        m.Checksum = id
        m.Depth = 1
        m.Balance = hp
        m.Offset = hp
        m.Sequence = 9
        m(0) = attack
        m(3) = speed
        Return m
    End Function

    ''' <summary>A side as the engine looks its members up: keyed "ID" and the slot.</summary>
    Private Function Side(ParamArray fighters() As ExtendedRecord) As Collection
        Dim c As New Collection
        For Each f As ExtendedRecord In fighters
            ' VB Collection.Add throws on a duplicate key, so fighter ids must differ within one
            ' side; the two sides each start again at 1.
            c.Add(f, "ID" & f.Checksum)
        Next
        Return c
    End Function

    <Fact>
    Public Sub ABattleEndsWhenASideFallsAndDamageIsAttackLessHalfTheDefence()
        game.NewGame()
        Dim engine As New BattleEngine
        Dim leader As New SettingsRecord([Shared].TrialTitle)
        Dim run = Function(side As Collection, foes As Collection) As Boolean
                      Dim lost As Boolean
                      ' The battle draws into a 1280 by 720 bitmap that is thrown away; RunBattle
                      ' returns True when the given side lost.
                      Using bmp As New Bitmap(1280, 720), g As Graphics = Graphics.FromImage(bmp)
                          lost = engine.RunBattle(g, 0, leader, side, foes, "平地")
                      End Using
                      Return lost
                  End Function

        ' Strong allies against one weak monster: the monster falls and goes into the catalog.
        Dim allies As Collection = Side(Fighter(1, 50, 30, 5))
        Dim foe As ExtendedRecord = Fighter(1, 10, 1, 1)
        Assert.False(game.Get(Function() run(allies, Side(foe))))
        ' The foe's Offset reaches 0.
        Assert.Equal(0, foe.Offset)
        ' It acts at most once (first only in its surprise attack), for the least damage, 1.
        Assert.InRange(CType(allies(1), ExtendedRecord).Offset, 49, 50)

        ' A weak party against a strong, quick monster that never flees: the party falls.
        Dim weak As Collection = Side(Fighter(1, 5, 1, 1), Fighter(2, 5, 1, 1))
        ' True: the two fighters with 5 each and attack 1 fall against 500 and attack 20.
        Assert.True(game.Get(Function() run(weak, Side(Fighter(1, 500, 20, 9)))))

        ' Damage: (attack - defence \ 2) times 0.8 to 1.2, at least 1, half again in an ambush.
        Dim hitter As ExtendedRecord = Fighter(1, 1, 20, 1)
        Dim target As ExtendedRecord = Fighter(2, 1, 0, 1)
        target(1) = 10
        For i As Integer = 1 To 20
            ' Attack 20 against defence 10 gives 20 − 10 \ 2 = 15; 0.8 to 1.2 of 15 is 12 to 18,
            ' and half again in an ambush is 18 to 27.
            Dim d As Integer = CInt(GameFixture.Invoke(engine, "ダメージ計算", hitter, target, False))
            Assert.InRange(d, 12, 18)
            Assert.InRange(CInt(GameFixture.Invoke(engine, "ダメージ計算", hitter, target, True)), 18, 27)
        Next
        target(1) = 100
        ' Attack 20 against defence 100 gives 20 − 50 = −30, raised to the least damage, 1.
        Assert.Equal(1, CInt(GameFixture.Invoke(engine, "ダメージ計算", hitter, target, False)))
    End Sub

    <Fact>
    Public Sub TheAreaKeysJumpToTheUnitOrGoBackToTheTown()
        game.NewGame()
        OpenArea()
        ' No unit and nothing flagged: Space, N, J, H and M close the screen.
        For Each k As Keys In {Keys.Space, Keys.N, Keys.J, Keys.H, Keys.M}
            Key(k)
            Assert.Equal(LabelTables.MapScale.District, Flag)
            OpenArea()
        Next

        Dim unit As Integer = Deploy()
        ' N goes to the area of a unit that can still act; B puts the pointer on its tile.
        Key(Keys.N)
        Assert.Equal(LabelTables.MapScale.Area, Flag)
        Assert.Equal(20, [Shared].Kingdom.CurrentMapId)
        ' The pointer is moved to (0, 0) first, so the check proves that B moved it.
        game.Run(Sub() Cursor.Position = New Point(0, 0))
        Key(Keys.B)
        ' The expected point is the city's centre converted from Disp's coordinates to the
        ' screen's.
        Dim expected As Point = game.Get(Function() AreaField(Of PictureBox)("Disp").PointToScreen(Centre(City())))
        Assert.Equal(expected, game.Get(Function() Cursor.Position))
    End Sub

    <Fact>
    Public Sub SpeedButtonsAndTheCaptureOptionSetWhatTheRunReads()
        game.NewGame()
        OpenArea()
        game.Run(Sub()
                     ' Explore speed 3, battle speed 2 and capture option 2 are clicked within one
                     ' Run call.
                     GameFixture.Invoke(Area, "ExploreSpeed_MouseClick", AreaField(Of OverlayPictureBox())("exploreSpeedButtons")(3), New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                     GameFixture.Invoke(Area, "BattleSpeed_MouseClick", AreaField(Of OverlayPictureBox())("battleSpeedButtons")(2), New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                     GameFixture.Invoke(Area, "CatchOption_MouseClick", AreaField(Of LabelBox())("catchOptionLabels")(2), New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                 End Sub)
        Assert.Equal(3, [Shared].Military.PrimaryResource)
        Assert.Equal(2, [Shared].Military.SecondaryResource)
        Assert.Equal("2", [Shared].Config("catch"))
        Assert.True(game.Get(Function() AreaField(Of LabelBox())("catchOptionLabels")(2).DrawBorder))
        ' The fixture is shared, so both speeds and the catch setting are put back to 0 for later
        ' tests.
        game.Run(Sub()
                     [Shared].Military.PrimaryResource = 0
                     [Shared].Military.SecondaryResource = 0
                     [Shared].Config("catch") = "0"
                 End Sub)
    End Sub
End Class
