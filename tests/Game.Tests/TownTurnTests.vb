''' <summary>
''' The town screen and the turn: a new game, the status bar, dragging the map, hovering a block,
''' the next turn and its report, the game's two ends (the trial's last turn and bankruptcy) and
''' the town's keys, each through the town's own handlers.
''' </summary>
<Collection("game")>
Public Class TownTurnTests
    ''' <summary>
    ''' The fixture is shared by every test in the "game" collection, so xUnit runs these tests one
    ''' at a time against one game; each test therefore begins with game.NewGame() rather than
    ''' relying on what an earlier test left behind.
    ''' </summary>
    Private ReadOnly game As GameFixture

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
    End Sub

    ''' <summary>
    ''' Reads the town's private report panel by field name each time it is used; it is not wrapped
    ''' in game.Get, so callers put reads of its properties such as Visible inside game.Get
    ''' themselves.
    ''' </summary>
    Private ReadOnly Property Report As ResourcePanel
        Get
            Return CType(GameFixture.Field(game.Town, "fResult"), ResourcePanel)
        End Get
    End Property

    Private ReadOnly Property Disp As PictureBox
        Get
            Return CType(GameFixture.Field(game.Town, "Disp"), PictureBox)
        End Get
    End Property

    ''' <summary>
    ''' Generic reader for any private town field by name, done inside game.Get like the other reads
    ''' of town state here; T must match the field's runtime type or the CType fails.
    ''' </summary>
    Private Function TownField(Of T)(ByVal name As String) As T
        Return game.Get(Function() CType(GameFixture.Field(game.Town, name), T))
    End Function

    Private Sub Key(ByVal k As Keys)
        ' Calls the town's key handler directly with a fresh KeyEventArgs, so no focus or window
        ' message is involved.
        game.Run(Sub() game.Town.HandleKeyDown(New KeyEventArgs(k)))
    End Sub

    Private Sub Mouse(ByVal handler As String, ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        ' Builds the event with one click and zero wheel delta and invokes the named handler of
        ' the map picture box by name, so any of its protected mouse handlers can be driven with
        ' exact coordinates.
        game.Run(Sub() GameFixture.Invoke(Disp, handler, New MouseEventArgs(button, 1, x, y, 0)))
    End Sub

    ''' <summary>G, as the town's key for 次 (a warning answered はい): the turn runs and its report opens.</summary>
    Private Sub NextTurn()
        ' The answer is supplied in case a warning asks before the turn runs; the assertion then
        ' requires that the turn actually reached its report.
        game.RunAnswering(Sub() Key(Keys.G), "はい")
        Assert.True(game.Get(Function() Report.Visible))
    End Sub

    ''' <summary>The report's 戻る, back to the town (a scene that the turn brings is clicked through).</summary>
    Private Function CloseReport(ParamArray answers() As String) As Integer
        ' With no answers given, one はい is used, enough for a single question raised while
        ' closing.
        If answers.Length = 0 Then answers = {"はい"}
        Return game.RunAnswering(Sub() GameFixture.Click(CType(GameFixture.Field(Report, "BackButton"), Control)), answers)
    End Function

    ''' <summary>
    ''' GetCount is invoked by name with a report key such as "developing", and its result is
    ''' converted to Integer.
    ''' </summary>
    Private Function ReportCount(ByVal key As String) As Integer
        Return game.Get(Function() CInt(GameFixture.Invoke(Report, "GetCount", key)))
    End Function

    <Fact>
    Public Sub NewGameResetsWhatTheTurnAndTheScreensRead()
        game.NewGame()
        NextTurn()
        CloseReport()
        ' Dirties the state that the second NewGame must reset: a played turn, and funds of 7 that
        ' must come back as 5000.
        game.Run(Sub() [Shared].Player.Funds = 7)

        game.NewGame()
        Assert.Equal(0, [Shared].Player.TurnCount)
        Assert.Equal(5000, [Shared].Player.Funds)
        Assert.Equal(50, [Shared].Player.Food)
        Assert.Equal(1, [Shared].Player.Orders)
        Assert.Equal(2, game.Get(Function() [Shared].Turns.CountLiving()))
        Assert.True([Shared].Kingdom.CurrentMapId > 0)
        ' The town starts with its administration building in the centre district.
        Assert.Equal(1, game.Get(Function() [Shared].Population.FindBuildingAt(5, 1).Slot3))
        Assert.True(game.Get(Function() [Shared].Player.GetBaseUpkeep()) > 0)
        Assert.Equal(LabelTables.MapScale.District, TownField(Of LabelTables.MapScale)("ActionFlag"))
        Assert.True(TownField(Of Boolean)("MenuEnabled"))
    End Sub

    <Fact>
    Public Sub StatusBarShowsFundsInRedWhenTheUpkeepCannotBePaid()
        game.NewGame()
        ' Sets the funds, draws the status bar into a 1280x40 bitmap and counts reddish pixels (R
        ' above 150, G and B below 90) in the 100x20 box at x=200; each call leaves Funds at the
        ' value it was given.
        Dim redFunds = Function(funds As Integer) As Integer
                           Return game.Get(Function()
                                               [Shared].Player.Funds = funds
                                               Using bmp As New Bitmap(1280, 40)
                                                   Using g As Graphics = Graphics.FromImage(bmp)
                                                       [Shared].DrawStatusBar(g)
                                                   End Using
                                                   Return GameFixture.CountPixels(bmp, New Rectangle(200, 0, 100, 20), Function(c) c.R > 150 AndAlso c.G < 90 AndAlso c.B < 90)
                                               End Using
                                           End Function)
                       End Function
        ' The season's last turn pays the buildings' upkeep as well.
        game.Run(Sub() [Shared].Player.TurnCount = [Shared].Events.ReadCounter1() - 1)
        ' On the season's last turn both the base upkeep and the buildings' upkeep are due, so the
        ' threshold is their sum.
        Dim upkeep As Integer = game.Get(Function() [Shared].Player.GetBaseUpkeep() + [Shared].Player.GetUpkeepCost())
        ' Funds equal to the upkeep give no red pixels and one less gives some, so red means funds
        ' below the total upkeep.
        Assert.Equal(0, redFunds(upkeep))
        Assert.True(redFunds(upkeep - 1) > 0)
    End Sub

    <Fact>
    Public Sub DraggingWithTheLeftButtonScrollsTheMapUntilReleased()
        game.NewGame()
        Dim x0 As Integer = TownField(Of Integer)("MapX")
        Dim y0 As Integer = TownField(Of Integer)("MapY")
        Mouse("OnMouseDown", MouseButtons.Left, 600, 300)
        Mouse("OnMouseMove", MouseButtons.Left, 500, 250)
        ' Dragging from (600,300) to (500,250) moves the pointer 100 left and 50 up, and the
        ' offsets grow by those amounts: MapX becomes x0+100 and MapY becomes y0+50.
        Assert.Equal(x0 + 100, TownField(Of Integer)("MapX"))
        Assert.Equal(y0 + 50, TownField(Of Integer)("MapY"))

        Mouse("OnMouseUp", MouseButtons.Left, 500, 250)
        Assert.False(TownField(Of Boolean)("MapMove"))
        ' The release draws the status bar again (its funds in white), which the drag leaves off.
        Assert.True(game.Get(Function() GameFixture.WhitePixels(Disp, New Rectangle(200, 0, 100, 20))) > 0)
        ' After the release, a buttonless move from (500,250) to (400,200) must not scroll, so
        ' MapX stays at x0+100.
        Mouse("OnMouseMove", MouseButtons.None, 400, 200)
        Assert.Equal(x0 + 100, TownField(Of Integer)("MapX"))
    End Sub

    <Fact>
    Public Sub HoveringABlockShowsItsInformationAndActions()
        game.NewGame()
        game.Run(Sub()
                     ' Hovers a far point and repaints first, giving a baseline image to compare
                     ' against, so the later diff shows only what hovering the centre block adds.
                     GameFixture.Invoke(Disp, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 1200, 650, 0))
                     GameFixture.Invoke(game.Town, "MapPaint")
                 End Sub)
        ' Clone copies the image, so later redraws of Disp do not alter the baseline.
        Dim before As Bitmap = game.Get(Function() CType(Disp.Image.Clone(), Bitmap))
        ' The centre of the map is the centre district's first block, the administration building.
        Mouse("OnMouseMove", MouseButtons.None, 618, 378)
        ' Area 5, block 1 is the same block the new-game test finds the administration building
        ' at.
        Assert.Equal(5, TownField(Of Integer)("SelectedArea"))
        Assert.Equal(1, TownField(Of Integer)("SelectedBlock"))
        Dim buttons = TownField(Of PictureBox())("ActionButtons")
        Assert.True(game.Get(Function() buttons(0).Visible))
        Assert.True(TownField(Of Integer())("ActionKinds")(0) > 0)
        ' The block's box is drawn over the map's lower left corner.
        Dim after As Bitmap = game.Get(Function() CType(Disp.Image.Clone(), Bitmap))
        Dim changed As Integer = 0
        ' Samples every fourth pixel of the 240x200 corner, which gives 60x50 = 3000 samples; more
        ' than 1000 of them must differ.
        For x As Integer = 0 To 239 Step 4
            For y As Integer = 520 To 719 Step 4
                If after.GetPixel(x, y) <> before.GetPixel(x, y) Then changed += 1
            Next
        Next
        Assert.True(changed > 1000)
    End Sub

    <Fact>
    Public Sub ThreeTurnsMoveTheCalendarAndPayTheSeasonsUpkeepOnItsLastTurn()
        game.NewGame()
        Dim perSeason As Integer = [Shared].Events.ReadCounter1()
        ' The season length the later loop relies on: turns 10, 11 and 12 are the season's last
        ' three.
        Assert.Equal(12, perSeason)
        ' The season's last three turns.
        game.Run(Sub() [Shared].Player.TurnCount = perSeason - 3)
        Dim upkeep As Integer = game.Get(Function() [Shared].Player.GetBaseUpkeep())
        For turn As Integer = perSeason - 2 To perSeason
            Dim funds As Integer = [Shared].Player.Funds
            NextTurn()
            Assert.Equal(turn, [Shared].Player.TurnCount)
            Dim label As String = game.Get(Function() CStr(GameFixture.Invoke(Report, "GetLabel", "pay")))
            If turn = perSeason Then
                ' Only the season's last turn moves the funds, and by the base upkeep alone, and
                ' the report's "pay" label must show that amount.
                Assert.Equal(funds - upkeep, [Shared].Player.Funds)
                Assert.Contains(CStr(upkeep), label)
            Else
                Assert.Equal(funds, [Shared].Player.Funds)
            End If
            CloseReport()
            Assert.False(game.Get(Function() Report.Visible))
            Assert.Equal(LabelTables.MapScale.District, TownField(Of LabelTables.MapScale)("ActionFlag"))
        Next
        ' With 12 turns per season, a turn count of 12 is read as season 2, turn 1.
        Assert.Equal(2, [Shared].Player.Season)
        Assert.Equal(1, [Shared].Player.TurnOfSeason)
    End Sub

    <Fact>
    Public Sub NextAsksWhenASwitchedOnWarningHoldsAndStaysInTheTurnOnNo()
        game.NewGame()
        Dim warnings = {"alertmoney", "alertorder", "alerthorse", "alertstorage", "alertunit", "alertimprovement", "alertfood", "alertstore"}
        ' The tests read RunAnswering's result as the number of questions answered: 1 when the
        ' warning asks, 0 when it does not.
        Dim askedOnG = Function(answer As String) game.RunAnswering(Sub() Key(Keys.G), answer)
        ' Only the order-sheet warning on ("0"), and a new game has its sheet left.
        game.Run(Sub()
                     For Each k In warnings
                         [Shared].Config(k) = "1"
                     Next
                     [Shared].Config("alertorder") = "0"
                 End Sub)
        ' Answering いいえ leaves the turn unplayed: the count stays 0 and no report opens.
        Assert.Equal(1, askedOnG("いいえ"))
        Assert.Equal(0, [Shared].Player.TurnCount)
        Assert.False(game.Get(Function() Report.Visible))
        Assert.Equal(1, askedOnG("はい"))
        Assert.Equal(1, [Shared].Player.TurnCount)
        CloseReport()

        ' Switched off: no question; nor from the storage warning while nothing overflows.
        game.Run(Sub()
                     ' The order warning gets "1", the opposite of its "on" value above, and
                     ' storage gets "0"; per the comment above, storage still does not ask, since
                     ' nothing overflows.
                     [Shared].Config("alertorder") = "1"
                     [Shared].Config("alertstorage") = "0"
                 End Sub)
        Assert.Equal(0, askedOnG("はい"))
        Assert.Equal(2, [Shared].Player.TurnCount)
        CloseReport()
        game.Run(Sub()
                     ' Ends with all eight keys at "0", which later tests in the shared fixture
                     ' then see; NextTurn answers はい to any question this raises.
                     For Each k In warnings
                         [Shared].Config(k) = "0"
                     Next
                 End Sub)
    End Sub

    <Fact>
    Public Sub TheTurnCountsDownDevelopmentThenConstruction()
        game.NewGame()
        game.Run(Sub()
                     ' Block 1 gets a Slot10 of 1, counted in the report as "developing", and
                     ' block 2 gets a Slot9 of 2, which drops by one each turn and is reported as
                     ' "structurebuild" once it reaches 0.
                     [Shared].Population.FindBuildingAt(5, 1).Slot10 = 1
                     [Shared].Population.FindBuildingAt(5, 2).Slot9 = 2
                 End Sub)
        NextTurn()
        Assert.Equal(1, ReportCount("developing"))
        Assert.Equal(0, ReportCount("structurebuild"))
        Assert.Equal(1, game.Get(Function() [Shared].Population.FindBuildingAt(5, 2).Slot9))
        CloseReport()
        NextTurn()
        Assert.Equal(1, ReportCount("structurebuild"))
        Assert.Equal(0, game.Get(Function() [Shared].Population.FindBuildingAt(5, 2).Slot9))
        CloseReport()
    End Sub

    <Fact>
    Public Sub UpkeepThatCannotBePaidIsBankruptcyWhichOffersOnlyTheWayToTheTitle()
        game.NewGame()
        Dim lastTurnOfSeason = Sub(funds As Integer)
                                   game.Run(Sub()
                                                ' Moves to the turn before the current season's
                                                ' last. With 12 turns per season, a count of 0
                                                ' becomes 0 \ 12 * 12 + 11 = 11; after that turn is
                                                ' played the count is 12, which becomes 12 \ 12 * 12
                                                ' + 11 = 23, so the next turn, 24, again ends a
                                                ' season.
                                                [Shared].Player.TurnCount = [Shared].Events.ReadCounter1() - 1 + [Shared].Player.TurnCount \ [Shared].Events.ReadCounter1() * [Shared].Events.ReadCounter1()
                                                [Shared].Player.Funds = funds
                                            End Sub)
                               End Sub
        ' Computed once and reused for both seasons, so the test expects the same total upkeep on
        ' both last turns.
        Dim upkeep As Integer = game.Get(Function() [Shared].Player.GetBaseUpkeep() + [Shared].Player.GetUpkeepCost())
        Dim back As Control = CType(GameFixture.Field(Report, "BackButton"), Control)
        Dim ok As Control = CType(GameFixture.Field(Report, "OkButton"), Control)

        ' Exactly enough: paid, and the normal report.
        lastTurnOfSeason(upkeep)
        NextTurn()
        ' Paying exactly the upkeep leaves 0, and the report offers the usual 戻る rather than the
        ' ok button.
        Assert.Equal(0, [Shared].Player.Funds)
        Assert.True(game.Get(Function() back.Visible))
        Assert.False(game.Get(Function() ok.Visible))
        CloseReport()

        ' One short: bankrupt. A right click does not close it; タイトルへ戻る ends the game.
        lastTurnOfSeason(upkeep - 1)
        ' The title is hidden first so that its reappearance after the ok click is what the
        ' assertion checks.
        game.Run(Sub() game.Title.Visible = False)
        NextTurn()
        Assert.False(game.Get(Function() back.Visible))
        Assert.True(game.Get(Function() ok.Visible AndAlso ok.Text = "タイトルへ戻る"))
        ' A right click on the bankruptcy report must leave it open.
        game.Run(Sub() GameFixture.Invoke(Report, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 300, 300, 0)))
        Assert.True(game.Get(Function() Report.Visible))
        game.Run(Sub() GameFixture.Click(ok))
        Assert.False(game.Get(Function() Report.Visible))
        Assert.True(game.Get(Function() game.Title.Visible))
    End Sub

    <Fact>
    Public Sub TheTrialsLastTurnEndsTheGameAtTheTitle()
        game.NewGame()
        Dim lastTurn As Integer = [Shared].Events.ReadCounter6()
        ' The trial ends on turn 20; the count is set to 18 so that the first turn played here,
        ' 19, is not the last.
        Assert.Equal(20, lastTurn)
        game.Run(Sub()
                     game.Title.Visible = False
                     [Shared].Player.TurnCount = lastTurn - 2
                 End Sub)
        NextTurn()
        ' Turn 19 closes with no question answered and leaves the town open at district scale.
        Assert.Equal(0, CloseReport())
        Assert.False(game.Get(Function() game.Title.Visible))
        Assert.Equal(LabelTables.MapScale.District, TownField(Of LabelTables.MapScale)("ActionFlag"))

        NextTurn()
        Assert.Equal(lastTurn, [Shared].Player.TurnCount)
        ' Its notice (a text this build leaves empty) is answered, and the title menu returns.
        Assert.True(CloseReport() >= 1)
        Assert.True(game.Get(Function() game.Title.Visible))
    End Sub

    <Fact>
    Public Sub KeysJumpToFlaggedTilesAndAnIdleUnitAndOthersDoNothing()
        game.NewGame()
        ' Plot 1 of the current map, whose fields the test edits below to flag a farm and place a
        ' unit.
        Dim tile As PlayerStatus = game.Get(Function() [Shared].Kingdom.FindPlot([Shared].Kingdom.CurrentMapId, 1))
        Assert.True(tile.Stat01 > 0)
        ' Presses a key and treats a switch of ActionFlag to Area scale as a jump; fArea_Cancelled
        ' then returns to the town, so each call starts from the same state.
        Dim jumps = Function(k As Keys) As Boolean
                        Key(k)
                        Dim moved As Boolean = TownField(Of LabelTables.MapScale)("ActionFlag") = LabelTables.MapScale.Area
                        If moved Then game.Run(Sub() GameFixture.Invoke(game.Town, "fArea_Cancelled"))
                        Return moved
                    End Function

        ' Nothing flagged, no unit out, and keys the town leaves empty: the town stays.
        For Each k As Keys In {Keys.M, Keys.J, Keys.H, Keys.N, Keys.Space, Keys.B, Keys.Y}
            Assert.False(jumps(k), k.ToString())
        Next

        ' A farm waiting for work (M) and for its crop (J); then damaged, waiting for repair (H).
        game.Run(Sub()
                     ' Makes the plot a farm with Stat21 and Stat23 at 0; with these values M and
                     ' J jump, but H does not until Stat19 is set.
                     tile.Stat05 = LabelTables.MapSpotType.Farm
                     tile.Stat21 = 0
                     tile.Stat23 = 0
                 End Sub)
        Assert.True(jumps(Keys.M))
        Assert.True(jumps(Keys.J))
        Assert.False(jumps(Keys.H))
        game.Run(Sub() tile.Stat19 = 5)
        Assert.True(jumps(Keys.H))

        ' A unit out on the map: Space and N go to its area.
        game.Run(Sub() tile.Stat12 = [Shared].Military.RecruitUnit(1))
        ' The recruited unit is recorded in the plot's Stat12, which gives N and Space an area to
        ' jump to.
        Assert.True(jumps(Keys.N))
        Assert.True(jumps(Keys.Space))
    End Sub
End Class
