''' <summary>
''' Base of every window. A window owns OwnBitmap (its picture, which the screen draws at the
''' window's place) and a registry of sub-parts in parallel arrays indexed 0..SubPartCounter.
''' Sub-part IDs start at 1 and are never reused, so callers can keep 0 for "not added". Input
''' arrives in window coordinates; each handler returns a WindowReturnClass whose Flag asks the
''' screen to repaint the window.
''' </summary>
Public Class WindowClass

    Public game As GameClass
    Public OwnBitmap As Bitmap
    ''' <summary>Set by ScreenClass.AddWindow: the form, the screen background and the window's place on it.</summary>
    Public formref As Form
    Public screenbackref As Bitmap
    Public screenx As Integer
    Public screeny As Integer
    Public screenw As Integer
    Public screenh As Integer

    Public SubPartList() As SubPartClass
    Public SubPartX() As Integer
    Public SubPartY() As Integer
    Public SubPartW() As Integer
    Public SubPartH() As Integer
    Public SubPartID() As Integer
    ''' <summary>True when the part must be painted again on the next Paint.</summary>
    Public SubPartFlag() As Boolean
    ''' <summary>Index of the last part; -1 when there is none.</summary>
    Public SubPartCounter As Integer = -1

    ''' <summary>True for parts added with overlay flag 1: they show PaintOverlay while hovered.</summary>
    Private SubPartOverlay() As Boolean
    ''' <summary>What the window showed under each part when it was added; restored before each repaint.</summary>
    Private SubPartUnder() As Bitmap
    Private SubPartIDCounter As Integer = 0
    ''' <summary>ID of the part showing its overlay, 0 for none.</summary>
    Private OverlayPartID As Integer = 0
    ''' <summary>ID of the part under the mouse at the last move, 0 for none.</summary>
    Private HoverPartID As Integer = 0

    Private WindowBack As Bitmap
    Private BackStyle As Integer
    Private BackSprite As Integer
    Private BackScaled As Boolean
    Private BackSource As Bitmap
    Private BackSourceX As Integer
    Private BackSourceY As Integer

    ''' <summary>
    ''' Makes a w x h window. The background is transparent (the screen shows through), unless
    ''' bgStyle is 99, which copies the area (sx, sy, w, h) of screenbitmap, and then a bgSprite
    ''' above 0 is drawn over it, stretched to w x h when bgScaled. a7 to a10 are the same in every
    ''' call (0, False, "", True) and change nothing.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal w As Integer, ByVal h As Integer, ByVal bgStyle As Integer, ByVal bgSprite As Integer, ByVal bgScaled As Boolean, ByVal a7 As Integer, ByVal a8 As Boolean, ByVal a9 As String, ByVal a10 As Boolean, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        game = tGame
        BackStyle = bgStyle
        BackSprite = bgSprite
        BackScaled = bgScaled
        BackSource = screenbitmap
        BackSourceX = sx
        BackSourceY = sy
        MakeBackground(w, h)
    End Sub

    ''' <summary>Builds WindowBack at w x h from the stored style and makes OwnBitmap a copy of it.</summary>
    Private Sub MakeBackground(ByVal w As Integer, ByVal h As Integer)
        Dim back As Bitmap = Nothing
        If BackStyle = 99 Then
            ' The screen background: the one handed over, else the screen's own once the window
            ' is on a screen.
            Dim src As Bitmap = BackSource
            Dim x As Integer = BackSourceX
            Dim y As Integer = BackSourceY
            If src Is Nothing Then
                src = screenbackref
                x = screenx
                y = screeny
            End If
            If x < 0 Then x = 0
            If y < 0 Then y = 0
            Try
                back = CopyRegion(src, x, y, w, h)
            Catch ex As ArgumentException
                ' The screen bitmap was disposed: fall back to a transparent background.
                back = Nothing
            End Try
        End If
        If back Is Nothing Then back = DrawMod.NewBitmap(w, h)
        If BackSprite > 0 Then
            Using g As Graphics = Graphics.FromImage(back)
                If BackScaled Then
                    DrawMod.DrawScaled(g, BitmapStore.GetBitmap(BackSprite), 0, 0, w, h)
                Else
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(BackSprite), 0, 0)
                End If
            End Using
        End If
        If WindowBack IsNot Nothing Then WindowBack.Dispose()
        WindowBack = back
        Dim own As Bitmap = CopyRegion(WindowBack, 0, 0, w, h)
        If OwnBitmap IsNot Nothing Then OwnBitmap.Dispose()
        OwnBitmap = own
    End Sub

    ''' <summary>
    ''' Rebuilds the background at w x h, makes OwnBitmap a clean copy of it and drops every part
    ''' (their IDs are not reused). style -1 keeps the style the window was made with; any other
    ''' value replaces it (99 then copies from the screen background).
    ''' </summary>
    Public Sub NewBackGroundAndClearAll(ByVal w As Integer, ByVal h As Integer, ByVal style As Integer)
        If style <> -1 Then BackStyle = style
        ClearParts()
        MakeBackground(w, h)
    End Sub

    Private Sub ClearParts()
        Dim i As Integer
        For i = 0 To SubPartCounter
            If SubPartUnder(i) IsNot Nothing Then SubPartUnder(i).Dispose()
        Next
        SubPartCounter = -1
        SubPartList = Nothing
        SubPartX = Nothing
        SubPartY = Nothing
        SubPartW = Nothing
        SubPartH = Nothing
        SubPartID = Nothing
        SubPartFlag = Nothing
        SubPartOverlay = Nothing
        SubPartUnder = Nothing
        OverlayPartID = 0
        HoverPartID = 0
    End Sub

    ''' <summary>
    ''' A line of plain 14 px text, w wide, at (x, y).
    ''' </summary>
    Protected Sub AddText(ByVal s As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer)
        AddSubPart(New TextPartClass(s, New Font("Times New Roman", 14, FontStyle.Regular, GraphicsUnit.Pixel), w, 18, False, -1, "", False, False), x, y, w, 18, 0)
    End Sub

    ''' <summary>
    ''' Registers part at (x, y) with the hit area w x h and returns its new ID. overlayFlag 1 makes
    ''' the part show PaintOverlay while the mouse is over it. The part is painted on the next
    ''' Paint.
    ''' </summary>
    Public Function AddSubPart(ByVal part As SubPartClass, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal overlayFlag As Integer) As Integer
        SubPartCounter += 1
        SubPartIDCounter += 1
        ReDim Preserve SubPartList(SubPartCounter)
        ReDim Preserve SubPartX(SubPartCounter)
        ReDim Preserve SubPartY(SubPartCounter)
        ReDim Preserve SubPartW(SubPartCounter)
        ReDim Preserve SubPartH(SubPartCounter)
        ReDim Preserve SubPartID(SubPartCounter)
        ReDim Preserve SubPartFlag(SubPartCounter)
        ReDim Preserve SubPartOverlay(SubPartCounter)
        ReDim Preserve SubPartUnder(SubPartCounter)
        SubPartList(SubPartCounter) = part
        SubPartX(SubPartCounter) = x
        SubPartY(SubPartCounter) = y
        SubPartW(SubPartCounter) = w
        SubPartH(SubPartCounter) = h
        SubPartID(SubPartCounter) = SubPartIDCounter
        SubPartFlag(SubPartCounter) = True
        SubPartOverlay(SubPartCounter) = (overlayFlag <> 0)
        SubPartUnder(SubPartCounter) = CopyArea(x, y, w, h)
        Return SubPartIDCounter
    End Function

    ''' <summary>Removes the part with this ID and restores what was under it. An unknown ID is ignored.</summary>
    Public Sub RemoveSubPart(ByVal id As Integer)
        Dim nr As Integer = SubpartNr(id)
        If nr = -1 Then Exit Sub
        RestoreArea(nr)
        If SubPartUnder(nr) IsNot Nothing Then SubPartUnder(nr).Dispose()
        If OverlayPartID = id Then OverlayPartID = 0
        If HoverPartID = id Then HoverPartID = 0
        Dim i As Integer
        For i = nr To SubPartCounter - 1
            SubPartList(i) = SubPartList(i + 1)
            SubPartX(i) = SubPartX(i + 1)
            SubPartY(i) = SubPartY(i + 1)
            SubPartW(i) = SubPartW(i + 1)
            SubPartH(i) = SubPartH(i + 1)
            SubPartID(i) = SubPartID(i + 1)
            SubPartFlag(i) = SubPartFlag(i + 1)
            SubPartOverlay(i) = SubPartOverlay(i + 1)
            SubPartUnder(i) = SubPartUnder(i + 1)
        Next
        SubPartCounter -= 1
        If SubPartCounter = -1 Then
            ClearParts()
        Else
            ReDim Preserve SubPartList(SubPartCounter)
            ReDim Preserve SubPartX(SubPartCounter)
            ReDim Preserve SubPartY(SubPartCounter)
            ReDim Preserve SubPartW(SubPartCounter)
            ReDim Preserve SubPartH(SubPartCounter)
            ReDim Preserve SubPartID(SubPartCounter)
            ReDim Preserve SubPartFlag(SubPartCounter)
            ReDim Preserve SubPartOverlay(SubPartCounter)
            ReDim Preserve SubPartUnder(SubPartCounter)
        End If
    End Sub

    ''' <summary>The current index of the part with this ID, or -1.</summary>
    Public Function SubpartNr(ByVal id As Integer) As Integer
        Dim i As Integer
        For i = 0 To SubPartCounter
            If SubPartID(i) = id Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Copies the part's current OwnBitmap into the window without painting the part again.</summary>
    Public Sub PaintCurrentBitmap(ByVal id As Integer)
        Dim nr As Integer = SubpartNr(id)
        If nr = -1 Then Exit Sub
        BlitPart(nr, SubPartList(nr).OwnBitmap)
    End Sub

    ''' <summary>
    ''' A new w x h bitmap holding the area (x, y, w, h) of src; whatever lies outside src stays
    ''' transparent.
    ''' </summary>
    Private Shared Function CopyRegion(ByVal src As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Bitmap
        Dim bmp As Bitmap = DrawMod.NewBitmap(w, h)
        If src Is Nothing Then Return bmp
        Dim inside As Rectangle = Rectangle.Intersect(New Rectangle(x, y, w, h), New Rectangle(0, 0, src.Width, src.Height))
        If inside.Width <= 0 Or inside.Height <= 0 Then Return bmp
        Using g As Graphics = Graphics.FromImage(bmp)
            g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(src, New Rectangle(inside.X - x, inside.Y - y, inside.Width, inside.Height), inside.X, inside.Y, inside.Width, inside.Height, GraphicsUnit.Pixel)
        End Using
        Return bmp
    End Function

    Private Function CopyArea(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Bitmap
        If OwnBitmap Is Nothing Or w <= 0 Or h <= 0 Then Return Nothing
        Return CopyRegion(OwnBitmap, x, y, w, h)
    End Function

    ''' <summary>Puts back what was under part nr when it was added.</summary>
    Private Sub RestoreArea(ByVal nr As Integer)
        If OwnBitmap Is Nothing Or SubPartUnder(nr) Is Nothing Then Exit Sub
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(SubPartUnder(nr), New Rectangle(SubPartX(nr), SubPartY(nr), SubPartW(nr), SubPartH(nr)), 0, 0, SubPartW(nr), SubPartH(nr), GraphicsUnit.Pixel)
        End Using
    End Sub

    ''' <summary>
    ''' Restores the area of part nr, then draws bmp over it at the part's place, so transparent
    ''' pixels of the part do not keep its previous picture.
    ''' </summary>
    Private Sub BlitPart(ByVal nr As Integer, ByVal bmp As Bitmap)
        If OwnBitmap Is Nothing Then Exit Sub
        RestoreArea(nr)
        If bmp Is Nothing Then Exit Sub
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawMod.DrawSimple(g, bmp, SubPartX(nr), SubPartY(nr))
        End Using
    End Sub

    ''' <summary>Paints part nr (its overlay look while hovered) and copies it into the window.</summary>
    Private Sub RepaintPart(ByVal nr As Integer)
        Dim bmp As Bitmap
        If SubPartID(nr) = OverlayPartID Then
            bmp = SubPartList(nr).PaintOverlay()
        Else
            bmp = SubPartList(nr).Paint()
        End If
        If bmp Is Nothing Then bmp = SubPartList(nr).OwnBitmap
        BlitPart(nr, bmp)
        SubPartFlag(nr) = False
    End Sub

    ''' <summary>Paints every flagged part into OwnBitmap and returns OwnBitmap.</summary>
    Public Overridable Function Paint() As Bitmap
        Dim i As Integer
        For i = 0 To SubPartCounter
            If SubPartFlag(i) Then RepaintPart(i)
        Next
        Return OwnBitmap
    End Function

    ''' <summary>Puts the hovered part back to its normal look (the mouse left the window).</summary>
    Public Sub clearoverlay()
        Dim nr As Integer = SubpartNr(OverlayPartID)
        OverlayPartID = 0
        HoverPartID = 0
        If nr > -1 Then RepaintPart(nr)
    End Sub

    ''' <summary>Repaints every part on the next Paint. Windows that build their own contents override it.</summary>
    Public Overridable Sub DoRefresh()
        Dim i As Integer
        For i = 0 To SubPartCounter
            SubPartFlag(i) = True
        Next
    End Sub

    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    Public Overridable Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    ''' <summary>Index of the part whose hit area strictly contains (x, y), or -1.</summary>
    Private Function PartAt(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim i As Integer
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Default hover handling. While a button is held (DrawMod.MouseClicked), a part with MouseOver
    ''' set gets the move and is repainted when it reports a change. A part added with overlay
    ''' flag 1 shows PaintOverlay while the mouse is over it, and Overlay is True then. Entering a
    ''' part with a Descript puts it in EditObj.CurrentDescript and queues the info-strip command
    ''' (4, 29).
    ''' </summary>
    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        Dim nr As Integer = PartAt(x, y)

        If nr > -1 AndAlso DrawMod.MouseClicked AndAlso SubPartList(nr).MouseOver Then
            If SubPartList(nr).MouseMove(x - SubPartX(nr), y - SubPartY(nr)) Then
                RepaintPart(nr)
                ret.SetFlag(True)
            End If
        End If

        Dim newOverlay As Integer = 0
        If nr > -1 AndAlso SubPartOverlay(nr) Then newOverlay = SubPartID(nr)
        If newOverlay <> OverlayPartID Then
            Dim oldNr As Integer = SubpartNr(OverlayPartID)
            OverlayPartID = newOverlay
            If oldNr > -1 Then RepaintPart(oldNr)
            If nr > -1 And newOverlay > 0 Then RepaintPart(nr)
            ret.SetFlag(True)
        End If
        ret.SetOverlay(OverlayPartID > 0)

        Dim newHover As Integer = 0
        If nr > -1 Then newHover = SubPartID(nr)
        If newHover <> HoverPartID Then
            HoverPartID = newHover
            If nr > -1 AndAlso Len(SubPartList(nr).Descript) > 0 AndAlso game IsNot Nothing AndAlso game.EditObj IsNot Nothing Then
                game.EditObj.CurrentDescript = SubPartList(nr).Descript
                ret.AddCommand(4, 29)
            End If
        End If
        Return ret
    End Function

    Public Overridable Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    Public Overridable Function handleTimer() As WindowReturnClass
        Return New WindowReturnClass
    End Function

    ''' <summary>
    ''' Frees the window's bitmaps. The parts' bitmaps are left alone, since a part may show a
    ''' bitmap it does not own.
    ''' </summary>
    Public Overridable Sub Dispose()
        ClearParts()
        If OwnBitmap IsNot Nothing Then OwnBitmap.Dispose()
        OwnBitmap = Nothing
        If WindowBack IsNot Nothing Then WindowBack.Dispose()
        WindowBack = Nothing
        BackSource = Nothing
        screenbackref = Nothing
    End Sub

End Class
