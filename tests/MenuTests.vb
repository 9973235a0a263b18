''' <summary>
''' Loads scenarios and saved games through the initial menu and checks which command each load
''' returns and what game state it leaves. SavedFile writes a zipped DataClass with the chosen round
''' and turn flag. LoadScenarioFile and LoadSavedGameFile read that file into game.Data and add a
''' command to the WindowReturnClass passed in. The screen-level tests click a ProbeScreen and check
''' which window it shows.
''' </summary>
Public Class MenuTests
    Private Function NewMenuGame() As GameClass
        Dim game As GameClass = NewGame()
        game.FormRef = New Form
        Return game
    End Function

    Private Function SavedFile(ByVal game As GameClass, ByVal round As Integer, ByVal inTurn As Boolean) As String
        ' The map is 14 by 11 and named "Saved", and Turn is set only for a started game, with a
        ' round above 0. The file is serialized and then zipped in place, which is the form the
        ' loaders read.
        Dim data As New DataClass(14, 11)
        data.Name = "Saved"
        data.Round = round
        data.InTurn = inTurn
        If round > 0 Then data.Turn = 0
        Dim file As String = System.IO.Path.Combine(TempFolder(), "saved.pt2")
        data.serialize(file)
        game.HandyFunctionsObj.ZipFile(file)
        Return file
    End Function

    <Fact>
    Public Sub LoadedScenarioCanBeStarted()
        Dim game As GameClass = NewMenuGame()
        Dim menu As New InitialMenuWindowClass(game)
        Dim r As New WindowReturnClass
        menu.LoadScenarioFile(SavedFile(game, 0, False), r)
        Assert.Equal(3, r.CommandType(0))
        Assert.Equal(1, r.CommandData(0))
        Assert.Equal("Saved", game.Data.Name)
        ' Loading also resizes EditObj.TempValue to the loaded map, so its first bound is the
        ' width 14.
        Assert.Equal(14, UBound(game.EditObj.TempValue, 1))

        Dim screen As New ProbeScreen(game)
        Assert.IsType(Of LoadedScenarioWindowClass)(screen.Shown())
        ' Screen clicks are window points shifted by 128 on each axis. Clicking (200, 690) of the
        ' loaded scenario window starts it, giving screen 4 and round 1.
        Assert.Equal(4, screen.HandleMouseClick(128 + 200, 128 + 690, 1).NewScreen)
        Assert.Equal(1, game.Data.Round)
        Assert.Equal(-1, game.EditObj.Phase)
    End Sub

    <Fact>
    Public Sub SavedGameOutOfTurnGoesToTheGameLoop()
        Dim game As GameClass = NewMenuGame()
        Dim menu As New InitialMenuWindowClass(game)
        Dim r As New WindowReturnClass
        menu.LoadSavedGameFile(SavedFile(game, 3, False), r)
        Assert.Equal(4, r.CommandData(0))
        Assert.Equal(-1, game.EditObj.Phase)
        Assert.Equal(3, game.Data.Round)
    End Sub

    <Fact>
    Public Sub CancelledDialogLoadsNothing()
        Dim game As GameClass = NewMenuGame()
        Dim before As DataClass = game.Data
        Dim r As New WindowReturnClass
        Dim menu As New InitialMenuWindowClass(game)
        ' An empty name, as from a cancelled dialog, adds no command, so Counter stays -1 and
        ' game.Data stays the same object.
        menu.LoadScenarioFile("", r)
        menu.LoadSavedGameFile("", r)
        Assert.Equal(-1, r.Counter)
        Assert.Same(before, game.Data)
    End Sub

    <Fact>
    Public Sub RandomScenarioBuildsTheChosenSizeAndOpensTheEditor()
        Dim game As GameClass = NewMenuGame()
        Dim window As New RandomScenarioWindowClass(game)
        ' The width slider at (85, 610), 400 wide: its big step right adds 10.
        window.HandleMouseClick(85 + 390, 610 + 30, 1)
        ' The window's (200, 690) builds the map and asks for the editor, command 3 with data 2.
        ' Width goes from 20 to 30 and height stays 20.
        Dim r As WindowReturnClass = window.HandleMouseClick(200, 690, 1)
        Assert.Equal(3, r.CommandType(0))
        Assert.Equal(2, r.CommandData(0))
        Assert.Equal(30, game.Data.MapWidth)
        Assert.Equal(20, game.Data.MapHeight)
        For x As Integer = 0 To game.Data.MapWidth
            For y As Integer = 0 To game.Data.MapHeight
                Assert.InRange(game.Data.HexObj(x, y).LandscapeType, 0, game.Data.LandscapeTypeCounter)
            Next
        Next
    End Sub

    <Fact>
    Public Sub BackFromTheRandomWindowShowsTheMenu()
        Dim game As GameClass = NewMenuGame()
        game.EditObj.ShowInitialMenu = True
        Dim screen As New ProbeScreen(game)
        ' With ShowInitialMenu set, the screen shows the menu, whose (200, 690) opens the random
        ' scenario window; (800, 690) there goes back.
        screen.HandleMouseClick(128 + 200, 128 + 690, 1)
        Assert.IsType(Of RandomScenarioWindowClass)(screen.Shown())
        screen.HandleMouseClick(128 + 800, 128 + 690, 1)
        Assert.IsType(Of InitialMenuWindowClass)(screen.Shown())
    End Sub
End Class
