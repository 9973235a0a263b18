Public Class MapPartClass
    Inherits SubPartClass

    Public Sub New(ByVal w As Integer, ByVal h As Integer, ByRef tGame As GameClass, ByVal tFlag As Boolean)
        MyBase.New(w, h)
    End Sub
End Class
