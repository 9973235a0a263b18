' Gathers game-rule helpers that read and sometimes change the shared game.Data model, most of
' them working on integer indexes into its unit, subformation, type, regime and hex arrays.
' Several walk a unit's SFList and total a per-type value times Qty, which is how capacity,
' interdiction, staff and power points are computed; GetStaffPercent then compares a unit's own
' staff points against the power of the group it heads. MakeSupplyLayer and MakeSupplyLayer2 reset
' game.EditObj.TempSup, call MakeMovePrediction2 and copy its TempValue and TempCameFrom results
' into the supply layer. Setup routines such as SFCopyDataFrom, DoResMod and RedimStats rewrite
' type data, research costs, statistics arrays and river edges in place, so the order and number
' of times they run affects the data.
Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Returns 0 when the two subformations belong to different people; otherwise returns the
    ''' smaller of their two quantities, so Qty 5 and Qty 3 gives 3.
    ''' </summary>
    Function CanSwap(ByVal sfnr1 As Integer, ByVal sfnr2 As Integer) As Integer
        Dim grensf1 As Integer
        Dim grensf2 As Integer
        Dim qtychange As Integer = 0
        If game.Data.SFObj(sfnr1).People <> game.Data.SFObj(sfnr2).People Then Return 0
        grensf1 = game.Data.SFTypeObj(game.Data.SFObj(sfnr1).Type).UnitGroup
        grensf2 = game.Data.SFTypeObj(game.Data.SFObj(sfnr2).Type).UnitGroup

        ' The result starts at the first Qty and drops to the second only when that one is lower,
        ' which yields the minimum.
        qtychange = game.Data.SFObj(sfnr1).Qty
        If game.Data.SFObj(sfnr2).Qty < qtychange Then qtychange = game.Data.SFObj(sfnr2).Qty

        Return qtychange
    End Function

    ''' <summary>
    ''' Picks the unit in hex (x, y) that receives naval production, or creates one. The passes run
    ''' in a fixed order, and each returns as soon as it finds a match. Within a pass the last
    ''' matching unit in UnitList wins, because later matches overwrite bestfoundunit. The method
    ''' returns -1 only when no unit fits and the regime cannot afford a new one.
    ''' </summary>
    Function GetNavyUnitForProduction(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim bestfoundunit As Integer = -1
        Dim tempint As Integer
        Dim locnr As Integer
        Dim testunit As Integer


        ' The hex must hold a location, which is needed later for its HQ. If it does not, a
        ' message box is shown and End stops the whole application.
        locnr = game.Data.HexObj(x, y).Location
        If locnr = -1 Then
            MsgBox("Location does not exist", MsgBoxStyle.OkOnly, "Advanced Tactics")
            End
        End If

        'look for new HQ set up in this the hex this round end build new unit
        If game.Data.HexObj(x, y).UnitCounter > -1 Then
            For tempint = 0 To game.Data.HexObj(x, y).UnitCounter
                testunit = game.Data.HexObj(x, y).UnitList(tempint)
                ' First pass: any HQ standing in the hex is used directly, whatever its load or
                ' its kind of subformations.
                If game.Data.UnitObj(testunit).IsHQ = True Then bestfoundunit = testunit
            Next tempint
        End If

        'search for HQ first
        If bestfoundunit > -1 Then Return bestfoundunit

        If game.Data.HexObj(x, y).UnitCounter > -1 Then
            For tempint = 0 To game.Data.HexObj(x, y).UnitCounter
                testunit = game.Data.HexObj(x, y).UnitList(tempint)
                ' Second pass: the unit must already contain a navy subformation (HasUnitNavySF)
                ' and have room, meaning SFCount + PassengerCounter + 1 is below 6. For example,
                ' SFCount 3 with PassengerCounter 1 gives 5 and qualifies, while SFCount 4 with
                ' PassengerCounter 1 gives 6 and does not.
                If (game.Data.UnitObj(testunit).SFCount + game.Data.UnitObj(testunit).PassengerCounter + 1 < 6 Or game.Data.UnitObj(testunit).IsHQ = True) AndAlso HasUnitNavySF(testunit) Then
                    bestfoundunit = testunit
                End If
            Next tempint
        End If

        If bestfoundunit > -1 Then Return bestfoundunit

        ' Human regimes prefer a unit that has room and is attached to the location's HQ, and then
        ' fall back to any unit with room. AI regimes skip the HQ test.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            'pick unit first in order of attack unit, hq unit, sf unit
            'process attack sf
            If game.Data.HexObj(x, y).UnitCounter > -1 Then
                For tempint = 0 To game.Data.HexObj(x, y).UnitCounter
                    testunit = game.Data.HexObj(x, y).UnitList(tempint)
                    If game.Data.UnitObj(testunit).HQ = game.Data.LocObj(locnr).HQ Then
                        If game.Data.UnitObj(testunit).SFCount + game.Data.UnitObj(testunit).PassengerCounter + 1 < 6 Or game.Data.UnitObj(testunit).IsHQ = True Then
                            bestfoundunit = testunit
                        End If
                    End If
                Next tempint
            End If

            'search for unit with capacity later
            If bestfoundunit > -1 Then Return bestfoundunit

            'search for in hq with any unit
            If game.Data.HexObj(x, y).UnitCounter > -1 Then
                For tempint = 0 To game.Data.HexObj(x, y).UnitCounter
                    testunit = game.Data.HexObj(x, y).UnitList(tempint)
                    If game.Data.UnitObj(testunit).SFCount + game.Data.UnitObj(testunit).PassengerCounter + 1 < 6 Or game.Data.UnitObj(testunit).IsHQ = True Then
                        bestfoundunit = testunit
                    End If
                Next tempint
            End If

            'search for any unit regardless of hq
            If bestfoundunit > -1 Then Return bestfoundunit
        Else
            'it is an AI so ignore hq
            If game.Data.HexObj(x, y).UnitCounter > -1 Then
                For tempint = 0 To game.Data.HexObj(x, y).UnitCounter
                    testunit = game.Data.HexObj(x, y).UnitList(tempint)
                    ' For the AI, only units with SFCount -1 and an AIUnitGoal of 8, 9 or 10 are
                    ' accepted. The room test follows.
                    If game.Data.UnitObj(testunit).SFCount = -1 And (game.Data.UnitObj(testunit).AIUnitGoal = 8 Or game.Data.UnitObj(testunit).AIUnitGoal = 9 Or game.Data.UnitObj(testunit).AIUnitGoal = 10) Then
                        If game.Data.UnitObj(testunit).SFCount + game.Data.UnitObj(testunit).PassengerCounter + 1 < 6 Or game.Data.UnitObj(testunit).IsHQ = True Then
                            bestfoundunit = testunit
                        End If
                    End If
                Next tempint
            End If

            If bestfoundunit > -1 Then Return bestfoundunit
        End If

        'we did not find any unit so create a new unit only if you have enough resource
        If game.Data.RegimeObj(game.Data.HexObj(x, y).Regime).ResPts >= game.Data.RuleVar(46) Then
            game.ProcessingObj.NewUnit(x, y, False, game.Data.HexObj(x, y).Regime)
            ' The newest unit is taken to be the one at index UnitCounter right after NewUnit. It
            ' is attached to the location's HQ, and SetAPToZero is set to 1.
            testunit = game.Data.UnitCounter
            game.Data.UnitObj(testunit).HQ = game.Data.LocObj(game.Data.HexObj(x, y).Location).HQ
            game.Data.UnitObj(testunit).SetAPToZero = 1
        Else
            testunit = -1
        End If

        Return testunit
    End Function

    ''' <summary>
    ''' Adds the four ProdPercent slots (0 to 3) of the location. The total is not capped, so it can
    ''' exceed 100 if the slots do.
    ''' </summary>
    Function GetProdTotalPercent(ByVal locnr As Integer) As Integer

        Dim i As Integer
        Dim j As Integer

        For i = 0 To 3
            j += game.Data.LocObj(locnr).ProdPercent(i)
        Next i

        Return j
    End Function

    ''' <summary>
    ''' Adds Cap times Qty for each subformation whose type matches the given theater. A unit with
    ''' no subformations (SFCount -1) returns 0.
    ''' </summary>
    Function GetCapPts(ByVal unr As Integer, ByVal theater As Integer) As Integer

        Dim i As Integer
        Dim sfnr As Integer
        Dim sftypenr As Integer
        Dim cappts As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                sftypenr = game.Data.SFObj(sfnr).Type
                If game.Data.SFTypeObj(sftypenr).Theater = theater Then
                    cappts = cappts + game.Data.SFTypeObj(sftypenr).Cap * game.Data.SFObj(sfnr).Qty
                End If
            Next i
        End If

        Return cappts

    End Function

    ''' <summary>
    ''' Same summing pattern as GetCapPts, but it uses PowerPts. It counts only types with Theater 2
    ''' that are not BackBench.
    ''' </summary>
    Function GetInterdictPower(ByVal unr As Integer) As Integer

        Dim i As Integer
        Dim sfnr As Integer
        Dim sftypenr As Integer
        Dim powerpts As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                sftypenr = game.Data.SFObj(sfnr).Type
                If game.Data.SFTypeObj(sftypenr).Theater = 2 And game.Data.SFTypeObj(sftypenr).BackBench = False Then
                    powerpts = powerpts + game.Data.SFTypeObj(sftypenr).PowerPts * game.Data.SFObj(sfnr).Qty
                End If
            Next i
        End If

        Return powerpts

    End Function

    ''' <summary>
    ''' Builds the supply layer outward from unit unr's hex for that unit's regime. Movement points
    ''' come from RuleVar(99), and RuleVar(3) is passed to MakeMovePrediction2. Callers read TempSup
    ''' and TempSupCameFrom afterwards.
    ''' </summary>
    Sub MakeSupplyLayer(ByVal unr As Integer, Optional ByVal enemypenalty As Boolean = False)
        Dim x, y As Integer
        Dim movleft As Integer

        ' ReDim discards the old layer and clears RightClickX and SupplyPath. With unr -1 the
        ' method stops here, and every hex of TempSup reads 0 rather than 9999.
        ReDim game.EditObj.TempSup(game.Data.MapWidth, game.Data.MapHeight)
        ReDim game.EditObj.TempSupCameFrom(game.Data.MapWidth, game.Data.MapHeight)
        game.EditObj.SupplyPath = Nothing

        game.EditObj.RightClickX = -1

        If unr > -1 Then
            For x = 0 To game.Data.MapWidth
                For y = 0 To game.Data.MapHeight
                    ' 9999 marks a hex as not reached; the copy loop below tests against this
                    ' value.
                    game.EditObj.TempSup(x, y) = 9999
                Next y
            Next x

            movleft = game.Data.RuleVar(99)
            MakeMovePrediction2(game.Data.UnitObj(unr).Regime, movleft, 99, game.Data.RuleVar(3), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, True, True, True, True, False, True, False, False, False, enemypenalty, True, 0)
            For x = 0 To game.Data.MapWidth
                For y = 0 To game.Data.MapHeight
                    ' After the prediction call, TempValue below 9999 is treated as a reached hex.
                    ' Its cost and its predecessor, taken from TempCameFrom, go into the supply
                    ' arrays. Because TempSup was just filled with 9999, the "> 9998" test passes
                    ' for every hex here.
                    If game.EditObj.TempSup(x, y) > 9998 And game.EditObj.TempValue(x, y) < 9999 Then
                        game.EditObj.TempSup(x, y) = game.EditObj.TempValue(x, y)
                        game.EditObj.TempSupCameFrom(x, y) = game.EditObj.TempCameFrom(x, y)
                    End If
                Next y
            Next x
        End If

    End Sub

    ''' <summary>
    ''' Same as MakeSupplyLayer, but it starts from a hex instead of a unit. That lets a supply
    ''' layer be drawn from a location or an empty hex.
    ''' </summary>
    Sub MakeSupplyLayer2(ByVal x As Integer, ByVal y As Integer, Optional ByVal enemypenalty As Boolean = False)
        Dim i, j As Integer
        Dim movleft As Integer
        Dim playnr As Integer

        ReDim game.EditObj.TempSup(game.Data.MapWidth, game.Data.MapHeight)
        ReDim game.EditObj.TempSupCameFrom(game.Data.MapWidth, game.Data.MapHeight)
        game.EditObj.SupplyPath = Nothing

        game.EditObj.RightClickX = -1

        For i = 0 To game.Data.MapWidth
            For j = 0 To game.Data.MapHeight
                game.EditObj.TempSup(i, j) = 9999
            Next j
        Next i

        movleft = game.Data.RuleVar(99)

        ' The hex's owner decides whose rules the prediction uses. An unowned hex (Regime -1)
        ' falls back to the regime whose turn it is.
        playnr = game.Data.HexObj(x, y).Regime
        If playnr = -1 Then playnr = game.Data.Turn

        MakeMovePrediction2(playnr, movleft, 99, game.Data.RuleVar(3), x, y, True, True, True, True, False, True, False, False, False, enemypenalty, True, 0)
        For i = 0 To game.Data.MapWidth
            For j = 0 To game.Data.MapHeight
                If game.EditObj.TempSup(i, j) > 9998 And game.EditObj.TempValue(i, j) < 9999 Then
                    game.EditObj.TempSup(i, j) = game.EditObj.TempValue(i, j)
                    game.EditObj.TempSupCameFrom(i, j) = game.EditObj.TempCameFrom(i, j)
                End If
            Next j
        Next i


    End Sub

    ''' <summary>
    ''' Counts the other regimes that regime regnr has relation 1 with in RegimeRel; the regime
    ''' itself is skipped. With four regimes where two others have relation 1, it returns 2.
    ''' </summary>
    Function NumberOfPeaces(ByVal regnr As Integer)
        Dim playnr As Integer
        Dim peacecount As Integer = 0
        For playnr = 0 To game.Data.RegimeCounter
            If Not playnr = regnr Then
                If game.Data.RegimeObj(regnr).RegimeRel(playnr) = 1 Then peacecount = peacecount + 1
            End If
        Next playnr
        Return peacecount
    End Function

    ''' <summary>
    ''' For each subformation type with CopyDataFrom above -1, the type is replaced by a clone of
    ''' the source type. Its own people groups, name, picture file, symbol file and CopyDataFrom
    ''' link are then restored, and its sprites are reloaded.
    ''' </summary>
    Sub SFCopyDataFrom()
        'Took only the few that could possibly change
        Dim stup As Integer
        Dim sname As String
        Dim spicfile As String
        Dim sspritefile As String
        Dim peoplebool(19) As Boolean
        Dim i, j As Integer
        ' Types are handled in index order. A source that copies from yet another type is cloned
        ' in whatever state it has at that moment, so a source with a higher index is cloned
        ' before its own copy is applied.
        For i = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i).CopyDataFrom > -1 Then
                ' These 20 PeopleGroup flags are saved before Clone overwrites the whole object.
                ' They are written back afterwards so the copy keeps its own people.
                For j = 0 To 19
                    peoplebool(j) = game.Data.SFTypeObj(i).PeopleGroup(j)
                Next j
                sname = game.Data.SFTypeObj(i).Name
                spicfile = game.Data.SFTypeObj(i).PicFileName
                sspritefile = game.Data.SFTypeObj(i).SymbolFileName
                stup = game.Data.SFTypeObj(i).CopyDataFrom
                game.Data.SFTypeObj(i) = game.Data.SFTypeObj(game.Data.SFTypeObj(i).CopyDataFrom).Clone()
                For j = 0 To 19
                    game.Data.SFTypeObj(i).PeopleGroup(j) = peoplebool(j)
                Next j
                game.Data.SFTypeObj(i).Name = sname
                game.Data.SFTypeObj(i).PicFileName = spicfile
                game.Data.SFTypeObj(i).SymbolFileName = sspritefile
                ' CopyDataFrom must be restored, or the clone would carry the source's link and
                ' the next run would copy from the wrong type.
                game.Data.SFTypeObj(i).CopyDataFrom = stup
                game.Data.SFTypeObj(i).LoadSprites()
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Returns the average StaffCombatMod of the unit's subformations, weighted by StaffPts times
    ''' Qty. For example, 2 of a 5-point type with mod 3 plus 1 of a 10-point type with mod 0 gives
    ''' 30 / 20 = 1.5. A unit with no staff points returns 0, which avoids dividing by zero.
    ''' </summary>
    Function GetStaffCombatMod(ByVal unr As Integer)
        Dim i As Integer
        Dim staffpts As Integer
        Dim staffcombatmodpts As Integer
        Dim returnfloat As Single

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                staffpts = staffpts + game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Qty
                staffcombatmodpts = staffcombatmodpts + game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Qty * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).StaffCombatMod
            Next i
        End If
        If staffpts > 0 Then
            returnfloat = CSng(staffcombatmodpts / staffpts)
        Else
            returnfloat = 0
        End If
        Return returnfloat
    End Function

    ''' <summary>
    ''' Same weighted average as GetStaffCombatMod, but it uses StaffMoraleMod. A unit without staff
    ''' points again returns 0.
    ''' </summary>
    Function GetStaffMoraleMod(ByVal unr As Integer)
        Dim i As Integer
        Dim staffpts As Integer
        Dim staffmoralemodpts As Integer
        Dim returnfloat As Single

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                staffpts = staffpts + game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Qty
                staffmoralemodpts = staffmoralemodpts + game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Qty * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).StaffMoraleMod
            Next i
        End If
        If staffpts > 0 Then
            returnfloat = CSng(staffmoralemodpts / staffpts)
        Else
            returnfloat = 0
        End If
        Return returnfloat
    End Function

    ''' <summary>
    ''' Compares staff points with the combat power of the group that unr heads and returns the
    ''' result as a percent in the range 0 to 999. The optional extras let a caller test what adding
    ''' staff or power would do.
    ''' </summary>
    Function GetStaffPercent(ByVal unr As Integer, Optional ByVal combatmod As Boolean = False, Optional ByVal additionalstaffpts As Integer = 0, Optional ByVal additionalpowerpts As Integer = 0) As Integer

        Dim i, j As Integer
        Dim powerpts As Integer
        Dim staffpts As Integer
        Dim staffcombatmodpts As Integer
        Dim tempsng As Single
        Dim returnpercent As Integer

        If unr < 0 Then Return 0

        ' The power side covers unr itself and every unit whose HQ is unr. Only theater-0
        ' subformations without staff points count. Subordinate HQs add nothing; only the top HQ's
        ' own subformations are counted. This matches GetGroupPowerPoints.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).HQ = unr Or i = unr Then
                For j = 0 To game.Data.UnitObj(i).SFCount
                    If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(j)).Type).StaffPts < 1 Then
                        If i = unr Or Not game.Data.UnitObj(i).IsHQ Then
                            If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(j)).Type).Theater = 0 Then
                                powerpts += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(j)).Type).PowerPts * game.Data.SFObj(game.Data.UnitObj(i).SFList(j)).Qty
                            End If
                        End If
                    End If
                Next j
            End If
        Next i
        powerpts = powerpts + additionalpowerpts

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For j = 0 To game.Data.UnitObj(unr).SFCount
                staffpts += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(j)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(j)).Qty
                ' This weighs each staff point by the subformation's Xp divided by 100. Later the
                ' weighted total divided by staff points gives the average experience factor.
                staffcombatmodpts += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(j)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(j)).Qty * (game.Data.SFObj(game.Data.UnitObj(unr).SFList(j)).Xp / 100.0)
            Next j
        End If
        staffpts = staffpts + additionalstaffpts

        If staffpts > 0 Then
            tempsng = CSng(staffcombatmodpts / staffpts)
        Else
            tempsng = 0
        End If
        If powerpts > 0 Then
            ' For example, 30 staff points against 200 power points gives Int(15) = 15. When there
            ' is no power at all, the result is 999.
            returnpercent = CInt(Int(staffpts / powerpts * 100))
            If returnpercent > 999 Then returnpercent = 999
        Else
            returnpercent = 999
        End If
        ' With combatmod set, the percent is first capped at 100 and then scaled by the experience
        ' factor. For example, 15 with an average Xp of 50 gives CInt(7.5) = 8, since CInt rounds
        ' halves to even.
        If combatmod Then
            If returnpercent > 100 Then returnpercent = 100
            returnpercent = CInt(returnpercent * tempsng)
        End If

        Return returnpercent

    End Function

    ''' <summary>
    ''' Adds StaffPts times Qty over the unit's own subformations only. A negative unit index
    ''' returns 0.
    ''' </summary>
    Function GetStaffPoints(ByVal unr As Integer) As Integer
        Dim i As Integer
        Dim staffpts As Integer

        If unr < 0 Then Return 0

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                staffpts = staffpts + game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Qty
            Next i
        End If

        Return staffpts
    End Function

    ''' <summary>
    ''' Returns the theater-0 power of unr and the units under it, using the same filters as the
    ''' power loop in GetStaffPercent. Keep the two in step when changing either.
    ''' </summary>
    Function GetGroupPowerPoints(ByVal unr As Integer) As Integer
        Dim i, j As Integer
        Dim powerpts As Integer

        If unr < 0 Then Return 0

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).HQ = unr Or i = unr Then
                For j = 0 To game.Data.UnitObj(i).SFCount
                    If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(j)).Type).StaffPts < 1 Then
                        If i = unr Or Not game.Data.UnitObj(i).IsHQ Then
                            If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(j)).Type).Theater = 0 Then
                                powerpts += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(j)).Type).PowerPts * game.Data.SFObj(game.Data.UnitObj(i).SFList(j)).Qty
                            End If
                        End If
                    End If
                Next j
            End If
        Next i

        Return powerpts
    End Function

    ''' <summary>
    ''' Scales each positive research point cost by total location MaxProd divided by ResMod. For
    ''' example, MaxProd totalling 500 with ResMod 1000 gives a factor of 0.5, so a cost of 3
    ''' becomes Int(1.5) = 1. Each calculated cost is raised to at least 1.
    ''' </summary>
    Sub DoResMod()
        'This sub will modify all the costs by factoring res mod
        Dim i, j As Integer
        Dim rescostfactor As Single
        Dim maxprod As Integer

        ' Every unit's SupplyConsume is reset to 100 before the early exits, so this happens even
        ' when no scaling is done.
        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).SupplyConsume = 100
        Next i

        If game.Data.LocCounter = -1 Then Exit Sub
        If game.Data.ResearchCounter = -1 Then Exit Sub
        If game.Data.ResMod < 1 Then Exit Sub
        For i = 0 To game.Data.LocCounter
            maxprod += game.Data.LocTypeObj(game.Data.LocObj(i).Type).MaxProd
        Next i
        rescostfactor = maxprod / game.Data.ResMod
        ' Costs are overwritten in place, so running this twice scales them twice.
        For i = 0 To game.Data.ResearchCounter
            For j = 0 To 19
                If game.Data.ResearchObj(i).PointCost(j) > 0 Then
                    game.Data.ResearchObj(i).PointCost(j) = Int(game.Data.ResearchObj(i).PointCost(j) * rescostfactor)
                    If game.Data.ResearchObj(i).PointCost(j) < 1 Then game.Data.ResearchObj(i).PointCost(j) = 1
                End If
            Next j
        Next i

    End Sub

    ''' <summary>
    ''' Returns a percent, from 100 down to 0, for how close unit unr is to its HQ. With no HQ
    ''' found, the distance is taken as 99.
    ''' </summary>
    Function Gethqpow(ByVal unr As Integer)

        Dim i, hppow, dist, hqunr, hqunrx, hqunry As Integer

        hqunr = -1
        ' The scan accepts the index only if that unit really is an HQ. If the unit's HQ field
        ' points at a non-HQ, it is treated the same as having no HQ.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).IsHQ = True Then
                If i = game.Data.UnitObj(unr).HQ Then
                    hqunr = i
                    hqunrx = game.Data.UnitObj(i).X
                    hqunry = game.Data.UnitObj(i).Y
                End If
            End If
        Next i

        If hqunr > -1 Then
            dist = Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, hqunrx, hqunry)
        Else
            dist = 99
        End If

        If dist <= game.Data.RuleVar(73) Then
            hppow = 100
        Else
            ' For example, if RuleVar(73) were 3 and RuleVar(74) were 20, a distance of 5 would
            ' give 100 - 20 * 2 = 60. A distance of 8 would give -0, and the floor below keeps it
            ' at 0.
            hppow = 100 - game.Data.RuleVar(74) * (dist - game.Data.RuleVar(73))
            If 0 > hppow Then hppow = 0
        End If
        Return hppow
    End Function

    ''' <summary>
    ''' Sizes each regime's statistics arrays to the current round and removes rivers along
    ''' coastlines. It also sizes the scratch arrays TempValue and TempValue2 to the map.
    ''' </summary>
    Sub RedimStats()
        Dim reg As Integer
        Dim hx, hy As Integer
        Dim backfacing, i As Integer
        Dim tempcoordinate As Coordinate

        ' In round 0 or 1 the arrays are created fresh, which clears them. Later rounds use
        ' Preserve so past statistics are kept.
        If game.Data.Round <= 1 Then
            For reg = 0 To game.Data.RegimeCounter
                ReDim game.Data.RegimeObj(reg).SLoss(game.Data.SFTypeCounter, game.Data.Round + 1)
                ReDim game.Data.RegimeObj(reg).SKills(game.Data.SFTypeCounter, game.Data.Round + 1)
                ReDim game.Data.RegimeObj(reg).SProd(game.Data.ItemTypeCounter, game.Data.Round + 1)
                ReDim game.Data.RegimeObj(reg).ExtraStat(2, game.Data.Round + 1)

                ReDim game.Data.RegimeObj(reg).SASKilled(game.Data.SFTypeCounter)
                ReDim game.Data.RegimeObj(reg).SASProdLost(game.Data.ItemTypeCounter)

            Next reg
        Else
            For reg = 0 To game.Data.RegimeCounter
                ' ReDim Preserve may resize only the last dimension. SFTypeCounter,
                ' ItemTypeCounter and 2 must therefore match the sizes the arrays already have,
                ' and only the round dimension may grow.
                ReDim Preserve game.Data.RegimeObj(reg).SLoss(game.Data.SFTypeCounter, game.Data.Round + 1)
                ReDim Preserve game.Data.RegimeObj(reg).SKills(game.Data.SFTypeCounter, game.Data.Round + 1)
                ReDim Preserve game.Data.RegimeObj(reg).SProd(game.Data.ItemTypeCounter, game.Data.Round + 1)
                ReDim Preserve game.Data.RegimeObj(reg).ExtraStat(2, game.Data.Round + 1)

                ReDim Preserve game.Data.RegimeObj(reg).SASKilled(game.Data.SFTypeCounter)
                ReDim Preserve game.Data.RegimeObj(reg).SASProdLost(game.Data.ItemTypeCounter)

            Next reg
        End If


        For hx = 0 To game.Data.MapWidth

            For hy = 0 To game.Data.MapHeight

                ' A river edge (facing i, stored at RiverType index i - 1) toward a sea hex is
                ' removed on both sides. HexFacing gives the facing from the neighbour back to
                ' this hex, so the matching edge is cleared as well.
                For i = 1 To 6
                    tempcoordinate = HexNeighbour(hx, hy, i)
                    If tempcoordinate.onmap Then
                        If game.Data.HexObj(hx, hy).RiverType(i - 1) > -1 Then
                            If game.Data.LandscapeTypeObj(game.Data.HexObj(tempcoordinate.x, tempcoordinate.y).LandscapeType).IsSea Then
                                game.Data.HexObj(hx, hy).RiverType(i - 1) = -1
                                backfacing = HexFacing(tempcoordinate.x, tempcoordinate.y, hx, hy)
                                game.Data.HexObj(tempcoordinate.x, tempcoordinate.y).RiverType(backfacing - 1) = -1
                            End If
                        End If
                    End If
                Next i
            Next hy
        Next hx


        ReDim game.EditObj.TempValue(game.Data.MapWidth, game.Data.MapHeight)
        ReDim game.EditObj.TempValue2(game.Data.MapWidth, game.Data.MapHeight)

    End Sub

    ''' <summary>
    ''' In round 0 every location counts as able to produce. After that, its type needs MaxProd
    ''' above 0. The location's people also need a positive ProdMod for the people group of the
    ''' regime's people.
    ''' </summary>
    Function CanLocProduce(ByVal locnr As Integer, ByVal regnr As Integer) As Boolean

        If game.Data.Round = 0 Then Return True

        If Not game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).MaxProd > 0 Then Return False

        If Not game.Data.PeopleObj(game.Data.LocObj(locnr).People).ProdMod(game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup) > 0 Then Return False

        Return True

    End Function

    '==========================================================================
    '   HQ SUPPLY POINTS
    '==========================================================================

    Function GetRealHQSupplyPts(ByVal unr As Integer)

        Dim supply As Integer

        Dim i, sf, sftype As Integer
        With game.Data

            ' Starts from the unit's Supply and subtracts SupplyCarry times Qty for each of its
            ' subformations. The result is floored at 0, so a unit carrying more than it holds
            ' reports 0.
            supply = .UnitObj(unr).Supply

            For i = 0 To .UnitObj(unr).SFCount
                sf = .UnitObj(unr).SFList(i)
                sftype = .SFObj(sf).Type
                supply -= (.SFTypeObj(sftype).SupplyCarry * .SFObj(sf).Qty)

            Next i

            If supply < 0 Then supply = 0

            Return supply
        End With

    End Function


    '===========================================================================
End Class
