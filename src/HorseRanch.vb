''' <summary>
''' 馬車馬を管理するクラス
''' </summary>
''' <remarks></remarks>
Partial Public Class HorseRanch
    ''' <summary>
    ''' Every horse the player owns, keyed "ID" plus its PrimaryLevel number. The collection also
    ''' holds unborn foals, which have Counter above 0. That is why most queries below filter on
    ''' Counter = 0.
    ''' </summary>
    Private horses As New Collection 'プレイヤーの馬車馬
    ''' <summary>
    ''' Backing store for Money. Every read and write of the balance goes through this counter's
    ''' GetValue, SetValue, Increment and Decrement.
    ''' </summary>
    Private moneyCounter As BoundedCounter

    ''' <summary>
    ''' Reads and writes pass straight through to moneyCounter, so any limits it enforces apply here
    ''' too.
    ''' </summary>
    Public Property Money As Integer
        Get
            Return moneyCounter.GetValue()
        End Get
        Set(value As Integer)
            moneyCounter.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Adds e through moneyCounter.Increment, the same counter that AdvanceTurn zeroes at the start
    ''' of each turn.
    ''' </summary>
    Public Sub AddMoney(e As Integer)
        moneyCounter.Increment(e)
    End Sub
    ''' <summary>
    ''' Subtracts e through moneyCounter.Decrement. Whatever bounds the counter keeps decide the
    ''' result when e exceeds the balance.
    ''' </summary>
    Public Sub SpendMoney(e As Integer)
        moneyCounter.Decrement(e)
    End Sub

    ''' <summary>
    ''' newの代わり
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' The counter starts at 0. Reset, Deserialize and AdvanceTurn later overwrite the value
        ' through SetValue.
        moneyCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
    End Sub

    ''' <summary>
    ''' 内部データを初期化する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Reset()
        ' Empties the herd and zeroes the balance. StartNewGame and Deserialize call this before
        ' rebuilding, so nothing from earlier data survives.
        horses.Clear()
        moneyCounter.SetValue(0)
    End Sub

    ''' <summary>
    ''' データをString形式にして返す(保存用)
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Serialize() As String
        ' Output format is horse strings joined by ":", then "/", then the money value. For
        ' example, two horses give "h1:h2/350". Each horse's own Serialize text must not contain
        ' ":" or "/", or Deserialize splits it wrongly.
        Dim ret As String

        Dim txt(1) As String

        ' Each horse string gets a trailing ":" appended, so the last separator has to be removed
        ' after the loop.
        For Each svc As ControllerSettings In horses
            txt(0) += svc.Serialize() & ":"
        Next svc
        ' Drops the trailing ":" left by the loop above.
        txt(0) = MiscTools.RemoveLastChar(txt(0))

        ' Money is written as its integer value, which Deserialize reads back with CInt.
        txt(1) = moneyCounter.GetValue()

        ' Join puts "/" between the horse section and the money section, the same separator
        ' Deserialize splits on.
        ret = Join(txt, "/")

        Return ret
    End Function

    ''' <summary>
    ''' Stringのセーブデータから読み込む
    ''' </summary>
    ''' <param name="dat"></param>
    ''' <remarks></remarks>
    Public Sub Deserialize(dat As String)
        ' Splits the text produced by Serialize. s(0) holds the horse strings and s(1) holds the
        ' money.
        Dim s As String() = dat.Split("/"c)

        ' Reset must run before any horse is added. Otherwise old entries would stay in the
        ' collection and their "ID" keys could collide with loaded ones.
        Call Reset()

        Dim tmp() As String
        Dim svc As ControllerSettings
        Dim i As Integer

        If UBound(s) >= 0 Then
            ' An empty horse section means a saved herd of zero, so no ControllerSettings is built
            ' from an empty string.
            If s(0) <> "" Then
                tmp = s(0).Split(":"c)
                For i = 0 To tmp.Length - 1
                    svc = New ControllerSettings("体験版　僕は王国行政官プラス", tmp(i))
                    ' Each horse is keyed by the PrimaryLevel its own string restores. Two saved
                    ' horses with the same number make Collection.Add throw on the duplicate key.
                    horses.Add(svc, "ID" & svc.PrimaryLevel)
                Next i
            End If
        End If

        If UBound(s) >= 1 Then
            ' A money section that is not an integer makes CInt throw. When the section is absent,
            ' the balance stays at the 0 set by Reset.
            moneyCounter.SetValue(CInt(s(1)))
        End If
    End Sub

    ''' <summary>
    ''' 1ターン分の処理を行う
    ''' </summary>
    ''' <param name="swk">イベントをキューに追加する</param>
    ''' <remarks></remarks>
    Public Sub AdvanceTurn(ByRef swk As Collection)
        ' Runs once per game turn. It counts down pregnancies and maturity, ages born horses, and
        ' removes horses whose Range reaches 0. It then queues four summary entries on swk, even
        ' when their counts are zero.
        Dim becomeadult As Integer = 0
        Dim birth As Integer = 0
        Dim retire As Integer = 0
        Dim abortCount As Integer = 0

        ' The balance is zeroed at the start of every turn, so Money never carries from one turn
        ' to the next.
        Call moneyCounter.SetValue(0)

        ' A horse with Counter above 0 is an unborn foal. Counter is its remaining gestation, and
        ' reaching 0 this turn counts as its birth.
        For Each svc As ControllerSettings In horses
            ' Only unborn foals take this branch, so gestation and maturing never both advance for
            ' the same horse in one turn.
            If svc.Counter > 0 Then
                Call svc.DecreaseCounter(1)
                If svc.Counter = 0 Then
                    ' A newborn gets a name index that no other horse's current name uses. Until
                    ' birth, its Level5 stays whatever Breed left.
                    svc.Level5 = PickUnusedNameId()
                    ' Clears the mother's Level11 link to this foal, so she shows as not pregnant
                    ' and can be bred again.
                    Call ClearPregnancy(svc.PrimaryLevel)

                    birth += 1

                    Call [Shared].Player.AddFarmers(1)
                    ' Gain holds the mother's number, set in Breed. If she is already gone,
                    ' FindHorse returns a detached blank object and the increment is lost.
                    Call FindHorse(svc.Gain).IncreaseThreshold(1) '母馬の出産回数を増やす
                End If
            ElseIf svc.Offset > 0 Then
                ' Offset counts the turns left until maturity. A foal born this turn does not
                ' reduce it until the next turn because of the ElseIf.
                Call svc.ReduceOffset(1)
                If svc.Offset = 0 Then
                    becomeadult += 1
                End If
            End If
            ' Every born horse, including one born this turn, loses one Range per turn. Unborn
            ' foals never age.
            If svc.Counter = 0 Then
                Call svc.DecreaseRange(1)
                If svc.Range = 0 Then
                    ' When Range hits 0, any contract recorded for this horse is cancelled before
                    ' the horse is removed below.
                    If [Shared].Stats.HasContractFor(svc.PrimaryLevel) Then
                        Call [Shared].Stats.CancelContract([Shared].Stats.GetContractItem(svc.PrimaryLevel))
                        '引退と同時に、提案されていた交易路は破棄
                        abortCount += 1
                    End If
                End If
            End If
        Next svc

        'あがりを削除
        For i As Integer = horses.Count To 1 Step -1
            ' The removal loop runs from the last index down to 1 because Remove shifts later
            ' items down. A forward loop would skip the item after each one removed.
            If DirectCast(horses(i), ControllerSettings).Range = 0 Then
                Call horses.Remove(i)
                retire += 1
            End If
        Next i

        ' Each counter is queued on swk with its own key, message and hex colour, even when the
        ' count is 0.
        Call [Shared].AddTextEntry(swk, "becomeadult", becomeadult, "大人になった馬車馬が" & becomeadult & "頭います", False, 0, "ffffff")
        Call [Shared].AddTextEntry(swk, "birth", birth, "仔馬が" & birth & "頭生まれました", False, 0, "00ffff")
        Call [Shared].AddTextEntry(swk, "retire", retire, "馬車馬が" & retire & "頭引退しました", False, 0, "ff0000")
        Call [Shared].AddTextEntry(swk, "abort", abortCount, "引退で交易路" & abortCount & "本を破棄しました", False, 0, "ff0000")
    End Sub

    ''' <summary>
    ''' 胎仔を持つ馬車馬の胎仔IDを消す
    ''' </summary>
    ''' <param name="idp"></param>
    ''' <remarks></remarks>
    Private Sub ClearPregnancy(idp As Integer)
        ' Only one mother can carry a given foal number, so the loop stops at the first match. If
        ' none matches, nothing changes.
        For Each sv As ControllerSettings In horses
            If sv.Level11 = idp Then
                sv.Level11 = 0
                Exit For
            End If
        Next sv
    End Sub

    ''' <summary>
    ''' 金額を取得する(最大頭数の超過分を加算)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTotalValue() As Integer
        ' Returns Money plus 100 for every living horse above capacity. For example, capacity 12
        ' and 15 living horses give Money + 300. At or under capacity it returns Money alone.
        Dim ret As Integer

        ret = Money
        ' Uses the same strict comparison as IsOverCapacity, so the surcharge starts exactly when
        ' that function returns True.
        If GetCapacity() < CountLiving() Then
            ret += (CountLiving() - GetCapacity()) * 100
        End If

        Return ret
    End Function

    ''' <summary>
    ''' 初期処理
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartNewGame()
        ' Starts from an empty herd and zero money before the two starting horses are added.
        Call Reset()

        ' The first horses are a mature (allMin 1) stallion (sex 1) and mare (sex 2), so
        ' breeding can be tried from the start.
        Call AddHorseFromMaze(9, 1, 1)
        Call AddHorseFromMaze(9, 2, 1)
    End Sub

    ''' <summary>
    ''' 欲しい数だけ馬車馬がいるか
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsFull() As Boolean
        Dim ret As Boolean = False

        ' True once the living count has reached capacity, so no more horses fit. With capacity
        ' 6, 5 living gives False and 6 living gives True.
        If CountLiving() > GetCapacity() - 1 Then
            ret = True
        End If

        Return ret
    End Function

    ''' <summary>
    ''' 馬車馬を登録し、まだ使われていない番号(今ある最大の番号+1)を付けて返す
    ''' </summary>
    Private Function AddHorse(svc As ControllerSettings) As Integer
        ' Numbers start at 1 and become one above the largest number present. Freed numbers are
        ' never reused: with horses 1, 2 and 5, the new one gets 6.
        Dim newId As Integer = 1
        For Each sv As ControllerSettings In horses
            If sv.PrimaryLevel >= newId Then newId = sv.PrimaryLevel + 1
        Next sv
        svc.PrimaryLevel = newId
        ' The key format "ID" plus the number is the one FindHorse, RemoveHorse and Deserialize
        ' use, so all four must stay in agreement.
        horses.Add(svc, "ID" & newId)
        Return newId
    End Function

    ''' <summary>
    ''' IDから馬車馬を返す
    ''' </summary>
    ''' <param name="idp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindHorse(idp As Integer) As ControllerSettings
        ' Looks the horse up by its "ID" key. Unborn foals are found too, because they live in the
        ' same collection.
        Dim ret As ControllerSettings

        Try
            ' A missing key makes the Collection throw. The catch below then returns a new
            ' ControllerSettings that is not in the herd, so changes made to it are not kept.
            ret = DirectCast(horses("ID" & idp), ControllerSettings)
        Catch ex As Exception
            '見つかりません
            ret = New ControllerSettings("体験版　僕は王国行政官プラス")
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' 新たな馬車馬を配備したい時に、未配置の馬車馬の番号を返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PickUnusedNameId() As Integer
        ' Picks, at random, a building entry whose Label matches no current horse's name, and
        ' returns that entry's Value as the name index for Level5.
        Dim twk As Collection = [Shared].Events.GetBuildings()
        Dim flag As Boolean = False

        PickUnusedNameId = 0
        Do
            ' Draws a random position among the building entries. A label already in use is
            ' redrawn on the next pass of the loop.
            Dim svt As LabelledValue = DirectCast(twk(MiscTools.NextRandom(1, twk.Count)), LabelledValue)
            flag = True

            For Each sv As ControllerSettings In horses
                ' GetHorseName returns the custom Title for horses with Level5 0. A player-chosen
                ' name equal to a label therefore also blocks that label.
                If GetHorseName(sv.PrimaryLevel) = svt.Label Then
                    flag = False
                    Exit For
                End If
            Next sv
            If flag = True Then
                ' The function's return value is assigned only when the drawn label is free. That
                ' same pass then ends the loop.
                PickUnusedNameId = svt.Value
            End If
        Loop Until flag = True
    End Function

    ''' <summary>
    ''' 馬車馬の名前を変更する
    ''' </summary>
    ''' <param name="idp"></param>
    ''' <param name="nam"></param>
    ''' <remarks></remarks>
    Public Sub SetHorseName(idp As Integer, nam As String)
        ' Works on the object that FindHorse returns. For an unknown number, that object is a
        ' detached blank and the rename is discarded.
        Dim svc As ControllerSettings = FindHorse(idp)

        ' Setting Level5 to 0 makes GetHorseName use Title instead of the building label from then
        ' on.
        svc.Level5 = 0
        svc.Title = nam
    End Sub

    ''' <summary>
    ''' すべてのパラメーターが10の馬車馬がすでに存在するかどうか
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasPerfectHorse() As Boolean
        ' True when some born horse has all three levels at 10 and every one of its fifteen flags
        ' set: five indexed, five B and five C.
        Dim ret As Boolean = False

        For Each sv As ControllerSettings In horses
            ' Unborn foals (Counter above 0) are excluded even if they already meet the level
            ' conditions.
            If sv.Counter = 0 AndAlso sv.SecondaryLevel = 10 AndAlso sv.TertiaryLevel = 10 AndAlso sv.QuaternaryLevel = 10 Then
                Dim f As Boolean = True
                ' Any missing flag at index j fails the horse, and the inner loop stops at the
                ' first such index.
                For j As Integer = 0 To 4
                    If sv(j) = False Then
                        f = False
                    End If
                    If sv.GetFlagB(j) = False Then
                        f = False
                    End If
                    If sv.GetFlagC(j) = False Then
                        f = False
                    End If

                    If f = False Then
                        Exit For
                    End If
                Next j

                If f = True Then
                    ret = True
                    Exit For
                End If
            End If
        Next sv

        Return ret
    End Function

    ''' <summary>
    ''' 交配した子供の優秀さを評価
    ''' </summary>
    ''' <param name="svp1"></param>
    ''' <param name="svp2"></param>
    ''' <returns></returns>
    ''' <remarks>親の能力の相関値と、年齢が近いかどうか</remarks>
    Private Function EvaluateMatch(svp1 As ControllerSettings, svp2 As ControllerSettings) As Integer
        ' Scores a pairing, with svp1 in the sire position and svp2 in the dam position.
        ' ListMateCandidates shows this score to rank mates, and the sum starts with all six
        ' levels of both parents.
        Dim ret As Integer = svp1.SecondaryLevel + svp1.TertiaryLevel + svp1.QuaternaryLevel + svp2.SecondaryLevel + svp2.TertiaryLevel + svp2.QuaternaryLevel

        ' Adds ceil(Level8² / 3) per parent. For example, Level8 = 4 gives ceil(16 / 3) = 6.
        ret += Math.Ceiling(svp1.Level8 ^ 2 / 3) + Math.Ceiling(svp2.Level8 ^ 2 / 3)

        ' For each of the five indexed flags, a flag both parents share adds 150 and a flag only
        ' one has adds 50. A young sire or dam adds more on top.
        For i As Integer = 0 To 4
            If svp1(i) = True AndAlso svp2(i) = True Then
                '一番加算幅が大きい
                ret += 150
            ElseIf svp1(i) = True OrElse svp2(i) = True Then
                ret += 50
            End If
            ' A sire with Range under 10 adds (11 − Range) × 3 per flag he carries. For example,
            ' Range 5 adds 18 per flag.
            If svp1.Range < 10 AndAlso svp1(i) = True Then
                ret += (11 - svp1.Range) * 3
            End If
            ' A dam with Range under 30 adds (31 − Range) per flag she carries. For example, Range
            ' 20 adds 11.
            If svp2.Range < 30 AndAlso svp2(i) = True Then
                ret += (31 - svp2.Range - 0)
            End If
        Next i
        ' Same scheme for the B flags, with smaller base amounts of 100 and 30.
        For i As Integer = 0 To 4
            If svp1.GetFlagB(i) = True AndAlso svp2.GetFlagB(i) = True Then
                '一番加算幅が大きい
                ret += 100
            ElseIf svp1.GetFlagB(i) = True OrElse svp2.GetFlagB(i) = True Then
                ret += 30
            End If
            If svp1.Range < 10 AndAlso svp1.GetFlagB(i) = True Then
                ret += (11 - svp1.Range) * 3
            End If
            If svp2.Range < 30 AndAlso svp2.GetFlagB(i) = True Then
                ret += (31 - svp2.Range - 0)
            End If
        Next i
        ' Same scheme for the C flags, with 90 when both have a flag and 30 when one does.
        For i As Integer = 0 To 4
            If svp1.GetFlagC(i) = True AndAlso svp2.GetFlagC(i) = True Then
                '一番加算幅が大きい
                ret += 90
            ElseIf svp1.GetFlagC(i) = True OrElse svp2.GetFlagC(i) = True Then
                ret += 30
            End If
            If svp1.Range < 10 AndAlso svp1.GetFlagC(i) = True Then
                ret += (11 - svp1.Range) * 3
            End If
            If svp2.Range < 30 AndAlso svp2.GetFlagC(i) = True Then
                ret += (31 - svp2.Range - 0)
            End If
        Next i

        ' Differing Level8 adds 15. Equal Level8 adds 25 only when both Level7 values are equal
        ' and at least 10, matching the condition Breed uses for its inheritance bonus.
        If svp1.Level8 <> svp2.Level8 Then
            ret += 15
        ElseIf svp1.Level8 = svp2.Level8 AndAlso svp1.Level7 = svp2.Level7 AndAlso svp1.Level7 >= 10 Then
            ret += 25
        End If

        ' sai is max(svp1.Level7 + 1, svp2.Level7), plus 1 when Level8 differs. For example, 4 and
        ' 9 with different Level8 give sai = 10.
        Dim sai As Integer = svp1.Level7 + 1
        If sai < svp2.Level7 Then
            sai = svp2.Level7 '11/19
        End If
        If svp1.Level8 <> svp2.Level8 Then
            sai += 1
        End If
        ret += sai
        ' Adds sai plus a tier bonus of 56, 36, 20 or 8 at 100, 60, 30 or 10. These are the same
        ' thresholds Breed uses for the growth grade. For example, sai = 10 adds 10 + 8.
        Select Case sai
            Case Is >= 100
                ret += 56
            Case Is >= 60
                ret += 36
            Case Is >= 30
                ret += 20
            Case Is >= 10
                ret += 8
        End Select

        Return ret
    End Function

    ''' <summary>
    ''' 交配
    ''' </summary>
    ''' <param name="idp1"></param>
    ''' <param name="idp2"></param>
    ''' <remarks></remarks>
    Public Sub Breed(idp1 As Integer, idp2 As Integer)
        ' idp1 is the sire and idp2 the dam: the dam gets the pregnancy link and the foal's Gain.
        ' The foal is built from the parents' values and randomness, then added as an unborn entry
        ' whose Counter runs down in AdvanceTurn.
        Dim svp1 As ControllerSettings = FindHorse(idp1)
        Dim svp2 As ControllerSettings = FindHorse(idp2)

        'いったんマネージャーを作って調べる ' 親の情報をもとに作るのではなく、遺伝子を反映
        Dim svm As New ControllerSettings("体験版　僕は王国行政官プラス")


        '配合種族を決定
        Dim rnd As Integer = MiscTools.NextRandom(1, 100)
        ' Walks the skill entries for this Level8 pair and adds their ValueD weights. The first
        ' entry where the running total reaches the 1 to 100 roll sets the foal's Level8. If the
        ' total never reaches the roll, this loop does not set Level8.
        Dim kn As Integer = 0
        Dim uma As Collection = [Shared].Events.GetSkills()
        For Each uk As ReadonlyStats In uma
            ' The parent order matters. Entries match ValueA to the sire's Level8 and ValueB to
            ' the dam's.
            If uk.ValueA = svp1.Level8 AndAlso uk.ValueB = svp2.Level8 Then
                kn += uk.ValueD
                If rnd <= kn Then
                    svm.Level8 = uk.ValueC
                    Exit For
                End If
            End If
        Next uk


        '馬車馬の世代を決定
        If svp1.Level7 > svp2.Level7 Then
            svm.Level7 = svp1.Level7 + 1
        Else
            svm.Level7 = svp2.Level7 + 1
        End If
        ' Generation is the higher parent Level7 plus 1, plus 1 more when the parents' Level8
        ' differ, plus 2 more when the foal's Level8 matches neither. For example, 5 and 3 with an
        ' unmatched foal give 6 + 1 + 2 = 9.
        If svp1.Level8 <> svp2.Level8 Then
            svm.Level7 += 1
            If svp1.Level8 <> svm.Level8 AndAlso svp2.Level8 <> svm.Level8 Then
                svm.Level7 += 2
            End If
        End If


        '親のプレミアム特性を発揮させる 確率の取得
        'ここから新規
        Dim btc As Integer = 0
        Dim sbto As Integer = 0
        Dim hbto As Integer = 0
        ' btc, sbto and hbto are bonus percentage points added to the chance of passing on
        ' indexed, B and C flags. Matched parents of generation 10 or more get 2, or 5 when their
        ' Range is also equal.
        If svp1.Level8 = svp2.Level8 AndAlso svp1.Level7 = svp2.Level7 AndAlso svp1.Level7 >= 10 Then
            btc += 2
            sbto += 2
            hbto += 2
            If svp1.Range = svp2.Range Then
                btc += 3
                sbto += 3
                hbto += 3
            End If
        End If

        ' A sire with Range 10 or less and Threshold 0 adds 5 to all three bonuses.
        If svp1.Range <= 10 AndAlso svp1.Threshold = 0 Then
            btc += 5
            sbto += 5
            hbto += 5
        End If

        ' Thresholds checked against each parent's summed skill caps, one sum per flag group.
        Dim pv As Integer() = {50, 150, 450, 900}
        Dim aryJud(1) As Integer
        Dim aryGet(1) As Integer
        Dim aryInt(1) As Integer
        Dim i As Integer
        For i = 0 To 4
            aryJud(0) += svp1.GetValueD(i)
            aryJud(1) += svp2.GetValueD(i)
            aryGet(0) += svp1.GetValueE(i)
            aryGet(1) += svp2.GetValueE(i)
            aryInt(0) += svp1.GetValueF(i)
            aryInt(1) += svp2.GetValueF(i)
        Next i
        ' Each threshold met by each parent adds 1 point. For example, ValueD sums of 200 and 1000
        ' add 2 + 4 = 6 to btc, for at most 8 per group.
        For pc As Integer = 0 To pv.Count - 1
            For pi As Integer = 0 To 1
                If aryJud(pi) >= pv(pc) Then
                    btc += 1
                End If
                If aryGet(pi) >= pv(pc) Then
                    sbto += 1
                End If
                If aryInt(pi) >= pv(pc) Then
                    hbto += 1
                End If
            Next pi
        Next pc


        'ステータスを遺伝で反映
        Dim pnt As Integer = 0

        'スキル上限をあげる 7/19
        For i = 0 To 4
            ' The foal's caps are computed before the inheritance rolls because CalcInheritChance
            ' reads the foal's cap as sk1.
            svm.SetValueD(i, CalcSkillCap(svp1(i), svp2(i), svp1.GetValueD(i), svp2.GetValueD(i)))
        Next i
        For i = 0 To 4
            svm.SetValueE(i, CalcSkillCap(svp1.GetFlagB(i), svp2.GetFlagB(i), svp1.GetValueE(i), svp2.GetValueE(i)))
        Next i
        For i = 0 To 4
            svm.SetValueF(i, CalcSkillCap(svp1.GetFlagC(i), svp2.GetFlagC(i), svp1.GetValueF(i), svp2.GetValueF(i)))
        Next i

        '通常のステータスを反映
        For i = 0 To 4
            ' Each index is rolled on its own. The foal gains the flag when a 1 to 100 roll is at
            ' or under the chance, so chances of 100 or more always succeed.
            pnt = CalcInheritChance(svp1(i), svp2(i), svm.GetValueD(i), svp1.Range, svp2.Range, btc)
            If MiscTools.NextRandom(1, 100) <= pnt Then
                svm(i) = True
            End If
        Next i
        '戦闘用ステータスを反映
        For i = 0 To 4
            pnt = CalcInheritChance(svp1.GetFlagB(i), svp2.GetFlagB(i), svm.GetValueE(i), svp1.Range, svp2.Range, sbto)
            If MiscTools.NextRandom(1, 100) <= pnt Then
                svm.SetFlagB(i, True)
            End If
        Next i
        '回避用ステータスを反映
        For i = 0 To 4
            pnt = CalcInheritChance(svp1.GetFlagC(i), svp2.GetFlagC(i), svm.GetValueF(i), svp1.Range, svp2.Range, hbto)
            If MiscTools.NextRandom(1, 100) <= pnt Then
                svm.SetFlagC(i, True)
            End If
        Next i

        ' Each level starts at 1 and gains RollInheritedBonus for each of the five flags in its
        ' group. Five flags can push it to 11, which the caps after the boosts bring back to 10.
        svm.SecondaryLevel = 1
        svm.TertiaryLevel = 1
        svm.QuaternaryLevel = 1
        For j As Integer = 0 To 4
            ' The three levels use their own flag groups: indexed flags for SecondaryLevel, B for
            ' TertiaryLevel and C for QuaternaryLevel.
            svm.SecondaryLevel += RollInheritedBonus(svm(j))
            svm.TertiaryLevel += RollInheritedBonus(svm.GetFlagB(j))
            svm.QuaternaryLevel += RollInheritedBonus(svm.GetFlagC(j))
        Next j
        ' RollInheritedBonus never returns a negative number. These checks only keep each level at
        ' least 1.
        If svm.SecondaryLevel <= 0 Then
            svm.SecondaryLevel = 1
        End If
        If svm.TertiaryLevel <= 0 Then
            svm.TertiaryLevel = 1
        End If
        If svm.QuaternaryLevel <= 0 Then
            svm.QuaternaryLevel = 1
        End If

        ' Foals get a new random lifespan from MiscTools.NextRandom(130, 170). The level boosts
        ' below can shorten it.
        svm.Range = MiscTools.NextRandom(130, 170)

        ' Set when the matched-parent boost fires, so the averaged boost below is skipped and a
        ' foal pays the Range cost of only one of the two boosts.
        Dim flag As Boolean = False
        '特定の条件でパラメーターが上昇するテスト
        If svp1.SecondaryLevel = svp2.SecondaryLevel AndAlso svp1.TertiaryLevel = svp2.TertiaryLevel AndAlso svp1.QuaternaryLevel = svp2.QuaternaryLevel Then
            ' When both parents have identical three levels that are not all 1, there is a 10%
            ' chance that each foal level at or below the parent's level (and under 10)
            ' becomes the parent's level + 1. Each hit costs a DecreaseRange of 10 to 25, and
            ' setting flag skips the normal boost below.
            If svp1.SecondaryLevel > 1 OrElse svp1.TertiaryLevel > 1 OrElse svp1.QuaternaryLevel > 1 Then
                If MiscTools.NextRandom(1, 100) <= 10 Then
                    If svm.SecondaryLevel < 10 AndAlso svm.SecondaryLevel <= svp1.SecondaryLevel Then
                        svm.SecondaryLevel = svp1.SecondaryLevel + 1
                    End If
                    If svm.TertiaryLevel < 10 AndAlso svm.TertiaryLevel <= svp1.TertiaryLevel Then
                        svm.TertiaryLevel = svp1.TertiaryLevel + 1
                    End If
                    If svm.QuaternaryLevel < 10 AndAlso svm.QuaternaryLevel <= svp1.QuaternaryLevel Then
                        svm.QuaternaryLevel = svp1.QuaternaryLevel + 1
                    End If
                    svm.DecreaseRange(MiscTools.NextRandom(10, 25))
                    flag = True
                End If
            End If
        End If

        ' For each level, the target is ceil(parent average) + 1, capped at 10. A foal below
        ' the target has a 15% chance to jump to it, and each jump calls DecreaseRange(10 to
        ' 25). For example, parents at 4 and 7 give ceil(5.5) + 1 = 7.
        If flag = False Then
            '通常適用のステータス上昇
            Dim vv As Integer
            '潜在能力をここに適用する
            vv = Math.Ceiling((svp1.SecondaryLevel + svp2.SecondaryLevel) / 2) + 1
            If vv > 10 Then
                vv = 10 'ステータス値の上限10
            End If
            If svm.SecondaryLevel < vv Then
                If MiscTools.NextRandom(1, 100) <= 15 Then
                    svm.SecondaryLevel = vv
                    svm.DecreaseRange(MiscTools.NextRandom(10, 25))
                End If
            End If
            vv = Math.Ceiling((svp1.TertiaryLevel + svp2.TertiaryLevel) / 2) + 1
            If vv > 10 Then
                vv = 10
            End If
            If svm.TertiaryLevel < vv Then
                If MiscTools.NextRandom(1, 100) <= 15 Then
                    svm.TertiaryLevel = vv
                    svm.DecreaseRange(MiscTools.NextRandom(10, 25))
                End If
            End If
            vv = Math.Ceiling((svp1.QuaternaryLevel + svp2.QuaternaryLevel) / 2) + 1
            If vv > 10 Then
                vv = 10
            End If
            If svm.QuaternaryLevel < vv Then
                If MiscTools.NextRandom(1, 100) <= 15 Then
                    svm.QuaternaryLevel = vv
                    svm.DecreaseRange(MiscTools.NextRandom(10, 25))
                End If
            End If
        End If
        ' Both boosts can go past 10 (parent 10 plus 1, or an unboosted 11), so all three levels
        ' are clamped to 10 here.
        If svm.SecondaryLevel > 10 Then
            svm.SecondaryLevel = 10
        End If
        If svm.TertiaryLevel > 10 Then
            svm.TertiaryLevel = 10
        End If
        If svm.QuaternaryLevel > 10 Then
            svm.QuaternaryLevel = 10
        End If

        '成長速度を世代で補正
        Select Case svm.Level7
            ' Grade from generation. For example, generation 35 gives grade 3, which gives a
            ' maturity Offset of twice ReadCounter4 below.
            Case Is >= 100
                svm.Level9 = 5
            Case Is >= 60
                svm.Level9 = 4
            Case Is >= 30
                svm.Level9 = 3
            Case Is >= 10
                svm.Level9 = 2
            Case Else
                svm.Level9 = 1
        End Select

        ' Records the current turn count on the foal when it is conceived.
        svm.Level10 = [Shared].Player.TurnCount '11/12

        ' Gestation length. AdvanceTurn counts this down and treats reaching 0 as birth.
        svm.Counter = [Shared].Events.ReadCounter4()

        ' Sex is 1 when NextRandomPercent is 50 or under and 2 otherwise. ListHorsesBySex and
        ' BuildHorseMenu compare Level6 against these two values.
        If MiscTools.NextRandomPercent() <= 50 Then
            svm.Level6 = 1 '牡
        Else
            svm.Level6 = 2 '牝
        End If

        '成熟させるために必要な年数
        Select Case svm.Level9
            Case 1
                ' A higher grade means fewer maturity turns: ReadCounter4 times 3, 2.5, 2, 1.5 or
                ' 1 for grades 1 to 5.
                svm.Offset = [Shared].Events.ReadCounter4() * 3
            Case 2
                svm.Offset = [Shared].Events.ReadCounter4() * 2.5
            Case 3
                svm.Offset = [Shared].Events.ReadCounter4() * 2
            Case 4
                svm.Offset = [Shared].Events.ReadCounter4() * 1.5
            Case 5
                svm.Offset = [Shared].Events.ReadCounter4() * 1
        End Select

        '母馬を登録
        svm.Gain = svp2.PrimaryLevel

        ' Counts this breeding on the sire. Breed reads Threshold = 0 on the sire for its +5
        ' bonus, so a sire qualifies for it only until he has bred once.
        Call svp1.IncreaseThreshold(1)

        'ここまで新規

        Dim t As Integer = AddHorse(svm)
        ' Links the dam to her foal's number. ListHorsesBySex and CountHorsesBySex then exclude
        ' her, and RemoveHorse removes the foal with her.
        svp2.Level11 = t

        Call [Shared].Player.AddTourists(1) '苗ノルマが増加
        Call [Shared].Player.AddMerchants(1) '計上項目10/25
    End Sub

    ''' <summary>
    ''' With the flag, returns 2 on a 1 to 50 roll and 1 otherwise, so never 0. Without the flag,
    ''' returns 1 on a roll of 5 or less and 0 otherwise.
    ''' </summary>
    Private Function RollInheritedBonus(cj As Boolean) As Integer
        Dim ret As Integer = 0

        Dim rnd As Integer = MiscTools.NextRandom(1, 100)
        If cj = True Then
            ' NextRandom is given 1 to 100, so the ElseIf picks up every roll above 50.
            If rnd <= 50 Then
                ret = 2
            ElseIf rnd <= 100 Then
                ret = 1
            End If
        Else
            If rnd <= 5 Then
                ret = 1
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' パラメーター初期上限値を計算する
    ''' </summary>
    ''' <param name="svp1"></param>
    ''' <param name="svp2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CalcSkillCap(svp1 As Boolean, svp2 As Boolean, sk1 As Integer, sk2 As Integer) As Integer
        ' The foal's cap is the higher parent cap plus 5 if both parents have the flag, 3 if only
        ' the first does, 2 if only the second does, and 1 if neither does. Random extras follow,
        ' and the result is capped at 255.
        Dim ret As Integer = 0
        Dim pnt As Integer = 0
        If sk1 >= sk2 Then
            pnt = sk1
        Else
            pnt = sk2
        End If
        ' svp2 <> False means svp2 is True, so this is the both-parents case. For example, caps 40
        ' and 60 with both flags give 60 + 5 = 65 before the random extras.
        If svp1 = True AndAlso svp2 <> False Then
            pnt += 5
        ElseIf svp1 = True Then
            pnt += 3
        ElseIf svp2 = True Then
            pnt += 2
        Else
            pnt += 1
        End If

        ' A first roll of 2 or under adds 2. Otherwise a second, separate roll of 8 or under adds
        ' 1.
        If MiscTools.NextRandom(1, 100) <= 2 Then
            pnt += 2
        ElseIf MiscTools.NextRandom(1, 100) <= 8 Then
            pnt += 1
        End If

        ' Caps stay at most 255. CalcInheritChance's top tier checks sk1 >= 255.
        If pnt > 255 Then
            pnt = 255
        End If
        ret = pnt

        Return ret
    End Function

    ''' <summary>
    ''' 遺伝ステータスを更新
    ''' </summary>
    ''' <param name="svp1"></param>
    ''' <param name="svp2"></param>
    ''' <param name="sk1"></param>
    ''' <param name="p1"></param>
    ''' <param name="p2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CalcInheritChance(svp1 As Boolean, svp2 As Boolean, sk1 As Integer, p1 As Integer, p2 As Integer, Optional btc As Integer = 0) As Integer
        ' Builds a percent chance. The base is 50 if both parents carry the flag, 20 if one does
        ' and 1 if neither does. Tier bonuses for the foal's cap sk1 come next, then age bonuses
        ' for a young sire (p1) or dam (p2), then btc.
        Dim ret As Integer = 0 + btc
        Dim pnt As Integer = 0
        ' For example, both flags with sk1 = 100 give 50 + 2 + 3 + 4 + 5 = 64. Sire Range 5 adds 5
        ' and btc 3 adds 3, for a 72% chance.
        If svp1 = True AndAlso svp2 <> False Then
            pnt = 50
            If sk1 >= 5 Then
                pnt += 2
            End If
            If sk1 >= 20 Then
                pnt += 3
            End If
            If sk1 >= 40 Then
                pnt += 4
            End If
            If sk1 >= 80 Then
                pnt += 5
            End If
            If sk1 >= 160 Then
                pnt += 6
            End If
            If sk1 >= 240 Then
                pnt += 7
            End If
            If sk1 >= 255 Then
                pnt += 8
            End If

        ElseIf svp1 = True OrElse svp2 = True Then
            pnt = 20
            If sk1 >= 10 Then
                pnt += 2
            End If
            If sk1 >= 30 Then
                pnt += 3
            End If
            If sk1 >= 60 Then
                pnt += 4
            End If
            If sk1 >= 120 Then
                pnt += 5
            End If
            If sk1 >= 240 Then
                pnt += 6
            End If

        Else
            pnt = 1
            If sk1 >= 15 Then
                pnt += 1
            End If
            If sk1 >= 35 Then
                pnt += 1
            End If
            If sk1 >= 70 Then
                pnt += 2
            End If
            If sk1 >= 140 Then
                pnt += 2
            End If
            If sk1 >= 255 Then
                pnt += 3
            End If
        End If
        ' The age bonuses apply only to a parent that carries the flag. The sire counts under
        ' Range 10 and the dam under Range 30, matching EvaluateMatch.
        If svp1 = True AndAlso p1 < 10 Then
            pnt += (10 - p1)
        End If
        If svp2 = True AndAlso p2 < 30 Then
            pnt += (30 - p2)
        End If
        ' The starting value from btc is overwritten here, so btc is added exactly once.
        ret = pnt + btc

        Return ret
    End Function

    ''' <summary>
    ''' 馬車馬の名前を返す
    ''' </summary>
    ''' <param name="idp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetHorseName(idp As Integer) As String
        ' Returns the custom Title when Level5 is 0, and otherwise the label of the building entry
        ' that Level5 names. An unknown horse is a blank object from FindHorse. Any exception
        ' during the building lookup leaves "".
        GetHorseName = ""

        Try
            Dim svc As ControllerSettings = FindHorse(idp)
            ' SetHorseName sets Level5 to 0, so renamed horses take this branch.
            If svc.Level5 = 0 Then
                GetHorseName = svc.Title
            Else
                GetHorseName = [Shared].Events.FindBuilding(svc.Level5).Label
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' 指定の迷宮コードIDに未配置の馬車馬を配置する
    ''' </summary>
    ''' <param name="mzid">迷宮コードID</param>
    ''' <returns>IDO</returns>
    ''' <remarks></remarks>
    Public Function AddHorseFromMaze(mzid As Integer, Optional sex As Integer = 0, Optional allMin As Integer = 0) As Integer
        ' Creates one adult-template horse for area mzid and returns its new number. The template
        ' is a weighted random choice among mission entries whose IntValue2 equals mzid. It
        ' returns 0 when no entry matches.
        Dim ret As Integer = 0
        Dim mz As SextetNamedRecord = [Shared].Events.FindTerrain(mzid)
        ' The unit linked to the terrain supplies Health, which sets the range of every skill cap
        ' rolled below.
        Dim mdp As CharacterRecord = [Shared].Events.FindUnit(mz.Value3)
        Dim twk As New Collection
        Dim uma As Collection = [Shared].Events.GetMissions()
        Dim svpCount As Integer = 0
        ' Collects matching entries and totals their IntValue4 weights for the weighted draw.
        For Each svp As OptionSet In uma
            With svp
                If .IntValue2 = mzid Then
                    twk.Add(svp)
                    svpCount += .IntValue4
                End If
            End With
        Next svp
        If twk.Count > 0 Then
            ' Weighted draw. With weights 3 and 1, a roll up to 3 picks the first entry and a roll
            ' of 4 picks the second.
            Dim rse As Integer = MiscTools.NextRandom(1, svpCount)
            Dim sk As Integer = 0
            For Each svt As OptionSet In twk
                sk += svt.IntValue4
                If rse <= sk Then
                    Dim svc As New ControllerSettings("体験版　僕は王国行政官プラス")
                    With svc
                        .Level5 = PickUnusedNameId()
                        .SecondaryLevel = svt.IntValue5
                        .TertiaryLevel = svt.IntValue6
                        .QuaternaryLevel = svt.IntValue7
                        svc(0) = svt.Flag1
                        svc(1) = svt.Flag2
                        svc(2) = svt.Flag3
                        svc(3) = svt.Flag4
                        svc(4) = svt.Flag5
                        .SetFlagB(0, svt.Flag6)
                        .SetFlagB(1, svt.Flag7)
                        .SetFlagB(2, svt.Flag8)
                        .SetFlagB(3, svt.Flag9)
                        .SetFlagB(4, svt.Flag10)
                        .SetFlagC(0, svt.Flag11)
                        .SetFlagC(1, svt.Flag12)
                        .SetFlagC(2, svt.Flag13)
                        .SetFlagC(3, svt.Flag14)
                        .SetFlagC(4, svt.Flag15)

                        For j As Integer = 0 To 4
                            ' Each cap is rolled after its flag and level are set, because
                            ' RollSkillMax reads both. The three flag groups use Secondary,
                            ' Tertiary and Quaternary levels respectively.
                            .SetValueD(j, Me.RollSkillMax(svc(j), mdp.Health, .SecondaryLevel))
                            .SetValueE(j, Me.RollSkillMax(.GetFlagB(j), mdp.Health, .TertiaryLevel))
                            .SetValueF(j, Me.RollSkillMax(.GetFlagC(j), mdp.Health, .QuaternaryLevel))
                        Next j


                        .Level8 = svt.IntValue3 ' 最初の配置IDOはモンスターの種族を反映

                        '性別を決める 11/7
                        If sex = 0 Then
                            ' sex 0 means random: NextRandom(1, 2) yields 1 or 2, the same codes
                            ' Breed uses.
                            .Level6 = MiscTools.NextRandom(1, 2) '1牡、2牝
                        Else
                            .Level6 = sex
                        End If

                        '成熟させるために必要な年数
                        .Offset = MiscTools.NextRandom(12, 24) '仮決め
                        ' allMin = 1 makes the horse mature at once, which StartNewGame relies on
                        ' for its first pair.
                        If allMin = 1 Then
                            .Offset = 0 '5/31
                        End If

                        .Level9 = 1

                        ' Same lifespan draw as Breed, so bought and bred horses start from
                        ' matching Range draws.
                        .Range = MiscTools.NextRandom(130, 170) 'ランダム寿命にする
                    End With

                    ret = AddHorse(svc)
                    Exit For
                End If
            Next svt
        Else
            ' No entry matched this area, so the area number is logged and 0 is returned without
            ' adding a horse.
            MiscTools.LogValues("MazeID = " & mzid, "", "", "", False, True)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' 最大値を計算
    ''' </summary>
    ''' <param name="flag"></param>
    ''' <param name="p1"></param>
    ''' <param name="op1"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RollSkillMax(flag As Boolean, p1 As Integer, op1 As Integer) As Integer
        ' Returns a random value from NextRandom with the lower bound p1 × 2 and the upper bound
        ' p1² + op1 × 3, plus p1 × 2 when flag is set. For example, Health 5 and level 3 give
        ' bounds 10 to 34, or 10 to 44 with the flag.
        Dim smin As Integer = p1 * 2
        Dim stmp As Integer = p1 ^ 2 + op1 * 3
        If flag = True Then
            stmp += p1 * 2
        End If
        Dim ret As Integer = MiscTools.NextRandom(smin, stmp)

        Return ret
    End Function

    ''' <summary>
    ''' ソートなして返すバージョン
    ''' </summary>
    ''' <param name="sl"></param>
    ''' <param name="mzid"></param>
    ''' <param name="sex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildHorseMenu(sl As HorseFilter, Optional mzid As Integer = 0, Optional minSub As Integer = 0, Optional minBreed As Integer = 0, Optional minLevel As Integer = 0, Optional checkMode As Integer = 0, Optional sex As ListOption = ListOption.Default) As ArrayList
        ' Builds menu rows for born horses that pass the filter sl and the optional minimums. The
        ' CarriageHorse reward level decides how much detail each row shows. Only Available with
        ' Extended, and Candidates, are sorted afterwards.
        BuildHorseMenu = New ArrayList

        ' The CarriageHorse reward level gates detail: above 0 shows trait marks, growth and the pregnancy
        ' countdown, and above 1 also shows the maturity countdown and generation.
        Dim mutMin As Integer = [Shared].Player(LabelTables.RewardKind.CarriageHorse)
        For Each sv As ControllerSettings In horses
            Dim flag As Boolean = False

            ' AllHorses and AllAlive keep every born horse. Available and Candidates also need no
            ' contract. Males and Females keep born horses of sex 1 or 2. Males and Females rows
            ' get no columns because the row-building Select has no case for them.
            Select Case sl
                Case HorseFilter.AllHorses, HorseFilter.AllAlive
                    If sv.Counter = 0 Then
                        flag = True
                    End If
                Case HorseFilter.Available, HorseFilter.Candidates
                    If Not [Shared].Stats.HasContractFor(sv.PrimaryLevel) AndAlso sv.Counter = 0 Then
                        flag = True
                    End If
                Case HorseFilter.Males
                    '交配時用
                    If sv.Counter = 0 AndAlso sv.Level6 = 1 Then
                        flag = True
                    End If
                Case HorseFilter.Females
                    '交配時用
                    If sv.Counter = 0 AndAlso sv.Level6 = 2 Then
                        flag = True
                    End If
            End Select

            ' checkMode 1 drops horses below minLevel in SecondaryLevel or below minBreed in
            ' Level8. Mode 2 also needs QuaternaryLevel of at least minSub. Any other mode applies
            ' no minimums.
            If checkMode = 1 Then
                If flag = True Then
                    If minLevel > sv.SecondaryLevel OrElse minBreed > sv.Level8 Then
                        flag = False
                    End If
                End If
            ElseIf checkMode = 2 Then
                If flag = True Then
                    If minLevel > sv.SecondaryLevel OrElse minBreed > sv.Level8 OrElse minSub > sv.QuaternaryLevel Then
                        flag = False
                    End If
                End If
            End If

            If flag = True Then
                Dim row As FieldRow = New FieldRow(20, False)
                Select Case sl
                    Case HorseFilter.AllHorses, HorseFilter.Available, HorseFilter.Candidates
                        ' The first column marks the horse whose number equals mzid with 1 and
                        ' others with 0.
                        If sv.PrimaryLevel = mzid Then
                            row.AppendText = 1 '対象
                        Else
                            row.AppendText = 0 '対象
                        End If
                        row.AppendText = GetHorseName(sv.PrimaryLevel) '名前
                        ' A minimum of 0 turns the red highlight off. Otherwise AltText turns red
                        ' whenever the horse falls below that minimum.
                        If minBreed > 0 Then
                            If minBreed > sv.Level8 Then
                                row.AltText = "ff0000" '赤色
                            End If
                        End If
                        row.AppendText = [Shared].Catalog.GetHorseCoatLabel(sv.Level8)
                        row.AppendText = GetSexLabel(sv.Level6)
                        If minLevel > 0 Then
                            If minLevel > sv.SecondaryLevel Then
                                row.AltText = "ff0000" '赤色
                            End If
                        End If
                        row.AppendText = sv.SecondaryLevel
                        row.AppendText = sv.TertiaryLevel
                        If minSub > 0 Then
                            If minSub > sv.QuaternaryLevel Then
                                row.AltText = "ff0000" '赤色
                            End If
                        End If
                        row.AppendText = sv.QuaternaryLevel
                        row.AppendText = GetTraitMarks(sv.PrimaryLevel, 1)
                        row.AppendText = GetTraitMarks(sv.PrimaryLevel, 2)
                        row.AppendText = GetTraitMarks(sv.PrimaryLevel, 3)
                        row.AppendText = GetGrowthLabel(sv.Level9)
                        ' Shows the remaining maturity turns only from reward level 2 upward.
                        If sv.Offset = 0 Then
                            row.AppendText = "成熟"
                        Else
                            If mutMin > 1 Then
                                row.AppendText = "未熟(" & sv.Offset & ")"
                            Else
                                row.AppendText = "未熟"
                            End If
                        End If
                        If sv.Level6 = 2 Then
                            ' A mare with Level11 set is pregnant. From reward level 1 upward, the
                            ' foal's remaining Counter is shown. Stallions get an empty column, so
                            ' every row keeps the same column count.
                            If sv.Level11 > 0 Then
                                Dim tmp2 As String = ""
                                If mutMin > 0 Then
                                    Dim svm As ControllerSettings = FindHorse(sv.Level11)
                                    tmp2 = "受胎(" & svm.Counter & ")"
                                Else
                                    tmp2 = "受胎"
                                End If
                                row.AppendText = tmp2
                            Else
                                row.AppendText = "空胎"
                            End If
                        Else
                            row.AppendText = "" '空行
                        End If
                        ' Generation (Level7) shows only from reward level 2 upward, the same gate
                        ' as ListHorsesBySex and ListMateCandidates.
                        If mutMin > 1 Then
                            row.AppendText = sv.Level7
                        Else
                            row.AppendText = "不明"
                        End If
                        row.AppendText = GetLifespanText(sv.Range)
                        ' Candidates rows carry one extra value, TertiaryLevel × QuaternaryLevel ×
                        ' 10. For example, levels 4 and 5 give 200, shown before the horse number.
                        If sl = HorseFilter.Candidates Then
                            row.AppendText = sv.TertiaryLevel * sv.QuaternaryLevel * 10
                        End If
                        ' The horse number is always the last column, so callers can map a chosen
                        ' row back to FindHorse.
                        row.AppendText = sv.PrimaryLevel
                    ' AllAlive rows have no mark column. They instead show whether the horse has a
                    ' contract, as a work or pasture state, before the generation.
                    Case HorseFilter.AllAlive
                        row.AppendText = GetHorseName(sv.PrimaryLevel) '名前
                        row.AppendText = [Shared].Catalog.GetHorseCoatLabel(sv.Level8)
                        row.AppendText = GetSexLabel(sv.Level6)
                        row.AppendText = sv.SecondaryLevel
                        row.AppendText = sv.TertiaryLevel
                        row.AppendText = sv.QuaternaryLevel
                        row.AppendText = GetTraitMarks(sv.PrimaryLevel, 1)
                        row.AppendText = GetTraitMarks(sv.PrimaryLevel, 2)
                        row.AppendText = GetTraitMarks(sv.PrimaryLevel, 3)
                        row.AppendText = GetGrowthLabel(sv.Level9)
                        If sv.Offset = 0 Then
                            row.AppendText = "成熟"
                        Else
                            If mutMin > 1 Then
                                row.AppendText = "未熟(" & sv.Offset & ")"
                            Else
                                row.AppendText = "未熟"
                            End If
                        End If
                        If sv.Level6 = 2 Then
                            If sv.Level11 > 0 Then
                                Dim tmp2 As String = ""
                                If mutMin > 0 Then
                                    Dim svm As ControllerSettings = FindHorse(sv.Level11)
                                    tmp2 = "受胎(" & svm.Counter & ")"
                                Else
                                    tmp2 = "受胎"
                                End If
                                row.AppendText = tmp2
                            Else
                                row.AppendText = "空胎"
                            End If
                        Else
                            row.AppendText = "" '空行
                        End If
                        If [Shared].Stats.HasContractFor(sv.PrimaryLevel) Then
                            row.AppendText = "仕事中"
                        Else
                            row.AppendText = "放牧中"
                        End If
                        If mutMin > 1 Then
                            row.AppendText = sv.Level7
                        Else
                            row.AppendText = "不明"
                        End If
                        row.AppendText = GetLifespanText(sv.Range)
                        row.AppendText = sv.PrimaryLevel
                End Select
                Call BuildHorseMenu.Add(row)
            End If

        Next sv

        ' Counted from zero, Candidates column 15 holds the TertiaryLevel × QuaternaryLevel × 10
        ' value that SortArrayList orders by.
        Select Case sl
            Case HorseFilter.Available
                If sex = ListOption.Extended Then
                    Dim t As New SortableColumns
                    t.ToggleSortColumn(14)
                    t.ToggleSortColumn(3)
                    Call MiscTools.SortArrayList(BuildHorseMenu, t)
                End If
            Case HorseFilter.Candidates
                Dim t As New SortableColumns
                t.ToggleSortColumn(15)
                t.ToggleSortColumn(15)
                Call MiscTools.SortArrayList(BuildHorseMenu, t)
        End Select
    End Function

    ''' <summary>
    ''' 指定の性別の交配可能な馬車馬を返す
    ''' </summary>
    ''' <param name="idl"></param>
    ''' <param name="opt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListHorsesBySex(idl As Integer, Optional opt As Integer = 0) As ArrayList
        ' Lists mature, born horses of sex idl, one row each, ending with the horse number. Mares
        ' that are pregnant or have Range under 20 are left out.
        ListHorsesBySex = New ArrayList

        For Each svp As ControllerSettings In horses
            If svp.Level6 = idl AndAlso svp.Offset = 0 AndAlso svp.Counter = 0 Then
                Dim flag As Boolean = True

                ' Only mares get the extra checks. A stallion stays eligible whatever his Range.
                If svp.Level6 <> 1 Then
                    '牝の場合は妊娠明け+出産後でないと無理
                    If svp.Level11 > 0 OrElse svp.Range < 20 Then
                        flag = False
                    End If
                End If

                If flag = True Then
                    Dim row As New FieldRow(15, False)
                    row.AppendText = "0"
                    row.AppendText = GetHorseName(svp.PrimaryLevel) '名前
                    row.AppendText = [Shared].Catalog.GetHorseCoatLabel(svp.Level8)
                    row.AppendText = svp.SecondaryLevel
                    row.AppendText = svp.TertiaryLevel
                    row.AppendText = svp.QuaternaryLevel
                    row.AppendText = GetTraitMarks(svp.PrimaryLevel, 1)
                    row.AppendText = GetTraitMarks(svp.PrimaryLevel, 2)
                    row.AppendText = GetTraitMarks(svp.PrimaryLevel, 3)

                    ' opt above 0 adds a generation column, so rows are one column longer than
                    ' with the default opt.
                    If opt > 0 Then
                        If [Shared].Player(LabelTables.RewardKind.CarriageHorse) > 1 Then
                            row.AppendText = svp.Level7
                        Else
                            row.AppendText = "不明"
                        End If
                    End If
                    row.AppendText = GetLifespanText(svp.Range)

                    ' The horse number closes every row, whichever opt is used.
                    row.AppendText = svp.PrimaryLevel
                    ListHorsesBySex.Add(row)
                End If
            End If
        Next svp
    End Function

    ''' <summary>
    ''' 指定の性別の交配可能な頭数を返す
    ''' </summary>
    ''' <param name="idl"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CountHorsesBySex(idl As Integer) As Integer
        ' Counts the same horses ListHorsesBySex lists, so both filters must change together or
        ' the count and the list will disagree.
        Dim ret As Integer = 0

        For Each svp As ControllerSettings In horses
            If svp.Level6 = idl AndAlso svp.Offset = 0 AndAlso svp.Counter = 0 Then
                Dim flag As Boolean = True

                If svp.Level6 <> 1 Then
                    '牝の場合は妊娠明け+出産後でないと無理
                    If svp.Level11 > 0 OrElse svp.Range < 20 Then
                        flag = False
                    End If
                End If

                If flag = True Then
                    ret += 1
                End If
            End If
        Next svp

        Return ret
    End Function

    ''' <summary>
    ''' 子供がいたと仮定する仮想父母を取得(両親も対象として)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListMateCandidates(idl As Integer, sm As BreedingRole) As ArrayList
        ' Lists every mature, born horse whose sex differs from sm as a mate for horse idl, scored
        ' by EvaluateMatch and sorted on the score column.
        ListMateCandidates = New ArrayList

        Dim tgt As ControllerSettings = FindHorse(idl)

        For Each svp As ControllerSettings In horses
            With svp
                ' Mares that are pregnant or have Range under 20 are dropped, the same rule as
                ' ListHorsesBySex.
                If .Level6 <> sm AndAlso .Offset = 0 AndAlso .Counter = 0 Then
                    Dim flag As Boolean = True

                    If .Level6 <> 1 Then
                        '牝の場合は妊娠明け+出産後でないと無理
                        If .Level11 > 0 OrElse .Range < 20 Then
                            flag = False
                        End If
                    End If

                    If flag = True Then
                        Dim row As New FieldRow(15, False)
                        row.AppendText = "0"
                        row.AppendText = GetHorseName(.PrimaryLevel) '名前
                        row.AppendText = [Shared].Catalog.GetHorseCoatLabel(.Level8)
                        row.AppendText = .SecondaryLevel
                        row.AppendText = .TertiaryLevel
                        row.AppendText = .QuaternaryLevel
                        row.AppendText = GetTraitMarks(.PrimaryLevel, 1)
                        row.AppendText = GetTraitMarks(.PrimaryLevel, 2)
                        row.AppendText = GetTraitMarks(.PrimaryLevel, 3)

                        If [Shared].Player(LabelTables.RewardKind.CarriageHorse) > 1 Then
                            row.AppendText = .Level7
                        Else
                            row.AppendText = "不明"
                        End If
                        row.AppendText = GetLifespanText(.Range)

                        ' The target always takes the role that sm names. With sm = Male, tgt is
                        ' passed as sire and the candidate as dam; otherwise the order flips.
                        Dim t As Integer = 0
                        If sm = BreedingRole.Male Then
                            t = EvaluateMatch(tgt, svp)
                        Else
                            t = EvaluateMatch(svp, tgt)
                        End If

                        row.AppendText = t

                        row.AppendText = .PrimaryLevel
                        ListMateCandidates.Add(row)
                    End If
                End If
            End With
        Next svp

        'ソート
        If ListMateCandidates.Count > 0 Then
            ' Counted from zero, column 11 is the EvaluateMatch score added just before the horse
            ' number.
            Call MiscTools.SortArrayList(ListMateCandidates, 11, True)
        End If
    End Function

    ''' <summary>
    ''' 馬車馬の特性を記号で取得
    ''' </summary>
    ''' <param name="idp"></param>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTraitMarks(idp As Integer, id As Integer) As String
        ' Returns five characters, "o" for a set flag and "-" for a clear one, so flags 0 and 2
        ' give "o-o--". Below reward level 1 it returns a placeholder, and any exception leaves
        ' "".
        GetTraitMarks = ""

        Try
            If [Shared].Player(LabelTables.RewardKind.CarriageHorse) > 0 Then
                Dim svc As ControllerSettings = FindHorse(idp)
                Dim marks(4) As Boolean

                With svc
                    ' id 1, 2 and 3 pick the indexed, B and C flag groups. Any other id leaves
                    ' every mark False, giving "-----".
                    Select Case id
                        Case 1
                            For i As Integer = 0 To 4
                                marks(i) = svc(i)
                            Next i
                        Case 2
                            For i As Integer = 0 To 4
                                marks(i) = .GetFlagB(i)
                            Next i
                        Case 3
                            For i As Integer = 0 To 4
                                marks(i) = .GetFlagC(i)
                            Next i
                    End Select
                End With

                ' marks is always five long, so the result is always five characters once the
                ' reward level allows it.
                For i As Integer = 0 To 4
                    If marks(i) = True Then
                        GetTraitMarks += "o"
                    Else
                        GetTraitMarks += "-"
                    End If
                Next i
            Else
                GetTraitMarks = "不明"
            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' 馬車馬の成長速度を文字列に変換する
    ''' </summary>
    ''' <param name="idp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetGrowthLabel(idp As Integer) As String
        ' Maps growth grades 1 to 5 to labels once the reward level is at least 1. Any other grade
        ' returns "".
        GetGrowthLabel = ""

        If [Shared].Player(LabelTables.RewardKind.CarriageHorse) > 0 Then
            Select Case idp
                Case 1
                    GetGrowthLabel = "晩成"
                Case 2
                    GetGrowthLabel = "遅め"
                Case 3
                    GetGrowthLabel = "普通"
                Case 4
                    GetGrowthLabel = "早め"
                Case 5
                    GetGrowthLabel = "早熟"
            End Select
        Else
            GetGrowthLabel = "不明"
        End If
    End Function

    ''' <summary>
    ''' 生存期間を文字列に変換する
    ''' </summary>
    ''' <param name="idp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLifespanText(idp As Integer) As String
        ' Range is returned as its plain number, converted implicitly to a string.
        GetLifespanText = idp
    End Function

    ''' <summary>
    ''' 馬車馬の性別を文字列で返す
    ''' </summary>
    ''' <param name="idp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSexLabel(idp As Integer) As String
        ' 1 and 2 map to the two sex labels. Any other code is logged and returns "".
        Dim ret As String = ""

        Select Case idp
            Case 1
                ret = "牡"
            Case 2
                ret = "牝"
            Case Else
                Call MiscTools.LogValues(idp, "", "", "", False, True)
        End Select

        Return ret
    End Function

    ''' <summary>
    ''' 馬車馬の最大頭数
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCapacity() As Integer
        ' Base capacity comes from ReadCounter7, plus 6 per level of each stable. For example, a
        ' level 3 stable adds 18.
        Dim ret As Integer = [Shared].Events.ReadCounter7()

        Dim twk As Collection = [Shared].Population.GetBuildingsOfType(LabelTables.BuildingType.Stable)
        For Each sgs As SkillBlock In twk
            Dim lv As Integer = sgs.Slot5
            Dim flag As Boolean = True
            ' When Slot9 is above 0, a stable counts one level lower, and a level 1 stable adds
            ' nothing. For example, a level 2 stable with Slot9 set adds 6.
            If sgs.Slot9 > 0 Then
                If sgs.Slot5 = 1 Then
                    flag = False
                Else
                    lv -= 1
                End If
            End If
            If flag = True Then
                ret += lv * 6
            End If
        Next sgs

        Return ret
    End Function

    ''' <summary>
    ''' 放牧中の馬車馬の人数を取得
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CountIdle() As Integer
        ' Counts born horses with no contract. Immature horses count too, because Offset is not
        ' checked.
        Dim ret As Integer = 0

        For Each svp As ControllerSettings In horses
            If svp.Counter = 0 AndAlso Not [Shared].Stats.HasContractFor(svp.PrimaryLevel) Then
                ret += 1
            End If
        Next svp

        Return ret
    End Function

    ''' <summary>
    ''' 生きている馬車馬の人数を取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CountLiving() As Integer
        ' Counts every born horse (Counter = 0), mature or not. Unborn foals are excluded, so they
        ' never count toward capacity.
        Dim ret As Integer = 0

        For Each svp As ControllerSettings In horses
            If svp.Counter = 0 Then
                ret += 1
            End If
        Next svp

        Return ret
    End Function

    ''' <summary>
    ''' 馬車馬が最大値を超えているかどうか
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsOverCapacity() As Boolean
        ' Strictly greater: a herd exactly at capacity is not over it.
        Dim ret As Boolean = False

        If GetCapacity() < CountLiving() Then
            ret = True
        End If

        Return ret
    End Function

    ''' <summary>
    ''' 迷宮に配置できる状態かを返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWarnings() As Collection
        ' Returns one text block per problem. An empty collection means no warning applies.
        Dim oks As New Collection

        If Not [Shared].Player.HasSpareOrders() Then
            Call GraphicsHelpers.AddTextBlock(oks, "命令書がありません", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
        End If

        If IsOverCapacity() Then
            Call GraphicsHelpers.AddTextBlock(oks, "馬車馬が最大数を超えています(厩舎を設置するか、レベルを上げてください)", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
        End If

        Return oks
    End Function

    ''' <summary>
    ''' 馬車馬を始末する
    ''' </summary>
    ''' <param name="idp"></param>
    ''' <remarks></remarks>
    Public Sub RemoveHorse(idp As Integer)
        ' If the horse is a pregnant mare, her unborn foal is removed first so no foal entry is
        ' left behind. An unknown number yields a blank horse from FindHorse, and the final Remove
        ' then throws on the missing key.
        Dim svc As ControllerSettings = FindHorse(idp)
        If svc.Level11 > 0 Then
            Call horses.Remove("ID" & svc.Level11)
        End If
        Call horses.Remove("ID" & idp)
    End Sub

    ''' <summary>
    ''' 成長途中の馬車馬のステータスをみる場合の時間補正を行う
    ''' </summary>
    ''' <param name="ch"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ScaleByTen(ch As Integer) As Integer
        ' Multiplies by 10: 3 becomes 30.
        ScaleByTen = ch * 10
    End Function

    ''' <summary>
    ''' 成長速度が未設定の馬車馬を補正する
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnsureGrades()
        ' A grade of 0 has no label in GetGrowthLabel. Setting it to 1 gives such horses the
        ' slowest grade that Breed and AddHorseFromMaze also use.
        For Each svc As ControllerSettings In horses
            If svc.Level9 = 0 Then
                svc.Level9 = 1

            End If
        Next svc
    End Sub

    Private Enum HorseField As Integer
        Id = 0
        Age = 1
        Speed = 2
        Stamina = 3
        Power = 4
        Temper = 5
        Status = 6
        Gender = 7
    End Enum

    ''' <summary>
    ''' Values passed as sl to BuildHorseMenu, which picks both the row filter and the column
    ''' layout.
    ''' </summary>
    Public Enum HorseFilter As Integer
        AllHorses = 0
        Available = 1
        AllAlive = 2
        Males = 3
        Females = 4
        Candidates = 5
    End Enum

    ''' <summary>
    ''' Passed as BuildHorseMenu's sex argument. Only Extended, combined with Available, turns on
    ''' sorting.
    ''' </summary>
    Public Enum ListOption As Integer
        [Default] = 0
        Extended = 1
    End Enum

    ''' <summary>
    ''' Values compared directly with Level6, so they must stay equal to the sex codes 1 and 2 that
    ''' Breed and AddHorseFromMaze assign.
    ''' </summary>
    Public Enum BreedingRole As Integer
        Male = 1
        Female = 2
    End Enum
End Class
