' Helpers for a hex-map game that read the shared game.Data tables and write per-hex scratch
' arrays on game.EditObj for map highlights and move orders. HexNeighbour underlies all the
' geometry here. The retreat finders, facing lookup, bridge and infrastructure highlights, loading
' check and movement search all walk the six facings through it, so its parity and map-wrap rules
' apply everywhere. Unit averages are weighted over the unit's subformations by quantity times
' type power points. MakeMovePrediction and both highlight routines reallocate
' game.EditObj.TempValue, which discards earlier contents; there, 9999 marks a hex as unreachable
' or unselectable.
Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Returns the entrenchment of a unit's subformations, averaged with each subformation weighted
    ''' by Qty times its type's PowerPts. SFCount is the last index of SFList, so -1 means the unit
    ''' has no subformations and the result is 0. For example, Qty 2 × PowerPts 5 at entrench 40
    ''' plus Qty 1 × PowerPts 10 at entrench 100 gives (400 + 1000) / 20 = 70.
    ''' </summary>
    Function GetAverageEntrench(ByVal unr As Integer) As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            Dim totalEntPts, totalsfPts, i2, t As Integer
            For i2 = 0 To game.Data.UnitObj(unr).SFCount
                t = game.Data.UnitObj(unr).SFList(i2)
                totalEntPts = totalEntPts + game.Data.SFObj(t).Qty * game.Data.SFTypeObj(game.Data.SFObj(t).Type).PowerPts * game.Data.SFObj(t).CurrentEntrench
                totalsfPts = totalsfPts + game.Data.SFObj(t).Qty * game.Data.SFTypeObj(game.Data.SFObj(t).Type).PowerPts
            Next i2
            ' If every weight is zero, the numerator is zero too, so setting the divisor to 1
            ' returns 0 instead of dividing by zero.
            If totalsfPts = 0 Then totalsfPts = 1
            ' Int floors the quotient, so a fractional average such as 69.9 becomes 69.
            Return Int(totalEntPts / totalsfPts)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' This uses the same weighting as GetAverageEntrench, applied to Xp. Each subformation counts
    ''' Qty × PowerPts, so large or powerful ones pull the average toward their experience.
    ''' </summary>
    Function GetAverageXp(ByVal unr As Integer) As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            Dim totalxpPts, totalsfPts, i2, t As Integer
            For i2 = 0 To game.Data.UnitObj(unr).SFCount
                t = game.Data.UnitObj(unr).SFList(i2)
                totalxpPts = totalxpPts + game.Data.SFObj(t).Qty * game.Data.SFTypeObj(game.Data.SFObj(t).Type).PowerPts * game.Data.SFObj(t).Xp
                totalsfPts = totalsfPts + game.Data.SFObj(t).Qty * game.Data.SFTypeObj(game.Data.SFObj(t).Type).PowerPts
            Next i2
            ' A zero total weight implies a zero numerator, so the result is 0 rather than a
            ' division error.
            If totalsfPts = 0 Then totalsfPts = 1
            Return Int(totalxpPts / totalsfPts)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Returns the unit's Supply as a floored percentage of what its subformations need to carry,
    ''' which is Qty × SupplyCarry summed per type. For example, supply 150 against a need of 200
    ''' gives 75. The result can exceed 100 when the unit holds more than it needs.
    ''' </summary>
    Function GetStackPercent(ByVal unr As Integer) As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            Dim needscarry, i, t, i2, suppscarried As Integer
            For i = 0 To game.Data.UnitObj(unr).SFCount
                t = game.Data.UnitObj(unr).SFList(i)
                i2 = game.Data.SFObj(t).Type
                needscarry = needscarry + game.Data.SFObj(t).Qty * game.Data.SFTypeObj(i2).SupplyCarry
            Next i

            suppscarried = game.Data.UnitObj(unr).Supply
            ' A unit with nothing to carry, or with no supply, reports 0. This also prevents
            ' division by zero.
            If suppscarried = 0 Or needscarry = 0 Then
                Return 0
            Else
                Return Int(suppscarried / needscarry * 100)
            End If
        Else
            Return 0
        End If


    End Function

    ''' <summary>
    ''' Picks an adjacent hex for a land unit to retreat into and returns a Coordinate with onmap
    ''' False when none qualifies. A facing is eligible only if the hex is owned by the unit's
    ''' regime and not blocked. The choice is the lowest score, which is the move AP cost plus a
    ''' -10000 bonus for facings opposite the marked neighbour directions.
    ''' </summary>
    Function FindLandRetreat(ByVal unr As Integer, ByVal coord As Coordinate, ByVal neighbour As Neighbours) As Coordinate


        Dim Face(6) As Integer
        Dim Tot2(6) As Integer
        Dim i, lowestval As Integer
        Dim Blocked(6) As Integer
        Dim Answer As Coordinate


        Dim ParentHexFacing As Integer
        Dim TempFace As Integer
        ParentHexFacing = game.Data.HexObj(coord.x, coord.y).Regime
        Answer = New Coordinate
        Answer.onmap = False

        For i = 1 To 6

            Dim TempCoord As Coordinate = HexNeighbour(coord.x, coord.y, i)
            If TempCoord.onmap Then
                ' Face marks friendly-owned neighbours. A retreat only ever goes into the unit's
                ' own territory.
                If (game.Data.HexObj(TempCoord.x, TempCoord.y).Regime = game.Data.UnitObj(unr).Regime) Then Face(i) = 1
            End If
        Next i

        'Defensive Fire Zone of Control
        If Not IsNothing(neighbour) Then
            For i = 1 To 6
                ' neighbour.data is zero-based per facing. A 1 at index i-1 marks facing i, and
                ' the retreat is pushed the opposite way. For example, facing 1 maps to 4, and
                ' facing 5 gives 8, which wraps to 2.
                If neighbour.data(i - 1) = 1 Then
                    TempFace = i + 3
                    If TempFace > 6 Then TempFace = TempFace - 6
                    ' -10000 outweighs any unblocked AP cost, since those are at most 999. An
                    ' opposite facing therefore wins whenever it is eligible.
                    Tot2(TempFace) = -10000

                End If
            Next i
        End If

        For i = 1 To 6
            Dim TempCoord As Coordinate = HexNeighbour(coord.x, coord.y, i)
            If TempCoord.onmap Then
                ' Cost of moving from the current hex into this neighbour. The same preview is
                ' used by movement prediction, so a retreat follows normal movement costs.
                Dim APCost As Integer = MoveApCostPreview(unr, coord.x, coord.y, TempCoord.x, TempCoord.y, False, False, False, False, False, False, False, False, -1)
                Tot2(i) = Tot2(i) + APCost
                ' Costs above 999 are treated as impassable.
                If APCost > 999 Then
                    Blocked(i) = 1
                End If
                ' UnitCounter is a last index, so more than 14 means at least 16 units. Such a hex
                ' is closed to retreat if it is unowned or friendly.
                If game.Data.HexObj(TempCoord.x, TempCoord.y).UnitCounter > 14 AndAlso (game.Data.HexObj(TempCoord.x, TempCoord.y).Regime = -1 Or _
                        game.Data.HexObj(TempCoord.x, TempCoord.y).Regime = game.Data.UnitObj(unr).Regime) Then Blocked(i) = 1
            End If
        Next i

        lowestval = 99999
        Dim Found As Integer = 0
        For i = 1 To 6
            If Face(i) > 0 And Blocked(i) < 1 Then
                ' The strict comparison keeps the lowest-numbered facing on ties.
                If lowestval > Tot2(i) Then
                    lowestval = Tot2(i)
                    Found = i
                End If
            End If
        Next i
        If Found > 0 Then
            Dim TempCoord As Coordinate = HexNeighbour(coord.x, coord.y, Found)
            Answer = TempCoord
            Return Answer
        End If
        ' Found stays 0 when nothing qualifies, and the caller receives the onmap False
        ' coordinate.
        Return Answer
    End Function

    ''' <summary>
    ''' Sea counterpart of FindLandRetreat. It considers only sea neighbours without hostile units
    ''' and ignores AP cost. With no marked directions every score is 0, so the first eligible
    ''' facing wins. When directions are marked, their opposites win through the same -10000 bonus.
    ''' </summary>
    Function FindSeaRetreat(ByVal unr As Integer, ByVal coord As Coordinate, ByVal neighbour As Neighbours) As Coordinate

        Dim i, lowestval As Integer
        Dim ParentHexFacing As Integer
        Dim Tot2(6) As Integer
        Dim Face(6) As Integer
        Dim Blocked(6) As Integer
        Dim TempFace As Integer
        Dim Answer As Coordinate
        ParentHexFacing = game.Data.HexObj(coord.x, coord.y).Regime
        Answer = New Coordinate
        Answer.onmap = False
        For i = 1 To 6

            Dim TempCoord As Coordinate = HexNeighbour(coord.x, coord.y, i)
            If TempCoord.onmap Then
                If (game.Data.LandscapeTypeObj(game.Data.HexObj(TempCoord.x, TempCoord.y).LandscapeType).IsSea) Then
                    ' alsoinvisible is True, so hostile units exclude a hex whether or not this
                    ' regime can see them.
                    If Not VisibleEnemyUnitsInHex(TempCoord.x, TempCoord.y, game.Data.UnitObj(unr).Regime, True) Then
                        Face(i) = 1
                    End If
                    ' This check runs after the enemy test and can clear a Face that was just set,
                    ' so overcrowded unowned or friendly sea hexes are never chosen.
                    If game.Data.HexObj(TempCoord.x, TempCoord.y).UnitCounter > 14 AndAlso (game.Data.HexObj(TempCoord.x, TempCoord.y).Regime = -1 Or _
                            game.Data.HexObj(TempCoord.x, TempCoord.y).Regime = game.Data.UnitObj(unr).Regime) Then Face(i) = 0
                End If
            End If
        Next i

        If Not IsNothing(neighbour) Then
            For i = 1 To 6
                If neighbour.data(i - 1) = 1 Then
                    ' This maps each marked facing to its opposite, wrapping past 6 as in the land
                    ' version.
                    TempFace = i + 3
                    If TempFace > 6 Then TempFace = TempFace - 6
                    Tot2(TempFace) = -10000

                End If
            Next i
        End If

        Dim Found As Integer = 0
        lowestval = 99999
        For i = 1 To 6
            If Face(i) > 0 Then
                If lowestval > Tot2(i) Then
                    lowestval = Tot2(i)
                    Found = i
                End If
            End If
        Next i
        If Found > 0 Then
            Dim TempCoord As Coordinate = HexNeighbour(coord.x, coord.y, Found)
            Answer = TempCoord
            Return Answer
        End If
        Return Answer
    End Function

    ''' <summary>
    ''' Returns the hex adjacent to (cx, cy) in facing 1 to 6, clockwise from 1 = north, using
    ''' offset columns. The base offsets below are for odd columns. For even cx, facings 2, 3, 5 and
    ''' 6 are shifted one row up. For example, facing 2 from (4,7) gives (5,6), while from (5,7) it
    ''' gives (6,7). A facing outside 1 to 6 leaves tx and ty at 0 before the parity shift.
    ''' </summary>
    Function HexNeighbour(ByVal cx As Integer, ByVal cy As Integer, ByVal tfacing As Integer) As Coordinate

        Dim tx, ty As Integer
        Dim Answer As Coordinate = New Coordinate
        If tfacing = 1 Then
            tx = cx
            ty = cy - 1
        End If
        If tfacing = 2 Then
            tx = cx + 1
            ty = cy
        End If
        If tfacing = 3 Then
            tx = cx + 1
            ty = cy + 1
        End If
        If tfacing = 4 Then
            tx = cx
            ty = cy + 1
        End If
        If tfacing = 5 Then
            tx = cx - 1
            ty = cy + 1
        End If
        If tfacing = 6 Then
            tx = cx - 1
            ty = cy
        End If

        ' With MapLoop the map wraps horizontally. MapWidth is the highest valid x, so stepping
        ' past either edge lands on the opposite edge column.
        If game.Data.MapLoop Then
            If tx > game.Data.MapWidth Then tx = 0
            If tx < 0 Then tx = game.Data.MapWidth
        End If

        ' Adding 10 keeps the Mod result non-negative for small negative cx, so parity is tested
        ' on the origin column. Facings 1 and 4 are vertical and never shift.
        If ((cx + 10) Mod 2 = 0) And Not (tfacing = 1 Or tfacing = 4) Then ty = ty - 1

        ' Coordinates run from 0 to MapWidth and from 0 to MapHeight inclusive. An off-map result
        ' has onmap False and x and y left at their defaults.
        If tx < 0 Or ty < 0 Or tx > game.Data.MapWidth Or ty > game.Data.MapHeight Then
            Answer.onmap = False
        Else
            Answer.onmap = True
            Answer.x = tx
            Answer.y = ty
        End If

        Return Answer

    End Function

    ''' <summary>
    ''' Counts hex steps between two hexes by walking greedily from (x1, y1). Each step moves one
    ''' column toward x2 when needed, and the row changes only where the column parity allows it,
    ''' matching HexNeighbour. If no path is found within 500 steps, it returns 501.
    ''' </summary>
    Function Distance(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer

        If x1 = x2 And y1 = y2 Then
            Return 0
        End If

        If game.Data.MapLoop Then
            ' On a looping map, if the horizontal gap is more than half the width plus one, the
            ' smaller x is moved one full map width to the right so the walk crosses the seam. For
            ' example, with MapWidth 99, x 2 and x 97 become 102 and 97, which are 5 columns
            ' apart.
            If Math.Abs(x2 - x1) > Int(game.Data.MapWidth / 2) + 1 Then
                If x1 < x2 Then
                    x1 = x1 + game.Data.MapWidth + 1
                Else
                    x2 = x2 + game.Data.MapWidth + 1
                End If
            End If
        End If


        Dim Count, y, tx, ty As Long
        tx = x1
        ty = y1
        Count = 1

        Do While Count <= 500
            y = 0
            If x2 > tx Then
                y = 1
                tx = tx + 1
            End If
            If tx > x2 Then
                y = 1
                tx = tx - 1
            End If
            ' The parity is tested on the column just entered. Entering an even column with a
            ' sideways step can also go one row down, but not up. Entering an odd column with a
            ' sideways step can go up, but not down. Pure vertical steps go either way. For
            ' example, (0,0) to (2,0) takes 2 steps and (0,0) to (0,3) takes 3.
            If tx Mod 2 = 0 Then
                If y2 > ty Then
                    ty = ty + 1
                End If
                If ty > y2 And y = 0 Then
                    ty = ty - 1
                End If
            Else
                If y2 > ty And y = 0 Then
                    ty = ty + 1
                End If
                If ty > y2 Then
                    ty = ty - 1
                End If
            End If
            ' Count then equals the number of steps taken, because it starts at 1 and is
            ' incremented only after a step that misses the target.
            If ty = y2 And tx = x2 Then
                Exit Do
            End If
            Count = Count + 1
        Loop

        Return Count

    End Function

    ''' <summary>
    ''' Returns the facing (1 to 6) from (ox, oy) whose neighbour is (dx, dy), or -1 if they are not
    ''' adjacent. It relies on HexNeighbour, so it follows the map wrap. If two facings match, the
    ''' higher one is returned.
    ''' </summary>
    Function HexFacing(ByVal ox As Integer, ByVal oy As Integer, ByVal dx As Integer, ByVal dy As Integer) As Integer

        Dim i As Integer
        Dim tempcoord As Coordinate
        Dim Answer As Integer = -1

        For i = 1 To 6
            tempcoord = HexNeighbour(ox, oy, i)
            If tempcoord.onmap Then
                If tempcoord.x = dx And tempcoord.y = dy Then
                    Answer = i
                End If
            End If
        Next i

        Return Answer
    End Function

    ''' <summary>
    ''' Returns True if the hex holds at least one unit that regime regnr should count as foreign.
    ''' Its own units never count. Hostile units count when CanWeSeeUnit is positive for regnr, or
    ''' always when alsoinvisible is set. Non-hostile foreign units count only when testingforattack
    ''' is False, and then only when visible (alsoinvisible False) or when both alsoinvisible and
    ''' alwaysshowotherregime are set.
    ''' </summary>
    Function VisibleEnemyUnitsInHex(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, Optional ByVal alsoinvisible As Boolean = False, Optional ByVal alwaysshowotherregime As Boolean = False, Optional ByVal testingforattack As Boolean = False) As Boolean

        Dim ecounter, i, t As Integer
        ecounter = 0

        ' UnitCounter is the last index of UnitList; -1 means an empty hex.
        If game.Data.HexObj(x, y).UnitCounter > -1 Then
            For i = 0 To game.Data.HexObj(x, y).UnitCounter
                t = game.Data.HexObj(x, y).UnitList(i)
                If game.Data.UnitObj(t).Regime <> regnr Then
                    If IsHostile(regnr, game.Data.UnitObj(t).Regime) Then
                        If alsoinvisible = False Then
                            If CanWeSeeUnit(t, regnr) > 0 Then ecounter = ecounter + 1
                        Else
                            ecounter = ecounter + 1
                        End If
                    Else
                        If Not testingforattack Then
                            If alsoinvisible = False Then
                                If CanWeSeeUnit(t, regnr) > 0 Then
                                    If regnr <> game.Data.UnitObj(t).Regime Then ecounter = ecounter + 1
                                End If
                            Else
                                If alwaysshowotherregime Then
                                    If regnr <> game.Data.UnitObj(t).Regime Then ecounter = ecounter + 1
                                End If
                            End If
                        End If
                    End If
                End If
            Next i
        End If
        If ecounter > 0 Then Return True
        Return False

    End Function

    ''' <summary>
    ''' True if any unit in the hex belongs to a regime other than RegX. Hostility and visibility
    ''' are not considered.
    ''' </summary>
    Function NonRegimeXUnitsInHex(ByVal x As Integer, ByVal y As Integer, ByVal RegX As Integer) As Boolean

        Dim ecounter, i, t As Integer
        ecounter = 0

        If game.Data.HexObj(x, y).UnitCounter > -1 Then
            For i = 0 To game.Data.HexObj(x, y).UnitCounter
                t = game.Data.HexObj(x, y).UnitList(i)
                If game.Data.UnitObj(t).Regime <> RegX Then
                    ecounter = ecounter + 1
                End If
            Next i
        End If
        If ecounter > 0 Then Return True
        Return False

    End Function

    ''' <summary>
    ''' True if at least one unit in the hex belongs to RegX, regardless of visibility.
    ''' </summary>
    Function RegimeXUnitsInHex(ByVal x As Integer, ByVal y As Integer, ByVal RegX As Integer) As Boolean

        Dim ecounter, i, t As Integer
        ecounter = 0

        If game.Data.HexObj(x, y).UnitCounter > -1 Then
            For i = 0 To game.Data.HexObj(x, y).UnitCounter
                t = game.Data.HexObj(x, y).UnitList(i)
                If game.Data.UnitObj(t).Regime = RegX Then
                    ecounter = ecounter + 1
                End If
            Next i
        End If
        If ecounter > 0 Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Returns the index of the first unit in the hex visible to regime game.Data.Turn, or -1 for
    ''' an off-map or empty hex. When firstclick is False, it first rotates the hex's UnitList in
    ''' place, so repeated clicks cycle through the stack.
    ''' </summary>
    Function ClickOnHexGivesUnit(ByVal x As Integer, ByVal y As Integer, ByVal firstclick As Boolean, ByVal b As Integer) As Integer

        If x < 0 Or y < 0 Or x > game.Data.MapWidth Or y > game.Data.MapHeight Then
            Return -1
        End If
        Dim i, t, u As Integer
        If firstclick Then
            If game.Data.HexObj(x, y).UnitCounter > -1 Then
                For i = 0 To game.Data.HexObj(x, y).UnitCounter
                    t = game.Data.HexObj(x, y).UnitList(i)
                    ' An empty hex, or one with no visible unit, returns -1.
                    If CanWeSeeUnit(t, game.Data.Turn) > 0 Then
                        Return t
                    End If
                Next i
                Return -1
            Else
                Return -1
            End If
        End If

        If game.Data.HexObj(x, y).UnitCounter > -1 Then
            ' b = 2 rotates right, with the last unit moving to the front; other values rotate
            ' left. For example, [A,B,C] becomes [C,A,B] or [B,C,A]. The rotated order is kept in
            ' game data.
            If b = 2 Then
                u = game.Data.HexObj(x, y).UnitList(game.Data.HexObj(x, y).UnitCounter)
                If game.Data.HexObj(x, y).UnitCounter > 0 Then
                    For i = game.Data.HexObj(x, y).UnitCounter To 1 Step -1
                        game.Data.HexObj(x, y).UnitList(i) = game.Data.HexObj(x, y).UnitList(i - 1)
                    Next i
                End If
                game.Data.HexObj(x, y).UnitList(0) = u
            Else
                u = game.Data.HexObj(x, y).UnitList(0)
                If game.Data.HexObj(x, y).UnitCounter > 0 Then
                    For i = 0 To game.Data.HexObj(x, y).UnitCounter - 1
                        game.Data.HexObj(x, y).UnitList(i) = game.Data.HexObj(x, y).UnitList(i + 1)
                    Next i
                End If
                game.Data.HexObj(x, y).UnitList(game.Data.HexObj(x, y).UnitCounter) = u
            End If
            ' After rotating, the firstclick path picks the first visible unit in the new order,
            ' so invisible units are skipped without another click.
            Return ClickOnHexGivesUnit(x, y, True, b)

        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Highlights the hexes across every bridged facing of (x, y). TempValue is reset to a fresh
    ''' map-sized array with 9999 everywhere, and each target is set to 0. Targets are also appended
    ''' to TempCoordList, which this routine does not clear.
    ''' </summary>
    Public Sub BlowBridgeHexHighlight(ByVal x As Integer, ByVal y As Integer)

        Dim i, i2 As Integer
        Dim TempCoord As Coordinate
        game.EditObj.TempValue = New Integer(game.Data.MapWidth, game.Data.MapHeight) {}

        For i = 0 To game.Data.MapWidth
            For i2 = 0 To game.Data.MapHeight
                game.EditObj.TempValue(i, i2) = 9999
            Next i2
        Next i

        For i = 1 To 6
            TempCoord = HexNeighbour(x, y, i)
            If TempCoord.onmap Then
                ' Bridge is indexed by facing minus one, so facing i reads Bridge(i-1).
                ' CanWeBlowBridge tests the same flags.
                If game.Data.HexObj(x, y).Bridge(i - 1) Then

                    game.EditObj.TempValue(TempCoord.x, TempCoord.y) = 0
                    game.EditObj.TempCoordList.AddCoord(TempCoord.x, TempCoord.y)
                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Marks the neighbours where unit unr can build infrastructure. The target hex must allow
    ''' roads, be owned by the unit's regime, and be enterable within the unit's lowest AP. It must
    ''' also be affordable from the unit's EP. Chosen hexes get TempValue 0 against a 9999
    ''' background and are appended to TempCoordList.
    ''' </summary>
    Public Sub InfraHexHighlight(ByVal x As Integer, ByVal y As Integer, ByVal unr As Integer)

        Dim i, i2, tlt As Integer
        Dim TempCoord As Coordinate
        game.EditObj.TempValue = New Integer(game.Data.MapWidth, game.Data.MapHeight) {}
        For i = 0 To game.Data.MapWidth
            For i2 = 0 To game.Data.MapHeight
                game.EditObj.TempValue(i, i2) = 9999
            Next i2
        Next i

        For i = 1 To 6
            TempCoord = HexNeighbour(x, y, i)
            If TempCoord.onmap Then

                tlt = game.Data.HexObj(TempCoord.x, TempCoord.y).LandscapeType
                If game.Data.LandscapeTypeObj(tlt).CanBuildRoad Then
                    If game.Data.HexObj(TempCoord.x, TempCoord.y).Regime = game.Data.UnitObj(unr).Regime Then
                        If MoveApCostPreview(unr, x, y, TempCoord.x, TempCoord.y, False, False, False, False, False, False, False, False, -1) <= GetLowestAp(unr, False) Then
                            ' River on this facing without a bridge: a bridge can be built
                            If game.Data.HexObj(x, y).RiverType(i - 1) > -1 And Not game.Data.HexObj(x, y).Bridge(i - 1) Then

                                ' Bridge cost is the landscape road modifier × the river's bridge
                                ' modifier × the EP cost of bridge type 0. For example, with 2 ×
                                ' 1.5 × 10, the unit needs at least 30 EP.
                                If game.Data.LandscapeTypeObj(tlt).RoadCostModifier * game.Data.RiverTypeObj(game.Data.HexObj(x, y).RiverType(i - 1)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost <= game.HandyFunctionsObj.GetUnitEP(unr) Then

                                    game.EditObj.TempValue(TempCoord.x, TempCoord.y) = 0
                                    game.EditObj.TempCoordList.AddCoord(TempCoord.x, TempCoord.y)
                                End If
                            Else

                                ' No road on this facing, so a permanent road can be built
                                If game.Data.HexObj(x, y).RoadType(i - 1) = -1 Then
                                    ' Road cost is the landscape modifier × the EPCost of the road
                                    ' type given by the PermanentRoadType rule variable. A facing
                                    ' that already has a road is not offered.
                                    If game.Data.LandscapeTypeObj(tlt).RoadCostModifier * game.Data.RoadTypeObj(game.Data.RuleVar(eRuleVar.PermanentRoadType)).EPCost <= game.HandyFunctionsObj.GetUnitEP(unr) Then
                                        game.EditObj.TempValue(TempCoord.x, TempCoord.y) = 0
                                        game.EditObj.TempCoordList.AddCoord(TempCoord.x, TempCoord.y)
                                    End If
                                End If

                            End If
                        End If
                    End If
                End If
            End If
        Next i

    End Sub


    ''' <summary>
    ''' True if a non-HQ unit has some other unit in its own hex or an adjacent hex that has neither
    ''' air nor navy subformations. The first such unit found ends the search.
    ''' </summary>
    Function CanUnitLoadaUnit(ByVal unr As Integer) As Boolean
        Dim i2, i3, i4 As Integer
        Dim TempCoord As Coordinate
        Dim x, y As Integer
        x = game.Data.UnitObj(unr).X
        y = game.Data.UnitObj(unr).Y
        If game.Data.UnitObj(unr).IsHQ Then
            Return False
        End If

        If game.Data.HexObj(x, y).UnitCounter > -1 Then
            For i2 = 0 To game.Data.HexObj(x, y).UnitCounter
                i4 = game.Data.HexObj(x, y).UnitList(i2)
                If (i4 <> unr) AndAlso (Not HasUnitAirSF(i4, False, False, False) And Not HasUnitNavySF(i4)) Then
                    Return True
                End If
            Next i2
        End If

        For i2 = 1 To 6

            TempCoord = HexNeighbour(x, y, i2)
            If TempCoord.onmap Then
                If game.Data.HexObj(TempCoord.x, TempCoord.y).UnitCounter > -1 Then
                    For i3 = 0 To game.Data.HexObj(TempCoord.x, TempCoord.y).UnitCounter
                        i4 = game.Data.HexObj(TempCoord.x, TempCoord.y).UnitList(i3)
                        If (i4 <> unr) AndAlso (Not HasUnitAirSF(i4, False, False, False) And Not HasUnitNavySF(i4)) Then
                            Return True
                        End If
                    Next i3
                End If
            End If
        Next i2

        Return False

    End Function

    ''' <summary>
    ''' True if any on-map facing of (x, y) has a bridge. This agrees with the hexes
    ''' BlowBridgeHexHighlight would mark.
    ''' </summary>
    Function CanWeBlowBridge(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim i As Integer
        Dim counter As Integer = 0

        For i = 1 To 6
            Dim TempCoord As Coordinate = HexNeighbour(x, y, i)
            If TempCoord.onmap Then
                If game.Data.HexObj(x, y).Bridge(i - 1) Then counter = counter + 1
            End If
        Next i

        If counter > 0 Then Return True
        Return False

    End Function


    ''' <summary>
    ''' Computes every hex unit unr can reach from (x, y) and returns them as a CoordList that
    ''' starts with (x, y). Results are left in game.EditObj scratch arrays. The optional flags add
    ''' later passes that trim or extend the result, such as airfield-only endings, one extra ring,
    ''' no sea, attack targets and paradrop terrain. Some of these leave CL entries whose TempValue
    ''' was reset, so callers should read TempValue rather than trust CL alone.
    ''' </summary>
    Function MakeMovePrediction(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal airfieldcheck As Boolean = True, Optional ByVal OneHexFurther As Boolean = False, Optional ByVal PredictAirOnly As Boolean = False, Optional ByVal ClearSea As Boolean = False, Optional ByVal attack As Boolean = False, Optional ByVal increaseap As Integer = 0, Optional ByVal attackoptions As Boolean = False, Optional ByVal ismove As Boolean = False, Optional ByVal EngineerTest As Boolean = False, Optional ByVal NoAPPenalty As Boolean = False, Optional ByVal IsTransfer As Boolean = False, Optional ByVal OnlyFrontline As Boolean = False, Optional ByVal isparadrop As Boolean = False, Optional ByVal gothroughenemy As Integer = -1) As CoordList

        Dim i1, i2, TempValue, TotalAp As Integer
        Dim i3 As Integer = 0
        Dim ExistSlot As Integer
        Dim ApFound(0) As Boolean
        Dim ApList(0) As Coordinate
        Dim CurrentAp As Integer
        Dim newcoord, newcoord2, mapnumber, airpts, weight As Integer
        Dim islocation As Integer = 0
        Dim CL As New CoordList
        Dim p, t1 As Integer
        Dim TempCoord As Coordinate

        ' TempValue holds the best AP cost per hex (9999 = unreached). TempValue2 holds the lowest
        ' cost that beat TempValue but exceeded the budget, with 0 meaning none. TempString stores
        ' the ApTempString from the last cost preview into that hex. TempAttack flags attack
        ' facings 0 to 5 per hex. TempCameFrom records the predecessor hex, so paths can be traced
        ' back.
        game.EditObj.TempValue = New Integer(game.Data.MapWidth, game.Data.MapHeight) {}
        game.EditObj.TempValue2 = New Integer(game.Data.MapWidth, game.Data.MapHeight) {}
        game.EditObj.TempString = New String(game.Data.MapWidth, game.Data.MapHeight) {}
        game.EditObj.TempAttack = New Boolean(game.Data.MapWidth, game.Data.MapHeight, 5) {}
        game.EditObj.TempCameFrom = New Coordinate(game.Data.MapWidth, game.Data.MapHeight) {}

        For i1 = 0 To game.Data.MapWidth
            For i2 = 0 To game.Data.MapHeight
                game.EditObj.TempValue(i1, i2) = 9999
                game.EditObj.TempValue2(i1, i2) = 0
                game.EditObj.TempCameFrom(i1, i2).onmap = False
                For i3 = 0 To 5
                    game.EditObj.TempAttack(i1, i2, i3) = False
                Next i3
            Next i2
        Next i1


        ' The scratch arrays are already reset at this point, so callers still see an empty
        ' prediction when Nothing is returned.
        If game.Data.UnitObj(unr).X = -1 Or game.Data.UnitObj(unr).Y = -1 Then Return Nothing
        If x = -1 Or y = -1 Then Return Nothing

        ApList(0).x = x
        ApList(0).y = y
        newcoord2 = 0
        ApFound(0) = True
        game.EditObj.TempValue(x, y) = 0
        newcoord = 1
        CL.AddCoord(x, y)

        ' This is a label-correcting search. ApList and ApFound form a frontier of hexes whose
        ' cost just improved. Each pass expands every flagged slot and then frees it, and passes
        ' repeat until one pass improves no hex. A hex can be reopened whenever a cheaper route
        ' appears, so the final TempValue is the cheapest cost within the budget.
        Do While newcoord > 0
            newcoord = 0

            For i3 = 0 To newcoord2
                If ApFound(i3) Then

                    ' The budget is the unit's lowest AP plus increaseap. Units with both navy and
                    ' air subformations use the other GetLowestAp variant, or air AP when
                    ' PredictAirOnly is set. Air-only units also use air AP when PredictAirOnly is
                    ' set.
                    TotalAp = GetLowestAp(unr, False) + increaseap
                    If HasUnitNavySF(unr) And HasUnitAirSF(unr, False, False, False) And PredictAirOnly = False Then TotalAp = GetLowestAp(unr, True) + increaseap
                    If HasUnitNavySF(unr) And HasUnitAirSF(unr, False, False, False) And PredictAirOnly Then TotalAp = GetLowestAirAp(unr) + increaseap
                    If HasUnitNavySF(unr) = False And HasUnitAirSF(unr, False, False, False) And PredictAirOnly Then TotalAp = GetLowestAirAp(unr) + increaseap
                    For i2 = 1 To 6
                        TempCoord = HexNeighbour(ApList(i3).x, ApList(i3).y, i2)
                        If TempCoord.onmap Then
                            CurrentAp = game.EditObj.TempValue(ApList(i3).x, ApList(i3).y)
                            ' If we are calculating AP for attacks then add AP Cost for there

                            CurrentAp = CurrentAp + MoveApCostPreview(unr, ApList(i3).x, ApList(i3).y, TempCoord.x, TempCoord.y, attack, PredictAirOnly, False, ismove, EngineerTest, NoAPPenalty, IsTransfer, OnlyFrontline, gothroughenemy)
                            game.EditObj.TempString(TempCoord.x, TempCoord.y) = game.EditObj.ApTempString
                            ' A neighbour is accepted only if it is within budget and strictly
                            ' cheaper than its current cost. For example, with a budget of 30, a
                            ' hex at 20 plus a step costing 15 gives 35: it is rejected, and
                            ' TempValue2 records 35 if that is lower than its stored value.
                            If CurrentAp <= TotalAp And CurrentAp < game.EditObj.TempValue(TempCoord.x, TempCoord.y) Then
                                'Note '' if predicting attacks then TotalAP might be higher than normal
                                ExistSlot = -1
                                ' The hex's existing frontier slot is reused first, then any freed
                                ' slot. The arrays grow only when every slot is in use, which
                                ' keeps each coordinate in the frontier at most once.
                                For i1 = 0 To newcoord2
                                    If ApFound(i1) AndAlso (ApList(i1).x = TempCoord.x And ApList(i1).y = TempCoord.y) Then
                                        ExistSlot = i1
                                        Exit For
                                    End If
                                Next i1
                                If ExistSlot = -1 Then
                                    For i1 = 0 To newcoord2
                                        If ApFound(i1) = False Then
                                            ExistSlot = i1
                                            Exit For
                                        End If
                                    Next i1
                                End If
                                If ExistSlot = -1 Then
                                    newcoord2 = newcoord2 + 1
                                    ReDim Preserve ApList(newcoord2)
                                    ReDim Preserve ApFound(newcoord2)
                                    ExistSlot = newcoord2
                                End If
                                ApList(ExistSlot).x = TempCoord.x
                                ApList(ExistSlot).y = TempCoord.y
                                ApFound(ExistSlot) = True

                                ' A coordinate enters CL only on its first discovery, while 9999
                                ' still marks it unreached. Later improvements only lower
                                ' TempValue.
                                If game.EditObj.TempValue(TempCoord.x, TempCoord.y) = 9999 Then CL.AddCoord(TempCoord.x, TempCoord.y)
                                game.EditObj.TempValue(TempCoord.x, TempCoord.y) = CurrentAp

                                game.EditObj.TempCameFrom(TempCoord.x, TempCoord.y).x = ApList(i3).x
                                game.EditObj.TempCameFrom(TempCoord.x, TempCoord.y).y = ApList(i3).y
                                game.EditObj.TempCameFrom(TempCoord.x, TempCoord.y).onmap = True
                                newcoord = newcoord + 1
                            ElseIf CurrentAp < game.EditObj.TempValue(TempCoord.x, TempCoord.y) AndAlso (CurrentAp < game.EditObj.TempValue2(TempCoord.x, TempCoord.y) _
                            Or game.EditObj.TempValue2(TempCoord.x, TempCoord.y) = 0) Then
                                game.EditObj.TempValue2(TempCoord.x, TempCoord.y) = CurrentAp
                            End If
                        End If
                    Next i2

                    ApFound(i3) = False
                End If

            Next i3


        Loop


        ' Air units may only end on a friendly airfield: all other hexes are removed from the list
        If airfieldcheck Then
            ' islocation = 1 means the unit must end on an airfield. That applies to air units
            ' without navy, to air units while PredictAirOnly is set, and to mixed units whose
            ' weight difference exceeds GetAirCarryCapPts.
            If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) And (Not game.HandyFunctionsObj.HasUnitNavySF(unr)) Then islocation = 1
            If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) And game.HandyFunctionsObj.HasUnitNavySF(unr) Then
                airpts = game.HandyFunctionsObj.GetAirCarryCapPts(unr)
                weight = game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, True) - game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, False)
                If weight <= airpts Then
                    islocation = 0
                Else
                    islocation = 1
                End If
            End If
            If PredictAirOnly And game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) Then
                islocation = 1
            End If

            If islocation = 1 AndAlso CL.counter > -1 Then

                For i2 = 0 To CL.counter

                    'Check for a location in the hex
                    newcoord = game.Data.HexObj(CL.coord(i2).x, CL.coord(i2).y).Location
                    ' p = 1 rejects the hex. It is rejected if it has no location, if the location
                    ' is not an airfield type, or if the location's hex is not owned by regime
                    ' game.Data.Turn.
                    p = 0
                    If newcoord > -1 Then

                        mapnumber = game.Data.LocObj(newcoord).Type
                        If Not game.Data.LocTypeObj(mapnumber).IsAirfield Then
                            p = 1
                        Else
                            If game.Data.HexObj(game.Data.LocObj(newcoord).X, game.Data.LocObj(newcoord).Y).Regime <> game.Data.Turn Then
                                p = 1
                            End If
                        End If

                    Else
                        p = 1
                    End If

                    If p = 1 Then
                        ' Rejected entries stay in CL with onmap False, and their TempValue goes
                        ' back to 9999. Later passes that loop over CL still visit them.
                        CL.coord(i2).onmap = False
                        game.EditObj.TempValue(CL.coord(i2).x, CL.coord(i2).y) = 9999

                    End If
                Next i2

            End If
        End If


        ' Every neighbour of each CL entry, including ones just rejected, with a TempValue above
        ' 100 is capped to 100. Unreached hexes one step beyond the area therefore read as
        ' reachable (below 9999) without being added to CL.
        If OneHexFurther Then
            For i2 = 0 To CL.counter

                For i1 = 1 To 6

                    TempCoord = HexNeighbour(CL.coord(i2).x, CL.coord(i2).y, i1)
                    If TempCoord.onmap Then
                        If game.EditObj.TempValue(TempCoord.x, TempCoord.y) > 100 Then game.EditObj.TempValue(TempCoord.x, TempCoord.y) = 100
                    End If
                Next i1

            Next i2

        End If

        ' Reached sea hexes are reset to 9999, but they remain in CL.
        If ClearSea Then
            For i1 = 0 To game.Data.MapWidth
                For i2 = 0 To game.Data.MapHeight
                    If game.EditObj.TempValue(i1, i2) < 9999 Then
                        If game.Data.LandscapeTypeObj(game.Data.HexObj(i1, i2).LandscapeType).IsSea Then game.EditObj.TempValue(i1, i2) = 9999
                    End If
                Next i2
            Next i1
        End If


        ' Mark attack options on visible enemy units next to reachable hexes
        If attackoptions Then
            ' This pass runs on hexes already set to 100 by OneHexFurther. Its limit is
            ' GetLowestAp(unr, False) without increaseap, which is not the movement budget.
            For i1 = 0 To game.Data.MapWidth
                For i2 = 0 To game.Data.MapHeight
                    If game.EditObj.TempValue(i1, i2) < 9999 Then
                        For t1 = 1 To 6
                            ' Check hex if can enter FROM to attack TO
                            TempCoord = HexNeighbour(i1, i2, t1)
                            If TempCoord.onmap AndAlso game.Data.HexObj(TempCoord.x, TempCoord.y).Regime <> game.Data.UnitObj(unr).Regime Then
                                ' testingforattack is True, so only hostile units visible to the
                                ' unit's regime make a hex a target. Non-hostile foreign units are
                                ' ignored.
                                If VisibleEnemyUnitsInHex(TempCoord.x, TempCoord.y, game.Data.UnitObj(unr).Regime, False, False, True) Then
                                    TempValue = MoveApCostPreview(unr, i1, i2, TempCoord.x, TempCoord.y, True, False, False, False, False, False, False, False, -1)
                                    If TempValue + game.EditObj.TempValue(i1, i2) <= GetLowestAp(unr, False) Then
                                        'FOUND AN ENEMY UNIT - CALCULATE HEX FACING AND ADD TO CL
                                        newcoord = HexFacing(TempCoord.x, TempCoord.y, i1, i2)

                                        newcoord = newcoord - 1
                                        game.EditObj.TempAttack(TempCoord.x, TempCoord.y, newcoord) = True
                                        If Not CL.Exists(TempCoord.x, TempCoord.y) Then CL.AddCoord(TempCoord.x, TempCoord.y)
                                    End If
                                End If

                            End If
                        Next t1
                    End If
                Next i2
            Next i1

        End If

        ' This filter runs after attack options were computed, so attack flags from hexes rejected
        ' here stay set.
        If isparadrop Then
            For i1 = 0 To game.Data.MapWidth
                For i2 = 0 To game.Data.MapHeight
                    If game.EditObj.TempValue(i1, i2) < 9999 Then
                        If isparadrop Then
                            If game.Data.LandscapeTypeObj(game.Data.HexObj(i1, i2).LandscapeType).CanParadrop = False Then game.EditObj.TempValue(i1, i2) = 9999
                        End If
                    End If
                Next i2
            Next i1
        End If

        ' CL can include start hexes and enemy target hexes whose TempValue is 9999, so TempValue
        ' decides what is actually enterable.
        Return CL
    End Function

End Class
