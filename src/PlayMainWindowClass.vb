''' <summary>
''' The side panel of the play screen (refresh code 18): the minimap, the selected hex, the units
''' in it that the regime to move can see (a click selects one as EditObj.UnitSelected), the
''' selected unit's state, and buttons to its sub-formations and to research (screen 8).
''' </summary>
Public Class PlayMainWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Sub-part ids returned by AddSubPart, which HandleMouseClick matches against the clicked
    ''' part. The unit list, Sub-formations and Research parts are not always added, so DoStuff sets
    ''' their ids back to 0 on every rebuild and no id from an earlier layout stays in use.
    ''' </summary>
    Dim MiniMapId As Integer
    Dim UnitListId As Integer
    Dim UnitListObj As ListClass
    Dim SFButtonId As Integer
    Dim ResearchId As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tMode As Integer)
        MyBase.New(tGame, 220, tGame.ScreenHeight - 245, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
        DoStuff()
    End Sub

    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole panel from game state. It clears the panel and adds the minimap. If a hex
    ''' is selected it adds the hex's name, owner, landscape and visible units. If a unit on the map
    ''' is selected it adds that unit's figures. The two buttons are added last. It runs from the
    ''' constructor, from DoRefresh and after each click that changes the selection, so the panel
    ''' always follows game.SelectX, game.SelectY and EditObj.UnitSelected.
    ''' </summary>
    Sub DoStuff()
        Dim i, unr, sel As Integer
        Dim s As String
        Dim x As Integer = game.SelectX
        Dim y As Integer = game.SelectY
        Dim InfoListObj As ListClass

        NewBackGroundAndClearAll(220, game.ScreenHeight - 245, -1)
        UnitListId = 0
        SFButtonId = 0
        ResearchId = 0

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        MiniMapId = AddSubPart(New MiniMapPartClass(game, False, 200, 150, False, True), 10, 10, 200, 150, 0)
        ' The frame starts one pixel outside the 200 by 150 minimap placed at 10,10, so it
        ' encloses it.
        DrawRectangle(g, 9, 9, 201, 151, 255, 255, 255, 255, 1)
        g.Dispose()

        ' A coordinate of -1 means no hex is selected, and then the hex text and the unit list are
        ' left out. UnitListId stays 0 in that case.
        If x > -1 And y > -1 And x <= game.Data.MapWidth And y <= game.Data.MapHeight Then
            s = game.HandyFunctionsObj.GetHexName(x, y) & " (" & Trim(Str(x)) & "," & Trim(Str(y)) & ")"
            AddSubPart(New TextPartClass(s, New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 200, 20, False, -1, "", True, False), 10, 165, 200, 20, 0)
            ' A Regime of -1 means no regime holds the hex.
            If game.Data.HexObj(x, y).Regime = -1 Then
                s = "Unoccupied"
            Else
                s = game.Data.RegimeObj(game.Data.HexObj(x, y).Regime).Name
            End If
            s = s & ", " & game.Data.LandscapeTypeObj(game.Data.HexObj(x, y).LandscapeType).Name
            AddSubPart(New TextPartClass(s, New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel), 200, 18, False, -1, "", False, False), 10, 185, 200, 18, 0)

            UnitListObj = New ListClass
            ' sel stays -1 when the selected unit is not in this hex or cannot be seen, so no row
            ' is highlighted.
            sel = -1
            ' The loop includes UnitCounter itself. It does not run at all when UnitCounter is
            ' below 0.
            For i = 0 To game.Data.HexObj(x, y).UnitCounter
                unr = game.Data.HexObj(x, y).UnitList(i)
                ' In round 0 every unit in the hex is listed. From round 1 on, only units for
                ' which CanWeSeeUnit returns more than 0 for the regime to move are listed.
                If game.Data.Round = 0 OrElse game.HandyFunctionsObj.CanWeSeeUnit(unr, game.Data.Turn) > 0 Then
                    ' This is read before the add, so ListCount + 1 equals ListCount after the
                    ' add. That is the same index the other lists record after adding a row.
                    If unr = game.EditObj.UnitSelected Then sel = UnitListObj.ListCount + 1
                    UnitListObj.add(game.Data.UnitObj(unr).Name, unr)
                End If
            Next
            UnitListId = AddSubPart(New ListSubPartClass(UnitListObj, 7, 200, sel, game, False, "UNITS IN HEX", True, True, 0, False, 50, True, OwnBitmap, 10, 210), 10, 210, 200, 160, 0)
        End If

        ' The selected unit is shown whether or not it is in the selected hex. The range check and
        ' X > -1 keep units that are off the map or out of range out of the info list.
        unr = game.EditObj.UnitSelected
        If unr > -1 And unr <= game.Data.UnitCounter Then
            If game.Data.UnitObj(unr).X > -1 Then
                InfoListObj = New ListClass
                InfoListObj.add("Regime", -1, game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Name)
                ' An HQ above -1 names that unit's HQ. Otherwise the unit is reported as being an
                ' HQ itself, or as having none.
                If game.Data.UnitObj(unr).HQ > -1 Then
                    InfoListObj.add("HQ", -1, game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Name)
                ElseIf game.Data.UnitObj(unr).IsHQ Then
                    InfoListObj.add("HQ", -1, "is HQ")
                Else
                    InfoListObj.add("HQ", -1, "none")
                End If
                InfoListObj.add("Action points", -1, Trim(Str(game.HandyFunctionsObj.GetLowestAp(unr, False))))
                InfoListObj.add("Readiness", -1, Trim(Str(game.HandyFunctionsObj.GetAverageRdn(unr))) & "%")
                InfoListObj.add("Morale", -1, Trim(Str(game.HandyFunctionsObj.GetAverageMor(unr))) & "%")
                InfoListObj.add("Experience", -1, Trim(Str(game.HandyFunctionsObj.GetAverageXp(unr))) & "%")
                InfoListObj.add("Entrenchment", -1, Trim(Str(game.HandyFunctionsObj.GetAverageEntrench(unr))))
                InfoListObj.add("Power points", -1, Trim(Str(game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True))))
                InfoListObj.add("Engineering", -1, Trim(Str(game.HandyFunctionsObj.GetUnitEP(unr))))
                InfoListObj.add("Supply", -1, Trim(Str(game.HandyFunctionsObj.UnitSupplyStore(unr))))
                AddSubPart(New ListSubPartClass(InfoListObj, 9, 200, -1, game, False, UCase(game.Data.UnitObj(unr).Name), True, False, 0, True, 80, True, OwnBitmap, 10, 380), 10, 380, 200, 192, 0)
                ' Sub-formations only appears after round 0, and only for a unit of the regime
                ' whose turn it is.
                If game.Data.Round > 0 And game.Data.UnitObj(unr).Regime = game.Data.Turn Then
                    SFButtonId = AddSubPart(New TextButtonPartClass("Sub-formations", 200, "Show the unit's sub-formations", OwnBitmap, 10, 580), 10, 580, 200, 35, 1)
                End If
            End If
        End If

        If game.Data.Round > 0 Then
            ResearchId = AddSubPart(New TextButtonPartClass("Research", 200, "Buy research for your regime", OwnBitmap, 10, 620), 10, 620, 200, 35, 1)
        End If
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i, nr As Integer
        Dim ReturnObj As New WindowReturnClass
        For i = 0 To SubPartCounter
            ' The bounds are strict, so a click exactly on a part's edge misses it. A hit on a
            ' part whose id matches no case lets the loop go on to the next part.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Select Case SubPartID(i)
                    Case MiniMapId
                        ' A result above -1 from the minimap leads to picking a unit in the hex at
                        ' game.SelectX, game.SelectY as those stand after the minimap's Click.
                        If SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b) > -1 Then
                            SelectUnit(game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, True, b), ReturnObj)
                        End If
                        ' The panel is rebuilt even when no unit was picked, so the hex text
                        ' follows the minimap.
                        DoStuff()
                        ReturnObj.SetFlag(True)
                        Return ReturnObj
                    Case UnitListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        If nr > -1 Then
                            SelectUnit(nr, ReturnObj)
                            DoStuff()
                        Else
                            ' A click that selects no row only sets the list's flag and does not
                            ' rebuild the panel.
                            SubPartFlag(i) = True
                        End If
                        ReturnObj.SetFlag(True)
                        Return ReturnObj
                    Case SFButtonId
                        ' Both buttons ask for screen 8. Only Research sets OrderType 23 first,
                        ' which is the order type under which screen 8 shows research.
                        ReturnObj.AddCommand(3, 8)
                        Return ReturnObj
                    Case ResearchId
                        game.EditObj.OrderType = 23
                        ReturnObj.AddCommand(3, 8)
                        Return ReturnObj
                End Select
            End If
        Next
        Return ReturnObj
    End Function

    ''' <summary>Makes nr the selected unit (a new unit drops the SF selection) and asks for the map, bottom panel and order bar again.</summary>
    Private Sub SelectUnit(ByVal nr As Integer, ByVal r As WindowReturnClass)
        If nr <> game.EditObj.UnitSelected Then game.EditObj.SFSelected = -1
        game.EditObj.UnitSelected = nr
        r.AddCommand(4, 12)
        r.AddCommand(4, 20)
        r.AddCommand(4, 44)
    End Sub

End Class
