''' <summary>
''' Bottom panel for construction. The selected own unit builds a location type on its own hex.
''' An HQ also has the engineering modes of OrderType 25, with the HQ in OrderUnit: subtype 1
''' lays a road along the route clicked on the map (EditObj.TempCoordList), subtype 2 builds a
''' location on the selected hex within the HQ's reach.
''' </summary>
Public Class BuildWindowClass
    Inherits WindowClass

    Dim LocListId As Integer
    Dim BuildId As Integer
    Dim RoadId As Integer
    Dim AtHexId As Integer
    Dim ConstructRoadId As Integer
    Dim CancelId As Integer
    Dim DoneId As Integer
    ''' <summary>
    ''' The location type number chosen in the list, or -1. It survives redraws so the same type
    ''' stays selected.
    ''' </summary>
    Dim LocSel As Integer = -1

    Public Sub New(ByRef tGame As GameClass, ByRef tBackground As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, False, "", True, tBackground, bx, by)
        DoStuff()
    End Sub

    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    ''' <summary>The builder: the HQ in OrderUnit during OrderType 25, else the selected unit; -1 when it is not an own unit on the map.</summary>
    Function Builder() As Integer
        Dim unr As Integer = game.EditObj.UnitSelected
        ' During an engineering order the HQ stored in OrderUnit stays the builder, even if
        ' another unit is selected on the map. A unit of another regime, or one with X of -1,
        ' gives -1.
        If game.EditObj.OrderType = 25 Then unr = game.EditObj.OrderUnit
        If unr > -1 AndAlso (game.Data.UnitObj(unr).Regime <> game.Data.Turn Or game.Data.UnitObj(unr).X = -1) Then unr = -1
        Return unr
    End Function

    Sub DoStuff()
        Dim unr, lt, tx, ty, sel, cost As Integer
        Dim s As String
        Dim fnt As New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)

        NewBackGroundAndClearAll(1024, 200, -1)
        ' The ids are cleared before each rebuild, so a button not drawn this time cannot keep its
        ' id from the previous layout.
        LocListId = 0
        BuildId = 0
        RoadId = 0
        AtHexId = 0
        ConstructRoadId = 0
        CancelId = 0
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 100)

        unr = Builder()
        If unr = -1 Then
            DrawMod.DrawTextOutline(g, "Build: select one of your units on the map.", New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel), 10, 4)
        Else
            tx = game.Data.UnitObj(unr).X
            ty = game.Data.UnitObj(unr).Y
            ' In hex mode the target is the selected map hex, not the HQ's own hex. With nothing
            ' selected tx is -1, so no location list is drawn.
            If game.EditObj.OrderType = 25 And game.EditObj.OrderSubType = 2 Then
                tx = game.SelectX
                ty = game.SelectY
            End If
            s = "Build with " & game.Data.UnitObj(unr).Name & " (" & Trim(Str(game.HandyFunctionsObj.GetUnitEP(unr))) & " engineering points)"
            If game.EditObj.OrderType = 25 And game.EditObj.OrderSubType = 2 Then s &= " at the selected hex"
            If game.EditObj.OrderType = 25 And game.EditObj.OrderSubType = 1 Then s &= ": click the hexes of the road on the map"
            DrawMod.DrawTextOutline(g, s, New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel), 10, 4)

            ' Road mode shows the route length and cost instead of the location list. A route of n
            ' clicked hexes has counter n-1, so "hexes" is counter + 1.
            If game.EditObj.OrderType = 25 And game.EditObj.OrderSubType = 1 Then
                cost = RoadCost()
                DrawMod.DrawTextOutline(g, "Road of " & Trim(Str(game.EditObj.TempCoordList.counter + 1)) & " hexes, costs " & Trim(Str(cost)) & " engineering points.", fnt, 20, 40)
                ' Construct Road is enabled only with at least two hexes (counter > 0) and a cost
                ' within the builder's engineering points. Otherwise a disabled button carries the
                ' hint.
                If game.EditObj.TempCoordList.counter > 0 And cost <= game.HandyFunctionsObj.GetUnitEP(unr) Then
                    ConstructRoadId = AddSubPart(New TextButtonPartClass("Construct Road", 160, "", OwnBitmap, 20, 70, False, False), 20, 70, 160, 35, 1)
                Else
                    AddSubPart(New TextButtonPartClass("Construct Road", 160, "Click a longer road your HQ can afford", OwnBitmap, 20, 70, True, False), 20, 70, 160, 35, 1)
                End If
            ElseIf tx > -1 And ty > -1 Then
                Dim lst As New ListClass
                sel = -1
                For lt = 0 To game.Data.LocTypeCounter
                    ' The list is filled using CanConstructLoc with its last argument True. The
                    ' Build button below needs the same call to pass with False, so a type can be
                    ' listed while its button stays disabled.
                    If game.HandyFunctionsObj.CanConstructLoc(lt, tx, ty, game.Data.Turn, unr, True) Then
                        lst.add(game.Data.LocTypeObj(lt).Name, lt)
                        ' After the add, ListCount is taken as the row of the type that matches
                        ' LocSel, so the list reopens with it highlighted. If that type is no
                        ' longer offered, LocSel is dropped below.
                        If lt = LocSel Then sel = lst.ListCount
                    End If
                Next
                If sel = -1 Then LocSel = -1
                LocListId = AddSubPart(New ListSubPartClass(lst, 7, 300, sel, game, False, "LOCATION TYPES", True, True, 0, False, 50, True, OwnBitmap, 10, 28), 10, 28, 300, 160, 0)
                If LocSel > -1 Then
                    DrawMod.DrawTextOutline(g, "Political points: " & Trim(Str(game.Data.LocTypeObj(LocSel).PPCost)) & " (you have " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts)) & ")", fnt, 320, 44)
                    DrawMod.DrawTextOutline(g, "Supply: " & Trim(Str(game.Data.LocTypeObj(LocSel).SupplyCost / game.Data.RuleVar(77))), fnt, 320, 64)
                    DrawMod.DrawTextOutline(g, "Engineering points: " & Trim(Str(game.Data.LocTypeObj(LocSel).EPCost)), fnt, 320, 84)
                    ' The HQ building away from its own hex must reach the hex.
                    If game.HandyFunctionsObj.CanConstructLoc(LocSel, tx, ty, game.Data.Turn, unr, False) AndAlso (game.EditObj.OrderType <> 25 OrElse game.HandyFunctionsObj.CanConstructBridge(unr, tx, ty, -1)) Then
                        BuildId = AddSubPart(New TextButtonPartClass("Build", 160, "", OwnBitmap, 320, 110, False, False), 320, 110, 160, 35, 1)
                    Else
                        AddSubPart(New TextButtonPartClass("Build", 160, "Costs not met or hex out of reach", OwnBitmap, 320, 110, True, False), 320, 110, 160, 35, 1)
                    End If
                End If
            End If

            ' Only an HQ gets the Road and Location modes. Both put it in OrderUnit under
            ' OrderType 25.
            If game.Data.UnitObj(unr).IsHQ Then
                DrawMod.DrawTextOutline(g, "HQ engineering", fnt, 600, 30)
                RoadId = AddSubPart(New TextButtonPartClass("Road", 110, "Lay a road along hexes you click on the map", OwnBitmap, 600, 50, False, False), 600, 50, 110, 35, 1)
                AtHexId = AddSubPart(New TextButtonPartClass("Location", 110, "Build a location on a hex you click on the map", OwnBitmap, 715, 50, False, False), 715, 50, 110, 35, 1)
                ' Cancel appears only while an engineering order is active.
                If game.EditObj.OrderType = 25 Then
                    CancelId = AddSubPart(New TextButtonPartClass("Cancel", 110, "", OwnBitmap, 600, 90, False, False), 600, 90, 110, 35, 1)
                End If
            End If
        End If
        ' Done is added in every layout, including when there is no builder.
        DoneId = AddSubPart(New TextButtonPartClass("Done", 140, "", OwnBitmap, 850, 150, False, False), 850, 150, 140, 35, 1)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Engineering points for the road along TempCoordList: per side without road the landscape's
    ''' RoadCostModifier times the EPCost of road type RuleVar(32), or of a bridge across a river,
    ''' as BuildInfra charges.
    ''' </summary>
    Function RoadCost() As Integer
        ' Each step from coord(i - 1) to coord(i) is one hex side. A list with fewer than two
        ' hexes skips the loop and costs 0.
        Dim i, f, lt, cost As Integer
        Dim a, c As Coordinate
        For i = 1 To game.EditObj.TempCoordList.counter
            a = game.EditObj.TempCoordList.coord(i - 1)
            c = game.EditObj.TempCoordList.coord(i)
            ' HexFacing is reduced by 1 to index the side arrays. The landscape of the hex
            ' entered, c, sets the multiplier.
            f = game.HandyFunctionsObj.HexFacing(a.x, a.y, c.x, c.y) - 1
            lt = game.Data.HexObj(c.x, c.y).LandscapeType
            ' An unbridged river side is charged only the bridge price, never the road price as
            ' well. For example, RoadCostModifier 2, bridge EPCost 10 and river BridgeCostModifier
            ' 3 give 60, while a plain side with road EPCost 5 gives 10. A side that already has a
            ' road and needs no bridge costs 0.
            If game.Data.HexObj(a.x, a.y).RiverType(f) > -1 And Not game.Data.HexObj(a.x, a.y).Bridge(f) Then
                cost += game.Data.LandscapeTypeObj(lt).RoadCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.RiverTypeObj(game.Data.HexObj(a.x, a.y).RiverType(f)).BridgeCostModifier
            ElseIf game.Data.HexObj(a.x, a.y).RoadType(f) = -1 Then
                cost += game.Data.LandscapeTypeObj(lt).RoadCostModifier * game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost
            End If
        Next
        Return cost
    End Function

    ''' <summary>Lays the road (and bridges) along TempCoordList and takes the cost from the HQ's EP, in proportion.</summary>
    Sub ConstructRoad(ByVal hq As Integer)
        Dim i, f, nf, sfnr, w As Integer
        Dim a, c As Coordinate
        ' The cost is taken before anything is laid. Once roads and bridges exist, RoadCost would
        ' count those sides as free and charge too little.
        Dim ltot As Single = RoadCost()
        For i = 1 To game.EditObj.TempCoordList.counter
            a = game.EditObj.TempCoordList.coord(i - 1)
            c = game.EditObj.TempCoordList.coord(i)
            f = game.HandyFunctionsObj.HexFacing(a.x, a.y, c.x, c.y) - 1
            nf = game.HandyFunctionsObj.HexFacing(c.x, c.y, a.x, a.y) - 1
            ' Bridges and roads are written on both sides of the shared edge, side f of a and side
            ' nf of c, so the link reads the same from either hex.
            If game.Data.HexObj(a.x, a.y).RiverType(f) > -1 Then
                game.Data.HexObj(a.x, a.y).Bridge(f) = True
                game.Data.HexObj(c.x, c.y).Bridge(nf) = True
            End If
            If game.Data.HexObj(a.x, a.y).RoadType(f) = -1 Then
                game.Data.HexObj(a.x, a.y).RoadType(f) = game.Data.RuleVar(32)
                game.Data.HexObj(c.x, c.y).RoadType(nf) = game.Data.RuleVar(32)
            End If
        Next
        ' w is the total EP of the HQ's subformations. The cost is taken as a fraction of w,
        ' capped at 1.
        For i = 0 To game.Data.UnitObj(hq).SFCount
            w += game.Data.SFObj(game.Data.UnitObj(hq).SFList(i)).EP
        Next
        If w > 0 Then
            ' For example, a cost of 30 against w of 60 gives 0.5, so every subformation loses
            ' half its EP and the total falls by 30. With w of 0 nothing is charged.
            ltot = ltot / w
            If ltot > 1 Then ltot = 1
            For i = 0 To game.Data.UnitObj(hq).SFCount
                sfnr = game.Data.UnitObj(hq).SFList(i)
                game.Data.SFObj(sfnr).EP -= (game.Data.SFObj(sfnr).EP * ltot)
            Next
        End If
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i, value, unr As Integer
        Dim ReturnObj As New WindowReturnClass

        ' The builder is read once before dispatch. In the Road and Location cases this is the
        ' selected HQ, which then becomes OrderUnit.
        unr = Builder()
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Select Case SubPartID(i)
                    Case LocListId
                        ' The returned value is used as a location type number, matching the lt
                        ' stored with each row. A click that is not on a row returns -1, which
                        ' leaves LocSel unchanged and only flags the list part.
                        value = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        If value > -1 Then
                            LocSel = value
                            DoStuff()
                        Else
                            SubPartFlag(i) = True
                        End If
                    Case BuildId
                        ' During an engineering order the location goes on the selected hex;
                        ' otherwise it goes on the builder's own hex.
                        If game.EditObj.OrderType = 25 Then
                            game.ProcessingObj.Build(unr, game.SelectX, game.SelectY, LocSel)
                        Else
                            game.ProcessingObj.Build(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, LocSel)
                        End If
                        ' After building, the selection and route are cleared so the next build
                        ' starts fresh.
                        LocSel = -1
                        game.EditObj.TempCoordList = New CoordList
                        ReturnObj.AddCommand(4, 12)
                        ReturnObj.AddCommand(4, 18)
                        DoStuff()
                    Case RoadId
                        game.EditObj.OrderType = 25
                        game.EditObj.OrderSubType = 1
                        game.EditObj.OrderUnit = unr
                        game.EditObj.TempCoordList = New CoordList
                        ReturnObj.AddCommand(4, 12)
                        ReturnObj.AddCommand(4, 44)
                        DoStuff()
                    Case AtHexId
                        game.EditObj.OrderType = 25
                        game.EditObj.OrderSubType = 2
                        game.EditObj.OrderUnit = unr
                        game.EditObj.TempCoordList = New CoordList
                        ReturnObj.AddCommand(4, 12)
                        ReturnObj.AddCommand(4, 44)
                        DoStuff()
                    Case ConstructRoadId
                        ' The road is laid before the route is cleared, because ConstructRoad and
                        ' RoadCost both read TempCoordList. OrderType 0 then ends road mode while
                        ' OrderUnit is left as it is.
                        ConstructRoad(unr)
                        game.EditObj.TempCoordList = New CoordList
                        game.EditObj.OrderType = 0
                        ReturnObj.AddCommand(4, 12)
                        ReturnObj.AddCommand(4, 18)
                        ReturnObj.AddCommand(4, 44)
                        DoStuff()
                    Case CancelId
                        game.EditObj.ClearOrder()
                        ReturnObj.AddCommand(4, 12)
                        ReturnObj.AddCommand(4, 44)
                        DoStuff()
                    Case DoneId
                        ' Done leaves an active engineering order and clears its route before
                        ' closing the panel.
                        If game.EditObj.OrderType = 25 Then
                            game.EditObj.OrderType = 0
                            game.EditObj.TempCoordList = New CoordList
                            ReturnObj.AddCommand(4, 12)
                        End If
                        ReturnObj.AddCommand(1, 5)
                        ReturnObj.AddCommand(2, 20)
                        ReturnObj.AddCommand(4, 44)
                    ' A click on a part with no handled id, such as a disabled button, returns
                    ' with the flag False.
                    Case Else
                        ReturnObj.SetFlag(False)
                        Return ReturnObj
                End Select
                ReturnObj.SetFlag(True)
                Return ReturnObj
            End If
        Next
        ReturnObj.SetFlag(False)
        Return ReturnObj
    End Function

End Class
