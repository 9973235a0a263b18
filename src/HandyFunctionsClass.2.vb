' Estimates how much of a unit one regime can see and how strong it looks to that regime, and
' spreads or withdraws recon points and zone-of-control points around a hex. Everything reads and
' writes the shared game.Data state. GetReconMinusHide turns recon and hide into a visibility band
' that GetPower uses to hide or blur enemy strength. The recon and ZOC spreaders weight their
' effect by path distance from checklandconnect or checkseaconnect. RemoveZOCPts repeats the ZOC
' spread's weighting and subtracts it, so the two have to be called with matching arguments.
' SetOnlyReconAround raises MaxRecon, which GetReconMinusHide reads during the viewer's own turn.
Imports System.Math
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Returns a band in x (1 = not seen, 2 = seen roughly, 3 = seen exactly) and, in y, the recon
    ''' left after the unit's hide, clamped at 0. The thresholds come from RuleVar(55) and
    ''' RuleVar(56).
    ''' </summary>
    Function GetReconMinusHide(ByVal unr As Integer, ByVal player As Integer) As Coordinate
        Dim retval As Coordinate
        ' A unit with X = -1 (off the map) or OnBoard above -1 has no hex to read recon from. It
        ' gets band 1 with y = -1, unless the viewer owns it or fog of war is off; then it gets
        ' band 3.
        If game.Data.UnitObj(unr).X = -1 Or game.Data.UnitObj(unr).OnBoard > -1 Then
            retval.x = 1
            retval.y = -1
            If game.Data.UnitObj(unr).Regime = player Then retval.x = 3
            If Not game.Data.FOWOn Then retval.x = 3
            Return retval
        End If
        Dim dubrecon As Integer
        ' On the viewer's own turn the hex's MaxRecon is used. At other times the viewer's own
        ' ReconPts on that hex is used.
        If game.Data.Turn = player Then
            dubrecon = game.Data.HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).MaxRecon
        Else
            dubrecon = game.Data.HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).ReconPts(player)
        End If
        dubrecon = dubrecon - GetUnitHide(unr)
        ' For example, with RuleVar(55) = 10 and RuleVar(56) = 50, a remainder of 5 gives band 1,
        ' 30 gives band 2 and 50 gives band 3.
        If dubrecon < game.Data.RuleVar(55) Then
            retval.x = 1
        ElseIf dubrecon < game.Data.RuleVar(56) Then
            retval.x = 2
        Else
            retval.x = 3
        End If
        ' These overrides run after the banding, so they win over any recon result. Own units, and
        ' every unit when fog of war is off, always get band 3.
        If Not game.Data.FOWOn Then retval.x = 3
        If game.Data.UnitObj(unr).Regime = player Then retval.x = 3
        ' The clamp happens after banding, so a negative remainder still falls into band 1. Only
        ' the reported y is raised to 0.
        If dubrecon < 0 Then dubrecon = 0
        retval.y = dubrecon
        Return retval

    End Function


    ''' <summary>
    ''' Adds up a unit's strength across its subformations, each being Qty times its type's
    ''' PowerPts. Optional factors are applied in a fixed order: readiness and people modifier, then
    ''' entrenchment and terrain, then experience. Under fog the figure seen by another regime is
    ''' hidden or blurred. A unit with no subformations returns 0.
    ''' </summary>
    Function GetPower(ByVal unr As Integer, ByVal player As Integer, Optional ByVal ishis As Boolean = False, Optional ByVal withoutrdnmod As Boolean = False, Optional ByVal withoutfullaiprog As Boolean = True, Optional ByVal randomelement As Integer = -1) As Integer
        Dim retval As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For a As Integer = 0 To game.Data.UnitObj(unr).SFCount
                Dim nr As Integer = game.Data.UnitObj(unr).SFList(a)
                Dim typ As Integer = game.Data.SFObj(nr).Type
                Dim basepower As Integer = game.Data.SFTypeObj(game.Data.SFObj(nr).Type).PowerPts
                Dim comppower As Integer = game.Data.SFObj(nr).Qty * basepower
                Dim regnr As Integer = game.Data.UnitObj(unr).Regime
                If Not withoutrdnmod Then
                    ' comppower is an Integer, so each multiplication by a fraction is rounded
                    ' back to a whole number before the next factor applies. For example, Qty 10 ×
                    ' PowerPts 5 at Rdn 75 gives 37.5, which is stored as 38.
                    comppower = comppower * (game.Data.SFObj(nr).Rdn / 100)
                    comppower = comppower * game.Data.PeopleObj(game.Data.SFObj(nr).People).BattleForMod(game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup)
                End If
                ' withoutfullaiprog defaults to True, so entrenchment and terrain are only applied
                ' when a caller passes False.
                If Not withoutfullaiprog Then
                    comppower = comppower * (1 + game.Data.SFObj(nr).CurrentEntrench / 100)
                    comppower = comppower * game.Data.SFTypeObj(typ).CombatModDef(game.Data.HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType)
                End If
                ' Experience adds a share of the current figure. For example, 40 at Xp 25 becomes
                ' 40 + 10 = 50.
                comppower = comppower + 1 * comppower * (game.Data.SFObj(nr).Xp / 100)
                ' Blurring applies only with fog of war on, outside round 0, and when the unit
                ' belongs to another regime or ishis forces the enemy view.
                If game.Data.FOWOn = True And (Not game.Data.UnitObj(unr).Regime = player Or ishis = True) And Not game.Data.Round = 0 Then
                    ' The Rnd call below runs after RandomizeForUnit(unr, a). Randomize afterwards
                    ' reseeds from the system timer, so later random calls elsewhere are not tied
                    ' to this unit.
                    RandomizeForUnit(unr, a)
                    Dim recminushide As Coordinate
                    recminushide = GetReconMinusHide(unr, player)
                    If recminushide.x = 1 Then
                        ' Band 1 replaces this subformation's power with -1, so an unseen unit
                        ' sums to minus its subformation count. Callers can tell that apart from a
                        ' real strength.
                        comppower = -1
                    End If
                    If recminushide.x = 2 Then
                        ' In band 2 the factor is drawn from [X1, 2 − X1). For example, y = 20
                        ' with RuleVar(56) − RuleVar(55) = 40 gives X1 = 0.5 and a factor between
                        ' 0.5 and 1.5. More recon narrows the spread around 1.
                        Dim X1 As Single = recminushide.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                        Dim X2 As Single = (1 - X1) * 2
                        Dim randrdn As Single = (Rnd() * X2) + X1
                        comppower = comppower * randrdn
                    End If
                    Randomize()
                End If
                ' Int truncates each subformation's figure before it is added to the total.
                retval = retval + Int(comppower)
            Next

            Return retval
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns the quantity-weighted average readiness of subformations whose type has Theater 2.
    ''' With onlyfrontline set, BackBench types are left out. For example, 3 at 80 and 1 at 40 give
    ''' (240 + 40) / 4 = 70.
    ''' </summary>
    Function GetAverageAirRdn(ByVal unr As Integer, Optional ByVal onlyfrontline As Boolean = False) As Integer
        Dim totrdn As Integer
        Dim totqty As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For a As Integer = 0 To game.Data.UnitObj(unr).SFCount
                Dim nr As Integer = game.Data.UnitObj(unr).SFList(a)
                If game.Data.SFTypeObj(game.Data.SFObj(nr).Type).Theater = 2 And (onlyfrontline = False Or game.Data.SFTypeObj(game.Data.SFObj(nr).Type).BackBench = False) Then
                    totrdn = totrdn + (game.Data.SFObj(nr).Qty * game.Data.SFObj(nr).Rdn)
                    totqty = totqty + game.Data.SFObj(nr).Qty
                End If
            Next
            ' This guards the division when no subformation matched, or all of them had zero
            ' readiness or quantity.
            If totrdn = 0 Or totqty = 0 Then Return 0
            Return Int(totrdn / totqty)
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns how many hexes of landscape type 0 a subformation type could cross with 100 points.
    ''' Its move type's cost is scaled first by MoveTypePenalty percent and then cut by MoveRedux
    ''' percent.
    ''' </summary>
    Function GetAverageAirRange(ByVal sftyp As Integer) As Integer

        Dim movetype As Integer = game.Data.SFTypeObj(sftyp).MoveType
        Dim totalpoints As Integer = game.Data.LandscapeTypeObj(0).MoveCost(movetype)
        totalpoints = Int(totalpoints * (game.Data.MoveTypePenalty(movetype) / 100))
        ' Any nonzero MoveRedux counts as True here. A value of 30 keeps 70 percent of the cost.
        If game.Data.SFTypeObj(sftyp).MoveRedux Then totalpoints = Int(totalpoints * ((100 - game.Data.SFTypeObj(sftyp).MoveRedux) / 100))
        Dim movepts As Integer
        ' For example, a cost of 10 at penalty 100 with MoveRedux 50 becomes 5, which gives 20
        ' hexes. Int truncates at each step.
        movepts = Int(100 / totalpoints)
        Return movepts

    End Function
    ''' <summary>
    ''' Runs the full recon and ZOC update, then ZOC conquest, on every map hex in the 11 × 11 box
    ''' within 5 columns and 5 rows of (x, y).
    ''' </summary>
    Sub SetHexReconAndZOCAround(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer)
        For q As Integer = x - 5 To x + 5
            Dim mapx As Integer = q
            ' MapWidth is the highest column index, so wrapping adds or subtracts MapWidth + 1.
            ' For example, with MapWidth 99, column -2 becomes 98 and column 101 becomes 1. Rows
            ' never wrap.
            If game.Data.MapLoop = True And mapx < 0 Then mapx = game.Data.MapWidth + mapx + 1
            If game.Data.MapLoop = True And mapx > game.Data.MapWidth Then mapx = mapx - game.Data.MapWidth - 1
            If mapx < 0 Or mapx > game.Data.MapWidth Then GoTo skipx
            For w As Integer = y - 5 To y + 5
                If w < 0 Or w > game.Data.MapHeight Then GoTo skipy
                SetHexReconAndZOC(mapx, w, regnr)
                game.HandyFunctionsObj.DoZOCConquest(mapx, w, regnr)
skipy:
            Next
skipx:
        Next
    End Sub
    ''' <summary>
    ''' Adds unit unr's recon to regime regnr's ReconPts on hexes within 5 of (x, y), weighted by
    ''' path distance. It then marks which hexes the regime now sees and stores the terrain, sprite
    ''' and owner it last saw there.
    ''' </summary>
    Sub SetOnlyReconAround(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal unr As Integer)
        Dim mapx As Integer, mapy As Integer, maxdist As Integer
        Dim qq As Integer

        Dim tempmatrix(game.Data.MapWidth, game.Data.MapHeight) As Integer
        Dim landconnect As MapMatrix
        ' Both matrices are limited to 4 steps plus one ring of the other terrain. Hexes outside
        ' that reach stay at -1 and receive no recon.
        landconnect = checklandconnect(x, y, 4, True)
        Dim seaconnect As MapMatrix
        seaconnect = checkseaconnect(x, y, 4, True)

        For mapx = x - 5 To x + 5
            qq = mapx
            If game.Data.MapLoop = True And qq < 0 Then qq = game.Data.MapWidth + qq + 1
            If game.Data.MapLoop = True And qq > game.Data.MapWidth Then qq = qq - game.Data.MapWidth - 1
            If qq < 0 Or qq > game.Data.MapWidth Then GoTo skipx
            For mapy = y - 5 To y + 5
                If mapy < 0 Or mapy > game.Data.MapHeight Then GoTo skipy
                Dim contactheight As Integer = 0
                Dim enemycontrol As Integer = 0
                Dim reconeffect As Integer = 0
                maxdist = Distance(x, y, qq, mapy)
                ' The terrain of the unit's own hex picks which one is used. From sea, sea paths
                ' and the sea recon value (argument 1) apply. From land, land paths and argument 0
                ' apply.
                If game.Data.LandscapeTypeObj(game.Data.HexObj(x, y).LandscapeType).IsSea = True Then
                    ' A path distance d from 1 to 4 scales the recon by RuleVar(10 + d), so
                    ' RuleVar(11) to RuleVar(14) set the falloff.
                    If seaconnect.TempValue(qq, mapy) > 0 And seaconnect.TempValue(qq, mapy) <= 4 Then
                        reconeffect = GetUnitRecon(unr, 1, False) * game.Data.RuleVar(10 + seaconnect.TempValue(qq, mapy))
                    ElseIf seaconnect.TempValue(qq, mapy) = 0 Then
                        reconeffect = GetUnitRecon(unr, 1, False) * game.Data.RuleVar(11)
                    End If
                Else
                    If landconnect.TempValue(qq, mapy) > 0 And landconnect.TempValue(qq, mapy) <= 4 Then
                        reconeffect = GetUnitRecon(unr, 0, False) * game.Data.RuleVar(10 + landconnect.TempValue(qq, mapy))
                    ElseIf landconnect.TempValue(qq, mapy) = 0 Then
                        reconeffect = GetUnitRecon(unr, 0, False) * game.Data.RuleVar(11)
                    End If
                End If
                ' When the unit stands on its regime's hex, the hex and its ring of neighbours get
                ' at least RuleVar(8) recon points, whatever the terrain path.
                If maxdist <= 1 And game.Data.HexObj(x, y).Regime = regnr Then
                    If game.Data.HexObj(qq, mapy).ReconPts(regnr) < game.Data.RuleVar(8) Then
                        game.Data.HexObj(qq, mapy).ReconPts(regnr) = game.Data.RuleVar(8)
                    End If
                End If
                If reconeffect > 0 Then game.Data.HexObj(qq, mapy).ReconPts(regnr) += reconeffect
                ' MaxRecon is raised only for the regime whose turn it is. GetReconMinusHide reads
                ' it in place of ReconPts during that regime's turn.
                If regnr = game.Data.Turn Then
                    If game.Data.HexObj(qq, mapy).ReconPts(regnr) > game.Data.HexObj(qq, mapy).MaxRecon Then
                        game.Data.HexObj(qq, mapy).MaxRecon = game.Data.HexObj(qq, mapy).ReconPts(regnr)
                    End If
                End If
                ' With shroud off, the remembered terrain, sprite and owner are refreshed even at
                ' zero recon. SeeNow is still only set when recon is at least 1.
                If game.Data.HexObj(qq, mapy).ReconPts(regnr) >= 1 Or game.Data.ShrowdOn = False Then
                    If game.Data.HexObj(qq, mapy).ReconPts(regnr) >= 1 Then game.Data.HexObj(qq, mapy).SeeNow(regnr) = 1
                    game.Data.HexObj(qq, mapy).LastLT(regnr) = game.Data.HexObj(qq, mapy).LandscapeType
                    game.Data.HexObj(qq, mapy).LastSpr(regnr) = game.Data.HexObj(qq, mapy).SpriteNr
                    game.Data.HexObj(qq, mapy).LastReg(regnr) = game.Data.HexObj(qq, mapy).Regime
                End If
skipy:
            Next
skipx:
        Next
    End Sub

    ''' <summary>
    ''' Adds unit unr's ZOC to regnr's ZOCPts within 5 of (x, y), following land paths only.
    ''' RemoveZOCPts undoes the same amounts.
    ''' </summary>
    Sub SetOnlyZOCAround(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal unr As Integer)
        Dim mapx As Integer, mapy As Integer, maxdist As Integer
        Dim qq As Integer

        Dim tempmatrix(game.Data.MapWidth, game.Data.MapHeight) As Integer
        Dim landconnect As MapMatrix
        landconnect = checklandconnect(x, y, 4, True)
        Dim seaconnect As MapMatrix
        seaconnect = checkseaconnect(x, y, 4, True)

        For mapx = x - 5 To x + 5
            qq = mapx
            If game.Data.MapLoop = True And qq < 0 Then qq = game.Data.MapWidth + qq + 1
            If game.Data.MapLoop = True And qq > game.Data.MapWidth Then qq = qq - game.Data.MapWidth - 1
            If qq < 0 Or qq > game.Data.MapWidth Then GoTo skipx
            For mapy = y - 5 To y + 5
                If mapy < 0 Or mapy > game.Data.MapHeight Then GoTo skipy
                Dim contactheight As Integer = 0
                Dim enemycontrol As Integer = 0
                Dim zocptseffect As Integer = 0
                maxdist = Distance(x, y, qq, mapy)
                ' A unit on a sea hex spreads no ZOC at all. The jump also skips the addition
                ' below, so nothing is added for any hex.
                If game.Data.LandscapeTypeObj(game.Data.HexObj(x, y).LandscapeType).IsSea = True Then
                    'no ZOC by subs, diesel subs should also not spread ZOC, but hell with that
                    GoTo skipy
                Else
                    ' Distance d from 1 to 4 scales by RuleVar(20 + d). Distance 0, the unit's own
                    ' hex, uses RuleVar(21) like distance 1. Unreached hexes add 0.
                    If landconnect.TempValue(qq, mapy) > 0 And landconnect.TempValue(qq, mapy) <= 4 Then
                        zocptseffect = zocptseffect + GetUnitZOC(unr) * game.Data.RuleVar(20 + landconnect.TempValue(qq, mapy))
                    End If
                    If landconnect.TempValue(qq, mapy) = 0 Then
                        zocptseffect = zocptseffect + (GetUnitZOC(unr) * game.Data.RuleVar(21))
                    End If
                End If
                ' The effect is added on top of other units' ZOC. To take it back, RemoveZOCPts
                ' subtracts the same weights, which needs the same zocpts.
                game.Data.HexObj(qq, mapy).ZOCPts(regnr) += zocptseffect
skipy:
            Next
skipx:
        Next
    End Sub

    ''' <summary>
    ''' Builds a matrix of step counts from (x1, y1) that travel only through non-sea hexes, up to
    ''' maxdist steps. Cells left at -1 are treated as unreached. The start cell is 0 whatever its
    ''' terrain.
    ''' </summary>
    Function checklandconnect(ByVal x1 As Integer, ByVal y1 As Integer, ByVal maxdist As Integer, ByVal plusone As Boolean) As MapMatrix
        Dim retval As New MapMatrix(game.Data.MapWidth, game.Data.MapHeight)
        retval.TempValue(x1, y1) = 0
        ' Each pass grows the frontier by one ring. It scans a box of radius maxdist + 1 for cells
        ' equal to actdist and gives their unvisited land neighbours actdist + 1, so each cell
        ' keeps its shortest land distance.
        For actdist As Integer = 0 To maxdist - 1
            Dim qqx, qqy As Integer
            For qqx = x1 - (maxdist + 1) To x1 + (maxdist + 1)
                Dim mapx As Integer = qqx
                If game.Data.MapLoop = True And mapx < 0 Then mapx = game.Data.MapWidth + mapx + 1
                If game.Data.MapLoop = True And mapx > game.Data.MapWidth Then mapx = mapx - game.Data.MapWidth - 1
                If mapx < 0 Or mapx > game.Data.MapWidth Then GoTo skipx
                For qqy = y1 - (maxdist + 1) To y1 + (maxdist + 1)
                    If qqy < 0 Or qqy > game.Data.MapHeight Then GoTo skipy
                    ' Comparing with actdist means cells marked during this pass are only expanded
                    ' on the next pass.
                    If retval.TempValue(mapx, qqy) = actdist Then
                        For direc As Integer = 1 To 6
                            Dim newXY As Coordinate
                            newXY = HexNeighbour(mapx, qqy, direc)
                            If newXY.onmap = True Then
                                If retval.TempValue(newXY.x, newXY.y) = -1 Then
                                    If game.Data.LandscapeTypeObj(game.Data.HexObj(newXY.x, newXY.y).LandscapeType).IsSea = False Then
                                        retval.TempValue(newXY.x, newXY.y) = actdist + 1
                                    End If
                                End If
                            End If
                        Next
                    End If
skipy:
                Next
skipx:
            Next
        Next
        ' plusone adds one ring of sea: a sea neighbour of a reached land cell closer than maxdist
        ' gets that cell's distance + 1. For example, a sea hex next to a land hex at distance 2
        ' gets 3.
        If plusone = True Then
            For qqx As Integer = x1 - (maxdist + 1) To x1 + (maxdist + 2)
                Dim mapx As Integer = qqx
                If game.Data.MapLoop = True And mapx < 0 Then mapx = game.Data.MapWidth + mapx + 1
                If game.Data.MapLoop = True And mapx > game.Data.MapWidth Then mapx = mapx - game.Data.MapWidth - 1
                If mapx < 0 Or mapx > game.Data.MapWidth Then GoTo skipx2
                For qqy As Integer = y1 - (maxdist + 1) To y1 + (maxdist + 1)
                    If qqy < 0 Or qqy > game.Data.MapHeight Then GoTo skipy2
                    If retval.TempValue(mapx, qqy) > -1 And retval.TempValue(mapx, qqy) < maxdist Then
                        If game.Data.LandscapeTypeObj(game.Data.HexObj(mapx, qqy).LandscapeType).IsSea = False Then
                            For direc As Integer = 1 To 6
                                Dim newXY As Coordinate
                                newXY = HexNeighbour(mapx, qqy, direc)
                                If newXY.onmap = True Then
                                    ' The new sea cells are not land, so they are never expanded
                                    ' further. The result is at most one sea hex deep and never
                                    ' more than maxdist.
                                    If retval.TempValue(newXY.x, newXY.y) = -1 Or retval.TempValue(newXY.x, newXY.y) > retval.TempValue(mapx, qqy) + 1 Then
                                        If game.Data.LandscapeTypeObj(game.Data.HexObj(newXY.x, newXY.y).LandscapeType).IsSea = True Then
                                            retval.TempValue(newXY.x, newXY.y) = retval.TempValue(mapx, qqy) + 1
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
skipy2:
                Next
skipx2:
            Next
        End If
        Return retval
    End Function
    ''' <summary>
    ''' This is the mirror of checklandconnect. Steps travel through sea hexes only, and plusone
    ''' adds one ring of land next to reached sea cells, such as a coast seen from the water.
    ''' </summary>
    Function checkseaconnect(ByVal x1 As Integer, ByVal y1 As Integer, ByVal maxdist As Integer, ByVal plusone As Boolean) As MapMatrix
        Dim retval As New MapMatrix(game.Data.MapWidth, game.Data.MapHeight)
        retval.TempValue(x1, y1) = 0
        For actdist As Integer = 0 To maxdist - 1
            Dim qqx, qqy As Integer
            For qqx = x1 - (maxdist + 1) To x1 + (maxdist + 1)
                Dim mapx As Integer = qqx
                If game.Data.MapLoop = True And mapx < 0 Then mapx = game.Data.MapWidth + mapx + 1
                If game.Data.MapLoop = True And mapx > game.Data.MapWidth Then mapx = mapx - game.Data.MapWidth - 1
                If mapx < 0 Or mapx > game.Data.MapWidth Then GoTo skipx
                For qqy = y1 - (maxdist + 1) To y1 + (maxdist + 1)
                    If qqy < 0 Or qqy > game.Data.MapHeight Then GoTo skipy
                    If retval.TempValue(mapx, qqy) = actdist Then
                        For direc As Integer = 1 To 6
                            Dim newXY As Coordinate
                            newXY = HexNeighbour(mapx, qqy, direc)
                            If newXY.onmap = True Then
                                If retval.TempValue(newXY.x, newXY.y) = -1 Then
                                    If game.Data.LandscapeTypeObj(game.Data.HexObj(newXY.x, newXY.y).LandscapeType).IsSea = True Then
                                        retval.TempValue(newXY.x, newXY.y) = actdist + 1
                                    End If
                                End If
                            End If
                        Next
                    End If
skipy:
                Next
skipx:
            Next
        Next
        If plusone = True Then
            For qqx As Integer = x1 - (maxdist + 1) To x1 + (maxdist + 2)
                Dim mapx As Integer = qqx
                If game.Data.MapLoop = True And mapx < 0 Then mapx = game.Data.MapWidth + mapx + 1
                If game.Data.MapLoop = True And mapx > game.Data.MapWidth Then mapx = mapx - game.Data.MapWidth - 1
                If mapx < 0 Or mapx > game.Data.MapWidth Then GoTo skipx2
                For qqy As Integer = y1 - (maxdist + 1) To y1 + (maxdist + 1)
                    If qqy < 0 Or qqy > game.Data.MapHeight Then GoTo skipy2
                    If retval.TempValue(mapx, qqy) > -1 And retval.TempValue(mapx, qqy) < maxdist Then
                        If game.Data.LandscapeTypeObj(game.Data.HexObj(mapx, qqy).LandscapeType).IsSea = True Then
                            For direc As Integer = 1 To 6
                                Dim newXY As Coordinate
                                newXY = HexNeighbour(mapx, qqy, direc)
                                If newXY.onmap = True Then
                                    If retval.TempValue(newXY.x, newXY.y) = -1 Or retval.TempValue(newXY.x, newXY.y) > retval.TempValue(mapx, qqy) + 1 Then
                                        If game.Data.LandscapeTypeObj(game.Data.HexObj(newXY.x, newXY.y).LandscapeType).IsSea = False Then
                                            retval.TempValue(newXY.x, newXY.y) = retval.TempValue(mapx, qqy) + 1
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
skipy2:
                Next
skipx2:
            Next
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Returns True if regnr owns the hex or any of its on-map neighbours. Neighbours off the map
    ''' are not counted.
    ''' </summary>
    Function FriendlyHexNeighbourOrSelf(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer) As Boolean
        Dim directcount As Integer
        If game.Data.HexObj(x, y).Regime = regnr Then directcount = directcount + 1
        For q As Integer = 1 To 6
            Dim nhex As Coordinate = HexNeighbour(x, y, q)
            If nhex.onmap = True Then
                If game.Data.HexObj(nhex.x, nhex.y).Regime = regnr Then directcount = directcount + 1
            End If

        Next
        If directcount > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Subtracts from regnr's ZOCPts what SetOnlyZOCAround added for a unit with ZOC zocpts at (ox,
    ''' oy). It uses the same land distances and RuleVar(20 + d) weights. The result cancels exactly
    ''' only if zocpts matches and the terrain around has not changed in between.
    ''' </summary>
    Sub RemoveZOCPts(ByVal ox As Integer, ByVal oy As Integer, ByVal zocpts As Integer, ByVal regnr As Integer)
        Dim maxdist As Integer, b As Integer, c As Integer, d As Integer
        Dim landconnect As MapMatrix
        Dim seaconnect As MapMatrix
        Dim distancemap(game.Data.MapWidth, game.Data.MapHeight) As Integer
        ' A negative coordinate, as for a unit off the map, skips all work.
        If ox <= -1 Or oy <= -1 Then GoTo skipall
        landconnect = checklandconnect(ox, oy, 4, True)
        seaconnect = checkseaconnect(ox, oy, 4, True)
        For c = ox - 5 To ox + 5
            b = c
            If game.Data.MapLoop = True And b < 0 Then b = game.Data.MapWidth + b + 1
            If game.Data.MapLoop = True And b > game.Data.MapWidth Then b = b - game.Data.MapWidth - 1
            If b < 0 Or b > game.Data.MapWidth Then GoTo skipx
            For d = oy - 5 To oy + 5
                If d < 0 Or d > game.Data.MapHeight Then GoTo skipy
                Dim enemycontrol As Integer = 0
                Dim reconeffect As Integer = 0
                Dim zocptseffect As Integer = 0
                maxdist = Distance(ox, oy, b, d)
                ' As in the add, a sea origin contributes nothing, so nothing is removed.
                If game.Data.LandscapeTypeObj(game.Data.HexObj(ox, oy).LandscapeType).IsSea = True Then
                    'no ZOC by subs, diesel subs should also not spread ZOC, but hell with that
                    GoTo skipy
                Else
                    If landconnect.TempValue(b, d) > 0 And landconnect.TempValue(b, d) <= 4 Then
                        zocptseffect = zocptseffect + (zocpts * game.Data.RuleVar(20 + landconnect.TempValue(b, d)))
                    End If
                    If landconnect.TempValue(b, d) = 0 Then
                        zocptseffect = zocptseffect + (zocpts * game.Data.RuleVar(21))
                    End If
                End If
                ' ZOCPts can fall below zero if this runs without a matching earlier add.
                game.Data.HexObj(b, d).ZOCPts(regnr) -= zocptseffect
skipy:
            Next
skipx:
        Next
skipall:

    End Sub

End Class
