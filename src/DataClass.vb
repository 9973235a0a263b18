Option Strict On

Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Holds the whole scenario and game state as pairs of a counter and an array. The counter is the
''' highest used index, and -1 means the list is empty. Add methods grow an array by one slot with
''' ReDim Preserve. Remove methods first clear references to the removed index through a matching
''' Change...Nr(nr, -1) call. They then slide later entries down one place, renumbering references
''' from i + 1 to i, and shrink the array. When a list empties, the array keeps one slot, so only
''' the counter tells how many entries are live.
''' </summary>
<Serializable()> Public Class DataClass ' This is the main Class as it contains all information altered in the the game and is saved often
    Implements ISerializable


    ''' <summary>
    ''' Builds a blank scenario. twidth and theight are the highest x and y hex indices, not counts.
    ''' The default of 25 therefore gives a 26 by 26 grid of 676 hexes. Fixed tables are filled
    ''' first: two landscape types, one road type, regime 0, one people type, one river type and one
    ''' bridge. Lists that start empty get counters of -1. Name tables, rules and graphics are set
    ''' up last, once every counter and object they walk over is in place.
    ''' </summary>
    Public Sub New(Optional ByVal twidth As Integer = 25, Optional ByVal theight As Integer = 25)

        'Get New Name
        Name = "New Scenario"
        Description = "This is a blank scenario."

        Round = 0
        ' Turn is set to -1 again further down, so a new scenario ends up with Turn at -1, not 0.
        Turn = 0
        ' CONSTVERSION is 110. GetObjectData stamps it into Version again on each save.
        Version = CONSTVERSION


        'Add Possible Landscapes
        LandscapeTypeCounter = 1
        ' A ReDim with upper bound 1 gives two slots, indices 0 and 1, matching the counter of 1
        ' set just above.
        ReDim LandscapeTypeObj(LandscapeTypeCounter)

        LandscapeTypeObj(0) = New LandscapeTypeClass(0)
        LandscapeTypeObj(1) = New LandscapeTypeClass(1)

        'Set Hex Values
        Me.MapWidth = twidth
        Me.MapHeight = theight
        Dim i As Integer
        Dim j As Integer
        ' Both bounds are inclusive. Every cell from (0,0) to (MapWidth, MapHeight) gets its own
        ' HexClass, so the many loops that run over 0 To MapWidth and 0 To MapHeight never meet
        ' Nothing.
        ReDim HexObj(Me.MapWidth, Me.MapHeight)
        For i = 0 To Me.MapWidth
            For j = 0 To Me.MapHeight
                HexObj(i, j) = New HexClass(0, 0)
            Next j
        Next i

        'Add First Road Type
        RoadTypeCounter = 0
        ' No ReDim is needed here. The field initialiser gives RoadTypeObj a single slot, index 0,
        ' which is exactly the slot a counter of 0 names. RegimeObj, PeopleObj, RiverTypeObj and
        ' BridgeObj below rely on their one-slot initialisers in the same way.
        RoadTypeObj(0) = New RoadTypeClass(0)

        'Add First Regime (ZB Nr 0 is the masterfile)
        RegimeCounter = 0
        ' AddRegime passes the new regime's own index as the second argument and ResearchCounter
        ' as the third. For the first regime both are 0 here. The map bounds are handed over so
        ' the regime is built for the same grid size as HexObj.
        RegimeObj(0) = New RegimeClass(0, 0, 0, Me.MapWidth, Me.MapHeight) 'x,y in regimereconshrowdmap number range
        ' Only hex (0,0) is assigned to regime 0 here. The other hexes keep whatever Regime value
        ' HexClass gives them.
        HexObj(0, 0).Regime = 0

        'No Units Yet
        UnitCounter = -1
        ' An empty list is marked by a counter of -1 while its array still has the one slot from
        ' its initialiser. Code must loop up to the counter, never up to the array's upper bound.
        SFCounter = -1

        SFTypeCounter = -1
        LocTypeCounter = -1
        LocCounter = -1

        ItemTypeCounter = -1

        'One Peopletype A Neutral
        PeopleCounter = 0
        PeopleObj(0) = New PeopleClass(0)

        ActionCardCounter = -1
        ' The card list starts empty, so its single slot is cleared rather than filled with a card
        ' object.
        ActionCardObj(0) = Nothing

        'Add First River Type
        RiverTypeCounter = 0
        RiverTypeObj(0) = New RiverTypeClass(0)

        'Add Bridge
        BridgeObj(0) = New BridgeClass(0)
        'Get Game Slot Names

        For i = 0 To 499
            ' The slot arrays have upper bound LocTypeGroup1 - 1, which is 499, so this loop
            ' reaches all 500 entries. The Slotcounter constant holds the same 499.
            GameSlot(i) = -1
            GameSlotName(i) = "Empty"
            RegimeSlotName(i) = "Empty"
        Next i

        'No Research Yet
        ResearchCounter = -1

        'No Events Yet
        EventCounter = -1

        EventPicCounter = -1


        'No Winning Regime
        Winner = -1
        ' VPWin starts at -1, the same marker used by Winner for having no value.
        VPWin = -1

        ASOn = True
        ' These three multipliers start at 1. GetObjectData writes each of them as a Single, and
        ' the loading constructor reads each back with GetSingle.
        ResCostMod = 1
        SupplyMultiplier = 1
        PPMultiplier = 1
        AutoCombat = True

        'Alternate Round Flag
        AlternateRound = -1

        'No Turn Number  now!
        Turn = -1

        'Set Default Variants
        For i = 0 To 9
            ' All ten Variants entries, indices 0 to 9, start at -1.
            Variants(i) = -1
        Next i

        ' MoveTypePenalty and UnitTypePenalty have upper bound LandscapeGroup1 - 1, which is 99
        ' and equal to MoveGroup2, so this loop sets every entry. Each entry starts at 100, the
        ' value of LandscapeGroup1.
        For i = 0 To MoveGroup2
            MoveTypePenalty(i) = LandscapeGroup1
            UnitTypePenalty(i) = LandscapeGroup1
        Next i

        ' Designer names start blank. They are saved and read back as plain strings.
        Designer = ""
        Designer2 = ""

        MasterfileReadPeople = False
        MapLoop = False

        'Set Default Temp String Values
        SetDefaultTempStrings()
        ' The name tables, the rules and the event catalogue are filled before LoadGraphics.
        SetDefaultRules()
        SetEventNames()
        ' LoadGraphics must come last. It empties BitmapStore and then loads sprites for each
        ' object array up to its counter, so every object created above has to exist first.
        LoadGraphics()
    End Sub

    ''' <summary>
    ''' Fills the catalogue of event check types and exec types. Each type's number is its array
    ''' index, starting at 1, with index 0 unused. VarCount is the number of parameters the type
    ''' takes, and VarName(n, k) holds the prompt for parameter k, from 1 to VarCount. These tables
    ''' are not written by GetObjectData. Both constructors therefore call this method, so a loaded
    ''' file always gets the catalogue of the code running it.
    ''' </summary>
    Sub SetEventNames()
        'Checks
        CheckTypeNames(1) = "CheckTurn"

        ' CheckTurn above sets no VarCount. It keeps the default 0 of a freshly created array, and
        ' so does CheckRound below.
        CheckTypeNames(2) = "CheckHexOwner"
        CheckTypeVarCount(2) = 2
        ' The second index of CheckTypeVarName runs from 0 to 4. Prompts fill 1 up to VarCount and
        ' index 0 stays empty, so a check can name at most four parameters.
        CheckTypeVarName(2, 1) = "X"
        CheckTypeVarName(2, 2) = "Y"

        CheckTypeNames(3) = "CheckRound"

        CheckTypeNames(4) = "CheckRegimeMorale"
        CheckTypeVarCount(4) = 1
        CheckTypeVarName(4, 1) = "RegimeNr"


        CheckTypeNames(5) = "CheckWinner"
        ' A count of 0 is written here explicitly, giving the same result as leaving the entry at
        ' its default.
        CheckTypeVarCount(5) = 0


        CheckTypeNames(6) = "CheckWar"
        CheckTypeVarCount(6) = 2
        CheckTypeVarName(6, 1) = "RegimeNr in Question"
        CheckTypeVarName(6, 2) = "Relation with RegimeNr"


        CheckTypeNames(7) = "CheckPeace"
        CheckTypeVarCount(7) = 2
        CheckTypeVarName(7, 1) = "RegimeNr in Question"
        CheckTypeVarName(7, 2) = "Relation with RegimeNr"

        CheckTypeNames(8) = "CheckUnitsFrom"
        CheckTypeVarCount(8) = 4
        CheckTypeVarName(8, 1) = "AreaSlot"
        CheckTypeVarName(8, 2) = "AreaCode"
        CheckTypeVarName(8, 3) = "RegimeNr"
        CheckTypeVarName(8, 4) = "Not From PeopleNr"

        CheckTypeNames(9) = "CheckOtherPeopleProductionPower"
        CheckTypeVarCount(9) = 1
        CheckTypeVarName(9, 1) = "RegimeNr"

        CheckTypeNames(10) = "CheckRandomPercent"
        CheckTypeVarCount(10) = 0

        CheckTypeNames(11) = "CheckLandscapeType"
        CheckTypeVarCount(11) = 2
        CheckTypeVarName(11, 1) = "X"
        CheckTypeVarName(11, 2) = "Y"


        CheckTypeNames(12) = "CheckLandscapeSprite"
        CheckTypeVarCount(12) = 2
        CheckTypeVarName(12, 1) = "X"
        CheckTypeVarName(12, 2) = "Y"

        CheckTypeNames(13) = "CheckSlot"
        CheckTypeVarCount(13) = 3
        CheckTypeVarName(13, 1) = "X"
        CheckTypeVarName(13, 2) = "Y"
        CheckTypeVarName(13, 3) = "Slot#"

        CheckTypeNames(14) = "CheckMapWidth"
        CheckTypeVarCount(14) = 0

        CheckTypeNames(15) = "CheckMapHeight"
        CheckTypeVarCount(15) = 0

        CheckTypeNames(16) = "CheckYear"
        CheckTypeVarCount(16) = 0

        CheckTypeNames(17) = "CheckMonth"
        CheckTypeVarCount(17) = 0

        CheckTypeNames(18) = "CheckDay"
        CheckTypeVarCount(18) = 0

        CheckTypeNames(19) = "CheckIfAI"
        CheckTypeVarCount(19) = 1
        CheckTypeVarName(19, 1) = "Regime#"

        CheckTypeNames(20) = "CheckPolPts"
        CheckTypeVarCount(20) = 1
        CheckTypeVarName(20, 1) = "Regime#"

        CheckTypeNames(21) = "CheckVP"
        CheckTypeVarCount(21) = 1
        CheckTypeVarName(21, 1) = "Regime#"

        CheckTypeNames(22) = "CheckDifferenceInDays"
        CheckTypeVarCount(22) = 3
        CheckTypeVarName(22, 1) = "Year"
        CheckTypeVarName(22, 2) = "Month"
        CheckTypeVarName(22, 3) = "Day"

        CheckTypeNames(23) = "CheckSupplyNeeded"
        CheckTypeVarCount(23) = 1
        CheckTypeVarName(23, 1) = "Regime"


        CheckTypeNames(24) = "CheckHQFor"
        CheckTypeVarCount(24) = 2
        CheckTypeVarName(24, 1) = "X"
        CheckTypeVarName(24, 2) = "Y"

        CheckTypeNames(25) = "CheckSpecificPplProd"
        CheckTypeVarCount(25) = 2
        CheckTypeVarName(25, 1) = "Regime Owner"
        CheckTypeVarName(25, 2) = "People"

        CheckTypeNames(26) = "CheckLocType"
        CheckTypeVarCount(26) = 3
        CheckTypeVarName(26, 1) = "Regime Owner"
        CheckTypeVarName(26, 2) = "LocType Nr"
        CheckTypeVarName(26, 3) = "Points Worth (modded by str.damage)"

        CheckTypeNames(27) = "CheckActionCard"
        CheckTypeVarCount(27) = 2
        CheckTypeVarName(27, 1) = "Regime Owner"
        CheckTypeVarName(27, 2) = "Card Nr"

        CheckTypeNames(28) = "CheckDipBlock"
        CheckTypeVarCount(28) = 1
        CheckTypeVarName(28, 1) = "Regime#"

        CheckTypeNames(29) = "CheckSleep"
        CheckTypeVarCount(29) = 1
        CheckTypeVarName(29, 1) = "Regime#"

        CheckTypeNames(30) = "CheckHistoricActionCard"
        CheckTypeVarCount(30) = 2
        CheckTypeVarName(30, 1) = "Regime Owner"
        CheckTypeVarName(30, 2) = "Card Nr"

        CheckTypeNames(31) = "CheckSFTypeInArea"
        CheckTypeVarCount(31) = 4
        CheckTypeVarName(31, 1) = "AreaSlot"
        CheckTypeVarName(31, 2) = "AreaCode"
        CheckTypeVarName(31, 3) = "SFType"
        CheckTypeVarName(31, 4) = "Regime"


        CheckTypeNames(32) = "CheckPowerPointsInArea"
        CheckTypeVarCount(32) = 3
        CheckTypeVarName(32, 1) = "AreaSlot"
        CheckTypeVarName(32, 2) = "AreaCode"
        CheckTypeVarName(32, 3) = "Regime"

        CheckTypeNames(33) = "CheckSFTypeInXY"
        CheckTypeVarCount(33) = 4
        CheckTypeVarName(33, 1) = "X"
        CheckTypeVarName(33, 2) = "Y"
        CheckTypeVarName(33, 3) = "SFType (-1=all)"
        CheckTypeVarName(33, 4) = "Regime"


        CheckTypeNames(34) = "CheckRegimeKills"
        CheckTypeVarCount(34) = 4
        CheckTypeVarName(34, 1) = "Regime"
        CheckTypeVarName(34, 2) = "SFType (-1=all)"
        CheckTypeVarName(34, 3) = "Round (-1=all rounds)"
        CheckTypeVarName(34, 4) = "Report 0=qty, 1=power pts"

        CheckTypeNames(35) = "CheckRegimeLosses"
        CheckTypeVarCount(35) = 4
        CheckTypeVarName(35, 1) = "Regime"
        CheckTypeVarName(35, 2) = "SFType (-1=all)"
        CheckTypeVarName(35, 3) = "Round (-1=all rounds)"
        CheckTypeVarName(35, 4) = "Report 0=qty, 1=power pts"


        CheckTypeNames(36) = "CheckRegimeProduction"
        CheckTypeVarCount(36) = 4
        CheckTypeVarName(36, 1) = "Regime"
        CheckTypeVarName(36, 2) = "SFType (-1=all)"
        CheckTypeVarName(36, 3) = "Round (-1=all rounds)"
        CheckTypeVarName(36, 4) = "Report 0=qty, 1=power pts"

        CheckTypeNames(37) = "CheckRegimeCount"
        CheckTypeVarCount(37) = 0

        CheckTypeNames(38) = "CheckIfNeighbour"
        CheckTypeVarCount(38) = 4
        CheckTypeVarName(38, 1) = "X"
        CheckTypeVarName(38, 2) = "Y"
        CheckTypeVarName(38, 3) = "X2"
        CheckTypeVarName(38, 4) = "Y2"

        CheckTypeNames(39) = "CheckDistance"
        CheckTypeVarCount(39) = 4
        CheckTypeVarName(39, 1) = "X"
        CheckTypeVarName(39, 2) = "Y"
        CheckTypeVarName(39, 3) = "X2"
        CheckTypeVarName(39, 4) = "Y2"

        CheckTypeNames(40) = "CheckSFTypeGroupInXY"
        CheckTypeVarCount(40) = 4
        CheckTypeVarName(40, 1) = "X"
        CheckTypeVarName(40, 2) = "Y"
        CheckTypeVarName(40, 3) = "SFType Group (-1=all)"
        CheckTypeVarName(40, 4) = "Regime"

        CheckTypeNames(41) = "CheckResearch"
        CheckTypeVarCount(41) = 2
        CheckTypeVarName(41, 1) = "Regime"
        CheckTypeVarName(41, 2) = "Research"


        ' CheckTypeCount equals the highest check number set above. Numbering starts at 1, so 41
        ' is both the last index and the number of checks.
        CheckTypeCount = 41

        'Execs
        ExecTypeNames(1) = "ExecGiveRegimePP"
        ' Exec types use the same layout as checks: a name, a parameter count and parameter
        ' prompts numbered from 1, kept in parallel arrays.
        ExecTypeVarCount(1) = 2
        ExecTypeVarName(1, 1) = "RegimeNr"
        ExecTypeVarName(1, 2) = "PP"

        ExecTypeNames(2) = "OldStyleMessage"
        ExecTypeVarCount(2) = 4
        ExecTypeVarName(2, 1) = "Regime1"
        ExecTypeVarName(2, 2) = "Regime2"
        ExecTypeVarName(2, 3) = "BackPic#"
        ExecTypeVarName(2, 4) = "FrontPic#"
        ' ExecTypeString gets a non-zero value, 1 or 2, only for some exec types. All others keep
        ' the default 0.
        ExecTypeString(2) = 1

        ExecTypeNames(3) = "ExecChangeDip"
        ExecTypeVarCount(3) = 2
        ExecTypeVarName(3, 1) = "RegimeNr1"
        ExecTypeVarName(3, 2) = "RegimeNr2"

        ExecTypeNames(4) = "ExecSetWinner"
        ExecTypeVarCount(4) = 1
        ExecTypeVarName(4, 1) = "RegimeNr"

        ExecTypeNames(5) = "ExecAddRegimeMorale"
        ExecTypeVarCount(5) = 2
        ExecTypeVarName(5, 1) = "RegimeNr"
        ExecTypeVarName(5, 2) = "Mutation +/- pts"

        ExecTypeNames(6) = "ExecAddUnit"
        ExecTypeVarCount(6) = 4
        ExecTypeVarName(6, 1) = "UnitPreDef#"
        ExecTypeVarName(6, 2) = "X"
        ExecTypeVarName(6, 3) = "Y"
        ExecTypeVarName(6, 4) = "Regime#"
        ExecTypeString(6) = 2


        ExecTypeNames(7) = "ExecLoad"
        ' ExecLoad sets ExecTypeString but no parameter count, so it keeps 0 parameters.
        ExecTypeString(7) = 2

        ExecTypeNames(8) = "ExecSetSleep"
        ExecTypeVarCount(8) = 2
        ExecTypeVarName(8, 1) = "Regime#"
        ExecTypeVarName(8, 2) = "Sleep=1, Awake=0"

        ExecTypeNames(9) = "ExecJoinRegime"
        ExecTypeVarCount(9) = 3
        ExecTypeVarName(9, 1) = "Losing Regime#"
        ExecTypeVarName(9, 2) = "Added to Regime#"
        ExecTypeVarName(9, 3) = "Including Units 1=yes,0=no"

        ExecTypeNames(10) = "ExecChangePeopleProdMod"
        ExecTypeVarCount(10) = 3
        ExecTypeVarName(10, 1) = "People#"
        ExecTypeVarName(10, 2) = "PeopleGroupOwner#"
        ExecTypeVarName(10, 3) = "New Prod Mod in %"

        ExecTypeNames(11) = "ExecMessage"
        ExecTypeVarCount(11) = 4
        ExecTypeVarName(11, 1) = "Regime1"
        ExecTypeVarName(11, 2) = "Regime2"
        ExecTypeVarName(11, 3) = "Overwrite scndesc >0=yes"
        ExecTypeVarName(11, 4) = "Event Pic Nr (-1=none)"
        ExecTypeString(11) = 1

        ExecTypeNames(12) = "BlockEvent"
        ExecTypeVarCount(12) = 0


        ExecTypeNames(13) = "ExecChangeRegimeName"
        ExecTypeVarCount(13) = 1
        ExecTypeVarName(13, 1) = "Regime#"
        ExecTypeString(13) = 2


        ExecTypeNames(14) = "ExecJoinArea"
        ExecTypeVarCount(14) = 4
        ExecTypeVarName(14, 1) = "Areaslot# (0-9)"
        ExecTypeVarName(14, 2) = "Areacode"
        ExecTypeVarName(14, 3) = "To Regime#"
        ExecTypeVarName(14, 4) = "Units flee too areacode (-1=destr,-2=keephex)"

        ExecTypeNames(15) = "ExecDisbandUnits"
        ExecTypeVarCount(15) = 2
        ExecTypeVarName(15, 1) = "Regime#"
        ExecTypeVarName(15, 2) = "People#"

        ExecTypeNames(16) = "ExecChangeDipBlock"
        ExecTypeVarCount(16) = 1
        ExecTypeVarName(16, 1) = "Regime#"


        ExecTypeNames(17) = "ExecDoStructuralDamage"
        ExecTypeVarCount(17) = 3
        ExecTypeVarName(17, 1) = "x"
        ExecTypeVarName(17, 2) = "y"
        ExecTypeVarName(17, 3) = "damage pts"

        ExecTypeNames(18) = "ExecSetLandscape"
        ExecTypeVarCount(18) = 3
        ExecTypeVarName(18, 1) = "X"
        ExecTypeVarName(18, 2) = "Y"
        ExecTypeVarName(18, 3) = "New LT#"

        ExecTypeNames(19) = "ExecSetSprite"
        ExecTypeVarCount(19) = 3
        ExecTypeVarName(19, 1) = "X"
        ExecTypeVarName(19, 2) = "Y"
        ExecTypeVarName(19, 3) = "New Sprite#"

        ExecTypeNames(20) = "ExecSetSlot"
        ExecTypeVarCount(20) = 4
        ExecTypeVarName(20, 1) = "X"
        ExecTypeVarName(20, 2) = "Y"
        ExecTypeVarName(20, 3) = "AreaSlot"
        ExecTypeVarName(20, 4) = "AreaCode"

        ExecTypeNames(21) = "ExecChangePeopleCombatMod"
        ExecTypeVarCount(21) = 3
        ExecTypeVarName(21, 1) = "People#"
        ExecTypeVarName(21, 2) = "PeopleGroupOwner#"
        ExecTypeVarName(21, 3) = "New Combat Mod in %"

        ExecTypeNames(22) = "ExecMoveTypeModifier"
        ExecTypeVarCount(22) = 2
        ExecTypeVarName(22, 1) = "MoveType#"
        ExecTypeVarName(22, 2) = "Percentage of normal movecost (100%=normal)"

        ExecTypeNames(23) = "ExecUnitTypeModifier"
        ExecTypeVarCount(23) = 2
        ExecTypeVarName(23, 1) = "UnitType#"
        ExecTypeVarName(23, 2) = "Percentage of normal combat att/def (100%=normal)"

        ExecTypeNames(24) = "ExecWheaterColor"
        ExecTypeVarCount(24) = 3
        ExecTypeVarName(24, 1) = "Red Component (0=no change, 255=full)"
        ExecTypeVarName(24, 2) = "Green Component (0=no change, 255=full)"
        ExecTypeVarName(24, 3) = "Blue Component (0=no change, 255=full)"

        ExecTypeNames(25) = "ExecChangeRiver"
        ExecTypeVarCount(25) = 4
        ExecTypeVarName(25, 1) = "X"
        ExecTypeVarName(25, 2) = "Y"
        ExecTypeVarName(25, 3) = "From River #"
        ExecTypeVarName(25, 4) = "Too River #"

        ExecTypeNames(26) = "ExecChangeRoad"
        ExecTypeVarCount(26) = 4
        ExecTypeVarName(26, 1) = "X"
        ExecTypeVarName(26, 2) = "Y"
        ExecTypeVarName(26, 3) = "From Road #"
        ExecTypeVarName(26, 4) = "Too Road #"

        ExecTypeNames(27) = "ExecChangeBridge"
        ExecTypeVarCount(27) = 4
        ExecTypeVarName(27, 1) = "X"
        ExecTypeVarName(27, 2) = "Y"
        ExecTypeVarName(27, 3) = "Direction = 0(North),1,2,3,4,5(NorthWest)"
        ExecTypeVarName(27, 4) = "-1=no bridge, >=0 = bridge"


        ExecTypeNames(28) = "ExecChangeAIVP"
        ExecTypeVarCount(28) = 4
        ExecTypeVarName(28, 1) = "X"
        ExecTypeVarName(28, 2) = "Y"
        ExecTypeVarName(28, 3) = "Regime Nr#"
        ExecTypeVarName(28, 4) = "AIVP amount. 0(none) - 999"

        ExecTypeNames(29) = "ExecChangeLocationType"
        ExecTypeVarCount(29) = 4
        ExecTypeVarName(29, 1) = "X"
        ExecTypeVarName(29, 2) = "Y"
        ExecTypeVarName(29, 3) = "Loctype (-1=remove any location)"
        ExecTypeVarName(29, 4) = "People #"
        ExecTypeString(29) = 2

        ExecTypeNames(30) = "ExecGiveSupply"
        ExecTypeVarCount(30) = 3
        ExecTypeVarName(30, 1) = "X "
        ExecTypeVarName(30, 2) = "Y"
        ExecTypeVarName(30, 3) = "Supply Points to the top hq of the closest hq to x,y"

        ExecTypeNames(31) = "ExecSetRuleVar"
        ExecTypeVarCount(31) = 3
        ExecTypeVarName(31, 1) = "Rulevar # "
        ExecTypeVarName(31, 2) = "New Value"
        ExecTypeVarName(31, 3) = "Behind comma... 0=no action.. >0=divide new value by 100 to set a decimal."

        ExecTypeNames(32) = "ExecChangePeople"
        ExecTypeVarCount(32) = 3
        ExecTypeVarName(32, 1) = "X"
        ExecTypeVarName(32, 2) = "Y"
        ExecTypeVarName(32, 3) = "Changes the people at location x,y"

        ExecTypeNames(33) = "ExecGiveReinforcement"
        ExecTypeVarCount(33) = 4
        ExecTypeVarName(33, 1) = "X"
        ExecTypeVarName(33, 2) = "Y"
        ExecTypeVarName(33, 3) = "Predef# to use"
        ExecTypeVarName(33, 4) = "Multiplier"

        ExecTypeNames(34) = "ExecGiveActionCard"
        ExecTypeVarCount(34) = 2
        ExecTypeVarName(34, 1) = "Card Nr"
        ExecTypeVarName(34, 2) = "Regime Nr"

        ExecTypeNames(35) = "ExecReduceReadiness"
        ExecTypeVarCount(35) = 4
        ExecTypeVarName(35, 1) = "Regime Nr"
        ExecTypeVarName(35, 2) = "People Nr (-1=all)"
        ExecTypeVarName(35, 3) = "%rdn loss"
        ExecTypeVarName(35, 4) = "%chance per unit"

        ExecTypeNames(36) = "ExecAddHistoryActionCard"
        ExecTypeVarCount(36) = 2
        ExecTypeVarName(36, 1) = "Card Nr"
        ExecTypeVarName(36, 2) = "Regime Nr"

        ExecTypeNames(37) = "ExecRemoveHistoryActionCard"
        ExecTypeVarCount(37) = 2
        ExecTypeVarName(37, 1) = "Card Nr"
        ExecTypeVarName(37, 2) = "Regime Nr"

        ' Exec 38 is still filled in although it is labelled obsolete. Execs are identified by
        ' their index, so keeping the entry leaves 39 onward at their numbers.
        ExecTypeNames(38) = "-Obsolete-"
        ExecTypeVarCount(38) = 4
        ExecTypeVarName(38, 1) = "Regime Nr"
        ExecTypeVarName(38, 2) = "People Nr (-1=all)"
        ExecTypeVarName(38, 3) = "% morale loss"
        ExecTypeVarName(38, 4) = "%chance per unit"

        ExecTypeNames(39) = "ExecLTReduceReadiness"
        ExecTypeVarCount(39) = 4
        ExecTypeVarName(39, 1) = "Regime Nr"
        ExecTypeVarName(39, 2) = "People Nr (-1=all)"
        ExecTypeVarName(39, 3) = "%rdn loss"
        ExecTypeVarName(39, 4) = "LandscapeType Nr"

        ExecTypeNames(40) = "ExecLTReduceMorale"
        ExecTypeVarCount(40) = 4
        ExecTypeVarName(40, 1) = "Regime Nr"
        ExecTypeVarName(40, 2) = "People Nr (-1=all)"
        ExecTypeVarName(40, 3) = "%mor loss"
        ExecTypeVarName(40, 4) = "LandscapeType Nr"

        ExecTypeNames(41) = "ExecSetItemCost"
        ExecTypeVarCount(41) = 2
        ExecTypeVarName(41, 1) = "ItemType Nr"
        ExecTypeVarName(41, 2) = "Set Prod Cost"

        ExecTypeNames(42) = "ExecSetBaseMorale"
        ExecTypeVarCount(42) = 2
        ExecTypeVarName(42, 1) = "Regnr"
        ExecTypeVarName(42, 2) = "Basemorale"

        ExecTypeNames(43) = "ExecChangeVP"
        ExecTypeVarCount(43) = 3
        ExecTypeVarName(43, 1) = "X"
        ExecTypeVarName(43, 2) = "Y"
        ExecTypeVarName(43, 3) = "new VP amount. 0(none) - 999"

        ExecTypeNames(44) = "ExecRemoveActionCard"
        ExecTypeVarCount(44) = 2
        ExecTypeVarName(44, 1) = "Card Nr"
        ExecTypeVarName(44, 2) = "Regime Nr"

        ExecTypeNames(45) = "ExecAIConservative"
        ExecTypeVarCount(45) = 2
        ExecTypeVarName(45, 1) = "Regime Nr"
        ExecTypeVarName(45, 2) = "Convervative.. 100% = normal >100% more defensive. <100 >more aggressive"

        ExecTypeNames(46) = "ExecPlayActionCard"
        ExecTypeVarCount(46) = 2
        ExecTypeVarName(46, 1) = "Regime Nr"
        ExecTypeVarName(46, 2) = "Action Card Nr"

        ExecTypeNames(47) = "ExecExecuteEvent"
        ExecTypeVarCount(47) = 1
        ExecTypeVarName(47, 1) = "Event Nr"


        ExecTypeNames(48) = "ExecActionCardName"
        ExecTypeVarCount(48) = 1
        ExecTypeVarName(48, 1) = "Event Nr"
        ExecTypeString(48) = 2

        ExecTypeNames(49) = "ExecActionCardPPCost"
        ExecTypeVarCount(49) = 2
        ExecTypeVarName(49, 1) = "Event Nr"
        ExecTypeVarName(49, 2) = "PPCost"

        ExecTypeNames(50) = "ExecReplaceLandscapeSprite"
        ExecTypeVarCount(50) = 1
        ExecTypeVarName(50, 1) = "Landscape nr"
        ExecTypeString(50) = 2

        ExecTypeNames(51) = "ExecDisableItemType"
        ExecTypeVarCount(51) = 1
        ExecTypeVarName(51, 1) = "ItemtypeGroup nr"

        ExecTypeNames(52) = "ExecMutateSFType"
        ExecTypeVarCount(52) = 4
        ExecTypeVarName(52, 1) = "AreaSlot"
        ExecTypeVarName(52, 2) = "AreaCode"
        ExecTypeVarName(52, 3) = "From Sftype#"
        ExecTypeVarName(52, 4) = "Too Sftype# (-1=remove)"

        ExecTypeNames(53) = "ExecSingleMutateSFType"
        ExecTypeVarCount(53) = 4
        ExecTypeVarName(53, 1) = "AreaSlot"
        ExecTypeVarName(53, 2) = "AreaCode"
        ExecTypeVarName(53, 3) = "From Sftype#"
        ExecTypeVarName(53, 4) = "Too Sftype# (-1=remove)"


        ExecTypeNames(54) = "ExecSingleMutateSFTypeXY"
        ExecTypeVarCount(54) = 4
        ExecTypeVarName(54, 1) = "X"
        ExecTypeVarName(54, 2) = "Y"
        ExecTypeVarName(54, 3) = "From Sftype#"
        ExecTypeVarName(54, 4) = "Too Sftype# (-1=remove)"

        ExecTypeNames(55) = "ExecAntiSupplyRangeMod"
        ExecTypeVarCount(55) = 2
        ExecTypeVarName(55, 1) = "MoveType#"
        ExecTypeVarName(55, 2) = "Percentage of current AP (100%=normal)"

        ExecTypeNames(56) = "ExecChangePeopleCombatModVS"
        ExecTypeVarCount(56) = 3
        ExecTypeVarName(56, 1) = "People#"
        ExecTypeVarName(56, 2) = "Versus PeopleGroupOwner#"
        ExecTypeVarName(56, 3) = "New Combat Mod in %"

        ExecTypeNames(57) = "ExecRemoveTroops"
        ExecTypeVarCount(57) = 4
        ExecTypeVarName(57, 1) = "X"
        ExecTypeVarName(57, 2) = "Y"
        ExecTypeVarName(57, 3) = "SFType group"
        ExecTypeVarName(57, 4) = "Percentage to remove"

        ExecTypeNames(58) = "ExecRemoveTroopsByPeople"
        ExecTypeVarCount(58) = 4
        ExecTypeVarName(58, 1) = "X"
        ExecTypeVarName(58, 2) = "Y"
        ExecTypeVarName(58, 3) = "specific people #"
        ExecTypeVarName(58, 4) = "Percentage to remove"

        ExecTypeNames(59) = "ExecRemoveTroopsByLowMorale"
        ExecTypeVarCount(59) = 4
        ExecTypeVarName(59, 1) = "X"
        ExecTypeVarName(59, 2) = "Y"
        ExecTypeVarName(59, 3) = "Morale =< then"
        ExecTypeVarName(59, 4) = "Percentage to remove"

        ExecTypeNames(60) = "ExecSetLabel"
        ExecTypeVarCount(60) = 4
        ExecTypeVarName(60, 1) = "X (tempvar999>0 overwrites datastring)"
        ExecTypeVarName(60, 2) = "Y"
        ExecTypeVarName(60, 3) = "Type (0-10)"
        ExecTypeVarName(60, 4) = "Slot (1-2)"
        ExecTypeString(60) = 2

        ExecTypeNames(61) = "ExecReadinessLossByArea"
        ExecTypeVarCount(61) = 4
        ExecTypeVarName(61, 1) = "Areaslot"
        ExecTypeVarName(61, 2) = "Value of slot"
        ExecTypeVarName(61, 3) = "Readiness loss"
        ExecTypeVarName(61, 4) = "Chance to lose this (x%)"

        ExecTypeNames(62) = "ExecOffensiveMod"
        ExecTypeVarCount(62) = 4
        ExecTypeVarName(62, 1) = "X"
        ExecTypeVarName(62, 2) = "Y"
        ExecTypeVarName(62, 3) = "SfTypeGroup# (-1=all)"
        ExecTypeVarName(62, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"

        ExecTypeNames(63) = "ExecDefensiveMod"
        ExecTypeVarCount(63) = 4
        ExecTypeVarName(63, 1) = "X"
        ExecTypeVarName(63, 2) = "Y"
        ExecTypeVarName(63, 3) = "SfTypeGroup# (-1=all)"
        ExecTypeVarName(63, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"

        ExecTypeNames(64) = "ExecOffensiveModByPeople"
        ExecTypeVarCount(64) = 4
        ExecTypeVarName(64, 1) = "X"
        ExecTypeVarName(64, 2) = "Y"
        ExecTypeVarName(64, 3) = "People# (-1=all)"
        ExecTypeVarName(64, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"

        ExecTypeNames(65) = "ExecDefensiveModByPeople"
        ExecTypeVarCount(65) = 4
        ExecTypeVarName(65, 1) = "X"
        ExecTypeVarName(65, 2) = "Y"
        ExecTypeVarName(65, 3) = "People# (-1=all)"
        ExecTypeVarName(65, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"


        ExecTypeNames(66) = "ExecOffensiveModByRegime"
        ExecTypeVarCount(66) = 4
        ExecTypeVarName(66, 1) = "Regime # (-1=all)"
        ExecTypeVarName(66, 2) = "People # (-1=all)"
        ExecTypeVarName(66, 3) = "SfTypeGroup# (-1=all)"
        ExecTypeVarName(66, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"

        ExecTypeNames(67) = "ExecDefensiveModByRegime"
        ExecTypeVarCount(67) = 4
        ExecTypeVarName(67, 1) = "Regime # (-1=all)"
        ExecTypeVarName(67, 2) = "People # (-1=all)"
        ExecTypeVarName(67, 3) = "SfTypeGroup# (-1=all)"
        ExecTypeVarName(67, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"

        ExecTypeNames(68) = "ExecSetResearch"
        ExecTypeVarCount(68) = 3
        ExecTypeVarName(68, 1) = "Regime # "
        ExecTypeVarName(68, 2) = "Research #"
        ExecTypeVarName(68, 3) = "Value (0=no, 1=yes)"

        ExecTypeNames(68) = "ExecSetResearch"
        ExecTypeVarCount(68) = 3
        ExecTypeVarName(68, 1) = "Regime # "
        ExecTypeVarName(68, 2) = "Research #"
        ExecTypeVarName(68, 3) = "Value (0=no, 1=yes)"

        ExecTypeNames(69) = "ExecLoad_UnitTransfer"
        ExecTypeVarCount(69) = 3
        ExecTypeVarName(69, 1) = "Regime # "
        ExecTypeVarName(69, 2) = "AreaSlot #"
        ExecTypeVarName(69, 3) = "Max Per Hex"

        ExecTypeNames(70) = "ExecLoad_ResearchTransfer"
        ExecTypeVarCount(70) = 1
        ExecTypeVarName(70, 1) = "Regime # "

        ExecTypeNames(71) = "ExecLocTypeBuildable"
        ExecTypeVarCount(71) = 2
        ExecTypeVarName(71, 1) = "Loctype # "
        ExecTypeVarName(71, 2) = "0=not buildable, 1=buildable "

        ExecTypeNames(72) = "ExecAreaSpreadOut"
        ExecTypeVarCount(72) = 2
        ExecTypeVarName(72, 1) = "AreaSlot # "
        ExecTypeVarName(72, 2) = "Divideby "

        ExecTypeNames(73) = "ExecSetLoctypeDestruct"
        ExecTypeVarCount(73) = 3
        ExecTypeVarName(73, 1) = "LocType#"
        ExecTypeVarName(73, 2) = "LandscapeType#"
        ExecTypeVarName(73, 3) = "Sprite #"

        ExecTypeNames(74) = "ExecSetResearchCost"
        ExecTypeVarCount(74) = 3
        ExecTypeVarName(74, 1) = "Researchfield#"
        ExecTypeVarName(74, 2) = "peoplegroup# (-1=all)"
        ExecTypeVarName(74, 3) = "cost in pp"

        ExecTypeNames(75) = "ExecSetItemByPeopleGroup"
        ExecTypeVarCount(75) = 3
        ExecTypeVarName(75, 1) = "ItemType#"
        ExecTypeVarName(75, 2) = "peoplegroup# (-1=all)"
        ExecTypeVarName(75, 3) = "1=possible, 0=impossible"


        ExecTypeNames(76) = "ExecCopyActionCard (+Set Name)"
        ExecTypeVarCount(76) = 2
        ExecTypeVarName(76, 1) = "From#"
        ExecTypeVarName(76, 2) = "Too#"
        ExecTypeString(76) = 2

        ExecTypeNames(77) = "ExecSetActionCard (+Set Text)"
        ExecTypeVarCount(77) = 4
        ExecTypeVarName(77, 1) = "Card#"
        ExecTypeVarName(77, 2) = "TempVar0"
        ExecTypeVarName(77, 3) = "TempVar1"
        ExecTypeVarName(77, 4) = "EventPic#"
        ExecTypeString(77) = 2

        ExecTypeNames(78) = "ExecFlagsAsEventPics"
        ExecTypeVarCount(78) = 0

        ExecTypeNames(79) = "ExecGetReconFrom"
        ExecTypeVarCount(79) = 1
        ExecTypeVarName(79, 1) = "From#"


        ' ExecTypeCount equals the highest exec number set above, 79, with index 0 unused.
        ExecTypeCount = 79

    End Sub

    ''' <summary>
    ''' Resets the rule table. With namesonly False, every RuleVar, RuleString and RuleGroup entry
    ''' is blanked and then given its default. With namesonly True, as the loading constructor calls
    ''' it, RuleVar keeps the values read from the file while RuleString and RuleGroup are rebuilt.
    ''' GetObjectData does not save RuleString, so rule names always come from this method.
    ''' </summary>
    Sub SetDefaultRules(Optional ByVal namesonly As Boolean = False)
        'Blank it out
        For i As Integer = 0 To RuleCounter
            ' The loop covers indices 0 to RuleCounter, which is 1000 and matches the upper bound
            ' of RuleVar, RuleString and RuleGroup.
            If namesonly = False Then
                RuleVar(i) = 0
            End If
            RuleString(i) = ""
            ' With namesonly True, RuleGroup keeps its loaded values in this loop. Every RuleGroup
            ' assignment below is unconditional, though, so each named rule still gets its group
            ' from this table.
            If namesonly = False Then
                RuleGroup(i) = 0
            End If
        Next


        'Set those which are not in use anymore.

        RuleString(2) = "OBSOLETE"
        ' Rule 2 is assigned again further down as the rail transfer entry. Those later
        ' assignments are the ones that remain after this method runs.
        If namesonly = False Then RuleVar(2) = 6
        ' Assigning Nothing to an Integer element stores 0, the same group the blanking loop
        ' gives.
        RuleGroup(2) = Nothing

        RuleString(34) = "OBSOLETE"
        If namesonly = False Then RuleVar(34) = 0.25
        RuleGroup(34) = Nothing

        RuleString(39) = "OBSOLETE"
        If namesonly = False Then RuleVar(39) = 5
        RuleGroup(39) = Nothing

        RuleString(45) = "OBSOLETE"
        If namesonly = False Then RuleVar(45) = 0.25
        RuleGroup(45) = Nothing

        RuleString(62) = "OBSOLETE"
        If namesonly = False Then RuleVar(62) = 50
        RuleGroup(62) = Nothing

        RuleString(71) = "OBSOLETE"
        If namesonly = False Then RuleVar(71) = 0.5
        RuleGroup(71) = Nothing

        RuleString(72) = "OBSOLETE"
        If namesonly = False Then RuleVar(72) = 1
        RuleGroup(72) = Nothing

        RuleString(76) = ""
        If namesonly = False Then RuleVar(76) = 100
        RuleGroup(76) = Nothing

        RuleString(6) = "OBSOLETE"
        If namesonly = False Then RuleVar(6) = 0.2
        RuleGroup(6) = Nothing


        RuleString(43) = "OBSOLETE"
        If namesonly = False Then RuleVar(43) = 1
        RuleGroup(43) = Nothing

        'Rulevar 0-99 Moving Group

        RuleString(0) = "Land Transfer Movement Type Nr used"
        ' RuleGroup numbers 1 to 13 sort the rules into the sections marked by the comments in
        ' this method. Obsolete and unnamed entries are left at group 0.
        If namesonly = False Then RuleVar(0) = 2
        RuleGroup(0) = 1

        RuleString(1) = "Sea Tranfer Movement Type Nr used"
        If namesonly = False Then RuleVar(1) = 8
        RuleGroup(1) = 1

        RuleString(2) = "Rail Transfer Movement Type Nr used"
        If namesonly = False Then RuleVar(2) = 2
        RuleGroup(2) = 1

        RuleString(3) = "Supply Action Point Range"
        If namesonly = False Then RuleVar(3) = 250
        RuleGroup(3) = 1

        RuleString(38) = "Use which landscapetype for unit movementtype logo prediction"
        If namesonly = False Then RuleVar(38) = 0
        RuleGroup(38) = 1

        RuleString(78) = "Transfer Action Point Range"
        If namesonly = False Then RuleVar(78) = 1000
        RuleGroup(78) = 1

        RuleString(99) = "Supply Movement Type Nr used"
        If namesonly = False Then RuleVar(99) = 9
        RuleGroup(99) = 1

        RuleString(148) = "Show Big VPs on Mini & Strategic Map (=>x vp)"
        If namesonly = False Then RuleVar(148) = 5
        RuleGroup(148) = 1

        RuleString(149) = "Show small VPs on Mini & Strategic Map (=>x vp)"
        If namesonly = False Then RuleVar(149) = 1
        RuleGroup(149) = 1

        RuleString(302) = "Highlighted hex color white (0) - black(1)"
        If namesonly = False Then RuleVar(302) = 0
        RuleGroup(302) = 1

        RuleString(306) = "Highlighted hex color alpha value (default 0.3 put higher for more color)"
        ' deserialize replaces a loaded value of 0 for rule 306 with 0.3, the same default set
        ' here.
        If namesonly = False Then RuleVar(306) = 0.3
        RuleGroup(306) = 1

        RuleString(312) = "Production can only arrive at HQ in own hex (Hardcore Logistics). 0=off, 1=rule in effect."
        If namesonly = False Then RuleVar(312) = 0
        RuleGroup(312) = 1

        'Rulevar 200-399 zoc/recon Group
        RuleString(8) = "Minimum Recon Pts needed to see anything / Free recon points for owned hex"
        If namesonly = False Then RuleVar(8) = 2
        RuleGroup(8) = 2

        RuleString(9) = "Minimum Zoc Pts needed to capture an enemy hex"
        If namesonly = False Then RuleVar(9) = 4
        RuleGroup(9) = 2

        RuleString(10) = "Minimum Zoc Pts needed to capture a neutral hex"
        If namesonly = False Then RuleVar(10) = 1
        RuleGroup(10) = 2

        RuleString(11) = "Recon Dist 1 Modifier"
        If namesonly = False Then RuleVar(11) = 1
        RuleGroup(11) = 2

        RuleString(12) = "Recon Dist 2 Modifier"
        If namesonly = False Then RuleVar(12) = 0.25
        RuleGroup(12) = 2

        RuleString(13) = "Recon Dist 3 Modifier"
        If namesonly = False Then RuleVar(13) = 0.05
        RuleGroup(13) = 2

        RuleString(14) = "Recon Dist 4 Modifier"
        If namesonly = False Then RuleVar(14) = 0.01
        RuleGroup(14) = 2

        RuleString(21) = "Zoc Dist 1 Modifier"
        If namesonly = False Then RuleVar(21) = 1
        RuleGroup(21) = 2

        RuleString(22) = "Zoc Dist 2 Modifier"
        If namesonly = False Then RuleVar(22) = 0
        RuleGroup(22) = 2

        RuleString(23) = "Zoc Dist 3 Modifier"
        If namesonly = False Then RuleVar(23) = 0
        RuleGroup(23) = 2

        RuleString(24) = "Zoc Dist 4 Modifier"
        If namesonly = False Then RuleVar(24) = 0
        RuleGroup(24) = 2

        RuleString(40) = "X times more ZOC points needed than enemy ZOC pts to capture a hex"
        If namesonly = False Then RuleVar(40) = 4
        RuleGroup(40) = 2

        RuleString(55) = "Minimal Recon Pts needed for partial Info on Unit"
        If namesonly = False Then RuleVar(55) = 30
        RuleGroup(55) = 2

        RuleString(56) = "Recon Pts needed for full Info on Unit"
        If namesonly = False Then RuleVar(56) = 250
        RuleGroup(56) = 2

        RuleString(79) = "Auto Conquer neutral hex start of turn (1=yes)"
        If namesonly = False Then RuleVar(79) = 1
        RuleGroup(79) = 2

        RuleString(307) = "Minimum Power Points needed to capture enemy hex"
        If namesonly = False Then RuleVar(307) = 10
        RuleGroup(307) = 2

        'Rulevar 400-599 Supply Group
        RuleString(33) = "Supply Weight"
        If namesonly = False Then RuleVar(33) = 0.1
        RuleGroup(33) = 3

        RuleString(41) = "Excess Supply at HQ uses MovementType Nr"
        If namesonly = False Then RuleVar(41) = 0
        RuleGroup(41) = 3

        RuleString(51) = "only 75% supply at Action Point distance"
        ' Rules 51, 52 and 53 default to the rising action point distances 100, 150 and 200, in
        ' the order of the 75%, 50% and 25% supply levels their names give.
        If namesonly = False Then RuleVar(51) = 100
        RuleGroup(51) = 3

        RuleString(52) = "only 50% supply at Action Point distance"
        If namesonly = False Then RuleVar(52) = 150
        RuleGroup(52) = 3

        RuleString(53) = "only 25% supply at Action Point distance"
        If namesonly = False Then RuleVar(53) = 200
        RuleGroup(53) = 3

        RuleString(77) = "1 Supply Point Costs X Production Points (for calculation of upgrade cost)"
        If namesonly = False Then RuleVar(77) = 3
        RuleGroup(77) = 3

        RuleString(82) = "ActionPoint penalty for supply from sea to land without port"
        If namesonly = False Then RuleVar(82) = 100
        RuleGroup(82) = 3


        RuleString(303) = "Anti Supply Point Multiplier if on sea hex next to enemy port."
        If namesonly = False Then RuleVar(303) = 20
        RuleGroup(303) = 3

        RuleString(309) = "Enable transfer losses for Anti Supply on land transfers too (0=no, 1=yes)"
        If namesonly = False Then RuleVar(309) = 0
        RuleGroup(309) = 3

        'Rulevar 800-999 Combat Group
        RuleString(7) = "Bridge Structural Pts"
        If namesonly = False Then RuleVar(7) = 500
        RuleGroup(7) = 4

        RuleString(32) = "RoadType your engineers can build. (-1 = no bridge/no road building)"
        If namesonly = False Then RuleVar(32) = 0
        RuleGroup(32) = 4

        RuleString(4) = "Enemy Territory entry extra AP cost"
        If namesonly = False Then RuleVar(4) = 10
        RuleGroup(4) = 4

        RuleString(44) = "Minimum Action Points for navy left if out of supply."
        If namesonly = False Then RuleVar(44) = 30
        RuleGroup(44) = 4

        RuleString(305) = "Bridges cannot be destroyed by combat (see 505 for engineers). 0=no , 1=yes"
        If namesonly = False Then RuleVar(305) = 0
        RuleGroup(305) = 4

        RuleString(308) = "Dont show broken bridges sprites. 0=no show them , 1=yes hide broken bridge"
        If namesonly = False Then RuleVar(308) = 0
        RuleGroup(308) = 4


        'Rulevar 1000-1199 Readiness Group
        RuleString(48) = "Readiness modifier for assigning new HQ"
        If namesonly = False Then RuleVar(48) = 0.5
        RuleGroup(48) = 5

        RuleString(49) = "Readiness modifier for transfer to same HQ unit"
        If namesonly = False Then RuleVar(49) = 0.75
        RuleGroup(49) = 5

        RuleString(50) = "Readiness modifier for transfer outside HQ"
        If namesonly = False Then RuleVar(50) = 0.25
        RuleGroup(50) = 5

        RuleString(59) = "Max Readiness increase compared to before autodrop"
        If namesonly = False Then RuleVar(59) = 30
        RuleGroup(59) = 5

        RuleString(60) = "Minimum readiness allowed"
        If namesonly = False Then RuleVar(60) = 10
        RuleGroup(60) = 5

        RuleString(61) = "Autodrop Readiness  in % , before supply"
        If namesonly = False Then RuleVar(61) = 40
        RuleGroup(61) = 5

        RuleString(131) = "Readiness modifier for strategic transfer"
        If namesonly = False Then RuleVar(131) = 0.5
        RuleGroup(131) = 5

        'RuleVar 1200-1399 Experience Group
        RuleString(36) = "Officer Xp loss with transfers/ getting new troops"
        If namesonly = False Then RuleVar(36) = 0.25
        RuleGroup(36) = 6

        RuleString(42) = "Max turns Engineer Points can be saved up"
        If namesonly = False Then RuleVar(42) = 5
        RuleGroup(42) = 6

        RuleString(63) = "Free XP up to xp point limit"
        If namesonly = False Then RuleVar(63) = 40
        RuleGroup(63) = 6

        RuleString(64) = "Max Free XP a turn"
        If namesonly = False Then RuleVar(64) = 10
        RuleGroup(64) = 6

        RuleString(65) = "Max normal Morale recovery per turn of basemorale value"
        If namesonly = False Then RuleVar(65) = 0.25
        RuleGroup(65) = 6

        RuleString(75) = "XP modifier for staff of combat individual xp at 100% staff level"
        If namesonly = False Then RuleVar(75) = 1
        RuleGroup(75) = 6

        RuleString(80) = "Xp growth modifier. is used as (0.xmod)^X"
        If namesonly = False Then RuleVar(80) = 1.5
        RuleGroup(80) = 6

        RuleString(81) = "Max XP allowed "
        If namesonly = False Then RuleVar(81) = 100
        RuleGroup(81) = 6


        'RuleVar 1400-1599 Production Group
        RuleString(46) = "PP Cost for formation"
        If namesonly = False Then RuleVar(46) = 1
        RuleGroup(46) = 7

        RuleString(47) = "PP Cost for HQ"
        If namesonly = False Then RuleVar(47) = 3
        RuleGroup(47) = 7


        'RuleVar 1600-1799 AI Group
        RuleString(73) = "Distance (in hex) at which hq pow mod stays 100%"
        If namesonly = False Then RuleVar(73) = 2
        RuleGroup(73) = 8

        RuleString(74) = "-X% for hq pow for every distance step beyond 100% distance "
        If namesonly = False Then RuleVar(74) = 20
        RuleGroup(74) = 8

        RuleString(140) = "Basic staff 100%level and hqpow combat modifier in + 0.x "
        If namesonly = False Then RuleVar(140) = 0.5
        RuleGroup(140) = 8

        RuleString(141) = "Basic staff at 100%level and hqpow morale modifier in 0.x "
        If namesonly = False Then RuleVar(141) = 0.25
        RuleGroup(141) = 8

        RuleString(304) = "Max number of HQs in a chain of command. 0=no limit. >0=specified limit."
        If namesonly = False Then RuleVar(304) = 3
        RuleGroup(304) = 8

        'Rulevar 2000-2499 Combat:2000-2199 Combat 2000-2399 Modifiers

        RuleString(5) = "Bridge attack river penalty modifier"
        If namesonly = False Then RuleVar(5) = 0.5
        RuleGroup(5) = 9

        RuleString(30) = "Hex minimum StackMax"
        If namesonly = False Then RuleVar(30) = 100
        RuleGroup(30) = 9

        RuleString(31) = "AttackMax Per Hexside in FrontagePts"
        If namesonly = False Then RuleVar(31) = 50
        RuleGroup(31) = 9

        RuleString(35) = "PowerPts Destroyed gives 1 officer XP"
        If namesonly = False Then RuleVar(35) = 5
        RuleGroup(35) = 9

        RuleString(37) = "Equal to this morale = capitulation"
        If namesonly = False Then RuleVar(37) = 10
        RuleGroup(37) = 9

        RuleString(70) = "Panic chance if more casualties than morale can cope"
        If namesonly = False Then RuleVar(70) = 0.25
        RuleGroup(70) = 9


        'combat land
        RuleString(100) = "Allow Air Move/Bombing/Recon/Paradrop missions into shroud? (1=yes)"
        If namesonly = False Then RuleVar(100) = 1
        RuleGroup(100) = 9


        RuleString(101) = "Counter Attack modifier for attacker on land"
        If namesonly = False Then RuleVar(101) = 0.5
        RuleGroup(101) = 9

        RuleString(102) = "Counter Attack modifier for defender on land"
        If namesonly = False Then RuleVar(102) = 1
        RuleGroup(102) = 9

        RuleString(103) = "Counter Attack modifier for attacker on sea/air"
        If namesonly = False Then RuleVar(103) = 1
        RuleGroup(103) = 9

        RuleString(104) = "Counter Attack modifier for defender on sea/air"
        If namesonly = False Then RuleVar(104) = 1
        RuleGroup(104) = 9

        RuleString(105) = "Flak assistance outside own hex modifier"
        If namesonly = False Then RuleVar(105) = 0.5
        RuleGroup(105) = 9

        RuleString(106) = "Attacker max readiness penalty if attacking"
        If namesonly = False Then RuleVar(106) = 1
        RuleGroup(106) = 9

        RuleString(107) = "Defender max readiness penalty if attacking"
        If namesonly = False Then RuleVar(107) = 0.5
        RuleGroup(107) = 9

        RuleString(108) = "Landsurprise defender modifier"
        If namesonly = False Then RuleVar(108) = 2
        RuleGroup(108) = 9

        RuleString(109) = "Paradrop defender modifier"
        If namesonly = False Then RuleVar(109) = 3
        RuleGroup(109) = 9

        RuleString(110) = "Amphibious asault defender modifier"
        If namesonly = False Then RuleVar(110) = 3
        RuleGroup(110) = 9

        RuleString(111) = "Rebel Advantage modifier"
        If namesonly = False Then RuleVar(111) = 2
        RuleGroup(111) = 9

        RuleString(112) = "Modifier if shooting at orderly retreating attacker"
        If namesonly = False Then RuleVar(112) = 0.25
        RuleGroup(112) = 9

        RuleString(113) = "Modifier if shooting at orderly retreating defender"
        If namesonly = False Then RuleVar(113) = 1
        RuleGroup(113) = 9

        RuleString(114) = "Modifier if shooting at panicking attacker"
        If namesonly = False Then RuleVar(114) = 1
        RuleGroup(114) = 9

        RuleString(115) = "Modifier if shooting at panicking defender"
        If namesonly = False Then RuleVar(115) = 2
        RuleGroup(115) = 9

        RuleString(116) = "Max readiness penalty on hitpoints for defending individual"
        If namesonly = False Then RuleVar(116) = 0.25
        RuleGroup(116) = 9

        '2200-2299 Combat XP

        RuleString(117) = "Minimal xp modifier due to powerpoint difference"
        If namesonly = False Then RuleVar(117) = 0.1
        RuleGroup(117) = 9

        RuleString(118) = "Maximal xp modifier due to powerpoint difference"
        If namesonly = False Then RuleVar(118) = 3
        RuleGroup(118) = 9


        RuleString(119) = "Score Kill gives XP pts"
        If namesonly = False Then RuleVar(119) = 30
        RuleGroup(119) = 9

        RuleString(120) = "Score Retreat gives XP pts"
        If namesonly = False Then RuleVar(120) = 10
        RuleGroup(120) = 9

        RuleString(121) = "Score Pinned gives XP pts"
        If namesonly = False Then RuleVar(121) = 0
        RuleGroup(121) = 9

        RuleString(122) = "Score Retreat Readiness loss %"
        If namesonly = False Then RuleVar(122) = 50
        RuleGroup(122) = 9

        RuleString(123) = "Score Pinned Readiness loss %"
        If namesonly = False Then RuleVar(123) = 50
        RuleGroup(123) = 9

        RuleString(124) = "Score Retreat Morale loss %"
        If namesonly = False Then RuleVar(124) = 25
        RuleGroup(124) = 9

        RuleString(125) = "Score Pinned Morale loss %"
        If namesonly = False Then RuleVar(125) = 10
        RuleGroup(125) = 9

        RuleString(126) = "Score Retreat Entrench loss %"
        If namesonly = False Then RuleVar(126) = 100
        RuleGroup(126) = 9

        RuleString(127) = "Score Pinned Entrench loss %"
        If namesonly = False Then RuleVar(127) = 50
        RuleGroup(127) = 9


        '2400-2499 Combat Air
        RuleString(128) = "If Air and not a bombing mission anti-struc pts damage done modifier"
        If namesonly = False Then RuleVar(128) = 0.25
        RuleGroup(128) = 9

        RuleString(129) = "Morale % penalty if individual panics"
        If namesonly = False Then RuleVar(129) = 50
        RuleGroup(129) = 9

        RuleString(130) = "Max Supply Consume modifier"
        If namesonly = False Then RuleVar(130) = 0.75
        RuleGroup(130) = 9

        'combat concentric
        RuleString(132) = "Concentric Attack Default 10% bonus"
        ' The eight concentric attack rules, 132 to 139, hold bonuses as fractions. For example,
        ' 0.1 stands for the 10% named in the label and 2.5 for 250%.
        If namesonly = False Then RuleVar(132) = 0.1
        RuleGroup(132) = 9

        RuleString(133) = "Concentric Attack Default 25% bonus"
        If namesonly = False Then RuleVar(133) = 0.25
        RuleGroup(133) = 9

        RuleString(134) = "Concentric Attack Default 50% bonus"
        If namesonly = False Then RuleVar(134) = 0.5
        RuleGroup(134) = 9

        RuleString(135) = "Concentric Attack Default 75% bonus"
        If namesonly = False Then RuleVar(135) = 0.75
        RuleGroup(135) = 9

        RuleString(136) = "Concentric Attack Default 100% bonus"
        If namesonly = False Then RuleVar(136) = 1
        RuleGroup(136) = 9

        RuleString(137) = "Concentric Attack Default 150% bonus"
        If namesonly = False Then RuleVar(137) = 1.5
        RuleGroup(137) = 9

        RuleString(138) = "Concentric Attack Default 200% bonus"
        If namesonly = False Then RuleVar(138) = 2
        RuleGroup(138) = 9

        RuleString(139) = "Concentric Attack Default 250% bonus"
        If namesonly = False Then RuleVar(139) = 2.5
        RuleGroup(139) = 9

        RuleString(142) = "Allow artillery to fireback if artillery attack."
        If namesonly = False Then RuleVar(142) = 0
        RuleGroup(142) = 9

        RuleString(143) = "OBSOLETE"
        If namesonly = False Then RuleVar(143) = -1
        RuleGroup(143) = Nothing

        RuleString(144) = "Below X% lowered morale recovery of max 100% if at 0% integrity"
        If namesonly = False Then RuleVar(144) = 0
        RuleGroup(144) = 9

        RuleString(145) = "OBSOLETE"
        If namesonly = False Then RuleVar(145) = 0
        RuleGroup(145) = Nothing

        RuleString(146) = "Obsolete"
        If namesonly = False Then RuleVar(146) = 0
        RuleGroup(146) = 0

        RuleString(147) = "Intercept range as 0.x of normal range"
        If namesonly = False Then RuleVar(147) = 0.5
        RuleGroup(147) = 9

        RuleString(300) = "Max division of attackval due to maxattacked"
        If namesonly = False Then RuleVar(300) = 3
        RuleGroup(300) = 9

        RuleString(301) = "If retreat with rdn <x chance for surrender (0=never)"
        If namesonly = False Then RuleVar(301) = 25
        RuleGroup(301) = 9

        'Rulevar 2500-2799 AI Group
        RuleString(151) = "AI: FuzzyVP Weigth * X in LANDFRONT attack stand."
        ' The F suffix makes these literals Single, the element type of RuleVar, so they need no
        ' conversion under Option Strict On.
        If namesonly = False Then RuleVar(151) = 2.0F
        RuleGroup(151) = 10

        RuleString(152) = "AI: Matrix start Weight"
        If namesonly = False Then RuleVar(152) = 2000.0F
        RuleGroup(152) = 10

        RuleString(153) = "AI: Mobilize % defenders"
        If namesonly = False Then RuleVar(153) = 20.0F
        RuleGroup(153) = 10

        RuleString(154) = "AI: Mobilize % attackers"
        If namesonly = False Then RuleVar(154) = 50.0F
        RuleGroup(154) = 10
        RuleString(164) = "AI: Always mobilize armour (1=yes)"
        If namesonly = False Then RuleVar(164) = 1.0F
        RuleGroup(164) = 10
        RuleString(165) = "AI: Always mobilize artillery (1=yes)"
        If namesonly = False Then RuleVar(165) = 0.0F
        RuleGroup(165) = 10

        RuleString(155) = "AI: Frontoccupation %"
        If namesonly = False Then RuleVar(155) = 75.0F
        RuleGroup(155) = 10

        RuleString(156) = "AI: Infantry(x%): Support ratio"
        If namesonly = False Then RuleVar(156) = 75.0F
        RuleGroup(156) = 10

        RuleString(157) = "AI: Armours(x%) :Infantry ratio"
        If namesonly = False Then RuleVar(157) = 75.0F
        RuleGroup(157) = 10

        RuleString(158) = "AI: Arty's(x%): Infantry ratio"
        If namesonly = False Then RuleVar(158) = 75.0F
        RuleGroup(158) = 10


        RuleString(161) = "AI: Land Def Plan: Armour Goal%"
        If namesonly = False Then RuleVar(161) = 0.0F
        RuleGroup(161) = 10

        RuleString(162) = "AI: Land Def Plan: Infantry Goal%"
        If namesonly = False Then RuleVar(162) = 80.0F
        RuleGroup(162) = 10

        RuleString(163) = "AI: Land Def Plan: Artillery Goal%"
        If namesonly = False Then RuleVar(163) = 20.0F
        RuleGroup(163) = 10

        RuleString(171) = "AI: Land Att Plan: Armour Goal%"
        If namesonly = False Then RuleVar(171) = 50.0F
        RuleGroup(171) = 10

        RuleString(172) = "AI: Land Att Plan: Infantry Goal%"
        If namesonly = False Then RuleVar(172) = 30.0F
        RuleGroup(172) = 10

        RuleString(173) = "AI: Land Att Plan: Artillery Goal%"
        If namesonly = False Then RuleVar(173) = 20.0F
        RuleGroup(173) = 10

        RuleString(181) = "AI: Pol.Pts minimum"
        If namesonly = False Then RuleVar(181) = 10.0F
        RuleGroup(181) = 10

        RuleString(182) = "AI: Minimum stackpts in Unit"
        If namesonly = False Then RuleVar(182) = 10.0F
        RuleGroup(182) = 10

        RuleString(183) = "AI: Enemy Unit Gets full danger score /seen for full"
        If namesonly = False Then RuleVar(183) = 10.0F
        RuleGroup(183) = 10

        RuleString(184) = "AI: Max stack points per unit"
        If namesonly = False Then RuleVar(184) = 100.0F
        RuleGroup(184) = 10

        RuleString(191) = "AI: Max Distance From HQ"
        If namesonly = False Then RuleVar(191) = 6.0F
        RuleGroup(191) = 10

        RuleString(201) = "AI: Each X prodpts is 1 AIVP"
        If namesonly = False Then RuleVar(201) = 1000.0F
        RuleGroup(201) = 10

        'Engineer goals
        RuleString(211) = "!!! AI: Do engineer brige/road plans? 0=no, 1=yes"
        If namesonly = False Then RuleVar(211) = 1
        RuleGroup(211) = 10

        RuleString(212) = "AI: Engineer Calcs Virtual Bridge Calculations AP"
        If namesonly = False Then RuleVar(212) = 5.0F
        RuleGroup(212) = 10

        RuleString(213) = "AI: Engineer Calcs Virtual Road Multiplicator"
        If namesonly = False Then RuleVar(213) = 1.5F
        RuleGroup(213) = 10

        RuleString(214) = "AI: Try to mobilize engineers? (1=yes)"
        If namesonly = False Then RuleVar(214) = 1.0F
        RuleGroup(214) = 10

        RuleString(215) = "AI: Max amount of EP in engineer unit.. then mobilize"
        If namesonly = False Then RuleVar(215) = 40.0F
        RuleGroup(215) = 10

        RuleString(216) = "AI: Minimum AP improvement before engineers at LANDFRONT"
        If namesonly = False Then RuleVar(216) = 50.0F
        RuleGroup(216) = 10

        RuleString(217) = "AI: Minimum AP improvement before engineers at BACKPLAN"
        If namesonly = False Then RuleVar(217) = 25.0F
        RuleGroup(217) = 10

        'Air goals
        RuleString(221) = "!!! AI: Do Air? 0=no, 1=yes"
        If namesonly = False Then RuleVar(221) = 1
        RuleGroup(221) = 10

        RuleString(222) = "AI: Backbench multiplier for what to produce algorithm"
        If namesonly = False Then RuleVar(222) = 5.0F
        RuleGroup(222) = 10

        RuleString(223) = "AI: Hex Radius for air ops in theory calcs"
        If namesonly = False Then RuleVar(223) = 10.0F
        RuleGroup(223) = 10

        RuleString(224) = "AI: Air to land ratio in powerpoints"
        If namesonly = False Then RuleVar(224) = 0.2F
        RuleGroup(224) = 10

        RuleString(225) = "AI: Focus on destroying units level 0=normal ,1=focus or 2"
        If namesonly = False Then RuleVar(225) = 0.0F
        RuleGroup(225) = 10

        'Research
        RuleString(226) = "!!! AI: Research investment 0=nothing.. 1=everything"
        ' This default is 0.05 on the range of 0 to 1 given in the rule's own label.
        If namesonly = False Then RuleVar(226) = 0.05F
        RuleGroup(226) = 10

        'NAVAL GOALS
        RuleString(227) = "!!! AI: Do Naval AI.. 1=yes.. 0=no "
        If namesonly = False Then RuleVar(227) = 1
        RuleGroup(227) = 10


        RuleString(230) = "AI: Raidgoal... Raiders %"
        If namesonly = False Then RuleVar(230) = 60
        RuleGroup(230) = 10

        RuleString(231) = "AI: Raidgoal... NavWar %"
        If namesonly = False Then RuleVar(231) = 20
        RuleGroup(231) = 10

        RuleString(232) = "AI: Raidgoal... Cargo %"
        If namesonly = False Then RuleVar(232) = 20
        RuleGroup(232) = 10

        RuleString(233) = "AI: SeaSupgoal... Raiders %"
        If namesonly = False Then RuleVar(233) = 20
        RuleGroup(233) = 10

        RuleString(234) = "AI: SeaSupgoal... NavWar %"
        If namesonly = False Then RuleVar(234) = 40
        RuleGroup(234) = 10

        RuleString(235) = "AI: SeaSupgoal... Cargo %"
        If namesonly = False Then RuleVar(235) = 40
        RuleGroup(235) = 10

        RuleString(236) = "AI: Amphgoal... Raiders %"
        If namesonly = False Then RuleVar(236) = 0
        RuleGroup(236) = 10

        RuleString(237) = "AI: Amphgoal... NavWar %"
        If namesonly = False Then RuleVar(237) = 50
        RuleGroup(237) = 10

        RuleString(238) = "AI: Amphgoal... Cargo %"
        If namesonly = False Then RuleVar(238) = 50
        RuleGroup(238) = 10

        RuleString(239) = "AI: Ideal naval units in a operation if distance = 10"
        If namesonly = False Then RuleVar(239) = 5.0F
        RuleGroup(239) = 10

        RuleString(240) = "AI: NavHome... Raiders %"
        If namesonly = False Then RuleVar(240) = 50
        RuleGroup(240) = 10

        RuleString(241) = "AI: NavHome... NavWar %"
        If namesonly = False Then RuleVar(241) = 50
        RuleGroup(241) = 10

        RuleString(242) = "AI: NavHome... Cargo %"
        If namesonly = False Then RuleVar(242) = 0
        RuleGroup(242) = 10

        'Spread out the goal units
        RuleString(243) = "Obsolete Rulevar"
        If namesonly = False Then RuleVar(243) = 100
        ' Rule 243 is marked obsolete and given group Nothing, which stores 0 like the other
        ' obsolete entries.
        RuleGroup(243) = Nothing

        RuleString(244) = "AI: Behind Lines Continent Reserve %"
        If namesonly = False Then RuleVar(244) = 25
        RuleGroup(244) = 10

        'blow bridges
        RuleString(245) = "!!! AI: Blow Bridges without having engineers there (1=yes 0=no)"
        If namesonly = False Then RuleVar(245) = 1
        RuleGroup(245) = 10

        RuleString(246) = "AI: Neutral forces are modified by"
        If namesonly = False Then RuleVar(246) = 0.2
        RuleGroup(246) = 10

        'mobilize
        RuleString(247) = "AI: Minimum Stack Points in Unit Optimally"
        If namesonly = False Then RuleVar(247) = 20
        RuleGroup(247) = 10

        RuleString(248) = "AI: Random AI Personality on.. 1=yes.. 0=no"
        If namesonly = False Then RuleVar(248) = 1
        RuleGroup(248) = 10

        RuleString(249) = "AI: Block the AI of creating new units.. 0=no.. 1=yes"
        If namesonly = False Then RuleVar(249) = 0
        RuleGroup(249) = 10

        RuleString(250) = "AI: Give AI free autorepair of 33% per turn. 0=no, 1=yes"
        If namesonly = False Then RuleVar(250) = 1
        RuleGroup(250) = 10

        ' Rule 251 works as a multiplier by its own label: 1 leaves the value unchanged, 0.5
        ' halves it and 2 doubles it.
        RuleString(251) = "AI: Garrison Modifier. 1=normal. 0=none. 0.5=half. 2=double."
        If namesonly = False Then RuleVar(251) = 1
        RuleGroup(251) = 10

        RuleString(252) = "AI: Defense in Depth 0=no, >0 area distance from frontline."
        If namesonly = False Then RuleVar(252) = 1
        RuleGroup(252) = 10

        RuleString(253) = "AI: AIs free land transfer. 0=free, 1=normal rules also for AI"
        If namesonly = False Then RuleVar(253) = 0
        RuleGroup(253) = 10

        RuleString(254) = "AI: Set Defense in Depth Strength modifier. 1=normal. 0.5=half 2=double."
        If namesonly = False Then RuleVar(254) = 1
        RuleGroup(254) = 10

        RuleString(255) = "AI: Disable use of staff and tactical HQs for AI. 0=no 1=disable"
        If namesonly = False Then RuleVar(255) = 0
        RuleGroup(255) = 10

        RuleString(256) = "AI: Defend highest ProdPoint towns always. production towns prodpts => X"
        If namesonly = False Then RuleVar(256) = 10000
        RuleGroup(256) = 10

        RuleString(257) = "AI: Disable that AI gets no supply penalty for supply fom sea to land (0=no keep bonus, 1=disable) "
        If namesonly = False Then RuleVar(257) = 0
        RuleGroup(257) = 10

        RuleString(258) = "AI: Below air ratio friendly / enemy we stop the air campaign and go for AA. "
        If namesonly = False Then RuleVar(258) = 0.25
        RuleGroup(258) = 10

        RuleString(259) = "AI: we only consider stopping the air campaign and switching to flak after round X. "
        If namesonly = False Then RuleVar(259) = 6
        RuleGroup(259) = 10


        RuleString(260) = "AI: Always mobilize SFTypes of this movement type in Infantry units. (-1=none)"
        If namesonly = False Then RuleVar(260) = 0
        RuleGroup(260) = 10

        RuleString(261) = "AI: Always mobilize SFTypes of this movement type in Infantry units. (-1=none)"
        If namesonly = False Then RuleVar(261) = 0
        RuleGroup(261) = 10

        RuleString(262) = "AI: Always mobilize SFTypes of this movement type in Infantry units. (-1=none) "
        If namesonly = False Then RuleVar(262) = 0
        RuleGroup(262) = 10

        RuleString(263) = "AI: Take Sleeping regimes seriously (0=no, 1=yes) "
        If namesonly = False Then RuleVar(263) = 0
        RuleGroup(263) = 10

        RuleString(264) = "AI: Disallow AI to make 'friendlier' with some other AIs. (0=keep as is, 1=disallow) "
        If namesonly = False Then RuleVar(264) = 0
        RuleGroup(264) = 10

        'Rulevar 2800-2849 Random Map Generator
        ' Possible LT #
        RuleString(401) = "Water LT"
        If namesonly = False Then RuleVar(401) = 1
        RuleGroup(401) = 11

        RuleString(402) = "Land LT"
        If namesonly = False Then RuleVar(402) = 0
        RuleGroup(402) = 11

        RuleString(403) = "Highmountain LT"
        If namesonly = False Then RuleVar(403) = 0
        RuleGroup(403) = 11

        RuleString(404) = "Lowmountain LT"
        If namesonly = False Then RuleVar(404) = 0
        RuleGroup(404) = 11

        RuleString(405) = "Lightforest LT"
        If namesonly = False Then RuleVar(405) = 0
        RuleGroup(405) = 11

        RuleString(406) = "Heavyforest LT"
        If namesonly = False Then RuleVar(406) = 0
        RuleGroup(406) = 11

        'Rivers
        RuleString(407) = "Smallriver is river#"
        If namesonly = False Then RuleVar(407) = 0
        RuleGroup(407) = 11

        RuleString(408) = "Bigriver is river#"
        If namesonly = False Then RuleVar(408) = 0
        RuleGroup(408) = 11

        'Roadtype
        RuleString(409) = "Roadtype"
        If namesonly = False Then RuleVar(409) = 0
        RuleGroup(409) = 11


        'Loctypes for towns
        RuleString(410) = "Regime capitol LocTyp"
        If namesonly = False Then RuleVar(410) = 0
        RuleGroup(410) = 11

        RuleString(411) = "Start Sftype"
        If namesonly = False Then RuleVar(411) = 0
        RuleGroup(411) = 11

        RuleString(412) = "Start Sftype QTY"
        If namesonly = False Then RuleVar(412) = 5
        RuleGroup(412) = 11

        RuleString(413) = "Town1"
        If namesonly = False Then RuleVar(413) = 0
        RuleGroup(413) = 11

        RuleString(414) = "Town2"
        If namesonly = False Then RuleVar(414) = 0
        RuleGroup(414) = 11

        RuleString(415) = "Town3"
        If namesonly = False Then RuleVar(415) = 0
        RuleGroup(415) = 11

        RuleString(416) = "Town4"
        If namesonly = False Then RuleVar(416) = 0
        RuleGroup(416) = 11

        RuleString(417) = "Swamp"
        If namesonly = False Then RuleVar(417) = 0
        RuleGroup(417) = 11

        RuleString(418) = "Can be used for random game (0=no 1=yes)"
        If namesonly = False Then RuleVar(418) = 0
        RuleGroup(418) = 11

        RuleString(419) = "Set Autolabels (0=no 1-5=yes different colors)"
        If namesonly = False Then RuleVar(419) = 0
        RuleGroup(419) = 11

        RuleString(420) = "Use SFType # for garrison units of Old Empire"
        If namesonly = False Then RuleVar(420) = 0
        RuleGroup(420) = 11

        RuleString(421) = "Use QTY for garrison units of Old Empire"
        If namesonly = False Then RuleVar(421) = 0
        RuleGroup(421) = 11

        'Rulevar 6000-6199 Disable Master
        RuleString(501) = "Disable Research (0=no 1=yes)"
        ' The disable rules from 501 to 510 take 0 or 1 and default to 0, except 508, which is
        ' marked obsolete with group 0.
        If namesonly = False Then RuleVar(501) = 0
        RuleGroup(501) = 12

        RuleString(502) = "Disable Action Cards (0=no 1=yes)"
        If namesonly = False Then RuleVar(502) = 0
        RuleGroup(502) = 12

        RuleString(503) = "Disable Build Infra (0=no 1=yes)"
        If namesonly = False Then RuleVar(503) = 0
        RuleGroup(503) = 12

        RuleString(504) = "Disable Build/Repair Location (0=no 1=yes)"
        If namesonly = False Then RuleVar(504) = 0
        RuleGroup(504) = 12

        RuleString(505) = "Disable Blow Bridge(0=no 1=yes)"
        If namesonly = False Then RuleVar(505) = 0
        RuleGroup(505) = 12

        RuleString(506) = "Disable Blow Location (0=no 1=yes)"
        If namesonly = False Then RuleVar(506) = 0
        RuleGroup(506) = 12

        RuleString(507) = "Disable Load & Unload (0=no 1=yes)"
        If namesonly = False Then RuleVar(507) = 0
        RuleGroup(507) = 12

        RuleString(508) = "Obsolete"
        If namesonly = False Then RuleVar(508) = 0
        RuleGroup(508) = 0

        RuleString(509) = "Disable Rail Cap"
        If namesonly = False Then RuleVar(509) = 0
        RuleGroup(509) = 12

        RuleString(510) = "Disable Active Cards"
        If namesonly = False Then RuleVar(510) = 0
        RuleGroup(510) = 12

        'Extramap statistics
        RuleString(650) = "Extra Statistic 1. (see string 700 for name) 0=no, >0 = regimevar #"
        ' Rules 650 to 652 name regime variable numbers, with 0 meaning off. Their labels point to
        ' the TempString entries 700 to 702 for display names.
        If namesonly = False Then RuleVar(650) = 0
        RuleGroup(650) = 13

        RuleString(651) = "Extra Statistic 2. (see string 701 for name) 0=no, >0 = regimevar #"
        If namesonly = False Then RuleVar(651) = 0
        RuleGroup(651) = 13

        RuleString(652) = "Extra Statistic 3. (see string 702 for name) 0=no, >0 = regimevar #"
        If namesonly = False Then RuleVar(652) = 0
        RuleGroup(652) = 13


        RuleString(313) = "Always show all statistics no matter of FOW or Shrowd setting. 0=off, 1=rule in effect."
        If namesonly = False Then RuleVar(313) = 0
        RuleGroup(313) = 13

    End Sub

    ''' <summary>
    ''' Blanks every TempString entry from 0 to StringCounter (1000) and then fills fixed blocks of
    ''' labels starting at 0, 20, 40, 60, 100 and 140. Only the constructor calls this. The loading
    ''' constructor reads TempString from the file instead, so a saved scenario keeps its own
    ''' labels.
    ''' </summary>
    Sub SetDefaultTempStrings()
        'Set Some Default Temp String Values
        For i As Integer = 0 To StringCounter
            TempString(i) = ""
        Next


        TempString(0) = "Unmoveable"
        TempString(1) = "Foot"
        TempString(2) = "Wheel"
        TempString(3) = "Horse"
        TempString(4) = "Rail"
        TempString(5) = "Tracked"
        TempString(6) = "Airplane"
        TempString(7) = "Chopper"
        TempString(8) = "Ship"

        TempString(20) = "Water"
        TempString(21) = "Swampy"
        TempString(22) = "Flat"
        TempString(23) = "Hilly"
        TempString(24) = "Mountaineous"

        TempString(40) = "People Group A"
        TempString(41) = "People Group B"
        TempString(42) = "People Group C"
        TempString(43) = "People Group D"

        TempString(60) = "Item Group A"
        TempString(61) = "Item Group B"
        TempString(62) = "Item Group C"

        TempString(100) = "Infantry"
        TempString(101) = "Landmobile"
        TempString(102) = "Artillery"
        TempString(103) = "Infantry Support Guns"
        TempString(104) = "Anti-Tank weapons"
        TempString(105) = "AFV's"

        TempString(140) = "LocType Group A"
        TempString(141) = "LocType Group B"
        TempString(142) = "LocType Group C"
        TempString(143) = "LocType Group D"

    End Sub

    ''' <summary>
    ''' Appends a unit at hex (x, y) and returns its index. x must lie in 0 to MapWidth and y in 0
    ''' to MapHeight, because HexObj is indexed with them directly. The unit is also added to that
    ''' hex's unit list, so the hex and the unit agree on its position from the start.
    ''' </summary>
    Function AddUnit(ByVal x As Integer, ByVal y As Integer) As Integer

        ' The new index is the incremented counter. ReDim Preserve keeps every existing unit and
        ' adds one slot at the end.
        UnitCounter += 1
        ReDim Preserve UnitObj(UnitCounter)

        'Unit Object
        UnitObj(UnitCounter) = New UnitClass(0)
        UnitObj(UnitCounter).X = x
        UnitObj(UnitCounter).Y = y
        UnitObj(UnitCounter).LoadSprites()
        'Add Unit to Hexlist
        HexObj(x, y).AddUnitToList(UnitCounter)
        Return UnitCounter
    End Function

    ''' <summary>
    ''' Deletes unit nr with all its SFs and closes the gap so unit indices stay contiguous. Pass
    ''' tgame to also update the editor selection and the AI plan list. ChangeRegimeNr passes
    ''' Nothing, so those two are left alone in that path.
    ''' </summary>
    Sub RemoveUnit(ByVal nr As Integer, Optional ByRef tgame As GameClass = Nothing)

        'First remove all SFs from Unit
        If UnitObj(nr).SFCount > -1 Then
            ' The list is read from the top index down, and sfnr is read again on each pass. Each
            ' RemoveSF renumbers higher SF indices inside every unit's SFList, so a number read
            ' before the loop could be stale.
            For i As Integer = UnitObj(nr).SFCount To 0 Step -1
                Dim sfnr As Integer = UnitObj(nr).SFList(i)
                RemoveSF(sfnr)
            Next i
        End If

        'Kill Object
        UnitObj(nr).Kill()
        'Kill Listings
        ChangeUnitNr(nr, -1, tgame)

        'Remove From Unit Array
        If nr < UnitCounter Then
            ' References to nr were cleared just before this loop, and that order matters. The
            ' first pass renumbers nr + 1 to nr, so any reference to the removed unit still left
            ' would end up pointing at its successor. Example with units 0 to 4 and nr = 1: units
            ' 2, 3 and 4 move to 1, 2 and 3, and each hex list, HQ, carrier, passenger, plan and
            ' location reference follows them.
            For i As Integer = nr To UnitCounter - 1
                UnitObj(i) = UnitObj(i + 1)
                ChangeUnitNr(i + 1, i, tgame)
            Next i
        End If
        UnitCounter -= 1
        ' The counter is held at -1, the marker for an empty list, if it would drop lower.
        If UnitCounter < -1 Then UnitCounter = -1
        ' When the last unit goes, no ReDim runs. The single slot keeps its old object and only
        ' the counter shows that the list is empty.
        If UnitCounter <> -1 Then
            ReDim Preserve UnitObj(UnitCounter)
        End If


    End Sub

    ''' <summary>
    ''' Rewrites every stored unit index from Oldnr to Newnr. This covers the editor selection, hex
    ''' unit lists, HQ, OnBoard, passenger lists, AI plan HQs and location HQs. With Newnr = -1,
    ''' list entries are removed, while single-value fields such as HQ and OnBoard receive -1.
    ''' </summary>
    Sub ChangeUnitNr(ByVal Oldnr As Integer, ByVal Newnr As Integer, ByRef tgame As GameClass)

        'MAP obj + pic
        If Not IsNothing(tgame) Then
            ' The editor selection is only touched when a game is passed and a unit is selected.
            If tgame.EditObj.UnitSelected > -1 AndAlso Oldnr = tgame.EditObj.UnitSelected Then
                tgame.EditObj.UnitSelected = Newnr
            End If
        End If


        For i As Integer = 0 To MapWidth
            For j As Integer = 0 To MapHeight
                'remove from unitlist
                If HexObj(i, j).UnitCounter > -1 Then
                    ' The hex is left after its first match, so each hex gives up or changes at
                    ' most one entry for Oldnr.
                    For k As Integer = 0 To HexObj(i, j).UnitCounter
                        If HexObj(i, j).UnitList(k) = Oldnr Then
                            If Newnr = -1 Then
                                HexObj(i, j).RemoveUnitFromList(Oldnr)
                            Else

                                HexObj(i, j).UnitList(k) = Newnr
                            End If
                            Exit For
                        End If
                    Next k
                End If
            Next j
        Next i

        For i As Integer = 0 To UnitCounter

            'HQ's
            If UnitObj(i).HQ = Oldnr Then
                UnitObj(i).HQ = Newnr
            End If

            'Carriers
            If UnitObj(i).OnBoard = Oldnr Then
                UnitObj(i).OnBoard = Newnr
            End If

            'Passengers
            If UnitObj(i).PassengerCounter > -1 Then
                For j As Integer = 0 To UnitObj(i).PassengerCounter
                    If UnitObj(i).PassengerList(j) = Oldnr Then
                        If Newnr = -1 Then
                            UnitObj(i).RemovePassenger(Oldnr)
                        Else
                            UnitObj(i).PassengerList(j) = Newnr
                        End If
                    End If
                Next j
            End If

            ' AIPlanRef can be Nothing, so it is tested before its HQ is read.
            If Not IsNothing(UnitObj(i).AIPlanRef) Then
                If UnitObj(i).AIPlanRef.HQ = Oldnr Then UnitObj(i).AIPlanRef.HQ = Newnr
            End If


        Next i

        If Not IsNothing(tgame) Then
            ' TPlanObj slots can be Nothing, and AndAlso stops before HQ is read on such a slot.
            For i As Integer = 0 To tgame.AIObj.TPlanCount
                If Not IsNothing(tgame.AIObj.TPlanObj(i)) AndAlso tgame.AIObj.TPlanObj(i).HQ = Oldnr Then tgame.AIObj.TPlanObj(i).HQ = Newnr
            Next i
        End If


        ' Location HQ fields hold unit indices too. Locations whose HQ was the removed unit get
        ' -1.
        For i As Integer = 0 To LocCounter
            'HQ's
            If LocObj(i).HQ = Oldnr Then
                LocObj(i).HQ = Newnr
            End If
        Next i


    End Sub

    ''' <summary>
    ''' Creates an SF at index SFCounter + 1, loads its sprites and appends it to the SF list of
    ''' unit unr through UnitObj.AddSF. Returns the new SF index. unr must be a live unit index.
    ''' </summary>
    Function AddSF(ByVal unr As Integer) As Integer
        SFCounter += 1
        ReDim Preserve SFObj(SFCounter)

        SFObj(SFCounter) = New SFClass(0)
        SFObj(SFCounter).LoadSprites()

        UnitObj(unr).AddSF(SFCounter)
        Return SFCounter
    End Function

    ''' <summary>
    ''' Deletes SF nr and closes the gap. It clears references first, then shifts later SFs down one
    ''' place while renumbering the unit list entries from i + 1 to i. Example with SFs 0 to 3 and
    ''' nr = 1: references to 1 go, and SFs 2 and 3 become 1 and 2.
    ''' </summary>
    Sub RemoveSF(ByVal nr As Integer)
        SFObj(nr).Kill()
        ChangeSFNr(nr, -1)
        If nr < SFCounter Then
            For i As Integer = nr To SFCounter - 1
                SFObj(i) = SFObj(i + 1)
                ChangeSFNr(i + 1, i)
            Next
        End If
        SFCounter -= 1
        ' Unlike RemoveUnit there is no clamp here. The counter drops from 0 to -1 and the single
        ' slot remains.
        If SFCounter <> -1 Then ReDim Preserve SFObj(SFCounter)
    End Sub

    ''' <summary>
    ''' The shown code keeps SF indices only in unit SF lists. The method returns at the first list
    ''' entry equal to Oldnr, so one call changes or removes a single reference.
    ''' </summary>
    Sub ChangeSFNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        'Unit OBjects
        If Me.UnitCounter > -1 Then
            For i As Integer = 0 To UnitCounter
                If UnitObj(i).SFCount > -1 Then
                    For j As Integer = 0 To UnitObj(i).SFCount
                        If UnitObj(i).SFList(j) = Oldnr Then
                            If Newnr = -1 Then
                                UnitObj(i).RemoveSF(Oldnr)
                            Else
                                UnitObj(i).SFList(j) = Newnr
                            End If
                            Exit Sub
                        End If
                    Next j
                End If
            Next i
        End If

    End Sub


    ''' <summary>
    ''' Appends a new SF type. Its constructor receives the current highest landscape type index,
    ''' the same bound that AddLandscapeType and RemoveLandscapeType keep CombatModAtt and
    ''' CombatModDef at.
    ''' </summary>
    Sub AddSFType()
        SFTypeCounter += 1
        ReDim Preserve SFTypeObj(SFTypeCounter)
        SFTypeObj(SFTypeCounter) = New SFTypeClass(0, LandscapeTypeCounter)
        SFTypeObj(SFTypeCounter).LoadSprites()
    End Sub

    ''' <summary>
    ''' Removing a type also removes every SF of that type, through ChangeSFTypeNr. Each of those
    ''' RemoveSF calls renumbers SFs inside unit lists as well.
    ''' </summary>
    Sub RemoveSFType(ByVal nr As Integer)
        SFTypeObj(nr).Kill()
        ChangeSFTypeNr(nr, -1)
        If nr < SFTypeCounter Then
            For i As Integer = nr To SFTypeCounter - 1
                SFTypeObj(i) = SFTypeObj(i + 1)
                ChangeSFTypeNr(i + 1, i)
            Next
        End If
        SFTypeCounter -= 1
        If SFTypeCounter <> -1 Then ReDim Preserve SFTypeObj(SFTypeCounter)
    End Sub

    Sub ChangeSFTypeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)

        'Units
        For i As Integer = Me.SFCounter To 0 Step -1
            If SFObj(i).Type = Oldnr Then
                If Newnr = -1 Then
                    RemoveSF(i)
                Else
                    SFObj(i).Type = Newnr
                End If
            End If
        Next i

        'Research
        For i As Integer = Me.ResearchCounter To 0 Step -1
            ' Newnr is written straight into these single fields. When a type is removed, research
            ' pictures, item SF links, CopyDataFrom and UpgradeToo values that named it become -1.
            If ResearchObj(i).SFTypePic = Oldnr Then ResearchObj(i).SFTypePic = Newnr
        Next i
        'Item
        For i As Integer = Me.ItemTypeCounter To 0 Step -1
            If ItemTypeObj(i).IsSFType = Oldnr Then ItemTypeObj(i).IsSFType = Newnr
        Next i
        'CopySFType
        For i As Integer = Me.SFTypeCounter To 0 Step -1
            If SFTypeObj(i).CopyDataFrom = Oldnr Then SFTypeObj(i).CopyDataFrom = Newnr
        Next i
        'Upgrade SFType
        For i As Integer = 0 To Me.SFTypeCounter
            If SFTypeObj(i).UpgradeToo = Oldnr Then SFTypeObj(i).UpgradeToo = Newnr
        Next i


    End Sub

    ''' <summary>
    ''' Appends a landscape type. Every SF type then gets matching combat modifier entries, because
    ''' their CombatModAtt and CombatModDef arrays are indexed by landscape type number.
    ''' </summary>
    Sub AddLandscapeType()
        LandscapeTypeCounter += 1
        ReDim Preserve LandscapeTypeObj(LandscapeTypeCounter)
        LandscapeTypeObj(LandscapeTypeCounter) = New LandscapeTypeClass(0)
        LandscapeTypeObj(LandscapeTypeCounter).LoadSprites()

        'Add Block Combat Mod for LT of SF class 
        For i As Integer = 0 To SFTypeCounter
            ' Both arrays are grown to the new counter, and the new type's entry starts at 1.
            ReDim Preserve SFTypeObj(i).CombatModAtt(LandscapeTypeCounter)
            ReDim Preserve SFTypeObj(i).CombatModDef(LandscapeTypeCounter)
            SFTypeObj(i).CombatModAtt(LandscapeTypeCounter) = 1
            SFTypeObj(i).CombatModDef(LandscapeTypeCounter) = 1
        Next
    End Sub

    ''' <summary>
    ''' Deletes landscape type nr. Worked case with types 0 to 3 and nr = 1: hexes on type 1 become
    ''' -1 with sprite 0, types 2 and 3 move to 1 and 2 with hexes, overdraws and overrides
    ''' renumbered, and each SF type's combat modifiers shift down. The arrays then shrink to upper
    ''' bound 2, and the hexes left at -1 fall back to type 0.
    ''' </summary>
    Sub RemoveLandscapeType(ByVal nr As Integer)

        'Kill Files
        LandscapeTypeObj(nr).Kill()

        'ChangeNr
        ChangeLandscapeNr(nr, -1)

        If nr < LandscapeTypeCounter Then
            'Move all LandscapeTypeObj's up
            For i As Integer = nr To LandscapeTypeCounter - 1
                LandscapeTypeObj(i) = LandscapeTypeObj(i + 1)
                ChangeLandscapeNr(i + 1, i)
            Next

            'Move all Combatmods up
            For i As Integer = 0 To SFTypeCounter
                If nr < LandscapeTypeCounter Then
                    For j As Integer = nr To LandscapeTypeCounter - 1
                        SFTypeObj(i).CombatModAtt(j) = SFTypeObj(i).CombatModAtt(j + 1)
                        SFTypeObj(i).CombatModDef(j) = SFTypeObj(i).CombatModDef(j + 1)
                    Next

                End If
            Next


        End If

        LandscapeTypeCounter -= 1


        'Decrease Array Size for last added Landscape
        For i As Integer = 0 To SFTypeCounter
            ' ReDim Preserve to the new counter drops the last entry, which is now a duplicate,
            ' from each combat array. This is skipped when no landscape types remain.
            If LandscapeTypeCounter > -1 Then
                ReDim Preserve SFTypeObj(i).CombatModAtt(LandscapeTypeCounter)
                ReDim Preserve SFTypeObj(i).CombatModDef(LandscapeTypeCounter)
            End If
        Next

        If LandscapeTypeCounter <> -1 Then
            ReDim Preserve LandscapeTypeObj(LandscapeTypeCounter)
        End If

        ' Hexes that were on the removed type were set to -1 by ChangeLandscapeNr. They now fall
        ' back to type 0.
        For i As Integer = 0 To Me.MapWidth
            For j As Integer = 0 To Me.MapHeight
                If Me.HexObj(i, j).LandscapeType = -1 Then Me.HexObj(i, j).LandscapeType = 0
            Next j
        Next i

    End Sub

    ''' <summary>
    ''' Rewrites landscape type references in hexes, location type overdraws and other landscape
    ''' types' override lists. With Newnr = -1, a hex or overdraw also has its sprite number reset
    ''' to 0, and matching overrides are removed.
    ''' </summary>
    Sub ChangeLandscapeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)


        'Hex Objects
        For i As Integer = 0 To Me.MapWidth
            For j As Integer = 0 To Me.MapHeight

                If Me.HexObj(i, j).LandscapeType = Oldnr Then
                    Me.HexObj(i, j).LandscapeType = Newnr
                    If Newnr = -1 Then Me.HexObj(i, j).SpriteNr = 0
                End If
            Next j
        Next i

        'Loctypes
        For i As Integer = 0 To Me.LocTypeCounter
            If Me.LocTypeObj(i).OverdrawLTNr = Oldnr Then
                Me.LocTypeObj(i).OverdrawLTNr = Newnr
                If Newnr = -1 Then Me.LocTypeObj(i).OverdrawSpriteNr = 0
            End If
        Next i

        'LC Overrides
        For i As Integer = 0 To Me.LandscapeTypeCounter
            If Me.LandscapeTypeObj(i).OverridesCount > -1 Then
                ' The loop counts down, so any entries after j that RemoveOverride(j) might shift
                ' have already been checked.
                For j As Integer = Me.LandscapeTypeObj(i).OverridesCount To 0 Step -1
                    If Me.LandscapeTypeObj(i).OverridesType(j) = Oldnr Then
                        If Newnr = -1 Then
                            Me.LandscapeTypeObj(i).RemoveOverride(j)
                        Else
                            Me.LandscapeTypeObj(i).OverridesType(j) = Newnr
                        End If
                    End If
                Next j
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Deletes basic sprite nr of landscape type ltnr across its seven parallel arrays. Worked case
    ''' with sprites 0 to 3 and nr = 1: sprite 1's bitmaps are released, hexes of this type showing
    ''' sprite 1 are reset to 0, entries 2 and 3 move to 1 and 2 with hexes and overdraws
    ''' renumbered, and every array shrinks to upper bound 2.
    ''' </summary>
    Sub RemoveLandscapeBasicSprite(ByVal ltnr As Integer, ByVal nr As Integer)

        'Kill File
        LandscapeTypeObj(ltnr).BasicSpriteFileName(nr) = ""
        LandscapeTypeObj(ltnr).BasicSpriteFileName2(nr) = ""
        LandscapeTypeObj(ltnr).BasicPicFileName(nr) = ""

        ' The bitmaps are released from BitmapStore before the IDs are overwritten with -1. Once
        ' overwritten, the IDs could no longer be handed back.
        BitmapStore.RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicSpriteID(nr))
        BitmapStore.RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicSpriteID2(nr))
        BitmapStore.RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicPicID(nr))

        LandscapeTypeObj(ltnr).BasicSpriteID(nr) = -1
        LandscapeTypeObj(ltnr).BasicPicID(nr) = -1
        LandscapeTypeObj(ltnr).PlotLast(nr) = False

        ' References to nr are cleared before the shift. Otherwise the first renumbering from nr +
        ' 1 to nr would merge them with the next sprite.
        ChangeLandscapeSpriteNr(ltnr, nr, -1)

        If nr < LandscapeTypeObj(ltnr).BasicSpriteCounter Then
            'Move all LandscapeTypeObj's up
            For i As Integer = nr To LandscapeTypeObj(ltnr).BasicSpriteCounter - 1
                LandscapeTypeObj(ltnr).BasicSpriteFileName(i) = LandscapeTypeObj(ltnr).BasicSpriteFileName(i + 1)
                LandscapeTypeObj(ltnr).BasicSpriteFileName2(i) = LandscapeTypeObj(ltnr).BasicSpriteFileName2(i + 1)
                LandscapeTypeObj(ltnr).BasicSpriteID(i) = LandscapeTypeObj(ltnr).BasicSpriteID(i + 1)
                LandscapeTypeObj(ltnr).BasicSpriteID2(i) = LandscapeTypeObj(ltnr).BasicSpriteID2(i + 1)
                LandscapeTypeObj(ltnr).BasicPicFileName(i) = LandscapeTypeObj(ltnr).BasicPicFileName(i + 1)
                LandscapeTypeObj(ltnr).BasicPicID(i) = LandscapeTypeObj(ltnr).BasicPicID(i + 1)
                LandscapeTypeObj(ltnr).PlotLast(i) = LandscapeTypeObj(ltnr).PlotLast(i + 1)
                ChangeLandscapeSpriteNr(ltnr, i + 1, i)
            Next


        End If

        'Change LandscapeType Arrays
        LandscapeTypeObj(ltnr).BasicSpriteCounter -= 1

        ' All seven arrays are cut to the same upper bound, keeping them parallel with
        ' BasicSpriteCounter.
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteFileName(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteFileName2(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteID(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteID2(LandscapeTypeObj(ltnr).BasicSpriteCounter)

        ReDim Preserve LandscapeTypeObj(ltnr).BasicPicFileName(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicPicID(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).PlotLast(LandscapeTypeObj(ltnr).BasicSpriteCounter)


    End Sub

    ''' <summary>
    ''' Sprite numbers are only meaningful within one landscape type, so a hex or overdraw is
    ''' matched on both LTnr and OldNr. A removed sprite, NewNr = -1, becomes sprite 0 rather than
    ''' -1.
    ''' </summary>
    Sub ChangeLandscapeSpriteNr(ByVal LTnr As Integer, ByVal OldNr As Integer, ByVal NewNr As Integer)


        'Hex Objects
        For i As Integer = 0 To Me.MapWidth
            For j As Integer = 0 To Me.MapHeight
                If Me.HexObj(i, j).LandscapeType = LTnr AndAlso Me.HexObj(i, j).SpriteNr = OldNr Then
                    If NewNr = -1 Then
                        Me.HexObj(i, j).SpriteNr = 0
                    Else
                        Me.HexObj(i, j).SpriteNr = NewNr
                    End If
                End If
            Next j
        Next i

        'Loctypes
        For i As Integer = 0 To Me.LocTypeCounter
            If Me.LocTypeObj(i).OverdrawLTNr = LTnr And Me.LocTypeObj(i).OverdrawSpriteNr = OldNr Then
                If NewNr = -1 Then
                    Me.LocTypeObj(i).OverdrawSpriteNr = 0
                Else
                    Me.LocTypeObj(i).OverdrawSpriteNr = NewNr
                End If

            End If
        Next i

    End Sub

    ''' <summary>
    ''' Appends a road type and loads its sprites. Hexes start using it only when a RoadType entry
    ''' is set to its index.
    ''' </summary>
    Sub AddRoadType()
        RoadTypeCounter += 1
        ReDim Preserve RoadTypeObj(RoadTypeCounter)
        RoadTypeObj(RoadTypeCounter) = New RoadTypeClass(0)
        RoadTypeObj(RoadTypeCounter).LoadSprites()
    End Sub

    ''' <summary>
    ''' Deletes road type nr and renumbers. Hexsides that used it are set to -1 by ChangeRoadNr, and
    ''' hexsides with higher road types move down one.
    ''' </summary>
    Sub RemoveRoadType(ByVal nr As Integer)
        RoadTypeObj(nr).Kill()
        ChangeRoadNr(nr, -1)
        If nr < RoadTypeCounter Then
            For i As Integer = nr To RoadTypeCounter - 1
                RoadTypeObj(i) = RoadTypeObj(i + 1)
                ChangeRoadNr(i + 1, i)
            Next
        End If
        RoadTypeCounter -= 1
        If RoadTypeCounter <> -1 Then ReDim Preserve RoadTypeObj(RoadTypeCounter)
    End Sub

    Sub ChangeRoadNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        'Hex Objects
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        For j = 0 To Me.MapWidth
            For k = 0 To Me.MapHeight
                ' Each hex stores one road type for each of its six sides, 0 to 5.
                For i = 0 To 5
                    If Me.HexObj(j, k).RoadType(i) = Oldnr Then Me.HexObj(j, k).RoadType(i) = Newnr
                Next i
            Next k
        Next j


    End Sub

    ''' <summary>
    ''' Appends a river type and loads its sprites, in the same way as AddRoadType.
    ''' </summary>
    Sub AddRiverType()
        RiverTypeCounter += 1
        ReDim Preserve RiverTypeObj(RiverTypeCounter)
        RiverTypeObj(RiverTypeCounter) = New RiverTypeClass(0)
        RiverTypeObj(RiverTypeCounter).LoadSprites()
    End Sub

    ''' <summary>
    ''' Deletes river type nr and renumbers. Hexsides with the removed river get -1, and hexsides
    ''' with higher rivers move down one.
    ''' </summary>
    Sub RemoveRiverType(ByVal nr As Integer)
        RiverTypeObj(nr).Kill()
        ChangeRiverNr(nr, -1)
        If nr < RiverTypeCounter Then
            For i As Integer = nr To RiverTypeCounter - 1
                RiverTypeObj(i) = RiverTypeObj(i + 1)
                ChangeRiverNr(i + 1, i)
            Next
        End If
        RiverTypeCounter -= 1
        If RiverTypeCounter <> -1 Then ReDim Preserve RiverTypeObj(RiverTypeCounter)
    End Sub

    Sub ChangeRiverNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        'Hex Objects
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        For j = 0 To Me.MapWidth
            For k = 0 To Me.MapHeight
                ' Each hex holds one river type for each of its six sides, 0 to 5.
                For i = 0 To 5
                    If Me.HexObj(j, k).RiverType(i) = Oldnr Then Me.HexObj(j, k).RiverType(i) = Newnr
                Next i
            Next k
        Next j
    End Sub

    ''' <summary>
    ''' Adds a regime at index RegimeCounter + 1. Each hex gets a new per-regime entry, with its
    ''' LastLT, LastReg and LastSpr values for that regime set to -1. Each earlier regime is then
    ''' told about the new one through its AddRegime.
    ''' </summary>
    Sub AddRegime()

        'Add Regim Object
        RegimeCounter += 1
        ReDim Preserve RegimeObj(RegimeCounter)
        ' The regime is given its own index, the current research count and the map bounds.
        RegimeObj(RegimeCounter) = New RegimeClass(0, RegimeCounter, ResearchCounter, MapWidth, MapHeight)
        RegimeObj(RegimeCounter).LoadSprites()

        'Add Regim to all HexObj
        For i As Integer = 0 To MapWidth
            For j As Integer = 0 To MapHeight
                ' addnewregime must run first, so that the new index exists in the hex's
                ' per-regime arrays before the three fields are set.
                HexObj(i, j).addnewregime()
                HexObj(i, j).LastLT(RegimeCounter) = -1
                HexObj(i, j).LastReg(RegimeCounter) = -1
                HexObj(i, j).LastSpr(RegimeCounter) = -1
            Next j
        Next i

        'Add all Regimes to new Regim
        If RegimeCounter > 0 Then
            ' The loop stops at RegimeCounter - 1 and leaves out the new regime itself.
            For i As Integer = 0 To RegimeCounter - 1
                RegimeObj(i).AddRegime()
            Next i
        End If


    End Sub

    ''' <summary>
    ''' Deletes regime nr. ChangeRegimeNr(nr, -1) sets hexes it owned to -1 and removes every unit
    ''' of the regime, each with its SFs. Later regimes then shift down with renumbering. Finally
    ''' each hex and each remaining regime drops its per-regime entry for nr.
    ''' </summary>
    Sub RemoveRegime(ByVal nr As Integer)
        'Kill Object
        RegimeObj(nr).Kill()
        'Kill Listings
        ChangeRegimeNr(nr, -1)

        If nr < RegimeCounter Then

            For i As Integer = nr To RegimeCounter - 1
                RegimeObj(i) = RegimeObj(i + 1)
                ChangeRegimeNr(i + 1, i)
            Next i
        End If
        RegimeCounter -= 1
        'Remove Regime from Regimehistory of all HexObj 
        For i As Integer = 0 To MapWidth
            For j As Integer = 0 To MapHeight
                ' removeregime and Removeregime receive the removed regime's original number, nr.
                ' They run after the shift and the counter change.
                HexObj(i, j).removeregime(nr)
            Next j
        Next i
        'Remove Regime from other Regimes
        For i As Integer = 0 To RegimeCounter
            RegimeObj(i).Removeregime(nr)
        Next i
        If RegimeCounter <> -1 Then
            ReDim Preserve RegimeObj(RegimeCounter)
        End If


    End Sub

    ''' <summary>
    ''' Renumbers the regime in hex ownership, units and people colour links. With Newnr = -1, hexes
    ''' get -1, units of the regime are deleted rather than relabelled, and people links become -1.
    ''' </summary>
    Sub ChangeRegimeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)

        'Hex Objects
        For i As Integer = 0 To MapWidth
            For j As Integer = 0 To MapHeight
                If Me.HexObj(i, j).Regime = Oldnr Then Me.HexObj(i, j).Regime = Newnr
            Next j
        Next i
        'LocObj/UnitObj Objects
        For i As Integer = UnitCounter To 0 Step -1
            If UnitObj(i).Regime = Oldnr Then
                If Newnr = -1 Then
                    RemoveUnit(i, Nothing)
                Else
                    UnitObj(i).Regime = Newnr
                End If
            End If
        Next i

        'Peopletype Objects
        For i As Integer = 0 To PeopleCounter
            If Me.PeopleObj(i).RegCol = Oldnr Then Me.PeopleObj(i).RegCol = Newnr
        Next i

    End Sub

    ''' <summary>
    ''' Appends a research field and gives each regime a matching slot through AddResField, so
    ''' regime research data stays aligned with ResearchCounter.
    ''' </summary>
    Sub AddResearch()


        'Add Research Object
        ResearchCounter += 1
        ReDim Preserve ResearchObj(ResearchCounter)
        ResearchObj(ResearchCounter) = New ResearchClass(0)
        ResearchObj(ResearchCounter).LoadSprites()

        'Add new field to regimeobjs
        For i As Integer = 0 To Me.RegimeCounter
            RegimeObj(i).AddResField()
        Next i
    End Sub

    ''' <summary>
    ''' Deletes research field nr. Item and prerequisite references are renumbered, and with nr
    ''' itself they become -1. Each regime then drops slot nr through RemoveResField.
    ''' </summary>
    Sub RemoveResearch(ByVal nr As Integer)

        'Kill Object
        ResearchObj(nr).Kill()

        'Kill Listings
        ChangeResearchNr(nr, -1)

        'Change Rest Up if any
        If nr < ResearchCounter Then
            For i As Integer = nr To ResearchCounter - 1
                ResearchObj(i) = ResearchObj(i + 1)
                ChangeResearchNr(i + 1, i)
            Next i
        End If
        ResearchCounter -= 1

        'Remove the size of the regimeobj with lowest number
        For i As Integer = 0 To RegimeCounter
            RegimeObj(i).RemoveResField(nr)
        Next i

        If ResearchCounter <> -1 Then
            ReDim Preserve ResearchObj(ResearchCounter)
        End If


    End Sub

    Sub ChangeResearchNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)

        'Itemtypes
        For i As Integer = 0 To Me.ItemTypeCounter
            ' Each item type holds five research requirements, indices 0 to 4. Each of them is
            ' renumbered.
            For j As Integer = 0 To 4
                If Me.ItemTypeObj(i).ResFieldNeeded(j) = Oldnr Then Me.ItemTypeObj(i).ResFieldNeeded(j) = Newnr
            Next j
        Next i
        'PreReq
        For i As Integer = 0 To Me.ResearchCounter
            ' Both prerequisite fields of each research are rewritten. A prerequisite on the
            ' removed field becomes -1.
            If Me.ResearchObj(i).PreReq = Oldnr Then Me.ResearchObj(i).PreReq = Newnr
            If Me.ResearchObj(i).PreReq2 = Oldnr Then Me.ResearchObj(i).PreReq2 = Newnr
        Next i

    End Sub

    ''' <summary>
    ''' Appends a location type and loads its sprites.
    ''' </summary>
    Sub AddLocType()
        LocTypeCounter += 1
        ReDim Preserve LocTypeObj(LocTypeCounter)
        LocTypeObj(LocTypeCounter) = New LocationTypeClass(0)
        LocTypeObj(LocTypeCounter).LoadSprites()
    End Sub

    ''' <summary>
    ''' Deletes location type nr. Every location of that type is deleted through ChangeLocTypeNr,
    ''' and location types above it move down one.
    ''' </summary>
    Sub RemoveLocType(ByVal nr As Integer)
        'Kill Object
        LocTypeObj(nr).Kill()
        'Kill Listings
        ChangeLocTypeNr(nr, -1)

        If nr < LocTypeCounter Then
            For i As Integer = nr To LocTypeCounter - 1
                LocTypeObj(i) = LocTypeObj(i + 1)
                ChangeLocTypeNr(i + 1, i)
            Next i
        End If
        LocTypeCounter -= 1
        If LocTypeCounter <> -1 Then
            ReDim Preserve LocTypeObj(LocTypeCounter)
        End If
    End Sub

    Sub ChangeLocTypeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        'LocObj type = -1
        For i As Integer = Me.LocCounter To 0 Step -1
            If Me.LocObj(i).Type = Oldnr Then
                Me.LocObj(i).Type = Newnr
            End If
            ' The -1 test comes after the assignment. A location whose type has just become -1 is
            ' removed, and so is one that already had type -1.
            If Me.LocObj(i).Type = -1 Then
                RemoveLoc(i)
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Appends a location at (x, y) and loads its sprites.
    ''' </summary>
    Sub AddLoc(ByVal x As Integer, ByVal y As Integer)
        LocCounter += 1
        ReDim Preserve LocObj(LocCounter)
        LocObj(LocCounter) = New LocationClass(0)
        LocObj(LocCounter).LoadSprites()
        LocObj(LocCounter).X = x
        LocObj(LocCounter).Y = y
    End Sub

    ''' <summary>
    ''' Deletes location nr. Hexes pointing at it get -1, and hexes pointing at higher locations are
    ''' renumbered down one.
    ''' </summary>
    Sub RemoveLoc(ByVal nr As Integer)
        'Kill Object
        LocObj(nr).Kill()
        'Kill Listings
        ChangeLocNr(nr, -1)



        If nr < LocCounter Then
            For i As Integer = nr To LocCounter - 1
                LocObj(i) = LocObj(i + 1)
                ChangeLocNr(i + 1, i)
            Next
        End If

        LocCounter -= 1
        If LocCounter <> -1 Then ReDim Preserve LocObj(LocCounter)
    End Sub

    Sub ChangeLocNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        'HexObj type = -1
        For i As Integer = 0 To Me.MapWidth
            For j As Integer = 0 To Me.MapHeight
                ' The shown code tracks location indices only in the hex Location field.
                If Me.HexObj(i, j).Location = Oldnr Then Me.HexObj(i, j).Location = Newnr
            Next j
        Next i
    End Sub
    ''' <summary>
    ''' Appends an event. When insert names an earlier event, the new event is placed right after
    ''' it. Worked case with events 0 to 4 and insert = 1: the counter becomes 5, events 2 to 4 move
    ''' to 3 to 5, action card links follow them, and a fresh event goes into slot 2.
    ''' </summary>
    Sub AddEvent(Optional ByVal insert As Integer = -1)

        EventCounter += 1

        ReDim Preserve EventObj(EventCounter)
        'Event Obj
        EventObj(EventCounter) = New EventClass(0)

        ' The counter has already been raised here. When insert is the old last index,
        ' EventCounter - 1, appending at the end already puts the new event right after it, so
        ' nothing moves.
        If insert > -1 AndAlso insert < EventCounter - 1 Then
            ' The loop runs from the top down. Renumbering i - 1 to i upward would carry a card
            ' link again on the next pass, for example from 2 to 3 and then from 3 to 4.
            For i As Integer = EventCounter To insert + 2 Step -1
                EventObj(i) = EventObj(i - 1)
                ChangeEventNr2(i - 1, i)
            Next i
            EventObj(insert + 1) = New EventClass(0)
        End If


    End Sub

    ''' <summary>
    ''' Action cards hold an event index in ExecuteEvent. This moves links from fromnr to toonr, and
    ''' fromnr = -1 is never matched.
    ''' </summary>
    Sub ChangeEventNr2(ByVal fromnr As Integer, ByVal toonr As Integer)
        For i As Integer = 0 To Me.ActionCardCounter
            If Me.ActionCardObj(i).ExecuteEvent = fromnr Then Me.ActionCardObj(i).ExecuteEvent = toonr
        Next
    End Sub
    ''' <summary>
    ''' Swaps the two event numbers in action card links, so a swap of two events keeps each card on
    ''' its own event.
    ''' </summary>
    Sub ChangeEventSwitchNr(ByVal fromnr As Integer, ByVal toonr As Integer)
        For i As Integer = 0 To Me.ActionCardCounter
            If Me.ActionCardObj(i).ExecuteEvent = fromnr Then
                Me.ActionCardObj(i).ExecuteEvent = toonr
            ElseIf Me.ActionCardObj(i).ExecuteEvent = toonr Then
                Me.ActionCardObj(i).ExecuteEvent = fromnr
            End If
        Next
    End Sub


    ''' <summary>
    ''' Deletes event nr. Links to it become -1, and the events after it shift down while links are
    ''' renumbered upward. In that order each link moves only once.
    ''' </summary>
    Sub RemoveEvent(ByVal nr As Integer)
        ChangeEventNr2(nr, -1)
        If nr < EventCounter Then
            For i As Integer = nr To EventCounter - 1
                EventObj(i) = EventObj(i + 1)
                ChangeEventNr2(i + 1, i)
            Next
        End If

        EventCounter -= 1
        If EventCounter <> -1 Then ReDim Preserve EventObj(EventCounter)

    End Sub

    ''' <summary>
    ''' Swaps event nr with the next one. Clones are stored, so both slots end up holding new
    ''' objects. Card links are swapped to match. Nothing happens when nr is the last index.
    ''' </summary>
    Sub eventdown(ByVal nr As Integer)
        If nr < EventCounter And nr > -1 Then
            Dim temp As EventClass
            temp = EventObj(nr).Clone
            EventObj(nr) = EventObj(nr + 1).Clone
            EventObj(nr + 1) = temp
            ChangeEventSwitchNr(nr, nr + 1)
        End If
    End Sub
    ''' <summary>
    ''' Swaps event nr with the previous one, through clones and a swap of card links. Nothing
    ''' happens for nr 0.
    ''' </summary>
    Sub eventup(ByVal nr As Integer)
        If nr > 0 Then
            Dim temp As EventClass
            temp = EventObj(nr).Clone
            EventObj(nr) = EventObj(nr - 1).Clone
            EventObj(nr - 1) = temp
            ChangeEventSwitchNr(nr, nr - 1)
        End If
    End Sub

    ''' <summary>
    ''' Appends a people type and loads its sprites.
    ''' </summary>
    Sub AddPeople()

        PeopleCounter += 1

        ReDim Preserve PeopleObj(PeopleCounter)
        'Peopletype Obj
        PeopleObj(PeopleCounter) = New PeopleClass(0)

        PeopleObj(PeopleCounter).LoadSprites()
    End Sub

    ''' <summary>
    ''' Deletes people type nr. Every location, SF and regime that used it is moved to people 0, and
    ''' higher people indices are renumbered down one.
    ''' </summary>
    Sub RemovePeople(ByVal nr As Integer)


        'Kill Listings
        PeopleObj(nr).Kill()

        ChangePeopleNr(nr, -1)


        If nr < PeopleCounter Then
            For i As Integer = nr To PeopleCounter - 1
                PeopleObj(i) = PeopleObj(i + 1)
                ChangePeopleNr(i + 1, i)
            Next i
        End If
        PeopleCounter -= 1

        If PeopleCounter <> -1 Then ReDim Preserve PeopleObj(PeopleCounter)
    End Sub

    Sub ChangePeopleNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        'If removing people the location and SFs people is set to 0 too
        If Newnr = -1 Then Newnr = 0
        'Loctype Objects
        For i As Integer = 0 To Me.LocCounter
            If Me.LocObj(i).People = Oldnr Then Me.LocObj(i).People = Newnr
        Next i
        'SFtype Objects
        For i As Integer = 0 To Me.SFCounter
            If Me.SFObj(i).People = Oldnr Then Me.SFObj(i).People = Newnr
        Next i
        'RegimeType Objects
        For i As Integer = 0 To Me.RegimeCounter
            If Me.RegimeObj(i).People = Oldnr Then Me.RegimeObj(i).People = Newnr
        Next i
    End Sub

    ''' <summary>
    ''' Appends an item type and loads its sprites.
    ''' </summary>
    Sub AddItemType()

        'Add Item Object
        ItemTypeCounter += 1
        ReDim Preserve ItemTypeObj(ItemTypeCounter)
        ItemTypeObj(ItemTypeCounter) = New ItemTypeClass(0)
        ItemTypeObj(ItemTypeCounter).LoadSprites()
    End Sub

    ''' <summary>
    ''' Deletes item type nr. Blocks links to it become -1, and higher item links are renumbered
    ''' down one.
    ''' </summary>
    Sub RemoveItemType(ByVal nr As Integer)

        'Kill Object
        ItemTypeObj(nr).Kill()

        'Kill Listings
        ChangeItemTypeNr(nr, -1)

        'Change Rest Up if any
        If nr < ItemTypeCounter Then
            For i As Integer = nr To ItemTypeCounter - 1
                ItemTypeObj(i) = ItemTypeObj(i + 1)
                ChangeItemTypeNr(i + 1, i)
            Next i
        End If
        ItemTypeCounter -= 1

        If ItemTypeCounter <> -1 Then
            ReDim Preserve ItemTypeObj(ItemTypeCounter)
        End If

    End Sub

    Sub ChangeItemTypeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)

        For i As Integer = 0 To Me.ItemTypeCounter
            ' In the shown code, Blocks is the only item-to-item link that is renumbered.
            If Me.ItemTypeObj(i).Blocks = Oldnr Then Me.ItemTypeObj(i).Blocks = Newnr
        Next i

    End Sub

    ''' <summary>
    ''' Appends an action card. Unlike the other Add methods, it loads no sprites.
    ''' </summary>
    Sub AddActionCard()
        ActionCardCounter += 1
        ReDim Preserve ActionCardObj(ActionCardCounter)
        ActionCardObj(ActionCardCounter) = New ActionCardClass()

    End Sub

    ''' <summary>
    ''' Deletes action card nr from every regime's hand and closes the gap, renumbering hand entries
    ''' that hold higher cards.
    ''' </summary>
    Sub RemoveActionCard(ByVal nr As Integer)

        'Change Map&Regimes Related Listings
        ChangeActionCardNr(nr, -1)

        'Change Rest Up if any
        If nr < ActionCardCounter Then
            For i As Integer = nr To ActionCardCounter - 1
                ActionCardObj(i) = ActionCardObj(i + 1)
                ChangeActionCardNr(i + 1, i)
            Next i
        End If
        ActionCardCounter -= 1

        If ActionCardCounter <> -1 Then
            ReDim Preserve ActionCardObj(ActionCardCounter)
        End If

    End Sub

    Sub ChangeActionCardNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)

        For i As Integer = 0 To Me.RegimeCounter
            ' The loop counts down because RegimeObj.RemoveActionCard(j) is called with a
            ' position, so entries still to be checked lie below j. With Newnr above -1, the
            ' entries are only renamed.
            For j As Integer = Me.RegimeObj(i).ActionCardCounter To 0 Step -1
                If Newnr > -1 Then 'don't remove.. just change
                    If Me.RegimeObj(i).ActionCard(j) = Oldnr Then Me.RegimeObj(i).ActionCard(j) = Newnr
                Else
                    If Me.RegimeObj(i).ActionCard(j) = Oldnr Then Me.RegimeObj(i).RemoveActionCard(j)
                End If

            Next j
        Next i

    End Sub

    ''' <summary>
    ''' Writes the scenario for BinaryFormatter, one named value per field, counters next to their
    ''' arrays. The loading constructor has to read the same key names. Renaming a key on one side
    ''' breaks loading files written under the other name.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements ISerializable.GetObjectData


        'Serialize This Object
        Version = CONSTVERSION
        ' Version was stamped with CONSTVERSION just before this line, so a saved file always
        ' carries the version of the code that wrote it.
        info.AddValue("Name", Name)
        info.AddValue("Description", Description)
        info.AddValue("Turn", Turn)
        info.AddValue("StepNr", StepNr)
        info.AddValue("Round", Round)
        info.AddValue("MapWidth", MapWidth)
        info.AddValue("MapHeight", MapHeight)
        info.AddValue("ShrowdOn", ShrowdOn)
        info.AddValue("FOWOn", FOWOn)
        info.AddValue("ResMod", ResMod)
        ' The whole two-dimensional hex array is written as one value, and its bounds come back
        ' with it on load.
        info.AddValue("HexObj", HexObj)

        info.AddValue("LandscapeTypeCounter", LandscapeTypeCounter)
        info.AddValue("LandscapeTypeObj", LandscapeTypeObj)

        info.AddValue("RoadTypeCounter", RoadTypeCounter)
        info.AddValue("RoadTypeObj", RoadTypeObj)

        info.AddValue("RegimeCounter", RegimeCounter)
        info.AddValue("RegimeObj", RegimeObj)

        info.AddValue("UnitCounter", UnitCounter)
        info.AddValue("UnitObj", UnitObj)

        info.AddValue("SFCounter", SFCounter)
        info.AddValue("SFObj", SFObj)


        info.AddValue("SFTypeCounter", SFTypeCounter)
        info.AddValue("SFTypeObj", SFTypeObj)

        info.AddValue("StringCounter", StringCounter)
        info.AddValue("TempString", TempString)

        info.AddValue("LocTypeCounter", LocTypeCounter)
        info.AddValue("LocTypeObj", LocTypeObj)

        info.AddValue("LocCounter", LocCounter)
        info.AddValue("LocObj", LocObj)

        info.AddValue("ItemTypeCounter", ItemTypeCounter)
        info.AddValue("ItemTypeObj", ItemTypeObj)

        info.AddValue("PeopleCounter", PeopleCounter)
        info.AddValue("PeopleObj", PeopleObj)

        info.AddValue("GameSlot", GameSlot)
        info.AddValue("GameSlotName", GameSlotName)
        info.AddValue("RegimeSlotName", RegimeSlotName)


        ' RuleString is not written. The loading constructor rebuilds it with
        ' SetDefaultRules(True).
        info.AddValue("RuleCounter", RuleCounter)
        info.AddValue("RuleVar", RuleVar)
        info.AddValue("RuleGroup", RuleGroup)

        info.AddValue("RiverTypeCounter", RiverTypeCounter)
        info.AddValue("RiverTypeObj", RiverTypeObj)

        info.AddValue("BridgeObj", BridgeObj)


        info.AddValue("ActionCardCounter", ActionCardCounter)
        info.AddValue("ActionCardObj", ActionCardObj)

        info.AddValue("ResearchCounter", ResearchCounter)
        info.AddValue("ResearchObj", ResearchObj)

        info.AddValue("EventCounter", EventCounter)
        ' Only the event picture names and numbers are saved here. The check and exec name tables
        ' are rebuilt on load by SetEventNames.
        info.AddValue("EventObj", EventObj)

        info.AddValue("EventPicCounter", EventPicCounter)
        info.AddValue("EventPicName", EventPicName)
        info.AddValue("EventPicNr", EventPicNr)

        info.AddValue("LoadPass", LoadPass)
        info.AddValue("EditPass", EditPass)
        info.AddValue("MasterFile", MasterFile)


        info.AddValue("VPWin", VPWin)
        info.AddValue("Winner", Winner)

        info.AddValue("PasswordsOn", PasswordsOn)
        info.AddValue("InTurn", InTurn)

        info.AddValue("Version", Version)
        info.AddValue("AlternateRound", AlternateRound)

        info.AddValue("StartData", StartData)

        info.AddValue("AutoCombat", AutoCombat)
        info.AddValue("ResCostMod", ResCostMod)
        info.AddValue("SupplyMultiplier", SupplyMultiplier)
        info.AddValue("PPMultiplier", PPMultiplier)
        info.AddValue("AsOn", ASOn)

        info.AddValue("RegimeSlotShow", RegimeSlotShow)
        info.AddValue("GameSlotShow", GameSlotShow)

        info.AddValue("NoPlayChoice", NoPlayChoice)
        info.AddValue("NoAIAdvice", NoAIAdvice)

        info.AddValue("PBEM", PBEM)

        info.AddValue("ScreenShotOn", ScreenShotOn)
        info.AddValue("CreatedWithShrowd", CreatedWithShrowd)
        info.AddValue("ShrowdPeek", ShrowdPeek)
        info.AddValue("Variants", Variants)

        info.AddValue("MoveTypePenalty", MoveTypePenalty)
        info.AddValue("UnitTypePenalty", UnitTypePenalty)
        info.AddValue("WheaterColor", WheaterColor)
        info.AddValue("Designer", Designer)
        info.AddValue("Designer2", Designer2)

        info.AddValue("MasterfileReadPeople", MasterfileReadPeople)

        info.AddValue("GameID", GameID)

        info.AddValue("AutoSave", AutoSave)
        info.AddValue("MapLoop", MapLoop)
        info.AddValue("LoadGame", LoadGame)
        info.AddValue("TerrorMode", TerrorMode)


    End Sub

    ''' <summary>
    ''' Rebuilds a DataClass from a saved file. It first compares the file's Version with
    ''' CONSTVERSION and shows a message box when they differ. Loading goes on either way. Each
    ''' list's counter is read before its array, and some later fields are read inside Try blocks so
    ''' files without them still load.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        'Check Version
        Version = info.GetInt32("Version")
        If Version < CONSTVERSION Then
            MsgBox("You are loading a saved file from a lower version (" & Str(Version) & ") than the current version (" & Str(CONSTVERSION) & ").", MsgBoxStyle.OkOnly, "Version Check")
        ElseIf Version > CONSTVERSION Then
            MsgBox("You are loading a saved file from a higher version (" & Str(Version) & ") than the current version (" & Str(CONSTVERSION) & "). YOU SHOULD INSTALL THE LATEST PATCH!", MsgBoxStyle.OkOnly, "Version Check")
        End If
        ' The file's version is copied into DrawMod.TGame.Data, the data object the game currently
        ' holds, not this new instance. That object must exist at this point.
        DrawMod.TGame.Data.Version = Version

        'Deserialize This Object
        Name = info.GetString("Name")
        Description = info.GetString("Description")
        Turn = info.GetInt32("Turn")
        StepNr = info.GetInt32("StepNr")
        Round = info.GetInt32("Round")
        MapWidth = info.GetInt32("MapWidth")
        MapHeight = info.GetInt32("MapHeight")
        ShrowdOn = info.GetBoolean("ShrowdOn")
        FOWOn = info.GetBoolean("FOWOn")
        ResMod = info.GetInt32("ResMod")
        ' ReDim here only supplies an array whose GetType() names the expected type. GetValue
        ' replaces it right after with the array stored in the file.
        ReDim HexObj(MapWidth, MapHeight)
        HexObj = CType(info.GetValue("HexObj", HexObj.GetType()), HexClass(,))

        LandscapeTypeCounter = info.GetInt32("LandscapeTypeCounter")
        ' A counter of -1 still gets a one-slot array, so that GetType() has an instance to run
        ' on.
        If LandscapeTypeCounter > -1 Then
            ReDim LandscapeTypeObj(LandscapeTypeCounter)
        Else
            ReDim LandscapeTypeObj(0)
        End If
        LandscapeTypeObj = CType(info.GetValue("LandscapeTypeObj", LandscapeTypeObj.GetType()), LandscapeTypeClass())

        RoadTypeCounter = info.GetInt32("RoadTypeCounter")
        If RoadTypeCounter > -1 Then
            ReDim RoadTypeObj(RoadTypeCounter)
        Else
            ReDim RoadTypeObj(0)
        End If
        RoadTypeObj = CType(info.GetValue("RoadTypeObj", RoadTypeObj.GetType()), RoadTypeClass())

        RegimeCounter = info.GetInt32("RegimeCounter")
        If RegimeCounter > -1 Then
            ReDim RegimeObj(RegimeCounter)
        Else
            ReDim RegimeObj(0)
        End If
        RegimeObj = CType(info.GetValue("RegimeObj", RegimeObj.GetType()), RegimeClass())

        UnitCounter = info.GetInt32("UnitCounter")
        If UnitCounter > -1 Then
            ReDim UnitObj(UnitCounter)
        Else
            ReDim UnitObj(0)
        End If
        UnitObj = CType(info.GetValue("UnitObj", UnitObj.GetType()), UnitClass())

        SFCounter = info.GetInt32("SFCounter")
        If SFCounter > -1 Then
            ReDim SFObj(SFCounter)
        Else
            ReDim SFObj(0)
        End If
        SFObj = CType(info.GetValue("SFObj", SFObj.GetType()), SFClass())

        SFTypeCounter = info.GetInt32("SFTypeCounter")
        If SFTypeCounter > -1 Then
            ReDim SFTypeObj(SFTypeCounter)
        Else
            ReDim SFTypeObj(0)
        End If
        SFTypeObj = CType(info.GetValue("SFTypeObj", SFTypeObj.GetType()), SFTypeClass())

        StringCounter = info.GetInt32("StringCounter")
        ReDim TempString(StringCounter)
        TempString = CType(info.GetValue("TempString", TempString.GetType()), String())

        LocTypeCounter = info.GetInt32("LocTypeCounter")
        ' From here on several lists ReDim without a -1 check. In VB, ReDim with upper bound -1
        ' gives an empty array, which still has the right type for GetValue.
        ReDim LocTypeObj(LocTypeCounter)
        LocTypeObj = CType(info.GetValue("LocTypeObj", LocTypeObj.GetType()), LocationTypeClass())

        LocCounter = info.GetInt32("LocCounter")
        ReDim LocObj(LocCounter)
        LocObj = CType(info.GetValue("LocObj", LocObj.GetType()), LocationClass())

        ActionCardCounter = info.GetInt32("ActionCardCounter")
        ' With no cards saved, the file's value is not read and the array keeps one empty slot.
        If ActionCardCounter > -1 Then
            ReDim ActionCardObj(ActionCardCounter)
            ActionCardObj = CType(info.GetValue("ActionCardObj", ActionCardObj.GetType()), ActionCardClass())
        Else
            ReDim ActionCardObj(0)
        End If

        ItemTypeCounter = info.GetInt32("ItemTypeCounter")
        ReDim ItemTypeObj(ItemTypeCounter)
        ItemTypeObj = CType(info.GetValue("ItemTypeObj", ItemTypeObj.GetType()), ItemTypeClass())

        PeopleCounter = info.GetInt32("PeopleCounter")
        ReDim PeopleObj(PeopleCounter)
        PeopleObj = CType(info.GetValue("PeopleObj", PeopleObj.GetType()), PeopleClass())

        GameSlot = CType(info.GetValue("GameSlot", GameSlot.GetType()), Integer())
        GameSlotName = CType(info.GetValue("GameSlotName", GameSlotName.GetType()), String())
        RegimeSlotName = CType(info.GetValue("RegimeSlotName", RegimeSlotName.GetType()), String())

        RiverTypeCounter = info.GetInt32("RiverTypeCounter")
        ReDim RiverTypeObj(RiverTypeCounter)
        RiverTypeObj = CType(info.GetValue("RiverTypeObj", RiverTypeObj.GetType()), RiverTypeClass())

        ' The bridge array is read whole. LoadGraphics expects at least slot 0 to be filled.
        ReDim BridgeObj(0)
        BridgeObj = CType(info.GetValue("BridgeObj", BridgeObj.GetType()), BridgeClass())

        ResearchCounter = info.GetInt32("ResearchCounter")
        If ResearchCounter > -1 Then
            ReDim ResearchObj(ResearchCounter)
        Else
            ReDim ResearchObj(0)
        End If
        ResearchObj = CType(info.GetValue("ResearchObj", ResearchObj.GetType()), ResearchClass())

        EventCounter = info.GetInt32("EventCounter")
        If EventCounter > -1 Then
            ReDim EventObj(EventCounter)
        Else
            ReDim EventObj(0)
        End If
        EventObj = CType(info.GetValue("EventObj", EventObj.GetType()), EventClass())

        EventPicCounter = info.GetInt32("EventPicCounter")
        If EventPicCounter > -1 Then
            ReDim EventPicName(EventPicCounter)
            ReDim EventPicNr(EventPicCounter)
        Else
            ReDim EventPicName(0)
            ReDim EventPicNr(0)
        End If
        ' EventPicLoadSprites fills EventPicNr again from these names.
        EventPicName = CType(info.GetValue("EventPicName", EventPicName.GetType()), String())

        LoadPass = info.GetString("LoadPass")
        EditPass = info.GetString("EditPass")
        MasterFile = info.GetString("MasterFile")

        VPWin = info.GetInt32("VPWin")
        Winner = info.GetInt32("Winner")

        RuleVar = CType(info.GetValue("RuleVar", RuleVar.GetType()), Single())
        RuleGroup = CType(info.GetValue("RuleGroup", RuleGroup.GetType()), Integer())
        ' RuleVar values come from the file. Names and groups of known rules are then reset from
        ' code, so added or renamed rules show their current labels.
        SetDefaultRules(True)

        PasswordsOn = info.GetBoolean("PasswordsOn")
        InTurn = info.GetBoolean("InTurn")
        AlternateRound = info.GetInt32("AlternateRound")
        StartData = info.GetDateTime("StartData")

        AutoCombat = info.GetBoolean("AutoCombat")
        ResCostMod = info.GetSingle("ResCostMod")
        SupplyMultiplier = info.GetSingle("SupplyMultiplier")
        PPMultiplier = info.GetSingle("PPMultiplier")
        ASOn = info.GetBoolean("AsOn")

        RegimeSlotShow = CType(info.GetValue("RegimeSlotShow", RegimeSlotShow.GetType()), Boolean())
        GameSlotShow = CType(info.GetValue("GameSlotShow", RegimeSlotShow.GetType()), Boolean())

        NoPlayChoice = info.GetBoolean("NoPlayChoice")
        NoAIAdvice = info.GetBoolean("NoAIAdvice")
        PBEM = info.GetBoolean("PBEM")
        ScreenShotOn = info.GetBoolean("ScreenShotOn")
        CreatedWithShrowd = info.GetBoolean("CreatedWithShrowd")
        ShrowdPeek = info.GetBoolean("ShrowdPeek")
        Variants = CType(info.GetValue("Variants", Variants.GetType()), Integer())

        MoveTypePenalty = CType(info.GetValue("MoveTypePenalty", MoveTypePenalty.GetType()), Integer())
        UnitTypePenalty = CType(info.GetValue("UnitTypePenalty", UnitTypePenalty.GetType()), Integer())
        WheaterColor = CType(info.GetValue("WheaterColor", WheaterColor.GetType()), Integer())
        Designer = info.GetString("Designer")
        Designer2 = info.GetString("Designer2")

        MasterfileReadPeople = info.GetBoolean("MasterfileReadPeople")

        ' SerializationInfo throws when a key is missing. Files saved before a key existed
        ' therefore land in Catch and get the default.
        Try
            MapLoop = info.GetBoolean("MapLoop")
        Catch ex As Exception
            MapLoop = False
        End Try

        Try
            TerrorMode = info.GetBoolean("TerrorMode")
        Catch ex As Exception
            TerrorMode = False
        End Try

        ' The check and exec catalogues are not saved, so they are rebuilt from the running code.
        SetEventNames()
        ' This runs after the version checks, so from here on the object reports the running
        ' version, and the next save writes that version.
        Version = CONSTVERSION

        Try
            GameID = info.GetInt32("GameID")
        Catch ex As Exception
            GameID = -1
        End Try

        Try
            LoadGame = info.GetString("LoadGame")
        Catch ex As Exception
            LoadGame = ""
        End Try

    End Sub

    ''' <summary>
    ''' Writes this object to fileloc with BinaryFormatter, which calls GetObjectData.
    ''' FileMode.Create replaces any existing file.
    ''' </summary>
    Sub serialize(ByVal fileloc As String)

        Dim x As New IO.FileStream(fileloc, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.ReadWrite)

        Dim formatter As New BinaryFormatter()
        formatter.Serialize(x, Me)
        x.Close()

    End Sub

    ''' <summary>
    ''' Reads a DataClass from fileloc. The object itself is built by the protected constructor
    ''' above.
    ''' </summary>
    Shared Function deserialize(ByVal fileloc As String) As DataClass

        Dim x As New IO.FileStream(fileloc, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Dim formatter As New BinaryFormatter()
        ' The binder limits which types the file may name, so a file that names any other type
        ' makes Deserialize throw.
        formatter.Binder = New SaveFileBinder()
        deserialize = CType(formatter.Deserialize(x), DataClass)
        x.Flush()
        x.Close()
        ' A stored 0 for rule 306 is replaced with 0.3, the default set in SetDefaultRules.
        If deserialize.RuleVar(306) = 0 Then deserialize.RuleVar(306) = 0.3

    End Function

    ''' <summary>
    ''' Lets a scenario or saved game file name only the game's own classes, so a file from elsewhere can build no other type.
    ''' </summary>
    Private Class SaveFileBinder
        Inherits SerializationBinder
        ''' <summary>
        ''' Returns a type only when the assembly's simple name matches the one DataClass is
        ''' compiled into and that assembly resolves typeName. In every other case it throws a
        ''' SerializationException, which makes Deserialize fail.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            If New Reflection.AssemblyName(assemblyName).Name = GetType(DataClass).Assembly.GetName().Name Then
                Dim found As Type = GetType(DataClass).Assembly.GetType(typeName)
                If Not found Is Nothing Then Return found
            End If
            Throw New SerializationException("The file holds a type that is not part of a scenario: " & typeName)
        End Function
    End Class

    ''' <summary>
    ''' Empties BitmapStore and reloads sprites for landscape, road, SF type, regime, river and
    ''' people types, the bridge and the event pictures. Sprite IDs held by any other objects are
    ''' invalid after the clear until those objects load again.
    ''' </summary>
    Sub LoadGraphics()


        BitmapStore.DeleteAllBitmaps()
        'Add/load All Sprites
        Dim i As Integer
        If LandscapeTypeCounter > -1 Then
            For i = 0 To LandscapeTypeCounter
                LandscapeTypeObj(i).LoadSprites()
            Next i
        End If
        If RoadTypeCounter > -1 Then
            For i = 0 To RoadTypeCounter
                RoadTypeObj(i).LoadSprites()
            Next i
        End If
        If SFTypeCounter > -1 Then
            For i = 0 To SFTypeCounter
                SFTypeObj(i).LoadSprites()
            Next i
        End If
        If RegimeCounter > -1 Then
            For i = 0 To RegimeCounter
                RegimeObj(i).LoadSprites()
            Next i
        End If
        If RiverTypeCounter > -1 Then
            For i = 0 To RiverTypeCounter
                RiverTypeObj(i).LoadSprites()
            Next i
        End If
        If PeopleCounter > -1 Then
            For i = 0 To PeopleCounter
                PeopleObj(i).LoadSprites()
            Next i
        End If
        ' BridgeObj(0) must not be Nothing here. The constructor fills it, and loading reads the
        ' saved array.
        BridgeObj(0).LoadSprites()

        EventPicLoadSprites()

    End Sub
    ''' <summary>
    ''' Releases the bitmaps of all event pictures but keeps their names and the counter, so
    ''' EventPicLoadSprites can load them again.
    ''' </summary>
    Sub EventPicKill()
        For i As Integer = 0 To EventPicCounter
            BitmapStore.RemoveBitmapNr(EventPicNr(i))
        Next
    End Sub
    Sub EventPicReplaceprite(ByVal nr As Integer, ByVal filename As String)
        'for mod only
        EventPicName(nr) = filename
        ' ReloadFile gets the old ID and returns the ID to keep from now on, so the stored number
        ' is replaced with its result.
        EventPicNr(nr) = BitmapStore.ReloadFile(EventPicNr(nr), filename)


    End Sub

    ''' <summary>
    ''' Loads each event picture file by its saved name and stores the returned BitmapStore ID at
    ''' the same index.
    ''' </summary>
    Sub EventPicLoadSprites()
        If EventPicCounter = -1 Then Exit Sub

        For i As Integer = 0 To EventPicCounter
            EventPicNr(i) = BitmapStore.AddFile(EventPicName(i), False)
        Next i

    End Sub

    ''' <summary>
    ''' Deletes event picture nr. Action cards that showed it get -1, and cards showing higher
    ''' pictures are renumbered down one.
    ''' </summary>
    Sub RemoveEventPic(ByVal nr As Integer)

        'Change Map&Regimes Related Listings
        ChangeEventNr(nr, -1)

        Dim i As Integer
        'Change Rest Up if any
        If nr < EventPicCounter Then
            For i = nr To EventPicCounter - 1
                EventPicName(i) = EventPicName(i + 1)
                EventPicNr(i) = EventPicNr(i + 1)
                ChangeEventNr(i + 1, i)
            Next i

            ' The counter and both arrays shrink together, so EventPicName and EventPicNr keep the
            ' same length.
            EventPicCounter -= 1

            ReDim Preserve EventPicName(EventPicCounter)
            ReDim Preserve EventPicNr(EventPicCounter)


        Else
            ' When nr is the last picture, its slot is cleared and the counter drops, but the
            ' arrays keep their size.
            EventPicName(nr) = ""
            EventPicNr(nr) = -1
            EventPicCounter -= 1
        End If

    End Sub


    ''' <summary>
    ''' Appends a picture name and loads its bitmap at once, so EventPicName and EventPicNr grow in
    ''' step.
    ''' </summary>
    Sub AddEventPic(ByVal filename As String)
        EventPicCounter += 1
        ReDim Preserve EventPicName(EventPicCounter)
        ReDim Preserve EventPicNr(EventPicCounter)

        EventPicName(EventPicCounter) = filename
        EventPicNr(EventPicCounter) = BitmapStore.AddFile(filename, False)
    End Sub

    ''' <summary>
    ''' Renumbers the EventPicNr field of action cards, which holds an event picture index, from
    ''' oldnr to newnr.
    ''' </summary>
    Sub ChangeEventNr(ByVal oldnr As Integer, newnr As Integer)

        For i As Integer = 0 To Me.ActionCardCounter
            If Me.ActionCardObj(i).EventPicNr = oldnr Then
                Me.ActionCardObj(i).EventPicNr = newnr
            End If
        Next

    End Sub

    ''' <summary>
    ''' This value is stamped into each save and compared with the file's Version on load.
    ''' </summary>
    Public Const CONSTVERSION As Integer = 110


    Public Name As String
    Public Description As String
    Public Designer As String
    Public Designer2 As String
    Public Round As Integer
    Public Version As Integer
    Public Turn As Integer
    Public InTurn As Boolean
    Public StepNr As Integer
    ''' <summary>
    ''' These five slot arrays have 500 entries, indices 0 to 499, from LocTypeGroup1 - 1.
    ''' </summary>
    Public GameSlot(LocTypeGroup1 - 1) As Integer
    Public GameSlotName(LocTypeGroup1 - 1) As String
    Public GameSlotShow(LocTypeGroup1 - 1) As Boolean
    Public RegimeSlotName(LocTypeGroup1 - 1) As String
    Public RegimeSlotShow(LocTypeGroup1 - 1) As Boolean
    ''' <summary>
    ''' Slotcounter equals the upper bound of the slot arrays above.
    ''' </summary>
    Public Const Slotcounter As Integer = 499
    Public ShrowdOn As Boolean
    Public FOWOn As Boolean
    Public ASOn As Boolean
    Public ResMod As Integer
    Public LoadPass, EditPass, MasterFile As String
    Public Winner As Integer
    Public VPWin As Integer
    Public PasswordsOn As Boolean
    Public PBEM As Boolean
    Public ScreenShotOn As Boolean
    Public CreatedWithShrowd As Boolean
    Public ShrowdPeek As Boolean
    Public AutoSave As Boolean

    'Data
    Public MapWidth As Integer
    Public MapHeight As Integer
    ''' <summary>
    ''' HexObj is indexed as (x, y), with x from 0 to MapWidth and y from 0 to MapHeight, both
    ''' inclusive.
    ''' </summary>
    Public HexObj(,) As HexClass = New HexClass(0, 0) {}
    ''' <summary>
    ''' In each counter and array pair below, the counter is the highest live index and -1 means
    ''' empty, while the array keeps at least one slot.
    ''' </summary>
    Public LandscapeTypeCounter As Integer
    Public LandscapeTypeObj() As LandscapeTypeClass = New LandscapeTypeClass(0) {}
    Public RoadTypeCounter As Integer
    Public RoadTypeObj() As RoadTypeClass = New RoadTypeClass(0) {}
    Public RegimeCounter As Integer
    Public RegimeObj() As RegimeClass = New RegimeClass(0) {}
    Public UnitCounter As Integer
    Public UnitObj() As UnitClass = New UnitClass(0) {}
    Public SFCounter As Integer
    Public SFObj() As SFClass = New SFClass(0) {}
    Public SFTypeCounter As Integer
    Public SFTypeObj() As SFTypeClass = New SFTypeClass(0) {}
    Public LocTypeCounter As Integer
    Public LocTypeObj() As LocationTypeClass = New LocationTypeClass(0) {}
    Public LocCounter As Integer
    Public LocObj() As LocationClass = New LocationClass(0) {}
    Public ItemTypeCounter As Integer
    Public ItemTypeObj() As ItemTypeClass = New ItemTypeClass(0) {}
    Public PeopleCounter As Integer
    Public PeopleObj() As PeopleClass = New PeopleClass(0) {}

    ''' <summary>
    ''' StringCounter matches the upper bound of TempString and is saved with it.
    ''' </summary>
    Public StringCounter As Integer = 1000
    Public TempString(1000) As String
    ''' <summary>
    ''' The rule arrays run in parallel over indices 0 to RuleCounter. Only RuleVar and RuleGroup
    ''' are saved.
    ''' </summary>
    Public RuleVar(1000) As Single
    Public RuleString(1000) As String
    Public RuleGroup(1000) As Integer
    Public RuleCounter As Integer = 1000
    Public RiverTypeCounter As Integer
    Public RiverTypeObj() As RiverTypeClass = New RiverTypeClass(0) {}
    Public BridgeObj() As BridgeClass = New BridgeClass(0) {}
    'Action Cards
    Public ActionCardCounter As Integer
    Public ActionCardObj() As ActionCardClass = New ActionCardClass(0) {}
    'Research
    Public ResearchCounter As Integer
    Public ResearchObj() As ResearchClass = New ResearchClass(0) {}
    'Events
    Public EventCounter As Integer
    Public EventObj() As EventClass = New EventClass(0) {}
    Public EventPicCounter As Integer
    Public EventPicName() As String = New String(0) {}
    Public EventPicNr() As Integer = New Integer(0) {}

    ''' <summary>
    ''' The catalogue arrays have 100 entries, indices 0 to 99, from LandscapeGroup1 - 1. Numbering
    ''' of checks and execs starts at 1.
    ''' </summary>
    Public CheckTypeNames(LandscapeGroup1 - 1) As String
    Public ExecTypeNames(LandscapeGroup1 - 1) As String

    ''' <summary>
    ''' The second index, 0 to 4, holds parameter prompts 1 to 4, and index 0 is unused.
    ''' </summary>
    Public CheckTypeVarName(LandscapeGroup1 - 1, 4) As String
    Public CheckTypeVarCount(LandscapeGroup1 - 1) As Integer
    Public CheckTypeCount As Integer

    Public ExecTypeVarName(LandscapeGroup1 - 1, 4) As String
    Public ExecTypeVarCount(LandscapeGroup1 - 1) As Integer
    Public ExecTypeCount As Integer
    Public ExecTypeString(LandscapeGroup1 - 1) As Integer

    ''' <summary>
    ''' TempVar has indices 0 to 999 and is not written by GetObjectData.
    ''' </summary>
    Public TempVar(999) As Integer
    Public AlternateRound As Integer
    Public StartData As Date
    Public AutoCombat As Boolean

    Public PPMultiplier As Single
    Public SupplyMultiplier As Single
    Public ResCostMod As Single



    Public NoPlayChoice As Boolean
    Public NoAIAdvice As Boolean
    Public Variants(9) As Integer

    ''' <summary>
    ''' These paired constants mark index ranges of 100 numbers each. In the shown code,
    ''' LandscapeGroup1 and LocTypeGroup1 size arrays, and MoveGroup2 bounds a loop.
    ''' </summary>
    Public Const MoveGroup1 As Integer = 0
    Public Const MoveGroup2 As Integer = 99
    Public Const LandscapeGroup1 As Integer = 100
    Public Const LandscapeGroup2 As Integer = 199
    Public Const PeopleGroup1 As Integer = 200
    Public Const PeopleGroup2 As Integer = 299
    Public Const ItemGroup1 As Integer = 300
    Public Const ItemGroup2 As Integer = 399
    Public Const SFTypeGroup1 As Integer = 400
    Public Const SFTypeGroup2 As Integer = 499
    Public Const LocTypeGroup1 As Integer = 500
    Public Const LocTypeGroup2 As Integer = 599
    Public MoveTypePenalty(LandscapeGroup1 - 1) As Integer
    Public UnitTypePenalty(LandscapeGroup1 - 1) As Integer
    ''' <summary>
    ''' Three entries, indices 0 to 2, saved and loaded as one array.
    ''' </summary>
    Public WheaterColor(2) As Integer
    Public MasterfileReadPeople As Boolean
    Public MapLoop As Boolean
    ''' <summary>
    ''' Files saved without a GameID load with -1.
    ''' </summary>
    Public GameID As Integer
    Public TerrorMode As Boolean

    ''' <summary>
    ''' Files saved without LoadGame load with an empty string.
    ''' </summary>
    Public LoadGame As String


End Class
