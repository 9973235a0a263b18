' Answers capability questions about units and hexes: sums over a unit's subformations, yes/no
' checks for moving, building roads, bridges and locations, intercepting, anti-air, artillery,
' naval, land and air attacks, hex-type tests, and cargo-loss rolls. Many methods walk the unit's
' SFList, map each entry to its SFObj record and that record's SFTypeObj, then combine type fields
' with the entry's Qty, EP or Rdn. The strike, intercept and construction checks run
' MakeMovePrediction or MakeMovePrediction2 first, because those calls fill the shared
' game.EditObj.TempValue grid that is read straight afterwards; every such check overwrites that
' grid. CanUnitMove and CanUnitMove2 share a per-unit cache held in LastAP and LastMove.
Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Sums AntiStrucPts times Qty over every subformation of the unit; a unit with no
    ''' subformations (SFCount -1) returns 0.
    ''' </summary>
    Public Function GetAntiStrucPts(ByVal unr As Int32) As Int32
        Dim i, sfnr, sftyp, anti As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                sftyp = game.Data.SFObj(sfnr).Type
                anti = anti + game.Data.SFTypeObj(sftyp).AntiStrucPts * game.Data.SFObj(sfnr).Qty
            Next
        End If
        Return anti
    End Function

    ''' <summary>
    ''' Returns the position inside the unit's SFList (not the SF number itself) of the first
    ''' subformation whose type is Sftyp2 and whose People equals ppl, or -1 when none matches;
    ''' callers must index SFList with the result to reach the SF record.
    ''' </summary>
    Public Function GetUnitSFNr(ByVal unr As Int32, ByVal Sftyp2 As Int32, ByVal ppl As Int32) As Int32
        Dim i As Int32
        Dim sfnr2 As Int32
        Dim sftyp As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr2 = game.Data.UnitObj(unr).SFList(i)
                sftyp = game.Data.SFObj(sfnr2).Type
                If sftyp = Sftyp2 And ppl = game.Data.SFObj(sfnr2).People Then Return i
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Sums per-subformation bridge-blowing points, BlowBridgePts times Qty, scaled by the entry's
    ''' EP relative to its type's EP when the type has EP above 0.
    ''' </summary>
    Public Function GetBlowBridgePts(ByVal unr As Int32) As Int32
        Dim i, sfnr, sftyp, pts As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                sftyp = game.Data.SFObj(sfnr).Type
                pts = game.Data.SFTypeObj(sftyp).BlowBridgePts * game.Data.SFObj(sfnr).Qty
                If game.Data.SFTypeObj(sftyp).EP > 0 Then
                    ' The factor is (SF EP + Qty x type EP) / (Qty x type EP), so extra EP raises
                    ' the points. Example: BlowBridgePts 5, Qty 2 gives 10; type EP 10 and SF EP 5
                    ' give (5 + 20) / 20 = 1.25, so 12.5, which CInt rounds half-to-even to 12.
                    pts = CInt(pts * ((game.Data.SFObj(sfnr).EP + game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(sftyp).EP) / (game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(sftyp).EP)))
                End If
                ' The result accumulates in the function's implicit return variable, which starts
                ' at 0, so a unit without subformations returns 0.
                GetBlowBridgePts = GetBlowBridgePts + pts
            Next
        End If
    End Function

    ''' <summary>
    ''' Adds Weight times Qty for each subformation whose type has Theater 2, the same theater value
    ''' HasUnitAirSF tests; other theaters add nothing.
    ''' </summary>
    Public Function GetAirCarryCapPtsOccupied(ByVal unr As Int32) As Int32
        Dim i, sfnr, sftyp, cap As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                sftyp = game.Data.SFObj(sfnr).Type
                If game.Data.SFTypeObj(sftyp).Theater = 2 Then
                    cap = cap + game.Data.SFTypeObj(sftyp).Weight * game.Data.SFObj(sfnr).Qty
                End If
            Next
        End If
        Return cap
    End Function

    ''' <summary>
    ''' Decides whether the unit can step into at least one adjacent hex with its current lowest AP,
    ''' or else qualifies through the air-plus-navy fallback.
    ''' </summary>
    Public Function CanUnitMove(ByVal unr As Int32) As Boolean
        Dim erg, APCounter As Int32
        Dim r As Int32

        erg = 0

        APCounter = GetLowestAp(unr, False)

        ' Cache: when the lowest AP equals the value stored on the previous call, the stored
        ' answer is returned without rechecking neighbours, so changes that leave the AP unchanged
        ' do not trigger a recompute.
        If game.Data.UnitObj(unr).LastAP = APCounter Then Return game.Data.UnitObj(unr).LastMove

        ' The cache is reset and keyed to the new AP before any early return, so the off-map False
        ' below is also cached.
        game.Data.UnitObj(unr).LastMove = False
        game.Data.UnitObj(unr).LastAP = APCounter

        If game.Data.UnitObj(unr).X = -1 Then Return False

        ' Directions 1 to 6 cover the six neighbours; the first affordable step returns True and
        ' records it in LastMove.
        r = 1
        Do
            Dim nc As Coordinate = HexNeighbour(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, r)

            If nc.onmap AndAlso GetLowestAp(unr, False) >= MoveApCostPreview(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, nc.x, nc.y, False, False, False, False, False, False, False, False, -1) Then game.Data.UnitObj(unr).LastMove = True : Return True
            r = r + 1
        Loop Until r > 6

        'if we reach this point we didn't find any free adjacent hex

        If Me.HasUnitAirSF(unr, False, False, False) And Me.HasUnitNavySF(unr) = True Then
            ' A unit holding both Theater-2 and navy subformations counts as able to move if
            ' GetLowestAp with True reports any AP left, even when no neighbour step was
            ' affordable.
            If Me.GetLowestAp(unr, True) > 0 Then
                game.Data.UnitObj(unr).LastMove = True
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Variant of CanUnitMove sharing the same LastAP/LastMove cache but calling MoveApCostPreview
    ''' with different flags; because both write the same cache, a call to one can return the
    ''' other's stored answer when the AP is unchanged.
    ''' </summary>
    Public Function CanUnitMove2(ByVal unr As Int32) As Boolean
        Dim APCounter, ap As Int32
        Dim r, erg As Int32

        erg = 0

        APCounter = GetLowestAp(unr, False)

        If game.Data.UnitObj(unr).LastAP = APCounter Then Return game.Data.UnitObj(unr).LastMove

        game.Data.UnitObj(unr).LastMove = False
        game.Data.UnitObj(unr).LastAP = APCounter

        ' A unit with FreeCombatX set (above -1) is reported as able to move before its position
        ' or neighbours are examined.
        If game.Data.UnitObj(unr).FreeCombatX > -1 Then
            game.Data.UnitObj(unr).LastMove = True
            Return True
        End If

        If game.Data.UnitObj(unr).X = -1 Then Return False

        r = 1
        Do
            Dim nc As Coordinate = HexNeighbour(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, r)
            If nc.onmap = True Then
                ' Compares against the AP read at the start of the call rather than querying it
                ' again per direction.
                ap = APCounter
                If ap >= MoveApCostPreview(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, nc.x, nc.y, True, False, False, False, False, True, False, False, -1) Then

                    game.Data.UnitObj(unr).LastMove = True
                    Return True
                End If
            End If
            r = r + 1
        Loop Until r > 6

        'if we reach this point we didn't find any free adjacent hex

        If Me.HasUnitAirSF(unr, False, False, False) And Me.HasUnitNavySF(unr) = True Then
            If Me.GetLowestAp(unr, True) > 0 Then
                game.Data.UnitObj(unr).LastMove = True
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns True when any location type from 0 through LocTypeCounter passes CanConstructLoc at
    ''' the unit's hex with potentialy True, so supply, PP and EP costs are not checked here.
    ''' </summary>
    Public Function CanUnitBuild(ByVal unr As Int32) As Boolean
        Dim r, ep As Int32
        ep = CInt(GetUnitEP(unr))
        For r = 0 To game.Data.LocTypeCounter
            If CanConstructLoc(r, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Regime, unr, True) = True Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True if the unit could build a road or bridge towards some adjacent hex owned by its
    ''' regime, with enough AP to step there and enough EP for the cost.
    ''' </summary>
    Public Function CanUnitInfra(ByVal unr As Int32) As Boolean
        Dim r, x, y, ter As Int32
        Dim nc As Coordinate


        x = game.Data.UnitObj(unr).X
        y = game.Data.UnitObj(unr).Y

        ' RuleVar(32) is used below as the road type index; a value of -1 makes road building
        ' unavailable.
        If game.Data.RuleVar(32) = -1 Then Return False

        For r = 1 To 6
            nc = HexNeighbour(x, y, r)

            If nc.onmap = True Then
                If game.Data.HexObj(nc.x, nc.y).Regime = game.Data.UnitObj(unr).Regime Then

                    ter = game.Data.HexObj(nc.x, nc.y).LandscapeType

                    If game.Data.LandscapeTypeObj(ter).CanBuildRoad = True Then
                        If MoveApCostPreview(unr, x, y, nc.x, nc.y, False, False, True, False, False, False, False, False, -1) <= GetLowestAp(unr, False) Then

                            ' Hexside arrays are indexed 0 to 5 while HexNeighbour directions run
                            ' 1 to 6, hence r - 1. A river without a bridge on that side requires
                            ' bridge cost; otherwise a road cost applies.
                            If game.Data.HexObj(x, y).RiverType(r - 1) > -1 And Not game.Data.HexObj(x, y).Bridge(r - 1) Then
                                ' Bridge EP cost is landscape RoadCostModifier x river
                                ' BridgeCostModifier x BridgeObj(0).EPCost. Example: 2 x 1.5 x 10
                                ' needs 30 EP from GetUnitEP.
                                If game.Data.LandscapeTypeObj(ter).RoadCostModifier * game.Data.RiverTypeObj(game.Data.HexObj(x, y).RiverType(r - 1)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost <= game.HandyFunctionsObj.GetUnitEP(unr) Then
                                    Return True
                                End If
                            Else

                                ' A hexside that already carries a road (and has no unbridged
                                ' river) does not count as a place to build.
                                If game.Data.HexObj(x, y).RoadType(r - 1) = -1 Then
                                    ' Road EP cost is the RuleVar(32) road type's EPCost times the
                                    ' landscape modifier. Example: EPCost 10, modifier 1.5 needs
                                    ' at least 15 EP.
                                    If game.Data.RoadTypeObj(CInt(game.Data.RuleVar(32))).EPCost * game.Data.LandscapeTypeObj(ter).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(unr) Then
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next r

        Return False

    End Function

    ''' <summary>
    ''' Tests whether the unit could intercept at target on behalf of a conflict with vsregime: it
    ''' must be hostile to vsregime, based on an airfield or a sea hex, have air subformations above
    ''' the intercept readiness stop, and reach target within its readiness-derived range.
    ''' </summary>
    Public Function CanUnitIntercept(ByVal unr As Int32, ByVal target As Coordinate, ByVal vsregime As Int32) As Boolean

        ' Stops at once when the intercept readiness threshold already meets or exceeds the unit's
        ' average air readiness.
        If game.Data.UnitObj(unr).SOInterceptRdnStop >= GetAverageAirRdn(unr, False) Then Return False
        Dim canintercept As Int32
        Dim enem, ingroup As Int32
        Dim sreg As Int32
        Dim rsf1 As Int32
        Dim x As Int32
        Dim y As Int32

        sreg = vsregime

        ingroup = 1
        x = game.Data.UnitObj(unr).X
        y = game.Data.UnitObj(unr).Y

        If x = -1 Then Return False

        ' ingroup stays 1 only for units of another regime whose relation to vsregime is not 1;
        ' own-regime units and regimes with relation 1 never intercept.
        If game.Data.UnitObj(unr).Regime = sreg Then ingroup = 0

        ' Units with PreDef set (above -1) are excluded.
        If game.Data.UnitObj(unr).PreDef > -1 Then Return False

        If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeRel(sreg) = 1 Then
            ingroup = 0
        End If

        If ingroup = 1 Then

            ' HasUnitAirSF with nonbackbench and testSOrdn counts only non-BackBench Theater-2
            ' types whose readiness exceeds SOInterceptRdnStop.
            If Me.HasUnitAirSF(unr, True, True, False) AndAlso (game.Data.HexObj(x, y).Location > -1 Or game.Data.LandscapeTypeObj(game.Data.HexObj(x, y).LandscapeType).IsSea = True) Then
                canintercept = 0

                If game.Data.HexObj(x, y).Location > -1 Then
                    If game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(x, y).Location).Type).IsAirfield = True Then
                        canintercept = 1
                    End If
                End If

                If game.Data.LandscapeTypeObj(game.Data.HexObj(x, y).LandscapeType).IsSea = True Then canintercept = 1

                ' On a sea target, if the first unit listed there belongs to a regime other than
                ' the interceptor's, interception is cancelled.
                If game.Data.LandscapeTypeObj(game.Data.HexObj(target.x, target.y).LandscapeType).IsSea = True Then
                    If game.Data.HexObj(target.x, target.y).UnitCounter > -1 Then
                        enem = game.Data.HexObj(target.x, target.y).UnitList(0)
                        If game.Data.UnitObj(enem).Regime <> game.Data.UnitObj(unr).Regime Then canintercept = 0
                    End If
                End If

                If canintercept = 1 Then

                    ' Range budget = lowest air readiness x RuleVar(147), truncated. Example:
                    ' readiness 80 and factor 0.5 give 40, so the target qualifies when its
                    ' TempValue is at most 40.
                    rsf1 = CInt(Int(GetLowestAirRdn(unr, True) * game.Data.RuleVar(147)))

                    If rsf1 > 0 Then
                        ' Fills game.EditObj.TempValue with movement costs from the unit's hex
                        ' limited by rsf1; the comparison on the next line depends on this call
                        ' running first.
                        MakeMovePrediction(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, False, False, True, False, True, CInt(rsf1), False, False, False, False, False, True, False, -1)
                        If rsf1 >= game.EditObj.TempValue(target.x, target.y) Then
                            ' Readiness is checked again after the prediction before confirming.
                            If game.HandyFunctionsObj.GetAverageAirRdn(unr, True) > game.Data.UnitObj(unr).SOInterceptRdnStop Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' True when the unit is hostile to vsregime (same filter as CanUnitIntercept), has no PreDef,
    ''' and any of its subformation types has AARange at least the hex distance to target.
    ''' </summary>
    Public Function CanUnitAA(ByVal unr As Int32, ByVal target As Coordinate, ByVal vsregime As Int32) As Boolean
        Dim r, sfnr2, sftyp2, ingroup As Int32
        Dim sreg As Int32

        sreg = vsregime

        ingroup = 1
        If game.Data.UnitObj(unr).Regime = sreg Then ingroup = 0


        If game.Data.UnitObj(unr).PreDef > -1 Then Return False

        If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeRel(sreg) = 1 Then
            ingroup = 0
        End If

        If ingroup = 1 Then
            If game.Data.UnitObj(unr).SFCount > -1 Then
                For r = 0 To game.Data.UnitObj(unr).SFCount
                    sfnr2 = game.Data.UnitObj(unr).SFList(r)
                    sftyp2 = game.Data.SFObj(sfnr2).Type

                    If game.Data.SFTypeObj(sftyp2).AARange >= Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, target.x, target.y) Then
                        Return True
                    End If
                Next
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reports whether the unit holds any Theater-2 subformation whose readiness exceeds a
    ''' threshold. Without testSOrdn the threshold is -1, so any readiness of 0 or more qualifies;
    ''' with it, Rdn must exceed StartIntercept (UseInitialSO) or SOInterceptRdnStop. nonbackbench
    ''' also skips types flagged BackBench.
    ''' </summary>
    Public Function HasUnitAirSF(ByVal unr As Int32, Optional ByVal nonbackbench As Boolean = False, _
                                 Optional ByVal testSOrdn As Boolean = False, Optional ByVal UseInitialSO As Boolean = False) As Boolean
        Dim r, sfnr, sftyp As Int32
        Dim retval As Int32
        Dim rdnstop As Int32

        retval = 0

        If game.Data.UnitObj(unr).SFCount > -1 Then

            For r = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(r)
                sftyp = game.Data.SFObj(sfnr).Type

                If testSOrdn = True Then
                    If UseInitialSO = True Then
                        rdnstop = game.Data.UnitObj(unr).StartIntercept
                    Else
                        rdnstop = game.Data.UnitObj(unr).SOInterceptRdnStop
                    End If
                Else
                    rdnstop = -1
                End If

                If nonbackbench = False Then
                    If game.Data.SFTypeObj(sftyp).Theater = 2 Then
                        If game.Data.SFObj(sfnr).Rdn > rdnstop Then retval = 1
                    End If
                Else
                    If game.Data.SFTypeObj(sftyp).Theater = 2 AndAlso Not game.Data.SFTypeObj(sftyp).BackBench Then
                        If game.Data.SFObj(sfnr).Rdn > rdnstop Then retval = 1
                    End If
                End If
            Next
        End If
        If retval > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' True only when the unit has at least one subformation and every one is Theater 0 with
    ''' CanDoParadrop; any other subformation, or an empty unit, sets retval and yields False.
    ''' </summary>
    Public Function HasUnitOnlyParaLandSF(ByVal unr As Int32) As Boolean

        Dim r, sfcounter, sftyp As Int32
        Dim retval, ok As Int32

        ok = 0
        retval = 0
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For r = 0 To game.Data.UnitObj(unr).SFCount

                sfcounter = game.Data.UnitObj(unr).SFList(r)
                sftyp = game.Data.SFObj(sfcounter).Type

                ok = 0
                If game.Data.SFTypeObj(sftyp).Theater = 0 Then
                    If game.Data.SFTypeObj(sftyp).CanDoParadrop = True Then
                        ok = 1
                    End If
                End If

                If ok = 0 Then
                    retval = 1
                End If

            Next
        Else
            retval = 1
        End If

        If retval = 0 Then Return True
        Return False

    End Function

    ''' <summary>
    ''' True when any subformation type has Theater 1; an empty unit returns False.
    ''' </summary>
    Public Function HasUnitNavySF(ByVal unr As Int32) As Boolean
        Dim r, sfnr, sftyp As Int32
        Dim retval As Int32

        retval = 0

        If game.Data.UnitObj(unr).SFCount > -1 Then

            For r = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(r)
                sftyp = game.Data.SFObj(sfnr).Type

                If game.Data.SFTypeObj(sftyp).Theater = 1 Then retval = 1
            Next

        End If
        If retval > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns the largest AARange among the unit's subformation types when it is 0 or more, else
    ''' -1. Example: ranges -1 and 3 return 3; no subformations return -1.
    ''' </summary>
    Public Function HasUnitAA(ByVal unr As Int32) As Int32
        Dim r, sfnr, sftyp, maxaa As Int32

        maxaa = -1

        If game.Data.UnitObj(unr).SFCount > -1 Then

            For r = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(r)
                sftyp = game.Data.SFObj(sfnr).Type
                If game.Data.SFTypeObj(sftyp).AARange > maxaa Then maxaa = game.Data.SFTypeObj(sftyp).AARange
                ' A type with AIRoleScore(12) above 0 lifts a still-unset result from -1 to 0, so
                ' such a unit reports 0 even without a positive AARange.
                If game.Data.SFTypeObj(sftyp).AIRoleScore(12) > 0 And maxaa = -1 Then maxaa = 0
            Next
        End If

        If maxaa >= 0 Then
            Return maxaa
        End If

        Return -1
    End Function

    ''' <summary>
    ''' True when any subformation type has Theater 0; an empty unit returns False.
    ''' </summary>
    Public Function HasUnitlandSF(ByVal unr As Int32) As Boolean
        Dim r, sfnr, sftyp As Int32
        Dim retval As Int32

        retval = 0

        If game.Data.UnitObj(unr).SFCount > -1 Then

            For r = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(r)
                sftyp = game.Data.SFObj(sfnr).Type

                If game.Data.SFTypeObj(sftyp).Theater = 0 Then retval = 1
            Next
        End If
        If retval > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Artillery attack is allowed only on the unit's own turn, at a distance from 1 up to the
    ''' largest Theater-0 ArtRange, with at least 10 AP from GetLowestlandartAp for that distance.
    ''' </summary>
    Public Function CanDoArtAttack(ByVal unr As Int32, ByVal target As Coordinate) As Boolean
        Dim dist As Int32

        If game.Data.UnitObj(unr).Regime = game.Data.Turn Then

            dist = game.HandyFunctionsObj.Distance(target.x, target.y, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y)

            If dist > 0 AndAlso dist <= Me.GetMaxArtRange(unr, 0) Then
                Dim TotalAP As Int32 = game.HandyFunctionsObj.GetLowestlandartAp(unr, dist)

                If TotalAP >= 10 Then
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Sea-based artillery uses the largest Theater-1 ArtRange, GetLowestseaartAp and the same 10
    ''' AP minimum, and the target hex must not be sea.
    ''' </summary>
    Public Function CanDoSeaArtAttack(ByVal unr As Int32, ByVal target As Coordinate) As Boolean
        Dim dist As Int32

        If game.Data.UnitObj(unr).Regime = game.Data.Turn Then

            dist = game.HandyFunctionsObj.Distance(target.x, target.y, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y)

            If dist > 0 AndAlso dist <= Me.GetMaxArtRange(unr, 1) AndAlso Not game.Data.LandscapeTypeObj(game.Data.HexObj(target.x, target.y).LandscapeType).IsSea Then
                Dim TotalAP As Int32 = game.HandyFunctionsObj.GetLowestseaartAp(unr, dist)

                If TotalAP >= 10 Then
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' A unit with Theater-1 subformations may attack on its own turn a target within distance 1
    ''' when MoveApCostPreview to it fits within its lowest AP.
    ''' </summary>
    Public Function CanDoSeaAttack(ByVal unr As Int32, ByVal target As Coordinate) As Boolean

        If game.Data.UnitObj(unr).Regime = game.Data.Turn Then
            If game.HandyFunctionsObj.HasUnitNavySF(unr) = True Then

                If game.HandyFunctionsObj.Distance(target.x, target.y, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y) > 1 Then Return False

                Dim ap As Int32 = game.HandyFunctionsObj.MoveApCostPreview(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, target.x, target.y, True, False, False, False, False, False, False, False, -1)

                If ap <= game.HandyFunctionsObj.GetLowestAp(unr, False) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Land attack requires the unit's own turn, no Theater-2 or Theater-1 subformations, a target
    ''' within distance 1, an affordable step cost, and absolute power points of at least
    ''' RuleVar(307).
    ''' </summary>
    Public Function CanDoLandAttack(ByVal unr As Int32, ByVal target As Coordinate) As Boolean

        If game.Data.UnitObj(unr).Regime = game.Data.Turn Then
            If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = False Then
                If game.HandyFunctionsObj.HasUnitNavySF(unr) = False Then

                    If game.HandyFunctionsObj.Distance(target.x, target.y, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y) > 1 Then Return False

                    Dim ap As Int32 = game.HandyFunctionsObj.MoveApCostPreview(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, target.x, target.y, True, False, False, False, False, False, False, False, -1)

                    If ap <= game.HandyFunctionsObj.GetLowestAp(unr, False) Then

                        If game.Data.RuleVar(307) <= game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True) Then

                            Return True
                        End If
                    End If
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Sums GetUnitStackPts over every unit in game.EditObj.TempUnitList; an empty list gives 0.
    ''' </summary>
    Public Function CurrentAttackStack() As Int32
        Dim r, attsum, unr As Int32

        If game.EditObj.TempUnitList.counter > -1 Then
            For r = 0 To game.EditObj.TempUnitList.counter
                unr = game.EditObj.TempUnitList.unr(r)
                attsum = attsum + GetUnitStackPts(unr)
            Next
        End If

        Return attsum

    End Function

    ''' <summary>
    ''' Computes the allowed attack stack from how many distinct hexsides of the target the
    ''' attackers in TempUnitList come from.
    ''' </summary>
    Public Function maxAttackStack() As Int32
        Dim MaxStack As Int32
        Dim r, unr, sa As Int32
        Dim ps(5) As Int32

        'count the attacking units per hexside of the target
        If game.EditObj.TempUnitList.counter > -1 Then
            For r = 0 To game.EditObj.TempUnitList.counter
                unr = game.EditObj.TempUnitList.unr(r)

                ' HexFacing from the target to the attacker yields 1 to 6 for a side; values of 0
                ' or less are not counted, and 1 to 6 map to ps(0) to ps(5).
                sa = HexFacing(game.EditObj.TargetX, game.EditObj.TargetY, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y)
                If sa > 0 Then
                    sa = sa - 1
                    ps(sa) = ps(sa) + 1
                End If

            Next
        End If

        ' Each hexside with at least one attacker adds RuleVar(31); with none the allowance is one
        ' RuleVar(31), and the result is never below RuleVar(30). Example: two sides, RuleVar(31)
        ' 10, RuleVar(30) 15 give 20; one side gives 10, raised to 15.
        For r = 0 To 5
            If ps(r) > 0 Then

                MaxStack = CInt(MaxStack + game.Data.RuleVar(31))
            End If
        Next

        If MaxStack = 0 Then MaxStack = CInt(game.Data.RuleVar(31))

        If MaxStack < game.Data.RuleVar(30) Then MaxStack = CInt(game.Data.RuleVar(30))

        Return MaxStack
    End Function

    ''' <summary>
    ''' Air strike needs the unit's own turn and Theater-2 subformations; on land it must sit on an
    ''' airfield or carry its air weight, then the target's predicted cost must fit within the
    ''' lowest air AP.
    ''' </summary>
    Public Function CanDoAirStrike(ByVal unr As Int32, ByVal target As Coordinate) As Boolean

        If game.Data.UnitObj(unr).Regime = game.Data.Turn Then
            If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = True Then

                If game.Data.LandscapeTypeObj(game.Data.HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType).IsSea = False Then

                    ' Air weight is GetUnitNonSeaWeight with True minus with False; the
                    ' non-short-circuit Or evaluates both sides every time.
                    If game.HandyFunctionsObj.IsHexAirfield(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y) _
                        Or (GetAirCarryCapPts(unr) >= (game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, True) - game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, False))) Then
                        MakeMovePrediction(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, False, False, True, False, True, 0, False, False, False, False, False, False, False, -1)
                        If game.EditObj.TempValue(target.x, target.y) <= game.HandyFunctionsObj.GetLowestAirAp(unr) Then
                            Return True
                        End If
                    Else
                        Return False
                    End If
                Else
                    ' On a sea hex no airfield or carry check is made; only the predicted cost to
                    ' the target is compared.
                    MakeMovePrediction(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, False, False, True, False, True, 0, False, False, False, False, False, False, False, -1)
                    If game.EditObj.TempValue(target.x, target.y) <= game.HandyFunctionsObj.GetLowestAirAp(unr) Then
                        Return True
                    End If
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns the largest ArtRange among subformation types of the given theater, or 0 when none
    ''' match or the unit is empty; the value is returned as Object.
    ''' </summary>
    Public Function GetMaxArtRange(ByVal unr As Int32, ByVal temptheater As Int32) As Object
        If game.Data.UnitObj(unr).SFCount > -1 Then

            Dim range As Int32 = 0
            For n As Int32 = 0 To game.Data.UnitObj(unr).SFCount
                Dim sftyp As Int32 = game.Data.SFObj(game.Data.UnitObj(unr).SFList(n)).Type

                If game.Data.SFTypeObj(sftyp).Theater = temptheater AndAlso game.Data.SFTypeObj(sftyp).ArtRange > range Then
                    range = game.Data.SFTypeObj(sftyp).ArtRange
                End If
            Next

            Return range
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Sea hexes count directly; land hexes count only when their location type is a port.
    ''' </summary>
    Public Function IsHexHarbourOrSea(ByVal x As Int32, ByVal y As Int32) As Boolean
        Dim ter, loc, loctyp As Int32

        ter = game.Data.HexObj(x, y).LandscapeType

        If game.Data.LandscapeTypeObj(ter).IsSea = True Then Return True

        loc = game.Data.HexObj(x, y).Location
        If loc > -1 Then
            loctyp = game.Data.LocObj(loc).Type
            If game.Data.LocTypeObj(loctyp).IsPort = True Then Return True
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sea hexes are never airfields; a land hex counts when its location type has IsAirfield.
    ''' </summary>
    Public Function IsHexAirfield(ByVal x As Int32, ByVal y As Int32) As Boolean
        Dim ter, loc, loctyp As Int32

        ter = game.Data.HexObj(x, y).LandscapeType

        If game.Data.LandscapeTypeObj(ter).IsSea = True Then Return False

        loc = game.Data.HexObj(x, y).Location
        If loc > -1 Then
            loctyp = game.Data.LocObj(loc).Type
            If game.Data.LocTypeObj(loctyp).IsAirfield = True Then Return True
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Unlike IsHexHarbourOrSea, a sea hex returns False; only a land hex with a port location
    ''' counts.
    ''' </summary>
    Public Function IsHexPort(ByVal x As Int32, ByVal y As Int32) As Boolean
        Dim ter, loc, loctyp As Int32

        ter = game.Data.HexObj(x, y).LandscapeType

        If game.Data.LandscapeTypeObj(ter).IsSea = True Then Return False

        loc = game.Data.HexObj(x, y).Location
        If loc > -1 Then
            loctyp = game.Data.LocObj(loc).Type
            If game.Data.LocTypeObj(loctyp).IsPort = True Then Return True
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Checks whether hex (x, y) may be appended to the road path tlist built from the HQ:
    ''' buildable landscape, TempValue from the HQ's prediction not above 9998, not already in the
    ''' path, and adjacent to the path's last hex.
    ''' </summary>
    Public Function CanAddRoadToHex(ByVal x As Int32, ByVal y As Int32, ByVal hq As Int32, ByVal tlist As CoordList) As Boolean
        Dim ter, r As Int32

        ter = game.Data.HexObj(x, y).LandscapeType
        If game.Data.LandscapeTypeObj(ter).CanBuildRoad = False Then Return False
        ' The prediction is recomputed on every call from the HQ's hex with RuleVar(0) and
        ' RuleVar(3), overwriting game.EditObj.TempValue.
        MakeMovePrediction2(game.Data.UnitObj(hq).Regime, CInt(game.Data.RuleVar(0)), 0, _
                            CInt(game.Data.RuleVar(3)), game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, True, True, False, True, _
                            False, False, False, False, False, False, False, 0)
        If game.EditObj.TempValue(x, y) > 9998 Then Return False

        If tlist.counter = -1 Then Return True

        For r = 0 To tlist.counter
            If tlist.coord(r).x = x And tlist.coord(r).y = y Then Return False
        Next

        ' Example: path ending at a hex one step from (x, y) accepts it; a hex two steps away is
        ' rejected, keeping the road contiguous.
        If Distance(tlist.coord(tlist.counter).x, tlist.coord(tlist.counter).y, x, y) > 1 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' facing -1 checks only the HQ prediction; facing 0 to 5 also requires an unbridged river on
    ''' that side, an on-map neighbour (direction facing + 1) of the same regime, and no APPenalty
    ''' on either hex.
    ''' </summary>
    Public Function CanConstructBridge(ByVal hq As Int32, ByVal x As Int32, ByVal y As Int32, ByVal facing As Int32) As Boolean

        MakeMovePrediction2(game.Data.UnitObj(hq).Regime, CInt(game.Data.RuleVar(0)), 0, _
                            CInt(game.Data.RuleVar(3)), game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, True, True, False, True, _
                            False, False, False, False, False, False, False, 0)
        If game.EditObj.TempValue(x, y) > 9998 Then Return False

        If facing <> -1 AndAlso game.Data.HexObj(x, y).Bridge(facing) = True Then Return False
        If facing <> -1 AndAlso game.Data.HexObj(x, y).RiverType(facing) = -1 Then Return False

        If facing <> -1 Then
            Dim nc As Coordinate = HexNeighbour(x, y, facing + 1)
            If nc.onmap = False Then Return False
            If game.Data.HexObj(x, y).Regime <> game.Data.HexObj(nc.x, nc.y).Regime Then Return False
            If game.Data.HexObj(nc.x, nc.y).APPenalty > 0 Then Return False

            If game.Data.HexObj(x, y).APPenalty > 0 Then Return False
        End If


        Return True
    End Function

    ''' <summary>
    ''' facing must be 0 to 5 since it indexes Bridge directly; a bridge must already exist there
    ''' and the hex must pass the HQ prediction check.
    ''' </summary>
    Public Function CanBlowBridge(ByVal hq As Int32, ByVal x As Int32, ByVal y As Int32, ByVal facing As Int32) As Boolean
        MakeMovePrediction2(game.Data.UnitObj(hq).Regime, CInt(game.Data.RuleVar(0)), 0, _
                            CInt(game.Data.RuleVar(3)), game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, True, True, False, True, _
                            False, False, False, False, False, False, False, 0)
        If game.EditObj.TempValue(x, y) > 9998 Then Return False

        If game.Data.HexObj(x, y).Bridge(facing) = False Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Checks whether location type loctype may be built at (x, y) for regime regnr. potentialy
    ''' True skips the supply, PP and EP cost checks, which is how CanUnitBuild asks about
    ''' possibility only.
    ''' </summary>
    Public Function CanConstructLoc(ByVal loctype As Int32, ByVal x As Int32, ByVal y As Int32, ByVal regnr As Int32, _
                                     ByVal unr As Int32, Optional ByVal potentialy As Boolean = False) As Boolean
        Dim r, v, w, dist, groupnr As Int32

        If game.Data.LocTypeObj(loctype).Buildable = False Then Return False

        If game.Data.HexObj(x, y).Location > -1 Then Return False
        If game.Data.LocTypeObj(loctype).Buildable = False Then Return False
        If game.Data.LocTypeObj(loctype).PeopleGroup(game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup) = False Then Return False

        ' Scans every hex of the map, bounds inclusive, for existing locations; MinDistance is
        ' looked up by the existing location's group and -1 there means no limit. Example:
        ' MinDistance 3 and an existing location at distance 2 rejects the site.
        For v = 0 To game.Data.MapWidth
            For w = 0 To game.Data.MapHeight
                r = game.Data.HexObj(v, w).Location
                If r > -1 Then
                    groupnr = game.Data.LocTypeObj(game.Data.LocObj(r).Type).LocTypeGroup
                    dist = Distance(x, y, v, w)
                    'check the distance to closest neighbour
                    If game.Data.LocTypeObj(loctype).MinDistance(groupnr) > -1 Then
                        If game.Data.LocTypeObj(loctype).MinDistance(groupnr) > dist Then Return False
                    End If
                End If
            Next
        Next

        'check the landscape it is on
        If game.Data.LocTypeObj(loctype).BuildgroundType(game.Data.LandscapeTypeObj(game.Data.HexObj(x, y).LandscapeType).BuildGround) = False Then
            Return False
        End If

        If potentialy = False Then
            'check the supplycost
            If game.HandyFunctionsObj.HQSupply(unr) < (game.Data.LocTypeObj(loctype).SupplyCost / game.Data.RuleVar(77)) Then
                Return False
            End If

            ' PP cost is checked against the regime whose turn it is (game.Data.Turn), not regnr.
            If game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.LocTypeObj(loctype).PPCost Then
                Return False
            End If

            'check the epcost
            If game.HandyFunctionsObj.GetUnitEP(unr) < game.Data.LocTypeObj(loctype).EPCost Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Counts runs of consecutive history entries sharing a StepNr, returning -1 when there is no
    ''' history. Example: StepNrs 1,1,2,2,2,3 give 3; 1,2,1 also give 3, since only changes between
    ''' neighbours are counted.
    ''' </summary>
    Public Function GetRegimeHistoryTotSteps(ByVal regnr As Int32) As Int32
        Dim r, n, groupnr As Int32
        If game.Data.RegimeObj(regnr).HistoryStepCounter = -1 Then Return -1

        groupnr = -1
        For r = 0 To game.Data.RegimeObj(regnr).HistoryStepCounter
            Dim hs As HistoryStepClass = game.Data.RegimeObj(regnr).HistoryStep(r)
            If groupnr <> hs.StepNr Then
                groupnr = hs.StepNr
                n = n + 1
            End If
            hs = Nothing
        Next
        Return n
    End Function

    ''' <summary>
    ''' Rolls cargo loss for a unit: on sea, overloaded cargo may be lost per passenger and for the
    ''' unit itself; then, on sea or a non-airfield location, excess aircraft may be lost.
    ''' Passengers reported lost are added to UL; the return is the last loss result.
    ''' </summary>
    Public Function CheckCargoLoss(ByVal unr As Int32, ByRef UL As UnitList, ByVal Attacker As Int32, ByVal Defender As Int32) As Int32
        Dim a, b, c As Int32
        Dim lostunr As Int32
        Dim prob As Single
        Dim ter As Int32
        Dim ter2 As Int32
        Dim AirCrash As Int32

        Dim sx As Int32 = game.Data.UnitObj(unr).X
        Dim sy As Int32 = game.Data.UnitObj(unr).Y
        Dim lostcargo As Int32 = 0
        'Ship and some land units on it

        ter = game.Data.HexObj(sx, sy).LandscapeType
        If game.Data.LandscapeTypeObj(ter).IsSea = True Then

            a = CInt(GetUnitCarryCap(unr, 1, False))
            b = GetUnitNonSeaWeight(unr, False)
            c = GetUnitExcessWeight(unr)
            AirCrash = b + c
            ' Loss chance = 1 - capacity / load. Example: capacity 60 against weight plus excess
            ' 80 gives 0.25.
            If AirCrash > a Then
                prob = CSng(1 - a / AirCrash)


                If game.Data.UnitObj(unr).PassengerCounter > -1 Then

                    For n As Int32 = 0 To game.Data.UnitObj(unr).PassengerCounter
                        lostunr = game.Data.UnitObj(unr).PassengerList(n)
                        a = DoLoseCargo(lostunr, prob, Attacker, Defender)
                        ' DoLoseCargo returning 1 marks the passenger as lost and adds it to UL
                        ' with -1 as second argument.
                        If a = 1 Then UL.add(lostunr, -1)
                    Next
                End If
                lostcargo = DoLoseCargo(unr, prob, Attacker, Defender)
            End If
        End If

        'check for crashing aircraft
        If game.Data.LandscapeTypeObj(ter).IsSea = True Then ter2 = 1
        ' A land hex with no location leaves ter2 at 0, so no aircraft check happens there; an
        ' airfield location also skips it.
        If game.Data.HexObj(sx, sy).Location > -1 Then
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(sx, sy).Location).Type).IsAirfield = False Then ter2 = 1
        End If

        If ter2 = 1 Then
            ' The aircraft check runs only when the cargo roll above lost nothing; with capacity
            ' 30 and air weight 40 the chance is 1 - 30/40 = 0.25.
            If lostcargo = 0 Then
                'any aircraft that are not based on a ship must check to see if they land
                a = GetAirCarryCapPts(unr)
                b = GetUnitNonSeaWeight(unr, True) - GetUnitNonSeaWeight(unr, False)
                c = b
                If c > a Then
                    prob = CSng(1 - a / c)
                    lostcargo = DoLoseCargoAircraft(unr, prob, Attacker, Defender)
                End If
            End If
        End If


        Return lostcargo
    End Function

End Class
