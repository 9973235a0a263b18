' Provides map-level game helpers on the shared game state: summing a regime's VP, damaging a
' hex's location and bridges, scoring how concentrically attackers surround a target hex, counting
' an HQ's subordinates, and widening or narrowing the map. GetConcentricBonus2 reads the units in
' game.EditObj.TempUnitList and the target in OrderX/OrderY. It builds a six-side occupancy ring,
' passes it to GetConcentricBonus, and halves the bonus when GetHQsInUnitList finds more than one
' command group. DoStrucPtsDammage resets game.EditObj.CombatOneSentence and then builds it up as
' a running report of the damage. AddXToMapLeft first calls AddXToMap to grow the hex array and
' then shifts every column right; the resize routines also re-dimension each regime's per-hex
' arrays to the new size.
Partial Public Class HandyFunctionsclass

#Region "Misc"
    ''' <summary>
    ''' Scans every hex with inclusive bounds 0..MapWidth and 0..MapHeight and sums the VP of hexes
    ''' whose Regime equals regnr; returns 0 if the regime owns none.
    ''' </summary>
    Function GetRegimeVP(ByVal regnr As Integer) As Integer
        Dim x, y, tempint As Integer
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                If game.Data.HexObj(x, y).Regime = regnr Then tempint = tempint + game.Data.HexObj(x, y).VP
            Next
        Next
        GetRegimeVP = tempint
    End Function
    ''' <summary>
    ''' dam is split first across the non-invincible location and the bridge group (at most 2
    ''' shares), then the bridge share is split again across every bridged side. For example, dam 10
    ''' with a location and two bridges gives the location Int(10/2)=5 and each bridge Int(5/2)=2.
    ''' </summary>
    Public Sub DoStrucPtsDammage(ByVal x As Integer, ByVal y As Integer, ByVal dam As Integer, Optional ByVal onlytown As Boolean = False, Optional ByVal both As Boolean = True)
        ' A positive RuleVar(305) overrides the caller's flags so that only the location is ever
        ' damaged.
        If game.Data.RuleVar(305) > 0 Then
            onlytown = True
            both = False
        End If
        Dim tempint3 As Integer = 0, target As Coordinate, roll As Integer, cost As Integer
        'assume target either loc or random neighbour bridge       
        Dim tempint, famtype, count As Integer
        ' count gets 1 for a location unless its type is Invincible.
        If (onlytown = True Or both = True) AndAlso game.Data.HexObj(x, y).Location > -1 Then
            tempint = game.Data.HexObj(x, y).Location
            famtype = game.Data.LocObj(tempint).Type
            If game.Data.LocTypeObj(famtype).Invincible = False Then count = count + 1
        End If
        ' Any number of bridges adds just 1 to count, so all bridges share a single portion;
        ' tempint3 = 1 records that a bridge exists.
        If onlytown = False Or count = 0 Or both = True Then
            For tempint2 = 0 To 5
                If game.Data.HexObj(x, y).Bridge(tempint2) = True Then
                    count = count + 1
                    tempint3 = 1
                    Exit For
                End If
            Next
            ' With no bridge and no damageable location, count becomes 1 and the mode switches to
            ' town-only, so the location step below finds nothing to damage and the report stays
            ' empty.
            If count = 0 Then
                count = 1
                onlytown = True
                both = False
            End If
        End If
        game.EditObj.CombatOneSentence = ""
        If count = 0 Then Exit Sub 'no bridges, no locs that can be dammaged
        ' Int floors the quotient, so odd damage loses its remainder.
        dam = Int(dam / count) 'divide dam between loc and bridges
        If (onlytown = True Or both = True) AndAlso game.Data.HexObj(x, y).Location > -1 Then
            tempint = game.Data.HexObj(x, y).Location
            famtype = game.Data.LocObj(tempint).Type
            If game.Data.LocTypeObj(famtype).Invincible = False Then
                Dim loctempint As Integer = dam
                game.EditObj.CombatOneSentence = "Loc has " & Str(game.Data.LocObj(tempint).StructuralPts) & "pts. Dam done to loc: " & Trim(Str(loctempint)) & "."
                ' Damage is subtracted directly with no armour or roll, so StructuralPts can drop
                ' below zero before the checks below.
                game.Data.LocObj(tempint).StructuralPts = game.Data.LocObj(tempint).StructuralPts - loctempint
                ' At or below 0 points, a location type with an OnDestructLT gets its hex
                ' landscape and sprite replaced and the location removed; any other type stays on
                ' the map at exactly 0 points.
                If game.Data.LocObj(tempint).StructuralPts < 1 Then
                    If game.Data.LocTypeObj(famtype).OnDestructLT > -1 Then
                        game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & ". Loc destroyed!"
                        game.Data.HexObj(game.Data.LocObj(tempint).X, game.Data.LocObj(tempint).Y).LandscapeType = game.Data.LocTypeObj(famtype).OnDestructLT
                        game.Data.HexObj(game.Data.LocObj(tempint).X, game.Data.LocObj(tempint).Y).SpriteNr = game.Data.LocTypeObj(famtype).OnDestructSpriteNr
                        game.Data.RemoveLoc(tempint)
                    Else
                        game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & ". Loc is knocked out!"
                        game.Data.LocObj(tempint).StructuralPts = 0
                    End If
                Else
                    game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & ". Loc down to " & Trim(Str(game.Data.LocObj(tempint).StructuralPts)) & " pts."
                End If
            End If
        End If
        ' tempint3 is reused here: it was the "has bridge" flag and becomes the number of bridged
        ' sides, which is at least 1 whenever this block runs.
        If (onlytown = False Or both = True) AndAlso tempint3 = 1 Then
            tempint3 = 0
            For tempint2 = 0 To 5
                If game.Data.HexObj(x, y).Bridge(tempint2) = True Then tempint3 = tempint3 + 1
            Next
            dam = Int(dam / tempint3) 'divide dam between loc and bridges
            For tempint2 = 0 To 5
                ' A bridge flag on a side without a river (RiverType -1) is skipped and takes no
                ' damage, although it still counted in the divisor above.
                If game.Data.HexObj(x, y).Bridge(tempint2) = True And game.Data.HexObj(x, y).RiverType(tempint2) > -1 Then
                    cost = CInt(game.Data.RuleVar(7) * game.Data.RiverTypeObj(game.Data.HexObj(x, y).RiverType(tempint2)).BridgeCostModifier)
                    game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & Trim(Str(dam)) & " vs Brid: " & Trim(Str(cost))
                    ' roll falls between half and all of the bridge's damage share; the Double
                    ' result is converted when stored in the Integer roll.
                    roll = Int(dam * 0.5 * Rnd()) + dam * 0.5
                    ' The bridge's resistance is rerolled between half and all of RuleVar(7) times
                    ' the river type's BridgeCostModifier. For example, a base of 8 gives 4..8, so
                    ' a share of 10 (roll 5..10) usually wins.
                    cost = Int((Rnd() * game.Data.RuleVar(7)) * game.Data.RiverTypeObj(game.Data.HexObj(x, y).RiverType(tempint2)).BridgeCostModifier * 0.5 + 0.5 * (game.Data.RuleVar(7)) * game.Data.RiverTypeObj(game.Data.HexObj(x, y).RiverType(tempint2)).BridgeCostModifier)
                    ' A rolled resistance of 9999 or more makes the bridge immune to damage.
                    If cost < 9999 Then
                        If roll > cost Then
                            game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & ". Bridge destroyed!"
                            game.Data.HexObj(x, y).Bridge(tempint2) = False
                            'and destroy bridge at other side of that one:
                            target = HexNeighbour(x, y, tempint2 + 1)
                            ' HexNeighbour and HexFacing use 1-based facings (1..6) while the
                            ' Bridge array is 0-based, hence the +1 and -1. Clearing the
                            ' neighbour's matching side keeps the two hexes' bridge flags
                            ' consistent.
                            game.Data.HexObj(target.x, target.y).Bridge(HexFacing(target.x, target.y, x, y) - 1) = False
                        Else
                            game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & ". Bridge has survived."
                        End If
                    Else
                        game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & ". Bridge is indestructable."
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns True as soon as any of the six sides has a bridge flag; river type is not checked.
    ''' </summary>
    Function HasHexBridge(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim temp3 As Integer
        For temp3 = 0 To 5
            If game.Data.HexObj(x, y).Bridge(temp3) = True Then Return True
        Next
        Return False
    End Function
#Region "Concentric and Subordinate bonuses"
    ''' <summary>
    ''' Only units exactly one hex from the order target count as attackers. The side each occupies
    ''' is marked in a ring that GetConcentricBonus reads in side order 0..5.
    ''' </summary>
    Function GetConcentricBonus2() As Single
        Dim neighbour As New Neighbours, x, y, tempint As Integer
        If game.EditObj.TempUnitList.counter > -1 Then
            For x = 0 To game.EditObj.TempUnitList.counter
                y = game.EditObj.TempUnitList.unr(x)
                If Distance(game.Data.UnitObj(y).X, game.Data.UnitObj(y).Y, game.EditObj.OrderX, game.EditObj.OrderY) = 1 Then
                    ' HexFacing returns 1..6, so 1 is subtracted to get the 0-based ring index;
                    ' several units on the same side just mark it again.
                    tempint = HexFacing(game.Data.UnitObj(y).X, game.Data.UnitObj(y).Y, game.EditObj.OrderX, game.EditObj.OrderY) : tempint = tempint - 1
                    neighbour.data(tempint) = 1 'neighbour that is attacking
                End If
            Next
        End If
        ' More than one command group halves the bonus inside GetConcentricBonus.
        If GetHQsInUnitList() > 1 Then Return GetConcentricBonus(neighbour, True) Else Return GetConcentricBonus(neighbour, False)
    End Function
    ''' <summary>
    ''' Counts changes in command group while walking TempUnitList. A group is the HQ of a normal
    ''' unit or the unit number of an HQ unit itself. An HQ and its subordinates give 1 in either
    ''' order, and an empty list gives 0.
    ''' </summary>
    Function GetHQsInUnitList()
        Dim tempint As Integer = -1, tempint2 As Integer = 0, x, y As Integer
        If game.EditObj.TempUnitList.counter > -1 Then
            For x = 0 To game.EditObj.TempUnitList.counter
                y = game.EditObj.TempUnitList.unr(x)
                If game.Data.UnitObj(y).IsHQ = False Then
                    If game.Data.UnitObj(y).HQ > -1 Then
                        If tempint = -1 Then
                            tempint = game.Data.UnitObj(y).HQ : tempint2 = tempint2 + 1
                        ElseIf tempint <> game.Data.UnitObj(y).HQ Then
                            tempint2 = tempint2 + 1
                        End If
                    Else
                        ' A unit with no HQ always counts as its own group and clears the
                        ' remembered group.
                        tempint = -1 : tempint2 = tempint2 + 1
                    End If
                Else
                    If tempint = -1 Then
                        tempint = y : tempint2 = tempint2 + 1
                    Else
                        If tempint <> y Then tempint2 = tempint2 + 1
                        tempint = y
                    End If
                End If
            Next
            Return tempint2
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Sides equal to -1 are empty. mode counts occupied sides, and lines, linez and squares hold
    ''' the empty runs after the 1st, 2nd and 3rd occupied side; empty sides after a 4th or later
    ''' attacker are not counted.
    ''' </summary>
    Function GetConcentricBonus(ByVal neighbour As Neighbours, ByVal multiplehq As Boolean) As Single
        Dim lines As Object = 0, linez As Object = 0, squares As Object = 0, z As Object, mode As Object = 0
        Dim nub1 As Object = 0
        For z = 0 To 5
            If neighbour.data(z) = -1 Then
                If mode = 1 Then lines = lines + 1
                If mode = 2 Then linez = linez + 1
                If mode = 3 Then squares = squares + 1
            Else
                mode = mode + 1
            End If
        Next
        ' Empty sides before the first occupied one wrap around and join the run of the last
        ' occupied side; with no attackers at all they only reach nub1, which is never used
        ' afterwards.
        For z = 0 To 5
            If neighbour.data(z) <> -1 Then Exit For
            If mode = 0 Then nub1 = nub1 + 1
            If mode = 1 Then lines = lines + 1
            If mode = 2 Then linez = linez + 1
            If mode = 3 Then squares = squares + 1
        Next
        'calculate nubs:
        Dim tempint1 As Object = 0, tempint2 As Object = 0, tempint3 As Object = 0, tempint4 As Object = 0
        ' tempint1..tempint4 count how many gaps have length 1, 2, 3 and 4. For example, attackers
        ' on sides 0 and 3 give gaps 2 and 2, so tempint2 = 2 and RuleVar(134) applies.
        If lines = 1 Then tempint1 = tempint1 + 1
        If lines = 2 Then tempint2 = tempint2 + 1
        If lines = 3 Then tempint3 = tempint3 + 1
        If lines = 4 Then tempint4 = tempint4 + 1
        If linez = 1 Then tempint1 = tempint1 + 1
        If linez = 2 Then tempint2 = tempint2 + 1
        If linez = 3 Then tempint3 = tempint3 + 1
        If linez = 4 Then tempint4 = tempint4 + 1
        If squares = 1 Then tempint1 = tempint1 + 1
        If squares = 2 Then tempint2 = tempint2 + 1
        If squares = 3 Then tempint3 = tempint3 + 1
        If squares = 4 Then tempint4 = tempint4 + 1
        Dim x As Single = 0
        ' A single gap of 4 means two adjacent attackers. One attacker gives a gap of 5 and
        ' matches no pattern, so its bonus stays 0 and the result is 1.
        If tempint1 = 0 And tempint2 = 0 And tempint3 = 0 And tempint4 = 1 Then x = game.Data.RuleVar(132)
        If tempint1 = 1 And tempint2 = 0 And tempint3 = 1 And tempint4 = 0 Then x = game.Data.RuleVar(133)
        If tempint1 = 0 And tempint2 = 2 And tempint3 = 0 And tempint4 = 0 Then x = game.Data.RuleVar(134)
        If tempint1 = 0 And tempint2 = 0 And tempint3 = 1 And tempint4 = 0 Then x = game.Data.RuleVar(134)
        If tempint1 = 1 And tempint2 = 1 And tempint3 = 0 And tempint4 = 0 Then x = game.Data.RuleVar(135)
        If tempint1 = 3 And tempint2 = 0 And tempint3 = 0 And tempint4 = 0 Then x = game.Data.RuleVar(136)
        If tempint1 = 0 And tempint2 = 1 And tempint3 = 0 And tempint4 = 0 Then x = game.Data.RuleVar(136)
        If tempint1 = 2 And tempint2 = 0 And tempint3 = 0 And tempint4 = 0 Then x = game.Data.RuleVar(137)
        ' With four attackers the gap after the fourth is not counted, so only the remaining gaps
        ' pick between RuleVar(136) and RuleVar(137).
        If tempint1 = 0 And tempint2 = 0 And tempint3 = 0 And tempint4 = 0 And mode = 4 Then x = game.Data.RuleVar(136)
        If tempint1 = 1 And tempint2 = 0 And tempint3 = 0 And tempint4 = 0 And mode = 4 Then x = game.Data.RuleVar(137)
        ' Five or six attackers override any gap pattern matched above.
        If mode = 5 Then x = game.Data.RuleVar(138)
        If mode = 6 Then x = game.Data.RuleVar(139)
        ' Returns a multiplier: 1 plus the rule bonus, or 1 plus half of it when several command
        ' groups attack. For example, a bonus of 0.4 gives 1.4, or 1.2 with several groups.
        If multiplehq = True Then x = 1 + x / 2 Else x = 1 + x
        Return x
    End Function
    ''' <summary>
    ''' Scans all units whose HQ equals hq, weighting subordinate HQs as 2 and other units as 1; for
    ''' example, three units and one HQ give 5.
    ''' </summary>
    Function GetNumberOfSubordinates(ByVal hq As Integer) As Integer
        Dim y, z As Integer
        For y = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(y).HQ = hq Then
                If game.Data.UnitObj(y).IsHQ Then z = z + 2 Else z = z + 1
            End If
        Next
        Return z
    End Function
#End Region
#End Region

#Region "Map Resizement"
    ''' <summary>
    ''' Grows the map by tempint columns on the right. Existing hexes are cloned out and back into a
    ''' new array, and the new columns get fresh HexClass objects.
    ''' </summary>
    Sub AddXToMap(ByVal tempint As Integer)
        Dim x, y, z, a As Integer
        Dim tempmap(,) As HexClass = New HexClass(game.Data.MapWidth, game.Data.MapHeight) {}
        a = game.Data.MapWidth
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                tempmap(x, y) = game.Data.HexObj(x, y).Clone
            Next
        Next
        'resize map
        game.Data.MapWidth = game.Data.MapWidth + tempint
        game.Data.HexObj = New HexClass(game.Data.MapWidth, game.Data.MapHeight) {}
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                If x > a Then game.Data.HexObj(x, y) = New HexClass(0, game.Data.RegimeCounter) Else game.Data.HexObj(x, y) = tempmap(x, y).Clone
            Next
        Next
        For z = 0 To game.Data.RegimeCounter
            ' ReDim without Preserve resizes these per-regime arrays and clears their old
            ' contents.
            ReDim game.Data.RegimeObj(z).HistoryForce(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(z).HistoryOwner(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(z).HistorySFType(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(z).AIVP(game.Data.MapWidth, game.Data.MapHeight)
            game.Data.RegimeObj(z).MapWidth = game.Data.MapWidth
            game.Data.RegimeObj(z).Mapheight = game.Data.MapHeight
        Next
    End Sub
    ''' <summary>
    ''' Calls AddXToMap to grow the map on the right first, then moves all existing content right by
    ''' tempint columns.
    ''' </summary>
    Sub AddXToMapLeft(ByVal tempint As Integer)
        Dim x, y, z As Integer
        Dim tempmap(,) As HexClass = New HexClass(game.Data.MapWidth, game.Data.MapHeight) {}
        Dim temp3 As Integer
        'resize map
        AddXToMap(tempint)
        'move all items to the right:
        For x = (game.Data.MapWidth - tempint) To 0 Step -1
            For y = 0 To game.Data.MapHeight
                ' Columns are walked from right to left so that each source column is copied
                ' before a later step overwrites it. Units and locations in the moved hex get
                ' their stored X updated to match.
                game.Data.HexObj(x + tempint, y) = game.Data.HexObj(x, y).Clone
                For z = 0 To game.Data.HexObj(x + tempint, y).UnitCounter
                    temp3 = game.Data.HexObj(x + tempint, y).UnitList(z) : game.Data.UnitObj(temp3).X = x + tempint : game.Data.UnitObj(temp3).Y = y
                Next
                z = game.Data.HexObj(x + tempint, y).Location : If z > -1 Then game.Data.LocObj(z).X = x + tempint : game.Data.LocObj(z).Y = y
                ' The vacated column is reset to an empty hex, so the leftmost tempint columns end
                ' up blank.
                game.Data.HexObj(x, y) = New HexClass(0, game.Data.RegimeCounter)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Removes the rightmost tempint columns. Units and locations there are deleted through
    ''' game.Data first, then the remaining hexes are copied into a smaller array.
    ''' </summary>
    Sub RemoveXToMap(ByVal tempint As Integer)
        Dim x, y, z, a As Integer
        Dim temp3 As Integer
        Dim tempmap(,) As HexClass = New HexClass(game.Data.MapWidth, game.Data.MapHeight) {}
        'first, remove all that is to be removed
        a = game.Data.MapWidth
        ' Walks from the last column back over exactly tempint columns.
        For x = a To a - tempint + 1 Step -1
            For y = 0 To game.Data.MapHeight
                z = game.Data.HexObj(x, y).UnitCounter
                ' The unit counter is read once and the unit list is walked from its highest index
                ' down to 0.
                Do Until z < 0
                    temp3 = game.Data.HexObj(x, y).UnitList(z) : game.Data.RemoveUnit(temp3, Nothing) : z -= 1
                Loop
                z = game.Data.HexObj(x, y).Location : If z > -1 Then game.Data.RemoveLoc(z)
            Next
        Next
        ' Copies all hexes, including the columns being dropped; only indices up to the new width
        ' are copied back below.
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                tempmap(x, y) = game.Data.HexObj(x, y).Clone
            Next
        Next
        'resize map
        game.Data.MapWidth = game.Data.MapWidth - tempint
        game.Data.HexObj = New HexClass(game.Data.MapWidth, game.Data.MapHeight) {}
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                game.Data.HexObj(x, y) = tempmap(x, y).Clone
            Next
        Next
        For z = 0 To game.Data.RegimeCounter
            ReDim game.Data.RegimeObj(z).HistoryForce(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(z).HistoryOwner(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(z).HistorySFType(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(z).AIVP(game.Data.MapWidth, game.Data.MapHeight)
            game.Data.RegimeObj(z).MapWidth = game.Data.MapWidth
            game.Data.RegimeObj(z).Mapheight = game.Data.MapHeight
        Next
        ' Selection, view corner and selected unit are reset because their old positions may lie
        ' in a removed column.
        game.SelectX = 0
        game.SelectY = 0
        game.CornerX = 0
        game.CornerY = 0
        game.EditObj.UnitSelected = -1
    End Sub

#End Region

End Class
