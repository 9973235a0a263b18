''' <summary>
''' Word-wraps a block of text into rows once, at construction, and shows them as a scrollable list
''' of ListSize + 1 visible rows, each ItemSize pixels tall. The constructor measures words with the
''' control's font and stores each wrapped row as an item of ListObj. Paint draws the rows from
''' TopItem down inside a shaded, outlined box, plus a scroll bar when rows outnumber ListSize.
''' Click returns the data of a clicked row, or jumps TopItem to a scroll-bar point and sets
''' clickscroll, which MouseMove uses to keep dragging. Refresh swaps in another list and re-clamps
''' TopItem.
''' </summary>
Public Class TextAreaClass
    Inherits SubPartClass

    Dim ListSize As Integer
    Dim ListSelect As Integer
    Public TopItem As Integer
    Dim ListObj As ListClass
    Dim OwnFont As Font
    Dim ItemSize As Integer
    Const ItemFontOffset As Integer = 1
    Const LeftTextOffset As Integer = 5
    Dim Width As Integer
    Dim Height As Integer
    Dim Header As String
    Dim HeaderCenter As Boolean
    Dim game As GameClass

    Dim backbitmap As Bitmap
    Dim bx As Integer
    Dim by As Integer

    Dim fontcol As Color

    Dim centerit As Boolean

    Dim clickscroll As Integer

    Dim HideShade As Boolean

    ''' <summary>
    ''' Replaces the shown list and selection; an empty theader keeps the previous header. TopItem
    ''' is clamped to 0..ListCount - ListSize so a shorter list cannot leave the view scrolled past
    ''' its end, and a list shorter than ListSize yields 0.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal tListObj As ListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")

        ListObj = tListObj
        ListSelect = tlistselect
        If Len(theader) > 0 Then Header = theader

        If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
        If 0 > TopItem Then TopItem = 0
        Clear()
    End Sub


    ' trows = 1 less than listrows (need to add header on)
    Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal trows As Integer, ByVal tfont As Font, ByVal theader As String, ByVal theadercenter As Boolean, ByVal tText As String, ByVal tfontcol As Color, Optional ByVal tTop As Integer = 0, Optional ByVal tItemSize As Integer = 16, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tcenterit As Boolean = False, Optional ByVal tHideShade As Boolean = False)
        ' The base bitmap is two rows taller than the (trows + 1) rows stored in Height.
        MyBase.New(twidth, (trows + 3) * tItemSize)
        ItemSize = tItemSize

        Width = twidth
        Height = (trows + 1) * ItemSize

        game = tgame

        HideShade = tHideShade

        centerit = tcenterit

        If Not IsNothing(tbackbitmap) Then
            backbitmap = tbackbitmap.Clone
        End If

        If IsNothing(tfontcol) Then fontcol = Color.White Else fontcol = tfontcol

        bx = bbx
        by = bby


        ' 1. Sort tText to desired width..

        Dim i As Integer         ' Generic store
        Dim breaki As Integer    ' New line pos
        Dim spacei As Integer    ' Space pos   
        Dim nexti As Integer     ' set to next word (if done line)
        Dim sofar As String      ' current line
        Dim g As Graphics        ' Gcaps Graphic
        Dim un As Integer        ' Unprint to cancel print out a Word
        Dim nextlen As Integer   ' Used to readjust "nexti" in the Wrap segment
        Dim pass As Integer      ' When passed test unprint
        Dim strw As SizeF        ' Used to work out the width of if adding the next word on

        ListObj = New ListClass
        g = Graphics.FromImage(OwnBitmap)

        ' The wrap loop below measures with this same font, so rows fit when Paint draws them with
        ' it.
        If tfont Is Nothing Then OwnFont = New Font("Times New Roman", 13, FontStyle.Regular, GraphicsUnit.Pixel) Else OwnFont = tfont

        ' pass carries over from row to row: it drops to 0 when a word is pushed to a new row for
        ' not fitting. If that word fails again at the start of the next row, it is forced in, so
        ' a word wider than Width - 40 gets a row of its own instead of looping forever.
        pass = 1
        un = 1
        clickscroll = 0

        ' Each pass of the outer loop builds one row in sofar and adds it to ListObj. The inner
        ' loop keeps taking words until one does not fit, a line break is reached, or the text
        ' runs out.
        Do While Len(tText) > 0

            nexti = 1
            sofar = ""
            Do While nexti = 1

                breaki = InStr(tText, vbCrLf)
                spacei = InStr(tText, " ")

                ' With no space, 9999 lets any line break win the comparison, so text without
                ' spaces still splits at line breaks.
                If spacei = 0 Then spacei = 9999
                If (breaki < spacei) And (breaki > 0) Then

                    i = breaki
                    nexti = 0 ' Br

                    nextlen = 0
                    ' A break at position 1 adds nothing and ends the row, so consecutive breaks
                    ' produce an empty row.
                    If i <> 1 Then


                        strw = g.MeasureString(sofar + Left(tText, i - 1), OwnFont)
                        ' Rows are limited to Width - 40, leaving room for the scroll bar. If the
                        ' text before the break does not fit after earlier words, tText is left
                        ' untouched so that text starts the next row.
                        If Not (strw.Width > Width - 40) OrElse Len(sofar) = 0 Then
                            sofar = sofar + Left(tText, i - 1)
                        Else
                            nextlen = 1
                        End If
                    End If
                    ' i + 2 skips both characters of vbCrLf. A break whose text was pushed to the
                    ' next row (nextlen 1) stays in tText for that row.
                    If nextlen = 0 Then
                        If i < Len(tText) Then
                            tText = Mid(tText, i + 2)
                        Else
                            tText = ""
                        End If
                    End If


                Else
                    Dim nextstr As String          ' Next string

                    ' nextstr keeps its trailing space, so both the measured width and the stored
                    ' row include it; without a space, the whole remaining text is the last word.
                    i = InStr(tText, " ")          ' Do Space Calc and Paint
                    If i > 0 Then
                        nextstr = Left(tText, i)
                    Else
                        nextstr = tText
                    End If


                    un = 0
                    nexti = 0

                    strw = g.MeasureString(sofar + nextstr, OwnFont)

                    If Not (strw.Width > Width - 40) Then
                        pass = 1
                        un = 1
                    Else
                        ' A word that does not fit first ends the row unconsumed. For example,
                        ' with Width 240 a row is limited to 200 pixels, and a word still wider
                        ' than 200 pixels at the start of the next row is appended anyway.
                        If pass = 1 Then
                            pass = 0
                        Else
                            pass = 1
                            un = 1
                        End If
                    End If

                    If un = 1 Then
                        sofar = sofar + nextstr
                        ' After appending, tText is cut past the space and the inner loop
                        ' continues; a trailing space at the end, or no space at all, ends both
                        ' the text and the row.
                        If i > 0 Then
                            If Len(tText) >= i + 1 Then
                                tText = Mid(tText, i + 1)
                                nexti = 1
                            Else
                                tText = ""
                                nexti = 0
                            End If
                        Else
                            tText = ""
                            nexti = 0
                        End If
                    End If

                End If

            Loop


            ListObj.add(sofar, 0, "", "", "", "", -1)

        Loop

        g.Dispose()
        ListSize = trows
        ListSelect = -1
        TopItem = tTop


        HeaderCenter = theadercenter
        If Len(theader) > 0 Then Header = theader

        ' With tTop 0, ListSelect is still -1 here, so TopItem becomes -1 - Int(ListSize / 2), for
        ' example -3 for 5 rows, and is then clamped to 0.
        If tTop = 0 Then
            TopItem = ListSelect - Int(ListSize / 2)
            If TopItem < 0 Then TopItem = 0
        End If


        Me.MouseOver = True

    End Sub


    Public Overrides Function Paint() As Bitmap
        Dim i As Integer    ' Generic storage
        ' List box stuff
        Dim count As Integer
        Dim le As Integer
        Dim g As Graphics
        Dim samount As Single
        Dim szf As SizeF = Nothing

        g = Graphics.FromImage(OwnBitmap)

        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        g.TextContrast = 1

        If Not IsNothing(backbitmap) Then
            DrawSimplePart2(g, backbitmap, New Rectangle(bx, by, Width, Height), New Rectangle(0, 0, Width, Height))
        End If

        ' shade area (whole thing)
        If HideShade = False Then DrawBlock(g, 0, 0, Width - 35, ItemSize * (ListSize + 1) + 2, 0, 0, 0, 175)
        count = -1

        ' The loop covers ListSize + 1 rows, filling the Height set in the constructor; count is
        ' the row's place in the view, giving y = ItemSize * count + 1.
        For i = TopItem To TopItem + ListSize

            count += 1


            If i <= ListObj.ListCount Then

                If Not centerit Then
                    DrawTextColoured(g, ListObj.ListName(i), OwnFont, LeftTextOffset, ItemSize * (count) + ItemFontOffset, fontcol)
                Else
                    szf = g.MeasureString(ListObj.ListName(i), OwnFont)
                    ' Centering uses the text area width Width - 40, not the full width, and
                    ' LeftTextOffset is still added. A row wider than that area is clamped to
                    ' start at the left offset.
                    le = (Width - 40) / 2 - (szf.Width / 2)
                    If 0 > le Then le = 0
                    DrawTextColoured(g, ListObj.ListName(i), OwnFont, le + LeftTextOffset, ItemSize * (count) + ItemFontOffset, fontcol)
                End If


            End If

        Next
        


        ' List box outline
        If HideShade = False Then DrawRectangle(g, 0, 0, Width - 35, ItemSize * (ListSize + 1) + 2, 255, 255, 255, 255, 1)

        ' Scroll bar if needed
        If ListSize < ListObj.ListCount Then
            ' The scroll bar is a 28-pixel strip at Width - 29, as tall as the visible rows.
            DrawLorvezaBlock(g, Width - 29, ItemSize * 0, 28, ItemSize * (ListSize + 1))

            Dim sblock As Integer
            Dim pixs As Integer
            Dim pixc As Integer
            ' These locals hide the bx and by fields that position the background copy.
            Dim bx As Integer
            Dim by As Integer
            Dim bw As Integer
            Dim bh As Integer

            sblock = (ListSize + 1) * ItemSize

            ' pixel size (small)
            If ListObj.ListCount > 0 Then
                samount = ListSize / ListObj.ListCount
            Else
                samount = 1
            End If
            If samount > 1 Then samount = 1 ' never more than the box size!
            ' Thumb length is the visible share of the rows, capped at the full track: with
            ' ItemSize 16 and ListSize 5 the track is 96 pixels, and 20 rows give Int(96 * 5 / 20)
            ' = 24.
            pixs = Int(sblock * samount)


            ' pixel change (where to start)
            If ListObj.ListCount > 0 Then
                samount = TopItem / ListObj.ListCount
            Else
                samount = 0
            End If
            If samount > 1 Then samount = 1
            If ListSize < ListObj.ListCount Then

                ' The thumb offset is TopItem's share of the rows: TopItem 15 of 20 gives Int(96 *
                ' 0.75) = 72.
                pixc = Int(sblock * samount)

                If pixs < 20 Then pixs = 20
                ' A thumb drawn 2 pixels down that would pass the track bottom is moved up by the
                ' overflow: 72 + 2 + 24 = 98 exceeds 96, so pixc becomes 70.
                If pixc + 2 + pixs > ItemSize * (ListSize + 1) Then
                    pixc = pixc + ((ItemSize * (ListSize + 1)) - (pixc + 2 + pixs))
                    If 0 > pixc Then pixc = 0
                End If

                bx = 1 + (Width - 28)
                by = pixc + 2
                bw = 28
                bh = pixs
                ' The thumb is drawn in three slices of SLIDER1: the 12-pixel middle band
                ' stretched to bh - 16, then the 8-pixel top and bottom caps taken from source
                ' rows 0 and 28.
                DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.SLIDER1), New Rectangle(0, 8, 28, 12), New Rectangle(bx, by + 8, bw, bh - 16))
                DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.SLIDER1), New Rectangle(0, 0, 28, 8), New Rectangle(bx, by, bw, 8))
                DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.SLIDER1), New Rectangle(0, 28, 28, 8), New Rectangle(bx, by + bh - 8, 28, 8))

            End If


        End If


        g.Dispose()
        Return OwnBitmap

    End Function
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim oy As Integer


        oy = y

        ' Int floors y to a row index, so only rows 0 to ListSize, the drawn ones, react; clicks
        ' below them return -1.
        y = Int(y / ItemSize)

        If (y >= 0) And (y <= ListSize) Then


            ' Left of Width - 20, a click selects the row under it, offset by TopItem, and ends
            ' any scroll drag. It returns -1 past the end of the list.
            If x < Width - 20 Then
                y = y + TopItem
                If y > ListObj.ListCount Then Return -1
                ListSelect = y
                clickscroll = 0
                Return ListObj.ListData(ListSelect)
            Else

                ' At the right edge, clickscroll is set so MouseMove keeps scrolling while the
                ' pointer stays over the rows.
                clickscroll = 1

                Dim sblock As Integer
                Dim pixc As Integer
                Dim samount As Single
                sblock = (ListSize + 1) * ItemSize

                ' The position, less one row and at least 1, is taken as a fraction of the track
                ' and turned into a row index, then half the visible rows are subtracted. With
                ' ItemSize 16, ListSize 4, 20 rows and oy 56, this gives 40 / 80 = 0.5, then 10
                ' rows, then TopItem 8.
                oy = oy - ItemSize
                If oy < 1 Then oy = 1

                ' pixel change (where to start)
                samount = oy / sblock

                pixc = samount * ListObj.ListCount
                pixc = pixc - ListSize / 2
                If 0 > pixc Then pixc = 0

                TopItem = pixc

                ' The same clamp as Refresh keeps TopItem between 0 and ListCount - ListSize.
                If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
                If 0 > TopItem Then TopItem = 0

                Return -1

            End If
        End If

        Return -1

    End Function

    Public Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim pixc As Integer
        Dim samount As Single
        Dim sblock As Integer
        Dim oy As Integer
        oy = y

        y = Int(y / ItemSize)

        If (y >= 0) And (y <= ListSize) Then

            ' Only after a scroll-bar click does moving recompute TopItem, using the same formula
            ' as Click; clickscroll stays 1 until a row click clears it. True is returned whenever
            ' that recomputation ran.
            If clickscroll = 1 Then


                sblock = (ListSize + 1) * ItemSize

                oy = oy - ItemSize
                If oy < 1 Then oy = 1

                ' pixel change (where to start)
                samount = oy / sblock

                pixc = samount * ListObj.ListCount
                pixc = pixc - ListSize / 2
                If 0 > pixc Then pixc = 0

                TopItem = pixc

                If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
                If 0 > TopItem Then TopItem = 0

                Return True

            End If

        End If

        Return False

    End Function

End Class
