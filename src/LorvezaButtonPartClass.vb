''' <summary>
''' Composes a fixed 35 by 35 button from an optional background crop, a frame bitmap, and an icon
''' from BitmapStore inset by two pixels. Paint and PaintOverlay differ only in using the
''' BUTTONSTEVE1b frame for colorized 0. For any colorized value other than 0 or 1, only the
''' background is drawn.
''' </summary>
Public Class LorvezaButtonPartClass
  Inherits SubPartClass

  Dim OwnBitmapNr As Integer
  Dim colorized As Integer

  Dim backbitmap As Bitmap
  Dim bx, by As Integer

  Public Sub New(ByVal tbmpnr As Integer, Optional ByVal tcolorized As Integer = 0, Optional ByVal tDescript As String = "", Optional ByRef tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1)
    MyBase.New(35, 35)
    OwnBitmapNr = tbmpnr
    colorized = tcolorized
    Descript = tDescript
    If IsNothing(tBackbitmap) = False Then
      ' The background is cloned, so the caller's bitmap can change afterwards without affecting
      ' it. With no bitmap given, backbitmap stays Nothing and painting skips it.
      backbitmap = CType(tBackbitmap.Clone, Bitmap)
    End If
    bx = bbx
    by = bby
  End Sub
  Public Overrides Function Paint() As Bitmap
    Dim tgr As Graphics = Graphics.FromImage(OwnBitmap)

    If IsNothing(backbitmap) = False Then
      ' bx and by pick the 35 by 35 area of the background copied to the top-left corner; for
      ' example, (70, 0) copies columns 70 to 104.
      DrawMod.DrawSimplePart2(tgr, backbitmap, New Rectangle(bx, by, 35, 35), New Rectangle(0, 0, 35, 35))
    End If

    If colorized = 0 Then
      DrawMod.DrawSimple(tgr, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1), 0, 0)
      DrawMod.DrawSimple(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 2, 2)
    ElseIf colorized = 1 Then
      DrawMod.Draw(tgr, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1), 0, 0, 0, 0, 0, 0.2)
      DrawMod.Draw(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 2, 2, 0, 0, 0, 0.4)
    End If
    tgr.Dispose()
    Return OwnBitmap
  End Function
  Public Overrides Function PaintOverlay() As Bitmap
    Dim tgr As Graphics = Graphics.FromImage(OwnBitmap)
    If IsNothing(backbitmap) = False Then
      DrawMod.DrawSimplePart2(tgr, backbitmap, New Rectangle(bx, by, 35, 35), New Rectangle(0, 0, 35, 35))
    End If


    If colorized = 0 Then
      DrawMod.DrawSimple(tgr, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1b), 0, 0)
      DrawMod.DrawSimple(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 2, 2)
    ElseIf colorized = 1 Then
      ' For colorized 1 the overlay repeats Paint's calls exactly, so both results look the same.
      DrawMod.Draw(tgr, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1), 0, 0, 0, 0, 0, 0.2)
      DrawMod.Draw(tgr, BitmapStore.GetBitmap(OwnBitmapNr), 2, 2, 0, 0, 0, 0.4)
    End If
    tgr.Dispose()
    Return OwnBitmap
  End Function
End Class
