''' <summary>
''' Screen 4: on its first timer tick it ends the turn of Data.Turn, moves Turn on to the next
''' regime and runs that regime's start of turn, then hands over to screen 7 (messages), 3 (play)
''' or 9 (stats, once there is a winner). EditObj.Phase -1 (a loaded game or a new start) starts
''' the saved Turn without ending one first.
''' </summary>
Public Class GameLoopScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Set on the first tick, so later ticks (a long turn or a message box lets the timer run)
    ''' do the work only once.
    ''' </summary>
    Dim Done As Boolean

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, -2)
    End Sub

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim tmp As New ScreenReturnClass
        If Done Then Return tmp
        Done = True

        If Game.EditObj.Phase = -1 Then
            Game.EditObj.Phase = 0
            Game.HandyFunctionsObj.RedimStats()
            If Game.Data.RegimeObj(Game.Data.Turn).Sleep Then NextTurn()
        Else
            EndTurn()
        End If

        Do
            StartTurn()
            ' An event asked for the next scenario: it starts at round 1 with its first regime.
            If Len(Game.Data.LoadGame) > 0 Then
                Game.HandyFunctionsObj.LoadGameNow()
                If Game.Data.Round = 0 Then
                    Game.Data.Round = 1
                    Game.HandyFunctionsObj.RedimStats()
                    NextTurn()
                    Continue Do
                End If
            End If
            Game.ProcessingObj.CheckForWinner()
            If Game.Data.Winner > -1 Then Exit Do
            ' Nothing plays a computer regime, so it passes; without any human regime the player
            ' gets the turn instead.
            If Game.Data.RegimeObj(Game.Data.Turn).AI = False Or Game.HandyFunctionsObj.GetHumanPlayers() = 0 Then Exit Do
            EndTurn()
        Loop

        Game.Data.InTurn = True
        Game.EditObj.UnitSelected = -1
        Game.EditObj.OrderType = 0
        Game.HandyFunctionsObj.SetInitialXY(Game.Data.Turn)
        If Game.Data.Winner > -1 Then
            tmp.NewScreen = 9
        ElseIf Game.Data.RegimeObj(Game.Data.Turn).MessCounter > -1 Then
            tmp.NewScreen = 7
        Else
            tmp.NewScreen = 3
        End If
        Return tmp
    End Function

    ''' <summary>
    ''' ClearHistory runs while Turn is still the regime that ends, since it also resets that
    ''' regime's units.
    ''' </summary>
    Sub EndTurn()
        Game.HandyFunctionsObj.ClearHistory(Game.Data.Turn)
        Game.Data.InTurn = False
        NextTurn()
    End Sub

    ''' <summary>
    ''' Next awake regime in ascending order; passing the last one starts a new round.
    ''' </summary>
    Sub NextTurn()
        Dim i As Integer
        For i = 0 To Game.Data.RegimeCounter
            Game.Data.Turn += 1
            If Game.Data.Turn > Game.Data.RegimeCounter Then
                Game.Data.Turn = 0
                Game.Data.Round += 1
                Game.HandyFunctionsObj.RedimStats()
            End If
            If Game.Data.RegimeObj(Game.Data.Turn).Sleep = False Then Exit Sub
        Next
    End Sub

    ''' <summary>
    ''' Raid damage and AP penalties first, as supply, production and movement read them; supply
    ''' before ApToSf, which uses what was delivered.
    ''' </summary>
    Sub StartTurn()
        Dim reg As Integer = Game.Data.Turn
        Game.HandyFunctionsObj.DoAntiInfraDammage(False)
        Game.ProcessingObj.InitialAPPenalty(reg)
        If Game.Data.RuleVar(79) = 1 Then Game.ProcessingObj.AutoConquerNeutral(reg)
        Game.ProcessingObj.SetInitialReconAndZOC(reg)
        Game.ProcessingObj.IntialZOCConquestCheck(reg)
        Game.ProcessingObj.DoAutoRecoverLocations(reg)
        Game.ProcessingObj.LocationProduction()
        Game.ProcessingObj.DoSupplySystem()
        Game.ProcessingObj.ApToSf()
        Game.ProcessingObj.DoEntrench(reg)
        Game.ProcessingObj.DoMorale(reg)
        Game.ProcessingObj.DoTraining(reg)
        Game.ProcessingObj.SetExtraStat(reg)
        Game.EventRelatedObj.DoCheckEvents(0)
    End Sub
End Class
