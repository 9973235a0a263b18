''' <summary>
''' Screen 5: fights out game.TempCombat, which the caller has set up with Init, writes the result
''' into the game with EndBattle and shows it until the player returns to screen 3.
''' </summary>
Public Class CombatScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.BACKGROUND1)
        Game.TempCombat.DoBattle()
        Game.TempCombat.EndBattle()
        ' The constructor fights the whole battle before any window exists: DoBattle, then
        ' EndBattle, so the result window reads a finished combat that is already written into the
        ' game. The window is centred, so on a 1280x1024 screen it lands at (128, 128).
        AddWindow(New CombatResultWindowClass(tGame), (Game.ScreenWidth - 1024) / 2, (Game.ScreenHeight - 768) / 2, 1024, 768)
    End Sub
End Class

''' <summary>
''' The result of game.TempCombat after EndBattle: who won, each side's troops by SF type with
''' their start strength and losses, and the battle text when PrefCombatLog is on. OK clears the
''' battle and returns to screen 3.
''' </summary>
Public Class CombatResultWindowClass
    Inherits WindowClass

    Dim OkId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, -1, False, 0, False, "", True, Nothing, -1, -1)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim t As String
        Dim c As Integer
        ' A translucent black panel (alpha 170) is painted straight onto OwnBitmap as the backdrop
        ' for every sub-part added below.
        DrawMod.DrawBlock(g, 100, 60, 824, 650, 0, 0, 0, 170)

        With game.TempCombat
            ' BattleEnded 1 means the attacker won and 2 that the defender held; any other value,
            ' 0 included, is reported as both sides destroyed.
            If .BattleEnded = 1 Then
                t = "ATTACKER WAS VICTORIOUS"
            ElseIf .BattleEnded = 2 Then
                t = "DEFENDER STOOD FIRM"
            Else
                t = "BOTH SIDES WERE DESTROYED"
            End If
            AddSubPart(New TextPartClass("BATTLE AT " & Trim(Str(.CombatTarget.x)) & "," & Trim(Str(.CombatTarget.y)) & ": " & t, New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 800, 27, True, -1, "", True, False), 112, 75, 800, 27, 0)
            ' SideList(1) fills the left column at x 112 and SideList(0) the right one at x 522;
            ' each is 390 wide, which leaves a 20 pixel gap.
            AddSubPart(New ListSubPartClass(SideList(1), 12, 390, -1, game, True, "ATTACKER: " & UCase(RegimeName(.AttackerRegime)), True, False, 0, False, 50, True, OwnBitmap, 112, 120), 112, 120, 390, 240, 0)
            AddSubPart(New ListSubPartClass(SideList(0), 12, 390, -1, game, True, "DEFENDER: " & UCase(RegimeName(.DefenderRegime)), True, False, 0, False, 50, True, OwnBitmap, 522, 120), 522, 120, 390, 240, 0)

            ' The summary sentence comes first and each BattleString from 0 to BattleCounter
            ' follows on its own line. A line break is added only once t holds text, so empty
            ' leading entries add no blank lines.
            t = game.EditObj.CombatOneSentence
            For c = 0 To .BattleCounter
                If Len(t) > 0 Then t &= vbCrLf
                t &= .BattleString(c)
            Next
            ' Trim removes only spaces, so the report area is left out only when the text is empty
            ' or all spaces.
            If Len(Trim(t)) > 0 Then
                AddSubPart(New TextAreaClass(game, 800, 14, Nothing, "BATTLE REPORT", True, t, Color.White, 0, 16, OwnBitmap, 112, 380), 112, 380, 800, 272, 0)
            End If
        End With
        OkId = AddSubPart(New TextButtonPartClass("OK", 100, "", OwnBitmap, 462, 660), 462, 660, 100, 35, 1)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' A negative regime index shows as "neutral" and never indexes RegimeObj.
    ''' </summary>
    Private Function RegimeName(ByVal reg As Integer) As String
        If reg < 0 Then Return "neutral"
        Return game.Data.RegimeObj(reg).Name
    End Function

    ''' <summary>
    ''' One row per SF type of the side (IAttacker 1 or 0): troops at the start and troops killed.
    ''' </summary>
    Private Function SideList(ByVal attacker As Integer) As ListClass
        Dim l As New ListClass
        Dim sf, c, start, dead As Integer
        Dim t As String
        ' "TYPE" plus 20 spaces puts START at column 24 and LOSS at column 30, the same columns
        ' the rows below are padded to.
        l.add("TYPE" & Space(20) & "START LOSS", -1)
        For sf = 0 To game.Data.SFTypeCounter
            start = 0
            dead = 0
            ' Every combat entry is scanned once per SF type. An entry counts toward start when
            ' its side and type match, and toward dead when IKilled is above 0.
            For c = 0 To game.TempCombat.ICounter
                If game.TempCombat.IList(c).IAttacker = attacker And game.TempCombat.IList(c).ISFType = sf Then
                    start += 1
                    If game.TempCombat.IList(c).IKilled > 0 Then dead += 1
                End If
            Next
            ' Types this side had no troops of get no row. With a name such as "Infantry" (8
            ' characters), 16 spaces pad it to 24, then "12" makes 26 characters, 4 more spaces
            ' reach 30, and "3" follows.
            If start > 0 Then
                t = Left(game.Data.SFTypeObj(sf).Name, 20)
                t &= Space(24 - Len(t)) & Trim(Str(start))
                t &= Space(30 - Len(t)) & Trim(Str(dead))
                l.add(t, sf)
            End If
        Next
        Return l
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim a As Integer
        Dim d As New WindowReturnClass
        For a = 0 To SubPartCounter
            ' The point must lie strictly inside a sub-part, edges excluded; the first sub-part
            ' that holds it takes the click and the method returns at once.
            If x > SubPartX(a) And x < (SubPartX(a) + SubPartW(a)) AndAlso y > SubPartY(a) And y < (SubPartY(a) + SubPartH(a)) Then
                Select Case SubPartID(a)
                    Case OkId
                        ' TempCombat is set to Nothing here, so nothing may read it after OK. The
                        ' running order's tints are also cleared before the screen changes.
                        game.TempCombat = Nothing
                        game.EditObj.ClearOrder()
                        d.AddCommand(3, 3)
                        d.SetFlag(True)
                    Case Else
                        ' The other sub-parts, such as the side lists and the report, get the
                        ' click in their own coordinates.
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
