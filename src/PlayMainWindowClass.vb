Public Class PlayMainWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tGame As GameClass, ByVal tMode As Integer)
        MyBase.New(tGame, 220, tGame.ScreenHeight - 245, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
    End Sub
End Class
