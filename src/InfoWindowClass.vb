''' <summary>
''' The info strip above the order bar (refresh code 29): the hover text EditObj.CurrentDescript
''' on the left and the last order feedback EditObj.FeedBackString on the right.
''' </summary>
Public Class InfoWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth - 220, 20, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        Dim w As Integer = game.ScreenWidth - 220
        NewBackGroundAndClearAll(w, 20, -1)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, w, 20, 0, 0, 0, 160)
        g.Dispose()
        AddSubPart(New TextPartClass(game.EditObj.CurrentDescript, New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel), CInt(w / 2) - 5, 20, False, -1, "", False, False), 5, 0, CInt(w / 2) - 5, 20, 0)
        AddSubPart(New TextPartClass(game.EditObj.FeedBackString, New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Pixel), CInt(w / 2) - 5, 20, False, -1, "", True, False), CInt(w / 2), 0, CInt(w / 2) - 5, 20, 0)
    End Sub

End Class
