''' <summary>
''' Shared drawing state and the GDI+ helpers every screen, window and sub-part uses. The Graphics
''' to draw on always comes first. Bitmaps are drawn at their pixel size, whatever their DPI, and a
''' Nothing bitmap draws nothing.
''' </summary>
Public Module DrawMod

    ''' <summary>
    ''' Screen resolution, set by Form1 at start-up; new bitmaps get it so they match the form.
    ''' </summary>
    Public DPIx As Single = 96
    Public DPIy As Single = 96
    ''' <summary>
    ''' The running game, for code that has no game reference of its own (sub-parts, BitmapStore).
    ''' </summary>
    Public TGame As GameClass
    ''' <summary>
    ''' True while a mouse button is held down (set by Form1); windows pass mouse moves on as
    ''' drags only then.
    ''' </summary>
    Public MouseClicked As Boolean
    Public RandyNumber As New System.Random()

    ''' <summary>
    ''' A transparent 32bppPArgb bitmap at DPIx/DPIy. Sizes below 1 become 1, since GDI+ refuses
    ''' empty bitmaps.
    ''' </summary>
    Friend Function NewBitmap(ByVal w As Integer, ByVal h As Integer) As Bitmap
        If w < 1 Then w = 1
        If h < 1 Then h = 1
        Dim bmp As New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        If DPIx > 0 And DPIy > 0 Then bmp.SetResolution(DPIx, DPIy)
        Return bmp
    End Function

    Private Function ClampByte(ByVal v As Integer) As Integer
        If v < 0 Then Return 0
        If v > 255 Then Return 255
        Return v
    End Function

    Private Function MakeColor(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer) As Color
        Return Color.FromArgb(ClampByte(alpha), ClampByte(red), ClampByte(green), ClampByte(blue))
    End Function

    ''' <summary>
    ''' Colour matrix that adds red/green/blue (-1 to 1, where 1 is full intensity) to each channel
    ''' and multiplies alpha. Draw(..., 0, 0, 0, 0.5) draws at half opacity; (-1, -1, -1, 1) gives a
    ''' black silhouette.
    ''' </summary>
    Private Function MakeAttributes(ByVal red As Single, ByVal green As Single, ByVal blue As Single, ByVal alpha As Single) As System.Drawing.Imaging.ImageAttributes
        Dim cm As New System.Drawing.Imaging.ColorMatrix(New Single()() { _
            New Single() {1, 0, 0, 0, 0}, _
            New Single() {0, 1, 0, 0, 0}, _
            New Single() {0, 0, 1, 0, 0}, _
            New Single() {0, 0, 0, alpha, 0}, _
            New Single() {red, green, blue, 0, 1}})
        Dim ia As New System.Drawing.Imaging.ImageAttributes()
        ia.SetColorMatrix(cm)
        ia.SetWrapMode(System.Drawing.Drawing2D.WrapMode.TileFlipXY)
        Return ia
    End Function

    ''' <summary>
    ''' Attributes for stretched copies: without TileFlipXY, GDI+ blends the pixels next to the
    ''' source rectangle into its edges.
    ''' </summary>
    Private Function StretchAttributes() As System.Drawing.Imaging.ImageAttributes
        Dim ia As New System.Drawing.Imaging.ImageAttributes()
        ia.SetWrapMode(System.Drawing.Drawing2D.WrapMode.TileFlipXY)
        Return ia
    End Function

    ''' <summary>Draws bmp unscaled with its top left corner at (x, y).</summary>
    Public Sub DrawSimple(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer)
        If g Is Nothing Or bmp Is Nothing Then Exit Sub
        g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>Copies the area rect of bmp to the same area of g.</summary>
    Public Sub DrawSimplePart(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal rect As Rectangle)
        If g Is Nothing Or bmp Is Nothing Then Exit Sub
        g.DrawImage(bmp, rect, rect, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>Copies the area src of bmp into the area dst of g, stretching when sizes differ.</summary>
    Public Sub DrawSimplePart2(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal dst As Rectangle)
        If g Is Nothing Or bmp Is Nothing Then Exit Sub
        If dst.Width <= 0 Or dst.Height <= 0 Or src.Width <= 0 Or src.Height <= 0 Then Exit Sub
        If src.Width = dst.Width And src.Height = dst.Height Then
            g.DrawImage(bmp, dst, src, GraphicsUnit.Pixel)
        Else
            Using ia As System.Drawing.Imaging.ImageAttributes = StretchAttributes()
                g.DrawImage(bmp, dst, src.X, src.Y, src.Width, src.Height, GraphicsUnit.Pixel, ia)
            End Using
        End If
    End Sub

    ''' <summary>Draws the whole of bmp stretched to w x h at (x, y).</summary>
    Public Sub DrawScaled(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        If g Is Nothing Or bmp Is Nothing Then Exit Sub
        If w <= 0 Or h <= 0 Then Exit Sub
        Using ia As System.Drawing.Imaging.ImageAttributes = StretchAttributes()
            g.DrawImage(bmp, New Rectangle(x, y, w, h), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, ia)
        End Using
    End Sub

    ''' <summary>
    ''' Draws bmp unscaled through a colour matrix: red/green/blue are added to the channels (-1 to
    ''' 1) and alpha multiplies the opacity. With 0, 0, 0, 1 this is DrawSimple.
    ''' </summary>
    Public Sub Draw(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal red As Single, ByVal green As Single, ByVal blue As Single, ByVal alpha As Single)
        If g Is Nothing Or bmp Is Nothing Then Exit Sub
        If alpha <= 0 Then Exit Sub
        If red = 0 And green = 0 And blue = 0 And alpha >= 1 Then
            DrawSimple(g, bmp, x, y)
            Exit Sub
        End If
        Using ia As System.Drawing.Imaging.ImageAttributes = MakeAttributes(red, green, blue, alpha)
            g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, ia)
        End Using
    End Sub

    ''' <summary>
    ''' Draw for fades: alpha is clamped to 0..1 first, so a fade value that overshoots is safe.
    ''' </summary>
    Public Sub ExpDraw(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal red As Single, ByVal green As Single, ByVal blue As Single, ByVal alpha As Single)
        If alpha > 1 Then alpha = 1
        If alpha < 0 Then alpha = 0
        Draw(g, bmp, x, y, red, green, blue, alpha)
    End Sub

    ''' <summary>
    ''' Draw with stretching: the area (0, 0, srcW, srcH) of bmp goes to (x, y, w, h).
    ''' </summary>
    Public Sub DrawScaledColorized(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal srcW As Integer, ByVal srcH As Integer, ByVal red As Single, ByVal green As Single, ByVal blue As Single, ByVal alpha As Single)
        If g Is Nothing Or bmp Is Nothing Then Exit Sub
        If w <= 0 Or h <= 0 Or srcW <= 0 Or srcH <= 0 Or alpha <= 0 Then Exit Sub
        Using ia As System.Drawing.Imaging.ImageAttributes = MakeAttributes(red, green, blue, alpha)
            g.DrawImage(bmp, New Rectangle(x, y, w, h), 0, 0, srcW, srcH, GraphicsUnit.Pixel, ia)
        End Using
    End Sub

    ''' <summary>Fills (x, y, w, h) with one colour; channels are 0..255 and clamped.</summary>
    Public Sub DrawBlock(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer)
        If g Is Nothing Or w <= 0 Or h <= 0 Then Exit Sub
        Using br As New SolidBrush(MakeColor(red, green, blue, alpha))
            g.FillRectangle(br, x, y, w, h)
        End Using
    End Sub

    ''' <summary>Fills (x, y, w, h) with a left-to-right gradient from color1 to color2.</summary>
    Public Sub DrawBlockGradient2(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal color1 As Color, ByVal color2 As Color)
        If g Is Nothing Or w <= 0 Or h <= 0 Then Exit Sub
        ' The brush is one pixel wider on each side; otherwise GDI+ wraps color2 onto the first
        ' column.
        Using br As New System.Drawing.Drawing2D.LinearGradientBrush(New Rectangle(x - 1, y, w + 2, h), color1, color2, System.Drawing.Drawing2D.LinearGradientMode.Horizontal)
            g.FillRectangle(br, x, y, w, h)
        End Using
    End Sub

    ''' <summary>
    ''' Outline of (x, y, w, h) with a pen of the given thickness. As in GDI+, the outline covers
    ''' w + 1 by h + 1 pixels, so callers pass Width - 1 to stay inside a bitmap.
    ''' </summary>
    Public Sub DrawRectangle(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer, ByVal thickness As Integer)
        If g Is Nothing Or w < 0 Or h < 0 Then Exit Sub
        If thickness < 1 Then thickness = 1
        Using p As New Pen(MakeColor(red, green, blue, alpha), thickness)
            g.DrawRectangle(p, x, y, w, h)
        End Using
    End Sub

    Public Sub drawLine(ByVal g As Graphics, ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer, ByVal width As Single)
        If g Is Nothing Then Exit Sub
        If width <= 0 Then width = 1
        Using p As New Pen(MakeColor(red, green, blue, alpha), width)
            g.DrawLine(p, x1, y1, x2, y2)
        End Using
    End Sub

    ''' <summary>Sets every pixel of g's target to the colour, alpha included.</summary>
    Public Sub Clear(ByVal g As Graphics, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer)
        If g Is Nothing Then Exit Sub
        g.Clear(MakeColor(red, green, blue, alpha))
    End Sub

    ''' <summary>
    ''' The plain screen background: an opaque sheet with a soft top-to-bottom shade and a darker
    ''' rim. Style 1 is light paper, 2 aged paper, 3 grey and 4 (the default screen) dark slate.
    ''' </summary>
    Public Sub DrawPaperSheet(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal style As Integer)
        If g Is Nothing Or w <= 0 Or h <= 0 Then Exit Sub
        Dim top As Color
        Dim bottom As Color
        Select Case style
            Case 1
                top = Color.FromArgb(255, 245, 238, 218)
                bottom = Color.FromArgb(255, 225, 213, 185)
            Case 2
                top = Color.FromArgb(255, 222, 204, 160)
                bottom = Color.FromArgb(255, 190, 165, 115)
            Case 3
                top = Color.FromArgb(255, 150, 150, 150)
                bottom = Color.FromArgb(255, 105, 105, 105)
            Case Else
                top = Color.FromArgb(255, 62, 66, 70)
                bottom = Color.FromArgb(255, 30, 32, 36)
        End Select
        Using br As New System.Drawing.Drawing2D.LinearGradientBrush(New Rectangle(x, y - 1, w, h + 2), top, bottom, System.Drawing.Drawing2D.LinearGradientMode.Vertical)
            g.FillRectangle(br, x, y, w, h)
        End Using
        ' A faint ruled texture, every 4th row a shade darker, keeps large areas from looking flat.
        Dim i As Integer
        Using p As New Pen(Color.FromArgb(14, 0, 0, 0), 1)
            For i = y + 2 To y + h - 1 Step 4
                g.DrawLine(p, x, i, x + w - 1, i)
            Next
        End Using
        DrawRectangle(g, x, y, w - 1, h - 1, 0, 0, 0, 90, 2)
    End Sub

    Private Sub DrawString(ByVal g As Graphics, ByVal s As String, ByVal font As Font, ByVal x As Single, ByVal y As Single, ByVal col As Color)
        If g Is Nothing Or font Is Nothing Then Exit Sub
        If s Is Nothing OrElse s.Length = 0 Then Exit Sub
        Using br As New SolidBrush(col)
            g.DrawString(s, font, br, x, y)
        End Using
    End Sub

    Private Sub DrawStringOutlined(ByVal g As Graphics, ByVal s As String, ByVal font As Font, ByVal x As Single, ByVal y As Single, ByVal col As Color)
        DrawString(g, s, font, x - 1, y, Color.Black)
        DrawString(g, s, font, x + 1, y, Color.Black)
        DrawString(g, s, font, x, y - 1, Color.Black)
        DrawString(g, s, font, x, y + 1, Color.Black)
        DrawString(g, s, font, x, y, col)
    End Sub

    ''' <summary>White text with its top left corner at (x, y).</summary>
    Public Sub DrawText(ByVal g As Graphics, ByVal s As String, ByVal font As Font, ByVal x As Single, ByVal y As Single)
        DrawString(g, s, font, x, y, Color.White)
    End Sub

    ''' <summary>White text centred horizontally on centerX, its top at y.</summary>
    Public Sub DrawTextCenter(ByVal g As Graphics, ByVal s As String, ByVal font As Font, ByVal centerX As Single, ByVal y As Single)
        If g Is Nothing Or font Is Nothing Then Exit Sub
        If s Is Nothing OrElse s.Length = 0 Then Exit Sub
        Dim size As SizeF = g.MeasureString(s, font)
        DrawString(g, s, font, centerX - size.Width / 2, y, Color.White)
    End Sub

    Public Sub DrawTextColoured(ByVal g As Graphics, ByVal s As String, ByVal font As Font, ByVal x As Single, ByVal y As Single, ByVal col As Color)
        DrawString(g, s, font, x, y, col)
    End Sub

    ''' <summary>White text with a one-pixel black outline.</summary>
    Public Sub DrawTextOutline(ByVal g As Graphics, ByVal s As String, ByVal font As Font, ByVal x As Single, ByVal y As Single)
        DrawStringOutlined(g, s, font, x, y, Color.White)
    End Sub

    ''' <summary>Text in col with a one-pixel black outline.</summary>
    Public Sub DrawTextColouredOutline(ByVal g As Graphics, ByVal s As String, ByVal font As Font, ByVal x As Single, ByVal y As Single, ByVal col As Color)
        DrawStringOutlined(g, s, font, x, y, col)
    End Sub

    ''' <summary>
    ''' The track of a scroll bar: a dark translucent block with a thin light rim, over which the
    ''' SLIDER1 thumb is drawn.
    ''' </summary>
    Public Sub DrawLorvezaBlock(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        If g Is Nothing Or w <= 0 Or h <= 0 Then Exit Sub
        DrawBlock(g, x, y, w, h, 0, 0, 0, 140)
        DrawRectangle(g, x, y, w - 1, h - 1, 255, 255, 255, 120, 1)
    End Sub

End Module
