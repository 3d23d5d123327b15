''' <summary>
''' The horse menu (CommandPanel, 馬車馬): its eight jobs through the panels' own handlers, and the
''' rules of breeding, order sheets and trade routes they rest on.
''' </summary>
<Collection("game")>
Public Class HorseTests
    ''' <summary>
    ''' One fixture instance is shared by every test in the "game" collection, so state carries from
    ''' test to test; each test here begins with NewGame to start from a fresh session.
    ''' </summary>
    Private ReadOnly game As GameFixture

    ''' <summary>
    ''' xUnit passes in the collection's GameFixture, the one whose UI thread already runs MainForm.
    ''' </summary>
    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
    End Sub

    Private ReadOnly Property Menu As CommandPanel
        Get
            ' Read through reflection from the town screen; Field also tries the "_" name, so a
            ' WithEvents field is found by its plain name.
            Return CType(GameFixture.Field(game.Town, "fHorse"), CommandPanel)
        End Get
    End Property

    Private Function Panel(ByVal name As String) As Control
        ' The cast to Control lets tests read or set Visible on any of the menu's panels.
        Return CType(GameFixture.Field(Menu, name), Control)
    End Function

    ''' <summary>Hovers and clicks command n (1 = rename … 9 = reserve); returns the dialogs answered.</summary>
    Private Function Command(ByVal n As Integer) As Integer
        ' The menu is read once so that the opening call and the click below act on the same
        ' panel.
        Dim p As CommandPanel = Menu
        ' The town's 馬車馬 button opens the menu first.
        If Not Shown(p) Then game.Run(Sub() GameFixture.Invoke(game.Town, "ExecuteCommand", LabelTables.MenuCommand.Horse))
        ' Commands sit in two columns 640 apart and rows 70 apart from (120, 85). For example, n =
        ' 6 gives (n - 1) Mod 2 = 1 and (n - 1) \ 2 = 2, so the point is (760, 225).
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, 120 + 640 * ((n - 1) Mod 2), 85 + 70 * ((n - 1) \ 2), 0)
        ' Hover then click through the panel's own mouse handlers, as the mouse would. Any dialog
        ' that opens is answered はい, and the count returned lets tests tell a refusal message (1)
        ' from a silent open (0).
        Return game.RunAnswering(Sub()
                                     GameFixture.Invoke(p, "fMsMove", p, e)
                                     GameFixture.Invoke(p, "FcMsClick", p, e)
                                 End Sub, "はい")
    End Function

    ''' <summary>Clicks a row of a panel's grid, as GridBox does: the row is checked and CellClicked raised.</summary>
    Private Sub Pick(ByVal owner As Object, ByVal row As Integer, Optional ByVal list As String = "List")
        ' CheckSelect toggles the row's check, so picking the same row twice unchecks it. The
        ' handler is found by the grid's field name, e.g. "FirstList_CellClicked", and gets the
        ' row and column 0.
        game.Run(Sub()
                     GameFixture.Invoke(GameFixture.Field(owner, list), "CheckSelect", row)
                     GameFixture.Invoke(owner, list & "_CellClicked", row, 0)
                 End Sub)
    End Sub

    Private Function RowOf(ByVal owner As Object, ByVal id As Integer, Optional ByVal list As String = "List") As Integer
        ' Scans the grid's rows in order for the ID column's value and returns the first match, or
        ' -1 when no row holds that ID.
        Dim grid As GridBox = CType(GameFixture.Field(owner, list), GridBox)
        For i As Integer = 0 To grid.LastRowIndex
            If CInt(grid.GetCellByHeader(i, "ID")) = id Then Return i
        Next
        Return -1
    End Function

    Private Function OkEnabled(ByVal owner As Object) As Boolean
        ' Read on the UI thread through Get, so the panel's state is seen after its handlers have
        ' run.
        Return game.Get(Function() CType(GameFixture.Field(owner, "OkButton"), Control).Enabled)
    End Function

    ''' <summary>Clicks an enabled OK; returns the dialogs answered.</summary>
    Private Function Ok(ByVal owner As Object) As Integer
        ' The assert makes a disabled OK fail the test, rather than let a click that the game
        ' would ignore pass unnoticed.
        Assert.True(OkEnabled(owner))
        Return game.RunAnswering(Sub() GameFixture.Click(CType(GameFixture.Field(owner, "OkButton"), Control)), "はい")
    End Function

    Private Function Shown(ByVal c As Object) As Boolean
        ' The cast happens inside the UI-thread call, so callers can pass any panel field as
        ' Object.
        Return game.Get(Function() CType(c, Control).Visible)
    End Function

    <Fact>
    Public Sub NewGameHasAMatureStallionAndMare()
        game.NewGame()
        ' A new game has two living horses, one of each sex value.
        Assert.Equal(2, [Shared].Turns.CountLiving())
        Assert.Equal(1, [Shared].Turns.CountHorsesBySex(1))
        Assert.Equal(1, [Shared].Turns.CountHorsesBySex(2))
    End Sub

    <Fact>
    Public Sub RenameRefusesAnEmptyNameAndRenames()
        game.NewGame()
        ' Command 1 opens the rename panel, fChangeName.
        Command(1)
        Dim p = Panel("fChangeName")
        Assert.True(Shown(p))
        Pick(p, 0)
        ' The horse's ID is kept so the new name can be checked against the game's state after OK.
        Dim id As Integer = CInt(game.Get(Function() CType(GameFixture.Field(p, "List"), GridBox).GetCellByHeader(0, "ID")))
        Dim box As TextBox = CType(GameFixture.Field(p, "txtName"), TextBox)
        game.Run(Sub() box.Text = "Kaze")
        game.Run(Sub() box.Text = "")
        ' Clearing the box after a name was typed must disable OK, so an empty name can never be
        ' confirmed.
        Assert.False(OkEnabled(p))
        game.Run(Sub() box.Text = "Kaze")
        ' Unchecking the horse turns OK off again, and checking it turns OK back on for the name typed.
        Pick(p, 0)
        Assert.False(OkEnabled(p))
        Pick(p, 0)
        ' With a name typed and the horse checked, OK renames that horse.
        Ok(p)
        Assert.Equal("Kaze", [Shared].Turns.GetHorseName(id))
    End Sub

    <Fact>
    Public Sub ReturnToLabyrinthSpendsASheetAndThenIsRefused()
        game.NewGame()
        Command(2)
        Dim p = Panel("fHorseRemove")
        ' Horse ID 2 is the mare, since the mare count drops to 0 after she is returned.
        Pick(p, RowOf(p, 2))
        ' The one dialog is the confirmation; the return spends the new game's only order sheet.
        Assert.Equal(1, Ok(p))
        Assert.Equal(1, [Shared].Turns.CountLiving())
        Assert.Equal(0, [Shared].Turns.CountHorsesBySex(2))
        Assert.False([Shared].Player.HasSpareOrders())
        ' No sheet left: the message, and the list stays shut.
        Assert.Equal(1, Command(2))
        Assert.False(Shown(p))
    End Sub

    <Fact>
    Public Sub HorsePickersWithNoHorseToOfferSayWhy()
        game.NewGame()
        ' The notice area of the horse picker; WhitePixels counts near-white pixels there, i.e.
        ' text drawn on the dimmed panel.
        Dim notice As New Rectangle(20, 60, 300, 20)
        ' タカネ (city 2) lies 5 away, beyond the SP of a new game's horses.
        Command(6)
        Dim p = Panel("fSellTrade")
        game.Run(Sub()
                     ' Choosing the far city first makes the horse picker filter by reach, which
                     ' leaves it empty.
                     GameFixture.Invoke(p, "fCity_DestinationChanged", 2)
                     GameFixture.Invoke(p, "lHorse_Click")
                 End Sub)
        Assert.True(game.Get(Function() GameFixture.WhitePixels(GameFixture.Field(p, "fHorse"), notice)) > 0)
        ' No horse idle for 迷宮へ返す.
        game.Run(Sub()
                     ' With both horses gone, the return picker has none to list and must show its
                     ' notice.
                     [Shared].Turns.RemoveHorse(1)
                     [Shared].Turns.RemoveHorse(2)
                 End Sub)
        Command(2)
        Assert.True(game.Get(Function() GameFixture.WhitePixels(Panel("fHorseRemove"), notice)) > 0)
    End Sub

    <Fact>
    Public Sub BreedingNeedsBothHorsesAndTheFoalComesAfterTheDataTurns()
        game.NewGame()
        Command(3)
        Dim p = Panel("fMating")
        ' Only one list picked keeps OK off, since breeding needs both horses.
        Pick(p, 0, "FirstList")
        Assert.False(OkEnabled(p))
        Pick(p, 0, "SecondList")
        Ok(p)
        Assert.False([Shared].Player.HasSpareOrders())
        Assert.Equal(0, [Shared].Turns.CountHorsesBySex(2))
        ' The foal's wait comes from the game data: horse 3 is created with Counter equal to that
        ' value.
        Dim turns As Integer = [Shared].Events.ReadCounter4()
        Assert.Equal(turns, [Shared].Turns.FindHorse(3).Counter)
        Dim messages As New Collection
        ' The horse count stays at two for every turn of the wait, so the foal appears only after
        ' the last AdvanceTurn.
        For i As Integer = 1 To turns
            Assert.Equal(2, [Shared].Turns.CountLiving())
            [Shared].Turns.AdvanceTurn(messages)
        Next
        Assert.Equal(3, [Shared].Turns.CountLiving())
        ' After the birth both parents carry Threshold 1, and the mare counts among the mares
        ' again.
        Assert.Equal(1, [Shared].Turns.FindHorse(2).Threshold)
        Assert.Equal(1, [Shared].Turns.FindHorse(1).Threshold)
        Assert.Equal(1, [Shared].Turns.CountHorsesBySex(2))
    End Sub

    <Fact>
    Public Sub BreedingByMareListsTheStallionsAndBreeds()
        game.NewGame()
        Command(4)
        Dim p = Panel("fHorseRating")
        Pick(p, 0)
        Ok(p)
        ' OK on the mare opens the stallion picker, fTargetHorse, nested in the rating panel.
        Dim mating As Control = CType(GameFixture.Field(p, "fTargetHorse"), Control)
        Assert.True(Shown(mating))
        ' The only stallion, ID 1, is listed in the first row.
        Assert.Equal(0, RowOf(mating, 1))
        Pick(mating, 0)
        Ok(mating)
        Assert.False(Shown(p))
        ' Breeding closes the rating panel, raises the mare's Level11 to 3 and gives the foal, ID
        ' 3, a Gain of 2.
        Assert.Equal(3, [Shared].Turns.FindHorse(2).Level11)
        Assert.Equal(2, [Shared].Turns.FindHorse(3).Gain)
        Assert.Equal(1, [Shared].Turns.FindHorse(1).Threshold)
    End Sub

    <Fact>
    Public Sub BreedingByStallionScoresEachMareAsTheDam()
        game.NewGame()
        ' The loop leaves the mare exactly one trait, index 0, with flags B and C cleared. With
        ' Range 100 she is far from the age rule, so the later score change comes from that one
        ' trait alone.
        Dim mare As ControllerSettings = [Shared].Turns.FindHorse(2)
        game.Run(Sub()
                     For i As Integer = 0 To 4
                         mare(i) = (i = 0)
                         mare.SetFlagB(i, False)
                         mare.SetFlagC(i, False)
                     Next
                     mare.Range = 100
                 End Sub)
        Command(5)
        Dim p = Panel("fHorseRating")
        Pick(p, 0)
        Ok(p)
        Dim mating As Control = CType(GameFixture.Field(p, "fTargetHorse"), Control)
        ' Reads the 相性 score from the row of the mare, ID 2, in the stallion's list of dams.
        Dim score = Function() CInt(game.Get(Function() CType(GameFixture.Field(mating, "List"), GridBox).GetCellByHeader(RowOf(mating, 2), "相性")))
        Dim young As Integer = score()
        ' A dam with under 30 turns left adds 31 - Range for each of her traits.
        game.Run(Sub() mare.Range = 25)
        ' A second OK rebuilds the list, so the score is computed again with the new Range.
        Ok(p)
        ' Range 25 is under 30, so one trait adds 31 - 25 = 6 to the score.
        Assert.Equal(young + 6, score())
    End Sub

    <Fact>
    Public Sub GoodsRouteStoresRouteAndGoodsAndRunsOn()
        game.NewGame()
        ' Ten of good 1 in stock give the route something to sell.
        [Shared].Stats.AddStock(1, 10)
        Command(6)
        Dim p = Panel("fSellTrade")
        Assert.True(Shown(p))
        ' Each label opens a picker; its OK writes the choice back into fSellTrade.
        game.Run(Sub() GameFixture.Invoke(p, "lCity_Click"))
        Dim city = GameFixture.Field(p, "fCity")
        Pick(city, RowOf(city, 1))
        Ok(city)
        game.Run(Sub() GameFixture.Invoke(p, "lHorse_Click"))
        Dim horse = GameFixture.Field(p, "fHorse")
        Pick(horse, RowOf(horse, 1))
        Ok(horse)
        game.Run(Sub() GameFixture.Invoke(p, "lSell_Click"))
        Dim sell = GameFixture.Field(p, "fSell")
        Pick(sell, RowOf(sell, 1))
        ' A slider amount of 5 sets the goods' quantity on the route.
        game.Run(Sub() CType(GameFixture.Field(sell, "sStorage"), ImageSlider).Value(False) = 5)
        Ok(sell)
        ' The outer OK confirms the route and spends the order sheet.
        Ok(p)

        Assert.Equal(1, [Shared].Stats.ContractCount(LabelTables.CargoKind.Cargo))
        Assert.True([Shared].Stats.HasContractFor(1))
        Assert.False([Shared].Player.HasSpareOrders())
        Dim id As Integer = [Shared].Stats.GetContractItem(1)
        Dim goods As FiveTallySet = CType([Shared].Stats.GetIngredients(id)(1), FiveTallySet)
        ' The stored goods are item 1, amount 5, rate 100, matching the picks above.
        Assert.Equal({1, 5, 100}, {goods.Tally3, goods.Tally4, goods.Tally5})
        ' One of the two horses is now busy on the route, so only one is idle.
        Assert.Equal(1, [Shared].Turns.CountIdle())

        ' The next turn sells the goods from stock (price * city price level * rate) and keeps the
        ' route (no trip limit) and its goods; a save keeps them too.
        Dim report = CType(GameFixture.Field(game.Town, "fResult"), ResourcePanel)
        ' One turn sells 5 of the 10 in stock, and the report's "traderesult" row holds a positive
        ' sale.
        game.Run(Sub() report.BeginNextTurn())
        Assert.Equal(5, [Shared].Stats.GetStock(1))
        Dim sales = CType(GameFixture.Field(report, "報告書データ"), Collection).Cast(Of FieldRow)().First(Function(r) r.GetText(0) = "traderesult")
        Assert.True(CInt(sales.GetText(1)) > 0)
        game.Run(Sub() report.BeginNextTurn())
        Assert.Equal(1, [Shared].Stats.ContractCount(LabelTables.CargoKind.Cargo))
        ' A serialize-deserialize round trip keeps the route's goods and their weight of 5.
        game.Run(Sub() [Shared].Stats.Deserialize([Shared].Stats.Serialize()))
        Assert.Equal(1, [Shared].Stats.GetIngredients(id).Count)
        Assert.Equal(5, [Shared].Stats.GetMaterialWeight(id))
    End Sub

    <Fact>
    Public Sub GoodsRouteRefusesACityBeyondTheHorseOrALoadTooHeavy()
        game.NewGame()
        [Shared].Stats.AddStock(1, 10)
        ' Twenty of good 41, the cannons of the comment below, allow a load heavy enough to
        ' refuse.
        [Shared].Stats.AddStock(41, 20)
        Command(6)
        Dim p = Panel("fSellTrade")
        Dim u As ControllerSettings = [Shared].Turns.FindHorse(1)
        game.Run(Sub()
                     ' Horse, city and goods are set straight through the panel's handlers,
                     ' skipping the pickers.
                     GameFixture.Invoke(p, "fHorse_HorseChosen", 1)
                     GameFixture.Invoke(p, "fCity_DestinationChanged", 2)
                     GameFixture.Invoke(p, "fSell_SellRequested", New FiveTallySet([Shared].TrialTitle) With {.Tally3 = 1, .Tally4 = 1, .Tally5 = 100})
                 End Sub)
        ' City 2 lies 5 away, beyond the SP of a new game's horse.
        Assert.True(u.SecondaryLevel < 5)
        Assert.False(OkEnabled(p))
        ' City 1 is within the horse's reach, so OK comes on with the same goods.
        game.Run(Sub() GameFixture.Invoke(p, "fCity_DestinationChanged", 1))
        Assert.True(OkEnabled(p))
        ' Cannons of weight 10 beyond ScaleByTen(力) * ST.
        Dim many As Integer = [Shared].Turns.ScaleByTen(u.QuaternaryLevel) * u.TertiaryLevel \ 10 + 1
        game.Run(Sub() GameFixture.Invoke(p, "fSell_SellRequested", New FiveTallySet([Shared].TrialTitle) With {.Tally3 = 41, .Tally4 = many, .Tally5 = 100}))
        Assert.False(OkEnabled(p))
    End Sub

    <Fact>
    Public Sub TouristRouteIsRefusedWithoutTheUnlockAndTakesACarriage()
        game.NewGame()
        [Shared].Stats.AddStock(51, 2)
        ' The missing unlock gives one refusal message, and the panel stays shut.
        Assert.Equal(1, Command(7))
        Dim p = Panel("fTransport")
        Assert.False(Shown(p))

        ' This build's achievements carry no titles, so the unlock never comes; the panel is
        ' opened as CommandPanel opens it past its checks.
        [Shared].Turns.FindHorse(1).QuaternaryLevel = 10
        game.Run(Sub() CType(p, CarriageDispatchPanel).ResetSelections())
        game.Run(Sub()
                     GameFixture.Invoke(p, "fCity_DestinationChanged", 1)
                     GameFixture.Invoke(p, "fHorse_HorseChosen", 1)
                     GameFixture.Invoke(p, "lCarry_Click")
                 End Sub)
        Dim carry = GameFixture.Field(p, "fCarry")
        ' Item 51 is the carriage; a passenger route takes one from stock, leaving 1 of 2.
        Pick(carry, RowOf(carry, 51))
        Ok(carry)
        Ok(p)
        Assert.Equal(1, [Shared].Stats.ContractCount(LabelTables.CargoKind.Passenger))
        Assert.Equal(1, [Shared].Stats.GetStock(51))
        Assert.False([Shared].Player.HasSpareOrders())
    End Sub

    <Fact>
    Public Sub CancelDropsCheckedRoutesReturnsTheCarriageAndSpendsOneSheet()
        game.NewGame()
        ' AddContract returns the route's ID, and Tally2 ties the goods row to it, so cancelling
        ' the route can remove its goods.
        Dim cargo As New EightCounterSet([Shared].TrialTitle) With {.Counter2 = 1, .Counter3 = 1, .Flag1 = True, .Counter5 = LabelTables.CargoKind.Cargo}
        Dim id As Integer = [Shared].Stats.AddContract(cargo)
        [Shared].Stats.AddIngredient(New FiveTallySet([Shared].TrialTitle) With {.Tally2 = id, .Tally3 = 1, .Tally4 = 3, .Tally5 = 100})
        ' A passenger route holding carriage 51 as Counter6, so cancelling it can return the
        ' carriage.
        [Shared].Stats.AddContract(New EightCounterSet([Shared].TrialTitle) With {.Counter2 = 2, .Counter3 = 1, .Flag1 = True, .Counter5 = LabelTables.CargoKind.Passenger, .Counter6 = 51})
        Command(8)
        Dim p = Panel("fAbort")
        Pick(p, 0)
        ' Both rows are checked, so one cancellation drops both routes.
        Pick(p, 1)
        Ok(p)
        Assert.Equal(0, [Shared].Stats.ContractCount())
        Assert.Equal(0, [Shared].Stats.GetIngredients(id).Count)
        Assert.Equal(1, [Shared].Stats.GetStock(51))
        ' Tourists counts the sheets spent: cancelling two routes costs one sheet.
        Assert.Equal(1, [Shared].Player.Tourists)
    End Sub

    <Fact>
    Public Sub ReserveRegistersABuildingsMaterialsOrAGoodAndDeletes()
        game.NewGame()
        Command(9)
        Dim p = Panel("fSecureList")
        ' The three menu labels: 0 registers a stocked good, 1 a building's materials, 2 deletes
        ' the checked entry.
        Dim labels() As LabelBox = CType(GameFixture.Field(p, "fMenuLabels"), LabelBox())
        Dim click As New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)
        game.Run(Sub() GameFixture.Invoke(p, "fMouseClick", labels(1), click))
        Dim reg = GameFixture.Field(p, "fSecureTrade")
        ' Spec 3 (行政府 Lv3) needs 木材 5 and 鉄鉱石 3.
        Pick(reg, RowOf(reg, 3))
        Ok(reg)
        ' The building's two materials become two reminders, and item 88 holds the amount of 5.
        Assert.Equal(2, [Shared].Stats.GetReminderReport().Count)
        Assert.Equal(5, [Shared].Stats.GetReminderTotal(88))
        Pick(p, 0)
        game.Run(Sub() GameFixture.Invoke(p, "fMouseClick", labels(2), click))
        ' Deleting the checked first row leaves only the second material.
        Assert.Equal(1, [Shared].Stats.GetReminderReport().Count)
        ' A stocked good, by the slider's count.
        [Shared].Stats.AddStock(1, 10)
        game.Run(Sub() GameFixture.Invoke(p, "fMouseClick", labels(0), click))
        Pick(reg, RowOf(reg, 1))
        ' The slider's 4 is what gets reserved, not the 10 in stock.
        game.Run(Sub() CType(GameFixture.Field(reg, "cSlider"), ImageSlider).Value(False) = 4)
        Ok(reg)
        Assert.Equal(4, [Shared].Stats.GetReminderTotal(1))
    End Sub

    <Fact>
    Public Sub WithoutASheetTheSheetCommandsAndBreedingAreRefused()
        game.NewGame()
        ' Raising Tourists to Orders spends every sheet, so no spare is left.
        [Shared].Player.AddTourists([Shared].Player.Orders - [Shared].Player.Tourists)
        Dim names() As String = {"fHorseRemove", "fMating", "fHorseRating", "fSellTrade", "fTransport", "fAbort"}
        For Each name As String In names
            ' Panels are hidden first, since one left open by an earlier test in the shared
            ' fixture would make the check pass or fail wrongly.
            game.Run(Sub() Panel(name).Visible = False)
        Next
        ' Each sheet command and each breeding command must answer exactly one refusal message.
        For Each n As Integer In {2, 3, 4, 6, 7, 8}
            Assert.Equal(1, Command(n))
        Next
        For Each name As String In names
            Assert.False(Shown(Panel(name)))
        Next
    End Sub

    <Fact>
    Public Sub RoutesBeyondTheMaximumAreRefusedAndCostUpkeep()
        game.NewGame()
        Dim upkeep As Integer = [Shared].Stats.GetUpkeepCost()
        ' Routes are added up to the maximum, so the route command must refuse the next one.
        For i As Integer = 1 To [Shared].Stats.GetMaxSlots()
            [Shared].Stats.AddContract(New EightCounterSet([Shared].TrialTitle) With {.Counter2 = 1, .Flag1 = True, .Counter5 = LabelTables.CargoKind.Cargo})
        Next
        Assert.Equal(1, Command(6))
        Assert.False(Shown(Panel("fSellTrade")))
        ' Routes up to the maximum cost no upkeep.
        Assert.Equal(upkeep, [Shared].Stats.GetUpkeepCost())
        [Shared].Stats.AddContract(New EightCounterSet([Shared].TrialTitle) With {.Counter2 = 2, .Flag1 = True, .Counter5 = LabelTables.CargoKind.Cargo})
        ' One route past the maximum adds 100 to the upkeep.
        Assert.Equal(upkeep + 100, [Shared].Stats.GetUpkeepCost())
    End Sub

    <Fact>
    Public Sub ARetiringHorseDropsItsRoute()
        game.NewGame()
        [Shared].Stats.AddContract(New EightCounterSet([Shared].TrialTitle) With {.Counter2 = 1, .Flag1 = True, .Counter5 = LabelTables.CargoKind.Cargo})
        ' Range 1 makes horse 1 retire on the next AdvanceTurn, and its route must go with it.
        [Shared].Turns.FindHorse(1).Range = 1
        [Shared].Turns.AdvanceTurn(New Collection)
        Assert.Equal(0, [Shared].Stats.ContractCount())
        Assert.Equal(1, [Shared].Turns.CountLiving())
    End Sub
End Class
