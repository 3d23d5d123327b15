''' <summary>
''' 交渉 (A): the CommandMenuPanel's seven jobs as the player reaches them, by the menu's own icon
''' click, the lists' own rows and the OK buttons; each spends one order sheet.
''' </summary>
<Collection("game")>
Public Class NegotiationTests
    ''' <summary>
    ''' The shared fixture from the "game" collection, so every test here starts from game.NewGame()
    ''' on the one running game.
    ''' </summary>
    Private ReadOnly game As GameFixture

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
    End Sub

    Private ReadOnly Property Menu As CommandMenuPanel
        Get
            ' Read afresh on each use, so the tests always reach whatever panel the town holds in
            ' fNegotiate at that moment.
            Return CType(GameFixture.Field(game.Town, "fNegotiate"), CommandMenuPanel)
        End Get
    End Property

    ''' <summary>Opens 交渉 as the A key does and clicks icon i (0 = 都市を宣伝 … 12 = 陣形強化).</summary>
    Private Function ClickIcon(ByVal i As Integer, ParamArray answers() As String) As Integer
        ' Icons sit in two columns 640 pixels apart and rows 70 pixels apart. For example, i = 7
        ' gives x = 30 + 640 = 670 and y = 70 + 70 * 3 = 280, while i = 12 gives x = 30 and y =
        ' 490.
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, 30 + 640 * (i Mod 2), 70 + 70 * (i \ 2), 0)
        ' The panel is refreshed, then gets a move before the click, as a real pointer would
        ' arrive over the icon before pressing it.
        Dim action As Action = Sub()
                                   Menu.RefreshPanel()
                                   GameFixture.Invoke(Menu, "OnMouseMove", e)
                                   GameFixture.Invoke(Menu, "OnMouseClick", e)
                               End Sub
        ' With no answers the click runs plainly and reports 0. Otherwise the count from
        ' RunAnswering is returned; tests compare it with the number of dialogs they expect, such
        ' as 1 for a single message.
        If answers.Length = 0 Then game.Run(action) : Return 0
        Return game.RunAnswering(action, answers)
    End Function

    ''' <summary>Moves onto a list's cell and clicks it, as the mouse does.</summary>
    Private Sub ClickCell(ByVal grid As GridBox, ByVal row As Integer, Optional ByVal col As Integer = 0)
        game.Run(Sub()
                     Dim lines = CType(GameFixture.Field(grid, "titleLine"), Integer())
                     ' Two pixels below the top of the wanted row. That top is the header height
                     ' plus one row height per row, and the x coordinate likewise lands 2 pixels
                     ' inside the column's left line.
                     Dim y As Integer = CInt(GameFixture.Field(grid, "colNameH")) + CInt(GameFixture.Field(grid, "itemH")) * row + 2
                     Dim e As New MouseEventArgs(MouseButtons.Left, 1, lines(col) + 2, y, 0)
                     GameFixture.Invoke(grid, "OnMouseMove", e)
                     GameFixture.Invoke(grid, "OnMouseClick", e)
                 End Sub)
    End Sub

    ''' <summary>
    ''' Most panels keep their list in "List"; the formation panel passes "FirstList" and
    ''' "SecondList" instead.
    ''' </summary>
    Private Function Grid(ByVal panel As Object, Optional ByVal name As String = "List") As GridBox
        Return CType(GameFixture.Field(panel, name), GridBox)
    End Function

    Private Function Ok(ByVal panel As Object) As Label
        Return CType(GameFixture.Field(panel, "OkButton"), Label)
    End Function

    Private Function ClickOk(ByVal panel As Object) As Integer
        ' Every dialog raised by OK is answered はい, and the number answered is returned.
        Return game.RunAnswering(Sub() GameFixture.Click(Ok(panel)), "はい")
    End Function

    Private Sub SpendAllOrders()
        ' Raises Tourists until it equals Orders. The tests read Tourists as the count of orders
        ' spent, so this leaves none to spend.
        [Shared].Player.AddTourists([Shared].Player.Orders - [Shared].Player.Tourists)
    End Sub

    Private Sub AddCitizen(ByVal job As LabelTables.Occupation)
        ' Registers one citizen whose ValueB is the job, so that class is no longer empty for
        ' bonuses.
        [Shared].Satisfaction.AssignCitizenId(New QuadCounter([Shared].TrialTitle) With {.ValueB = job})
    End Sub

    <Fact>
    Public Sub PromoteCheckedCitySpendsItsCostAndOneOrder()
        game.NewGame()
        Dim panel = GameFixture.Field(Menu, "fAdvertise")
        [Shared].Player.AddFunds(20000)
        ClickIcon(0)
        ' A new game lists two cities to promote.
        Assert.Equal(2, Grid(panel).LastRowIndex + 1)
        ClickCell(Grid(panel), 0)
        ' The cost is read for the row actually checked, through its ID cell.
        Dim cost = [Shared].Player.GetBuildCost(CInt(Grid(panel).GetCellByHeader(0, "ID")))
        Dim funds = [Shared].Player.Funds
        Assert.True(Ok(panel).Enabled)

        ' Run rather than RunAnswering: no confirmation is answered on this path.
        game.Run(Sub() GameFixture.Click(Ok(panel)))
        Assert.Equal(funds - cost, [Shared].Player.Funds)
        Assert.Equal(1, [Shared].Player.Tourists)
        ' The promoted city leaves the list, which drops from two rows to one.
        Assert.Single([Shared].Player.GetCityRows())
    End Sub

    <Fact>
    Public Sub PromoteIsRefusedWithoutTheMoneyOrAnOrder()
        game.NewGame()
        Dim panel = GameFixture.Field(Menu, "fAdvertise")
        ' 5000 at the start: the far city (22000) costs more, so checking it leaves OK disabled.
        ClickIcon(0)
        ClickCell(Grid(panel), 1)
        ' Row 1 is the far city, whose cost is above the starting funds.
        Assert.True([Shared].Player.GetBuildCost(CInt(Grid(panel).GetCellByHeader(1, "ID"))) > [Shared].Player.Funds)
        Assert.False(Ok(panel).Enabled)

        ' With the money but no order left, OK says so and promotes nothing.
        [Shared].Player.AddFunds(20000)
        SpendAllOrders()
        ClickIcon(0)
        ClickCell(Grid(panel), 0)
        Dim funds = [Shared].Player.Funds
        ' The single dialog answered is the refusal for want of an order.
        Assert.Equal(1, ClickOk(panel))
        Assert.Equal(funds, [Shared].Player.Funds)
        Assert.Equal(2, [Shared].Player.GetCityRows().Count)
    End Sub

    <Fact>
    Public Sub ANewGamePromotesTheNearCityWithItsOwnFundsAndTheNextTurnRaisesItsFame()
        game.NewGame()
        Dim panel = GameFixture.Field(Menu, "fAdvertise")
        ClickIcon(0)
        ClickCell(Grid(panel), 0)
        Assert.True(Ok(panel).Enabled)
        game.Run(Sub() GameFixture.Click(Ok(panel)))
        ' 5000 at the start less the near city's cost leaves 2500, so that city costs 2500.
        Assert.Equal(2500, [Shared].Player.Funds)
        ' G ends the turn; the second call closes the turn's result screen so the next turn's
        ' effects are applied.
        game.RunAnswering(Sub() game.Town.HandleKeyDown(New KeyEventArgs(Keys.G)), "はい")
        game.RunAnswering(Sub() GameFixture.Click(CType(GameFixture.Field(GameFixture.Field(game.Town, "fResult"), "BackButton"), Control)), "はい")
        Assert.True([Shared].Player.GetCityScore(1) >= 4)
    End Sub

    <Fact>
    Public Sub BonusToAClassPaysForTenTurnsAndSpendsAnOrder()
        game.NewGame()
        AddCitizen(LabelTables.Occupation.Craftsman)
        ' Icon 2 is the craftsman bonus: one confirmation, ten turns, a total payment of 20.
        Assert.Equal(1, ClickIcon(2, "はい"))
        Assert.Equal(10, [Shared].Satisfaction.GetRemainingBonusTurns(LabelTables.Occupation.Craftsman))
        Assert.Equal(20, [Shared].Satisfaction.TotalBonusPayment())
        Assert.Equal(1, [Shared].Player.Tourists)
    End Sub

    <Fact>
    Public Sub BonusIsRefusedWithNoneOfTheClassWhilePaidOrWithoutAnOrder()
        game.NewGame()
        Assert.Equal("農民はいません", [Shared].Satisfaction.GetBonusBlockReasons(LabelTables.Occupation.Farmer))
        ' Icon 1 is the farmer bonus; with no farmers the click ends in one message and starts
        ' nothing.
        Assert.Equal(1, ClickIcon(1, "はい"))
        Assert.Equal(0, [Shared].Satisfaction.GetRemainingBonusTurns(LabelTables.Occupation.Farmer))

        AddCitizen(LabelTables.Occupation.Farmer)
        ClickIcon(1, "はい")
        ' Tourists is reset so the order checks that follow start from none spent.
        [Shared].Player.Tourists = 0
        Assert.Equal("農民にはボーナスを支払中です", [Shared].Satisfaction.GetBonusBlockReasons(LabelTables.Occupation.Farmer))

        ' No order left: the reason's wording is empty in this build, yet the bonus is refused.
        SpendAllOrders()
        AddCitizen(LabelTables.Occupation.Merchant)
        ' Only non-emptiness is checked; the refusal itself is shown by the unchanged turns and
        ' order count below.
        Assert.NotEqual("", [Shared].Satisfaction.GetBonusBlockReasons(LabelTables.Occupation.Merchant))
        Assert.Equal(1, ClickIcon(3, "はい"))
        Assert.Equal(0, [Shared].Satisfaction.GetRemainingBonusTurns(LabelTables.Occupation.Merchant))
        ' Still 1 after SpendAllOrders, so the refused bonus spent no further order.
        Assert.Equal(1, [Shared].Player.Tourists)
    End Sub

    <Fact>
    Public Sub RecruitPaysTheCostForFiveTurnsAndSpendsAnOrder()
        game.NewGame()
        Dim funds = [Shared].Player.Funds
        ' Icon 6 recruits merchants for 2500 over five turns.
        Assert.Equal(1, ClickIcon(6, "はい"))
        Assert.Equal(funds - 2500, [Shared].Player.Funds)
        Assert.Equal(5, [Shared].Satisfaction.GetRemainingRecruitTurns(LabelTables.Occupation.Merchant))
        Assert.Equal("募集費用　金2500 残り5回", [Shared].Satisfaction.GetRecruitCostText(LabelTables.Occupation.Merchant))
        Assert.Equal(1, [Shared].Player.Tourists)
    End Sub

    <Fact>
    Public Sub RecruitIsRefusedWithoutTheMoneyWhileRecruitingOrWithoutAnOrder()
        game.NewGame()
        ' 貴族募集 costs 10000 of the 5000 held.
        Dim funds = [Shared].Player.Funds
        ' Icon 7 is noble recruiting: one refusal message, with funds and turns untouched.
        Assert.Equal(1, ClickIcon(7, "はい"))
        Assert.Equal(funds, [Shared].Player.Funds)
        Assert.Equal(0, [Shared].Satisfaction.GetRemainingRecruitTurns(LabelTables.Occupation.Noble))

        ' Icon 4 starts farmer recruiting, so a second request for it is blocked while it runs.
        ClickIcon(4, "はい")
        [Shared].Player.Tourists = 0
        Assert.Equal("農民は募集中です", [Shared].Satisfaction.GetRecruitBlockReasons(LabelTables.Occupation.Farmer))

        SpendAllOrders()
        funds = [Shared].Player.Funds
        ' Icon 5 is craftsman recruiting, refused here only for want of an order.
        Assert.Equal(1, ClickIcon(5, "はい"))
        Assert.Equal(funds, [Shared].Player.Funds)
        Assert.Equal(0, [Shared].Satisfaction.GetRemainingRecruitTurns(LabelTables.Occupation.Craftsman))
    End Sub

    <Fact>
    Public Sub RushProductionMakesTheWorkshopListsFirstEntry()
        game.NewGame()
        Assert.Contains("生産リストがありません", [Shared].Stats.GetUrgentProductionError())
        ' An empty workshop list ends in one message.
        Assert.Equal(1, ClickIcon(8, "はい"))

        ' 小麦 (1 a set), 3 sets at the head of the workshop list.
        [Shared].Stats.CopyUrgentOrder(New SixCounterSet([Shared].TrialTitle) With {.Counter2 = 1, .Counter5 = 3, .Counter6 = 1})
        Dim cost = [Shared].Stats.GetUrgentProductionCost()
        Dim funds = [Shared].Player.Funds
        ' Two dialogs are answered here, against one when refused.
        Assert.Equal(2, ClickIcon(8, "はい"))
        Assert.Equal(3, [Shared].Stats.GetStock(1))
        Assert.Equal(funds - cost, [Shared].Player.Funds)
        Assert.Equal(1, [Shared].Player.Tourists)
        ' The rushed entry is taken off, leaving the workshop list empty.
        Assert.Equal("工房の生産リストがありません", [Shared].Stats.DescribeUrgentProduction(0))
    End Sub

    <Fact>
    Public Sub StockDisposalSellsTheCountedItemsAtHalfPrice()
        game.NewGame()
        Dim panel = GameFixture.Field(Menu, "fInventory")
        ' Five of item 1 in stock, so the clicks below have something to count.
        [Shared].Stats.AddStock(1, 5)
        ClickIcon(10)
        ' Clicks on columns 11, 11, 12 and then 10 end at a disposal count of 4, leaving 1 in
        ' stock.
        ClickCell(Grid(panel), 0, 11)
        ClickCell(Grid(panel), 0, 11)
        ClickCell(Grid(panel), 0, 12)
        ClickCell(Grid(panel), 0, 10)
        Assert.Equal("4", Grid(panel).GetCellByHeader(0, "処分数"))
        Assert.Equal("1", Grid(panel).GetCellByHeader(0, "在庫"))
        ' The list has no 選択 column: a click keeps the goods' name in its first cell.
        Assert.Equal([Shared].Events.FindFaction(1).Title, Grid(panel).GetCellByHeader(0, "商品"))
        Dim funds = [Shared].Player.Funds
        Assert.Equal(1, ClickOk(panel))
        ' Four items at 5 each add 20 to the funds.
        Assert.Equal(funds + 4 * 5, [Shared].Player.Funds)
        Assert.Equal(1, [Shared].Stats.GetStock(1))
        Assert.Equal(1, [Shared].Player.Tourists)

        ' No order left: nothing is sold.
        ClickIcon(10)
        ClickCell(Grid(panel), 0, 11)
        Assert.Equal(1, ClickOk(panel))
        Assert.Equal(1, [Shared].Stats.GetStock(1))
    End Sub

    <Fact>
    Public Sub DeliveryRequestHandsTheGoodsOverForTheReward()
        game.NewGame()
        Dim panel = GameFixture.Field(Menu, "fQuest")
        ' Every research is made available and stocked with 100, so GenerateQuests has goods to
        ' ask for.
        For Each item As ItemRecord In [Shared].Events.GetResearches()
            [Shared].Stats.MarkAvailable(item.Id)
            [Shared].Stats.AddStock(item.Id, 100)
        Next
        GameFixture.Invoke([Shared].Stats, "GenerateQuests", New Collection)
        Dim quests = [Shared].Stats.QuestCount()
        Assert.True(quests > 0)

        ClickIcon(11)
        Dim g = Grid(panel)
        Dim name = g.GetCellByHeader(0, "商品")
        Dim need = CInt(g.GetCellByHeader(0, "必要数"))
        Dim reward = CInt(g.GetCellByHeader(0, "報酬"))
        ' Maps the quest's goods name back to its item id.
        Dim goods = [Shared].Events.GetResearches().Cast(Of ItemRecord)().First(Function(r) r.Title = name).Id
        ' Too few of the goods: OK stays disabled.
        [Shared].Stats.RemoveStock(goods, 101 - need)
        ClickCell(g, 0)
        Assert.False(Ok(panel).Enabled)

        ' One more makes the stock exactly the need, hence 0 once delivered.
        [Shared].Stats.AddStock(goods, 1)
        ' The menu is reopened so the panel's list reflects the new stock.
        ClickIcon(11)
        ClickCell(Grid(panel), 0)
        Assert.True(Ok(panel).Enabled)
        Dim funds = [Shared].Player.Funds
        Assert.Equal(1, ClickOk(panel))
        Assert.Equal(funds + reward, [Shared].Player.Funds)
        Assert.Equal(0, [Shared].Stats.GetStock(goods))
        Assert.Equal(quests - 1, [Shared].Stats.QuestCount())
        Assert.Equal(1, [Shared].Player.Tourists)
    End Sub

    <Fact>
    Public Sub DeliveryRequestsComeOnceTenOfTheGoodsInStockAreDeveloped()
        game.NewGame()
        Dim items = [Shared].Events.GetResearches().Cast(Of ItemRecord)().ToList()
        ' Each call generates quests and counts them in the same step, on the game's thread.
        Dim generate As Func(Of Integer) = Function() game.Get(Function()
                                                                    GameFixture.Invoke([Shared].Stats, "GenerateQuests", New Collection)
                                                                    Return [Shared].Stats.QuestCount()
                                                                End Function)
        game.Run(Sub()
                     For Each item As ItemRecord In items
                         [Shared].Stats.AddStock(item.Id, 100)
                     Next
                     ' Only nine of the stocked goods are developed, and that yields no quests;
                     ' the tenth does.
                     For Each item As ItemRecord In items.Take(9)
                         [Shared].Stats.MarkAvailable(item.Id)
                     Next
                 End Sub)
        Assert.Equal(0, generate())
        game.Run(Sub() [Shared].Stats.MarkAvailable(items(9).Id))
        Assert.True(generate() > 0)
    End Sub

    <Fact>
    Public Sub FormationUpgradeSpendsAnOrbAndAnOrderOrIsRefusedWithoutAnOrb()
        game.NewGame()
        Dim panel = GameFixture.Field(Menu, "fLineUpgrade")
        ' Column 5 of the first row of the skill menu, compared before and after to detect the
        ' upgrade.
        Dim stat = Function() CStr(CType([Shared].Military.BuildSkillMenu(0, 0)(0), FieldRow).GetText(5))
        Dim before = stat()

        ' No orb: the refusal's wording is empty in this build, yet nothing is upgraded.
        ClickIcon(12)
        ' One row is picked in each of the two lists, which is enough to enable OK.
        ClickCell(Grid(panel, "FirstList"), 0)
        ClickCell(Grid(panel, "SecondList"), 0)
        Assert.True(Ok(panel).Enabled)
        Assert.Equal(1, ClickOk(panel))
        Assert.Equal(before, stat())
        ' The refusal spent no order.
        Assert.Equal(0, [Shared].Player.Tourists)

        ' Renown is the orb this upgrade spends; the next OK goes through the still-open panel.
        [Shared].Player.AddRenown(1)
        Assert.Equal(1, ClickOk(panel))
        Assert.NotEqual(before, stat())
        Assert.Equal(0, [Shared].Player.Renown)
        Assert.Equal(1, [Shared].Player.Tourists)
        ' A successful upgrade hides the panel.
        Assert.False(game.Get(Function() CType(panel, Control).Visible))
    End Sub
End Class
