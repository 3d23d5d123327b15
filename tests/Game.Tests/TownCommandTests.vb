''' <summary>
''' Issue 14, the town's commands as the town screen runs them: build, shop stock, demolish, renovate,
''' raise the maximum level (the block's action buttons), district (W), workshop (E), processing
''' plant (R) and ordinances (S). An order sheet is spent by KingdomState.AddTourists(1) and is there
''' while HasSpareOrders.
''' </summary>
<Collection("game")>
Public Class TownCommandTests
    ''' <summary>
    ''' One fixture serves the whole "game" collection, so a test starts from whatever the previous
    ''' one left; each Fact below calls NewGame before it reads or changes the game state.
    ''' </summary>
    Private ReadOnly game As GameFixture

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
    End Sub

    ''' <summary>
    ''' The town screen keeps its panels (fConstruct, fShop, fDistrict and so on) as fields, so they
    ''' are looked up by name and cast by the caller.
    ''' </summary>
    Private Function Panel(ByVal name As String) As Object
        Return GameFixture.Field(game.Town, name)
    End Function

    ''' <summary>
    ''' A panel's confirm button is an OkButton HoverLabel, and its Enabled state is what the tests
    ''' check to see whether a confirm would be allowed.
    ''' </summary>
    Private Shared Function OkEnabled(ByVal overlay As Object) As Boolean
        Return CType(GameFixture.Field(overlay, "OkButton"), HoverLabel).Enabled
    End Function

    ''' <summary>
    ''' Player.Tourists counts the order sheets used, so each test compares it before and after an
    ''' action and expects sheets + 1 when one sheet was spent.
    ''' </summary>
    Private Shared Function Spent() As Integer
        Return [Shared].Player.Tourists
    End Function

    ''' <summary>Uses up every order sheet left.</summary>
    Private Shared Sub SpendAllOrders()
        ' Adds exactly the sheets still left, so Tourists ends equal to Orders; with Orders 1 and
        ' Tourists 0 it calls AddTourists(1).
        [Shared].Player.AddTourists([Shared].Player.Orders - [Shared].Player.Tourists)
    End Sub

    ''' <summary>A click on the list row whose ID column reads id: GridBox checks it, then the panel's handler runs.</summary>
    Private Shared Sub ClickRow(ByVal owner As Object, ByVal id As Integer)
        ' Every panel driven here keeps its rows in a GridBox field named List.
        Dim list = CType(GameFixture.Field(owner, "List"), GridBox)
        ' LastRowIndex is inclusive, so the last row is searched too.
        For row As Integer = 0 To list.LastRowIndex
            ' The ID column holds text, so id is compared as its string form; the first matching
            ' row is taken.
            If list.GetCellByHeader(row, "ID") = CStr(id) Then
                ' This mirrors a real click: the grid marks the row first, then the owner's
                ' handler runs with that row and column 1.
                GameFixture.Invoke(list, "CheckSelect", row)
                GameFixture.Invoke(owner, "List_CellClicked", row, 1)
                Return
            End If
        Next
        ' A missing row fails the test here rather than leaving nothing selected and failing later
        ' for an unclear reason.
        Throw New InvalidOperationException("no row with ID " & id)
    End Sub

    ''' <summary>
    ''' The player points at a block (ShowActionButtons puts up the actions GetBuildingOptions offers)
    ''' and clicks the button of the action; dialogs are answered with answer. kind is set directly
    ''' when force is given (an action the buttons do not offer).
    ''' </summary>
    Private Function ClickAction(ByVal area As Integer, ByVal block As Integer, ByVal action As LabelTables.BuildAction, ByVal answer As String, Optional ByVal force As Boolean = False) As Integer
        Dim town = game.Town
        ' The return value is RunAnswering's count of dialogs answered, which the tests compare to
        ' the number of questions or refusals they expect.
        Return game.RunAnswering(Sub()
                                     ' The selection fields are private instance fields of
                                     ' TownScreen, so they are set through reflection.
                                     Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
                                     ' Area, block and ClickEnabled are set to the state a pointer
                                     ' over the block would leave before the buttons are shown.
                                     GetType(TownScreen).GetField("SelectedArea", flags).SetValue(town, area)
                                     GetType(TownScreen).GetField("SelectedBlock", flags).SetValue(town, block)
                                     GetType(TownScreen).GetField("ClickEnabled", flags).SetValue(town, True)
                                     ' ShowActionButtons fills ActionKinds and ActionButtons in
                                     ' parallel, one action kind per button.
                                     GameFixture.Invoke(town, "ShowActionButtons", area, block)
                                     Dim kinds = CType(GameFixture.Field(town, "ActionKinds"), Integer())
                                     ' With force, the first button is made to carry the action;
                                     ' Repair needs this because GetBuildingOptions does not offer
                                     ' it.
                                     If force Then kinds(0) = action
                                     ' IndexOf gives -1 when the action is not on any button,
                                     ' which the next assertion turns into a failure naming the
                                     ' action.
                                     Dim index = Array.IndexOf(kinds, CInt(action))
                                     Assert.True(index >= 0, action.ToString() & " is not offered")
                                     Dim button = CType(GameFixture.Field(town, "ActionButtons"), PictureBox())(index)
                                     ' The button reacts on MouseDown, so a single left press at
                                     ' (1, 1) is sent rather than a Click.
                                     GameFixture.Invoke(town, "ActionButton_MouseDown", button, New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                                 End Sub, answer)
    End Function

    Private Sub Command(ByVal menu As LabelTables.MenuCommand)
        ' ExecuteCommand is the same entry the town menu's key commands use, so the panel opens as
        ' it does in play.
        game.Run(Sub() GameFixture.Invoke(game.Town, "ExecuteCommand", menu))
    End Sub

    <Fact>
    Public Sub BuildPlacesTheChosenBuildingOnTheBlockAndSpendsAnOrderSheet()
        game.NewGame()
        ' 100 resources are added so the cost of building 90 can be paid; the cost is checked
        ' below.
        game.Run(Sub() [Shared].Player.AddMaterials(100))
        Dim materials = game.Get(Function() [Shared].Player.Materials)
        Dim sheets = game.Get(Function() Spent())

        ' Construct on block 5, 3 opens the fConstruct list instead of building at once.
        ClickAction(5, 3, LabelTables.BuildAction.Construct, "はい")
        game.Run(Sub()
                     Dim builder = Panel("fConstruct")
                     Assert.True(CType(builder, Control).Visible)
                     ClickRow(builder, 90)
                     Assert.True(OkEnabled(builder))
                     ' cv_SelectGrid is the list's confirm; the building is placed only then.
                     GameFixture.Invoke(builder, "cv_SelectGrid")
                 End Sub)

        Dim placed = game.Get(Function() [Shared].Population.FindBuildingAt(5, 3))
        ' Slot3 holds the building ID and Slot5 its level, which starts at 1.
        Assert.Equal(90, placed.Slot3)
        Assert.Equal(1, placed.Slot5)
        Assert.Equal(sheets + 1, game.Get(Function() Spent()))
        ' Building 90 costs 30 resources with this data, e.g. 130 before and 100 after.
        Assert.Equal(materials - 30, game.Get(Function() [Shared].Player.Materials))
    End Sub

    <Fact>
    Public Sub BuildMenuHidesWorkshopFactoryAndShopWhileTheirAchievementsAreLocked()
        game.NewGame()
        Dim ids = game.Get(Function()
                               Dim found As New List(Of String)
                               ' BuildReportList(5) gives the rows the build menu lists for area
                               ' 5, with the building ID in column 12.
                               For Each row As FieldRow In [Shared].Population.BuildReportList(5)
                                   found.Add(row.GetText(12))
                               Next
                               Return found
                           End Function)
        Assert.Contains("90", ids)
        Assert.Contains("5", ids)
        ' IDs are compared as text, so "9" and "90" do not match each other.
        Assert.DoesNotContain("9", ids)
        Assert.DoesNotContain("13", ids)
        Assert.DoesNotContain("29", ids)
        Assert.DoesNotContain("1", ids)
    End Sub

    <Fact>
    Public Sub ShopStockAddsDeletesAndSavesGoodsForAnOrderSheet()
        game.NewGame()
        game.Run(Sub()
                     ' A shop placed as the code allows (the build menu hides it), and wheat sold
                     ' five times, so the shop may stock it.
                     [Shared].Population.PlaceBuilding(5, 3, 29, True)
                     ' The shop may stock wheat only after it has been sold five times.
                     [Shared].Stats.SetCount(1, 5)
                 End Sub)
        Dim sheets = game.Get(Function() Spent())

        ' Modify on a shop opens the stock editor fShop instead of the build list.
        ClickAction(5, 3, LabelTables.BuildAction.Modify, "はい")
        Dim editor = Panel("fShop")
        ' Picks goods for slot 1: cPanel_cursol moves to it, the fShopList picker selects goods 1,
        ' and clickM1 confirms the pick.
        Dim pick As Action = Sub()
                                 GameFixture.Invoke(editor, "cPanel_cursol", 1, False)
                                 Dim picker = GameFixture.Field(editor, "fShopList")
                                 ClickRow(picker, 1)
                                 GameFixture.Invoke(picker, "clickM1")
                             End Sub
        game.Run(Sub()
                     ' The shop on 5, 3 already has two product entries when the editor opens.
                     Assert.Equal(2, [Shared].Stats.CountProducts(5, 3))
                     pick()
                     Assert.True(OkEnabled(editor))
                 End Sub)
        ' A right click deletes the goods after a question; the shop is then empty and 確定 is off.
        Assert.Equal(1, game.RunAnswering(Sub() GameFixture.Invoke(editor, "cPanel_deleteData", 1, False), "はい"))
        game.Run(Sub()
                     Assert.False(OkEnabled(editor))
                     pick()
                     ' lbOK_Click saves the stock, and only this save spends the order sheet.
                     GameFixture.Invoke(editor, "lbOK_Click")
                 End Sub)

        Dim slot = game.Get(Function() [Shared].Stats.FindProduct(5, 3, 1))
        ' The saved slot for goods 1 reads 1 and 10 in Stat2 and Stat3.
        Assert.Equal(1, slot.Stat2)
        Assert.Equal(10, slot.Stat3)
        Assert.Equal(sheets + 1, game.Get(Function() Spent()))
    End Sub

    <Fact>
    Public Sub DemolishClearsTheBlockAfterTheQuestionAndSpendsAnOrderSheet()
        game.NewGame()
        ' A building of ID 5 is placed first, so a second one of that kind is there to be
        ' demolished.
        game.Run(Sub() [Shared].Population.PlaceBuilding(5, 3, 5, True))
        Dim sheets = game.Get(Function() Spent())

        ' The one dialog is the demolish question; answering はい removes the building.
        Assert.Equal(1, ClickAction(5, 3, LabelTables.BuildAction.Dismantle, "はい"))

        ' The block record stays after demolition, and Slot3 0 marks it empty.
        Assert.Equal(0, game.Get(Function() [Shared].Population.FindBuildingAt(5, 3).Slot3))
        Assert.Equal(sheets + 1, game.Get(Function() Spent()))
    End Sub

    <Fact>
    Public Sub RenovateRaisesTheBuildingLevelForResourcesTimberAndAnOrderSheet()
        game.NewGame()
        game.Run(Sub()
                     [Shared].Player.AddMaterials(300)
                     ' Stock 88 receives the three timber the office's level 2 needs.
                     [Shared].Stats.AddStock(88, 3)
                 End Sub)
        Dim materials = game.Get(Function() [Shared].Player.Materials)
        Dim sheets = game.Get(Function() Spent())

        ' The government office: its level 2 takes 300 resources and three timber (the house's takes no timber).
        Assert.Equal(1, ClickAction(5, 1, LabelTables.BuildAction.Renovate, "はい"))

        Dim office = game.Get(Function() [Shared].Population.FindBuildingAt(5, 1))
        ' After the renovation Slot5, Slot3 and Slot9 each read 2.
        Assert.Equal(2, office.Slot5)
        Assert.Equal(2, office.Slot3)
        Assert.Equal(2, office.Slot9)
        ' All three timber are used, so the stock returns to 0.
        Assert.Equal(0, game.Get(Function() [Shared].Stats.GetStock(88)))
        Assert.Equal(materials - 300, game.Get(Function() [Shared].Player.Materials))
        Assert.Equal(sheets + 1, game.Get(Function() Spent()))
    End Sub

    <Fact>
    Public Sub RaisingTheMaximumLevelPaysFundsAndOrbsAndSpendsAnOrderSheet()
        game.NewGame()
        ' The button is offered only with the orb achievement, whose title this build leaves blank.
        Assert.DoesNotContain(game.Get(Function() [Shared].Population.GetBuildingOptions(5, 3)).Cast(Of FieldRow)(),
                              Function(r) r.GetText(1) = CStr(CInt(LabelTables.BuildAction.Repair)))
        game.Run(Sub()
                     ' 40000 funds and 3 orbs (Renown) pay the level raise from 2 to 3.
                     [Shared].Player.AddFunds(40000)
                     [Shared].Player.AddRenown(3)
                 End Sub)
        Dim funds = game.Get(Function() [Shared].Player.Funds)
        Dim orbs = game.Get(Function() [Shared].Player.Renown)
        Dim sheets = game.Get(Function() Spent())
        Assert.Equal(2, game.Get(Function() [Shared].Population.GetPlotLevel(5, 3)))

        ' force is needed because the button is not offered without the achievement.
        Assert.Equal(1, ClickAction(5, 3, LabelTables.BuildAction.Repair, "はい", True))

        Assert.Equal(3, game.Get(Function() [Shared].Population.GetPlotLevel(5, 3)))
        Assert.Equal(funds - 40000, game.Get(Function() [Shared].Player.Funds))
        Assert.Equal(orbs - 3, game.Get(Function() [Shared].Player.Renown))
        Assert.Equal(sheets + 1, game.Get(Function() Spent()))
    End Sub

    <Fact>
    Public Sub BlockActionsAreRefusedWithTheirReasonAndChangeNothing()
        game.NewGame()
        ' Each reason is the text GetActionBlockReason gives for area 5 and the given block.
        Dim reason = Function(action As LabelTables.BuildAction, block As Integer) game.Get(Function() [Shared].Population.GetActionBlockReason(action, 5, block))
        Assert.Equal("行政府は解体できません", reason(LabelTables.BuildAction.Dismantle, 1))
        Assert.Equal("一般住宅地は最低一つ必要です", reason(LabelTables.BuildAction.Dismantle, 2))
        Assert.StartsWith("改修に必要なものが足りません", reason(LabelTables.BuildAction.Renovate, 2))
        Assert.Contains("宝珠3個が必要です", reason(LabelTables.BuildAction.Repair, 3))

        ' Through the button: the refusal is shown and the government office stays.
        Assert.Equal(1, ClickAction(5, 1, LabelTables.BuildAction.Dismantle, "はい"))
        ' The refusal changes nothing: block 5, 1 still holds building 1.
        Assert.Equal(1, game.Get(Function() [Shared].Population.FindBuildingAt(5, 1).Slot3))

        game.Run(Sub() SpendAllOrders())
        ' Once every sheet is spent, Construct is refused before any other check.
        Assert.Equal("命令書がありません", reason(LabelTables.BuildAction.Construct, 3))
        Assert.Equal(1, ClickAction(5, 3, LabelTables.BuildAction.Construct, "はい"))
        ' The refused Construct shows its one dialog and never opens the build list.
        Assert.False(game.Get(Function() CType(Panel("fConstruct"), Control).Visible))
    End Sub

    ''' <summary>W, 西 (4) and the plot 小区画 (14, 資源100): whether 開発する is enabled.</summary>
    Private Function PickWestDistrict() As Boolean
        ' The District command opens fDistrict, which lists the districts by ID.
        Command(LabelTables.MenuCommand.District)
        Dim district = Panel("fDistrict")
        Return game.Get(Function()
                            ClickRow(district, 4)
                            ' No plot yet: 開発する stays off.
                            Assert.False(OkEnabled(district))
                            ' The plot picker fSection opens from the lbSection click; its handler
                            ' runs with no sender or arguments.
                            GameFixture.Invoke(district, "lbSection_MouseClick", Nothing, Nothing)
                            Dim picker = GameFixture.Field(district, "fSection")
                            ClickRow(picker, 14)
                            ' subEvent_Kettei confirms the plot and returns to fDistrict, whose
                            ' 開発する state then reflects the plot's cost.
                            GameFixture.Invoke(picker, "subEvent_Kettei")
                            Return OkEnabled(district)
                        End Function)
    End Function

    <Fact>
    Public Sub DistrictDevelopmentStartsOnTheChosenPlotAndSpendsAnOrderSheet()
        game.NewGame()
        ' A second district needs its permit (地区拡張) and the plot's resources.
        game.Run(Sub()
                     ' DistrictExpansion lifts the district limit; 100 resources cover plot 14.
                     [Shared].Player.SetUpgrade(LabelTables.RewardKind.DistrictExpansion)
                     [Shared].Player.AddMaterials(100)
                 End Sub)
        Dim sheets = game.Get(Function() Spent())
        Assert.True(PickWestDistrict())
        ' cv_SelectGrid starts the development after the question answered はい.
        game.RunAnswering(Sub() GameFixture.Invoke(Panel("fDistrict"), "cv_SelectGrid"), "はい")

        Assert.True(game.Get(Function() [Shared].Population.HasTech(4)))
        ' District 4 records plot 14, which has four block slots.
        Assert.Equal(14, game.Get(Function() [Shared].Population.GetTechBlock(4)))
        Assert.Equal(4, game.Get(Function() [Shared].Population.CountBlockSlots(14)))
        ' A Slot10 above 0 on block 1 of the new district marks it as still being developed.
        Assert.True(game.Get(Function() [Shared].Population.FindBuildingAt(4, 1).Slot10 > 0))
        Assert.Equal(sheets + 1, game.Get(Function() Spent()))
        ' The 100 resources all go on the plot, leaving 0.
        Assert.Equal(0, game.Get(Function() [Shared].Player.Materials))
    End Sub

    <Fact>
    Public Sub DistrictDevelopmentIsRefusedWithoutResourcesPermitSheetOrWhileBuilding()
        game.NewGame()
        ' 0 resources: 開発する stays off.
        Assert.False(PickWestDistrict())
        game.Run(Sub() [Shared].Player.AddMaterials(100))
        ' Each attempt must reach an enabled 開発する, then shows exactly one refusal and leaves
        ' district 4 undeveloped.
        Dim develop = Function() As Integer
                          Assert.True(PickWestDistrict())
                          Dim answered = game.RunAnswering(Sub() GameFixture.Invoke(Panel("fDistrict"), "cv_SelectGrid"), "はい")
                          Assert.False(game.Get(Function() [Shared].Population.HasTech(4)))
                          Return answered
                      End Function
        ' The district limit (1 / 1 at the start), then no sheet, then a district still being developed:
        ' each refusal's wording is empty in this build, yet it is shown and nothing is developed.
        Assert.Equal(1, develop())
        ' This clears the district limit but takes away the sheets, so the next refusal comes from
        ' the sheets.
        game.Run(Sub()
                     [Shared].Player.SetUpgrade(LabelTables.RewardKind.DistrictExpansion)
                     SpendAllOrders()
                 End Sub)
        Assert.Equal(1, develop())
        game.Run(Sub()
                     ' Tourists 0 gives the sheets back, and Slot10 on the office block marks a
                     ' district still being developed.
                     [Shared].Player.Tourists = 0
                     [Shared].Population.FindBuildingAt(5, 1).Slot10 = 1
                 End Sub)
        Assert.Equal(1, develop())
        ' No refused attempt spent a sheet, so the count is still the 0 set above.
        Assert.Equal(0, game.Get(Function() Spent()))
    End Sub

    <Fact>
    Public Sub DistrictThatCannotBeDevelopedOffersNoPlot()
        game.NewGame()
        Command(LabelTables.MenuCommand.District)
        Dim district = Panel("fDistrict")
        game.Run(Sub()
                     ' 北西 needs 北 or 西 first.
                     ClickRow(district, 1)
                     ' With 北西 chosen before 北 or 西 is developed, the plot label stays hidden, so
                     ' no plot can be picked.
                     Assert.False(CType(GameFixture.Field(district, "lbSection"), LabelBox).Shown)
                     Assert.False(OkEnabled(district))
                 End Sub)
    End Sub

    ''' <summary>Queues one set of goods id in the panel's first free slot through its own picker, and presses 予約する.</summary>
    Private Sub Reserve(ByVal panelName As String, ByVal id As Integer, ByVal save As String)
        ' The two panels save with handlers of different names, so the save handler's name is
        ' passed in save.
        Dim queue = Panel(panelName)
        game.RunAnswering(Sub()
                              ' pRegister opens the panel's own fProductList picker for the first
                              ' free slot.
                              GameFixture.Invoke(queue, "pRegister", Nothing, EventArgs.Empty)
                              Dim picker = GameFixture.Field(queue, "fProductList")
                              ClickRow(picker, id)
                              GameFixture.Invoke(picker, "pProduce")
                              Assert.True(OkEnabled(queue))
                              ' The save runs inside RunAnswering, so its question, or a refusal
                              ' when no sheet is left, is answered with はい.
                              GameFixture.Invoke(queue, save)
                          End Sub, "はい")
    End Sub

    <Fact>
    Public Sub WorkshopAndProcessingPlantSaveTheirQueuesForAnOrderSheetEach()
        game.NewGame()
        game.Run(Sub()
                     ' Goods 21 and 50 must be marked available before the pickers list them.
                     [Shared].Stats.MarkAvailable(21)
                     [Shared].Stats.MarkAvailable(50)
                     ' A turn gives one order sheet; a second one as the kingdom's exchange gives it.
                     [Shared].Player.AddOrders(1)
                 End Sub)
        Dim sheets = game.Get(Function() Spent())

        Command(LabelTables.MenuCommand.Workshop)
        Reserve("fOrderWorkshop", 21, "cv_SelectCommand")
        Command(LabelTables.MenuCommand.Processing)
        Reserve("fOrderFactory", 50, "cv_CLick")

        ' Each queue then holds one order, found by FindUrgentId(1) or FindProcessingId(1), whose
        ' Counter2 is the goods ID.
        Assert.Equal(1, game.Get(Function() [Shared].Stats.UrgentCount()))
        Assert.Equal(21, game.Get(Function() [Shared].Stats.GetUrgentOrder([Shared].Stats.FindUrgentId(1)).Counter2))
        Assert.Equal(1, game.Get(Function() [Shared].Stats.ProcessingCount()))
        Assert.Equal(50, game.Get(Function() [Shared].Stats.GetProcessingOrder([Shared].Stats.FindProcessingId(1)).Counter2))
        ' Two saves spend two sheets, one each.
        Assert.Equal(sheets + 2, game.Get(Function() Spent()))

        ' Opened again, the workshop shows the saved queue.
        Command(LabelTables.MenuCommand.Workshop)
        ' When the workshop opens again it reloads Items from the saved queue, and entry 1 holds
        ' goods 21.
        Assert.Equal(21, game.Get(Function() CType(GameFixture.Field(Panel("fOrderWorkshop"), "Items"), SixCounterSet())(1).Counter2))
    End Sub

    <Fact>
    Public Sub WorkshopQueueIsNotSavedWithoutAnOrderSheet()
        game.NewGame()
        game.Run(Sub()
                     [Shared].Stats.MarkAvailable(21)
                     ' Only the order sheets are removed; goods 21 stays available so the picker
                     ' still offers it.
                     SpendAllOrders()
                 End Sub)
        Dim sheets = game.Get(Function() Spent())
        Command(LabelTables.MenuCommand.Workshop)
        Reserve("fOrderWorkshop", 21, "cv_SelectCommand")

        ' The refused save leaves the urgent queue empty and spends no sheet.
        Assert.Equal(0, game.Get(Function() [Shared].Stats.UrgentCount()))
        Assert.Equal(sheets, game.Get(Function() Spent()))
    End Sub

    <Fact>
    Public Sub TheFollowingTurnsProduceFromTheWorkshopQueue()
        game.NewGame()
        ' The sheet from the new game pays for this queue.
        game.Run(Sub() [Shared].Stats.MarkAvailable(21))
        Command(LabelTables.MenuCommand.Workshop)
        Reserve("fOrderWorkshop", 21, "cv_SelectCommand")
        Dim stock = game.Get(Function() [Shared].Stats.GetStock(21))

        ' Each turn (G, then the report's 戻る) spends the workshop's production power on the order.
        For turn As Integer = 1 To 15
            If game.Get(Function() [Shared].Stats.UrgentCount()) = 0 Then Exit For
            ' G ends the turn, and the report's BackButton returns to the town; dialogs on either
            ' step are answered はい.
            game.RunAnswering(Sub() game.Town.HandleKeyDown(New KeyEventArgs(Keys.G)), "はい")
            game.RunAnswering(Sub() GameFixture.Click(CType(GameFixture.Field(Panel("fResult"), "BackButton"), Control)), "はい")
        Next
        Assert.Equal(0, game.Get(Function() [Shared].Stats.UrgentCount()))
        ' The finished order has added goods 21 to the stock.
        Assert.True(game.Get(Function() [Shared].Stats.GetStock(21)) > stock)
    End Sub

    <Fact>
    Public Sub OrdinanceIsEnactedForAnOrderSheetAndCostsUpkeepFromThen()
        game.NewGame()
        ' A new game starts with no ordinance slots, so one is added first.
        game.Run(Sub() [Shared].Player.AddOrdinanceSlots(1))
        Dim upkeep = game.Get(Function() [Shared].Player.GetUpkeepCost())
        Dim sheets = game.Get(Function() Spent())
        ' The policy's enum value is also its row ID in the ordinance list.
        Dim road = CInt(LabelTables.CityPolicy.RoadMaintenance)

        Command(LabelTables.MenuCommand.Ordinance)
        Dim ordinances = Panel("fRegulation")
        game.Run(Sub()
                     ' The pointer is moved to (100, 80) before the click at the same point, as a
                     ' real pointer would do.
                     GameFixture.Invoke(ordinances, "FcMsMove", ordinances, New MouseEventArgs(MouseButtons.None, 0, 100, 80, 0))
                     GameFixture.Invoke(ordinances, "FcMsClick", ordinances, New MouseEventArgs(MouseButtons.Left, 1, 100, 80, 0))
                     Dim list = GameFixture.Field(ordinances, "fRegulationlist")
                     ClickRow(list, road)
                     ' Entry puts the chosen ordinance in the selected slot, and FcBtnMain then
                     ' enacts it.
                     GameFixture.Invoke(list, "Entry")
                     Assert.True(OkEnabled(ordinances))
                     GameFixture.Invoke(ordinances, "FcBtnMain")
                 End Sub)

        ' Slot 1 now holds road maintenance.
        Assert.Equal(road, game.Get(Function() [Shared].Player.GetDecreeLevel(1)))
        Assert.Equal(sheets + 1, game.Get(Function() Spent()))
        ' Upkeep rises by 100 from the turn the ordinance is enacted.
        Assert.Equal(upkeep + 100, game.Get(Function() [Shared].Player.GetUpkeepCost()))
    End Sub

    <Fact>
    Public Sub OrdinancesNeedASlotAndAnOrderSheet()
        game.NewGame()
        Command(LabelTables.MenuCommand.Ordinance)
        Dim ordinances = Panel("fRegulation")
        ' fNumberMax shows 0 slots at the start of a new game.
        Assert.Equal(0, game.Get(Function() CInt(GameFixture.Field(ordinances, "fNumberMax"))))

        game.Run(Sub()
                     [Shared].Player.AddOrdinanceSlots(1)
                     [Shared].Player.AddDecree(1, CInt(LabelTables.CityPolicy.RoadMaintenance))
                     SpendAllOrders()
                     ' LoadValues reloads the panel so it shows the slot and ordinance added
                     ' directly to the player.
                     GameFixture.Invoke(ordinances, "LoadValues")
                 End Sub)
        ' Repealing asks first; without an order sheet 制定する shows a refusal and keeps the ordinance.
        Dim answered = game.RunAnswering(Sub()
                                             GameFixture.Invoke(ordinances, "FcMsMove", ordinances, New MouseEventArgs(MouseButtons.None, 0, 100, 80, 0))
                                             GameFixture.Invoke(ordinances, "FcMsClick", ordinances, New MouseEventArgs(MouseButtons.Left, 1, 100, 80, 0))
                                             Assert.True(OkEnabled(ordinances))
                                             GameFixture.Invoke(ordinances, "FcBtnMain")
                                         End Sub, "はい")
        ' The two dialogs are the repeal question and then the refusal for the missing sheet.
        Assert.Equal(2, answered)
        ' After the refusal, slot 1 still holds road maintenance.
        Assert.Equal(CInt(LabelTables.CityPolicy.RoadMaintenance), game.Get(Function() [Shared].Player.GetDecreeLevel(1)))
    End Sub
End Class
