Public Class ProdFlapWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tGame As GameClass, ByVal tminheight As Integer)
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight - tminheight, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
    End Sub
End Class
