''' <summary>
''' Overview of the producing locations of the regime whose turn it is, shown in place of the
''' map. Picking one opens the production panel for it.
''' </summary>
Public Class ProdFlapWindowClass
    Inherits WindowClass

    Dim ListId As Integer
    ''' <summary>
    ''' Top is the list's first visible row. It is read back from TopItem on each list click and
    ''' passed to the list on each rebuild, so the scroll position survives.
    ''' </summary>
    Dim Top As Integer
    Dim w As Integer
    Dim h As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tminheight As Integer)
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight - tminheight, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
        w = tGame.ScreenWidth
        h = tGame.ScreenHeight - tminheight
        DoStuff()
    End Sub

    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    Sub DoStuff()
        Dim loc, i, sel As Integer
        Dim s As String
        Dim lst As New ListClass

        NewBackGroundAndClearAll(w, h, -1)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, w, h, 0, 0, 0, 200)
        DrawMod.DrawTextOutline(g, "Production overview: pick a location to set its production", New Font("Arial", 16, FontStyle.Bold, GraphicsUnit.Pixel), 20, 10)
        g.Dispose()

        sel = -1
        ' Only locations on hexes held by the regime to move, and whose type has a MaxProd above
        ' 0, are listed.
        For loc = 0 To game.Data.LocCounter
            If game.Data.HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime = game.Data.Turn AndAlso game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd > 0 Then
                s = game.Data.LocObj(loc).Name & " (" & game.Data.LocTypeObj(game.Data.LocObj(loc).Type).Name & ")"
                ' The name is cut to 34 characters and padded to 36, so the production columns
                ' line up. A 10-character name gets 26 spaces.
                If Len(s) > 34 Then s = Left(s, 34)
                s &= Space(36 - Len(s))
                For i = 0 To 3
                    ' Slots whose Production is -1 are left out of the row.
                    If game.Data.LocObj(loc).Production(i) > -1 Then
                        s &= game.Data.ItemTypeObj(game.Data.LocObj(loc).Production(i)).Name & " " & Trim(Str(game.Data.LocObj(loc).ProdPercent(i))) & "%   "
                    End If
                Next
                lst.add(s, loc)
                ' The location being edited, EditObj.OrderLoc, is highlighted.
                If loc = game.EditObj.OrderLoc Then sel = lst.ListCount
            End If
        Next
        ' The visible rows come to Int((h - 60) / 16) - 3. With h = 600 that is Int(33.75) - 3 =
        ' 30 rows, and the part is 33 * 16 = 528 pixels high.
        ListId = AddSubPart(New ListSubPartClass(lst, Int((h - 60) / 16) - 3, w - 40, sel, game, True, "LOCATION                            PRODUCTION", False, True, Top, False, 50, True, OwnBitmap, 20, 40), 20, 40, w - 40, (Int((h - 60) / 16)) * 16, 0)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i, value As Integer
        Dim ReturnObj As New WindowReturnClass

        For i = 0 To SubPartCounter
            ' Only the list takes clicks. Any other click returns with the flag false.
            If SubPartID(i) = ListId AndAlso x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                value = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                Top = CType(SubPartList(i), ListSubPartClass).TopItem
                If value > -1 Then
                    ' Picking a location sets OrderType 6 and OrderLoc. It moves the selection to
                    ' the location's hex, selects a unit there and clears the SF selection, then
                    ' sends commands 1 with 5, 2 with 25 and 4 with 44.
                    game.EditObj.OrderType = 6
                    game.EditObj.OrderLoc = value
                    game.SelectX = game.Data.LocObj(value).X
                    game.SelectY = game.Data.LocObj(value).Y
                    game.EditObj.UnitSelected = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, True, 1)
                    game.EditObj.SFSelected = -1
                    DoStuff()
                    ReturnObj.AddCommand(1, 5)
                    ReturnObj.AddCommand(2, 25)
                    ReturnObj.AddCommand(4, 44)
                Else
                    SubPartFlag(i) = True
                End If
                ReturnObj.SetFlag(True)
                Return ReturnObj
            End If
        Next
        ReturnObj.SetFlag(False)
        Return ReturnObj
    End Function

End Class
