Public Class StartTests
    Private Class ProbeScreen
        Inherits FirstScreenClass
        Public Sub New(ByVal tGame As GameClass)
            MyBase.New(tGame, Nothing)
        End Sub
        Public Function Shown() As WindowClass
            Return WindowList(WindowCounter)
        End Function
    End Class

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
