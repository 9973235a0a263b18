''' <summary>
''' Opens the bottom-bar play windows, each given a screen-sized bitmap and placed at (128, 824),
''' and clicks them to check action cards, turn end and saving, the location overview, production,
''' building, raising units and preferences. Scenario gives every test a fresh two-regime game in
''' turn, with a city and its HQ at 2,2. It points EditObj at a file in the temp folder so that
''' preferences can be written and read back.
''' </summary>
Public Class PanelTests
    ''' <summary>
    ''' Two regimes in their first round, regime 0 to move. Regime 0 owns the west half with the
    ''' city "Town" (producing location type 0, item 0 = supply) at (2,2) and an HQ at (2,2).
    ''' </summary>
    Private Function Scenario() As GameClass
        Dim game As GameClass = NewGame()
        Dim data As New DataClass(12, 10)
        game.Data = data
        data.AddRegime()
        For x As Integer = 0 To 12
            For y As Integer = 0 To 10
                If x < 6 Then data.HexObj(x, y).Regime = 0 Else data.HexObj(x, y).Regime = 1
            Next
        Next
        data.AddLocType()
        data.LocTypeObj(0).Name = "City"
        data.LocTypeObj(0).MaxProd = 100
        data.LocTypeObj(0).PeopleGroup(0) = True
        data.LocTypeObj(0).ItemGroup(0) = True
        data.LocTypeObj(0).Buildable = True
        ' Lets the city be built on the build ground of landscape type 0.
        data.LocTypeObj(0).BuildgroundType(data.LandscapeTypeObj(0).BuildGround) = True
        data.AddItemType()
        data.ItemTypeObj(0).Name = "Supply"
        data.ItemTypeObj(0).IsSupply = True
        data.AddLoc(2, 2)
        data.HexObj(2, 2).Location = 0
        data.LocObj(0).Name = "Town"
        data.LocObj(0).Type = 0
        Dim hq As Integer = data.AddUnit(2, 2)
        data.UnitObj(hq).Regime = 0
        data.UnitObj(hq).IsHQ = True
        data.UnitObj(hq).Name = "1st HQ"
        data.Round = 1
        data.Turn = 0
        data.InTurn = True
        game.HandyFunctionsObj.RedimStats()
        game.EditObj = New EditClass(System.IO.Path.Combine(TempFolder(), "editobj.txt"))
        Return game
    End Function

    Private Function Bottom(ByVal game As GameClass) As Bitmap
        ' Makes a blank image of the screen's size, passed to each window as its second argument.
        Return New Bitmap(game.ScreenWidth, game.ScreenHeight)
    End Function

    <Fact>
    Public Sub LauncherPlaysThePickedActionCard()
        Dim game As GameClass = Scenario()
        game.Data.AddEvent()
        game.Data.AddActionCard()
        game.Data.ActionCardObj(0).PPCost = 4
        game.Data.ActionCardObj(0).ExecuteEvent = 0
        game.Data.RegimeObj(0).AddActionCard(0)
        game.Data.RegimeObj(0).ResPts = 10
        Dim w As New PlayExtraWindowClass(game, Bottom(game), 128, 824)

        w.HandleMouseClick(630, 80, 1)
        ' Picking the card and playing it spends its PPCost of 4 from the regime's 10 points,
        ' leaving 6, and empties the hand to ActionCardCounter -1.
        w.HandleMouseClick(650, 177, 1)

        Assert.Equal(-1, game.Data.RegimeObj(0).ActionCardCounter)
        Assert.Equal(6, game.Data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub LauncherEndsTurnAndSavesAGameThatLoadsBack()
        Dim game As GameClass = Scenario()
        game.EditObj.LayerSupplyOn = True
        Dim w As New PlayExtraWindowClass(game, Bottom(game), 128, 824)

        ' Ending the turn returns screen command 4 and switches off the supply layer.
        Dim r As WindowReturnClass = w.HandleMouseClick(60, 45, 1)
        Assert.Equal(3, r.CommandType(0))
        Assert.Equal(4, r.CommandData(0))
        Assert.False(game.EditObj.LayerSupplyOn)

        ' The step after the save dialog, with a name typed without extension.
        Dim file As String = System.IO.Path.Combine(TempFolder(), "mysave")
        ' SaveGame adds .pt2 to a bare name, and the zipped file is unzipped before reading. The
        ' loaded data is still in turn at round 1.
        w.SaveGame(file)
        game.HandyFunctionsObj.Unzip(file & ".pt2")
        Dim loaded As DataClass = DataClass.deserialize(file & ".pt2")
        Assert.Equal(1, loaded.Round)
        Assert.True(loaded.InTurn)
        Assert.Equal("Town", loaded.LocObj(0).Name)
    End Sub

    <Fact>
    Public Sub OverviewPickSelectsTheLocationHexAndItsUnit()
        Dim game As GameClass = Scenario()
        Dim other As Integer = game.Data.AddUnit(4, 4)
        game.Data.UnitObj(other).Regime = 0
        game.EditObj.UnitSelected = other
        Dim w As New ProdFlapWindowClass(game, 200)
        ' Picking Town's row returns 25 in the second command slot and makes the city the order
        ' location. It also selects the city's hex and the HQ on it instead of the unit at 4,4.
        Dim r As WindowReturnClass = w.HandleMouseClick(100, 64, 1)
        Assert.Equal(25, r.CommandData(1))
        Assert.Equal(0, game.EditObj.OrderLoc)
        Assert.Equal(2, game.SelectX)
        Assert.Equal(0, game.EditObj.UnitSelected)
    End Sub

    <Fact>
    Public Sub ProductionPanelSetsItemShareAndHqAndTheTurnProducesIt()
        Dim game As GameClass = Scenario()
        game.EditObj.OrderLoc = 0
        Dim w As New ProdWindowClass(game, Bottom(game), 128, 824, -1, -1)

        w.HandleMouseClick(50, 52, 1)      ' slot 1
        w.HandleMouseClick(400, 68, 1)     ' item list row 2: Supply
        w.HandleMouseClick(289, 165, 1)    ' slider track end: 100%
        w.HandleMouseClick(650, 52, 1)     ' HQ list row 1

        Assert.Equal(0, game.Data.LocObj(0).Production(0))
        Assert.Equal(100, game.Data.LocObj(0).ProdPercent(0))
        Assert.Equal(0, game.Data.LocObj(0).HQ)

        ' Runs the turn steps in this order before LocationProduction, which then puts 10 supply
        ' into the HQ the city feeds.
        game.ProcessingObj.InitialAPPenalty(0)
        game.ProcessingObj.SetInitialReconAndZOC(0)
        game.ProcessingObj.LocationProduction()
        Assert.Equal(10, game.Data.UnitObj(0).Supply)
    End Sub

    <Fact>
    Public Sub BuildPanelBuildsWithTheSelectedUnitAndRefusesWhatItCannotPay()
        Dim game As GameClass = Scenario()
        Dim unr As Integer = game.Data.AddUnit(4, 5)
        game.Data.UnitObj(unr).Regime = 0
        game.Data.UnitObj(unr).HQ = 0
        game.Data.AddSFType()
        game.HandyFunctionsObj.AddTroops(unr, 0, 0, 5, 0, 100, 100, 100)
        game.EditObj.UnitSelected = unr
        game.Data.RegimeObj(0).ResPts = 5
        game.Data.LocTypeObj(0).PPCost = 8
        Dim w As New BuildWindowClass(game, Bottom(game), 128, 824)

        w.HandleMouseClick(50, 52, 1)      ' location type list row 1: City
        ' 5 points are short of the PPCost of 8, so nothing is built, and after raising the points
        ' the window must be refreshed before the button acts.
        w.HandleMouseClick(400, 127, 1)    ' Build, inactive
        Assert.Equal(0, game.Data.LocCounter)

        game.Data.RegimeObj(0).ResPts = 10
        w.DoRefresh()
        w.HandleMouseClick(400, 127, 1)
        ' The city is placed on the selected unit's hex 4,5 as location 1. It costs 8 of the 10
        ' points, leaving 2, and takes the unit's HQ.
        Assert.Equal(1, game.Data.LocCounter)
        Assert.Equal(1, game.Data.HexObj(4, 5).Location)
        Assert.Equal(2, game.Data.RegimeObj(0).ResPts)
        Assert.Equal(0, game.Data.LocObj(1).HQ)
    End Sub

    <Fact>
    Public Sub NewUnitPanelRaisesAUnitAtTheSelectedLocation()
        Dim game As GameClass = Scenario()
        game.Data.RegimeObj(0).ResPts = 5
        game.SelectX = 2
        game.SelectY = 2
        Dim w As New NewUnitWindowClass(game, Bottom(game), 128, 824)

        ' Raises the unit at the selected hex 2,2 as unit 1 of regime 0. The new unit becomes
        ' selected and costs RuleVar(46) points.
        w.HandleMouseClick(100, 57, 1)

        Assert.Equal(1, game.Data.UnitCounter)
        Assert.Equal(2, game.Data.UnitObj(1).X)
        Assert.Equal(0, game.Data.UnitObj(1).Regime)
        Assert.False(game.Data.UnitObj(1).IsHQ)
        Assert.Equal(1, game.EditObj.UnitSelected)
        Assert.Equal(5 - game.Data.RuleVar(46), game.Data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub PreferenceIsSavedAndReadBack()
        Dim game As GameClass = Scenario()
        Dim file As String = System.IO.Path.Combine(TempFolder(), "editobj.txt")
        game.EditObj = New EditClass(file)
        Dim w As New PrefsWindowClass(game, Bottom(game), 128, 824)

        ' The toggle is written to the file at once, so a new EditClass on the same path reads it
        ' back as false.
        w.HandleMouseClick(580, 57, 1)     ' Fog of war

        Assert.False(game.EditObj.PrefShowFOW)
        Assert.False(New EditClass(file).PrefShowFOW)
    End Sub
End Class
