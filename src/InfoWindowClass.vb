Public Class InfoWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth - 220, 20, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
    End Sub
End Class
