''' <summary>
''' Issue 18: save and load (SaveLoadScreen), continue from the title, settings, information, back
''' to the title, the title's sound controls, and closing the window.
''' </summary>
<Collection("game")>
Public Class SaveLoadTests
    Private ReadOnly game As GameFixture

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
    End Sub

    Private ReadOnly Property Screen As SaveLoadScreen
        Get
            Return CType(GameFixture.Field(game.Town, "fSaveLoad"), SaveLoadScreen)
        End Get
    End Property

    Private Function ScreenPart(ByVal name As String) As Control
        Return CType(GameFixture.Field(Screen, name), Control)
    End Function

    Private Shared Function SlotPath(ByVal id As String) As String
        Return Application.StartupPath & "\Save\ieokp_" & id & ".sav"
    End Function

    ''' <summary>The seven parts' states in the order SaveData joins them.</summary>
    Private Shared Function PartStates() As String()
        Return {[Shared].Player.SerializeState(), [Shared].Stats.Serialize(), [Shared].Kingdom.Serialize(), [Shared].Population.Serialize(),
                [Shared].Turns.Serialize(), [Shared].Satisfaction.Serialize(), [Shared].Military.Serialize()}
    End Function

    ''' <summary>The player points at a row of the slot list and clicks it (row 0 is slot 1 on the first page).</summary>
    Private Sub ClickRow(ByVal row As Integer)
        game.Run(Sub() ClickRowOnUiThread(row))
    End Sub

    Private Sub ClickRowOnUiThread(ByVal row As Integer, Optional ByVal grid As Control = Nothing)
        If grid Is Nothing Then grid = ScreenPart("cList")
        GameFixture.Invoke(grid, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 100, 30 + row * 20, 0))
        GameFixture.Invoke(grid, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 100, 30 + row * 20, 0))
    End Sub

    Private Sub Command(ByVal menu As LabelTables.MenuCommand)
        game.Run(Sub() GameFixture.Invoke(game.Town, "ExecuteCommand", menu))
    End Sub

    ''' <summary>Picks a slot's row and presses セーブ/ロード, answering the confirmation はい.</summary>
    Private Sub ChooseAndConfirm(ByVal row As Integer)
        ClickRow(row)
        Assert.True(game.Get(Function() ScreenPart("cCmd").Enabled))
        Assert.Equal(1, game.RunAnswering(Sub() GameFixture.Click(ScreenPart("cCmd")), "はい"))
    End Sub

    <Fact>
    Public Sub SavingWritesTheSlotAndLoadingRestoresEveryPartsState()
        game.NewGame()
        [Shared].Options.DeleteFile(SlotPath("24"))
        game.Run(Sub() [Shared].Player.SpendFunds(1234))
        Dim funds As Integer = [Shared].Player.Funds

        ' Z, slot 24, セーブ, はい: the file is written and its row shows the turn and the funds.
        Command(LabelTables.MenuCommand.Save)
        Assert.Equal("セーブ", game.Get(Function() ScreenPart("cCmd").Text))
        ChooseAndConfirm(23)
        Assert.True([Shared].Options.FileExists(SlotPath("24")))
        Dim grid = CType(ScreenPart("cList"), GridBox)
        Assert.Equal("1年目春1turn", game.Get(Function() grid.GetCell(23, 2)))
        Assert.Equal(CStr(funds), game.Get(Function() grid.GetCell(23, 8)))
        Dim saved As String() = PartStates()
        ' ゲームへ戻る leaves the screen.
        game.Run(Sub() GameFixture.Click(ScreenPart("cBack")))
        Assert.False(game.Get(Function() ScreenPart("Disp").Visible))

        ' Another game with every part changed, then X, slot 24, ロード, はい: every part is back as
        ' saved and the town shows.
        game.NewGame()
        game.Run(Sub()
                     [Shared].Player.AddFunds(777)
                     [Shared].Stats.AddStock(1, 5)
                     [Shared].Population.DemolishBuilding(5, 2)
                     [Shared].Satisfaction.StartRecruitment(LabelTables.Occupation.Farmer)
                 End Sub)
        Dim changed As String() = PartStates()
        For part As Integer = 0 To 6
            Assert.NotEqual(saved(part), changed(part))
        Next
        Command(LabelTables.MenuCommand.Load)
        Assert.Equal("ロード", game.Get(Function() ScreenPart("cCmd").Text))
        ChooseAndConfirm(23)
        Assert.Equal(saved, PartStates())
        Assert.Equal(funds, [Shared].Player.Funds)
        Assert.False(game.Get(Function() ScreenPart("Disp").Visible))
        Assert.True(game.Get(Function() CType(GameFixture.Field(game.Town, "MenuEnabled"), Boolean)))
    End Sub

    <Fact>
    Public Sub AnEmptySlotOrAHeaderOfAnotherBuildCannotBeLoaded()
        game.NewGame()
        [Shared].Options.DeleteFile(SlotPath("21"))
        ' A header of 14 fields must end in the trial's key; one of 13 fields is listed as it is.
        Dim fields As String = "5\1\0\0\0\0\4000\1\50\0\0:00:00\2026/01/01 00:00:00\1.00"
        Dim header(479) As Byte
        Dim other As Byte() = System.Text.Encoding.Unicode.GetBytes(fields & "\ieokp")
        Array.Copy(other, header, other.Length)
        [Shared].Options.WriteAll(SlotPath("22"), header)
        Dim older(479) As Byte
        Dim thirteen As Byte() = System.Text.Encoding.Unicode.GetBytes(fields)
        Array.Copy(thirteen, older, thirteen.Length)
        [Shared].Options.WriteAll(SlotPath("23"), older)

        Command(LabelTables.MenuCommand.Load)
        Dim grid = CType(ScreenPart("cList"), GridBox)
        Assert.Equal("No DATA", game.Get(Function() grid.GetCell(20, 2)))
        Assert.Equal("No DATA", game.Get(Function() grid.GetCell(21, 2)))
        Assert.Equal("Error13", game.Get(Function() grid.GetCell(21, 3)))
        Assert.Equal("1年目春6turn", game.Get(Function() grid.GetCell(22, 2)))

        ' Clicking the empty slot, or the other build's, leaves ロード off.
        For Each row In {20, 21}
            ClickRow(row)
            Assert.False(game.Get(Function() ScreenPart("cCmd").Enabled))
        Next
        ' A right click leaves the list.
        game.Run(Sub() GameFixture.Invoke(ScreenPart("Disp"), "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)))
        Assert.False(game.Get(Function() ScreenPart("Disp").Visible))
        [Shared].Options.DeleteFile(SlotPath("22"))
        [Shared].Options.DeleteFile(SlotPath("23"))
    End Sub

    <Fact>
    Public Sub ContinueFromTheTitleLoadsASaveIntoTheTown()
        game.NewGame()
        game.Run(Sub() [Shared].Player.SpendFunds(321))
        Command(LabelTables.MenuCommand.Save)
        ChooseAndConfirm(24)
        Dim saved As String() = PartStates()
        game.Run(Sub() [Shared].Player.SpendFunds(100))

        ' タイトルへ (いいえ keeps the list, はい goes to the title menu), then 続きから.
        Dim toTitle = ScreenPart("cTitle")
        game.RunAnswering(Sub() GameFixture.Click(toTitle), "いいえ")
        Assert.True(game.Get(Function() ScreenPart("Disp").Visible))
        game.RunAnswering(Sub() GameFixture.Click(toTitle), "はい")
        Assert.True(game.Get(Function() game.Title.Visible))
        game.Run(Sub() GameFixture.Click(game.VisibleLabels("続きから")(0)))
        Assert.False(game.Get(Function() game.Title.Visible))
        Assert.Equal("ロード", game.Get(Function() ScreenPart("cCmd").Text))
        ' From the title there is no game to go back to.
        Assert.False(game.Get(Function() ScreenPart("cBack").Enabled))
        ChooseAndConfirm(24)
        Assert.Equal(saved, PartStates())
        Assert.True(game.Get(Function() CType(GameFixture.Field(game.Town, "Disp"), PictureBox).Visible))
        ' The title menu back as the start shows it, for the other tests.
        game.Run(Sub() game.Title.ShowMenu())
    End Sub

    <Fact>
    Public Sub BackToTheTitleThenANewGameStartsClean()
        game.NewGame()
        Dim fresh As Integer = [Shared].Player.Funds
        game.Run(Sub() [Shared].Player.SpendFunds(1000))
        Command(LabelTables.MenuCommand.Save)
        game.RunAnswering(Sub() GameFixture.Click(ScreenPart("cTitle")), "はい")
        Assert.True(game.Get(Function() game.Title.Visible))
        Assert.Single(game.Get(Function() game.VisibleLabels("始めから")))

        game.RunAnswering(Sub() GameFixture.Click(game.VisibleLabels("始めから")(0)), "はい")
        Assert.Equal(0, [Shared].Player.TurnCount)
        Assert.Equal(fresh, [Shared].Player.Funds)
        Assert.False(game.Get(Function() game.Title.Visible))
        game.Run(Sub() game.Title.ShowMenu())
    End Sub

    <Fact>
    Public Sub SettingsAreKeptInTheConfigAndReadBackFromSettingXml()
        game.NewGame()
        Command(LabelTables.MenuCommand.Settings)
        Dim settings = GameFixture.Field(game.Town, "fSetting")
        Dim alertOff = CType(GameFixture.Field(settings, "alert表示消"), LabelBox())
        Dim confirmOff = CType(GameFixture.Field(settings, "新規表示消"), LabelBox())
        Dim snapOff = CType(GameFixture.Field(settings, "cMCOff"), Control)
        Dim before = {[Shared].Config("alertmoney"), [Shared].Config("checkrest"), [Shared].Config("movecursol")}
        Try
            ' オフ for the money warning, the rest confirmation and cursor snapping.
            game.Run(Sub()
                         GameFixture.Click(alertOff(0))
                         GameFixture.Click(confirmOff(0))
                         GameFixture.Click(snapOff)
                     End Sub)
            Assert.Equal("1", [Shared].Config("alertmoney"))
            Assert.Equal("1", [Shared].Config("checkrest"))
            Assert.Equal(CStr(False), [Shared].Config("movecursol"))
            Assert.True(alertOff(0).DrawBorder)

            ' Written as the window's close writes them, and read as the next start reads them.
            [Shared].Config.Save()
            Dim nextStart As New ConfigStore()
            Assert.True(nextStart.Load(Application.StartupPath & "\setting.xml"))
            Assert.Equal("1", nextStart("alertmoney"))
            Assert.Equal("1", nextStart("checkrest"))
            Assert.Equal(CStr(False), nextStart("movecursol"))
        Finally
            [Shared].Config("alertmoney") = before(0)
            [Shared].Config("checkrest") = before(1)
            [Shared].Config("movecursol") = before(2)
            [Shared].Config.Save()
            game.Run(Sub() GameFixture.Invoke(settings, "UpdateButtonData"))
        End Try
    End Sub

    <Fact>
    Public Sub TheTitleMenuPaintsItsPictureAndItsEntries()
        ' Mono draws a 24-bit picture onto a window as nothing; the title's is 32-bit.
        Assert.Equal(Imaging.PixelFormat.Format32bppArgb, game.Get(Function() game.Title.Image.PixelFormat))
        ' Each entry's text paints (Mono paints none in a label shorter than its font's line).
        For Each name In {"lblStart", "lblContinue", "lblBgmValue", "lblSeValue"}
            Assert.True(Inked(CType(GameFixture.Field(game.Title, name), Label)) > 0, name)
        Next
    End Sub

    ''' <summary>The pixels of a label's text colour that it paints.</summary>
    Private Function Inked(ByVal c As Label) As Integer
        Return game.Get(Function()
                            Dim n As Integer = 0
                            Using b As New Bitmap(c.Width, c.Height)
                                c.DrawToBitmap(b, New Rectangle(0, 0, c.Width, c.Height))
                                For x = 0 To c.Width - 1
                                    For y = 0 To c.Height - 1
                                        If b.GetPixel(x, y).ToArgb() = c.ForeColor.ToArgb() Then n += 1
                                    Next
                                Next
                            End Using
                            Return n
                        End Function)
    End Function

    <Fact>
    Public Sub TheTitlesSlidersSetTheVolumesAndTheNotePlaysAnEffect()
        Dim before = {[Shared].Config("bgm"), [Shared].Config("se")}
        Try
            MoveSliders(game.Title, 73, 40)
            Assert.Equal("73", [Shared].Config("bgm"))
            Assert.Equal(73, [Shared].Sounds.BgmVolume)
            Assert.Equal("40", [Shared].Config("se"))
            Assert.Equal(40, [Shared].Sounds.SeVolume)
            Assert.Equal("73", game.Get(Function() CType(GameFixture.Field(game.Title, "lblBgmValue"), Label).Text))

            game.Run(Sub() GameFixture.Click(CType(GameFixture.Field(game.Title, "cPlay"), Control)))
            Assert.True([Shared].Sounds.IsTrackPlaying("お金"))
            game.Run(Sub() [Shared].Sounds.StopAll())
            ' At volume 0 the note plays nothing.
            game.Run(Sub()
                         CType(GameFixture.Field(game.Title, "cSE"), ImageSlider)(False) = 0
                         GameFixture.Click(CType(GameFixture.Field(game.Title, "cPlay"), Control))
                     End Sub)
            Assert.False([Shared].Sounds.IsTrackPlaying("お金"))
        Finally
            MoveSliders(game.Title, CInt(before(0)), CInt(before(1)))
        End Try
    End Sub

    ''' <summary>Moves a screen's BGM and SE sliders (the title's or the settings').</summary>
    Private Sub MoveSliders(ByVal screen As Object, ByVal bgm As Integer, ByVal se As Integer)
        game.Run(Sub()
                     CType(GameFixture.Field(screen, "cBGM"), ImageSlider)(False) = bgm
                     CType(GameFixture.Field(screen, "cSE"), ImageSlider)(False) = se
                 End Sub)
    End Sub

    <Fact>
    Public Sub TheSettingsSlidersSetTheVolumesAndShowTheirValues()
        game.NewGame()
        Command(LabelTables.MenuCommand.Settings)
        Dim settings = GameFixture.Field(game.Town, "fSetting")
        Dim before = {[Shared].Config("bgm"), [Shared].Config("se")}
        Try
            MoveSliders(settings, 73, 0)
            game.Run(Sub() GameFixture.Click(CType(GameFixture.Field(settings, "cPlay"), Control)))
            Assert.Equal(73, [Shared].Sounds.BgmVolume)
            Assert.Equal(0, [Shared].Sounds.SeVolume)
            ' At volume 0 its ♪ plays nothing.
            Assert.False([Shared].Sounds.IsTrackPlaying("お金"))
            Assert.True(Inked(CType(GameFixture.Field(settings, "cBGMValue"), Label)) > 0)
        Finally
            MoveSliders(game.Title, CInt(before(0)), CInt(before(1)))
        End Try
    End Sub

    <Fact>
    Public Sub AutosaveWritesItsThreeSlotsInTurnAndEachRowLoadsItsOwn()
        game.NewGame()
        For Each id In {"0", "00", "000"}
            [Shared].Options.DeleteFile(SlotPath(id))
        Next
        Dim report = CType(GameFixture.Field(game.Town, "fResult"), ResourcePanel)
        ' From the season's 11th turn (of 12), three turns: each saves the next autosave slot.
        game.Run(Sub()
                     [Shared].Config("autosave") = CStr(True)
                     [Shared].Config("autosaveswitch") = "0"
                     [Shared].Player.TurnCount = [Shared].Events.ReadCounter1() - 2
                     For turn As Integer = 1 To 3
                         report.BeginNextTurn()
                     Next
                     report.Visible = False
                 End Sub)
        Command(LabelTables.MenuCommand.Load)
        Dim grid = CType(ScreenPart("cList"), GridBox)
        Assert.Equal({"0", "00", "000"}, game.Get(Function() {grid.GetCell(25, 1), grid.GetCell(26, 1), grid.GetCell(27, 1)}))
        Assert.Equal({"1年目春12turn", "1年目夏1turn", "1年目夏2turn"}, game.Get(Function() {grid.GetCell(25, 2), grid.GetCell(26, 2), grid.GetCell(27, 2)}))
        ChooseAndConfirm(26)
        Assert.Equal([Shared].Events.ReadCounter1(), [Shared].Player.TurnCount)

        ' Switched off: the turn saves nothing.
        [Shared].Options.DeleteFile(SlotPath("0"))
        game.Run(Sub()
                     [Shared].Config("autosave") = CStr(False)
                     report.BeginNextTurn()
                     report.Visible = False
                     [Shared].Config("autosave") = CStr(True)
                 End Sub)
        Assert.False([Shared].Options.FileExists(SlotPath("0")))
    End Sub

    <Fact>
    Public Sub InformationOpensEveryTabOnTheGamesRecords()
        game.NewGame()
        Command(LabelTables.MenuCommand.Info)
        Dim info = CType(GameFixture.Field(game.Town, "fInfomation"), Control)
        Assert.True(game.Get(Function() info.Visible))
        Dim tabs = CType(GameFixture.Field(info, "tabLabels"), LabelBox())
        Dim names = CType(GameFixture.Field(info, "tabNames"), String())
        Dim grid = CType(GameFixture.Field(info, "List"), GridBox)
        Dim listed As New Dictionary(Of String, Integer)
        For Each tabBox In tabs
            game.Run(Sub() GameFixture.Click(tabBox))
            listed(names(CInt(tabBox.Tag))) = game.Get(Function() If(grid.Visible, grid.LastRowIndex + 1, 0))
        Next
        ' The list tabs read the game's tables and records: the trade cities, the two first
        ' horses, and the upkeep of the town's two first buildings.
        Assert.Equal([Shared].Events.GetEvents().Count, listed("都市"))
        Assert.Equal(2, listed("馬車馬"))
        Assert.Equal(2, listed("維持費"))
        Assert.Equal(0, listed("統計"))
        game.Run(Sub() GameFixture.Click(tabs(Array.IndexOf(names, "都市"))))
        Dim firstCity = CType([Shared].Events.GetEvents()(1), ElevenPartRecord)
        Assert.Equal(CStr(firstCity.Value1), game.Get(Function() grid.GetCellByHeader(0, "ID")))
        ' No 情報 list has a 選択 column: a click on a row leaves the city's name in place.
        Dim cityName = game.Get(Function() grid.GetCellByHeader(0, "都市"))
        game.Run(Sub() ClickRowOnUiThread(0, grid))
        Assert.Equal(cityName, game.Get(Function() grid.GetCellByHeader(0, "都市")))
    End Sub

    <Fact>
    Public Sub ClosingTheWindowIsRefusedWhileADialogIsOpen()
        game.NewGame()
        Command(LabelTables.MenuCommand.Save)
        Dim duringDialog As FormClosingEventArgs = Nothing
        ' The close attempt comes while the save confirmation is open; いいえ then closes it.
        game.RunAnswering(Sub()
                              Dim attempt As New Windows.Forms.Timer With {.Interval = 50}
                              AddHandler attempt.Tick, Sub()
                                                           attempt.Stop()
                                                           duringDialog = New FormClosingEventArgs(CloseReason.UserClosing, False)
                                                           GameFixture.Invoke(game.Form, "Form1_FormClosing", game.Form, duringDialog)
                                                       End Sub
                              attempt.Start()
                              ClickRowOnUiThread(0)
                              GameFixture.Click(ScreenPart("cCmd"))
                          End Sub, "いいえ")
        Assert.True(duringDialog.Cancel)
        Dim afterDialog As New FormClosingEventArgs(CloseReason.UserClosing, False)
        game.Run(Sub() GameFixture.Invoke(game.Form, "Form1_FormClosing", game.Form, afterDialog))
        Assert.False(afterDialog.Cancel)
        game.Run(Sub() GameFixture.Click(ScreenPart("cBack")))
    End Sub
End Class
