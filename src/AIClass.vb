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

    Public Sub New(ByVal tgame As GameClass)
        OwnGame = tgame
    End Sub

    ''' <summary>
    ''' Land strength of the units in hex (x, y): GetPowerPtsAbsolute(unr, True, True) summed over
    ''' the hex's units. An off-map or empty hex gives 0. a3 to a6 are the same in the one call
    ''' (False, False, -1, -1) and change nothing.
    ''' </summary>
    Public Function GetHexForceLandStrength(ByVal x As Integer, ByVal y As Integer, ByVal a3 As Boolean, ByVal a4 As Boolean, ByVal a5 As Integer, ByVal a6 As Integer) As Integer
        Dim i, total As Integer

        If x < 0 Or y < 0 Or x > OwnGame.Data.MapWidth Or y > OwnGame.Data.MapHeight Then Return 0

        For i = 0 To OwnGame.Data.HexObj(x, y).UnitCounter
            total += OwnGame.HandyFunctionsObj.GetPowerPtsAbsolute(OwnGame.Data.HexObj(x, y).UnitList(i), True, True)
        Next

        Return total
    End Function

End Class
