''' <summary>
''' Replays the current regime's recorded history on the map and shows each battle's losses in a
''' 1024×265 panel. StartSit copies the regime's saved per-hex force, SF type and owner snapshot
''' into game.EditObj, and Forward applies recorded steps on top of it, leaving the last battle's
''' attack and loss data in the same EditObj fields. dostuff then rebuilds every sub-part from that
''' shared state. Records cannot be undone, so moving backward resets with StartSit and replays from
''' the start with Forward. The slider, the Next Battle/Back button, the Play button, the P key and
''' the timer all move Curstep, which counts distinct step numbers from 0 to EndStep.
''' </summary>
Public Class HistoryWindowClass
    Inherits WindowClass
    ''' <summary>
    ''' Sub-part ids are 0 until AddSubPart assigns one, and dostuff removes a part only when its id
    ''' is above 0.
    ''' </summary>
    Dim Info1Id As Integer
    Dim info2id As Integer
    Dim info3id As Integer
    Dim info4id As Integer
    Dim info5id As Integer
    Dim info6id As Integer

    Dim ExitId As Integer

    Dim ViewAntiCapId As Integer
    Dim ViewAntiCapTextId As Integer
    Dim ViewAntiCap2Id As Integer
    Dim ViewAntiCapText2Id As Integer
    Dim ViewAntiCap3Id As Integer
    Dim ViewAntiCapText3Id As Integer
    Dim ViewHistoryId As Integer
    Dim ViewHistoryTextId As Integer
    Dim ViewSupplyId As Integer
    Dim ViewSupplyTextId As Integer

    Dim Slider1Id As Integer
    ''' <summary>
    ''' Stays -1 when the regime has no history records; the constructor sets it to 1 otherwise, and
    ''' the slider is only built when it is above -1.
    ''' </summary>
    Dim StartStep As Integer = -1
    ''' <summary>
    ''' Total number of distinct steps, the slider's upper bound and the point where autoplay stops.
    ''' </summary>
    Dim EndStep As Integer = 0
    Dim TotStep As Integer = -1
    ''' <summary>
    ''' Number of distinct steps applied since the last StartSit; it is also the slider's current
    ''' value.
    ''' </summary>
    Dim Curstep As Integer = 0
    ''' <summary>
    ''' StepNr of the last applied step. Forward only applies records whose StepNr is greater than
    ''' this.
    ''' </summary>
    Dim RealStepNr As Integer
    ''' <summary>
    ''' Time of the last autoplay advance; handleTimer measures the wait from here.
    ''' </summary>
    Dim showtime As System.DateTime = Now

    Dim OptionsListId As Integer
    Dim OptionsListObj As ListClass
    Dim OptionsList2Id As Integer
    Dim OptionsList2Obj As ListClass

    Dim MiniMapId As Integer

    Dim AutoPlayID As Integer
    Dim AutoPlay As Boolean

    Dim SpecialId As Integer
    Dim SpecialTextId As Integer

    Dim detail1 As Integer
    Dim detail2 As Integer

    ''' <summary>
    ''' The loss counter and info string are cleared before anything reads them, and StartSit must
    ''' run before dostuff because dostuff reads the loss arrays it sizes.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, Optional ByVal screenbitmap As System.Drawing.Bitmap = Nothing, Optional ByVal sx As Integer = -1, Optional ByVal sy As Integer = -1)

        ' The 1024×265 size matches the background that dostuff redraws on each rebuild.
        MyBase.New(tGame, 1024, 265, 99, -1, False, 0, False, "", True, screenbitmap, sx, sy)

        game.EditObj.HisInfoString = ""
        game.EditObj.HisLossCounter = -1

        ' A HistoryStepCounter of -1 means the regime has no records, so StartStep stays -1 and
        ' EndStep stays 0.
        If game.Data.RegimeObj(game.Data.Turn).HistoryStepCounter > -1 Then
            StartStep = 1
            EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(game.Data.Turn)
        End If

        StartSit()

        dostuff()
    End Sub
    ''' <summary>
    ''' Resets the replay to the regime's saved starting snapshot and clears all battle display
    ''' state. Every backward move depends on this because Forward can only move ahead.
    ''' </summary>
    Sub StartSit()
        ' ReDim bounds are inclusive, so each array holds MapWidth+1 by MapHeight+1 cells,
        ' matching the 0-to-MapWidth loops below.
        ReDim game.EditObj.HisForce(game.Data.MapWidth, game.Data.MapHeight)
        ReDim game.EditObj.HisSFType(game.Data.MapWidth, game.Data.MapHeight)
        ReDim game.EditObj.HisOwner(game.Data.MapWidth, game.Data.MapHeight)

        For i As Integer = 0 To game.Data.MapWidth
            For j As Integer = 0 To game.Data.MapHeight
                game.EditObj.HisForce(i, j) = game.Data.RegimeObj(game.Data.Turn).HistoryForce(i, j)
                game.EditObj.HisSFType(i, j) = game.Data.RegimeObj(game.Data.Turn).HistorySFType(i, j)
                game.EditObj.HisOwner(i, j) = game.Data.RegimeObj(game.Data.Turn).HistoryOwner(i, j)
            Next
        Next
        ' Setting RealStepNr one below the first record's StepNr makes Forward's "greater than"
        ' test include that first record. With no records, RealStepNr keeps its old value.
        If game.Data.RegimeObj(game.Data.Turn).HistoryStepCounter > -1 Then RealStepNr = game.Data.RegimeObj(game.Data.Turn).HistoryStep(0).StepNr - 1


        game.EditObj.HisHotX = -1
        game.EditObj.HisHotY = -1
        game.EditObj.HisLossCounter = -1
        ' The arrays shrink to one slot; a HisLossCounter of -1 marks them as holding no data.
        ReDim game.EditObj.HisLossAttacker(0)
        ReDim game.EditObj.HisLossDEAD(0)
        ReDim game.EditObj.HisLossOK(0)
        ReDim game.EditObj.HisLossSFType(0)

        game.EditObj.HisRegimeWon = -1
        game.EditObj.HisAttackType = -1
    End Sub
    ''' <summary>
    ''' Applies the next `steps` distinct step numbers after RealStepNr. A step is a run of
    ''' consecutive records sharing one StepNr. Example: records with StepNr 5,5,6 and RealStepNr 4,
    ''' steps 1. Both 5s are applied with stp=1. At the 6, stp becomes 2 &gt; 1, so RealStepNr
    ''' becomes 5 and the loop stops. RealStepNr is only updated when the loop stops at the first
    ''' record past the wanted steps.
    ''' </summary>
    Sub Forward(ByVal steps As Integer)
        Dim laststep As Integer = -1
        Dim c1 As Integer
        Dim c2 As Integer
        Dim stp As Integer = 0

        ' Battle display state is cleared first so that a step without a battle shows nothing left
        ' over from an earlier one.
        game.EditObj.HisHotX = -1
        game.EditObj.HisHotY = -1

        ReDim game.EditObj.HisLossAttacker(0)
        ReDim game.EditObj.HisLossDEAD(0)
        ReDim game.EditObj.HisLossOK(0)
        ReDim game.EditObj.HisLossSFType(0)
        game.EditObj.HisLossCounter = -1
        game.EditObj.HisRegimeWon = -1
        game.EditObj.HisLossDefReg = -1
        game.EditObj.HisLossAttReg = -1
        game.EditObj.HisInfoString = ""
        game.EditObj.HisAttackType = -1
        ' The current selection is added to the coordinate list before it moves to the replayed
        ' hexes.
        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY)

        For a As Integer = 0 To game.Data.RegimeObj(game.Data.Turn).HistoryStepCounter
            With game.Data.RegimeObj(game.Data.Turn).HistoryStep(a)

                If .StepNr > RealStepNr Then

                    If .StepNr <> laststep Then
                        stp += 1
                        laststep = .StepNr
                        If stp > steps Then
                            RealStepNr = .StepNr - 1
                            Exit For
                        End If

                        ' Reset at each new StepNr, so after the loop only the battle data of the
                        ' last applied step remains.
                        game.EditObj.HisLossCounter = -1
                        game.EditObj.HisRegimeWon = -1
                        game.EditObj.HisLossDefReg = -1
                        game.EditObj.HisLossAttReg = -1
                        game.EditObj.HisInfoString = ""
                        game.EditObj.HisAttackType = -1
                    Else
                        If stp > steps Then
                            RealStepNr = .StepNr - 1
                            Exit For
                        End If
                    End If

                    ' Each record overwrites the hex's whole state rather than applying a change,
                    ' so replaying records in order rebuilds the map exactly.
                    game.EditObj.HisForce(.X, .Y) = .Force
                    game.EditObj.HisSFType(.X, .Y) = .SFType
                    game.EditObj.HisOwner(.X, .Y) = .Ownership
                    ' The changed hex and each of its on-map neighbours from HexNeighbour
                    ' directions 1 to 6 are collected in TempCoordList.
                    game.EditObj.TempCoordList.AddCoord(.X, .Y)

                    For b As Integer = 1 To 6
                        Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(.X, .Y, b)

                        If c.onmap = True Then
                            game.EditObj.TempCoordList.AddCoord(c.x, c.y)
                        End If
                    Next
                    game.SelectX = .X
                    game.SelectY = .Y

                    ' An empty InfoString does not clear text set by an earlier record of the same
                    ' step.
                    If Len(.InfoString) > 0 Then game.EditObj.HisInfoString = .InfoString

                    ' A record with an attack type marks the hot hex and copies its six attack
                    ' directions. A later attack record in the same step replaces them.
                    If .AttackOtherType > -1 Then
                        game.EditObj.HisHotX = .X
                        game.EditObj.HisHotY = .Y
                        game.EditObj.HisNeighbour = New Neighbours

                        For bb As Integer = 0 To 5
                            game.EditObj.HisNeighbour.data(bb) = .AttackDirection(bb)
                        Next
                        game.EditObj.HisAttackType = .AttackOtherType

                    End If

                    ' Loss arrays are resized to the record's LossCounter and copied element by
                    ' element, together with the winning, attacking and defending regimes.
                    If .LossCounter > -1 Then
                        ReDim game.EditObj.HisLossAttacker(.LossCounter)
                        ReDim game.EditObj.HisLossDEAD(.LossCounter)
                        ReDim game.EditObj.HisLossOK(.LossCounter)
                        ReDim game.EditObj.HisLossSFType(.LossCounter)

                        game.EditObj.HisLossCounter = .LossCounter

                        For b As Integer = 0 To .LossCounter
                            game.EditObj.HisLossAttacker(b) = .LossAttacker(b)
                            game.EditObj.HisLossDEAD(b) = .LossDEAD(b)
                            game.EditObj.HisLossOK(b) = .LossOK(b)
                            game.EditObj.HisLossSFType(b) = .LossSFType(b)

                        Next
                        game.EditObj.HisRegimeWon = .LossRegimeWin
                        game.EditObj.HisLossAttReg = .LossAttReg
                        game.EditObj.HisLossDefReg = .LossDefReg
                    End If
                End If

            End With
        Next

        ' After the loop the selection moves to the battle hex, if there was one, instead of the
        ' last changed hex.
        If game.EditObj.HisHotX > -1 And game.EditObj.HisHotY > -1 Then
            game.SelectX = game.EditObj.HisHotX
            game.SelectY = game.EditObj.HisHotY
        End If

        ' Visible hexes across and down: 53 px per hex column and 48 px per row, with 200 px held
        ' back. Example: a 1280-wide screen gives 1280/53 = 24.15, stored as 24.
        c1 = game.ScreenWidth / 53
        c2 = (game.ScreenHeight - 200) / 48
        Dim bb2 As Integer = 0

        ' The view is recentred only when the selection is within about one hex of an edge of the
        ' visible area.
        If game.SelectX <= game.CornerX + 1 Then bb2 = 1
        If game.SelectY <= game.CornerY + 1 Then bb2 = 1
        If game.SelectX >= game.CornerX + c1 - 2 Then bb2 = 1
        If game.SelectY >= game.CornerY + c2 - 2 Then bb2 = 1

        If bb2 = 1 Then

            ' The whole view shifts, so the collected coordinate list is discarded.
            game.EditObj.TempCoordList = New CoordList

            ' Puts the selection in the middle of the view. Example: SelectX 30 with 24 columns
            ' gives corner 30 − 12 = 18.
            c1 = CInt(game.SelectX - c1 / 2)
            c2 = CInt(game.SelectY - c2 / 2)

            If c1 < 0 Then c1 = 0
            If c2 < 0 Then c2 = 0

            ' An odd corner is moved up by one so the corner coordinates are always even.
            If ((c1 + 10) Mod 2) > 0 Then c1 = c1 + 1
            If ((c2 + 10) Mod 2) > 0 Then c2 = c2 + 1

            ' Shifts of three hexes or fewer are ignored, unless the new corner is 0, which the
            ' next two lines always apply.
            If Math.Abs(game.CornerX - c1) > 3 Then game.CornerX = c1
            If Math.Abs(game.CornerY - c2) > 3 Then game.CornerY = c2

            If c1 = 0 And game.CornerX > 0 Then game.CornerX = 0
            If c2 = 0 And game.CornerY > 0 Then game.CornerY = 0

            ' The history panel takes 265 px of screen height, 100 px more when Data.Round is 0.
            Dim heightofhisdiaplay As Integer = 265
            If game.Data.Round = 0 Then heightofhisdiaplay += 100
            Dim tx As Integer = (game.ScreenWidth - 0) / 53
            Dim ty As Integer = (game.ScreenHeight - heightofhisdiaplay) / 48
            Dim tx2 As Integer = game.Data.MapWidth - game.CornerX
            Dim ty2 As Integer = game.Data.MapHeight - game.CornerY

            ' Keeps the view from running past the map edge. Example: MapWidth 60, CornerX 50, 24
            ' visible columns: only 10 remain, so CornerX becomes 60 − 24 + 2 = 38.
            If tx > tx2 Then game.CornerX = game.Data.MapWidth - tx + 2
            If ty > ty2 Then game.CornerY = game.Data.MapHeight - ty + 3

            ' The clamp can produce an odd corner, so the even rule is applied again.
            If ((game.CornerX + 10) Mod 2) > 0 Then game.CornerX += 1
            If ((game.CornerY + 10) Mod 2) > 0 Then game.CornerY += 1
        End If
    End Sub

    ''' <summary>
    ''' Redrawing depends only on the EditObj state and Curstep, so a refresh just rebuilds all
    ''' sub-parts.
    ''' </summary>
    Public Overrides Sub DoRefresh()

        dostuff()
    End Sub
    ''' <summary>
    ''' Removes every sub-part this window may have added, clears the background, then rebuilds the
    ''' controls from Curstep, AutoPlay and the battle state that Forward left in EditObj.
    ''' </summary>
    Sub dostuff()

        If Info1Id > 0 Then RemoveSubPart(Info1Id)
        If info2id > 0 Then RemoveSubPart(info2id)
        If info3id > 0 Then RemoveSubPart(info3id)
        If info4id > 0 Then RemoveSubPart(info4id)
        If info5id > 0 Then RemoveSubPart(info5id)
        If info6id > 0 Then RemoveSubPart(info6id)

        If SpecialId > 0 Then RemoveSubPart(SpecialId)
        If SpecialTextId > 0 Then RemoveSubPart(SpecialTextId)
        If Slider1Id > 0 Then RemoveSubPart(Slider1Id)

        If ExitId > 0 Then RemoveSubPart(ExitId)
        If ViewAntiCapId > 0 Then RemoveSubPart(ViewAntiCapId)
        If ViewAntiCapTextId > 0 Then RemoveSubPart(ViewAntiCapTextId)
        If ViewHistoryId > 0 Then RemoveSubPart(ViewHistoryId)
        If ViewHistoryTextId > 0 Then RemoveSubPart(ViewHistoryTextId)
        If ViewAntiCap2Id > 0 Then RemoveSubPart(ViewAntiCap2Id)
        If ViewAntiCapText2Id > 0 Then RemoveSubPart(ViewAntiCapText2Id)
        If ViewAntiCap3Id > 0 Then RemoveSubPart(ViewAntiCap3Id)
        If ViewAntiCapText3Id > 0 Then RemoveSubPart(ViewAntiCapText3Id)

        If OptionsListId > 0 Then RemoveSubPart(OptionsListId)
        If OptionsList2Id > 0 Then RemoveSubPart(OptionsList2Id)

        If ViewSupplyId > 0 Then RemoveSubPart(ViewSupplyId)
        If ViewSupplyTextId > 0 Then RemoveSubPart(ViewSupplyTextId)
        If MiniMapId > 0 Then RemoveSubPart(MiniMapId)
        If AutoPlayID > 0 Then RemoveSubPart(AutoPlayID)

        NewBackGroundAndClearAll(1024, 265, -1)

        Dim graphicsobj As System.Drawing.Graphics = Graphics.FromImage(OwnBitmap)
        Dim c1 As Integer
        Dim c2 As Integer
        Dim t1 As String
        Dim t2 As String
        Dim ff As Integer


        ' The two rectangles draw a black and a white frame one pixel outside the minimap's
        ' 200×150 area.
        MiniMapId = AddSubPart(New MiniMapPartClass(game, True, 200, 150, False, False), 5, 95, 200, 150, 0)
        DrawRectangle(graphicsobj, 4, 94, 202, 152, 0, 0, 0, 255, 1)
        DrawRectangle(graphicsobj, 3, 93, 204, 154, 255, 255, 255, 255, 1)
        ExitId = AddSubPart(New LorvezaButtonPartClass(game.BACKBUTTON, 0, "", OwnBitmap, 5, 10), 5, 10, 35, 35, 1)

        info2id = AddSubPart(New TextPartClass("History Screen", New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 200, 27, False, -1, "", True, False), 45, 14, 160, 27, 0)

        ' The replay controls are built only while OrderType is 26; the handlers that set another
        ' order type therefore hide them on the next rebuild.
        If game.EditObj.OrderType = 26 Then

            If StartStep > -1 Then
                ' The slider runs from 0 to EndStep and starts at Curstep, so its value is the
                ' number of steps applied.
                Slider1Id = AddSubPart(New NumberSliderSubPartClass2(game, "Step", " of " & Str(EndStep), 180, 0, EndStep, Curstep, False, 1, OwnBitmap, 5, 50), 5, 50, 180, 40, 0)
            End If

            If Curstep = 0 Then
                info3id = AddSubPart(New TextPartClass("Viewing History, Use Slider to view", New Font("Times New Roman", 16, FontStyle.Regular, GraphicsUnit.Pixel), 490, 20, True, -1, "", False, False), 410, 40, 490, 20, 0)
            End If


            ' At the last step the button turns into Back, which the click handler treats as a
            ' restart from step 0.
            If Curstep >= EndStep Then
                SpecialId = AddSubPart(New TextButtonPartClass("Back", 100, "", OwnBitmap, 220, 50, False, False), 220, 50, 100, 35, 1)
            Else
                SpecialId = AddSubPart(New TextButtonPartClass("Next Battle", 100, "", OwnBitmap, 220, 50, False, False), 220, 50, 100, 35, 1)
            End If

            If AutoPlay = False Then
                AutoPlayID = AddSubPart(New TextButtonPartClass("Play", 60, "Click to start Autoplay [shortkey P]", OwnBitmap, 330, 50, False, False), 330, 50, 60, 35, 1)
            Else
                AutoPlayID = AddSubPart(New TextButtonPartClass("Stop", 60, "Click to pause Autoplay [shortkey P]", OwnBitmap, 330, 50, False, False), 330, 50, 60, 35, 1)
            End If
        End If


        ' The loss tables appear only when the last applied step carried loss data.
        If game.EditObj.HisLossCounter > -1 And game.EditObj.OrderType = 26 Then

            OptionsListObj = New ListClass

            ' The header is padded so that START begins at character 24 and LOSS at character 30,
            ' the same columns the rows use.
            t1 = "TYPE"
            t1 &= Space(24 - Len(t1))
            t1 &= "START"
            t1 &= Space(30 - Len(t1))
            t1 &= "LOSS"
            OptionsListObj.add(t1, -1, "", "", "", "", -1)
            ' Rows with HisLossAttacker 1 go in the attacker table; the second loop takes rows
            ' with 0 for the defender table.
            For b As Integer = 0 To game.EditObj.HisLossCounter
                If game.EditObj.HisLossAttacker(b) = 1 Then
                    ff = game.EditObj.HisLossSFType(b)
                    ' START is survivors plus dead, and LOSS is the dead. Example: OK 7 and DEAD 3
                    ' show as START 10, LOSS 3.
                    c1 = game.EditObj.HisLossOK(b) + game.EditObj.HisLossDEAD(b)
                    c2 = game.EditObj.HisLossDEAD(b)
                    t1 = game.Data.SFTypeObj(ff).Name
                    ' Names are cut to 20 characters so the padding to column 24 always leaves a
                    ' gap before START.
                    If Len(t1) > 20 Then t1 = Left(t1, 20)
                    t1 &= Space(24 - Len(t1))
                    t1 &= Trim(Str(c1))
                    t1 &= Space(30 - Len(t1))
                    t1 &= Trim(Str(c2))
                    OptionsListObj.add(t1, -1, "", "", "", "", -1)
                End If
            Next
            OptionsListId = AddSubPart(New ListSubPartClass(OptionsListObj, 8, 290, -1, game, True, "ATTACKER: " & UCase(game.Data.RegimeObj(game.EditObj.HisLossAttReg).Name), True, True, 0, False, 50, True, Me.OwnBitmap, 410, 55), 410, 55, 290, 176, 0)

            OptionsList2Obj = New ListClass

            t1 = "TYPE"
            t1 &= Space(24 - Len(t1))
            t1 &= "START"
            t1 &= Space(30 - Len(t1))
            t1 &= "LOSS"
            OptionsList2Obj.add(t1, -1, "", "", "", "", -1)
            For b As Integer = 0 To game.EditObj.HisLossCounter
                If game.EditObj.HisLossAttacker(b) = 0 Then
                    ff = game.EditObj.HisLossSFType(b)
                    c1 = game.EditObj.HisLossOK(b) + game.EditObj.HisLossDEAD(b)
                    c2 = game.EditObj.HisLossDEAD(b)
                    t1 = game.Data.SFTypeObj(ff).Name
                    If Len(t1) > 20 Then t1 = Left(t1, 20)
                    t1 &= Space(24 - Len(t1))
                    t1 &= Trim(Str(c1))
                    t1 &= Space(30 - Len(t1))
                    t1 &= Trim(Str(c2))
                    OptionsList2Obj.add(t1, -1, "", "", "", "", -1)
                End If
            Next
            ' A negative defending regime has no RegimeObj entry to name, so a fixed neutral label
            ' is used.
            If game.EditObj.HisLossDefReg < 0 Then
                OptionsList2Id = AddSubPart(New ListSubPartClass(OptionsList2Obj, 8, 290, -1, game, True, "DEFENDER: NEUTRAL?", True, True, 0, False, 50, True, Me.OwnBitmap, 710, 55), 710, 55, 290, 176, 0)
            Else
                OptionsList2Id = AddSubPart(New ListSubPartClass(OptionsList2Obj, 8, 290, -1, game, True, "DEFENDER: " & UCase(game.Data.RegimeObj(game.EditObj.HisLossDefReg).Name), True, True, 0, False, 50, True, Me.OwnBitmap, 710, 55), 710, 55, 290, 176, 0)
            End If

            ' Attack type codes without a listed name fall back to "AN ATTACK".
            t2 = "AN ATTACK"
            If game.EditObj.HisAttackType = 2 Then t2 = "LAND ATTACK"
            If game.EditObj.HisAttackType = 12 Then t2 = "SEA ATTACK"
            If game.EditObj.HisAttackType = 11 Then t2 = "LAND ARTILLERY"
            If game.EditObj.HisAttackType = 13 Then t2 = "SEA ARTILLERY"
            If game.EditObj.HisAttackType = 14 Then t2 = "AIRSTRIKE"
            If game.EditObj.HisAttackType = 15 Then t2 = "BOMBING RUN"
            If game.EditObj.HisAttackType = 21 Then t2 = "AMPHIBIOUS ATTACK"
            If game.EditObj.HisAttackType = 19 Then t2 = "PARADROP ATTACK"
            If game.EditObj.HisAttackType = 42 Then t2 = "AIRLIFT"
            If game.EditObj.HisAttackType = 17 Then t2 = "ANTICAP DOGFIGHT"
            If game.EditObj.HisAttackType = 31 Then t2 = "REBELLION"

            ' With no winning regime recorded, only the attack label and any info string are
            ' shown, with no verdict.
            If game.EditObj.HisRegimeWon = -1 Then
                ' rebellion
                info5id = AddSubPart(New TextPartClass(t2, New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel), 600, 15, True, -1, "", True, False), 400, 15, 600, 15, 0)
                If Len(game.EditObj.HisInfoString) > 0 Then
                    info6id = AddSubPart(New TextPartClass(game.EditObj.HisInfoString, New Font("Times New Roman", 11, FontStyle.Regular, GraphicsUnit.Pixel), 600, 12, True, -1, "", False, False), 400, 30, 600, 12, 0)
                End If
            Else

                ' If the winner is the defending regime, the defender held; any other winner
                ' counts as the attacker's victory.
                If game.EditObj.HisRegimeWon = game.EditObj.HisLossDefReg Then
                    t1 = t2 & ": DEFENDER STOOD FIRM"
                Else
                    t1 = t2 & " ATTACKER WAS VICTORIOUS"
                End If
                info5id = AddSubPart(New TextPartClass(t1, New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel), 600, 15, True, -1, "", True, False), 400, 15, 600, 15, 0)
                If Len(game.EditObj.HisInfoString) > 0 Then
                    info6id = AddSubPart(New TextPartClass(game.EditObj.HisInfoString, New Font("Times New Roman", 11, FontStyle.Regular, GraphicsUnit.Pixel), 600, 12, True, -1, "", False, False), 400, 30, 600, 12, 0)
                End If

            End If

        ElseIf Len(game.EditObj.HisInfoString) > 0 Then
            ' A step with no loss data but with an info string shows that text alone, in a larger
            ' font.
            info5id = AddSubPart(New TextPartClass(game.EditObj.HisInfoString, New Font("Times New Roman", 19, FontStyle.Bold, GraphicsUnit.Pixel), 600, 20, True, -1, "", False, False), 400, 25, 600, 20, 0)
        End If

        graphicsobj.Dispose()

    End Sub
    ''' <summary>
    ''' Escape (27) leaves the history view the same way as the exit button; P (80) toggles autoplay
    ''' and rebuilds so the Play/Stop label changes. Any exception is swallowed and the default
    ''' return value is sent.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim returnvalue As New WindowReturnClass

        Try

            If nr = 27 Then
                ' Escape Key
                game.EditObj.TempCoordList = New CoordList
                returnvalue.AddCommand(3, 3)
                game.EditObj.OrderType = 0
                returnvalue.SetFlag(True)
                Return returnvalue
            End If
            If nr = 80 Then
                ' P

                AutoPlay = Not AutoPlay
                returnvalue.SetFlag(True)
                dostuff()

            End If
        Catch

        End Try

        Return returnvalue
    End Function

    ''' <summary>
    ''' While autoplay is on, each timer tick may advance one step and rebuild the panel.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim returnvalue As New WindowReturnClass

        If AutoPlay = True Then

            Dim showtime2 As System.DateTime = Now
            Dim t As TimeSpan = showtime2.Subtract(showtime)

            ' Milliseconds and Seconds are the component parts of the TimeSpan, not its totals. A
            ' step without losses advances when the millisecond part passes 500; a step with
            ' losses waits until the seconds part passes 3.
            If (t.Milliseconds > 500 And game.EditObj.HisLossCounter = -1) Or t.Seconds > 3 Then
                showtime = Now

                ' At EndStep nothing further is applied; reaching EndStep also switches autoplay
                ' off.
                If Curstep < EndStep Then


                    game.EditObj.TempCoordList = New CoordList

                    Forward(1)
                    Curstep += 1

                    If Curstep = EndStep Then AutoPlay = False

                    returnvalue.AddCommand(4, 12)
                    returnvalue.SetFlag(True)
                    dostuff()
                End If
            End If
        End If


        Return returnvalue
    End Function
    ''' <summary>
    ''' Hit-tests sub-parts in order with strict bounds. The first part containing the point handles
    ''' the click and the method returns at once. A click outside every part returns the flag False.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim a As Integer
        Dim d As New WindowReturnClass
        Dim value As Integer

        If SubPartCounter > -1 Then

            For a = 0 To SubPartCounter

                If x > SubPartX(a) And x < (SubPartX(a) + SubPartW(a)) AndAlso y > SubPartY(a) And y < (SubPartY(a) + SubPartH(a)) Then

                    Dim nr As Integer = SubPartID(a)
                    ' The slider returns the requested step count. Forward moves only by the
                    ' difference. Backward resets and replays. Example: Curstep 7 to value 3 calls
                    ' StartSit, then Forward(3).
                    If nr = Slider1Id Then

                        ' set step

                        value = SubPartList(a).Click(CInt(x - SubPartX(a)), CInt(y - SubPartY(a)), b)

                        If value > Curstep Then
                            game.EditObj.TempCoordList = New CoordList

                            Forward(value - Curstep)
                            d.AddCommand(4, 12)

                            Curstep = value
                            dostuff()

                        ElseIf value < Curstep Then
                            StartSit()

                            Forward(value)

                            ' On the backward path the list is cleared after the replay,
                            ' discarding the coordinates Forward collected.
                            game.EditObj.TempCoordList = New CoordList

                            d.AddCommand(4, 12)
                            Curstep = value
                            dostuff()
                        End If

                        SubPartFlag(a) = True
                        d.SetFlag(True)
                    ElseIf nr = SpecialId Then

                        ' At the end, Back restarts from the snapshot at step 0. Otherwise steps
                        ' are applied one at a time until a step with an attack type or the last
                        ' step is reached; the Do loop always applies at least one.
                        If Curstep >= EndStep Then
                            StartSit()

                            game.EditObj.TempCoordList = New CoordList
                            Curstep = 0
                        Else
                            game.EditObj.TempCoordList = New CoordList
                            Do
                                Forward(1)

                                Curstep += 1
                            Loop While game.EditObj.HisAttackType = -1 And Curstep < EndStep
                        End If

                        d.AddCommand(4, 12)
                        dostuff()
                        d.SetFlag(True)

                    ElseIf nr = ExitId Then
                        game.EditObj.TempCoordList = New CoordList
                        d.AddCommand(3, 3)
                        game.EditObj.OrderType = 0
                        d.SetFlag(True)
                    ElseIf nr = ViewAntiCapId Then
                        ' Changing OrderType away from 26 makes the rebuild omit the replay
                        ' controls and loss tables.
                        game.EditObj.OrderType = 27
                        d.AddCommand(4, 12)
                        dostuff()
                        d.SetFlag(True)
                    ElseIf nr = ViewAntiCap2Id Then
                        game.EditObj.OrderType = 28
                        d.AddCommand(4, 12)
                        dostuff()
                        d.SetFlag(True)
                    ElseIf nr = ViewAntiCap3Id Then
                        game.EditObj.OrderType = 29
                        d.AddCommand(4, 12)
                        dostuff()
                        d.SetFlag(True)
                    ElseIf nr = ViewSupplyId Then
                        ' This view also resets the map to the history snapshot before rebuilding.
                        game.EditObj.OrderType = 38
                        StartSit()
                        d.AddCommand(4, 12)
                        dostuff()
                        d.SetFlag(True)
                    ElseIf nr = ViewHistoryId Then
                        game.EditObj.OrderType = 26
                        d.AddCommand(4, 12)
                        dostuff()
                        d.SetFlag(True)
                    ElseIf nr = OptionsListId Then
                        ' List clicks go to the list part itself, and its flag is set so it
                        ' redraws; the returned value is not used.
                        value = SubPartList(a).Click(CInt(x - SubPartX(a)), CInt(y - SubPartY(a)), 1)
                        SubPartFlag(a) = True
                        d.SetFlag(True)
                    ElseIf nr = OptionsList2Id Then
                        value = SubPartList(a).Click(CInt(x - SubPartX(a)), CInt(y - SubPartY(a)), 1)
                        SubPartFlag(a) = True
                        d.SetFlag(True)
                    ElseIf nr = AutoPlayID Then

                        AutoPlay = Not AutoPlay
                        dostuff()
                        d.SetFlag(True)

                    ElseIf nr = MiniMapId Then
                        ' The minimap handles the click itself, and the panel is rebuilt
                        ' afterward.
                        SubPartList(a).Click(CInt(x - SubPartX(a)), CInt(y - SubPartY(a)), 1)
                        dostuff()
                        d.AddCommand(4, 12)
                        d.SetFlag(True)

                    End If
                    Return d
                End If

            Next
            d.SetFlag(False)
            Return d

        Else
            d.SetFlag(False)
            Return d
        End If


    End Function
End Class
