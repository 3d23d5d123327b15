''' <summary>
''' 体験版特別用ゲームデータファイル管理クラス
''' </summary>
Public Class GameDataStore

    ''' <summary>
    ''' 地域
    ''' </summary>
    Private regions As New Collection

    ''' <summary>
    ''' 回復施設
    ''' </summary>
    Private recoveryFacilities As New Collection

    ''' <summary>
    ''' 建物
    ''' </summary>
    Private buildings As New Collection

    ''' <summary>
    ''' 兵科
    ''' </summary>
    Private branches As New Collection

    ''' <summary>
    ''' 兵種
    ''' </summary>
    Private troopTypes As New Collection

    ''' <summary>
    ''' 訓練
    ''' </summary>
    Private trainings As New Collection

    ''' <summary>
    ''' 職業
    ''' </summary>
    Private occupations As New Collection

    ''' <summary>
    ''' 家族形態
    ''' </summary>
    Private familyTypes As New Collection

    ''' <summary>
    ''' 職階
    ''' </summary>
    Private jobRanks As New Collection

    ''' <summary>
    ''' 将軍官位
    ''' </summary>
    Private generalRanks As New Collection

    ''' <summary>
    ''' 施設将軍官位
    ''' </summary>
    Private facilityGeneralRanks As New Collection

    ''' <summary>
    ''' 貴族官位
    ''' </summary>
    Private nobleRanks As New Collection

    ''' <summary>
    ''' 兵士官位
    ''' </summary>
    Private soldierRanks As New Collection

    ''' <summary>
    ''' 王族官位
    ''' </summary>
    Private royalRanks As New Collection

    ''' <summary>
    ''' 平民官位
    ''' </summary>
    Private commonerRanks As New Collection

    ''' <summary>
    ''' 職種官位
    ''' </summary>
    Private jobTypeRanks As New Collection

    ''' <summary>
    ''' 人物像
    ''' </summary>
    Private personaProfiles As New Collection

    ''' <summary>
    ''' 人物人生
    ''' </summary>
    Private personLives As New Collection

    ''' <summary>
    ''' 人物素質
    ''' </summary>
    Private personAptitudes As New Collection

    ''' <summary>
    ''' 人物性格
    ''' </summary>
    Private personPersonalities As New Collection

    ''' <summary>
    ''' 人物状態
    ''' </summary>
    Private personStates As New Collection

    ''' <summary>
    ''' 人物雇用可否
    ''' </summary>
    Private personHireability As New Collection

    ''' <summary>
    ''' 人物市民身分
    ''' </summary>
    Private personCitizenStatus As New Collection

    ''' <summary>
    ''' 兵士能力
    ''' </summary>
    Private soldierAbilities As New Collection

    ''' <summary>
    ''' 原初将軍器性
    ''' </summary>
    Private originalGeneralCaliber As New Collection

    ''' <summary>
    ''' 軍隊設定値
    ''' </summary>
    Private armySettings As New Collection

    ''' <summary>
    ''' 派閥設定値
    ''' </summary>
    Private factionSettings As New Collection

    ''' <summary>
    ''' 官位が上がった時場所が足りない場合発生する反応
    ''' </summary>
    Private promotionOverflowReactions As New Collection

    ''' <summary>
    ''' 貴族変化設定
    ''' </summary>
    Private nobleChangeSettings As New Collection

    ''' <summary>
    ''' 人物変化設定
    ''' </summary>
    Private personChangeSettings As New Collection

    ''' <summary>
    ''' 部隊変化設定
    ''' </summary>
    Private unitChangeSettings As New Collection

    ''' <summary>
    ''' 世界書籍設定値
    ''' </summary>
    Private worldBookSettings As New Collection

    ''' <summary>
    ''' 世界ミッション基礎値
    ''' </summary>
    Private worldMissionBaseValues As New Collection

    ''' <summary>
    ''' 世界素質補正ダイス
    ''' </summary>
    Private worldAptitudeDice As New Collection

    ''' <summary>
    ''' 世界家族形態設定値
    ''' </summary>
    Private worldFamilyTypeSettings As New Collection

    ''' <summary>
    ''' counter1 through counter10 hold the ten numeric sections, parts 35 to 44, in that order.
    ''' They stay Nothing until LoadGameData gets past the section-count check, so no ReadCounter
    ''' function may be called before that.
    ''' </summary>
    Private counter1 As BoundedCounter
    Private counter2 As BoundedCounter
    Private counter3 As BoundedCounter
    Private counter4 As BoundedCounter
    Private counter5 As BoundedCounter
    Private counter6 As BoundedCounter
    Private counter7 As BoundedCounter
    Private counter8 As BoundedCounter
    Private counter9 As BoundedCounter
    Private counter10 As BoundedCounter

    ''' <summary>
    ''' Fills every collection and counter in one pass from the scrambled file in the startup
    ''' folder. It returns True only when the file exists, unscrambles into exactly 45 sections and
    ''' every load step finishes without an exception. The collections are only appended to, never
    ''' cleared, so a second call on the same instance re-adds keys that already exist.
    ''' Collection.Add raises an error for a duplicate key, which ends that second load partway.
    ''' </summary>
    Public Function LoadGameData(ByVal key As String) As Boolean

        ' The path is the startup folder, a backslash and the file name. Existence is checked
        ' first, so a missing file takes the Else branch and returns False without any message.
        Dim exists As Boolean = [Shared].Options.FileExists(System.Windows.Forms.Application.StartupPath & "\ieokptrialgamedata.yrt")

        If exists = True Then

            ' This repeats the same path expression as the existence check, so both lines must
            ' change together if the file name or folder changes.
            Dim encrypted() As Byte = [Shared].Options.ReadAllBytes(System.Windows.Forms.Application.StartupPath & "\ieokptrialgamedata.yrt")
            ' The caller's key is passed unchanged to MiscTools.UnscrambleBytes before any text
            ' decoding. The section count below is the only test applied to the result before
            ' parsing starts.
            Dim decrypted() As Byte = MiscTools.UnscrambleBytes(encrypted, key)
            ' The bytes are decoded as UTF-16 little-endian (Encoding.Unicode), then split on
            ' Chr(59), the semicolon. Section text must therefore never contain a semicolon. One
            ' stray ";" inside a table gives 46 parts and fails the check below.
            Dim parts() As String = System.Text.Encoding.Unicode.GetString(decrypted, 0, decrypted.Length).Split(Chr(59))

            ' 45 parts are 35 table sections (indices 0 to 34) plus 10 integer sections (35 to
            ' 44), joined by 44 semicolons. Any other count stops here, before any collection is
            ' touched.
            If parts.Length = 45 Then
                '正常な復号
            Else
                '壊れている
                MsgBox("ゲームデータを正常に復号できませんでした")
                ' Leaves every collection empty and every counter Nothing, so the caller must not
                ' use the store after a False result.
                Return False
            End If

            ' Each index feeds one collection in a fixed order, which must match the order the
            ' sections were written in. Each loader turns its section into one record per
            ' non-empty line.
            LoadRegions(parts(0))
            LoadRecoveryFacilities(parts(1))
            LoadBuildings(parts(2))
            LoadBranches(parts(3))
            LoadTroopTypes(parts(4))
            LoadTrainings(parts(5))
            LoadOccupations(parts(6))
            LoadFamilyTypes(parts(7))
            LoadJobRanks(parts(8))
            LoadGeneralRanks(parts(9))
            LoadFacilityGeneralRanks(parts(10))
            LoadNobleRanks(parts(11))
            LoadSoldierRanks(parts(12))
            LoadRoyalRanks(parts(13))
            LoadCommonerRanks(parts(14))
            LoadJobTypeRanks(parts(15))
            ' Parts 16 to 23 go to the person-related tables. Of these, only 16 to 20 are keyed;
            ' 21 to 23 are stored without keys.
            LoadPersonaProfiles(parts(16))
            LoadPersonLives(parts(17))
            LoadPersonAptitudes(parts(18))
            LoadPersonPersonalities(parts(19))
            LoadPersonStates(parts(20))
            LoadPersonHireability(parts(21))
            LoadPersonCitizenStatus(parts(22))
            LoadSoldierAbilities(parts(23))
            LoadOriginalGeneralCaliber(parts(24))
            ' Parts 25 to 34 are the settings tables. Index 34 is the last table section;
            ' everything after it is read as a single integer.
            LoadArmySettings(parts(25))
            LoadFactionSettings(parts(26))
            LoadPromotionOverflowReactions(parts(27))
            LoadNobleChangeSettings(parts(28))
            LoadPersonChangeSettings(parts(29))
            LoadUnitChangeSettings(parts(30))
            LoadWorldBookSettings(parts(31))
            LoadWorldMissionBaseValues(parts(32))
            LoadWorldAptitudeDice(parts(33))
            LoadWorldFamilyTypeSettings(parts(34))

            ' Each counter gets the same three constructor arguments and then its own value. CInt
            ' converts the section text, so parts 35 to 44 must be numeric. CInt rounds halves to
            ' even: "2.5" gives 2 and "3.5" gives 4. Non-numeric text raises InvalidCastException,
            ' which propagates to the caller after all 35 tables have already been filled.
            counter1 = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
            counter1.SetValue(CInt(parts(35)))

            ' Part 36; same construction as counter1.
            counter2 = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
            counter2.SetValue(CInt(parts(36)))

            counter3 = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
            counter3.SetValue(CInt(parts(37)))

            counter4 = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
            counter4.SetValue(CInt(parts(38)))

            counter5 = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
            counter5.SetValue(CInt(parts(39)))

            ' Part 40 feeds counter6; the later counters follow the same pattern up to part 44.
            counter6 = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
            counter6.SetValue(CInt(parts(40)))

            counter7 = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
            counter7.SetValue(CInt(parts(41)))

            counter8 = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
            counter8.SetValue(CInt(parts(42)))

            counter9 = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
            counter9.SetValue(CInt(parts(43)))

            counter10 = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
            counter10.SetValue(CInt(parts(44)))

            ' Reached only when all 45 sections were consumed without an exception.
            Return True

        Else
            '壊れている
            Return False
        End If
    End Function

    ''' <summary>
    ''' 1季節のターン数(部分35)。季節・年の計算、月単位の納期、貴族ポイントの支払いターンに使う
    ''' </summary>
    Public Function ReadCounter1() As Integer
        ' Returns whatever counter1 reports through GetValue, the counter that was fed part 35. It
        ' throws NullReferenceException if LoadGameData has not passed its section check on this
        ' instance.
        Return counter1.GetValue
    End Function

    ''' <summary>
    ''' 探索マップの縦マス数(部分36)
    ''' </summary>
    Public Function ReadCounter2() As Integer
        ' counter2 comes from part 36; same precondition as ReadCounter1.
        Return counter2.GetValue
    End Function


    ''' <summary>
    ''' 探索マップの横マス数(部分37)
    ''' </summary>
    Public Function ReadCounter3() As Integer
        ' counter3 is assigned only in LoadGameData, so this is Nothing-dereferencing before a
        ' successful load.
        Return counter3.GetValue
    End Function


    ''' <summary>
    ''' 仔馬が生まれるまでのターン数(部分38)。主区画の作成ターン数の基本値にも使う
    ''' </summary>
    Public Function ReadCounter4() As Integer
        ' Reads the counter built from part 38.
        Return counter4.GetValue
    End Function

    ''' <summary>
    ''' 1年の季節数(部分39)
    ''' </summary>
    Public Function ReadCounter5() As Integer
        ' Reads the counter built from part 39; before a successful load it throws.
        Return counter5.GetValue
    End Function


    ''' <summary>
    ''' 体験版の最終ターン(部分40)
    ''' </summary>
    Public Function ReadCounter6() As Integer
        ' Reads the counter built from part 40.
        Return counter6.GetValue
    End Function


    ''' <summary>
    ''' 馬車馬の基本最大頭数(部分41)
    ''' </summary>
    Public Function ReadCounter7() As Integer
        ' Reads counter7, from part 41; requires a prior successful LoadGameData.
        Return counter7.GetValue
    End Function

    ''' <summary>
    ''' 市場収入・交易収入の基本値(部分42)
    ''' </summary>
    Public Function ReadCounter8() As Integer
        ' Reads counter8, from part 42.
        Return counter8.GetValue
    End Function


    ''' <summary>
    ''' 基本最大派遣数(部分43)
    ''' </summary>
    Public Function ReadCounter9() As Integer
        ' Reads counter9, from part 43.
        Return counter9.GetValue
    End Function

    ''' <summary>
    ''' 基本所持上限(部分44)
    ''' </summary>
    Public Function ReadCounter10() As Integer
        ' Reads counter10, the last section (part 44).
        Return counter10.GetValue
    End Function

    ''' <summary>
    ''' 地域ファイル読み込み
    ''' </summary>
    Private Sub LoadRegions(ByVal data As String)

        ' CRLF is first replaced with CR, so one Split handles both CRLF and bare-CR line ends. A
        ' bare LF is not a separator and stays inside the line. Example: "1,a" & vbCrLf & "2,b" &
        ' vbCrLf becomes "1,a" CR "2,b" CR, which splits into "1,a", "2,b" and "".
        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            ' Skips empty elements such as the trailing "" in that example. A line of spaces is
            ' not empty and still reaches the record parser.
            If lines(n) = "" Then
            Else
                ' A new PlayerRecord for every line, so each collection entry is a separate
                ' object.
                Dim record As New PlayerRecord
                record.Load(lines(n))
                ' The key is "ID" plus FirstValue. For example, FirstValue 12 gives "ID12", which
                ' FindItem(12) later looks up. Two lines with the same FirstValue make Add raise a
                ' duplicate-key error, which aborts the whole load.
                regions.Add(record, "ID" & record.FirstValue, Nothing, Nothing)
                ' Clearing the local does not affect the stored entry; the collection keeps its
                ' own reference.
                record = Nothing
            End If
        Next

    End Sub

    ''' <summary>
    ''' 回復施設データ読み込み
    ''' </summary>
    Private Sub LoadRecoveryFacilities(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New CharacterRecord
                record.LoadFromLine(lines(n))
                ' Keyed on Id. FindUnit and GetUnits read this recoveryFacilities collection.
                recoveryFacilities.Add(record, "ID" & record.Id, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub

    ''' <summary>
    ''' 建物データ読み込み
    ''' </summary>
    Private Sub LoadBuildings(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New SextetNamedRecord
                record.LoadFromCsv(lines(n))
                ' Keyed on Value1. The buildings collection is reached through FindTerrain and
                ' GetTerrains.
                buildings.Add(record, "ID" & record.Value1, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub

    ''' <summary>
    ''' 兵科データ読み込み
    ''' </summary>
    Private Sub LoadBranches(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New LabelledValue
                record.LoadCsv(lines(n))
                ' Keyed on Value. The branches collection is what FindBuilding and GetBuildings
                ' return from.
                branches.Add(record, "ID" & record.Value, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 兵種データ読み込み
    ''' </summary>
    Private Sub LoadTroopTypes(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New SingleValueRecord
                record.Load(lines(n))
                ' Keyed on Number. FindQuest looks up troopTypes with this same "ID" prefix.
                troopTypes.Add(record, "ID" & record.Number, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 訓練回数データファイル読み込み
    ''' </summary>
    Private Sub LoadTrainings(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New ElevenPartRecord
                record.LoadFromCsv(lines(n))
                ' Keyed on Value1. FindEvent reads trainings.
                trainings.Add(record, "ID" & record.Value1, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 職業データファイル読み込み
    ''' </summary>
    Private Sub LoadOccupations(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New ReadonlyStats
                record.LoadCsv(lines(n))
                ' Added with no key (Nothing). Occupations can only be reached by 1-based index or
                ' enumeration through GetSkills, and duplicate lines are all kept in file order.
                occupations.Add(record, Nothing, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 家族形態データファイル読み込み
    ''' </summary>
    Private Sub LoadFamilyTypes(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New OctetRecord
                record.LoadFromCsv(lines(n))
                ' Keyed on Value1. FindSkill reads familyTypes, not occupations.
                familyTypes.Add(record, "ID" & record.Value1, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 職階名データファイル読み込み
    ''' </summary>
    Private Sub LoadJobRanks(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New QuadRecord
                record.LoadFromCsv(lines(n))
                ' Keyed on Value1. FindScenario looks up jobRanks.
                jobRanks.Add(record, "ID" & record.Value1, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 将軍官位データファイル読み込み
    ''' </summary>
    Private Sub LoadGeneralRanks(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New SextetRecord
                record.LoadFromCsv(lines(n))
                ' Keyed on Value1. FindMap reads generalRanks.
                generalRanks.Add(record, "ID" & record.Value1, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 施設将軍官位データファイル読み込み
    ''' </summary>
    Private Sub LoadFacilityGeneralRanks(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New ItemRecord
                record.Load(lines(n))
                ' Keyed on Id. FindFaction reads facilityGeneralRanks.
                facilityGeneralRanks.Add(record, "ID" & record.Id, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 貴族官位データファイル読み込み
    ''' </summary>
    Private Sub LoadNobleRanks(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New SaveData
                record.LoadFromCsv(lines(n))
                ' Keyed on Id. FindResearch returns SaveData entries from nobleRanks.
                nobleRanks.Add(record, "ID" & record.Id, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 兵士官位データファイル読み込み
    ''' </summary>
    Private Sub LoadSoldierRanks(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New UnitRecord
                record.Load(lines(n))
                ' Keyed on FirstValue. FindDialog reads soldierRanks.
                soldierRanks.Add(record, "ID" & record.FirstValue, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 王族官位データファイル読み込み
    ''' </summary>
    Private Sub LoadRoyalRanks(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New ProgressRecord
                record.LoadCsv(lines(n))
                ' Keyed on FirstValue. FindArmy reads royalRanks.
                royalRanks.Add(record, "ID" & record.FirstValue, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 平民官位データファイル読み込み
    ''' </summary>
    Private Sub LoadCommonerRanks(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New SaveStatus
                record.LoadFromCsv(lines(n))
                ' Keyed on Hp, so each commoner rank line needs a distinct Hp value. FindShop
                ' looks up by that number.
                commonerRanks.Add(record, "ID" & record.Hp, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 職種官位データファイル読み込み
    ''' </summary>
    Private Sub LoadJobTypeRanks(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New FiveFieldRecord
                record.Load(lines(n))
                ' Keyed on Field1. FindCharacter reads jobTypeRanks.
                jobTypeRanks.Add(record, "ID" & record.Field1, Nothing, Nothing)
                record = Nothing
            End If
        Next
    End Sub


    ''' <summary>
    ''' 人物像データファイル読み込み
    ''' </summary>
    Private Sub LoadPersonaProfiles(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New SevenFieldRecord
                record.Load(lines(n))
                ' Keyed on Field1. FindTrait reads personaProfiles.
                personaProfiles.Add(record, "ID" & record.Field1, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 人物人生データファイル読み込み
    ''' </summary>
    Private Sub LoadPersonLives(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New NamedScoreRecord
                record.LoadRecord(lines(n))
                ' Keyed on ScoreValue1. FindWeapon reads personLives.
                personLives.Add(record, "ID" & record.ScoreValue1, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub

    ''' <summary>
    ''' 人物素質データファイル読み込み
    ''' </summary>
    Private Sub LoadPersonAptitudes(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New QuintRecord
                record.LoadRecord(lines(n))
                ' Keyed on ValueOne. FindArmor reads personAptitudes.
                personAptitudes.Add(record, "ID" & record.ValueOne, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub

    ''' <summary>
    ''' 人物性格データファイル読み込み
    ''' </summary>
    Private Sub LoadPersonPersonalities(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New QuadRecord2
                record.LoadRecord(lines(n))
                ' Keyed on ValueOne. FindSpell reads personPersonalities.
                personPersonalities.Add(record, "ID" & record.ValueOne, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 人物状態データファイル読み込み
    ''' </summary>
    Private Sub LoadPersonStates(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New SaveRecord
                ' This table parses with ParseSaveData rather than a Load method.
                record.ParseSaveData(lines(n))
                ' Keyed on Slot0. FindEnemy reads personStates.
                personStates.Add(record, "ID" & record.Slot0, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 人物雇用可否ファイル読み込み
    ''' </summary>
    Private Sub LoadPersonHireability(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New Range
                record.ParseRange(lines(n))
                ' Unkeyed, so the entries are kept in file order and reachable only through
                ' GetLevels by index or enumeration.
                personHireability.Add(record, Nothing, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub

    ''' <summary>
    ''' 人物市民身分ファイル読み込み
    ''' </summary>
    Private Sub LoadPersonCitizenStatus(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New Position2
                record.ParseCoordinates(lines(n))
                ' Unkeyed. GetResources is the only accessor for personCitizenStatus.
                personCitizenStatus.Add(record, Nothing, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 兵士能力データファイル読み込み
    ''' </summary>
    Private Sub LoadSoldierAbilities(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New PairRecord
                record.LoadFromCsv(lines(n))
                ' Unkeyed. soldierAbilities is exposed only by GetCosts.
                soldierAbilities.Add(record, Nothing, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub

    ''' <summary>
    ''' 原初将軍器性データファイル読み込み
    ''' </summary>
    Private Sub LoadOriginalGeneralCaliber(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New NamedPairRecord
                record.LoadRecord(lines(n))
                ' Keyed on FirstValue. FindEffect reads originalGeneralCaliber.
                originalGeneralCaliber.Add(record, "ID" & record.FirstValue, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 軍隊設定値データファイル読み込み
    ''' </summary>
    Private Sub LoadArmySettings(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New NamedTripleRecord
                record.LoadRecord(lines(n))
                ' Keyed on FirstValue. FindBonus reads armySettings.
                armySettings.Add(record, "ID" & record.FirstValue, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 派閥設定値データファイル読み込み
    ''' </summary>
    Private Sub LoadFactionSettings(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New PairRecord2
                record.Load(lines(n))
                ' Unkeyed. factionSettings is reachable through GetPerks only.
                factionSettings.Add(record, Nothing, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub

    ''' <summary>
    ''' 官位以上データファイル読み込み
    ''' </summary>
    Private Sub LoadPromotionOverflowReactions(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New Scale
                record.ParseScale(lines(n))
                ' Unkeyed. promotionOverflowReactions is exposed through GetTowns.
                promotionOverflowReactions.Add(record, Nothing, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 貴族変化データファイル読み込み
    ''' </summary>
    Private Sub LoadNobleChangeSettings(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New TripleRecord
                record.LoadFromCsv(lines(n))
                ' Keyed on Value1. FindTrophy reads nobleChangeSettings.
                nobleChangeSettings.Add(record, "ID" & record.Value1, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 人物変化データファイル読み込み
    ''' </summary>
    Private Sub LoadPersonChangeSettings(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New StatBlock2
                record.LoadCsv(lines(n))
                ' Keyed on ValueA. FindClass reads personChangeSettings.
                personChangeSettings.Add(record, "ID" & record.ValueA, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 部隊変化データファイル読み込み
    ''' </summary>
    Private Sub LoadUnitChangeSettings(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New OptionSet
                record.LoadCsv(lines(n))
                ' Keyed on IntValue1. FindMission reads unitChangeSettings.
                unitChangeSettings.Add(record, "ID" & record.IntValue1, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 世界書籍設定値データファイル読み込み
    ''' </summary>
    Private Sub LoadWorldBookSettings(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New QuadStatRecord
                record.LoadFromCsv(lines(n))
                ' Keyed on Value1. FindEquipment reads worldBookSettings.
                worldBookSettings.Add(record, "ID" & record.Value1, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 世界ミッション基礎値データファイル読み込み
    ''' </summary>
    Private Sub LoadWorldMissionBaseValues(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New SnapshotStats
                record.LoadCsv(lines(n))
                ' Keyed on ValueA. FindRoute reads worldMissionBaseValues.
                worldMissionBaseValues.Add(record, "ID" & record.ValueA, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub

    ''' <summary>
    ''' 世界素質補正ダイスファイル読み込み
    ''' </summary>
    Private Sub LoadWorldAptitudeDice(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New QuadTally
                record.LoadFromCsv(lines(n))
                ' Keyed on Value1. FindStage reads worldAptitudeDice.
                worldAptitudeDice.Add(record, "ID" & record.Value1, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' 世界家族形態データファイル読み込み
    ''' </summary>
    Private Sub LoadWorldFamilyTypeSettings(ByVal data As String)

        Dim lines() As String = data.Replace(vbCrLf, Chr(13)).Split(Chr(13))
        For n As Integer = 0 To lines.Count - 1 Step 1
            If lines(n) = "" Then
            Else
                Dim record As New LabeledPairRecord
                record.LoadRecord(lines(n))
                ' Keyed on FirstValue. FindChapter reads worldFamilyTypeSettings, the last table
                ' section (part 34).
                worldFamilyTypeSettings.Add(record, "ID" & record.FirstValue, Nothing, Nothing)
                record = Nothing
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the regions collection object itself, not a copy. Anything a caller adds or removes
    ''' is also seen by FindItem. Entries are 1-based when indexed by position.
    ''' </summary>
    Public Function GetItems() As Collection
        Return regions
    End Function

    ''' <summary>
    ''' Returns recoveryFacilities (part 1).
    ''' </summary>
    Public Function GetUnits() As Collection
        Return recoveryFacilities
    End Function

    ''' <summary>
    ''' Returns buildings (part 2).
    ''' </summary>
    Public Function GetTerrains() As Collection
        Return buildings
    End Function

    ''' <summary>
    ''' Returns branches (part 3).
    ''' </summary>
    Public Function GetBuildings() As Collection
        Return branches
    End Function

    ''' <summary>
    ''' Returns troopTypes (part 4).
    ''' </summary>
    Public Function GetQuests() As Collection
        Return troopTypes
    End Function

    ''' <summary>
    ''' Returns trainings (part 5).
    ''' </summary>
    Public Function GetEvents() As Collection
        Return trainings
    End Function

    ''' <summary>
    ''' Returns occupations (part 6). This is the only way to reach that unkeyed table.
    ''' </summary>
    Public Function GetSkills() As Collection
        Return occupations
    End Function

    ''' <summary>
    ''' Returns familyTypes (part 7).
    ''' </summary>
    Public Function GetScenarios() As Collection
        Return familyTypes
    End Function

    ''' <summary>
    ''' Returns jobRanks (part 8).
    ''' </summary>
    Public Function GetMaps() As Collection
        Return jobRanks
    End Function

    ''' <summary>
    ''' Returns generalRanks (part 9).
    ''' </summary>
    Public Function GetFactions() As Collection
        Return generalRanks
    End Function

    ''' <summary>
    ''' Returns facilityGeneralRanks (part 10).
    ''' </summary>
    Public Function GetResearches() As Collection
        Return facilityGeneralRanks
    End Function

    ''' <summary>
    ''' Returns nobleRanks (part 11).
    ''' </summary>
    Public Function GetDialogs() As Collection
        Return nobleRanks
    End Function

    ''' <summary>
    ''' Returns soldierRanks (part 12).
    ''' </summary>
    Public Function GetArmies() As Collection
        Return soldierRanks
    End Function

    ''' <summary>
    ''' Returns royalRanks (part 13).
    ''' </summary>
    Public Function GetShops() As Collection
        Return royalRanks
    End Function

    ''' <summary>
    ''' Returns commonerRanks (part 14), keyed by Hp.
    ''' </summary>
    Public Function GetCharacters() As Collection
        Return commonerRanks
    End Function

    ''' <summary>
    ''' Returns jobTypeRanks (part 15).
    ''' </summary>
    Public Function GetTraits() As Collection
        Return jobTypeRanks
    End Function

    ''' <summary>
    ''' Returns personaProfiles (part 16).
    ''' </summary>
    Public Function GetWeapons() As Collection
        Return personaProfiles
    End Function

    ''' <summary>
    ''' Returns personLives (part 17).
    ''' </summary>
    Public Function GetArmors() As Collection
        Return personLives
    End Function

    ''' <summary>
    ''' Returns personAptitudes (part 18).
    ''' </summary>
    Public Function GetSpells() As Collection
        Return personAptitudes
    End Function

    ''' <summary>
    ''' Returns personPersonalities (part 19).
    ''' </summary>
    Public Function GetEnemies() As Collection
        Return personPersonalities
    End Function

    ''' <summary>
    ''' Returns personStates (part 20).
    ''' </summary>
    Public Function GetItemSets() As Collection
        Return personStates
    End Function

    ''' <summary>
    ''' Returns the unkeyed personHireability table (part 21).
    ''' </summary>
    Public Function GetLevels() As Collection
        Return personHireability
    End Function

    ''' <summary>
    ''' Returns the unkeyed personCitizenStatus table (part 22).
    ''' </summary>
    Public Function GetResources() As Collection
        Return personCitizenStatus
    End Function

    ''' <summary>
    ''' Returns the unkeyed soldierAbilities table (part 23).
    ''' </summary>
    Public Function GetCosts() As Collection
        Return soldierAbilities
    End Function

    ''' <summary>
    ''' Returns originalGeneralCaliber (part 24).
    ''' </summary>
    Public Function GetEffects() As Collection
        Return originalGeneralCaliber
    End Function

    ''' <summary>
    ''' Returns armySettings (part 25).
    ''' </summary>
    Public Function GetBonuses() As Collection
        Return armySettings
    End Function

    ''' <summary>
    ''' Returns the unkeyed factionSettings table (part 26).
    ''' </summary>
    Public Function GetPerks() As Collection
        Return factionSettings
    End Function

    ''' <summary>
    ''' Returns the unkeyed promotionOverflowReactions table (part 27).
    ''' </summary>
    Public Function GetTowns() As Collection
        Return promotionOverflowReactions
    End Function

    ''' <summary>
    ''' Returns nobleChangeSettings (part 28).
    ''' </summary>
    Public Function GetTrophies() As Collection
        Return nobleChangeSettings
    End Function

    ''' <summary>
    ''' Returns personChangeSettings (part 29).
    ''' </summary>
    Public Function GetClasses() As Collection
        Return personChangeSettings
    End Function

    ''' <summary>
    ''' Returns unitChangeSettings (part 30).
    ''' </summary>
    Public Function GetMissions() As Collection
        Return unitChangeSettings
    End Function

    ''' <summary>
    ''' Returns worldBookSettings (part 31).
    ''' </summary>
    Public Function GetEquipment() As Collection
        Return worldBookSettings
    End Function

    ''' <summary>
    ''' Returns worldMissionBaseValues (part 32).
    ''' </summary>
    Public Function GetRoutes() As Collection
        Return worldMissionBaseValues
    End Function

    ''' <summary>
    ''' Returns worldAptitudeDice (part 33).
    ''' </summary>
    Public Function GetStages() As Collection
        Return worldAptitudeDice
    End Function

    ''' <summary>
    ''' Returns worldFamilyTypeSettings (part 34).
    ''' </summary>
    Public Function GetChapters() As Collection
        Return worldFamilyTypeSettings
    End Function

    ''' <summary>
    ''' Builds the same key as the loader: id 5 becomes "ID5". A missing key makes the Collection
    ''' indexer throw. The bare Catch turns that, or any other exception, into a new default
    ''' PlayerRecord. Callers therefore cannot tell a missing id from a record holding default
    ''' values, and each miss returns a fresh object that is not stored in the collection.
    ''' </summary>
    Public Function FindItem(ByVal id As Integer) As PlayerRecord
        Try : Return regions("ID" & id) : Catch : Return New PlayerRecord : End Try
    End Function

    ''' <summary>
    ''' Same lookup-or-default pattern over recoveryFacilities, keyed by Id.
    ''' </summary>
    Public Function FindUnit(ByVal id As Integer) As CharacterRecord
        Try : Return recoveryFacilities("ID" & id) : Catch : Return New CharacterRecord : End Try
    End Function

    ''' <summary>
    ''' Reads buildings. An id absent from the file yields a blank SextetNamedRecord.
    ''' </summary>
    Public Function FindTerrain(ByVal id As Integer) As SextetNamedRecord
        Try : Return buildings("ID" & id) : Catch : Return New SextetNamedRecord : End Try
    End Function

    ''' <summary>
    ''' Reads branches, matching on the Value used as key at load time.
    ''' </summary>
    Public Function FindBuilding(ByVal id As Integer) As LabelledValue
        Try : Return branches("ID" & id) : Catch : Return New LabelledValue : End Try
    End Function

    ''' <summary>
    ''' Reads troopTypes, matching on Number.
    ''' </summary>
    Public Function FindQuest(ByVal id As Integer) As SingleValueRecord
        Try : Return troopTypes("ID" & id) : Catch : Return New SingleValueRecord : End Try
    End Function

    ''' <summary>
    ''' Reads trainings. A miss returns a new ElevenPartRecord.
    ''' </summary>
    Public Function FindEvent(ByVal id As Integer) As ElevenPartRecord
        Try : Return trainings("ID" & id) : Catch : Return New ElevenPartRecord : End Try
    End Function

    ''' <summary>
    ''' Reads familyTypes. Occupations have no keyed lookup.
    ''' </summary>
    Public Function FindSkill(ByVal id As Integer) As OctetRecord
        Try : Return familyTypes("ID" & id) : Catch : Return New OctetRecord : End Try
    End Function

    ''' <summary>
    ''' Reads jobRanks, matching on Value1.
    ''' </summary>
    Public Function FindScenario(ByVal id As Integer) As QuadRecord
        Try : Return jobRanks("ID" & id) : Catch : Return New QuadRecord : End Try
    End Function

    ''' <summary>
    ''' Reads generalRanks. A hit returns the stored object itself, so changes to it persist for
    ''' later lookups.
    ''' </summary>
    Public Function FindMap(ByVal id As Integer) As SextetRecord
        Try : Return generalRanks("ID" & id) : Catch : Return New SextetRecord : End Try
    End Function

    ''' <summary>
    ''' Reads facilityGeneralRanks, matching on Id.
    ''' </summary>
    Public Function FindFaction(ByVal id As Integer) As ItemRecord
        Try : Return facilityGeneralRanks("ID" & id) : Catch : Return New ItemRecord : End Try
    End Function

    ''' <summary>
    ''' Reads nobleRanks, matching on Id.
    ''' </summary>
    Public Function FindResearch(ByVal id As Integer) As SaveData
        Try : Return nobleRanks("ID" & id) : Catch : Return New SaveData : End Try
    End Function

    ''' <summary>
    ''' Reads soldierRanks, matching on FirstValue.
    ''' </summary>
    Public Function FindDialog(ByVal id As Integer) As UnitRecord
        Try : Return soldierRanks("ID" & id) : Catch : Return New UnitRecord : End Try
    End Function

    ''' <summary>
    ''' Reads royalRanks, matching on FirstValue.
    ''' </summary>
    Public Function FindArmy(ByVal id As Integer) As ProgressRecord
        Try : Return royalRanks("ID" & id) : Catch : Return New ProgressRecord : End Try
    End Function

    ''' <summary>
    ''' Reads commonerRanks, so id must equal the Hp value used as key at load time.
    ''' </summary>
    Public Function FindShop(ByVal id As Integer) As SaveStatus
        Try : Return commonerRanks("ID" & id) : Catch : Return New SaveStatus : End Try
    End Function

    ''' <summary>
    ''' Reads jobTypeRanks, matching on Field1.
    ''' </summary>
    Public Function FindCharacter(ByVal id As Integer) As FiveFieldRecord
        Try : Return jobTypeRanks("ID" & id) : Catch : Return New FiveFieldRecord : End Try
    End Function

    ''' <summary>
    ''' Reads personaProfiles, matching on Field1.
    ''' </summary>
    Public Function FindTrait(ByVal id As Integer) As SevenFieldRecord
        Try : Return personaProfiles("ID" & id) : Catch : Return New SevenFieldRecord : End Try
    End Function

    ''' <summary>
    ''' Reads personLives, matching on ScoreValue1.
    ''' </summary>
    Public Function FindWeapon(ByVal id As Integer) As NamedScoreRecord
        Try : Return personLives("ID" & id) : Catch : Return New NamedScoreRecord : End Try
    End Function

    ''' <summary>
    ''' Reads personAptitudes, matching on ValueOne.
    ''' </summary>
    Public Function FindArmor(ByVal id As Integer) As QuintRecord
        Try : Return personAptitudes("ID" & id) : Catch : Return New QuintRecord : End Try
    End Function

    ''' <summary>
    ''' Reads personPersonalities, matching on ValueOne.
    ''' </summary>
    Public Function FindSpell(ByVal id As Integer) As QuadRecord2
        Try : Return personPersonalities("ID" & id) : Catch : Return New QuadRecord2 : End Try
    End Function

    ''' <summary>
    ''' Reads personStates, matching on Slot0. The next lookup skips the unkeyed tables, parts 21 to
    ''' 23.
    ''' </summary>
    Public Function FindEnemy(ByVal id As Integer) As SaveRecord
        Try : Return personStates("ID" & id) : Catch : Return New SaveRecord : End Try
    End Function

    ''' <summary>
    ''' Reads originalGeneralCaliber, matching on FirstValue.
    ''' </summary>
    Public Function FindEffect(ByVal id As Integer) As NamedPairRecord
        Try : Return originalGeneralCaliber("ID" & id) : Catch : Return New NamedPairRecord : End Try
    End Function

    ''' <summary>
    ''' Reads armySettings. There is no lookup for the unkeyed factionSettings or
    ''' promotionOverflowReactions tables.
    ''' </summary>
    Public Function FindBonus(ByVal id As Integer) As NamedTripleRecord
        Try : Return armySettings("ID" & id) : Catch : Return New NamedTripleRecord : End Try
    End Function

    ''' <summary>
    ''' Reads nobleChangeSettings, matching on Value1.
    ''' </summary>
    Public Function FindTrophy(ByVal id As Integer) As TripleRecord
        Try : Return nobleChangeSettings("ID" & id) : Catch : Return New TripleRecord : End Try
    End Function

    ''' <summary>
    ''' Reads personChangeSettings, matching on ValueA.
    ''' </summary>
    Public Function FindClass(ByVal id As Integer) As StatBlock2
        Try : Return personChangeSettings("ID" & id) : Catch : Return New StatBlock2 : End Try
    End Function

    ''' <summary>
    ''' Reads unitChangeSettings, matching on IntValue1.
    ''' </summary>
    Public Function FindMission(ByVal id As Integer) As OptionSet
        Try : Return unitChangeSettings("ID" & id) : Catch : Return New OptionSet : End Try
    End Function

    ''' <summary>
    ''' Reads worldBookSettings, matching on Value1.
    ''' </summary>
    Public Function FindEquipment(ByVal id As Integer) As QuadStatRecord
        Try : Return worldBookSettings("ID" & id) : Catch : Return New QuadStatRecord : End Try
    End Function

    ''' <summary>
    ''' Reads worldMissionBaseValues, matching on ValueA.
    ''' </summary>
    Public Function FindRoute(ByVal id As Integer) As SnapshotStats
        Try : Return worldMissionBaseValues("ID" & id) : Catch : Return New SnapshotStats : End Try
    End Function

    ''' <summary>
    ''' Reads worldAptitudeDice, matching on Value1.
    ''' </summary>
    Public Function FindStage(ByVal id As Integer) As QuadTally
        Try : Return worldAptitudeDice("ID" & id) : Catch : Return New QuadTally : End Try
    End Function

    ''' <summary>
    ''' Reads worldFamilyTypeSettings. Before LoadGameData has run, every lookup here and above
    ''' misses and returns a new default object.
    ''' </summary>
    Public Function FindChapter(ByVal id As Integer) As LabeledPairRecord
        Try : Return worldFamilyTypeSettings("ID" & id) : Catch : Return New LabeledPairRecord : End Try
    End Function

End Class
