''' <summary>
''' Bottom panel for OrderType 18: the HQ OrderUnit carries a whole unit (OrderTarget, picked in
''' the list) to the hex clicked on the map (TargetX/TargetY, set by MapWindowClass). Opening the
''' panel starts the order with the selected unit's HQ, or the unit itself when it is an HQ.
''' </summary>
Public Class StrategicWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' The id fields are refilled by every dostuff call. HandleMouseClick compares SubPartID
    ''' against them.
    ''' </summary>
    Dim ListId As Integer
    Dim ListObj As ListClass
    Dim TheaterId As Integer
    Dim DoId As Integer
    Dim BackId As Integer
    ''' <summary>0 land, 1 navy, 2 rail, as DoStrategicTransfer takes it.</summary>
    Dim Theater As Integer
    ''' <summary>
    ''' Message holds the outcome of the last Move. Picking a new unit in the list clears it.
    ''' </summary>
    Dim Message As String = ""

    Public Sub New(ByRef tGame As GameClass, ByRef tBackground As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, False, "", True, tBackground, bx, by)
        ' The order is set up only when OrderType is not already 18. Rebuilding or reopening
        ' during the order therefore keeps the chosen unit and hex.
        If game.EditObj.OrderType <> 18 Then
            Dim hq As Integer = game.EditObj.UnitSelected
            ' A non-HQ unit is replaced by its HQ. AndAlso skips the regime check when that HQ is
            ' -1. An HQ of another regime than Data.Turn also yields -1.
            If hq > -1 AndAlso game.Data.UnitObj(hq).IsHQ = False Then hq = game.Data.UnitObj(hq).HQ
            If hq > -1 AndAlso game.Data.UnitObj(hq).Regime <> game.Data.Turn Then hq = -1
            game.EditObj.OrderType = 18
            game.EditObj.OrderUnit = hq
            ' Clearing the target and hex stops a hex left over from an earlier order being taken
            ' as this order's destination.
            game.EditObj.OrderTarget = -1
            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1
        End If
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Sub dostuff()
        Dim i As Integer
        ' The carrier is read from OrderUnit, not recomputed from the current selection.
        Dim hq As Integer = game.EditObj.OrderUnit
        NewBackGroundAndClearAll(1024, 200, -1)
        ListId = 0
        AddSubPart(New TextPartClass("Strategic Transfer", New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 300, 27, False, -1, "", True, False), 10, 5, 300, 27, 0)
        BackId = AddSubPart(New TextButtonPartClass("Back", 100, "Cancel the strategic transfer", OwnBitmap, 910, 10, False, False), 910, 10, 100, 35, 1)
        ' Without a carrier, only the title, Back and this hint are shown. Message is not
        ' displayed.
        If hq = -1 Then
            AddText("Select an HQ of yours, or a unit under one, before opening this.", 10, 40, 500)
            Exit Sub
        End If

        AddText("Carried by: " & game.Data.UnitObj(hq).Name, 10, 40, 300)
        ' The "rail" figure is AirCap, the same field Capacity uses for Theater 2.
        AddText("Land " & Trim(Str(game.Data.UnitObj(hq).LandCap)) & ", sea " & Trim(Str(game.Data.UnitObj(hq).NavyCap)) & ", rail " & Trim(Str(game.Data.UnitObj(hq).AirCap)) & " capacity", 10, 60, 300)
        ' The prompt follows the order's progress: first the unit, then the hex, then the chosen
        ' destination.
        If game.EditObj.OrderTarget = -1 Then
            AddText("Pick the unit to move in the list.", 10, 80, 300)
        ElseIf game.EditObj.TargetX = -1 Then
            AddText("Click the hex to move it to on the map.", 10, 80, 300)
        Else
            AddText("Move to " & Trim(Str(game.EditObj.TargetX)) & "," & Trim(Str(game.EditObj.TargetY)), 10, 80, 300)
        End If

        ListObj = New ListClass
        Dim sel As Integer = -1
        For i = 0 To game.Data.UnitCounter
            ' Listed units are the HQ itself and the units whose HQ it is, with X > -1 and PreDef
            ' = -1. The weight shown is the same GetUnitWeight value that Cost multiplies by.
            If (i = hq Or game.Data.UnitObj(i).HQ = hq) And game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).PreDef = -1 Then
                ListObj.add(game.Data.UnitObj(i).Name & " (" & Trim(Str(game.HandyFunctionsObj.GetUnitWeight(i, True))) & " weight)", i)
                If i = game.EditObj.OrderTarget Then sel = ListObj.ListCount
            End If
        Next
        ListId = AddSubPart(New ListSubPartClass(ListObj, 7, 280, sel, game, False, "Unit to move", True, True, 0, False, 50, True, OwnBitmap, 330, 5), 330, 5, 280, 160, 0)

        ' The button label shows the current Theater. Clicking it moves to the next one.
        Dim tname As String = "By land"
        If Theater = 1 Then tname = "By sea"
        If Theater = 2 Then tname = "By rail"
        TheaterId = AddSubPart(New TextButtonPartClass(tname, 100, "Which transport capacity carries it", OwnBitmap, 630, 10, False, False), 630, 10, 100, 35, 1)
        DoId = AddSubPart(New TextButtonPartClass("Move", 100, "", OwnBitmap, 740, 10, False, False), 740, 10, 100, 35, 1)
        ' The cost appears only once both a unit and a hex are chosen. It is hidden when the
        ' result is 9999 or more.
        If game.EditObj.OrderTarget > -1 And game.EditObj.TargetX > -1 Then
            Dim c As Integer = Cost()
            If c < 9999 Then AddText("Transport cost: " & Trim(Str(c)), 630, 55, 380)
        End If
        If Len(Message) > 0 Then AddText(Message, 630, 80, 380)
    End Sub

    ''' <summary>
    ''' Theater stays between 0 and 2 because of the Mod 3 in HandleMouseClick. Any other value
    ''' falls through to LandCap.
    ''' </summary>
    Function Capacity() As Integer
        If Theater = 1 Then Return game.Data.UnitObj(game.EditObj.OrderUnit).NavyCap
        If Theater = 2 Then Return game.Data.UnitObj(game.EditObj.OrderUnit).AirCap
        Return game.Data.UnitObj(game.EditObj.OrderUnit).LandCap
    End Function

    ''' <summary>
    ''' The capacity DoStrategicTransfer will charge: the HQ's path cost to the target plus to the
    ''' unit, times the unit's weight; 9999 or more when either cannot be reached.
    ''' </summary>
    Function Cost() As Integer
        Dim h As UnitClass = game.Data.UnitObj(game.EditObj.OrderUnit)
        Dim s As UnitClass = game.Data.UnitObj(game.EditObj.OrderTarget)
        Dim j As Integer
        ' MakeMovePrediction2 fills EditObj.TempValue with path costs from the HQ's hex. The three
        ' branches differ only in the RuleVar index (1, 2, 0) and the third argument (1 for sea, 0
        ' otherwise).
        If Theater = 1 Then
            game.HandyFunctionsObj.MakeMovePrediction2(h.Regime, game.Data.RuleVar(1), 1, game.Data.RuleVar(78), h.X, h.Y, True, True, False, True, False, False, False, False, False, False, False, 0)
        ElseIf Theater = 2 Then
            game.HandyFunctionsObj.MakeMovePrediction2(h.Regime, game.Data.RuleVar(2), 0, game.Data.RuleVar(78), h.X, h.Y, True, True, False, True, False, False, False, False, False, False, False, 0)
        Else
            game.HandyFunctionsObj.MakeMovePrediction2(h.Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), h.X, h.Y, True, True, False, True, False, False, False, False, False, False, False, 0)
        End If
        ' The check is either hex costing 9999 or more, not their sum. Or evaluates both sides.
        If game.EditObj.TempValue(game.EditObj.TargetX, game.EditObj.TargetY) >= 9999 Or game.EditObj.TempValue(s.X, s.Y) >= 9999 Then Return 9999
        ' For example, with the hex at 4 and the unit's hex at 3, j is 7. A weight of 10 then
        ' gives Int(70) = 70, which Execute compares with Capacity.
        j = game.EditObj.TempValue(game.EditObj.TargetX, game.EditObj.TargetY) + game.EditObj.TempValue(s.X, s.Y)
        Return Int(j * game.HandyFunctionsObj.GetUnitWeight(game.EditObj.OrderTarget, True))
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim a, value As Integer
        Dim d As New WindowReturnClass
        For a = 0 To SubPartCounter
            If x > SubPartX(a) And x < (SubPartX(a) + SubPartW(a)) AndAlso y > SubPartY(a) And y < (SubPartY(a) + SubPartH(a)) Then
                Select Case SubPartID(a)
                    Case ListId
                        ' The list is clicked as button 1. A result of -1 (a scroll or a miss)
                        ' keeps the current target but still rebuilds.
                        value = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), 1)
                        If value > -1 Then
                            game.EditObj.OrderTarget = value
                            Message = ""
                        End If
                        dostuff()
                        d.SetFlag(True)
                    Case TheaterId
                        ' The cycle goes land, sea, rail, then back to land. The displayed cost is
                        ' recomputed by the rebuild.
                        Theater = (Theater + 1) Mod 3
                        dostuff()
                        d.SetFlag(True)
                    Case DoId
                        ' The three commands are sent whether Execute succeeded or only returned
                        ' an error text.
                        Message = Execute()
                        d.AddCommand(4, 12)
                        d.AddCommand(4, 18)
                        d.AddCommand(4, 44)
                        dostuff()
                        d.SetFlag(True)
                    Case BackId
                        ' Back clears the order and sends its commands without rebuilding this
                        ' panel.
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

    ''' <summary>Checks the order, runs DoStrategicTransfer and returns the text to show.</summary>
    Function Execute() As String
        Dim c As Integer
        Dim s As String
        ' The checks run in order: a target and hex, reachability, then capacity. For example, a
        ' cost of 70 against a LandCap of 60 by land is refused.
        If game.EditObj.OrderTarget = -1 Or game.EditObj.TargetX = -1 Then Return "Pick a unit and a target hex first."
        c = Cost()
        If c >= 9999 Then Return "The target hex is out of range."
        If c > Capacity() Then Return "Not enough transport capacity."
        ' The loss figures are read from EditObj after the call, so they must come from this
        ' transfer.
        game.ProcessingObj.DoStrategicTransfer(game.EditObj.OrderUnit, game.EditObj.OrderTarget, Theater, game.EditObj.TargetX, game.EditObj.TargetY)
        s = game.Data.UnitObj(game.EditObj.OrderTarget).Name & " moved."
        If game.EditObj.TransferLostQty > 0 Then s &= " Lost " & Trim(Str(game.EditObj.TransferLostQty)) & " on the way."
        If game.EditObj.TransferLostTransports > 0 Then s &= " " & Trim(Str(game.EditObj.TransferLostTransports)) & " transports lost."
        ' Only the target and hex are cleared. OrderType and OrderUnit stay, so the same HQ can
        ' carry another unit straight away.
        game.EditObj.OrderTarget = -1
        game.EditObj.TargetX = -1
        game.EditObj.TargetY = -1
        Return s
    End Function
End Class
