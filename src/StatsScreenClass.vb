''' <summary>
''' Screen 9: each regime's victory points and, per round, its kills, losses, production and the
''' three extra stats; the winner heads the page once Data.Winner is set. Back goes to screen 3.
''' </summary>
Public Class StatsScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.BACKGROUND1)
        AddWindow(New StatsWindowClass(tGame), (Game.ScreenWidth - 1024) / 2, (Game.ScreenHeight - 768) / 2, 1024, 768)
    End Sub
End Class

''' <summary>
''' One list of all regimes: a heading row with the regime's VP, then a row per round 1..Round
''' with the troops it killed and lost (SKills/SLoss), the items it produced (SProd) and
''' ExtraStat 0 to 2.
''' </summary>
Public Class StatsWindowClass
    Inherits WindowClass

    Dim BackId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim l As New ListClass
        Dim reg, r, i, prod As Integer
        Dim t As String
        DrawMod.DrawBlock(g, 62, 40, 900, 690, 0, 0, 0, 170)

        t = "STATISTICS, ROUND " & Trim(Str(game.Data.Round))
        If game.Data.Winner > -1 Then t = UCase(game.Data.RegimeObj(game.Data.Winner).Name) & " HAS WON THE GAME"
        AddSubPart(New TextPartClass(t, New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 860, 27, True, -1, "", True, False), 82, 55, 860, 27, 0)

        For reg = 0 To game.Data.RegimeCounter
            With game.Data.RegimeObj(reg)
                l.add(UCase(.Name) & "   VP " & Trim(Str(game.HandyFunctionsObj.GetRegimeVP(reg))), reg)
                For r = 1 To game.Data.Round
                    ' EventRelated's CheckRegimeProduction sums SProd over the SF types, not the item types.
                    prod = 0
                    For i = 0 To game.Data.ItemTypeCounter
                        prod += .SProd(i, r)
                    Next
                    t = "  " & Trim(Str(r))
                    t &= Space(10 - Len(t)) & Trim(Str(game.EventRelatedObj.CheckRegimeKills(reg, -1, r, 0)))
                    t &= Space(20 - Len(t)) & Trim(Str(game.EventRelatedObj.CheckRegimeLosses(reg, -1, r, 0)))
                    t &= Space(30 - Len(t)) & Trim(Str(prod))
                    For i = 0 To 2
                        t &= Space(40 + i * 10 - Len(t)) & Trim(Str(.ExtraStat(i, r)))
                    Next
                    l.add(t, reg)
                Next
            End With
        Next
        AddSubPart(New ListSubPartClass(l, 34, 860, -1, game, True, "  ROUND   KILLS     LOSSES    PRODUCED  EXTRA 1   EXTRA 2   EXTRA 3", False, False, 0, False, 50, True, OwnBitmap, 82, 100), 82, 100, 860, 592, 0)
        BackId = AddSubPart(New TextButtonPartClass("Back", 100, "", OwnBitmap, 462, 690), 462, 690, 100, 35, 1)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim a As Integer
        Dim d As New WindowReturnClass
        For a = 0 To SubPartCounter
            If x > SubPartX(a) And x < (SubPartX(a) + SubPartW(a)) AndAlso y > SubPartY(a) And y < (SubPartY(a) + SubPartH(a)) Then
                Select Case SubPartID(a)
                    Case BackId
                        d.AddCommand(3, 3)
                        d.SetFlag(True)
                    Case Else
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
