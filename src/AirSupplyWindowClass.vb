''' <summary>
''' Bottom panel for OrderType 40: the selected air unit flies AirSupplyPts supply of its HQ
''' (AirSupplyHq) to the hex selected on the map, as an air supply mission on the combat screen.
''' Opening the panel starts the order.
''' </summary>
Public Class AirSupplyWindowClass
    Inherits WindowClass

    Dim SliderId As Integer
    Dim DoId As Integer
    Dim BackId As Integer
    Dim Message As String = ""

    Public Sub New(ByRef tGame As GameClass, ByRef tBackground As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, False, "", True, tBackground, bx, by)
        Dim unr As Integer = game.EditObj.UnitSelected
        ' Only a unit of the regime whose turn it is that also has aircraft may fly. Any other
        ' selection makes OrderUnit -1, and then the panel shows only the prompt.
        If unr > -1 AndAlso (game.Data.UnitObj(unr).Regime <> game.Data.Turn Or game.HandyFunctionsObj.HasUnitAirSF(unr) = False) Then unr = -1
        ' Every opening resets all order fields, so a supply amount, HQ or carry value from an
        ' earlier mission never carries over.
        game.EditObj.OrderType = 40
        game.EditObj.OrderUnit = unr
        game.EditObj.TempUnitList = New UnitList
        game.EditObj.AirSupplyHq = -1
        game.EditObj.AirSupplyPts = 0
        game.EditObj.AirSupplyCarry = 0
        If unr > -1 Then
            ' TempUnitList holds just this one unit, and Fly passes that list to CombatClass.Init.
            game.EditObj.TempUnitList.add(unr)
            game.EditObj.AirSupplyHq = unr
            ' An HQ supplies itself; any other unit draws from its own HQ. dostuff and Fly both
            ' handle an HQ number of -1.
            If game.Data.UnitObj(unr).IsHQ = False Then game.EditObj.AirSupplyHq = game.Data.UnitObj(unr).HQ
            game.EditObj.AirSupplyCarry = game.HandyFunctionsObj.GetCarryCapPts(unr, 2)
        End If
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Sub dostuff()
        Dim unr As Integer = game.EditObj.OrderUnit
        Dim hq As Integer = game.EditObj.AirSupplyHq
        NewBackGroundAndClearAll(1024, 200, -1)
        ' SliderId is set back to 0 on every rebuild and stays 0 when there is no HQ, so no slider
        ' id from an earlier layout survives.
        SliderId = 0
        AddSubPart(New TextPartClass("Air Supply", New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 300, 27, False, -1, "", True, False), 10, 5, 300, 27, 0)
        BackId = AddSubPart(New TextButtonPartClass("Back", 100, "Cancel the air supply", OwnBitmap, 910, 10, False, False), 910, 10, 100, 35, 1)
        If unr = -1 Then
            AddText("Select one of your units with aircraft before opening this.", 10, 40, 500)
            Exit Sub
        End If
        AddText("Flown by: " & game.Data.UnitObj(unr).Name & " (carry " & Trim(Str(game.EditObj.AirSupplyCarry)) & ")", 10, 40, 400)
        If hq = -1 Then
            AddText("The unit has no HQ to take the supply from.", 10, 60, 400)
        Else
            AddText("Supply from: " & game.Data.UnitObj(hq).Name & " (" & Trim(Str(game.Data.UnitObj(hq).Supply)) & ")", 10, 60, 400)
            ' The slider runs from 0 to the smaller of carry capacity and HQ supply, never below
            ' 0. For example, carry 50 and HQ supply 30 give a range of 0 to 30, and a stored
            ' amount of 40 is cut to 30.
            Dim max As Integer = game.EditObj.AirSupplyCarry
            If game.Data.UnitObj(hq).Supply < max Then max = game.Data.UnitObj(hq).Supply
            If max < 0 Then max = 0
            If game.EditObj.AirSupplyPts > max Then game.EditObj.AirSupplyPts = max
            SliderId = AddSubPart(New NumberSliderSubPartClass2(game, "Supply: ", "", 220, 0, max, game.EditObj.AirSupplyPts, False, 1, OwnBitmap, 420, 10), 420, 10, 220, 40, 0)
        End If
        If game.SelectX > -1 Then AddText("Target: the selected hex " & Trim(Str(game.SelectX)) & "," & Trim(Str(game.SelectY)) & ". Click another hex on the map to change it.", 10, 80, 600)
        DoId = AddSubPart(New TextButtonPartClass("Fly", 100, "", OwnBitmap, 660, 10, False, False), 660, 10, 100, 35, 1)
        ' Message holds the last refusal from Fly and is shown until a later Fly replaces it.
        If Len(Message) > 0 Then AddText(Message, 10, 105, 600)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim a As Integer
        Dim d As New WindowReturnClass
        For a = 0 To SubPartCounter
            If x > SubPartX(a) And x < (SubPartX(a) + SubPartW(a)) AndAlso y > SubPartY(a) And y < (SubPartY(a) + SubPartH(a)) Then
                Select Case SubPartID(a)
                    Case SliderId
                        ' The slider's Click returns the new amount. The redraw then shows it and
                        ' applies the clamp again.
                        game.EditObj.AirSupplyPts = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), b)
                        dostuff()
                        d.SetFlag(True)
                    Case DoId
                        ' An empty result means the combat is set up. Otherwise the refusal is
                        ' kept and the panel is redrawn to show it.
                        Message = Fly()
                        If Len(Message) = 0 Then
                            d.AddCommand(3, 5)
                        Else
                            dostuff()
                        End If
                        d.SetFlag(True)
                    Case BackId
                        game.EditObj.ClearOrder()
                        d.AddCommand(1, 5)
                        d.AddCommand(2, 20)
                        d.AddCommand(4, 12)
                        d.AddCommand(4, 44)
                        d.SetFlag(True)
                End Select
                Return d
            End If
        Next
        Return d
    End Function

    ''' <summary>Checks the mission and starts it; returns the refusal, or "" when the combat screen is next.</summary>
    Function Fly() As String
        Dim target As New Coordinate
        ' The checks run in order and only the first failure is returned, so the player sees one
        ' reason at a time.
        If game.EditObj.OrderUnit = -1 Or game.EditObj.AirSupplyHq = -1 Then Return "No unit or HQ for this mission."
        If game.EditObj.AirSupplyPts < 1 Then Return "Too little supply: set the supply to fly."
        If game.SelectX = -1 Then Return "Select the target hex on the map."
        target.x = game.SelectX
        target.y = game.SelectY
        target.onmap = True
        ' Range is tested with the air strike rule for the flying unit against the selected hex.
        If game.HandyFunctionsObj.CanDoAirStrike(game.EditObj.OrderUnit, target) = False Then Return "The target hex is out of range."
        game.EditObj.TargetX = target.x
        game.EditObj.TargetY = target.y
        ' A new CombatClass is built on each successful Fly, given the one-unit list and order
        ' type 40.
        game.TempCombat = New CombatClass(game)
        game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, 40)
        Return ""
    End Function
End Class
