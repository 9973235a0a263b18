''' <summary>
''' Builds a game as Form1 does, without a form: 96 dpi, a 1280x1024 screen, published as TGame.
''' </summary>
Public Module TestGame
    Public Function NewGame() As GameClass
        DrawMod.DPIx = 96
        DrawMod.DPIy = 96
        DrawMod.TGame = Nothing
        Dim game As New GameClass
        game.ScreenWidth = 1280
        game.ScreenHeight = 1024
        DrawMod.TGame = game
        Return game
    End Function

    ''' <summary>
    ''' A fresh folder under the system temp folder.
    ''' </summary>
    Public Function TempFolder() As String
        Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName())
        System.IO.Directory.CreateDirectory(path)
        Return path
    End Function
End Module

''' <summary>
''' Screen 1 with the window it shows in view.
''' </summary>
Public Class ProbeScreen
    Inherits FirstScreenClass
    Public Sub New(ByVal tGame As GameClass)
        MyBase.New(tGame, Nothing)
    End Sub
    Public Function Shown() As WindowClass
        Return WindowList(WindowCounter)
    End Function
End Class
