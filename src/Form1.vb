''' <summary>
''' Hosts one active screen object at a time and passes every mouse, keyboard and timer event to it,
''' sharing a single GameClass with each screen. Each screen handler returns a ScreenReturnClass: a
''' NewScreen value from 1 to 9 replaces the current screen, and a true flag asks for a full
''' repaint. Load must run first, because it sizes the form, stores DPI, builds the game, starts
''' sound and shows the first screen before it enables the timer. Each timer tick pulses an alpha
''' counter and sets an edge-scroll direction from the cursor, then lets the screen animate.
''' </summary>
Public Class Form1
    Dim Game As GameClass
    Dim Screeny As ScreenClass
    ''' <summary>
    ''' Set on a press of any button and cleared on mouse up; mouse-leave clears only the DrawMod
    ''' copy, not this field.
    ''' </summary>
    Public MouseClicked As Boolean 'state variable for drawmod - is true if mouse button is depressed
    ''' <summary>
    ''' Records the time of the most recent left-button press only.
    ''' </summary>
    Private MouseTime As Date  'variable for introscreen stuff - to skip using mouse
    Public FullScreen As Boolean

    ''' <summary>
    ''' Metric indices 32, 33 and 4 are passed here, and their results are subtracted when
    ''' FullScreen is False.
    ''' </summary>
    Public Declare Auto Function GetSystemMetrics Lib "user32" (ByVal nIndex As Integer) As Integer

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim RT As Graphics
        'code for ensuring full screen display
        Dim TheSize As Rectangle = SystemInformation.WorkingArea
        Me.Width = TheSize.Width
        Me.Height = TheSize.Height
        Me.Location = New Point(0, 0)
        ' Assigning Bounds overrides the working-area size set just above, so the form ends up
        ' covering the whole primary screen.
        Me.Bounds = System.Windows.Forms.Screen.PrimaryScreen.Bounds
        ' With FullScreen True, the drawable area equals the form size, and the cursor is read
        ' without metric offsets.
        FullScreen = True


        'gets screen datas so we can scale our images if necessary
        RT = System.Drawing.Graphics.FromHwnd(Me.Handle)
        ' DPI is stored before GameClass and the first screen are created, so the values already
        ' exist when their constructors run.
        DPIx = RT.DpiX
        DPIy = RT.DpiY

        Game = New GameClass
        Game.EditObj.ShownWelcome = False
        Game.FormRef = Me
        ' TGame points to this same GameClass instance, so code outside the form sees the same
        ' state.
        TGame = Game
        If FullScreen = False Then
            Game.ScreenHeight = Me.Height - (Form1.GetSystemMetrics(33) * 2 + Form1.GetSystemMetrics(4))
            Game.ScreenWidth = Me.Width - (Form1.GetSystemMetrics(32) * 2)
        Else
            Game.ScreenHeight = Me.Height
            Game.ScreenWidth = Me.Width
        End If
        ' Sound is set up before the first screen is built.
        SoundMod.InitSound(Me)
        Screeny = New FirstScreenClass(Game, Me)
        ' The first screen is painted at once at the origin instead of waiting for a paint event.
        DrawSimple(RT, Screeny.Paint, 0, 0)
        ' The timer starts only after Screeny exists, because Tick calls Screeny.HandleTimer
        ' without a Nothing check.
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Left empty so the background is not erased before OnPaint, which avoids flicker when the
    ''' screen image is drawn over it.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub
    ''' <summary>
    ''' Redraws only the invalidated clip rectangle, and skips drawing while Screeny is still
    ''' Nothing during startup.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Dim RT As Graphics
        If Not Screeny Is Nothing Then
            RT = System.Drawing.Graphics.FromHwnd(Me.Handle)
            DrawSimplePart(RT, Screeny.Paint, e.ClipRectangle)
            RT.Dispose()
        End If
        RT = Nothing
    End Sub

    ''' <summary>
    ''' A left press passes button 1 and also stamps MouseTime; any other button passes 2.
    ''' </summary>
    Private Sub Form1_Mousedown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        Dim RT As Graphics
        Dim Button As Integer
        'sets states when button pressed
        If e.Button = MouseButtons.Left Then
            Button = 1
            MouseTime = Now
            MouseClicked = True
            DrawMod.MouseClicked = True
        Else
            Button = 2
            MouseClicked = True
            DrawMod.MouseClicked = True
        End If
        Dim RetVar As ScreenReturnClass = Screeny.HandleMouseClick(e.X, e.Y, Button)
        ' The old screen is disposed before its replacement is built. For example, NewScreen = 3
        ' disposes the current screen, creates PlayScreenClass and repaints the whole form.
        If RetVar.NewScreen > 0 Then
            Screeny.Dispose()
            If RetVar.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If RetVar.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If RetVar.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If RetVar.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game)
            If RetVar.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If RetVar.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If RetVar.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If RetVar.NewScreen = 8 Then Screeny = New SFScreenClass(Game)
            If RetVar.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            RT = System.Drawing.Graphics.FromHwnd(Me.Handle)
            DrawSimple(RT, Screeny.Paint, 0, 0)
            ' Clearing flag stops the check below from painting the new screen a second time.
            RetVar.flag = False
        End If
        If RetVar.flag = True Then 'then screen didn't change but content did
            RT = System.Drawing.Graphics.FromHwnd(Me.Handle)
            DrawSimple(RT, Screeny.Paint, 0, 0)
        End If
        ' A garbage collection is forced after each click, following the screen swap or redraw.
        GC.Collect()
    End Sub

    Private Sub Form1_Mouseup(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        Dim RT As Graphics
        'sets states
        MouseClicked = False
        DrawMod.MouseClicked = False
        Dim Button As Integer
        ' Button is never assigned in this handler, so HandleMouseUp always receives 0.
        Dim RetVar As ScreenReturnClass = Screeny.HandleMouseUp(e.X, e.Y, Button)
        If RetVar.NewScreen > 0 Then
            Screeny.Dispose()
            If RetVar.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If RetVar.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If RetVar.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If RetVar.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game)
            If RetVar.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If RetVar.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If RetVar.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If RetVar.NewScreen = 8 Then Screeny = New SFScreenClass(Game)
            If RetVar.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            RT = System.Drawing.Graphics.FromHwnd(Me.Handle)
            DrawSimple(RT, Screeny.Paint, 0, 0)
            RetVar.flag = False
        End If
        If RetVar.flag = True Then 'then screen didn't change but content did
            RT = System.Drawing.Graphics.FromHwnd(Me.Handle)
            DrawSimple(RT, Screeny.Paint, 0, 0)
        End If
        GC.Collect()
    End Sub

    Private Sub Form1_mouseleave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        ' Only the DrawMod copy is cleared; Form1.MouseClicked stays True until the next mouse up.
        DrawMod.MouseClicked = False
    End Sub


    Private Sub Form1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        Dim RT As Graphics
        ' Hover coordinates are reset to -1 before each move, so they stay -1 unless
        ' HandleMouseMove sets them for something under the cursor.
        Game.EditObj.MouseOverX = -1
        Game.EditObj.MouseOverY = -1
        Dim tempreturn As ScreenReturnClass = Screeny.HandleMouseMove(e.X, e.Y)
        If tempreturn.flag = True Then
            RT = System.Drawing.Graphics.FromHwnd(Me.Handle)
            DrawSimple(RT, Screeny.Paint, 0, 0)
            RT.Dispose()
        End If
    End Sub

    Private Sub Form1_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim RT As Graphics
        ' The key code goes to the screen, and the result is handled with the same screen-switch
        ' and repaint logic as mouse clicks.
        Dim RetVar As ScreenReturnClass = Screeny.HandleKeyPress(Val(e.KeyValue))
        If RetVar.NewScreen > 0 Then
            Screeny.Dispose()
            If RetVar.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If RetVar.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If RetVar.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If RetVar.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game)
            If RetVar.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If RetVar.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If RetVar.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If RetVar.NewScreen = 8 Then Screeny = New SFScreenClass(Game)
            If RetVar.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            RT = System.Drawing.Graphics.FromHwnd(Me.Handle)
            DrawSimple(RT, Screeny.Paint, 0, 0)
            RetVar.flag = False
        End If
        If RetVar.flag = True Then 'then screen didn't change but content did
            RT = System.Drawing.Graphics.FromHwnd(Me.Handle)
            DrawSimple(RT, Screeny.Paint, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Lets game code make the current screen rebuild its content, then repaints the full form.
    ''' </summary>
    Public Sub DoRefresh()
        'called if game wants to be able to force a redraw
        Screeny.DoRefresh()
        Dim RT As Graphics = System.Drawing.Graphics.FromHwnd(Me.Handle)
        DrawSimple(RT, Screeny.Paint(), 0, 0)
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        GC.Collect()
        'need to raise the flags here in order to time the animation stuff
        'just like a real timer
        If Game.EditObj.CounterAlpha2 < 1 Then
            ' When rising, any value below 128 is first lifted to 127, so a starting value of 0
            ' becomes 159 on the first tick.
            If Game.EditObj.CounterAlpha < 128 Then Game.EditObj.CounterAlpha = 127
            Game.EditObj.CounterAlpha += 32
            If Game.EditObj.CounterAlpha > 255 Then
                Game.EditObj.CounterAlpha = 255
                Game.EditObj.CounterAlpha2 = 1
            End If
        Else
            Game.EditObj.CounterAlpha -= 32
            If Game.EditObj.CounterAlpha < 128 Then
                Game.EditObj.CounterAlpha = 127
                Game.EditObj.CounterAlpha2 = 0
            End If
        End If
        'first checks to see if mouse is at edge of scrolling screen and sets a scrolling variable accordingly
        Dim MouseX As Integer
        Dim MouseY As Integer
        If Me.FullScreen = True Then
            MouseX = Me.PointToScreen(Cursor.Position).X
            MouseY = Me.PointToScreen(Cursor.Position).Y
        Else
            ' In windowed mode, metric offsets are taken off and 2 is added before the edge tests.
            MouseX = Me.PointToScreen(Cursor.Position).X - (Form1.GetSystemMetrics(32) * 1) + 2
            MouseY = Me.PointToScreen(Cursor.Position).Y - (Form1.GetSystemMetrics(33) * 1 + Form1.GetSystemMetrics(4)) + 2
        End If
        If Me.FullScreen = True Then
            ' Directions are 0 none, 1 top, 2 right, 3 bottom and 4 left. Later tests overwrite
            ' earlier ones, so at corner (0, 0) the result is 4, and at the top-right corner it is
            ' 1.
            Game.EditObj.ScrollDir = 0
            If MouseX >= Game.ScreenWidth - 1 Then Game.EditObj.ScrollDir = 2
            If MouseY >= Game.ScreenHeight - 1 Then Game.EditObj.ScrollDir = 3
            If MouseY <= 1 Then Game.EditObj.ScrollDir = 1
            If MouseX <= 1 Then Game.EditObj.ScrollDir = 4
        Else
            Game.EditObj.ScrollDir = 0
            ' In windowed mode, the right and bottom edges come from the primary screen bounds
            ' instead of ScreenWidth and ScreenHeight.
            If MouseX >= System.Windows.Forms.Screen.PrimaryScreen.Bounds.Right Then Game.EditObj.ScrollDir = 2
            If MouseY >= System.Windows.Forms.Screen.PrimaryScreen.Bounds.Bottom Then Game.EditObj.ScrollDir = 3
            If MouseY <= 1 Then Game.EditObj.ScrollDir = 1
            If MouseX <= 1 Then Game.EditObj.ScrollDir = 4
        End If

        Dim RT As Graphics
        ' Tick uses the same 1 to 9 screen mapping as the input handlers, and here each Graphics
        ' object is disposed after drawing.
        Dim RetVar As ScreenReturnClass = Screeny.HandleTimer()
        If RetVar.NewScreen > 0 Then
            Screeny.Dispose()
            If RetVar.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If RetVar.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If RetVar.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If RetVar.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game)
            If RetVar.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If RetVar.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If RetVar.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If RetVar.NewScreen = 8 Then Screeny = New SFScreenClass(Game)
            If RetVar.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            RT = System.Drawing.Graphics.FromHwnd(Me.Handle)
            DrawSimple(RT, Screeny.Paint(), 0, 0)
            RT.Dispose()
            RetVar.flag = False
        End If
        If RetVar.flag = True Then 'then screen didn't change but content did
            RT = System.Drawing.Graphics.FromHwnd(Me.Handle)
            DrawSimple(RT, Screeny.Paint, 0, 0)
            RT.Dispose()
        End If
    End Sub


End Class
