Imports System.IO

Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Unpacks in place. The archive is copied to temp.txt in the same folder and opened as a
    ''' password-protected zip stream. Only the first entry is read, and its bytes overwrite the
    ''' original path. The copy is then deleted. LoadGameNow calls this so that
    ''' DataClass.deserialize can read the unpacked data from the same path.
    ''' </summary>
    Public Sub Unzip(ByVal ZipFile As String)
#If PoloBuild = 0 Then
        Dim fStream As FileStream
        Dim w As System.IO.BinaryWriter
        Dim direc As String

        ' The copy goes next to the archive. Any old temp.txt is removed first because File.Copy
        ' without an overwrite flag throws if the destination exists.
        direc = System.IO.Path.GetDirectoryName(ZipFile)
        Dim fakefilename As String
        fakefilename = direc & "/temp.txt"

        If System.IO.File.Exists(fakefilename) = True Then
            System.IO.File.Delete(fakefilename)
        End If
        ' The copy is needed because the original path is reopened below with FileMode.Create,
        ' which truncates it. Reading from the copy keeps the compressed bytes available while the
        ' original is rewritten.
        System.IO.File.Copy(ZipFile, fakefilename)

        Dim UnzipFsin As System.IO.FileStream = System.IO.File.OpenRead(fakefilename)
        Dim unzipinzipstream As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(UnzipFsin)
        unzipinzipstream.Password = "ZIP_PASSWORD_PLACEHOLDER"
        Dim fentry As ICSharpCode.SharpZipLib.Zip.ZipEntry
        Dim readlen As Integer

        ' If GetNextEntry throws, for example on data that is not a zip or on a password mismatch,
        ' the copy is removed and the original file is left as it was.
        Try
            fentry = unzipinzipstream.GetNextEntry()
        Catch
            unzipinzipstream.Close()
            System.IO.File.Delete(fakefilename)
            Exit Sub
        End Try

        ' The entry's declared size only decides whether the loop runs at all. Inside the loop
        ' readlen becomes the count actually read. If the size is 0 or negative, the body never
        ' runs and the original path is left truncated to zero length.
        readlen = CInt(fentry.Size)


        Try
            fStream = New FileStream(ZipFile, FileMode.Create)
            w = New BinaryWriter(fStream, System.Text.Encoding.ASCII)
            ' The upper bound is inclusive in Visual Basic, so this buffer holds 4097 bytes.
            Dim bytes1(4096) As Byte

            ' For a 10000-byte entry the reads return 4097, 4097, 1806 and then 0. The last write
            ' of 0 bytes does nothing, and the 0 ends the loop.
            Do While readlen > 0
                readlen = unzipinzipstream.Read(bytes1, 0, bytes1.Length)
                w.Write(bytes1, 0, readlen)
            Loop

        Finally
            ' The zip stream is closed before the Delete below so the copy is no longer held open
            ' when it is removed.
            unzipinzipstream.Close()
            If w IsNot Nothing Then w.Close()
            If fStream IsNot Nothing Then fStream.Close()
        End Try


        System.IO.File.Delete(fakefilename)
#End If
    End Sub


    ''' <summary>
    ''' Returns True for every argument combination.
    ''' </summary>
    Public Function CanUnitReceiveTransfer(ByVal unr As Integer, ByVal sftype As Integer, ByVal qty As Integer, ByVal ppl As Integer) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Shares pts supply points among the current regime's units near (x,y). Each unit's share is
    ''' proportional to its unmet need, reduced by distance bands, and never exceeds that need.
    ''' </summary>
    Public Sub DisperseAirSupply(ByVal x As Integer, ByVal y As Integer, ByVal pts As Integer)
        Dim newsimplelist As New SimpleList
        Dim un As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim lv As Single
        Dim it As Integer
        Dim itsum As Integer

        ' The loop below compares game.EditObj.TempValue for each unit's hex against RuleVar(3)
        ' and RuleVar(51) to RuleVar(53). It relies on the values this prediction leaves there, so
        ' this call must come first.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), _
            99, game.Data.RuleVar(3), x, y, True, True, True, True, False, True, True, False, False, False, False, 0)

        For un = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(un).Regime = game.Data.Turn And game.Data.UnitObj(un).PreDef = -1 And game.Data.UnitObj(un).X > -1 Then
                xx = game.Data.UnitObj(un).X
                yy = game.Data.UnitObj(un).Y
                If game.EditObj.TempValue(xx, yy) <= game.Data.RuleVar(3) Then
                    ' Need is SupplyInReq minus SupplyIn. For an HQ, its own shortfall SupplyReq
                    ' minus SupplyOut is also subtracted. Example: 100 - 40 = 60; an HQ with
                    ' SupplyReq 30 and SupplyOut 10 gives 60 - 20 = 40. Negative results are
                    ' clamped to 0.
                    it = game.Data.UnitObj(un).SupplyInReq - game.Data.UnitObj(un).SupplyIn
                    If game.Data.UnitObj(un).IsHQ Then
                        it = it - (game.Data.UnitObj(un).SupplyReq - game.Data.UnitObj(un).SupplyOut)
                    End If
                    If it < 0 Then it = 0
                    ' The first threshold met wins, checked in this order: 75%, then 50%, then
                    ' 25%. If none is met, the full need stays. CInt rounds halves to even, so 5 *
                    ' 0.5 = 2.5 becomes 2.
                    If game.EditObj.TempValue(xx, yy) >= game.Data.RuleVar(51) Then
                        it = CInt(it * 0.75)
                    ElseIf game.EditObj.TempValue(xx, yy) >= game.Data.RuleVar(52) Then
                        it = CInt(it * 0.5)
                    ElseIf game.EditObj.TempValue(xx, yy) >= game.Data.RuleVar(53) Then
                        it = CInt(it * 0.25)
                    End If
                    itsum = itsum + it
                    newsimplelist.Add(un, it, 0, 0, 0, 0, 0)
                End If
            End If
        Next
        ' lv is the fraction of total need that pts can cover, capped at 1. Example: pts 50 and
        ' total need 200 give lv 0.25, so a unit needing 40 gets 10. When all needs are 0 and pts
        ' is positive, the Single division gives infinity, which the cap turns into 1.
        If newsimplelist.Counter > -1 Then
            lv = pts / itsum
            If lv > 1 Then lv = 1
            For An As Integer = 0 To newsimplelist.Counter
                un = newsimplelist.Id(An)
                ' itsum is reused here as one unit's grant. Adding it to SupplyIn as well as
                ' Supply lowers the need that later calls compute for the same unit.
                itsum = CInt(newsimplelist.Weight(An) * lv)
                game.Data.UnitObj(un).Supply += itsum
                game.Data.UnitObj(un).SupplyIn += itsum
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs backwards so that a removal which shifts later entries down cannot skip an index not
    ''' yet visited. Every matching card is removed, not just the first.
    ''' </summary>
    Public Sub RemoveAllActionCardofType(ByVal regnr As Integer, ByVal actcardnr As Integer)
        For i As Integer = game.Data.RegimeObj(regnr).ActionCardCounter To 0 Step -1
            If game.Data.RegimeObj(regnr).ActionCard(i) = actcardnr Then
                game.Data.RegimeObj(regnr).RemoveActionCard(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the same backward walk as RemoveAllActionCardofType, applied to the regime's action
    ''' card history list.
    ''' </summary>
    Public Sub RemoveHistoryActionCard(ByVal regnr As Integer, ByVal actcardnr As Integer)
        For i As Integer = game.Data.RegimeObj(regnr).ActionCardHistoryCounter To 0 Step -1
            If game.Data.RegimeObj(regnr).ActionCardHistory(i) = actcardnr Then
                game.Data.RegimeObj(regnr).RemoveActionCardHistory(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' No path assigns the result, so it is always 0. Any exception, including a failed request, is
    ''' swallowed by the outer empty Catch.
    ''' </summary>
    Public Function DownloadFile(ByVal url As String, ByVal savename As String) As Integer

        Try
#If PoloBuild = 0 Then

            Dim HttpWReq As System.Net.HttpWebRequest
            Dim HttpWResp As System.Net.HttpWebResponse
            Dim ResponseStream As System.IO.Stream
            Dim FLs As System.IO.FileStream
            Dim FileInfo As System.IO.FileInfo

            HttpWReq = System.Net.HttpWebRequest.Create(url)
            ' The 500 ms timeout applies to GetResponse. A slower server raises an exception,
            ' which the outer Catch discards, and no file is written.
            HttpWReq.Timeout = 500
            HttpWResp = HttpWReq.GetResponse()
            Try
                ResponseStream = HttpWResp.GetResponseStream()
                ' The download is skipped when the local file's length equals the server's
                ' ContentLength. A server that sends no length gives -1, which never matches. Exit
                ' Function still runs the Finally below, so the response is closed.
                If System.IO.File.Exists(savename) Then
                    Try
                        FileInfo = New System.IO.FileInfo(savename)
                        If FileInfo.Length = HttpWResp.ContentLength Then
                            HttpWReq = Nothing
                            Exit Function
                        End If
                    Catch
                    End Try
                    FileInfo = Nothing
                End If
                ' Read may return fewer bytes than requested, so only n bytes are written each
                ' time. A return of 0 marks the end of the stream.
                Dim ByteBuffer(1000000) As Byte
                Dim As_B As Integer = ByteBuffer.Length
                ' FileMode.Create truncates any existing file. An exception in mid-transfer
                ' therefore leaves a partial file behind.
                FLs = New System.IO.FileStream(savename, IO.FileMode.Create, IO.FileAccess.Write)
                Do
                    Dim n As Integer = ResponseStream.Read(ByteBuffer, 0, As_B)
                    If n = 0 Then Exit Do
                    FLs.Write(ByteBuffer, 0, n)
                Loop
                HttpWReq = Nothing
                Exit Function
            Finally
                ' FLs and ResponseStream are checked for Nothing because an exception can occur
                ' before either is assigned.
                If FLs IsNot Nothing Then FLs.Close()
                If ResponseStream IsNot Nothing Then ResponseStream.Close()
                HttpWResp.Close()
            End Try
#End If
        Catch
        End Try

    End Function

    ''' <summary>
    ''' Visits every hex, with MapWidth and MapHeight as inclusive bounds. When a hex's sprite
    ''' belongs to a non-zero BasicSpriteRandom group, it is swapped for a random sprite of the same
    ''' group. Randomize seeds Rnd from the timer first.
    ''' </summary>
    Public Sub randomizeLT()
        Dim ltn As Integer
        Dim snr As Integer
        Randomize()
        For i = 0 To game.Data.MapWidth
            For a = 0 To game.Data.MapHeight
                ltn = game.Data.HexObj(i, a).LandscapeType
                snr = game.Data.HexObj(i, a).SpriteNr
                If game.Data.LandscapeTypeObj(ltn).BasicSpriteRandom(snr) > 0 Then
                    snr = RandomizeHexLT(ltn, snr)
                    game.Data.HexObj(i, a).SpriteNr = snr
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Single-hex form of randomizeLT. It does not call Randomize, so it uses whatever seed Rnd
    ''' already has.
    ''' </summary>
    Public Sub RandomizeHex(ByVal ix As Integer, ByVal iy As Integer)
        Dim ltn As Integer
        Dim snr As Integer
        ltn = game.Data.HexObj(ix, iy).LandscapeType
        snr = game.Data.HexObj(ix, iy).SpriteNr
        If game.Data.LandscapeTypeObj(ltn).BasicSpriteRandom(snr) > 0 Then
            snr = RandomizeHexLT(ltn, snr)
            game.Data.HexObj(ix, iy).SpriteNr = snr
        End If
    End Sub

    ''' <summary>
    ''' Makes two passes over the sprite list. The first counts the sprites sharing spnr's
    ''' BasicSpriteRandom value. The second returns the spnre-th of them, with spnre drawn uniformly
    ''' from 1 to tc.
    ''' </summary>
    Public Function RandomizeHexLT(ByVal ltnr As Integer, ByVal spnr As Integer) As Integer
        Dim i As Integer
        Dim tc As Integer = 0
        Dim spnre As Integer

        For i = 0 To game.Data.LandscapeTypeObj(ltnr).BasicSpriteCounter
            If game.Data.LandscapeTypeObj(ltnr).BasicSpriteRandom(i) = game.Data.LandscapeTypeObj(ltnr).BasicSpriteRandom(spnr) Then
                tc += 1
            End If
        Next

        ' Example: groups [0,2,2,0,2,1] with spnr 1 give group 2 and tc 3 (indices 1, 2, 4). Rnd
        ' 0.7 gives Int(2.1) + 1 = 3, so index 4 is returned. When spnr lies within
        ' 0..BasicSpriteCounter it matches itself, so tc is at least 1.
        spnre = CInt(Int(Rnd() * tc)) + 1
        tc = 0
        For i = 0 To game.Data.LandscapeTypeObj(ltnr).BasicSpriteCounter
            If game.Data.LandscapeTypeObj(ltnr).BasicSpriteRandom(i) = game.Data.LandscapeTypeObj(ltnr).BasicSpriteRandom(spnr) Then
                tc += 1
                If tc = spnre Then
                    Return i
                End If
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Loads the file named by game.Data.LoadGame into a separate GameClass and can carry over
    ''' research and units from the running game. It then replaces game.Data and rebuilds editor
    ''' state. Session settings are captured before the swap and written back after it.
    ''' </summary>
    Public Sub LoadGameNow()
        Dim TempPasswordsOn As Boolean
        Dim TempPBEM As Boolean
        Dim TempScreenshotOn As Boolean
        Dim TempTerrorMode As Boolean
        ' Game slots are saved only for 400 to 499. The per-regime arrays reach index 999, so
        ' RegimeCounter must stay below 1000.
        Dim tempgameslot(500) As Integer
        Dim i As Integer
        Dim tgap As GameClass
        Dim s As String
        Dim h As Integer
        Dim x As Integer
        Dim Alist As SimpleList
        Dim tvalue As Integer
        Dim tempAddPass(999) As String
        Dim tempAddAi(999) As Boolean
        Dim tempAddMod(999) As Integer

        TempPasswordsOn = game.Data.PasswordsOn
        TempPBEM = game.Data.PBEM
        TempScreenshotOn = game.Data.ScreenShotOn
        TempTerrorMode = game.Data.TerrorMode

        s = game.Data.LoadGame
        If System.IO.File.Exists(s) = True Then

            tgap = New GameClass

            For i = 400 To 499
                tempgameslot(i) = game.Data.GameSlot(i)
            Next
            For i = 0 To game.Data.RegimeCounter
                tempAddPass(i) = game.Data.RegimeObj(i).PassWord
                tempAddAi(i) = game.Data.RegimeObj(i).AI
                tempAddMod(i) = game.Data.RegimeObj(i).ProdBonus
            Next
            ' Unzip replaces the file at s with its unpacked first entry before deserialize reads
            ' it. ZipFile is then applied to the same path once the data is in memory.
            tgap.HandyFunctionsObj.Unzip(s)
            tgap.Data = DataClass.deserialize(s)
            tgap.HandyFunctionsObj.ZipFile(s)

            If Len(tgap.Data.MasterFile) > 0 Then
                tgap.HandyFunctionsObj.LoadMasterFile(tgap.Data.MasterFile, False)
            End If

            ' Every loaded unit starts with TempOldNr -1. Only units copied in below get their old
            ' index there, which is how the HQ remap tells them apart.
            For i = 0 To tgap.Data.UnitCounter
                tgap.Data.UnitObj(i).TempOldNr = -1
            Next

            For i = 0 To tgap.Data.RegimeCounter
                If i <= Me.game.Data.RegimeCounter Then
                    ' Research levels are copied for indices 0 to the current game's
                    ' ResearchCounter. The flag is cleared only on the current game's regime.
                    If game.Data.RegimeObj(i).LoadResearchTransfer = True Then
                        For h = 0 To game.Data.ResearchCounter
                            tgap.Data.RegimeObj(i).ResField(h) = game.Data.RegimeObj(i).ResField(h)
                            game.Data.RegimeObj(i).LoadResearchTransfer = False
                        Next
                    End If
                End If
                If i <= Me.game.Data.RegimeCounter AndAlso game.Data.RegimeObj(i).LoadTransferUnit = True Then
                    ' Pass 0 places units that have naval or air subformations, and pass 1 places
                    ' the rest. Ships and aircraft therefore claim harbour, sea and airfield hexes
                    ' before land units use up hex capacity.
                    For oldnewstep = 0 To 1

                        For un = 0 To Me.game.Data.UnitCounter
                            ' For each non-predefined HQ of regime i, un2 covers the HQ itself and
                            ' its non-HQ subordinates. Subordinate HQs are handled in their own
                            ' turn as un.
                            If game.Data.UnitObj(un).PreDef = -1 And game.Data.UnitObj(un).Regime = i And game.Data.UnitObj(un).IsHQ = True Then
                                For un2 = 0 To Me.game.Data.UnitCounter
                                    If game.Data.UnitObj(un2).PreDef = -1 And game.Data.UnitObj(un2).Regime = i And (un2 = un Or (game.Data.UnitObj(un2).HQ = un And game.Data.UnitObj(un2).IsHQ = False)) Then
                                        If (oldnewstep = 0 And (game.HandyFunctionsObj.HasUnitNavySF(un2) Or game.HandyFunctionsObj.HasUnitAirSF(un2, False, False, False))) _
                                            Or (oldnewstep = 1 And (game.HandyFunctionsObj.HasUnitNavySF(un2) = False And game.HandyFunctionsObj.HasUnitAirSF(un2, False, False, False) = False)) Then

                                            Alist = New SimpleList

                                            'Create Simplelist of free-space hexes (1)
                                            For x = 0 To tgap.Data.MapWidth
                                                For y = 0 To tgap.Data.MapHeight
                                                    ' A candidate hex belongs to regime i on the new map
                                                    ' and has a positive area code in the regime's
                                                    ' LoadAreaSlot. It must also have room: UnitCounter
                                                    ' is a last index, so UnitCounter + 2 is the count
                                                    ' after adding. Naval units also need a harbour or
                                                    ' sea hex, and air units an airfield.
                                                    If tgap.Data.HexObj(x, y).Regime = i And tgap.Data.HexObj(x, y).AreaCode(game.Data.RegimeObj(i).LoadAreaSlot) > 0 Then
                                                        If tgap.Data.HexObj(x, y).UnitCounter + 2 <= game.Data.RegimeObj(i).LoadPerHex AndAlso ((game.HandyFunctionsObj.HasUnitNavySF(un2) = False Or (tgap.HandyFunctionsObj.IsHexHarbourOrSea(x, y) = True)) AndAlso (game.HandyFunctionsObj.HasUnitAirSF(un2, False, False, False) = False Or tgap.HandyFunctionsObj.IsHexAirfield(x, y))) Then
                                                            ' The score ranks area code first and fewer units
                                                            ' second. Example: code 2 with one unit present
                                                            ' (UnitCounter 0) gives 1999, and an empty code-2
                                                            ' hex (UnitCounter -1) gives 2000. The Id x * 1000 +
                                                            ' y stays distinct only while y is below 1000.
                                                            tvalue = tgap.Data.HexObj(x, y).AreaCode(DrawMod.TGame.Data.RegimeObj(i).LoadAreaSlot) * 1000
                                                            tvalue = tvalue - (tgap.Data.HexObj(x, y).UnitCounter + 1)
                                                            Alist.Add(x * 1000 + y, tvalue, x, y, 0, 0, 0)
                                                        End If
                                                    End If
                                                Next
                                            Next

                                            If Alist.Counter > -1 Then
                                                Alist.Sort()
                                                ' The unit goes to the x,y of the last entry after
                                                ' Sort, and the new unit becomes index
                                                ' tgap.Data.UnitCounter. HQ still holds the old
                                                ' game's index; TempOldNr = un2 lets the remap below
                                                ' translate it.
                                                tgap.Data.AddUnit(Alist.Data1(Alist.Counter), Alist.Data2(Alist.Counter))
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).Name = game.Data.UnitObj(un2).Name
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).Red = game.Data.UnitObj(un2).Red
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).Blue = game.Data.UnitObj(un2).Blue
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).Green = game.Data.UnitObj(un2).Green
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).IsHQ = game.Data.UnitObj(un2).IsHQ
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).HQ = game.Data.UnitObj(un2).HQ
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).Regime = game.Data.UnitObj(un2).Regime
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).PreDef = -1
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).PassengerCounter = -1
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).TempOldNr = un2
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).Supply = game.Data.UnitObj(un2).Supply
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).SODefendPercent = game.Data.UnitObj(un2).SODefendPercent
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).SODoAS = game.Data.UnitObj(un2).SODoAS
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).SOInterceptRdnStop = game.Data.UnitObj(un2).SOInterceptRdnStop
                                                tgap.Data.UnitObj(tgap.Data.UnitCounter).SOSupReqPercent = game.Data.UnitObj(un2).SOSupReqPercent

                                                ' SFCount is a last index, so every subformation is
                                                ' copied. Each AddSF attaches a new entry to the new
                                                ' unit, which the following lines fill from the old
                                                ' one.
                                                For sf = 0 To game.Data.UnitObj(un2).SFCount
                                                    tgap.Data.AddSF(tgap.Data.UnitCounter)
                                                    tgap.Data.SFObj(tgap.Data.SFCounter).Ap = game.Data.SFObj(game.Data.UnitObj(un2).SFList(sf)).Ap
                                                    tgap.Data.SFObj(tgap.Data.SFCounter).DefMod = game.Data.SFObj(game.Data.UnitObj(un2).SFList(sf)).DefMod
                                                    tgap.Data.SFObj(tgap.Data.SFCounter).EP = game.Data.SFObj(game.Data.UnitObj(un2).SFList(sf)).EP
                                                    tgap.Data.SFObj(tgap.Data.SFCounter).Mor = game.Data.SFObj(game.Data.UnitObj(un2).SFList(sf)).Mor
                                                    tgap.Data.SFObj(tgap.Data.SFCounter).OffMod = game.Data.SFObj(game.Data.UnitObj(un2).SFList(sf)).OffMod
                                                    tgap.Data.SFObj(tgap.Data.SFCounter).People = game.Data.SFObj(game.Data.UnitObj(un2).SFList(sf)).People
                                                    tgap.Data.SFObj(tgap.Data.SFCounter).Qty = game.Data.SFObj(game.Data.UnitObj(un2).SFList(sf)).Qty
                                                    tgap.Data.SFObj(tgap.Data.SFCounter).Rdn = game.Data.SFObj(game.Data.UnitObj(un2).SFList(sf)).Rdn
                                                    tgap.Data.SFObj(tgap.Data.SFCounter).Type = game.Data.SFObj(game.Data.UnitObj(un2).SFList(sf)).Type
                                                    tgap.Data.SFObj(tgap.Data.SFCounter).Xp = game.Data.SFObj(game.Data.UnitObj(un2).SFList(sf)).Xp
                                                Next
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    Next


                    ' Each transferred unit's old HQ index is replaced by the new index of the
                    ' transferred unit of the same regime whose TempOldNr matches it. Example: old
                    ' HQ 12 became new unit 57, so HQ 12 becomes 57. Units with no match get HQ
                    ' -1, and loaded units (flag 1) are untouched.
                    Dim checkarray() As Integer
                    ReDim checkarray(tgap.Data.UnitCounter)
                    For un = 0 To tgap.Data.UnitCounter
                        checkarray(un) = 1
                        If tgap.Data.UnitObj(un).HQ > -1 And tgap.Data.UnitObj(un).TempOldNr > -1 Then
                            checkarray(un) = 0
                            For un2 = 0 To tgap.Data.UnitCounter
                                If tgap.Data.UnitObj(un2).TempOldNr = tgap.Data.UnitObj(un).HQ AndAlso tgap.Data.UnitObj(un2).Regime = tgap.Data.UnitObj(un).Regime Then
                                    tgap.Data.UnitObj(un).HQ = un2
                                    checkarray(un) = 1
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                    ' TempOldNr is cleared for all units afterwards, so a later regime's pass sees
                    ' only its own newly added units.
                    For un = 0 To tgap.Data.UnitCounter
                        If checkarray(un) = 0 Then
                            tgap.Data.UnitObj(un).HQ = -1
                        End If
                        tgap.Data.UnitObj(un).TempOldNr = -1
                    Next
                End If
                If i <= Me.game.Data.RegimeCounter Then game.Data.RegimeObj(i).LoadTransferUnit = False
            Next
        Else
            ' The running game is left as it was, because tgap is never assigned to it.
            MsgBox("File could not be found or op. is cancelled. Faulty event that tries to load new scenario. Scenario Bug.", , "Advanced Tactics")
            Exit Sub
        End If

        ' Regimes beyond the old RegimeCounter get the arrays' defaults when restored below:
        ' Nothing, False and 0.
        game.Data = tgap.Data


        ' Editor state is rebuilt from editobj.txt, the selection is cleared and the minimap is
        ' redrawn for the new data.
        game.EditObj = New EditClass(game.AppPath & "editobj.txt")
        game.SelectX = -1
        game.SelectY = -1
        game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, False, False, True, False)
        game.EditObj.Test = -1
        game.EditObj.Phase = 0

        game.Data.LoadGraphics()
        ' GameID becomes a fresh random value from 0 to 100000000.
        game.Data.GameID = CInt(Rnd() * 100000000)

        game.HandyFunctionsObj.RedimStats()
        game.HandyFunctionsObj.DoResMod()

        ' These values were captured from the previous game before the swap and are written back
        ' over whatever the file contained.
        For i = 400 To 499
            game.Data.GameSlot(i) = tempgameslot(i)
        Next
        For i = 0 To game.Data.RegimeCounter
            game.Data.RegimeObj(i).PassWord = tempAddPass(i)
            game.Data.RegimeObj(i).AI = tempAddAi(i)
            game.Data.RegimeObj(i).ProdBonus = tempAddMod(i)
        Next
        game.Data.PasswordsOn = TempPasswordsOn
        game.Data.PBEM = TempPBEM
        game.Data.ScreenShotOn = TempScreenshotOn
        game.Data.TerrorMode = TempTerrorMode
        ' The loaded game restarts with a placeholder name, round 0 and turn -1.
        game.Data.Name = "New Name"

        game.Data.Round = 0
        game.Data.Turn = -1
        ' Each hex's per-regime last-seen landscape, sprite and regime are reset to -1, and SeeNow
        ' to 0, for every regime of the loaded data.
        For x = 0 To game.Data.MapWidth
            For y = 0 To game.Data.MapHeight
                For i = 0 To game.Data.RegimeCounter
                    game.Data.HexObj(x, y).LastLT(i) = -1
                    game.Data.HexObj(x, y).LastSpr(i) = -1
                    game.Data.HexObj(x, y).LastReg(i) = -1
                    game.Data.HexObj(x, y).SeeNow(i) = 0
                Next
            Next
        Next

        i = 0
    End Sub

End Class
