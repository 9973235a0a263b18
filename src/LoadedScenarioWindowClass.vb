''' <summary>
''' Window 56 on screen 1, shown after a scenario (Round 0) was loaded: its name, Start (play from
''' round 1 through the game loop), Edit (the editor) and Back to the main menu.
''' </summary>
Public Class LoadedScenarioWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Ids handed back by AddSubPart for the three buttons, matched against SubPartID in
    ''' HandleMouseClick.
    ''' </summary>
    Dim StartId, EditId, BackId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND3, True, 0, False, "", True, Nothing, -1, -1)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        ' A black block at alpha 150, from y 580 to 735, sits behind the scenario name and the
        ' three buttons.
        DrawBlock(g, 50, 580, 920, 155, 0, 0, 0, 150)
        AddSubPart(New TextPartClass(game.Data.Name, New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 850, 30, False, -1, "", True, False), 85, 590, 850, 30, 0)
        StartId = AddSubPart(New TextButtonPartClass("Start", 250, "", OwnBitmap, 85, 680, False, False), 85, 680, 250, 35, 1)
        EditId = AddSubPart(New TextButtonPartClass("Edit", 250, "", OwnBitmap, 385, 680, False, False), 385, 680, 250, 35, 1)
        BackId = AddSubPart(New TextButtonPartClass("Back", 250, "", OwnBitmap, 685, 680, False, False), 685, 680, 250, 35, 1)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ReturnObj As New WindowReturnClass
        Dim i As Integer
        For i = 0 To SubPartCounter
            ' The bounds are strict, so a click exactly on a sub-part's border misses it.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Select Case SubPartID(i)
                    Case StartId
                        ' Start sets round 1, turn 0, not in a turn and editor phase -1 before the
                        ' type 3 command switches to screen 4.
                        game.Data.Round = 1
                        game.Data.Turn = 0
                        game.Data.InTurn = False
                        game.EditObj.Phase = -1
                        Call StopWave()
                        ReturnObj.AddCommand(3, 4)
                    Case EditId
                        ' Edit resets the selection to hex (0, 0) and prebuilds the 200x150 block
                        ' minimap into EditObj.MiniMap, which MiniMapPartClass can start from,
                        ' before switching to screen 2, the editor.
                        game.SelectX = 0
                        game.SelectY = 0
                        game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, False, False, True, False)
                        Call StopWave()
                        ReturnObj.AddCommand(3, 2)
                    Case BackId
                        ReturnObj.AddCommand(1, 56)
                        ReturnObj.AddCommand(2, 55)
                End Select
                ' Any hit sub-part, including the name text, sets the flag and stops the search; a
                ' miss returns with the flag unset.
                ReturnObj.SetFlag(True)
                Return ReturnObj
            End If
        Next
        Return ReturnObj
    End Function
End Class
