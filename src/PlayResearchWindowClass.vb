Public Class PlayResearchWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
    End Sub
End Class
