Public Class EventScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tFormRef As Form)
        MyBase.New(tGame, tGame.BACKGROUND1, tFormRef)
    End Sub
End Class
