' Provides shared helpers for a hex-map wargame, all reading and writing the game's data through
' the GameClass handed to the constructor. Hostility tests between regimes feed DoZOCConquest,
' which changes hex ownership and then records the change through HistoryAddHex. HistoryAddHex and
' ClearHistory rely on GetForceForHex, GetRegimeForForceForHex and GetDominantSfTypeForHex to take
' a per-regime snapshot of a stack. Stacking, capacity and supply methods each walk a unit's
' SFList and sum per-SF values, usually Qty times a field of the SF's type. ClearHistory resets
' the per-regime counters that history, loss and supply reporting build up, so it has to run
' before a new round of recording starts.
Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Every method reaches units, hexes, regimes and rule values through this reference, so it has
    ''' to be set by the constructor before any call.
    ''' </summary>
    Private game As GameClass

    Public Sub New(ByVal tgame As GameClass)
        game = tgame
    End Sub

    ''' <summary>
    ''' The Declare uses ByRef Long for the three 64-bit byte counts, which lets the API write the
    ''' counts straight into the caller's variables.
    ''' </summary>
    Private Declare Function GetDiskFreeSpaceEx Lib "kernel32" Alias "GetDiskFreeSpaceExA" (ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailableToMe As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Integer
    ''' <summary>
    ''' Returns the free space in whole megabytes, or 999 when the API call returns zero (failure);
    ''' for example 5,368,709,120 free bytes gives 5368709120 \ 1024 \ 1024 = 5120.
    ''' </summary>
    Function CheckDiskSpace(ByVal DriveOrFolder As String) As Integer
        Dim SpcRetVal As Integer
        Dim FreeSpace, TotalSpace, TotalFree As Long
        SpcRetVal = GetDiskFreeSpaceEx(DriveOrFolder, TotalFree, TotalSpace, FreeSpace)
        If SpcRetVal Then
            Dim sSpace As String
            Dim itSpace As Double
            Dim sFSpace As String
            sSpace = Format(FreeSpace, "###,###,##") & " bytes )"
            ' Integer division twice discards partial megabytes, so anything under 1,048,576 bytes
            ' reports as 0.
            itSpace = FreeSpace \ 1024 \ 1024
            sFSpace = Format(itSpace, "###,###,##") & " MB free"
            CheckDiskSpace = Int(itSpace)
        Else
            CheckDiskSpace = 999
        End If
    End Function

    ''' <summary>
    ''' Unlike IsHostileNotSelf, this treats a regime as hostile to itself and returns False for
    ''' everything during round 0.
    ''' </summary>
    Public Function IsHostile(ByVal regnr As Integer, ByVal targetregnr As Integer) As Boolean
        If game.Data.Round = 0 Then
            Return False
        End If

        ' A target of -1 stands for an unowned hex or stack, which always counts as hostile here.
        If targetregnr = -1 Then
            Return True
        End If

        If regnr = targetregnr Then
            Return True
        End If

        ' Only a relation value of exactly 0 counts as hostile; every other relation value falls
        ' through to False.
        If game.Data.RegimeObj(regnr).RegimeRel(targetregnr) = 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Has no round-0 check, so it can report hostility during setup, and returns False only for
    ''' the same regime or a non-zero relation.
    ''' </summary>
    Public Function IsHostileNotSelf(ByVal regnr As Integer, ByVal targetregnr As Integer) As Boolean

        ' This check comes before the self check, so (-1, -1) returns True rather than False.
        If targetregnr = -1 Then
            Return True
        End If

        If regnr = targetregnr Then
            Return False
        End If

        ' Guards the RegimeObj lookup below, which would otherwise be indexed with -1.
        If regnr = -1 Then
            Return True
        End If

        If game.Data.RegimeObj(regnr).RegimeRel(targetregnr) = 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' UnitCounter is the last valid index into UnitList, so -1 means an empty hex and the loop
    ''' below runs UnitCounter + 1 times.
    ''' </summary>
    Function GetHexStackPts(ByVal x As Integer, ByVal y As Integer) As Integer
        'After fleet model
        'calculates the stacking points on a hex
        'one point = one infantry division with full strength

        If game.Data.HexObj(x, y).UnitCounter < 0 Then
            GetHexStackPts = 0
            Exit Function
        End If

        Dim unr As Integer
        Dim ttlpts As Integer

        For i As Integer = 0 To game.Data.HexObj(x, y).UnitCounter
            unr = game.Data.HexObj(x, y).UnitList(i)
            ' Each unit contributes only the frontage of its land-theater SFs, via
            ' GetUnitStackPts.
            ttlpts += GetUnitStackPts(unr)

        Next

        Return ttlpts

    End Function

    ''' <summary>
    ''' Same sum as the two-argument overload, but only units whose Regime equals regnr are counted,
    ''' so mixed stacks can be split per regime.
    ''' </summary>
    Function GetHexStackPts(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer) As Integer
        'After fleet model
        'calculates the stacking points on a hex
        'one point = one infantry division with full strength

        If game.Data.HexObj(x, y).UnitCounter < 0 Then
            GetHexStackPts = 0
            Exit Function
        End If

        Dim unr As Integer
        Dim ttlpts As Integer

        For i As Integer = 0 To game.Data.HexObj(x, y).UnitCounter
            unr = game.Data.HexObj(x, y).UnitList(i)
            If game.Data.UnitObj(unr).Regime = regnr Then
                ttlpts += GetUnitStackPts(unr)
            End If
        Next

        Return ttlpts

    End Function

    ''' <summary>
    ''' Sums Qty times Frontage over the unit's SFs of theater 0 only; sea and air SFs add nothing,
    ''' e.g. 3 land SFs of frontage 2 plus a ship give 6.
    ''' </summary>
    Function GetUnitStackPts(ByVal unr As Integer)
        'gets the stackingspts of a unit

        If game.Data.UnitObj(unr).SFCount > -1 Then
            Dim sfnr As Integer
            Dim ttlpts As Integer

            For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                If game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Theater = 0 Then
                    ttlpts += game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Frontage
                End If
            Next

            Return ttlpts
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Adds both AntiSupply and AntiSupplySea for every SF regardless of theater, e.g. Qty 2 with
    ''' AntiSupply 5 and AntiSupplySea 1 gives 2*5 + 2*1 = 12.
    ''' </summary>
    Function GetUnitAS(ByVal unr As Integer)
        'Gets all anti-supply firepower of a unit in one direction

        If game.Data.UnitObj(unr).SFCount > -1 Then
            Dim sfnr As Integer
            Dim SFPower As Integer

            For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                SFPower += game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).AntiSupply
                SFPower += game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).AntiSupplySea

            Next

            Return SFPower
        Else
            Return 0
        End If
    End Function

    Function GetPowerPtsAbsoluteLandForRegime(ByVal regnr As Integer) As Integer
        Dim PP As Integer

        ' Scans every unit index up to UnitCounter, so the cost grows with the total number of
        ' units in the game, not just the regime's own.
        For i As Integer = 0 To game.Data.UnitCounter
            ' This counts units of the given regime, limited to those with PreDef -1.
            If game.Data.UnitObj(i).Regime = regnr AndAlso game.Data.UnitObj(i).PreDef = -1 Then
                PP += GetPowerPtsAbsolute(i, True, True)
            End If
        Next

        Return PP

    End Function

    ''' <summary>
    ''' Uses the qty passed in rather than the SF's own Qty, so callers can price a partial split of
    ''' an SF; unlike GetUnitStackPts it does not filter by theater.
    ''' </summary>
    Function GetSFObjStackPts(ByVal sfnr As Integer, ByVal qty As Integer) As Integer
        'gets the stackingspts of an sf object
        Dim ttlpts As Integer

        ttlpts = qty * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Frontage

        Return ttlpts
    End Function

    Sub DoZOCConquest(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer)
        'checks whether a hex is taken over by a regime due to ZOC and takes it over when necessary

        Dim doit As Integer = 0
        ' doit works as a flag: it is set to 1 by the ZOC tests and can be cleared again by the
        ' neighbour check and the location check below.
        Dim i As Integer
        Dim coor As Coordinate

        ' Sea hexes are never taken over; the empty branch leaves doit at 0.
        If game.Data.LandscapeTypeObj(game.Data.HexObj(x, y).LandscapeType).IsSea Then

        ElseIf IsHostile(regnr, game.Data.HexObj(x, y).Regime) Then
            If game.Data.HexObj(x, y).Regime = -1 Then

                ' An unowned hex only needs the regime's ZOC points to reach the threshold in
                ' RuleVar(10).
                If game.Data.HexObj(x, y).ZOCPts(regnr) >= game.Data.RuleVar(10) Then
                    doit = 1
                End If

            ElseIf game.Data.HexObj(x, y).Regime <> regnr Then

                ' An owned hex needs three things: ZOC points of at least RuleVar(9), at least
                ' RuleVar(40) times the owner's own ZOC points (e.g. factor 2 and owner ZOC 3
                ' needs 6 or more), and no units on the hex.
                If game.Data.HexObj(x, y).ZOCPts(regnr) >= game.Data.RuleVar(9) AndAlso game.Data.HexObj(x, y).ZOCPts(regnr) >= game.Data.RuleVar(40) * game.Data.HexObj(x, y).ZOCPts(game.Data.HexObj(x, y).Regime) AndAlso game.Data.HexObj(x, y).UnitCounter < 0 Then
                    doit = 1
                End If

            End If
        End If


        If doit = 1 Then
            Dim owncount As Integer = 0

            ' Neighbour directions run 1 to 6; off-map neighbours are skipped, so edge hexes have
            ' fewer chances to qualify.
            For i = 1 To 6
                coor = HexNeighbour(x, y, i)
                If coor.onmap Then
                    If game.Data.HexObj(coor.x, coor.y).Regime = regnr Then
                        owncount = 1
                    End If
                End If
            Next
            ' Conquest needs at least one adjacent hex already owned by regnr, so ZOC alone cannot
            ' capture a hex that is cut off from the regime's territory.
            If owncount = 0 Then doit = 0
        End If

        ' For a hex holding a location, capture goes ahead only when the hex is unowned (-1); a
        ' location on a hex that another regime owns is never taken this way.
        If game.Data.HexObj(x, y).Location > -1 And doit = 1 Then
            'capturing to non-enemy location
            If game.Data.HexObj(x, y).Regime <> regnr And game.Data.HexObj(x, y).Regime = -1 Then

                'remove old hq and productions
                game.Data.LocObj(game.Data.HexObj(x, y).Location).HQ = -1
                'Reset new production level to zero if the location is captured.
                For j As Integer = 0 To 3
                    ' Each of the four production slots is emptied (-1) and its percentage and
                    ' leftover points are zeroed, so the new owner starts production from nothing.
                    game.Data.LocObj(game.Data.HexObj(x, y).Location).Production(j) = -1
                    game.Data.LocObj(game.Data.HexObj(x, y).Location).ProdPercent(j) = 0
                    game.Data.LocObj(game.Data.HexObj(x, y).Location).ProdPointRemainder(j) = 0

                Next
            Else
                ' Cancels the capture, so the ownership change and history entry below are
                ' skipped.
                doit = 0
            End If
        End If

        If doit = 1 Then
            'If its captured, or if the regime is still the private owner

            'If there is an existing owner, set its lastreg to the new owner.
            If game.Data.HexObj(x, y).Regime > -1 Then
                ' Done before Regime is overwritten, so the previous owner records who took the
                ' hex from it.
                game.Data.HexObj(x, y).LastReg(game.Data.HexObj(x, y).Regime) = regnr
            End If

            game.Data.HexObj(x, y).Regime = regnr
            ' Marks the hex as currently seen by the new owner, which ClearHistory later reads
            ' when it builds that regime's snapshot.
            game.Data.HexObj(x, y).SeeNow(regnr) = 1

            ' Stores the new owner's last-known landscape, sprite and owner; after the assignment
            ' above LastReg(regnr) equals regnr.
            game.Data.HexObj(x, y).LastLT(regnr) = game.Data.HexObj(x, y).LandscapeType
            game.Data.HexObj(x, y).LastSpr(regnr) = game.Data.HexObj(x, y).SpriteNr
            game.Data.HexObj(x, y).LastReg(regnr) = game.Data.HexObj(x, y).Regime

            ' History type 1 is recorded for every other regime that has recon on the hex, or for
            ' all of them when fog of war is off.
            HistoryAddHex(x, y, regnr, 1)
        End If
        Exit Sub

    End Sub

    ''' <summary>
    ''' Appends one HistoryStepClass to each observing regime's HistoryStep array, so the same event
    ''' can be stored several times, once per observer.
    ''' </summary>
    Sub HistoryAddHex(ByVal x As Integer, ByVal y As Integer, ByVal curreg As Integer, Optional ByVal histyp As Integer = -1, Optional ByVal hisdata As Integer = -1, Optional ByVal hisdata2 As Integer = -1, Optional ByVal neighbour As Neighbours = Nothing, Optional ByVal attacktype As Integer = -1, Optional ByVal infostring As String = "", Optional ByVal overruleownership As Integer = -1)

        'Adds a history step to the history of a hex
        'does it for all regimes except curreg/ that can see the hex
        'It stores supply provided, supplied, power points lost/destroyed
        'It also stores the attack direction if attacked.
        'It tries to detect the dominant SFtype if stack is seen and the dominant regime

        Dim regnr As Integer
        Dim recordstep As Integer
        Dim i As Integer

        For regnr = 0 To game.Data.RegimeCounter
            ' Fog of war off makes every regime except curreg an observer; otherwise a regime
            ' needs ReconPts above 0 on the hex.
            If regnr <> curreg AndAlso (game.Data.HexObj(x, y).ReconPts(regnr) > 0 Or game.Data.FOWOn = False) Then

                recordstep = 1

                ' For type 2 with hisdata 0, the step is skipped for any regime that cannot see
                ' the unit numbered hisdata2.
                If histyp = 2 AndAlso (hisdata = 0 And CanWeSeeUnit(hisdata2, regnr) < 1) Then

                    recordstep = 0

                End If
                If recordstep = 1 Then


                    'If its an attack, do attacks remain invisible until they take effect?

                    With game.Data.RegimeObj(regnr)
                        .HistoryStepCounter += 1
                        ' The array grows by exactly one slot per recorded step; ClearHistory sets
                        ' the counter back to -1 and shrinks the array.
                        ReDim Preserve .HistoryStep(.HistoryStepCounter)
                        .HistoryStep(.HistoryStepCounter) = New HistoryStepClass(0)
                        With .HistoryStep(.HistoryStepCounter)
                            .X = x
                            .Y = y
                            .InfoString = infostring

                            .Regime = curreg 'The regime making the change. e.g. the attacker, the newowner.
                            ' Ownership is taken from overruleownership when a value of 0 or more
                            ' is given, otherwise from the hex's current owner.
                            If (overruleownership > -1) Then
                                .Ownership = overruleownership
                            Else
                                .Ownership = game.Data.HexObj(x, y).Regime
                            End If

                            .Force = game.HandyFunctionsObj.GetForceForHex(x, y, regnr)

                            ' For an unowned hex with no override, ownership falls back to the
                            ' regime of the first unit in the stack, or -1 when the hex is empty.
                            If (overruleownership <= -1 AndAlso game.Data.HexObj(x, y).Regime = -1) Then
                                .Ownership = game.HandyFunctionsObj.GetRegimeForForceForHex(x, y)
                            End If

                            .SFType = game.HandyFunctionsObj.GetDominantSfTypeForHex(x, y, regnr)
                            .StepNr = game.Data.StepNr

                            ' When attacktype is 0 or more, neighbour must be supplied, because
                            ' its six data entries are copied without a Nothing check.
                            If attacktype > -1 Then
                                'store attack direction
                                For i = 0 To 5
                                    .AttackDirection(i) = neighbour.data(i)
                                Next

                                .AttackOtherType = attacktype
                            End If

                            ' Type 4 copies the fight results that EditObj collected during the
                            ' attack, so those His fields must be filled before this call.
                            If histyp = 4 Then 'Fair fight

                                .LossCounter = game.EditObj.HisLossCounter
                                .InfoString = infostring
                                ' The loss arrays are sized to LossCounter and copied element by
                                ' element, so the step keeps its own arrays separate from the
                                ' EditObj arrays.
                                If .LossCounter > -1 Then
                                    'The fair fight results came between starting and ending the attack, so all
                                    'the loss counters were put into EditObject, and must be copied to the HistoryStep.

                                    ReDim .LossAttacker(.LossCounter)
                                    ReDim .LossSFType(.LossCounter)
                                    ReDim .LossDEAD(.LossCounter)
                                    ReDim .LossOK(.LossCounter)
                                    .LossRegimeWin = game.EditObj.HisRegimeWon
                                    .LossAttReg = game.EditObj.HisLossAttReg
                                    .LossDefReg = game.EditObj.HisLossDefReg

                                    For i = 0 To .LossCounter
                                        .LossAttacker(i) = game.EditObj.HisLossAttacker(i)
                                        .LossDEAD(i) = game.EditObj.HisLossDEAD(i)
                                        .LossOK(i) = game.EditObj.HisLossOK(i)
                                        .LossSFType(i) = game.EditObj.HisLossSFType(i)
                                    Next

                                End If
                            Else
                                ' Every other history type stores no losses, marked by a counter
                                ' of -1.
                                .LossCounter = -1
                            End If

                        End With

                    End With

                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' regnr arrives as Object and is converted with CInt at each use, so it must hold a value that
    ''' converts to a valid regime index.
    ''' </summary>
    Sub ClearHistory(ByVal regnr As Object)
        'clears the history of a regime

        Dim i As Integer
        Dim x, y As Integer
        Dim unr As Integer

        ' Only shrinks the array when steps exist; HistoryAddHex can then grow it again from index
        ' 0.
        If game.Data.RegimeObj(CInt(regnr)).HistoryStepCounter > -1 Then
            game.Data.RegimeObj(CInt(regnr)).HistoryStepCounter = -1
            ReDim game.Data.RegimeObj(CInt(regnr)).HistoryStep(0)
        End If


        ' Rebuilds a full-map snapshot for this regime: owner, visible force and dominant SF type
        ' of each hex, all taken before any new history is added.
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                If x = 0 And y = 11 Then
                    i = 1
                End If
                ' Hexes the regime currently sees get live values; unseen hexes get placeholders
                ' further down.
                If game.Data.HexObj(x, y).SeeNow(CInt(regnr)) = 1 Then

                    ' if its seen by the history-collecting regime:'set rest of the history entries
                    If game.Data.HexObj(x, y).Regime = -1 Then
                        'it is a stack
                        game.Data.RegimeObj(CInt(regnr)).HistoryOwner(x, y) = GetRegimeForForceForHex(x, y)
                    Else
                        'it is a own hex
                        game.Data.RegimeObj(CInt(regnr)).HistoryOwner(x, y) = game.Data.HexObj(x, y).Regime
                    End If

                    ' A force of -1 means the hex has no units the regime can see, so no dominant
                    ' SF type is looked up for it.
                    game.Data.RegimeObj(CInt(regnr)).HistoryForce(x, y) = game.HandyFunctionsObj.GetForceForHex(x, y, CInt(regnr))
                    If game.Data.RegimeObj(CInt(regnr)).HistoryForce(x, y) > -1 Then
                        game.Data.RegimeObj(CInt(regnr)).HistoryOwner(x, y) = game.HandyFunctionsObj.GetRegimeForForceForHex(x, y)
                        game.Data.RegimeObj(CInt(regnr)).HistorySFType(x, y) = game.HandyFunctionsObj.GetDominantSfTypeForHex(x, y, CInt(regnr))
                    Else
                        'no power
                        game.Data.RegimeObj(CInt(regnr)).HistorySFType(x, y) = -1
                    End If

                Else
                    'hex ins not seen
                    If game.Data.ShrowdOn Then
                        'hex is unknown

                        game.Data.RegimeObj(CInt(regnr)).HistoryOwner(x, y) = -2
                        ' Owner -2 marks a hex as wholly unknown under shroud, which is set apart
                        ' from -1 (unowned).
                        game.Data.RegimeObj(CInt(regnr)).HistoryForce(x, y) = -1
                        game.Data.RegimeObj(CInt(regnr)).HistorySFType(x, y) = -1
                    Else
                        'hex is known but not anything that happened to it
                        game.Data.RegimeObj(CInt(regnr)).HistoryOwner(x, y) = game.Data.HexObj(x, y).Regime
                        ' Without shroud the real owner stays visible, but force and SF type are
                        ' hidden as -1.
                        game.Data.RegimeObj(CInt(regnr)).HistoryForce(x, y) = -1
                        game.Data.RegimeObj(CInt(regnr)).HistorySFType(x, y) = -1
                    End If

                End If

                ' These per-hex kill and loss tallies for the regime are zeroed on every hex, seen
                ' or not.
                game.Data.HexObj(x, y).SupplyKilled(CInt(regnr)) = 0
                game.Data.HexObj(x, y).PowerPointsKilled(CInt(regnr)) = 0

                game.Data.HexObj(x, y).SupplyLost(CInt(regnr)) = 0
                game.Data.HexObj(x, y).PowerPointsLost(CInt(regnr)) = 0


            Next
        Next

        ' Indexes run over SF types, not units; only column 0 of the SLoss and SKills tables is
        ' cleared.
        For unr = 0 To game.Data.SFTypeCounter
            game.Data.RegimeObj(CInt(regnr)).SASKilled(unr) = 0
            game.Data.RegimeObj(CInt(regnr)).SLoss(unr, 0) = 0
            game.Data.RegimeObj(CInt(regnr)).SKills(unr, 0) = 0

        Next
        game.Data.RegimeObj(CInt(regnr)).SASSupplyKilled = 0

        ' Empties the message lists together so the three arrays stay the same length with
        ' MessCounter reset to -1.
        If game.Data.RegimeObj(CInt(regnr)).MessCounter > -1 Then
            game.Data.RegimeObj(CInt(regnr)).MessCounter = -1
            ReDim game.Data.RegimeObj(CInt(regnr)).MessString(0)
            ReDim game.Data.RegimeObj(CInt(regnr)).MessFrontPic(0)
            ReDim game.Data.RegimeObj(CInt(regnr)).MessBackPic(0)
        End If

        ' now an aircap thing
        For unr = 0 To game.Data.UnitCounter
            ' Selects units by game.Data.Turn rather than by regnr, so it resets supply figures
            ' and the free-combat position for the regime whose turn it is.
            If game.Data.UnitObj(unr).Regime = game.Data.Turn Then
                game.Data.UnitObj(unr).FreeCombatX = -1
                game.Data.UnitObj(unr).FreeCombatY = -1
                game.Data.UnitObj(unr).SupplyIn = 0
                game.Data.UnitObj(unr).SupplyOut = 0
                game.Data.UnitObj(unr).SupplyReq = 0
                game.Data.UnitObj(unr).SupplyLost = 0
            End If

        Next

        ' Drops the cached hex bitmap of every landscape type, so each one has to be rebuilt
        ' before it is next used.
        For i = 0 To game.Data.LandscapeTypeCounter
            game.Data.LandscapeTypeObj(i).TempHexBitmap = Nothing
        Next

    End Sub

    ''' <summary>
    ''' Returns -1 for an empty hex or one with no units visible to regnr; otherwise the sum of
    ''' GetPower over the visible units.
    ''' </summary>
    Function GetForceForHex(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer) As Integer
        Dim i As Integer
        Dim unr As Integer
        Dim ttlpower As Integer = -1
        Dim ttl As Integer
        Dim abspow As Integer
        Dim hidcount As Integer

        'Gets the total force in a stack in absolute terms

        If game.Data.HexObj(x, y).UnitCounter < 0 Then
            ' Empty stacks return -1 at once, which callers such as ClearHistory read as having no
            ' visible force.
            Return -1
        End If

        ' ttlpower stays at -1 until the first visible unit switches it to 0, so a stack of hidden
        ' units reports the same as an empty hex.
        For i = 0 To game.Data.HexObj(x, y).UnitCounter
            unr = game.Data.HexObj(x, y).UnitList(i)

            If (game.HandyFunctionsObj.CanWeSeeUnit(unr, regnr) > 0) Then
                If ttlpower = -1 Then
                    ttlpower = 0
                End If

                ' A negative power for a visible unit is counted in hidcount and still added to
                ' the total.
                abspow = game.HandyFunctionsObj.GetPower(unr, regnr, True, False, True, -1)
                If abspow < 0 Then
                    hidcount = hidcount + 1
                End If

                ttlpower = ttlpower + abspow

            End If
        Next

        ' Example: visible powers -5 and 3 sum to -2 with hidcount 1, so -9999 is returned; a
        ' positive sum is kept even if some units were negative.
        If hidcount > 0 And ttlpower < 0 Then
            'if there are units seen, but the sum is negative, then use -9999 for the total power
            'this is used to make a diff between stacks containing only negative powers and empty stacks. 
            ttlpower = -9999
        End If

        Return ttlpower

    End Function

    ''' <summary>
    ''' Takes the owner of the stack to be the regime of UnitList(0) alone, and does not check
    ''' visibility or any other unit.
    ''' </summary>
    Function GetRegimeForForceForHex(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim unr As Integer
        Dim regnr As Integer

        If game.Data.HexObj(x, y).UnitCounter < 0 Then
            Return -1
        End If

        unr = game.Data.HexObj(x, y).UnitList(0)
        regnr = game.Data.UnitObj(unr).Regime

        Return regnr
    End Function

    ''' <summary>
    ''' Works in two passes: first it picks the SymbolGroup with the highest weighted quantity,
    ''' then, within that group, the SF type with the highest weighted quantity.
    ''' </summary>
    Function GetDominantSfTypeForHex(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer) As Integer
        'Gets the dominant sftype in a stack
        'for testing only so far
        Dim i As Integer
        Dim j As Integer
        Dim dominantsy As Integer = -1
        Dim dominantunit As Integer = -1
        Dim dominantunitcount As Integer = 0
        Dim sfnr As Integer
        Dim newunitcount As Integer
        Dim unr As Integer
        Dim dominantSFcount As Integer = 0
        ' Sized to at least 101 slots because the first pass indexes it by SymbolGroup and the
        ' second by SF type.
        Dim sfcount(Math.Max(game.Data.SFTypeCounter, 100)) As Integer
        Dim sftype As Integer
        Dim rank, weight As Integer
        Dim coor As New Coordinate
        Dim size As New SizeF

        ' An empty hex returns -1 before any counting.
        If game.Data.HexObj(x, y).UnitCounter < 0 Then
            Return -1
        End If

        For i = 0 To game.Data.HexObj(x, y).UnitCounter
            unr = game.Data.HexObj(x, y).UnitList(i)

            If game.Data.UnitObj(unr).SFCount > -1 Then
                If game.HandyFunctionsObj.CanWeSeeUnit(unr, regnr) > 0 Then
                    coor = GetReconMinusHide(unr, regnr)
                    ' The first pass also needs GetReconMinusHide to give an x above 1, so units
                    ' seen only weakly do not affect which group wins.
                    If coor.x > 1 Then
                        For j = 0 To game.Data.UnitObj(unr).SFCount
                            sfnr = game.Data.UnitObj(unr).SFList(j)
                            sftype = game.Data.SFObj(sfnr).Type
                            newunitcount = game.Data.SFObj(sfnr).Qty
                            If sftype > -1 Then
                                rank = game.Data.SFTypeObj(sftype).SymbolGroup
                                weight = game.Data.SFTypeObj(sftype).SymbolWeight
                                If (rank > -1) Then
                                    ' Weighted count: SymbolWeight times Qty, e.g. 10 infantry of
                                    ' weight 1 give 10 while 4 tanks of weight 3 give 12, so the
                                    ' tank group wins.
                                    sfcount(rank) += (weight * newunitcount)
                                    ' A strict greater-than keeps the first group to reach a total
                                    ' on ties.
                                    If (sfcount(rank) > dominantunitcount) Then
                                        dominantunitcount = sfcount(rank)
                                        dominantunit = rank
                                    End If

                                End If
                            End If

                        Next
                    End If
                End If
            End If
        Next
        If (dominantunit > -1) Then
            dominantsy = dominantunit
            dominantunit = -1
            dominantunitcount = 0

            ' The counters are cleared up to SFTypeCounter before they are reused per SF type in
            ' the second pass.
            For j = 0 To game.Data.SFTypeCounter
                sfcount(j) = 0
            Next
            'now find the most common unittype for this stack
            For i = 0 To game.Data.HexObj(x, y).UnitCounter
                ' The second pass checks only CanWeSeeUnit, not the recon margin used in the first
                ' pass.
                unr = game.Data.HexObj(x, y).UnitList(i)
                If game.HandyFunctionsObj.CanWeSeeUnit(unr, regnr) > 0 Then
                    If (game.Data.UnitObj(unr).SFCount > -1) Then

                        For j = 0 To game.Data.UnitObj(unr).SFCount
                            sfnr = game.Data.UnitObj(unr).SFList(j)

                            sftype = game.Data.SFObj(sfnr).Type
                            newunitcount = game.Data.SFObj(sfnr).Qty
                            rank = game.Data.SFTypeObj(sftype).SymbolGroup
                            weight = game.Data.SFTypeObj(sftype).SymbolWeight
                            ' Only SF types in the winning group are counted, so the result always
                            ' belongs to that group.
                            If (rank = dominantsy) Then

                                sfcount(sftype) += (weight * newunitcount)
                                If (sfcount(sftype) > dominantunitcount) Then
                                    dominantunitcount = sfcount(sftype)
                                    dominantunit = sftype
                                End If
                            End If
                        Next
                    End If
                End If
            Next


            ' Returns the SF type index, or -1 when no SF type in the group was counted.
            If (dominantunit > -1) Then
                Return dominantunit
            Else
                Return -1
            End If
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Rebuilds the unit's capacity totals from scratch and copies them into the Start fields, so
    ''' earlier use within the turn is discarded.
    ''' </summary>
    Sub SetCapForUnit(ByVal unr As Integer)
        'this sub sets the cap for one unit
        Dim i, sfnr, sftype As Integer
        Dim LandCap, NavyCap, AirCap As Integer

        'add all cap values of the unit
        game.Data.UnitObj(unr).LandCap = 0
        ' All three totals are zeroed before summing, so calling this twice gives the same result.
        game.Data.UnitObj(unr).AirCap = 0
        game.Data.UnitObj(unr).NavyCap = 0
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                Dim U = game.Data.SFObj(sfnr).Qty
                sftype = game.Data.SFObj(sfnr).Type

                Dim theater As Integer = game.Data.SFTypeObj(sftype).Theater

                ' Capacity scales with quantity and readiness, e.g. Cap 5, Qty 4, Rdn 75 gives
                ' CInt(20 * 0.75) = 15.
                LandCap = game.Data.SFTypeObj(sftype).Cap * U
                LandCap = CInt(LandCap * (game.Data.SFObj(sfnr).Rdn / 100))

                ' The RailCap field feeds the unit's AirCap here, likewise scaled by readiness.
                AirCap = game.Data.SFTypeObj(sftype).RailCap * U
                AirCap = CInt(AirCap * (game.Data.SFObj(sfnr).Rdn / 100))

                ' Land SFs add to LandCap and AirCap, sea SFs add their Cap-based value to NavyCap
                ' only, and air SFs add nothing.
                If theater = 0 Then
                    'land
                    game.Data.UnitObj(unr).LandCap += LandCap
                    game.Data.UnitObj(unr).AirCap += AirCap
                ElseIf theater = 1 Then
                    'sea
                    game.Data.UnitObj(unr).NavyCap += LandCap
                ElseIf theater = 2 Then
                    'air
                End If
            Next
        End If

        ' The Start fields hold the full capacity at this moment, which use during the turn can be
        ' measured against.
        game.Data.UnitObj(unr).LandStart = game.Data.UnitObj(unr).LandCap
        game.Data.UnitObj(unr).NavyStart = game.Data.UnitObj(unr).NavyCap
        game.Data.UnitObj(unr).AirStart = game.Data.UnitObj(unr).AirCap
    End Sub

    ''' <summary>
    ''' Returns 0 for units off the map or standing on sea without being an HQ; otherwise it adds up
    ''' each SF's base need and adjusts the sum for current stock and the unit's percentage.
    ''' </summary>
    Function UnitSupplyNeed(ByVal unr As Integer, ByVal deductcurrent As Boolean) As Integer
        'Gets the supply need of a unit for normal functioning.
        'The armies report is based on this estimate.
        'unless deductcurrent, current supply is not deducted.

        Dim i As Integer
        Dim u As Integer

        Dim ss As Integer = 0
        Dim sfnr, U0, sftype, baseneed, basecarryneed, hqneed, totneed, totsar As Integer

        ' X of -1 marks a unit not on the map, which is checked before HexObj is indexed with its
        ' position.
        If game.Data.UnitObj(unr).X = -1 Then
            Return 0
        End If

        'if the unit stands alone in the sea or a ocean, then it need no supply at all.
        If (game.Data.LandscapeTypeObj(game.Data.HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType).IsSea = True AndAlso game.Data.UnitObj(unr).IsHQ = False) Then
            Return 0
        End If

        If game.Data.UnitObj(unr).SFCount > -1 Then

            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                sftype = game.Data.SFObj(sfnr).Type
                U0 = game.Data.SFObj(sfnr).Qty
                ' totsar adds up the unit's carrying capacity, which the deductcurrent step uses
                ' to cap how much supply it can hold.
                totsar = game.Data.SFTypeObj(sftype).SupplyCarry * U0

                'Nonarmybase: 100% need not supplied.
                'Armybase cannot carry its own supply need

                baseneed = game.Data.SFTypeObj(sftype).BasicSupplyNeed * 1.5 * U0 'see also 'UnitSupplyneed'
                ' Half the basic need per Qty, e.g. 10 / 2 * 3 = 15; its value from the last SF
                ' handled in the loop is what the percentage step below uses.
                basecarryneed = CInt(game.Data.SFTypeObj(sftype).BasicSupplyNeed / 2 * U0)

                'a sea unit needs its carrying capacity in a port and nothing elsewhere
                If game.Data.SFTypeObj(sftype).Theater = 1 Then
                    ' Sea SFs need their full carrying capacity only on a hex with a port
                    ' location; on any other hex they need 0.
                    If game.Data.UnitObj(unr).X > -1 And game.Data.UnitObj(unr).Y > -1 Then
                        If game.Data.HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).Location > -1 Then
                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).Location).Type).IsPort = True Then
                                baseneed = CInt(game.Data.SFTypeObj(sftype).SupplyCarry * U0)
                            Else
                                baseneed = 0
                            End If
                        Else
                            baseneed = 0
                        End If
                    Else
                        baseneed = 0
                    End If
                End If

                ' u adds up the base need and ss the carrying capacity over all SFs.
                u += baseneed
                ss += totsar

            Next

            ' Works out what the unit would hold (need minus use plus current Supply) and cuts the
            ' need by any excess over carrying capacity, e.g. 100 - 30 + 50 = 120 against capacity
            ' 80 lowers u by 40 to 60.
            If deductcurrent = True Then
                Dim currentonboard As Integer = u
                currentonboard -= UnitSupplyUse(unr, False, -1)
                currentonboard += game.Data.UnitObj(unr).Supply
                If currentonboard > ss Then
                    u -= (currentonboard - ss)
                End If
            End If


            ' The deduction can drive u below zero, so it is clamped at 0.
            If 0 > u Then
                u = 0
            End If

            ' Example with SOSupReqPercent 50 and u 40: basecarryneed 10 gives (10 + 30) * 0.5 =
            ' 20, while basecarryneed 50 leaves u at 40.
            If basecarryneed > 0 Then
                If basecarryneed < u Then
                    ' This works out to u times SOSupReqPercent. When basecarryneed is u or more,
                    ' the percentage is not applied at all.
                    u = CInt((basecarryneed + Int(u - basecarryneed)) * (game.Data.UnitObj(unr).SOSupReqPercent / 100))
                Else
                    u = Int(u)
                End If
            Else
                ' With no carry need the percentage is applied and the result truncated.
                u = CInt(Int(u * (game.Data.UnitObj(unr).SOSupReqPercent / 100)))
            End If
        End If

        Return u
    End Function

    ''' <summary>
    ''' Returns the supply consumed this turn, which grows as readiness falls; with includepas it
    ''' adds a RuleVar(45) multiple of each passenger's own use.
    ''' </summary>
    Function UnitSupplyUse(ByVal unr As Integer, Optional ByVal includepas As Boolean = False, Optional ByVal onlytheater As Integer = -1) As Integer
        'Gets the supply that is actually used in suppyling a unit.

        Dim i As Integer
        Dim prodcost1 As Single
        Dim total As Integer = 0
        Dim currentprodcost As Integer
        Dim sfnr, U, sftype, redper, pasunr As Integer

        ' A unit with SFCount -1 uses nothing from its own SFs, but can still add passenger use
        ' below.
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                sftype = game.Data.SFObj(sfnr).Type
                U = game.Data.SFObj(sfnr).Qty
                redper = game.Data.SFObj(sfnr).Rdn

                ' Same readiness formula as SFSupplyUse: 0.5 at full readiness, rising to 1.0 at
                ' 90 and 2.0 at 0.
                prodcost1 = 0.5

                ' onlytheater of -1 counts every SF; any other value counts only SFs whose type
                ' has that theater.
                If onlytheater = -1 Or onlytheater = game.Data.SFTypeObj(sftype).Theater Then

                    ' Between 90 and 99 the factor rises by 0.05 for each point lost, e.g. Rdn 95
                    ' adds 0.25.
                    If redper > 89 And redper < 100 Then
                        prodcost1 += (((100 - redper) / 10) * 0.5)
                    ElseIf redper < 90 Then
                        prodcost1 += 0.5
                    End If

                    ' Below 90 the factor adds a further share that grows linearly, e.g. Rdn 60
                    ' adds 30 / 90 = 0.33 on top of the extra 0.5.
                    If redper < 90 Then
                        prodcost1 += (((90 - redper) / 90) * 1.0) 'see also 'UnitSUpplyneed'
                    End If


                    ' Example: BasicSupplyNeed 10, Qty 4, Rdn 95 gives CInt(10 * 4 * 0.75) = 30.
                    currentprodcost = CInt(game.Data.SFTypeObj(sftype).BasicSupplyNeed * U * prodcost1)
                    total += currentprodcost

                End If
            Next
        End If

        If includepas = True Then

            If game.Data.UnitObj(unr).PassengerCounter > -1 Then
                For i = 0 To game.Data.UnitObj(unr).PassengerCounter
                    pasunr = game.Data.UnitObj(unr).PassengerList(i)
                    ' Passengers are called with includepas False and no theater filter, so only
                    ' one level of passengers is counted and onlytheater does not apply to them.
                    total += UnitSupplyUse(pasunr, False, -1) * game.Data.RuleVar(45)
                Next
            End If
        End If

        Return total
    End Function

    ''' <summary>
    ''' Applies the readiness factor of UnitSupplyUse to a single SF, without theater filtering or
    ''' passengers.
    ''' </summary>
    Function SFSupplyUse(ByVal sfnr As Integer) As Integer
        'gets the supply need for one SF.

        Dim prodcost1 As Single
        Dim total As Integer = 0
        Dim currentprodcost As Integer
        Dim sftype, U, redper As Integer

        sftype = game.Data.SFObj(sfnr).Type
        U = game.Data.SFObj(sfnr).Qty
        redper = game.Data.SFObj(sfnr).Rdn

        ' Factor 0.5 at Rdn 100 or above, 0.5 + (100 - Rdn) * 0.05 between 90 and 99, and 1.0 +
        ' (90 - Rdn) / 90 below 90.
        prodcost1 = 0.5

        If redper > 89 And redper < 100 Then
            prodcost1 += (((100 - redper) / 10) * 0.5)
        ElseIf redper < 90 Then
            prodcost1 += 0.5
        End If

        If redper < 90 Then
            prodcost1 += (((90 - redper) / 90) * 1.0) 'see also UnitSUpplyneed
        End If


        ' Example: BasicSupplyNeed 8, Qty 3, Rdn 60 gives factor 1.333 and CInt(24 * 1.333) = 32.
        currentprodcost = CInt(game.Data.SFTypeObj(sftype).BasicSupplyNeed * U * prodcost1)
        total += currentprodcost

        Return total
    End Function
    ''' <summary>
    ''' Sums SupplyCarry times Qty over the unit's SFs, optionally limited to one theater; a unit
    ''' with no SFs stores 0.
    ''' </summary>
    Function UnitSupplyStore(ByVal unr As Integer, Optional ByVal theater As Integer = -1) As Integer
        'gets the supply that can be stored in a unit
        Dim i, sfnr, U, sftype As Integer
        Dim total As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                sftype = game.Data.SFObj(sfnr).Type


                ' Theater -1 includes every SF, matching the filter used in UnitSupplyUse.
                If theater = -1 Or theater = game.Data.SFTypeObj(sftype).Theater Then
                    'only units in the requested theater
                    U = game.Data.SFObj(sfnr).Qty
                    total += CInt(game.Data.SFTypeObj(sftype).SupplyCarry * U)
                End If
            Next
        End If

        Return total

    End Function

    Function RandomizeForUnit(ByVal unr As Integer, ByVal i As Integer)
        ' INstead of using a constant seed, it uses the unit position and game round to get reproducable random values.
        Rnd(-1)
        ' Calling Rnd with a negative argument before Randomize with the same seed makes the
        ' following Rnd sequence repeat, so the same position, round and i always give the same
        ' values, e.g. X 4, Y 7, round 3, i 0 seeds 24.
        Randomize(game.Data.UnitObj(unr).X + game.Data.UnitObj(unr).Y + game.Data.Round + i + 10)
    End Function

End Class
