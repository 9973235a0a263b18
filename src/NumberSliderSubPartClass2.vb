''' <summary>
''' Draws and drives a numeric slider 40 pixels tall. The top 20-pixel row shows prefix, current
''' value and suffix over a dark band. The bottom row holds a big-step and a small-step button on
''' each side, with a track and thumb between them. Click moves curval by one or ten steps of
''' smallchange, or sets it from a track position, then clamps it to minval..maxval and returns it.
''' Paint reads the same curval, so a Click followed by Paint shows the new value.
''' </summary>
Public Class NumberSliderSubPartClass2
    Inherits SubPartClass

    Dim OwnFont As Font

    ' [MIN] v [TEXT] ^ [MAX]
    Dim Width As Integer
    Dim prefix As String
    Dim suffix As String
    Dim minval As Integer
    Dim maxval As Integer
    Dim curval As Integer
    Dim smallchange As Integer

    Dim game As GameClass

    Dim bx As Integer
    Dim by As Integer
    Dim backbitmap As Bitmap

    Dim clickscroll As Integer


    ''' <summary>
    ''' A copy of tbackbitmap is kept, and Paint copies its Width by 40 region starting at (bbx,
    ''' bby) under the control; with no bitmap only the two translucent bands are drawn. systemfont
    ''' picks a 12-pixel Courier New font instead of 13-pixel Times New Roman.
    ''' </summary>
    Sub New(ByVal tgame As GameClass, ByVal tprefix As String, ByVal tsuffix As String, ByVal twidth As Integer, ByVal tminval As Integer, ByVal tmaxval As Integer, ByVal startval As Integer, Optional ByVal systemfont As Boolean = False, Optional ByVal tsmallchange As Integer = 1, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1)
        MyBase.New(twidth, 40)

        ' This is PER ROW
        Width = twidth


        prefix = tprefix
        minval = tminval
        maxval = tmaxval
        curval = startval
        suffix = tsuffix
        If Not IsNothing(tbackbitmap) Then
            backbitmap = tbackbitmap.Clone
        End If
        bx = bbx
        by = bby
        smallchange = tsmallchange

        game = tgame

        If systemfont = False Then
            OwnFont = New Font("Times New Roman", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        Else
            OwnFont = New Font("Courier New", 12, FontStyle.Regular, GraphicsUnit.Pixel)

        End If

    End Sub



    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        If Not IsNothing(backbitmap) Then
            DrawSimplePart2(g, backbitmap, New Rectangle(bx, by, Width, 40), New Rectangle(0, 0, Width, 40))
        End If

        DrawBlock(g, 0, 0, Width, 20, 0, 0, 0, 88)
        DrawBlock(g, 0, 20, Width, 20, 0, 0, 0, 166)

        Dim pix As Integer
        Dim trackwidth As Integer

        ' The track starts at x = 40 and is Width - 91 wide. For Width 291, maxval 100 and curval
        ' 50, pix = Int(0.5 * 200) = 100, shifted by 11 to 89, so the thumb is drawn at x = 129.
        trackwidth = Width - 91
        If maxval > 0 Then
            pix = Int(curval / maxval * trackwidth)
        Else
            ' With maxval zero or below, the thumb is placed at the far end of the track rather
            ' than dividing by it.
            pix = trackwidth
        End If
        pix = pix - 11
        ' The clamp at 0 means low values never push the thumb left of x = 40.
        If pix < 0 Then pix = 0

        DrawSimple(g, BitmapStore.GetBitmap(game.VSLIDER), 40 + pix, 20)
        DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONLEFT), 20, 20)
        DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONRIGHT), Width - 40, 20)
        DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONLEFT2), 0, 20)
        DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONRIGHT2), Width - 20, 20)

        DrawText(g, prefix + Str(curval) + suffix, OwnFont, 2, 4)

        g.Dispose()
        Return OwnBitmap
    End Function


    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        clickscroll = 0

        ' Only the bottom row reacts; a click in the text row leaves curval as is but still clamps
        ' and returns it. The step buttons move curval only when b is 1.
        If y > 20 Then

            ' button clicked
            If x < 20 Then
                ' Big L
                If b = 1 Then curval -= 10 * smallchange
                If minval > curval Then curval = minval

            ElseIf x < 40 Then
                ' Small L
                If b = 1 Then curval -= smallchange
                If minval > curval Then curval = minval

            ElseIf (x > (Width - 40)) And x <= (Width - 20) Then

                If b = 1 Then curval += smallchange
                If curval > maxval Then curval = maxval

            ElseIf x > Width - 20 Then
                If b = 1 Then curval += 10 * smallchange
                If curval > maxval Then curval = maxval

            Else

                clickscroll = 1
                ' x = pix + 40
                ' x - 40 = pix

                curval = Int((x - 40) / (Width - 91) * maxval)
                ' Rounds a positive value down to a multiple of smallchange, so 50 with
                ' smallchange 3 becomes 48.
                If curval Mod smallchange > 0 Then curval -= curval Mod smallchange

            End If

        End If

        ' Every path, including track clicks and text-row clicks, ends clamped to minval..maxval.
        If curval < minval Then curval = minval
        If curval > maxval Then curval = maxval

        Return curval
    End Function


End Class
