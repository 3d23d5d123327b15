' Declares the integer codes used across LabelTables, one enum per kind of game value, all nested
' in the partial class so callers write names such as LabelTables.TownName. Every member has an
' explicit value, so reordering members keeps each number, but editing a value changes which name
' a stored number maps to. Most enums start at 1, so a variable left at its default of 0 holds no
' named member; enums that start at 0 make that first member the default. With Option Strict On,
' turning an Integer back into one of these enums needs an explicit conversion.
Option Strict On
Partial Public Class LabelTables
  ''' <summary>
  ''' Towns run 1 to 8, so an unassigned TownName variable holds 0, which names no town.
  ''' </summary>
  Public Enum TownName As Integer
    Lusire = 1
    Redix = 2
    Ruin = 3
    Nahamuruto = 4
    Sowls = 5
    Danpuri = 6
    Wooly = 7
    Rente = 8
  End Enum


  Public Enum ClassTier As Integer '上中下流
    Upper = 1
    Middle = 2
    Lower = 3
  End Enum

  Public Enum HorseCoat As Integer '毛色 
    Bay = 1
    Chestnut = 2
    BlueBay = 3
    DarkBay = 4
    Black = 5
    Grey = 6
    White = 7
  End Enum

  Public Enum MapScale As Integer '地域大項目
    District = 1
    Area = 2
    Scene = 3
  End Enum

  ''' <summary>
  ''' Terrain and LandForm share names but not numbers: Mountain is 4 here and 2 in LandForm, so
  ''' converting between them must go by name, not by value.
  ''' </summary>
  Public Enum Terrain As Integer '地形
    Plains = 1
    Forest = 2
    Hills = 3
    Mountain = 4
    Valley = 5
    Marsh = 6
  End Enum

  ''' <summary>
  ''' Forest is 1 here but 2 in Terrain, so a Terrain value cast straight to Habitat lands on the
  ''' wrong member.
  ''' </summary>
  Public Enum Habitat As Integer
    Forest = 1
    Marsh = 2
    ''' <summary>
    ''' None is 0, the value of a tile with no habitat; it has no label.
    ''' </summary>
    None = 0
  End Enum

  ''' <summary>
  ''' None is declared last, but its explicit 0 still makes it the default value of any LandForm
  ''' variable.
  ''' </summary>
  Public Enum LandForm As Integer 'エリア地形
    Plains = 1
    Mountain = 2
    Valley = 3
    Sea = 4
    ''' <summary>
    ''' None is 0, the value of a tile with no land form; it has no label.
    ''' </summary>
    None = 0
  End Enum

  Public Enum Occupation As Integer '職種
    Noble = 1
    Merchant = 2
    Craftsman = 3
    Farmer = 4
  End Enum

  Public Enum GoodsCategory As Integer '生産品種
    FreshFood = 1
    Mineral = 2
    Material = 3
    ProcessedFood = 4
    Dish = 5
    Sweets = 6
    Liquor = 7
    BuildingMaterial = 8
    Tool = 9
    DailyGoods = 10
    Clothing = 11
    Decor = 12
    Jewelry = 13
    Cannon = 14
    Carriage = 15
    Armor = 16 '防具
    Medicine = 17 '医薬品
    Potion = 18 'ポーション
    Pet = 19 'ペット
    Weapon = 20 '武器
  End Enum

  ''' <summary>
  ''' FacilityKind repeats these ten names with the same values 1 to 10, so a direct cast between
  ''' the two keeps the name.
  ''' </summary>
  Public Enum FarmType As Integer '生産施設
    Farm = 1
    Ranch = 2
    Orchard = 3
    Mine = 4
    Sawmill = 5
    GatheringHut = 6
    Workshop = 7
    FoodProcessingPlant = 8
    Canteen = 9
    SweetsShop = 10
  End Enum


  ''' <summary>
  ''' Values run 1 to 43 with no gaps; Workshop is 3 here but 7 in FarmType, so the two cannot be
  ''' cast into each other.
  ''' </summary>
  Public Enum BuildingType As Integer '建物
    GovernmentOffice = 1
    Warehouse = 2
    Workshop = 3
    FoodProcessingPlant = 4
    AlchemyCauldron = 5
    Casino = 6
    PrisonHouse = 7
    Shop = 8
    Canteen = 9
    Tavern = 10
    Museum = 11
    AmusementPark = 12
    Garden = 13
    Tower = 14
    Hospital = 15
    BusStop = 16
    Stable = 17
    GeneralResidence = 18
    NobleResidence = 19
    Gendarmerie = 20
    SwordDojo = 21
    SpearDojo = 22
    ArcheryRange = 23
    DanceHall = 24
    GuestHouse = 25
    Greenhouse = 26
    Church = 27
    Inn = 28
    Hotel = 29
    Bank = 30
    AgriculturalSchool = 31
    IndustrialSchool = 32
    CommercialSchool = 33
    Arena = 34
    Plant = 35
    Park = 36
    Castle = 37
    ArtificialDungeon = 38
    Bathhouse = 39 '浴場
    Club = 40 'クラブ
    Tannery = 41 '皮なめし場
    Cemetery = 42 '墓地
    Slaughterhouse = 43 '屠畜場
  End Enum

  Public Enum BuildingCategory As Integer '建物分野
    ''' <summary>
    ''' Public is a keyword and needs brackets where it is declared; a qualified use such as
    ''' BuildingCategory.Public needs none.
    ''' </summary>
    [Public] = 1
    Commercial = 2
    Industrial = 3
    Martial = 4
    Noble = 5
    Tourism = 6
    Lodging = 7
  End Enum

  Public Enum MonsterFamily As Integer '生き物
    Jelly = 1
    Insect = 2
    Serpent = 3
    Bird = 4
    Beast = 5
    Crustacean = 6
    Fish = 7
    Amphibian = 8
    Inorganic = 9
    Beastman = 10
    Aquatic = 11
    Dragon = 12
    Demon = 13
  End Enum

  ''' <summary>
  ''' None is 0, so a new Element variable starts with no element.
  ''' </summary>
  Public Enum Element As Integer '属性
    None = 0
    Fire = 1
    Ice = 2
    Thunder = 3
    Earth = 4
    Light = 5
    Dark = 6
    Holy = 7
    Evil = 8
  End Enum

  Public Enum PolicyBonus As Integer
    ExploreUp = 1
    HorseFindUp = 2
    FarmerSupportUp = 3
    CraftsmanSupportUp = 4
    MerchantSupportUp = 5
    NobleSupportUp = 6
    OrderIncrease = 7
    AllJobSupportUp = 8
    FormationAttackUp = 9
    FormationDefenseUp = 10
  End Enum

  ''' <summary>
  ''' Commands run 0 to 12 with no gaps; Next is bracketed because it is a keyword.
  ''' </summary>
  Public Enum MenuCommand As Integer
    Area = 0
    District = 1
    Workshop = 2
    Processing = 3
    Horse = 4
    Negotiate = 5
    Ordinance = 6
    Exchange = 7
    Info = 8
    [Next] = 9
    Save = 10
    Load = 11
    Settings = 12
  End Enum

  ''' <summary>
  ''' BuildAction and UnitAction differ after Dismantle: Repair is 4 here and 3 in UnitAction, and
  ''' only BuildAction has Renovate.
  ''' </summary>
  Public Enum BuildAction As Integer '行動命令
    Construct = 1
    Dismantle = 2
    Renovate = 3
    Repair = 4
    Modify = 5
  End Enum
  Public Enum UnitAction As Integer '集合命令　ユニット設定
    Construct = 1
    Dismantle = 2
    Repair = 3
    Modify = 4
    Logging = 5
    Bombard = 6
    Deploy = 7
    Explore = 8
    Rest = 9
    [Return] = 10
    Planting = 11
    Expedition = 12
    GreatExplore = 13
    GreatExpedition = 14
    Contract = 15
  End Enum


  ''' <summary>
  ''' The values go Up, Left, Down, Right, so (d + 2) Mod 4 gives the opposite direction: Left 1
  ''' becomes 3, Right.
  ''' </summary>
  Public Enum Direction As Integer '方向
    Up = 0
    Left = 1
    Down = 2
    Right = 3
  End Enum

  ''' <summary>
  ''' This numbering differs from FarmType: Farm is 3 and Mine is 5 here, against 1 and 4 there.
  ''' </summary>
  Public Enum MapSpotType As Integer
    City = 1
    Fort = 2
    Farm = 3
    Ranch = 4
    Mine = 5
    GatheringHut = 6
    Labyrinth = 7
    MonsterNest = 8
    Orchard = 9
    Lumberyard = 10
  End Enum

  Public Enum RewardKind As Integer '増加品目領主国家
    UnitDeployCount = 1
    Order = 2
    Rank2Formation = 3
    Rank3Formation = 4
    Rank4Formation = 5
    Rank5Formation = 6
    DistrictExpansion = 7
    CarriageHorse = 8
    Ordinance = 9
    Food = 10
    Funds = 11
    Resources = 12
    Jewel = 13
    FormationLimitRelease = 14
  End Enum

  Public Enum CityPolicy As Integer
    WasteSorting = 1
    FreeClinic = 2
    MilitiaSubsidy = 3
    TourismPromotion = 4
    RoadMaintenance = 5
    NightCurfew = 6
    TrafficControl = 7
    NobleFavor = 8
    ResourceBuyback = 9
    GamblingBan = 10
    CommerceSubsidy = 11
    IndustrySubsidy = 12
    ImprovementSubsidy = 13
    ForestManagement = 14
    MilitaryTraining = 15
    BorderPatrol = 16
    ShuttleCarriage = 17
    BuilderPriority = 18
    HerbicideSpray = 19
    SafetyFirst = 20
    Checkpoint = 21
    SoldierPatrol = 22
    WiseRuler = 23 '名君
  End Enum

  ''' <summary>
  ''' Return is 2 here but 10 in UnitAction, so the two enums cannot be swapped by value.
  ''' </summary>
  Public Enum ActionState As Integer
    Unacted = 1
    [Return] = 2
    Rest = 3
  End Enum

  Public Enum SkillCategory As Integer
    Action = 1
    Food = 2
    Combat = 3
    Exploration = 4
    Stealth = 5
    SkillCost = 6

  End Enum


  Public Enum FacilityKind As Integer
    Farm = 1 '農場
    Ranch = 2 '牧場
    Orchard = 3 '果樹園
    Mine = 4 '鉱山
    Sawmill = 5 '製材所
    GatheringHut = 6 '採取小屋
    Workshop = 7 '工房
    FoodProcessingPlant = 8 '食品加工場
    Canteen = 9 '食堂
    SweetsShop = 10 'スイーツ店
  End Enum

  ''' <summary>
  ''' OrderIncrease is 2 here and 7 in PolicyBonus; the shared name does not mean a shared code.
  ''' </summary>
  Public Enum BonusKind As Integer
    OrdinanceSlotIncrease = 1
    OrderIncrease = 2
    UnitIncrease = 3
    Money = 4
    Resources = 5
  End Enum

  ''' <summary>
  ''' General is 0, so an unassigned zone reads as General.
  ''' </summary>
  Public Enum DistrictZone As Integer '地区種別
    General = 0
    NobleZone = 1
    CommercialZone = 2
    IndustrialZone = 3
    TourismZone = 4
    Slum = 5 'スラム
  End Enum

  Public Enum CargoKind As Integer '交易品目種別　荷物と人の識別
    Cargo = 1
    Passenger = 2
  End Enum

  ''' <summary>
  ''' Values 0 to 4 with no gaps fit the indexes of a five-element array.
  ''' </summary>
  Public Enum StatKind As Integer 'パラメータ種類
    Attack = 0
    Defense = 1
    Evasion = 2
    Speed = 3
    Accuracy = 4
  End Enum

  'ユニットステータスバフ(陣形やスキル）の種類
  Public Enum StatusEffect As Integer
    ''' <summary>
    ''' Each Up effect has an odd value, and its matching Down effect is the next number: AttackUp 1
    ''' pairs with AttackDown 2, and EvasionUp 9 pairs with EvasionDown 10.
    ''' </summary>
    AttackUp = 1
    AttackDown = 2
    DefenseUp = 3
    DefenseDown = 4
    SpeedUp = 5
    SpeedDown = 6
    AccuracyUp = 7
    AccuracyDown = 8
    EvasionUp = 9
    EvasionDown = 10
  End Enum

  '探索イベント
  Public Enum ExploreEvent As Integer
    ItemFound = 1 'アイテム発見
    MonsterEncounter = 2 'モンスター遭遇
    Trap = 3 '罠
    ExploreUp = 4
    FoodFound = 5 '食料発見
    FoodLost = 6 '食料ロスト
    HorseFound = 7 '馬発見
    ExploreFailed = 8 '探索失敗
    TreasureFound = 9 '宝珠発見

  End Enum

  ''' <summary>
  ''' Values run 0 to 14 with no gaps, one per revenue metric.
  ''' </summary>
  Public Enum RevenueMetric As Integer '集計項目選択時　ラベル番号
    SightseerCount = 0
    DownstreamSightseers = 1
    MiddleSightseers = 2
    UpperSightseers = 3
    TradeSales = 4
    ShopSales = 5
    ShopUnits = 6
    CanteenSales = 7
    CanteenUnits = 8
    TavernSales = 9
    TavernUnits = 10
    LodgerCount = 11
    SightseeingSales = 12
    SightseeingVisitors = 13
    LodgingSales = 14
  End Enum

  ''' <summary>
  ''' TurnBest is 0 and so is the default scope.
  ''' </summary>
  Public Enum RecordScope As Integer '集計対象期間
    TurnBest = 0 'ターンベスト
    Season = 1 '季節
    Total = 2 '総合計
    SeasonalEach = 3 '季節ごと
    TurnLog = 4 'ターンログ
    YearLog = 5 '年ログ
  End Enum

  Public Enum GrowthType As Integer '成長速度
    LateBloomer = 1
    Slow = 2
    Normal = 3
    Fast = 4
    Precocious = 5
  End Enum

  ''' <summary>
  ''' CaptureWhenFull is 0, so a policy that is never set captures even when the stable is full.
  ''' </summary>
  Public Enum CapturePolicy As Integer '訓練所で騎乗能力持ちユニットが馬をつかまえる事前設定
    CaptureWhenFull = 0 '厩舎がいっぱいでも捕まえる
    CaptureWhenFree = 1 '厩舎が空いていたら捕まえる
    ReleaseWhenFree = 2 '厩舎が空いていても逃がす
  End Enum

  Public Enum Skill As Integer '特技一覧

    ''' <summary>
    ''' Most tiered skills sit in consecutive runs, base first: AttackBoost 1, Plus 2, PlusPlus 3.
    ''' </summary>
    AttackBoost = 1 '攻撃強化
    AttackBoostPlus = 2 '攻撃強化+
    AttackBoostPlusPlus = 3 '攻撃強化++
    DefenseBoost = 4 '防御強化
    DefenseBoostPlus = 5 '防御強化+
    DefenseBoostPlusPlus = 6 '防御強化++
    Vigilance = 7 '警戒

    DangerSense = 8 '危険察知
    Concealment = 9 '隠蔽

    PresenceCut = 10 '気配遮断
    Mining = 11 '採掘
    MiningArt = 12 '採掘術
    Gathering = 13 '採取
    GatheringArt = 14 '採取術
    FoodStorage = 15 '食料保管
    FoodPreservation = 16 '食料保存
    Ambush = 17 '急襲
    Onslaught = 18 '強襲
    TrapFind = 19 '罠発見
    TrapSeeThrough = 20 '罠看破
    TrapEvade = 21 '罠回避
    TrapGodEvade = 22 '罠神回避
    Endurance = 23 '耐久
    Survival = 24 '生存術
    Geology = 25 '地質学
    HawkEye = 26 '鷹の目
    LabyrinthLore = 27 '迷宮学
    LabyrinthThinking = 28 '迷宮思考
    Perception = 29 '見取り
    Embodiment = 30 '体現
    Luck = 31 '幸運
    LuckPlus = 32 '幸運+
    LuckPlusPlus = 33 '幸運++
    Dash = 34 'ダッシュ
    Sprint = 35 '疾走
    Jockey = 36 '騎手
    GreatJockey = 37 '大騎手
    ForestDweller = 38 '森人
    Ranger = 39 'レンジャー
    Intimidate = 40 '威嚇
    Threaten = 41 '威圧
    Awe = 42 '畏怖
    Dismantle = 43 '解体
    DismantleMaster = 44 '解体名人
    Skinning = 45 '剥ぎ取り
    SkinningMaster = 46 '剥ぎ取り名人
    CriticalStrike = 47 '急所攻撃
    AssassinArt = 48 '暗殺術
    Focus = 49 '集中
    MentalUnity = 50 '精神統一
    StrongMan = 51 '力持ち
    GreatStrength = 52 '怪力

  End Enum

End Class
