''' <summary>
''' Paints and drives the scrollable hex map: the timer and arrow keys scroll the view by moving
''' game.CornerX and game.CornerY, clicks select a hex and a unit, and mouse moves write a hover
''' text into game.EditObj.CurrentDescript. While game.Data.Round is 0, left clicks apply the
''' scenario editor pencil chosen in game.EditObj, and three wave-by-wave flood fills serve its fill
''' mode. In later rounds clicks carry out the pending order in game.EditObj.OrderType, such as a
''' move that may open combat, or a road plan. State lives in the shared game object rather than in
''' this class, and each Handle method reports to its caller through a WindowReturnClass carrying a
''' flag and command pairs. When hexes change, the map sub-part is painted first and
''' PaintCurrentBitmap(MapId) is called after it.
''' </summary>
Public Class MapWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Identifier of the map sub-part. Hit tests compare it with SubPartID(i), and SubpartNr(MapId)
    ''' turns it into the SubPartList index used for painting.
    ''' </summary>
    Dim MapId As Integer
    Dim minheight As Integer
    Dim minwidth As Integer

    ''' <summary>
    ''' Called on every timer tick. A pending scroll request in game.EditObj.ScrollDir is replayed
    ''' as an arrow-key press, one request per tick. Otherwise, during play, the selected hex is
    ''' repainted with game.EditObj.CounterAlpha on each tick, and the flag tells the caller whether
    ''' anything was drawn.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim ReturnObj As New WindowReturnClass

        ' A minimized form gets no scrolling and no repaint. The request in ScrollDir stays set,
        ' so it is served on the first tick after the window is restored.
        If game.FormRef.WindowState = FormWindowState.Minimized Then Return ReturnObj

        ' ScrollDir values 1 to 4 map to the key codes 38, 39, 40 and 37, which are Keys.Up,
        ' Keys.Right, Keys.Down and Keys.Left. Each branch clears ScrollDir before calling
        ' HandleKeyPress, so one request yields at most one scroll of two hexes. The extra (4, 18)
        ' command is added even when HandleKeyPress refused the move.
        If game.EditObj.ScrollDir = 1 Then
            game.EditObj.ScrollDir = 0
            ReturnObj = HandleKeyPress(38)
            ReturnObj.AddCommand(4, 18)
            Return ReturnObj
        End If

        If game.EditObj.ScrollDir = 2 Then
            game.EditObj.ScrollDir = 0
            ReturnObj = HandleKeyPress(39)
            ReturnObj.AddCommand(4, 18)
            Return ReturnObj
        End If

        If game.EditObj.ScrollDir = 3 Then
            game.EditObj.ScrollDir = 0
            ReturnObj = HandleKeyPress(40)
            ReturnObj.AddCommand(4, 18)
            Return ReturnObj
        End If

        If game.EditObj.ScrollDir = 4 Then
            game.EditObj.ScrollDir = 0
            ReturnObj = HandleKeyPress(37)
            ReturnObj.AddCommand(4, 18)
            Return ReturnObj
        End If

        ' Only during play: the selected hex is redrawn with the current CounterAlpha on the map
        ' sub-part, then PaintCurrentBitmap runs and the flag is set to True.
        If game.Data.Round > 0 Then
            SubPartList(SubpartNr(MapId)).PaintCoordinate(game.SelectX, game.SelectY, game.EditObj.CounterAlpha)
            PaintCurrentBitmap(MapId)
            ReturnObj.SetFlag(True)
            Return ReturnObj
        End If

        ' In the editor (round 0) the timer draws nothing and reports False.
        ReturnObj.SetFlag(False)
        Return ReturnObj
    End Function

    ''' <summary>
    ''' Scrolls the view for an arrow key code. The corner moves two hexes per press, and the move
    ''' is undone when it would leave fewer map columns or rows than the window shows, unless the
    ''' map loops horizontally. When the corner really changed, the map sub-part is shifted or
    ''' repainted, PaintCurrentBitmap runs and the flag is set. Otherwise the object goes back with
    ''' nothing added.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim repaint As Boolean
        Dim NewMapW As Integer
        Dim NewMapH As Integer
        Dim ReturnObj As New WindowReturnClass

        repaint = False

        ' The old corner is kept so that an over-the-edge move can be reverted, and so that an
        ' unchanged corner can be recognised below and skip the repaint.
        Dim oldx As Integer
        Dim oldy As Integer
        oldx = game.CornerX
        oldy = game.CornerY


        ' Right and Down have no bound here. Their limit is checked below, once the number of
        ' visible columns and rows is known.
        If nr = Keys.Right Then
            game.CornerX = game.CornerX + 2
            repaint = True
        End If

        ' On a non-looping map, Left is refused at CornerX 0 or 1, and the clamp keeps the corner
        ' at 0 or above. On a looping map the corner may go negative and is wrapped further down.
        If nr = Keys.Left And (game.CornerX > 1 Or game.Data.MapLoop) Then
            game.CornerX = game.CornerX - 2
            If game.CornerX < 0 And Not game.Data.MapLoop Then game.CornerX = 0
            repaint = True
        End If

        If nr = Keys.Down Then
            game.CornerY = game.CornerY + 2
            repaint = True
        End If

        ' Up never wraps. At CornerY 0 or 1 nothing moves, and the clamp keeps the value at 0 or
        ' above.
        If nr = Keys.Up And game.CornerY > 1 Then
            game.CornerY = game.CornerY - 2
            If game.CornerY < 0 Then game.CornerY = 0
            repaint = True
        End If

        Dim Starty As Integer
        Starty = 0
        ' In the editor, 100 pixels of height are left out of the visible-row count, so fewer rows
        ' count as on screen there than in play.
        If game.Data.Round = 0 Then Starty = Starty + 100
        ' Visible columns and rows come from the bitmap size: 53 pixels per column after 106
        ' pixels of width are set aside, and 48 pixels per row. CInt rounds the quotient to the
        ' nearest integer. A 1080 by 768 bitmap in play gives (1080 - 106) / 53 = 18.4, so 18
        ' columns, and 768 / 48 = 16 rows. In the editor the rows become (768 - 100) / 48 = 13.9,
        ' so 14.
        NewMapW = CInt((OwnBitmap.Width - 106) / 53)
        NewMapH = CInt((OwnBitmap.Height - Starty) / 48)

        Dim ogse As Integer
        Dim gse As Integer


        ' gse is the count of columns from the new corner to the right map edge, and ogse the same
        ' for rows with a margin of 3. With MapWidth 39 and 20 visible columns, moving CornerX
        ' from 18 to 20 gives gse = 20, which is still allowed. Moving on to 22 gives 18, and the
        ' move is undone below.
        gse = game.Data.MapWidth - game.CornerX + 1
        ogse = game.Data.MapHeight - game.CornerY + 3


        ' A non-looping map whose remaining columns no longer fill the window gets the old corner
        ' back. The repaint flag set here is cleared again by the unchanged-corner test below, so
        ' a refused move paints nothing.
        If (NewMapW > gse And Not game.Data.MapLoop) Then
            repaint = True
            game.CornerX = oldx
        End If
        ' Looping maps wrap the corner over MapWidth + 1 columns. With MapWidth 39, CornerX -2
        ' becomes 39 - 2 + 1 = 38, and CornerX 41 becomes 41 - 40 = 1.
        If game.Data.MapLoop And game.CornerX < 0 Then game.CornerX = game.Data.MapWidth + game.CornerX + 1
        If game.Data.MapLoop And game.CornerX > game.Data.MapWidth Then game.CornerX = game.CornerX - (game.Data.MapWidth + 1)
        ' Rows are checked with the same rule on every map, looping or not. With MapHeight 29 and
        ' 16 visible rows, CornerY 16 gives ogse 16 and stays, while CornerY 18 gives 14 and is
        ' undone.
        If NewMapH > ogse Then
            repaint = True
            game.CornerY = oldy
        End If
        ' Only a corner that really moved causes painting. Refused or reverted keys, and any other
        ' key code, end here with nothing to draw.
        If game.CornerX = oldx And game.CornerY = oldy Then repaint = False

        If Not repaint = False Then

            ' Without an edit overlay, the existing map image is shifted opposite to the scroll
            ' direction (the view moves right, so the picture moves left) instead of a full Paint.
            ' With an overlay, the whole sub-part is painted again.
            If IsNothing(game.EditObj.EditOverlay) Then

                If nr = Keys.Right Then SubPartList(SubpartNr(MapId)).ShiftLeft()
                If nr = Keys.Left Then SubPartList(SubpartNr(MapId)).ShiftRight()
                If nr = Keys.Down Then SubPartList(SubpartNr(MapId)).ShiftUp()
                If nr = Keys.Up Then SubPartList(SubpartNr(MapId)).ShiftDown()
            Else
                SubPartList(SubpartNr(MapId)).Paint()

            End If
            PaintCurrentBitmap(MapId)
            ReturnObj.SetFlag(True)
            ' The (4, 18) command is left out while OrderType is 9.
            If Not game.EditObj.OrderType = 9 Then ReturnObj.AddCommand(4, 18)
            Return ReturnObj
        End If
        Return ReturnObj
    End Function

    ''' <summary>
    ''' Paints the whole map sub-part and then calls PaintCurrentBitmap. The flood-fill editor
    ''' branches call it after changing many hexes at once.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        SubPartList(SubpartNr(MapId)).Paint()
        PaintCurrentBitmap(MapId)

    End Sub


    ''' <summary>
    ''' Handles a mouse click, where b is the button (1 and 2 are the values tested). The click is
    ''' hit-tested against the sub-parts, and only the map sub-part reacts. It moves the selection
    ''' to the clicked hex and picks a unit there. Then, depending on button and round, it applies
    ''' the editor pencil, carries out the pending order, or traces a supply path when the supply
    ''' layer is shown. Finally the changed hexes are repainted and the flag is set. Clicks that
    ''' find no map hex return False.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i As Integer
        Dim j As Integer
        Dim facing As Integer
        Dim backfacing As Integer
        Dim l As Integer
        Dim clickhex As Coordinate
        Dim ReturnObj As New WindowReturnClass
        Dim supfromx As Integer
        Dim supfromy As Integer
        Dim hex As Coordinate
        Dim u As Integer
        Dim r As OrderResult = New OrderResult
        Dim d As Integer
        Dim pathx As Integer
        Dim pathy As Integer
        Dim nextx As Integer
        Dim nexty As Integer

        ' With no sub-parts there is nothing to hit.
        If SubPartCounter <= -1 Then
            ReturnObj.SetFlag(False)
            Return ReturnObj
        End If

        ' Bounds are strict, so a click on a sub-part's first pixel row or column misses it. The
        ' first sub-part that contains the point, is the map and yields an on-map hex handles the
        ' click.
        For i = 0 To SubPartCounter
            If (x > SubPartX(i)) And (x < SubPartX(i) + SubPartW(i)) _
            And (y > SubPartY(i)) And (y < SubPartY(i) + SubPartH(i)) Then
                l = SubPartID(i)
                Select Case l
                    Case MapId
                        ' The selection before this click is kept for several uses: it tells
                        ' whether the same hex was clicked twice, it is where an editor move
                        ' starts, it is repainted below, and some refused orders restore it.
                        supfromx = game.SelectX
                        supfromy = game.SelectY
                        ' ClickMap gets coordinates relative to the sub-part's top-left corner. It
                        ' returns a hex whose onmap flag is False when the point lies outside the
                        ' map.
                        clickhex = SubPartList(i).ClickMap(CInt(x - SubPartX(i)), CInt(y - SubPartY(i)))
                        If clickhex.onmap Then
                            game.SelectX = clickhex.x
                            game.SelectY = clickhex.y
                            ' ClickOnHexGivesUnit is called with False when the already selected
                            ' hex is clicked again, and with True when the click moves to a new
                            ' hex. The button is passed as well.
                            If supfromx = game.SelectX And supfromy = game.SelectY Then
                                u = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, False, b)
                            Else
                                u = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, True, b)
                            End If
                            ' A change of selected unit also resets SFSelected to -1, so a value
                            ' chosen for the old unit is not kept for the new one.
                            If game.EditObj.UnitSelected <> u Then
                                game.EditObj.SFSelected = -1
                            End If
                            game.EditObj.UnitSelected = u

                            ' A right click during play with OrderType 9 picks a new order target.
                            ' The newly selected unit qualifies only if it exists, is not already
                            ' the target, is not the ordering unit itself, and belongs to the
                            ' regime whose turn it is. The later b = 1 test is false for this
                            ' button, so the order is not handled a second time there.
                            If b = 2 AndAlso game.Data.Round > 0 AndAlso game.EditObj.OrderType = 9 Then
                                If game.EditObj.UnitSelected > -1 AndAlso game.EditObj.OrderTarget <> game.EditObj.UnitSelected AndAlso game.EditObj.UnitSelected <> game.EditObj.OrderUnit AndAlso game.Data.Round > 0 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                                    game.EditObj.OrderTarget = game.EditObj.UnitSelected
                                    ReturnObj.AddCommand(4, 30)
                                End If
                                ReturnObj.AddCommand(4, 44)
                                ReturnObj.AddCommand(4, 18)
                                ReturnObj.AddCommand(4, 20)
                            End If

                            If b = 1 Then
                                If game.Data.Round = 0 Then
                                    ' In the editor, the previously selected hex is repainted at
                                    ' CounterAlpha right away, but only when it lies within the
                                    ' map bounds; negative coordinates are skipped.
                                    If supfromx > -1 And supfromy > -1 And supfromx <= game.Data.MapWidth And supfromy <= game.Data.MapHeight Then
                                        SubPartList(SubpartNr(MapId)).PaintCoordinate(supfromx, supfromy, game.EditObj.CounterAlpha)
                                    End If
                                    If game.EditObj.PencilType = 1 Then
                                        'changing landscape 
                                        If game.EditObj.PencilMode = 0 Then
                                            ' Single-hex mode asks for confirmation only when the
                                            ' hex holds a location. d starts as vbYes, so a hex
                                            ' without a location is changed directly.
                                            d = vbYes
                                            If game.Data.HexObj(game.SelectX, game.SelectY).Location > -1 Then d = MsgBox("There is a location in this hex. Are you sure to change landscape?", MsgBoxStyle.YesNo, "Advanced Tactics")
                                            If d = vbYes Then
                                                game.Data.HexObj(game.SelectX, game.SelectY).LandscapeType = game.EditObj.PencilData1
                                                game.Data.HexObj(game.SelectX, game.SelectY).SpriteNr = game.EditObj.PencilData2
                                                game.HandyFunctionsObj.RandomizeHex(game.SelectX, game.SelectY)
                                                ' After the new landscape type and sprite are set,
                                                ' RandomizeHex runs for the hex. A sea landscape
                                                ' also removes any owner by setting Regime to -1.
                                                If game.Data.LandscapeTypeObj(game.EditObj.PencilData1).IsSea Then game.Data.HexObj(game.SelectX, game.SelectY).Regime = -1
                                            End If
                                        Else
                                            ' Fill mode changes the whole connected patch of
                                            ' matching hexes. It then empties TempCoordList and
                                            ' repaints the full map, since a fill can touch hexes
                                            ' anywhere on screen.
                                            landscapeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                            game.EditObj.TempCoordList = New CoordList
                                            DoRefresh()
                                        End If
                                    ElseIf game.EditObj.PencilType = 9 Then
                                        'altering area codes
                                        If game.EditObj.PencilMode = 0 Then
                                            ' PencilData1 picks the area-code slot and PencilData2
                                            ' is the value written. Fill mode below uses the same
                                            ' pair.
                                            game.Data.HexObj(game.SelectX, game.SelectY).AreaCode(game.EditObj.PencilData1) = game.EditObj.PencilData2
                                        Else
                                            areacodeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                            game.EditObj.TempCoordList = New CoordList
                                            DoRefresh()
                                        End If
                                    ElseIf game.EditObj.PencilType = 2 Then
                                        'altering roads
                                        facing = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.SelectX, game.SelectY)
                                        backfacing = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.RightClickX, game.EditObj.RightCLickY)

                                        ' HexFacing is called from the anchor hex in
                                        ' RightClickX/RightCLickY to the clicked hex, and back
                                        ' again. A result of -1 or lower leaves everything
                                        ' unchanged. 1 is subtracted to turn each facing into a
                                        ' RoadType index. The road is then toggled on both sides
                                        ' of the shared edge: an empty side (-1) gets road type
                                        ' PencilData1, and an occupied side is cleared.
                                        If (facing > -1) Then
                                            facing = facing - 1
                                            backfacing = backfacing - 1

                                            If game.Data.HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(facing) = -1 Then
                                                game.Data.HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(facing) = game.EditObj.PencilData1
                                            Else
                                                game.Data.HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(facing) = -1
                                            End If

                                            If game.Data.HexObj(game.SelectX, game.SelectY).RoadType(backfacing) = -1 Then
                                                game.Data.HexObj(game.SelectX, game.SelectY).RoadType(backfacing) = game.EditObj.PencilData1
                                            Else
                                                game.Data.HexObj(game.SelectX, game.SelectY).RoadType(backfacing) = -1
                                            End If

                                            ' The clicked hex becomes the new anchor, so a chain
                                            ' of clicks on neighbouring hexes draws a road edge by
                                            ' edge.
                                            game.EditObj.RightClickX = game.SelectX
                                            game.EditObj.RightCLickY = game.SelectY
                                        End If


                                    ElseIf game.EditObj.PencilType = 3 Then
                                        'altering regimes

                                        If game.Data.HexObj(game.SelectX, game.SelectY).Regime = game.EditObj.PencilData1 Then
                                            ' Clicking a hex that already belongs to regime
                                            ' PencilData1 clears its owner to -1. In fill mode it
                                            ' clears the whole connected patch of that regime.
                                            If game.EditObj.PencilMode = 0 Then
                                                game.Data.HexObj(game.SelectX, game.SelectY).Regime = -1
                                            Else
                                                regimeFill(-1)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If
                                        Else
                                            If game.EditObj.PencilMode = 0 Then
                                                ' A PencilData1 above RegimeCounter is treated as no
                                                ' regime and writes -1, in both single and fill
                                                ' mode.
                                                If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                    game.Data.HexObj(game.SelectX, game.SelectY).Regime = -1
                                                Else
                                                    game.Data.HexObj(game.SelectX, game.SelectY).Regime = game.EditObj.PencilData1
                                                End If

                                            Else
                                                If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                    regimeFill(-1)
                                                Else
                                                    regimeFill(game.EditObj.PencilData1)
                                                End If
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If
                                        End If

                                    ElseIf game.EditObj.PencilType = 4 Then
                                        'altering locations

                                        If game.Data.HexObj(game.SelectX, game.SelectY).Location = -1 Then
                                            ' A location is placed only on a hex without one.
                                            ' EditorPlaceLocation asks for its details and may be
                                            ' cancelled; facing simply receives its return value
                                            ' here.
                                            facing = CInt(EditorPlaceLocation())
                                        End If


                                    ElseIf game.EditObj.PencilType = 5 Then
                                        'altering rivers
                                        facing = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.SelectX, game.SelectY)
                                        backfacing = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.RightClickX, game.EditObj.RightCLickY)

                                        ' Rivers follow the road scheme exactly: RiverType is
                                        ' toggled on both sides of the edge between the anchor and
                                        ' the clicked hex, and then the anchor moves.
                                        If (facing > -1) Then
                                            facing = facing - 1
                                            backfacing = backfacing - 1

                                            If game.Data.HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(facing) = -1 Then
                                                game.Data.HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(facing) = game.EditObj.PencilData1
                                            Else
                                                game.Data.HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(facing) = -1
                                            End If

                                            If game.Data.HexObj(game.SelectX, game.SelectY).RiverType(backfacing) = -1 Then
                                                game.Data.HexObj(game.SelectX, game.SelectY).RiverType(backfacing) = game.EditObj.PencilData1
                                            Else
                                                game.Data.HexObj(game.SelectX, game.SelectY).RiverType(backfacing) = -1
                                            End If
                                            game.EditObj.RightClickX = game.SelectX
                                            game.EditObj.RightCLickY = game.SelectY
                                        End If

                                    ElseIf game.EditObj.PencilType = 6 Then
                                        'altering bridges
                                        facing = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.SelectX, game.SelectY)
                                        backfacing = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.RightClickX, game.EditObj.RightCLickY)

                                        If (facing > -1) Then
                                            facing = facing - 1
                                            backfacing = backfacing - 1

                                            ' Bridges are booleans per edge, so each side is
                                            ' flipped on its own. The anchor moves on as with
                                            ' roads and rivers.
                                            If Not game.Data.HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(facing) Then
                                                game.Data.HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(facing) = True
                                            Else
                                                game.Data.HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(facing) = False
                                            End If

                                            If Not game.Data.HexObj(game.SelectX, game.SelectY).Bridge(backfacing) Then
                                                game.Data.HexObj(game.SelectX, game.SelectY).Bridge(backfacing) = True
                                            Else
                                                game.Data.HexObj(game.SelectX, game.SelectY).Bridge(backfacing) = False
                                            End If
                                            game.EditObj.RightClickX = game.SelectX
                                            game.EditObj.RightCLickY = game.SelectY
                                        End If

                                    End If
                                    ' In the editor, order types 0, 3, 4, 5, 20 and 21 only queue
                                    ' the same three commands after the pencil work. Other order
                                    ' types, apart from 1 below, add none here.
                                    If game.EditObj.OrderType = 0 Then

                                        ReturnObj.AddCommand(4, 18)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 44)
                                    ElseIf game.EditObj.OrderType = 1 Then
                                        ' OrderType 1 moves OrderUnit at once through
                                        ' EditorMovement, from the hex selected before the click
                                        ' to the clicked hex. It then resets the order to 0 and
                                        ' returns early, so the per-hex repaint at the end of this
                                        ' method is skipped in this case.
                                        game.ProcessingObj.EditorMovement(game.EditObj.OrderUnit, supfromx, supfromy, game.SelectX, game.SelectY)
                                        game.EditObj.OrderType = 0
                                        ReturnObj.AddCommand(4, 18)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 12)
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.SetFlag(True)
                                        Return ReturnObj
                                    ElseIf game.EditObj.OrderType = 3 Then
                                        ReturnObj.AddCommand(4, 18)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 44)
                                    ElseIf game.EditObj.OrderType = 4 Then
                                        ReturnObj.AddCommand(4, 18)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 44)
                                    ElseIf game.EditObj.OrderType = 5 Then
                                        ReturnObj.AddCommand(4, 18)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 44)
                                    ElseIf game.EditObj.OrderType = 20 Then
                                        ReturnObj.AddCommand(4, 18)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 44)
                                    ElseIf game.EditObj.OrderType = 21 Then
                                        ReturnObj.AddCommand(4, 18)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 44)
                                    End If
                                End If

                                If game.Data.Round > 0 Then

                                    If game.EditObj.OrderType = 0 Then

                                        ReturnObj.AddCommand(4, 18)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 44)
                                    ElseIf game.EditObj.OrderType = 1 Then
                                        ' During play, a move is refused when the target hex's
                                        ' UnitCounter exceeds 14 and the hex is owned by the
                                        ' moving side or by nobody; hexes of other regimes are not
                                        ' limited here. Each refusal in this branch writes
                                        ' FeedBackString, restores the selection to the previous
                                        ' hex, and returns without setting the flag.
                                        If game.Data.HexObj(game.SelectX, game.SelectY).UnitCounter > 14 And (game.Data.HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or game.Data.HexObj(game.SelectX, game.SelectY).Regime = -1) Then
                                            game.EditObj.FeedBackString = "Already max ammount of 16 units in that hex."
                                            ReturnObj.AddCommand(4, 29)
                                            game.SelectX = supfromx
                                            game.SelectY = supfromy
                                            Return ReturnObj
                                        End If
                                        ' A move onto the hex the unit already stands on is
                                        ' refused in the same way.
                                        If game.Data.UnitObj(game.EditObj.OrderUnit).X = game.SelectX And game.Data.UnitObj(game.EditObj.OrderUnit).Y = game.SelectY Then
                                            game.EditObj.FeedBackString = "Unit is already in this hex."
                                            ReturnObj.AddCommand(4, 29)
                                            game.SelectX = supfromx
                                            game.SelectY = supfromy
                                            Return ReturnObj
                                        End If
                                        ' TempValue holds a value for each hex. A value of 9999 or
                                        ' more counts as unreachable and leads to the "Cannot
                                        ' reach that hex" branch below.
                                        If game.EditObj.TempValue(game.SelectX, game.SelectY) < 9999 Then
                                            If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.OrderUnit, False, False, False) = True _
                                            Or game.HandyFunctionsObj.HasUnitNavySF(game.EditObj.OrderUnit) = True Then
                                                ' Units for which HasUnitAirSF or HasUnitNavySF
                                                ' returns True must confirm a move into a location
                                                ' whose StructuralPts are below the full value of
                                                ' its type. Answering No runs Exit Select: no move
                                                ' happens, the selection stays on the clicked hex,
                                                ' and nothing is repainted. The loop then goes on to
                                                ' the remaining sub-parts and normally ends with the
                                                ' flag False.
                                                If game.Data.HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                                    If game.Data.LocObj(game.Data.HexObj(game.SelectX, game.SelectY).Location).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(game.SelectX, game.SelectY).Location).Type).StructuralPts Then
                                                        If MsgBox("Are you sure you want to move into a damaged location?", MsgBoxStyle.YesNo, "Advanced Tactics") = MsgBoxResult.No Then
                                                            Exit Select
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            ' ExecuteMovement moves the unit from its current
                                            ' position. A BattleUnit other than -1 in its
                                            ' OrderResult leads to the combat setup below. When
                                            ' the result is OK, CList holds the path.
                                            r = game.ProcessingObj.ExecuteMovement(game.EditObj.OrderUnit,
                                            game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.SelectX, game.SelectY)

                                            'play move sound
                                            u = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit, -1)
                                            ' The move sound comes from the type returned by
                                            ' GetLowestSpeed. It plays only when a type is found
                                            ' (u above -1) and its MoveWAV name is not empty, and
                                            ' the file is taken from the sound folder under
                                            ' AppPath.
                                            If u > -1 Then
                                                If Len(game.Data.SFTypeObj(u).MoveWAV) > 0 Then
                                                    SoundMod.PlayAWave(game.AppPath + "sound/" + game.Data.SFTypeObj(u).MoveWAV, game.EditObj)
                                                End If
                                            End If

                                            ' Without a battle the order ends: OrderType goes back
                                            ' to 0, the moved unit stays selected, and when the
                                            ' result is OK its path is kept in TempCoordList.
                                            If r.BattleUnit = -1 Then
                                                game.EditObj.OrderType = 0
                                                game.EditObj.UnitSelected = game.EditObj.OrderUnit

                                                If r.OK Then
                                                    game.EditObj.TempCoordList = r.CList
                                                End If

                                                ReturnObj.AddCommand(4, 44)
                                                ReturnObj.AddCommand(4, 20)
                                                ReturnObj.AddCommand(4, 18)
                                                ReturnObj.AddCommand(4, 12)
                                                ReturnObj.AddCommand(4, 29)
                                                ReturnObj.SetFlag(True)
                                                ' With the supply layer shown, TempCoordList is
                                                ' emptied again and the supply layer is rebuilt for
                                                ' the moved unit, whose position has changed.
                                                If game.EditObj.LayerSupplyOn Then
                                                    game.EditObj.TempCoordList = New CoordList
                                                    game.HandyFunctionsObj.MakeSupplyLayer(game.EditObj.OrderUnit, False)
                                                End If
                                                Return ReturnObj
                                            Else
                                                ' For a battle, a fresh CombatClass is stored in
                                                ' game.TempCombat, with the battle hex and a
                                                ' one-entry unit list holding r.BattleUnit. Init
                                                ' receives the current OrderType, which is still 1
                                                ' here because it is reset only on the no-battle
                                                ' path. If Init succeeds, a (3, 5) command is queued
                                                ' and execution continues to the repaint at the end.
                                                ' If it fails, the commands of a finished move are
                                                ' queued and the method returns.
                                                game.TempCombat = New CombatClass(game)
                                                hex = New Coordinate
                                                hex.x = r.BattleX
                                                hex.y = r.BattleY
                                                game.EditObj.TempUnitList = New UnitList
                                                game.EditObj.TempUnitList.add(r.BattleUnit, -1)
                                                r = game.TempCombat.Init(hex, 1, game.EditObj.TempUnitList, game.EditObj.OrderType)
                                                If r.OK Then
                                                    ReturnObj.AddCommand(3, 5)
                                                Else
                                                    ReturnObj.AddCommand(4, 44)
                                                    ReturnObj.AddCommand(4, 20)
                                                    ReturnObj.AddCommand(4, 18)
                                                    ReturnObj.AddCommand(4, 12)
                                                    ReturnObj.AddCommand(4, 29)
                                                    ReturnObj.SetFlag(True)
                                                    Return ReturnObj
                                                End If
                                            End If
                                            ' Reached only after a successful combat setup;
                                            ' control continues to the per-hex repaint below.
                                            ReturnObj.SetFlag(True)
                                        Else
                                            ' Unreachable hexes are refused like a full hex: the
                                            ' feedback text is set, the selection is restored, and
                                            ' the method returns early.
                                            game.EditObj.FeedBackString = "Cannot reach that hex"
                                            ReturnObj.AddCommand(4, 29)
                                            game.SelectX = supfromx
                                            game.SelectY = supfromy
                                            Return ReturnObj
                                        End If
                                    ElseIf game.EditObj.OrderType = 25 Then
                                        ' Road planning (OrderType 25, sub-type 1) appends the
                                        ' clicked hex to TempCoordList only when CanAddRoadToHex
                                        ' accepts it for the order unit and the path built so far.
                                        ' Sub-types 2 to 5 only queue a command.
                                        If game.EditObj.OrderSubType = 1 Then
                                            If game.HandyFunctionsObj.CanAddRoadToHex(game.SelectX, game.SelectY, game.EditObj.OrderUnit, game.EditObj.TempCoordList) Then
                                                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY)
                                                ReturnObj.AddCommand(4, 40)
                                                ReturnObj.AddCommand(4, 12)
                                            End If
                                        End If


                                        If game.EditObj.OrderSubType = 2 Then
                                            ReturnObj.AddCommand(4, 40)
                                        End If

                                        If game.EditObj.OrderSubType = 3 Then
                                            ReturnObj.AddCommand(4, 40)
                                        End If

                                        If game.EditObj.OrderSubType = 4 Then
                                            ReturnObj.AddCommand(4, 40)
                                        End If

                                        If game.EditObj.OrderSubType = 5 Then
                                            ReturnObj.AddCommand(4, 40)
                                        End If

                                    ElseIf game.EditObj.OrderType = 2 Then
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 12 Then
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 11 Then
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 13 Then
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 14 Then
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 35 Then
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 36 Then
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 33 Then
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 40 Then
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 15 Then
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 3 Then
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 9 Then
                                        If game.EditObj.UnitSelected > -1 AndAlso game.EditObj.OrderTarget <> game.EditObj.UnitSelected AndAlso game.EditObj.UnitSelected <> game.EditObj.OrderUnit AndAlso game.Data.Round > 0 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                                            game.EditObj.OrderTarget = game.EditObj.UnitSelected
                                            ReturnObj.AddCommand(4, 30)
                                        End If
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 18)
                                        ReturnObj.AddCommand(4, 20)

                                    ElseIf game.EditObj.OrderType = 6 Then
                                        ' OrderType 6 picks a production location. The hex must
                                        ' hold a location, InsideSlotty must be False, the hex
                                        ' must belong to the current turn's regime, and the
                                        ' location type must have MaxProd above 0. Only then is
                                        ' OrderLoc set and commands queued, with (4, 18) skipped
                                        ' while ProdFlap is True; otherwise nothing is queued for
                                        ' this order.
                                        If game.SelectX > -1 And game.SelectY > -1 Then
                                            If game.Data.HexObj(game.SelectX, game.SelectY).Location > -1 AndAlso Not game.EditObj.InsideSlotty Then
                                                If game.Data.HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or game.Data.Round = 0 Then
                                                    If game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(game.SelectX, game.SelectY).Location).Type).MaxProd > 0 Then
                                                        game.EditObj.OrderLoc = game.Data.HexObj(game.SelectX, game.SelectY).Location
                                                        ReturnObj.AddCommand(4, 44)
                                                        ReturnObj.AddCommand(4, 25)
                                                        If Not game.EditObj.ProdFlap Then ReturnObj.AddCommand(4, 18)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    ElseIf game.EditObj.OrderType = 18 Then
                                        ' OrderType 18 records the clicked hex as TargetX/TargetY
                                        ' only when both an order unit and an order target are
                                        ' set. Otherwise it falls back to the three usual
                                        ' commands.
                                        If game.EditObj.OrderUnit > -1 And game.EditObj.OrderTarget > -1 Then
                                            game.EditObj.TargetX = game.SelectX
                                            game.EditObj.TargetY = game.SelectY
                                            ReturnObj.AddCommand(4, 35)
                                        Else
                                            ReturnObj.AddCommand(4, 44)
                                            ReturnObj.AddCommand(4, 20)
                                            ReturnObj.AddCommand(4, 18)

                                        End If
                                    ElseIf game.EditObj.OrderType = 34 Then

                                        ' OrderType 34, and OrderType 5 below, queue only two
                                        ' commands and leave out (4, 18).
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                    ElseIf game.EditObj.OrderType = 19 Then
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 20 Then

                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 21 Then

                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 4 Then

                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 18)
                                    ElseIf game.EditObj.OrderType = 5 Then

                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 20)
                                    End If

                                End If
                            ElseIf game.EditObj.LayerSupplyOn Then
                                ' A click with any other button while the supply layer is shown
                                ' traces the supply path to the clicked hex. TempSupCameFrom
                                ' holds, for each hex, the hex it was reached from. The walk stops
                                ' at a hex whose entry is off the map, and that hex is not added.
                                ' If (5,5) came from (4,5), (4,5) came from (3,4), and (3,4) has
                                ' an off-map entry, SupplyPath becomes (5,5), (4,5).
                                If Not game.EditObj.RightClickX = game.SelectX Or Not game.EditObj.RightCLickY = game.SelectY Then
                                    game.EditObj.SupplyPath = New CoordList
                                    game.EditObj.RightClickX = game.SelectX
                                    game.EditObj.RightCLickY = game.SelectY
                                    With game.EditObj
                                        pathx = .RightClickX
                                        pathy = .RightCLickY
                                        While .TempSupCameFrom(pathx, pathy).onmap
                                            .SupplyPath.AddCoord(pathx, pathy)
                                            nextx = .TempSupCameFrom(pathx, pathy).x
                                            nexty = .TempSupCameFrom(pathx, pathy).y
                                            pathx = nextx
                                            pathy = nexty
                                        End While
                                    End With
                                Else
                                    ' Clicking the same hex again resets the anchor to -1 and sets
                                    ' SupplyPath to Nothing, so the second click removes the path.
                                    game.EditObj.RightClickX = -1
                                    game.EditObj.RightCLickY = -1
                                    game.EditObj.SupplyPath = Nothing
                                End If
                                ReturnObj.AddCommand(4, 18)
                                ReturnObj.AddCommand(4, 20)
                                ReturnObj.AddCommand(4, 44)
                                ReturnObj.AddCommand(4, 12)
                            Else
                                ' Otherwise the clicked hex becomes the anchor that the editor's
                                ' road, river and bridge pencils start from.
                                game.EditObj.RightClickX = game.SelectX
                                game.EditObj.RightCLickY = game.SelectY
                                ReturnObj.AddCommand(4, 18)
                                ReturnObj.AddCommand(4, 20)
                                ReturnObj.AddCommand(4, 44)
                            End If
                            ' Without an edit overlay, only the old and new selected hexes are
                            ' repainted, at full alpha 255, before PaintCurrentBitmap runs. With
                            ' an overlay, SubPartFlag(i) is set instead.
                            If game.EditObj.EditOverlay Is Nothing Then
                                SubPartList(i).PaintCoordinate(supfromx, supfromy, 255)
                                SubPartList(i).PaintCoordinate(game.SelectX, game.SelectY, 255)
                                ' Landscape editing also repaints each of the six neighbours from
                                ' HexNeighbour that lies on the map.
                                If game.Data.Round = 0 And game.EditObj.PencilType = 1 Then
                                    For j = 1 To 6
                                        hex = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, j)
                                        If hex.onmap Then
                                            SubPartList(i).PaintCoordinate(hex.x, hex.y, 255)
                                        End If
                                    Next
                                End If
                                PaintCurrentBitmap(MapId)
                            Else
                                SubPartFlag(i) = True
                            End If
                            ReturnObj.SetFlag(True)
                            Return ReturnObj
                        End If
                End Select
            End If
        Next
        ' No map sub-part held an on-map hex under the point.
        ReturnObj.SetFlag(False)
        Return ReturnObj
    End Function


    ''' <summary>
    ''' Updates hover state as the mouse moves. The hex under the pointer is stored in
    ''' MouseOverX/MouseOverY, and CurrentDescript is rewritten only for order types 0, 35 and 36.
    ''' Every path returns with flag and overlay False. When a map hex is under the pointer, the (4,
    ''' 29) command is queued as well.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim i As Integer
        Dim j As Integer
        Dim l As Integer
        Dim supfromx As Integer
        Dim supfromy As Integer
        Dim clickhex As Coordinate
        Dim ReturnObj As New WindowReturnClass
        Dim c As String
        Dim supstring As String

        If SubPartCounter <= -1 Then
            ReturnObj.SetFlag(False)
            ReturnObj.SetOverlay(False)
            Return ReturnObj
        End If


        For i = 0 To SubPartCounter
            If (x > SubPartX(i)) And (x < SubPartX(i) + SubPartW(i)) _
            And (y > SubPartY(i)) And (y < SubPartY(i) + SubPartH(i)) Then
                l = SubPartID(i)
                Select Case l
                    Case MapId
                        clickhex = SubPartList(i).ClickMap(CInt(x - SubPartX(i)), CInt(y - SubPartY(i)))
                        ' Points outside the map leave MouseOverX/MouseOverY unchanged and queue
                        ' nothing.
                        If clickhex.onmap Then
                            game.EditObj.MouseOverX = clickhex.x
                            game.EditObj.MouseOverY = clickhex.y
                            ' With no pending order, the text names the hex and its owner. A hex
                            ' named "Ridge" at (12,7) owned by a regime named "North" reads
                            ' "Ridge(12,7) - North", and an unowned hex gets " - Unoccupied
                            ' Territory". Str puts a leading space before non-negative numbers,
                            ' which Trim removes.
                            If game.EditObj.OrderType = 0 Then
                                If Not game.EditObj.LayerSupplyOn Then
                                    c = game.HandyFunctionsObj.GetHexName(clickhex.x, clickhex.y)
                                    c = c + "(" + Trim(Str(clickhex.x)) + "," + Trim(Str(clickhex.y)) + ")"
                                    If game.Data.HexObj(clickhex.x, clickhex.y).Regime = -1 Then
                                        c = c + " - Unoccupied Territory"
                                    Else
                                        c = c + " - " + game.Data.RegimeObj(game.Data.HexObj(clickhex.x, clickhex.y).Regime).Name
                                    End If

                                    ' During play, and unless HideAS is set, the supply and power
                                    ' points lost or killed on this hex in the current turn are
                                    ' appended, each only when above 0.
                                    If Not game.EditObj.HideAS And game.Data.Round > 0 Then
                                        supfromx = clickhex.x
                                        supfromy = clickhex.y
                                        If game.Data.HexObj(supfromx, supfromy).SupplyLost(game.Data.Turn) > 0 Then
                                            supstring = Trim(Str(game.Data.HexObj(supfromx, supfromy).SupplyLost(game.Data.Turn)))
                                            c = c + ", SupplyLost = " + supstring
                                        End If
                                        If game.Data.HexObj(supfromx, supfromy).PowerPointsLost(game.Data.Turn) > 0 Then
                                            supstring = Trim(Str(game.Data.HexObj(supfromx, supfromy).PowerPointsLost(game.Data.Turn)))
                                            c = c + ", PowerPtsLost = " + supstring
                                        End If
                                        If game.Data.HexObj(supfromx, supfromy).SupplyKilled(game.Data.Turn) > 0 Then
                                            supstring = Trim(Str(game.Data.HexObj(supfromx, supfromy).SupplyKilled(game.Data.Turn)))
                                            c = c + ", SupplyKilled = " + supstring
                                        End If
                                        If game.Data.HexObj(supfromx, supfromy).PowerPointsKilled(game.Data.Turn) > 0 Then
                                            supstring = Trim(Str(game.Data.HexObj(supfromx, supfromy).PowerPointsKilled(game.Data.Turn)))
                                            c = c + ", PowerPtsKilled = " + supstring
                                        End If

                                    End If
                                    game.EditObj.CurrentDescript = c
                                Else
                                    ' With the supply layer shown, the text instead gives the
                                    ' hex's TempSup value against the maximum RuleVar(3), as
                                    ' "value ap/max".
                                    c = Trim(Str(game.EditObj.TempSup(clickhex.x, clickhex.y))) + "ap/"
                                    c = c + Trim(Str(game.Data.RuleVar(3)))
                                    supstring = ""
                                    ' The penalty thresholds are tested in this order, and each
                                    ' later match overwrites the text, so the last test that
                                    ' passes decides. With RuleVar(51), (52) and (53) at 10, 15
                                    ' and 20 and RuleVar(3) at 25, a TempSup of 17 gives ", 50%
                                    ' supply penalty" and 26 gives ", No supply".
                                    If game.EditObj.TempSup(clickhex.x, clickhex.y) > game.Data.RuleVar(51) Then supstring = ", 25% supply penalty"
                                    If game.EditObj.TempSup(clickhex.x, clickhex.y) > game.Data.RuleVar(52) Then supstring = ", 50% supply penalty"
                                    If game.EditObj.TempSup(clickhex.x, clickhex.y) > game.Data.RuleVar(53) Then supstring = ", 75% supply penalty"
                                    If game.EditObj.TempSup(clickhex.x, clickhex.y) > game.Data.RuleVar(3) Then supstring = ", No supply"
                                    ' Sea hexes replace all of it with "Sea." and no penalty text,
                                    ' though the loss figures below are still appended.
                                    If game.Data.LandscapeTypeObj(game.Data.HexObj(clickhex.x, clickhex.y).LandscapeType).IsSea Then
                                        c = "Sea."
                                        supstring = ""
                                    End If
                                    game.EditObj.CurrentDescript = c + supstring

                                    ' The same per-turn loss figures as in the plain view are
                                    ' appended here, without the HideAS and round checks, followed
                                    ' by a hint about right-clicking.
                                    supfromx = clickhex.x
                                    supfromy = clickhex.y
                                    If game.Data.HexObj(supfromx, supfromy).SupplyLost(game.Data.Turn) > 0 Then
                                        supstring = Trim(Str(game.Data.HexObj(supfromx, supfromy).SupplyLost(game.Data.Turn)))
                                        game.EditObj.CurrentDescript += ", SupplyLost = " + supstring
                                    End If
                                    If game.Data.HexObj(supfromx, supfromy).PowerPointsLost(game.Data.Turn) > 0 Then
                                        supstring = Trim(Str(game.Data.HexObj(supfromx, supfromy).PowerPointsLost(game.Data.Turn)))
                                        game.EditObj.CurrentDescript += ", PowerPtsLost = " + supstring
                                    End If
                                    If game.Data.HexObj(supfromx, supfromy).SupplyKilled(game.Data.Turn) > 0 Then
                                        supstring = Trim(Str(game.Data.HexObj(supfromx, supfromy).SupplyKilled(game.Data.Turn)))
                                        game.EditObj.CurrentDescript += ", SupplyKilled = " + supstring
                                    End If
                                    If game.Data.HexObj(supfromx, supfromy).PowerPointsKilled(game.Data.Turn) > 0 Then
                                        supstring = Trim(Str(game.Data.HexObj(supfromx, supfromy).PowerPointsKilled(game.Data.Turn)))
                                        game.EditObj.CurrentDescript += ", PowerPtsKilled = " + supstring
                                    End If

                                    game.EditObj.CurrentDescript += ", Right click a hex to see supply path"
                                End If
                                If game.Data.Round > 0 Then
                                    ' With shroud on, a hex the current regime does not see now
                                    ' (SeeNow below 1) shows only "Shrouded...", overriding either
                                    ' text above.
                                    If game.Data.ShrowdOn And game.Data.HexObj(clickhex.x, clickhex.y).SeeNow(game.Data.Turn) < 1 Then
                                        game.EditObj.CurrentDescript = "Shrouded..."
                                    End If
                                End If

                            Else
                                ' OrderType 35 describes the bridge on the edge between the order
                                ' hex and the hovered hex. A facing of 0 or less keeps "To far
                                ' away."; otherwise 1 is subtracted as in the editor, and the text
                                ' becomes "No river.", "No bridge." or the odds.
                                If game.EditObj.OrderType = 35 Then
                                    c = "To far away."
                                    j = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, clickhex.x, clickhex.y)
                                    If j > 0 Then
                                        j = j - 1
                                        c = "No river."
                                        If game.Data.HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(j) > -1 Then
                                            If game.Data.HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(j) Then
                                                ' The odds compare the unit's GetBlowBridgePts value
                                                ' with RuleVar(7) times the river type's
                                                ' BridgeCostModifier, both cut to whole numbers by
                                                ' Int. A modifier of 1.5 with RuleVar(7) at 10 gives
                                                ' 15, shown as " 15". i and l are reused as scratch
                                                ' values; the method returns right after, so the
                                                ' loop over sub-parts does not continue.
                                                i = CInt(Int(game.HandyFunctionsObj.GetBlowBridgePts(game.EditObj.OrderUnit)))
                                                l = CInt(Int(game.Data.RuleVar(7) * game.Data.RiverTypeObj(game.Data.HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(j)).BridgeCostModifier))
                                                c = "Unit has a chance of " + Str(i) + " : " + Str(l) + " to demolish this bridge. "
                                            Else
                                                c = "No bridge."
                                            End If
                                        End If
                                    End If

                                    game.EditObj.CurrentDescript = c
                                    ReturnObj.AddCommand(4, 29)
                                    ReturnObj.SetFlag(False)
                                    ReturnObj.SetOverlay(False)
                                    Return ReturnObj
                                End If

                                ' OrderType 36 previews building a bridge or road from the order
                                ' hex to the hovered neighbour. The move's AP cost from
                                ' MoveApCostPreview must not exceed GetLowestAp for the unit.
                                ' After that, an unbridged river on the edge gives a bridge price,
                                ' a landscape with CanBuildRoad False is refused, an edge without
                                ' a road gives a road price, and anything else is reported as
                                ' already built.
                                If game.EditObj.OrderType = 36 Then 'bRIDGE OR ROAD
                                    c = "To far away."
                                    j = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, clickhex.x, clickhex.y)
                                    If j > -1 Then
                                        If game.HandyFunctionsObj.MoveApCostPreview(game.EditObj.OrderUnit, game.EditObj.OrderX, game.EditObj.OrderY, clickhex.x, clickhex.y, False, False, False, False, False, False, False, False, -1) <= game.HandyFunctionsObj.GetLowestAp(game.EditObj.OrderUnit, False) Then
                                            j = j - 1
                                            If game.Data.HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(j) > -1 And Not game.Data.HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(j) Then
                                                ' The bridge price is the river type's
                                                ' BridgeCostModifier times the EPCost of
                                                ' BridgeObj(0) times the hovered landscape's
                                                ' RoadCostModifier, compared with GetUnitEP for the
                                                ' unit. A modifier of 2, an EPCost of 10 and a
                                                ' RoadCostModifier of 1.5 give 30 EP, which a unit
                                                ' with 30 EP or more can afford.
                                                If game.Data.RiverTypeObj(game.Data.HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(j)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.HexObj(clickhex.x, clickhex.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                    c = "Bridge Cost: " + Str(game.Data.RiverTypeObj(game.Data.HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(j)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.HexObj(clickhex.x, clickhex.y).LandscapeType).RoadCostModifier) + " EP"
                                                Else
                                                    c = "Not enough EP. Bridge Cost: " + Str(game.Data.RiverTypeObj(game.Data.HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(j)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.HexObj(clickhex.x, clickhex.y).LandscapeType).RoadCostModifier) + " EP"
                                                End If
                                            ElseIf Not game.Data.LandscapeTypeObj(game.Data.HexObj(clickhex.x, clickhex.y).LandscapeType).CanBuildRoad Then
                                                c = "You are not allowed to build roads on this landscape type"
                                            ElseIf game.Data.HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(j) = -1 Then
                                                ' The road price uses the road type numbered by
                                                ' RuleVar(32): its EPCost scaled by the same
                                                ' landscape RoadCostModifier. An EPCost of 4 on a
                                                ' modifier of 1.5 gives 6 EP.
                                                If game.Data.RoadTypeObj(CInt(game.Data.RuleVar(32))).EPCost * game.Data.LandscapeTypeObj(game.Data.HexObj(clickhex.x, clickhex.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                    c = "Road Cost: " + Str(game.Data.RoadTypeObj(CInt(game.Data.RuleVar(32))).EPCost * game.Data.LandscapeTypeObj(game.Data.HexObj(clickhex.x, clickhex.y).LandscapeType).RoadCostModifier) + " EP"
                                                Else
                                                    c = "Not enough EP. Road Cost: " + Str(game.Data.RoadTypeObj(CInt(game.Data.RuleVar(32))).EPCost * game.Data.LandscapeTypeObj(game.Data.HexObj(clickhex.x, clickhex.y).LandscapeType).RoadCostModifier) + " EP"
                                                End If
                                            Else
                                                c = "Already road/bridge here."
                                            End If
                                        Else
                                            c = "Not enough AP. "
                                        End If
                                    End If
                                    game.EditObj.CurrentDescript = c
                                End If
                            End If
                            ' Hovering a map hex ends either here or in the OrderType 35 return,
                            ' with flag and overlay False in both cases.
                            ReturnObj.AddCommand(4, 29)
                            ReturnObj.SetFlag(False)
                            ReturnObj.SetOverlay(False)
                            Return ReturnObj

                        End If
                End Select
            End If
        Next
        ReturnObj.SetFlag(False)
        ReturnObj.SetOverlay(False)
        Return ReturnObj
    End Function

    ''' <summary>
    ''' Puts a location of type PencilData1 on the selected hex in the editor, after asking for its
    ''' details. Cancelling either prompt with an empty answer, or giving a refused people number,
    ''' returns -1 before any hex is changed.
    ''' </summary>
    Function EditorPlaceLocation()
        Dim d As String
        Dim peep As Integer
        Dim e As String
        Dim regimeofhex As Integer
        ' The people number is asked only for unowned hexes. Owned hexes take People from their
        ' regime below.
        If game.Data.HexObj(game.SelectX, game.SelectY).Regime = -1 Then
            d = InputBox("Give People # for town...", "Advanced Tactics")
            If d = "" Then Return -1
            ' Val turns the answer into a number and reads non-numeric text as 0. Only -1 and
            ' values above PeopleCounter are refused.
            peep = CInt(Val(d))
            'checking people #
            If peep = -1 Or peep > game.Data.PeopleCounter Then
                MsgBox("Invalid people#", MsgBoxStyle.OkOnly, "Advanced Tactics")
                Return -1
            End If
        End If

        ' The name prompt proposes the hex's current name as its default.
        e = InputBox("Give Name for this location...", "Advanced Tactics", game.Data.HexObj(game.SelectX, game.SelectY).Name)
        If e = "" Then Return -1
        regimeofhex = game.Data.HexObj(game.SelectX, game.SelectY).Regime
        ' The hex takes the landscape type and sprite that the location type names for
        ' overdrawing.
        game.Data.HexObj(game.SelectX, game.SelectY).LandscapeType = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr
        game.Data.HexObj(game.SelectX, game.SelectY).SpriteNr = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawSpriteNr

        ' LocCounter, read just after AddLoc, is used as the index of the new location, both to
        ' link the hex to it and to fill in the entry.
        game.Data.AddLoc(game.SelectX, game.SelectY)
        game.Data.HexObj(game.SelectX, game.SelectY).Location = game.Data.LocCounter
        If regimeofhex > -1 Then
            game.Data.LocObj(game.Data.LocCounter).People = game.Data.RegimeObj(regimeofhex).People
        Else
            game.Data.LocObj(game.Data.LocCounter).People = peep
        End If
        ' The four Production slots start at -1, and HQ is also -1. StructuralPts start at the
        ' type's full value, which is the value the damaged-location check during movement
        ' compares with.
        game.Data.LocObj(game.Data.LocCounter).Production(0) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(1) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(2) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(3) = -1
        game.Data.LocObj(game.Data.LocCounter).StructuralPts = game.Data.LocTypeObj(game.EditObj.PencilData1).StructuralPts
        game.Data.LocObj(game.Data.LocCounter).HQ = -1
        game.Data.LocObj(game.Data.LocCounter).Type = game.EditObj.PencilData1
        game.Data.LocObj(game.Data.LocCounter).Name = e
    End Function

    ''' <summary>
    ''' Flood-fills the owner newreg over the connected patch around the selected hex: all hexes
    ''' with the same original Regime and the same sea or land status as the start. It works in
    ''' waves. myarray holds, for each hex, the wave it joined (0 if not yet reached), and each pass
    ''' over the whole map handles the hexes of the current wave and marks their matching neighbours
    ''' for the next wave. The loop ends after a pass finds no hex in the current wave.
    ''' </summary>
    Function regimeFill(ByVal newreg As Integer)
        Dim num As Integer
        Dim row As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim hex As Coordinate

        Dim segment As Integer
        Dim filledregnum As Integer
        Dim waterhex As Boolean

        ' This is an Object array, so unset entries are Nothing, which compares equal to 0 in the
        ' tests below; every hex therefore starts unreached. ReDim with MapWidth and MapHeight
        ' gives indices from 0 up to and including those bounds.
        Dim myarray(,) As Object
        ReDim myarray(game.Data.MapWidth, game.Data.MapHeight)

        myarray(game.SelectX, game.SelectY) = 1
        filledregnum = game.Data.HexObj(game.SelectX, game.SelectY).Regime
        waterhex = game.Data.LandscapeTypeObj(game.Data.HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea
        num = 1
        ' row starts at 0 and becomes 1 on the first pass, matching the seed. The selected hex is
        ' wave 1, its up to six matching neighbours get 2, and their unreached matching neighbours
        ' get 3. When the pass for a wave finds nothing, num stays 0 and the loop stops. Each pass
        ' scans all (MapWidth + 1) × (MapHeight + 1) hexes.
        While num = 1
            num = 0
            row = row + 1
            For xx = 0 To game.Data.MapWidth
                For yy = 0 To game.Data.MapHeight
                    If myarray(xx, yy) = row Then
                        num = 1
                        game.Data.HexObj(xx, yy).Regime = newreg
                        For segment = 1 To 6
                            hex = game.HandyFunctionsObj.HexNeighbour(xx, yy, segment)
                            If hex.onmap Then
                                ' A neighbour is marked only while unreached. This keeps each hex
                                ' in a single wave and ends the fill even when newreg equals the
                                ' original regime. The Regime test reads a neighbour that has not
                                ' been filled yet, so it still holds its original value.
                                If myarray(hex.x, hex.y) = 0 Then
                                    If game.Data.HexObj(hex.x, hex.y).Regime = filledregnum Then
                                        If game.Data.LandscapeTypeObj(game.Data.HexObj(hex.x, hex.y).LandscapeType).IsSea = waterhex Then
                                            myarray(hex.x, hex.y) = row + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End While
    End Function

    ''' <summary>
    ''' Runs the same wave fill as regimeFill, applied to AreaCode(slot). Hexes connected to the
    ''' selected one, whose value in that slot equals the start hex's and whose sea status matches,
    ''' receive code.
    ''' </summary>
    Function areacodeFill(ByVal slot As Integer, ByVal code As Integer)
        Dim row As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim segment As Integer
        Dim hex As Coordinate
        Dim filledareanr As Integer
        Dim waterhex As Boolean

        Dim myarray(,) As Object
        Dim num As Integer
        ReDim myarray(game.Data.MapWidth, game.Data.MapHeight)

        myarray(game.SelectX, game.SelectY) = 1
        ' The start hex's code is read before the first pass overwrites it, so all neighbour tests
        ' compare against the original value.
        filledareanr = game.Data.HexObj(game.SelectX, game.SelectY).AreaCode(slot)
        waterhex = game.Data.LandscapeTypeObj(game.Data.HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea
        num = 1
        While num = 1
            num = 0
            row = row + 1
            For xx = 0 To game.Data.MapWidth
                For yy = 0 To game.Data.MapHeight
                    If myarray(xx, yy) = row Then
                        num = 1
                        game.Data.HexObj(xx, yy).AreaCode(slot) = code
                        For segment = 1 To 6
                            hex = game.HandyFunctionsObj.HexNeighbour(xx, yy, segment)
                            If hex.onmap Then

                                If myarray(hex.x, hex.y) = 0 Then
                                    If game.Data.HexObj(hex.x, hex.y).AreaCode(slot) = filledareanr Then
                                        If game.Data.LandscapeTypeObj(game.Data.HexObj(hex.x, hex.y).LandscapeType).IsSea = waterhex Then
                                            myarray(hex.x, hex.y) = row + 1
                                        End If

                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End While
    End Function

    ''' <summary>
    ''' Runs the same wave fill for landscape. Hexes connected to the selected one with the same
    ''' LandscapeType and SpriteNr get newland and newspr and are randomized again. Neighbours
    ''' holding a location are never reached, but the selected hex itself is changed even if it has
    ''' one. Unlike the other two fills, sea status is not compared here.
    ''' </summary>
    Function landscapeFill(ByVal newland As Integer, ByVal newspr As Integer)
        Dim num As Integer
        Dim row As Integer
        Dim xx As Integer
        Dim yy As Integer

        Dim filledspr As Integer
        Dim filledland As Integer
        Dim segment As Integer
        Dim hex As Coordinate

        Dim myarray(,) As Object
        ReDim myarray(game.Data.MapWidth, game.Data.MapHeight)

        myarray(game.SelectX, game.SelectY) = 1
        ' filledland and filledspr are read before the first pass overwrites the start hex, so
        ' later neighbour tests compare against the original pair.
        filledland = game.Data.HexObj(game.SelectX, game.SelectY).LandscapeType
        filledspr = game.Data.HexObj(game.SelectX, game.SelectY).SpriteNr
        num = 1
        While num = 1
            num = 0
            row = row + 1
            For xx = 0 To game.Data.MapWidth
                For yy = 0 To game.Data.MapHeight
                    If myarray(xx, yy) = row Then
                        num = 1

                        game.Data.HexObj(xx, yy).LandscapeType = newland
                        game.Data.HexObj(xx, yy).SpriteNr = newspr
                        game.HandyFunctionsObj.RandomizeHex(xx, yy)
                        ' Filling with a sea landscape also clears each filled hex's owner to -1,
                        ' as the single-hex pencil does.
                        If game.Data.LandscapeTypeObj(newland).IsSea Then game.Data.HexObj(xx, yy).Regime = -1

                        For segment = 1 To 6
                            hex = game.HandyFunctionsObj.HexNeighbour(xx, yy, segment)
                            If hex.onmap Then
                                If myarray(hex.x, hex.y) = 0 Then
                                    If game.Data.HexObj(hex.x, hex.y).LandscapeType = filledland And game.Data.HexObj(hex.x, hex.y).SpriteNr = filledspr Then
                                        If game.Data.HexObj(hex.x, hex.y).Location = -1 Then
                                            myarray(hex.x, hex.y) = row + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End While
    End Function

End Class
