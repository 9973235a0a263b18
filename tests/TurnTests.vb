''' <summary>
''' Runs whole-turn screens on the map from TwoRegimes: the game loop's timer step, combat, event
''' messages, history replay and stats. Each test adjusts a few regime flags, slots, events or
''' orders, builds one screen and drives it with HandleTimer, clicks or keys. It then checks
''' NewScreen from the returned WindowReturnClass along with Turn, Round, Phase, regime tallies and
''' selection. The loop tests that expect a saved turn to start set InTurn to False and Phase to -1
''' first.
''' </summary>
Public Class TurnTests
    ''' <summary>
    ''' A 12x10 map split at column 6 between regime 0 (west) and regime 1 (east). Each has an HQ
    ''' (units 0 and 2) and a troop unit of 5 (units 1 and 3); the troops face each other at 5,4
    ''' and 6,4. A town at 2,2 makes supply for regime 0's HQ. Round 1, Turn 0, in turn.
    ''' </summary>
    Private Function TwoRegimes() As GameClass
        Dim game As GameClass = NewGame()
        Dim data As New DataClass(12, 10)
        game.Data = data
        ' One AddRegime call is enough for RegimeObj(1) to exist, so the new DataClass already
        ' holds regime 0.
        data.AddRegime()
        data.RegimeObj(0).Name = "Red"
        data.RegimeObj(1).Name = "Blue"
        data.AddSFType()
        data.AddLocType()
        ' Location type 0 gets a production cap of 100 and allows item group 0 and people group 0;
        ' item type 0 is supply.
        data.LocTypeObj(0).MaxProd = 100
        data.LocTypeObj(0).ItemGroup(0) = True
        data.LocTypeObj(0).PeopleGroup(0) = True
        data.AddItemType()
        data.ItemTypeObj(0).IsSupply = True
        For x As Integer = 0 To data.MapWidth
            For y As Integer = 0 To data.MapHeight
                data.HexObj(x, y).Regime = If(x < 6, 0, 1)
            Next
        Next
        Dim reg As Integer
        For reg = 0 To 1
            ' NewUnit's result carries the new unit number in Data; for regime 1 the HQ goes to
            ' column 2 + 7 = 9 and the troop unit to 5 + 1 = 6.
            Dim hq As Integer = game.ProcessingObj.NewUnit(2 + reg * 7, 2, True, reg).Data
            Dim u As Integer = game.ProcessingObj.NewUnit(5 + reg, 4, False, reg).Data
            data.UnitObj(u).HQ = hq
            game.HandyFunctionsObj.AddTroops(u, 0, 0, 5, 0, 100, 100, 100)
        Next
        data.AddLoc(2, 2)
        data.HexObj(2, 2).Location = 0
        ' The town serves HQ unit 0 and puts all of its production into item 0.
        data.LocObj(0).HQ = 0
        data.LocObj(0).Production(0) = 0
        data.LocObj(0).ProdPercent(0) = 100
        data.Round = 1
        data.Turn = 0
        data.InTurn = True
        game.HandyFunctionsObj.RedimStats()
        Return game
    End Function

    <Fact>
    Public Sub LoadedGameStartsSavedTurnWithProductionAndEventMessage()
        Dim game As GameClass = TwoRegimes()
        game.Data.AddEvent()
        With game.Data.EventObj(0)
            ' CommandCounter 0 is the highest index, so the event has one command, whose string is
            ' expected as regime 0's first message.
            .CommandCounter = 0
            .CommandList(0).type = 3
            .CommandList(0).Data(0, 1) = 2
            .CommandList(0).Data(0, 4) = 4
            .CommandList(0).Data(0, 5) = 0
            .CommandList(0).Data(0, 7) = 4
            .CommandList(0).Data(0, 8) = -1
            .CommandList(0).DataString = "Spring"
        End With
        game.Data.InTurn = False
        game.EditObj.Phase = -1
        Dim screen As New GameLoopScreenClass(game)
        ' The first tick returns 7 and starts round 1, turn 0, with InTurn set, Phase 0 and a
        ' production tally of 10 for regime 0.
        Assert.Equal(7, screen.HandleTimer().NewScreen)
        Assert.Equal(0, game.Data.Turn)
        Assert.Equal(1, game.Data.Round)
        Assert.True(game.Data.InTurn)
        Assert.Equal(0, game.EditObj.Phase)
        Assert.Equal(10, game.Data.RegimeObj(0).SProd(0, 1))
        Assert.Equal("Spring", game.Data.RegimeObj(0).MessString(0))
        Assert.Equal(0, screen.HandleTimer().NewScreen)
    End Sub

    <Fact>
    Public Sub NextScenarioKeepsItsOwnSlotsAndTakesOverTheCarriedOnes()
        Dim game As GameClass = TwoRegimes()
        Dim file As String = System.IO.Path.Combine(TempFolder(), "next.at2")
        game.Data.GameSlot(5) = 7
        game.Data.serialize(file)
        game.HandyFunctionsObj.ZipFile(file)
        ' After saving with slot 5 at 7, the game in memory changes slot 5 and sets slot 450;
        ' loading LoadGame must keep the file's slot 5 and the current slot 450.
        game.Data.GameSlot(5) = 0
        game.Data.GameSlot(450) = 3
        game.Data.LoadGame = file
        game.Data.InTurn = False
        game.EditObj.Phase = -1
        Dim screen As New GameLoopScreenClass(game)
        screen.HandleTimer()
        Assert.Equal(7, game.Data.GameSlot(5))
        Assert.Equal(3, game.Data.GameSlot(450))
    End Sub

    <Fact>
    Public Sub LoopSkipsSleepingAndComputerRegimesAndRaisesRoundAfterTheLast()
        Dim game As GameClass = TwoRegimes()
        game.Data.AddRegime()
        game.Data.RegimeObj(1).Sleep = True
        game.Data.RegimeObj(2).AI = True
        game.HandyFunctionsObj.RedimStats()
        ' With regime 1 asleep and regime 2 computer-run, one tick returns 3, goes back to turn 0
        ' and raises the round to 2.
        Assert.Equal(3, New GameLoopScreenClass(game).HandleTimer().NewScreen)
        Assert.Equal(0, game.Data.Turn)
        Assert.Equal(2, game.Data.Round)
        Assert.Equal(3, UBound(game.Data.RegimeObj(2).SProd, 2))

        ' Without any human regime the next regime gets the turn rather than passing.
        game.Data.RegimeObj(0).AI = True
        Assert.Equal(3, New GameLoopScreenClass(game).HandleTimer().NewScreen)
        Assert.Equal(2, game.Data.Turn)
        Assert.Equal(2, game.Data.Round)
    End Sub

    <Fact>
    Public Sub LoopStopsOnAWinner()
        Dim game As GameClass = TwoRegimes()
        game.Data.RegimeObj(1).AI = True
        game.Data.VPWin = 5
        ' The 5 VP hex lies in regime 1's columns, so regime 1 meets VPWin and the tick returns 9.
        game.Data.HexObj(9, 5).VP = 5
        Assert.Equal(9, New GameLoopScreenClass(game).HandleTimer().NewScreen)
        Assert.Equal(1, game.Data.Winner)
        Assert.Equal(1, game.Data.Turn)
        Assert.Equal(1, game.Data.Round)
    End Sub

    <Fact>
    Public Sub BattleIsFoughtShownAndItsLossesStay()
        Dim game As GameClass = TwoRegimes()
        Dim hex As New Coordinate
        hex.x = 6
        hex.y = 4
        game.TempCombat = New CombatClass(game)
        game.EditObj.TempUnitList = New UnitList
        ' Unit 1 of regime 0 attacks hex 6,4, where regime 1's troop unit stands, under the land
        ' attack order type.
        game.EditObj.TempUnitList.add(1, -1)
        game.EditObj.OrderType = 2
        game.TempCombat.Init(hex, 1, game.EditObj.TempUnitList, 2)
        Dim screen As New CombatScreenClass(game)
        Dim left As Integer = 0
        For i As Integer = 0 To game.Data.SFCounter
            left += game.Data.SFObj(i).Qty
        Next
        ' The two troop units start with 5 each, so a total below 10 shows the losses are applied
        ' before any click.
        Assert.True(left < 10)
        Assert.Equal(0, screen.HandleMouseClick(640, 700, 1).NewScreen)
        Assert.Equal(3, screen.HandleMouseClick(640, 805, 1).NewScreen)
        ' Closing the combat screen clears TempCombat and resets OrderType to 0.
        Assert.Null(game.TempCombat)
        Assert.Equal(0, game.EditObj.OrderType)
    End Sub

    <Fact>
    Public Sub MessagesShowOneAtATimeThenTheQueueEmpties()
        Dim game As GameClass = TwoRegimes()
        ' A word wider than the text area, right before a line break, still ends its row.
        game.EventRelatedObj.ExecMessage(0, -1, 0, 0, New String("W"c, 120) & vbCrLf & "First")
        game.EventRelatedObj.ExecMessage(0, -1, 0, 0, "Second")
        Dim screen As New EventScreenClass(game, Nothing)
        ' Two messages are queued; after the first click MessCounter is still 1, and the second
        ' click empties the queue (-1) and returns 3.
        Assert.Equal(0, screen.HandleMouseClick(640, 825, 1).NewScreen)
        Assert.Equal(1, game.Data.RegimeObj(0).MessCounter)
        Assert.Equal(3, screen.HandleMouseClick(640, 825, 1).NewScreen)
        Assert.Equal(-1, game.Data.RegimeObj(0).MessCounter)
    End Sub

    <Fact>
    Public Sub HistoryReplaysTheTurnRegimesStepsAndEscapeLeaves()
        Dim game As GameClass = TwoRegimes()
        game.Data.FOWOn = False
        game.HandyFunctionsObj.ClearHistory(0)
        ' Regime 0's history holds one hex, 7,3; stepping the replay selects it.
        game.HandyFunctionsObj.HistoryAddHex(7, 3, 1)
        game.EditObj.OrderType = 26
        Dim screen As New HistoryScreenClass(game)
        Assert.True(screen.HandleMouseClick(398, 826, 1).flag)
        Assert.Equal(7, game.SelectX)
        Assert.Equal(3, game.SelectY)
        ' Key 27 (Escape) returns 3 and clears the history order type.
        Assert.Equal(3, screen.HandleKeyPress(27).NewScreen)
        Assert.Equal(0, game.EditObj.OrderType)
    End Sub

    <Fact>
    Public Sub StatsShowAndGoBackToPlay()
        Dim game As GameClass = TwoRegimes()
        ' A nonzero kill tally gives the stats screen something to show before its button returns
        ' 3.
        game.Data.RegimeObj(1).SKills(0, 1) = 3
        Dim screen As New StatsScreenClass(game)
        Assert.Equal(3, screen.HandleMouseClick(640, 835, 1).NewScreen)
    End Sub
End Class
