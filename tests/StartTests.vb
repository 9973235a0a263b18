''' <summary>
''' Checks that screen 1, built with ShownWelcome False, first shows the welcome window. Two presses
''' of key 32 or two clicks at (640, 512) move it to the initial menu, and ShownWelcome is then set.
''' ProbeScreen exposes the last window in its list.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub KeysStepFromIntroToMenu()
        Dim game As GameClass = NewGame()
        game.EditObj.ShownWelcome = False
        Dim screen As New ProbeScreen(game)
        Assert.IsType(Of WelcomeWindowClass)(screen.Shown())
        screen.HandleKeyPress(32)
        Assert.IsType(Of WelcomeWindowClass)(screen.Shown())
        screen.HandleKeyPress(32)
        Assert.IsType(Of InitialMenuWindowClass)(screen.Shown())
        Assert.True(game.EditObj.ShownWelcome)
    End Sub

    <Fact>
    Public Sub ClicksStepFromIntroToMenu()
        Dim game As GameClass = NewGame()
        game.EditObj.ShownWelcome = False
        Dim screen As New ProbeScreen(game)
        Assert.Equal(0, screen.HandleMouseClick(640, 512, 1).NewScreen)
        screen.HandleMouseClick(640, 512, 1)
        Assert.IsType(Of InitialMenuWindowClass)(screen.Shown())
    End Sub
End Class
