Partial Class MapWindowClass
    ''' <summary>
    ''' The window fills the screen less minwidth on the right and minheight at the bottom, and its
    ''' one sub-part is the map.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tminheight As Integer, ByVal tminwidth As Integer)
        MyBase.New(tGame, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
        minheight = tminheight
        minwidth = tminwidth
        MapId = AddSubPart(New MapPartClass(tGame.ScreenWidth - minwidth, tGame.ScreenHeight - minheight, tGame, False), 0, 0, tGame.ScreenWidth - minwidth, tGame.ScreenHeight - minheight, 0)
    End Sub
End Class
