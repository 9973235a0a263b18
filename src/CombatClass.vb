' Resolves one battle on a single target hex as a series of rounds fought by individuals, using
' System.IO only for the closing log file. Init turns an order into a unit roster (UList) and then
' expands it into an individual roster (IList), with one entry per counted member (Qty) of each
' subformation. DoBattle, or repeated DoRound calls, then runs initiative, attacks, retreats,
' capitulation and victory checks until BattleEnded becomes nonzero. EndBattle must be called
' afterwards to write results back into the units, hexes, history, zones of control and the log
' file. All methods share the class fields, and several write-back steps are skipped when
' game.EditObj.CombatSim is set.
Imports System.IO

''' <summary>
''' Holds the state of one battle. UList holds the fighting units and IList the individuals taken
''' from their subformations; both only grow, through ReDim Preserve, and each individual points
''' back to its unit through IUnr (game unit number) and IUlistNr (UList index).
''' </summary>
Public Class CombatClass

    Public game As GameClass

    Public CombatStep As Integer
    ''' <summary>
    ''' Current round number, raised at the start of each DoRound, so it is 0 before the first
    ''' round. Many individual fields (IRetreat, IKilled, ILastHit, ILastTargeted,
    ''' ISuccesfullAttack, ILastAttackDone) store the round in which something happened, so 0 means
    ''' it has not happened yet.
    ''' </summary>
    Public CombatRound As Integer

    ''' <summary>
    ''' Log lines for the current round only. ClearDetail empties it at the start of every round,
    ''' while AddDetail also copies each line into AllDetailString, which is kept for the whole
    ''' battle.
    ''' </summary>
    Public DetailCounter As Integer
    Public DetailString(0) As String

    ''' <summary>
    ''' Player-facing event messages appended by AddBiggy, such as panics, retreats and destroyed
    ''' units; they are recorded only when the combat log preference is on.
    ''' </summary>
    Public BattleCounter As Integer
    Public BattleString(0) As Object

    ''' <summary>
    ''' Log of the whole battle, never cleared between rounds; WriteToFileLog writes it out at the
    ''' end of EndBattle.
    ''' </summary>
    Public AllDetailCounter As Integer
    Public AllDetailString(0) As String

    ''' <summary>
    ''' Every hex touched by the battle: the target first, then attacker positions, interceptor and
    ''' AA positions and retreat destinations. EndBattle uses coord(0), the target, for the main
    ''' history entry and every entry for the per-hex history step.
    ''' </summary>
    Public HexList As CoordList

    Public UCounter As Integer
    ''' <summary>
    ''' Battle-side view of each unit: side (Uattacker 1 or 0), retreat hex, AP budget, staff
    ''' modifiers, retreat and death flags. Entries are only appended, never reordered, so
    ''' IList(n).IUlistNr stays valid for the whole battle. UCounter is the last used index, -1 when
    ''' empty.
    ''' </summary>
    Public UList(0) As BattleUnit

    Public EventCaused As Boolean

    Public ICounter As Integer
    ''' <summary>
    ''' One entry per individual. SortOnInitiative reorders this array every round, so an IList
    ''' index is only meaningful within a round, while IUnr and IUlistNr tie each entry back to its
    ''' unit. ICounter is the last used index, -1 when empty.
    ''' </summary>
    Public IList(0) As Individual

    ''' <summary>
    ''' 0 while the battle runs. CheckVictory sets 1 when only attackers remain, 2 when only
    ''' defenders remain and 3 when neither side has a fighter left; CheckSeaAttackBreakOff also
    ''' sets 1. EndBattle maps 1, 2 and 3 to the winning regime for the ground-type combats.
    ''' </summary>
    Public BattleEnded As Integer

    Public CombatType As Integer 'types are LANDATTACK = 1 SEAATTACK = 2 ARTATTACK = 3 AIRSTRIKE = 5 SEAARTATTACK = 4 BOMB = 6 PARADROP = 9 AMPHIBIOUS = 10 REBEL = 12

    ''' <summary>
    ''' Values of CombatType. They are not the same numbers as the attacktype codes passed to Init;
    ''' Init translates one scheme into the other.
    ''' </summary>
    Public Const LANDATTACK As Integer = 1
    Public Const LANDSURPRISE As Integer = 11
    Public Const AIRRECON As Integer = 13
    Public Const SEAATTACK As Integer = 2
    Public Const ARTATTACK As Integer = 3
    Public Const AIRSTRIKE As Integer = 5
    Public Const SEAARTATTACK As Integer = 4
    Public Const BOMB As Integer = 6
    Public Const PARADROP As Integer = 9
    Public Const AMPH As Integer = 10
    Public Const REBEL As Integer = 12
    Public Const AIRSUPPLY As Integer = 14
    Public Const AIRLIFT As Integer = 15

    ''' <summary>
    ''' Target hex of the battle; TargetX and TargetY hold the same coordinates and both forms are
    ''' used throughout.
    ''' </summary>
    Public CombatTarget As Coordinate
    ''' <summary>
    ''' Frontage the attacking side can bring to bear without penalty. DoSteps divides it by the
    ''' attackers' summed Frontage each round to get CrowdingAttMod.
    ''' </summary>
    Public AttackCrowding As Single
    ''' <summary>
    ''' Attacker crowding factor, at most 1, recomputed at the start of every DoSteps. It scales the
    ''' defence of attacker-side targets, part of the attack of attacker-side strikers, and the
    ''' breakthrough roll.
    ''' </summary>
    Public CrowdingAttMod As Single
    ''' <summary>
    ''' Defender crowding factor, at most 1, computed in DoSteps from RuleVar(30) over the
    ''' defenders' summed Frontage; used the same way as CrowdingAttMod for the defending side.
    ''' </summary>
    Public CrowdingDefMod As Single
    ''' <summary>
    ''' Regime of the attacking units, taken in Init from the last unit of the order list. Casualty
    ''' statistics also compare regime numbers against it to choose the round column they are
    ''' written to.
    ''' </summary>
    Public AttackerRegime As Integer
    ''' <summary>
    ''' Defending regime: the last enemy unit found in the target hex, or for air missions the
    ''' strongest intercepting regime or the hex owner. Stays -1 until one is found.
    ''' </summary>
    Public DefenderRegime As Integer

    Public TargetX As Integer
    Public TargetY As Integer

    ''' <summary>
    ''' Multiplier applied to attacker-side strikes in DoActualAttack; 1 unless the combat is
    ''' LANDATTACK, where GetConcentricBonus derives it from the hex sides attacked from.
    ''' </summary>
    Public ConcentricBonus As Single
    ''' <summary>
    ''' Structural damage accumulated over the battle by attacking individuals with AntiStrucPts,
    ''' including those that found no opponent. CheckVictory passes the total to DoStrucPtsDammage
    ''' in the round the battle ends.
    ''' </summary>
    Public AntiStrucDam As Integer

    Public TempTarget As Coordinate
    Public TempType As Integer
    Public TempUnits As UnitList
    Public Tempattacktype As Integer

    ''' <summary>
    ''' Snapshot of game.EditObj.TempValue taken in Init and sized to the map in New; AddUnitToUnits
    ''' copies it back into EditObj.TempValue before each unit is added.
    ''' </summary>
    Public TempValue3(0, 0) As Integer

    ''' <summary>
    ''' Counters start at -1 to mean empty lists, because every Add routine increments the counter
    ''' before writing. The snapshot grid is sized here because Init copies into it before anything
    ''' else.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass)

        CombatStep = 0
        CombatRound = 0
        UCounter = -1
        ICounter = -1
        BattleCounter = -1
        DetailCounter = -1
        BattleEnded = 0

        game = tgame
        ReDim TempValue3(tgame.Data.MapWidth, tgame.Data.MapHeight)

    End Sub

    ''' <summary>
    ''' Builds the whole battle from an order: translates the attack type, adds the attacking units,
    ''' then the enemy units in the target hex, then for air missions interceptors and distant AA,
    ''' and finally expands all units into individuals. Units.data(u) = 1 marks a unit that drops
    ''' into the target hex in a paradrop. result.OK is set True and not changed afterwards.
    ''' </summary>
    Public Function Init(ByVal Target As Coordinate, ByVal [Type] As Integer, ByVal Units As UnitList, ByVal attacktype As Integer) As OrderResult

        Dim x As Integer
        Dim y As Integer
        Dim defvalue As Integer
        Dim u As Integer
        Dim tnr As Integer
        Dim bigaa As Integer
        Dim regchange As Integer
        Dim help As Integer
        Dim facing As Integer
        Dim tempcomb As Coordinate
        Dim tempt As Coordinate
        Dim emptytarget As Coordinate

        Dim result As New OrderResult
        Dim neighbours As New Neighbours

        ' Summed interdiction power per regime number, used to pick the single regime whose
        ' interceptors join an air battle.
        Dim RegimeAttack(game.Data.RegimeCounter) As Integer

        ' Cleared so the one-line summary of an earlier mission is not shown again; CheckVictory
        ' sets it for recon, air supply and airlift missions.
        game.EditObj.CombatOneSentence = ""
        TempTarget = Target
        TempType = [Type]
        TempUnits = Units
        Tempattacktype = attacktype

        result.OK = True

        ' EditObj.TempValue may be smaller than the map; it is resized before the copy so the
        ' snapshot loop stays within its bounds. Only the first dimension is checked.
        If UBound(game.EditObj.TempValue, 1) < game.Data.MapWidth Then
            ReDim game.EditObj.TempValue(game.Data.MapWidth, game.Data.MapHeight)
        End If

        ' Copies the shared grid into TempValue3 so AddUnitToUnits can restore the same starting
        ' grid for every unit.
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                TempValue3(x, y) = game.EditObj.TempValue(x, y)
            Next y
        Next x

        If result.OK = True Then

            CombatTarget = Target
            HexList = New CoordList
            HexList.AddCoord(Target.x, Target.y)

            TargetX = Target.x
            TargetY = Target.y

            ' -1 until a defending unit or an intercepting regime is found below.
            DefenderRegime = -1

            ' Maps the order's attacktype code to the internal CombatType. The schemes differ: for
            ' example attacktype 1 gives LANDSURPRISE (11), 2 gives LANDATTACK (1), 11 gives
            ' ARTATTACK (3), 12 gives SEAATTACK (2), 19 gives PARADROP and 42 gives AIRLIFT. Each
            ' If tests attacktype, not CombatType, so at most one branch matches and a code not
            ' listed leaves CombatType as it was.
            If attacktype = SEAATTACK Then
                CombatType = LANDATTACK
            End If
            If attacktype = REBEL Then
                CombatType = SEAATTACK
            End If
            If attacktype = LANDSURPRISE Then
                CombatType = ARTATTACK
            End If
            If attacktype = AIRRECON Then
                CombatType = SEAARTATTACK
            End If
            If attacktype = AIRSUPPLY Then
                CombatType = AIRSTRIKE
            End If
            If attacktype = AIRLIFT Then
                CombatType = BOMB
            End If
            If attacktype = 19 Then
                CombatType = PARADROP
            End If
            If attacktype = 21 Then
                CombatType = AMPH
            End If
            If attacktype = 1 Then
                CombatType = LANDSURPRISE
            End If
            If attacktype = 31 Then
                CombatType = REBEL
            End If
            If attacktype = 33 Then
                CombatType = AIRRECON
            End If
            If attacktype = 40 Then
                CombatType = AIRSUPPLY
            End If
            If attacktype = 42 Then
                CombatType = AIRLIFT
            End If

            ' Default attacker frontage allowance is RuleVar(30); the four assault types instead
            ' use maxAttackStack. DoSteps uses RuleVar(30) as the defender's allowance as well.
            AttackCrowding = game.Data.RuleVar(30)
            If CombatType = REBEL Or CombatType = AMPH Or CombatType = LANDATTACK Or CombatType = PARADROP Then
                AttackCrowding = game.HandyFunctionsObj.maxAttackStack()
            End If

            ' Units.counter is the last index, so the loop covers the whole order list.
            ' AttackerRegime is overwritten for each unit and ends as the regime of the last one.
            For u = 0 To Units.counter

                ' Paradropping units are physically moved into the target hex before the battle,
                ' so their X and Y already equal the target when the facing and HexList steps
                ' further down run for them.
                If CombatType = PARADROP And Units.data(u) = 1 Then
                    game.Data.HexObj(game.Data.UnitObj(Units.unr(u)).X, game.Data.UnitObj(Units.unr(u)).Y).RemoveUnitFromList(Units.unr(u))
                    game.Data.HexObj(Target.x, Target.y).AddUnitToList(Units.unr(u))
                    game.Data.UnitObj(Units.unr(u)).X = Target.x
                    game.Data.UnitObj(Units.unr(u)).Y = Target.y
                End If

                ' And binds tighter than Or, so this reads (PARADROP and a dropping unit) or AMPH
                ' or REBEL. These attackers get an off-map retreat coordinate (-1, -1, onmap
                ' False), meaning they have nowhere to fall back to; ReformUnit, DoRetreat and
                ' both retreat checks read UCanRetreat.onmap.
                If CombatType = PARADROP And Units.data(u) = 1 Or CombatType = AMPH Or CombatType = REBEL Then
                    tempcomb = New Coordinate
                    tempcomb.x = -1
                    tempcomb.y = -1
                    AttackerRegime = game.Data.UnitObj(Units.unr(u)).Regime
                    tempcomb.onmap = False
                    AddUnitToUnits(Units.unr(u), 1, tempcomb, tempcomb, Target, False, True)
                Else
                    ' Ordinary attackers fall back to the hex they attack from, and AddUnitToUnits
                    ' previews their move cost from that hex into the target.
                    tempcomb = New Coordinate
                    tempcomb.onmap = True
                    tempcomb.x = game.Data.UnitObj(Units.unr(u)).X
                    tempcomb.y = game.Data.UnitObj(Units.unr(u)).Y

                    AttackerRegime = game.Data.UnitObj(Units.unr(u)).Regime
                    AddUnitToUnits(Units.unr(u), 1, tempcomb, tempcomb, Target, False)
                End If

                If CombatType = LANDATTACK Or CombatType = SEAATTACK Or CombatType = LANDSURPRISE Then
                    'neighbours also used for defense mod
                    facing = game.HandyFunctionsObj.HexFacing(Target.x, Target.y, game.Data.UnitObj(Units.unr(u)).X, game.Data.UnitObj(Units.unr(u)).Y)
                    ' A facing above 0 sets neighbours.data(facing - 1) for the side the attacker
                    ' stands on. The filled neighbours is passed to the defenders' retreat search
                    ' below and to GetConcentricBonus, so this loop must finish before either
                    ' runs.
                    If facing > 0 Then
                        neighbours.data(facing - 1) = 1
                    End If
                End If

                ' Each attacker's hex is added once, so the history step in EndBattle covers it.
                If HexList.Exists(game.Data.UnitObj(Units.unr(u)).X, game.Data.UnitObj(Units.unr(u)).Y) = False Then
                    HexList.AddCoord(game.Data.UnitObj(Units.unr(u)).X, game.Data.UnitObj(Units.unr(u)).Y)
                End If

            Next u

            ' Every unit in the target hex that is not of AttackerRegime defends. Its retreat hex
            ' is searched now, on land or at sea to match the target terrain, with neighbours
            ' marking the sides attacked from; this needs the complete attacker loop above.
            For u = 0 To game.Data.HexObj(Target.x, Target.y).UnitCounter
                tnr = game.Data.HexObj(Target.x, Target.y).UnitList(u)
                If game.Data.UnitObj(tnr).Regime <> AttackerRegime Then
                    If game.Data.LandscapeTypeObj(game.Data.HexObj(Target.x, Target.y).LandscapeType).IsSea = False Then
                        tempcomb = game.HandyFunctionsObj.FindLandRetreat(tnr, Target, neighbours)
                    ElseIf game.Data.LandscapeTypeObj(game.Data.HexObj(Target.x, Target.y).LandscapeType).IsSea = True Then
                        tempcomb = game.HandyFunctionsObj.FindSeaRetreat(tnr, Target, neighbours)
                    End If

                    AddUnitToUnits(tnr, 0, tempcomb, Target, emptytarget)
                    DefenderRegime = game.Data.UnitObj(tnr).Regime

                End If
            Next u

            ' Air missions and paradrops. When the target hex belongs to the attacker or to nobody
            ' (-1), the regime with the most interdiction power among units able to intercept
            ' becomes the defender, and bigaa then limits interceptors to that regime. Units
            ' standing in the target hex are skipped because they already joined as defenders.
            If CombatType = AIRSTRIKE Or CombatType = BOMB Or CombatType = PARADROP Or CombatType = AIRRECON Or CombatType = AIRSUPPLY Or CombatType = AIRLIFT Then
                bigaa = 0
                help = -1
                If game.Data.HexObj(Target.x, Target.y).Regime = AttackerRegime Or game.Data.HexObj(Target.x, Target.y).Regime = -1 Then
                    bigaa = 1
                    For u = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(u).Regime <> AttackerRegime Then
                            If game.HandyFunctionsObj.CanUnitIntercept(u, Target, AttackerRegime) = True Then
                                If game.Data.UnitObj(u).X = TargetX And game.Data.UnitObj(u).Y = TargetY Then
                                Else
                                    RegimeAttack(game.Data.UnitObj(u).Regime) += game.HandyFunctionsObj.GetInterdictPower(u)
                                End If
                            End If
                        End If
                    Next u
                    For u = 0 To game.Data.RegimeCounter
                        ' defvalue starts at 0 and only a strictly larger sum wins, so a regime
                        ' needs positive power to be chosen; on equal sums the lower regime number
                        ' is kept.
                        If RegimeAttack(u) > defvalue Then

                            help = u
                            defvalue = RegimeAttack(u)
                        End If
                    Next u
                    If help > -1 Then
                        DefenderRegime = help
                    End If
                End If

                ' Otherwise the hex owner defends. If that is still -1, the first interceptor
                ' found in the next loop sets it.
                If DefenderRegime = -1 Then
                    DefenderRegime = game.Data.HexObj(TargetX, TargetY).Regime
                End If

                ' Adds interceptors: units of other regimes that CanUnitIntercept and are not in
                ' the target hex. Only units of DefenderRegime are added, so a single enemy regime
                ' fights. They fall back to their own hex and are flagged as interceptors, which
                ' AddToI and killairandnavy read.
                For u = 0 To game.Data.UnitCounter

                    If game.Data.UnitObj(u).Regime <> AttackerRegime Then
                        If game.HandyFunctionsObj.CanUnitIntercept(u, Target, AttackerRegime) = True Then
                            If game.Data.UnitObj(u).X = TargetX And game.Data.UnitObj(u).Y = TargetY Then
                            Else
                                regchange = 1
                                If bigaa = 1 And game.Data.UnitObj(u).Regime <> help Then
                                    regchange = 0
                                End If
                                If regchange = 1 Then

                                    tempcomb = New Coordinate
                                    tempcomb.onmap = True
                                    tempcomb.x = game.Data.UnitObj(u).X
                                    tempcomb.y = game.Data.UnitObj(u).Y
                                    tempt = tempcomb

                                    If game.Data.UnitObj(u).X = TargetX And game.Data.UnitObj(u).Y = TargetY Then
                                        tempcomb.onmap = False
                                    End If

                                    If HexList.Exists(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y) = False Then
                                        HexList.AddCoord(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y)
                                    End If

                                    If DefenderRegime = -1 Then
                                        DefenderRegime = game.Data.UnitObj(u).Regime
                                    End If
                                    If DefenderRegime = game.Data.UnitObj(u).Regime Then
                                        AddUnitToUnits(u, 0, tempcomb, tempt, emptytarget, True, False, False)
                                    End If
                                End If
                            End If
                        End If
                    End If

                Next u
                ' Adds distant AA: DefenderRegime units outside the target hex that CanUnitAA. The
                ' isAA flag marks their individuals IAA, so they fire but TestTarget never lets
                ' them be targeted, and AddToI drops subformations whose AARange is shorter than
                ' the distance.
                For u = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(u).Regime = DefenderRegime Then
                        If game.Data.UnitObj(u).X = TargetX And game.Data.UnitObj(u).Y = TargetY Then
                        Else
                            If game.HandyFunctionsObj.CanUnitAA(u, Target, AttackerRegime) Then

                                tempcomb = New Coordinate
                                tempcomb.onmap = True
                                tempcomb.x = game.Data.UnitObj(u).X
                                tempcomb.y = game.Data.UnitObj(u).Y

                                HexList.AddCoord(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y)

                                AddUnitToUnits(u, 0, tempcomb, tempcomb, emptytarget, False, False, True)
                            End If

                        End If
                    End If
                Next u
            End If

            'remove zoc pts for units fighting
            For u = 0 To UCounter
                ' ZOC is removed for every fighting unit at its current hex; EndBattle restores it
                ' around survivors with SetOnlyZOCAround and a map-wide DoZOCConquest pass.
                tnr = UList(u).UNr
                game.HandyFunctionsObj.RemoveZOCPts(game.Data.UnitObj(tnr).X, game.Data.UnitObj(tnr).Y, game.HandyFunctionsObj.GetUnitZOC(tnr), game.Data.UnitObj(tnr).Regime)
            Next u


            ' StepNr advances even in simulation; the history entry for the start of the battle is
            ' only written outside it. EndBattle adds another step for the results.
            game.Data.StepNr += 1
            If game.EditObj.CombatSim = False Then
                game.HandyFunctionsObj.HistoryAddHex(Target.x, Target.y, AttackerRegime, 3, , , neighbours, attacktype)
            End If

            If CombatType = LANDATTACK Then
                'calc any concentric attack bonuses
                If game.HandyFunctionsObj.GetHQsInUnitList() > 1 Then
                    ' When GetHQsInUnitList returns more than 1, GetConcentricBonus is called with
                    ' True; otherwise with False.
                    ConcentricBonus = game.HandyFunctionsObj.GetConcentricBonus(neighbours, True)
                Else
                    ConcentricBonus = game.HandyFunctionsObj.GetConcentricBonus(neighbours, False)
                End If
            Else
                ConcentricBonus = 1
            End If

            'add to i
            AddToI()

            ' PreBattleStuff has an empty body. AddToI, just above, must come after every
            ' AddUnitToUnits call because it walks the finished UList.
            PreBattleStuff()


        End If

        Return result

    End Function

    ''' <summary>
    ''' A sea attack on a land hex ends at once with BattleEnded 1 when IList holds no defending
    ''' naval individuals (Theater 1). The count includes killed and retreated entries, so it
    ''' triggers only if no defending naval individual was ever added. Sea attacks on sea hexes and
    ''' all other combat types pass through unchanged.
    ''' </summary>
    Public Sub CheckSeaAttackBreakOff()
        Dim c As Integer
        Dim counter As Integer

        If CombatType <> SEAATTACK Then Exit Sub
        If game.Data.LandscapeTypeObj(game.Data.HexObj(TargetX, TargetY).LandscapeType).IsSea = True Then
            Exit Sub
        End If

        counter = 0
        For c = 0 To ICounter
            If IList(c).IAttacker = 0 And game.Data.SFTypeObj(IList(c).ISFType).Theater = 1 Then
                counter += 1
            End If
        Next c
        If counter = 0 Then
            BattleEnded = 1
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' One round. The order matters: initiative is rolled only in round 1 and the list is re-sorted
    ''' every round; breakthrough and capitulation are checked before the attacks and again after;
    ''' retreats are processed safe, then panic, then orderly, so a unit that panics this round
    ''' skips the orderly test; CheckVictory comes last and is what sets BattleEnded.
    ''' </summary>
    Public Sub DoRound()
        CheckSeaAttackBreakOff()
        If BattleEnded > 0 Then Exit Sub

        'sub to be called for every round of combat

        If game.EditObj.CombatSim = True Then
            ' In simulation the random generator is reseeded from the system timer every round.
            Randomize()
        End If

        ' Raised before anything else so every round-stamped field written this round uses the new
        ' number.
        CombatRound += 1

        AddDetail("COMBATROUND = " & Str(CombatRound))
        ' ClearDetail wipes the per-round log, including the round header just added;
        ' AllDetailString keeps the header.
        ClearDetail()
        If CombatRound = 1 Then
            ThrowInitiative()
        End If
        SortOnInitiative()
        If CombatRound = 1 Then
            ' In round 1 breakthrough is checked before any fighting, so an attacker facing no
            ' front-line defenders (defcount 0) breaks through before its first strike.
            CheckBreakthrough()
        End If
        CheckCapitulation()

        DoSteps()

        CheckAutoDestroy()

        PlayRelevantSound()

        CheckOutOfAP()

        CheckBreakthrough()

        CheckSafeRetreat()
        CheckPanicUnitRetreat()
        CheckOrderlyUnitRetreat()

        CheckCapitulation()

        CheckVictory()

        FinishStats()

    End Sub

    ''' <summary>
    ''' Picks one subformation type among individuals that attacked this round, weighted by
    ''' PowerPts, and plays its battle sound. Each scan starts at a random index, accepts an
    ''' individual when its PowerPts exceed Rnd times the total, and later scans start at 0; after
    ''' 1000 tries it gives up. Example: a total of 30 gives a type with 10 points a chance of one
    ''' third at each check.
    ''' </summary>
    Public Sub PlayRelevantSound()
        Dim sumpow As Integer
        Dim c As Integer
        Dim r As Integer
        Dim sffinal As Integer
        Dim trycounter As Integer
        Dim startnr As Integer

        If ICounter < 0 Then Exit Sub

        For c = 0 To ICounter
            If IList(c).AttackCount > 0 Then
                r = IList(c).ISFType
                sumpow += game.Data.SFTypeObj(r).PowerPts
            End If
        Next c

        sffinal = -1
        trycounter = 0
        ' startnr can be above ICounter, in which case the first pass of the For does nothing and
        ' the next try starts at 0.
        startnr = (Rnd() * (ICounter)) + 1

        While sffinal = -1
            trycounter += 1
            For c = startnr To ICounter
                If IList(c).AttackCount > 0 Then
                    r = IList(c).ISFType
                    If game.Data.SFTypeObj(r).PowerPts > Rnd() * sumpow Then
                        sffinal = r
                        Exit For
                    End If
                End If
            Next c
            startnr = 0
            If trycounter > 999 Then
                sffinal = -2
            End If
        End While

        ' Fallback when no striker was chosen, for example when nobody attacked: sumpow keeps the
        ' first total and adds every individual's PowerPts on top, and all individuals are
        ' candidates.
        If sffinal < 0 Then
            For c = 0 To ICounter
                r = IList(c).ISFType
                sumpow += game.Data.SFTypeObj(r).PowerPts
            Next c

            sffinal = -1
            trycounter = 0
            startnr = (Rnd() * (ICounter)) + 1

            While sffinal = -1
                trycounter += 1
                For c = startnr To ICounter
                    r = IList(c).ISFType
                    If game.Data.SFTypeObj(r).PowerPts > Rnd() * sumpow Then
                        sffinal = r
                        Exit For
                    End If
                Next c
                startnr = 0
                If trycounter > 999 Then
                    sffinal = -2
                End If
            End While
        End If

        If sffinal > -1 Then
            If Len(game.Data.SFTypeObj(sffinal).BattleWAV) > 0 Then
                ' (CombatRound - 1) Mod 2 = 0 holds on odd rounds, so the sound plays on rounds 1,
                ' 3, 5 and so on.
                If (CombatRound - 1) Mod 2 = 0 Or CombatRound = 1 Then
                    SoundMod.PlayAWave(game.AppPath & "sound/" & game.Data.SFTypeObj(sffinal).BattleWAV, game.EditObj)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Appends to the round log one line for every individual still in the fight (not retreated,
    ''' not killed), defenders first, with its breakthrough flag, attack counts and last hit and
    ''' targeted rounds.
    ''' </summary>
    Public Sub FinishStats()
        Dim c As Integer

        AddDetail("")

        AddDetail("DEFENDER INDIVIDUALS:")
        For c = 0 To ICounter
            If IList(c).IAttacker = 0 And IList(c).IRetreated = 0 And IList(c).IKilled = 0 Then
                AddDetail(Str(c) & ") " & game.Data.SFTypeObj(IList(c).ISFType).Name & " Breakthrough = " & Str(IList(c).IBreakTrough) & _
                ", AttackCount = " & Str(IList(c).AttackCount) & ", Attacked = " & Str(IList(c).AttackedCount) & _
                ", LastHit = " & Str(IList(c).ILastHit) & ", LastTargeted = " & Str(IList(c).ILastTargeted))
            End If
        Next c
        AddDetail("")
        AddDetail("ATTACKER INDIVIDUALS:")
        For c = 0 To ICounter
            If IList(c).IAttacker = 1 And IList(c).IRetreated = 0 And IList(c).IKilled = 0 Then
                AddDetail(Str(c) & ") " & game.Data.SFTypeObj(IList(c).ISFType).Name & " Breakthrough = " & Str(IList(c).IBreakTrough) & _
                ", AttackCount = " & Str(IList(c).AttackCount) & ", Attacked = " & Str(IList(c).AttackedCount) & _
                ", LastHit = " & Str(IList(c).ILastHit) & ", LastTargeted = " & Str(IList(c).ILastTargeted))
            End If
        Next c
        AddDetail("")

    End Sub

    Public Sub DoBattle()

        'sub to be called to practicly handle the battle in all its rounds.. called by both AI and human

        'do rounds
        'do while each side is still taking part..

        While BattleEnded = 0
            ' The loop ends only through BattleEnded. For the ground-type combats
            ' CheckCapitulation removes every attacker after round 30, which lets CheckVictory end
            ' the battle; other types rely on CheckOutOfAP forcing attackers out.
            DoRound()
        End While

    End Sub


    ''' <summary>
    ''' Runs after the attacks each round. Attacking individuals whose type has AutoDestroy are
    ''' marked killed in this round if they attacked or carry AntiStrucPts; defending ones with
    ''' AutoDestroy2 only if they attacked. IKilled holds the round number.
    ''' </summary>
    Public Sub CheckAutoDestroy()
        'Theater is irrelevant for autodestroy.. because antistruc is always taken into effect

        'check if there are units that must automatically retreat
        'for example bombers
        Dim b As Integer

        For b = 0 To ICounter

            If IList(b).AttackCount > 0 Or game.Data.SFTypeObj(IList(b).ISFType).AntiStrucPts > 0 Then
                If IList(b).IAttacker = 1 Then
                    If game.Data.SFTypeObj(IList(b).ISFType).AutoDestroy = True Then
                        If CombatRound >= 1 Then
                            IList(b).IKilled = CombatRound
                        End If
                    End If
                End If
            End If
            If IList(b).AttackCount > 0 Then
                If IList(b).IAttacker = 0 Then
                    If game.Data.SFTypeObj(IList(b).ISFType).AutoDestroy2 = True Then
                        If CombatRound >= 1 Then
                            IList(b).IKilled = CombatRound
                        End If
                    End If
                End If
            End If
        Next b


    End Sub

    ''' <summary>
    ''' Resolves one strike of individual attnr on defnr, or a return strike when counterattack is
    ''' True. attval starts from the striker's type table for the target's unit group and defval
    ''' from the target's DefPower; each is scaled by a chain of modifiers, both are multiplied by a
    ''' random 0 to 0.99, and a hit needs attval &gt;= defval. A die then classes the hit as kill,
    ''' retreat or pin. Return strikes cost no readiness, add no damage credit and leave the
    ''' last-hit, last-targeted and last-attack stamps alone.
    ''' </summary>
    Public Sub DoActualAttack(ByVal attnr As Integer, ByVal defnr As Integer, Optional ByVal counterattack As Boolean = False)
        Dim attval As Single
        Dim defval As Single
        Dim realattval As Single
        Dim realdefval As Single
        Dim damresult As Integer
        Dim perc As Integer
        Dim SuccessToKill As Integer
        Dim percent As Integer

        Dim landtype As Integer
        Dim ownunitgroup As Integer

        Dim attpoints As Single
        Dim defpoints As Single
        Dim powerfraction As Single

        Dim hexside As Integer
        Dim hasbridge As Boolean
        Dim rt As Integer
        Dim slowercombatspeed As Single

        Dim peoplea As Integer
        Dim peopled As Integer
        Dim peoplep As Integer
        Dim returnvalue As String

        Dim cha As Single
        Dim tempval As Single
        Dim die As Integer
        Dim slotnr As Integer
        Dim slot As Integer
        Dim res As Integer
        Dim ctval As Integer

        ' An AutoDestroy attacker still alive in round 2 or later is marked killed and makes no
        ' strike; AutoDestroy2 does the same for the defending side.
        If game.Data.SFTypeObj(IList(attnr).ISFType).AutoDestroy = True And IList(attnr).IAttacker = 1 Then
            If CombatRound >= 2 And IList(attnr).IKilled = 0 Then
                IList(attnr).IKilled = CombatRound
                returnvalue = returnvalue & "Attacker auto-destructs."
                Exit Sub
            End If
        End If

        If game.Data.SFTypeObj(IList(attnr).ISFType).AutoDestroy2 = True And IList(attnr).IAttacker = 0 Then
            If CombatRound >= 2 And IList(attnr).IKilled = 0 Then
                IList(attnr).IKilled = CombatRound
                returnvalue = returnvalue & "Attacker auto-destructs."
                Exit Sub
            End If
        End If

        ' ownunitgroup is first the target's unit group, used to index the attack tables; it is
        ' later set to the striker's group and then to the target's again for the river penalty.
        ownunitgroup = game.Data.SFTypeObj(IList(defnr).ISFType).UnitGroup
        If IList(attnr).IAttacker = 1 Then
            returnvalue = "ATTACKER: "
        Else
            returnvalue = "DEFENDER: "
        End If
        returnvalue = returnvalue & game.Data.SFTypeObj(IList(attnr).ISFType).Name & " attacks "

        returnvalue = returnvalue & game.Data.SFTypeObj(IList(defnr).ISFType).Name
        AddDetail(returnvalue)


        ' The attacking side uses AttackArt in artillery combats and AttackPower otherwise; the
        ' defending side always uses AttackPowerDef.
        If IList(attnr).IAttacker = 1 Then
            If CombatType = ARTATTACK Or CombatType = SEAARTATTACK Then
                attval = game.Data.SFTypeObj(IList(attnr).ISFType).AttackArt(ownunitgroup)
            Else
                attval = game.Data.SFTypeObj(IList(attnr).ISFType).AttackPower(ownunitgroup)
            End If
        Else
            attval = game.Data.SFTypeObj(IList(attnr).ISFType).AttackPowerDef(ownunitgroup)
        End If
        defval = game.Data.SFTypeObj(IList(defnr).ISFType).DefPower

        landtype = game.Data.HexObj(CombatTarget.x, CombatTarget.y).LandscapeType

        returnvalue = "BEFORE MOD: Attval=" & Str(attval) & ", DefVal= " & Str(defval)
        AddDetail(returnvalue)

        realattval = attval
        realdefval = defval
        ' Power points of both types are kept before any modifier; they set the experience reward
        ' ratio further down.
        attpoints = game.Data.SFTypeObj(IList(attnr).ISFType).PowerPts
        defpoints = game.Data.SFTypeObj(IList(defnr).ISFType).PowerPts

        ' UnitTypePenalty is a percentage per unit group, so a value of 80 scales attval by 0.8.
        attval *= (game.Data.UnitTypePenalty(game.Data.SFTypeObj(IList(attnr).ISFType).UnitGroup) / 100)
        AddDetail("Attval after global combat modifier (wheater): " & Str(attval))

        'apply counteratt reduction
        If counterattack = True Then

            ' Return strikes are scaled by RuleVar 101 to 104: land against land uses 101 for an
            ' attacker-side striker and 102 for a defender-side one; any other theater pairing
            ' uses 103 and 104.
            If game.Data.SFTypeObj(IList(attnr).ISFType).Theater = 0 And _
            game.Data.SFTypeObj(IList(defnr).ISFType).Theater = 0 Then
                If IList(attnr).IAttacker = 1 Then
                    attval *= game.Data.RuleVar(101)
                Else
                    attval *= game.Data.RuleVar(102)
                End If
            Else
                If IList(attnr).IAttacker = 1 Then
                    attval *= game.Data.RuleVar(103)
                Else
                    attval *= game.Data.RuleVar(104)
                End If
            End If
            AddDetail("Attval after Counter Attack penalty: " & Str(attval))
        End If

        ' Distant AA firing into the battle from outside the target hex is scaled by RuleVar(105).
        If IList(attnr).IAA = 1 Then
            attval *= game.Data.RuleVar(105)
            AddDetail("Supporting AA fire gets penalty because outside own hex battle. mod the attval to: " & Str(attval))
        End If

        ' Saturation: once a target has been attacked more than MaxAttacked times this round,
        ' attval is divided by AttackedCount / MaxAttacked, capped at RuleVar(300). Example:
        ' MaxAttacked 2 and AttackedCount 5 give 2.5, so an attval of 40 becomes Int(40 / 2.5) =
        ' 16 if the cap allows 2.5.
        If IList(defnr).AttackedCount > game.Data.SFTypeObj(IList(defnr).ISFType).MaxAttacked Then
            cha = IList(defnr).AttackedCount / game.Data.SFTypeObj(IList(defnr).ISFType).MaxAttacked
            If cha > game.Data.RuleVar(300) Then
                cha = game.Data.RuleVar(300)
            End If
            If cha <= 0.0F Then
                cha = 1
            End If
            attval = Int(attval / cha)
            AddDetail("Target has been attacked more than its maxattacked.. mod the attval to: " & Str(attval))
        End If

        ' Terrain modifiers apply unless the target is an air type (Theater 2); the defending side
        ' uses CombatModDef and the attacking side CombatModAtt for the target hex's landscape
        ' type.
        If game.Data.SFTypeObj(IList(defnr).ISFType).Theater <> 2 Then
            If IList(attnr).IAttacker = 0 Then
                attval *= game.Data.SFTypeObj(IList(attnr).ISFType).CombatModDef(landtype)
            Else
                attval *= game.Data.SFTypeObj(IList(attnr).ISFType).CombatModAtt(landtype)
            End If
        End If
        AddDetail("Attval after CombatMod for Landscapetype: " & Str(attval))

        ' The staff modifier set in AddUnitToUnits applies only to strikers from non-HQ units and
        ' only in land-against-land strikes.
        If game.Data.UnitObj(IList(attnr).IUnr).IsHQ = False Then
            If game.Data.SFTypeObj(IList(attnr).ISFType).Theater = 0 And _
            game.Data.SFTypeObj(IList(defnr).ISFType).Theater = 0 Then
                attval *= UList(IList(attnr).IUlistNr).UStaffMod
                AddDetail("Attval after CombatMod for Staff (" & Str(UList(IList(attnr).IUlistNr).UStaffMod) & "): " & Str(attval))
            Else
                AddDetail("Attval NO staff modifier because not land theater.")
            End If
        Else
            AddDetail("Attval NO staff modifier because is HQ.")
        End If

        ownunitgroup = game.Data.SFTypeObj(IList(attnr).ISFType).UnitGroup
        ' Readiness blend: with weight k = RuleVar(106) for attacker-side strikers or RuleVar(107)
        ' for defender-side ones, attval becomes attval * (1 - k + k * IRdn / 100). Example: k 0.5
        ' and IRdn 60 give attval * 0.8.
        If IList(attnr).IAttacker = 1 Then
            attval = (attval * (1 - game.Data.RuleVar(106))) + (attval * game.Data.RuleVar(106) * (IList(attnr).IRdn / 100))
        Else
            attval = (attval * (1 - game.Data.RuleVar(107))) + (attval * game.Data.RuleVar(107) * (IList(attnr).IRdn / 100))
        End If
        AddDetail("Attval after Rdn mod: " & Str(attval))

        ' The subformation's OffMod or DefMod is a percent offset added to 100 and clamped to
        ' 0..999. Example: OffMod -20 gives 80, so attval * 0.8; OffMod -150 clamps to 0 and
        ' zeroes the strike.
        If IList(attnr).IAttacker = 1 Then
            percent = game.Data.SFObj(IList(attnr).ISFNr).OffMod
            percent += 100
            If percent < 0 Then percent = 0
            If percent > 999 Then percent = 999
            attval *= (percent / 100)
        Else
            percent = game.Data.SFObj(IList(attnr).ISFNr).DefMod
            percent += 100
            If percent < 0 Then percent = 0
            If percent > 999 Then percent = 999
            attval *= (percent / 100)
        End If
        AddDetail("Attval after AttackMod / DefensiveMod mod: " & Str(attval))

        'supply consume mod
        attval = (attval * (1 - game.Data.RuleVar(130))) + (attval * game.Data.RuleVar(130) * (game.Data.UnitObj(IList(attnr).IUnr).SupplyConsume / 100))
        ' The line above applies the same blend as readiness to supply, with weight RuleVar(130)
        ' and the unit's SupplyConsume percent; defval gets the identical supply blend further
        ' down.
        AddDetail("attval after SupplyConsume mod: " & Str(attval))

        'apply battlefor mods

        peoplea = game.Data.SFObj(IList(attnr).ISFNr).People
        ' People modifiers: the striker's people (peoplea) is scaled by BattleForMod for the
        ' people group of the regime it fights for, then by BattleVSMod for the target's people
        ' group.
        peopled = game.Data.SFObj(IList(defnr).ISFNr).People
        peoplep = game.Data.RegimeObj(game.Data.UnitObj(IList(attnr).IUnr).Regime).People

        attval = attval * game.Data.PeopleObj(peoplea).BattleForMod(game.Data.PeopleObj(peoplep).PeopleGroup)

        AddDetail("Attval after Battle For People X mod: " & Str(attval))

        attval = attval * game.Data.PeopleObj(peoplea).BattleVSMod(game.Data.PeopleObj(peopled).PeopleGroup)

        AddDetail("Attval after Battle Versus People Y mod: " & Str(attval))

        'apply ip/xp mods
        attval += (attval * (1 * (IList(attnr).IXp / 100)))
        ' The line above adds IXp percent: IXp 25 turns an attval of 40 into 50.
        AddDetail("Attval after XP mod: " & Str(attval))

        'Concentric attack bonus that can be added to the incoming attval
        'if not used it should remain as 1
        If IList(attnr).IAttacker = 1 Then
            attval *= ConcentricBonus
            AddDetail("Attval after Concentric Bonus (" & Str(ConcentricBonus) & "): " & Str(attval))
        End If

        ' Situational modifiers: a defender-side striker is scaled by RuleVar(108) in a surprise
        ' attack, RuleVar(109) when hitting a paradropper and RuleVar(110) in an amphibious
        ' assault; an attacker-side striker in REBEL combat by RuleVar(111).
        If IList(attnr).IAttacker = 0 Then
            If CombatType = LANDSURPRISE Then
                attval *= game.Data.RuleVar(108)
                AddDetail("Attval after LANDSURPRISE mod: " & Str(attval))
            End If
            If CombatType = PARADROP Then
                If IList(defnr).IParadropper = True Then
                    attval *= game.Data.RuleVar(109)
                    AddDetail("attval after paradropper mod: " & Str(attval))
                End If
            End If
            If CombatType = AMPH Then
                attval *= game.Data.RuleVar(110)
                AddDetail("Attval after amph mod: " & Str(attval))
            End If
        ElseIf CombatType = REBEL Then
            attval *= game.Data.RuleVar(111)
            AddDetail("Attval after REBEL mod: " & Str(attval))
        End If

        'defender target already fled
        If IList(defnr).IRetreat > 0 Then
            ' Striking an individual already retreating: orderly retreat (mode 2) scales by
            ' RuleVar 112 or 113 and panic retreat (mode 3) by 114 or 115, chosen by the target's
            ' side. Mode 1, the forced retreat from a hit, gets no modifier here.
            If IList(defnr).IRetreatMode = 2 Then
                If IList(defnr).IAttacker = 0 Then
                    attval *= game.Data.RuleVar(113)
                    AddDetail("Attval * x due to defender target is orderly retreating: " & Str(attval))
                Else
                    attval *= game.Data.RuleVar(112)
                    AddDetail("Attval * x due to attacker target is orderly retreating: " & Str(attval))
                End If
            End If
            If IList(defnr).IRetreatMode = 3 Then
                If IList(defnr).IAttacker = 0 Then
                    attval *= game.Data.RuleVar(115)
                    AddDetail("Attval * x due to defender target is panic retreating: " & Str(attval))
                Else
                    attval *= game.Data.RuleVar(114)
                    AddDetail("Attval * x due to attacker target is panic retreating: " & Str(attval))
                End If
            End If
        End If

        'rdn mod
        ownunitgroup = game.Data.SFTypeObj(IList(defnr).ISFType).UnitGroup

        ' The target's readiness blend uses weight RuleVar(116); its supply blend, on the next
        ' line, uses RuleVar(130) like the striker's.
        defval = (defval * (1 - game.Data.RuleVar(116))) + (defval * game.Data.RuleVar(116) * (IList(defnr).IRdn / 100))
        AddDetail("Defval after Rdn mod: " & Str(defval))

        defval = (defval * (1 - game.Data.RuleVar(130))) + (defval * game.Data.RuleVar(130) * (game.Data.UnitObj(IList(defnr).IUnr).SupplyConsume / 100))
        AddDetail("Defval after SupplyConsume mod: " & Str(defval))

        'defender only
        'entrench mod
        If IList(defnr).IAttacker = 0 Then
            ' Only defenders use entrenchment: IEntrench 50 multiplies defval by 1.5.
            defval = defval * (1 + (IList(defnr).IEntrench / 100))
            AddDetail("Defval after Entrench mod for defending hex: " & Str(defval))
        End If

        'ip/xp mods
        defval += (defval * (1 * (IList(defnr).IXp / 100)))
        AddDetail("Defval after xp mod: " & Str(defval))

        ' River penalty when the target is on the attacking side, is a front-line land type that
        ' has not broken through and stands next to the target hex: the river on its own hex's
        ' side facing the target cuts its defval by that river's AttackPenalty for its unit group,
        ' scaled by RuleVar(5) if bridged. Example: penalty 0.3 without bridge leaves defval *
        ' 0.7. RiverType -1 means no river.
        If IList(defnr).IAttacker <> 0 Then
            If game.Data.SFTypeObj(IList(defnr).ISFType).BackBench = False And _
            game.Data.SFTypeObj(IList(defnr).ISFType).Theater = 0 And _
            game.Data.SFTypeObj(IList(defnr).ISFType).Theater = 0 And _
                IList(defnr).IBreakTrough = 0 Then

                If game.HandyFunctionsObj.Distance(game.Data.UnitObj(IList(defnr).IUnr).X, game.Data.UnitObj(IList(defnr).IUnr).Y, CombatTarget.x, CombatTarget.y) = 1 Then

                    hexside = game.HandyFunctionsObj.HexFacing(game.Data.UnitObj(IList(defnr).IUnr).X, game.Data.UnitObj(IList(defnr).IUnr).Y, CombatTarget.x, CombatTarget.y) - 1
                    rt = game.Data.HexObj(game.Data.UnitObj(IList(defnr).IUnr).X, game.Data.UnitObj(IList(defnr).IUnr).Y).RiverType(hexside)
                    hasbridge = game.Data.HexObj(game.Data.UnitObj(IList(defnr).IUnr).X, game.Data.UnitObj(IList(defnr).IUnr).Y).Bridge(hexside)
                    If rt > -1 Then
                        slowercombatspeed = game.Data.RiverTypeObj(rt).AttackPenalty(ownunitgroup)
                        If hasbridge = True Then
                            slowercombatspeed *= game.Data.RuleVar(5)
                        End If
                        defval *= (1 - (slowercombatspeed))

                        AddDetail("Defval after attack over river/bridge mod: " & Str(defval))
                    End If


                End If
            End If
        End If

        'defender crowding mods
        If IList(defnr).IAttacker = 0 And game.Data.SFTypeObj(IList(defnr).ISFType).Theater = 0 Then
            ' Land targets are weakened by their own side's crowding factor, so an overcrowded
            ' defender or attacker is easier to hit.
            defval *= CrowdingDefMod
            AddDetail("defval after Crowding def Mod: " & Str(defval))
        End If
        If IList(defnr).IAttacker = 1 And game.Data.SFTypeObj(IList(defnr).ISFType).Theater = 0 Then
            defval *= CrowdingAttMod
            AddDetail("defval after Crowding att Mod: " & Str(defval))
        End If

        'repeated attacks easier mod
        If IList(attnr).IAttacker = 0 And game.Data.SFTypeObj(IList(attnr).ISFType).Theater = 0 Then
            ' Land strikers are weakened by only part of their side's crowding: tempval moves a
            ' third of the way back toward 1. Example: CrowdingAttMod 0.4 gives 0.4 + 0.6 / 3 =
            ' 0.6.
            tempval = CrowdingDefMod
            If tempval < 1 Then
                tempval += ((1 - tempval) / 3)
            End If
            attval *= tempval
            AddDetail("attval after Crowding def Mod(50%) (" & Str(tempval) & "): " & Str(attval))
        End If
        If IList(attnr).IAttacker = 1 And game.Data.SFTypeObj(IList(attnr).ISFType).Theater = 0 Then
            tempval = CrowdingAttMod
            If tempval < 1 Then
                tempval += ((1 - tempval) / 3)
            End If
            attval *= tempval
            AddDetail("attval after Crowding att Mod (50%) (" & Str(tempval) & "): " & Str(attval))
        End If

        returnvalue = "AFTER ALL MODS: Attval=" & Str(attval) & ", DefVal= " & Str(defval)
        AddDetail(returnvalue)

        'use attack points to modify experience gain

        If attpoints > defpoints Then 'bigger than defender (10 > 5)
            ' powerfraction is defpoints / attpoints in both unequal cases, raised to at least
            ' RuleVar(117) and cut to at most RuleVar(118); equal points give 1. Example: attacker
            ' 10 and defender 5 give 0.5, so beating a weaker target earns less experience.
            powerfraction = (defpoints / attpoints)
            If powerfraction < game.Data.RuleVar(117) Then powerfraction = game.Data.RuleVar(117)
        ElseIf defpoints > attpoints Then 'less than defender (5 < 10)
            powerfraction = (defpoints / attpoints)
            If powerfraction < game.Data.RuleVar(117) Then powerfraction = game.Data.RuleVar(117)
        Else
            powerfraction = 1 'equal 1 : 1
        End If
        If powerfraction > game.Data.RuleVar(118) Then
            powerfraction = game.Data.RuleVar(118)
        End If

        ' Both values are multiplied by a random whole percent from 0 to 99 (the upper bound of
        ' Next is exclusive) and truncated, so a much stronger striker can still miss, and 0
        ' against 0 counts as a hit.
        attval = Int(DrawMod.RandyNumber.Next(0, 100) / 100 * attval)
        defval = Int(DrawMod.RandyNumber.Next(0, 100) / 100 * defval)

        'roll die
        damresult = 0
        If attval >= defval Then
            damresult = 1
        End If

        If damresult = 1 Then
            ' Die 1 to 100: at or below KillPercent kills (1), at or below KillPercent +
            ' RetreatPercent forces retreat (3), otherwise the target is pinned (4). Example:
            ' KillPercent 30 and RetreatPercent 40 with a die of 55 give a retreat.
            die = Int(Rnd() * 100) + 1

            perc = game.Data.SFTypeObj(IList(attnr).ISFType).KillPercent

            SuccessToKill = 0
            If perc >= die Then
                SuccessToKill = 1
            End If

            If SuccessToKill = 0 Then
                perc += game.Data.SFTypeObj(IList(attnr).ISFType).RetreatPercent

                If perc >= die Then
                    SuccessToKill = 3
                End If
                If SuccessToKill = 0 Then
                    SuccessToKill = 4
                End If

            End If

            'kill to retreat mod
            If SuccessToKill = 1 Then
                ' A defending target may turn a kill into a retreat with its type's
                ' KilltoRetreatChance as a percentage.
                If IList(defnr).IAttacker = 0 Then
                    If game.Data.SFTypeObj(IList(defnr).ISFType).KilltoRetreatChance > (Rnd() * 100) Then
                        returnvalue = returnvalue & ", Succesfull Kill to Retreat by defender "
                        SuccessToKill = 3
                    End If
                End If
            End If

            If SuccessToKill = 3 Then
                If IList(defnr).IAttacker = 0 Then
                    If game.Data.SFTypeObj(IList(defnr).ISFType).Theater = 2 Then
                        If game.Data.UnitObj(IList(defnr).IUnr).X = TargetX Then
                            If game.Data.UnitObj(IList(defnr).IUnr).Y = TargetY Then
                                'air unit defending in its own hex
                            End If
                        End If
                    End If
                End If
            End If

            ' A target already forced into retreat in this same round is killed instead of
            ' retreating a second time.
            If SuccessToKill = 3 And IList(defnr).IRetreatMode = 1 Then
                If IList(defnr).IRetreat = CombatRound Then
                    returnvalue = ", Because sub was already forced retreating retreat target is changed to kill."
                    SuccessToKill = 1
                End If
            End If

            'register successful combat round and slotnumber
            slotnr = game.Data.SFTypeObj(IList(attnr).ISFType).SlotNumber
            ' Each attacker-side hit by a type with a SlotNumber increments that AreaCode slot of
            ' the target hex; there is no CombatSim check here.
            If slotnr > -1 Then
                If IList(attnr).IAttacker = 1 Then
                    game.Data.HexObj(CombatTarget.x, CombatTarget.y).AreaCode(slotnr) = game.Data.HexObj(CombatTarget.x, CombatTarget.y).AreaCode(slotnr) + 1
                End If
            End If

            If damresult = 1 Then

                If SuccessToKill = 1 Then

                    IList(defnr).IKilled = CombatRound
                    IList(defnr).IRetreat = 0
                    IList(defnr).IRetreatMode = 0

                    ' Kill experience is RuleVar(119) scaled by powerfraction and rounded; AddXp
                    ' does nothing in simulation.
                    AddXp(attnr, CInt(game.Data.RuleVar(119) * powerfraction))

                    returnvalue = ", Results in KILL."

                    'store damage for succes in individual, counterattacks not included
                    If counterattack = False Then
                        IList(attnr).IDammageDone += game.Data.SFTypeObj(IList(defnr).ISFType).PowerPts
                    End If

                    ' KillIsRegVar names a regime slot that counts kills of this type for the
                    ' striker's regime.
                    If game.Data.SFTypeObj(IList(defnr).ISFType).KillIsRegVar > -1 Then
                        slot = game.Data.SFTypeObj(IList(defnr).ISFType).KillIsRegVar
                        game.Data.RegimeObj(game.Data.UnitObj(IList(attnr).IUnr).Regime).RegimeSlot(slot) = game.Data.RegimeObj(game.Data.UnitObj(IList(attnr).IUnr).Regime).RegimeSlot(slot) + 1
                    End If

                ElseIf SuccessToKill = 3 Then

                    ' res 0 means a sea attack on a land hex, where the positional retreat is not
                    ' applied; the hit still costs the target readiness, morale and entrenchment
                    ' like a retreat.
                    res = 1

                    If game.Data.LandscapeTypeObj(game.Data.HexObj(TargetX, TargetY).LandscapeType).IsSea = False And CombatType = SEAATTACK Then
                        res = 0
                    End If

                    If res = 1 Then

                        ' Mode 1 is the forced retreat from a hit. TestTarget shields such an
                        ' individual from the next round on, and CheckSafeRetreat marks it
                        ' retreated two rounds after the hit.
                        IList(defnr).IRetreat = CombatRound
                        IList(defnr).IRetreatMode = 1

                        returnvalue = ", Results in RETREAT"
                    Else
                        returnvalue = ", Results in RETREAT score.. which is handled as mor/rdn loss. Because retreat is not allowed with this type of combat."
                    End If

                    AddXp(attnr, CInt(game.Data.RuleVar(120) * powerfraction))

                    ' Retreat and pin results cut the target's readiness, morale and entrenchment
                    ' by RuleVar percentages (122, 124, 126 for retreat; 123, 125, 127 for pin);
                    ' each cut takes at least 1 point.
                    ReduceRdn(defnr, game.Data.RuleVar(122))
                    ReduceMor(defnr, game.Data.RuleVar(124))
                    ReduceEntr(defnr, game.Data.RuleVar(126))

                    'store damage for succes in individual
                    If counterattack = False Then
                        IList(attnr).IDammageDone += game.Data.SFTypeObj(IList(defnr).ISFType).PowerPts
                    End If


                ElseIf SuccessToKill = 4 Then

                    returnvalue = ", Results in PINNED "

                    AddXp(attnr, CInt(game.Data.RuleVar(121) * powerfraction))

                    ReduceRdn(defnr, game.Data.RuleVar(123))
                    ReduceEntr(defnr, game.Data.RuleVar(127))
                    ReduceMor(defnr, game.Data.RuleVar(125))

                End If

                ' Every strike that is not a return strike costs the striker RdnLossPerAttack
                ' readiness; the miss branch below charges the same.
                If counterattack = False Then
                    ReduceAbsRdn(attnr, game.Data.SFTypeObj(IList(attnr).ISFType).RdnLossPerAttack)
                End If


                If counterattack = False Then
                    'register successful attack for use of breakthrough mode
                    IList(attnr).ISuccesfullAttack = CombatRound
                End If

                If counterattack = False Then
                    'register when hard hit
                    IList(defnr).ILastHit = CombatRound
                End If

            Else

                returnvalue = ", Extra attack after target is already forced retreating results in MISS."

            End If


        Else
            If counterattack = False Then
                ReduceAbsRdn(attnr, game.Data.SFTypeObj(IList(attnr).ISFType).RdnLossPerAttack)
            End If

            returnvalue = ", Results in MISS."
        End If

        'antistruc damage
        If IList(attnr).IAttacker = 1 Then
            ' Structural damage is added at most once per round per striker, through
            ' ILastAttackDone. ctval = Int(IRdn percent of AntiStrucPts); a 0 still becomes 1 with
            ' chance IRdn / 100; then Rnd * (ctval + 0.5) is rounded into the Integer and divided
            ' by AttackedCount + 1. Example: 10 points at IRdn 80 give 8; Rnd 0.75 gives 6.375,
            ' stored as 6; attacked twice gives 6 / 3 = 2.
            If game.Data.SFTypeObj(IList(attnr).ISFType).AntiStrucPts > 0 Then
                If IList(attnr).ILastAttackDone < CombatRound Then
                    ctval = game.Data.SFTypeObj(IList(attnr).ISFType).AntiStrucPts
                    ctval = Int((IList(attnr).IRdn / 100) * ctval)
                    If ctval = 0 Then
                        If Rnd() < (IList(attnr).IRdn / 100) Then
                            ctval = 1
                        End If
                    End If
                    ctval = Rnd() * (ctval + 0.5)
                    ctval /= (IList(attnr).AttackedCount + 1)


                    ' Air strikers outside BOMB missions have their structural damage scaled by
                    ' RuleVar(128).
                    If game.Data.SFTypeObj(IList(attnr).ISFType).Theater = 2 Then
                        If CombatType <> BOMB Then
                            ctval *= game.Data.RuleVar(128)
                        End If
                    End If

                    If counterattack = False Then
                        AntiStrucDam += ctval
                    End If

                    If counterattack = False Then
                        returnvalue = returnvalue & ", +" & Str(ctval) & " AntiStruc Dam"
                    End If
                End If

            End If
        End If


        If counterattack = False Then
            'register this successful attack action
            IList(attnr).ILastAttackDone = CombatRound
        End If

        ' ILastTargeted is stamped only by front-line strikers (BackBench False) or non-land ones;
        ' CheckBreakthrough tests whether an individual has gone untargeted for two rounds.
        If counterattack = False Then
            If game.Data.SFTypeObj(IList(attnr).ISFType).BackBench = False Or _
            game.Data.SFTypeObj(IList(attnr).ISFType).Theater > 0 Then
                IList(defnr).ILastTargeted = CombatRound
            End If
        End If

        If counterattack = False Then
            'update combat counters so the units and individuals go into backbench should no longer be targets
            IList(attnr).AttackCount += 1
        End If
        ' AttackedCount grows for return strikes too, feeding the saturation and MaxAttacked
        ' checks; DoSteps resets it every round.
        IList(defnr).AttackedCount += 1

        If counterattack = False Then
            IList(defnr).ILastAttacked = CombatRound
        End If

        landtype = game.Data.HexObj(CombatTarget.x, CombatTarget.y).LandscapeType
        ownunitgroup = game.Data.SFTypeObj(IList(attnr).ISFType).UnitGroup

        AddDetail(returnvalue)

    End Sub

    ''' <summary>
    ''' Ground-type combats only. A defending individual that started a retreat this round, with
    ''' morale at or below RuleVar(37) and readiness below RuleVar(301), surrenders with chance 1 -
    ''' IRdn / RuleVar(301). Example: IRdn 20 against 50 surrenders when Rnd &gt; 0.4, 60 percent of
    ''' the time. Surrender sets IKilled to 1, not the round, plus ICapitulate, and credits the
    ''' attacker's KillIsRegVar slot.
    ''' </summary>
    Public Sub CheckCapitulation()
        Dim c As Integer
        Dim capit As Integer
        Dim winner As Integer
        Dim loser As Integer
        Dim typ As Integer
        Dim slot As Integer

        If CombatType = LANDATTACK Or CombatType = SEAATTACK Or CombatType = PARADROP Or CombatType = AMPH Or CombatType = LANDSURPRISE Or CombatType = REBEL Then

            For c = 0 To ICounter
                If IList(c).IAttacker = 0 And (IList(c).IRetreat > 0 Or IList(c).IRetreated > 0) Then
                    If IList(c).IKilled = 0 Then
                        capit = 0
                        If IList(c).IMor <= game.Data.RuleVar(37) Then
                            If IList(c).IRdn < game.Data.RuleVar(301) And IList(c).IRetreat = CombatRound Then
                                If (Rnd() > IList(c).IRdn / game.Data.RuleVar(301)) Then
                                    capit = 1
                                End If
                            End If
                        End If
                        If capit = 1 Then
                            IList(c).IKilled = 1
                            IList(c).ICapitulate = True
                            If game.Data.SFTypeObj(IList(c).ISFType).KillIsRegVar > -1 Then
                                slot = game.Data.SFTypeObj(IList(c).ISFType).KillIsRegVar
                                game.Data.RegimeObj(AttackerRegime).RegimeSlot(slot) = game.Data.RegimeObj(AttackerRegime).RegimeSlot(slot) + 1
                            End If
                            AddDetail("A defender capitulates..")

                            typ = IList(c).ISFType

                            If IList(c).IAttacker = 1 Then
                                winner = AttackerRegime
                                loser = DefenderRegime
                            Else
                                winner = DefenderRegime
                                loser = AttackerRegime
                            End If

                        End If
                    End If
                End If
            Next c

        End If

        If CombatRound > 30 Then
            'dont let it go on forever
            If CombatType = LANDATTACK Or CombatType = SEAATTACK Or CombatType = PARADROP Or CombatType = AMPH Or CombatType = LANDSURPRISE Or CombatType = REBEL Then
                ' From round 31 every attacker individual still alive surrenders and credits the
                ' defender's regime slot, so CheckVictory then finds no attackers.
                For c = 0 To ICounter
                    If IList(c).IAttacker = 1 Then
                        If IList(c).IKilled = 0 Then
                            'unable to handle the loss.. capitulate
                            IList(c).IKilled = 1
                            IList(c).ICapitulate = True
                            If game.Data.SFTypeObj(IList(c).ISFType).KillIsRegVar > -1 Then
                                slot = game.Data.SFTypeObj(IList(c).ISFType).KillIsRegVar
                                game.Data.RegimeObj(DefenderRegime).RegimeSlot(slot) = game.Data.RegimeObj(DefenderRegime).RegimeSlot(slot) + 1
                            End If
                            AddDetail("An attacker capitulates..")

                            typ = IList(c).ISFType

                            If IList(c).IAttacker = 1 Then
                                winner = AttackerRegime
                                loser = DefenderRegime
                            Else
                                winner = DefenderRegime
                                loser = AttackerRegime
                            End If

                        End If
                    End If
                Next c
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs every strike of one round in sub-rounds. Counters are reset first and crowding factors
    ''' computed from frontage. In sub-round k an individual may strike only if it has made exactly
    ''' k strikes and has attacks left, so every individual gets its first strike, in IList
    ''' initiative order, before anyone gets a second. The loop stops after a full pass with no
    ''' strike. After each strike the target may hit back once if it survived and the rules allow.
    ''' </summary>
    Public Sub DoSteps()

        Dim c As Integer
        Dim u As Integer

        Dim stepdone As Integer
        Dim attval As Integer

        Dim canattack As Integer
        Dim counter As Integer
        Dim ownunitgroup As Integer
        Dim tattackcount As Integer

        Dim attacksize As Integer
        Dim defsize As Integer

        Dim finalenemy As Integer
        Dim dok As Integer
        Dim ctval As Integer

        For u = 0 To ICounter
            IList(u).AttackCount = 0
            IList(u).AttackedCount = 0
            IList(u).ICounterAttacks = 0
        Next u

        For c = 0 To UCounter
            UList(c).UParticipated = 0
        Next c

        ' Attacker crowding: AttackCrowding divided by the summed Frontage of land attackers able
        ' to act, capped at 1. Example: allowance 10 against frontage 25 gives 0.4; frontage 8
        ' would give 1.25, capped to 1. A frontage sum of 0 is treated as 1.
        CrowdingAttMod = 1
        If CombatType = REBEL Or CombatType = LANDATTACK Or CombatType = AMPH Or CombatType = PARADROP Then
            For c = 0 To ICounter
                If TestAttack(c) = True Then
                    If game.Data.SFTypeObj(IList(c).ISFType).Theater = 0 Then
                        If IList(c).IAttacker = 1 Then
                            attacksize = attacksize + game.Data.SFTypeObj(IList(c).ISFType).Frontage
                        End If
                    End If
                End If
            Next c

            If attacksize = 0 Then attacksize = 1

            CrowdingAttMod = AttackCrowding / attacksize
            If CrowdingAttMod > 1 Then CrowdingAttMod = 1

        End If

        ' Defender crowding uses RuleVar(30) against the Frontage of land defenders able to act,
        ' leaving distant AA out.
        CrowdingDefMod = 1

        If CombatType = REBEL Or CombatType = LANDATTACK Or CombatType = AMPH Or CombatType = PARADROP Or CombatType = ARTATTACK Or CombatType = SEAARTATTACK Or CombatType = AIRSTRIKE Or CombatType = BOMB Then
            For c = 0 To ICounter
                If TestAttack(c) = True And IList(c).IAA < 1 Then
                    If game.Data.SFTypeObj(IList(c).ISFType).Theater = 0 Then
                        If IList(c).IAttacker = 0 Then
                            defsize = defsize + game.Data.SFTypeObj(IList(c).ISFType).Frontage
                        End If
                    End If
                End If
            Next c

            If defsize = 0 Then defsize = 1

            CrowdingDefMod = game.Data.RuleVar(30) / defsize
            If CrowdingDefMod > 1 Then CrowdingDefMod = 1

        End If


        tattackcount = -1
        stepdone = 1
        While stepdone > 0
            stepdone = 0
            tattackcount += 1
            AddDetail("Attack SubRound = " & Str(tattackcount + 1))
            For c = 0 To ICounter
                canattack = 1
                counter = 0
                While canattack = 1
                    ' After a strike AttackCount has moved past tattackcount, or the striker is
                    ' dead, so the While exits on its next pass; each individual strikes at most
                    ' once per sub-round.
                    If IList(c).AttackCount < game.Data.SFTypeObj(IList(c).ISFType).Attacks Then
                        canattack = 1
                    Else
                        canattack = 0
                    End If
                    If IList(c).AttackCount <> tattackcount Then canattack = 0
                    If canattack = 1 Then
                        If TestAttack(c) = True Then 'TO ATTACK A TARGET
                            finalenemy = FindOpponent(c)
                            If finalenemy > -1 Then 'YES ATTACK IT
                                counter = counter + 1
                                DoActualAttack(c, finalenemy, False)

                                ' Return strike conditions: the target survived and may target the
                                ' striker, and none of these hold: a pure air mission with a
                                ' non-air striker, an artillery combat, the striker already
                                ' attacked MaxAttacked times or more, the target's AttackPower
                                ' against the striker's group below 1, the target retreating, or
                                ' the target saturated.
                                If IList(finalenemy).IKilled = 0 Then
                                    If TestTarget(finalenemy, c) = True Then
                                        dok = 1
                                        If CombatType = AIRSTRIKE Or CombatType = BOMB Or CombatType = AIRRECON Or CombatType = AIRSUPPLY Or CombatType = AIRLIFT Then
                                            If game.Data.SFTypeObj(IList(c).ISFType).Theater < 2 Then
                                                dok = 0
                                            End If
                                        End If

                                        If CombatType = SEAARTATTACK Or CombatType = ARTATTACK Then
                                            dok = 0
                                        End If
                                        If IList(c).AttackedCount >= game.Data.SFTypeObj(IList(c).ISFType).MaxAttacked Then
                                            dok = 0
                                        End If

                                        ownunitgroup = game.Data.SFTypeObj(IList(c).ISFType).UnitGroup
                                        attval = game.Data.SFTypeObj(IList(finalenemy).ISFType).AttackPower(ownunitgroup)
                                        If attval < 1 Then
                                            dok = 0
                                        End If

                                        If IList(finalenemy).IRetreat > 0 Then
                                            dok = 0
                                        End If
                                        If IList(finalenemy).AttackedCount >= game.Data.SFTypeObj(IList(finalenemy).ISFType).MaxAttacked Then
                                            dok = 0
                                        End If

                                        If dok = 1 Then
                                            DoActualAttack(finalenemy, c, True)
                                        End If
                                    End If
                                End If

                                canattack = 1
                                stepdone = 1
                                ' counter starts at 0 for each individual in each sub-round, so
                                ' IBattleRounds grows by one per strike; CheckBreakthrough asks
                                ' for at least 2.
                                If counter = 1 Then
                                    IList(c).IBattleRounds += 1
                                End If
                            Else

                                'handle units that has no opponent.. must handle antistruc damage

                                If game.Data.SFTypeObj(IList(c).ISFType).AntiStrucPts > 0 Then
                                    If IList(c).IAttacker = 1 Then
                                        If IList(c).ILastAttackDone < CombatRound Then

                                            'register this successful attack action
                                            IList(c).ILastAttackDone = CombatRound

                                            IList(c).AttackCount += 1

                                            ctval = game.Data.SFTypeObj(IList(c).ISFType).AntiStrucPts
                                            ctval = Int((IList(c).IRdn / 100) * ctval)
                                            If ctval = 0 Then
                                                If Rnd() < (IList(c).IRdn / 100) Then
                                                    ctval = 1
                                                End If
                                            End If
                                            ctval = Rnd() * (ctval + 0.5)
                                            ctval /= (IList(c).AttackedCount + 1)


                                            If game.Data.SFTypeObj(IList(c).ISFType).Theater = 2 Then
                                                If CombatType <> BOMB Then
                                                    ctval *= game.Data.RuleVar(128)
                                                End If
                                            End If


                                            If game.Data.SFTypeObj(IList(c).ISFType).SlotNumber > -1 Then
                                                If IList(c).IAttacker = 1 Then
                                                    game.Data.HexObj(CombatTarget.x, CombatTarget.y).AreaCode(game.Data.SFTypeObj(IList(c).ISFType).SlotNumber) += 1
                                                End If
                                            End If


                                            AntiStrucDam += ctval
                                            AddDetail("Individual " & game.Data.SFTypeObj(IList(c).ISFType).Name & " that has no opponent does " & Str(ctval) & " damage anyway")

                                        End If

                                    End If
                                End If

                                canattack = 0

                            End If
                        Else
                            canattack = 0
                        End If
                    End If
                End While
            Next c
        End While

        ' UParticipated is cleared at the start of each DoSteps and set here for every unit, so
        ' CheckOutOfAP charges AP to all units in the battle.
        For u = 0 To UCounter
            UList(u).UParticipated = 1
        Next u


    End Sub

    ''' <summary>
    ''' Appends one unit to UList with its side (tattacker 1 or 0) and retreat hex tretreat and, for
    ''' attackers, the AP needed to reach the target (UApMoveCost) and the most AP it may spend
    ''' before breaking off (UMaxApToSpend), where 9999 means no limit. Staff modifiers come from
    ''' the unit's HQ.
    ''' </summary>
    Public Sub AddUnitToUnits(ByVal tunr As Integer, ByVal tattacker As Integer, ByVal tretreat As Coordinate, ByVal tfrom As Coordinate, ByVal ttoo As Coordinate, Optional ByVal IsInterceptor As Boolean = False, Optional ByVal IsParadropper As Boolean = False, Optional ByVal isAA As Boolean = False)

        Dim defdist As Integer
        Dim x As Integer
        Dim y As Integer
        Dim test As Boolean
        Dim HqPercent As Integer
        Dim HqPowPercent As Integer
        Dim AcceptStaffPercent As Integer

        UCounter += 1
        ReDim Preserve UList(UCounter)
        UList(UCounter).UNr = tunr
        UList(UCounter).Uattacker = tattacker
        UList(UCounter).URetreat = 0
        UList(UCounter).UPanicked = False
        UList(UCounter).UCanRetreat.x = tretreat.x
        UList(UCounter).UCanRetreat.y = tretreat.y
        UList(UCounter).UCanRetreat.onmap = tretreat.onmap
        UList(UCounter).UParadropper = False

        UList(UCounter).UDefIntercept = IsInterceptor

        ' Restores EditObj.TempValue from the snapshot taken in Init; the air and paradrop
        ' branches below read TempValue after MakeMovePrediction, and the copy-back gives each
        ' unit the grid as it was when Init ran.
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                game.EditObj.TempValue(x, y) = TempValue3(x, y)
            Next y
        Next x

        ' HQ units fight with no staff bonus. Other units with an HQ get UStaffMod = 1 +
        ' RuleVar(140) * staff% * hqpow% + HQ staff combat mod * power staff% * hqpow%, both staff
        ' percentages capped at 100. Example: RuleVar(140) 0.2, staff 100, hqpow 50, combat mod
        ' 0.3 and power staff 100 give 1 + 0.1 + 0.15 = 1.25.
        If game.Data.UnitObj(tunr).IsHQ = True Then
            UList(UCounter).UStaffMod = 1
            UList(UCounter).UStaffXpMod = 0
        ElseIf game.Data.UnitObj(tunr).HQ > -1 Then
            HqPercent = game.HandyFunctionsObj.GetStaffPercent(game.Data.UnitObj(tunr).HQ, False, 0, 0)
            HqPowPercent = game.HandyFunctionsObj.GetStaffPercent(game.Data.UnitObj(tunr).HQ, True, 0, 0)
            AcceptStaffPercent = game.HandyFunctionsObj.GetStaffPercent(game.Data.UnitObj(tunr).HQ, False, 0, 0)

            If HqPercent > 100 Then HqPercent = 100
            If HqPowPercent > 100 Then HqPowPercent = 100

            'find hq commander bonus

            If game.Data.UnitObj(tunr).IsHQ = True Then
                UList(UCounter).UStaffMod = 1 + ((game.HandyFunctionsObj.GetStaffCombatMod(tunr)) * (HqPowPercent / 100))
                UList(UCounter).UStaffXpMod = CSng((game.Data.RuleVar(75)) * (HqPercent / 100))
            ElseIf game.Data.UnitObj(tunr).HQ > -1 Then
                UList(UCounter).UStaffMod = 1 + ((game.Data.RuleVar(140) * (AcceptStaffPercent / 100)) * (game.HandyFunctionsObj.Gethqpow(tunr) / 100)) + (game.HandyFunctionsObj.GetStaffCombatMod(game.Data.UnitObj(tunr).HQ) * (HqPowPercent / 100) * (game.HandyFunctionsObj.Gethqpow(tunr) / 100))
                UList(UCounter).UStaffXpMod = (game.Data.RuleVar(75)) * (HqPercent / 100) * (game.HandyFunctionsObj.Gethqpow(tunr) / 100)
            Else
                UList(UCounter).UStaffMod = 1
                UList(UCounter).UStaffXpMod = 0
            End If
        Else
            UList(UCounter).UStaffMod = 1
            UList(UCounter).UStaffXpMod = 0
        End If

        ' Attacker AP rules by combat type: ground attacks preview the move cost into the target
        ' and cap spending at the unit's lowest AP; artillery caps at what is usable at that
        ' distance; air missions and paradrop transports take the predicted cost at the target
        ' from TempValue and cap at the lowest air AP; paradroppers, amphibious and rebel units
        ' pay their lowest AP with no cap.
        If tattacker = 1 Then
            defdist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(UList(UCounter).UNr).X, game.Data.UnitObj(UList(UCounter).UNr).Y, CombatTarget.x, CombatTarget.y)

            If CombatType = LANDATTACK Or CombatType = SEAATTACK Or CombatType = LANDSURPRISE Then
                UList(UCounter).UApMoveCost = game.HandyFunctionsObj.MoveApCostPreview(tunr, tfrom.x, tfrom.y, ttoo.x, ttoo.y, True, False, False, False, False, False, False, False, -1)
                UList(UCounter).UMaxApToSpend = game.HandyFunctionsObj.GetLowestAp(tunr, False)
            ElseIf CombatType = ARTATTACK Then 'art
                UList(UCounter).UMaxApToSpend = game.HandyFunctionsObj.GetLowestlandartAp(tunr, defdist)
            ElseIf CombatType = SEAARTATTACK Then 'sea art
                UList(UCounter).UMaxApToSpend = game.HandyFunctionsObj.GetLowestseaartAp(tunr, defdist)
            ElseIf CombatType = AIRSTRIKE Or CombatType = BOMB Or CombatType = AIRRECON Or CombatType = AIRSUPPLY Or CombatType = AIRLIFT Then
                test = False
                If CombatType = AIRLIFT Then
                    If game.Data.HexObj(TargetX, TargetY).Regime = AttackerRegime Then
                        If game.Data.HexObj(TargetX, TargetY).Location > -1 Then
                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(TargetX, TargetY).Location).Type).IsAirfield = True Then
                                test = True
                            End If
                        End If
                    End If
                End If
                If test = True Then
                    game.HandyFunctionsObj.MakeMovePrediction(tunr, game.Data.UnitObj(tunr).X, game.Data.UnitObj(tunr).Y, False, False, True, False, False, 0, False, False, False, False, True, False, False, -1)
                Else
                    game.HandyFunctionsObj.MakeMovePrediction(tunr, game.Data.UnitObj(tunr).X, game.Data.UnitObj(tunr).Y, False, False, True, False, True, 0, False, False, False, False, False, False, False, -1)
                End If
                ' TempValue at the target holds the predicted AP to fly there; as UApMoveCost it
                ' becomes the minimum AP charged by ReformUnit and the base for mission experience
                ' in CheckVictory.
                UList(UCounter).UApMoveCost = game.EditObj.TempValue(CombatTarget.x, CombatTarget.y)
                UList(UCounter).UMaxApToSpend = game.HandyFunctionsObj.GetLowestAirAp(tunr)
            ElseIf CombatType = PARADROP And IsParadropper = True Then
                UList(UCounter).UParadropper = True
                UList(UCounter).UApMoveCost = game.HandyFunctionsObj.GetLowestAp(UList(UCounter).UNr, False)
                UList(UCounter).UMaxApToSpend = 9999
            ElseIf CombatType = PARADROP And IsParadropper = False Then
                UList(UCounter).UParadropper = False
                game.HandyFunctionsObj.MakeMovePrediction(tunr, game.Data.UnitObj(tunr).X, game.Data.UnitObj(tunr).Y, False, False, False, False, True, 0, False, False, False, False, False, False, False, -1)
                UList(UCounter).UApMoveCost = game.EditObj.TempValue(CombatTarget.x, CombatTarget.y)
                UList(UCounter).UMaxApToSpend = game.HandyFunctionsObj.GetLowestAirAp(tunr)
            ElseIf CombatType = AMPH Then
                UList(UCounter).UApMoveCost = game.HandyFunctionsObj.GetLowestAp(UList(UCounter).UNr, False)
                UList(UCounter).UMaxApToSpend = 9999
            ElseIf CombatType = REBEL Then
                UList(UCounter).UApMoveCost = game.HandyFunctionsObj.GetLowestAp(UList(UCounter).UNr, False)
                UList(UCounter).UMaxApToSpend = 9999
            End If
            UList(UCounter).UApSpend = 0

        Else
            ' Defenders pay no movement and have no AP cap, so CheckOutOfAP never forces them out
            ' for lack of AP.
            UList(UCounter).UApMoveCost = 0
            UList(UCounter).UMaxApToSpend = 9999
            UList(UCounter).UApSpend = 0
            If IsInterceptor Then
                UList(UCounter).UDefIntercept = True
                AddBiggy("Interceptors come to the rescue of the defenders: " & game.Data.UnitObj(tunr).Name)
            End If
            If isAA Then
                AddBiggy("AA from a distance: " & game.Data.UnitObj(tunr).Name)
                UList(UCounter).UAA = 1
            End If

        End If

    End Sub

    ''' <summary>
    ''' Expands every UList unit into individuals, one per Qty of each subformation, skipping
    ''' subformations that can not take part in this combat type (tyy = 1). Each individual copies
    ''' readiness, experience, morale and entrenchment, so losses and gains are tracked per
    ''' individual and averaged back by ReformUnit.
    ''' </summary>
    Public Sub AddToI()

        Dim c As Integer
        Dim s As Integer
        Dim n As Integer
        Dim r As Integer
        Dim y1 As Integer
        Dim tyy As Integer
        Dim dist As Integer
        Dim templandscape As Integer
        Dim testunit As Integer
        Dim testsf As Integer

        For c = 0 To UCounter

            testunit = UList(c).UNr
            If game.Data.UnitObj(testunit).SFCount > -1 Then

                For s = 0 To game.Data.UnitObj(testunit).SFCount
                    testsf = game.Data.UnitObj(testunit).SFList(s)
                    y1 = game.Data.SFObj(testsf).Type
                    tyy = 0
                    ' Ground and amphibious assaults use land types only (Theater 0).
                    If CombatType = LANDATTACK Or CombatType = AMPH Then
                        If game.Data.SFTypeObj(y1).Theater > 0 Then
                            tyy = 1
                        End If
                    End If
                    ' Paradrops leave out naval types (Theater 1).
                    If CombatType = PARADROP Then
                        If game.Data.SFTypeObj(y1).Theater = 1 Then
                            tyy = 1
                        End If
                    End If
                    ' Sea attacks leave out all attacking land types and defending land types
                    ' without artillery range, so land artillery can still fire at ships.
                    If CombatType = SEAATTACK Then
                        If game.Data.SFTypeObj(y1).Theater = 0 Then
                            If UList(c).Uattacker = 0 Then
                                If game.Data.SFTypeObj(y1).ArtRange < 1 Then
                                    tyy = 1
                                End If
                            Else
                                tyy = 1
                            End If
                        End If
                    End If

                    ' Artillery combats leave out attacking types whose ArtRange is shorter than
                    ' the distance; land artillery attacks also drop attacking naval types, and
                    ' sea artillery attacks drop defending naval types and every attacking
                    ' non-naval type.
                    If CombatType = ARTATTACK Or CombatType = SEAARTATTACK Then
                        If UList(c).Uattacker = 1 Then
                            dist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(UList(c).UNr).X, game.Data.UnitObj(UList(c).UNr).Y, CombatTarget.x, CombatTarget.y)

                            If dist > game.Data.SFTypeObj(y1).ArtRange Then
                                tyy = 1
                            End If
                        End If
                    End If

                    If CombatType = ARTATTACK Then
                        If UList(c).Uattacker = 1 Then
                            If game.Data.SFTypeObj(y1).Theater = 1 Then
                                tyy = 1
                            End If
                        End If
                    End If
                    If CombatType = SEAARTATTACK Then
                        If UList(c).Uattacker = 0 Then
                            If game.Data.SFTypeObj(y1).Theater = 1 Then
                                tyy = 1
                            End If
                        End If
                        If UList(c).Uattacker = 1 Then
                            If game.Data.SFTypeObj(y1).Theater <> 1 Then
                                tyy = 1
                            End If
                        End If
                    End If
                    ' Air missions use only air types on the attacking side. Defending air types
                    ' in the target hex are left out when the hex is land without an airfield
                    ' location.
                    If CombatType = AIRSTRIKE Or CombatType = BOMB Or CombatType = AIRRECON Or CombatType = AIRSUPPLY Or CombatType = AIRLIFT Then
                        If UList(c).Uattacker = 1 Then
                            If game.Data.SFTypeObj(y1).Theater < 2 Then
                                tyy = 1
                            End If
                        End If
                        If UList(c).Uattacker = 0 Then
                            If game.Data.SFTypeObj(y1).Theater = 2 Then
                                If game.Data.UnitObj(testunit).X = TargetX Then
                                    If game.Data.UnitObj(testunit).Y = TargetY Then
                                        If game.Data.LandscapeTypeObj(game.Data.HexObj(TargetX, TargetY).LandscapeType).IsSea = False Then
                                            If game.Data.HexObj(TargetX, TargetY).Location = -1 Then
                                                tyy = 1
                                            ElseIf game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(TargetX, TargetY).Location).Type).IsAirfield = False Then
                                                tyy = 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If


                    'extra to stop non intercept units to participate

                    If CombatType = AIRSTRIKE Or CombatType = BOMB Or CombatType = AIRRECON Or CombatType = AIRSUPPLY Or CombatType = AIRLIFT Or CombatType = PARADROP Then
                        ' Interceptor units send only front-line air types (Theater 2, BackBench
                        ' False).
                        If UList(c).Uattacker = 0 Then
                            If UList(c).UDefIntercept = True Then

                                If game.Data.SFTypeObj(y1).Theater < 2 Then
                                    tyy = 1
                                End If
                                If game.Data.SFTypeObj(y1).BackBench = True Then
                                    tyy = 1
                                End If
                            End If
                        End If
                    End If

                    ' In a paradrop the carrying units send only air types, while the dropping
                    ' units send every type not filtered above.
                    If CombatType = PARADROP And UList(c).Uattacker = 1 Then
                        If UList(c).UParadropper = True Then
                        Else
                            If game.Data.SFTypeObj(y1).Theater < 2 Then
                                tyy = 1
                            End If
                        End If
                    End If

                    If UList(c).UAA = 1 Then
                        If game.Data.SFTypeObj(y1).AARange < game.HandyFunctionsObj.Distance(TargetX, TargetY, game.Data.UnitObj(UList(c).UNr).X, game.Data.UnitObj(UList(c).UNr).Y) Then
                            tyy = 1
                        End If
                    End If


                    If tyy = 0 Then

                        ' Individuals of one subformation start with identical values; they differ
                        ' only by what happens to each during the battle.
                        For n = 1 To game.Data.SFObj(testsf).Qty 'add each individual
                            ICounter += 1
                            ReDim Preserve IList(ICounter)

                            IList(ICounter).IBreakTrough = 0

                            templandscape = game.Data.HexObj(CombatTarget.x, CombatTarget.y).LandscapeType

                            IList(ICounter).IInitThrow = 0
                            IList(ICounter).IKilled = 0
                            IList(ICounter).ILastAttacked = 0

                            IList(ICounter).IRdn = game.Data.SFObj(testsf).Rdn
                            IList(ICounter).IRetreat = 0
                            IList(ICounter).IRetreated = 0
                            IList(ICounter).IRetreatMode = 0
                            IList(ICounter).ISFNr = testsf
                            IList(ICounter).IUnr = testunit
                            IList(ICounter).IUlistNr = c
                            IList(ICounter).IXp = game.Data.SFObj(testsf).Xp
                            IList(ICounter).IMor = game.Data.SFObj(testsf).Mor
                            IList(ICounter).IAttacker = UList(c).Uattacker
                            IList(ICounter).ISFType = game.Data.SFObj(testsf).Type
                            IList(ICounter).IParadropper = UList(c).UParadropper

                            If UList(c).UAA = 1 Then
                                IList(ICounter).IAA = 1
                            End If

                            ' Defending land types start with the subformation's CurrentEntrench;
                            ' other types without artillery range start at 0; the rest keep the
                            ' value the new IList entry was created with.
                            If UList(c).Uattacker = 0 And game.Data.SFTypeObj(IList(ICounter).ISFType).Theater = 0 Then
                                IList(ICounter).IEntrench = game.Data.SFObj(testsf).CurrentEntrench
                            Else
                                If game.Data.SFTypeObj(IList(ICounter).ISFType).ArtRange < 1 Then
                                    IList(ICounter).IEntrench = 0
                                End If
                            End If

                            r = game.Data.SFTypeObj(game.Data.SFObj(testsf).Type).UnitGroup

                        Next n

                    End If
                Next s
            End If
        Next c

    End Sub

    ''' <summary>
    ''' True when any individual not on side seenfromside is alive, not retreating and not
    ''' retreated.
    ''' </summary>
    Public Function OtherSideStillFighting(ByVal seenfromside As Integer) As Boolean
        Dim counter As Integer
        Dim c As Integer

        counter = 0
        For c = 0 To ICounter
            If IList(c).IAttacker <> seenfromside Then
                If IList(c).IKilled = 0 And IList(c).IRetreat = 0 And IList(c).IRetreated = 0 Then
                    counter += 1
                End If
            End If
        Next c
        If counter > 0 Then
            OtherSideStillFighting = True
        Else
            OtherSideStillFighting = False
        End If
    End Function

    ''' <summary>
    ''' Charges AP and forces break-offs at the end of each round. retendround stays 0 only when
    ''' defenders exist and all are retreating or killed, outside the listed mission types;
    ''' otherwise every unit that took part spends 10 AP. An attacker whose next 10 AP would pass
    ''' UMaxApToSpend pulls out all its individuals. Example: cap 35 with 30 spent gives 40 &gt; 35,
    ''' so it breaks off.
    ''' </summary>
    Public Sub CheckOutOfAP()
        Dim retendround As Integer
        Dim c As Integer
        Dim u As Integer
        Dim defcount As Integer
        Dim paradropdone As Boolean

        retendround = 0
        defcount = 0

        For c = 0 To ICounter
            If IList(c).IAttacker = 0 Then
                defcount += 1
                If IList(c).IRetreat = 0 Then
                    If IList(c).IKilled = 0 Then
                        retendround += 1
                    End If
                End If
            End If
        Next c

        If CombatType = BOMB Or CombatType = AIRRECON Or CombatType = AIRSUPPLY Or CombatType = AIRLIFT Then
            retendround = 1
        End If
        If defcount = 0 Then 'because all defenders might have been retreated then end round clear always
            retendround = 1
        End If

        If CombatType = SEAARTATTACK Or CombatType = ARTATTACK Then
            retendround = 1
        End If

        If retendround <> 0 Then

            For u = 0 To UCounter
                If UList(u).UParticipated > 0 Then
                    UList(u).UApSpend += 10
                End If


                If UList(u).URetreat = 0 Then
                    If UList(u).Uattacker = 0 Then
                        ' Paradrop at round 5: interceptor defenders and every defending air
                        ' individual withdraw in orderly mode.
                        If CombatType = PARADROP Then
                            If CombatRound = 5 Then
                                If UList(u).UDefIntercept = True Then
                                    For c = 0 To ICounter
                                        If IList(c).IUnr = UList(u).UNr Then
                                            IList(c).IRetreat = CombatRound
                                            IList(c).IRetreated = 1
                                            IList(c).IRetreatMode = 2
                                        End If
                                    Next c
                                    UList(u).URetreat = CombatRound
                                    UList(u).URetreatMode = 2
                                End If

                                For c = 0 To ICounter
                                    If IList(c).IRetreat = 0 Then
                                        If IList(c).IAttacker = 0 Then
                                            If game.Data.SFTypeObj(IList(c).ISFType).Theater = 2 Then
                                                IList(c).IRetreat = CombatRound
                                                IList(c).IRetreated = 1
                                                IList(c).IRetreatMode = 2
                                            End If
                                        End If
                                    End If
                                Next c
                            End If

                        End If
                    End If
                End If


                If UList(u).URetreat = 0 And UList(u).Uattacker = 1 Then
                    If (UList(u).UApSpend + 10) > UList(u).UMaxApToSpend Then
                        For c = 0 To ICounter
                            If IList(c).IUnr = UList(u).UNr Then
                                IList(c).IRetreat = CombatRound
                                IList(c).IRetreated = 1
                                IList(c).IRetreatMode = 2
                            End If
                        Next c
                        UList(u).URetreat = CombatRound
                        UList(u).URetreatMode = 3
                    End If
                    ' Recon, air supply and airlift attackers withdraw after round 2, and so do
                    ' surprise attackers (unit mode 4), making these missions a short pass.
                    If CombatType = AIRRECON Or CombatType = AIRSUPPLY Or CombatType = AIRLIFT Then
                        If CombatRound = 2 Then 'because can move again
                            For c = 0 To ICounter
                                If IList(c).IUnr = UList(u).UNr Then
                                    IList(c).IRetreat = CombatRound
                                    IList(c).IRetreated = 1
                                    IList(c).IRetreatMode = 2
                                End If
                            Next c
                            UList(u).URetreat = CombatRound
                            UList(u).URetreatMode = 2
                        End If
                    End If
                    If CombatType = LANDSURPRISE Then
                        If CombatRound = 2 Then 'because can move again
                            For c = 0 To ICounter
                                If IList(c).IUnr = UList(u).UNr Then
                                    IList(c).IRetreat = CombatRound
                                    IList(c).IRetreated = 1
                                    IList(c).IRetreatMode = 2
                                End If
                            Next c
                            UList(u).URetreat = CombatRound
                            UList(u).URetreatMode = 4
                        End If
                    End If
                    ' Paradrop at round 5: transport units withdraw, and the paradropper casualty
                    ' roll runs at most once per call, guarded by paradropdone, from whichever
                    ' unit entry reaches it first.
                    If CombatType = PARADROP Then
                        If CombatRound = 5 Then
                            If UList(u).UParadropper = False Then
                                For c = 0 To ICounter
                                    If IList(c).IUnr = UList(u).UNr Then
                                        IList(c).IRetreat = CombatRound
                                        IList(c).IRetreated = 1
                                        IList(c).IRetreatMode = 2
                                    End If
                                Next c
                                If paradropdone = False Then
                                    DoParaDropperCasualties()
                                    paradropdone = True
                                End If
                                UList(u).URetreat = CombatRound
                                UList(u).URetreatMode = 2 'again, make it possible for paras to return
                            End If
                        End If

                    End If

                Else

                    If CombatType = PARADROP Then
                        If CombatRound = 5 Then
                            If UList(u).UParadropper = False And paradropdone = False Then
                                DoParaDropperCasualties()
                                paradropdone = True
                            End If
                        End If

                    End If

                End If
            Next u
        End If
    End Sub

    ''' <summary>
    ''' Each paradropper is killed with probability equal to the share of transport carry capacity
    ''' lost. Example: transports carrying 40 of which 10 were killed give 0.25, so each paradropper
    ''' dies with chance one quarter.
    ''' </summary>
    Public Sub DoParaDropperCasualties()
        Dim c As Integer
        Dim totallosses As Integer
        Dim totalcargo As Integer
        Dim result As Single

        For c = 0 To ICounter
            If IList(c).IAttacker = 1 Then
                If IList(c).IParadropper = False Then
                    totalcargo += game.Data.SFTypeObj(IList(c).ISFType).CarryCap
                    If IList(c).IKilled > 0 Then
                        totallosses += game.Data.SFTypeObj(IList(c).ISFType).CarryCap
                    End If
                End If
            End If
        Next c

        result = totallosses / totalcargo

        AddBiggy("Paradroppers suffer " & Str(Int(result * 100)) & "% casualties due to transport losses.")

        If result > 0 Then
            For c = 0 To ICounter
                If IList(c).IAttacker = 1 Then
                    If IList(c).IParadropper = True Then
                        If Rnd() < result Then
                            IList(c).IKilled = CombatRound
                        End If
                    End If
                End If
            Next c
        End If

    End Sub

    ''' <summary>
    ''' An individual that began retreating in round r counts as retreated from round r + 2: a
    ''' retreat started in round 3 completes in round 5. Retreated individuals can no longer be
    ''' targeted and no longer count for victory.
    ''' </summary>
    Public Sub CheckSafeRetreat()
        Dim c As Integer

        For c = 0 To ICounter
            If IList(c).IRetreat > 0 Then
                If IList(c).IRetreat + 2 <= CombatRound Then
                    IList(c).IRetreated = 1
                End If
            End If
        Next

    End Sub

    Public Sub PreBattleStuff()

        'this sub handles special combat stuff like
        'detecting hidden units etc.. .for example for airsupport

    End Sub

    Public Sub MoraleTest()

    End Sub

    ''' <summary>
    ''' Voluntary withdrawal. For a unit not panicked and not yet retreating, probmod is its
    ''' SODefendPercent; when the share of its PowerPts still fighting falls below probmod, every
    ''' active individual retreats in orderly mode 2 and loses (100 - probmod) / 2 percent morale.
    ''' Example: 12 of 40 power left is 30 percent, below a setting of 50, so the unit retreats and
    ''' morale drops 25 percent.
    ''' </summary>
    Public Sub CheckOrderlyUnitRetreat()
        Dim c As Integer
        Dim u As Integer
        Dim probmod As Integer
        Dim mortot As Integer
        Dim totalmor As Integer
        Dim isout As Integer
        Dim retreat As Integer
        Dim bigstring As String

        For u = 0 To UCounter
            If UList(u).UPanicked = False Then

                probmod = game.Data.UnitObj(UList(u).UNr).SODefendPercent

                ' No on-map retreat hex, artillery combats, defenders inside the target hex of air
                ' missions and the no-retreat assault types all set probmod to 0 and skip the
                ' test.
                If UList(u).UCanRetreat.onmap = False Then
                    probmod = 0
                End If

                If CombatType = ARTATTACK Or CombatType = SEAARTATTACK Then
                    probmod = 0
                End If

                If CombatType = AIRSTRIKE Or CombatType = BOMB Or CombatType = AIRRECON Or CombatType = AIRSUPPLY Or CombatType = AIRLIFT Then
                    If UList(u).Uattacker = 0 Then
                        If game.Data.UnitObj(UList(u).UNr).X = TargetX And game.Data.UnitObj(UList(u).UNr).Y = TargetY Then
                            probmod = 0
                        End If
                    End If
                End If

                ' And binds tighter than Or: PARADROP or AMPH for either side, REBEL only for
                ' attackers.
                If CombatType = PARADROP Or CombatType = AMPH Or CombatType = REBEL And UList(u).Uattacker = 1 Then
                    probmod = 0
                End If

                If probmod > 0 Then

                    If UList(u).URetreat = 0 Then


                        'count total mor cause same as checkmor
                        totalmor = 0
                        mortot = 0

                        For c = 0 To ICounter
                            If IList(c).IUnr = UList(u).UNr Then

                                isout = 0
                                If IList(c).IRetreated > 0 Then
                                    isout = 1
                                End If
                                If IList(c).IRetreat > 0 Then
                                    isout = 1
                                End If
                                If IList(c).IKilled > 0 Then
                                    isout = 1
                                End If
                                If isout = 0 Then
                                    mortot += game.Data.SFTypeObj(IList(c).ISFType).PowerPts
                                End If
                                totalmor += game.Data.SFTypeObj(IList(c).ISFType).PowerPts
                            End If

                        Next c

                        If totalmor = 0 Then
                            totalmor = 1 'di/zero when first the highest stack is leaving/retreated (heroe dies etc)
                        End If

                        retreat = 0
                        ' (mortot * 100) / totalmor is the percent of the unit's PowerPts still
                        ' fighting.
                        If (mortot * 100) / totalmor < probmod Then
                            retreat = 1
                        End If

                        If retreat = 1 Then

                            'add message

                            bigstring = bigstring & "Unit decides to retreat: " & game.Data.UnitObj(UList(u).UNr).Name
                            AddBiggy(bigstring)

                            UList(u).URetreat = CombatRound
                            UList(u).URetreatMode = 1

                            For c = 0 To ICounter
                                If IList(c).IUnr = UList(u).UNr Then

                                    If IList(c).IRetreated = 0 And IList(c).IRetreat = 0 Then

                                        IList(c).IRetreat = CombatRound
                                        IList(c).IRetreatMode = 2

                                        ReduceMor(c, Int((100 - probmod) / 2))

                                    End If
                                End If
                            Next c

                        End If
                    End If
                End If
            End If

        Next u

    End Sub

    ''' <summary>
    ''' Forced withdrawal. probmod is 100 minus the unit's average morale, halved when there is no
    ''' retreat hex. When the remaining power share is below it, the unit panics with chance
    ''' RuleVar(70): UPanicked is set, unit mode 5, each active individual retreats in mode 3 and
    ''' loses RuleVar(129) percent morale. Example: average morale 70 gives 30, and 20 percent power
    ''' left is below it. Unlike the orderly test, paradrop, amphibious and rebel units are not
    ''' exempt.
    ''' </summary>
    Public Sub CheckPanicUnitRetreat()
        'very similar to check mor.. but maybe do check/report better

        Dim c As Integer
        Dim u As Integer
        Dim probmod As Integer
        Dim mortot As Integer
        Dim totalmor As Integer
        Dim isout As Integer
        Dim retreat As Integer
        Dim retreatornot As Integer
        Dim bigstring As String

        For u = 0 To UCounter

            probmod = 100 - game.HandyFunctionsObj.GetAverageMor(UList(u).UNr)

            If UList(u).UCanRetreat.onmap = False Then
                probmod = Int(probmod / 2)
            End If

            If CombatType = ARTATTACK Or CombatType = SEAARTATTACK Then
                probmod = 0
            End If

            If CombatType = AIRSTRIKE Or CombatType = BOMB Or CombatType = AIRRECON Or CombatType = AIRSUPPLY Or CombatType = AIRLIFT Then
                If UList(u).Uattacker = 0 Then
                    If game.Data.UnitObj(UList(u).UNr).X = TargetX And game.Data.UnitObj(UList(u).UNr).Y = TargetY Then
                        probmod = 0
                    End If
                End If
            End If


            If probmod > 0 Then

                If UList(u).URetreat = 0 Then


                    'count total mor cause same as checkmor
                    totalmor = 0
                    mortot = 0

                    For c = 0 To ICounter
                        If IList(c).IUnr = UList(u).UNr Then

                            isout = 0
                            If IList(c).IRetreated > 0 Then
                                isout = 1
                            End If
                            If IList(c).IRetreat > 0 Then
                                isout = 1
                            End If
                            If IList(c).IKilled > 0 Then
                                isout = 1
                            End If
                            If isout = 0 Then
                                mortot += game.Data.SFTypeObj(IList(c).ISFType).PowerPts
                            End If
                            totalmor += game.Data.SFTypeObj(IList(c).ISFType).PowerPts
                        End If

                    Next c

                    If totalmor = 0 Then
                        totalmor = 1 'di/zero when first the highest stack is leaving/retreated (heroe dies etc)
                    End If

                    retreat = 0
                    If (mortot * 100) / totalmor < probmod Then
                        retreat = 1
                    End If

                    If retreat = 1 Then
                        'try this.. an halfhearted morale test

                        retreatornot = 1
                        If retreatornot = 1 Then
                            If Rnd() >= game.Data.RuleVar(70) Then
                                retreatornot = 0
                            End If
                        End If

                        If retreatornot = 1 Then

                            'add message

                            bigstring = bigstring & "Unit Panics!: " & game.Data.UnitObj(UList(u).UNr).Name

                            UList(u).UPanicked = True

                            AddBiggy(bigstring)

                            UList(u).URetreat = CombatRound
                            UList(u).URetreatMode = 5

                            For c = 0 To ICounter
                                If IList(c).IUnr = UList(u).UNr Then

                                    If IList(c).IRetreated = 0 And IList(c).IRetreat = 0 Then

                                        IList(c).IRetreat = CombatRound
                                        IList(c).IRetreatMode = 3

                                        ReduceMor(c, CInt(game.Data.RuleVar(129)))

                                    End If
                                End If
                            Next c

                        End If
                    End If
                End If
            End If

        Next u

    End Sub

    ''' <summary>
    ''' Summarises IList into EditObj per side and subformation type: one record per (IAttacker,
    ''' ISFType) pair, counting killed and surviving individuals. HisRegimeWon is reset to -1 here
    ''' and set by EndBattle afterwards.
    ''' </summary>
    Public Sub FillEditObjHisLoss()
        Dim c As Integer
        Dim thecounter As Integer
        Dim lossnr As Integer

        game.EditObj.HisLossCounter = -1
        ReDim game.EditObj.HisLossAttacker(0)
        ReDim game.EditObj.HisLossDEAD(0)
        ReDim game.EditObj.HisLossOK(0)
        ReDim game.EditObj.HisLossSFType(0)

        game.EditObj.HisRegimeWon = -1

        For c = 0 To ICounter
            thecounter = -1
            If game.EditObj.HisLossCounter > -1 Then
                For lossnr = 0 To game.EditObj.HisLossCounter
                    If game.EditObj.HisLossAttacker(lossnr) = IList(c).IAttacker And game.EditObj.HisLossSFType(lossnr) = IList(c).ISFType Then
                        thecounter = lossnr
                        Exit For
                    End If
                Next lossnr
            End If
            If thecounter = -1 Then

                game.EditObj.HisLossCounter += 1
                ReDim Preserve game.EditObj.HisLossAttacker(game.EditObj.HisLossCounter)
                ReDim Preserve game.EditObj.HisLossDEAD(game.EditObj.HisLossCounter)
                ReDim Preserve game.EditObj.HisLossOK(game.EditObj.HisLossCounter)
                ReDim Preserve game.EditObj.HisLossSFType(game.EditObj.HisLossCounter)

                game.EditObj.HisLossAttacker(game.EditObj.HisLossCounter) = IList(c).IAttacker
                game.EditObj.HisLossSFType(game.EditObj.HisLossCounter) = IList(c).ISFType

                thecounter = game.EditObj.HisLossCounter

            End If
            If IList(c).IKilled > 0 Then
                game.EditObj.HisLossDEAD(thecounter) += 1
            Else
                game.EditObj.HisLossOK(thecounter) += 1
            End If
        Next c

    End Sub

    ''' <summary>
    ''' Counts active attacker individuals (not retreating) and active defender individuals
    ''' (retreating ones still count), ignoring distant AA. When either side is empty it applies
    ''' structural damage, hands out mission experience and mission effects, then ends the battle: 2
    ''' if only defenders remain, 1 if only attackers, 3 if neither.
    ''' </summary>
    Public Sub CheckVictory()
        Dim c As Integer
        Dim attcount As Integer
        Dim defcount As Integer
        Dim t2 As Integer
        Dim temploc As Integer
        Dim strength As Integer
        Dim percent As Integer
        Dim ReconPoints As Integer
        Dim totalcargo As Integer
        Dim fraction As Single
        Dim hexw As Integer
        Dim supplygiven As Integer

        temploc = game.Data.HexObj(TargetX, TargetY).Location

        For c = 0 To ICounter
            If IList(c).IRetreated = 0 And IList(c).IKilled = 0 And IList(c).IAA <= 0 Then
                If IList(c).IAttacker = 1 Then
                    If IList(c).IRetreat < 1 Then
                        attcount += 1
                    End If
                Else
                    defcount += 1
                End If
            End If
        Next c

        ' Bombing with the defenders gone, and artillery on a hex with a location, leave
        ' BattleEnded at 0, so the attackers keep dealing structural damage until they break off.
        If defcount = 0 And attcount > 0 Then
            If CombatType = BOMB Then
                Exit Sub
            End If
            If CombatType = SEAARTATTACK Or CombatType = ARTATTACK Then
                If game.Data.HexObj(TargetX, TargetY).Location > -1 Then
                    Exit Sub
                End If
            End If
        End If


        If attcount = 0 Or defcount = 0 Then

            ' This block runs in the round the battle ends. BOMB passes its OrderBombMode as the
            ' first flag of DoStrucPtsDammage; every other type passes the second flag.
            strength = 0
            strength += AntiStrucDam
            If game.EditObj.CombatSim = False Then
                If strength > 0 Then
                    If CombatType = BOMB And game.EditObj.OrderBombMode = 1 Then
                        game.HandyFunctionsObj.DoStrucPtsDammage(TargetX, TargetY, strength, True, False)
                    ElseIf CombatType = BOMB And game.EditObj.OrderBombMode = 0 Then
                        game.HandyFunctionsObj.DoStrucPtsDammage(TargetX, TargetY, strength, False, False)
                    Else
                        game.HandyFunctionsObj.DoStrucPtsDammage(TargetX, TargetY, strength, False, True)
                    End If

                    ' If the damage just destroyed the location, defenders keep a third of their
                    ' entrenchment, capped at the bare terrain's DefBonusMax, and units in the
                    ' target hex lose their air and naval subformations.
                    If game.Data.HexObj(TargetX, TargetY).Location = -1 And temploc <> -1 Then 'last round dammage destroys hex.. and entrench occur
                        For c = 0 To ICounter
                            If IList(c).IAttacker = 0 Then
                                IList(c).IEntrench = Int(IList(c).IEntrench / 3)
                                If IList(c).IEntrench > game.Data.LandscapeTypeObj(game.Data.HexObj(TargetX, TargetY).LandscapeType).DefBonusMax(game.Data.SFTypeObj(IList(c).ISFType).UnitGroup) Then
                                    IList(c).IEntrench = game.Data.LandscapeTypeObj(game.Data.HexObj(TargetX, TargetY).LandscapeType).DefBonusMax(game.Data.SFTypeObj(IList(c).ISFType).UnitGroup)
                                End If
                            End If
                        Next c
                        For c = 0 To UCounter
                            If game.Data.UnitObj(UList(c).UNr).X = TargetX Then
                                If game.Data.UnitObj(UList(c).UNr).Y = TargetY Then
                                    killairandnavy(c)
                                End If
                            End If

                        Next c
                    End If

                End If
            End If

            ' Mission experience: each attacking bomber with structural attack gets Int(Rnd *
            ' min(160, 1.6 * UApMoveCost) / 10) points, so at most 16. Example: UApMoveCost 50
            ' gives a cap of 80 and 0 to 8 points. Recon uses 80 and the cargo missions 120 with
            ' the same formula.
            If CombatType = BOMB Then 'bomb
                'give reputation

                For c = 0 To ICounter
                    If IList(c).IAttacker = 1 Then
                        If game.Data.SFTypeObj(IList(c).ISFType).Theater = 2 Then
                            If game.Data.SFTypeObj(IList(c).ISFType).AntiStrucPts > 0 Then
                                percent = Int(160 * (UList(IList(c).IUlistNr).UApMoveCost / 100))
                                If percent > 160 Then
                                    percent = 160
                                End If
                                percent = Rnd() * percent
                                percent = Int(percent / 10)
                                AddXp(c, percent)
                            End If
                        End If
                    End If
                Next c
            End If

            If CombatType = AIRRECON Then
                'give reputation

                For c = 0 To ICounter
                    If IList(c).IAttacker = 1 Then
                        If game.Data.SFTypeObj(IList(c).ISFType).Theater = 2 Then
                            percent = Int(80 * (UList(IList(c).IUlistNr).UApMoveCost / 100))
                            If percent > 80 Then
                                percent = 80
                            End If
                            percent = Rnd() * percent
                            percent = Int(percent / 10)
                            AddXp(c, percent)
                        End If
                    End If
                Next c
            End If

            If CombatType = PARADROP Or CombatType = AIRSUPPLY Or CombatType = AIRLIFT Then
                'give reputation

                For c = 0 To ICounter
                    If IList(c).IAttacker = 1 Then
                        If game.Data.SFTypeObj(IList(c).ISFType).Theater = 2 Then
                            If game.Data.SFTypeObj(IList(c).ISFType).CarryCap > 0 Then
                                percent = Int(120 * (UList(IList(c).IUlistNr).UApMoveCost / 100))
                                If percent > 120 Then
                                    percent = 120
                                End If
                                percent = Rnd() * percent
                                percent = Int(percent / 10)
                                AddXp(c, percent)
                            End If
                        End If
                    End If
                Next c
            End If

        End If

        ' Recon strength sums ReconPts of attackers not killed and either never retreating or in
        ' orderly retreat; DoAirRecon receives it with the first UList unit.
        If (attcount = 0 Or defcount = 0) And CombatType = AIRRECON Then
            ReconPoints = 0

            For c = 0 To ICounter
                If IList(c).IAttacker = 1 Then
                    If IList(c).IKilled = 0 And (IList(c).IRetreatMode = 2 Or IList(c).IRetreatMode = 0) Then
                        ReconPoints += game.Data.SFTypeObj(IList(c).ISFType).ReconPts
                    End If
                End If
            Next c

            If ReconPoints > 0 Then
                game.EditObj.CombatOneSentence = "Executed recon mission with " & Trim(Str(ReconPoints)) & " recon points."
                game.HandyFunctionsObj.DoAirRecon(TargetX, TargetY, ReconPoints, UList(0).UNr)
            End If
        End If

        ' Delivered supply: surviving carry capacity over EditObj.AirSupplyCarry, times
        ' AirSupplyPts, then halved unless landed at an airfield, where the factor is 0.5 plus 0.5
        ' times the airfield's remaining structure share. Example: 30 of 40 capacity and 100
        ' points give 75; an airfield at 60 percent gives 75 * 0.8 = 60. The HQ is charged the
        ' full AirSupplyPts.
        If (attcount = 0 Or defcount = 0) And CombatType = AIRSUPPLY Then

            ReconPoints = 0
            'calc numbers..

            For c = 0 To ICounter
                If IList(c).IAttacker = 1 Then
                    If IList(c).IKilled = 0 And (IList(c).IRetreatMode = 2 Or IList(c).IRetreatMode = 0) Then
                        ReconPoints += game.Data.SFTypeObj(IList(c).ISFType).CarryCap
                    End If
                End If
            Next c

            'calc supply points

            fraction = ReconPoints / game.EditObj.AirSupplyCarry
            supplygiven = Int(fraction * game.EditObj.AirSupplyPts)

            If game.Data.HexObj(game.EditObj.TargetX, game.EditObj.TargetY).Location > -1 Then
                'airfield/port bonus.. only up to > 1 no penalitys
                hexw = game.Data.HexObj(game.EditObj.TargetX, game.EditObj.TargetY).Location

                If game.Data.LocTypeObj(game.Data.LocObj(hexw).Type).IsAirfield Then
                    supplygiven *= (0.5 + (0.5 * (game.Data.LocObj(hexw).StructuralPts / game.Data.LocTypeObj(game.Data.LocObj(hexw).Type).StructuralPts)))
                Else
                    supplygiven *= 0.5
                End If

            Else
                supplygiven *= 0.5
            End If

            game.EditObj.CombatOneSentence = "Executed air supply mission. Delivered:  " & Trim(Str(supplygiven)) & " supply points of " & Trim(Str(game.EditObj.AirSupplyPts))

            game.Data.UnitObj(game.EditObj.AirSupplyHq).Supply -= game.EditObj.AirSupplyPts

            game.HandyFunctionsObj.DisperseAirSupply(game.EditObj.TargetX, game.EditObj.TargetY, supplygiven)
        End If

        ' Airlift loss share: carry capacity of attacking individuals killed or left in forced or
        ' panic retreat, over total carry. EndBattle applies it to the lifted unit through
        ' PassengerDammage.
        If (attcount = 0 Or defcount = 0) And CombatType = AIRLIFT Then
            ReconPoints = 0
            totalcargo = 0

            For c = 0 To ICounter
                If IList(c).IAttacker = 1 Then
                    If Not (IList(c).IKilled = 0 And (IList(c).IRetreatMode = 2 Or IList(c).IRetreatMode = 0)) Then
                        ReconPoints += game.Data.SFTypeObj(IList(c).ISFType).CarryCap
                    End If
                    totalcargo += game.Data.SFTypeObj(IList(c).ISFType).CarryCap
                End If
            Next c

            fraction = ReconPoints / totalcargo

            game.EditObj.CombatOneSentence = "Executed airlift mission. Lost " & Str(Int(fraction * 100)) & "% of passengers."

            game.EditObj.PassengerDammage = fraction


        End If

        ' Defenders hold: every unit is reformed and surviving attackers fall back to their
        ' retreat hexes.
        If attcount = 0 And defcount > 0 Then
            For c = 0 To UCounter
                ReformUnit(c)
                If UList(c).Uattacker = 1 And UList(c).UDead = 0 Then
                    AddDetail("Attacking unit retreats")
                    DoRetreat(c)
                End If
            Next c
            BattleEnded = 2
        End If

        ' Attackers win: units are reformed; in the ground-type combats defender units lose their
        ' air and naval subformations; surviving defenders retreat except in bombardment,
        ' artillery and air-strike combats and in sea attacks on land; land attackers record the
        ' hex in FreeCombatX and FreeCombatY.
        If defcount = 0 And attcount > 0 Then

            For c = 0 To UCounter
                ReformUnit(c)
                If CombatType = LANDATTACK Then
                    If UList(c).Uattacker = 0 Then
                        killairandnavy(c)
                    End If
                End If
                If CombatType = PARADROP Then
                    If UList(c).Uattacker = 0 Then
                        killairandnavy(c)
                    End If
                End If
                If CombatType = AMPH Then
                    If UList(c).Uattacker = 0 Then
                        killairandnavy(c)
                    End If
                End If
                If CombatType = REBEL Then
                    If UList(c).Uattacker = 0 Then
                        killairandnavy(c)
                    End If
                End If
                If CombatType = SEAATTACK Then
                    If UList(c).Uattacker = 0 Then
                        If game.Data.LandscapeTypeObj(game.Data.HexObj(CombatTarget.x, CombatTarget.y).LandscapeType).IsSea = False Then
                            killairandnavy(c)
                        End If
                    End If
                End If

                'shouldn't have retreat if the land unit moves over hex..
                If UList(c).Uattacker = 0 And UList(c).UDead = 0 Then
                    If CombatType <> SEAARTATTACK And CombatType <> ARTATTACK And CombatType <> BOMB And CombatType <> AIRSTRIKE Then
                        If Not (game.Data.LandscapeTypeObj(game.Data.HexObj(TargetX, TargetY).LandscapeType).IsSea = False And CombatType = SEAATTACK) Then
                            AddDetail("Defending Unit retreats")
                            DoRetreat(c)
                        End If
                    End If
                End If

                If UList(c).Uattacker = 1 Then
                    If CombatType = LANDATTACK Then
                        If game.EditObj.CombatSim = False Then
                            game.Data.UnitObj(UList(c).UNr).FreeCombatX = TargetX
                            game.Data.UnitObj(UList(c).UNr).FreeCombatY = TargetY
                        End If
                    End If
                End If

            Next c

            BattleEnded = 1

            ' Ownership changes only outside simulation and only for the occupying assault types:
            ' the location loses its HQ and its four production slots are cleared.
            If game.EditObj.CombatSim = False Then
                If CombatType = LANDATTACK Or CombatType = PARADROP Or CombatType = AMPH Or CombatType = REBEL Then
                    game.Data.HexObj(CombatTarget.x, CombatTarget.y).Regime = AttackerRegime
                    If game.Data.HexObj(CombatTarget.x, CombatTarget.y).Location > -1 Then
                        game.Data.LocObj(game.Data.HexObj(CombatTarget.x, CombatTarget.y).Location).HQ = -1
                        For t2 = 0 To 3
                            game.Data.LocObj(game.Data.HexObj(CombatTarget.x, CombatTarget.y).Location).Production(t2) = -1
                            game.Data.LocObj(game.Data.HexObj(CombatTarget.x, CombatTarget.y).Location).ProdPercent(t2) = 0
                            game.Data.LocObj(game.Data.HexObj(CombatTarget.x, CombatTarget.y).Location).ProdPointRemainder(t2) = 0
                        Next t2
                    End If
                End If
            End If

        End If


        ' Standoff, with both sides gone: units are reformed and survivors retreat, except
        ' defenders in bombardment, artillery, air-strike and paradrop combats, and everyone in
        ' sea attacks on land.
        If defcount = 0 And attcount = 0 Then
            For c = 0 To UCounter
                ReformUnit(c)
                If CombatType = LANDATTACK Then
                    If UList(c).Uattacker = 0 Then
                        killairandnavy(c)
                    End If
                End If
                If CombatType = AMPH Then
                    If UList(c).Uattacker = 0 Then
                        killairandnavy(c)
                    End If
                End If
                If CombatType = REBEL Then
                    If UList(c).Uattacker = 0 Then
                        killairandnavy(c)
                    End If
                End If
                If CombatType = SEAATTACK Then
                    If UList(c).Uattacker = 0 Then
                        If game.Data.LandscapeTypeObj(game.Data.HexObj(CombatTarget.x, CombatTarget.y).LandscapeType).IsSea = False Then
                            killairandnavy(c)
                        End If
                    End If
                End If

                If UList(c).UDead = 0 Then
                    If Not (game.Data.LandscapeTypeObj(game.Data.HexObj(TargetX, TargetY).LandscapeType).IsSea = False And CombatType = SEAATTACK) Then
                        If UList(c).Uattacker = 1 Or Not (CombatType = SEAARTATTACK Or CombatType = ARTATTACK Or CombatType = BOMB Or CombatType = AIRSTRIKE Or CombatType = PARADROP) Then
                            AddDetail("Att or Def Unit retreats due to standoff")
                            DoRetreat(c)
                        End If
                    End If
                End If
            Next c

            BattleEnded = 3
        End If

    End Sub

    ''' <summary>
    ''' Writes a finished battle back into the game. With BattleEnded set it records losses and the
    ''' winner, prunes empty subformations, restores ZOC, applies cargo losses, selects a surviving
    ''' attacker on the attacker's turn, removes dead units, moves an airlifted unit, raises the
    ''' hex's MaxRecon and writes history. The map-wide ZOC recount, infrastructure damage and log
    ''' file run even when BattleEnded is 0.
    ''' </summary>
    Public Sub EndBattle()

        Dim unr As Integer
        Dim u As Integer
        Dim s As Integer
        Dim sf As Integer
        Dim x As Integer
        Dim y As Integer
        Dim a As Integer
        Dim r As Integer
        Dim help As Integer
        Dim counter As Integer
        Dim deadunits As New UnitList

        'load into editobj attacker/defender information which is later saved in combat object

        If BattleEnded > 0 Then

            FillEditObjHisLoss()

            game.EditObj.HisLossAttReg = AttackerRegime
            game.EditObj.HisLossDefReg = DefenderRegime


            ' Only the occupying combats name a winner: 1 the attacker, 2 the defender, 3 nobody.
            If CombatType = LANDATTACK Or CombatType = SEAATTACK Or CombatType = AMPH Or CombatType = PARADROP Or CombatType = REBEL Then
                If BattleEnded = 1 Then
                    game.EditObj.HisRegimeWon = AttackerRegime
                End If
                If BattleEnded = 2 Then
                    game.EditObj.HisRegimeWon = DefenderRegime
                End If
                If BattleEnded = 3 Then
                    game.EditObj.HisRegimeWon = -1
                End If
            Else
                game.EditObj.HisRegimeWon = -1
            End If

            ' Subformation lists are walked from the last index down, so removing one with
            ' RemoveSF does not shift the indices still to be visited.
            For u = 0 To UCounter
                If UList(u).UDead = 0 Then
                    unr = UList(u).UNr
                    s = game.Data.UnitObj(unr).SFCount
                    While s >= 0
                        sf = game.Data.UnitObj(unr).SFList(s)
                        If game.Data.SFObj(sf).Qty < 1 Then
                            game.Data.UnitObj(unr).RemoveSF(sf)
                        End If
                        s -= 1
                    End While
                End If
            Next u

            ' ZOC is restored around surviving defenders first, then around surviving attackers
            ' except paradrop transports, recon flights and air strikes or bombing; landed
            ' paradroppers, amphibious and rebel units also set recon around themselves.
            For u = 0 To UCounter
                If UList(u).UDead = 0 And UList(u).Uattacker = 0 Then

                    game.HandyFunctionsObj.SetOnlyZOCAround(game.Data.UnitObj(UList(u).UNr).X, game.Data.UnitObj(UList(u).UNr).Y, game.Data.UnitObj(UList(u).UNr).Regime, UList(u).UNr)

                End If
            Next u

            For u = 0 To UCounter
                If UList(u).UDead = 0 Then
                    If UList(u).Uattacker = 1 Then
                        If Not (CombatType = PARADROP And UList(u).UParadropper = False) Then
                            If Not (CombatType = AIRRECON) Then
                                If Not (CombatType = AIRSTRIKE Or CombatType = BOMB) Then
                                    game.HandyFunctionsObj.SetOnlyZOCAround(game.Data.UnitObj(UList(u).UNr).X, game.Data.UnitObj(UList(u).UNr).Y, AttackerRegime, UList(u).UNr)
                                End If
                            End If
                        End If
                        If CombatType = PARADROP And UList(u).UParadropper = True Or CombatType = AMPH Or CombatType = REBEL Then
                            game.HandyFunctionsObj.SetOnlyReconAround(game.Data.UnitObj(UList(u).UNr).X, game.Data.UnitObj(UList(u).UNr).Y, game.Data.UnitObj(UList(u).UNr).Regime, UList(u).UNr)
                        End If
                    End If
                End If
            Next u

            ' CheckCargoLoss runs for every unit with the shared deadunits list; for units already
            ' dead its result is overwritten with 1 so they stay dead.
            For u = 0 To UCounter
                If UList(u).UDead = 0 Then
                    UList(u).UDead = game.HandyFunctionsObj.CheckCargoLoss(UList(u).UNr, deadunits, AttackerRegime, DefenderRegime)
                Else
                    UList(u).UDead = game.HandyFunctionsObj.CheckCargoLoss(UList(u).UNr, deadunits, AttackerRegime, DefenderRegime)
                    UList(u).UDead = 1
                End If
            Next u

            ' On the attacker's turn the map selection moves to a surviving attacker, preferring
            ' one that did not retreat; the click loop then calls ClickOnHexGivesUnit up to 21
            ' times until it returns the chosen unit.
            If game.Data.Turn = AttackerRegime Then
                'does not make sense.. to center on a unit that is just retreating
                'better to center on attacker if possible.. not retreating attacker
                help = -1
                For u = 0 To UCounter
                    If UList(u).Uattacker = 1 Then
                        If UList(u).UDead = 0 Then
                            help = UList(u).UNr
                            game.SelectX = game.Data.UnitObj(help).X
                            game.SelectY = game.Data.UnitObj(help).Y

                        End If
                    End If
                Next u
                For u = 0 To UCounter
                    If UList(u).Uattacker = 1 Then
                        If UList(u).UDead = 0 Then
                            If UList(u).URetreat = 0 Then
                                help = UList(u).UNr
                                game.SelectX = game.Data.UnitObj(help).X
                                game.SelectY = game.Data.UnitObj(help).Y
                            End If
                        End If
                    End If
                Next u
                'test click
                If help > -1 Then
                    counter = 0
                    game.EditObj.UnitSelected = help
                    While help <> game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, False, 1) 'only a passenger unit
                        counter += 1
                        If counter > 20 Then
                            Exit While
                        End If
                    End While
                End If

            End If


            ' Units in deadunits are first taken off every carrier's passenger list and then
            ' removed by KillUnit, walking unit numbers from highest to lowest.
            For a = game.Data.UnitCounter To 0 Step -1
                If game.Data.UnitObj(a).PassengerCounter > -1 Then
                    For s = game.Data.UnitObj(a).PassengerCounter To 0 Step -1
                        If deadunits.CheckIfPresent(game.Data.UnitObj(a).PassengerList(s)) Then
                            game.Data.UnitObj(a).RemovePassenger(game.Data.UnitObj(a).PassengerList(s))
                        End If
                    Next s
                End If
            Next


            For a = game.Data.UnitCounter To 0 Step -1
                If deadunits.CheckIfPresent(a) Then
                    KillUnit(a)

                ElseIf a = game.EditObj.OrderTarget And CombatType = AIRLIFT Then

                    'check if the unit has survived or not

                    If game.EditObj.PassengerDammage > 0 Then
                        game.HandyFunctionsObj.DoLoseCargo(game.EditObj.OrderTarget, game.EditObj.PassengerDammage, AttackerRegime, DefenderRegime)
                    End If

                    ' The airlifted unit (OrderTarget) has just lost cargo by PassengerDammage; if
                    ' no subformations remain it is removed, otherwise it is placed in the airlift
                    ' target hex with AP and EP 0 and entrenchment set to that terrain's DefBonus.
                    r = game.Data.UnitObj(game.EditObj.OrderTarget).SFCount
                    If r = -1 Then
                        game.Data.RemoveUnit(game.EditObj.OrderTarget, game)
                    Else

                        game.Data.HexObj(game.Data.UnitObj(game.EditObj.OrderTarget).X, game.Data.UnitObj(game.EditObj.OrderTarget).Y).RemoveUnitFromList(game.EditObj.OrderTarget)
                        game.Data.HexObj(game.EditObj.TargetX, game.EditObj.TargetY).AddUnitToList(game.EditObj.OrderTarget)
                        game.Data.UnitObj(game.EditObj.OrderTarget).X = game.EditObj.TargetX
                        game.Data.UnitObj(game.EditObj.OrderTarget).Y = game.EditObj.TargetY

                        For s = 0 To r
                            sf = game.Data.UnitObj(game.EditObj.OrderTarget).SFList(s)
                            game.Data.SFObj(sf).Ap = 0
                            game.Data.SFObj(sf).CurrentEntrench = game.Data.LandscapeTypeObj(game.Data.HexObj(game.Data.UnitObj(game.EditObj.OrderTarget).X, game.Data.UnitObj(game.EditObj.OrderTarget).Y).LandscapeType).DefBonus(game.Data.SFTypeObj(game.Data.SFObj(sf).Type).UnitGroup)
                            game.Data.SFObj(sf).EP = 0

                        Next
                    End If


                Else

                    ' Units flagged UDead by ReformUnit, DoRetreat, killairandnavy or
                    ' CheckCargoLoss are removed here.
                    For s = 0 To UCounter
                        If UList(s).UDead = 1 And UList(s).UNr = a Then
                            KillUnit(a)
                        End If
                    Next s

                End If

            Next a

            'replace def value

            If CombatType = LANDSURPRISE Then
                ' A surprise attack first sets MaxRecon to 999.
                game.Data.HexObj(TargetX, TargetY).MaxRecon = 999
            End If

            ' Other combats, except artillery and recon, raise MaxRecon by RuleVar(56) times the
            ' share of 10 rounds fought and reveal the hex to the attacker. Example: 4 rounds add
            ' Int(RuleVar(56) * 0.4); 12 rounds count as 10.
            If CombatType <> SEAARTATTACK And CombatType <> ARTATTACK And CombatType <> AIRRECON Then

                counter = CombatRound
                If counter > 10 Then counter = 10

                game.Data.HexObj(TargetX, TargetY).MaxRecon = game.Data.HexObj(TargetX, TargetY).MaxRecon + Int(game.Data.RuleVar(56) * (counter / 10))

                game.Data.HexObj(TargetX, TargetY).SeeNow(AttackerRegime) = 1

            End If

            ' History: the target hex entry carries CombatOneSentence, then a new step marks every
            ' hex in HexList, with no regime for rebel battles.
            If game.EditObj.CombatSim = False Then
                game.HandyFunctionsObj.HistoryAddHex(HexList.coord(0).x, HexList.coord(0).y, AttackerRegime, 4, , , , , game.EditObj.CombatOneSentence)
                game.EditObj.HisLossCounter = -1
            End If

            If game.EditObj.CombatSim = False Then
                If HexList.counter > -1 Then
                    game.Data.StepNr += 1
                    For x = 0 To HexList.counter
                        If CombatType = REBEL Then
                            game.HandyFunctionsObj.HistoryAddHex(HexList.coord(x).x, HexList.coord(x).y, -1, 4)
                        Else
                            game.HandyFunctionsObj.HistoryAddHex(HexList.coord(x).x, HexList.coord(x).y, AttackerRegime, 4)
                        End If
                    Next x

                End If
            End If

        End If

        ' DO ZOC recount

        For x = 0 To game.Data.MapWidth
            ' ZOC recount over the whole map for the attacker's regime.
            For y = 0 To game.Data.MapHeight
                game.HandyFunctionsObj.DoZOCConquest(x, y, AttackerRegime)
            Next y
        Next x

        game.HandyFunctionsObj.DoAntiInfraDammage(True)

        WriteToFileLog()

    End Sub

    ''' <summary>
    ''' Writes the battle result of UList entry tunr back into its subformations: averages
    ''' readiness, experience, morale and entrenchment over surviving individuals, sets Qty to the
    ''' survivors, deducts AP spent, scales EP and records kills and losses per type. Supply then
    ''' shrinks by the lost SupplyCarry share, the unit is flagged dead when no fighters remain, and
    ''' survivors get MaxReadinessRule. Skipped in simulation.
    ''' </summary>
    Public Sub ReformUnit(ByVal tunr As Integer)

        If game.EditObj.CombatSim = True Then
            Exit Sub
        End If

        Dim c As Integer
        Dim sf As Integer
        Dim testsf As Integer
        Dim sftypenr As Integer
        Dim modi As Integer
        Dim tempv As Integer
        Dim tempvmor As Integer
        Dim tempvxp As Integer
        Dim tempvrdn As Integer
        Dim tempsfslot As Integer
        Dim tempep As Integer
        Dim tempepnum As Integer
        Dim tempcapiab As Integer
        Dim tempqty As Integer
        Dim tempdmg As Integer
        Dim deadtemp As Integer
        Dim dead As Integer
        Dim percent As Integer
        Dim unr As Integer
        Dim killer As Integer
        Dim loser As Integer

        unr = UList(tunr).UNr
        dead = 0
        tempqty = 0
        tempcapiab = 0
        tempdmg = 0

        For sf = 0 To game.Data.UnitObj(unr).SFCount

            testsf = game.Data.UnitObj(unr).SFList(sf)

            tempvxp = 0
            tempvrdn = 0
            tempv = 0
            tempep = 0
            tempepnum = 0
            tempvmor = 0
            deadtemp = 0
            tempsfslot = 0

            For c = 0 To ICounter
                If IList(c).IUnr = unr Then
                    If IList(c).ISFNr = testsf Then
                        If IList(c).IKilled = 0 Then
                            If IList(c).IAttacker = 1 Then
                                ' Surviving attackers take the entrenchment of the terrain they
                                ' stand on, except artillery types in artillery combats, which
                                ' keep their current entrenchment.
                                If game.Data.SFTypeObj(IList(c).ISFType).ArtRange < 1 Or Not (CombatType = ARTATTACK Or CombatType = SEAARTATTACK) Then
                                    IList(c).IEntrench = CInt(game.Data.LandscapeTypeObj(game.Data.HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType).DefBonus(game.Data.SFTypeObj(IList(c).ISFType).UnitGroup))
                                Else
                                    IList(c).IEntrench = game.Data.SFObj(IList(c).ISFNr).CurrentEntrench
                                End If
                            End If

                            ' Surviving attackers gain 5 percent morale per round fought, up to 25
                            ' percent: round 3 gives 15 percent, so morale 60 becomes 69.
                            percent = CombatRound
                            If percent > 5 Then percent = 5

                            If IList(c).IAttacker = 1 And IList(c).IRetreated = 0 Then
                                AddMor(c, (5 * percent))
                            End If

                            tempv += 1
                            tempvxp += IList(c).IXp
                            tempvrdn += IList(c).IRdn
                            tempvmor += IList(c).IMor
                            tempsfslot += IList(c).IEntrench
                            tempcapiab += game.Data.SFTypeObj(IList(c).ISFType).SupplyCarry
                            tempqty += game.Data.SFTypeObj(IList(c).ISFType).SupplyCarry
                            ' EP is split over Qty and summed per survivor, so EP 100 over 4
                            ' members with 3 survivors leaves 75.
                            tempepnum += game.Data.SFObj(IList(c).ISFNr).EP / game.Data.SFObj(IList(c).ISFNr).Qty
                            tempep += game.Data.SFObj(IList(c).ISFNr).EP / game.Data.SFObj(IList(c).ISFNr).Qty
                            tempdmg += IList(c).IDammageDone
                        End If
                        If IList(c).IKilled > 0 Then
                            deadtemp += 1
                            tempqty += game.Data.SFTypeObj(IList(c).ISFType).SupplyCarry
                            If game.Data.SFObj(IList(c).ISFNr).Qty > 0 Then
                                tempepnum += game.Data.SFObj(IList(c).ISFNr).EP / game.Data.SFObj(IList(c).ISFNr).Qty
                            End If
                            ' killer is the regime that owned the dead individual and gets the
                            ' SLoss entry; loser is the other regime and gets SKills. Regimes
                            ' numbered below AttackerRegime write to column Round + 1, others to
                            ' Round; the attacker's regime also adds to column 0.
                            sftypenr = IList(c).ISFType
                            If IList(c).IAttacker = 1 Then
                                killer = AttackerRegime
                                loser = DefenderRegime
                            Else
                                killer = DefenderRegime
                                loser = AttackerRegime
                            End If


                            If loser < AttackerRegime Then
                                If loser > -1 Then
                                    game.Data.RegimeObj(loser).SKills(sftypenr, game.Data.Round + 1) += 1
                                End If
                            Else
                                If loser > -1 Then
                                    game.Data.RegimeObj(loser).SKills(sftypenr, game.Data.Round) += 1
                                End If
                            End If

                            If killer < AttackerRegime Then
                                game.Data.RegimeObj(killer).SLoss(sftypenr, game.Data.Round + 1) += 1
                            Else
                                game.Data.RegimeObj(killer).SLoss(sftypenr, game.Data.Round) += 1
                            End If

                            If killer = AttackerRegime Then
                                game.Data.RegimeObj(killer).SLoss(sftypenr, 0) += 1
                            End If
                            If loser = AttackerRegime Then
                                game.Data.RegimeObj(loser).SKills(sftypenr, 0) += 1
                            End If

                        End If
                    End If
                End If
            Next c

            'all is separate.. 1 individual = 1 sf nr and stuff

            If tempv > 0 Then

                ' Attackers are charged at least their move cost into the target.
                If UList(tunr).Uattacker = 1 Then
                    If UList(tunr).UApSpend < UList(tunr).UApMoveCost Then
                        UList(tunr).UApSpend = UList(tunr).UApMoveCost
                    End If

                End If

                ' AP left is the subformation's AP minus what the unit spent, not below 0.
                modi = game.Data.SFObj(testsf).Ap - UList(tunr).UApSpend

                If modi < 0 Then
                    modi = 0
                End If

                ' Averages over survivors; Int truncates, so readiness 50, 51 and 52 average to
                ' 51.
                tempvrdn = Int(tempvrdn / tempv)
                tempvxp = Int(tempvxp / tempv)
                tempvmor = Int(tempvmor / tempv)
                tempsfslot = Int(tempsfslot / tempv)

                game.Data.SFObj(testsf).Qty = tempv
                game.Data.SFObj(testsf).Rdn = tempvrdn
                game.Data.SFObj(testsf).Ap = modi
                game.Data.SFObj(testsf).Xp = tempvxp
                game.Data.SFObj(testsf).Mor = tempvmor
                game.Data.SFObj(testsf).CurrentEntrench = tempsfslot

                If tempepnum > 0 Then
                    game.Data.SFObj(testsf).EP = tempep
                End If

                dead = dead + 1
            Else
                If deadtemp > 0 Then
                    game.Data.SFObj(testsf).Qty = 0
                End If
            End If

        Next
        ' Supply keeps the SupplyCarry share of survivors: carry 10 each with 2 of 3 surviving
        ' keeps Supply * 20 / 30. With no SupplyCarry at all Supply becomes 0. Distant AA units
        ' keep their supply.
        If UList(tunr).UAA = 0 Then
            If tempqty > 0 Then
                game.Data.UnitObj(unr).Supply = Int(game.Data.UnitObj(unr).Supply * (tempcapiab / tempqty))
            Else
                game.Data.UnitObj(unr).Supply = 0
            End If
        End If


        ' A unit whose subformations all have Qty 0 is flagged dead. A unit with no subformations
        ' is flagged dead too, except in bombardment, artillery and air-strike combats, and except
        ' an HQ while BattleEnded is not 1.
        If game.Data.UnitObj(unr).SFCount > -1 Then
            dead = 0
            For sf = 0 To game.Data.UnitObj(unr).SFCount
                testsf = game.Data.UnitObj(unr).SFList(sf)
                dead += game.Data.SFObj(testsf).Qty
            Next sf
            If dead = 0 Then

                AddDetail("We are going to remove unit because no fighters left in it.")

                UList(tunr).UDead = 1
            End If

        Else

            If CombatType <> SEAARTATTACK And CombatType <> ARTATTACK And CombatType <> BOMB And CombatType <> AIRSTRIKE Then
                If Not (BattleEnded <> 1 And game.Data.UnitObj(unr).IsHQ) Then
                    AddDetail("We are going to remove unit because nothing left")

                    UList(tunr).UDead = 1
                End If

            End If

        End If

        If UList(tunr).UDead <> 1 Then

            game.ProcessingObj.MaxReadinessRule(unr)

        End If

    End Sub

    ''' <summary>
    ''' True when any IList entry belongs to subformation sfnr.
    ''' </summary>
    Public Function issfthere(ByVal sfnr As Integer) As Boolean
        Dim c As Integer

        For c = 0 To ICounter
            If IList(c).ISFNr = sfnr Then
                issfthere = True
                Exit Function
            End If
        Next c

        issfthere = False

    End Function

    ''' <summary>
    ''' Destroys every air and naval subformation (Theater above 0) of UList entry tunr and logs
    ''' each lost member as a capitulated kill in the regime statistics. Members not in the battle
    ''' get new killed entries appended to IList; members in it are marked killed. Skipped in
    ''' simulation.
    ''' </summary>
    Public Sub killairandnavy(ByVal tunr As Integer)


        'here we do a small extra..
        'we delete SF's forever with this event


        If game.EditObj.CombatSim = True Then
            Exit Sub
        End If

        Dim sf As Integer
        Dim c As Integer
        Dim unr As Integer
        Dim tempi As Integer
        Dim sftype As Integer
        Dim tempsftype As Integer
        Dim killer As Integer
        Dim loser As Integer
        Dim totalsf As Integer

        unr = UList(tunr).UNr
        totalsf = 0

        If UList(tunr).UDefIntercept = True Then
            If UList(tunr).UCanRetreat.onmap = True Then
                Exit Sub 'do not kill interceptor during AA battle
            End If
        End If

        For sf = 0 To game.Data.UnitObj(unr).SFCount

            tempi = game.Data.UnitObj(unr).SFList(sf)
            sftype = game.Data.SFObj(tempi).Type

            If game.Data.SFTypeObj(sftype).Theater > 0 Then

                If issfthere(tempi) = False Then

                    'add individual(s) killed

                    For c = 1 To game.Data.SFObj(tempi).Qty
                        ICounter += 1
                        ReDim Preserve IList(ICounter)
                        ' Appended entries are always on the defending side, so DefenderRegime
                        ' records the loss and AttackerRegime the kill.
                        IList(ICounter).IAttacker = 0
                        IList(ICounter).ISFType = game.Data.SFObj(tempi).Type
                        IList(ICounter).IKilled = 1
                        IList(ICounter).IUnr = unr
                        IList(ICounter).ICapitulate = True
                        tempsftype = IList(ICounter).ISFType
                        If IList(ICounter).IAttacker = 1 Then
                            killer = AttackerRegime
                            loser = DefenderRegime
                        Else
                            killer = DefenderRegime
                            loser = AttackerRegime
                        End If

                        If loser < AttackerRegime Then
                            game.Data.RegimeObj(loser).SKills(tempsftype, game.Data.Round + 1) += 1
                        Else
                            game.Data.RegimeObj(loser).SKills(tempsftype, game.Data.Round) += 1
                        End If
                        If killer < AttackerRegime Then

                            game.Data.RegimeObj(killer).SLoss(tempsftype, game.Data.Round + 1) += 1
                        Else
                            game.Data.RegimeObj(killer).SLoss(tempsftype, game.Data.Round) += 1
                        End If
                        If killer = AttackerRegime Then

                            game.Data.RegimeObj(killer).SLoss(tempsftype, 0) += 1
                        End If
                        If loser = AttackerRegime Then

                            game.Data.RegimeObj(loser).SKills(tempsftype, 0) += 1
                        End If
                    Next

                Else

                    'individual of same sf still in combat

                    For c = 0 To ICounter
                        If IList(c).ISFNr = tempi And IList(c).IKilled = 0 Then
                            IList(c).IKilled = 1
                            IList(c).ICapitulate = True
                            tempsftype = IList(c).ISFType
                            If IList(c).IAttacker = 1 Then
                                killer = AttackerRegime
                                loser = DefenderRegime
                            Else
                                killer = DefenderRegime
                                loser = AttackerRegime
                            End If

                            If loser < AttackerRegime Then
                                game.Data.RegimeObj(loser).SKills(tempsftype, game.Data.Round + 1) += 1
                            Else
                                game.Data.RegimeObj(loser).SKills(tempsftype, game.Data.Round) += 1
                            End If
                            If killer < AttackerRegime Then
                                game.Data.RegimeObj(killer).SLoss(tempsftype, game.Data.Round + 1) += 1
                            Else
                                game.Data.RegimeObj(killer).SLoss(tempsftype, game.Data.Round) += 1
                            End If
                            If killer = AttackerRegime Then
                                game.Data.RegimeObj(killer).SLoss(tempsftype, 0) += 1
                            End If
                            If loser = AttackerRegime Then
                                game.Data.RegimeObj(loser).SKills(tempsftype, 0) += 1
                            End If
                        End If
                    Next c

                End If

                'remove all units of this SF
                game.Data.SFObj(tempi).Qty = 0
            End If
        Next sf

        ' Flags the unit dead when nothing is left, as ReformUnit does.
        If game.Data.UnitObj(unr).SFCount > -1 Then
            totalsf = 0
            For sf = 0 To game.Data.UnitObj(unr).SFCount
                tempi = game.Data.UnitObj(unr).SFList(sf)
                totalsf += game.Data.SFObj(tempi).Qty
            Next sf
            If totalsf = 0 Then

                AddDetail("We are going to remove unit because no fighters left in it. (2)")

                UList(tunr).UDead = 1
            End If

        Else


            AddDetail("We are going to remove unit because no fighters left in it. (2)")

            UList(tunr).UDead = 1

        End If
    End Sub

    ''' <summary>
    ''' Announces the loss as a battle message, then removes the unit from the game data.
    ''' </summary>
    Public Sub KillUnit(ByVal unr As Integer)

        Dim bigstring As String

        bigstring = "Unit has been destroyed " & game.Data.UnitObj(unr).Name
        AddBiggy(bigstring)

        game.Data.RemoveUnit(unr, game)

    End Sub

    ''' <summary>
    ''' Moves UList entry tunr to its retreat hex or, when it has none, destroys it with all its
    ''' subformations. Skipped in simulation and for units already dead.
    ''' </summary>
    Public Sub DoRetreat(ByVal tunr As Integer)

        If game.EditObj.CombatSim = True Then
            Exit Sub
        End If

        If UList(tunr).UDead = 1 Then
            Exit Sub
        End If

        Dim tempsf As Integer
        Dim sf As Integer
        Dim c As Integer
        Dim n As Integer
        Dim unr As Integer
        Dim sftype As Integer
        Dim slot As Integer
        Dim killer As Integer
        Dim loser As Integer
        Dim message As String
        Dim median As Coordinate
        Dim testsf As Integer
        Dim dtt As Boolean

        unr = UList(tunr).UNr

        If UList(tunr).UCanRetreat.onmap = True Then
            ' A retreat hex already holding more than 15 units (the AIRLIFT constant) is dropped;
            ' defenders then search a new one around the target with no sides excluded, while
            ' attackers are left with none.
            If game.Data.HexObj(UList(tunr).UCanRetreat.x, UList(tunr).UCanRetreat.y).UnitCounter > AIRLIFT Then
                UList(tunr).UCanRetreat.onmap = False
                UList(tunr).UCanRetreat.x = -1
                UList(tunr).UCanRetreat.y = -1
                If UList(tunr).Uattacker = 0 Then
                    median = New Coordinate
                    median.x = TargetX
                    median.y = TargetY
                    median.onmap = True
                    If game.Data.LandscapeTypeObj(game.Data.HexObj(TargetX, TargetY).LandscapeType).IsSea = False Then
                        UList(tunr).UCanRetreat = game.HandyFunctionsObj.FindLandRetreat(unr, median, Nothing)
                    ElseIf game.Data.LandscapeTypeObj(game.Data.HexObj(TargetX, TargetY).LandscapeType).IsSea = True Then
                        UList(tunr).UCanRetreat = game.HandyFunctionsObj.FindSeaRetreat(unr, median, Nothing)
                    End If

                End If
            End If
        End If

        ' Errors from RemoveUnitFromList are caught and ignored, so the unit is still moved.
        If UList(tunr).UCanRetreat.onmap = True Then
            Try
                game.Data.HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).RemoveUnitFromList(unr)
            Catch
                sf = 1
            End Try
            game.Data.UnitObj(unr).X = UList(tunr).UCanRetreat.x
            game.Data.UnitObj(unr).Y = UList(tunr).UCanRetreat.y
            game.Data.HexObj(UList(tunr).UCanRetreat.x, UList(tunr).UCanRetreat.y).AddUnitToList(unr)
            ' Attacking artillery and non-land subformations take the retreat hex's terrain
            ' DefBonus as entrenchment, except in artillery combats.
            If game.Data.UnitObj(unr).SFCount > -1 Then
                For sf = 0 To (game.Data.UnitObj(unr).SFCount)
                    testsf = game.Data.UnitObj(unr).SFList(sf)
                    If UList(tunr).Uattacker = 1 Then
                        If Not (CombatType = ARTATTACK Or CombatType = SEAARTATTACK) Then
                            If game.Data.SFTypeObj(game.Data.SFObj(testsf).Type).ArtRange > 0 Or game.Data.SFTypeObj(game.Data.SFObj(testsf).Type).Theater > 0 Then
                                game.Data.SFObj(game.Data.UnitObj(unr).SFList(sf)).CurrentEntrench = game.Data.LandscapeTypeObj(game.Data.HexObj(UList(tunr).UCanRetreat.x, UList(tunr).UCanRetreat.y).LandscapeType).DefBonus(game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(sf)).Type).UnitGroup)
                            End If
                        End If
                    End If
                Next sf
            End If
            message = "Retreat or BreakofCombat is succesfull for " & game.Data.UnitObj(unr).Name
            AddBiggy(message)
            If HexList.Exists(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y) = False Then
                HexList.AddCoord(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y)
            End If
        Else

            ' No retreat: every subformation is wiped. Non-naval types in sea attacks and non-land
            ' types in land attacks get new killed entries appended; otherwise the living IList
            ' entries of that subformation are marked killed. Regime statistics grow by the count
            ' c, using the same columns as ReformUnit.
            For sf = 0 To game.Data.UnitObj(unr).SFCount

                tempsf = game.Data.UnitObj(unr).SFList(sf)
                c = 0

                sftype = game.Data.SFObj(tempsf).Type

                dtt = False

                If CombatType = SEAATTACK Then
                    If game.Data.SFTypeObj(sftype).Theater <> 1 Then
                        dtt = True
                    End If
                End If
                If CombatType = LANDATTACK Then
                    If game.Data.SFTypeObj(sftype).Theater <> 0 Then
                        dtt = True
                    End If
                End If

                If dtt = True Then

                    For n = 1 To game.Data.SFObj(tempsf).Qty
                        ICounter += 1
                        ReDim Preserve IList(ICounter)
                        IList(ICounter).IAttacker = 0
                        IList(ICounter).ISFType = game.Data.SFObj(tempsf).Type
                        IList(ICounter).IKilled = 1
                        c += 1
                        IList(ICounter).ICapitulate = True
                    Next n

                Else

                    For n = 0 To ICounter
                        testsf = IList(n).ISFNr
                        If testsf = tempsf Then
                            If IList(n).IKilled = 0 Then
                                IList(n).IKilled = 1
                                c += 1
                                IList(n).ICapitulate = True
                            End If
                        End If
                    Next n

                End If


                slot = game.Data.SFObj(tempsf).Type

                If UList(tunr).Uattacker = 1 Then
                    killer = AttackerRegime
                    loser = DefenderRegime
                Else
                    killer = DefenderRegime
                    loser = AttackerRegime
                End If

                If loser < AttackerRegime Then
                    game.Data.RegimeObj(loser).SKills(slot, game.Data.Round + 1) += c

                Else

                    game.Data.RegimeObj(loser).SKills(slot, game.Data.Round) += c
                End If
                If killer < AttackerRegime Then
                    game.Data.RegimeObj(killer).SLoss(slot, game.Data.Round + 1) += c

                Else

                    game.Data.RegimeObj(killer).SLoss(slot, game.Data.Round) += c

                End If

                If killer = AttackerRegime Then
                    game.Data.RegimeObj(killer).SLoss(slot, 0) += c
                End If
                If loser = AttackerRegime Then
                    game.Data.RegimeObj(loser).SKills(slot, 0) += c
                End If

                'remove fighters from sf
                game.Data.SFObj(tempsf).Qty = 0
            Next sf

            message = "No retreat option for " & game.Data.UnitObj(unr).Name
            AddBiggy(message)

            AddDetail("We are going to remove unit because no retreat option.")

            UList(tunr).UDead = 1

        End If


    End Sub

    ''' <summary>
    ''' Marks front-line individuals as broken through (IBreakTrough 1), which lets them reach
    ''' back-line targets in TestTarget and doubles their weight as targets in FindOpponent. An
    ''' attacker qualifies if it hit this round or went untargeted for two rounds, has at least 2
    ''' strikes and was not hit for two rounds; with no front-line defenders left, these conditions
    ''' pass. Defenders qualify likewise, but only when no front-line attackers remain.
    ''' </summary>
    Public Sub CheckBreakthrough()
        Dim c As Integer
        Dim attcount As Integer
        Dim defcount As Integer
        Dim bigstring As String

        attcount = 0
        defcount = 0

        For c = 0 To ICounter
            If IList(c).IKilled = 0 And IList(c).IRetreat = 0 Then
                If IList(c).IAttacker = 0 Then
                    If game.Data.SFTypeObj(IList(c).ISFType).BackBench = False Then
                        defcount += 1
                    End If
                End If

                If IList(c).IAttacker = 1 Then
                    If game.Data.SFTypeObj(IList(c).ISFType).BackBench = False Then
                        attcount += 1
                    End If
                End If
            End If
        Next c


        For c = 0 To ICounter
            If IList(c).IAttacker = 1 Then


                If (IList(c).ISuccesfullAttack = CombatRound Or (IList(c).ILastTargeted + 2) <= CombatRound Or defcount = 0) Then
                    'can it breakthrough.. if wanted
                    If game.Data.SFTypeObj(IList(c).ISFType).BackBench = False Then
                        If IList(c).IBattleRounds >= 2 Or defcount = 0 Then
                            If (IList(c).ILastHit + 2) <= CombatRound Or defcount = 0 Then

                                If IList(c).IKilled = 0 And IList(c).IRetreat = 0 And IList(c).IRetreated = 0 Then
                                    If IList(c).IBreakTrough = 0 Then
                                        ' CrowdingAttMod is at most 1, so whenever it is positive
                                        ' 1 / CrowdingAttMod is at least 1 and the Rnd test
                                        ' passes.
                                        If (Rnd() < (1 / CrowdingAttMod)) Or defcount = 0 Then
                                            'Attacker breaks through
                                            IList(c).IBreakTrough = 1
                                            bigstring = "ATTACKER: Has broken through."
                                            AddDetail(bigstring)

                                        End If

                                    End If
                                End If
                            End If

                        End If
                    End If

                End If
            Else
                If ((IList(c).ISuccesfullAttack = CombatRound Or IList(c).ILastTargeted + 2 <= CombatRound) And attcount = 0) Then
                    If game.Data.SFTypeObj(IList(c).ISFType).BackBench = False Then

                        If IList(c).IBattleRounds >= 2 Or attcount = 0 Then
                            If ((IList(c).ILastHit + 2) <= CombatRound Or attcount = 0) Then

                                If Not (CombatType = ARTATTACK Or CombatType = SEAARTATTACK Or CombatType = AIRSTRIKE) Then
                                    If IList(c).IKilled = 0 And IList(c).IRetreat = 0 And IList(c).IRetreated = 0 Then
                                        If IList(c).IBreakTrough = 0 Then
                                            If (Rnd() < (1 / CrowdingDefMod)) Or attcount = 0 Then
                                                'Defender breaks through
                                                IList(c).IBreakTrough = 1
                                                bigstring = "DEFENDER: Has broken through."
                                                AddDetail(bigstring)

                                            End If

                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If

                End If
            End If

            ' Air individuals (Theater 2) break through from round 2 on if attacked at most half
            ' their MaxAttacked this round: MaxAttacked 5 allows 2 attacks.
            If IList(c).IAttacker = 1 Then
                If CombatRound > 1 Or defcount = 0 Then
                    'air can breakthrough if not attacked about 50 % of maxattacked
                    If IList(c).IBreakTrough = 0 Then
                        If game.Data.SFTypeObj(IList(c).ISFType).BackBench = False Then
                            'calc att during battle
                            If IList(c).AttackedCount <= Int(game.Data.SFTypeObj(IList(c).ISFType).MaxAttacked / 2) Then
                                If game.Data.SFTypeObj(IList(c).ISFType).Theater = 2 Then

                                    If IList(c).IKilled = 0 And IList(c).IRetreat = 0 And IList(c).IRetreated = 0 Then
                                        If IList(c).IBreakTrough = 0 Then

                                            'attacking air can breakthrough

                                            IList(c).IBreakTrough = 1

                                            bigstring = "AIR: Has broken through."
                                            AddDetail(bigstring)

                                        End If

                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            Else
                If CombatRound > 1 Or attcount = 0 Then
                    'air can breakthrough if not attacked about 50 % of maxattacked
                    If IList(c).IBreakTrough = 0 Then
                        If game.Data.SFTypeObj(IList(c).ISFType).BackBench = False Then
                            'calc att during battle
                            If IList(c).AttackedCount <= Int(game.Data.SFTypeObj(IList(c).ISFType).MaxAttacked / 2) Then
                                If game.Data.SFTypeObj(IList(c).ISFType).Theater = 2 Then

                                    If IList(c).IKilled = 0 And IList(c).IRetreat = 0 And IList(c).IRetreated = 0 Then
                                        If IList(c).IBreakTrough = 0 Then

                                            'defending air can breakthrough

                                            IList(c).IBreakTrough = 1

                                            bigstring = "AIR: Has broken through."
                                            AddDetail(bigstring)

                                        End If

                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            End If

        Next c
    End Sub

    ''' <summary>
    ''' Lowers readiness by percent of its current value, at least 1 point and not below 0. Example:
    ''' IRdn 40 at 10 percent loses 4; IRdn 5 at 10 percent loses 1, because Int(0.5) is 0.
    ''' </summary>
    Public Sub ReduceRdn(ByVal inr As Integer, ByVal percent As Integer)

        Dim base As Integer

        base = Int(IList(inr).IRdn * (percent / 100))
        If base = 0 Then
            base = 1
        End If

        IList(inr).IRdn -= base

        If IList(inr).IRdn < 0 Then
            IList(inr).IRdn = 0
        End If

    End Sub

    ''' <summary>
    ''' Lowers readiness by a fixed number of points, not below 0.
    ''' </summary>
    Public Sub ReduceAbsRdn(ByVal inr As Integer, ByVal absnumber As Integer)

        IList(inr).IRdn -= absnumber

        If IList(inr).IRdn < 0 Then
            IList(inr).IRdn = 0
        End If

    End Sub

    ''' <summary>
    ''' Same rule as ReduceRdn, applied to entrenchment.
    ''' </summary>
    Public Sub ReduceEntr(ByVal inr As Integer, ByVal percent As Integer)

        Dim base As Integer

        base = Int(IList(inr).IEntrench * (percent / 100))
        If base = 0 Then
            base = 1
        End If

        IList(inr).IEntrench -= base

        If IList(inr).IEntrench < 0 Then
            IList(inr).IEntrench = 0
        End If

    End Sub

    ''' <summary>
    ''' Same rule as ReduceRdn, applied to morale.
    ''' </summary>
    Public Sub ReduceMor(ByVal inr As Integer, ByVal percent As Integer)

        Dim base As Integer

        base = Int(IList(inr).IMor * (percent / 100))
        If base = 0 Then
            base = 1
        End If

        IList(inr).IMor -= base

        If IList(inr).IMor < 0 Then
            IList(inr).IMor = 0
        End If

    End Sub

    ''' <summary>
    ''' Raises morale by percent of its current value, capped at 100; there is no minimum of 1, so
    ''' morale 0 stays 0.
    ''' </summary>
    Public Sub AddMor(ByVal inr As Integer, ByVal percent As Integer)

        Dim base As Integer

        base = Int(IList(inr).IMor * (percent / 100))

        IList(inr).IMor += base

        If IList(inr).IMor > 100 Then
            IList(inr).IMor = 100
        End If

    End Sub

    ''' <summary>
    ''' UList index of unit nr, or -1 when it is not in the battle.
    ''' </summary>
    Public Function IsUnitFighting(ByVal nr As Integer) As Integer

        Dim c As Integer

        For c = 0 To UCounter
            If UList(c).UNr = nr Then
                IsUnitFighting = c
                Exit Function
            End If
        Next c

        IsUnitFighting = -1

    End Function

    ''' <summary>
    ''' Gives individual inr up to pointstot experience, one roll per point with diminishing
    ''' returns, then passes the points gained on to staff. Skipped in simulation.
    ''' </summary>
    Public Sub AddXp(ByVal inr As Integer, ByVal pointstot As Integer)

        If game.EditObj.CombatSim = True Then
            Exit Sub
        End If

        Dim pointtotal As Integer
        Dim c As Integer
        Dim u As Integer
        Dim getstaffunit As Integer
        Dim sftype As Integer
        Dim xp As Single
        Dim blockcounter As Integer

        pointtotal = 0

        If pointstot > 0 Then

            For c = 1 To pointstot
                xp = 1
                ' xp = 1 - (IXp / RuleVar(81)) ^ RuleVar(80) is below 1 for any positive IXp and
                ' is then set to 0, so a sure point only comes at IXp 0; otherwise a point is
                ' gained when Rnd ^ RuleVar(80) exceeds IXp / RuleVar(81). Example: with
                ' RuleVar(81) 100 and RuleVar(80) 1, an individual at 50 gains each point with
                ' chance one half. IXp never exceeds RuleVar(81).
                xp -= xp * ((IList(inr).IXp / game.Data.RuleVar(81)) ^ game.Data.RuleVar(80))
                If xp < 1 Then
                    xp = 0
                End If

                If xp = 0 Then
                    If Rnd() ^ game.Data.RuleVar(80) > IList(inr).IXp / game.Data.RuleVar(81) Then
                        xp = 1
                    End If
                End If

                IList(inr).IXp += xp

                pointtotal += xp

                If IList(inr).IXp > game.Data.RuleVar(81) Then IList(inr).IXp = game.Data.RuleVar(81)
            Next c
        End If


        'only troops pass xp to their staff


        sftype = IList(inr).ISFType

        ' Types without staff points pass experience on: to their own unit if it is an HQ,
        ' otherwise to the unit's HQ.
        If game.Data.SFTypeObj(sftype).StaffPts < 1 Then

            If game.Data.UnitObj(IList(inr).IUnr).IsHQ = True Then

                getstaffunit = IList(inr).IUnr
            Else

                getstaffunit = game.Data.UnitObj(IList(inr).IUnr).HQ
            End If

            If getstaffunit > -1 Then
                ' If the staff unit is not in this battle, the points are scaled by UStaffXpMod, a
                ' result below 1 still becoming 1 with chance UStaffXpMod, and given through
                ' AddXpUnit. If it is in the battle, one of its staff individuals receives them
                ' through AddXp2.
                blockcounter = IsUnitFighting(getstaffunit)

                'the staff xp can be given to the unit in the battle itself.. but at a
                'reduce (those luvly hq bonus multiplyers)

                If blockcounter = -1 Then

                    'unit probably not in battle present.. give directly
                    pointtotal = Int(pointtotal * UList(IList(inr).IUlistNr).UStaffXpMod)
                    If pointtotal < 1 And Rnd() < UList(IList(inr).IUlistNr).UStaffXpMod Then
                        pointtotal = 1
                    End If

                    If pointtotal >= 1 Then
                        AddXpUnit(getstaffunit, pointtotal)
                    End If

                Else


                    'unit present.. search for good candidate.. that is a living hq
                    'from same unit
                    'the search only goes through the list 2 times

                    'search for live unit from above
                    c = CInt(Rnd() * (ICounter))
                    u = 0

                    ' c starts at a random index and u counts wraps past the end, so the search
                    ' stops after at most two passes through IList.
                    While u < 2
                        c += 1
                        If c > ICounter Then
                            c = 0
                            u += 1
                        End If

                        If IList(c).IUlistNr = blockcounter Then
                            If game.Data.SFTypeObj(IList(c).ISFType).StaffPts > 0 Then
                                pointtotal = Int(pointtotal * UList(IList(inr).IUlistNr).UStaffXpMod)
                                If pointtotal < 1 And Rnd() < UList(IList(inr).IUlistNr).UStaffXpMod Then
                                    pointtotal = 1
                                End If
                                If pointtotal < 1 Then
                                    Exit While
                                End If
                                AddXp2(c, pointtotal)
                                Exit While
                            End If
                        End If
                    End While


                End If
            End If

        End If


    End Sub

    ''' <summary>
    ''' Same experience rolls as AddXp on individual inr, without passing anything on, so staff
    ''' experience does not cascade.
    ''' </summary>
    Public Sub AddXp2(ByVal inr As Integer, ByVal pointstot As Integer)

        Dim pointtotal As Integer
        Dim c As Integer
        Dim xp As Single

        'support sub for addxp
        pointtotal = 0

        If pointstot > 0 Then
            For c = 1 To pointstot
                xp = 1
                xp -= xp * ((IList(inr).IXp / game.Data.RuleVar(81)) ^ game.Data.RuleVar(80))
                If xp < 1 Then
                    xp = 0
                End If
                If xp = 0 Then
                    If Rnd() ^ game.Data.RuleVar(80) > IList(inr).IXp / game.Data.RuleVar(81) Then
                        xp = 1
                    End If
                End If

                IList(inr).IXp += xp

                pointtotal += xp

                If IList(inr).IXp > game.Data.RuleVar(81) Then IList(inr).IXp = game.Data.RuleVar(81)
            Next c
        End If

    End Sub

    ''' <summary>
    ''' Same rolls applied to subformation sfnr's stored Xp rather than an individual.
    ''' </summary>
    Public Sub AddXp3(ByVal sfnr As Integer, ByVal pointstot As Integer)

        Dim pointtotal As Integer
        Dim c As Integer
        Dim xp As Single

        'support sub for addxp
        pointtotal = 0

        If pointstot > 0 Then
            For c = 1 To pointstot
                xp = 1
                xp -= xp * ((game.Data.SFObj(sfnr).Xp / game.Data.RuleVar(81)) ^ game.Data.RuleVar(80))
                If xp < 1 Then
                    xp = 0
                End If
                If xp = 0 Then
                    If Rnd() ^ game.Data.RuleVar(80) > game.Data.SFObj(sfnr).Xp / game.Data.RuleVar(81) Then
                        xp = 1
                    End If
                End If

                game.Data.SFObj(sfnr).Xp += xp

                pointtotal += xp

                If game.Data.SFObj(sfnr).Xp > game.Data.RuleVar(81) Then game.Data.SFObj(sfnr).Xp = game.Data.RuleVar(81)
            Next c
        End If

    End Sub

    ''' <summary>
    ''' Gives at most one experience point to one subformation of a unit outside the battle. Walking
    ''' the subformations with the running share of StaffPts, each step draws a fresh Rnd against
    ''' that share and stops at the first success; that subformation then gains the point with
    ''' chance pointstot / Qty. Example: StaffPts 1 and 3 give shares 0.25 and then 1.0.
    ''' </summary>
    Public Sub AddXpUnit(ByVal unr As Integer, ByVal pointstot As Integer)

        'actually give the lucky SF one point, a smart way of random lucky obtaining
        'the best xp.. and thereby using the staff xp more effeciently

        If game.Data.UnitObj(unr).SFCount = -1 Then
            Exit Sub
        End If

        Dim sfpts() As Object
        Dim c As Integer
        Dim sf As Integer
        Dim sftype As Integer
        Dim total As Integer
        Dim tot As Single
        Dim gave As Integer
        Dim got As Single

        ReDim sfpts(game.Data.UnitObj(unr).SFCount)

        For c = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(c)
            sftype = game.Data.SFObj(sf).Type
            sfpts(c) += game.Data.SFTypeObj(sftype).StaffPts
            total += game.Data.SFTypeObj(sftype).StaffPts
        Next

        If total < 1 Then
            Exit Sub
        End If

        gave = -1

        tot = Rnd()

        got = 0
        For c = 0 To game.Data.UnitObj(unr).SFCount
            got += (sfpts(c) / total)
            sf = game.Data.UnitObj(unr).SFList(c)
            If Rnd() <= got Then
                If Rnd() < (pointstot / game.Data.SFObj(sf).Qty) Then
                    AddXp3(sf, 1)
                End If
                Exit For
            End If
        Next c

    End Sub

    ''' <summary>
    ''' Marks every UList entry of unit unr as having taken part.
    ''' </summary>
    Public Sub ParticipateUnitNr(ByVal unr As Integer)
        Dim c As Integer

        For c = 0 To UCounter
            If UList(c).UNr = unr Then
                UList(c).UParticipated = 1
            End If
        Next c

    End Sub

    ''' <summary>
    ''' Chooses the target of individual inr by preference score: FavTarget, or FavArtTarget in
    ''' artillery combats, for the target's unit group. Up to 101 random picks are tried, each valid
    ''' one counting as a try, and the search stops at the type's FavTargetTries; if fewer tries
    ''' were made, all individuals are then scanned in order until that limit.
    ''' </summary>
    Public Function FindOpponent(ByVal inr As Integer) As Integer

        Dim maxtries As Integer
        Dim val As Integer
        Dim a As Integer
        Dim c As Integer
        Dim tempc As Integer
        Dim tries As Integer
        Dim bestscore As Integer
        Dim tempval As Integer
        Dim targetgroup As Integer

        maxtries = game.Data.SFTypeObj(IList(inr).ISFType).FavTargetTries 'Increase to make the AI more effective

        'The AI selects it's target monsters the ones with the highest odds in victory

        val = -1
        bestscore = 0

        ' Defenders in artillery combats do not pick targets unless RuleVar(142) is at least 1.
        If CombatType = ARTATTACK Or CombatType = SEAARTATTACK Then
            If IList(inr).IAttacker = 0 Then
                If game.Data.RuleVar(142) < 1 Then
                    FindOpponent = -1
                    Exit Function
                End If
            End If
        End If

        ' Paradroppers hold fire until round 6; TestTarget also shields them from being targeted
        ' until then.
        If CombatType = PARADROP Then
            If IList(inr).IParadropper = True Then
                If CombatRound < 6 Then
                    FindOpponent = -1
                    Exit Function
                End If
            End If
        End If

        tries = 0
        For a = 0 To 100

            ' Picks any index from 0 to ICounter.
            c = Int(Rnd() * (ICounter + 1))

            If TestTarget(inr, c) = True Then

                targetgroup = game.Data.SFTypeObj(IList(c).ISFType).UnitGroup

                If CombatType = ARTATTACK Or CombatType = SEAARTATTACK Then
                    tempval = game.Data.SFTypeObj(IList(inr).ISFType).FavArtTarget(targetgroup)
                Else
                    tempval = game.Data.SFTypeObj(IList(inr).ISFType).FavTarget(targetgroup)
                End If

                ' Same-theater targets that broke through score double; for air this applies only
                ' when the picker is on the attacking side. The ordered scan further down does not
                ' double.
                If game.Data.SFTypeObj(IList(c).ISFType).Theater = game.Data.SFTypeObj(IList(inr).ISFType).Theater Then

                    If game.Data.SFTypeObj(IList(inr).ISFType).Theater = 2 Then
                        If IList(inr).IAttacker = 1 Then
                            If IList(c).IBreakTrough > 0 Then
                                tempval *= 2
                            End If
                        End If
                    Else
                        If IList(c).IBreakTrough > 0 Then
                            tempval *= 2
                        End If
                    End If
                End If

                tries += 1

                If game.Data.SFTypeObj(IList(c).ISFType).Theater <> 2 And (CombatType = BOMB Or CombatType = AIRRECON Or CombatType = AIRSUPPLY Or CombatType = AIRLIFT) Then
                    tempval = -1
                End If

                ' bestscore starts at 0 and only a strictly higher score replaces the choice. A
                ' target scoring 0, or the -1 given to non-air targets in pure air missions, is
                ' therefore never picked. If nothing scores above 0 the result is -1 and the
                ' individual does not attack.
                If tempval > bestscore Then
                    bestscore = tempval
                    val = c
                End If

            End If

            If tries >= maxtries Then
                Exit For
            End If

        Next a

        'if we still need to look for optimal targets.. then we try all targets

        If tries < maxtries Then
            For c = 0 To ICounter

                tempc = c

                If TestTarget(inr, tempc) = True Then

                    targetgroup = game.Data.SFTypeObj(IList(tempc).ISFType).UnitGroup

                    If CombatType = ARTATTACK Or CombatType = SEAARTATTACK Then
                        tempval = game.Data.SFTypeObj(IList(inr).ISFType).FavArtTarget(targetgroup)
                    Else
                        tempval = game.Data.SFTypeObj(IList(inr).ISFType).FavTarget(targetgroup)
                    End If

                    tries += 1

                    If game.Data.SFTypeObj(IList(tempc).ISFType).Theater <> 2 And (CombatType = BOMB Or CombatType = AIRRECON Or CombatType = AIRSUPPLY Or CombatType = AIRLIFT) Then
                        tempval = -1
                    End If

                    If tempval > bestscore Then
                        bestscore = tempval
                        val = tempc
                    End If

                End If

                If tries >= maxtries Then
                    Exit For
                End If

            Next c
        End If

        FindOpponent = val

    End Function

    ''' <summary>
    ''' Rolls Int(Rnd * initiative) for each individual able to attack, using Initiative for
    ''' attackers and InitiativeDef for defenders; the rest get 0. From round 2 on, an individual
    ''' idle since an earlier round multiplies its base by one plus the rounds missed. Example: base
    ''' 10 with last strike in round 1, rolled in round 4, gives 10 + 10 * 2 = 30.
    ''' </summary>
    Public Sub ThrowInitiative()

        Dim tinitiative As Integer
        Dim c As Integer

        For c = 0 To ICounter
            If TestAttack(c) Then 'find out if individual can attack
                If IList(c).IAttacker = 1 Then
                    tinitiative = game.Data.SFTypeObj(IList(c).ISFType).Initiative
                Else
                    tinitiative = game.Data.SFTypeObj(IList(c).ISFType).InitiativeDef
                End If
                If IList(c).ILastAttackDone < (CombatRound - 1) And CombatRound > 1 Then
                    'possibility to increase initiative for not being combat lethargic
                    tinitiative += (tinitiative * (CombatRound - 1 - IList(c).ILastAttackDone))
                End If

                'determine initiative by throwing dice
                tinitiative = Int(Rnd() * tinitiative)
                IList(c).IInitThrow = tinitiative
            Else
                IList(c).IInitThrow = 0
            End If
        Next c

    End Sub

    ''' <summary>
    ''' True when the individual is alive, not retreating, not retreated and has attacks left this
    ''' round. Attackers in air recon are the exception: they may attack exactly when their type has
    ''' AutoDestroy, whatever their state.
    ''' </summary>
    Public Function TestAttack(ByVal inr As Integer) As Boolean

        'find out if individual can attack

        If IList(inr).IAttacker = 1 And CombatType = AIRRECON Then
            If game.Data.SFTypeObj(IList(inr).ISFType).AutoDestroy = True Then
                TestAttack = True
            Else
                TestAttack = False
            End If
        ElseIf IList(inr).IKilled = 0 AndAlso IList(inr).IRetreat = 0 AndAlso IList(inr).IRetreated = 0 Then
            If IList(inr).AttackCount < game.Data.SFTypeObj(IList(inr).ISFType).Attacks Then
                TestAttack = True
            Else
                TestAttack = False
            End If
        Else
            TestAttack = False
        End If
    End Function

    ''' <summary>
    ''' Decides whether attnr may strike defnr. It rejects out-of-range artillery replies, distant
    ''' AA, paradroppers before round 6, individuals in forced retreat from an earlier round and
    ''' targets the striker has no attack value against; it then requires opposite sides and a
    ''' living, not retreated target, and applies the back-line rules.
    ''' </summary>
    Public Function TestTarget(ByVal attnr As Integer, ByVal defnr As Integer) As Boolean

        Dim attval As Integer
        Dim targetgroup As Integer
        Dim dx As Integer
        Dim dy As Integer
        Dim x As Integer
        Dim y As Integer
        Dim ok As Integer

        If CombatType = ARTATTACK Or CombatType = SEAARTATTACK Then
            If IList(attnr).IAttacker = 0 Then

                dx = game.Data.UnitObj(IList(attnr).IUnr).X
                dy = game.Data.UnitObj(IList(attnr).IUnr).Y

                x = game.Data.UnitObj(IList(defnr).IUnr).X
                y = game.Data.UnitObj(IList(defnr).IUnr).Y

                If game.Data.SFTypeObj(IList(attnr).ISFType).ArtRange < game.HandyFunctionsObj.Distance(dx, dy, x, y) Then
                    TestTarget = False
                    Exit Function
                End If
            End If
        End If

        If IList(defnr).IAA = 1 Then
            TestTarget = False
            Exit Function
        End If

        If IList(defnr).IParadropper = True And CombatRound < 6 Then
            TestTarget = False
            Exit Function
        End If

        ' Individuals in forced retreat (mode 1) stay targetable in the round of the hit and are
        ' shielded from the next round on.
        If IList(defnr).IRetreatMode = 1 Then
            If IList(defnr).IRetreat < CombatRound Then 'forced retreat mode by sub
                TestTarget = False
                Exit Function
            End If
        End If

        If CombatType = ARTATTACK Or CombatType = SEAARTATTACK Then
            targetgroup = game.Data.SFTypeObj(IList(defnr).ISFType).UnitGroup
            attval = game.Data.SFTypeObj(IList(attnr).ISFType).AttackArt(targetgroup)
            If attval = 0 Then
                TestTarget = False
                Exit Function
            End If
        Else
            If game.Data.SFTypeObj(IList(attnr).ISFType).AttackPower(game.Data.SFTypeObj(IList(defnr).ISFType).UnitGroup) <= 0 Then
                TestTarget = False
                Exit Function
            End If
        End If


        If IList(defnr).IKilled = 0 And IList(defnr).IRetreated = 0 Then
            If IList(attnr).IAttacker <> IList(defnr).IAttacker Then
                ok = 1 'allowed yet to be changed by invalid before target settings

                ' Back-line targets (BackBench) need a broken-through or artillery striker; air
                ' strikers still reach back-line ground targets, and back-line air can be reached
                ' by any non-air striker or, when it is defending, by air.
                If game.Data.SFTypeObj(IList(defnr).ISFType).BackBench = True Then
                    If IList(defnr).IRetreat = 0 Then
                        If IList(attnr).IBreakTrough = 0 Then
                            If game.Data.SFTypeObj(IList(attnr).ISFType).ArtRange < 1 Then
                                'backline targets can only be reached after a breakthrough
                                ok = 0
                            End If
                        End If
                        If game.Data.SFTypeObj(IList(defnr).ISFType).Theater <> 2 Then
                            If game.Data.SFTypeObj(IList(attnr).ISFType).Theater = 2 Then
                                ok = 1
                            End If
                        Else
                            If game.Data.SFTypeObj(IList(attnr).ISFType).Theater <> 2 Then
                                If game.Data.SFTypeObj(IList(defnr).ISFType).Theater = 2 Then
                                    ok = 1
                                End If
                            Else
                                If game.Data.SFTypeObj(IList(defnr).ISFType).Theater = 2 Then
                                    If IList(defnr).IAttacker = 0 Then
                                        If game.Data.SFTypeObj(IList(attnr).ISFType).Theater = 2 Then
                                            ok = 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Back-line land artillery can not hit front-line land targets that have broken
                ' through.
                If game.Data.SFTypeObj(IList(attnr).ISFType).BackBench = True Then
                    If game.Data.SFTypeObj(IList(attnr).ISFType).Theater = 0 Then
                        If game.Data.SFTypeObj(IList(attnr).ISFType).ArtRange > 0 Then
                            If game.Data.SFTypeObj(IList(defnr).ISFType).BackBench = False Then
                                If game.Data.SFTypeObj(IList(defnr).ISFType).Theater = 0 Then
                                    If IList(defnr).IBreakTrough > 0 Then
                                        ok = 0
                                    End If
                                End If

                            End If
                        End If
                    End If
                End If

                ' In sea attacks on land, naval strikers can not reach back-line air.
                If CombatType = SEAATTACK Then
                    If game.Data.SFTypeObj(IList(defnr).ISFType).BackBench = True Then
                        If game.Data.SFTypeObj(IList(defnr).ISFType).Theater = 2 Then
                            If game.Data.SFTypeObj(IList(attnr).ISFType).Theater = 1 Then
                                If game.Data.LandscapeTypeObj(game.Data.HexObj(TargetX, TargetY).LandscapeType).IsSea = False Then
                                    TestTarget = False
                                    Exit Function
                                End If
                            End If
                        End If
                    End If
                End If

                ' Back-line air can not hit front-line air.
                If game.Data.SFTypeObj(IList(attnr).ISFType).BackBench = True Then
                    If game.Data.SFTypeObj(IList(attnr).ISFType).Theater = 2 Then
                        If game.Data.SFTypeObj(IList(defnr).ISFType).BackBench = False Then
                            If game.Data.SFTypeObj(IList(defnr).ISFType).Theater = 2 Then
                                ok = 0
                            End If
                        End If
                    End If
                End If

                If ok = 1 Then
                    TestTarget = True
                Else
                    TestTarget = False
                End If

            Else
                TestTarget = False
            End If


        Else
            TestTarget = False
        End If

    End Function

    ''' <summary>
    ''' Bubble sort of IList by IInitThrow, highest first. Only strictly lower throws are swapped,
    ''' so equal throws keep their order. IList is reordered in place every round, so IList indices
    ''' must not be kept from one round to the next.
    ''' </summary>
    Public Sub SortOnInitiative()

        Dim temp As Individual
        Dim s As Integer
        Dim c As Integer

        For s = 0 To ICounter
            For c = 0 To ICounter - 1
                If IList(c).IInitThrow < IList(c + 1).IInitThrow Then
                    temp = IList(c)
                    IList(c) = IList(c + 1)
                    IList(c + 1) = temp
                End If
            Next c
        Next s

    End Sub


    ''' <summary>
    ''' Nothing is recorded unless the combat log preference is on; each line goes both to this
    ''' round's log and to the whole-battle log.
    ''' </summary>
    Public Sub AddDetail(ByVal s As String)
        If game.EditObj.PrefCombatLog = False Then Exit Sub

        DetailCounter += 1
        ReDim Preserve DetailString(DetailCounter)
        DetailString(DetailCounter) = s

        AddAllDetail(s)

    End Sub

    Public Sub AddAllDetail(ByVal s As String)
        If game.EditObj.PrefCombatLog = False Then Exit Sub

        AllDetailCounter += 1
        ReDim Preserve AllDetailString(AllDetailCounter)
        AllDetailString(AllDetailCounter) = s

    End Sub

    Public Sub AddBiggy(ByVal s As String)
        If game.EditObj.PrefCombatLog = False Then Exit Sub

        'the difference between add detail and add lossnr is that addbiggy categorises
        'events in this combat.. something that happens and that should be
        'announced to the player. For example whether an individual took part in battle
        'becomes part of the detail if it doesn't do anything, but whether it is forced
        'to retreat or surrender or desert or retreat on it's own normally becomes
        'an important part of the details
        'the revelant text for showing the player what went on is stored in the
        ' combat class as BattleString(entries)

        AddDetail(s)
        BattleCounter += 1
        ReDim Preserve BattleString(BattleCounter)
        BattleString(BattleCounter) = s
    End Sub

    ''' <summary>
    ''' Empties the per-round log; the whole-battle log is kept.
    ''' </summary>
    Public Sub ClearDetail()

        DetailCounter = -1
        ReDim DetailString(0)
    End Sub

    ''' <summary>
    ''' Overwrites the last-battle log file in the logs folder with the whole-battle log; rebel
    ''' battles use a separate file so they do not replace the last ordinary battle's log.
    ''' </summary>
    Public Sub WriteToFileLog()
        If game.EditObj.PrefCombatLog = False Then Exit Sub

        Dim c As Integer

        Dim afile As StreamWriter

        If CombatType = REBEL Then
            afile = File.CreateText(game.AppPath & "logs/lastRebel_Log.txt")
        Else
            afile = File.CreateText(game.AppPath & "logs/lastbattle_Log.txt")
        End If

        For c = 0 To AllDetailCounter
            afile.WriteLine(AllDetailString(c))
        Next c

        afile.Close()


    End Sub

End Class
