Partial Class BigMiniMapWindowClass
    ''' <summary>
    ''' The whole map shrunk into the map area; the window fills the screen less minwidth and
    ''' minheight.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tminheight As Integer, ByVal tminwidth As Integer)
        MyBase.New(tGame, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
        minheight = tminheight
        minwidth = tminwidth
        MapId = AddSubPart(New MiniMapPartClass(tGame, hidden, tGame.ScreenWidth - minwidth, tGame.ScreenHeight - minheight, True, True), 0, 0, tGame.ScreenWidth - minwidth, tGame.ScreenHeight - minheight, 0)
    End Sub
End Class
