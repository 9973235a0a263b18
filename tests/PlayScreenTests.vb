''' <summary>
''' Drives the play screen's order bar, map window and side panel with simulated mouse clicks on the
''' small two-regime map from PlayGame, then checks the game state and returned commands they leave
''' behind. Most order tests follow one path: click a bar button to set OrderType, click a hex to
''' pick a target, refresh the bar, then click Execute at (460, 20). HexPoint, ClickButton and
''' ClickHex turn hex and button numbers into window pixels with the map corner at 0,0. Has scans a
''' WindowReturnClass for one command type and data pair.
''' </summary>
Public Class PlayScreenTests

    ''' <summary>
    ''' A 21x17 land map in round 1, regime 0 to move, at war with regime 1, fog off, recon and ZOC set
    ''' for regime 0, which owns the columns below 10. Unit 0 of regime 0 stands at (4,4), unit 1 of regime 1 at (5,4).
    ''' </summary>
    Private Function PlayGame() As GameClass
        Dim game As GameClass = NewGame()
        game.FormRef = New Form
        ' Sizes are highest indices, so (20, 16) gives the 21x17 grid that the loops below walk
        ' from 0.
        Dim data As New DataClass(20, 16)
        game.Data = data
        data.AddRegime()
        data.AddSFType()
        ' Landscape type 0 becomes land with move cost 10, the terrain every hex has unless a test
        ' changes it.
        data.LandscapeTypeObj(0).MoveCost(0) = 10
        data.LandscapeTypeObj(0).IsSea = False
        data.FOWOn = False
        data.ShrowdOn = False
        For x As Integer = 0 To 20
            For y As Integer = 0 To 16
                ' Columns 0 to 9 go to regime 0 and columns 10 to 20 to regime 1, so (4,4) is
                ' friendly and (5,4) is still regime 0 ground.
                data.HexObj(x, y).Regime = If(x < 10, 0, 1)
            Next
        Next
        data.Round = 1
        data.Turn = 0
        AddUnit(game, 4, 4, 0)
        AddUnit(game, 5, 4, 1)
        game.HandyFunctionsObj.RedimStats()
        game.ProcessingObj.SetInitialReconAndZOC(0)
        ' TempValue is given one cell per hex of the 21x17 map.
        game.EditObj.TempValue = New Integer(20, 16) {}
        game.SelectX = 4
        game.SelectY = 4
        ' Unit 0 at its hex is the selection that the order buttons act on, as the Move test's
        ' OrderUnit check shows.
        game.EditObj.UnitSelected = 0
        Return game
    End Function

    Private Function AddUnit(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer) As Integer
        Dim unr As Integer = game.Data.AddUnit(x, y)
        game.Data.UnitObj(unr).Regime = reg
        ' The fourth argument is the troop quantity; the save test reads back 7 for the same call
        ' with 7.
        game.HandyFunctionsObj.AddTroops(unr, 0, 0, 10, 0, 100, 100, 100)
        Return unr
    End Function

    ''' <summary>Window pixel of the centre of hex (x, y) with the corner at 0,0.</summary>
    Private Function HexPoint(ByVal x As Integer, ByVal y As Integer) As Point
        ' Columns are 53 px apart and rows 48 px, and odd columns sit 24 px lower; hex (3,2) is at
        ' 3*53+32 = 191, 2*48+24+24 = 144, and hex (2,2) is at 138, 120.
        Return New Point(x * 53 + 32, y * 48 + 24 + If(x Mod 2 = 1, 24, 0))
    End Function

    ''' <summary>Clicks order bar button number nr (0 Move, 1 Attack, ... as laid out).</summary>
    Private Function ClickButton(ByVal bar As OrderWindowClass, ByVal nr As Integer) As WindowReturnClass
        ' Buttons are 64 px slots starting at x 5, and the click lands in the slot's middle;
        ' button 1 is at x 100, y 20.
        Return bar.HandleMouseClick(5 + nr * 64 + 31, 20, 1)
    End Function

    Private Function ClickHex(ByVal map As MapWindowClass, ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim p As Point = HexPoint(x, y)
        Return map.HandleMouseClick(p.X, p.Y, 1)
    End Function

    Private Function Has(ByVal r As WindowReturnClass, ByVal type As Integer, ByVal data As Integer) As Boolean
        ' Counter is the highest index, and -1 means no commands, in which case the loop does not
        ' run and the result is False.
        For i As Integer = 0 To r.Counter
            If r.CommandType(i) = type And r.CommandData(i) = data Then Return True
        Next
        Return False
    End Function

    <Fact>
    Public Sub ClickMapFindsTheHexDrawnThere()
        Dim game As GameClass = PlayGame()
        ' Hex (3,2) is in an odd column and (6,5) in an even one.
        game.Data.HexObj(3, 2).LandscapeType = 1
        game.Data.HexObj(6, 5).LandscapeType = 1
        ' Graphics are loaded after the landscape changes and before Paint.
        game.Data.LoadGraphics()
        game.SelectX = -1
        Dim part As New MapPartClass(800, 600, game, False)
        Dim bmp As Bitmap = part.Paint()
        ' Both changed hexes and one unchanged neighbour of each must come back from ClickMap as
        ' the hex HexPoint centred on.
        For Each h As Point In {New Point(3, 2), New Point(6, 5), New Point(2, 2), New Point(7, 5)}
            Dim p As Point = HexPoint(h.X, h.Y)
            Dim c As Coordinate = part.ClickMap(p.X, p.Y)
            Assert.True(c.onmap)
            Assert.Equal(h.X, c.x)
            Assert.Equal(h.Y, c.y)
        Next
        ' The sea hexes (odd and even column) look alike and unlike the land next to them.
        Assert.Equal(bmp.GetPixel(HexPoint(3, 2).X, HexPoint(3, 2).Y), bmp.GetPixel(HexPoint(6, 5).X, HexPoint(6, 5).Y))
        Assert.NotEqual(bmp.GetPixel(HexPoint(3, 2).X, HexPoint(3, 2).Y), bmp.GetPixel(HexPoint(2, 2).X, HexPoint(2, 2).Y))
        ' The slanted edge: 3 px right of column 3's left edge, near the top, is still column 2.
        Assert.Equal(2, part.ClickMap(3 * 53 + 3, 2 * 48 + 26).x)
        ' On a looping map the column after the last one is column 0.
        game.Data.MapLoop = True
        game.CornerX = 20
        ' With CornerX 20, the second drawn column is 20 + 1 = 21, one past the last index, so it
        ' wraps to column 0.
        Assert.Equal(0, part.ClickMap(HexPoint(1, 2).X, HexPoint(1, 2).Y).x)
    End Sub

    <Fact>
    Public Sub MoveOrderMovesAlongThePredictionAndRefusesAHexOutOfReach()
        Dim game As GameClass = PlayGame()
        Dim bar As New OrderWindowClass(game)
        Dim map As New MapWindowClass(game, 265, 220)
        ClickButton(bar, 0)
        ' Clicking Move sets OrderType 1 and takes the selected unit 0 as OrderUnit.
        Assert.Equal(1, game.EditObj.OrderType)
        Assert.Equal(0, game.EditObj.OrderUnit)

        Dim r As WindowReturnClass = ClickHex(map, 18, 14)
        ' The unit and the selected hex stay where they were when the target is out of reach.
        Assert.Equal("Cannot reach that hex", game.EditObj.FeedBackString)
        Assert.Equal(4, game.Data.UnitObj(0).X)
        Assert.Equal(4, game.SelectX)

        r = ClickHex(map, 4, 6)
        Assert.Equal(4, game.Data.UnitObj(0).X)
        Assert.Equal(6, game.Data.UnitObj(0).Y)
        ' After the move, OrderType drops back to 0, and the returned commands include type 4 with
        ' data 44.
        Assert.Equal(0, game.EditObj.OrderType)
        Assert.True(Has(r, 4, 44))
    End Sub

    <Fact>
    Public Sub LandAttackOpensTheCombatScreenOnlyOnAReachableEnemy()
        Dim game As GameClass = PlayGame()
        ' This enemy is inside regime 0's columns but several hexes from unit 0.
        AddUnit(game, 8, 8, 1)
        Dim bar As New OrderWindowClass(game)
        Dim map As New MapWindowClass(game, 265, 220)
        ClickButton(bar, 1)
        Assert.Equal(2, game.EditObj.OrderType)
        Assert.True(game.EditObj.TempUnitList.CheckIfPresent(0))

        ' A far enemy: Execute stays inactive and does nothing.
        ClickHex(map, 8, 8)
        bar.DoRefresh()
        ' With a far target, Execute returns no commands (Counter -1) and the attack order stays
        ' open.
        Assert.Equal(-1, bar.HandleMouseClick(460, 20, 1).Counter)
        Assert.Equal(2, game.EditObj.OrderType)

        ClickHex(map, 5, 4)
        bar.DoRefresh()
        Dim r As WindowReturnClass = bar.HandleMouseClick(460, 20, 1)
        ' Against the adjacent enemy, Execute returns command type 3 with data 5, builds
        ' TempCombat and stores the target hex.
        Assert.True(Has(r, 3, 5))
        Assert.NotNull(game.TempCombat)
        Assert.Equal(5, game.EditObj.TargetX)
        Assert.Equal(4, game.EditObj.TargetY)
    End Sub

    <Fact>
    Public Sub LoadAndUnloadCarryAUnit()
        Dim game As GameClass = PlayGame()
        Dim passenger As Integer = AddUnit(game, 4, 5, 0)
        Dim bar As New OrderWindowClass(game)
        Dim map As New MapWindowClass(game, 265, 220)
        ' Button 12 starts the load order (OrderType 3); the passenger is a friendly unit on the
        ' hex south of the carrier.
        ClickButton(bar, 12)
        Assert.Equal(3, game.EditObj.OrderType)
        ClickHex(map, 4, 5)
        bar.DoRefresh()
        bar.HandleMouseClick(460, 20, 1)
        Assert.Equal(-1, game.Data.UnitObj(passenger).X)
        ' A unit on board has X -1, and OnBoard holds the carrier's unit number.
        Assert.Equal(0, game.Data.UnitObj(passenger).OnBoard)
        Assert.Equal(0, game.EditObj.OrderType)

        ' Unit 0 is selected again at its hex before the unload order is started with button 13
        ' (OrderType 20).
        game.SelectX = 4
        game.SelectY = 4
        game.EditObj.UnitSelected = 0
        bar.DoRefresh()
        ClickButton(bar, 13)
        Assert.Equal(20, game.EditObj.OrderType)
        ClickHex(map, 3, 4)
        bar.DoRefresh()
        bar.HandleMouseClick(460, 20, 1)
        Assert.Equal(3, game.Data.UnitObj(passenger).X)
        ' PassengerCounter -1 means the carrier has no passengers left.
        Assert.Equal(-1, game.Data.UnitObj(0).PassengerCounter)
    End Sub

    <Fact>
    Public Sub AmphibiousAttackLandsThePassengersAndTheResultStays()
        Dim game As GameClass = PlayGame()
        ' The carrier's hex gets landscape type 1, the type the map test paints as sea.
        game.Data.HexObj(4, 4).LandscapeType = 1
        Dim marines As Integer = AddUnit(game, 4, 5, 0)
        game.HandyFunctionsObj.AddTroops(marines, 0, 0, 40, 0, 100, 100, 100)
        ' LoadUnit puts the marines aboard unit 0 directly, without the order bar.
        game.ProcessingObj.LoadUnit(marines, 0)
        ' The object is held because unit numbers can shift when dead units are removed.
        Dim m As UnitClass = game.Data.UnitObj(marines)
        Dim bar As New OrderWindowClass(game)
        Dim map As New MapWindowClass(game, 265, 220)
        ClickButton(bar, 7)
        Assert.Equal(21, game.EditObj.OrderType)
        ClickHex(map, 5, 4)
        bar.DoRefresh()
        ' The amphibious order (OrderType 21) executes with the same type 3, data 5 command as a
        ' land attack.
        Assert.True(Has(bar.HandleMouseClick(460, 20, 1), 3, 5))
        Dim screen As New CombatScreenClass(game)
        ' The carrier is emptied whatever the battle's outcome.
        Assert.Equal(-1, game.Data.UnitObj(0).PassengerCounter)
        ' Units are renumbered as the dead are removed.
        If game.TempCombat.BattleEnded = 1 Then
            Assert.Equal(5, m.X)
            Assert.Equal(0, game.Data.HexObj(5, 4).Regime)
        Else
            Assert.DoesNotContain(m, game.Data.UnitObj)
        End If
        ' Clicking (640, 805) on the combat screen returns NewScreen 3, as in the turn tests'
        ' battle.
        Assert.Equal(3, screen.HandleMouseClick(640, 805, 1).NewScreen)
    End Sub

    <Fact>
    Public Sub MakeHQThenSetHQAndCancel()
        Dim game As GameClass = PlayGame()
        ' The future HQ stands on the hex west of unit 0.
        Dim hq As Integer = AddUnit(game, 3, 4, 0)
        Dim bar As New OrderWindowClass(game)
        Dim map As New MapWindowClass(game, 265, 220)
        game.EditObj.UnitSelected = hq
        bar.DoRefresh()
        ClickButton(bar, 15)
        ' Button 15 turns the selected unit into an HQ at once, without Execute.
        Assert.True(game.Data.UnitObj(hq).IsHQ)

        game.EditObj.UnitSelected = 0
        bar.DoRefresh()
        ClickButton(bar, 14)
        ' Button 14 opens the set-HQ order; Execute on the HQ's hex links unit 0 to it.
        Assert.Equal(4, game.EditObj.OrderType)
        ClickHex(map, 3, 4)
        bar.DoRefresh()
        bar.HandleMouseClick(460, 20, 1)
        Assert.Equal(hq, game.Data.UnitObj(0).HQ)

        ClickButton(bar, 0)
        Assert.Equal(1, game.EditObj.OrderType)
        ' The click at (565, 20) cancels the Move order: OrderType 0, an emptied unit list and a
        ' type 4, data 12 command.
        Dim r As WindowReturnClass = bar.HandleMouseClick(565, 20, 1)
        Assert.Equal(0, game.EditObj.OrderType)
        Assert.Equal(-1, game.EditObj.TempUnitList.counter)
        Assert.True(Has(r, 4, 12))
    End Sub

    <Fact>
    Public Sub SidePanelSelectsAUnitAndTheMinimapRecentresTheMap()
        Dim game As GameClass = PlayGame()
        ' A second friendly unit on the same hex gives the side panel two entries.
        Dim second As Integer = AddUnit(game, 4, 4, 0)
        Dim panel As New PlayMainWindowClass(game, 0)
        ' The unit list starts at y 210; its second entry is the third 16 px row.
        Dim r As WindowReturnClass = panel.HandleMouseClick(60, 210 + 2 * 16 + 8, 1)
        Assert.Equal(second, game.EditObj.UnitSelected)
        Assert.True(Has(r, 4, 44))

        ' 200x150 for 21x17 hexes: square cells of 150/17 px, centred sideways.
        Dim cell As Single = 150 / 17
        ' mx is half the unused width: 21 cells of about 8.82 px fill about 185.3 of 200 px,
        ' leaving 14.7, so mx = CInt(7.35) = 7.
        Dim mx As Integer = CInt(100 - (cell / (200 / 21)) * 100)
        ' With the minimap at (10, 10), the click is at x 10 + 7 + 146 = 163 and y 10 + 106 = 116,
        ' which falls in column 16 and row 12.
        r = panel.HandleMouseClick(10 + mx + CInt(16.5 * cell), 10 + CInt(12 * cell), 1)
        Assert.Equal(16, game.SelectX)
        Assert.Equal(12, game.SelectY)
        Assert.True(Has(r, 4, 12))
        ' Selecting hex 16,12 scrolls the main map, so CornerX moves right of 0.
        Assert.True(game.CornerX > 0)
    End Sub

End Class
