''' <summary>
''' Window 50 on screen 1: a new map of the chosen size (10 to 200 hexes each way) whose every hex
''' gets a landscape type drawn at random, then the editor. Back returns to the main menu.
''' </summary>
Public Class RandomScenarioWindowClass
    Inherits WindowClass

    Dim WidthId, HeightId, CreateId, BackId As Integer
    ''' <summary>
    ''' The size starts at 20 by 20 and changes only through the sliders, which range from 10 to
    ''' 200.
    ''' </summary>
    Dim MapW As Integer = 20
    Dim MapH As Integer = 20

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND3, True, 0, False, "", True, Nothing, -1, -1)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 50, 580, 920, 155, 0, 0, 0, 150)
        DrawText(g, "Random Scenario", New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel), 85, 585)
        WidthId = AddSubPart(New NumberSliderSubPartClass2(game, "Width ", " hexes", 400, 10, 200, MapW, False, 1, OwnBitmap, 85, 610), 85, 610, 400, 40, 0)
        HeightId = AddSubPart(New NumberSliderSubPartClass2(game, "Height ", " hexes", 400, 10, 200, MapH, False, 1, OwnBitmap, 535, 610), 535, 610, 400, 40, 0)
        CreateId = AddSubPart(New TextButtonPartClass("Create", 250, "", OwnBitmap, 85, 680, False, False), 85, 680, 250, 35, 1)
        BackId = AddSubPart(New TextButtonPartClass("Back", 250, "", OwnBitmap, 685, 680, False, False), 685, 680, 250, 35, 1)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ReturnObj As New WindowReturnClass
        Dim i As Integer
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Select Case SubPartID(i)
                    Case WidthId
                        ' The slider's Click returns its new value, and the flag is set for the
                        ' changed part.
                        MapW = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                    Case HeightId
                        MapH = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                    Case CreateId
                        ' The wait cursor stays up while NewScenario builds the map and is
                        ' restored afterwards.
                        game.FormRef.Cursor = Cursors.WaitCursor
                        InitialMenuWindowClass.NewScenario(game, MapW, MapH, True)
                        game.FormRef.Cursor = Cursors.Default
                        ' Sound is stopped before screen 2 is requested.
                        Call StopWave()
                        ReturnObj.AddCommand(3, 2)
                    Case BackId
                        ReturnObj.AddCommand(1, 50)
                        ReturnObj.AddCommand(2, 55)
                End Select
                ' Every hit part returns with the flag true. A click outside every part returns
                ' without setting the flag.
                ReturnObj.SetFlag(True)
                Return ReturnObj
            End If
        Next
        Return ReturnObj
    End Function
End Class
