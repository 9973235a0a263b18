''' <summary>
''' Bottom panel for the production of location EditObj.OrderLoc, picked on the map with
''' OrderType 6: its four slots with item and percentage, the items the picked slot can take, and
''' the HQ that receives the output. tList1/tList2 restore the picked slot and the item list's
''' scroll when the play screen is rebuilt with CameFrom 25 (-1 = none).
''' </summary>
Public Class ProdWindowClass
    Inherits WindowClass

    Dim SlotListId As Integer
    Dim ItemListId As Integer
    Dim HqListId As Integer
    Dim SliderId As Integer
    Dim ResearchId As Integer
    Dim DoneId As Integer
    ''' <summary>
    ''' Slot is the picked slot, 0 to 3, and starts at 0. ItemTop is the item list's first visible
    ''' row.
    ''' </summary>
    Dim Slot As Integer
    Dim ItemTop As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackground As Bitmap, ByVal bx As Integer, ByVal by As Integer, ByVal tList1 As Integer, ByVal tList2 As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, False, "", True, tBackground, bx, by)
        If tList1 > -1 Then Slot = tList1
        If tList2 > -1 Then ItemTop = tList2
        ' Setting OrderType 6 here puts map clicks into picking production locations, whatever
        ' opened the panel.
        game.EditObj.OrderType = 6
        DoStuff()
    End Sub

    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    Sub DoStuff()
        Dim loc, i, tot, sel As Integer
        Dim s As String
        Dim lst As ListClass

        NewBackGroundAndClearAll(1024, 200, -1)
        ' These parts are only added for a valid location, so their ids are cleared first. With no
        ' location, only the prompt and Done remain.
        SlotListId = 0
        ItemListId = 0
        HqListId = 0
        SliderId = 0
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1000, 200, 0, 0, 0, 100)

        loc = game.EditObj.OrderLoc
        ' The location is dropped to -1 when it is beyond LocCounter or its hex is not held by the
        ' regime to move.
        If loc > game.Data.LocCounter Then loc = -1
        If loc > -1 AndAlso game.Data.HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime <> game.Data.Turn Then loc = -1

        If loc = -1 Then
            DrawMod.DrawTextOutline(g, "Production: click one of your producing locations on the map.", New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel), 10, 4)
        Else
            ' tot is the sum of the shares of all four slots. It is used in the heading and to
            ' limit the slider.
            tot = game.HandyFunctionsObj.GetProdTotalPercent(loc)
            s = "Production of " & game.Data.LocObj(loc).Name & " (" & game.Data.LocTypeObj(game.Data.LocObj(loc).Type).Name & ") - " & Trim(Str(tot)) & "% of its production points allocated"
            DrawMod.DrawTextOutline(g, s, New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel), 10, 4)

            lst = New ListClass
            For i = 0 To 3
                If game.Data.LocObj(loc).Production(i) > -1 Then
                    s = game.Data.ItemTypeObj(game.Data.LocObj(loc).Production(i)).Name
                Else
                    s = "(nothing)"
                End If
                ' The row holds "n. " and a name of at most 20 characters, then the share from
                ' column 25 and the estimate from column 32. For example, "1. Rifle" is 8
                ' characters, padded to 25, then "40%" brings it to 28, 4 spaces bring it to 32,
                ' and "~12.5" follows.
                If Len(s) > 20 Then s = Left(s, 20)
                s = Trim(Str(i + 1)) & ". " & s
                s &= Space(25 - Len(s)) & Trim(Str(game.Data.LocObj(loc).ProdPercent(i))) & "%"
                If game.Data.LocObj(loc).Production(i) > -1 Then
                    s &= Space(32 - Len(s)) & "~" & Format(game.HandyFunctionsObj.GetEstimatedProduction(i, loc, True, False), "0.0")
                End If
                lst.add(s, i)
            Next
            SlotListId = AddSubPart(New ListSubPartClass(lst, 3, 330, Slot, game, True, "SLOT   ITEM                 SHARE  MADE", False, True, 0, False, 50, True, OwnBitmap, 10, 28), 10, 28, 330, 96, 0)
            ' The slider's maximum is 100 minus the other three slots' shares, so this slider
            ' cannot push the total past 100. With tot 90 and this slot at 30, the maximum is 40.
            SliderId = AddSubPart(New NumberSliderSubPartClass2(game, "Share of slot " & Trim(Str(Slot + 1)) & ":", "%", 330, 0, 100 - (tot - game.Data.LocObj(loc).ProdPercent(Slot)), game.Data.LocObj(loc).ProdPercent(Slot), False, 1, OwnBitmap, 10, 135), 10, 135, 330, 40, 0)

            lst = New ListClass
            ' The "(nothing)" row carries -2 because the click handler treats -1 as no row hit.
            ' sel stays 0 when the slot's item is not among those the location can produce.
            lst.add("(nothing)", -2)
            sel = 0
            For i = 0 To game.Data.ItemTypeCounter
                If game.HandyFunctionsObj.CanProduceItem(loc, game.Data.Turn, i).result Then
                    lst.add(game.Data.ItemTypeObj(i).Name, i)
                    If game.Data.LocObj(loc).Production(Slot) = i Then sel = lst.ListCount
                End If
            Next
            ItemListId = AddSubPart(New ListSubPartClass(lst, 7, 250, sel, game, False, "ITEM FOR SLOT " & Trim(Str(Slot + 1)), True, True, ItemTop, False, 50, True, OwnBitmap, 350, 28), 350, 28, 250, 160, 0)

            lst = New ListClass
            sel = -1
            For i = 0 To game.Data.UnitCounter
                ' Only units on the map that CanUnitBecomeHQforLoc accepts are offered, and the
                ' location's current HQ is highlighted.
                If game.Data.UnitObj(i).X > -1 AndAlso game.HandyFunctionsObj.CanUnitBecomeHQforLoc(i, loc) Then
                    lst.add(game.Data.UnitObj(i).Name, i)
                    If game.Data.LocObj(loc).HQ = i Then sel = lst.ListCount
                End If
            Next
            HqListId = AddSubPart(New ListSubPartClass(lst, 7, 230, sel, game, False, "HQ RECEIVING THE OUTPUT", True, True, 0, False, 50, True, OwnBitmap, 610, 28), 610, 28, 230, 160, 0)
            ResearchId = AddSubPart(New TextButtonPartClass("Research", 140, "Research to make new items", OwnBitmap, 850, 28, False, False), 850, 28, 140, 35, 1)
        End If
        DoneId = AddSubPart(New TextButtonPartClass("Done", 140, "", OwnBitmap, 850, 150, False, False), 850, 150, 140, 35, 1)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i, value, loc As Integer
        Dim ReturnObj As New WindowReturnClass

        ' loc is taken from OrderLoc as it stands and is not checked again here. The lists that
        ' use it only exist after DoStuff found the location valid.
        loc = game.EditObj.OrderLoc
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Select Case SubPartID(i)
                    Case SlotListId
                        value = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        If value > -1 Then
                            Slot = value
                            ' A new slot sends the item list back to its first row.
                            ItemTop = 0
                            DoStuff()
                        Else
                            SubPartFlag(i) = True
                        End If
                    Case ItemListId
                        value = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        ' The scroll position is read before the rebuild, so the item list keeps
                        ' it.
                        ItemTop = CType(SubPartList(i), ListSubPartClass).TopItem
                        If value = -2 Then
                            ' The "(nothing)" row empties the slot by setting Production to -1.
                            game.Data.LocObj(loc).Production(Slot) = -1
                            DoStuff()
                        ElseIf value > -1 Then
                            game.Data.LocObj(loc).Production(Slot) = value
                            DoStuff()
                        Else
                            SubPartFlag(i) = True
                        End If
                    Case SliderId
                        ' The slider's Click result is written directly as the slot's share. Its
                        ' range was fixed by DoStuff.
                        game.Data.LocObj(loc).ProdPercent(Slot) = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        DoStuff()
                    Case HqListId
                        value = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        If value > -1 Then
                            ' A new HQ is set through SetProdHq rather than written to LocObj.HQ.
                            game.ProcessingObj.SetProdHq(loc, value)
                            DoStuff()
                        Else
                            SubPartFlag(i) = True
                        End If
                    Case ResearchId
                        ' The play screen is rebuilt with this panel when the research screen
                        ' returns to it.
                        game.EditObj.CameFrom = 25
                        game.EditObj.TempProdList1 = Slot
                        game.EditObj.TempProdList2 = ItemTop
                        game.EditObj.OrderX = game.Data.LocObj(loc).X
                        game.EditObj.OrderY = game.Data.LocObj(loc).Y
                        ' OrderType 23 is the order type under which screen 8 shows research.
                        game.EditObj.OrderType = 23
                        ReturnObj.AddCommand(3, 8)
                    Case DoneId
                        ' Done clears OrderLoc, so the next build of this panel shows the prompt
                        ' instead of a location.
                        game.EditObj.OrderType = 0
                        game.EditObj.OrderLoc = -1
                        ReturnObj.AddCommand(1, 5)
                        ReturnObj.AddCommand(2, 20)
                        ReturnObj.AddCommand(4, 44)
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
