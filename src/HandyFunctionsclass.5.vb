' Estimates the action-point cost of a one-hex step, and chooses the type that sets an HQ's speed.
' MoveApCostPreview prices each subformation of a real unit on the target hex. It then runs a
' transport allocation in which costly subformations ride on cheaper carriers. GetUnitExcessWeight
' and CanBeCarriedBy feed that allocation, and GetLowestSpeed reruns it on a fixed reference
' landscape. MoveApCostPreview2 prices a step for a bare move type and theater, checking nearby
' sea hexes through EnemyNavyAround. Both previews use 9999 as "cannot enter" and may leave a
' reason in game.EditObj.ApTempString.
Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Returns the unit's cost as the highest cost among its subformations once transport is
    ''' applied. A result of 9999 means the step is refused. Because the cost is the slowest
    ''' member's, one heavy subformation without a carrier sets the price for the whole unit.
    ''' </summary>
    Function MoveApCostPreview(ByVal unr As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, Optional ByVal attack As Boolean = False, Optional ByVal predictaironly As Boolean = False, Optional ByVal IgnoreBridges As Boolean = False, Optional ByVal ismove As Boolean = False, Optional ByVal EngineerTest As Boolean = False, Optional ByVal NoAPPenalty As Boolean = False, Optional ByVal IsTransfer As Boolean = False, Optional ByVal Frontlineonly As Boolean = False, Optional ByVal GoThroughEnemy As Integer = -1) As Integer
        ' predict ap costs for one unit moving from x1, y1 to x2, y2

        Dim weight As Integer
        Dim type As Integer
        Dim ltyp As Integer
        Dim ltyp2 As Integer
        Dim facing As Integer
        Dim realcost As Integer
        Dim regnr As Integer
        Dim terraincost As Integer
        Dim roadtype As Integer
        Dim rivertype As Integer
        Dim loc As Integer
        Dim lty As Integer
        Dim movetype As Integer
        Dim theater As Integer
        Dim unitcost As Integer
        Dim otherunit As Boolean
        Dim rivercrossed As Boolean
        Dim u As Integer
        Dim sf As Integer
        Dim loopsf As Integer
        Dim changed As Boolean
        Dim hidden As Integer
        Dim excessweight As Integer
        Dim sfcount As Integer
        Dim donethistrans As Integer
        ' Scratch arrays are indexed by subformation slot, plus one extra slot at SFCount+1 for an
        ' HQ's excess weight. sptmp is the weight to move, sptrans the spare carrying capacity,
        ' and costtmp the slot's own cost. donetrans is the weight already carried, and
        ' usedcostforsupply the slowest carrier used. A nonzero sptmp2 marks a slot that found no
        ' carrier.
        Dim sptmp(250) As Integer
        Dim sptmp2(250) As Integer
        Dim costtmp(250) As Integer
        Dim highest As Integer
        Dim highcost As Integer
        Dim mostexppos As Integer
        Dim mostexpcost As Integer
        Dim donetrans(250) As Integer
        Dim sptrans(250) As Integer
        Dim usedcostforsupply(250) As Integer
        Dim carriedby As Integer
        Dim pointsovershoot As Integer
        Dim airslots As Integer
        Dim airused As Integer
        highest = 0
        ' Cleared first so any reason text left afterwards comes only from this call.
        game.EditObj.ApTempString = ""
        ' A unit with no subformations costs 0 on its own AI regime's land hex. In every other
        ' case it falls through to the final 9999.
        If game.Data.UnitObj(unr).SFCount = -1 And Not game.Data.LandscapeTypeObj(game.Data.HexObj(x2, y2).LandscapeType).IsSea Then
            If game.Data.HexObj(x2, y2).Regime = game.Data.UnitObj(unr).Regime And game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI Then
                Return 0 ' if unitnumber is invalid(dead) then return low ap to avoid retargeting errors
            End If
        End If
        game.HandyFunctionsObj.RegimeXUnitsInHex(x2, y2, game.Data.UnitObj(unr).Regime)

        ' Checked before any pricing, so an HQ never gets a sea cost unless the call predicts air
        ' costs only.
        If predictaironly = False And game.Data.LandscapeTypeObj(game.Data.HexObj(x2, y2).LandscapeType).IsSea And game.Data.UnitObj(unr).IsHQ Then game.EditObj.ApTempString = "HQs can never move into a sea hex." : Return 9999

        ' The refusal applies only when both hexes are ports and neither is a sea hex.
        If HasUnitNavySF(unr) And IsHexPort(x1, y1) And Not game.Data.LandscapeTypeObj(game.Data.HexObj(x1, y1).LandscapeType).IsSea Then
            If IsHexPort(x2, y2) And Not game.Data.LandscapeTypeObj(game.Data.HexObj(x2, y2).LandscapeType).IsSea Then
                game.EditObj.ApTempString = "Naval troops cannot go from harbour to harbour."
                Return 9999
            End If
        End If

        ' When IsHostile reports False for the unit's regime against the hex owner, the step is
        ' refused at once with no reason text.
        If IsHostile(game.Data.UnitObj(unr).Regime, game.Data.HexObj(x2, y2).Regime) = False Then Return 9999

        ' Each pass computes one subformation's cost from scratch. A later rule that sets 9999 for
        ' one subformation does not touch the others.
        If game.Data.UnitObj(unr).SFCount > -1 Then

            For u = 0 To game.Data.UnitObj(unr).SFCount
                sf = game.Data.UnitObj(unr).SFList(u)
                loopsf = game.Data.SFObj(sf).Type
                movetype = game.Data.SFTypeObj(loopsf).MoveType
                theater = game.Data.SFTypeObj(loopsf).Theater
                ltyp = game.Data.HexObj(x2, y2).LandscapeType
                ltyp2 = game.Data.HexObj(x1, y1).LandscapeType
                regnr = game.Data.HexObj(x2, y2).Regime
                ' The facing, shifted down by one, indexes the target hex's per-side road, river
                ' and bridge arrays.
                facing = game.HandyFunctionsObj.HexFacing(x2, y2, x1, y1) - 1

                realcost = game.Data.LandscapeTypeObj(ltyp).MoveCost(movetype)


                ' When Frontlineonly is set, BackBench subformations are skipped. Their slots stay
                ' 0 for cost, weight and capacity, so they neither slow the unit nor carry
                ' anything.
                If Frontlineonly = False Or (Frontlineonly = True And game.Data.SFTypeObj(loopsf).BackBench = False) Then

                    ' Example: landscape cost 20 with a move-type penalty of 150 gives 30. A
                    ' MoveRedux of 25 then gives Int(30 * 0.75) = 22, because Int truncates.
                    realcost = Int(realcost * (game.Data.MoveTypePenalty(movetype) / 100))

                    If game.Data.SFTypeObj(loopsf).MoveRedux <> 0 Then realcost = Int(realcost * ((100 - game.Data.SFTypeObj(loopsf).MoveRedux) / 100))

                    ' Unseen target hexes are decided by the current order. Orders 33, 15 and 19,
                    ' and order 1 for air subformations, use RuleVar(100). Any other order is
                    ' refused unless the hex was last seen as sea.
                    If game.Data.HexObj(x2, y2).SeeNow(game.Data.UnitObj(unr).Regime) = 0 Then
                        If game.EditObj.OrderType = 33 Or game.EditObj.OrderType = 15 Or game.EditObj.OrderType = 19 Or (game.EditObj.OrderType = 1 And game.Data.SFTypeObj(loopsf).Theater = 2) Then
                            ' With RuleVar(100) = 1, only orders 15 and 19 are refused, and only
                            ' when the hex was never seen. Without that rule, every listed order
                            ' is refused on an unseen hex.
                            If game.Data.RuleVar(100) = 1 Then
                                If game.EditObj.OrderType = 15 Or game.EditObj.OrderType = 19 Then
                                    If game.Data.HexObj(x2, y2).LastLT(game.Data.UnitObj(unr).Regime) = -1 Then
                                        game.EditObj.ApTempString = "Is shrouded by darkness."
                                        Return 9999
                                    End If
                                End If
                            Else
                                game.EditObj.ApTempString = "Is shrouded by darkness."
                                Return 9999
                            End If
                        Else
                            hidden = 1
                            If game.Data.HexObj(x2, y2).LastLT(game.Data.UnitObj(unr).Regime) > -1 Then
                                If game.Data.LandscapeTypeObj(game.Data.HexObj(x2, y2).LastLT(game.Data.UnitObj(unr).Regime)).IsSea = True Then
                                    hidden = 0
                                End If
                            End If
                            If hidden = 1 Then
                                game.EditObj.ApTempString = "Is shrouded by darkness."
                                Return 9999
                            End If
                        End If
                    End If


                    ' ----------------------------------------
                    If theater = 0 Then ' ground weapon

                        ' A road on the entered side replaces the landscape cost entirely. The
                        ' move-type penalty and MoveRedux are then applied again to the road
                        ' value.
                        If game.Data.HexObj(x2, y2).RoadType(facing) > -1 Then
                            roadtype = game.Data.HexObj(x2, y2).RoadType(facing)

                            realcost = game.Data.RoadTypeObj(roadtype).MoveCostOverrule(movetype)


                            realcost = Int(realcost * (game.Data.MoveTypePenalty(movetype) / 100))

                            If game.Data.SFTypeObj(loopsf).MoveRedux <> 0 Then realcost = Int(realcost * ((100 - game.Data.SFTypeObj(loopsf).MoveRedux) / 100))

                        Else
                            ' For an engineer test on a roadless side, the step is priced as 1.5
                            ' times the road type in RuleVar(32). The move-type penalty is not
                            ' applied here.
                            If EngineerTest = True And game.Data.RuleVar(32) > -1 Then
                                realcost = Int(game.Data.RoadTypeObj(game.Data.RuleVar(32)).MoveCostOverrule(movetype) * 1.5)

                                If game.Data.SFTypeObj(loopsf).MoveRedux <> 0 Then realcost = Int(realcost * ((100 - game.Data.SFTypeObj(loopsf).MoveRedux) / 100))
                            End If
                        End If

                        If IgnoreBridges = False Then

                            If game.Data.HexObj(x2, y2).RiverType(facing) > -1 Then
                                rivertype = game.Data.HexObj(x2, y2).RiverType(facing)
                                ' An unbridged river adds its penalty for the move type and sets
                                ' rivercrossed, which later changes which subformations may be
                                ' carried. Engineer tests add a flat 20 instead.
                                If game.Data.HexObj(x2, y2).Bridge(facing) = False Then

                                    If EngineerTest = False Then
                                        realcost = realcost + game.Data.RiverTypeObj(rivertype).MovePenalty(movetype)
                                        rivercrossed = True
                                    Else
                                        realcost = realcost + 20
                                    End If


                                End If
                            End If

                        End If

                        If NoAPPenalty = False Then realcost = realcost + game.Data.HexObj(x2, y2).APPenalty

                    End If

                    ' ----------------------------------------

                    loc = game.Data.HexObj(x2, y2).Location
                    ' otherunit records whether the unit has a naval subformation. A naval unit
                    ' cannot enter a land hex unless the port rule that follows applies.
                    otherunit = game.HandyFunctionsObj.HasUnitNavySF(unr)

                    If otherunit Then
                        If game.Data.LandscapeTypeObj(ltyp).IsSea = False And predictaironly = False Then
                            game.EditObj.ApTempString = "Navy cannot move out of Sea."
                            realcost = 9999
                        End If
                    End If


                    ' A port reached by a naval unit resets the cost to the plain landscape cost
                    ' with penalty and redux. This also drops any road, river and AP penalty added
                    ' earlier. It applies only when it is the hex owner's turn or the step is an
                    ' attack, and it clears the refusal text.
                    If loc > -1 And otherunit And predictaironly = False Then
                        lty = game.Data.LocObj(loc).Type
                        If game.Data.LocTypeObj(lty).IsPort = True Then
                            If game.Data.Turn = regnr Or attack Then

                                realcost = game.Data.LandscapeTypeObj(ltyp).MoveCost(movetype)

                                realcost = Int(realcost * (game.Data.MoveTypePenalty(movetype) / 100))

                                If game.Data.SFTypeObj(loopsf).MoveRedux <> 0 Then realcost = Int(realcost * ((100 - game.Data.SFTypeObj(loopsf).MoveRedux) / 100))

                                game.EditObj.ApTempString = ""

                            End If
                        End If
                    End If

                    If game.Data.HexObj(x2, y2).Regime <> game.Data.UnitObj(unr).Regime Then
                        ' When the unit's absolute power points are below RuleVar(307), it cannot
                        ' enter another regime's land hexes.
                        If game.Data.RuleVar(307) > game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True) Then
                            If game.Data.LandscapeTypeObj(ltyp).IsSea = False Then
                                realcost = 9999
                            End If
                        End If
                    End If

                    ' Visible enemies block a non-attack step. The exception is a GoThroughEnemy
                    ' threshold at or above the hex's land force strength.
                    If VisibleEnemyUnitsInHex(x2, y2, game.Data.UnitObj(unr).Regime, False, False, False) = True And attack = False Then
                        If GoThroughEnemy = -1 Then

                            realcost = 9999
                            game.EditObj.ApTempString = "Visible enemy units in hex."

                        ElseIf game.AIObj.GetHexForceLandStrength(x2, y2, False, False, -1, -1) > GoThroughEnemy Then

                            realcost = 9999
                            game.EditObj.ApTempString = "Enemy Strength in hex to high."

                        End If
                    End If

                    ' The unit's free-combat hex costs 0 for this subformation. The rules that
                    ' follow only halve or zero a cost, so it stays 0.
                    If game.Data.UnitObj(unr).FreeCombatX = x2 And game.Data.UnitObj(unr).FreeCombatY = y2 Then realcost = 0

                    ' An air subformation aboard a naval unit moves for free when the air carry
                    ' capacity covers the air weight. The air weight is the gap between the two
                    ' GetUnitNonSeaWeight results.
                    If game.Data.SFTypeObj(loopsf).Theater = 2 Then
                        If HasUnitNavySF(unr) = True Then
                            If predictaironly = False Then
                                airslots = game.HandyFunctionsObj.GetAirCarryCapPts(unr)
                                airused = game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, True) - game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, False)

                                If airslots >= airused Then
                                    realcost = 0
                                End If
                            End If
                        End If
                    End If

                    ' A transfer and a move each halve an air cost, so both together quarter it.
                    ' For example, 40 becomes 20 and then 10.
                    If theater = 2 Then
                        If IsTransfer = True Then
                            realcost = Int(realcost / 2)
                        End If
                    End If

                    If theater = 2 And ismove = True Then

                        realcost = Int(realcost / 2)

                    End If

                    ' In an air-only prediction, ground and naval subformations cost 0 and so
                    ' never set the result.
                    If theater < 2 And predictaironly = True Then
                        realcost = 0
                    End If

                    If realcost > highest Then
                        highest = realcost
                    End If

                    costtmp(u) = realcost

                    ' Weight and carrying capacity scale with quantity. Five items of weight 10
                    ' give sptmp 50.
                    sptmp(u) = CInt(game.Data.SFTypeObj(loopsf).Weight * game.Data.SFObj(sf).Qty)
                    sptrans(u) = CInt(game.Data.SFTypeObj(loopsf).CarryCap * game.Data.SFObj(sf).Qty)

                End If

            Next u

            ' An HQ with excess weight gets an extra pseudo-slot priced with the RuleVar(41) move
            ' type. It uses that landscape cost, or the road override, plus any unbridged river
            ' penalty and the hex AP penalty. The move-type penalty is not applied. The slot has
            ' weight but no capacity of its own.
            If Not predictaironly Then
                If game.Data.UnitObj(unr).IsHQ = True Then
                    excessweight = GetUnitExcessWeight(unr)

                    If excessweight > 0 Then

                        costtmp(game.Data.UnitObj(unr).SFCount + 1) = (game.Data.LandscapeTypeObj(ltyp).MoveCost(game.Data.RuleVar(41)))
                        If game.Data.HexObj(x2, y2).RoadType(facing) > -1 Then
                            roadtype = game.Data.HexObj(x2, y2).RoadType(facing)
                            costtmp(game.Data.UnitObj(unr).SFCount + 1) = (game.Data.RoadTypeObj(roadtype).MoveCostOverrule(game.Data.RuleVar(41)))

                        End If
                        If game.Data.HexObj(x2, y2).RiverType(facing) > -1 Then
                            rivertype = game.Data.HexObj(x2, y2).RiverType(facing)
                            If game.Data.HexObj(x2, y2).Bridge(facing) = False Then
                                costtmp(game.Data.UnitObj(unr).SFCount + 1) = costtmp(game.Data.UnitObj(unr).SFCount + 1) + game.Data.RiverTypeObj(rivertype).MovePenalty(game.Data.RuleVar(41))
                            End If
                        End If

                        costtmp(game.Data.UnitObj(unr).SFCount + 1) = costtmp(game.Data.UnitObj(unr).SFCount + 1) + game.Data.HexObj(x2, y2).APPenalty

                        sptmp(game.Data.UnitObj(unr).SFCount + 1) = excessweight
                        sptrans(game.Data.UnitObj(unr).SFCount + 1) = 0
                    End If
                End If
            Else
                excessweight = 0
            End If

            ' In an air-only prediction no transport is simulated, and the raw highest cost is
            ' returned.
            If Not predictaironly Then

                ' Sweeps repeat until a full sweep moves no weight. Each sweep makes at most one
                ' transfer per subformation, so large loads need several sweeps.
                Do
                    changed = False
                    For donethistrans = 0 To game.Data.UnitObj(unr).SFCount
                        mostexppos = -1
                        mostexpcost = 0

                        For u = 0 To game.Data.UnitObj(unr).SFCount
                            sf = game.Data.UnitObj(unr).SFList(u)

                            ' crippled Units should not have more than 100 speed 26-1-06 may cripple more
                            If costtmp(u) > mostexpcost And Not (rivercrossed = True And costtmp(u) > 100) Then
                                If (donetrans(u) < sptmp(u)) Then
                                    If sptmp2(u) = 0 Then

                                        mostexpcost = costtmp(u)
                                        mostexppos = u

                                        loopsf = game.Data.SFObj(sf).Type
                                    End If
                                End If
                            End If
                        Next u

                        ' Extra check for Hq support
                        If excessweight > 0 Then

                            ' The HQ excess-weight slot competes on cost like a subformation.
                            ' loopsf = -1 means any carrier with capacity may take it, without a
                            ' type check.
                            If (costtmp(game.Data.UnitObj(unr).SFCount + 1) > mostexpcost) And (donetrans(game.Data.UnitObj(unr).SFCount + 1) < sptmp(game.Data.UnitObj(unr).SFCount + 1)) Then
                                If sptmp2(game.Data.UnitObj(unr).SFCount + 1) = 0 Then
                                    mostexppos = game.Data.UnitObj(unr).SFCount + 1
                                    mostexpcost = costtmp(game.Data.UnitObj(unr).SFCount + 1)
                                    loopsf = -1
                                End If
                            End If
                        End If

                        If mostexppos > -1 Then

                            carriedby = -1
                            highcost = 9999
                            ' The carrier picked is the cheapest slot with spare capacity that
                            ' CanBeCarriedBy allows. Since highcost starts at 9999, a slot costing
                            ' 9999 never carries.
                            For u = 0 To game.Data.UnitObj(unr).SFCount
                                sf = game.Data.UnitObj(unr).SFList(u)
                                If costtmp(u) < highcost And (sptrans(u) > 0) Then
                                    If loopsf > -1 Then
                                        If CanBeCarriedBy(loopsf, game.Data.SFObj(sf).Type) Then
                                            highcost = costtmp(u)
                                            carriedby = u
                                        End If
                                    Else
                                        highcost = costtmp(u)
                                        carriedby = u
                                    End If
                                End If
                            Next u

                            If carriedby > -1 Then
                                changed = True

                                ' The transfer is the smaller of the remaining weight and the
                                ' carrier's spare capacity. Example: 50 weight and 60 capacity
                                ' moves 50 and leaves the carrier 10.
                                weight = sptmp(mostexppos) - donetrans(mostexppos)
                                If sptrans(carriedby) > weight Then
                                    pointsovershoot = weight
                                Else
                                    pointsovershoot = sptrans(carriedby)
                                End If

                                donetrans(mostexppos) = donetrans(mostexppos) + pointsovershoot
                                sptrans(carriedby) = sptrans(carriedby) - pointsovershoot

                                ' A slot carried by several carriers is charged the cost of the
                                ' slowest one used.
                                If costtmp(carriedby) > usedcostforsupply(mostexppos) Then
                                    usedcostforsupply(mostexppos) = costtmp(carriedby)
                                End If

                            Else

                                ' A slot with no usable carrier is excluded from later picks, so
                                ' the loop ends.
                                sptmp2(mostexppos) = 1

                            End If

                        End If
                    Next

                Loop Until changed = False

                highest = 0

                ' A fully carried slot is charged its slowest carrier's cost instead of its own.
                ' The unit's cost is the highest across all slots, including the excess slot,
                ' which is 0 for units without one.
                For u = 0 To game.Data.UnitObj(unr).SFCount + 1

                    realcost = 0
                    realcost = costtmp(u)

                    If donetrans(u) >= sptmp(u) Then
                        realcost = usedcostforsupply(u)
                    End If

                    If realcost > highest Then
                        highest = realcost
                    End If

                Next

                ' This checks the excess-weight slot again with the same rule, so it cannot lower
                ' the result.
                If excessweight > 0 Then

                    u = game.Data.UnitObj(unr).SFCount + 1
                    realcost = 0
                    realcost = costtmp(u)

                    If donetrans(u) >= sptmp(u) Then
                        realcost = usedcostforsupply(u)
                    End If

                    If realcost > highest Then
                        highest = realcost
                    End If

                End If

                Return highest
            Else
                Return highest
            End If

        End If

        ' Reached when the unit has no subformations and was not caught by the AI shortcut.
        Return 9999


    End Function

    ''' <summary>
    ''' Runs the same transport allocation, but prices every subformation on the reference landscape
    ''' RuleVar(38). The result therefore ignores the terrain at hand. It returns the type of the
    ''' subformation that limits the unit's speed, -1 when none is found, or -2 when the HQ's own
    ''' excess weight is the limit.
    ''' </summary>
    Function GetLowestSpeed(ByVal unr As Integer, ByVal curtyp As Integer) As Integer
        Dim weight As Integer

        ' Get Best Transported SF Type for setting Speed of HQ

        If game.Data.UnitObj(unr).SFCount = -1 Then Return -1

        Dim type As Integer

        Dim movetype As Integer
        Dim theater As Integer
        Dim otherunit As Boolean
        Dim u As Integer

        Dim sf As Integer
        Dim loopsf As Integer

        Dim changed As Boolean
        Dim excessweight As Integer
        Dim sfcount As Integer
        Dim donethistrans As Integer
        Dim realcost As Integer

        ' These arrays are sized to the subformation count plus one, so the extra slot always
        ' fits.
        Dim sptmp(game.Data.UnitObj(unr).SFCount + 1) As Integer
        Dim sptmp2(game.Data.UnitObj(unr).SFCount + 1) As Integer
        Dim costtmp(game.Data.UnitObj(unr).SFCount + 1) As Integer

        Dim highest As Integer
        Dim highcost As Integer

        Dim mostexppos As Integer
        Dim mostexpcost As Integer

        Dim donetrans(game.Data.UnitObj(unr).SFCount + 1) As Integer
        Dim sptrans(game.Data.UnitObj(unr).SFCount + 1) As Integer

        Dim usedcostforsupply(game.Data.UnitObj(unr).SFCount + 1) As Integer

        Dim carriedby As Integer

        Dim pointsovershoot As Integer

        For u = 0 To game.Data.UnitObj(unr).SFCount

            sf = game.Data.UnitObj(unr).SFList(u)
            type = game.Data.SFObj(sf).Type
            movetype = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).MoveType

            costtmp(u) = game.Data.LandscapeTypeObj(game.Data.RuleVar(38)).MoveCost(movetype)

            sptmp(u) = CInt(game.Data.SFTypeObj(type).Weight * game.Data.SFObj(sf).Qty)
            sptrans(u) = CInt(game.Data.SFTypeObj(type).CarryCap * game.Data.SFObj(sf).Qty)

        Next u

        If game.Data.UnitObj(unr).IsHQ = True Then

            excessweight = GetUnitExcessWeight(unr)


            If excessweight > 0 Then

                ' Uncarried HQ excess weight is priced at 9999, so if any of it stays uncarried,
                ' it becomes the limit and the result is -2.
                costtmp(game.Data.UnitObj(unr).SFCount + 1) = 9999

                sptmp(game.Data.UnitObj(unr).SFCount + 1) = excessweight
                sptrans(game.Data.UnitObj(unr).SFCount + 1) = 0
            End If
        End If


        Do

            changed = False

            For donethistrans = 0 To game.Data.UnitObj(unr).SFCount


                mostexppos = -1
                mostexpcost = 0

                For u = 0 To game.Data.UnitObj(unr).SFCount
                    sf = game.Data.UnitObj(unr).SFList(u)

                    ' Same selection as in MoveApCostPreview, but with no river exception, since
                    ' no step is being priced.
                    If costtmp(u) > mostexpcost Then

                        If (donetrans(u) < sptmp(u)) Then

                            If sptmp2(u) = 0 Then

                                mostexpcost = costtmp(u)
                                mostexppos = u
                                loopsf = game.Data.SFObj(sf).Type

                            End If

                        End If
                    End If

                Next u

                ' Extra check for Hq support

                If excessweight > 0 Then

                    If (costtmp(game.Data.UnitObj(unr).SFCount + 1) > mostexpcost) Then

                        If (donetrans(game.Data.UnitObj(unr).SFCount + 1) < sptmp(game.Data.UnitObj(unr).SFCount + 1)) Then

                            If sptmp2(game.Data.UnitObj(unr).SFCount + 1) = 0 Then

                                mostexppos = game.Data.UnitObj(unr).SFCount + 1
                                mostexpcost = costtmp(game.Data.UnitObj(unr).SFCount + 1)

                                loopsf = -1

                            End If

                        End If

                    End If

                End If

                If mostexppos > -1 Then


                    carriedby = -1
                    highcost = 9999
                    For u = 0 To game.Data.UnitObj(unr).SFCount
                        sf = game.Data.UnitObj(unr).SFList(u)

                        ' As before, the carrier is the cheapest slot with capacity that can take
                        ' this type. Any slot with capacity can take the excess-weight slot.
                        If costtmp(u) < highcost Then

                            If (sptrans(u) > 0) Then

                                If loopsf > -1 Then

                                    If CanBeCarriedBy(loopsf, game.Data.SFObj(sf).Type) Then
                                        highcost = costtmp(u)
                                        carriedby = u
                                    End If
                                Else

                                    highcost = costtmp(u)
                                    carriedby = u
                                End If
                            End If

                        End If


                    Next u

                    If carriedby > -1 Then
                        changed = True

                        weight = sptmp(mostexppos) - donetrans(mostexppos)

                        If sptrans(carriedby) > weight Then
                            pointsovershoot = weight
                        Else
                            pointsovershoot = sptrans(carriedby)
                        End If

                        donetrans(mostexppos) = donetrans(mostexppos) + pointsovershoot
                        sptrans(carriedby) = sptrans(carriedby) - pointsovershoot


                        If costtmp(carriedby) > usedcostforsupply(mostexppos) Then
                            usedcostforsupply(mostexppos) = costtmp(carriedby)
                        End If


                    Else

                        sptmp2(mostexppos) = 1
                    End If


                End If
            Next


        Loop Until changed = False

        Dim chosentype As Integer
        Dim lowestmovetype As Integer


        highest = 0
        chosentype = -1

        For u = 0 To game.Data.UnitObj(unr).SFCount

            realcost = 0
            realcost = costtmp(u)


            ' A fully carried subformation counts at its own cost only when its slowest carrier is
            ' at least as slow. Otherwise it is set to -1, so it never limits the speed.
            If donetrans(u) >= sptmp(u) Then

                If usedcostforsupply(u) < costtmp(u) Then
                    realcost = -1
                End If

                If realcost > highest Then
                    highest = realcost
                    chosentype = u
                End If

            Else

                ' For subformations not fully carried, the highest cost wins. The tie check after
                ' it lets a subformation of type curtyp replace an earlier one of equal cost, so
                ' the current type is kept when nothing is slower.
                If realcost > highest Then
                    highest = realcost
                    chosentype = u
                End If


                If realcost = highest Then


                    If curtyp = game.Data.SFObj(game.Data.UnitObj(unr).SFList(u)).Type Then
                        highest = realcost
                        chosentype = u

                    End If

                End If


            End If


        Next


        ' The excess-weight slot wins only when strictly slower than every subformation. It then
        ' returns -2 instead of a type.
        If excessweight > 0 Then

            u = game.Data.UnitObj(unr).SFCount + 1
            realcost = 0
            realcost = costtmp(u)


            If donetrans(u) >= sptmp(u) Then

                realcost = usedcostforsupply(u)
            End If

            If realcost > highest Then
                highest = realcost
                chosentype = -2
            End If

        End If

        ' The slot index is turned into the subformation's type before returning. The negative
        ' codes pass through unchanged.
        If chosentype > -1 Then

            Return game.Data.SFObj(game.Data.UnitObj(unr).SFList(chosentype)).Type

        Else

            Return chosentype

        End If


    End Function

    ''' <summary>
    ''' Measures weight an HQ must move beyond what its subformations carry. This is its supply
    ''' beyond their SupplyCarry capacity, scaled by RuleVar(33), plus the weight of every passenger
    ''' unit. Each passenger's own excess weight is added by recursing into it.
    ''' </summary>
    Function GetUnitExcessWeight(ByVal unr As Integer)
        Dim supplycarry As Integer = 0
        Dim SF, i As Integer
        Dim excessweight As Integer
        Dim hqexcessweight As Integer
        Dim bytyp As Integer


        If game.Data.UnitObj(unr).SFCount > -1 Then
            For SF = 0 To game.Data.UnitObj(unr).SFCount
                bytyp = game.Data.UnitObj(unr).SFList(SF)
                Dim type As Integer
                type = game.Data.SFObj(bytyp).Type
                ' Supply capacity scales with quantity, like weight does in the movement
                ' functions.
                supplycarry = supplycarry + game.Data.SFTypeObj(type).SupplyCarry * game.Data.SFObj(bytyp).Qty
            Next
        End If


        ' Hq carries supply for all its own units, must be weighted for its own

        If supplycarry < game.Data.UnitObj(unr).Supply Then

            ' Only uncovered supply counts. Example: with supply 300 and carrying capacity 100,
            ' the 200 surplus is multiplied by RuleVar(33) and truncated. When capacity covers the
            ' supply, this part stays 0.
            hqexcessweight = Int(game.Data.RuleVar(33) * (game.Data.UnitObj(unr).Supply - supplycarry))

        End If

        If game.Data.UnitObj(unr).PassengerCounter > -1 Then
            For i = 0 To game.Data.UnitObj(unr).PassengerCounter
                Dim unitnr As Integer
                unitnr = game.Data.UnitObj(unr).PassengerList(i)
                ' Each passenger adds its full weight plus, through recursion, its own excess
                ' supply and passengers.
                excessweight = excessweight + (GetUnitWeight(unitnr, False) + GetUnitExcessWeight(unitnr))
            Next
        End If

        GetUnitExcessWeight = hqexcessweight + excessweight
        Exit Function


    End Function
    ''' <summary>
    ''' Tests a single item of each type only, comparing Weight against CarryCap, so quantities do
    ''' not matter here.
    ''' </summary>
    Function CanBeCarriedBy(ByVal typ As Integer, ByVal bytyp As Integer) As Boolean
        ' Checks if a type can potentially be carried by another
        Dim useable As Boolean
        Dim theater As Integer
        Dim theater2 As Integer
        Dim weight As Integer
        Dim carriecap As Integer

        ' A type never carries itself. This also keeps a slot from being its own carrier during
        ' allocation.
        If typ = bytyp Then Return False

        useable = True

        theater = game.Data.SFTypeObj(typ).Theater
        theater2 = game.Data.SFTypeObj(bytyp).Theater
        weight = game.Data.SFTypeObj(typ).Weight
        carriecap = game.Data.SFTypeObj(bytyp).CarryCap

        If weight > carriecap Then useable = False
        ' A non-ground type (theater above 0) may only be carried by theater 1. Ground types may
        ' ride on any theater with enough capacity.
        If theater > 0 And theater2 = 0 Then useable = False
        If theater > 0 And theater2 = 2 Then useable = False

        Return useable
    End Function

    ''' <summary>
    ''' Reports hostile units on sea hexes within two steps of (x, y). Second-step hexes count only
    ''' when reached through a sea neighbour. The centre hex is included when it is sea and borders
    ''' sea.
    ''' </summary>
    Function EnemyNavyAround(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer) As Boolean
        Dim n As Integer
        Dim nn As Integer
        Dim h As Integer
        Dim u As Integer
        Dim total As Integer
        Dim c As Coordinate
        Dim cc As Coordinate
        Dim r2 As Boolean = False

        ' All hexes are scanned without stopping early. Any hostile unit sets the flag, whatever
        ' its type.
        For n = 1 To 6
            c = HexNeighbour(x, y, n)
            If c.onmap Then
                If game.Data.LandscapeTypeObj(game.Data.HexObj(c.x, c.y).LandscapeType).IsSea Then
                    If game.Data.HexObj(c.x, c.y).UnitCounter > -1 Then
                        For h = 0 To game.Data.HexObj(c.x, c.y).UnitCounter
                            u = game.Data.HexObj(c.x, c.y).UnitList(h)
                            ' IsHostileNotSelf is used so the searching regime's own fleets never
                            ' count.
                            If IsHostileNotSelf(regnr, game.Data.UnitObj(u).Regime) Then
                                r2 = True
                            End If
                        Next
                    End If
                    For nn = 1 To 6
                        cc = HexNeighbour(c.x, c.y, nn)
                        If cc.onmap Then
                            If game.Data.LandscapeTypeObj(game.Data.HexObj(cc.x, cc.y).LandscapeType).IsSea Then
                                If game.Data.HexObj(cc.x, cc.y).UnitCounter > -1 Then
                                    For h = 0 To game.Data.HexObj(cc.x, cc.y).UnitCounter
                                        u = game.Data.HexObj(cc.x, cc.y).UnitList(h)
                                        If IsHostileNotSelf(regnr, game.Data.UnitObj(u).Regime) Then
                                            r2 = True
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next nn
                End If
            End If
        Next


        Return r2
    End Function

    ''' <summary>
    ''' Prices a step for a move type and theater instead of a real unit, with no transport step.
    ''' Theater 99 is a mixed case that gets both the land rules and the shoreline rules. The result
    ''' is not capped, so later surcharges can push a blocked 9999 above 9999.
    ''' </summary>
    Function MoveApCostPreview2(ByVal byregnr As Integer, ByVal movetype As Integer, ByVal theater As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, Optional ByVal dontenterenemy As Boolean = True, Optional ByVal AllowShoreDrop As Boolean = False, Optional ByVal NoAPPenalties As Boolean = False, Optional ByVal SeaBlock As Boolean = False, Optional ByVal BlockAllSea As Boolean = False, Optional ByVal istransfer As Boolean = False, Optional ByVal EngineerTest As Boolean = False, Optional ByVal EnemyPenalty As Boolean = False, Optional ByVal IsForSupplyLayer As Boolean = False, Optional ByVal redux As Integer = 0) As Integer
        ' predicts ap costs for a unit moving from x1, y1 to x2, y2 (as in supply networks, ai)
        Dim ltyp As Integer
        Dim ltyp2 As Integer
        Dim facing As Integer
        Dim realcost As Integer
        Dim loc As Integer
        Dim lty As Integer
        Dim onshoreline As Boolean = False
        Dim movetype2 As Integer
        Dim harbourloc As Integer
        Dim changed As Integer
        Dim harbourloc2 As Integer
        Dim harbourtyp As Integer
        Dim regnr0 As Integer
        Dim regnr1 As Integer
        Dim regnr2 As Integer


        movetype2 = movetype
        ltyp2 = game.Data.HexObj(x1, y1).LandscapeType
        ltyp = game.Data.HexObj(x2, y2).LandscapeType
        realcost = game.Data.LandscapeTypeObj(ltyp).MoveCost(movetype2)

        realcost = Int(realcost * (game.Data.MoveTypePenalty(movetype2) / 100))

        ' A nonzero redux gives a percentage cut after the move-type penalty. Example: 30 with
        ' redux 25 gives 22.
        If redux <> 0 Then realcost = Int(realcost * ((100 - redux) / 100))

        regnr0 = game.Data.HexObj(x2, y2).Regime
        regnr1 = game.Data.HexObj(x1, y1).Regime
        loc = game.Data.HexObj(x2, y2).Location
        harbourloc = game.Data.HexObj(x1, y1).Location
        facing = game.HandyFunctionsObj.HexFacing(x2, y2, x1, y1) - 1

        ' Hexes that are not adjacent have no valid facing and are refused before any side array
        ' is read.
        If facing < 0 Then
            Return 9999
        End If

        ' Only the naval move type in RuleVar(1) is barred from going between two land port hexes.
        If movetype = game.Data.RuleVar(1) Then

            If IsHexPort(x1, y1) Then
                If Not game.Data.LandscapeTypeObj(game.Data.HexObj(x1, y1).LandscapeType).IsSea Then
                    If IsHexPort(x2, y2) Then
                        If Not game.Data.LandscapeTypeObj(game.Data.HexObj(x2, y2).LandscapeType).IsSea Then
                            game.EditObj.ApTempString = "Naval transfer cannot go from harbour to harbour."
                            Return 9999
                        End If
                    End If
                End If
            End If


        End If

        ' In round 0 unseen hexes are allowed. After that, an unseen hex is refused unless it was
        ' last seen as sea.
        If game.Data.HexObj(x2, y2).SeeNow(byregnr) = 0 And game.Data.Round > 0 Then
            changed = 1
            If game.Data.HexObj(x2, y2).LastLT(byregnr) > -1 Then
                If game.Data.LandscapeTypeObj(game.Data.HexObj(x2, y2).LastLT(byregnr)).IsSea = True Then
                    changed = 0
                End If
            End If
            If changed = 1 Then
                Return 9999
            End If
        End If

        If theater = 0 Or theater = 99 Then

            ' Land pricing follows MoveApCostPreview. The engineer case differs: it multiplies by
            ' RuleVar(213), refuses landscapes where roads cannot be built, and prices rivers with
            ' RuleVar(212).
            If game.Data.HexObj(x2, y2).RoadType(facing) > -1 Then

                Dim roadtype As Integer
                roadtype = game.Data.HexObj(x2, y2).RoadType(facing)

                realcost = game.Data.RoadTypeObj(roadtype).MoveCostOverrule(movetype2)

                realcost = Int(realcost * (game.Data.MoveTypePenalty(movetype2) / 100))

                If redux <> 0 Then realcost = Int(realcost * ((100 - redux) / 100))

            Else
                If EngineerTest = True And game.Data.RuleVar(32) > -1 Then

                    realcost = Int(game.Data.RoadTypeObj(game.Data.RuleVar(32)).MoveCostOverrule(movetype2) * game.Data.RuleVar(213))
                    If game.Data.LandscapeTypeObj(ltyp).CanBuildRoad = False Then realcost = 9999 'Minefields etc
                End If
            End If

            If game.Data.HexObj(x2, y2).RiverType(facing) > -1 Then

                Dim rivertype As Integer
                rivertype = game.Data.HexObj(x2, y2).RiverType(facing)

                If game.Data.HexObj(x2, y2).Bridge(facing) = False Then

                    If EngineerTest = False Then
                        realcost = realcost + game.Data.RiverTypeObj(rivertype).MovePenalty(movetype2)
                    Else
                        realcost = realcost + game.Data.RuleVar(212)
                    End If

                End If
            End If

            ' The hex AP penalty applies only to the regime whose turn it is.
            If byregnr = game.Data.Turn And NoAPPenalties = False Then realcost = realcost + game.Data.HexObj(x2, y2).APPenalty

        End If

        If theater = 1 Or theater = 99 Then
            ' With SeaBlock set, a sea hex near hostile navy is closed to theaters 1 and 99.
            If SeaBlock = True Then
                If game.Data.LandscapeTypeObj(ltyp).IsSea Then
                    If EnemyNavyAround(x2, y2, byregnr) Then realcost = 9999
                End If
            End If
        End If

        ' add some ap for shoreline transfers 17-11-05
        If theater = 1 Then
            ' Theater 1 is always treated as on the shoreline. Theater 99 is treated so only when
            ' either hex is sea.
            onshoreline = True
        Else
            onshoreline = False
        End If

        If theater = 99 Then
            If (game.Data.LandscapeTypeObj(ltyp).IsSea = True) Or game.Data.LandscapeTypeObj(ltyp2).IsSea = True Then
                onshoreline = True
            Else
                onshoreline = False
            End If
        End If

        ' Theater 2 skips terrain side effects and is only halved for transfers.
        If theater = 2 Then
            If istransfer = True Then
                realcost = Int(realcost / 2)
            End If
        End If

        ' Steps off the shoreline keep their price. Theater 1 takes the first branch and theater
        ' 99 the second.
        If onshoreline = False Then

        ElseIf theater <> 99 Then


            ' Without AllowShoreDrop, naval movement cannot end on land. With it, the landing is
            ' allowed only from a sea hex.
            If AllowShoreDrop = False Then
                If onshoreline And game.Data.LandscapeTypeObj(ltyp).IsSea = False Then
                    realcost = 9999
                End If
            Else
                If onshoreline And game.Data.LandscapeTypeObj(ltyp).IsSea = False Then
                    If game.Data.LandscapeTypeObj(ltyp2).IsSea = False Then
                        'no shore drops from illegal harbour loc 
                        realcost = 9999
                    End If
                End If
            End If

            ' An own port at the target resets theater 1 to landscape cost with penalty and redux.
            If loc > -1 And onshoreline = True Then
                lty = game.Data.LocObj(loc).Type
                If game.Data.LocTypeObj(lty).IsPort = True Then
                    If byregnr = regnr0 Then
                        realcost = game.Data.LandscapeTypeObj(ltyp).MoveCost(movetype2)
                        realcost = Int(realcost * (game.Data.MoveTypePenalty(movetype2) / 100))
                        If redux <> 0 Then realcost = Int(realcost * ((100 - redux) / 100))
                    End If
                End If
            End If

        Else
            If AllowShoreDrop = False Then
                If onshoreline And game.Data.LandscapeTypeObj(ltyp).IsSea = False Then
                    realcost = 9999
                End If
            Else

                ' A landing from sea on land is allowed for theater 99. It costs an extra
                ' RuleVar(82) for human regimes, or for any regime when RuleVar(257) is above 0.
                If onshoreline And game.Data.LandscapeTypeObj(ltyp).IsSea = False Then
                    If game.Data.LandscapeTypeObj(ltyp2).IsSea = False Then
                        realcost = 9999
                    ElseIf game.Data.RegimeObj(byregnr).AI = False Or game.Data.RuleVar(257) > 0 Then
                        realcost = realcost + game.Data.RuleVar(82)
                    End If
                End If

            End If

            ' Leaving a land hex is refused unless that hex is an own port. In that case the cost
            ' is the target's landscape cost plus a damage surcharge.
            If game.Data.LandscapeTypeObj(ltyp2).IsSea = False Then

                realcost = 9999

                If harbourloc > -1 And onshoreline = True Then
                    harbourtyp = game.Data.LocObj(harbourloc).Type
                    If game.Data.LocTypeObj(harbourtyp).IsPort = True Then
                        If byregnr = regnr1 Then
                            realcost = game.Data.LandscapeTypeObj(ltyp).MoveCost(movetype2)
                            ' The surcharge is RuleVar(82) times the missing share of structural
                            ' points. Example: RuleVar(82) 50 and a port at 60 of 100 points gives
                            ' 50 - 30 = 20 extra.
                            If (game.Data.LocObj(harbourloc).StructuralPts / game.Data.LocTypeObj(harbourtyp).StructuralPts) < 1 Then
                                realcost = realcost + (game.Data.RuleVar(82) - ((game.Data.RuleVar(82) * (game.Data.LocObj(harbourloc).StructuralPts / game.Data.LocTypeObj(harbourtyp).StructuralPts))))
                            End If
                        End If
                    End If
                End If

            End If

            ' An own port at the target replaces everything above, including refusals and the
            ' landing surcharge. The new cost is landscape cost plus the same damage surcharge,
            ' without penalty or redux.
            If loc > -1 And onshoreline = True Then
                lty = game.Data.LocObj(loc).Type
                If game.Data.LocTypeObj(lty).IsPort = True Then
                    If byregnr = regnr0 Then
                        realcost = game.Data.LandscapeTypeObj(ltyp).MoveCost(movetype2)
                        ' add additional costs for damaged ports at harbour hex
                        If (game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(lty).StructuralPts) < 1 Then
                            realcost = realcost + (game.Data.RuleVar(82) - ((game.Data.RuleVar(82) * (game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(lty).StructuralPts))))
                        End If
                    End If
                End If
            End If
        End If

        ' EnemyPenalty turns foreign land hexes into a flat surcharge of 20. Without it,
        ' dontenterenemy refuses them for every theater except air.
        If EnemyPenalty Then

            If game.Data.HexObj(x2, y2).Regime <> byregnr Then
                If game.Data.LandscapeTypeObj(ltyp).IsSea = False Then
                    realcost = realcost + 20
                End If
            End If

        Else

            If dontenterenemy = True Then
                If theater <> 2 Then
                    If game.Data.HexObj(x2, y2).Regime <> byregnr Then
                        If game.Data.LandscapeTypeObj(ltyp).IsSea = False Then
                            realcost = 9999
                        End If
                    End If
                End If
            End If

        End If

        ' BlockAllSea is applied last, so nothing can reopen a sea hex once it is set.
        If BlockAllSea = True Then
            If game.Data.LandscapeTypeObj(ltyp).IsSea = True Then
                realcost = 9999
            End If
        End If

        Return realcost
    End Function

End Class
