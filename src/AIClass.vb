''' <summary>
''' The computer player's shared state. Only the plan list (TPlanObj, 0 to TPlanCount, -1 = no
''' plans) and the hex strength query are used so far; nothing makes plans yet.
''' </summary>
Public Class AIClass

    ''' <summary>
    ''' One AI plan. HQ is the unit number of the HQ that runs it (-1 = none); DataClass.ChangeUnitNr
    ''' renumbers it when units are removed. UnitClass.AIPlanRef points at the plan a unit serves.
    ''' </summary>
    Public Class PlanClass
        Public HQ As Integer = -1
    End Class

    Public TPlanCount As Integer = -1
    Public TPlanObj() As PlanClass = New PlanClass(0) {}

    Private OwnGame As GameClass

    ''' <summary>
    ''' tgame is the game this AI belongs to; without one, DrawMod.TGame is used at each call.
    ''' </summary>
    Public Sub New(Optional ByVal tgame As GameClass = Nothing)
        OwnGame = tgame
    End Sub

    Private Function CurrentGame() As GameClass
        If IsNothing(OwnGame) Then Return DrawMod.TGame
        Return OwnGame
    End Function

    ''' <summary>
    ''' Land strength of the units in hex (x, y): PowerPts x Qty summed over every land (theater 0)
    ''' SF, the same figure as GetPowerPtsAbsolute(unr, True, True) per unit. withReadiness scales
    ''' each SF by Rdn / 100 and withEntrench by 1 + CurrentEntrench / 100. onlyRegime > -1 counts only
    ''' that regime's units; seenBy > -1 counts only units that regime can see (CanWeSeeUnit).
    ''' An off-map or empty hex gives 0. Movement compares the plain figure (False, False, -1, -1)
    ''' with the power a unit may push through.
    ''' </summary>
    Public Function GetHexForceLandStrength(ByVal x As Integer, ByVal y As Integer, ByVal withReadiness As Boolean, ByVal withEntrench As Boolean, ByVal onlyRegime As Integer, ByVal seenBy As Integer) As Integer
        Dim game As GameClass = CurrentGame()
        Dim i, j, unr, sfnr, sftype As Integer
        Dim pts, total As Single

        If x < 0 Or y < 0 Or x > game.Data.MapWidth Or y > game.Data.MapHeight Then Return 0

        For i = 0 To game.Data.HexObj(x, y).UnitCounter
            unr = game.Data.HexObj(x, y).UnitList(i)
            If onlyRegime > -1 AndAlso game.Data.UnitObj(unr).Regime <> onlyRegime Then Continue For
            If seenBy > -1 AndAlso game.HandyFunctionsObj.CanWeSeeUnit(unr, seenBy) < 1 Then Continue For
            For j = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(j)
                sftype = game.Data.SFObj(sfnr).Type
                If sftype > -1 AndAlso game.Data.SFTypeObj(sftype).Theater = 0 Then
                    pts = game.Data.SFTypeObj(sftype).PowerPts * game.Data.SFObj(sfnr).Qty
                    If withReadiness Then pts = pts * game.Data.SFObj(sfnr).Rdn / 100
                    If withEntrench Then pts = pts * (1 + game.Data.SFObj(sfnr).CurrentEntrench / 100)
                    total = total + pts
                End If
            Next
        Next

        Return CInt(Int(total))
    End Function

End Class
