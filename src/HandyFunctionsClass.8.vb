Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.GZip


Partial Public Class HandyFunctionsclass
	
	''' <summary>
	''' Applies a fractional loss to every subformation of unit unr whose type has Theater 0, and
	''' also to the unit's Supply. Each loss is added to the kill and loss tallies of the two
	''' regimes. Returns 1 when no subformation quantity is left in the unit, counting all theaters,
	''' and 0 otherwise.
	''' </summary>
	Public Function DoLoseCargo(ByVal unr As Integer, ByVal loss As Single, ByVal Attacker As Integer, ByVal Defender As Integer) As Integer
        Dim nr1 As Integer
        Dim Rnr As Integer
        Dim SFNr As Integer
        Dim TNr As Integer
        Dim DefNation As Integer
        Dim Done As Integer
        Dim nr As Integer
        
        ' Done sums the quantities that remain after this call in every subformation, touched or
        ' not. It only decides the return value.
        Done = 0
		If game.Data.UnitObj(unr).SFCount > - 1 Then
			' The walk runs from the last list entry down to 0. If RemoveSF drops the current
			' entry from SFList, the entries still to be visited keep their positions.
			For nr = game.Data.UnitObj(unr).SFCount To 0 Step - 1
				SFNr = game.Data.UnitObj(unr).SFList(nr)
				TNr = game.Data.SFObj(SFNr).Type
				' Subformations of other theaters take no loss, but their quantity still counts
				' toward Done in the Else branch.
				If game.Data.SFTypeObj(TNr).Theater = 0 Then
					' The loss is Int(Qty * loss) + 1, capped at Qty, so at least one is lost even
					' when loss is 0. For example, Qty 10 with loss 0.25 gives Int(2.5) = 2, then
					' 3, which leaves 7. Qty 0 gives 1, which the cap turns into 0.
					Rnr = VB.Int(game.Data.SFObj(SFNr).Qty * loss)
					Rnr = Rnr + 1
					If Rnr > game.Data.SFObj(SFNr).Qty Then
						Rnr = game.Data.SFObj(SFNr).Qty
					End If
					
					' nr1 becomes the unit's own side and DefNation the opposing side. A unit
					' whose regime is not the third argument is treated as belonging to Defender,
					' even if its regime matches neither argument.
					If game.Data.UnitObj(unr).Regime = Attacker Then
						nr1 = Attacker
						DefNation = Defender
					Else
						nr1 = Defender
						DefNation = Attacker
					End If
					' The tally column depends on how the regime number compares with the third
					' argument. A lower-numbered regime records the loss in column Round + 1, and
					' any other regime records it in column Round.
					If DefNation < Attacker Then
                        game.Data.RegimeObj(DefNation).SKills(TNr, game.Data.Round + 1) = game.Data.RegimeObj(DefNation).SKills(TNr, game.Data.Round + 1) + Rnr
					Else
						game.Data.RegimeObj(DefNation).SKills(TNr, game.Data.Round) = game.Data.RegimeObj(DefNation).SKills(TNr, game.Data.Round) + Rnr
					End If
					If nr1 < Attacker Then
                        game.Data.RegimeObj(nr1).SLoss(TNr, game.Data.Round + 1) = game.Data.RegimeObj(nr1).SLoss(TNr, game.Data.Round + 1) + Rnr
					Else
						game.Data.RegimeObj(nr1).SLoss(TNr, game.Data.Round) = game.Data.RegimeObj(nr1).SLoss(TNr, game.Data.Round) + Rnr
					End If
					' Column 0 of SLoss and SKills is a running total, fed only when that side is
					' the third argument.
					If nr1 = Attacker Then
						game.Data.RegimeObj(nr1).SLoss(TNr, 0) = game.Data.RegimeObj(nr1).SLoss(TNr, 0) + Rnr
					End If
					If DefNation = Attacker Then
						game.Data.RegimeObj(DefNation).SKills(TNr, 0) = game.Data.RegimeObj(DefNation).SKills(TNr, 0) + Rnr
					End If
					
					' The quantity is reduced before it is added to Done, so Done holds what
					' survives. An emptied subformation adds 0 and is then removed.
					game.Data.SFObj(SFNr).Qty = game.Data.SFObj(SFNr).Qty - Rnr
					Done = Done + game.Data.SFObj(SFNr).Qty
					If game.Data.SFObj(SFNr).Qty < 1 Then
                        game.Data.RemoveSF(SFNr)
                    End If
				Else
					Done = Done + game.Data.SFObj(SFNr).Qty
				End If
			Next nr
		End If
		
		
		
		' Supply loses Int(Supply * loss) + 1, capped at Supply. For example, Supply 100 with loss
		' 0.5 gives 51, which leaves 49. Supply 0 stays 0. Supply is not counted in Done, so a
		' unit with supply but no troops still returns 1.
		Rnr = VB.Int(game.Data.UnitObj(unr).Supply * loss)
		Rnr = Rnr + 1
		If Rnr > game.Data.UnitObj(unr).Supply Then
			Rnr = game.Data.UnitObj(unr).Supply
		End If
        game.Data.UnitObj(unr).Supply = game.Data.UnitObj(unr).Supply - Rnr
		
		If Done < 1 Then
			DoLoseCargo = 1
		Else
			DoLoseCargo = 0
		End If
	End Function
	
	''' <summary>
	''' Does the same as DoLoseCargo, but only for subformations whose type has Theater 2, and it
	''' leaves the unit's Supply untouched. It uses the same Int(Qty * loss) + 1 loss capped at Qty
	''' and the same Round or Round + 1 tally columns. It returns 1 when no subformation quantity of
	''' any theater remains.
	''' </summary>
	Public Function DoLoseCargoAircraft(ByVal unr As Integer, ByVal loss As Single, ByVal Attacker As Integer, ByVal Defender As Integer) As Integer
        Dim nr1 As Integer
        Dim Rnr As Integer
        Dim SFNr As Integer
        Dim Reg1 As Integer
        Dim TNr As Integer
        Dim DefNation As Integer
        Dim Done As Integer
        Dim nr As Integer
        
        Done = 0
		If game.Data.UnitObj(unr).SFCount > - 1 Then
			' The walk runs backward for the same reason as in DoLoseCargo, because RemoveSF may
			' be called on the current entry.
			For nr = game.Data.UnitObj(unr).SFCount To 0 Step - 1
				SFNr = game.Data.UnitObj(unr).SFList(nr)
				TNr = game.Data.SFObj(SFNr).Type
				If game.Data.SFTypeObj(TNr).Theater = 2 Then
					Rnr = VB.Int(game.Data.SFObj(SFNr).Qty * loss)
					Rnr = Rnr + 1
					If Rnr > game.Data.SFObj(SFNr).Qty Then
						Rnr = game.Data.SFObj(SFNr).Qty
					End If
					
					If game.Data.UnitObj(unr).Regime = Attacker Then
						nr1 = Attacker
						DefNation = Defender
					Else
						nr1 = Defender
						DefNation = Attacker
					End If
					If DefNation < Attacker Then
                        game.Data.RegimeObj(DefNation).SKills(TNr, game.Data.Round + 1) = game.Data.RegimeObj(DefNation).SKills(TNr, game.Data.Round + 1) + Rnr
					Else
						game.Data.RegimeObj(DefNation).SKills(TNr, game.Data.Round) = game.Data.RegimeObj(DefNation).SKills(TNr, game.Data.Round) + Rnr
					End If
					If nr1 < Attacker Then
                        game.Data.RegimeObj(nr1).SLoss(TNr, game.Data.Round + 1) = game.Data.RegimeObj(nr1).SLoss(TNr, game.Data.Round + 1) + Rnr
					Else
						game.Data.RegimeObj(nr1).SLoss(TNr, game.Data.Round) = game.Data.RegimeObj(nr1).SLoss(TNr, game.Data.Round) + Rnr
					End If
					If nr1 = Attacker Then
						game.Data.RegimeObj(nr1).SLoss(TNr, 0) = game.Data.RegimeObj(nr1).SLoss(TNr, 0) + Rnr
					End If
					If DefNation = Attacker Then
						game.Data.RegimeObj(DefNation).SKills(TNr, 0) = game.Data.RegimeObj(DefNation).SKills(TNr, 0) + Rnr
					End If
					
					game.Data.SFObj(SFNr).Qty = game.Data.SFObj(SFNr).Qty - Rnr
					' The surviving quantity is added before removal, so a subformation wiped out
					' here adds 0 to Done.
					Done = Done + game.Data.SFObj(SFNr).Qty
					If game.Data.SFObj(SFNr).Qty < 1 Then
						game.Data.RemoveSF(SFNr)
                    End If
                Else
                    Done = Done + game.Data.SFObj(SFNr).Qty
                End If
			Next nr
		End If
		
		If Done < 1 Then
			DoLoseCargoAircraft = 1
		Else
			DoLoseCargoAircraft = 0
		End If
	End Function
    ''' <summary>
    ''' Merges a compressed master file from the scenarios folder into game.Data. When onlyrulevar
    ''' is True, only the rule tables, the NoAIAdvice flag and the closing fix-ups are applied. Most
    ''' type tables grow to the file's size but never shrink, and entries past the file's counter
    ''' keep their current contents.
    ''' </summary>
    Public Sub LoadMasterFile(ByVal filename As String, Optional ByVal onlyrulevar As Boolean = False)
        Dim tl As Integer

        Dim nr1 As Integer
        Dim a As Integer
        Dim tempmasterfile As String
        Dim NewData As DataClass
        Dim i2 As Integer
        Dim tbool(99) As Boolean
        Dim tempresearch(99) As Integer
        Dim tnr(99) As Single
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim nr As Integer

        ' The file name is taken as relative to the scenarios folder under AppPath. A missing file
        ' makes the call return silently with nothing changed.
        tempmasterfile = game.AppPath & "scenarios\" & filename
        If File.Exists(tempmasterfile) = False Then
            Exit Sub
        End If

        ' The file is decompressed in place before it is deserialized, and it is compressed again
        ' near the end by ZipFile.
        Unzip(tempmasterfile)

        NewData = New DataClass(25, 25)
        NewData = DataClass.deserialize(tempmasterfile)

        With game.Data
            If onlyrulevar = False Then

                .BridgeObj(0) = NewData.BridgeObj(0)

                ' The same pattern repeats for each type table: enlarge with Preserve only if the
                ' file has more entries, then overwrite indices 0 to the file's counter. For
                ' example, a current counter of 8 and a file counter of 5 overwrite 0–5 and keep
                ' 6–8.
                If NewData.RoadTypeCounter > .RoadTypeCounter Then
                    .RoadTypeCounter = NewData.RoadTypeCounter
                    ReDim Preserve .RoadTypeObj(NewData.RoadTypeCounter)
                End If
                If NewData.RoadTypeCounter > - 1 Then
                    For a = 0 To NewData.RoadTypeCounter
                        .RoadTypeObj(a) = NewData.RoadTypeObj(a)
                    Next a
                End If

                If NewData.RiverTypeCounter > .RiverTypeCounter Then
                    .RiverTypeCounter = NewData.RiverTypeCounter
                    ReDim Preserve .RiverTypeObj(NewData.RiverTypeCounter)
                End If
                If NewData.RiverTypeCounter > - 1 Then
                    For a = 0 To NewData.RiverTypeCounter
                        .RiverTypeObj(a) = NewData.RiverTypeObj(a)
                    Next a
                End If

                ' tl keeps the old counter, so indices beyond it count as types newly added from
                ' the file.
                tl = .LocTypeCounter
                If NewData.LocTypeCounter > .LocTypeCounter Then
                    .LocTypeCounter = NewData.LocTypeCounter
                    ReDim Preserve .LocTypeObj(NewData.LocTypeCounter)
                End If
                If NewData.LocTypeCounter > - 1 Then
                    For a = 0 To NewData.LocTypeCounter
                        ' For types that already existed, and when MasterfileReadPeople is False,
                        ' the 100 PeopleGroup flags are saved before the entry is replaced and
                        ' written back after. The file's type data is taken, but the current
                        ' people settings are kept. New types keep the file's flags.
                        If a <= tl Then
                            If .MasterfileReadPeople = False Then
                                For i2 = 0 To 99
                                    tbool(i2) = .LocTypeObj(a).PeopleGroup(i2)
                                Next i2
                            End If
                        End If
                        .LocTypeObj(a) = NewData.LocTypeObj(a)
                        If a <= tl Then
                            If .MasterfileReadPeople = False Then
                                For i2 = 0 To 99
                                    .LocTypeObj(a).PeopleGroup(i2) = tbool(i2)
                                Next i2
                            End If
                        End If
                    Next a
                End If

                tl = .SFTypeCounter
                If NewData.SFTypeCounter > .SFTypeCounter Then
                    .SFTypeCounter = NewData.SFTypeCounter
                    ReDim Preserve .SFTypeObj(NewData.SFTypeCounter)
                End If
                If NewData.SFTypeCounter > - 1 Then
                    For a = 0 To NewData.SFTypeCounter
                        If a <= tl Then
                            If .MasterfileReadPeople = False Then
                                For i2 = 0 To 99
                                    tbool(i2) = .SFTypeObj(a).PeopleGroup(i2)
                                Next i2
                            End If
                        End If
                        .SFTypeObj(a) = NewData.SFTypeObj(a)
                        If a <= tl Then
                            If .MasterfileReadPeople = False Then
                                For i2 = 0 To 99
                                    .SFTypeObj(a).PeopleGroup(i2) = tbool(i2)
                                Next i2
                            End If
                        End If
                    Next a
                End If

                ' People are loaded only when MasterfileReadPeople is True. Growing uses ReDim
                ' without Preserve, which is harmless here because every index up to the new
                ' counter is then filled from the file.
                If .MasterfileReadPeople = True Then
                    If NewData.PeopleCounter > .PeopleCounter Then
                        .PeopleCounter = NewData.PeopleCounter
                        ReDim .PeopleObj(.PeopleCounter)
                    End If
                    If NewData.PeopleCounter > - 1 Then
                        For a = 0 To NewData.PeopleCounter
                            .PeopleObj(a) = NewData.PeopleObj(a)
                        Next a
                    End If
                End If

                tl = .ItemTypeCounter
                If NewData.ItemTypeCounter > .ItemTypeCounter Then
                    .ItemTypeCounter = NewData.ItemTypeCounter
                    ReDim Preserve .ItemTypeObj(NewData.ItemTypeCounter)
                End If
                If NewData.ItemTypeCounter > - 1 Then
                    For a = 0 To NewData.ItemTypeCounter
                        If a <= tl Then
                            If .MasterfileReadPeople = False Then
                                For i2 = 0 To 99
                                    tbool(i2) = .ItemTypeObj(a).PeopleGroup(i2)
                                Next i2
                            End If
                        End If
                        .ItemTypeObj(a) = NewData.ItemTypeObj(a)
                        If a <= tl Then
                            If .MasterfileReadPeople = False Then
                                For i2 = 0 To 99
                                    .ItemTypeObj(a).PeopleGroup(i2) = tbool(i2)
                                Next i2
                            End If
                        End If
                    Next a
                End If


                If NewData.LandscapeTypeCounter > .LandscapeTypeCounter Then
                    .LandscapeTypeCounter = NewData.LandscapeTypeCounter
                    ReDim Preserve .LandscapeTypeObj(NewData.LandscapeTypeCounter)
                End If
                If NewData.LandscapeTypeCounter > - 1 Then
                    For a = 0 To NewData.LandscapeTypeCounter
                        .LandscapeTypeObj(a) = NewData.LandscapeTypeObj(a)
                    Next a
                End If

                ' When the current landscape count exceeds the file's, the SF types just copied
                ' from the file may carry combat modifier arrays sized for fewer landscapes. Each
                ' one is extended with Preserve to the current count, and the extra slots get
                ' default values.
                If NewData.LandscapeTypeCounter < .LandscapeTypeCounter Then

                    For a = 0 To .SFTypeCounter
                        ReDim Preserve .SFTypeObj(a).CombatModAtt(.LandscapeTypeCounter)
                        ReDim Preserve .SFTypeObj(a).CombatModDef(.LandscapeTypeCounter)
                    Next a
                End If


                tl = .ResearchCounter
                If NewData.ResearchCounter > .ResearchCounter Then
                    .ResearchCounter = NewData.ResearchCounter
                    ReDim Preserve .ResearchObj(NewData.ResearchCounter)
                End If
                If NewData.ResearchCounter > - 1 Then
                    For a = 0 To NewData.ResearchCounter
                        ' The research tables use the same keep-the-current-settings rule as
                        ' PeopleGroup, but the 100 values saved and restored are PointCost.
                        If .MasterfileReadPeople = False Then
                            If a <= tl Then
                                For i2 = 0 To 99
                                    tempresearch(i2) = .ResearchObj(a).PointCost(i2)
                                Next i2
                            End If
                        End If
                        .ResearchObj(a) = NewData.ResearchObj(a)
                        If .MasterfileReadPeople = False Then
                            If a <= tl Then
                                For i2 = 0 To 99
                                    .ResearchObj(a).PointCost(i2) = tempresearch(i2)
                                Next i2
                            End If
                        End If
                    Next a
                End If

                ' The string table takes the file's size, and because this ReDim Preserve is
                ' unconditional, it can also shrink.
                .StringCounter = NewData.StringCounter
                ReDim Preserve .TempString(.StringCounter)
                For a = 0 To .StringCounter
                    ' And binds tighter than Or, so the test reads as (0 to 199) or (above 299).
                    ' In those ranges a string is copied only when it is non-empty, so blanks in
                    ' the file keep the current text. Indices 200–299 are copied, blanks included,
                    ' only when MasterfileReadPeople is True.
                    If a > - 1 And a < 200 Or a > 299 Then
                        If Len(NewData.TempString(a)) > 0 Then
                            .TempString(a) = NewData.TempString(a)
                        End If
                    Else
                        If .MasterfileReadPeople = True Then
                            .TempString(a) = NewData.TempString(a)
                        End If
                    End If
                Next a


                ' Events and action cards are replaced wholesale when the file has more of them;
                ' the ReDim without Preserve clears the old entries first. When the file has
                ' fewer, current entries above its counter survive.
                If NewData.EventCounter > .EventCounter Then
                    .EventCounter = NewData.EventCounter
                    ReDim .EventObj(.EventCounter)
                End If
                If NewData.EventCounter > - 1 Then
                    For a = 0 To NewData.EventCounter
                        .EventObj(a) = NewData.EventObj(a)
                    Next a
                End If

                If NewData.ActionCardCounter > .ActionCardCounter Then
                    .ActionCardCounter = NewData.ActionCardCounter
                    ReDim .ActionCardObj(.ActionCardCounter)
                End If
                If NewData.ActionCardCounter > - 1 Then
                    For a = 0 To NewData.ActionCardCounter
                        .ActionCardObj(a) = NewData.ActionCardObj(a)
                    Next a
                End If

                ' Only EventPicName is copied from the file. EventPicNr is just resized, which
                ' clears it when the table grows.
                If NewData.EventPicCounter > .EventPicCounter Then
                    .EventPicCounter = NewData.EventPicCounter
                    ReDim .EventPicName(.EventPicCounter)
                    ReDim .EventPicNr(.EventPicCounter)
                End If
                If NewData.EventPicCounter > - 1 Then
                    For a = 0 To NewData.EventPicCounter
                        .EventPicName(a) = NewData.EventPicName(a)
                    Next a
                End If

                ' Across 500 slots, a game slot name is taken only when it is non-empty and not
                ' "Empty", so unused slots in the file don't erase existing ones.
                For a = 0 To 499
                    If Len(NewData.GameSlotName(a)) > 0 And NewData.GameSlotName(a) <> "Empty" Then
                        .GameSlotName(a) = NewData.GameSlotName(a)
                        .GameSlotShow(a) = NewData.GameSlotShow(a)
                    End If
                Next a

                ' Among the 10 variants, a value of -1 or lower in the file leaves the current
                ' value in place.
                For a = 0 To 9
                    If NewData.Variants(a) > - 1 Then
                        .Variants(a) = NewData.Variants(a)
                    End If
                Next

                For a = 0 To 499
                    If Len(NewData.RegimeSlotName(a)) > 0 And NewData.RegimeSlotName(a) <> "Empty" Then
                        .RegimeSlotName(a) = NewData.RegimeSlotName(a)
                        .RegimeSlotShow(a) = NewData.RegimeSlotShow(a)
                    End If
                Next a

                ' File units with PreDef -1 or lower are skipped. For the others, the existing
                ' unit with the same PreDef is reused, and with duplicates the last match wins,
                ' because the search doesn't stop early. When no unit matches, a new UnitClass(0)
                ' is appended.
                k = - 1
                If NewData.UnitCounter > - 1 Then
                    For i2 = 0 To NewData.UnitCounter
                        If NewData.UnitObj(i2).PreDef > - 1 Then
                            l = - 1
                            For nr = 0 To .UnitCounter
                                If .UnitObj(nr).PreDef = NewData.UnitObj(i2).PreDef Then
                                    l = nr
                                End If
                            Next nr
                            If l = - 1 Then
                                .UnitCounter = .UnitCounter + 1
                                ReDim Preserve .UnitObj(.UnitCounter)
                                k = .UnitCounter
                                .UnitObj(k) = New UnitClass(0)
                            Else
                                k = l
                            End If
                            ' The matched unit is emptied, walking backward through its list,
                            ' before the file's troops are added. Reloading therefore replaces the
                            ' troops rather than adding to them.
                            For nr = .UnitObj(k).SFCount To 0 Step - 1
                                .UnitObj(k).RemoveSF(.UnitObj(k).SFList(nr))
                            Next nr
                            .UnitObj(k).Name = NewData.UnitObj(i2).Name
                            .UnitObj(k).SODefendPercent = NewData.UnitObj(i2).SODefendPercent
                            .UnitObj(k).SOInterceptRdnStop = NewData.UnitObj(i2).SOInterceptRdnStop
                            .UnitObj(k).SOSupReqPercent = NewData.UnitObj(i2).SOSupReqPercent
                            .UnitObj(k).Supply = NewData.UnitObj(i2).Supply
                            .UnitObj(k).IsHQ = NewData.UnitObj(i2).IsHQ
                            .UnitObj(k).PreDef = NewData.UnitObj(i2).PreDef
                            ' HQ is reset to -1 rather than copied, since the file's HQ index may
                            ' not refer to the same unit in the current data.
                            .UnitObj(k).HQ = - 1
                            If NewData.UnitObj(i2).SFCount > - 1 Then
                                For nr = 0 To NewData.UnitObj(i2).SFCount
                                    nr1 = NewData.UnitObj(i2).SFList(nr)
                                    With NewData.SFObj(nr1)
                                        ' Troops are rebuilt through AddTroops from the file's
                                        ' subformation values, rather than by copying the file's
                                        ' SF objects, so they are created within the current
                                        ' data's own tables.
                                        game.HandyFunctionsObj.AddTroops(k, .Type, .People, .Qty, .Xp, .Rdn, .Ap, .Mor, - 1, .CurrentEntrench, 0, 0)
                                    End With
                                Next nr
                            End If
                        End If
                    Next i2
                End If
            End If

            ' The rule tables are taken from the file even when onlyrulevar is True, and the
            ' unconditional ReDim Preserve can shrink them.
            .RuleCounter = NewData.RuleCounter
            ReDim Preserve .RuleString(.RuleCounter)
            ReDim Preserve .RuleGroup(.RuleCounter)
            ReDim Preserve .RuleVar(.RuleCounter)
            For a = 0 To .RuleCounter
                ' Rules 501 to 549 are overwritten only when the file sets their RuleVar to 1.
                ' Every other index is always overwritten.
                If a < 501 Or a > 549 Then
                    .RuleString(a) = NewData.RuleString(a)
                    .RuleGroup(a) = NewData.RuleGroup(a)
                    .RuleVar(a) = NewData.RuleVar(a)
                Else
                    If NewData.RuleVar(a) = 1 Then
                        .RuleString(a) = NewData.RuleString(a)
                        .RuleGroup(a) = NewData.RuleGroup(a)
                        .RuleVar(a) = NewData.RuleVar(a)
                    End If
                End If
            Next a

            ' NoAIAdvice can only be switched on by a master file, never back off.
            If NewData.NoAIAdvice = True Then
                .NoAIAdvice = True
            End If

        End With

        ' The master file is compressed again, which reverses the Unzip done at the start.
        ZipFile(tempmasterfile)

        game.Data.SetEventNames()

        ' SetDefaultRules and SetEventNames run after the merge, so they see the merged rules and
        ' events.
        game.Data.SetDefaultRules(True)
        NewData = Nothing

        ' Each regime's research field array is grown to the possibly larger ResearchCounter, so
        ' research indices taken from the file stay within bounds. It never shrinks.
        For a = 0 To game.Data.RegimeCounter
            If game.Data.ResearchCounter > game.Data.RegimeObj(a).ResFieldCounter Then
                game.Data.RegimeObj(a).ResFieldCounter = game.Data.ResearchCounter
                ReDim Preserve game.Data.RegimeObj(a).ResField(game.Data.RegimeObj(a).ResFieldCounter)
            End If
        Next a

        ' Locations are capped at their type's StructuralPts, since the merged location types may
        ' have lowered that maximum.
        For a = 0 To game.Data.LocCounter
            If game.Data.LocObj(a).StructuralPts > game.Data.LocTypeObj(game.Data.LocObj(a).Type).StructuralPts Then
                game.Data.LocObj(a).StructuralPts = game.Data.LocTypeObj(game.Data.LocObj(a).Type).StructuralPts
            End If
        Next a

    End Sub

    ''' <summary>
    ''' Loads a master file with a simpler, fuller overwrite. It has no check that the file exists
    ''' and no keeping of current PeopleGroup or PointCost values. Unlike LoadMasterFile, it touches
    ''' no events, slots, variants or units, and it reloads graphics at the end.
    ''' </summary>
    Public Sub AlternateLoadMasterFile(ByVal filename As String)
        Dim a As Integer
        Dim tempmasterfile As String
        Dim NewData As DataClass

        tempmasterfile = game.AppPath & "scenarios\" & filename

        Unzip(tempmasterfile)

        NewData = New DataClass(25, 25)
        NewData = DataClass.deserialize(tempmasterfile)

        With game.Data

            ' Type tables follow the grow-only pattern of LoadMasterFile, and the file's entries
            ' replace the current ones directly.
            .BridgeObj(0) = NewData.BridgeObj(0)
            If NewData.RoadTypeCounter > .RoadTypeCounter Then
                .RoadTypeCounter = NewData.RoadTypeCounter
                ReDim Preserve .RoadTypeObj(NewData.RoadTypeCounter)
            End If
            If NewData.RoadTypeCounter > - 1 Then
                For a = 0 To NewData.RoadTypeCounter
                    .RoadTypeObj(a) = NewData.RoadTypeObj(a)
                Next a
            End If
            If NewData.RiverTypeCounter > .RiverTypeCounter Then
                .RiverTypeCounter = NewData.RiverTypeCounter
                ReDim Preserve .RiverTypeObj(NewData.RiverTypeCounter)
            End If
            If NewData.RiverTypeCounter > - 1 Then
                For a = 0 To NewData.RiverTypeCounter
                    .RiverTypeObj(a) = NewData.RiverTypeObj(a)
                Next a
            End If
            If NewData.LocTypeCounter > .LocTypeCounter Then
                .LocTypeCounter = NewData.LocTypeCounter
                ReDim Preserve .LocTypeObj(NewData.LocTypeCounter)
            End If
            If NewData.LocTypeCounter > - 1 Then
                For a = 0 To NewData.LocTypeCounter
                    .LocTypeObj(a) = NewData.LocTypeObj(a)
                Next a
            End If

            If NewData.SFTypeCounter > .SFTypeCounter Then
                .SFTypeCounter = NewData.SFTypeCounter
                ReDim Preserve .SFTypeObj(NewData.SFTypeCounter)
            End If
            If NewData.SFTypeCounter > - 1 Then
                For a = 0 To NewData.SFTypeCounter
                    .SFTypeObj(a) = NewData.SFTypeObj(a)
                Next a
            End If

            ' People are always loaded here with ReDim Preserve, regardless of
            ' MasterfileReadPeople.
            If NewData.PeopleCounter > .PeopleCounter Then
                .PeopleCounter = NewData.PeopleCounter
                ReDim Preserve .PeopleObj(NewData.PeopleCounter)
            End If
            If NewData.PeopleCounter > - 1 Then
                For a = 0 To NewData.PeopleCounter
                    .PeopleObj(a) = NewData.PeopleObj(a)
                Next a
            End If

            If NewData.ItemTypeCounter > .ItemTypeCounter Then
                .ItemTypeCounter = NewData.ItemTypeCounter
                ReDim Preserve .ItemTypeObj(NewData.ItemTypeCounter)
            End If
            If NewData.ItemTypeCounter > - 1 Then
                For a = 0 To NewData.ItemTypeCounter
                    .ItemTypeObj(a) = NewData.ItemTypeObj(a)
                Next a
            End If

            If NewData.LandscapeTypeCounter > .LandscapeTypeCounter Then
                .LandscapeTypeCounter = NewData.LandscapeTypeCounter
                ReDim Preserve .LandscapeTypeObj(NewData.LandscapeTypeCounter)
            End If
            If NewData.LandscapeTypeCounter > - 1 Then
                For a = 0 To NewData.LandscapeTypeCounter
                    .LandscapeTypeObj(a) = NewData.LandscapeTypeObj(a)
                Next a
            End If

            If NewData.ResearchCounter > .ResearchCounter Then
                .ResearchCounter = NewData.ResearchCounter
                ReDim Preserve .ResearchObj(NewData.ResearchCounter)
            End If
            If NewData.ResearchCounter > - 1 Then
                For a = 0 To NewData.ResearchCounter
                    .ResearchObj(a) = NewData.ResearchObj(a)
                Next a
            End If

            ' Strings and rules are resized to the file's counters with ReDim without Preserve and
            ' then copied in full. This includes empty strings and rules 501–549, so the file
            ' fully defines these tables.
            .StringCounter = NewData.StringCounter
            ReDim .TempString(.StringCounter)
            For a = 0 To .StringCounter
                .TempString(a) = NewData.TempString(a)
            Next a


            .RuleCounter = NewData.RuleCounter
            ReDim .RuleString(.RuleCounter)
            ReDim .RuleGroup(.RuleCounter)
            ReDim .RuleVar(.RuleCounter)
            For a = 0 To .RuleCounter
                .RuleString(a) = NewData.RuleString(a)
                .RuleGroup(a) = NewData.RuleGroup(a)
                .RuleVar(a) = NewData.RuleVar(a)
            Next a
        End With

        ' The research fields are grown per regime before the file is compressed again, as in
        ' LoadMasterFile.
        For a = 0 To game.Data.RegimeCounter
            If game.Data.ResearchCounter > game.Data.RegimeObj(a).ResFieldCounter Then
                game.Data.RegimeObj(a).ResFieldCounter = game.Data.ResearchCounter
                ReDim Preserve game.Data.RegimeObj(a).ResField(game.Data.RegimeObj(a).ResFieldCounter)
            End If
        Next a

        ZipFile(tempmasterfile)

        game.Data.SetEventNames()
        ' LoadGraphics runs after the type tables are replaced, so it works from the newly loaded
        ' data.
        game.Data.LoadGraphics()
        NewData = Nothing
    End Sub
End Class
