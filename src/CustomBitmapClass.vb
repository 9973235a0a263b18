''' <summary>
''' Renders the game's visual pieces into GDI+ bitmaps: action cards, a scaled minimap of the whole
''' map, unit counters, history-map force counters and single 64x48 hex tiles. Every method reads
''' its state from the GameClass passed to the constructor: map, regimes, units and rule variables
''' through Data, and the current order mode and overlay switches through EditObj. DrawHex is the
''' central tile renderer and calls DrawUnit and DrawHistoryForce to stamp counters onto its own
''' surface, while MakeMiniMap calls DrawHex per hex when real hex art is wanted. DrawUnit,
''' DrawHistoryForce and DrawHex draw into scratch bitmaps created once in the constructor and
''' return those same objects, so a returned bitmap is overwritten by the next call of the same kind
''' and must be drawn or copied first.
''' </summary>
Public Class CustomBitmapClass

    ''' <summary>
    ''' Every drawing method reaches map data, rule variables, edit state, helper functions and
    ''' sprite ids through this reference, so it is set in the constructor before any other member
    ''' can run.
    ''' </summary>
    Dim game As GameClass ' store whole game to give access to its methods and variables
    ''' <summary>
    ''' Graphics fields reassigned on every call rather than kept: g2 ends up on the 38x38 unit
    ''' canvas or on a caller's surface, g3 on the 64x48 hex canvas or on a caller's surface, so
    ''' whatever a method draws goes to the last surface assigned.
    ''' </summary>
    Dim g2, g3 As System.Drawing.Graphics
    ''' <summary>
    ''' Scratch canvas of one unit counter (38x38); DrawUnit and DrawHistoryForce draw here when no
    ''' target surface is given and return this same object, so its contents change with the next
    ''' such call.
    ''' </summary>
    Dim tmpbmp2 As Bitmap
    ''' <summary>
    ''' Scratch canvas of exactly one hex tile, 64x48, the same size as every source and destination
    ''' rectangle used in DrawHex; DrawHex returns this object when it draws on its own.
    ''' </summary>
    Dim tmpbmp3 As Bitmap
    ''' <summary>
    ''' Pixel-sized fonts used by DrawHistoryForce for force numbers and by DrawHex for loss
    ''' numbers, five-letter hex labels and one-letter big labels.
    ''' </summary>
    Dim numberFont, labelFont, bigLabelFont As System.Drawing.Font

    ''' <summary>
    ''' Pixel-sized font for the power number on unit counters; public, so code outside the class
    ''' can draw text that matches the counters.
    ''' </summary>
    Public stdFont1 As System.Drawing.Font

    ''' <summary>
    ''' Builds the two scratch canvases and all fonts once, so the per-hex and per-unit methods,
    ''' called many times per frame, only reuse them.
    ''' </summary>
    Sub New(ByVal tgame As GameClass)
        game = tgame

        tmpbmp2 = New Bitmap(38, 38, Imaging.PixelFormat.Format32bppPArgb)
        ' The resolution is set from DrawMod's DPI values on each canvas created here, so GDI+
        ' treats the canvases and the other images drawn through DrawMod with the same DPI.
        tmpbmp2.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        tmpbmp2.MakeTransparent(Color.FromArgb(255, 255, 0, 255))
        ' This first Graphics is replaced by DrawUnit and DrawHistoryForce on each call; it only
        ' keeps g2 from being empty after construction.
        g2 = Graphics.FromImage(tmpbmp2)

        tmpbmp3 = New Bitmap(64, 48, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp3.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        tmpbmp3.MakeTransparent(Color.FromArgb(255, 255, 0, 255))
        ' As with g2, DrawHex replaces g3 on each call, either with a new Graphics on this canvas
        ' or with the caller's surface.
        g3 = Graphics.FromImage(tmpbmp3)

        ' All four fonts use GraphicsUnit.Pixel so their size in pixels stays fixed; the counter
        ' and label offsets used below are tuned to these sizes.
        stdFont1 = New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel)
        numberFont = New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel)
        labelFont = New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel)
        bigLabelFont = New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel)

    End Sub


    ''' <summary>
    ''' Builds a new 300x450 card bitmap for ActionCardObj(nr) in layers: background by colour
    ''' scheme, optional event picture in a frame, a title shrunk to fit, the cost, then body text
    ''' with its placeholder tags resolved and laid out by TextAreaClass. Unlike the other drawing
    ''' methods it allocates a fresh bitmap each call, so the result belongs to the caller and is
    ''' not overwritten later.
    ''' </summary>
    Public Function DrawActionCard(ByVal nr As Integer, Optional ByVal roundnr As Integer = -1) As Bitmap
        Dim tmpbmp As Bitmap
        tmpbmp = New Bitmap(300, 450, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)

        Dim g As Graphics
        g = Graphics.FromImage(tmpbmp)

        ' Scheme to background: zero or less uses CARD1, 1 to 3 use CARD2 to CARD4, and 4 or any
        ' higher value uses CARD5; for example a scheme of 7 falls to the final Else and also gets
        ' CARD5.
        If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
            DrawMod.DrawSimple(g, game.CARD1, 0, 0)
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
            DrawMod.DrawSimple(g, game.CARD2, 0, 0)
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
            DrawMod.DrawSimple(g, game.CARD3, 0, 0)
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
            DrawMod.DrawSimple(g, game.CARD4, 0, 0)
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
            DrawMod.DrawSimple(g, game.CARD5, 0, 0)
        Else
            DrawMod.DrawSimple(g, game.CARD5, 0, 0)
        End If

        Dim s, ga, s3 As String
        Dim xb, xa, a, c, tmprnr As Integer
        Dim safex, safey As Integer

        ' EventPicNr -1 means the card has no picture; otherwise it indexes game.Data.EventPicNr,
        ' which supplies the BitmapStore id. The picture is scaled into 260x194 at (17,66) and the
        ' frame drawn afterwards at the same origin so it sits on top.
        If game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            DrawMod.DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr)), 17, 66, 260, 194)
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ACTIONFRAME), 17, 66)
        End If


        Dim size As SizeF
        Dim printFont As Font
        ' first we draw the title
        size = New SizeF
        ' Title sizing tries Arial Black from 14 down to 7 and stops at the first size no wider
        ' than 250. If none fits, the For loop runs out and leaves a at 6, so the title is drawn
        ' at 6. Example: widths 270 at 14 and 248 at 13 give a = 13.
        For a = 14 To 7 Step -1
            ' Probe fonts use the Font default unit (points) while the title is drawn with the
            ' same number in pixels; a point is larger than a pixel on a standard display, so the
            ' drawn title comes out narrower than the width measured here.
            printFont = New Font("Arial Black", a)
            size = g.MeasureString(game.Data.ActionCardObj(nr).Title, printFont)
            ' Each probe font is disposed straight after measuring, because up to eight are
            ' created per card.
            printFont.Dispose()
            If size.Width <= 250 Then
                Exit For
            End If
        Next
        ' The title goes at (21,26) in white at the size the loop settled on.
        DrawMod.DrawTextColoured(g, game.Data.ActionCardObj(nr).Title, New Font("Arial Black", a, FontStyle.Regular, GraphicsUnit.Pixel), 21, 26, Color.White)

        ' then we draw the cost-number
        ga = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
        ' A cost of -1 is shown as N/A; any other value goes through Str, which adds a leading
        ' space for non-negative numbers, and Trim removes it.
        If game.Data.ActionCardObj(nr).PPCost = -1 Then ga = "N/A"
        ' The cost is drawn at (223,26) in 22 px bold, in the upper right corner across from the
        ' title.
        DrawMod.DrawTextColoured(g, ga, New Font("Arial Black", 22, FontStyle.Bold, GraphicsUnit.Pixel), 223, 26, Color.White)

        ' then we draw the text
        s = game.Data.ActionCardObj(nr).Text

        Dim tmpbmp2 As Bitmap
        Dim cc, dd As Integer
        Dim safes As String

        ' safey acts as a changed flag: each pass tries the first occurrence of each of six tag
        ' kinds and sets it when a replacement is made, and the loop repeats until a pass changes
        ' nothing. Example with GameSlot(3)=10 and GameSlot(4)=20: "[gamevar]3[/gamevar] of
        ' [gamevar]4[/gamevar]" becomes "10 of [gamevar]4[/gamevar]", then "10 of 20", and the
        ' third pass ends the loop. A substituted value that itself holds tag text is expanded on
        ' a later pass.
        safey = 1
        safes = s
        Do While safey = 1
            safey = 0
            ' InStr is 1-based and returns 0 when the tag is absent, so cc > 0 means an opening
            ' tag exists.
            cc = InStr(safes, "[gamevar]")
            If cc > 0 Then
                dd = InStr(safes, "[/gamevar]")
                ' Only the first closing tag is found, so it must lie after the opening tag; if a
                ' stray closing tag comes first, this tag kind stays literal and does not set the
                ' flag, so it cannot cause an endless loop.
                If dd > cc And dd > 0 Then
                    ' Mid takes the text between the tags. Worked example on
                    ' "A[gamevar]12[/gamevar]B": cc = 2, the opening tag is 9 characters, so the
                    ' value starts at 11; dd = 13, giving length 13 - 11 = 2, which is "12".
                    s3 = Mid(safes, cc + Len("[gamevar]"), dd - (cc + Len("[gamevar]")))
                    ' Val reads a leading number and yields 0 for text without one, so a malformed
                    ' value such as "x" reads slot 0.
                    safex = Val(s3)  ' den wert
                    ga = Trim(Str(game.Data.GameSlot(safex)))
                    ' The string is rebuilt as text before the tag, the value, then text after the
                    ' closing tag; for the example above that is "A" + value + "B".
                    s = Left(safes, cc - 1) + ga + Mid(safes, dd + Len("[/gamevar]"))
                    safes = s
                    safey = 1
                End If
            End If
            ' Same pattern as gamevar, but the number indexes game.Data.TempVar.
            cc = InStr(safes, "[tempvar]")
            If cc > 0 Then
                dd = InStr(safes, "[/tempvar]")
                If dd > cc And dd > 0 Then
                    s3 = Mid(safes, cc + Len("[tempvar]"), dd - (cc + Len("[tempvar]")))
                    safex = Val(s3)  ' den wert
                    ga = Trim(Str(game.Data.TempVar(safex)))
                    s = Left(safes, cc - 1) + ga + Mid(safes, dd + Len("[/tempvar]"))
                    safes = s
                    safey = 1
                End If
            End If
            ' Inserts the Name string of the regime whose index is between the tags, rather than a
            ' number.
            cc = InStr(safes, "[regimename]")
            If cc > 0 Then
                dd = InStr(safes, "[/regimename]")
                If dd > cc And dd > 0 Then
                    s3 = Mid(safes, cc + Len("[regimename]"), dd - (cc + Len("[regimename]")))
                    tmprnr = Val(s3)  ' den wert
                    ga = game.Data.RegimeObj(tmprnr).Name
                    s = Left(safes, cc - 1) + ga + Mid(safes, dd + Len("[/regimename]"))
                    safes = s
                    safey = 1
                End If
            End If
            ' Inserts the Name of the unit whose index is between the tags.
            cc = InStr(safes, "[unitname]")
            If cc > 0 Then
                dd = InStr(safes, "[/unitname]")
                If dd > cc And dd > 0 Then
                    s3 = Mid(safes, cc + Len("[unitname]"), dd - (cc + Len("[unitname]")))
                    tmprnr = Val(s3)  ' den wert
                    ga = game.Data.UnitObj(tmprnr).Name
                    s = Left(safes, cc - 1) + ga + Mid(safes, dd + Len("[/unitname]"))
                    safes = s
                    safey = 1
                End If
            End If
            ' Needs two numbers, "regime,slot": "[regimevar]2,5[/regimevar]" becomes
            ' RegimeObj(2).RegimeSlot(5). Without a comma the tag is left as it is and the flag
            ' stays clear, so it is not retried.
            cc = InStr(safes, "[regimevar]")
            If cc > 0 Then
                dd = InStr(safes, "[/regimevar]")
                If dd > cc And dd > 0 Then
                    s3 = Mid(safes, cc + Len("[regimevar]"), dd - (cc + Len("[regimevar]")))
                    ' xa holds the comma position first and is then reused for the slot index.
                    xa = InStr(s3, ",")
                    If xa > 0 Then
                        ga = Left(s3, xa - 1)
                        xb = Val(ga)
                        ga = Mid(s3, xa + 1)
                        xa = Val(ga)
                        ga = Trim(Str(game.Data.RegimeObj(xb).RegimeSlot(xa)))
                        s = Left(safes, cc - 1) + ga + Mid(safes, dd + Len("[/regimevar]"))
                        safes = s
                        safey = 1
                    End If
                End If
            End If
            ' Needs two numbers "x,y" and inserts the hex name GetHexName returns for that
            ' coordinate; without a comma the tag stays literal.
            cc = InStr(safes, "[hexname]")
            If cc > 0 Then
                dd = InStr(safes, "[/hexname]")
                If dd > cc And dd > 0 Then
                    s3 = Mid(safes, cc + Len("[hexname]"), dd - (cc + Len("[hexname]")))
                    xa = InStr(s3, ",")
                    If xa > 0 Then
                        ga = Left(s3, xa - 1)
                        xb = Val(ga)
                        ga = Mid(s3, xa + 1)
                        xa = Val(ga)
                        ga = game.HandyFunctionsObj.GetHexName(xb, xa)
                        s = Left(safes, cc - 1) + ga + Mid(safes, dd + Len("[/hexname]"))
                        safes = s
                        safey = 1
                    End If
                End If
            End If


        Loop
        ' After the loop safes holds the fully substituted body text.
        s = safes
        Dim textobj As TextAreaClass
        ' The body is laid out by TextAreaClass in 13 px Times New Roman; its painted result is
        ' stamped at (15,275), just below the picture area, which ends at 66 + 194 = 260.
        textobj = New TextAreaClass(game, 282, 10, New Font("Times New Roman", 13, FontStyle.Regular, GraphicsUnit.Pixel), "", False, s, Color.Black, 0, 16, tmpbmp, 15, 275, False, True)
        tmpbmp2 = textobj.Paint
        DrawMod.DrawSimple(g, tmpbmp2, 15, 275)
        ' Only the Graphics is released; the card bitmap is returned to the caller.
        g.Dispose()
        g = Nothing
        DrawActionCard = tmpbmp
    End Function


    ''' <summary>
    ''' Paints the whole map into the caller's tempBmp at bwidth x bheight, one square cell per hex
    ''' with odd columns shifted half a cell down. Cell colour comes from landscape, owner and
    ''' shroud memory; realhex pastes a scaled strip of DrawHex art under a tint instead; rivers,
    ''' roads and a unit marker follow when cells are big enough, then victory-point hexes are
    ''' marked. predrawn means tempBmp already holds the map, so the clear, the hex art, regime
    ''' blending and rivers and roads are skipped and mostly overlays are added.
    ''' </summary>
    Public Sub MakeMiniMap(ByVal tempBmp As Bitmap, ByVal bwidth As Integer, ByVal bheight As Integer, ByVal alsounits As Boolean, Optional ByVal realhex As Boolean = False, Optional ByVal alsoshading As Boolean = True, Optional ByVal predrawn As Boolean = False)
        Dim hexwidth, hexheight As Single
        Dim marginwidth, marginheight As Integer
        Dim tmpg As Graphics
        Dim usewidth, useheight As Single
        Dim cx, cy As Integer
        Dim counter, u, i, regnr, nn, tmpnr, tmpgreen, tx, ty As Integer
        Dim tmpcolor As System.Drawing.Color
        Dim black As Boolean
        Dim x, y, x2, y2 As Integer
        Dim textsize As SizeF
        Dim tmpstring As String
        Dim showhex As Boolean

        textsize = New SizeF

        ' The Graphics wraps the caller's bitmap and is disposed on both exit paths; the bitmap
        ' itself stays with the caller.
        tmpg = Graphics.FromImage(tempBmp)
        If predrawn = False Then
            ' Unless the map is predrawn, the image is first cleared to opaque black, which is
            ' what cells without a landscape show.
            DrawMod.Clear(tmpg, 0, 0, 0, 255)
        End If

        ' A dimension of -1 means no map is loaded; the method leaves the cleared image and stops
        ' before dividing by MapWidth + 1.
        If game.Data.MapWidth = -1 Or game.Data.MapHeight = -1 Then
            tmpg.Dispose()
            Exit Sub
        End If
        ' There are MapWidth + 1 columns and MapHeight + 1 rows because indices run from 0 to
        ' MapWidth inclusive; for example a 200 px wide image with MapWidth 39 gives 5 px per
        ' column.
        hexwidth = (bwidth / (game.Data.MapWidth + 1))
        hexheight = (bheight / (game.Data.MapHeight + 1))
        marginheight = 0

        ' Cells are kept square by taking the smaller of the two sizes and centring the map along
        ' the other axis. Example: 300x100 image, MapWidth 29, MapHeight 19 gives 10 by 5;
        ' marginwidth = 150 - 5/10 * 150 = 75 and hexwidth becomes 5, so the map fills 30 * 5 =
        ' 150 px with 75 px free on each side.
        If hexwidth > hexheight Then
            marginwidth = CInt((bwidth / 2) - (hexheight / hexwidth * (bwidth / 2)))
            hexwidth = hexheight
        End If
        ' After the first adjustment both sizes are equal, so at most one of the two blocks runs
        ' and only one axis gets a margin.
        If hexheight > hexwidth Then
            marginheight = CInt((bheight / 2) - (hexwidth / hexheight * (bheight / 2)))
            hexheight = hexwidth
        End If


        usewidth = hexwidth
        useheight = hexheight


        For cx = 0 To game.Data.MapWidth
            For cy = 0 To game.Data.MapHeight
                ' Hexes with LandscapeType -1 are skipped entirely and leave the background
                ' showing.
                If game.Data.HexObj(cx, cy).LandscapeType > -1 Then
                    ' Cell position: with 4 px cells, hex (3,2) gets ty = 8 - 2 = 6, and since
                    ' column 3 is odd it moves down to 8; even column 2 keeps 6. (cx + 10) Mod 2
                    ' is simply the column parity for non-negative cx.
                    tx = CInt(Int(usewidth * cx) + marginwidth)
                    ty = CInt(Int(useheight * cy) - (hexheight / 2) + marginheight)
                    If (cx + 10) Mod 2 > 0 Then
                        ty = CInt(ty + (hexheight / 2))
                    End If

                    ' Each cell is drawn one pixel larger than the spacing so that neighbouring
                    ' cells overlap and no gaps appear from Int truncation of the positions.
                    x2 = CInt(usewidth + 1)
                    y2 = CInt(useheight + 1)
                    black = False
                    ' With the shroud off, a landscape whose Red is -1 has no fixed minimap
                    ' colour: sea is dark blue, owned land takes the regime colour, unowned land a
                    ' standard green. Producing locations and VP hexes are painted black, but only
                    ' when cells are at least 4 px, so on tiny maps they do not drown the owner
                    ' colours.
                    If game.Data.ShrowdOn = False Then
                        If game.Data.LandscapeTypeObj(game.Data.HexObj(cx, cy).LandscapeType).Red = -1 Then
                            If game.Data.LandscapeTypeObj(game.Data.HexObj(cx, cy).LandscapeType).IsSea = True Then
                                tmpcolor = Color.FromArgb(255, 0, 0, 150)
                            Else
                                u = game.Data.HexObj(cx, cy).Regime
                                If u = -1 Then
                                    tmpcolor = Color.FromArgb(255, 40, 200, 60)
                                Else
                                    tmpcolor = (Color.FromArgb(255, game.Data.RegimeObj(u).Red, game.Data.RegimeObj(u).Green, game.Data.RegimeObj(u).Blue))
                                End If
                                If game.Data.HexObj(cx, cy).Location > -1 And x2 >= 4 And y2 >= 4 Then
                                    If game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(cx, cy).Location).Type).MaxProd > 0 Then
                                        tmpcolor = Color.FromArgb(255, 0, 0, 0)
                                    End If
                                End If
                                If game.Data.HexObj(cx, cy).VP > 0 And x2 >= 4 And y2 >= 4 Then
                                    tmpcolor = Color.FromArgb(255, 0, 0, 0)
                                End If

                            End If
                        Else
                            ' A landscape with its own colour is blended with the owner: each
                            ' channel becomes c * (0.5 + 0.5 * regime / 255). Example: landscape
                            ' red 200 gives 100 under a regime red of 0 and stays 200 under 255.
                            ' Blending is skipped when predrawn.
                            tmpcolor = Color.FromArgb(255, game.Data.LandscapeTypeObj(game.Data.HexObj(cx, cy).LandscapeType).Red, game.Data.LandscapeTypeObj(game.Data.HexObj(cx, cy).LandscapeType).Green, game.Data.LandscapeTypeObj(game.Data.HexObj(cx, cy).LandscapeType).Blue)
                            u = game.Data.HexObj(cx, cy).Regime
                            If u > -1 And predrawn = False Then
                                tmpcolor = Color.FromArgb(255, CInt(tmpcolor.R * 0.5 + 0.5 * tmpcolor.R * (game.Data.RegimeObj(u).Red / 255)), CInt(tmpcolor.G * 0.5 + 0.5 * tmpcolor.G * (game.Data.RegimeObj(u).Green / 255)), CInt(tmpcolor.B * 0.5 + 0.5 * tmpcolor.B * (game.Data.RegimeObj(u).Blue / 255)))
                            End If

                        End If
                    End If

                    ' if shrowding is on, we have to modify the color, as it happens now..
                    If game.Data.ShrowdOn = True Then showhex = True
                    ' Shroud colouring applies only in play rounds. Hexes seen this turn clear
                    ' showhex, which lets roads and units be drawn, and get full-alpha colours
                    ' from remembered landscape and owner; never-recorded hexes (LastLT -1) become
                    ' black and keep showhex set.
                    If game.Data.ShrowdOn = True And game.Data.Round <> 0 Then
                        If game.Data.HexObj(cx, cy).SeeNow(game.Data.Turn) > 0 Then
                            showhex = False
                            If game.Data.HexObj(cx, cy).LastLT(game.Data.Turn) = -1 Then
                                tmpcolor = Color.FromArgb(255, 0, 0, 0)
                                black = True
                                showhex = True
                            ElseIf game.Data.LandscapeTypeObj(game.Data.HexObj(cx, cy).LandscapeType).IsSea = False Then
                                ' normal ? always overly green..
                                If game.Data.HexObj(cx, cy).LastReg(game.Data.Turn) > -1 Then
                                    u = game.Data.HexObj(cx, cy).LastReg(game.Data.Turn) ' regime.color
                                    tmpcolor = (Color.FromArgb(255, game.Data.RegimeObj(u).Red, game.Data.RegimeObj(u).Green, game.Data.RegimeObj(u).Blue))
                                Else
                                    tmpcolor = Color.FromArgb(255, 40, 200, 60)
                                End If
                                If game.Data.HexObj(cx, cy).Location > -1 AndAlso game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(cx, cy).Location).Type).MaxProd > 0 Then
                                    tmpcolor = Color.FromArgb(255, 0, 0, 0)
                                End If
                                If game.Data.HexObj(cx, cy).VP > 0 Then
                                    tmpcolor = Color.FromArgb(255, 0, 0, 0)
                                End If
                            Else
                                ' Currently seen sea is shown as a darker blue than in unshrouded
                                ' play.
                                tmpcolor = (Color.FromArgb(255, 0, 0, 80))
                            End If
                        Else
                            ' Hexes not seen now but remembered get the same colours at alpha 200;
                            ' hexes never seen are black with black set, which makes the realhex
                            ' branch cover the tile art completely.
                            If game.Data.HexObj(cx, cy).LastLT(game.Data.Turn) > -1 Then
                                If game.Data.LandscapeTypeObj(game.Data.HexObj(cx, cy).LandscapeType).IsSea = False Then
                                    ' normal ? always overly green..
                                    If game.Data.HexObj(cx, cy).LastReg(game.Data.Turn) > -1 Then
                                        u = game.Data.HexObj(cx, cy).LastReg(game.Data.Turn) ' regime.color
                                        tmpcolor = (Color.FromArgb(200, game.Data.RegimeObj(u).Red, game.Data.RegimeObj(u).Green, game.Data.RegimeObj(u).Blue))
                                    Else
                                        tmpcolor = Color.FromArgb(200, 40, 200, 60)
                                    End If
                                Else
                                    tmpcolor = (Color.FromArgb(200, 0, 0, 80))
                                End If
                            Else
                                tmpcolor = Color.FromArgb(255, 0, 0, 0)
                                black = True
                            End If
                        End If
                    End If


                    ' Without real hex art the cell is a plain block in the computed colour, alpha
                    ' included.
                    If realhex = False Then
                        DrawMod.DrawBlock(tmpg, tx, ty, x2, y2, tmpcolor.R, tmpcolor.G, tmpcolor.B, tmpcolor.A)
                    Else
                        If predrawn = False Then
                            ' Takes the 40x48 strip starting at x 12 of the 64x48 tile, the middle
                            ' of the hex without its side points, and scales it into the cell.
                            ' DrawHex is called in info, no-shader and predraw mode, so it adds no
                            ' units, selection marks, labels or fog shade.
                            tmpg.DrawImage(DrawHex(cx, cy, True, True, True), New Rectangle(tx, ty, x2, y2), New Rectangle(12, 0, 40, 48), GraphicsUnit.Pixel)
                        End If

                        ' And binds tighter than Or, so this condition reduces to alsoshading
                        ' being True whatever predrawn is.
                        If alsoshading = True And predrawn = True Or predrawn = False And alsoshading = True Then
                            If black = True Then
                                DrawMod.DrawBlock(tmpg, tx, ty, x2, y2, tmpcolor.R, tmpcolor.G, tmpcolor.B, tmpcolor.A)
                            Else
                                ' Over real art the tint uses a quarter of the alpha: 255 becomes
                                ' 64 and the remembered 200 becomes 50, so the art stays visible;
                                ' black cells keep full alpha.
                                DrawMod.DrawBlock(tmpg, tx, ty, x2, y2, tmpcolor.R, tmpcolor.G, tmpcolor.B, CInt(tmpcolor.A / 4))
                            End If
                        End If
                    End If
                    ' nn marks a hex that has recorded landscape memory for the current turn in
                    ' play rounds; rivers are drawn for those and for hexes seen now.
                    nn = 0
                    If game.Data.Round > 0 Then
                        If game.Data.HexObj(cx, cy).LastLT(game.Data.Turn) > -1 Then nn = 1
                    End If
                    If showhex = False Or nn = 1 Then
                        If x2 >= 3 And y2 >= 3 And predrawn = False Then
                            ' a) now the rivers
                            For i = 0 To 5
                                If game.Data.HexObj(cx, cy).RiverType(i) > -1 Then
                                    If i = 0 Then
                                        DrawMod.drawLine(tmpg, tx, ty, tx + x2, ty, 0, 0, 150, 255, 1)
                                    End If
                                    If i = 1 Then
                                        DrawMod.drawLine(tmpg, tx + x2, ty, tx + x2, CInt(ty + (y2 / 2)), 0, 0, 150, 255, 1)
                                    End If
                                    If i = 2 Then
                                        DrawMod.drawLine(tmpg, tx + x2, CInt(ty + (y2 / 2)), tx + x2, ty + y2, 0, 0, 150, 255, 1)
                                    End If
                                    If i = 3 Then
                                        DrawMod.drawLine(tmpg, tx, ty + y2, tx + x2, ty + y2, 0, 0, 150, 255, 1)
                                    End If
                                    If i = 4 Then
                                        DrawMod.drawLine(tmpg, tx, CInt(ty + (y2 / 2)), tx, ty + y2, 0, 0, 150, 255, 1)
                                    End If
                                    If i = 5 Then
                                        DrawMod.drawLine(tmpg, tx, ty, tx, CInt(ty + (y2 / 2)), 0, 0, 150, 255, 1)
                                    End If
                                End If
                            Next
                        End If
                    End If

                    If showhex = False Then
                        If x2 >= 4 And y2 >= 4 And predrawn = False Then
                            ' b) now the roads
                            For i = 0 To 5
                                If game.Data.HexObj(cx, cy).RoadType(i) > -1 Then
                                    u = game.Data.RoadTypeObj(game.Data.HexObj(cx, cy).RoadType(i)).Thickness
                                    If i = 0 Then
                                        DrawMod.drawLine(tmpg, tx + x2 / 2, ty + y2 / 2, tx + x2 / 2, ty, 0, 0, 0, 255, u)
                                    End If
                                    If i = 1 Then
                                        DrawMod.drawLine(tmpg, tx + x2 / 2, ty + y2 / 2, tx + x2, ty + y2 * 0.25, 0, 0, 0, 255, u)
                                    End If
                                    If i = 2 Then
                                        DrawMod.drawLine(tmpg, tx + x2 / 2, ty + y2 / 2, tx + x2, ty + y2 * 0.75, 0, 0, 0, 255, u)
                                    End If
                                    If i = 3 Then
                                        DrawMod.drawLine(tmpg, tx + x2 / 2, ty + y2 / 2, tx + x2 / 2, ty + y2, 0, 0, 0, 255, u)
                                    End If
                                    If i = 4 Then
                                        DrawMod.drawLine(tmpg, tx + x2 / 2, ty + y2 / 2, tx, ty + y2 * 0.75, 0, 0, 0, 255, u)
                                    End If
                                    If i = 5 Then
                                        DrawMod.drawLine(tmpg, tx + x2 / 2, ty + y2 / 2, tx, ty + y2 * 0.25, 0, 0, 0, 255, u)
                                    End If
                                End If
                            Next
                        End If
                        ' Exit For stops the scan at the first unit the current turn can see and
                        ' leaves i on its index, which the marker code below reuses; UnitCounter
                        ' -1 means an empty list, so the loop does not run.
                        If alsounits = True Then
                            nn = 0
                            For i = 0 To game.Data.HexObj(cx, cy).UnitCounter
                                If game.HandyFunctionsObj.CanWeSeeUnit(game.Data.HexObj(cx, cy).UnitList(i), game.Data.Turn) > 0 Then
                                    nn = 1
                                    Exit For
                                End If
                            Next

                            If nn = 1 Then

                                ' The marker colour comes from the people's RegCol override when
                                ' the unit has a people with RegCol set, otherwise from the unit's
                                ' own regime.
                                regnr = game.Data.UnitObj(game.Data.HexObj(cx, cy).UnitList(i)).Regime
                                If game.HandyFunctionsObj.GetUnitPeople(game.Data.HexObj(cx, cy).UnitList(i)) > -1 Then
                                    If game.Data.PeopleObj(game.HandyFunctionsObj.GetUnitPeople(game.Data.HexObj(cx, cy).UnitList(i))).RegCol > -1 Then
                                        regnr = game.Data.PeopleObj(game.HandyFunctionsObj.GetUnitPeople(game.Data.HexObj(cx, cy).UnitList(i))).RegCol
                                    End If
                                End If


                                ' The colour is darkened by 50 per channel and clamped at 0:
                                ' regime colour (30,120,200) gives (0,70,150).
                                tmpnr = game.Data.RegimeObj(regnr).Red - 50
                                tmpgreen = game.Data.RegimeObj(regnr).Green - 50
                                u = game.Data.RegimeObj(regnr).Blue - 50
                                If tmpnr < 0 Then tmpnr = 0
                                If tmpgreen < 0 Then tmpgreen = 0
                                If u < 0 Then u = 0


                                ' The marker fills the middle half of the cell and gets a 1 px
                                ' white frame so it stands out from a cell of the same colour.
                                DrawMod.DrawBlock(tmpg, CInt(tx + (x2 * 0.25)), CInt(ty + (y2 * 0.25)), CInt(x2 * 0.5), CInt(y2 * 0.5), tmpnr, tmpgreen, u, 255)
                                DrawMod.DrawRectangle(tmpg, CInt(tx + (x2 * 0.25)), CInt(ty + (y2 * 0.25)), CInt(x2 * 0.5), CInt(y2 * 0.5), 255, 255, 255, 255, 1)

                            End If
                        End If
                    End If
                End If
            Next
        Next

        ' dann die vp hexfelder..
        If game.Data.RuleVar(148) > 0 Or game.Data.RuleVar(149) > 0 Then
            ' VP hexes are marked only if one of two rule thresholds is positive. A hex with VP at
            ' or above RuleVar(148) gets the first treatment, otherwise at or above RuleVar(149)
            ' the second; a threshold of 0 disables its branch. In realhex mode names are written
            ' only for predrawn maps.
            If realhex Then
                If predrawn = True Then
                    For cx = 0 To game.Data.MapWidth
                        For cy = 0 To game.Data.MapHeight
                            nn = 1
                            ' With the shroud on and no peek, only hexes the current turn sees now
                            ' in a play round are labelled; in round 0 that hides every name.
                            If game.Data.ShrowdOn = True And game.Data.ShrowdPeek = False Then
                                nn = 0
                                If game.Data.Round > 0 Then
                                    If game.Data.HexObj(cx, cy).SeeNow(game.Data.Turn) > 0 Then
                                        nn = 1
                                    End If
                                End If
                            End If
                            If nn = 1 Then
                                If game.Data.HexObj(cx, cy).VP >= game.Data.RuleVar(148) And game.Data.RuleVar(148) <> 0 Then
                                    ' The cell box is moved half a cell up-left and doubled in
                                    ' size; for the label only tx and ty matter, with tx used as
                                    ' the horizontal centre of the text.
                                    tx = CInt(Int(usewidth * cx) + marginwidth)
                                    ty = CInt(Int(useheight * cy) - (hexheight / 2) + marginheight)
                                    If (cx + 10) Mod 2 > 0 Then
                                        ty = CInt(ty + (hexheight / 2))
                                    End If
                                    x2 = CInt(usewidth + 1)
                                    y2 = CInt(useheight + 1)
                                    tx = CInt(tx - x2 / 2)
                                    ty = CInt(ty - y2 / 2)
                                    x2 = CInt(x2 * 2)
                                    y2 = CInt(y2 * 2)
                                    tmpstring = game.HandyFunctionsObj.GetHexName(cx, cy)
                                    ' Hexes above the first threshold use GameFont3, those above
                                    ' the second use GameFont1.
                                    textsize = tmpg.MeasureString(tmpstring, game.GameFont3)
                                    ' Labels are kept inside the image: ty is at least 13, and a
                                    ' name that would cross the left margin of 2 px or the right
                                    ' edge moves inward by half its width. Example: a 40 px name
                                    ' at tx 10 reaches 10 - 20 < 2, so tx becomes 30 and the text
                                    ' spans 10 to 50.
                                    If ty < 13 Then ty = 13
                                    If tx - textsize.Width / 2 < 2 Then tx = CInt(tx + textsize.Width / 2)
                                    If tx + textsize.Width / 2 > bwidth Then tx = CInt(tx - textsize.Width / 2)
                                    DrawMod.DrawTextOutline(tmpg, tmpstring, game.GameFont3, tx - textsize.Width / 2, ty + 3)
                                ElseIf game.Data.HexObj(cx, cy).VP >= game.Data.RuleVar(149) And game.Data.RuleVar(149) <> 0 Then
                                    tx = CInt(Int(usewidth * cx) + marginwidth)
                                    ty = CInt(Int(useheight * cy) - (hexheight / 2) + marginheight)
                                    If (cx + 10) Mod 2 > 0 Then
                                        ty = CInt(ty + (hexheight / 2))
                                    End If
                                    x2 = CInt(usewidth + 1)
                                    y2 = CInt(useheight + 1)
                                    tx = CInt(tx - x2 / 2)
                                    ty = CInt(ty - y2 / 2)
                                    x2 = CInt(x2 * 2)
                                    y2 = CInt(y2 * 2)
                                    tmpstring = game.HandyFunctionsObj.GetHexName(cx, cy)
                                    textsize = tmpg.MeasureString(tmpstring, game.GameFont1)
                                    If ty < 13 Then ty = 13
                                    If tx - textsize.Width / 2 < 2 Then tx = CInt(tx + textsize.Width / 2)
                                    If tx + textsize.Width / 2 > bwidth Then tx = CInt(tx - textsize.Width / 2)
                                    DrawMod.DrawTextOutline(tmpg, tmpstring, game.GameFont1, tx - textsize.Width / 2, ty + 3)
                                End If
                            End If
                        Next
                    Next
                End If
            Else
                ' Flat minimap: first-threshold hexes get a black square twice the cell size
                ' centred on the hex, second-threshold hexes just a black cell; the visibility
                ' rule matches the named variant.
                For cx = 0 To game.Data.MapWidth
                    For cy = 0 To game.Data.MapHeight
                        nn = 1
                        If game.Data.ShrowdOn = True And game.Data.ShrowdPeek = False Then
                            nn = 0
                            If game.Data.Round > 0 Then
                                If game.Data.HexObj(cx, cy).SeeNow(game.Data.Turn) > 0 Then
                                    nn = 1
                                End If
                            End If
                        End If
                        If nn = 1 Then
                            If game.Data.HexObj(cx, cy).VP >= game.Data.RuleVar(148) And game.Data.RuleVar(148) <> 0 Then
                                tx = CInt(Int(usewidth * cx) + marginwidth)
                                ty = CInt(Int(useheight * cy) - (hexheight / 2) + marginheight)
                                If (cx + 10) Mod 2 > 0 Then
                                    ty = CInt(ty + (hexheight / 2))
                                End If
                                x2 = CInt(usewidth + 1)
                                y2 = CInt(useheight + 1)
                                tx = CInt(tx - x2 / 2)
                                ty = CInt(ty - y2 / 2)
                                x2 = CInt(x2 * 2)
                                y2 = CInt(y2 * 2)


                                DrawMod.DrawBlock(tmpg, tx, ty, x2, y2, 0, 0, 0, 255)

                            ElseIf game.Data.HexObj(cx, cy).VP >= game.Data.RuleVar(149) And game.Data.RuleVar(149) <> 0 Then
                                tx = CInt(Int(usewidth * cx) + marginwidth)
                                ty = CInt(Int(useheight * cy) - (hexheight / 2) + marginheight)
                                If (cx + 10) Mod 2 > 0 Then
                                    ty = CInt(ty + (hexheight / 2))
                                End If
                                x2 = CInt(usewidth + 1)
                                y2 = CInt(useheight + 1)
                                DrawMod.DrawBlock(tmpg, tx, ty, x2, y2, 0, 0, 0, 255)
                            End If
                        End If
                    Next
                Next
            End If
        End If

        ' The Graphics is released; tempBmp remains the caller's.
        tmpg.Dispose()
    End Sub

    ''' <summary>
    ''' Draws one unit counter: a base tinted by people or regime, highlighted when the unit takes
    ''' part in the current order; an HQ colour bar, national icon, the dominant subformation symbol
    ''' or HQ sprite, then the power number or "?" depending on recon; for the current turn's units
    ''' also a supply dot and a readiness bar. With toG it draws at (tx,ty) on that surface and
    ''' returns tmpbmp, which is never assigned, so Nothing; otherwise it clears and returns the
    ''' shared tmpbmp2.
    ''' </summary>
    Public Function DrawUnit(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False) As Bitmap
        Dim j, i, LastY As Integer
        Dim leftx, centerx As Integer
        Dim recon As Coordinate
        Dim x, regtocolor As Integer
        Dim tmpbmp As Bitmap
        Dim hashangar As Boolean
        Dim moving As Boolean
        Dim Textsize As SizeF
        Dim size As Integer
        Dim power As Integer
        Dim hq As Integer
        Dim ok As Boolean
        Dim inlist As Boolean
        Dim IsMoving As Boolean
        Dim symbolnr(0) As Integer
        Dim symbolweight, nn As Integer
        Dim tmprnr As Integer
        Dim symbolnr2 As Integer
        Dim maxweight As Integer
        Dim tmpsymbolseen As Integer
        Dim tmpred, tmpgreen, tmpblue As Single
        Dim red2, green2, blue2 As Single
        ' symbolnr accumulates weights indexed first by symbol group and later by SF type number,
        ' so it has at least 101 entries or SFTypeCounter + 1.
        If game.Data.SFTypeCounter < 101 Then
            ReDim symbolnr(100)
        Else
            ReDim symbolnr(game.Data.SFTypeCounter)
        End If
        ' if we want a seperate graphic, draw on other bitmap..
        If IsNothing(toG) = False Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2)
            ' The shared canvas still holds the previous counter, so it is cleared to fully
            ' transparent first.
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If

        ' Own units, the setup round and play without fog of war get full detail (recon.x = 3);
        ' otherwise GetReconMinusHide supplies the level. Above 1 shows HQ bar, symbol and exact
        ' power; exactly 2 also passes recon.y on to GetPower.
        If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
            recon.x = 3
        Else
            recon = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn)
        End If
        ' An HQ uses its own colours for the HQ bar; other units use their HQ, which may be -1.
        If game.Data.UnitObj(nr).IsHQ = True Then
            hq = nr
        Else
            hq = game.Data.UnitObj(nr).HQ
        End If

        ' moving decides full versus half opacity of symbol and power: for own units in play it is
        ' whether CanUnitMove2 allows movement, off-map units (X -1) count as unable, and other
        ' regimes' units and the setup round always draw at full opacity.
        If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
            If game.Data.UnitObj(nr).X > -1 Then
                moving = game.HandyFunctionsObj.CanUnitMove2(nr)
            Else
                moving = False
            End If
        Else
            moving = True
        End If

        ' corners for selection/orders..
        ok = False
        ' low table
        If game.EditObj.OrderType = 2 Then
            If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                ok = True
                inlist = True
            End If
        End If
        If game.EditObj.OrderType = 12 Then
            If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                ok = True
                inlist = True
            End If
        End If
        If game.EditObj.OrderType = 11 Then
            If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                ok = True
                inlist = True
            End If
        End If
        If game.EditObj.OrderType = 13 Then
            If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                ok = True
                inlist = True
            End If
        End If
        If game.EditObj.OrderType = 14 Then
            If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                ok = True
                inlist = True
            End If
        End If
        If game.EditObj.OrderType = 15 Then
            If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                ok = True
                inlist = True
            End If
        End If

        ' low table two units
        If game.EditObj.OrderType = 9 Then
            If game.EditObj.OrderUnit = nr Then
                ok = True
            End If
            If game.EditObj.OrderTarget = nr Then
                ok = True
            End If
        End If
        If game.EditObj.OrderType = 3 Then
            If game.EditObj.OrderUnit = nr Then
                ok = True
            End If
        End If

        ' low table one unit
        If game.EditObj.OrderType = 19 Then
            If game.EditObj.OrderUnit = nr Then
                ok = True
            End If
            If game.EditObj.OrderTarget = nr Then
                ok = True
            End If
        End If
        If game.EditObj.OrderType = 33 Then
            If game.EditObj.OrderUnit = nr Then
                ok = True
            End If
        End If

        ' selected unit add red table
        If forcehighlight = True Then
            ' forcehighlight only highlights when this unit is the selected one; DrawHex passes it
            ' as True for exactly that unit.
            If game.EditObj.UnitSelected = nr Then
                ok = True
            End If
        End If

        ' With the supply layer on, every unit whose HQ is the HQ being inspected is highlighted
        ' as well.
        If game.EditObj.LayerSupplyOn = True Then
            If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
                ok = True
            End If
        End If

        ' The people index from GetUnitPeople is used to index PeopleObj directly, and a RegCol of
        ' -1 or less leaves the colour regime as the unit's own.
        tmprnr = game.Data.UnitObj(nr).Regime
        nn = CInt(game.HandyFunctionsObj.GetUnitPeople(nr))
        regtocolor = tmprnr
        If game.Data.PeopleObj(nn).RegCol > -1 Then regtocolor = game.Data.PeopleObj(nn).RegCol
        ' The regime's TempCounter images are built lazily on first use and kept on the regime, so
        ' later counters reuse them.
        If regtocolor > -1 AndAlso IsNothing(game.Data.RegimeObj(regtocolor).TempCounter) Then
            game.Data.RegimeObj(regtocolor).DoTempCounter()
        End If
        ' Units without a regime get the plain default counter with no tint.
        If game.Data.UnitObj(nr).Regime = -1 Then
            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER), tx, ty)
        Else
            ' A people with its own colour tints the default counter: each channel is c/256,
            ' capped at 1, passed shifted by -1, so 128 gives -0.5 and 255 gives about 0.
            ' Highlighting adds 0.2 before the cap: 230 becomes 1.098, capped to 1, passing 0.
            If game.Data.PeopleObj(nn).Red > -1 Then
                ' huraaaa!!! people got color!
                If ok = False Then
                    tmpred = game.Data.PeopleObj(nn).Red / 256
                    tmpgreen = game.Data.PeopleObj(nn).Green / 256
                    tmpblue = game.Data.PeopleObj(nn).Blue / 256
                    If tmpred > 1 Then tmpred = 1
                    If tmpgreen > 1 Then tmpgreen = 1
                    If tmpblue > 1 Then tmpblue = 1
                    DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER), tx, ty, tmpred - 1, tmpgreen - 1, tmpblue - 1, 1)
                Else
                    tmpred = 0.2 + game.Data.PeopleObj(nn).Red / 256
                    tmpgreen = 0.2 + game.Data.PeopleObj(nn).Green / 256
                    tmpblue = 0.2 + game.Data.PeopleObj(nn).Blue / 256
                    If tmpred > 1 Then tmpred = 1
                    If tmpgreen > 1 Then tmpgreen = 1
                    If tmpblue > 1 Then tmpblue = 1
                    DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER), tx, ty, tmpred - 1, tmpgreen - 1, tmpblue - 1, 1)
                End If

            Else
                ' Otherwise the regime's cached counter is used, the TempCounterHigh variant when
                ' highlighted; listed units with ShowAttacker get a white 37x37 frame with a black
                ' 35x35 frame inside it.
                If ok = False Then
                    DrawMod.DrawSimple(g2, game.Data.RegimeObj(regtocolor).TempCounter, tx, ty)
                Else
                    DrawMod.DrawSimple(g2, game.Data.RegimeObj(regtocolor).TempCounterHigh, tx, ty)
                    If inlist = True And ShowAttacker = True Then
                        DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                    End If
                    If inlist = True And ShowAttacker = True Then
                        DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                    End If
                End If

            End If
        End If
        Dim xextra As Integer

        xextra = 0

        If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then
            xextra = 0
        End If

        ' HQ colour bar: a 7x33 gradient at (1,1) from the HQ unit's colour to 66 darker per
        ' channel, clamped at 0; HQ colour (100,50,200) fades to (34,0,134). The bar is half
        ' transparent when the HQ belongs to another regime during play.
        If recon.x > 1 Then
            If hq > -1 Then
                tmpred = game.Data.UnitObj(hq).Red
                tmpgreen = game.Data.UnitObj(hq).Green
                tmpblue = game.Data.UnitObj(hq).Blue

                red2 = tmpred - 66
                green2 = tmpgreen - 66
                blue2 = tmpblue - 66
                If 0 > red2 Then red2 = 0
                If 0 > green2 Then green2 = 0
                If 0 > blue2 Then blue2 = 0

                If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(hq).Regime Then
                    DrawMod.DrawBlockGradient2(g2, 1 + tx, 1 + ty, 7, 33, Color.FromArgb(255, CInt(tmpred), CInt(tmpgreen), CInt(tmpblue)), Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)))
                Else
                    DrawMod.DrawBlockGradient2(g2, 1 + tx, 1 + ty, 7, 33, Color.FromArgb(128, CInt(tmpred), CInt(tmpgreen), CInt(tmpblue)), Color.FromArgb(128, CInt(red2), CInt(green2), CInt(blue2)))
                End If
            End If
        End If

        ' The national icon is drawn over base and HQ bar, but before the unit symbol.
        If regtocolor > -1 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(regtocolor).NationalIconSprite), tx, ty)

        Dim barrelx, symbolnr3, symbolseen As Integer

        barrelx = -1
        symbolnr2 = -1
        ' Symbol choice takes two passes. First power * Qty is summed per symbol group to find the
        ' heaviest group; then, within that group, it is summed per SF type and the heaviest type
        ' supplies the sprite. Example: type A (group 1, weight 2, qty 10) scores 20 against type
        ' B (group 2, weight 5, qty 3) at 15, so group 1 and type A win. Strict > keeps the
        ' earlier of equal totals, and with maxweight starting at 0 no symbol appears if no total
        ' is positive.
        If recon.x > 1 Then
            If game.Data.UnitObj(nr).IsHQ = False Then
                If game.Data.UnitObj(nr).SFCount > -1 Then
                    ' now we count all symbolweights of _nr file
                    For i = 0 To game.Data.UnitObj(nr).SFCount
                        symbolnr3 = game.Data.UnitObj(nr).SFList(i)
                        symbolseen = game.Data.SFObj(symbolnr3).Type
                        symbolweight = game.Data.SFObj(symbolnr3).Qty
                        If game.Data.UnitObj(nr).X > -1 Then
                            ' For a unit on a sea hex, first-pass types whose Theater is not 1 are
                            ' ignored.
                            If symbolseen > -1 AndAlso (game.Data.SFTypeObj(symbolseen).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True) Then
                                symbolseen = -1
                            End If
                        End If

                        If symbolseen > -1 Then
                            size = game.Data.SFTypeObj(symbolseen).SymbolGroup
                            power = game.Data.SFTypeObj(symbolseen).SymbolWeight
                            If size > -1 Then
                                symbolnr(size) = symbolnr(size) + (power * symbolweight)
                                If symbolnr(size) > maxweight Then
                                    maxweight = symbolnr(size)
                                    barrelx = size
                                End If

                            End If

                        End If
                    Next

                    If barrelx > -1 Then

                        tmpsymbolseen = barrelx
                        barrelx = -1
                        maxweight = 0
                        ' The weights are reset so the array can be reused for the per-type totals
                        ' of the second pass.
                        For size = 0 To game.Data.SFTypeCounter
                            symbolnr(size) = 0
                        Next
                        For i = 0 To game.Data.UnitObj(nr).SFCount
                            symbolnr3 = game.Data.UnitObj(nr).SFList(i)
                            symbolseen = game.Data.SFObj(symbolnr3).Type
                            symbolweight = game.Data.SFObj(symbolnr3).Qty
                            size = game.Data.SFTypeObj(symbolseen).SymbolGroup
                            power = game.Data.SFTypeObj(symbolseen).SymbolWeight
                            If size = tmpsymbolseen Then
                                symbolnr(symbolseen) = symbolnr(symbolseen) + (power * symbolweight)
                                If symbolnr(symbolseen) > maxweight Then
                                    maxweight = symbolnr(symbolseen)
                                    barrelx = symbolseen
                                End If
                            End If
                        Next
                        If barrelx > -1 Then
                            ' The default SymbolSpriteID is replaced by an ExtraSymbolSpriteID
                            ' whose ExtraCode matches the regime's ExtraGraphicUse; the loop does
                            ' not stop, so the last match wins.
                            nn = game.Data.SFTypeObj(barrelx).SymbolSpriteID
                            If tmprnr > -1 AndAlso game.Data.RegimeObj(tmprnr).ExtraGraphicUse > -1 Then
                                For i = 0 To game.Data.SFTypeObj(barrelx).ExtraCounter
                                    If game.Data.SFTypeObj(barrelx).ExtraCode(i) = game.Data.RegimeObj(tmprnr).ExtraGraphicUse Then
                                        nn = game.Data.SFTypeObj(barrelx).ExtraSymbolSpriteID(i)
                                    End If
                                Next
                            End If

                            symbolnr2 = nn


                            tmprnr = game.Data.UnitObj(nr).Regime
                            If tmprnr > -1 Then
                                ' SymbolOverrule keeps the sprite's own colours; otherwise it is
                                ' tinted by the colour regime's secondary colour, Red2/255 and so
                                ' on, passed shifted by -1 as for the base.
                                If game.Data.SFTypeObj(barrelx).SymbolOverrule = True Then
                                    tmpred = 1
                                    tmpgreen = 1
                                    tmpblue = 1
                                Else
                                    tmpred = game.Data.RegimeObj(regtocolor).Red2 / 255
                                    tmpgreen = game.Data.RegimeObj(regtocolor).Green2 / 255
                                    tmpblue = game.Data.RegimeObj(regtocolor).Blue2 / 255
                                End If
                                ' if moving, make it greyed.
                                If moving = True Then
                                    If tmpred = 1 And tmpgreen = 1 And tmpblue = 1 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(nn), xextra + tx, ty)
                                    Else
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(nn), xextra + tx, ty, tmpred - 1, tmpgreen - 1, tmpblue - 1, 1)
                                    End If
                                Else
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(nn), xextra + tx, ty, tmpred - 1, tmpgreen - 1, tmpblue - 1, 0.5)
                                End If
                            Else
                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(nn), xextra + tx, ty)
                            End If
                        End If
                    End If
                Else
                    barrelx = -1
                End If
            Else
                ' HQs show the regime's HQ sprite instead of a subformation symbol, tinted by the
                ' secondary colour divided by 256 unless HQSpriteOverrule is set.
                barrelx = -1
                ' do hq symbol
                tmprnr = game.Data.UnitObj(nr).Regime
                If tmprnr > -1 Then
                    nn = game.Data.RegimeObj(regtocolor).HQSpriteNr
                    If game.Data.RegimeObj(regtocolor).HQSpriteOverrule = False Then
                        tmpred = game.Data.RegimeObj(regtocolor).Red2 / 256
                        tmpgreen = game.Data.RegimeObj(regtocolor).Green2 / 256
                        tmpblue = game.Data.RegimeObj(regtocolor).Blue2 / 256
                    Else
                        tmpred = 1
                        tmpgreen = 1
                        tmpblue = 1
                    End If
                    ' if moving, make it greyed.
                    If moving = True Then
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(nn), xextra + tx, ty, tmpred - 1, tmpgreen - 1, tmpblue - 1, 1)
                    Else
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(nn), xextra + tx, ty, tmpred - 1, tmpgreen - 1, tmpblue - 1, 0.5)
                    End If
                End If
            End If
        End If


        tmprnr = game.Data.UnitObj(nr).Regime

        ' The number's colour is the regime's secondary colour (white without a regime); its
        ' outline is black, or white when all three channels are below 128: Red2 (20,30,40) gets a
        ' white outline.
        If regtocolor > -1 Then
            tmpred = game.Data.RegimeObj(regtocolor).Red2
            tmpgreen = game.Data.RegimeObj(regtocolor).Green2
            tmpblue = game.Data.RegimeObj(regtocolor).Blue2
        Else
            tmpred = 255
            tmpgreen = 255
            tmpblue = 255
        End If

        red2 = 0
        blue2 = 0
        green2 = 0

        If tmpred < 128 And tmpgreen < 128 And tmpblue < 128 Then
            red2 = 255
            blue2 = 255
            green2 = 255

        End If

        ' With recon level 2 the recon value is handed to GetPower in place of -1; the result is
        ' capped at 999 so three digits fit on the counter.
        If recon.x = 2 Then
            power = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, recon.y)
        Else
            power = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1)
        End If

        If power > 999 Then power = 999

        centerx = 8

        If recon.x > 1 Then
            ' The outline is made by drawing the number four times offset by 1 px left, right, up
            ' and down in the outline colour, then once in the main colour at (tx+8, ty+22), at
            ' alpha 128 when the unit cannot move.
            Textsize = g2.MeasureString(Trim(Str(power)), stdFont1)
            DrawMod.DrawTextColoured(g2, Trim(Str(power)), stdFont1, tx + centerx - 1, ty + 16 + 6, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)))
            DrawMod.DrawTextColoured(g2, Trim(Str(power)), stdFont1, tx + centerx + 1, ty + 16 + 6, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)))
            DrawMod.DrawTextColoured(g2, Trim(Str(power)), stdFont1, tx + centerx, ty + 16 + 6 - 1, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)))
            DrawMod.DrawTextColoured(g2, Trim(Str(power)), stdFont1, tx + centerx, ty + 16 + 6 + 1, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)))
            If moving = True Then
                DrawMod.DrawTextColoured(g2, Trim(Str(power)), stdFont1, tx + centerx, ty + 16 + 6, Color.FromArgb(255, CInt(tmpred), CInt(tmpgreen), CInt(tmpblue)))
            Else
                DrawMod.DrawTextColoured(g2, Trim(Str(power)), stdFont1, tx + centerx, ty + 16 + 6, Color.FromArgb(128, CInt(tmpred), CInt(tmpgreen), CInt(tmpblue)))
            End If
        Else
            ' With recon 1 or less, a "?" replaces the power number, drawn with the same outline
            ' and alpha rules.
            Textsize = g2.MeasureString("?", stdFont1)
            DrawMod.DrawTextColoured(g2, "?", stdFont1, tx + centerx, ty + 16 + 6 - 1, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)))
            DrawMod.DrawTextColoured(g2, "?", stdFont1, tx + centerx, ty + 16 + 6 + 1, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)))
            DrawMod.DrawTextColoured(g2, "?", stdFont1, tx + centerx - 1, ty + 16 + 6, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)))
            DrawMod.DrawTextColoured(g2, "?", stdFont1, tx + centerx + 1, ty + 16 + 6, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)))
            If moving = True Then
                DrawMod.DrawTextColoured(g2, "?", stdFont1, tx + centerx, ty + 16 + 6, Color.FromArgb(255, CInt(tmpred), CInt(tmpgreen), CInt(tmpblue)))
            Else
                DrawMod.DrawTextColoured(g2, "?", stdFont1, tx + centerx, ty + 16 + 6, Color.FromArgb(128, CInt(tmpred), CInt(tmpgreen), CInt(tmpblue)))
            End If
        End If

        ' The supply dot and readiness bar are drawn only on the current turn's own units.
        If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
            ' ok now some special stuff for current regime


            ' increase x position by icon2 plus icon3 supply icon
            symbolnr3 = 0
            ' The supply dot appears only when UnitSupplyUse is above 0. Received supply as a
            ' percentage of need picks the colour: above 60 green, above 30 yellow, else red; 45
            ' of 100 gives 45, yellow. When the need is zero or less, no HQ or no need shows green
            ' and anything else black.
            If game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then
                If game.Data.UnitObj(nr).SupplyInReq > 0 Then
                    power = CInt(Int((game.Data.UnitObj(nr).SupplyIn * 100) / game.Data.UnitObj(nr).SupplyInReq))

                    If power > 60 Then
                        tmpred = 0
                        tmpgreen = 255
                        tmpblue = 0
                    ElseIf power > 30 Then
                        tmpred = 255
                        tmpgreen = 255
                        tmpblue = 0
                    Else
                        tmpred = 255
                        tmpgreen = 0
                        tmpblue = 0
                    End If
                Else
                    If game.Data.UnitObj(nr).HQ = -1 Or game.Data.UnitObj(nr).SupplyInReq = 0 Then
                        tmpred = 0
                        tmpgreen = 255
                        tmpblue = 0
                    Else
                        tmpred = 0
                        tmpgreen = 0
                        tmpblue = 0
                    End If
                End If
                ' A 4x4 dot at (2,26) with a mostly opaque dark frame.
                DrawMod.DrawBlock(g2, tx + 2, ty + 26, 4, 4, tmpred, tmpgreen, tmpblue, 255)
                DrawMod.DrawRectangle(g2, tx + 2, ty + 26, 4, 4, 0, 0, 0, 200, 1)
            End If

            ' Readiness bar: a black 33x2 track at y 34 and a fill of Int(33 * readiness / 100)
            ' px; 60 gives 19 px in green. Colours step at above 50 green, above 25 yellow, above
            ' 10 purple-blue and above 0 red; zero gives black with no fill.
            power = game.HandyFunctionsObj.GetAverageRdn(nr)
            If power > 50 Then
                tmpred = 0 : tmpgreen = 255 : tmpblue = 0
            ElseIf power > 25 Then
                tmpred = 255 : tmpgreen = 255 : tmpblue = 0
            ElseIf power > 10 Then
                tmpred = 100 : tmpgreen = 0 : tmpblue = 255
            ElseIf power > 0 Then
                tmpred = 255 : tmpgreen = 0 : tmpblue = 0
            Else
                tmpred = 0 : tmpgreen = 0 : tmpblue = 0
            End If
            DrawMod.DrawBlock(g2, 2 + tx, ty + 28 + 6, 33, 2, 0, 0, 0, 255)
            DrawMod.DrawBlock(g2, 2 + tx, ty + 28 + 6, CInt(Int(33 * (power / 100))), 2, CInt(tmpred), CInt(tmpgreen), CInt(tmpblue), 255)

        End If
        ' The Graphics is disposed only when it was created here; the caller's surface stays open.
        If IsNothing(toG) Then
            g2.Dispose()
            DrawUnit = tmpbmp2
        Else
            DrawUnit = tmpbmp
        End If
    End Function

    ''' <summary>
    ''' Draws a history-map counter onto the shared 38x38 canvas at (0,0): the regime counter or
    ''' default counter, the sprite of sftype 3 px to the left, then the force number centred near x
    ''' 18. A force of -9999 means unknown and shows "?"; other negative forces show the symbol
    ''' without a number. The canvas is returned and is overwritten by the next call.
    ''' </summary>
    Public Function DrawHistoryForce(ByVal regnr As Integer, ByVal force As Integer, ByVal sftype As Integer) As Bitmap
        Dim leftx As Integer
        Dim ok As Boolean
        Dim Textsize As SizeF
        Dim power As Integer
        Dim i, nn As Integer
        Dim symbolnr(0), symbolnr2 As Integer
        If game.Data.SFTypeCounter < 101 Then
            ReDim symbolnr(100)
        Else
            ReDim symbolnr(game.Data.SFTypeCounter)
        End If
        Dim tmpred, tmpgreen, tmpblue As Single
        Dim green, blue, red As Single

        ' A fresh Graphics is made over tmpbmp2 for each call and disposed at the end.
        g2 = Graphics.FromImage(tmpbmp2)

        If regnr = -1 Then
            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER), 0, 0)
        Else
            If IsNothing(game.Data.RegimeObj(regnr).TempCounter) Then
                ' uh-oh, when this gets triggered a lot, then
                ' we could call DoTempCounter for all regimes at start..
                ' or better: when a regime has changed, call DoTempCounter
                ' not here..
                game.Data.RegimeObj(regnr).DoTempCounter()
            End If

            If ok = False Then
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounter, 0, 0)
            Else
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounterHigh, 0, 0)
            End If
        End If
        If force <> -9999 Then


            ' The symbol uses the same ExtraGraphicUse override as DrawUnit, last match winning,
            ' and is tinted by the secondary colour divided by 256 unless SymbolOverrule is set;
            ' counters without a regime get it untinted.
            If sftype > -1 Then
                nn = game.Data.SFTypeObj(sftype).SymbolSpriteID
                If regnr > -1 AndAlso game.Data.RegimeObj(regnr).ExtraGraphicUse > -1 Then
                    For i = 0 To game.Data.SFTypeObj(sftype).ExtraCounter
                        If game.Data.SFTypeObj(sftype).ExtraCode(i) = game.Data.RegimeObj(regnr).ExtraGraphicUse Then
                            nn = game.Data.SFTypeObj(sftype).ExtraSymbolSpriteID(i)
                        End If
                    Next
                End If


                If regnr > -1 Then
                    If game.Data.SFTypeObj(sftype).SymbolOverrule = True Then
                        tmpred = 1
                        tmpgreen = 1
                        tmpblue = 1
                    Else
                        tmpred = game.Data.RegimeObj(regnr).Red2 / 256
                        tmpgreen = game.Data.RegimeObj(regnr).Green2 / 256
                        tmpblue = game.Data.RegimeObj(regnr).Blue2 / 256
                    End If
                    DrawMod.Draw(g2, BitmapStore.GetBitmap(nn), -3, 0, tmpred - 1, tmpgreen - 1, tmpblue - 1, 1)
                Else
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(nn), -3, 0)
                End If
            End If


            If force > -1 Then
                If regnr > -1 Then
                    tmpred = game.Data.RegimeObj(regnr).Red2
                    tmpgreen = game.Data.RegimeObj(regnr).Green2
                    tmpblue = game.Data.RegimeObj(regnr).Blue2
                Else
                    tmpred = 255
                    tmpgreen = 255
                    tmpblue = 255
                End If

                blue = 0
                red = 0
                green = 0

                If tmpred < 128 And tmpgreen < 128 And tmpblue < 128 Then
                    blue = 255
                    red = 255
                    green = 255
                End If

                ' Forces are capped at 9999 so four digits fit. Centring: leftx = 18 - width/2, so
                ' a 20 px wide number starts at 8.
                If force > 9999 Then force = 9999
                power = force
                Textsize = g2.MeasureString(Trim(Str(power)), numberFont)
                leftx = CInt((18 - (Textsize.Width / 2)))
                ' The four offset copies form the outline; the colour is built from blue, red,
                ' green in that order, but all three are set together to 0 or 255, so the order
                ' does not matter.
                DrawMod.DrawTextColoured(g2, Trim(Str(power)), numberFont, leftx - 1, 23, Color.FromArgb(255, CInt(blue), CInt(red), CInt(green)))
                DrawMod.DrawTextColoured(g2, Trim(Str(power)), numberFont, leftx + 1, 23, Color.FromArgb(255, CInt(blue), CInt(red), CInt(green)))
                DrawMod.DrawTextColoured(g2, Trim(Str(power)), numberFont, leftx, 22, Color.FromArgb(255, CInt(blue), CInt(red), CInt(green)))
                DrawMod.DrawTextColoured(g2, Trim(Str(power)), numberFont, leftx, 24, Color.FromArgb(255, CInt(blue), CInt(red), CInt(green)))
                DrawMod.DrawTextColoured(g2, Trim(Str(power)), numberFont, leftx, 23, Color.FromArgb(255, CInt(tmpred), CInt(tmpgreen), CInt(tmpblue)))
            End If


        Else
            ' For unknown forces the outline colour again depends on whether the regime's
            ' secondary colour is dark in all three channels.
            If regnr > -1 Then
                tmpred = game.Data.RegimeObj(regnr).Red2
                tmpgreen = game.Data.RegimeObj(regnr).Green2
                tmpblue = game.Data.RegimeObj(regnr).Blue2

                blue = 0
                red = 0
                green = 0

                If tmpred < 128 And tmpgreen < 128 And tmpblue < 128 Then
                    blue = 255
                    red = 255
                    green = 255
                End If
            Else
                tmpred = 255
                tmpgreen = 255
                tmpblue = 255
            End If
            Textsize = g2.MeasureString("?", numberFont)
            leftx = CInt((18 - (Textsize.Width / 2)))
            DrawMod.DrawTextColoured(g2, "?", numberFont, leftx - 1, 23, Color.FromArgb(255, CInt(blue), CInt(red), CInt(green)))
            DrawMod.DrawTextColoured(g2, "?", numberFont, leftx + 1, 23, Color.FromArgb(255, CInt(blue), CInt(red), CInt(green)))
            DrawMod.DrawTextColoured(g2, "?", numberFont, leftx, 24, Color.FromArgb(255, CInt(blue), CInt(red), CInt(green)))
            DrawMod.DrawTextColoured(g2, "?", numberFont, leftx, 22, Color.FromArgb(255, CInt(blue), CInt(red), CInt(green)))
            DrawMod.DrawTextColoured(g2, "?", numberFont, leftx, 23, Color.FromArgb(255, CInt(tmpred), CInt(tmpgreen), CInt(tmpblue)))
        End If
        ' The Graphics is released and the shared canvas handed back; the caller must draw it
        ' before the next unit or history counter is rendered.
        g2.Dispose()
        DrawHistoryForce = tmpbmp2
    End Function

    ''' <summary>
    ''' Renders one hex. It picks one of three views: history map (OrderType 26), live view, or
    ''' shrouded memory for hexes not seen now. The live view stacks tinted background, base sprite,
    ''' own-location bottoms, neighbouring overlays sorted by depth, rivers, roads and bridges, a
    ''' top sprite, regime borders, high overlays, supply or transfer tints, loss ovals, labels, the
    ''' unit stack or history counter, and fog shade. Road-plan, attack arrows, raster and selection
    ''' come last. With tempg it draws at (tx,ty) and returns Nothing; otherwise it returns the
    ''' shared tmpbmp3.
    ''' </summary>
    Public Function DrawHex(ByVal cx As Integer, ByVal cy As Integer, Optional ByVal InfoMode As Boolean = False, Optional ByVal NoShader As Boolean = False, Optional ByVal ispredrawing As Boolean = False, Optional ByVal tempg As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal counteralpha As Integer = 255) As Bitmap
        ' routine to draw a hex on given place.
        Dim i, u, n2, n3, i2, x, y, x2, lt, realsprite, lt2 As Integer
        ' The neighbour arrays use indices 1 to 6, the same numbering as HexNeighbour, and leave
        ' index 0 unused.
        Dim realhex(0 To 6), counter, i3, j, pot, sz As Integer
        Dim realhex2(0 To 6) As Coordinate
        Dim flagarray(0 To 6) As Integer
        Dim tempstring As String
        Dim textsize As SizeF
        Dim tmpcoord, coord, sc As Coordinate
        Dim count, maxsymbols As Integer
        Dim blackfield, counter2 As Integer
        Dim showhex As Integer
        Dim hismode As Boolean
        Dim tmpcolor As System.Drawing.Color
        Dim tmpg As Graphics

        ' Parallel arrays for neighbour overlays: sprite id, depth (OverridesZ) and a sea flag;
        ' each distinct overlay type takes one slot, so six neighbours use at most six.
        Dim i4, tmppot(0 To 20), tmpsprite(0 To 20), tmpsprite2(0 To 20) As Integer
        Dim flagarr(0 To 6) As Integer
        textsize = New SizeF

        ' pre-drawing is a command to not draw improvements (riverlayers, real riverconnections)
        ' so the special layers which are the same for the player get drawn.
        ' two reasons: faster screen update and nicer looking screen for normal "grey-over"
        ' drawing..

        If IsNothing(tempg) Then
            ' The shared tile canvas keeps the previous hex, so it is cleared to transparent
            ' first.
            g3 = Graphics.FromImage(tmpbmp3)
            g3.Clear(Color.FromArgb(0, 0, 0, 0))
        Else
            g3 = tempg
        End If

        ' showhex = 1 selects the live view: always in the setup round, for hexes seen now, in
        ' history mode or order type 38, and for every hex when the shroud is off.
        showhex = 0
        If game.Data.Round = 0 Then
            showhex = 1
        Else
            If game.Data.HexObj(cx, cy).SeeNow(game.Data.Turn) = 1 Then
                showhex = 1
            End If
        End If

        If game.EditObj.OrderType = 26 Then
            showhex = 1
            hismode = True
        End If
        If game.EditObj.OrderType = 38 Then
            showhex = 1
        End If

        counter = 0
        If game.Data.Round > 0 Then
            If game.Data.HexObj(cx, cy).SeeNow(game.Data.Turn) > 0 Then
                counter = 1
            End If
        End If
        If game.Data.ShrowdOn = False Or counter = 1 Then
            showhex = 1
        End If

        Dim colorgreen As Boolean

        colorgreen = False
        count = 0
        ' colorgreen marks hexes reachable in the current order: for order types 1, 19 with a
        ' target, 33, 40, 35, 36, 39 and 21, a TempValue under 9999 counts as reachable. The
        ' UBound check skips this when TempValue is narrower than the map.
        If game.EditObj.OrderType = 1 Then count = 1
        If game.EditObj.OrderType = 19 And game.EditObj.OrderTarget > -1 Then count = 1
        If game.EditObj.OrderType = 33 Then count = 1
        If game.EditObj.OrderType = 40 Then count = 1
        If game.EditObj.OrderType = 35 Then count = 1
        If game.EditObj.OrderType = 36 Then count = 1
        If game.EditObj.OrderType = 39 Then count = 1
        If game.EditObj.OrderType = 21 Then count = 1
        If UBound(game.EditObj.TempValue, 1) < game.Data.MapWidth Then
            count = 0
        End If
        If count = 1 AndAlso game.EditObj.TempValue(cx, cy) < 9999 Then
            colorgreen = True
        End If

        ' In history mode any HisOwner below -1 bypasses the live view by setting showhex to 0.
        ' Only -2 draws something here: remembered terrain from LastLT and LastSpr with a shade on
        ' top, or NOHEX if the hex was never seen.
        If showhex = 1 Then
            If hismode = True Then
                If game.EditObj.HisOwner(cx, cy) < -1 Then
                    If game.EditObj.HisOwner(cx, cy) = -2 Then
                        If game.Data.HexObj(cx, cy).LastLT(game.Data.Turn) = -1 Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.NOHEX), tx, ty)
                        Else
                            lt = game.Data.HexObj(cx, cy).LastLT(game.Data.Turn)
                            realsprite = game.Data.HexObj(cx, cy).LastSpr(game.Data.Turn)
                            If lt > -1 Then
                                n2 = game.Data.LandscapeTypeObj(lt).PreHexPicID
                            End If
                            ' romans versus babylonaer
                            If IsNothing(game.Data.LandscapeTypeObj(lt).TempHexBitmap) Then
                                ' Each landscape type caches its background strip in
                                ' TempHexBitmap, built on first use with the width of its
                                ' PreHexPicID sprite; all three views share it. The weather tint
                                ' is baked in at that moment and is not rebuilt here afterwards.
                                game.Data.LandscapeTypeObj(lt).TempHexBitmap = New Bitmap(BitmapStore.GetWidth(n2), 48, Imaging.PixelFormat.Format32bppPArgb)
                                game.Data.LandscapeTypeObj(lt).TempHexBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
                                game.Data.LandscapeTypeObj(lt).TempHexBitmap.MakeTransparent(Color.FromArgb(255, 255, 0, 255))
                                ' Only land is tinted, and only when some weather channel is
                                ' nonzero. In this view every channel is scaled by its own weather
                                ' channel: pixel (200,100,50) with weather (255,128,0) becomes
                                ' (200,50,0). Pixels with R and B both 255 get alpha 0.
                                If (game.Data.WheaterColor(0) <> 0 Or game.Data.WheaterColor(1) <> 0 Or game.Data.WheaterColor(2) <> 0) And game.Data.LandscapeTypeObj(lt).IsSea = False Then
                                    For y = 0 To game.Data.LandscapeTypeObj(lt).TempHexBitmap.Height - 1
                                        For x = 0 To game.Data.LandscapeTypeObj(lt).TempHexBitmap.Width - 1
                                            tmpcolor = BitmapStore.GetBitmap(n2).GetPixel(x, y)
                                            n3 = 0
                                            i3 = tmpcolor.A
                                            If tmpcolor.R = 255 And tmpcolor.B = 255 Then i3 = 0
                                            If tmpcolor.R > n3 Then n3 = tmpcolor.R
                                            If tmpcolor.B > n3 Then n3 = tmpcolor.B
                                            If tmpcolor.G > n3 Then n3 = tmpcolor.G

                                            i2 = CInt((tmpcolor.R * (game.Data.WheaterColor(0) / 255)))
                                            x2 = CInt((tmpcolor.G * (game.Data.WheaterColor(1) / 255)))
                                            pot = CInt((tmpcolor.B * (game.Data.WheaterColor(2) / 255)))

                                            game.Data.LandscapeTypeObj(lt).TempHexBitmap.SetPixel(x, y, Color.FromArgb(i3, i2, x2, pot))
                                        Next
                                    Next
                                Else
                                    ' Without weather tint the sprite is copied as it is into the
                                    ' cache.
                                    tmpg = Graphics.FromImage(game.Data.LandscapeTypeObj(lt).TempHexBitmap)
                                    DrawMod.DrawSimple(tmpg, BitmapStore.GetBitmap(n2), 0, 0)
                                    tmpg = Nothing

                                End If
                            End If

                            If IsNothing(game.Data.LandscapeTypeObj(lt).TempHexBitmap) = False Then
                                ' A sprite holding several 64 px variants is sliced by a frame
                                ' index from the coordinates: with 3 variants, hex (2,4) gives (8
                                ' + 2 + 1) Mod 3 = 2, the slice starting at x 128; the same hex
                                ' always picks the same variant.
                                n3 = CInt(game.Data.LandscapeTypeObj(lt).TempHexBitmap.Width / 64)
                                i3 = 0
                                If n3 > 1 Then i3 = ((cx * cy) + cx + 1) Mod n3
                                DrawMod.DrawSimplePart2(g3, game.Data.LandscapeTypeObj(lt).TempHexBitmap, New Rectangle(i3 * 64, 0, 64, 48), New Rectangle(tx, ty, 64, 48))
                            End If
                            n3 = CInt(BitmapStore.GetWidth(game.Data.LandscapeTypeObj(lt).BasicSpriteID(realsprite)) / 64)
                            i3 = 0
                            If n3 > 1 Then i3 = ((cx * cy) + cx + 1) Mod n3
                            DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(lt).BasicSpriteID(realsprite)), New Rectangle(i3 * 64, 0, 64, 48), New Rectangle(tx, ty, 64, 48))

                            ' The shade marks the whole tile as history memory rather than current
                            ' sight.
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.SHADEDHEX), tx, ty)
                        End If

                        ' History Map
                        showhex = 0
                    End If
                End If
            End If
        End If
        ' Live view. A hex without landscape returns at once with an empty tile, or Nothing when
        ' drawing on the caller's surface.
        If showhex = 1 Then
            lt = game.Data.HexObj(cx, cy).LandscapeType
            If lt > -1 Then
                n2 = game.Data.LandscapeTypeObj(lt).PreHexPicID
            Else
                If IsNothing(tempg) Then
                    g3.Dispose()
                    Return tmpbmp3
                Else
                    Return Nothing

                End If
            End If
            ' romans versus babylonaer
            If IsNothing(game.Data.LandscapeTypeObj(lt).TempHexBitmap) Then
                game.Data.LandscapeTypeObj(lt).TempHexBitmap = New Bitmap(BitmapStore.GetWidth(n2), 48, Imaging.PixelFormat.Format32bppPArgb)
                game.Data.LandscapeTypeObj(lt).TempHexBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
                game.Data.LandscapeTypeObj(lt).TempHexBitmap.MakeTransparent(Color.FromArgb(255, 255, 0, 255))
                ' Here the tint uses the brightest channel of each pixel for all three outputs,
                ' making a greyscale image coloured by the weather: pixel (200,100,50) with
                ' weather (255,128,0) becomes (200,100,0), unlike the per-channel tint of the
                ' history view.
                If (game.Data.WheaterColor(0) <> 0 Or game.Data.WheaterColor(1) <> 0 Or game.Data.WheaterColor(2) <> 0) And game.Data.LandscapeTypeObj(lt).IsSea = False Then
                    For y = 0 To game.Data.LandscapeTypeObj(lt).TempHexBitmap.Height - 1
                        For x = 0 To game.Data.LandscapeTypeObj(lt).TempHexBitmap.Width - 1
                            tmpcolor = BitmapStore.GetBitmap(n2).GetPixel(x, y)
                            n3 = 0
                            i3 = tmpcolor.A
                            If tmpcolor.R = 255 And tmpcolor.B = 255 Then i3 = 0
                            If tmpcolor.R > n3 Then n3 = tmpcolor.R
                            If tmpcolor.B > n3 Then n3 = tmpcolor.B
                            If tmpcolor.G > n3 Then n3 = tmpcolor.G

                            i2 = CInt((n3 * (game.Data.WheaterColor(0) / 255)))
                            x2 = CInt((n3 * (game.Data.WheaterColor(1) / 255)))
                            pot = CInt((n3 * (game.Data.WheaterColor(2) / 255)))

                            game.Data.LandscapeTypeObj(lt).TempHexBitmap.SetPixel(x, y, Color.FromArgb(i3, i2, x2, pot))
                        Next
                    Next
                Else
                    tmpg = Graphics.FromImage(game.Data.LandscapeTypeObj(lt).TempHexBitmap)
                    DrawMod.DrawSimple(tmpg, BitmapStore.GetBitmap(n2), 0, 0)
                    tmpg = Nothing

                End If
            End If
            If IsNothing(game.Data.LandscapeTypeObj(lt).TempHexBitmap) = False Then
                n3 = CInt(game.Data.LandscapeTypeObj(lt).TempHexBitmap.Width / 64)
                i3 = 0
                ' The background frame adds cy compared with the base sprite formula: hex (2,4)
                ' with 3 variants picks (8 + 4 + 2 + 1) Mod 3 = 0 here, but 2 for the base sprite,
                ' so the two layers vary independently.
                If n3 > 1 Then i3 = ((cx * cy) + cy + cx + 1) Mod n3
                DrawMod.DrawSimplePart2(g3, game.Data.LandscapeTypeObj(lt).TempHexBitmap, New Rectangle(i3 * 64, 0, 64, 48), New Rectangle(tx, ty, 64, 48))
            End If

            lt = game.Data.HexObj(cx, cy).LandscapeType
            ' SpriteNr -1 falls back to the NOHEX sprite.
            realsprite = game.Data.HexObj(cx, cy).SpriteNr
            If lt > -1 Then
                If lt > -1 Then
                    If realsprite > -1 Then
                        n2 = game.Data.LandscapeTypeObj(lt).BasicSpriteID(realsprite)
                    Else
                        n2 = game.NOHEX
                    End If
                Else
                    n2 = game.NOHEX
                End If
                ' Reachable sea hexes get the ROUNDBALL marker right over the base sprite;
                ' reachable land is tinted later with WHITEHEX.
                If colorgreen = True And game.Data.LandscapeTypeObj(lt).IsSea = True Then
                    i3 = BitmapStore.GetWidth(n2) / 64
                    x = 0
                    If i3 > 1 Then x = ((cx * cy) + cx + 1) Mod i3
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(n2), New Rectangle(x * 64, 0, 64, 48), New Rectangle(tx, ty, 64, 48))
                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ROUNDBALL), tx, ty)
                Else
                    i3 = BitmapStore.GetWidth(n2) / 64
                    x = 0
                    If i3 > 1 Then x = ((cx * cy) + cx + 1) Mod i3
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(n2), New Rectangle(x * 64, 0, 64, 48), New Rectangle(tx, ty, 64, 48))
                End If
            Else
                n2 = game.NOHEX
                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(n2), tx, ty)
            End If

            ' NOW INSERTED THE BASE LOCATION DRAWING. MIGHT BE CHANGED - INSTEAD OF ADDFULL, TO ADDBASIC...
            ' ------------------------------------------------------------- 2003-04-05------------

            If hismode = False Then
                ' Own producing locations in play show a bottom marker: black when the location
                ' has no HQ, red when its structural points are below its type's maximum, green
                ' otherwise.
                If game.Data.HexObj(cx, cy).Regime = game.Data.Turn And game.Data.Round > 0 Then
                    If game.Data.HexObj(cx, cy).Location > -1 Then
                        If game.HandyFunctionsObj.CanLocProduce(game.Data.HexObj(cx, cy).Location, game.Data.Turn) = True Then
                            n3 = game.Data.LocObj(game.Data.HexObj(cx, cy).Location).HQ
                            If n3 = -1 Then
                                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BOTTOMBLACK), tx, ty)
                            Else
                                If game.Data.LocObj(game.Data.HexObj(cx, cy).Location).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(cx, cy).Location).Type).StructuralPts Then
                                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BOTTOMRED), tx, ty)
                                Else
                                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BOTTOMGREEN), tx, ty)
                                End If
                            End If
                        Else
                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(cx, cy).Location).Type).MaxProd > 0 Then
                                ' no need to show any bottoms.. keeps screen small
                            End If
                        End If
                    End If
                End If
            End If

            ' Neighbour landscapes are gathered first; off-map neighbours get -1 so they add no
            ' overlays.
            u = -1
            For i = 1 To 6
                realhex2(i) = game.HandyFunctionsObj.HexNeighbour(cx, cy, i)
                realhex(i) = -1
                If realhex2(i).onmap = True Then
                    realhex(i) = game.Data.HexObj(realhex2(i).x, realhex2(i).y).LandscapeType
                End If
                flagarray(i) = 0
            Next

            ' now each elevation lt reaching into the hex is assigned a +1 and put into an array
            For i = 1 To 6
                ' Each special-layer neighbour that overrides this hex's landscape becomes one
                ' overlay entry per distinct landscape type: flagarr marks every side holding that
                ' type and SPRITE64 turns the six flags into the layer sprite index. flagarray
                ' stops a later side of the same type adding it twice; neighbours 2 and 3 of one
                ' type give one entry with flags (0,1,1,0,0,0).
                If realhex2(i).onmap = True Then
                    If realhex(i) > -1 Then
                        If game.Data.LandscapeTypeObj(realhex(i)).SpecialLayer = True Then
                            If game.Data.LandscapeTypeObj(realhex(i)).CheckOverride(lt) = True Then
                                If flagarray(i) = 0 Then
                                    lt2 = realhex(i)
                                    For i2 = 1 To 6
                                        If realhex(i2) = lt2 Then
                                            flagarr(i2) = 1
                                            flagarray(i2) = 1
                                        Else
                                            flagarr(i2) = 0
                                        End If
                                    Next

                                    u = u + 1
                                    tmppot(u) = game.Data.LandscapeTypeObj(lt2).LayerSpriteID(game.SPRITE64(flagarr(1), flagarr(2), flagarr(3), flagarr(4), flagarr(5), flagarr(6)))
                                    tmpsprite(u) = game.Data.LandscapeTypeObj(lt2).OverridesZ
                                    If game.Data.LandscapeTypeObj(realhex(i)).IsSea = True Then
                                        tmpsprite2(u) = 1
                                    Else
                                        tmpsprite2(u) = 0
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' then we put this stack of sprites in the order of level they should be seen
            ' first step sorts thoe numbers..
            If u > 0 Then
                ' A bubble sort by OverridesZ ascending, swapping all three parallel arrays
                ' together, so higher-depth overlays are drawn later and lie on top; it only runs
                ' for two or more entries.
                For i = 0 To u
                    For j = 0 To u - 1
                        If tmpsprite(j) > tmpsprite(j + 1) Then
                            x = tmpsprite(j + 1)
                            i2 = tmppot(j + 1)
                            sz = tmpsprite2(j + 1)
                            tmpsprite(j + 1) = tmpsprite(j)
                            tmppot(j + 1) = tmppot(j)
                            tmpsprite2(j + 1) = tmpsprite2(j)
                            tmpsprite(j) = x
                            tmppot(j) = i2
                            tmpsprite2(j) = sz
                        End If
                    Next
                Next
            End If

            If u > -1 Then
                ' first the white fields..
                For j = 0 To u
                    ' The reachable-land tint goes in just before the first overlay with depth 100
                    ' or more, so such overlays sit above the highlight; blackfield keeps it to
                    ' one draw. RuleVar(302) sets the colour offsets and RuleVar(306) the alpha.
                    If tmpsprite(j) >= 100 And blackfield = 0 Then
                        If colorgreen = True And game.Data.LandscapeTypeObj(lt).IsSea = False Then
                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX), tx, ty, -game.Data.RuleVar(302), -game.Data.RuleVar(302), -game.Data.RuleVar(302), game.Data.RuleVar(306))
                            blackfield = 1
                        End If
                    End If

                    ' Only overlays with depth up to 900 are drawn here; deeper ones wait until
                    ' after the borders.
                    If tmpsprite(j) <= 900 Then
                        n3 = CInt(BitmapStore.GetWidth(tmppot(j)) / 64)
                        i3 = 0
                        If n3 > 1 Then i3 = ((cx * cy) + cx + 1) Mod n3
                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(tmppot(j)), New Rectangle(i3 * 64, 0, 64, 48), New Rectangle(tx, ty, 64, 48))
                    End If

                Next
            End If

            ' If no overlay reached depth 100, the reachable tint is drawn now instead.
            If blackfield = 0 AndAlso (colorgreen = True And game.Data.LandscapeTypeObj(lt).IsSea = False) Then
                DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX), tx, ty, -game.Data.RuleVar(302), -game.Data.RuleVar(302), -game.Data.RuleVar(302), game.Data.RuleVar(306))
                blackfield = 1
            End If

            ' RuleVar(32) -1 draws rivers before roads; any other value draws roads first with
            ' rivers over them, and that value also serves as the road type for the road-plan
            ' preview.
            If game.Data.RuleVar(32) = -1 Then
                ' simple straight roads

                ' second step shows rivers
                For i2 = 0 To 5
                    If game.Data.HexObj(cx, cy).RiverType(i2) > -1 Then
                        n3 = game.Data.HexObj(cx, cy).RiverType(i2)
                        i3 = CInt((BitmapStore.GetWidth(game.Data.RiverTypeObj(n3).BasicSpriteID(i2)) / 64))
                        i4 = 0
                        ' The river frame uses both this hex and the neighbour across the side,
                        ' and the formula gives the same result when the two are swapped, so both
                        ' halves of a shared river edge pick the same variant: (2,3) and (3,3)
                        ' both give 5 * 6 + 5 + 1 = 36.
                        coord = game.HandyFunctionsObj.HexNeighbour(cx, cy, i2 + 1)
                        If i3 > 1 Then
                            If coord.onmap = True Then
                                i4 = ((cx + coord.x) * (coord.y + cy) + (coord.x + cx) + 1) Mod i3
                            Else
                                i4 = ((cx * cy) + cx + 1) Mod i3
                            End If
                        End If

                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.RiverTypeObj(n3).BasicSpriteID(i2)), New Rectangle(i4 * 64, 0, 64, 48), New Rectangle(tx, ty, 64, 48))
                    End If
                Next

                ' third step shows roads
                ' fourth step shows bridges
                For i2 = 0 To 5
                    If game.Data.HexObj(cx, cy).RoadType(i2) > -1 Then
                        n3 = game.Data.HexObj(cx, cy).RoadType(i2)
                        ' Road sprites are whole 64x48 images per side, drawn without variant
                        ' slicing.
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.Data.RoadTypeObj(n3).BasicSpriteID(i2)), tx, ty)
                    End If
                Next

            Else
                ' third step shows roads
                ' fourth step shows bridges
                For i2 = 0 To 5
                    If game.Data.HexObj(cx, cy).RoadType(i2) > -1 Then
                        n3 = game.Data.HexObj(cx, cy).RoadType(i2)
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.Data.RoadTypeObj(n3).BasicSpriteID(i2)), tx, ty)
                    End If
                Next

                ' second step shows rivers
                For i2 = 0 To 5
                    If game.Data.HexObj(cx, cy).RiverType(i2) > -1 Then
                        n3 = game.Data.HexObj(cx, cy).RiverType(i2)
                        i3 = CInt((BitmapStore.GetWidth(game.Data.RiverTypeObj(n3).BasicSpriteID(i2)) / 64))
                        i4 = 0
                        coord = game.HandyFunctionsObj.HexNeighbour(cx, cy, i2 + 1)
                        If i3 > 1 Then
                            If coord.onmap = True Then
                                i4 = ((cx + coord.x) * (coord.y + cy) + (coord.x + cx) + 1) Mod i3
                            Else
                                i4 = ((cx * cy) + cx + 1) Mod i3
                            End If
                        End If

                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.RiverTypeObj(n3).BasicSpriteID(i2)), New Rectangle(i4 * 64, 0, 64, 48), New Rectangle(tx, ty, 64, 48))
                    End If
                Next
            End If

            ' Bridges use the single BridgeObj(0) sprite set, one per side.
            For i2 = 0 To 5
                If game.Data.HexObj(cx, cy).Bridge(i2) = True Then
                    ' draw bridge
                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.Data.BridgeObj(0).BasicSpriteID(i2)), tx, ty)
                End If
                ' Road and river on the same side without a bridge show a NOBRIDGE mark when
                ' RuleVar(308) is below 1, the neighbour's road also reaches the shared side
                ' (HexFacing is 1-based, hence the -1) and RuleVar(32) is not -1.
                If game.Data.HexObj(cx, cy).RoadType(i2) > -1 And game.Data.HexObj(cx, cy).RiverType(i2) > -1 And game.Data.HexObj(cx, cy).Bridge(i2) = False Then
                    If game.Data.RuleVar(308) < 1 Then
                        coord = game.HandyFunctionsObj.HexNeighbour(cx, cy, i2 + 1)
                        If coord.onmap = True Then
                            If game.Data.HexObj(coord.x, coord.y).RoadType(game.HandyFunctionsObj.HexFacing(coord.x, coord.y, cx, cy) - 1) > -1 Then
                                ' draw non brige
                                If game.Data.RuleVar(32) > -1 Then
                                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.NOBRIDGE(i2)), tx, ty)
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            lt = game.Data.HexObj(cx, cy).LandscapeType
            realsprite = game.Data.HexObj(cx, cy).SpriteNr
            ' Landscapes flagged PlotLast for this sprite redraw the location bottoms and then
            ' BasicSpriteID2 over roads and rivers, so tall terrain hides what lies behind it.
            If lt > -1 Then
                '*****TOPLAYERHEX
                If game.Data.LandscapeTypeObj(lt).PlotLast(realsprite) = True Then
                    ' draw hex last, if necessary to make an overdraw..

                    If game.Data.HexObj(cx, cy).Regime = game.Data.Turn And game.Data.Round > 0 And hismode = False Then
                        If game.Data.HexObj(cx, cy).Location > -1 Then
                            If game.HandyFunctionsObj.CanLocProduce(game.Data.HexObj(cx, cy).Location, game.Data.Turn) = True Then
                                n3 = game.Data.LocObj(game.Data.HexObj(cx, cy).Location).HQ
                                If n3 = -1 Then
                                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BOTTOMBLACK), tx, ty)
                                Else
                                    If game.Data.LocObj(game.Data.HexObj(cx, cy).Location).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(cx, cy).Location).Type).StructuralPts Then
                                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BOTTOMRED), tx, ty)
                                    Else
                                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BOTTOMGREEN), tx, ty)
                                    End If
                                End If
                            Else
                                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.HexObj(cx, cy).Location).Type).MaxProd > 0 Then
                                    ' no need to show any bottoms.. keeps screen small
                                End If
                            End If
                        End If
                    End If


                    If realsprite > -1 Then
                        n2 = game.Data.LandscapeTypeObj(lt).BasicSpriteID2(realsprite)
                        n3 = CInt((BitmapStore.GetWidth(n2) / 64))
                        i3 = 0
                        If n3 > 1 Then i3 = ((cx * cy) + cx + 1) Mod n3
                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(n2), New Rectangle(i3 * 64, 0, 64, 48), New Rectangle(tx, ty, 64, 48))
                    Else
                        n2 = game.NOHEX
                    End If
                End If
            Else
                n2 = game.NOHEX
            End If


            If game.Data.HexObj(cx, cy).Regime = game.Data.Turn And game.Data.Round > 0 And hismode = False Then
                If game.Data.HexObj(cx, cy).Location > -1 Then
                    n3 = game.Data.LocObj(game.Data.HexObj(cx, cy).Location).HQ
                End If
            End If

            ' counter is reused as a border flag: set when a land neighbour's owner differs, or
            ' with the shroud in play when the remembered owners differ; the history view compares
            ' HisOwner. Predrawing and sea hexes get no borders.
            counter = 0

            If hismode = False Then
                If ispredrawing = False Then
                    If game.Data.LandscapeTypeObj(lt).IsSea = False Then
                        For i2 = 1 To 6
                            coord = game.HandyFunctionsObj.HexNeighbour(cx, cy, i2)
                            If coord.onmap Then
                                If game.Data.HexObj(coord.x, coord.y).LandscapeType > -1 AndAlso game.Data.LandscapeTypeObj(game.Data.HexObj(coord.x, coord.y).LandscapeType).IsSea = False Then
                                    If game.Data.HexObj(coord.x, coord.y).Regime <> game.Data.HexObj(cx, cy).Regime Then
                                        counter = 1
                                    End If
                                    If game.Data.ShrowdOn = True Then
                                        If game.Data.Round > 0 Then
                                            If game.Data.HexObj(coord.x, coord.y).LastReg(game.Data.Turn) <> game.Data.HexObj(cx, cy).LastReg(game.Data.Turn) Then
                                                counter = 1
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Else
                If game.Data.LandscapeTypeObj(lt).IsSea = False Then
                    For i2 = 1 To 6
                        coord = game.HandyFunctionsObj.HexNeighbour(cx, cy, i2)
                        If coord.onmap Then
                            If game.Data.HexObj(coord.x, coord.y).LandscapeType > -1 AndAlso game.Data.LandscapeTypeObj(game.Data.HexObj(coord.x, coord.y).LandscapeType).IsSea = False Then
                                If game.EditObj.HisOwner(coord.x, coord.y) <> game.EditObj.HisOwner(cx, cy) Then
                                    counter = 1
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            ' The BORDER sprite is drawn for each land side whose neighbour has a different
            ' current Regime, or a different HisOwner in history mode.
            If counter = 1 Then
                If hismode = False Then
                    If ispredrawing = False Then
                        If game.Data.LandscapeTypeObj(lt).IsSea = False Then
                            For i2 = 1 To 6
                                coord = game.HandyFunctionsObj.HexNeighbour(cx, cy, i2)
                                If coord.onmap Then
                                    If game.Data.HexObj(coord.x, coord.y).LandscapeType > -1 AndAlso game.Data.LandscapeTypeObj(game.Data.HexObj(coord.x, coord.y).LandscapeType).IsSea = False Then
                                        If game.Data.HexObj(coord.x, coord.y).Regime <> game.Data.HexObj(cx, cy).Regime Then
                                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BORDER(i2 - 1)), tx, ty)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Else
                    If game.Data.LandscapeTypeObj(lt).IsSea = False Then
                        For i2 = 1 To 6
                            coord = game.HandyFunctionsObj.HexNeighbour(cx, cy, i2)
                            If coord.onmap Then
                                If game.Data.HexObj(coord.x, coord.y).LandscapeType > -1 AndAlso game.Data.LandscapeTypeObj(game.Data.HexObj(coord.x, coord.y).LandscapeType).IsSea = False Then
                                    If game.EditObj.HisOwner(coord.x, coord.y) <> game.EditObj.HisOwner(cx, cy) Then
                                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BORDER(i2 - 1)), tx, ty)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            ' Overlays deeper than 900 go above borders and roads; their frame uses cy - 1, so it
            ' varies independently of the lower layers.
            If u > -1 Then
                For j = 0 To u
                    If tmpsprite(j) > 900 Then
                        n3 = CInt((BitmapStore.GetWidth(tmppot(j)) / 64))
                        i3 = 0
                        If n3 > 1 Then i3 = ((cx * (cy - 1)) + cx + 1) Mod n3
                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(tmppot(j)), New Rectangle(i3 * 64, 0, 64, 48), New Rectangle(tx, ty, 64, 48))
                    End If
                Next
            End If

            Dim thc, thc2 As Integer

            ' Supply layer: TempSup below 9999 means supply reaches the land hex, and TempSup /
            ' RuleVar(3) scales the tint. Thresholds RuleVar(53), (52) and (51) pick the colour
            ' pattern from high to low; with RuleVar(3) = 100 and TempSup 80 above RuleVar(53),
            ' red is offset -0.4 and green and blue -1. A zero ratio gives a plain tint at alpha
            ' 0.5.
            If game.EditObj.LayerSupplyOn = True Then
                If game.EditObj.TempSup(cx, cy) < 9999 Then
                    If game.Data.LandscapeTypeObj(game.Data.HexObj(cx, cy).LandscapeType).IsSea = False Then
                        If game.EditObj.TempSup(cx, cy) / game.Data.RuleVar(3) > 0 Then
                            ' pale_m50m00m00 pale_G75R75G75 pale_G75G75R75 pale
                            If game.EditObj.TempSup(cx, cy) > game.Data.RuleVar(53) Then
                                DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX), tx, ty, -0.5 * (game.EditObj.TempSup(cx, cy) / (game.Data.RuleVar(3))), -1, -1, 0.5)
                            ElseIf game.EditObj.TempSup(cx, cy) > game.Data.RuleVar(52) Then
                                DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX), tx, ty, -1, -0.75 * (game.EditObj.TempSup(cx, cy) / (game.Data.RuleVar(3))), -0.75 * (game.EditObj.TempSup(cx, cy) / (game.Data.RuleVar(3))), 0.5)
                            ElseIf game.EditObj.TempSup(cx, cy) > game.Data.RuleVar(51) Then
                                DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX), tx, ty, -0.75 * (game.EditObj.TempSup(cx, cy) / (game.Data.RuleVar(3))), -0.75 * (game.EditObj.TempSup(cx, cy) / (game.Data.RuleVar(3))), -1, 0.5)
                            Else
                                DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX), tx, ty, -1, -0.75 * (game.EditObj.TempSup(cx, cy) / (game.Data.RuleVar(3))), -1, 0.5)
                            End If
                        Else
                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX), tx, ty, 0, 0, 0, 0.5)
                        End If
                    End If
                    If Not IsNothing(game.EditObj.SupplyPath) Then
                        If game.EditObj.SupplyPath.Exists(cx, cy) Then
                            ' On the supply path, an arrow sprite points toward the hex the supply
                            ' came from, using the 0-based facing.
                            coord = game.EditObj.TempSupCameFrom(cx, cy)
                            i = game.HandyFunctionsObj.HexFacing(cx, cy, coord.x, coord.y) - 1
                            If i = 0 Then
                                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK0), tx, ty)
                            ElseIf i = 1 Then
                                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK1), tx, ty)
                            ElseIf i = 2 Then
                                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK2), tx, ty)
                            ElseIf i = 3 Then
                                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK3), tx, ty)
                            ElseIf i = 4 Then
                                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK4), tx, ty)
                            ElseIf i = 5 Then
                                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK5), tx, ty)
                            End If
                        End If
                    End If
                End If

            ElseIf game.EditObj.ShowTransfer = True AndAlso (game.EditObj.TempValue(cx, cy) < 9999 And game.Data.LandscapeTypeObj(game.Data.HexObj(cx, cy).LandscapeType).IsSea = False) Then
                Dim squadsmax As Single = 0
                ' Transfer view tints like supply, but thresholds scale by squadsmax = RuleVar(78)
                ' / RuleVar(3) and the ratio uses RuleVar(78): with 200 and 100, squadsmax is 2
                ' and each threshold doubles.
                squadsmax = game.Data.RuleVar(78) / game.Data.RuleVar(3)

                If game.EditObj.TempValue(cx, cy) > 0 Then
                    If game.EditObj.TempValue(cx, cy) > game.Data.RuleVar(53) * squadsmax Then
                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX), tx, ty, -0.5 * (game.EditObj.TempValue(cx, cy) / (game.Data.RuleVar(78))), -1, -1, 0.5)
                    ElseIf game.EditObj.TempValue(cx, cy) > game.Data.RuleVar(52) * squadsmax Then
                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX), tx, ty, -1, -0.75 * (game.EditObj.TempValue(cx, cy) / (game.Data.RuleVar(78))), -0.75 * (game.EditObj.TempValue(cx, cy) / (game.Data.RuleVar(78))), 0.5)
                    ElseIf game.EditObj.TempValue(cx, cy) > game.Data.RuleVar(51) * squadsmax Then
                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX), tx, ty, -0.75 * (game.EditObj.TempValue(cx, cy) / (game.Data.RuleVar(78))), -0.75 * (game.EditObj.TempValue(cx, cy) / (game.Data.RuleVar(78))), -1, 0.5)
                    Else
                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX), tx, ty, -1, -0.75 * (game.EditObj.TempValue(cx, cy) / (game.Data.RuleVar(78))), -1, 0.5)
                    End If
                Else
                    DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX), tx, ty, 0, 0, 0, 0.5)
                End If
            End If


            ' And binds tighter than Or, so loss ovals show when the supply layer is on or HideAS
            ' is off. Red ovals at the top hold supply and power points lost this turn, blue and
            ' brown ovals at the bottom those killed, each capped at 999.
            If game.EditObj.LayerSupplyOn = True Or game.EditObj.LayerSupplyOn = False And game.EditObj.HideAS = False Then
                If hismode = False And ispredrawing = False And game.Data.Round > 0 Then
                    If game.Data.HexObj(cx, cy).ReconPts(game.Data.Turn) >= game.Data.RuleVar(8) Or game.Data.FOWOn = False Then
                        If game.Data.HexObj(cx, cy).DammageVisible > 0 Then
                            i = game.Data.HexObj(cx, cy).DammageVisible
                            If i > 999 Then i = 999
                        End If
                    End If
                    If game.Data.HexObj(cx, cy).SupplyLost(game.Data.Turn) > 0 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.REDOVAL), tx + 7, ty + 3)
                        i = game.Data.HexObj(cx, cy).SupplyLost(game.Data.Turn)
                        If i > 999 Then i = 999
                        DrawMod.DrawText(g3, Str(i), numberFont, tx + 6, ty + 5)
                    End If
                    If game.Data.HexObj(cx, cy).PowerPointsLost(game.Data.Turn) > 0 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.REDOVAL), tx + 35, ty + 3)
                        i = game.Data.HexObj(cx, cy).PowerPointsLost(game.Data.Turn)
                        If i > 999 Then i = 999
                        DrawMod.DrawText(g3, Str(i), numberFont, tx + 34, ty + 5)
                    End If
                    If game.Data.HexObj(cx, cy).SupplyKilled(game.Data.Turn) > 0 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BLUEOVAL), tx + 7, ty + 23)
                        i = game.Data.HexObj(cx, cy).SupplyKilled(game.Data.Turn)
                        If i > 999 Then i = 999
                        DrawMod.DrawText(g3, Str(i), numberFont, tx + 6, ty + 25)
                    End If
                    If game.Data.HexObj(cx, cy).PowerPointsKilled(game.Data.Turn) > 0 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BROWNOVAL), tx + 35, ty + 23)
                        i = game.Data.HexObj(cx, cy).PowerPointsKilled(game.Data.Turn)
                        If i > 999 Then i = 999
                        DrawMod.DrawText(g3, Str(i), numberFont, tx + 34, ty + 25)
                    End If
                End If
            End If

            ' Labels are skipped while predrawing. Types up to 5 show up to five uppercase letters
            ' at fixed x 7, 17, 27, 37 and 48, on row 6 for the first line and 30 for the second;
            ' types 1 to 5 are white, blue, black, red and yellow, others transparent.
            If ispredrawing = False Then


                ' now information label: first line
                If Len(game.Data.HexObj(cx, cy).LabelText1) > 0 Then
                    If game.Data.HexObj(cx, cy).LabelType1 <= 5 Then
                        ' normal text
                        tmpcolor = Color.Transparent
                        If game.Data.HexObj(cx, cy).LabelType1 = 1 Then tmpcolor = Color.White
                        If game.Data.HexObj(cx, cy).LabelType1 = 2 Then tmpcolor = Color.Blue
                        If game.Data.HexObj(cx, cy).LabelType1 = 3 Then tmpcolor = Color.Black
                        If game.Data.HexObj(cx, cy).LabelType1 = 4 Then tmpcolor = Color.Red
                        If game.Data.HexObj(cx, cy).LabelType1 = 5 Then tmpcolor = Color.Yellow
                        tempstring = UCase(Left(game.Data.HexObj(cx, cy).LabelText1, 5))
                        If Len(tempstring) >= 1 Then
                            DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), labelFont, tx + 7, ty + 6, tmpcolor)
                        End If
                        If Len(tempstring) >= 2 Then
                            DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 2, 1), labelFont, tx + 17, ty + 6, tmpcolor)
                        End If
                        If Len(tempstring) >= 3 Then
                            DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 3, 1), labelFont, tx + 27, ty + 6, tmpcolor)
                        End If
                        If Len(tempstring) >= 4 Then
                            DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 4, 1), labelFont, tx + 37, ty + 6, tmpcolor)
                        End If
                        If Len(tempstring) >= 5 Then
                            DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 5, 1), labelFont, tx + 48, ty + 6, tmpcolor)
                        End If
                    Else
                        ' just display one letter, big and bold
                        If Len(game.Data.HexObj(cx, cy).LabelText1) > 0 Then
                            ' Types above 5 show only the first letter, larger and centred at x
                            ' 32; types 6 to 10 give the same five colours and anything higher is
                            ' transparent.
                            tempstring = UCase(Left(game.Data.HexObj(cx, cy).LabelText1, 1))
                            textsize = g3.MeasureString((Left(tempstring, 1)), bigLabelFont)
                            tmpcolor = Color.Transparent
                            If game.Data.HexObj(cx, cy).LabelType1 = 6 Then tmpcolor = Color.White
                            If game.Data.HexObj(cx, cy).LabelType1 = 7 Then tmpcolor = Color.Blue
                            If game.Data.HexObj(cx, cy).LabelType1 = 8 Then tmpcolor = Color.Black
                            If game.Data.HexObj(cx, cy).LabelType1 = 9 Then tmpcolor = Color.Red
                            If game.Data.HexObj(cx, cy).LabelType1 = 10 Then tmpcolor = Color.Yellow
                            If Len(tempstring) >= 1 Then
                                DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), bigLabelFont, tx + 32 - textsize.Width / 2, ty + 4, tmpcolor)
                            End If
                        End If
                    End If
                End If
                ' now information label: second line
                If Len(game.Data.HexObj(cx, cy).LabelText2) > 0 Then
                    ' Second label line, same rules on row 30, or row 28 for the big letter.
                    If game.Data.HexObj(cx, cy).LabelType2 <= 5 Then
                        ' normal text
                        tmpcolor = Color.Transparent
                        If game.Data.HexObj(cx, cy).LabelType2 = 1 Then tmpcolor = Color.White
                        If game.Data.HexObj(cx, cy).LabelType2 = 2 Then tmpcolor = Color.Blue
                        If game.Data.HexObj(cx, cy).LabelType2 = 3 Then tmpcolor = Color.Black
                        If game.Data.HexObj(cx, cy).LabelType2 = 4 Then tmpcolor = Color.Red
                        If game.Data.HexObj(cx, cy).LabelType2 = 5 Then tmpcolor = Color.Yellow
                        tempstring = UCase(Left(game.Data.HexObj(cx, cy).LabelText2, 5))
                        If Len(tempstring) >= 1 Then
                            DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), labelFont, tx + 7, ty + 30, tmpcolor)
                        End If
                        If Len(tempstring) >= 2 Then
                            DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 2, 1), labelFont, tx + 17, ty + 30, tmpcolor)
                        End If
                        If Len(tempstring) >= 3 Then
                            DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 3, 1), labelFont, tx + 27, ty + 30, tmpcolor)
                        End If
                        If Len(tempstring) >= 4 Then
                            DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 4, 1), labelFont, tx + 37, ty + 30, tmpcolor)
                        End If
                        If Len(tempstring) >= 5 Then
                            DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 5, 1), labelFont, tx + 48, ty + 30, tmpcolor)
                        End If
                    Else
                        ' just display one letter, big and bold
                        If Len(game.Data.HexObj(cx, cy).LabelText2) > 0 Then
                            tempstring = UCase(Left(game.Data.HexObj(cx, cy).LabelText2, 1))
                            textsize = g3.MeasureString((Left(tempstring, 1)), bigLabelFont)
                            tmpcolor = Color.Transparent
                            If game.Data.HexObj(cx, cy).LabelType2 = 6 Then tmpcolor = Color.White
                            If game.Data.HexObj(cx, cy).LabelType2 = 7 Then tmpcolor = Color.Blue
                            If game.Data.HexObj(cx, cy).LabelType2 = 8 Then tmpcolor = Color.Black
                            If game.Data.HexObj(cx, cy).LabelType2 = 9 Then tmpcolor = Color.Red
                            If game.Data.HexObj(cx, cy).LabelType2 = 10 Then tmpcolor = Color.Yellow
                            If Len(tempstring) >= 1 Then
                                DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), bigLabelFont, tx + 32 - textsize.Width / 2, ty + 28, tmpcolor)
                            End If
                        End If
                    End If
                End If
            End If

            If hismode = False Then
                If game.EditObj.HideUnit = False Then

                    ' A stack shows at most four counters. counter2 ends as visible units minus
                    ' one; above 3, the surplus thc2 is skipped from the top of the list. Six
                    ' visible units give counter2 5, so thc2 2 and counter2 3: the two
                    ' highest-index units are skipped and four are drawn at x offsets 11, 13, 15,
                    ' 17. Index 0 comes last and ends on top.
                    If game.Data.HexObj(cx, cy).UnitCounter > -1 And InfoMode = False Then
                        thc = game.Data.HexObj(cx, cy).UnitCounter
                        counter = -1
                        counter2 = -1
                        thc2 = 0
                        maxsymbols = -1
                        i = thc
                        Do While i >= 0
                            If game.HandyFunctionsObj.CanWeSeeUnit(game.Data.HexObj(cx, cy).UnitList(i), game.Data.Turn) > 0 Then
                                counter2 = counter2 + 1
                            End If
                            i = i - 1
                        Loop

                        Dim flag1 As Boolean
                        If counter2 > 3 Then
                            thc2 = counter2 - 3
                            counter2 = 3
                        End If
                        If 0 > thc2 Then thc2 = 0

                        i = thc

                        Do While i >= 0

                            If game.HandyFunctionsObj.CanWeSeeUnit(game.Data.HexObj(cx, cy).UnitList(i), game.Data.Turn) > 0 Then
                                counter = counter + 1
                                If counter >= thc2 Then
                                    maxsymbols = maxsymbols + 1
                                    flag1 = False
                                    If game.Data.HexObj(cx, cy).UnitList(i) = game.EditObj.UnitSelected Then
                                        flag1 = True
                                    End If
                                    ' Counters go straight onto this tile's surface, the selected
                                    ' unit highlighted and the attacker frame enabled.
                                    DrawUnit(game.Data.HexObj(cx, cy).UnitList(i), flag1, g3, tx + 0 + 14 - counter2 + (maxsymbols * 2), ty + 0 + 5 - counter2 + (maxsymbols * 2), True)
                                End If
                            End If
                            i = i - 1
                        Loop

                    End If
                End If
            Else
                ' The history view stamps the recorded force counter at (17,8) for known forces
                ' and for the unknown marker -9999.
                If game.EditObj.HisForce(cx, cy) > -1 Or game.EditObj.HisForce(cx, cy) = -9999 Then

                    DrawMod.DrawSimple(g3, DrawHistoryForce(game.EditObj.HisOwner(cx, cy), game.EditObj.HisForce(cx, cy), game.EditObj.HisSFType(cx, cy)), tx + 17, ty + 8)
                End If
            End If

            ' In fog-of-war play, when the player prefers it, hexes whose MaxRecon is below
            ' RuleVar(8) get the shade unless NoShader asks to leave it out.
            If game.Data.FOWOn = True And game.Data.Round > 0 Then
                If hismode = False Then
                    If game.EditObj.PrefShowFOW = True Then
                        If game.Data.HexObj(cx, cy).MaxRecon < game.Data.RuleVar(8) AndAlso NoShader = False Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.SHADEDHEX), tx, ty)
                        End If
                    End If
                End If
            End If
        End If


        ' Shrouded memory view for hexes not seen now: never-seen hexes show NOHEX; remembered
        ' ones rebuild background and base sprite from LastLT and LastSpr, with counter = 1
        ' marking that memory exists.
        If showhex = 0 And game.Data.ShrowdOn = True And game.Data.Round > 0 And hismode = False Then
            If game.Data.HexObj(cx, cy).SeeNow(game.Data.Turn) < 1 Then

                ' we destroy everything that was not seen before. better to not even create everything.. well..
                counter = 0
                If game.Data.HexObj(cx, cy).LastLT(game.Data.Turn) = -1 Then
                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.NOHEX), tx, ty)
                Else
                    counter = 1
                    lt = game.Data.HexObj(cx, cy).LastLT(game.Data.Turn)
                    realsprite = game.Data.HexObj(cx, cy).LastSpr(game.Data.Turn)
                    If lt > -1 Then
                        n2 = game.Data.LandscapeTypeObj(lt).PreHexPicID
                    End If
                    ' romans versus babylonaer
                    If IsNothing(game.Data.LandscapeTypeObj(lt).TempHexBitmap) Then
                        game.Data.LandscapeTypeObj(lt).TempHexBitmap = New Bitmap(BitmapStore.GetWidth(n2), 48, Imaging.PixelFormat.Format32bppPArgb)
                        game.Data.LandscapeTypeObj(lt).TempHexBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
                        game.Data.LandscapeTypeObj(lt).TempHexBitmap.MakeTransparent(Color.FromArgb(255, 255, 0, 255))
                        If (game.Data.WheaterColor(0) <> 0 Or game.Data.WheaterColor(1) <> 0 Or game.Data.WheaterColor(2) <> 0) And game.Data.LandscapeTypeObj(lt).IsSea = False Then
                            For y = 0 To game.Data.LandscapeTypeObj(lt).TempHexBitmap.Height - 1
                                For x = 0 To game.Data.LandscapeTypeObj(lt).TempHexBitmap.Width - 1
                                    tmpcolor = BitmapStore.GetBitmap(n2).GetPixel(x, y)
                                    n3 = 0
                                    i3 = tmpcolor.A
                                    If tmpcolor.R = 255 And tmpcolor.B = 255 Then i3 = 0
                                    If tmpcolor.R > n3 Then n3 = tmpcolor.R
                                    If tmpcolor.B > n3 Then n3 = tmpcolor.B
                                    If tmpcolor.G > n3 Then n3 = tmpcolor.G

                                    i2 = CInt((n3 * (game.Data.WheaterColor(0) / 255)))
                                    x2 = CInt((n3 * (game.Data.WheaterColor(1) / 255)))
                                    pot = CInt((n3 * (game.Data.WheaterColor(2) / 255)))

                                    game.Data.LandscapeTypeObj(lt).TempHexBitmap.SetPixel(x, y, Color.FromArgb(i3, i2, x2, pot))
                                Next
                            Next
                        Else
                            tmpg = Graphics.FromImage(game.Data.LandscapeTypeObj(lt).TempHexBitmap)
                            DrawMod.DrawSimple(tmpg, BitmapStore.GetBitmap(n2), 0, 0)
                            tmpg = Nothing

                        End If
                    End If
                    If IsNothing(game.Data.LandscapeTypeObj(lt).TempHexBitmap) = False Then
                        n3 = CInt(game.Data.LandscapeTypeObj(lt).TempHexBitmap.Width / 64)
                        i3 = 0
                        If n3 > 1 Then i3 = ((cx * cy) + cy + cx + 1) Mod n3
                        DrawMod.DrawSimplePart2(g3, game.Data.LandscapeTypeObj(lt).TempHexBitmap, New Rectangle(i3 * 64, 0, 64, 48), New Rectangle(tx, ty, 64, 48))
                    End If

                    n3 = CInt(BitmapStore.GetWidth(game.Data.LandscapeTypeObj(lt).BasicSpriteID(realsprite)) / 64)
                    i3 = 0
                    If n3 > 1 Then i3 = ((cx * cy) + cx + 1) Mod n3
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(lt).BasicSpriteID(realsprite)), New Rectangle(i3 * 64, 0, 64, 48), New Rectangle(tx, ty, 64, 48))
                End If


                ' From memory only rivers are redrawn; roads, bridges, borders and units do not
                ' appear in this view.
                If counter = 1 Then


                    For i2 = 0 To 5
                        If game.Data.HexObj(cx, cy).RiverType(i2) > -1 Then
                            n3 = game.Data.HexObj(cx, cy).RiverType(i2)
                            i3 = CInt((BitmapStore.GetWidth(game.Data.RiverTypeObj(n3).BasicSpriteID(i2)) / 64))
                            i4 = 0
                            coord = game.HandyFunctionsObj.HexNeighbour(cx, cy, i2 + 1)
                            If i3 > 1 Then
                                If coord.onmap = True Then
                                    i4 = ((cx + coord.x) * (coord.y + cy) + (coord.x + cx) + 1) Mod i3
                                Else
                                    i4 = ((cx * cy) + cx + 1) Mod i3
                                End If
                            End If

                            DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.RiverTypeObj(n3).BasicSpriteID(i2)), New Rectangle(i4 * 64, 0, 64, 48), New Rectangle(tx, ty, 64, 48))
                        End If
                    Next
                End If


                ' Reachable tint here is a plain white at alpha 0.4 on land or unknown hexes;
                ' remembered reachable sea gets the ROUNDBALL marker.
                If (colorgreen = True And game.Data.LandscapeTypeObj(lt).IsSea = False) Or (counter = 0 And colorgreen = True) Then
                    DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX), tx, ty, 0, 0, 0, 0.4)
                    blackfield = 1
                Else
                    If counter = 1 And colorgreen = True And game.Data.LandscapeTypeObj(lt).IsSea = True Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ROUNDBALL), tx, ty)
                    End If
                End If

                ' Labels are shown only on hexes with remembered landscape, with the same layout
                ' and colour rules as in the live view.
                If game.Data.HexObj(cx, cy).LastLT(game.Data.Turn) <> -1 Then
                    If ispredrawing = False Then
                        If Len(game.Data.HexObj(cx, cy).LabelText1) > 0 Then
                            ' first line
                            If game.Data.HexObj(cx, cy).LabelType1 <= 5 Then
                                ' normal letters, smaller with crescent set
                                tmpcolor = Color.Transparent
                                If game.Data.HexObj(cx, cy).LabelType1 = 1 Then tmpcolor = Color.White
                                If game.Data.HexObj(cx, cy).LabelType1 = 2 Then tmpcolor = Color.Blue
                                If game.Data.HexObj(cx, cy).LabelType1 = 3 Then tmpcolor = Color.Black
                                If game.Data.HexObj(cx, cy).LabelType1 = 4 Then tmpcolor = Color.Red
                                If game.Data.HexObj(cx, cy).LabelType1 = 5 Then tmpcolor = Color.Yellow
                                tempstring = UCase(Left(game.Data.HexObj(cx, cy).LabelText1, 5))
                                If Len(tempstring) >= 1 Then
                                    DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), labelFont, tx + 7, ty + 6, tmpcolor)
                                End If
                                If Len(tempstring) >= 2 Then
                                    DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 2, 1), labelFont, tx + 17, ty + 6, tmpcolor)
                                End If
                                If Len(tempstring) >= 3 Then
                                    DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 3, 1), labelFont, tx + 27, ty + 6, tmpcolor)
                                End If
                                If Len(tempstring) >= 4 Then
                                    DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 4, 1), labelFont, tx + 37, ty + 6, tmpcolor)
                                End If
                                If Len(tempstring) >= 5 Then
                                    DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 5, 1), labelFont, tx + 48, ty + 6, tmpcolor)
                                End If
                            Else
                                ' just display one letter, big and bold
                                If Len(game.Data.HexObj(cx, cy).LabelText1) > 0 Then
                                    tempstring = UCase(Left(game.Data.HexObj(cx, cy).LabelText1, 1))
                                    textsize = g3.MeasureString((Left(tempstring, 1)), bigLabelFont)
                                    tmpcolor = Color.Transparent
                                    If game.Data.HexObj(cx, cy).LabelType1 = 6 Then tmpcolor = Color.White
                                    If game.Data.HexObj(cx, cy).LabelType1 = 7 Then tmpcolor = Color.Blue
                                    If game.Data.HexObj(cx, cy).LabelType1 = 8 Then tmpcolor = Color.Black
                                    If game.Data.HexObj(cx, cy).LabelType1 = 9 Then tmpcolor = Color.Red
                                    If game.Data.HexObj(cx, cy).LabelType1 = 10 Then tmpcolor = Color.Yellow
                                    If Len(tempstring) >= 1 Then
                                        DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), bigLabelFont, tx + 32 - textsize.Width / 2, ty + 4, tmpcolor)
                                    End If
                                End If
                            End If
                        End If
                        If Len(game.Data.HexObj(cx, cy).LabelText2) > 0 Then
                            ' second line
                            If game.Data.HexObj(cx, cy).LabelType2 <= 5 Then
                                ' normal letter, smaller with crescent set
                                tmpcolor = Color.Transparent
                                If game.Data.HexObj(cx, cy).LabelType2 = 1 Then tmpcolor = Color.White
                                If game.Data.HexObj(cx, cy).LabelType2 = 2 Then tmpcolor = Color.Blue
                                If game.Data.HexObj(cx, cy).LabelType2 = 3 Then tmpcolor = Color.Black
                                If game.Data.HexObj(cx, cy).LabelType2 = 4 Then tmpcolor = Color.Red
                                If game.Data.HexObj(cx, cy).LabelType2 = 5 Then tmpcolor = Color.Yellow
                                tempstring = UCase(Left(game.Data.HexObj(cx, cy).LabelText2, 5))
                                If Len(tempstring) >= 1 Then
                                    DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), labelFont, tx + 7, ty + 30, tmpcolor)
                                End If
                                If Len(tempstring) >= 2 Then
                                    DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 2, 1), labelFont, tx + 17, ty + 30, tmpcolor)
                                End If
                                If Len(tempstring) >= 3 Then
                                    DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 3, 1), labelFont, tx + 27, ty + 30, tmpcolor)
                                End If
                                If Len(tempstring) >= 4 Then
                                    DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 4, 1), labelFont, tx + 37, ty + 30, tmpcolor)
                                End If
                                If Len(tempstring) >= 5 Then
                                    DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 5, 1), labelFont, tx + 48, ty + 30, tmpcolor)
                                End If
                            Else
                                ' just display one letter, big and bold
                                If Len(game.Data.HexObj(cx, cy).LabelText2) > 0 Then
                                    tempstring = UCase(Left(game.Data.HexObj(cx, cy).LabelText2, 1))
                                    textsize = g3.MeasureString((Left(tempstring, 1)), bigLabelFont)
                                    tmpcolor = Color.Transparent
                                    If game.Data.HexObj(cx, cy).LabelType2 = 6 Then tmpcolor = Color.White
                                    If game.Data.HexObj(cx, cy).LabelType2 = 7 Then tmpcolor = Color.Blue
                                    If game.Data.HexObj(cx, cy).LabelType2 = 8 Then tmpcolor = Color.Black
                                    If game.Data.HexObj(cx, cy).LabelType2 = 9 Then tmpcolor = Color.Red
                                    If game.Data.HexObj(cx, cy).LabelType2 = 10 Then tmpcolor = Color.Yellow
                                    If Len(tempstring) >= 1 Then
                                        DrawMod.DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), bigLabelFont, tx + 32 - textsize.Width / 2, ty + 28, tmpcolor)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' Remembered hexes get the shade unless NoShader suppresses it, marking them as
                ' out of sight.
                If counter = 1 And NoShader = False Then
                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.SHADEDHEX), tx, ty)
                End If


            Else
                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.NOHEX), tx, ty)
            End If
        End If

        ' Road-plan preview for order 25, subtype 1: wherever this hex appears in TempCoordList, a
        ' road segment is drawn toward the next and previous points in the RuleVar(32) road
        ' sprite, tinted (0.6,0.2,0.6) at alpha 0.6; path A, B, C gives B two segments. A single
        ' point shows the side 0 sprite.
        If game.EditObj.OrderType = 25 And game.EditObj.OrderSubType = 1 Then
            If game.EditObj.TempCoordList.counter > 0 Then
                For i = 0 To game.EditObj.TempCoordList.counter
                    tmpcoord = game.EditObj.TempCoordList.coord(i)
                    If tmpcoord.x = cx And tmpcoord.y = cy And i < game.EditObj.TempCoordList.counter Then
                        sc = game.EditObj.TempCoordList.coord(i + 1)
                        i2 = game.HandyFunctionsObj.HexFacing(tmpcoord.x, tmpcoord.y, sc.x, sc.y) - 1
                        i3 = CInt(game.Data.RuleVar(32))
                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.Data.RoadTypeObj(i3).BasicSpriteID(i2)), tx, ty, 0.6, 0.2, 0.6, 0.6)
                    End If
                    If tmpcoord.x = cx And tmpcoord.y = cy And i > 0 Then
                        sc = game.EditObj.TempCoordList.coord(i - 1)
                        i2 = game.HandyFunctionsObj.HexFacing(tmpcoord.x, tmpcoord.y, sc.x, sc.y) - 1
                        i3 = CInt(game.Data.RuleVar(32))
                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.Data.RoadTypeObj(i3).BasicSpriteID(i2)), tx, ty, 0.6, 0.2, 0.6, 0.6)
                    End If
                Next
            ElseIf game.EditObj.TempCoordList.counter = 0 Then
                tmpcoord = game.EditObj.TempCoordList.coord(game.EditObj.TempCoordList.counter)
                If tmpcoord.x = cx And tmpcoord.y = cy Then
                    i3 = CInt(game.Data.RuleVar(32))
                    DrawMod.Draw(g3, BitmapStore.GetBitmap(game.Data.RoadTypeObj(i3).BasicSpriteID(0)), tx, ty, 0.6, 0.2, 0.6, 0.6)
                End If
            End If
        End If


        ' On the history map's hot hex the attack type picks the arrows: types 2 and 12 draw one
        ' per side flagged in HisNeighbour, 21 amphibious, 19 paradrop, 11 and 13 artillery, 14,
        ' 15 and 17 air.
        If hismode = True Then
            For i2 = 0 To 5
                If game.EditObj.HisHotX = cx And game.EditObj.HisHotY = cy Then
                    If game.EditObj.HisAttackType = 2 Or game.EditObj.HisAttackType = 12 Then
                        If game.EditObj.HisNeighbour.data(0) > 0 Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK0), tx, ty)
                        End If
                        If game.EditObj.HisNeighbour.data(1) > 0 Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK1), tx, ty)
                        End If
                        If game.EditObj.HisNeighbour.data(2) > 0 Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK2), tx, ty)
                        End If
                        If game.EditObj.HisNeighbour.data(3) > 0 Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK3), tx, ty)
                        End If
                        If game.EditObj.HisNeighbour.data(4) > 0 Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK4), tx, ty)
                        End If
                        If game.EditObj.HisNeighbour.data(5) > 0 Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK5), tx, ty)
                        End If
                    End If
                    If game.EditObj.HisAttackType = 21 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACKAMPH), tx, ty)
                    End If
                    If game.EditObj.HisAttackType = 19 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACKPARADROP), tx, ty)
                    End If
                    If game.EditObj.HisAttackType = 11 Or game.EditObj.HisAttackType = 13 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACKART), tx, ty)
                    End If
                    If game.EditObj.HisAttackType = 14 Or game.EditObj.HisAttackType = 15 Or game.EditObj.HisAttackType = 17 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACKAIR), tx, ty)
                    End If
                End If
            Next
        End If

        ' draw attackarrows
        If game.EditObj.OrderType = 1 Then
            ' In order type 1, TempAttack flags each side from which this hex can be attacked, and
            ' each flag draws the arrow for that side.
            For i2 = 0 To 5
                If game.EditObj.TempAttack(cx, cy, i2) = True Then

                    If i2 = 0 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK0), tx, ty)
                    End If
                    If i2 = 1 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK1), tx, ty)
                    End If
                    If i2 = 2 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK2), tx, ty)
                    End If
                    If i2 = 3 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK3), tx, ty)
                    End If
                    If i2 = 4 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK4), tx, ty)
                    End If
                    If i2 = 5 Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK5), tx, ty)
                    End If
                End If
            Next
        End If

        ' The hex raster is an optional outline, left out of predrawn tiles.
        If game.EditObj.HexRasterOn = True And ispredrawing = False Then
            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.HEXRASTER), tx, ty)
        End If

        ' Now we add the hot-spot- and click-selected
        If InfoMode = False Then
            ' Selection and target markers are left out in info mode, which MakeMiniMap uses; the
            ' selection alpha is counteralpha scaled to 0..1, so 255 draws it fully.
            If game.SelectX = cx And game.SelectY = cy Then
                DrawMod.Draw(g3, BitmapStore.GetBitmap(game.SELECTEDHEX), tx, ty, 0, 0, 0, counteralpha / 255)
            End If
            If game.EditObj.TargetX = cx And game.EditObj.TargetY = cy Then
                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.TARGETHEX), tx, ty)
            End If
        End If

        ' development code
        If game.Data.Round = 0 AndAlso game.EditObj.PencilType = 9 Then
            ' In the setup round with pencil type 9, each hex shows its AreaCode for the area
            ' index held in PencilData1.
            DrawMod.DrawText(g3, Str(game.Data.HexObj(cx, cy).AreaCode(game.EditObj.PencilData1)), New Font("Times New Roman", 16, FontStyle.Bold, GraphicsUnit.Pixel), tx + 16, ty + 20)
        End If

        ' Without a caller surface the tile is returned in the shared canvas; the caller must draw
        ' it before the next DrawHex call overwrites it.
        If IsNothing(tempg) Then
            g3.Dispose()
            Return tmpbmp3
        Else
            Return Nothing
        End If
    End Function



End Class
