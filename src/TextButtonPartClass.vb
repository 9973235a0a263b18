' Renders a text button 35 pixels high into the bitmap held by the base part, with a normal look
' from Paint and a highlighted look from PaintOverlay. The constructor stores the label, the
' width, an optional copy of a background bitmap with the offset where the button sits on it, and
' flags for the inactive and red styles. Each paint first copies the matching patch of background,
' then stretches a three-slice skin across the width, then draws the label with a one-pixel black
' outline and a white fill. PaintOverlay hands inactive buttons back to Paint, so they never get
' the highlight skin.
Option Strict On
Imports System.Drawing.Drawing2D

Public Class TextButtonPartClass
    Inherits SubPartClass
    ''' <summary>
    ''' The size is given in pixels, so the label stays 13 pixels tall whatever the device DPI.
    ''' </summary>
    Dim ourfont As New System.Drawing.Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)
    Dim overrule As Boolean = False

    Sub New(ByVal buttontext As String, ByVal twidth As Integer, Optional ByVal tDescript As String = "", Optional ByRef tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tinactive As Boolean = False, Optional ByVal tred As Boolean = False)
        MyBase.New(twidth, 35)
        Descript = tDescript
        If IsNothing(tBackbitmap) = False Then
            ' A cloned copy is kept, so the button does not depend on the caller's bitmap after
            ' construction.
            backbitmap = CType(tBackbitmap.Clone, Bitmap)
        End If
        ' These offsets are only read when a background bitmap was given.
        bx = bbx
        by = bby
        buttext = buttontext
        width = twidth
        height = 35
        inactive = tinactive
        red = tred
    End Sub


    Public Overrides Function Paint() As Bitmap

        Dim g As Graphics, x As Integer, y As Integer
        Dim tsize As SizeF = New SizeF
        g = Graphics.FromImage(OwnBitmap)
        If IsNothing(backbitmap) = False Then
            ' This copies the background area of button size at (bx, by) to the part's origin, so
            ' the button sits over what lies behind it.
            DrawMod.DrawSimplePart2(g, backbitmap, New Rectangle(bx, by, width, height), New Rectangle(0, 0, width, height))
        End If
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        g.TextContrast = 1
        If red = True Then
            ' This is a three-slice skin: a 7-pixel source column is stretched over the middle
            ' from x 7 to width-7, and then 7-pixel caps are drawn at each end. For a width of
            ' 100, the middle covers 86 pixels and the right cap starts at 93. The layout assumes
            ' a width of at least 14.
            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.REDBUTTON), New Rectangle(37, 0, 7, 35), New Rectangle(7, 0, width - 14, 35))
            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.REDBUTTON), New Rectangle(0, 0, 7, 35), New Rectangle(0, 0, 7, 35))
            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.REDBUTTON), New Rectangle(87, 0, 7, 35), New Rectangle(width - 7, 0, 7, 35))
        Else
            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1), New Rectangle(7, 0, 7, 35), New Rectangle(7, 0, width - 14, 35))
            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1), New Rectangle(0, 0, 7, 35), New Rectangle(0, 0, 7, 35))
            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1), New Rectangle(29, 0, 7, 35), New Rectangle(width - 7, 0, 7, 35))
        End If
        ' The label is drawn four times in black, shifted one pixel up, down, right and left, and
        ' then in white at the centre, which gives it an outline. Take a 40x15.4 text size in a
        ' 100-wide button. Then x is 30, and the centre y is CInt(9.8) = 10.
        tsize = g.MeasureString(buttext, ourfont)
        x = CInt((width - tsize.Width) / 2)
        y = CInt((height - tsize.Height) / 2 - 1)
        DrawMod.DrawTextColoured(g, buttext, ourfont, x, y, System.Drawing.Color.Black)
        tsize = g.MeasureString(buttext, ourfont)
        x = CInt((width - tsize.Width) / 2)
        y = CInt((height - tsize.Height) / 2 + 1)
        DrawMod.DrawTextColoured(g, buttext, ourfont, x, y, System.Drawing.Color.Black)
        tsize = g.MeasureString(buttext, ourfont)
        x = CInt((width - tsize.Width) / 2 + 1)
        y = CInt((height - tsize.Height) / 2)
        DrawMod.DrawTextColoured(g, buttext, ourfont, x, y, System.Drawing.Color.Black)
        tsize = g.MeasureString(buttext, ourfont)
        x = CInt((width - tsize.Width) / 2 - 1)
        y = CInt((height - tsize.Height) / 2)
        DrawMod.DrawTextColoured(g, buttext, ourfont, x, y, System.Drawing.Color.Black)
        tsize = g.MeasureString(buttext, ourfont)
        x = CInt((width - tsize.Width) / 2)
        y = CInt((height - tsize.Height) / 2)
        DrawMod.DrawTextColoured(g, buttext, ourfont, x, y, System.Drawing.Color.White)

        ' This block is drawn last, so it lies over both the skin and the label.
        If inactive = True Then
            DrawMod.DrawBlock(g, 0, 0, width, height, 0, 0, 0, 128)
        End If


        ' Only the Graphics object is disposed. OwnBitmap stays with the base part and is
        ' returned.
        g.Dispose()
        Return (OwnBitmap)
    End Function

    Private buttext As String
    Dim width As Integer
    Dim height As Integer
    Dim backbitmap As Bitmap
    Dim bx As Integer
    Dim by As Integer
    Dim inactive As Boolean
    Dim red As Boolean

    Public Overrides Function PaintOverlay() As Bitmap
        Dim g As Graphics, x As Integer, y As Integer
        Dim tsize As SizeF = New SizeF

        ' Inactive buttons keep their normal look when hovered.
        If inactive = True Then
            Return Paint()
        End If

        g = Graphics.FromImage(OwnBitmap)


        If IsNothing(backbitmap) = False Then
            DrawMod.DrawSimplePart2(g, backbitmap, New Rectangle(bx, by, width, height), New Rectangle(0, 0, width, height))
        End If

        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        g.TextContrast = 1

        ' The same slicing is used with the highlight skin. The red flag is ignored here, so red
        ' buttons also take this skin.
        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1b), New Rectangle(7, 0, 7, 35), New Rectangle(7, 0, width - 14, 35))
        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1b), New Rectangle(0, 0, 7, 35), New Rectangle(0, 0, 7, 35))
        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1b), New Rectangle(29, 0, 7, 35), New Rectangle(width - 7, 0, 7, 35))

        ' This draws the same outline-then-fill label as Paint, so the text does not shift between
        ' the two states.
        tsize = g.MeasureString(buttext, ourfont)
        x = CInt((width - tsize.Width) / 2)
        y = CInt((height - tsize.Height) / 2 - 1)
        DrawMod.DrawTextColoured(g, buttext, ourfont, x, y, System.Drawing.Color.Black)
        tsize = g.MeasureString(buttext, ourfont)
        x = CInt((width - tsize.Width) / 2)
        y = CInt((height - tsize.Height) / 2 + 1)
        DrawMod.DrawTextColoured(g, buttext, ourfont, x, y, System.Drawing.Color.Black)
        tsize = g.MeasureString(buttext, ourfont)
        x = CInt((width - tsize.Width) / 2 + 1)
        y = CInt((height - tsize.Height) / 2)
        DrawMod.DrawTextColoured(g, buttext, ourfont, x, y, System.Drawing.Color.Black)
        tsize = g.MeasureString(buttext, ourfont)
        x = CInt((width - tsize.Width) / 2 - 1)
        y = CInt((height - tsize.Height) / 2)
        DrawMod.DrawTextColoured(g, buttext, ourfont, x, y, System.Drawing.Color.Black)
        tsize = g.MeasureString(buttext, ourfont)
        x = CInt((width - tsize.Width) / 2)
        y = CInt((height - tsize.Height) / 2)
        DrawMod.DrawTextColoured(g, buttext, ourfont, x, y, System.Drawing.Color.White)

        g.Dispose()
        Return OwnBitmap
    End Function
End Class
