''' <summary>
''' Hosts a set of windows on one full-screen surface. Each window's bounds, dirty flag and ID sit
''' at the same index in parallel arrays. WindowCounter is the highest used index, and -1 means no
''' windows. Windows are painted in index order onto OwnBitmap, and input is routed to the window
''' under the pointer.
''' </summary>
Public Class ScreenClass
    ''' <summary>
    ''' The WindowList, WindowX/Y/W/H, WindowFlag and WindowID arrays are always resized together by
    ''' AddWindow and RemoveWindow. Index i in one refers to the same window in all of them.
    ''' </summary>
    Protected WindowList() As WindowClass
    Protected WindowX() As Integer
    Protected WindowY() As Integer
    Protected WindowW() As Integer
    Protected WindowH() As Integer
    Protected WindowFlag() As Boolean
    Protected WindowCounter As Integer
    ''' <summary>
    ''' The ID counter only ever increases, so IDs start at 1 and are never reused after a removal.
    ''' That lets LastOverlayWindow use 0 to mean "no window".
    ''' </summary>
    Protected WindowIDCounter As Integer
    Protected WindowID() As Integer
    ''' <summary>
    ''' OwnBitmap is the composited frame that Paint returns. OwnBackground stays untouched and is
    ''' copied back to erase areas before windows are redrawn.
    ''' </summary>
    Protected OwnBitmap As System.Drawing.Bitmap
    Public OwnBackground As System.Drawing.Bitmap
    ''' <summary>
    ''' Holds the ID, not the index, of the window that last reported an overlay during mouse move,
    ''' or 0 for none.
    ''' </summary>
    Protected LastOverlayWindow As Integer
    Public Game As GameClass
    Protected FormRef As System.Windows.Forms.Form
    ''' <summary>
    ''' Hover states for the minimise and quit boxes. HandleMouseMove sets them and Paint reads them
    ''' to choose the highlighted sprite.
    ''' </summary>
    Protected doMinimize As Boolean
    Protected doQuit As Boolean
    Public Sub Dispose()
        Dim i As Integer
        ' With no windows, WindowCounter is -1 and this loop does not run.
        For i = 0 To WindowCounter
            WindowList(i).Dispose()
        Next
        OwnBitmap.Dispose()
        OwnBitmap = Nothing
        OwnBackground.Dispose()
        OwnBackground = Nothing
    End Sub
    ''' <summary>
    ''' A backgroundsprite of -1 draws a paper sheet, -2 clears the surface with a fixed colour, and
    ''' any other value is a BitmapStore index scaled to the whole screen.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, Optional ByVal backgroundsprite As Integer = -1, Optional ByVal tFormRef As System.Windows.Forms.Form = Nothing)
        Game = tGame
        FormRef = tFormRef

        OwnBackground = New System.Drawing.Bitmap(Game.ScreenWidth, Game.ScreenHeight, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        OwnBackground.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(OwnBackground)
        If backgroundsprite = -1 Then
            DrawMod.DrawPaperSheet(g, 0, 0, Game.ScreenWidth, Game.ScreenHeight, 4)
        ElseIf backgroundsprite = -2 Then
            DrawMod.Clear(g, 0, 0, 0, 255)
        Else
            DrawMod.DrawScaled(g, BitmapStore.GetBitmap(backgroundsprite), 0, 0, Game.ScreenWidth, Game.ScreenHeight)
        End If
        g.Dispose()

        ' The working frame starts as an exact copy of the background, so the first Paint only has
        ' to draw windows over it.
        OwnBitmap = New System.Drawing.Bitmap(Game.ScreenWidth, Game.ScreenHeight, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g = System.Drawing.Graphics.FromImage(OwnBitmap)
        DrawMod.DrawSimple(g, OwnBackground, 0, 0)
        g.Dispose()

        ' An empty window list is marked by -1. Every loop in the class relies on this so that "0
        ' To WindowCounter" does nothing when empty.
        WindowCounter = -1
        WindowIDCounter = 0
    End Sub
    ''' <summary>
    ''' Maps a window ID returned by AddWindow to its current array index. The index can shift when
    ''' an earlier window is removed, but the ID does not.
    ''' </summary>
    Public Function GetNr(ByVal id As Integer) As Integer
        Dim i As Integer
        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                If WindowID(i) = id Then
                    Return i
                End If
            Next
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Marks every window dirty and asks each one to rebuild its content, so the next Paint redraws
    ''' them all.
    ''' </summary>
    Public Sub DoRefresh()
        Dim i As Integer
        If WindowCounter < 0 Then
            MsgBox("Windowcounter<0", MsgBoxStyle.OkOnly, "Error")
            Exit Sub
        End If

        For i = 0 To WindowCounter
            WindowFlag(i) = True
            WindowList(i).DoRefresh()
        Next i
    End Sub
    ''' <summary>
    ''' Like DoRefresh but only sets the dirty flags, without asking the windows to rebuild.
    ''' </summary>
    Public Sub FlagAll()
        Dim i As Integer
        If WindowCounter < 0 Then
            MsgBox("Windowcounter<0", MsgBoxStyle.OkOnly, "Error")
        Else
            For i = 0 To WindowCounter
                WindowFlag(i) = True
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Incremental redraw: only windows flagged dirty are erased to background and redrawn, then
    ''' their flags are cleared. The same OwnBitmap instance is returned on every call.
    ''' </summary>
    Public Function Paint() As System.Drawing.Bitmap
        Dim i As Integer
        Dim texttodraw As String
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(OwnBitmap)
        For i = 0 To WindowCounter
            If WindowFlag(i) Then
                ' Restoring the background first matters for windows whose bitmap has transparent
                ' parts, which would otherwise show their previous frame.
                DrawMod.DrawSimplePart(g, OwnBackground, New Rectangle(WindowX(i), WindowY(i), WindowW(i), WindowH(i)))
                DrawMod.DrawSimple(g, WindowList(i).Paint, WindowX(i), WindowY(i))
                WindowFlag(i) = False
            End If
        Next
        ' Only on the screen class with this exact full type name, two solid blocks are drawn
        ' under the system buttons before the button sprites.
        If Me.GetType().FullName = "WindowsApplication1.PlayScreenClass" Then
            DrawMod.DrawBlock(g, Game.ScreenWidth - 52, 1, 25, 25, 0, 0, 0, 255)
            DrawMod.DrawBlock(g, Game.ScreenWidth - 28, 1, 25, 25, 0, 0, 0, 255)
        End If
        texttodraw = Me.GetType().FullName
        ' The minimise and quit sprites are drawn on every Paint, dirty or not. They sit at
        ' ScreenWidth-52 and ScreenWidth-28, for example x 972 and 996 on a 1024-wide screen.
        If doMinimize Then
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Game.SYSTEM1B), Game.ScreenWidth - 52, 1)
        Else
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Game.SYSTEM1), Game.ScreenWidth - 52, 1)
        End If
        If doQuit Then
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Game.SYSTEM2B), Game.ScreenWidth - 28, 1)
        Else
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Game.SYSTEM2), Game.ScreenWidth - 28, 1)
        End If
        g.Dispose()
        g = Nothing
        Return OwnBitmap
    End Function
    ''' <summary>
    ''' Clears the overlay of the window with this ID, flags it for redraw and resets
    ''' LastOverlayWindow to 0 so no window counts as overlaying.
    ''' </summary>
    Public Sub ClearOverlaySpecificWindow(ByVal id As Integer)
        Dim i As Integer
        For i = 0 To WindowCounter
            If WindowID(i) = id Then
                WindowList(i).clearoverlay()
                WindowFlag(i) = True
                LastOverlayWindow = 0
            End If
        Next
    End Sub
    ''' <summary>
    ''' Appends the window at the end of the list, which makes it the last one drawn by Paint.
    ''' Returns its new ID, not its index.
    ''' </summary>
    Public Function AddWindow(ByVal tmpWindow As WindowClass, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Integer
        WindowCounter += 1
        WindowIDCounter += 1
        ReDim Preserve WindowList(WindowCounter)
        ReDim Preserve WindowFlag(WindowCounter)
        ReDim Preserve WindowX(WindowCounter)
        ReDim Preserve WindowY(WindowCounter)
        ReDim Preserve WindowW(WindowCounter)
        ReDim Preserve WindowH(WindowCounter)
        ReDim Preserve WindowID(WindowCounter)
        WindowList(WindowCounter) = tmpWindow
        ' The window receives the form, the shared background bitmap and its own screen rectangle,
        ' so it can draw relative to where it sits.
        WindowList(WindowCounter).formref = FormRef
        WindowFlag(WindowCounter) = True
        WindowX(WindowCounter) = x
        WindowY(WindowCounter) = y
        WindowW(WindowCounter) = w
        WindowH(WindowCounter) = h
        WindowID(WindowCounter) = WindowIDCounter
        WindowList(WindowCounter).screenbackref = OwnBackground
        WindowList(WindowCounter).screenx = x
        WindowList(WindowCounter).screeny = y
        WindowList(WindowCounter).screenw = w
        WindowList(WindowCounter).screenh = h

        Return WindowIDCounter
    End Function
    Public Sub RemoveWindow(ByVal id As Integer)
        Dim i As Integer
        Dim idOK As Integer = -1
        For i = 0 To WindowCounter
            If WindowID(i) = id Then
                idOK = i
                Exit For
            End If
        Next i
        ' An unknown ID shows a message and then End terminates the whole application.
        If idOK = -1 Then
            MsgBox("Error. WindowID not found in RemoveWindow", MsgBoxStyle.OkOnly, "Error") : End
        End If
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        ' Erases the window's area on the working frame back to background before the window is
        ' gone.
        DrawMod.DrawSimplePart(g, OwnBackground, New Rectangle(WindowX(idOK), WindowY(idOK), WindowW(idOK), WindowH(idOK)))
        g.Dispose()
        WindowList(idOK).dispose()
        ' A removed window must not stay recorded as the overlay owner, or the next mouse move
        ' would try to clear an ID that no longer exists.
        If LastOverlayWindow = id Then LastOverlayWindow = 0
        If idOK < WindowCounter Then
            ' Shifts later entries down by one to keep the arrays contiguous. For example,
            ' removing index 1 of 0..3 moves 2 to 1 and 3 to 2, and their IDs do not change.
            For i = idOK To WindowCounter - 1
                WindowList(i) = WindowList(i + 1)
                WindowFlag(i) = WindowFlag(i + 1)
                WindowX(i) = WindowX(i + 1)
                WindowY(i) = WindowY(i + 1)
                WindowW(i) = WindowW(i + 1)
                WindowH(i) = WindowH(i + 1)
                WindowID(i) = WindowID(i + 1)
            Next
        End If
        WindowCounter -= 1
        ' When the last window is removed, the arrays are resized to upper bound -1, which leaves
        ' them empty.
        ReDim Preserve WindowList(WindowCounter)
        ReDim Preserve WindowFlag(WindowCounter)
        ReDim Preserve WindowX(WindowCounter)
        ReDim Preserve WindowY(WindowCounter)
        ReDim Preserve WindowW(WindowCounter)
        ReDim Preserve WindowH(WindowCounter)
        ReDim Preserve WindowID(WindowCounter)
    End Sub
    ''' <summary>
    ''' The minimise and quit boxes that Paint draws, then the first window under the point takes
    ''' the click and DoCommands acts on what it returns.
    ''' </summary>
    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim tmp As New ScreenReturnClass
        ' The hit tests use strict bounds. On a 1024-wide screen the minimise box covers x 973 to
        ' 995 and the quit box x 997 to 1019, both with y under 25.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 AndAlso y < 25 Then
            ' A minimise click does not return, so the same click still goes on to test the
            ' windows below.
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 AndAlso y < 25 Then
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' Confirming quit replaces the game data and edit state with fresh objects and
                ' asks for screen 1. Declining falls through to the window test.
                Game.Data = New DataClass(25, 25)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                tmp.NewScreen = 1
                Return tmp
            End If
        End If
        For i = 0 To WindowCounter
            ' Borders are excluded by the strict comparisons. When windows overlap, the lowest
            ' index is tested first and takes the click.
            If x > WindowX(i) And x < WindowX(i) + WindowW(i) AndAlso y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                ' Coordinates are passed relative to the window's top-left corner.
                Dim tw As WindowReturnClass = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                WindowFlag(i) = tw.Flag
                tmp.flag = tw.Flag
                Return DoCommands(tw, tmp)
            End If
        Next
        Return tmp
    End Function
    ''' <summary>
    ''' Acts on the commands a window returned: type 3 switches screen and ends the list. Screens
    ''' that host windows by slot add the other types.
    ''' </summary>
    Protected Overridable Function DoCommands(ByVal r As WindowReturnClass, ByVal tmp As ScreenReturnClass) As ScreenReturnClass
        Dim j As Integer
        ' The loop is skipped when Counter is -1. The first type-3 command wins and any commands
        ' after it are ignored.
        For j = 0 To r.Counter
            If r.CommandType(j) = 3 Then
                tmp.NewScreen = r.CommandData(j)
                Return tmp
            End If
        Next
        Return tmp
    End Function
    Public Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim tmp As ScreenReturnClass = New ScreenReturnClass
        ' Only the window under the pointer receives the release. A release outside every window
        ' reports no redraw.
        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                If x > WindowX(i) And x < WindowX(i) + WindowW(i) AndAlso y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                    Dim tw As WindowReturnClass
                    tw = WindowList(i).HandleMouseUp(x - WindowX(i), y - WindowY(i), b)
                    WindowFlag(i) = tw.Flag
                    tmp.flag = tw.flag
                    Return tmp
                End If
            Next i
            'not contained in window!
            tmp.flag = False
            Return tmp
        Else
            Return tmp
        End If
    End Function
    ''' <summary>
    ''' Every window receives the key, whether or not the pointer is over it. Each window's dirty
    ''' flag is overwritten with its reply.
    ''' </summary>
    Public Overridable Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim tmpWindow As WindowReturnClass = New WindowReturnClass
        Dim tmp As ScreenReturnClass = New ScreenReturnClass

        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                tmpWindow = WindowList(i).HandleKeyPress(nr)
                WindowFlag(i) = tmpWindow.Flag
            Next
            ' Always reports a redraw when at least one window exists.
            tmp.flag = True
            Return tmp
        Else
            Return tmp
        End If
    End Function
    Public Overridable Function HandleTimer() As ScreenReturnClass
        Dim i As Integer
        Dim j As Integer
        Dim tmp As WindowReturnClass = New WindowReturnClass
        Dim tmp2 As ScreenReturnClass = New ScreenReturnClass
        If WindowCounter > -1 Then
            Dim doneany As Boolean = False
            ' Each window's dirty flag is replaced by its timer reply. doneany remembers whether
            ' any window asked to be redrawn.
            For i = 0 To WindowCounter
                tmp = WindowList(i).handleTimer
                WindowFlag(i) = tmp.Flag
                If WindowFlag(i) Then doneany = True
                If tmp.Counter > -1 Then
                    For j = 0 To tmp.Counter
                        ' A type-3 command returns at once, so windows after this one get no timer
                        ' call on this tick.
                        If tmp.commandtype(j) = 3 Then
                            'new screen!
                            tmp2.NewScreen = tmp.commanddata(j)
                            Return tmp2
                        End If
                    Next
                End If
            Next
            tmp2.flag = doneany
            Return tmp2
        Else
            Return tmp2
        End If
    End Function
    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim tmp As ScreenReturnClass = New ScreenReturnClass
        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                ' Only the first window containing the pointer receives the move, at
                ' window-relative coordinates.
                If x > WindowX(i) And x < WindowX(i) + WindowW(i) AndAlso y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                    Dim tw As WindowReturnClass
                    tw = WindowList(i).HandleMouseMove(x - WindowX(i), y - WindowY(i))
                    WindowFlag(i) = tw.Flag
                    ' This branch runs when this window now overlays or some window overlaid
                    ' before. Either way it reports a redraw.
                    If tw.Overlay Or LastOverlayWindow > 0 Then
                        'window is overlaying screen now but something was overlaying before
                        If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(i) Then
                            ClearOverlaySpecificWindow(LastOverlayWindow)
                        End If
                        'record last window overlaying!
                        If tw.Overlay Then LastOverlayWindow = WindowID(i)
                        'overlay is blocked by this window
                        tmp.flag = True
                        Return tmp
                    Else
                        tmp.flag = tw.flag
                        Return tmp
                    End If
                End If
            Next i
            'when still here:
            'no Windowclass is blocking mousemove!
            'resending mousemove to all windows to clear overlay if necessary!
            If LastOverlayWindow > 0 Then
                ClearOverlaySpecificWindow(LastOverlayWindow)
                tmp.flag = True
            Else
                tmp.flag = False
            End If

            ' The system buttons get hover states only when the pointer is outside all windows.
            ' The flag is raised only when a state actually changes, so Paint can swap the sprite.
            If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 AndAlso y < 25 Then
                'in minimize box!
                If doMinimize = False Then
                    doMinimize = True
                    tmp.flag = True
                End If
            Else
                If doMinimize = True Then
                    doMinimize = False
                    tmp.flag = True
                End If
            End If
            If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 AndAlso y < 25 Then
                'in quit box!
                If doQuit = False Then
                    doQuit = True
                    tmp.flag = True
                End If
            Else
                If doQuit = True Then
                    doQuit = False
                    tmp.flag = True
                End If

            End If

            Return tmp
        Else
            Return tmp
        End If
    End Function
End Class
'------------------------------------------------------
Public Class ScreenReturnClass
    Public NewScreen As Integer
    Public flag As Boolean
End Class
'------------------------------------------------------
Public Class SFScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Holds the ID returned by AddWindow for the one window this screen hosts.
    ''' </summary>
    Dim wtop As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.BACKGROUND1)
        ' An OrderType of 23 selects the research window at 1000×750, and any other value selects
        ' the 1024×768 window. Both are centred, so a 1280-wide screen gives x = 140 or x = 128
        ' respectively.
        If Game.EditObj.OrderType = 23 Then
            wtop = AddWindow(New PlayResearchWindowClass(tGame), Game.ScreenWidth / 2 - 500, Game.ScreenHeight / 2 - 375, 1000, 750)
        Else
            wtop = AddWindow(New SFWindowClass(tGame), (Game.ScreenWidth - 1024) / 2, (Game.ScreenHeight - 768) / 2, 1024, 768)
        End If
    End Sub
    ''' <summary>
    ''' Same system-box handling as the base class, but it processes the window's type-3 commands
    ''' itself instead of calling DoCommands. Clicks outside every window report no redraw.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim j As Integer
        Dim tmp As ScreenReturnClass = New ScreenReturnClass
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 AndAlso y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 AndAlso y < 25 Then
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo, "Advanced Tactics") = MsgBoxResult.Yes Then
                Game.Data = New DataClass(25, 25)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                tmp.NewScreen = 1
                Return tmp
            End If
        End If
        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                If x > WindowX(i) And x < WindowX(i) + WindowW(i) AndAlso y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                    Dim tw As WindowReturnClass
                    tw = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                    WindowFlag(i) = tw.Flag
                    If tw.Counter > -1 Then
                        For j = 0 To tw.Counter
                            If tw.commandtype(j) = 3 Then
                                'new screen!
                                tmp.NewScreen = tw.commanddata(j)
                                Return tmp
                            End If
                        Next
                    End If
                    tmp.flag = tw.Flag
                    Return tmp
                End If
            Next i
            tmp.flag = False
            Return tmp
        Else
            Return tmp
        End If
    End Function
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim j As Integer
        Dim tmpWindow As WindowReturnClass = New WindowReturnClass
        Dim tmp As ScreenReturnClass = New ScreenReturnClass

        If WindowCounter > -1 Then
            ' Keys go from the last window to the first. A type-3 command stops the loop, so
            ' lower-index windows then get no call.
            For i = WindowCounter To 0 Step -1
                tmpWindow = WindowList(i).HandleKeyPress(nr)
                ' Only raises a dirty flag and never clears it, so a window already pending a
                ' redraw keeps its flag.
                If WindowFlag(i) = False Then WindowFlag(i) = tmpWindow.Flag
                If tmpWindow.Counter > -1 Then
                    If tmpWindow.Counter > -1 Then
                        For j = 0 To tmpWindow.Counter
                            If tmpWindow.commandtype(j) = 3 Then
                                'new screen!
                                tmp.NewScreen = tmpWindow.commanddata(j)
                                Return tmp
                            End If
                        Next
                    End If
                End If
            Next
            ' Always reports a redraw when windows exist and no screen change was requested.
            tmp.flag = True
            Return tmp
        Else
            Return tmp
        End If
    End Function
End Class
'------------------------------------------------------
