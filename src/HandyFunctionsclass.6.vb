' Game-rule helpers that read and update the shared game.Data model and the game.EditObj scratch
' grids. MakeMovePrediction2 floods outward from a hex using MoveApCostPreview2 step costs,
' records the cheapest AP cost and predecessor of every reachable hex in TempValue and
' TempCameFrom, and returns the hexes it reached. AddTroops and RemoveTroops change a unit's
' subformations, merging new troops into an existing entry of the same type and people with
' quantity-weighted averages. The remaining functions scan a unit's SFList to find minimum AP or
' readiness, or to sum carry capacity and power points, and also cover file dialogs, production
' eligibility and anti-cap target checks.
Partial Public Class HandyFunctionsclass


    'Movement options
    Public Function MakeMovePrediction2(ByVal byregnr As Integer, ByVal movetype As Integer, ByVal theater As Integer, ByVal ap As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal checkairfield As Boolean = True, Optional ByVal dontenterenemy As Boolean = True, Optional ByVal allowshoredrop As Boolean = False, Optional ByVal muststartonairfield As Boolean = True, Optional ByVal NoAPPenalties As Boolean = False, Optional ByVal SeaBlock As Boolean = False, Optional ByVal BlockAllSea As Boolean = False, Optional ByVal istransfer As Boolean = False, Optional ByVal EngineerTest As Boolean = False, Optional ByVal EnemyPenalty As Boolean = False, Optional ByVal IsForSupplyLayer As Boolean = False, Optional ByVal redux As Integer = 0) As CoordList
        ' The search list is a frontier of hexes whose cost just improved; searchlistactive marks
        ' the slots still waiting to be expanded, so inactive slots can be reused.
        Dim searchlist() As Coordinate = New Coordinate(0) {}
        Dim searchlistactive() As Boolean = New Boolean(0) {}
        Dim listlength As Integer
        Dim listcounter As Integer
        Dim xcycle As Integer
        Dim ycycle As Integer
        Dim curtemp As Integer
        Dim argl As Integer
        Dim newtempx As Integer
        Dim positioncounter As Integer
        Dim cursearch As Integer

        Dim hightemp As Integer
        Dim testap As Integer

        Dim doit As Boolean
        Dim loc As Integer
        Dim loctype As Integer


        Dim maxtemplist As New CoordList
        ' Both scratch grids are rebuilt on every call and filled with 9999, which marks a hex as
        ' not yet reached; callers read the final costs and predecessors from them after this
        ' returns.
        game.EditObj.TempValue = New Integer(game.Data.MapWidth, game.Data.MapHeight) {}
        game.EditObj.TempCameFrom = New Coordinate(game.Data.MapWidth, game.Data.MapHeight) {}
        For xcycle = 0 To game.Data.MapWidth
            For ycycle = 0 To game.Data.MapHeight
                game.EditObj.TempValue(xcycle, ycycle) = 9999
                game.EditObj.TempCameFrom(xcycle, ycycle).onmap = False
            Next
        Next

        ' With no start position the grids stay reset and the list comes back empty, because the
        ' start hex is added only after this check.
        If x = -1 Or y = -1 Then Return maxtemplist

        listlength = 0
        searchlist(0).x = x
        searchlist(0).y = y
        searchlistactive(0) = True
        ' The start hex costs 0, so every other hex's value is the sum of step costs along its
        ' cheapest path.
        game.EditObj.TempValue(x, y) = 0


        listcounter = 1

        ' The start hex is always the first list entry, so each early return below yields a
        ' one-hex list.
        maxtemplist.AddCoord(x, y)
        ' Land movers (theater 0) starting on a sea hex get no expansion.
        If theater = 0 Then
            doit = False
            hightemp = game.Data.HexObj(x, y).LandscapeType
            If game.Data.LandscapeTypeObj(hightemp).IsSea = True Then
                doit = True
            End If

            If doit = True Then
                Return maxtemplist
            End If
        End If
        ' Theater 1 may only start on a sea hex or on a location whose type is a port; anything
        ' else returns the start hex alone.
        If theater = 1 Then
            doit = False
            hightemp = game.Data.HexObj(x, y).LandscapeType

            loc = game.Data.HexObj(x, y).Location
            If loc > -1 Then
                loctype = game.Data.LocObj(loc).Type
            End If


            If game.Data.LandscapeTypeObj(hightemp).IsSea = True Then

            ElseIf loc > -1 Then
                If game.Data.LocTypeObj(loctype).IsPort = True Then
                Else
                    doit = True
                End If
            Else
                doit = True

            End If


            If doit = True Then
                Return maxtemplist
            End If
        End If

        ' Theater 2 must start on a location whose type is an airfield, unless the caller turns
        ' this check off.
        If muststartonairfield = True Then
            If theater = 2 Then
                doit = False
                hightemp = game.Data.HexObj(x, y).LandscapeType
                loc = game.Data.HexObj(x, y).Location
                If loc > -1 Then
                    loctype = game.Data.LocObj(loc).Type
                End If
                If loc > -1 Then
                    If game.Data.LocTypeObj(loctype).IsAirfield = True Then
                    Else
                        doit = True
                    End If
                Else
                    doit = True
                End If
                If doit = True Then
                    Return maxtemplist
                End If
            End If
        End If

        ' Label-correcting relaxation: each pass expands every active entry over its six
        ' neighbours, and the loop ends after a pass in which no hex got a cheaper cost, so costs
        ' that improve late still spread further.
        Do
            listcounter = 0

            ' VB evaluates the To bound once, so entries appended past listlength during a pass
            ' are expanded in the next pass, while reused inactive slots inside the range may
            ' still be reached in this one.
            For cursearch = 0 To listlength
                If searchlistactive(cursearch) = True Then
                    testap = ap
                    newtempx = 1
                    Do Until newtempx > 6
                        Dim coordtest2 As Coordinate = HexNeighbour(searchlist(cursearch).x, searchlist(cursearch).y, newtempx)
                        If coordtest2.onmap = True Then
                            curtemp = game.EditObj.TempValue(searchlist(cursearch).x, searchlist(cursearch).y)
                            ' The candidate cost is the cost already found for the source hex plus
                            ' the preview cost of this single step, with all the caller's movement
                            ' options passed through unchanged.
                            curtemp = curtemp + MoveApCostPreview2(byregnr, movetype, theater, searchlist(cursearch).x, searchlist(cursearch).y, coordtest2.x, coordtest2.y, dontenterenemy, allowshoredrop, NoAPPenalties, SeaBlock, BlockAllSea, istransfer, EngineerTest, EnemyPenalty, IsForSupplyLayer, redux)

                            ' A step is accepted only if it stays within the AP budget and beats
                            ' the neighbour's best cost so far. Example: ap 10 and step costs 3,
                            ' 4, 4 give 3, then 7, then 11, which is rejected.
                            If curtemp <= testap And curtemp < game.EditObj.TempValue(coordtest2.x, coordtest2.y) Then


                                ' If the neighbour is already queued and active, its slot is
                                ' reused so a hex never appears twice in the frontier.
                                argl = -1
                                For positioncounter = 0 To listlength
                                    If searchlistactive(positioncounter) = True Then
                                        If searchlist(positioncounter).x = coordtest2.x And searchlist(positioncounter).y = coordtest2.y Then
                                            argl = positioncounter
                                            Exit For
                                        End If
                                    End If
                                Next

                                ' Otherwise the first inactive slot is recycled, which keeps the
                                ' array from growing on every improvement.
                                If argl = -1 Then
                                    For positioncounter = 0 To listlength
                                        If searchlistactive(positioncounter) = False Then
                                            argl = positioncounter
                                            Exit For
                                        End If

                                    Next

                                End If
                                ' Only when no slot is free is the array enlarged by one; ReDim
                                ' Preserve keeps the existing entries.
                                If argl = -1 Then
                                    listlength = listlength + 1
                                    ReDim Preserve searchlist(listlength), searchlistactive(listlength)
                                    argl = listlength
                                End If

                                searchlist(argl).x = coordtest2.x
                                searchlist(argl).y = coordtest2.y
                                searchlistactive(argl) = True

                                ' A hex joins the result list only the first time it is reached;
                                ' later cheaper paths only lower its cost.
                                If game.EditObj.TempValue(coordtest2.x, coordtest2.y) = 9999 Then
                                    maxtemplist.AddCoord(coordtest2.x, coordtest2.y)
                                End If
                                ' The new cost is written before the source hex's other neighbours
                                ' are tried, so later steps in this pass already see it.
                                game.EditObj.TempValue(coordtest2.x, coordtest2.y) = curtemp

                                ' The predecessor is stored so a path can be walked back from any
                                ' reached hex to the start.
                                game.EditObj.TempCameFrom(coordtest2.x, coordtest2.y).x = searchlist(cursearch).x
                                game.EditObj.TempCameFrom(coordtest2.x, coordtest2.y).y = searchlist(cursearch).y
                                game.EditObj.TempCameFrom(coordtest2.x, coordtest2.y).onmap = True

                                ' listcounter counts improvements in this pass; zero ends the
                                ' outer loop.
                                listcounter = listcounter + 1

                            End If
                        End If
                        newtempx = newtempx + 1
                    Loop

                    ' The expanded entry is retired; it comes back only if a cheaper path to it is
                    ' found later.
                    searchlistactive(cursearch) = False

                End If

            Next

        Loop Until listcounter <= 0

        ' For air movement, reached hexes are kept only if they hold an airfield location whose
        ' hex belongs to byregnr. Failing hexes stay in the list but are flagged onmap False and
        ' reset to 9999, and this covers the start hex too.
        If checkairfield = True Then
            If theater = 2 Then
                If maxtemplist.counter > -1 Then
                    For cursearch = 0 To maxtemplist.counter

                        loc = game.Data.HexObj(maxtemplist.coord(cursearch).x, maxtemplist.coord(cursearch).y).Location
                        doit = False
                        If loc > -1 Then

                            loctype = game.Data.LocObj(loc).Type
                            If game.Data.LocTypeObj(loctype).IsAirfield = False Then
                                doit = True
                            ElseIf game.Data.HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime <> byregnr Then
                                doit = True
                            End If


                        Else
                            doit = True
                        End If

                        ' Callers must skip list entries whose onmap is False, because the list
                        ' itself is not shortened.
                        If doit = True Then
                            maxtemplist.coord(cursearch).onmap = False
                            game.EditObj.TempValue(maxtemplist.coord(cursearch).x, maxtemplist.coord(cursearch).y) = 9999
                        End If
                    Next
                End If
            End If
        End If


        Return maxtemplist
    End Function

    ''' <summary>
    ''' Adds Qty troops of one SF type and people to unit unr, either merging them into a matching
    ''' SF or creating a new one; Qty below 1 does nothing.
    ''' </summary>
    Public Sub AddTroops(ByVal unr As Integer, ByVal SfType As Integer, ByVal Peopletype As Integer, ByVal Qty As Integer, ByVal Xp As Integer, ByVal Rdn As Integer, ByVal Ap As Integer, ByVal Mor As Integer, Optional ByVal tsc As Integer = -1, Optional ByVal entr As Integer = 0, Optional ByVal offmod As Integer = 0, Optional ByVal defmod As Integer = 0)
        If Qty >= 1 Then
            Dim sfcount As Integer
            Dim sfnr As Integer
            Dim sfentry As Integer

            ' When a supply consumption value tsc is given, the unit's SupplyConsume becomes an
            ' average of the old value and tsc, weighted by basic supply need. The existing need
            ' is summed before the new troops are merged.
            If tsc > -1 Then
                Dim totalsfbasicsupplyneed As Integer
                Dim thissfbasicsupplyneed As Integer

                For sfcount = 0 To game.Data.UnitObj(unr).SFCount
                    sfnr = game.Data.UnitObj(unr).SFList(sfcount)
                    totalsfbasicsupplyneed = totalsfbasicsupplyneed + game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).BasicSupplyNeed * game.Data.SFObj(sfnr).Qty
                Next
                thissfbasicsupplyneed = game.Data.SFTypeObj(SfType).BasicSupplyNeed * Qty
                Dim oldval As Integer = game.Data.UnitObj(unr).SupplyConsume
                If thissfbasicsupplyneed + totalsfbasicsupplyneed > 0 Then
                    ' Example: existing need 30 at 100 and new need 10 at tsc 60 give (3000 + 600)
                    ' / 40 = 90. CInt rounds to the nearest integer, with halves going to the even
                    ' value.
                    game.Data.UnitObj(unr).SupplyConsume = CInt(((totalsfbasicsupplyneed * game.Data.UnitObj(unr).SupplyConsume) + (thissfbasicsupplyneed * tsc)) / (thissfbasicsupplyneed + totalsfbasicsupplyneed))
                Else
                    game.Data.UnitObj(unr).SupplyConsume = 100
                End If

                ' A lower tsc must move the value at least one step. Example: need 1000 at 100
                ' plus need 1 at 99 gives 100099 / 1001 = 99.999, which rounds to 100, so it is
                ' lowered to 99.
                If tsc < oldval And game.Data.UnitObj(unr).SupplyConsume = oldval Then
                    game.Data.UnitObj(unr).SupplyConsume -= 1
                End If

                ' The decrement above could push a value of 0 below zero, so it is clamped.
                If game.Data.UnitObj(unr).SupplyConsume < 0 Then
                    game.Data.UnitObj(unr).SupplyConsume = 0
                End If

            End If


            ' Only the first SF that matches both type and people is merged into; other SFs of the
            ' same type but different people are left alone.
            If game.Data.UnitObj(unr).SFCount > -1 Then
                sfentry = -1
                For sfcount = 0 To game.Data.UnitObj(unr).SFCount
                    sfnr = game.Data.UnitObj(unr).SFList(sfcount)
                    If game.Data.SFObj(sfnr).Type = SfType And game.Data.SFObj(sfnr).People = Peopletype Then
                        sfentry = sfnr
                        Exit For
                    End If
                Next
            Else
                sfentry = -1
            End If

            If sfentry > -1 Then
                ' After Exit For, sfnr still holds the matched SF. Each stat becomes a
                ' quantity-weighted average truncated by Int. Example: 10 troops at Xp 50 plus 5
                ' at Xp 20 give 600 / 15 = 40.
                game.Data.SFObj(sfnr).Xp = Int(((game.Data.SFObj(sfnr).Qty * game.Data.SFObj(sfnr).Xp) + (Qty * Xp)) / (game.Data.SFObj(sfnr).Qty + Qty))
                game.Data.SFObj(sfnr).Rdn = Int(((game.Data.SFObj(sfnr).Qty * game.Data.SFObj(sfnr).Rdn) + (Qty * Rdn)) / (game.Data.SFObj(sfnr).Qty + Qty))
                game.Data.SFObj(sfnr).Mor = Int(((game.Data.SFObj(sfnr).Qty * game.Data.SFObj(sfnr).Mor) + (Qty * Mor)) / (game.Data.SFObj(sfnr).Qty + Qty))
                game.Data.SFObj(sfnr).OffMod = Int(((game.Data.SFObj(sfnr).Qty * game.Data.SFObj(sfnr).OffMod) + (Qty * offmod)) / (game.Data.SFObj(sfnr).Qty + Qty))
                game.Data.SFObj(sfnr).DefMod = Int(((game.Data.SFObj(sfnr).Qty * game.Data.SFObj(sfnr).DefMod) + (Qty * defmod)) / (game.Data.SFObj(sfnr).Qty + Qty))
                ' An explicit entrenchment is averaged in. If none is given and the unit is on the
                ' map, the new troops count at the terrain's defence bonus for the SF type's unit
                ' group. Otherwise entrenchment is unchanged.
                If entr > 0 Then
                    game.Data.SFObj(sfnr).CurrentEntrench = Int(((game.Data.SFObj(sfnr).Qty * game.Data.SFObj(sfnr).CurrentEntrench) + (Qty * entr)) / (game.Data.SFObj(sfnr).Qty + Qty))
                ElseIf game.Data.UnitObj(unr).X > -1 Then
                    game.Data.SFObj(sfnr).CurrentEntrench = Int((((game.Data.SFObj(sfnr).CurrentEntrench * game.Data.SFObj(sfnr).Qty) + (Qty * game.Data.LandscapeTypeObj(game.Data.HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType).DefBonus(game.Data.SFTypeObj(SfType).UnitGroup))) / (game.Data.SFObj(sfnr).Qty + Qty)))
                End If
                ' AP is overwritten rather than averaged, so the merged SF takes the new troops'
                ' AP.
                game.Data.SFObj(sfnr).Ap = Ap

                ' Qty is raised last because every average above divides by the old quantity plus
                ' Qty.
                game.Data.SFObj(sfnr).Qty = game.Data.SFObj(sfnr).Qty + Qty
            Else
                ' No matching SF exists, so a new one is created on the unit and gets the given
                ' values directly.
                sfnr = game.Data.AddSF(unr)
                game.Data.SFObj(sfnr).Qty = Qty
                game.Data.SFObj(sfnr).Type = SfType
                game.Data.SFObj(sfnr).Ap = Ap
                game.Data.SFObj(sfnr).Xp = Xp
                game.Data.SFObj(sfnr).Rdn = Rdn
                game.Data.SFObj(sfnr).OffMod = offmod
                game.Data.SFObj(sfnr).DefMod = defmod
                ' When entr is 0 and the unit is off the map (X = -1), CurrentEntrench is not set
                ' here.
                If entr > 0 Then
                    game.Data.SFObj(sfnr).CurrentEntrench = entr
                Else
                    If game.Data.UnitObj(unr).X > -1 Then
                        game.Data.SFObj(sfnr).CurrentEntrench = game.Data.LandscapeTypeObj(game.Data.HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType).DefBonus(game.Data.SFTypeObj(SfType).UnitGroup)
                    End If
                End If
                game.Data.SFObj(sfnr).Mor = Mor
                game.Data.SFObj(sfnr).People = Peopletype
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes qty troops away from the first SF of the unit that matches both type and people; with
    ''' no match nothing changes.
    ''' </summary>
    Public Sub RemoveTroops(ByVal unr As Integer, ByVal sftype As Integer, ByVal peopletype As Integer, ByVal qty As Integer)
        Dim sfcount As Integer
        Dim sfnr As Integer
        Dim sfentry As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            sfentry = -1
            For sfcount = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(sfcount)
                If game.Data.SFObj(sfnr).Type = sftype And game.Data.SFObj(sfnr).People = peopletype Then
                    sfentry = sfnr
                    Exit For
                End If
            Next
        Else
            sfentry = -1
        End If

        ' sfnr still holds the matched SF because the search exited early.
        If sfentry > -1 Then
            game.Data.SFObj(sfnr).Qty = game.Data.SFObj(sfnr).Qty - qty

            ' If the quantity drops to zero or below, for example when removing more than the SF
            ' has, the SF is passed to ChangeSFNr with -1.
            If game.Data.SFObj(sfnr).Qty < 1 Then
                game.Data.ChangeSFNr(sfnr, -1)
            End If

        End If


    End Sub
    ''' <summary>
    ''' Returns the smallest AP among the unit's SFs, which bounds how far the unit can move as a
    ''' whole.
    ''' </summary>
    Public Function GetLowestAp(ByVal unr As Integer, Optional ByVal notair As Boolean = False) As Integer
        Dim counter As Integer
        Dim SfNr As Integer
        Dim lowestap As Integer
        ' 9999 stays as the result when every SF is skipped, for example when notair is set and
        ' all SFs are theater 2.
        lowestap = 9999
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For counter = 0 To game.Data.UnitObj(unr).SFCount
                SfNr = game.Data.UnitObj(unr).SFList(counter)

                Dim canbemoved As Integer = 1
                ' With notair set, air SF types (theater 2) do not count toward the limit.
                If game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Theater = 2 And notair = True Then
                    canbemoved = 0
                End If

                If canbemoved = 1 Then
                    If game.Data.SFObj(SfNr).Ap < lowestap Then
                        lowestap = game.Data.SFObj(SfNr).Ap
                    End If
                End If
            Next
            ' A unit with no SFs returns 0, so it cannot move, rather than 9999.
            Return lowestap
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Minimum AP over air-theater SFs only. The result is 9999 when the unit has SFs but none are
    ''' air, and 0 when it has no SFs.
    ''' </summary>
    Public Function GetLowestAirAp(ByVal unr As Integer) As Integer
        Dim counter As Integer
        Dim sfnr As Integer
        Dim sftype As Integer
        Dim lowestAirap As Integer
        lowestAirap = 9999
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For counter = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(counter)
                sftype = game.Data.SFObj(sfnr).Type
                With game.Data
                    If .SFTypeObj(sftype).Theater = 2 Then
                        If .SFObj(sfnr).Ap < lowestAirap Then
                            lowestAirap = .SFObj(sfnr).Ap
                        End If
                    End If
                End With
            Next
            Return lowestAirap
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Minimum readiness over air-theater SFs, using the same 9999 and 0 results as the AP
    ''' versions.
    ''' </summary>
    Public Function GetLowestAirRdn(ByVal unr As Integer, Optional ByVal frontlineonly As Boolean = False) As Integer
        Dim counter As Integer
        Dim sfnr As Integer
        Dim sftype As Integer
        Dim lowestAirRdn As Integer
        lowestAirRdn = 9999
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For counter = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(counter)
                sftype = game.Data.SFObj(sfnr).Type
                With game.Data
                    If .SFTypeObj(sftype).Theater = 2 Then
                        ' And binds tighter than Or, so an SF counts when frontlineonly is off, or
                        ' when it is on and the SF type is not BackBench.
                        If frontlineonly = False Or frontlineonly = True And .SFTypeObj(sftype).BackBench = False Then
                            If game.Data.SFObj(sfnr).Rdn < lowestAirRdn Then
                                lowestAirRdn = game.Data.SFObj(sfnr).Rdn
                            End If
                        End If
                    End If
                End With
            Next
            Return lowestAirRdn
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Minimum AP over land SFs (theater 0) whose artillery range reaches dist; 9999 means none
    ''' qualify and 0 means the unit has no SFs.
    ''' </summary>
    Public Function GetLowestlandartAp(ByVal unr As Integer, ByVal dist As Integer) As Integer
        Dim counter As Integer
        Dim sfnr As Integer
        Dim sftype As Integer
        Dim lowestap As Integer
        lowestap = 9999
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For counter = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(counter)
                sftype = game.Data.SFObj(sfnr).Type
                If game.Data.SFTypeObj(sftype).Theater = 0 Then
                    ' Range must be at least the distance. Example: ArtRange 2 qualifies for dist
                    ' 1 or 2 but not 3.
                    If game.Data.SFTypeObj(sftype).ArtRange >= dist Then
                        If game.Data.SFObj(sfnr).Ap < lowestap Then
                            lowestap = game.Data.SFObj(sfnr).Ap
                        End If
                    End If
                End If
            Next
            Return lowestap
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' The same test as the land version, applied to theater 1 SFs.
    ''' </summary>
    Public Function GetLowestseaartAp(ByVal unr As Integer, ByVal dist As Integer) As Integer
        Dim counter As Integer
        Dim sfnr As Integer
        Dim sftype As Integer
        Dim lowestap As Integer
        lowestap = 9999
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For counter = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(counter)
                sftype = game.Data.SFObj(sfnr).Type
                If game.Data.SFTypeObj(sftype).Theater = 1 Then
                    If game.Data.SFTypeObj(sftype).ArtRange >= dist Then
                        If game.Data.SFObj(sfnr).Ap < lowestap Then
                            lowestap = game.Data.SFObj(sfnr).Ap
                        End If
                    End If
                End If
            Next
            Return lowestap
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Shows an open dialog that requires an existing file and returns the chosen path, or the part
    ''' of it below tinitdir when withinPath is set.
    ''' </summary>
    Public Function LoadSomething(ByVal tfilter As String, ByVal ttitle As String, ByVal tinitdir As String, ByVal withinPath As Boolean) As String
        Dim g As New OpenFileDialog
        With g
            .Filter = tfilter
            .FilterIndex = 1
            .Title = ttitle
            .CheckFileExists = True
            .CheckPathExists = True
            .ValidateNames = True
            .DereferenceLinks = True
            .InitialDirectory = tinitdir
            .ShowDialog()
        End With
        ' A cancelled dialog leaves FileName empty, so no path is built.
        If g.FileName <> "" Then
            Dim g2 As String
            If withinPath Then
                ' The prefix is cut by length alone. Example: tinitdir "C:\Game\" (8 characters)
                ' and "C:\Game\maps\a.map" give "maps\a.map".
                If Len(g.FileName) > Len(tinitdir) Then
                    g2 = Right(g.FileName, Len(g.FileName) - Len(tinitdir))
                Else
                    g2 = ""
                End If
            Else
                g2 = g.FileName
            End If

            g = Nothing
            Return g2
        End If
    End Function

    ''' <summary>
    ''' Save counterpart of LoadSomething: the chosen file need not exist, and the path is trimmed
    ''' in the same way.
    ''' </summary>
    Public Function SaveSomething(ByVal tfilter As String, ByVal ttitle As String, ByVal tinitdir As String, ByVal withinPath As Boolean) As String
        Dim g As New SaveFileDialog
        With g
            .Filter = tfilter
            .FilterIndex = 1
            .Title = ttitle
            .CheckFileExists = False
            .CheckPathExists = True
            .ValidateNames = True
            .DereferenceLinks = True
            .InitialDirectory = tinitdir
            .ShowDialog()
        End With
        If g.FileName <> "" Then
            Dim g2 As String
            If withinPath Then
                If Len(g.FileName) > Len(tinitdir) Then
                    g2 = Right(g.FileName, Len(g.FileName) - Len(tinitdir))
                Else
                    g2 = ""
                End If
            Else
                g2 = g.FileName
            End If
            g = Nothing

            ' The free-space check runs only when the returned path still contains a drive colon,
            ' passing everything up to and including the first colon, such as "C:".
            If InStr(g2, ":") > 0 Then
                Dim s As Integer = CheckDiskSpace(Left(g2, InStr(g2, ":")))
                ' A CheckDiskSpace result from 1 to 49 aborts the save and returns Nothing; 0 or
                ' negative results do not block it.
                If s > 0 And s < 50 Then
                    MsgBox("Save aborted. Volume must have at least 50mb free memory in order to save.")
                    Return Nothing

                End If


            End If

            Return g2
        End If
    End Function
    ''' <summary>
    ''' Decides whether regime regnr may build item type itemtypenr, at location locnr or without a
    ''' location when locnr is -1. It returns at the first failed rule, and only some failures carry
    ''' a refusal text.
    ''' </summary>
    Public Function CanProduceItem(ByVal locnr As Integer, ByVal regnr As Integer, ByVal itemtypenr As Integer, Optional ByVal sfpplnr As Integer = -1, Optional ByVal recurse As Boolean = False, Optional ByVal doblocks As Boolean = True) As CanProduceItemResult
        Dim counter As Integer
        Dim sftypenr As Integer
        Dim loctype As Integer
        Dim peoplegroup As Integer
        Dim islocpeople As Integer
        Dim result As CanProduceItemResult

        With game.Data
            'calculates if an item is available for production by certain regime in a certain location

            If locnr > -1 Then
                ' Without a given regime, the owner of the location's hex is used.
                loctype = .LocObj(locnr).Type
                If regnr = -1 Then
                    regnr = .HexObj(.LocObj(locnr).X, .LocObj(locnr).Y).Regime
                End If
            End If
            If regnr = -1 Then
                regnr = .HexObj(.LocObj(locnr).X, .LocObj(locnr).Y).Regime
            End If
            ' A location on an unowned hex cannot produce anything.
            If regnr = -1 Then
                result.result = False
                Return result
            End If


            peoplegroup = .PeopleObj(.RegimeObj(regnr).People).PeopleGroup


            ' The location type must allow the item's item group.
            If locnr > -1 Then
                If .LocTypeObj(loctype).ItemGroup(.ItemTypeObj(itemtypenr).ItemGroup) = False Then
                    result.result = False
                    result.refusal = "Location cannot produce this itemgroup."
                    Return result
                End If
            End If

            ' Items that create an SF type also need the location's people group to be allowed for
            ' that SF type.
            If .ItemTypeObj(itemtypenr).IsSFType > -1 Then
                sftypenr = .ItemTypeObj(itemtypenr).IsSFType

                If locnr > -1 Then
                    If .SFTypeObj(sftypenr).PeopleGroup(.PeopleObj(.LocObj(locnr).People).PeopleGroup) = False Then
                        result.result = False
                        result.refusal = "Location does not have the people that are needed to make this SFtype"
                        Return result
                    End If
                    ' Sea SF types (theater 1) need at least one sea hex among the six neighbours;
                    ' sftypenr is reused here as the sea-neighbour count.
                    If .SFTypeObj(sftypenr).Theater = 1 Then
                        sftypenr = 0
                        For counter = 1 To 6
                            Dim coordtest2 As Coordinate = HexNeighbour(.LocObj(locnr).X, .LocObj(locnr).Y, counter)
                            If coordtest2.onmap = True Then
                                If .LandscapeTypeObj(.HexObj(coordtest2.x, coordtest2.y).LandscapeType).IsSea = True Then
                                    sftypenr += 1
                                End If
                            End If
                        Next

                        If sftypenr = 0 Then
                            result.result = False
                            result.refusal = "No Sea around location"
                            Return result
                        End If

                    End If
                End If
            End If


            ' Both the location type and the item type must accept the people group of the
            ' regime's own people.
            If locnr > -1 Then

                If (.LocTypeObj(loctype).PeopleGroup(peoplegroup)) = False Then
                    result.result = False
                    Return result
                End If

                If (.ItemTypeObj(itemtypenr).PeopleGroup(peoplegroup)) = False Then
                    result.result = False
                    Return result
                End If

            End If

            ' Up to five requirements of each kind are checked; an index of -1 means the slot is
            ' unused. Research fields must be owned, and regime and game slots must hold at least
            ' the needed quantity.
            For counter = 0 To 4
                If locnr = -1 Then
                    If sfpplnr = .RegimeObj(regnr).People Then
                        islocpeople = regnr
                    Else
                        islocpeople = regnr
                    End If

                Else
                    If .LocObj(locnr).People = .RegimeObj(regnr).People Then
                        islocpeople = regnr
                    Else
                        islocpeople = regnr
                    End If
                End If

                If .ItemTypeObj(itemtypenr).ResFieldNeeded(counter) > -1 Then
                    If .RegimeObj(islocpeople).ResField(.ItemTypeObj(itemtypenr).ResFieldNeeded(counter)) = False Then
                        result.result = False
                        Return result
                    End If
                End If
                ' Example: RegimeSlotsNeeded 3 with quantity 5 fails while regime slot 3 holds 4.
                If .ItemTypeObj(itemtypenr).RegimeSlotsNeeded(counter) > -1 Then
                    If .RegimeObj(regnr).RegimeSlot(.ItemTypeObj(itemtypenr).RegimeSlotsNeeded(counter)) < .ItemTypeObj(itemtypenr).RegimeSlotsNeededQty(counter) Then
                        result.result = False
                        Return result
                    End If
                End If
                If .ItemTypeObj(itemtypenr).GameSlotsNeeded(counter) > -1 Then
                    If .GameSlot(.ItemTypeObj(itemtypenr).GameSlotsNeeded(counter)) < .ItemTypeObj(itemtypenr).GameSlotsNeededQty(counter) Then
                        result.result = False
                        Return result
                    End If
                End If
            Next
        End With
        ' Blocking: if any item type that this regime could itself produce here has Blocks equal
        ' to this item, this item is refused.
        If doblocks = True Then
            If recurse = False Then
                For counter = 0 To game.Data.ItemTypeCounter
                    ' The inner calls pass recurse True, so blocking is checked only one level
                    ' deep and cannot recurse without end, at the cost of one extra full check per
                    ' item type.
                    If CanProduceItem(locnr, regnr, counter, sfpplnr, True, doblocks).result = True Then
                        If game.Data.ItemTypeObj(counter).Blocks = itemtypenr Then
                            result.result = False
                            Return result
                        End If
                    End If
                Next
            End If
        End If
        ' estimated is set only on success; failures return it at its default.
        result.result = True
        result.estimated = 1
        Return result
    End Function
    ''' <summary>
    ''' Anti-cap type 0 needs an owned land hex that is not the regime's own and whose relation to
    ''' regnr is not above 0. Type 1 needs any sea hex. Other types are always accepted.
    ''' </summary>
    Public Function ValidAntiCapTarget(ByVal theater As Integer, ByVal acaptype As Integer, ByVal x As Integer, ByVal y As Integer, ByVal regime As Integer) As Boolean
        'checks if hex is valid target for anticap of this type
        Dim hextype As Integer
        Dim hexregime As Integer
        Dim issea As Boolean
        Dim notvalid As Integer

        With game.Data
            hextype = .HexObj(x, y).LandscapeType
            hexregime = .HexObj(x, y).Regime
            issea = .LandscapeTypeObj(hextype).IsSea
            notvalid = 0
            ' The checks only ever set notvalid, so any single failed condition rejects the hex.
            If acaptype = 0 Then
                If issea = True Then

                    notvalid = 1
                End If
                If hexregime = -1 Then
                    notvalid = 1
                End If
                If regime = hexregime Then
                    notvalid = 1
                End If
                If hexregime > -1 Then
                    ' The owner is checked before RegimeRel is indexed, because an unowned hex has
                    ' regime -1.
                    If .RegimeObj(regime).RegimeRel(hexregime) > 0 Then

                        notvalid = 1
                    End If
                End If
            End If


            If acaptype = 1 Then
                If issea = False Then
                    notvalid = 1
                End If
            End If


            If acaptype = 2 Then

            End If

            ' notvalid is only ever 0 or 1, so it works as a flag.
            If notvalid = 0 Then
                Return True
            End If
            Return False
        End With
    End Function

    ''' <summary>
    ''' Total carry capacity of the unit's SFs in one theater, summed as CarryCap times Qty. A unit
    ''' with no SFs gives 0.
    ''' </summary>
    Public Function GetCarryCapPts(ByVal unr As Integer, ByVal theater As Integer) As Integer
        Dim count As Integer
        Dim sfnr As Integer
        Dim cctype As Integer
        Dim carrycap As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For count = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(count)
                cctype = game.Data.SFObj(sfnr).Type
                If game.Data.SFTypeObj(cctype).Theater = theater Then
                    carrycap = carrycap + (game.Data.SFTypeObj(cctype).CarryCap * game.Data.SFObj(sfnr).Qty)
                End If
            Next
        End If

        Return carrycap
    End Function
    ''' <summary>
    ''' Counts how many item groups a location type may produce by testing group indexes 0 to 99, so
    ''' ItemGroup must have at least 100 entries.
    ''' </summary>
    Public Function GetLocTypeItemTypesAmmount(ByVal loctype As Integer) As Integer
        Dim counter As Integer
        Dim counter2 As Integer
        'location type
        counter2 = 0
        For counter = 0 To 99
            If game.Data.LocTypeObj(loctype).ItemGroup(counter) = True Then
                counter2 = counter2 + 1
            End If
        Next

        Return counter2
    End Function

    ''' <summary>
    ''' Sums PowerPts times Qty over the unit's SFs. onlyland keeps theater 0 only, and stafftoo
    ''' False drops SF types that give staff points.
    ''' </summary>
    Public Function GetPowerPtsAbsolute(ByVal unr As Integer, Optional ByVal onlyland As Boolean = False, Optional ByVal stafftoo As Boolean = True) As Integer
        Dim count As Integer
        Dim sfnr As Integer
        Dim cctype As Integer
        Dim powerpts As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For count = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(count)
                cctype = game.Data.SFObj(sfnr).Type
                If onlyland = False Or (onlyland = True And game.Data.SFTypeObj(cctype).Theater = 0) Then
                    ' An SF type with any StaffPts counts as staff, whatever else it provides.
                    If Not (stafftoo = False And game.Data.SFTypeObj(cctype).StaffPts > 0) Then

                        powerpts = powerpts + (game.Data.SFTypeObj(cctype).PowerPts * game.Data.SFObj(sfnr).Qty)
                    End If
                End If
            Next

        End If

        Return powerpts
    End Function
    ''' <summary>
    ''' Power points of air-theater SFs only. Example: 3 SFs of PowerPts 5 give 15.
    ''' </summary>
    Public Function GetPowerPtsAbsoluteForAirOnly(ByVal unr As Integer) As Integer
        Dim count As Integer
        Dim sfnr As Integer
        Dim cctype As Integer
        Dim powerpts As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For count = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(count)
                cctype = game.Data.SFObj(sfnr).Type

                If game.Data.SFTypeObj(cctype).Theater = 2 Then
                    powerpts = powerpts + (game.Data.SFTypeObj(cctype).PowerPts * game.Data.SFObj(sfnr).Qty)
                End If

            Next
        End If

        Return powerpts
    End Function

    ''' <summary>
    ''' Sums AirCarrierCap times Qty over the unit's theater 1 SFs; SFs of other theaters add
    ''' nothing.
    ''' </summary>
    Public Function GetAirCarryCapPts(ByVal unr As Integer) As Integer
        Dim count As Integer
        Dim sfnr As Integer
        Dim cctype As Integer
        Dim carrycap As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For count = 0 To game.Data.UnitObj(unr).SFCount

                sfnr = game.Data.UnitObj(unr).SFList(count)
                cctype = game.Data.SFObj(sfnr).Type
                If game.Data.SFTypeObj(cctype).Theater = 1 Then
                    carrycap = carrycap + (game.Data.SFTypeObj(cctype).AirCarrierCap * game.Data.SFObj(sfnr).Qty)
                End If
            Next

        End If

        Return carrycap
    End Function

End Class
