''' <summary>
''' Builds the start menu on the window's own bitmap and turns clicks on its buttons into actions:
''' quitting, opening a web page, asking for a new map size, or loading a scenario or saved game
''' through a file dialog. DoStuff removes earlier buttons by their stored IDs, draws a version
''' label and a dark panel, then adds six text buttons whose IDs it keeps in fields.
''' HandleMouseClick hit-tests the sub-parts, matches the hit ID against those fields, and either
''' acts at once or fills a WindowReturnClass with commands for the caller. Both loaders follow one
''' sequence: unzip, deserialize into game.Data, re-zip, rebuild edit state, then pick the next
''' screen from the round and turn state. NewScenario is Shared, so it needs no menu instance.
''' </summary>
Public Class InitialMenuWindowClass
    Inherits WindowClass

    Dim BStartGameID As Int32
    Dim BLoadGameID As Int32
    Dim BSaveGameID As Int32
    Dim BRandomID As Int32
    Dim BEditorID As Int32
    ''' <summary>
    ''' ID of the notice that names the fallback map after a wrong load password; the loaders
    ''' replace it on failure and remove it on success.
    ''' </summary>
    Dim TempText As Int32
    Dim TempText2 As Int32
    Dim txt1 As Int32
    Dim txt2 As Int32
    Dim txt3 As Int32
    ''' <summary>
    ''' Button sub-part IDs: DoStuff uses them to remove old buttons and HandleMouseClick matches
    ''' clicks against them. A field still 0 counts as not added, which the &gt; 0 checks in DoStuff
    ''' rely on.
    ''' </summary>
    Dim opt1 As Int32
    Dim opt2 As Int32
    Dim opt3 As Int32
    Dim opt4 As Int32
    Dim opt9 As Int32
    Dim opt10 As Int32
    Dim opt11 As Int32
    Dim opt5 As Int32
    Dim opt6 As Int32
    Dim opt7 As Int32
    Dim opt8 As Int32
    Dim txt4 As Int32
    Dim cancelID As Int32
    Dim RegimeListObj As ListClass
    Dim RegimeListId As Int32

    Dim tempBlink As Single = 0
    Dim detailnr As Int32 = -1

    Dim phase As Int32 = 1

    ''' <summary>
    ''' The buttons are built right after the base window is set up at 1024 x 768, so the menu is
    ''' usable on first display.
    ''' </summary>
    Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND3, True, 0, False, "", True, Nothing, -1, -1)


        DoStuff()
    End Sub

    ''' <summary>
    ''' Repeated refreshes do not stack buttons, because DoStuff removes the previous set before
    ''' adding a new one.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    Sub DoStuff()
        Dim X As Int32
        Dim MyGraphics As Drawing.Graphics
        Dim Dimension As SizeF
        Dimension = New SizeF
        Dim Temp1 As String


        ' Old buttons must go before new ones are added; otherwise each refresh would add another
        ' set on top, and the overwritten IDs would leave the old parts unreachable.
        If opt1 > 0 Then Me.RemoveSubPart(opt1)
        If opt2 > 0 Then Me.RemoveSubPart(opt2)
        If opt3 > 0 Then Me.RemoveSubPart(opt3)
        If opt4 > 0 Then Me.RemoveSubPart(opt4)
        If opt5 > 0 Then Me.RemoveSubPart(opt5)
        If opt6 > 0 Then Me.RemoveSubPart(opt6)
        If opt7 > 0 Then Me.RemoveSubPart(opt7)
        If opt8 > 0 Then Me.RemoveSubPart(opt8)
        If opt9 > 0 Then Me.RemoveSubPart(opt9)
        If opt10 > 0 Then Me.RemoveSubPart(opt10)
        If opt11 > 0 Then Me.RemoveSubPart(opt11)


        ' All drawing goes onto OwnBitmap, the image the window shows.
        MyGraphics = Drawing.Graphics.FromImage(OwnBitmap)
        MyGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        MyGraphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        MyGraphics.TextContrast = 1

        Temp1 = "v1.23b"

        Dim VersionFont As New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        Dimension = MyGraphics.MeasureString(Temp1, _
         VersionFont)
        X = CInt(512 - (Dimension.Width / 2))
        ' The version text sits at a fixed spot near the top-left corner.
        Call DrawText(MyGraphics, Temp1, VersionFont, 5, 10)
        ' The panel spans x 50–970 and y 580–735, which encloses both button rows at y 600 and y
        ' 680 (each 35 high, ending at 715).
        Call DrawBlock(MyGraphics, 50, 580, 920, 155, 0, 0, 0, 150)
        ' Font and Graphics hold GDI resources, so they are released as soon as drawing ends.
        VersionFont.Dispose()
        MyGraphics.Dispose()


        ' The buttons form a 3 x 2 grid: columns at x 85, 385 and 685 (300 apart, 250 wide,
        ' leaving 50 px gaps) and rows at y 600 and 680. The same coordinates go to the part and
        ' to AddSubPart, which uses them for hit-testing.
        opt4 = AddSubPart(New TextButtonPartClass("Load Scenario", 250, "", OwnBitmap, 85, 600, False, False), 85, 600, 250, 35, 1)
        opt3 = AddSubPart(New TextButtonPartClass("Create Scenario", 250, "", OwnBitmap, 385, 600, False, False), 385, 600, 250, 35, 1)
        opt1 = AddSubPart(New TextButtonPartClass("Load Saved Game", 250, "", OwnBitmap, 685, 600, False, False), 685, 600, 250, 35, 1)
        opt2 = AddSubPart(New TextButtonPartClass("Random Scenario", 250, "", OwnBitmap, 85, 680, False, False), 85, 680, 250, 35, 1)
        opt7 = AddSubPart(New TextButtonPartClass("Quit Game", 250, "", OwnBitmap, 685, 680, False, False), 685, 680, 250, 35, 1)
        opt6 = AddSubPart(New TextButtonPartClass("Visit Website", 250, "", OwnBitmap, 385, 680, False, False), 385, 680, 250, 35, 1)
    End Sub


    Public Overrides Function HandleMouseClick(ByVal x As Int32, ByVal y As Int32, ByVal b As Int32) As WindowReturnClass
        Dim temp As Int32
        Dim tempstr As String
        Dim tempint As Int32
        Dim TempX As Int32
        Dim TempY As Int32
        Dim ReturnObj As New WindowReturnClass

        ' SubPartCounter -1 means no parts exist, so the click is reported as unhandled.
        If Me.SubPartCounter > -1 Then
            'zuerst die gewöhnlichen mausclicks
            For temp = 0 To SubPartCounter
                ' The bounds are strict, so a click exactly on an edge misses; the button at x 85
                ' with width 250 accepts x 86 to 334. Every matching branch returns, so at most
                ' one part handles a click.
                If (x > SubPartX(temp) And x < SubPartX(temp) + SubPartW(temp)) _
                 AndAlso (y > SubPartY(temp) And y < SubPartY(temp) + SubPartH(temp)) Then

                    Select Case SubPartID(temp)
                        Case opt7
                            ' Sound is stopped before End, which ends the whole application at
                            ' once.
                            Call StopWave()
                            game = Nothing
                            End
                            ReturnObj.SetFlag(True)
                            Return ReturnObj
                        Case opt6
                            ' Process.Start with a web address opens it in the default browser; if
                            ' the system refuses, the user is told to visit the site by hand.
                            Try
                                System.Diagnostics.Process.Start("http://www.wargame-site.example")
                            Catch
                                MsgBox("Your system does not allow Advanced Tactics to open a browser. Please surf to www.wargame-site.example to get more information.", , "Advanced Tactics")
                            End Try
                        Case opt8
                            Try
                                System.Diagnostics.Process.Start("http://www.wargame-site.example")
                            Catch
                                MsgBox("Your system does not allow Advanced Tactics to open a browser. Please surf to www.wargame-site.example to get more information.", , "Advanced Tactics")
                            End Try
                        Case opt10
                            ' The click is passed to the part in its own coordinates, by
                            ' subtracting the part's top-left corner.
                            tempint = Me.SubPartList(temp).Click(x - SubPartX(temp), y - SubPartY(temp), 1)
                            SubPartFlag(temp) = True
                            ReturnObj.SetFlag(True)
                            Return ReturnObj
                        Case opt2
                            ' Random Scenario only queues two commands for the caller; no map is
                            ' built here.
                            ReturnObj.AddCommand(1, 49)
                            ReturnObj.AddCommand(2, 50)
                            ReturnObj.SetFlag(True)
                            Return ReturnObj
                        Case opt8
                            If phase = 0 Then
                                phase = 1
                            Else
                                phase = 0
                            End If
                            DoStuff()
                            ReturnObj.SetFlag(True)
                            Return ReturnObj
                        Case opt3
                            ' Val keeps only a leading number, so "50x" gives 50 and "abc" gives
                            ' 0. Cancel returns "", Val gives 0, tempstr becomes "0", TempX
                            ' becomes 0, and the range check below rejects it.
                            tempstr = Val(InputBox("Give width of map in hexes (10-200)", "Advanced Tactics", "20"))
                            If Trim(tempstr) <> "" Then
                                TempX = tempstr
                            Else
                                TempX = 0
                            End If
                            tempstr = Val(InputBox("Give height of map in hexes (10-200)", "Advanced Tactics", "20"))
                            If Trim(tempstr) <> "" Then
                                TempY = tempstr
                            Else
                                TempY = 0
                            End If

                            ' Both sides must lie in 10..200 inclusive; 200 x 9 is rejected, while
                            ' 10 x 200 is accepted.
                            If TempX < 10 Or TempY < 10 Or TempX > 200 Or TempY > 200 Then
                                MsgBox("Cannot comply. Width and Height must be between 10 and 200", , "Advanced Tactics")
                            Else
                                ' The wait cursor stays up while the map and its minimap are
                                ' built.
                                game.FormRef.Cursor = Cursors.WaitCursor
                                NewScenario(game, TempX, TempY, False)
                                game.FormRef.Cursor = Cursors.Default
                                Call StopWave()
                                ReturnObj.AddCommand(3, 2)
                            End If
                        Case opt1
                            ' The dialog opens in the savedgames folder. An empty or missing path
                            ' is handled by the File.Exists check in the loader.
                            tempstr = game.HandyFunctionsObj.LoadSomething("Scenario file (*.pt2)|*.pt2|Master File (*.ptmaster)|*.ptmaster|Hidden File (*.pthidden)|*.pthidden", "Pick a scenario to load...", (game.AppPath & "savedgames\"), False)

                            LoadSavedGameFile(tempstr, ReturnObj)
                        Case opt4
                            ' Same filters as for saved games, but the dialog opens in the
                            ' scenarios folder.
                            tempstr = game.HandyFunctionsObj.LoadSomething("Scenario file (*.pt2)|*.pt2|Master File (*.ptmaster)|*.ptmaster|Hidden File (*.pthidden)|*.pthidden", "Pick a scenario to load...", (game.AppPath & "scenarios\"), False)
                            LoadScenarioFile(tempstr, ReturnObj)
                    End Select
                    ' A hit on any other part returns the object without setting its flag.
                    Return ReturnObj
                End If


            Next
            ReturnObj.SetFlag(False)
            Return ReturnObj
        Else
            ReturnObj.SetFlag(False)
            Return ReturnObj
        End If

    End Function

    ''' <summary>
    ''' Builds a new TempX x TempY map with the types of the generic master file, as Create Scenario
    ''' and Random Scenario need; with randomLT every hex gets a landscape type drawn at random.
    ''' </summary>
    Shared Sub NewScenario(ByVal game As GameClass, ByVal TempX As Int32, ByVal TempY As Int32, ByVal randomLT As Boolean)
        ' The old map data and edit state are replaced with fresh ones sized from the requested
        ' width and height.
        game.Data = New DataClass(TempX, TempY)
        game.EditObj = New EditClass(game.AppPath & "editobj.txt")
        game.Data.MasterFile = "generic.ptmaster"
        ' The master file is loaded before the random fill, so LandscapeTypeCounter counts the
        ' master's landscape types.
        game.HandyFunctionsObj.LoadMasterFile(game.Data.MasterFile, False)
        If randomLT Then
            ' Both loops run up to MapWidth and MapHeight inclusive.
            For x As Int32 = 0 To game.Data.MapWidth
                For y As Int32 = 0 To game.Data.MapHeight
                    ' The upper bound of Next is exclusive, so with LandscapeTypeCounter 5 each
                    ' hex gets a type from 0 to 5.
                    game.Data.HexObj(x, y).LandscapeType = DrawMod.RandyNumber.Next(0, game.Data.LandscapeTypeCounter + 1)
                    game.Data.HexObj(x, y).SpriteNr = 0
                Next
            Next
            game.HandyFunctionsObj.randomizeLT()
        End If
        ' Graphics are loaded only after the landscape types are set.
        game.Data.LoadGraphics()
        game.SelectX = 0
        game.SelectY = 0
        game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, False, False, True, False)
    End Sub

    ''' <summary>
    ''' Loads a saved game picked in the file dialog and queues the screen to go on to.
    ''' </summary>
    Sub LoadSavedGameFile(ByVal tempstr As String, ByVal ReturnObj As WindowReturnClass)
        ' An empty or cancelled path fails File.Exists and falls through to the message branch.
        If System.IO.File.Exists(tempstr) Then
            game.FormRef.Cursor = Cursors.WaitCursor
            game.EditObj = New EditClass(game.AppPath & "editobj.txt")
            game.SelectX = -1
            game.SelectY = -1
            ' Deserialize reads the file between Unzip and ZipFile calls on the same path.
            game.HandyFunctionsObj.Unzip(tempstr)
            game.Data = DataClass.deserialize(tempstr)
            game.HandyFunctionsObj.ZipFile(tempstr)
            ' The master file is reloaded only for a file at round 0 that names one. And evaluates
            ' both sides.
            If Len(game.Data.MasterFile) > 0 And game.Data.Round = 0 Then game.HandyFunctionsObj.LoadMasterFile(game.Data.MasterFile, False)
            ' These arrays need the loaded map's size, so they must come after deserialize. Their
            ' bounds are upper indices: a map with MapWidth 20 and MapHeight 20 gives 21 x 21
            ' cells.
            game.EditObj.TempValue = New Int32(game.Data.MapWidth, game.Data.MapHeight) {}
            game.EditObj.TempValue2 = New Int32(game.Data.MapWidth, game.Data.MapHeight) {}
            game.HandyFunctionsObj.SFCopyDataFrom()


            ' Round above 0 means a game in progress, so graphics, minimap and strategic map are
            ' built before leaving the menu.
            If game.Data.Round > 0 Then
                game.Data.LoadGraphics()
                game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, False, False, True, False)
                ' The strategic map is 265 px shorter than the screen; on a 1024 x 768 screen it
                ' is 1024 x 503.
                game.EditObj.StratMap = New Drawing.Bitmap(game.ScreenWidth, game.ScreenHeight - 265)
                game.EditObj.StratMap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
                game.CustomBitmapObj.MakeMiniMap(game.EditObj.StratMap, game.ScreenWidth, game.ScreenHeight - 265, False, True, False, False)
                Call StopWave()
                game.FormRef.Cursor = Cursors.Default
                ' The next screen depends on InTurn: outside a turn, command (3, 4) is queued and
                ' the edit phase is reset to -1; inside one, (3, 3).
                If game.Data.InTurn = False Then
                    ReturnObj.AddCommand(3, 4)
                    game.EditObj.Phase = -1

                Else
                    game.FormRef.Cursor = Cursors.Default
                    ReturnObj.AddCommand(3, 3)
                End If
            Else
                ' Only round-0 files are checked for a load password, and the comparison ignores
                ' case through LCase.
                If Len(game.Data.LoadPass) > 0 Then
                    game.FormRef.Cursor = Cursors.Default
                    tempstr = InputBox("This File is protected by a load password. Please give it in order to load it.", "Advanced Tactics", "")
                    If LCase(tempstr) = LCase(game.Data.LoadPass) Then
                        MsgBox("You are cleared.", , "Advanced Tactics")
                    Else
                        MsgBox("Wrong Password. You cannot Load this file", , "Advanced Tactics")
                        ' On a wrong password the loaded data is replaced by an empty 25 x 25 map,
                        ' a notice names it, and the method leaves without queuing a screen.
                        game.Data = New DataClass(25, 25)

                        Call RemoveSubPart(TempText)
                        TempText = AddSubPart(New TextPartClass(game.Data.Name & " is loaded instead.", New Font("Times New Roman", 16, FontStyle.Regular, GraphicsUnit.Pixel), 400, 20, True, -1, "", False, False), 0, 41, 400, 19, 0)
                        ReturnObj.SetFlag(True)
                        Exit Sub
                    End If
                End If

                ' After the check passes, or when there is no password, the graphics load, the
                ' notice is removed and command (3, 1) is queued.
                game.Data.LoadGraphics()
                game.FormRef.Cursor = Cursors.Default
                Call RemoveSubPart(TempText)
                ReturnObj.AddCommand(3, 1)
                ReturnObj.SetFlag(True)
            End If
        Else
            ' A path of length 0 or 1, as from a cancelled dialog, ends quietly without a message.
            If Len(tempstr) > 1 Then
                MsgBox("File could not be found or op. is cancelled.", , "Advanced Tactics")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads a scenario picked in the file dialog and queues the screen to go on to.
    ''' </summary>
    Sub LoadScenarioFile(ByVal tempstr As String, ByVal ReturnObj As WindowReturnClass)

        If System.IO.File.Exists(tempstr) Then
            game.FormRef.Cursor = Cursors.WaitCursor
            game.EditObj = New EditClass(game.AppPath & "editobj.txt")
            game.SelectX = -1
            game.SelectY = -1
            game.HandyFunctionsObj.Unzip(tempstr)
            game.Data = DataClass.deserialize(tempstr)
            game.HandyFunctionsObj.ZipFile(tempstr)
            If Len(game.Data.MasterFile) > 0 And game.Data.Round = 0 Then game.HandyFunctionsObj.LoadMasterFile(game.Data.MasterFile, False)
            ' Unlike the saved-game loader, SFCopyDataFrom runs before the map-sized arrays are
            ' made.
            game.HandyFunctionsObj.SFCopyDataFrom()
            game.EditObj.TempValue = New Int32(game.Data.MapWidth, game.Data.MapHeight) {}
            game.EditObj.TempValue2 = New Int32(game.Data.MapWidth, game.Data.MapHeight) {}

            ' Round above 0 builds graphics and the small minimap. No strategic map is built on
            ' this path.
            If game.Data.Round > 0 Then
                game.Data.LoadGraphics()
                game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, False, False, True, False)
                Call StopWave()
                game.FormRef.Cursor = Cursors.Default
                If game.Data.InTurn = False Then
                    ReturnObj.AddCommand(3, 4)
                    game.EditObj.Phase = -1

                Else
                    ReturnObj.AddCommand(3, 3)
                End If
            Else
                If Len(game.Data.LoadPass) > 0 Then
                    ' The password is asked for while the wait cursor is still set; it is reset
                    ' right after the answer.
                    tempstr = InputBox("This File is protected by a load password. Please give it in order to load it.", "Advanced Tactics", "")
                    game.FormRef.Cursor = Cursors.Default
                    If LCase(tempstr) = LCase(game.Data.LoadPass) Then
                        MsgBox("You are cleared.", , "Advanced Tactics")
                    Else
                        MsgBox("Wrong Password. You cannot Load this file", , "Advanced Tactics")
                        ' A wrong password leaves a blank 25 x 25 map in game.Data, and the menu
                        ' stays open.
                        game.Data = New DataClass(25, 25)

                        Call RemoveSubPart(TempText)
                        TempText = AddSubPart(New TextPartClass(game.Data.Name & " is loaded instead.", New Font("Times New Roman", 16, FontStyle.Regular, GraphicsUnit.Pixel), 400, 20, True, -1, "", False, False), 0, 41, 400, 19, 0)
                        ReturnObj.SetFlag(True)
                        Exit Sub
                    End If
                End If

                game.Data.LoadGraphics()
                game.FormRef.Cursor = Cursors.Default
                Call RemoveSubPart(TempText)
                ' Command (3, 1) is queued only once the password check passes or none is set.
                ReturnObj.AddCommand(3, 1)
                ReturnObj.SetFlag(True)
            End If
        Else
            If Len(tempstr) > 1 Then
                MsgBox("File could not be found or op. is cancelled.", , "Advanced Tactics")
            End If
        End If
    End Sub

End Class
