''' <summary>
''' Screen 1: the intro (window code 54) until EditObj.ShownWelcome, then the main menu (code 55),
''' the random scenario window (50) or, after a scenario was loaded, its start window (56); each
''' 1024x768 and centred. Windows ask for changes with commands: type 1 removes the window shown,
''' type 2 adds the window of that code and type 3 switches screen.
''' </summary>
Public Class FirstScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' ID of the one window shown; 0 when none.
    ''' </summary>
    Dim WMain As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tFormRef As Form)
        MyBase.New(tGame, -2, tFormRef)
        ' The quit and back buttons ask for the menu; any other return here follows a scenario load.
        If Not Game.EditObj.ShownWelcome Then
            AddWindowByCode(54)
        ElseIf Game.EditObj.ShowInitialMenu Then
            AddWindowByCode(55)
        Else
            AddWindowByCode(56)
        End If
    End Sub

    Private Sub AddWindowByCode(ByVal code As Integer)
        Dim tWindow As WindowClass = Nothing
        Select Case code
            Case 54
                tWindow = New WelcomeWindowClass(Game)
            Case 55
                tWindow = New InitialMenuWindowClass(Game)
            Case 50
                tWindow = New RandomScenarioWindowClass(Game)
            Case 56
                tWindow = New LoadedScenarioWindowClass(Game)
        End Select
        If Not IsNothing(tWindow) Then
            WMain = AddWindow(tWindow, (Game.ScreenWidth - 1024) / 2, (Game.ScreenHeight - 768) / 2, 1024, 768)
        End If
    End Sub

    ''' <summary>
    ''' Carries out the commands of one window result; a screen switch ends the list.
    ''' </summary>
    Protected Overrides Function DoCommands(ByVal r As WindowReturnClass, ByVal tmp As ScreenReturnClass) As ScreenReturnClass
        Dim j As Integer
        For j = 0 To r.Counter
            Select Case r.CommandType(j)
                Case 1
                    If WMain > 0 Then RemoveWindow(WMain)
                    WMain = 0
                    tmp.flag = True
                Case 2
                    AddWindowByCode(r.CommandData(j))
                    tmp.flag = True
                Case 3
                    tmp.NewScreen = r.CommandData(j)
                    Return tmp
            End Select
        Next
        Return tmp
    End Function

    ''' <summary>
    ''' No game runs yet, so the quit box ends the program.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 AndAlso y < 25 Then
            If MsgBox("Are you sure you want to quit?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Call StopWave()
                End
            End If
            Return New ScreenReturnClass
        End If
        Return MyBase.HandleMouseClick(x, y, b)
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim tmp As New ScreenReturnClass
        tmp.flag = True
        For i = WindowCounter To 0 Step -1
            Dim tw As WindowReturnClass = WindowList(i).HandleKeyPress(nr)
            If WindowFlag(i) = False Then WindowFlag(i) = tw.Flag
            If tw.Counter > -1 Then Return DoCommands(tw, tmp)
        Next
        Return tmp
    End Function
End Class
