Public Class MiniMapPartClass
    Inherits SubPartClass

    Public Sub New(ByRef tGame As GameClass, ByVal tHidden As Boolean, ByVal w As Integer, ByVal h As Integer, ByVal tFlag1 As Boolean, ByVal tFlag2 As Boolean)
        MyBase.New(w, h)
    End Sub
End Class
