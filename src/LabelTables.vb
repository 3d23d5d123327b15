Option Strict On
Partial Public Class LabelTables
  ''' <summary>
  ''' Codes run 1 to 14. The default value 0, None, is not a trap, so GetTrapKindLabel returns an
  ''' empty string for it.
  ''' </summary>
  Public Enum TrapKind As Integer
    None = 0
    Rockfall = 1
    BigRockfall = 2
    Confusion = 3
    BearTrap = 4
    WoodArrow = 5
    IronArrow = 6
    PoisonArrow = 7
    SleepGas = 8
    Landmine = 9
    BigLandmine = 10
    RollingStone = 11
    AlarmSwitch = 12
    Summon = 13
    Curse = 14
  End Enum

  ''' <summary>
  ''' These numbers differ from Skill: TrapFind is 9 here but 19 in Skill, so a value never carries
  ''' over between the two by its integer.
  ''' </summary>
  Public Enum Trait As Integer '特技分類
    AttackBoost = 1 '攻撃強化
    DefenseBoost = 2 '防御強化
    SurpriseReduction = 3 '不意打ちダウン
    EncounterDown = 4 '遭遇ダウン
    ResourceUp = 5 '資源アップ
    FoodUp = 6 '食料アップ
    FoodConsumptionDown = 7 '食料消費ダウン
    AmbushUp = 8 '奇襲アップ
    TrapFind = 9 '罠発見
    TrapEvade = 10 '罠回避
    RecoveryUp = 11 '回復力アップ
    TileExploreUp = 12 'タイル探索アップ
    LabyrinthExploreUp = 13 '迷宮探索アップ
    ExpUp = 14 '経験値アップ
    Luck = 15 '幸運
    MoveCostDown = 16 '移動コストダウン
    HorseFound = 17 '馬車馬発見
    ForestSpecialist = 18 '森林専門
    EncounterRateDown = 19 '遭遇率ダウン
    FoodGain = 20
    Scavenge = 21
    Lethal = 22
    HitUp = 23
    Strength = 24
  End Enum

  ''' <summary>
  ''' Keys run from 0 to 19 with no gaps, so PartyState's 20 counters hold one total per key. A
  ''' key of 20 or more would need more counters there.
  ''' </summary>
  Public Enum StatKey As Integer '数値集計イベント項目
    DamageDealt = 0
    DamageTaken = 1
    SneakAttack = 2
    Stealth = 3
    FoodGained = 4
    FoodLost = 5
    Ambush = 6
    TrapFound = 7
    TrapEvaded = 8
    RestActionPoints = 9
    BattleCount = 10
    TotalMoveActionPoints = 11
    ExploreCount = 12
    TrapTriggered = 13
    FormationCount = 14
    WipeoutCount = 15
    Hunger = 16
    BlockSneakAttack = 17
    RecruitedExploration = 18 '雇用時探索
    CriticalHits = 19 '必殺
  End Enum
End Class
