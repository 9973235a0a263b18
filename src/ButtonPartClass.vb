''' <summary>
''' Builds a button image on the inherited OwnBitmap, either from a stored bitmap number or from a
''' supplied Bitmap. The number constructor records the source, an optional target size and a
''' colorized mode. Paint and PaintOverlay then choose a DrawMod call from that mode and from
''' whether resizex is -1. The Bitmap constructor sets overrule, so both paint methods return its
''' copy untouched.
''' </summary>
Public Class ButtonPartClass
    Inherits SubPartClass

    Dim OwnBitmapNr As Integer
    Dim colorized As Integer
    Dim overrule As Boolean

    Dim resizex As Integer
    Dim resizey As Integer

    Public Sub New(ByVal tbmpnr As Integer, Optional ByVal tcolorized As Integer = 0, Optional ByVal tDescript As String = "", Optional ByVal tResizeX As Integer = -1, Optional ByVal tresizeY As Integer = -1)
        ' The part starts at the stored bitmap's own size. Resize then changes it only when both
        ' target values are given, that is, each is 0 or more.
        MyBase.New(BitmapStore.GetWidth(tbmpnr), BitmapStore.Getheight(tbmpnr))
        If tResizeX > -1 And tresizeY > -1 Then
            Resize(tResizeX, tresizeY)
        End If
        OwnBitmapNr = tbmpnr
        overrule = False
        colorized = tcolorized
        Descript = tDescript
        ' resizex is kept even when only it was given, and the paint methods test resizex alone to
        ' pick the scaled path.
        resizex = tResizeX
        resizey = tresizeY
    End Sub
    Public Sub New(ByVal tbmpnr As Bitmap, Optional ByVal tDescript As String = "")
        MyBase.New(tbmpnr.Width, tbmpnr.Height)
        ' Clone gives the part its own copy, so later edits to the caller's bitmap do not reach
        ' OwnBitmap. colorized and OwnBitmapNr stay at their defaults here.
        OwnBitmap = CType(tbmpnr.Clone, Bitmap)
        overrule = True
        Descript = tDescript
    End Sub
    Public Overrides Function Paint() As Bitmap
        ' Drawing goes straight onto the shared OwnBitmap without clearing it first, and that same
        ' instance is returned to the caller.
        Dim tgr As Graphics = Graphics.FromImage(OwnBitmap)
        If overrule = False Then
            ' colorized selects the DrawMod arguments. A value outside 0 to 4 draws nothing and
            ' returns OwnBitmap as it was.
            If colorized = 0 Then
                If resizex = -1 Then
                    DrawMod.DrawSimple(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0)
                Else
                    DrawMod.DrawSCaled(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey)
                End If
            ElseIf colorized = 1 Then
                If resizex = -1 Then
                    DrawMod.Draw(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0, 0, 0, 0.2)
                Else
                    ' The scaled call gets both the target size (resizex, resizey) and the source
                    ' size read back from BitmapStore.
                    DrawMod.DrawScaledColorized(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), 0, 0, 0, 1)
                End If
            ElseIf colorized = 2 Then
                If resizex = -1 Then
                    DrawMod.Draw(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0, 0, 0, 0.5)
                Else
                    ' Modes 2, 3 and 4 pass identical arguments when scaled, so they differ only
                    ' on the unscaled path.
                    DrawMod.DrawScaledColorized(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -1, -1, -1, 1)
                End If
            ElseIf colorized = 3 Then
                If resizex = -1 Then
                    DrawMod.Draw(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, -0.3, -0.3, -0.3, 1)
                Else
                    DrawMod.DrawScaledColorized(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -1, -1, -1, 1)
                End If
            ElseIf colorized = 4 Then
                If resizex = -1 Then
                    DrawMod.Draw(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, -0.6, -0.6, -0.6, 1)
                Else
                    DrawMod.DrawScaledColorized(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -1, -1, -1, 1)
                End If
            End If
        End If
        ' Only the Graphics is disposed; OwnBitmap stays with the part for later calls.
        tgr.Dispose()
        Return OwnBitmap
    End Function
    Public Overrides Function PaintOverlay() As Bitmap
        Dim tgr As Graphics = Graphics.FromImage(OwnBitmap)
        If overrule = False Then
            ' Only modes 0, 1 and 3 are handled here. For modes 2 and 4, PaintOverlay draws
            ' nothing and returns OwnBitmap as last painted.
            If colorized = 0 Then
                If resizex = -1 Then
                    DrawMod.Draw(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0.3, 0.3, 0.3, 1)
                Else
                    DrawMod.DrawScaledColorized(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), 1, 0, 0, 1)
                End If
            ElseIf colorized = 1 Then
                If resizex = -1 Then
                    DrawMod.Draw(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0, 0, 0, 1)
                Else
                    DrawMod.DrawScaledColorized(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), 0, 0, 0, 1)
                End If
            ElseIf colorized = 3 Then
                If resizex = -1 Then
                    DrawMod.Draw(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0, 0, 0, 1)
                Else
                    DrawMod.DrawScaledColorized(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -1, -1, -1, 1)
                End If
            End If
        End If
        tgr.Dispose()
        Return OwnBitmap
    End Function
End Class
