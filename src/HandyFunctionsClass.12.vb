' Helper routines on the shared game state. DoAntiInfraDammage fills each hex with interdiction
' damage for the current turn from hostile units' air, land and naval subformations, skipping air
' damage where the current regime's own air units reach. GetAntiSupply and SetAntiSupplyKills
' later read that damage along a path held in game.EditObj.TempCameFrom, so that path must already
' be traced from x1,y1 when they are called. The two DoDestroy functions remove single items from
' an HQ and credit each loss through SetAntiSupplyKills. The rest are player lookups, a full-map
' JPEG screenshot and a routine that replaces a file with a zipped copy of itself.
Imports System.IO
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Partial Public Class HandyFunctionsclass
    ''' <summary>
    ''' Rebuilds the interdiction picture from zero. It first marks the hexes the current regime's
    ''' own air units can reach, then lets every hostile unit with SODoAS set add damage to the
    ''' hexes it reaches. Damage from air subformations is added only where the marks are absent.
    ''' Damage from land and naval subformations is added everywhere they reach. The results go into
    ''' DammageToInfra, DammageVisible and DammagePerRegime of each hex.
    ''' </summary>
    Public Sub DoAntiInfraDammage(Optional ByVal AdjustCall As Boolean = False)
        Dim i, j, k, h, X1, Y1, X2, Y2, u, v, t, flag, sftype, suppts, lowestintercept As Integer
        Dim neighb As Coordinate
        ' Coverage mask indexed like HexObj (0..MapWidth, 0..MapHeight inclusive); 1 means a
        ' friendly air unit can reach the hex, so hostile air damage is not applied there.
        Dim a(game.Data.MapWidth, game.Data.MapHeight) As Integer
        For X1 = 0 To game.Data.MapWidth
            For Y1 = 0 To game.Data.MapHeight
                ' All damage fields are cleared on every call, so values never carry over from an
                ' earlier call.
                game.Data.HexObj(X1, Y1).DammageToInfra = 0
                game.Data.HexObj(X1, Y1).DammageVisible = 0
                For i = 0 To game.Data.RegimeCounter
                    game.Data.HexObj(X1, Y1).DammagePerRegime(i) = 0
                Next i
            Next Y1
        Next X1
        ' The current regime's loss counters are reset even when the feature is off, so a disabled
        ' game reports zero losses.
        For j = 0 To game.Data.ItemTypeCounter
            game.Data.RegimeObj(game.Data.Turn).SASProdLost(j) = 0
        Next j
        game.Data.RegimeObj(game.Data.Turn).SASSupplyLost = 0
        ' With ASOn off, nothing remains after the clearing: every hex keeps zero damage.
        If game.Data.ASOn = False Then Exit Sub
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).X > -1 Then
                ' The start value is copied only on a normal call, so a later call with AdjustCall
                ' True keeps the value taken at the first call.
                If AdjustCall = False Then game.Data.UnitObj(u).StartIntercept = game.Data.UnitObj(u).SOInterceptRdnStop
                If HasUnitAirSF(u, True, True, True) = True Then
                    X1 = game.Data.UnitObj(u).X : Y1 = game.Data.UnitObj(u).Y
                    ' Only air units standing at a location or on sea are considered, and t then
                    ' narrows this to airfield locations or sea hexes.
                    If game.Data.HexObj(X1, Y1).Location > -1 Or game.Data.LandscapeTypeObj(game.Data.HexObj(X1, Y1).LandscapeType).IsSea = True Then
                        t = 0
                        If game.Data.HexObj(X1, Y1).Location > -1 Then
                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(X1, Y1).Location).Type).IsAirfield = True Then t = 1
                        End If
                        If game.Data.LandscapeTypeObj(game.Data.HexObj(X1, Y1).LandscapeType).IsSea = True Then t = 1
                        If t = 1 Then
                            For j = 0 To game.Data.UnitObj(u).SFCount
                                k = game.Data.UnitObj(u).SFList(j)
                                sftype = game.Data.SFObj(k).Type
                                ' Reach in movement points is readiness times rule 147, e.g. Rdn
                                ' 60 with a rule value of 2 gives 120 points.
                                suppts = (game.Data.SFObj(k).Rdn * game.Data.RuleVar(147))
                                If game.Data.SFTypeObj(sftype).BackBench = False And game.Data.SFTypeObj(sftype).Theater = 2 And suppts > 0 Then

                                    ' MakeMovePrediction2 writes reach costs into
                                    ' game.EditObj.TempValue, where a value under 999 means
                                    ' reachable. Each call overwrites that grid, so it is scanned
                                    ' immediately after.
                                    MakeMovePrediction2(game.Data.UnitObj(u).Regime, game.Data.SFTypeObj(sftype).MoveType, 2, suppts, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, False, False, False, False, False, False, False, False, False, False, False, 0)
                                    For X2 = 0 To game.Data.MapWidth
                                        For Y2 = 0 To game.Data.MapHeight
                                            If game.EditObj.TempValue(X2, Y2) < 999 Then
                                                a(X2, Y2) = 1
                                            End If
                                        Next Y2
                                    Next X2
                                End If
                            Next j
                        End If
                    End If
                End If
            End If
        Next u
        ' Second pass: every unit in every hex, but only hostile regimes (not the current one)
        ' whose SODoAS flag is set.
        For X1 = 0 To game.Data.MapWidth
            For Y1 = 0 To game.Data.MapHeight
                For h = 0 To game.Data.HexObj(X1, Y1).UnitCounter
                    t = game.Data.HexObj(X1, Y1).UnitList(h)
                    If IsHostileNotSelf(game.Data.Turn, game.Data.UnitObj(t).Regime) = True And game.Data.UnitObj(t).SODoAS = True Then
                        If HasUnitAirSF(t, False, False, False) = True Then
                            ' Air strikes happen only while the unit's lowest air readiness is
                            ' above its own stop threshold.
                            If GetLowestAirRdn(t, False) > game.Data.UnitObj(t).SOInterceptRdnStop Then
                                For j = 0 To game.Data.UnitObj(t).SFCount
                                    k = game.Data.UnitObj(t).SFList(j)
                                    sftype = game.Data.SFObj(k).Type
                                    ' Strike range scales with readiness: Rdn 80 and
                                    ' AntiSupplyRange 50 give Int(80 * 0.5) = 40 movement points.
                                    suppts = Int(game.Data.SFObj(k).Rdn * (game.Data.SFTypeObj(sftype).AntiSupplyRange / 100))
                                    If game.Data.SFTypeObj(sftype).Theater = 2 And (game.Data.SFTypeObj(sftype).AntiSupply > 0 Or game.Data.SFTypeObj(sftype).AntiSupplySea > 0) Then
                                        MakeMovePrediction2(game.Data.UnitObj(t).Regime, game.Data.SFTypeObj(sftype).MoveType, 2, suppts, game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y, False, False, False, True, True, False, False, False, False, False, False, 0)
                                        For X2 = 0 To game.Data.MapWidth
                                            For Y2 = 0 To game.Data.MapHeight
                                                If game.EditObj.TempValue(X2, Y2) < 999 Then
                                                    ' Hexes in the friendly air mask receive no damage
                                                    ' from this air subformation.
                                                    If a(X2, Y2) = 0 Then
                                                        If game.Data.LandscapeTypeObj(game.Data.HexObj(X2, Y2).LandscapeType).IsSea Then
                                                            ' Sea hexes use AntiSupplySea and land hexes use
                                                            ' AntiSupply, scaled by quantity and readiness: 5 *
                                                            ' 4 * (50 / 100) = 10. Assigning to the Integer v
                                                            ' rounds the product.
                                                            v = game.Data.SFTypeObj(sftype).AntiSupplySea * game.Data.SFObj(k).Qty * (game.Data.SFObj(k).Rdn / 100)
                                                        Else
                                                            v = game.Data.SFTypeObj(sftype).AntiSupply * game.Data.SFObj(k).Qty * (game.Data.SFObj(k).Rdn / 100)
                                                        End If
                                                        'check for port in neighbouring hex

                                                        For i = 1 To 6
                                                            neighb = HexNeighbour(X2, Y2, i)
                                                            If neighb.onmap = True Then
                                                                If game.Data.LandscapeTypeObj(game.Data.HexObj(X2, Y2).LandscapeType).IsSea = True Then
                                                                    If game.Data.HexObj(neighb.x, neighb.y).Regime = game.Data.Turn And game.Data.HexObj(neighb.x, neighb.y).Location > -1 Then
                                                                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(neighb.x, neighb.y).Location).Type).IsPort = True Then
                                                                            If Distance(game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y, neighb.x, neighb.y) <= 1 Then
                                                                                If game.Data.RuleVar(303) > 0 Then
                                                                                    v = v * game.Data.RuleVar(303)
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next i

                                                        ' DammagePerRegime keeps which hostile regime caused
                                                        ' the damage; SetAntiSupplyKills uses it to split
                                                        ' losses between regimes.
                                                        game.Data.HexObj(X2, Y2).DammageToInfra = game.Data.HexObj(X2, Y2).DammageToInfra + v
                                                        game.Data.HexObj(X2, Y2).DammageVisible = game.Data.HexObj(X2, Y2).DammageVisible + v
                                                        game.Data.HexObj(X2, Y2).DammagePerRegime(game.Data.UnitObj(t).Regime) = game.Data.HexObj(X2, Y2).DammagePerRegime(game.Data.UnitObj(t).Regime) + v
                                                    End If
                                                End If
                                            Next Y2
                                        Next X2
                                    End If
                                Next j
                            End If
                        End If
                        ' This loop covers land and naval subformations of the same hostile unit.
                        ' It runs whether or not the unit has air, ignores the readiness stop and
                        ' is not limited by the friendly air mask.
                        For j = 0 To game.Data.UnitObj(t).SFCount
                            k = game.Data.UnitObj(t).SFList(j)
                            sftype = game.Data.SFObj(k).Type
                            suppts = Int(game.Data.SFObj(k).Rdn * (game.Data.SFTypeObj(sftype).AntiSupplyRange / 100))
                            flag = 0
                            ' Naval subformations count only while their unit stands on a sea hex;
                            ' land subformations always count.
                            If game.Data.SFTypeObj(sftype).Theater = 1 And game.Data.LandscapeTypeObj(game.Data.HexObj(game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y).LandscapeType).IsSea = True Then flag = 1
                            If game.Data.SFTypeObj(sftype).Theater = 0 Then flag = 1
                            If flag = 1 Then
                                If game.Data.SFTypeObj(sftype).AntiSupply > 0 Or game.Data.SFTypeObj(sftype).AntiSupplySea > 0 Then
                                    ' The prediction uses the subformation's own theater, so land
                                    ' and naval reach follow their own movement rules.
                                    MakeMovePrediction2(game.Data.UnitObj(t).Regime, game.Data.SFTypeObj(sftype).MoveType, game.Data.SFTypeObj(sftype).Theater, suppts, game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y, False, True, False, False, True, False, False, False, False, False, False, 0)
                                    For X2 = 0 To game.Data.MapWidth
                                        For Y2 = 0 To game.Data.MapHeight
                                            If game.EditObj.TempValue(X2, Y2) < 999 Then
                                                If game.Data.SFTypeObj(sftype).Theater < 2 Then
                                                    If game.Data.LandscapeTypeObj(game.Data.HexObj(X2, Y2).LandscapeType).IsSea Then
                                                        v = game.Data.SFTypeObj(sftype).AntiSupplySea * game.Data.SFObj(k).Qty * (game.Data.SFObj(k).Rdn / 100)
                                                    Else
                                                        v = game.Data.SFTypeObj(sftype).AntiSupply * game.Data.SFObj(k).Qty * (game.Data.SFObj(k).Rdn / 100)
                                                    End If
                                                    'check for port in neighbouring hex
                                                    For i = 1 To 6
                                                        neighb = HexNeighbour(X2, Y2, i)
                                                        If neighb.onmap = True Then
                                                            If game.Data.LandscapeTypeObj(game.Data.HexObj(X2, Y2).LandscapeType).IsSea = True Then
                                                                If game.Data.HexObj(neighb.x, neighb.y).Regime = game.Data.Turn And game.Data.HexObj(neighb.x, neighb.y).Location > -1 Then
                                                                    If game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(neighb.x, neighb.y).Location).Type).IsPort = True Then
                                                                        If Distance(game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y, neighb.x, neighb.y) <= 1 Then
                                                                            If game.Data.RuleVar(303) > 0 Then
                                                                                v = v * game.Data.RuleVar(303)
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next i

                                                    game.Data.HexObj(X2, Y2).DammageToInfra = game.Data.HexObj(X2, Y2).DammageToInfra + v
                                                    game.Data.HexObj(X2, Y2).DammagePerRegime(game.Data.UnitObj(t).Regime) = game.Data.HexObj(X2, Y2).DammagePerRegime(game.Data.UnitObj(t).Regime) + v
                                                    ' Naval damage under fog of war still adds to
                                                    ' DammageToInfra but stays out of DammageVisible;
                                                    ' land damage is always visible.
                                                    If game.Data.SFTypeObj(sftype).Theater = 0 Or game.Data.FOWOn = False Then game.Data.HexObj(X2, Y2).DammageVisible = game.Data.HexObj(X2, Y2).DammageVisible + v
                                                End If
                                            End If
                                        Next Y2
                                    Next X2
                                End If
                            End If
                        Next j
                    End If
                Next h
            Next Y1
        Next X1
    End Sub
    'ADMIN--------------------------------
    Public Function GetHumanPlayers() As Integer
        ' Counts regimes that are neither asleep nor AI controlled. The result is 0 when there are
        ' none.
        Dim count As Integer
        Dim i As Integer
        For i = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).Sleep = False And game.Data.RegimeObj(i).AI = False Then count += 1
        Next
        Return count
    End Function
    ''' <summary>
    ''' Returns the lowest-numbered awake human regime other than regnr, or -1 if none exists.
    ''' </summary>
    Public Function FindOtherHumanPlayer(ByVal regnr As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).Sleep = False And game.Data.RegimeObj(i).AI = False And i <> regnr Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Returns the lowest-numbered awake AI regime, or -1 if none exists.
    ''' </summary>
    Public Function FindAIPlayer() As Integer
        Dim i As Integer
        For i = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).Sleep = False And game.Data.RegimeObj(i).AI = True Then
                Return i
            End If
        Next
        Return -1
    End Function
    'SUPPLYKILL----------------------
    Public Function GetAntiSupply(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        '10-7-05
        Dim suppl As Integer
        ' GetAntiSupply walks back from x2,y2 along TempCameFrom toward x1,y1 and sums
        ' DammageToInfra of every hex it visits except x1,y1. It returns the integer square root
        ' of that sum, capped first at 9000.
        Dim oldx, oldy As Integer
        Dim sx, sy, opx, opy As Integer
        Dim stop1, stop2, anticross As Integer
        Dim cameFrom As Coordinate
        stop1 = 0 : stop2 = 0
        'prepare for infraantidammage
        sx = x2 : sy = y2
        opx = -1 : opy = -1
        ' When x2,y2 equals x1,y1, the loop ends without adding anything and the result is 0. A
        ' hex whose came-from entry is off the map is still counted before the walk stops.
        Do Until stop1 = 1
            If sx <> x1 Or sy <> y1 Then
                anticross = game.Data.HexObj(sx, sy).DammageToInfra
                cameFrom = game.EditObj.TempCameFrom(sx, sy)
                If cameFrom.onmap = True Then
                    opx = sx : opy = sy
                    sx = cameFrom.x : sy = cameFrom.y
                Else
                    stop1 = 1
                End If
                suppl = suppl + anticross
            End If
            If x1 = sx And y1 = sy Then stop1 = 1
        Loop
        ' Examples: a sum of 400 gives 20; a sum of 12000 is capped to 9000 and gives Int(94.87) =
        ' 94.
        If suppl > 9000 Then suppl = 9000
        suppl = Int(System.Math.Sqrt(suppl))
        Return suppl
    End Function
    ''' <summary>
    ''' SetAntiSupplyKills splits one loss, either suppts supply points or qty items of type
    ''' sftypenr, among the hostile regimes whose damage lies on the path from x2,y2 back to x1,y1.
    ''' Each regime's share is then spread over the path hexes it damaged, and the totals are booked
    ''' on both the killer and the current regime.
    ''' </summary>
    Public Sub SetAntiSupplyKills(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal suppts As Integer, ByVal sftypenr As Integer, ByVal qty As Integer)
        Dim x, y, nr As Integer
        Dim hexkills(game.Data.RegimeCounter), stop1, stop2, anticross, hex1x, hex1y As Integer
        Dim lossshare As Single
        Dim elems(game.Data.RegimeCounter) As Integer
        Dim kills(game.Data.RegimeCounter) As Integer
        Dim a(game.Data.MapWidth, game.Data.MapHeight) As Integer
        Dim procent, procent2 As Single
        Dim oldx, oldy As Integer
        Dim sx, sy, opx, opy As Integer
        Dim maxtowin, mostregime, remainingts, maxtowin2 As Integer
        Dim cameFrom As Coordinate
        Dim i, j, k, l, r As Integer
        stop1 = 0 : stop2 = 0
        'prepare for infraantidammage
        sx = x2 : sy = y2
        ' Same backward walk as GetAntiSupply. anticross totals all damage on the path; kills(i)
        ' and elems(i) hold each regime's damage and the number of path hexes walked.
        Do Until stop1 = 1
            If sx <> x1 Or sy <> y1 Then
                anticross = anticross + game.Data.HexObj(sx, sy).DammageToInfra
                For i = 0 To game.Data.RegimeCounter
                    ' Only regimes other than the current one whose relation value to it is 0 take
                    ' part.
                    If i <> game.Data.Turn And game.Data.RegimeObj(game.Data.Turn).RegimeRel(i) = 0 Then
                        kills(i) += game.Data.HexObj(sx, sy).DammagePerRegime(i)
                        elems(i) += 1
                    End If
                Next i
                ' a marks the path hexes that carry damage; only these hexes receive kills later.
                a(sx, sy) += game.Data.HexObj(sx, sy).DammageToInfra
                cameFrom = game.EditObj.TempCameFrom(sx, sy)
                If cameFrom.onmap = True Then
                    sx = cameFrom.x : sy = cameFrom.y
                Else
                    stop1 = 1
                End If
            End If
            If x1 = sx And y1 = sy Then stop1 = 1
        Loop
        'CHECK PART 1
        remainingts = 0
        ' Part 1 gives each regime its damage share of the loss. A running total keeps the
        ' combined kills from exceeding the loss.
        For i = 0 To game.Data.RegimeCounter
            If i <> game.Data.Turn And game.Data.RegimeObj(game.Data.Turn).RegimeRel(i) = 0 Then
                If anticross > 0 Then lossshare = kills(i) / anticross Else lossshare = 0
                If suppts > 0 Then
                    j = lossshare * suppts
                    ' Stochastic rounding: the fractional part becomes one extra loss with that
                    ' probability. For example, lossshare 0.25 and 10 supply points give 2, plus a
                    ' 50% chance of 3.
                    If Rnd() < (lossshare * suppts) - j Then j += 1
                    ' Cap example: with suppts 9, after 7 already assigned, a share of 4 is cut to
                    ' 2.
                    If j + remainingts > suppts Then j = suppts - remainingts
                    hexkills(i) += j
                    remainingts += j
                Else
                    ' With suppts 0, the same split applies to qty items. The DoDestroy callers
                    ' pass 0 and 1, so one regime ends up with the single item.
                    j = lossshare * qty
                    If Rnd() < (lossshare * qty) - j Then j += 1
                    If j + remainingts > qty Then j = qty - remainingts
                    hexkills(i) += j
                    remainingts += j
                End If
            End If
        Next i
        'CHECK PART 2
        j = 0 : k = 0
        'sort out largest number of supplies to be destroyed
        maxtowin2 = -1
        ' The regime with the strictly largest damage (lowest index on ties) gets any unassigned
        ' remainder. If no regime has damage, maxtowin2 stays -1 and nothing is added.
        For i = 0 To game.Data.RegimeCounter
            If i <> game.Data.Turn And game.Data.RegimeObj(game.Data.Turn).RegimeRel(i) = 0 Then
                If kills(i) > j Then maxtowin2 = i : j = kills(i)
            End If
        Next i
        ' Worked case: suppts 9, anticross 30 with kills 20 and 10 gives shares 6 and 3, so no
        ' remainder is left.
        If suppts > 0 And maxtowin2 > -1 Then
            If remainingts < suppts Then hexkills(maxtowin2) = hexkills(maxtowin2) + (suppts - remainingts)
        Else
            If remainingts < qty And maxtowin2 > -1 Then hexkills(maxtowin2) = hexkills(maxtowin2) + (qty - remainingts)
        End If
        'kills in player hex
        For i = 0 To game.Data.RegimeCounter
            'cp infra kills
            If i <> game.Data.Turn And game.Data.RegimeObj(game.Data.Turn).RegimeRel(i) = 0 Then
                If anticross > 0 Then lossshare = kills(i) / anticross Else lossshare = 0
                If lossshare > 0 Then
                    r = 0 : l = 0
                    ' Each damaged path hex gets the part of hexkills(i) matching its share of
                    ' that regime's damage, with the same random rounding as above.
                    If suppts > 0 And kills(i) > 0 Then
                        For x = 0 To game.Data.MapWidth
                            For y = 0 To game.Data.MapHeight
                                If a(x, y) > 0 Then
                                    ' Example: a hex with 12 of a regime's 20 damage and hexkills
                                    ' 5 gives 0.6 * 5 = 3 kills.
                                    If game.Data.HexObj(x, y).DammagePerRegime(i) > 0 Then procent = game.Data.HexObj(x, y).DammagePerRegime(i) / kills(i) Else procent = 0
                                    If procent > 0 Then
                                        l += 1
                                        j = Int(procent * hexkills(i))
                                        If Rnd() < (procent * hexkills(i)) - j Then j += 1
                                        ' When the hex counter l reaches elems(i), that hex takes
                                        ' whatever of hexkills(i) is still unassigned.
                                        If l = elems(i) Then j = hexkills(i) - r
                                        ' Once r has reached hexkills(i), later hexes get nothing.
                                        If r >= hexkills(i) Then j = 0
                                        If j > 0 Then
                                            game.Data.RegimeObj(i).SASSupplyKilled += j
                                            game.Data.HexObj(x, y).SupplyKilled(i) += j
                                            game.Data.HexObj(x, y).SupplyLost(game.Data.Turn) += j
                                            r += j
                                        End If
                                    End If
                                End If
                            Next y
                        Next x
                    End If
                    ' The item branch records type kills and power points lost. It runs
                    ' independently of the supply branch, so both run when suppts and qty are both
                    ' positive.
                    If qty > 0 And kills(i) > 0 Then
                        r = 0 : l = 0
                        For x = 0 To game.Data.MapWidth
                            For y = 0 To game.Data.MapHeight
                                If a(x, y) > 0 Then
                                    If game.Data.HexObj(x, y).DammagePerRegime(i) > 0 Then procent = game.Data.HexObj(x, y).DammagePerRegime(i) / kills(i) Else procent = 0
                                    If procent > 0 Then
                                        l += 1
                                        j = Int(procent * hexkills(i))
                                        If Rnd() < (procent * hexkills(i)) - j Then j += 1
                                        If l = elems(i) Then j = hexkills(i) - r
                                        If r >= hexkills(i) Then j = 0
                                        If j > 0 Then
                                            game.Data.RegimeObj(i).SASKilled(sftypenr) = game.Data.RegimeObj(i).SASKilled(sftypenr) + j
                                            game.Data.HexObj(x, y).PowerPointsKilled(i) += game.Data.SFTypeObj(sftypenr).PowerPts * j
                                            game.Data.HexObj(x, y).PowerPointsLost(game.Data.Turn) += game.Data.SFTypeObj(sftypenr).PowerPts * j
                                            r += j
                                        End If
                                    End If
                                End If
                            Next y
                        Next x
                    End If
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Follows the HQ chain upward from unit unr and returns True as soon as any link's HQ equals
    ''' hqnr. It returns False when a unit without HQ (-1) is reached.
    ''' </summary>
    Public Function HasUnitHQSomewhereUp(ByVal unr As Integer, ByVal hqnr As Integer) As Boolean
        Dim sx, sy, cameFromX, cameFromY, stop1 As Integer
        Dim cameFrom As Coordinate
        sx = unr
        stop1 = 0
        Do Until stop1 = 1
            ' Passing hqnr = -1 returns True once the chain reaches its top unit.
            If game.Data.UnitObj(sx).HQ = hqnr Then
                Return True
            End If
            If game.Data.UnitObj(sx).HQ = -1 Then
                stop1 = 1
            Else
                sx = game.Data.UnitObj(sx).HQ
            End If
        Loop
        Return False

    End Function
    ''' <summary>
    ''' Destroys single transport items of the given theater from an HQ, each with probability
    ''' cappts / LandStart (theater 0) or cappts / NavyStart (other theaters). It stops once the
    ''' capacity destroyed reaches cappts and returns the number of items destroyed.
    ''' </summary>
    Public Function DoDestroyTransporters(ByVal hq As Integer, ByVal theater As Integer, ByVal cappts As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Dim i, j, k, m, lastpl, capp As Integer
        Dim perc As Single
        Dim pc As Integer
        ' Iterating from the last list entry down keeps the indices of entries not yet visited
        ' unchanged if removing troops shortens the list. The inner bound Qty is read once when
        ' its loop starts.
        For i = game.Data.UnitObj(hq).SFCount To 0 Step -1
            k = game.Data.UnitObj(hq).SFList(i)
            m = game.Data.SFObj(k).Type
            For j = 1 To game.Data.SFObj(k).Qty
                If game.Data.SFTypeObj(m).Theater = theater And game.Data.SFTypeObj(m).Cap > 0 Then
                    'modify cappts
                    pc = cappts
                    ' Example: cappts 30 and LandStart 120 give each eligible land item a 0.25
                    ' chance.
                    If theater = 0 Then
                        perc = pc / game.Data.UnitObj(hq).LandStart
                    Else
                        perc = pc / game.Data.UnitObj(hq).NavyStart
                    End If
                    If Rnd() < perc Then
                        lastpl = lastpl + 1
                        capp = capp + game.Data.SFTypeObj(m).Cap
                        RemoveTroops(hq, m, game.Data.SFObj(k).People, 1)
                        ' Each destroyed item is credited to the hostile regimes on the x1,y1 to
                        ' x2,y2 path, based on the damage already stored in the hexes.
                        SetAntiSupplyKills(x1, y1, x2, y2, 0, m, 1)
                    End If
                End If
                ' Capacity is checked after every item, so cappts of 0 or less ends the search
                ' after the first item.
                If capp >= cappts Then Exit For
            Next j
            If capp >= cappts Then Exit For

        Next i
        Return lastpl
    End Function
    ''' <summary>
    ''' Gives every item of every subformation, of any theater, an independent chance of
    ''' destruction; each loss is credited along the path as in DoDestroyTransporters. Returns the
    ''' number destroyed.
    ''' </summary>
    Public Function DoDestroyRandom(ByVal hq As Integer, ByVal theater As Integer, ByVal percentage As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Dim i, j, k, m, lastpl, capp As Integer
        Dim perc As Single
        Dim pc As Integer
        For i = game.Data.UnitObj(hq).SFCount To 0 Step -1
            k = game.Data.UnitObj(hq).SFList(i)
            m = game.Data.SFObj(k).Type
            For j = 1 To game.Data.SFObj(k).Qty
                ' Example: percentage 10 gives each item a 0.1 chance.
                perc = percentage / 100
                If Rnd() < perc Then
                    lastpl = lastpl + 1
                    capp = capp + game.Data.SFTypeObj(m).Cap
                    RemoveTroops(hq, m, game.Data.SFObj(k).People, 1)
                    SetAntiSupplyKills(x1, y1, x2, y2, 0, m, 1)
                End If
            Next j
        Next i
        Return lastpl
    End Function
    ''' <summary>
    ''' Maps 1 to 12 to English month names. Any other number reaches End Function and returns
    ''' Nothing.
    ''' </summary>
    Function GetMonth(ByVal nr As Integer) As String
        If nr = 1 Then Return "January"
        If nr = 2 Then Return "February"
        If nr = 3 Then Return "March"
        If nr = 4 Then Return "April"
        If nr = 5 Then Return "May"
        If nr = 6 Then Return "June"
        If nr = 7 Then Return "July"
        If nr = 8 Then Return "August"
        If nr = 9 Then Return "September"
        If nr = 10 Then Return "October"
        If nr = 11 Then Return "November"
        If nr = 12 Then Return "December"
    End Function
    ''' <summary>
    ''' Renders the whole map into a JPEG under the screenshots folder. It temporarily moves the
    ''' view to the origin, clears the selection and turns off fog-of-war display, then restores
    ''' those settings after saving.
    ''' </summary>
    Public Sub doscreenshot(ByVal extension As String)
        Dim oldx, oldy, bitmapwidth, bitmapheight, diskvrij As Integer, directory, oldpath, mbs, bestand As String
        Dim i As Integer
        Dim converted As Boolean

        ' Free space is checked on the drive given by AppPath up to and including its colon. A
        ' result of 0 or less does not block the screenshot.
        diskvrij = CheckDiskSpace(Left(game.AppPath, InStr(game.AppPath, ":")))

        If diskvrij > 0 And diskvrij < 50 Then
            MsgBox("Not of space left to write to disk.")
            Exit Sub
        End If

        ' Size follows the map: for example, MapWidth 40 and MapHeight 30 give 40*53+80 = 2200 by
        ' 30*48+68 = 1508 pixels.
        bitmapwidth = (game.Data.MapWidth * 53) + 80
        bitmapheight = (game.Data.MapHeight * 48) + 68

        ' The file name joins scenario name, regime name, round number and the caller's extension
        ' text. An existing file with that name is overwritten.
        bestand = game.AppPath & "screenshots/" & game.Data.Name & "_" & game.Data.RegimeObj(game.Data.Turn).Name & "_" & Trim(Str(game.Data.Round)) & extension & ".jpg"
        Dim fs1 As FileStream = New FileStream(bestand, FileMode.Create)
        Dim pic1 As MapPartClass = New MapPartClass(bitmapwidth, bitmapheight, game, True)
        ' View, selection and fog-of-war settings are saved here so the full-map render below
        ' leaves them as they were.
        oldx = game.CornerX
        oldy = game.CornerY
        i = game.SelectX
        Dim j = game.SelectY
        Dim k = game.EditObj.PrefShowFOW

        ' Corner 0,0, no selection and fog display off make the paint cover the whole map without
        ' markers.
        game.CornerX = 0
        game.CornerY = 0
        game.SelectX = -1
        game.SelectY = -1
        game.EditObj.PrefShowFOW = False

        'BITMAP
        '**************************************
        Dim picturemap As New Bitmap(bitmapwidth, bitmapheight, Imaging.PixelFormat.Format24bppRgb)
        picturemap.SetResolution(DPIx, DPIy)
        Dim imagegraph As Graphics = Graphics.FromImage(picturemap)
        imagegraph.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' MapPartClass paints the map into its own bitmap, which is copied onto the 24-bit bitmap
        ' before encoding.
        Dim bm As Bitmap = pic1.Paint()
        DrawSimple(imagegraph, bm, 0, 0)
        picturemap.Save(fs1, Imaging.ImageFormat.Jpeg)
        fs1.Close()
        imagegraph.Dispose()
        bm.Dispose()
        picturemap.Dispose()
        picturemap = Nothing
        ' Settings are restored only after the JPEG has been written.
        game.EditObj.PrefShowFOW = k
        game.CornerX = oldx
        game.CornerY = oldy

        game.SelectX = i
        game.SelectY = j
        pic1 = Nothing

    End Sub
    ''' <summary>
    ''' Replaces FileToZip with a password-protected zip archive holding its former contents as a
    ''' single entry at compression level 6.
    ''' </summary>
    Public Sub ZipFile(ByVal FileToZip As String)
        Dim Password As String = "ZIP_PASSWORD_PLACEHOLDER"
        Const CompressionLevel As Integer = 6
        Dim zipdir As String = System.IO.Path.GetDirectoryName(FileToZip)
        ' The contents are staged in temp.txt in the same directory; any earlier temp.txt there is
        ' deleted first.
        Dim filename As String = zipdir + "/" + "temp.txt"

        If System.IO.File.Exists(filename) Then
            System.IO.File.Delete(filename)
        End If

        ' The copy must be made before File.Create below truncates the original file.
        System.IO.File.Copy(FileToZip, filename)
        Dim fs1 As FileStream = File.OpenRead(filename)

        ' The buffer holds the whole file (upper bound Length - 1 means Length bytes); an empty
        ' file gives an empty buffer.
        Dim buffer(fs1.Length - 1) As Byte
        fs1.Read(buffer, 0, buffer.Length)
        ' The entry is named with the temp file's path, not the original file name.
        Dim zipitem As New Zip.ZipEntry(filename)


        zipitem.DateTime = DateTime.Now
        zipitem.Size = fs1.Length
        fs1.Close()
        Dim outStreamb As Zip.ZipOutputStream

        Dim outStream As Zip.ZipOutputStream

        ' File.Create truncates FileToZip, so from here on the only copy of the data is the
        ' buffer.
        outStream = New Zip.ZipOutputStream(File.Create(FileToZip))
        outStream.SetLevel(CompressionLevel)
        outStream.Password = Password
        outStream.PutNextEntry(zipitem)
        outStream.Write(buffer, 0, buffer.Length)
        outStream.Finish()

        outStream.Close()
        ' The temp copy is removed once the archive is closed.
        System.IO.File.Delete(filename)

    End Sub
End Class
