''' <summary>
''' Lays out the in-game screen as a set of child windows and routes mouse, timer and key input to
''' them. Five handle fields track the side panel, map area, bottom panel, info strip and order bar.
''' GetNr turns a handle into the index used with WindowList and WindowFlag. Each input handler
''' passes the event to one or more windows and then walks the returned command list: type 3
''' switches to another screen, type 4 refreshes a tracked window, type 1 removes one, and type 2
''' creates a window and stores its new handle in the matching field. The constructor picks one of
''' two starting layouts from EditObj.CameFrom.
''' </summary>
Public Class PlayScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Handles returned by AddWindow. They are never used as indexes directly; each use goes
    ''' through GetNr. A type 2 command overwrites the field for its slot, so a field always names
    ''' the most recently added window of that kind.
    ''' </summary>
    Dim WLeft As Integer
    Dim WRight As Integer
    Dim WDown As Integer
    Dim WOrder As Integer
    Dim WUp As Integer

    ''' <summary>
    ''' Left and top of a 1024x768 area centred on the screen. For example, a 1280x1024 screen gives
    ''' OffSetX = 128 and OffSetY = 128.
    ''' </summary>
    Dim OffSetX As Integer
    Dim OffSetY As Integer

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As System.Windows.Forms.Form)
        MyBase.New(tgame, tgame.BACKGROUND1, tformref)

        ' The "/" operator yields a Double, which is rounded on assignment to Integer. An odd
        ' difference such as 1025 - 1024 = 1 gives 0.5, which rounds to the even value 0.
        OffSetX = (game.ScreenWidth - 1024) / 2
        OffSetY = (game.ScreenHeight - 768) / 2

        ' CameFrom = 25 rebuilds the production layout with the saved production lists. Any other
        ' value builds the default layout.
        If game.EditObj.CameFrom = 25 Then
            ' When the selected hex's Location is -1, the selection is moved back to the stored
            ' order coordinates before the production window is built.
            If game.Data.HexObj(game.SelectX, game.SelectY).Location = -1 Then
                game.SelectX = game.EditObj.OrderX
                game.SelectY = game.EditObj.OrderY
            End If

            ' Vertical layout from the bottom up: a 200 px bottom panel, a 40 px order bar at
            ' ScreenHeight-245, and a 20 px info strip at ScreenHeight-265, with the map filling
            ' the rest. On a 768 px screen the map covers rows 0 to 503, the info strip 503 to
            ' 523, the order bar 523 to 563 and the bottom panel 568 to 768.
            WDown = AddWindow(New ProdWindowClass(tgame, OwnBackground, OffSetX, game.ScreenHeight - 200, tgame.EditObj.TempProdList1, tgame.EditObj.TempProdList2), OffSetX, game.ScreenHeight - 200, 1024, 200)

            ' With ProdFlap set, the flap window takes the full width in the WRight slot and no
            ' side panel is created, so WLeft keeps whatever value it already had.
            If game.EditObj.ProdFlap = True Then
                WRight = AddWindow(New ProdFlapWindowClass(tgame, 265), 0, 0, game.ScreenWidth, game.ScreenHeight - 265)
            Else
                ' The side panel is 220 px wide and reaches down to the order bar. That is why the
                ' map and the info strip are ScreenWidth-220 wide.
                WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), game.ScreenWidth - 220, 0, 220, game.ScreenHeight - 245)
                WRight = AddWindow(New MapWindowClass(tgame, 265, 220), 0, 0, game.ScreenWidth - 220, game.ScreenHeight - 265)
            End If
            WUp = AddWindow(New InfoWindowClass(tgame), 0, game.ScreenHeight - 265, game.ScreenWidth - 220, 20)
            WOrder = AddWindow(New OrderWindowClass(tgame), 0, game.ScreenHeight - 245, game.ScreenWidth, 40)
            ' Resetting CameFrom here makes any later construction of this screen take the default
            ' branch.
            game.EditObj.CameFrom = -1

        Else
            ' Default layout. The bottom panel starts as the PlayExtra window, and the side panel
            ' and map always appear together.
            WDown = AddWindow(New PlayExtraWindowClass(tgame, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
            WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), game.ScreenWidth - 220, 0, 220, game.ScreenHeight - 245)
            WRight = AddWindow(New MapWindowClass(tgame, 265, 220), 0, 0, game.ScreenWidth - 220, game.ScreenHeight - 265)
            WUp = AddWindow(New InfoWindowClass(tgame), 0, game.ScreenHeight - 265, game.ScreenWidth - 220, 20)
            WOrder = AddWindow(New OrderWindowClass(tgame), 0, game.ScreenHeight - 245, game.ScreenWidth, 40)
        End If


    End Sub


    ''' <summary>
    ''' Handles the two title-bar buttons first, then sends the click to the first window that
    ''' contains it. That window's commands are applied in order.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim ret As New ScreenReturnClass
        Dim i As Integer
        Dim j As Integer

        ' Minimize button: 24 px wide, 28 to 52 px from the right edge, in the top 25 rows. This
        ' path does not return, so the same click also reaches any window covering that corner.
        If (x > (game.ScreenWidth - 52) And x < (game.ScreenWidth - 28)) And y < 25 Then
            game.FormRef.WindowState = System.Windows.Forms.FormWindowState.Minimized
        End If

        ' Quit button, in the rightmost 28 px minus a 4 px margin. Answering No falls through to
        ' normal window dispatch.
        If (x > (game.ScreenWidth - 28) And x < (game.ScreenWidth - 4)) And y < 25 Then
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo, "Advanced Tactics") = MsgBoxResult.Yes Then
                ' Confirming Yes replaces the game data with a fresh 25x25 DataClass, reloads the
                ' edit state from editobj.txt, asks for the initial menu and switches to screen 1.
                game.Data = New DataClass(25, 25)
                game.EditObj = New EditClass(game.AppPath & "editobj.txt")
                game.EditObj.ShowInitialMenu = True
                ret.NewScreen = 1
                Return ret
            End If
        End If

        If WindowCounter > -1 Then
            Dim r As WindowReturnClass
            For i = 0 To WindowCounter
                ' Strict comparisons, so a click exactly on a window's border hits no window.
                ' Windows are tested from index 0 upward, and only the first match gets the click.
                If (x > WindowX(i)) And (x < (WindowX(i) + WindowW(i))) And (y > WindowY(i)) And (y < (WindowY(i) + WindowH(i))) Then
                    ' Coordinates are converted to be relative to the window's top-left corner.
                    r = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                    WindowFlag(i) = r.Flag

                    ' Commands run in list order. A type 3 command returns at once, so any
                    ' commands after it in the same list are ignored.
                    If r.Counter > -1 Then
                        For j = 0 To r.Counter
                            If r.CommandType(j) = 3 Then
                                ret.NewScreen = r.CommandData(j)
                                Return ret
                            End If

                            ' Refresh codes: 18 refreshes the side panel; 12, 52 and 53 refresh
                            ' the map slot; 44 the order bar; 29 the info strip; 20, 25, 30, 35,
                            ' 39 and 40 the bottom panel. Any other code is ignored.
                            If r.CommandType(j) = 4 Then
                                If r.CommandData(j) = 18 Then  'prod
                                    WindowList(GetNr(WLeft)).DoRefresh()
                                    WindowFlag(GetNr(WLeft)) = True
                                End If
                                If r.CommandData(j) = 40 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If
                                If r.CommandData(j) = 20 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If
                                If r.CommandData(j) = 12 Then
                                    WindowList(GetNr(WRight)).DoRefresh()
                                    WindowFlag(GetNr(WRight)) = True
                                End If
                                If r.CommandData(j) = 53 Then
                                    WindowList(GetNr(WRight)).DoRefresh()
                                    WindowFlag(GetNr(WRight)) = True
                                End If
                                If r.CommandData(j) = 52 Then
                                    WindowList(GetNr(WRight)).DoRefresh()
                                    WindowFlag(GetNr(WRight)) = True
                                End If
                                If r.CommandData(j) = 44 Then
                                    WindowList(GetNr(WOrder)).DoRefresh()
                                    WindowFlag(GetNr(WOrder)) = True
                                End If
                                If r.CommandData(j) = 39 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If
                                If r.CommandData(j) = 29 Then
                                    WindowList(GetNr(WUp)).DoRefresh()
                                    WindowFlag(GetNr(WUp)) = True
                                End If
                                If r.CommandData(j) = 25 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If
                                If r.CommandData(j) = 30 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If
                                If r.CommandData(j) = 35 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If


                            End If

                            ' Removal codes: 3 removes the map slot, 2 the side panel, 5 the
                            ' bottom panel. The handle field keeps its old value until a type 2
                            ' command reassigns it.
                            If r.CommandType(j) = 1 Then
                                If r.CommandData(j) = 3 Then
                                    RemoveWindow(WRight)
                                End If
                                If r.CommandData(j) = 2 Then
                                    RemoveWindow(WLeft)
                                End If
                                If r.CommandData(j) = 5 Then
                                    RemoveWindow(WDown)
                                End If

                            End If

                            ' Creation codes. The window type decides which slot field receives
                            ' the new handle. Bottom-slot windows are 1024x200 at (OffSetX,
                            ' ScreenHeight-200); on a 1280x1024 screen that is (128, 824).
                            If r.CommandType(j) = 2 Then
                                If r.CommandData(j) = 18 Then  'prod
                                    WLeft = AddWindow(New PlayMainWindowClass(game, 0), game.ScreenWidth - 220, 0, 220, game.ScreenHeight - 245)
                                End If
                                If r.CommandData(j) = 12 Then  'Map
                                    WRight = AddWindow(New MapWindowClass(game, 265, 220), 0, 0, game.ScreenWidth - 220, game.ScreenHeight - 265)
                                End If
                                If r.CommandData(j) = 53 Then  'Big Map
                                    ' The big minimap and the production flap use the full screen
                                    ' width, unlike the regular map, which leaves 220 px for the
                                    ' side panel.
                                    WRight = AddWindow(New BigMiniMapWindowClass(game, 265, 0), 0, 0, game.ScreenWidth, game.ScreenHeight - 265)
                                End If
                                If r.CommandData(j) = 52 Then  'ProdFlap
                                    WRight = AddWindow(New ProdFlapWindowClass(game, 265), 0, 0, game.ScreenWidth, game.ScreenHeight - 265)
                                End If
                                If r.CommandData(j) = 25 Then 'production
                                    ' Opened from a command, the production window gets -1 for
                                    ' both lists. The constructor path passes the saved
                                    ' TempProdList values instead.
                                    WDown = AddWindow(New ProdWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200, -1, -1), OffSetX, game.ScreenHeight - 200, 1024, 200)
                                End If
                                If r.CommandData(j) = 48 Then 'Build window
                                    WDown = AddWindow(New BuildWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                                End If
                                If r.CommandData(j) = 28 Then 'newunit         
                                    WDown = AddWindow(New NewUnitWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                                End If
                                If r.CommandData(j) = 30 Then 'NewTransfer
                                    WDown = AddWindow(New TransferWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                                End If
                                If r.CommandData(j) = 51 Then 'AirSupply
                                    WDown = AddWindow(New AirSupplyWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                                End If

                                If r.CommandData(j) = 35 Then 'Strategic
                                    WDown = AddWindow(New StrategicWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                                End If
                                If r.CommandData(j) = 20 Then 'PlayExtra
                                    WDown = AddWindow(New PlayExtraWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                                End If


                                If r.CommandData(j) = 45 Then 'Preferences
                                    WDown = AddWindow(New PrefsWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                                End If
                                If r.CommandData(j) = 38 Then 'RESEARCH
                                    ' Research uses the whole centred 1024x768 area but is still
                                    ' stored in the bottom-panel slot, so bottom-panel refreshes
                                    ' and removals act on it.
                                    WDown = AddWindow(New PlayResearchWindowClass(game), OffSetX, OffSetY, 1024, 768)
                                End If
                                If r.CommandData(j) = 39 Then  'DIP
                                    WDown = AddWindow(New DipWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                                End If

                            End If

                        Next
                    End If
                    ' The screen's redraw flag copies the flag of the window that handled the
                    ' click.
                    ret.flag = r.Flag
                    Return ret
                End If
            Next
            ' A click that lands in no window reports no redraw.
            ret.flag = False
            Return ret
        End If


        ' Reached only when there are no windows. The default return object is passed back.
        Return ret
    End Function

    ''' <summary>
    ''' Tracks hover over the two title-bar buttons and forwards movement to the window under the
    ''' pointer, managing which window currently shows an overlay.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim ret As New ScreenReturnClass
        Dim i As Integer
        Dim j As Integer

        ' doMinimize and doQuit record hover state. The redraw flag is raised only when a state
        ' changes, not on every move inside a button.
        If (x > (game.ScreenWidth - 52) And x < (game.ScreenWidth - 28)) And y < 25 Then
            If doMinimize = False Then
                doMinimize = True
                ret.flag = True
            End If
        Else
            If doMinimize = True Then
                doMinimize = False
                ret.flag = True
            End If
        End If

        If (x > (game.ScreenWidth - 28) And x < (game.ScreenWidth - 4)) And y < 25 Then
            If doQuit = False Then
                doQuit = True
                ret.flag = True
            End If
        Else
            If doQuit = True Then
                doQuit = False
                ret.flag = True
            End If
        End If

        If WindowCounter > -1 Then
            Dim r As WindowReturnClass
            For i = 0 To WindowCounter
                ' Unlike the click handler, these bounds are inclusive, so the pointer on a border
                ' still counts as inside.
                If (x >= WindowX(i)) And (x <= (WindowX(i) + WindowW(i))) And (y >= WindowY(i)) And (y <= (WindowY(i) + WindowH(i))) Then
                    r = WindowList(i).HandleMouseMove(x - WindowX(i), y - WindowY(i))
                    WindowFlag(i) = r.Flag
                    ' LastOverlayWindow holds the WindowID, not the index, of the window that last
                    ' drew an overlay; values of 0 or below mean none. The old overlay is cleared
                    ' before the new window's ID is recorded.
                    If r.Overlay = True Or LastOverlayWindow > 0 Then
                        If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(i) Then
                            ClearOverlaySpecificWindow(LastOverlayWindow)
                        End If
                        If r.Overlay = True Then
                            LastOverlayWindow = WindowID(i)
                        End If
                    End If

                    If r.Counter > -1 Then
                        For j = 0 To r.Counter
                            ' Only command type 4 with code 29 is handled on mouse move. It
                            ' refreshes the info strip and returns at once, skipping any later
                            ' commands.
                            If r.CommandType(j) = 4 Then
                                If r.CommandData(j) = 29 Then
                                    WindowList(GetNr(WUp)).DoRefresh()
                                    WindowFlag(GetNr(WUp)) = True
                                    ret.flag = True
                                    Return ret
                                End If
                            End If
                        Next
                    End If

                    ' A redraw already requested by a title-bar hover change is kept; otherwise
                    ' the window's own flag is used.
                    If ret.flag = False Then
                        ret.flag = r.Flag

                    End If
                    Return ret
                End If
            Next
            ' When the pointer is over no window, any remaining overlay is cleared and a redraw is
            ' requested.
            If LastOverlayWindow > 0 Then
                ClearOverlaySpecificWindow(LastOverlayWindow)
                ret.flag = True
            End If
            Return ret
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Ticks every window on each call with no early exit. Only windows that report a change are
    ''' acted on, and only refresh codes 20 (bottom panel) and 18 (side panel) are honoured.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim i As Integer
        Dim j As Integer
        Dim ret As New ScreenReturnClass
        If WindowCounter > -1 Then
            Dim r As WindowReturnClass
            For i = 0 To WindowCounter
                r = WindowList(i).handleTimer()
                WindowFlag(i) = r.Flag
                If r.Flag = True Then
                    If r.Counter > -1 Then
                        For j = 0 To r.Counter
                            If r.CommandType(j) = 4 Then
                                If r.CommandData(j) = 20 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                    ret.flag = True
                                End If

                                If r.CommandData(j) = 18 Then
                                    WindowList(GetNr(WLeft)).DoRefresh()
                                    WindowFlag(GetNr(WLeft)) = True
                                    ret.flag = True
                                End If

                            End If


                        Next
                    End If

                    If r.Flag = True Then ret.flag = r.Flag


                End If
            Next
            ' The result is true when at least one window reported a change during this tick.
            Return ret
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Every window receives the key, from the highest index down to 0. A window handling the key
    ''' does not stop the others from seeing it.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim j As Integer
        Dim r As New WindowReturnClass
        Dim ret As New ScreenReturnClass
        If WindowCounter > -1 Then
            For i = WindowCounter To 0 Step -1
                r = WindowList(i).HandleKeyPress(nr)
                ' The flag is only raised here, never cleared, so a redraw already pending for a
                ' window is not lost.
                If WindowFlag(i) = False Then WindowFlag(i) = r.Flag
                If r.Counter > -1 Then
                    For j = 0 To r.Counter
                        ' A screen switch returns immediately and abandons the remaining windows
                        ' and commands.
                        If r.CommandType(j) = 3 Then
                            ret.NewScreen = r.CommandData(j)
                            Return ret
                        End If
                        ' Same refresh mapping as the click handler.
                        If r.CommandType(j) = 4 Then
                            If r.CommandData(j) = 18 Then  'prod
                                WindowList(GetNr(WLeft)).DoRefresh()
                                WindowFlag(GetNr(WLeft)) = True
                            End If
                            If r.CommandData(j) = 40 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If r.CommandData(j) = 30 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If r.CommandData(j) = 35 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If r.CommandData(j) = 20 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If r.CommandData(j) = 12 Then
                                WindowList(GetNr(WRight)).DoRefresh()
                                WindowFlag(GetNr(WRight)) = True
                            End If
                            If r.CommandData(j) = 53 Then
                                WindowList(GetNr(WRight)).DoRefresh()
                                WindowFlag(GetNr(WRight)) = True
                            End If
                            If r.CommandData(j) = 52 Then
                                WindowList(GetNr(WRight)).DoRefresh()
                                WindowFlag(GetNr(WRight)) = True
                            End If

                            If r.CommandData(j) = 44 Then
                                WindowList(GetNr(WOrder)).DoRefresh()
                                WindowFlag(GetNr(WOrder)) = True
                            End If
                            If r.CommandData(j) = 39 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If r.CommandData(j) = 29 Then
                                WindowList(GetNr(WUp)).DoRefresh()
                                WindowFlag(GetNr(WUp)) = True
                            End If
                            If r.CommandData(j) = 25 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If

                        End If

                        If r.CommandType(j) = 1 Then
                            If r.CommandData(j) = 3 Then
                                RemoveWindow(WRight)
                            End If
                            If r.CommandData(j) = 2 Then
                                RemoveWindow(WLeft)
                            End If
                            If r.CommandData(j) = 5 Then
                                RemoveWindow(WDown)
                            End If
                        End If

                        ' Creation codes match the click handler, except that code 52 (the
                        ' production flap) is not handled from the keyboard.
                        If r.CommandType(j) = 2 Then
                            If r.CommandData(j) = 53 Then  'Big Map
                                WRight = AddWindow(New BigMiniMapWindowClass(game, 265, 0), 0, 0, game.ScreenWidth, game.ScreenHeight - 265)
                            End If
                            If r.CommandData(j) = 18 Then  'prod
                                WLeft = AddWindow(New PlayMainWindowClass(game, 0), game.ScreenWidth - 220, 0, 220, game.ScreenHeight - 245)
                            End If
                            If r.CommandData(j) = 12 Then  'Map
                                WRight = AddWindow(New MapWindowClass(game, 265, 220), 0, 0, game.ScreenWidth - 220, game.ScreenHeight - 265)
                            End If
                            If r.CommandData(j) = 25 Then 'production
                                WDown = AddWindow(New ProdWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200, -1, -1), OffSetX, game.ScreenHeight - 200, 1024, 200)
                            End If
                            If r.CommandData(j) = 48 Then 'Build
                                WDown = AddWindow(New BuildWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                            End If
                            If r.CommandData(j) = 28 Then 'newunit
                                WDown = AddWindow(New NewUnitWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                            End If
                            If r.CommandData(j) = 30 Then 'NewTransfer
                                WDown = AddWindow(New TransferWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                            End If
                            If r.CommandData(j) = 51 Then 'AirSupply
                                WDown = AddWindow(New AirSupplyWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                            End If

                            If r.CommandData(j) = 35 Then 'Strategic
                                WDown = AddWindow(New StrategicWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                            End If
                            If r.CommandData(j) = 20 Then 'PlayExtra
                                WDown = AddWindow(New PlayExtraWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                            End If
                            If r.CommandData(j) = 45 Then 'Preferences
                                WDown = AddWindow(New PrefsWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                            End If
                            If r.CommandData(j) = 38 Then 'RESEARCH
                                WDown = AddWindow(New PlayResearchWindowClass(game), OffSetX, OffSetY, 1024, 768)
                            End If
                            If r.CommandData(j) = 39 Then  'DIP
                                WDown = AddWindow(New DipWindowClass(game, OwnBackground, OffSetX, game.ScreenHeight - 200), OffSetX, game.ScreenHeight - 200, 1024, 200)
                            End If
                        End If
                    Next
                End If
            Next
            ' Whenever any windows exist, a key press always requests a redraw, whatever the
            ' windows returned.
            ret.flag = True
            Return ret
        End If
        Return ret
    End Function


End Class
