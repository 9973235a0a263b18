''' <summary>
''' The hex map seen from game.CornerX/CornerY. Columns are 53 px apart and rows 48 px, each hex a
''' 64x48 tile drawn by CustomBitmapObj.DrawHex, and a column whose map index is odd sits half a
''' row (24 px) lower. On a looping map the columns past MapWidth wrap to 0. tFlag is True for the
''' whole-map screenshot (HandyFunctions.doscreenshot), which needs no wrap.
''' </summary>
Public Class MapPartClass
    Inherits SubPartClass

    Dim game As GameClass
    Dim WholeMap As Boolean
    Dim Width As Integer
    Dim Height As Integer

    Public Sub New(ByVal w As Integer, ByVal h As Integer, ByRef tGame As GameClass, ByVal tFlag As Boolean)
        MyBase.New(w, h)
        game = tGame
        WholeMap = tFlag
        Width = w
        Height = h
    End Sub

    ''' <summary>The map column shown at view column col, or -1 when there is none.</summary>
    Private Function MapX(ByVal col As Integer) As Integer
        Dim hx As Integer = game.CornerX + col
        If game.Data.MapLoop And Not WholeMap Then
            If hx > game.Data.MapWidth Then hx = hx - (game.Data.MapWidth + 1)
            If hx < 0 Then hx = hx + game.Data.MapWidth + 1
        End If
        If hx < 0 Or hx > game.Data.MapWidth Then Return -1
        Return hx
    End Function

    ''' <summary>The view column of map column hx, or -1 when it is not in view.</summary>
    Private Function ViewCol(ByVal hx As Integer) As Integer
        Dim col As Integer = hx - game.CornerX
        If game.Data.MapLoop And Not WholeMap And col < 0 Then col = col + game.Data.MapWidth + 1
        If col < 0 Or col * 53 >= Width Then Return -1
        Return col
    End Function

    ''' <summary>Vertical offset of view column col: 24 px when its map column is odd.</summary>
    Private Function ColOffset(ByVal col As Integer) As Integer
        If (game.CornerX + col + 10) Mod 2 > 0 Then Return 24
        Return 0
    End Function

    ''' <summary>
    ''' Draws every hex whose tile meets the area, clipped to it, in the same order as a full
    ''' paint (left to right, top to bottom), so overlapping tile edges come out the same.
    ''' </summary>
    Private Sub DrawArea(ByVal area As Rectangle, ByVal alpha As Integer)
        Dim col, row, hx, hy, tx, ty As Integer
        If game.Data.MapWidth < 0 Or game.Data.MapHeight < 0 Then Exit Sub
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            g.SetClip(area)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawBlock(g, area.X, area.Y, area.Width, area.Height, 0, 0, 0, 255)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            For col = 0 To CInt(Int(Width / 53))
                tx = col * 53
                If tx + 64 > area.Left And tx < area.Right Then
                    hx = MapX(col)
                    If hx > -1 Then
                        For row = -1 To CInt(Int(Height / 48))
                            ty = row * 48 + ColOffset(col)
                            hy = game.CornerY + row
                            If ty + 48 > area.Top And ty < area.Bottom And hy >= 0 And hy <= game.Data.MapHeight Then
                                game.CustomBitmapObj.DrawHex(hx, hy, False, False, False, g, tx, ty, alpha)
                            End If
                        Next
                    End If
                End If
            Next
        End Using
    End Sub

    Public Overrides Function Paint() As Bitmap
        DrawArea(New Rectangle(0, 0, Width, Height), 255)
        Return OwnBitmap
    End Function

    ''' <summary>Redraws hex (x, y) and the edges of its neighbours, the selection at alpha.</summary>
    Public Overrides Sub PaintCoordinate(ByVal x As Integer, ByVal y As Integer, ByVal alpha As Integer)
        Dim col As Integer
        If x < 0 Or y < 0 Or x > game.Data.MapWidth Or y > game.Data.MapHeight Then Exit Sub
        col = ViewCol(x)
        If col = -1 Then Exit Sub
        DrawArea(New Rectangle(col * 53, (y - game.CornerY) * 48 + ColOffset(col), 64, 48), alpha)
    End Sub

    ''' <summary>The hex under pixel (x, y); onmap is False off the map.</summary>
    Public Overrides Function ClickMap(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Dim c As New Coordinate
        Dim col, row, u, v, d As Integer
        c.x = -1
        c.y = -1
        c.onmap = False
        If x < 0 Or y < 0 Then Return c
        ' The slanted left edge of a column's hexes is shared with the column before it, so the
        ' point is tested against both.
        For col = CInt(Int(x / 53)) - 1 To CInt(Int(x / 53))
            If col >= 0 Then
                row = CInt(Math.Floor((y - ColOffset(col)) / 48))
                u = x - col * 53
                v = y - ColOffset(col) - row * 48
                d = CInt(Int(11 * Math.Abs(v - 24) / 24))
                If u >= d And u < 64 - d And MapX(col) > -1 Then
                    c.x = MapX(col)
                    c.y = game.CornerY + row
                    If c.y >= 0 And c.y <= game.Data.MapHeight Then c.onmap = True
                    If Not c.onmap Then
                        c.x = -1
                        c.y = -1
                    End If
                    Return c
                End If
            End If
        Next
        Return c
    End Function

    ''' <summary>Moves the picture by (dx, dy) and draws the uncovered strip.</summary>
    Private Sub Shift(ByVal dx As Integer, ByVal dy As Integer)
        Dim old As Bitmap = CType(OwnBitmap.Clone, Bitmap)
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(old, dx, dy, old.Width, old.Height)
        End Using
        old.Dispose()
        ' The strip is widened by a tile so the overlapping edges are redrawn too.
        If dx < 0 Then DrawArea(New Rectangle(Width + dx - 64, 0, 64 - dx, Height), 255)
        If dx > 0 Then DrawArea(New Rectangle(0, 0, dx + 64, Height), 255)
        If dy < 0 Then DrawArea(New Rectangle(0, Height + dy - 48, Width, 48 - dy), 255)
        If dy > 0 Then DrawArea(New Rectangle(0, 0, Width, dy + 48), 255)
    End Sub

    Public Overrides Sub ShiftLeft()
        Shift(-106, 0)
    End Sub

    Public Overrides Sub ShiftRight()
        Shift(106, 0)
    End Sub

    Public Overrides Sub ShiftUp()
        Shift(0, -96)
    End Sub

    Public Overrides Sub ShiftDown()
        Shift(0, 96)
    End Sub

End Class
