''' <summary>
''' Bottom panel for OrderType 9: moves subformations or supply from OrderUnit to OrderTarget,
''' which MapWindowClass sets when another own unit is clicked. Opening the panel starts the order
''' with the selected unit as OrderUnit.
''' </summary>
Public Class TransferWindowClass
    Inherits WindowClass

    Dim ListId As Integer
    Dim ListObj As ListClass
    Dim SliderId As Integer
    Dim TheaterId As Integer
    Dim DoId As Integer
    Dim BackId As Integer
    ''' <summary>The SF number to move, -2 for supply, -1 for none chosen.</summary>
    Dim SfNr As Integer = -1
    Dim Qty As Integer
    ''' <summary>0 land, 1 navy, 2 rail, as DoTransfer takes it.</summary>
    Dim Theater As Integer
    Dim Message As String = ""

    Public Sub New(ByRef tGame As GameClass, ByRef tBackground As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, False, "", True, tBackground, bx, by)
        ' A window opened while order type 9 is already running keeps its OrderUnit and any
        ' OrderTarget already chosen on the map; otherwise a new transfer starts from the selected
        ' unit with no target yet.
        If game.EditObj.OrderType <> 9 Then
            game.EditObj.OrderType = 9
            game.EditObj.OrderUnit = game.EditObj.UnitSelected
            game.EditObj.OrderTarget = -1
        End If
        ' A source unit of another regime is dropped to -1, so dostuff only shows the prompt to
        ' pick one of your own units and builds no controls that index it.
        If game.EditObj.OrderUnit > -1 AndAlso game.Data.UnitObj(game.EditObj.OrderUnit).Regime <> game.Data.Turn Then game.EditObj.OrderUnit = -1
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole panel from EditObj and the fields SfNr, Qty, Theater and Message; every
    ''' click and DoRefresh call it, so the panel holds no state of its own beyond those fields.
    ''' </summary>
    Sub dostuff()
        Dim i, sf As Integer
        Dim unr As Integer = game.EditObj.OrderUnit
        Dim tar As Integer = game.EditObj.OrderTarget
        NewBackGroundAndClearAll(1024, 200, -1)
        ' Reset to 0 because part IDs start at 1, so an ID from the previous build can never match
        ' a click when the list or slider is not added this time.
        ListId = 0
        SliderId = 0
        AddSubPart(New TextPartClass("Transfer", New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 200, 27, False, -1, "", True, False), 10, 5, 200, 27, 0)
        BackId = AddSubPart(New TextButtonPartClass("Back", 100, "Cancel the transfer", OwnBitmap, 910, 10, False, False), 910, 10, 100, 35, 1)
        If unr = -1 Then
            AddText("Select one of your units before opening the transfer.", 10, 40, 500)
            Exit Sub
        End If

        AddText("From: " & game.Data.UnitObj(unr).Name, 10, 40, 300)
        If tar > -1 Then
            AddText("To: " & game.Data.UnitObj(tar).Name, 10, 60, 300)
        Else
            AddText("To: click another of your units on the map", 10, 60, 300)
        End If

        ListObj = New ListClass
        Dim sel As Integer = -1
        ' The supply row carries -2 and each SF row carries its SFObj number, so the value a list
        ' click returns can go straight into SfNr.
        ListObj.add("Supply (" & Trim(Str(game.Data.UnitObj(unr).Supply)) & ")", -2)
        If SfNr = -2 Then sel = 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            ListObj.add(Trim(Str(game.Data.SFObj(sf).Qty)) & "x " & game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Name, sf)
            If SfNr = sf Then sel = ListObj.ListCount
        Next
        ListId = AddSubPart(New ListSubPartClass(ListObj, 7, 260, sel, game, False, "What to move", True, True, 0, False, 50, True, OwnBitmap, 330, 5), 330, 5, 260, 160, 0)

        Dim max As Integer
        If SfNr = -2 Then max = game.Data.UnitObj(unr).Supply
        If SfNr > -1 Then max = game.Data.SFObj(SfNr).Qty
        ' Clamps a leftover Qty to what the chosen row holds, e.g. a slider at 8 on an SF of 5
        ' becomes 5; with nothing chosen max stays 0 and Qty drops to 0.
        If Qty > max Then Qty = max
        If SfNr <> -1 Then
            SliderId = AddSubPart(New NumberSliderSubPartClass2(game, "Qty: ", "", 200, 0, max, Qty, False, 1, OwnBitmap, 610, 10), 610, 10, 200, 40, 0)
        End If
        Dim tname As String = "By land"
        If Theater = 1 Then tname = "By sea"
        If Theater = 2 Then tname = "By rail"
        TheaterId = AddSubPart(New TextButtonPartClass(tname, 100, "Which transport capacity carries it", OwnBitmap, 610, 60, False, False), 610, 60, 100, 35, 1)
        DoId = AddSubPart(New TextButtonPartClass("Transfer", 100, "", OwnBitmap, 720, 60, False, False), 720, 60, 100, 35, 1)
        ' Cost reads the target's position, so the estimate is only shown once a target, a row and
        ' a quantity above zero are all set.
        If tar > -1 And SfNr <> -1 And Qty > 0 Then
            AddText("Transport cost: " & Trim(Str(Cost())) & " of " & Trim(Str(Capacity())) & " capacity", 610, 105, 400)
        End If
        ' Message stays on screen through later rebuilds until a list click clears it or the next
        ' transfer replaces it.
        If Len(Message) > 0 Then AddText(Message, 610, 130, 400)
    End Sub

    ''' <summary>The HQ DoTransfer charges, or -1 when the move uses no capacity.</summary>
    Function PayingHq() As Integer
        ' The source is checked first, so when both units are HQs the source pays.
        If game.Data.UnitObj(game.EditObj.OrderUnit).IsHQ Then Return game.EditObj.OrderUnit
        If game.Data.UnitObj(game.EditObj.OrderTarget).IsHQ Then Return game.EditObj.OrderTarget
        Return -1
    End Function

    Function Capacity() As Integer
        Dim hq As Integer = PayingHq()
        If hq = -1 Then Return 0
        If Theater = 1 Then Return game.Data.UnitObj(hq).NavyCap
        If Theater = 2 Then Return game.Data.UnitObj(hq).AirCap
        Return game.Data.UnitObj(hq).LandCap
    End Function

    ''' <summary>The capacity DoTransfer will charge: the path cost to the target times Qty and the weight (RuleVar(33) for supply); 9999 or more when the target cannot be reached.</summary>
    Function Cost() As Integer
        Dim unr As Integer = game.EditObj.OrderUnit
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim o1 As Integer
        If Theater = 1 Then
            game.HandyFunctionsObj.MakeMovePrediction2(u.Regime, game.Data.RuleVar(1), 1, game.Data.RuleVar(78), u.X, u.Y, False, True, False, True, False, False, False, False, False, False, False, 0)
        ElseIf Theater = 2 Then
            game.HandyFunctionsObj.MakeMovePrediction2(u.Regime, game.Data.RuleVar(2), 0, game.Data.RuleVar(78), u.X, u.Y, True, True, False, True, False, False, False, False, False, False, False, 0)
        Else
            game.HandyFunctionsObj.MakeMovePrediction2(u.Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), u.X, u.Y, True, True, False, True, False, False, False, False, False, False, False, 0)
        End If
        ' Cost takes the path cost from EditObj.TempValue at the target's hex, so one of the
        ' MakeMovePrediction2 calls above must run first.
        o1 = game.EditObj.TempValue(game.Data.UnitObj(game.EditObj.OrderTarget).X, game.Data.UnitObj(game.EditObj.OrderTarget).Y)
        ' An unreachable result is passed back unchanged so the caller's >= 9999 test still sees
        ' it.
        If o1 >= 9999 Then Return o1
        If SfNr = -2 Then Return Int(o1 * Qty * game.Data.RuleVar(33))
        ' Truncated after multiplying, e.g. a path cost of 3, Qty 4 and weight 2 gives 24.
        Return Int(o1 * Qty * game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Weight)
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim a, value As Integer
        Dim d As New WindowReturnClass
        ' Parts are hit-tested in the order they were added, and only the first part containing
        ' the point handles the click.
        For a = 0 To SubPartCounter
            If x > SubPartX(a) And x < (SubPartX(a) + SubPartW(a)) AndAlso y > SubPartY(a) And y < (SubPartY(a) + SubPartH(a)) Then
                Select Case SubPartID(a)
                    Case ListId
                        value = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), 1)
                        ' Clicking the row that is already chosen, or off any row, keeps Qty;
                        ' choosing a new row resets it to 0, since the old amount may be in other
                        ' units or above the new maximum.
                        If value <> -1 And value <> SfNr Then
                            SfNr = value
                            Qty = 0
                        End If
                        Message = ""
                        dostuff()
                        d.SetFlag(True)
                    Case SliderId
                        Qty = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), b)
                        dostuff()
                        d.SetFlag(True)
                    Case TheaterId
                        ' Cycles 0, 1, 2 and back to 0 for each click.
                        Theater = (Theater + 1) Mod 3
                        dostuff()
                        d.SetFlag(True)
                    Case DoId
                        DoTransfer()
                        d.AddCommand(4, 12)
                        d.AddCommand(4, 18)
                        d.AddCommand(4, 44)
                        ' Rebuilt after the transfer so the list and limits show the source unit's
                        ' new contents.
                        dostuff()
                        d.SetFlag(True)
                    Case BackId
                        ' Back ends the order through EditObj.ClearOrder and does not rebuild this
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

    ''' <summary>Checks the order, runs DoTransfer and puts its TransferLost result in Message.</summary>
    Sub DoTransfer()
        Dim c As Integer
        ' The checks run in this order so that Cost, which indexes OrderTarget and SfNr, only runs
        ' once both are set.
        If game.EditObj.OrderTarget = -1 Then
            Message = "Click the unit to receive the transfer on the map first."
            Exit Sub
        End If
        If SfNr = -1 Or Qty < 1 Then
            Message = "Choose what to move and how much."
            Exit Sub
        End If
        c = Cost()
        If c >= 9999 Then
            Message = "The receiving unit cannot be reached."
            Exit Sub
        End If
        ' Capacity is only checked when an HQ pays; a move between two non-HQ units skips the
        ' check. E.g. a cost of 24 against LandCap 20 stops here.
        If PayingHq() > -1 And c > Capacity() Then
            Message = "Not enough transport capacity."
            Exit Sub
        End If
        game.ProcessingObj.DoTransfer(game.EditObj.OrderUnit, game.EditObj.OrderTarget, Theater, SfNr, Qty, False, True)
        Message = "Transferred " & Trim(Str(Qty)) & "."
        ' The loss figures are read from EditObj right after DoTransfer, so nothing may run in
        ' between that could change them.
        If game.EditObj.TransferLostQty > 0 Then
            If game.EditObj.TransferLostType = -2 Then
                Message &= " Lost " & Trim(Str(game.EditObj.TransferLostQty)) & " supply on the way."
            Else
                Message &= " Lost " & Trim(Str(game.EditObj.TransferLostQty)) & "x " & game.Data.SFTypeObj(game.EditObj.TransferLostType).Name & " on the way."
            End If
        End If
        If game.EditObj.TransferLostTransports > 0 Then Message &= " " & Trim(Str(game.EditObj.TransferLostTransports)) & " transports lost."
        ' The choice is cleared after each transfer, because the moved SF may no longer belong to
        ' the source unit.
        SfNr = -1
        Qty = 0
    End Sub
End Class
