' Builds the town view and drives its session-level transitions. The constructor creates Disp to
' fill the parent form, along with the 2120 by 1260 map cache and the fixed area centres. It also
' adds the info panel, the round menu and action buttons, each sub-screen on Disp, and the
' one-second click timer. BeginSession resets the game state and shows the map. ResetToTown is the
' common return path: it clears the selection, repaints, unlocks the menu and blocks clicks for a
' moment. ShowTitle opens the save/load screen in title mode.
Imports System.Drawing.Drawing2D
Partial Public Class TownScreen
    Public Sub New(pParent As Form)
        Disp = New PictureBox
        ' Disp matches the parent's client area and starts filled black.
        Dim pBmp As Bitmap = MiscTools.CreateBitmapFromSize(pParent.ClientSize)
        Dim pInfoBmp As Bitmap
        Dim pMenuBmp() As Bitmap
        Dim pHintBmp As Bitmap
        Dim pActionBmp() As Bitmap
        Dim iSize As Integer
        Using pGr As Graphics = Graphics.FromImage(pBmp)
            pGr.FillRectangle(Brushes.Black, New Rectangle(0, 0, pBmp.Width, pBmp.Height))
        End Using
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(pBmp.Width, pBmp.Height)
            .Image = pBmp
        End With
        pParent.Controls.Add(Disp)
        ' MapX and MapY scroll within this cache, and GetAreaPosition centres the layout on it.
        MapBitmap = MiscTools.CreateBitmap(2120, 1260)
        'エリアの中心座標
        AreaCenters(1) = New Point(1060, 360)
        ' Areas 1 to 13 lie on a grid of half-diamond steps (320 across, 160 down), and several
        ' centres are built from earlier ones; area 3 is (1700, 680) and area 9 is (1060, 1000).
        ' Index 0 stays at (0, 0), and the hit test skips it.
        AreaCenters(2) = New Point(1380, 520)
        AreaCenters(3) = New Point(1700, AreaCenters(1).Y + 320)
        AreaCenters(4) = New Point(740, AreaCenters(2).Y)
        AreaCenters(5) = New Point(AreaCenters(1).X, AreaCenters(3).Y)
        AreaCenters(6) = New Point(AreaCenters(2).X, AreaCenters(2).Y + 320)
        AreaCenters(7) = New Point(420, AreaCenters(3).Y)
        AreaCenters(8) = New Point(AreaCenters(4).X, AreaCenters(6).Y)
        AreaCenters(9) = New Point(AreaCenters(1).X, AreaCenters(1).Y + 640)
        AreaCenters(10) = New Point(420, 360)
        AreaCenters(11) = New Point(1700, 360)
        AreaCenters(12) = New Point(420, AreaCenters(1).Y + 640)
        AreaCenters(13) = New Point(1700, AreaCenters(1).Y + 640)
        ' The area screen draws on Disp as well.
        fArea = New MapScreen(Disp)
        '情報表示
        pInfoBmp = MiscTools.CreateBitmap(240, 200)
        InfoPanel = New PictureBox
        With InfoPanel
            ' InfoPanel's bounds match the bottom-left 240 by 200 region where DrawBlockInfo
            ' draws.
            .Location = New Point(0, Disp.Height - 200)
            .Size = New Size(240, 200)
            .Image = pInfoBmp
            .Visible = False
        End With
        Disp.Controls.Add(InfoPanel)
        'メニューボタンの生成
        ReDim pMenuBmp(MenuButtons.Count - 1)
        ' The catalog sets the number of menu buttons, and button i stands for MenuCommand i,
        ' whose label selects its image.
        For i As Integer = 0 To pMenuBmp.Count - 1
            MenuButtons(i) = New PictureBox
            pMenuBmp(i) = MiscTools.CreateBitmapFromSize(New Size(40, 40))
            Dim pPath As GraphicsPath
            Using pGr As Graphics = Graphics.FromImage(pMenuBmp(i))
                pGr.DrawImage([Shared].Images.Get("システム" & [Shared].Catalog.GetMenuCommandLabel(CType(i, LabelTables.MenuCommand))), 0, 0, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)
            End Using
            pPath = New GraphicsPath
            ' The elliptical Region makes each 40 by 40 button round, so clicks outside the circle
            ' miss it.
            pPath.AddEllipse(New Rectangle(0, 0, 40, 40))
            With MenuButtons(i)
                ' Five buttons per row, 50 pixels apart, starting from (10, 380); button 7 sits at
                ' (110, 430).
                .Location = New Point(10 + (i Mod 5) * 50, 380 + (i \ 5) * 50)
                .Size = New Size(40, 40)
                .Region = New Region(pPath)
                .Image = pMenuBmp(i)
                ' The Tag carries the index that the event handlers read back.
                .Tag = i
                .Visible = True
                AddHandler .MouseEnter, AddressOf MenuButton_MouseEnter
                AddHandler .MouseLeave, AddressOf MenuButton_MouseLeave
                AddHandler .MouseDown, AddressOf MenuButton_MouseDown
            End With
            Disp.Controls.Add(MenuButtons(i))
        Next
        'メニューの説明表示
        pHintBmp = MiscTools.CreateBitmap(350, 20)
        HintBox = New PictureBox
        With HintBox
            ' The hint strip sits just above the first row of menu buttons, running from y 355 to
            ' 375.
            .Location = New Point(10, 355)
            .Size = pHintBmp.Size
            .Image = pHintBmp
            .Visible = False
        End With
        Disp.Controls.Add(HintBox)
        '建設ボタンの生成
        'PictureBox.Tag = ボタン番号を指定
        ReDim pActionBmp(ActionButtons.Count - 1)
        ' Action buttons start black and hidden; ShowActionButtons draws their images and places
        ' them.
        iSize = 30
        For i As Integer = 0 To ActionButtons.Count - 1
            ActionButtons(i) = New PictureBox
            pActionBmp(i) = MiscTools.CreateBitmap(30, 30)
            Dim pPath As GraphicsPath
            Using pGr As Graphics = Graphics.FromImage(pActionBmp(i))
                pGr.FillRectangle(Brushes.Black, New Rectangle(0, 0, iSize, iSize))
            End Using
            pPath = New GraphicsPath
            pPath.AddEllipse(New Rectangle(0, 0, 30, 30))
            With ActionButtons(i)
                .Location = New Point(20 + i * (iSize + 10), 100)
                .Size = New Size(iSize, iSize)
                .Region = New Region(pPath)
                .Image = pActionBmp(i)
                .Visible = False
                .Enabled = True
                .Tag = i
                AddHandler .MouseEnter, AddressOf ActionButton_MouseEnter
                AddHandler .MouseLeave, AddressOf ActionButton_MouseLeave
                AddHandler .MouseDown, AddressOf ActionButton_MouseDown
            End With
            Disp.Controls.Add(ActionButtons(i))
        Next
        '各画面の生成
        fInfomation = New StatisticsPanel(Disp)
        ' Each sub-screen is built on Disp. Because the fields are WithEvents, their Handles
        ' methods are attached as soon as each field is assigned.
        fDistrict = New DistrictPanel(Disp)
        fMating = New BreedingPanel(Disp)
        fExchange = New ExchangePanel(Disp)
        fConstruct = New BuildingPanel(Disp)
        fOrderFactory = New FoodFactoryPanel(Disp)
        fOrderWorkshop = New WorkshopPanel(Disp)
        fRegulation = New RegulationPanel(Disp)
        fHorse = New CommandPanel(Disp)
        fResult = New ResourcePanel(Disp)
        fShop = New ShopStockEditor(Disp)
        fSetting = New SettingsScreen(Disp)
        fNegotiate = New CommandMenuPanel(Disp)
        ' The save/load screen starts on the slot stored in Config "savelist", which must parse as
        ' an integer.
        fSaveLoad = New SaveLoadScreen(Disp, CInt([Shared].Config("savelist")))
        fScene = New ScenarioScreen(Disp)
        fScore = New StatusScreen(Disp)
        ' Starts disabled; ResetToTown enables it, and ShowTimer_Tick switches it off again after
        ' restoring clicks.
        ShowTimer = New Timer
        With ShowTimer
            .Interval = 1000
            .Enabled = False
        End With
        ' Attached by hand because Disp_MouseUp has no Handles clause.
        AddHandler Disp.MouseUp, AddressOf Disp_MouseUp
    End Sub

    ''' <summary>
    ''' ゲーム開始
    ''' </summary>
    Public Sub BeginSession()
        ' Starts the player with NextRandom(1, 1000000), then resets each state object in this
        ' order; Kingdom is initialised from the player's Workers, so Player comes first.
        [Shared].Player.StartNewGame(MiscTools.NextRandom(1, 1000000))
        [Shared].Military.RefreshFromMasterData()
        [Shared].Kingdom.Initialize([Shared].Player.Workers)
        [Shared].Stats.Reset()
        [Shared].Population.InitializeNewGame()
        [Shared].Satisfaction.InitializeDefaults()
        [Shared].Turns.StartNewGame()
        ' Rebuilds and centres the map, then paints it, before unlocking input.
        CenterMap()
        MapPaint()
        MenuEnabled = True
        Disp.Visible = True
        Disp.Enabled = True
        Disp.BringToFront()
        SaveLoadActive = False
        ' An opening dialog with Cancel; OK plays scene 1, which holds scene mode until SceneEnded
        ' returns to town.
        If ShowDialogBox("", True, 0) = DialogResult.OK Then
            PlayScene(1)
        End If
    End Sub

    ''' <summary>
    ''' 街の画面に戻る
    ''' </summary>
    Public Sub ResetToTown()
        Dim pLocation As Point = Disp.Location
        Dim pScreen As Point = Disp.PointToScreen(pLocation)
        ' Calls mouse_event twice with Disp's origin in screen coordinates before the state below
        ' is reset.
        mouse_event(2, pScreen.X, pScreen.Y, 0, 0)
        mouse_event(4, pScreen.X, pScreen.Y, 0, 0)
        ' The selection is cleared before MapPaint, so no block info is drawn.
        SelectedArea = 0
        SelectedBlock = 0
        MapPaint()
        MenuEnabled = True
        HideActionButtons()
        SaveLoadActive = False
        Disp.Enabled = True
        Disp.BringToFront()
        Disp.Focus()
        ' Clicks are refused until the timer's first tick, one second later.
        ShowTimer.Enabled = True
        ClickEnabled = False
    End Sub

    ''' <summary>
    ''' タイトル画面の表示
    ''' </summary>
    Public Sub ShowTitle()
        Disp.Enabled = True
        Disp.BringToFront()
        ' Opens the save/load screen in "title" mode on top of Disp.
        fSaveLoad.Open("title")
    End Sub
End Class
