''' <summary>
''' Draws a scrollable text list as a bitmap of 16-pixel rows and turns mouse input on that bitmap
''' into selections and scrolling. Refresh and the constructor store the list object and selection
''' and clamp the first visible entry (TopItem); Paint then reads the list afresh on every call.
''' With DoTopAndBottom the first row holds the header and up arrow and the last row the down arrow,
''' and item rows sit between them; without it every row is an item row. Click either returns the
''' clicked item's ListData, or jumps the view and arms clickscroll, which MouseMove needs before it
''' will drag the view.
''' </summary>
Public Class ListSubPartClass
    Inherits SubPartClass
    'Contains ListObj
    Private ListSize As Integer
    ''' <summary>
    ''' Index of the selected entry in ListObj; -1 or below means nothing is highlighted.
    ''' </summary>
    Private ListSelect As Integer
    ''' <summary>
    ''' Index of the entry shown in the first item row; Refresh, Click and MouseMove keep it between
    ''' 0 and ListCount - ListSize.
    ''' </summary>
    Public TopItem As Integer
    Private ListObj As ListClass
    Private OwnFont As Font
    Private ownfont2 As Font

    Const ItemSize As Integer = 16
    Const ItemFontOffset As Integer = 1
    Const LeftTextOffset As Integer = 5

    ''' <summary>
    ''' Swaps in a new list and selection, then clamps TopItem so a shorter list cannot leave the
    ''' view scrolled past its end.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal tListObj As ListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
        ListObj = tListObj
        ListSelect = tlistselect
        If (Len(theader) > 0) Then Header = theader
        ' E.g. ListSize 10 with a new list of 8 entries gives -2 here, which the next line raises
        ' to 0.
        If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
        If 0 > TopItem Then TopItem = 0
        Clear()
    End Sub

    ''' <summary>
    ''' Width and Height repeat the size given to the base class so Paint and Click need not query
    ''' it.
    ''' </summary>
    Private Width As Integer
    Private Height As Integer
    Private game As GameClass
    Private Header As String
    Private HeaderCenter As Boolean
    Private Highlight As Boolean
    Private ShowPair As Boolean
    Private ValueWidth As Integer
    Private DoTopAndBottom As Boolean
    ''' <summary>
    ''' Origin in backbitmap of the region copied behind the list on each Paint.
    ''' </summary>
    Private bx As Integer
    Private by As Integer
    Private backbitmap As Bitmap

    ''' <summary>
    ''' Set to 1 by a click in the scrollbar column and to 0 by any other handled click; MouseMove
    ''' only scrolls while it is 1.
    ''' </summary>
    Private clickscroll As Integer
    Sub New(ByVal tListobj As ListClass, ByVal tlistsize As Integer, ByVal twidth As Integer, ByVal tlistselect As Integer, ByVal tgame As GameClass, Optional ByVal systemfont As Boolean = False, Optional ByVal tHeader As String = "", Optional ByVal tHeaderCenter As Boolean = True, Optional ByVal tHighlight As Boolean = True, Optional ByVal tTop As Integer = 0, Optional ByVal tShowPair As Boolean = False, Optional ByVal tValueWidth As Integer = 50, Optional ByVal tdotopandbottom As Boolean = True, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1)

        ' The base is first sized for the header and arrow rows; the next branch shrinks it to
        ' ListSize + 1 rows when they are not drawn.
        MyBase.New(twidth, (tlistsize + 3) * 16)
        If tdotopandbottom = False Then
            MyBase.Resize(twidth, (tlistsize + 1) * ItemSize)
        End If
        ShowPair = tShowPair
        ValueWidth = tValueWidth
        DoTopAndBottom = tdotopandbottom

        If Not IsNothing(tbackbitmap) Then
            ' Cloned, so the caller's bitmap may change or be disposed afterwards without
            ' affecting this list.
            backbitmap = tbackbitmap.Clone()
        End If
        bx = bbx
        by = bby

        Width = twidth
        Height = (tlistsize + 3) * ItemSize
        If DoTopAndBottom = False Then
            Height = (tlistsize + 1) * ItemSize
        End If
        ListSize = tlistsize
        ListSelect = tlistselect
        ListObj = tListobj
        MouseOver = True
        
        clickscroll = 0
        Highlight = tHighlight
        TopItem = tTop
        HeaderCenter = tHeaderCenter

        game = tgame

        If (Len(tHeader) > 0) Then Header = tHeader
        ' A top of 0 asks for the selection to be centred: ListSelect 20 with ListSize 10 gives
        ' TopItem 15, and a selection near the start is clamped to 0.
        If (tTop = 0) Then
            TopItem = ListSelect - Int(ListSize / 2)
            If TopItem < 0 Then TopItem = 0
        End If

        ' Both fonts are sized in pixels so text fits the 16-pixel rows; ownfont2, one pixel
        ' smaller, is only used for the header.
        If systemfont = False Then
            OwnFont = New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel)
            ownfont2 = New Font("Arial", 11, FontStyle.Regular, GraphicsUnit.Pixel)
        Else
            OwnFont = New Font("Courier New", 12, FontStyle.Regular, GraphicsUnit.Pixel)
            ownfont2 = New Font("Courier New", 11, FontStyle.Regular, GraphicsUnit.Pixel)
        End If

    End Sub

    Public Overrides Function Paint() As Bitmap

        Dim headersize As SizeF = Nothing
        Dim rgbcolor2 As Color = System.Drawing.Color.FromArgb(0, 255, 255, 255)
        Dim rgbcolor As Color = System.Drawing.Color.FromArgb(0, 255, 255, 255)
        Dim rgbcolor3 As Color = System.Drawing.Color.FromArgb(255, 255, 255, 255)
        Dim rgbcolor4 As Color = System.Drawing.Color.FromArgb(255, 255, 255, 255)
        Dim rgbcolor5 As Color = System.Drawing.Color.FromArgb(255, 255, 255, 255)

        Dim og As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(OwnBitmap)

        og.Clear(System.Drawing.Color.Transparent)

        ' When every entry fits, the view is forced back to the start so no entry is hidden above.
        If (ListSize >= ListObj.ListCount) Then TopItem = 0

        If IsNothing(backbitmap) Then
            og.Clear(System.Drawing.Color.Transparent)
        Else
            ' Copies the stored background region at (bx, by) onto the whole bitmap before the
            ' dark panel is laid over it.
            DrawSimplePart2(og, backbitmap, New Rectangle(bx, by, Width, Height), New Rectangle(0, 0, Width, Height + 1))
        End If

        If DoTopAndBottom Then
            ' Shades only the item rows, leaving the header row and the arrow row (32 pixels
            ' together) uncovered.
            DrawMod.DrawBlock(og, 0, ItemSize, Width, Height - 32, 0, 0, 0, 166)
        Else
            DrawMod.DrawBlock(og, 0, 0, Width, Height, 0, 0, 0, 166)
        End If

        ' Width reserved on the right for arrows and slider; it drops to 0 when no scrolling is
        ' possible, so rows use the full width.
        Dim clickoffset As Integer = 20
        If ListSize >= ListObj.ListCount Then clickoffset = 0

        ' With a header the loop runs two rows further and shifts item indexes by one, since row 0
        ' is the header row.
        Dim endy As Integer = 2
        Dim valueoffset As Integer = 1
        If DoTopAndBottom = False Then
            endy = 0
            valueoffset = 0
        End If


        Dim i As Integer
        Dim ii As Integer = -1
        ' i walks the entry indexes and ii the row number; with a header, row ii shows entry i -
        ' 1, i.e. TopItem + ii - 1.
        For i = TopItem To TopItem + ListSize + endy
            ii = ii + 1

            ' Header and arrow rows are skipped here so the highlight only falls on item rows.
            If ii = 0 And DoTopAndBottom Then
            ElseIf ii = ListSize + 2 And DoTopAndBottom Then
            Else
                If ((ii + 10) Mod 2) = 0 Then
                    If ShowPair = False Then
                        ' The green gradient is drawn only outside ShowPair mode, so pair rows
                        ' never show the selection.
                        If ListSelect = i - valueoffset And ListSelect > -1 And Highlight Then
                            DrawMod.DrawBlockGradient2(og, 0, (ItemSize * ii), Width - clickoffset, ItemSize, System.Drawing.Color.FromArgb(175, 0, 255, 0), System.Drawing.Color.FromArgb(50, 0, 255, 0))
                        End If
                    End If
                Else
                    If ShowPair = False Then
                        If ListSelect = i - valueoffset And ListSelect > -1 And Highlight Then
                            DrawMod.DrawBlockGradient2(og, 0, (ItemSize * ii), Width - clickoffset, ItemSize, System.Drawing.Color.FromArgb(175, 0, 255, 0), System.Drawing.Color.FromArgb(50, 0, 255, 0))
                        End If
                    End If
                End If
            End If

            ' Row 0 carries the header text and the up arrow; the arrow is replaced by the
            ' ListBlock image when already at the top.
            If ii = 0 And DoTopAndBottom Then
                If Len(Header) > 0 Then
                    headersize = og.MeasureString(Header, ownfont2)
                    If HeaderCenter Then
                        DrawText(og, Header, ownfont2, Width / 2 - headersize.Width / 2, ItemSize * ii + ItemFontOffset - 1)
                    Else
                        DrawText(og, Header, ownfont2, 5, ItemSize * ii + ItemFontOffset - 1)
                    End If
                End If

                If TopItem > 0 Then
                    If clickoffset > 0 Then
                        DrawMod.DrawSimple(og, BitmapStore.GetBitmap(game.ListUp), Width - 20, 3)
                    End If
                Else
                    If clickoffset > 0 Then
                        DrawMod.DrawSimple(og, BitmapStore.GetBitmap(game.ListBlock), Width - 20, 3)
                    End If
                End If
            ElseIf ii = ListSize + 2 And DoTopAndBottom Then
                ' The down arrow becomes the ListBlock image once the last entry is within the
                ' view.
                If TopItem + ListSize >= ListObj.ListCount Then
                    If clickoffset > 0 Then
                        DrawMod.DrawSimple(og, BitmapStore.GetBitmap(game.ListBlock), Width - 20, (ItemSize * ii) + 3)
                    End If
                Else
                    If clickoffset > 0 Then
                        DrawMod.DrawSimple(og, BitmapStore.GetBitmap(game.ListDown), Width - 20, (ItemSize * ii) + 3)
                    End If
                End If
            Else

                ' Rows past the list's end stay empty, which happens when the list is shorter than
                ' the view.
                If i - valueoffset <= ListObj.ListCount Then
                    If ShowPair = False Then
                        ' A negative ListColor draws the name in the default colour; any other
                        ' value draws it in green.
                        If ListObj.ListColor(i - valueoffset) < 0 Then
                            DrawText(og, ListObj.ListName(i - valueoffset), OwnFont, 5, ItemSize * ii + ItemFontOffset)
                        Else
                            DrawTextColoured(og, ListObj.ListName(i - valueoffset), OwnFont, 5, ItemSize * ii + ItemFontOffset, System.Drawing.Color.FromArgb(255, 0, 150, 0))
                        End If
                    Else
                        ' ShowPair mode outlines each row and stops the outline short of the
                        ' scrollbar column when one is shown.
                        If ListSize < ListObj.ListCount Then
                            DrawMod.DrawRectangle(og, 0, ItemSize * ii, Width - 21, ItemSize, rgbcolor.R, rgbcolor.G, rgbcolor.B, 255, 1)
                        Else
                            DrawMod.DrawRectangle(og, 0, ItemSize * ii, Width - 1, ItemSize, rgbcolor.R, rgbcolor.G, rgbcolor.B, 255, 1)
                        End If
                        DrawText(og, ListObj.ListName(i - valueoffset), OwnFont, 5, ItemSize * ii + ItemFontOffset)
                        ' The number of value columns follows the highest filled value, and the
                        ' columns split ValueWidth evenly from the right edge; with ValueWidth 50
                        ' and four values they start at Width - 47, Width - 34.5, Width - 22 and
                        ' Width - 9.5.
                        If ListObj.ListValue4(i - valueoffset) <> "" Then
                            DrawText(og, ListObj.ListValue(i - valueoffset), OwnFont, Width - (ValueWidth - 3), ItemSize * ii + ItemFontOffset)
                            DrawText(og, ListObj.ListValue2(i - valueoffset), OwnFont, Width - ((ValueWidth * 0.75) - 3), ItemSize * ii + ItemFontOffset)
                            DrawText(og, ListObj.ListValue3(i - valueoffset), OwnFont, Width - ((ValueWidth * 0.5) - 3), ItemSize * ii + ItemFontOffset)
                            DrawText(og, ListObj.ListValue4(i - valueoffset), OwnFont, Width - ((ValueWidth * 0.25) - 3), ItemSize * ii + ItemFontOffset)
                        ElseIf ListObj.ListValue3(i - valueoffset) <> "" Then
                            DrawText(og, ListObj.ListValue(i - valueoffset), OwnFont, Width - (ValueWidth - 3), ItemSize * ii + ItemFontOffset)
                            DrawText(og, ListObj.ListValue2(i - valueoffset), OwnFont, Width - ((ValueWidth * 0.66) - 3), ItemSize * ii + ItemFontOffset)
                            DrawText(og, ListObj.ListValue3(i - valueoffset), OwnFont, Width - ((ValueWidth * 0.33) - 3), ItemSize * ii + ItemFontOffset)
                        ElseIf ListObj.ListValue2(i - valueoffset) <> "" Then
                            DrawText(og, ListObj.ListValue(i - valueoffset), OwnFont, Width - (ValueWidth - 3), ItemSize * ii + ItemFontOffset)
                            DrawText(og, ListObj.ListValue2(i - valueoffset), OwnFont, Width - ((ValueWidth / 2) - 3), ItemSize * ii + ItemFontOffset)
                        Else
                            DrawText(og, ListObj.ListValue(i - valueoffset), OwnFont, Width - (ValueWidth - 3), ItemSize * ii + ItemFontOffset)
                        End If
                    End If


                End If


            End If
        Next i

        'Draw List Scroll block
        If clickoffset > 0 Then
            If DoTopAndBottom Then
            End If
        End If

        ' Track height covers all item rows; with ListSize 10 it is 176 pixels.
        Dim drawheight As Integer = (ListSize + 1) * ItemSize

        Dim l As Single

        If ListObj.ListCount > 0 Then
            ' The slider's share of the track is the visible fraction, capped at 1: ListSize 10
            ' over 100 entries gives 0.1, a slider of Int(17.6) = 17 pixels.
            l = ListSize / ListObj.ListCount
        Else
            l = 1
        End If

        If l > 1 Then l = 1

        Dim sliderheight As Integer = Int(drawheight * l)

        If ListObj.ListCount > 0 Then
            ' The slider's offset is the fraction of entries above the view: TopItem 45 of 100
            ' gives Int(176 * 0.45) = 79, plus 16 below the header row.
            l = TopItem / ListObj.ListCount
        Else
            l = 0
        End If

        If l > 1 Then l = 1

        Dim sy As Integer = Int(drawheight * l)
        If DoTopAndBottom Then
            sy = sy + ItemSize
        End If


        ' This floor only affects the end clamp below; the slider size was already worked out from
        ' the unclamped value.
        If drawheight < 5 Then drawheight = 5

        If sy + sliderheight > drawheight + ItemSize Then sliderheight = drawheight + ItemSize - sy 'Sometimes it is 1 pixel out at the end

        ' The slider is only drawn when the list is longer than the view.
        If ListSize < ListObj.ListCount Then
            Dim sx As Integer = Width - 18
            Dim sy2 As Integer = sy + 3
            Dim sw As Integer = ItemSize
            Dim sh As Integer = sliderheight - 2

            ' Slider1 is drawn in three slices: the middle stretched to the slider's height, then
            ' fixed 8-pixel top and bottom caps laid over its ends.
            DrawMod.DrawSimplePart2(og, BitmapStore.GetBitmap(DrawMod.TGame.Slider1), New Rectangle(0, 8, 28, 12), New Rectangle(sx, sy2 + 8, sw, sh - ItemSize)) 'Draw middle block resized
            DrawMod.DrawSimplePart2(og, BitmapStore.GetBitmap(DrawMod.TGame.Slider1), New Rectangle(0, 0, 28, 8), New Rectangle(sx, sy2, sw, 8)) 'Draw top part
            DrawMod.DrawSimplePart2(og, BitmapStore.GetBitmap(DrawMod.TGame.Slider1), New Rectangle(0, 28, 28, 8), New Rectangle(sx, sy2 + sh - 8, 28, 8)) 'Draw bottom part

            If ShowPair And DoTopAndBottom Then

            End If

        End If

        ' The white frame surrounds the item rows only, and is narrowed by 20 pixels when the
        ' scrollbar column is present.
        If DoTopAndBottom Then
            If ListSize < ListObj.ListCount Then
                DrawMod.DrawRectangle(og, 0, ItemSize, Width - 21, Height - 32, 255, 255, 255, 255, 1)
            Else
                DrawMod.DrawRectangle(og, 0, ItemSize, Width - 1, Height - 32, 255, 255, 255, 255, 1)
            End If
        Else
            If ListSize < ListObj.ListCount Then
                DrawMod.DrawRectangle(og, 0, 0, Width - 21, Height - 2, 255, 255, 255, 255, 1)
            Else
                DrawMod.DrawRectangle(og, 0, 0, Width - 1, Height - 2, 255, 255, 255, 255, 1)
            End If
        End If

        ' Only the Graphics is released; the bitmap itself belongs to the base class and is
        ' returned to the caller.
        og.Dispose()
        Return OwnBitmap
    End Function


    ''' <summary>
    ''' Returns the ListData of a clicked entry, or -1 for clicks that only scroll or that hit no
    ''' entry.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer

        Dim maxsize As Integer
        Dim oy As Integer = y
        ' Converts the pixel y to a row number, so y 40 falls in row 2.
        y = Int(y / ItemSize)

        Dim yoffset As Integer = 0
        Dim endy As Integer = 2
        Dim valueoffset As Integer = 1
        ' Without a header, item rows start at row 0, hence the lower bound of -1 and no index
        ' shift.
        If DoTopAndBottom = False Then
            endy = 1
            yoffset = -1
            valueoffset = 0
        End If
        Dim clickoffset As Integer = 20
        If ListSize >= ListObj.ListCount Then clickoffset = 0

        ' Item rows are rows 1 to ListSize + 1 with a header, or 0 to ListSize without one.
        If y > yoffset And y < ListSize + endy Then
            If x <= Width - clickoffset Then
                ' With a header and TopItem 15, a click in row 3 selects entry 3 - 1 + 15 = 17.
                y = y - valueoffset
                y = y + TopItem
                clickscroll = 0
                ' A click below the last entry leaves the selection unchanged.
                If y > ListObj.ListCount Then Return -1
                ListSelect = y
                Return ListObj.ListData(ListSelect)
            Else
                ' A click in the scrollbar column arms dragging for MouseMove and jumps the view
                ' to the clicked point.
                clickscroll = 1
                maxsize = (ListSize + 1) * ItemSize
                If DoTopAndBottom Then
                    oy = oy - ItemSize
                End If
                If oy < 1 Then oy = 1
                Dim l As Single = (oy / maxsize)
                ' Jump so the clicked point of the track becomes the middle of the view. E.g.
                ' ListSize 10, 100 entries, header shown, click at y 104: oy 88 of 176 gives 50,
                ' minus 5 gives a top of 45.
                Dim newtop As Integer = l * ListObj.ListCount
                newtop = newtop - ListSize / 2
                If newtop < 0 Then newtop = 0
                TopItem = newtop
                If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
                If 0 > TopItem Then TopItem = 0
                Return -1
            End If
        End If

        ' A click on the header row scrolls up one entry, and on the bottom arrow row down one,
        ' each clamped to the valid range.
        If y = 0 And DoTopAndBottom Then
            TopItem = TopItem - 1
            clickscroll = 0
            If 0 > TopItem Then TopItem = 0
            Return -1
        ElseIf y = ListSize + 2 And DoTopAndBottom Then
            TopItem = TopItem + 1
            clickscroll = 0
            If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
            If 0 > TopItem Then TopItem = 0
            Return -1
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Drags the view while clickscroll is armed, using the same y-to-top mapping as a scrollbar
    ''' click; returns True only when it recomputed TopItem.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean

        Dim maxsize As Integer
        Dim oy As Integer = y
        y = Int(y / ItemSize)

        Dim yoffset As Integer = 0
        Dim endy As Integer = 2
        Dim valueoffset As Integer = 1
        If DoTopAndBottom = False Then
            endy = 1
            yoffset = -1
            valueoffset = 0
        End If
        Dim clickoffset As Integer = 20
        If ListSize >= ListObj.ListCount Then clickoffset = 0

        ' A pointer above or below the item rows ends nothing but is ignored until it comes back
        ' in range.
        If y > yoffset And y < ListSize + endy And clickscroll = 1 Then

            maxsize = (ListSize + 1) * ItemSize
            If DoTopAndBottom Then
                oy = oy - ItemSize
            End If
            If oy < 1 Then oy = 1
            Dim l As Single = oy / maxsize
            Dim newtop As Integer = l * ListObj.ListCount
            newtop = newtop - ListSize / 2
            If newtop < 0 Then newtop = 0
            TopItem = newtop
            If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
            If 0 > TopItem Then TopItem = 0
            Return True
        End If

        Return False
    End Function
End Class
