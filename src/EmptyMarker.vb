''' <summary>
''' Fills [Shared].Images with blank placeholders under the keys the drawing code asks for, since
''' the art is missing. Each is the size of the source rectangle its DrawImage call uses. Keys built
''' from labels or ids follow the LabelTables enums and the loaded game data, so this must run after
''' [Shared].Events.LoadGameData.
''' </summary>
Public Class EmptyMarker
    ''' <summary>
    ''' Returns True once every placeholder is added. Only the town's masksection images carry
    ''' content, because their pixels are read as data.
    ''' </summary>
    Function LoadImages() As Boolean
        With [Shared].Catalog
            '画面・背景
            Blank("mainbar2", 1280, 40, True)
            For s As Integer = 1 To [Shared].Events.ReadCounter5()
                Blank("season" & s, 40, 40)
            Next
            ' A strip of 20x20 faces, one per score rank; GetScoreRank(0) is the lowest rank's y.
            Blank("不満リスト", 20, [Shared].Satisfaction.GetScoreRank(0) + 20)
            Blank("メイン", 2120, 1260, True)
            Blank("地区", 640, 320)
            Blank("塔", 40, 80)
            Blank("壁a", 320, 195)
            Blank("壁b", 320, 195)
            ' DrawAreaMap draws areas 0 to 39.
            For i As Integer = 0 To 39
                Blank("mp" & [Shared].Population.GetMapTileId(i), 660, 340)
            Next
            Blank("行政官部屋", 1280, 720, True)
            ' ScenarioData registers these portrait keys only after the images load.
            Blank("kg25", 192, 192)
            Blank("kg30", 192, 192)
            For Each r As Char In "sabcdef"
                Blank(r & "rank", 400, 400)
            Next

            'エリアの背景: 地形名、探索地の名前(GetLandName)、迷宮
            For Each t As LabelTables.Terrain In [Enum].GetValues(GetType(LabelTables.Terrain))
                Blank(.GetTerrainLabel(t), 1280, 720, True)
            Next
            For Each l As LabelTables.LandForm In [Enum].GetValues(GetType(LabelTables.LandForm))
                Blank(.GetLandFormLabel(l), 1280, 720, True)
            Next
            For Each h As LabelTables.Habitat In [Enum].GetValues(GetType(LabelTables.Habitat))
                Blank(.GetHabitatLabel(h), 1280, 720, True)
            Next
            Blank("迷宮", 1280, 720, True)

            'エリアのタイル: 名前は GetBuildingName が種別・地形・植生から作る
            ' 0 is a plain tile with no spot, and a tile with no habitat.
            Dim habitats As New List(Of Integer) From {0}
            For Each h As LabelTables.Habitat In [Enum].GetValues(GetType(LabelTables.Habitat))
                habitats.Add(h)
            Next
            Dim spots As New List(Of Integer) From {0}
            For Each m As LabelTables.MapSpotType In [Enum].GetValues(GetType(LabelTables.MapSpotType))
                spots.Add(m)
            Next
            For Each spot As Integer In spots
                For Each l As LabelTables.LandForm In [Enum].GetValues(GetType(LabelTables.LandForm))
                    For Each h As Integer In habitats
                        Dim tile As New PlayerStatus([Shared].TrialTitle)
                        tile.Flag14 = True
                        tile.Stat04 = 20
                        tile.Stat05 = spot
                        tile.Stat07 = l
                        tile.Stat17 = h
                        Dim name As String = [Shared].Kingdom.GetBuildingName(tile)
                        If name <> "" Then Blank(name, 130, 120)
                    Next
                Next
            Next
            For n As Integer = 1 To 3 ' VillageState draws these from 1 to 3
                Blank("温度" & n, 25, 25)
                Blank("降水量" & n, 25, 25)
                Blank("肥沃度" & n, 25, 25)
            Next
            Blank("エリア接続w", 20, 100)
            Blank("エリア接続e", 20, 100)
            Blank("エリア接続n", 100, 20)
            Blank("エリア接続s", 100, 20)

            'アイコン・枠
            Blank("星gold15", 15, 15)
            Blank("農民", 18, 18)
            Blank("モンスター遭遇率", 18, 18)
            For Each k As String In New String() {"建設", "修理", "探検アイコン", "大砲威力", "大砲範囲", "弾丸"}
                Blank(k, 20, 20)
            Next
            For Each k As String In New String() {"枠空欄", "枠特産品", "枠船アイテム"}
                Blank(k, 56, 56)
            Next
            Blank("砲弾", 10, 10)
            ' Five 20-px speed buttons cut their slices from one strip.
            Blank("表示速度", 100, 30)
            Blank("表示速度2", 100, 30)
            Blank("表示速度3", 100, 30)
            Blank("地区ブロック", 160, 240)

            'コマンドのボタン
            For Each m As LabelTables.MenuCommand In [Enum].GetValues(GetType(LabelTables.MenuCommand))
                Blank("システム" & .GetMenuCommandLabel(m), 40, 40)
                Blank("システム" & .GetMenuCommandLabel(m) & "2", 40, 40)
            Next
            For Each b As LabelTables.BuildAction In [Enum].GetValues(GetType(LabelTables.BuildAction))
                Blank("ブロック" & .GetBuildActionLabel(b), 30, 30)
                Blank("ブロック" & .GetBuildActionLabel(b) & "2", 30, 30)
            Next
            For Each u As LabelTables.UnitAction In [Enum].GetValues(GetType(LabelTables.UnitAction))
                Blank("タイル" & .GetUnitActionLabel(u), 30, 30)
                Blank("タイル" & .GetUnitActionLabel(u) & "2", 30, 30)
            Next
            For Each d As LabelTables.Direction In [Enum].GetValues(GetType(LabelTables.Direction))
                Blank("タイル移動" & .GetDirectionLabel(d), 30, 30)
                Blank("タイル移動2" & .GetDirectionLabel(d), 30, 30)
            Next

            'データの画像: 商品、財宝、モンスター、建物(種別_レベル)
            For Each item As ItemRecord In [Shared].Events.GetResearches()
                Blank([Shared].Stats.FormatCode(item.Id), 50, 50)
            Next
            For Each treasure As NamedPairRecord In [Shared].Events.GetEffects()
                Blank("ti" & treasure.FirstValue.ToString("000"), 50, 50)
            Next
            For Each monster As SaveRecord In [Shared].Events.GetItemSets()
                Blank("m" & monster.Slot0.ToString("000"), Math.Max(1, monster.Slot8) * 100, Math.Max(1, monster.Slot8) * 100)
            Next
            For Each spec As SaveData In [Shared].Events.GetDialogs()
                Blank(spec.Gold & "_" & spec.Flags, 160, 240)
            Next

            '戦闘・探索の絵(ScreenPainter)
            Blank("兵士_", 150, 150)
            For frame As Integer = 0 To 7
                Blank("兵士_" & frame, 150, 150)
            Next
            Blank("袋", 50, 50)
            Blank("takarabako", 125, 125)
            For Each c As Integer In [Enum].GetValues(GetType(LabelTables.HorseCoat))
                Blank("horse" & c & "_large", 200, 200)
            Next
            ' Trap effects: the size holds every frame a trap shows (steps 1 to 10).
            For Each kind As LabelTables.TrapKind In [Enum].GetValues(GetType(LabelTables.TrapKind))
                Dim te As String = "te" & CInt(kind).ToString("00")
                Blank("sw" & CInt(kind).ToString("00"), 50, 50)
                Select Case kind
                    Case LabelTables.TrapKind.Rockfall
                        Blank(te, 50, 50)
                    Case LabelTables.TrapKind.BigRockfall
                        Blank(te, 300, 200)
                    Case LabelTables.TrapKind.BearTrap
                        Blank(te, 100, 100)
                    Case LabelTables.TrapKind.WoodArrow, LabelTables.TrapKind.IronArrow, LabelTables.TrapKind.PoisonArrow
                        Blank(te, 50, 20)
                    Case LabelTables.TrapKind.Landmine
                        Blank(te, 192 * 5, 192 * 2)
                    Case LabelTables.TrapKind.BigLandmine
                        For stepNo As Integer = 0 To 9
                            Blank(te & "_" & stepNo, 800, 630)
                        Next
                    Case LabelTables.TrapKind.AlarmSwitch, LabelTables.TrapKind.Summon, LabelTables.TrapKind.Curse
                        Blank(te, 240 * 10, 240)
                End Select
            Next
        End With

        '地区の区画マスク: 赤が区画番号、255は区画なし。菱形は DrawAreaMap と同じく区画の左上から
        For Each plot As SaveStatus In [Shared].Events.GetCharacters()
            Dim key As String = "masksection" & plot.Mp
            If Not [Shared].Images.Contains(key) Then
                Dim mask As New Bitmap(640, 320)
                Using g As Graphics = Graphics.FromImage(mask)
                    g.Clear(Color.White)
                End Using
                [Shared].Images.Add(key, mask)
            End If
            Dim dx As Integer = 240 + 20 * plot.Speed - plot.Defense * 20
            Dim dy As Integer = plot.Speed * 10 + plot.Defense * 10
            Using g As Graphics = Graphics.FromImage([Shared].Images.Get(key))
                g.SmoothingMode = Drawing2D.SmoothingMode.None
                Using red As New SolidBrush(Color.FromArgb(plot.Attack, 0, 0))
                    g.FillPolygon(red, New Point() {New Point(dx + 80, dy), New Point(dx, dy + 40), New Point(dx + 80, dy + 80), New Point(dx + 160, dy + 40)})
                End Using
            End Using
        Next

        LoadImages = True
    End Function

    ''' <summary>
    ''' A flat, half-clear grey of the given size, so a screenshot shows where each image lies; a
    ''' backdrop, which the drawing code paints over the last frame, is a plain opaque dark fill.
    ''' </summary>
    Private Sub Blank(ByVal key As String, ByVal width As Integer, ByVal height As Integer, Optional ByVal backdrop As Boolean = False)
        ' Several families share names (a terrain label is also a land form): the first stays, as
        ' ImageCache.Add keeps it, without making a bitmap for the cache to refuse.
        If [Shared].Images.Contains(key) Then Return
        Dim bm As New Bitmap(width, height)
        Using g As Graphics = Graphics.FromImage(bm)
            g.Clear(If(backdrop, Color.FromArgb(32, 32, 32), Color.FromArgb(80, 128, 128, 128)))
        End Using
        [Shared].Images.Add(key, bm)
    End Sub
End Class
