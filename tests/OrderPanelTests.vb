''' <summary>
''' Opens the in-game order windows on a small two-regime map and clicks them at fixed window points
''' to check each order's effect on units, regimes and EditObj. Scenario builds that map fresh for
''' every test. Constructing an order window already sets EditObj.OrderType and related fields, and
''' later clicks pick a target, set an amount and carry out the order. Map targets are set either by
''' a MapWindowClass click or by writing EditObj.TargetX and TargetY directly.
''' </summary>
Public Class OrderPanelTests
    ''' <summary>
    ''' A 10x8 land map in turn 1 of regime 0, with regime 1 beside it: an HQ (unit 0) at 2,2 with
    ''' 100 supply and 1000 land capacity, and an infantry unit (1) under it at 3,2. SF type 0 is
    ''' infantry, 1 aircraft (carry 10), 2 what infantry upgrades to.
    ''' </summary>
    Private Function Scenario() As GameClass
        Dim game As GameClass = NewGame()
        Dim data As New DataClass(10, 8)
        game.Data = data
        data.AddRegime()
        data.Round = 1
        data.Turn = 0
        data.AddSFType()
        data.AddSFType()
        data.AddSFType()
        data.SFTypeObj(0).Name = "Infantry"
        data.SFTypeObj(0).Weight = 1
        data.SFTypeObj(1).Theater = 2
        data.SFTypeObj(1).CarryCap = 10
        data.SFTypeObj(1).Weight = 0
        data.SFTypeObj(2).Name = "Guards"
        ' SF type 2 is marked for the people group of people 0 before AddPeople is called.
        data.SFTypeObj(2).PeopleGroup(data.PeopleObj(0).PeopleGroup) = True
        data.AddPeople()
        ' Gives landscape type 0 a move cost of 10 in all 100 slots.
        For i As Integer = 0 To 99
            data.LandscapeTypeObj(0).MoveCost(i) = 10
        Next
        ' The map indices run 0 to 10 by 0 to 8, and every hex is owned and seen by regime 0.
        For x As Integer = 0 To 10
            For y As Integer = 0 To 8
                data.HexObj(x, y).Regime = 0
                data.HexObj(x, y).SeeNow(0) = 1
            Next
        Next
        Dim hq As Integer = data.AddUnit(2, 2)
        data.UnitObj(hq).Regime = 0
        data.UnitObj(hq).IsHQ = True
        data.UnitObj(hq).Supply = 100
        data.UnitObj(hq).LandCap = 1000
        game.HandyFunctionsObj.AddTroops(hq, 0, 0, 2, 0, 100, 100, 100)
        Dim inf As Integer = data.AddUnit(3, 2)
        data.UnitObj(inf).Regime = 0
        data.UnitObj(inf).HQ = hq
        game.HandyFunctionsObj.AddTroops(inf, 0, 0, 5, 0, 100, 100, 100)
        ' Sizes TempValue to the map's bounds for the windows that read it.
        game.EditObj.TempValue = New Integer(10, 8) {}
        Return game
    End Function

    <Fact>
    Public Sub TransferMovesSupplyToTheClickedUnitWithinCapacity()
        Dim game As GameClass = Scenario()
        game.EditObj.UnitSelected = 0
        Dim w As New TransferWindowClass(game, Nothing, 0, 0)
        Assert.Equal(9, game.EditObj.OrderType)
        Assert.Equal(0, game.EditObj.OrderUnit)
        ' The target is picked on the map; a click on an empty hex picks none.
        Dim map As New MapWindowClass(game, 265, 220)
        ' Map clicks use the hex centre with an extra 24 for odd columns. Hex 5,5 is (297, 288)
        ' and empty, and hex 3,2 is (191, 144) and holds unit 1.
        map.HandleMouseClick(5 * 53 + 32, 5 * 48 + 48, 1)
        Assert.Equal(-1, game.EditObj.OrderTarget)
        map.HandleMouseClick(3 * 53 + 32, 2 * 48 + 48, 1)
        Assert.Equal(1, game.EditObj.OrderTarget)
        w.DoRefresh()
        w.HandleMouseClick(400, 24, 1)
        w.HandleMouseClick(800, 40, 1)
        ' With LandCap 0 the transfer is refused and the HQ keeps 100. With 1000 it moves 10
        ' supply to unit 1 and uses up some of the HQ's LandCap.
        game.Data.UnitObj(0).LandCap = 0
        w.HandleMouseClick(770, 77, 1)
        Assert.Equal(100, game.Data.UnitObj(0).Supply)
        game.Data.UnitObj(0).LandCap = 1000
        w.HandleMouseClick(770, 77, 1)
        Assert.Equal(90, game.Data.UnitObj(0).Supply)
        Assert.Equal(10, game.Data.UnitObj(1).Supply)
        Assert.True(game.Data.UnitObj(0).LandCap < 1000)
    End Sub

    <Fact>
    Public Sub StrategicTransferMovesThePickedUnitButNotOutOfRange()
        Dim game As GameClass = Scenario()
        game.EditObj.UnitSelected = 1
        Dim w As New StrategicWindowClass(game, Nothing, 0, 0)
        Assert.Equal(18, game.EditObj.OrderType)
        Assert.Equal(0, game.EditObj.OrderUnit)
        w.HandleMouseClick(400, 40, 1)
        Assert.Equal(1, game.EditObj.OrderTarget)
        ' Hex 8,6 of regime 1 is refused and unit 1 stays at x 3. The own hex 6,4 is accepted, the
        ' unit is listed there and OrderTarget is cleared.
        game.Data.HexObj(8, 6).Regime = 1
        game.EditObj.TargetX = 8
        game.EditObj.TargetY = 6
        w.HandleMouseClick(790, 27, 1)
        Assert.Equal(3, game.Data.UnitObj(1).X)
        game.EditObj.TargetX = 6
        game.EditObj.TargetY = 4
        w.HandleMouseClick(790, 27, 1)
        Assert.Equal(6, game.Data.UnitObj(1).X)
        Assert.Equal(4, game.Data.UnitObj(1).Y)
        Assert.Equal(1, game.Data.HexObj(6, 4).UnitList(0))
        Assert.Equal(-1, game.EditObj.OrderTarget)
    End Sub

    <Fact>
    Public Sub AirSupplyNeedsSupplyThenGoesToTheCombatScreen()
        Dim game As GameClass = Scenario()
        Dim air As Integer = game.Data.AddUnit(2, 2)
        game.Data.UnitObj(air).Regime = 0
        game.Data.UnitObj(air).HQ = 0
        ' The air unit gets three subformations of SF type 1, whose CarryCap 10 gives the window's
        ' AirSupplyCarry of 3 × 10 = 30.
        game.HandyFunctionsObj.AddTroops(air, 1, 0, 3, 0, 100, 100, 100)
        game.Data.UnitObj(0).Supply = 0
        game.EditObj.UnitSelected = air
        game.SelectX = 4
        game.SelectY = 3
        Dim w As New AirSupplyWindowClass(game, Nothing, 0, 0)
        Assert.Equal(40, game.EditObj.OrderType)
        Assert.Equal(0, game.EditObj.AirSupplyHq)
        Assert.Equal(30, game.EditObj.AirSupplyCarry)
        ' With the HQ at supply 0, the execute click returns no command.
        Assert.Equal(-1, w.HandleMouseClick(710, 27, 1).Counter)
        game.Data.UnitObj(0).Supply = 100
        w.DoRefresh()
        ' After DoRefresh reads the HQ's new supply, three clicks raise the points to 30, the
        ' carry limit.
        w.HandleMouseClick(635, 40, 1)
        w.HandleMouseClick(635, 40, 1)
        w.HandleMouseClick(635, 40, 1)
        Assert.Equal(30, game.EditObj.AirSupplyPts)
        Dim r As WindowReturnClass = w.HandleMouseClick(710, 27, 1)
        Assert.Equal(3, r.CommandType(0))
        Assert.Equal(5, r.CommandData(0))
        Assert.Equal(4, game.EditObj.TargetX)
        Assert.Equal(CombatClass.AIRSUPPLY, game.TempCombat.CombatType)
    End Sub

    <Fact>
    Public Sub DiplomacyDeclaresWarOnThePickedRegime()
        Dim game As GameClass = Scenario()
        ' Relations start at 1 both ways, and the pick and declare clicks set both sides to 0.
        game.Data.RegimeObj(0).RegimeRel(1) = 1
        game.Data.RegimeObj(1).RegimeRel(0) = 1
        Dim w As New DipWindowClass(game, Nothing, 0, 0)
        w.HandleMouseClick(400, 24, 1)
        w.HandleMouseClick(700, 27, 1)
        Assert.Equal(0, game.Data.RegimeObj(0).RegimeRel(1))
        Assert.Equal(0, game.Data.RegimeObj(1).RegimeRel(0))
    End Sub

    <Fact>
    Public Sub ResearchIsBoughtWithPointsAndRefusedWithout()
        Dim game As GameClass = Scenario()
        game.Data.AddResearch()
        game.Data.AddResearch()
        game.Data.ResearchObj(0).PointCost(0) = 60
        game.Data.ResearchObj(1).PointCost(0) = 60
        game.Data.RegimeObj(0).ResPts = 100
        game.EditObj.OrderType = 23
        Dim w As New PlayResearchWindowClass(game)
        ' Each project costs 60 of the 100 points. The first buy leaves 40, the second is refused
        ' and the points stay 40, and the close click resets OrderType from 23 to 0.
        w.HandleMouseClick(100, 114, 1)
        w.HandleMouseClick(600, 167, 1)
        Assert.True(game.Data.RegimeObj(0).ResField(0))
        Assert.Equal(40, game.Data.RegimeObj(0).ResPts)
        w.HandleMouseClick(100, 130, 1)
        w.HandleMouseClick(600, 167, 1)
        Assert.False(game.Data.RegimeObj(0).ResField(1))
        Assert.Equal(40, game.Data.RegimeObj(0).ResPts)
        Dim r As WindowReturnClass = w.HandleMouseClick(930, 32, 1)
        Assert.Equal(3, r.CommandData(0))
        Assert.Equal(0, game.EditObj.OrderType)
    End Sub

    <Fact>
    Public Sub SubformationsUpgradeWithHqSupplyAndDisband()
        Dim game As GameClass = Scenario()
        game.Data.SFTypeObj(0).UpgradeToo = 2
        game.Data.SFTypeObj(0).UpgradeCost = game.Data.RuleVar(77) * 30
        game.EditObj.UnitSelected = 1
        Dim w As New SFWindowClass(game)
        w.HandleMouseClick(100, 114, 1)
        w.HandleMouseClick(755, 190, 1)
        w.HandleMouseClick(830, 182, 1)
        Dim unit As UnitClass = game.Data.UnitObj(1)
        ' Upgrading splits the 5 infantry: 3 move to a new entry of type 2, 2 stay, and the HQ
        ' pays from its supply, 100 down to 10.
        Assert.Equal(2, game.Data.SFObj(unit.SFList(1)).Type)
        Assert.Equal(3, game.Data.SFObj(unit.SFList(1)).Qty)
        Assert.Equal(2, game.Data.SFObj(unit.SFList(0)).Qty)
        Assert.Equal(10, game.Data.UnitObj(0).Supply)
        ' The disband click removes the infantry entry, leaving only the type 2 entry at index 0.
        w.HandleMouseClick(100, 114, 1)
        w.HandleMouseClick(590, 107, 1)
        Assert.Equal(0, unit.SFCount)
        Assert.Equal(2, game.Data.SFObj(unit.SFList(0)).Type)
        Assert.Equal(3, w.HandleMouseClick(950, 32, 1).CommandData(0))
    End Sub
End Class
