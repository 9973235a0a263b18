''' <summary>
''' The order bar of the play screen (refresh code 44). With no order running it offers the orders
''' of EditObj.UnitSelected when that unit belongs to the regime whose turn it is, each button
''' enabled by the game's own check. Orders that need a target set EditObj.OrderType and wait for
''' a map click; the bar then shows the order, an Execute button enabled when the selected hex
''' (or unit) is a valid target, and Cancel. Move is executed by the map click itself.
''' OrderType 3 loads the picked unit, 4 makes the picked HQ the unit's HQ and 20 unloads a
''' passenger into the picked hex.
''' </summary>
Public Class OrderWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Sub-part ids of the order buttons, kept parallel to ButOrder by index from 0 to ButCount;
    ''' DoRefresh sets ButCount to -1 and each AddButton grows both arrays by one.
    ''' </summary>
    Dim ButId() As Integer
    ''' <summary>
    ''' Order type each button starts, or -1 for a button added disabled, so HandleMouseClick starts
    ''' nothing when it is clicked.
    ''' </summary>
    Dim ButOrder() As Integer
    Dim ButCount As Integer
    ''' <summary>
    ''' Reset to 0 by every DoRefresh and set only when the order-mode bar adds the Execute and
    ''' Cancel buttons; HandleMouseClick checks these two ids before the order buttons.
    ''' </summary>
    Dim ExecuteId As Integer
    Dim CancelId As Integer
    ''' <summary>
    ''' Left edge for the next order button: DoRefresh starts it at 5 and AddButton moves it 64 on
    ''' (a 62-wide button plus a 2-pixel gap), so the third button starts at 5 + 2 * 64 = 133.
    ''' </summary>
    Dim NextX As Integer

    Public Sub New(ByRef tGame As GameClass)
        ' The bar spans the screen width and is 40 pixels high; DoRefresh builds its contents at
        ' once from the current order state.
        MyBase.New(tGame, tGame.ScreenWidth, 40, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
        DoRefresh()
    End Sub

    ''' <summary>
    ''' Appends one 62 by 35 button at NextX; the button part gets Not enabled, and a disabled
    ''' button also gets order -1 so that a click on it is ignored.
    ''' </summary>
    Private Sub AddButton(ByVal caption As String, ByVal order As Integer, ByVal enabled As Boolean, ByVal descript As String)
        ButCount += 1
        ' Because ButCount starts at -1, the first call sizes both arrays to a single element at
        ' index 0; Preserve keeps the buttons added earlier in this refresh.
        ReDim Preserve ButId(ButCount)
        ReDim Preserve ButOrder(ButCount)
        ButId(ButCount) = AddSubPart(New TextButtonPartClass(caption, 62, descript, OwnBitmap, NextX, 3, Not enabled), NextX, 3, 62, 35, 1)
        ButOrder(ButCount) = order
        If Not enabled Then ButOrder(ButCount) = -1
        NextX += 64
    End Sub

    ''' <summary>True when the hex holds a unit the regime to move sees and is at war with, as the move prediction marks attack targets.</summary>
    Private Function Enemy(ByVal x As Integer, ByVal y As Integer) As Boolean
        ' The regime whose turn it is acts as the viewer, so only enemies that regime can see
        ' count.
        Return game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x, y, game.Data.Turn, False, False, True)
    End Function

    ''' <summary>True when unit u may make attack order ot on hex c, which holds an enemy.</summary>
    Private Function CanTarget(ByVal u As Integer, ByVal ot As Integer, ByVal c As Coordinate) As Boolean
        ' Hex arrays run from 0 to MapWidth and MapHeight inclusive, so those maxima are valid and
        ' only values past them or below 0 are refused.
        If c.x < 0 Or c.y < 0 Or c.x > game.Data.MapWidth Or c.y > game.Data.MapHeight Then Return False
        ' Every order handled here, the amphibious one included, needs a visible enemy in the hex
        ' before the order-specific check runs.
        If Not Enemy(c.x, c.y) Then Return False
        With game.HandyFunctionsObj
            Select Case ot
                Case 2 : Return .CanDoLandAttack(u, c)
                Case 12 : Return .CanDoSeaAttack(u, c)
                Case 11 : Return .CanDoArtAttack(u, c)
                Case 13 : Return .CanDoSeaArtAttack(u, c)
                Case 14, 15 : Return .CanDoAirStrike(u, c)
                Case 21
                    ' Amphibious attack: the carrier must hold at least one passenger, and the
                    ' target must be exactly one hex away and not sea, so the passengers can land
                    ' there.
                    Return game.Data.UnitObj(u).PassengerCounter > -1 AndAlso .Distance(c.x, c.y, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y) = 1 AndAlso Not game.Data.LandscapeTypeObj(game.Data.HexObj(c.x, c.y).LandscapeType).IsSea
            End Select
        End With
        ' Any other order type, such as Move or Load, is never an attack target.
        Return False
    End Function

    ''' <summary>True when some hex on the map is a target for attack order ot of unit u.</summary>
    Private Function AnyTarget(ByVal u As Integer, ByVal ot As Integer) As Boolean
        ' Scans the whole map and stops at the first hit; DoRefresh calls this for five order
        ' types, so one refresh of the bar may scan the map up to five times.
        Dim c As New Coordinate
        Dim x, y As Integer
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                ' Empty hexes are skipped, since CanTarget refuses any hex without a visible enemy
                ' unit.
                If game.Data.HexObj(x, y).UnitCounter > -1 Then
                    c.x = x
                    c.y = y
                    If CanTarget(u, ot, c) Then Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>The paratroop unit sharing the carrier's hex, or -1.</summary>
    Private Function ParaUnit(ByVal u As Integer) As Integer
        ' Returns the first match in the hex's unit list order; DoRefresh uses it to enable
        ' Paradrop and StartOrder stores it as OrderTarget, so both see the same unit.
        Dim i, p As Integer
        With game.Data.HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y)
            For i = 0 To .UnitCounter
                p = .UnitList(i)
                If p <> u AndAlso game.Data.UnitObj(p).Regime = game.Data.Turn AndAlso game.HandyFunctionsObj.HasUnitOnlyParaLandSF(p) Then Return p
            Next
        End With
        Return -1
    End Function

    ''' <summary>
    ''' True when some other unit could become u's HQ; it enables the Set HQ button, and CanExecute
    ''' checks the HQ actually picked again.
    ''' </summary>
    Private Function AnyHQFor(ByVal u As Integer) As Boolean
        Dim i As Integer
        For i = 0 To game.Data.UnitCounter
            ' Skips u itself, units that are not HQs, units off the map (X = -1) and the HQ u
            ' already has, so the button lights up only when a different HQ is possible.
            If i <> u AndAlso game.Data.UnitObj(i).IsHQ AndAlso game.Data.UnitObj(i).X > -1 AndAlso game.Data.UnitObj(u).HQ <> i Then
                If game.HandyFunctionsObj.CanUnitBecomeHQfor(i, u) Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>True when the selected hex or unit completes the running order.</summary>
    Private Function CanExecute() As Boolean
        ' Reads the map selection (SelectX, SelectY) for hex targets and EditObj.UnitSelected for
        ' unit targets; DoRefresh calls it to enable Execute and HandleMouseClick calls it again
        ' on the click.
        Dim c As New Coordinate
        Dim ot As Integer = game.EditObj.OrderType
        Dim ou As Integer = game.EditObj.OrderUnit
        Dim us As Integer = game.EditObj.UnitSelected
        c.x = game.SelectX
        c.y = game.SelectY
        c.onmap = True
        ' An off-map or missing selection refuses every order, including Load and Set HQ, which
        ' look at the selected unit rather than the hex.
        If c.x < 0 Or c.y < 0 Or c.x > game.Data.MapWidth Or c.y > game.Data.MapHeight Then Return False
        Select Case ot
            Case 2, 11, 12, 13, 14, 15, 21
                Return CanTarget(ou, ot, c)
            Case 19, 33
                ' StartOrder ran a move prediction for these orders; a hex the prediction left
                ' below 9999 counts as reachable, and the unit's own hex is never a target.
                Return game.EditObj.TempValue(c.x, c.y) < 9999 And Not (c.x = game.Data.UnitObj(ou).X And c.y = game.Data.UnitObj(ou).Y)
            Case 35, 36
                ' For these orders StartOrder's highlight call filled TempValue; only hexes it set
                ' to 0 are valid.
                Return game.EditObj.TempValue(c.x, c.y) = 0
            Case 3
                ' Load needs a selected unit other than the carrier that belongs to the turn
                ' regime, is not an HQ, has no air or naval SF, and shares the carrier's hex
                ' (distance 0) or is adjacent (distance 1).
                If us < 0 Or us = ou Then Return False
                If game.Data.UnitObj(us).Regime <> game.Data.Turn Or game.Data.UnitObj(us).IsHQ Then Return False
                If game.HandyFunctionsObj.HasUnitAirSF(us, False, False, False) Or game.HandyFunctionsObj.HasUnitNavySF(us) Then Return False
                Return game.HandyFunctionsObj.Distance(game.Data.UnitObj(us).X, game.Data.UnitObj(us).Y, game.Data.UnitObj(ou).X, game.Data.UnitObj(ou).Y) <= 1
            Case 4
                If us < 0 Or us = ou Then Return False
                ' Set HQ: the picked unit must itself be an HQ and pass the game's check for
                ' becoming the HQ of the order unit.
                Return game.Data.UnitObj(us).IsHQ AndAlso game.HandyFunctionsObj.CanUnitBecomeHQfor(us, ou)
            Case 20
                ' Unload: the landing hex must hold no visible enemy, must not be sea, and must be
                ' the carrier's own hex or a neighbour.
                If Enemy(c.x, c.y) Or game.Data.LandscapeTypeObj(game.Data.HexObj(c.x, c.y).LandscapeType).IsSea Then Return False
                Return game.HandyFunctionsObj.Distance(c.x, c.y, game.Data.UnitObj(ou).X, game.Data.UnitObj(ou).Y) <= 1
        End Select
        Return False
    End Function

    Public Overrides Sub DoRefresh()
        Dim u As Integer = game.EditObj.UnitSelected
        Dim ot As Integer = game.EditObj.OrderType
        Dim s As String = ""
        Dim X, Y, loc As Integer

        ' Every refresh rebuilds the bar from scratch, so the button ids and counters are reset
        ' before any part is added.
        NewBackGroundAndClearAll(game.ScreenWidth, 40, -1)
        ButCount = -1
        ExecuteId = 0
        CancelId = 0
        NextX = 5
        ' In round 0 the bar stays empty.
        If game.Data.Round = 0 Then Exit Sub

        ' OrderType 0 means no order is running, and the order buttons are offered; a running
        ' order shows its prompt with Execute and Cancel instead.
        Select Case ot
            Case 0
                ' No selected unit, or an index past the last unit, leaves the bar empty; so does
                ' a unit of another regime or one not on the map.
                If u < 0 Or u > game.Data.UnitCounter Then Exit Sub
                If game.Data.UnitObj(u).Regime <> game.Data.Turn Or game.Data.UnitObj(u).X = -1 Then Exit Sub
                X = game.Data.UnitObj(u).X
                Y = game.Data.UnitObj(u).Y
                ' The hex's location index (-1 when there is none) decides Blow Loc. and Repair
                ' below.
                loc = game.Data.HexObj(X, Y).Location
                With game.HandyFunctionsObj
                    AddButton("Move", 1, .CanUnitMove(u), "Move the unit")
                    AddButton("Attack", 2, AnyTarget(u, 2), "Land attack on an adjacent enemy")
                    AddButton("Sea Att.", 12, AnyTarget(u, 12), "Sea attack")
                    AddButton("Artillery", 11, AnyTarget(u, 11), "Artillery bombardment")
                    AddButton("Sea Art.", 13, AnyTarget(u, 13), "Naval bombardment of a land hex")
                    ' Air Strike, Bomb and Recon are enabled by air SF alone; the target hex is
                    ' judged later through CanExecute.
                    AddButton("Air Strike", 14, .HasUnitAirSF(u, False, False, False), "Air strike")
                    AddButton("Bomb", 15, .HasUnitAirSF(u, False, False, False), "Bombing run")
                    AddButton("Amphib.", 21, AnyTarget(u, 21), "Amphibious attack with the passengers")
                    AddButton("Paradrop", 19, .HasUnitAirSF(u, False, False, False) AndAlso ParaUnit(u) > -1, "Drop the paratroopers in this hex")
                    AddButton("Recon", 33, .HasUnitAirSF(u, False, False, False), "Air reconnaissance")
                    ' Blow bridge needs a bridge the game allows blowing at the unit's hex and
                    ' blow points left for the unit.
                    AddButton("Blow Br.", 35, .CanWeBlowBridge(X, Y) And .GetBlowBridgePts(u) > 0, "Blow up a bridge")
                    AddButton("Road/Br.", 36, .CanUnitInfra(u), "Build a road or bridge")
                    AddButton("Load", 3, .CanUnitLoadaUnit(u), "Load a unit")
                    AddButton("Unload", 20, game.Data.UnitObj(u).PassengerCounter > -1, "Unload a passenger")
                    AddButton("Set HQ", 4, Not game.Data.UnitObj(u).IsHQ AndAlso AnyHQFor(u), "Pick an HQ for the unit")
                    ' Make HQ and Unmake HQ are the same order 45; only the caption follows the
                    ' unit's IsHQ.
                    If game.Data.UnitObj(u).IsHQ Then
                        AddButton("Unmake HQ", 45, True, "Turn the HQ into a combat unit")
                    Else
                        AddButton("Make HQ", 45, True, "Turn the unit into an HQ")
                    End If
                    AddButton("Disband", 46, True, "Disband the unit")
                    AddButton("Blow Loc.", 47, loc > -1 AndAlso .GetBlowBridgePts(u) > 0, "Damage the location in this hex")
                    ' Repair is offered when the location is below its type's full structural
                    ' points and the unit has EP left.
                    AddButton("Repair", 48, loc > -1 AndAlso game.Data.LocObj(loc).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(loc).Type).StructuralPts And .GetUnitEP(u) > 0, "Repair the location in this hex")
                End With
                ' Leaves before the order-mode part, so the bar shows either the order buttons or
                ' one running order, never both.
                Exit Sub
            Case 1 : s = "Move: click the hex to move to"
            Case 2 : s = "Land attack: click the target hex"
            Case 12 : s = "Sea attack: click the target hex"
            Case 11 : s = "Artillery: click the target hex"
            Case 13 : s = "Sea artillery: click the target hex"
            Case 14 : s = "Air strike: click the target hex"
            Case 15 : s = "Bombing run: click the target hex"
            Case 21 : s = "Amphibious attack: click the target hex"
            Case 19 : s = "Paradrop: click the drop hex"
            Case 33 : s = "Recon: click the hex to fly over"
            Case 35 : s = "Blow bridge: click the hex across the bridge"
            Case 36 : s = "Road/bridge: click the neighbouring hex"
            Case 3 : s = "Load: click the unit to load"
            Case 4 : s = "Set HQ: click the HQ"
            Case 20 : s = "Unload: click the hex to land in"
            ' Any other order type, such as 6 and 26 set from the bottom panel, leaves the bar
            ' empty.
            Case Else : Exit Sub
        End Select
        AddSubPart(New TextPartClass(s, New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel), 400, 35, False, -1, "", True, False), 5, 3, 400, 35, 0)
        ' Move gets no Execute button because the map click carries it out; its bar offers only
        ' Cancel.
        If ot <> 1 Then
            ' The button is drawn disabled when the current selection is no valid target; because
            ' the selection can change without a refresh, HandleMouseClick checks CanExecute
            ' again.
            ExecuteId = AddSubPart(New TextButtonPartClass("Execute", 100, "Carry out the order", OwnBitmap, 410, 3, Not CanExecute()), 410, 3, 100, 35, 1)
        End If
        CancelId = AddSubPart(New TextButtonPartClass("Cancel", 100, "Cancel the order", OwnBitmap, 515, 3), 515, 3, 100, 35, 1)
    End Sub

    ''' <summary>Ends the running order and clears what it left on the map.</summary>
    Private Sub EndOrder(ByVal r As WindowReturnClass)
        ' The order state is cleared first, then four refresh commands are queued on r; both
        ' Cancel and Execute end an order through here.
        game.EditObj.ClearOrder()
        r.AddCommand(4, 12)
        r.AddCommand(4, 18)
        r.AddCommand(4, 20)
        r.AddCommand(4, 29)
    End Sub

    ''' <summary>Starts order ot for unit u, or carries out an order that needs no target.</summary>
    Private Sub StartOrder(ByVal u As Integer, ByVal ot As Integer, ByVal r As WindowReturnClass)
        ' The unit's hex is read before anything changes; for targeted orders it becomes OrderX
        ' and OrderY.
        Dim X As Integer = game.Data.UnitObj(u).X
        Dim Y As Integer = game.Data.UnitObj(u).Y
        Dim res As OrderResult = Nothing
        Dim i As Integer
        Dim c As Coordinate
        ' Old feedback is cleared so that any message shown afterwards belongs to this order.
        game.EditObj.FeedBackString = ""
        Select Case ot
            Case 45
                res = game.ProcessingObj.DoMakeHQ(u)
            Case 46
                ' Disband returns no result, and the selection is set to -1 so the disbanded unit
                ' is no longer selected.
                game.ProcessingObj.DoDisbandUnit(u)
                game.EditObj.UnitSelected = -1
            Case 47
                res = game.ProcessingObj.BlowLocation(u, X, Y)
            Case 48
                res = game.ProcessingObj.RepairLocation(u, X, Y)
        End Select
        ' Orders 45 to 48 finish at once and all targeted orders are numbered below 45, so this
        ' test splits the two kinds; only a failed result with a non-empty message becomes
        ' feedback.
        If ot >= 45 Then
            If res IsNot Nothing AndAlso Not res.OK AndAlso Len(res.ErrorString) > 0 Then game.EditObj.FeedBackString = res.ErrorString
            EndOrder(r)
            Exit Sub
        End If

        ' Any earlier order is cleared before the new one is written, so left-over lists and
        ' targets do not carry over.
        game.EditObj.ClearOrder()
        game.EditObj.OrderType = ot
        game.EditObj.OrderUnit = u
        ' OrderX and OrderY keep the unit's starting hex; blow bridge and road building measure
        ' their facing from it, and the amphibious marking uses it after X and Y are reused.
        game.EditObj.OrderX = X
        game.EditObj.OrderY = Y
        Select Case ot
            Case 1
                ' Move prediction from the unit's hex; the move is then finished by the map click,
                ' not by Execute.
                game.HandyFunctionsObj.MakeMovePrediction(u, X, Y, True, False, False, False, False, 0, True, True)
            Case 2, 11, 12, 13, 14, 15
                ' The unit starts the attacker list that Execute hands to the combat.
                game.EditObj.TempUnitList.add(u)
            Case 21
                ' The passengers attack; the hexes next to the ship are tinted.
                For i = 0 To game.Data.UnitObj(u).PassengerCounter
                    game.EditObj.TempUnitList.add(game.Data.UnitObj(u).PassengerList(i))
                Next
                ' TempValue becomes a fresh map-sized array set to 9999 everywhere, then 0 on each
                ' on-map neighbour of the ship; CanExecute checks amphibious targets through
                ' CanTarget, so these values only mark the hexes.
                game.EditObj.TempValue = New Integer(game.Data.MapWidth, game.Data.MapHeight) {}
                ' X and Y are reused as loop counters here, which is why the neighbour loop reads
                ' OrderX and OrderY instead.
                For X = 0 To game.Data.MapWidth
                    For Y = 0 To game.Data.MapHeight
                        game.EditObj.TempValue(X, Y) = 9999
                    Next
                Next
                ' Up to six neighbours; ones with onmap False are skipped, so a ship at the map
                ' edge marks fewer hexes.
                For i = 1 To 6
                    c = game.HandyFunctionsObj.HexNeighbour(game.EditObj.OrderX, game.EditObj.OrderY, i)
                    If c.onmap Then game.EditObj.TempValue(c.x, c.y) = 0
                Next
            Case 19
                ' The paratroop unit is kept in OrderTarget for Execute, which drops it or sends
                ' it into combat.
                game.EditObj.OrderTarget = ParaUnit(u)
                game.HandyFunctionsObj.MakeMovePrediction(u, X, Y, False, False, True, True, False, 0, False, False)
            Case 33
                game.HandyFunctionsObj.MakeMovePrediction(u, X, Y, False, False, True, False, False, 0, False, False)
            Case 35
                game.HandyFunctionsObj.BlowBridgeHexHighlight(X, Y)
            Case 36
                game.HandyFunctionsObj.InfraHexHighlight(X, Y, u)
            Case 20
                ' Unload always takes the first passenger; the Unload button is enabled only when
                ' PassengerCounter > -1, so index 0 exists.
                game.EditObj.OrderTarget = game.Data.UnitObj(u).PassengerList(0)
        End Select
        ' Unlike EndOrder, only two refresh commands are queued while an order waits for its
        ' target.
        r.AddCommand(4, 12)
        r.AddCommand(4, 29)
    End Sub

    ''' <summary>Carries out the running order on the selected hex or unit.</summary>
    Private Sub Execute(ByVal r As WindowReturnClass)
        ' The order type, order unit and map selection are read once; every branch ends in
        ' feedback and EndOrder, except a combat that starts successfully.
        Dim ot As Integer = game.EditObj.OrderType
        Dim ou As Integer = game.EditObj.OrderUnit
        Dim res As OrderResult = Nothing
        Dim target As New Coordinate
        target.x = game.SelectX
        target.y = game.SelectY
        target.onmap = True
        Select Case ot
            Case 2, 11, 12, 13, 14, 15, 21, 33, 19
                ' StartOrder did not put the unit on the attacker list for recon, so the order
                ' unit is added here.
                If ot = 33 Then game.EditObj.TempUnitList.add(ou)
                If ot = 19 Then
                    ' A drop into a hex with no visible enemy is a plain paradrop without combat;
                    ' Exit Select skips straight to feedback and EndOrder.
                    If Not Enemy(target.x, target.y) Then
                        res = game.ProcessingObj.paradropUnit(game.EditObj.OrderTarget, ou, target.x, target.y)
                        Exit Select
                    End If
                    ' Into an enemy hex the paratroop unit joins the attacker list and the drop
                    ' becomes a combat.
                    game.EditObj.TempUnitList.add(game.EditObj.OrderTarget, 1)
                End If
                ' The marines land in the enemy hex before the battle; a loss retreats them off-map.
                If ot = 21 Then
                    ' Each listed passenger is unloaded from the ship into the target hex before
                    ' Init runs.
                    For i As Integer = 0 To game.EditObj.TempUnitList.counter
                        game.ProcessingObj.unLoadUnit(game.EditObj.TempUnitList.unr(i), ou, target.x, target.y)
                    Next
                End If
                game.EditObj.TargetX = target.x
                game.EditObj.TargetY = target.y
                game.TempCombat = New CombatClass(game)
                ' The combat is set up on the target with the attacker list and the order type.
                res = game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, ot)
                ' On success the combat command is queued and the method returns without EndOrder,
                ' so the order state stays in place; on failure it falls through to feedback and
                ' EndOrder.
                If res.OK Then
                    r.AddCommand(3, 5)
                    Exit Sub
                End If
            Case 35
                ' The side passed is HexFacing from the starting hex to the clicked hex, minus
                ' one; CanExecute already required the clicked hex to be marked 0 by the
                ' highlight.
                res = game.ProcessingObj.BlowBridge(ou, game.EditObj.OrderX, game.EditObj.OrderY, game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, target.x, target.y) - 1)
            Case 36
                res = game.ProcessingObj.BuildInfra(ou, game.EditObj.OrderX, game.EditObj.OrderY, game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, target.x, target.y) - 1)
            Case 3
                ' The selected unit is loaded into the order unit, then the selection returns to
                ' the carrier.
                res = game.ProcessingObj.LoadUnit(game.EditObj.UnitSelected, ou)
                game.EditObj.UnitSelected = ou
            Case 4
                ' The order unit gets the selected HQ as its HQ, and the selection returns to the
                ' order unit.
                res = game.ProcessingObj.SetUnitHq(ou, game.EditObj.UnitSelected)
                game.EditObj.UnitSelected = ou
            Case 20
                ' The passenger that StartOrder stored in OrderTarget lands in the clicked hex.
                res = game.ProcessingObj.unLoadUnit(game.EditObj.OrderTarget, ou, target.x, target.y)
        End Select
        If res IsNot Nothing AndAlso Not res.OK AndAlso Len(res.ErrorString) > 0 Then game.EditObj.FeedBackString = res.ErrorString
        EndOrder(r)
    End Sub

    ''' <summary>
    ''' Hit-tests the bar's parts with strict bounds, so a click exactly on a part's edge misses it;
    ''' the first part hit decides.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i, j As Integer
        Dim ReturnObj As New WindowReturnClass
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Select Case SubPartID(i)
                    Case CancelId
                        ' Cancel clears the feedback text as well as the order.
                        game.EditObj.FeedBackString = ""
                        EndOrder(ReturnObj)
                    Case ExecuteId
                        ' A disabled Execute still receives clicks; the recheck makes it do
                        ' nothing and leaves the bar unrefreshed.
                        If Not CanExecute() Then Return ReturnObj
                        Execute(ReturnObj)
                    Case Else
                        ' Finds the order button by id; a disabled one has order -1 and starts
                        ' nothing.
                        For j = 0 To ButCount
                            If ButId(j) = SubPartID(i) And ButOrder(j) > -1 Then
                                StartOrder(game.EditObj.UnitSelected, ButOrder(j), ReturnObj)
                            End If
                        Next
                        ' StartOrder always queues at least one command, so an empty return means
                        ' no order started, as for a disabled button or the prompt text; then no
                        ' refresh is done.
                        If ReturnObj.Counter = -1 Then Return ReturnObj
                End Select
                ' Rebuilding the bar shows the new order state at once, and the flag marks the
                ' click as handled.
                DoRefresh()
                ReturnObj.SetFlag(True)
                Return ReturnObj
            End If
        Next
        ' A click outside every part returns an empty result.
        Return ReturnObj
    End Function

End Class
