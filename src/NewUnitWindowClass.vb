''' <summary>
''' Bottom panel that raises a new unit or HQ at the selected location of the regime whose turn it
''' is, for RuleVar(46) or RuleVar(47) political points.
''' </summary>
Public Class NewUnitWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' UnitId and HqId are reset to 0 on each rebuild and stay 0 when their button is missing or
    ''' shown disabled.
    ''' </summary>
    Dim UnitId As Integer
    Dim HqId As Integer
    Dim DoneId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackground As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, False, "", True, tBackground, bx, by)
        DoStuff()
    End Sub

    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole panel from the current selection and points: it clears all sub-parts,
    ''' draws the prompt or heading, then adds the buttons. It runs from the constructor, from
    ''' DoRefresh and after each raised unit.
    ''' </summary>
    Sub DoStuff()
        Dim loc As Integer = -1
        ' Points are those of the regime whose turn it is, read fresh on every rebuild.
        Dim pts As Integer = game.Data.RegimeObj(game.Data.Turn).ResPts

        NewBackGroundAndClearAll(1024, 200, -1)
        UnitId = 0
        HqId = 0
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 100)
        ' A location counts only if the selected hex belongs to the regime in turn; otherwise loc
        ' stays -1 and only the prompt and Done are shown.
        If game.SelectX > -1 And game.SelectY > -1 Then
            If game.Data.HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Then loc = game.Data.HexObj(game.SelectX, game.SelectY).Location
        End If
        If loc = -1 Then
            DrawMod.DrawTextOutline(g, "New unit: select one of your locations on the map.", New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel), 10, 4)
        Else
            DrawMod.DrawTextOutline(g, "New unit at " & game.Data.LocObj(loc).Name & " - you have " & Trim(Str(pts)) & " political points", New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel), 10, 4)
            ' With 30 points and RuleVar(46) at 25 the button is live; with 20 a disabled button
            ' carrying the "Not enough political points" text is added instead, and its id is not
            ' kept.
            If pts >= game.Data.RuleVar(46) Then
                UnitId = AddSubPart(New TextButtonPartClass("New Unit (" & Trim(Str(game.Data.RuleVar(46))) & " PP)", 200, "", OwnBitmap, 10, 40, False, False), 10, 40, 200, 35, 1)
            Else
                AddSubPart(New TextButtonPartClass("New Unit (" & Trim(Str(game.Data.RuleVar(46))) & " PP)", 200, "Not enough political points", OwnBitmap, 10, 40, True, False), 10, 40, 200, 35, 1)
            End If
            If pts >= game.Data.RuleVar(47) Then
                HqId = AddSubPart(New TextButtonPartClass("New HQ (" & Trim(Str(game.Data.RuleVar(47))) & " PP)", 200, "", OwnBitmap, 220, 40, False, False), 220, 40, 200, 35, 1)
            Else
                AddSubPart(New TextButtonPartClass("New HQ (" & Trim(Str(game.Data.RuleVar(47))) & " PP)", 200, "Not enough political points", OwnBitmap, 220, 40, True, False), 220, 40, 200, 35, 1)
            End If
        End If
        ' Done is added in every case, with or without a location.
        DoneId = AddSubPart(New TextButtonPartClass("Done", 140, "", OwnBitmap, 850, 150, False, False), 850, 150, 140, 35, 1)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i As Integer
        Dim r As OrderResult
        Dim ReturnObj As New WindowReturnClass

        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Select Case SubPartID(i)
                    Case UnitId, HqId
                        ' The HQ flag is True only when the clicked id is HqId; the returned Data
                        ' becomes the selected unit and the temporary coordinate list starts
                        ' empty.
                        r = game.ProcessingObj.NewUnit(game.SelectX, game.SelectY, SubPartID(i) = HqId, game.Data.Turn)
                        game.EditObj.UnitSelected = r.Data
                        game.EditObj.TempCoordList = New CoordList
                        ' Type 4 commands ask for refreshes; MainEditScreenClass maps 12 to its
                        ' map window and 18 and 44 to its panel.
                        ReturnObj.AddCommand(4, 12)
                        ReturnObj.AddCommand(4, 18)
                        ReturnObj.AddCommand(4, 44)
                        ' The rebuild shows the lowered points, so a button can turn disabled
                        ' after a purchase.
                        DoStuff()
                    Case DoneId
                        ReturnObj.AddCommand(1, 5)
                        ReturnObj.AddCommand(2, 20)
                    ' A hit on a sub-part that is not a live button, such as a disabled one,
                    ' returns with the flag False.
                    Case Else
                        ReturnObj.SetFlag(False)
                        Return ReturnObj
                End Select
                ReturnObj.SetFlag(True)
                Return ReturnObj
            End If
        Next
        ReturnObj.SetFlag(False)
        Return ReturnObj
    End Function

End Class
