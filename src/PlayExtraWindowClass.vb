''' <summary>
''' The default bottom panel of the play screen: turn info, the launcher buttons for the other
''' bottom panels and screens, and the regime's hand of action cards.
''' </summary>
Public Class PlayExtraWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' True while the big map fills the map slot. Kept over rebuilds of this panel, since another
    ''' bottom panel may replace it while the big map is shown.
    ''' </summary>
    Shared BigMapOn As Boolean

    ''' <summary>
    ''' Ids of the buttons added on every build; each DoStuff assigns them again.
    ''' </summary>
    Dim EndTurnId As Integer
    Dim SaveId As Integer
    Dim PrefsId As Integer
    Dim HistoryId As Integer
    Dim StatsId As Integer
    Dim ProdId As Integer
    ''' <summary>
    ''' FlapId, BigMapId, BackMapId and SupplyId belong to buttons shown only in some states, so
    ''' DoStuff sets them to 0 before deciding which to add.
    ''' </summary>
    Dim FlapId As Integer
    Dim BigMapId As Integer
    Dim BackMapId As Integer
    Dim SupplyId As Integer
    Dim BuildId As Integer
    Dim NewUnitId As Integer
    Dim TransferId As Integer
    Dim AirSupplyId As Integer
    Dim StrategicId As Integer
    Dim ResearchId As Integer
    Dim DipId As Integer
    Dim PlayCardId As Integer
    Dim MoreCardsId As Integer
    ''' <summary>
    ''' Sub-part ids of the four card slots; a slot with no card keeps 0.
    ''' </summary>
    Dim CardId(3) As Integer
    ''' <summary>Hand index of the first card shown, and of the picked card (-1 = none).</summary>
    Dim CardTop As Integer
    ''' <summary>
    ''' CardPick is a hand index, not a slot number, and More Cards resets it to -1.
    ''' </summary>
    Dim CardPick As Integer = -1

    Public Sub New(ByRef tGame As GameClass, ByRef tBackground As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        ' The panel is 1024 by 200 on the given background at bx, by; DoStuff builds it right
        ' away.
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, False, "", True, tBackground, bx, by)
        DoStuff()
    End Sub

    ''' <summary>
    ''' A refresh rebuilds the whole panel exactly as the constructor does.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    Sub DoStuff()
        Dim i, unr, reg As Integer
        Dim s As String
        Dim tmpbmp As Bitmap

        ' Every rebuild clears the parts, so all ids from the previous build are stale; the
        ' optional ones are zeroed next, since they are set only when their button is added.
        NewBackGroundAndClearAll(1024, 200, -1)
        For i = 0 To 3
            CardId(i) = 0
        Next
        PlayCardId = 0
        MoreCardsId = 0
        FlapId = 0
        BigMapId = 0
        BackMapId = 0
        SupplyId = 0

        ' The panel always shows the regime whose turn it is.
        reg = game.Data.Turn
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        ' A block is drawn over the whole panel before the text and buttons.
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 100)
        s = game.Data.RegimeObj(reg).Name & " - Round " & Trim(Str(game.Data.Round))
        ' The calendar date is added only when AlternateRound > -1, read from the event functions'
        ' current day, month and year.
        If game.Data.AlternateRound > -1 Then
            s &= " - " & Trim(Str(game.EventRelatedObj.CheckDay(0, 0, 0, 0))) & " " & game.HandyFunctionsObj.GetMonth(game.EventRelatedObj.CheckMonth(0, 0, 0, 0)) & " " & Trim(Str(game.EventRelatedObj.CheckYear(0, 0, 0, 0)))
        End If
        ' The regime's ResPts appear as political points, the same value Play Card compares with a
        ' card's cost.
        s &= " - Political points: " & Trim(Str(game.Data.RegimeObj(reg).ResPts))
        DrawMod.DrawTextOutline(g, s, New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel), 10, 4)

        ' Buttons sit in rows 40 pixels apart at y 28, 68, 108 and 148, with columns every 110
        ' pixels from x 10.
        EndTurnId = AddSubPart(New TextButtonPartClass("End Turn", 105, "End your turn", OwnBitmap, 10, 28, False, True), 10, 28, 105, 35, 1)
        SaveId = AddSubPart(New TextButtonPartClass("Save Game", 105, "Save this game", OwnBitmap, 120, 28, False, False), 120, 28, 105, 35, 1)
        PrefsId = AddSubPart(New TextButtonPartClass("Preferences", 105, "", OwnBitmap, 230, 28, False, False), 230, 28, 105, 35, 1)
        HistoryId = AddSubPart(New TextButtonPartClass("History", 105, "Replay what happened since your last turn", OwnBitmap, 340, 28, False, False), 340, 28, 105, 35, 1)
        StatsId = AddSubPart(New TextButtonPartClass("Statistics", 105, "", OwnBitmap, 450, 28, False, False), 450, 28, 105, 35, 1)

        ProdId = AddSubPart(New TextButtonPartClass("Production", 105, "Pick one of your locations on the map to set its production", OwnBitmap, 10, 68, False, False), 10, 68, 105, 35, 1)
        ' While the big map or the production overview fills the map slot, one wide Normal Map
        ' button replaces Overview and Big Map.
        If BigMapOn Or game.EditObj.ProdFlap Then
            BackMapId = AddSubPart(New TextButtonPartClass("Normal Map", 215, "", OwnBitmap, 120, 68, False, False), 120, 68, 215, 35, 1)
        Else
            FlapId = AddSubPart(New TextButtonPartClass("Overview", 105, "All your producing locations", OwnBitmap, 120, 68, False, False), 120, 68, 105, 35, 1)
            BigMapId = AddSubPart(New TextButtonPartClass("Big Map", 105, "", OwnBitmap, 230, 68, False, False), 230, 68, 105, 35, 1)
        End If
        unr = game.EditObj.UnitSelected
        ' Three states: with the layer on, Supply Off; with an own HQ selected, Supply On;
        ' otherwise a disabled Supply On with no stored id, so a click on it is not handled.
        If game.EditObj.LayerSupplyOn Then
            SupplyId = AddSubPart(New TextButtonPartClass("Supply Off", 105, "Hide the supply layer", OwnBitmap, 340, 68, False, False), 340, 68, 105, 35, 1)
        ElseIf unr > -1 AndAlso game.Data.UnitObj(unr).IsHQ AndAlso game.Data.UnitObj(unr).Regime = reg Then
            SupplyId = AddSubPart(New TextButtonPartClass("Supply On", 105, "Show the supply reach of the selected HQ", OwnBitmap, 340, 68, False, False), 340, 68, 105, 35, 1)
        Else
            AddSubPart(New TextButtonPartClass("Supply On", 105, "Select one of your HQs first", OwnBitmap, 340, 68, True, False), 340, 68, 105, 35, 1)
        End If

        BuildId = AddSubPart(New TextButtonPartClass("Build", 105, "Build with the selected unit", OwnBitmap, 10, 108, False, False), 10, 108, 105, 35, 1)
        NewUnitId = AddSubPart(New TextButtonPartClass("New Unit", 105, "Raise a unit at the selected location", OwnBitmap, 120, 108, False, False), 120, 108, 105, 35, 1)
        TransferId = AddSubPart(New TextButtonPartClass("Transfer", 105, "", OwnBitmap, 230, 108, False, False), 230, 108, 105, 35, 1)
        AirSupplyId = AddSubPart(New TextButtonPartClass("Air Supply", 105, "", OwnBitmap, 340, 108, False, False), 340, 108, 105, 35, 1)
        StrategicId = AddSubPart(New TextButtonPartClass("Strategic", 105, "Strategic transfer", OwnBitmap, 450, 108, False, False), 450, 108, 105, 35, 1)
        ResearchId = AddSubPart(New TextButtonPartClass("Research", 105, "", OwnBitmap, 10, 148, False, False), 10, 148, 105, 35, 1)
        DipId = AddSubPart(New TextButtonPartClass("Diplomacy", 105, "", OwnBitmap, 120, 148, False, False), 120, 148, 105, 35, 1)

        ' The hand of action cards, four at a time, drawn at a third of their size.
        If CardTop > game.Data.RegimeObj(reg).ActionCardCounter Then CardTop = 0
        ' A pick beyond the current hand is dropped.
        If CardPick > game.Data.RegimeObj(reg).ActionCardCounter Then CardPick = -1
        For i = 0 To 3
            ' A slot is filled only while the hand reaches it; with three cards, slot 3 stays
            ' empty.
            If CardTop + i <= game.Data.RegimeObj(reg).ActionCardCounter Then
                Dim cardnr As Integer = game.Data.RegimeObj(reg).ActionCard(CardTop + i)
                ' Each card is drawn scaled into its own 100 by 150 bitmap, which becomes the
                ' slot's button image.
                tmpbmp = New Bitmap(100, 150, Imaging.PixelFormat.Format32bppPArgb)
                tmpbmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
                Dim g2 As Graphics = Graphics.FromImage(tmpbmp)
                DrawMod.DrawScaled(g2, game.CustomBitmapObj.DrawActionCard(cardnr), 0, 0, 100, 150)
                ' The picked card gets a green frame.
                If CardPick = CardTop + i Then DrawMod.DrawRectangle(g2, 0, 0, 99, 149, 0, 255, 0, 255, 3)
                g2.Dispose()
                ' The hover text gives the card's title, PP cost and text.
                s = game.Data.ActionCardObj(cardnr).Title & " (" & Trim(Str(game.Data.ActionCardObj(cardnr).PPCost)) & " PP): " & game.Data.ActionCardObj(cardnr).Text
                ' Slots sit 105 pixels apart from x 580, so slot 3 starts at 580 + 3 * 105 = 895.
                CardId(i) = AddSubPart(New ButtonPartClass(tmpbmp, s), 580 + i * 105, 4, 100, 150, 0)
            End If
        Next
        ' Play Card appears only when a card is picked; it is enabled only when the card has an
        ' event and the regime's political points cover its cost.
        If CardPick > -1 Then
            Dim card As ActionCardClass = game.Data.ActionCardObj(game.Data.RegimeObj(reg).ActionCard(CardPick))
            ' PlayCard runs the card's event, so only a card that has one can be played.
            If card.ExecuteEvent = -1 Then
                AddSubPart(New TextButtonPartClass("Play Card", 150, "This card has no event", OwnBitmap, 580, 160, True, False), 580, 160, 150, 35, 1)
            ElseIf card.PPCost <= game.Data.RegimeObj(reg).ResPts Then
                PlayCardId = AddSubPart(New TextButtonPartClass("Play Card", 150, "", OwnBitmap, 580, 160, False, False), 580, 160, 150, 35, 1)
            Else
                AddSubPart(New TextButtonPartClass("Play Card", 150, "Not enough political points", OwnBitmap, 580, 160, True, False), 580, 160, 150, 35, 1)
            End If
        End If
        ' More Cards appears only when the hand holds more than four cards (ActionCardCounter >
        ' 3).
        If game.Data.RegimeObj(reg).ActionCardCounter > 3 Then
            MoreCardsId = AddSubPart(New TextButtonPartClass("More Cards", 150, "", OwnBitmap, 840, 160, False, False), 840, 160, 150, 35, 1)
        End If
        ' The panel graphics are released once the header and all parts are done.
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i, j As Integer
        Dim ReturnObj As New WindowReturnClass

        For i = 0 To SubPartCounter
            ' Strict bounds: a click on a part's edge misses it, and the first part hit decides.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Select Case SubPartID(i)
                    Case EndTurnId
                        ' Ending the turn drops the big map, production overview, supply layer and
                        ' any running order, and sets Phase 0 before the end-turn command.
                        BigMapOn = False
                        game.EditObj.ProdFlap = False
                        game.EditObj.LayerSupplyOn = False
                        game.EditObj.LayerSupplyHQ = -1
                        game.EditObj.OrderType = 0
                        game.EditObj.Phase = 0
                        ReturnObj.AddCommand(3, 4)
                    Case SaveId
                        ' The save dialog starts in the savedgames folder; its result goes to
                        ' SaveGame, which does nothing when it is empty.
                        SaveGame(game.HandyFunctionsObj.SaveSomething("Saved game (*.pt2)|*.pt2", "Save your game...", game.AppPath & "savedgames\", False))
                    Case HistoryId
                        BigMapOn = False
                        game.EditObj.ProdFlap = False
                        ' History drops both map views and sets OrderType 26, for which the order
                        ' bar shows nothing.
                        game.EditObj.OrderType = 26
                        ReturnObj.AddCommand(3, 6)
                    Case StatsId
                        BigMapOn = False
                        game.EditObj.ProdFlap = False
                        ReturnObj.AddCommand(3, 9)
                    Case ProdId
                        ' Production starts with no location; OrderLoc is set right away only for
                        ' a suitable hex already selected.
                        game.EditObj.OrderType = 6
                        game.EditObj.OrderLoc = -1
                        ' An own producing location already selected is taken at once.
                        If game.SelectX > -1 And game.SelectY > -1 Then
                            j = game.Data.HexObj(game.SelectX, game.SelectY).Location
                            ' The selected hex must hold a location and belong to the regime to
                            ' move, and the location's type must have MaxProd above 0.
                            If j > -1 AndAlso game.Data.HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn AndAlso game.Data.LocTypeObj(game.Data.LocObj(j).Type).MaxProd > 0 Then
                                game.EditObj.OrderLoc = j
                            End If
                        End If
                        ReturnObj.AddCommand(1, 5)
                        ReturnObj.AddCommand(2, 25)
                        ReturnObj.AddCommand(4, 44)
                    Case FlapId
                        ' The overview takes the map slot; the rebuild shows Normal Map in place
                        ' of Overview and Big Map.
                        game.EditObj.ProdFlap = True
                        ReturnObj.AddCommand(1, 3)
                        ReturnObj.AddCommand(1, 2)
                        ReturnObj.AddCommand(2, 52)
                        DoStuff()
                    Case BigMapId
                        ' Set before DoStuff so the rebuild shows Normal Map.
                        BigMapOn = True
                        ReturnObj.AddCommand(1, 3)
                        ReturnObj.AddCommand(1, 2)
                        ReturnObj.AddCommand(2, 53)
                        DoStuff()
                    Case BackMapId
                        ' Going back to the normal map clears both flags, so Overview and Big Map
                        ' return after the rebuild.
                        BigMapOn = False
                        game.EditObj.ProdFlap = False
                        ReturnObj.AddCommand(1, 3)
                        ReturnObj.AddCommand(2, 18)
                        ReturnObj.AddCommand(2, 12)
                        DoStuff()
                    Case SupplyId
                        ' Turning the layer off also forgets its HQ and supply path; turning it on
                        ' records the selected unit as the layer's HQ and builds the layer for it.
                        If game.EditObj.LayerSupplyOn Then
                            game.EditObj.LayerSupplyOn = False
                            game.EditObj.LayerSupplyHQ = -1
                            game.EditObj.SupplyPath = Nothing
                        Else
                            game.EditObj.LayerSupplyOn = True
                            ' This branch is reached only through the enabled Supply On, which
                            ' exists only while an own HQ is selected.
                            game.EditObj.LayerSupplyHQ = game.EditObj.UnitSelected
                            game.HandyFunctionsObj.MakeSupplyLayer(game.EditObj.UnitSelected)
                        End If
                        ' TempCoordList is emptied in both cases.
                        game.EditObj.TempCoordList = New CoordList
                        ReturnObj.AddCommand(4, 12)
                        DoStuff()
                    Case PrefsId
                        ReturnObj.AddCommand(1, 5)
                        ReturnObj.AddCommand(2, 45)
                    Case BuildId
                        ReturnObj.AddCommand(1, 5)
                        ReturnObj.AddCommand(2, 48)
                    Case NewUnitId
                        ReturnObj.AddCommand(1, 5)
                        ReturnObj.AddCommand(2, 28)
                    Case TransferId
                        ReturnObj.AddCommand(1, 5)
                        ReturnObj.AddCommand(2, 30)
                    Case AirSupplyId
                        ReturnObj.AddCommand(1, 5)
                        ReturnObj.AddCommand(2, 51)
                    Case StrategicId
                        ReturnObj.AddCommand(1, 5)
                        ReturnObj.AddCommand(2, 35)
                    Case ResearchId
                        ' The research window takes the whole design area, so the map and the
                        ' side panel go first; its Back rebuilds the screen.
                        ReturnObj.AddCommand(1, 3)
                        ReturnObj.AddCommand(1, 2)
                        ReturnObj.AddCommand(1, 5)
                        ReturnObj.AddCommand(2, 38)
                    Case DipId
                        ReturnObj.AddCommand(1, 5)
                        ReturnObj.AddCommand(2, 39)
                    Case CardId(0), CardId(1), CardId(2), CardId(3)
                        ' Maps the clicked slot back to a hand index; with CardTop 4, slot 1 picks
                        ' hand card 5.
                        For j = 0 To 3
                            If CardId(j) = SubPartID(i) Then CardPick = CardTop + j
                        Next
                        DoStuff()
                    Case PlayCardId
                        ' The message count before the card is played; a higher count afterwards
                        ' means the card's event left messages.
                        j = game.Data.RegimeObj(game.Data.Turn).MessCounter
                        ' The card is played by its hand index, so CardPick must still point into
                        ' the current hand; it is cleared right after.
                        game.ProcessingObj.PlayCard(game.Data.Turn, CardPick)
                        CardPick = -1
                        game.EditObj.TempCoordList = New CoordList
                        ' A card's event may leave messages for the regime; they are shown on
                        ' the event screen, which returns here.
                        If game.Data.RegimeObj(game.Data.Turn).MessCounter > j Then
                            ReturnObj.AddCommand(3, 7)
                            Return ReturnObj
                        End If
                        ' Without new messages the panels are refreshed here instead, including
                        ' code 44, the order bar's refresh code.
                        ReturnObj.AddCommand(4, 12)
                        ReturnObj.AddCommand(4, 18)
                        ReturnObj.AddCommand(4, 44)
                        DoStuff()
                    Case MoreCardsId
                        ' Pages four cards on; DoStuff wraps CardTop to 0 once it passes the last
                        ' card: with six cards, 0 shows cards 0 to 3, 4 shows cards 4 and 5, and 8
                        ' goes back to 0.
                        CardTop += 4
                        CardPick = -1
                        DoStuff()
                    Case Else
                        ' Parts with no action here, such as the disabled buttons, report the
                        ' click as not handled.
                        ReturnObj.SetFlag(False)
                        Return ReturnObj
                End Select
                ' Each button handled above reports the click as handled; Play Card returns
                ' earlier when it goes to the event screen.
                ReturnObj.SetFlag(True)
                Return ReturnObj
            End If
        Next
        ' A click outside every part is not handled.
        ReturnObj.SetFlag(False)
        Return ReturnObj
    End Function

    ''' <summary>
    ''' Writes the game to file (the name the save dialog gave; nothing when it was cancelled) as
    ''' a zipped saved game that Load Saved Game reads back.
    ''' </summary>
    Sub SaveGame(ByVal file As String)
        ' An empty name, as from a cancelled dialog, saves nothing.
        If Len(file) = 0 Then Exit Sub
        ' A name without an extension gets .pt2, so save1 becomes save1.pt2 while save1.sav is
        ' kept as given.
        If Len(System.IO.Path.GetExtension(file)) = 0 Then file &= ".pt2"
        ' The data is written first, since ZipFile is then given the path just written.
        game.Data.serialize(file)
        game.HandyFunctionsObj.ZipFile(file)
    End Sub

End Class
