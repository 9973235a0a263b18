''' <summary>
''' Runs the per-turn phases and carries out player orders against the shared game data reached
''' through the GameClass given to the constructor. Turn phases walk the map grid, the unit table
''' and each unit's subformation list for one regime, adjusting ownership, recon, entrenchment,
''' morale, experience, supply, readiness, action points and production. Order methods change one
''' unit, hex or location and log history steps. Many methods first run a move prediction on
''' HandyFunctionsObj and then read the cost grid it leaves in EditObj.TempValue, so that call must
''' come before the read. Supply reaches units through DoSupplySystem and LocationProduction and is
''' drawn down in ApToSf, while MaxReadinessRule caps readiness after moves and transfers.
''' </summary>
Public Class ProcessingClass

    ''' <summary>
    ''' Game object given to the constructor; every method reaches the data tables, the
    ''' HandyFunctionsObj helpers and the EditObj scratch grids through it, so all methods read and
    ''' change the same shared state.
    ''' </summary>
    Dim avec As GameClass
    Sub New(ByVal tgame As GameClass)
        avec = tgame
    End Sub

    ''' <summary>
    ''' Resets APPenalty on every hex to 0, then gives each land hex not owned by regnr the value of
    ''' rule variable 4; sea hexes stay 0 whoever owns them. The loops include MapWidth and
    ''' MapHeight, so the hex grid is indexed from 0 to those bounds inclusive, as in every map
    ''' sweep in this class.
    ''' </summary>
    Sub InitialAPPenalty(ByVal regnr As Integer)
        Dim x As Integer
        Dim y As Integer

        For x = 0 To avec.Data.MapWidth
            For y = 0 To avec.Data.MapHeight
                avec.Data.HexObj(x, y).APPenalty = 0
                If avec.Data.HexObj(x, y).Regime <> regnr And avec.Data.LandscapeTypeObj(avec.Data.HexObj(x, y).LandscapeType).IsSea = False Then
                    avec.Data.HexObj(x, y).APPenalty = avec.Data.RuleVar(4)
                End If
            Next y
        Next x

    End Sub

    ''' <summary>
    ''' Plays the card in hand slot cardinhandnr. The card number is read from the slot before the
    ''' slot is removed, so the later lookups still refer to the played card. PPCost is taken from
    ''' ResPts with no balance test, so any affordability check must happen before the call. The
    ''' card's ExecuteEvent is then raised with its two temporary values.
    ''' </summary>
    Sub PlayCard(ByVal regnr As Integer, ByVal cardinhandnr As Integer)
        Dim cardnr As Integer

        cardnr = avec.Data.RegimeObj(regnr).ActionCard(cardinhandnr)
        avec.Data.RegimeObj(regnr).RemoveActionCard(cardinhandnr)
        avec.Data.RegimeObj(regnr).ResPts -= avec.Data.ActionCardObj(cardnr).PPCost
        avec.EventRelatedObj.DoCheckSpecificEvent(avec.Data.ActionCardObj(cardnr).ExecuteEvent, avec.Data.ActionCardObj(cardnr).TempVar0, avec.Data.ActionCardObj(cardnr).TempVar1)

    End Sub

    Sub AutoConquerNeutral(ByVal regnr As Integer)
        Dim j As Integer
        Dim x As Integer
        Dim y As Integer
        Dim todoarray(,) As Integer
        Dim tarhex As New Coordinate

        ' ReDim creates a zero-filled grid, so only hexes set to 1 below are conquered; a hex
        ' bordering several regnr hexes is marked repeatedly but conquered once.
        ReDim todoarray(avec.Data.MapWidth, avec.Data.MapHeight)
        avec.Data.StepNr += 1

        For x = 0 To avec.Data.MapWidth
            For y = 0 To avec.Data.MapHeight

                If avec.Data.HexObj(x, y).Regime = regnr Then
                    For j = 1 To 6
                        tarhex = avec.HandyFunctionsObj.HexNeighbour(x, y, j)
                        If tarhex.onmap = True Then
                            If avec.Data.HexObj(tarhex.x, tarhex.y).Regime = -1 And avec.Data.LandscapeTypeObj(avec.Data.HexObj(tarhex.x, tarhex.y).LandscapeType).IsSea = False Then
                                todoarray(tarhex.x, tarhex.y) = 1
                            End If
                        End If
                    Next j
                End If
            Next y
        Next x

        For x = 0 To avec.Data.MapWidth
            For y = 0 To avec.Data.MapHeight

                If todoarray(x, y) = 1 Then
                    avec.Data.HexObj(x, y).Regime = regnr
                    avec.HandyFunctionsObj.HistoryAddHex(x, y, regnr, -1, -1, -1, Nothing, -1, "", -1)
                End If
            Next y
        Next x

    End Sub

    ''' <summary>
    ''' Records up to three regime slot values for the current round into ExtraStat rows 0, 1 and 2.
    ''' Rule variables 650 to 652 each name the slot for one row; a value of 0 or less leaves that
    ''' row untouched, so slot 0 can never be recorded this way.
    ''' </summary>
    Sub SetExtraStat(ByVal regnr As Integer)

        If avec.Data.RuleVar(650) > 0 Then
            avec.Data.RegimeObj(regnr).ExtraStat(0, avec.Data.Round) = avec.Data.RegimeObj(regnr).RegimeSlot(avec.Data.RuleVar(650))
        End If
        If avec.Data.RuleVar(651) > 0 Then
            avec.Data.RegimeObj(regnr).ExtraStat(1, avec.Data.Round) = avec.Data.RegimeObj(regnr).RegimeSlot(avec.Data.RuleVar(651))
        End If
        If avec.Data.RuleVar(652) > 0 Then
            avec.Data.RegimeObj(regnr).ExtraStat(2, avec.Data.Round) = avec.Data.RegimeObj(regnr).RegimeSlot(avec.Data.RuleVar(652))
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds regnr's view of the map in four full sweeps: reset the seen flags and points, let
    ''' SetHexReconAndZOC add recon and ZOC for each hex, guarantee a minimum recon on and around
    ''' regnr's own hexes, then mark hexes with recon as seen and snapshot them. Each sweep finishes
    ''' across the whole map before the next starts, because the third and fourth sweeps read points
    ''' that the second sweep may have written to any hex.
    ''' </summary>
    Sub SetInitialReconAndZOC(ByVal regnr As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim j As Integer
        Dim tarhex As New Coordinate

        For x = 0 To avec.Data.MapWidth
            For y = 0 To avec.Data.MapHeight

                ' With ShrowdOn set every hex starts unseen and only recon in the last sweep
                ' reveals it; without it every hex starts seen.
                If avec.Data.ShrowdOn Then
                    avec.Data.HexObj(x, y).SeeNow(regnr) = 0
                Else
                    avec.Data.HexObj(x, y).SeeNow(regnr) = 1
                End If


                avec.Data.HexObj(x, y).ReconPts(regnr) = 0

                avec.Data.HexObj(x, y).ZOCPts(regnr) = 0
                ' MaxRecon is a single value per hex, not per regime; it is zeroed here and
                ' overwritten in the last sweep with regnr's own recon, so after this call it
                ' reflects regnr only.
                avec.Data.HexObj(x, y).MaxRecon = 0

            Next y
        Next x

        For x = 0 To avec.Data.MapWidth
            For y = 0 To avec.Data.MapHeight
                avec.HandyFunctionsObj.SetHexReconAndZOC(x, y, regnr)
            Next y
        Next x

        For x = 0 To avec.Data.MapWidth
            For y = 0 To avec.Data.MapHeight

                ' Own hexes and their six neighbours get at least rule variable 8 recon points;
                ' the test only raises values, so with rule variable 8 at 2 a hex at 1 becomes 2
                ' while a hex at 5 from the previous sweep keeps 5.
                If avec.Data.HexObj(x, y).Regime = regnr Then
                    If avec.Data.RuleVar(8) > avec.Data.HexObj(x, y).ReconPts(regnr) Then
                        avec.Data.HexObj(x, y).ReconPts(regnr) = avec.Data.RuleVar(8)
                    End If
                    For j = 1 To 6
                        tarhex = avec.HandyFunctionsObj.HexNeighbour(x, y, j)
                        If tarhex.onmap Then
                            If avec.Data.RuleVar(8) > avec.Data.HexObj(tarhex.x, tarhex.y).ReconPts(regnr) Then
                                avec.Data.HexObj(tarhex.x, tarhex.y).ReconPts(regnr) = avec.Data.RuleVar(8)
                            End If
                        End If
                    Next j
                End If
            Next y
        Next x

        For x = 0 To avec.Data.MapWidth
            For y = 0 To avec.Data.MapHeight
                ' Any hex with at least one recon point becomes seen and stores the landscape,
                ' sprite and owner as regnr last saw them.
                If avec.Data.HexObj(x, y).ReconPts(regnr) >= 1 Then
                    avec.Data.HexObj(x, y).SeeNow(regnr) = 1
                    avec.Data.HexObj(x, y).LastLT(regnr) = avec.Data.HexObj(x, y).LandscapeType
                    avec.Data.HexObj(x, y).LastSpr(regnr) = avec.Data.HexObj(x, y).SpriteNr
                    avec.Data.HexObj(x, y).LastReg(regnr) = avec.Data.HexObj(x, y).Regime
                End If
                avec.Data.HexObj(x, y).MaxRecon = avec.Data.HexObj(x, y).ReconPts(regnr)

            Next y
        Next x

    End Sub

    ''' <summary>
    ''' Runs DoZOCConquest on every hex for regnr in four complete sweeps; j only counts the sweeps.
    ''' Because hex ownership is shared state, each sweep works on the owners left by the one
    ''' before, so changes made in one sweep are visible to the next.
    ''' </summary>
    Sub IntialZOCConquestCheck(ByVal regnr As Integer)
        Dim j As Integer
        Dim x As Integer
        Dim y As Integer

        For j = 0 To 3

            For x = 0 To avec.Data.MapWidth
                For y = 0 To avec.Data.MapHeight
                    avec.HandyFunctionsObj.DoZOCConquest(x, y, regnr)
                Next y
            Next x

        Next j
    End Sub

    ''' <summary>
    ''' Adds entrenchment to regnr's on-map land subformations (SF type Theater 0), then clamps it
    ''' to the landscape's DefBonus floor and DefBonusMax ceiling for the SF's unit group, and
    ''' finally to 9999. Units with PreDef of 0 or more, units off the map (X of -1) and SFs on sea
    ''' hexes are skipped. Example: entrench 10, EntrenchPower 15, DefBonus 20, DefBonusMax 40 gives
    ''' 25; with DefBonus 30 it would be lifted to 30.
    ''' </summary>
    Sub DoEntrench(ByVal regnr As Integer, Optional ByVal onlyauto As Boolean = False)
        Dim unr As Integer
        Dim x As Integer
        Dim e As Integer
        Dim celandtype As Integer
        Dim sfapmem As Integer
        Dim sfnr As Integer
        Dim sftype As Integer
        Dim sfunittype As Integer

        ' UnitCounter is the last used index, so -1 means there are no units at all and the loop
        ' would have nothing to visit.
        If avec.Data.UnitCounter < 0 Then
            Exit Sub
        End If

        For unr = 0 To avec.Data.UnitCounter
            If avec.Data.UnitObj(unr).Regime = regnr And avec.Data.UnitObj(unr).X > -1 And avec.Data.UnitObj(unr).PreDef <= -1 Then
                If avec.Data.UnitObj(unr).SFCount > -1 Then
                    For x = 0 To avec.Data.UnitObj(unr).SFCount
                        sfnr = avec.Data.UnitObj(unr).SFList(x)
                        sfapmem = avec.Data.SFObj(sfnr).Ap
                        sftype = avec.Data.SFObj(sfnr).Type
                        sfunittype = avec.Data.SFTypeObj(sftype).UnitGroup
                        If avec.Data.SFTypeObj(sftype).Theater = 0 Then
                            celandtype = avec.Data.HexObj(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y).LandscapeType
                            If avec.Data.LandscapeTypeObj(celandtype).IsSea = False Then
                                e = Int(avec.Data.SFTypeObj(sftype).EntrenchPower)
                                ' With onlyauto the gain is zeroed but the clamps below still run,
                                ' so entrenchment is only lifted to the landscape floor or cut to
                                ' its ceiling; entrench 10 on a hex with DefBonus 20 becomes 20.
                                If onlyauto = True Then e = 0
                                avec.Data.SFObj(sfnr).CurrentEntrench += e
                                ' The floor is applied before the ceiling, so if a landscape's
                                ' DefBonus exceeded its DefBonusMax the ceiling value would be the
                                ' one kept.
                                If avec.Data.LandscapeTypeObj(celandtype).DefBonus(sfunittype) > avec.Data.SFObj(sfnr).CurrentEntrench Then avec.Data.SFObj(sfnr).CurrentEntrench = avec.Data.LandscapeTypeObj(celandtype).DefBonus(sfunittype)
                                If avec.Data.LandscapeTypeObj(celandtype).DefBonusMax(sfunittype) < avec.Data.SFObj(sfnr).CurrentEntrench Then avec.Data.SFObj(sfnr).CurrentEntrench = avec.Data.LandscapeTypeObj(celandtype).DefBonusMax(sfunittype)
                                If 9999 < avec.Data.SFObj(sfnr).CurrentEntrench Then avec.Data.SFObj(sfnr).CurrentEntrench = 9999
                            End If
                        End If
                    Next x
                End If

            End If
        Next unr

    End Sub

    ''' <summary>
    ''' Raises morale of regnr's subformations toward a ceiling and never lowers it below its
    ''' starting value. The ceiling is the SF people's BaseMorale for the regime's people group,
    ''' scaled by the regime's BaseMorale percent. The gain is rule variable 65 times the ceiling,
    ''' boosted by the unit's HQ staff and then scaled by the SF's readiness. SFs already at or
    ''' above the ceiling are left alone.
    ''' </summary>
    Sub DoMorale(ByVal regnr As Integer)
        Dim peoplegroup As Integer = avec.Data.PeopleObj(avec.Data.RegimeObj(regnr).People).PeopleGroup
        Dim unr As Integer
        Dim HQinv As Integer
        Dim sfnr As Integer
        Dim sfapmem As Integer
        Dim sfarraynr As Integer
        Dim sftype As Integer
        Dim sfpeople As Integer
        Dim sfmormax As Integer
        Dim sfmor As Integer

        Dim sfmorenhancefactor As Integer
        Dim staffrel As Integer
        Dim staffrelperc As Integer

        If avec.Data.UnitCounter < 0 Then
            Exit Sub
        End If

        For unr = 0 To avec.Data.UnitCounter
            If avec.Data.UnitObj(unr).Regime = regnr And avec.Data.UnitObj(unr).PreDef <= -1 Then
                If avec.Data.UnitObj(unr).SFCount > -1 Then
                    For sfarraynr = 0 To avec.Data.UnitObj(unr).SFCount
                        sfnr = avec.Data.UnitObj(unr).SFList(sfarraynr)
                        sfapmem = avec.Data.SFObj(sfnr).Ap
                        sfmor = avec.Data.SFObj(sfnr).Mor
                        sftype = avec.Data.SFObj(sfnr).Type
                        sfpeople = avec.Data.SFObj(sfnr).People
                        ' The morale table is picked by the owning regime's people group, not by
                        ' the SF's own people, so a foreign SF uses its own people's values for
                        ' its owner's group.
                        sfmormax = avec.Data.PeopleObj(sfpeople).BaseMorale(peoplegroup)
                        ' sfmormax is an Integer, so the scaled ceiling is rounded when stored;
                        ' base 80 with a regime BaseMorale of 90 gives 72.
                        sfmormax = sfmormax * (avec.Data.RegimeObj(regnr).BaseMorale / 100)
                        If sfmor < sfmormax Then
                            ' Worked example without an HQ: ceiling 80 and rule variable 65 at 0.1
                            ' give a gain of 8; at readiness 50 that becomes Int(4) = 4, so morale
                            ' 70 rises to 74, while morale 78 would rise to 82 and be cut back to
                            ' 80.
                            sfmorenhancefactor = avec.Data.RuleVar(65) * sfmormax
                            ' An HQ draws on its own staff; other units use their assigned HQ, and
                            ' units whose HQ is -1 get no staff bonus.
                            If avec.Data.UnitObj(unr).IsHQ = True Then
                                HQinv = unr
                            Else
                                HQinv = avec.Data.UnitObj(unr).HQ
                            End If
                            If HQinv > -1 Then
                                ' GetStaffPercent is read twice, with its second argument True and
                                ' False, each result capped at 100; the False result weights rule
                                ' variable 141 and the True result weights the HQ's staff morale
                                ' modifier.
                                staffrel = avec.HandyFunctionsObj.GetStaffPercent(HQinv, True, 0, 0)
                                If staffrel > 100 Then staffrel = 100
                                staffrelperc = avec.HandyFunctionsObj.GetStaffPercent(HQinv, False, 0, 0)
                                If staffrelperc > 100 Then staffrelperc = 100
                                ' The multiplier is 1 plus the two staff terms, each also scaled
                                ' by Gethqpow of the unit as a percent. Example: gain 8, rule
                                ' variable 141 at 0.5, staff percent 100, Gethqpow 100 and a
                                ' morale modifier of 0 give 8 * 1.5 = 12.
                                sfmorenhancefactor = sfmorenhancefactor * (1 + avec.Data.RuleVar(141) * (staffrelperc / 100) * (avec.HandyFunctionsObj.Gethqpow(unr) / 100) + avec.HandyFunctionsObj.GetStaffMoraleMod(HQinv) * (staffrel / 100) * (avec.HandyFunctionsObj.Gethqpow(unr) / 100))
                            End If
                            ' Readiness scales the final gain and Int truncates it, so an SF at
                            ' readiness 0 gains no morale this turn.
                            sfmorenhancefactor = Int(sfmorenhancefactor * (avec.Data.SFObj(sfnr).Rdn / 100))
                            avec.Data.SFObj(sfnr).Mor += sfmorenhancefactor
                            If avec.Data.SFObj(sfnr).Mor > sfmormax Then
                                avec.Data.SFObj(sfnr).Mor = sfmormax
                            End If
                        End If
                        sfmorenhancefactor = 0
                    Next sfarraynr
                End If
            End If
        Next unr
    End Sub

    ''' <summary>
    ''' Adds experience to regnr's subformations in tiers against rule variable 63: below half of it
    ''' the gain is rule variable 64, below three quarters half of that, below the full value a
    ''' quarter, and at or above it nothing. The tier gain is then raised by HQ staff and the result
    ''' capped at rule variable 81. Int truncates the fractions, so rule variable 64 at 5 gives tier
    ''' gains 5, 2 and 1.
    ''' </summary>
    Sub DoTraining(ByVal regnr As Integer)
        Dim peoplegroup As Integer = avec.Data.PeopleObj(avec.Data.RegimeObj(regnr).People).PeopleGroup
        Dim unr As Integer
        Dim HQinv As Integer
        Dim sfnr As Integer
        Dim sfapmem As Integer
        Dim sfarraynr As Integer
        Dim sftype As Integer
        Dim sfpeople As Integer
        Dim sfmor As Integer
        Dim sfxp As Integer
        Dim sfxpenhancefactor As Integer
        Dim sfunittype As Integer
        Dim staffrelperc As Integer

        If avec.Data.UnitCounter < 0 Then
            Exit Sub
        End If

        For unr = 0 To avec.Data.UnitCounter
            If avec.Data.UnitObj(unr).Regime = regnr And avec.Data.UnitObj(unr).PreDef <= -1 Then
                If avec.Data.UnitObj(unr).SFCount > -1 Then
                    For sfarraynr = 0 To avec.Data.UnitObj(unr).SFCount
                        sfnr = avec.Data.UnitObj(unr).SFList(sfarraynr)
                        sfapmem = avec.Data.SFObj(sfnr).Ap
                        sfmor = avec.Data.SFObj(sfnr).Mor
                        sftype = avec.Data.SFObj(sfnr).Type
                        sfpeople = avec.Data.SFObj(sfnr).People
                        sfxp = avec.Data.SFObj(sfnr).Xp
                        sfunittype = avec.Data.SFTypeObj(sftype).UnitGroup
                        sfxpenhancefactor = 0
                        If avec.Data.UnitObj(unr).IsHQ = True Then
                            HQinv = unr
                        Else
                            HQinv = avec.Data.UnitObj(unr).HQ
                        End If
                        ' Example: rule variable 63 at 100 and 64 at 8; Xp 60 is in the second
                        ' tier and gains 4. With staff percent 100, rule variable 72 at 1 and
                        ' Gethqpow 50 the gain becomes 4 * 1.5 = 6, so Xp ends at 66.
                        If sfxp < avec.Data.RuleVar(63) * 0.5 Then
                            sfxpenhancefactor += Int(avec.Data.RuleVar(64))
                        ElseIf sfxp < avec.Data.RuleVar(63) * 0.75 Then
                            sfxpenhancefactor += Int(avec.Data.RuleVar(64) / 2)
                        ElseIf sfxp < avec.Data.RuleVar(63) Then
                            sfxpenhancefactor += Int(avec.Data.RuleVar(64) / 4)
                        End If
                        If HQinv > -1 Then
                            staffrelperc = avec.HandyFunctionsObj.GetStaffPercent(HQinv, True, 0, 0)
                            If staffrelperc > 100 Then staffrelperc = 100
                            ' Only the staff percent from GetStaffPercent with True is used here,
                            ' capped at 100; units without an HQ keep the unmodified tier gain.
                            sfxpenhancefactor = sfxpenhancefactor * (1 + (avec.Data.RuleVar(72) * (staffrelperc / 100)) * (avec.HandyFunctionsObj.Gethqpow(unr) / 100))
                        End If
                        avec.Data.SFObj(sfnr).Xp += sfxpenhancefactor
                        ' The cap only lowers values, so Xp already above rule variable 81 from
                        ' any source is pulled down to it here.
                        If avec.Data.SFObj(sfnr).Xp > avec.Data.RuleVar(81) Then
                            avec.Data.SFObj(sfnr).Xp = avec.Data.RuleVar(81)
                        End If
                    Next sfarraynr
                End If
            End If
        Next unr

    End Sub

    ''' <summary>
    ''' Turns supply into readiness and action points for every unit of the regime whose turn it is.
    ''' The first pass sizes each unit's demand against the supply it can draw, its own or its
    ''' carrier's when OnBoard is set; the second charges that supply per SF, cuts readiness on
    ''' shortfall or restores it when fed, and sets SupplyConsume. The third pass, run only after
    ''' the first two have finished for all units, derives each SF's AP and EP from readiness and
    ''' SupplyConsume.
    ''' </summary>
    Sub ApToSf()
        Dim tsupall As Single
        Dim tsupneed As Integer
        Dim tsup As Integer

        Dim unr As Integer
        Dim delta As Integer
        Dim rdnloss As Integer
        Dim unittotype As Integer
        Dim sfnr As Integer
        Dim sfqty As Integer
        Dim sfreq As Integer
        Dim minapcunon As Single
        Dim apvessupchange As Integer
        Dim sfarraynr As Integer
        Dim sfep As Integer
        Dim apcfromsup As Single
        Dim anyrdnloss As Integer
        Dim rdnloss2 As Integer
        Dim sforderdow As Integer
        Dim apfactor As Single

        Dim apvesup As Single

        ' First pass covers units of Data.Turn with PreDef of -1 or less: LastAP is cleared and
        ' the demand figures are rebuilt from the unit's SFs.
        If avec.Data.UnitCounter > -1 Then

            For unr = 0 To avec.Data.UnitCounter
                If avec.Data.UnitObj(unr).Regime = avec.Data.Turn And avec.Data.UnitObj(unr).PreDef <= -1 Then
                    avec.Data.UnitObj(unr).LastAP = -1
                    sforderdow = 0
                    tsup = 0

                    If avec.Data.UnitObj(unr).SFCount > -1 Then
                        For sfarraynr = 0 To avec.Data.UnitObj(unr).SFCount
                            sfnr = avec.Data.UnitObj(unr).SFList(sfarraynr)
                            unittotype = avec.Data.SFObj(sfnr).Type
                            sfqty = avec.Data.SFObj(sfnr).Qty
                            ' tsup is the basic need, half of BasicSupplyNeed times quantity
                            ' summed over SFs, and the Integer sum rounds each addition. If the
                            ' first SFs need supply but round to 0, tsup becomes 1, so a needing
                            ' unit never has a basic need of 0. sforderdow sums the full use
                            ' reported by SFSupplyUse.
                            tsup += (avec.Data.SFTypeObj(unittotype).BasicSupplyNeed / 2) * sfqty
                            If avec.Data.SFTypeObj(unittotype).BasicSupplyNeed > 0 And tsup = 0 Then tsup = 1
                            sfreq = avec.HandyFunctionsObj.SFSupplyUse(sfnr)
                            sforderdow += sfreq
                        Next sfarraynr

                        ' apvesup is the share of full use the source can pay, 1 when it covers
                        ' everything; minapcunon is the share of use above the basic need still
                        ' covered once the basic need is paid. Example: Supply 60, basic need 20
                        ' and full use 100 give apvesup 0.6 and minapcunon (60 - 20) / (100 - 20)
                        ' = 0.5; with Supply 15 minapcunon is 0.
                        If avec.Data.UnitObj(unr).OnBoard = -1 Then
                            If sforderdow > avec.Data.UnitObj(unr).Supply Then
                                apvesup = avec.Data.UnitObj(unr).Supply / sforderdow
                            Else
                                apvesup = 1
                            End If
                            If sforderdow > tsup Then
                                If tsup < avec.Data.UnitObj(unr).Supply Then
                                    minapcunon = (avec.Data.UnitObj(unr).Supply - tsup) / (sforderdow - tsup)
                                    If minapcunon > 1 Then
                                        minapcunon = 1
                                    End If
                                Else
                                    minapcunon = 0
                                End If
                            Else
                                minapcunon = 1
                            End If
                        Else
                            ' A unit carried by another draws on the carrier's Supply with the
                            ' same formulas, so passengers and carrier draw from one balance.
                            If sforderdow > avec.Data.UnitObj(avec.Data.UnitObj(unr).OnBoard).Supply Then
                                apvesup = avec.Data.UnitObj(avec.Data.UnitObj(unr).OnBoard).Supply / sforderdow
                            Else
                                apvesup = 1
                            End If
                            If sforderdow > tsup Then
                                If tsup < avec.Data.UnitObj(avec.Data.UnitObj(unr).OnBoard).Supply Then
                                    minapcunon = (avec.Data.UnitObj(avec.Data.UnitObj(unr).OnBoard).Supply - tsup) / (sforderdow - tsup)
                                    If minapcunon > 1 Then
                                        minapcunon = 1
                                    End If
                                Else
                                    minapcunon = 0
                                End If
                            Else
                                minapcunon = 1
                            End If
                        End If

                    End If

                    rdnloss = 0
                    rdnloss2 = 0
                    apfactor = 0

                    ' do rdn loss due to suply proiblems
                    If avec.Data.UnitObj(unr).SFCount > -1 Then
                        For sfarraynr = 0 To avec.Data.UnitObj(unr).SFCount
                            sfnr = avec.Data.UnitObj(unr).SFList(sfarraynr)
                            unittotype = avec.Data.SFObj(sfnr).Type
                            sfqty = avec.Data.SFObj(sfnr).Qty
                            sfreq = avec.HandyFunctionsObj.SFSupplyUse(sfnr)
                            apvessupchange = sfreq
                            ' Each SF draws Int(its use times apvesup); apcfromsup is the fraction
                            ' of its basic need left unpaid. Example: use 10 and apvesup 0.6 draw
                            ' 6; with basic need 8 the shortfall is 1 - 6/8 = 0.25, with basic
                            ' need 5 it is 0.
                            tsupneed = (avec.Data.SFTypeObj(unittotype).BasicSupplyNeed / 2) * sfqty
                            If avec.Data.SFTypeObj(unittotype).BasicSupplyNeed > 0 And tsupneed = 0 Then tsupneed = 1
                            tsupall = apvesup

                            tsup = Int(apvessupchange * tsupall)
                            If tsup >= tsupneed Then
                                apcfromsup = 0
                            Else
                                apcfromsup = 1 - (tsup / tsupneed)
                            End If
                            rdnloss += sfqty
                            rdnloss2 += tsup
                            apfactor += sfqty * apcfromsup
                            delta = avec.Data.SFObj(sfnr).Rdn
                            ' Readiness drops by rule variable 61 percent scaled by the shortfall,
                            ' truncated, and is floored at rule variable 60. Example: rule
                            ' variable 61 at 20 and shortfall 0.25 give a 5 percent cut, so
                            ' readiness 80 becomes 76.
                            anyrdnloss = avec.Data.RuleVar(61)
                            anyrdnloss = anyrdnloss * apcfromsup
                            avec.Data.SFObj(sfnr).Rdn = Int(avec.Data.SFObj(sfnr).Rdn * ((100 - anyrdnloss) / 100))
                            If avec.Data.SFObj(sfnr).Rdn < avec.Data.RuleVar(60) Then avec.Data.SFObj(sfnr).Rdn = avec.Data.RuleVar(60)

                            ' A fully fed SF regains rule variable 59 readiness times minapcunon,
                            ' reduced on land by the square root of the hex's DammageToInfra
                            ' (capped at 90) as a percent, and capped at 100. Example: rule
                            ' variable 59 at 10, minapcunon 0.5 and damage 400 give 5 * (1 -
                            ' 20/100) = 4 points; on sea hexes the damage reduction is skipped.
                            If apcfromsup = 0 Then
                                anyrdnloss = avec.Data.RuleVar(59) * minapcunon
                                If avec.Data.UnitObj(unr).X > -1 Then
                                    If avec.Data.LandscapeTypeObj(avec.Data.HexObj(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y).LandscapeType).IsSea = False Then
                                        delta = Int(Math.Sqrt(avec.Data.HexObj(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y).DammageToInfra))
                                    End If
                                Else
                                    delta = 0
                                End If
                                If delta > 90 Then delta = 90
                                If avec.Data.UnitObj(unr).X > -1 Then
                                    If avec.Data.LandscapeTypeObj(avec.Data.HexObj(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y).LandscapeType).IsSea = False Then
                                        anyrdnloss = anyrdnloss * (1 - (delta / 100))
                                    End If
                                End If
                                avec.Data.SFObj(sfnr).Rdn += anyrdnloss
                                If 100 < avec.Data.SFObj(sfnr).Rdn Then avec.Data.SFObj(sfnr).Rdn = 100
                            End If

                            ' The drawn amount leaves the unit's own Supply, or the carrier's for
                            ' a passenger, SF by SF; later SFs of the same unit still draw by the
                            ' fixed apvesup computed above, not by the reduced balance.
                            If avec.Data.UnitObj(unr).OnBoard = -1 Then
                                avec.Data.UnitObj(unr).Supply -= tsup
                            Else
                                avec.Data.UnitObj(avec.Data.UnitObj(unr).OnBoard).Supply -= tsup
                            End If
                        Next sfarraynr
                        ' SupplyConsume is 100 times one minus the quantity-weighted average
                        ' shortfall. Example: 3 men with no shortfall and 1 with shortfall 1 give
                        ' 100 * (1 - 1/4) = 75. A unit whose SFs have zero total quantity gets 0.
                        If rdnloss > 0 Then
                            apfactor = apfactor / rdnloss
                            avec.Data.UnitObj(unr).SupplyConsume = 100 * (1 - apfactor)
                        Else
                            avec.Data.UnitObj(unr).SupplyConsume = 0
                        End If
                        ' Readiness caps from damaged ports and airfields are applied after supply
                        ' has restored readiness, so this turn's recovery cannot push past the
                        ' cap.
                        MaxReadinessRule(unr)

                    End If
                End If
            Next unr
        End If

        ' Third pass, again for units of Data.Turn but without the PreDef filter: AP becomes half
        ' readiness plus half SupplyConsume, truncated and capped at 100, then multiplied by the
        ' SF type's ApMod. Example: readiness 80 and SupplyConsume 75 give Int(77.5) = 77.
        If avec.Data.UnitCounter > -1 Then
            For unr = 0 To avec.Data.UnitCounter
                If avec.Data.UnitObj(unr).Regime = avec.Data.Turn Then
                    If avec.Data.UnitObj(unr).SFCount > -1 Then
                        For sfarraynr = 0 To avec.Data.UnitObj(unr).SFCount
                            sfnr = avec.Data.UnitObj(unr).SFList(sfarraynr)
                            avec.Data.SFObj(sfnr).Ap = Int((avec.Data.SFObj(sfnr).Rdn * 0.5) + (avec.Data.UnitObj(unr).SupplyConsume * 0.5))
                            If avec.Data.SFObj(sfnr).Ap > 100 Then avec.Data.SFObj(sfnr).Ap = 100
                            avec.Data.SFObj(sfnr).Ap = avec.Data.SFObj(sfnr).Ap * avec.Data.SFTypeObj(avec.Data.SFObj(sfnr).Type).ApMod
                            sfep = avec.HandyFunctionsObj.GetSfEPGrowth(sfnr)
                            ' EP grows by GetSfEPGrowth scaled by AP as a percent and is capped at
                            ' that growth times rule variable 42; with growth 10, AP 77 and rule
                            ' variable 42 at 3, EP grows by 10 * 0.77 and can never exceed 30.
                            avec.Data.SFObj(sfnr).EP += sfep * (avec.Data.SFObj(sfnr).Ap / 100)
                            If (sfep * avec.Data.RuleVar(42)) < avec.Data.SFObj(sfnr).EP Then
                                avec.Data.SFObj(sfnr).EP = sfep * avec.Data.RuleVar(42)
                            End If
                            ' Off-map SFs get no floor; SFs of Theater 1 types, or any SF on a sea
                            ' hex, get AP of at least rule variable 44.
                            If avec.Data.UnitObj(unr).X < 0 Then
                            ElseIf avec.Data.SFTypeObj(avec.Data.SFObj(sfnr).Type).Theater = 1 Or avec.Data.LandscapeTypeObj(avec.Data.HexObj(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y).LandscapeType).IsSea Then
                                If avec.Data.RuleVar(44) > avec.Data.SFObj(sfnr).Ap Then
                                    avec.Data.SFObj(sfnr).Ap = avec.Data.RuleVar(44)
                                End If
                            End If

                            ' SetAPToZero overrides everything above, and the flag is cleared
                            ' afterwards for every unit, units of other regimes included, so it
                            ' only ever affects one AP calculation.
                            If avec.Data.UnitObj(unr).SetAPToZero = 1 Then
                                avec.Data.SFObj(sfnr).Ap = 0
                            End If

                        Next sfarraynr
                    End If
                End If
                avec.Data.UnitObj(unr).SetAPToZero = 0
            Next unr
        End If

    End Sub

    ''' <summary>
    ''' Moves supply down the HQ tree of the regime whose turn it is. HQs first get a level: 0 for
    ''' HQs with no HQ, n + 1 for those under a level n HQ. Levels are then walked deepest first to
    ''' work out what each HQ must ask of its parent, and top first to hand supply down, so a
    ''' parent's delivery lands before the child passes it on. Each unit's LastSupplyPercent finally
    ''' records what it received against what it asked for.
    ''' </summary>
    Sub DoSupplySystem()
        Dim onhq As Integer
        Dim tsup As Integer
        Dim ctohqsup As Integer
        Dim totreq() As Integer
        Dim reqpart() As Integer
        Dim unr As Integer
        Dim ctohqtrans() As Integer
        Dim reqsup() As Integer
        Dim osprev As Integer
        Dim reqsupinc As Integer
        Dim mlist As CoordList
        Dim tlist As SimpleList
        Dim mapdis As Integer
        Dim x As Integer
        Dim supplyratio As Single
        Dim recipient As Integer
        Dim arraynr As Integer
        Dim tempsup As Integer
        Dim delta As Integer

        Dim havetodobase As Integer
        Dim changemade As Integer

        ReDim totreq(avec.Data.UnitCounter)
        ReDim reqpart(avec.Data.UnitCounter)
        If avec.Data.UnitCounter < 0 Then Exit Sub
        ReDim ctohqtrans(avec.Data.UnitCounter)
        ReDim reqsup(avec.Data.UnitCounter)
        havetodobase = -1

        ' Per-run state: ctohqtrans holds each HQ's level (-1 until assigned) and reqsup each HQ's
        ' request to its parent. SupplyConsume is reset only for units whose PreDef is exactly -1.
        For unr = 0 To avec.Data.UnitCounter
            ctohqtrans(unr) = -1
            reqsup(unr) = 0
            avec.Data.UnitObj(unr).SupplyInReq = 0
            If avec.Data.UnitObj(unr).Regime = avec.Data.Turn And avec.Data.UnitObj(unr).PreDef = -1 Then
                avec.Data.UnitObj(unr).SupplyConsume = 0
            End If
        Next unr

        ' The first pass gives level 0 to top HQs, each later pass gives level havetodobase to HQs
        ' whose parent got the previous level, and the loop stops after a pass that assigns
        ' nothing. With A on top, B under A and C under B, passes set A=0, B=1, C=2 and a fourth
        ' finds nothing. HQs whose chain never reaches a top HQ stay at -1 and are skipped by both
        ' later phases.
        Do
            changemade = 0
            havetodobase += 1
            For unr = 0 To avec.Data.UnitCounter
                If avec.Data.UnitObj(unr).Regime = avec.Data.Turn Then
                    If avec.Data.UnitObj(unr).IsHQ = True And avec.Data.UnitObj(unr).PreDef <= -1 Then
                        If havetodobase = 0 Then
                            If avec.Data.UnitObj(unr).HQ = -1 Then
                                ctohqtrans(unr) = 0
                                changemade = 1
                            End If
                        ElseIf avec.Data.UnitObj(unr).HQ > -1 And ctohqtrans(unr) = -1 Then
                            If avec.Data.UnitObj(unr).PreDef <= -1 Then
                                onhq = avec.Data.UnitObj(unr).HQ
                                If ctohqtrans(onhq) = havetodobase - 1 Then
                                    changemade = 1
                                    ctohqtrans(unr) = havetodobase
                                End If
                            End If

                        End If
                    End If
                End If
            Next unr
        Loop Until changemade = 0

        ' havetodobase now holds the deepest level used; with no HQs at all it becomes -1 and both
        ' level loops run zero times.
        havetodobase -= 1

        ' Deepest level first, so a sub-HQ's reqsup is final before its parent adds it up.
        For arraynr = havetodobase To 0 Step -1
            For unr = 0 To avec.Data.UnitCounter
                If avec.Data.UnitObj(unr).Regime = avec.Data.Turn And avec.Data.UnitObj(unr).IsHQ = True And avec.Data.UnitObj(unr).PreDef <= -1 Then
                    If arraynr = ctohqtrans(unr) Then

                        ' get total sup needed
                        tsup = avec.Data.UnitObj(unr).Supply - avec.Data.UnitObj(unr).Reserve
                        ' Spare supply is Supply above Reserve, floored at 0; tempsup collects the
                        ' demand of the HQ's direct subordinates.
                        tempsup = 0
                        If tsup < 0 Then
                            tsup = 0
                        End If

                        ' Subordinate HQs add their own request, other units their UnitSupplyNeed
                        ' with True; totreq keeps each subordinate's demand for the percentage at
                        ' the end, and SupplyInReq shows it on non-HQ units.
                        For x = 0 To avec.Data.UnitCounter
                            If avec.Data.UnitObj(x).Regime = avec.Data.Turn Then
                                If avec.Data.UnitObj(x).HQ = unr And avec.Data.UnitObj(x).PreDef <= -1 Then
                                    If avec.Data.UnitObj(x).IsHQ = True Then
                                        tempsup += reqsup(x)
                                        totreq(x) = reqsup(x)
                                    Else
                                        ctohqsup = avec.HandyFunctionsObj.UnitSupplyNeed(x, True)
                                        tempsup += ctohqsup
                                        totreq(x) = ctohqsup
                                        avec.Data.UnitObj(x).SupplyInReq = ctohqsup
                                    End If
                                End If
                            End If
                        Next x

                        ' calculate surplus needed

                        If avec.Data.UnitObj(unr).HQ <> -1 Then
                            ' An HQ that has a parent passes on only SOSupReqPercent of its
                            ' subordinates' demand, while a top HQ's figure is not scaled.
                            ' Example: subordinates needing 90 at 50 percent count as 45.
                            tempsup = tempsup * (avec.Data.UnitObj(unr).SOSupReqPercent / 100)
                        End If
                        tempsup += avec.HandyFunctionsObj.UnitSupplyNeed(unr, False)

                        ' The request is the shortfall only. Example: Supply 100 and Reserve 20
                        ' leave 80 spare; demand 45 plus own need 10 is 55, a surplus, so reqsup
                        ' is 0; with Supply 40 and Reserve 20 the request would be 55 - 20 = 35.
                        ctohqsup = tsup - tempsup

                        If ctohqsup < 0 Then
                            reqsup(unr) = -(ctohqsup)
                        Else
                            reqsup(unr) = 0
                        End If
                        avec.Data.UnitObj(unr).SupplyInReq = reqsup(unr)

                    End If
                End If
            Next unr
        Next arraynr

        ' When have needs and capacity calculate surpus

        For arraynr = 0 To havetodobase
            ' Top level first: each HQ distributes from its Supply as it stands, which already
            ' includes what its parent handed down earlier in this loop. Reserve is not held back
            ' in this phase, and only on-map subordinates are served.
            For unr = 0 To avec.Data.UnitCounter
                If avec.Data.UnitObj(unr).Regime = avec.Data.Turn And avec.Data.UnitObj(unr).IsHQ = True Then
                    If arraynr = ctohqtrans(unr) Then
                        tsup = avec.Data.UnitObj(unr).Supply
                        tempsup = avec.HandyFunctionsObj.UnitSupplyNeed(unr, False)
                        If tsup < 0 Then
                            tsup = 0
                        End If

                        avec.HandyFunctionsObj.SetCapForUnit(unr)

                        tlist = New SimpleList()

                        For x = 0 To avec.Data.UnitCounter
                            If avec.Data.UnitObj(x).X > -1 And avec.Data.UnitObj(x).Regime = avec.Data.Turn Then
                                If avec.Data.UnitObj(x).PreDef <= -1 Then
                                    If avec.Data.UnitObj(x).HQ = unr Then
                                        If avec.Data.UnitObj(x).IsHQ = True Then
                                            tempsup += reqsup(x)
                                        Else
                                            ctohqsup = avec.HandyFunctionsObj.UnitSupplyNeed(x, True)
                                            tempsup += ctohqsup
                                        End If

                                    End If
                                End If
                            End If
                        Next x

                        ' SupplyReq stores the subordinates' demand alone; supplyratio compares
                        ' all demand, own need included, with Supply and spreads any shortage
                        ' evenly. Example: Supply 60, own need 10 and subordinates asking 40 and
                        ' 70 give 60/120 = 0.5, so they are offered 20 and 35.
                        avec.Data.UnitObj(unr).SupplyReq = tempsup - avec.HandyFunctionsObj.UnitSupplyNeed(unr, False)

                        If tempsup > tsup Then
                            supplyratio = tsup / tempsup
                        Else
                            supplyratio = 1
                        End If

                        For x = 0 To avec.Data.UnitCounter
                            If avec.Data.UnitObj(x).X > -1 And avec.Data.UnitObj(x).Regime = avec.Data.Turn Then
                                If avec.Data.UnitObj(x).PreDef <= -1 Then

                                    If avec.Data.UnitObj(x).HQ = unr Then
                                        ctohqsup = 0
                                        If avec.Data.UnitObj(x).IsHQ = False Then
                                            ctohqsup = avec.HandyFunctionsObj.UnitSupplyNeed(x, True)
                                        End If
                                        If avec.Data.UnitObj(x).IsHQ = True Then
                                            ctohqsup += reqsup(x)
                                        End If
                                        ctohqsup = Int(ctohqsup * supplyratio)
                                        tlist.Add(x, 0, ctohqsup, 0, 0, 0, 0)
                                    End If
                                End If
                            End If
                        Next x

                        ' Nothing is sent when the HQ has no on-map subordinates or is itself off
                        ' the map.
                        If tlist.Counter > -1 Then

                            If avec.Data.UnitObj(unr).X > -1 Then
                                mapdis = avec.Data.RuleVar(99)
                                ' The move prediction from the HQ's hex fills EditObj.TempValue
                                ' with costs; subordinates costing more than rule variable 3 are
                                ' marked in Data2 and get nothing this turn.
                                mlist = avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.Turn, mapdis, 99, avec.Data.RuleVar(3), avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, True, True, True, True, False, True, False, False, False, False, False, 0)

                                For x = 0 To tlist.Counter
                                    If avec.EditObj.TempValue(avec.Data.UnitObj(tlist.Id(x)).X, avec.Data.UnitObj(tlist.Id(x)).Y) > avec.Data.RuleVar(3) Then
                                        tlist.Data2(x) = 1
                                    Else
                                        tlist.Data2(x) = 0
                                    End If
                                Next x

                                For x = 0 To tlist.Counter
                                    If tlist.Data2(x) = 0 Then
                                        recipient = tlist.Id(x)
                                        ctohqsup = tlist.Data1(x)
                                        osprev = ctohqsup

                                        ' Distance cuts all start from the original offer and are
                                        ' checked in order, so the highest threshold passed wins:
                                        ' beyond rule variable 51 it is 75 percent, beyond 52
                                        ' half, beyond 53 a quarter. An offer of 40 past the first
                                        ' two thresholds becomes 20.
                                        If avec.EditObj.TempValue(avec.Data.UnitObj(tlist.Id(x)).X, avec.Data.UnitObj(tlist.Id(x)).Y) > avec.Data.RuleVar(51) Then ctohqsup = Int(osprev * 0.75)
                                        If avec.EditObj.TempValue(avec.Data.UnitObj(tlist.Id(x)).X, avec.Data.UnitObj(tlist.Id(x)).Y) > avec.Data.RuleVar(52) Then ctohqsup = Int(osprev * 0.5)
                                        If avec.EditObj.TempValue(avec.Data.UnitObj(tlist.Id(x)).X, avec.Data.UnitObj(tlist.Id(x)).Y) > avec.Data.RuleVar(53) Then ctohqsup = Int(osprev * 0.25)

                                        reqsupinc = ctohqsup
                                        ' GetAntiSupply gives the percent lost on the route; the
                                        ' loss is truncated, logged for the regime and the route,
                                        ' and taken from what arrives. The HQ still pays the whole
                                        ' distance-cut amount, so with 20 sent and 25 percent loss
                                        ' the recipient gains 15 while the HQ's Supply and
                                        ' SupplyOut change by 20.
                                        delta = avec.HandyFunctionsObj.GetAntiSupply(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, avec.Data.UnitObj(recipient).X, avec.Data.UnitObj(recipient).Y)
                                        delta = Int(ctohqsup * (delta / 100))

                                        ctohqsup -= delta
                                        avec.Data.RegimeObj(avec.Data.Turn).SASSupplyLost += delta
                                        avec.HandyFunctionsObj.SetAntiSupplyKills(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, avec.Data.UnitObj(recipient).X, avec.Data.UnitObj(recipient).Y, delta, 0, 0)

                                        avec.Data.UnitObj(recipient).Supply += ctohqsup
                                        reqpart(recipient) += ctohqsup
                                        avec.Data.UnitObj(recipient).SupplyLost += delta
                                        avec.Data.UnitObj(recipient).SupplyIn += ctohqsup
                                        avec.Data.UnitObj(unr).SupplyOut += reqsupinc
                                        tlist.Data1(x) -= ctohqsup
                                        avec.Data.UnitObj(unr).Supply -= reqsupinc
                                    End If
                                Next x

                            End If

                        End If

                    End If
                End If
            Next unr
        Next arraynr

        ' LastSupplyPercent is what arrived over what was asked, truncated, so 15 of 40 gives 37;
        ' units that asked nothing, top HQs included, get -1.
        For unr = 0 To avec.Data.UnitCounter
            If avec.Data.UnitObj(unr).Regime = avec.Data.Turn Then
                If totreq(unr) > 0 Then
                    avec.Data.UnitObj(unr).LastSupplyPercent = Int(reqpart(unr) / totreq(unr) * 100)
                Else
                    avec.Data.UnitObj(unr).LastSupplyPercent = -1
                End If
            End If
        Next unr

    End Sub

    ''' <summary>
    ''' Runs production for every location on a hex owned by the regime whose turn it is and linked
    ''' to an HQ. A first pass records per location whether production is blocked (Data1 = 1), the
    ''' move cost from its HQ (Data2) and the interdiction percent on that route (Data3). A second
    ''' pass then works through each location's four production slots, turning points into supply,
    ''' research points, regime slot values or troops delivered to the HQ, and keeps leftover points
    ''' for the next turn.
    ''' </summary>
    Sub LocationProduction()

        Dim predictmovetype As Integer
        Dim unr As Integer
        Dim loc As Integer
        Dim loctype As Integer
        Dim x As Integer
        Dim y As Integer
        Dim navyunr As Integer
        Dim regnrno As Integer
        Dim tarmor As Integer
        Dim cpc As Integer
        Dim tlist As SimpleList = New SimpleList
        Dim ignoreint As Integer
        Dim PList As CoordList
        Dim onp As Boolean
        Dim p As Integer
        Dim ttar As Integer
        Dim todothis As Integer
        Dim specialprodperc As Single
        Dim trem As Integer
        Dim ctarx As Integer
        Dim ctary As Integer
        Dim Canreach As CanProduceItemResult
        Dim delta As Integer
        Dim multipurpsingle As Integer
        Dim hqstaff As Integer
        Dim hqpower As Integer
        Dim hqnewpower As Integer
        Dim hqextra As Integer
        Dim apfactor As Single
        Dim sfnr As Integer
        Dim minapcunon As Integer
        Dim oldxp As Integer
        Dim anyrdnloss As Single

        predictmovetype = avec.Data.RuleVar(0)
        ignoreint = avec.Data.RuleVar(3)

        If avec.Data.LocCounter = -1 Then Exit Sub

        For loc = 0 To avec.Data.LocCounter
            regnrno = avec.Data.HexObj(avec.Data.LocObj(loc).X, avec.Data.LocObj(loc).Y).Regime
            loctype = avec.Data.LocObj(loc).Type
            If regnrno = avec.Data.Turn Then
                If avec.Data.LocObj(loc).HQ > -1 Then

                    tlist.Add(loc, avec.Data.LocTypeObj(loctype).ZOrder, 0, 0, 0, 0, 0)

                End If
            End If
        Next loc

        If tlist.Counter = -1 Then Exit Sub

        ' Each entry carries its location type's ZOrder and locations are handled in the order
        ' SimpleList.Sort leaves them, which matters because each location changes shared regime
        ' slots and HQ contents before the next one runs.
        tlist.Sort()

        For x = 0 To tlist.Counter

            cpc = tlist.Id(x)
            ctarx = avec.Data.LocObj(cpc).X
            ctary = avec.Data.LocObj(cpc).Y
            unr = avec.Data.LocObj(cpc).HQ

            regnrno = avec.Data.HexObj(avec.Data.LocObj(cpc).X, avec.Data.LocObj(cpc).Y).Regime

            ' A location is blocked when its HQ is off the map or the location hex is absent from
            ' the HQ's move prediction; for a human regime with rule variable 312 at 1 the
            ' prediction gets 0 instead of rule variable 3 as its fourth argument.
            If unr > -1 Then
                If avec.Data.UnitObj(unr).X = -1 Then
                    tlist.Data1(x) = 1
                Else
                    predictmovetype = avec.Data.RuleVar(99)
                    ignoreint = avec.Data.RuleVar(3)
                    If avec.Data.RegimeObj(avec.Data.Turn).AI = False And avec.Data.RuleVar(312) = 1 Then ignoreint = 0
                    PList = avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.Turn, predictmovetype, 99, ignoreint, avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, True, True, False, True, False, False, False, False, False, False, False, 0)
                    If PList.counter > -1 Then
                        onp = False
                        For y = 0 To PList.counter
                            ' onp is reset per coordinate and the loop exits on a match, so after
                            ' the loop it is True only when the location hex is in the prediction
                            ' list.
                            onp = False
                            If PList.coord(y).x = ctarx And PList.coord(y).y = ctary Then
                                onp = True
                                Exit For
                            End If
                        Next y
                        If onp = False Then
                            tlist.Data1(x) = 1
                        Else
                            ' Data2 keeps the prediction's cost to the location and Data3 the
                            ' interdiction percent; every slot in the second pass reads both.
                            tlist.Data2(x) = avec.EditObj.TempValue(ctarx, ctary)
                            p = avec.HandyFunctionsObj.GetAntiSupply(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, ctarx, ctary)
                            tlist.Data3(x) = p
                        End If
                    Else
                        tlist.Data1(x) = 1
                    End If
                End If
            Else
                tlist.Data1(x) = 1
            End If

        Next x

        For x = 0 To tlist.Counter

            cpc = tlist.Id(x)
            ctarx = avec.Data.LocObj(cpc).X
            ctary = avec.Data.LocObj(cpc).Y
            unr = avec.Data.LocObj(cpc).HQ

            ' This prediction reuses predictmovetype and ignoreint as the first pass left them.
            If avec.Data.RegimeObj(avec.Data.Turn).AI = False And avec.Data.RuleVar(312) = 1 Then ignoreint = 0
            PList = avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.Turn, predictmovetype, 99, ignoreint, avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, True, True, False, True, False, False, False, False, False, False, False, 0)

            loctype = avec.Data.LocObj(cpc).Type
            p = 0

            Do
                ' Each location has four production slots, p 0 to 3; a slot holding -1 produces
                ' nothing and its remainder is untouched.
                ttar = avec.Data.LocObj(cpc).Production(p)

                If ttar > -1 Then

                    ' The estimate is requested with its second flag True only when the HQ is
                    ' within rule variable 51 of the location.
                    If tlist.Data2(x) > avec.Data.RuleVar(51) Then
                        todothis = Int(avec.HandyFunctionsObj.GetEstimatedProduction(p, cpc, False, False, False))
                    Else
                        todothis = Int(avec.HandyFunctionsObj.GetEstimatedProduction(p, cpc, True, False, False))
                    End If

                    onp = False

                    ' can we reach the destination
                    If ttar > -1 Then
                        ' When CanProduceItem refuses, the slot produces nothing and onp skips the
                        ' remainder update below, so stored points are kept.
                        Canreach = avec.HandyFunctionsObj.CanProduceItem(cpc, avec.Data.Turn, ttar, -1, False, True)
                        If Canreach.result = False Then
                            todothis = 0
                            onp = True
                        End If
                    End If

                    specialprodperc = 1
                    If tlist.Data2(x) > avec.Data.RuleVar(53) Then
                        todothis = todothis * 0.25
                        specialprodperc = 0.25
                    ElseIf tlist.Data2(x) > avec.Data.RuleVar(52) Then
                        todothis = todothis * 0.5
                        specialprodperc = 0.5
                    ElseIf tlist.Data2(x) > avec.Data.RuleVar(51) Then
                        todothis = todothis * 0.75
                        specialprodperc = 0.75

                    End If
                    If tlist.Data1(x) = 1 Then todothis = 0

                    trem = todothis

                    If trem > 0 Then
                        ' Output comes in Multiplier items per production step, so 5 steps of an
                        ' item with Multiplier 10 give 50.
                        trem = trem * avec.Data.ItemTypeObj(ttar).Multiplier
                    End If

                    ' Interdiction removes Data3 percent of the output, truncated, for supply
                    ' items and for troop types other than Theater 1; when truncation removes
                    ' nothing, a roll with the same chance removes one. Example: 10 at 15 percent
                    ' leaves Int(8.5) = 8, and the 2 lost go to SASProdLost and
                    ' SetAntiSupplyKills.
                    If tlist.Data3(x) > 0 And trem <> 0 Then
                        If avec.Data.ItemTypeObj(ttar).IsSFType > -1 Then
                            If avec.Data.SFTypeObj(avec.Data.ItemTypeObj(ttar).IsSFType).Theater <> 1 Then
                                delta = trem
                                trem = Int(trem * (1 - (tlist.Data3(x) / 100)))
                                If delta = trem Then
                                    If Rnd() < (tlist.Data3(x) / 100) Then
                                        trem = trem - 1
                                    End If
                                End If
                                If delta > trem Then
                                    avec.Data.RegimeObj(avec.Data.Turn).SASProdLost(ttar) += (delta - trem)
                                    If avec.Data.ItemTypeObj(ttar).IsSupply = True Then
                                        avec.HandyFunctionsObj.SetAntiSupplyKills(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, ctarx, ctary, (delta - trem), 0, 0)
                                    End If
                                    If avec.Data.ItemTypeObj(ttar).IsSFType > -1 Then
                                        avec.HandyFunctionsObj.SetAntiSupplyKills(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, ctarx, ctary, 0, avec.Data.ItemTypeObj(ttar).IsSFType, (delta - trem))
                                    End If
                                End If
                            End If
                        ElseIf avec.Data.ItemTypeObj(ttar).IsSupply Then
                            delta = trem
                            trem = Int(trem * (1 - (tlist.Data3(x) / 100)))
                            If delta = trem Then
                                If Rnd() < (tlist.Data3(x) / 100) Then
                                    trem = trem - 1
                                End If
                            End If
                            If delta > trem Then
                                avec.Data.RegimeObj(avec.Data.Turn).SASProdLost(ttar) += (delta - trem)
                                If avec.Data.ItemTypeObj(ttar).IsSupply = True Then
                                    avec.HandyFunctionsObj.SetAntiSupplyKills(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, ctarx, ctary, (delta - trem), 0, 0)
                                End If
                                If avec.Data.ItemTypeObj(ttar).IsSFType > -1 Then
                                    avec.HandyFunctionsObj.SetAntiSupplyKills(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, ctarx, ctary, 0, avec.Data.ItemTypeObj(ttar).IsSFType, (delta - trem))
                                End If
                            End If
                        End If
                    End If

                    If trem > 0 Then

                        ' if is regime slot

                        If avec.Data.ItemTypeObj(ttar).IsRegimeSlot > -1 Then
                            ' An item may feed a regime slot and, through up to five
                            ' RegimeSlotsCost entries, draw on other slots at RegimeSlotsCostQty
                            ' each; 4 items costing 2 of a slot take 8 from it. These charges
                            ' apply whatever else the item does.
                            avec.Data.RegimeObj(avec.Data.Turn).RegimeSlot(avec.Data.ItemTypeObj(ttar).IsRegimeSlot) += trem
                        End If

                        For y = 0 To 4
                            If avec.Data.ItemTypeObj(ttar).RegimeSlotsCost(y) > -1 Then
                                avec.Data.RegimeObj(avec.Data.Turn).RegimeSlot(avec.Data.ItemTypeObj(ttar).RegimeSlotsCost(y)) -= (trem * avec.Data.ItemTypeObj(ttar).RegimeSlotsCostQty(y))
                            End If
                        Next y


                        ' Supply goes to the producing HQ, research items to the regime's ResPts,
                        ' and every branch logs the amount in SProd for the hex owner and the
                        ' current round.
                        If avec.Data.ItemTypeObj(ttar).IsSupply = True Then

                            avec.Data.UnitObj(unr).Supply += trem
                            avec.Data.UnitObj(unr).SupplyIn += trem

                            avec.Data.RegimeObj(regnrno).SProd(ttar, avec.Data.Round) += trem

                        ElseIf avec.Data.ItemTypeObj(ttar).IsResPt Then
                            avec.Data.RegimeObj(avec.Data.Turn).ResPts += trem
                            avec.Data.RegimeObj(regnrno).SProd(ttar, avec.Data.Round) += trem
                        ElseIf avec.Data.ItemTypeObj(ttar).IsSFType > -1 Then

                            multipurpsingle = avec.HandyFunctionsObj.GetPowerPtsAbsolute(unr, True, True)
                            ' Human regimes only: a land troop type without staff points dilutes
                            ' the HQ's staff experience. The new power that fits within the staff
                            ' points, over the staff points, times rule variable 36 (capped at
                            ' rule variable 36) is the fraction of experience each staff SF loses.
                            ' Example: staff 100, power 80, adding 40 gives 120 of which 20 fit;
                            ' with rule variable 36 at 0.5 the fraction is 0.1.
                            If avec.Data.SFTypeObj(avec.Data.ItemTypeObj(ttar).IsSFType).Theater = 0 Then
                                If avec.Data.SFTypeObj(avec.Data.ItemTypeObj(ttar).IsSFType).StaffPts < 1 Then
                                    If avec.Data.RegimeObj(avec.Data.Turn).AI = False Then
                                        tarmor = avec.Data.ItemTypeObj(ttar).IsSFType
                                        hqstaff = avec.HandyFunctionsObj.GetStaffPoints(unr)
                                        hqpower = avec.HandyFunctionsObj.GetGroupPowerPoints(unr)
                                        If avec.Data.SFTypeObj(tarmor).Theater = 0 Then
                                            hqnewpower = hqpower + (avec.Data.SFTypeObj(tarmor).PowerPts * trem)
                                        Else
                                            hqnewpower = hqpower
                                        End If
                                        hqextra = hqnewpower - hqpower
                                        If hqnewpower > hqstaff Then
                                            hqextra -= (hqnewpower - hqstaff)
                                        End If
                                        If hqextra > 0 And hqstaff > 0 Then
                                            apfactor = (hqextra / hqstaff) * avec.Data.RuleVar(36)
                                            If avec.Data.RuleVar(36) < apfactor Then apfactor = avec.Data.RuleVar(36)
                                        Else
                                            apfactor = 0
                                        End If
                                        For y = 0 To avec.Data.UnitObj(unr).SFCount
                                            sfnr = avec.Data.UnitObj(unr).SFList(y)
                                            If avec.Data.SFTypeObj(avec.Data.SFObj(sfnr).Type).StaffPts > 0 Then
                                                minapcunon = avec.Data.SFObj(sfnr).Xp
                                                oldxp = minapcunon
                                                ' The reduced Xp is rounded up, then lowered by one
                                                ' unless a 0 to 0.99 roll falls at or below the
                                                ' fractional part, so Xp 45 at fraction 0.1 becomes
                                                ' 41 or 40 about half the time each; Xp never goes
                                                ' below 0.
                                                minapcunon = Math.Ceiling(minapcunon * (1 - apfactor))
                                                anyrdnloss = oldxp * (1 - apfactor) Mod 1
                                                If anyrdnloss > 0 Then
                                                    If DrawMod.RandyNumber.Next(0, 100) / 100 > anyrdnloss Then minapcunon = minapcunon - 1
                                                End If
                                                If 0 > minapcunon Then minapcunon = 0
                                                avec.Data.SFObj(sfnr).Xp = minapcunon
                                            End If
                                        Next y
                                    End If
                                End If

                            End If

                            ' Theater 1 troops produced away from their HQ's hex go to the unit
                            ' GetNavyUnitForProduction finds at the location, at readiness 100; if
                            ' there is none the output is lost and 0 is recorded.
                            If avec.Data.SFTypeObj(avec.Data.ItemTypeObj(ttar).IsSFType).Theater = 1 And Not (avec.Data.LocObj(cpc).X = avec.Data.UnitObj(unr).X And avec.Data.LocObj(cpc).Y = avec.Data.UnitObj(unr).Y) Then
                                navyunr = avec.HandyFunctionsObj.GetNavyUnitForProduction(avec.Data.LocObj(cpc).X, avec.Data.LocObj(cpc).Y)
                                If navyunr > -1 Then
                                    avec.HandyFunctionsObj.AddTroops(navyunr, avec.Data.ItemTypeObj(ttar).IsSFType, avec.Data.LocObj(cpc).People, trem, 0, 100, 0, avec.Data.PeopleObj(avec.Data.LocObj(cpc).People).BaseMorale(avec.Data.PeopleObj(avec.Data.RegimeObj(avec.Data.Turn).People).PeopleGroup), -1, 0, 0, 0)

                                    ' AI regimes also receive the SupplyCarry of the new troops as
                                    ' free supply in the receiving unit.
                                    If avec.Data.RegimeObj(avec.Data.Turn).AI = True Then
                                        avec.Data.UnitObj(navyunr).Supply += (avec.Data.SFTypeObj(avec.Data.ItemTypeObj(ttar).IsSFType).SupplyCarry * trem)
                                    End If

                                    avec.Data.RegimeObj(regnrno).SProd(ttar, avec.Data.Round) += trem
                                Else
                                    todothis = 0
                                    trem = 0
                                    avec.Data.RegimeObj(regnrno).SProd(ttar, avec.Data.Round) += trem
                                End If
                            Else
                                If avec.Data.RegimeObj(avec.Data.Turn).AI = True Then
                                    avec.Data.UnitObj(unr).Supply += (avec.Data.SFTypeObj(avec.Data.ItemTypeObj(ttar).IsSFType).SupplyCarry * trem)
                                End If
                                ' Theater 2 troops set the HQ's SOInterceptRdnStop to 100, and
                                ' troops joining the HQ arrive with readiness 100 times the
                                ' distance fraction, 75 in the three-quarter band.
                                If avec.Data.SFTypeObj(avec.Data.ItemTypeObj(ttar).IsSFType).Theater = 2 Then
                                    avec.Data.UnitObj(unr).SOInterceptRdnStop = 100
                                End If

                                avec.HandyFunctionsObj.AddTroops(unr, avec.Data.ItemTypeObj(ttar).IsSFType, avec.Data.LocObj(cpc).People, trem, 0, (100 * specialprodperc), 0, avec.Data.PeopleObj(avec.Data.LocObj(cpc).People).BaseMorale(avec.Data.PeopleObj(avec.Data.RegimeObj(avec.Data.Turn).People).PeopleGroup), -1, 0, 0, 0)
                                avec.Data.RegimeObj(regnrno).SProd(ttar, avec.Data.Round) += trem

                            End If
                        End If
                    End If

                    If onp = False Then
                        If todothis = 0 Or tlist.Data2(x) > avec.Data.RuleVar(51) Then
                            avec.Data.LocObj(cpc).ProdPointRemainder(p) += (avec.HandyFunctionsObj.GetProdPtsForLoc(cpc, p, False) - (todothis * avec.Data.ItemTypeObj(ttar).ProdWeight))
                        Else
                            avec.Data.LocObj(cpc).ProdPointRemainder(p) = avec.HandyFunctionsObj.GetProdPtsForLoc(cpc, p, True) - (todothis * avec.Data.ItemTypeObj(ttar).ProdWeight)
                        End If
                    End If

                    If 0 > avec.Data.LocObj(cpc).ProdPointRemainder(p) Then avec.Data.LocObj(cpc).ProdPointRemainder(p) = 0

                End If
                p += 1
            Loop Until p > 3

        Next x

    End Sub

    ''' <summary>
    ''' Moves unit unr along the path the last move prediction stored in EditObj.TempCameFrom, from
    ''' (x1,y1) toward (x2,y2) one hex at a time, stopping before a hex with visible enemies. It
    ''' charges AP and readiness for the distance reached, collects in retval.CList the path, hexes
    ''' up to four steps from it and hexes the prediction marked, and for AI regimes fights any
    ''' battle at once. The prediction must have been run for this unit and target before the call.
    ''' </summary>
    Function ExecuteMovement(ByVal unr As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As OrderResult
        Dim h As Integer
        Dim tarhex As New Coordinate
        Dim i As Integer
        Dim j As Integer
        Dim nj As Integer
        Dim m As Integer
        Dim k As Integer
        Dim gt As Integer
        Dim y As Integer
        Dim x As Integer
        Dim tar As Integer
        Dim curx As Integer
        Dim cury As Integer
        Dim data(250) As Coordinate
        Dim retval As New OrderResult
        ' a holds each hex's step distance from the hexes entered; 9999 marks a hex not reached,
        ' and entered hexes are set to 0 below.
        Dim a(avec.Data.MapWidth, avec.Data.MapHeight) As Integer
        Dim regval As Integer
        Dim sfnr As Integer
        Dim unittotype As Integer
        Dim delta As Single
        Dim apvesup As Integer
        Dim battlehex As Coordinate

        retval.OK = False
        ' Moving onto its own hex is refused with OK False and nothing changes.
        If x1 = x2 And y1 = y2 Then Return retval
        retval.OK = True

        For i = 0 To avec.Data.MapWidth
            For j = 0 To avec.Data.MapHeight
                a(i, j) = 9999
            Next j
        Next i

        ' The path is rebuilt backwards from the target: data(0) is the target and each step looks
        ' up where the previous hex came from. For S to A to B, data becomes B, A, S and i ends at
        ' 1, so the forward loop visits A then B. Paths longer than 249 steps fail before anything
        ' moves.
        x = x2
        y = y2
        data(0).x = x2
        data(0).y = y2
        i = 0
        regval = avec.Data.UnitObj(unr).Regime
        Do
            If x = x1 And y = y1 Then
                i -= 1
                Exit Do
            End If
            i += 1
            If i > 249 Then
                retval.OK = False
                Return retval
            End If
            data(i) = avec.EditObj.TempCameFrom(x, y)
            x = data(i).x
            y = data(i).y
        Loop

        curx = x1
        cury = y1
        For m = i To 0 Step -1
            gt = 0
            ' A hex may be entered when no visible enemy is in it, or always by units that have
            ' air SFs and no navy SFs. Only units with neither air nor navy SFs take ownership of
            ' hexes they enter, and taking a location clears its HQ and all four production slots.
            If avec.HandyFunctionsObj.VisibleEnemyUnitsInHex(data(m).x, data(m).y, regval, True, True, False) = False Or (avec.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = True And avec.HandyFunctionsObj.HasUnitNavySF(unr) = False) Then
                If avec.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = False And avec.HandyFunctionsObj.HasUnitNavySF(unr) = False Then
                    If avec.Data.HexObj(data(m).x, data(m).y).Regime <> avec.Data.Turn Then
                        avec.Data.HexObj(data(m).x, data(m).y).Regime = avec.Data.Turn
                        gt = 1
                        If avec.Data.HexObj(data(m).x, data(m).y).Location > -1 Then
                            avec.Data.LocObj(avec.Data.HexObj(data(m).x, data(m).y).Location).HQ = -1
                            For k = 0 To 3
                                avec.Data.LocObj(avec.Data.HexObj(data(m).x, data(m).y).Location).Production(k) = -1
                                avec.Data.LocObj(avec.Data.HexObj(data(m).x, data(m).y).Location).ProdPercent(k) = 0
                                avec.Data.LocObj(avec.Data.HexObj(data(m).x, data(m).y).Location).ProdPointRemainder(k) = 0
                            Next k
                        End If
                    End If
                End If

                ' The unit leaves the old hex, is logged there, joins the new hex and gets its new
                ' coordinates before SetHexReconAndZOCUnitMoves is given both hexes; the second
                ' history entry passes gt, which is 1 when the hex changed owner.
                avec.Data.HexObj(curx, cury).RemoveUnitFromList(unr)
                avec.Data.StepNr += 1
                Dim tstr As String
                tstr = avec.Data.UnitObj(unr).Name & " Moves..."
                avec.HandyFunctionsObj.HistoryAddHex(curx, cury, regval, 2, 0, unr, Nothing, -1, tstr, -1)

                avec.Data.HexObj(data(m).x, data(m).y).AddUnitToList(unr)
                avec.Data.UnitObj(unr).X = data(m).x
                avec.Data.UnitObj(unr).Y = data(m).y
                avec.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(curx, cury, data(m).x, data(m).y, avec.Data.UnitObj(unr).Regime, unr, True, True, True)
                avec.HandyFunctionsObj.HistoryAddHex(data(m).x, data(m).y, regval, 2, gt, unr, Nothing, -1, tstr, -1)
                curx = data(m).x
                cury = data(m).y
                a(curx, cury) = 0
                retval.CList.AddCoord(curx, cury)
            Else
                ' On a blocked hex the move ends at the last hex reached: the start when the first
                ' step is blocked, otherwise data(m + 1). That hex's TempValue is what the unit
                ' pays below.
                If m = i Then
                    x2 = x1
                    y2 = y1
                Else
                    x2 = data(m + 1).x
                    y2 = data(m + 1).y
                End If

                ' If the repeated enemy check with its second argument False finds nothing, a sea
                ' hex adds 25 to the cost paid, while a land hex records a battle for unr at that
                ' hex; in both cases the hex's MaxRecon becomes 999.
                If (avec.HandyFunctionsObj.VisibleEnemyUnitsInHex(data(m).x, data(m).y, regval, False, True, False)) = False Then
                    If avec.Data.LandscapeTypeObj(avec.Data.HexObj(data(m).x, data(m).y).LandscapeType).IsSea Then
                        avec.EditObj.TempValue(x2, y2) += 25
                    Else
                        retval.BattleUnit = unr
                        retval.BattleX = data(m).x
                        retval.BattleY = data(m).y
                    End If
                    avec.Data.HexObj(data(m).x, data(m).y).MaxRecon = 999
                End If

                Exit For
            End If
        Next m


        ' Each SF pays AP equal to the prediction cost to the hex reached, except Theater 2 SFs in
        ' a unit that has navy SFs. Readiness drops by ReadinessLoss times cost over 100, with the
        ' fraction turned into one more point at matching chance: ReadinessLoss 10 and cost 35
        ' give 3, or 4 half the time. Readiness stops at rule variable 60 and AP at 0.
        If avec.Data.UnitObj(unr).SFCount > -1 Then
            For m = 0 To avec.Data.UnitObj(unr).SFCount
                sfnr = avec.Data.UnitObj(unr).SFList(m)
                unittotype = avec.Data.SFObj(sfnr).Type
                y = 1
                If avec.Data.SFTypeObj(unittotype).Theater = 2 Then
                    If avec.HandyFunctionsObj.HasUnitNavySF(unr) = True Then
                        y = 0
                    End If
                End If
                If y = 1 Then
                    avec.Data.SFObj(sfnr).Ap -= avec.EditObj.TempValue(x2, y2)
                    delta = avec.Data.SFTypeObj(avec.Data.SFObj(sfnr).Type).ReadinessLoss * (avec.EditObj.TempValue(x2, y2) / 100)
                    apvesup = Int(delta)
                    delta = delta - apvesup
                    If delta > 0 Then
                        If Rnd() < delta Then
                            apvesup = apvesup + 1
                        End If
                    End If
                    avec.Data.SFObj(sfnr).Rdn -= apvesup
                    If avec.Data.SFObj(sfnr).Rdn < avec.Data.RuleVar(60) Then avec.Data.SFObj(sfnr).Rdn = avec.Data.RuleVar(60)

                    If 0 > avec.Data.SFObj(sfnr).Ap Then avec.Data.SFObj(sfnr).Ap = 0
                End If
                ' Entrenchment resets to the landscape floor of the hex reached only when the unit
                ' actually left its start hex.
                If avec.EditObj.TempValue(x2, y2) >= 0 And (x2 <> x1 Or y2 <> y1) Then
                    gt = avec.Data.HexObj(x2, y2).LandscapeType
                    avec.Data.SFObj(sfnr).CurrentEntrench = avec.Data.LandscapeTypeObj(gt).DefBonus(avec.Data.SFTypeObj(unittotype).UnitGroup)
                End If
            Next m
        End If

        ' remove free combats
        avec.Data.UnitObj(unr).FreeCombatX = -1
        avec.Data.UnitObj(unr).FreeCombatY = -1

        ' Passes 0 to 3 spread outward from the entered hexes one ring per pass, adding each newly
        ' reached hex once; pass 4 adds hexes outside those rings that the prediction reached
        ' (TempValue below 9999) or marked in TempAttack.
        For m = 0 To 4
            For i = 0 To avec.Data.MapWidth
                For j = 0 To avec.Data.MapHeight
                    If m < 4 Then
                        If m = a(i, j) Then
                            For nj = 1 To 6
                                tarhex = avec.HandyFunctionsObj.HexNeighbour(i, j, nj)
                                If tarhex.onmap Then
                                    If m + 1 < a(tarhex.x, tarhex.y) Then
                                        a(tarhex.x, tarhex.y) = m + 1
                                        retval.CList.AddCoord(tarhex.x, tarhex.y)
                                    End If
                                End If
                            Next nj
                        End If
                    Else
                        If a(i, j) = 9999 Then
                            tar = 0
                            If avec.EditObj.TempValue(i, j) < 9999 Then tar = 1

                            For nj = 0 To 5
                                If avec.EditObj.TempAttack(i, j, nj) = True Then tar = 1
                            Next nj

                            If tar = 1 Then retval.CList.AddCoord(i, j)
                        End If
                    End If
                Next j
            Next i
        Next m

        ' For AI regimes a recorded battle is fought at once through a new CombatClass, and retval
        ' is replaced by the result of Init, so the caller gets the combat's result instead of the
        ' movement's hex list.
        If retval.BattleUnit > -1 And avec.Data.RegimeObj(avec.Data.Turn).AI = True Then

            avec.TempCombat = New CombatClass(avec)

            battlehex = New Coordinate
            battlehex.x = retval.BattleX
            battlehex.y = retval.BattleY

            avec.EditObj.TempUnitList = New UnitList
            avec.EditObj.TempUnitList.add(retval.BattleUnit, -1)

            retval = avec.TempCombat.Init(battlehex, 1, avec.EditObj.TempUnitList, 1)

            avec.TempCombat.DoBattle()
            avec.TempCombat.EndBattle()

            avec.TempCombat = Nothing

        End If

        ' Readiness caps are applied at the final hex after all movement costs.
        avec.ProcessingObj.MaxReadinessRule(unr)
        Return retval

    End Function

    ''' <summary>
    ''' Editor move: relocates the unit with no costs, ownership change, recon or history; it never
    ''' sets a return value, so the result is 0.
    ''' </summary>
    Function EditorMovement(ByVal unr As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        If x1 = x2 And y1 = y2 Then
            Exit Function
        End If

        avec.Data.HexObj(x1, y1).RemoveUnitFromList(unr)
        avec.Data.HexObj(x2, y2).AddUnitToList(unr)
        avec.Data.UnitObj(unr).X = x2
        avec.Data.UnitObj(unr).Y = y2

    End Function

    ''' <summary>
    ''' Puts unit Unr aboard OnUnr. Recon and ZOC are removed while the unit still has its
    ''' coordinates, and only when a regime's turn is active; then it leaves the map (-1,-1), is
    ''' added as a passenger and loses all AP, EP and entrenchment.
    ''' </summary>
    Function LoadUnit(ByVal Unr As Integer, ByVal OnUnr As Integer) As OrderResult
        Dim retval As New OrderResult
        Dim x As Integer
        Dim sfnr As Integer

        If avec.Data.Turn > -1 Then
            avec.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(avec.Data.UnitObj(Unr).X, avec.Data.UnitObj(Unr).Y, -1, -1, avec.Data.Turn, Unr, True, False, True)
        End If


        avec.Data.HexObj(avec.Data.UnitObj(Unr).X, avec.Data.UnitObj(Unr).Y).RemoveUnitFromList(Unr)
        avec.Data.UnitObj(Unr).X = -1
        avec.Data.UnitObj(Unr).Y = -1
        avec.Data.UnitObj(OnUnr).AddPassegner(Unr)
        avec.Data.UnitObj(Unr).OnBoard = OnUnr
        retval.OK = True

        If avec.Data.UnitObj(Unr).SFCount > -1 Then
            For x = 0 To avec.Data.UnitObj(Unr).SFCount
                sfnr = avec.Data.UnitObj(Unr).SFList(x)
                avec.Data.SFObj(sfnr).Ap = 0
                avec.Data.SFObj(sfnr).CurrentEntrench = 0
                avec.Data.SFObj(sfnr).EP = 0
            Next x
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Puts unit Unr from OnUnr onto hex (x,y). An unowned or enemy hex with no units is captured,
    ''' clearing any location's HQ and production; one holding units is entered without capture and
    ''' disembarkflag is set, which skips the entrenchment reset, the history entry and the ZOC
    ''' sweep. AP and EP of every SF are zeroed in every case.
    ''' </summary>
    Function unLoadUnit(ByVal Unr As Integer, ByVal OnUnr As Integer, ByVal x As Integer, ByVal y As Integer) As OrderResult
        Dim retval As New OrderResult
        Dim sfnr As Integer
        Dim j As Integer
        Dim i As Integer
        Dim k As Integer
        Dim l As Integer
        avec.EditObj.SFSelected = -1
        Dim disembarkflag As Integer
        disembarkflag = 0
        Dim todomaptext As String


        If avec.Data.HexObj(x, y).Regime <> avec.Data.UnitObj(Unr).Regime Then
            If avec.Data.HexObj(x, y).UnitCounter < 0 Then
                avec.Data.HexObj(x, y).Regime = avec.Data.UnitObj(Unr).Regime
                If avec.Data.HexObj(x, y).Location > -1 Then
                    avec.Data.LocObj(avec.Data.HexObj(x, y).Location).HQ = -1
                    For k = 0 To 3
                        avec.Data.LocObj(avec.Data.HexObj(x, y).Location).Production(k) = -1
                        avec.Data.LocObj(avec.Data.HexObj(x, y).Location).ProdPercent(k) = 0
                        avec.Data.LocObj(avec.Data.HexObj(x, y).Location).ProdPointRemainder(k) = 0
                    Next k
                End If
            Else
                disembarkflag = 1
            End If
        Else
            avec.Data.HexObj(x, y).Regime = avec.Data.UnitObj(Unr).Regime
        End If


        avec.Data.HexObj(x, y).AddUnitToList(Unr)
        avec.Data.UnitObj(OnUnr).RemovePassenger(Unr)
        avec.Data.UnitObj(Unr).X = x
        avec.Data.UnitObj(Unr).Y = y
        avec.Data.UnitObj(Unr).OnBoard = -1
        For j = 0 To avec.Data.UnitObj(Unr).SFCount
            avec.Data.SFObj(avec.Data.UnitObj(Unr).SFList(j)).Ap = 0
            avec.Data.SFObj(avec.Data.UnitObj(Unr).SFList(j)).EP = 0
        Next j

        If disembarkflag = 0 Then
            avec.Data.StepNr += 1
            todomaptext = avec.Data.UnitObj(Unr).Name & " disembarks..."
            For l = 0 To avec.Data.UnitObj(Unr).SFCount
                sfnr = avec.Data.UnitObj(Unr).SFList(l)
                avec.Data.SFObj(sfnr).CurrentEntrench = avec.Data.LandscapeTypeObj(avec.Data.HexObj(x, y).LandscapeType).DefBonus(avec.Data.SFTypeObj(avec.Data.SFObj(sfnr).Type).UnitGroup)
            Next l
            avec.HandyFunctionsObj.HistoryAddHex(x, y, avec.Data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, todomaptext, -1)
        End If

        ' Recon and ZOC are set only around the landing hex; the full-map DoZOCConquest sweep
        ' follows only for a normal landing during a turn.
        avec.HandyFunctionsObj.SetOnlyReconAround(x, y, avec.Data.UnitObj(Unr).Regime, Unr)
        avec.HandyFunctionsObj.SetOnlyZOCAround(x, y, avec.Data.UnitObj(Unr).Regime, Unr)
        If avec.Data.Turn > -1 Then
            If disembarkflag = 0 Then
                For i = 0 To avec.Data.MapWidth
                    For j = 0 To avec.Data.MapHeight
                        avec.HandyFunctionsObj.DoZOCConquest(i, j, avec.Data.Turn)
                    Next j
                Next i
            End If
        End If

        retval.OK = True
        Return retval
    End Function

    ''' <summary>
    ''' Drops unit Unr carried by OnUnr onto (x,y). An owned airfield there changes one flag of the
    ''' carrier's move prediction; if the prediction cannot reach the hex (TempValue 9999) the order
    ''' fails with nothing changed. Otherwise the carrier's Theater 2 SFs pay the cost, and Unr,
    ''' taken from its own current hex, lands with AP, EP and entrenchment at 0.
    ''' </summary>
    Function paradropUnit(ByVal Unr As Integer, ByVal OnUnr As Integer, ByVal x As Integer, ByVal y As Integer) As OrderResult
        Dim freesupmove As Boolean
        Dim todomaptext As String
        Dim j As Integer
        Dim sfnr As Integer
        Dim retval As New OrderResult

        freesupmove = False
        If avec.Data.HexObj(x, y).Regime = avec.Data.Turn And avec.Data.HexObj(x, y).Location > -1 Then
            If avec.Data.LocTypeObj(avec.Data.LocObj(avec.Data.HexObj(x, y).Location).Type).IsAirfield Then
                freesupmove = True
            End If
        End If


        If freesupmove = True Then
            avec.HandyFunctionsObj.MakeMovePrediction(OnUnr, avec.Data.UnitObj(OnUnr).X, avec.Data.UnitObj(OnUnr).Y, False, False, True, True, False, 0, False, True, False, False, False, False, False, -1)
        Else
            avec.HandyFunctionsObj.MakeMovePrediction(OnUnr, avec.Data.UnitObj(OnUnr).X, avec.Data.UnitObj(OnUnr).Y, False, False, True, True, False, 0, False, False, False, False, False, False, False, -1)
        End If

        If avec.EditObj.TempValue(x, y) = 9999 Then
            retval.OK = False
            retval.ErrorString = "Not enough AP"
            Return retval
        End If

        If avec.Data.UnitObj(OnUnr).SFCount > -1 Then
            For j = 0 To avec.Data.UnitObj(OnUnr).SFCount
                sfnr = avec.Data.UnitObj(OnUnr).SFList(j)
                If avec.Data.SFTypeObj(avec.Data.SFObj(sfnr).Type).Theater = 2 Then
                    avec.Data.SFObj(sfnr).Ap -= avec.EditObj.TempValue(x, y)
                End If
            Next j
        End If

        avec.Data.StepNr += 1

        avec.Data.HexObj(x, y).AddUnitToList(Unr)
        ' The old hex is logged before X and Y are overwritten, since the history call is given
        ' the unit's current coordinates.
        avec.Data.HexObj(avec.Data.UnitObj(Unr).X, avec.Data.UnitObj(Unr).Y).RemoveUnitFromList(Unr)
        avec.HandyFunctionsObj.HistoryAddHex(avec.Data.UnitObj(Unr).X, avec.Data.UnitObj(Unr).Y, avec.Data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, "", -1)
        avec.Data.UnitObj(Unr).X = x
        avec.Data.UnitObj(Unr).Y = y

        For j = 0 To avec.Data.UnitObj(Unr).SFCount
            avec.Data.SFObj(avec.Data.UnitObj(Unr).SFList(j)).Ap = 0
            avec.Data.SFObj(avec.Data.UnitObj(Unr).SFList(j)).EP = 0
            avec.Data.SFObj(avec.Data.UnitObj(Unr).SFList(j)).CurrentEntrench = 0

        Next j


        todomaptext = avec.Data.UnitObj(Unr).Name & " paradrops without opposition...."

        avec.HandyFunctionsObj.HistoryAddHex(x, y, avec.Data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, todomaptext, -1)

        avec.HandyFunctionsObj.SetHexReconAndZOCAround(x, y, avec.Data.UnitObj(Unr).Regime)

        retval.OK = True

        Return retval

    End Function

    ''' <summary>
    ''' Assigns Unr to HQ Hqnr; a unit named as its own HQ gets -1 instead. A non-HQ unit that
    ''' already has an HQ and changes to another or to none has its land SFs (Theater below 1)
    ''' multiply readiness by rule variable 48, so 80 at 0.8 becomes 64. When a human player
    ''' attaches it to an HQ, that HQ's staff experience is diluted as in LocationProduction using
    ''' the unit's own power. HQ units only get the new value.
    ''' </summary>
    Function SetUnitHq(ByVal Unr As Integer, ByVal Hqnr As Integer, Optional ByVal recurse As Boolean = False) As OrderResult
        Dim retval As New OrderResult
        Dim sfnr As Integer
        Dim i As Integer
        Dim mp As Integer
        Dim toolx As Integer
        Dim y As Integer
        Dim fromhqtotcp As Integer
        Dim tthppc As Integer
        Dim unrpointsarri As Single
        Dim orxp As Integer
        Dim orxpf As Integer
        Dim onunr As Integer
        Dim xpfraction As Single
        Dim choice As Integer

        If Unr = Hqnr Then
            Hqnr = -1
        End If

        choice = 1

        If choice = 1 Then
            If avec.Data.UnitObj(Unr).IsHQ = False Then
                If Hqnr > -1 Then

                    If avec.Data.UnitObj(Unr).SFCount > -1 Then
                        If avec.Data.UnitObj(Unr).HQ <> -1 Then
                            If avec.Data.UnitObj(Unr).HQ <> Hqnr Then
                                For i = 0 To avec.Data.UnitObj(Unr).SFCount
                                    sfnr = avec.Data.UnitObj(Unr).SFList(i)
                                    If avec.Data.SFTypeObj(avec.Data.SFObj(sfnr).Type).Theater < 1 Then
                                        avec.Data.SFObj(sfnr).Rdn *= avec.Data.RuleVar(48)
                                    End If
                                Next i
                            End If
                        End If
                    End If


                    If avec.Data.Turn > -1 Then
                        If avec.Data.RegimeObj(avec.Data.Turn).AI = False Then
                            If avec.Data.RegimeObj(avec.Data.Turn).AI = False Then
                                mp = avec.HandyFunctionsObj.GetStaffPoints(Hqnr)
                                fromhqtotcp = avec.HandyFunctionsObj.GetGroupPowerPoints(Hqnr)
                                tthppc = fromhqtotcp + avec.HandyFunctionsObj.GetPowerPtsAbsolute(Unr, True, False)
                                toolx = tthppc - fromhqtotcp
                                If tthppc > mp Then toolx -= (tthppc - mp)
                                If toolx > 0 And mp > 0 Then
                                    unrpointsarri = (toolx / mp) * avec.Data.RuleVar(36)
                                    If avec.Data.RuleVar(36) < unrpointsarri Then unrpointsarri = avec.Data.RuleVar(36)
                                Else
                                    unrpointsarri = 0
                                End If

                                For y = 0 To avec.Data.UnitObj(Hqnr).SFCount
                                    onunr = avec.Data.UnitObj(Hqnr).SFList(y)
                                    If avec.Data.SFTypeObj(avec.Data.SFObj(onunr).Type).StaffPts > 0 Then
                                        orxp = avec.Data.SFObj(onunr).Xp
                                        orxpf = orxp
                                        orxp = Math.Ceiling(orxp * (1 - unrpointsarri))
                                        xpfraction = (orxpf * (1 - unrpointsarri)) Mod 1
                                        If xpfraction > 0 Then
                                            If DrawMod.RandyNumber.Next / 100 > xpfraction Then orxp = orxp - 1
                                        End If
                                        If 0 > orxp Then orxp = 0
                                        avec.Data.SFObj(onunr).Xp = orxp

                                    End If
                                Next y
                            End If
                        End If
                    End If
                Else

                    If avec.Data.UnitObj(Unr).SFCount > -1 Then
                        If avec.Data.UnitObj(Unr).HQ <> -1 Then
                            If avec.Data.UnitObj(Unr).HQ <> Hqnr Then
                                For i = 0 To avec.Data.UnitObj(Unr).SFCount
                                    sfnr = avec.Data.UnitObj(Unr).SFList(i)
                                    If avec.Data.SFTypeObj(avec.Data.SFObj(sfnr).Type).Theater < 1 Then
                                        avec.Data.SFObj(sfnr).Rdn *= avec.Data.RuleVar(48)
                                    End If
                                Next i
                            End If
                        End If
                    End If
                End If
            End If
        End If

        avec.Data.UnitObj(Unr).HQ = Hqnr
        retval.OK = True
        Return retval

    End Function

    ''' <summary>
    ''' Links location locnr to HQ Hqnr with no checks; -1 detaches it, and LocationProduction then
    ''' skips the location.
    ''' </summary>
    Function SetProdHq(ByVal locnr As Integer, ByVal Hqnr As Integer) As OrderResult
        Dim retval As New OrderResult
        avec.Data.LocObj(locnr).HQ = Hqnr
        retval.OK = True
        Return retval
    End Function

    ''' <summary>
    ''' Creates a unit at (x,y). In round 0 the unit takes the hex's owner, and on an unowned hex a
    ''' regime of -1 fails the order; in later rounds the regime pays rule variable 46 for a unit or
    ''' 47 for an HQ from ResPts. The regime's running unit or HQ counter names it.
    ''' </summary>
    Function NewUnit(ByVal x As Integer, ByVal y As Integer, ByVal hq As Boolean, ByVal regime As Integer) As OrderResult

        Dim retval As New OrderResult
        Dim unr As Integer
        Dim newname As String

        If avec.Data.Round = 0 Then
            If avec.Data.HexObj(x, y).Regime > -1 Then
                regime = avec.Data.HexObj(x, y).Regime
            Else
                If regime = -1 Then
                    retval.OK = False
                    Return retval
                End If
            End If
        End If

        unr = avec.Data.AddUnit(x, y)
        avec.Data.UnitObj(unr).Regime = regime
        If avec.Data.Round <> 0 Then
            If hq = False Then avec.Data.RegimeObj(regime).ResPts -= avec.Data.RuleVar(46)
            If hq = True Then avec.Data.RegimeObj(regime).ResPts -= avec.Data.RuleVar(47)
        End If
        avec.Data.UnitObj(unr).IsHQ = hq
        avec.Data.UnitObj(unr).LastSupplyPercent = -1
        avec.Data.UnitObj(unr).SODefendPercent = 50
        avec.Data.UnitObj(unr).SOSupReqPercent = 100
        avec.Data.UnitObj(unr).SOInterceptRdnStop = 100
        avec.Data.UnitObj(unr).SupplyConsume = 0
        If hq = False Then
            avec.Data.RegimeObj(regime).UnitNumber += 1
            newname = Trim(Str(avec.Data.RegimeObj(regime).UnitNumber))
            ' (n + 10) Mod 10 is the last digit and (n + 100) Mod 100 the last two for
            ' non-negative counters; the last digit picks st, nd or rd except for 11, 12 and 13,
            ' so 21 becomes 21st, 112 becomes 112th and 13 becomes 13th.
            If (avec.Data.RegimeObj(regime).UnitNumber + 10) Mod 10 = 1 And (avec.Data.RegimeObj(regime).UnitNumber + 100) Mod 100 <> 11 Then
                newname &= "st"
            ElseIf (avec.Data.RegimeObj(regime).UnitNumber + 10) Mod 10 = 2 And (avec.Data.RegimeObj(regime).UnitNumber + 100) Mod 100 <> 12 Then
                newname &= "nd"
            ElseIf (avec.Data.RegimeObj(regime).UnitNumber + 10) Mod 10 = 3 And (avec.Data.RegimeObj(regime).UnitNumber + 100) Mod 100 <> 13 Then
                newname &= "rd"
            Else
                newname &= "th"
            End If
            newname = newname & " " & avec.Data.RegimeObj(regime).UnitName
            avec.Data.UnitObj(unr).Name = newname
        Else
            avec.Data.RegimeObj(regime).HQNumber += 1
            newname = Trim(Str(avec.Data.RegimeObj(regime).HQNumber))
            If (avec.Data.RegimeObj(regime).HQNumber + 10) Mod 10 = 1 And (avec.Data.RegimeObj(regime).HQNumber + 100) Mod 100 <> 11 Then
                newname &= "st"
            ElseIf (avec.Data.RegimeObj(regime).HQNumber + 10) Mod 10 = 2 And (avec.Data.RegimeObj(regime).HQNumber + 100) Mod 100 <> 12 Then
                newname &= "nd"
            ElseIf (avec.Data.RegimeObj(regime).HQNumber + 10) Mod 10 = 3 And (avec.Data.RegimeObj(regime).HQNumber + 100) Mod 100 <> 13 Then
                newname &= "rd"
            Else
                newname &= "th"
            End If
            newname = newname & " " & avec.Data.RegimeObj(regime).HQName
            avec.Data.UnitObj(unr).Name = newname
        End If

        retval.OK = True
        retval.Data = unr
        Return retval

    End Function

    ''' <summary>
    ''' Moves Qty of subformation SfNr, or Qty supply when SfNr is -2, from unit unr to unrT, either
    ''' carried by transport of the given theater or, with OwnPower, by the SF's own movement. A
    ''' move prediction gives the route cost o1, interdiction may destroy part of the load and
    ''' transporters, and the unit chosen in toaddcombat pays o1 from its capacity. Recon and ZOC
    ''' for unr are removed first and restored at the end so they reflect the reduced unit.
    ''' </summary>
    Function DoTransfer(ByVal unr As Integer, ByVal unrT As Integer, ByVal theater As Integer, ByVal SfNr As Integer, ByVal Qty As Integer, Optional ByVal OwnPower As Boolean = False, Optional ByVal AddtoHistory As Boolean = True, Optional ByVal byHQ As Integer = -1)
        Dim a As Integer
        Dim p As Integer
        Dim b As Integer
        Dim o1 As Integer
        Dim retval As New OrderResult
        Dim x As Integer
        Dim tarhex(250) As Coordinate
        Dim y As Integer
        Dim remaintrans As Integer
        Dim sftype As Integer
        Dim sftheater As Integer
        Dim unitperson As Integer
        Dim xpmem As Integer
        Dim rdnmem As Integer
        Dim ormmem As Integer
        Dim offmodt As Integer
        Dim defmodt As Integer
        Dim moving As Boolean
        Dim currenteff As Integer
        Dim weightsf As Integer
        Dim tosend As Integer
        Dim orderdow As Integer
        Dim supplygive As Integer
        Dim consumemem As Integer
        Dim toaddcombat As Integer

        Dim apchangemod As Integer
        Dim oldxp As Integer
        Dim apc As Single
        Dim onunr As Integer
        Dim onun As Integer
        Dim hqrelation As Integer
        Dim toolx As Integer
        Dim toolx2 As Integer
        Dim tthppc As Integer
        Dim tthppc2 As Integer
        Dim unrpointsarri As Single
        Dim orxp As Integer
        Dim orxpf As Integer

        avec.EditObj.SFSelected = -1
        toaddcombat = -1
        avec.EditObj.TransferLostQty = 0
        avec.EditObj.TransferLostType = -1
        avec.EditObj.TransferLostTransports = 0

        ' The paying unit is the HQ side: unr when it is an HQ, otherwise unrT if that is an HQ; a
        ' transfer between two non-HQ units charges nobody, and byHQ overrides all of this.
        If OwnPower = False Then
            If avec.Data.UnitObj(unr).IsHQ = True And avec.Data.UnitObj(unrT).IsHQ = False Then toaddcombat = unr
            If avec.Data.UnitObj(unr).IsHQ = False And avec.Data.UnitObj(unrT).IsHQ = True Then toaddcombat = unrT
            If avec.Data.UnitObj(unr).IsHQ = True And avec.Data.UnitObj(unrT).IsHQ = True Then toaddcombat = unr
        End If
        If byHQ > -1 Then
            toaddcombat = byHQ
        End If

        If SfNr = -2 Then
            sftype = -2
        Else
            sftype = avec.Data.SFObj(SfNr).Type
        End If

        avec.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, -1, -1, avec.Data.UnitObj(unr).Regime, unr, False, False, True)

        ' AI orders for an SF first test whether the SF's own AP reach the target; if so the
        ' transfer switches to OwnPower and the SF type's theater, which also skips interdiction
        ' losses.
        If avec.Data.RegimeObj(avec.Data.Turn).AI = True And sftype > -1 And OwnPower = False Then
            o1 = 9999
            If avec.Data.SFTypeObj(avec.Data.SFObj(SfNr).Type).Theater = 2 Then
                avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.UnitObj(unr).Regime, avec.Data.SFTypeObj(sftype).MoveType, 2, avec.Data.SFObj(SfNr).Ap, avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, False, True, False, False, False, False, False, True, False, False, False, 0)
                o1 = avec.EditObj.TempValue(avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y)
            ElseIf avec.Data.SFTypeObj(avec.Data.SFObj(SfNr).Type).Theater = 1 Then
                avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.UnitObj(unr).Regime, avec.Data.SFTypeObj(sftype).MoveType, 1, avec.Data.SFObj(SfNr).Ap, avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, False, True, False, False, False, False, False, True, False, False, False, 0)
                o1 = avec.EditObj.TempValue(avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y)
            Else
                avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.UnitObj(unr).Regime, avec.Data.SFTypeObj(sftype).MoveType, avec.Data.SFTypeObj(sftype).Theater, avec.Data.SFObj(SfNr).Ap, avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, True, True, False, True, False, False, False, False, False, False, False, 0)
                o1 = avec.EditObj.TempValue(avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y)
            End If

            If o1 <= avec.Data.SFObj(SfNr).Ap Then
                OwnPower = True
                theater = avec.Data.SFTypeObj(sftype).Theater
            End If
        End If

        ' Transported moves use the move types in rule variables 1, 2 and 0 for theaters 1, 2 and
        ' 0, with rule variable 78 in the place where own-power moves pass the SF's AP; own-power
        ' moves use the SF type's MoveType.
        If OwnPower = False Then
            If theater = 1 Then
                avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.UnitObj(unr).Regime, avec.Data.RuleVar(1), 1, avec.Data.RuleVar(78), avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, False, True, False, True, False, False, False, False, False, False, False, 0)
                o1 = avec.EditObj.TempValue(avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y)
            ElseIf theater = 2 Then
                avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.UnitObj(unr).Regime, avec.Data.RuleVar(2), 0, avec.Data.RuleVar(78), avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, True, True, False, True, False, False, False, False, False, False, False, 0)
                o1 = avec.EditObj.TempValue(avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y)
            Else
                avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.UnitObj(unr).Regime, avec.Data.RuleVar(0), 0, avec.Data.RuleVar(78), avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, True, True, False, True, False, False, False, False, False, False, False, 0)
                o1 = avec.EditObj.TempValue(avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y)
            End If
        Else
            theater = avec.Data.SFTypeObj(sftype).Theater
            If theater = 2 Then
                avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.UnitObj(unr).Regime, avec.Data.SFTypeObj(sftype).MoveType, 2, avec.Data.SFObj(SfNr).Ap, avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, False, True, False, False, False, False, False, True, False, False, False, 0)
                o1 = avec.EditObj.TempValue(avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y)
            Else
                avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.UnitObj(unr).Regime, avec.Data.SFTypeObj(sftype).MoveType, avec.Data.SFTypeObj(sftype).Theater, avec.Data.SFObj(SfNr).Ap, avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, True, True, False, True, False, False, False, False, False, False, False, 0)
                o1 = avec.EditObj.TempValue(avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y)
            End If
        End If


        ' Interdiction applies only to transported supply, theater 1 transport, or theater 0
        ' transport when rule variable 309 is 1. The loss is Qty times the percent, truncated,
        ' plus one more at that chance when there is a fraction: 7 at 20 percent loses 1, or 2 one
        ' time in five. Lost quantity and type are left in EditObj for the caller.
        p = avec.HandyFunctionsObj.GetAntiSupply(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y)
        If p > 0 And OwnPower = False Then
            If sftype = -2 Or theater = 1 Or (theater = 0 And avec.Data.RuleVar(309) = 1) Then
                b = Int(Qty * (p / 100))
                If Qty * (p / 100) Mod 1 > 0 Then
                    If Rnd() < p / 100 Then
                        b = b + 1
                    End If
                End If
                remaintrans = Qty - b
                If sftype = -2 Then
                    avec.HandyFunctionsObj.SetAntiSupplyKills(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y, b, 0, 0)
                Else
                    avec.HandyFunctionsObj.SetAntiSupplyKills(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y, 0, avec.Data.SFObj(SfNr).Type, b)
                End If
                avec.EditObj.TransferLostQty = b
                If sftype = -2 Then
                    avec.EditObj.TransferLostType = -2
                Else
                    avec.EditObj.TransferLostType = avec.Data.SFObj(SfNr).Type
                End If
            Else
                b = 0
                remaintrans = Qty
            End If
        Else
            b = 0
            remaintrans = Qty
        End If

        ' Capacity used: for supply the cost times Qty times rule variable 33, for SFs the cost
        ' times Qty times the type's Weight, truncated; a Theater 1 SF carried by theater 1
        ' transport to a land hex uses none.
        If sftype = -2 Then
            o1 = Int(o1 * Qty * avec.Data.RuleVar(33))
            tosend = o1
        Else
            unitperson = avec.Data.SFObj(SfNr).People
            xpmem = avec.Data.SFObj(SfNr).Xp
            rdnmem = avec.Data.SFObj(SfNr).Rdn
            ormmem = avec.Data.SFObj(SfNr).Mor
            offmodt = avec.Data.SFObj(SfNr).OffMod
            defmodt = avec.Data.SFObj(SfNr).DefMod

            ' An SF handed over on the same hex keeps its entrenchment; otherwise it starts at the
            ' landscape floor of unrT's hex.
            If avec.Data.UnitObj(unr).X = avec.Data.UnitObj(unrT).X And avec.Data.UnitObj(unr).Y = avec.Data.UnitObj(unrT).Y Then
                currenteff = avec.Data.SFObj(SfNr).CurrentEntrench
            Else
                currenteff = avec.Data.LandscapeTypeObj(avec.Data.HexObj(avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y).LandscapeType).DefBonus(avec.Data.SFTypeObj(avec.Data.SFObj(SfNr).Type).UnitGroup)
            End If

            weightsf = avec.Data.SFTypeObj(sftype).Weight
            sftheater = avec.Data.SFTypeObj(sftype).Theater
            o1 = Int(o1 * Qty * weightsf)
            consumemem = avec.Data.UnitObj(unr).SupplyConsume

            If theater = 1 And avec.Data.SFTypeObj(avec.Data.SFObj(SfNr).Type).Theater = 1 Then
                If avec.Data.LandscapeTypeObj(avec.Data.HexObj(avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y).LandscapeType).IsSea = False Then
                    o1 = 0
                End If
            End If
            tosend = o1
        End If


        ' Supply: unrT gets only what survived, while unr loses the full Qty.
        If sftype = -2 Then
            avec.Data.UnitObj(unrT).Supply += remaintrans
            avec.Data.UnitObj(unr).Supply -= Qty
        Else
            ' SFs carry a share of their unit's supply: unr's Supply times this SF's SupplyCarry
            ' over the unit's total carry, truncated and capped at the carry. Example: Supply 50,
            ' total carry 200 and moved carry 40 give 10, taken from unr; with 5 of 7 surviving,
            ' unrT later gets 10 * 5/7 stored as 7.
            orderdow = 0
            For x = 0 To avec.Data.UnitObj(unr).SFCount
                a = avec.Data.UnitObj(unr).SFList(x)
                orderdow += Int(avec.Data.SFTypeObj(avec.Data.SFObj(a).Type).SupplyCarry * avec.Data.SFObj(a).Qty)
            Next x

            supplygive = avec.Data.SFTypeObj(sftype).SupplyCarry * Qty

            ' if there is no room for all the supplies then reduce
            If orderdow > 0 Then
                apchangemod = Int(avec.Data.UnitObj(unr).Supply * (supplygive / orderdow))

            End If
            If apchangemod > supplygive Then apchangemod = supplygive

            avec.HandyFunctionsObj.RemoveTroops(unr, sftype, unitperson, Qty)
            avec.Data.UnitObj(unr).Supply -= apchangemod
            ' If nothing survived the route, no troops are added and neither unit's LastAP or
            ' free-combat hex is touched.
            If remaintrans > 0 Then
                moving = False
                ' moving is True inside one command chain (same HQ, or one is the other's HQ);
                ' staff SFs going into an HQ and HQ-to-HQ transfers count as outside. Inside a
                ' chain land SFs keep readiness times rule variable 49, outside times rule
                ' variable 50.
                If avec.Data.UnitObj(unrT).HQ = avec.Data.UnitObj(unr).HQ Or avec.Data.UnitObj(unr).HQ = unrT Or avec.Data.UnitObj(unrT).HQ = unr Then
                    moving = True
                End If
                If avec.Data.SFTypeObj(sftype).StaffPts > 0 And avec.Data.UnitObj(unrT).IsHQ = True Then moving = False
                If avec.Data.UnitObj(unr).IsHQ = True And avec.Data.UnitObj(unrT).IsHQ = True Then moving = False
                If moving Then
                    If sftheater = 0 Then
                        rdnmem = rdnmem * avec.Data.RuleVar(49)
                    End If

                    avec.HandyFunctionsObj.AddTroops(unrT, sftype, unitperson, remaintrans, xpmem, rdnmem, 0, ormmem, consumemem, currenteff, offmodt, defmodt)
                Else
                    ' only give the first part of exp from staff under certain circumstances
                    If sftheater = 0 Then
                        rdnmem = rdnmem * avec.Data.RuleVar(50)
                    End If

                    onunr = avec.Data.UnitObj(unrT).HQ
                    If avec.Data.UnitObj(unrT).IsHQ = True Then onunr = unrT
                    Dim relperchq As Integer
                    If onunr > -1 Then
                        relperchq = avec.HandyFunctionsObj.GetStaffPercent(onunr, False, 0, 0)
                    End If

                    If onunr > -1 And avec.Data.RegimeObj(avec.Data.Turn).AI = False Then
                        unrpointsarri = 0
                        ' A staff SF joining an HQ loses experience: all of rule variable 36 when
                        ' the HQ stays at or under 100 percent staff, none when it was already at
                        ' 100 or more, and in between the share that fits under 100. Example:
                        ' staff percent 80 rising to 120 gives rule variable 36 times 1 - 20/40,
                        ' half of it.
                        If avec.Data.SFTypeObj(sftype).StaffPts > 0 And avec.Data.UnitObj(unrT).IsHQ = True Then

                            hqrelation = avec.HandyFunctionsObj.GetStaffPercent(onunr, False, (avec.Data.SFTypeObj(sftype).StaffPts * remaintrans), 0)
                            If hqrelation <= 100 Then
                                unrpointsarri = avec.Data.RuleVar(36)
                            Else
                                If relperchq > 99 Then
                                    unrpointsarri = 0
                                Else
                                    toolx = hqrelation - relperchq
                                    y = hqrelation - 100
                                    unrpointsarri = avec.Data.RuleVar(36) * (1 - (y / toolx))
                                End If
                            End If
                            oldxp = xpmem
                            xpmem = Math.Ceiling(xpmem * (1 - unrpointsarri))
                            apc = (oldxp * (1 - unrpointsarri)) Mod 1
                            If apc > 0 Then
                                If DrawMod.RandyNumber.Next(0, 100) / 100 > apc Then xpmem = xpmem - 1
                                If 0 > xpmem Then xpmem = 0
                            End If
                        ElseIf avec.Data.SFTypeObj(sftype).StaffPts < 1 Then
                            toolx = avec.HandyFunctionsObj.GetStaffPoints(onunr)
                            tthppc = avec.HandyFunctionsObj.GetGroupPowerPoints(onunr)
                            If avec.Data.SFTypeObj(sftype).Theater = 0 Then
                                tthppc2 = tthppc + (avec.Data.SFTypeObj(sftype).PowerPts * remaintrans)
                            Else
                                tthppc2 = tthppc
                            End If
                            toolx2 = tthppc2 - tthppc
                            If tthppc2 > toolx Then toolx2 -= (tthppc2 - toolx)
                            If toolx2 > 0 And toolx > 0 Then
                                unrpointsarri = (toolx2 / toolx) * avec.Data.RuleVar(36)
                                If avec.Data.RuleVar(36) < unrpointsarri Then unrpointsarri = avec.Data.RuleVar(36)
                            Else
                                unrpointsarri = 0
                            End If

                            For y = 0 To avec.Data.UnitObj(onunr).SFCount
                                onun = avec.Data.UnitObj(onunr).SFList(y)
                                If avec.Data.SFTypeObj(avec.Data.SFObj(onun).Type).StaffPts > 0 Then
                                    orxp = avec.Data.SFObj(onun).Xp
                                    orxpf = orxp
                                    orxp = Math.Ceiling(orxp * (1 - unrpointsarri))
                                    apc = (orxpf * (1 - unrpointsarri)) Mod 1
                                    If apc > 0 Then
                                        If DrawMod.RandyNumber.Next(0, 100) / 100 > apc Then orxp = orxp - 1
                                    End If
                                    If 0 > orxp Then orxp = 0
                                    avec.Data.SFObj(onun).Xp = orxp
                                End If
                            Next y
                        End If
                    End If
                    ' The SF is rebuilt in unrT with the experience, readiness, morale,
                    ' SupplyConsume, entrenchment and modifiers remembered before RemoveTroops
                    ' took it from unr.
                    avec.HandyFunctionsObj.AddTroops(unrT, sftype, unitperson, remaintrans, xpmem, rdnmem, 0, ormmem, consumemem, currenteff, offmodt, defmodt)
                End If
                avec.Data.UnitObj(unr).LastAP = -1
                avec.Data.UnitObj(unrT).LastAP = -1
                avec.Data.UnitObj(unrT).FreeCombatX = -1
                avec.Data.UnitObj(unrT).FreeCombatY = -1
                avec.Data.UnitObj(unrT).Supply += (apchangemod * (remaintrans / Qty))
            End If

            ' When FOWOn is set the history text hides the type and amount.
            If AddtoHistory = True Then
                avec.Data.StepNr += 1
                Dim txt As String
                If avec.Data.FOWOn = True Then
                    txt = "Transfer"
                Else
                    txt = "Transferred " & Str(Qty) & "x " & avec.Data.SFTypeObj(sftype).Name & " to " & avec.Data.UnitObj(unrT).Name & "."
                End If

                avec.HandyFunctionsObj.HistoryAddHex(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, avec.Data.UnitObj(unr).Regime, 2, 0, unr, Nothing, -1, txt, -1)
                avec.HandyFunctionsObj.HistoryAddHex(avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y, avec.Data.UnitObj(unr).Regime, 2, 0, unrT, Nothing, -1, txt, -1)
            End If

        End If


        ' Transported orders with interdiction also destroy transporters in proportion to the
        ' capacity used, o1 times the loss percent.
        If OwnPower = False Then
            If p > 0 And o1 > 0 Then
                avec.EditObj.TransferLostTransports = avec.HandyFunctionsObj.DoDestroyTransporters(unr, theater, CInt(o1 * (p / 100)), avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, avec.Data.UnitObj(unrT).X, avec.Data.UnitObj(unrT).Y)
            End If
        End If

        ' The paying unit's capacity for the theater drops by o1, so a supply transfer with cost
        ' 4, Qty 10 and rule variable 33 at 0.5 uses 20.
        If toaddcombat > -1 Then
            If theater = 0 Then avec.Data.UnitObj(toaddcombat).LandCap -= o1
            If theater = 1 Then avec.Data.UnitObj(toaddcombat).NavyCap -= o1
            If theater = 2 Then avec.Data.UnitObj(toaddcombat).AirCap -= o1
        End If

        avec.ProcessingObj.MaxReadinessRule(unrT)
        avec.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, avec.Data.UnitObj(unr).Regime, unr, False, False, True)
        retval.OK = True

        Return retval
    End Function

    ''' <summary>
    ''' HQ unrH lifts unit unrS to (tarx,tary) with transport of the given theater. Capacity used is
    ''' the prediction cost from the HQ to the target plus from the HQ to the unit, times
    ''' GetUnitWeight; costs 10 and 6 with weight 3 use 48. Interdiction on both legs may destroy
    ''' parts of the unit and transporters. On arrival every SF has AP and EP 0, entrenchment at the
    ''' landscape floor and readiness times rule variable 131, and the unit's capacities are zeroed.
    ''' </summary>
    Function DoStrategicTransfer(ByVal unrH As Integer, ByVal unrS As Integer, ByVal theater As Integer, ByVal tarx As Integer, ByVal tary As Integer)

        Dim j As Integer
        Dim retval As New OrderResult
        Dim tempar As Integer
        Dim tarhex(250) As Coordinate
        Dim p As Integer
        Dim sb As Integer
        Dim sc As Integer
        Dim sfarraynr As Integer
        Dim sfnr As Integer
        Dim oldx As Integer
        Dim oldy As Integer


        avec.EditObj.TransferLostQty = 0
        avec.EditObj.TransferLostType = -1
        avec.EditObj.TransferLostTransports = 0

        ' For AI regimes with rule variable 253 at 1 the whole cost, interdiction and move block
        ' is skipped.
        If Not (avec.Data.RegimeObj(avec.Data.Turn).AI = True And avec.Data.RuleVar(253) = 1) Then

            If theater = 1 Then
                avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.UnitObj(unrH).Regime, avec.Data.RuleVar(1), 1, avec.Data.RuleVar(78), avec.Data.UnitObj(unrH).X, avec.Data.UnitObj(unrH).Y, True, True, False, True, False, False, False, False, False, False, False, 0)
                j = avec.EditObj.TempValue(tarx, tary)
                j += avec.EditObj.TempValue(avec.Data.UnitObj(unrS).X, avec.Data.UnitObj(unrS).Y)
            ElseIf theater = 2 Then
                avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.UnitObj(unrH).Regime, avec.Data.RuleVar(2), 0, avec.Data.RuleVar(78), avec.Data.UnitObj(unrH).X, avec.Data.UnitObj(unrH).Y, True, True, False, True, False, False, False, False, False, False, False, 0)
                j = avec.EditObj.TempValue(tarx, tary)
                j += avec.EditObj.TempValue(avec.Data.UnitObj(unrS).X, avec.Data.UnitObj(unrS).Y)
            Else
                avec.HandyFunctionsObj.MakeMovePrediction2(avec.Data.UnitObj(unrH).Regime, avec.Data.RuleVar(0), 0, avec.Data.RuleVar(78), avec.Data.UnitObj(unrH).X, avec.Data.UnitObj(unrH).Y, True, True, False, True, False, False, False, False, False, False, False, 0)
                j = avec.EditObj.TempValue(tarx, tary)
                j += avec.EditObj.TempValue(avec.Data.UnitObj(unrS).X, avec.Data.UnitObj(unrS).Y)
            End If
            j = Int(j * avec.HandyFunctionsObj.GetUnitWeight(unrS, True))

            p = j

            If theater = 1 Or (theater = 0 And avec.Data.RuleVar(309) = 1) Then
                ' The two legs are checked separately, each destroying random parts of unrS
                ' through DoDestroyRandom; both checks run while unrS is still at its old hex,
                ' which the second leg reads.
                tempar = avec.HandyFunctionsObj.GetAntiSupply(avec.Data.UnitObj(unrH).X, avec.Data.UnitObj(unrH).Y, tarx, tary)
                sb = tempar
                If tempar > 0 Then
                    avec.EditObj.TransferLostQty = avec.HandyFunctionsObj.DoDestroyRandom(unrS, -1, tempar, avec.Data.UnitObj(unrH).X, avec.Data.UnitObj(unrH).Y, tarx, tary)
                End If
                tempar = avec.HandyFunctionsObj.GetAntiSupply(avec.Data.UnitObj(unrH).X, avec.Data.UnitObj(unrH).Y, avec.Data.UnitObj(unrS).X, avec.Data.UnitObj(unrS).Y)
                sc = tempar
                If tempar > 0 Then
                    avec.EditObj.TransferLostQty = avec.HandyFunctionsObj.DoDestroyRandom(unrS, -1, tempar, avec.Data.UnitObj(unrH).X, avec.Data.UnitObj(unrH).Y, avec.Data.UnitObj(unrS).X, avec.Data.UnitObj(unrS).Y)
                End If
            End If

            If theater = 0 Then
                avec.Data.UnitObj(unrH).LandCap -= j
            ElseIf theater = 1 Then
                avec.Data.UnitObj(unrH).NavyCap -= j
            ElseIf theater = 2 Then
                avec.Data.UnitObj(unrH).AirCap -= j
            End If

            avec.Data.HexObj(avec.Data.UnitObj(unrS).X, avec.Data.UnitObj(unrS).Y).RemoveUnitFromList(unrS)
            oldx = avec.Data.UnitObj(unrS).X
            oldy = avec.Data.UnitObj(unrS).Y
            avec.Data.UnitObj(unrS).X = tarx
            avec.Data.UnitObj(unrS).Y = tary
            avec.Data.HexObj(tarx, tary).AddUnitToList(unrS)

            If sb > 0 Then
                avec.EditObj.TransferLostTransports = avec.HandyFunctionsObj.DoDestroyTransporters(unrH, theater, Int(p * (sb / 100)), avec.Data.UnitObj(unrH).X, avec.Data.UnitObj(unrH).Y, tarx, tary)
            End If
            If sc > 0 Then
                avec.EditObj.TransferLostTransports += avec.HandyFunctionsObj.DoDestroyTransporters(unrH, theater, Int(p * (sc / 100)), avec.Data.UnitObj(unrH).X, avec.Data.UnitObj(unrH).Y, avec.Data.UnitObj(unrS).X, avec.Data.UnitObj(unrS).Y)
            End If

        End If

        ' Recon and ZOC are removed using the old coordinates remembered before the move.
        avec.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(oldx, oldy, -1, -1, avec.Data.UnitObj(unrS).Regime, unrS, False, False, True)

        avec.Data.StepNr += 1
        avec.HandyFunctionsObj.HistoryAddHex(oldx, oldy, avec.Data.UnitObj(unrS).Regime, -1, -1, -1, Nothing, -1, "Strategic Transfer...", -1)
        avec.HandyFunctionsObj.HistoryAddHex(tarx, tary, avec.Data.UnitObj(unrS).Regime, -1, -1, -1, Nothing, -1, "Strategic Transfer...", -1)

        If avec.Data.UnitObj(unrS).SFCount > -1 Then
            For sfarraynr = 0 To avec.Data.UnitObj(unrS).SFCount
                sfnr = avec.Data.UnitObj(unrS).SFList(sfarraynr)
                avec.Data.SFObj(sfnr).Ap = 0
                avec.Data.SFObj(sfnr).EP = 0
                avec.Data.SFObj(sfnr).CurrentEntrench = avec.Data.LandscapeTypeObj(avec.Data.HexObj(tarx, tary).LandscapeType).DefBonus(avec.Data.SFTypeObj(avec.Data.SFObj(sfnr).Type).UnitGroup)
                avec.Data.SFObj(sfnr).Rdn *= avec.Data.RuleVar(131)
            Next sfarraynr
        End If

        avec.Data.UnitObj(unrS).LandCap = 0
        avec.Data.UnitObj(unrS).NavyCap = 0
        avec.Data.UnitObj(unrS).AirCap = 0
        avec.Data.UnitObj(unrS).FreeCombatX = -1
        avec.Data.UnitObj(unrS).FreeCombatY = -1

        avec.ProcessingObj.MaxReadinessRule(unrS)

        retval.OK = True
        Return retval

    End Function

    ''' <summary>
    ''' Buys research resnr for regime regnr: the cost is the research's PointCost for the people
    ''' group of pplnr times ResCostMod, truncated, so 120 at 0.9 costs 108. If ResPts fall short
    ''' the order fails unchanged; otherwise the cost is paid and the field is marked researched for
    ''' regnr.
    ''' </summary>
    Function BuyResearch(ByVal pplnr As Integer, ByVal regnr As Integer, ByVal resnr As Integer) As OrderResult
        Dim retval As New OrderResult
        Dim ttcost As Integer
        Dim allpeople As Integer

        allpeople = regnr

        ttcost = Int(avec.Data.ResearchObj(resnr).PointCost(avec.Data.PeopleObj(pplnr).PeopleGroup) * avec.Data.ResCostMod)

        If ttcost > avec.Data.RegimeObj(regnr).ResPts Then
            retval.ErrorString = "Not enough Research Pts."
            retval.OK = False
            Return retval
        End If


        avec.Data.RegimeObj(regnr).ResPts -= ttcost
        avec.Data.RegimeObj(allpeople).ResField(resnr) = True
        retval.OK = True
        Return retval

    End Function

    ''' <summary>
    ''' RegimeRel 0 is the value treated as at war: an existing 0 fails the order, otherwise both
    ''' directions are set so the relation stays symmetric.
    ''' </summary>
    Function DeclareWar(ByVal regnr As Integer, ByVal onregnr As Integer) As OrderResult
        Dim retval As New OrderResult

        If avec.Data.RegimeObj(regnr).RegimeRel(onregnr) = 0 Then
            retval.ErrorString = "Already at war"
            retval.OK = False
            Return retval
        End If

        avec.Data.RegimeObj(regnr).RegimeRel(onregnr) = 0
        avec.Data.RegimeObj(onregnr).RegimeRel(regnr) = 0
        retval.OK = True
        Return retval

    End Function

    ''' <summary>
    ''' Builds location type loctype at (x,y) for unit unr's command. The new location is the last
    ''' index after AddLoc; the hex takes the type's overdraw landscape and sprite, and the HQ (unr
    ''' itself if it is one) owns it and pays SupplyCost over rule variable 77, while the current
    ''' regime pays PPCost. The unit's SFs then pay the EP cost, and units on the hex are lifted to
    ''' the new landscape's entrenchment floor.
    ''' </summary>
    Function Build(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal loctype As Integer) As OrderResult
        Dim retval As New OrderResult
        Dim unit As Integer
        Dim celloc As Integer
        Dim i As Integer
        Dim j As Integer
        Dim sfnr As Integer
        Dim ltot As Single
        Dim epcost As Integer
        Dim unr2 As Integer
        Dim unittotype As Integer
        Dim w As Integer

        retval.OK = True

        If avec.Data.UnitObj(unr).IsHQ Then
            unit = unr
        Else
            unit = avec.Data.UnitObj(unr).HQ
        End If

        avec.Data.AddLoc(x, y)
        celloc = avec.Data.LocCounter
        avec.Data.HexObj(x, y).Location = celloc
        avec.Data.HexObj(x, y).LandscapeType = avec.Data.LocTypeObj(loctype).OverdrawLTNr
        avec.Data.HexObj(x, y).SpriteNr = avec.Data.LocTypeObj(loctype).OverdrawSpriteNr
        avec.Data.LocObj(celloc).Type = loctype
        avec.Data.LocObj(celloc).StructuralPts = avec.Data.LocTypeObj(loctype).StructuralPts
        avec.Data.LocObj(celloc).People = avec.Data.RegimeObj(avec.Data.UnitObj(unr).Regime).People
        avec.Data.LocObj(celloc).HQ = unit
        If unit <> -1 Then
            avec.Data.UnitObj(unit).Supply -= avec.Data.LocTypeObj(loctype).SupplyCost / avec.Data.RuleVar(77)
        End If
        avec.Data.RegimeObj(avec.Data.Turn).ResPts -= avec.Data.LocTypeObj(loctype).PPCost

        ' SFs holding EP each lose EPCost in AP, floored at 0; then every SF gives up the same
        ' fraction of its EP, EPCost over the total, capped at 1. Example: EPCost 30 against EP 20
        ' and 40 takes half, leaving 10 and 20. A unit with no EP pays no EP.
        epcost = avec.Data.LocTypeObj(loctype).EPCost
        w = 0
        For i = 0 To avec.Data.UnitObj(unr).SFCount
            sfnr = avec.Data.UnitObj(unr).SFList(i)
            If avec.Data.SFObj(sfnr).EP > 0 Then
                avec.Data.SFObj(sfnr).Ap -= epcost
                If 0 > avec.Data.SFObj(sfnr).Ap Then avec.Data.SFObj(sfnr).Ap = 0
                w += avec.Data.SFObj(sfnr).EP
            End If
        Next i

        If w > 0 Then ltot = epcost / w

        If ltot > 1 Then ltot = 1

        For i = 0 To avec.Data.UnitObj(unr).SFCount
            sfnr = avec.Data.UnitObj(unr).SFList(i)
            avec.Data.SFObj(sfnr).EP -= (avec.Data.SFObj(sfnr).EP * ltot)
        Next i

        ' The landscape was replaced above, so this floor comes from the location's overdraw
        ' landscape; entrenchment is only raised, never lowered.
        For i = 0 To avec.Data.HexObj(x, y).UnitCounter
            unr2 = avec.Data.HexObj(x, y).UnitList(i)
            For j = 0 To avec.Data.UnitObj(unr2).SFCount
                unittotype = avec.Data.UnitObj(unr2).SFList(j)
                If avec.Data.SFObj(unittotype).CurrentEntrench < avec.Data.LandscapeTypeObj(avec.Data.HexObj(x, y).LandscapeType).DefBonus(avec.Data.SFTypeObj(avec.Data.SFObj(unittotype).Type).UnitGroup) Then
                    avec.Data.SFObj(unittotype).CurrentEntrench = avec.Data.LandscapeTypeObj(avec.Data.HexObj(x, y).LandscapeType).DefBonus(avec.Data.SFTypeObj(avec.Data.SFObj(unittotype).Type).UnitGroup)
                End If
            Next j
        Next i

        Return retval
    End Function

    ''' <summary>
    ''' Repairs the location at (x,y) with unit unr's engineering points. Full repair costs EPCost
    ''' times the missing share, at least 1; the unit spends up to that and repairs the same share
    ''' of the missing points. Example: 60 of 100 points is 40 percent missing, EPCost 50 makes it
    ''' cost 20, and 10 EP fix half, 20 points, giving 80.
    ''' </summary>
    Function RepairLocation(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As OrderResult
        Dim retval As New OrderResult
        Dim i As Integer
        Dim j As Integer
        Dim celloc As Integer
        Dim sfnr As Integer
        Dim w As Integer
        Dim locbrokepercent As Single
        Dim toprendercost As Integer
        Dim celloctype As Integer
        Dim usetoprend As Integer
        Dim pointstrepair As Integer

        retval.OK = True

        celloc = avec.Data.HexObj(x, y).Location
        celloctype = avec.Data.LocObj(celloc).Type
        locbrokepercent = 1 - (avec.Data.LocObj(celloc).StructuralPts / avec.Data.LocTypeObj(celloctype).StructuralPts)
        toprendercost = avec.Data.LocTypeObj(celloctype).EPCost * locbrokepercent
        If toprendercost = 0 Then toprendercost = 1

        usetoprend = avec.HandyFunctionsObj.GetUnitEP(unr)

        If usetoprend > toprendercost Then
            usetoprend = toprendercost
        End If

        locbrokepercent = usetoprend / toprendercost

        pointstrepair = (avec.Data.LocTypeObj(celloctype).StructuralPts - avec.Data.LocObj(celloc).StructuralPts) * locbrokepercent


        avec.EditObj.FeedBackString &= "We repaired " & Str(pointstrepair) & " structural points of dammage."


        avec.Data.LocObj(celloc).StructuralPts += pointstrepair
        If avec.Data.LocObj(celloc).StructuralPts > avec.Data.LocTypeObj(celloctype).StructuralPts Then
            avec.Data.LocObj(celloc).StructuralPts = avec.Data.LocTypeObj(celloctype).StructuralPts
        End If

        ' ok transfer the ap cost and ap/ep thelater 

        j = usetoprend
        ' Each SF pays the EP spent as AP, floored at 0, and all SFs then lose the same fraction
        ' of EP, spent over total EP capped at 1; with no EP nothing is taken.
        w = 0

        For i = 0 To avec.Data.UnitObj(unr).SFCount
            sfnr = avec.Data.UnitObj(unr).SFList(i)
            avec.Data.SFObj(sfnr).Ap -= j
            If 0 > avec.Data.SFObj(sfnr).Ap Then avec.Data.SFObj(sfnr).Ap = 0
            w += avec.Data.SFObj(sfnr).EP
        Next i

        If w = 0 Then
            locbrokepercent = 0
        Else
            locbrokepercent = j / w
        End If

        If locbrokepercent > 1 Then locbrokepercent = 1
        For i = 0 To avec.Data.UnitObj(unr).SFCount
            sfnr = avec.Data.UnitObj(unr).SFList(i)
            avec.Data.SFObj(sfnr).EP -= (avec.Data.SFObj(sfnr).EP * locbrokepercent)
        Next i

        Return retval

    End Function

    ''' <summary>
    ''' Copies every hex's current landscape, owner and sprite into regnr's last-seen fields
    ''' regardless of recon; it never sets a return value.
    ''' </summary>
    Function SetInitialPeek(ByVal regnr As Integer)
        Dim j As Integer
        Dim y As Integer

        For j = 0 To avec.Data.MapWidth
            For y = 0 To avec.Data.MapHeight

                avec.Data.HexObj(j, y).LastLT(regnr) = avec.Data.HexObj(j, y).LandscapeType
                avec.Data.HexObj(j, y).LastReg(regnr) = avec.Data.HexObj(j, y).Regime
                avec.Data.HexObj(j, y).LastSpr(regnr) = avec.Data.HexObj(j, y).SpriteNr

            Next y
        Next j

    End Function

    ''' <summary>
    ''' Builds along facing (0 to 5) from (x,y) into the neighbour that HexNeighbour numbers facing
    ''' + 1. Both hexes get the bridge and road on their matching edges, and the unit then moves
    ''' into the neighbour, paying AP measured before the work and EP in proportion to the point
    ''' cost.
    ''' </summary>
    Function BuildInfra(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal facing As Integer) As OrderResult

        Dim retval As New OrderResult
        Dim newcel As New Coordinate
        Dim movecost As Integer
        Dim nf As Integer
        Dim j As Integer
        Dim unittotype As Integer
        Dim finalstring As String
        Dim pointcost As Integer
        Dim roadaddpoint As Integer
        Dim celty As Integer
        Dim ltot As Single
        Dim w As Integer

        retval.OK = True


        newcel = avec.HandyFunctionsObj.HexNeighbour(x, y, facing + 1)
        celty = avec.Data.HexObj(newcel.x, newcel.y).LandscapeType
        ' get point cost

        If avec.Data.HexObj(x, y).RiverType(facing) > -1 Then pointcost += (avec.Data.LandscapeTypeObj(celty).RoadCostModifier * avec.Data.BridgeObj(0).EPCost) * avec.Data.RiverTypeObj(avec.Data.HexObj(x, y).RiverType(facing)).BridgeCostModifier
        ' A river edge is priced at the bridge EPCost scaled by the target landscape's
        ' RoadCostModifier and the river's BridgeCostModifier. When the edge has no road, a road
        ' of type rule variable 32 is laid, but its cost counts only if no bridge cost was set, so
        ' bridge and road together cost the bridge price.
        If avec.Data.HexObj(x, y).RoadType(facing) = -1 Then
            If pointcost = 0 Then
                pointcost = (avec.Data.LandscapeTypeObj(celty).RoadCostModifier * avec.Data.RoadTypeObj(avec.Data.RuleVar(32)).EPCost)
            End If
            roadaddpoint = 1
        End If

        newcel = avec.HandyFunctionsObj.HexNeighbour(x, y, facing + 1)
        ' The AP cost is measured before the bridge and road exist, so the unit pays the move over
        ' the unimproved edge.
        movecost = avec.HandyFunctionsObj.MoveApCostPreview(unr, x, y, newcel.x, newcel.y, False, False, False, False, False, False, False, False, -1)

        If avec.Data.HexObj(x, y).RiverType(facing) > -1 Then
            ' HexFacing from the neighbour back returns 1 to 6, so 1 is subtracted to index its
            ' edge arrays and keep both sides of the edge in step.
            nf = avec.HandyFunctionsObj.HexFacing(newcel.x, newcel.y, x, y) - 1
            avec.Data.HexObj(x, y).Bridge(facing) = True
            avec.Data.HexObj(newcel.x, newcel.y).Bridge(nf) = True
        End If
        If roadaddpoint = 1 Then
            nf = avec.HandyFunctionsObj.HexFacing(newcel.x, newcel.y, x, y) - 1
            avec.Data.HexObj(x, y).RoadType(facing) = avec.Data.RuleVar(32)
            avec.Data.HexObj(newcel.x, newcel.y).RoadType(nf) = avec.Data.RuleVar(32)
        End If

        w = 0

        For j = 0 To avec.Data.UnitObj(unr).SFCount
            unittotype = avec.Data.UnitObj(unr).SFList(j)
            avec.Data.SFObj(unittotype).Ap -= movecost
            w += avec.Data.SFObj(unittotype).EP
        Next j

        ' EP is charged as a fraction of the unit's total, point cost over EP capped at 1, so 30
        ' against 60 takes half of each SF's EP.
        ltot = pointcost / w
        If ltot > 1 Then ltot = 1
        For j = 0 To avec.Data.UnitObj(unr).SFCount
            unittotype = avec.Data.UnitObj(unr).SFList(j)
            avec.Data.SFObj(unittotype).EP -= (avec.Data.SFObj(unittotype).EP * ltot)
        Next j

        avec.Data.HexObj(x, y).RemoveUnitFromList(unr)
        avec.Data.StepNr += 1
        finalstring = avec.Data.UnitObj(unr).Name & " Constructs road..."
        avec.HandyFunctionsObj.HistoryAddHex(x, y, avec.Data.Turn, 2, 0, unr, Nothing, -1, finalstring, -1)

        avec.Data.HexObj(newcel.x, newcel.y).AddUnitToList(unr)
        avec.Data.UnitObj(unr).X = newcel.x
        avec.Data.UnitObj(unr).Y = newcel.y
        finalstring = ""
        avec.HandyFunctionsObj.HistoryAddHex(newcel.x, newcel.y, avec.Data.Turn, 2, 0, unr, Nothing, -1, finalstring, -1)
        avec.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(x, y, newcel.x, newcel.y, avec.Data.UnitObj(unr).Regime, unr, True, True, True)

        Return retval


    End Function

    ''' <summary>
    ''' Tries to destroy the bridge on facing of (x,y): the blow score and the defence, rule
    ''' variable 7 times the river's BridgeCostModifier, are each multiplied by Rnd and the bridge
    ''' falls on a tie or better. Scores 40 and 30 rolled at 0.3 and 0.5 give 12 against 15, so it
    ''' survives. Either way every SF loses 50 AP and all EP, and OK reports success.
    ''' </summary>
    Function BlowBridge(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal facing As Integer) As OrderResult

        Dim retval As New OrderResult
        Dim newcel As New Coordinate
        Dim j As Integer
        Dim unittotype As Integer
        Dim nf As Integer
        Dim dambridge As Integer
        Dim defbridge As Integer

        newcel = avec.HandyFunctionsObj.HexNeighbour(x, y, facing + 1)
        nf = avec.HandyFunctionsObj.HexFacing(newcel.x, newcel.y, x, y) - 1
        dambridge = Int(avec.HandyFunctionsObj.GetBlowBridgePts(unr))
        defbridge = Int(avec.Data.RuleVar(7) * avec.Data.RiverTypeObj(avec.Data.HexObj(x, y).RiverType(facing)).BridgeCostModifier)

        avec.EditObj.FeedBackString = "Blow attempt score = " & Str(dambridge) & ", Bridge def score = " & Str(defbridge)

        dambridge = Int(dambridge * Rnd())
        defbridge = Int(defbridge * Rnd())

        If dambridge >= defbridge Then
            avec.Data.HexObj(x, y).Bridge(facing) = False
            avec.Data.HexObj(newcel.x, newcel.y).Bridge(nf) = False
            For j = 0 To avec.Data.UnitObj(unr).SFCount
                unittotype = avec.Data.UnitObj(unr).SFList(j)
                avec.Data.SFObj(unittotype).Ap -= 50
                avec.Data.SFObj(unittotype).EP = 0
                If 0 > avec.Data.SFObj(unittotype).Ap Then avec.Data.SFObj(unittotype).Ap = 0
            Next j
            avec.EditObj.FeedBackString &= ". Bridge destroyed."
            retval.OK = True
        Else
            For j = 0 To avec.Data.UnitObj(unr).SFCount
                unittotype = avec.Data.UnitObj(unr).SFList(j)
                avec.Data.SFObj(unittotype).Ap -= 50
                avec.Data.SFObj(unittotype).EP = 0
                If 0 > avec.Data.SFObj(unittotype).Ap Then avec.Data.SFObj(unittotype).Ap = 0
            Next j
            avec.EditObj.FeedBackString &= ". Bridge survives."
            retval.OK = False
        End If

        Return retval

    End Function

    ''' <summary>
    ''' At a damaged port or airfield, caps readiness of the unit's Theater 1 or Theater 2 SFs
    ''' respectively at the location's structural percent, floored at rule variable 60. Example: 30
    ''' of 50 points is 60, so readiness 85 drops to 60 and 50 stays 50. Off-map units, hexes
    ''' without a location and types with no structural maximum are left alone.
    ''' </summary>
    Sub MaxReadinessRule(ByVal unr As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim c As Integer
        Dim celsf As Integer
        Dim celsftype As Integer
        Dim celloctype As Integer
        Dim celloc As Integer

        x = avec.Data.UnitObj(unr).X
        y = avec.Data.UnitObj(unr).Y
        If x = -1 Or y = -1 Then Exit Sub

        celloc = avec.Data.HexObj(x, y).Location
        If celloc > -1 Then

            celloctype = avec.Data.LocObj(celloc).Type

            Dim loc As Integer = avec.Data.LocObj(celloc).StructuralPts
            Dim mxstlt As Integer = avec.Data.LocTypeObj(celloctype).StructuralPts

            Dim locbrokepercent2 As Integer
            ' The / operator on Integers yields a Double in VB, so 30 / 50 is 0.6 and the percent
            ' is 60.
            If mxstlt > 0 Then locbrokepercent2 = Int(100 * (loc / mxstlt)) Else locbrokepercent2 = 100


            If locbrokepercent2 < avec.Data.RuleVar(60) Then
                locbrokepercent2 = avec.Data.RuleVar(60)
            End If


            If locbrokepercent2 < 100 Then
                For c = 0 To avec.Data.UnitObj(unr).SFCount
                    celsf = avec.Data.UnitObj(unr).SFList(c)
                    celsftype = avec.Data.SFObj(celsf).Type
                    ' Only apply it to the desired theater and of the maximum is for that theater
                    If avec.Data.LocTypeObj(celloctype).IsPort = True Then
                        If avec.Data.SFTypeObj(celsftype).Theater = 1 Then
                            If avec.Data.SFObj(celsf).Rdn > locbrokepercent2 Then
                                avec.Data.SFObj(celsf).Rdn = locbrokepercent2
                            End If
                        End If
                    End If

                    If avec.Data.LocTypeObj(celloctype).IsAirfield = True Then
                        If avec.Data.SFTypeObj(celsftype).Theater = 2 Then
                            If avec.Data.SFObj(celsf).Rdn > locbrokepercent2 Then
                                avec.Data.SFObj(celsf).Rdn = locbrokepercent2
                            End If
                        End If
                    End If

                Next c
            End If
        End If

    End Sub

    ''' <summary>
    ''' Damages the location at (x,y) by Int(blow score times Rnd) unless its type is Invincible. At
    ''' 0 or fewer points a type with OnDestructLT replaces the hex landscape and sprite and removes
    ''' the location; other types stay at 0. The unit pays 50 AP and all EP even against an
    ''' invincible location.
    ''' </summary>
    Function BlowLocation(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As OrderResult

        Dim retval As New OrderResult
        Dim j As Integer
        Dim unittotype As Integer
        Dim dambridge As Integer
        Dim celloc As Integer
        Dim celloctype As Integer
        Dim massdam As Integer

        dambridge = Int(avec.HandyFunctionsObj.GetBlowBridgePts(unr))
        celloc = avec.Data.HexObj(x, y).Location
        celloctype = avec.Data.LocObj(celloc).Type
        massdam = avec.HandyFunctionsObj.GetBlowBridgePts(unr)
        If avec.Data.LocTypeObj(celloctype).Invincible = False Then
            dambridge = Int(massdam * Rnd())
            avec.EditObj.FeedBackString = "Loc has " & Str(avec.Data.LocObj(celloc).StructuralPts) & "pts. Dam done to loc: " & Trim(Str(dambridge)) & "."
            avec.Data.LocObj(celloc).StructuralPts -= dambridge
            If 1 > avec.Data.LocObj(celloc).StructuralPts Then
                If avec.Data.LocTypeObj(celloctype).OnDestructLT > -1 Then
                    avec.EditObj.FeedBackString &= ". Loc destroyed!"
                    avec.Data.HexObj(avec.Data.LocObj(celloc).X, avec.Data.LocObj(celloc).Y).LandscapeType = avec.Data.LocTypeObj(celloctype).OnDestructLT
                    avec.Data.HexObj(avec.Data.LocObj(celloc).X, avec.Data.LocObj(celloc).Y).SpriteNr = avec.Data.LocTypeObj(celloctype).OnDestructSpriteNr
                    avec.Data.RemoveLoc(celloc)
                Else
                    avec.EditObj.FeedBackString &= ". Loc is knocked out!"
                    avec.Data.LocObj(celloc).StructuralPts = 0
                End If
            Else
                avec.EditObj.FeedBackString &= ". Loc down to " & Trim(Str(avec.Data.LocObj(celloc).StructuralPts)) & " pts."
            End If
        End If

        For j = 0 To avec.Data.UnitObj(unr).SFCount
            unittotype = avec.Data.UnitObj(unr).SFList(j)
            avec.Data.SFObj(unittotype).Ap -= 50
            avec.Data.SFObj(unittotype).EP = 0
            If 0 > avec.Data.SFObj(unittotype).Ap Then avec.Data.SFObj(unittotype).Ap = 0
        Next j

        retval.OK = True
        Return retval

    End Function

    ''' <summary>
    ''' Sets Winner once: nothing happens when a winner exists or VPWin is -1, and when several
    ''' regimes reach VPWin the lowest index wins.
    ''' </summary>
    Sub CheckForWinner()
        Dim i As Integer = 0

        If avec.Data.Winner > -1 Then Exit Sub
        If avec.Data.VPWin = -1 Then Exit Sub

        For i = 0 To avec.Data.RegimeCounter
            If avec.HandyFunctionsObj.GetRegimeVP(i) >= avec.Data.VPWin Then
                avec.Data.Winner = i
                Exit For
            End If
        Next i

    End Sub


    ''' <summary>
    ''' Damaged locations on regnr's hexes regain AutoRecoverPts each call, plus a third of their
    ''' maximum when the owner is AI and rule variable 250 is 1, never beyond the maximum. Example:
    ''' maximum 90 at 50 with AutoRecoverPts 5 reaches 55, or about 85 with the AI bonus.
    ''' </summary>
    Sub DoAutoRecoverLocations(ByVal regnr As Integer)
        Dim tloc As Integer
        Dim loctype As Integer

        If avec.Data.LocCounter = -1 Then Exit Sub

        For tloc = 0 To avec.Data.LocCounter

            If avec.Data.HexObj(avec.Data.LocObj(tloc).X, avec.Data.LocObj(tloc).Y).Regime = regnr Then
                loctype = avec.Data.LocObj(tloc).Type
                If avec.Data.LocObj(tloc).StructuralPts < avec.Data.LocTypeObj(loctype).StructuralPts Then
                    avec.Data.LocObj(tloc).StructuralPts += avec.Data.LocTypeObj(loctype).AutoRecoverPts


                    If avec.Data.HexObj(avec.Data.LocObj(tloc).X, avec.Data.LocObj(tloc).Y).Regime > -1 Then
                        If avec.Data.RegimeObj(avec.Data.HexObj(avec.Data.LocObj(tloc).X, avec.Data.LocObj(tloc).Y).Regime).AI = True Then
                            If avec.Data.RuleVar(250) = 1 Then
                                avec.Data.LocObj(tloc).StructuralPts += (avec.Data.LocTypeObj(loctype).StructuralPts * 0.33)
                            End If
                        End If
                    End If

                    If avec.Data.LocObj(tloc).StructuralPts > avec.Data.LocTypeObj(loctype).StructuralPts Then
                        avec.Data.LocObj(tloc).StructuralPts = avec.Data.LocTypeObj(loctype).StructuralPts
                    End If

                End If
            End If

        Next tloc

    End Sub


    ''' <summary>
    ''' Recon and ZOC of the unit are removed, the SF deleted, then recon and ZOC restored, so they
    ''' reflect the unit without that SF.
    ''' </summary>
    Function DoDisband(ByVal unr As Integer, ByVal sfnr As Integer) As OrderResult
        Dim retval As New OrderResult
        retval.OK = True
        avec.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, -1, -1, avec.Data.UnitObj(unr).Regime, unr, False, False, True)
        avec.Data.RemoveSF(sfnr)
        avec.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, avec.Data.UnitObj(unr).X, avec.Data.UnitObj(unr).Y, avec.Data.UnitObj(unr).Regime, unr, False, False, True)
        Return retval
    End Function

    ''' <summary>
    ''' Disbands unr and refunds the current regime rule variable 47 for an HQ or 46 for a unit, the
    ''' amounts NewUnit charges. Disbanding an HQ first cuts readiness of land SFs in its non-HQ
    ''' subordinates by the factor rule variable 48, as losing an HQ does in SetUnitHq.
    ''' </summary>
    Sub DoDisbandUnit(ByVal unr As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim j As Integer
        Dim sfnr As Integer

        y = avec.Data.UnitObj(unr).X
        x = avec.Data.UnitObj(unr).Y

        If avec.Data.UnitObj(unr).IsHQ = True Then

            For i = 0 To avec.Data.UnitCounter
                If avec.Data.UnitObj(i).SFCount > -1 Then
                    If avec.Data.UnitObj(i).HQ = unr Then
                        If avec.Data.UnitObj(i).IsHQ = False Then
                            For j = 0 To avec.Data.UnitObj(i).SFCount
                                sfnr = avec.Data.UnitObj(i).SFList(j)
                                If avec.Data.SFTypeObj(avec.Data.SFObj(sfnr).Type).Theater < 1 Then avec.Data.SFObj(sfnr).Rdn *= avec.Data.RuleVar(48)
                            Next j
                        End If
                    End If
                End If
            Next i

            avec.Data.RegimeObj(avec.Data.Turn).ResPts += avec.Data.RuleVar(47)

        Else
            avec.Data.RegimeObj(avec.Data.Turn).ResPts += avec.Data.RuleVar(46)
        End If
        avec.Data.RemoveUnit(unr, avec)
    End Sub

    ''' <summary>
    ''' Converts qty of SF sfnr into its UpgradeToo type inside unr. The new troops are added before
    ''' the old are removed, so the old SF's people, experience, readiness, morale and entrenchment
    ''' are read while it still exists. The HQ, if given, pays CanUpgradeCost in supply. A qty of 0
    ''' returns at once without setting OK.
    ''' </summary>
    Function DoUpgrade(ByVal unr As Integer, ByVal sfnr As Integer, ByVal qty As Integer, ByVal hq As Integer) As OrderResult
        Dim retval As New OrderResult
        Dim todo As Integer
        Dim sftype As Integer

        If qty = 0 Then Return retval

        retval.OK = True
        todo = 0
        sftype = avec.Data.SFTypeObj(avec.Data.SFObj(sfnr).Type).UpgradeToo

        avec.HandyFunctionsObj.AddTroops(unr, sftype, avec.Data.SFObj(sfnr).People, qty, avec.Data.SFObj(sfnr).Xp, avec.Data.SFObj(sfnr).Rdn, 0, avec.Data.SFObj(sfnr).Mor, -1, avec.Data.SFObj(sfnr).CurrentEntrench, 0, 0)
        avec.HandyFunctionsObj.RemoveTroops(unr, avec.Data.SFObj(sfnr).Type, avec.Data.SFObj(sfnr).People, qty)
        todo = avec.HandyFunctionsObj.CanUpgradeCost(sfnr, unr, qty)
        If hq > -1 Then
            avec.Data.UnitObj(hq).Supply -= todo
        End If

        Return retval

    End Function

    ''' <summary>
    ''' Toggles unr between HQ and ordinary unit and renames it from the regime's running counter;
    ''' when it stops being an HQ, every unit that named it as HQ is detached with HQ -1.
    ''' </summary>
    Function DoMakeHQ(ByVal unr As Integer) As OrderResult
        Dim i As Integer
        Dim regime As Integer = avec.Data.UnitObj(unr).Regime
        Dim retval As New OrderResult
        retval.OK = True
        avec.Data.UnitObj(unr).IsHQ = Not avec.Data.UnitObj(unr).IsHQ

        Dim newname As String
        If avec.Data.UnitObj(unr).IsHQ = False Then
            avec.Data.RegimeObj(regime).UnitNumber += 1
            newname = Trim(Str(avec.Data.RegimeObj(regime).UnitNumber))

            If avec.Data.RegimeObj(regime).UnitNumber = 1 Then newname &= "st"
            If avec.Data.RegimeObj(regime).UnitNumber = 2 Then newname &= "nd"
            If avec.Data.RegimeObj(regime).UnitNumber > 2 Then newname &= "th"

            newname = newname & " " & avec.Data.RegimeObj(regime).UnitName
            avec.Data.UnitObj(unr).Name = newname

            For i = 0 To avec.Data.UnitCounter
                If avec.Data.UnitObj(i).HQ = unr Then
                    avec.Data.UnitObj(i).HQ = -1
                End If
            Next i

        Else

            avec.Data.RegimeObj(regime).HQNumber += 1
            newname = Trim(Str(avec.Data.RegimeObj(regime).HQNumber))
            If avec.Data.RegimeObj(regime).HQNumber = 1 Then newname &= "st"
            If avec.Data.RegimeObj(regime).HQNumber = 2 Then newname &= "nd"
            If avec.Data.RegimeObj(regime).HQNumber > 2 Then newname &= "th"
            newname = newname & " " & avec.Data.RegimeObj(regime).HQName
            avec.Data.UnitObj(unr).Name = newname

        End If

        Return retval

    End Function


End Class
