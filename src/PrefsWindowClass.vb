''' <summary>
''' Bottom panel with the player's preferences. Each button flips one setting, which is saved to
''' the settings file at once.
''' </summary>
Public Class PrefsWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' PrefId holds seven ids, indices 0 to 6, in the same order as the labels built in DoStuff and
    ''' the cases in HandleMouseClick.
    ''' </summary>
    Dim PrefId(6) As Integer
    Dim DoneId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackground As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, False, "", True, tBackground, bx, by)
        DoStuff()
    End Sub

    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    Function OnOff(ByVal b As Boolean) As String
        If b Then Return "On"
        Return "Off"
    End Function

    Sub DoStuff()
        Dim i As Integer
        Dim s(6) As String

        NewBackGroundAndClearAll(1024, 200, -1)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 100)
        DrawMod.DrawTextOutline(g, "Preferences", New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel), 10, 4)
        g.Dispose()
        ' Each label shows the setting's current value, so a rebuild after a toggle shows the new
        ' state.
        With game.EditObj
            s(0) = "Sound: " & OnOff(.SoundOn)
            s(1) = "Intro sound: " & OnOff(.IntroSoundOn)
            s(2) = "Fog of war: " & OnOff(.PrefShowFOW)
            s(3) = "Combat log: " & OnOff(.PrefCombatLog)
            s(4) = "Hide air support: " & OnOff(.HideAS)
            s(5) = "Hide units: " & OnOff(.HideUnit)
            s(6) = "Hex raster: " & OnOff(.HexRasterOn)
        End With
        For i = 0 To 6
            ' The buttons are laid out four to a row. i Mod 4 picks the column, 230 pixels apart,
            ' and Int(i / 4) picks the row, 45 pixels apart. For example, i = 5 gives x = 10 + 230
            ' = 240 and y = 40 + 45 = 85.
            PrefId(i) = AddSubPart(New TextButtonPartClass(s(i), 220, "", OwnBitmap, 10 + (i Mod 4) * 230, 40 + Int(i / 4) * 45, False, False), 10 + (i Mod 4) * 230, 40 + Int(i / 4) * 45, 220, 35, 1)
        Next
        DoneId = AddSubPart(New TextButtonPartClass("Done", 140, "", OwnBitmap, 850, 150, False, False), 850, 150, 140, 35, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i As Integer
        Dim ReturnObj As New WindowReturnClass

        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                With game.EditObj
                    ' Each toggle case leaves the Select and reaches SavePrefs, the coordinate
                    ' list reset, the request with 4 and 12, and the rebuild. Done and any other
                    ' part return early, so they save nothing.
                    Select Case SubPartID(i)
                        Case PrefId(0)
                            .SoundOn = Not .SoundOn
                        Case PrefId(1)
                            .IntroSoundOn = Not .IntroSoundOn
                        Case PrefId(2)
                            .PrefShowFOW = Not .PrefShowFOW
                        Case PrefId(3)
                            .PrefCombatLog = Not .PrefCombatLog
                        Case PrefId(4)
                            .HideAS = Not .HideAS
                        Case PrefId(5)
                            .HideUnit = Not .HideUnit
                        Case PrefId(6)
                            .HexRasterOn = Not .HexRasterOn
                        Case DoneId
                            ReturnObj.AddCommand(1, 5)
                            ReturnObj.AddCommand(2, 20)
                            ReturnObj.SetFlag(True)
                            Return ReturnObj
                        ' A hit on a part that is no button returns with the flag false.
                        Case Else
                            ReturnObj.SetFlag(False)
                            Return ReturnObj
                    End Select
                    .SavePrefs()
                End With
                game.EditObj.TempCoordList = New CoordList
                ReturnObj.AddCommand(4, 12)
                DoStuff()
                ReturnObj.SetFlag(True)
                Return ReturnObj
            End If
        Next
        ReturnObj.SetFlag(False)
        Return ReturnObj
    End Function

End Class
