''' <summary>
''' The editor panel of screen 2, laid over the lowest 100 pixels of the map window: four info
''' lines, a list of the scenario's type lists, the entries of the chosen list and text buttons.
''' The buttons set the pencil that MapWindowClass applies on a map click, place and move units,
''' add, remove and rename types through DataClass, resize the map, save, start play and go back
''' to the menu.
''' </summary>
Public Class EditorWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' The list of the eleven CatName entries, rebuilt on each DoStuff. Each list entry carries its
    ''' index as its value, so a click returns the index straight into Category.
    ''' </summary>
    Dim CatListObj As ListClass
    ''' <summary>
    ''' Subpart ID of the category list. HandleMouseClick compares it with SubPartID, and it gets a
    ''' new value each time the panel is rebuilt.
    ''' </summary>
    Dim CatListId As Integer
    Dim ItemListObj As ListClass
    Dim ItemListId As Integer
    ''' <summary>
    ''' 0 means no description line yet. ShowDescript removes a subpart only when this is above 0.
    ''' </summary>
    Dim DescriptId As Integer
    ''' <summary>The chosen list, an index into CatName, and the chosen entry in it (-1 for none).</summary>
    Dim Category As Integer
    ''' <summary>
    ''' -1 blocks Remove, Rename, Pencil, Move cost and Place unit; each of them shows a prompt in
    ''' Feedback instead.
    ''' </summary>
    Dim ItemNr As Integer = -1
    ''' <summary>
    ''' Message drawn on the fourth info line. It is cleared on every click that hits a subpart and
    ''' is shown at the next DoStuff.
    ''' </summary>
    Dim Feedback As String = ""
    ''' <summary>
    ''' Category indexes this array. The order 0 to 10 must match the Select Case branches in
    ''' ItemCount, ItemName, SetItemName, AddItem and RemoveItem, and the button handlers that test
    ''' Category 1 and 2.
    ''' </summary>
    Dim CatName() As String = {"Regimes", "SF types", "Landscape types", "Road types", "River types", "Location types", "People", "Item types", "Research", "Action cards", "Events"}

    ''' <summary>
    ''' Subpart IDs of the buttons, handed out again by AddButton on every DoStuff, so they are only
    ''' valid for the panel currently built.
    ''' </summary>
    Dim BAdd, BRemove, BRename, BPencil, BMode, BNoPencil As Integer
    Dim BBridge, BArea, BSprite, BMoveCost, BPlaceUnit, BMoveUnit As Integer
    Dim BAddX, BAddXLeft, BRemoveX, BRemoveXLeft, BSave, BStart As Integer
    Dim BAddY, BAddYTop, BRemoveY, BRemoveYTop, BBack As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, 365, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
        DoStuff()
    End Sub

    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole panel: it clears the bitmap, draws the info lines and re-adds the
    ''' description line, both lists and every button. It runs on construction, on refresh and after
    ''' each click that is handled.
    ''' </summary>
    Sub DoStuff()
        Dim i As Integer
        Dim s As String
        Dim f As New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)

        NewBackGroundAndClearAll(game.ScreenWidth, 365, -1)
        ' The clear above has just dropped all subparts, so the stale ID is reset. This keeps
        ' ShowDescript from removing a part by an old number.
        DescriptId = 0
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, game.ScreenWidth, 365, 0, 0, 0, 200)
        ' MapWidth and MapHeight are highest indices, so 1 is added to each. For example, MapWidth
        ' 49 and MapHeight 39 print "50 x 40 hexes".
        DrawText(g, "Scenario Editor: " & game.Data.Name & " (" & Trim(Str(game.Data.MapWidth + 1)) & " x " & Trim(Str(game.Data.MapHeight + 1)) & " hexes)", New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel), 10, 2)
        s = "No hex selected."
        ' The selection can lie outside the map after a resize removes columns or rows. The bounds
        ' are checked before HexObj is read.
        If game.SelectX > -1 And game.SelectY > -1 And game.SelectX <= game.Data.MapWidth And game.SelectY <= game.Data.MapHeight Then
            s = "Hex " & game.HandyFunctionsObj.GetHexName(game.SelectX, game.SelectY) & " (" & Trim(Str(game.SelectX)) & "," & Trim(Str(game.SelectY)) & ")"
            ' Regime -1 means an unowned hex, which gets no owner text.
            If game.Data.HexObj(game.SelectX, game.SelectY).Regime > -1 Then s &= ", owner " & game.Data.RegimeObj(game.Data.HexObj(game.SelectX, game.SelectY).Regime).Name
            If game.EditObj.UnitSelected > -1 Then s &= ", unit " & game.Data.UnitObj(game.EditObj.UnitSelected).Name
        End If
        DrawText(g, s, f, 10, 21)
        DrawText(g, PencilText(), f, 10, 40)
        DrawText(g, Feedback, f, 10, 59)
        g.Dispose()
        ShowDescript()

        CatListObj = New ListClass
        ' 0 to 10 covers the eleven CatName entries.
        For i = 0 To 10
            CatListObj.add(CatName(i), i)
        Next
        ' Category is passed as the selected entry, so the highlight follows the chosen list
        ' across rebuilds.
        CatListId = AddSubPart(New ListSubPartClass(CatListObj, 10, 200, Category, game, False, "Lists", True, True, 0, False, 50, True, Nothing, -1, -1), 10, 105, 200, 208, 0)
        ItemListObj = New ListClass
        ' Entries are prefixed with their index, for example "3 Forest". When ItemCount is 0, the
        ' list is empty.
        For i = 0 To ItemCount() - 1
            ItemListObj.add(Trim(Str(i)) & " " & ItemName(i), i)
        Next
        ' ItemNr -1 leaves the entry list with nothing highlighted. The list title is the name of
        ' the chosen category.
        ItemListId = AddSubPart(New ListSubPartClass(ItemListObj, 12, 300, ItemNr, game, False, CatName(Category), True, True, 0, False, 50, True, Nothing, -1, -1), 220, 105, 300, 240, 0)

        BAdd = AddButton("Add", 0, 0)
        BRemove = AddButton("Remove", 0, 1)
        BRename = AddButton("Rename", 0, 2)
        BPencil = AddButton("Pencil", 0, 3)
        ' The label shows the current mode. The BMode handler flips it, and the next rebuild
        ' relabels the button.
        If game.EditObj.PencilMode = 0 Then
            BMode = AddButton("Mode: one hex", 0, 4)
        Else
            BMode = AddButton("Mode: fill", 0, 4)
        End If
        BNoPencil = AddButton("No pencil", 0, 5)
        BBridge = AddButton("Bridge pencil", 1, 0)
        BArea = AddButton("Area code pencil", 1, 1)
        BSprite = AddButton("Next sprite", 1, 2)
        BMoveCost = AddButton("Move cost", 1, 3)
        BPlaceUnit = AddButton("Place unit", 1, 4)
        BMoveUnit = AddButton("Move unit", 1, 5)
        BAddX = AddButton("Add column right", 2, 0)
        BAddXLeft = AddButton("Add column left", 2, 1)
        BRemoveX = AddButton("Remove column right", 2, 2)
        BRemoveXLeft = AddButton("Remove column left", 2, 3)
        BSave = AddButton("Save scenario", 2, 4)
        BStart = AddButton("Start play", 2, 5)
        BAddY = AddButton("Add row bottom", 3, 0)
        BAddYTop = AddButton("Add row top", 3, 1)
        BRemoveY = AddButton("Remove row bottom", 3, 2)
        BRemoveYTop = AddButton("Remove row top", 3, 3)
        BBack = AddButton("Back to menu", 3, 4)
    End Sub

    Function AddButton(ByVal text As String, ByVal col As Integer, ByVal row As Integer) As Integer
        ' Buttons form a grid of 170x35 cells at x = 540 + col * 175 and y = 105 + row * 42. For
        ' example, col 2, row 3 lands at (890, 231), and row 5 ends at y 350, inside the 365-pixel
        ' panel.
        Return AddSubPart(New TextButtonPartClass(text, 170, "", Nothing, -1, -1, False, False), 540 + col * 175, 105 + row * 42, 170, 35, 1)
    End Function

    ''' <summary>
    ''' The line under the info lines with EditObj.CurrentDescript, which the map writes on hover
    ''' (code 29); replaced on its own so a mouse move does not rebuild the panel.
    ''' </summary>
    Public Sub ShowDescript()
        ' The old line is removed first, so repeated hover updates replace the line instead of
        ' stacking text parts.
        If DescriptId > 0 Then RemoveSubPart(DescriptId)
        DescriptId = AddSubPart(New TextPartClass(game.EditObj.CurrentDescript, New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 900, 19, False, -1, "", False, False), 10, 78, 900, 19, 0)
    End Sub

    Function PencilText() As String
        Dim s As String
        ' Pencil codes handled here are 1 landscape, 2 road, 3 owner, 4 location, 5 river, 6
        ' bridge and 9 area code. Any other code, 0 included, returns early without a mode suffix.
        Select Case game.EditObj.PencilType
            Case 1
                ' PencilData1 indexes the landscape type and PencilData2 is its sprite, which the
                ' Next sprite button steps.
                s = "Landscape " & game.Data.LandscapeTypeObj(game.EditObj.PencilData1).Name & ", sprite " & Trim(Str(game.EditObj.PencilData2))
            Case 2
                s = "Road " & game.Data.RoadTypeObj(game.EditObj.PencilData1).Name & " (right click sets the start hex)"
            Case 3
                s = "Owner " & game.Data.RegimeObj(game.EditObj.PencilData1).Name
            Case 4
                s = "Location " & game.Data.LocTypeObj(game.EditObj.PencilData1).Name
            Case 5
                s = "River " & game.Data.RiverTypeObj(game.EditObj.PencilData1).Name & " (right click sets the start hex)"
            Case 6
                s = "Bridge (right click sets the start hex)"
            Case 9
                ' Slot and value come from the two prompts of the Area code pencil button.
                s = "Area code slot " & Trim(Str(game.EditObj.PencilData1)) & " value " & Trim(Str(game.EditObj.PencilData2))
            Case Else
                Return "Pencil: none, a click selects a hex."
        End Select
        If game.EditObj.PencilMode = 0 Then
            s &= ", one hex"
        Else
            s &= ", fill"
        End If
        Return "Pencil: " & s
    End Function

    ''' <summary>Number of entries in the chosen list.</summary>
    Function ItemCount() As Integer
        ' Each counter holds the highest index, so adding 1 gives the count; a counter of -1 gives
        ' 0 entries. A Category outside 0 to 10 also yields 0.
        Select Case Category
            Case 0 : Return game.Data.RegimeCounter + 1
            Case 1 : Return game.Data.SFTypeCounter + 1
            Case 2 : Return game.Data.LandscapeTypeCounter + 1
            Case 3 : Return game.Data.RoadTypeCounter + 1
            Case 4 : Return game.Data.RiverTypeCounter + 1
            Case 5 : Return game.Data.LocTypeCounter + 1
            Case 6 : Return game.Data.PeopleCounter + 1
            Case 7 : Return game.Data.ItemTypeCounter + 1
            Case 8 : Return game.Data.ResearchCounter + 1
            Case 9 : Return game.Data.ActionCardCounter + 1
            Case 10 : Return game.Data.EventCounter + 1
        End Select
        Return 0
    End Function

    Function ItemName(ByVal nr As Integer) As String
        Select Case Category
            Case 0 : Return game.Data.RegimeObj(nr).Name
            Case 1 : Return game.Data.SFTypeObj(nr).Name
            Case 2 : Return game.Data.LandscapeTypeObj(nr).Name
            Case 3 : Return game.Data.RoadTypeObj(nr).Name
            Case 4 : Return game.Data.RiverTypeObj(nr).Name
            Case 5 : Return game.Data.LocTypeObj(nr).Name
            Case 6 : Return game.Data.PeopleObj(nr).Name
            Case 7 : Return game.Data.ItemTypeObj(nr).Name
            Case 8 : Return game.Data.ResearchObj(nr).Name
            ' Action cards carry a Title instead of a Name, both here and in SetItemName.
            Case 9 : Return game.Data.ActionCardObj(nr).Title
            Case 10 : Return game.Data.EventObj(nr).Name
        End Select
        Return ""
    End Function

    Sub SetItemName(ByVal nr As Integer, ByVal name As String)
        Select Case Category
            Case 0 : game.Data.RegimeObj(nr).Name = name
            Case 1 : game.Data.SFTypeObj(nr).Name = name
            Case 2 : game.Data.LandscapeTypeObj(nr).Name = name
            Case 3 : game.Data.RoadTypeObj(nr).Name = name
            Case 4 : game.Data.RiverTypeObj(nr).Name = name
            Case 5 : game.Data.LocTypeObj(nr).Name = name
            Case 6 : game.Data.PeopleObj(nr).Name = name
            Case 7 : game.Data.ItemTypeObj(nr).Name = name
            Case 8 : game.Data.ResearchObj(nr).Name = name
            Case 9 : game.Data.ActionCardObj(nr).Title = name
            Case 10 : game.Data.EventObj(nr).Name = name
        End Select
    End Sub

    Sub AddItem()
        Select Case Category
            Case 0 : game.Data.AddRegime()
            Case 1 : game.Data.AddSFType()
            Case 2 : game.Data.AddLandscapeType()
            Case 3 : game.Data.AddRoadType()
            Case 4 : game.Data.AddRiverType()
            Case 5 : game.Data.AddLocType()
            Case 6 : game.Data.AddPeople()
            Case 7 : game.Data.AddItemType()
            Case 8 : game.Data.AddResearch()
            Case 9 : game.Data.AddActionCard()
            Case 10 : game.Data.AddEvent()
        End Select
        ' ItemCount() - 1 is the last index after the add. For example, a counter of 4 becomes 5
        ' and ItemNr becomes 5.
        ItemNr = ItemCount() - 1
    End Sub

    ''' <summary>
    ''' DataClass's Remove calls re-point what used the entry (Change*Nr), and may remove units,
    ''' so the unit selection and a pencil that may name the entry are dropped.
    ''' </summary>
    Sub RemoveItem()
        ' Callers only reach this with ItemNr above -1.
        Select Case Category
            Case 0 : game.Data.RemoveRegime(ItemNr)
            Case 1 : game.Data.RemoveSFType(ItemNr)
            Case 2 : game.Data.RemoveLandscapeType(ItemNr)
            Case 3 : game.Data.RemoveRoadType(ItemNr)
            Case 4 : game.Data.RemoveRiverType(ItemNr)
            Case 5 : game.Data.RemoveLocType(ItemNr)
            Case 6 : game.Data.RemovePeople(ItemNr)
            Case 7 : game.Data.RemoveItemType(ItemNr)
            Case 8 : game.Data.RemoveResearch(ItemNr)
            Case 9 : game.Data.RemoveActionCard(ItemNr)
            Case 10 : game.Data.RemoveEvent(ItemNr)
        End Select
        ' Removal can shift the indices after the removed entry, so the list selection is cleared
        ' rather than left pointing elsewhere.
        ItemNr = -1
        game.EditObj.UnitSelected = -1
        game.EditObj.PencilType = 0
    End Sub

    ''' <summary>
    ''' A new unit of the hex owner on the selected hex (NewUnit refuses an unowned hex), with qty
    ''' troops of the chosen SF type and the owner's people.
    ''' </summary>
    Sub PlaceUnit(ByVal qty As Integer)
        ' On success, r.Data holds the new unit's number, which the following lines use as its
        ' index in UnitObj.
        Dim r As OrderResult = game.ProcessingObj.NewUnit(game.SelectX, game.SelectY, False, -1)
        If Not r.OK Then
            Feedback = "A unit can only be placed on a hex with an owner."
            Exit Sub
        End If
        ' ItemNr is an SF type index here, because the Place unit handler requires Category 1. The
        ' people value is read from the unit's own regime.
        game.HandyFunctionsObj.AddTroops(r.Data, ItemNr, game.Data.RegimeObj(game.Data.UnitObj(r.Data).Regime).People, qty, 0, 100, 100, 100)
        ' Selecting the new unit lets Move unit work on it straight away.
        game.EditObj.UnitSelected = r.Data
        Feedback = "Placed " & game.Data.UnitObj(r.Data).Name & "."
    End Sub

    ''' <summary>
    ''' After a resize the scratch maps and the minimap are rebuilt at the new size, as the loaders
    ''' do.
    ''' </summary>
    Sub MapResized()
        ' Array bounds are inclusive, so MapWidth 49 gives 50 columns, matching the hex indices
        ' used elsewhere.
        game.EditObj.TempValue = New Integer(game.Data.MapWidth, game.Data.MapHeight) {}
        game.EditObj.TempValue2 = New Integer(game.Data.MapWidth, game.Data.MapHeight) {}
        game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, False, False, True, False)
    End Sub

    ''' <summary>The reverse of the load path: serialize, then zip in place.</summary>
    Sub SaveScenario(ByVal path As String)
        ' The order matters: serialize writes the file first, then ZipFile works on that same
        ' path.
        game.Data.serialize(path)
        game.HandyFunctionsObj.ZipFile(path)
        Feedback = "Saved " & path
    End Sub

    ''' <summary>
    ''' Finds the first subpart that contains the point and acts on its ID. It then rebuilds the
    ''' panel and sets the redraw flag. A click that hits no subpart returns an empty, unflagged
    ''' result.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i As Integer
        Dim value As Integer
        Dim s As String
        Dim ReturnObj As New WindowReturnClass

        For i = 0 To SubPartCounter
            ' The comparisons are strict, so a click on a part's exact edge pixel counts as a
            ' miss.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Feedback = ""
                Select Case SubPartID(i)
                    Case CatListId
                        ' The list receives coordinates relative to itself. -1 means no entry was
                        ' chosen, and the method returns without a rebuild.
                        value = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        ReturnObj.SetFlag(True)
                        If value = -1 Then Return ReturnObj
                        Category = value
                        ' An entry index from the previous list means nothing in the new one.
                        ItemNr = -1
                    Case ItemListId
                        value = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        ReturnObj.SetFlag(True)
                        If value = -1 Then Return ReturnObj
                        ItemNr = value
                    Case BAdd
                        AddItem()
                    Case BRemove
                        If ItemNr = -1 Then
                            Feedback = "Pick an entry in the list first."
                        Else
                            RemoveItem()
                            ' The same command is sent by the resize and Place unit paths after
                            ' the data changes.
                            ReturnObj.AddCommand(4, 12)
                        End If
                    Case BRename
                        If ItemNr = -1 Then
                            Feedback = "Pick an entry in the list first."
                        Else
                            ' A cancelled or emptied box returns "", which keeps the old name, so
                            ' a name can never be set empty.
                            s = InputBox("Give the new name...", , ItemName(ItemNr))
                            If s <> "" Then SetItemName(ItemNr, s)
                        End If
                    Case BPencil
                        If ItemNr = -1 Then
                            Feedback = "Pick an entry in the list first."
                        Else
                            ' PencilData2 0 starts a landscape pencil at its first sprite. For the
                            ' other categories that have a pencil it is set but not used.
                            game.EditObj.PencilData1 = ItemNr
                            game.EditObj.PencilData2 = 0
                            ' Maps the category to a pencil code: regimes 3 (owner), landscape 2
                            ' to 1, roads 3 to 2, rivers 4 to 5, locations 5 to 4.
                            Select Case Category
                                Case 0 : game.EditObj.PencilType = 3
                                Case 2 : game.EditObj.PencilType = 1
                                Case 3 : game.EditObj.PencilType = 2
                                Case 4 : game.EditObj.PencilType = 5
                                Case 5 : game.EditObj.PencilType = 4
                                Case Else : Feedback = "Only regimes, landscape, road, river and location types have a pencil."
                            End Select
                        End If
                    Case BMode
                        ' 1 - mode flips 0 and 1, so the value never leaves that pair.
                        game.EditObj.PencilMode = 1 - game.EditObj.PencilMode
                    Case BNoPencil
                        game.EditObj.PencilType = 0
                    Case BBridge
                        game.EditObj.PencilType = 6
                    Case BArea
                        s = InputBox("Give the area code slot (0-9)...", , "0")
                        ' A cancel gives "" and leaves the pencil unchanged. Val reads leading
                        ' digits and yields 0 for text without them, so "x" selects slot 0. A
                        ' cancelled value prompt likewise gives value 0.
                        If s <> "" AndAlso Val(s) >= 0 And Val(s) <= 9 Then
                            game.EditObj.PencilData1 = CInt(Val(s))
                            game.EditObj.PencilData2 = CInt(Val(InputBox("Give the area code value...", , "1")))
                            game.EditObj.PencilType = 9
                        End If
                    Case BSprite
                        If game.EditObj.PencilType = 1 Then
                            game.EditObj.PencilData2 += 1
                            ' The sprite number wraps to 0 past BasicSpriteCounter. For example, a
                            ' counter of 3 cycles 0, 1, 2, 3, 0.
                            If game.EditObj.PencilData2 > game.Data.LandscapeTypeObj(game.EditObj.PencilData1).BasicSpriteCounter Then game.EditObj.PencilData2 = 0
                        Else
                            Feedback = "Only a landscape pencil has sprites."
                        End If
                    Case BMoveCost
                        ' A new landscape type starts impassable (MoveCost 9999), so the designer
                        ' gives one cost for the move types 0 to 19 the type's constructor sets.
                        If Category <> 2 Or ItemNr = -1 Then
                            Feedback = "Pick a landscape type first."
                        Else
                            s = InputBox("Give the move cost (all move types)...", , Str(game.Data.LandscapeTypeObj(ItemNr).MoveCost(0)))
                            If s <> "" Then
                                ' value is reused as the move-type index, 0 to 19.
                                For value = 0 To 19
                                    game.Data.LandscapeTypeObj(ItemNr).MoveCost(value) = CInt(Val(s))
                                Next
                            End If
                        End If
                    Case BPlaceUnit
                        If Category <> 1 Or ItemNr = -1 Then
                            Feedback = "Pick an SF type first."
                        ElseIf game.SelectX < 0 Or game.SelectY < 0 Then
                            Feedback = "Select a hex first."
                        Else
                            s = InputBox("Give the number of troops...", , "10")
                            ' A cancel or a number below 1 places nothing, yet the command after
                            ' it is still sent.
                            If Val(s) >= 1 Then PlaceUnit(CInt(Val(s)))
                            ReturnObj.AddCommand(4, 12)
                        End If
                    Case BMoveUnit
                        If game.EditObj.UnitSelected = -1 Then
                            Feedback = "Select a unit first."
                        Else
                            ' The next map click moves the unit; the pencil is dropped so that
                            ' click changes nothing else. The map draws attack arrows from
                            ' TempAttack during OrderType 1; the editor move has none.
                            game.EditObj.PencilType = 0
                            ' The third dimension 0 to 5 gives six flags per hex, all False, so no
                            ' arrows are drawn.
                            game.EditObj.TempAttack = New Boolean(game.Data.MapWidth, game.Data.MapHeight, 5) {}
                            game.EditObj.OrderType = 1
                            game.EditObj.OrderUnit = game.EditObj.UnitSelected
                            Feedback = "Click the hex to move the unit to."
                        End If
                    Case BAddX, BAddXLeft, BRemoveX, BRemoveXLeft, BAddY, BAddYTop, BRemoveY, BRemoveYTop
                        ' Each button changes the map by exactly one column or row. The row-top
                        ' buttons call the functions named with Left.
                        If SubPartID(i) = BAddX Then game.HandyFunctionsObj.AddXToMap(1)
                        If SubPartID(i) = BAddXLeft Then game.HandyFunctionsObj.AddXToMapLeft(1)
                        If SubPartID(i) = BRemoveX Then game.HandyFunctionsObj.RemoveXToMap(1)
                        If SubPartID(i) = BRemoveXLeft Then game.HandyFunctionsObj.RemoveXToMapLeft(1)
                        If SubPartID(i) = BAddY Then game.HandyFunctionsObj.AddYToMap(1)
                        If SubPartID(i) = BAddYTop Then game.HandyFunctionsObj.AddYToMapLeft(1)
                        If SubPartID(i) = BRemoveY Then game.HandyFunctionsObj.RemoveYToMap(1)
                        If SubPartID(i) = BRemoveYTop Then game.HandyFunctionsObj.RemoveYToMapLeft(1)
                        ' Every resize path goes through MapResized, so the scratch arrays always
                        ' match the new map bounds before the map draws.
                        MapResized()
                        ReturnObj.AddCommand(4, 12)
                    Case BSave
                        ' The dialog opens in the scenarios folder under AppPath. An empty result
                        ' means nothing is saved.
                        s = game.HandyFunctionsObj.SaveSomething("Scenario file (*.pt2)|*.pt2|Master File (*.ptmaster)|*.ptmaster|Hidden File (*.pthidden)|*.pthidden", "Save the scenario as...", game.AppPath & "scenarios\", False)
                        If Len(s) > 0 Then SaveScenario(s)
                    Case BStart
                        ' Round 1 and Turn 0 start play from the first regime, which is the Turn
                        ' index, with InTurn and Phase reset. The method returns at once, skipping
                        ' a rebuild of a panel that is being left.
                        game.Data.Round = 1
                        game.Data.Turn = 0
                        game.Data.InTurn = False
                        game.EditObj.Phase = -1
                        ReturnObj.AddCommand(3, 4)
                        Return ReturnObj
                    Case BBack
                        ' This flag makes FirstScreenClass open the main menu rather than the
                        ' loaded-scenario window.
                        game.EditObj.ShowInitialMenu = True
                        ReturnObj.AddCommand(3, 1)
                        Return ReturnObj
                    Case Else
                        ' Parts without a handler, such as the description line, return without a
                        ' rebuild.
                        Return ReturnObj
                End Select
                ' The rebuild refreshes the info lines, the pencil text, the button labels and
                ' Feedback after the change.
                DoStuff()
                ReturnObj.SetFlag(True)
                Return ReturnObj
            End If
        Next
        Return ReturnObj
    End Function

End Class
