''' <summary>
''' Runs scenario events as small scripts stored in game.Data.EventObj, where each event is a
''' numbered command list that can check conditions, execute actions, set variables and loop.
''' DoCheckEvents picks events by check mode and hands each one to DoCheckSpecificEvent, which walks
''' the command list. Operands come from GetItemValue and GetVarValue, and actions go through
''' ExecuteExec. GetItemValue and ExecuteExec map a numeric code to one of the Check functions,
''' which return an Integer, or one of the Exec subs, which change game.Data. All of them share
''' game.Data.TempVar(0..999). It is cleared at the start of each event run and also carries results
''' back, with several Exec subs writing counts into TempVar(999).
''' </summary>
Public Class EventRelatedClass
    ''' <summary>
    ''' The game whose Data every method reads and writes. A second instance built on the same game,
    ''' as ExecPlayActionCard creates, works on the same state.
    ''' </summary>
    Dim game As GameClass
    Public Sub New(ByVal tgame As GameClass)
        game = tgame
    End Sub

    ''' <summary>
    ''' Runs every event whose CheckMode equals checkMode and that is not Blocked, in index order.
    ''' TempVar(0) and TempVar(1) stay 0 for these runs. Blocked is read only when the loop reaches
    ''' an event, so an event blocked by an earlier event in the same pass is already skipped.
    ''' </summary>
    Public Sub DoCheckEvents(ByVal checkMode As Integer)
        Dim enr As Integer

        ' EventCounter is the highest event index, so -1 means there are no events.
        If game.Data.EventCounter = -1 Then Exit Sub

        For enr = 0 To game.Data.EventCounter
            If game.Data.EventObj(enr).CheckMode = checkMode Then
                If game.Data.EventObj(enr).Blocked = False Then
                    DoCheckSpecificEvent(enr, -1, -1)
                End If
            End If
        Next enr
    End Sub

    ''' <summary>
    ''' Interprets one event's CommandList from index 0 to CommandCounter, using tc as the program
    ''' counter. The command types are 1 check (opens a block), 2 end check, 3 exec, 4 set, 5 loop
    ''' and 6 end loop; any other type does nothing. When tv0 or tv1 is not -1, it seeds TempVar(0)
    ''' or TempVar(1), so a caller can pass parameters in. Recursion through ExecExecuteEvent or
    ''' ExecPlayActionCard works because the loop counters are local, but TempVar is shared.
    ''' </summary>
    Public Sub DoCheckSpecificEvent(ByVal enr As Integer, Optional ByVal tv0 As Integer = -1, Optional ByVal tv1 As Integer = -1)
        Dim data1, data2, data3, i, tc, tloopcounter(), lc2, lc3 As Integer
        Dim execute As Boolean

        ' An event with no commands returns at once, and TempVar is left untouched in that case.
        If game.Data.EventObj(enr).CommandCounter = -1 Then Exit Sub

        'Reset loop counter
        ReDim tloopcounter(game.Data.EventObj(enr).CommandCounter)

        'Reset tempvar
        For i = 0 To 999
            ' All 1000 TempVar slots are zeroed before any command runs, so values never carry
            ' over from an earlier event run. A nested run started by ExecExecuteEvent clears the
            ' caller's values in the same way.
            game.Data.TempVar(i) = 0
        Next i
        If tv0 > -1 Then
            game.Data.TempVar(0) = tv0
        End If
        If tv1 > -1 Then
            game.Data.TempVar(1) = tv1
        End If


        ' tloopcounter(i) counts visits to command i. Only a Loop command reads it, to tell its
        ' first visit (count 0, set the start value) from later visits (increment). It has one
        ' slot per command, 0 to CommandCounter.
        tc = 0
        Do
            ' Check compares operand item 0 with operand item 2 using the operator in Data(1,1): 1
            ' is greater-than, 2 less-than and 3 equal. Any other operator never executes the
            ' block. Operands come from GetItemValue, so each can be a variable, a constant or the
            ' result of a Check function.
            If game.Data.EventObj(enr).CommandList(tc).type = 1 Then
                'Check command
                execute = False
                ' Both operands are fetched before the operator is examined, so a Check function
                ' used as an operand runs even when the operator code is not 1 to 3.
                data1 = GetItemValue(enr, tc, 0)
                data2 = game.Data.EventObj(enr).CommandList(tc).Data(1, 1)
                data3 = GetItemValue(enr, tc, 2)

                If data2 = 1 Then
                    If data1 > data3 Then execute = True
                ElseIf data2 = 2 Then
                    If data1 < data3 Then execute = True
                ElseIf data2 = 3 Then
                    If data1 = data3 Then execute = True
                End If

                ' A false check skips its body by scanning forward and counting nesting. Each
                ' inner Check adds one, each EndCheck subtracts one, and depth -1 marks the
                ' matching EndCheck. tc is set to that EndCheck, so the later tc+1 resumes after
                ' it. Example: with Check, Check, EndCheck, EndCheck, Exec at indices 0 to 4, a
                ' false check at 0 sees depths 1, 0 and -1 at 1, 2 and 3, and execution continues
                ' at 4.
                If execute = False Then 'find the end of the check
                    If tc < game.Data.EventObj(enr).CommandCounter Then
                        lc3 = 0
                        For lc2 = tc + 1 To game.Data.EventObj(enr).CommandCounter
                            If game.Data.EventObj(enr).CommandList(lc2).type = 1 Then lc3 = lc3 + 1 'check
                            If game.Data.EventObj(enr).CommandList(lc2).type = 2 Then lc3 = lc3 - 1 'end check
                            If lc3 = -1 Then
                                tc = lc2
                                Exit For
                            End If
                        Next lc2
                        ' When no EndCheck matches, a message box names the event and tc stays on
                        ' the check. The following commands then run as if the check had passed.
                        If lc3 <> -1 Then MsgBox("Faulty Event. No EndCheck found. Event Number = " & Str(enr), , "Advanced Tactics")

                    Else
                        ' A check on the last command has no room for an EndCheck. The message is
                        ' shown and the run ends, because tc+1 passes CommandCounter.
                        MsgBox("Wrong placed Check, no EndCheck. Event Number = " & Str(enr), , "Advanced Tactics")
                    End If
                End If

            ElseIf game.Data.EventObj(enr).CommandList(tc).type = 2 Then
                'Do nothing

            ElseIf game.Data.EventObj(enr).CommandList(tc).type = 3 Then
                'Execute command
                ExecuteExec(enr, tc)

                'Set command
            ElseIf game.Data.EventObj(enr).CommandList(tc).type = 4 Then
                ' Set command: Data(0,1) picks the target. 1 is TempVar(Data(0,2)), 2 is
                ' RegimeSlot(Data(0,3)) of regime Data(0,2), and 3 is GameSlot(Data(0,2)).
                ' Data(1,1) picks the operation: 1 assign, 2 add, 3 subtract, 4 divide, 5
                ' multiply. Item 2 supplies the value, and other codes change nothing.
                With game.Data.EventObj(enr).CommandList(tc)
                    data2 = .Data(1, 1)
                    data3 = GetItemValue(enr, tc, 2)
                    If .Data(0, 1) = 1 Then
                        'TempVar
                        If data2 = 1 Then
                            ' Data(0,2) indexes TempVar directly, so a Set can also overwrite
                            ' TempVar(999), the slot several Exec subs use to return counts.
                            game.Data.TempVar(.Data(0, 2)) = data3
                        ElseIf data2 = 2 Then
                            game.Data.TempVar(.Data(0, 2)) += data3
                        ElseIf data2 = 3 Then
                            game.Data.TempVar(.Data(0, 2)) -= data3
                        ElseIf data2 = 4 Then
                            ' Division uses / followed by Int, which floors. 7 divided by 2 stores
                            ' 3, and -7 divided by 2 stores -4.
                            game.Data.TempVar(.Data(0, 2)) = Int(game.Data.TempVar(.Data(0, 2)) / data3)
                        ElseIf data2 = 5 Then
                            game.Data.TempVar(.Data(0, 2)) = Int(game.Data.TempVar(.Data(0, 2)) * data3)
                        End If
                    ElseIf .Data(0, 1) = 2 Then
                        'regimevar
                        If data2 = 1 Then
                            game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) = data3
                        ElseIf data2 = 2 Then
                            game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) += data3
                        ElseIf data2 = 3 Then
                            game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) -= data3
                        ElseIf data2 = 4 Then
                            game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) = Int(game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) / data3)
                        ElseIf data2 = 5 Then
                            game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) = Int(game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) * data3)
                        End If
                    ElseIf .Data(0, 1) = 3 Then
                        'gamevar
                        If data2 = 1 Then
                            game.Data.GameSlot(.Data(0, 2)) = data3
                        ElseIf data2 = 2 Then
                            game.Data.GameSlot(.Data(0, 2)) += data3
                        ElseIf data2 = 3 Then
                            game.Data.GameSlot(.Data(0, 2)) -= data3
                        ElseIf data2 = 4 Then
                            game.Data.GameSlot(.Data(0, 2)) = Int(game.Data.GameSlot(.Data(0, 2)) / data3)
                        ElseIf data2 = 5 Then
                            game.Data.GameSlot(.Data(0, 2)) = Int(game.Data.GameSlot(.Data(0, 2)) * data3)
                        End If
                    End If
                End With

                'Loop
            ElseIf game.Data.EventObj(enr).CommandList(tc).type = 5 Then
                ' Loop: Data(0,0) is the TempVar index used as the counter, item 1 is the start
                ' and item 2 the inclusive end. On the first visit the counter is set to the
                ' start. On each later visit it is incremented, and once it exceeds the end,
                ' control jumps past the matching EndLoop. Start 1 and end 3 run the body with 1,
                ' 2 and 3. If the start already exceeds the end, the body still runs once, because
                ' the end is only tested on later visits.
                data1 = game.Data.EventObj(enr).CommandList(tc).Data(0, 0)
                data2 = GetItemValue(enr, tc, 1)
                data3 = GetItemValue(enr, tc, 2)
                If tloopcounter(tc) = 0 Then
                    game.Data.TempVar(data1) = data2
                Else
                    game.Data.TempVar(data1) += 1
                    ' The end value is re-read through GetItemValue on every visit. A body that
                    ' changes the variable behind item 2 therefore changes how many times the loop
                    ' runs.
                    If game.Data.TempVar(data1) > data3 Then
                        'find end loop
                        If tc < game.Data.EventObj(enr).CommandCounter Then
                            lc3 = 0
                            For lc2 = tc + 1 To game.Data.EventObj(enr).CommandCounter
                                If game.Data.EventObj(enr).CommandList(lc2).type = 5 Then lc3 = lc3 + 1 'check
                                If game.Data.EventObj(enr).CommandList(lc2).type = 6 Then lc3 = lc3 - 1 'end check
                                If lc3 = -1 Then
                                    tc = lc2
                                    Exit For
                                End If
                            Next lc2
                            ' When no EndLoop matches, the message is shown and execution simply
                            ' continues with the next command.
                            If lc3 <> -1 Then MsgBox("Fawlty Event. No EndCheck found.", , "Advanced Tactics")
                        Else
                            MsgBox("Wrong placed LOOPER", , "Advanced Tactics")
                        End If
                    End If
                End If


                'End Loop
            ElseIf game.Data.EventObj(enr).CommandList(tc).type = 6 Then
                ' EndLoop scans backwards for its Loop with the same depth counting, reversed. tc
                ' becomes the command before the Loop, so tc+1 revisits the Loop, which then
                ' increments its counter. Every command between the Loop and this EndLoop gets its
                ' visit count reset, so a nested Loop restarts from its start value on the next
                ' outer pass. The Loop itself keeps its count, because the scan exits before the
                ' reset for that index.
                If tc > 0 Then
                    lc3 = 0
                    For lc2 = tc - 1 To 0 Step -1
                        If game.Data.EventObj(enr).CommandList(lc2).type = 6 Then lc3 = lc3 + 1 'check
                        If game.Data.EventObj(enr).CommandList(lc2).type = 5 Then lc3 = lc3 - 1 'end check
                        If lc3 = -1 Then
                            tc = lc2 - 1
                            Exit For
                        End If
                        tloopcounter(lc2) = 0
                    Next lc2
                    If lc3 <> -1 Then MsgBox("Fawlty Event. No EndCheck found.", , "Advanced Tactics")
                Else
                    ' An EndLoop at command index 0 has nothing to return to. The message is shown
                    ' and execution moves on.
                    MsgBox("END LOOP at wrong place", , "Advanced Tactics")
                End If

            End If

            ' Records the visit to command tc. The guard matters when an EndLoop jumps back to a
            ' Loop at command index 0: tc is then -1 and has no slot. The Loop's own count is
            ' already above 0 from its first visit.
            If tc > -1 Then tloopcounter(tc) = tloopcounter(tc) + 1

            tc = tc + 1
        Loop While tc <= game.Data.EventObj(enr).CommandCounter

    End Sub

    ''' <summary>
    ''' Evaluates operand itemnr of a command. Data(itemnr,0)=1 reads a variable or constant through
    ''' GetVarValue at offset 0, with the kind in Data(itemnr,1) and the index and slot in
    ''' Data(itemnr,2) and Data(itemnr,3). Data(itemnr,0)=2 calls the Check function numbered
    ''' Data(itemnr,1) with up to four arguments, read at offsets 3, 6, 9 and 12, which are fields
    ''' 4–6, 7–9, 10–12 and 13–15. Any other code gives -1.
    ''' </summary>
    Public Function GetItemValue(ByVal enr As Integer, ByVal linenr As Integer, ByVal itemnr As Integer) As Integer
        Dim data1, data2, data3, data4 As Integer

        With game.Data.EventObj(enr).CommandList(linenr)
            If .Data(itemnr, 0) = 1 Then
                Return GetVarValue(enr, linenr, itemnr, 0)
            ElseIf .Data(itemnr, 0) = 2 Then
                ' Check number 0 means no function is set, and -1 is returned before any argument
                ' is read.
                If .Data(itemnr, 1) = 0 Then Return -1
                ' CheckTypeVarCount gives how many arguments this check uses. Arguments beyond
                ' that count stay 0, the default of the local Integers. A check with two arguments
                ' reads only fields 4–6 and 7–9.
                If game.Data.CheckTypeVarCount(.Data(itemnr, 1)) > 0 Then data1 = GetVarValue(enr, linenr, itemnr, 3)
                If game.Data.CheckTypeVarCount(.Data(itemnr, 1)) > 1 Then data2 = GetVarValue(enr, linenr, itemnr, 6)
                If game.Data.CheckTypeVarCount(.Data(itemnr, 1)) > 2 Then data3 = GetVarValue(enr, linenr, itemnr, 9)
                If game.Data.CheckTypeVarCount(.Data(itemnr, 1)) > 3 Then data4 = GetVarValue(enr, linenr, itemnr, 12)


                ' Each Check function's Integer is returned directly. An exception inside one,
                ' such as a regime or hex index outside its array, is caught: a message box names
                ' the event and command index, and the function falls through to -1. A check
                ' number above 41 also ends at -1, without a message.
                Try
                    If .Data(itemnr, 1) = 1 Then
                        Return CheckTurn(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 2 Then
                        Return CheckHexOwner(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 3 Then
                        Return CheckRound(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 4 Then
                        Return CheckRegimeMorale(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 5 Then
                        Return CheckWinner(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 6 Then
                        Return CheckWar(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 7 Then
                        Return CheckPeace(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 8 Then
                        Return CheckUnitsFrom(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 9 Then
                        Return CheckOtherPeoplePP(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 10 Then
                        Return CheckRandomPercent(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 11 Then
                        Return CheckLT(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 12 Then
                        Return CheckSprite(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 13 Then
                        Return CheckSlot(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 14 Then
                        Return CheckMapWidth(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 15 Then
                        Return CheckMapHeight(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 16 Then
                        Return CheckYear(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 17 Then
                        Return CheckMonth(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 18 Then
                        Return CheckDay(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 19 Then
                        Return CheckifAI(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 20 Then
                        Return CheckPolPts(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 21 Then
                        Return CheckVP(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 22 Then
                        Return CheckDiffDate(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 23 Then
                        Return CheckSupplyNeeded(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 24 Then
                        Return CheckHQFor(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 25 Then
                        Return CheckSpecificPPLprod(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 26 Then
                        Return CheckLocType(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 27 Then
                        Return CheckHasActionCard(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 28 Then
                        Return CheckDiplomaticBlock(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 29 Then
                        Return CheckSleep(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 30 Then
                        Return CheckHistoryHasActionCard(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 31 Then
                        Return Checksftypeinarea(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 32 Then
                        Return Checkpowerpointsinarea(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 33 Then
                        Return Checksftypeinxy(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 34 Then
                        Return CheckRegimeKills(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 35 Then
                        Return CheckRegimeLosses(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 36 Then
                        Return CheckRegimeProduction(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 37 Then
                        Return CheckRegimeCount(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 38 Then
                        Return CheckIfNeighbour(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 39 Then
                        Return CheckDistance(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 40 Then
                        Return Checksftypegroupinxy(data1, data2, data3, data4)
                    ElseIf .Data(itemnr, 1) = 41 Then
                        Return CheckResearch(data1, data2, data3, data4)
                    End If
                Catch
                    MsgBox("Error in Check command in event #" & Str(enr) & " on line nr #" & Str(linenr), , "Advanced Tactics")
                End Try
            End If
        End With
        ' The same -1 can also come from a Check itself, for example CheckHexOwner on a hex whose
        ' Regime is -1.
        Return -1
    End Function

    ''' <summary>
    ''' Runs the action of an exec command. Data(0,1) is the exec number, and ExecTypeVarCount gives
    ''' how many of the four arguments to fetch through GetVarValue, using the same offsets 3, 6, 9
    ''' and 12 as checks, all on item 0. DataString is passed as the text argument. The exec numbers
    ''' are tested one by one, and since they are distinct, at most one sub runs.
    ''' </summary>
    Public Sub ExecuteExec(ByVal enr As Integer, ByVal linenr As Integer)
        Dim data1, data2, data3, data4 As Integer
        With game.Data.EventObj(enr).CommandList(linenr)
            ' Exec number 0 marks an empty command, so nothing runs and no argument is read.
            If .Data(0, 1) = 0 Then
                Exit Sub
            End If
            If game.Data.ExecTypeVarCount(.Data(0, 1)) > 0 Then data1 = GetVarValue(enr, linenr, 0, 3)
            If game.Data.ExecTypeVarCount(.Data(0, 1)) > 1 Then data2 = GetVarValue(enr, linenr, 0, 6)
            If game.Data.ExecTypeVarCount(.Data(0, 1)) > 2 Then data3 = GetVarValue(enr, linenr, 0, 9)
            If game.Data.ExecTypeVarCount(.Data(0, 1)) > 3 Then data4 = GetVarValue(enr, linenr, 0, 12)


            ' An exception in any exec sub is caught and reported with the event and command
            ' index. Changes the sub made before the exception stay in place.
            Try

                If .Data(0, 1) = 1 Then ExecGiveRegimeResP(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 2 Then ExecMessage(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 3 Then ExecChangeDip(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 4 Then ExecSetWinner(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 5 Then ExecAddRegimeMorale(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 6 Then ExecAddUnit(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 7 Then ExecLoad(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 8 Then ExecSetSleep(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 9 Then ExecJoinRegime(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 10 Then ExecChangeProdMod(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 11 Then ExecMessage2(data1, data2, data3, data4, .DataString)
                ' Exec 12 receives enr, the running event, instead of data1, so it always blocks
                ' the event that contains the command. The rest of the current run still
                ' completes.
                If .Data(0, 1) = 12 Then ExecBlockEvent(enr, data2, data3, data4, .DataString)
                If .Data(0, 1) = 13 Then ExecChangeRegimeName(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 14 Then ExecJoinArea(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 15 Then ExecDisbandUnits(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 16 Then ExecChangeDipBlock(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 17 Then ExecDoStructuralDammage(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 18 Then ExecSetLT(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 19 Then ExecSetSprite(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 20 Then ExecSetSlot(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 21 Then ExecChangecombatMod(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 22 Then ExecMoveModifier(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 23 Then ExecCombatModifier(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 24 Then ExecWheater(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 25 Then ExecChangeRiver(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 26 Then ExecChangeRoad(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 27 Then ExecChangeBridge(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 28 Then ExecChangeAIVP(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 29 Then ExecChangeLocType(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 30 Then ExecGiveSupply(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 31 Then ExecSetRulevar(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 32 Then ExecChangePeople(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 33 Then ExecGiveReinforcements(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 34 Then ExecGiveActionCard(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 35 Then ExecReadinessLoss(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 36 Then ExecAddHisActionCard(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 37 Then ExecRemoveHisActionCard(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 38 Then ExecHQPeopleConflict(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 39 Then ExecLTReadinessLoss(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 40 Then ExecLTMoraleLoss(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 41 Then ExecSetItemCost(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 42 Then ExecSetBaseMorale(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 43 Then ExecSetVP(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 44 Then ExecRemoveActionCard(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 45 Then ExecAIConservative(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 46 Then ExecPlayActionCard(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 47 Then ExecExecuteEvent(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 48 Then ExecChangeActionCardName(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 49 Then ExecChangeActionCardCost(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 50 Then ExecReplaceLandscapeSprite(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 51 Then ExecDisableItemType(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 52 Then ExecMutateSFType(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 53 Then ExecSingleMutateSFType(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 54 Then ExecSingleMutateSFTypexy(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 55 Then ExecChangeASRange(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 56 Then ExecChangecombatModVS(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 57 Then ExecRemoveTroops(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 58 Then ExecRemoveTroopsByPeople(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 59 Then ExecRemoveTroopsByLowMorale(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 60 Then ExecSetLabel(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 61 Then ExecReadinessLossByArea(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 62 Then ExecOffensiveMod(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 63 Then ExecDefensiveMod(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 64 Then ExecOffensiveModByPeople(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 65 Then ExecDefensiveModByPeople(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 66 Then ExecOffensiveModByRegime(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 67 Then ExecDefensiveModByRegime(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 68 Then ExecSetResearch(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 69 Then ExecLoad_UnitTransfer(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 70 Then ExecLoad_ResearchTransfer(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 71 Then ExecLoad_LocTypeBuildable(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 72 Then ExecAreaSpreadOut(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 73 Then ExecLocDestruct(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 74 Then ExecSetResearchCost(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 75 Then ExecSetItemPeopleGroup(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 76 Then ExecCopyActionCard(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 77 Then ExecSetActionCard(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 78 Then ExecFlagsAsEventPics(data1, data2, data3, data4, .DataString)
                If .Data(0, 1) = 79 Then ExecGetReconFrom(data1, data2, data3, data4, .DataString)


            Catch
                MsgBox("Error in exec command in event #" & Str(enr) & " on line nr #" & Str(linenr), , "Advanced Tactics")
            End Try

        End With

    End Sub


    ''' <summary>
    ''' Reads one operand triple starting at field 1+dataplus. Kind 1 is TempVar(index), 2 is
    ''' RegimeSlot(slot) of regime index, 3 is GameSlot(index) and 4 is the literal number stored in
    ''' the index field; any other kind gives -1. Example: with dataplus 3, Data(item,4)=4 and
    ''' Data(item,5)=25 give the constant 25, while Data(item,4)=2, Data(item,5)=1 and
    ''' Data(item,6)=7 read RegimeObj(1).RegimeSlot(7).
    ''' </summary>
    Public Function GetVarValue(ByVal enr As Integer, ByVal linenr As Integer, ByVal itemnr As Integer, ByVal dataplus As Integer) As Integer

        With game.Data.EventObj(enr).CommandList(linenr)
            If .Data(itemnr, 1 + dataplus) = 1 Then
                Return game.Data.TempVar(.Data(itemnr, 2 + dataplus))
            ElseIf .Data(itemnr, 1 + dataplus) = 2 Then
                Return game.Data.RegimeObj(.Data(itemnr, 2 + dataplus)).RegimeSlot(.Data(itemnr, 3 + dataplus))
            ElseIf .Data(itemnr, 1 + dataplus) = 3 Then
                Return game.Data.GameSlot(.Data(itemnr, 2 + dataplus))
            ElseIf .Data(itemnr, 1 + dataplus) = 4 Then
                Return .Data(itemnr, 2 + dataplus)
            End If
        End With

        Return -1
    End Function

#Region "Check Command"
    ''' <summary>
    ''' Check 1 ignores all four arguments and returns the current Turn value.
    ''' </summary>
    Public Function CheckTurn(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.Turn
    End Function
    ''' <summary>
    ''' Check 2 returns the Regime of hex (x, y), or -1 when a coordinate is negative or beyond
    ''' MapWidth or MapHeight. Those are inclusive upper bounds throughout this class.
    ''' </summary>
    Public Function CheckHexOwner(ByVal x As Integer, ByVal y As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        If x < 0 Or y < 0 Or x > game.Data.MapWidth Or y > game.Data.MapHeight Then Return -1
        Return game.Data.HexObj(x, y).Regime
    End Function
    Public Function CheckRound(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.Round
    End Function
    Public Function CheckRegimeMorale(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.RegimeObj(regnr).BaseMorale
    End Function
    ''' <summary>
    ''' Check 5 ignores regnr and returns the game's Winner as last set by ExecSetWinner.
    ''' </summary>
    Public Function CheckWinner(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.Winner
    End Function
    ''' <summary>
    ''' Check 6 returns 0 when regnr's RegimeRel(withregnr) is 1, and 1 for every other value. Check
    ''' 7 below returns 0 for 0 and 1 otherwise. Only regnr's side of the relation is read, while
    ''' ExecChangeDip writes both sides.
    ''' </summary>
    Public Function CheckWar(ByVal regnr As Integer, ByVal withregnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        If game.Data.RegimeObj(regnr).RegimeRel(withregnr) = 1 Then Return 0
        Return 1
    End Function
    Public Function CheckPeace(ByVal regnr As Integer, ByVal withregnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        If game.Data.RegimeObj(regnr).RegimeRel(withregnr) = 0 Then Return 0
        Return 1
    End Function
    ''' <summary>
    ''' Check 8 sums the SF type's PowerPts times Qty over every SF entry whose People equals
    ''' notpplnr. Only units on hexes owned by regnr with AreaCode(areaslot) equal to areacode
    ''' count. Example: entries of 3 and 5 troops of a type with PowerPts 4 give 32. Units are found
    ''' through each hex's UnitList, so units not listed on a hex are not counted.
    ''' </summary>
    Public Function CheckUnitsFrom(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal regnr As Integer, ByVal notpplnr As Integer) As Integer
        Dim mval, ix, iy, iu, isf, iunr, tval As Integer


        tval = 0
        For ix = 0 To game.Data.MapWidth
            For iy = 0 To game.Data.MapHeight

                If game.Data.HexObj(ix, iy).Regime = regnr Then
                    If game.Data.HexObj(ix, iy).AreaCode(areaslot) = areacode Then
                        For iu = 0 To game.Data.HexObj(ix, iy).UnitCounter
                            iunr = game.Data.HexObj(ix, iy).UnitList(iu)
                            For isf = 0 To game.Data.UnitObj(iunr).SFCount
                                mval = game.Data.UnitObj(iunr).SFList(isf)
                                If game.Data.SFObj(mval).People = notpplnr Then
                                    tval = tval + game.Data.SFTypeObj(game.Data.SFObj(mval).Type).PowerPts * game.Data.SFObj(mval).Qty
                                End If
                            Next isf


                        Next iu
                    End If
                End If

            Next iy
        Next ix
        Return tval
    End Function
    ''' <summary>
    ''' Check 9 totals the scaled production capacity of regnr's locations that have MaxProd above 0
    ''' but for which CanLocProduce(location, regnr) is False. Each location adds MaxProd times its
    ''' share of remaining structure, floored: MaxProd 100 at 30 of 60 StructuralPts adds
    ''' Int(100*0.5) = 50.
    ''' </summary>
    Public Function CheckOtherPeoplePP(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim mval, ix, iy, iu, ilt, tval As Integer


        tval = 0
        For ix = 0 To game.Data.MapWidth
            For iy = 0 To game.Data.MapHeight

                If game.Data.HexObj(ix, iy).Regime = regnr Then
                    If game.Data.HexObj(ix, iy).Location > -1 Then
                        iu = game.Data.HexObj(ix, iy).Location
                        ilt = game.Data.LocObj(iu).Type

                        mval = game.Data.LocTypeObj(ilt).MaxProd
                        ' VB's And evaluates both sides, so CanLocProduce is also called for
                        ' locations whose MaxProd is 0.
                        If mval > 0 And game.HandyFunctionsObj.CanLocProduce(iu, regnr) = False Then
                            mval = Int(mval * (game.Data.LocObj(iu).StructuralPts / game.Data.LocTypeObj(ilt).StructuralPts))
                            tval = tval + mval
                        End If
                    End If
                End If

            Next iy
        Next ix
        Return tval
    End Function
    ''' <summary>
    ''' Check 10: Next(0, 100) on a System.Random yields 0 to 99, so the result is 1 to 100
    ''' inclusive. A check of the form random &gt; 70 therefore passes about 30 times in 100.
    ''' </summary>
    Public Function CheckRandomPercent(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return Int(DrawMod.RandyNumber.Next(0, 100) + 1)
    End Function
    ''' <summary>
    ''' Checks 11 to 13 read LandscapeType, SpriteNr and AreaCode(data3) of hex (data1, data2) with
    ''' no range test. An exception from the lookup is caught by GetItemValue, which reports it and
    ''' returns -1.
    ''' </summary>
    Public Function CheckLT(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.HexObj(data1, data2).LandscapeType
    End Function
    Public Function CheckSprite(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.HexObj(data1, data2).SpriteNr
    End Function
    Public Function CheckSlot(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.HexObj(data1, data2).AreaCode(data3)
    End Function
    ''' <summary>
    ''' Checks 14 and 15 return MapWidth and MapHeight, the highest x and y indices that the map
    ''' loops here run to.
    ''' </summary>
    Public Function CheckMapWidth(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.MapWidth
    End Function
    Public Function CheckMapHeight(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.MapHeight
    End Function
    ''' <summary>
    ''' Check 16 computes the current game date as the start date from StartData plus
    ''' (Round-1)*AlternateRound days and returns its Year; Checks 17 and 18 repeat the same
    ''' arithmetic. Building from New Date by adding Year-1 years, Month-1 months and Day-1 days
    ''' lets a day beyond the month's length roll into the next month instead of throwing. Example:
    ''' start month 9, day 1, AlternateRound 7 and Round 3 add 14 days, giving day 15 of month 9.
    ''' AlternateRound -1 turns the calendar off and returns 0.
    ''' </summary>
    Public Function CheckYear(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim tdate As Date
        If game.Data.AlternateRound = -1 Then Return 0
        tdate = New Date
        tdate = tdate.AddYears(game.Data.StartData.Year - 1)
        tdate = tdate.AddMonths(game.Data.StartData.Month - 1)
        tdate = tdate.AddDays(game.Data.StartData.Day - 1)
        Dim ts As New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
        tdate = tdate.Add(ts)
        Return tdate.Year
    End Function
    Public Function CheckMonth(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim tdate As Date
        If game.Data.AlternateRound = -1 Then Return 0
        tdate = New Date
        tdate = tdate.AddYears(game.Data.StartData.Year - 1)
        tdate = tdate.AddMonths(game.Data.StartData.Month - 1)
        tdate = tdate.AddDays(game.Data.StartData.Day - 1)
        Dim ts As New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
        tdate = tdate.Add(ts)
        Return tdate.Month
    End Function
    Public Function CheckDay(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim tdate As Date
        If game.Data.AlternateRound = -1 Then Return 0
        tdate = New Date
        tdate = tdate.AddYears(game.Data.StartData.Year - 1)
        tdate = tdate.AddMonths(game.Data.StartData.Month - 1)
        tdate = tdate.AddDays(game.Data.StartData.Day - 1)
        Dim ts As New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
        tdate = tdate.Add(ts)
        Return tdate.Day
    End Function
    ''' <summary>
    ''' Check 19 reports the regime's AI flag as 1 or 0.
    ''' </summary>
    Public Function CheckifAI(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        If game.Data.RegimeObj(reg).AI Then Return 1
        Return 0
    End Function
    Public Function CheckPolPts(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.RegimeObj(reg).ResPts
    End Function
    Public Function CheckVP(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.HandyFunctionsObj.GetRegimeVP(reg)
    End Function
    ''' <summary>
    ''' Check 22 returns the days from the date (yr, mh, dy) to the current game date, built as in
    ''' CheckYear. The result is positive when the game date is later. Example: game day 15 against
    ''' target day 10 of the same month gives 5, and target day 20 gives -5. Both dates fall at
    ''' midnight, so the Double TotalDays is whole when it becomes the Integer result.
    ''' </summary>
    Public Function CheckDiffDate(ByVal yr As Integer, ByVal mh As Integer, ByVal dy As Integer, ByVal data4 As Integer) As Integer
        Dim tdate As Date
        If game.Data.AlternateRound = -1 Then Return 0
        tdate = New Date
        tdate = tdate.AddYears(game.Data.StartData.Year - 1)
        tdate = tdate.AddMonths(game.Data.StartData.Month - 1)
        tdate = tdate.AddDays(game.Data.StartData.Day - 1)

        Dim edate As Date
        edate = New Date
        edate = edate.AddYears(yr - 1)
        edate = edate.AddMonths(mh - 1)
        edate = edate.AddDays(dy - 1)

        Dim ts As New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
        tdate = tdate.Add(ts)

        ts = tdate.Subtract(edate)
        Return ts.TotalDays
    End Function
    ''' <summary>
    ''' Check 23 sums UnitSupplyNeed(unit, True) over reg's units that are not templates (PreDef
    ''' -1), are placed on the map (X &gt; -1) and stand on a landscape type whose IsSea is False.
    ''' </summary>
    Public Function CheckSupplyNeeded(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim itotalreg, iu As Integer

        itotalreg = 0
        For iu = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(iu).PreDef = -1 And game.Data.UnitObj(iu).X > -1 Then
                If game.Data.LandscapeTypeObj(game.Data.HexObj(game.Data.UnitObj(iu).X, game.Data.UnitObj(iu).Y).LandscapeType).IsSea = False Then
                    If game.Data.UnitObj(iu).Regime = reg Then
                        itotalreg = itotalreg + game.HandyFunctionsObj.UnitSupplyNeed(iu, True)
                    End If
                End If
            End If

        Next iu
        Return itotalreg
    End Function
    ''' <summary>
    ''' Check 24 returns 1 if any on-map IsHQ unit of the hex's owner has a game.EditObj.TempValue
    ''' below 9999 at its position after MakeMovePrediction2 runs from (x, y); otherwise it returns
    ''' 0. An unowned hex gives 0 without running the prediction. ExecGiveSupply and
    ''' ExecGiveReinforcements use the same call and the same 9999 threshold.
    ''' </summary>
    Public Function CheckHQFor(ByVal x As Integer, ByVal y As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim ia As Integer
        Dim iarea As New SimpleList

        If game.Data.HexObj(x, y).Regime = -1 Then Return 0
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.HexObj(x, y).Regime, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), x, y, False, True, False, False, True, True, True, False, False, False, False, 0)

        'Sort all hq in an area, the close the better
        For ia = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(ia).X > -1 Then
                If game.Data.UnitObj(ia).Regime = game.Data.HexObj(x, y).Regime Then
                    If game.Data.UnitObj(ia).IsHQ = True Then
                        If game.EditObj.TempValue(game.Data.UnitObj(ia).X, game.Data.UnitObj(ia).Y) < 9999 Then
                            Return 1
                        End If
                    End If
                End If
            End If
        Next ia
        Return 0
    End Function

    ''' <summary>
    ''' Check 25 works like Check 9 but covers every location of regnr whose People equals ppl, with
    ''' -1 matching any. It has no CanLocProduce filter and also visits MaxProd 0 types. The local
    ''' myppl holds the location's Type.
    ''' </summary>
    Public Function CheckSpecificPPLprod(ByVal regnr As Integer, ByVal ppl As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim mval As Integer
        Dim tx, ty, tl, iu, myppl As Integer


        mval = 0
        For tx = 0 To game.Data.MapWidth
            For ty = 0 To game.Data.MapHeight

                If game.Data.HexObj(tx, ty).Regime = regnr Then

                    If game.Data.HexObj(tx, ty).Location > -1 Then

                        iu = game.Data.HexObj(tx, ty).Location
                        myppl = game.Data.LocObj(iu).Type
                        tl = game.Data.LocTypeObj(myppl).MaxProd

                        If game.Data.LocObj(iu).People = ppl Or ppl = -1 Then
                            tl = Int(tl * (game.Data.LocObj(iu).StructuralPts / game.Data.LocTypeObj(myppl).StructuralPts))

                            mval = mval + tl
                        End If
                    End If
                End If

            Next ty
        Next tx
        Return mval
    End Function
    ''' <summary>
    ''' Check 26 adds worth times the fraction of StructuralPts left for each of regnr's locations
    ''' of type loctype. spp is a Single but mval is an Integer, so every addition is rounded when
    ''' stored. With worth 10 and two locations at 0.75, 7.5 stores as 8, then 8+7.5 = 15.5 stores
    ''' as 16.
    ''' </summary>
    Public Function CheckLocType(ByVal regnr As Integer, ByVal loctype As Integer, ByVal worth As Integer, ByVal data4 As Integer) As Integer
        Dim mval, ix, iy, iu, ilt As Integer
        Dim spp As Single


        mval = 0
        For ix = 0 To game.Data.MapWidth
            For iy = 0 To game.Data.MapHeight
                If game.Data.HexObj(ix, iy).Regime = regnr Then
                    If game.Data.HexObj(ix, iy).Location > -1 Then

                        iu = game.Data.HexObj(ix, iy).Location
                        ilt = game.Data.LocObj(iu).Type


                        If ilt = loctype Then

                            spp = game.Data.LocObj(iu).StructuralPts / game.Data.LocTypeObj(ilt).StructuralPts
                            mval = mval + spp * worth

                        End If

                    End If
                End If

            Next iy
        Next ix
        Return mval
    End Function
    ''' <summary>
    ''' Check 27 returns 1 as soon as cardnr appears in regnr's ActionCard list up to
    ''' ActionCardCounter, else 0.
    ''' </summary>
    Public Function CheckHasActionCard(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim iac As Integer

        Dim tval As Integer = 0

        For iac = 0 To game.Data.RegimeObj(regnr).ActionCardCounter
            If game.Data.RegimeObj(regnr).ActionCard(iac) = cardnr Then Return 1
        Next iac

        Return 0
    End Function
    ''' <summary>
    ''' Check 28 reports regnr's DipBlock as 1 or 0; cardnr is not used. Check 29 below does the
    ''' same for Sleep.
    ''' </summary>
    Public Function CheckDiplomaticBlock(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim tval As Integer = 0

        If game.Data.RegimeObj(regnr).DipBlock = True Then
            Return 1
        Else
            Return 0
        End If

    End Function
    Public Function CheckSleep(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        If game.Data.RegimeObj(regnr).Sleep = True Then
            Return 1
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Check 30 searches the ActionCardHistory list instead of the cards currently held.
    ''' </summary>
    Public Function CheckHistoryHasActionCard(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim iac As Integer
        Dim tval As Integer = 0

        For iac = 0 To game.Data.RegimeObj(regnr).ActionCardHistoryCounter
            If game.Data.RegimeObj(regnr).ActionCardHistory(iac) = cardnr Then
                Return 1
            End If
        Next iac
        Return 0
    End Function
    ''' <summary>
    ''' Check 31 totals Qty (troops, not entries) of SF entries of type sftype in units on hexes
    ''' with AreaCode(areaslot) equal to areacode. regime -1 counts every owner. Only the unit's
    ''' Regime is tested, not the hex owner.
    ''' </summary>
    Public Function Checksftypeinarea(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal sftype As Integer, ByVal regime As Integer) As Integer
        Dim mval, ix, iy, iu, isf, iunr, tval As Integer

        tval = 0
        For ix = 0 To game.Data.MapWidth
            For iy = 0 To game.Data.MapHeight

                If game.Data.HexObj(ix, iy).AreaCode(areaslot) = areacode Then
                    For iu = 0 To game.Data.HexObj(ix, iy).UnitCounter
                        iunr = game.Data.HexObj(ix, iy).UnitList(iu)
                        If game.Data.UnitObj(iunr).Regime = regime Or regime = -1 Then
                            For isf = game.Data.UnitObj(iunr).SFCount To 0 Step -1
                                mval = game.Data.UnitObj(iunr).SFList(isf)
                                If game.Data.SFObj(mval).Type = sftype Then
                                    tval = tval + game.Data.SFObj(mval).Qty
                                End If
                            Next isf
                        End If

                    Next iu
                End If

            Next iy
        Next ix
        Return tval
    End Function
    ''' <summary>
    ''' Check 32 adds GetPowerPtsAbsolute(unit, False, True) for each unit in the area, with the
    ''' same regime filter as Check 31.
    ''' </summary>
    Public Function Checkpowerpointsinarea(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal regime As Integer, ByVal val4 As Integer) As Integer
        Dim ix, iy, iu, iunr, tval As Integer

        tval = 0
        For ix = 0 To game.Data.MapWidth
            For iy = 0 To game.Data.MapHeight

                If game.Data.HexObj(ix, iy).AreaCode(areaslot) = areacode Then
                    For iu = 0 To game.Data.HexObj(ix, iy).UnitCounter
                        iunr = game.Data.HexObj(ix, iy).UnitList(iu)
                        If game.Data.UnitObj(iunr).Regime = regime Or regime = -1 Then
                            tval = tval + game.HandyFunctionsObj.GetPowerPtsAbsolute(iunr, False, True)
                        End If
                    Next iu
                End If

            Next iy
        Next ix
        Return tval
    End Function
    ''' <summary>
    ''' Check 33 counts SF entries, not troops, of type sftype (-1 any) in hex (x, y) belonging to
    ''' regime (-1 any). The whole map is scanned for the one matching hex, so off-map coordinates
    ''' simply give 0. Example: one unit with entries of 4 and 6 troops of the type counts 2.
    ''' </summary>
    Public Function Checksftypeinxy(ByVal x As Integer, ByVal y As Integer, ByVal sftype As Integer, ByVal regime As Integer) As Integer
        Dim mval, ix, iy, iu, isf, iunr, tval As Integer

        tval = 0
        For ix = 0 To game.Data.MapWidth
            For iy = 0 To game.Data.MapHeight

                If ix = x And iy = y Then
                    For iu = 0 To game.Data.HexObj(ix, iy).UnitCounter
                        iunr = game.Data.HexObj(ix, iy).UnitList(iu)
                        If game.Data.UnitObj(iunr).Regime = regime Or regime = -1 Then
                            For isf = game.Data.UnitObj(iunr).SFCount To 0 Step -1
                                mval = game.Data.UnitObj(iunr).SFList(isf)
                                If game.Data.SFObj(mval).Type = sftype Or sftype = -1 Then
                                    tval = tval + 1
                                End If
                            Next isf
                        End If

                    Next iu
                End If

            Next iy
        Next ix
        Return tval
    End Function

    ''' <summary>
    ''' Check 34 sums SKills(type, round) over rounds 1 to Round and every SF type, filtered by type
    ''' and round, with -1 meaning all. report 0 adds raw counts and 1 weights them by the type's
    ''' PowerPts; any other report adds nothing. Example: 3 kills of a PowerPts 5 type in round 2,
    ''' with round 2 and report 1, give 15. Round 0 of the table is never read.
    ''' </summary>
    Public Function CheckRegimeKills(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        Dim trg, tit, tkills As Integer

        tkills = 0
        For trg = 1 To game.Data.Round
            For tit = 0 To game.Data.SFTypeCounter
                If type = -1 Or type = tit Then
                    If round = -1 Or trg = round Then
                        If report = 0 Then
                            tkills = tkills + game.Data.RegimeObj(regnr).SKills(tit, trg)
                        ElseIf report = 1 Then
                            tkills = tkills + game.Data.RegimeObj(regnr).SKills(tit, trg) * game.Data.SFTypeObj(tit).PowerPts
                        End If
                    End If
                End If
            Next tit
        Next trg

        Return tkills
    End Function
    ''' <summary>
    ''' Check 35 applies the same filters and weighting to SLoss.
    ''' </summary>
    Public Function CheckRegimeLosses(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        Dim trg, tit, tkills As Integer

        tkills = 0
        For trg = 1 To game.Data.Round
            For tit = 0 To game.Data.SFTypeCounter
                If type = -1 Or type = tit Then
                    If round = -1 Or trg = round Then
                        If report = 0 Then
                            tkills = tkills + game.Data.RegimeObj(regnr).SLoss(tit, trg)
                        ElseIf report = 1 Then
                            tkills = tkills + game.Data.RegimeObj(regnr).SLoss(tit, trg) * game.Data.SFTypeObj(tit).PowerPts
                        End If
                    End If
                End If
            Next tit
        Next trg

        Return tkills
    End Function
    ''' <summary>
    ''' Check 36 reads SProd over the same 0 to SFTypeCounter range. With report 1, an index counts
    ''' only when ItemTypeObj at that index has IsSFType above -1, and it is weighted by that SF
    ''' type's PowerPts.
    ''' </summary>
    Public Function CheckRegimeProduction(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        Dim trg, tit, tkills As Integer

        tkills = 0
        For trg = 1 To game.Data.Round
            For tit = 0 To game.Data.SFTypeCounter
                If type = -1 Or type = tit Then
                    If round = -1 Or trg = round Then
                        If report = 0 Then
                            tkills = tkills + game.Data.RegimeObj(regnr).SProd(tit, trg)
                        ElseIf report = 1 AndAlso game.Data.ItemTypeObj(tit).IsSFType > -1 Then
                            tkills = tkills + game.Data.RegimeObj(regnr).SProd(tit, trg) * game.Data.SFTypeObj(game.Data.ItemTypeObj(tit).IsSFType).PowerPts
                        End If
                    End If
                End If
            Next tit
        Next trg

        Return tkills
    End Function
    ''' <summary>
    ''' Check 37 returns RegimeCounter, the highest regime index, so regimes 0 to 3 report 3.
    ''' </summary>
    Public Function CheckRegimeCount(ByVal val1 As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal report As Integer) As Integer

        Return game.Data.RegimeCounter
    End Function
    ''' <summary>
    ''' Check 38 returns 1 when (x2, y2) equals one of the six HexNeighbour results (directions 1 to
    ''' 6) of (x, y). Only the first hex is range-checked, and an off-map (x, y) gives 0.
    ''' </summary>
    Public Function CheckIfNeighbour(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Dim ti As Integer
        Dim tc As Coordinate

        If x < 0 Or y < 0 Then Return 0
        If x > game.Data.MapWidth Or y > game.Data.MapHeight Then Return 0

        For ti = 1 To 6
            tc = game.HandyFunctionsObj.HexNeighbour(x, y, ti)
            If tc.x = x2 And tc.y = y2 Then
                Return 1
            End If
        Next ti
        Return 0
    End Function

    ''' <summary>
    ''' Check 39 returns HandyFunctionsObj.Distance, or 999 when (x, y) is off the map; (x2, y2) is
    ''' not range-checked here.
    ''' </summary>
    Public Function CheckDistance(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer

        If x < 0 Or y < 0 Then Return 999
        If x > game.Data.MapWidth Or y > game.Data.MapHeight Then Return 999

        Return game.HandyFunctionsObj.Distance(x, y, x2, y2)

    End Function

    ''' <summary>
    ''' Check 40 works like Check 33 but compares the UnitGroup of each entry's SF type with
    ''' sftypegroup (-1 any), still counting entries rather than troops.
    ''' </summary>
    Public Function Checksftypegroupinxy(ByVal x As Integer, ByVal y As Integer, ByVal sftypegroup As Integer, ByVal regime As Integer) As Integer

        Dim mval As Integer
        Dim ix, iy, i1, i2, i3 As Integer


        mval = 0
        For ix = 0 To game.Data.MapWidth
            For iy = 0 To game.Data.MapHeight

                If ix = x And iy = y Then
                    For i1 = 0 To game.Data.HexObj(ix, iy).UnitCounter
                        i2 = game.Data.HexObj(ix, iy).UnitList(i1)
                        If game.Data.UnitObj(i2).Regime = regime Or regime = -1 Then
                            For i3 = game.Data.UnitObj(i2).SFCount To 0 Step -1
                                If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i2).SFList(i3)).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                    mval = mval + 1
                                End If
                            Next i3
                        End If
                    Next i1
                End If

            Next iy
        Next ix
        Return mval
    End Function

    ''' <summary>
    ''' Check 41 returns 1 if reg's ResField(res) is True, else 0.
    ''' </summary>
    Public Function CheckResearch(ByVal reg As Integer, ByVal res As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        If game.Data.RegimeObj(reg).ResField(res) Then Return 1
        Return 0
    End Function


#End Region

#Region "Exec Command"
    ''' <summary>
    ''' Exec 1 adds pp to ResPts. A negative pp subtracts, and nothing clamps the result.
    ''' </summary>
    Public Sub ExecGiveRegimeResP(ByVal regnr As Integer, ByVal pp As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts + pp

    End Sub
    ''' <summary>
    ''' Exec 2 appends datastring, backpic and frontpic to message queues: every regime's queue when
    ''' regnr1 is -1, otherwise regnr1's and, if regnr2 is not -1, regnr2's as well. regnr2 is
    ''' ignored when regnr1 is -1, and a regnr2 equal to regnr1 queues the message twice.
    ''' </summary>
    Public Sub ExecMessage(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal backpic As Integer, ByVal frontpic As Integer, ByVal datastring As String)
        Dim tr, lc As Integer

        If regnr1 = -1 Then
            For tr = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(tr).MessCounter = game.Data.RegimeObj(tr).MessCounter + 1
                lc = game.Data.RegimeObj(tr).MessCounter

                ' MessString, MessBackPic and MessFrontPic are all grown to the new MessCounter
                ' with ReDim Preserve. This keeps earlier messages and keeps the three arrays the
                ' same length, so one index addresses one message.
                ReDim Preserve game.Data.RegimeObj(tr).MessString(lc)
                ReDim Preserve game.Data.RegimeObj(tr).MessBackPic(lc)
                ReDim Preserve game.Data.RegimeObj(tr).MessFrontPic(lc)
                game.Data.RegimeObj(tr).MessString(lc) = datastring
                game.Data.RegimeObj(tr).MessBackPic(lc) = backpic
                game.Data.RegimeObj(tr).MessFrontPic(lc) = frontpic
            Next tr
        Else
            tr = regnr1
            game.Data.RegimeObj(tr).MessCounter = game.Data.RegimeObj(tr).MessCounter + 1
            lc = game.Data.RegimeObj(tr).MessCounter

            ReDim Preserve game.Data.RegimeObj(tr).MessString(lc)
            ReDim Preserve game.Data.RegimeObj(tr).MessBackPic(lc)
            ReDim Preserve game.Data.RegimeObj(tr).MessFrontPic(lc)
            game.Data.RegimeObj(tr).MessString(lc) = datastring
            game.Data.RegimeObj(tr).MessBackPic(lc) = backpic
            game.Data.RegimeObj(tr).MessFrontPic(lc) = frontpic

            If regnr2 > -1 Then
                tr = regnr2
                game.Data.RegimeObj(tr).MessCounter = game.Data.RegimeObj(tr).MessCounter + 1
                lc = game.Data.RegimeObj(tr).MessCounter

                ReDim Preserve game.Data.RegimeObj(tr).MessString(lc)
                ReDim Preserve game.Data.RegimeObj(tr).MessBackPic(lc)
                ReDim Preserve game.Data.RegimeObj(tr).MessFrontPic(lc)
                game.Data.RegimeObj(tr).MessString(lc) = datastring
                game.Data.RegimeObj(tr).MessBackPic(lc) = backpic
                game.Data.RegimeObj(tr).MessFrontPic(lc) = frontpic
            End If
        End If
    End Sub
    ''' <summary>
    ''' Exec 3 flips the relation between two regimes and writes the new value to both sides, so the
    ''' relation ends symmetric. Only 0 and 1 are toggled; any other stored value becomes 0, because
    ''' t2 keeps its default.
    ''' </summary>
    Public Sub ExecChangeDip(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim t1, t2 As Integer

        t1 = game.Data.RegimeObj(regnr1).RegimeRel(regnr2)
        If t1 = 0 Then t2 = 1
        If t1 = 1 Then t2 = 0

        game.Data.RegimeObj(regnr1).RegimeRel(regnr2) = t2
        game.Data.RegimeObj(regnr2).RegimeRel(regnr1) = t2
    End Sub
    ''' <summary>
    ''' Exec 4 sets Winner, which Check 5 reads back.
    ''' </summary>
    Public Sub ExecSetWinner(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.Winner = regnr

    End Sub
    ''' <summary>
    ''' Exec 5 adds mut, where a negative value lowers morale, then clamps at 0. There is no upper
    ''' bound.
    ''' </summary>
    Public Sub ExecAddRegimeMorale(ByVal regnr As Integer, ByVal mut As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.RegimeObj(regnr).BaseMorale = game.Data.RegimeObj(regnr).BaseMorale + mut
        If game.Data.RegimeObj(regnr).BaseMorale < 0 Then game.Data.RegimeObj(regnr).BaseMorale = 0

    End Sub
    ''' <summary>
    ''' Exec 6 creates a unit at (x, y) for regnr by copying the first unit whose PreDef equals
    ''' predef; with no such template nothing happens. The copy becomes a live unit and gets fixed
    ''' values for its SO fields and SupplyConsume. It is then upgraded, named if needed and linked
    ''' to the nearest other HQ of its regime. Finally it either fights for the hex or takes it
    ''' over.
    ''' </summary>
    Public Sub ExecAddUnit(ByVal predef As Integer, ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal datastring As String)
        Dim sourceiunit, iunit, ix, ityp As Integer
        Dim string1 As String
        Dim lf As Integer
        Dim iorgunit, idist, sdist As Integer
        Dim tc As Coordinate

        sourceiunit = -1
        For ix = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(ix).PreDef = predef Then
                sourceiunit = ix
                Exit For
            End If
        Next ix
        ' Without a template there is nothing to copy, so no unit is created.
        If sourceiunit = -1 Then Exit Sub

        iunit = game.Data.AddUnit(x, y)
        game.HandyFunctionsObj.CopyUnit(iunit, sourceiunit, True)
        game.HandyFunctionsObj.SetOnlyZOCAround(x, y, regnr, iunit)
        game.HandyFunctionsObj.SetOnlyReconAround(x, y, regnr, iunit)


        ' A non-empty datastring names the unit. Otherwise the copied name is kept unless it is
        ' shorter than two characters, in which case a name is generated further down.
        If Len(datastring) > 0 Then
            game.Data.UnitObj(iunit).Name = datastring
        End If

        game.Data.UnitObj(iunit).Regime = regnr
        ' PreDef -1 marks the copy as a live unit rather than a template, which is the value
        ' CheckSupplyNeeded and the readiness execs filter on.
        game.Data.UnitObj(iunit).PreDef = -1
        game.Data.UnitObj(iunit).SODefendPercent = 50
        game.Data.UnitObj(iunit).SOSupReqPercent = 100
        game.Data.UnitObj(iunit).SOInterceptRdnStop = 100
        game.Data.UnitObj(iunit).SupplyConsume = 100
        ' A non-HQ unit's Supply is set to exactly its need, while an HQ keeps the Supply copied
        ' from the template and gets its need added on top.
        If game.Data.UnitObj(iunit).IsHQ = False Then
            game.Data.UnitObj(iunit).Supply = game.HandyFunctionsObj.UnitSupplyNeed(iunit, False)
        Else
            game.Data.UnitObj(iunit).Supply = game.Data.UnitObj(iunit).Supply + game.HandyFunctionsObj.UnitSupplyNeed(iunit, False)
        End If
        game.Data.UnitObj(iunit).X = x
        game.Data.UnitObj(iunit).Y = y



        ' Repeats until a full pass upgrades nothing, so a chain of UpgradeToo types is followed
        ' to its end. A type A upgrading to B, and B to C, ends as C after two passes plus a final
        ' pass that changes nothing. Each pass also sets every entry's CurrentEntrench to the
        ' DefBonus of the hex's landscape type for that entry's UnitGroup. The final pass
        ' therefore leaves entrenchment matching the final types.
        lf = 1
        While lf = 1

            lf = 0
            For ix = 0 To game.Data.UnitObj(iunit).SFCount
                ityp = game.Data.UnitObj(iunit).SFList(ix)
                game.Data.SFObj(ityp).CurrentEntrench = game.Data.LandscapeTypeObj(game.Data.HexObj(game.Data.UnitObj(iunit).X, game.Data.UnitObj(iunit).Y).LandscapeType).DefBonus(game.Data.SFTypeObj(game.Data.SFObj(ityp).Type).UnitGroup)
                If game.Data.SFTypeObj(game.Data.SFObj(ityp).Type).UpgradeToo > -1 Then
                    If game.HandyFunctionsObj.CanUpgrade(ityp, iunit, True) = True Then
                        lf = 1
                        game.Data.SFObj(ityp).Type = game.Data.SFTypeObj(game.Data.SFObj(ityp).Type).UpgradeToo
                    End If
                End If
            Next ix
        End While


        ' Generated names use an ordinal of the regime's running UnitNumber, or HQNumber for HQs,
        ' followed by UnitName or HQName. A last digit of 1, 2 or 3 gives st, nd or rd, unless the
        ' last two digits are 11, 12 or 13. So 1 gives 1st, 22 gives 22nd, 12 gives 12th and 111
        ' gives 111th. The counter only advances when a name is generated.
        If Len(game.Data.UnitObj(iunit).Name) < 2 Then
            ix = regnr

            If game.Data.UnitObj(iunit).IsHQ = False Then
                game.Data.RegimeObj(ix).UnitNumber = game.Data.RegimeObj(ix).UnitNumber + 1
                string1 = Trim(Str((game.Data.RegimeObj(ix).UnitNumber)))

                If (game.Data.RegimeObj(ix).UnitNumber + 10) Mod 10 = 1 And Not (game.Data.RegimeObj(ix).UnitNumber + 100) Mod 100 = 11 Then
                    string1 = string1 & "st"
                ElseIf (game.Data.RegimeObj(ix).UnitNumber + 10) Mod 10 = 2 And Not (game.Data.RegimeObj(ix).UnitNumber + 100) Mod 100 = 12 Then
                    string1 = string1 & "nd"
                ElseIf (game.Data.RegimeObj(ix).UnitNumber + 10) Mod 10 = 3 And Not (game.Data.RegimeObj(ix).UnitNumber + 100) Mod 100 = 13 Then
                    string1 = string1 & "rd"
                Else
                    string1 = string1 & "th"
                End If
                string1 = string1 & " " & game.Data.RegimeObj(ix).UnitName

                game.Data.UnitObj(iunit).Name = string1
            Else
                game.Data.RegimeObj(ix).HQNumber = game.Data.RegimeObj(ix).HQNumber + 1
                string1 = Trim(Str((game.Data.RegimeObj(ix).HQNumber)))

                If (game.Data.RegimeObj(ix).HQNumber + 10) Mod 10 = 1 And Not (game.Data.RegimeObj(ix).HQNumber + 100) Mod 100 = 11 Then
                    string1 = string1 & "st"
                ElseIf (game.Data.RegimeObj(ix).HQNumber + 10) Mod 10 = 2 And Not (game.Data.RegimeObj(ix).HQNumber + 100) Mod 100 = 12 Then
                    string1 = string1 & "nd"
                ElseIf (game.Data.RegimeObj(ix).HQNumber + 10) Mod 10 = 3 And Not (game.Data.RegimeObj(ix).HQNumber + 100) Mod 100 = 13 Then
                    string1 = string1 & "rd"
                Else
                    string1 = string1 & "th"
                End If
                string1 = string1 & " " & game.Data.RegimeObj(ix).HQName

                game.Data.UnitObj(iunit).Name = string1
            End If
        End If

        ' Picks the live HQ unit of regnr nearest to (x, y), other than the new unit, by Distance.
        ' On equal distances the lowest index wins, because only a strictly smaller distance
        ' replaces the choice. With no candidate, the HQ value copied from the template stays.
        idist = 9999
        sdist = -1

        For ix = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(ix).Regime = regnr Then
                If game.Data.UnitObj(ix).PreDef = -1 Then
                    If game.Data.UnitObj(ix).IsHQ = True And ix <> iunit Then
                        'unit have hq above him
                        iorgunit = game.HandyFunctionsObj.Distance(game.Data.UnitObj(ix).X, game.Data.UnitObj(ix).Y, x, y)
                        If iorgunit < idist Then
                            idist = iorgunit
                            sdist = ix
                        End If
                    End If
                End If
            End If
        Next ix
        If sdist > -1 Then game.Data.UnitObj(iunit).HQ = sdist

        ' When the hex belongs to another regime and it holds visible enemy units, a battle is run
        ' with the new unit as the only entry in TempUnitList and code 31 passed to Init.
        ' Otherwise a land hex becomes regnr's, and the history entry is written even for sea. A
        ' hex already owned by regnr needs neither step.
        If game.Data.HexObj(x, y).Regime <> regnr Then
            'Do combat, otherwise move in immediately
            If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x, y, regnr, True, False, False) = True Then
                ' game.TempCombat and game.EditObj.TempUnitList are replaced with new objects,
                ' then Init, DoBattle and EndBattle are called in that order.
                game.TempCombat = New CombatClass(game)
                tc = New Coordinate
                tc.x = x
                tc.y = y
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.TempUnitList.add(iunit, -1)
                game.TempCombat.Init(tc, 1, game.EditObj.TempUnitList, 31)
                game.TempCombat.DoBattle()
                game.TempCombat.EndBattle()
            Else
                If game.Data.LandscapeTypeObj(game.Data.HexObj(x, y).LandscapeType).IsSea = False Then game.Data.HexObj(x, y).Regime = regnr

                game.HandyFunctionsObj.HistoryAddHex(x, y, -1, -1, -1, -1, Nothing, -1, "Unit appears", -1)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Exec 7 only records the full path (AppPath, then scenarios\, then datastring) in
    ''' game.Data.LoadGame, and only when the file exists; no loading happens here. A missing file
    ''' shows a message and leaves LoadGame unchanged.
    ''' </summary>
    Public Sub ExecLoad(ByVal regnr As Integer, ByVal mut As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim tloadstring As String

        tloadstring = game.AppPath & "scenarios\" & datastring
        If IO.File.Exists(tloadstring) Then
            game.Data.LoadGame = tloadstring
        Else
            MsgBox("Load Exec specified file that does not exist: " & tloadstring)
        End If

    End Sub
    ''' <summary>
    ''' Exec 8: sleepset 1 sets Sleep, and any other value clears it.
    ''' </summary>
    Public Sub ExecSetSleep(ByVal regnr As Integer, ByVal sleepset As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        If sleepset = 1 Then
            game.Data.RegimeObj(regnr).Sleep = True
        Else
            game.Data.RegimeObj(regnr).Sleep = False
        End If

    End Sub

    ''' <summary>
    ''' Exec 9 merges regime regnr into toregnr. unitstoo 1 hands the units over and keeps location
    ''' production. unitstoo below 1 clears production settings and location HQ links and removes
    ''' regnr's units. unitstoo 2 or more removes the units but leaves production as it was. Hexes
    ''' change owner in every case, and toregnr -1 leaves them unowned and skips the recon and
    ''' statistics steps.
    ''' </summary>
    Sub ExecJoinRegime(ByVal regnr As Integer, ByVal toregnr As Integer, ByVal unitstoo As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim iloc, tx, ty, i1, i2 As Integer

        If unitstoo < 1 Then
            For iloc = 0 To game.Data.LocCounter
                ' This pass has to find regnr's locations before the ownership loop below changes
                ' hex owners, because it tests the owner of each location's hex.
                If game.Data.HexObj(game.Data.LocObj(iloc).X, game.Data.LocObj(iloc).Y).Regime = regnr Then
                    For i2 = 0 To 3
                        game.Data.LocObj(iloc).Production(i2) = -1
                        game.Data.LocObj(iloc).ProdPercent(i2) = 0
                        game.Data.LocObj(iloc).ProdPointRemainder(i2) = 0
                    Next i2
                End If
            Next iloc
        End If

        For tx = 0 To game.Data.MapWidth
            For ty = 0 To game.Data.MapHeight

                If game.Data.HexObj(tx, ty).Regime = regnr Then
                    game.Data.HexObj(tx, ty).Regime = toregnr
                    i1 = game.Data.HexObj(tx, ty).Location
                    If i1 > -1 And unitstoo < 1 Then
                        For i2 = 0 To 3
                            game.Data.LocObj(i1).ProdPercent(i2) = 0
                            game.Data.LocObj(i1).ProdPointRemainder(i2) = 0
                            game.Data.LocObj(i1).ProdPercent(i2) = 0
                        Next i2

                        game.Data.LocObj(i1).HQ = -1

                    End If
                    ' toregnr gets ReconPts 999 on every taken hex. MaxRecon is also raised when
                    ' toregnr is the regime whose Turn it is.
                    If toregnr > -1 Then
                        game.Data.HexObj(tx, ty).ReconPts(toregnr) = 999
                        If game.Data.Turn = toregnr And toregnr <> -1 Then game.Data.HexObj(tx, ty).MaxRecon = 999
                    End If
                End If


            Next ty
        Next tx

        ' Units are walked from the highest index down, the usual order when entries may be
        ' removed during a loop. Handed-over units lose AIPlanRef and AIUnitGoal.
        For iloc = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(iloc).Regime = regnr Then
                If unitstoo = 1 Then
                    game.Data.UnitObj(iloc).Regime = toregnr
                    game.Data.UnitObj(iloc).AIPlanRef = Nothing
                    game.Data.UnitObj(iloc).AIUnitGoal = 0
                Else
                    game.Data.RemoveUnit(iloc, game)
                End If
            End If
        Next iloc

        ' Adds regnr's loss and kill statistics for rounds 0 to Round into toregnr; regnr's own
        ' tables are left as they are.
        For i1 = 0 To game.Data.SFTypeCounter
            For i2 = 0 To game.Data.Round
                If regnr > -1 And toregnr > -1 Then
                    game.Data.RegimeObj(toregnr).SLoss(i1, i2) = game.Data.RegimeObj(toregnr).SLoss(i1, i2) + game.Data.RegimeObj(regnr).SLoss(i1, i2)
                    game.Data.RegimeObj(toregnr).SKills(i1, i2) = game.Data.RegimeObj(toregnr).SKills(i1, i2) + game.Data.RegimeObj(regnr).SKills(i1, i2)
                End If
            Next i2
        Next i1

    End Sub
    ''' <summary>
    ''' Exec 10 stores newpercent / 100 as ProdMod of people pplnr for group pplgroup, so 150
    ''' becomes 1.5.
    ''' </summary>
    Sub ExecChangeProdMod(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.PeopleObj(pplnr).ProdMod(pplgroup) = newpercent / 100

    End Sub
    ''' <summary>
    ''' Exec 11 expands tags in datastring, then queues it like ExecMessage, but with MessBackPic -2
    ''' and eventpicnr as the front picture. When overwritescndesc is above 0 it also replaces
    ''' game.Data.Description. Tags are case-sensitive and take the forms [tempvar]n[/tempvar],
    ''' [gamevar]n[/gamevar], [regimename]n[/regimename], [unitname]n[/unitname],
    ''' [regimevar]r,s[/regimevar] and [hexname]x,y[/hexname].
    ''' </summary>
    Sub ExecMessage2(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal overwritescndesc As Integer, ByVal eventpicnr As Integer, ByVal datastring As String)
        Dim tr, lc, i1, start, en, numb As Integer
        Dim lf As Integer
        Dim string1, string2, string3, string4 As String

        ' Tempvar tags are replaced first, one per pass, until none is left. Each pass uses the
        ' first opening and the first closing tag; if that closing tag comes before the opening
        ' one, the loop stops and the tags stay literal. Example: Lost [tempvar]999[/tempvar] men
        ' with TempVar(999)=12 becomes Lost 12 men. Val reads leading digits, so a non-numeric
        ' body means index 0.
        lf = 1
        While lf = 1
            lf = 0
            'check for tempvar
            i1 = InStr(datastring, "[tempvar]", CompareMethod.Binary)
            If i1 > 0 Then
                en = InStr(datastring, "[/tempvar]", CompareMethod.Binary)
                If en > i1 And en > 0 Then
                    string2 = Mid(datastring, i1 + Len("[tempvar]"), en - (i1 + Len("[tempvar]")))
                    numb = Val(string2)
                    string4 = Trim(Str(game.Data.TempVar(numb)))
                    string1 = Left(datastring, i1 - 1) & string4 & Mid(datastring, en + Len("[/tempvar]"))
                    datastring = string1
                    lf = 1
                End If
            End If
        End While

        lf = 1
        ' The other tag kinds are handled together. Each pass replaces at most one tag of each
        ' kind, and the loop repeats while any replacement happened. Text inserted by one
        ' replacement, such as a regime name, is scanned again on the next pass.
        While lf = 1
            lf = 0

            'check for gamevar
            i1 = InStr(datastring, "[gamevar]", CompareMethod.Binary)
            If i1 > 0 Then
                en = InStr(datastring, "[/gamevar]", CompareMethod.Binary)
                If en > i1 And en > 0 Then
                    string2 = Mid(datastring, i1 + Len("[gamevar]"), en - (i1 + Len("[gamevar]")))
                    numb = Val(string2)
                    string4 = Trim(Str(game.Data.GameSlot(numb)))
                    string1 = Left(datastring, i1 - 1) & string4 & Mid(datastring, en + Len("[/gamevar]"))
                    datastring = string1
                    lf = 1
                End If
            End If

            'check for regimename
            i1 = InStr(datastring, "[regimename]", CompareMethod.Binary)
            If i1 > 0 Then
                en = InStr(datastring, "[/regimename]", CompareMethod.Binary)
                If en > i1 And en > 0 Then
                    string2 = Mid(datastring, i1 + Len("[regimename]"), en - (i1 + Len("[regimename]")))
                    numb = Val(string2)
                    string3 = game.Data.RegimeObj(numb).Name
                    string1 = Left(datastring, i1 - 1) & string3 & Mid(datastring, en + Len("[/regimename]"))
                    datastring = string1
                    lf = 1
                End If
            End If

            'check for unit name
            i1 = InStr(datastring, "[unitname]", CompareMethod.Binary)
            If i1 > 0 Then
                en = InStr(datastring, "[/unitname]", CompareMethod.Binary)
                If en > i1 And en > 0 Then
                    string2 = Mid(datastring, i1 + Len("[unitname]"), en - (i1 + Len("[unitname]")))
                    numb = Val(string2)
                    string3 = game.Data.UnitObj(numb).Name
                    string1 = Left(datastring, i1 - 1) & string3 & Mid(datastring, en + Len("[/unitname]"))
                    datastring = string1
                    lf = 1
                End If
            End If

            'check for regimevar
            i1 = InStr(datastring, "[regimevar]", CompareMethod.Binary)
            If i1 > 0 Then
                en = InStr(datastring, "[/regimevar]", CompareMethod.Binary)
                If en > i1 And en > 0 Then
                    string2 = Mid(datastring, i1 + Len("[regimevar]"), en - (i1 + Len("[regimevar]")))
                    ' Regimevar and hexname tags need a comma; without one the tag is left as is
                    ' and does not keep the loop going. Example: [regimevar]2,5[/regimevar]
                    ' becomes RegimeSlot(5) of regime 2, and [hexname]10,4[/hexname] becomes
                    ' GetHexName(10, 4).
                    start = InStr(string2, ",", CompareMethod.Binary)
                    If start > 0 Then
                        string3 = Left(string2, start - 1)
                        numb = Val(string3)
                        string3 = Mid(string2, start + 1)
                        start = Val(string3)
                        string3 = Trim(Str(game.Data.RegimeObj(numb).RegimeSlot(start)))
                        string1 = Left(datastring, i1 - 1) & string3 & Mid(datastring, en + Len("[/regimevar]"))
                        datastring = string1
                        lf = 1
                    End If
                End If
            End If


            'Check for hexname
            i1 = InStr(datastring, "[hexname]", CompareMethod.Binary)
            If i1 > 0 Then
                en = InStr(datastring, "[/hexname]", CompareMethod.Binary)
                If en > i1 And en > 0 Then
                    string2 = Mid(datastring, i1 + Len("[hexname]"), en - (i1 + Len("[hexname]")))
                    start = InStr(string2, ",", CompareMethod.Binary)
                    If start > 0 Then
                        string3 = Left(string2, start - 1)
                        numb = Val(string3)
                        string3 = Mid(string2, start + 1)
                        start = Val(string3)
                        string3 = game.HandyFunctionsObj.GetHexName(numb, start)
                        string1 = Left(datastring, i1 - 1) & string3 & Mid(datastring, en + Len("[/hexname]"))
                        datastring = string1
                        lf = 1
                    End If
                End If
            End If
        End While

        ' Same queuing rules as ExecMessage: all regimes for -1, otherwise regnr1 and an optional
        ' regnr2, each message stored with back picture -2.
        If regnr1 = -1 Then
            'all players
            For tr = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(tr).MessCounter = game.Data.RegimeObj(tr).MessCounter + 1
                lc = game.Data.RegimeObj(tr).MessCounter

                ReDim Preserve game.Data.RegimeObj(tr).MessString(lc)
                ReDim Preserve game.Data.RegimeObj(tr).MessBackPic(lc)
                ReDim Preserve game.Data.RegimeObj(tr).MessFrontPic(lc)
                game.Data.RegimeObj(tr).MessString(lc) = datastring
                game.Data.RegimeObj(tr).MessBackPic(lc) = -2
                game.Data.RegimeObj(tr).MessFrontPic(lc) = eventpicnr
            Next tr
        Else
            tr = regnr1
            game.Data.RegimeObj(tr).MessCounter = game.Data.RegimeObj(tr).MessCounter + 1
            lc = game.Data.RegimeObj(tr).MessCounter

            ReDim Preserve game.Data.RegimeObj(tr).MessString(lc)
            ReDim Preserve game.Data.RegimeObj(tr).MessBackPic(lc)
            ReDim Preserve game.Data.RegimeObj(tr).MessFrontPic(lc)
            game.Data.RegimeObj(tr).MessString(lc) = datastring
            game.Data.RegimeObj(tr).MessBackPic(lc) = -2
            game.Data.RegimeObj(tr).MessFrontPic(lc) = eventpicnr

            If regnr2 > -1 Then
                tr = regnr2
                game.Data.RegimeObj(tr).MessCounter = game.Data.RegimeObj(tr).MessCounter + 1
                lc = game.Data.RegimeObj(tr).MessCounter

                ReDim Preserve game.Data.RegimeObj(tr).MessString(lc)
                ReDim Preserve game.Data.RegimeObj(tr).MessBackPic(lc)
                ReDim Preserve game.Data.RegimeObj(tr).MessFrontPic(lc)
                game.Data.RegimeObj(tr).MessString(lc) = datastring
                game.Data.RegimeObj(tr).MessBackPic(lc) = -2
                game.Data.RegimeObj(tr).MessFrontPic(lc) = eventpicnr
            End If
        End If

        ' The Description receives the expanded text, not the raw tags.
        If overwritescndesc > 0 Then
            game.Data.Description = datastring
        End If
    End Sub

    ''' <summary>
    ''' Blocked is tested only by DoCheckEvents. DoCheckSpecificEvent ignores it, so
    ''' ExecExecuteEvent and action cards can still run a blocked event.
    ''' </summary>
    Sub ExecBlockEvent(ByVal eventnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.EventObj(eventnr).Blocked = True

    End Sub
    Sub ExecChangeRegimeName(ByVal regnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.RegimeObj(regnr).Name = datastring

    End Sub
    ''' <summary>
    ''' Exec 14: each land hex with AreaCode(areaslot) equal to areacode that toregnr does not
    ''' already own passes to toregnr, and unitstoareacode decides what happens to its units. -1
    ''' disbands them, recording their troops as SLoss of their own regime for the current Round. 0
    ''' or more moves them to the nearest hex with that code in the same slot owned by the source
    ''' hex's current owner, and disbands them if there is none. Below -1, the units join toregnr.
    ''' The location's production and HQ link are reset afterwards.
    ''' </summary>
    Sub ExecJoinArea(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal toregnr As Integer, ByVal unitstoareacode As Integer, ByVal datastring As String)
        Dim tc As SimpleList
        Dim ttc As Integer
        Dim iu, i1, tl, ttx, tty, v1, iunit, tx, ty As Integer

        For tx = 0 To game.Data.MapWidth
            For ty = 0 To game.Data.MapHeight

                ' Hexes already owned by toregnr are skipped entirely, so their units stay even
                ' when unitstoareacode asks for disbanding.
                If game.Data.HexObj(tx, ty).Regime <> toregnr Then
                    If game.Data.HexObj(tx, ty).AreaCode(areaslot) = areacode Then
                        ' Sea hexes in the area keep both their owner and their units.
                        If game.Data.LandscapeTypeObj(game.Data.HexObj(tx, ty).LandscapeType).IsSea = False Then
                            If unitstoareacode = -1 Then
                                'all units disband
                                For i1 = game.Data.HexObj(tx, ty).UnitCounter To 0 Step -1
                                    For iu = 0 To game.Data.UnitObj(game.Data.HexObj(tx, ty).UnitList(i1)).SFCount
                                        v1 = game.Data.UnitObj(game.Data.HexObj(tx, ty).UnitList(i1)).SFList(iu)
                                        game.Data.RegimeObj(game.Data.UnitObj(game.Data.HexObj(tx, ty).UnitList(i1)).Regime).SLoss(game.Data.SFObj(v1).Type, game.Data.Round) = game.Data.RegimeObj(game.Data.UnitObj(game.Data.HexObj(tx, ty).UnitList(i1)).Regime).SLoss(game.Data.SFObj(v1).Type, game.Data.Round) + game.Data.SFObj(v1).Qty
                                    Next iu
                                    game.Data.RemoveUnit(game.Data.HexObj(tx, ty).UnitList(i1), game)
                                Next i1
                            ElseIf unitstoareacode > -1 Then
                                'all people go to an area with a specified code, if nowhere, they disband
                                tc = New SimpleList
                                ' Candidate hexes go into a SimpleList with their Distance from
                                ' the source hex as value and their coordinates in Data1 and
                                ' Data2; after Sort, entry 0 gives the destination. The list is
                                ' rebuilt for each source hex, so units from different hexes can
                                ' end up in different places.
                                ttc = 0
                                For ttx = 0 To game.Data.MapWidth


                                    For tty = 0 To game.Data.MapHeight

                                        If game.Data.HexObj(ttx, tty).AreaCode(areaslot) = unitstoareacode And game.Data.HexObj(ttx, tty).Regime = game.Data.HexObj(tx, ty).Regime Then

                                            tl = game.HandyFunctionsObj.Distance(tx, ty, ttx, tty)
                                            ttc = ttc + 1
                                            tc.Add(ttc, tl, ttx, tty, 0, 0, 0)
                                        End If
                                    Next tty
                                Next ttx

                                tc.Sort()
                                ' Counter -1 means the list is empty: no hex with that code
                                ' belongs to the source hex's owner.
                                If tc.Counter > -1 Then
                                    ttx = tc.Data1(0)
                                    tty = tc.Data2(0)

                                    ' Units move by leaving this hex's list, joining the
                                    ' destination's list and taking its X and Y. They also lose
                                    ' their AI plan. No combat or ownership check happens at the
                                    ' destination.
                                    For i1 = game.Data.HexObj(tx, ty).UnitCounter To 0 Step -1
                                        iunit = game.Data.HexObj(tx, ty).UnitList(i1)
                                        game.Data.HexObj(tx, ty).RemoveUnitFromList(iunit)
                                        game.Data.HexObj(ttx, tty).AddUnitToList(iunit)
                                        game.Data.UnitObj(iunit).X = ttx
                                        game.Data.UnitObj(iunit).Y = tty
                                        game.Data.UnitObj(iunit).AIPlanRef = Nothing
                                        game.Data.UnitObj(iunit).AIUnitGoal = 0
                                    Next i1
                                Else
                                    'no place to flee, unit disband
                                    For i1 = game.Data.HexObj(tx, ty).UnitCounter To 0 Step -1
                                        For iu = 0 To game.Data.UnitObj(game.Data.HexObj(tx, ty).UnitList(i1)).SFCount
                                            v1 = game.Data.UnitObj(game.Data.HexObj(tx, ty).UnitList(i1)).SFList(iu)
                                            game.Data.RegimeObj(game.Data.UnitObj(game.Data.HexObj(tx, ty).UnitList(i1)).Regime).SLoss(game.Data.SFObj(v1).Type, game.Data.Round) = game.Data.RegimeObj(game.Data.UnitObj(game.Data.HexObj(tx, ty).UnitList(i1)).Regime).SLoss(game.Data.SFObj(v1).Type, game.Data.Round) + game.Data.SFObj(v1).Qty
                                        Next iu
                                        game.Data.RemoveUnit(game.Data.HexObj(tx, ty).UnitList(i1), game)
                                    Next i1
                                End If

                            Else
                                'all units join
                                For i1 = game.Data.HexObj(tx, ty).UnitCounter To 0 Step -1
                                    iu = game.Data.HexObj(tx, ty).UnitList(i1)
                                    game.Data.UnitObj(iu).Regime = toregnr
                                Next i1

                            End If


                            ' Ownership changes only after the units are handled, so the
                            ' destination search above still sees the old owner.
                            game.Data.HexObj(tx, ty).Regime = toregnr
                            game.Data.HexObj(tx, ty).ReconPts(toregnr) = 999
                            If game.Data.Turn = toregnr And toregnr <> -1 Then game.Data.HexObj(tx, ty).MaxRecon = 999

                            i1 = game.Data.HexObj(tx, ty).Location
                            If i1 > -1 Then
                                For iu = 0 To 3
                                    game.Data.LocObj(i1).ProdPercent(iu) = 0
                                    game.Data.LocObj(i1).ProdPointRemainder(iu) = 0
                                    game.Data.LocObj(i1).ProdPercent(iu) = 0
                                Next iu

                                game.Data.LocObj(i1).HQ = -1

                            End If
                        End If
                    End If
                End If


            Next ty
        Next tx


    End Sub
    ''' <summary>
    ''' Exec 15 removes every SF entry with People pplnr (-1 any) from regnr's units, adding its Qty
    ''' to regnr's SLoss for the current Round. A unit that had entries and ends with none is
    ''' removed. A unit that started empty is left alone, because i2 holds the count from before the
    ''' removals. Units and entries are walked downward.
    ''' </summary>
    Sub ExecDisbandUnits(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim i1, i2, i3 As Integer

        For i1 = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(i1).Regime = regnr Then
                i2 = game.Data.UnitObj(i1).SFCount
                If i2 > -1 Then
                    For i3 = game.Data.UnitObj(i1).SFCount To 0 Step -1
                        If game.Data.SFObj(game.Data.UnitObj(i1).SFList(i3)).People = pplnr Or pplnr = -1 Then
                            game.Data.RegimeObj(regnr).SLoss(game.Data.SFObj(game.Data.UnitObj(i1).SFList(i3)).Type, game.Data.Round) = game.Data.RegimeObj(regnr).SLoss(game.Data.SFObj(game.Data.UnitObj(i1).SFList(i3)).Type, game.Data.Round) + game.Data.SFObj(game.Data.UnitObj(i1).SFList(i3)).Qty
                            game.Data.RemoveSF(game.Data.UnitObj(i1).SFList(i3))
                        End If
                    Next i3
                End If
                If i2 > -1 And game.Data.UnitObj(i1).SFCount = -1 Then game.Data.RemoveUnit(i1, game)
            End If
        Next i1

    End Sub
    ''' <summary>
    ''' Exec 16 toggles DipBlock, so running it twice restores the original value.
    ''' </summary>
    Sub ExecChangeDipBlock(ByVal regnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.RegimeObj(regnr).DipBlock = Not game.Data.RegimeObj(regnr).DipBlock

    End Sub
    ''' <summary>
    ''' Exec 17 affects only hexes with a location. After DoStrucPtsDammage, StructuralPts is capped
    ''' at the location type's maximum, so the result never ends above it.
    ''' </summary>
    Sub ExecDoStructuralDammage(ByVal x As Integer, ByVal y As Integer, ByVal dammpts As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim ttl As Integer

        ttl = game.Data.HexObj(x, y).Location
        If ttl > -1 Then
            game.HandyFunctionsObj.DoStrucPtsDammage(x, y, dammpts, True, False)
            If game.Data.LocTypeObj(game.Data.LocObj(ttl).Type).StructuralPts < game.Data.LocObj(ttl).StructuralPts Then game.Data.LocObj(ttl).StructuralPts = game.Data.LocTypeObj(game.Data.LocObj(ttl).Type).StructuralPts
        End If

    End Sub
    ''' <summary>
    ''' Exec 18 ignores a type outside 0 to LandscapeTypeCounter. Turning a hex into sea clears all
    ''' six RoadType and RiverType sides of this hex only; neighbouring hexes keep their matching
    ''' sides.
    ''' </summary>
    Sub ExecSetLT(ByVal x As Integer, ByVal y As Integer, ByVal v As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim i1 As Integer

        If v > -1 And v <= game.Data.LandscapeTypeCounter Then
            game.Data.HexObj(x, y).LandscapeType = v

            If game.Data.LandscapeTypeObj(game.Data.HexObj(x, y).LandscapeType).IsSea = True Then
                For i1 = 0 To 5
                    game.Data.HexObj(x, y).RoadType(i1) = -1
                    game.Data.HexObj(x, y).RiverType(i1) = -1
                Next i1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Exec 19 requires the sprite number to lie within BasicSpriteCounter of the hex's current
    ''' landscape type. When both are changed, Exec 18 has to run first.
    ''' </summary>
    Sub ExecSetSprite(ByVal x As Integer, ByVal y As Integer, ByVal v As Integer, ByVal data4 As Integer, ByVal datastring As String)

        If v > -1 And v <= game.Data.LandscapeTypeObj(game.Data.HexObj(x, y).LandscapeType).BasicSpriteCounter Then
            game.Data.HexObj(x, y).SpriteNr = v
        End If

    End Sub
    Sub ExecSetSlot(ByVal x As Integer, ByVal y As Integer, ByVal code As Integer, ByVal v As Integer, ByVal datastring As String)

        game.Data.HexObj(x, y).AreaCode(code) = v

    End Sub

    ''' <summary>
    ''' Exec 21 and Exec 56 below store newpercent / 100 in BattleForMod or BattleVSMod, so 80
    ''' becomes 0.8.
    ''' </summary>
    Sub ExecChangecombatMod(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.PeopleObj(pplnr).BattleForMod(pplgroup) = newpercent / 100

    End Sub
    Sub ExecChangecombatModVS(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.PeopleObj(pplnr).BattleVSMod(pplgroup) = newpercent / 100

    End Sub
    ''' <summary>
    ''' Exec 22 and Exec 23 store percent as given, without the division by 100 used for the
    ''' production and combat modifiers.
    ''' </summary>
    Sub ExecMoveModifier(ByVal movetype As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.MoveTypePenalty(movetype) = percent

    End Sub
    Sub ExecCombatModifier(ByVal unittype As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.UnitTypePenalty(unittype) = percent

    End Sub
    Sub ExecWheater(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.WheaterColor(0) = r
        game.Data.WheaterColor(1) = g
        game.Data.WheaterColor(2) = b

    End Sub
    ''' <summary>
    ''' Exec 25 changes every side of (x, y) whose RiverType equals oldriver to newriver and updates
    ''' the matching side of the neighbour too, so both hexes agree. Sides are 0-based here while
    ''' HexNeighbour and HexFacing use 1 to 6, hence the +1 and -1. Side 2 asks for neighbour
    ''' direction 3, and a facing of 6 back from that neighbour writes its side 5. Off-map
    ''' neighbours are skipped, and Exec 26 below does the same for RoadType.
    ''' </summary>
    Sub ExecChangeRiver(ByVal x As Integer, ByVal y As Integer, ByVal oldriver As Integer, ByVal newriver As Integer, ByVal datastring As String)
        Dim tc As Coordinate
        Dim t1, i1 As Integer
        For i1 = 0 To 5
            If game.Data.HexObj(x, y).RiverType(i1) = oldriver Then
                game.Data.HexObj(x, y).RiverType(i1) = newriver
                tc = game.HandyFunctionsObj.HexNeighbour(x, y, i1 + 1)
                If tc.onmap = True Then
                    t1 = game.HandyFunctionsObj.HexFacing(tc.x, tc.y, x, y)
                    game.Data.HexObj(tc.x, tc.y).RiverType(t1 - 1) = newriver
                End If
            End If
        Next i1
    End Sub
    Sub ExecChangeRoad(ByVal x As Integer, ByVal y As Integer, ByVal oldroad As Integer, ByVal newroad As Integer, ByVal datastring As String)
        Dim tc As Coordinate
        Dim t1, i1 As Integer
        For i1 = 0 To 5
            If game.Data.HexObj(x, y).RoadType(i1) = oldroad Then
                game.Data.HexObj(x, y).RoadType(i1) = newroad
                tc = game.HandyFunctionsObj.HexNeighbour(x, y, i1 + 1)
                If tc.onmap = True Then
                    t1 = game.HandyFunctionsObj.HexFacing(tc.x, tc.y, x, y)
                    game.Data.HexObj(tc.x, tc.y).RoadType(t1 - 1) = newroad
                End If
            End If
        Next i1
    End Sub
    ''' <summary>
    ''' Exec 27 takes direction as a 0-based side. bridge -1 clears the flag on this side and on the
    ''' neighbour's facing side, and any other value sets it. The neighbour's side is skipped when
    ''' it lies off the map, but this hex's side is always written.
    ''' </summary>
    Sub ExecChangeBridge(ByVal x As Integer, ByVal y As Integer, ByVal direction As Integer, ByVal bridge As Integer, ByVal datastring As String)
        Dim tc As Coordinate
        Dim t1 As Integer

        tc = game.HandyFunctionsObj.HexNeighbour(x, y, direction + 1)
        If tc.onmap = True Then
            t1 = game.HandyFunctionsObj.HexFacing(tc.x, tc.y, x, y)
            t1 = t1 - 1
            If bridge = -1 Then
                game.Data.HexObj(tc.x, tc.y).Bridge(t1) = False
            Else
                game.Data.HexObj(tc.x, tc.y).Bridge(t1) = True
            End If
        End If

        If bridge = -1 Then
            game.Data.HexObj(x, y).Bridge(direction) = False
        Else
            game.Data.HexObj(x, y).Bridge(direction) = True
        End If

    End Sub
    ''' <summary>
    ''' Exec 28 writes regime regnr's AIVP entry for hex (x, y).
    ''' </summary>
    Sub ExecChangeAIVP(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal aivp As Integer, ByVal datastring As String)

        game.Data.RegimeObj(regnr).AIVP(x, y) = aivp

    End Sub
    ''' <summary>
    ''' Exec 29: loctype -1 removes any location on the hex. Otherwise a location is created if
    ''' missing, using the entry at LocCounter right after AddLoc as the new one, or retyped if
    ''' present. Either way it gets People, the full StructuralPts of the new type, and the type's
    ''' overdraw landscape and sprite. A new location always takes datastring as its name, an
    ''' existing one only when datastring is longer than one character.
    ''' </summary>
    Sub ExecChangeLocType(ByVal x As Integer, ByVal y As Integer, ByVal loctype As Integer, ByVal ppl As Integer, ByVal datastring As String)
        Dim ti, treg As Integer

        treg = game.Data.HexObj(x, y).Regime
        If loctype = -1 Then
            If game.Data.HexObj(x, y).Location > -1 Then game.Data.RemoveLoc(game.Data.HexObj(x, y).Location)
        Else
            If game.Data.HexObj(x, y).Location = -1 Then
                game.Data.AddLoc(x, y)
                game.Data.LocObj(game.Data.LocCounter).Type = loctype
                game.Data.LocObj(game.Data.LocCounter).People = ppl
                game.Data.LocObj(game.Data.LocCounter).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts
                game.Data.HexObj(x, y).Location = game.Data.LocCounter
                game.Data.HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
                game.Data.HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
                game.Data.LocObj(game.Data.LocCounter).Name = datastring
            Else
                ti = game.Data.HexObj(x, y).Location
                game.Data.LocObj(ti).Type = loctype
                game.Data.LocObj(ti).People = ppl
                game.Data.LocObj(ti).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts
                game.Data.HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
                game.Data.HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
                If Len(datastring) > 1 Then game.Data.LocObj(ti).Name = datastring
            End If
        End If

    End Sub

    ''' <summary>
    ''' Exec 30 gives pts of supply to an HQ of the hex's owner. HQs reached by MakeMovePrediction2
    ''' from (x, y), meaning TempValue below 9999, are listed with that value, sorted, and the first
    ''' one is taken. An unowned hex or no reached HQ gives nothing.
    ''' </summary>
    Sub ExecGiveSupply(ByVal x As Integer, ByVal y As Integer, ByVal pts As Integer, ByVal data4 As Integer, ByVal datastring As String)

        Dim ia, i2, lf As Integer
        Dim iarea As New SimpleList

        If game.Data.HexObj(x, y).Regime = -1 Then Exit Sub
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.HexObj(x, y).Regime, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), x, y, False, True, False, False, True, True, True, False, False, False, False, 0)

        'Sort all hq in an area, the close the better
        For ia = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(ia).X > -1 Then
                If game.Data.UnitObj(ia).Regime = game.Data.HexObj(x, y).Regime Then
                    If game.Data.UnitObj(ia).IsHQ = True Then
                        If game.EditObj.TempValue(game.Data.UnitObj(ia).X, game.Data.UnitObj(ia).Y) < 9999 Then
                            iarea.Add(ia, game.EditObj.TempValue(game.Data.UnitObj(ia).X, game.Data.UnitObj(ia).Y), 0, 0, 0, 0, 0)
                        End If
                    End If
                End If
            End If
        Next ia

        'Then Apply supply to the closest HQ
        If iarea.Counter > -1 Then
            iarea.Sort()
            ia = iarea.Id(0)

            'If ia has supply to pass on...
            lf = 1
            ' Climbs the HQ chain while the parent is on the map and its TempValue is at most
            ' RuleVar(51). Example: nearest HQ at 3, its parent at 10, the grandparent at 30 and
            ' RuleVar(51) of 20, so the parent receives the supply. Both Supply and SupplyIn grow
            ' by pts.
            While lf = 1
                lf = 0
                If game.Data.UnitObj(ia).HQ > -1 Then
                    i2 = game.Data.UnitObj(ia).HQ
                    If game.Data.UnitObj(i2).X > -1 Then
                        If game.EditObj.TempValue(game.Data.UnitObj(i2).X, game.Data.UnitObj(i2).Y) <= game.Data.RuleVar(51) Then
                            ia = i2
                            lf = 1
                        End If
                    End If
                End If
            End While
            game.Data.UnitObj(ia).Supply = game.Data.UnitObj(ia).Supply + pts
            game.Data.UnitObj(ia).SupplyIn = game.Data.UnitObj(ia).SupplyIn + pts
        End If

    End Sub
    ''' <summary>
    ''' Exec 31: a dec above 0 divides the stored value by 100 afterwards, so 125 becomes 1.25.
    ''' </summary>
    Sub ExecSetRulevar(ByVal rulevar As Integer, ByVal newval As Integer, ByVal dec As Integer, ByVal val4 As Integer, ByVal datastring As String)

        game.Data.RuleVar(rulevar) = newval
        If dec > 0 Then
            game.Data.RuleVar(rulevar) = game.Data.RuleVar(rulevar) / 100
        End If

    End Sub
    ''' <summary>
    ''' Exec 32 changes People of the hex's location, and a hex without a location is left alone.
    ''' </summary>
    Sub ExecChangePeople(ByVal x As Integer, ByVal y As Integer, ByVal pplnr As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i2 As Integer


        i2 = game.Data.HexObj(x, y).Location
        If i2 > -1 Then game.Data.LocObj(i2).People = pplnr

    End Sub
    ''' <summary>
    ''' Exec 33 copies every SF entry of the first unit with PreDef predefnr into an HQ of the hex's
    ''' owner through AddTroops. Each entry gets Qty times multiplier (a multiplier below 1 becomes
    ''' 1), the template's Xp, Rdn and Mor, and 0 as the seventh argument. The HQ is chosen as in
    ''' ExecGiveSupply, but the climb continues to any parent whose TempValue is below 9999, with no
    ''' RuleVar(51) limit. No template, an unowned hex or no reached HQ gives nothing.
    ''' </summary>
    Sub ExecGiveReinforcements(ByVal x As Integer, ByVal y As Integer, ByVal predefnr As Integer, ByVal multiplier As Integer, ByVal datastring As String)
        Dim ia, iunitpre, i2, lf, i1 As Integer
        Dim iarea As New SimpleList

        iunitpre = -1
        For ia = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(ia).PreDef = predefnr Then
                iunitpre = ia
                Exit For
            End If
        Next ia
        If iunitpre = -1 Then Exit Sub
        If multiplier < 1 Then multiplier = 1

        If game.Data.HexObj(x, y).Regime = -1 Then Exit Sub
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.HexObj(x, y).Regime, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), x, y, False, True, False, False, True, True, True, False, False, False, False, 0)

        'Sort all hq in an area, the close the better
        For ia = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(ia).X > -1 Then
                If game.Data.UnitObj(ia).Regime = game.Data.HexObj(x, y).Regime Then
                    If game.Data.UnitObj(ia).IsHQ = True Then
                        If game.EditObj.TempValue(game.Data.UnitObj(ia).X, game.Data.UnitObj(ia).Y) < 9999 Then

                            lf = 1

                            If lf = 1 Then
                                iarea.Add(ia, game.EditObj.TempValue(game.Data.UnitObj(ia).X, game.Data.UnitObj(ia).Y), 0, 0, 0, 0, 0)
                            End If
                        End If
                    End If
                End If
            End If
        Next ia

        'Then Apply supply to the closest HQ
        If iarea.Counter > -1 Then
            iarea.Sort()
            ia = iarea.Id(0)

            'If ia has supply to pass on...
            lf = 1
            While lf = 1
                lf = 0
                If game.Data.UnitObj(ia).HQ > -1 Then
                    i2 = game.Data.UnitObj(ia).HQ
                    If game.Data.UnitObj(i2).X > -1 Then
                        If game.EditObj.TempValue(game.Data.UnitObj(i2).X, game.Data.UnitObj(i2).Y) < 9999 Then
                            ia = i2
                            lf = 1
                        End If
                    End If
                End If
            End While
            If iunitpre > -1 Then
                For i1 = 0 To game.Data.UnitObj(iunitpre).SFCount
                    i2 = game.Data.UnitObj(iunitpre).SFList(i1)
                    game.HandyFunctionsObj.AddTroops(ia, _
                        game.Data.SFObj(i2).Type, _
                        game.Data.SFObj(i2).People, _
                        game.Data.SFObj(i2).Qty * multiplier, _
                        game.Data.SFObj(i2).Xp, _
                        game.Data.SFObj(i2).Rdn, _
                        0, _
                        game.Data.SFObj(i2).Mor, -1, 0, 0, 0)
                Next i1
            End If
        End If

    End Sub
    ''' <summary>
    ''' Exec 34 adds card cardnr to regime regimenr through AddActionCard.
    ''' </summary>
    Sub ExecGiveActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        game.Data.RegimeObj(regimenr).AddActionCard(cardnr)

    End Sub

    ''' <summary>
    ''' Exec 35 hits each non-template unit of regnr (-1 any, placement not required) on a chance
    ''' roll. Every entry of a hit unit with People pplnr (-1 any) then loses rdnloss percent of its
    ''' Rdn, so Rdn 80 with rdnloss 25 becomes 60. TempVar(999) receives the number of units with at
    ''' least one affected entry, for a later Set, Check or ExecSetLabel in the same event.
    ''' </summary>
    Sub ExecReadinessLoss(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal rdnloss As Integer, ByVal chance As Integer, ByVal datastring As String)
        Dim iloop, iunit, isf As Integer
        Dim unitcount, locationcount As Integer

        locationcount = 0
        For iunit = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(iunit).PreDef = -1 And (game.Data.UnitObj(iunit).Regime = regnr Or regnr = -1) Then
                ' Rnd returns values from 0 up to but not including 1, so chance 100 always hits
                ' and chance 0 hits only on an exact 0.
                If Rnd() * 100 <= chance Then
                    unitcount = 0
                    For isf = 0 To game.Data.UnitObj(iunit).SFCount
                        iloop = game.Data.UnitObj(iunit).SFList(isf)
                        If game.Data.SFObj(iloop).People = pplnr Or pplnr = -1 Then
                            game.Data.SFObj(iloop).Rdn = game.Data.SFObj(iloop).Rdn - (game.Data.SFObj(iloop).Rdn * (rdnloss / 100))
                            unitcount = unitcount + 1
                        End If
                    Next isf
                    If unitcount > 0 Then
                        locationcount = locationcount + 1
                    End If
                End If
            End If
        Next iunit

        ' The count is written even when it is 0, replacing any earlier TempVar(999).
        game.Data.TempVar(999) = locationcount

    End Sub

    ''' <summary>
    ''' Exec 36 records cardnr in the action card history of regimenr, or of every regime when
    ''' regimenr is -1, together with the current Round.
    ''' </summary>
    Sub ExecAddHisActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i1 As Integer

        If regimenr = -1 Then
            For i1 = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(i1).AddActionCardHistory(cardnr, game.Data.Round)
            Next i1
        Else
            game.Data.RegimeObj(regimenr).AddActionCardHistory(cardnr, game.Data.Round)
        End If

    End Sub

    ''' <summary>
    ''' Exec 37 removes card index cardnr from the history through RemoveHistoryActionCard; cardnr
    ''' -1 covers every index 0 to ActionCardCounter, and regimenr -1 covers every regime.
    ''' </summary>
    Sub ExecRemoveHisActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim ia, i1 As Integer


        If regimenr = -1 Then
            For ia = 0 To game.Data.RegimeCounter
                For i1 = 0 To game.Data.ActionCardCounter
                    If cardnr = -1 Or i1 = cardnr Then
                        game.HandyFunctionsObj.RemoveHistoryActionCard(ia, i1)
                    End If
                Next i1
            Next ia
        Else
            For i1 = 0 To game.Data.ActionCardCounter
                If cardnr = -1 Or i1 = cardnr Then
                    game.HandyFunctionsObj.RemoveHistoryActionCard(regimenr, i1)
                End If
            Next i1
        End If

    End Sub
    Sub ExecHQPeopleConflict(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal morloss As Integer, ByVal chance As Integer, ByVal datastring As String)
        Dim tt As Integer

        tt = 0

    End Sub
    ''' <summary>
    ''' Exec 39 works like Exec 35 but has no random roll and is limited to placed units standing on
    ''' landscape type ltnr. TempVar(999) gets the count of affected units.
    ''' </summary>
    Sub ExecLTReadinessLoss(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal rdnloss As Integer, ByVal ltnr As Integer, ByVal datastring As String)
        Dim iloop, iunit, isf As Integer
        Dim unitcount, locationcount As Integer

        locationcount = 0
        For iunit = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(iunit).PreDef = -1 And game.Data.UnitObj(iunit).X > -1 Then
                If game.Data.UnitObj(iunit).Regime = regnr Or regnr = -1 Then
                    If game.Data.HexObj(game.Data.UnitObj(iunit).X, game.Data.UnitObj(iunit).Y).LandscapeType = ltnr Then
                        unitcount = 0
                        For isf = 0 To game.Data.UnitObj(iunit).SFCount
                            iloop = game.Data.UnitObj(iunit).SFList(isf)
                            If game.Data.SFObj(iloop).People = pplnr Or pplnr = -1 Then
                                game.Data.SFObj(iloop).Rdn = game.Data.SFObj(iloop).Rdn - (game.Data.SFObj(iloop).Rdn * (rdnloss / 100))
                                unitcount = unitcount + 1
                            End If
                        Next isf
                        If unitcount > 0 Then
                            locationcount = locationcount + 1
                        End If
                    End If
                End If
            End If
        Next iunit

        game.Data.TempVar(999) = locationcount

    End Sub
    ''' <summary>
    ''' Exec 40 uses the same selection as Exec 39 but lowers Mor by morloss percent.
    ''' </summary>
    Sub ExecLTMoraleLoss(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal morloss As Integer, ByVal ltnr As Integer, ByVal datastring As String)
        Dim iloop, iunit, isf As Integer
        Dim unitcount, locationcount As Integer

        locationcount = 0
        For iunit = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(iunit).PreDef = -1 And game.Data.UnitObj(iunit).X > -1 Then
                If game.Data.UnitObj(iunit).Regime = regnr Or regnr = -1 Then
                    If game.Data.HexObj(game.Data.UnitObj(iunit).X, game.Data.UnitObj(iunit).Y).LandscapeType = ltnr Then
                        unitcount = 0
                        For isf = 0 To game.Data.UnitObj(iunit).SFCount
                            iloop = game.Data.UnitObj(iunit).SFList(isf)
                            If game.Data.SFObj(iloop).People = pplnr Or pplnr = -1 Then
                                game.Data.SFObj(iloop).Mor = game.Data.SFObj(iloop).Mor - (game.Data.SFObj(iloop).Mor * (morloss / 100))
                                unitcount = unitcount + 1
                            End If
                        Next isf
                        If unitcount > 0 Then
                            locationcount = locationcount + 1
                        End If
                    End If
                End If
            End If
        Next iunit

        game.Data.TempVar(999) = locationcount

    End Sub
    Sub ExecSetItemCost(ByVal itemnr As Integer, ByVal cost As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim tt As Integer

        tt = 0
        game.Data.ItemTypeObj(itemnr).ProdWeight = cost


    End Sub

    Sub ExecSetBaseMorale(ByVal regnr As Integer, ByVal morale As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim tt As Integer

        tt = 0
        game.Data.RegimeObj(regnr).BaseMorale = morale


    End Sub
    Sub ExecSetVP(ByVal x As Integer, ByVal y As Integer, ByVal vp As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim tt As Integer

        tt = 0
        game.Data.HexObj(x, y).VP = vp

    End Sub
    ''' <summary>
    ''' Exec 44 removes all held cards of type cardnr (-1 every type) through
    ''' RemoveAllActionCardofType, for regimenr or for every regime when regimenr is -1.
    ''' </summary>
    Sub ExecRemoveActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim ia, i1 As Integer


        If regimenr = -1 Then
            For ia = 0 To game.Data.RegimeCounter
                For i1 = 0 To game.Data.ActionCardCounter
                    If i1 = cardnr Or cardnr = -1 Then
                        game.HandyFunctionsObj.RemoveAllActionCardofType(ia, i1)
                    End If
                Next i1
            Next ia
        Else
            For i1 = 0 To game.Data.ActionCardCounter
                If i1 = cardnr Or cardnr = -1 Then
                    game.HandyFunctionsObj.RemoveAllActionCardofType(regimenr, i1)
                End If
            Next i1
        End If

    End Sub
    ''' <summary>
    ''' Exec 45 stores percent / 100, so 40 becomes 0.4.
    ''' </summary>
    Sub ExecAIConservative(ByVal regnr As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        game.Data.RegimeObj(regnr).AIConservative = percent / 100

    End Sub
    ''' <summary>
    ''' Exec 46 runs the ExecuteEvent of card cardnr through a second EventRelatedClass on the same
    ''' game. If regnr holds the card, TempVar is saved, the event runs, TempVar is restored and the
    ''' first held copy is removed. If regnr does not hold it, the event still runs with TempVar
    ''' saved and restored, but no card is removed. A card whose ExecuteEvent is -1 does nothing in
    ''' either case. The save matters because DoCheckSpecificEvent clears TempVar, which would
    ''' otherwise wipe the calling event's variables and loop counters.
    ''' </summary>
    Sub ExecPlayActionCard(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i1, i2 As Integer
        Dim tempvar1() As Integer
        Dim x As New EventRelatedClass(game)

        ReDim tempvar1(999)
        For i1 = 0 To game.Data.RegimeObj(regnr).ActionCardCounter
            If game.Data.RegimeObj(regnr).ActionCard(i1) = cardnr Then
                If game.Data.ActionCardObj(cardnr).ExecuteEvent > -1 Then
                    For i2 = 0 To 999
                        tempvar1(i2) = game.Data.TempVar(i2)
                        game.Data.TempVar(i2) = 0
                    Next i2
                    x.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, -1, -1)
                    For i2 = 0 To 999
                        game.Data.TempVar(i2) = tempvar1(i2)
                    Next i2
                    ' RemoveActionCard receives the position i1 in the hand, not the card number.
                    game.Data.RegimeObj(regnr).RemoveActionCard(i1)
                    Exit Sub
                End If
            End If

        Next i1
        If game.Data.ActionCardObj(cardnr).ExecuteEvent > -1 Then
            For i2 = 0 To 999
                tempvar1(i2) = game.Data.TempVar(i2)
            Next i2
            x.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, -1, -1)
            For i2 = 0 To 999
                game.Data.TempVar(i2) = tempvar1(i2)
            Next i2
        End If

    End Sub
    ''' <summary>
    ''' Exec 47 runs event eventnr directly, ignoring Blocked. It shares TempVar with the caller
    ''' without saving it, so after it returns the calling event sees TempVar as the nested event
    ''' left it, including loop counters.
    ''' </summary>
    Sub ExecExecuteEvent(ByVal eventnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        DoCheckSpecificEvent(eventnr, -1, -1)

    End Sub
    Sub ExecChangeActionCardName(ByVal cardnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        game.Data.ActionCardObj(cardnr).Title = datastring

    End Sub
    Sub ExecChangeActionCardCost(ByVal cardnr As Integer, ByVal newcost As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        game.Data.ActionCardObj(cardnr).PPCost = newcost

    End Sub
    ''' <summary>
    ''' Exec 50 checks for the file under AppPath plus graphics/, but passes only datastring to
    ''' ReplacePreHexPicSprite.
    ''' </summary>
    Sub ExecReplaceLandscapeSprite(ByVal ltnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        If IO.File.Exists(game.AppPath & "graphics/" & datastring) Then
            game.Data.LandscapeTypeObj(ltnr).ReplacePreHexPicSprite(datastring)
        Else
            MsgBox("Faulty file name in event: " & datastring)
        End If

    End Sub
    ''' <summary>
    ''' Exec 51 clears all 100 PeopleGroup flags of every item type whose ItemGroup equals itemtype;
    ''' ExecSetItemPeopleGroup can set them again.
    ''' </summary>
    Sub ExecDisableItemType(ByVal itemtype As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim tt, ippg As Integer

        For tt = 0 To game.Data.ItemTypeCounter
            If game.Data.ItemTypeObj(tt).ItemGroup = itemtype Then
                For ippg = 0 To 99
                    game.Data.ItemTypeObj(tt).PeopleGroup(ippg) = False
                Next ippg
            End If
        Next tt

    End Sub
    ''' <summary>
    ''' Exec 52 converts every SF entry of type from, in hexes with AreaCode(areaslot) equal to
    ''' areacode, to type too, or removes it when too is -1. The new entry keeps People, Xp, Rdn,
    ''' Ap, Mor and CurrentEntrench. Matching entries are gathered into a list first because
    ''' RemoveTroops changes SFList, and their attributes are read before removal. TempVar(999)
    ''' receives the total Qty handled, so entries of 3 and 4 give 7.
    ''' </summary>
    Sub ExecMutateSFType(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim tx, ty, iu, isf, mval, qty, ppl, xp, rdn, ap, mor, ce, tval, tsftyp, tc As Integer
        Dim tsftypqty As SimpleList

        tval = 0
        For tx = 0 To game.Data.MapWidth
            For ty = 0 To game.Data.MapHeight

                If game.Data.HexObj(tx, ty).AreaCode(areaslot) = areacode Then
                    For iu = game.Data.HexObj(tx, ty).UnitCounter To 0 Step -1
                        tsftyp = game.Data.HexObj(tx, ty).UnitList(iu)
                        tsftypqty = New SimpleList
                        For isf = game.Data.UnitObj(tsftyp).SFCount To 0 Step -1
                            mval = game.Data.UnitObj(tsftyp).SFList(isf)
                            If game.Data.SFObj(mval).Type = from Then
                                tsftypqty.Add(mval, game.Data.SFObj(mval).Qty, 0, 0, 0, 0, 0)
                            End If
                        Next isf
                        ' SimpleList's Counter is its last index, so this loop is empty when no
                        ' entry matched.
                        For tc = 0 To tsftypqty.Counter
                            mval = tsftypqty.Id(tc)
                            tval = tval + game.Data.SFObj(mval).Qty
                            qty = game.Data.SFObj(mval).Qty
                            ppl = game.Data.SFObj(mval).People
                            xp = game.Data.SFObj(mval).Xp
                            rdn = game.Data.SFObj(mval).Rdn
                            ap = game.Data.SFObj(mval).Ap
                            mor = game.Data.SFObj(mval).Mor
                            ce = game.Data.SFObj(mval).CurrentEntrench

                            If too = -1 Then
                                'remove
                                game.HandyFunctionsObj.RemoveTroops(tsftyp, from, ppl, qty)
                            Else
                                'mutate
                                game.HandyFunctionsObj.RemoveTroops(tsftyp, from, ppl, qty)
                                game.HandyFunctionsObj.AddTroops(tsftyp, too, ppl, qty, xp, rdn, ap, mor, -1, ce, 0, 0)
                            End If
                        Next tc
                        ' A unit left without entries is taken off the hex's list and removed, so
                        ' units are walked downward through UnitList.
                        If game.Data.UnitObj(tsftyp).SFCount = -1 Then
                            game.Data.HexObj(tx, ty).RemoveUnitFromList(tsftyp)
                            game.Data.RemoveUnit(tsftyp, Nothing)
                        End If
                    Next iu

                End If
            Next ty
        Next tx

        game.Data.TempVar(999) = tval

    End Sub
    ''' <summary>
    ''' Exec 53 changes a single troop. The search goes through hexes by x then y, and through units
    ''' from the last listed. In the first unit with an entry of type from, one troop of the entry
    ''' ranked first after Sort is converted or removed. The sub then stops with TempVar(999) = 1;
    ''' with no match, TempVar(999) is 0.
    ''' </summary>
    Sub ExecSingleMutateSFType(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim tx, ty, iu, isf, mval, ppl, xp, rdn, ap, mor, ce, tval, tsftyp As Integer
        Dim tsftypqty As SimpleList

        tval = 0
        For tx = 0 To game.Data.MapWidth
            For ty = 0 To game.Data.MapHeight

                If game.Data.HexObj(tx, ty).AreaCode(areaslot) = areacode Then
                    For iu = game.Data.HexObj(tx, ty).UnitCounter To 0 Step -1
                        tsftyp = game.Data.HexObj(tx, ty).UnitList(iu)
                        tsftypqty = New SimpleList
                        For isf = game.Data.UnitObj(tsftyp).SFCount To 0 Step -1
                            mval = game.Data.UnitObj(tsftyp).SFList(isf)
                            If game.Data.SFObj(mval).Type = from Then
                                tsftypqty.Add(mval, game.Data.SFObj(mval).Qty, 0, 0, 0, 0, 0)
                            End If
                        Next isf
                        If tsftypqty.Counter > -1 Then

                            ' Entries are listed with their Qty as sort value, and after Sort
                            ' entry 0 is the one changed.
                            tsftypqty.Sort()
                            mval = tsftypqty.Id(0)

                            tval = tval + 1
                            ppl = game.Data.SFObj(mval).People
                            xp = game.Data.SFObj(mval).Xp
                            rdn = game.Data.SFObj(mval).Rdn
                            ap = game.Data.SFObj(mval).Ap
                            mor = game.Data.SFObj(mval).Mor
                            ce = game.Data.SFObj(mval).CurrentEntrench

                            If too = -1 Then
                                'remove
                                game.HandyFunctionsObj.RemoveTroops(tsftyp, from, ppl, 1)
                            Else
                                'mutate
                                game.HandyFunctionsObj.RemoveTroops(tsftyp, from, ppl, 1)
                                game.HandyFunctionsObj.AddTroops(tsftyp, too, ppl, 1, xp, rdn, ap, mor, -1, ce, 0, 0)
                            End If

                        End If

                        If game.Data.UnitObj(tsftyp).SFCount = -1 Then
                            game.Data.HexObj(tx, ty).RemoveUnitFromList(tsftyp)
                            game.Data.RemoveUnit(tsftyp, Nothing)
                        End If

                        ' The empty-unit cleanup above runs before this exit, so a unit emptied by
                        ' the single removal is still deleted.
                        If tval > 0 Then
                            game.Data.TempVar(999) = tval
                            Exit Sub
                        End If
                    Next iu

                End If
            Next ty
        Next tx

        game.Data.TempVar(999) = tval

    End Sub
    ''' <summary>
    ''' Exec 54 makes the same single-troop change as Exec 53, limited to hex (x, y).
    ''' </summary>
    Sub ExecSingleMutateSFTypexy(ByVal x As Integer, ByVal y As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim tx, ty, iu, isf, mval, ppl, xp, rdn, ap, mor, ce, tval, tsftyp As Integer
        Dim tsftypqty As SimpleList

        tval = 0
        For tx = 0 To game.Data.MapWidth
            For ty = 0 To game.Data.MapHeight

                If tx = x And ty = y Then
                    For iu = game.Data.HexObj(tx, ty).UnitCounter To 0 Step -1
                        tsftyp = game.Data.HexObj(tx, ty).UnitList(iu)
                        tsftypqty = New SimpleList
                        For isf = game.Data.UnitObj(tsftyp).SFCount To 0 Step -1
                            mval = game.Data.UnitObj(tsftyp).SFList(isf)
                            If game.Data.SFObj(mval).Type = from Then
                                tsftypqty.Add(mval, game.Data.SFObj(mval).Qty, 0, 0, 0, 0, 0)
                            End If
                        Next isf
                        If tsftypqty.Counter > -1 Then

                            tsftypqty.Sort()
                            mval = tsftypqty.Id(0)

                            tval = tval + 1
                            ppl = game.Data.SFObj(mval).People
                            xp = game.Data.SFObj(mval).Xp
                            rdn = game.Data.SFObj(mval).Rdn
                            ap = game.Data.SFObj(mval).Ap
                            mor = game.Data.SFObj(mval).Mor
                            ce = game.Data.SFObj(mval).CurrentEntrench

                            If too = -1 Then
                                'remove
                                game.HandyFunctionsObj.RemoveTroops(tsftyp, from, ppl, 1)
                            Else
                                'mutate
                                game.HandyFunctionsObj.RemoveTroops(tsftyp, from, ppl, 1)
                                game.HandyFunctionsObj.AddTroops(tsftyp, too, ppl, 1, xp, rdn, ap, mor, -1, ce, 0, 0)
                            End If

                        End If

                        If game.Data.UnitObj(tsftyp).SFCount = -1 Then
                            game.Data.HexObj(tx, ty).RemoveUnitFromList(tsftyp)
                            game.Data.RemoveUnit(tsftyp, Nothing)
                        End If

                        If tval > 0 Then
                            game.Data.TempVar(999) = tval
                            Exit Sub
                        End If
                    Next iu

                End If
            Next ty
        Next tx

        game.Data.TempVar(999) = tval

    End Sub
    ''' <summary>
    ''' Exec 55 multiplies AntiSupplyRange of every SF type with MoveType movtyp (-1 all) by
    ''' percent/100. Repeated calls compound: two calls at 50 turn 8 into 4 and then 2.
    ''' </summary>
    Sub ExecChangeASRange(ByVal movtyp As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        Dim tsft As Integer

        For tsft = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(tsft).MoveType = movtyp Or movtyp = -1 Then
                game.Data.SFTypeObj(tsft).AntiSupplyRange = game.Data.SFTypeObj(tsft).AntiSupplyRange * (percent / 100)
            End If
        Next tsft

    End Sub
    ''' <summary>
    ''' Exec 57 removes troops of matching UnitGroup (-1 any) in hex (ix, iy), each on its own roll.
    ''' RandyNumber.Next(1, 100) yields 1 to 99, so percentage 30 removes each troop with chance
    ''' 30/99, and a percentage above 99 removes all. The hits for one entry are removed in a single
    ''' RemoveTroops call, and units left empty leave the hex.
    ''' </summary>
    Sub ExecRemoveTroops(ByVal ix As Integer, ByVal iy As Integer, ByVal sftypegroup As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim mval, ppl, xp, rdn, ap, mor, ce, iunr, iu, isf, sft, tc As Integer
        Dim tsftypqty As SimpleList
        Dim iq As Integer
        Dim [rem] As Integer


        For iu = game.Data.HexObj(ix, iy).UnitCounter To 0 Step -1
            iunr = game.Data.HexObj(ix, iy).UnitList(iu)
            tsftypqty = New SimpleList
            For isf = game.Data.UnitObj(iunr).SFCount To 0 Step -1
                mval = game.Data.UnitObj(iunr).SFList(isf)
                iq = iq + 1 'ATception
                sft = game.Data.SFObj(mval).Type
                ppl = game.Data.SFObj(mval).People
                xp = game.Data.SFObj(mval).Xp
                rdn = game.Data.SFObj(mval).Rdn
                ap = game.Data.SFObj(mval).Ap
                mor = game.Data.SFObj(mval).Mor
                ce = game.Data.SFObj(mval).CurrentEntrench
                [rem] = 0

                If (game.Data.SFTypeObj(sft).UnitGroup = sftypegroup Or sftypegroup = -1) Then
                    ' Every troop is rolled separately, so 10 troops at percentage 30 lose about 3
                    ' on average, with the exact number varying from call to call.
                    For tc = 1 To game.Data.SFObj(mval).Qty

                        If (DrawMod.RandyNumber.Next(1, 100) <= percentage) Or percentage > 99 Then
                            [rem] = [rem] + 1

                        End If
                    Next tc
                End If

                If [rem] > 0 Then
                    game.HandyFunctionsObj.RemoveTroops(iunr, sft, ppl, [rem])
                End If

            Next isf


            If game.Data.UnitObj(iunr).SFCount = -1 Then
                game.Data.HexObj(ix, iy).RemoveUnitFromList(iunr)
                game.Data.RemoveUnit(iunr, Nothing)
            End If
        Next iu

        'Then the boarded not in sea units
        For iu = 0 To game.Data.UnitCounter

            ' Units not on the map (X -1) whose OnBoard unit stands on this hex get the same
            ' removal, but an emptied carried unit is not deleted here.
            If game.Data.UnitObj(iu).PreDef = -1 And game.Data.UnitObj(iu).X = -1 Then
                If game.Data.UnitObj(game.Data.UnitObj(iu).OnBoard).X = ix And game.Data.UnitObj(game.Data.UnitObj(iu).OnBoard).Y = iy Then
                    iunr = iu
                    tsftypqty = New SimpleList
                    For isf = game.Data.UnitObj(iunr).SFCount To 0 Step -1
                        mval = game.Data.UnitObj(iunr).SFList(isf)
                        iq = iq + 1 'ATception
                        sft = game.Data.SFObj(mval).Type
                        ppl = game.Data.SFObj(mval).People
                        xp = game.Data.SFObj(mval).Xp
                        rdn = game.Data.SFObj(mval).Rdn
                        ap = game.Data.SFObj(mval).Ap
                        mor = game.Data.SFObj(mval).Mor
                        ce = game.Data.SFObj(mval).CurrentEntrench
                        [rem] = 0

                        If (game.Data.SFTypeObj(sft).UnitGroup = sftypegroup Or sftypegroup = -1) Then
                            For tc = 1 To game.Data.SFObj(mval).Qty

                                If (DrawMod.RandyNumber.Next(1, 100) <= percentage) Or percentage > 99 Then
                                    [rem] = [rem] + 1

                                End If
                            Next tc
                        End If

                        If [rem] > 0 Then
                            game.HandyFunctionsObj.RemoveTroops(iunr, sft, ppl, [rem])
                        End If

                    Next isf
                End If


            End If
        Next iu

    End Sub

    ''' <summary>
    ''' Exec 58 works like Exec 57 for entries whose People equals ppl2, with no UnitGroup filter
    ''' and no pass over carried units.
    ''' </summary>
    Sub ExecRemoveTroopsByPeople(ByVal ix As Integer, ByVal iy As Integer, ByVal ppl2 As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim mval, ppl, xp, rdn, ap, mor, ce, iunr, iu, isf, sft, tc As Integer
        Dim tsftypqty As SimpleList
        Dim iq As Integer
        Dim [rem] As Integer


        For iu = game.Data.HexObj(ix, iy).UnitCounter To 0 Step -1
            iunr = game.Data.HexObj(ix, iy).UnitList(iu)
            tsftypqty = New SimpleList
            For isf = game.Data.UnitObj(iunr).SFCount To 0 Step -1
                mval = game.Data.UnitObj(iunr).SFList(isf)
                iq = iq + 1 'ATception
                sft = game.Data.SFObj(mval).Type
                ppl = game.Data.SFObj(mval).People
                xp = game.Data.SFObj(mval).Xp
                rdn = game.Data.SFObj(mval).Rdn
                ap = game.Data.SFObj(mval).Ap
                mor = game.Data.SFObj(mval).Mor
                ce = game.Data.SFObj(mval).CurrentEntrench

                If (ppl = ppl2) Then
                    [rem] = 0
                    For tc = 1 To game.Data.SFObj(mval).Qty

                        If (DrawMod.RandyNumber.Next(1, 100) <= percentage) Or percentage > 99 Then
                            [rem] = [rem] + 1

                        End If
                    Next tc
                    If [rem] > 0 Then
                        game.HandyFunctionsObj.RemoveTroops(iunr, sft, ppl, [rem])
                    End If
                End If

            Next isf


            If game.Data.UnitObj(iunr).SFCount = -1 Then
                game.Data.HexObj(ix, iy).RemoveUnitFromList(iunr)
                game.Data.RemoveUnit(iunr, Nothing)
            End If
        Next iu

    End Sub

    ''' <summary>
    ''' Exec 59 works like Exec 58 for entries whose Mor is at most mor2.
    ''' </summary>
    Sub ExecRemoveTroopsByLowMorale(ByVal ix As Integer, ByVal iy As Integer, ByVal mor2 As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim mval, ppl, xp, rdn, ap, mor, ce, iunr, iu, isf, sft, tc As Integer
        Dim tsftypqty As SimpleList
        Dim iq As Integer
        Dim [rem] As Integer


        For iu = game.Data.HexObj(ix, iy).UnitCounter To 0 Step -1
            iunr = game.Data.HexObj(ix, iy).UnitList(iu)
            tsftypqty = New SimpleList
            For isf = game.Data.UnitObj(iunr).SFCount To 0 Step -1
                mval = game.Data.UnitObj(iunr).SFList(isf)
                iq = iq + 1 'ATception
                sft = game.Data.SFObj(mval).Type
                ppl = game.Data.SFObj(mval).People
                xp = game.Data.SFObj(mval).Xp
                rdn = game.Data.SFObj(mval).Rdn
                ap = game.Data.SFObj(mval).Ap
                mor = game.Data.SFObj(mval).Mor
                ce = game.Data.SFObj(mval).CurrentEntrench

                If (mor <= mor2) Then
                    [rem] = 0
                    For tc = 1 To game.Data.SFObj(mval).Qty
                        If (DrawMod.RandyNumber.Next(1, 100) <= percentage) Or percentage > 99 Then
                            [rem] = [rem] + 1

                        End If
                    Next tc
                    If [rem] > 0 Then
                        game.HandyFunctionsObj.RemoveTroops(iunr, sft, ppl, [rem])
                    End If
                End If


            Next isf


            If game.Data.UnitObj(iunr).SFCount = -1 Then
                game.Data.HexObj(ix, iy).RemoveUnitFromList(iunr)
                game.Data.RemoveUnit(iunr, Nothing)
            End If
        Next iu

    End Sub

    ''' <summary>
    ''' Exec 60 appends TempVar(999) to the text when it is above 0, so a preceding count-producing
    ''' exec can label a hex: Losses with a trailing space and 12 gives Losses 12. Slot 1 or 2 picks
    ''' the label pair, and any other slot changes nothing.
    ''' </summary>
    Sub ExecSetLabel(ByVal x As Integer, ByVal y As Integer, ByVal type As Integer, ByVal slot As Integer, ByVal datastring As String)

        If game.Data.TempVar(999) > 0 Then
            datastring = datastring & Trim(Str(game.Data.TempVar(999)))
        End If
        If slot = 1 Then
            game.Data.HexObj(x, y).LabelText1 = datastring
            game.Data.HexObj(x, y).LabelType1 = type
        ElseIf slot = 2 Then
            game.Data.HexObj(x, y).LabelText2 = datastring
            game.Data.HexObj(x, y).LabelType2 = type
        End If
    End Sub
    ''' <summary>
    ''' Exec 61 works like Exec 35, but selects placed units by AreaCode(areaslot) equal to
    ''' areavalue, skips units of sleeping regimes and hits every entry regardless of People.
    ''' </summary>
    Sub ExecReadinessLossByArea(ByVal areaslot As Integer, ByVal areavalue As Integer, ByVal rdnloss As Integer, ByVal chance As Integer, ByVal datastring As String)
        Dim iloop, iunit, isf As Integer
        Dim unitcount, locationcount As Integer

        locationcount = 0
        For iunit = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(iunit).PreDef = -1 And game.Data.UnitObj(iunit).X > -1 Then
                If game.Data.HexObj(game.Data.UnitObj(iunit).X, game.Data.UnitObj(iunit).Y).AreaCode(areaslot) = areavalue Then
                    If game.Data.RegimeObj(game.Data.UnitObj(iunit).Regime).Sleep = False Then
                        If Rnd() * 100 <= chance Then
                            unitcount = 0
                            For isf = 0 To game.Data.UnitObj(iunit).SFCount
                                iloop = game.Data.UnitObj(iunit).SFList(isf)
                                game.Data.SFObj(iloop).Rdn = game.Data.SFObj(iloop).Rdn - (game.Data.SFObj(iloop).Rdn * (rdnloss / 100))
                                unitcount = unitcount + 1
                            Next isf
                            If unitcount > 0 Then
                                locationcount = locationcount + 1
                            End If
                        End If
                    End If
                End If
            End If
        Next iunit

        game.Data.TempVar(999) = locationcount

    End Sub
    ''' <summary>
    ''' Exec 62 sets OffMod to tmod for every entry in hex (ix, iy) whose SF type's UnitGroup
    ''' matches (-1 any), replacing the old value instead of adding to it. Exec 63 below does the
    ''' same for DefMod.
    ''' </summary>
    Sub ExecOffensiveMod(ByVal ix As Integer, ByVal iy As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim mval, ppl, xp, rdn, ap, mor, ce, iunr, iu, isf, sft As Integer
        Dim tsftypqty As SimpleList
        Dim iq As Integer


        For iu = game.Data.HexObj(ix, iy).UnitCounter To 0 Step -1
            iunr = game.Data.HexObj(ix, iy).UnitList(iu)
            tsftypqty = New SimpleList
            For isf = game.Data.UnitObj(iunr).SFCount To 0 Step -1
                mval = game.Data.UnitObj(iunr).SFList(isf)
                iq = iq + 1 'ATception
                sft = game.Data.SFObj(mval).Type
                ppl = game.Data.SFObj(mval).People
                xp = game.Data.SFObj(mval).Xp
                rdn = game.Data.SFObj(mval).Rdn
                ap = game.Data.SFObj(mval).Ap
                mor = game.Data.SFObj(mval).Mor
                ce = game.Data.SFObj(mval).CurrentEntrench

                If (game.Data.SFTypeObj(sft).UnitGroup = sftypegroup Or sftypegroup = -1) Then

                    game.Data.SFObj(mval).OffMod = tmod

                End If

            Next isf


        Next iu

    End Sub
    Sub ExecDefensiveMod(ByVal ix As Integer, ByVal iy As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim mval, ppl, xp, rdn, ap, mor, ce, iunr, iu, isf, sft As Integer
        Dim tsftypqty As SimpleList
        Dim iq As Integer


        For iu = game.Data.HexObj(ix, iy).UnitCounter To 0 Step -1
            iunr = game.Data.HexObj(ix, iy).UnitList(iu)
            tsftypqty = New SimpleList
            For isf = game.Data.UnitObj(iunr).SFCount To 0 Step -1
                mval = game.Data.UnitObj(iunr).SFList(isf)
                iq = iq + 1 'ATception
                sft = game.Data.SFObj(mval).Type
                ppl = game.Data.SFObj(mval).People
                xp = game.Data.SFObj(mval).Xp
                rdn = game.Data.SFObj(mval).Rdn
                ap = game.Data.SFObj(mval).Ap
                mor = game.Data.SFObj(mval).Mor
                ce = game.Data.SFObj(mval).CurrentEntrench

                If (game.Data.SFTypeObj(sft).UnitGroup = sftypegroup Or sftypegroup = -1) Then

                    game.Data.SFObj(mval).DefMod = tmod

                End If

            Next isf


        Next iu

    End Sub
    ''' <summary>
    ''' Exec 64 and Exec 65 filter by People (-1 any) instead of UnitGroup.
    ''' </summary>
    Sub ExecOffensiveModByPeople(ByVal ix As Integer, ByVal iy As Integer, ByVal people As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim mval, ppl, xp, rdn, ap, mor, ce, iunr, iu, isf, sft As Integer
        Dim tsftypqty As SimpleList
        Dim iq As Integer


        For iu = game.Data.HexObj(ix, iy).UnitCounter To 0 Step -1
            iunr = game.Data.HexObj(ix, iy).UnitList(iu)
            tsftypqty = New SimpleList
            For isf = game.Data.UnitObj(iunr).SFCount To 0 Step -1
                mval = game.Data.UnitObj(iunr).SFList(isf)
                iq = iq + 1 'ATception
                sft = game.Data.SFObj(mval).Type
                ppl = game.Data.SFObj(mval).People
                xp = game.Data.SFObj(mval).Xp
                rdn = game.Data.SFObj(mval).Rdn
                ap = game.Data.SFObj(mval).Ap
                mor = game.Data.SFObj(mval).Mor
                ce = game.Data.SFObj(mval).CurrentEntrench

                If (ppl = people Or people = -1) Then

                    game.Data.SFObj(mval).OffMod = tmod

                End If

            Next isf

        Next iu

    End Sub
    Sub ExecDefensiveModByPeople(ByVal ix As Integer, ByVal iy As Integer, ByVal people As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim mval, ppl, xp, rdn, ap, mor, ce, iunr, iu, isf, sft As Integer
        Dim tsftypqty As SimpleList
        Dim iq As Integer


        For iu = game.Data.HexObj(ix, iy).UnitCounter To 0 Step -1
            iunr = game.Data.HexObj(ix, iy).UnitList(iu)
            tsftypqty = New SimpleList
            For isf = game.Data.UnitObj(iunr).SFCount To 0 Step -1
                mval = game.Data.UnitObj(iunr).SFList(isf)
                iq = iq + 1 'ATception
                sft = game.Data.SFObj(mval).Type
                ppl = game.Data.SFObj(mval).People
                xp = game.Data.SFObj(mval).Xp
                rdn = game.Data.SFObj(mval).Rdn
                ap = game.Data.SFObj(mval).Ap
                mor = game.Data.SFObj(mval).Mor
                ce = game.Data.SFObj(mval).CurrentEntrench

                If (ppl = people Or people = -1) Then

                    game.Data.SFObj(mval).DefMod = tmod

                End If

            Next isf


        Next iu

    End Sub
    ''' <summary>
    ''' Exec 66 and Exec 67 apply across the whole map, filtering by unit Regime, entry People and
    ''' UnitGroup, each -1 for any. Only units listed on hexes are reached.
    ''' </summary>
    Sub ExecOffensiveModByRegime(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim mval, xp, rdn, ap, mor, ce, iunr, iu, isf, sft, ix, iy, ity As Integer
        Dim tsftypqty As SimpleList
        Dim iq As Integer

        For ix = 0 To game.Data.MapWidth
            For iy = 0 To game.Data.MapHeight

                For iu = game.Data.HexObj(ix, iy).UnitCounter To 0 Step -1
                    iunr = game.Data.HexObj(ix, iy).UnitList(iu)
                    tsftypqty = New SimpleList
                    If game.Data.UnitObj(iunr).Regime = regnr Or regnr = -1 Then
                        For isf = game.Data.UnitObj(iunr).SFCount To 0 Step -1
                            mval = game.Data.UnitObj(iunr).SFList(isf)
                            iq = iq + 1 'ATception
                            sft = game.Data.SFObj(mval).Type
                            ity = game.Data.SFObj(mval).People
                            xp = game.Data.SFObj(mval).Xp
                            rdn = game.Data.SFObj(mval).Rdn
                            ap = game.Data.SFObj(mval).Ap
                            mor = game.Data.SFObj(mval).Mor
                            ce = game.Data.SFObj(mval).CurrentEntrench

                            If (ity = pplnr Or pplnr = -1) And (game.Data.SFTypeObj(sft).UnitGroup = sftypegroup Or sftypegroup = -1) Then

                                game.Data.SFObj(mval).OffMod = tmod

                            End If

                        Next isf
                    End If
                Next iu
            Next iy
        Next ix


    End Sub
    Sub ExecDefensiveModByRegime(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim mval, xp, rdn, ap, mor, ce, iunr, iu, isf, sft, ix, iy, ity As Integer
        Dim tsftypqty As SimpleList
        Dim iq As Integer

        For ix = 0 To game.Data.MapWidth
            For iy = 0 To game.Data.MapHeight

                For iu = game.Data.HexObj(ix, iy).UnitCounter To 0 Step -1
                    iunr = game.Data.HexObj(ix, iy).UnitList(iu)
                    tsftypqty = New SimpleList
                    If game.Data.UnitObj(iunr).Regime = regnr Or regnr = -1 Then
                        For isf = game.Data.UnitObj(iunr).SFCount To 0 Step -1
                            mval = game.Data.UnitObj(iunr).SFList(isf)
                            iq = iq + 1 'ATception
                            sft = game.Data.SFObj(mval).Type
                            ity = game.Data.SFObj(mval).People
                            xp = game.Data.SFObj(mval).Xp
                            rdn = game.Data.SFObj(mval).Rdn
                            ap = game.Data.SFObj(mval).Ap
                            mor = game.Data.SFObj(mval).Mor
                            ce = game.Data.SFObj(mval).CurrentEntrench

                            If (ity = pplnr Or pplnr = -1) And (game.Data.SFTypeObj(sft).UnitGroup = sftypegroup Or sftypegroup = -1) Then

                                game.Data.SFObj(mval).DefMod = tmod

                            End If

                        Next isf
                    End If
                Next iu
            Next iy
        Next ix
    End Sub

    ''' <summary>
    ''' Exec 68: val 1 grants research res to reg, and any other value takes it away. Granting moves
    ''' a production slot from the item type named in Blocks of an item needing res (in any of its
    ''' five ResFieldNeeded slots) to that item, where CanProduceItem allows. Revoking sets to -1
    ''' any slot producing an item that needs res and that CanProduceItem now rejects. Both
    ''' revisions touch only locations owned by the regime whose Turn it is, whatever reg is.
    ''' </summary>
    Sub ExecSetResearch(ByVal reg As Integer, ByVal res As Integer, ByVal val As Integer, ByVal slot As Integer, ByVal datastring As String)
        Dim t1, t2, iloc, typ As Integer

        If val = 1 Then
            game.Data.RegimeObj(reg).ResField(res) = True
            'Permit production that this field permits
            For t1 = 0 To game.Data.ItemTypeCounter

                If game.Data.ItemTypeObj(t1).ResFieldNeeded(0) = res Or game.Data.ItemTypeObj(t1).ResFieldNeeded(1) = res Or game.Data.ItemTypeObj(t1).ResFieldNeeded(2) = res Or game.Data.ItemTypeObj(t1).ResFieldNeeded(3) = res Or game.Data.ItemTypeObj(t1).ResFieldNeeded(4) = res Then
                    If game.Data.ItemTypeObj(t1).Blocks > -1 Then
                        typ = game.Data.ItemTypeObj(t1).Blocks
                        For iloc = 0 To game.Data.LocCounter

                            If game.Data.HexObj(game.Data.LocObj(iloc).X, game.Data.LocObj(iloc).Y).Regime = game.Data.Turn Then
                                For t2 = 0 To 3
                                    If game.Data.LocObj(iloc).Production(t2) = game.Data.ItemTypeObj(t1).Blocks Then
                                        If game.HandyFunctionsObj.CanProduceItem(iloc, game.Data.Turn, t1, -1, False, True).result = True Then
                                            game.Data.LocObj(iloc).Production(t2) = t1
                                        End If
                                    End If
                                Next t2
                            End If
                        Next iloc
                    End If
                End If
            Next t1


        Else
            game.Data.RegimeObj(reg).ResField(res) = False

            For t1 = 0 To game.Data.ItemTypeCounter
                If game.Data.ItemTypeObj(t1).ResFieldNeeded(0) = res Or game.Data.ItemTypeObj(t1).ResFieldNeeded(1) = res Or game.Data.ItemTypeObj(t1).ResFieldNeeded(2) = res Or game.Data.ItemTypeObj(t1).ResFieldNeeded(3) = res Or game.Data.ItemTypeObj(t1).ResFieldNeeded(4) = res Then
                    'Deactivate all production that needs this field
                    For iloc = 0 To game.Data.LocCounter
                        If game.Data.HexObj(game.Data.LocObj(iloc).X, game.Data.LocObj(iloc).Y).Regime = game.Data.Turn Then
                            For t2 = 0 To 3
                                If game.Data.LocObj(iloc).Production(t2) = t1 Then
                                    If game.HandyFunctionsObj.CanProduceItem(iloc, game.Data.Turn, t1, -1, False, True).result = False Then
                                        game.Data.LocObj(iloc).Production(t2) = -1
                                    End If
                                End If
                            Next t2
                        End If
                    Next iloc
                End If
            Next t1

        End If

    End Sub
    ''' <summary>
    ''' Exec 69 sets LoadTransferUnit, LoadAreaSlot and LoadPerHex of regnr; Exec 70 and Exec 71
    ''' below set LoadResearchTransfer and a location type's Buildable flag the same way.
    ''' </summary>
    Sub ExecLoad_UnitTransfer(ByVal regnr As Integer, ByVal areaslot As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)

        game.Data.RegimeObj(regnr).LoadTransferUnit = True
        game.Data.RegimeObj(regnr).LoadAreaSlot = areaslot
        game.Data.RegimeObj(regnr).LoadPerHex = perhex
    End Sub
    Sub ExecLoad_ResearchTransfer(ByVal regnr As Integer, ByVal dat2 As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)

        game.Data.RegimeObj(regnr).LoadResearchTransfer = True

    End Sub
    Sub ExecLoad_LocTypeBuildable(ByVal loctyp As Integer, ByVal sett As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)

        If sett = 1 Then
            game.Data.LocTypeObj(loctyp).Buildable = True
        Else
            game.Data.LocTypeObj(loctyp).Buildable = False
        End If

    End Sub
    ''' <summary>
    ''' Exec 72 spreads positive values of AreaCode(area) one ring outward. Each hex with a code
    ''' above 0 offers Int(code/divider) to each on-map neighbour, which keeps the larger of its old
    ''' value and any offer. Offers go into a copy that is written back at the end, so values move
    ''' one ring per call. Code 100 with divider 2 gives neighbours at least 50, and a second call
    ''' carries 25 one ring further. Codes never decrease, and a divider of 0 or below does nothing.
    ''' </summary>
    Sub ExecAreaSpreadOut(ByVal area As Integer, ByVal divider As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim tc As Coordinate
        Dim oldarea(,) As Integer
        Dim modif, iarea, newval As Integer
        Dim ix, iy, i1 As Integer

        ReDim oldarea(game.Data.MapWidth, game.Data.MapHeight)

        modif = 1

        If divider > 0 Then


            For ix = 0 To game.Data.MapWidth
                For iy = 0 To game.Data.MapHeight
                    oldarea(ix, iy) = game.Data.HexObj(ix, iy).AreaCode(area)
                Next iy
            Next ix

            For ix = 0 To game.Data.MapWidth
                For iy = 0 To game.Data.MapHeight

                    If game.Data.HexObj(ix, iy).AreaCode(area) > 0 Then

                        iarea = game.Data.HexObj(ix, iy).AreaCode(area)

                        'do neighbours
                        For i1 = 1 To 6
                            tc = game.HandyFunctionsObj.HexNeighbour(ix, iy, i1)
                            If tc.onmap Then

                                newval = Int(iarea / divider)
                                ' Int floors the share, so code 7 with divider 2 offers 3.
                                If newval > oldarea(tc.x, tc.y) Then
                                    oldarea(tc.x, tc.y) = newval
                                    modif = 1
                                End If
                            End If
                        Next i1

                    End If

                Next iy
            Next ix


            For ix = 0 To game.Data.MapWidth
                For iy = 0 To game.Data.MapHeight
                    game.Data.HexObj(ix, iy).AreaCode(area) = oldarea(ix, iy)
                Next iy
            Next ix


        End If

    End Sub
    ''' <summary>
    ''' Exec 73 sets the landscape type and sprite that location type loctyp uses as OnDestructLT
    ''' and OnDestructSpriteNr.
    ''' </summary>
    Sub ExecLocDestruct(ByVal loctyp As Integer, ByVal lt As Integer, ByVal sp As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim oldarea(,) As Integer

        ReDim oldarea(game.Data.MapWidth, game.Data.MapHeight)

        game.Data.LocTypeObj(loctyp).OnDestructLT = lt
        game.Data.LocTypeObj(loctyp).OnDestructSpriteNr = sp


    End Sub
    ''' <summary>
    ''' Exec 74 sets PointCost of research res for people group ppg, or for all 100 groups when ppg
    ''' is -1.
    ''' </summary>
    Sub ExecSetResearchCost(ByVal res As Integer, ByVal ppg As Integer, ByVal v As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i1 As Integer

        For i1 = 0 To 99
            If i1 = ppg Or ppg = -1 Then
                game.Data.ResearchObj(res).PointCost(i1) = v
            End If
        Next i1
    End Sub
    ''' <summary>
    ''' Exec 75 sets PeopleGroup of item type itm for group ppg (-1 all 100): v 1 allows, and any
    ''' other value clears.
    ''' </summary>
    Sub ExecSetItemPeopleGroup(ByVal itm As Integer, ByVal ppg As Integer, ByVal v As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i1 As Integer

        For i1 = 0 To 99
            If ppg = -1 Or ppg = i1 Then
                If v = 1 Then
                    game.Data.ItemTypeObj(itm).PeopleGroup(i1) = True
                Else
                    game.Data.ItemTypeObj(itm).PeopleGroup(i1) = False
                End If
            End If
        Next i1
    End Sub

    ''' <summary>
    ''' Exec 76 appends clones of card from until ActionCardCounter reaches too, then sets the title
    ''' of card too from datastring after expanding [tempvar] tags. Example: counter 5 and too 7 add
    ''' cards 6 and 7, both cloned from card from. If card too already exists, nothing is cloned and
    ''' only its title changes.
    ''' </summary>
    Sub ExecCopyActionCard(ByVal from As Integer, ByVal too As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i1 As Integer

        Do While game.Data.ActionCardCounter < too
            game.Data.AddActionCard()
            game.Data.ActionCardObj(game.Data.ActionCardCounter) = game.Data.ActionCardObj(from).Clone

        Loop

        'check for tempvar
        Dim lf, en, numb As Integer
        Dim string1, string2, string4 As String

        ' Same [tempvar] expansion as in ExecMessage2: one tag per pass, first opening with first
        ' closing tag, until none is left.
        lf = 1
        While lf = 1
            lf = 0
            i1 = InStr(datastring, "[tempvar]", CompareMethod.Binary)
            If i1 > 0 Then
                en = InStr(datastring, "[/tempvar]", CompareMethod.Binary)
                If en > i1 And en > 0 Then
                    string2 = Mid(datastring, i1 + Len("[tempvar]"), en - (i1 + Len("[tempvar]")))
                    numb = Val(string2)
                    string4 = Trim(Str(game.Data.TempVar(numb)))
                    string1 = Left(datastring, i1 - 1) & string4 & Mid(datastring, en + Len("[/tempvar]"))
                    datastring = string1
                    lf = 1
                End If
            End If
        End While

        game.Data.ActionCardObj(too).Title = datastring

    End Sub


    ''' <summary>
    ''' Exec 77 sets TempVar0, TempVar1 and EventPicNr of card nr, and its Text from datastring with
    ''' [tempvar] tags expanded as in ExecMessage2.
    ''' </summary>
    Sub ExecSetActionCard(ByVal nr As Integer, ByVal tv0 As Integer, ByVal tv1 As Integer, ByVal ev As Integer, ByVal datastring As String)
        Dim i1 As Integer

        game.Data.ActionCardObj(nr).TempVar0 = tv0
        game.Data.ActionCardObj(nr).TempVar1 = tv1
        game.Data.ActionCardObj(nr).EventPicNr = ev


        'check for tempvar
        Dim lf, en, numb As Integer
        Dim string1, string2, string4 As String

        lf = 1
        While lf = 1
            lf = 0
            i1 = InStr(datastring, "[tempvar]", CompareMethod.Binary)
            If i1 > 0 Then
                en = InStr(datastring, "[/tempvar]", CompareMethod.Binary)
                If en > i1 And en > 0 Then
                    string2 = Mid(datastring, i1 + Len("[tempvar]"), en - (i1 + Len("[tempvar]")))
                    numb = Val(string2)
                    string4 = Trim(Str(game.Data.TempVar(numb)))
                    string1 = Left(datastring, i1 - 1) & string4 & Mid(datastring, en + Len("[/tempvar]"))
                    datastring = string1
                    lf = 1
                End If
            End If
        End While

        game.Data.ActionCardObj(nr).Text = datastring

    End Sub

    ''' <summary>
    ''' Exec 78 calls AddEventPic with the HQSpriteFileName of every regime whose HQSpriteNr is
    ''' above -1, in regime order.
    ''' </summary>
    Sub ExecFlagsAsEventPics(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i1 As Integer

        For i1 = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i1).HQSpriteNr > -1 Then game.Data.AddEventPic(game.Data.RegimeObj(i1).HQSpriteFileName)
        Next i1

    End Sub

    ''' <summary>
    ''' Exec 79 gives the regime whose Turn it is the view of regime reg. Each hex keeps the higher
    ''' of the two ReconPts. Hexes owned by reg, or whose first listed unit is reg's, become fully
    ''' seen (999 and SeeNow 1). MaxRecon then mirrors the Turn regime's ReconPts.
    ''' </summary>
    Sub ExecGetReconFrom(ByVal reg As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim ix, iy As Integer

        For ix = 0 To game.Data.MapWidth
            For iy = 0 To game.Data.MapHeight

                If (game.Data.HexObj(ix, iy).ReconPts(reg) > game.Data.HexObj(ix, iy).ReconPts(game.Data.Turn)) Then
                    game.Data.HexObj(ix, iy).ReconPts(game.Data.Turn) = game.Data.HexObj(ix, iy).ReconPts(reg)
                End If
                If game.Data.HexObj(ix, iy).Regime = reg Then
                    game.Data.HexObj(ix, iy).ReconPts(game.Data.Turn) = 999
                    game.Data.HexObj(ix, iy).SeeNow(game.Data.Turn) = 1
                End If
                If game.Data.HexObj(ix, iy).UnitCounter > -1 Then
                    ' Only UnitList(0) decides unit-based visibility; the other units in the hex
                    ' are not looked at.
                    If game.Data.UnitObj(game.Data.HexObj(ix, iy).UnitList(0)).Regime = reg Then
                        game.Data.HexObj(ix, iy).ReconPts(game.Data.Turn) = 999
                        game.Data.HexObj(ix, iy).SeeNow(game.Data.Turn) = 1
                    End If
                End If
                game.Data.HexObj(ix, iy).MaxRecon = game.Data.HexObj(ix, iy).ReconPts(game.Data.Turn)

                ' Last-seen landscape, sprite and owner are copied from reg in two cases: when the
                ' Turn regime does not see the hex now but reg does, or when the Turn regime has
                ' no memory of the hex (LastLT -1) and reg has one.
                If game.Data.HexObj(ix, iy).SeeNow(game.Data.Turn) = 0 And game.Data.HexObj(ix, iy).SeeNow(reg) = 1 Then
                    game.Data.HexObj(ix, iy).SeeNow(game.Data.Turn) = game.Data.HexObj(ix, iy).SeeNow(reg)
                    game.Data.HexObj(ix, iy).LastLT(game.Data.Turn) = game.Data.HexObj(ix, iy).LastLT(reg)
                    game.Data.HexObj(ix, iy).LastSpr(game.Data.Turn) = game.Data.HexObj(ix, iy).LastSpr(reg)
                    game.Data.HexObj(ix, iy).LastReg(game.Data.Turn) = game.Data.HexObj(ix, iy).LastReg(reg)
                ElseIf game.Data.HexObj(ix, iy).SeeNow(game.Data.Turn) = 0 And (game.Data.HexObj(ix, iy).LastLT(game.Data.Turn) = -1 And game.Data.HexObj(ix, iy).LastLT(reg) > -1) Then
                    game.Data.HexObj(ix, iy).SeeNow(game.Data.Turn) = game.Data.HexObj(ix, iy).SeeNow(reg)
                    game.Data.HexObj(ix, iy).LastLT(game.Data.Turn) = game.Data.HexObj(ix, iy).LastLT(reg)
                    game.Data.HexObj(ix, iy).LastSpr(game.Data.Turn) = game.Data.HexObj(ix, iy).LastSpr(reg)
                    game.Data.HexObj(ix, iy).LastReg(game.Data.Turn) = game.Data.HexObj(ix, iy).LastReg(reg)
                End If
            Next iy
        Next ix

    End Sub

#End Region

End Class
