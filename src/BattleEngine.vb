' Runs a turn-based battle between the party and a group of monsters, drawing each step onto a
' supplied Graphics surface. RunBattle stores the party, the leader record and the background path
' in fields, then loops by round: it redraws the field, rolls a first-round surprise, builds a
' priority-ordered turn list, lets each living actor pick targets and deal damage, and finally
' lets surviving monsters try to flee. Every pause goes out through RenderRequested and every
' damage line through MessageLogged, so a host must handle both events. The helpers read the
' fields, so they only work after RunBattle has set them.
Partial Public Class BattleEngine
    ''' <summary>
    ''' Party members for the current battle, set by RunBattle and read by the turn-order, lookup,
    ''' target and title-clearing helpers.
    ''' </summary>
    Private 味方キャラＣ As Collection
    Private 主人公情報 As SettingsRecord
    Private 画像パス As String = ""
    ''' <summary>
    ''' Battle log kept newest first, because メッセージ追加 inserts at position 1; RunBattle clears it at
    ''' the start of each battle.
    ''' </summary>
    Private メッセージ一覧 As Collection = New Collection
    ''' <summary>
    ''' Pause value passed through 処理時間 to RenderRequested after most frames; RunBattle sets it from
    ''' the screen argument.
    ''' </summary>
    Private 処理トーン As Integer = 10
    Private Const 表示段数 As Integer = 4
    Private メニュー As Boolean = True

    ''' <summary>
    ''' Raised by 処理時間 with a pause value and the surface just drawn; the handler decides what the
    ''' value means.
    ''' </summary>
    Public Delegate Sub RenderStep(ByVal value As Integer, ByRef g As Graphics)
    ''' <summary>
    ''' Raised once for every damage line, with the same text that goes into メッセージ一覧.
    ''' </summary>
    Public Delegate Sub MessageHandler(ByVal value As String)

    Public Event RenderRequested As RenderStep
    Public Event MessageLogged As MessageHandler

    ''' <summary>
    ''' Result of the first-round surprise roll, which decides whether monsters, allies or both
    ''' enter the turn list.
    ''' </summary>
    Private Enum SurpriseKind As Integer
        Neutral = 0
        PlayerAmbush = 1
        EnemyAmbush = 2
    End Enum

    '戦闘処理(描画するターゲット画像、演出のスピード指定、主人公、戦闘参加キャラクターコレクション、対象モンスターコレクション、背景画像のファイルパス)
    Public Function RunBattle(ByRef e As Graphics, ByVal screen As Integer, ByVal 主人公 As SettingsRecord, ByRef 参加キャラ As Collection, ByVal 対象モンスター As Collection, ByVal ファイルパス As String) As Boolean
        RunBattle = False

        メッセージ一覧.Clear()

        [Shared].Sounds.PlayTrack("戦闘")
        Dim 敵キャラコレクション As Collection = 対象モンスター
        Dim 行動候補キャラクター As Collection = New Collection
        味方キャラＣ = 参加キャラ
        主人公情報 = 主人公
        画像パス = ファイルパス
        メニュー = True
        ' Maps the speed choice to the pause value: 0 gives 1 and also clears メニュー, 1 gives 10, 2
        ' gives 100, 3 gives 500, and any other value gives 1000.
        Select Case screen
            Case 0
                処理トーン = 1
                メニュー = False
            Case 1
                処理トーン = 10
            Case 2
                処理トーン = 100
            Case 3
                処理トーン = 500
            Case Else
                処理トーン = 1000
        End Select
        ' Round counter starting at 1; the surprise roll below only happens while it is 1.
        Dim 巡目 As Integer = 1
        Do
            行動候補キャラクター.Clear()

            戦闘画面の描画(e)

            ScreenPainter.DrawSoldierSlots(e, 味方キャラＣ, 主人公情報, 4, 5, ScreenPainter.DrawKind.Formation, 0, LabelTables.TrapKind.RollingStone, 0, Nothing)
            ScreenPainter.DrawBattleUnits(e, 敵キャラコレクション, 主人公情報, 0, Nothing, 0)
            処理時間(処理トーン, e)

            Dim 防いだ As Boolean = False
            ' Declared with an initializer inside the loop, so it goes back to Neutral every round
            ' and a surprise only shapes round one.
            Dim 特殊 As SurpriseKind = SurpriseKind.Neutral

            Select Case 巡目
                Case 1
                    ' Player ambush chance is 10 percent plus 10 per AmbushUp level, e.g. level
                    ' 2 gives 30 in 100.
                    If MiscTools.NextRandom(1, 100) <= 10 + [Shared].Military.CalcEquipmentBonus(主人公情報.Channel0, LabelTables.Trait.AmbushUp) * 10 Then
                        特殊 = SurpriseKind.PlayerAmbush
                        [Shared].Military.AddParameter(LabelTables.StatKey.Ambush, 1)
                    ElseIf MiscTools.NextRandomPercent() <= 20 Then
                        ' Reached only when the player ambush fails and a further 20 percent roll
                        ' hits; the block chance is 5 plus 10 per SurpriseReduction level, e.g.
                        ' level 1 blocks on 15 in 100, otherwise the monsters ambush.
                        If 5 + [Shared].Military.CalcEquipmentBonus(主人公情報.Channel0, LabelTables.Trait.SurpriseReduction) * 10 >= MiscTools.NextRandom(1, 100) Then
                            防いだ = True
                            [Shared].Military.AddParameter(LabelTables.StatKey.BlockSneakAttack, 1)
                        Else
                            特殊 = SurpriseKind.EnemyAmbush
                            [Shared].Military.AddParameter(LabelTables.StatKey.SneakAttack, 1)
                        End If
                    End If
            End Select
            ' Neutral registers monsters first, then allies, so on equal priority the monsters act
            ' first; each ambush case registers only the side that ambushes.
            Select Case 特殊
                Case SurpriseKind.Neutral
                    '通常
                    If 防いだ Then
                        MiscTools.DrawTextWithOutline(e, "モンスターの不意打ちを防いだ", UiFonts.UiFont24Bold, 1, 0, 300, 1280, 200, Color.Red, Color.Yellow, StringAlignment.Center, StringAlignment.Center)
                        処理時間(処理トーン, e)
                        戦闘画面の描画(e)
                        ScreenPainter.DrawSoldierSlots(e, 味方キャラＣ, 主人公情報, 4, 5, ScreenPainter.DrawKind.Formation, 0, LabelTables.TrapKind.RollingStone, 0, Nothing)
                        ScreenPainter.DrawBattleUnits(e, 敵キャラコレクション, 主人公情報, 0, Nothing, 0)
                        処理時間(10, e)
                    End If
                    魔物の行動順登録(行動候補キャラクター, 敵キャラコレクション)
                    味方の行動順登録(行動候補キャラクター)
                Case SurpriseKind.EnemyAmbush
                    'モンスター側が不意打ち
                    MiscTools.DrawTextWithOutline(e, "モンスターから不意打ちを受けた", UiFonts.UiFont24Bold, 1, 0, 300, 1280, 200, Color.Red, Color.Yellow, StringAlignment.Center, StringAlignment.Center)
                    処理時間(処理トーン, e)
                    戦闘画面の描画(e)
                    ScreenPainter.DrawSoldierSlots(e, 味方キャラＣ, 主人公情報, 4, 5, ScreenPainter.DrawKind.Formation, 0, LabelTables.TrapKind.RollingStone, 0, Nothing)
                    ScreenPainter.DrawBattleUnits(e, 敵キャラコレクション, 主人公情報, 0, Nothing, 0)
                    処理時間(10, e)
                    魔物の行動順登録(行動候補キャラクター, 敵キャラコレクション)
                Case SurpriseKind.PlayerAmbush
                    MiscTools.DrawTextWithOutline(e, "奇襲に成功した", UiFonts.UiFont24Bold, 1, 0, 300, 1280, 200, Color.Red, Color.Yellow, StringAlignment.Center, StringAlignment.Center)
                    処理時間(処理トーン, e)
                    戦闘画面の描画(e)
                    ScreenPainter.DrawSoldierSlots(e, 味方キャラＣ, 主人公情報, 4, 5, ScreenPainter.DrawKind.Formation, 0, LabelTables.TrapKind.RollingStone, 0, Nothing)
                    ScreenPainter.DrawBattleUnits(e, 敵キャラコレクション, 主人公情報, 0, Nothing, 0)
                    処理時間(10, e)
                    味方の行動順登録(行動候補キャラクター)
            End Select
            ' Enabled marks an ally entry and Level holds the actor's Checksum, which is used to
            ' look the actor up again at its turn.
            For Each i As ChannelState In 行動候補キャラクター
                If i.Enabled Then
                    Dim 行動者 As ExtendedRecord = 味方キャラ取り出し(i.Level)
                    ' An actor that dropped to zero earlier in the round is skipped at its turn.
                    If 行動者.Offset > 0 Then
                        Dim 行動状態 As ControlState = 行動状態作成(行動者.Checksum, 敵キャラコレクション)
                        Dim 対象キャラコレクション As Collection = 対象キャラ選択(行動者, 行動状態, 敵キャラコレクション)
                        If 対象キャラコレクション.Count > 0 Then
                            味方キャラ攻撃(e, 行動者, 行動状態, 対象キャラコレクション, 敵キャラコレクション, 特殊)
                        End If
                    End If
                Else
                    '敵の行動
                    Dim 行動者 As ExtendedRecord = 敵キャラ取り出し(i.Level, 敵キャラコレクション)
                    If 行動者.Offset > 0 Then
                        If Not 行動者.Muted Then                                                                                          '生存確認
                            Dim 行動状態 As ControlState = 行動状態作成(行動者.Checksum, 味方キャラＣ)
                            Dim 対象キャラコレクション As Collection = 対象キャラ選択(行動者, 行動状態, 味方キャラＣ)
                            If 対象キャラコレクション.Count > 0 Then
                                敵キャラの行動(e, 行動者, 行動状態, 対象キャラコレクション, 敵キャラコレクション, 巡目, 特殊)
                            End If
                        End If
                    End If
                End If
                ' The round stops as soon as either side has nobody standing, so later entries do
                ' not act.
                If パーティーメンバーのチェック(敵キャラコレクション) = False Then Exit For
                If パーティーメンバーのチェック(味方キャラＣ) = False Then
                    Exit For
                End If
            Next
            ' Monsters try to flee only when both sides still have someone standing after the
            ' round.
            If パーティーメンバーのチェック(敵キャラコレクション) AndAlso パーティーメンバーのチェック(味方キャラＣ) Then
                魔物の逃走判定(e, 敵キャラコレクション)
            End If
            巡目 += 1
        Loop Until パーティーメンバーのチェック(敵キャラコレクション) = False OrElse パーティーメンバーのチェック(味方キャラＣ) = False
        '戦闘終了、勝敗判定
        If パーティーメンバーのチェック(敵キャラコレクション) = False Then
            ' Only monsters that were defeated (Offset 0 and not Muted) count toward the catalog;
            ' monsters that fled are skipped.
            For Each k As ExtendedRecord In 敵キャラコレクション
                If k.Muted = False Then
                    If k.Offset = 0 Then
                        [Shared].Military.IncrementCatalog(k.Depth)
                    End If
                End If
                k = Nothing
            Next
        End If
        ' Returns True when no party member has Offset above zero, and False when the monsters
        ' were all beaten or fled.
        RunBattle = Not パーティーメンバーのチェック(味方キャラＣ)
    End Function

    ''' <summary>
    ''' 与えるダメージ：攻撃側の枠0(攻撃)から守る側の枠1(守り)の半分を引き、0.8～1.2倍のゆらぎを
    ''' かける(最低1)。不意打ちをかけた側は1.5倍。
    ''' </summary>
    Private Function ダメージ計算(ByVal 攻撃側 As ExtendedRecord, ByVal 守備側 As ExtendedRecord, ByVal 不意打ち As Boolean) As Integer
        ' Integer division halves the defence before the subtraction; e.g. attack 30, defence 20
        ' and a roll of 110 give (30 - 10) * 110 / 100 = 22, or 33 with the surprise bonus.
        Dim 結果 As Double = (攻撃側(0) - 守備側(1) \ 2) * MiscTools.NextRandom(80, 120) / 100
        If 不意打ち Then 結果 *= 1.5
        ' Fix truncates toward zero and Math.Max keeps at least 1, so a weak attack still deals 1
        ' damage.
        Return Math.Max(1, CInt(Fix(結果)))
    End Function

    ''' <summary>
    ''' 味方の攻撃：対象の魔物それぞれにダメージを与え、数字を出して一拍おき、倒した数を記録に残す。
    ''' </summary>
    Private Sub 味方キャラ攻撃(ByRef e As Graphics, ByVal 行動者 As ExtendedRecord, ByVal 状態 As ControlState, ByVal 対象 As Collection, ByVal 魔物 As Collection, ByVal 特殊 As SurpriseKind)
        [Shared].Sounds.PlayTrack("剣攻撃")
        For Each t As ChannelState In 対象
            Dim 相手 As ExtendedRecord = 敵キャラ取り出し(t.Level, 魔物)
            ' The 1.5x bonus applies only when the player ambushed; because 特殊 resets each round,
            ' that means round one only.
            Dim ダメージ As Integer = ダメージ計算(行動者, 相手, 特殊 = SurpriseKind.PlayerAmbush)
            相手.DecrementOffset(ダメージ)
            相手.Title = CStr(ダメージ)
            Dim 文 As String = [Shared].Military.GetCatalogName(相手.Depth) & "に" & ダメージ & "のダメージ"
            ' Tests Offset right after the decrement to append the defeat note.
            If 相手.Offset = 0 Then 文 &= "、倒した"
            メッセージ追加(文)
            RaiseEvent MessageLogged(文)
        Next
        戦闘画面の描画(e)
        ' Passing the attacker's Checksum lets the painter highlight it; the Title set above shows
        ' the damage numbers until 表示名クリア wipes them after the pause.
        ScreenPainter.DrawSoldierSlots(e, 味方キャラＣ, 主人公情報, 4, 5, ScreenPainter.DrawKind.Formation, 行動者.Checksum, LabelTables.TrapKind.RollingStone, 0, 状態)
        ScreenPainter.DrawBattleUnits(e, 魔物, 主人公情報, 0, 状態, 0)
        処理時間(処理トーン, e)
        表示名クリア(魔物)
    End Sub

    ''' <summary>
    ''' 魔物の攻撃：対象の味方それぞれにダメージを与え、「～の攻撃」と数字を出して一拍おく。
    ''' </summary>
    Private Sub 敵キャラの行動(ByRef e As Graphics, ByVal 行動者 As ExtendedRecord, ByVal 状態 As ControlState, ByVal 対象 As Collection, ByVal 魔物 As Collection, ByVal 巡目 As Integer, ByVal 特殊 As SurpriseKind)
        [Shared].Sounds.PlayTrack("モンスター攻撃")
        ' 不意打ちが効くのは1巡目だけ
        Dim 不意打ち As Boolean = 特殊 = SurpriseKind.EnemyAmbush AndAlso 巡目 = 1
        For Each t As ChannelState In 対象
            Dim 相手 As ExtendedRecord = 味方キャラ取り出し(t.Level)
            Dim ダメージ As Integer = ダメージ計算(行動者, 相手, 不意打ち)
            相手.DecrementOffset(ダメージ)
            相手.Title = CStr(ダメージ)
            Dim 文 As String = [Shared].Military.GetCatalogName(行動者.Depth) & "の攻撃で" & ダメージ & "のダメージ"
            メッセージ追加(文)
            RaiseEvent MessageLogged(文)
        Next
        戦闘画面の描画(e)
        ScreenPainter.DrawSoldierSlots(e, 味方キャラＣ, 主人公情報, 4, 5, ScreenPainter.DrawKind.Formation, 0, LabelTables.TrapKind.RollingStone, 0, 状態)
        ' Here the acting monster's Checksum goes to DrawBattleUnits instead, so the attacker is
        ' marked on the monster side.
        ScreenPainter.DrawBattleUnits(e, 魔物, 主人公情報, 行動者.Checksum, 状態, 0)
        処理時間(処理トーン, e)
        表示名クリア(魔物)
    End Sub

    Private Sub 戦闘画面の描画(ByRef e As Graphics)
        ' Draws the 1280x720 area at the top left of the background image onto the surface,
        ' covering the previous frame.
        e.DrawImage([Shared].Images.Get(画像パス), 0, 0, New Rectangle(0, 0, 1280, 720), GraphicsUnit.Pixel)
    End Sub

    Private Sub 表示名クリア(ByRef e As Collection)
        ' Damage text and flee marks live in Title, so both sides are cleared before the next
        ' frame.
        For Each c As ExtendedRecord In 味方キャラＣ
            c.Title = ""
        Next
        For Each c As ExtendedRecord In e
            c.Title = ""
        Next
    End Sub

    Private Sub 処理時間(ByVal e As Integer, ByRef g As Graphics)
        ' No waiting happens here; any pause is left to the RenderRequested handler.
        RaiseEvent RenderRequested(e, g)
    End Sub

    ''' <summary>
    ''' Records the actor's ID in Offset with Total 1; the candidate collection is not read.
    ''' </summary>
    Private Function 行動状態作成(ByVal ID As Integer, ByVal 候補 As Collection) As ControlState
        Dim 状態 As ControlState = New ControlState
        状態.Total = 1
        状態.Offset = ID
        Return 状態
    End Function

    Private Function 対象キャラ選択(ByRef 行動者 As ExtendedRecord, ByRef 状態 As ControlState, ByRef 候補 As Collection) As Collection
        Dim 対象 As Collection = New Collection
        ' When IsArmed is set, every candidate with Offset above zero that is not Muted becomes a
        ' target.
        If 状態.IsArmed Then
            For Each c As ExtendedRecord In 候補
                If c.Offset > 0 AndAlso Not c.Muted Then
                    Dim t As ChannelState = New ChannelState
                    t.Level = c.Checksum
                    対象.Add(t)
                End If
                c = Nothing
            Next
        ElseIf 状態.Phase <= 0 Then
            ' Otherwise, when Phase is zero or less, one living candidate is picked at random; in
            ' any other case the result is empty and the caller skips the action.
            Dim 数 As Integer = 0
            ' Sized to the full candidate count, so it can hold every living ID; only the first 数
            ' slots are filled.
            Dim 候補ID(候補.Count - 1) As Integer
            For Each c As ExtendedRecord In 候補
                If c.Offset > 0 AndAlso Not c.Muted Then
                    候補ID(数) = c.Checksum
                    数 += 1
                End If
                c = Nothing
            Next
            If 数 > 0 Then
                ' e.g. IDs 5, 7 and 9 with 7 down leave {5, 9} and 数 = 2, so the index is drawn
                ' from 0 to 1 and the matching record is found again by Checksum.
                Dim 選択 As Integer = MiscTools.NextRandom(0, 数 - 1)
                For Each c As ExtendedRecord In 候補
                    If c.Checksum = 候補ID(選択) Then
                        Dim t As ChannelState = New ChannelState
                        t.Level = c.Checksum
                        対象.Add(t)
                        Exit For
                    End If
                    c = Nothing
                Next
            End If
        End If
        Return 対象
    End Function

    ''' <summary>
    ''' Finds a party member by Checksum; when none matches it returns a newly constructed record
    ''' rather than Nothing, so callers can read Offset without a null check.
    ''' </summary>
    Private Function 味方キャラ取り出し(ByVal ID As Integer) As ExtendedRecord
        Dim 結果 As ExtendedRecord
        結果 = New ExtendedRecord("体験版　僕は王国行政官プラス")
        For Each c As ExtendedRecord In 味方キャラＣ
            If c.Checksum = ID Then
                結果 = c
                Exit For
            End If
        Next
        Return 結果
    End Function

    ''' <summary>
    ''' Same lookup over the given monster collection.
    ''' </summary>
    Private Function 敵キャラ取り出し(ByVal ID As Integer, ByRef 候補 As Collection) As ExtendedRecord
        Dim 結果 As ExtendedRecord
        結果 = New ExtendedRecord("体験版　僕は王国行政官プラス")
        For Each c As ExtendedRecord In 候補
            If c.Checksum = ID Then
                結果 = c
                Exit For
            End If
        Next
        Return 結果
    End Function

    ''' <summary>
    ''' Builds the list in descending order of each record's (3) value, used as priority; fled or
    ''' defeated monsters are left out.
    ''' </summary>
    Private Sub 魔物の行動順登録(ByRef 行動順 As Collection, ByRef 魔物 As Collection)
        For Each m As ExtendedRecord In 魔物
            m.Title = ""
            If m.Offset > 0 AndAlso Not m.Muted Then
                If 行動順.Count > 0 Then
                    Dim 追加済み As Boolean = False
                    For i As Integer = 1 To 行動順.Count
                        ' Strict less-than puts a new entry after existing ones of equal priority;
                        ' e.g. [9, 6, 6] plus 7 becomes [9, 7, 6, 6], while plus 6 goes to the
                        ' end.
                        If CType(行動順(i), ChannelState).Priority < m(3) Then
                            Dim n As ChannelState = New ChannelState
                            n.Level = m.Checksum
                            n.Enabled = False
                            n.Priority = m(3)
                            行動順.Add(n, , i)
                            追加済み = True
                            Exit For
                        End If
                    Next
                    If Not 追加済み Then
                        Dim n As ChannelState = New ChannelState
                        n.Level = m.Checksum
                        n.Enabled = False
                        n.Priority = m(3)
                        行動順.Add(n)
                    End If
                Else
                    Dim n As ChannelState = New ChannelState
                    n.Enabled = False
                    n.Level = m.Checksum
                    n.Priority = m(3)
                    行動順.Add(n)
                End If
            End If
            m = Nothing
        Next
    End Sub

    Private Sub 味方の行動順登録(ByRef 行動順 As Collection)
        For Each c As ExtendedRecord In 味方キャラＣ
            c.Title = ""
            Dim 生存 As Boolean = False
            ' Allies are checked only on Offset, not Muted, unlike monsters.
            If c.Offset > 0 Then
                生存 = True
            End If
            If 生存 Then
                If 行動順.Count > 0 Then
                    Dim 追加済み As Boolean = False
                    For i As Integer = 1 To 行動順.Count
                        If CType(行動順(i), ChannelState).Priority < c(3) Then
                            Dim n As ChannelState = New ChannelState
                            n.Level = c.Checksum
                            n.Enabled = True
                            n.Priority = c(3)
                            行動順.Add(n, , i)
                            追加済み = True
                            Exit For
                        End If
                    Next
                    If Not 追加済み Then
                        Dim n As ChannelState = New ChannelState
                        n.Level = c.Checksum
                        n.Enabled = True
                        n.Priority = c(3)
                        行動順.Add(n)
                    End If
                Else
                    Dim n As ChannelState = New ChannelState
                    n.Enabled = True
                    n.Level = c.Checksum
                    n.Priority = c(3)
                    行動順.Add(n)
                End If
            End If
            c = Nothing
        Next
    End Sub

    Private Sub 魔物の逃走判定(ByRef e As Graphics, ByVal 魔物 As Collection)
        表示名クリア(魔物)
        For Each m As ExtendedRecord In 魔物
            If m.Offset > 0 AndAlso Not m.Muted Then
                Dim 逃走 As Boolean = False
                Dim 逃走率 As Integer = 0
                ' Remaining health as a truncated percentage of Balance, e.g. 12 of 40 gives 30.
                Dim 残り体力 As Integer = CInt(Fix(m.Offset / m.Balance * 100))
                ' Sequence sets the base flee chance, and for 1 to 3 it rises as health falls;
                ' Sequence 4 flees only at 15 percent health or less, and other values never flee.
                Select Case m.Sequence
                    Case 0
                        逃走率 = 16
                    Case 1
                        逃走率 = 12
                        ' e.g. health 10 gives 12 + (30 - 10) \ 5 = 16 in 100.
                        If 残り体力 <= 30 Then
                            逃走率 += (30 - 残り体力) \ 5
                        End If
                    Case 2
                        逃走率 = 8
                        If 残り体力 <= 24 Then
                            逃走率 += (25 - 残り体力) \ 5
                        End If
                    Case 3
                        逃走率 = 4
                        If 残り体力 <= 20 Then
                            逃走率 += (20 - 残り体力) \ 5
                        End If
                    Case 4
                        If 残り体力 <= 15 Then
                            逃走率 = 4
                        End If
                End Select
                ' The roll runs only when there is a chance, from 1 to 100 against the rate.
                If 逃走率 > 0 AndAlso MiscTools.NextRandom(1, 100) <= 逃走率 Then
                    逃走 = True
                End If
                If 逃走 Then
                    ' Muted takes the monster out of targeting, turn order, the side check and the
                    ' catalog count.
                    m.Muted = True
                    m.Title = "逃走"
                    戦闘画面の描画(e)
                    ScreenPainter.DrawSoldierSlots(e, 味方キャラＣ, 主人公情報, 4, 0, ScreenPainter.DrawKind.Formation, 0, LabelTables.TrapKind.RollingStone, 0, Nothing)
                    ScreenPainter.DrawBattleUnits(e, 魔物, 主人公情報, 0, Nothing, m.Checksum)
                    処理時間(処理トーン, e)
                    表示名クリア(魔物)
                End If
            End If
            m = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Returns the lowest Bass value from 0 to 4 held by a member with Offset above zero that is
    ''' not Muted, or -1 when no such member exists.
    ''' </summary>
    Private Function 生存中の最小配置(ByRef e As Collection) As Integer
        Dim 結果 As Integer = -1
        Dim 配置 As Integer = 0
        Do
            For Each c As ExtendedRecord In e
                If c.Offset > 0 AndAlso Not c.Muted AndAlso c.Bass = 配置 Then
                    結果 = 配置
                    Exit For
                End If
                c = Nothing
            Next
            If 結果 >= 0 Then
                Exit Do
            End If
            配置 += 1
        Loop While 配置 <= 4
        Return 結果
    End Function

    ''' <summary>
    ''' True when at least one member has Offset above zero and is not Muted; an empty collection
    ''' gives False.
    ''' </summary>
    Private Function パーティーメンバーのチェック(ByVal e As Collection) As Boolean
        Dim 結果 As Boolean = False
        For Each c As ExtendedRecord In e
            If c.Offset > 0 AndAlso Not c.Muted Then
                結果 = True
                Exit For
            End If
            c = Nothing
        Next
        Return 結果
    End Function

    ''' <summary>
    ''' Inserting at position 1 keeps the newest line first.
    ''' </summary>
    Private Sub メッセージ追加(ByVal e As String)
        メッセージ一覧.Add(e, , 1)
    End Sub
End Class
