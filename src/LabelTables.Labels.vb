Option Strict On
Partial Public Class LabelTables

  ''' <summary>
  ''' Every label method here starts from an empty string and has no Case Else. A value with no
  ''' Case, such as 0 or 9 for TownName, returns an empty string rather than failing. These are
  ''' instance methods, so a caller needs a LabelTables object even though no state is read.
  ''' </summary>
  Public Function GetTownNameLabel(ByVal e As TownName) As String
    ' g is the fallback: it is set only inside a matching Case, so any value that reaches Return
    ' without a match comes back as the empty string. A caller therefore cannot tell an
    ' out-of-range code from an unset town by the text alone.
    Dim g As String = ""
    Select Case e
      Case TownName.Lusire : g = "リュシーレ"
      Case TownName.Redix : g = "レディクス"
      Case TownName.Ruin : g = "ルイン"
      Case TownName.Nahamuruto : g = "ナハムルト"
      Case TownName.Sowls : g = "ソールズ"
      Case TownName.Danpuri : g = "ダンプリー"
      Case TownName.Wooly : g = "ウーリー"
      ' Rente 8 is the highest code. The table is written out by hand and nothing checks that
      ' every member has a Case, so a new TownName member needs a new line here too.
      Case TownName.Rente : g = "レンテン"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Only 1 to 3 are labelled, from upper to lower.
  ''' </summary>
  Public Function GetClassTierLabel(ByVal e As ClassTier) As String
    ' These strings begin the sightseer labels in GetRevenueMetricLabel: "上流" here, and "上流観光客数"
    ' for UpperSightseers.
    Dim g As String = ""
    Select Case e
      Case ClassTier.Upper : g = "上流"
      Case ClassTier.Middle : g = "中流"
      Case ClassTier.Lower : g = "下流"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Seven coats run from 1 to 7. The default 0 has no label.
  ''' </summary>
  Public Function GetHorseCoatLabel(ByVal e As HorseCoat) As String
    ' LoadImages keys the large horse art by the coat's number, as "horse", then the value, then
    ' "_large" (BlueBay 3 gives "horse3_large"). Changing a coat label here therefore moves none
    ' of those images.
    Dim g As String = ""
    Select Case e

      Case HorseCoat.Bay : g = "鹿毛"
      Case HorseCoat.Chestnut : g = "栗毛"
      Case HorseCoat.BlueBay : g = "青鹿毛"
      Case HorseCoat.DarkBay : g = "黒鹿毛"
      Case HorseCoat.Black : g = "青毛"
      Case HorseCoat.Grey : g = "芦毛"
      Case HorseCoat.White : g = "白毛"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Only three scales are labelled; any other value gives an empty string.
  ''' </summary>
  Public Function GetMapScaleLabel(ByVal e As MapScale) As String
    Dim g As String = ""
    Select Case e
      ' "地区" and "エリア" are also the labels of MenuCommand.District and MenuCommand.Area, but the
      ' numbers do not all agree: District is 1 in both, while Area is 2 here and 0 there.
      Case MapScale.District : g = "地区"
      Case MapScale.Area : g = "エリア"
      Case MapScale.Scene : g = "シーン"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Forest and Marsh share their labels with GetHabitatLabel, though their numbers are 2 and 6
  ''' here and 1 and 2 there.
  ''' </summary>
  Public Function GetTerrainLabel(ByVal e As Terrain) As String
    ' LoadImages adds a backdrop under each Terrain label, then under each LandForm label and each
    ' Habitat label. Blank skips a key that is already present, so among the labelled values
    ' Plains, Mountain, Valley, Forest and Marsh reuse the Terrain bitmaps. Only Sea's "海" adds a
    ' new one.
    Dim g As String = ""
    Select Case e
      Case Terrain.Plains : g = "平地"
      Case Terrain.Forest : g = "森"
      Case Terrain.Hills : g = "丘陵"
      Case Terrain.Mountain : g = "山"
      Case Terrain.Valley : g = "谷"
      Case Terrain.Marsh : g = "湿地"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Only Forest and Marsh are labelled. A Terrain value cast to Habitat lands on the wrong name,
  ''' for example Terrain.Forest 2 becomes Habitat.Marsh.
  ''' </summary>
  Public Function GetHabitatLabel(ByVal e As Habitat) As String
    ' GetTerrainLabel returns the same two strings, so matching on "森" or "湿地" cannot tell a
    ' Habitat from a Terrain. Compare the enum values instead.
    Dim g As String = ""
    Select Case e
      Case Habitat.Forest : g = "森"
      Case Habitat.Marsh : g = "湿地"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Sea is 4 and has no Terrain match. Terrain.Mountain 4 cast to LandForm would read as Sea.
  ''' </summary>
  Public Function GetLandFormLabel(ByVal e As LandForm) As String
    ' Plains, Mountain and Valley return the same strings as the Terrain cases of those names.
    ' They match Terrain by text even though Mountain (2 here, 4 there) and Valley (3 here, 5
    ' there) do not match by number.
    Dim g As String = ""
    Select Case e

      Case LandForm.Plains : g = "平地"
      Case LandForm.Mountain : g = "山"
      Case LandForm.Valley : g = "谷"
      Case LandForm.Sea : g = "海"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Four occupations run from Noble 1 to Farmer 4.
  ''' </summary>
  Public Function GetOccupationLabel(ByVal e As Occupation) As String
    ' GetPolicyBonusLabel puts these names first in its support labels, in reverse order. Farmer 4
    ' pairs with FarmerSupportUp 3, and Noble 1 pairs with NobleSupportUp 6, so each pair of
    ' numbers sums to 7.
    Dim g As String = ""
    Select Case e
      Case Occupation.Noble : g = "貴族"
      Case Occupation.Merchant : g = "商人"
      Case Occupation.Craftsman : g = "職人"
      Case Occupation.Farmer : g = "農民"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Twenty categories run from 1 to 20 with no gaps.
  ''' </summary>
  Public Function GetGoodsCategoryLabel(ByVal e As GoodsCategory) As String
    ' All twenty strings are distinct, so a label read back matches exactly one category. The
    ' Trait table differs: two of its values share text.
    Dim g As String = ""
    Select Case e
      Case GoodsCategory.FreshFood : g = "生鮮食品"
      Case GoodsCategory.Mineral : g = "鉱物"
      Case GoodsCategory.Material : g = "素材"
      Case GoodsCategory.ProcessedFood : g = "加工食品"
      Case GoodsCategory.Dish : g = "料理"
      Case GoodsCategory.Sweets : g = "スイーツ"
      Case GoodsCategory.Liquor : g = "酒"
      Case GoodsCategory.BuildingMaterial : g = "建材"
      Case GoodsCategory.Tool : g = "道具"
      Case GoodsCategory.DailyGoods : g = "生活品"
      Case GoodsCategory.Clothing : g = "衣類"
      Case GoodsCategory.Decor : g = "装飾"
      Case GoodsCategory.Jewelry : g = "宝飾"
      Case GoodsCategory.Cannon : g = "大砲"
      Case GoodsCategory.Carriage : g = "馬車"
      Case GoodsCategory.Armor : g = "防具"
      Case GoodsCategory.Medicine : g = "医薬品"
      Case GoodsCategory.Potion : g = "ポーション"
      Case GoodsCategory.Pet : g = "ペット"
      Case GoodsCategory.Weapon : g = "武器"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Returns the same text as GetFacilityKindLabel for each value from 1 to 10.
  ''' </summary>
  Public Function GetFarmTypeLabel(ByVal e As FarmType) As String
    ' "農場" comes from Farm 1 here and from Farm 3 in GetMapSpotTypeLabel, so text shared between
    ' these tables does not mean the numbers are shared.
    Dim g As String = ""
    Select Case e
      Case FarmType.Farm : g = "農場"
      Case FarmType.Ranch : g = "牧場"
      Case FarmType.Orchard : g = "果樹園"
      Case FarmType.Mine : g = "鉱山"
      ' Sawmill's "製材所" differs from MapSpotType.Lumberyard's "伐採所", so those two members share no
      ' text.
      Case FarmType.Sawmill : g = "製材所"
      Case FarmType.GatheringHut : g = "採取小屋"
      Case FarmType.Workshop : g = "工房"
      Case FarmType.FoodProcessingPlant : g = "食品加工場"
      Case FarmType.Canteen : g = "食堂"
      Case FarmType.SweetsShop : g = "スイーツ店"

    End Select
    Return g
  End Function

  ''' <summary>
  ''' Forty-three buildings run from 1 to 43. Workshop, FoodProcessingPlant and Canteen share
  ''' labels with FarmType, but not always the same numbers.
  ''' </summary>
  Public Function GetBuildingTypeLabel(ByVal e As BuildingType) As String
    ' "工房" comes back for four numbers across the tables: 3 here, 7 from GetFarmTypeLabel and
    ' GetFacilityKindLabel, and 2 from GetMenuCommandLabel. The text is not a key to any one enum.
    Dim g As String = ""
    Select Case e
      Case BuildingType.GovernmentOffice : g = "行政府"
      Case BuildingType.Warehouse : g = "倉庫"
      Case BuildingType.Workshop : g = "工房"
      Case BuildingType.FoodProcessingPlant : g = "食品加工場"
      Case BuildingType.AlchemyCauldron : g = "錬金釜"
      Case BuildingType.Casino : g = "カジノ"
      Case BuildingType.PrisonHouse : g = "刑務所"
      Case BuildingType.Shop : g = "商店"
      Case BuildingType.Canteen : g = "食堂"
      Case BuildingType.Tavern : g = "酒場"
      Case BuildingType.Museum : g = "博物館"
      Case BuildingType.AmusementPark : g = "遊園地"
      Case BuildingType.Garden : g = "庭園"
      Case BuildingType.Tower : g = "塔"
      Case BuildingType.Hospital : g = "病院"
      Case BuildingType.BusStop : g = "停留所"
      Case BuildingType.Stable : g = "厩舎"
      Case BuildingType.GeneralResidence : g = "一般住宅地"
      Case BuildingType.NobleResidence : g = "貴族住宅地"
      Case BuildingType.Gendarmerie : g = "憲兵所"
      Case BuildingType.SwordDojo : g = "剣道場"
      Case BuildingType.SpearDojo : g = "槍術場"
      Case BuildingType.ArcheryRange : g = "弓道場"
      Case BuildingType.DanceHall : g = "舞踏場"
      Case BuildingType.GuestHouse : g = "迎賓館"
      Case BuildingType.Greenhouse : g = "温室"
      Case BuildingType.Church : g = "教会"
      Case BuildingType.Inn : g = "旅館"
      Case BuildingType.Hotel : g = "ホテル"
      Case BuildingType.Bank : g = "銀行"
      Case BuildingType.AgriculturalSchool : g = "農業学校"
      Case BuildingType.IndustrialSchool : g = "工業学校"
      Case BuildingType.CommercialSchool : g = "商業学校"
      Case BuildingType.Arena : g = "闘技場"
      Case BuildingType.Plant : g = "プラント"
      Case BuildingType.Park : g = "公園"
      Case BuildingType.Castle : g = "城"
      Case BuildingType.ArtificialDungeon : g = "人工ダンジョン"
      Case BuildingType.Bathhouse : g = "浴場"
      Case BuildingType.Club : g = "クラブ"
      Case BuildingType.Tannery : g = "皮なめし場"
      Case BuildingType.Cemetery : g = "墓地"
      Case BuildingType.Slaughterhouse : g = "屠畜場"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Seven categories run from 1 to 7; the default 0 gives an empty string.
  ''' </summary>
  Public Function GetBuildingCategoryLabel(ByVal e As BuildingCategory) As String
    ' Commercial and Industrial line up by number with DistrictZone's CommercialZone and
    ' IndustrialZone (2 and 3 in both). Noble, however, is 5 here against NobleZone 1, and Tourism
    ' is 6 against TourismZone 4.
    Dim g As String = ""
    Select Case e

      Case BuildingCategory.[Public] : g = "公共系建物"
      Case BuildingCategory.Commercial : g = "商業系建物"
      Case BuildingCategory.Industrial : g = "工業系建物"
      Case BuildingCategory.Martial : g = "武道系建物"
      Case BuildingCategory.Noble : g = "貴族系建物"
      Case BuildingCategory.Tourism : g = "観光系建物"
      Case BuildingCategory.Lodging : g = "宿泊施設"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Thirteen families run from 1 to 13.
  ''' </summary>
  Public Function GetMonsterFamilyLabel(ByVal e As MonsterFamily) As String
    ' The blank line inside this Select marks no gap in the numbers: Fish 7 is followed directly
    ' by Amphibian 8.
    Dim g As String = ""
    Select Case e
      Case MonsterFamily.Jelly : g = "ゼリー"
      Case MonsterFamily.Insect : g = "昆虫"
      Case MonsterFamily.Serpent : g = "蛇"
      Case MonsterFamily.Bird : g = "鳥"
      Case MonsterFamily.Beast : g = "獣"
      Case MonsterFamily.Crustacean : g = "甲殻類"
      Case MonsterFamily.Fish : g = "魚"

      Case MonsterFamily.Amphibian : g = "両生類"
      Case MonsterFamily.Inorganic : g = "無機"
      Case MonsterFamily.Beastman : g = "獣人"
      Case MonsterFamily.Aquatic : g = "水棲"
      Case MonsterFamily.Dragon : g = "ドラゴン"
      Case MonsterFamily.Demon : g = "悪魔"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Unlike most enums here, 0 has a label in this one, so the default Element gives "無" rather
  ''' than an empty string.
  ''' </summary>
  Public Function GetElementLabel(ByVal e As Element) As String
    ' Only values outside 0 to 8, such as -1 or 9, reach Return with the initial empty string.
    ' Every member, None included, has its own Case.
    Dim g As String = ""
    Select Case e
      Case Element.None : g = "無"
      Case Element.Fire : g = "火"
      Case Element.Ice : g = "氷"
      Case Element.Thunder : g = "雷"
      Case Element.Earth : g = "土"
      Case Element.Light : g = "光"
      Case Element.Dark : g = "闇"
      Case Element.Holy : g = "聖"
      Case Element.Evil : g = "邪"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' OrderIncrease shares its label with BonusKind.OrderIncrease, but it is 7 here and 2 there.
  ''' </summary>
  Public Function GetPolicyBonusLabel(ByVal e As PolicyBonus) As String

    ' The four support labels are the GetOccupationLabel text followed by "支持率アップ". For example,
    ' FarmerSupportUp 3 reads "農民" from Occupation.Farmer 4 plus that suffix. ExploreUp's "探索アップ"
    ' is also ExploreEvent.ExploreUp's text, where the value is 4.
    Dim g As String = ""
    Select Case e
      Case PolicyBonus.ExploreUp : g = "探索アップ"
      Case PolicyBonus.HorseFindUp : g = "馬発見率アップ"
      Case PolicyBonus.FarmerSupportUp : g = "農民支持率アップ"
      Case PolicyBonus.CraftsmanSupportUp : g = "職人支持率アップ"
      Case PolicyBonus.MerchantSupportUp : g = "商人支持率アップ"
      Case PolicyBonus.NobleSupportUp : g = "貴族支持率アップ"
      Case PolicyBonus.OrderIncrease : g = "命令書増加"
      Case PolicyBonus.AllJobSupportUp : g = "全職種支持率アップ"
      Case PolicyBonus.FormationAttackUp : g = "陣形攻撃力アップ"
      Case PolicyBonus.FormationDefenseUp : g = "陣形防御力アップ"

    End Select
    Return g
  End Function

  ''' <summary>
  ''' Every value from 0 to 12 is labelled, so only values outside that range give an empty string.
  ''' </summary>
  Public Function GetMenuCommandLabel(ByVal e As MenuCommand) As String
    ' LoadImages adds two 40 by 40 buttons per command, keyed "システム" plus this label, and the same
    ' key with "2" appended. Save 10 gives "システムセーブ" and "システムセーブ2", so editing a label here
    ' renames both keys.
    Dim g As String = ""
    Select Case e
      Case MenuCommand.Area : g = "エリア"
      Case MenuCommand.District : g = "地区"
      Case MenuCommand.Workshop : g = "工房"
      Case MenuCommand.Processing : g = "加工場"
      Case MenuCommand.Horse : g = "馬"
      Case MenuCommand.Negotiate : g = "交渉"
      Case MenuCommand.Ordinance : g = "条例"
      Case MenuCommand.Exchange : g = "交換"
      Case MenuCommand.Info : g = "情報"
      Case MenuCommand.[Next] : g = "次"
      Case MenuCommand.Save : g = "セーブ"
      Case MenuCommand.Load : g = "ロード"
      Case MenuCommand.Settings : g = "設定"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Construct, Dismantle and Modify use the same labels as UnitAction. Repair is 4 here and 3
  ''' there.
  ''' </summary>
  Public Function GetBuildActionLabel(ByVal e As BuildAction) As String

    ' LoadImages forms "ブロック" keys from these labels: Repair 4 gives "ブロック修理" and "ブロック修理2". "改修"
    ' appears only under "ブロック", because UnitAction has no Renovate.
    Dim g As String = ""
    Select Case e
      Case BuildAction.Construct : g = "建設"
      Case BuildAction.Dismantle : g = "解体"
      Case BuildAction.Renovate : g = "改修"
      Case BuildAction.Repair : g = "修理"
      Case BuildAction.Modify : g = "変更"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Fifteen actions are labelled. Return is 10 here and has the same label as ActionState.Return,
  ''' which is 2.
  ''' </summary>
  Public Function GetUnitActionLabel(ByVal e As UnitAction) As String

    ' LoadImages forms two "タイル" keys from each label here, so the fifteen labels yield thirty
    ' keys. Repair 3 gives "タイル修理" and "タイル修理2". The prefix keeps these keys apart from
    ' BuildAction's "ブロック" keys even where the labels match.
    Dim g As String = ""
    Select Case e
      Case UnitAction.Construct : g = "建設"
      Case UnitAction.Dismantle : g = "解体"
      Case UnitAction.Repair : g = "修理"
      Case UnitAction.Modify : g = "変更"
      Case UnitAction.Logging : g = "伐採"
      Case UnitAction.Bombard : g = "砲撃"
      Case UnitAction.Deploy : g = "出陣"
      Case UnitAction.Explore : g = "探索"
      Case UnitAction.Rest : g = "休息"
      Case UnitAction.[Return] : g = "帰還"
      Case UnitAction.Planting : g = "植樹"
      Case UnitAction.Expedition : g = "探検"
      Case UnitAction.GreatExplore : g = "大探索"
      Case UnitAction.GreatExpedition : g = "大探検"
      Case UnitAction.Contract : g = "契約"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' All four directions from 0 to 3 are labelled, including the default Up.
  ''' </summary>
  Public Function GetDirectionLabel(ByVal e As Direction) As String

    ' In LoadImages the "2" goes before this label, not after it: Left 1 gives "タイル移動左" and
    ' "タイル移動2左". The command and action button keys put the "2" last instead.
    Dim g As String = ""
    Select Case e
      Case Direction.Up : g = "上"
      Case Direction.Left : g = "左"
      Case Direction.Down : g = "下"

      Case Direction.Right : g = "右"

    End Select
    Return g
  End Function

  ''' <summary>
  ''' Ten spot types run from 1 to 10. Several share labels with FarmType under different numbers.
  ''' </summary>
  Public Function GetMapSpotTypeLabel(ByVal e As MapSpotType) As String

    ' Labyrinth's "迷宮" is the same text LoadImages adds as a fixed 1280 by 720 backdrop key. That
    ' key is added after the Terrain, LandForm and Habitat backdrops, so it is kept only if no
    ' earlier label already took it.
    Dim g As String = ""
    Select Case e
      Case MapSpotType.City : g = "都市"
      Case MapSpotType.Fort : g = "砦"
      Case MapSpotType.Farm : g = "農場"
      Case MapSpotType.Ranch : g = "牧場"
      Case MapSpotType.Mine : g = "鉱山"
      Case MapSpotType.GatheringHut : g = "採取小屋"
      Case MapSpotType.Labyrinth : g = "迷宮"
      Case MapSpotType.MonsterNest : g = "モンスターの巣"
      Case MapSpotType.Orchard : g = "果樹園"
      Case MapSpotType.Lumberyard : g = "伐採所"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' The four formation ranks are consecutive, so Rank n has the value n + 1 for n from 2 to 5. For
  ''' example, Rank2Formation is 3.
  ''' </summary>
  Public Function GetRewardKindLabel(ByVal e As RewardKind) As String '増加品目領主国家

    ' Each formation label puts the rank digit between "ランク" and "陣形", one less than the value:
    ' Rank4Formation is 5 and reads "ランク4陣形".
    Dim g As String = ""
    Select Case e
      Case RewardKind.UnitDeployCount : g = "ユニット出陣数"
      Case RewardKind.Order : g = "命令書"
      Case RewardKind.Rank2Formation : g = "ランク2陣形"
      Case RewardKind.Rank3Formation : g = "ランク3陣形"
      Case RewardKind.Rank4Formation : g = "ランク4陣形"
      Case RewardKind.Rank5Formation : g = "ランク5陣形"
      Case RewardKind.DistrictExpansion : g = "地区拡張"
      Case RewardKind.CarriageHorse : g = "馬車馬"
      Case RewardKind.Ordinance : g = "条例"
      Case RewardKind.Food : g = "食料"
      Case RewardKind.Funds : g = "資金"
      Case RewardKind.Resources : g = "資源"
      Case RewardKind.Jewel : g = "宝珠"
      Case RewardKind.FormationLimitRelease : g = "陣形制限解除"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Twenty-three policies run from 1 to 23.
  ''' </summary>
  Public Function GetCityPolicyLabel(ByVal e As CityPolicy) As String


    ' None of these strings matches a PolicyBonus label, so the two policy tables cannot be linked
    ' by text. WiseRuler 23 is the last Case and the last enum member.
    Dim g As String = ""
    Select Case e
      Case CityPolicy.WasteSorting : g = "ごみ分別"
      Case CityPolicy.FreeClinic : g = "無料診療"
      Case CityPolicy.MilitiaSubsidy : g = "自警団補助"
      Case CityPolicy.TourismPromotion : g = "観光促進"
      Case CityPolicy.RoadMaintenance : g = "街道整備"
      Case CityPolicy.NightCurfew : g = "夜間外出禁止"
      Case CityPolicy.TrafficControl : g = "交通取り締まり"
      Case CityPolicy.NobleFavor : g = "貴族優遇"
      Case CityPolicy.ResourceBuyback : g = "資源買取"
      Case CityPolicy.GamblingBan : g = "ギャンブル禁止"
      Case CityPolicy.CommerceSubsidy : g = "商業補助"
      Case CityPolicy.IndustrySubsidy : g = "工業補助"
      Case CityPolicy.ImprovementSubsidy : g = "改善補助"
      Case CityPolicy.ForestManagement : g = "森林管理"
      Case CityPolicy.MilitaryTraining : g = "軍事訓練"
      Case CityPolicy.BorderPatrol : g = "越境警備"
      Case CityPolicy.ShuttleCarriage : g = "乗合馬車"
      Case CityPolicy.BuilderPriority : g = "建設者優先"
      Case CityPolicy.HerbicideSpray : g = "除草剤散布"
      Case CityPolicy.SafetyFirst : g = "安全第一"
      Case CityPolicy.Checkpoint : g = "検問"
      Case CityPolicy.SoldierPatrol : g = "兵士巡回"
      Case CityPolicy.WiseRuler : g = "名君"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Only 1 to 3 are labelled; an unset state of 0 gives an empty string.
  ''' </summary>
  Public Function GetActionStateLabel(ByVal e As ActionState) As String

    ' Rest "休息" is 3 here but 9 in UnitAction, the same split as Return. Compare states as
    ' ActionState values, not by label text.
    Dim g As String = ""
    Select Case e
      Case ActionState.Unacted : g = "未行動"
      Case ActionState.[Return] : g = "帰還"
      Case ActionState.Rest : g = "休息"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Six categories run from 1 to 6.
  ''' </summary>
  Public Function GetSkillCategoryLabel(ByVal e As SkillCategory) As String

    ' "食料" is also RewardKind.Food's text (value 10), and "隠密" is also StatKey.Stealth's. "探索"
    ' matches UnitAction.Explore 8, while Exploration is 4 here.
    Dim g As String = ""
    Select Case e
      Case SkillCategory.Action : g = "行動"
      Case SkillCategory.Food : g = "食料"
      Case SkillCategory.Combat : g = "戦闘"
      Case SkillCategory.Exploration : g = "探索"
      Case SkillCategory.Stealth : g = "隠密"
      Case SkillCategory.SkillCost : g = "スキルコスト"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Returns the same text as GetFarmTypeLabel for each value.
  ''' </summary>
  Public Function GetFacilityKindLabel(ByVal e As FacilityKind) As String

    ' Names and numbers match FarmType case for case, so a value cast between FarmType and
    ' FacilityKind keeps its label. The same cast to BuildingType does not: Workshop 7 would
    ' become BuildingType.PrisonHouse, "刑務所".
    Dim g As String = ""
    Select Case e
      Case FacilityKind.Farm : g = "農場"
      Case FacilityKind.Ranch : g = "牧場"
      Case FacilityKind.Orchard : g = "果樹園"
      Case FacilityKind.Mine : g = "鉱山"
      Case FacilityKind.Sawmill : g = "製材所"
      Case FacilityKind.GatheringHut : g = "採取小屋"
      Case FacilityKind.Workshop : g = "工房"
      Case FacilityKind.FoodProcessingPlant : g = "食品加工場"
      Case FacilityKind.Canteen : g = "食堂"
      Case FacilityKind.SweetsShop : g = "スイーツ店"
    End Select
    Return g
  End Function
  ''' <summary>
  ''' Resources has the same label as RewardKind.Resources, but it is 5 here and 12 there.
  ''' </summary>
  Public Function GetBonusKindLabel(ByVal e As BonusKind) As String

    ' Money reads "お金" here, while RewardKind.Funds reads "資金", so the two tables do not share
    ' their money text.
    Dim g As String = ""
    Select Case e
      Case BonusKind.OrdinanceSlotIncrease : g = "条例枠増加"
      Case BonusKind.OrderIncrease : g = "命令書増加"
      Case BonusKind.UnitIncrease : g = "ユニット増加"
      Case BonusKind.Money : g = "お金"
      Case BonusKind.Resources : g = "資源"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' General is 0, so a district left at the default zone gets a label instead of an empty string.
  ''' </summary>
  Public Function GetDistrictZoneLabel(ByVal e As DistrictZone) As String
    ' Four zone labels end in "特区"; General's "一般地区" and Slum's "スラム" do not.
    Dim g As String = ""
    Select Case e
      Case DistrictZone.General : g = "一般地区"
      Case DistrictZone.NobleZone : g = "貴族特区"
      Case DistrictZone.CommercialZone : g = "商業特区"
      Case DistrictZone.IndustrialZone : g = "工業特区"
      Case DistrictZone.TourismZone : g = "観光特区"
      Case DistrictZone.Slum : g = "スラム"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Only 1 and 2 are labelled.
  ''' </summary>
  Public Function GetCargoKindLabel(ByVal e As CargoKind) As String
    ' Any value other than 1 or 2, the default 0 included, gives an empty string, so a kind must
    ' be set before its label is shown.
    Dim g As String = ""
    Select Case e
      Case CargoKind.Cargo : g = "積荷"
      Case CargoKind.Passenger : g = "旅客"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Every value from 0 to 4 is labelled, so the default stat, Attack, has a label.
  ''' </summary>
  Public Function GetStatKindLabel(ByVal e As StatKind) As String
    ' The order here is Attack, Defense, Evasion, Speed, Accuracy. StatusEffect runs Attack,
    ' Defense, Speed, Accuracy, Evasion, so "2 × StatKind + 1" finds the right Up effect only for
    ' the first two. Speed 3 would give 7, which is AccuracyUp, while SpeedUp is 5.
    Dim g As String = ""
    Select Case e
      Case StatKind.Attack : g = "攻撃"
      Case StatKind.Defense : g = "防御"
      Case StatKind.Evasion : g = "回避"
      Case StatKind.Speed : g = "素早さ"
      Case StatKind.Accuracy : g = "命中"

    End Select
    Return g
  End Function

  'ユニットステータスバフ(陣形やスキル）の種類
  Public Function GetStatusEffectLabel(ByVal e As StatusEffect) As String
    ' Labels come in Up and Down pairs on consecutive odd and even values.
    Dim g As String = ""
    ' Each label is the GetStatKindLabel text with "アップ" or "ダウン" appended; for example, SpeedDown
    ' 6 is "素早さ" plus "ダウン". AccuracyUp's "命中アップ" is also the text of Trait.HitUp.
    Select Case e
      Case StatusEffect.AttackUp : g = "攻撃アップ"
      Case StatusEffect.AttackDown : g = "攻撃ダウン"
      Case StatusEffect.DefenseUp : g = "防御アップ"
      Case StatusEffect.DefenseDown : g = "防御ダウン"
      Case StatusEffect.SpeedUp : g = "素早さアップ"
      Case StatusEffect.SpeedDown : g = "素早さダウン"
      Case StatusEffect.AccuracyUp : g = "命中アップ"
      Case StatusEffect.AccuracyDown : g = "命中ダウン"
      Case StatusEffect.EvasionUp : g = "回避アップ"
      Case StatusEffect.EvasionDown : g = "回避ダウン"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Values 1 to 14 are labelled; the default 0 gives an empty string.
  ''' </summary>
  Public Function GetTrapKindLabel(ByVal e As TrapKind) As String
    ' LoadImages names trap art by the kind's number padded to two digits: "sw" plus the number
    ' for every kind, and "te" plus the number for the kinds its Select lists. A kind valued 3
    ' uses "sw03", so relabelling here leaves those keys alone.
    Dim g As String = ""
    Select Case e
      Case TrapKind.Rockfall : g = "落石"
      Case TrapKind.BigRockfall : g = "大落石"
      Case TrapKind.Confusion : g = "混乱"
      Case TrapKind.BearTrap : g = "トラバサミ"
      Case TrapKind.WoodArrow : g = "木の矢"
      Case TrapKind.IronArrow : g = "鉄の矢"
      Case TrapKind.PoisonArrow : g = "毒の矢"
      Case TrapKind.SleepGas : g = "眠りガス"
      Case TrapKind.Landmine : g = "地雷"
      Case TrapKind.BigLandmine : g = "大地雷"
      Case TrapKind.RollingStone : g = "転び石"
      Case TrapKind.AlarmSwitch : g = "警報スイッチ"
      Case TrapKind.Summon : g = "召喚"

      Case TrapKind.Curse : g = "呪い"
    End Select
    Return g
  End Function

  '探索イベント
  Public Function GetExploreEventLabel(ByVal e As ExploreEvent) As String
    ' Nine events run from 1 to 9.
    Dim g As String = ""
    ' FoodLost's "食料ロスト" is also StatKey.FoodLost's text. HorseFound reads "馬発見", which differs
    ' from Trait.HorseFound's "馬車馬発見".
    Select Case e
      Case ExploreEvent.ItemFound : g = "アイテム発見"
      Case ExploreEvent.MonsterEncounter : g = "モンスター遭遇"
      Case ExploreEvent.Trap : g = "罠"
      Case ExploreEvent.ExploreUp : g = "探索アップ"
      Case ExploreEvent.FoodFound : g = "食料発見"
      Case ExploreEvent.FoodLost : g = "食料ロスト"
      Case ExploreEvent.HorseFound : g = "馬発見"
      Case ExploreEvent.ExploreFailed : g = "探索失敗"
      Case ExploreEvent.TreasureFound : g = "宝珠発見"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' Every value from 0 to 14 is labelled with no gaps.
  ''' </summary>
  Public Function GetRevenueMetricLabel(ByVal e As RevenueMetric) As String
    ' The three class counts are the GetClassTierLabel text followed by SightseerCount's "観光客数".
    ' MiddleSightseers 2 reads "中流観光客数", taken from ClassTier.Middle 2, the one tier whose number
    ' is the same in both enums.
    Dim g As String = ""
    Select Case e
      Case RevenueMetric.SightseerCount : g = "観光客数"
      Case RevenueMetric.DownstreamSightseers : g = "下流観光客数"
      Case RevenueMetric.MiddleSightseers : g = "中流観光客数"
      Case RevenueMetric.UpperSightseers : g = "上流観光客数"
      Case RevenueMetric.TradeSales : g = "交易売り上げ"
      Case RevenueMetric.ShopSales : g = "商店売り上げ"
      Case RevenueMetric.ShopUnits : g = "商店販売数"
      Case RevenueMetric.CanteenSales : g = "食堂売り上げ"
      Case RevenueMetric.CanteenUnits : g = "食堂販売数"
      Case RevenueMetric.TavernSales : g = "酒場売り上げ"
      Case RevenueMetric.TavernUnits : g = "酒場販売数"
      Case RevenueMetric.LodgerCount : g = "宿泊客数"
      Case RevenueMetric.SightseeingSales : g = "観光地売り上げ"
      Case RevenueMetric.SightseeingVisitors : g = "観光地入場者数"
      Case RevenueMetric.LodgingSales : g = "宿泊売り上げ"

    End Select
    Return g
  End Function

  ''' <summary>
  ''' Every value from 0 to 5 is labelled, including the default TurnBest.
  ''' </summary>
  Public Function GetRecordScopeLabel(ByVal e As RecordScope) As String
    ' A scope outside 0 to 5, such as 6, shows as an empty label rather than raising an error.
    Dim g As String = ""
    Select Case e
      Case RecordScope.TurnBest : g = "ターンベスト"
      Case RecordScope.Season : g = "季節"
      Case RecordScope.Total : g = "総合計"
      Case RecordScope.SeasonalEach : g = "季節ごと"
      Case RecordScope.TurnLog : g = "ターンログ"
      Case RecordScope.YearLog : g = "年ログ"

    End Select
    Return g
  End Function

  ''' <summary>
  ''' As the value rises, the label moves from latest to earliest growth.
  ''' </summary>
  Public Function GetGrowthTypeLabel(ByVal e As GrowthType) As String
    ' Zero has no Case, so a GrowthType never assigned shows as empty text rather than "普通", which
    ' is Normal 3.
    Dim g As String = ""
    Select Case e
      Case GrowthType.LateBloomer : g = "晩成"
      Case GrowthType.Slow : g = "遅め"
      Case GrowthType.Normal : g = "普通"
      Case GrowthType.Fast : g = "早め"
      Case GrowthType.Precocious : g = "早熟"

    End Select
    Return g
  End Function

  ''' <summary>
  ''' The default 0 gives the capture-even-when-full text.
  ''' </summary>
  Public Function GetCapturePolicyLabel(ByVal e As CapturePolicy) As String
    ' Values of 3 or more, or below 0, have no Case and give an empty string.
    Dim g As String = ""
    Select Case e
      Case CapturePolicy.CaptureWhenFull : g = "厩舎がいっぱいでも捕まえる"
      Case CapturePolicy.CaptureWhenFree : g = "厩舎が空いていたら捕まえる"
      Case CapturePolicy.ReleaseWhenFree : g = "厩舎が空いていても逃がす"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' All 52 skills from 1 to 52 are covered. A new Skill member needs its own Case, or it will be
  ''' labelled with an empty string.
  ''' </summary>
  Public Function GetSkillLabel(ByVal e As Skill) As String
    ' Boosted tiers add one "+" to the base text for each step: AttackBoostPlusPlus 3 is "攻撃強化"
    ' plus "++", and Luck 31 to LuckPlusPlus 33 follow the same rule. "解体" here is also the
    ' Dismantle label of BuildAction and UnitAction.
    Dim g As String = ""
    Select Case e

      Case Skill.AttackBoost : g = "攻撃強化"
      Case Skill.AttackBoostPlus : g = "攻撃強化+"
      Case Skill.AttackBoostPlusPlus : g = "攻撃強化++"
      Case Skill.DefenseBoost : g = "防御強化"
      Case Skill.DefenseBoostPlus : g = "防御強化+"
      Case Skill.DefenseBoostPlusPlus : g = "防御強化++"
      Case Skill.Vigilance : g = "警戒"
      Case Skill.DangerSense : g = "危険察知"
      Case Skill.Concealment : g = "隠蔽"
      Case Skill.PresenceCut : g = "気配遮断"
      Case Skill.Mining : g = "採掘"
      Case Skill.MiningArt : g = "採掘術"
      Case Skill.Gathering : g = "採取"
      Case Skill.GatheringArt : g = "採取術"
      Case Skill.FoodStorage : g = "食料保管"
      Case Skill.FoodPreservation : g = "食料保存"
      ' "急襲" here differs from StatKey.Ambush's "奇襲", though the two members have the same name.
      Case Skill.Ambush : g = "急襲"
      Case Skill.Onslaught : g = "強襲"
      Case Skill.TrapFind : g = "罠発見"
      Case Skill.TrapSeeThrough : g = "罠看破"
      Case Skill.TrapEvade : g = "罠回避"
      Case Skill.TrapGodEvade : g = "罠神回避"
      Case Skill.Endurance : g = "耐久"
      Case Skill.Survival : g = "生存術"
      Case Skill.Geology : g = "地質学"
      Case Skill.HawkEye : g = "鷹の目"
      Case Skill.LabyrinthLore : g = "迷宮学"
      Case Skill.LabyrinthThinking : g = "迷宮思考"
      Case Skill.Perception : g = "見取り"

      Case Skill.Embodiment : g = "体現"
      Case Skill.Luck : g = "幸運"
      Case Skill.LuckPlus : g = "幸運+"
      Case Skill.LuckPlusPlus : g = "幸運++"
      Case Skill.Dash : g = "ダッシュ"
      Case Skill.Sprint : g = "疾走"
      Case Skill.Jockey : g = "騎手"
      Case Skill.GreatJockey : g = "大騎手"
      Case Skill.ForestDweller : g = "森人"
      Case Skill.Ranger : g = "レンジャー"

      Case Skill.Intimidate : g = "威嚇"
      Case Skill.Threaten : g = "威圧"
      Case Skill.Awe : g = "畏怖"
      Case Skill.Dismantle : g = "解体"
      Case Skill.DismantleMaster : g = "解体名人"
      Case Skill.Skinning : g = "剥ぎ取り"
      Case Skill.SkinningMaster : g = "剥ぎ取り名人"

      Case Skill.CriticalStrike : g = "急所攻撃"
      Case Skill.AssassinArt : g = "暗殺術"
      Case Skill.Focus : g = "集中"
      Case Skill.MentalUnity : g = "精神統一"
      Case Skill.StrongMan : g = "力持ち"
      Case Skill.GreatStrength : g = "怪力"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' All 20 keys from 0 to 19 are covered.
  ''' </summary>
  Public Function GetStatKeyLabel(ByVal e As StatKey) As String
    ' TrapFound's "罠発見" is also the text of Skill.TrapFind and Trait.TrapFind. CriticalHits' "必殺"
    ' is also Trait.Lethal's text, so these labels do not identify one enum.
    Dim g As String = ""
    Select Case e
      Case StatKey.DamageDealt : g = "攻撃ダメージ"
      Case StatKey.DamageTaken : g = "受けたダメージ"
      Case StatKey.SneakAttack : g = "不意打ち"
      Case StatKey.Stealth : g = "隠密"
      Case StatKey.FoodGained : g = "食料獲得"
      Case StatKey.FoodLost : g = "食料ロスト"
      ' Ambush reads "奇襲", the same start as Trait.AmbushUp's "奇襲アップ", not Skill.Ambush's "急襲".
      Case StatKey.Ambush : g = "奇襲"
      Case StatKey.TrapFound : g = "罠発見"
      Case StatKey.TrapEvaded : g = "罠回避"
      Case StatKey.RestActionPoints : g = "休息総行動力"
      Case StatKey.BattleCount : g = "戦闘回数"
      Case StatKey.TotalMoveActionPoints : g = "総移動行動力"
      Case StatKey.ExploreCount : g = "探索回数"
      Case StatKey.TrapTriggered : g = "罠発動"
      Case StatKey.FormationCount : g = "編成回数"
      Case StatKey.WipeoutCount : g = "全滅回数"
      Case StatKey.Hunger : g = "空腹"
      Case StatKey.BlockSneakAttack : g = "ブロック不意打ち"
      Case StatKey.RecruitedExploration : g = "雇用時探索"
      Case StatKey.CriticalHits : g = "必殺"
    End Select
    Return g
  End Function

  ''' <summary>
  ''' FoodUp 6 and FoodGain 20 both return the same text, so a label cannot be turned back into a
  ''' single Trait value.
  ''' </summary>
  Public Function GetTraitLabel(ByVal e As Trait) As String
    ' AttackBoost, DefenseBoost, TrapFind, TrapEvade and Luck return the same text as the Skill
    ' members of those names, so a Skill label and a Trait label can be equal strings.
    Dim g As String = ""
    Select Case e

      Case Trait.AttackBoost : g = "攻撃強化"
      Case Trait.DefenseBoost : g = "防御強化"
      ' "不意打ちダウン" begins with StatKey.SneakAttack's "不意打ち".
      Case Trait.SurpriseReduction : g = "不意打ちダウン"
      Case Trait.EncounterDown : g = "遭遇ダウン"
      Case Trait.ResourceUp : g = "資源アップ"
      Case Trait.FoodUp : g = "食料アップ"
      Case Trait.FoodConsumptionDown : g = "食料消費ダウン"
      Case Trait.AmbushUp : g = "奇襲アップ"
      Case Trait.TrapFind : g = "罠発見"
      Case Trait.TrapEvade : g = "罠回避"
      Case Trait.RecoveryUp : g = "回復力アップ"
      Case Trait.TileExploreUp : g = "タイル探索アップ"
      Case Trait.LabyrinthExploreUp : g = "迷宮探索アップ"
      Case Trait.ExpUp : g = "経験値アップ"
      Case Trait.Luck : g = "幸運"
      Case Trait.MoveCostDown : g = "移動コストダウン"
      ' "馬車馬発見" begins with RewardKind.CarriageHorse's "馬車馬".
      Case Trait.HorseFound : g = "馬車馬発見"
      Case Trait.ForestSpecialist : g = "森林専門"
      Case Trait.EncounterRateDown : g = "遭遇率ダウン"
      ' Same text as FoodUp above.
      Case Trait.FoodGain : g = "食料アップ"
      ' Same text as Skill.Skinning.
      Case Trait.Scavenge : g = "剥ぎ取り"

      Case Trait.Lethal : g = "必殺"
      Case Trait.HitUp : g = "命中アップ"
      ' Same text as Skill.StrongMan.
      Case Trait.Strength : g = "力持ち"

    End Select
    Return g
  End Function

#Region "特技数値"

  ''' <summary>
  ''' Each setting here returns a fixed integer created on every call. Nothing is cached or read
  ''' from elsewhere, so editing a value changes it for every caller. Odd-numbered settings return
  ''' only 0 or 1; even-numbered ones return larger values.
  ''' </summary>
  Public Function GetSetting01() As Integer

    ' All thirteen odd settings from GetSetting01 to GetSetting25 return 1. Each method has its
    ' own literal, so editing one leaves the others unchanged.
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting02() As Integer
    ' 8 is returned here and by GetSetting28 only.
    Dim g As Integer = 8
    Return g
  End Function

  Public Function GetSetting03() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting04() As Integer
    ' 3 is returned here and also by GetSetting08, GetSetting38 and GetSetting46.
    Dim g As Integer = 3
    Return g
  End Function

  Public Function GetSetting05() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting06() As Integer
    ' 7 is returned here and by GetSetting24 only.
    Dim g As Integer = 7
    Return g
  End Function

  Public Function GetSetting07() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting08() As Integer
    Dim g As Integer = 3
    Return g
  End Function

  Public Function GetSetting09() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting10() As Integer
    ' 6 is returned here and by GetSetting48 only.
    Dim g As Integer = 6
    Return g
  End Function

  Public Function GetSetting11() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting12() As Integer
    ' 2 is the smallest even-numbered value, also returned by GetSetting56 and GetSetting72, so no
    ' even setting returns 0 or 1.
    Dim g As Integer = 2
    Return g
  End Function

  Public Function GetSetting13() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting14() As Integer
    ' 4 is also returned by GetSetting16, GetSetting54 and GetSetting58.
    Dim g As Integer = 4
    Return g
  End Function

  Public Function GetSetting15() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting16() As Integer
    Dim g As Integer = 4
    Return g
  End Function

  Public Function GetSetting17() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting18() As Integer
    ' 15 is also the value of GetSetting36.
    Dim g As Integer = 15
    Return g
  End Function

  Public Function GetSetting19() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting20() As Integer
    ' 10 is the value repeated most often: GetSetting20, 30, 40, 50 and 60 all return it.
    Dim g As Integer = 10
    Return g
  End Function

  Public Function GetSetting21() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting22() As Integer
    ' 38 is the second largest value in this region, after GetSetting74's 52.
    Dim g As Integer = 38
    Return g
  End Function

  Public Function GetSetting23() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting24() As Integer
    Dim g As Integer = 7
    Return g
  End Function

  Public Function GetSetting25() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting26() As Integer
    ' 13 is returned by no other setting.
    Dim g As Integer = 13
    Return g
  End Function

  ''' <summary>
  ''' This is the first odd-numbered setting that returns 0 instead of 1.
  ''' </summary>
  Public Function GetSetting27() As Integer
    Dim g As Integer = 0
    Return g
  End Function

  Public Function GetSetting28() As Integer
    Dim g As Integer = 8
    Return g
  End Function

  Public Function GetSetting29() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting30() As Integer
    Dim g As Integer = 10
    Return g
  End Function

  Public Function GetSetting31() As Integer
    ' After GetSetting27, the odd settings that return 0 are 31, 37, 53, 57, 65, 67, 71 and 75.
    ' Every other odd setting returns 1.
    Dim g As Integer = 0
    Return g
  End Function

  Public Function GetSetting32() As Integer
    ' 12 is returned by no other setting.
    Dim g As Integer = 12
    Return g
  End Function

  Public Function GetSetting33() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting34() As Integer
    ' 5 is also returned by GetSetting52, GetSetting68 and GetSetting70.
    Dim g As Integer = 5
    Return g
  End Function

  Public Function GetSetting35() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting36() As Integer
    Dim g As Integer = 15
    Return g
  End Function

  Public Function GetSetting37() As Integer
    Dim g As Integer = 0
    Return g
  End Function

  Public Function GetSetting38() As Integer
    Dim g As Integer = 3
    Return g
  End Function

  Public Function GetSetting39() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting40() As Integer
    Dim g As Integer = 10
    Return g
  End Function

  Public Function GetSetting41() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting42() As Integer
    ' 14 is also returned by GetSetting62 and GetSetting66.
    Dim g As Integer = 14
    Return g
  End Function

  Public Function GetSetting43() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting44() As Integer
    ' 22 is returned by no other setting.
    Dim g As Integer = 22
    Return g
  End Function

  Public Function GetSetting45() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting46() As Integer
    Dim g As Integer = 3
    Return g
  End Function

  Public Function GetSetting47() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting48() As Integer
    Dim g As Integer = 6
    Return g
  End Function

  Public Function GetSetting49() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting50() As Integer
    Dim g As Integer = 10
    Return g
  End Function

  Public Function GetSetting51() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting52() As Integer
    Dim g As Integer = 5
    Return g
  End Function

  Public Function GetSetting53() As Integer
    Dim g As Integer = 0
    Return g
  End Function

  Public Function GetSetting54() As Integer
    Dim g As Integer = 4
    Return g
  End Function

  Public Function GetSetting55() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting56() As Integer
    Dim g As Integer = 2
    Return g
  End Function

  Public Function GetSetting57() As Integer
    Dim g As Integer = 0
    Return g
  End Function

  Public Function GetSetting58() As Integer
    Dim g As Integer = 4
    Return g
  End Function

  Public Function GetSetting59() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting60() As Integer
    Dim g As Integer = 10
    Return g
  End Function

  Public Function GetSetting61() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting62() As Integer
    Dim g As Integer = 14
    Return g
  End Function

  Public Function GetSetting63() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting64() As Integer
    ' 9 is returned only here.
    Dim g As Integer = 9
    Return g
  End Function

  Public Function GetSetting65() As Integer
    Dim g As Integer = 0
    Return g
  End Function

  Public Function GetSetting66() As Integer
    Dim g As Integer = 14
    Return g
  End Function

  Public Function GetSetting67() As Integer
    Dim g As Integer = 0
    Return g
  End Function

  Public Function GetSetting68() As Integer
    Dim g As Integer = 5
    Return g
  End Function

  Public Function GetSetting69() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting70() As Integer
    Dim g As Integer = 5
    Return g
  End Function

  Public Function GetSetting71() As Integer
    Dim g As Integer = 0
    Return g
  End Function

  Public Function GetSetting72() As Integer
    Dim g As Integer = 2
    Return g
  End Function

  Public Function GetSetting73() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  ''' <summary>
  ''' Returns 52, the largest value in this region.
  ''' </summary>
  Public Function GetSetting74() As Integer
    Dim g As Integer = 52
    Return g
  End Function

  Public Function GetSetting75() As Integer
    Dim g As Integer = 0
    Return g
  End Function

  Public Function GetSetting76() As Integer
    ' 17 is returned by no other setting.
    Dim g As Integer = 17
    Return g
  End Function

  Public Function GetSetting77() As Integer
    Dim g As Integer = 1
    Return g
  End Function

  Public Function GetSetting78() As Integer
    ' 24 is the third largest value in this region, after 52 and 38.
    Dim g As Integer = 24
    Return g
  End Function

#End Region
End Class
