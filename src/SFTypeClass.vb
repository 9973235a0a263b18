''' <summary>
''' One troop type (the rules behind every SFClass entry of that Type). File names and rule values
''' are serialized; the *SpriteID fields are not, so LoadSprites has to run after loading or cloning.
''' Arrays indexed by a unit group, people group or AI role hold 100 slots (0 to 99). CombatModAtt
''' and CombatModDef hold one slot per landscape type; DataClass keeps them sized to
''' LandscapeTypeCounter when landscape types are added or removed.
''' </summary>
<Serializable()> Public Class SFTypeClass
    Implements System.Runtime.Serialization.ISerializable

    Public Name As String

    'graphics
    Public PicFileName As String
    Public SymbolFileName As String
    Public SymbolSpriteID As Integer 'loaded bitmap id, not saved
    ''' <summary>True draws the symbol in its own colours instead of tinting it with the regime colour.</summary>
    Public SymbolOverrule As Boolean
    ''' <summary>Counter symbol choice: the heaviest SymbolGroup of a unit wins, then its heaviest type.</summary>
    Public SymbolGroup As Integer
    Public SymbolWeight As Integer
    ''' <summary>Alternative symbols: a regime whose ExtraGraphicUse equals ExtraCode(i) shows ExtraSymbolSpriteID(i). -1 = none.</summary>
    Public ExtraCounter As Integer
    Public ExtraCode(0) As Integer
    Public ExtraSymbolFileName(0) As String
    Public ExtraSymbolSpriteID(0) As Integer 'loaded bitmap ids, not saved
    Public MoveWAV As String 'file under sound/, "" = none
    Public BattleWAV As String 'file under sound/, "" = none

    'classification
    Public Theater As Integer '0 land, 1 sea, 2 air
    Public UnitGroup As Integer 'index 0-99 into the per-group arrays (attack, targets, DefBonus, UnitTypePenalty)
    Public MoveType As Integer 'index into LandscapeTypeClass.MoveCost and RiverTypeClass.MovePenalty
    Public BackBench As Boolean 'second line: only reachable after a breakthrough
    Public PeopleGroup(99) As Boolean 'people groups that may field / produce this type
    Public AIRoleScore(99) As Integer

    'movement
    Public MoveRedux As Integer 'percent taken off every move cost
    Public ApMod As Single 'multiplier on the AP given at turn start
    Public ReadinessLoss As Integer 'readiness lost per 100 AP spent moving
    Public Weight As Integer
    Public CarryCap As Integer
    Public AirCarrierCap As Integer
    Public Cap As Integer 'transfer capacity (land or navy by Theater)
    Public RailCap As Integer 'air transfer capacity given by land types
    Public CanDoParadrop As Boolean

    'combat
    Public AttackPower(99) As Integer 'by target UnitGroup, when attacking
    Public AttackPowerDef(99) As Integer 'by target UnitGroup, when firing as defender
    Public AttackArt(99) As Integer 'by target UnitGroup, in artillery combat
    Public DefPower As Integer
    Public CombatModAtt(0) As Single 'by landscape type of the battle hex
    Public CombatModDef(0) As Single
    Public FavTarget(99) As Integer 'target preference by UnitGroup, must be > 0 to pick a target
    Public FavArtTarget(99) As Integer
    Public FavTargetTries As Integer
    Public Initiative As Integer
    Public InitiativeDef As Integer
    Public Attacks As Integer 'attacks per combat round
    Public MaxAttacked As Integer 'times it can be attacked per round before attacks on it weaken
    Public Frontage As Integer
    Public KillPercent As Integer
    Public RetreatPercent As Integer
    Public KilltoRetreatChance As Integer
    Public RdnLossPerAttack As Integer
    Public AutoDestroy As Boolean 'removed after attacking (attacker side)
    Public AutoDestroy2 As Boolean 'removed after attacking (defender side)
    Public ArtRange As Integer
    Public AARange As Integer
    Public AntiStrucPts As Integer
    Public SlotNumber As Integer 'hex AreaCode slot counted on a successful attack, -1 = none
    Public KillIsRegVar As Integer 'regime slot of the killer raised per kill of this type, -1 = none
    Public PowerPts As Integer
    Public EntrenchPower As Integer
    Public ReconPts As Integer
    Public HidePts As Integer
    Public ZOCPts As Integer

    'support
    Public EP As Integer 'engineering points gained per turn per item
    Public BlowBridgePts As Integer
    Public SupplyCarry As Integer
    Public BasicSupplyNeed As Integer
    Public StaffPts As Integer
    Public StaffCombatMod As Single
    Public StaffMoraleMod As Single
    Public AntiSupply As Integer
    Public AntiSupplySea As Integer
    Public AntiSupplyRange As Integer

    'links to other types
    Public UpgradeToo As Integer '-1 = none
    Public UpgradeCost As Integer
    Public UpgradeXP As Integer
    Public CopyDataFrom As Integer 'SF type whose rules are copied by SFCopyDataFrom, -1 = none

    ''' <summary>
    ''' Deep copy through GetObjectData and the serialization constructor. The sprite IDs come back
    ''' as 0, so LoadSprites must run on the copy.
    ''' </summary>
    Public Function Clone() As SFTypeClass
        Dim f As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream()
        f.Serialize(ms, Me)
        ms.Position = 0
        Return CType(f.Deserialize(ms), SFTypeClass)
    End Function

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("PicFileName", PicFileName)
        info.AddValue("SymbolFileName", SymbolFileName)
        info.AddValue("SymbolOverrule", SymbolOverrule)
        info.AddValue("SymbolGroup", SymbolGroup)
        info.AddValue("SymbolWeight", SymbolWeight)
        info.AddValue("ExtraCounter", ExtraCounter)
        info.AddValue("ExtraCode", ExtraCode)
        info.AddValue("ExtraSymbolFileName", ExtraSymbolFileName)
        info.AddValue("MoveWAV", MoveWAV)
        info.AddValue("BattleWAV", BattleWAV)

        info.AddValue("Theater", Theater)
        info.AddValue("UnitGroup", UnitGroup)
        info.AddValue("MoveType", MoveType)
        info.AddValue("BackBench", BackBench)
        info.AddValue("PeopleGroup", PeopleGroup)
        info.AddValue("AIRoleScore", AIRoleScore)

        info.AddValue("MoveRedux", MoveRedux)
        info.AddValue("ApMod", ApMod)
        info.AddValue("ReadinessLoss", ReadinessLoss)
        info.AddValue("Weight", Weight)
        info.AddValue("CarryCap", CarryCap)
        info.AddValue("AirCarrierCap", AirCarrierCap)
        info.AddValue("Cap", Cap)
        info.AddValue("RailCap", RailCap)
        info.AddValue("CanDoParadrop", CanDoParadrop)

        info.AddValue("AttackPower", AttackPower)
        info.AddValue("AttackPowerDef", AttackPowerDef)
        info.AddValue("AttackArt", AttackArt)
        info.AddValue("DefPower", DefPower)
        info.AddValue("CombatModAtt", CombatModAtt)
        info.AddValue("CombatModDef", CombatModDef)
        info.AddValue("FavTarget", FavTarget)
        info.AddValue("FavArtTarget", FavArtTarget)
        info.AddValue("FavTargetTries", FavTargetTries)
        info.AddValue("Initiative", Initiative)
        info.AddValue("InitiativeDef", InitiativeDef)
        info.AddValue("Attacks", Attacks)
        info.AddValue("MaxAttacked", MaxAttacked)
        info.AddValue("Frontage", Frontage)
        info.AddValue("KillPercent", KillPercent)
        info.AddValue("RetreatPercent", RetreatPercent)
        info.AddValue("KilltoRetreatChance", KilltoRetreatChance)
        info.AddValue("RdnLossPerAttack", RdnLossPerAttack)
        info.AddValue("AutoDestroy", AutoDestroy)
        info.AddValue("AutoDestroy2", AutoDestroy2)
        info.AddValue("ArtRange", ArtRange)
        info.AddValue("AARange", AARange)
        info.AddValue("AntiStrucPts", AntiStrucPts)
        info.AddValue("SlotNumber", SlotNumber)
        info.AddValue("KillIsRegVar", KillIsRegVar)
        info.AddValue("PowerPts", PowerPts)
        info.AddValue("EntrenchPower", EntrenchPower)
        info.AddValue("ReconPts", ReconPts)
        info.AddValue("HidePts", HidePts)
        info.AddValue("ZOCPts", ZOCPts)

        info.AddValue("EP", EP)
        info.AddValue("BlowBridgePts", BlowBridgePts)
        info.AddValue("SupplyCarry", SupplyCarry)
        info.AddValue("BasicSupplyNeed", BasicSupplyNeed)
        info.AddValue("StaffPts", StaffPts)
        info.AddValue("StaffCombatMod", StaffCombatMod)
        info.AddValue("StaffMoraleMod", StaffMoraleMod)
        info.AddValue("AntiSupply", AntiSupply)
        info.AddValue("AntiSupplySea", AntiSupplySea)
        info.AddValue("AntiSupplyRange", AntiSupplyRange)

        info.AddValue("UpgradeToo", UpgradeToo)
        info.AddValue("UpgradeCost", UpgradeCost)
        info.AddValue("UpgradeXP", UpgradeXP)
        info.AddValue("CopyDataFrom", CopyDataFrom)
    End Sub

    'this creates it again from the serialized data.
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Name = info.GetString("Name")
        PicFileName = info.GetString("PicFileName")
        SymbolFileName = info.GetString("SymbolFileName")
        SymbolOverrule = info.GetBoolean("SymbolOverrule")
        SymbolGroup = info.GetInt32("SymbolGroup")
        SymbolWeight = info.GetInt32("SymbolWeight")
        ExtraCounter = info.GetInt32("ExtraCounter")
        ExtraCode = CType(info.GetValue("ExtraCode", ExtraCode.GetType), Integer())
        ExtraSymbolFileName = CType(info.GetValue("ExtraSymbolFileName", ExtraSymbolFileName.GetType), String())
        ' The IDs are not stored; the array only needs one slot per extra symbol.
        ReDim ExtraSymbolSpriteID(Math.Max(ExtraCounter, 0))
        MoveWAV = info.GetString("MoveWAV")
        BattleWAV = info.GetString("BattleWAV")

        Theater = info.GetInt32("Theater")
        UnitGroup = info.GetInt32("UnitGroup")
        MoveType = info.GetInt32("MoveType")
        BackBench = info.GetBoolean("BackBench")
        PeopleGroup = CType(info.GetValue("PeopleGroup", PeopleGroup.GetType), Boolean())
        ReDim Preserve PeopleGroup(99)
        AIRoleScore = CType(info.GetValue("AIRoleScore", AIRoleScore.GetType), Integer())
        ReDim Preserve AIRoleScore(99)

        MoveRedux = info.GetInt32("MoveRedux")
        ApMod = info.GetSingle("ApMod")
        ReadinessLoss = info.GetInt32("ReadinessLoss")
        Weight = info.GetInt32("Weight")
        CarryCap = info.GetInt32("CarryCap")
        AirCarrierCap = info.GetInt32("AirCarrierCap")
        Cap = info.GetInt32("Cap")
        RailCap = info.GetInt32("RailCap")
        CanDoParadrop = info.GetBoolean("CanDoParadrop")

        AttackPower = CType(info.GetValue("AttackPower", AttackPower.GetType), Integer())
        ReDim Preserve AttackPower(99)
        AttackPowerDef = CType(info.GetValue("AttackPowerDef", AttackPowerDef.GetType), Integer())
        ReDim Preserve AttackPowerDef(99)
        AttackArt = CType(info.GetValue("AttackArt", AttackArt.GetType), Integer())
        ReDim Preserve AttackArt(99)
        DefPower = info.GetInt32("DefPower")
        ' Kept at the stored length, which matches the scenario's landscape types.
        CombatModAtt = CType(info.GetValue("CombatModAtt", CombatModAtt.GetType), Single())
        CombatModDef = CType(info.GetValue("CombatModDef", CombatModDef.GetType), Single())
        FavTarget = CType(info.GetValue("FavTarget", FavTarget.GetType), Integer())
        ReDim Preserve FavTarget(99)
        FavArtTarget = CType(info.GetValue("FavArtTarget", FavArtTarget.GetType), Integer())
        ReDim Preserve FavArtTarget(99)
        FavTargetTries = info.GetInt32("FavTargetTries")
        Initiative = info.GetInt32("Initiative")
        InitiativeDef = info.GetInt32("InitiativeDef")
        Attacks = info.GetInt32("Attacks")
        MaxAttacked = info.GetInt32("MaxAttacked")
        Frontage = info.GetInt32("Frontage")
        KillPercent = info.GetInt32("KillPercent")
        RetreatPercent = info.GetInt32("RetreatPercent")
        KilltoRetreatChance = info.GetInt32("KilltoRetreatChance")
        RdnLossPerAttack = info.GetInt32("RdnLossPerAttack")
        AutoDestroy = info.GetBoolean("AutoDestroy")
        AutoDestroy2 = info.GetBoolean("AutoDestroy2")
        ArtRange = info.GetInt32("ArtRange")
        AARange = info.GetInt32("AARange")
        AntiStrucPts = info.GetInt32("AntiStrucPts")
        SlotNumber = info.GetInt32("SlotNumber")
        KillIsRegVar = info.GetInt32("KillIsRegVar")
        PowerPts = info.GetInt32("PowerPts")
        EntrenchPower = info.GetInt32("EntrenchPower")
        ReconPts = info.GetInt32("ReconPts")
        HidePts = info.GetInt32("HidePts")
        ZOCPts = info.GetInt32("ZOCPts")

        EP = info.GetInt32("EP")
        BlowBridgePts = info.GetInt32("BlowBridgePts")
        SupplyCarry = info.GetInt32("SupplyCarry")
        BasicSupplyNeed = info.GetInt32("BasicSupplyNeed")
        StaffPts = info.GetInt32("StaffPts")
        StaffCombatMod = info.GetSingle("StaffCombatMod")
        StaffMoraleMod = info.GetSingle("StaffMoraleMod")
        AntiSupply = info.GetInt32("AntiSupply")
        AntiSupplySea = info.GetInt32("AntiSupplySea")
        AntiSupplyRange = info.GetInt32("AntiSupplyRange")

        UpgradeToo = info.GetInt32("UpgradeToo")
        UpgradeCost = info.GetInt32("UpgradeCost")
        UpgradeXP = info.GetInt32("UpgradeXP")
        CopyDataFrom = info.GetInt32("CopyDataFrom")
    End Sub

    ''' <summary>
    ''' 0 builds a plain land troop type that can be produced, move and fight; any other value
    ''' leaves the rule fields at 0. landscapetypecounter is the highest landscape type number:
    ''' CombatModAtt and CombatModDef get that many + 1 slots, all 1 (no terrain modifier).
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal landscapetypecounter As Integer)
        Dim i As Integer
        If landscapetypecounter < 0 Then landscapetypecounter = 0
        ReDim CombatModAtt(landscapetypecounter)
        ReDim CombatModDef(landscapetypecounter)
        For i = 0 To landscapetypecounter
            CombatModAtt(i) = 1
            CombatModDef(i) = 1
        Next
        Name = ""
        PicFileName = ""
        SymbolFileName = ""
        MoveWAV = ""
        BattleWAV = ""
        ExtraCounter = -1
        ExtraSymbolFileName(0) = ""
        ApMod = 1
        SlotNumber = -1
        KillIsRegVar = -1
        UpgradeToo = -1
        CopyDataFrom = -1

        If hardcoded = 0 Then
            Name = "Default Troops"
            SymbolFileName = "default/sftype/sfsymbol.png"
            SymbolOverrule = False
            SymbolGroup = 0
            SymbolWeight = 1

            Theater = 0
            UnitGroup = 0
            MoveType = 0
            BackBench = False
            For i = 0 To 99
                PeopleGroup(i) = True
                AttackPower(i) = 10
                AttackPowerDef(i) = 10
                AttackArt(i) = 0
                FavTarget(i) = 10
                FavArtTarget(i) = 10
            Next

            MoveRedux = 0
            ReadinessLoss = 10
            Weight = 1
            CarryCap = 0
            AirCarrierCap = 0
            Cap = 1
            RailCap = 0
            CanDoParadrop = False

            DefPower = 10
            FavTargetTries = 5
            Initiative = 10
            InitiativeDef = 10
            Attacks = 1
            MaxAttacked = 4
            Frontage = 1
            KillPercent = 30
            RetreatPercent = 20
            KilltoRetreatChance = 0
            RdnLossPerAttack = 2
            ArtRange = 0
            AARange = 0
            AntiStrucPts = 0
            PowerPts = 10
            EntrenchPower = 10
            ReconPts = 1
            HidePts = 0
            ZOCPts = 1

            EP = 1
            BlowBridgePts = 0
            SupplyCarry = 1
            BasicSupplyNeed = 1
            StaffPts = 0
            StaffCombatMod = 0
            StaffMoraleMod = 0
        End If
    End Sub

    ''' <summary>
    ''' Releases the bitmaps named by the sprite IDs, so it expects LoadSprites to have run.
    ''' </summary>
    Public Sub Kill()
        Dim i As Integer
        BitmapStore.RemoveBitmapNr(SymbolSpriteID)
        If ExtraCounter > -1 Then
            For i = 0 To ExtraCounter
                BitmapStore.RemoveBitmapNr(ExtraSymbolSpriteID(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads the counter symbol and every extra symbol, taking new IDs on each call.
    ''' </summary>
    Public Sub LoadSprites()
        Dim i As Integer
        SymbolSpriteID = BitmapStore.AddFile(SymbolFileName, False)
        If ExtraCounter > -1 Then
            If ExtraSymbolSpriteID.GetUpperBound(0) < ExtraCounter Then ReDim Preserve ExtraSymbolSpriteID(ExtraCounter)
            For i = 0 To ExtraCounter
                ExtraSymbolSpriteID(i) = BitmapStore.AddFile(ExtraSymbolFileName(i), False)
            Next
        End If
    End Sub
End Class
