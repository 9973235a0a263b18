''' <summary>
''' Screen 8: the subformations of the selected unit, where one can be disbanded or upgraded with
''' the supply of the unit's HQ. Back returns to the play screen.
''' </summary>
Public Class SFWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' ListId and the other id fields hold the values AddSubPart returned during the last rebuild.
    ''' HandleMouseClick matches SubPartID against them, so every rebuild must set them again.
    ''' </summary>
    Dim ListId As Integer
    Dim ListObj As ListClass
    Dim SliderId As Integer
    Dim DisbandId As Integer
    Dim UpgradeId As Integer
    Dim BackId As Integer
    ''' <summary>
    ''' Qty is the slider value and lives across rebuilds. dostuff clamps it to the current maximum.
    ''' It goes back to 0 when another subformation is picked or after an upgrade.
    ''' </summary>
    Dim Qty As Integer
    ''' <summary>
    ''' Message is the result of the last Disband or Upgrade. It stays on screen until a new pick in
    ''' the list clears it.
    ''' </summary>
    Dim Message As String = ""

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Overloads Sub AddText(ByVal s As String, ByVal x As Integer, ByVal y As Integer)
        AddSubPart(New TextPartClass(s, New Font("Times New Roman", 16, FontStyle.Regular, GraphicsUnit.Pixel), 440, 20, False, -1, "", False, False), x, y, 440, 20, 0)
    End Sub

    ''' <summary>The unit's HQ, or the unit itself when it is an HQ.</summary>
    Function Hq() As Integer
        Dim unr As Integer = game.EditObj.UnitSelected
        If game.Data.UnitObj(unr).IsHQ Then Return unr
        Return game.Data.UnitObj(unr).HQ
    End Function

    Sub dostuff()
        Dim i, sf, max As Integer
        Dim sel As Integer = -1
        Dim unr As Integer = game.EditObj.UnitSelected
        ' This clears every sub-part, so each rebuild adds all parts again and gets fresh ids for
        ' them.
        NewBackGroundAndClearAll(1024, 768, -1)
        ' The ids of the optional parts are reset before the rebuild. They get a value again only
        ' if their part is added below.
        SliderId = 0
        DisbandId = 0
        UpgradeId = 0
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawMod.DrawBlock(g, 0, 0, 1024, 768, 0, 0, 0, 220)
            DrawMod.DrawRectangle(g, 0, 0, 1023, 767, 255, 255, 255, 255, 1)
        End Using
        AddSubPart(New TextPartClass("Subformations", New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 300, 27, False, -1, "", True, False), 20, 15, 300, 27, 0)
        BackId = AddSubPart(New TextButtonPartClass("Back", 100, "", OwnBitmap, 900, 15, False, False), 900, 15, 100, 35, 1)
        ' With no unit selected, only the title, Back and this line are shown. The method exits
        ' before the Message line.
        If unr = -1 Then
            AddText("No unit selected.", 20, 50)
            Exit Sub
        End If
        AddText(game.Data.UnitObj(unr).Name, 20, 50)

        ListObj = New ListClass
        ' The loop runs to SFCount inclusive. Each row reads as "Qty x type name" with readiness
        ' and experience beside it, and its item value is the subformation index.
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            ListObj.add(Trim(Str(game.Data.SFObj(sf).Qty)) & "x " & game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Name, sf, "Rdn " & Trim(Str(game.Data.SFObj(sf).Rdn)) & " Xp " & Trim(Str(game.Data.SFObj(sf).Xp)))
            ' sel takes ListCount just after the add and passes it to the list part as its
            ' selection. It stays -1 when SFSelected is not in this unit, which hides all the
            ' controls below.
            If sf = game.EditObj.SFSelected Then sel = ListObj.ListCount
        Next
        ListId = AddSubPart(New ListSubPartClass(ListObj, 30, 500, sel, game, False, "Subformation", True, True, 0, True, 120, True, OwnBitmap, 20, 90), 20, 90, 500, 528, 0)

        ' sf now holds the selected subformation. It is only used under sel > -1, which guarantees
        ' that it belongs to this unit.
        sf = game.EditObj.SFSelected
        If sel > -1 Then
            DisbandId = AddSubPart(New TextButtonPartClass("Disband", 100, "Disband this subformation", OwnBitmap, 540, 90, False, True), 540, 90, 100, 35, 1)
            If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).UpgradeToo > -1 Then
                AddText("Upgrades to " & game.Data.SFTypeObj(game.Data.SFTypeObj(game.Data.SFObj(sf).Type).UpgradeToo).Name, 540, 140)
                ' The slider range is CanUpgradeMax clamped to the range 0 to the subformation's
                ' Qty. For example, if the HQ can pay for 7 and the subformation has 5, max is 5,
                ' and a slider left at 6 drops to 5.
                max = game.HandyFunctionsObj.CanUpgradeMax(sf, unr, Hq())
                If max > game.Data.SFObj(sf).Qty Then max = game.Data.SFObj(sf).Qty
                If max < 0 Then max = 0
                If Qty > max Then Qty = max
                SliderId = AddSubPart(New NumberSliderSubPartClass2(game, "Upgrade: ", "", 220, 0, max, Qty, False, 1, OwnBitmap, 540, 165), 540, 165, 220, 40, 0)
                UpgradeId = AddSubPart(New TextButtonPartClass("Upgrade", 100, "", OwnBitmap, 780, 165, False, False), 780, 165, 100, 35, 1)
                ' The cost line appears only for a positive Qty with a cost other than -1. Because
                ' And does not short-circuit, the cost is still computed when Qty is 0.
                If Qty > 0 And game.HandyFunctionsObj.CanUpgradeCost(sf, unr, Qty) > -1 Then AddText("Costs " & Trim(Str(game.HandyFunctionsObj.CanUpgradeCost(sf, unr, Qty))) & " supply of the HQ.", 540, 210)
            End If
        End If
        If Len(Message) > 0 Then AddText(Message, 540, 240)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim a, value As Integer
        Dim d As New WindowReturnClass
        For a = 0 To SubPartCounter
            If x > SubPartX(a) And x < (SubPartX(a) + SubPartW(a)) AndAlso y > SubPartY(a) And y < (SubPartY(a) + SubPartH(a)) Then
                Select Case SubPartID(a)
                    Case ListId
                        ' The list is always clicked as button 1. It returns the clicked
                        ' subformation index, or -1 for a miss or a scroll. The panel is rebuilt
                        ' in either case.
                        value = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), 1)
                        If value > -1 Then
                            game.EditObj.SFSelected = value
                            Qty = 0
                            Message = ""
                        End If
                        dostuff()
                        d.SetFlag(True)
                    Case SliderId
                        ' The slider's Click result becomes the new Qty. It is clamped again in
                        ' dostuff.
                        Qty = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), b)
                        dostuff()
                        d.SetFlag(True)
                    Case DisbandId
                        ' After disbanding, the selection is cleared, so the rebuild shows no
                        ' Disband or Upgrade controls.
                        game.ProcessingObj.DoDisband(game.EditObj.UnitSelected, game.EditObj.SFSelected)
                        game.EditObj.SFSelected = -1
                        Message = "Disbanded."
                        dostuff()
                        d.SetFlag(True)
                    Case UpgradeId
                        Message = Upgrade()
                        dostuff()
                        d.SetFlag(True)
                    Case BackId
                        ' This is the same command the stats window's Back sends.
                        d.AddCommand(3, 3)
                        d.SetFlag(True)
                End Select
                ' Only the first part hit handles the click. A click outside every part returns an
                ' empty result.
                Return d
            End If
        Next
        Return d
    End Function

    ''' <summary>Checks the upgrade, runs DoUpgrade and returns the text to show.</summary>
    Function Upgrade() As String
        Dim unr As Integer = game.EditObj.UnitSelected
        Dim sf As Integer = game.EditObj.SFSelected
        ' The checks run in order: an HQ to pay, an upgrade available for one item (a cost of -1
        ' means none), then the slider. This lets a zero slider be told apart from an HQ short of
        ' supply.
        If Hq() = -1 Then Return "The unit has no HQ to pay the upgrade."
        If game.HandyFunctionsObj.CanUpgradeCost(sf, unr, 1) = -1 Then Return "This subformation cannot be upgraded yet."
        If Qty < 1 Then
            If game.HandyFunctionsObj.CanUpgradeMax(sf, unr, Hq()) < 1 Then Return "The HQ has too little supply."
            Return "Set how many to upgrade."
        End If
        ' The HQ found by Hq pays. Clearing the selection and Qty afterwards leaves the rebuilt
        ' screen with nothing selected.
        game.ProcessingObj.DoUpgrade(unr, sf, Qty, Hq())
        game.EditObj.SFSelected = -1
        Qty = 0
        Return "Upgraded."
    End Function
End Class
