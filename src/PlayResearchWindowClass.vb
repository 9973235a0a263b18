''' <summary>
''' The research fields for the regime to move: which it has, what each costs, and buying one with
''' research points. Shown over the play screen (add 38) and on screen 8 (OrderType 23); Back
''' returns to the play screen.
''' </summary>
Public Class PlayResearchWindowClass
    Inherits WindowClass

    Dim ListId As Integer
    Dim ListObj As ListClass
    Dim BuyId As Integer
    Dim BackId As Integer
    ''' <summary>
    ''' ResSelected is an index into ResearchObj, or -1 for no field. Message holds the text of the
    ''' last Buy. Both fields last across rebuilds, and picking another row clears Message.
    ''' </summary>
    Dim ResSelected As Integer = -1
    Dim Message As String = ""

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' Gives the cost for the regime to move. It takes the field's PointCost entry for the
    ''' PeopleGroup of that regime's People and multiplies it by ResCostMod. Int then rounds down,
    ''' so a PointCost of 25 with a ResCostMod of 1.5 gives 37.
    ''' </summary>
    Function Cost(ByVal resnr As Integer) As Integer
        Return Int(game.Data.ResearchObj(resnr).PointCost(game.Data.PeopleObj(game.Data.RegimeObj(game.Data.Turn).People).PeopleGroup) * game.Data.ResCostMod)
    End Function

    Sub dostuff()
        Dim i As Integer
        Dim sel As Integer = -1
        Dim st As String
        Dim reg As RegimeClass = game.Data.RegimeObj(game.Data.Turn)
        NewBackGroundAndClearAll(1024, 768, -1)
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawMod.DrawBlock(g, 0, 0, 1000, 750, 0, 0, 0, 220)
            DrawMod.DrawRectangle(g, 0, 0, 999, 749, 255, 255, 255, 255, 1)
        End Using
        AddSubPart(New TextPartClass("Research", New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 300, 27, False, -1, "", True, False), 20, 15, 300, 27, 0)
        AddSubPart(New TextPartClass(reg.Name & " has " & Trim(Str(reg.ResPts)) & " research points.", New Font("Times New Roman", 16, FontStyle.Regular, GraphicsUnit.Pixel), 500, 20, False, -1, "", False, False), 20, 50, 500, 20, 0)
        BackId = AddSubPart(New TextButtonPartClass("Back", 100, "", OwnBitmap, 880, 15, False, False), 880, 15, 100, 35, 1)

        ListObj = New ListClass
        ' Every field is listed, whether researched or not. Cost is only worked out for fields the
        ' regime lacks.
        For i = 0 To game.Data.ResearchCounter
            If reg.ResField(i) Then
                st = "Researched"
            Else
                st = Trim(Str(Cost(i))) & " pts"
            End If
            ListObj.add(game.Data.ResearchObj(i).Name, i, st)
            ' The row's index is recorded after the add, so the highlight returns to the picked
            ' field on each rebuild.
            If i = ResSelected Then sel = ListObj.ListCount
        Next
        ListId = AddSubPart(New ListSubPartClass(ListObj, 30, 500, sel, game, False, "Field / Cost", True, True, 0, True, 100, True, OwnBitmap, 20, 90), 20, 90, 500, 528, 0)

        ' The description and the Buy button only appear once a field is picked, so Buy always
        ' runs with ResSelected above -1.
        If ResSelected > -1 Then
            AddSubPart(New TextPartClass(game.Data.ResearchObj(ResSelected).Name, New Font("Arial Black", 16, FontStyle.Regular, GraphicsUnit.Pixel), 440, 22, False, -1, "", True, False), 540, 90, 440, 22, 0)
            If Len(game.Data.ResearchObj(ResSelected).Text) > 0 Then AddText(game.Data.ResearchObj(ResSelected).Text, 540, 120, 440)
            BuyId = AddSubPart(New TextButtonPartClass("Research", 120, "Buy this field with research points", OwnBitmap, 540, 150, False, False), 540, 150, 120, 35, 1)
        End If
        If Len(Message) > 0 Then
            AddSubPart(New TextPartClass(Message, New Font("Times New Roman", 16, FontStyle.Regular, GraphicsUnit.Pixel), 440, 20, False, -1, "", False, False), 540, 200, 440, 20, 0)
        End If
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim a, value As Integer
        Dim d As New WindowReturnClass
        For a = 0 To SubPartCounter
            If x > SubPartX(a) And x < (SubPartX(a) + SubPartW(a)) AndAlso y > SubPartY(a) And y < (SubPartY(a) + SubPartH(a)) Then
                Select Case SubPartID(a)
                    Case ListId
                        ' The list is always clicked with button 1, whatever button was pressed.
                        value = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), 1)
                        If value > -1 Then
                            ResSelected = value
                            Message = ""
                        End If
                        ' The screen is rebuilt even when no row was hit.
                        dostuff()
                        d.SetFlag(True)
                    Case BuyId
                        Message = Buy()
                        dostuff()
                        d.SetFlag(True)
                    Case BackId
                        ' Back puts OrderType back to 0 before sending command 3 with 3.
                        game.EditObj.OrderType = 0
                        d.AddCommand(3, 3)
                        d.SetFlag(True)
                End Select
                ' Any hit part ends the loop, so only the first part under the cursor is handled.
                Return d
            End If
        Next
        Return d
    End Function

    ''' <summary>Checks the field can be bought, buys it with BuyResearch and returns the text to show.</summary>
    Function Buy() As String
        Dim res As ResearchClass = game.Data.ResearchObj(ResSelected)
        Dim reg As RegimeClass = game.Data.RegimeObj(game.Data.Turn)
        ' The checks run in order: already researched, then the first prerequisite, then the
        ' second. A prerequisite of -1 means none. The first failing check gives the message, and
        ' BuyResearch is only called when all of them pass.
        If reg.ResField(ResSelected) Then Return "Already researched."
        If res.PreReq > -1 AndAlso reg.ResField(res.PreReq) = False Then Return "Needs " & game.Data.ResearchObj(res.PreReq).Name & " first."
        If res.PreReq2 > -1 AndAlso reg.ResField(res.PreReq2) = False Then Return "Needs " & game.Data.ResearchObj(res.PreReq2).Name & " first."
        Dim r As OrderResult = game.ProcessingObj.BuyResearch(reg.People, game.Data.Turn, ResSelected)
        ' On failure, the ErrorString from BuyResearch becomes the message shown under the button.
        If r.OK = False Then Return r.ErrorString
        Return res.Name & " researched."
    End Function
End Class
