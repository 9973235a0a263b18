Public Class GameLoopScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, -2)
    End Sub
End Class
