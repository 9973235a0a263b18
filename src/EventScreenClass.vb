''' <summary>
''' Screen 7: shows the messages queued for the regime whose turn it is, one at a time, then
''' empties the queue and goes to screen 3.
''' </summary>
Public Class EventScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tFormRef As Form)
        MyBase.New(tGame, tGame.BACKGROUND1, tFormRef)
        ' The 1024x768 window is centred; for example, a 1280-wide screen gives x = 128.
        AddWindow(New EventMessageWindowClass(tGame), (Game.ScreenWidth - 1024) / 2, (Game.ScreenHeight - 768) / 2, 1024, 768)
    End Sub
End Class

''' <summary>
''' One message of RegimeObj(Turn): its text, and its event picture when MessBackPic is -2 and
''' MessFrontPic indexes Data.EventPicNr. OK moves to the next message; after the last it clears
''' the queue and asks for screen 3.
''' </summary>
Public Class EventMessageWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Index of the message shown, starting at 0. It only grows until the queue is cleared.
    ''' </summary>
    Dim MessNr As Integer
    Dim OkId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
        DoStuff()
    End Sub

    Sub DoStuff()
        ' Turn doubles as the index of the regime whose messages are shown.
        Dim reg As Integer = game.Data.Turn
        Dim t As String = "OK"
        NewBackGroundAndClearAll(1024, 768, -1)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 162, 40, 700, 690, 0, 0, 0, 170)
        AddSubPart(New TextPartClass(game.Data.RegimeObj(reg).Name & ": message " & Trim(Str(MessNr + 1)) & " of " & Trim(Str(game.Data.RegimeObj(reg).MessCounter + 1)), New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 660, 27, True, -1, "", True, False), 182, 55, 660, 27, 0)
        Dim ty As Integer = 100
        ' A picture is drawn only for back picture -2 with a front picture index of 0 or more.
        ' Drawn at y 100 with height 300, it pushes the text down to y 410.
        If game.Data.RegimeObj(reg).MessBackPic(MessNr) = -2 And game.Data.RegimeObj(reg).MessFrontPic(MessNr) > -1 Then
            DrawMod.DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.RegimeObj(reg).MessFrontPic(MessNr))), 252, 100, 520, 300)
            ty = 410
        End If
        AddSubPart(New TextAreaClass(game, 660, 13, New Font("Times New Roman", 15, FontStyle.Regular, GraphicsUnit.Pixel), "", True, game.Data.RegimeObj(reg).MessString(MessNr), Color.White, 0, 16, OwnBitmap, 182, ty), 182, ty, 660, 256, 0)
        ' With MessCounter 2, meaning three messages, messages 0 and 1 show "Next" and message 2
        ' shows "OK".
        If MessNr < game.Data.RegimeObj(reg).MessCounter Then t = "Next"
        OkId = AddSubPart(New TextButtonPartClass(t, 100, "", OwnBitmap, 462, 680), 462, 680, 100, 35, 1)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim a As Integer
        Dim d As New WindowReturnClass
        Dim reg As Integer = game.Data.Turn
        For a = 0 To SubPartCounter
            If x > SubPartX(a) And x < (SubPartX(a) + SubPartW(a)) AndAlso y > SubPartY(a) And y < (SubPartY(a) + SubPartH(a)) Then
                Select Case SubPartID(a)
                    Case OkId
                        If MessNr < game.Data.RegimeObj(reg).MessCounter Then
                            MessNr += 1
                            ' The window is rebuilt for the next index, which updates the counter
                            ' line, the picture and the text.
                            DoStuff()
                        Else
                            ' The queue is emptied: the counter goes to -1 and each array shrinks
                            ' to a single slot. Only then is screen 3 requested.
                            game.Data.RegimeObj(reg).MessCounter = -1
                            ReDim game.Data.RegimeObj(reg).MessString(0)
                            ReDim game.Data.RegimeObj(reg).MessFrontPic(0)
                            ReDim game.Data.RegimeObj(reg).MessBackPic(0)
                            d.AddCommand(3, 3)
                        End If
                        d.SetFlag(True)
                    Case Else
                        ' Other subparts receive the click in their own coordinates and are
                        ' flagged for redraw.
                        SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), b)
                        SubPartFlag(a) = True
                        d.SetFlag(True)
                End Select
                Return d
            End If
        Next
        Return d
    End Function
End Class
