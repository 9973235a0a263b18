''' <summary>
''' Screen 2, the scenario editor: the map window over the whole width, ScreenHeight-265 high,
''' and the editor panel over its lowest 100 pixels (in Round 0 the map's scrolling counts its
''' height 100 pixels less, see MapWindowClass.HandleKeyPress and HandyFunctions.SetCornerXY).
''' The panel is on top, so it is hit first and painted again whenever the map is.
''' </summary>
Public Class MainEditScreenClass
    Inherits ScreenClass

    Dim WMap As Integer
    Dim WPanel As Integer
    Dim Panel As EditorWindowClass

    Public Sub New(ByRef tGame As GameClass, ByVal tFormRef As Form)
        MyBase.New(tGame, tGame.BACKGROUND1, tFormRef)
        WMap = AddWindow(New MapWindowClass(tGame, 265, 0), 0, 0, Game.ScreenWidth, Game.ScreenHeight - 265)
        Panel = New EditorWindowClass(tGame)
        WPanel = AddWindow(Panel, 0, Game.ScreenHeight - 365, Game.ScreenWidth, 365)
    End Sub

    ''' <summary>
    ''' Carries out a window's commands: type 3 switches screen, type 4 refreshes the map (12), the
    ''' panel (18, 20, 44) or its hover line (29).
    ''' </summary>
    Protected Overrides Function DoCommands(ByVal r As WindowReturnClass, ByVal tmp As ScreenReturnClass) As ScreenReturnClass
        Dim j As Integer
        Dim refreshpanel As Boolean
        tmp.flag = r.Flag
        For j = 0 To r.Counter
            If r.CommandType(j) = 3 Then
                tmp.NewScreen = r.CommandData(j)
                Return tmp
            End If
            If r.CommandType(j) = 4 Then
                Select Case r.CommandData(j)
                    Case 12
                        WindowList(GetNr(WMap)).DoRefresh()
                        WindowFlag(GetNr(WMap)) = True
                    Case 18, 20, 44
                        refreshpanel = True
                    Case 29
                        Panel.ShowDescript()
                End Select
                WindowFlag(GetNr(WPanel)) = True
                tmp.flag = True
            End If
        Next
        If refreshpanel Then Panel.DoRefresh()
        If WindowFlag(GetNr(WMap)) Then WindowFlag(GetNr(WPanel)) = True
        Return tmp
    End Function

    ''' <summary>The index of the window under (x, y), the panel first; -1 for none.</summary>
    Private Function WindowAt(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim i As Integer
        For i = WindowCounter To 0 Step -1
            If x > WindowX(i) And x < WindowX(i) + WindowW(i) AndAlso y > WindowY(i) And y < WindowY(i) + WindowH(i) Then Return i
        Next
        Return -1
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim i As Integer
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 AndAlso y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
            Return New ScreenReturnClass
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 AndAlso y < 25 Then
            If MsgBox("Are you sure you want to quit?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Call StopWave()
                End
            End If
            Return New ScreenReturnClass
        End If
        i = WindowAt(x, y)
        If i = -1 Then Return New ScreenReturnClass
        Dim tw As WindowReturnClass = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
        WindowFlag(i) = tw.Flag
        Return DoCommands(tw, New ScreenReturnClass)
    End Function

    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim i As Integer = WindowAt(x, y)
        Dim tmp As New ScreenReturnClass
        ' A button lit by the pointer goes back to normal when the pointer leaves it for the map.
        If LastOverlayWindow > 0 And (i = -1 Or i = GetNr(WMap)) Then
            ClearOverlaySpecificWindow(LastOverlayWindow)
            tmp.flag = True
        End If
        If i = -1 Then Return tmp
        Dim tw As WindowReturnClass = WindowList(i).HandleMouseMove(x - WindowX(i), y - WindowY(i))
        If tw.Flag Then WindowFlag(i) = True
        If tw.Overlay Then LastOverlayWindow = WindowID(i)
        If tw.Flag Or tw.Counter > -1 Then
            DoCommands(tw, tmp)
            tmp.flag = True
        End If
        Return tmp
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim i As Integer = GetNr(WMap)
        Dim tw As WindowReturnClass = WindowList(i).HandleKeyPress(nr)
        If WindowFlag(i) = False Then WindowFlag(i) = tw.Flag
        Return DoCommands(tw, New ScreenReturnClass)
    End Function

    ''' <summary>The map window scrolls on the timer when the mouse is at a screen edge.</summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim i As Integer = GetNr(WMap)
        Dim tw As WindowReturnClass = WindowList(i).handleTimer()
        If WindowFlag(i) = False Then WindowFlag(i) = tw.Flag
        Return DoCommands(tw, New ScreenReturnClass)
    End Function
End Class
