''' <summary>
''' Shows a two-stage intro credits screen and leaves it on user input. The constructor may play the
''' intro sound and then draws the first frame. After that, each timer tick increments subphase and
''' calls DoStuff, which repaints the window's own bitmap from scratch for the current phase and
''' subphase. Stage 0 fades in one splash image and reveals credit rows one tick at a time,
''' alternating between two pages. Stage 1 does the same with another splash image and a single
''' page. The first key press or mouse click moves from stage 0 to stage 1, and the next one marks
''' the welcome as shown and returns two commands.
''' </summary>
Public Class WelcomeWindowClass
    Inherits WindowClass

    Private BStartGameID As Integer
    Private BLoadGameID As Integer
    Private BSaveGameID As Integer
    Private BRandomID As Integer
    Private BEditorID As Integer

    Private TempText As Integer
    Private TempText2 As Integer
    Private txt1, txt2, txt3 As Integer
    Private opt1, opt2, opt3, opt4 As Integer
    Private txt4 As Integer
    Private cancelID As Integer

    Private RegimeListObj As ListClass
    Private RegimeListId As Integer

    Private tempBlink As Single = 0
    Private detailnr As Integer = -1

    'New stuff for stepping through credit rolls
    Private phase As Integer
    ''' <summary>
    ''' subphase counts timer ticks since the current phase began and goes back to 0 on each phase
    ''' change. DoStuff derives both the splash fade and the visible credit rows from it, while
    ''' phase (only 0 or 1 in this class) picks which credit set is drawn.
    ''' </summary>
    Private subphase As Integer = 0

    '   The Constructor to create the Window
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
        phase = 0

        ' The sound is started once, at construction, and only when the edit object's intro sound
        ' setting is on.
        If game.EditObj.IntroSoundOn Then
            SoundMod.PlayAWave(game.AppPath & "sound/intro.wav", game.EditObj)
        End If

        ' Draws the first frame immediately. At subphase 0 the splash alpha is 0, the headline
        ' needs a tick above 7 and rows need 16, so the first frame is effectively blank.
        DoStuff()
    End Sub

    ''' <summary>
    ''' Repaints the whole frame onto the inherited bitmap from phase and subphase alone. It keeps
    ''' no state of its own, so callers change phase or subphase first and then call this.
    ''' </summary>
    Sub DoStuff()
        Dim gv As Graphics
        gv = Graphics.FromImage(MyBase.OwnBitmap)
        gv.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        gv.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        gv.TextContrast = 1

        Dim mySize As New SizeF

        Dim imgux As Bitmap
        Dim myAlpha As Single
        Dim temp As Integer

        If phase = 0 Then
            'Publisher credits
            gv.Clear(Color.Transparent)
            ' Fade-in ramp: alpha stays 0 for ticks 0 to 5, rises linearly over ticks 6 to 25
            ' (tick 15 gives (15 - 5) / 20 = 0.5, tick 25 gives 1) and holds at 1 afterward.
            myAlpha = 0
            If subphase <= 25 And subphase > 5 Then
                myAlpha = (subphase - 5) / 20
            ElseIf subphase > 25 Then
                myAlpha = 1
            End If
            imgux = BitmapStore.GetBitmap(game.MGSPLASH)
            ' The bitmap was cleared just before this, so the splash is redrawn on every frame
            ' with the current alpha rather than layered over the previous one.
            DrawMod.ExpDraw(gv, imgux, 326, 98, 0, 0, 0, myAlpha)

            ' The headline appears from tick 8, while the splash is still fading in.
            If subphase > 7 Then
                DrawMod.DrawTextCenter(gv, "Bluefield Publishing presents", New Font("Arial Black", 22, FontStyle.Regular, GraphicsUnit.Pixel), 512, 500)
            End If

            ' The credits alternate between two pages every 50 ticks. Ticks 0 to 49, 100 to 149
            ' and so on show the first page, ticks 50 to 99, 150 to 199 and so on show the second,
            ' for as long as ticks keep coming.
            If (subphase Mod 100) < 50 Then
                temp = subphase
                ' temp is the row-reveal counter. On the first pass it is just subphase, so rows
                ' appear at ticks 16 to 20 alongside the fade. On later passes it restarts at 16
                ' whenever the page returns, so a row shows on every tick from the page start:
                ' tick 100 gives 100 - 50 * 2 + 16 = 16 (first row) and tick 104 gives 20 (all
                ' five rows).
                If subphase > 50 Then
                    temp = subphase - Int(50 * Int(subphase / 50)) + 16
                End If

                ' Each threshold from 16 to 20 adds one row of three label and name pairs at x
                ' 250, 512 and 750, each row 35 pixels below the last with the name 15 pixels
                ' under its label. Rows accumulate, so at temp 18 the first three rows are
                ' visible.
                If temp >= 16 Then
                    DrawMod.DrawTextCenter(gv, "Executive Producer:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 250, 550)
                    DrawMod.DrawTextCenter(gv, "Alan Porter", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 250, 565)

                    DrawMod.DrawTextCenter(gv, "Associate Producer:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 512, 550)
                    DrawMod.DrawTextCenter(gv, "Brian Sawyer", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 512, 565)

                    DrawMod.DrawTextCenter(gv, "Graphics:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 750, 550)
                    DrawMod.DrawTextCenter(gv, "Carl Dunmore", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 750, 565)
                End If

                If temp >= 17 Then
                    DrawMod.DrawTextCenter(gv, "Box and Logo Design:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 250, 585)
                    DrawMod.DrawTextCenter(gv, "Carl Dunmore, Dennis Hollow", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 250, 600)

                    DrawMod.DrawTextCenter(gv, "Manual Editing and Content:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 512, 585)
                    DrawMod.DrawTextCenter(gv, "Edgar Pinewood", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 512, 600)

                    DrawMod.DrawTextCenter(gv, "Manual Design and Layout:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 750, 585)
                    DrawMod.DrawTextCenter(gv, "Dennis Hollow", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 750, 600)
                End If

                If temp >= 18 Then
                    DrawMod.DrawTextCenter(gv, "Sound and Music:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 250, 620)
                    DrawMod.DrawTextCenter(gv, "Frank Tillman of Harbor Audio Works", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 250, 635)

                    DrawMod.DrawTextCenter(gv, "Public Relations & Marketing:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 512, 620)
                    DrawMod.DrawTextCenter(gv, "Gavin Lockhart", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 512, 635)

                    DrawMod.DrawTextCenter(gv, "Production Assistant:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 750, 620)
                    DrawMod.DrawTextCenter(gv, "Henry Oakes", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 750, 635)
                End If

                If temp >= 19 Then
                    DrawMod.DrawTextCenter(gv, "Administration:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 250, 655)
                    DrawMod.DrawTextCenter(gv, "Irene Balfour", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 250, 670)

                    DrawMod.DrawTextCenter(gv, "Distributor Sales Manager:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 512, 655)
                    DrawMod.DrawTextCenter(gv, "Jack Marlowe", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 512, 670)

                    DrawMod.DrawTextCenter(gv, "Business Development Manager:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 750, 655)
                    DrawMod.DrawTextCenter(gv, "Kurt Sawyer, Leon Balfour", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 750, 670)
                End If

                If temp >= 20 Then
                    DrawMod.DrawTextCenter(gv, "Serious Games Project Manager:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 250, 690)
                    DrawMod.DrawTextCenter(gv, "Martin Greaves, Alan Porter", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 250, 705)

                    DrawMod.DrawTextCenter(gv, "Web-Database Design & Development:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 512, 690)
                    DrawMod.DrawTextCenter(gv, "Nathan Cole", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 512, 705)

                    DrawMod.DrawTextCenter(gv, "Network and System Administrator:", New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel), 750, 690)
                    DrawMod.DrawTextCenter(gv, "Oscar Trent", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 750, 705)
                End If
                Else
                ' The second page uses the same counter, restarting at 16. Tick 50 gives 50 - 50 +
                ' 16 = 16, so its first row appears as soon as the page switches, and the fifth
                ' row appears at tick 54.
                temp = subphase - Int(50 * Int(subphase / 50)) + 16

                ' Rows on the second page are single pairs centered at x 512, except the third
                ' row, which splits into two pairs at x 340 and 680.
                If temp >= 16 Then
                    DrawMod.DrawTextCenter(gv, "Customer Support Staff", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 512, 550)
                    DrawMod.DrawTextCenter(gv, "Peter Porter, Nathan Cole, Quentin Hale", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 512, 565)
                End If

                If temp >= 17 Then
                    DrawMod.DrawTextCenter(gv, "Forum Administration:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 512, 585)
                    DrawMod.DrawTextCenter(gv, "Quentin Hale, Dennis Hollow, Brian Sawyer, Alan Porter, Roger Ashby", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 512, 600)
                End If

                If temp >= 18 Then
                    DrawMod.DrawTextCenter(gv, "Network & PC Support:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 340, 620)
                    DrawMod.DrawTextCenter(gv, "Simon Garrick", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 340, 635)

                    DrawMod.DrawTextCenter(gv, "Quality Assurance Lead:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 680, 620)
                    DrawMod.DrawTextCenter(gv, "Brian Sawyer", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 680, 635)
                End If

                If temp >= 19 Then
                    DrawMod.DrawTextCenter(gv, "Very Special Thanks:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 512, 655)
                    DrawMod.DrawTextCenter(gv, "Tony Whitfield, Ursula Keane, Vera Lindqvist, Wanda Moss, Xavier Boyle, Yusuf Porter, Zoe Porter", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 512, 670)
                End If

                If temp >= 20 Then
                    DrawMod.DrawTextCenter(gv, "Junior Crew:", New Font("Arial", 16, FontStyle.Bold, GraphicsUnit.Pixel), 512, 690)
                    DrawMod.DrawTextCenter(gv, "Adam Sawyer, Ben Ashby, Clara Ashby, Dylan Porter, Evan Porter, Felix Porter, Gary Balfour, Hugo Balfour, Ian Pinewood, Julia Pinewood, Karen Cole and Liam Fenwick", New Font("Arial", 11, FontStyle.Regular, GraphicsUnit.Pixel), 512, 705)
                End If
            End If
        ElseIf phase = 1 Then
            'Developer credits
            gv.Clear(Color.Transparent)
            ' This is the same ramp as the first phase. subphase was reset to 0 on the phase
            ' change, so the second splash image fades in from transparent again.
            myAlpha = 0
            If subphase <= 25 And subphase > 5 Then
                myAlpha = (subphase - 5) / 20
            ElseIf subphase > 25 Then
                myAlpha = 1
            End If
            imgux = BitmapStore.GetBitmap(game.VRSPLASH)
            DrawMod.ExpDraw(gv, imgux, 326, 98, 0, 0, 0, myAlpha)

            If subphase > 7 Then
                DrawMod.DrawTextCenter(gv, "a Redstone Interactive game", New Font("Arial Black", 22, FontStyle.Regular, GraphicsUnit.Pixel), 512, 500)
            End If

            ' The developer credits have one page and no cycling. Rows appear at ticks 16 to 20,
            ' centered at x 512 with the same 35-pixel spacing, and then stay on screen.
            If subphase >= 16 Then
                DrawMod.DrawTextCenter(gv, "Game Design:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 512, 550)
                DrawMod.DrawTextCenter(gv, "Walter Kessing", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 512, 565)
            End If

            If subphase >= 17 Then
                DrawMod.DrawTextCenter(gv, "Programming:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 512, 585)
                DrawMod.DrawTextCenter(gv, "Walter Kessing", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 512, 600)
            End If

            If subphase >= 18 Then
                DrawMod.DrawTextCenter(gv, "Scenario Design:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 512, 620)
                DrawMod.DrawTextCenter(gv, "Walter Kessing, Otto Lange", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 512, 635)
            End If

            If subphase >= 19 Then
                DrawMod.DrawTextCenter(gv, "Primary Testers:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 512, 655)
                DrawMod.DrawTextCenter(gv, "Pieter Vos, Otto Lange", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 512, 670)
            End If

            If subphase >= 20 Then
                DrawMod.DrawTextCenter(gv, "All Testers:", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 512, 690)
                DrawMod.DrawTextCenter(gv, "Rob Jansen, Tim Hollis, Mark Dalton, Neil Harper, Owen Sinclair, Paul Rivers, Rita Monroe, Sam Pritchard, Tess Langley", New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 512, 705)
            End If


        End If


        ' Only the Graphics object is disposed; the finished frame remains in the window's own
        ' bitmap.
        gv.Dispose()
    End Sub

    'Timer proc
    Public Overrides Function handleTimer() As WindowReturnClass
        ' Each tick advances the animation by one step and redraws. phase never goes above 1 here,
        ' so the test always passes and subphase keeps growing while ticks arrive, which keeps the
        ' first stage cycling its two pages.
        Dim ret As New WindowReturnClass()


        If phase < 2 Then
            subphase += 1
            DoStuff()
            ret.SetFlag(True)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Any key acts the same, whatever nr is. In the first stage it skips to the developer credits,
    ''' and in the second it leaves the screen. Getting past the intro therefore always takes two
    ''' presses.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass()

        If phase < 1 Then
            phase += 1
            ' Resetting subphase restarts the fade and the row reveal. Without it, a subphase
            ' above 25 would show the second splash at full alpha with every row at once.
            subphase = 0
            DoStuff()
            ret.SetFlag(True)
            Return ret
        End If

        ' The flag is stored on game.EditObj rather than in this window, so other code holding the
        ' game can read it.
        game.EditObj.ShownWelcome = True

        'Start game
        ret.AddCommand(1, 54)
        ret.AddCommand(2, 55)
        ret.SetFlag(True)
        Return ret


    End Function


    ''' <summary>
    ''' Mirrors HandleKeyPress: the position and button are ignored, so any click advances in the
    ''' same two steps. Keep both handlers in step when changing either one.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass()

        If phase < 1 Then
            phase += 1
            subphase = 0
            DoStuff()
            ret.SetFlag(True)
            Return ret
        End If

        ' This is set here exactly as in the key handler, so a click exit and a key exit leave the
        ' same state.
        game.EditObj.ShownWelcome = True

        'Start game
        ret.AddCommand(1, 54)
        ret.AddCommand(2, 55)
        ret.SetFlag(True)

        Return ret
    End Function

End Class
