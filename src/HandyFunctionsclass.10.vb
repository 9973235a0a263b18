' Edits the shared game.Data map and answers map, production and upgrade queries from it. The
' resize routines first delete units and locations on removed hexes. They then move the surviving
' hexes, rewrite unit and location coordinates, rebuild HexObj at the new size through a temporary
' copy, and reallocate each regime's per-hex arrays to match. GetEstimatedProduction takes points
' from GetProdPtsForLoc, turns them into an item quantity and caps it by regime slots. The view
' routines choose a selected hex and derive CornerX/CornerY from the screen size, with SetCornerXY
' applied last to align and clamp them. The upgrade checks combine the SF type's upgrade target,
' cost and XP with the supply of the unit's HQ.
Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Removes tempint columns from the left edge of the map. Example: MapWidth 10 (columns 0-10)
    ''' and tempint 3 delete units and locations in columns 0-2, move columns 3-10 to 0-7 and set
    ''' MapWidth to 7.
    ''' </summary>
    Public Sub RemoveXToMapLeft(ByVal tempint As Integer)
        Dim x, y, u As Integer
        Dim HexObjTemp(,) As HexClass


        ' Sized to the old bounds; after the shift the kept columns sit at the low indices, so the
        ' old size is enough to hold them.
        ReDim HexObjTemp(game.Data.MapWidth, game.Data.MapHeight)
        'remove olf units at removed coordinate
        For x = 0 To tempint - 1
            For y = 0 To game.Data.MapHeight
                'remove any units
                For u = game.Data.HexObj(x, y).UnitCounter To 0 Step -1
                    ' Counts down from the last entry so each index stays inside the list even if
                    ' RemoveUnit shortens the hex's UnitList as it goes.
                    game.Data.RemoveUnit(game.Data.HexObj(x, y).UnitList(u))
                Next
                'remove location
                u = game.Data.HexObj(x, y).Location
                ' A Location of -1 marks a hex without a location; any other value is an index
                ' into LocObj.
                If u > -1 Then
                    game.Data.RemoveLoc(u)
                End If

            Next
        Next
        'now shift data for map in hexclass structure
        For x = tempint To game.Data.MapWidth
            ' Columns are copied from low to high x and the destination x - tempint is always
            ' lower than the source, so each source column is read before a later step writes over
            ' it.
            For y = 0 To game.Data.MapHeight
                ' A Clone is stored so the destination does not share an object with the source
                ' column, which stays in the array until the ReDim below drops it.
                game.Data.HexObj(x - tempint, y) = game.Data.HexObj(x, y).Clone

                ' Units and locations keep their own X/Y, so they are rewritten to follow the hex
                ' into its new column; otherwise they would still point at the old one.
                For u = 0 To game.Data.HexObj(x - tempint, y).UnitCounter
                    game.Data.UnitObj(game.Data.HexObj(x - tempint, y).UnitList(u)).X = x - tempint
                    game.Data.UnitObj(game.Data.HexObj(x - tempint, y).UnitList(u)).Y = y
                Next

                u = game.Data.HexObj(x - tempint, y).Location
                If u > -1 Then
                    game.Data.LocObj(u).X = x - tempint
                    game.Data.LocObj(u).Y = y
                End If

            Next
        Next
        'add new hexes
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                ' Snapshot taken at the old size, because the ReDim below discards everything held
                ' in HexObj.
                HexObjTemp(x, y) = game.Data.HexObj(x, y).Clone
            Next
        Next

        ' Shrinks only after the snapshot loop, which still needed the old width.
        game.Data.MapWidth -= tempint
        ReDim game.Data.HexObj(game.Data.MapWidth, game.Data.MapHeight)
        ' Only the first MapWidth+1 columns of the snapshot are restored; the trailing columns,
        ' left over from before the shift, are dropped.
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                game.Data.HexObj(x, y) = HexObjTemp(x, y).Clone
            Next
        Next

        ' ReDim without Preserve allocates empty arrays, so each regime's history, owner, SF type
        ' and AIVP data is reset rather than shifted along with the map.
        For u = 0 To game.Data.RegimeCounter
            ReDim game.Data.RegimeObj(u).HistoryForce(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(u).HistoryOwner(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(u).HistorySFType(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(u).AIVP(game.Data.MapWidth, game.Data.MapHeight)
            ' Keeps each regime's own map size in step with game.Data.
            game.Data.RegimeObj(u).MapWidth = game.Data.MapWidth
            game.Data.RegimeObj(u).Mapheight = game.Data.MapHeight

        Next u

        ' Selection, scroll corner and selected unit are reset because their old coordinates or
        ' indices may not exist on the smaller map.
        game.SelectX = 0
        game.SelectY = 0
        game.CornerX = 0
        game.CornerY = 0
        game.EditObj.UnitSelected = -1
    End Sub
    ''' <summary>
    ''' Adds tempint rows at the bottom of the map; existing hexes keep their coordinates, so no
    ''' unit or location needs updating. Example: MapHeight 4 and tempint 2 give rows 0-6, with rows
    ''' 5 and 6 created fresh.
    ''' </summary>
    Public Sub AddYToMap(ByVal tempint As Integer)
        Dim x, y, u, size As Integer
        Dim HexObjTemp(,) As HexClass
        'done this way to prevent previous hexes from being overwritten, creating a loop
        ReDim HexObjTemp(game.Data.MapWidth, game.Data.MapHeight)
        ' Last row index before growing; any row above it is new.
        size = game.Data.MapHeight
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                HexObjTemp(x, y) = game.Data.HexObj(x, y).Clone
            Next
        Next

        game.Data.MapHeight += tempint
        ' ReDim without Preserve empties HexObj, which is why the snapshot is taken first.
        ReDim game.Data.HexObj(game.Data.MapWidth, game.Data.MapHeight)
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                If y > size Then
                    ' New hexes get default HexClass(0, RegimeCounter) content.
                    game.Data.HexObj(x, y) = New HexClass(0, game.Data.RegimeCounter)
                Else
                    game.Data.HexObj(x, y) = HexObjTemp(x, y).Clone
                End If
            Next
        Next

        ' Per-regime per-hex arrays are reallocated empty at the new size.
        For u = 0 To game.Data.RegimeCounter
            ReDim game.Data.RegimeObj(u).HistoryForce(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(u).HistoryOwner(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(u).HistorySFType(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(u).AIVP(game.Data.MapWidth, game.Data.MapHeight)

        Next u

    End Sub
    ''' <summary>
    ''' Adds tempint rows at the top. AddYToMap first grows the grid at the bottom, then every
    ''' column is shifted down by tempint so the blank rows end up at y 0 to tempint-1.
    ''' </summary>
    Public Sub AddYToMapLeft(ByVal tempint As Integer)
        Dim x, y, u As Integer
        Dim HexObjTemp(,) As HexClass
        'done this way to prevent previous hexes from being overwritten, creating a loop
        ReDim HexObjTemp(game.Data.MapWidth, game.Data.MapHeight)

        ' Must run before the shift so HexObj already has room for rows up to the new MapHeight.
        AddYToMap(tempint)

        For x = 0 To game.Data.MapWidth
            'reverse shift
            For y = game.Data.MapHeight - tempint To 0 Step -1
                ' Rows are processed from the bottom up so each one is moved before a lower row
                ' overwrites it. Example: old MapHeight 4, tempint 2: rows 4,3,2,1,0 go to
                ' 6,5,4,3,2. Each source row is then reset to defaults; rows tempint and above are
                ' overwritten again by a later, lower source, so only rows 0 to tempint-1 stay
                ' blank.
                game.Data.HexObj(x, y + tempint) = game.Data.HexObj(x, y).Clone

                ' Units and locations in the moved hex take the new y; x is unchanged.
                For u = 0 To game.Data.HexObj(x, y + tempint).UnitCounter
                    Dim tempunr As Integer = game.Data.HexObj(x, y + tempint).UnitList(u)
                    game.Data.UnitObj(tempunr).X = x
                    game.Data.UnitObj(tempunr).Y = y + tempint
                Next
                'and location if any
                u = game.Data.HexObj(x, y + tempint).Location
                If u > -1 Then
                    game.Data.LocObj(u).X = x
                    game.Data.LocObj(u).Y = y + tempint
                End If

                'set added hexes to defaults
                game.Data.HexObj(x, y) = New HexClass(0, game.Data.RegimeCounter)
            Next
        Next

    End Sub
    ''' <summary>
    ''' Removes tempint rows from the bottom. Units and locations on those rows are deleted, then
    ''' HexObj is rebuilt at the smaller height from a snapshot; kept rows need no coordinate
    ''' changes because their y is unchanged.
    ''' </summary>
    Public Sub RemoveYToMap(ByVal tempint As Integer)
        Dim x, y, u, size, w As Integer
        Dim HexObjTemp(,) As HexClass


        ReDim HexObjTemp(game.Data.MapWidth, game.Data.MapHeight)
        size = game.Data.MapHeight
        'remove old units at removed coordinate
        For x = 0 To game.Data.MapWidth
            ' Walks the last tempint rows, e.g. MapHeight 10 and tempint 3 cover rows 10, 9 and 8.
            For y = game.Data.MapHeight To game.Data.MapHeight - tempint + 1 Step -1
                'remove any units
                For u = game.Data.HexObj(x, y).UnitCounter To 0 Step -1
                    ' Downward for the same reason as the unit removal in RemoveXToMapLeft.
                    game.Data.RemoveUnit(game.Data.HexObj(x, y).UnitList(u))
                Next
                'remove location
                w = game.Data.HexObj(x, y).Location
                If w > -1 Then
                    game.Data.RemoveLoc(w)
                End If
            Next
        Next
        'add new hexes
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                HexObjTemp(x, y) = game.Data.HexObj(x, y).Clone
            Next
        Next

        ' The snapshot above was taken at the old height; only rows 0 to the new MapHeight are
        ' copied back.
        game.Data.MapHeight -= tempint
        ReDim game.Data.HexObj(game.Data.MapWidth, game.Data.MapHeight)
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                If y > size Then
                    game.Data.HexObj(x, y) = New HexClass(0, game.Data.RegimeCounter)
                Else
                    game.Data.HexObj(x, y) = HexObjTemp(x, y).Clone
                End If
            Next
        Next

        ' Per-regime per-hex arrays are reallocated empty to the new bounds.
        For u = 0 To game.Data.RegimeCounter
            ReDim game.Data.RegimeObj(u).HistoryForce(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(u).HistoryOwner(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(u).HistorySFType(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(u).AIVP(game.Data.MapWidth, game.Data.MapHeight)

        Next u

        ' Selection and scroll corner may lie in the removed rows, so they are reset.
        game.SelectX = 0
        game.SelectY = 0
        game.CornerX = 0
        game.CornerY = 0
        game.EditObj.UnitSelected = -1
    End Sub
    ''' <summary>
    ''' Removes tempint rows from the top. It deletes units and locations in rows 0 to tempint-1,
    ''' shifts the remaining rows up and shrinks the grid. Example: MapHeight 10 and tempint 3 move
    ''' rows 3-10 to 0-7 and set MapHeight to 7.
    ''' </summary>
    Public Sub RemoveYToMapLeft(ByVal tempint As Integer)
        Dim x, y, u, size As Integer
        Dim HexObjTemp(,) As HexClass


        ReDim HexObjTemp(game.Data.MapWidth, game.Data.MapHeight)
        size = game.Data.MapHeight
        'remove old units at removed coordinate
        For x = 0 To game.Data.MapWidth
            For y = 0 To tempint - 1
                'remove any units
                For u = game.Data.HexObj(x, y).UnitCounter To 0 Step -1
                    game.Data.RemoveUnit(game.Data.HexObj(x, y).UnitList(u))
                Next
                'remove location
                u = game.Data.HexObj(x, y).Location
                If u > -1 Then
                    game.Data.RemoveLoc(u)
                End If
            Next
        Next
        'now shift data for map in hexclass structure
        For x = 0 To game.Data.MapWidth
            ' The upward shift copies from low to high y, so every source row is read before it
            ' becomes a destination.
            For y = tempint To game.Data.MapHeight
                game.Data.HexObj(x, y - tempint) = game.Data.HexObj(x, y).Clone

                ' Units and locations follow their hex to y - tempint.
                For u = 0 To game.Data.HexObj(x, y - tempint).UnitCounter
                    game.Data.UnitObj(game.Data.HexObj(x, y - tempint).UnitList(u)).X = x
                    game.Data.UnitObj(game.Data.HexObj(x, y - tempint).UnitList(u)).Y = y - tempint
                Next

                u = game.Data.HexObj(x, y - tempint).Location
                If u > -1 Then
                    game.Data.LocObj(u).X = x
                    game.Data.LocObj(u).Y = y - tempint
                End If

            Next
        Next
        'now add in new hexes
        For x = 0 To game.Data.MapWidth
            ' Snapshot at the old height before the ReDim below clears HexObj.
            For y = 0 To game.Data.MapHeight
                HexObjTemp(x, y) = game.Data.HexObj(x, y).Clone
            Next
        Next

        ' After this only rows 0 to the new MapHeight are restored, which drops the leftover
        ' bottom rows.
        game.Data.MapHeight -= tempint
        ReDim game.Data.HexObj(game.Data.MapWidth, game.Data.MapHeight)
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                If y > size Then
                    game.Data.HexObj(x, y) = New HexClass(0, game.Data.RegimeCounter)
                Else
                    game.Data.HexObj(x, y) = HexObjTemp(x, y).Clone
                End If
            Next
        Next

        For u = 0 To game.Data.RegimeCounter
            ReDim game.Data.RegimeObj(u).HistoryForce(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(u).HistoryOwner(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(u).HistorySFType(game.Data.MapWidth, game.Data.MapHeight)
            ReDim game.Data.RegimeObj(u).AIVP(game.Data.MapWidth, game.Data.MapHeight)

        Next u

        game.SelectX = 0
        game.SelectY = 0
        game.CornerX = 0
        game.CornerY = 0
        game.EditObj.UnitSelected = -1
    End Sub

    ''' <summary>
    ''' Returns the most specific name for a hex. A location's own name wins, then its location type
    ''' name, then a custom hex name, with the landscape type name as the fallback.
    ''' </summary>
    Public Function GetHexName(ByVal x As Integer, ByVal y As Integer) As String

        GetHexName = game.Data.LandscapeTypeObj(game.Data.HexObj(x, y).LandscapeType).Name
        If Len(game.Data.HexObj(x, y).Name) > 0 Then
            GetHexName = game.Data.HexObj(x, y).Name
        End If
        ' Any location overrides the hex name; if the location's own name is empty, its type name
        ' is used instead.
        If game.Data.HexObj(x, y).Location > -1 Then
            If Len(game.Data.LocObj(game.Data.HexObj(x, y).Location).Name) > 0 Then
                GetHexName = game.Data.LocObj(game.Data.HexObj(x, y).Location).Name
            Else
                GetHexName = game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(x, y).Location).Type).Name
            End If
        End If

    End Function
    ''' <summary>
    ''' Production points that one slot of a location yields. MaxProd of the location type is scaled
    ''' by the slot's ProdPercent, the people modifier, a positive regime ProdBonus and the
    ''' structural ratio, each rounded by CInt. Example: MaxProd 100 and ProdPercent 50 give 50;
    ''' ProdMod 1.2 gives 60; ProdBonus 10 gives 66; 50 of 100 structural points give 33.
    ''' </summary>
    Public Function GetProdPtsForLoc(ByVal locnr As Integer, ByVal slot As Integer, Optional ByVal AddRem As Boolean = False) As Integer
        Dim prodpoints As Integer
        Dim locType As Integer = game.Data.LocObj(locnr).Type
        Dim locpely As Integer = game.Data.LocObj(locnr).People
        Dim rgnr, rgpeople As Integer
        ' The hex's owning regime supplies the people group and the bonus. An unowned hex uses the
        ' location's own people as the group source and gets no bonus.
        If game.Data.HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime > -1 Then
            rgpeople = game.Data.RegimeObj(game.Data.HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime).People
            rgnr = game.Data.HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime
        Else
            rgpeople = locpely
            rgnr = -1
        End If

        'calculate average production
        prodpoints = game.Data.LocTypeObj(locType).MaxProd
        prodpoints = CInt(prodpoints * (game.Data.LocObj(locnr).ProdPercent(slot) / 100))
        ' ProdMod is indexed by the people group of the owning regime's people, so the same
        ' location can produce differently under different owners.
        prodpoints = CInt(CInt(prodpoints * game.Data.PeopleObj(locpely).ProdMod(game.Data.PeopleObj(rgpeople).PeopleGroup)))
        If rgnr > -1 Then
            ' Only bonuses above zero apply; zero or negative values leave production unchanged.
            If game.Data.RegimeObj(rgnr).ProdBonus > 0 Then
                prodpoints = CInt(prodpoints * ((game.Data.RegimeObj(rgnr).ProdBonus + 100) / 100))
            End If
        End If

        ' A damaged location produces in proportion to its remaining structure. Types with no
        ' structural points skip this step, which also keeps the divisor above zero.
        If game.Data.LocTypeObj(locType).StructuralPts > 0 Then
            prodpoints = CInt(prodpoints _
                * (CDbl(game.Data.LocObj(locnr).StructuralPts) / CDbl(game.Data.LocTypeObj(locType).StructuralPts)))
        End If

        ' The stored remainder is added after all scaling, so it is never multiplied.
        If AddRem Then
            prodpoints = prodpoints + game.Data.LocObj(locnr).ProdPointRemainder(slot)
        End If

        GetProdPtsForLoc = prodpoints

    End Function
    ''' <summary>
    ''' Same chain as GetProdPtsForLoc but with no slot: there is no ProdPercent scaling and no
    ''' remainder.
    ''' </summary>
    Public Function GetProdPtsForLoc2(ByVal locnr As Integer) As Integer
        Dim prodpoints As Integer
        Dim locType As Integer = game.Data.LocObj(locnr).Type
        Dim locpely As Integer = game.Data.LocObj(locnr).People
        Dim rgnr, rgpeople As Integer
        If game.Data.HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime > -1 Then
            rgpeople = game.Data.RegimeObj(game.Data.HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime).People
            rgnr = game.Data.HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime
        Else
            rgpeople = locpely
            rgnr = -1
        End If
        'calculate average production
        prodpoints = game.Data.LocTypeObj(locType).MaxProd
        prodpoints = CInt(CInt(prodpoints * game.Data.PeopleObj(locpely).ProdMod(game.Data.PeopleObj(rgpeople).PeopleGroup)))


        If rgnr > -1 Then
            If game.Data.RegimeObj(rgnr).ProdBonus > 0 Then
                prodpoints = CInt(prodpoints * ((game.Data.RegimeObj(rgnr).ProdBonus + 100) / 100))
            End If
        End If

        If game.Data.LocTypeObj(locType).StructuralPts > 0 Then
            prodpoints = CInt(prodpoints _
                * (CDbl(game.Data.LocObj(locnr).StructuralPts) / CDbl(game.Data.LocTypeObj(locType).StructuralPts)))
        End If



        GetProdPtsForLoc2 = prodpoints

    End Function

    ''' <summary>
    ''' Estimated quantity of the item in one production slot, rounded to one decimal. Points come
    ''' from GetProdPtsForLoc without its remainder and may add, or consist only of, the slot's
    ''' ProdPointRemainder. They are scaled for supply or resistance-point items and divided by the
    ''' item's ProdWeight. The result is then capped by the regime slots of the current regime.
    ''' </summary>
    Public Function GetEstimatedProduction(ByVal prodslot As Integer, ByVal locnr As Integer _
                    , ByVal withremainder As Boolean, ByVal onlyremainder As Boolean, Optional ByVal dontshowregvar As Boolean = False) As Double
        Dim prodpoints As Integer
        Dim prodweight As Integer
        Dim qtySFproduced As Double
        Dim poss As Integer
        Dim aval As Integer
        Dim slotnr As Integer
        Dim itemnr As Integer
        Dim locType As Integer = game.Data.LocObj(locnr).Type
        Dim raval As Integer

        qtySFproduced = 0
        slotnr = prodslot
        itemnr = game.Data.LocObj(locnr).Production(slotnr)
        ' With onlyremainder set, prodpoints still holds its default 0, so the estimate rests on
        ' the remainder alone and withremainder has no effect.
        If onlyremainder = False Then
            prodpoints = GetProdPtsForLoc(locnr, prodslot)
            If withremainder = True Then
                prodpoints = prodpoints + game.Data.LocObj(locnr).ProdPointRemainder(slotnr)
            End If
        Else
            prodpoints = prodpoints + game.Data.LocObj(locnr).ProdPointRemainder(slotnr)
        End If

        'check for and increase production of supplies
        If game.Data.ItemTypeObj(game.Data.LocObj(locnr).Production(slotnr)).IsSupply = True Then
            ' The CSng result is stored back into the Integer prodpoints, so any fraction from the
            ' multiplier is rounded away.
            prodpoints = CSng(prodpoints * game.Data.SupplyMultiplier)
        End If
        'increase resistancepts
        If game.Data.ItemTypeObj(game.Data.LocObj(locnr).Production(slotnr)).IsResPt Then
            prodpoints = CSng(prodpoints * game.Data.PPMultiplier)
        End If
        prodweight = game.Data.ItemTypeObj(itemnr).ProdWeight
        ' Floating-point division, e.g. 66 points with ProdWeight 20 give 3.3.
        qtySFproduced = prodpoints / prodweight

        qtySFproduced = Math.Round(qtySFproduced, 1)

        If dontshowregvar = False Then
            ' game.Data.Turn is used as the index of the regime whose slots are checked; a
            ' negative value skips the cap.
            If game.Data.Turn > -1 Then
                ' Each of the five cost entries that has a slot index and a positive quantity
                ' limits output to whole items the regime can pay for. Example: RegimeSlot 25 and
                ' cost qty 10 give Int(2.5) = 2, so 3.3 drops to 2. A slot holding 0 or less caps
                ' output at 0.
                For aval = 0 To 4
                    If game.Data.ItemTypeObj(itemnr).RegimeSlotsCost(aval) > -1 _
                         And game.Data.ItemTypeObj(itemnr).RegimeSlotsCostQty(aval) > 0 Then

                        raval = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(itemnr).RegimeSlotsCost(aval))
                        If raval > 0 Then
                            poss = Int(raval / game.Data.ItemTypeObj(itemnr).RegimeSlotsCostQty(aval))
                        Else
                            poss = 0
                        End If

                        If qtySFproduced > poss Then
                            qtySFproduced = poss
                        End If
                    End If
                Next
            End If
        End If

        GetEstimatedProduction = qtySFproduced

    End Function
    ''' <summary>
    ''' Counts HQ units in the hex other than currentunr; a currentunr that is not in the hex counts
    ''' every HQ. An empty hex has UnitCounter below 0 and returns 0.
    ''' </summary>
    Public Function NumberOfOtherHQinHex(ByVal x As Integer, ByVal y As Integer, ByVal currentunr As Integer) As Integer
        Dim i As Integer
        Dim tempunr As Integer
        NumberOfOtherHQinHex = 0
        If game.Data.HexObj(x, y).UnitCounter < 0 Then
            NumberOfOtherHQinHex = 0
            Exit Function
        End If
        For i = 0 To game.Data.HexObj(x, y).UnitCounter
            tempunr = game.Data.HexObj(x, y).UnitList(i)

            If tempunr <> currentunr Then
                If game.Data.UnitObj(tempunr).IsHQ Then
                    NumberOfOtherHQinHex = NumberOfOtherHQinHex + 1
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns the index of an HQ in the hex other than currentunr, or -1. When several qualify,
    ''' the last one in UnitList order wins, because the loop keeps overwriting the result.
    ''' </summary>
    Public Function IDOfOtherHQinHex(ByVal x As Integer, ByVal y As Integer, ByVal currentunr As Integer) As Integer
        Dim i As Integer
        Dim tempunr As Integer
        IDOfOtherHQinHex = -1
        If game.Data.HexObj(x, y).UnitCounter < 0 Then
            IDOfOtherHQinHex = -1
            Exit Function
        End If
        For i = 0 To game.Data.HexObj(x, y).UnitCounter
            tempunr = game.Data.HexObj(x, y).UnitList(i)

            If tempunr <> currentunr Then
                If game.Data.UnitObj(tempunr).IsHQ Then
                    IDOfOtherHQinHex = tempunr
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Makes unit unr a copy of unit funr by removing unr's SFs, copying funr's orders, supply and
    ''' HQ fields and adding a matching set of SFs. unr keeps its own position and regime.
    ''' </summary>
    Public Sub CopyUnit(ByVal unr As Integer, ByVal funr As Integer, Optional ByVal CopyName As Boolean = True)
        Dim i As Integer
        Dim j As Integer
        Dim sfnr As Integer

        ' Removes from the last SF down so the remaining indices stay valid while RemoveSF edits
        ' SFList.
        For i = game.Data.UnitObj(unr).SFCount To 0 Step -1
            game.Data.UnitObj(unr).RemoveSF(game.Data.UnitObj(unr).SFList(i))
        Next
        If CopyName = True Then
            game.Data.UnitObj(unr).Name = game.Data.UnitObj(funr).Name
        End If


        'copy unit settings
        game.Data.UnitObj(unr).SODefendPercent = game.Data.UnitObj(funr).SODefendPercent
        game.Data.UnitObj(unr).SOInterceptRdnStop = game.Data.UnitObj(funr).SOInterceptRdnStop
        game.Data.UnitObj(unr).SOSupReqPercent = game.Data.UnitObj(funr).SOSupReqPercent
        game.Data.UnitObj(unr).Supply = game.Data.UnitObj(funr).Supply
        game.Data.UnitObj(unr).IsHQ = game.Data.UnitObj(funr).IsHQ
        game.Data.UnitObj(unr).HQ = game.Data.UnitObj(funr).HQ
        ' For a unit whose X is -1, the copied standing orders are replaced by 50/100/100.
        If game.Data.UnitObj(unr).X = -1 Then
            game.Data.UnitObj(unr).SODefendPercent = 50
            game.Data.UnitObj(unr).SOInterceptRdnStop = 100
            game.Data.UnitObj(unr).SOSupReqPercent = 100
        End If
        With game.Data.UnitObj(funr)
            If .SFCount > -1 Then
                For i = 0 To .SFCount
                    sfnr = .SFList(i)


                    With game.Data.SFObj(sfnr)
                        ' Adds an SF to unr with the source SF's type, people, quantity,
                        ' experience, readiness, AP and morale; the remaining arguments are fixed.
                        game.HandyFunctionsObj.AddTroops(unr, .Type, .People, .Qty, .Xp, .Rdn, .Ap _
                            , .Mor, -1, 0, 0, 0)

                        ' The SF at the end of unr's SFList is taken to be the one just added. It
                        ' receives the source's entrenchment, which is not among AddTroops'
                        ' arguments.
                        j = game.Data.UnitObj(unr).SFList(game.Data.UnitObj(unr).SFCount)
                        game.Data.SFObj(j).CurrentEntrench = .CurrentEntrench
                    End With

                Next
            End If

        End With

    End Sub
    ''' <summary>
    ''' Returns one more than the highest PreDef in use, so the result matches no existing unit;
    ''' units with PreDef -1 are ignored. Example: PreDefs 0, 3 and -1 give 4. With no units, or
    ''' none predefined, the result is 0.
    ''' </summary>
    Public Function GetNextPreDefNr() As Integer
        '***this finds next available preDefNr

        Dim x As Integer

        GetNextPreDefNr = 0
        If game.Data.UnitCounter > -1 Then
            For x = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(x).PreDef > -1 Then
                    If game.Data.UnitObj(x).PreDef >= GetNextPreDefNr Then
                        GetNextPreDefNr = game.Data.UnitObj(x).PreDef + 1
                    End If
                End If
            Next
        Else
            Exit Function
        End If

    End Function
    ''' <summary>
    ''' Centres the view on regime regnr's location with the most structural points. The scan runs
    ''' column by column with a strict &gt;, so on ties the first such hex wins. Starting the marker
    ''' at -1 lets a location with 0 points qualify, and a regime with no locations selects hex 0,0.
    ''' </summary>
    Public Sub SetInitialXY(ByVal regnr As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim loc As Integer
        Dim highestmarker As Integer = -1
        Dim selectx As Integer = 0
        Dim selecty As Integer = 0

        'find highest structural points and set selectx and selecty to that
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                If game.Data.HexObj(x, y).Regime = regnr Then
                    loc = game.Data.HexObj(x, y).Location
                    If loc > -1 Then
                        If game.Data.LocObj(loc).StructuralPts > highestmarker Then
                            highestmarker = game.Data.LocObj(loc).StructuralPts
                            selectx = x
                            selecty = y
                        End If
                    End If
                End If
            Next
        Next


        ' The following CornerX line subtracts half the visible columns; by precedence it is
        ' SelectX - ((ScreenWidth-200)/2)/53. Example: ScreenWidth 1280 and SelectX 30 give 30 -
        ' 540/53 ≈ 19.8, rounded to 20.
        game.SelectX = selectx
        game.SelectY = selecty
        'set cornerXY
        game.CornerX = CInt(game.SelectX - (((game.ScreenWidth - 200) / 2)) / 53)
        ' 265 pixels of height are left out of the map area, or 365 in round 0, the same figures
        ' SetCornerXY uses.
        Dim height As Integer = 265
        If game.Data.Round = 0 Then
            height = height + 100
        End If
        ' Example: ScreenHeight 1024, round 1 and SelectY 20 give (1024-265)/2/48 ≈ 7.9, so
        ' CornerY = CInt(12.1) = 12.
        game.CornerY = CInt(game.SelectY - ((game.ScreenHeight - height) / 2) / 48)
        If game.CornerX < 0 Then
            game.CornerX = 0
        End If
        If game.CornerY < 0 Then
            game.CornerY = 0
        End If
        ' SetCornerXY then keeps the view inside the map and makes both corner values even.
        SetCornerXY()

    End Sub
    ''' <summary>
    ''' Centres the view on the current selection like SetInitialXY, but halves the full ScreenWidth
    ''' instead of ScreenWidth - 200.
    ''' </summary>
    Public Sub SetcornerXY2()
        'set cornerXY

        game.CornerX = CInt(game.SelectX - ((game.ScreenWidth / 2)) / 53)
        Dim height As Integer = 265
        If game.Data.Round = 0 Then
            height = height + 100
        End If
        game.CornerY = CInt(game.SelectY - ((game.ScreenHeight - height) / 2) / 48)

        If game.CornerX < 0 Then
            game.CornerX = 0
        End If
        If game.CornerY < 0 Then
            game.CornerY = 0
        End If
        SetCornerXY()
    End Sub
    ''' <summary>
    ''' Moves CornerX/CornerY back so the view does not run past the map's right and bottom edges,
    ''' makes both even and clamps them at 0. The view holds (ScreenWidth-200)/53 columns and
    ''' (ScreenHeight-265, or -365 in round 0)/48 rows.
    ''' </summary>
    Public Sub SetCornerXY()
        'this sub sets the cornerX and cornerY 
        Dim hexwidth As Integer
        Dim hexheight As Integer
        Dim remainwidth As Integer
        Dim remainheight As Integer
        Dim height As Integer = 265
        If game.Data.Round = 0 Then
            height = height + 100
        End If

        hexwidth = game.ScreenWidth - 200
        hexwidth = CInt(hexwidth / 53)
        hexheight = game.ScreenHeight - height
        hexheight = CInt(hexheight / 48)

        'if display hexes cover more than remaening width, then adjust cornerx
        remainwidth = game.Data.MapWidth - game.CornerX
        remainheight = game.Data.MapHeight - game.CornerY
        ' Example: MapWidth 50, CornerX 45 and 20 visible columns leave only 5 columns, so CornerX
        ' becomes 45 - 15 + 2 = 32.
        If hexwidth > remainwidth Then
            game.CornerX = game.CornerX - (hexwidth - remainwidth) + 2
        End If
        'if display hexes cover more than remaening height, then adjust cornerY
        If hexheight > remainheight Then
            game.CornerY = game.CornerY - (hexheight - remainheight) + 1
        End If

        'if map displaywidth starts on a unit hexrow then
        'add +1 to cornerx,top leftmost hex is unit
        If (game.CornerX + 10) Mod 2 > 0 Then
            ' VB Mod keeps the sign of the left operand, so -1 Mod 2 is -1 and would fail the > 0
            ' test; adding 10 keeps small negative corners positive. An odd corner moves up by
            ' one, e.g. 31 becomes 32.
            game.CornerX += 1
        End If

        'if map displayheight starts on a unit hexrow then
        'add +1 to cornerY, left top hex is unit
        If (game.CornerY + 10) Mod 2 > 0 Then
            game.CornerY += 1
        End If

        ' Clamping comes last, so a map narrower than the view starts at column 0; 0 is even, so
        ' the alignment holds.
        If game.CornerX < 0 Then
            game.CornerX = 0
        End If
        If game.CornerY < 0 Then
            game.CornerY = 0
        End If

    End Sub
    ''' <summary>
    ''' Runs recon at hex x,y for unit unr's regime by passing the unit to
    ''' SetHexReconAndZOCUnitMoves with -1,-1 as the first coordinates and all three flags False.
    ''' </summary>
    Public Sub DoAirRecon(ByVal x As Integer, ByVal y As Integer, ByVal tot As Integer, ByVal unr As Integer)

        SetHexReconAndZOCUnitMoves(-1, -1, x, y, game.Data.UnitObj(unr).Regime, unr, False, False, False)

    End Sub

    ''' <summary>
    ''' Tells whether the SF can be upgraded at all, with no supply check. Its type needs an upgrade
    ''' target within SFTypeCounter, the SF's Xp must reach UpgradeXP, and the target must accept
    ''' the SF's people group. The unit's regime must be able to produce an item yielding the target
    ''' type, and unless DontCheckHQ is set the unit must be an HQ or have one.
    ''' </summary>
    Public Function CanUpgrade(ByVal sfnr As Integer, ByVal unr As Integer, Optional _
                                ByVal DontCheckHQ As Boolean = False) As Boolean
        'this function returns IF an sf of a certain type CAN be upgraded 
        Dim cost As Integer
        Dim hq As Integer
        Dim upgradeto As Integer
        Dim i As Integer
        Dim found As Integer
        Dim peoplegroup As Integer
        Dim people As Integer

        If sfnr > -1 Then
            people = game.Data.SFObj(sfnr).People
            peoplegroup = game.Data.PeopleObj(people).PeopleGroup
        End If
        upgradeto = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeToo
        cost = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeCost
        Dim minxp As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeXP
        Dim maxqty As Integer = 0
        If upgradeto = -1 Then Return False
        If upgradeto > game.Data.SFTypeCounter Then Return False
        If minxp > game.Data.SFObj(sfnr).Xp Then Return False
        If game.Data.SFTypeObj(upgradeto).PeopleGroup(peoplegroup) = False Then Return False

        ' found becomes 1 if any item type whose IsSFType equals the target passes CanProduceItem
        ' for the unit's regime and the SF's people; the loop checks every item type.
        found = 0 : Dim cprr As CanProduceItemResult
        For i = 0 To game.Data.ItemTypeCounter
            If game.Data.ItemTypeObj(i).IsSFType = upgradeto Then

                cprr = CanProduceItem(-1, game.Data.UnitObj(unr).Regime, i, game.Data.SFObj(sfnr).People, False, False)
                If cprr.result = True Then
                    found = 1
                End If


            End If
        Next
        If found = 0 Then Return False

        If DontCheckHQ = False Then
            If game.Data.UnitObj(unr).IsHQ = True Then
                hq = unr
            Else
                hq = game.Data.UnitObj(unr).HQ
            End If
            If hq = -1 Then Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Supply cost of upgrading qty of the SF: CInt(UpgradeCost * qty / RuleVar(77)). It is -1 if
    ''' the XP, people group or HQ check fails. Example: cost 20, qty 5 and RuleVar(77) 10 give 10.
    ''' </summary>
    Public Function CanUpgradeCost(ByVal sfnr As Integer, ByVal unr As Integer, ByVal qty As Integer) As Integer
        'this function returns IF an sf of a certain type CAN be upgraded 
        'it returns -1 if NOT possible, or cost of one upgrade when possible
        Dim cost As Integer
        Dim hq As Integer
        Dim upgradeto As Integer
        Dim found As Integer
        Dim peoplegroup As Integer
        Dim people As Integer

        people = game.Data.SFObj(sfnr).People
        peoplegroup = game.Data.PeopleObj(people).PeopleGroup
        upgradeto = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeToo
        cost = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeCost


        Dim minxp As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeXP
        Dim maxqty As Integer = 0

        If minxp > game.Data.SFObj(sfnr).Xp Then Return -1
        If game.Data.SFTypeObj(upgradeto).PeopleGroup(peoplegroup) = False Then Return -1

        If game.Data.UnitObj(unr).IsHQ = True Then
            hq = unr
        Else
            hq = game.Data.UnitObj(unr).HQ
        End If
        If hq = -1 Then Return -1

        maxqty = CInt(cost * qty / game.Data.RuleVar(77))
        Return maxqty
    End Function
    ''' <summary>
    ''' How many SFs the supply of HQ hq can pay to upgrade: Int(Supply / (UpgradeCost /
    ''' RuleVar(77))). Example: supply 100, cost 20 and RuleVar(77) 10 give 100 / 2 = 50. Returns -1
    ''' without an HQ and 9999 for a cost below 1, which also keeps the divisor above zero.
    ''' </summary>
    Public Function CanUpgradeMax(ByVal sfnr As Integer, ByVal unr As Integer, ByVal hq As Integer) As Integer
        'this function returns what is the max of SFs that can be upgraded based on supply
        'it returns -1 if NOT possible
        Dim cost As Integer
        Dim upgradeto As Integer
        Dim found As Integer
        Dim peoplegroup As Integer
        Dim people As Integer

        people = game.Data.SFObj(sfnr).People
        peoplegroup = game.Data.PeopleObj(people).PeopleGroup
        upgradeto = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeToo
        cost = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeCost


        Dim minxp As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeXP
        Dim maxqty As Integer = 0

        If hq = -1 Then Return -1
        If cost < 1 Then Return 9999


        Return CInt(Int(game.Data.UnitObj(hq).Supply / (cost / game.Data.RuleVar(77))))
    End Function
    ''' <summary>
    ''' Supply held by the unit if it is an HQ, otherwise by its HQ; -1 when it has neither.
    ''' </summary>
    Public Function HQSupply(ByVal unr As Integer) As Integer
        Dim hq As Integer
        If game.Data.UnitObj(unr).IsHQ = True Then
            hq = unr
        Else
            hq = game.Data.UnitObj(unr).HQ
        End If
        If hq = -1 Then Return -1

        Return game.Data.UnitObj(hq).Supply
    End Function
    ''' <summary>
    ''' Overload chosen when an Integer quantity is passed. Besides the XP, people group and HQ
    ''' checks, it returns True only if the HQ's supply covers CInt(UpgradeCost * qty /
    ''' RuleVar(77)). Example: cost 20, qty 5 and RuleVar(77) 10 need 10 supply.
    ''' </summary>
    Public Function CanUpgrade(ByVal sfnr As Integer, ByVal unr As Integer, ByVal qty As Integer) As Boolean
        'this function returns IF an sf of a certain type CAN be upgraded 
        Dim cost As Integer
        Dim hq As Integer
        Dim upgradeto As Integer
        Dim found As Integer
        Dim peoplegroup As Integer
        Dim people As Integer

        people = game.Data.SFObj(sfnr).People
        peoplegroup = game.Data.PeopleObj(people).PeopleGroup
        upgradeto = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeToo
        cost = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeCost
        Dim minxp As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeXP
        Dim maxqty As Integer = 0

        If minxp > game.Data.SFObj(sfnr).Xp Then Return False
        If game.Data.SFTypeObj(upgradeto).PeopleGroup(peoplegroup) = False Then Return False



        If game.Data.UnitObj(unr).IsHQ = True Then
            hq = unr
        Else
            hq = game.Data.UnitObj(unr).HQ
        End If
        If hq = -1 Then Return False

        cost = CInt(cost * qty / game.Data.RuleVar(77))

        If game.Data.UnitObj(hq).Supply >= cost Then Return True


        Return False


    End Function
End Class
