' Keeps per-regime recon and zone-of-control points on map hexes up to date as units move, places
' hex labels from names, and sums per-unit values over a unit's subformations.
' SetHexReconAndZOCUnitMoves takes a unit's contribution away around its old hex and adds it
' around its new one. It takes amounts from GetUnitRecon and GetUnitZOC and scales them by RuleVar
' factors chosen by travel distance. CanWeSeeUnit compares the stored recon with GetUnitHide plus
' terrain hide, and the HQ helpers walk the chain of HQ links. All state lives in game.Data and is
' changed in place.
Option Strict Off
Option Explicit On

Partial Public Class HandyFunctionsclass
	
	''' <summary>
	''' Subtracts unit unr's recon and ZOC from the 11x11 window around (ox,oy), then adds it to the
	''' window around (x,y); passing -1 for either pair skips that half. Both halves recompute the
	''' amounts from the unit's current subformations, so the subtraction only cancels an earlier
	''' addition if the unit's makeup and the dontcountair and changezoc flags are unchanged in
	''' between.
	''' </summary>
	Public Sub SetHexReconAndZOCUnitMoves(ByVal ox As Integer, ByVal oy As Integer, ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal unr As Integer, Optional ByVal ZOCConquest As Boolean = True, Optional ByVal dontcountair As Boolean = False, Optional ByVal changezoc As Boolean = True)
		
        Dim sx, sy, dx, dy, h, i, j, k, l, m, n As Integer

        Dim d(game.Data.MapWidth, game.Data.MapHeight) As Integer 'remember changes in recon
        Dim landtravelmatrix As MapMatrix
		Dim seatravelmatrix As MapMatrix

        ' In round 0 no recon or ZOC is changed at all.
        If game.Data.Round = 0 Then Exit Sub

		'REVERSING recon:
		If ox > -1 And oy > -1 Then
			' Both matrices are built from the origin with a limit of 4. Only the values 0 to 4
			' read from them pick a RuleVar scale below, and any other value adds nothing, so some
			' hexes in the ±5 window get no points.
			landtravelmatrix = checklandconnect(ox, oy, 4, True)
			seatravelmatrix = checkseaconnect(ox, oy, 4, True)
			For sx = ox - 5 To ox + 5
				dx = sx
				' Wraps columns on looping maps: with MapWidth 99, column -2 becomes 98 and column
				' 101 becomes 1. Rows never wrap and are clipped instead.
				If game.Data.MapLoop = True Then
					If dx < 0 Then dx = game.Data.MapWidth + dx + 1
					If dx > game.Data.MapWidth Then dx = dx - game.Data.MapWidth - 1
				End If
				' On a non-looping map, off-map columns are skipped rather than clamped.
				If dx >= 0 And dx <= game.Data.MapWidth Then
					For sy = oy - 5 To oy + 5
						If sy >= 0 And sy <= game.Data.MapHeight Then
							h = 0
							i = 0
							j = 0
							h = Distance(ox, oy, dx, sy)
							
						  ' The terrain of the origin hex decides the mode. From sea, only sea
						  ' recon (theater 1) is counted, through the sea matrix, and ZOC is left
						  ' at 0. From land, land recon (theater 0) and ZOC are counted, through
						  ' the land matrix.
						  If game.Data.LandscapeTypeObj(game.Data.HexObj(ox, oy).LandscapeType).IsSea Then
								If seatravelmatrix.TempValue(dx, sy) > 0 And seatravelmatrix.TempValue(dx, sy) <= 4 Then
									' Example: recon 10 at matrix value 2 gives 10 * RuleVar(12).
									' A value of 0 uses RuleVar(11), the same factor as value 1.
									j = GetUnitRecon(unr, 1, dontcountair) * game.Data.RuleVar(10 + seatravelmatrix.TempValue(dx, sy))
								ElseIf seatravelmatrix.TempValue(dx, sy) = 0 Then 
									j = GetUnitRecon(unr, 1, dontcountair) * game.Data.RuleVar(11)
								End If
							Else
								If landtravelmatrix.TempValue(dx, sy) > 0 And landtravelmatrix.TempValue(dx, sy) <= 4 Then
									j = GetUnitRecon(unr, 0, dontcountair) * game.Data.RuleVar(10 + landtravelmatrix.TempValue(dx, sy))
								ElseIf landtravelmatrix.TempValue(dx, sy) = 0 Then 
									j = GetUnitRecon(unr, 0, dontcountair) * game.Data.RuleVar(11)
								End If
								
								If landtravelmatrix.TempValue(dx, sy) > 0 And landtravelmatrix.TempValue(dx, sy) <= 4 Then
									' ZOC uses its own factor range, RuleVar(21) to RuleVar(24),
									' with value 0 again sharing the value-1 factor.
									i = i + GetUnitZOC(unr) * game.Data.RuleVar(20 + landtravelmatrix.TempValue(dx, sy))
								End If
								If landtravelmatrix.TempValue(dx, sy) = 0 Then 
									i = i + GetUnitZOC(unr) * game.Data.RuleVar(21)
								End If
							End If
							If changezoc = True Then
								' With changezoc False, ZOC stays untouched here and in the
								' setting half, so callers should pass the same flag for both
								' moves of a unit.
								game.Data.HexObj(dx, sy).ZOCPts(regnr) = game.Data.HexObj(dx, sy).ZOCPts(regnr) - i
							End If
							game.Data.HexObj(dx, sy).ReconPts(regnr) = game.Data.HexObj(dx, sy).ReconPts(regnr) - j
							' After the subtraction, hexes for which FriendlyHexNeighbourOrSelf
							' holds for regnr are kept at no less than RuleVar(8) recon.
							If FriendlyHexNeighbourOrSelf(dx, sy, regnr) AndAlso game.Data.HexObj(dx, sy).ReconPts(regnr) < game.Data.RuleVar(8) Then
								game.Data.HexObj(dx, sy).ReconPts(regnr) = game.Data.RuleVar(8)
							End If
							d(dx, sy) = j
						End If
					Next sy
				End If
			Next sx
		End If

		'SETTING recon:
		If x > -1 And y > -1 Then
			' Same distance lookup as the removal half, now centred on the destination hex.
			landtravelmatrix = checklandconnect(x, y, 4, True)
			seatravelmatrix = checkseaconnect(x, y, 4, True)
			
			For sx = x - 5 To x + 5
				dx = sx
				If game.Data.MapLoop = True Then
					If dx < 0 Then dx = game.Data.MapWidth + dx + 1
					If dx > game.Data.MapWidth Then dx = dx - game.Data.MapWidth - 1
				End If
				If dx >= 0 And dx <= game.Data.MapWidth Then
					For sy = y - 5 To y + 5
						If sy >= 0 And sy <= game.Data.MapHeight Then
							h = 0
							i = 0
							j = 0
							h = Distance(x, y, dx, sy)

							If game.Data.LandscapeTypeObj(game.Data.HexObj(x, y).LandscapeType).IsSea Then
									If seatravelmatrix.TempValue(dx, sy) > 0 And seatravelmatrix.TempValue(dx, sy) <= 4 Then
									j = GetUnitRecon(unr, 1, dontcountair) * game.Data.RuleVar(10 + seatravelmatrix.TempValue(dx, sy))
								ElseIf seatravelmatrix.TempValue(dx, sy) = 0 Then 
									j = GetUnitRecon(unr, 1, dontcountair) * game.Data.RuleVar(11)
								End If
							Else

								If landtravelmatrix.TempValue(dx, sy) > 0 And landtravelmatrix.TempValue(dx, sy) <= 4 Then
									j = GetUnitRecon(unr, 0, dontcountair) * game.Data.RuleVar(10 + landtravelmatrix.TempValue(dx, sy))
								ElseIf landtravelmatrix.TempValue(dx, sy) = 0 Then 
									j = GetUnitRecon(unr, 0, dontcountair) * game.Data.RuleVar(11)
								End If

								If landtravelmatrix.TempValue(dx, sy) > 0 And landtravelmatrix.TempValue(dx, sy) <= 4 Then
									i = i + GetUnitZOC(unr) * game.Data.RuleVar(20 + landtravelmatrix.TempValue(dx, sy))
								End If
								If landtravelmatrix.TempValue(dx, sy) = 0 Then 
									i = i + GetUnitZOC(unr) * game.Data.RuleVar(21)
								End If
							End If
							If changezoc = True Then
								game.Data.HexObj(dx, sy).ZOCPts(regnr) = game.Data.HexObj(dx, sy).ZOCPts(regnr) + i
							End If
							' The floor is applied before j is added, so a hex raised to the floor
							' ends at RuleVar(8) + j.
							If FriendlyHexNeighbourOrSelf(dx, sy, regnr) AndAlso game.Data.HexObj(dx, sy).ReconPts(regnr) < game.Data.RuleVar(8) Then
								game.Data.HexObj(dx, sy).ReconPts(regnr) = game.Data.RuleVar(8)
							End If
							If j > 0 Then
								game.Data.HexObj(dx, sy).ReconPts(regnr) = game.Data.HexObj(dx, sy).ReconPts(regnr) + j
							End If
							' MaxRecon holds the highest recon seen for the regime whose turn it
							' is. It is only ever raised here, and CanWeSeeUnit reads it when that
							' regime is the observer.
							If game.Data.Turn > -1 Then
								If game.Data.HexObj(dx, sy).ReconPts(game.Data.Turn) > game.Data.HexObj(dx, sy).MaxRecon Then game.Data.HexObj(dx, sy).MaxRecon = game.Data.HexObj(dx, sy).ReconPts(game.Data.Turn)
							End If
							' With the shroud off, the last-seen terrain, sprite and owner
							' snapshot is refreshed even without recon. SeeNow is still set only
							' when ReconPts is at least 1.
							If game.Data.HexObj(dx, sy).ReconPts(regnr) >= 1 Or game.Data.ShrowdOn = False Then
                                If game.Data.HexObj(dx, sy).ReconPts(regnr) >= 1 Then game.Data.HexObj(dx, sy).SeeNow(regnr) = 1
                                game.Data.HexObj(dx, sy).LastLT(regnr) = game.Data.HexObj(dx, sy).LandscapeType
								
                                game.Data.HexObj(dx, sy).LastSpr(regnr) = game.Data.HexObj(dx, sy).SpriteNr
                                game.Data.HexObj(dx, sy).LastReg(regnr) = game.Data.HexObj(dx, sy).Regime
                            End If
                        End If
					Next sy
				End If
			Next sx
       
			'CASING ZOCCONQUESTS
			For k = 0 To 3
				For sx = x - 5 To x + 5
					dx = sx
					If game.Data.MapLoop = True Then
						If dx < 0 Then dx = game.Data.MapWidth + dx + 1
						If dx > game.Data.MapWidth Then dx = dx - game.Data.MapWidth - 1
					End If
					If dx >= 0 And dx <= game.Data.MapWidth Then
						For sy = y - 5 To y + 5
							If sy >= 0 And sy <= game.Data.MapHeight Then
                                If ZOCConquest = True Then game.HandyFunctionsObj.DoZOCConquest(dx, sy, regnr)
                            End If
						Next sy
					End If
				Next sx
			Next k
		End If
    End Sub
	
	''' <summary>
	''' For each hex with a name, splits the text into 5-character pieces and writes them
	''' alternately to LabelText1 and LabelText2. After a slot-1 piece it steps to neighbour
	''' direction 2, and after a slot-2 piece to direction 3. A location's name replaces the hex's
	''' own name. Writing stops when the text runs out, the walk leaves the map, or the target slot
	''' is already filled; any text left over is dropped. Example: an 11-letter name puts 5 letters
	''' in slot 1 here, 5 in slot 2 of the next hex and 1 in slot 1 of the hex after that.
	''' </summary>
	Public Sub MakeAutoLabels(ByVal usetype As Integer)
		Dim tempcord As Coordinate
		Dim st As String
		Dim cnt As Integer
		Dim y As Integer
		Dim x As Integer
		Dim counter As Integer
		
        ' Columns are scanned from MapWidth down to 0, which decides which name claims a slot
        ' first when labels would overlap.
        For x = game.Data.MapWidth To 0 Step -1
			For y = 0 To game.Data.MapHeight
				counter = 0
				st = ""
				cnt = 0
				If Len(game.Data.HexObj(x, y).Name) > 0 Then
					counter = 1
					st = game.Data.HexObj(x, y).Name
				End If
				If game.Data.HexObj(x, y).Location > -1 Then
					If Len(game.Data.LocObj(game.Data.HexObj(x, y).Location).Name) > 0 Then
						counter = 1
						st = game.Data.LocObj(game.Data.HexObj(x, y).Location).Name
					End If
				End If
				
				'make one label (or more)
				tempcord.onmap = True
				tempcord.x = x
				tempcord.y = y
				If counter = 1 Then
					Do While tempcord.onmap = True And Len(st) > 0
						
						' (cnt + 10) Mod 2 equals cnt Mod 2 because cnt is never negative, so even
						' pieces go to slot 1 and odd pieces to slot 2.
						If (cnt + 10) Mod 2 = 0 Then
                            If Len(game.Data.HexObj(tempcord.x, tempcord.y).LabelText1) < 1 Then
                                game.Data.HexObj(tempcord.x, tempcord.y).LabelType1 = usetype
                                game.Data.HexObj(tempcord.x, tempcord.y).LabelText1 = Left(st, 5)
                                st = Mid(st, 6)
                                If Len(st) > 0 Then
                                    cnt = cnt + 1
                                    ' The walk moves only while text remains. A neighbour with
                                    ' onmap False ends the loop.
                                    tempcord = game.HandyFunctionsObj.HexNeighbour(tempcord.x, tempcord.y, 2)
                                End If
                            Else
                                st = ""
                            End If
                        Else
                            If Len(game.Data.HexObj(tempcord.x, tempcord.y).LabelText2) < 1 Then
                                game.Data.HexObj(tempcord.x, tempcord.y).LabelType2 = usetype
                                game.Data.HexObj(tempcord.x, tempcord.y).LabelText2 = Left(st, 5)
                                st = Mid(st, 6)
                                If Len(st) > 0 Then
                                    cnt = cnt + 1
                                    tempcord = game.HandyFunctionsObj.HexNeighbour(tempcord.x, tempcord.y, 3)
                                End If
                            Else
                                st = ""
                            End If
                        End If
					Loop 
				End If
			Next y
        Next x
    End Sub
    ''' <summary>
    ''' Labels one given string starting at (ix,iy), with the same alternating slot and neighbour
    ''' walk as MakeAutoLabels. For usetype 5 or below, each hex takes 5 characters. Above 5, each
    ''' hex takes one character, so "AB" puts A in slot 1 at the start and B in slot 2 of the
    ''' neighbour in direction 2. The text is cut short when a target slot is already filled or the
    ''' walk leaves the map.
    ''' </summary>
    Public Sub MakeSpecificAutoLabels(ByVal ix As Integer, ByVal iy As Integer, ByVal usetype As Integer, ByVal tempstr As String)
        Dim tempcord As Coordinate
        Dim st As String
        Dim cnt As Integer
        Dim y As Integer
        Dim x As Integer
        Dim counter As Integer

        counter = 0
        st = ""
        cnt = 0
        counter = 1
        st = tempstr

        'make one label (or more)
        tempcord.onmap = True
        tempcord.x = ix
        tempcord.y = iy
        If counter = 1 Then
            Do While tempcord.onmap = True And Len(st) > 0

                If (cnt + 10) Mod 2 = 0 Then
                    If Len(game.Data.HexObj(tempcord.x, tempcord.y).LabelText1) < 1 Then
                        game.Data.HexObj(tempcord.x, tempcord.y).LabelType1 = usetype
                        If usetype <= 5 Then
                            game.Data.HexObj(tempcord.x, tempcord.y).LabelText1 = Left(st, 5)
                            st = Mid(st, 6)
                        Else
                            game.Data.HexObj(tempcord.x, tempcord.y).LabelText1 = Left(st, 1)
                            st = Mid(st, 2)
                        End If

                        If Len(st) > 0 Then
                            cnt = cnt + 1
                            tempcord = game.HandyFunctionsObj.HexNeighbour(tempcord.x, tempcord.y, 2)
                        End If
                    Else
                        st = ""
                    End If
                Else
                    If Len(game.Data.HexObj(tempcord.x, tempcord.y).LabelText2) < 1 Then
                        game.Data.HexObj(tempcord.x, tempcord.y).LabelType2 = usetype
                        If usetype <= 5 Then
                            game.Data.HexObj(tempcord.x, tempcord.y).LabelText2 = Left(st, 5)
                            st = Mid(st, 6)
                        Else
                            game.Data.HexObj(tempcord.x, tempcord.y).LabelText2 = Left(st, 1)
                            st = Mid(st, 2)
                        End If
                        If Len(st) > 0 Then
                            cnt = cnt + 1
                            tempcord = game.HandyFunctionsObj.HexNeighbour(tempcord.x, tempcord.y, 3)
                        End If
                    Else
                        st = ""
                    End If
                End If
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Adds recon and ZOC for every unit on the hex that belongs to regnr and has PreDef -1. It
    ''' uses only the setting half of SetHexReconAndZOCUnitMoves, with ZOC conquest turned off.
    ''' Nothing is subtracted first, so calling it twice for the same units doubles their
    ''' contribution.
    ''' </summary>
    Public Sub SetHexReconAndZOC(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer)
		Dim i, h As Integer
		Dim u As Integer
		h = x
		i = y
		For i = 0 To game.Data.HexObj(x, y).UnitCounter
			u = game.Data.HexObj(x, y).UnitList(i)
			'only change status of units expected to be in teh devel. yet
            If game.Data.UnitObj(u).Regime = regnr And game.Data.UnitObj(u).PreDef = -1 Then
                SetHexReconAndZOCUnitMoves(-1, -1, game.Data.UnitObj(u).x, game.Data.UnitObj(u).y, regnr, u, False)
            End If
		Next i

    End Sub

	''' <summary>
	''' Returns a visibility margin: recon at the unit's hex minus total hide, plus 1. Recon equal
	''' to hide therefore gives 1. Example: recon 5, unit hide 2, RuleVar(9) of 1 and terrain hide 1
	''' give 5 - 4 + 1 = 2. The value 1000 marks always-visible cases: round 0 without
	''' firstroundcheck, fog of war off, or the observer owning the unit. An observer of -1 gets 0.
	''' </summary>
	Public Function CanWeSeeUnit(ByVal unr As Integer, ByVal byregnr As Integer) As Integer
		
		Dim tempint As Integer
		Dim hide As Integer
		Dim x, y, r As Integer
		Dim rec As Integer
		If game.Data.Round = 0 And Not game.EditObj.firstroundcheck Then
			CanWeSeeUnit = 1000
			Exit Function
		End If
		If game.Data.FOWOn = False Then
			CanWeSeeUnit = 1000
			Exit Function
		End If
		If byregnr = -1 Then
			CanWeSeeUnit = 0
			Exit Function
		End If
		rec = 0
		x = game.Data.UnitObj(unr).X
		y = game.Data.UnitObj(unr).Y
		r = game.Data.UnitObj(unr).Regime
		If r = byregnr Then
			CanWeSeeUnit = 1000
			Exit Function
		End If
		' The regime whose turn it is reads MaxRecon; any other observer reads its own ReconPts
		' entry.
		If byregnr = game.Data.Turn Then
			rec = game.Data.HexObj(x, y).MaxRecon
		Else
			rec = game.Data.HexObj(x, y).ReconPts(byregnr)
		End If
		hide = game.HandyFunctionsObj.GetUnitHide(unr) + game.Data.RuleVar(9) + game.Data.LandscapeTypeObj(game.Data.HexObj(x, y).LandscapeType).HidePts
		tempint = rec - hide + 1
		CanWeSeeUnit = tempint
	End Function
	
    ''' <summary>
    ''' Sums Qty * ReconPts over subformations whose type theater equals the requested one, plus
    ''' theater 2 types unless dontdoair is set. Example: 3 land SFs with recon 2 and 1 theater-2 SF
    ''' with recon 5 give 11 for theater 0, or 6 with dontdoair. A unit with no subformations gives
    ''' 0.
    ''' </summary>
    Public Function GetUnitRecon(ByVal unr As Integer, ByVal theater As Integer, Optional ByVal dontdoair As Boolean = False)
        Dim i As Integer
        Dim s As Integer
        Dim t, u As Integer
        Dim tot As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                s = game.Data.UnitObj(unr).SFList(i)
                t = game.Data.SFTypeObj(game.Data.SFObj(s).Type).theater
                u = 0
                If theater = t Or t = 2 Then u = 1 'sfs which could move add their pts
                If t = 2 And dontdoair = True Then u = 0
                If u = 1 Then tot = tot + game.Data.SFObj(s).Qty * game.Data.SFTypeObj(game.Data.SFObj(s).Type).ReconPts 'add rcn points
            Next i
            GetUnitRecon = tot
        Else
            GetUnitRecon = 0
        End If
    End Function
    ''' <summary>
    ''' Returns one subformation's Qty times its type's EP. The function variable starts empty, so
    ''' the addition is just that product.
    ''' </summary>
    Public Function GetSfEPGrowth(ByVal sfnr As Integer)
        Dim r As Integer
        r = sfnr
        GetSfEPGrowth = GetSfEPGrowth + game.Data.SFObj(r).Qty * game.Data.SFTypeObj(game.Data.SFObj(r).Type).EP
    End Function


    ''' <summary>
    ''' Sums the EP stored on each subformation without multiplying by Qty. A unit with no
    ''' subformations gives 0.
    ''' </summary>
    Public Function GetUnitEP(ByVal unr As Integer)
		
		Dim i, s As Integer
		Dim tot As Integer
		
		If game.Data.UnitObj(unr).SFCount > -1 Then
			For i = 0 To game.Data.UnitObj(unr).SFCount
				s = game.Data.UnitObj(unr).SFList(i)
				tot = tot + game.Data.SFObj(s).EP
			Next i
			GetUnitEP = tot
		Else
			GetUnitEP = 0
		End If
	End Function
	
	''' <summary>
	''' Tallies Qty * PowerPts per people index and returns the index with the largest positive
	''' total. Ties go to the lower index because the comparison is strict. If no total is positive,
	''' the owning regime's people is returned. The Object slots start as Nothing, which counts as
	''' zero in the late-bound sums and comparisons.
	''' </summary>
	Public Function GetUnitPeople(ByVal unr As Integer)
		
		Dim tempdyn() As Object
		Dim iso As Integer
        ReDim tempdyn(game.Data.PeopleCounter)
		Dim k, highest As Integer
		Dim j, h, s, t As Integer
		
		If game.Data.UnitObj(unr).SFCount > -1 Then
			For h = 0 To game.Data.UnitObj(unr).SFCount
				s = game.Data.UnitObj(unr).SFList(h)
                t = game.Data.SFObj(s).Type
                iso = game.Data.SFObj(s).People
                tempdyn(iso) = tempdyn(iso) + game.Data.SFTypeObj(t).PowerPts * game.Data.SFObj(s).Qty
			Next h
		End If
		highest = -1
		k = 0
        For h = 0 To game.Data.PeopleCounter
			If tempdyn(h) > k Then
				highest = h
				k = tempdyn(h)
			End If
		Next h
		If highest > -1 Then
			GetUnitPeople = highest
		Else
			GetUnitPeople = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).people
		End If
	End Function
	
	''' <summary>
	''' Returns the lowest HidePts among the unit's subformations, so its least hidden element sets
	''' the unit's hide. 9999 is the start value for the minimum, and 0 is returned when no type
	''' goes below it or the unit has no subformations.
	''' </summary>
	Public Function GetUnitHide(ByVal unr As Integer)
		
		Dim i, z, s, tht As Integer
		
		z = 9999
		If game.Data.UnitObj(unr).SFCount > -1 Then
			For i = 0 To game.Data.UnitObj(unr).SFCount
				s = game.Data.UnitObj(unr).SFList(i)
                tht = game.Data.SFTypeObj(game.Data.SFObj(s).Type).HidePts
				If tht < z Then z = tht
			Next i
			If z = 9999 Then z = 0
			GetUnitHide = z
		Else
			GetUnitHide = 0
		End If
		
	End Function
	
	''' <summary>
	''' Sums Qty * ZOCPts over theater 0 subformations only.
	''' </summary>
	Public Function GetUnitZOC(ByVal unr As Integer)
		
		Dim i, z, s As Integer
		
        z = 0
		If game.Data.UnitObj(unr).SFCount > -1 Then
			For i = 0 To game.Data.UnitObj(unr).SFCount
				s = game.Data.UnitObj(unr).SFList(i)
                If game.Data.SFTypeObj(game.Data.SFObj(s).Type).theater = 0 Then z = z + game.Data.SFObj(s).Qty * game.Data.SFTypeObj(game.Data.SFObj(s).Type).ZOCPts
			Next i
			GetUnitZOC = z
		Else
			GetUnitZOC = 0
		End If
		
	End Function
	
	''' <summary>
	''' Sums Qty * Weight over all subformations. The excess weight is added even when the unit has
	''' no subformations.
	''' </summary>
	Public Function GetUnitWeight(ByVal unr As Integer, Optional ByVal includeexcessweight As Boolean = False)
		
		Dim i, s As Integer
		Dim tot As Integer
		
		If game.Data.UnitObj(unr).SFCount > -1 Then
			For i = 0 To game.Data.UnitObj(unr).SFCount
				s = game.Data.UnitObj(unr).SFList(i)
                tot = tot + game.Data.SFObj(s).Qty * game.Data.SFTypeObj(game.Data.SFObj(s).Type).Weight
            Next i
        End If
        If includeexcessweight = True Then
            tot = tot + GetUnitExcessWeight(unr)
        End If
        GetUnitWeight = tot

		
	End Function
	''' <summary>
	''' Unlike GetUnitWeight, excess weight is added here only when the unit has subformations. A
	''' unit without subformations returns 0.
	''' </summary>
	Public Function GetUnitWeightWithoutLandCarryCap(ByVal unr As Integer, Optional ByVal includeexcessweight As Boolean = False)
		'gets total weight, but only counts landcarriers if they are not carriers themself (no self-addup)

		Dim i, s As Integer
		Dim tot As Integer
		
		If game.Data.UnitObj(unr).SFCount > -1 Then
			For i = 0 To game.Data.UnitObj(unr).SFCount
				s = game.Data.UnitObj(unr).SFList(i)
                If Not (game.Data.SFTypeObj(game.Data.SFObj(s).Type).CarryCap > 0 And game.Data.SFTypeObj(game.Data.SFObj(s).Type).theater = 0) Then
					tot = tot + game.Data.SFObj(s).Qty * game.Data.SFTypeObj(game.Data.SFObj(s).Type).Weight
				End If
			Next i
            If includeexcessweight = True Then
                tot = tot + GetUnitExcessWeight(unr)
            End If
            GetUnitWeightWithoutLandCarryCap = tot
		Else
			GetUnitWeightWithoutLandCarryCap = 0
		End If
	End Function
	''' <summary>
	''' Besides skipping land carriers, counts only types whose MoveType equals RuleVar(260),
	''' RuleVar(261) or RuleVar(262). A MoveType of -1 never counts.
	''' </summary>
	Public Function GetUnitSpecialAIWeightWithoutLandCarryCap(ByVal unr As Integer, Optional ByVal includeexcessweight As Boolean = False)
		'gets total weight, but only counts landcarriers if they are not carriers themself (no self-addup)
        'only weight from special AI mover SFs are counted, for prioritine unit transport
		
		Dim i, s, st As Integer
		Dim tot As Integer
		
		If game.Data.UnitObj(unr).SFCount > -1 Then
			For i = 0 To game.Data.UnitObj(unr).SFCount
				s = game.Data.UnitObj(unr).SFList(i)
                If Not (game.Data.SFTypeObj(game.Data.SFObj(s).Type).CarryCap > 0 And game.Data.SFTypeObj(game.Data.SFObj(s).Type).theater = 0) Then
                    st = game.Data.SFObj(s).Type

                    If game.Data.SFTypeObj(st).MoveType > -1 Then
                        If game.Data.SFTypeObj(st).MoveType = game.Data.RuleVar(260) Or game.Data.SFTypeObj(st).MoveType = game.Data.RuleVar(261) Or game.Data.SFTypeObj(st).MoveType = game.Data.RuleVar(262) Then
                            tot = tot + game.Data.SFObj(s).Qty * game.Data.SFTypeObj(game.Data.SFObj(s).Type).Weight
                        End If
                    End If
				End If
			Next i
            If includeexcessweight = True Then
                tot = tot + GetUnitExcessWeight(unr)
            End If
            GetUnitSpecialAIWeightWithoutLandCarryCap = tot
		Else
            GetUnitSpecialAIWeightWithoutLandCarryCap = 0
		End If

    End Function
    ''' <summary>
    ''' With includingaircraft True, every theater except 1 is counted. With False, only theater 0
    ''' is counted.
    ''' </summary>
    Public Function GetUnitNonSeaWeight(ByVal unr As Integer, ByVal includingaircraft As Boolean)
		'gets total weight, but only counts non sea units

		Dim i, s As Integer
		Dim tot As Integer
		
		If game.Data.UnitObj(unr).SFCount > -1 Then
			For i = 0 To game.Data.UnitObj(unr).SFCount
				s = game.Data.UnitObj(unr).SFList(i)
				If (game.Data.SFTypeObj(game.Data.SFObj(s).Type).theater <> 1 And includingaircraft = True) Or (includingaircraft = False And game.Data.SFTypeObj(game.Data.SFObj(s).Type).theater = 0) Then
					tot = tot + game.Data.SFObj(s).Qty * game.Data.SFTypeObj(game.Data.SFObj(s).Type).Weight
				End If
			Next i
			GetUnitNonSeaWeight = tot
		Else
			GetUnitNonSeaWeight = 0
		End If
	End Function
    ''' <summary>
    ''' Sums Qty * CarryCap over subformations in the given theater. With withexcessweight, it
    ''' instead returns the capacity left over: excess weight is subtracted, then the unit's own
    ''' load. For theater 1 that load is every land subformation; for theater 0 it is land
    ''' subformations with no carry cap of their own. For other theaters only the excess weight is
    ''' subtracted. Example, land: 2 carriers with cap 10, 5 SFs of weight 2 and excess 3 give 20 -
    ''' 3 - 10 = 7. The result can be negative.
    ''' </summary>
    Public Function GetUnitCarryCap(ByVal unr As Integer, ByVal theater As Integer, Optional ByVal withexcessweight As Boolean = False)
        Dim i, s As Integer
        Dim tot As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                s = game.Data.UnitObj(unr).SFList(i)

                If game.Data.SFTypeObj(game.Data.SFObj(s).Type).theater = theater Then
                    tot = tot + game.Data.SFObj(s).Qty * game.Data.SFTypeObj(game.Data.SFObj(s).Type).CarryCap
                End If
            Next i
            If withexcessweight = True Then
                tot = tot - GetUnitExcessWeight(unr)

                For i = 0 To game.Data.UnitObj(unr).SFCount
                    s = game.Data.UnitObj(unr).SFList(i)
                    If game.Data.SFTypeObj(game.Data.SFObj(s).Type).theater = 0 And theater = 1 Then
                        tot = tot - game.Data.SFTypeObj(game.Data.SFObj(s).Type).Weight * game.Data.SFObj(s).Qty
                    End If
                    If game.Data.SFTypeObj(game.Data.SFObj(s).Type).theater = 0 And theater = 0 And game.Data.SFTypeObj(game.Data.SFObj(s).Type).CarryCap = 0 Then
                        tot = tot - game.Data.SFTypeObj(game.Data.SFObj(s).Type).Weight * game.Data.SFObj(s).Qty
                    End If
                Next i
            End If
            GetUnitCarryCap = tot
        Else
            GetUnitCarryCap = 0
        End If
    End Function

    ''' <summary>
    ''' Averages readiness weighted by Qty * PowerPts and truncates with Int. Example: 2 SFs with
    ''' power 1 and Rdn 100 plus 1 SF with power 2 and Rdn 40 give 280 / 4 = 70. A zero weight sum
    ''' is set to 1 to avoid dividing by zero, so the result is then 0.
    ''' </summary>
    Public Function GetAverageRdn(ByVal unr As Integer) As Integer
        Dim sumrdn, i, s, sumpts As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                s = game.Data.UnitObj(unr).SFList(i)
                sumrdn = sumrdn + game.Data.SFObj(s).Qty * game.Data.SFTypeObj(game.Data.SFObj(s).Type).PowerPts * game.Data.SFObj(s).Rdn
                sumpts = sumpts + game.Data.SFObj(s).Qty * game.Data.SFTypeObj(game.Data.SFObj(s).Type).PowerPts
            Next
            If sumpts = 0 Then sumpts = 1
            Return Int(sumrdn / sumpts)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Same weighted, truncated average as GetAverageRdn, applied to morale.
    ''' </summary>
    Public Function GetAverageMor(ByVal unr As Integer) As Integer
        Dim sumrdn, i, s, sumpts As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                s = game.Data.UnitObj(unr).SFList(i)
                sumrdn = sumrdn + game.Data.SFObj(s).Qty * game.Data.SFTypeObj(game.Data.SFObj(s).Type).PowerPts * game.Data.SFObj(s).Mor
                sumpts = sumpts + game.Data.SFObj(s).Qty * game.Data.SFTypeObj(game.Data.SFObj(s).Type).PowerPts
            Next
            If sumpts = 0 Then sumpts = 1
            Return Int(sumrdn / sumpts)
        Else
            Return 0
        End If

    End Function


    '----HQ functions:
    Public Function CanUnitBecomeHQfor(ByVal unr As Integer, ByVal forunr As Integer) As Boolean
        ' Refuses a unit from another regime, or one that has forunr somewhere in its own HQ
        ' chain, since linking them would make a loop. The walk assumes the existing chain already
        ' ends at an HQ of -1.
        Dim h, u As Integer
        u = unr
        h = 0
        If game.Data.UnitObj(unr).Regime <> game.Data.UnitObj(forunr).Regime Then Return False 'wrong regime
        Do While game.Data.UnitObj(u).HQ > -1
            If game.Data.UnitObj(u).HQ = forunr Then h = 1 : Exit Do
            u = game.Data.UnitObj(u).HQ
        Loop
        If h = 1 Then Return False 'not allowed, because creating a circle
        Return True

    End Function
    ''' <summary>
    ''' Counts HQ links from unr up to the top. A unit with no HQ gives 0.
    ''' </summary>
    Public Function HowmanyHQsAbove(ByVal unr As Integer) As Integer
        Dim h, u As Integer
        u = unr
        h = 0
        Dim counter As Integer
        counter = 0
        Do While game.Data.UnitObj(u).HQ > -1
            u = game.Data.UnitObj(u).HQ
            counter = counter + 1
        Loop
        Return counter

    End Function
    ''' <summary>
    ''' Each scan over all units counts every non-predefined HQ unit whose HQ is the current
    ''' reference, and each match becomes the new reference at once. A later unit in the same scan
    ''' is therefore matched against the just-found unit. Scans repeat until one finds nothing, so
    ''' the count follows one line down the hierarchy, chosen by unit index order.
    ''' </summary>
    Public Function HowmanyHQsBelow(ByVal unr As Integer) As Integer
        Dim h, u As Integer
        u = unr
        h = 0
        Dim counter As Integer
        counter = 0
        Do While h = 0
            h = 1
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).HQ = unr And game.Data.UnitObj(u).IsHQ And game.Data.UnitObj(u).PreDef = -1 Then

                    counter = counter + 1
                    unr = u
                    h = 0

                End If
            Next

        Loop
        Return counter

    End Function


    ''' <summary>
    ''' True only if the location's hex belongs to the unit's regime and the unit is an HQ. After
    ''' round 0 it must also be that regime's turn.
    ''' </summary>
    Public Function CanUnitBecomeHQforLoc(ByVal unr As Integer, ByVal locnr As Integer) As Boolean
        Dim h, u As Integer
        u = unr
        h = 0
        If game.Data.HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime <> game.Data.UnitObj(unr).Regime Then Return False 'wrong regime
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn And game.Data.Round > 0 Then Return False 'not turn yet
        If game.Data.UnitObj(unr).IsHQ = False Then Return False
        Return True

    End Function

End Class
