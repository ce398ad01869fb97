' The enums of the game.
Public Class GameData

    ''' <summary>
    ''' Members with no value of their own take the previous value plus one, so Healthcare is 1,
    ''' Patrol 2 and Walls 20.
    ''' </summary>
    Public Enum ItemKind
        None = 0
        Healthcare
        Patrol
        TourismBoard
        TradeTax
        Guards
        CraftGuild
        NobleSupport
        Reclamation
        CasinoBan
        CommerceSupport
        IndustrySupport
        FarmSupport
        Foraging
        Drill
        MonsterHunt
        Festival
        Carrier
        PestControl
        MineSafety
        Walls
        ''' <summary>
        ''' The lowercase members reuse earlier values, so assembly is 2 and equal to Patrol. For a
        ''' value with two names, ToString and Enum.GetName may give either name.
        ''' </summary>
        assembly = Patrol
        mirror_of_dimensions = Guards
        famous_philosopher = CasinoBan
        master_architect = Walls
        ''' <summary>
        ''' imported_business is 0, the value of an ItemKind variable that was never set.
        ''' </summary>
        imported_business = None
        revolutionary_dissertation = TradeTax
        government_committee = Festival
    End Enum

    ''' <summary>
    ''' The values run from License 1 to UnitSlot 12, and no member is 0. ExchangePanel turns a
    ''' table cell's number into this type with CType, which does not check that the number names a
    ''' member.
    ''' </summary>
    Public Enum OptionKind
        License = 1
        FoodAid
        MaterialAid
        MoneyAid
        Advisor
        Operation1
        Operation2
        Operation3
        Operation4
        DecreeCard
        OrdinanceSlot
        UnitSlot
    End Enum

    ''' <summary>
    ''' These values are OptionKind values: total_guard_branch is 1, and UnlockRank2 to UnlockRank5
    ''' are 6 to 9, the values of Operation1 to Operation4.
    ''' </summary>
    Public Enum LimitKind
        total_guard_branch = OptionKind.License
        UnlockRank2 = OptionKind.Operation1
        UnlockRank3 = OptionKind.Operation2
        UnlockRank4 = OptionKind.Operation3
        UnlockRank5 = OptionKind.Operation4
    End Enum

    Public Enum BonusKind
        Material = 1
        Money
        Prestige
        Ordinance
        Unit
    End Enum

    Public Enum StatKind
        DamageTaken = 0
        DamageDealt
        TilesMoved
        Exploration
        AmbushesSuffered
        SurpriseAttacks
        FoodFound
        FoodEaten
        HpRested
        Battles
        FormationChanges
        TrapsTriggered
        TrapsEvaded
        BattleFoodFinds
        CriticalHits
        UnitsRecruited
        ''' <summary>
        ''' Turn is set to 20, so no member has the values 16 to 19. TurnBest is 21, and so on up to
        ''' Year at 25.
        ''' </summary>
        Turn = 20
        TurnBest
        Season
        SeasonBest
        Total
        Year
    End Enum

    Public Enum StatType
        Money = 0
        Food
        Materials
        Population
        Fame
    End Enum

    ''' <summary>
    ''' hq is 1 and the list runs without gaps to sign at 33. Inserting a member before sign changes
    ''' the value of every member after it.
    ''' </summary>
    Public Enum BuildingKind
        hq = 1
        storehouse
        workshop_guild
        food_guild
        fertile_land
        casino
        prison
        shop
        restaurant
        bar
        landmark
        arena
        garden
        museum
        doctor
        trade_inn
        stable
        house
        noble_house
        guard_hq
        guard_branch
        guard_tower
        guard_gate
        shakou_a
        shakou_b
        shakou_c
        shakou_d
        lodge
        hotel
        temple
        farm_bureau
        paper_work
        sign
        ''' <summary>
        ''' Each alias has the value of the member it names: Housing is 18, Hospital 15, Barracks
        ''' 20, TrainingGround 12 and Armory 2.
        ''' </summary>
        Housing = house
        Hospital = doctor
        Barracks = guard_hq
        TrainingGround = arena
        Armory = storehouse
    End Enum

    Public Enum BuildingCategory
        hq = 0
        trade
        industry
        food_product
        drinker
        tourism
        noble
        ''' <summary>
        ''' Commercial and Shop are both 1, the value of trade. Unique is 0, the value of hq.
        ''' </summary>
        Commercial = trade
        Industrial = industry
        Unique = hq
        Shop = trade
        Tavern = drinker
        Inn = tourism
    End Enum

    Public Enum ZoningRule
        unlimited = 0
        to_noble
        to_trade
        to_industry
        to_tourist
        Noble = to_noble
    End Enum

    Public Enum ActionKind
        build = 1
        demolish
        assign
        repair
        upgrade
    End Enum

    ''' <summary>
    ''' Each action has the value of its ActionKind, 1 to 5, so a CInt of one can be cast to the
    ''' other. Shop matches assign, and Develop matches upgrade.
    ''' </summary>
    Public Enum BlockAction
        Build = ActionKind.build
        Demolish = ActionKind.demolish
        Shop = ActionKind.assign
        Repair = ActionKind.repair
        Develop = ActionKind.upgrade
    End Enum

    Public Enum CitySide
        Noble = 1
        Merchant
        Artisan
        Farmer
        high = Noble
        center = Merchant
        great = Artisan
    End Enum

    Public Enum CustomerType
        Wealthy = 1
        Middle
        Poor
    End Enum

    Public Enum CityRank
        ''' <summary>
        ''' The ranks run from 1 to 5. A CityRank variable that was never set is 0, which is no
        ''' member, not None.
        ''' </summary>
        None = 1
        Rank2
        Rank3
        Rank4
        Rank5
    End Enum

    Public Enum RouteSide
        Inbound = 1
        Outbound
    End Enum

    Public Enum LandKind
        Farm = 1
        Ranch
        Orchard
        Mine
    End Enum

    Public Enum PerkId
        None = 0
        ''' <summary>
        ''' The perks run from 1 (Attack25) to 52 (Capacity150) without gaps, and each category has
        ''' two or three steps.
        ''' </summary>
        Attack25
        Attack50
        Attack100
        Defense25
        Defense50
        Defense100
        AmbushGuard20
        AmbushGuard50
        Stealth2
        Stealth5
        Resource2
        Resource5
        FoodFind1
        FoodFind2
        FoodSaving1
        FoodSaving2
        Surprise20
        Surprise50
        TrapTrigger40
        TrapTrigger80
        TrapEvade40
        TrapEvade80
        Rest20
        Rest50
        TileSearch1
        TileSearch2
        MazeSearch1
        MazeSearch2
        FormationExp2
        FormationExp5
        Luck1
        Luck2
        Luck3
        MoveCost1
        MoveCost2
        HorseFind3
        HorseFind10
        ForestSearch1
        ForestSearch3
        Encounter1
        Encounter2
        Encounter3
        BattleFood20
        BattleFood50
        BattleResource20
        BattleResource50
        Critical10
        Critical30
        Accuracy20
        Accuracy40
        Capacity50
        Capacity150
    End Enum

    ''' <summary>
    ''' These are not in PerkId's order. FoodSaving is 3 and FoodFind is 5, but PerkId lists
    ''' FoodFind1 before FoodSaving1.
    ''' </summary>
    Public Enum PerkCategory
        Attack = 1
        Defense
        FoodSaving
        FormationExp
        FoodFind
        AmbushGuard
        Surprise
        Luck
        MazeSearch
        MoveCost
        Rest
        Resource
        Stealth
        TileSearch
        TrapTrigger
        TrapEvade
        HorseFind
        ForestSearch
        Encounter
        BattleFood
        BattleResource
        Critical
        Accuracy
        Capacity
    End Enum

    Public Enum UnitStatKind
        Hp = 1
        Stamina
        Attack
        Exploration
        Agility
        Special
    End Enum

    ''' <summary>
    ''' Agility comes before Skill here, but ExtraEffect lists Skill first. So twice a tier gives
    ''' its Up effect only for Power, Guard and Accuracy.
    ''' </summary>
    Public Enum SkillTier
        Power = 0
        Guard
        Agility
        Skill
        Accuracy
    End Enum

    Public Enum ExtraEffect
        ''' <summary>
        ''' Each Up value is even, and its Down is the next number, for example GuardUp 2 and
        ''' GuardDown 3.
        ''' </summary>
        PowerUp = 0
        PowerDown
        GuardUp
        GuardDown
        SkillUp
        SkillDown
        AgilityUp
        AgilityDown
        AccuracyUp
        AccuracyDown
    End Enum

    Public Enum UnitState
        None = 0
        Ready
        Leaving
        Resting
    End Enum

    Public Enum PartyActionKind
        Search = 1
        Expedition
        Rest
        Skirmish
        Battle
    End Enum

    Public Enum Tactic
        None = 0
        Aggressive
        Defensive
    End Enum

    Public Enum Stance
        None = 0
        Ambush
    End Enum

    Public Enum AllyKind
        None = 0
    End Enum

    Public Enum TreasureKind
        Power = 1
        Guard
        Exploration
        Resources
    End Enum

    Public Enum MenuCommand
        ''' <summary>
        ''' The commands run from Area at 0 to Setting at 12.
        ''' </summary>
        Area = 0
        District
        Workshop
        Factory
        Horse
        Negotiate
        Regulation
        Exchange
        Information
        EndTurn
        Save
        Load
        Setting
    End Enum

    Public Enum ScreenMode
        Town = 0
        Area
        Scene
    End Enum

    Public Enum ShopMode
        ''' <summary>
        ''' Each mode has a BuildingKind value: GeneralStore 8, Workshop 9, Wholesaler 10, Inn 18,
        ''' Lodge 19. Lodge here equals noble_house (19), not BuildingKind.lodge (28).
        ''' </summary>
        GeneralStore = BuildingKind.shop
        Workshop = BuildingKind.restaurant
        Wholesaler = BuildingKind.bar
        Inn = BuildingKind.house
        Lodge = BuildingKind.noble_house
        店の状態_仕入 = GeneralStore
        店の状態_原料 = Workshop
        店の状態_売却 = Wholesaler
    End Enum

End Class
