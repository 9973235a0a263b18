''' <summary>
''' Drives the scenario editor the way mouse input would, then checks the game data that the clicks
''' changed. NewEditor builds a fresh game around a 19 by 19 map with the selection at 0,0. It
''' returns a ProbeScreen, whose Panel gives the editor window for direct calls. Every click goes
''' through Click, and ClickButton, PickList, PickItem and ClickHex turn grid positions into pixel
''' points on the 1280x1024 screen. Each test begins with NewEditor, so no map, unit or type carries
''' over from an earlier test.
''' </summary>
Public Class EditorTests
    ''' <summary>
    ''' Builds the real edit screen with Nothing as its second argument and hands out the window at
    ''' index 1 of WindowList, which the tests use as the editor panel.
    ''' </summary>
    Private Class ProbeScreen
        Inherits MainEditScreenClass
        Public Sub New(ByVal tGame As GameClass)
            MyBase.New(tGame, Nothing)
        End Sub
        Public Function Panel() As EditorWindowClass
            Return WindowList(1)
        End Function
    End Class

    ' The panel lies at (0, 1024 - 365) on the 1280x1024 test screen.
    Private Const PanelY As Integer = 659

    ''' <summary>
    ''' The game is passed ByRef so the caller gets the new game as well as the screen, and the
    ''' screen is built last, after FormRef, Data, EditObj and the selection are set. DataClass(19,
    ''' 19) gives hex indices 0 to 19 on each axis, so HexObj(19, 19) is the far corner and MapWidth
    ''' starts at 19.
    ''' </summary>
    Private Function NewEditor(ByRef game As GameClass) As ProbeScreen
        game = NewGame()
        game.FormRef = New Form
        game.Data = New DataClass(19, 19)
        game.EditObj = New EditClass(System.IO.Path.Combine(TempFolder(), "editobj.txt"))
        game.SelectX = 0
        game.SelectY = 0
        Return New ProbeScreen(game)
    End Function

    ''' <summary>A click as Form1 makes it: the screen handles it, then is painted.</summary>
    Private Function Click(ByVal screen As ProbeScreen, ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As ScreenReturnClass
        Dim r As ScreenReturnClass = screen.HandleMouseClick(x, y, b)
        screen.Paint()
        Return r
    End Function

    Private Function ClickButton(ByVal screen As ProbeScreen, ByVal col As Integer, ByVal row As Integer) As ScreenReturnClass
        ' Buttons sit in a grid of 175-pixel columns from x 540 and 42-pixel rows from 105 below
        ' the panel top, and the +85 and +17 land inside a button. For example, column 2, row 5 is
        ' clicked at (540 + 350 + 85, 659 + 105 + 210 + 17) = (975, 991).
        Return Click(screen, 540 + col * 175 + 85, PanelY + 105 + row * 42 + 17)
    End Function

    Private Sub PickList(ByVal screen As ProbeScreen, ByVal category As Integer)
        ' The category list is a column of 16-pixel rows at x 110 whose first row is skipped,
        ' hence category + 1, and the +8 hits mid-row. Category 3 is clicked at y = 659 + 105 + 64
        ' + 8 = 836.
        Click(screen, 110, PanelY + 105 + 16 * (category + 1) + 8)
    End Sub

    Private Sub PickItem(ByVal screen As ProbeScreen, ByVal nr As Integer)
        ' Uses the same rows as PickList but in the item column at x 320, so item 0 lies at y 788.
        Click(screen, 320, PanelY + 105 + 16 * (nr + 1) + 8)
    End Sub

    ''' <summary>The centre of hex (x, y) with the map corner at 0,0: odd columns lie half a row lower.</summary>
    Private Function ClickHex(ByVal screen As ProbeScreen, ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As ScreenReturnClass
        ' Hexes are 53 pixels apart across and 48 down: hex (3, 3) is clicked at (191, 192), and
        ' hex (6, 7), an even column, at (350, 360).
        Return Click(screen, x * 53 + 32, y * 48 + 24 + (x Mod 2) * 24, b)
    End Function

    <Fact>
    Public Sub PencilsFromThePanelChangeTheClickedHex()
        Dim game As GameClass = Nothing
        Dim screen As ProbeScreen = NewEditor(game)
        ' Category 2, item 1, then button (0, 3) arm a pencil of type 1 with data 1, which the
        ' next map click writes as the LandscapeType of that one hex.
        PickList(screen, 2)
        PickItem(screen, 1)
        ClickButton(screen, 0, 3)
        Assert.Equal(1, game.EditObj.PencilType)
        Assert.Equal(1, game.EditObj.PencilData1)
        ClickHex(screen, 3, 3)
        Assert.Equal(1, game.Data.HexObj(3, 3).LandscapeType)
        Assert.Equal(0, game.Data.HexObj(4, 4).LandscapeType)

        ' Road: the right click sets the anchor, the left click draws the shared edge.
        PickList(screen, 3)
        PickItem(screen, 0)
        ClickButton(screen, 0, 3)
        Assert.Equal(2, game.EditObj.PencilType)
        ClickHex(screen, 6, 6, 2)
        ClickHex(screen, 6, 7)
        ' HexFacing is reduced by one to index RoadType, and both hexes get road type 0, the item
        ' picked above, on the side facing the other.
        Dim facing As Integer = game.HandyFunctionsObj.HexFacing(6, 6, 6, 7) - 1
        Assert.Equal(0, game.Data.HexObj(6, 6).RoadType(facing))
        Assert.Equal(0, game.Data.HexObj(6, 7).RoadType(game.HandyFunctionsObj.HexFacing(6, 7, 6, 6) - 1))
    End Sub

    <Fact>
    Public Sub LandscapeFillStopsAtALocation()
        Dim game As GameClass = Nothing
        Dim screen As ProbeScreen = NewEditor(game)
        ' A location type has to exist before AddLoc, and the loop then puts a location on every
        ' hex of column 5, rows 0 to MapHeight, each getting the newest LocCounter.
        game.Data.AddLocType()
        For y As Integer = 0 To game.Data.MapHeight
            game.Data.AddLoc(5, y)
            game.Data.HexObj(5, y).Location = game.Data.LocCounter
        Next
        PickList(screen, 2)
        PickItem(screen, 1)
        ClickButton(screen, 0, 3)
        ClickButton(screen, 0, 4)
        Assert.Equal(1, game.EditObj.PencilMode)
        ClickHex(screen, 2, 2)
        ' The fill from 2,2 reaches 0,0 and 4,19 west of column 5, but it reaches neither the
        ' location hexes nor anything east of them.
        Assert.Equal(1, game.Data.HexObj(0, 0).LandscapeType)
        Assert.Equal(1, game.Data.HexObj(4, 19).LandscapeType)
        Assert.Equal(0, game.Data.HexObj(5, 2).LandscapeType)
        Assert.Equal(0, game.Data.HexObj(6, 2).LandscapeType)
        Assert.Equal(0, game.Data.HexObj(19, 19).LandscapeType)
    End Sub

    <Fact>
    Public Sub UnitIsPlacedOnAnOwnedHexAndMoved()
        Dim game As GameClass = Nothing
        Dim screen As ProbeScreen = NewEditor(game)
        game.Data.AddSFType()
        game.Data.HexObj(3, 3).Regime = 0
        PickList(screen, 1)
        PickItem(screen, 0)

        ' An unowned hex is refused by NewUnit.
        ClickHex(screen, 8, 8)
        screen.Panel().PlaceUnit(10)
        ' UnitCounter is the last used index, so -1 means no unit was made.
        Assert.Equal(-1, game.Data.UnitCounter)

        ClickHex(screen, 3, 3)
        screen.Panel().PlaceUnit(10)
        Assert.Equal(0, game.Data.UnitCounter)
        Assert.Equal(0, game.Data.UnitObj(0).Regime)
        Assert.Equal(10, game.Data.SFObj(game.Data.UnitObj(0).SFList(0)).Qty)
        Assert.Equal(0, game.EditObj.UnitSelected)

        ' Button (1, 5) starts a move order, OrderType 1, and the next map click moves the
        ' selected unit, ends the order and updates the unit lists of both hexes.
        ClickButton(screen, 1, 5)
        Assert.Equal(1, game.EditObj.OrderType)
        ClickHex(screen, 5, 6)
        Assert.Equal(0, game.EditObj.OrderType)
        Assert.Equal(5, game.Data.UnitObj(0).X)
        Assert.Equal(6, game.Data.UnitObj(0).Y)
        Assert.Equal(0, game.Data.HexObj(5, 6).UnitList(0))
        Assert.Equal(-1, game.Data.HexObj(3, 3).UnitCounter)
    End Sub

    <Fact>
    Public Sub TypesAreAddedAndRemovedWithWhatUsedThemRepointed()
        Dim game As GameClass = Nothing
        Dim screen As ProbeScreen = NewEditor(game)
        PickList(screen, 3)
        ' Category 3 is road types: button (0, 0) adds one, RoadTypeCounter goes from 0 to 1, and
        ' hex 2,2 then uses the new type 1.
        ClickButton(screen, 0, 0)
        Assert.Equal(1, game.Data.RoadTypeCounter)
        game.Data.HexObj(2, 2).RoadType(1) = 1
        PickItem(screen, 0)
        ' Removing type 0 renumbers type 1 to 0, and the hex road that used it follows.
        ClickButton(screen, 0, 1)
        Assert.Equal(0, game.Data.RoadTypeCounter)
        Assert.Equal(0, game.Data.HexObj(2, 2).RoadType(1))

        ' Regimes: units and hexes of the later regimes move down one number, and every regime
        ' left keeps one relation per regime.
        PickList(screen, 0)
        ' Two adds give three regimes, 0 to 2, and removing regime 0 leaves two, so the hex and
        ' the unit of regime 2 become regime 1 and each RegimeRel ends at index 1.
        ClickButton(screen, 0, 0)
        ClickButton(screen, 0, 0)
        game.Data.HexObj(4, 4).Regime = 2
        game.ProcessingObj.NewUnit(4, 4, False, -1)
        PickItem(screen, 0)
        ClickButton(screen, 0, 1)
        Assert.Equal(1, game.Data.RegimeCounter)
        Assert.Equal(1, game.Data.HexObj(4, 4).Regime)
        Assert.Equal(1, game.Data.UnitObj(0).Regime)
        Assert.Equal(1, UBound(game.Data.RegimeObj(0).RegimeRel))
        Assert.Equal(1, UBound(game.Data.RegimeObj(1).RegimeRel))

        ' Action cards: a removed card leaves every hand, later cards move down one number.
        game.Data.AddActionCard()
        game.Data.AddActionCard()
        ' Regime 0's hand holds cards 1, 0, 1, and after card 0 is removed it holds two entries,
        ' both of them the old card 1 renumbered to 0.
        game.Data.RegimeObj(0).AddActionCard(1)
        game.Data.RegimeObj(0).AddActionCard(0)
        game.Data.RegimeObj(0).AddActionCard(1)
        PickList(screen, 9)
        PickItem(screen, 0)
        ClickButton(screen, 0, 1)
        Assert.Equal(0, game.Data.ActionCardCounter)
        Assert.Equal(1, game.Data.RegimeObj(0).ActionCardCounter)
        Assert.Equal(0, game.Data.RegimeObj(0).ActionCard(0))
        Assert.Equal(0, game.Data.RegimeObj(0).ActionCard(1))

        ' Events: a card that ran the removed event runs none, a card of a later event follows it down.
        PickList(screen, 10)
        ' Two events and a second card are added, so card 0 runs event 0 and card 1 runs event 1
        ' before event 0 is removed.
        ClickButton(screen, 0, 0)
        ClickButton(screen, 0, 0)
        game.Data.AddActionCard()
        game.Data.ActionCardObj(0).ExecuteEvent = 0
        game.Data.ActionCardObj(1).ExecuteEvent = 1
        PickItem(screen, 0)
        ClickButton(screen, 0, 1)
        Assert.Equal(0, game.Data.EventCounter)
        Assert.Equal(-1, game.Data.ActionCardObj(0).ExecuteEvent)
        Assert.Equal(0, game.Data.ActionCardObj(1).ExecuteEvent)
    End Sub

    <Fact>
    Public Sub MapGrowsAndShrinksWithUnitsFollowingTheirHex()
        Dim game As GameClass = Nothing
        Dim screen As ProbeScreen = NewEditor(game)
        game.Data.HexObj(1, 2).Regime = 0
        game.ProcessingObj.NewUnit(1, 2, False, -1)
        ClickButton(screen, 2, 0)
        Assert.Equal(20, game.Data.MapWidth)
        Assert.Equal(20, UBound(game.EditObj.TempValue, 1))
        Assert.Equal(20, UBound(game.EditObj.TempValue2, 1))
        ' Button (2, 3) narrows the map, and the unit moves from x 1 to x 0 with its hex.
        ClickButton(screen, 2, 3)
        Assert.Equal(19, game.Data.MapWidth)
        Assert.Equal(0, game.Data.UnitObj(0).X)
        Assert.Equal(0, game.Data.HexObj(0, 2).UnitList(0))
        ' Button (3, 1) adds a row, and the unit moves from y 2 to 3.
        ClickButton(screen, 3, 1)
        Assert.Equal(20, game.Data.MapHeight)
        Assert.Equal(3, game.Data.UnitObj(0).Y)
        Assert.Equal(20, UBound(game.EditObj.TempValue, 2))
    End Sub

    <Fact>
    Public Sub SavedScenarioLoadsBack()
        Dim game As GameClass = Nothing
        Dim screen As ProbeScreen = NewEditor(game)
        game.Data.AddRegime()
        game.Data.RegimeObj(1).Name = "Red"
        game.Data.HexObj(7, 8).LandscapeType = 1
        Dim file As String = System.IO.Path.Combine(TempFolder(), "editor.pt2")
        ' SaveScenario writes a zipped file, so it is unzipped in place before
        ' DataClass.deserialize reads it.
        screen.Panel().SaveScenario(file)
        game.HandyFunctionsObj.Unzip(file)
        Dim loaded As DataClass = DataClass.deserialize(file)
        Assert.Equal(0, loaded.Round)
        Assert.Equal("Red", loaded.RegimeObj(1).Name)
        Assert.Equal(1, loaded.HexObj(7, 8).LandscapeType)
    End Sub

    <Fact>
    Public Sub StartPlayAndBackToMenu()
        Dim game As GameClass = Nothing
        Dim screen As ProbeScreen = NewEditor(game)
        Assert.Equal(4, ClickButton(screen, 2, 5).NewScreen)
        Assert.Equal(1, game.Data.Round)
        Assert.Equal(0, game.Data.Turn)
        Assert.False(game.Data.InTurn)
        Assert.Equal(-1, game.EditObj.Phase)

        ' A new game and editor are built because starting play changed the old one. Button (3, 4)
        ' returns screen 1 and sets ShowInitialMenu, leaving Round at 0.
        screen = NewEditor(game)
        Assert.Equal(1, ClickButton(screen, 3, 4).NewScreen)
        Assert.True(game.EditObj.ShowInitialMenu)
        Assert.Equal(0, game.Data.Round)
    End Sub
End Class
