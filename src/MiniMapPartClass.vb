''' <summary>
''' The whole map shrunk into w x h by CustomBitmapObj.MakeMiniMap, with the main map's view drawn
''' as a rectangle. tHidden leaves the units out. tFlag1 draws real hexes (a copy of
''' EditObj.StratMap, built when missing) instead of coloured blocks. tFlag2 starts from the
''' prebuilt picture (StratMap, or EditObj.MiniMap for blocks) and only adds shading and units. A
''' click selects the hex under it and centres the main map there.
''' </summary>
Public Class MiniMapPartClass
    Inherits SubPartClass

    Dim game As GameClass
    Dim HideUnits As Boolean
    Dim RealHex As Boolean
    Dim Predrawn As Boolean
    Dim Width As Integer
    Dim Height As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tHidden As Boolean, ByVal w As Integer, ByVal h As Integer, ByVal tFlag1 As Boolean, ByVal tFlag2 As Boolean)
        MyBase.New(w, h)
        game = tGame
        HideUnits = tHidden
        RealHex = tFlag1
        Predrawn = tFlag2
        Width = w
        Height = h
    End Sub

    ''' <summary>Cell size and margins as MakeMiniMap lays out the map.</summary>
    Private Sub GetCell(ByRef cell As Single, ByRef mx As Integer, ByRef my As Integer)
        Dim hw, hh As Single
        hw = Width / (game.Data.MapWidth + 1)
        hh = Height / (game.Data.MapHeight + 1)
        mx = 0
        my = 0
        If hw > hh Then mx = CInt((Width / 2) - (hh / hw * (Width / 2)))
        If hh > hw Then my = CInt((Height / 2) - (hw / hh * (Height / 2)))
        cell = Math.Min(hw, hh)
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim pre As Bitmap = Nothing
        Dim cell As Single
        Dim mx, my As Integer
        If RealHex Then
            If game.EditObj.StratMap Is Nothing Then
                game.EditObj.StratMap = DrawMod.NewBitmap(Width, Height)
                game.CustomBitmapObj.MakeMiniMap(game.EditObj.StratMap, Width, Height, False, True, False, False)
            End If
            pre = game.EditObj.StratMap
        ElseIf Predrawn Then
            pre = game.EditObj.MiniMap
        End If
        If pre IsNot Nothing AndAlso (pre.Width <> Width Or pre.Height <> Height) Then pre = Nothing
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            If pre IsNot Nothing Then
                g.DrawImage(pre, 0, 0, Width, Height)
            Else
                DrawMod.Clear(g, 0, 0, 0, 255)
            End If
        End Using
        If pre IsNot Nothing Then
            game.CustomBitmapObj.MakeMiniMap(OwnBitmap, Width, Height, Not HideUnits, RealHex, True, True)
        Else
            game.CustomBitmapObj.MakeMiniMap(OwnBitmap, Width, Height, Not HideUnits, RealHex, True, False)
        End If
        If game.Data.MapWidth < 0 Or game.Data.MapHeight < 0 Then Return OwnBitmap
        ' The main map's view: (ScreenWidth-220) x (ScreenHeight-265), 53 x 48 px per hex.
        GetCell(cell, mx, my)
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawMod.DrawRectangle(g, CInt(mx + game.CornerX * cell), CInt(my + game.CornerY * cell), CInt((game.ScreenWidth - 220) / 53 * cell), CInt((game.ScreenHeight - 265) / 48 * cell), 255, 255, 255, 255, 1)
        End Using
        Return OwnBitmap
    End Function

    ''' <summary>Selects the hex under (x, y) and centres the map on it; returns its x or -1.</summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim cell As Single
        Dim mx, my, cx, cy As Integer
        If game.Data.MapWidth < 0 Or game.Data.MapHeight < 0 Then Return -1
        GetCell(cell, mx, my)
        cx = CInt(Int((x - mx) / cell))
        If cx < 0 Or cx > game.Data.MapWidth Then Return -1
        ' Even columns start half a cell above the row top, as MakeMiniMap draws them.
        If (cx + 10) Mod 2 > 0 Then
            cy = CInt(Int((y - my) / cell))
        Else
            cy = CInt(Int((y - my + cell / 2) / cell))
        End If
        If cy < 0 Or cy > game.Data.MapHeight Then Return -1
        game.SelectX = cx
        game.SelectY = cy
        game.HandyFunctionsObj.SetcornerXY2()
        Paint()
        Return cx
    End Function

End Class
